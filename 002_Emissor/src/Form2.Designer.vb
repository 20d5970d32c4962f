<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Grid = New System.Windows.Forms.DataGridView()
        Me.ComboFilial = New System.Windows.Forms.ComboBox()
        Me.btnPesquisar = New System.Windows.Forms.Button()
        Me.chkDigitacao = New System.Windows.Forms.CheckBox()
        Me.chkRejeitada = New System.Windows.Forms.CheckBox()
        Me.chkAutorizadoUso = New System.Windows.Forms.CheckBox()
        Me.chkInutilizada = New System.Windows.Forms.CheckBox()
        Me.chkImpresso = New System.Windows.Forms.CheckBox()
        Me.chkCancelada = New System.Windows.Forms.CheckBox()
        Me.Dt1 = New System.Windows.Forms.DateTimePicker()
        Me.Dt2 = New System.Windows.Forms.DateTimePicker()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.Grid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Grid
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Grid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.Grid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Grid.DefaultCellStyle = DataGridViewCellStyle4
        Me.Grid.Location = New System.Drawing.Point(5, 32)
        Me.Grid.Name = "Grid"
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Grid.RowHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.Grid.Size = New System.Drawing.Size(970, 354)
        Me.Grid.TabIndex = 0
        '
        'ComboFilial
        '
        Me.ComboFilial.FormattingEnabled = True
        Me.ComboFilial.Location = New System.Drawing.Point(5, 5)
        Me.ComboFilial.Name = "ComboFilial"
        Me.ComboFilial.Size = New System.Drawing.Size(128, 21)
        Me.ComboFilial.TabIndex = 30
        '
        'btnPesquisar
        '
        Me.btnPesquisar.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnPesquisar.Location = New System.Drawing.Point(859, 4)
        Me.btnPesquisar.Name = "btnPesquisar"
        Me.btnPesquisar.Size = New System.Drawing.Size(116, 21)
        Me.btnPesquisar.TabIndex = 31
        Me.btnPesquisar.Text = "Pesquisar"
        Me.btnPesquisar.UseVisualStyleBackColor = False
        '
        'chkDigitacao
        '
        Me.chkDigitacao.AutoSize = True
        Me.chkDigitacao.Checked = True
        Me.chkDigitacao.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDigitacao.Location = New System.Drawing.Point(357, 8)
        Me.chkDigitacao.Name = "chkDigitacao"
        Me.chkDigitacao.Size = New System.Drawing.Size(89, 17)
        Me.chkDigitacao.TabIndex = 32
        Me.chkDigitacao.Text = "Em Digitação"
        Me.chkDigitacao.UseVisualStyleBackColor = True
        '
        'chkRejeitada
        '
        Me.chkRejeitada.AutoSize = True
        Me.chkRejeitada.Location = New System.Drawing.Point(443, 8)
        Me.chkRejeitada.Name = "chkRejeitada"
        Me.chkRejeitada.Size = New System.Drawing.Size(71, 17)
        Me.chkRejeitada.TabIndex = 33
        Me.chkRejeitada.Text = "Rejeitada"
        Me.chkRejeitada.UseVisualStyleBackColor = True
        '
        'chkAutorizadoUso
        '
        Me.chkAutorizadoUso.AutoSize = True
        Me.chkAutorizadoUso.Location = New System.Drawing.Point(511, 8)
        Me.chkAutorizadoUso.Name = "chkAutorizadoUso"
        Me.chkAutorizadoUso.Size = New System.Drawing.Size(98, 17)
        Me.chkAutorizadoUso.TabIndex = 34
        Me.chkAutorizadoUso.Text = "Autorizado Uso"
        Me.chkAutorizadoUso.UseVisualStyleBackColor = True
        '
        'chkInutilizada
        '
        Me.chkInutilizada.AutoSize = True
        Me.chkInutilizada.Location = New System.Drawing.Point(604, 8)
        Me.chkInutilizada.Name = "chkInutilizada"
        Me.chkInutilizada.Size = New System.Drawing.Size(73, 17)
        Me.chkInutilizada.TabIndex = 35
        Me.chkInutilizada.Text = "Inutilizada"
        Me.chkInutilizada.UseVisualStyleBackColor = True
        '
        'chkImpresso
        '
        Me.chkImpresso.AutoSize = True
        Me.chkImpresso.Location = New System.Drawing.Point(672, 8)
        Me.chkImpresso.Name = "chkImpresso"
        Me.chkImpresso.Size = New System.Drawing.Size(107, 17)
        Me.chkImpresso.TabIndex = 36
        Me.chkImpresso.Text = "Impresso DANFE"
        Me.chkImpresso.UseVisualStyleBackColor = True
        '
        'chkCancelada
        '
        Me.chkCancelada.AutoSize = True
        Me.chkCancelada.Location = New System.Drawing.Point(785, 8)
        Me.chkCancelada.Name = "chkCancelada"
        Me.chkCancelada.Size = New System.Drawing.Size(77, 17)
        Me.chkCancelada.TabIndex = 37
        Me.chkCancelada.Text = "Cancelada"
        Me.chkCancelada.UseVisualStyleBackColor = True
        '
        'Dt1
        '
        Me.Dt1.CustomFormat = ""
        Me.Dt1.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.Dt1.Location = New System.Drawing.Point(139, 6)
        Me.Dt1.Name = "Dt1"
        Me.Dt1.Size = New System.Drawing.Size(90, 20)
        Me.Dt1.TabIndex = 38
        '
        'Dt2
        '
        Me.Dt2.CustomFormat = ""
        Me.Dt2.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.Dt2.Location = New System.Drawing.Point(252, 7)
        Me.Dt2.Name = "Dt2"
        Me.Dt2.Size = New System.Drawing.Size(90, 20)
        Me.Dt2.TabIndex = 39
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(232, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(23, 13)
        Me.Label1.TabIndex = 40
        Me.Label1.Text = "Até"
        '
        'Form2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(978, 402)
        Me.Controls.Add(Me.Dt2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Dt1)
        Me.Controls.Add(Me.btnPesquisar)
        Me.Controls.Add(Me.chkCancelada)
        Me.Controls.Add(Me.chkImpresso)
        Me.Controls.Add(Me.chkInutilizada)
        Me.Controls.Add(Me.chkAutorizadoUso)
        Me.Controls.Add(Me.chkRejeitada)
        Me.Controls.Add(Me.chkDigitacao)
        Me.Controls.Add(Me.ComboFilial)
        Me.Controls.Add(Me.Grid)
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Selecione a NF-e"
        CType(Me.Grid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Grid As System.Windows.Forms.DataGridView
    Friend WithEvents ComboFilial As System.Windows.Forms.ComboBox
    Friend WithEvents btnPesquisar As System.Windows.Forms.Button
    Friend WithEvents chkDigitacao As System.Windows.Forms.CheckBox
    Friend WithEvents chkRejeitada As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutorizadoUso As System.Windows.Forms.CheckBox
    Friend WithEvents chkInutilizada As System.Windows.Forms.CheckBox
    Friend WithEvents chkImpresso As System.Windows.Forms.CheckBox
    Friend WithEvents chkCancelada As System.Windows.Forms.CheckBox
    Friend WithEvents Dt1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents Dt2 As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.txtResultado = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkSair = New System.Windows.Forms.CheckBox()
        Me.btnCartaCorrecao = New System.Windows.Forms.Button()
        Me.txtCorrecao = New System.Windows.Forms.TextBox()
        Me.TxtCNPJ = New System.Windows.Forms.TextBox()
        Me.txtCliente = New System.Windows.Forms.TextBox()
        Me.txtNumero = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtCodigo = New System.Windows.Forms.TextBox()
        Me.txtCodFilial = New System.Windows.Forms.TextBox()
        Me.Grid = New System.Windows.Forms.DataGridView()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtCodigoCarta = New System.Windows.Forms.TextBox()
        Me.txtEndereco = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtCidade = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.ComboFilial = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtDataCadastro = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtDataEmissao = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtDataSaida = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtChaveAcesso = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtProtocolo = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtCodInutilizacao = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.GridInu = New System.Windows.Forms.DataGridView()
        Me.txtJustificativaInutilizacao = New System.Windows.Forms.TextBox()
        Me.BtnAutorizarInutilizacao = New System.Windows.Forms.Button()
        Me.btnInutilizar = New System.Windows.Forms.Button()
        Me.cmdAbrirCarta = New System.Windows.Forms.Button()
        Me.btnProcurar = New System.Windows.Forms.Button()
        Me.btnSair = New System.Windows.Forms.Button()
        Me.btnGerar = New System.Windows.Forms.Button()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.cmdConsultaSituacao = New System.Windows.Forms.Button()
        Me.btnDistribuicao = New System.Windows.Forms.Button()
        CType(Me.Grid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridInu, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtResultado
        '
        Me.txtResultado.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtResultado.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResultado.Location = New System.Drawing.Point(173, 169)
        Me.txtResultado.Multiline = True
        Me.txtResultado.Name = "txtResultado"
        Me.txtResultado.Size = New System.Drawing.Size(572, 126)
        Me.txtResultado.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(341, 2)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Código"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(170, 153)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(151, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Resultado(Retorno do SEFAZ)"
        '
        'chkSair
        '
        Me.chkSair.AutoSize = True
        Me.chkSair.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.chkSair.Checked = True
        Me.chkSair.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSair.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSair.Location = New System.Drawing.Point(55, 61)
        Me.chkSair.Name = "chkSair"
        Me.chkSair.Size = New System.Drawing.Size(100, 17)
        Me.chkSair.TabIndex = 11
        Me.chkSair.Text = "Sair Após Gerar"
        Me.chkSair.UseVisualStyleBackColor = False
        Me.chkSair.Visible = False
        '
        'btnCartaCorrecao
        '
        Me.btnCartaCorrecao.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnCartaCorrecao.Enabled = False
        Me.btnCartaCorrecao.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCartaCorrecao.Location = New System.Drawing.Point(23, 375)
        Me.btnCartaCorrecao.Name = "btnCartaCorrecao"
        Me.btnCartaCorrecao.Size = New System.Drawing.Size(132, 41)
        Me.btnCartaCorrecao.TabIndex = 14
        Me.btnCartaCorrecao.Text = "Transmitir CC-e"
        Me.btnCartaCorrecao.UseVisualStyleBackColor = False
        Me.btnCartaCorrecao.Visible = False
        '
        'txtCorrecao
        '
        Me.txtCorrecao.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCorrecao.Enabled = False
        Me.txtCorrecao.Location = New System.Drawing.Point(173, 373)
        Me.txtCorrecao.Multiline = True
        Me.txtCorrecao.Name = "txtCorrecao"
        Me.txtCorrecao.Size = New System.Drawing.Size(573, 43)
        Me.txtCorrecao.TabIndex = 15
        '
        'TxtCNPJ
        '
        Me.TxtCNPJ.BackColor = System.Drawing.Color.Aquamarine
        Me.TxtCNPJ.Enabled = False
        Me.TxtCNPJ.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtCNPJ.Location = New System.Drawing.Point(632, 57)
        Me.TxtCNPJ.Name = "TxtCNPJ"
        Me.TxtCNPJ.Size = New System.Drawing.Size(114, 21)
        Me.TxtCNPJ.TabIndex = 27
        '
        'txtCliente
        '
        Me.txtCliente.BackColor = System.Drawing.Color.Aquamarine
        Me.txtCliente.Enabled = False
        Me.txtCliente.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCliente.Location = New System.Drawing.Point(173, 57)
        Me.txtCliente.Name = "txtCliente"
        Me.txtCliente.Size = New System.Drawing.Size(455, 21)
        Me.txtCliente.TabIndex = 23
        '
        'txtNumero
        '
        Me.txtNumero.AccessibleDescription = "Digite o número da NF-e e tecle enter"
        Me.txtNumero.BackColor = System.Drawing.Color.Aquamarine
        Me.txtNumero.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNumero.Location = New System.Drawing.Point(264, 15)
        Me.txtNumero.Name = "txtNumero"
        Me.txtNumero.Size = New System.Drawing.Size(74, 21)
        Me.txtNumero.TabIndex = 21
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(628, 44)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(55, 13)
        Me.Label6.TabIndex = 28
        Me.Label6.Text = "CNPJ/CPF"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(170, 45)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(40, 13)
        Me.Label4.TabIndex = 24
        Me.Label4.Text = "Cliente"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(261, 2)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 13)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = "Número NF-e"
        '
        'txtCodigo
        '
        Me.txtCodigo.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtCodigo.Enabled = False
        Me.txtCodigo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCodigo.Location = New System.Drawing.Point(344, 15)
        Me.txtCodigo.Name = "txtCodigo"
        Me.txtCodigo.Size = New System.Drawing.Size(48, 20)
        Me.txtCodigo.TabIndex = 20
        '
        'txtCodFilial
        '
        Me.txtCodFilial.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCodFilial.Location = New System.Drawing.Point(690, 42)
        Me.txtCodFilial.Name = "txtCodFilial"
        Me.txtCodFilial.Size = New System.Drawing.Size(46, 20)
        Me.txtCodFilial.TabIndex = 29
        Me.txtCodFilial.Visible = False
        '
        'Grid
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Grid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.Grid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Grid.DefaultCellStyle = DataGridViewCellStyle2
        Me.Grid.Location = New System.Drawing.Point(23, 314)
        Me.Grid.Name = "Grid"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Grid.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.Grid.Size = New System.Drawing.Size(723, 55)
        Me.Grid.TabIndex = 30
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(321, 299)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(123, 13)
        Me.Label7.TabIndex = 31
        Me.Label7.Text = "Carta de Correção CC-e"
        '
        'txtCodigoCarta
        '
        Me.txtCodigoCarta.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCodigoCarta.Location = New System.Drawing.Point(452, 326)
        Me.txtCodigoCarta.Name = "txtCodigoCarta"
        Me.txtCodigoCarta.Size = New System.Drawing.Size(46, 20)
        Me.txtCodigoCarta.TabIndex = 33
        Me.txtCodigoCarta.Visible = False
        '
        'txtEndereco
        '
        Me.txtEndereco.BackColor = System.Drawing.Color.Aquamarine
        Me.txtEndereco.Enabled = False
        Me.txtEndereco.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEndereco.Location = New System.Drawing.Point(173, 91)
        Me.txtEndereco.Name = "txtEndereco"
        Me.txtEndereco.Size = New System.Drawing.Size(338, 21)
        Me.txtEndereco.TabIndex = 34
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(170, 79)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 13)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Endereço"
        '
        'txtCidade
        '
        Me.txtCidade.BackColor = System.Drawing.Color.Aquamarine
        Me.txtCidade.Enabled = False
        Me.txtCidade.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCidade.Location = New System.Drawing.Point(514, 91)
        Me.txtCidade.Name = "txtCidade"
        Me.txtCidade.Size = New System.Drawing.Size(232, 21)
        Me.txtCidade.TabIndex = 36
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(510, 79)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(73, 13)
        Me.Label8.TabIndex = 37
        Me.Label8.Text = "Município - UF"
        '
        'ComboFilial
        '
        Me.ComboFilial.BackColor = System.Drawing.Color.Aquamarine
        Me.ComboFilial.FormattingEnabled = True
        Me.ComboFilial.Location = New System.Drawing.Point(173, 15)
        Me.ComboFilial.Name = "ComboFilial"
        Me.ComboFilial.Size = New System.Drawing.Size(85, 21)
        Me.ComboFilial.TabIndex = 38
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(170, 2)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(72, 13)
        Me.Label9.TabIndex = 39
        Me.Label9.Text = "Filial Emitente"
        '
        'txtDataCadastro
        '
        Me.txtDataCadastro.BackColor = System.Drawing.Color.Aquamarine
        Me.txtDataCadastro.Enabled = False
        Me.txtDataCadastro.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDataCadastro.Location = New System.Drawing.Point(398, 15)
        Me.txtDataCadastro.Name = "txtDataCadastro"
        Me.txtDataCadastro.Size = New System.Drawing.Size(113, 21)
        Me.txtDataCadastro.TabIndex = 40
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(395, 2)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(77, 13)
        Me.Label10.TabIndex = 41
        Me.Label10.Text = "Data Cadastro"
        '
        'txtDataEmissao
        '
        Me.txtDataEmissao.BackColor = System.Drawing.Color.Aquamarine
        Me.txtDataEmissao.Enabled = False
        Me.txtDataEmissao.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDataEmissao.Location = New System.Drawing.Point(514, 15)
        Me.txtDataEmissao.Name = "txtDataEmissao"
        Me.txtDataEmissao.Size = New System.Drawing.Size(114, 21)
        Me.txtDataEmissao.TabIndex = 42
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(510, 2)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(71, 13)
        Me.Label11.TabIndex = 43
        Me.Label11.Text = "Data Emissão"
        '
        'txtDataSaida
        '
        Me.txtDataSaida.BackColor = System.Drawing.Color.Aquamarine
        Me.txtDataSaida.Enabled = False
        Me.txtDataSaida.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDataSaida.Location = New System.Drawing.Point(632, 15)
        Me.txtDataSaida.Name = "txtDataSaida"
        Me.txtDataSaida.Size = New System.Drawing.Size(114, 21)
        Me.txtDataSaida.TabIndex = 44
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(628, 2)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(59, 13)
        Me.Label12.TabIndex = 45
        Me.Label12.Text = "Data Saída"
        '
        'txtChaveAcesso
        '
        Me.txtChaveAcesso.BackColor = System.Drawing.Color.Aquamarine
        Me.txtChaveAcesso.Enabled = False
        Me.txtChaveAcesso.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtChaveAcesso.Location = New System.Drawing.Point(173, 129)
        Me.txtChaveAcesso.Name = "txtChaveAcesso"
        Me.txtChaveAcesso.Size = New System.Drawing.Size(338, 21)
        Me.txtChaveAcesso.TabIndex = 46
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label13.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(170, 117)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(116, 13)
        Me.Label13.TabIndex = 47
        Me.Label13.Text = "Chave de Acesso NF-e"
        '
        'txtProtocolo
        '
        Me.txtProtocolo.BackColor = System.Drawing.Color.Aquamarine
        Me.txtProtocolo.Enabled = False
        Me.txtProtocolo.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtProtocolo.Location = New System.Drawing.Point(514, 129)
        Me.txtProtocolo.Name = "txtProtocolo"
        Me.txtProtocolo.Size = New System.Drawing.Size(114, 21)
        Me.txtProtocolo.TabIndex = 48
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label14.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(510, 117)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(52, 13)
        Me.Label14.TabIndex = 49
        Me.Label14.Text = "Protocolo"
        '
        'txtStatus
        '
        Me.txtStatus.BackColor = System.Drawing.Color.Aquamarine
        Me.txtStatus.Enabled = False
        Me.txtStatus.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStatus.Location = New System.Drawing.Point(632, 129)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.Size = New System.Drawing.Size(114, 21)
        Me.txtStatus.TabIndex = 50
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Label15.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(628, 117)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(38, 13)
        Me.Label15.TabIndex = 51
        Me.Label15.Text = "Status"
        '
        'txtCodInutilizacao
        '
        Me.txtCodInutilizacao.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCodInutilizacao.Location = New System.Drawing.Point(452, 437)
        Me.txtCodInutilizacao.Name = "txtCodInutilizacao"
        Me.txtCodInutilizacao.Size = New System.Drawing.Size(46, 20)
        Me.txtCodInutilizacao.TabIndex = 56
        Me.txtCodInutilizacao.Visible = False
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(321, 419)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(131, 13)
        Me.Label16.TabIndex = 55
        Me.Label16.Text = "Inutilizar Numeração NF-e"
        '
        'GridInu
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.GridInu.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.GridInu.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.GridInu.DefaultCellStyle = DataGridViewCellStyle5
        Me.GridInu.Location = New System.Drawing.Point(23, 434)
        Me.GridInu.Name = "GridInu"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.GridInu.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.GridInu.Size = New System.Drawing.Size(723, 60)
        Me.GridInu.TabIndex = 54
        '
        'txtJustificativaInutilizacao
        '
        Me.txtJustificativaInutilizacao.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtJustificativaInutilizacao.Enabled = False
        Me.txtJustificativaInutilizacao.Location = New System.Drawing.Point(173, 502)
        Me.txtJustificativaInutilizacao.Multiline = True
        Me.txtJustificativaInutilizacao.Name = "txtJustificativaInutilizacao"
        Me.txtJustificativaInutilizacao.Size = New System.Drawing.Size(573, 41)
        Me.txtJustificativaInutilizacao.TabIndex = 53
        '
        'BtnAutorizarInutilizacao
        '
        Me.BtnAutorizarInutilizacao.BackColor = System.Drawing.SystemColors.ControlLight
        Me.BtnAutorizarInutilizacao.Enabled = False
        Me.BtnAutorizarInutilizacao.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnAutorizarInutilizacao.Location = New System.Drawing.Point(24, 502)
        Me.BtnAutorizarInutilizacao.Name = "BtnAutorizarInutilizacao"
        Me.BtnAutorizarInutilizacao.Size = New System.Drawing.Size(132, 41)
        Me.BtnAutorizarInutilizacao.TabIndex = 52
        Me.BtnAutorizarInutilizacao.Text = "Transmitir Inutilização"
        Me.BtnAutorizarInutilizacao.UseVisualStyleBackColor = False
        '
        'btnInutilizar
        '
        Me.btnInutilizar.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnInutilizar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnInutilizar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnInutilizar.ForeColor = System.Drawing.Color.DarkOrchid
        Me.btnInutilizar.Image = My.Resources.Resources.InutilizarNFe
        Me.btnInutilizar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnInutilizar.Location = New System.Drawing.Point(24, 118)
        Me.btnInutilizar.Name = "btnInutilizar"
        Me.btnInutilizar.Size = New System.Drawing.Size(132, 32)
        Me.btnInutilizar.TabIndex = 57
        Me.btnInutilizar.Text = "Inutilizar Faixa Nº"
        Me.btnInutilizar.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnInutilizar.UseVisualStyleBackColor = False
        '
        'cmdAbrirCarta
        '
        Me.cmdAbrirCarta.BackColor = System.Drawing.SystemColors.ControlLight
        Me.cmdAbrirCarta.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAbrirCarta.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAbrirCarta.ForeColor = System.Drawing.Color.DarkCyan
        Me.cmdAbrirCarta.Image = My.Resources.Resources.nfeDanfe1
        Me.cmdAbrirCarta.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAbrirCarta.Location = New System.Drawing.Point(23, 214)
        Me.cmdAbrirCarta.Name = "cmdAbrirCarta"
        Me.cmdAbrirCarta.Size = New System.Drawing.Size(132, 39)
        Me.cmdAbrirCarta.TabIndex = 32
        Me.cmdAbrirCarta.Text = "Carta de Correção"
        Me.cmdAbrirCarta.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdAbrirCarta.UseVisualStyleBackColor = False
        '
        'btnProcurar
        '
        Me.btnProcurar.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnProcurar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnProcurar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnProcurar.Image = My.Resources.Resources.buscar_24x24
        Me.btnProcurar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnProcurar.Location = New System.Drawing.Point(24, 7)
        Me.btnProcurar.Name = "btnProcurar"
        Me.btnProcurar.Size = New System.Drawing.Size(132, 34)
        Me.btnProcurar.TabIndex = 26
        Me.btnProcurar.Text = "Procurar NF-e"
        Me.btnProcurar.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnProcurar.UseVisualStyleBackColor = False
        '
        'btnSair
        '
        Me.btnSair.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnSair.Image = My.Resources.Resources.exit_24x24
        Me.btnSair.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSair.Location = New System.Drawing.Point(752, 7)
        Me.btnSair.Name = "btnSair"
        Me.btnSair.Size = New System.Drawing.Size(34, 33)
        Me.btnSair.TabIndex = 25
        Me.btnSair.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSair.UseVisualStyleBackColor = False
        '
        'btnGerar
        '
        Me.btnGerar.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnGerar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGerar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGerar.Image = My.Resources.Resources.NFe_21
        Me.btnGerar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnGerar.Location = New System.Drawing.Point(24, 44)
        Me.btnGerar.Name = "btnGerar"
        Me.btnGerar.Size = New System.Drawing.Size(132, 31)
        Me.btnGerar.TabIndex = 0
        Me.btnGerar.Text = "Gerar NF-e"
        Me.btnGerar.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnGerar.UseVisualStyleBackColor = False
        Me.btnGerar.Visible = False
        '
        'btnCancelar
        '
        Me.btnCancelar.BackColor = System.Drawing.SystemColors.ControlLight
        Me.btnCancelar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancelar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancelar.ForeColor = System.Drawing.Color.Crimson
        Me.btnCancelar.Image = My.Resources.Resources.Menos
        Me.btnCancelar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancelar.Location = New System.Drawing.Point(23, 169)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(132, 39)
        Me.btnCancelar.TabIndex = 13
        Me.btnCancelar.Text = "Cancela NF-e"
        Me.btnCancelar.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCancelar.UseVisualStyleBackColor = False
        Me.btnCancelar.Visible = False
        '
        'cmdConsultaSituacao
        '
        Me.cmdConsultaSituacao.BackColor = System.Drawing.SystemColors.ControlLight
        Me.cmdConsultaSituacao.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdConsultaSituacao.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdConsultaSituacao.ForeColor = System.Drawing.Color.DarkGreen
        Me.cmdConsultaSituacao.Image = My.Resources.Resources.nfe12
        Me.cmdConsultaSituacao.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdConsultaSituacao.Location = New System.Drawing.Point(24, 81)
        Me.cmdConsultaSituacao.Name = "cmdConsultaSituacao"
        Me.cmdConsultaSituacao.Size = New System.Drawing.Size(132, 31)
        Me.cmdConsultaSituacao.TabIndex = 5
        Me.cmdConsultaSituacao.Text = "Consulta Situação"
        Me.cmdConsultaSituacao.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdConsultaSituacao.UseVisualStyleBackColor = False
        Me.cmdConsultaSituacao.Visible = False
        '
        'btnDistribuicao
        '
        Me.btnDistribuicao.Location = New System.Drawing.Point(752, 83)
        Me.btnDistribuicao.Name = "btnDistribuicao"
        Me.btnDistribuicao.Size = New System.Drawing.Size(33, 28)
        Me.btnDistribuicao.TabIndex = 58
        Me.btnDistribuicao.Text = "Distri"
        Me.btnDistribuicao.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ClientSize = New System.Drawing.Size(788, 552)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnDistribuicao)
        Me.Controls.Add(Me.btnInutilizar)
        Me.Controls.Add(Me.txtCodInutilizacao)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.GridInu)
        Me.Controls.Add(Me.txtJustificativaInutilizacao)
        Me.Controls.Add(Me.BtnAutorizarInutilizacao)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.txtProtocolo)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.txtChaveAcesso)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.txtDataSaida)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.txtDataEmissao)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.txtDataCadastro)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.ComboFilial)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtCidade)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtEndereco)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtCodigoCarta)
        Me.Controls.Add(Me.cmdAbrirCarta)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Grid)
        Me.Controls.Add(Me.txtCodFilial)
        Me.Controls.Add(Me.TxtCNPJ)
        Me.Controls.Add(Me.txtCliente)
        Me.Controls.Add(Me.txtNumero)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.btnProcurar)
        Me.Controls.Add(Me.btnSair)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtCodigo)
        Me.Controls.Add(Me.btnGerar)
        Me.Controls.Add(Me.txtCorrecao)
        Me.Controls.Add(Me.btnCartaCorrecao)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.cmdConsultaSituacao)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtResultado)
        Me.Controls.Add(Me.chkSair)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Autorizador NF-e"
        CType(Me.Grid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridInu, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnGerar As Button
    Friend WithEvents txtResultado As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents cmdConsultaSituacao As Button
    Friend WithEvents chkSair As CheckBox
    Friend WithEvents btnCancelar As Button
    Friend WithEvents btnCartaCorrecao As Button
    Friend WithEvents txtCorrecao As TextBox
    Friend WithEvents TxtCNPJ As TextBox
    Friend WithEvents txtCliente As TextBox
    Friend WithEvents txtNumero As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents btnProcurar As Button
    Friend WithEvents btnSair As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents txtCodigo As TextBox
    Friend WithEvents txtCodFilial As TextBox
    Friend WithEvents Grid As DataGridView
    Friend WithEvents Label7 As Label
    Friend WithEvents cmdAbrirCarta As Button
    Friend WithEvents txtCodigoCarta As TextBox
    Friend WithEvents txtEndereco As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtCidade As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents ComboFilial As ComboBox
    Friend WithEvents Label9 As Label
    Friend WithEvents txtDataCadastro As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents txtDataEmissao As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents txtDataSaida As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents txtChaveAcesso As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents txtProtocolo As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents txtStatus As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents txtCodInutilizacao As TextBox
    Friend WithEvents Label16 As Label
    Friend WithEvents GridInu As DataGridView
    Friend WithEvents txtJustificativaInutilizacao As TextBox
    Friend WithEvents BtnAutorizarInutilizacao As Button
    Friend WithEvents btnInutilizar As Button
    Friend WithEvents btnDistribuicao As Button
End Class

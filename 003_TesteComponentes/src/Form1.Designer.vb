<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.btnGeraXMLs = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtQtde = New System.Windows.Forms.TextBox()
        Me.txtArquivo = New System.Windows.Forms.TextBox()
        Me.btnAssinar = New System.Windows.Forms.Button()
        Me.btnValidar = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtResultado = New System.Windows.Forms.TextBox()
        Me.btnGerarLote = New System.Windows.Forms.Button()
        Me.btnEnviarLote = New System.Windows.Forms.Button()
        Me.btnStatus = New System.Windows.Forms.Button()
        Me.txtLote = New System.Windows.Forms.TextBox()
        Me.txtNumeroCte = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnRetorno = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtNumeroRecibo = New System.Windows.Forms.TextBox()
        Me.btnConsultaCte = New System.Windows.Forms.Button()
        Me.btnInutilizaCte = New System.Windows.Forms.Button()
        Me.btnCancelaCte = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtManCodigo = New System.Windows.Forms.TextBox()
        Me.btnManifesto = New System.Windows.Forms.Button()
        Me.btnAssinaManifesto = New System.Windows.Forms.Button()
        Me.btnValida = New System.Windows.Forms.Button()
        Me.btnEnviaMDFe = New System.Windows.Forms.Button()
        Me.btnMDFeConsLote = New System.Windows.Forms.Button()
        Me.btnEncerra = New System.Windows.Forms.Button()
        Me.btnCancelaMDFe = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtCertificado = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtRecibo = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtChaveMDFe = New System.Windows.Forms.TextBox()
        Me.Protocolo = New System.Windows.Forms.Label()
        Me.txtProtocolo = New System.Windows.Forms.TextBox()
        Me.btnConsMDFe = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtCodigo = New System.Windows.Forms.TextBox()
        Me.btnCarta = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnGeraXMLs
        '
        Me.btnGeraXMLs.Location = New System.Drawing.Point(28, 35)
        Me.btnGeraXMLs.Name = "btnGeraXMLs"
        Me.btnGeraXMLs.Size = New System.Drawing.Size(75, 23)
        Me.btnGeraXMLs.TabIndex = 0
        Me.btnGeraXMLs.Text = "Gera XMLs"
        Me.btnGeraXMLs.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(137, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(69, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Qtde de Ctes"
        '
        'txtQtde
        '
        Me.txtQtde.Location = New System.Drawing.Point(140, 38)
        Me.txtQtde.Name = "txtQtde"
        Me.txtQtde.Size = New System.Drawing.Size(54, 20)
        Me.txtQtde.TabIndex = 2
        Me.txtQtde.Text = "3"
        '
        'txtArquivo
        '
        Me.txtArquivo.Location = New System.Drawing.Point(28, 115)
        Me.txtArquivo.Name = "txtArquivo"
        Me.txtArquivo.Size = New System.Drawing.Size(476, 20)
        Me.txtArquivo.TabIndex = 3
        Me.txtArquivo.Text = "C:\Program Files\Valmeno\MDFe\xmlgerados\MDFe351708112223330001815800000000003" & _
    "01000000307_Assinado.xml"
        '
        'btnAssinar
        '
        Me.btnAssinar.Location = New System.Drawing.Point(172, 158)
        Me.btnAssinar.Name = "btnAssinar"
        Me.btnAssinar.Size = New System.Drawing.Size(77, 23)
        Me.btnAssinar.TabIndex = 4
        Me.btnAssinar.Text = "Assinar"
        Me.btnAssinar.UseVisualStyleBackColor = True
        '
        'btnValidar
        '
        Me.btnValidar.Location = New System.Drawing.Point(255, 158)
        Me.btnValidar.Name = "btnValidar"
        Me.btnValidar.Size = New System.Drawing.Size(75, 23)
        Me.btnValidar.TabIndex = 5
        Me.btnValidar.Text = "Validar"
        Me.btnValidar.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(25, 99)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(43, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Arquivo"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(25, 219)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Resultado"
        '
        'txtResultado
        '
        Me.txtResultado.Location = New System.Drawing.Point(28, 235)
        Me.txtResultado.Name = "txtResultado"
        Me.txtResultado.Size = New System.Drawing.Size(476, 20)
        Me.txtResultado.TabIndex = 7
        '
        'btnGerarLote
        '
        Me.btnGerarLote.Location = New System.Drawing.Point(336, 157)
        Me.btnGerarLote.Name = "btnGerarLote"
        Me.btnGerarLote.Size = New System.Drawing.Size(81, 22)
        Me.btnGerarLote.TabIndex = 9
        Me.btnGerarLote.Text = "Gerar Lote"
        Me.btnGerarLote.UseVisualStyleBackColor = True
        '
        'btnEnviarLote
        '
        Me.btnEnviarLote.Location = New System.Drawing.Point(423, 157)
        Me.btnEnviarLote.Name = "btnEnviarLote"
        Me.btnEnviarLote.Size = New System.Drawing.Size(81, 22)
        Me.btnEnviarLote.TabIndex = 10
        Me.btnEnviarLote.Text = "Enviar Lote"
        Me.btnEnviarLote.UseVisualStyleBackColor = True
        '
        'btnStatus
        '
        Me.btnStatus.Location = New System.Drawing.Point(28, 160)
        Me.btnStatus.Name = "btnStatus"
        Me.btnStatus.Size = New System.Drawing.Size(138, 21)
        Me.btnStatus.TabIndex = 11
        Me.btnStatus.Text = "Status WebService"
        Me.btnStatus.UseVisualStyleBackColor = True
        '
        'txtLote
        '
        Me.txtLote.Location = New System.Drawing.Point(370, 38)
        Me.txtLote.Name = "txtLote"
        Me.txtLote.Size = New System.Drawing.Size(83, 20)
        Me.txtLote.TabIndex = 12
        '
        'txtNumeroCte
        '
        Me.txtNumeroCte.Location = New System.Drawing.Point(262, 38)
        Me.txtNumeroCte.Name = "txtNumeroCte"
        Me.txtNumeroCte.Size = New System.Drawing.Size(54, 20)
        Me.txtNumeroCte.TabIndex = 14
        Me.txtNumeroCte.Text = "3"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(259, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 13)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "Número Cte:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(369, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(71, 13)
        Me.Label5.TabIndex = 15
        Me.Label5.Text = "Número Lote:"
        '
        'btnRetorno
        '
        Me.btnRetorno.Location = New System.Drawing.Point(28, 186)
        Me.btnRetorno.Name = "btnRetorno"
        Me.btnRetorno.Size = New System.Drawing.Size(138, 22)
        Me.btnRetorno.TabIndex = 16
        Me.btnRetorno.Text = "Retorno Processamento"
        Me.btnRetorno.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(492, 22)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(84, 13)
        Me.Label6.TabIndex = 18
        Me.Label6.Text = "Número Recibo:"
        '
        'txtNumeroRecibo
        '
        Me.txtNumeroRecibo.Location = New System.Drawing.Point(493, 38)
        Me.txtNumeroRecibo.Name = "txtNumeroRecibo"
        Me.txtNumeroRecibo.Size = New System.Drawing.Size(83, 20)
        Me.txtNumeroRecibo.TabIndex = 17
        '
        'btnConsultaCte
        '
        Me.btnConsultaCte.Location = New System.Drawing.Point(172, 187)
        Me.btnConsultaCte.Name = "btnConsultaCte"
        Me.btnConsultaCte.Size = New System.Drawing.Size(158, 21)
        Me.btnConsultaCte.TabIndex = 19
        Me.btnConsultaCte.Text = "ConsultaCTe"
        Me.btnConsultaCte.UseVisualStyleBackColor = True
        '
        'btnInutilizaCte
        '
        Me.btnInutilizaCte.Location = New System.Drawing.Point(336, 185)
        Me.btnInutilizaCte.Name = "btnInutilizaCte"
        Me.btnInutilizaCte.Size = New System.Drawing.Size(81, 21)
        Me.btnInutilizaCte.TabIndex = 20
        Me.btnInutilizaCte.Text = "InutilizaCTe"
        Me.btnInutilizaCte.UseVisualStyleBackColor = True
        '
        'btnCancelaCte
        '
        Me.btnCancelaCte.Location = New System.Drawing.Point(423, 185)
        Me.btnCancelaCte.Name = "btnCancelaCte"
        Me.btnCancelaCte.Size = New System.Drawing.Size(81, 21)
        Me.btnCancelaCte.TabIndex = 21
        Me.btnCancelaCte.Text = "CancelaCTe"
        Me.btnCancelaCte.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(559, 111)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(89, 13)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = "Manifesto Código"
        '
        'txtManCodigo
        '
        Me.txtManCodigo.Location = New System.Drawing.Point(560, 127)
        Me.txtManCodigo.Name = "txtManCodigo"
        Me.txtManCodigo.Size = New System.Drawing.Size(83, 20)
        Me.txtManCodigo.TabIndex = 22
        Me.txtManCodigo.Text = "3354"
        '
        'btnManifesto
        '
        Me.btnManifesto.Location = New System.Drawing.Point(561, 154)
        Me.btnManifesto.Name = "btnManifesto"
        Me.btnManifesto.Size = New System.Drawing.Size(85, 27)
        Me.btnManifesto.TabIndex = 24
        Me.btnManifesto.Text = "Gera MDFe"
        Me.btnManifesto.UseVisualStyleBackColor = True
        '
        'btnAssinaManifesto
        '
        Me.btnAssinaManifesto.Location = New System.Drawing.Point(561, 189)
        Me.btnAssinaManifesto.Name = "btnAssinaManifesto"
        Me.btnAssinaManifesto.Size = New System.Drawing.Size(86, 30)
        Me.btnAssinaManifesto.TabIndex = 25
        Me.btnAssinaManifesto.Text = "Assinar"
        Me.btnAssinaManifesto.UseVisualStyleBackColor = True
        '
        'btnValida
        '
        Me.btnValida.Location = New System.Drawing.Point(561, 225)
        Me.btnValida.Name = "btnValida"
        Me.btnValida.Size = New System.Drawing.Size(85, 29)
        Me.btnValida.TabIndex = 26
        Me.btnValida.Text = "Validar"
        Me.btnValida.UseVisualStyleBackColor = True
        '
        'btnEnviaMDFe
        '
        Me.btnEnviaMDFe.Location = New System.Drawing.Point(562, 262)
        Me.btnEnviaMDFe.Name = "btnEnviaMDFe"
        Me.btnEnviaMDFe.Size = New System.Drawing.Size(80, 34)
        Me.btnEnviaMDFe.TabIndex = 27
        Me.btnEnviaMDFe.Text = "EnviaMDFe"
        Me.btnEnviaMDFe.UseVisualStyleBackColor = True
        '
        'btnMDFeConsLote
        '
        Me.btnMDFeConsLote.Location = New System.Drawing.Point(564, 304)
        Me.btnMDFeConsLote.Name = "btnMDFeConsLote"
        Me.btnMDFeConsLote.Size = New System.Drawing.Size(77, 35)
        Me.btnMDFeConsLote.TabIndex = 28
        Me.btnMDFeConsLote.Text = "Consulta Lote"
        Me.btnMDFeConsLote.UseVisualStyleBackColor = True
        '
        'btnEncerra
        '
        Me.btnEncerra.Location = New System.Drawing.Point(655, 156)
        Me.btnEncerra.Name = "btnEncerra"
        Me.btnEncerra.Size = New System.Drawing.Size(103, 24)
        Me.btnEncerra.TabIndex = 29
        Me.btnEncerra.Text = "Encerrar"
        Me.btnEncerra.UseVisualStyleBackColor = True
        '
        'btnCancelaMDFe
        '
        Me.btnCancelaMDFe.Location = New System.Drawing.Point(658, 194)
        Me.btnCancelaMDFe.Name = "btnCancelaMDFe"
        Me.btnCancelaMDFe.Size = New System.Drawing.Size(99, 24)
        Me.btnCancelaMDFe.TabIndex = 30
        Me.btnCancelaMDFe.Text = "Cancelar"
        Me.btnCancelaMDFe.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(25, 269)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(57, 13)
        Me.Label8.TabIndex = 32
        Me.Label8.Text = "Certificado"
        '
        'txtCertificado
        '
        Me.txtCertificado.Location = New System.Drawing.Point(28, 285)
        Me.txtCertificado.Name = "txtCertificado"
        Me.txtCertificado.Size = New System.Drawing.Size(121, 20)
        Me.txtCertificado.TabIndex = 31
        Me.txtCertificado.Text = "4EE02FC400E7DF5C"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(169, 269)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(41, 13)
        Me.Label9.TabIndex = 34
        Me.Label9.Text = "Recibo"
        '
        'txtRecibo
        '
        Me.txtRecibo.Location = New System.Drawing.Point(172, 285)
        Me.txtRecibo.Name = "txtRecibo"
        Me.txtRecibo.Size = New System.Drawing.Size(100, 20)
        Me.txtRecibo.TabIndex = 33
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(27, 308)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(70, 13)
        Me.Label10.TabIndex = 36
        Me.Label10.Text = "Chave MDFe"
        '
        'txtChaveMDFe
        '
        Me.txtChaveMDFe.Location = New System.Drawing.Point(30, 324)
        Me.txtChaveMDFe.Name = "txtChaveMDFe"
        Me.txtChaveMDFe.Size = New System.Drawing.Size(387, 20)
        Me.txtChaveMDFe.TabIndex = 35
        Me.txtChaveMDFe.Text = "35170811222333000181580000000000301000000307"
        '
        'Protocolo
        '
        Me.Protocolo.AutoSize = True
        Me.Protocolo.Location = New System.Drawing.Point(297, 269)
        Me.Protocolo.Name = "Protocolo"
        Me.Protocolo.Size = New System.Drawing.Size(52, 13)
        Me.Protocolo.TabIndex = 38
        Me.Protocolo.Text = "Protocolo"
        '
        'txtProtocolo
        '
        Me.txtProtocolo.Location = New System.Drawing.Point(300, 285)
        Me.txtProtocolo.Name = "txtProtocolo"
        Me.txtProtocolo.Size = New System.Drawing.Size(100, 20)
        Me.txtProtocolo.TabIndex = 37
        '
        'btnConsMDFe
        '
        Me.btnConsMDFe.Location = New System.Drawing.Point(660, 226)
        Me.btnConsMDFe.Name = "btnConsMDFe"
        Me.btnConsMDFe.Size = New System.Drawing.Size(96, 28)
        Me.btnConsMDFe.TabIndex = 39
        Me.btnConsMDFe.Text = "Consulta"
        Me.btnConsMDFe.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(420, 269)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(59, 13)
        Me.Label11.TabIndex = 41
        Me.Label11.Text = "Código Cte"
        '
        'txtCodigo
        '
        Me.txtCodigo.Location = New System.Drawing.Point(421, 285)
        Me.txtCodigo.Name = "txtCodigo"
        Me.txtCodigo.Size = New System.Drawing.Size(83, 20)
        Me.txtCodigo.TabIndex = 40
        Me.txtCodigo.Text = "14571"
        '
        'btnCarta
        '
        Me.btnCarta.Location = New System.Drawing.Point(423, 325)
        Me.btnCarta.Name = "btnCarta"
        Me.btnCarta.Size = New System.Drawing.Size(81, 19)
        Me.btnCarta.TabIndex = 42
        Me.btnCarta.Text = "Carta"
        Me.btnCarta.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(765, 349)
        Me.Controls.Add(Me.btnCarta)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.txtCodigo)
        Me.Controls.Add(Me.btnConsMDFe)
        Me.Controls.Add(Me.Protocolo)
        Me.Controls.Add(Me.txtProtocolo)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtChaveMDFe)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtRecibo)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtCertificado)
        Me.Controls.Add(Me.btnCancelaMDFe)
        Me.Controls.Add(Me.btnEncerra)
        Me.Controls.Add(Me.btnMDFeConsLote)
        Me.Controls.Add(Me.btnEnviaMDFe)
        Me.Controls.Add(Me.btnValida)
        Me.Controls.Add(Me.btnAssinaManifesto)
        Me.Controls.Add(Me.btnManifesto)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtManCodigo)
        Me.Controls.Add(Me.btnCancelaCte)
        Me.Controls.Add(Me.btnInutilizaCte)
        Me.Controls.Add(Me.btnConsultaCte)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtNumeroRecibo)
        Me.Controls.Add(Me.btnRetorno)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtNumeroCte)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtLote)
        Me.Controls.Add(Me.btnStatus)
        Me.Controls.Add(Me.btnEnviarLote)
        Me.Controls.Add(Me.btnGerarLote)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtResultado)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnValidar)
        Me.Controls.Add(Me.btnAssinar)
        Me.Controls.Add(Me.txtArquivo)
        Me.Controls.Add(Me.txtQtde)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnGeraXMLs)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnGeraXMLs As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtQtde As System.Windows.Forms.TextBox
    Friend WithEvents txtArquivo As System.Windows.Forms.TextBox
    Friend WithEvents btnAssinar As System.Windows.Forms.Button
    Friend WithEvents btnValidar As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtResultado As System.Windows.Forms.TextBox
    Friend WithEvents btnGerarLote As System.Windows.Forms.Button
    Friend WithEvents btnEnviarLote As System.Windows.Forms.Button
    Friend WithEvents btnStatus As System.Windows.Forms.Button
    Friend WithEvents txtLote As System.Windows.Forms.TextBox
    Friend WithEvents txtNumeroCte As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnRetorno As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtNumeroRecibo As System.Windows.Forms.TextBox
    Friend WithEvents btnConsultaCte As System.Windows.Forms.Button
    Friend WithEvents btnInutilizaCte As System.Windows.Forms.Button
    Friend WithEvents btnCancelaCte As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtManCodigo As System.Windows.Forms.TextBox
    Friend WithEvents btnManifesto As System.Windows.Forms.Button
    Friend WithEvents btnAssinaManifesto As System.Windows.Forms.Button
    Friend WithEvents btnValida As System.Windows.Forms.Button
    Friend WithEvents btnEnviaMDFe As System.Windows.Forms.Button
    Friend WithEvents btnMDFeConsLote As System.Windows.Forms.Button
    Friend WithEvents btnEncerra As System.Windows.Forms.Button
    Friend WithEvents btnCancelaMDFe As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtCertificado As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtRecibo As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtChaveMDFe As System.Windows.Forms.TextBox
    Friend WithEvents Protocolo As System.Windows.Forms.Label
    Friend WithEvents txtProtocolo As System.Windows.Forms.TextBox
    Friend WithEvents btnConsMDFe As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtCodigo As System.Windows.Forms.TextBox
    Friend WithEvents btnCarta As System.Windows.Forms.Button

End Class

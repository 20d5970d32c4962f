Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Emissor
Imports TorteRix

''' <summary>
''' The jobs of Emissor through Form1 as the program joins them, against the stand-ins that test.sh
''' starts: the boxes the user sets, then the public sub that the button calls. Each test works on
''' invoices of its own, copied from the sample invoice 1 (filial MIR, client with the CNPJ of filial
''' CPS) under a new code, still without a number.
''' </summary>
Public Class EmissorTela

    Private Shared ReadOnly db As New Banco.DB

    ''' <summary>
    ''' A new invoice in digitação like invoice 1, with its items, for the filial.
    ''' </summary>
    Private Shared Sub NovaNota(ByVal codigo As Integer, Optional ByVal filial As Integer = 1, Optional ByVal cfop As String = "5102")
        db.ExecutaComando("INSERT INTO cNFE (nfeCodigo, filCodigo, cliCodigo, natCodigo, nfeNumero, nfeStatus, nfeDataCadastro, nfeDataEmissao, " &
                          " nfeDataSaida, nfeCPF, nfeEndereco, nfeEnderecoNumero, nfeCidade, SiglaUF) SELECT @codigo, @filial, cliCodigo, natCodigo, 0, 0, " &
                          " nfeDataCadastro, nfeDataEmissao, nfeDataSaida, nfeCPF, nfeEndereco, nfeEnderecoNumero, nfeCidade, SiglaUF FROM cNFE WHERE nfeCodigo = 1",
                          New SqlParameter("@codigo", codigo), New SqlParameter("@filial", filial))
        db.ExecutaComando("INSERT INTO cNFeItens (iteCodigo, nfeCodigo, iteCodigoProduto, iteDescricao, iteNCM, iteCFOP, iteUnidade, iteQuantidade, " &
                          " iteValorUnitario, iteValorTotal) SELECT iteCodigo + @codigo * 10, @codigo, iteCodigoProduto, iteDescricao, iteNCM, @cfop, iteUnidade, " &
                          " iteQuantidade, iteValorUnitario, iteValorTotal FROM cNFeItens WHERE nfeCodigo = 1",
                          New SqlParameter("@codigo", codigo), New SqlParameter("@cfop", cfop))
    End Sub

    ''' <summary>
    ''' The form with the invoice open, as CLIENTECO opens it, its filial picked and "Sair" off.
    ''' </summary>
    Private Shared Function Aberta(ByVal codigo As Integer, Optional ByVal filial As Integer = 1) As Form1
        Dim tela As New Form1
        tela.chkSair.Checked = False
        tela.txtCodigo.Text = codigo
        tela.MostraCliente()
        tela.txtCodFilial.Text = filial
        Return tela
    End Function

    ''' <summary>
    ''' A new invoice sent with the Gerar button; it must come back authorized.
    ''' </summary>
    Private Shared Function Enviada(ByVal codigo As Integer) As Form1
        NovaNota(codigo)
        Dim tela As Form1 = Aberta(codigo)
        tela.Gerar()
        Assert.Equal("Autorizado o uso da NF-e!!!", tela.txtResultado.Text)
        Return tela
    End Function

    Private Shared Function Nota(ByVal codigo As Integer) As DataRow
        Return Linha("SELECT nfeNumero, nfeStatus, nfeChave, nfeProtocolo, nfeJustificativa, msgRetorno FROM cNFE WHERE nfeCodigo = @codigo", codigo)
    End Function

    <Fact>
    Public Sub GerarNumeraEnviaEMostraChaveEProtocolo()
        NovaNota(201)
        Dim proximo As Integer = CInt(Linha("SELECT max(nfeNumero) + 1 FROM cNFE WHERE filCodigo = 1")(0))
        Dim tela As Form1 = Aberta(201)
        Assert.Equal("0", tela.txtNumero.Text)
        Assert.Equal("Em digitação", tela.txtStatus.Text)

        tela.Gerar()

        Assert.Equal("Autorizado o uso da NF-e!!!", tela.txtResultado.Text)
        Assert.Equal(proximo.ToString, tela.txtNumero.Text)
        Dim chave As String = tela.txtChaveAcesso.Text
        Assert.Equal(44, chave.Length)
        Assert.Equal(funcoesNfe.modulo11(chave.Substring(0, 43)).ToString, chave.Substring(43))
        With Nota(201)
            Assert.Equal(proximo, CInt(.Item("nfeNumero")))
            Assert.Equal(1, CInt(.Item("nfeStatus")))
            Assert.Equal(chave, .Item("nfeChave"))
            Assert.Equal(tela.txtProtocolo.Text, .Item("nfeProtocolo"))
            Assert.NotEqual("", tela.txtProtocolo.Text)
        End With
    End Sub

    <Fact>
    Public Sub ConsultarSituacaoDaNotaAutorizada()
        Enviada(202)
        db.ExecutaComando("UPDATE cNFE SET nfeStatus = 4 WHERE nfeCodigo = 202")
        Dim tela As Form1 = Aberta(202)

        tela.ConsultarSituacao()

        Assert.Equal("Autorizado o uso da NF-e", tela.txtResultado.Text)
        Assert.Equal("Autorizado o uso", tela.txtStatus.Text)
        Assert.Equal(1, CInt(Nota(202)("nfeStatus")))
        Assert.Equal("Autorizado o uso da NF-e", Nota(202)("msgRetorno"))

        ' The Gerar button then sends it no more.
        Dim protocolo As String = Nota(202)("nfeProtocolo")
        GetType(Form1).GetMethod("btnGerar_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tela, {tela.btnGerar, EventArgs.Empty})
        Assert.StartsWith("NF-e já Autorizada!!!", tela.txtResultado.Text)
        Assert.Equal(protocolo, Nota(202)("nfeProtocolo"))
    End Sub

    <Fact>
    Public Sub CancelarComJustificativaEConsultaDizCancelada()
        Dim tela As Form1 = Enviada(203)
        ' FormJustificativa hands the text over in txtResultado.Tag.
        tela.txtResultado.Tag = "Cliente desistiu da compra do pedido"

        tela.Cancelar()

        Assert.Equal("Cancelamento de NF-e homologado", tela.txtResultado.Text)
        Assert.Equal("Cliente desistiu da compra do pedido", Nota(203)("nfeJustificativa"))
        tela.ConsultarSituacao()
        Assert.Equal("Cancelada", tela.txtStatus.Text)
        Assert.Equal(3, CInt(Nota(203)("nfeStatus")))

        ' A cancelled invoice cannot be cancelled again.
        tela.Cancelar()
        Assert.NotEqual("Cancelamento de NF-e homologado", tela.txtResultado.Text)
        Assert.Equal(3, CInt(Nota(203)("nfeStatus")))
    End Sub

    <Fact>
    Public Sub CartaDeCorrecaoEnviaACartaEscolhidaNaGrade()
        Dim tela As Form1 = Enviada(204)
        db.ExecutaComando("INSERT INTO cCartaCorrecaoNFe (carCodigo, nfeCodigo, Seq, Data, Valor, transmitida) VALUES " &
                          " (2041, 204, 1, getdate(), 'ONDE SE LE NUMERO 50 LEIA-SE NUMERO 500', 0), (2042, 204, 2, getdate(), 'ONDE SE LE CAMPINAS LEIA-SE MIRASSOL', 0)")
        ' Double-clicking the second letter in the grid.
        tela.txtCodigoCarta.Text = "2042"
        NFE.Geral.CodCarta = 2042
        tela.MostraCarta()
        Assert.Equal("ONDE SE LE CAMPINAS LEIA-SE MIRASSOL", tela.txtCorrecao.Text)
        Assert.True(tela.btnCartaCorrecao.Enabled)

        tela.Carta()

        Assert.Equal("Evento registrado e vinculado a NF-e", Nota(204)("msgRetorno"))
        Dim carta As DataRow = Linha("SELECT transmitida, Retorno, Protocolo FROM cCartaCorrecaoNFe WHERE carCodigo = @codigo", 2042)
        Assert.True(CBool(carta("transmitida")))
        Assert.Equal("Evento registrado e vinculado a NF-e", carta("Retorno"))
        Assert.NotEqual("", carta("Protocolo").ToString)
        Assert.StartsWith("Evento registrado e vinculado a NF-e Protocolo nº " & carta("Protocolo").ToString & " Autorizada em ", tela.txtResultado.Text)
        Assert.False(CBool(Linha("SELECT transmitida FROM cCartaCorrecaoNFe WHERE carCodigo = @codigo", 2041)(0)))

        ' The letter is sent once.
        tela.Carta()
        Assert.Equal("Nenhuma carta de correção a transmitir", Nota(204)("msgRetorno"))
    End Sub

    <Fact>
    Public Sub InutilizarAFaixaEscolhida()
        db.ExecutaComando("INSERT INTO cInutilizar (inuCodigo, filCodigo, inuInicio, inuFim, inuJustificativa, inuAutorizado) VALUES (205, 1, 900100, 900105, 'NUMERACAO PULADA POR FALHA NO SISTEMA', 0)")
        Dim tela As New Form1
        tela.txtCodInutilizacao.Text = "205"

        tela.Inutilizar()

        Dim faixa As DataRow = Linha("SELECT inuAutorizado, inuProtocolo, inuData FROM cInutilizar WHERE inuCodigo = @codigo", 205)
        Assert.True(CBool(faixa("inuAutorizado")))
        Assert.NotEqual("", faixa("inuProtocolo").ToString)
        Assert.StartsWith("Inutilização de número homologado Protocolo nº " & faixa("inuProtocolo").ToString & " Autorizada em ", tela.txtResultado.Text)
    End Sub

    <Fact>
    Public Sub DistribuirGuardaAsNotasDestinadasAFilial()
        Dim chave As String = Enviada(206).txtChaveAcesso.Text
        ' The client of the invoice has the CNPJ of filial 3 (CPS).
        NFE.Geral.CodFilial = 3
        Dim tela As New Form1

        tela.Distribuir()

        Assert.Equal("Documento localizado", tela.txtResultado.Text)
        Assert.Contains(Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "DFe*.xml"), Function(f) File.ReadAllText(f).Contains(chave))
    End Sub

    <Fact>
    Public Sub ProcuraPeloNumeroDaFilial()
        Dim primeira As Form1 = Enviada(207)
        Dim tela As New Form1
        tela.txtCodFilial.Text = "1"
        tela.txtNumero.Text = primeira.txtNumero.Text

        tela.MostraClienteNFe()

        Assert.Equal("207", tela.txtCodigo.Text)
        Assert.Equal("COMERCIO DE CEREAIS BOA SAFRA LTDA", tela.txtCliente.Text)
        Assert.Equal(primeira.txtChaveAcesso.Text, tela.txtChaveAcesso.Text)
        Assert.Equal("Autorizado o uso", tela.txtStatus.Text)

        ' An invoice with a number but not sent yet: no key, no protocol.
        NovaNota(211)
        db.ExecutaComando("UPDATE cNFE SET nfeNumero = 900211 WHERE nfeCodigo = 211")
        tela.txtNumero.Text = "900211"
        tela.MostraClienteNFe()
        Assert.Equal("211", tela.txtCodigo.Text)
        Assert.Equal("", tela.txtChaveAcesso.Text)
        ' A number or code that names no invoice, and Enter on an empty box, change nothing.
        tela.txtNumero.Text = "999999"
        tela.MostraClienteNFe()
        tela.txtNumero.Text = ""
        tela.MostraClienteNFe()
        tela.txtCodigo.Text = "999999"
        tela.MostraCliente()
        Assert.Equal("COMERCIO DE CEREAIS BOA SAFRA LTDA", tela.txtCliente.Text)

        ' CLIENTECA's list of the one filial keeps its entry.
        NFE.Geral.CodFilial = 1
        tela.MostraFilial()
        Assert.Equal(1, CType(tela.ComboFilial.DataSource, DataTable).Rows.Count)
    End Sub

    <Fact>
    Public Sub PesquisaListaAsNotasDaFilialNoStatusEscolhido()
        Enviada(210)
        NFE.Geral.CodFilial = 1
        Dim busca As New Form2
        busca.Show()
        ' Checking another status leaves it checked, and it alone.
        busca.chkAutorizadoUso.Checked = True
        Assert.True(busca.chkAutorizadoUso.Checked)
        Assert.False(busca.chkDigitacao.Checked)
        ' Typed text that names no filial (the combo loses its pick) keeps the filial.
        busca.ComboFilial.SelectedIndex = -1
        busca.ComboFilial.Text = "XYZ"
        busca.btnPesquisar.PerformClick()
        Assert.Equal(1, NFE.Geral.CodFilial)
        Dim linhas = busca.Grid.Rows.Cast(Of Windows.Forms.DataGridViewRow).Where(Function(r) Not r.IsNewRow).ToList
        Assert.Contains(linhas, Function(r) CInt(r.Cells(0).Value) = 210)
        Assert.All(linhas, Sub(r) Assert.Equal("Autorizado o uso", r.Cells(7).Value))
        busca.Close()
    End Sub

    <Fact>
    Public Sub FalhaDeSchemaRejeitaANotaEMostraAChave()
        ' CFOP 999 breaks the schema; the key is stored with an empty protocol.
        NovaNota(208, cfop:="999")
        Dim tela As Form1 = Aberta(208)

        tela.Gerar()

        Assert.StartsWith("Erro ao Validar a NFe: Resultado da validação " & vbCrLf & vbCrLf, tela.txtResultado.Text)
        Assert.EndsWith(vbCrLf & "...Fim da validação!!!", tela.txtResultado.Text)
        Assert.Equal(4, CInt(Nota(208)("nfeStatus")))
        Assert.Equal(44, tela.txtChaveAcesso.Text.Length)
        Assert.Equal("", tela.txtProtocolo.Text)
    End Sub

    <Fact>
    Public Sub FilialSemCertificadoNaoEnvia()
        db.ExecutaComando("INSERT INTO cFilial (filCodigo, filSigla, filNome, filRazaoSocial, filCNPJ, filIE, filEndereco, filNumero, filBairro, filCEP, " &
                          " cidCodigo, Ambiente, filTPEmiss, filNumeroSerie) SELECT 209, 'TST', filNome, filRazaoSocial, filCNPJ, filIE, filEndereco, filNumero, " &
                          " filBairro, filCEP, cidCodigo, Ambiente, filTPEmiss, '0BADC0DE0BADC0DE' FROM cFilial WHERE filCodigo = 1")
        NovaNota(209, filial:=209)
        Dim tela As Form1 = Aberta(209, 209)

        tela.Gerar()

        Assert.Equal("Certificado digital não encontrado", tela.txtResultado.Text)
        Assert.Equal(0, CInt(Nota(209)("nfeStatus")))
    End Sub

End Class

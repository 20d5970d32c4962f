Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports TorteRix

''' <summary>
''' The jobs of Emissor through NFE.NFeRoute as Form1 calls them, against the stand-ins that
''' test.sh starts. Each test works on invoices of its own, copied from the sample invoice 1 (filial
''' MIR, client with the CNPJ of filial CPS) under a new code and a number not sent before.
''' </summary>
Public Class Emissor

    Private Shared ReadOnly db As New Banco.DB
    Private Shared ReadOnly sorteio As New Random()

    ''' <summary>
    ''' A new invoice in digitação like invoice 1, with its items, for the filial.
    ''' </summary>
    Private Shared Sub NovaNota(ByVal codigo As Integer, Optional ByVal filial As Integer = 1, Optional ByVal cfop As String = "5102")
        db.ExecutaComando("INSERT INTO cNFE (nfeCodigo, filCodigo, cliCodigo, natCodigo, nfeNumero, nfeStatus, nfeDataCadastro, nfeDataEmissao, " &
                          " nfeDataSaida, nfeCPF, nfeEndereco, nfeEnderecoNumero, nfeCidade, SiglaUF) SELECT @codigo, @filial, cliCodigo, natCodigo, @numero, 0, " &
                          " nfeDataCadastro, nfeDataEmissao, nfeDataSaida, nfeCPF, nfeEndereco, nfeEnderecoNumero, nfeCidade, SiglaUF FROM cNFE WHERE nfeCodigo = 1",
                          New SqlParameter("@codigo", codigo), New SqlParameter("@filial", filial), New SqlParameter("@numero", sorteio.Next(100000, 999999999)))
        db.ExecutaComando("INSERT INTO cNFeItens (iteCodigo, nfeCodigo, iteCodigoProduto, iteDescricao, iteNCM, iteCFOP, iteUnidade, iteQuantidade, " &
                          " iteValorUnitario, iteValorTotal) SELECT iteCodigo + @codigo * 10, @codigo, iteCodigoProduto, iteDescricao, iteNCM, @cfop, iteUnidade, " &
                          " iteQuantidade, iteValorUnitario, iteValorTotal FROM cNFeItens WHERE nfeCodigo = 1",
                          New SqlParameter("@codigo", codigo), New SqlParameter("@cfop", cfop))
    End Sub

    ''' <summary>
    ''' A new invoice sent as Form1.Gerar sends it; it must come back authorized.
    ''' </summary>
    Private Shared Function Enviada(ByVal codigo As Integer) As String
        NovaNota(codigo)
        Dim route As New NFE.NFeRoute.NFeRoute
        route.Caminho = AppDomain.CurrentDomain.BaseDirectory
        route.GerarXML(codigo)
        Return route.Retorno
    End Function

    <Fact>
    Public Sub NotaEnviadaGuardaChaveEProtocoloEConsultaDizAutorizada()
        Assert.Equal("Autorizado o uso da NF-e", Enviada(201))

        Dim nota As DataRow = Linha("SELECT nfeChave, nfeProtocolo FROM cNFE WHERE nfeCodigo = @codigo", 201)
        Dim chave As String = nota("nfeChave").ToString
        Assert.Equal(44, chave.Length)
        Assert.Equal(funcoesNfe.modulo11(chave.Substring(0, 43)).ToString, chave.Substring(43))
        Assert.NotEqual("", nota("nfeProtocolo").ToString)

        Dim route As New NFE.NFeRoute.NFeRoute
        route.ConsultaSituacao(201)
        Assert.Equal("Autorizado o uso da NF-e", route.Retorno)
    End Sub

    <Fact>
    Public Sub CancelamentoUsaJustificativaGuardadaEConsultaDizCancelada()
        Enviada(202)
        ' Form1.Cancelar stores the justification first, then calls CancelaNFe with the code.
        db.ExecutaComando("UPDATE cNFE SET nfeJustificativa = 'Cliente desistiu da compra do pedido' WHERE nfeCodigo = 202")

        Dim route As New NFE.NFeRoute.NFeRoute
        route.CancelaNFe(202)
        Assert.Equal("Cancelamento de NF-e homologado", route.Retorno)

        route.ConsultaSituacao(202)
        Assert.Equal("Cancelamento de NF-e homologado", route.Retorno)
    End Sub

    <Fact>
    Public Sub CartaDeCorrecaoPendenteETransmitidaERegistrada()
        Enviada(203)
        db.ExecutaComando("INSERT INTO cCartaCorrecaoNFe (carCodigo, nfeCodigo, Seq, Data, Valor, transmitida) VALUES (203, 203, 1, getdate(), 'ONDE SE LE NUMERO 50 LEIA-SE NUMERO 500', 0)")

        Dim route As New NFE.NFeRoute.NFeRoute
        route.CartaNFe(203)
        Assert.Equal("Evento registrado e vinculado a NF-e", route.retCartaCorrecao)

        Dim carta As DataRow = Linha("SELECT transmitida, DataAutorizacao, Retorno, Protocolo FROM cCartaCorrecaoNFe WHERE carCodigo = @codigo", 203)
        Assert.True(CBool(carta("transmitida")))
        Assert.False(IsDBNull(carta("DataAutorizacao")))
        Assert.Equal("Evento registrado e vinculado a NF-e", carta("Retorno"))
        Assert.NotEqual("", carta("Protocolo").ToString)
    End Sub

    <Fact>
    Public Sub InutilizacaoDaFaixaERegistrada()
        Dim inicio As Integer = sorteio.Next(100000, 999999000)
        db.ExecutaComando("INSERT INTO cInutilizar (inuCodigo, filCodigo, inuInicio, inuFim, inuJustificativa, inuAutorizado) VALUES (204, 1, @inicio, @fim, 'NUMERACAO PULADA POR FALHA NO SISTEMA', 0)",
                          New SqlParameter("@inicio", inicio), New SqlParameter("@fim", inicio + 5))

        Dim route As New NFE.NFeRoute.NFeRoute
        route.Inutilizar(204)
        Assert.Equal("Inutilização de número homologado", route.Retorno)

        Dim faixa As DataRow = Linha("SELECT inuAutorizado, inuData, msgRetorno, inuProtocolo, inuRecibo FROM cInutilizar WHERE inuCodigo = @codigo", 204)
        Assert.True(CBool(faixa("inuAutorizado")))
        Assert.False(IsDBNull(faixa("inuData")))
        Assert.Equal(route.Retorno, faixa("msgRetorno"))
        Assert.NotEqual("", faixa("inuProtocolo").ToString)
        Assert.NotEqual("", faixa("inuRecibo").ToString)
    End Sub

    <Fact>
    Public Sub DistribuicaoGuardaAsNotasDestinadasAFilial()
        Enviada(205)
        Dim chave As String = Linha("SELECT nfeChave FROM cNFE WHERE nfeCodigo = @codigo", 205)("nfeChave").ToString
        Dim pasta As String = Path.Combine(Path.GetTempPath(), "dfe" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(pasta)

        ' The client of the invoice has the CNPJ of filial 3 (CPS).
        Dim route As New NFE.NFeRoute.NFeRoute
        route.Caminho = pasta
        route.Distribuir(3)

        Assert.Equal("Documento localizado", route.Retorno)
        Assert.Contains(Directory.GetFiles(pasta, "DFe*.xml"), Function(f) File.ReadAllText(f).Contains(chave))
    End Sub

    <Fact>
    Public Sub FalhaDeSchemaDaOTextoQueOForm1ComparaEGuardaAChave()
        ' CFOP 999 breaks the schema; the key is stored with an empty protocol, which Form1 reads
        ' back after a rejection.
        NovaNota(206, cfop:="999")
        Dim route As New NFE.NFeRoute.NFeRoute
        route.GerarXML(206)

        Assert.StartsWith("Erro ao Validar a NFe: Resultado da validação " & vbCrLf & vbCrLf, route.Retorno)
        Assert.EndsWith(vbCrLf & "...Fim da validação", route.Retorno)
        Dim nota As DataRow = Linha("SELECT nfeChave, nfeProtocolo FROM cNFE WHERE nfeCodigo = @codigo", 206)
        Assert.Equal(44, nota("nfeChave").ToString.Length)
        Assert.Equal("", nota("nfeProtocolo"))
    End Sub

    <Fact>
    Public Sub FilialSemCertificadoNaoEnvia()
        db.ExecutaComando("INSERT INTO cFilial (filCodigo, filSigla, filNome, filRazaoSocial, filCNPJ, filIE, filEndereco, filNumero, filBairro, filCEP, " &
                          " cidCodigo, Ambiente, filTPEmiss, filNumeroSerie) SELECT 207, 'TST', filNome, filRazaoSocial, filCNPJ, filIE, filEndereco, filNumero, " &
                          " filBairro, filCEP, cidCodigo, Ambiente, filTPEmiss, '0BADC0DE0BADC0DE' FROM cFilial WHERE filCodigo = 1")
        NovaNota(207, filial:=207)
        Dim route As New NFE.NFeRoute.NFeRoute
        route.GerarXML(207)

        Assert.Equal("Certificado digital não encontrado", route.Retorno)
    End Sub

End Class

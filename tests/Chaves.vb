Imports TorteRix
Imports TorteRix.ValmeNo

''' <summary>
''' Access keys, their check digit and the number format that the documents carry.
''' </summary>
Public Class Chaves

    <Fact>
    Public Sub ChaveDoCTeLevaDigitoVerificador()
        Dim cte As New TorteRix.ValmeNo.TorteRix()
        cte.EmitenteUFIBGE = "35"
        cte.CTeDataEmissao = New Date(2026, 12, 15)
        cte.EmitenteCNPJ = "11222333000181"
        cte.CTeSerie = 1
        cte.CTeNumero = 1234
        cte.CTeTpEmiss = "1"

        ' The expected key reads UF 35, 2612 from the date, the CNPJ, model 57, series 001, number
        ' 000001234, emission type 1, code 00001234 and check digit 6.
        Dim chave As String = cte.GeraChave()

        Assert.Equal("35261211222333000181570010000012341000012346", chave)
        Assert.Equal(CByte(6), cte.CTeDigitoVerificadorChave)
    End Sub

    <Fact>
    Public Sub DigitoRecusaChaveDeOutroTamanho()
        ' xUnit's Assert.Throws matches the exact type, so modulo11 must throw Exception itself
        ' for a 25-digit key, not a subclass of it.
        Assert.Throws(Of Exception)(Function() funcoesNfe.modulo11("3526121122233300018157001"))
    End Sub

    <Fact>
    Public Sub DigitoEOnzeMenosORestoEZeroComRestoZero()
        ' 42 zeros and a 1 weighted 2: the sum 2 leaves 2, and 43 zeros leave 0.
        Assert.Equal(9, funcoesNfe.modulo11(New String("0"c, 42) & "1"))
        Assert.Equal(0, funcoesNfe.modulo11(New String("0"c, 43)))
    End Sub

    <Fact>
    Public Sub NumeroSaiComPontoEmQualquerCultura()
        Dim anterior = Threading.Thread.CurrentThread.CurrentCulture
        ' pt-BR writes a decimal comma. The culture is restored in Finally so that later tests on
        ' this thread keep their own.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
        Try
            Dim cte As New TorteRix.ValmeNo.TorteRix()
            Assert.Equal("1234.50", cte.FormataNumero(1234.5, 2))
            ' 12.7 with no decimals gives 13, so the value is rounded, not cut.
            Assert.Equal("13", cte.FormataNumero(12.7, 0))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = anterior
        End Try
    End Sub

    <Fact>
    Public Sub EnderecosDoEstado()
        Dim sp = BuscaURL("SP", "HOMOLOGACAO", 2)
        Assert.Equal(35, sp.CodigoUF)
        Assert.Equal("https://homologacao.nfe.fazenda.sp.gov.br/cteWEB/services/CteStatusServico.asmx", sp.UrlNfeStatusServico)
        Assert.Null(sp.UrlNfeRecepcaoEvento)
        Assert.Equal(25, BuscaURL("PB", "").CodigoUF)
        ' An unknown UF yields code 0 instead of an error, and PB resolves without a third
        ' argument.
        Assert.Equal(0, BuscaURL("XX", "").CodigoUF)
    End Sub

End Class

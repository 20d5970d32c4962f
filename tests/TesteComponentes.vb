Imports System.IO
Imports TorteRix
Imports TorteRix.ValmeNo

''' <summary>
''' The jobs of the TesteComponentes buttons through the library calls each button makes, with the
''' stand-ins that test.sh starts (CT-e 14571, 28934, lot 595, inutilização 1, CC-e 33, MDF-e 3354
''' of stubs/sqlserver/dados.sql).
''' </summary>
Public Class TesteComponentes

    ''' <summary>
    ''' Root of the schema and lot paths used below.
    ''' </summary>
    Private Const Local As String = "C:\Program Files\Valmeno"
    ' The key that CT-e 14571 carries in the sample rows (filial 1, series 1, August 2017).
    Private Const ChaveCTe As String = "35170811222333000181570010000145711000145710"
    ''' <summary>
    ''' Key of manifest 3354. MDFE.GerarXML must return it in Retorno and also store it in
    ''' cManifesto.chaveMDFe.
    ''' </summary>
    Private Const ChaveMDFe As String = "35170811222333000181580000000000301000000300"

    ' Gera XMLs: the sample values of the form for CT-e 14571, then GerarXML. Returns the file.
    Private Shared Function GerarCTe() As String
        ' Every field the CT-e needs is set by hand, so the key and the file depend only on these
        ' values. The tax figures agree: 12% of the 30.00 base is 3.60, and the single FRETE PESO
        ' component of 30.00 equals both the total and the amount to receive.
        Dim cte As New TorteRix.ValmeNo.TorteRix
        With cte
            .EmitenteUFIBGE = 35 : .CTeNumero = 14571 : .CTeSerie = "1" : .CTeTpEmiss = "1"
            .CTeDataEmissao = New Date(2017, 8, 10) : .CTeAmbiente = "2" : .CTeCFOP = "5353"
            .CTeNatureza = "PREST SERV TRANSP ESTAB COML NO ESTADO" : .CTeObservacao = "TESTE" : .TipoTomador = 0
            .CTeCidadeEnvioIBGE = "3530300" : .CTeCidadeEnvio = "MIRASSOL" : .CTeUFEnvio = "SP"
            .CTeCidadeInicioIBGE = "3550308" : .CTeCidadeInicio = "SAO PAULO" : .CTeUFInicio = "SP"
            .CTeCidadeTerminoIBGE = "3549805" : .CTeCidadeTermino = "SAO JOSE DO RIO PRETO" : .CTeUFTermino = "SP"
            .EmitenteCNPJ = "11222333000181" : .EmitenteIE = "111222333444" : .EmitenteNome = "TRANSPORTADORA MODELO LTDA"
            .EmitenteUF = "SP" : .RemetenteCNPJ = "98765432100" : .RemetenteNome = "CICLANO DE TAL"
            .DestinatarioCNPJ = "12345678909" : .DestinatarioNome = "FULANO DE TAL" : .ExpedidorCNPJ = ""
            .CteComponentes(0) = "FRETE PESO" : .CteComponentesValor(0) = 30.0
            .CTeCompTotalFrete = 30.0 : .CTeCompValorReceber = 30.0
            .CteICMSCST = "00" : .CteICMSBaseCalculo = 30.0 : .CteICMSValor = 3.6 : .CteICMSAliquota = 12.0
            .CteCargaValorNota = 1000.0 : .CteCargaProdutoPredominante = "DIVERSOS" : .CteRodoRNTRC = "12345678"
        End With
        cte.GerarXML(14571)
        Assert.Equal("", cte.MsgErro)
        ' GerarXML puts the access key in Retorno, and the returned file name is built from that
        ' key.
        Assert.Equal(ChaveCTe, cte.Retorno)
        Return "C:\Program Files\VALMENO\CTEv2\xmlgerados\Cte" & ChaveCTe & ".xml"
    End Function

    ' Assinar and Gerar Lote: signs the file into CT-e 28934 and joins lot 595 of filial 1.
    Private Shared Function GerarLote() As String
        Dim arquivo As String = GerarCTe()
        ' Signs the generated file and stores the result under CT-e 28934. GerarLoteCte then
        ' gathers lot 595 of filial 1 into 87.xml, and the lot test checks that the stored signed
        ' XML appears in it.
        CertificadoDigital.Assinar(arquivo, CertificadoDigital.SelecionarCertificado("3E051702244BD8A6"), "", "infCte", 28934)
        Dim lote As String = Local & "\ctev2\lotes\87.xml"
        Call New TorteRix.ValmeNo.TorteRix().GerarLoteCte("", 595, lote, 1)
        Return lote
    End Function

    ' Enviar Lote and Retorno Processamento.
    Private Shared Function EnviarLote(ByVal lote As String) As TorteRix.ValmeNo.TorteRix
        Dim cte As New TorteRix.ValmeNo.TorteRix
        cte.EnviaLoteCTE(lote, "SP", "PRODUCAO", "1A1C075D322378B0", 1)
        ' The receipt must be present because the next call queries the lot by it.
        Assert.NotEqual("", cte.SefazNumeroRecibo)
        cte.ConsultarLote(lote, cte.SefazNumeroRecibo, "SP", "HOMOLOGACAO", "4EE02FC400E7DF5C", 1, 13187, 1)
        Return cte
    End Function

    ' StatusMDFE of the manifest of CT-e.
    Private Shared Function Situacao(ByVal codigo As Integer) As Integer
        ' Reads cManifesto, the table that the MDFE class writes, and not cManifestoNFe.
        Return Linha("SELECT StatusMDFE FROM cManifesto WHERE manCodigo = @codigo", codigo)(0)
    End Function

    <Fact>
    Public Sub GeraXMLsGravaOCTeNoArquivoENoBanco()
        Dim arquivo As String = GerarCTe()
        Assert.Contains("Id=""CTe" & ChaveCTe & """", File.ReadAllText(arquivo))
        ' GerarXML also saves the XML in cConhecimento.xmlgerado for the CT-e row, so both the
        ' file and the row must hold the key.
        Assert.Contains(ChaveCTe, Linha("SELECT xmlgerado FROM cConhecimento WHERE ctrCodigo = @codigo", 14571)(0).ToString)

        ' The bench's own button, once, in the culture it runs in: its CT-e carries both cargo
        ' measures of the form.
        Dim tela As New Global.TesteComponentes.Form1
        ' One unit goes into the quantity box before the click.
        tela.txtQtde.Text = "1"
        Dim anterior = Threading.Thread.CurrentThread.CurrentCulture
        ' pt-BR uses a comma as its decimal separator, yet the qCarga check below expects 100.0000
        ' with a dot, so the generated XML must not follow the thread's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
        ' The click ends in a modal message box that blocks the call. A forms timer ticks on the
        ' UI message loop, which the modal box keeps running, and every 100 ms it closes each open
        ' form other than the bench form, which lets Invoke return.
        Using fecha As New Windows.Forms.Timer With {.Interval = 100}
            ' Closes the "XML Gerado(s)" message that ends the click.
            AddHandler fecha.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f IsNot tela).ToList.ForEach(Sub(f) f.Close())
            fecha.Start()
            ' The handler is private, so it is reached by reflection with the same sender and
            ' arguments that a real click passes.
            GetType(Global.TesteComponentes.Form1).GetMethod("btnGeraXMLs_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tela, {tela.btnGeraXMLs, EventArgs.Empty})
        End Using
        ' The earlier culture is restored so that later tests on this thread format numbers as
        ' before.
        Threading.Thread.CurrentThread.CurrentCulture = anterior
        ' The file is located through Retorno of a newly created instance, so the check holds only
        ' if that value is the key of the CT-e the button just generated.
        Dim gerado As String = File.ReadAllText("C:\Program Files\VALMENO\CTEv2\xmlgerados\Cte" & New TorteRix.ValmeNo.TorteRix().Retorno & ".xml")
        ' The first infQ carries unit 01 (PESO BRUTO) with 100.0000, and a second one with unit 03
        ' follows, so both measures are written.
        Assert.Contains("<infQ><cUnid>01</cUnid><tpMed>PESO BRUTO</tpMed><qCarga>100.0000</qCarga></infQ><infQ><cUnid>03</cUnid>", gerado)
    End Sub

    <Fact>
    Public Sub ValidarAceitaOCTeEApontaOErroDeEsquema()
        Dim cte As New TorteRix.ValmeNo.TorteRix
        Dim arquivo As String = GerarCTe()
        ' The CT-e schema accepts the generated file. The lot schema used next rejects it, and
        ' Retorno then starts with the validation report in place of the success text.
        cte.ValidarXMLCte(arquivo, Local & "\ctev2\Schemas\CTe_v2.00.xsd")
        Assert.Equal("Arquivo Validado Com Sucesso!", cte.Retorno)
        ' A CT-e is no lot: the lot schema reports it instead of accepting it.
        cte.ValidarXMLCte(arquivo, Local & "\ctev2\Schemas\enviCTe_v2.00.xsd")
        Assert.StartsWith("Resultado da validação", cte.Retorno)
    End Sub

    <Fact>
    Public Sub AssinarEGerarLoteGuardamOCTeAssinadoNoLote()
        Dim lote As String = GerarLote()
        ' The signed CT-e stored for 28934 must carry an XML-DSig Signature element.
        Dim assinado As String = Linha("SELECT XMLAssinado FROM cConhecimento WHERE ctrCodigo = @codigo", 28934)(0).ToString
        Assert.Contains("<Signature xmlns=""http://www.w3.org/2000/09/xmldsig#"">", assinado)
        ' The lot number is padded to 15 digits, so 595 becomes 000000000000595, and the stored
        ' signed CT-e follows it verbatim; the lot therefore holds the signed text unchanged.
        Assert.Contains("<idLote>000000000000595</idLote>" & assinado, File.ReadAllText(lote))
        Dim cte As New TorteRix.ValmeNo.TorteRix
        cte.ValidarXMLCte(lote, Local & "\ctev2\Schemas\enviCTe_v2.00.xsd")
        Assert.Equal("Arquivo Validado Com Sucesso!", cte.Retorno)
    End Sub

    <Fact>
    Public Sub LoteEnviadoVoltaComProtocoloEACartaDeCorrecaoERegistrada()
        ' Sending the lot and querying its receipt yields status 100 and a protocol number.
        Dim cte As TorteRix.ValmeNo.TorteRix = EnviarLote(GerarLote())
        Assert.Equal("100", cte.SefazStatus)
        Assert.NotEqual("", cte.SefazNumeroProtocolo)

        ' Correction letter 33 is validated (Retorno), sent (135) and marked Transmitida in its
        ' row.
        cte.CartaCTE(33)
        Assert.Equal("135", cte.SefazStatus)
        Assert.True(CBool(Linha("SELECT Transmitida FROM cCartaCorrecao WHERE carCodigo = @codigo", 33)(0)))
        Assert.Equal("Arquivo Validado Com Sucesso!", cte.Retorno)
    End Sub

    <Fact>
    Public Sub LoteAlteradoDepoisDeAssinadoERecusado()
        Dim lote As String = GerarLote()
        ' Changes the observation text inside the signed CT-e after signing, so the digest no
        ' longer matches; the lot is refused with 297 and gets no protocol.
        File.WriteAllText(lote, File.ReadAllText(lote).Replace("<xObs>TESTE</xObs>", "<xObs>OUTRO</xObs>"))
        Dim cte As TorteRix.ValmeNo.TorteRix = EnviarLote(lote)
        Assert.Equal("297", cte.SefazStatus)
        Assert.Equal("", cte.SefazNumeroProtocolo)
    End Sub

    <Fact>
    Public Sub ConsultaInutilizacaoECancelamentoDoCTe()
        Dim cte As New TorteRix.ValmeNo.TorteRix
        ' Queries a CT-e of another state (BA), and the expected answer is 217.
        cte.ConsultaCTE("BA", "HOMOLOGACAO", "63A7273C2356605B", "29170323876078000170570010000004001000004000", 155, 1)
        Assert.Equal("217", cte.SefazStatus)

        ' Voids the range 29 to 29: the request validates, the answer is 102 and row 1 of
        ' cInutilizarCTe is marked authorized.
        cte.InutilizaCTE(1, "SP", "HOMOLOGAÇAO", "01AF53E2212E8BDA", "29", "29", 1)
        Assert.Equal("Arquivo Validado Com Sucesso!", cte.Retorno)
        Assert.Equal("102", cte.SefazStatus)
        Assert.True(CBool(Linha("SELECT inuAutorizado FROM cInutilizarCTe WHERE inuCodigo = @codigo", 1)(0)))
        ' The request carries this year.
        Assert.Contains("<ano>" & Format(Now, "yy") & "</ano>", File.ReadAllText(Local & "\ctev2\xmlgerados\Inut_CteID351122233300018157001000000029000000029.xml"))

        ' The form's key fails its check digit, so the event is refused.
        cte.CancelaCTE("SP", "PRODUCAO", "01AF53E2212E8BDA", "ERRRO DE DIGITACAO", "351000406930410", "11222333000181", "35161096690070001705700100006039811000603981", "2016-10-14 10:23:00.710", 1)
        Assert.Equal("Rejeição: Chave de Acesso com dígito verificador inválido", cte.SefazMotivo)
    End Sub

    <Fact>
    Public Sub ManifestoDaGeracaoAoEncerramento()
        Dim mdfe As New MDFE
        ' The MDFE class generates manifest 3354, returns its key in Retorno and stores the key in
        ' cManifesto.
        mdfe.GerarXML(3354)
        Assert.Equal("", mdfe.MsgErro)
        Assert.Equal(ChaveMDFe, mdfe.Retorno)
        Assert.Equal(ChaveMDFe, Linha("SELECT chaveMDFe FROM cManifesto WHERE manCodigo = @codigo", 3354)(0).ToString)

        Dim arquivo As String = "C:\Program Files\VALMENO\MDFe\xmlgerados\MDFe" & ChaveMDFe & ".xml"
        ' The trailer's body type (tpcCodigo 2) keeps its two digits.
        Assert.Contains("<tpCar>02</tpCar>", File.ReadAllText(arquivo))
        Dim assina As New MDFENFe
        ' An MDFENFe instance signs and the MDFE instance validates; the two objects meet only
        ' through the _Assinado file on disk.
        assina.Assinar(arquivo, "4EE02FC400E7DF5C", "infMDFe", 3354)
        Assert.Equal("MDFe Assinado", assina.Retorno)
        arquivo = Replace(arquivo, ".xml", "_Assinado.xml")
        mdfe.ValidarMDFe(arquivo, Local & "\MDFe\Schemas\mdfe_v3.00.xsd")
        Assert.Equal("Arquivo Validado Com Sucesso!", mdfe.Retorno)
        ' The event schema does not take a manifest.
        mdfe.ValidarMDFe(arquivo, Local & "\MDFe\Schemas\eventoMDFe_v3.00.xsd")
        Assert.StartsWith("Resultado da validação", mdfe.Retorno)

        ' Sending returns 103, ConsultarLote brings the authorization, and the row moves to status
        ' 3.
        mdfe.EnviaLote(arquivo, "35", "4EE02FC400E7DF5C", 3354)
        Assert.Equal("103", mdfe.SefazStatus)
        mdfe.ConsultarLote("35", "1", "4EE02FC400E7DF5C", 1, 0, 3354)
        Assert.Equal(3, Situacao(3354))

        mdfe.ConsultaSituacao(ChaveMDFe, "35", "1", "4EE02FC400E7DF5C", 3354)
        ' The protocol from the status query is kept for the closing and cancellation below.
        Dim protocolo As String = mdfe.SefazNumeroProtocolo
        Assert.Equal("Situação Atual: Autorizado", mdfe.SefazMotivo)

        ' A closing event that the authority refuses (another protocol) leaves it authorized.
        mdfe.Encerramento("4EE02FC400E7DF5C", 3354, "135170000000000", ChaveMDFe)
        ' Closing with another protocol is refused with 222, and nothing changes.
        Assert.Equal("222", mdfe.SefazStatus)
        Assert.NotEqual("MDFe Encerrado", mdfe.Retorno)
        Assert.Equal(3, Situacao(3354))

        mdfe.Encerramento("4EE02FC400E7DF5C", 3354, protocolo, ChaveMDFe)
        Assert.Equal("MDFe Encerrado", mdfe.Retorno)
        Assert.Equal("135", mdfe.SefazStatus)
        Assert.Equal(5, Situacao(3354))

        ' A closed manifest can no longer be cancelled: the event goes out and is refused.
        mdfe.CancelarMDFe("4EE02FC400E7DF5C", 3354, protocolo, ChaveMDFe)
        ' Retorno starts with "MDFe Cancelado" even when the event is refused, so the motive after
        ' it tells the outcome. The row stays at 5.
        Assert.Equal("MDFe Cancelado Rejeição: MDF-e já encerrado", mdfe.Retorno)
        Assert.Equal(5, Situacao(3354))
    End Sub

    <Fact>
    Public Sub ManifestoCarregaSoOsSeusVeiculosEDestino()
        Dim db As New Banco.DB
        ' Trailer 3 belongs to a person (veiTipo 0) with no CNPJ stored.
        db.ExecutaComando("INSERT INTO cVeiculo (veiCodigo, veiPlaca, vRenavan, veiTara, veiPeso, veiPesoM3, veiTipo, veiRNTRC, tpvCodigo, tprCodigo, " &
                          " tpcCodigo, cidCodigo, veiProprietario, veiCNPJ, veiCPF, veiIE, cidCodigoprop) VALUES " &
                          " (3, 'GHI9012', '00555666777', 6000, 20000, 80, 0, '11223344', 1, 0, 2, 2, 'MARIA DA SILVA', NULL, '98765432100', 'ISENTO', 2)")
        ' 3356 draws trailers 3 and 2; 3357, with no destination, trailer 3 alone.
        db.ExecutaComando("INSERT INTO cManifesto (manCodigo, filCodigo, manNumeroMDFE, manEmissao, manDataSaida, manCidadeOrigem, manCidadeDestino, " &
                          " veiCodigo, veiCodigoCarreta, veiCodigoCarreta2, motCodigo, rotCodigo, StatusMDFE) VALUES " &
                          " (3356, 1, 31, '2017-08-10 08:00', '2017-08-10 09:00', 2, 4, 1, 3, 2, 1, 1, 0), " &
                          " (3357, 1, 32, '2017-08-10 08:00', '2017-08-10 09:00', 2, NULL, 1, 3, NULL, 1, 1, 0)")
        ' The same MDFE object generates both manifests, so the second run checks that nothing
        ' from 3356 is kept.
        Dim mdfe As New MDFE
        mdfe.GerarXML(3356)
        Assert.Equal("", mdfe.MsgErro)
        ' DEF5678 appears in 3356 and is absent from 3357, and the two differ only in the second
        ' trailer (vehicle 2), so it is that vehicle's plate.
        Assert.Contains("<placa>DEF5678</placa>", File.ReadAllText("C:\Program Files\VALMENO\MDFe\xmlgerados\MDFe" & mdfe.Retorno & ".xml"))

        mdfe.GerarXML(3357)
        Assert.Equal("", mdfe.MsgErro)
        Assert.DoesNotContain("DEF5678", File.ReadAllText("C:\Program Files\VALMENO\MDFe\xmlgerados\MDFe" & mdfe.Retorno & ".xml"))
        ' With manCidadeDestino NULL, both the destination name and the closing state code are
        ' empty strings.
        Assert.Equal("", mdfe.MDFeMunicipioDestino)
        Assert.Equal("", mdfe.MDFeUFCodigoEncerramento)
    End Sub

End Class

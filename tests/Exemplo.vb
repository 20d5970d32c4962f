Imports TorteRix.ValmeNo

''' <summary>
''' The jobs of examples/ExemploMDFeNFe through the library, with the stand-ins that test.sh starts
''' (manifests 701 to 703 of stubs/sqlserver/dados_mdfenfe.sql).
''' </summary>
Public Class Exemplo

    ''' <summary>
    ''' Serial of the certificate that every signing and service call in this class uses;
    ''' Sefaz.CertificadoEAchadoPelaSerie finds it by this serial and checks that it has a private
    ''' key.
    ''' </summary>
    Private Const Certificado As String = "4EE02FC400E7DF5C"

    ' GerarXML, Assinar, ValidarMDFe, EnviaLote and ConsultarLote, as the example calls them.
    Private Function Autorizar(ByVal mdfe As MDFENFe, ByVal codigo As Integer) As String
        ' Runs the whole authorization for manifest codigo and leaves the object holding the key,
        ' status and protocol, which the callers read afterwards. GerarXML reports the access key
        ' in both MDFeChave and Retorno, and the generated file is named from that key.
        mdfe.GerarXML(codigo)
        Assert.Equal(mdfe.MDFeChave, mdfe.Retorno)
        Dim arquivo As String = "C:\Program Files\VALMENO\MDFe\NFe\xmlgerados\MDFe" & mdfe.MDFeChave & ".xml"
        mdfe.Assinar(arquivo, Certificado, "infMDFe", codigo)
        ' Assinar writes a sibling file and leaves the original unchanged, so the path is
        ' rewritten: ...\MDFe<key>.xml becomes ...\MDFe<key>_Assinado.xml, and both validation and
        ' sending use the signed file.
        arquivo = Replace(arquivo, ".xml", "_Assinado.xml")
        mdfe.ValidarMDFe(arquivo, "C:\Program Files\Valmeno\MDFe\Schemas\mdfe_v3.00.xsd")
        Assert.Equal("Arquivo Validado Com Sucesso!", mdfe.Retorno)
        ' Sending only returns 103, and the authorization itself (100) comes from ConsultarLote,
        ' so these two calls must run in this order.
        mdfe.EnviaLote(arquivo, mdfe.EmitenteUFIBGE, Certificado, codigo)
        Assert.Equal("103", mdfe.SefazStatus)
        mdfe.ConsultarLote(mdfe.EmitenteUFIBGE, "1", Certificado, 1, 0, codigo)
        Assert.Equal("100", mdfe.SefazStatus)
        Return mdfe.MDFeChave
    End Function

    Private Function Situacao(ByVal codigo As Integer) As Integer
        ' Takes the first column of the manifest's row; the tests expect 3 after authorization, 4
        ' after cancellation and 5 after closing.
        Return Linha("SELECT StatusMDFE FROM cManifestoNFe WHERE manCodigo = @codigo", codigo)(0)
    End Function

    <Fact>
    Public Sub ManifestoDeNFeAutorizadoConsultadoEEncerrado()
        Dim mdfe As New MDFENFe
        Dim chave As String = Autorizar(mdfe, 701)
        ' Kept now because the later query and closing calls overwrite SefazNumeroProtocolo, and
        ' the accepted closing below needs this value.
        Dim protocolo As String = mdfe.SefazNumeroProtocolo
        Assert.Equal(3, Situacao(701))
        ' The trailer's body type (tpcCodigo 2) keeps its two digits, and its RENAVAM is written.
        Dim gerado As String = IO.File.ReadAllText("C:\Program Files\VALMENO\MDFe\NFe\xmlgerados\MDFe" & chave & ".xml")
        Assert.Contains("<tpCar>02</tpCar>", gerado)
        Assert.Contains("<RENAVAM>00987654321</RENAVAM>", gerado)

        ' The status query must give back the same protocol that authorization produced.
        mdfe.ConsultaSituacao(chave, mdfe.EmitenteUFIBGE, "1", Certificado, 701)
        Assert.Equal("Situação Atual: Autorizado", mdfe.SefazMotivo)
        Assert.Equal(protocolo, mdfe.SefazNumeroProtocolo)

        ' A closing event that the authority refuses (another protocol) leaves it authorized.
        mdfe.Encerramento(Certificado, 701, "135170000000000", chave)
        ' Retorno reads "MDFe Encerrado" only on success, so its absence together with status 3
        ' shows that nothing changed.
        Assert.NotEqual("MDFe Encerrado", mdfe.Retorno)
        Assert.Equal(3, Situacao(701))

        mdfe.Encerramento(Certificado, 701, protocolo, chave)
        Assert.Equal("", mdfe.MsgErro)
        Assert.Equal("135", mdfe.SefazStatus)
        ' Once the closing is accepted with 135, the row moves to 5 and the next status query
        ' reports the manifest as closed.
        Assert.Equal(5, Situacao(701))
        mdfe.ConsultaSituacao(chave, mdfe.EmitenteUFIBGE, "1", Certificado, 701)
        Assert.Equal("Situação Atual: Encerrado", mdfe.SefazMotivo)
    End Sub

    <Fact>
    Public Sub ManifestoDeNFeCancelado()
        Dim mdfe As New MDFENFe
        Dim chave As String = Autorizar(mdfe, 702)
        Dim protocolo As String = mdfe.SefazNumeroProtocolo
        ' A cancellation that the authority refuses (another protocol) leaves it authorized.
        mdfe.CancelarMDFe(Certificado, 702, "135170000000000", chave)
        ' The row stays at 3 after the refused cancellation; only the call with the authorized
        ' protocol brings it to 4.
        Assert.Equal(3, Situacao(702))

        mdfe.CancelarMDFe(Certificado, 702, protocolo, chave)
        Assert.Equal("MDFe Cancelado Evento registrado e vinculado a MDF-e", mdfe.Retorno)
        Assert.Equal(4, Situacao(702))
    End Sub

    <Fact>
    Public Sub ManifestoSemDestinoNaoLevaODoAnterior()
        ' Manifest 704 has no destination city (NULL) and starts at status 0.
        Call New Banco.DB().ExecutaComando("INSERT INTO cManifestoNFe (manCodigo, filCodigo, manNumeroMDFE, manEmissao, manDataSaida, manCidadeOrigem, " &
                                          " manCidadeDestino, veiCodigo, motCodigo, rotCodigo, StatusMDFE) VALUES (704, 1, 704, getdate(), getdate(), 2, NULL, 1, 1, 1, 0)")
        Dim mdfe As New MDFENFe
        ' Fields are loaded from 703 first, and then 704 is generated on the same object. The
        ' assertions check that 703's destination is not carried over: the unloading city stays
        ' empty and the closing state code is blank.
        mdfe.CarregaCampos(703)
        mdfe.GerarXML(704)
        Assert.Equal("", mdfe.MsgErro)
        Assert.Contains("<infMunDescarga><cMunDescarga /><xMunDescarga />", IO.File.ReadAllText("C:\Program Files\VALMENO\MDFe\NFe\xmlgerados\MDFe" & mdfe.MDFeChave & ".xml"))
        Assert.Equal("", mdfe.MDFeUFCodigoEncerramento)
    End Sub

    <Fact>
    Public Sub EncerramentoPelosCodigos()
        Dim mdfe As New MDFENFe
        Dim chave As String = Autorizar(mdfe, 703)
        ' A separate MDFE object closes the manifest from the codes alone, taking the CNPJ,
        ' closing state, emitter state, destination city and protocol from the authorized MDFENFe
        ' instance.
        Dim encerra As New MDFE
        ' Cleared so that the 135 checked below can only come from this call.
        encerra.SefazStatus = ""
        encerra.Encerramento2(Certificado, mdfe.EmitenteCNPJ, mdfe.MDFeUFCodigoEncerramento, mdfe.EmitenteUFIBGE,
                              mdfe.MDFeCodigoMunicipioDestino, mdfe.SefazNumeroProtocolo, chave)
        Assert.Equal("", encerra.MsgErro)
        Assert.Equal("MDFe Encerrado", encerra.Retorno)
        Assert.Equal("135", encerra.SefazStatus)
        Assert.Equal("Evento registrado e vinculado a MDF-e", encerra.SefazMotivo)
    End Sub

End Class

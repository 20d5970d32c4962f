''' <summary>
''' Example of the library's MDF-e of NF-e (ValmeNo.MDFENFe): a sample manifest from generation to
''' authorization, its situation and its closing; a second one authorized and cancelled; then a
''' manifest of CT-e (ValmeNo.MDFE) authorized and closed by codes with Encerramento2. After each
''' call it prints what the call left in Retorno, MsgErro and the Sefaz properties.
''' Runs in the folder laid out by run.sh (schemas under their Windows names), with the stand-ins.
''' </summary>
Module Programa

    ' Sample rows of stubs/sqlserver/dados_mdfenfe.sql (manifests of NF-e) and dados.sql (manifest of CT-e).
    Const ManifestoEncerrar As Integer = 701
    Const ManifestoCancelar As Integer = 702
    Const ManifestoCTe As Integer = 3354
    ' Certificate of their branch, filial 1 (its serial number in the current user's store "MY").
    Const Certificado As String = "4EE02FC400E7DF5C"
    Const Schemas As String = "C:\Program Files\Valmeno\MDFe\Schemas\"

    Sub Main()
        Dim mdfe As New TorteRix.ValmeNo.MDFENFe

        Dim chave As String = Autorizar(mdfe, ManifestoEncerrar)
        Dim protocolo As String = mdfe.SefazNumeroProtocolo
        Passo(mdfe, "ConsultaSituacao", Sub() mdfe.ConsultaSituacao(chave, mdfe.EmitenteUFIBGE, "1", Certificado, ManifestoEncerrar))
        Passo(mdfe, "Encerramento", Sub() mdfe.Encerramento(Certificado, ManifestoEncerrar, protocolo, chave))
        Passo(mdfe, "ConsultaSituacao", Sub() mdfe.ConsultaSituacao(chave, mdfe.EmitenteUFIBGE, "1", Certificado, ManifestoEncerrar))

        chave = Autorizar(mdfe, ManifestoCancelar)
        protocolo = mdfe.SefazNumeroProtocolo
        Passo(mdfe, "CancelarMDFe", Sub() mdfe.CancelarMDFe(Certificado, ManifestoCancelar, protocolo, chave))
        Passo(mdfe, "ConsultaSituacao", Sub() mdfe.ConsultaSituacao(chave, mdfe.EmitenteUFIBGE, "1", Certificado, ManifestoCancelar))

        ' The manifest of CT-e: authorized through MDFE, then closed with the codes the caller supplies.
        Dim cte As New TorteRix.ValmeNo.MDFE
        Console.WriteLine("== Manifesto de CT-e " & ManifestoCTe)
        Passo(cte, "MDFE.GerarXML", Sub() cte.GerarXML(ManifestoCTe))
        Dim gerado As String = "C:\Program Files\VALMENO\MDFe\xmlgerados\MDFe" & cte.MDFeChave & ".xml"
        Dim assinado As String = Replace(gerado, ".xml", "_Assinado.xml")
        Passo(cte, "MDFE.Assinar", Sub() cte.Assinar(gerado, Certificado, "infMDFe", ManifestoCTe))
        Passo(cte, "MDFE.ValidarMDFe", Sub() cte.ValidarMDFe(assinado, Schemas & "mdfe_v3.00.xsd"))
        Passo(cte, "MDFE.EnviaLote", Sub() cte.EnviaLote(assinado, cte.EmitenteUFIBGE, Certificado, ManifestoCTe))
        Passo(cte, "MDFE.ConsultarLote", Sub() cte.ConsultarLote(cte.EmitenteUFIBGE, "1", Certificado, 1, 0, ManifestoCTe))
        chave = cte.MDFeChave
        protocolo = cte.SefazNumeroProtocolo
        Passo(cte, "MDFE.Encerramento2", Sub() cte.Encerramento2(Certificado, cte.EmitenteCNPJ, cte.MDFeUFCodigoEncerramento,
                                                               cte.EmitenteUFIBGE, cte.MDFeCodigoMunicipioDestino, protocolo, chave))
    End Sub

    ''' <summary>
    ''' GerarXML, Assinar, ValidarMDFe, EnviaLote and ConsultarLote of one manifest of NF-e; returns its key.
    ''' </summary>
    Function Autorizar(mdfe As TorteRix.ValmeNo.MDFENFe, codigo As Integer) As String
        Console.WriteLine("== Manifesto de NF-e " & codigo)
        Passo(mdfe, "GerarXML", Sub() mdfe.GerarXML(codigo))
        Dim gerado As String = "C:\Program Files\VALMENO\MDFe\NFe\xmlgerados\MDFe" & mdfe.MDFeChave & ".xml"
        Dim assinado As String = Replace(gerado, ".xml", "_Assinado.xml")
        Passo(mdfe, "Assinar", Sub() mdfe.Assinar(gerado, Certificado, "infMDFe", codigo))
        Passo(mdfe, "ValidarMDFe", Sub() mdfe.ValidarMDFe(assinado, Schemas & "mdfe_v3.00.xsd"))
        Passo(mdfe, "EnviaLote", Sub() mdfe.EnviaLote(assinado, mdfe.EmitenteUFIBGE, Certificado, codigo))
        Passo(mdfe, "ConsultarLote", Sub() mdfe.ConsultarLote(mdfe.EmitenteUFIBGE, "1", Certificado, 1, 0, codigo))
        Return mdfe.MDFeChave
    End Function

    ''' <summary>
    ''' Runs one call and prints what it left in Retorno, MsgErro and the Sefaz properties.
    ''' </summary>
    Sub Passo(doc As Object, nome As String, chamada As Action)
        Try
            chamada()
        Catch ex As Exception
            Console.WriteLine(nome & ": exceção " & ex.Message)
        End Try
        Console.WriteLine(nome & ": Retorno=[" & doc.Retorno & "] MsgErro=[" & doc.MsgErro & "] SefazStatus=[" & doc.SefazStatus &
                          "] SefazMotivo=[" & doc.SefazMotivo & "] SefazNumeroRecibo=[" & doc.SefazNumeroRecibo &
                          "] SefazNumeroProtocolo=[" & doc.SefazNumeroProtocolo & "] SefazDataHoraRecibo=[" & doc.SefazDataHoraRecibo & "]")
    End Sub

End Module

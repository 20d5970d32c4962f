Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports TorteRix

''' <summary>
''' Certificates, signing and the tax authority's service, through the library as the programs
''' call it (test certificates of stubs/certificados, the stand-in of stubs/sefaz).
''' </summary>
Public Class Sefaz

    <Fact>
    Public Sub CertificadoEAchadoPelaSerie()
        ' The returned certificate must have the requested serial and must carry a private key,
        ' because signing needs it.
        Dim cert = CertificadoDigital.SelecionarCertificado("4EE02FC400E7DF5C")
        Assert.Equal("4EE02FC400E7DF5C", cert.SerialNumber)
        Assert.True(cert.HasPrivateKey)
    End Sub

    <Fact>
    Public Sub AssinaturaDoCTeConfereComOCertificado()
        ' A unique temp name stops runs from reusing a file. The document holds only an infCte
        ' with an Id, which is all that signing needs.
        Dim arquivo As String = Path.Combine(Path.GetTempPath(), "cte" & Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(arquivo, "<CTe xmlns=""http://www.portalfiscal.inf.br/cte""><infCte Id=""CTe35261211222333000181570010000012341000012346"" versao=""3.00""><ide><cUF>35</cUF></ide></infCte></CTe>")

        Dim cte As New TorteRix.ValmeNo.TorteRix()
        cte.Assinar(arquivo, "3E051702244BD8A6", "", "infCte", 0)

        ' PreserveWhitespace keeps the text exactly as it was signed; canonicalization is
        ' whitespace-sensitive, so without it a good signature could fail to check.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        ' Strips the four characters of ".xml" and appends "_Assinado.xml", so cte<guid>.xml
        ' becomes cte<guid>_Assinado.xml, the file that Assinar writes.
        doc.Load(Mid(arquivo, 1, Len(arquivo) - 4) & "_Assinado.xml")
        Dim assinatura As New SignedXml(doc)
        assinatura.LoadXml(CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        ' The reference points at infCte by its Id with a leading #, so the signature covers that
        ' element.
        Assert.Equal("#CTe35261211222333000181570010000012341000012346", CType(assinatura.SignedInfo.References(0), Reference).Uri)
        Assert.True(assinatura.CheckSignature())
        ' A changed value inside infCte no longer matches the digest.
        doc.GetElementsByTagName("cUF")(0).InnerText = "31"
        ' CheckSignature recomputes the digest over the current document, so it catches the edit
        ' made after loading.
        Assert.False(assinatura.CheckSignature())
    End Sub

    <Fact>
    Public Sub StatusDoServicoPeloStandIn()
        Dim cte As New TorteRix.ValmeNo.TorteRix()
        ' Both fields are cleared so that the expected values can only come from StatusCTe.
        cte.SefazStatus = ""
        cte.SefazMotivo = ""
        cte.StatusCTe("MG", "PRODUCAO", "3E051702244BD8A6", 1)
        Assert.Equal("107", cte.SefazStatus)
        Assert.Equal("Serviço em Operação", cte.SefazMotivo)
    End Sub

End Class

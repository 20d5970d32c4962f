Imports System.Xml
Imports System.Text
Imports System.Security
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports Banco
Imports System.Net.Mail

Public Module CertificadoDigital
#Region "Metodo para Assinar Documentos Fiscais"
    ''' <summary>
    ''' Metodo para assinar documentos fiscais. O XML assinado é salvo ao lado do arquivo original,
    ''' com o sufixo _Assinado.xml, e gravado no BD.
    ''' </summary>
    ''' <param name="docXML">Caminho do arquivo XML a ser assinado</param>
    ''' <param name="pCertificado">X509 com certificado carregado para assinar</param>
    ''' <param name="CaminhoSalvarAssinado">Caminho devolvido ao final da assinatura</param>
    ''' <param name="uRi">Elemento a ser assinado ex. infNFe,infCTe,etc..</param>
    ''' <param name="CodigoCte">Codigo do conhecimento no BD</param>
    ''' <returns>A propria string CaminhoSalvarAssinado</returns>
    Public Function Assinar(ByVal docXML As String, ByVal pCertificado As X509Certificate2, ByVal CaminhoSalvarAssinado As String, ByVal uRi As String, ByVal CodigoCte As Integer) As String
        Try
            Dim _db As New DB(), da As New SqlDataAdapter(), ds As New DataSet()
            Dim _SQL As String, strRetorno As String = "", Cte As Long = 0

            'Carrega xml a ser assinado
            Dim doc As New XmlDocument()
            doc.Load(docXML)

            'Carrega certificado informado
            Dim cer As X509Certificate2 = pCertificado

            ' Assinando o documento
            doc.PreserveWhitespace = False

            Dim signedXml As New SignedXml(doc)
            ' The certificate must carry a private key, since ComputeSignature signs with
            ' SigningKey.
            signedXml.SigningKey = cer.PrivateKey


            'Determina o No inicial da assinatura
            Dim reference As New Reference()

            ' Only the first element with the tag named by uRi is used. If there is none, Item(0)
            ' is Nothing and reading Attributes throws, which surfaces as the wrapped signing
            ' error below.
            Dim atributos As XmlAttributeCollection = doc.GetElementsByTagName(uRi).Item(0).Attributes
            For Each atributo As XmlAttribute In atributos
                ' The match is case-sensitive, so an "ID" or "id" attribute is not picked up and
                ' reference.Uri stays unset.
                If atributo.Name = "Id" Then
                    ' The leading "#" makes this a same-document reference, so only the element
                    ' carrying this Id is digested, not the whole file.
                    reference.Uri = "#" & atributo.InnerText
                End If
            Next

            ' The enveloped transform leaves the Signature element out of the digest. It is needed
            ' because the signature is appended inside the document it signs. It is added before
            ' the C14N transform so canonicalization runs on the document without the signature.
            Dim env As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
            reference.AddTransform(env)

            'Standard Transform of C14n, as W3.org recommends
            Dim c14n As New XmlDsigC14NTransform()
            reference.AddTransform(c14n)


            signedXml.AddReference(reference)

            ' Include keyinfo in the signed XML
            Dim keyInfo As New KeyInfo()
            ' The certificate is embedded in KeyInfo so a verifier can check the signature with
            ' its public key without a separate lookup.
            keyInfo.AddClause(New KeyInfoX509Data(cer))
            signedXml.KeyInfo = keyInfo

            'Calcula a assinatura
            signedXml.ComputeSignature()

            'Carrega a assinatura para o arquivo
            Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

            'Appenda a assinatura no final do arquivo XML
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))
            ' The declaration sits outside the referenced element, so removing it after
            ' ComputeSignature does not change the digest.
            If TypeOf doc.FirstChild Is XmlDeclaration Then
                doc.RemoveChild(doc.FirstChild)
            End If
            'Salva o arquivo
            ' The output path drops the last 4 characters of docXML and assumes a ".xml"
            ' extension, e.g. "C:\cte\123.xml" becomes "C:\cte\123_Assinado.xml". An existing file
            ' of that name is overwritten. UTF8Encoding(False) writes no byte order mark.
            Using writer As XmlTextWriter = New XmlTextWriter(Mid(docXML, 1, Len(docXML) - 4) & "_Assinado.xml", New UTF8Encoding(False))
                doc.WriteTo(writer)
                writer.Close()
            End Using


            'Insere o CTe Assinado no BD
            _SQL = ""
            ' Single quotes in the XML are doubled so the text stays inside the SQL string
            ' literal.
            _SQL &= " Update cConhecimento set XMLAssinado = '" & Replace(doc.OuterXml, "'", "''") & "'"
            _SQL &= " Where ctrCodigo = " & CodigoCte
            ' The file is written before this update. If the update fails, the signed file is
            ' already on disk while the exception is raised.
            _db.ExecutaComando(_SQL)


            ' The caller's value is returned unchanged. The file actually written is the path
            ' derived from docXML above.
            Return CaminhoSalvarAssinado
        Catch ex As Exception
            ' Only the message of the inner exception is carried over; its type and stack are not
            ' kept.
            Throw New Exception("Erro ao efetuar assinatura digital, detalhes: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same signing steps as Assinar. The signed XML is only written to file; nothing is saved to
    ''' the database.
    ''' </summary>
    Public Function AssinarCarta(ByVal docXML As String, ByVal pCertificado As X509Certificate2, ByVal CaminhoSalvarAssinado As String, ByVal uRi As String, ByVal CodigoCarta As Integer) As String
        Try
            Dim _db As New DB(), da As New SqlDataAdapter(), ds As New DataSet()
            Dim _SQL As String = "", Cte As Long = 0

            'Carrega xml a ser assinado
            Dim doc As New XmlDocument()
            doc.Load(docXML)

            'Carrega certificado informado
            Dim cer As X509Certificate2 = pCertificado

            ' Assinando o documento
            doc.PreserveWhitespace = False

            Dim signedXml As New SignedXml(doc)
            signedXml.SigningKey = cer.PrivateKey


            'Determina o No inicial da assinatura
            Dim reference As New Reference()

            Dim atributos As XmlAttributeCollection = doc.GetElementsByTagName(uRi).Item(0).Attributes
            For Each atributo As XmlAttribute In atributos
                If atributo.Name = "Id" Then
                    reference.Uri = "#" & atributo.InnerText
                End If
            Next

            Dim env As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
            reference.AddTransform(env)

            'Standard Transform of C14n, as W3.org recommends
            Dim c14n As New XmlDsigC14NTransform()
            reference.AddTransform(c14n)


            signedXml.AddReference(reference)

            ' Include keyinfo in the signed XML
            Dim keyInfo As New KeyInfo()
            keyInfo.AddClause(New KeyInfoX509Data(cer))
            signedXml.KeyInfo = keyInfo

            'Calcula a assinatura
            signedXml.ComputeSignature()

            'Carrega a assinatura para o arquivo
            Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

            'Appenda a assinatura no final do arquivo XML
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))
            If TypeOf doc.FirstChild Is XmlDeclaration Then
                doc.RemoveChild(doc.FirstChild)
            End If
            'Salva o arquivo
            Using writer As XmlTextWriter = New XmlTextWriter(Mid(docXML, 1, Len(docXML) - 4) & "_Assinado.xml", New UTF8Encoding(False))
                doc.WriteTo(writer)
                writer.Close()
            End Using


            Return CaminhoSalvarAssinado
        Catch ex As Exception
            Throw New Exception("Erro ao efetuar assinatura digital, detalhes: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same signing steps as Assinar. The signed XML is only written to file; nothing is saved to
    ''' the database.
    ''' </summary>
    Public Function AssinarInutilizacao(ByVal docXML As String, ByVal pCertificado As X509Certificate2, ByVal CaminhoSalvarAssinado As String, ByVal uRi As String, ByVal CodigoInutilizacao As Integer) As String
        Try
            Dim _db As New DB(), da As New SqlDataAdapter(), ds As New DataSet()
            Dim _SQL As String = "", Cte As Long = 0

            'Carrega xml a ser assinado
            Dim doc As New XmlDocument()
            doc.Load(docXML)

            'Carrega certificado informado
            Dim cer As X509Certificate2 = pCertificado

            ' Assinando o documento
            doc.PreserveWhitespace = False

            Dim signedXml As New SignedXml(doc)
            signedXml.SigningKey = cer.PrivateKey


            'Determina o No inicial da assinatura
            Dim reference As New Reference()

            Dim atributos As XmlAttributeCollection = doc.GetElementsByTagName(uRi).Item(0).Attributes
            For Each atributo As XmlAttribute In atributos
                If atributo.Name = "Id" Then
                    reference.Uri = "#" & atributo.InnerText
                End If
            Next

            Dim env As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
            reference.AddTransform(env)

            'Standard Transform of C14n, as W3.org recommends
            Dim c14n As New XmlDsigC14NTransform()
            reference.AddTransform(c14n)


            signedXml.AddReference(reference)

            ' Include keyinfo in the signed XML
            Dim keyInfo As New KeyInfo()
            keyInfo.AddClause(New KeyInfoX509Data(cer))
            signedXml.KeyInfo = keyInfo

            'Calcula a assinatura
            signedXml.ComputeSignature()

            'Carrega a assinatura para o arquivo
            Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

            'Appenda a assinatura no final do arquivo XML
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))
            If TypeOf doc.FirstChild Is XmlDeclaration Then
                doc.RemoveChild(doc.FirstChild)
            End If
            'Salva o arquivo
            Using writer As XmlTextWriter = New XmlTextWriter(Mid(docXML, 1, Len(docXML) - 4) & "_Assinado.xml", New UTF8Encoding(False))
                doc.WriteTo(writer)
                writer.Close()
            End Using


            Return CaminhoSalvarAssinado
        Catch ex As Exception
            Throw New Exception("Erro ao efetuar assinatura digital, detalhes: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same signing steps as Assinar, but the signed XML goes to cManifesto by manCodigo. Returns
    ''' fixed text instead of a path.
    ''' </summary>
    Public Function AssinarMDFe(ByVal docXML As String, ByVal pCertificado As X509Certificate2, ByVal uRi As String, ByVal CodigoMDFe As Integer) As String
        Try
            Dim _db As New DB(), da As New SqlDataAdapter(), ds As New DataSet()
            Dim _SQL As String, strRetorno As String = "", manCodigo As Long = 0

            'Carrega xml a ser assinado
            Dim doc As New XmlDocument()
            doc.Load(docXML)

            'Carrega certificado informado
            Dim cer As X509Certificate2 = pCertificado

            ' Assinando o documento
            doc.PreserveWhitespace = False

            Dim signedXml As New SignedXml(doc)
            signedXml.SigningKey = cer.PrivateKey


            'Determina o No inicial da assinatura
            Dim reference As New Reference()

            Dim atributos As XmlAttributeCollection = doc.GetElementsByTagName(uRi).Item(0).Attributes
            For Each atributo As XmlAttribute In atributos
                If atributo.Name = "Id" Then
                    reference.Uri = "#" & atributo.InnerText
                End If
            Next

            Dim env As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
            reference.AddTransform(env)

            'Standard Transform of C14n, as W3.org recommends
            Dim c14n As New XmlDsigC14NTransform()
            reference.AddTransform(c14n)


            signedXml.AddReference(reference)

            ' Include keyinfo in the signed XML
            Dim keyInfo As New KeyInfo()
            keyInfo.AddClause(New KeyInfoX509Data(cer))
            signedXml.KeyInfo = keyInfo

            'Calcula a assinatura
            signedXml.ComputeSignature()

            'Carrega a assinatura para o arquivo
            Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

            'Appenda a assinatura no final do arquivo XML
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))
            If TypeOf doc.FirstChild Is XmlDeclaration Then
                doc.RemoveChild(doc.FirstChild)
            End If
            'Salva o arquivo
            Using writer As XmlTextWriter = New XmlTextWriter(Mid(docXML, 1, Len(docXML) - 4) & "_Assinado.xml", New UTF8Encoding(False))
                doc.WriteTo(writer)
                writer.Close()
            End Using


            'Insere o MDFe Assinado no BD
            _SQL = "Update cManifesto set XMLAssinado = '" & Replace(doc.OuterXml, "'", "''") & "' Where manCodigo = " & CodigoMDFe
            _db.ExecutaComando(_SQL)


            Return "MDFe Assinado"

        Catch ex As Exception
            Throw New Exception("Erro ao efetuar assinatura digital, detalhes: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same signing steps as Assinar. Writes only the signed file and returns fixed text.
    ''' </summary>
    Public Function AssinarMDFeEncerramento(ByVal docXML As String, ByVal pCertificado As X509Certificate2, ByVal uRi As String, ByVal CodigoMDFe As Integer) As String
        Try

            'Carrega xml a ser assinado
            Dim doc As New XmlDocument()
            doc.Load(docXML)

            'Carrega certificado informado
            Dim cer As X509Certificate2 = pCertificado

            ' Assinando o documento
            doc.PreserveWhitespace = False

            Dim signedXml As New SignedXml(doc)
            signedXml.SigningKey = cer.PrivateKey


            'Determina o No inicial da assinatura
            Dim reference As New Reference()

            Dim atributos As XmlAttributeCollection = doc.GetElementsByTagName(uRi).Item(0).Attributes
            For Each atributo As XmlAttribute In atributos
                If atributo.Name = "Id" Then
                    reference.Uri = "#" & atributo.InnerText
                End If
            Next

            Dim env As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
            reference.AddTransform(env)

            'Standard Transform of C14n, as W3.org recommends
            Dim c14n As New XmlDsigC14NTransform()
            reference.AddTransform(c14n)


            signedXml.AddReference(reference)

            ' Include keyinfo in the signed XML
            Dim keyInfo As New KeyInfo()
            keyInfo.AddClause(New KeyInfoX509Data(cer))
            signedXml.KeyInfo = keyInfo

            'Calcula a assinatura
            signedXml.ComputeSignature()

            'Carrega a assinatura para o arquivo
            Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

            'Appenda a assinatura no final do arquivo XML
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))
            If TypeOf doc.FirstChild Is XmlDeclaration Then
                doc.RemoveChild(doc.FirstChild)
            End If
            'Salva o arquivo
            Using writer As XmlTextWriter = New XmlTextWriter(Mid(docXML, 1, Len(docXML) - 4) & "_Assinado.xml", New UTF8Encoding(False))
                doc.WriteTo(writer)
                writer.Close()
            End Using

            Return "MDFe Assinado"

        Catch ex As Exception
            Throw New Exception("Erro ao efetuar assinatura digital, detalhes: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same as AssinarMDFeEncerramento, without a manifest code parameter.
    ''' </summary>
    Public Function AssinarMDFeEncerramento2(ByVal docXML As String, ByVal pCertificado As X509Certificate2, ByVal uRi As String) As String
        Try

            'Carrega xml a ser assinado
            Dim doc As New XmlDocument()
            doc.Load(docXML)

            'Carrega certificado informado
            Dim cer As X509Certificate2 = pCertificado

            ' Assinando o documento
            doc.PreserveWhitespace = False

            Dim signedXml As New SignedXml(doc)
            signedXml.SigningKey = cer.PrivateKey


            'Determina o No inicial da assinatura
            Dim reference As New Reference()

            Dim atributos As XmlAttributeCollection = doc.GetElementsByTagName(uRi).Item(0).Attributes
            For Each atributo As XmlAttribute In atributos
                If atributo.Name = "Id" Then
                    reference.Uri = "#" & atributo.InnerText
                End If
            Next

            Dim env As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
            reference.AddTransform(env)

            'Standard Transform of C14n, as W3.org recommends
            Dim c14n As New XmlDsigC14NTransform()
            reference.AddTransform(c14n)


            signedXml.AddReference(reference)

            ' Include keyinfo in the signed XML
            Dim keyInfo As New KeyInfo()
            keyInfo.AddClause(New KeyInfoX509Data(cer))
            signedXml.KeyInfo = keyInfo

            'Calcula a assinatura
            signedXml.ComputeSignature()

            'Carrega a assinatura para o arquivo
            Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

            'Appenda a assinatura no final do arquivo XML
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))
            If TypeOf doc.FirstChild Is XmlDeclaration Then
                doc.RemoveChild(doc.FirstChild)
            End If
            'Salva o arquivo
            Using writer As XmlTextWriter = New XmlTextWriter(Mid(docXML, 1, Len(docXML) - 4) & "_Assinado.xml", New UTF8Encoding(False))
                doc.WriteTo(writer)
                writer.Close()
            End Using

            Return "MDFe Assinado"

        Catch ex As Exception
            Throw New Exception("Erro ao efetuar assinatura digital, detalhes: " & ex.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns a certificate from the current user's personal store that is valid now and allows
    ''' digital signature. An empty serial opens the selection dialog, so it needs an interactive
    ''' session. Otherwise it looks the certificate up by serial number and throws if none matches.
    ''' </summary>
    Public Function SelecionarCertificado(ByVal CerSerie As String) As X509Certificate2
        Dim cert As New X509Certificate2

        Try
            'Apresenta a relacao de certificados atraves de Objeto X509
            Dim store As New X509Store("MY", StoreLocation.CurrentUser)
            ' OpenExistingOnly makes the call fail when the store does not exist instead of
            ' creating an empty one.
            store.Open(OpenFlags.OpenExistingOnly)

            'Separa somente os certicados validos
            Dim collection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, True)

            'Filtra apenas os certificados que expecificam o uso de Assinatura Digital
            collection = collection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, True)
            Dim colSelect As X509Certificate2Collection

            If CerSerie = "" Then
                colSelect = X509Certificate2UI.SelectFromCollection(collection, "Certificados Digitais", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)

                If colSelect.Count = 0 Then
                    cert.Reset()
                    Throw New Exception("Nenhum certificado digital foi selecionado ou o certificado selecionado está com problemas.")
                Else
                    cert = colSelect(0)
                End If
            Else
                ' CerSerie is matched against the certificate serial number in its hex text form,
                ' within the filtered collection only. A certificate outside its validity period
                ' is reported as not found.
                colSelect = collection.Find(X509FindType.FindBySerialNumber, CerSerie, True)

                If colSelect.Count = 0 Then
                    cert.Reset()
                    Throw New Exception("Certificado digital não encontrado")
                Else
                    ' If more than one certificate matches, the first one is taken.
                    cert = colSelect(0)
                End If
            End If

            store.Close()

            Return cert
        Catch ex As Exception
            ' Errors from the store, the dialog or the lookup are rethrown with their message
            ' only.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as SelecionarCertificado, but it reports the result as text instead of returning
    ''' the certificate. Returns "OK" or a not-found message and never throws. An empty serial still
    ''' opens the dialog.
    ''' </summary>
    Public Function TestaCer(ByVal CerSerie As String) As String
        Dim cert As New X509Certificate2

        Try
            'Apresenta a relacao de certificados atraves de Objeto X509
            Dim store As New X509Store("MY", StoreLocation.CurrentUser)
            store.Open(OpenFlags.OpenExistingOnly)

            'Separa somente os certicados validos
            Dim collection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, True)

            'Filtra apenas os certificados que expecificam o uso de Assinatura Digital
            collection = collection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, True)
            Dim colSelect As X509Certificate2Collection

            If CerSerie = "" Then
                colSelect = X509Certificate2UI.SelectFromCollection(collection, "Certificados Digitais", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)

                If colSelect.Count = 0 Then
                    cert.Reset()
                    Return "Certificado Não Localizado"
                Else
                    cert = colSelect(0)
                    Return "OK"
                End If
            Else
                colSelect = collection.Find(X509FindType.FindBySerialNumber, CerSerie, True)

                If colSelect.Count = 0 Then
                    cert.Reset()
                    Return "Certificado Não Localizado"
                Else
                    cert = colSelect(0)
                    Return "OK"
                End If
            End If

        Catch ex As Exception
            ' This text ends with a literal quote mark, so it is not equal to the not-found text
            ' returned above. Callers comparing results should allow for both.
            Return "Certificado Não Localizado"""
        End Try
    End Function
End Module

#Region "Classes auxiliares para Conversão"
''' <summary>
''' Attribute that carries a format string and a culture name. Both fields are public and are filled
''' only by the constructor.
''' </summary>
Public Class Formato
    Inherits Attribute
    Public formato, cultura As String

    Public Sub New(ByVal formatoInf As String, ByVal culturaInf As String)
        formato = formatoInf
        cultura = culturaInf
    End Sub
End Class
#End Region

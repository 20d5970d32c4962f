' Stand-in for the tax authority's (SEFAZ) web services for this project's runs and tests: the SOAP
' layer, SOAP 1.2 in the bare style of the programs' clients. The body's element is the data
' parameter (cteDadosMsg, mdfeDadosMsg, nfeDadosMsg) in the service's WSDL namespace; the answer is
' <operation>Result in that namespace, with the request's header (cteCabecMsg, ...) echoed back.

Public Module Soap

    Public Class Resposta
        Public Falha As Boolean
        Public Corpo As Byte()
    End Class

    ' The service (last part of the WSDL namespace) and the operation it serves.
    Private ReadOnly operacoes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"CteRecepcao", "cteRecepcaoLote"}, {"CteRetRecepcao", "cteRetRecepcao"}, {"CteConsulta", "cteConsultaCT"},
        {"CteStatusServico", "cteStatusServicoCT"}, {"CteInutilizacao", "cteInutilizacaoCT"}, {"CteRecepcaoEvento", "cteRecepcaoEvento"},
        {"MDFeRecepcao", "mdfeRecepcaoLote"}, {"MDFeRetRecepcao", "mdfeRetRecepcao"}, {"MDFeConsulta", "mdfeConsultaMDF"},
        {"MDFeRecepcaoEvento", "mdfeRecepcaoEvento"},
        {"NfeRecepcao2", "nfeRecepcaoLote2"}, {"NfeRetRecepcao2", "nfeRetRecepcao2"}, {"NfeConsulta2", "nfeConsultaNF2"},
        {"NfeCancelamento2", "nfeCancelamentoNF2"}, {"NfeInutilizacao2", "nfeInutilizacaoNF2"},
        {"RecepcaoEvento", "nfeRecepcaoEvento"}, {"NFeDistribuicaoDFe", "nfeDistDFeInteresse"}}

    Private Const Soap12 As String = "http://www.w3.org/2003/05/soap-envelope"

    Public Function Responder(corpo As Byte()) As Resposta
        Try
            Dim pedido As New XmlDocument With {.PreserveWhitespace = True}
            pedido.Load(New MemoryStream(corpo))
            Dim envelope As XmlElement = pedido.DocumentElement
            Dim corpoSoap As XmlElement = Filho(envelope, "Body")
            Dim cabecalhoSoap As XmlElement = Filho(envelope, "Header")
            Dim dados As XmlElement = PrimeiroElemento(corpoSoap)
            Dim ns As String = dados.NamespaceURI
            ' The service is picked from the namespace of the body's element alone, so the address
            ' the request was sent to makes no difference here, unlike SEFAZ, where each service
            ' has its own address.
            Dim servico As String = ns.Substring(ns.LastIndexOf("/"c) + 1)
            Dim operacao As String = Nothing
            If Not operacoes.TryGetValue(servico, operacao) Then Throw New InvalidOperationException("Unknown service " & ns)
            Dim cabecMsg As XmlElement = If(cabecalhoSoap Is Nothing, Nothing, PrimeiroElemento(cabecalhoSoap))
            Dim cUF As String = Nothing
            If cabecMsg IsNot Nothing Then cUF = Servicos.Texto(cabecMsg, "cUF")

            Dim retorno As String = Servicos.Atender(operacao, PrimeiroElemento(dados), cUF)

            Dim resultado As String = "<" & operacao & "Result xmlns=""" & ns & """>" & retorno & "</" & operacao & "Result>"
            Dim texto As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & Soap12 & """>" &
                If(cabecMsg Is Nothing, "", "<soap:Header>" & cabecMsg.OuterXml & "</soap:Header>") &
                "<soap:Body>" & resultado & "</soap:Body></soap:Envelope>"
            Return New Resposta With {.Corpo = Encoding.UTF8.GetBytes(texto)}
        Catch ex As Exception
            Console.Error.WriteLine("fault: " & ex.ToString())
            Dim falha As String = "<soap:Fault><soap:Code><soap:Value>soap:Receiver</soap:Value></soap:Code><soap:Reason><soap:Text xml:lang=""en"">" & Security.SecurityElement.Escape(ex.Message) & "</soap:Text></soap:Reason></soap:Fault>"
            Dim texto As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & Soap12 & """><soap:Body>" & falha & "</soap:Body></soap:Envelope>"
            Return New Resposta With {.Falha = True, .Corpo = Encoding.UTF8.GetBytes(texto)}
        End Try
    End Function

    Private Function Filho(pai As XmlElement, nome As String) As XmlElement
        For Each n As XmlNode In pai.ChildNodes
            If TypeOf n Is XmlElement AndAlso n.LocalName = nome Then Return CType(n, XmlElement)
        Next
        Return Nothing
    End Function

    Public Function PrimeiroElemento(pai As XmlNode) As XmlElement
        If pai Is Nothing Then Throw New InvalidOperationException("Empty SOAP message")
        For Each n As XmlNode In pai.ChildNodes
            If TypeOf n Is XmlElement Then Return CType(n, XmlElement)
        Next
        Throw New InvalidOperationException("Element " & pai.Name & " is empty")
    End Function

End Module

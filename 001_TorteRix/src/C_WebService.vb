''' <summary>
''' The web service addresses and numeric state code that WsUrls.BuscaURL returns for one state.
''' </summary>
Public Class C_WebService
    Public Class ListaUrl
        Public UrlNfeRecepcao As String
        Public UrlNfeRetRecepcao As String
        Public UrlNfeCancelamento As String
        Public UrlNfeInutilizacao As String
        Public UrlNfeConsultaProtocolo As String
        Public UrlNfeStatusServico As String
        Public UrlNfeRecepcaoEvento As String
        Public CodigoUF As Integer
    End Class
End Class

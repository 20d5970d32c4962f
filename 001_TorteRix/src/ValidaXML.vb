''' <summary>
''' Shared by the schema checks and their validation handlers: the last validation message.
''' </summary>
Public Class ValidaXML
    Public Shared Erro As String
End Class

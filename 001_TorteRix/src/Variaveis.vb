''' <summary>
''' Base of the document classes: MsgErro holds the message of the last failed step.
''' </summary>
Public Class Variaveis
    Public MsgErro As String
End Class

''' <summary>
''' Holds two public fields, tpEmiss and codigoDaFilial, and has no behavior of its own.
''' </summary>
Public Class Geral
    Public tpEmiss As String
    Public codigoDaFilial As Integer


End Class

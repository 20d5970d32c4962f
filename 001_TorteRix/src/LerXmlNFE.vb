''' <summary>
''' Holds an NFe value together with its authorization protocol string.
''' </summary>
Public Class LerXmlNFE

    Public Structure NotaEletronica
        Public NFe As Global.TorteRix.ValmeNo.TorteRix
        Public ProtocoloAutorizacao As String
    End Structure

End Class

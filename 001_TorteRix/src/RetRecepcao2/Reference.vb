Option Strict Off
Option Explicit On

Namespace RetRecepcao2

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.1432")>  _
    Public Delegate Sub nfeRetRecepcao2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetRecepcao2CompletedEventArgs)

End Namespace

Option Strict Off
Option Explicit On

Namespace Recepcao2

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.1432")>  _
    Public Delegate Sub nfeRecepcaoLote2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeRecepcaoLote2CompletedEventArgs)

End Namespace

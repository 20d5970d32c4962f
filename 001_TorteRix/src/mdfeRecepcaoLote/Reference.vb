Namespace mdfeRecepcaoLote
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub mdfeRecepcaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeRecepcaoLoteCompletedEventArgs)
    
End Namespace

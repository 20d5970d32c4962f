Namespace mdfeRecepcaoEvento
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub mdfeRecepcaoEventoCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeRecepcaoEventoCompletedEventArgs)
    
End Namespace

Namespace cteStatusServico
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub cteStatusServicoCTCompletedEventHandler(ByVal sender As Object, ByVal e As cteStatusServicoCTCompletedEventArgs)
    
End Namespace

Namespace cteEventoRecepcao
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub cteRecepcaoEventoCompletedEventHandler(ByVal sender As Object, ByVal e As cteRecepcaoEventoCompletedEventArgs)
    
End Namespace

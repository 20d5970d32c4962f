Namespace cteRecepcaoLote
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub cteRecepcaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As cteRecepcaoLoteCompletedEventArgs)
    
End Namespace

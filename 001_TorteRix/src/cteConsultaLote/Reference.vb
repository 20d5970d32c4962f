Namespace cteConsultaLote
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub cteRetRecepcaoCompletedEventHandler(ByVal sender As Object, ByVal e As cteRetRecepcaoCompletedEventArgs)
    
End Namespace

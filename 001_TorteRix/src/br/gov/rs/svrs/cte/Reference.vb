Namespace br.gov.rs.svrs.cte
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub cteInutilizacaoCTCompletedEventHandler(ByVal sender As Object, ByVal e As cteInutilizacaoCTCompletedEventArgs)
    
End Namespace

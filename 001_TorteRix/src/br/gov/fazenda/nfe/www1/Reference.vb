Namespace br.gov.fazenda.nfe.www1
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub nfeDistDFeInteresseCompletedEventHandler(ByVal sender As Object, ByVal e As nfeDistDFeInteresseCompletedEventArgs)
    
End Namespace

Namespace mdfeStatusServicoMDF
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub mdfeStatusServicoMDFCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeStatusServicoMDFCompletedEventArgs)
    
End Namespace

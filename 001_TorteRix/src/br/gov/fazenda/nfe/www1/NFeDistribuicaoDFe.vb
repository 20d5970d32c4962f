Option Strict Off
Option Explicit On

Namespace br.gov.fazenda.nfe.www1
    
    ''' <summary>
    ''' SOAP 1.2 client for the distribution of the documents addressed to a CNPJ.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeDistribuicaoDFeSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe")>  _
    Public Class NFeDistribuicaoDFe
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Unlike the other clients, this class declares no header member. Only the body reaches
        ''' the service.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' SOAP 1.2 is set before any call, matching the NFeDistribuicaoDFeSoap12 binding.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' The endpoint comes from application settings. A caller may override Url after
            ' construction.
            Me.Url = My.MySettings.Default.TorteRix_br_gov_fazenda_nfe_www1_NFeDistribuicaoDFe
        End Sub
        
        ''' <summary>
        ''' There is no SoapHeaderAttribute here, so the request carries no header. Bare style
        ''' writes nfeDadosMsg as the body element itself, with no wrapper named after the method.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe/nfeDistDFeInteresse", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeDistDFeInteresse(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe")> System.Xml.XmlNode
            ' Invoke serializes the node, posts it synchronously to Url, and returns the parts
            ' read from the reply body. A SOAP fault is thrown as an exception.
            Dim results() As Object = Me.Invoke("nfeDistDFeInteresse", New Object() {nfeDadosMsg})
            ' With one return part, element 0 is the reply node that lists the documents returned.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeDistDFeInteresseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Return parts of a completed asynchronous call, in the order Invoke returns them.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, so Result never indexes results
                ' after an error.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is the single reply node, the same one the synchronous method returns.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace

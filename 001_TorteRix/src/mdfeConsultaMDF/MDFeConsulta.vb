' Sends the MDF-e situation query as a SOAP 1.2 request. The caller assigns an mdfeCabecMsg
' carrying cUF and versaoDados to mdfeCabecMsgValue and passes the query XML to mdfeConsultaMDF,
' which returns the body of the reply. Because the header is InOut, the property is also filled
' from the response header after the call. This mdfeCabecMsg is a distinct type from the one in
' mdfeRecepcaoEvento, since each is bound to its own XML namespace.
Option Strict Off
Option Explicit On

Namespace mdfeConsultaMDF
    
    ''' <summary>
    ''' SOAP 1.2 client for the MDF-e situation query. Each instance keeps its own header value and URL.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MDFeConsultaSoap12", [Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta")>  _
    Public Class MDFeConsulta
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private mdfeCabecMsgValueField As mdfeCabecMsg
        
        Public Sub New()
            MyBase.New
            ' Replaces the SOAP 1.1 default so the envelope matches the Soap12 binding named on
            ' the class.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Read from application settings once per instance. Assigning Url later overrides it
            ' for that instance only.
            Me.Url = My.MySettings.Default.TorteRix_mdfeConsultaMDF_MDFeConsulta
        End Sub
        
        Public Property mdfeCabecMsgValue() As mdfeCabecMsg
            Get
                Return Me.mdfeCabecMsgValueField
            End Get
            Set
                Me.mdfeCabecMsgValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The header member is located by the name in this string, so the string and the property
        ''' must stay in step. Document style with Bare parameters puts mdfeDadosMsg directly in the
        ''' SOAP body.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("mdfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta/mdfeConsultaMDF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function mdfeConsultaMDF(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta")> ByVal mdfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta")> System.Xml.XmlNode
            ' The method name given to Invoke selects this method's attribute set. A fault in the
            ' reply surfaces as a SoapException, not as a returned node.
            Dim results() As Object = Me.Invoke("mdfeConsultaMDF", New Object() {mdfeDadosMsg})
            ' Index 0 holds the single return element. A reply of another type fails here with an
            ' InvalidCastException rather than at compile time.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class mdfeConsultaMDFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Rethrows a stored error, or raises one for a cancelled call, before the array is
                ' touched.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' SOAP header of every call: the state code and the layout version of the message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta", IsNullable:=false)>  _
    Partial Public Class mdfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Sent as an element of the header in the MDFeConsulta namespace, exactly as the caller
        ''' set it.
        ''' </summary>
        Private cUFField As String
        
        Private versaoDadosField As String
        
        Public Property cUF() As String
            Get
                Return Me.cUFField
            End Get
            Set
                Me.cUFField = value
            End Set
        End Property
        
        Public Property versaoDados() As String
            Get
                Return Me.versaoDadosField
            End Get
            Set
                Me.versaoDadosField = value
            End Set
        End Property
    End Class
End Namespace

Option Strict Off
Option Explicit On

Namespace RecepcaoEvento
    
    ''' <summary>
    ''' SOAP 1.2 client for the NF-e event reception (CC-e).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="RecepcaoEventoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")>  _
    Public Class RecepcaoEvento
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Header object sent with every nfeRecepcaoEvento call. Because the direction is InOut, it
        ''' is also overwritten with the header the response carries. It is Nothing until assigned.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        Public Sub New()
            MyBase.New
            ' SOAP 1.2 must be in place before the first call, to match the RecepcaoEventoSoap12
            ' binding.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' The URL is taken from application settings when the client is built. Setting Url
            ' afterwards points this instance at another endpoint.
            Me.Url = My.MySettings.Default.TorteRix_RecepcaoEvento_RecepcaoEvento
        End Sub
        
        ''' <summary>
        ''' This property is bound by its string name from the SoapHeaderAttribute below. A rename
        ''' is caught only at run time.
        ''' </summary>
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With Bare parameters, the event message node goes straight into the body as nfeDadosMsg,
        ''' with no method wrapper. The action URI identifies the operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento/nfeRecepcaoEvento", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRecepcaoEvento(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")> System.Xml.XmlNode
            ' The call is synchronous: Invoke sends the header and node to Url, blocks until the
            ' reply arrives, and raises SOAP faults as exceptions.
            Dim results() As Object = Me.Invoke("nfeRecepcaoEvento", New Object() {nfeDadosMsg})
            ' Only one part is returned, so element 0 holds the service's response node.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeRecepcaoEventoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Body parts of a finished asynchronous call, kept in the order Invoke yields them.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws the stored error if the call failed, or an exception if it was cancelled,
                ' before results is touched.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is the same single reply node that the synchronous call returns.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' SOAP header of every call: the state code and the layout version of the message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento", IsNullable:=false)>  _
    Partial Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' State code, written as element cUF in the header namespace. When it is Nothing, the
        ''' element is left out.
        ''' </summary>
        Private cUFField As String
        
        ''' <summary>
        ''' Layout version of the message in the body. The service uses it to decide how the event
        ''' data is read.
        ''' </summary>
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

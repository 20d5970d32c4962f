' Sends one caller-built XML node to a SOAP 1.2 endpoint and returns the node held in the reply
' body. The constructor takes the endpoint from an application setting. Each call reads the
' cteCabecMsg object in cteCabecMsgValue at that moment and sends it as a SOAP header, so the
' state code and version are assigned before calling. A header in the reply is written back into
' that same property. The event-args class wraps a reply that arrives later, together with its
' error state.
Option Strict Off
Option Explicit On

Namespace br.gov.mg.fazenda.cte
    
    ''' <summary>
    ''' SOAP 1.2 client for voiding CT-e numbers (MG). Each instance keeps its own header value and URL.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CteInutilizacaoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")>  _
    Public Class CteInutilizacao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private cteCabecMsgValueField As cteCabecMsg
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Url stays writable after construction, so one instance can be aimed at another
            ' address without changing the settings.
            Me.Url = My.MySettings.Default.TorteRix_br_gov_mg_fazenda_cte_CteInutilizacao
        End Sub
        
        Public Property cteCabecMsgValue() As cteCabecMsg
            Get
                Return Me.cteCabecMsgValueField
            End Get
            Set
                Me.cteCabecMsgValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The header attribute finds the property by the string "cteCabecMsgValue", so renaming
        ''' only one of them breaks the binding. Bare style puts the given node straight into the
        ''' SOAP body, with no element named after the method around it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("cteCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao/cteInutilizacaoCT", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function cteInutilizacaoCT(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")> ByVal cteDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")> System.Xml.XmlNode
            ' Invoke finds the operation by this string, which has to match the method's name;
            ' renaming only the method makes the call fail.
            Dim results() As Object = Me.Invoke("cteInutilizacaoCT", New Object() {cteDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class cteInutilizacaoCTCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Reading Result throws when the call ended in an error or was cancelled, so no
                ' value from a failed call is ever returned.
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
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao", IsNullable:=false)>  _
    Partial Public Class cteCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        Private cUFField As String
        
        Private versaoDadosField As String
        
        ''' <summary>
        ''' Both header values are plain strings, so they go out exactly as the text assigned,
        ''' leading zeros included.
        ''' </summary>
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

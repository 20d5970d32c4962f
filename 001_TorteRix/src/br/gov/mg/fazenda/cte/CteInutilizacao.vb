Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace br.gov.mg.fazenda.cte
    
    ''' <summary>
    ''' SOAP 1.2 client for voiding CT-e numbers (MG). Each instance keeps its own header value, URL
    ''' and credential flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CteInutilizacaoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")>  _
    Public Class CteInutilizacao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private cteCabecMsgValueField As cteCabecMsg
        
        Private cteInutilizacaoCTOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once credentials are set through the property, or when the starting URL is not
        ''' local. While false, moving the URL off localhost turns default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = My.MySettings.Default.TorteRix_br_gov_mg_fazenda_cte_CteInutilizacao
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Going through the overload sets the flag to true, so it must be reset on the
                ' next line and not before.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Sent as a SOAP header on each call. Because the direction is InOut, it is replaced with
        ''' the header the service sends back.
        ''' </summary>
        Public Property cteCabecMsgValue() As cteCabecMsg
            Get
                Return Me.cteCabecMsgValueField
            End Get
            Set
                Me.cteCabecMsgValueField = value
            End Set
        End Property
        
        Public Overloads Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Evaluated against MyBase.Url before it changes, so only a move from a local
                ' address to a non-local one counts. For example, localhost:1024 to a remote host
                ' clears default credentials, but localhost:8080 to localhost:9090 does not.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Overloads Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event cteInutilizacaoCTCompleted As cteInutilizacaoCTCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("cteCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao/cteInutilizacaoCT", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function cteInutilizacaoCT(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")> ByVal cteDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")> System.Xml.XmlNode
            ' In bare literal style the node is the body element itself, and results(0) is the
            ' returned body node.
            Dim results() As Object = Me.Invoke("cteInutilizacaoCT", New Object() {cteDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub cteInutilizacaoCTAsync(ByVal cteDadosMsg As System.Xml.XmlNode)
            Me.cteInutilizacaoCTAsync(cteDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub cteInutilizacaoCTAsync(ByVal cteDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' The callback is built on the first asynchronous call and shared by all later ones.
            If (Me.cteInutilizacaoCTOperationCompleted Is Nothing) Then
                Me.cteInutilizacaoCTOperationCompleted = AddressOf Me.OncteInutilizacaoCTOperationCompleted
            End If
            Me.InvokeAsync("cteInutilizacaoCT", New Object() {cteDadosMsg}, Me.cteInutilizacaoCTOperationCompleted, userState)
        End Sub
        
        Private Sub OncteInutilizacaoCTOperationCompleted(ByVal arg As Object)
            ' Without a handler, the reply and any error are discarded.
            If (Not (Me.cteInutilizacaoCTCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cteInutilizacaoCTCompleted(Me, New cteInutilizacaoCTCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' userState must match the object passed to the asynchronous call being cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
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
                ' Throws if the call failed or was cancelled, so results is not read then.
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

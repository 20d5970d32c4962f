Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace mdfeRecepcaoEvento
    
    ''' <summary>
    ''' SOAP 1.2 client for MDF-e events (closing, cancel). Each instance keeps its own header value, URL
    ''' and credential flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MDFeRecepcaoEventoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento")>  _
    Public Class MDFeRecepcaoEvento
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private mdfeCabecMsgValueField As mdfeCabecMsg
        
        Private mdfeRecepcaoEventoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once credentials are set through the property, or when the starting URL is not
        ''' local. While false, moving the URL off localhost turns default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = My.MySettings.Default.TorteRix_mdfeRecepcaoEvento_MDFeRecepcaoEvento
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
        Public Property mdfeCabecMsgValue() As mdfeCabecMsg
            Get
                Return Me.mdfeCabecMsgValueField
            End Get
            Set
                Me.mdfeCabecMsgValueField = value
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
        
        Public Event mdfeRecepcaoEventoCompleted As mdfeRecepcaoEventoCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("mdfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento/mdfeRecepcaoEvento", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function mdfeRecepcaoEvento(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento")> ByVal mdfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento")> System.Xml.XmlNode
            ' In bare literal style the node is the body element itself, and results(0) is the
            ' returned body node.
            Dim results() As Object = Me.Invoke("mdfeRecepcaoEvento", New Object() {mdfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub mdfeRecepcaoEventoAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode)
            Me.mdfeRecepcaoEventoAsync(mdfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub mdfeRecepcaoEventoAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' The callback is built on the first asynchronous call and shared by all later ones.
            If (Me.mdfeRecepcaoEventoOperationCompleted Is Nothing) Then
                Me.mdfeRecepcaoEventoOperationCompleted = AddressOf Me.OnmdfeRecepcaoEventoOperationCompleted
            End If
            Me.InvokeAsync("mdfeRecepcaoEvento", New Object() {mdfeDadosMsg}, Me.mdfeRecepcaoEventoOperationCompleted, userState)
        End Sub
        
        Private Sub OnmdfeRecepcaoEventoOperationCompleted(ByVal arg As Object)
            ' Without a handler, the reply and any error are discarded.
            If (Not (Me.mdfeRecepcaoEventoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent mdfeRecepcaoEventoCompleted(Me, New mdfeRecepcaoEventoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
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
    Public Class mdfeRecepcaoEventoCompletedEventArgs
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
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento", IsNullable:=false)>  _
    Partial Public Class mdfeCabecMsg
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

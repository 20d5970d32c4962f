' Calls the mdfeRetRecepcao SOAP 1.2 operation, posting a caller-built XML node as the message
' body and returning the node the service answers with. The call can block, or run asynchronously
' and end in the mdfeRetRecepcaoCompleted event. Each request carries the header held in
' mdfeCabecMsgValue, and the reply's header may replace it. A shared flag links Url and
' UseDefaultCredentials, so credentials the constructor enabled for a localhost endpoint are
' cleared when the address is changed to a non-local one.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace mdfeRetRecepcao
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MDFeRetRecepcaoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao"& _ 
        "")>  _
    Public Class MDFeRetRecepcao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The InOut header direction means the reply's header may be written back into this field,
        ''' so its contents after a call can differ from what was sent.
        ''' </summary>
        Private mdfeCabecMsgValueField As mdfeCabecMsg
        
        ''' <summary>
        ''' Built lazily on the first asynchronous call, then shared by all later ones.
        ''' </summary>
        Private mdfeRetRecepcaoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Stays False only while default credentials are the constructor's automatic localhost
        ''' choice; setting UseDefaultCredentials, or a remote endpoint at construction, makes it
        ''' True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Since the base URL is still unset, the setter's check on the previous address is
            ' False and the credentials are left alone.
            Me.Url = My.MySettings.Default.TorteRix_mdfeRetRecepcao_MDFeRetRecepcao
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Order matters: the property setter above marks the flag True, and this line
                ' resets it so the Url setter can still undo the automatic choice.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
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
                ' All three must hold: the old URL is local, the flag is False, and the new URL is
                ' not local. So moving from localhost on port 9000 to a remote host clears the
                ' credentials.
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
        
        Public Event mdfeRetRecepcaoCompleted As mdfeRetRecepcaoCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("mdfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao/mdfeRetRecepcao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function mdfeRetRecepcao(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao")> ByVal mdfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao")> System.Xml.XmlNode
            ' Invoke places the node directly in the body because the parameter style is Bare, and
            ' it sends the header. A fault is thrown as an exception; results(0) holds the reply
            ' node.
            Dim results() As Object = Me.Invoke("mdfeRetRecepcao", New Object() {mdfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub mdfeRetRecepcaoAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode)
            Me.mdfeRetRecepcaoAsync(mdfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub mdfeRetRecepcaoAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.mdfeRetRecepcaoOperationCompleted Is Nothing) Then
                Me.mdfeRetRecepcaoOperationCompleted = AddressOf Me.OnmdfeRetRecepcaoOperationCompleted
            End If
            ' userState is returned in the completion args and identifies this call to
            ' CancelAsync.
            Me.InvokeAsync("mdfeRetRecepcao", New Object() {mdfeDadosMsg}, Me.mdfeRetRecepcaoOperationCompleted, userState)
        End Sub
        
        Private Sub OnmdfeRetRecepcaoOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the backing delegate is Nothing and the completed call,
            ' including any error, is silently dropped.
            If (Not (Me.mdfeRetRecepcaoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event fires for failed and cancelled calls too, so handlers must inspect
                ' Error and Cancelled before reading Result.
                RaiseEvent mdfeRetRecepcaoCompleted(Me, New mdfeRetRecepcaoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address makes New Uri throw here rather than yield False.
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
    Public Class mdfeRetRecepcaoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Cancellation makes this throw InvalidOperationException, and a failure throws
                ' TargetInvocationException wrapping Error, so Result works only for a successful
                ' call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace

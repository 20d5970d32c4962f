Option Strict Off
Option Explicit On

Namespace mdfeRetRecepcao

    ''' <summary>
    ''' SOAP header of every call: the state code and the layout version of the message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao", IsNullable:=false)>  _
    Partial Public Class mdfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Classes named mdfeCabecMsg exist in several VB namespaces, each bound to its own XML
        ''' namespace (here MDFeRetRecepcao). They are distinct types, so an instance of one cannot
        ''' be used where another is expected.
        ''' </summary>
        Private cUFField As String
        
        Private versaoDadosField As String
        
        Public Property cUF() As String
            Get
                Return Me.cUFField
            End Get
            Set
                ' The value is stored exactly as given, with no trimming and no check of format or
                ' length, so any string set here is the string the header carries.
                Me.cUFField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A versaoDados of Nothing yields no versaoDados element in the serialized header.
        ''' </summary>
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

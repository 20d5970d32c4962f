Option Strict Off
Option Explicit On

Namespace cteInutilizacaoMG
    
    ''' <summary>
    ''' Message contracts of CteInutilizacaoSoap12.cteInutilizacaoCT: the header and the data sent,
    ''' and the header and the result received.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")>  _
    Partial Public Class cteCabecMsg
        ''' <summary>
        ''' cUF and versaoDados are plain public fields, serialized in the CteInutilizacao
        ''' namespace; the class is Partial, so other parts may add members.
        ''' </summary>
        Public cUF As String
        Public versaoDados As String
    End Class
    
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class cteInutilizacaoCTRequest
        
        ''' <summary>
        ''' Travels as a SOAP header, not in the body; with IsWrapped false, cteDadosMsg goes
        ''' directly into the body with no wrapper element.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")>  _
        Public cteCabecMsg As cteCabecMsg
        
        ''' <summary>
        ''' Order 0 makes it the first and only body part.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao", Order:=0)>  _
        Public cteDadosMsg As System.Xml.XmlNode
    End Class
    
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class cteInutilizacaoCTResponse
        
        ''' <summary>
        ''' The header in the service's reply is read into this field.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao")>  _
        Public cteCabecMsg As cteCabecMsg
        
        ''' <summary>
        ''' Gets the reply's body element as is, with no wrapper around it.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao", Order:=0)>  _
        Public cteInutilizacaoCTResult As System.Xml.XmlNode
    End Class
End Namespace

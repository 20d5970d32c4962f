' Declares a WCF service contract with one synchronous operation, cteInutilizacaoCT, which sends
' one request message and returns one response message.
Namespace ServiceReferenceGO
    
    ''' <summary>
    ''' ConfigurationName must match the contract name of a client endpoint in config. ReplyAction
    ''' "*" accepts a reply with any action.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao", ConfigurationName:="ServiceReferenceGO.CteInutilizacaoSoap12")>  _
    Public Interface CteInutilizacaoSoap12
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao/cteInutilizacaoCT", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function cteInutilizacaoCT(ByVal request As cteInutilizacaoCTRequest) As cteInutilizacaoCTResponse
    End Interface
    
End Namespace

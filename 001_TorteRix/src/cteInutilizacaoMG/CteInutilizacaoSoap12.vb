' Declares a WCF contract with the same shape as the one in ServiceReferenceGO: a single
' synchronous cteInutilizacaoCT operation that trades a request message for a response.
Namespace cteInutilizacaoMG
    
    ''' <summary>
    ''' Because its ConfigurationName differs, this contract binds to its own endpoint entry in
    ''' config, so both contracts can be configured side by side.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao", ConfigurationName:="cteInutilizacaoMG.CteInutilizacaoSoap12")>  _
    Public Interface CteInutilizacaoSoap12
        
        '''<remarks/>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.portalfiscal.inf.br/cte/wsdl/CteInutilizacao/cteInutilizacaoCT", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function cteInutilizacaoCT(ByVal request As cteInutilizacaoCTRequest) As cteInutilizacaoCTResponse
    End Interface
    
End Namespace

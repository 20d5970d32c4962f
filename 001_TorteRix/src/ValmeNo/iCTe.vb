' Declares the contract for a component that handles one transport fiscal document: operations to
' produce, sign, batch, send, query, cancel and void it, plus a flat set of read/write properties
' for its identification, totals, tax, cargo, insurance, road vehicles, parties, the reply and
' configuration. Every operation except FormataNumero is a Sub, so the interface itself hands
' nothing back from a call; outcomes can reach the caller only through these properties,
' exceptions, or side effects such as files. No member reports how many elements an indexed
' property holds, so caller and implementer must agree on index ranges outside this contract.
Namespace ValmeNo
''' <summary>
''' Inherits nothing and declares no events; iMDFe is a separate interface, so a class implementing
''' both has to map each interface's members itself.
''' </summary>
Public Interface iCTe

    ''' <summary>
    ''' Takes no arguments, so what it resets is left wholly to the implementer; iMDFe declares the
    ''' identical signature, so one method can list both in its Implements clause.
    ''' </summary>
    Sub Limpar()
    ''' <summary>
    ''' Same single-Int32 signature as iMDFe.GerarXML; no path goes in, so this signature does not
    ''' decide where any output lands.
    ''' </summary>
    Sub GerarXML(ByVal iCodigo As Int32)
    ''' <summary>
    ''' Unlike iMDFe.Assinar this version also takes a save path, so the two cannot share one
    ''' implementing method.
    ''' </summary>
    Sub Assinar(ByVal Arquivo As String, ByVal NumeroCertificado As String, ByVal CaminhoSalvarAssinado As String, ByVal sTag As String, ByVal iCodigoCte As Integer)
    Sub GerarLoteCte(ByVal ArquivoXML As String, ByVal NumeroLote As Integer, ByVal CaminhoSalvarLote As String, ByVal CodFilial As Integer)
    ''' <summary>
    ''' The default of 1 for tpEmiss is taken from this declaration at the call site, so a caller
    ''' using an iCTe reference that omits it always passes 1.
    ''' </summary>
    Sub EnviaLoteCTE(ByVal EndArquivoXml As String, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, Optional ByVal tpEmiss As Integer = 1)
    ''' <summary>
    ''' The first five parameters are all String, so passing them in the wrong order still compiles;
    ''' filCodigo and LoteNumero are two Integers with the same risk.
    ''' </summary>
    Sub ConsultarLote(ByVal EndArquivoXml As String, ByVal nRecibo As String, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal filCodigo As Integer, ByVal LoteNumero As Integer, Optional ByVal tpEmiss As Integer = 1)
    Sub ConsultaCTE(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal sChave As String, ByVal CodigoCte As Integer, Optional ByVal tpEmiss As Integer = 1)
    ''' <summary>
    ''' The range bounds are strings, so the type enforces neither that they are numeric nor that
    ''' the first is not above the last.
    ''' </summary>
    Sub InutilizaCTE(ByVal CodigoInut As Integer, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal nNumeroInicial As String, ByVal nNumeroFinal As String, Optional ByVal tpEmiss As Integer = 1)
    ''' <summary>
    ''' DataHoraCancel is a String, so the timestamp format is not fixed by this contract and must
    ''' be agreed with the implementer.
    ''' </summary>
    Sub CancelaCTE(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal Justificativa As String, ByVal Protocolo As String, ByVal CNPJFilial As String, ByVal Chave As String, ByVal DataHoraCancel As String, Optional ByVal tpEmiss As Integer = 1)
    Sub CartaCTE(ByVal carCodigo As Integer)
    Sub StatusCTe(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, Optional ByVal tpEmiss As Integer = 1)
    ''' <summary>
    ''' Returns nothing, so a failed check can surface only through an exception or the properties.
    ''' </summary>
    Sub ValidarXMLCte(ByVal arquivo As String, ByVal SchemaNf As String)
    ''' <summary>
    ''' CodigoFilial is an Integer, the same type as ConfCodigoFilial below.
    ''' </summary>
    Sub CarregaConfig(ByVal CodigoFilial As Integer)
    ''' <summary>
    ''' Takes the same certificate string that the other operations receive as nCertificado.
    ''' </summary>
    Sub TestaCertificado(ByVal NumeroCertificado As String)
    ''' <summary>
    ''' The only member with a return value: a Double and a count of places go in, a String comes
    ''' out.
    ''' </summary>
    Function FormataNumero(ByVal Numero As Double, ByVal QtdeCasas As Integer) As String

    ''' <summary>
    ''' These three and the three UF properties below are Double, like the other money and rate
    ''' fields.
    ''' </summary>
    Property CteICMSValorOutroEstado() As Double
    Property CteICMSAliquotaOutroEstado() As Double
    Property CteICMSBaseCalculoOutroEstado() As Double

    Property CTepICMSUFFim() As Double
    Property CTevICMSUFFim() As Double
    Property CTevICMSUFIni() As Double

    ''' <summary>
    ''' The due date is a Date here while CteVencimentoXML is an Int32, so the two are separate
    ''' values, not one value in two forms.
    ''' </summary>
    Property CteDataVencimento() As Date
    Property CteVencimentoXML() As Int32

    ''' <summary>
    ''' Byte limits the value to 0 to 255.
    ''' </summary>
    Property TipoTomador() As Byte
    Property Retorno() As String
    Property CTeCodigo() As Int32
    ''' <summary>
    ''' CTeAmbiente is Int32, while the operations take Ambiente as a String and ConfAmbiente is a
    ''' String, so a caller passing one to the other must convert it.
    ''' </summary>
    Property CTeAmbiente() As Int32
    'Cte - identificação 
    Property CTeNumero() As Integer
    ''' <summary>
    ''' Integer and Int32 are the same type in VB, so CTeNumero and CTeSerie hold the same range.
    ''' </summary>
    Property CTeSerie() As Int32
    Property CTeChave() As String
    ''' <summary>
    ''' A Byte, so a single digit fits easily, but the type does not stop values above 9.
    ''' </summary>
    Property CTeDigitoVerificadorChave() As Byte
    Property CTeUF() As String
    Property CTeModelo() As String
    Property CTeCFOP() As Int32
    Property CTeNatureza() As String
    Property CTeFormaPagamento() As String
    Property CTeDataEmissao() As Date
    Property CTeTipoImpressao() As String
    Property CTeTipoCTe() As String
    ''' <summary>
    ''' Stored as a String, while every tpEmiss parameter is an Integer.
    ''' </summary>
    Property CTeTpEmiss() As String
    Property CTeTipoServ() As String
    Property CteTipoFilial() As String
    Property CTEChaveReferenciado() As String
    Property CTEChaveOriginal() As String
    Property NFEChaveAnulacao() As String
    Property CTeModal() As String
    Property CTeVersao() As String
    Property CTeCidadeEnvioIBGE() As String
    Property CTeCidadeEnvio() As String
    Property CTeUFEnvio() As String
    Property CTeCidadeInicioIBGE() As String
    Property CTeCidadeInicio() As String
    Property CTeUFInicio() As String
    Property CTeCidadeTerminoIBGE() As String
    Property CTeCidadeTermino() As String
    Property CTeUFTermino() As String
    'Cte - totais 
    Property CteCompTotalFrete() As Double
    Property CteCompValorReceber() As Double
    Property CteValorReceber() As Double
    ''' <summary>
    ''' No bound is declared for Index, and no member exposes a count for these lists.
    ''' </summary>
    Property CteComponentesValor(ByVal Index As Int32) As Double
    Property CteNFe(ByVal Index As Int32) As String

    Property CTeObservacao() As String
    Property CTeComplementares() As String
    'Cte - imposto 
    Property CteICMSCST() As String
    Property CteICMSAliquota() As Double
    Property CteICMSValor() As Double
    Property CteICMSBaseCalculo() As Double
    'Cte - informações de carga 
    Property CteCargaValorNota() As Double
    Property CteCargaProdutoPredominante() As String
    Property CteCargaProdutoOutros() As String
    ''' <summary>
    ''' These three indexed properties are parallel lists, so the same index should address one
    ''' cargo measure across all of them.
    ''' </summary>
    Property CteCargaUnidadeMedidaCodigo(ByVal index As Int32) As String
    Property CteCargaUnidadeMedidaDescricao(ByVal index As Int32) As String
    Property CteCargaQtde(ByVal index As Int32) As Double
    'Cte - Informações do Seguro 
    Property CteSeguroResponsavel() As Int32
    Property CteSeguroSeguradora() As String
    Property CteSeguroApolice() As String
    Property CteSeguroNroAverbacao() As String
    Property CteSeguroValorCarga() As Double
    'Cte - Informações Rodo 
    Property CteRodoRNTRC() As String
    Property CteRodoDataEntrega() As Date
    Property CteRodoLotacao() As Int32
    Property CteGlobalizado() As Int32
    Property CteRodoCIOT() As String
    ''' <summary>
    ''' The vehicle properties from here to the owner CNPJ are parallel lists keyed by the same
    ''' index.
    ''' </summary>
    Property CteRodoVeiculoCodigo(ByVal index As Int32) As Int32
    Property CteRodoVeiculoRenavan(ByVal index As Int32) As String
    Property CteRodoVeiculoPlaca(ByVal index As Int32) As String
    Property CteRodoVeiculoTara(ByVal index As Int32) As Double
    Property CteRodoVeiculoCapacidadeKG(ByVal index As Int32) As Double
    Property CteRodoVeiculoCapacidadeM3(ByVal index As Int32) As Double
    Property CteRodoVeiculoTipoProprietario(ByVal index As Int32) As String
    Property CteRodoVeiculoTipoVeiculo(ByVal index As Int32) As Int32
    Property CteRodoVeiculoTipoRodado(ByVal index As Int32) As Int32
    Property CteRodoVeiculoTipoCarroceria(ByVal index As Int32) As Int32
    Property CteRodoVeiculoUF(ByVal index As Int32) As String
    Property CteRodoVeiculoProprietarioNome(ByVal index As Int32) As String
    Property CteRodoVeiculoProprietarioRNTRC(ByVal index As Int32) As String
    Property CteRodoVeiculoProprietarioIE(ByVal index As Int32) As String
    Property CteRodoVeiculoProprietarioUF(ByVal index As Int32) As String
    Property CteRodoVeiculoProprietarioTipo(ByVal index As Int32) As String
    Property CteRodoVeiculoProprietarioCNPJ(ByVal index As Int32) As String
    ''' <summary>
    ''' Seal number and driver are single values, not indexed, so one value covers every vehicle
    ''' index.
    ''' </summary>
    Property CteRodoVeiculoNroLacre() As String
    Property CteRodoVeiculoMotorista() As String
    Property CteRodoVeiculoMotoristaCPF() As String


    'SPED - INFORMAÇÕES DOS EMITENTES DO DOCUMENTO FISCAL 
    'emit
    Property EmitenteCNPJ() As String
    Property EmitenteSimples() As String
    Property EmitenteNome() As String
    Property EmitenteFantasia() As String
    Property EmitenteIE() As String
    'enderEmit
    Property EmitenteEndereco() As String
    Property EmitenteNumero() As String
    Property EmitenteComplemento() As String
    Property EmitenteBairro() As String
    Property EmitenteCEP() As String
    Property EmitenteCidade() As String
    Property EmitenteCidadeIBGE() As String
    Property EmitenteUF() As String
    Property EmitenteUFIBGE() As String
    'Tag tpEmissão 
    Property EmitenteTpEmissao() As String
    'Tag pais
    Property EmitentePais() As String
    Property EmitentePaisIBGE() As String
    'Tag Telefone
    Property EmitenteFone() As String
    Property EmitenteEmail() As String
    'Tag UTC
    Property EmitenteUTC() As String

    'SPED 
    'Tag rem 
    Property TomadorCNPJ() As String
    Property TomadorNome() As String
    Property TomadorFantasia() As String
    Property TomadorIE() As String
    ''' <summary>
    ''' The IE indicator is a String here and for the other parties that have one.
    ''' </summary>
    Property INDIEToma() As String

    Property TomadorEndereco() As String
    Property TomadorNumero() As String
    Property TomadorComplemento() As String
    Property TomadorBairro() As String
    Property TomadorCEP() As String
    Property TomadorCidade() As String
    Property TomadorCidadeIBGE() As String
    Property TomadorUF() As String
    'Tag pais
    Property TomadorPais() As String
    Property TomadorPaisIBGE() As String

    'Tag Telefone\email 
    Property TomadorFone() As String
    Property TomadorEmail() As String

    'Remetente
    'Tag rem 
    Property RemetenteCNPJ() As String
    Property RemetenteNome() As String
    Property RemetenteFantasia() As String
    Property RemetenteIE() As String

    'Tag enderRem 
    Property RemetenteEndereco() As String
    Property RemetenteNumero() As String
    Property RemetenteComplemento() As String
    Property RemetenteBairro() As String
    Property RemetenteCEP() As String
    Property RemetenteCidade() As String
    Property RemetenteCidadeIBGE() As String
    Property RemetenteUF() As String
    'Tag pais
    Property RemetentePais() As String
    Property RemetentePaisIBGE() As String

    'Tag Telefone\email 
    Property RemetenteFone() As String
    Property RemetenteEmail() As String

    ''' <summary>
    ''' This indicator sits apart from the sender's other fields.
    ''' </summary>
    Property INDIERem() As String

    'Destinatario
    'Tag rem 
    Property DestinatarioCNPJ() As String
    Property DestinatarioNome() As String
    Property DestinatarioFantasia() As String
    Property DestinatarioIE() As String

    'Tag enderdest 
    Property DestinatarioEndereco() As String
    Property DestinatarioNumero() As String
    Property DestinatarioComplemento() As String
    Property DestinatarioBairro() As String
    Property DestinatarioCEP() As String
    Property DestinatarioCidade() As String
    Property DestinatarioCidadeIBGE() As String
    Property DestinatarioUF() As String
    'Tag pais
    Property DestinatarioPais() As String
    Property DestinatarioPaisIBGE() As String

    'Tag Telefone\email 
    Property DestinatarioFone() As String
    ''' <summary>
    ''' The only numeric party field; every other party field is a String.
    ''' </summary>
    Property DestinatarioSuframa() As Int32
    Property DestinatarioEmail() As String
    Property INDIEDest() As String

    'Expedidor
    'Tag rem 
    Property ExpedidorCNPJ() As String
    Property ExpedidorNome() As String
    Property ExpedidorFantasia() As String
    Property ExpedidorIE() As String

    'Tag enderdest 
    Property ExpedidorEndereco() As String
    Property ExpedidorNumero() As String
    Property ExpedidorComplemento() As String
    Property ExpedidorBairro() As String
    Property ExpedidorCEP() As String
    Property ExpedidorCidade() As String
    Property ExpedidorCidadeIBGE() As String
    Property ExpedidorUF() As String
    'Tag pais
    Property ExpedidorPais() As String
    Property ExpedidorPaisIBGE() As String

    'Tag Telefone\email 
    Property ExpedidorFone() As String
    Property ExpedidorEmail() As String

    'Redespacho
    'Tag rem 
    Property RedespachoCNPJ() As String
    Property RedespachoNome() As String
    Property RedespachoFantasia() As String
    Property RedespachoIE() As String

    'Tag enderdest 
    Property RedespachoEndereco() As String
    Property RedespachoNumero() As String
    Property RedespachoComplemento() As String
    Property RedespachoBairro() As String
    Property RedespachoCEP() As String
    Property RedespachoCidade() As String
    Property RedespachoCidadeIBGE() As String
    Property RedespachoUF() As String
    'Tag pais
    Property RedespachoPais() As String
    Property RedespachoPaisIBGE() As String

    'Tag Telefone\email 
    Property RedespachoFone() As String
    Property RedespachoEmail() As String

    'informações de retorno do SEFAZ 
    Property SefazStatus() As String
    Property SefazMotivo() As String
    Property SefazDataHoraRecibo() As String
    Property SefazNumeroRecibo() As String
    Property SefazNumeroProtocolo() As String

    'Caminho salvar o arquivo do CTe 
    Property ConfCaminhoCte() As String
    Property ConfNumeroSerie() As String
    Property ConfCodigoUF() As String
    Property ConfAmbiente() As String
    Property ConfCodigoFilial() As Int32

End Interface

End Namespace

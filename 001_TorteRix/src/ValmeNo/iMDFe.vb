' Declares the contract for a component that handles one cargo manifest: producing, signing,
' validating, sending, querying, closing and cancelling it, with read/write properties for
' identification, route, emitter, linked document keys, road vehicles, cargo and the reply. No
' operation returns a value, so results can come back only through the properties, exceptions or
' side effects. Unlike iCTe, no operation takes an optional emission type, and EnviaLote takes no
' environment argument.
Namespace ValmeNo
''' <summary>
''' This is the manifest counterpart of iCTe. The reply text property and the Sefaz reply
''' properties share iCTe's names and types.
''' </summary>
Public Interface iMDFe

    ''' <summary>
    ''' Limpar and GerarXML match iCTe's signatures exactly, so one implementing method can serve
    ''' both interfaces.
    ''' </summary>
    Sub Limpar()
    Sub GerarXML(ByVal iCodigo As Int32)
    ''' <summary>
    ''' Encerramento and CancelarMDFe take the same types in the same order, so a positional call
    ''' meant for one still compiles against the other.
    ''' </summary>
    Sub Encerramento(ByVal nCertificado As String, ByVal iCodigo As Integer, ByVal nProtocolo As String, ByVal ChaveMDF As String)
    ''' <summary>
    ''' Takes the CNPJ and the state, agency and municipality codes as explicit strings instead of
    ''' an Integer code.
    ''' </summary>
    Sub Encerramento2(ByVal nCertificado As String, ByVal CNPJ As String, ByVal codIBGEEstado As String, ByVal codIBGEOrgao As String, ByVal codIBGEMunicipio As String, ByVal nProtocolo As String, ByVal ChaveMDF As String)
    Sub CancelarMDFe(ByVal nCertificado As String, ByVal iCodigo As Integer, ByVal nProtocolo As String, ByVal ChaveMDF As String)

    ''' <summary>
    ''' Has no save-path parameter, unlike iCTe.Assinar.
    ''' </summary>
    Sub Assinar(ByVal Arquivo As String, ByVal NumeroCertificado As String, ByVal sTag As String, ByVal iCodigoMDFe As Integer)
    Sub ValidarMDFe(ByVal arquivo As String, ByVal SchemaNf As String)
    Sub EnviaLote(ByVal EndArquivoXml As String, ByVal CodigoEstado As String, ByVal nCertificado As String, ByVal ManCodigo As Integer)
    ''' <summary>
    ''' Takes no file path and no receipt number, unlike iCTe.ConsultarLote, so a class implementing
    ''' both needs two methods.
    ''' </summary>
    Sub ConsultarLote(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal filCodigo As Integer, ByVal LoteNumero As Integer, ByVal ManCodigo As Integer)
    ''' <summary>
    ''' The key comes first here, while iCTe.ConsultaCTE takes its key after the certificate.
    ''' </summary>
    Sub ConsultaSituacao(ByVal ChaveMdfe As String, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal ManCodigo As Integer)


    Property Retorno() As String

    'MDFe - identificação 
    Property MDFeCodigo() As Int32
    Property MDFeNumero() As Integer
    Property MDFeSerie() As Int32
    Property MDFeChave() As String
    Property MDFeDigitoVerificadorChave() As Byte
    Property MDFeModelo() As String
    Property MDFeTipoEmitente() As String
    ''' <summary>
    ''' Int32 here too, while ConsultarLote and ConsultaSituacao take Ambiente as a String.
    ''' </summary>
    Property MDFeAmbiente() As Int32
    Property MDFeModal() As String
    Property MDFeDataEmissao() As Date
    ''' <summary>
    ''' Emission and trip start are separate Date properties.
    ''' </summary>
    Property MDFeDataIniViagem() As Date
    Property MDFeTipoEmissao() As String
    Property MDFeProcEmissao() As String
    Property MDFeVersaoProcesso() As String

    Property MDFeUFInicial() As String
    Property MDFeUFFim() As String
    Property MDFeUFCodigoEncerramento() As String
    Property MDFeInfAdFisco() As String
    Property MDFeObservacoes() As String

    Property MDFeCodigoMunicipioCarregamento() As String
    Property MDFeMunicipioCarregamento() As String
    Property MDFeCodigoMunicipioDestino() As String
    Property MDFeMunicipioDestino() As String

    '*********************************** EMITENTE ***********************************
    Property EmitenteCNPJ() As String
    ''' <summary>
    ''' Insurer and policy live on the emitter here, whereas iCTe has its own insurance properties.
    ''' </summary>
    Property EmitenteApolice() As String
    Property EmitenteSeguradora() As String
    Property EmitenteNome() As String
    Property EmitenteFantasia() As String
    Property EmitenteIE() As String
    '********************************************************************************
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
    '********************************************************************************
    'Tag pais
    Property EmitentePais() As String
    Property EmitentePaisIBGE() As String
    '********************************************************************************
    'Tag Telefone
    Property EmitenteFone() As String
    Property EmitenteEmail() As String
    '*******************************************************************************
    'Tag UTC
    Property EmitenteUTC() As String
    Property EmitenteRNTRC() As String
    Property EmitenteCNPJSeguradora() As String
    Property EmitenteCIOT() As String
    ''' <summary>
    ''' A certificate string is held here, yet every signing and sending operation also receives one
    ''' as a parameter.
    ''' </summary>
    Property EmitenteCertificado() As String
    '*******************************************************************************
    Property Ctes(ByVal Index As Int32) As String 'Vetor de String
    '*******************************************************************************
    'Mdf Info Transporte Rodo
    Property RodoVeiculoCodigo(ByVal index As Int32) As Int32
    Property RodoVeiculoPlaca(ByVal index As Int32) As String
    Property RodoVeiculoRenavam(ByVal index As Int32) As String
    Property RodoVeiculoTara(ByVal index As Int32) As Double
    Property RodoVeiculoCapacidadeKG(ByVal index As Int32) As Double
    Property RodoVeiculoCapacidadeM3(ByVal index As Int32) As Double
    Property RodoVeiculoTipoProprietario(ByVal index As Int32) As String
    Property RodoVeiculoTipoVeiculo(ByVal index As Int32) As Int32
    Property RodoVeiculoTipoRodado(ByVal index As Int32) As Int32
    Property RodoVeiculoTipoCarroceria(ByVal index As Int32) As Int32
    Property RodoVeiculoUF(ByVal index As Int32) As String
    Property RodoVeiculoProprietarioRNTRC(ByVal index As Int32) As String
    Property RodoVeiculoProprietarioNome(ByVal index As Int32) As String
    Property RodoVeiculoProprietarioIE(ByVal index As Int32) As String
    Property RodoVeiculoProprietarioUF(ByVal index As Int32) As String
    Property RodoVeiculoProprietarioTipo(ByVal index As Int32) As String
    Property RodoVeiculoProprietarioCNPJ(ByVal index As Int32) As String
    ''' <summary>
    ''' Seal and driver are single values shared across all vehicle indices.
    ''' </summary>
    Property RodoVeiculoNroLacre() As String
    Property RodoVeiculoMotorista() As String
    Property RodoVeiculoMotoristaCPF() As String
    '************************************************************************************
    'Carga
    Property PesoTotal() As Double
    Property ValorCarga() As Double
    'informações de retorno do SEFAZ 
    Property SefazStatus() As String
    Property SefazMotivo() As String
    Property SefazDataHoraRecibo() As String
    Property SefazNumeroRecibo() As String
    Property SefazNumeroProtocolo() As String
End Interface


End Namespace

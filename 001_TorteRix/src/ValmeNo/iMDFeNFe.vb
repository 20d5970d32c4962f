Namespace ValmeNo
''' <summary>
''' Summary description for iMDFeNFe
''' </summary>
Public Interface iMDFeNFe
    ''' <summary>
    ''' Limpar os objetos da classe
    ''' </summary>
    Sub Limpar()
    ''' <summary>
    ''' Gerar o Xml do MDFe
    ''' </summary>
    ''' <param name="iCodigo"></param>
    Sub GerarXML(ByVal iCodigo As Integer)
    Sub CarregaCampos(ByVal CodigoManifesto As Integer)
    Function GeraChave() As String
    Function FormataNumero(ByVal Numero As Double, ByVal QtdeCasas As Integer) As String
    ''' <summary>
    ''' Envia o encerramento do MDFe
    ''' </summary>
    ''' <param name="nCertificado"></param>
    ''' <param name="iCodigo"></param>
    ''' <param name="nProtocolo"></param>
    ''' <param name="ChaveMDF"></param>
    Sub Encerramento(ByVal nCertificado As String, ByVal iCodigo As Integer, ByVal nProtocolo As String, ByVal ChaveMDF As String)
    ''' <summary>
    ''' Envia o cancelamento do MDFe
    ''' </summary>
    ''' <param name="nCertificado"></param>
    ''' <param name="iCodigo">Código da ASN</param>
    ''' <param name="nProtocolo">Código do protocolo de autorização do MDFe</param>
    ''' <param name="ChaveMDF">Chave de acesso do MDFe</param>
    Sub CancelarMDFe(ByVal nCertificado As String, ByVal iCodigo As Integer, ByVal nProtocolo As String, ByVal ChaveMDF As String)
    ''' <summary>
    ''' Assina o arquivo do MDFe completo
    ''' </summary>
    ''' <param name="Arquivo">Arquivo que será assinado</param>
    ''' <param name="NumeroCertificado">Serial number do certificado</param>
    ''' <param name="sTag">Tag do arquivo que será assinada</param>
    ''' <param name="iCodigoMDFe">Código interno no banco de dados do MDFe que será assinado</param>
    Sub Assinar(ByVal Arquivo As String, ByVal NumeroCertificado As String, ByVal sTag As String, ByVal iCodigoMDFe As Integer)
    ''' <summary>
    ''' Valida o MDFe
    ''' </summary>
    ''' <param name="arquivo">Arquivo que será validado</param>
    ''' <param name="SchemaNf">Schema que será utilizado na validação</param>
    Sub ValidarMDFe(ByVal arquivo As String, ByVal SchemaNf As String)
    ''' <summary>
    ''' Enviar o MDFe
    ''' </summary>
    ''' <param name="EndArquivoXml">Lote a ser enviado</param>
    ''' <param name="CodigoEstado">Código do estado</param>
    ''' <param name="nCertificado">Número serial do certificado</param>
    ''' <param name="ManCodigo">Número da MDFe</param>
    Sub EnviaLote(ByVal EndArquivoXml As String, ByVal CodigoEstado As String, ByVal nCertificado As String, ByVal ManCodigo As Integer)
    ''' <summary>
    ''' Consulta o retorno do lote
    ''' </summary>
    ''' <param name="CodigoEstado">Código do estado</param>
    ''' <param name="Ambiente">Código do Ambiente em que foi feita a solicitação </param>
    ''' <param name="nCertificado">Certificado e uso para fazer a solicitação</param>
    ''' <param name="filCodigo">Codigo da filial para a leitura do certificado caso seja mais de um</param>
    ''' <param name="LoteNumero">Numero do lote que foi enviado</param>
    ''' <param name="ManCodigo">Código do MDFe</param>
    Sub ConsultarLote(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal filCodigo As Integer, ByVal LoteNumero As Integer, ByVal ManCodigo As Integer)
    ''' <summary>
    ''' Consulta situação do MDFe
    ''' </summary>
    ''' <param name="ChaveMdfe">Chave do MDFe</param>
    ''' <param name="CodigoEstado">Código do estado</param>
    ''' <param name="Ambiente">Código da ambiente</param>
    ''' <param name="nCertificado">Número serial do certificado</param>
    ''' <param name="ManCodigo">Número do MDFe</param>
    Sub ConsultaSituacao(ByVal ChaveMdfe As String, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal ManCodigo As Integer)

    #Region "Propriedades"
    ''' <summary>
    ''' All methods are Subs with no ByRef parameters, so results reach callers only through
    ''' properties such as this one and the Sefaz group.
    ''' </summary>
    Property Retorno() As String
    ''' <summary>
    ''' Pega e altera o código do MDFe
    ''' </summary>
    Property MDFeCodigo() As Integer
    ''' <summary>
    ''' Pega e altera o Número do MDFe
    ''' </summary>
    Property MDFeNumero() As Integer

    ''' <summary>
    ''' Pega e altera a Série do MDFe
    ''' </summary>
    Property MDFeSerie() As Integer

    ''' <summary>
    ''' Access key of the manifest, the kind of key Encerramento and CancelarMDFe receive as
    ''' ChaveMDF.
    ''' </summary>
    Property MDFeChave() As String

    ''' <summary>
    ''' Held as a Byte apart from the String key, so any text use needs a conversion.
    ''' </summary>
    Property MDFeDigitoVerificadorChave() As Byte

    Property MDFeModelo() As String

    Property MDFeTipoEmitente() As String

    ''' <summary>
    ''' Integer here, while ConsultarLote and ConsultaSituacao take Ambiente as a String, so the
    ''' value must be converted when passed.
    ''' </summary>
    Property MDFeAmbiente() As Integer

    Property MDFeModal() As String

    ''' <summary>
    ''' Pega e altera a Data de Emissão do MDFe
    ''' </summary>
    Property MDFeDataEmissao() As DateTime

    ''' <summary>
    ''' Pega e altera o Tipo de Emissão do MDFe
    ''' </summary>
    Property MDFeTipoEmissao() As String

    Property MDFeProcEmissao() As String

    Property MDFeVersaoProcesso() As String

    ''' <summary>
    ''' Pega e altera a UF Inicial do MDFe
    ''' </summary>
    Property MDFeUFInicial() As String

    ''' <summary>
    ''' Pega e altera a UF Final do MDFe
    ''' </summary>
    Property MDFeUFFim() As String

    ''' <summary>
    ''' State code where the manifest is closed, kept separate from MDFeUFFim.
    ''' </summary>
    Property MDFeUFCodigoEncerramento() As String

    ''' <summary>
    ''' Pega e altera o Codigo Municipio de Carregamento
    ''' </summary>
    Property MDFeCodigoMunicipioCarregamento() As String

    ''' <summary>
    ''' Pega e altera o Nome do Municipio de Carregamento
    ''' </summary>
    Property MDFeMunicipioCarregamento() As String

    ''' <summary>
    ''' Code paired with MDFeMunicipioDestino, as MDFeCodigoMunicipioCarregamento pairs with
    ''' MDFeMunicipioCarregamento.
    ''' </summary>
    Property MDFeCodigoMunicipioDestino() As String

    ''' <summary>
    ''' Pega e altera as Informações Adicionais do fisco
    ''' </summary>
    Property MDFeInfAdFisco() As String

    ''' <summary>
    ''' Pega e altera o Municipio de Descarga
    ''' </summary>
    Property MDFeMunicipioDestino() As String

    ''' <summary>
    ''' Pega e altera o CNPJ da Empresa
    ''' </summary>
    Property EmitenteCNPJ() As String

    ''' <summary>
    ''' Pega e altera o nome do emitente
    ''' </summary>
    Property EmitenteNome() As String

    ''' <summary>
    ''' Pega e altera o Nome Fantasia do emitente
    ''' </summary>
    Property EmitenteFantasia() As String

    ''' <summary>
    ''' Pega e altera a IE
    ''' </summary>
    Property EmitenteIE() As String

    ''' <summary>
    ''' Pega e altera o endereço do Emitente
    ''' </summary>
    Property EmitenteEndereco() As String

    ''' <summary>
    ''' Pega e altera o número do Endereço do Emitente
    ''' </summary>
    Property EmitenteNumero() As String

    ''' <summary>
    ''' Pega e altera o complemento do Emitente
    ''' </summary>
    Property EmitenteComplemento() As String

    ''' <summary>
    ''' Pega e altera o bairro do Emitente
    ''' </summary>
    Property EmitenteBairro() As String

    ''' <summary>
    ''' Pega e altera o CEP do Emitente
    ''' </summary>
    Property EmitenteCEP() As String

    ''' <summary>
    ''' Pega e altera a Cidade do Emitente
    ''' </summary>
    Property EmitenteCidade() As String

    ''' <summary>
    ''' Pega e altera o Código IBGE da Cidade do Emitente
    ''' </summary>
    Property EmitenteCidadeIBGE() As String

    ''' <summary>
    ''' Pega e altera a UF do Emitente
    ''' </summary>
    Property EmitenteUF() As String

    ''' <summary>
    ''' Pega e altera o Código IBGE da UF do Emitente
    ''' </summary>
    Property EmitenteUFIBGE() As String

    ''' <summary>
    ''' Pega e altera o país do Emitente
    ''' </summary>
    Property EmitentePais() As String

    ''' <summary>
    ''' Pega e altera o Código IBGE do Pais do Emitente
    ''' </summary>
    Property EmitentePaisIBGE() As String
    Property EmitenteFone() As String
    Property EmitenteEmail() As String
    ''' <summary>
    ''' Emitter's own RNTRC; each vehicle owner has a separate one in RodoVeiculoProprietarioRNTRC.
    ''' </summary>
    Property EmitenteRNTRC() As String
    Property EmitenteCIOT() As String
    Property EmitenteCertificado() As String

    'Dados de Roteiro de Cte
    Property Ctes(ByVal Index As Integer) As String

    'Dados do Veiculo ou Veiculo do rodoviario
    Property RodoVeiculoCodigo(ByVal index As Integer) As Integer
    ''' <summary>
    ''' Indexed like RodoVeiculoCodigo; one index value selects one vehicle across all RodoVeiculo
    ''' properties.
    ''' </summary>
    Property RodoVeiculoPlaca(ByVal index As Integer) As String
    Property RodoVeiculoRenavam(ByVal index As Integer) As String
    Property RodoVeiculoTara(ByVal index As Integer) As Double
    ''' <summary>
    ''' Capacity is split into kilograms and cubic metres, each a separate Double per vehicle.
    ''' </summary>
    Property RodoVeiculoCapacidadeKG(ByVal index As Integer) As Double
    Property RodoVeiculoCapacidadeM3(ByVal index As Integer) As Double
    Property RodoVeiculoTipoProprietario(ByVal index As Integer) As String
    ''' <summary>
    ''' Vehicle, wheel and body types are Integer codes, while owner type and UF stay String.
    ''' </summary>
    Property RodoVeiculoTipoVeiculo(ByVal index As Integer) As Integer
    Property RodoVeiculoTipoRodado(ByVal index As Integer) As Integer
    Property RodoVeiculoTipoCarroceria(ByVal index As Integer) As Integer
    Property RodoVeiculoUF(ByVal index As Integer) As String

    'Proprietário do veículo
    Property RodoVeiculoProprietarioRNTRC(ByVal index As Integer) As String
    ''' <summary>
    ''' Owner data is indexed like the vehicle it belongs to.
    ''' </summary>
    Property RodoVeiculoProprietarioNome(ByVal index As Integer) As String
    Property RodoVeiculoProprietarioIE(ByVal index As Integer) As String
    Property RodoVeiculoProprietarioUF(ByVal index As Integer) As String
    Property RodoVeiculoProprietarioTipo(ByVal index As Integer) As String 'Física ou jurídica
    Property RodoVeiculoProprietarioCNPJ(ByVal index As Integer) As String

    ''' <summary>
    ''' Not indexed, so there is one seal number and one driver per manifest however many vehicles
    ''' are set.
    ''' </summary>
    Property RodoVeiculoNroLacre() As String
    Property RodoVeiculoMotorista() As String
    Property RodoVeiculoMotoristaCPF() As String

    ''' <summary>
    ''' A single total for the whole manifest, not per vehicle or per Ctes entry.
    ''' </summary>
    Property PesoTotal() As Double

    Property ValorCarga() As Double

    'Dados do sistema da sefaz
    Property SefazStatus() As String
    Property SefazMotivo() As String
    ''' <summary>
    ''' Kept as a String, unlike MDFeDataEmissao, which is a DateTime.
    ''' </summary>
    Property SefazDataHoraRecibo() As String
    Property SefazNumeroRecibo() As String
    ''' <summary>
    ''' CancelarMDFe and Encerramento take an authorization protocol as nProtocolo.
    ''' </summary>
    Property SefazNumeroProtocolo() As String

    #End Region
End Interface
End Namespace

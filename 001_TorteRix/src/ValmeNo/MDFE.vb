' Loads one road manifest (MDF-e) into shared fields, writes it as fiscal XML and events,
' exchanges them with the SEFAZ web services, and records the results in the cManifesto table.
' CarregaCampos clears the fields through Limpar and refills them from SQL joins on the manifest,
' branch, vehicles, driver, linked CT-es and route. GerarXML calls CarregaCampos, builds the
' access key with GeraChave, writes the MDFe file and stores its text on the manifest row.
' Assinar, ValidarMDFe, EnviaLote and ConsultarLote cover signing, schema checking, sending and
' receipt polling; ConsultarLote relies on the NRecibo that EnviaLote saved. Encerramento,
' Encerramento2 and CancelarMDFe write, sign, validate and send events, and ConsultaSituacao
' queries a key's current state. The Subs report their outcome through Retorno, MsgErro and the
' Sefaz properties, not through return values.
Imports System.Xml
Imports System.Xml.Schema
Imports System.Security.Cryptography.X509Certificates
Namespace ValmeNo
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class MDFE
    Inherits Variaveis
    Implements Global.TorteRix.ValmeNo.iMDFe

    ''' <summary>
    ''' Every field in this list except _versao is Shared, so all MDFE instances read and write one
    ''' common set of values. Limpar or CarregaCampos on any instance replaces what another instance
    ''' loaded, and concurrent use for different manifests works on the same storage.
    ''' </summary>
    Private Shared mvarMDFeCodigo As Integer
    Private _versao As String
    ''' <summary>
    ''' Carries the text result of the last operation: the key after GerarXML, the validation text
    ''' after ValidarMDFe, a status or SEFAZ reason after the event methods. Encerramento,
    ''' Encerramento2 and CancelarMDFe compare it with a literal string, so its exact wording
    ''' matters.
    ''' </summary>
    Private Shared mvarRetorno As String
    Private Shared mvarMDFeNumero As Integer
    Private Shared mvarMDFeSerie As Integer
    Private Shared mvarMDFeChave As String
    ''' <summary>
    ''' GeraChave sets this from funcoesNfe.modulo11 over the key digits built so far, and GerarXML
    ''' writes it as cDV. GeraChave therefore has to run before the ide block is written, or cDV
    ''' carries the digit of an earlier key.
    ''' </summary>
    Private Shared mvarMDFeDigitoVerificadorChave As Byte
    Private Shared mvarMDFeModelo As String
    Private Shared mvarMDFeTipoEmitente As String
    ''' <summary>
    ''' Limpar leaves this at 0 and CarregaCampos sets it to 1 when the manifest row exists. It is
    ''' written as tpAmb in the MDFe and in the Encerramento and CancelarMDFe events.
    ''' </summary>
    Private Shared mvarMDFeAmbiente As Integer
    Private Shared mvarMDFeModal As String
    ''' <summary>
    ''' Its year and month become characters 3 to 6 of the key in GeraChave. The dhEmi element of
    ''' the XML is taken from the clock instead, not from this field.
    ''' </summary>
    Private Shared mvarMDFeDataEmissao As Date
    Private Shared mvarMDFeDataIniViagem As Date
    Private Shared mvarMDFeTipoEmissao As String
    Private Shared mvarMDFeProcEmissao As String
    Private Shared mvarMDFeVersaoProcesso As String
    ''' <summary>
    ''' Filled from the origin city's state only when that state is not null; otherwise it keeps the
    ''' empty string from Limpar and UFIni is written empty.
    ''' </summary>
    Private Shared mvarMDFeUFInicial As String
    Private Shared mvarMDFeUFFim As String
    ''' <summary>
    ''' Holds the destination state's IBGE code (EstIBGEFIM). Encerramento writes it as cUF of the
    ''' closing event.
    ''' </summary>
    Private Shared mvarMDFeUFCodigoEncerramento As String
    ''' <summary>
    ''' The municipality code and name pairs are set together only when the IBGE code is above 0, so
    ''' either both hold data or both stay empty.
    ''' </summary>
    Private Shared mvarMDFeCodigoMunicipioCarregamento As String
    Private Shared mvarMDFeMunicipioCarregamento As String
    Private Shared mvarMDFeCodigoMunicipioDestino As String
    Private Shared mvarMDFeMunicipioDestino As String
    ''' <summary>
    ''' Filled with "" &amp; manObservacoes, so a null column becomes an empty string; GerarXML
    ''' writes it as infAdFisco.
    ''' </summary>
    Private Shared mvarMDFeInfAdFisco As String
    Private Shared mvarMDFeObservacoes As String
    Private Shared mvarEmitenteCNPJ As String
    Private Shared mvarEmitenteApolice As String
    Private Shared mvarEmitenteSeguradora As String
    Private Shared mvarEmitenteNome As String
    Private Shared mvarEmitenteFantasia As String
    Private Shared mvarEmitenteIE As String
    Private Shared mvarEmitenteEndereco As String
    Private Shared mvarEmitenteNumero As String
    Private Shared mvarEmitenteComplemento As String
    Private Shared mvarEmitenteBairro As String
    Private Shared mvarEmitenteCEP As String
    Private Shared mvarEmitenteCidade As String
    Private Shared mvarEmitenteCidadeIBGE As String
    Private Shared mvarEmitenteUF As String
    Private Shared mvarEmitenteUFIBGE As String
    Private Shared mvarEmitentePais As String
    Private Shared mvarEmitentePaisIBGE As String
    Private Shared mvarEmitenteFone As String
    Private Shared mvarEmitenteEmail As String
    Private Shared mvarEmitenteRNTRC As String
    Private Shared mvarEmitenteCNPJSeguradora As String
    Private Shared mvarEmitenteCIOT As String
    Private Shared mvarEmitenteCertificado As String
    Private Shared mvarEmitenteUTC As String
    Private Shared mvarRodoVeiculoNroLacre As String
    Private Shared mvarRodoVeiculoMotorista As String
    Private Shared mvarRodoVeiculoMotoristaCPF As String
    ''' <summary>
    ''' Both totals come from one SUM query over the linked CT-es and are written in the tot block:
    ''' ValorCarga with two decimals as vCarga, PesoTotal with four as qCarga.
    ''' </summary>
    Private Shared mvarPesoTotal As Double
    Private Shared mvarValorCarga As Double
    ''' <summary>
    ''' The Sefaz fields are filled by walking the web service responses. ConsultarLote and
    ''' ConsultaSituacao clear them first; the event methods and EnviaLote do not, so a response
    ''' that lacks an element leaves the value from an earlier call.
    ''' </summary>
    Private Shared mvarSefazMotivo As String
    Private Shared mvarSefazDataHoraRecibo As String
    Private Shared mvarSefazNumeroProtocolo As String
    Private Shared mvarSefazNumeroRecibo As String
    Private Shared mvarSefazStatus As String
    ''' <summary>
    ''' Eleven slots, 0 to 10. CarregaCampos fills one slot per cRotaUF row starting at 0, so a
    ''' route with more than 11 states throws IndexOutOfRangeException, while Limpar and GerarXML
    ''' only touch slots 0 to 9.
    ''' </summary>
    Private Shared mvarMDFeUFPercurso(10) As String
    ''' <summary>
    ''' 2001 slots, 0 to 2000, filled from slot 0 with the manifest's CT-e keys. GerarXML does not
    ''' read this array; it queries the keys again.
    ''' </summary>
    Private Shared mvarCtes(2000) As String
    ''' <summary>
    ''' The vehicle arrays have four slots, 0 to 3. The loaders use slot 1 for the tractor
    ''' (veiCodigo), slot 2 for veiCodigoCarreta and slot 3 for veiCodigoCarreta2; slot 0 is never
    ''' filled.
    ''' </summary>
    Private Shared mvarRodoVeiculoCodigo(3) As Integer
    Private Shared mvarRodoVeiculoPlaca(3) As String
    Private Shared mvarRodoVeiculoRenavam(3) As String
    Private Shared mvarRodoVeiculoTara(3) As Double
    Private Shared mvarRodoVeiculoCapacidadeKG(3) As Double
    Private Shared mvarRodoVeiculoCapacidadeM3(3) As Double
    Private Shared mvarRodoVeiculoTipoProprietario(3) As String
    Private Shared mvarRodoVeiculoTipoVeiculo(3) As Integer
    Private Shared mvarRodoVeiculoTipoRodado(3) As Integer
    Private Shared mvarRodoVeiculoTipoCarroceria(3) As Integer
    Private Shared mvarRodoVeiculoUF(3) As String
    Private Shared mvarRodoVeiculoProprietarioRNTRC(3) As String
    Private Shared mvarRodoVeiculoProprietarioNome(3) As String
    Private Shared mvarRodoVeiculoProprietarioIE(3) As String
    Private Shared mvarRodoVeiculoProprietarioUF(3) As String
    ''' <summary>
    ''' CarregaCampos sets this to "2" only for a vehicle whose veiTipo is 0, and GerarXML writes it
    ''' as tpProp inside prop.
    ''' </summary>
    Private Shared mvarRodoVeiculoProprietarioTipo(3) As String
    ''' <summary>
    ''' Holds either a CNPJ or a CPF; GerarXML chooses the element by length, so more than 11
    ''' characters gives CNPJ and 11 or fewer gives CPF.
    ''' </summary>
    Private Shared mvarRodoVeiculoProprietarioCNPJ(3) As String


    Public Property Retorno() As String Implements iMDFe.Retorno
        Get
            Retorno = mvarRetorno
        End Get

        Set(ByVal value As String)
            mvarRetorno = Value
        End Set

    End Property

    ''' <summary>
    ''' Limpar does not reset this, and CarregaCampos sets it only when the manifest row is found,
    ''' so after a failed load it still holds the previous manifest's code.
    ''' </summary>
    Public Property MDFeCodigo() As Integer Implements iMDFe.MDFeCodigo
        Get
            MDFeCodigo = mvarMDFeCodigo
        End Get

        Set(ByVal value As Integer)
            mvarMDFeCodigo = value
        End Set

    End Property


    ''' <summary>
    ''' CarregaCampos sets "3.00", and GerarXML writes it as verProc.
    ''' </summary>
    Public Property MDFeVersaoProcesso() As String Implements iMDFe.MDFeVersaoProcesso
        Get
            MDFeVersaoProcesso = mvarMDFeVersaoProcesso
        End Get
        Set(ByVal value As String)
            mvarMDFeVersaoProcesso = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other indexed properties this one has no Implements clause, so it is reachable
    ''' through the class but not through iMDFe. An index outside 0 to 10 throws.
    ''' </summary>
    Public Property MDFeUFPercurso(ByVal index As Integer) As String
        Get
            MDFeUFPercurso = mvarMDFeUFPercurso(index)
        End Get
        Set(ByVal Value As String)
            mvarMDFeUFPercurso(index) = Value
        End Set
    End Property

    Public Property MDFeUFInicial() As String Implements iMDFe.MDFeUFInicial
        Get
            MDFeUFInicial = mvarMDFeUFInicial
        End Get
        Set(ByVal value As String)
            mvarMDFeUFInicial = value
        End Set
    End Property

    ''' <summary>
    ''' Read by Encerramento as the cUF of the closing event, after CarregaCampos has set it from
    ''' the destination city's state.
    ''' </summary>
    Public Property MDFeUFCodigoEncerramento() As String Implements iMDFe.MDFeUFCodigoEncerramento
        Get
            MDFeUFCodigoEncerramento = mvarMDFeUFCodigoEncerramento
        End Get
        Set(ByVal value As String)
            mvarMDFeUFCodigoEncerramento = value
        End Set
    End Property

    Public Property MDFeUFFim() As String Implements iMDFe.MDFeUFFim
        Get
            MDFeUFFim = mvarMDFeUFFim
        End Get
        Set(ByVal value As String)
            mvarMDFeUFFim = value
        End Set
    End Property

    Public Property MDFeTipoEmitente() As String Implements iMDFe.MDFeTipoEmitente
        Get
            MDFeTipoEmitente = mvarMDFeTipoEmitente
        End Get
        Set(ByVal value As String)
            mvarMDFeTipoEmitente = value
        End Set

    End Property

    ''' <summary>
    ''' CarregaCampos sets "1"; GerarXML writes it unchanged as tpEmis.
    ''' </summary>
    Public Property MDFeTipoEmissao() As String Implements iMDFe.MDFeTipoEmissao
        Get
            MDFeTipoEmissao = mvarMDFeTipoEmissao
        End Get
        Set(ByVal value As String)
            mvarMDFeTipoEmissao = value
        End Set

    End Property

    ''' <summary>
    ''' Limpar sets 1, but CarregaCampos overwrites it with 0 when the manifest exists. GeraChave
    ''' pads it to three digits, so 0 becomes "000", while the serie element is written without
    ''' padding.
    ''' </summary>
    Public Property MDFeSerie() As Integer Implements iMDFe.MDFeSerie
        Get
            MDFeSerie = mvarMDFeSerie
        End Get
        Set(ByVal value As Integer)
            mvarMDFeSerie = value
        End Set

    End Property

    ''' <summary>
    ''' Used in three places: nMDF unpadded, cMDF padded to eight digits, and the key, which takes
    ''' it once with nine digits and once with eight. For 1234 that gives "1234", "00001234" and
    ''' "000001234" followed later by "00001234".
    ''' </summary>
    Public Property MDFeNumero() As Integer Implements iMDFe.MDFeNumero
        Get
            MDFeNumero = mvarMDFeNumero
        End Get
        Set(ByVal value As Integer)
            mvarMDFeNumero = value
        End Set

    End Property

    Public Property MDFeMunicipioCarregamento() As String Implements iMDFe.MDFeMunicipioCarregamento
        Get
            MDFeMunicipioCarregamento = mvarMDFeMunicipioCarregamento
        End Get
        Set(ByVal value As String)
            mvarMDFeMunicipioCarregamento = value
        End Set

    End Property

    Public Property MDFeMunicipioDestino() As String Implements iMDFe.MDFeMunicipioDestino
        Get
            MDFeMunicipioDestino = mvarMDFeMunicipioDestino
        End Get
        Set(ByVal value As String)
            mvarMDFeMunicipioDestino = value
        End Set

    End Property

    ''' <summary>
    ''' CarregaCampos sets "58" and GerarXML writes it as mod; GeraChave appends its own literal
    ''' "58" and does not read this property.
    ''' </summary>
    Public Property MDFeModelo() As String Implements iMDFe.MDFeModelo
        Get
            MDFeModelo = mvarMDFeModelo
        End Get
        Set(ByVal value As String)
            mvarMDFeModelo = value
        End Set

    End Property

    Public Property MDFeModal() As String Implements iMDFe.MDFeModal
        Get
            MDFeModal = mvarMDFeModal
        End Get
        Set(ByVal value As String)
            mvarMDFeModal = value
        End Set

    End Property

    Public Property MDFeDigitoVerificadorChave() As Byte Implements iMDFe.MDFeDigitoVerificadorChave
        Get
            MDFeDigitoVerificadorChave = mvarMDFeDigitoVerificadorChave
        End Get
        Set(ByVal value As Byte)
            mvarMDFeDigitoVerificadorChave = value
        End Set

    End Property

    ''' <summary>
    ''' Limpar sets the current time, so when no manifest row is found the key still gets the
    ''' current year and month.
    ''' </summary>
    Public Property MDFeDataEmissao() As Date Implements iMDFe.MDFeDataEmissao
        Get
            MDFeDataEmissao = mvarMDFeDataEmissao
        End Get
        Set(ByVal value As Date)
            mvarMDFeDataEmissao = value
        End Set
    End Property

    ''' <summary>
    ''' Not reset by Limpar. CarregaCampos assigns manDataSaida directly, so a null departure date
    ''' throws InvalidCastException.
    ''' </summary>
    Public Property MDFeDataIniViagem() As Date Implements iMDFe.MDFeDataIniViagem
        Get
            MDFeDataIniViagem = mvarMDFeDataIniViagem
        End Get
        Set(ByVal value As Date)
            mvarMDFeDataIniViagem = value
        End Set
    End Property

    Public Property MDFeProcEmissao() As String Implements iMDFe.MDFeProcEmissao
        Get
            MDFeProcEmissao = mvarMDFeProcEmissao
        End Get
        Set(ByVal value As String)
            mvarMDFeProcEmissao = value
        End Set

    End Property

    ''' <summary>
    ''' Stored as text although the column is numeric; the implicit conversion writes the code
    ''' digits, and "0" is never stored because only codes above 0 are copied.
    ''' </summary>
    Property MDFeCodigoMunicipioCarregamento() As String Implements iMDFe.MDFeCodigoMunicipioCarregamento
        Get
            MDFeCodigoMunicipioCarregamento = mvarMDFeCodigoMunicipioCarregamento
        End Get
        Set(ByVal Value As String)
            mvarMDFeCodigoMunicipioCarregamento = Value
        End Set
    End Property

    Property MDFeCodigoMunicipioDestino() As String Implements iMDFe.MDFeCodigoMunicipioDestino
        Get
            MDFeCodigoMunicipioDestino = mvarMDFeCodigoMunicipioDestino
        End Get
        Set(ByVal Value As String)
            mvarMDFeCodigoMunicipioDestino = Value
        End Set
    End Property

    Public Property MDFeInfAdFisco() As String Implements iMDFe.MDFeInfAdFisco
        Get
            MDFeInfAdFisco = mvarMDFeInfAdFisco
        End Get
        Set(ByVal value As String)
            mvarMDFeInfAdFisco = value
        End Set

    End Property

    Public Property MDFeObservacoes() As String Implements iMDFe.MDFeObservacoes
        Get
            MDFeObservacoes = mvarMDFeObservacoes
        End Get
        Set(ByVal value As String)
            mvarMDFeObservacoes = value
        End Set
    End Property

    ''' <summary>
    ''' Set by GerarXML right after GeraChave. It goes into the QR code text and becomes Retorno
    ''' when generation succeeds.
    ''' </summary>
    Public Property MDFeChave() As String Implements iMDFe.MDFeChave
        Get
            MDFeChave = mvarMDFeChave
        End Get
        Set(ByVal value As String)
            mvarMDFeChave = value
        End Set

    End Property

    Public Property MDFeAmbiente() As Integer Implements iMDFe.MDFeAmbiente
        Get
            MDFeAmbiente = mvarMDFeAmbiente
        End Get
        Set(ByVal value As Integer)
            mvarMDFeAmbiente = value
        End Set
    End Property

    Public Property EmitenteUTC() As String Implements iMDFe.EmitenteUTC
        Get
            EmitenteUTC = mvarEmitenteUTC
        End Get

        Set(ByVal value As String)
            mvarEmitenteUTC = value
        End Set
    End Property

    ''' <summary>
    ''' Written as nApol in the seg block.
    ''' </summary>
    Public Property EmitenteApolice() As String Implements iMDFe.EmitenteApolice
        Get
            EmitenteApolice = mvarEmitenteApolice
        End Get

        Set(ByVal value As String)
            mvarEmitenteApolice = value
        End Set
    End Property

    Public Property EmitenteSeguradora() As String Implements iMDFe.EmitenteSeguradora
        Get
            EmitenteSeguradora = mvarEmitenteSeguradora
        End Get

        Set(ByVal value As String)
            mvarEmitenteSeguradora = value
        End Set
    End Property

    ''' <summary>
    ''' Appears in the key, emit, infResp, infCIOT and as CNPJ of the Encerramento and CancelarMDFe
    ''' events. GeraChave assumes the stored text is digits only.
    ''' </summary>
    Public Property EmitenteCNPJ() As String Implements iMDFe.EmitenteCNPJ
        Get
            EmitenteCNPJ = mvarEmitenteCNPJ
        End Get

        Set(ByVal value As String)
            mvarEmitenteCNPJ = value
        End Set

    End Property

    Public Property EmitenteNome() As String Implements iMDFe.EmitenteNome
        Get
            EmitenteNome = mvarEmitenteNome
        End Get

        Set(ByVal value As String)
            mvarEmitenteNome = value
        End Set

    End Property

    Public Property EmitenteFantasia() As String Implements iMDFe.EmitenteFantasia
        Get
            EmitenteFantasia = mvarEmitenteFantasia
        End Get

        Set(ByVal value As String)
            mvarEmitenteFantasia = value
        End Set
    End Property

    ''' <summary>
    ''' CarregaCampos stores filIE after funcoesNfe.removeFormatacao, so IE in the XML carries the
    ''' cleaned value.
    ''' </summary>
    Public Property EmitenteIE() As String Implements iMDFe.EmitenteIE
        Get
            EmitenteIE = mvarEmitenteIE
        End Get

        Set(ByVal value As String)
            mvarEmitenteIE = value
        End Set

    End Property

    Public Property EmitenteEndereco() As String Implements iMDFe.EmitenteEndereco
        Get
            EmitenteEndereco = mvarEmitenteEndereco
        End Get

        Set(ByVal value As String)
            mvarEmitenteEndereco = value
        End Set

    End Property

    Public Property EmitenteNumero() As String Implements iMDFe.EmitenteNumero
        Get
            EmitenteNumero = mvarEmitenteNumero
        End Get

        Set(ByVal value As String)
            mvarEmitenteNumero = value
        End Set

    End Property

    ''' <summary>
    ''' CarregaCampos always sets "", and GerarXML writes xCpl only for a non-empty value, so the
    ''' element is left out.
    ''' </summary>
    Public Property EmitenteComplemento() As String Implements iMDFe.EmitenteComplemento
        Get
            EmitenteComplemento = mvarEmitenteComplemento
        End Get

        Set(ByVal value As String)
            mvarEmitenteComplemento = value
        End Set

    End Property

    Public Property EmitenteBairro() As String Implements iMDFe.EmitenteBairro
        Get
            EmitenteBairro = mvarEmitenteBairro
        End Get

        Set(ByVal value As String)
            mvarEmitenteBairro = value
        End Set

    End Property

    Public Property EmitenteCEP() As String Implements iMDFe.EmitenteCEP
        Get
            EmitenteCEP = mvarEmitenteCEP
        End Get

        Set(ByVal value As String)
            mvarEmitenteCEP = value
        End Set

    End Property

    Public Property EmitenteCidade() As String Implements iMDFe.EmitenteCidade
        Get
            EmitenteCidade = mvarEmitenteCidade
        End Get

        Set(ByVal value As String)
            mvarEmitenteCidade = value
        End Set

    End Property

    ''' <summary>
    ''' Written as cMun in enderEmit; xMun uses EmitenteCidade from the same city join.
    ''' </summary>
    Public Property EmitenteCidadeIBGE() As String Implements iMDFe.EmitenteCidadeIBGE
        Get
            EmitenteCidadeIBGE = mvarEmitenteCidadeIBGE
        End Get

        Set(ByVal value As String)
            mvarEmitenteCidadeIBGE = value
        End Set

    End Property

    Public Property EmitenteUF() As String Implements iMDFe.EmitenteUF
        Get
            EmitenteUF = mvarEmitenteUF
        End Get

        Set(ByVal value As String)
            mvarEmitenteUF = value
        End Set

    End Property

    ''' <summary>
    ''' Gives the first characters of the key, cUF in ide, cOrgao in the Encerramento and
    ''' CancelarMDFe events, and the cUF of their SOAP header.
    ''' </summary>
    Public Property EmitenteUFIBGE() As String Implements iMDFe.EmitenteUFIBGE
        Get
            EmitenteUFIBGE = mvarEmitenteUFIBGE
        End Get

        Set(ByVal value As String)
            mvarEmitenteUFIBGE = value
        End Set

    End Property

    Public Property EmitentePais() As String Implements iMDFe.EmitentePais
        Get
            EmitentePais = mvarEmitentePais
        End Get

        Set(ByVal value As String)
            mvarEmitentePais = value
        End Set

    End Property

    Public Property EmitentePaisIBGE() As String Implements iMDFe.EmitentePaisIBGE
        Get
            EmitentePaisIBGE = mvarEmitentePaisIBGE
        End Get

        Set(ByVal value As String)
            mvarEmitentePaisIBGE = value
        End Set

    End Property

    Public Property EmitenteFone() As String Implements iMDFe.EmitenteFone
        Get
            EmitenteFone = mvarEmitenteFone
        End Get

        Set(ByVal value As String)
            mvarEmitenteFone = value
        End Set

    End Property

    Public Property EmitenteEmail() As String Implements iMDFe.EmitenteEmail
        Get
            EmitenteEmail = mvarEmitenteEmail
        End Get

        Set(ByVal value As String)
            mvarEmitenteEmail = value
        End Set

    End Property

    ''' <summary>
    ''' Copied from the RNTRC column and written inside infANTT.
    ''' </summary>
    Public Property EmitenteRNTRC() As String Implements iMDFe.EmitenteRNTRC
        Get
            EmitenteRNTRC = mvarEmitenteRNTRC
        End Get

        Set(ByVal value As String)
            mvarEmitenteRNTRC = value
        End Set

    End Property

    ''' <summary>
    ''' Written as CNPJ inside infSeg, next to the insurer name from EmitenteSeguradora.
    ''' </summary>
    Public Property EmitenteCNPJSeguradora() As String Implements iMDFe.EmitenteCNPJSeguradora
        Get
            EmitenteCNPJSeguradora = mvarEmitenteCNPJSeguradora
        End Get

        Set(ByVal value As String)
            mvarEmitenteCNPJSeguradora = value
        End Set

    End Property

    ''' <summary>
    ''' CarregaCampos always sets this to "", and GerarXML writes the infCIOT block only when the
    ''' backing field is not empty.
    ''' </summary>
    Public Property EmitenteCIOT() As String Implements iMDFe.EmitenteCIOT
        Get
            EmitenteCIOT = mvarEmitenteCIOT
        End Get

        Set(ByVal value As String)
            mvarEmitenteCIOT = value
        End Set

    End Property

    Public Property EmitenteCertificado() As String Implements iMDFe.EmitenteCertificado
        Get
            EmitenteCertificado = mvarEmitenteCertificado
        End Get

        Set(ByVal value As String)
            mvarEmitenteCertificado = value
        End Set
    End Property

    ''' <summary>
    ''' Index range is 0 to 2000; any other index throws.
    ''' </summary>
    Public Property Ctes(ByVal index As Integer) As String Implements iMDFe.Ctes
        Get
            Ctes = mvarCtes(index)
        End Get
        Set(ByVal Value As String)
            mvarCtes(index) = Value
        End Set
    End Property


    ''' <summary>
    ''' Each vehicle property indexes the shared arrays with the same slot numbers, 1 to 3 in
    ''' practice; an index outside 0 to 3 throws.
    ''' </summary>
    Public Property RodoVeiculoCodigo(ByVal index As Integer) As Integer Implements iMDFe.RodoVeiculoCodigo
        Get
            RodoVeiculoCodigo = mvarRodoVeiculoCodigo(index)
        End Get
        Set(ByVal Value As Integer)
            mvarRodoVeiculoCodigo(index) = Value
        End Set
    End Property

    Public Property RodoVeiculoPlaca(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoPlaca
        Get
            RodoVeiculoPlaca = mvarRodoVeiculoPlaca(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoPlaca(index) = value
        End Set
    End Property

    Public Property RodoVeiculoRenavam(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoRenavam
        Get
            RodoVeiculoRenavam = mvarRodoVeiculoRenavam(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoRenavam(index) = value
        End Set
    End Property


    Public Property RodoVeiculoTara(ByVal index As Integer) As Double Implements iMDFe.RodoVeiculoTara
        Get
            RodoVeiculoTara = mvarRodoVeiculoTara(index)
        End Get

        Set(ByVal value As Double)
            mvarRodoVeiculoTara(index) = value
        End Set
    End Property

    Public Property RodoVeiculoCapacidadeKG(ByVal index As Integer) As Double Implements iMDFe.RodoVeiculoCapacidadeKG
        Get
            RodoVeiculoCapacidadeKG = mvarRodoVeiculoCapacidadeKG(index)
        End Get

        Set(ByVal value As Double)
            mvarRodoVeiculoCapacidadeKG(index) = value
        End Set
    End Property

    Public Property RodoVeiculoCapacidadeM3(ByVal index As Integer) As Double Implements iMDFe.RodoVeiculoCapacidadeM3
        Get
            RodoVeiculoCapacidadeM3 = mvarRodoVeiculoCapacidadeM3(index)
        End Get

        Set(ByVal value As Double)
            mvarRodoVeiculoCapacidadeM3(index) = value
        End Set
    End Property

    Public Property RodoVeiculoTipoProprietario(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoTipoProprietario
        Get
            RodoVeiculoTipoProprietario = mvarRodoVeiculoTipoProprietario(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoTipoProprietario(index) = value
        End Set
    End Property

    Public Property RodoVeiculoTipoVeiculo(ByVal index As Integer) As Integer Implements iMDFe.RodoVeiculoTipoVeiculo
        Get
            RodoVeiculoTipoVeiculo = mvarRodoVeiculoTipoVeiculo(index)
        End Get

        Set(ByVal value As Integer)
            mvarRodoVeiculoTipoVeiculo(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Read by GerarXML for tpRod of the tractor only; trailers carry no tpRod.
    ''' </summary>
    Public Property RodoVeiculoTipoRodado(ByVal index As Integer) As Integer Implements iMDFe.RodoVeiculoTipoRodado
        Get
            RodoVeiculoTipoRodado = mvarRodoVeiculoTipoRodado(index)
        End Get

        Set(ByVal value As Integer)
            mvarRodoVeiculoTipoRodado(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Written as tpCar with two digits, so 2 becomes "02".
    ''' </summary>
    Public Property RodoVeiculoTipoCarroceria(ByVal index As Integer) As Integer Implements iMDFe.RodoVeiculoTipoCarroceria
        Get
            RodoVeiculoTipoCarroceria = mvarRodoVeiculoTipoCarroceria(index)
        End Get

        Set(ByVal value As Integer)
            mvarRodoVeiculoTipoCarroceria(index) = value
        End Set
    End Property


    Public Property RodoVeiculoUF(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoUF
        Get
            RodoVeiculoUF = mvarRodoVeiculoUF(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoUF(index) = value
        End Set
    End Property


    ''' <summary>
    ''' An empty value here is what makes GerarXML skip the prop block of that vehicle.
    ''' </summary>
    Public Property RodoVeiculoProprietarioRNTRC(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoProprietarioRNTRC
        Get
            RodoVeiculoProprietarioRNTRC = mvarRodoVeiculoProprietarioRNTRC(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoProprietarioRNTRC(index) = value
        End Set
    End Property

    Public Property RodoVeiculoProprietarioNome(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoProprietarioNome
        Get
            RodoVeiculoProprietarioNome = mvarRodoVeiculoProprietarioNome(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoProprietarioNome(index) = value
        End Set
    End Property


    Public Property RodoVeiculoProprietarioIE(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoProprietarioIE
        Get
            RodoVeiculoProprietarioIE = mvarRodoVeiculoProprietarioIE(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoProprietarioIE(index) = value
        End Set
    End Property


    Public Property RodoVeiculoProprietarioUF(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoProprietarioUF
        Get
            RodoVeiculoProprietarioUF = mvarRodoVeiculoProprietarioUF(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoProprietarioUF(index) = value
        End Set
    End Property

    Public Property RodoVeiculoProprietarioTipo(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoProprietarioTipo
        Get
            RodoVeiculoProprietarioTipo = mvarRodoVeiculoProprietarioTipo(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoProprietarioTipo(index) = value
        End Set
    End Property

    Public Property RodoVeiculoProprietarioCNPJ(ByVal index As Integer) As String Implements iMDFe.RodoVeiculoProprietarioCNPJ
        Get
            RodoVeiculoProprietarioCNPJ = mvarRodoVeiculoProprietarioCNPJ(index)
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoProprietarioCNPJ(index) = value
        End Set
    End Property

    Public Property RodoVeiculoNroLacre() As String Implements iMDFe.RodoVeiculoNroLacre
        Get
            RodoVeiculoNroLacre = mvarRodoVeiculoNroLacre
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoNroLacre = value
        End Set
    End Property

    ''' <summary>
    ''' Comes from Isnull(motNome,''), so a manifest without a driver gives an empty xNome in
    ''' condutor rather than a DBNull error.
    ''' </summary>
    Public Property RodoVeiculoMotorista() As String Implements iMDFe.RodoVeiculoMotorista
        Get
            RodoVeiculoMotorista = mvarRodoVeiculoMotorista
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoMotorista = value
        End Set
    End Property

    Public Property RodoVeiculoMotoristaCPF() As String Implements iMDFe.RodoVeiculoMotoristaCPF
        Get
            RodoVeiculoMotoristaCPF = mvarRodoVeiculoMotoristaCPF
        End Get

        Set(ByVal value As String)
            mvarRodoVeiculoMotoristaCPF = value
        End Set
    End Property

    Public Property ValorCarga() As Double Implements iMDFe.ValorCarga
        Get
            ValorCarga = mvarValorCarga
        End Get

        Set(ByVal value As Double)
            mvarValorCarga = value
        End Set

    End Property

    Public Property PesoTotal() As Double Implements iMDFe.PesoTotal
        Get
            PesoTotal = mvarPesoTotal
        End Get

        Set(ByVal value As Double)
            mvarPesoTotal = value
        End Set
    End Property

    Public Property SefazStatus() As String Implements iMDFe.SefazStatus
        Get
            SefazStatus = mvarSefazStatus
        End Get

        Set(ByVal value As String)
            mvarSefazStatus = value
        End Set
    End Property

    Public Property SefazMotivo() As String Implements iMDFe.SefazMotivo
        Get
            SefazMotivo = mvarSefazMotivo
        End Get

        Set(ByVal value As String)
            mvarSefazMotivo = value
        End Set

    End Property

    Public Property SefazDataHoraRecibo() As String Implements iMDFe.SefazDataHoraRecibo
        Get
            SefazDataHoraRecibo = mvarSefazDataHoraRecibo
        End Get

        Set(ByVal value As String)
            mvarSefazDataHoraRecibo = value
        End Set
    End Property

    Public Property SefazNumeroRecibo() As String Implements iMDFe.SefazNumeroRecibo
        Get
            SefazNumeroRecibo = mvarSefazNumeroRecibo
        End Get

        Set(ByVal value As String)
            mvarSefazNumeroRecibo = value
        End Set

    End Property

    Public Property SefazNumeroProtocolo() As String Implements iMDFe.SefazNumeroProtocolo
        Get
            SefazNumeroProtocolo = mvarSefazNumeroProtocolo
        End Get
        Set(ByVal value As String)
            mvarSefazNumeroProtocolo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the shared fields before a load. PesoTotal, ValorCarga, MDFeInfAdFisco,
    ''' MDFeDataIniViagem, MDFeCodigo, MDFeChave and the Sefaz fields are not touched here; they
    ''' keep earlier values until CarregaCampos or a response assigns them.
    ''' </summary>
    Public Sub Limpar() Implements iMDFe.Limpar
        ' Both this line and the property write further down reach the same shared field, and the
        ' later write of 0 wins, so Limpar leaves the ambiente at 0.
        mvarMDFeAmbiente = 1
        Me.Retorno = ""
        Me.MDFeNumero = 0
        Me.MDFeSerie = 1
        Me.MDFeModelo = ""
        Me.MDFeTipoEmitente = ""
        Me.MDFeAmbiente = 0
        Me.MDFeModal = ""
        Me.MDFeDataEmissao = Now()
        Me.MDFeTipoEmissao = ""
        Me.MDFeProcEmissao = ""
        Me.MDFeVersaoProcesso = ""
        Me.MDFeUFInicial = ""
        Me.MDFeUFFim = ""
        Me.MDFeCodigoMunicipioCarregamento = ""
        Me.MDFeMunicipioCarregamento = ""
        Me.MDFeCodigoMunicipioDestino = ""
        Me.MDFeMunicipioDestino = ""
        Me.MDFeUFCodigoEncerramento = ""
        ' Only slots 0 to 9 are reset; slot 10 keeps whatever an earlier load put there.
        For c = 0 To 9
            Me.MDFeUFPercurso(c) = ""
        Next
        Me.EmitenteCNPJ = ""
        Me.EmitenteApolice = ""
        Me.EmitenteSeguradora = ""
        Me.EmitenteNome = ""
        Me.EmitenteFantasia = ""
        Me.EmitenteIE = ""
        Me.EmitenteEndereco = ""
        Me.EmitenteNumero = ""
        Me.EmitenteComplemento = ""
        Me.EmitenteBairro = ""
        Me.EmitenteCEP = ""
        Me.EmitenteCidade = ""
        Me.EmitenteCidadeIBGE = ""
        Me.EmitenteUF = ""
        Me.EmitenteUFIBGE = ""
        Me.EmitentePais = ""
        Me.EmitentePaisIBGE = ""
        Me.EmitenteFone = ""
        Me.EmitenteEmail = ""
        Me.EmitenteRNTRC = ""
        Me.EmitenteCNPJSeguradora = ""
        Me.EmitenteCIOT = ""
        ' Only slots 0 to 2 of the 2001 Ctes slots are reset, and each gets the text "0" because
        ' the Integer is converted to String; higher slots keep keys from an earlier load.
        For c = 0 To 2
            Me.Ctes(c) = 0
        Next
        ' Every vehicle slot, 0 to 3, is reset, so a trailer of the previous load cannot stay in
        ' index 3.
        For c = 0 To 3
            ' The loop resets code, plate, tara, capacities and owner RNTRC only. Renavam, the
            ' type codes, UF and the other owner fields keep earlier values, and the empty owner
            ' RNTRC is what stops GerarXML from writing an old prop block.
            Me.RodoVeiculoCodigo(c) = 0
            Me.RodoVeiculoPlaca(c) = ""
            Me.RodoVeiculoTara(c) = 0
            Me.RodoVeiculoCapacidadeKG(c) = 0
            Me.RodoVeiculoCapacidadeM3(c) = 0
            Me.RodoVeiculoProprietarioRNTRC(c) = ""
        Next
        Me.RodoVeiculoNroLacre = ""
        Me.RodoVeiculoMotorista = ""
        Me.RodoVeiculoMotoristaCPF = ""

    End Sub

    ''' <summary>
    ''' Loads one manifest, its issuing branch, up to three vehicles, the driver, the CT-e keys, the
    ''' cargo totals and the route states into the shared fields. If no manifest row matches, the
    ''' fields keep the Limpar defaults, Retorno carries a message, and the later queries still
    ''' run.
    ''' </summary>
    Public Sub CarregaCampos(ByVal CodigoManifesto As Integer)
        'Limpa a Classe Com Os Valores Padrão
        Dim ds As New DataSet
        Dim db As New Banco.DB
        Dim sql As String
        Dim da As SqlClient.SqlDataAdapter
        ' Clearing must come before any assignment, because the Else branch below only sets
        ' Retorno and leaves every other field as Limpar set it.
        Me.Limpar()

        ' The INNER JOINs to branch, branch city and branch state mean that a manifest whose
        ' branch lacks a city or state returns no row and falls into the Else branch, while the
        ' LEFT JOINs let origin, destination, vehicles and driver be missing.
        sql = ""
        sql = sql & "SELECT cManifesto.*, cFilial.*, "
        sql = sql & "CidadeFilial.cidDescricao As  EmitenteCidade, "
        sql = sql & "CidadeFilial.cidCodIBGE As EmitenteCidadeIBGE, "
        sql = sql & "UFFilial.estCodigo As EmitenteUF, "
        sql = sql & "UFFilial.estCodigoIBGE As EmitenteUFIBGE, "
        sql = sql & "cidOrigem.cidDescricao As CidadeCarregamento, "
        sql = sql & "cidOrigem.EstCodigo As  UFIni, "
        ' Isnull turns a missing city IBGE code into 0, so the "> 0" tests below can run without
        ' DBNull checks.
        sql = sql & "Isnull(cidOrigem.cidCodIBGE,0) As CidadeCarregamentoIBGE, "
        sql = sql & "cidDestino.cidDescricao As  CidadeDestino, "
        sql = sql & "cidDestino.EstCodigo As  UFFin, "
        sql = sql & "Isnull(cidDestino.cidCodIBGE,0) As CidadeDestinoIBGE, "
        sql = sql & "Isnull(estadofim.estCodigoIBGE,0) As EstIBGEFIM, "
        ' A missing vehicle gives v1Codigo 0, which the "> 0" test below reads as no tractor; the
        ' same pattern follows for v2 and v3.
        sql = sql & "Isnull(v1.veiCodigo,0) As v1Codigo,"
        sql = sql & "v1.veiPlaca  As v1Placa,"
        sql = sql & "v1.veiTara   As v1Tara,"
        sql = sql & "v1.veiPeso   As v1Peso,"
        sql = sql & "v1.veiPesoM3 As v1PesoM3,"
        sql = sql & "v1.veiTipo   As v1Tipo, "
        sql = sql & "v1.veiRNTRC  As v1RNTRC,"
        sql = sql & "v1.vRenavan  As v1Renavam,"
        sql = sql & "v1.tpvCodigo  As v1TipoVeiculo,"
        sql = sql & "v1.tprCodigo  As v1TipoRodado,"
        sql = sql & "v1.tpcCodigo  As v1TipoCarroceria,"
        sql = sql & "Cidadev1.estCodigo As v1UF,"
        sql = sql & "v1.veiProprietario As v1ProprietarioNome,"
        ' A vehicle without a document gives 0, which is one character long and later ends up in a
        ' CPF element.
        sql = sql & "isnull(v1.veiCNPJ, 0) As v1ProprietarioCNPJ,"
        sql = sql & "v1.veiIE As v1ProprietarioIE,"
        sql = sql & "CidProp1.estCodigo As v1ProprietarioUF,"

        sql = sql & "Isnull(v2.veiCodigo,0) As v2Codigo,"
        sql = sql & "v2.veiPlaca  As v2Placa,"
        sql = sql & "v2.veiTara   As v2Tara,"
        sql = sql & "v2.veiPeso   As v2Peso,"
        sql = sql & "v2.veiPesoM3 As v2PesoM3,"
        sql = sql & "v2.veiTipo    As v2Tipo, "
        sql = sql & "v2.veiRNTRC  As v2RNTRC,"
        sql = sql & "v2.vRenavan  As v2Renavam,"
        sql = sql & "v2.tpvCodigo  As v2TipoVeiculo,"
        sql = sql & "v2.tprCodigo  As v2TipoRodado,"
        sql = sql & "v2.tpcCodigo  As v2TipoCarroceria,"
        sql = sql & "Cidadev2.estCodigo As v2UF,"
        sql = sql & "v2.veiProprietario As v2ProprietarioNome,"
        sql = sql & "isnull(v2.veiCNPJ, 0) As v2ProprietarioCNPJ,"
        sql = sql & "v2.veiIE As v2ProprietarioIE,"
        sql = sql & "CidProp2.estCodigo As v2ProprietarioUF,"

        sql = sql & "Isnull(v3.veiCodigo,0) As v3Codigo,"
        sql = sql & "v3.veiPlaca  As v3Placa,"
        sql = sql & "v3.veiTara   As v3Tara,"
        sql = sql & "v3.veiPeso   As v3Peso,"
        sql = sql & "v3.veiPesoM3 As v3PesoM3,"
        sql = sql & "v3.veiTipo   As v3Tipo, "
        sql = sql & "v3.veiRNTRC  As v3RNTRC, "
        sql = sql & "v3.vRenavan  As v3Renavam,"
        sql = sql & "v3.tpvCodigo  As v3TipoVeiculo,"
        sql = sql & "v3.tprCodigo  As v3TipoRodado,"
        sql = sql & "v3.tpcCodigo  As v3TipoCarroceria,"
        sql = sql & "Cidadev3.estCodigo As v3UF,"
        sql = sql & "v3.veiProprietario As v3ProprietarioNome,"
        sql = sql & "isnull(v3.veiCNPJ, 0) As v3ProprietarioCNPJ,"
        sql = sql & "v3.veiIE As v3ProprietarioIE,"
        sql = sql & "CidProp3.estCodigo As v3ProprietarioUF,"

        ' Isnull gives empty strings for a manifest without a driver, so the assignments at the
        ' end of the block cannot meet DBNull.
        sql = sql & "Isnull(m.motNome,'') As motNome, "
        sql = sql & "Isnull(m.motCPF,'') As motCPF "
        sql = sql & " FROM cManifesto "
        sql = sql & " INNER JOIN cFilial ON cManifesto.filCodigo = cFilial.filCodigo  "
        sql = sql & " INNER JOIN cCidade CidadeFilial ON CidadeFilial.cidCodigo = cFilial.cidCodigo "
        sql = sql & " INNER JOIN cEstado UFFilial ON CidadeFilial.estCodigo = UFFilial.estCodigo "
        sql = sql & " LEFT JOIN cCidade cidOrigem ON cManifesto.manCidadeOrigem     = cidOrigem.cidCodigo "
        sql = sql & " LEFT JOIN cCidade cidDestino   ON cManifesto.manCidadeDestino    =   cidDestino.cidCodigo "
        sql = sql & " LEFT JOIN cEstado estadofim ON cidDestino.estCodigo = estadofim.estCodigo "
        sql = sql & " left join cVeiculo v1 ON cManifesto.veiCodigo = v1.veiCodigo"
        sql = sql & " left join cCidade Cidadev1 ON v1.cidCodigo = Cidadev1.cidCodigo"
        sql = sql & " left join cCidade CidProp1 ON v1.cidCodigoprop = CidProp1.cidCodigo"
        sql = sql & " left join cVeiculo v2 ON cManifesto.veiCodigoCarreta = v2.veiCodigo"
        sql = sql & " left join cCidade Cidadev2 ON v2.cidCodigo = Cidadev2.cidCodigo"
        sql = sql & " left join cCidade CidProp2 ON v2.cidCodigoprop = CidProp2.cidCodigo"
        sql = sql & " left join cVeiculo v3 ON cManifesto.veiCodigoCarreta2 = v3.veiCodigo"
        sql = sql & " left join cCidade Cidadev3 ON v3.cidCodigo = Cidadev3.cidCodigo"
        sql = sql & " left join cCidade CidProp3 ON v3.cidCodigoprop = CidProp3.cidCodigo"
        sql = sql & " left join cMotorista M ON cManifesto.motCodigo = m.motCodigo"
        ' CodigoManifesto is an Integer, so the concatenated WHERE clause holds only its decimal
        ' digits.
        sql = sql & " WHERE manCodigo = " & CodigoManifesto
        da = db.ExecutaSelect(sql)
        da.Fill(ds)
        ' Only Rows(0) is read; any further rows are ignored.
        If ds.Tables(0).Rows.Count > 0 Then
            ' Item returns an Object, and the property assignments convert it implicitly; a DBNull
            ' in a column assigned without a check throws InvalidCastException.
            Me.MDFeNumero = ds.Tables(0).Rows(0).Item("manNumeroMDFE")
            Me.MDFeCodigo = CodigoManifesto
            Me.MDFeDataEmissao = ds.Tables(0).Rows(0).Item("manEmissao")
            ' These fixed values replace the Limpar defaults for a found manifest: ambiente 1,
            ' serie 0, model "58" and process version "3.00".
            Me.mvarMDFeAmbiente = 1
            Me.MDFeSerie = 0
            Me.MDFeTipoEmitente = "1"
            Me.MDFeAmbiente = 1
            Me.MDFeModelo = "58"
            Me.MDFeModal = "1"
            Me.MDFeTipoEmissao = "1"
            Me.MDFeProcEmissao = "0"
            Me.MDFeVersaoProcesso = "3.00"
            If IsDBNull(ds.Tables(0).Rows(0).Item("UFIni")) = False Then Me.MDFeUFInicial = ds.Tables(0).Rows(0).Item("UFIni")

            If IsDBNull(ds.Tables(0).Rows(0).Item("UFFin")) = False Then
                Me.MDFeUFFim = ds.Tables(0).Rows(0).Item("UFFin")
                ' Read only together with UFFin, so the closing state code always follows the
                ' destination city's state; a state without an IBGE code gives "0" through Isnull.
                Me.MDFeUFCodigoEncerramento = ds.Tables(0).Rows(0).Item("EstIBGEFIM")
            End If
            If ds.Tables(0).Rows(0).Item("CidadeCarregamentoIBGE") > 0 Then
                Me.MDFeCodigoMunicipioCarregamento = ds.Tables(0).Rows(0).Item("CidadeCarregamentoIBGE")
                Me.MDFeMunicipioCarregamento = ds.Tables(0).Rows(0).Item("CidadeCarregamento")
            End If
            If ds.Tables(0).Rows(0).Item("CidadeDestinoIBGE") > 0 Then
                Me.MDFeCodigoMunicipioDestino = ds.Tables(0).Rows(0).Item("CidadeDestinoIBGE")
                Me.MDFeMunicipioDestino = ds.Tables(0).Rows(0).Item("CidadeDestino")
            End If
            Me.MDFeDataIniViagem = ds.Tables(0).Rows(0).Item("manDataSaida")
            ' The branch columns are assigned without DBNull checks, so a null in any of them
            ' throws out of CarregaCampos and, through it, out of GerarXML before GerarXML enters
            ' its Try block.
            Me.EmitenteCNPJ = ds.Tables(0).Rows(0).Item("filCNPJ")
            Me.EmitenteApolice = ds.Tables(0).Rows(0).Item("filApolice")
            Me.EmitenteSeguradora = ds.Tables(0).Rows(0).Item("filSeguradora")
            Me.EmitenteNome = ds.Tables(0).Rows(0).Item("filRazaoSocial")
            Me.EmitenteFantasia = ds.Tables(0).Rows(0).Item("filNome")
            Me.EmitenteIE = funcoesNfe.removeFormatacao(ds.Tables(0).Rows(0).Item("filIE"))
            Me.EmitenteEndereco = ds.Tables(0).Rows(0).Item("filEndereco")
            Me.EmitenteNumero = ds.Tables(0).Rows(0).Item("filNumero")
            Me.EmitenteComplemento = ""
            Me.EmitenteBairro = ds.Tables(0).Rows(0).Item("filBairro")
            Me.EmitenteCEP = ds.Tables(0).Rows(0).Item("filCEP")
            Me.EmitenteCidade = ds.Tables(0).Rows(0).Item("EmitenteCidade")
            Me.EmitenteCidadeIBGE = ds.Tables(0).Rows(0).Item("EmitenteCidadeIBGE")
            Me.EmitenteUF = ds.Tables(0).Rows(0).Item("EmitenteUF")
            Me.EmitenteUFIBGE = ds.Tables(0).Rows(0).Item("EmitenteUFIBGE")
            Me.EmitentePais = "BRASIL"
            Me.EmitentePaisIBGE = "1058"
            Me.EmitenteFone = ds.Tables(0).Rows(0).Item("filTelefone")
            Me.EmitenteEmail = ds.Tables(0).Rows(0).Item("filEmail")
            Me.EmitenteRNTRC = ds.Tables(0).Rows(0).Item("RNTRC")
            Me.EmitenteCNPJSeguradora = ds.Tables(0).Rows(0).Item("filCNPJSeguradora")
            Me.EmitenteCIOT = ""
            Me.MDFeInfAdFisco = "" & ds.Tables(0).Rows(0).Item("manObservacoes")
            ' A tractor is loaded only when the LEFT JOIN found one, since a missing v1 gives
            ' v1Codigo 0 through Isnull.
            If ds.Tables(0).Rows(0).Item("v1Codigo") > 0 Then
                Me.RodoVeiculoCodigo(1) = ds.Tables(0).Rows(0).Item("v1Codigo")
                Me.RodoVeiculoPlaca(1) = ds.Tables(0).Rows(0).Item("v1Placa")
                Me.RodoVeiculoRenavam(1) = ds.Tables(0).Rows(0).Item("v1Renavam")
                Me.RodoVeiculoTara(1) = ds.Tables(0).Rows(0).Item("v1Tara")
                Me.RodoVeiculoCapacidadeKG(1) = ds.Tables(0).Rows(0).Item("v1Peso")
                Me.RodoVeiculoCapacidadeM3(1) = ds.Tables(0).Rows(0).Item("v1PesoM3")
                Me.RodoVeiculoTipoVeiculo(1) = ds.Tables(0).Rows(0).Item("v1TipoVeiculo")
                Me.RodoVeiculoTipoRodado(1) = ds.Tables(0).Rows(0).Item("v1TipoRodado")
                Me.RodoVeiculoTipoCarroceria(1) = ds.Tables(0).Rows(0).Item("v1TipoCarroceria")
                Me.RodoVeiculoUF(1) = ds.Tables(0).Rows(0).Item("v1UF")
                ' Owner data is copied only when veiTipo is 0; for any other type the owner fields
                ' keep earlier values and the owner RNTRC keeps the "" from Limpar.
                If ds.Tables(0).Rows(0).Item("v1Tipo") = 0 Then
                    Me.RodoVeiculoProprietarioRNTRC(1) = ds.Tables(0).Rows(0).Item("v1RNTRC")
                    Me.RodoVeiculoProprietarioNome(1) = ds.Tables(0).Rows(0).Item("v1ProprietarioNome")
                    If Len(ds.Tables(0).Rows(0).Item("v1ProprietarioCNPJ")) > 11 Then
                        Me.RodoVeiculoProprietarioCNPJ(1) = ds.Tables(0).Rows(0).Item("v1ProprietarioCNPJ")
                    Else

                        Me.RodoVeiculoProprietarioCNPJ(1) = ds.Tables(0).Rows(0).Item("v1ProprietarioCNPJ")
                    End If
                    Me.RodoVeiculoProprietarioIE(1) = ds.Tables(0).Rows(0).Item("v1ProprietarioIE")
                    Me.RodoVeiculoProprietarioUF(1) = ds.Tables(0).Rows(0).Item("v1ProprietarioUF")
                    Me.RodoVeiculoProprietarioTipo(1) = "2"
                End If
            End If

            ' The second slot holds the vehicle joined on veiCodigoCarreta and is filled by the
            ' same rules as the tractor.
            If ds.Tables(0).Rows(0).Item("v2Codigo") > 0 Then
                Me.RodoVeiculoCodigo(2) = ds.Tables(0).Rows(0).Item("v2Codigo")
                Me.RodoVeiculoPlaca(2) = ds.Tables(0).Rows(0).Item("v2Placa")
                Me.RodoVeiculoRenavam(2) = ds.Tables(0).Rows(0).Item("v2Renavam")
                Me.RodoVeiculoTara(2) = ds.Tables(0).Rows(0).Item("v2Tara")
                Me.RodoVeiculoCapacidadeKG(2) = ds.Tables(0).Rows(0).Item("v2Peso")
                Me.RodoVeiculoCapacidadeM3(2) = ds.Tables(0).Rows(0).Item("v2PesoM3")
                Me.RodoVeiculoTipoVeiculo(2) = ds.Tables(0).Rows(0).Item("v2TipoVeiculo")
                Me.RodoVeiculoTipoRodado(2) = ds.Tables(0).Rows(0).Item("v2TipoRodado")
                Me.RodoVeiculoTipoCarroceria(2) = ds.Tables(0).Rows(0).Item("v2TipoCarroceria")
                Me.RodoVeiculoUF(2) = ds.Tables(0).Rows(0).Item("v2UF")
                If ds.Tables(0).Rows(0).Item("v2Tipo") = 0 Then
                    Me.RodoVeiculoProprietarioRNTRC(2) = ds.Tables(0).Rows(0).Item("v2RNTRC")
                    Me.RodoVeiculoProprietarioNome(2) = ds.Tables(0).Rows(0).Item("v2ProprietarioNome")
                    If Len(ds.Tables(0).Rows(0).Item("v2ProprietarioCNPJ")) > 11 Then
                        Me.RodoVeiculoProprietarioCNPJ(2) = ds.Tables(0).Rows(0).Item("v2ProprietarioCNPJ")
                    Else

                        Me.RodoVeiculoProprietarioCNPJ(2) = ds.Tables(0).Rows(0).Item("v2ProprietarioCNPJ")
                    End If
                    Me.RodoVeiculoProprietarioIE(2) = ds.Tables(0).Rows(0).Item("v2ProprietarioIE")
                    Me.RodoVeiculoProprietarioUF(2) = ds.Tables(0).Rows(0).Item("v2ProprietarioUF")
                    Me.RodoVeiculoProprietarioTipo(2) = "2"
                End If
            End If

            ' The third slot holds the vehicle joined on veiCodigoCarreta2, filled by the same
            ' rules.
            If ds.Tables(0).Rows(0).Item("v3Codigo") > 0 Then
                Me.RodoVeiculoCodigo(3) = ds.Tables(0).Rows(0).Item("v3Codigo")
                Me.RodoVeiculoPlaca(3) = ds.Tables(0).Rows(0).Item("v3Placa")
                Me.RodoVeiculoRenavam(3) = ds.Tables(0).Rows(0).Item("v3Renavam")
                Me.RodoVeiculoTara(3) = ds.Tables(0).Rows(0).Item("v3Tara")
                Me.RodoVeiculoCapacidadeKG(3) = ds.Tables(0).Rows(0).Item("v3Peso")
                Me.RodoVeiculoCapacidadeM3(3) = ds.Tables(0).Rows(0).Item("v3PesoM3")
                Me.RodoVeiculoTipoVeiculo(3) = ds.Tables(0).Rows(0).Item("v3TipoVeiculo")
                Me.RodoVeiculoTipoRodado(3) = ds.Tables(0).Rows(0).Item("v3TipoRodado")
                Me.RodoVeiculoTipoCarroceria(3) = ds.Tables(0).Rows(0).Item("v3TipoCarroceria")
                Me.RodoVeiculoUF(3) = ds.Tables(0).Rows(0).Item("v3UF")
                If ds.Tables(0).Rows(0).Item("v3Tipo") = 0 Then
                    Me.RodoVeiculoProprietarioRNTRC(3) = ds.Tables(0).Rows(0).Item("v3RNTRC")
                    Me.RodoVeiculoProprietarioNome(3) = ds.Tables(0).Rows(0).Item("v3ProprietarioNome")
                    If Len(ds.Tables(0).Rows(0).Item("v3ProprietarioCNPJ")) > 11 Then
                        Me.RodoVeiculoProprietarioCNPJ(3) = ds.Tables(0).Rows(0).Item("v3ProprietarioCNPJ")
                    Else

                        Me.RodoVeiculoProprietarioCNPJ(3) = ds.Tables(0).Rows(0).Item("v3ProprietarioCNPJ")
                    End If
                    Me.RodoVeiculoProprietarioIE(3) = ds.Tables(0).Rows(0).Item("v3ProprietarioIE")
                    Me.RodoVeiculoProprietarioUF(3) = ds.Tables(0).Rows(0).Item("v3ProprietarioUF")
                    Me.RodoVeiculoProprietarioTipo(3) = "2"
                End If
            End If
            ' Assigned in the found branch only, so a missing manifest leaves the driver fields
            ' from Limpar.
            Me.RodoVeiculoMotorista = ds.Tables(0).Rows(0).Item("motNome")
            Me.RodoVeiculoMotoristaCPF = ds.Tables(0).Rows(0).Item("motCPF")
        Else
            ' GerarXML clears Retorno right after calling this method, so the message only
            ' survives for callers that call CarregaCampos directly.
            Me.Retorno = "Não Foi Possivel Localizar Todos os Dados do Manifesto."
        End If

        ' Clear empties the rows but keeps the table, and the next Fill adds this query's columns
        ' to the same Tables(0), so without Clear Rows(0) would still be the manifest row.
        ds.Clear()
        sql = " SELECT cteChave FROM cConhecimento "
        sql = sql & "INNER JOIN dManifestoCTE ON cConhecimento.ctrCodigo = dManifestoCTE.cteCodigo "
        ' The length test keeps only keys longer than 40 characters, so a full 44-character key
        ' passes and shorter or empty values are left out.
        sql = sql & "WHERE cteChave is not null AND len(cteChave)>40 AND dManifestoCTE.manCodigo = " & CodigoManifesto
        da = db.ExecutaSelect(sql)
        da.Fill(ds)


        If ds.Tables(0).Rows.Count > 0 Then
            Dim c As Integer
            c = 0
            ' Writes Ctes(0) to Ctes(Count - 1); more than 2001 keys would overrun the array and
            ' throw.
            Do Until c > ds.Tables(0).Rows.Count - 1
                Me.Ctes(c) = ds.Tables(0).Rows(c).Item("cteChave")
                c = c + 1
            Loop
        End If

        ds.Clear()
        sql = "SELECT "
        ' A SUM without GROUP BY always returns one row, so the Count test passes even with no
        ' CT-e, and Isnull then gives 0 for weight and value; Qtde and TotalFrete are selected but
        ' not read.
        sql = sql & " isnull(SUM(ctrPeso),0) As Peso, isnull(SUM(ctrQtd),0) As Qtde, isnull(SUM(ctrValorNf),0) As ValorNota, "
        sql = sql & " SUM(ctrTotalFrete) As TotalFrete  "
        sql = sql & " FROM cConhecimento "
        sql = sql & " INNER JOIN dManifestoCTE ON dManifestoCTE.cteCodigo = cConhecimento.ctrCodigo "
        sql = sql & " INNER JOIN cManifesto ON dManifestoCTE.manCodigo = cManifesto.manCodigo "
        sql = sql & " WHERE cManifesto.manCodigo = " & CodigoManifesto
        ' CT-es with ctrSituacao '8' are left out of the totals, but the key query above has no
        ' such filter, so the listed keys and the totals can cover different CT-es.
        sql = sql & " AND ctrSituacao <> '8'"
        da = db.ExecutaSelect(sql)
        da.Fill(ds)
        If ds.Tables(0).Rows.Count > 0 Then
            Me.PesoTotal = ds.Tables(0).Rows(0).Item("Peso")
            Me.ValorCarga = ds.Tables(0).Rows(0).Item("ValorNota")
        End If
        ds.Clear()
        ' There is no ORDER BY, so the order of the states, and of infPercurso in the XML, is the
        ' order in which the server returns the rows.
        sql = " SELECT UF FROM cRotaUF "
        sql = sql & "INNER JOIN CManifesto ON cManifesto.rotCodigo = cRotaUF.rotCodigo "
        sql = sql & "WHERE cManifesto.manCodigo = " & CodigoManifesto
        da = db.ExecutaSelect(sql)
        da.Fill(ds)
        If ds.Tables(0).Rows.Count > 0 Then
            Dim c As Integer
            c = 0
            Do Until c > ds.Tables(0).Rows.Count - 1
                Me.MDFeUFPercurso(c) = ds.Tables(0).Rows(c).Item("UF")
                c = c + 1
            Loop
        End If
        ds.Clear()
    End Sub

    ''' <summary>
    ''' Writes the MDFe file for manifest Codigo and stores it on the row. The order of steps is
    ''' fixed: CarregaCampos fills the fields, GeraChave builds the key and check digit from them,
    ''' and only then is the XML written, since cDV, Id and the file name all depend on the key.
    ''' </summary>
    Public Sub GerarXML(ByVal Codigo As Integer) Implements iMDFe.GerarXML
        Dim CaminhoDeGravacaoMDFe As String
        ' The folder is fixed and created on first use; every generated file lands here, named
        ' MDFe followed by the key.
        CaminhoDeGravacaoMDFe = "C:\Program Files\VALMENO\MDFe\xmlgerados"
        If Not System.IO.Directory.Exists(CaminhoDeGravacaoMDFe) Then System.IO.Directory.CreateDirectory(CaminhoDeGravacaoMDFe)
        Me.CarregaCampos(Codigo)

        Dim chave As String
        chave = GeraChave()

        ' The writer is created before Try, so a failure to open the file propagates to the
        ' caller. A Nothing encoding makes XmlTextWriter write UTF-8, and no Formatting is set, so
        ' no whitespace is added between elements.
        Dim objGravaXML As New Xml.XmlTextWriter(CaminhoDeGravacaoMDFe & "\MDFe" & chave & ".xml", Nothing)
        Try
            Me.MDFeChave = chave
            Me.Retorno = ""
            objGravaXML.WriteStartDocument()

            ' The namespace is declared once on the root; the later elements are written without a
            ' prefix and so belong to the same default namespace.
            objGravaXML.WriteStartElement("MDFe", "http://www.portalfiscal.inf.br/mdfe")
            objGravaXML.WriteStartElement("infMDFe")
            objGravaXML.WriteAttributeString("versao", "3.00")
            ' With a 44-character key the Id is "MDFe" plus the key, 48 characters.
            objGravaXML.WriteAttributeString("Id", "MDFe" & chave)

            objGravaXML.WriteStartElement("ide")

            objGravaXML.WriteElementString("cUF", Me.EmitenteUFIBGE)
            objGravaXML.WriteElementString("tpAmb", Me.MDFeAmbiente)
            objGravaXML.WriteElementString("tpEmit", Me.MDFeTipoEmitente)
            objGravaXML.WriteElementString("tpTransp", "1")
            objGravaXML.WriteElementString("mod", Me.MDFeModelo)
            ' serie is written unpadded, so the 0 set by CarregaCampos appears as "0" here but as
            ' "000" inside the key.
            objGravaXML.WriteElementString("serie", Me.MDFeSerie)
            objGravaXML.WriteElementString("nMDF", Me.MDFeNumero)
            ' cMDF is the same eight-digit padding of MDFeNumero that GeraChave appends to the
            ' key, so the two stay equal.
            objGravaXML.WriteElementString("cMDF", Format(Me.MDFeNumero, "00000000"))
            objGravaXML.WriteElementString("cDV", Me.MDFeDigitoVerificadorChave)
            objGravaXML.WriteElementString("modal", Me.MDFeModal)
            Dim _dataHora As Date

            ' dhEmi uses the current clock, while the key's year and month come from
            ' MDFeDataEmissao, which was loaded from manEmissao.
            _dataHora = Now
            Dim _dhEmi As String

            ' The UTC offset is a fixed literal, the national time's -03:00 as in the events. It is
            ' not derived from the machine's time zone or from EmitenteUTC.
            _dhEmi = Format(_dataHora, "yyyy-MM-dd") & "T" & Format(_dataHora, "HH:mm:ss") & "-03:00"
            objGravaXML.WriteElementString("dhEmi", _dhEmi)
            objGravaXML.WriteElementString("tpEmis", Me.MDFeTipoEmissao)
            objGravaXML.WriteElementString("procEmi", Me.MDFeProcEmissao)
            objGravaXML.WriteElementString("verProc", Me.MDFeVersaoProcesso)
            objGravaXML.WriteElementString("UFIni", Me.MDFeUFInicial)
            objGravaXML.WriteElementString("UFFim", Me.MDFeUFFim)
            ' infMunCarrega carries the loading city pair, which is empty when the origin city has
            ' no IBGE code.
            objGravaXML.WriteStartElement("infMunCarrega")
            objGravaXML.WriteElementString("cMunCarrega", MDFeCodigoMunicipioCarregamento)
            objGravaXML.WriteElementString("xMunCarrega", MDFeMunicipioCarregamento)
            objGravaXML.WriteEndElement()

            ' Only slots 0 to 9 are checked, and the ToString call relies on Limpar having put ""
            ' in each of them; empty slots write nothing.
            For c = 0 To 9
                If Me.MDFeUFPercurso(c).ToString <> "" Then
                    objGravaXML.WriteStartElement("infPercurso")
                    objGravaXML.WriteElementString("UFPer", Me.MDFeUFPercurso(c).ToString)
                    objGravaXML.WriteEndElement()
                End If
            Next
            Dim _dhini As Date
            _dhini = Me.MDFeDataIniViagem
            Dim _dhiniviagem As String
            ' Same layout as dhEmi but from the departure date; a departure at 14:05:09 gives
            ' "T14:05:09-03:00" after the date part.
            _dhiniviagem = Format(_dhini, "yyyy-MM-dd") & "T" & Format(_dhini, "HH:mm:ss") & "-03:00"
            objGravaXML.WriteElementString("dhIniViagem", _dhiniviagem)
            ' This closes ide.
            objGravaXML.WriteEndElement()

            objGravaXML.WriteStartElement("emit")
            objGravaXML.WriteElementString("CNPJ", Me.EmitenteCNPJ)
            objGravaXML.WriteElementString("IE", Me.EmitenteIE)
            objGravaXML.WriteElementString("xNome", Me.EmitenteNome)
            objGravaXML.WriteElementString("xFant", Me.EmitenteFantasia)

            objGravaXML.WriteStartElement("enderEmit")
            objGravaXML.WriteElementString("xLgr", Me.EmitenteEndereco)
            objGravaXML.WriteElementString("nro", Me.EmitenteNumero)
            If Me.EmitenteComplemento <> "" Then objGravaXML.WriteElementString("xCpl", Me.EmitenteComplemento)
            objGravaXML.WriteElementString("xBairro", Me.EmitenteBairro)
            objGravaXML.WriteElementString("cMun", Me.EmitenteCidadeIBGE)
            objGravaXML.WriteElementString("xMun", Me.EmitenteCidade)
            objGravaXML.WriteElementString("CEP", Me.EmitenteCEP)
            objGravaXML.WriteElementString("UF", Me.EmitenteUF)
            objGravaXML.WriteElementString("fone", Me.EmitenteFone)
            objGravaXML.WriteElementString("email", Me.EmitenteEmail)

            objGravaXML.WriteEndElement()

            ' The first end closes enderEmit and this one closes emit.
            objGravaXML.WriteEndElement()

            ' infModal opens here and stays open through rodo and its vehicles until the end below
            ' the trailer blocks.
            objGravaXML.WriteStartElement("infModal")
            objGravaXML.WriteAttributeString("versaoModal", "3.00")

            objGravaXML.WriteStartElement("rodo")
            objGravaXML.WriteStartElement("infANTT")
            objGravaXML.WriteElementString("RNTRC", Me.EmitenteRNTRC)
            If mvarEmitenteCIOT <> "" Then
                objGravaXML.WriteStartElement("infCIOT")
                objGravaXML.WriteElementString("CIOT", "000000000000")
                objGravaXML.WriteElementString("CNPJ", Me.EmitenteCNPJ)
                objGravaXML.WriteEndElement()
            End If

            objGravaXML.WriteEndElement()

            ' veicTracao is written for every manifest, whether or not slot 1 was filled by
            ' CarregaCampos.
            objGravaXML.WriteStartElement("veicTracao")
            objGravaXML.WriteElementString("cInt", mvarRodoVeiculoCodigo(1))
            objGravaXML.WriteElementString("placa", mvarRodoVeiculoPlaca(1))
            objGravaXML.WriteElementString("RENAVAM", Me.RodoVeiculoRenavam(1).ToString)
            ' Tara and the capacities are Doubles passed to a String parameter, so the implicit
            ' conversion uses the current culture's decimal separator, unlike vCarga and qCarga,
            ' which go through FormataNumero.
            objGravaXML.WriteElementString("tara", mvarRodoVeiculoTara(1))
            objGravaXML.WriteElementString("capKG", mvarRodoVeiculoCapacidadeKG(1))
            objGravaXML.WriteElementString("capM3", mvarRodoVeiculoCapacidadeM3(1))
            If mvarRodoVeiculoProprietarioRNTRC(1) <> "" Then
                objGravaXML.WriteStartElement("prop")
                ' A 14-digit owner document is written as CNPJ and an 11-digit one as CPF; the "0"
                ' that Isnull gives for a missing document is written as CPF.
                If Len(Me.RodoVeiculoProprietarioCNPJ(1)) > 11 Then
                    objGravaXML.WriteElementString("CNPJ", Me.RodoVeiculoProprietarioCNPJ(1).ToString)
                Else
                    objGravaXML.WriteElementString("CPF", Me.RodoVeiculoProprietarioCNPJ(1).ToString)
                End If
                objGravaXML.WriteElementString("RNTRC", Me.RodoVeiculoProprietarioRNTRC(1).ToString)
                objGravaXML.WriteElementString("xNome", Me.RodoVeiculoProprietarioNome(1).ToString)
                objGravaXML.WriteElementString("IE", Me.RodoVeiculoProprietarioIE(1).ToString)
                objGravaXML.WriteElementString("UF", Me.RodoVeiculoProprietarioUF(1).ToString)
                objGravaXML.WriteElementString("tpProp", Me.RodoVeiculoProprietarioTipo(1).ToString)
                objGravaXML.WriteEndElement()
            End If
            ' condutor sits inside veicTracao, after prop and before tpRod.
            objGravaXML.WriteStartElement("condutor")
            objGravaXML.WriteElementString("xNome", mvarRodoVeiculoMotorista)
            objGravaXML.WriteElementString("CPF", mvarRodoVeiculoMotoristaCPF)
            objGravaXML.WriteEndElement()

            ' A value other than 0 gets a leading "0", so a stored 3 becomes "03"; the 0 case goes
            ' through Format with the "06" pattern instead.
            If Me.RodoVeiculoTipoRodado(1).ToString = "0" Then
                objGravaXML.WriteElementString("tpRod", Format(Me.RodoVeiculoTipoRodado(1).ToString, "06"))
            Else
                objGravaXML.WriteElementString("tpRod", "0" & Me.RodoVeiculoTipoRodado(1).ToString)
            End If

            objGravaXML.WriteElementString("tpCar", Format(Me.RodoVeiculoTipoCarroceria(1), "00"))
            objGravaXML.WriteElementString("UF", Me.RodoVeiculoUF(1).ToString)
            ' This closes veicTracao.
            objGravaXML.WriteEndElement()
            ' When the vehicles fill the slots in order, the end element after the last vehicle
            ' written closes rodo: here with no second vehicle, below with a second but no third,
            ' or after the third.
            If mvarRodoVeiculoCodigo(2) = 0 Then
                objGravaXML.WriteEndElement()
            End If
            If mvarRodoVeiculoCodigo(2) > 0 Then
                objGravaXML.WriteStartElement("veicReboque")
                objGravaXML.WriteElementString("cInt", mvarRodoVeiculoCodigo(2))
                objGravaXML.WriteElementString("placa", mvarRodoVeiculoPlaca(2))
                objGravaXML.WriteElementString("RENAVAM", mvarRodoVeiculoRenavam(2))
                objGravaXML.WriteElementString("tara", mvarRodoVeiculoTara(2))
                objGravaXML.WriteElementString("capKG", mvarRodoVeiculoCapacidadeKG(2))
                objGravaXML.WriteElementString("capM3", mvarRodoVeiculoCapacidadeM3(2))
                If mvarRodoVeiculoProprietarioRNTRC(2) <> "" Then
                    objGravaXML.WriteStartElement("prop")
                    If Len(Me.RodoVeiculoProprietarioCNPJ(2)) > 11 Then
                        objGravaXML.WriteElementString("CNPJ", Me.RodoVeiculoProprietarioCNPJ(2).ToString)
                    Else
                        objGravaXML.WriteElementString("CPF", Me.RodoVeiculoProprietarioCNPJ(2).ToString)
                    End If
                    objGravaXML.WriteElementString("RNTRC", Me.RodoVeiculoProprietarioRNTRC(2).ToString)
                    objGravaXML.WriteElementString("xNome", Me.RodoVeiculoProprietarioNome(2).ToString)
                    objGravaXML.WriteElementString("IE", Me.RodoVeiculoProprietarioIE(2).ToString)
                    objGravaXML.WriteElementString("UF", Me.RodoVeiculoProprietarioUF(2).ToString)
                    objGravaXML.WriteElementString("tpProp", Me.RodoVeiculoProprietarioTipo(2).ToString)
                    objGravaXML.WriteEndElement()
                End If

                objGravaXML.WriteElementString("tpCar", Format(Me.RodoVeiculoTipoCarroceria(2), "00"))
                objGravaXML.WriteElementString("UF", Me.RodoVeiculoUF(2).ToString)
                objGravaXML.WriteEndElement()

                If mvarRodoVeiculoCodigo(3) = 0 Then
                    objGravaXML.WriteEndElement()
                End If
            End If

            ' The third vehicle is written as a second veicReboque; its two ends close that
            ' veicReboque and then rodo.
            If mvarRodoVeiculoCodigo(3) > 0 Then
                objGravaXML.WriteStartElement("veicReboque")
                objGravaXML.WriteElementString("cInt", mvarRodoVeiculoCodigo(3))
                objGravaXML.WriteElementString("placa", mvarRodoVeiculoPlaca(3))
                objGravaXML.WriteElementString("RENAVAM", mvarRodoVeiculoRenavam(3))
                objGravaXML.WriteElementString("tara", mvarRodoVeiculoTara(3))
                objGravaXML.WriteElementString("capKG", mvarRodoVeiculoCapacidadeKG(3))
                objGravaXML.WriteElementString("capM3", mvarRodoVeiculoCapacidadeM3(3))
                If mvarRodoVeiculoProprietarioRNTRC(3) <> "" Then
                    objGravaXML.WriteStartElement("prop")
                    If Len(Me.RodoVeiculoProprietarioCNPJ(3)) > 11 Then
                        objGravaXML.WriteElementString("CNPJ", Me.RodoVeiculoProprietarioCNPJ(3).ToString)
                    Else
                        objGravaXML.WriteElementString("CPF", Me.RodoVeiculoProprietarioCNPJ(3).ToString)
                    End If
                    objGravaXML.WriteElementString("RNTRC", Me.RodoVeiculoProprietarioRNTRC(3).ToString)
                    objGravaXML.WriteElementString("xNome", Me.RodoVeiculoProprietarioNome(3).ToString)
                    objGravaXML.WriteElementString("IE", Me.RodoVeiculoProprietarioIE(3).ToString)
                    objGravaXML.WriteElementString("UF", Me.RodoVeiculoProprietarioUF(3).ToString)
                    objGravaXML.WriteElementString("tpProp", Me.RodoVeiculoProprietarioTipo(3).ToString)
                    objGravaXML.WriteEndElement()
                End If

                objGravaXML.WriteElementString("tpCar", Format(Me.RodoVeiculoTipoCarroceria(3), "00"))
                objGravaXML.WriteElementString("UF", Me.RodoVeiculoUF(3).ToString)
                objGravaXML.WriteEndElement()
                objGravaXML.WriteEndElement()
            End If


            ' This closes infModal.
            objGravaXML.WriteEndElement()

            objGravaXML.WriteStartElement("infDoc")

            objGravaXML.WriteStartElement("infMunDescarga")
            ' The unloading municipality is the manifest's destination city from CarregaCampos;
            ' all CT-es below are listed under this one municipality.
            objGravaXML.WriteElementString("cMunDescarga", Me.mvarMDFeCodigoMunicipioDestino)
            objGravaXML.WriteElementString("xMunDescarga", Me.mvarMDFeMunicipioDestino)


            Dim ds As New DataSet
            Dim da As SqlClient.SqlDataAdapter
            Dim db As New Banco.DB
            Dim sql As String

            ' The keys are queried again with the same filter as in CarregaCampos, so the infCTe
            ' list matches the keys loaded into Ctes.
            sql = " SELECT cteChave FROM cConhecimento "
            sql = sql & "INNER JOIN dManifestoCTE ON cConhecimento.ctrCodigo = dManifestoCTE.cteCodigo "
            sql = sql & "WHERE cteChave is not null AND len(cteChave)>40 AND dManifestoCTE.manCodigo = " & Codigo
            da = db.ExecutaSelect(sql)
            da.Fill(ds)
            Dim ultimoCTe As Integer
            Dim nCTe As Integer
            ultimoCTe = ds.Tables(0).Rows.Count - 1

            ' With no rows, ultimoCTe is -1 and the loop body never runs.
            For nCTe = 0 To ultimoCTe
                objGravaXML.WriteStartElement("infCTe")
                objGravaXML.WriteElementString("chCTe", ds.Tables(0).Rows(nCTe).Item("cteChave"))
                objGravaXML.WriteStartElement("infUnidTransp")
                ' Each infCTe gets the same fixed infUnidTransp values.
                objGravaXML.WriteElementString("tpUnidTransp", "7")
                objGravaXML.WriteElementString("idUnidTransp", "0")
                objGravaXML.WriteElementString("qtdRat", "0")
                objGravaXML.WriteEndElement()
                objGravaXML.WriteEndElement()
            Next
            ' The first end closes infMunDescarga and the second closes infDoc.
            objGravaXML.WriteEndElement()

            objGravaXML.WriteEndElement()

            ' seg names the emitter as responsible for the insurance and carries the insurer,
            ' policy and averbacao numbers.
            objGravaXML.WriteStartElement("seg")
            objGravaXML.WriteStartElement("infResp")
            objGravaXML.WriteElementString("respSeg", "1")
            objGravaXML.WriteElementString("CNPJ", Me.EmitenteCNPJ)
            objGravaXML.WriteEndElement()

            objGravaXML.WriteStartElement("infSeg")
            objGravaXML.WriteElementString("xSeg", Me.EmitenteSeguradora)
            objGravaXML.WriteElementString("CNPJ", Me.EmitenteCNPJSeguradora)
            objGravaXML.WriteEndElement()

            objGravaXML.WriteElementString("nApol", Me.EmitenteApolice)

            Dim ds3 As New DataSet
            Dim da3 As SqlClient.SqlDataAdapter
            Dim db3 As New Banco.DB
            Dim sql3 As String

            ' One nAver element is written per CT-e that has both a key longer than 40 characters
            ' and a non-null averbacao.
            sql3 = " SELECT ctrAverbacao FROM cConhecimento "
            sql3 = sql3 & "INNER JOIN dManifestoCTE ON cConhecimento.ctrCodigo = dManifestoCTE.cteCodigo "
            sql3 = sql3 & "WHERE cteChave is not null "
            sql3 = sql3 & "AND ctrAverbacao is not null "
            sql3 = sql3 & "AND len(cteChave)>40 AND dManifestoCTE.manCodigo = " & Codigo
            da3 = db3.ExecutaSelect(sql3)
            da3.Fill(ds3)
            Dim ultimaAverbacao As Integer
            Dim nAverbacao As Integer
            ultimaAverbacao = ds3.Tables(0).Rows.Count - 1
            nAverbacao = 0
            Do Until nAverbacao > ultimaAverbacao
                objGravaXML.WriteElementString("nAver", ds3.Tables(0).Rows(nAverbacao).Item("ctrAverbacao"))
                nAverbacao = nAverbacao + 1
            Loop
            ' nAverbacao is still 0 only when no CT-e has an averbacao number. In that case the fixed
            ' value "999" is written so that nAver is never absent.
            If nAverbacao = 0 Then objGravaXML.WriteElementString("nAver", "999")

            ' This closes seg.
            objGravaXML.WriteEndElement()

            objGravaXML.WriteStartElement("tot")
            ' After the For loop, nCTe holds one past the last index, which is the number of infCTe
            ' written. Three rows run 0 to 2 and leave nCTe at 3, and no rows leave it at 0.
            objGravaXML.WriteElementString("qCTe", nCTe)
            ' ValorCarga 1234.5 is written as "1234.50" and PesoTotal 1500 as "1500.0000", with a
            ' point as separator whatever the culture.
            objGravaXML.WriteElementString("vCarga", FormataNumero(Me.ValorCarga, 2))
            objGravaXML.WriteElementString("cUnid", "01")
            objGravaXML.WriteElementString("qCarga", FormataNumero(Me.PesoTotal, 4))
            objGravaXML.WriteEndElement()

            objGravaXML.WriteStartElement("infAdic")
            ' ToString relies on CarregaCampos having assigned the field; its "" & concatenation
            ' leaves an empty string rather than Nothing.
            objGravaXML.WriteElementString("infAdFisco", mvarMDFeInfAdFisco.ToString)
            objGravaXML.WriteEndElement()
            ' infRespTec is written with the same fixed values for every manifest.
            objGravaXML.WriteStartElement("infRespTec")
            objGravaXML.WriteElementString("CNPJ", "11222333000181")
            objGravaXML.WriteElementString("xContato", "FULANO")
            objGravaXML.WriteElementString("email", "suporte@empresa.example")
            objGravaXML.WriteElementString("fone", "11900000000")
            objGravaXML.WriteEndElement()

            ' This closes infMDFe, so infMDFeSupl becomes its sibling inside the root.
            objGravaXML.WriteEndElement()
            objGravaXML.WriteStartElement("infMDFeSupl")
            objGravaXML.WriteStartElement("qrCodMDFe")
            Dim sChaveQrcode As String
            ' The QR code text carries the key and a fixed tpAmb of 1.
            sChaveQrcode = "https://dfe-portal.svrs.rs.gov.br/mdfe/qrCode?chMDFe=" & MDFeChave & "&tpAmb=1"
            ' WriteCData keeps the & separators of the query string unescaped in the file.
            objGravaXML.WriteCData(sChaveQrcode)
            objGravaXML.WriteEndElement()
            objGravaXML.WriteEndElement()

            objGravaXML.WriteEndElement() ''Final MDF
            ' Close flushes and releases the file, which must happen before the file is loaded
            ' again below.
            objGravaXML.Close()

            Me.MsgErro = String.Empty
            Me.Retorno = Me.MDFeChave
            Dim objmdfe As New Xml.XmlDocument
            ' The file just written is parsed again, so the stored text is the XmlDocument
            ' serialization of it.
            objmdfe.Load(CaminhoDeGravacaoMDFe & "\MDFe" & chave & ".xml")
            Dim dbc As New Banco.DB
            Dim _dataHoraAutorizado As Date
            Dim sqlgrava As String
            _dataHoraAutorizado = Now
            ' Single quotes are doubled so the XML and the key fit inside the SQL string literals.
            sqlgrava = " UPDATE cManifesto SET xmlgerado = '" & Replace(objmdfe.OuterXml, "'", "''") & "', chaveMDFe ='" & Replace(chave, "'", "''") & "'"
            sqlgrava = sqlgrava & " WHERE manCodigo = " & Codigo
            dbc.ExecutaComando(sqlgrava)
            ' A second UPDATE stamps MDFeDataAutorizacao with the database server's clock at
            ' generation time.
            sqlgrava = " UPDATE cManifesto SET MDFeDataAutorizacao = getdate() "
            sqlgrava = sqlgrava & " WHERE manCodigo = " & Codigo
            dbc.ExecutaComando(sqlgrava)
        Catch ex As Exception
            ' The writer is closed on this path too. The method returns normally, and only MsgErro
            ' shows that something failed.
            objGravaXML.Close()
            ' Retorno keeps whatever it held when the exception happened, possibly the "" set at
            ' the start of Try.
            Me.MsgErro = ex.Message
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Builds the access key from the loaded fields and sets MDFeDigitoVerificadorChave as a side
    ''' effect. With a two-digit state code and a 14-digit CNPJ the parts are 2 + 2 + 2 + 14 + 2 + 3
    ''' + 9 + 1 + 8 = 43 characters, and a one-digit check digit makes 44.
    ''' </summary>
    Public Function GeraChave() As String
        Dim chave As String
        chave = Me.EmitenteUFIBGE
        ' Mid from position 3 of a four-digit year keeps its last two digits.
        chave = chave & Mid(Year(MDFeDataEmissao), 3, 4)
        chave = chave & Format(Month(Me.MDFeDataEmissao), "00")
        chave = chave & Me.EmitenteCNPJ
        chave = chave & "58"
        chave = chave & Format(Me.MDFeSerie, "000")
        chave = chave & Format(Me.MDFeNumero, "000000000")
        chave = chave & "1"
        ' The last eight digits repeat MDFeNumero with the same padding that GerarXML writes as
        ' cMDF.
        chave = chave & Format(MDFeNumero, "00000000")
        ' The check digit is computed over the 43 characters built so far, so any change to the
        ' parts above changes it.
        Me.MDFeDigitoVerificadorChave = funcoesNfe.modulo11(chave)
        chave = chave & Me.MDFeDigitoVerificadorChave.ToString
        Return chave
    End Function

    ''' <summary>
    ''' Formats Numero with a point as decimal separator and QtdeCasas decimals from 1 to 4; any
    ''' other QtdeCasas leaves fmt empty.
    ''' </summary>
    Public Function FormataNumero(ByVal Numero As Double, ByVal QtdeCasas As Integer) As String
        Dim fmt$
        Dim strNumero$
        fmt = ""
        If QtdeCasas = 1 Then
            fmt = "0"
        ElseIf QtdeCasas = 2 Then
            fmt = "00"
        ElseIf QtdeCasas = 3 Then
            fmt = "000"
        ElseIf QtdeCasas = 4 Then
            fmt = "0000"
        End If
        ' The pattern has no group separator, so the only comma the current culture can produce is
        ' the decimal one, and the Replace below touches only that. For example 3.5 with 2
        ' decimals gives "3,50" under a comma culture and then "3.50".
        strNumero = Numero.ToString("0." & fmt)
        strNumero = Replace(strNumero, ",", ".")
        Return strNumero
    End Function

    ''' <summary>
    ''' Selects the certificate by NumeroCertificado and signs the element named by sTag. Retorno
    ''' receives whatever CertificadoDigital.AssinarMDFe returns.
    ''' </summary>
    Public Sub Assinar(ByVal Arquivo As String, ByVal NumeroCertificado As String, ByVal sTag As String, ByVal iCodigoMDFe As Integer) Implements iMDFe.Assinar
        Dim cert As X509Certificate2
        cert = CertificadoDigital.SelecionarCertificado(NumeroCertificado)
        Me.Retorno = CertificadoDigital.AssinarMDFe(Arquivo, cert, sTag, iCodigoMDFe)
    End Sub


    ''' <summary>
    ''' Validates arquivo against one XSD in the MDF-e namespace. The outcome is reported only
    ''' through Retorno, and callers compare it with the exact success text below.
    ''' </summary>
    Public Sub ValidarMDFe(ByVal arquivo As String, ByVal SchemaNf As String) Implements iMDFe.ValidarMDFe
        Dim doc As XmlDocument = New XmlDocument
        ' With no resolver the loader fetches no external DTDs or entities while reading the file.
        doc.XmlResolver = Nothing
        doc.Load(arquivo)
        Dim stm As System.IO.Stream = New System.IO.MemoryStream
        ' The document is saved to memory and the stream is rewound, because the validating reader
        ' reads from stm; without Position = 0 it would start at the end and see nothing.
        doc.Save(stm)
        stm.Flush()
        stm.Position = 0

        Dim Erro As String = ""
        If Not doc Is Nothing Then
            ' Only the schema file is checked for existence; a missing or malformed XML file
            ' already throws at doc.Load above, out of this method.
            If System.IO.File.Exists(SchemaNf) = True Then

                Dim readerLeitor As New System.IO.StreamReader(stm)
                Dim readerTexto As New Xml.XmlTextReader(readerLeitor)
                Dim validatingReader As New Xml.XmlValidatingReader(readerTexto)
                Dim collectionSchemasNf As New Schema.XmlSchemaCollection
                ' The schema is registered under the MDF-e namespace, so only elements in that
                ' namespace are checked against it.
                collectionSchemasNf.Add("http://www.portalfiscal.inf.br/mdfe", SchemaNf)
                validatingReader.Schemas.Add(collectionSchemasNf)
                AddHandler validatingReader.ValidationEventHandler, AddressOf reader_ValidationEventHandler
                ' ValidaXML.Erro is reset here, so a message left by an earlier validation cannot
                ' count as a failure of this one.
                ValidaXML.Erro = ""

                Try
                    ' Reading to the end drives validation; each error raises the handler instead
                    ' of stopping the read.
                    While validatingReader.Read()
                    End While
                Catch exp As Exception
                    ' An exception during reading, for example from malformed XML, is recorded as
                    ' the validation error.
                    ValidaXML.Erro = exp.Message
                End Try
                validatingReader.Close()
                If ValidaXML.Erro <> "" Then
                    Me.Retorno = "Resultado da validação " & ControlChars.CrLf & ControlChars.CrLf
                    Me.Retorno = Me.Retorno & ValidaXML.Erro
                    Me.Retorno = Me.Retorno & ControlChars.CrLf & "...Fim da validação"
                Else
                    ' Encerramento, Encerramento2 and CancelarMDFe compare Retorno with this
                    ' exact text, so changing it stops them from transmitting.
                    Me.Retorno = "Arquivo Validado Com Sucesso!"
                End If
            Else
                Me.Retorno = "Documento XML inválido ou arquivo do Schema não foi encontrado."
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each event overwrites ValidaXML.Erro, so when several errors occur only the last message
    ''' reaches Retorno.
    ''' </summary>
    Private Sub reader_ValidationEventHandler(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        ValidaXML.Erro = args.Exception.Message
    End Sub

    ''' <summary>
    ''' Writes, signs, validates and sends the closing event (tpEvento 110112) for ChaveMDF.
    ''' CarregaCampos runs first because the event takes the state code, CNPJ, ambiente, closing
    ''' state and destination city from the loaded fields.
    ''' </summary>
    Public Sub Encerramento(ByVal nCertificado As String, iCodigo As Integer, ByVal nProtocolo As String, ByVal ChaveMDF As String) Implements iMDFe.Encerramento
        Dim arquivo As String
        Dim CaminhoDeGravacaoMDFe As String
        CaminhoDeGravacaoMDFe = "C:\Program Files\VALMENO\MDFe\encerrados"
        If Not System.IO.Directory.Exists(CaminhoDeGravacaoMDFe) Then System.IO.Directory.CreateDirectory(CaminhoDeGravacaoMDFe)
        Me.CarregaCampos(iCodigo)
        Dim Diretorio As String
        Diretorio = "C:\Program Files\VALMENO"

        ' The unsigned file is enc followed by the key; the signing step is expected to produce
        ' the same name with _Assinado, which is read back below.
        arquivo = CaminhoDeGravacaoMDFe & "\enc" & ChaveMDF & ".xml"
        Dim ID As String
        ' "ID", the event type, the 44-character key and the sequence "01" make a 54-character Id.
        ID = "ID" & "110112" & ChaveMDF & "01"

        ' As in GerarXML, the writer is created before Try, so a failure to open the file
        ' propagates to the caller.
        Dim objGravaXML As New Xml.XmlTextWriter(arquivo, Nothing)
        Try
            Me.Retorno = ""
            objGravaXML.WriteStartDocument()
            objGravaXML.WriteStartElement("eventoMDFe", "http://www.portalfiscal.inf.br/mdfe")
            objGravaXML.WriteAttributeString("versao", "3.00")
            objGravaXML.WriteStartElement("infEvento")
            objGravaXML.WriteAttributeString("Id", ID)
            objGravaXML.WriteElementString("cOrgao", Me.EmitenteUFIBGE)
            objGravaXML.WriteElementString("tpAmb", Me.MDFeAmbiente)
            objGravaXML.WriteElementString("CNPJ", EmitenteCNPJ)
            objGravaXML.WriteElementString("chMDFe", ChaveMDF)
            Dim _dataHora As Date
            Dim _dhEvento As String
            _dataHora = Now

            ' This event uses a fixed offset of -03:00, as GerarXML does.
            _dhEvento = Format(_dataHora, "yyyy-MM-dd") & "T" & Format(_dataHora, "HH:mm:ss") & "-03:00"
            objGravaXML.WriteElementString("dhEvento", _dhEvento)
            objGravaXML.WriteElementString("tpEvento", "110112")
            ' The sequence is always "01", matching the suffix of the Id above.
            objGravaXML.WriteElementString("nSeqEvento", "01")

            objGravaXML.WriteStartElement("detEvento")
            objGravaXML.WriteAttributeString("versaoEvento", "3.00")
            objGravaXML.WriteStartElement("evEncMDFe")
            objGravaXML.WriteElementString("descEvento", "Encerramento")
            objGravaXML.WriteElementString("nProt", nProtocolo)
            ' Only the date part is written, with month and day padded to two digits, so the
            ' seventh day of the third month ends in "-03-07".
            objGravaXML.WriteElementString("dtEnc", Year(_dataHora) & "-" & Format(Month(_dataHora), "00") & "-" & Format(Microsoft.VisualBasic.Day(_dataHora), "00"))
            ' This is the destination state's IBGE code from CarregaCampos. It stays empty, as
            ' Limpar left it, when the destination city has no state.
            objGravaXML.WriteElementString("cUF", Me.MDFeUFCodigoEncerramento)
            ' The closing municipality is the manifest's destination city code, or "" when that
            ' city has no IBGE code.
            objGravaXML.WriteElementString("cMun", Me.MDFeCodigoMunicipioDestino)

            objGravaXML.WriteEndElement()

            objGravaXML.WriteEndElement()

            ' The three ends close evEncMDFe, detEvento and infEvento; Close then ends the open
            ' eventoMDFe root.
            objGravaXML.WriteEndElement()
            objGravaXML.Close()

            Me.MsgErro = String.Empty
            ' This Retorno is temporary; ValidarMDFe overwrites it before the comparison below.
            Me.Retorno = "MDFe Encerrado"

            ' The signature is applied to the infEvento element, the same tag named in the Id.
            Call CertificadoDigital.AssinarMDFeEncerramento(arquivo, CertificadoDigital.SelecionarCertificado(nCertificado), "infEvento", iCodigo)

            ' From here on arquivo holds the signed file path.
            arquivo = CaminhoDeGravacaoMDFe + "\enc" + ChaveMDF + "_Assinado.xml"

            ' The signed file must exist at this path when signing returns; if not, OpenText
            ' throws and the Catch records the message in MsgErro.
            Dim arquivoXmlAssinado As System.IO.StreamReader = System.IO.File.OpenText(arquivo)
            Dim str_ArquivoXml As String = arquivoXmlAssinado.ReadToEnd()
            arquivoXmlAssinado.Close()

            Dim doc As New System.Xml.XmlDocument()
            doc.PreserveWhitespace = True ' isso aqui é muito importante para validacao
            doc.LoadXml(str_ArquivoXml)
            Dim root As XmlNode
            ' The root of the signed document is sent as it is; PreserveWhitespace keeps the text
            ' byte-for-byte as signed.
            root = doc.DocumentElement

            ' Validation must be the last thing to set Retorno before the comparison below.
            Me.ValidarMDFe(arquivo, Diretorio & "\MDFe\Schemas\eventoMDFe_v3.00.xsd")

            If Me.Retorno = "Arquivo Validado Com Sucesso!" Then
                'Aqui vai o codigo de envio para Transmissão.
                Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
                certificado = CertificadoDigital.SelecionarCertificado(nCertificado)

                Dim mdfeEnv As New mdfeRecepcaoEvento.MDFeRecepcaoEvento
                Dim CabMsg As New mdfeRecepcaoEvento.mdfeCabecMsg

                ' The SOAP header carries the emitter's state code and the 3.00 data version.
                CabMsg.cUF = Me.EmitenteUFIBGE
                CabMsg.versaoDados = "3.00"
                mdfeEnv.mdfeCabecMsgValue = CabMsg

                Dim Env As System.Xml.XmlElement
                ' The certificate is attached to the service client for the TLS connection.
                mdfeEnv.ClientCertificates.Add(certificado)
                Env = mdfeEnv.mdfeRecepcaoEvento(root)
                'Aqui o código da transmissao.
                For Each node As XmlNode In Env
                    If node.Name = "infEvento" Then
                        For Each childnode As XmlNode In node.ChildNodes
                            ' SefazStatus takes the answer's cStat, and SefazMotivo carries the
                            ' response text.
                            If childnode.Name = "cStat" Then SefazStatus = childnode.InnerText
                            If childnode.Name = "dhRegEvento" Then SefazDataHoraRecibo = childnode.InnerText
                            If childnode.Name = "nProt" Then SefazNumeroProtocolo = childnode.InnerText
                            If childnode.Name = "xMotivo" Then SefazMotivo = childnode.InnerText
                        Next
                    End If
                Next
                ' Only an event registered (135) closes the manifest; a rejection leaves its reason.
                If SefazStatus = "135" Then
                    Dim dba As New Banco.DB
                    ' StatusMDFE 5 is the same value ConsultaSituacao writes for a manifest
                    ' reported as closed.
                    dba.ExecutaComando("UPDATE cManifesto SET StatusMDFE = 5 WHERE manCodigo = " & iCodigo)
                    Me.Retorno = "MDFe Encerrado"
                Else
                    Me.Retorno = SefazMotivo
                End If
            Else
                ' On a failed validation the validation text is copied to MsgErro and nothing is
                ' sent; Retorno keeps the same text.
                MsgErro = Me.Retorno
            End If

        Catch ex As Exception
            ' After an exception Retorno keeps whatever it held at that moment, which can be the
            ' interim "MDFe Encerrado".
            MsgErro = ex.Message
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Closes a manifest from argument values alone, without CarregaCampos, so it does not depend
    ''' on the shared fields. tpAmb is fixed at 1, the header cUF is codIBGEOrgao, and a registered
    ''' event changes Retorno only, with no update to cManifesto.
    ''' </summary>
    Public Sub Encerramento2(ByVal nCertificado As String, CNPJ As String, codIBGEEstado As String,
                             codIBGEOrgao As String, codIBGEMunicipio As String, ByVal nProtocolo As String, ByVal ChaveMDF As String) Implements iMDFe.Encerramento2

        Dim arquivo As String
        Dim CaminhoDeGravacaoMDFe As String
        CaminhoDeGravacaoMDFe = "C:\Program Files\VALMENO\MDFe\encerrados"
        If Not System.IO.Directory.Exists(CaminhoDeGravacaoMDFe) Then System.IO.Directory.CreateDirectory(CaminhoDeGravacaoMDFe)
        Dim Diretorio As String
        Diretorio = "C:\Program Files\VALMENO"

        ' Same file names as Encerramento, so a closing run for the same key by either method
        ' overwrites the other's files.
        arquivo = CaminhoDeGravacaoMDFe & "\enc" & ChaveMDF & ".xml"
        Dim ID As String
        ID = "ID" & "110112" & ChaveMDF & "01"

        Dim objGravaXML As New Xml.XmlTextWriter(arquivo, Nothing)
        Try
            Me.Retorno = ""
            objGravaXML.WriteStartDocument()
            objGravaXML.WriteStartElement("eventoMDFe", "http://www.portalfiscal.inf.br/mdfe")
            objGravaXML.WriteAttributeString("versao", "3.00")
            objGravaXML.WriteStartElement("infEvento")
            objGravaXML.WriteAttributeString("Id", ID)
            objGravaXML.WriteElementString("cOrgao", codIBGEOrgao)
            objGravaXML.WriteElementString("tpAmb", 1)
            objGravaXML.WriteElementString("CNPJ", CNPJ)
            objGravaXML.WriteElementString("chMDFe", ChaveMDF)
            Dim _dataHora As Date
            Dim _dhEvento As String
            _dataHora = Now

            _dhEvento = Format(_dataHora, "yyyy-MM-dd") & "T" & Format(_dataHora, "HH:mm:ss") & "-03:00"
            objGravaXML.WriteElementString("dhEvento", _dhEvento)
            objGravaXML.WriteElementString("tpEvento", "110112")
            objGravaXML.WriteElementString("nSeqEvento", "01")

            objGravaXML.WriteStartElement("detEvento")
            objGravaXML.WriteAttributeString("versaoEvento", "3.00")
            objGravaXML.WriteStartElement("evEncMDFe")
            objGravaXML.WriteElementString("descEvento", "Encerramento")
            objGravaXML.WriteElementString("nProt", nProtocolo)
            objGravaXML.WriteElementString("dtEnc", Year(_dataHora) & "-" & Format(Month(_dataHora), "00") & "-" & Format(Microsoft.VisualBasic.Day(_dataHora), "00"))
            objGravaXML.WriteElementString("cUF", codIBGEEstado)
            objGravaXML.WriteElementString("cMun", codIBGEMunicipio)

            objGravaXML.WriteEndElement()

            objGravaXML.WriteEndElement()

            objGravaXML.WriteEndElement()
            objGravaXML.Close()

            Me.MsgErro = String.Empty
            Me.Retorno = "MDFe Encerrado"

            ' This uses the AssinarMDFeEncerramento2 variant, which takes no manifest code.
            Call CertificadoDigital.AssinarMDFeEncerramento2(arquivo, CertificadoDigital.SelecionarCertificado(nCertificado), "infEvento")

            arquivo = CaminhoDeGravacaoMDFe + "\enc" + ChaveMDF + "_Assinado.xml"

            Dim arquivoXmlAssinado As System.IO.StreamReader = System.IO.File.OpenText(arquivo)
            Dim str_ArquivoXml As String = arquivoXmlAssinado.ReadToEnd()
            arquivoXmlAssinado.Close()

            Dim doc As New System.Xml.XmlDocument()
            doc.PreserveWhitespace = True ' isso aqui é muito importante para validacao
            doc.LoadXml(str_ArquivoXml)
            Dim root As XmlNode
            root = doc.DocumentElement

            Me.ValidarMDFe(arquivo, Diretorio & "\MDFe\Schemas\eventoMDFe_v3.00.xsd")

            If Me.Retorno = "Arquivo Validado Com Sucesso!" Then
                'Aqui vai o codigo de envio para Transmissão.
                Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
                certificado = CertificadoDigital.SelecionarCertificado(nCertificado)

                Dim mdfeEnv As New mdfeRecepcaoEvento.MDFeRecepcaoEvento
                Dim CabMsg As New mdfeRecepcaoEvento.mdfeCabecMsg

                CabMsg.cUF = codIBGEOrgao
                CabMsg.versaoDados = "3.00"
                mdfeEnv.mdfeCabecMsgValue = CabMsg

                Dim Env As System.Xml.XmlElement
                mdfeEnv.ClientCertificates.Add(certificado)
                Env = mdfeEnv.mdfeRecepcaoEvento(root)
                'Aqui o código da transmissao.
                For Each node As XmlNode In Env
                    If node.Name = "infEvento" Then
                        For Each childnode As XmlNode In node.ChildNodes
                            If childnode.Name = "cStat" Then SefazStatus = childnode.InnerText
                            If childnode.Name = "dhRegEvento" Then SefazDataHoraRecibo = childnode.InnerText
                            If childnode.Name = "nProt" Then SefazNumeroProtocolo = childnode.InnerText
                            If childnode.Name = "xMotivo" Then SefazMotivo = childnode.InnerText
                        Next
                    End If
                Next

                ' Only Retorno reports the result here; the manifest row keeps its status.
                If SefazStatus = "135" Then
                    Me.Retorno = "MDFe Encerrado"
                Else
                    Me.Retorno = SefazMotivo
                End If
            Else
                MsgErro = Me.Retorno
            End If

        Catch ex As Exception
            MsgErro = ex.Message
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Builds, signs, validates and sends the cancellation event (tpEvento 110111) for ChaveMDF,
    ''' then sets StatusMDFE to 4 when the event is registered.
    ''' </summary>
    Public Sub CancelarMDFe(ByVal nCertificado As String, iCodigo As Integer, ByVal nProtocolo As String, ByVal ChaveMDF As String) Implements iMDFe.CancelarMDFe
        Dim arquivo As String
        Dim CaminhoDeGravacaoMDFe As String
        CaminhoDeGravacaoMDFe = "C:\Program Files\VALMENO\MDFe\cancelados"
        If Not System.IO.Directory.Exists(CaminhoDeGravacaoMDFe) Then System.IO.Directory.CreateDirectory(CaminhoDeGravacaoMDFe)
        Me.CarregaCampos(iCodigo)
        Dim Diretorio As String
        ' Windows paths ignore case, so this is the same folder as the VALMENO paths used
        ' elsewhere.
        Diretorio = "C:\Program Files\Valmeno"

        ' The unsigned file is can followed by the key, in the cancelados folder.
        arquivo = CaminhoDeGravacaoMDFe & "\can" & ChaveMDF & ".xml"
        Dim ID As String
        ' "ID", type 110111, the 44-character key and "01" make a 54-character Id.
        ID = "ID" & "110111" & ChaveMDF & "01"

        Dim objGravaXML As New Xml.XmlTextWriter(arquivo, Nothing)
        Try
            Me.Retorno = ""
            objGravaXML.WriteStartDocument()
            objGravaXML.WriteStartElement("eventoMDFe", "http://www.portalfiscal.inf.br/mdfe")
            objGravaXML.WriteAttributeString("versao", "3.00")

            objGravaXML.WriteStartElement("infEvento")
            objGravaXML.WriteAttributeString("Id", ID)

            objGravaXML.WriteElementString("cOrgao", Me.EmitenteUFIBGE)
            objGravaXML.WriteElementString("tpAmb", Me.MDFeAmbiente)
            objGravaXML.WriteElementString("CNPJ", EmitenteCNPJ)
            objGravaXML.WriteElementString("chMDFe", ChaveMDF)
            Dim _dataHora As Date
            Dim _dhEvento As String
            _dataHora = Now

            _dhEvento = Format(_dataHora, "yyyy-MM-dd") & "T" & Format(_dataHora, "HH:mm:ss") & "-03:00"

            objGravaXML.WriteElementString("dhEvento", _dhEvento)
            objGravaXML.WriteElementString("tpEvento", "110111")
            objGravaXML.WriteElementString("nSeqEvento", "01")
            'Define a versão do XML que esta sendo gerado 
            objGravaXML.WriteStartElement("detEvento")
            objGravaXML.WriteAttributeString("versaoEvento", "3.00")
            objGravaXML.WriteStartElement("evCancMDFe")
            objGravaXML.WriteElementString("descEvento", "Cancelamento")
            objGravaXML.WriteElementString("nProt", nProtocolo)
            ' The justification text is the same fixed phrase for every cancellation.
            objGravaXML.WriteElementString("xJust", "Erro de Digitacao")
            objGravaXML.WriteEndElement()

            objGravaXML.WriteEndElement()

            objGravaXML.WriteEndElement()
            objGravaXML.Close()

            Me.MsgErro = String.Empty
            ' This interim text is replaced by ValidarMDFe before the comparison below.
            Me.Retorno = "MDFe Encerrado"

            Call CertificadoDigital.AssinarMDFeEncerramento(arquivo, CertificadoDigital.SelecionarCertificado(nCertificado), "infEvento", 849)

            arquivo = CaminhoDeGravacaoMDFe + "\can" + ChaveMDF + "_Assinado.xml"

            Dim arquivoXmlAssinado As System.IO.StreamReader = System.IO.File.OpenText(arquivo)
            Dim str_ArquivoXml As String = arquivoXmlAssinado.ReadToEnd()
            arquivoXmlAssinado.Close()

            Dim doc As New System.Xml.XmlDocument()
            doc.PreserveWhitespace = True ' isso aqui é muito importante para validacao
            doc.LoadXml(str_ArquivoXml)
            Dim root As XmlNode
            root = doc.DocumentElement

            Me.ValidarMDFe(arquivo, Diretorio & "\MDFe\Schemas\eventoMDFe_v3.00.xsd")

            If Me.Retorno = "Arquivo Validado Com Sucesso!" Then
                'Aqui vai o codigo de envio para Transmissão.
                Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
                certificado = CertificadoDigital.SelecionarCertificado(nCertificado)

                Dim mdfeEnv As New mdfeRecepcaoEvento.MDFeRecepcaoEvento
                Dim CabMsg As New mdfeRecepcaoEvento.mdfeCabecMsg

                CabMsg.cUF = Me.EmitenteUFIBGE
                CabMsg.versaoDados = "3.00"
                mdfeEnv.mdfeCabecMsgValue = CabMsg

                Dim Env As System.Xml.XmlElement
                mdfeEnv.ClientCertificates.Add(certificado)
                Env = mdfeEnv.mdfeRecepcaoEvento(root)
                'Aqui o código da transmissao.
                For Each node As XmlNode In Env
                    If node.Name = "infEvento" Then
                        For Each childnode As XmlNode In node.ChildNodes
                            If childnode.Name = "cStat" Then SefazStatus = childnode.InnerText
                            If childnode.Name = "dhRegEvento" Then SefazDataHoraRecibo = childnode.InnerText
                            If childnode.Name = "nProt" Then SefazNumeroProtocolo = childnode.InnerText
                            If childnode.Name = "xMotivo" Then SefazMotivo = childnode.InnerText
                        Next
                    End If
                Next
                Dim db As New Banco.DB
                ' Status 4 matches the value ConsultaSituacao writes for a manifest reported as
                ' cancelled; only an event registered (135) sets it.
                If SefazStatus = "135" Then db.ExecutaComando("UPDATE cManifesto SET StatusMDFE = 4 WHERE manCodigo = " & iCodigo)
                ' Retorno starts with "MDFe Cancelado" whatever cStat was, so a caller must read
                ' SefazStatus to know whether the event was registered.
                Me.Retorno = "MDFe Cancelado " & SefazMotivo
            Else
                ' On a failed validation the validation text goes to MsgErro and nothing is sent.
                Me.MsgErro = Me.Retorno
            End If
        Catch ex As Exception
            Me.MsgErro = ex.Message
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' Sends one signed MDFe file inside an enviMDFe batch to the reception service and, when the
    ''' answer is 103 with a receipt number, saves that number in cManifesto.NRecibo for
    ''' ConsultarLote.
    ''' </summary>
    Public Sub EnviaLote(ByVal EndArquivoXml As String, ByVal CodigoEstado As String, ByVal nCertificado As String, ByVal ManCodigo As Integer) Implements iMDFe.EnviaLote
        ' efetua o envio para Sefaz.

        Dim sql As String
        Dim db As New Banco.DB
        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet

        Dim cUF As String

        Dim sEndArquivoServico As String = ""

        sEndArquivoServico = "https://mdfe.svrs.rs.gov.br/ws/MDFerecepcao/MDFeRecepcao.asmx"
        cUF = CodigoEstado


        Dim fs As System.IO.StreamReader
        ' The file at EndArquivoXml is read whole as text and placed inside the batch wrapper
        ' below.
        fs = System.IO.File.OpenText(EndArquivoXml)

        Dim sXml As String
        sXml = fs.ReadToEnd()
        fs.Close()

        Dim CabCabecalho As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope""><soap12:Header><mdfeCabecMsg xmlns=""http://www.portalfiscal.inf.br/mdfe/wsdl/MdfeRecepcao""><cUF>" & cUF & "</cUF><versaoDados>3.00</versaoDados></mdfeCabecMsg></soap12:Header><soap12:Body><mdfeDadosMsg xmlns=""http://www.portalfiscal.inf.br/mdfe/wsdl/MdfeRecepcao""><enviMDFe versao=""3.00"" xmlns=""http://www.portalfiscal.inf.br/mdfe"">"
        Dim CabRodape As String = "</enviMDFe></mdfeDadosMsg></soap12:Body></soap12:Envelope>"

        ' This assignment replaces the SOAP envelope text above with a bare enviMDFe element and a
        ' fixed idLote of 4.
        CabCabecalho = "<enviMDFe versao=""3.00"" xmlns=""http://www.portalfiscal.inf.br/mdfe""><idLote>4</idLote>"
        CabRodape = "</enviMDFe>"

        Dim _Cabecalho As Xml.XmlNode
        Dim doc As System.Xml.XmlDocument
        doc = New Xml.XmlDocument
        doc.PreserveWhitespace = True
        ' The file text is placed inside enviMDFe, so it must hold the MDFe element without an XML
        ' declaration; otherwise LoadXml throws here, outside the Try, to the caller.
        doc.LoadXml(CabCabecalho & sXml & CabRodape)

        _Cabecalho = doc.DocumentElement

        Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
        ' SelecionarCertificado also runs before the Try, so its failures reach the caller.
        certificado = CertificadoDigital.SelecionarCertificado(nCertificado)

        Try
            Dim _mdfeservico As New mdfeRecepcaoLote.MDFeRecepcao
            Dim CabMsg As New mdfeRecepcaoLote.mdfeCabecMsg

            CabMsg.cUF = cUF
            CabMsg.versaoDados = "3.00"
            _mdfeservico.mdfeCabecMsgValue = CabMsg

            Dim Ret As System.Xml.XmlElement
            _mdfeservico.ClientCertificates.Add(certificado)

            ' The service returns the retMDFe answer as an XmlElement whose child nodes are read
            ' below.
            Ret = _mdfeservico.mdfeRecepcaoLote(_Cabecalho)
            ' The receipt number is cleared before parsing, so an answer without nRec leaves it
            ' empty and nothing is saved.
            SefazNumeroRecibo = ""
            For Each node As Xml.XmlNode In Ret
                If node.Name = "xMotivo" Then SefazMotivo = node.InnerText
                If node.Name = "cStat" Then Me.SefazStatus = node.InnerText
                If node.Name = "nRec" Then SefazNumeroRecibo = node.InnerText
                ' nRec is accepted both as a direct child and inside infRec.
                If node.Name = "infRec" Then
                    For Each childnode As Xml.XmlNode In node.ChildNodes
                        If childnode.Name = "nRec" Then SefazNumeroRecibo = childnode.InnerText
                    Next
                End If
            Next


            ' Both the status and a non-empty receipt are required before NRecibo is written.
            If mvarSefazStatus = "103" And SefazNumeroRecibo <> "" Then
                sql = "update cManifesto Set NRecibo='" & Replace(SefazNumeroRecibo, "'", "''") & "' WHERE manCodigo=" & ManCodigo
                db.ExecutaComando(sql)
            End If
        Catch ex As Exception
            ' The exception detail is dropped, and Retorno only reports "Erro".
            Me.Retorno = "Erro"
        End Try
    End Sub
    ''' <summary>
    ''' Asks the receipt service for the result of the batch whose receipt EnviaLote saved on the
    ''' manifest. When the answer authorizes the MDFe, or rejects it as a duplicate, the signed XML
    ''' is wrapped with the protocol into an mdfeProc, stored as XMLAutorizado, and StatusMDFe is
    ''' set to 3.
    ''' </summary>
    Public Sub ConsultarLote(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal filCodigo As Integer, ByVal LoteNumero As Integer, ByVal ManCodigo As Integer) Implements iMDFe.ConsultarLote
        Me.SefazDataHoraRecibo = ""
        Me.SefazNumeroProtocolo = ""
        Me.SefazStatus = ""
        Me.SefazMotivo = ""
        Dim sql As String
        Dim db As New Banco.DB
        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim nRecibo As String
        nRecibo = String.Empty

        ' ToString turns a null NRecibo into "", which then goes into nRec as an empty element.
        sql = "SELECT NRecibo From cManifesto WHERE manCodigo=" & ManCodigo
        da = db.ExecutaSelect(sql)
        da.Fill(ds)
        If ds.Tables(0).Rows.Count > 0 Then
            nRecibo = ds.Tables(0).Rows(0).Item("NRecibo").ToString
        End If

        '' Codigos sintegra UF     11,12,13,14,15,16,17,21,22,23,24,25,26,27,28,29,31,32,33,35,41,42,43,50,51,52,53
        ''UF	Código Nome
        ''RO	11 Rondônia
        ''AC	12 Acre
        ''AM	13 Amazonas
        ''RR	14 Roraima
        ''PA	15 Pará
        ''AP	16 Amapá
        ''TO	17 Tocantins
        ''MA	21 Maranhão
        ''PI	22 Piauí
        ''CE	23 Ceará
        ''RN	24 Rio Grande do Norte
        ''PB	25 Paraíba
        ''PE	26 Pernambuco
        ''AL	27 Alagoas
        ''SE	28 Sergipe
        ''BA	29 Bahia
        ''MG	31 Minas Gerais
        ''ES	32 Espírito Santo
        ''RJ	33 Rio de Janeiro
        ''SP	35 São Paulo
        ''PR	41 Paraná
        ''SC	42 Santa Catarina
        ''RS	43 Rio Grande do Sul
        ''MS	50 Mato Grosso do Sul
        ''MT	51 Mato Grosso
        ''GO	52 Goiás
        ''DF	53 Distrito Federal

        Dim cUF As String
        Dim sCertificado As String = ""
        Dim sArquivoXml As String

        Dim sEndArquivoServico As String = ""

        Dim sRetorno As String = ""
        Dim sRetWS As String = ""
        Dim sXmlRetorno As String = ""
        Dim sXmlProtMDFe As String = ""
        Dim sChaveMDFe As String = ""
        sEndArquivoServico = "https://mdfe.svrs.rs.gov.br/ws/MDFeRetRecepcao/MDFeRetRecepcao.asmx"
        cUF = CodigoEstado
        ' tpAmb is fixed at 1 in the request, so the Ambiente argument does not reach it.
        Dim sCabMsg As String = "<consReciMDFe xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""3.00""><tpAmb>1</tpAmb><nRec>" & nRecibo & "</nRec></consReciMDFe>"

        Dim Cabecalho As System.Xml.XmlNode
        Dim _Cabecalho As System.Xml.XmlDocument
        _Cabecalho = New System.Xml.XmlDocument
        _Cabecalho.PreserveWhitespace = True
        _Cabecalho.LoadXml(sCabMsg)
        Cabecalho = _Cabecalho.DocumentElement

        Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
        certificado = CertificadoDigital.SelecionarCertificado(nCertificado)

        Try

            Dim _mdfeservico As New mdfeRetRecepcao.MDFeRetRecepcao
            ' The endpoint is set explicitly on the client, which fixes the address for every
            ' call.
            _mdfeservico.Url = "https://mdfe.svrs.rs.gov.br/ws/MDFeRetRecepcao/MDFeRetRecepcao.asmx"
            Dim CabMsg As New mdfeRetRecepcao.mdfeCabecMsg

            CabMsg.cUF = cUF
            CabMsg.versaoDados = "3.00"
            _mdfeservico.mdfeCabecMsgValue = CabMsg

            _mdfeservico.ClientCertificates.Add(certificado)
            ' The timeout is in milliseconds, so 200000 allows 200 seconds for the answer.
            _mdfeservico.Timeout = 200000

            Dim Ret As System.Xml.XmlElement
            Ret = _mdfeservico.mdfeRetRecepcao(Cabecalho)

            Dim xmlAssinado As String

            ' Each protMDFe resets the Sefaz fields before reading its infProt, so with several
            ' protMDFe nodes the properties end up holding the last one's values.
            For Each node As System.Xml.XmlNode In Ret
                sXmlProtMDFe = ""
                sArquivoXml = ""
                If node.Name = "protMDFe" Then
                    sXmlProtMDFe = node.OuterXml
                    Me.SefazDataHoraRecibo = ""
                    Me.SefazNumeroProtocolo = ""
                    Me.SefazStatus = ""
                    Me.SefazMotivo = ""
                    sChaveMDFe = ""
                    For Each childnode As System.Xml.XmlNode In node.ChildNodes
                        ' infProt
                        If childnode.Name = "infProt" Then
                            For Each childnode2 As System.Xml.XmlNode In childnode.ChildNodes
                                If childnode2.Name = "chMDFe" Then sChaveMDFe = childnode2.InnerText
                                If childnode2.Name = "dhRecbto" Then Me.SefazDataHoraRecibo = childnode2.InnerText
                                If childnode2.Name = "nProt" Then Me.SefazNumeroProtocolo = childnode2.InnerText
                                If childnode2.Name = "xMotivo" Then Me.SefazMotivo = childnode2.InnerText
                                If childnode2.Name = "cStat" Then Me.SefazStatus = childnode2.InnerText
                            Next
                        End If
                    Next

                    ' Mid keeps the first 30 characters, so any longer reason that starts with the
                    ' duplicity text also counts as authorized.
                    If Me.SefazStatus = "100" Or (Mid(Me.SefazMotivo, 1, 30) = "Rejeição: Duplicidade de MDF-e") Then
                        ds.Clear()
                        ' Isnull turns a missing signed XML into "", in which case mdfeProc holds
                        ' only the protocol.
                        sql = "SELECT isnull(XMLAssinado,'') As XMLAssinado FROM cManifesto WHERE ManCodigo = " & ManCodigo
                        da = db.ExecutaSelect(sql)
                        da.Fill(ds)
                        If ds.Tables(0).Rows.Count > 0 Then
                            sArquivoXml = ds.Tables(0).Rows(0).Item("XMLAssinado")
                        End If
                        ds.Clear()
                        xmlAssinado = String.Empty
                        ' The wrapper is the opening mdfeProc tag, then the signed MDFe text, then
                        ' the protMDFe OuterXml, then the closing tag.
                        xmlAssinado = "<mdfeProc xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""1.00"">"
                        xmlAssinado = xmlAssinado & sArquivoXml
                        xmlAssinado = xmlAssinado & sXmlProtMDFe
                        xmlAssinado = xmlAssinado & "</mdfeProc>"
                        ' The protocol number read from infProt is stored next to the mdfeProc
                        ' text, with quotes doubled for the SQL literal.
                        sql = "Update cManifesto SET StatusMDFe=3, " &
                              "XMLAutorizado = '" & Replace(xmlAssinado, "'", "''") & "', " &
                              " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' where manCodigo=" & ManCodigo
                        db.ExecutaComando(sql)
                    Else
                        If Mid(Me.SefazMotivo, 1, 29) = "Rejeição: Duplicidade de MDF-e" And Me.SefazStatus = "204" Then
                            ds.Clear()
                            sql = "SELECT XMLAssinado FROM cManifesto WHERE manCodigo = " & ManCodigo
                            da = db.ExecutaSelect(sql)
                            da.Fill(ds)
                            If ds.Tables(0).Rows.Count > 0 Then
                                sArquivoXml = ds.Tables(0).Rows(0).Item("XMLAssinado")
                            End If
                            ds.Clear()
                            xmlAssinado = String.Empty
                            xmlAssinado = "<mdfeProc xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""1.00"">"
                            xmlAssinado = xmlAssinado & sArquivoXml
                            xmlAssinado = xmlAssinado & sXmlProtMDFe
                            xmlAssinado = xmlAssinado & "</mdfeProc>"
                            sql = "Update cManifesto SET StatusMDFe=3, " &
                                  "XMLAutorizado = '" & Replace(xmlAssinado, "'", "''") & "', " &
                                  " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' where manCodigo=" & ManCodigo
                            db.ExecutaComando(sql)
                        End If
                    End If

                End If
            Next

            ' With no protMDFe in the answer, the top-level xMotivo is used as the reason.
            If Me.SefazMotivo = "" Then
                For Each node As System.Xml.XmlNode In Ret
                    If node.Name = "xMotivo" Then Me.SefazMotivo = node.InnerText
                Next
            End If

        Catch ex As Exception
            ' Exceptions from the service call and the updates are caught here and only MsgErro
            ' reports them.
            Me.MsgErro = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Queries the current state of ChaveMdfe. When the answer's protMDFe has cStat 100, the signed
    ''' XML plus protocol is stored as XMLAutorizado and StatusMDFe is set from the text of the
    ''' answer: 4 cancelled, 5 closed, 3 authorized, 6 otherwise. There is no Try, so service and
    ''' database errors reach the caller.
    ''' </summary>
    Public Sub ConsultaSituacao(ByVal ChaveMdfe As String, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal ManCodigo As Integer) Implements iMDFe.ConsultaSituacao
        Me.SefazDataHoraRecibo = ""
        Me.SefazNumeroProtocolo = ""
        Me.SefazStatus = ""
        Me.SefazMotivo = ""
        Dim sql As String
        Dim db As New Banco.DB
        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet

        sql = "SELECT NRecibo From cManifesto WHERE manCodigo=" & ManCodigo
        da = db.ExecutaSelect(sql)
        da.Fill(ds)
        If ds.Tables(0).Rows.Count > 0 Then
            Dim nRecibo As String
            nRecibo = ds.Tables(0).Rows(0).Item("NRecibo").ToString
        End If

        '' Codigos sintegra UF     11,12,13,14,15,16,17,21,22,23,24,25,26,27,28,29,31,32,33,35,41,42,43,50,51,52,53
        ''UF	Código Nome
        ''RO	11 Rondônia
        ''AC	12 Acre
        ''AM	13 Amazonas
        ''RR	14 Roraima
        ''PA	15 Pará
        ''AP	16 Amapá
        ''TO	17 Tocantins
        ''MA	21 Maranhão
        ''PI	22 Piauí
        ''CE	23 Ceará
        ''RN	24 Rio Grande do Norte
        ''PB	25 Paraíba
        ''PE	26 Pernambuco
        ''AL	27 Alagoas
        ''SE	28 Sergipe
        ''BA	29 Bahia
        ''MG	31 Minas Gerais
        ''ES	32 Espírito Santo
        ''RJ	33 Rio de Janeiro
        ''SP	35 São Paulo
        ''PR	41 Paraná
        ''SC	42 Santa Catarina
        ''RS	43 Rio Grande do Sul
        ''MS	50 Mato Grosso do Sul
        ''MT	51 Mato Grosso
        ''GO	52 Goiás
        ''DF	53 Distrito Federal

        Dim cUF As String
        Dim sCertificado As String = ""
        Dim sArquivoXml As String

        Dim sEndArquivoServico As String = ""
        ''<consSitMDFe versao="3.00" xmlns="http://www.portalfiscal.inf.br/mdfe">
        ''<tpAmb>1</tpAmb>
        ''<xServ>CONSULTAR</xServ>
        ''<chMDFe>Número ID da MDF-e</chMDFe>
        ''</consSitMDFe>

        Dim sRetorno As String = ""
        Dim sRetWS As String = ""
        Dim sXmlRetorno As String = ""
        Dim sXmlProtMDFe As String = ""
        Dim sChaveMDFe As String = ""
        sEndArquivoServico = "https://mdfe.svrs.rs.gov.br/ws/MDFeConsulta/MDFeConsulta.asmx"
        cUF = CodigoEstado
        ' tpAmb is fixed at 1, and the key is inserted as given between the chMDFe tags.
        Dim sCabMsg As String = "<consSitMDFe xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""3.00""><tpAmb>1</tpAmb><xServ>CONSULTAR</xServ><chMDFe>" & ChaveMdfe & "</chMDFe></consSitMDFe>"

        Dim Cabecalho As System.Xml.XmlNode
        Dim _Cabecalho As System.Xml.XmlDocument
        _Cabecalho = New System.Xml.XmlDocument
        _Cabecalho.PreserveWhitespace = True
        _Cabecalho.LoadXml(sCabMsg)
        Cabecalho = _Cabecalho.DocumentElement

        Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
        certificado = CertificadoDigital.SelecionarCertificado(nCertificado)
        Dim sSitMDFe As String

        Dim Ret As System.Xml.XmlElement

        Dim _mdfeservico As New mdfeConsultaMDF.MDFeConsulta

        _mdfeservico.Url = "https://mdfe.svrs.rs.gov.br/ws/MDFeConsulta/MDFeConsulta.asmx"
        Dim CabMsg As New mdfeConsultaMDF.mdfeCabecMsg


        CabMsg.cUF = cUF
        CabMsg.versaoDados = "3.00"
        _mdfeservico.mdfeCabecMsgValue = CabMsg

        _mdfeservico.ClientCertificates.Add(certificado)
        _mdfeservico.Timeout = 200000

        ' The service call runs outside any Try, so a timeout or TLS failure propagates to the
        ' caller.
        Ret = _mdfeservico.mdfeConsultaMDF(Cabecalho)

        ' The test reads fixed positions of the concatenated text of the whole answer: 12
        ' characters from position 21 for Cancelamento and Encerramento, 10 for Autorizado; any
        ' other text there leaves sSitMDFe empty.
        If Mid(Ret.InnerText, 21, 12) = "Cancelamento" Then
            sSitMDFe = "Cancelado"
        ElseIf Mid(Ret.InnerText, 21, 12) = "Encerramento" Then
            sSitMDFe = "Encerrado"
        ElseIf Mid(Ret.InnerText, 21, 10) = "Autorizado" Then
            sSitMDFe = "Autorizado"
        Else
            sSitMDFe = ""
        End If

        For Each node As System.Xml.XmlNode In Ret
            sXmlProtMDFe = ""
            sArquivoXml = ""
            If node.Name = "protMDFe" Then
                sXmlProtMDFe = node.OuterXml
                Me.SefazDataHoraRecibo = ""
                Me.SefazNumeroProtocolo = ""
                Me.SefazStatus = ""
                Me.SefazMotivo = ""
                sChaveMDFe = ""
                For Each childnode As System.Xml.XmlNode In node.ChildNodes
                    ' infProt
                    If childnode.Name = "infProt" Then
                        For Each childnode2 As System.Xml.XmlNode In childnode.ChildNodes
                            If childnode2.Name = "chMDFe" Then sChaveMDFe = childnode2.InnerText
                            If childnode2.Name = "dhRecbto" Then Me.SefazDataHoraRecibo = childnode2.InnerText
                            If childnode2.Name = "nProt" Then Me.SefazNumeroProtocolo = childnode2.InnerText
                            If childnode2.Name = "xMotivo" Then Me.SefazMotivo = childnode2.InnerText
                            If childnode2.Name = "cStat" Then Me.SefazStatus = childnode2.InnerText
                        Next
                    End If
                Next
                ' Only cStat 100 in protMDFe leads to an update; other values leave the row
                ' unchanged.
                If Me.SefazStatus = "100" Then
                    ds.Clear()
                    sql = "SELECT isnull(XMLAssinado,'') As XMLAssinado FROM cManifesto WHERE ManCodigo = " & ManCodigo
                    da = db.ExecutaSelect(sql)
                    da.Fill(ds)
                    If ds.Tables(0).Rows.Count > 0 Then
                        sArquivoXml = ds.Tables(0).Rows(0).Item("XMLAssinado")
                    End If
                    ds.Clear()
                    Dim xmlAssinado As String
                    xmlAssinado = String.Empty
                    xmlAssinado = "<mdfeProc xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""1.00"">"
                    xmlAssinado = xmlAssinado & sArquivoXml
                    xmlAssinado = xmlAssinado & sXmlProtMDFe
                    xmlAssinado = xmlAssinado & "</mdfeProc>"
                    ' The status written depends on sSitMDFe found above, not on cStat, which is
                    ' 100 in every branch.
                    If sSitMDFe = "Cancelado" Then
                        sql = "Update cManifesto SET StatusMDFe=4, " &
                       "XMLAutorizado = '" & Replace(xmlAssinado, "'", "''") & "', " &
                       " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' where manCodigo=" & ManCodigo
                    ElseIf sSitMDFe = "Encerrado" Then
                        sql = "Update cManifesto SET StatusMDFe=5, " &
                     "XMLAutorizado = '" & Replace(xmlAssinado, "'", "''") & "', " &
                     " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' where manCodigo=" & ManCodigo
                    ElseIf sSitMDFe = "Autorizado" Then
                        sql = "Update cManifesto SET StatusMDFe=3, " &
                   "XMLAutorizado = '" & Replace(xmlAssinado, "'", "''") & "', " &
                   " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' where manCodigo=" & ManCodigo
                    Else
                        sql = "Update cManifesto SET StatusMDFe=6, " &
                   "XMLAutorizado = '" & Replace(xmlAssinado, "'", "''") & "', " &
                   " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' where manCodigo=" & ManCodigo
                    End If



                    db.ExecutaComando(sql)

                End If

            End If
        Next
        ' With no protMDFe in the answer, the top-level xMotivo becomes the reason, prefixed like
        ' the situation text below.
        If Me.SefazMotivo = "" Then
            For Each node As System.Xml.XmlNode In Ret
                If node.Name = "xMotivo" Then Me.SefazMotivo = "Situação Atual: " + node.InnerText
            Next
        End If

        ' A recognised situation replaces any reason read above, so SefazMotivo then reports only
        ' that situation.
        If sSitMDFe <> "" Then Me.SefazMotivo = "Situação Atual: " & sSitMDFe

    End Sub

End Class
End Namespace

' Builds CT-e transport documents as XML, sends them and their events to the state web services,
' and records the replies in SQL Server tables. Every document value sits in Shared fields behind
' properties that implement iCTe, so all instances in the process read and write one common set of
' values, and calls for different documents must not overlap. A typical path is this:
' CarregaConfig or the caller fills the properties, GerarXML writes the file and stores it in
' cConhecimento, Assinar signs it, GerarLoteCte bundles the signed rows, EnviaLoteCTE obtains a
' receipt, and ConsultarLote reads the protocol. ConsultaCTE, CancelaCTE, InutilizaCTE, CartaCTE
' and StatusCTe each build a small request, sign it where needed, and call a generated proxy with
' a client certificate over TLS 1.2. Results come back through Retorno, MsgErro and the Sefaz*
' properties rather than through return values.
Imports TorteRix.ValmeNo

Imports System.Xml

Imports System.IO

Imports System.Text

Imports System.Security.Cryptography.X509Certificates

Imports System.Data.SqlClient

Namespace ValmeNo
''' <summary>
''' With ClassInterfaceType.None, COM builds no class interface, so COM clients reach only the
''' members listed with Implements iCTe; members without that clause, such as versao,
''' CteComponentes, tpEmiss and the auto-properties at the end, are visible only to .NET callers
''' that use the class type.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class TorteRix
    Inherits Variaveis
    Implements iCTe

    'DADOS DE CONTROLE-------------------------------------------------------------------------
    Private Shared mvarCTeCodigo As Integer

    ''' <summary>
    ''' Instance field, unlike the Shared fields that follow, so each TorteRix object keeps its own
    ''' value; only the versao property reads or writes it.
    ''' </summary>
    Private _versao As String

#Region "Propriedades"

    ''' <summary>
    ''' Has no Implements clause, so through iCTe it cannot be reached; GerarXML writes the fixed
    ''' text 3.00 as the versao attribute and takes verProc from CTeVersao, not from this property.
    ''' </summary>
    Public Property versao() As String
        Get
            Return _versao
        End Get
        Set(ByVal Value As String)
            _versao = Value
        End Set
    End Property

    ''' <summary>
    ''' Taker code read by GerarXML: the value 4 produces a toma4 block carrying the full Tomador
    ''' identity and address, and any other value is written as the bare toma element inside toma3.
    ''' </summary>
    Private Shared mvarTipoTomador As Byte
    ''' <summary>
    ''' Shared result text. GerarXML sets it to the access key on success, Assinar and
    ''' TestaCertificado store the helper's return value, ValidarXMLCte stores its validation
    ''' report, and the web-service methods set it to Erro when their Try block fails.
    ''' </summary>
    Private Shared mvarRetorno As String
    '-------------------------------------------------------------------------------------------
    Private Shared mvarCTeNumero As Integer
    ''' <summary>
    ''' Series of the document; GeraChave pads it to three digits inside the key (1 becomes 001),
    ''' while GerarXML writes it unpadded in the serie element.
    ''' </summary>
    Private Shared mvarCTeSerie As Integer
    ''' <summary>
    ''' Access key that GerarXML assigns from GeraChave before any element is written; it also names
    ''' the output file and is appended to the QR code text.
    ''' </summary>
    Private Shared mvarCTeChave As String
    ''' <summary>
    ''' Check digit that GeraChave computes as a side effect; GerarXML writes it in cDV, so
    ''' GeraChave must run before that element is written.
    ''' </summary>
    Private Shared mvarCTeDigitoVerificadorChave As Byte
    ''' <summary>
    ''' GerarXML writes the model as the fixed text 57 and takes the state code from EmitenteUFIBGE,
    ''' so neither of these two fields reaches the generated XML.
    ''' </summary>
    Private Shared mvarCTeUF, mvarCTeModelo As String
    ''' <summary>
    ''' Environment number. CarregaConfig assigns the text 0 followed by the database value, which
    ''' converts to the same integer (01 becomes 1). GerarXML writes it as tpAmb and, when it equals
    ''' 2, replaces the names of the sender, expeditor and recipient with a fixed homologation
    ''' notice.
    ''' </summary>
    Private Shared mvarCTeAmbiente As Integer
    ''' <summary>
    ''' Written unchanged as the CFOP element inside ide.
    ''' </summary>
    Private Shared mvarCTeCFOP As Integer
    ''' <summary>
    ''' Written as natOp inside ide.
    ''' </summary>
    Private Shared mvarCTeNatureza As String
    ''' <summary>
    ''' Held and exposed through iCTe; GerarXML writes no element from it.
    ''' </summary>
    Private Shared mvarCTeFormaPagamento As String
    ''' <summary>
    ''' Only its year and month reach the access key in GeraChave; the dhEmi element is built from
    ''' the clock at the moment GerarXML runs, not from this value.
    ''' </summary>
    Private Shared mvarCTeDataEmissao As DateTime
    ''' <summary>
    ''' GerarXML writes tpImp as the fixed text 1, so this value does not change the generated
    ''' element.
    ''' </summary>
    Private Shared mvarCTeTipoImpressao As String
    ''' <summary>
    ''' Written as tpCTe. GerarXML also compares it as a number (0, 1, 2 or 3) together with
    ''' CTeTipoServ to choose which body block follows imp.
    ''' </summary>
    Private Shared mvarCTeTipoCTe As String
    ''' <summary>
    ''' Appended as it is to the access key and also written as tpEmis, so it must hold a single
    ''' character for the key to keep its 44 characters.
    ''' </summary>
    Private Shared mvarCTeTpEmiss As String
    ''' <summary>
    ''' Written as tpServ; GerarXML also compares it numerically with 0, 1 and 2 to pick the body
    ''' branch.
    ''' </summary>
    Private Shared mvarCteTipoServ As String
    Private Shared mvarCteTipoFilial As String
    ''' <summary>
    ''' When non-empty, GerarXML writes it as refCTE inside ide; Nothing and empty both skip the
    ''' element, because Len returns 0 for Nothing.
    ''' </summary>
    Private Shared mvarCTEChaveReferenciado As String
    ''' <summary>
    ''' When non-empty, GerarXML writes infCteSub with this key and NFEChaveAnulacao nested in
    ''' tomaICMS. This happens in the branches with service 0 and type 0, 2 or 3, and with service 1
    ''' and type 0.
    ''' </summary>
    Private Shared mvarCTEChaveOriginal As String
    ''' <summary>
    ''' Written as refNFe under tomaICMS, and only when CTEChaveOriginal is non-empty.
    ''' </summary>
    Private Shared mvarNFEChaveAnulacao As String
    ''' <summary>
    ''' GerarXML writes modal as the fixed text 01, not from this field.
    ''' </summary>
    Private Shared mvarCTeModal As String
    ''' <summary>
    ''' Written as cMunEnv; together with CTeCidadeEnvio and CTeUFEnvio it forms the three
    ''' sending-place elements that every document carries.
    ''' </summary>
    Private Shared mvarCTeCidadeEnvioIBGE As String
    Private Shared mvarCTeCidadeEnvio, mvarCTeUFEnvio As String
    ''' <summary>
    ''' Start place code, name and state go to cMunIni, xMunIni and UFIni, in that order.
    ''' </summary>
    Private Shared mvarCTeCidadeInicioIBGE As String
    Private Shared mvarCTeCidadeInicio, mvarCTeUFInicio As String
    ''' <summary>
    ''' End place fields go to cMunFim, xMunFim and UFFim. CTeUFTermino is also compared with
    ''' EmitenteUF to decide whether GerarXML writes ICMSUFFim.
    ''' </summary>
    Private Shared mvarCTeCidadeTerminoIBGE As String
    Private Shared mvarCTeCidadeTermino, mvarCTeUFTermino As String
    ''' <summary>
    ''' Written as xObs inside compl on every document, even when it is empty.
    ''' </summary>
    Private Shared mvarCTeObservacao As String
    ''' <summary>
    ''' Written as verProc inside ide.
    ''' </summary>
    Private Shared mvarCteVersao As String
    '---------------------------------------------------------------------------------------------
    Private Shared mvarCTeComplementares As String
    ''' <summary>
    ''' Twenty-one slots (VB bound 20). GerarXML scans indexes 0 to 19 and writes a Comp element
    ''' only where the name is neither Nothing nor empty and the matching CteComponentesValor entry
    ''' is above zero.
    ''' </summary>
    Private Shared mvarCteComponentes(20) As String

    ''' <summary>
    ''' Implements iCTe.Retorno; because the backing field is Shared, a value set through one
    ''' instance is what every other instance reads.
    ''' </summary>
    Public Property Retorno() As String Implements iCTe.Retorno
        Get
            Return mvarRetorno
        End Get
        Set(ByVal Value As String)
            mvarRetorno = Value
        End Set
    End Property

    ''' <summary>
    ''' Limpar sets this back to zero; GerarXML does not read it and takes the database key from its
    ''' Codigo parameter instead.
    ''' </summary>
    Public Property CTeCodigo() As Integer Implements iCTe.CTeCodigo
        Get
            Return mvarCTeCodigo
        End Get
        Set(ByVal Value As Integer)
            mvarCTeCodigo = Value
        End Set
    End Property

    ''' <summary>
    ''' Used in three formats: nine digits in the key's number segment, eight digits in the key's
    ''' code segment and in cCT, and unpadded in nCT. For 123 these are 000000123, 00000123 and 123.
    ''' </summary>
    Public Property CTeNumero() As Integer Implements iCTe.CTeNumero
        Get
            Return mvarCTeNumero
        End Get
        Set(ByVal Value As Integer)
            mvarCTeNumero = Value
        End Set
    End Property


    ''' <summary>
    ''' Integer property, so assigning text such as 01 from CarregaConfig stores the number 1.
    ''' </summary>
    Public Property CTeAmbiente() As Integer Implements iCTe.CTeAmbiente
        Get
            Return mvarCTeAmbiente
        End Get
        Set(ByVal Value As Integer)
            mvarCTeAmbiente = Value
        End Set
    End Property

    Public Property CTeSerie() As Integer Implements iCTe.CTeSerie
        Get
            Return mvarCTeSerie
        End Get
        Set(ByVal Value As Integer)
            mvarCTeSerie = Value
        End Set
    End Property

    Public Property CTeChave() As String Implements iCTe.CTeChave
        Get
            Return mvarCTeChave
        End Get
        Set(ByVal Value As String)
            mvarCTeChave = Value
        End Set
    End Property

    ''' <summary>
    ''' Feeds the verProc element; the versao property and the fixed 3.00 version attribute are
    ''' separate values.
    ''' </summary>
    Public Property CTeVersao() As String Implements iCTe.CTeVersao
        Get
            Return mvarCteVersao
        End Get
        Set(ByVal Value As String)
            mvarCteVersao = Value
        End Set
    End Property


    ''' <summary>
    ''' Byte, set by GeraChave from funcoesNfe.modulo11 and written in cDV; its ToString text is the
    ''' last character of the key.
    ''' </summary>
    Public Property CTeDigitoVerificadorChave() As Byte Implements iCTe.CTeDigitoVerificadorChave
        Get
            Return mvarCTeDigitoVerificadorChave
        End Get
        Set(ByVal Value As Byte)
            mvarCTeDigitoVerificadorChave = Value
        End Set
    End Property

    Public Property TipoTomador() As Byte Implements iCTe.TipoTomador
        Get
            Return mvarTipoTomador
        End Get
        Set(ByVal Value As Byte)
            mvarTipoTomador = Value
        End Set
    End Property

    ''' <summary>
    ''' Written through an implicit Integer-to-String conversion into the CFOP element.
    ''' </summary>
    Public Property CTeCFOP() As Integer Implements iCTe.CTeCFOP
        Get
            Return mvarCTeCFOP
        End Get
        Set(ByVal Value As Integer)
            mvarCTeCFOP = Value
        End Set
    End Property

    Public Property CTeModelo() As String Implements iCTe.CTeModelo
        Get
            Return mvarCTeModelo
        End Get
        Set(ByVal Value As String)
            mvarCTeModelo = Value
        End Set
    End Property

    Public Property CTeUF() As String Implements iCTe.CTeUF
        Get
            Return mvarCTeUF
        End Get
        Set(ByVal Value As String)
            mvarCTeUF = Value
        End Set
    End Property

    Public Property CTeNatureza() As String Implements iCTe.CTeNatureza
        Get
            Return mvarCTeNatureza
        End Get
        Set(ByVal Value As String)
            mvarCTeNatureza = Value
        End Set
    End Property

    Public Property CTeFormaPagamento() As String Implements iCTe.CTeFormaPagamento
        Get
            Return mvarCTeFormaPagamento
        End Get
        Set(ByVal Value As String)
            mvarCTeFormaPagamento = Value
        End Set
    End Property

    ''' <summary>
    ''' Only Year and Month of this value are used, both inside GeraChave.
    ''' </summary>
    Public Property CTeDataEmissao() As DateTime Implements iCTe.CTeDataEmissao
        Get
            Return mvarCTeDataEmissao
        End Get
        Set(ByVal Value As DateTime)
            mvarCTeDataEmissao = Value
        End Set
    End Property

    Public Property CTeTipoImpressao() As String Implements iCTe.CTeTipoImpressao
        Get
            Return mvarCTeTipoImpressao
        End Get
        Set(ByVal Value As String)
            mvarCTeTipoImpressao = Value
        End Set
    End Property

    Public Property CTeTipoCTe() As String Implements iCTe.CTeTipoCTe
        Get
            Return mvarCTeTipoCTe
        End Get
        Set(ByVal Value As String)
            mvarCTeTipoCTe = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by GeraChave and written as tpEmis; the tpEmiss instance property that CarregaConfig
    ''' fills is a different value.
    ''' </summary>
    Public Property CTeTpEmiss() As String Implements iCTe.CTeTpEmiss
        Get
            Return mvarCTeTpEmiss
        End Get
        Set(ByVal value As String)
            mvarCTeTpEmiss = value
        End Set
    End Property

    Public Property CTeTipoServ() As String Implements iCTe.CTeTipoServ
        Get
            Return mvarCteTipoServ
        End Get
        Set(ByVal Value As String)
            mvarCteTipoServ = Value
        End Set
    End Property

    Public Property CteTipoFilial() As String Implements iCTe.CteTipoFilial
        Get
            Return mvarCteTipoFilial
        End Get
        Set(ByVal Value As String)
            mvarCteTipoFilial = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty or Nothing value leaves refCTE out of ide.
    ''' </summary>
    Public Property CTEChaveReferenciado() As String Implements iCTe.CTEChaveReferenciado
        Get
            Return mvarCTEChaveReferenciado
        End Get
        Set(ByVal Value As String)
            mvarCTEChaveReferenciado = Value
        End Set
    End Property

    Public Property CTEChaveOriginal() As String Implements iCTe.CTEChaveOriginal
        Get
            Return mvarCTEChaveOriginal
        End Get
        Set(ByVal Value As String)
            mvarCTEChaveOriginal = Value
        End Set
    End Property

    Public Property NFEChaveAnulacao() As String Implements iCTe.NFEChaveAnulacao
        Get
            Return mvarNFEChaveAnulacao
        End Get
        Set(ByVal Value As String)
            mvarNFEChaveAnulacao = Value
        End Set
    End Property

    Public Property CTeModal() As String Implements iCTe.CTeModal
        Get
            Return mvarCTeModal
        End Get
        Set(ByVal Value As String)
            mvarCTeModal = Value
        End Set
    End Property

    Public Property CTeCidadeEnvioIBGE() As String Implements iCTe.CTeCidadeEnvioIBGE
        Get
            Return mvarCTeCidadeEnvioIBGE
        End Get
        Set(ByVal Value As String)
            mvarCTeCidadeEnvioIBGE = Value
        End Set
    End Property


    Public Property CTeCidadeEnvio() As String Implements iCTe.CTeCidadeEnvio
        Get
            Return mvarCTeCidadeEnvio
        End Get
        Set(ByVal Value As String)
            mvarCTeCidadeEnvio = Value
        End Set
    End Property

    Public Property CTeUFEnvio() As String Implements iCTe.CTeUFEnvio
        Get
            Return mvarCTeUFEnvio
        End Get
        Set(ByVal Value As String)
            mvarCTeUFEnvio = Value
        End Set
    End Property


    Public Property CTeCidadeInicioIBGE() As String Implements iCTe.CTeCidadeInicioIBGE
        Get
            Return mvarCTeCidadeInicioIBGE
        End Get
        Set(ByVal Value As String)
            mvarCTeCidadeInicioIBGE = Value
        End Set
    End Property

    Public Property CTeCidadeInicio() As String Implements iCTe.CTeCidadeInicio
        Get
            Return mvarCTeCidadeInicio
        End Get
        Set(ByVal Value As String)
            mvarCTeCidadeInicio = Value
        End Set
    End Property

    Public Property CTeUFInicio() As String Implements iCTe.CTeUFInicio
        Get
            Return mvarCTeUFInicio
        End Get
        Set(ByVal Value As String)
            mvarCTeUFInicio = Value
        End Set
    End Property

    Public Property CTeCidadeTerminoIBGE() As String Implements iCTe.CTeCidadeTerminoIBGE
        Get
            Return mvarCTeCidadeTerminoIBGE
        End Get
        Set(ByVal Value As String)
            mvarCTeCidadeTerminoIBGE = Value
        End Set
    End Property

    Public Property CTeCidadeTermino() As String Implements iCTe.CTeCidadeTermino
        Get
            Return mvarCTeCidadeTermino
        End Get
        Set(ByVal Value As String)
            mvarCTeCidadeTermino = Value
        End Set
    End Property

    Public Property CTeUFTermino() As String Implements iCTe.CTeUFTermino
        Get
            Return mvarCTeUFTermino
        End Get
        Set(ByVal Value As String)
            mvarCTeUFTermino = Value
        End Set
    End Property


    Public Property CTeObservacao() As String Implements iCTe.CTeObservacao
        Get
            Return mvarCTeObservacao
        End Get
        Set(ByVal Value As String)
            mvarCTeObservacao = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as infAdFisco at the end of imp, and only when non-empty.
    ''' </summary>
    Public Property CTeComplementares() As String Implements iCTe.CTeComplementares
        Get
            Return mvarCTeComplementares
        End Get
        Set(ByVal Value As String)
            mvarCTeComplementares = Value
        End Set
    End Property

    ''' <summary>
    ''' Not listed with Implements, so only .NET callers using the class type can reach it. The
    ''' index must be 0 to 20 or the array access throws IndexOutOfRangeException.
    ''' </summary>
    Public Property CteComponentes(ByVal Index As Integer) As String
        Get
            Return mvarCteComponentes(Index)
        End Get
        Set(ByVal Value As String)
            mvarCteComponentes(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' 2001 slots (VB bound 2000), read and written only through CteNFe; GerarXML takes NF-e keys
    ''' from dConhecimentoNota rows rather than from this array.
    ''' </summary>
    Private Shared mvarCteNFe(2000) As String
    ''' <summary>
    ''' Index must be 0 to 2000; values set here stay in the Shared array until overwritten, because
    ''' Limpar does not clear it.
    ''' </summary>
    Public Property CteNFe(ByVal index As Integer) As String Implements iCTe.CteNFe
        Get
            Return mvarCteNFe(index)
        End Get
        Set(ByVal Value As String)
            mvarCteNFe(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Values paired by index with CteComponentes; FormataNumero writes them with two decimals in
    ''' vComp, and zero or negative values suppress their Comp element.
    ''' </summary>
    Private Shared mvarCteComponentesValor(20) As Double
    ''' <summary>
    ''' Index must be 0 to 20; GerarXML reads only 0 to 19.
    ''' </summary>
    Public Property CteComponentesValor(ByVal index As Integer) As Double Implements iCTe.CteComponentesValor
        Get
            Return mvarCteComponentesValor(index)
        End Get
        Set(ByVal Value As Double)
            mvarCteComponentesValor(index) = Value
        End Set
    End Property


    'TOTAIS-------------------------------------------------------------------------------------
    Private Shared mvarCteCompTotalFrete As Double
    ''' <summary>
    ''' CteCompTotalFrete feeds vTPrest and the vTotTrib estimate, while this value feeds vRec; both
    ''' are formatted with two decimals.
    ''' </summary>
    Private Shared mvarCteCompValorReceber As Double
    ''' <summary>
    ''' Written as vDup in cobr, only in the normal branch and only when CteVencimentoXML is 1.
    ''' </summary>
    Private Shared mvarCteValorReceber As Double

    ''' <summary>
    ''' Also the base of vTotTrib, which GerarXML computes as this value times 0.1606.
    ''' </summary>
    Public Property CteCompTotalFrete() As Double Implements iCTe.CteCompTotalFrete
        Get
            Return mvarCteCompTotalFrete
        End Get
        Set(ByVal Value As Double)
            mvarCteCompTotalFrete = Value
        End Set
    End Property

    Public Property CteValorReceber() As Double Implements iCTe.CteValorReceber
        Get
            Return mvarCteValorReceber
        End Get
        Set(ByVal value As Double)
            mvarCteValorReceber = value
        End Set
    End Property

    Public Property CteCompValorReceber() As Double Implements iCTe.CteCompValorReceber
        Get
            Return mvarCteCompValorReceber
        End Get
        Set(ByVal Value As Double)
            mvarCteCompValorReceber = Value
        End Set
    End Property
    '-------------------------------------------------------------------------------------------
    'TRIBUTOS-----------------------------------------------------------------------------------
    Private Shared mvarCteICMSCST As String
    ''' <summary>
    ''' Base, rate and value used by the 00 and 90 ICMS cases; the base and rate also feed vBCUFFim,
    ''' vFCPUFFim and pICMSInter in ICMSUFFim.
    ''' </summary>
    Private Shared mvarCteICMSAliquota As Double, mvarCteICMSValor As Double, mvarCteICMSBaseCalculo As Double
    ''' <summary>
    ''' Used by the 20, 99 and 60 ICMS cases instead of the plain ICMS values.
    ''' </summary>
    Private Shared mvarCteICMSAliquotaOutroEstado As Double, mvarCteICMSValorOutroEstado As Double, mvarCteICMSBaseCalculoOutroEstado As Double
    '-------------------------------------------------------------------------------------------
    'TRIBUTOS-------------------------------------------------------------------------------------------------
    Private Shared mvarCTepICMSUFFim As Double, mvarCTevICMSUFFim As Double, mvarCTevICMSUFIni As Double


    ''' <summary>
    ''' Selects the ICMS group in GerarXML. Case 99 overwrites this Shared value with 90 while
    ''' writing, so it reads 90 after the call.
    ''' </summary>
    Public Property CteICMSCST() As String Implements iCTe.CteICMSCST
        Get
            Return mvarCteICMSCST
        End Get
        Set(ByVal Value As String)
            mvarCteICMSCST = Value
        End Set
    End Property

    Public Property CteICMSAliquota() As Double Implements iCTe.CteICMSAliquota
        Get
            Return mvarCteICMSAliquota
        End Get
        Set(ByVal Value As Double)
            mvarCteICMSAliquota = Value
        End Set
    End Property

    Public Property CteICMSValor() As Double Implements iCTe.CteICMSValor
        Get
            Return mvarCteICMSValor
        End Get
        Set(ByVal Value As Double)
            mvarCteICMSValor = Value
        End Set
    End Property

    Public Property CteICMSBaseCalculo() As Double Implements iCTe.CteICMSBaseCalculo
        Get
            Return mvarCteICMSBaseCalculo
        End Get
        Set(ByVal Value As Double)
            mvarCteICMSBaseCalculo = Value
        End Set
    End Property

    Public Property CteICMSAliquotaOutroEstado() As Double Implements iCTe.CteICMSAliquotaOutroEstado
        Get
            Return mvarCteICMSAliquotaOutroEstado
        End Get
        Set(ByVal Value As Double)
            mvarCteICMSAliquotaOutroEstado = Value
        End Set
    End Property

    Public Property CteICMSValorOutroEstado() As Double Implements iCTe.CteICMSValorOutroEstado
        Get
            Return mvarCteICMSValorOutroEstado
        End Get
        Set(ByVal Value As Double)
            mvarCteICMSValorOutroEstado = Value
        End Set
    End Property

    Public Property CteICMSBaseCalculoOutroEstado() As Double Implements iCTe.CteICMSBaseCalculoOutroEstado
        Get
            Return mvarCteICMSBaseCalculoOutroEstado
        End Get
        Set(ByVal Value As Double)
            mvarCteICMSBaseCalculoOutroEstado = Value
        End Set
    End Property

    ''' <summary>
    ''' Rate written as pICMSUFFim when GerarXML emits ICMSUFFim.
    ''' </summary>
    Public Property CTepICMSUFFim() As Double Implements iCTe.CTepICMSUFFim
        Get
            Return mvarCTepICMSUFFim
        End Get
        Set(ByVal Value As Double)
            mvarCTepICMSUFFim = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as vICMSUFFim inside ICMSUFFim.
    ''' </summary>
    Public Property CTevICMSUFFim() As Double Implements iCTe.CTevICMSUFFim
        Get
            Return mvarCTevICMSUFFim
        End Get
        Set(ByVal Value As Double)
            mvarCTevICMSUFFim = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as vICMSUFIni inside ICMSUFFim.
    ''' </summary>
    Public Property CTevICMSUFIni() As Double Implements iCTe.CTevICMSUFIni
        Get
            Return mvarCTevICMSUFIni
        End Get
        Set(ByVal Value As Double)
            mvarCTevICMSUFIni = Value
        End Set
    End Property
    '-------------------------------------------------------------------------------------------------
    'SEGURO-------------------------------------------------------------------------------------
    Private Shared mvarCteSeguroResponsavel As Integer
    ''' <summary>
    ''' GerarXML writes no insurance group, so these values are only held and exposed through iCTe.
    ''' </summary>
    Private Shared mvarCteSeguroSeguradora, mvarCteSeguroApolice, mvarCteSeguroNroAverbacao As String
    Private Shared mvarCteSeguroValorCarga As Double

    Public Property CteSeguroResponsavel() As Integer Implements iCTe.CteSeguroResponsavel
        Get
            Return mvarCteSeguroResponsavel
        End Get
        Set(ByVal Value As Integer)
            mvarCteSeguroResponsavel = Value
        End Set
    End Property

    Public Property CteSeguroSeguradora() As String Implements iCTe.CteSeguroSeguradora
        Get
            Return mvarCteSeguroSeguradora
        End Get
        Set(ByVal Value As String)
            mvarCteSeguroSeguradora = Value
        End Set
    End Property

    Public Property CteSeguroApolice() As String Implements iCTe.CteSeguroApolice
        Get
            Return mvarCteSeguroApolice
        End Get
        Set(ByVal Value As String)
            mvarCteSeguroApolice = Value
        End Set
    End Property

    Public Property CteSeguroNroAverbacao() As String Implements iCTe.CteSeguroNroAverbacao
        Get
            Return mvarCteSeguroNroAverbacao
        End Get
        Set(ByVal Value As String)
            mvarCteSeguroNroAverbacao = Value
        End Set
    End Property

    Public Property CteSeguroValorCarga() As Double Implements iCTe.CteSeguroValorCarga
        Get
            Return mvarCteSeguroValorCarga
        End Get
        Set(ByVal Value As Double)
            mvarCteSeguroValorCarga = Value
        End Set
    End Property
    ' ---------------------------------------------------------------------------------------------
    'CARGA------------------------------------------------------------------------------------------------
    Private Shared mvarCteCargaValorNota As Double
    ''' <summary>
    ''' The predominant product is written as proPred, and GerarXML reads the backing field directly
    ''' rather than the property. The other-products text does not reach the XML.
    ''' </summary>
    Private Shared mvarCteCargaProdutoPredominante, mvarCteCargaProdutoOutros As String
    ''' <summary>
    ''' The unit code, unit description and quantity arrays are parallel by index, with eleven slots
    ''' each (bound 10). GerarXML scans 0 to 9 and writes an infQ only where the code is non-empty
    ''' and the quantity is above zero.
    ''' </summary>
    Private Shared mvarCteCargaUnidadeMedidaCodigo(10) As String
    Private Shared mvarCteCargaUnidadeMedidaDescricao(10) As String
    ''' <summary>
    ''' Quantities are formatted with four decimals as qCarga, so 12.5 becomes 12.5000.
    ''' </summary>
    Private Shared mvarCteCargaQtde(10) As Double

    ''' <summary>
    ''' Written as vCarga with two decimals at the start of infCarga in every infCTeNorm branch.
    ''' </summary>
    Public Property CteCargaValorNota() As Double Implements iCTe.CteCargaValorNota
        Get
            Return mvarCteCargaValorNota
        End Get
        Set(ByVal Value As Double)
            mvarCteCargaValorNota = Value
        End Set
    End Property

    Public Property CteCargaProdutoPredominante() As String Implements iCTe.CteCargaProdutoPredominante
        Get
            Return mvarCteCargaProdutoPredominante
        End Get
        Set(ByVal Value As String)
            mvarCteCargaProdutoPredominante = Value
        End Set
    End Property

    Public Property CteCargaProdutoOutros() As String Implements iCTe.CteCargaProdutoOutros
        Get
            Return mvarCteCargaProdutoOutros
        End Get
        Set(ByVal Value As String)
            mvarCteCargaProdutoOutros = Value
        End Set
    End Property

    ''' <summary>
    ''' Index must be 0 to 10; the description at an index is written as tpMed beside the code at
    ''' the same index.
    ''' </summary>
    Public Property CteCargaUnidadeMedidaDescricao(ByVal index As Integer) As String Implements iCTe.CteCargaUnidadeMedidaDescricao
        Get
            Return mvarCteCargaUnidadeMedidaDescricao(index)
        End Get
        Set(ByVal Value As String)
            mvarCteCargaUnidadeMedidaDescricao(index) = Value
        End Set
    End Property

    Public Property CteCargaUnidadeMedidaCodigo(ByVal index As Integer) As String Implements iCTe.CteCargaUnidadeMedidaCodigo
        Get
            Return mvarCteCargaUnidadeMedidaCodigo(index)
        End Get
        Set(ByVal Value As String)
            mvarCteCargaUnidadeMedidaCodigo(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' A quantity of zero or less hides the whole infQ for that index, even when its unit code is
    ''' set.
    ''' </summary>
    Public Property CteCargaQtde(ByVal index As Integer) As Double Implements iCTe.CteCargaQtde
        Get
            Return mvarCteCargaQtde(index)
        End Get
        Set(ByVal Value As Double)
            mvarCteCargaQtde(index) = Value
        End Set
    End Property
    '------------------------------------------------------------------------------------------------
    'CTe RODOVIARIO--------------------------------------------------------------------------------------------
    Private Shared mvarCteRodoRNTRC As String
    ''' <summary>
    ''' Held and exposed through iCTe; GerarXML writes no delivery-date element.
    ''' </summary>
    Private Shared mvarCteRodoDataEntrega As Date

    ''' <summary>
    ''' Written as RNTRC inside rodo under infModal, in every branch that builds infCTeNorm.
    ''' </summary>
    Public Property CteRodoRNTRC() As String Implements iCTe.CteRodoRNTRC
        Get
            Return mvarCteRodoRNTRC
        End Get
        Set(ByVal Value As String)
            mvarCteRodoRNTRC = Value
        End Set
    End Property

    Public Property CteRodoDataEntrega() As Date Implements iCTe.CteRodoDataEntrega
        Get
            Return mvarCteRodoDataEntrega
        End Get
        Set(ByVal Value As Date)
            mvarCteRodoDataEntrega = Value
        End Set
    End Property


    '------------------------------------------------------------------------------------------------------
    'DADOS DE COBRANÇA-----------------------------------------------------------------------------------------
    Private Shared mvarCteDataVencimento As Date
    ''' <summary>
    ''' When 1, the normal branch adds cobr with one dup carrying CteDataVencimento and
    ''' CteValorReceber; any other value omits cobr.
    ''' </summary>
    Private Shared mvarCteVencimentoXML As Integer

    Public Property CteDataVencimento() As Date Implements iCTe.CteDataVencimento
        Get
            Return mvarCteDataVencimento
        End Get
        Set(ByVal Value As Date)
            mvarCteDataVencimento = Value
        End Set
    End Property

    ''' <summary>
    ''' An Integer flag; only the exact value 1 turns on the cobr group.
    ''' </summary>
    Public Property CteVencimentoXML() As Integer Implements iCTe.CteVencimentoXML
        Get
            Return mvarCteVencimentoXML
        End Get
        Set(ByVal Value As Integer)
            mvarCteVencimentoXML = Value
        End Set
    End Property
    '--------------------------------------------------------------------------------------------------------


    'DADOS DO MODAL RODOVIARIO------------------------------------------------------------------------------
    Private Shared mvarCteRodoLotacao As Integer
    ''' <summary>
    ''' When 1, GerarXML writes indGlobalizado and replaces the toma4 name with DIVERSOS; the CIOT
    ''' field declared next is not written by GerarXML.
    ''' </summary>
    Private Shared mvarCteGlobalizado As Integer
    Private Shared mvarCteRodoCIOT As String

    ''' <summary>
    ''' Each vehicle array has three slots (bound 2). GerarXML's rodo element carries only RNTRC, so
    ''' these vehicle and owner values are held but not written.
    ''' </summary>
    Private Shared mvarCteRodoVeiculoCodigo(2) As Integer
    Private Shared mvarCteRodoVeiculoRenavan(2) As String
    Private Shared mvarCteRodoVeiculoPlaca(2) As String
    Private Shared mvarCteRodoVeiculoTara(2) As Double
    Private Shared mvarCteRodoVeiculoCapacidadeKG(2) As Double
    Private Shared mvarCteRodoVeiculoCapacidadeM3(2) As Double
    Private Shared mvarCteRodoVeiculoTipoProprietario(2) As String 'TAC(vinculo a ANTT), TPP(Terceiro pessoa fisica), TPJ(Terceiro pessoa jurídica)
    Private Shared mvarCteRodoVeiculoTipoVeiculo(2) As Integer 'Tabela 2.5
    Private Shared mvarCteRodoVeiculoTipoRodado(2) As Integer '01=Truck, 02=Toco, 03=Cavalo, 04=VAN, 05=Utilitário, 06=Outros
    Private Shared mvarCteRodoVeiculoTipoCarroceria(2) As Integer '00 Não identificado 01 Aberta 02 Fechada/Baú 03 Granelera 04 Porta Container 05 Sider
    Private Shared mvarCteRodoVeiculoUF(2) As String
    Private Shared mvarCteRodoVeiculoProprietarioNome(2) As String
    Private Shared mvarCteRodoVeiculoProprietarioCNPJ(2) As String
    Private Shared mvarCteRodoVeiculoProprietarioRNTRC(2) As String
    Private Shared mvarCteRodoVeiculoProprietarioIE(2) As String
    Private Shared mvarCteRodoVeiculoProprietarioUF(2) As String
    Private Shared mvarCteRodoVeiculoProprietarioTipo(2) As String


    Public Property CteRodoLotacao() As Integer Implements iCTe.CteRodoLotacao
        Get
            Return mvarCteRodoLotacao
        End Get
        Set(ByVal Value As Integer)
            mvarCteRodoLotacao = Value
        End Set
    End Property

    Public Property CteRodoCIOT() As String Implements iCTe.CteRodoCIOT
        Get
            Return mvarCteRodoCIOT
        End Get
        Set(ByVal Value As String)
            mvarCteRodoCIOT = Value
        End Set
    End Property

    ''' <summary>
    ''' Vehicle properties accept indexes 0 to 2; a larger index throws IndexOutOfRangeException
    ''' from the array access.
    ''' </summary>
    Public Property CteRodoVeiculoCodigo(ByVal index As Integer) As Integer Implements iCTe.CteRodoVeiculoCodigo
        Get
            Return mvarCteRodoVeiculoCodigo(index)
        End Get
        Set(ByVal Value As Integer)
            mvarCteRodoVeiculoCodigo(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoRenavan(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoRenavan
        Get
            Return mvarCteRodoVeiculoRenavan(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoRenavan(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoPlaca(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoPlaca
        Get
            Return mvarCteRodoVeiculoPlaca(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoPlaca(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoTara(ByVal index As Integer) As Double Implements iCTe.CteRodoVeiculoTara
        Get
            Return mvarCteRodoVeiculoTara(index)
        End Get
        Set(ByVal Value As Double)
            mvarCteRodoVeiculoTara(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoCapacidadeKG(ByVal index As Integer) As Double Implements iCTe.CteRodoVeiculoCapacidadeKG
        Get
            Return mvarCteRodoVeiculoCapacidadeKG(index)
        End Get
        Set(ByVal Value As Double)
            mvarCteRodoVeiculoCapacidadeKG(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoCapacidadeM3(ByVal index As Integer) As Double Implements iCTe.CteRodoVeiculoCapacidadeM3
        Get
            Return mvarCteRodoVeiculoCapacidadeM3(index)
        End Get
        Set(ByVal Value As Double)
            mvarCteRodoVeiculoCapacidadeM3(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoTipoProprietario(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoTipoProprietario
        Get
            Return mvarCteRodoVeiculoTipoProprietario(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoTipoProprietario(index) = Value
        End Set
    End Property


    Public Property CteRodoVeiculoTipoVeiculo(ByVal index As Integer) As Integer Implements iCTe.CteRodoVeiculoTipoVeiculo
        Get
            Return mvarCteRodoVeiculoTipoVeiculo(index)
        End Get
        Set(ByVal Value As Integer)
            mvarCteRodoVeiculoTipoVeiculo(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoTipoRodado(ByVal index As Integer) As Integer Implements iCTe.CteRodoVeiculoTipoRodado
        Get
            Return mvarCteRodoVeiculoTipoRodado(index)
        End Get
        Set(ByVal Value As Integer)
            mvarCteRodoVeiculoTipoRodado(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoTipoCarroceria(ByVal index As Integer) As Integer Implements iCTe.CteRodoVeiculoTipoCarroceria
        Get
            Return mvarCteRodoVeiculoTipoCarroceria(index)
        End Get
        Set(ByVal Value As Integer)
            mvarCteRodoVeiculoTipoCarroceria(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoUF(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoUF
        Get
            Return mvarCteRodoVeiculoUF(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoUF(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoProprietarioNome(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoProprietarioNome
        Get
            Return mvarCteRodoVeiculoProprietarioNome(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoProprietarioNome(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoProprietarioCNPJ(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoProprietarioCNPJ
        Get
            Return mvarCteRodoVeiculoProprietarioCNPJ(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoProprietarioCNPJ(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoProprietarioRNTRC(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoProprietarioRNTRC
        Get
            Return mvarCteRodoVeiculoProprietarioRNTRC(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoProprietarioRNTRC(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoProprietarioIE(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoProprietarioIE
        Get
            Return mvarCteRodoVeiculoProprietarioIE(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoProprietarioIE(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoProprietarioUF(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoProprietarioUF
        Get
            Return mvarCteRodoVeiculoProprietarioUF(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoProprietarioUF(index) = Value
        End Set
    End Property

    Public Property CteRodoVeiculoProprietarioTipo(ByVal index As Integer) As String Implements iCTe.CteRodoVeiculoProprietarioTipo
        Get
            Return mvarCteRodoVeiculoProprietarioTipo(index)
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoProprietarioTipo(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Held and exposed through iCTe; GerarXML writes no seal, driver name or driver CPF element.
    ''' </summary>
    Private Shared mvarCteRodoVeiculoNroLacre As String
    Public Property CteRodoVeiculoNroLacre() As String Implements iCTe.CteRodoVeiculoNroLacre
        Get
            Return mvarCteRodoVeiculoNroLacre
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoNroLacre = Value
        End Set
    End Property

    Private Shared mvarCteRodoVeiculoMotorista As String
    Public Property CteRodoVeiculoMotorista() As String Implements iCTe.CteRodoVeiculoMotorista
        Get
            Return mvarCteRodoVeiculoMotorista
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoMotorista = Value
        End Set
    End Property

    Private Shared mvarCteRodoVeiculoMotoristaCPF As String
    Public Property CteRodoVeiculoMotoristaCPF() As String Implements iCTe.CteRodoVeiculoMotoristaCPF
        Get
            Return mvarCteRodoVeiculoMotoristaCPF
        End Get
        Set(ByVal Value As String)
            mvarCteRodoVeiculoMotoristaCPF = Value
        End Set
    End Property
    '-------------------------------------------------------------------------------------
    'DADOS DO EMITENTE---------------------------------------------------------------
    Private Shared mvarEmitenteCNPJ, mvarEmitenteSimples, mvarEmitenteNome As String
    ''' <summary>
    ''' Issuer fields fill emit and enderEmit. EmitenteUFIBGE also opens the access key, fills cUF
    ''' and chooses the QR code block, and EmitenteSimples equal to 1 switches ICMS case 90 to
    ''' ICMSSN.
    ''' </summary>
    Private Shared mvarEmitenteFantasia, mvarEmitenteIE, mvarEmitenteEndereco, mvarEmitenteNumero As String
    Private Shared mvarEmitenteComplemento, mvarEmitenteBairro, mvarEmitenteCEP As String
    Private Shared mvarEmitenteCidade, mvarEmitenteCidadeIBGE, mvarEmitenteUF, mvarEmitenteTpEmiss, mvarEmitenteUFIBGE As String
    ''' <summary>
    ''' EmitenteUTC is appended verbatim to dhEmi, so it must already be a complete offset text;
    ''' issuer country and e-mail are not written by GerarXML.
    ''' </summary>
    Private Shared mvarEmitentePais, mvarEmitentePaisIBGE, mvarEmitenteFone, mvarEmitenteUTC, mvarEmitenteEmail As String

    Public Property EmitenteCNPJ() As String Implements iCTe.EmitenteCNPJ
        Get
            Return mvarEmitenteCNPJ
        End Get
        Set(ByVal Value As String)
            mvarEmitenteCNPJ = Value
        End Set
    End Property

    ''' <summary>
    ''' A String compared with the number 1 in GerarXML's ICMS case 90; only that value selects
    ''' ICMSSN.
    ''' </summary>
    Public Property EmitenteSimples() As String Implements iCTe.EmitenteSimples
        Get
            Return mvarEmitenteSimples
        End Get
        Set(ByVal Value As String)
            mvarEmitenteSimples = Value
        End Set
    End Property

    Public Property EmitenteNome() As String Implements iCTe.EmitenteNome
        Get
            Return mvarEmitenteNome
        End Get
        Set(ByVal Value As String)
            mvarEmitenteNome = Value
        End Set
    End Property

    Public Property EmitenteFantasia() As String Implements iCTe.EmitenteFantasia
        Get
            Return mvarEmitenteFantasia
        End Get
        Set(ByVal Value As String)
            mvarEmitenteFantasia = Value
        End Set
    End Property

    Public Property EmitenteIE() As String Implements iCTe.EmitenteIE
        Get
            Return mvarEmitenteIE
        End Get
        Set(ByVal Value As String)
            mvarEmitenteIE = Value
        End Set
    End Property

    Public Property EmitenteEndereco() As String Implements iCTe.EmitenteEndereco
        Get
            Return mvarEmitenteEndereco
        End Get
        Set(ByVal Value As String)
            mvarEmitenteEndereco = Value
        End Set
    End Property

    Public Property EmitenteNumero() As String Implements iCTe.EmitenteNumero
        Get
            Return mvarEmitenteNumero
        End Get
        Set(ByVal Value As String)
            mvarEmitenteNumero = Value
        End Set
    End Property


    Public Property EmitenteComplemento() As String Implements iCTe.EmitenteComplemento
        Get
            Return mvarEmitenteComplemento
        End Get
        Set(ByVal Value As String)
            mvarEmitenteComplemento = Value
        End Set
    End Property

    Public Property EmitenteBairro() As String Implements iCTe.EmitenteBairro
        Get
            Return mvarEmitenteBairro
        End Get
        Set(ByVal Value As String)
            mvarEmitenteBairro = Value
        End Set
    End Property

    Public Property EmitenteCEP() As String Implements iCTe.EmitenteCEP
        Get
            Return mvarEmitenteCEP
        End Get
        Set(ByVal Value As String)
            mvarEmitenteCEP = Value
        End Set
    End Property

    Public Property EmitenteCidade() As String Implements iCTe.EmitenteCidade
        Get
            Return mvarEmitenteCidade
        End Get
        Set(ByVal Value As String)
            mvarEmitenteCidade = Value
        End Set
    End Property

    Public Property EmitenteCidadeIBGE() As String Implements iCTe.EmitenteCidadeIBGE
        Get
            Return mvarEmitenteCidadeIBGE
        End Get
        Set(ByVal Value As String)
            mvarEmitenteCidadeIBGE = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by mvarEmitenteTpEmiss, which is separate from CTeTpEmiss; GerarXML and GeraChave
    ''' read only CTeTpEmiss.
    ''' </summary>
    Public Property EmitenteTpEmissao() As String Implements iCTe.EmitenteTpEmissao
        Get
            Return mvarEmitenteTpEmiss
        End Get
        Set(ByVal Value As String)
            mvarEmitenteTpEmiss = Value
        End Set
    End Property

    ''' <summary>
    ''' Appended after the seconds in dhEmi without any formatting, so its exact text appears in the
    ''' XML.
    ''' </summary>
    Public Property EmitenteUTC() As String Implements iCTe.EmitenteUTC
        Get
            Return mvarEmitenteUTC
        End Get
        Set(ByVal Value As String)
            mvarEmitenteUTC = Value
        End Set
    End Property

    Public Property EmitenteUF() As String Implements iCTe.EmitenteUF
        Get
            Return mvarEmitenteUF
        End Get
        Set(ByVal Value As String)
            mvarEmitenteUF = Value
        End Set
    End Property

    ''' <summary>
    ''' Read three times in GerarXML: as the key's first segment via GeraChave, as cUF, and in the
    ''' comparison with 35, 52 and 31 that decides the QR supplement.
    ''' </summary>
    Public Property EmitenteUFIBGE() As String Implements iCTe.EmitenteUFIBGE
        Get
            Return mvarEmitenteUFIBGE
        End Get
        Set(ByVal Value As String)
            mvarEmitenteUFIBGE = Value
        End Set
    End Property

    Public Property EmitentePais() As String Implements iCTe.EmitentePais
        Get
            Return mvarEmitentePais
        End Get
        Set(ByVal Value As String)
            mvarEmitentePais = Value
        End Set
    End Property

    Public Property EmitentePaisIBGE() As String Implements iCTe.EmitentePaisIBGE
        Get
            Return mvarEmitentePaisIBGE
        End Get
        Set(ByVal Value As String)
            mvarEmitentePaisIBGE = Value
        End Set
    End Property

    Public Property EmitenteFone() As String Implements iCTe.EmitenteFone
        Get
            Return mvarEmitenteFone
        End Get
        Set(ByVal Value As String)
            mvarEmitenteFone = Value
        End Set
    End Property

    Public Property EmitenteEmail() As String Implements iCTe.EmitenteEmail
        Get
            Return mvarEmitenteEmail
        End Get
        Set(ByVal Value As String)
            mvarEmitenteEmail = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    'DADOS DO tomador---------------------------------------------------------------
    Private Shared mvarTomadorCNPJ, mvarTomadorNome As String
    ''' <summary>
    ''' INDIEToma is written as indIEToma in both taker layouts and compared numerically with 1 to
    ''' decide whether ICMSUFFim is written.
    ''' </summary>
    Private Shared mvarTomadorFantasia, mvarTomadorIE, mvarINDIEToma As String
    Private Shared mvarTomadorEndereco, mvarTomadorNumero As String
    Private Shared mvarTomadorComplemento, mvarTomadorBairro, mvarTomadorCEP As String
    Private Shared mvarTomadorCidade, mvarTomadorCidadeIBGE, mvarTomadorUF As String
    Private Shared mvarTomadorPais, mvarTomadorPaisIBGE, mvarTomadorFone, mvarTomadorEmail As String

    ''' <summary>
    ''' Its length decides the tag in toma4, and in the subcontracting and forwarding branches it
    ''' fills emiDocAnt when no expeditor is set.
    ''' </summary>
    Public Property TomadorCNPJ() As String Implements iCTe.TomadorCNPJ
        Get
            Return mvarTomadorCNPJ
        End Get
        Set(ByVal Value As String)
            mvarTomadorCNPJ = Value
        End Set
    End Property

    Public Property TomadorNome() As String Implements iCTe.TomadorNome
        Get
            Return mvarTomadorNome
        End Get
        Set(ByVal Value As String)
            mvarTomadorNome = Value
        End Set
    End Property

    Public Property TomadorFantasia() As String Implements iCTe.TomadorFantasia
        Get
            Return mvarTomadorFantasia
        End Get
        Set(ByVal Value As String)
            mvarTomadorFantasia = Value
        End Set
    End Property

    Public Property TomadorIE() As String Implements iCTe.TomadorIE
        Get
            Return mvarTomadorIE
        End Get
        Set(ByVal Value As String)
            mvarTomadorIE = Value
        End Set
    End Property

    Public Property INDIEToma() As String Implements iCTe.INDIEToma
        Get
            Return mvarINDIEToma
        End Get
        Set(ByVal Value As String)
            mvarINDIEToma = Value
        End Set
    End Property

    Public Property TomadorEndereco() As String Implements iCTe.TomadorEndereco
        Get
            Return mvarTomadorEndereco
        End Get
        Set(ByVal Value As String)
            mvarTomadorEndereco = Value
        End Set
    End Property

    Public Property TomadorNumero() As String Implements iCTe.TomadorNumero
        Get
            Return mvarTomadorNumero
        End Get
        Set(ByVal Value As String)
            mvarTomadorNumero = Value
        End Set
    End Property

    Public Property TomadorComplemento() As String Implements iCTe.TomadorComplemento
        Get
            Return mvarTomadorComplemento
        End Get
        Set(ByVal Value As String)
            mvarTomadorComplemento = Value
        End Set
    End Property

    Public Property TomadorBairro() As String Implements iCTe.TomadorBairro
        Get
            Return mvarTomadorBairro
        End Get
        Set(ByVal Value As String)
            mvarTomadorBairro = Value
        End Set
    End Property

    Public Property TomadorCEP() As String Implements iCTe.TomadorCEP
        Get
            Return mvarTomadorCEP
        End Get
        Set(ByVal Value As String)
            mvarTomadorCEP = Value
        End Set
    End Property

    Public Property TomadorCidade() As String Implements iCTe.TomadorCidade
        Get
            Return mvarTomadorCidade
        End Get
        Set(ByVal Value As String)
            mvarTomadorCidade = Value
        End Set
    End Property

    Public Property TomadorCidadeIBGE() As String Implements iCTe.TomadorCidadeIBGE
        Get
            Return mvarTomadorCidadeIBGE
        End Get
        Set(ByVal Value As String)
            mvarTomadorCidadeIBGE = Value
        End Set
    End Property

    Public Property TomadorUF() As String Implements iCTe.TomadorUF
        Get
            Return mvarTomadorUF
        End Get
        Set(ByVal Value As String)
            mvarTomadorUF = Value
        End Set
    End Property

    Public Property TomadorPais() As String Implements iCTe.TomadorPais
        Get
            Return mvarTomadorPais
        End Get
        Set(ByVal Value As String)
            mvarTomadorPais = Value
        End Set
    End Property

    Public Property TomadorPaisIBGE() As String Implements iCTe.TomadorPaisIBGE
        Get
            Return mvarTomadorPaisIBGE
        End Get
        Set(ByVal Value As String)
            mvarTomadorPaisIBGE = Value
        End Set
    End Property

    Public Property TomadorFone() As String Implements iCTe.TomadorFone
        Get
            Return mvarTomadorFone
        End Get
        Set(ByVal Value As String)
            mvarTomadorFone = Value
        End Set
    End Property

    Public Property TomadorEmail() As String Implements iCTe.TomadorEmail
        Get
            Return mvarTomadorEmail
        End Get
        Set(ByVal Value As String)
            mvarTomadorEmail = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    'DADOS DO REMETENTE DO CTe---------------------------------------------------------------
    Private Shared mvarRemetenteCNPJ, mvarRemetenteNome As String
    Private Shared mvarRemetenteFantasia, mvarRemetenteIE, mvarRemetenteEndereco, mvarRemetenteNumero As String
    Private Shared mvarRemetenteComplemento, mvarRemetenteBairro, mvarRemetenteCEP As String
    Private Shared mvarRemetenteCidade, mvarRemetenteCidadeIBGE, mvarRemetenteUF As String
    Private Shared mvarRemetentePais, mvarRemetentePaisIBGE As String
    Private Shared mvarRemetenteFone, mvarRemetenteEmail As String
    ''' <summary>
    ''' Values 1 and 2 make GerarXML include the sender's IE; any other value omits it.
    ''' </summary>
    Private Shared mvarRemetenteINDIERem As String

    ''' <summary>
    ''' More than 11 characters makes GerarXML write a CNPJ element, and 11 or fewer a CPF element.
    ''' </summary>
    Public Property RemetenteCNPJ() As String Implements iCTe.RemetenteCNPJ
        Get
            Return mvarRemetenteCNPJ
        End Get
        Set(ByVal Value As String)
            mvarRemetenteCNPJ = Value
        End Set
    End Property

    Public Property RemetenteNome() As String Implements iCTe.RemetenteNome
        Get
            Return mvarRemetenteNome
        End Get
        Set(ByVal Value As String)
            mvarRemetenteNome = Value
        End Set
    End Property

    Public Property INDIERem() As String Implements iCTe.INDIERem
        Get
            Return mvarRemetenteINDIERem
        End Get
        Set(ByVal Value As String)
            mvarRemetenteINDIERem = Value
        End Set
    End Property

    Public Property RemetenteFantasia() As String Implements iCTe.RemetenteFantasia
        Get
            Return mvarRemetenteFantasia
        End Get
        Set(ByVal Value As String)
            mvarRemetenteFantasia = Value
        End Set
    End Property

    Public Property RemetenteIE() As String Implements iCTe.RemetenteIE
        Get
            Return mvarRemetenteIE
        End Get
        Set(ByVal Value As String)
            mvarRemetenteIE = Value
        End Set
    End Property

    Public Property RemetenteEndereco() As String Implements iCTe.RemetenteEndereco
        Get
            Return mvarRemetenteEndereco
        End Get
        Set(ByVal Value As String)
            mvarRemetenteEndereco = Value
        End Set
    End Property

    Public Property RemetenteNumero() As String Implements iCTe.RemetenteNumero
        Get
            Return mvarRemetenteNumero
        End Get
        Set(ByVal Value As String)
            mvarRemetenteNumero = Value
        End Set
    End Property


    Public Property RemetenteComplemento() As String Implements iCTe.RemetenteComplemento
        Get
            Return mvarRemetenteComplemento
        End Get
        Set(ByVal Value As String)
            mvarRemetenteComplemento = Value
        End Set
    End Property

    Public Property RemetenteBairro() As String Implements iCTe.RemetenteBairro
        Get
            Return mvarRemetenteBairro
        End Get
        Set(ByVal Value As String)
            mvarRemetenteBairro = Value
        End Set
    End Property

    Public Property RemetenteCEP() As String Implements iCTe.RemetenteCEP
        Get
            Return mvarRemetenteCEP
        End Get
        Set(ByVal Value As String)
            mvarRemetenteCEP = Value
        End Set
    End Property

    Public Property RemetenteCidade() As String Implements iCTe.RemetenteCidade
        Get
            Return mvarRemetenteCidade
        End Get
        Set(ByVal Value As String)
            mvarRemetenteCidade = Value
        End Set
    End Property

    Public Property RemetenteCidadeIBGE() As String Implements iCTe.RemetenteCidadeIBGE
        Get
            Return mvarRemetenteCidadeIBGE
        End Get
        Set(ByVal Value As String)
            mvarRemetenteCidadeIBGE = Value
        End Set
    End Property

    Public Property RemetenteUF() As String Implements iCTe.RemetenteUF
        Get
            Return mvarRemetenteUF
        End Get
        Set(ByVal Value As String)
            mvarRemetenteUF = Value
        End Set
    End Property

    Public Property RemetentePais() As String Implements iCTe.RemetentePais
        Get
            Return mvarRemetentePais
        End Get
        Set(ByVal Value As String)
            mvarRemetentePais = Value
        End Set
    End Property

    ''' <summary>
    ''' The sender's country code and name come from these properties, while the taker, expeditor
    ''' and receiver addresses use fixed country values.
    ''' </summary>
    Public Property RemetentePaisIBGE() As String Implements iCTe.RemetentePaisIBGE
        Get
            Return mvarRemetentePaisIBGE
        End Get
        Set(ByVal Value As String)
            mvarRemetentePaisIBGE = Value
        End Set
    End Property

    Public Property RemetenteFone() As String Implements iCTe.RemetenteFone
        Get
            Return mvarRemetenteFone
        End Get
        Set(ByVal Value As String)
            mvarRemetenteFone = Value
        End Set
    End Property

    Public Property RemetenteEmail() As String Implements iCTe.RemetenteEmail
        Get
            Return mvarRemetenteEmail
        End Get
        Set(ByVal Value As String)
            mvarRemetenteEmail = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    'DADOS DO DESTINATARIO DO CTe---------------------------------------------------------------
    Private Shared mvarDestinatarioCNPJ, mvarDestinatarioNome As String
    Private Shared mvarDestinatarioFantasia, mvarDestinatarioIE, mvarDestinatarioEndereco, mvarDestinatarioNumero As String
    Private Shared mvarDestinatarioComplemento, mvarDestinatarioBairro, mvarDestinatarioCEP As String
    Private Shared mvarDestinatarioCidade, mvarDestinatarioCidadeIBGE, mvarDestinatarioUF As String
    Private Shared mvarDestinatarioPais, mvarDestinatarioPaisIBGE, mvarDestinatarioFone, mvarDestinatarioEmail As String

    Public Property DestinatarioCNPJ() As String Implements iCTe.DestinatarioCNPJ
        Get
            Return mvarDestinatarioCNPJ
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioCNPJ = Value
        End Set
    End Property

    Public Property DestinatarioNome() As String Implements iCTe.DestinatarioNome
        Get
            Return mvarDestinatarioNome
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioNome = Value
        End Set
    End Property

    ''' <summary>
    ''' Values 1 and 2 make GerarXML include the recipient's IE; any other value omits it.
    ''' </summary>
    Private Shared mvarDestinatarioINDIEDest As String
    Public Property INDIEDest() As String Implements iCTe.INDIEDest
        Get
            Return mvarDestinatarioINDIEDest
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioINDIEDest = Value
        End Set
    End Property

    Public Property DestinatarioFantasia() As String Implements iCTe.DestinatarioFantasia
        Get
            Return mvarDestinatarioFantasia
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioFantasia = Value
        End Set
    End Property

    Public Property DestinatarioIE() As String Implements iCTe.DestinatarioIE
        Get
            Return mvarDestinatarioIE
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioIE = Value
        End Set
    End Property

    Public Property DestinatarioEndereco() As String Implements iCTe.DestinatarioEndereco
        Get
            Return mvarDestinatarioEndereco
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioEndereco = Value
        End Set
    End Property

    Public Property DestinatarioNumero() As String Implements iCTe.DestinatarioNumero
        Get
            Return mvarDestinatarioNumero
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioNumero = Value
        End Set
    End Property


    Public Property DestinatarioComplemento() As String Implements iCTe.DestinatarioComplemento
        Get
            Return mvarDestinatarioComplemento
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioComplemento = Value
        End Set
    End Property

    Public Property DestinatarioBairro() As String Implements iCTe.DestinatarioBairro
        Get
            Return mvarDestinatarioBairro
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioBairro = Value
        End Set
    End Property

    Public Property DestinatarioCEP() As String Implements iCTe.DestinatarioCEP
        Get
            Return mvarDestinatarioCEP
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioCEP = Value
        End Set
    End Property

    Public Property DestinatarioCidade() As String Implements iCTe.DestinatarioCidade
        Get
            Return mvarDestinatarioCidade
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioCidade = Value
        End Set
    End Property

    Public Property DestinatarioCidadeIBGE() As String Implements iCTe.DestinatarioCidadeIBGE
        Get
            Return mvarDestinatarioCidadeIBGE
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioCidadeIBGE = Value
        End Set
    End Property

    Public Property DestinatarioUF() As String Implements iCTe.DestinatarioUF
        Get
            Return mvarDestinatarioUF
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioUF = Value
        End Set
    End Property

    Public Property DestinatarioPais() As String Implements iCTe.DestinatarioPais
        Get
            Return mvarDestinatarioPais
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioPais = Value
        End Set
    End Property

    Public Property DestinatarioPaisIBGE() As String Implements iCTe.DestinatarioPaisIBGE
        Get
            Return mvarDestinatarioPaisIBGE
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioPaisIBGE = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the value 1 makes GerarXML write ISUF, and then it writes 1.
    ''' </summary>
    Private Shared mvarDestinatarioSuframa As Integer
    Public Property DestinatarioSuframa() As Integer Implements iCTe.DestinatarioSuframa
        Get
            Return mvarDestinatarioSuframa
        End Get
        Set(ByVal Value As Integer)
            mvarDestinatarioSuframa = Value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is declared among the road-mode fields, but this property sits with the
    ''' recipient properties; GerarXML reads it twice, for indGlobalizado and for the toma4 name.
    ''' </summary>
    Public Property CteGlobalizado() As Integer Implements iCTe.CteGlobalizado
        Get
            Return mvarCteGlobalizado
        End Get
        Set(ByVal value As Integer)
            mvarCteGlobalizado = value
        End Set
    End Property

    Public Property DestinatarioFone() As String Implements iCTe.DestinatarioFone
        Get
            Return mvarDestinatarioFone
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioFone = Value
        End Set
    End Property

    Public Property DestinatarioEmail() As String Implements iCTe.DestinatarioEmail
        Get
            Return mvarDestinatarioEmail
        End Get
        Set(ByVal Value As String)
            mvarDestinatarioEmail = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    'DADOS DO Expedidor-----------------------------------------------------------------------
    Private Shared mvarExpedidorCNPJ, mvarExpedidorNome As String
    ''' <summary>
    ''' An empty or Nothing ExpedidorCNPJ suppresses exped. In the subcontracting branch a non-empty
    ''' one also names the previous issuer in emiDocAnt.
    ''' </summary>
    Private Shared mvarExpedidorFantasia, mvarExpedidorIE, mvarExpedidorEndereco, mvarExpedidorNumero As String
    Private Shared mvarExpedidorComplemento, mvarExpedidorBairro, mvarExpedidorCEP As String
    Private Shared mvarExpedidorCidade, mvarExpedidorCidadeIBGE, mvarExpedidorUF As String
    Private Shared mvarExpedidorPais, mvarExpedidorPaisIBGE, mvarExpedidorFone, mvarExpedidorEmail As String

    Public Property ExpedidorCNPJ() As String Implements iCTe.ExpedidorCNPJ
        Get
            Return mvarExpedidorCNPJ
        End Get
        Set(ByVal Value As String)
            mvarExpedidorCNPJ = Value
        End Set
    End Property

    Public Property ExpedidorNome() As String Implements iCTe.ExpedidorNome
        Get
            Return mvarExpedidorNome
        End Get
        Set(ByVal Value As String)
            mvarExpedidorNome = Value
        End Set
    End Property

    Public Property ExpedidorFantasia() As String Implements iCTe.ExpedidorFantasia
        Get
            Return mvarExpedidorFantasia
        End Get
        Set(ByVal Value As String)
            mvarExpedidorFantasia = Value
        End Set
    End Property

    Public Property ExpedidorIE() As String Implements iCTe.ExpedidorIE
        Get
            Return mvarExpedidorIE
        End Get
        Set(ByVal Value As String)
            mvarExpedidorIE = Value
        End Set
    End Property

    Public Property ExpedidorEndereco() As String Implements iCTe.ExpedidorEndereco
        Get
            Return mvarExpedidorEndereco
        End Get
        Set(ByVal Value As String)
            mvarExpedidorEndereco = Value
        End Set
    End Property

    Public Property ExpedidorNumero() As String Implements iCTe.ExpedidorNumero
        Get
            Return mvarExpedidorNumero
        End Get
        Set(ByVal Value As String)
            mvarExpedidorNumero = Value
        End Set
    End Property


    Public Property ExpedidorComplemento() As String Implements iCTe.ExpedidorComplemento
        Get
            Return mvarExpedidorComplemento
        End Get
        Set(ByVal Value As String)
            mvarExpedidorComplemento = Value
        End Set
    End Property

    Public Property ExpedidorBairro() As String Implements iCTe.ExpedidorBairro
        Get
            Return mvarExpedidorBairro
        End Get
        Set(ByVal Value As String)
            mvarExpedidorBairro = Value
        End Set
    End Property

    Public Property ExpedidorCEP() As String Implements iCTe.ExpedidorCEP
        Get
            Return mvarExpedidorCEP
        End Get
        Set(ByVal Value As String)
            mvarExpedidorCEP = Value
        End Set
    End Property

    Public Property ExpedidorCidade() As String Implements iCTe.ExpedidorCidade
        Get
            Return mvarExpedidorCidade
        End Get
        Set(ByVal Value As String)
            mvarExpedidorCidade = Value
        End Set
    End Property

    Public Property ExpedidorCidadeIBGE() As String Implements iCTe.ExpedidorCidadeIBGE
        Get
            Return mvarExpedidorCidadeIBGE
        End Get
        Set(ByVal Value As String)
            mvarExpedidorCidadeIBGE = Value
        End Set
    End Property

    Public Property ExpedidorUF() As String Implements iCTe.ExpedidorUF
        Get
            Return mvarExpedidorUF
        End Get
        Set(ByVal Value As String)
            mvarExpedidorUF = Value
        End Set
    End Property

    Public Property ExpedidorPais() As String Implements iCTe.ExpedidorPais
        Get
            Return mvarExpedidorPais
        End Get
        Set(ByVal Value As String)
            mvarExpedidorPais = Value
        End Set
    End Property

    Public Property ExpedidorPaisIBGE() As String Implements iCTe.ExpedidorPaisIBGE
        Get
            Return mvarExpedidorPaisIBGE
        End Get
        Set(ByVal Value As String)
            mvarExpedidorPaisIBGE = Value
        End Set
    End Property

    Public Property ExpedidorFone() As String Implements iCTe.ExpedidorFone
        Get
            Return mvarExpedidorFone
        End Get
        Set(ByVal Value As String)
            mvarExpedidorFone = Value
        End Set
    End Property

    Public Property ExpedidorEmail() As String Implements iCTe.ExpedidorEmail
        Get
            Return mvarExpedidorEmail
        End Get
        Set(ByVal Value As String)
            mvarExpedidorEmail = Value
        End Set
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------
    'DADOS DO Redespacho-----------------------------------------------------------------------
    Private Shared mvarRedespachoCNPJ, mvarRedespachoNome As String
    ''' <summary>
    ''' Fills the receb group when RedespachoCNPJ is non-empty; unlike rem, exped and dest, its name
    ''' is never replaced in environment 2.
    ''' </summary>
    Private Shared mvarRedespachoFantasia, mvarRedespachoIE, mvarRedespachoEndereco, mvarRedespachoNumero As String
    Private Shared mvarRedespachoComplemento, mvarRedespachoBairro, mvarRedespachoCEP As String
    Private Shared mvarRedespachoCidade, mvarRedespachoCidadeIBGE, mvarRedespachoUF As String
    Private Shared mvarRedespachoPais, mvarRedespachoPaisIBGE, mvarRedespachoFone, mvarRedespachoEmail As String

    Public Property RedespachoCNPJ() As String Implements iCTe.RedespachoCNPJ
        Get
            Return mvarRedespachoCNPJ
        End Get
        Set(ByVal Value As String)
            mvarRedespachoCNPJ = Value
        End Set
    End Property

    Public Property RedespachoNome() As String Implements iCTe.RedespachoNome
        Get
            Return mvarRedespachoNome
        End Get
        Set(ByVal Value As String)
            mvarRedespachoNome = Value
        End Set
    End Property

    Public Property RedespachoFantasia() As String Implements iCTe.RedespachoFantasia
        Get
            Return mvarRedespachoFantasia
        End Get
        Set(ByVal Value As String)
            mvarRedespachoFantasia = Value
        End Set
    End Property

    Public Property RedespachoIE() As String Implements iCTe.RedespachoIE
        Get
            Return mvarRedespachoIE
        End Get
        Set(ByVal Value As String)
            mvarRedespachoIE = Value
        End Set
    End Property

    Public Property RedespachoEndereco() As String Implements iCTe.RedespachoEndereco
        Get
            Return mvarRedespachoEndereco
        End Get
        Set(ByVal Value As String)
            mvarRedespachoEndereco = Value
        End Set
    End Property

    Public Property RedespachoNumero() As String Implements iCTe.RedespachoNumero
        Get
            Return mvarRedespachoNumero
        End Get
        Set(ByVal Value As String)
            mvarRedespachoNumero = Value
        End Set
    End Property


    Public Property RedespachoComplemento() As String Implements iCTe.RedespachoComplemento
        Get
            Return mvarRedespachoComplemento
        End Get
        Set(ByVal Value As String)
            mvarRedespachoComplemento = Value
        End Set
    End Property

    Public Property RedespachoBairro() As String Implements iCTe.RedespachoBairro
        Get
            Return mvarRedespachoBairro
        End Get
        Set(ByVal Value As String)
            mvarRedespachoBairro = Value
        End Set
    End Property

    Public Property RedespachoCEP() As String Implements iCTe.RedespachoCEP
        Get
            Return mvarRedespachoCEP
        End Get
        Set(ByVal Value As String)
            mvarRedespachoCEP = Value
        End Set
    End Property

    Public Property RedespachoCidade() As String Implements iCTe.RedespachoCidade
        Get
            Return mvarRedespachoCidade
        End Get
        Set(ByVal Value As String)
            mvarRedespachoCidade = Value
        End Set
    End Property

    Public Property RedespachoCidadeIBGE() As String Implements iCTe.RedespachoCidadeIBGE
        Get
            Return mvarRedespachoCidadeIBGE
        End Get
        Set(ByVal Value As String)
            mvarRedespachoCidadeIBGE = Value
        End Set
    End Property

    Public Property RedespachoUF() As String Implements iCTe.RedespachoUF
        Get
            Return mvarRedespachoUF
        End Get
        Set(ByVal Value As String)
            mvarRedespachoUF = Value
        End Set
    End Property

    Public Property RedespachoPais() As String Implements iCTe.RedespachoPais
        Get
            Return mvarRedespachoPais
        End Get
        Set(ByVal Value As String)
            mvarRedespachoPais = Value
        End Set
    End Property

    Public Property RedespachoPaisIBGE() As String Implements iCTe.RedespachoPaisIBGE
        Get
            Return mvarRedespachoPaisIBGE
        End Get
        Set(ByVal Value As String)
            mvarRedespachoPaisIBGE = Value
        End Set
    End Property

    Public Property RedespachoFone() As String Implements iCTe.RedespachoFone
        Get
            Return mvarRedespachoFone
        End Get
        Set(ByVal Value As String)
            mvarRedespachoFone = Value
        End Set
    End Property

    Public Property RedespachoEmail() As String Implements iCTe.RedespachoEmail
        Get
            Return mvarRedespachoEmail
        End Get
        Set(ByVal Value As String)
            mvarRedespachoEmail = Value
        End Set
    End Property


    'DADOS DE CONTROLE----------------------------------------------
    Private Shared mvarSefazMotivo As String
    ''' <summary>
    ''' Reply fields filled by the web-service methods. ConsultarLote clears four of them first,
    ''' while the other methods only overwrite what the reply contains, so values from an earlier
    ''' call can remain.
    ''' </summary>
    Private Shared mvarSefazDataHoraRecibo As String
    Private Shared mvarSefazNumeroProtocolo As String
    Private Shared mvarSefazNumeroRecibo As String
    Private Shared mvarSefazStatus As String

    ''' <summary>
    ''' Branch settings filled by CarregaConfig; the methods shown take their paths, certificate
    ''' numbers and state codes from parameters or queries rather than from these fields.
    ''' </summary>
    Private Shared mvarConfCaminhoCte As String
    Private Shared mvarConfNumeroSerie As String
    Private Shared mvarConfCodigoUF As String
    Private Shared mvarConfAmbiente As String

    Private Shared mvarConfCodigoFilial As Integer


    ''' <summary>
    ''' A String; CartaCTE compares it with the number 135 and ConsultaCTE with the text 100 and
    ''' 101.
    ''' </summary>
    Public Property SefazStatus() As String Implements iCTe.SefazStatus
        Get
            Return mvarSefazStatus
        End Get
        Set(ByVal Value As String)
            mvarSefazStatus = Value
        End Set
    End Property


    Public Property SefazMotivo() As String Implements iCTe.SefazMotivo
        Get
            Return mvarSefazMotivo
        End Get
        Set(ByVal Value As String)
            mvarSefazMotivo = Value
        End Set
    End Property

    Public Property SefazDataHoraRecibo() As String Implements iCTe.SefazDataHoraRecibo
        Get
            Return mvarSefazDataHoraRecibo
        End Get
        Set(ByVal Value As String)
            mvarSefazDataHoraRecibo = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by EnviaLoteCTE from infRec/nRec and cleared there before each reply is parsed.
    ''' </summary>
    Public Property SefazNumeroRecibo() As String Implements iCTe.SefazNumeroRecibo
        Get
            Return mvarSefazNumeroRecibo
        End Get
        Set(ByVal Value As String)
            mvarSefazNumeroRecibo = Value
        End Set
    End Property

    Public Property SefazNumeroProtocolo() As String Implements iCTe.SefazNumeroProtocolo
        Get
            Return mvarSefazNumeroProtocolo
        End Get
        Set(ByVal Value As String)
            mvarSefazNumeroProtocolo = Value
        End Set
    End Property


    ''' <summary>
    ''' Filled from filCaminhoPrincipalReg by CarregaConfig; GerarXML writes to its own fixed folder
    ''' instead.
    ''' </summary>
    Public Property ConfCaminhoCte() As String Implements iCTe.ConfCaminhoCte
        Get
            Return mvarConfCaminhoCte
        End Get
        Set(ByVal Value As String)
            mvarConfCaminhoCte = Value
        End Set
    End Property

    Public Property ConfNumeroSerie() As String Implements iCTe.ConfNumeroSerie
        Get
            Return mvarConfNumeroSerie
        End Get
        Set(ByVal Value As String)
            mvarConfNumeroSerie = Value
        End Set
    End Property

    Public Property ConfCodigoUF() As String Implements iCTe.ConfCodigoUF
        Get
            Return mvarConfCodigoUF
        End Get
        Set(ByVal Value As String)
            mvarConfCodigoUF = Value
        End Set
    End Property

    Public Property ConfAmbiente() As String Implements iCTe.ConfAmbiente
        Get
            Return mvarConfAmbiente
        End Get
        Set(ByVal Value As String)
            mvarConfAmbiente = Value
        End Set
    End Property

    Public Property ConfCodigoFilial() As Integer Implements iCTe.ConfCodigoFilial
        Get
            Return mvarConfCodigoFilial
        End Get
        Set(ByVal Value As Integer)
            mvarConfCodigoFilial = Value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented instance property, not Shared, set by CarregaConfig from filTPEmiss. It has
    ''' no Implements clause, and the tpEmiss parameters of the service methods shadow it inside
    ''' those methods.
    ''' </summary>
    Public Property tpEmiss() As String

#End Region

    ''' <summary>
    ''' Resets only CTeCodigo and CTeAmbiente to zero. Every other Shared field, arrays included,
    ''' keeps its value, so a caller reusing the object must reassign everything the next document
    ''' needs.
    ''' </summary>
    Public Sub Limpar() Implements iCTe.Limpar
        mvarCTeCodigo = 0
        mvarCTeAmbiente = 0

    End Sub


    ''' <summary>
    ''' Loads one branch's settings from cFilial, joined to its city and state, into the
    ''' environment, path, certificate number, state code and emission-type properties.
    ''' </summary>
    Public Sub CarregaConfig(ByVal CodigoFilial As Integer) Implements iCTe.CarregaConfig
        Dim strSelect As String
        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim db As New Banco.DB

        ' CodigoFilial is an Integer, so the concatenated WHERE clause holds only digits.
        strSelect = "Select Ambiente,filCaminhoPrincipalReg,filNumeroSerie,estCodigoIBGE, filTPEmiss FROM cFilial "
        strSelect = strSelect & " INNER JOIN cCidade ON cFilial.cidCodigo = cCidade.cidCodigo "
        strSelect = strSelect & " INNER JOIN cEstado ON cCidade.estCodigo = cEstado.estCodigo "
        strSelect = strSelect & " WHERE filCodigo = " & CodigoFilial

        ' ExecutaSelect returns an adapter for the query, and Fill loads the result into the first
        ' table of ds.
        da = db.ExecutaSelect(strSelect)
        da.Fill(ds)


        ' Rows(0) assumes the branch exists; with no matching row the indexer throws and nothing
        ' is assigned.
        With ds.Tables(0).Rows(0)

            ' Prefixing 0 turns an Ambiente of 1 into 01; the Integer property stores 1, while
            ' ConfAmbiente keeps the text 01.
            CTeAmbiente = "0" & .Item("Ambiente").ToString
            ConfAmbiente = "0" & .Item("Ambiente").ToString
            ' DBNull.ToString returns an empty string, so a null path or state code becomes empty
            ' text instead of raising an error.
            ConfCaminhoCte = .Item("filCaminhoPrincipalReg").ToString & ""
            ' The stored certificate number is kept as text with a leading 0 placed in front of
            ' it.
            ConfNumeroSerie = "0" & .Item("filNumeroSerie").ToString
            ConfCodigoUF = .Item("estCodigoIBGE").ToString & ""
            ' Sets the instance property tpEmiss, not the Shared CTeTpEmiss that GerarXML and
            ' GeraChave read.
            tpEmiss = .Item("filTPEmiss").ToString & ""
        End With

    End Sub


    ''' <summary>
    ''' Writes the CT-e XML for the values in the Shared fields to a file named after its access
    ''' key, then stores the file text in cConhecimento.xmlgerado for the row whose ctrCodigo is
    ''' Codigo. Codigo is used only to query attached documents and to target that update. On
    ''' success Retorno holds the key and MsgErro is empty; a failure inside the Try leaves Retorno
    ''' empty and puts the exception text in MsgErro.
    ''' </summary>
    Public Sub GerarXML(ByVal Codigo As Integer) Implements iCTe.GerarXML
        ' Fixed output folder, created on first use so the writer can open its file inside it.
        Dim strEndereco As String = "C:\Program Files\VALMENO\CTEv2\xmlgerados"
        Dim sChave As String
        Dim myXmlTextWriter As Xml.XmlTextWriter
        If Not System.IO.Directory.Exists(strEndereco) Then
            System.IO.Directory.CreateDirectory(strEndereco)
        End If

        ' Runs before the writer is created because the key names the file, and before cDV is
        ' written because GeraChave also sets CTeDigitoVerificadorChave.
        sChave = Me.GeraChave()
        ' A Nothing encoding makes XmlTextWriter write UTF-8. The file is opened here, outside the
        ' Try, so a failure to create it reaches the caller instead of MsgErro.
        myXmlTextWriter = New Xml.XmlTextWriter(strEndereco & "\Cte" & sChave & ".xml", Nothing)

        Try


            ' Stored in the Shared key field so the QR text at the end and the Retorno assignment
            ' read the same value as the file name.
            CTeChave = sChave
            ' Cleared first, so any failure below leaves Retorno empty; it becomes the key only
            ' after the file is written and stored.
            Retorno = ""

            ' Grava o documento a tags 
            myXmlTextWriter.WriteStartDocument()
            ' Root element with the default namespace; children written without a namespace
            ' inherit it, so the whole document uses that one namespace.
            myXmlTextWriter.WriteStartElement("CTe", "http://www.portalfiscal.inf.br/cte")
            myXmlTextWriter.WriteStartElement("infCte")


            ' Id is the text CTe followed by the key computed above, and versao is always 3.00.
            myXmlTextWriter.WriteAttributeString("Id", "CTe" & sChave)
            myXmlTextWriter.WriteAttributeString("versao", "3.00")

            ' Every WriteStartElement must be matched by a WriteEndElement at the same nesting
            ' level. The writer emits elements in call order, so moving a call moves the element
            ' and can close the wrong parent.
            myXmlTextWriter.WriteStartElement("ide") '1 - IDE(Identificação)
            myXmlTextWriter.WriteElementString("cUF", EmitenteUFIBGE)
            ' Eight-digit code taken from the document number, the same value as the key's code
            ' segment: 123 becomes 00000123.
            myXmlTextWriter.WriteElementString("cCT", Format(CTeNumero, "00000000"))
            myXmlTextWriter.WriteElementString("CFOP", CTeCFOP)
            myXmlTextWriter.WriteElementString("natOp", CTeNatureza)
            myXmlTextWriter.WriteElementString("mod", "57")
            myXmlTextWriter.WriteElementString("serie", CTeSerie)
            ' Unpadded number; for 123 the element holds 123.
            myXmlTextWriter.WriteElementString("nCT", CTeNumero)



            Dim dhEmi As String
            Dim dataHoraAtual As Date = Now()

            ' Timestamp built from the current clock as yyyy-MM-dd, the letter T and HH:mm:ss,
            ' followed by the EmitenteUTC text; CTeDataEmissao is not used here.
            dhEmi = Format(dataHoraAtual, "yyyy-MM-dd") & "T" & Format(dataHoraAtual, "HH:mm:ss") & EmitenteUTC

            myXmlTextWriter.WriteElementString("dhEmi", dhEmi)
            'Tipo de Impressão: 1-Retrato / 2-Paisagem
            myXmlTextWriter.WriteElementString("tpImp", "1")
            'Tipo de Emissão: 1-Normal / 2-Contingência FS / 3-Contingência SCAN / 4-Contingência DPEC  / 5-Contingência FSDA
            myXmlTextWriter.WriteElementString("tpEmis", CTeTpEmiss)
            ' Reads the digit that GeraChave just stored, so it always matches the last character
            ' of the key in the Id attribute.
            myXmlTextWriter.WriteElementString("cDV", CTeDigitoVerificadorChave)
            myXmlTextWriter.WriteElementString("tpAmb", CTeAmbiente)
            myXmlTextWriter.WriteElementString("tpCTe", CTeTipoCTe)
            'Identificador do processo de emissão: 0-emissão do CTe com aplicativo do contribuinte;
            '1-emissão do CTe avulsa, pelo Fisco;
            '2-emissão do CTe avulsa, pelo contribuinte com seu certificado digital, 
            'através do site do Fisco;
            '3-emissão do CTe pelo contribuinte com aplicativo fornecido pelo Fisco.		
            myXmlTextWriter.WriteElementString("procEmi", "0") 'Obrigatório
            myXmlTextWriter.WriteElementString("verProc", CTeVersao)

            ' Only the value 1 produces indGlobalizado, which is then written as 1; any other
            ' value omits the element.
            If CteGlobalizado = 1 Then
                myXmlTextWriter.WriteElementString("indGlobalizado", CteGlobalizado)
            End If


            ' Len returns 0 for Nothing, so both Nothing and empty skip refCTE.
            If Len(CTEChaveReferenciado) > 0 Then
                myXmlTextWriter.WriteElementString("refCTE", CTEChaveReferenciado)
            End If


            ' The sending place, modal, service type, and start and end places follow in this
            ' fixed order; modal is always 01 in this method.
            myXmlTextWriter.WriteElementString("cMunEnv", CTeCidadeEnvioIBGE) 'Obrigatório
            myXmlTextWriter.WriteElementString("xMunEnv", CTeCidadeEnvio) 'Obrigatório
            myXmlTextWriter.WriteElementString("UFEnv", CTeUFEnvio) 'Obrigatório
            'CTe Rodoviário
            myXmlTextWriter.WriteElementString("modal", "01")
            myXmlTextWriter.WriteElementString("tpServ", CTeTipoServ)

            myXmlTextWriter.WriteElementString("cMunIni", CTeCidadeInicioIBGE) 'Obrigatório
            myXmlTextWriter.WriteElementString("xMunIni", CTeCidadeInicio) 'Obrigatório
            myXmlTextWriter.WriteElementString("UFIni", CTeUFInicio) 'Obrigatório
            myXmlTextWriter.WriteElementString("cMunFim", CTeCidadeTerminoIBGE) 'Obrigatório
            myXmlTextWriter.WriteElementString("xMunFim", CTeCidadeTermino) 'Obrigatório
            myXmlTextWriter.WriteElementString("UFFim", CTeUFTermino) 'Obrigatório
            ' retira is written as 1 on every document.
            myXmlTextWriter.WriteElementString("retira", "1") 'Obrigatório


            ' TipoTomador 4 writes the taker in full under toma4; other codes are written as a
            ' bare toma value under toma3. Both layouts write indIEToma first, so that element
            ' comes before the taker group.
            If TipoTomador <> 4 Then
                myXmlTextWriter.WriteElementString("indIEToma", INDIEToma)
                myXmlTextWriter.WriteStartElement("toma3")
                myXmlTextWriter.WriteElementString("toma", TipoTomador)
                myXmlTextWriter.WriteEndElement()
            Else
                myXmlTextWriter.WriteElementString("indIEToma", INDIEToma)
                myXmlTextWriter.WriteStartElement("toma4")
                myXmlTextWriter.WriteElementString("toma", "4")
                ' Identifier length decides the tag: more than 11 characters, such as a 14-digit
                ' value, gives CNPJ, and 11 or fewer gives CPF. A Nothing value has length 0 and
                ' is written as an empty CPF.
                If Len(TomadorCNPJ) > 11 Then
                    myXmlTextWriter.WriteElementString("CNPJ", TomadorCNPJ)
                Else
                    myXmlTextWriter.WriteElementString("CPF", TomadorCNPJ)
                End If
                myXmlTextWriter.WriteElementString("IE", TomadorIE) 'Obrigatório

                ' Globalized documents name the taker DIVERSOS instead of TomadorNome.
                If CteGlobalizado = 1 Then
                    myXmlTextWriter.WriteElementString("xNome", "DIVERSOS")
                Else

                    myXmlTextWriter.WriteElementString("xNome", TomadorNome) 'Obrigatório
                End If

                myXmlTextWriter.WriteStartElement("enderToma")
                myXmlTextWriter.WriteElementString("xLgr", TomadorEndereco) 'Obrigatório
                myXmlTextWriter.WriteElementString("nro", TomadorNumero) 'Obrigatório
                myXmlTextWriter.WriteElementString("xBairro", TomadorBairro)
                myXmlTextWriter.WriteElementString("cMun", TomadorCidadeIBGE)
                myXmlTextWriter.WriteElementString("xMun", TomadorCidade)
                myXmlTextWriter.WriteElementString("CEP", TomadorCEP)
                myXmlTextWriter.WriteElementString("UF", TomadorUF)
                ' Country code and name are fixed for the taker, expeditor and receiver addresses,
                ' while the sender and recipient take theirs from their PaisIBGE and Pais
                ' properties.
                myXmlTextWriter.WriteElementString("cPais", "1058")
                myXmlTextWriter.WriteElementString("xPais", "BRASIL")
                myXmlTextWriter.WriteEndElement()


                ' Closes toma4; the next WriteEndElement, shared by both layouts, closes ide.
                myXmlTextWriter.WriteEndElement()
            End If
            ' Closes ide, which was opened before cUF.
            myXmlTextWriter.WriteEndElement()




            ' compl is always emitted and holds xObs even when CTeObservacao is empty.
            myXmlTextWriter.WriteStartElement("compl")
            myXmlTextWriter.WriteElementString("xObs", CTeObservacao)
            myXmlTextWriter.WriteEndElement()

            'Dados do Emitente
            myXmlTextWriter.WriteStartElement("emit")
            myXmlTextWriter.WriteElementString("CNPJ", EmitenteCNPJ) 'Obrigatório
            myXmlTextWriter.WriteElementString("IE", EmitenteIE) 'Obrigatório
            myXmlTextWriter.WriteElementString("xNome", EmitenteNome) 'Obrigatório
            ' xFant is written even when EmitenteFantasia is empty, unlike the xFantasia elements
            ' of the other parties, which are skipped when empty.
            myXmlTextWriter.WriteElementString("xFant", EmitenteFantasia)

            myXmlTextWriter.WriteStartElement("enderEmit") 'Obrigatório
            myXmlTextWriter.WriteElementString("xLgr", EmitenteEndereco) 'Obrigatório
            myXmlTextWriter.WriteElementString("nro", EmitenteNumero) 'Obrigatório
            myXmlTextWriter.WriteElementString("xBairro", EmitenteBairro) 'Obrigatório
            myXmlTextWriter.WriteElementString("cMun", EmitenteCidadeIBGE) 'Obrigatório
            myXmlTextWriter.WriteElementString("xMun", EmitenteCidade) 'Obrigatório
            myXmlTextWriter.WriteElementString("CEP", EmitenteCEP)
            myXmlTextWriter.WriteElementString("UF", EmitenteUF) 'Obrigatório
            myXmlTextWriter.WriteElementString("fone", EmitenteFone)
            ' The first call closes enderEmit and the second closes emit.
            myXmlTextWriter.WriteEndElement()
            myXmlTextWriter.WriteEndElement()

            'REMETENTE
            myXmlTextWriter.WriteStartElement("rem") 'Condicional
            ' Same length rule as for the taker: more than 11 characters means CNPJ, otherwise
            ' CPF.
            If Len(RemetenteCNPJ) > 11 Then
                myXmlTextWriter.WriteElementString("CNPJ", RemetenteCNPJ)
            Else
                myXmlTextWriter.WriteElementString("CPF", RemetenteCNPJ)
            End If

            ' INDIERem is compared numerically; only 1 or 2 add the IE element, and other values
            ' omit it.
            If INDIERem = 1 Or INDIERem = 2 Then
                'Informar Sempre para Contribuintes Tributados ICMS Normal e Simples Nacional
                myXmlTextWriter.WriteElementString("IE", RemetenteIE)
            End If

            ' Environment 2 replaces the sender's name with a fixed homologation notice; the same
            ' swap is applied to exped and dest, but not to receb.
            If CTeAmbiente <> 2 Then
                myXmlTextWriter.WriteElementString("xNome", RemetenteNome)
            Else
                myXmlTextWriter.WriteElementString("xNome", "CT-E EMITIDO EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL")
            End If

            ' xFantasia is optional and is skipped when the property is Nothing or empty.
            If Len(RemetenteFantasia) > 0 Then
                myXmlTextWriter.WriteElementString("xFantasia", RemetenteFantasia)
            End If
            ' fone is always written, even when empty.
            myXmlTextWriter.WriteElementString("fone", RemetenteFone)
            myXmlTextWriter.WriteStartElement("enderReme") 'Condicional
            myXmlTextWriter.WriteElementString("xLgr", RemetenteEndereco) 'Obrigatório
            myXmlTextWriter.WriteElementString("nro", RemetenteNumero) 'Obrigatório
            myXmlTextWriter.WriteElementString("xBairro", RemetenteBairro) 'Obrigatório
            myXmlTextWriter.WriteElementString("cMun", RemetenteCidadeIBGE) 'Obrigatório
            myXmlTextWriter.WriteElementString("xMun", RemetenteCidade) 'Obrigatório
            myXmlTextWriter.WriteElementString("CEP", RemetenteCEP)
            myXmlTextWriter.WriteElementString("UF", RemetenteUF)
            ' The sender's country comes from RemetentePaisIBGE and RemetentePais, so these must
            ' be filled for the element to carry values.
            myXmlTextWriter.WriteElementString("cPais", RemetentePaisIBGE)
            myXmlTextWriter.WriteElementString("xPais", RemetentePais)

            myXmlTextWriter.WriteEndElement()
            ' The first call closes enderReme and the second closes rem.
            myXmlTextWriter.WriteEndElement()

            ' Expedidor
            If ExpedidorCNPJ <> "" Then
                ' VB string comparison treats Nothing as equal to the empty string, so the If
                ' above skips exped for both.
                myXmlTextWriter.WriteStartElement("exped")
                If Len(ExpedidorCNPJ) > 11 Then
                    myXmlTextWriter.WriteElementString("CNPJ", ExpedidorCNPJ)
                Else
                    myXmlTextWriter.WriteElementString("CPF", ExpedidorCNPJ)
                End If
                ' IE is always written for the expeditor, with no INDIE-style check as for sender
                ' and recipient.
                myXmlTextWriter.WriteElementString("IE", ExpedidorIE)

                If CTeAmbiente <> 2 Then
                    myXmlTextWriter.WriteElementString("xNome", ExpedidorNome)
                Else
                    myXmlTextWriter.WriteElementString("xNome", "CT-E EMITIDO EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL")
                End If

                If Len(ExpedidorFantasia) > 0 Then
                    myXmlTextWriter.WriteElementString("xFantasia", ExpedidorFantasia)
                End If
                myXmlTextWriter.WriteElementString("fone", ExpedidorFone)
                myXmlTextWriter.WriteStartElement("enderExped") 'Condicional
                myXmlTextWriter.WriteElementString("xLgr", ExpedidorEndereco) 'Obrigatório
                myXmlTextWriter.WriteElementString("nro", ExpedidorNumero) 'Obrigatório
                myXmlTextWriter.WriteElementString("xBairro", ExpedidorBairro) 'Obrigatório
                myXmlTextWriter.WriteElementString("cMun", ExpedidorCidadeIBGE) 'Obrigatório
                myXmlTextWriter.WriteElementString("xMun", ExpedidorCidade) 'Obrigatório
                myXmlTextWriter.WriteElementString("CEP", ExpedidorCEP)
                myXmlTextWriter.WriteElementString("UF", ExpedidorUF)
                myXmlTextWriter.WriteElementString("cPais", "1058")
                myXmlTextWriter.WriteElementString("xPais", "BRASIL")

                myXmlTextWriter.WriteEndElement()
                ' The first call closes enderExped and the second closes exped.
                myXmlTextWriter.WriteEndElement()

            End If

            'Recebedor
            If RedespachoCNPJ <> "" Then
                ' The receiver group is built from the Redespacho* fields and is skipped when
                ' RedespachoCNPJ is Nothing or empty.
                myXmlTextWriter.WriteStartElement("receb")
                If Len(RedespachoCNPJ) > 11 Then
                    myXmlTextWriter.WriteElementString("CNPJ", RedespachoCNPJ)
                Else
                    myXmlTextWriter.WriteElementString("CPF", RedespachoCNPJ)
                End If
                myXmlTextWriter.WriteElementString("IE", RedespachoIE)
                ' The name is written as stored; the environment 2 substitution used for the other
                ' parties is not applied here.
                myXmlTextWriter.WriteElementString("xNome", RedespachoNome)
                If Len(RedespachoFantasia) > 0 Then
                    myXmlTextWriter.WriteElementString("xFantasia", RedespachoFantasia)
                End If
                myXmlTextWriter.WriteElementString("fone", RedespachoFone)
                myXmlTextWriter.WriteStartElement("enderReceb") 'Condicional
                myXmlTextWriter.WriteElementString("xLgr", RedespachoEndereco) 'Obrigatório
                myXmlTextWriter.WriteElementString("nro", RedespachoNumero) 'Obrigatório
                myXmlTextWriter.WriteElementString("xBairro", RedespachoBairro) 'Obrigatório
                myXmlTextWriter.WriteElementString("cMun", RedespachoCidadeIBGE) 'Obrigatório
                myXmlTextWriter.WriteElementString("xMun", RedespachoCidade) 'Obrigatório
                myXmlTextWriter.WriteElementString("CEP", RedespachoCEP)
                myXmlTextWriter.WriteElementString("UF", RedespachoUF)
                myXmlTextWriter.WriteElementString("cPais", "1058")
                myXmlTextWriter.WriteElementString("xPais", "BRASIL")

                myXmlTextWriter.WriteEndElement()
                ' The first call closes enderReceb and the second closes receb.
                myXmlTextWriter.WriteEndElement()
            End If


            ' dest is written on every document, even when the recipient fields are empty.
            myXmlTextWriter.WriteStartElement("dest") 'Condicional
            If Len(DestinatarioCNPJ) > 11 Then
                myXmlTextWriter.WriteElementString("CNPJ", DestinatarioCNPJ)
            Else
                myXmlTextWriter.WriteElementString("CPF", DestinatarioCNPJ)
            End If

            ' INDIEDest is compared numerically; only 1 or 2 add the recipient's IE.
            If INDIEDest = 1 Or INDIEDest = 2 Then
                'Informar Sempre para Contribuintes Tributados ICMS Normal e Simples Nacional
                myXmlTextWriter.WriteElementString("IE", DestinatarioIE)
            End If

            If CTeAmbiente <> 2 Then
                myXmlTextWriter.WriteElementString("xNome", DestinatarioNome)
            Else
                myXmlTextWriter.WriteElementString("xNome", "CT-E EMITIDO EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL")
            End If

            If Len(DestinatarioFantasia) > 0 Then
                myXmlTextWriter.WriteElementString("xFantasia", DestinatarioFantasia)
            End If
            myXmlTextWriter.WriteElementString("fone", DestinatarioFone)

            ' ISUF sits between fone and enderDest, following the order of these calls.
            If DestinatarioSuframa = 1 Then
                myXmlTextWriter.WriteElementString("ISUF", DestinatarioSuframa)
            End If

            myXmlTextWriter.WriteStartElement("enderDest") 'Condicional
            myXmlTextWriter.WriteElementString("xLgr", DestinatarioEndereco) 'Obrigatório
            myXmlTextWriter.WriteElementString("nro", DestinatarioNumero) 'Obrigatório
            myXmlTextWriter.WriteElementString("xBairro", DestinatarioBairro) 'Obrigatório
            myXmlTextWriter.WriteElementString("cMun", DestinatarioCidadeIBGE) 'Obrigatório
            myXmlTextWriter.WriteElementString("xMun", DestinatarioCidade) 'Obrigatório
            myXmlTextWriter.WriteElementString("CEP", DestinatarioCEP)
            myXmlTextWriter.WriteElementString("UF", DestinatarioUF)
            myXmlTextWriter.WriteElementString("cPais", DestinatarioPaisIBGE)
            myXmlTextWriter.WriteElementString("xPais", DestinatarioPais)

            myXmlTextWriter.WriteEndElement()
            ' The first call closes enderDest and the second closes dest.
            myXmlTextWriter.WriteEndElement()

            'valormercadoria
            myXmlTextWriter.WriteStartElement("vPrest")
            ' vTPrest and vRec come from the component totals, each given two decimals by
            ' FormataNumero.
            myXmlTextWriter.WriteElementString("vTPrest", FormataNumero(CteCompTotalFrete, 2))
            myXmlTextWriter.WriteElementString("vRec", FormataNumero(CteCompValorReceber, 2))
            Dim ii As Integer
            ' Scans slots 0 to 19. Because = Nothing on a String is true for both Nothing and
            ' empty, only named components with a positive value become Comp elements, in index
            ' order.
            For ii = 0 To 19
                If Not CteComponentes(ii) = Nothing Then
                    If CteComponentesValor(ii) > 0 Then
                        myXmlTextWriter.WriteStartElement("Comp")
                        myXmlTextWriter.WriteElementString("xNome", CteComponentes(ii).ToString)
                        ' The value passes through ToString and back to Double on its way to
                        ' FormataNumero, which then fixes two decimals with a dot.
                        myXmlTextWriter.WriteElementString("vComp", FormataNumero(CteComponentesValor(ii).ToString, 2))
                        myXmlTextWriter.WriteEndElement()
                    End If
                End If
            Next
            ' Closes vPrest after the last Comp.
            myXmlTextWriter.WriteEndElement()


            ' imp holds the ICMS group, vTotTrib, an optional ICMSUFFim and an optional
            ' infAdFisco, in that order.
            myXmlTextWriter.WriteStartElement("imp")

            myXmlTextWriter.WriteStartElement("ICMS") 'ICMS00 - Tributada Integralmente
            ' Each Case opens exactly one inner element. The first WriteEndElement after End
            ' Select closes it, and the second closes ICMS.
            Select Case CteICMSCST
                ' CST 00 writes base, rate and value from the plain ICMS fields, each with two
                ' decimals.
                Case "00"
                    myXmlTextWriter.WriteStartElement("ICMS00")
                    myXmlTextWriter.WriteElementString("CST", CteICMSCST)
                    myXmlTextWriter.WriteElementString("vBC", FormataNumero(CteICMSBaseCalculo, 2))
                    myXmlTextWriter.WriteElementString("pICMS", FormataNumero(CteICMSAliquota, 2))
                    myXmlTextWriter.WriteElementString("vICMS", FormataNumero(CteICMSValor, 2))



                Case "90"

                    ' EmitenteSimples is compared with 1. When it matches, the group is ICMSSN
                    ' with the CST and indSN 1 and no amounts; otherwise it is ICMS90 with pRedBC
                    ' fixed at 100.00 and vCred equal to vICMS.
                    If EmitenteSimples = 1 Then
                        myXmlTextWriter.WriteStartElement("ICMSSN")
                        myXmlTextWriter.WriteElementString("CST", CteICMSCST)
                        myXmlTextWriter.WriteElementString("indSN", "1")

                    Else
                        myXmlTextWriter.WriteStartElement("ICMS90")
                        myXmlTextWriter.WriteElementString("CST", CteICMSCST)
                        myXmlTextWriter.WriteElementString("pRedBC", FormataNumero(100, 2))
                        myXmlTextWriter.WriteElementString("vBC", FormataNumero(CteICMSBaseCalculo, 2))
                        myXmlTextWriter.WriteElementString("pICMS", FormataNumero(CteICMSAliquota, 2))
                        myXmlTextWriter.WriteElementString("vICMS", FormataNumero(CteICMSValor, 2))
                        myXmlTextWriter.WriteElementString("vCred", FormataNumero(CteICMSValor, 2))


                    End If

                Case "20"

                    ' CST 20 writes pRedBC fixed at 20.00 and takes base, rate and value from the
                    ' OutroEstado fields.
                    myXmlTextWriter.WriteStartElement("ICMS20")
                    myXmlTextWriter.WriteElementString("CST", CteICMSCST)
                    myXmlTextWriter.WriteElementString("pRedBC", "20.00")
                    myXmlTextWriter.WriteElementString("vBC", FormataNumero(CteICMSBaseCalculoOutroEstado, 2))
                    myXmlTextWriter.WriteElementString("pICMS", FormataNumero(CteICMSAliquotaOutroEstado, 2))
                    myXmlTextWriter.WriteElementString("vICMS", FormataNumero(CteICMSValorOutroEstado, 2))

                Case "99"
                    ' Assigns the Shared CST property, so the CST element below reads 90 and
                    ' CteICMSCST stays 90 after the call. A later GerarXML run without reassigning
                    ' it follows Case 90.
                    CteICMSCST = "90"
                    myXmlTextWriter.WriteStartElement("ICMSOutraUF")
                    myXmlTextWriter.WriteElementString("CST", CteICMSCST)
                    myXmlTextWriter.WriteElementString("pRedBCOutraUF", FormataNumero(100, 2))
                    myXmlTextWriter.WriteElementString("vBCOutraUF", FormataNumero(CteICMSBaseCalculoOutroEstado, 2))
                    myXmlTextWriter.WriteElementString("pICMSOutraUF", FormataNumero(CteICMSAliquotaOutroEstado, 2))
                    myXmlTextWriter.WriteElementString("vICMSOutraUF", FormataNumero(CteICMSValorOutroEstado, 2))

                Case "41" 'ICMS Isento  Simples isento 41
                    ' This ICMSSN carries only indSN 1 and has no CST element.
                    myXmlTextWriter.WriteStartElement("ICMSSN")
                    myXmlTextWriter.WriteElementString("indSN", "1")


                Case "40" 'ICMS Isento 
                    ' CST 40 is written inside an element named ICMS45, holding only the CST.
                    myXmlTextWriter.WriteStartElement("ICMS45")
                    myXmlTextWriter.WriteElementString("CST", "40")


                Case "60"
                    ' CST 60 reuses the OutroEstado fields for the retained base, value and rate,
                    ' and repeats the value as vCred.
                    myXmlTextWriter.WriteStartElement("ICMS60")
                    myXmlTextWriter.WriteElementString("CST", "60")
                    myXmlTextWriter.WriteElementString("vBCSTRet", FormataNumero(CteICMSBaseCalculoOutroEstado, 2))
                    myXmlTextWriter.WriteElementString("vICMSSTRet", FormataNumero(CteICMSValorOutroEstado, 2))
                    myXmlTextWriter.WriteElementString("pICMSSTRet", FormataNumero(CteICMSAliquotaOutroEstado, 2))
                    myXmlTextWriter.WriteElementString("vCred", FormataNumero(CteICMSValorOutroEstado, 2))

            End Select

            ' Closes the element opened by the Case, then ICMS.
            myXmlTextWriter.WriteEndElement()
            myXmlTextWriter.WriteEndElement()

            ' Estimated total tax, 16.06 percent of the freight total: a freight of 1000.00 gives
            ' 160.60.
            myXmlTextWriter.WriteElementString("vTotTrib", FormataNumero(CteCompTotalFrete * 0.1606, 2))

            ' INDIEToma is compared numerically and the states as strings; the block appears only
            ' when the indicator is not 1 and the end state differs from the issuer's. Example:
            ' with a base of 500.00, vFCPUFFim is 500.00 times 0.02, which is 10.00, matching the
            ' fixed pFCPUFFim of 2.00.
            If INDIEToma <> 1 And CTeUFTermino <> EmitenteUF Then
                myXmlTextWriter.WriteStartElement("ICMSUFFim")
                myXmlTextWriter.WriteElementString("vBCUFFim", FormataNumero(CteICMSBaseCalculo, 2))
                myXmlTextWriter.WriteElementString("pFCPUFFim", "2.00")
                myXmlTextWriter.WriteElementString("pICMSUFFim", FormataNumero(CTepICMSUFFim, 2))
                myXmlTextWriter.WriteElementString("pICMSInter", FormataNumero(CteICMSAliquota, 2))
                ' pICMSInterPart is fixed at 60.00, whatever the states involved.
                myXmlTextWriter.WriteElementString("pICMSInterPart", "60.00")
                myXmlTextWriter.WriteElementString("vFCPUFFim", FormataNumero(CteICMSBaseCalculo * 0.02, 2))
                myXmlTextWriter.WriteElementString("vICMSUFFim", FormataNumero(CTevICMSUFFim, 2))
                myXmlTextWriter.WriteElementString("vICMSUFIni", FormataNumero(CTevICMSUFIni, 2))
                myXmlTextWriter.WriteEndElement()
            End If

            ' Len returns 0 for Nothing, so infAdFisco appears only for non-empty text.
            If Len(CTeComplementares) > 0 Then
                myXmlTextWriter.WriteElementString("infAdFisco", CTeComplementares)
            End If
            ' Closes imp; everything written after this is a sibling of imp inside infCte.
            myXmlTextWriter.WriteEndElement()

            'Complementares 
            If CTeTipoServ = 1 And CTeTipoCTe = 1 Then
                ' Each branch creates its own Banco.DB and adapter, so every query here runs
                ' through a separate helper instance.
                Dim strCte As String
                Dim dbCte As New Banco.DB
                Dim daCte As New SqlClient.SqlDataAdapter
                Dim dsCte As New DataSet

                ' LEN(notChaveAcesso)>40 keeps only rows holding a full access key; rows typed
                ' CT-E COMPLEMENTO become one infCteComp each, in query order.
                strCte = "SELECT notChaveAcesso FROM dConhecimentoNota WHERE LEN(notChaveAcesso)>40 "
                strCte = strCte & " AND notTipo='CT-E COMPLEMENTO' "
                strCte = strCte & " AND ctrCodigo=" & Codigo
                daCte = dbCte.ExecutaSelect(strCte)
                daCte.Fill(dsCte)
                For i = 0 To dsCte.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infCteComp")
                    myXmlTextWriter.WriteElementString("chCTe", dsCte.Tables(0).Rows(i).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next
            ElseIf CTeTipoServ = 0 And CTeTipoCTe = 1 Then
                ' Same query and output as the branch above, for service type 0.
                Dim strCte As String
                Dim dbCte As New Banco.DB
                Dim daCte As New SqlClient.SqlDataAdapter
                Dim dsCte As New DataSet

                strCte = "SELECT notChaveAcesso FROM dConhecimentoNota WHERE LEN(notChaveAcesso)>40 "
                strCte = strCte & " AND notTipo='CT-E COMPLEMENTO' "
                strCte = strCte & " AND ctrCodigo=" & Codigo
                daCte = dbCte.ExecutaSelect(strCte)
                daCte.Fill(dsCte)
                For i = 0 To dsCte.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infCteComp")
                    myXmlTextWriter.WriteElementString("chCTe", dsCte.Tables(0).Rows(i).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next
            ElseIf CTeTipoServ = 0 And CTeTipoCTe = 3 Then
                ' Type 3 with service 0 builds infCTeNorm with cargo, NF-e keys and RNTRC, then
                ' infCteSub when CTEChaveOriginal is set; in this branch infCteSub comes after
                ' infModal.
                myXmlTextWriter.WriteStartElement("infCTeNorm")
                myXmlTextWriter.WriteStartElement("infCarga")
                ' vCarga and proPred open infCarga; proPred reads the backing field directly.
                myXmlTextWriter.WriteElementString("vCarga", FormataNumero(CteCargaValorNota, 2))
                myXmlTextWriter.WriteElementString("proPred", mvarCteCargaProdutoPredominante)
                Dim ia As Integer
                ' The same quantity scan as in the other branches: indexes 0 to 9, skipping empty
                ' codes and non-positive quantities.
                For ia = 0 To 9
                    If Not CteCargaUnidadeMedidaCodigo(ia) = Nothing Then
                        If CteCargaQtde(ia) > 0 Then
                            myXmlTextWriter.WriteStartElement("infQ")
                            myXmlTextWriter.WriteElementString("cUnid", CteCargaUnidadeMedidaCodigo(ia).ToString)
                            myXmlTextWriter.WriteElementString("tpMed", CteCargaUnidadeMedidaDescricao(ia).ToString)
                            myXmlTextWriter.WriteElementString("qCarga", FormataNumero(CteCargaQtde(ia).ToString, 4))
                            myXmlTextWriter.WriteEndElement()
                        End If
                    End If
                Next

                ' Closes infCarga; infDoc follows with the document references.
                myXmlTextWriter.WriteEndElement()
                myXmlTextWriter.WriteStartElement("infDoc")
                Dim strNotasCTe As String
                Dim dbNotasCte As New Banco.DB
                Dim daNotasCte As New SqlClient.SqlDataAdapter
                Dim dsNotasCte As New DataSet

                ' Only rows typed NF-E with a full key are listed, each as infNFe/chave.
                strNotasCTe = "SELECT notChaveAcesso FROM dConhecimentoNota WHERE LEN(notChaveAcesso)>40 "
                strNotasCTe = strNotasCTe & " AND notTipo='NF-E' "
                strNotasCTe = strNotasCTe & " AND ctrCodigo=" & Codigo
                daNotasCte = dbNotasCte.ExecutaSelect(strNotasCTe)
                daNotasCte.Fill(dsNotasCte)
                For ia = 0 To dsNotasCte.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infNFe")
                    myXmlTextWriter.WriteElementString("chave", dsNotasCte.Tables(0).Rows(ia).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next

                ' Closes infDoc.
                myXmlTextWriter.WriteEndElement()


                ' versaoModal is fixed at 3.00 and rodo carries only RNTRC.
                myXmlTextWriter.WriteStartElement("infModal")
                myXmlTextWriter.WriteAttributeString("versaoModal", "3.00")

                myXmlTextWriter.WriteStartElement("rodo")
                myXmlTextWriter.WriteElementString("RNTRC", CteRodoRNTRC)
                myXmlTextWriter.WriteEndElement()

                myXmlTextWriter.WriteEndElement()


                If Len(CTEChaveOriginal) > 0 Then
                    myXmlTextWriter.WriteStartElement("infCteSub")
                    myXmlTextWriter.WriteElementString("chCte", CTEChaveOriginal)
                    myXmlTextWriter.WriteStartElement("tomaICMS")
                    myXmlTextWriter.WriteElementString("refNFe", NFEChaveAnulacao)
                    myXmlTextWriter.WriteEndElement()
                    myXmlTextWriter.WriteEndElement()
                End If

                ' Closes infCTeNorm.
                myXmlTextWriter.WriteEndElement()
                'Anulação
            ElseIf CTeTipoServ = 0 And CTeTipoCTe = 2 Then
                ' Type 2 with service 0 uses the same layout as type 3, but infDoc lists rows
                ' typed CT-E Anulação, still written as infNFe/chave elements.
                myXmlTextWriter.WriteStartElement("infCTeNorm")
                myXmlTextWriter.WriteStartElement("infCarga")
                myXmlTextWriter.WriteElementString("vCarga", FormataNumero(CteCargaValorNota, 2))
                myXmlTextWriter.WriteElementString("proPred", mvarCteCargaProdutoPredominante)
                Dim ia As Integer
                For ia = 0 To 9
                    If Not CteCargaUnidadeMedidaCodigo(ia) = Nothing Then
                        If CteCargaQtde(ia) > 0 Then
                            myXmlTextWriter.WriteStartElement("infQ")
                            myXmlTextWriter.WriteElementString("cUnid", CteCargaUnidadeMedidaCodigo(ia).ToString)
                            myXmlTextWriter.WriteElementString("tpMed", CteCargaUnidadeMedidaDescricao(ia).ToString)
                            myXmlTextWriter.WriteElementString("qCarga", FormataNumero(CteCargaQtde(ia).ToString, 4))
                            myXmlTextWriter.WriteEndElement()
                        End If
                    End If
                Next

                myXmlTextWriter.WriteEndElement()
                myXmlTextWriter.WriteStartElement("infDoc")
                Dim strNotasCTe As String
                Dim dbNotasCte As New Banco.DB
                Dim daNotasCte As New SqlClient.SqlDataAdapter
                Dim dsNotasCte As New DataSet

                strNotasCTe = "SELECT notChaveAcesso FROM dConhecimentoNota WHERE LEN(notChaveAcesso)>40 "
                ' notTipo must match the stored text exactly, including the accented character,
                ' for any row to be found.
                strNotasCTe = strNotasCTe & " AND notTipo='CT-E Anulação' "
                strNotasCTe = strNotasCTe & " AND ctrCodigo=" & Codigo
                daNotasCte = dbNotasCte.ExecutaSelect(strNotasCTe)
                daNotasCte.Fill(dsNotasCte)
                For ia = 0 To dsNotasCte.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infNFe")
                    myXmlTextWriter.WriteElementString("chave", dsNotasCte.Tables(0).Rows(ia).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next

                myXmlTextWriter.WriteEndElement()


                myXmlTextWriter.WriteStartElement("infModal")
                myXmlTextWriter.WriteAttributeString("versaoModal", "3.00")

                myXmlTextWriter.WriteStartElement("rodo")
                myXmlTextWriter.WriteElementString("RNTRC", CteRodoRNTRC)
                myXmlTextWriter.WriteEndElement()

                myXmlTextWriter.WriteEndElement()

                If Len(CTEChaveOriginal) > 0 Then
                    myXmlTextWriter.WriteStartElement("infCteSub")
                    myXmlTextWriter.WriteElementString("chCte", CTEChaveOriginal)
                    myXmlTextWriter.WriteStartElement("tomaICMS")
                    myXmlTextWriter.WriteElementString("refNFe", NFEChaveAnulacao)
                    myXmlTextWriter.WriteEndElement()
                    myXmlTextWriter.WriteEndElement()
                End If

                myXmlTextWriter.WriteEndElement()
                'Normal
            ElseIf CTeTipoServ = 0 And CTeTipoCTe = 0 Then


                ' Type 0 with service 0 is the fullest layout: cargo; infDoc with NF-e keys, paper
                ' notes, declarations and other documents; then optional infCteSub, infModal and
                ' optional cobr, all inside infCTeNorm.
                myXmlTextWriter.WriteStartElement("infCTeNorm")

                myXmlTextWriter.WriteStartElement("infCarga")
                myXmlTextWriter.WriteElementString("vCarga", FormataNumero(CteCargaValorNota, 2))
                myXmlTextWriter.WriteElementString("proPred", mvarCteCargaProdutoPredominante)
                Dim ia As Integer
                For ia = 0 To 9
                    If Not CteCargaUnidadeMedidaCodigo(ia) = Nothing Then
                        If CteCargaQtde(ia) > 0 Then
                            myXmlTextWriter.WriteStartElement("infQ")
                            myXmlTextWriter.WriteElementString("cUnid", CteCargaUnidadeMedidaCodigo(ia).ToString)
                            myXmlTextWriter.WriteElementString("tpMed", CteCargaUnidadeMedidaDescricao(ia).ToString)
                            myXmlTextWriter.WriteElementString("qCarga", FormataNumero(CteCargaQtde(ia).ToString, 4))
                            myXmlTextWriter.WriteEndElement()
                        End If
                    End If
                Next

                myXmlTextWriter.WriteEndElement()


                myXmlTextWriter.WriteStartElement("infDoc")

                'NFE
                Dim strNotasCTe As String
                Dim dbNotasCte As New Banco.DB
                Dim daNotasCte As New SqlClient.SqlDataAdapter
                Dim dsNotasCte As New DataSet

                ' NF-e keys come first inside infDoc, before the paper notes and other documents.
                strNotasCTe = "SELECT notChaveAcesso FROM dConhecimentoNota WHERE LEN(notChaveAcesso)>40 "
                strNotasCTe = strNotasCTe & " AND notTipo = 'NF-E' "
                strNotasCTe = strNotasCTe & " AND ctrCodigo = " & Codigo
                daNotasCte = dbNotasCte.ExecutaSelect(strNotasCTe)
                daNotasCte.Fill(dsNotasCte)
                For Ia = 0 To dsNotasCte.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infNFe")
                    myXmlTextWriter.WriteElementString("chave", dsNotasCte.Tables(0).Rows(Ia).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next


                'nota fiscal
                Dim daNota As SqlClient.SqlDataAdapter
                Dim dsNota As DataSet
                Dim strNota As String

                daNota = New SqlClient.SqlDataAdapter
                dsNota = New DataSet
                ' Paper notes come from rows typed NF. Each becomes infNF with model 01, zero tax
                ' amounts, the note value as both vProd and vNF, a fixed nCFOP, and the weight
                ' with three decimals.
                strNota = "SELECT * FROM dConhecimentoNota WHERE notTIPO='NF' AND ctrCodigo=" & Codigo
                ' Reuses the dbNotasCte helper for this second query.
                daNota = dbNotasCte.ExecutaSelect(strNota)
                daNota.Fill(dsNota)

                For Ia = 0 To dsNota.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infNF")
                    myXmlTextWriter.WriteElementString("mod", "01")
                    myXmlTextWriter.WriteElementString("serie", dsNota.Tables(0).Rows(Ia).Item("notSerie").ToString)
                    myXmlTextWriter.WriteElementString("nDoc", dsNota.Tables(0).Rows(Ia).Item("notNumero").ToString)
                    ' Convert.ToDateTime with the invariant culture followed by yyyy-MM-dd makes
                    ' the output independent of the machine's date format.
                    myXmlTextWriter.WriteElementString("dEmi", Convert.ToDateTime(dsNota.Tables(0).Rows(Ia).Item("notEmissao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteElementString("vBC", "0.00")
                    myXmlTextWriter.WriteElementString("vICMS", "0.00")
                    myXmlTextWriter.WriteElementString("vBCST", "0.00")
                    myXmlTextWriter.WriteElementString("vST", "0.00")
                    ' The value goes through ToString and back to Double for FormataNumero, giving
                    ' two decimals with a dot: 150.5 becomes 150.50.
                    myXmlTextWriter.WriteElementString("vProd", FormataNumero(dsNota.Tables(0).Rows(Ia).Item("notValor").ToString, 2))
                    myXmlTextWriter.WriteElementString("vNF", FormataNumero(dsNota.Tables(0).Rows(Ia).Item("notValor").ToString, 2))
                    myXmlTextWriter.WriteElementString("nCFOP", "5102")
                    ' Weight gets three decimals, so 2.5 becomes 2.500.
                    myXmlTextWriter.WriteElementString("nPeso", FormataNumero(dsNota.Tables(0).Rows(Ia).Item("notPeso").ToString, 3))
                    myXmlTextWriter.WriteEndElement()
                Next

                Dim daOutros As SqlClient.SqlDataAdapter
                Dim dsOutros As DataSet
                Dim strOutros As String

                Dim dbOutros2 As New Banco.DB
                daOutros = New SqlClient.SqlDataAdapter
                dsOutros = New DataSet
                strOutros = ""
                ' notEmissao+7 in SQL Server adds seven days to a datetime, giving the NotPrevisao
                ' column used for dPrev; DataRow lookup by name ignores case, so notPrevisao finds
                ' it.
                strOutros &= " Select notNumero,notEmissao, notEmissao+7 as NotPrevisao,notValor "
                strOutros &= " From dConhecimentoNota WHERE notTIPO = 'DECLARACAO' AND ctrCodigo = " & Codigo
                daOutros = dbOutros2.ExecutaSelect(strOutros)
                daOutros.Fill(dsOutros)

                ' Declaration rows become infOutros with tpDoc 00, their number, emission date,
                ' value and predicted date.
                For Ia = 0 To dsOutros.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infOutros")
                    myXmlTextWriter.WriteElementString("tpDoc", "00")
                    myXmlTextWriter.WriteElementString("nDoc", dsOutros.Tables(0).Rows(Ia).Item("notNumero").ToString)
                    myXmlTextWriter.WriteElementString("dEmi", Convert.ToDateTime(dsOutros.Tables(0).Rows(Ia).Item("notEmissao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteElementString("vDocFisc", FormataNumero(dsOutros.Tables(0).Rows(Ia).Item("notValor").ToString, 2))
                    myXmlTextWriter.WriteElementString("dPrev", Convert.ToDateTime(dsOutros.Tables(0).Rows(Ia).Item("notPrevisao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteEndElement()
                Next


                Dim dbOutros As New Banco.DB
                daOutros = New SqlClient.SqlDataAdapter
                dsOutros = New DataSet
                strOutros = ""
                strOutros &= "Select notNumero,notEmissao, notEmissao+7 as NotPrevisao,notValor "
                ' Rows typed OUTROS become infOutros with tpDoc 99, and notNumero fills both
                ' descOutros and nDoc.
                strOutros &= " From dConhecimentoNota WHERE notTIPO='OUTROS' AND ctrCodigo=" & Codigo
                daOutros = dbOutros.ExecutaSelect(strOutros)
                daOutros.Fill(dsOutros)
                For Ia = 0 To dsOutros.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infOutros")
                    myXmlTextWriter.WriteElementString("tpDoc", "99")
                    myXmlTextWriter.WriteElementString("descOutros", dsOutros.Tables(0).Rows(Ia).Item("notNumero").ToString)
                    myXmlTextWriter.WriteElementString("nDoc", dsOutros.Tables(0).Rows(Ia).Item("notNumero").ToString)
                    myXmlTextWriter.WriteElementString("dEmi", Convert.ToDateTime(dsOutros.Tables(0).Rows(Ia).Item("notEmissao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteElementString("vDocFisc", FormataNumero(dsOutros.Tables(0).Rows(Ia).Item("notValor").ToString, 2))
                    myXmlTextWriter.WriteElementString("dPrev", Convert.ToDateTime(dsOutros.Tables(0).Rows(Ia).Item("notPrevisao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteEndElement()
                Next

                ' Closes infDoc after the last infOutros.
                myXmlTextWriter.WriteEndElement()

                ' In this branch infCteSub is written before infModal.
                If Len(CTEChaveOriginal) > 0 Then
                    myXmlTextWriter.WriteStartElement("infCteSub")
                    myXmlTextWriter.WriteElementString("chCte", CTEChaveOriginal)
                    myXmlTextWriter.WriteStartElement("tomaICMS")
                    myXmlTextWriter.WriteElementString("refNFe", NFEChaveAnulacao)
                    myXmlTextWriter.WriteEndElement()
                    myXmlTextWriter.WriteEndElement()
                End If

                myXmlTextWriter.WriteStartElement("infModal")
                myXmlTextWriter.WriteAttributeString("versaoModal", "3.00")

                myXmlTextWriter.WriteStartElement("rodo")
                myXmlTextWriter.WriteElementString("RNTRC", CteRodoRNTRC)
                myXmlTextWriter.WriteEndElement()

                myXmlTextWriter.WriteEndElement()
                ' Only when CteVencimentoXML is 1 is a single dup written, with the due date as
                ' yyyy-MM-dd and CteValorReceber with two decimals.
                If CteVencimentoXML = 1 Then
                    'Manda ou não o vencimento no XML
                    myXmlTextWriter.WriteStartElement("cobr")
                    myXmlTextWriter.WriteStartElement("dup")
                    myXmlTextWriter.WriteElementString("dVenc", Convert.ToDateTime(CteDataVencimento, Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteElementString("vDup", FormataNumero(CteValorReceber, 2))
                    myXmlTextWriter.WriteEndElement()
                    myXmlTextWriter.WriteEndElement()
                End If
                ' Closes infCTeNorm, ending the normal branch.
                myXmlTextWriter.WriteEndElement()

                'Subcontratação
            ElseIf CTeTipoServ = 1 And CTeTipoCTe = 0 Then
                ' Service 1 with type 0 follows the normal layout but has no cobr, and adds a
                ' docAnt group naming the previous document issuer and the CT-E keys it issued.
                myXmlTextWriter.WriteStartElement("infCTeNorm")

                myXmlTextWriter.WriteStartElement("infCarga")
                myXmlTextWriter.WriteElementString("vCarga", FormataNumero(CteCargaValorNota, 2))
                myXmlTextWriter.WriteElementString("proPred", mvarCteCargaProdutoPredominante)
                Dim ia As Integer
                For ia = 0 To 9
                    If Not CteCargaUnidadeMedidaCodigo(ia) = Nothing Then
                        If CteCargaQtde(ia) > 0 Then
                            myXmlTextWriter.WriteStartElement("infQ")
                            myXmlTextWriter.WriteElementString("cUnid", CteCargaUnidadeMedidaCodigo(ia).ToString)
                            myXmlTextWriter.WriteElementString("tpMed", CteCargaUnidadeMedidaDescricao(ia).ToString)
                            myXmlTextWriter.WriteElementString("qCarga", FormataNumero(CteCargaQtde(ia).ToString, 4))
                            myXmlTextWriter.WriteEndElement()
                        End If
                    End If
                Next

                myXmlTextWriter.WriteEndElement()


                myXmlTextWriter.WriteStartElement("infDoc")

                'NFE
                Dim strNotasCTe As String
                Dim dbNotasCte As New Banco.DB
                Dim daNotasCte As New SqlClient.SqlDataAdapter
                Dim dsNotasCte As New DataSet

                strNotasCTe = "SELECT notChaveAcesso FROM dConhecimentoNota WHERE LEN(notChaveAcesso)>40 "
                strNotasCTe = strNotasCTe & " AND notTipo = 'NF-E' "
                strNotasCTe = strNotasCTe & " AND ctrCodigo = " & Codigo
                daNotasCte = dbNotasCte.ExecutaSelect(strNotasCTe)
                daNotasCte.Fill(dsNotasCte)
                For Ia = 0 To dsNotasCte.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infNFe")
                    myXmlTextWriter.WriteElementString("chave", dsNotasCte.Tables(0).Rows(Ia).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next

                'nota fiscal
                Dim daNota As SqlClient.SqlDataAdapter
                Dim dsNota As DataSet
                Dim strNota As String

                daNota = New SqlClient.SqlDataAdapter
                dsNota = New DataSet
                strNota = "SELECT * FROM dConhecimentoNota WHERE notTIPO='NF' AND ctrCodigo=" & Codigo
                ' All queries in this branch after the NF-e keys share dbNotasCte.
                daNota = dbNotasCte.ExecutaSelect(strNota)
                daNota.Fill(dsNota)

                For Ia = 0 To dsNota.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infNF")
                    myXmlTextWriter.WriteElementString("mod", "01")
                    myXmlTextWriter.WriteElementString("serie", dsNota.Tables(0).Rows(Ia).Item("notSerie").ToString)
                    myXmlTextWriter.WriteElementString("nDoc", dsNota.Tables(0).Rows(Ia).Item("notNumero").ToString)
                    myXmlTextWriter.WriteElementString("dEmi", Convert.ToDateTime(dsNota.Tables(0).Rows(Ia).Item("notEmissao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteElementString("vBC", "0.00")
                    myXmlTextWriter.WriteElementString("vICMS", "0.00")
                    myXmlTextWriter.WriteElementString("vBCST", "0.00")
                    myXmlTextWriter.WriteElementString("vST", "0.00")
                    myXmlTextWriter.WriteElementString("vProd", FormataNumero(dsNota.Tables(0).Rows(Ia).Item("notValor").ToString, 2))
                    myXmlTextWriter.WriteElementString("vNF", FormataNumero(dsNota.Tables(0).Rows(Ia).Item("notValor").ToString, 2))
                    myXmlTextWriter.WriteElementString("nCFOP", "5102")
                    myXmlTextWriter.WriteElementString("nPeso", FormataNumero(dsNota.Tables(0).Rows(Ia).Item("notPeso").ToString, 3))
                    myXmlTextWriter.WriteEndElement()
                Next

                Dim daOutros As SqlClient.SqlDataAdapter
                Dim dsOutros As DataSet
                Dim strOutros As String

                daOutros = New SqlClient.SqlDataAdapter
                dsOutros = New DataSet
                strOutros = "Select notNumero,notEmissao, notEmissao+7 as NotPrevisao,notValor "
                strOutros &= " From dConhecimentoNota WHERE notTIPO='DECLARACAO' AND ctrCodigo=" & Codigo
                daOutros = dbNotasCte.ExecutaSelect(strOutros)
                daOutros.Fill(dsOutros)
                For Ia = 0 To dsOutros.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infOutros")
                    myXmlTextWriter.WriteElementString("tpDoc", "00")
                    myXmlTextWriter.WriteElementString("nDoc", dsOutros.Tables(0).Rows(Ia).Item("notNumero").ToString)
                    myXmlTextWriter.WriteElementString("dEmi", Convert.ToDateTime(dsOutros.Tables(0).Rows(Ia).Item("notEmissao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteElementString("vDocFisc", FormataNumero(dsOutros.Tables(0).Rows(Ia).Item("notValor").ToString, 2))
                    myXmlTextWriter.WriteElementString("dPrev", Convert.ToDateTime(dsOutros.Tables(0).Rows(Ia).Item("notPrevisao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteEndElement()
                Next

                daOutros = New SqlClient.SqlDataAdapter
                dsOutros = New DataSet
                strOutros = "Select notNumero,notEmissao, notEmissao+7 as NotPrevisao,notValor "
                strOutros &= " From dConhecimentoNota WHERE notTIPO='OUTROS' AND ctrCodigo=" & Codigo
                daOutros = dbNotasCte.ExecutaSelect(strOutros)
                daOutros.Fill(dsOutros)
                For Ia = 0 To dsOutros.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infOutros")
                    myXmlTextWriter.WriteElementString("tpDoc", "99")
                    myXmlTextWriter.WriteElementString("descOutros", dsOutros.Tables(0).Rows(Ia).Item("notNumero").ToString)
                    myXmlTextWriter.WriteElementString("nDoc", dsOutros.Tables(0).Rows(Ia).Item("notNumero").ToString)
                    myXmlTextWriter.WriteElementString("dEmi", Convert.ToDateTime(dsOutros.Tables(0).Rows(Ia).Item("notEmissao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteElementString("vDocFisc", FormataNumero(dsOutros.Tables(0).Rows(Ia).Item("notValor").ToString, 2))
                    myXmlTextWriter.WriteElementString("dPrev", Convert.ToDateTime(dsOutros.Tables(0).Rows(Ia).Item("notPrevisao"), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
                    myXmlTextWriter.WriteEndElement()
                Next

                myXmlTextWriter.WriteEndElement()


                ' The previous issuer is the expeditor when ExpedidorCNPJ is set, otherwise the
                ' taker; either way the identifier goes in a CNPJ element whatever its length.
                ' Both arms open docAnt and emiDocAnt, and the closings after the key loop rely on
                ' that.
                If ExpedidorCNPJ <> "" Then
                    myXmlTextWriter.WriteStartElement("docAnt")
                    myXmlTextWriter.WriteStartElement("emiDocAnt")

                    myXmlTextWriter.WriteElementString("CNPJ", ExpedidorCNPJ)
                    myXmlTextWriter.WriteElementString("IE", ExpedidorIE)
                    myXmlTextWriter.WriteElementString("UF", ExpedidorUF)
                    myXmlTextWriter.WriteElementString("xNome", ExpedidorNome)
                Else
                    myXmlTextWriter.WriteStartElement("docAnt")
                    myXmlTextWriter.WriteStartElement("emiDocAnt")

                    myXmlTextWriter.WriteElementString("CNPJ", TomadorCNPJ)
                    myXmlTextWriter.WriteElementString("IE", TomadorIE)
                    myXmlTextWriter.WriteElementString("UF", TomadorUF)
                    myXmlTextWriter.WriteElementString("xNome", TomadorNome)
                End If
                'eletronico - Nota de transporte

                myXmlTextWriter.WriteStartElement("idDocAnt")

                Dim strNotasCTePreAnterior As String
                Dim daNotasCtePreAnterior As SqlClient.SqlDataAdapter
                Dim dsNotasCtePreAnterior As DataSet
                daNotasCtePreAnterior = New SqlClient.SqlDataAdapter
                dsNotasCtePreAnterior = New DataSet
                ' Rows typed CT-E with a full key become idDocAntEle/chCTe entries under idDocAnt.
                strNotasCTePreAnterior = "SELECT notChaveAcesso FROM dConhecimentoNota "
                strNotasCTePreAnterior = strNotasCTePreAnterior & " WHERE LEN(notChaveAcesso)>40 "
                strNotasCTePreAnterior = strNotasCTePreAnterior & " AND notTipo='CT-E' "
                strNotasCTePreAnterior = strNotasCTePreAnterior & " AND ctrCodigo=" & Codigo
                daNotasCtePreAnterior = dbNotasCte.ExecutaSelect(strNotasCTePreAnterior)
                daNotasCtePreAnterior.Fill(dsNotasCtePreAnterior)
                For Ia = 0 To dsNotasCtePreAnterior.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("idDocAntEle")
                    myXmlTextWriter.WriteElementString("chCTe", dsNotasCtePreAnterior.Tables(0).Rows(Ia).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next


                ' Closes idDocAnt; the next two calls close emiDocAnt and docAnt.
                myXmlTextWriter.WriteEndElement()

                myXmlTextWriter.WriteEndElement()

                ' Closes docAnt, so infCteSub and infModal are siblings of it inside infCTeNorm.
                myXmlTextWriter.WriteEndElement()

                If Len(CTEChaveOriginal) > 0 Then
                    myXmlTextWriter.WriteStartElement("infCteSub")
                    myXmlTextWriter.WriteElementString("chCte", CTEChaveOriginal)
                    myXmlTextWriter.WriteStartElement("tomaICMS")
                    myXmlTextWriter.WriteElementString("refNFe", NFEChaveAnulacao)
                    myXmlTextWriter.WriteEndElement()
                    myXmlTextWriter.WriteEndElement()
                End If

                myXmlTextWriter.WriteStartElement("infModal")
                myXmlTextWriter.WriteAttributeString("versaoModal", "3.00")

                myXmlTextWriter.WriteStartElement("rodo")
                myXmlTextWriter.WriteElementString("RNTRC", CteRodoRNTRC)

                myXmlTextWriter.WriteEndElement()

                myXmlTextWriter.WriteEndElement()

                ' Closes infCTeNorm for the subcontracting branch.
                myXmlTextWriter.WriteEndElement()

            ElseIf CTeTipoServ = 2 And CTeTipoCTe = 0 Then
                ' Service 2 with type 0 writes cargo and NF-e keys, then docAnt with the taker as
                ' previous issuer and its CT-E keys. This branch has no infCteSub and no cobr.
                myXmlTextWriter.WriteStartElement("infCTeNorm")

                myXmlTextWriter.WriteStartElement("infCarga")
                myXmlTextWriter.WriteElementString("vCarga", FormataNumero(CteCargaValorNota, 2))
                myXmlTextWriter.WriteElementString("proPred", mvarCteCargaProdutoPredominante)
                Dim i As Integer
                For i = 0 To 9
                    If Not CteCargaUnidadeMedidaCodigo(i) = Nothing Then
                        If CteCargaQtde(i) > 0 Then
                            myXmlTextWriter.WriteStartElement("infQ")
                            myXmlTextWriter.WriteElementString("cUnid", CteCargaUnidadeMedidaCodigo(i).ToString)
                            myXmlTextWriter.WriteElementString("tpMed", CteCargaUnidadeMedidaDescricao(i).ToString)
                            myXmlTextWriter.WriteElementString("qCarga", FormataNumero(CteCargaQtde(i).ToString, 4))
                            myXmlTextWriter.WriteEndElement()
                        End If
                    End If
                Next

                myXmlTextWriter.WriteEndElement()

                myXmlTextWriter.WriteStartElement("infDoc")

                'NFE
                Dim strNotasCTe As String
                Dim dbNotasCte As New Banco.DB
                Dim daNotasCte As New SqlClient.SqlDataAdapter
                Dim dsNotasCte As New DataSet

                strNotasCTe = "SELECT notChaveAcesso FROM dConhecimentoNota WHERE LEN(notChaveAcesso)>40 "
                strNotasCTe = strNotasCTe & " AND notTipo = 'NF-E' "
                strNotasCTe = strNotasCTe & " AND ctrCodigo = " & Codigo
                daNotasCte = dbNotasCte.ExecutaSelect(strNotasCTe)
                daNotasCte.Fill(dsNotasCte)
                For Ia = 0 To dsNotasCte.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("infNFe")
                    myXmlTextWriter.WriteElementString("chave", dsNotasCte.Tables(0).Rows(Ia).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next

                ' Closes infDoc; this branch lists only NF-e keys there.
                myXmlTextWriter.WriteEndElement()

                ' ............ Exclusivo para Redespacho / Redespacho Intermediário início
                myXmlTextWriter.WriteStartElement("docAnt")
                myXmlTextWriter.WriteStartElement("emiDocAnt")

                ' The taker's identifier is written as CNPJ whatever its length, as in the
                ' subcontracting branch.
                myXmlTextWriter.WriteElementString("CNPJ", TomadorCNPJ)
                myXmlTextWriter.WriteElementString("IE", TomadorIE)
                myXmlTextWriter.WriteElementString("UF", TomadorUF)
                myXmlTextWriter.WriteElementString("xNome", TomadorNome)

                myXmlTextWriter.WriteStartElement("idDocAnt")

                Dim strNotasCTePreAnterior As String
                Dim dbNotasCtePreAnterior As New Banco.DB
                Dim daNotasCtePreAnterior As SqlClient.SqlDataAdapter
                Dim dsNotasCtePreAnterior As DataSet
                daNotasCtePreAnterior = New SqlClient.SqlDataAdapter
                dsNotasCtePreAnterior = New DataSet
                strNotasCTePreAnterior = "SELECT notChaveAcesso FROM dConhecimentoNota "
                strNotasCTePreAnterior = strNotasCTePreAnterior & " WHERE LEN(notChaveAcesso)>40 "
                strNotasCTePreAnterior = strNotasCTePreAnterior & " AND notTipo='CT-E' "
                strNotasCTePreAnterior = strNotasCTePreAnterior & " AND ctrCodigo=" & Codigo
                ' Uses its own Banco.DB instance for the previous-document keys.
                daNotasCtePreAnterior = dbNotasCtePreAnterior.ExecutaSelect(strNotasCTePreAnterior)
                daNotasCtePreAnterior.Fill(dsNotasCtePreAnterior)
                For Ia = 0 To dsNotasCtePreAnterior.Tables(0).Rows.Count - 1
                    myXmlTextWriter.WriteStartElement("idDocAntEle")
                    myXmlTextWriter.WriteElementString("chCTe", dsNotasCtePreAnterior.Tables(0).Rows(Ia).Item("notChaveAcesso").ToString)
                    myXmlTextWriter.WriteEndElement()
                Next

                myXmlTextWriter.WriteEndElement()

                myXmlTextWriter.WriteEndElement()

                ' Closes docAnt; infModal follows as a sibling inside infCTeNorm.
                myXmlTextWriter.WriteEndElement()
                myXmlTextWriter.WriteStartElement("infModal")
                myXmlTextWriter.WriteAttributeString("versaoModal", "3.00")

                myXmlTextWriter.WriteStartElement("rodo")
                myXmlTextWriter.WriteElementString("RNTRC", CteRodoRNTRC)

                myXmlTextWriter.WriteEndElement()

                myXmlTextWriter.WriteEndElement()

                ' Closes infCTeNorm for the forwarding branch.
                myXmlTextWriter.WriteEndElement()

            End If

            'RESPONSAVEL TECNICO
            myXmlTextWriter.WriteStartElement("infRespTec")
            ' The technical-responsible group is written with fixed values on every document,
            ' independent of the issuer fields.
            myXmlTextWriter.WriteElementString("CNPJ", "00000000000000")
            myXmlTextWriter.WriteElementString("xContato", "SUPORTE")
            myXmlTextWriter.WriteElementString("email", "suporte@empresa.example")
            myXmlTextWriter.WriteElementString("fone", "11900000000")
            myXmlTextWriter.WriteEndElement()


            'ASSINATURA
            myXmlTextWriter.WriteEndElement()

            ' infCte was closed just above; the supplement carrying the QR code, when written,
            ' sits after it as a sibling inside CTe.
            Dim sChaveQrcode As String = ""
            ' EmitenteUFIBGE is a String compared with integers. Codes 35 and 52 write infCTeSupl
            ' with the QR text as CDATA, code 31 builds the text in sChaveQrcode without writing
            ' any element, and any other code writes no supplement.
            If EmitenteUFIBGE = 35 Then
                myXmlTextWriter.WriteStartElement("infCTeSupl")

                myXmlTextWriter.WriteStartElement("qrCodCTe")
                sChaveQrcode = "https://nfe.fazenda.sp.gov.br/CTeConsulta/qrCode?chCTe=" & CTeChave & "&tpAmb=1"
                ' WriteCData keeps the query-string characters of the text unescaped inside
                ' qrCodCTe.
                myXmlTextWriter.WriteCData(sChaveQrcode)
                myXmlTextWriter.WriteEndElement()
                myXmlTextWriter.WriteEndElement()
            ElseIf EmitenteUFIBGE = 52 Then
                'Goias
                myXmlTextWriter.WriteStartElement("infCTeSupl")

                myXmlTextWriter.WriteStartElement("qrCodCTe")
                sChaveQrcode = "https://dfe-portal.svrs.rs.gov.br/cte/qrCode?chCTe=" & CTeChave & "&tpAmb=1"
                myXmlTextWriter.WriteCData(sChaveQrcode)
                myXmlTextWriter.WriteEndElement()
                myXmlTextWriter.WriteEndElement()
            ElseIf EmitenteUFIBGE = 31 Then
                sChaveQrcode = "https://dfe-portal.svrs.rs.gov.br/cte/qrCode?chCTe=" & CTeChave & "&tpAmb=1"
            End If

            ' Closes the CTe root, which completes the document.
            myXmlTextWriter.WriteEndElement()

            ' Close flushes and releases the file so it can be reloaded below.
            myXmlTextWriter.Close()


            ' MsgErro is cleared only after the file is complete.
            MsgErro = String.Empty
            Retorno = CTeChave
            Dim xmlGerado As New XmlDocument
            ' Reloading parses the whole file, so a malformed result throws here and lands in the
            ' Catch.
            xmlGerado.Load(strEndereco & "\Cte" & sChave & ".xml")

            Dim db As New Banco.DB

            ' Single quotes are doubled so the XML fits inside the SQL string literal; the update
            ' targets the row identified by Codigo.
            Dim strOut As String = "UPDATE cConhecimento SET xmlgerado = '" & Replace(xmlGerado.OuterXml, "'", "''") & "' Where ctrCodigo = " & Codigo
            db.ExecutaComando(strOut)
        Catch ex As Exception
            ' Closing in the Catch releases the file handle when the failure happened before the
            ' normal Close; any partly written file stays on disk.
            MsgErro = ex.Message
            myXmlTextWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Delegates signing to CertificadoDigital.Assinar with the certificate returned by
    ''' SelecionarCertificado for NumeroCertificado, and stores the helper's return in Retorno. sTag
    ''' and iCodigoCte are passed through unchanged.
    ''' </summary>
    Public Sub Assinar(ByVal Arquivo As String, ByVal NumeroCertificado As String, ByVal CaminhoSalvarAssinado As String, ByVal sTag As String, ByVal iCodigoCte As Integer) Implements iCTe.Assinar
        Retorno = CertificadoDigital.Assinar(Arquivo, CertificadoDigital.SelecionarCertificado(NumeroCertificado), CaminhoSalvarAssinado, sTag, iCodigoCte)
    End Sub

    ''' <summary>
    ''' Stores in Retorno whatever CertificadoDigital.TestaCer returns for the given certificate
    ''' number.
    ''' </summary>
    Public Sub TestaCertificado(ByVal NumeroCertificado As String) Implements iCTe.TestaCertificado
        Retorno = CertificadoDigital.TestaCer(NumeroCertificado)
    End Sub

    ''' <summary>
    ''' Builds an enviCTe batch file from every signed document stored for the given lot and branch,
    ''' concatenated in query order, and writes it to CaminhoSalvarLote.
    ''' </summary>
    Public Sub GerarLoteCte(ByVal ArquivoXML As String, ByVal NumeroLote As Integer, ByVal CaminhoSalvarLote As String, ByVal CodFilial As Integer) Implements iCTe.GerarLoteCte
        Dim strSelect As String
        Dim db As New Banco.DB
        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim sXmlEnvio As String
        Dim iSeparador As Integer
        Dim iTamanho As Integer
        Dim sXMLCTe As String = String.Empty

        ' Rows with a null xmlAssinado are excluded, so only signed documents enter the batch.
        strSelect = "SELECT xmlAssinado FROM cConhecimento WHERE LoteNumero=" & NumeroLote
        strSelect = strSelect & " AND FilCodigo=" & CodFilial
        strSelect = strSelect & " AND xmlAssinado is not null "

        da = db.ExecutaSelect(strSelect)
        da.Fill(ds)
        For Ia = 0 To ds.Tables(0).Rows.Count - 1
            sXmlEnvio = ds.Tables(0).Rows(Ia).Item("xmlAssinado").ToString
            ' Everything before the first <CTe is dropped, such as an XML declaration. A stored
            ' text without <CTe makes IndexOf return -1, and Substring then throws.
            iSeparador = sXmlEnvio.IndexOf("<CTe")
            ' Length from the separator to the end: for a 500-character text whose <CTe starts at
            ' index 38, the substring is 462 characters.
            iTamanho = sXmlEnvio.Length - iSeparador
            sXMLCTe = sXMLCTe & sXmlEnvio.Substring(iSeparador, iTamanho)
        Next

        Dim sXMLLote As String = String.Empty
        ' idLote is the lot number padded to fifteen digits: 42 becomes 000000000000042. An empty
        ' result set still produces a batch with no documents.
        sXMLLote = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?><enviCTe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/cte" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & "><idLote>" & NumeroLote.ToString("000000000000000") & "</idLote>" & sXMLCTe & "</enviCTe>"


        Dim xmlDoc As New XmlDocument
        ' LoadXml checks that the concatenation is well-formed before anything is written; a bad
        ' row throws here and no file is produced.
        xmlDoc.LoadXml(sXMLLote)

        ' UTF8Encoding(False) writes UTF-8 without a byte-order mark.
        Using writer As New XmlTextWriter(CaminhoSalvarLote, New UTF8Encoding(False))
            xmlDoc.WriteTo(writer)
            writer.Close()
        End Using


    End Sub

    ''' <summary>
    ''' Queries the status of one CT-e by key and copies reply fields into the Sefaz* properties. On
    ''' status 100 or 101 it also stores the protocol or cancellation XML in cConhecimento for
    ''' CodigoCte.
    ''' </summary>
    Public Sub ConsultaCTE(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal sChave As String, ByVal CodigoCte As Integer, Optional ByVal tpEmiss As Integer = 1) Implements iCTe.ConsultaCTE
        Dim Resposta As C_WebService.ListaUrl
        Resposta = New C_WebService.ListaUrl
        ' The URL set and state code come from WsUrls.BuscaURL for the state, environment and
        ' emission type; this result replaces the New object created above.
        Resposta = WsUrls.BuscaURL(CodigoEstado, Ambiente, tpEmiss)
        Dim cUF As String = Resposta.CodigoUF

        Dim xmlDoc As New XmlDocument
        xmlDoc.PreserveWhitespace = True

        ' Request with the key in chCTe; the root element of the parsed document is what the proxy
        ' sends.
        xmlDoc.LoadXml("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?><consSitCTe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/cte" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & "><tpAmb>1</tpAmb><xServ>CONSULTAR</xServ><chCTe>" & sChave & "</chCTe></consSitCTe>")
        Dim nodes As XmlNode = xmlDoc.DocumentElement

        ' The certificate is looked up before the Try, so a failure in this lookup is not caught
        ' by the handler below.
        Dim cert As New X509Certificate2
        cert = CertificadoDigital.SelecionarCertificado(nCertificado)

        ' Inside the Try, ServicePointManager is set to TLS 1.2 for the whole process before the
        ' proxy is created. Any exception in the call or the database work below only sets Retorno
        ' to Erro.
        Try
            '//HABILITAR O TLS 1.2 NO PROTOCOLO DE SEGURANÇA DO .NET FRAMEWORK

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            'CONSULTAR SITUACAO DO CTE

            Dim consulta As Global.TorteRix.cteConsultaCTe.CteConsulta
            consulta = New Global.TorteRix.cteConsultaCTe.CteConsulta


            ' The proxy URL comes from the BuscaURL result, and the header carries the state code
            ' from the same result with data version 3.00.
            consulta.Url = Resposta.UrlNfeConsultaProtocolo


            Dim cabec As New Global.TorteRix.cteConsultaCTe.cteCabecMsg
            cabec.cUF = cUF
            cabec.versaoDados = "3.00"


            consulta.cteCabecMsgValue = cabec

            ' The client certificate is attached to the proxy so the service can authenticate the
            ' caller.
            consulta.ClientCertificates.Add(cert)

            Dim nodeRetorno As XmlElement


            ' Sends the request root and returns the reply's root element, whose children are
            ' walked below.
            nodeRetorno = consulta.cteConsultaCT(nodes)
            Dim eNode As XmlNode
            Dim eNodeFilho As XmlNode

            ' cUF is a String compared with 35. For that code the reply is read only through
            ' protCTe/infProt, which supplies receipt time, protocol, reason and status.
            If cUF = 35 Then
                For Each eNode In nodeRetorno
                    If eNode.Name = "protCTe" Then
                        For Each eNodeFilho In eNode.ChildNodes
                            If eNodeFilho.Name = "infProt" Then
                                For Each eConteudo As XmlNode In eNodeFilho.ChildNodes

                                    If eConteudo.Name = "dhRecbto" Then
                                        SefazDataHoraRecibo = eConteudo.InnerText
                                    End If

                                    If eConteudo.Name = "nProt" Then
                                        SefazNumeroProtocolo = eConteudo.InnerText
                                    End If

                                    If eConteudo.Name = "xMotivo" Then
                                        SefazMotivo = eConteudo.InnerText
                                    End If

                                    If eConteudo.Name = "cStat" Then
                                        SefazStatus = eConteudo.InnerText
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            Else
                'RS/MS/PR/MG
                For Each eNode In nodeRetorno
                    ' Children of the reply are visited in document order, so the top-level cStat
                    ' must come before protCTe for the status-100 test below to see it.
                    If eNode.Name = "cStat" Then
                        ' A cStat element's only child is its text node, so this inner loop copies
                        ' the status text; xMotivo is read the same way.
                        For Each eNodeFilho In eNode.ChildNodes
                            If eNode.Name = "cStat" Then
                                SefazStatus = eNodeFilho.InnerText
                            End If
                        Next
                    End If
                    If eNode.Name = "xMotivo" Then
                        For Each eNodeFilho In eNode.ChildNodes
                            If eNode.Name = "xMotivo" Then
                                SefazMotivo = eNodeFilho.InnerText
                            End If
                        Next
                    End If
                    ' protCTe is parsed only after status 100 has been seen; otherwise a
                    ' procEventoCTe child is searched for event data.
                    If SefazStatus = "100" Then
                        If eNode.Name = "protCTe" Then
                            For Each eNodeFilho In eNode.ChildNodes
                                If eNodeFilho.Name = "infProt" Then
                                    For Each eConteudo As XmlNode In eNodeFilho.ChildNodes

                                        If eConteudo.Name = "dhRecbto" Then
                                            SefazDataHoraRecibo = eConteudo.InnerText
                                        End If

                                        If eConteudo.Name = "nProt" Then
                                            SefazNumeroProtocolo = eConteudo.InnerText
                                        End If

                                        If eConteudo.Name = "xMotivo" Then
                                            SefazMotivo = eConteudo.InnerText
                                        End If

                                        If eConteudo.Name = "cStat" Then
                                            SefazStatus = eConteudo.InnerText
                                        End If

                                    Next

                                End If
                            Next
                        End If
                    Else
                        ' Walks procEventoCTe/eventoCTe/infEvento, taking dhEvento as the receipt
                        ' time and the nProt found under detEvento/evCancCTe as the protocol.
                        If eNode.Name = "procEventoCTe" Then
                            For Each eNodeFilho In eNode.ChildNodes
                                If eNodeFilho.Name = "eventoCTe" Then
                                    For Each ee As XmlNode In eNode.ChildNodes
                                        For Each eConteudo As XmlNode In eNodeFilho.ChildNodes
                                            If eConteudo.Name = "infEvento" Then
                                                For Each eInterno As XmlNode In eConteudo.ChildNodes
                                                    If eInterno.Name = "dhEvento" Then
                                                        SefazDataHoraRecibo = eInterno.InnerText
                                                    End If

                                                    For Each eInfEvento As XmlNode In eConteudo.ChildNodes
                                                        If eInfEvento.Name = "detEvento" Then
                                                            For Each eDetEvento As XmlNode In eInfEvento.ChildNodes
                                                                If eDetEvento.Name = "evCancCTe" Then
                                                                    For Each eEvCancCTe As XmlNode In eDetEvento.ChildNodes
                                                                        If eEvCancCTe.Name = "nProt" Then
                                                                            SefazNumeroProtocolo = eEvCancCTe.InnerText
                                                                        End If
                                                                    Next
                                                                End If
                                                            Next

                                                        End If
                                                    Next
                                                Next
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            ' Status 100: the signed XML stored for CodigoCte is wrapped, together with the
            ' protCTe part of the reply, inside cteProc and saved.
            If SefazStatus = "100" Then
                Dim strSelect As String
                Dim db As New Banco.DB
                Dim da As New SqlClient.SqlDataAdapter
                Dim ds As New DataSet
                Dim sXMLAutorizado As String = ""
                Dim sXMLRetorno As String = nodeRetorno.InnerXml

                strSelect = ""
                strSelect &= " SELECT XMLAssinado FROM cConhecimento WHERE ctrCodigo = " & CodigoCte

                da = db.ExecutaSelect(strSelect)
                da.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Assigning the Object item to a String relies on implicit conversion; without
                    ' a row, sXMLAutorizado stays empty.
                    sXMLAutorizado = ds.Tables(0).Rows(0).Item("XMLAssinado")
                End If

                ds.Clear()

                ' Takes the reply text from the first <protCTe to the end.
                Dim iSeparador As Integer = sXMLRetorno.IndexOf("<protCTe")
                Dim iTamanho As Integer = sXMLRetorno.Length - iSeparador
                Dim sProtocolo As String = sXMLRetorno.Substring(iSeparador, iTamanho)


                Dim sXML As String = String.Empty

                ' cteProc holds the signed document followed by the protocol, with the CT-e
                ' namespace and version 3.00.
                sXML = "<cteProc xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/cte" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & ">" & sXMLAutorizado & sProtocolo & "</cteProc>"

                ' The same cteProc text goes to both the xml and XMLProtocolado columns, and the
                ' raw reply goes to XMLRetornoProtocolo, all with quotes doubled.
                strSelect = "UPDATE cConhecimento SET [xml] = '" & Replace(sXML, "'", "''") & "', XMLProtocolado = '" & Replace(sXML, "'", "''") & "',  XMLRetornoProtocolo  = '" & Replace(sXMLRetorno, "'", "''") & "' where ctrCodigo = " & CodigoCte

                db.ExecutaComando(strSelect)

            ElseIf SefazStatus = "101" Then
                ' Status 101: the raw reply is saved first, then the text from <procEventoCTe
                ' onward is given an ISO-8859-1 XML declaration and saved as the cancellation
                ' record.
                Dim strSelect As String
                Dim db As New Banco.DB
                Dim da As New SqlClient.SqlDataAdapter
                Dim ds As New DataSet
                Dim sXMLAutorizado As String = ""
                Dim sXMLRetorno As String = nodeRetorno.InnerXml

                strSelect = "UPDATE cConhecimento SET  XMLRetornoProtocoloCancelamento  = '" & Replace(sXMLRetorno, "'", "''") & "' where ctrCodigo = " & CodigoCte
                db.ExecutaComando(strSelect)

                ' Runs after the first update, so that update is already stored if this substring
                ' fails.
                Dim iSeparador As Integer = sXMLRetorno.IndexOf("<procEventoCTe")
                Dim iTamanho As Integer = sXMLRetorno.Length - iSeparador
                Dim sProtocolo As String = sXMLRetorno.Substring(iSeparador, iTamanho)

                Dim sXML As String = String.Empty

                sXML = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "ISO-8859-1" & Chr(34) & "?>" & sProtocolo

                strSelect = "UPDATE cConhecimento SET XMLCancelamentoProtocolado = '" & Replace(sXML, "'", "''") & "' where ctrCodigo = " & CodigoCte


                db.ExecutaComando(strSelect)
            End If

        Catch ex As Exception
            ' Any failure in the call, the parsing or the updates ends here with Retorno set to
            ' Erro; database updates already executed are not undone.
            Retorno = "Erro"
        End Try
    End Sub

    ''' <summary>
    ''' Requests that a range of CT-e numbers be voided for the branch linked to cInutilizarCTe row
    ''' CodigoInut. The signed request goes to the proxy chosen by state code, and the reply is
    ''' recorded in that row.
    ''' </summary>
    Public Sub InutilizaCTE(ByVal CodigoInut As Integer, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal nNumeroInicial As String, ByVal nNumeroFinal As String, Optional ByVal tpEmiss As Integer = 1) Implements iCTe.InutilizaCTE
        Dim Resposta As C_WebService.ListaUrl
        Resposta = New C_WebService.ListaUrl
        Dim cUF, ID, cNPJ As String
        Dim strSelect As String
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim db As New Banco.DB


        ' One query supplies the CNPJ, state code, certificate number, state key, time zone and
        ' justification for the request.
        strSelect = "Select filCNPJ, filAmbiente, "
        strSelect = strSelect & " filNumeroSerie,"
        strSelect = strSelect & " filCNPJ, estCodigoIBGE, filFusoHorario as Fuso, cCidade.estCodigo as UF, "
        strSelect = strSelect & " inuInicio, inuFim, inuJustificativa "
        strSelect = strSelect & " FROM cFilial "
        strSelect = strSelect & " INNER JOIN cInutilizarCTe ON cFilial.filCodigo = cInutilizarCTe.filCodigo "
        strSelect = strSelect & " INNER JOIN cCidade ON cFilial.cidCodigo = cCidade.cidCodigo "
        strSelect = strSelect & " INNER JOIN cEstado ON cCidade.estCodigo = cEstado.estCodigo "
        strSelect = strSelect & " WHERE cInutilizarCTe.inuCodigo = " & CodigoInut
        da = db.ExecutaSelect(strSelect)
        da.Fill(ds)

        Dim UF, fuso As String
        Dim justific As String
        Dim nDocIni As String
        Dim nDocFin As String
        ' When no row matches, SefazMotivo is set and the method returns before any file or
        ' network work.
        If ds.Tables(0).Rows.Count > 0 Then
            ' The CodigoEstado and nCertificado parameters are overwritten with database values,
            ' so the values passed in are not used after this point.
            CodigoEstado = ds.Tables(0).Rows(0).Item("estCodigoIBGE")
            cNPJ = ds.Tables(0).Rows(0).Item("filCNPJ")
            ' Start and end numbers are padded to nine digits for the Id only: 15 becomes
            ' 000000015.
            nDocIni = nNumeroInicial.PadLeft(9, "0"c)
            nDocFin = nNumeroFinal.PadLeft(9, "0"c)
            ' Id is ID, the state code, the CNPJ, 57, series 001 and both padded numbers; with a
            ' two-digit state code and a 14-digit CNPJ that gives 41 characters.
            ID = "ID" & CodigoEstado & cNPJ & "57" & "001" & nDocIni & nDocFin
            nCertificado = ds.Tables(0).Rows(0).Item("filNumeroSerie")
            justific = ds.Tables(0).Rows(0).Item("inuJustificativa")
            UF = ds.Tables(0).Rows(0).Item("UF")
            fuso = ds.Tables(0).Rows(0).Item("Fuso")
        Else
            SefazMotivo = "Sequência Nao Localizada."
            Exit Sub
        End If
        ' Clearing the rows leaves ds empty; the values needed later were already copied into
        ' locals.
        ds.Clear()
        cUF = CodigoEstado
        ' The URL lookup receives the state column from the query, the emission type and the
        ' literal 1.
        Resposta = WsUrls.BuscaURL(UF, tpEmiss, 1)


        Dim xmlDoc As New XmlDocument

        Dim XmlInu As String

        XmlInu = "<inutCTe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/cte" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & ">"
        XmlInu = XmlInu & "<infInut Id=" & Chr(34) & ID & Chr(34) & ">"
        XmlInu = XmlInu & "<tpAmb>" & Ambiente & "</tpAmb>"
        XmlInu = XmlInu & "<xServ>INUTILIZAR</xServ>"
        XmlInu = XmlInu & "<cUF>" & cUF & "</cUF>"
        ' ano is the last two digits of the year on the current clock.
        XmlInu = XmlInu & "<ano>" & Format(Now, "yy") & "</ano>"
        XmlInu = XmlInu & "<CNPJ>" & cNPJ & "</CNPJ>"
        XmlInu = XmlInu & "<mod>57</mod>"
        ' serie is written as 1 while the Id carries 001; nCTIni and nCTFin use the unpadded
        ' parameters.
        XmlInu = XmlInu & "<serie>1</serie>"
        XmlInu = XmlInu & "<nCTIni>" & nNumeroInicial & "</nCTIni>"
        XmlInu = XmlInu & "<nCTFin>" & nNumeroFinal & "</nCTFin>"
        XmlInu = XmlInu & "<xJust>" & justific & "</xJust>"
        XmlInu = XmlInu & "</infInut></inutCTe>"

        ' LoadXml confirms the concatenated text is well-formed before it is written.
        xmlDoc.LoadXml(XmlInu)

        Dim Diretorio As String = "C:\Program Files\Valmeno"

        Using writer As New XmlTextWriter(Diretorio & "\ctev2\xmlgerados\Inut_Cte" & ID & ".xml", New UTF8Encoding(False))
            xmlDoc.WriteTo(writer)
            writer.Close()
        End Using


        ' AssinarInutilizacao receives the unsigned file, the certificate, an output path, the tag
        ' infInut and tpEmiss.
        CertificadoDigital.AssinarInutilizacao(Diretorio & "\ctev2\xmlgerados\Inut_Cte" & ID & ".xml", CertificadoDigital.SelecionarCertificado(nCertificado), Diretorio & "\ctev2\xmlgerados\Inut_Cte_Assinado" & ID & ".xml", "infInut", tpEmiss)

        'carrega arquivo assinado

        Dim arquivo As StreamReader
        Dim xmlassinado As String
        ' The file read here is the one named Inut_Cte plus the Id plus _Assinado.xml in the same
        ' folder.
        arquivo = File.OpenText(Diretorio & "\ctev2\xmlgerados\Inut_Cte" & ID & "_Assinado.xml")
        xmlassinado = arquivo.ReadToEnd
        arquivo.Close()

        ' PreserveWhitespace is set before reloading, so the signed text is parsed without
        ' whitespace changes.
        xmlDoc.PreserveWhitespace = True
        xmlDoc.LoadXml(xmlassinado)

        Dim nodes As XmlNode = xmlDoc.DocumentElement

        ' ValidarXMLCte only writes its report to Retorno; the request is sent whatever the
        ' result.
        ValidarXMLCte(Diretorio & "\ctev2\xmlgerados\Inut_Cte" & ID & "_Assinado.xml", Diretorio & "\ctev2\Schemas\inutCTe_v3.00.xsd")

        Dim cert As New X509Certificate2
        cert = CertificadoDigital.SelecionarCertificado(nCertificado)

        Try
            '//HABILITAR O TLS 1.2 NO PROTOCOLO DE SEGURANÇA DO .NET FRAMEWORK

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Dim recepcaoev As Global.TorteRix.cteEventoRecepcao.CteRecepcaoEvento
            recepcaoev = New Global.TorteRix.cteEventoRecepcao.CteRecepcaoEvento
            recepcaoev.Url = Resposta.UrlNfeRecepcaoEvento

            Dim CabMsg As New Global.TorteRix.cteEventoRecepcao.cteCabecMsg

            Dim nodeRetorno As XmlElement

            ' CodigoEstado now holds the database state code. Codes 35, 31 and 52 each use their
            ' own proxy class, and any other code sends nothing.
            If CodigoEstado = 35 Then

                Dim inutilizacao As Global.TorteRix.br.gov.sp.fazenda.nfe.CteInutilizacao
                inutilizacao = New Global.TorteRix.br.gov.sp.fazenda.nfe.CteInutilizacao


                inutilizacao.Url = Resposta.UrlNfeInutilizacao

                Dim cabec As New Global.TorteRix.br.gov.sp.fazenda.nfe.cteCabecMsg
                cabec.cUF = CodigoEstado
                cabec.versaoDados = "3.00"


                inutilizacao.cteCabecMsgValue = cabec

                inutilizacao.ClientCertificates.Add(cert)

                ' The reply's infInut children supply status, registration time, protocol and
                ' reason.
                nodeRetorno = inutilizacao.cteInutilizacaoCT(nodes)
                Dim eNode, eNodeFilho As XmlNode
                For Each eNode In nodeRetorno
                    If eNode.Name = "infInut" Then
                        For Each eNodeFilho In eNode.ChildNodes
                            If eNodeFilho.Name = "cStat" Then
                                SefazStatus = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "dhRegEvento" Then
                                SefazDataHoraRecibo = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "nProt" Then
                                SefazNumeroProtocolo = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "xMotivo" Then
                                SefazMotivo = eNodeFilho.InnerText
                            End If
                        Next
                    End If
                Next

                ' Stores the reply XML, protocol, reason and receipt time with quotes doubled, and
                ' sets inuAutorizado to 1 for row CodigoInut.
                strSelect = "UPDATE cInutilizarCTe Set inuXmlAutorizado = '" & Replace(nodeRetorno.InnerXml, "'", "''") & "'"
                strSelect = strSelect & " ,inuProtocolo = '" & Replace(SefazNumeroProtocolo, "'", "''") & "'"
                strSelect = strSelect & " ,msgRetorno = '" & Replace(SefazMotivo, "'", "''") & "'"
                strSelect = strSelect & " ,inuAutorizado = 1"
                strSelect = strSelect & " ,inuRecibo = '" & Replace(SefazDataHoraRecibo, "'", "''") & "' Where inuCodigo = " & CodigoInut
                db.ExecutaComando(strSelect)

            ElseIf CodigoEstado = 31 Then
                Dim inutilizacao As Global.TorteRix.br.gov.mg.fazenda.cte.CteInutilizacao
                inutilizacao = New Global.TorteRix.br.gov.mg.fazenda.cte.CteInutilizacao


                inutilizacao.Url = Resposta.UrlNfeInutilizacao

                Dim cabec As New Global.TorteRix.br.gov.mg.fazenda.cte.cteCabecMsg
                cabec.cUF = CodigoEstado
                cabec.versaoDados = "3.00"


                inutilizacao.cteCabecMsgValue = cabec

                inutilizacao.ClientCertificates.Add(cert)

                nodeRetorno = inutilizacao.cteInutilizacaoCT(nodes)
                Dim eNode, eNodeFilho As XmlNode
                For Each eNode In nodeRetorno
                    If eNode.Name = "infInut" Then
                        For Each eNodeFilho In eNode.ChildNodes
                            If eNodeFilho.Name = "cStat" Then
                                SefazStatus = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "dhRegEvento" Then
                                SefazDataHoraRecibo = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "nProt" Then
                                SefazNumeroProtocolo = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "xMotivo" Then
                                SefazMotivo = eNodeFilho.InnerText
                            End If

                        Next
                    End If
                Next

                ' Same update as in the first state branch, for this proxy's reply.
                strSelect = "UPDATE cInutilizarCTe Set inuXmlAutorizado = '" & Replace(nodeRetorno.InnerXml, "'", "''") & "'"
                strSelect = strSelect & " ,inuProtocolo = '" & Replace(SefazNumeroProtocolo, "'", "''") & "'"
                strSelect = strSelect & " ,msgRetorno = '" & Replace(SefazMotivo, "'", "''") & "'"
                strSelect = strSelect & " ,inuAutorizado = 1"
                strSelect = strSelect & " ,inuRecibo = '" & Replace(SefazDataHoraRecibo, "'", "''") & "' Where inuCodigo = " & CodigoInut
                db.ExecutaComando(strSelect)
            ElseIf CodigoEstado = 52 Then
                Dim inutilizacao As Global.TorteRix.br.gov.rs.svrs.cte.CteInutilizacao
                inutilizacao = New Global.TorteRix.br.gov.rs.svrs.cte.CteInutilizacao


                inutilizacao.Url = Resposta.UrlNfeInutilizacao

                Dim cabec As New Global.TorteRix.br.gov.rs.svrs.cte.cteCabecMsg
                cabec.cUF = CodigoEstado
                cabec.versaoDados = "3.00"


                inutilizacao.cteCabecMsgValue = cabec

                inutilizacao.ClientCertificates.Add(cert)

                nodeRetorno = inutilizacao.cteInutilizacaoCT(nodes)
                Dim eNode As XmlNode


                For Each eNode In nodeRetorno
                    If eNode.Name = "infInut" Then
                        For Each eNodeFilho As XmlNode In eNode.ChildNodes
                            If eNodeFilho.Name = "cStat" Then
                                SefazStatus = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "dhRegEvento" Then
                                SefazDataHoraRecibo = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "nProt" Then
                                SefazNumeroProtocolo = eNodeFilho.InnerText
                            End If

                            If eNodeFilho.Name = "xMotivo" Then
                                SefazMotivo = eNodeFilho.InnerText
                            End If
                        Next
                    End If
                Next

                ' Same update again; each branch repeats it after its own parsing loop.
                strSelect = "UPDATE cInutilizarCTe Set inuXmlAutorizado = '" & Replace(nodeRetorno.InnerXml, "'", "''") & "'"
                strSelect = strSelect & " ,inuProtocolo = '" & Replace(SefazNumeroProtocolo, "'", "''") & "'"
                strSelect = strSelect & " ,msgRetorno = '" & Replace(SefazMotivo, "'", "''") & "'"
                strSelect = strSelect & " ,inuAutorizado = 1"
                strSelect = strSelect & " ,inuRecibo = '" & Replace(SefazDataHoraRecibo, "'", "''") & "' Where inuCodigo = " & CodigoInut
                db.ExecutaComando(strSelect)
            End If
        Catch ex As Exception
            ' Any failure in the proxy call, parsing or update sets Retorno to Erro.
            Retorno = "Erro"
        End Try
    End Sub

    ''' <summary>
    ''' Sends a cancellation event for one CT-e key with the given protocol and justification. Reply
    ''' fields go to the Sefaz* properties, and nothing is written to the database.
    ''' </summary>
    Public Sub CancelaCTE(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal Justificativa As String, ByVal Protocolo As String, ByVal CNPJFilial As String, ByVal Chave As String, ByVal DataHoraCancel As String, Optional ByVal tpEmiss As Integer = 1) Implements iCTe.CancelaCTE
        Dim Resposta As C_WebService.ListaUrl
        Resposta = New C_WebService.ListaUrl
        Resposta = WsUrls.BuscaURL(CodigoEstado, Ambiente, tpEmiss)

        ' The state code from the URL lookup fills both cOrgao and the message header.
        Dim cUF As String = Resposta.CodigoUF

        Dim xmlDoc As New XmlDocument
        Dim XmlCanc As String

        XmlCanc = "<eventoCTe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/cte" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & ">"
        ' Id is ID110111, the 44-character key and 01, which is 54 characters in all; nSeqEvento
        ' below is fixed at 1 to match.
        XmlCanc = XmlCanc & "<infEvento Id=" & Chr(34) & "ID110111" & Chave & "01" & Chr(34) & ">"
        XmlCanc = XmlCanc & "<cOrgao>" & cUF & "</cOrgao>"
        ' tpAmb follows Ambiente as BuscaURL reads it: only PRODUCAO is production.
        XmlCanc = XmlCanc & "<tpAmb>" & IIf(Ambiente.ToUpper = "PRODUCAO", "1", "2") & "</tpAmb>"
        XmlCanc = XmlCanc & "<CNPJ>" & CNPJFilial & "</CNPJ>"
        XmlCanc = XmlCanc & "<chCTe>" & Chave & "</chCTe>"
        ' DataHoraCancel is inserted verbatim, so the caller must pass it already formatted with
        ' its offset.
        XmlCanc = XmlCanc & "<dhEvento>" & DataHoraCancel & "</dhEvento>"
        XmlCanc = XmlCanc & "<tpEvento>110111</tpEvento>"
        XmlCanc = XmlCanc & "<nSeqEvento>1</nSeqEvento>"
        XmlCanc = XmlCanc & "<detEvento versaoEvento=" & Chr(34) & "3.00" & Chr(34) & ">"
        XmlCanc = XmlCanc & "<evCancCTe>"
        XmlCanc = XmlCanc & "<descEvento>Cancelamento</descEvento>"
        XmlCanc = XmlCanc & "<nProt>" & Protocolo & "</nProt>"
        XmlCanc = XmlCanc & "<xJust>" & Justificativa & "</xJust>"
        XmlCanc = XmlCanc & "</evCancCTe>"
        XmlCanc = XmlCanc & "</detEvento>"
        XmlCanc = XmlCanc & "</infEvento>"
        XmlCanc = XmlCanc & "</eventoCTe>"
        ' Parsing the built text confirms it is well-formed before it is written to disk.
        xmlDoc.LoadXml(XmlCanc)
        Dim Diretorio As String = "C:\Program Files\Valmeno"

        Using writer As New XmlTextWriter(Diretorio & "\ctev2\xmlgerados\Canc_Cte" & Chave & ".xml", New UTF8Encoding(False))
            xmlDoc.WriteTo(writer)
            writer.Close()
        End Using

        ' Calls this class's Assinar, which overwrites Retorno with the signing helper's result;
        ' infEvento is passed as the element name.
        Call Assinar(Diretorio & "\ctev2\xmlgerados\Canc_Cte" & Chave & ".xml", nCertificado, Diretorio & "\ctev2\xmlgerados\Canc_Cte_Assinado" & Chave & ".xml", "infEvento", 1)

        'carrega arquivo assinado

        Dim arquivo As StreamReader
        Dim xmlassinado As String
        ' Reads the text of the file named Canc_Cte plus the key plus _Assinado.xml.
        arquivo = File.OpenText(Diretorio & "\ctev2\xmlgerados\Canc_Cte" & Chave & "_Assinado.xml")
        xmlassinado = arquivo.ReadToEnd
        arquivo.Close()

        xmlDoc.PreserveWhitespace = True
        xmlDoc.LoadXml(xmlassinado)


        Dim nodes As XmlNode = xmlDoc.DocumentElement


        Dim cert As New X509Certificate2
        ' The certificate lookup runs outside the Try, as in the other service methods.
        cert = CertificadoDigital.SelecionarCertificado(nCertificado)

        Try
            '//HABILITAR O TLS 1.2 NO PROTOCOLO DE SEGURANÇA DO .NET FRAMEWORK

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            'GRAVAR O XML DE PEDIDO DE CANCELAMENTO DE NOTA FISCAL


            Dim recepcaoev As Global.TorteRix.cteEventoRecepcao.CteRecepcaoEvento
            recepcaoev = New Global.TorteRix.cteEventoRecepcao.CteRecepcaoEvento
            recepcaoev.Url = Resposta.UrlNfeRecepcaoEvento

            Dim CabMsg As New Global.TorteRix.cteEventoRecepcao.cteCabecMsg
            CabMsg.cUF = cUF
            CabMsg.versaoDados = "3.00"
            recepcaoev.cteCabecMsgValue = CabMsg

            recepcaoev.ClientCertificates.Add(cert)

            ' Sends the signed event root to the event-reception proxy and walks the returned
            ' infEvento.
            Dim nodeRetorno As XmlElement = recepcaoev.cteRecepcaoEvento(nodes)


            For Each eNode As XmlNode In nodeRetorno
                If eNode.Name = "infEvento" Then
                    For Each eNodeFilho As XmlNode In eNode.ChildNodes
                        ' SefazStatus is set only when cStat is 135; any other status leaves the
                        ' previous SefazStatus in place, while time, protocol and reason are still
                        ' copied.
                        If eNodeFilho.Name = "cStat" And eNodeFilho.InnerText = "135" Then
                            SefazStatus = eNodeFilho.InnerText
                        End If

                        If eNodeFilho.Name = "dhRegEvento" Then
                            SefazDataHoraRecibo = eNodeFilho.InnerText
                        End If

                        If eNodeFilho.Name = "nProt" Then
                            SefazNumeroProtocolo = eNodeFilho.InnerText
                        End If

                        If eNodeFilho.Name = "xMotivo" Then
                            SefazMotivo = eNodeFilho.InnerText
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            ' Any failure in the call or parsing sets Retorno to Erro and leaves the Sefaz* values
            ' as they were when it happened.
            Retorno = "Erro"
        End Try

    End Sub

    ''' <summary>
    ''' Sends a correction letter for the CT-e linked to cCartaCorrecao row carCodigo, listing each
    ''' corrected group, field and value. On status 135 it records the reply in that row.
    ''' </summary>
    Public Sub CartaCTE(ByVal carCodigo As Integer) Implements iCTe.CartaCTE
        Dim Resposta As C_WebService.ListaUrl
        Resposta = New C_WebService.ListaUrl
        Dim strSelect As String
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim db As New Banco.DB
        Dim cUF, chave, nCertificado, cNPJ, codIBGE, UF, fuso As String
        Dim Seq As Integer


        ' One query returns the key, certificate number, CNPJ, state codes, sequence number and
        ' time zone for the letter.
        strSelect = "Select cteChave,"
        strSelect = strSelect & " filNumeroSerie,"
        strSelect = strSelect & " filCNPJ, estCodigoIBGE, cCartaCorrecao.seq, filFusoHorario as Fuso, cCidade.estCodigo as UF "
        strSelect = strSelect & " FROM cFilial "
        strSelect = strSelect & " INNER JOIN cCidade ON cFilial.cidCodigo = cCidade.cidCodigo "
        strSelect = strSelect & " INNER JOIN cEstado ON cCidade.estCodigo = cEstado.estCodigo "
        strSelect = strSelect & " INNER JOIN cConhecimento ON cConhecimento.filCodigo = cFilial.filCodigo "
        strSelect = strSelect & " INNER JOIN cCartaCorrecao ON cConhecimento.ctrCodigo = cCartaCorrecao.ctrCodigo "
        strSelect = strSelect & " WHERE cCartaCorrecao.carCodigo = " & carCodigo
        da = db.ExecutaSelect(strSelect)
        da.Fill(ds)

        ' When no row matches, SefazMotivo is set and the method returns before any XML is built.
        If ds.Tables(0).Rows.Count > 0 Then
            chave = ds.Tables(0).Rows(0).Item("cteChave")
            nCertificado = ds.Tables(0).Rows(0).Item("filNumeroSerie")
            cNPJ = ds.Tables(0).Rows(0).Item("filCNPJ")
            codIBGE = ds.Tables(0).Rows(0).Item("estCodigoIBGE")
            UF = ds.Tables(0).Rows(0).Item("UF")
            Seq = ds.Tables(0).Rows(0).Item("Seq")
            fuso = ds.Tables(0).Rows(0).Item("Fuso")
        Else
            SefazMotivo = "CTe Nao Localizado"
            Exit Sub
        End If
        ds.Clear()
        cUF = codIBGE
        ' The URL lookup receives the state column, the text 1 and the literal 1.
        Resposta = WsUrls.BuscaURL(UF, "1", 1)

        Dim xmlDoc As New XmlDocument

        ' Sequence number padded to two digits after the key: Seq 3 gives the key followed by 03,
        ' and the Id becomes ID110110 followed by that text.
        Dim seqEvento As String = chave & Format(Seq, "00")

        Dim XmlCarta As String
        XmlCarta = "<eventoCTe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/cte" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & ">"
        XmlCarta = XmlCarta & "<infEvento Id=" & Chr(34) & "ID110110" & seqEvento & Chr(34) & ">"
        XmlCarta = XmlCarta & "<cOrgao>" & cUF & "</cOrgao>"
        XmlCarta = XmlCarta & "<tpAmb>1</tpAmb>"
        XmlCarta = XmlCarta & "<CNPJ>" & cNPJ & "</CNPJ>"
        XmlCarta = XmlCarta & "<chCTe>" & chave & "</chCTe>"
        Dim sDhEvento As String
        Dim sDtEvento As String

        Dim dataHoraAtual As Date = Now()

        ' dhEvento uses the current clock and the branch's time-zone text, and sDtEvento keeps a
        ' space-separated form for the database update.
        sDhEvento = Format(dataHoraAtual, "yyyy-MM-dd") & "T" & Format(dataHoraAtual, "HH:mm:ss") & fuso

        sDtEvento = Format(dataHoraAtual, "yyyy-MM-dd") & " " & Format(dataHoraAtual, "HH:mm:ss")
        XmlCarta = XmlCarta & "<dhEvento>" & sDhEvento & "</dhEvento>"
        XmlCarta = XmlCarta & "<tpEvento>110110</tpEvento>"
        ' nSeqEvento carries the unpadded Seq, while the Id above carries it padded to two digits.
        XmlCarta = XmlCarta & "<nSeqEvento>" & Seq & "</nSeqEvento>"
        XmlCarta = XmlCarta & "<detEvento versaoEvento=" & Chr(34) & "3.00" & Chr(34) & ">"
        XmlCarta = XmlCarta & "<evCCeCTe>"
        XmlCarta = XmlCarta & "<descEvento>Carta de Correcao</descEvento>"

        ' Correction entries come from cCartaCorrecaoCampos joined to their field and group
        ' definitions.
        strSelect = "Select GrupoInterno, CampoInterno, Valor From cCartaCorrecaoCampos "
        strSelect = strSelect & " inner join pCartaCorrecaoCampo on pCartaCorrecaoCampo.ID = cCartaCorrecaoCampos.idCampo "
        strSelect = strSelect & " inner join pCartaCorrecaoGrupo on pCartaCorrecaoCampo.IDGrupo = pCartaCorrecaoGrupo.id "
        strSelect = strSelect & " WHERE carCodigo = " & carCodigo
        da = db.ExecutaSelect(strSelect)
        ' ds.Clear above emptied the rows, so this Fill reuses the same DataSet and its Tables(0)
        ' holds only the new query's rows.
        da.Fill(ds)
        ' i starts at 0 because VB initialises Integer locals to zero.
        Dim i As Integer
        If ds.Tables(0).Rows.Count > 0 Then

            ' One infCorrecao per row, in query order, with group, field and value inserted as
            ' text.
            While i <= ds.Tables(0).Rows.Count - 1
                XmlCarta = XmlCarta & "<infCorrecao>"
                XmlCarta = XmlCarta & "<grupoAlterado>" & ds.Tables(0).Rows(i).Item("GrupoInterno") & "</grupoAlterado>"
                XmlCarta = XmlCarta & "<campoAlterado>" & ds.Tables(0).Rows(i).Item("CampoInterno") & "</campoAlterado>"
                XmlCarta = XmlCarta & "<valorAlterado>" & ds.Tables(0).Rows(i).Item("Valor") & "</valorAlterado>"
                XmlCarta = XmlCarta & "</infCorrecao>"
                i = i + 1
            End While

        End If
        ds.Clear()
        ' The conditions-of-use text is fixed and placed after the last correction, as the last
        ' child of evCCeCTe.
        XmlCarta = XmlCarta & "<xCondUso>A Carta de Correcao e disciplinada pelo Art. 58-B do CONVENIO/SINIEF 06/89: Fica permitida a utilizacao de carta de correcao, para regularizacao de erro ocorrido na emissao de documentos fiscais relativos a prestacao de servico de transporte, desde que o erro nao esteja relacionado com: I - as variaveis que determinam o valor do imposto tais como: base de calculo, aliquota, diferenca de preco, quantidade, valor da prestacao;II - a correcao de dados cadastrais que implique mudanca do emitente, tomador, remetente ou do destinatario;III - a data de emissao ou de saida.</xCondUso>"
        XmlCarta = XmlCarta & "</evCCeCTe>"
        XmlCarta = XmlCarta & "</detEvento>"
        XmlCarta = XmlCarta & "</infEvento>"
        XmlCarta = XmlCarta & "</eventoCTe>"


        xmlDoc.LoadXml(XmlCarta)

        Dim Diretorio As String = "C:\Program Files\Valmeno"
        Using writer As New XmlTextWriter(Diretorio & "\ctev2\xmlgerados\Carta_Cte" & chave & ".xml", New UTF8Encoding(False))
            xmlDoc.WriteTo(writer)
            writer.Close()
        End Using

        ' AssinarCarta receives the unsigned file, the certificate, an output path, the tag
        ' infEvento and the literal 1.
        CertificadoDigital.AssinarCarta(Diretorio & "\ctev2\xmlgerados\Carta_Cte" & chave & ".xml", CertificadoDigital.SelecionarCertificado(nCertificado), Diretorio & "\ctev2\xmlgerados\Carta_Cte_Assinado" & chave & ".xml", "infEvento", 1)

        'carrega arquivo assinado

        Dim arquivo As StreamReader
        Dim xmlassinado As String
        ' Reads the text of the file named Carta_Cte plus the key plus _Assinado.xml.
        arquivo = File.OpenText(Diretorio & "\ctev2\xmlgerados\Carta_Cte" & chave & "_Assinado.xml")
        xmlassinado = arquivo.ReadToEnd
        arquivo.Close()

        xmlDoc.PreserveWhitespace = True
        xmlDoc.LoadXml(xmlassinado)

        Dim nodes As XmlNode = xmlDoc.DocumentElement

        ' Validation against the correction-letter schema only writes Retorno; sending continues
        ' whatever it reports.
        ValidarXMLCte(Diretorio & "\ctev2\xmlgerados\Carta_Cte" & chave & "_Assinado.xml", Diretorio & "\ctev2\Schemas\evCCeCTe_v3.00.xsd")

        Dim cert As New X509Certificate2
        cert = CertificadoDigital.SelecionarCertificado(nCertificado)
        ' This method does not set the TLS protocol itself; it uses whatever ServicePointManager
        ' already holds for the process.
        Try

            Dim recepcaoev As New Global.TorteRix.cteEventoRecepcao.CteRecepcaoEvento
            recepcaoev.Url = Resposta.UrlNfeRecepcaoEvento

            Dim CabMsg As New Global.TorteRix.cteEventoRecepcao.cteCabecMsg
            CabMsg.cUF = cUF
            CabMsg.versaoDados = "3.00"
            recepcaoev.cteCabecMsgValue = CabMsg

            recepcaoev.ClientCertificates.Add(cert)

            Dim nodeRetorno As XmlElement = recepcaoev.cteRecepcaoEvento(nodes)

            For Each eNode As XmlNode In nodeRetorno
                If eNode.Name = "infEvento" Then
                    For Each eNodeFilho As XmlNode In eNode.ChildNodes
                        ' As in CancelaCTE, only cStat 135 is copied into SefazStatus.
                        If eNodeFilho.Name = "cStat" And eNodeFilho.InnerText = "135" Then
                            SefazStatus = eNodeFilho.InnerText
                        End If

                        If eNodeFilho.Name = "dhRegEvento" Then
                            SefazDataHoraRecibo = eNodeFilho.InnerText
                        End If

                        If eNodeFilho.Name = "nProt" Then
                            SefazNumeroProtocolo = eNodeFilho.InnerText
                        End If

                        If eNodeFilho.Name = "xMotivo" Then
                            SefazMotivo = eNodeFilho.InnerText
                        End If

                    Next
                End If
            Next

            ' SefazStatus is a String compared with 135. Only then are the reply, protocol,
            ' Transmitida 1 and the event time stored for row carCodigo.
            If SefazStatus = 135 Then
                strSelect = "UPDATE cCartaCorrecao Set xmlretorno = '" & Replace(nodeRetorno.InnerXml, "'", "''") & "', "
                strSelect = strSelect & " Protocolo='" & Replace(SefazNumeroProtocolo, "'", "''") & "'"
                strSelect = strSelect & " ,Transmitida='1'"
                strSelect = strSelect & " ,DataAutorizacao='" & sDtEvento & "' Where carCodigo=" & carCodigo
                db.ExecutaComando(strSelect)
            End If

        Catch ex As Exception
            ' A failure in the call, parsing or update sets Retorno to Erro.
            Retorno = "Erro"
        End Try
    End Sub

    ''' <summary>
    ''' Sends the batch file at EndArquivoXml to the reception service and stores the receipt number
    ''' from infRec/nRec in SefazNumeroRecibo for ConsultarLote.
    ''' </summary>
    Public Sub EnviaLoteCTE(ByVal EndArquivoXml As String, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, Optional ByVal tpEmiss As Integer = 1) Implements iCTe.EnviaLoteCTE
        Dim Resposta As C_WebService.ListaUrl
        Resposta = New C_WebService.ListaUrl
        Resposta = WsUrls.BuscaURL(CodigoEstado, Ambiente, tpEmiss)

        Dim cUF As String = Resposta.CodigoUF

        Dim arquivo As StreamReader
        Dim lote As String

        ' The file is read whole and closed before parsing, so it is not held open during the
        ' network call.
        arquivo = File.OpenText(EndArquivoXml)
        lote = arquivo.ReadToEnd()
        arquivo.Close()

        Dim xmlDoc As New XmlDocument
        ' PreserveWhitespace keeps the loaded text unchanged, because whitespace changes inside
        ' signed XML break its signatures.
        xmlDoc.PreserveWhitespace = True

        xmlDoc.LoadXml(lote)
        Dim nNode As XmlNode

        nNode = xmlDoc.DocumentElement
        Dim cert As New X509Certificate2
        cert = CertificadoDigital.SelecionarCertificado(nCertificado)


        Try
            '//HABILITAR O TLS 1.2 NO PROTOCOLO DE SEGURANÇA DO .NET FRAMEWORK

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Dim recepcao As New Global.TorteRix.cteRecepcaoLote.CteRecepcao
            ' Timeout is in milliseconds: 200000 allows 200 seconds.
            recepcao.Timeout = 200000
            recepcao.Url = Resposta.UrlNfeRecepcao

            Dim cabec As New Global.TorteRix.cteRecepcaoLote.cteCabecMsg
            cabec.cUF = cUF
            cabec.versaoDados = "3.00"
            recepcao.cteCabecMsgValue = cabec

            recepcao.ClientCertificates.Add(cert)

            Dim nodeRet As XmlElement = recepcao.cteRecepcaoLote(nNode)

            'SefazNumeroRecibo
            SefazNumeroRecibo = ""
            ' The receipt was cleared just above, so a reply without infRec/nRec leaves it empty
            ' rather than holding an older number.
            For Each eNode As XmlNode In nodeRet
                If eNode.Name = "infRec" Then
                    For Each eNodeFilho As XmlNode In eNode.ChildNodes
                        If eNodeFilho.Name = "nRec" Then
                            SefazNumeroRecibo = eNodeFilho.InnerText
                        End If
                    Next
                End If
            Next


        Catch ex As Exception
            ' A failure here sets Retorno to Erro; SefazNumeroRecibo is then empty only if the
            ' failure came after it was cleared.
            Retorno = "Erro"
        End Try
    End Sub

    ''' <summary>
    ''' Polls the result of a sent batch by receipt number and copies the protocol fields of the
    ''' protCTe entries into the Sefaz* properties. Unlike the other service methods it has no Try,
    ''' so any failure reaches the caller.
    ''' </summary>
    Public Sub ConsultarLote(ByVal EndArquivoXml As String, ByVal nRecibo As String, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal filCodigo As Integer, ByVal LoteNumero As Integer, Optional ByVal tpEmiss As Integer = 1) Implements iCTe.ConsultarLote

        ' Clears the four reply fields first, so values from earlier calls cannot survive a reply
        ' that lacks them.
        SefazDataHoraRecibo = ""
        SefazNumeroProtocolo = ""
        SefazStatus = ""
        SefazMotivo = ""

        Dim db As New Banco.DB
        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet

        Dim sProtocolo As String
        Dim sChave As String = ""
        Dim sXmlProtCTe As String = ""

        Dim Resposta As C_WebService.ListaUrl
        Resposta = New C_WebService.ListaUrl
        Resposta = WsUrls.BuscaURL(CodigoEstado, Ambiente, tpEmiss)

        Dim cUF As String = Resposta.CodigoUF

        Dim arquivo As StreamReader
        Dim lote As String
        arquivo = File.OpenText(EndArquivoXml)
        lote = arquivo.ReadToEnd()
        arquivo.Close()

        Dim msgXml As String
        msgXml = lote

        Dim xmlDoc As New XmlDocument
        xmlDoc.PreserveWhitespace = True
        ' Request with the receipt number in nRec, sent as the document's root element.
        xmlDoc.LoadXml("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?><consReciCTe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/cte" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & "><tpAmb>1</tpAmb><nRec>" & nRecibo & "</nRec></consReciCTe>")
        Dim nNode As XmlNode

        nNode = xmlDoc.DocumentElement
        Dim cert As New X509Certificate2
        cert = CertificadoDigital.SelecionarCertificado(nCertificado)
        '//HABILITAR O TLS 1.2 NO PROTOCOLO DE SEGURANÇA DO .NET FRAMEWORK

        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Dim retrecepcao As New Global.TorteRix.cteConsultaLote.CteRetRecepcao
        retrecepcao.Url = Resposta.UrlNfeRetRecepcao

        Dim cabec As New Global.TorteRix.cteConsultaLote.cteCabecMsg
        cabec.cUF = cUF
        cabec.versaoDados = "3.00"
        retrecepcao.cteCabecMsgValue = cabec

        retrecepcao.ClientCertificates.Add(cert)
        ' Timeout is in milliseconds: 200000 allows 200 seconds.
        retrecepcao.Timeout = 200000

        Dim nodeRet As XmlElement = retrecepcao.cteRetRecepcao(nNode)


        ' Each protCTe resets the four fields before reading its infProt, so after the loop they
        ' describe the last protCTe in the reply.
        For Each eNode As XmlNode In nodeRet
            sXmlProtCTe = ""
            sChave = ""
            If eNode.Name = "protCTe" Then
                sXmlProtCTe = eNode.OuterXml
                SefazDataHoraRecibo = ""
                SefazNumeroProtocolo = ""
                SefazStatus = ""
                SefazMotivo = ""
                sProtocolo = ""
                For Each eNodeFilho As XmlNode In eNode.ChildNodes
                    If eNodeFilho.Name = "infProt" Then
                        For Each eConteudo As XmlNode In eNodeFilho.ChildNodes
                            If eConteudo.Name = "chCTe" Then
                                ' The key from chCTe is kept in sProtocolo.
                                sProtocolo = eConteudo.InnerText
                            End If
                            If eConteudo.Name = "dhRecbto" Then
                                SefazDataHoraRecibo = eConteudo.InnerText
                            End If
                            If eConteudo.Name = "nProt" Then
                                SefazNumeroProtocolo = eConteudo.InnerText
                            End If
                            If eConteudo.Name = "xMotivo" Then
                                SefazMotivo = eConteudo.InnerText
                            End If
                            If eConteudo.Name = "cStat" Then
                                SefazStatus = eConteudo.InnerText
                            End If
                        Next
                    End If
                Next

                If SefazStatus = "100" Then
                End If
            End If
        Next

        ' When no protCTe supplied a reason, the reply's top-level xMotivo is used instead.
        If SefazMotivo = "" Then
            For Each eNode As XmlNode In nodeRet
                If eNode.Name = "xMotivo" Then
                    SefazMotivo = eNode.InnerText
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Formats a number with a fixed count of decimals and a dot separator: 1234.5 with 2 gives
    ''' 1234.50 in any culture, because a comma produced by the culture is replaced with a dot.
    ''' </summary>
    Public Function FormataNumero(ByVal Numero As Double, ByVal QtdeCasas As Integer) As String Implements iCTe.FormataNumero

        Dim Valor As String
        Dim StrCasas As String = ""

        ' Counts 1 to 4 map to that many zero placeholders; any other count leaves none, so the
        ' pattern 0. yields a whole number.
        If QtdeCasas = 1 Then
            StrCasas = "0"
        ElseIf QtdeCasas = 2 Then
            StrCasas = "00"
        ElseIf QtdeCasas = 3 Then
            StrCasas = "000"
        ElseIf QtdeCasas = 4 Then
            StrCasas = "0000"
        End If

        ' The pattern has no group separator, so the only comma it can produce is the decimal
        ' separator.
        Valor = Numero.ToString("0." & StrCasas)
        Valor = Replace(Valor, ",", ".")

        FormataNumero = Valor

    End Function

    ''' <summary>
    ''' Public parameterless constructor, as COM activation needs; it sets nothing, because all
    ''' state lives in the Shared fields.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Asks the status service whether the state's CT-e service is operating and copies the
    ''' top-level cStat and xMotivo into SefazStatus and SefazMotivo.
    ''' </summary>
    Public Sub StatusCTe(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, Optional ByVal tpEmiss As Integer = 1) Implements iCTe.StatusCTe

        Dim Resposta As C_WebService.ListaUrl
        Resposta = New C_WebService.ListaUrl
        Resposta = WsUrls.BuscaURL(CodigoEstado, Ambiente, tpEmiss)

        Dim cUF As String = Resposta.CodigoUF


        Dim xmlDoc As New XmlDocument
        xmlDoc.PreserveWhitespace = True

        ' The request carries only the environment and the STATUS service name, with no key or
        ' document.
        xmlDoc.LoadXml("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?><consStatServCte xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/cte" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & "><tpAmb>1</tpAmb><xServ>STATUS</xServ></consStatServCte>")
        Dim nodes As XmlNode = xmlDoc.DocumentElement

        Dim cert As New X509Certificate2
        cert = CertificadoDigital.SelecionarCertificado(nCertificado)

        Try
            '//HABILITAR O TLS 1.2 NO PROTOCOLO DE SEGURANÇA DO .NET FRAMEWORK

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            'CONSULTAR STATUS SERVICO

            Dim statusServico As Global.TorteRix.cteStatusServico.CteStatusServico
            statusServico = New Global.TorteRix.cteStatusServico.CteStatusServico

            statusServico.Url = Resposta.UrlNfeStatusServico

            Dim cabec As New Global.TorteRix.cteStatusServico.cteCabecMsg
            cabec.cUF = cUF
            cabec.versaoDados = "3.00"


            statusServico.cteCabecMsgValue = cabec

            statusServico.ClientCertificates.Add(cert)
            ' Timeout is in milliseconds: 200000 allows 200 seconds.
            statusServico.Timeout = 200000

            Dim nodeRetorno As XmlElement = statusServico.cteStatusServicoCT(nodes)

            ' Status and reason are direct children of the reply, so one level of iteration is
            ' enough.
            For Each eNode As XmlNode In nodeRetorno
                If eNode.Name = "cStat" Then
                    SefazStatus = eNode.InnerText
                ElseIf eNode.Name = "xMotivo" Then
                    SefazMotivo = eNode.InnerText
                End If

            Next


        Catch ex As Exception
            ' A failure here sets Retorno to Erro and leaves SefazStatus and SefazMotivo
            ' unchanged.
            Retorno = "Erro"
        End Try

    End Sub

#Region "Funcoes auxiliares para a classe"

    ''' <summary>
    ''' Builds the 44-character access key from the current field values and stores its check digit
    ''' in CTeDigitoVerificadorChave. The segments are the issuer state code (2), year (2), month
    ''' (2), CNPJ (14), 57, series (3), number (9), CTeTpEmiss (1), number again (8) and the digit.
    ''' Example: series 1, number 123 and type 1 give 570010000001231 followed by 00000123 after the
    ''' CNPJ.
    ''' </summary>
    Public Function GeraChave() As String
        Dim sChave As String

        sChave = Me.EmitenteUFIBGE
        ' Mid from position 3 of the four-digit year keeps its last two digits; Mid accepts a
        ' length that runs past the end.
        sChave = sChave & Mid(Year(CTeDataEmissao), 3, 4)
        ' Month is padded to two digits, so month 3 becomes 03.
        sChave = sChave & Format(Month(CTeDataEmissao), "00")
        sChave = sChave & Me.EmitenteCNPJ
        sChave = sChave & "57"
        sChave = sChave & Format(Me.CTeSerie, "000")
        sChave = sChave & Format(Me.CTeNumero, "000000000")
        sChave = sChave & CTeTpEmiss
        sChave = sChave & Format(Me.CTeNumero, "00000000")
        ' funcoesNfe.modulo11 receives the 43 characters built so far; its result is stored as a
        ' Byte and then appended as the final character.
        CTeDigitoVerificadorChave = funcoesNfe.modulo11(sChave)
        sChave = sChave & CTeDigitoVerificadorChave.ToString
        Return sChave
    End Function

    ''' <summary>
    ''' Validates an XML file against one schema file for the CT-e namespace and reports the outcome
    ''' only through Retorno; validation errors do not raise exceptions out of this method.
    ''' </summary>
    Public Sub ValidarXMLCte(ByVal arquivo As String, ByVal SchemaNf As String) Implements iCTe.ValidarXMLCte

        Dim sr As StreamReader
        Dim doc As XmlDocument

        doc = New XmlDocument
        ' doc.Load is outside any Try, so a missing or malformed file throws to the caller.
        doc.Load(arquivo)
        Dim ms As System.IO.Stream = New System.IO.MemoryStream()
        ' Saving to a MemoryStream and rewinding lets the validating reader read the document from
        ' its start.
        doc.Save(ms)
        ms.Flush()
        ms.Position = 0
        ' When the schema file is absent, the fallback message goes to Retorno.
        If Not doc Is Nothing AndAlso File.Exists(SchemaNf) Then
            Dim txtr As XmlTextReader
            Dim rXml As XmlValidatingReader

            sr = New StreamReader(ms)
            txtr = New XmlTextReader(sr)
            ' Cria um leitor Xml com validação.
            rXml = New XmlValidatingReader(txtr)
            ' Carrega o XmlSchemaCollection com as informações
            ' do schema de um determinado namespace
            Dim collection As System.Xml.Schema.XmlSchemaCollection = New System.Xml.Schema.XmlSchemaCollection
            ' The schema is registered for the CT-e namespace, so only elements in that namespace
            ' are checked against it.
            collection.Add("http://www.portalfiscal.inf.br/cte", SchemaNf)
            ' Associa o XmlSchemaCollection com o leitor Xml

            rXml.Schemas.Add(collection)
            ' Adiciona o manipulador de evento de validação do XmlValidatingReader.
            ' Este evento retorna um erro cada vez que um erro de validação
            ' for encontrado.
            AddHandler rXml.ValidationEventHandler, AddressOf Me.reader_ValidationEventHandler
            ' Lê os elementos Xml com o XmlValidatingReader.
            ValidaXML.Erro = ""
            ' Reading to the end raises the handler for each schema error; an exception, such as a
            ' well-formedness error, replaces the stored message.
            Try
                Do While rXml.Read()
                Loop
            Catch Ex As Exception
                ValidaXML.Erro = Ex.Message

            End Try

            rXml.Close()
            ' Only one message is reported: the last one recorded by the handler or the Catch.
            If ValidaXML.Erro <> "" Then
                Retorno = "Resultado da validação " & Chr(13) & Chr(10) & Chr(13) & Chr(10)
                Retorno &= ValidaXML.Erro
                Retorno &= Chr(13) & Chr(10) & "...Fim da validação"
            Else
                Retorno = "Arquivo Validado Com Sucesso!"
            End If
        Else
            Retorno = "Documento XML inválido ou arquivo do Schema não foi encontrado."
        End If
    End Sub

    ''' <summary>
    ''' Overwrites ValidaXML.Erro on each call, so when several errors occur only the last message
    ''' is reported.
    ''' </summary>
    Private Sub reader_ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        ValidaXML.Erro = e.Exception.Message
    End Sub

#End Region

    Public Property Id As String

    ''' <summary>
    ''' Auto-implemented instance properties, not Shared and without Implements, so each object
    ''' holds its own values and COM clients using iCTe do not see them.
    ''' </summary>
    Public Property nRec As String

    Public Property nProt As String

    Public Property xJust As String

    Public Property ano As String

    Public Property NumNf_Ini As Integer

    Public Property NumNf_Fin As Integer
End Class

End Namespace

' Builds, sends and tracks MDF-e transport manifests one manifest row at a time, keeping every
' value in Shared fields. Limpar resets those fields and CarregaCampos refills them from the
' database. GerarXML then computes the access key with GeraChave and writes the unsigned XML both
' to a folder and to cManifestoNFe. Assinar and ValidarMDFe sign and check files, EnviaLote posts
' a signed file and stores the receipt, and ConsultarLote or ConsultaSituacao later fetch the
' protocol and set StatusMDFe. Encerramento and CancelarMDFe build, sign, validate and send
' events, and results come back through Retorno, MsgErro and the Sefaz properties.
Imports System.Xml
Imports System.Xml.Schema
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates


Namespace ValmeNo


    ''' <summary>
    ''' ClassInterfaceType.None means COM generates no class interface, so COM callers work through
    ''' the interfaces the class implements. Every backing field below is Shared, so all instances
    ''' in one process hold a single manifest between them. A CarregaCampos call from any instance
    ''' replaces what an earlier one loaded, and GerarXML, Encerramento and CancelarMDFe read
    ''' whatever the last load left.
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class MDFENFe
        Inherits Variaveis
        Implements iMDFeNFe


            ''' <summary>
            ''' Retorno is the main result channel. GerarXML leaves the key here and ValidarMDFe its
            ''' verdict text. Assinar leaves the signing call's result, the two event methods a
            ''' status or Sefaz reason, EnviaLote "Erro" on failure, and CarregaCampos a not-found
            ''' message. The next call overwrites it, so callers should read it straight after the
            ''' call that set it.
            ''' </summary>
            Private Shared mvarRetorno As String 'local copy
            Public Property Retorno() As String Implements iMDFeNFe.Retorno
                Get
                    Retorno = mvarRetorno
                End Get
                Set(ByVal Value As String)
                    mvarRetorno = Value
                End Set
            End Property

            ''' <summary>
            ''' Set by CarregaCampos to the code it was asked to load, but only when the manifest
            ''' row is found. Limpar does not reset it, so after a failed load it still holds the
            ''' previous manifest's code.
            ''' </summary>
            Private Shared mvarMDFeCodigo As Integer  'local copy
            Public Property MDFeCodigo() As Integer Implements iMDFeNFe.MDFeCodigo
                Get
                    MDFeCodigo = mvarMDFeCodigo
                End Get
                Set(ByVal Value As Integer)
                    mvarMDFeCodigo = Value
                End Set
            End Property

            Private _versao As String
            ''' <summary>
            ''' Written as ide/verProc. CarregaCampos sets it to "3.00" for every manifest it finds,
            ''' and Limpar empties it, so a manifest that was not found writes an empty verProc.
            ''' </summary>
            Private Shared mvarMDFeVersaoProcesso As String   'local copy
            Public Property MDFeVersaoProcesso() As String Implements iMDFeNFe.MDFeVersaoProcesso
                Get
                    MDFeVersaoProcesso = mvarMDFeVersaoProcesso
                End Get
                Set(ByVal Value As String)
                    mvarMDFeVersaoProcesso = Value
                End Set
            End Property

            ''' <summary>
            ''' Route states in order, filled from index 0 by the route query in CarregaCampos. The
            ''' array has slots 0 to 10, while Limpar clears and GerarXML scans only 0 to 9. This
            ''' property has no Implements clause, so it is not reached through iMDFeNFe the way the
            ''' others are.
            ''' </summary>
            Private Shared mvarMDFeUFPercurso(0 To 10) As String  'local copy
            Public Property MDFeUFPercurso(ByVal index As Integer) As String

                Get
                    MDFeUFPercurso = mvarMDFeUFPercurso(index)
                End Get
                Set(ByVal Value As String)
                    mvarMDFeUFPercurso(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Two-letter state of the loading city, taken from the cidOrigem join. It is set only
            ''' when that column is not null, otherwise it keeps the empty value from Limpar.
            ''' GerarXML writes it as UFIni.
            ''' </summary>
            Private Shared mvarMDFeUFInicial As String  'local copy
            Public Property MDFeUFInicial() As String Implements iMDFeNFe.MDFeUFInicial
                Get
                    MDFeUFInicial = mvarMDFeUFInicial
                End Get
                Set(ByVal Value As String)
                    mvarMDFeUFInicial = Value
                End Set
            End Property


            ''' <summary>
            ''' Holds the IBGE code of the destination state, used as cUF in the closing event.
            ''' Limpar resets it, so when the destination city has no state it stays empty.
            ''' </summary>
            Private Shared mvarMDFeUFCodigoEncerramento As String  'local copy
            ''' <summary>
            ''' Read by Encerramento alone, where it becomes evEncMDFe/cUF next to the destination
            ''' city code.
            ''' </summary>
            Public Property MDFeUFCodigoEncerramento() As String Implements iMDFeNFe.MDFeUFCodigoEncerramento
                Get
                    MDFeUFCodigoEncerramento = mvarMDFeUFCodigoEncerramento
                End Get
                Set(ByVal Value As String)
                    mvarMDFeUFCodigoEncerramento = Value
                End Set
            End Property

            ''' <summary>
            ''' Destination state written as UFFim. CarregaCampos sets it in the same branch as
            ''' MDFeUFCodigoEncerramento, so after a load both are filled or both stay empty.
            ''' </summary>
            Private Shared mvarMDFeUFFim As String  'local copy
            Public Property MDFeUFFim() As String Implements iMDFeNFe.MDFeUFFim
                Get
                    MDFeUFFim = mvarMDFeUFFim
                End Get
                Set(ByVal Value As String)
                    mvarMDFeUFFim = Value
                End Set
            End Property

            ''' <summary>
            ''' CarregaCampos fixes this at "2" for every found manifest, and GerarXML writes it as
            ''' ide/tpEmit.
            ''' </summary>
            Private Shared mvarMDFeTipoEmitente As String 'local copy
            Public Property MDFeTipoEmitente() As String Implements iMDFeNFe.MDFeTipoEmitente
                Get
                    MDFeTipoEmitente = mvarMDFeTipoEmitente
                End Get
                Set(ByVal Value As String)
                    mvarMDFeTipoEmitente = Value
                End Set
            End Property

            ''' <summary>
            ''' Set to "1" by CarregaCampos and written as ide/tpEmis. GeraChave puts a literal "1"
            ''' into the key at the same place instead of reading this field, so the two agree only
            ''' while this stays "1".
            ''' </summary>
            Private Shared mvarMDFeTipoEmissao As String 'local copy
            Public Property MDFeTipoEmissao() As String Implements iMDFeNFe.MDFeTipoEmissao
                Get
                    MDFeTipoEmissao = mvarMDFeTipoEmissao
                End Get
                Set(ByVal Value As String)
                    mvarMDFeTipoEmissao = Value
                End Set
            End Property

            ''' <summary>
            ''' Limpar sets 1 and CarregaCampos sets 0 for a found manifest. GeraChave pads it to
            ''' three digits (0 becomes "000"), while ide/serie writes the bare number ("0").
            ''' </summary>
            Private Shared mvarMDFeSerie As Integer 'local copy
            Public Property MDFeSerie() As Integer Implements iMDFeNFe.MDFeSerie
                Get
                    MDFeSerie = mvarMDFeSerie
                End Get
                Set(ByVal Value As Integer)
                    mvarMDFeSerie = Value
                End Set
            End Property

            ''' <summary>
            ''' Loaded from manNumeroMDFE. GerarXML writes it as nMDF and, padded to eight digits,
            ''' as cMDF. GeraChave uses it twice: nine digits after the series and eight digits
            ''' before the check digit. For 123 that gives nMDF "123", cMDF "00000123" and key parts
            ''' "000000123" and "00000123".
            ''' </summary>
            Private Shared mvarMDFeNumero As Integer 'local copy
            Public Property MDFeNumero() As Integer Implements iMDFeNFe.MDFeNumero
                Get
                    MDFeNumero = mvarMDFeNumero
                End Get
                Set(ByVal Value As Integer)
                    mvarMDFeNumero = Value
                End Set
            End Property

            ''' <summary>
            ''' City name paired with MDFeCodigoMunicipioCarregamento. Both are set together only
            ''' when the city's IBGE code is above 0, and both go into infMunCarrega.
            ''' </summary>
            Private Shared mvarMDFeMunicipioCarregamento As String   'local copy
            Public Property MDFeMunicipioCarregamento() As String Implements iMDFeNFe.MDFeMunicipioCarregamento
                Get
                    MDFeMunicipioCarregamento = mvarMDFeMunicipioCarregamento
                End Get
                Set(ByVal Value As String)
                    mvarMDFeMunicipioCarregamento = Value
                End Set
            End Property

            ''' <summary>
            ''' Destination city name, filled under the same IBGE-code test as
            ''' MDFeCodigoMunicipioDestino and written as xMunDescarga.
            ''' </summary>
            Private Shared mvarMDFeMunicipioDestino As String  'local copy
            Public Property MDFeMunicipioDestino() As String Implements iMDFeNFe.MDFeMunicipioDestino
                Get
                    MDFeMunicipioDestino = mvarMDFeMunicipioDestino
                End Get
                Set(ByVal Value As String)
                    mvarMDFeMunicipioDestino = Value
                End Set
            End Property

            Private Shared mvarMDFeInfAdFisco As String   'local copy
            Public Property MDFeInfAdFisco() As String Implements iMDFeNFe.MDFeInfAdFisco
                Get
                    MDFeInfAdFisco = mvarMDFeInfAdFisco
                End Get
                Set(ByVal Value As String)
                    mvarMDFeInfAdFisco = Value
                End Set
            End Property

            ''' <summary>
            ''' CarregaCampos sets "58" and GerarXML writes it as mod. GeraChave writes a literal
            ''' "58" into the key, so changing this field alone would make mod and the key disagree.
            ''' </summary>
            Private Shared mvarMDFeModelo As String 'local copy
            Public Property MDFeModelo() As String Implements iMDFeNFe.MDFeModelo
                Get
                    MDFeModelo = mvarMDFeModelo
                End Get
                Set(ByVal Value As String)
                    mvarMDFeModelo = Value
                End Set
            End Property

            ''' <summary>
            ''' Fixed at "1" by CarregaCampos and written as ide/modal.
            ''' </summary>
            Private Shared mvarMDFeModal As String 'local copy
            Public Property MDFeModal() As String Implements iMDFeNFe.MDFeModal
                Get
                    MDFeModal = mvarMDFeModal
                End Get
                Set(ByVal Value As String)
                    mvarMDFeModal = Value
                End Set
            End Property

            ''' <summary>
            ''' Check digit of the access key. Only GeraChave sets it, as funcoesNfe.modulo11 of the
            ''' first 43 characters. GerarXML writes it as ide/cDV, so GeraChave has to run before
            ''' that element is written.
            ''' </summary>
            Private Shared mvarMDFeDigitoVerificadorChave As Byte 'local copy
            Public Property MDFeDigitoVerificadorChave() As Byte Implements iMDFeNFe.MDFeDigitoVerificadorChave
                Get
                    MDFeDigitoVerificadorChave = mvarMDFeDigitoVerificadorChave
                End Get
                Set(ByVal Value As Byte)
                    mvarMDFeDigitoVerificadorChave = Value
                End Set
            End Property

            ''' <summary>
            ''' Limpar sets it to Now and CarregaCampos replaces it with manEmissao. GeraChave takes
            ''' the key's year and month from it. When the manifest is not found, the key therefore
            ''' uses the current month.
            ''' </summary>
            Private Shared mvarMDFeDataEmissao As Date 'local copy
            Public Property MDFeDataEmissao() As Date Implements iMDFeNFe.MDFeDataEmissao
                Get
                    MDFeDataEmissao = mvarMDFeDataEmissao
                End Get
                Set(ByVal Value As Date)
                    mvarMDFeDataEmissao = Value
                End Set
            End Property

            ''' <summary>
            ''' Fixed at "0" by CarregaCampos and written as ide/procEmi.
            ''' </summary>
            Private Shared mvarMDFeProcEmissao As String 'local copy
            Public Property MDFeProcEmissao() As String Implements iMDFeNFe.MDFeProcEmissao
                Get
                    MDFeProcEmissao = mvarMDFeProcEmissao
                End Get
                Set(ByVal Value As String)
                    mvarMDFeProcEmissao = Value
                End Set
            End Property

            ''' <summary>
            ''' Set only when the query's Isnull-wrapped IBGE code is above 0, so a loading city
            ''' without a code leaves it empty. GerarXML writes it as cMunCarrega.
            ''' </summary>
            Private Shared mvarMDFeCodigoMunicipioCarregamento As String 'local copy
            Public Property MDFeCodigoMunicipioCarregamento() As String Implements iMDFeNFe.MDFeCodigoMunicipioCarregamento
                Get
                    MDFeCodigoMunicipioCarregamento = mvarMDFeCodigoMunicipioCarregamento
                End Get
                Set(ByVal Value As String)
                    mvarMDFeCodigoMunicipioCarregamento = Value
                End Set
            End Property

            ''' <summary>
            ''' Destination IBGE city code, filled under the same above-zero test. It is written as
            ''' cMunDescarga in the manifest and as evEncMDFe/cMun in the closing event.
            ''' </summary>
            Private Shared mvarMDFeCodigoMunicipioDestino As String 'local copy
            Public Property MDFeCodigoMunicipioDestino() As String Implements iMDFeNFe.MDFeCodigoMunicipioDestino
                Get
                    MDFeCodigoMunicipioDestino = mvarMDFeCodigoMunicipioDestino
                End Get
                Set(ByVal Value As String)
                    mvarMDFeCodigoMunicipioDestino = Value
                End Set
            End Property

            ''' <summary>
            ''' GerarXML stores the key from GeraChave here before writing any element. On success
            ''' Retorno receives the same value.
            ''' </summary>
            Private Shared mvarMDFeChave As String  'local copy
            Public Property MDFeChave() As String Implements iMDFeNFe.MDFeChave
                Get
                    MDFeChave = mvarMDFeChave
                End Get
                Set(ByVal Value As String)
                    mvarMDFeChave = Value
                End Set
            End Property

            ''' <summary>
            ''' Written as tpAmb in the manifest and in both events. Limpar leaves it at 0 and
            ''' CarregaCampos sets it to 1 for a found manifest.
            ''' </summary>
            Private Shared mvarMDFeAmbiente As Integer  'local copy
            Public Property MDFeAmbiente() As Integer Implements iMDFeNFe.MDFeAmbiente
                Get
                    MDFeAmbiente = mvarMDFeAmbiente
                End Get
                Set(ByVal Value As Integer)
                    mvarMDFeAmbiente = Value
                End Set
            End Property


            ''' <summary>
            ''' The CNPJ is used four times: emit/CNPJ, infCIOT/CNPJ, the event CNPJ, and characters
            ''' 7 to 20 of the access key after the state code, year and month. A value that is not
            ''' 14 characters long shifts every later part of the key.
            ''' </summary>
            Private Shared mvarEmitenteCNPJ As String    'local copy
            Public Property EmitenteCNPJ() As String Implements iMDFeNFe.EmitenteCNPJ
                Get
                    EmitenteCNPJ = mvarEmitenteCNPJ
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteCNPJ = Value
                End Set
            End Property

            Private Shared mvarEmitenteNome As String    'local copy
            Public Property EmitenteNome() As String Implements iMDFeNFe.EmitenteNome
                Get
                    EmitenteNome = mvarEmitenteNome
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteNome = Value
                End Set
            End Property

            Private Shared mvarEmitenteFantasia As String    'local copy
            Public Property EmitenteFantasia() As String Implements iMDFeNFe.EmitenteFantasia
                Get
                    EmitenteFantasia = mvarEmitenteFantasia
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteFantasia = Value
                End Set
            End Property

            ''' <summary>
            ''' Stored after funcoesNfe.removeFormatacao has been applied to filIE, and written as
            ''' emit/IE.
            ''' </summary>
            Private Shared mvarEmitenteIE As String  'local copy
            Public Property EmitenteIE() As String Implements iMDFeNFe.EmitenteIE
                Get
                    EmitenteIE = mvarEmitenteIE
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteIE = Value
                End Set
            End Property

            Private Shared mvarEmitenteEndereco As String    'local copy
            Public Property EmitenteEndereco() As String Implements iMDFeNFe.EmitenteEndereco
                Get
                    EmitenteEndereco = mvarEmitenteEndereco
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteEndereco = Value
                End Set
            End Property

            Private Shared mvarEmitenteNumero As String  'local copy
            Public Property EmitenteNumero() As String Implements iMDFeNFe.EmitenteNumero
                Get
                    EmitenteNumero = mvarEmitenteNumero
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteNumero = Value
                End Set
            End Property

            Private Shared mvarEmitenteComplemento As String 'local copy
            Public Property EmitenteComplemento() As String Implements iMDFeNFe.EmitenteComplemento
                Get
                    EmitenteComplemento = mvarEmitenteComplemento
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteComplemento = Value
                End Set
            End Property

            Private Shared mvarEmitenteBairro As String  'local copy
            Public Property EmitenteBairro() As String Implements iMDFeNFe.EmitenteBairro
                Get
                    EmitenteBairro = mvarEmitenteBairro
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteBairro = Value
                End Set
            End Property

            ''' <summary>
            ''' Taken from filCEP as stored, then written as enderEmit/CEP.
            ''' </summary>
            Private Shared mvarEmitenteCEP As String 'local copy
            Public Property EmitenteCEP() As String Implements iMDFeNFe.EmitenteCEP
                Get
                    EmitenteCEP = mvarEmitenteCEP
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteCEP = Value
                End Set
            End Property

            Private Shared mvarEmitenteCidade As String  'local copy
            Public Property EmitenteCidade() As String Implements iMDFeNFe.EmitenteCidade
                Get
                    EmitenteCidade = mvarEmitenteCidade
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteCidade = Value
                End Set
            End Property
            ''' <summary>
            ''' Written as enderEmit/cMun. It comes from the branch city through an inner join, so a
            ''' branch without a city yields no row at all.
            ''' </summary>
            Private Shared mvarEmitenteCidadeIBGE As String  'local copy
            Public Property EmitenteCidadeIBGE() As String Implements iMDFeNFe.EmitenteCidadeIBGE
                Get
                    EmitenteCidadeIBGE = mvarEmitenteCidadeIBGE
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteCidadeIBGE = Value
                End Set
            End Property

            Private Shared mvarEmitenteUF As String  'local copy
            Public Property EmitenteUF() As String Implements iMDFeNFe.EmitenteUF
                Get
                    EmitenteUF = mvarEmitenteUF
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteUF = Value
                End Set
            End Property
            ''' <summary>
            ''' IBGE code of the branch state. It forms the first characters of the access key and
            ''' is written as ide/cUF, as cOrgao in the events, and as cUF in the event service
            ''' header.
            ''' </summary>
            Private Shared mvarEmitenteUFIBGE As String  'local copy
            Public Property EmitenteUFIBGE() As String Implements iMDFeNFe.EmitenteUFIBGE
                Get
                    EmitenteUFIBGE = mvarEmitenteUFIBGE
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteUFIBGE = Value
                End Set
            End Property

            Private Shared mvarEmitentePais As String    'local copy
            Public Property EmitentePais() As String Implements iMDFeNFe.EmitentePais
                Get
                    EmitentePais = mvarEmitentePais
                End Get
                Set(ByVal Value As String)
                    mvarEmitentePais = Value
                End Set
            End Property

            Private Shared mvarEmitentePaisIBGE As String    'local copy
            Public Property EmitentePaisIBGE() As String Implements iMDFeNFe.EmitentePaisIBGE
                Get
                    EmitentePaisIBGE = mvarEmitentePaisIBGE
                End Get
                Set(ByVal Value As String)
                    mvarEmitentePaisIBGE = Value
                End Set
            End Property

            Private Shared mvarEmitenteFone As String    'local copy
            Public Property EmitenteFone() As String Implements iMDFeNFe.EmitenteFone
                Get
                    EmitenteFone = mvarEmitenteFone
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteFone = Value
                End Set
            End Property

            Private Shared mvarEmitenteEmail As String   'local copy
            Public Property EmitenteEmail() As String Implements iMDFeNFe.EmitenteEmail
                Get
                    EmitenteEmail = mvarEmitenteEmail
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteEmail = Value
                End Set
            End Property

            ''' <summary>
            ''' CarregaCampos sets a fixed string of eight zeros, which GerarXML writes as
            ''' infANTT/RNTRC.
            ''' </summary>
            Private Shared mvarEmitenteRNTRC As String   'local copy
            Public Property EmitenteRNTRC() As String Implements iMDFeNFe.EmitenteRNTRC
                Get
                    EmitenteRNTRC = mvarEmitenteRNTRC
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteRNTRC = Value
                End Set
            End Property

            Private Shared mvarEmitenteCIOT As String    'local copy
            Public Property EmitenteCIOT() As String Implements iMDFeNFe.EmitenteCIOT
                Get
                    EmitenteCIOT = mvarEmitenteCIOT
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteCIOT = Value
                End Set
            End Property

            Private Shared mvarEmitenteCertificado As String 'local copy
            Public Property EmitenteCertificado() As String Implements iMDFeNFe.EmitenteCertificado
                Get
                    EmitenteCertificado = mvarEmitenteCertificado
                End Get
                Set(ByVal Value As String)
                    mvarEmitenteCertificado = Value
                End Set
            End Property

            ''' <summary>
            ''' NF-e access keys linked to the manifest, filled from index 0 by CarregaCampos.
            ''' GerarXML writes only values longer than 40 characters and scans indexes 0 to 1000 of
            ''' the 2001 slots. Limpar stores 0 in each slot, which becomes the one-character string
            ''' "0" and so fails that length test.
            ''' </summary>
            Private Shared mvarCtes(0 To 2000) As String 'local copy
            Public Property Ctes(ByVal index As Integer) As String Implements iMDFeNFe.Ctes
                Get
                    Ctes = mvarCtes(index)
                End Get
                Set(ByVal Value As String)
                    mvarCtes(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' The vehicle arrays use slots 1 to 3: slot 1 is written as veicTracao and slots 2 and
            ''' 3 as veicReboque. Limpar clears slot 0 as well, but CarregaCampos never loads it.
            ''' </summary>
            Private Shared mvarRodoVeiculoCodigo(0 To 3) As Integer  'local copy
            Public Property RodoVeiculoCodigo(ByVal index As Integer) As Integer Implements iMDFeNFe.RodoVeiculoCodigo
                Get
                    RodoVeiculoCodigo = mvarRodoVeiculoCodigo(index)
                End Get
                Set(ByVal Value As Integer)
                    mvarRodoVeiculoCodigo(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Besides being written as placa, an empty plate in slot 2 is what makes GerarXML
            ''' close rodo straight after the tractor.
            ''' </summary>
            Private Shared mvarRodoVeiculoPlaca(0 To 3) As String    'local copy
            Public Property RodoVeiculoPlaca(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoPlaca
                Get
                    RodoVeiculoPlaca = mvarRodoVeiculoPlaca(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoPlaca(index) = Value
                End Set
            End Property

            Private Shared mvarRodoVeiculoRenavam(0 To 3) As String  'local copy
            Public Property RodoVeiculoRenavam(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoRenavam
                Get
                    RodoVeiculoRenavam = mvarRodoVeiculoRenavam(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoRenavam(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' For the tractor, GerarXML passes tara and both capacities through CInt, which rounds
            ''' to the nearest integer (2.5 gives 2, 3.5 gives 4). The trailers' Double values are
            ''' turned into text in the current culture, so they can carry decimals.
            ''' </summary>
            Private Shared mvarRodoVeiculoTara(0 To 3) As Double 'local copy
            Public Property RodoVeiculoTara(ByVal index As Integer) As Double Implements iMDFeNFe.RodoVeiculoTara
                Get
                    RodoVeiculoTara = mvarRodoVeiculoTara(index)
                End Get
                Set(ByVal Value As Double)
                    mvarRodoVeiculoTara(index) = Value
                End Set
            End Property

            Private Shared mvarRodoVeiculoCapacidadeKG(0 To 3) As Double 'local copy
            Public Property RodoVeiculoCapacidadeKG(ByVal index As Integer) As Double Implements iMDFeNFe.RodoVeiculoCapacidadeKG
                Get
                    RodoVeiculoCapacidadeKG = mvarRodoVeiculoCapacidadeKG(index)
                End Get
                Set(ByVal Value As Double)
                    mvarRodoVeiculoCapacidadeKG(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Loaded from veiPesoM3 and written as capM3, with the same rounding split as the
            ''' tare: CInt for slot 1, Double text for slots 2 and 3.
            ''' </summary>
            Private Shared mvarRodoVeiculoCapacidadeM3(0 To 3) As Double 'local copy
            Public Property RodoVeiculoCapacidadeM3(ByVal index As Integer) As Double Implements iMDFeNFe.RodoVeiculoCapacidadeM3
                Get
                    RodoVeiculoCapacidadeM3 = mvarRodoVeiculoCapacidadeM3(index)
                End Get
                Set(ByVal Value As Double)
                    mvarRodoVeiculoCapacidadeM3(index) = Value
                End Set
            End Property

            Private Shared mvarRodoVeiculoTipoProprietario(0 To 3) As String 'local copy
            Public Property RodoVeiculoTipoProprietario(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoTipoProprietario
                Get
                    RodoVeiculoTipoProprietario = mvarRodoVeiculoTipoProprietario(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoTipoProprietario(index) = Value
                End Set
            End Property

            Private Shared mvarRodoVeiculoTipoVeiculo(0 To 3) As Integer 'local copy
            Public Property RodoVeiculoTipoVeiculo(ByVal index As Integer) As Integer Implements iMDFeNFe.RodoVeiculoTipoVeiculo
                Get
                    RodoVeiculoTipoVeiculo = mvarRodoVeiculoTipoVeiculo(index)
                End Get
                Set(ByVal Value As Integer)
                    mvarRodoVeiculoTipoVeiculo(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Only slot 1 is read, to build tpRod inside veicTracao. Trailers get no tpRod.
            ''' </summary>
            Private Shared mvarRodoVeiculoTipoRodado(0 To 3) As Integer  'local copy
            Public Property RodoVeiculoTipoRodado(ByVal index As Integer) As Integer Implements iMDFeNFe.RodoVeiculoTipoRodado
                Get
                    RodoVeiculoTipoRodado = mvarRodoVeiculoTipoRodado(index)
                End Get
                Set(ByVal Value As Integer)
                    mvarRodoVeiculoTipoRodado(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Written as tpCar with Format "00", so 2 becomes "02" for each vehicle written.
            ''' </summary>
            Private Shared mvarRodoVeiculoTipoCarroceria(0 To 3) As Integer  'local copy
            Public Property RodoVeiculoTipoCarroceria(ByVal index As Integer) As Integer Implements iMDFeNFe.RodoVeiculoTipoCarroceria
                Get
                    RodoVeiculoTipoCarroceria = mvarRodoVeiculoTipoCarroceria(index)
                End Get
                Set(ByVal Value As Integer)
                    mvarRodoVeiculoTipoCarroceria(index) = Value
                End Set
            End Property

            Private Shared mvarRodoVeiculoUF(0 To 3) As String  'local copy
            Public Property RodoVeiculoUF(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoUF
                Get
                    RodoVeiculoUF = mvarRodoVeiculoUF(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoUF(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' A non-empty value is what makes GerarXML write a prop block. CarregaCampos fills it
            ''' only when the vehicle's veiTipo is 0, so vehicles of any other type get no prop.
            ''' Limpar clears it on each load, which matters because the other owner fields are not
            ''' cleared.
            ''' </summary>
            Private Shared mvarRodoVeiculoProprietarioRNTRC(0 To 3) As String   'local copy
            Public Property RodoVeiculoProprietarioRNTRC(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoProprietarioRNTRC
                Get
                    RodoVeiculoProprietarioRNTRC = mvarRodoVeiculoProprietarioRNTRC(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoProprietarioRNTRC(index) = Value
                End Set
            End Property

            Private Shared mvarRodoVeiculoProprietarioNome(0 To 3) As String    'local copy
            Public Property RodoVeiculoProprietarioNome(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoProprietarioNome
                Get
                    RodoVeiculoProprietarioNome = mvarRodoVeiculoProprietarioNome(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoProprietarioNome(index) = Value
                End Set
            End Property

            Private Shared mvarRodoVeiculoProprietarioIE(0 To 3) As String  'local copy
            Public Property RodoVeiculoProprietarioIE(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoProprietarioIE
                Get
                    RodoVeiculoProprietarioIE = mvarRodoVeiculoProprietarioIE(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoProprietarioIE(index) = Value
                End Set
            End Property

            Private Shared mvarRodoVeiculoProprietarioUF(0 To 3) As String  'local copy
            Public Property RodoVeiculoProprietarioUF(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoProprietarioUF
                Get
                    RodoVeiculoProprietarioUF = mvarRodoVeiculoProprietarioUF(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoProprietarioUF(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Set to 2 when owner data is loaded. The Integer becomes the String "2" and is
            ''' written as tpProp.
            ''' </summary>
            Private Shared mvarRodoVeiculoProprietarioTipo(0 To 3) As String    'local copy
            Public Property RodoVeiculoProprietarioTipo(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoProprietarioTipo
                Get
                    RodoVeiculoProprietarioTipo = mvarRodoVeiculoProprietarioTipo(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoProprietarioTipo(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Holds a CNPJ or a CPF. CarregaCampos puts the CNPJ here when it is longer than 11
            ''' characters and the CPF otherwise. GerarXML repeats the test to choose the element: a
            ''' 14-character value is written as CNPJ, an 11-character one as CPF.
            ''' </summary>
            Private Shared mvarRodoVeiculoProprietarioCNPJ(0 To 3) As String 'local copy
            Public Property RodoVeiculoProprietarioCNPJ(ByVal index As Integer) As String Implements iMDFeNFe.RodoVeiculoProprietarioCNPJ
                Get
                    RodoVeiculoProprietarioCNPJ = mvarRodoVeiculoProprietarioCNPJ(index)
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoProprietarioCNPJ(index) = Value
                End Set
            End Property


            Private Shared mvarRodoVeiculoNroLacre As String 'local copy
            Public Property RodoVeiculoNroLacre() As String Implements iMDFeNFe.RodoVeiculoNroLacre
                Get
                    RodoVeiculoNroLacre = mvarRodoVeiculoNroLacre
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoNroLacre = Value
                End Set
            End Property

            ''' <summary>
            ''' Driver name from the Isnull-wrapped motNome, written as condutor/xNome inside
            ''' veicTracao.
            ''' </summary>
            Private Shared mvarRodoVeiculoMotorista As String    'local copy
            Public Property RodoVeiculoMotorista() As String Implements iMDFeNFe.RodoVeiculoMotorista
                Get
                    RodoVeiculoMotorista = mvarRodoVeiculoMotorista
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoMotorista = Value
                End Set
            End Property

            ''' <summary>
            ''' Driver CPF written as condutor/CPF. It is empty when the manifest has no driver.
            ''' </summary>
            Private Shared mvarRodoVeiculoMotoristaCPF As String 'local copy
            Public Property RodoVeiculoMotoristaCPF() As String Implements iMDFeNFe.RodoVeiculoMotoristaCPF
                Get
                    RodoVeiculoMotoristaCPF = mvarRodoVeiculoMotoristaCPF
                End Get
                Set(ByVal Value As String)
                    mvarRodoVeiculoMotoristaCPF = Value
                End Set
            End Property


            ''' <summary>
            ''' Sum of Total_VNF over the manifest's notes. It is written as vCarga through
            ''' FormataNumero with two decimals, so 1234.5 becomes "1234.50".
            ''' </summary>
            Private Shared mvarValorCarga As Double 'local copy
            Public Property ValorCarga() As Double Implements iMDFeNFe.ValorCarga
                Get
                    ValorCarga = mvarValorCarga
                End Get
                Set(ByVal Value As Double)
                    mvarValorCarga = Value
                End Set
            End Property

            ''' <summary>
            ''' Sum of total_Peso, written as qCarga with four decimals: 850.25 becomes "850.2500".
            ''' </summary>
            Private Shared mvarPesoTotal As Double 'local copy
            Public Property PesoTotal() As Double Implements iMDFeNFe.PesoTotal
                Get
                    PesoTotal = mvarPesoTotal
                End Get
                Set(ByVal Value As Double)
                    mvarPesoTotal = Value
                End Set
            End Property

            ''' <summary>
            ''' Holds the last cStat read from any service reply. EnviaLote tests it for "103",
            ''' ConsultarLote and ConsultaSituacao test for "100", and the two event methods test
            ''' for "135".
            ''' </summary>
            Private Shared mvarSefazStatus As String    'local copy
            Public Property SefazStatus() As String Implements iMDFeNFe.SefazStatus
                Get
                    SefazStatus = mvarSefazStatus
                End Get
                Set(ByVal Value As String)
                    mvarSefazStatus = Value
                End Set
            End Property

            ''' <summary>
            ''' Last xMotivo text. Encerramento copies it into Retorno on rejection, and
            ''' CancelarMDFe appends it to its Retorno text. ConsultaSituacao overwrites it with a
            ''' "Situação Atual: " summary.
            ''' </summary>
            Private Shared mvarSefazMotivo As String    'local copy
            Public Property SefazMotivo() As String Implements iMDFeNFe.SefazMotivo
                Get
                    SefazMotivo = mvarSefazMotivo
                End Get
                Set(ByVal Value As String)
                    mvarSefazMotivo = Value
                End Set
            End Property

            ''' <summary>
            ''' Receives dhRegEvento from the event methods and dhRecbto from the two query methods.
            ''' </summary>
            Private Shared mvarSefazDataHoraRecibo As String    'local copy
            Public Property SefazDataHoraRecibo() As String Implements iMDFeNFe.SefazDataHoraRecibo
                Get
                    SefazDataHoraRecibo = mvarSefazDataHoraRecibo
                End Get
                Set(ByVal Value As String)
                    mvarSefazDataHoraRecibo = Value
                End Set
            End Property

            ''' <summary>
            ''' Set by EnviaLote and also written to the NRecibo column. ConsultarLote reads that
            ''' column, not this field, so the receipt outlives the process.
            ''' </summary>
            Private Shared mvarSefazNumeroRecibo As String   'local copy
            Public Property SefazNumeroRecibo() As String Implements iMDFeNFe.SefazNumeroRecibo
                Get
                    SefazNumeroRecibo = mvarSefazNumeroRecibo
                End Get
                Set(ByVal Value As String)
                    mvarSefazNumeroRecibo = Value
                End Set
            End Property

            ''' <summary>
            ''' Event protocol from Encerramento or CancelarMDFe, or authorization protocol from the
            ''' query methods, which also store it in NProtocolo.
            ''' </summary>
            Private Shared mvarSefazNumeroProtocolo As String    'local copy
            Public Property SefazNumeroProtocolo() As String Implements iMDFeNFe.SefazNumeroProtocolo
                Get
                    SefazNumeroProtocolo = mvarSefazNumeroProtocolo
                End Get
                Set(ByVal Value As String)
                    mvarSefazNumeroProtocolo = Value
                End Set
            End Property


            ''' <summary>
            ''' Resets the shared state before a load, but not all of it. The key and check digit,
            ''' the totals and the Sefaz fields keep their last values until overwritten. So do the
            ''' vehicle type fields and the owner fields other than RNTRC.
            ''' </summary>
            Public Sub Limpar() Implements iMDFeNFe.Limpar
                ' This 1 is overwritten by the MDFeAmbiente = 0 a few lines down, so after Limpar
                ' the environment is 0 until CarregaCampos finds a manifest.
                mvarMDFeAmbiente = 1
                Retorno = ""
                MDFeNumero = 0
                ' The series starts at 1 here, but CarregaCampos sets 0 whenever the row is found,
                ' so 1 survives only into a key for a manifest that was not found.
                MDFeSerie = 1
                MDFeModelo = ""
                MDFeTipoEmitente = ""
                MDFeAmbiente = 0
                MDFeModal = ""
                ' GeraChave reads this date when CarregaCampos finds no row, so such a key carries
                ' the current year and month.
                MDFeDataEmissao = Now()
                MDFeTipoEmissao = ""
                MDFeProcEmissao = ""
                MDFeVersaoProcesso = ""
                MDFeUFInicial() = ""
                MDFeUFFim() = ""
                MDFeCodigoMunicipioCarregamento() = ""
                MDFeMunicipioCarregamento() = ""
                MDFeCodigoMunicipioDestino() = ""
                MDFeMunicipioDestino() = ""
                MDFeUFCodigoEncerramento() = ""

                ' Clears the same ten slots that GerarXML scans; slot 10 of the array is left as
                ' it was.
                For c As Integer = 0 To 9
                    MDFeUFPercurso(c) = ""
                Next


                ' Dados do Emitente
                EmitenteCNPJ = ""
                EmitenteNome = ""
                EmitenteFantasia = ""
                EmitenteIE = ""
                EmitenteEndereco = ""
                EmitenteNumero = ""
                EmitenteComplemento = ""
                EmitenteBairro = ""
                EmitenteCEP = ""
                EmitenteCidade = ""
                EmitenteCidadeIBGE = ""
                EmitenteUF = ""
                EmitenteUFIBGE = ""
                EmitentePais = ""
                EmitentePaisIBGE = ""
                EmitenteFone = ""
                EmitenteEmail = ""
                EmitenteRNTRC = ""
                EmitenteCIOT = ""

                'Dados dos Documentos
                For c As Integer = 0 To 2000
                    ' Assigning the Integer 0 to a String slot stores "0", which is shorter than
                    ' the 41 characters GerarXML requires for a key.
                    Ctes(c) = 0
                Next


                ' dados rodo
                For c As Integer = 0 To 3
                    ' Only the code, plate, RENAVAM, weights and owner RNTRC are reset per vehicle
                    ' slot. The owner RNTRC gates the prop block, so clearing it hides stale owner
                    ' data left by an earlier load.
                    RodoVeiculoCodigo(c) = 0
                    RodoVeiculoPlaca(c) = ""
                    RodoVeiculoRenavam(c) = ""
                    RodoVeiculoTara(c) = 0
                    RodoVeiculoCapacidadeKG(c) = 0
                    RodoVeiculoCapacidadeM3(c) = 0
                    ' An empty RNTRC here means a vehicle of the next manifest that is not owner
                    ' type 0 writes no prop, even if its owner name, CNPJ and UF still hold an
                    ' earlier manifest's values.
                    RodoVeiculoProprietarioRNTRC(c) = ""
                Next

                RodoVeiculoNroLacre = ""
                RodoVeiculoMotorista = ""
                RodoVeiculoMotoristaCPF = ""




            End Sub

            ''' <summary>
            ''' Loads one manifest into the shared fields: its branch as emitter, up to three
            ''' vehicles, the driver, the linked NF-e keys, the cargo totals and the route states.
            ''' It runs four queries on one DataSet and clears it between them. When the manifest is
            ''' not found, Retorno is set but the later queries still run.
            ''' </summary>
            Public Sub CarregaCampos(ByVal CodigoManifesto As Integer) Implements iMDFeNFe.CarregaCampos
                ' One DataSet is reused for four queries. Each result is read through Tables(0)
                ' and Rows(0 ...), so the DataSet is cleared after each use to make the next Fill
                ' start again at row 0.
                Dim strSQL As String

                Dim ds As New DataSet
                Dim dbc As New Banco.DB
                Dim da As SqlClient.SqlDataAdapter

                ' Resetting first means values a found manifest does not set, such as the route
                ' slots or a missing destination, come out empty instead of carried over.
                Limpar()

                ' One row joins the manifest, its branch with city and state, the origin and
                ' destination cities, up to three vehicles with their cities, and the driver.
                ' Columns are aliased so the code below can read them by name.
                strSQL = "SELECT cManifestoNFe.*, cFilial.*, "
                strSQL = strSQL & "CidadeFilial.cidDescricao As  EmitenteCidade, "
                strSQL = strSQL & "CidadeFilial.cidCodIBGE As EmitenteCidadeIBGE, "
                strSQL = strSQL & "UFFilial.estCodigo As EmitenteUF, "
                strSQL = strSQL & "UFFilial.estCodigoIBGE As EmitenteUFIBGE, "

                'Codigos de IBGE da Cidade de Carregamento
                strSQL = strSQL & "cidOrigem.cidDescricao As CidadeCarregamento, "
                strSQL = strSQL & "cidOrigem.EstCodigo As  UFIni, "
                ' Isnull turns a missing IBGE code into 0, and the vehicle codes below are wrapped
                ' the same way. That is why the later tests can compare these columns with 0
                ' instead of checking for DBNull.
                strSQL = strSQL & "Isnull(cidOrigem.cidCodIBGE,0) As CidadeCarregamentoIBGE, "

                'Codigos de IBGE da Cidade de Destino
                strSQL = strSQL & "cidDestino.cidDescricao As  CidadeDestino, "
                strSQL = strSQL & "cidDestino.EstCodigo As  UFFin, "
                strSQL = strSQL & "Isnull(cidDestino.cidCodIBGE,0) As CidadeDestinoIBGE, "
                ' The destination state's IBGE code becomes 0 when the destination city or its
                ' state is missing. CarregaCampos copies it only under the UFFin null check.
                strSQL = strSQL & "Isnull(estadofim.estCodigoIBGE,0) As EstIBGEFIM, "

                'Veículo 1
                strSQL = strSQL & "Isnull(v1.veiCodigo,0) As v1Codigo,"
                strSQL = strSQL & "v1.veiPlaca  As v1Placa,"
                strSQL = strSQL & "v1.veiTara   As v1Tara,"
                strSQL = strSQL & "v1.veiPeso   As v1Peso,"
                strSQL = strSQL & "v1.veiPesoM3 As v1PesoM3,"
                strSQL = strSQL & "v1.veiTipo   As v1Tipo, "
                strSQL = strSQL & "v1.veiRNTRC  As v1RNTRC,"
                strSQL = strSQL & "v1.vRenavan  As v1RENAVAM,"
                strSQL = strSQL & "v1.tpvCodigo  As v1TipoVeiculo,"
                strSQL = strSQL & "v1.tprCodigo  As v1TipoRodado,"
                strSQL = strSQL & "v1.tpcCodigo  As v1TipoCarroceria,"
                strSQL = strSQL & "Cidadev1.estCodigo As v1UF,"
                strSQL = strSQL & "v1.veiProprietario As v1ProprietarioNome,"
                strSQL = strSQL & "v1.veiCNPJ As v1ProprietarioCNPJ,"
                strSQL = strSQL & "v1.veiCPF As v1ProprietarioCPF,"
                strSQL = strSQL & "v1.veiIE As v1ProprietarioIE,"
                strSQL = strSQL & "CidProp1.estCodigo As v1ProprietarioUF,"

                'Veículo 2
                strSQL = strSQL & "Isnull(v2.veiCodigo,0) As v2Codigo,"
                strSQL = strSQL & "v2.veiPlaca  As v2Placa,"
                strSQL = strSQL & "v2.veiTara   As v2Tara,"
                strSQL = strSQL & "v2.veiPeso   As v2Peso,"
                strSQL = strSQL & "v2.veiPesoM3 As v2PesoM3,"
                strSQL = strSQL & "v2.veiTipo    As v2Tipo, "
                strSQL = strSQL & "v2.veiRNTRC  As v2RNTRC,"
                strSQL = strSQL & "v2.vRenavan  As v2RENAVAM,"
                strSQL = strSQL & "v2.tpvCodigo  As v2TipoVeiculo,"
                strSQL = strSQL & "v2.tprCodigo  As v2TipoRodado,"
                strSQL = strSQL & "v2.tpcCodigo  As v2TipoCarroceria,"
                strSQL = strSQL & "Cidadev2.estCodigo As v2UF,"
                strSQL = strSQL & "v2.veiProprietario As v2ProprietarioNome,"
                strSQL = strSQL & "v2.veiCNPJ As v2ProprietarioCNPJ,"
                strSQL = strSQL & "v2.veiCPF As v2ProprietarioCPF,"
                strSQL = strSQL & "v2.veiIE As v2ProprietarioIE,"
                strSQL = strSQL & "CidProp2.estCodigo As v2ProprietarioUF,"

                'Veículo3
                strSQL = strSQL & "Isnull(v3.veiCodigo,0) As v3Codigo,"
                strSQL = strSQL & "v3.veiPlaca  As v3Placa,"
                strSQL = strSQL & "v3.veiTara   As v3Tara,"
                strSQL = strSQL & "v3.veiPeso   As v3Peso,"
                strSQL = strSQL & "v3.veiPesoM3 As v3PesoM3,"
                strSQL = strSQL & "v3.veiTipo   As v3Tipo, "
                strSQL = strSQL & "v3.veiRNTRC  As v3RNTRC, "
                strSQL = strSQL & "v3.vRenavan  As v3RENAVAM,"
                strSQL = strSQL & "v3.tpvCodigo  As v3TipoVeiculo,"
                strSQL = strSQL & "v3.tprCodigo  As v3TipoRodado,"
                strSQL = strSQL & "v3.tpcCodigo  As v3TipoCarroceria,"
                strSQL = strSQL & "Cidadev3.estCodigo As v3UF,"
                strSQL = strSQL & "v3.veiProprietario As v3ProprietarioNome,"
                strSQL = strSQL & "v3.veiCNPJ As v3ProprietarioCNPJ,"
                strSQL = strSQL & "v3.veiCPF As v3ProprietarioCPF,"
                strSQL = strSQL & "v3.veiIE As v3ProprietarioIE,"
                strSQL = strSQL & "CidProp3.estCodigo As v3ProprietarioUF,"

                'Motorista
                strSQL = strSQL & "Isnull(m.motNome,'') As motNome,  "
                ' Both driver columns come back as empty strings when there is no driver, because
                ' the join to cMotorista is a left join.
                strSQL = strSQL & "Isnull(m.motCPF,'') As motCPF "

                'SQL Padrão
                strSQL = strSQL & " FROM cManifestoNFe "
                ' The branch, its city and its state are inner joins, so a manifest whose branch
                ' lacks any of them returns no row and CarregaCampos reports it as not found.
                strSQL = strSQL & " INNER JOIN cFilial ON cManifestoNFe.filCodigo = cFilial.filCodigo  "
                strSQL = strSQL & " INNER JOIN cCidade CidadeFilial ON CidadeFilial.cidCodigo = cFilial.cidCodigo "
                strSQL = strSQL & " INNER JOIN cEstado UFFilial ON CidadeFilial.estCodigo = UFFilial.estCodigo "
                ' The origin, destination, vehicle and driver joins are left joins, so missing
                ' data there leaves nulls or the Isnull defaults rather than dropping the row.
                strSQL = strSQL & " LEFT JOIN cCidade cidOrigem ON cManifestoNFe.manCidadeOrigem     = cidOrigem.cidCodigo "
                strSQL = strSQL & " LEFT JOIN cCidade cidDestino   ON cManifestoNfe.manCidadeDestino    =   cidDestino.cidCodigo "
                strSQL = strSQL & " LEFT JOIN cEstado estadofim ON cidDestino.estCodigo = estadofim.estCodigo "

                'Veículo 1
                strSQL = strSQL & " left join cVeiculo v1 ON cManifestoNFe.veiCodigo = v1.veiCodigo"
                strSQL = strSQL & " left join cCidade Cidadev1 ON v1.cidCodigo = Cidadev1.cidCodigo"
                strSQL = strSQL & " left join cCidade CidProp1 ON v1.cidCodigoprop = CidProp1.cidCodigo"

                'Veículo 2
                strSQL = strSQL & " left join cVeiculo v2 ON cManifestoNfe.veiCodigoCarreta = v2.veiCodigo"
                strSQL = strSQL & " left join cCidade Cidadev2 ON v2.cidCodigo = Cidadev2.cidCodigo"
                strSQL = strSQL & " left join cCidade CidProp2 ON v2.cidCodigoprop = CidProp2.cidCodigo"

                'Veículo 3
                strSQL = strSQL & " left join cVeiculo v3 ON cManifestoNfe.veiCodigoCarreta2 = v3.veiCodigo"
                strSQL = strSQL & " left join cCidade Cidadev3 ON v3.cidCodigo = Cidadev3.cidCodigo"
                strSQL = strSQL & " left join cCidade CidProp3 ON v3.cidCodigoprop = CidProp3.cidCodigo"


                'Motorista
                strSQL = strSQL & " left join cMotorista M ON cManifestoNfe.motCodigo = m.motCodigo"

                ' The manifest code is an Integer, so it is appended as plain digits.
                strSQL = strSQL & " WHERE manCodigo = " & CodigoManifesto
                da = dbc.ExecutaSelect(strSQL)
                ' Fill adds the result as Tables(0). The first query's branch and manifest columns
                ' all come from this single table.
                da.Fill(ds)

                ' Zero rows skips every assignment below and only sets Retorno. The NF-e, totals
                ' and route queries still run afterwards.
                If ds.Tables(0).Rows.Count > 0 Then

                    ' Isso Aqui Pode Ficar Fixo
                    MDFeNumero = ds.Tables(0).Rows(0)("manNumeroMDFE")
                    MDFeCodigo = CodigoManifesto
                    MDFeDataEmissao = ds.Tables(0).Rows(0)("manEmissao")
                    ' These lines give fixed values to series, environment, model, modal, emission
                    ' type, process and version for every manifest found; none of them comes from
                    ' the row.
                    mvarMDFeAmbiente = 1
                    ' A series of 0 becomes "000" in the key and "0" in ide/serie.
                    MDFeSerie = 0

                    MDFeTipoEmitente = "2"
                    MDFeAmbiente = 1
                    MDFeModelo = "58"
                    MDFeModal = "1"
                    MDFeTipoEmissao = "1"
                    MDFeProcEmissao = "0"
                    MDFeVersaoProcesso = "3.00"

                    'Cidades de Carregamento E  Destino
                    If Not IsDBNull(ds.Tables(0).Rows(0)("UFIni")) Then
                        ' UFIni is null only when the origin city is missing, which the left join
                        ' allows.
                        MDFeUFInicial = ds.Tables(0).Rows(0)("UFIni")
                    End If

                    ' The state IBGE code is taken only when the destination state is present.
                    ' Otherwise MDFeUFCodigoEncerramento stays empty, as Limpar set it.
                    If Not IsDBNull(ds.Tables(0).Rows(0)("UFFin")) Then
                        MDFeUFFim = ds.Tables(0).Rows(0)("UFFin")
                        MDFeUFCodigoEncerramento = ds.Tables(0).Rows(0)("EstIBGEFIM")
                    End If


                    ' The Isnull default of 0 makes this false both for a missing origin city and
                    ' for a city without an IBGE code. In either case the code and name stay
                    ' empty.
                    If ds.Tables(0).Rows(0)("CidadeCarregamentoIBGE") > 0 Then
                        MDFeCodigoMunicipioCarregamento = ds.Tables(0).Rows(0)("CidadeCarregamentoIBGE")
                        MDFeMunicipioCarregamento = ds.Tables(0).Rows(0)("CidadeCarregamento")
                    End If

                    ' When this test fails the destination fields stay empty, as Limpar set them.
                    If ds.Tables(0).Rows(0)("CidadeDestinoIBGE") > 0 Then
                        MDFeCodigoMunicipioDestino = ds.Tables(0).Rows(0)("CidadeDestinoIBGE")
                        MDFeMunicipioDestino = ds.Tables(0).Rows(0)("CidadeDestino")
                    End If

                    ' These branch columns are assigned to String properties without a DBNull
                    ' check, so a null one raises an InvalidCastException and stops the load with
                    ' nothing reported through Retorno.
                    EmitenteCNPJ = ds.Tables(0).Rows(0)("filCNPJ")
                    EmitenteNome = ds.Tables(0).Rows(0)("filRazaoSocial")
                    EmitenteFantasia = ds.Tables(0).Rows(0)("filNome")
                    ' removeFormatacao is applied only to the state registration; CNPJ, CEP and
                    ' phone go in as stored.
                    EmitenteIE = funcoesNfe.removeFormatacao(ds.Tables(0).Rows(0)("filIE"))
                    EmitenteEndereco = ds.Tables(0).Rows(0)("filEndereco")
                    EmitenteNumero = ds.Tables(0).Rows(0)("filNumero")
                    EmitenteComplemento = ""
                    EmitenteBairro = ds.Tables(0).Rows(0)("filBairro")
                    EmitenteCEP = ds.Tables(0).Rows(0)("filCEP")
                    EmitenteCidade = ds.Tables(0).Rows(0)("EmitenteCidade")
                    EmitenteCidadeIBGE = ds.Tables(0).Rows(0)("EmitenteCidadeIBGE")
                    EmitenteUF = ds.Tables(0).Rows(0)("EmitenteUF")
                    EmitenteUFIBGE = ds.Tables(0).Rows(0)("EmitenteUFIBGE")
                    ' Country name and code are fixed values set for every found manifest.
                    EmitentePais = "BRASIL"
                    EmitentePaisIBGE = "1058"
                    EmitenteFone = ds.Tables(0).Rows(0)("filTelefone")
                    EmitenteEmail = ds.Tables(0).Rows(0)("filEmail")
                    ' A fixed RNTRC that GerarXML writes as infANTT/RNTRC.
                    EmitenteRNTRC = "00000000"
                    EmitenteCIOT = ""

                    MDFeInfAdFisco = ""


                    ' Veículo 1
                    If ds.Tables(0).Rows(0)("v1Codigo") > 0 Then
                        ' Vehicle 1 comes from cManifestoNFe.veiCodigo and fills slot 1, the
                        ' tractor written as veicTracao.
                        mvarRodoVeiculoCodigo(1) = ds.Tables(0).Rows(0)("v1Codigo")
                        mvarRodoVeiculoPlaca(1) = ds.Tables(0).Rows(0)("v1Placa")
                        mvarRodoVeiculoRenavam(1) = ds.Tables(0).Rows(0)("v1RENAVAM")
                        mvarRodoVeiculoTara(1) = ds.Tables(0).Rows(0)("v1Tara")
                        mvarRodoVeiculoCapacidadeKG(1) = ds.Tables(0).Rows(0)("v1Peso")
                        mvarRodoVeiculoCapacidadeM3(1) = ds.Tables(0).Rows(0)("v1PesoM3")
                        mvarRodoVeiculoTipoVeiculo(1) = ds.Tables(0).Rows(0)("v1TipoVeiculo")
                        mvarRodoVeiculoTipoRodado(1) = ds.Tables(0).Rows(0)("v1TipoRodado")
                        mvarRodoVeiculoTipoCarroceria(1) = ds.Tables(0).Rows(0)("v1TipoCarroceria")
                        mvarRodoVeiculoUF(1) = ds.Tables(0).Rows(0)("v1UF")

                        ' Owner data is loaded only for veiTipo 0. For other types the owner RNTRC
                        ' stays empty, and GerarXML writes no prop element for this vehicle.
                        If ds.Tables(0).Rows(0)("v1Tipo") = 0 Then
                            mvarRodoVeiculoProprietarioRNTRC(1) = ds.Tables(0).Rows(0)("v1RNTRC")
                            mvarRodoVeiculoProprietarioNome(1) = ds.Tables(0).Rows(0)("v1ProprietarioNome")
                            ' More than 11 characters chooses the CNPJ column; otherwise the CPF
                            ' column is stored in the same slot. With a 14-digit CNPJ the first
                            ' branch runs, and with an empty CNPJ the CPF is used.
                            If Len(ds.Tables(0).Rows(0)("v1ProprietarioCNPJ")) > 11 Then
                                mvarRodoVeiculoProprietarioCNPJ(1) = ds.Tables(0).Rows(0)("v1ProprietarioCNPJ")
                            Else
                                mvarRodoVeiculoProprietarioCNPJ(1) = ds.Tables(0).Rows(0)("v1ProprietarioCPF")
                            End If
                            mvarRodoVeiculoProprietarioIE(1) = ds.Tables(0).Rows(0)("v1ProprietarioIE")
                            mvarRodoVeiculoProprietarioUF(1) = ds.Tables(0).Rows(0)("v1ProprietarioUF")
                            ' Always 2 for owner-type-0 vehicles; it reaches the XML as tpProp
                            ' "2".
                            mvarRodoVeiculoProprietarioTipo(1) = 2
                        End If
                    End If


                    ' Veículo 2
                    If ds.Tables(0).Rows(0)("v2Codigo") > 0 Then
                        ' A trailer without a stored RENAVAM gets an empty one.
                        mvarRodoVeiculoCodigo(2) = ds.Tables(0).Rows(0)("v2Codigo")
                        ' Vehicle 2 comes from veiCodigoCarreta and is written as the first
                        ' veicReboque.
                        mvarRodoVeiculoPlaca(2) = ds.Tables(0).Rows(0)("v2Placa")
                        mvarRodoVeiculoRenavam(2) = ds.Tables(0).Rows(0)("v2RENAVAM").ToString
                        mvarRodoVeiculoTara(2) = ds.Tables(0).Rows(0)("v2Tara")
                        mvarRodoVeiculoCapacidadeKG(2) = ds.Tables(0).Rows(0)("v2Peso")
                        mvarRodoVeiculoCapacidadeM3(2) = ds.Tables(0).Rows(0)("v2PesoM3")
                        mvarRodoVeiculoTipoVeiculo(2) = ds.Tables(0).Rows(0)("v2TipoVeiculo")
                        mvarRodoVeiculoTipoRodado(2) = ds.Tables(0).Rows(0)("v2TipoRodado")
                        mvarRodoVeiculoTipoCarroceria(2) = ds.Tables(0).Rows(0)("v2TipoCarroceria")
                        mvarRodoVeiculoUF(2) = ds.Tables(0).Rows(0)("v2UF")

                        ' The same owner rule as vehicle 1: owner fields load only when veiTipo is
                        ' 0.
                        If ds.Tables(0).Rows(0)("v2Tipo") = 0 Then
                            mvarRodoVeiculoProprietarioRNTRC(2) = ds.Tables(0).Rows(0)("v2RNTRC")
                            mvarRodoVeiculoProprietarioNome(2) = ds.Tables(0).Rows(0)("v2ProprietarioNome")
                            If Len(ds.Tables(0).Rows(0)("v2ProprietarioCNPJ")) > 11 Then
                                mvarRodoVeiculoProprietarioCNPJ(2) = ds.Tables(0).Rows(0)("v2ProprietarioCNPJ")
                            Else
                                mvarRodoVeiculoProprietarioCNPJ(2) = ds.Tables(0).Rows(0)("v2ProprietarioCPF")
                            End If
                            mvarRodoVeiculoProprietarioIE(2) = ds.Tables(0).Rows(0)("v2ProprietarioIE")
                            mvarRodoVeiculoProprietarioUF(2) = ds.Tables(0).Rows(0)("v2ProprietarioUF")
                            mvarRodoVeiculoProprietarioTipo(2) = 2
                        End If
                    End If

                    ' Veículo 3
                    If ds.Tables(0).Rows(0)("v3Codigo") > 0 Then
                        ' Vehicle 3 comes from veiCodigoCarreta2. Its RENAVAM also goes through
                        ' ToString, so a null becomes an empty string.
                        mvarRodoVeiculoCodigo(3) = ds.Tables(0).Rows(0)("v3Codigo")
                        mvarRodoVeiculoPlaca(3) = ds.Tables(0).Rows(0)("v3Placa")
                        mvarRodoVeiculoRenavam(3) = ds.Tables(0).Rows(0)("v3RENAVAM").ToString
                        mvarRodoVeiculoTara(3) = ds.Tables(0).Rows(0)("v3Tara")
                        mvarRodoVeiculoCapacidadeKG(3) = ds.Tables(0).Rows(0)("v3Peso")
                        mvarRodoVeiculoCapacidadeM3(3) = ds.Tables(0).Rows(0)("v3PesoM3")
                        mvarRodoVeiculoTipoVeiculo(3) = ds.Tables(0).Rows(0)("v3TipoVeiculo")
                        mvarRodoVeiculoTipoRodado(3) = ds.Tables(0).Rows(0)("v3TipoRodado")
                        mvarRodoVeiculoTipoCarroceria(3) = ds.Tables(0).Rows(0)("v3TipoCarroceria")
                        mvarRodoVeiculoUF(3) = ds.Tables(0).Rows(0)("v3UF")

                        If ds.Tables(0).Rows(0)("v3Tipo") = 0 Then
                            mvarRodoVeiculoProprietarioRNTRC(3) = ds.Tables(0).Rows(0)("v3RNTRC")
                            mvarRodoVeiculoProprietarioNome(3) = ds.Tables(0).Rows(0)("v3ProprietarioNome")
                            If Len(ds.Tables(0).Rows(0)("v3ProprietarioCNPJ")) > 11 Then
                                mvarRodoVeiculoProprietarioCNPJ(3) = ds.Tables(0).Rows(0)("v3ProprietarioCNPJ")
                            Else
                                mvarRodoVeiculoProprietarioCNPJ(3) = ds.Tables(0).Rows(0)("v3ProprietarioCPF")
                            End If
                            mvarRodoVeiculoProprietarioIE(3) = ds.Tables(0).Rows(0)("v3ProprietarioIE")
                            mvarRodoVeiculoProprietarioUF(3) = ds.Tables(0).Rows(0)("v3ProprietarioUF")
                            mvarRodoVeiculoProprietarioTipo(3) = 2
                        End If

                    End If

                    'Condutores 
                    RodoVeiculoMotorista = ds.Tables(0).Rows(0)("motNome")
                    ' The query wraps the driver name and CPF in Isnull, so a manifest without a
                    ' driver gets empty ones.
                    RodoVeiculoMotoristaCPF = ds.Tables(0).Rows(0)("motCPF")

                Else
                    ' GerarXML sets Retorno to an empty string right after it calls CarregaCampos,
                    ' so this message is lost on that path. Encerramento and CancelarMDFe
                    ' overwrite it later as well.
                    Retorno = "Não Foi Possivel Localizar Todos os Dados do Manifesto."
                End If

                ' Clearing the rows keeps the next Fill's rows starting at index 0 of Tables(0).
                ds.Clear()

                'Verifica se Ja Foram Emitidos Mesmo
                strSQL = " SELECT notChaveAcesso FROM cNFeNotaEntrada "
                ' Only keys longer than 40 characters are taken. GerarXML applies the same length
                ' test, so a shorter value in the column never reaches the XML.
                strSQL = strSQL & "WHERE notChaveAcesso is not null AND len(notChaveAcesso)>40 "
                strSQL = strSQL & "AND cNFeNotaEntrada.manCodigo = " & CodigoManifesto
                da = dbc.ExecutaSelect(strSQL)
                da.Fill(ds)

                If ds.Tables(0).Rows.Count > 0 Then
                    ' Keys fill Ctes from index 0 in the order returned; the query has no ORDER
                    ' BY, so that order is whatever the server returns. The array ends at index
                    ' 2000.
                    For c As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        Ctes(c) = ds.Tables(0).Rows(c)("notChaveAcesso")
                    Next
                End If

                ds.Clear()

                'para pegar o total de carga e quantidade de volumes
                strSQL = "SELECT "
                ' An aggregate without GROUP BY returns one row even when the manifest has no
                ' notes, and isnull turns the empty sums into 0. So the totals become 0 rather
                ' than keeping old values.
                strSQL = strSQL & " isnull(SUM(total_Peso),0) As Peso, isnull(SUM(Total_Vol),0) As Qtde, "
                strSQL = strSQL & " isnull(SUM(Total_VNF),0) As ValorNota "
                strSQL = strSQL & " FROM cNFeNotaEntrada "
                strSQL = strSQL & " INNER JOIN cManifestoNfe ON cNFeNotaEntrada.manCodigo = cManifestoNFe.manCodigo "
                strSQL = strSQL & " WHERE cManifestoNfe.manCodigo = " & CodigoManifesto

                da = dbc.ExecutaSelect(strSQL)
                da.Fill(ds)

                ' Because of the single aggregate row, this test passes for every manifest code,
                ' including one that does not exist.
                If ds.Tables(0).Rows.Count > 0 Then
                    PesoTotal = ds.Tables(0).Rows(0)("Peso")
                    ValorCarga = ds.Tables(0).Rows(0)("ValorNota")
                End If

                ds.Clear()


                'Buscar Rota do Manifesto                    
                strSQL = " SELECT UF FROM cRotaUF "
                ' Route states come from the manifest's rotCodigo. With no ORDER BY, the order of
                ' the infPercurso elements follows the server's row order.
                strSQL = strSQL & "INNER JOIN cManifestoNFe ON cManifestoNFe.rotCodigo = cRotaUF.rotCodigo "
                strSQL = strSQL & "WHERE cManifestoNFe.manCodigo = " & CodigoManifesto
                da = dbc.ExecutaSelect(strSQL)
                da.Fill(ds)

                If ds.Tables(0).Rows.Count > 0 Then
                    For c As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        ' Slots run from 0 up; a route with more than 11 states goes past the end
                        ' of the array and raises an exception.
                        MDFeUFPercurso(c) = ds.Tables(0).Rows(c)("UF")
                    Next

                End If

                ' Leaves the DataSet empty. It is local, so nothing else reads it afterwards.
                ds.Clear()

            End Sub

            ''' <summary>
            ''' Loads the manifest, derives its key, writes the XML file named after the key, and
            ''' stores the same XML with the key in cManifestoNFe. The order matters: CarregaCampos
            ''' fills the fields GeraChave needs, and GeraChave sets the check digit that ide/cDV
            ''' writes.
            ''' </summary>
            Public Sub GerarXML(ByVal Codigo As Integer) Implements iMDFeNFe.GerarXML
                ' O Caminho Do Arquivo Tem de vir do Arquivo de Configuração
                ' o Nome do Arquivo pode ser Gerado Automaticamente
                Dim CaminhoDeGravacaoMDFe As String = "C:\Program Files\VALMENO\MDFe\NFe\xmlgerados"
                ' The output folder is created on first use, so the XmlTextWriter below can create
                ' its file.
                If Not System.IO.Directory.Exists(CaminhoDeGravacaoMDFe) Then
                    System.IO.Directory.CreateDirectory(CaminhoDeGravacaoMDFe)
                End If


                ' Everything written below comes from the Shared fields this call fills; a
                ' manifest that is not found still produces a file built from Limpar's defaults.
                CarregaCampos(Codigo)

                ' The key depends on the emitter state, the emission year and month, the CNPJ, the
                ' series and the number, all set by the load just above.
                Dim chave As String = GeraChave()

                ' The writer is created outside the Try, so a failure to open the file reaches the
                ' caller instead of MsgErro. A Nothing encoding makes the writer use UTF-8.
                Dim writer As New XmlTextWriter(CaminhoDeGravacaoMDFe & "\MDFe" & chave & ".xml", Nothing)

                Dim qtdNFe As Integer


                Try

                    ' The key is stored before any element is written, so MDFeChave holds it even
                    ' if writing fails later.
                    MDFeChave = chave
                    ' Clears any not-found message left by CarregaCampos; on success Retorno
                    ' becomes the key further down.
                    Retorno = ""
                    writer.WriteStartDocument()


                    ' Opens the root in the MDF-e namespace. Every unprefixed child inherits that
                    ' namespace, which the schema check in ValidarMDFe depends on.
                    writer.WriteStartElement("MDFe", "http://www.portalfiscal.inf.br/mdfe")

                    writer.WriteStartElement("infMDFe")
                    writer.WriteAttributeString("versao", "3.00")
                    ' The Id is "MDFe" followed by the key, 48 characters for a 44-character key,
                    ' and it names the file too.
                    writer.WriteAttributeString("Id", "MDFe" & chave)

                    writer.WriteStartElement("ide")
                    ' cUF repeats the first two characters of the key, since both come from
                    ' EmitenteUFIBGE.
                    writer.WriteElementString("cUF", EmitenteUFIBGE)
                    writer.WriteElementString("tpAmb", MDFeAmbiente)
                    writer.WriteElementString("tpEmit", MDFeTipoEmitente)

                    ' tpTransp is a literal; no property feeds it.
                    writer.WriteElementString("tpTransp", "2")
                    writer.WriteElementString("mod", MDFeModelo)
                    ' The serie element gets the bare number, while the key holds it padded to
                    ' three digits.
                    writer.WriteElementString("serie", MDFeSerie)

                    writer.WriteElementString("nMDF", MDFeNumero)
                    ' cMDF is the number padded to eight digits, the same eight digits GeraChave
                    ' places before the check digit.
                    writer.WriteElementString("cMDF", Format(MDFeNumero, "00000000"))
                    writer.WriteElementString("cDV", MDFeDigitoVerificadorChave)

                    writer.WriteElementString("modal", MDFeModal)

                    ' dhEmi takes the current clock, while the key's year and month come from
                    ' manEmissao loaded by CarregaCampos. The offset is the national time's -03:00,
                    ' as in the events.
                    Dim dataEmissao As System.DateTime = Now
                    Dim horaEmissao As String = Format(dataEmissao, "yyyy-MM-dd") & "T" & Format(dataEmissao, "HH:mm:ss") & "-03:00"

                    writer.WriteElementString("dhEmi", horaEmissao)

                    writer.WriteElementString("tpEmis", MDFeTipoEmissao)
                    writer.WriteElementString("procEmi", MDFeProcEmissao)
                    writer.WriteElementString("verProc", MDFeVersaoProcesso)

                    ' After a load without origin or destination state, both elements are written
                    ' empty rather than left out.
                    writer.WriteElementString("UFIni", MDFeUFInicial)
                    writer.WriteElementString("UFFim", MDFeUFFim)

                    'Infromações de Carregamento
                    writer.WriteStartElement("infMunCarrega")
                    ' A single loading city is written, from the codes loaded for the manifest's
                    ' origin.
                    writer.WriteElementString("cMunCarrega", MDFeCodigoMunicipioCarregamento)
                    writer.WriteElementString("xMunCarrega", MDFeMunicipioCarregamento)
                    writer.WriteEndElement()

                    'informações do Percurso
                    For c As Integer = 0 To 9
                        ' Limpar leaves slots 0 to 9 as empty strings, so ToString has a value to
                        ' work on. An empty slot is skipped without ending the scan, so a gap in
                        ' the middle does not drop the states after it.
                        If MDFeUFPercurso(c).ToString <> "" Then
                            writer.WriteStartElement("infPercurso")
                            writer.WriteElementString("UFPer", MDFeUFPercurso(c).ToString)
                            writer.WriteEndElement()
                        End If
                    Next
                    ' Closes ide; infMunCarrega and the infPercurso elements sit inside it, after
                    ' UFFim.
                    writer.WriteEndElement()


                    ' emit follows ide, with the address nested in enderEmit.
                    writer.WriteStartElement("emit")
                    writer.WriteElementString("CNPJ", EmitenteCNPJ)
                    writer.WriteElementString("IE", EmitenteIE)
                    writer.WriteElementString("xNome", EmitenteNome)
                    writer.WriteElementString("xFant", EmitenteFantasia)

                    writer.WriteStartElement("enderEmit")
                    writer.WriteElementString("xLgr", EmitenteEndereco)
                    writer.WriteElementString("nro", EmitenteNumero)
                    ' CarregaCampos always sets the complement to empty, so xCpl is left out of
                    ' the manifest.
                    If EmitenteComplemento <> "" Then writer.WriteElementString("xCpl", EmitenteComplemento)
                    writer.WriteElementString("xBairro", EmitenteBairro)
                    writer.WriteElementString("cMun", EmitenteCidadeIBGE)
                    writer.WriteElementString("xMun", EmitenteCidade)
                    writer.WriteElementString("CEP", EmitenteCEP)
                    writer.WriteElementString("UF", EmitenteUF)
                    writer.WriteElementString("fone", EmitenteFone)
                    writer.WriteElementString("email", EmitenteEmail)
                    writer.WriteEndElement()
                    ' The first call closes enderEmit and this one closes emit.
                    writer.WriteEndElement()

                    writer.WriteStartElement("infModal")
                    ' The modal block carries its own version attribute, separate from infMDFe's
                    ' versao.
                    writer.WriteAttributeString("versaoModal", "3.00")

                    writer.WriteStartElement("rodo")

                    writer.WriteStartElement("infANTT")
                    ' infANTT holds the RNTRC and an infCIOT block and is closed before veicTracao
                    ' begins.
                    writer.WriteElementString("RNTRC", EmitenteRNTRC)

                    writer.WriteStartElement("infCIOT")
                    ' The CIOT value is a literal here; EmitenteCIOT is not written.
                    writer.WriteElementString("CIOT", "000000000000") 'campo ainda nao implementado
                    writer.WriteElementString("CNPJ", EmitenteCNPJ)
                    writer.WriteEndElement()

                    ' Closes infANTT; rodo stays open for the vehicles.
                    writer.WriteEndElement()

                    'veicTracao
                    writer.WriteStartElement("veicTracao")
                    ' veicTracao is written even when vehicle 1 is missing, in which case cInt is
                    ' 0 and the text fields are empty.
                    writer.WriteElementString("cInt", mvarRodoVeiculoCodigo(1))
                    writer.WriteElementString("placa", mvarRodoVeiculoPlaca(1))
                    writer.WriteElementString("RENAVAM", RodoVeiculoRenavam(1).ToString)
                    ' CInt rounds, so a tare of 1500.6 is written as 1501.
                    writer.WriteElementString("tara", CInt(mvarRodoVeiculoTara(1)))
                    writer.WriteElementString("capKG", CInt(mvarRodoVeiculoCapacidadeKG(1)))
                    writer.WriteElementString("capM3", CInt(mvarRodoVeiculoCapacidadeM3(1)))

                    ' prop appears only for owner-type-0 vehicles, whose owner RNTRC CarregaCampos
                    ' filled.
                    If mvarRodoVeiculoProprietarioRNTRC(1) <> "" Then
                        writer.WriteStartElement("prop")

                        ' A value longer than 11 characters is written as CNPJ and anything else
                        ' as CPF, following the same rule CarregaCampos used to store it.
                        If Len(RodoVeiculoProprietarioCNPJ(1)) > 11 Then
                            writer.WriteElementString("CNPJ", RodoVeiculoProprietarioCNPJ(1).ToString)
                        Else
                            writer.WriteElementString("CPF", RodoVeiculoProprietarioCNPJ(1).ToString)
                        End If
                        writer.WriteElementString("RNTRC", RodoVeiculoProprietarioRNTRC(1).ToString)
                        writer.WriteElementString("xNome", RodoVeiculoProprietarioNome(1).ToString)
                        writer.WriteElementString("IE", RodoVeiculoProprietarioIE(1).ToString)
                        writer.WriteElementString("UF", RodoVeiculoProprietarioUF(1).ToString)
                        writer.WriteElementString("tpProp", RodoVeiculoProprietarioTipo(1).ToString)

                        writer.WriteEndElement()
                    End If


                    'Motorista
                    writer.WriteStartElement("condutor")
                    ' condutor is written inside veicTracao, so a manifest always carries exactly
                    ' one driver entry, empty when no driver is linked.
                    writer.WriteElementString("xNome", mvarRodoVeiculoMotorista)
                    writer.WriteElementString("CPF", mvarRodoVeiculoMotoristaCPF)
                    writer.WriteEndElement()

                    ' A non-zero code gets a leading "0", so 3 becomes "03".
                    If RodoVeiculoTipoRodado(1).ToString = "0" Then
                        writer.WriteElementString("tpRod", Format(RodoVeiculoTipoRodado(1).ToString, "06"))
                    Else
                        writer.WriteElementString("tpRod", "0" & RodoVeiculoTipoRodado(1).ToString)
                    End If

                    ' Format "00" pads the body type, so 2 becomes "02".
                    writer.WriteElementString("tpCar", Format(RodoVeiculoTipoCarroceria(1), "00"))
                    writer.WriteElementString("UF", RodoVeiculoUF(1).ToString)


                    ' Closes veicTracao; rodo is still open.
                    writer.WriteEndElement()

                    'veicreboque1
                    If mvarRodoVeiculoPlaca(2) = "" Then
                        ' Closes rodo straight after the tractor when the second vehicle has no
                        ' plate. Otherwise rodo is closed after the first trailer when there is no
                        ' third vehicle, or after the second trailer. infModal is closed once,
                        ' after all of them.
                        writer.WriteEndElement()
                    End If

                    ' The first trailer is written only for a positive vehicle code, which
                    ' CarregaCampos leaves at 0 when the manifest has no veiCodigoCarreta.
                    If mvarRodoVeiculoCodigo(2) > 0 Then
                        writer.WriteStartElement("veicReboque")
                        writer.WriteElementString("cInt", mvarRodoVeiculoCodigo(2))
                        writer.WriteElementString("placa", mvarRodoVeiculoPlaca(2))
                        writer.WriteElementString("RENAVAM", mvarRodoVeiculoRenavam(2))
                        ' Trailer tare and capacities are written as Doubles converted to text,
                        ' without the CInt rounding used for the tractor.
                        writer.WriteElementString("tara", mvarRodoVeiculoTara(2))
                        writer.WriteElementString("capKG", mvarRodoVeiculoCapacidadeKG(2))
                        writer.WriteElementString("capM3", mvarRodoVeiculoCapacidadeM3(2))

                        If mvarRodoVeiculoProprietarioRNTRC(2) <> "" Then
                            writer.WriteStartElement("prop")

                            If Len(RodoVeiculoProprietarioCNPJ(2)) > 11 Then
                                writer.WriteElementString("CNPJ", RodoVeiculoProprietarioCNPJ(2).ToString)
                            Else
                                writer.WriteElementString("CPF", RodoVeiculoProprietarioCNPJ(2).ToString)
                            End If
                            writer.WriteElementString("RNTRC", RodoVeiculoProprietarioRNTRC(2).ToString)
                            writer.WriteElementString("xNome", RodoVeiculoProprietarioNome(2).ToString)
                            writer.WriteElementString("IE", RodoVeiculoProprietarioIE(2).ToString)
                            writer.WriteElementString("UF", RodoVeiculoProprietarioUF(2).ToString)
                            writer.WriteElementString("tpProp", RodoVeiculoProprietarioTipo(2).ToString)
                            writer.WriteEndElement()
                        End If

                        writer.WriteElementString("tpCar", Format(RodoVeiculoTipoCarroceria(2), "00"))
                        writer.WriteElementString("UF", RodoVeiculoUF(2).ToString)
                        ' Closes this veicReboque; the following test closes rodo when no third
                        ' vehicle follows.
                        writer.WriteEndElement()

                        'veicreboque2
                        If mvarRodoVeiculoCodigo(3) = 0 Then
                            ' Closes rodo when the first trailer is the last vehicle.
                            writer.WriteEndElement()
                        End If
                    End If

                    ' The second trailer gets its own veicReboque, and rodo is closed right after
                    ' it.
                    If mvarRodoVeiculoCodigo(3) > 0 Then
                        writer.WriteStartElement("veicReboque")
                        writer.WriteElementString("cInt", mvarRodoVeiculoCodigo(3))
                        writer.WriteElementString("placa", mvarRodoVeiculoPlaca(3))
                        writer.WriteElementString("RENAVAM", mvarRodoVeiculoRenavam(3))
                        writer.WriteElementString("tara", mvarRodoVeiculoTara(3))
                        writer.WriteElementString("capKG", mvarRodoVeiculoCapacidadeKG(3))
                        writer.WriteElementString("capM3", mvarRodoVeiculoCapacidadeM3(3))

                        If mvarRodoVeiculoProprietarioRNTRC(3) <> "" Then
                            writer.WriteStartElement("prop")

                            If Len(RodoVeiculoProprietarioCNPJ(3)) > 11 Then
                                writer.WriteElementString("CNPJ", RodoVeiculoProprietarioCNPJ(3).ToString)
                            Else
                                writer.WriteElementString("CPF", RodoVeiculoProprietarioCNPJ(3).ToString)
                            End If
                            writer.WriteElementString("RNTRC", RodoVeiculoProprietarioRNTRC(3).ToString)
                            writer.WriteElementString("xNome", RodoVeiculoProprietarioNome(3).ToString)
                            writer.WriteElementString("IE", RodoVeiculoProprietarioIE(3).ToString)
                            writer.WriteElementString("UF", RodoVeiculoProprietarioUF(3).ToString)
                            writer.WriteElementString("tpProp", RodoVeiculoProprietarioTipo(3).ToString)
                            writer.WriteEndElement()
                        End If

                        writer.WriteElementString("tpCar", Format(RodoVeiculoTipoCarroceria(3), "00"))
                        writer.WriteElementString("UF", RodoVeiculoUF(3).ToString)
                        writer.WriteEndElement()
                        ' Closes rodo after the second trailer.
                        writer.WriteEndElement()
                    End If

                    ' Closes infModal; infDoc follows as its sibling.
                    writer.WriteEndElement()


                    ' infDoc holds one infMunDescarga with every linked NF-e key.
                    writer.WriteStartElement("infDoc")


                    'Destino


                    writer.WriteStartElement("infMunDescarga")
                    ' The destination city code and name are written even when empty, which
                    ' happens when the destination city has no IBGE code.
                    writer.WriteElementString("cMunDescarga", mvarMDFeCodigoMunicipioDestino)
                    writer.WriteElementString("xMunDescarga", mvarMDFeMunicipioDestino)
                    ' The scan covers indexes 0 to 1000 and skips short values, including the "0"
                    ' that Limpar leaves in unused slots.
                    For c As Integer = 0 To 1000
                        If Len(Ctes(c)) > 40 Then
                            writer.WriteStartElement("infNFe")
                            writer.WriteElementString("chNFe", Ctes(c).ToString)
                            writer.WriteStartElement("infUnidTransp")
                            ' Each key carries the same fixed infUnidTransp values; none comes
                            ' from the loaded data.
                            writer.WriteElementString("tpUnidTransp", "7")
                            writer.WriteElementString("idUnidTransp", "0")
                            writer.WriteElementString("qtdRat", "0")
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                            ' qtdNFe counts only the keys actually written and becomes qNFe, so
                            ' it always equals the number of infNFe elements.
                            qtdNFe = qtdNFe + 1
                        End If
                    Next c

                    ' The first call closes infMunDescarga and the second closes infDoc.
                    writer.WriteEndElement()
                    writer.WriteEndElement()


                    writer.WriteStartElement("tot")
                    ' qNFe is the count of keys actually written in the loop, not of rows loaded.
                    writer.WriteElementString("qNFe", qtdNFe)
                    ' Two decimals with a dot separator, whatever the machine's culture.
                    writer.WriteElementString("vCarga", FormataNumero(mvarValorCarga, 2))
                    writer.WriteElementString("cUnid", "01")
                    ' Weight with four decimals; cUnid is fixed at "01".
                    writer.WriteElementString("qCarga", FormataNumero(PesoTotal, 4))
                    writer.WriteEndElement()


                    writer.WriteStartElement("infAdic")
                    ' infAdFisco is written from fixed text; MDFeInfAdFisco does not feed it.
                    writer.WriteElementString("infAdFisco", "MDF-e autorizado para o(s) Veículo(s) e Motorista acima citados com Data e hora previstas de inicio de Viagem em conformidade com a NT 2014/003.")
                    writer.WriteEndElement()


                    ' The technical-responsible block is written from literal values, not from any
                    ' loaded field.
                    writer.WriteStartElement("infRespTec")
                    writer.WriteElementString("CNPJ", "11222333000181")
                    writer.WriteElementString("xContato", "FULANO")
                    writer.WriteElementString("email", "contato@empresa.example")
                    writer.WriteElementString("fone", "11999999999")
                    writer.WriteEndElement()


                    ' Closes infMDFe, the element identified by the Id attribute.
                    writer.WriteEndElement()

                    ' infMDFeSupl is written after infMDFe and outside it, as a sibling under the
                    ' root.
                    writer.WriteStartElement("infMDFeSupl")
                    writer.WriteStartElement("qrCodMDFe")
                    Dim sChaveQrcode As String = "https://dfe-portal.svrs.rs.gov.br/mdfe/qrCode?chMDFe=" & chave & "&tpAmb=1"
                    ' The QR code text is a fixed query with the key inserted, written as CDATA so
                    ' its ampersands need no escaping.
                    writer.WriteCData(sChaveQrcode)
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    ' The writer must be closed before the file is loaded again below; until then
                    ' the content may not be flushed to disk.
                    writer.Close()

                    ' MsgErro is cleared only once the file is complete, so after a failure it
                    ' keeps the exception message.
                    MsgErro = String.Empty

                    ' Callers take the key from Retorno when generation succeeds.
                    Retorno = MDFeChave

                    'pega o outerxml do document para gravar no banco
                    Dim doc As XmlDocument = New XmlDocument()

                    ' Reloading the written file gives the exact XML, as OuterXml, to store in the
                    ' database.
                    doc.Load(CaminhoDeGravacaoMDFe & "\MDFe" & chave & ".xml")
                    Dim dbs As New Banco.DB
                    Dim strSql As String
                    'UPDATE XMLAssinado
                    strSql = "UPDATE cManifestoNFe SET xmlgerado = '" & Replace(doc.OuterXml, "'", "''") & "', chaveMDFe ='" & Replace(chave, "'", "''") & "' WHERE manCodigo = " & Codigo
                    dbs.ExecutaComando(strSql)


                Catch ex As Exception
                    ' Closing here releases the file handle; the file may be left with partial
                    ' content and Retorno may still be empty.
                    writer.Close()
                    MsgErro = ex.Message
                End Try

            End Sub


            ''' <summary>
            ''' Builds the 44-character access key from the loaded fields: state code (2), year (2),
            ''' month (2), CNPJ (14), "58" (2), series (3), number (9), "1" (1), number again (8),
            ''' then the check digit. It also stores that digit in MDFeDigitoVerificadorChave for
            ''' GerarXML's cDV.
            ''' </summary>
            Public Function GeraChave() As String Implements iMDFeNFe.GeraChave
                Dim chave As String

                ' Starts from the emitter's state IBGE code; two digits are expected here.
                chave = Me.EmitenteUFIBGE

                ' Mid on the four-digit year from position 3 keeps its last two digits: year 2024
                ' gives "24".
                chave = chave & Mid(Year(mvarMDFeDataEmissao), 3, 4)
                ' Month padded to two digits: March gives "03".
                chave = chave & Format(Month(mvarMDFeDataEmissao), "00")
                ' The CNPJ is appended as stored; any formatting characters in it would change the
                ' key's length.
                chave = chave & mvarEmitenteCNPJ
                chave = chave & "58"
                ' Series padded to three digits: 0 gives "000".
                chave = chave & Format(mvarMDFeSerie, "000")
                ' Number padded to nine digits: 123 gives "000000123".
                chave = chave & Format(mvarMDFeNumero, "000000000")
                ' A literal "1" matching the emission type CarregaCampos sets.
                chave = chave & "1"
                ' The same number padded to eight digits, matching cMDF: 123 gives "00000123".
                ' With these parts the text is 43 characters long before the digit is added.
                chave = chave & Format(mvarMDFeNumero, "00000000")
                'Calcular o Digito Verificador com funcoesNfe.modulo11
                mvarMDFeDigitoVerificadorChave = funcoesNfe.modulo11(chave)
                ' Appending the one-digit check value brings the key to 44 characters.
                chave = chave & mvarMDFeDigitoVerificadorChave.ToString

                ' GerarXML uses this value for the Id, the file name, the QR code and MDFeChave.
                Return chave

            End Function

        ''' <summary>
        ''' Formats a number with 1 to 4 decimals and a dot separator. Any other count leaves the
        ''' mask empty, so the pattern is just "0.", which gives no fixed decimal places.
        ''' </summary>
        Public Function FormataNumero(ByVal Numero As Double, ByVal QtdeCasas As Integer) As String Implements iMDFeNFe.FormataNumero
            Dim sformat As String
            Dim mascara As String = ""

            ' Only 1 to 4 decimals have masks; 2 pads 1234.5 to "1234,50" or "1234.50" depending
            ' on culture.
            If QtdeCasas = 1 Then mascara = "0"
            If QtdeCasas = 2 Then mascara = "00"
            If QtdeCasas = 3 Then mascara = "000"
            If QtdeCasas = 4 Then mascara = "0000"

            ' ToString uses the current culture, which under a comma-decimal culture gives a comma
            ' separator. The pattern has no grouping, so the only comma possible is the decimal
            ' one.
            sformat = Numero.ToString("0." & mascara)
            ' Turns "1234,50" into "1234.50", the form the XML needs.
            sformat = Replace(sformat, ",", ".")

            Return sformat


        End Function


        ''' <summary>
        ''' Signs the file with the certificate selected by NumeroCertificado and leaves the signing
        ''' call's result text in Retorno.
        ''' </summary>
        Public Sub Assinar(ByVal Arquivo As String, ByVal NumeroCertificado As String, ByVal sTag As String, ByVal iCodigoMDFe As Integer) Implements iMDFeNFe.Assinar
            Dim x509 As X509Certificate2
            ' The certificate lookup and the signing are both done by CertificadoDigital; this
            ' method only passes its arguments through.
            x509 = CertificadoDigital.SelecionarCertificado(NumeroCertificado)
            Retorno = CertificadoDigital.AssinarMDFe(Arquivo, x509, sTag, iCodigoMDFe)

        End Sub

        ''' <summary>
        ''' Validates a file against one schema for the MDF-e namespace and reports through
        ''' Retorno. On success Retorno is exactly "Arquivo Validado Com Sucesso!". Encerramento
        ''' and CancelarMDFe compare against that text, so it must not change on one side only.
        ''' </summary>
        Public Sub ValidarMDFe(ByVal arquivo As String, ByVal SchemaNf As String) Implements iMDFeNFe.ValidarMDFe
            ' Create the XmlDocument object.
            Dim doc As New XmlDocument()
            ' With no resolver, loading does not fetch external DTDs or entities referenced by the
            ' file.
            doc.XmlResolver = Nothing

            doc.Load(arquivo)


            ' The loaded document is saved to memory and read back, so validation reads the XML
            ' exactly as loaded.
            Dim stm As IO.Stream = New IO.MemoryStream()
            doc.Save(stm)

            stm.Flush()
            ' Rewinding the stream is needed; after Save its position is at the end, and the
            ' reader would otherwise see no content.
            stm.Position = 0

            Dim strErro As String = ""
            ' Run Validation
            If (Not doc Is Nothing) AndAlso (IO.File.Exists(SchemaNf)) Then

                ' The reader chain is stream, then StreamReader, then XmlTextReader, then
                ' XmlValidatingReader, so schema checks run as the text is parsed.
                Dim sr As New System.IO.StreamReader(stm)
                ' Create the XmlTextReader object and pass it
                ' to the XmlValidatingReader.
                Dim tr As New XmlTextReader(sr)
                ' With a ValidationEventHandler attached, the reader reports schema errors through
                ' the handler and keeps reading instead of throwing.
                Dim vr As New XmlValidatingReader(tr)

                ' Create a collection of schemas and add the schema to validate against.
                Dim sc As New XmlSchemaCollection()

                ' The schema is registered for the MDF-e namespace, so only elements in that
                ' namespace are checked against it.
                sc.Add("http://www.portalfiscal.inf.br/mdfe", SchemaNf)

                ' Add the schema collection to the XmlValidatingReader.
                vr.Schemas.Add(sc)

                ' Set the event handler for validation errors.
                AddHandler vr.ValidationEventHandler, AddressOf reader_ValidationEventHandler
                ' ValidaXML.Erro is shared with the handler, so it must be cleared before reading
                ' starts.
                ValidaXML.Erro = ""

                Try
                    ' Reading to the end triggers every validation event. Each event overwrites
                    ' ValidaXML.Erro, so only the last error message remains.
                    While (vr.Read())
                        ' Just read to end.
                    End While
                Catch ex As Exception
                    ' A parse failure, such as malformed XML, stops the read, and its message
                    ' replaces any earlier validation error.
                    ValidaXML.Erro = ex.Message
                End Try

                ' Closing the reader releases the memory stream chain.
                vr.Close()

                ' Any stored message, from the handler or from an exception, turns the result into
                ' a report that quotes it.
                If ValidaXML.Erro <> "" Then
                    Retorno = "Resultado da validação " & vbNewLine & vbNewLine
                    Retorno = Retorno & ValidaXML.Erro
                    Retorno = Retorno & vbNewLine & "...Fim da validação"
                Else
                    Retorno = "Arquivo Validado Com Sucesso!"
                End If

            Else
                ' doc is created above and never set to Nothing, so this branch runs when the
                ' schema file is missing.
                Retorno = "Documento XML inválido ou arquivo do Schema não foi encontrado."
            End If

        End Sub

            ''' <summary>
            ''' Stores the latest schema error in ValidaXML.Erro, replacing any earlier one, so
            ''' ValidarMDFe reports one message.
            ''' </summary>
            Private Sub reader_ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)

                ' The validation error is stored in the e argument.
                ValidaXML.Erro = e.Exception.Message
            End Sub

            ''' <summary>
            ''' Builds, signs, validates and sends the closing event (tpEvento 110112) for an
            ''' authorized manifest, then sets StatusMDFE to 5 when the event is registered. The
            ''' protocol and key come in as arguments. CarregaCampos supplies the emitter and the
            ''' closing state and city.
            ''' </summary>
            Public Sub Encerramento(ByVal nCertificado As String, ByVal iCodigo As Integer, ByVal nProtocolo As String, ByVal ChaveMDF As String) Implements iMDFeNFe.Encerramento

                ' Event files are written to their own fixed folder, which is created on first
                ' use.
                Dim CaminhoDeGravacaoMDFE As String = "C:\Program Files\VALMENO\MDFe\NFe\encerrados"
                If Not System.IO.Directory.Exists(CaminhoDeGravacaoMDFE) Then
                    System.IO.Directory.CreateDirectory(CaminhoDeGravacaoMDFE)
                End If


                ' The event reads EmitenteUFIBGE, EmitenteCNPJ, MDFeAmbiente and the destination
                ' state and city from this load, so they describe the manifest as currently
                ' stored.
                CarregaCampos(iCodigo)


                Dim arquivo As String = CaminhoDeGravacaoMDFE & "\enc" & ChaveMDF & ".xml"
                ' The Id is "ID", the event code 110112, the key and the sequence "01": 54
                ' characters for a 44-character key. The sequence must match nSeqEvento below.
                Dim IdEvento As String = "ID110112" & ChaveMDF & "01"
                ' As in GerarXML, the writer is opened outside the Try, so a file error reaches
                ' the caller.
                Dim writer As New XmlTextWriter(arquivo, Nothing)

                Dim Data_e_Hora_Evento As String
                Dim dataEmissao As System.DateTime

                Try

                    Retorno = ""
                    writer.WriteStartDocument()


                    writer.WriteStartElement("eventoMDFe", "http://www.portalfiscal.inf.br/mdfe")

                    writer.WriteAttributeString("versao", "3.00")

                    writer.WriteStartElement("infEvento")
                    writer.WriteAttributeString("Id", IdEvento)
                    ' cOrgao takes the emitter's state code, the same value sent in the service
                    ' header.
                    writer.WriteElementString("cOrgao", EmitenteUFIBGE)
                    writer.WriteElementString("tpAmb", MDFeAmbiente)
                    writer.WriteElementString("CNPJ", EmitenteCNPJ)
                    writer.WriteElementString("chMDFe", ChaveMDF)

                    ' One timestamp feeds both dhEvento and dtEnc, so the closing date is the day
                    ' the event is built.
                    dataEmissao = Now
                    Data_e_Hora_Evento = Format(dataEmissao, "yyyy-MM-dd") & "T" & Format(dataEmissao, "HH:mm:ss") & "-03:00"

                    writer.WriteElementString("dhEvento", Data_e_Hora_Evento)
                    writer.WriteElementString("tpEvento", "110112")
                    ' A fixed sequence of 01, as in the Id.
                    writer.WriteElementString("nSeqEvento", "01")

                    'detEvento
                    writer.WriteStartElement("detEvento")
                    writer.WriteAttributeString("versaoEvento", "3.00")

                    writer.WriteStartElement("evEncMDFe")
                    writer.WriteElementString("descEvento", "Encerramento")
                    writer.WriteElementString("nProt", nProtocolo)
                    ' The year is not padded; months and days are padded to two digits, giving the
                    ' form yyyy-MM-dd.
                    writer.WriteElementString("dtEnc", Year(dataEmissao) & "-" & Format(Month(dataEmissao), "00") & "-" & Format(Day(dataEmissao), "00"))
                    ' An empty value here comes from a destination city without a state, as the
                    ' note on this field explains.
                    writer.WriteElementString("cUF", MDFeUFCodigoEncerramento)
                    ' The closing city is the manifest's destination city, empty when that city
                    ' has no IBGE code.
                    writer.WriteElementString("cMun", MDFeCodigoMunicipioDestino)
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    writer.WriteEndElement()
                    ' The file has to be closed before the signing call reads it.
                    writer.Close()

                    MsgErro = String.Empty
                    ' ValidarMDFe sets Retorno on each of its paths, so this value lasts only if
                    ' an exception is thrown before validation.
                    Retorno = "MDFe Encerrado"

                    'neste momento o MDFe já esta assinando e validado
                    CertificadoDigital.AssinarMDFeEncerramento(arquivo, CertificadoDigital.SelecionarCertificado(nCertificado), "infEvento", iCodigo)

                    ' The signing call is expected to write a copy with the suffix _Assinado; the
                    ' rest of the method works on that copy.
                    arquivo = CaminhoDeGravacaoMDFE & "\enc" & ChaveMDF & "_Assinado.xml"

                    Dim objStreamReader As New IO.StreamReader(arquivo)
                    Dim lerXML As String
                    lerXML = objStreamReader.ReadToEnd()
                    objStreamReader.Close()

                    'Monta o Nó a ser enviado
                    Dim doci As New XmlDocument()
                    ' Keeping whitespace leaves the signed content unchanged when it is loaded for
                    ' sending, so the signature still matches.
                    doci.PreserveWhitespace = True
                    doci.LoadXml(lerXML)

                    Dim el As XmlNode
                    el = doci.DocumentElement
                    Dim Diretorio = "C:\Program Files\VALMENO"

                    'Torna as Validações Necessárias
                    ValidarMDFe(arquivo, Diretorio & "\MDFe\Schemas\eventoMDFe_v3.00.xsd")

                    ' The comparison is with ValidarMDFe's exact success text; any other text
                    ' means the event is not sent.
                    If Retorno = "Arquivo Validado Com Sucesso!" Then

                        ' The certificate is chosen again by number for the TLS client credentials
                        ' of the call.
                        Dim x509 As New X509Certificate2
                        x509 = CertificadoDigital.SelecionarCertificado(nCertificado)

                        Dim wsdl As New mdfeRecepcaoEvento.MDFeRecepcaoEvento

                        Dim cabec As New mdfeRecepcaoEvento.mdfeCabecMsg

                        ' The header's cUF is the emitter's state code and versaoDados is 3.00,
                        ' matching the event's version attribute.
                        cabec.cUF = EmitenteUFIBGE
                        cabec.versaoDados = "3.00"

                        wsdl.mdfeCabecMsgValue = cabec
                        ' The service call authenticates with this client certificate.
                        wsdl.ClientCertificates.Add(x509)
                        ' The signed event's root element is sent, and the reply comes back as an
                        ' XmlElement.
                        Dim result As XmlElement = wsdl.mdfeRecepcaoEvento(el)

                        ' Obtem o valor do retorno
                        For Each xmlretorno As System.Xml.XmlNode In result
                            ' Only the children of a top-level infEvento are read. Reply fields
                            ' outside it leave the Sefaz properties with their earlier values.
                            If xmlretorno.Name = "infEvento" Then
                                For Each xmlretorno2 As System.Xml.XmlNode In xmlretorno.ChildNodes
                                    ' cStat is stored whatever its code.
                                    If xmlretorno2.Name = "cStat" Then
                                        SefazStatus = xmlretorno2.InnerText
                                    End If
                                    If xmlretorno2.Name = "dhRegEvento" Then
                                        SefazDataHoraRecibo = xmlretorno2.InnerText
                                    End If
                                    If xmlretorno2.Name = "nProt" Then
                                        SefazNumeroProtocolo = xmlretorno2.InnerText
                                    End If
                                    If xmlretorno2.Name = "xMotivo" Then
                                        SefazMotivo = xmlretorno2.InnerText
                                    End If
                                Next
                            End If

                        Next


                        ' Only an event registered (135) closes the manifest; a rejection leaves
                        ' its reason.
                        If SefazStatus = "135" Then
                            Dim db As New Banco.DB

                            ' StatusMDFE 5 is the value ConsultaSituacao also writes for a closed
                            ' manifest.
                            db.ExecutaComando("UPDATE cManifestoNfe SET StatusMDFE = 5 WHERE manCodigo = " & iCodigo)
                            Retorno = "MDFe Encerrado"
                        Else
                            Retorno = SefazMotivo
                        End If
                    Else
                        ' On a failed validation, the validation report goes to MsgErro and also
                        ' stays in Retorno.
                        MsgErro = Retorno
                    End If

                Catch ex As Exception
                    ' An exception during signing, reading, validating or sending lands here;
                    ' Retorno keeps whatever it held at that moment.
                    MsgErro = ex.Message
                End Try
            End Sub


            ''' <summary>
            ''' Builds, signs, validates and sends the cancel event (tpEvento 110111) for the given
            ''' key and protocol. It follows the same steps as Encerramento, with its own folder and
            ''' StatusMDFE 4 on success.
            ''' </summary>
            Public Sub CancelarMDFe(ByVal nCertificado As String, ByVal iCodigo As Integer, ByVal nProtocolo As String, ByVal ChaveMDF As String) Implements iMDFeNFe.CancelarMDFe

                Dim CaminhoDeGravacaoMDFe As String = "C:\Program Files\VALMENO\MDFe\NFe\cancelados"
                If Not System.IO.Directory.Exists(CaminhoDeGravacaoMDFe) Then
                    System.IO.Directory.CreateDirectory(CaminhoDeGravacaoMDFe)
                End If


                ' The load supplies the emitter's state code, CNPJ and environment for the event.
                CarregaCampos(iCodigo)


                Dim arquivo As String = CaminhoDeGravacaoMDFe & "\enc" & ChaveMDF & ".xml"
                ' The same Id layout as the closing event, with 110111 as the event code.
                Dim IdEvento As String = "ID110111" & ChaveMDF & "01"
                Dim writer As New XmlTextWriter(arquivo, Nothing)

                Dim Data_e_Hora_Evento As String
                Dim dataEmissao As System.DateTime

                Try

                    Retorno = ""
                    writer.WriteStartDocument()


                    writer.WriteStartElement("eventoMDFe", "http://www.portalfiscal.inf.br/mdfe")

                    writer.WriteAttributeString("versao", "3.00")

                    writer.WriteStartElement("infEvento")
                    writer.WriteAttributeString("Id", IdEvento)
                    writer.WriteElementString("cOrgao", EmitenteUFIBGE)
                    writer.WriteElementString("tpAmb", MDFeAmbiente)
                    writer.WriteElementString("CNPJ", EmitenteCNPJ)
                    writer.WriteElementString("chMDFe", ChaveMDF)

                    dataEmissao = Now
                    Data_e_Hora_Evento = Format(dataEmissao, "yyyy-MM-dd") & "T" & Format(dataEmissao, "HH:mm:ss") & "-03:00"

                    writer.WriteElementString("dhEvento", Data_e_Hora_Evento)
                    writer.WriteElementString("tpEvento", "110111")
                    writer.WriteElementString("nSeqEvento", "01")

                    'detEvento
                    writer.WriteStartElement("detEvento")
                    writer.WriteAttributeString("versaoEvento", "3.00")

                    writer.WriteStartElement("evCancMDFe")
                    writer.WriteElementString("descEvento", "Cancelamento")
                    writer.WriteElementString("nProt", nProtocolo)
                    ' Every cancellation sends the same fixed justification text.
                    writer.WriteElementString("xJust", "Erro de Digitacao")
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    writer.WriteEndElement()
                    writer.Close()

                    MsgErro = String.Empty
                    ' As in Encerramento, ValidarMDFe replaces this text on each of its paths.
                    Retorno = "MDFe Encerrado"

                    'neste momento o MDFe já esta assinando e validado
                    CertificadoDigital.AssinarMDFeEncerramento(arquivo, CertificadoDigital.SelecionarCertificado(nCertificado), "infEvento", 849)

                    ' The signed copy with the suffix _Assinado is what gets validated and sent.
                    arquivo = CaminhoDeGravacaoMDFe & "\enc" & ChaveMDF & "_Assinado.xml"

                    Dim objStreamReader As New IO.StreamReader(arquivo)
                    Dim lerXML As String
                    lerXML = objStreamReader.ReadToEnd()
                    objStreamReader.Close()

                    'Monta o Nó a ser enviado
                    Dim doci As New XmlDocument()
                    doci.PreserveWhitespace = True
                    doci.LoadXml(lerXML)

                    Dim el As XmlNode
                    el = doci.DocumentElement
                    Dim Diretorio = "C:\Program Files\Valmeno"

                    'Torna as Validações Necessárias
                    ValidarMDFe(arquivo, Diretorio & "\MDFe\Schemas\eventoMDFe_v3.00.xsd")

                    ' The event is sent only when validation reports exact success.
                    If Retorno = "Arquivo Validado Com Sucesso!" Then
                        Dim x509 As New X509Certificate2
                        x509 = CertificadoDigital.SelecionarCertificado(nCertificado)

                        Dim wsdl As New mdfeRecepcaoEvento.MDFeRecepcaoEvento

                        Dim cabec As New mdfeRecepcaoEvento.mdfeCabecMsg

                        cabec.cUF = EmitenteUFIBGE
                        cabec.versaoDados = "3.00"

                        wsdl.mdfeCabecMsgValue = cabec
                        wsdl.ClientCertificates.Add(x509)
                        Dim result As XmlElement = wsdl.mdfeRecepcaoEvento(el)

                        ' Obtem o valor do retorno
                        For Each xmlretorno As System.Xml.XmlNode In result
                            If xmlretorno.Name = "infEvento" Then
                                For Each xmlretorno2 As System.Xml.XmlNode In xmlretorno.ChildNodes
                                    ' As in Encerramento, cStat is stored whatever its code.
                                    ' SefazMotivo carries the service's text into Retorno.
                                    If xmlretorno2.Name = "cStat" Then
                                        SefazStatus = xmlretorno2.InnerText
                                    End If
                                    If xmlretorno2.Name = "dhRegEvento" Then
                                        SefazDataHoraRecibo = xmlretorno2.InnerText
                                    End If
                                    If xmlretorno2.Name = "nProt" Then
                                        SefazNumeroProtocolo = xmlretorno2.InnerText
                                    End If
                                    If xmlretorno2.Name = "xMotivo" Then
                                        SefazMotivo = xmlretorno2.InnerText
                                    End If
                                Next
                            End If

                        Next

                        ' The database object is created whether or not the status update runs.
                        Dim db As New Banco.DB

                        ' Only cStat 135 marks the manifest as cancelled, with StatusMDFE 4.
                        If SefazStatus = "135" Then db.ExecutaComando("UPDATE cManifestoNFe SET StatusMDFE = 4 WHERE manCodigo = " & iCodigo)
                        ' Retorno gets this text for any reply, so callers must check SefazStatus
                        ' to tell a registered cancel from a rejection.
                        Retorno = "MDFe Cancelado " & SefazMotivo
                    Else
                        MsgErro = Retorno
                    End If

                Catch ex As Exception
                    ' An exception leaves its message in MsgErro; Retorno keeps whatever it held
                    ' at that moment.
                    MsgErro = ex.Message
                End Try
            End Sub


            ''' <summary>
            ''' Wraps a signed MDFe file in an enviMDFe lot and sends it with the chosen
            ''' certificate. When the reply has cStat 103 and a receipt number, the receipt is saved
            ''' in NRecibo for ConsultarLote. Only the send and the receipt update are inside the
            ''' Try.
            ''' </summary>
            Public Sub EnviaLote(ByVal EndArquivoXml As String, ByVal CodigoEstado As String, ByVal nCertificado As String, ByVal ManCodigo As Integer) Implements iMDFeNFe.EnviaLote

                Dim strSqlLocal As String

                Dim dbcLocal As New Banco.DB
                Dim daLocal As New SqlClient.SqlDataAdapter
                Dim dsLocal As New DataSet

                Dim Webservice As String = "https://mdfe.svrs.rs.gov.br/ws/MDFerecepcao/MDFeRecepcao.asmx"
                Dim UFCodigo As String = CodigoEstado


                ' The file is read outside the Try, so a missing or locked file reaches the
                ' caller.
                Dim objStreamReader As New IO.StreamReader(EndArquivoXml)
                Dim lerXML As String
                lerXML = objStreamReader.ReadToEnd()
                objStreamReader.Close()

                'Monta o Nó a ser enviado
                Dim cabecMsg As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope""><soap12:Header><mdfeCabecMsg xmlns=""http://www.portalfiscal.inf.br/mdfe/wsdl/MdfeRecepcao""><cUF>" & UFCodigo & "</cUF><versaoDados>1.00</versaoDados></mdfeCabecMsg></soap12:Header><soap12:Body><mdfeDadosMsg xmlns=""http://www.portalfiscal.inf.br/mdfe/wsdl/MdfeRecepcao""><enviMDFe versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/mdfe"">"
                Dim cabecMsg2 As String = "</enviMDFe></mdfeDadosMsg></soap12:Body></soap12:Envelope>"

                ' The signed file's text is placed inside enviMDFe with version 3.00 and a fixed
                ' idLote.
                cabecMsg = "<enviMDFe versao=""3.00"" xmlns=""http://www.portalfiscal.inf.br/mdfe""><idLote>4</idLote>"
                cabecMsg2 = "</enviMDFe>"

                Dim el As XmlNode

                Dim doci As New XmlDocument()
                doci.PreserveWhitespace = True
                ' LoadXml sees wrapper, file text and closing tag as one document, so the file
                ' must hold a bare MDFe element. An XML declaration in the middle would make this
                ' throw, outside the Try.
                doci.LoadXml(cabecMsg & lerXML & cabecMsg2)

                el = doci.DocumentElement

                Dim x509 As New X509Certificate2
                ' The certificate is looked up by number before the Try, so a lookup failure also
                ' reaches the caller.
                x509 = CertificadoDigital.SelecionarCertificado(nCertificado)

                'Envio pelo Serviço WEB

                Try
                    'Definição da Camada de Serviço de Ponto de Contato com o WebService
                    Dim wsdl As New mdfeRecepcaoLote.MDFeRecepcao

                    Dim cabec As New mdfeRecepcaoLote.mdfeCabecMsg

                    cabec.cUF = UFCodigo
                    ' The header carries the caller's state code and version 3.00.
                    cabec.versaoDados = "3.00"

                    wsdl.mdfeCabecMsgValue = cabec
                    wsdl.ClientCertificates.Add(x509)

                    ' The lot goes to the service's root element. A failure here or while reading
                    ' the reply sets Retorno to "Erro".
                    Dim result As XmlElement = wsdl.mdfeRecepcaoLote(el)

                    ' Only the receipt is cleared before parsing; SefazStatus and SefazMotivo keep
                    ' earlier values when the reply lacks those elements.
                    SefazNumeroRecibo = ""
                    ' Obtem o valor do retorno
                    For Each xmlretorno As System.Xml.XmlNode In result
                        ' These tests read the reply's top-level children.
                        If xmlretorno.Name = "xMotivo" Then SefazMotivo = xmlretorno.InnerText
                        If xmlretorno.Name = "cStat" Then SefazStatus = xmlretorno.InnerText
                        If xmlretorno.Name = "nRec" Then SefazNumeroRecibo = xmlretorno.InnerText

                        ' The receipt number may also sit inside infRec. When both places hold
                        ' one, the one read last wins.
                        If xmlretorno.Name = "infRec" Then
                            For Each xmlretorno2 As System.Xml.XmlNode In xmlretorno.ChildNodes
                                If xmlretorno2.Name = "nRec" Then
                                    SefazNumeroRecibo = xmlretorno2.InnerText

                                End If
                            Next
                        End If
                    Next

                    ' Status 103 together with a non-empty receipt is the only case that stores
                    ' NRecibo.
                    If mvarSefazStatus = "103" And SefazNumeroRecibo <> "" Then
                        strSqlLocal = "update cManifestoNFe Set NRecibo='" & Replace(SefazNumeroRecibo, "'", "''") & "' " & _
                                      "WHERE manCodigo=" & ManCodigo
                        ' The receipt is escaped by doubling quotes and the manifest code is
                        ' appended as digits.
                        dbcLocal.ExecutaComando(strSqlLocal)
                    End If


                Catch ex As Exception
                    ' Any exception from the send or the update leaves only "Erro" in Retorno;
                    ' the exception message is not kept.
                    Retorno = "Erro"
                End Try
            End Sub

            ''' <summary>
            ''' Queries the lot result for the receipt stored in NRecibo. For each protMDFe with
            ''' status 100, or whose reason starts with the duplicate-manifest rejection text, it
            ''' wraps the manifest's XMLAssinado and the protMDFe in mdfeProc and stores the result
            ''' with StatusMDFe 3 and the protocol.
            ''' </summary>
            Public Sub ConsultarLote(ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal filCodigo As Integer, ByVal LoteNumero As Integer, ByVal ManCodigo As Integer) Implements iMDFeNFe.ConsultarLote
                Dim NRecibo As String
                Dim strSqlLocal As String

                ' The Sefaz fields are cleared first, so values from an earlier call cannot be
                ' mistaken for this reply's.
                SefazDataHoraRecibo = ""
                SefazNumeroProtocolo = ""
                SefazStatus = ""
                SefazMotivo = ""

                Dim dbcLocal As New Banco.DB
                Dim daLocal As New SqlClient.SqlDataAdapter
                Dim dsLocal As New DataSet

                NRecibo = String.Empty

                ' The receipt comes from the database, written there by EnviaLote.
                strSqlLocal = "SELECT NRecibo From cManifestoNFe WHERE manCodigo=" & ManCodigo
                daLocal = dbcLocal.ExecutaSelect(strSqlLocal)
                daLocal.Fill(dsLocal)

                If dsLocal.Tables(0).Rows.Count > 0 Then
                    ' ToString turns a null NRecibo into an empty string, which is then sent as an
                    ' empty nRec.
                    NRecibo = dsLocal.Tables(0).Rows(0)("NRecibo").ToString
                End If

                Dim xml As String = ""
                Dim XMLProc As String = ""

                Dim UFCodigo As String = CodigoEstado

                ' The query names tpAmb 1 directly and the stored receipt number.
                Dim cabecMsg As String = "<consReciMDFe xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""3.00""><tpAmb>1</tpAmb>" & "<nRec>" & NRecibo & "</nRec></consReciMDFe>"


                Dim el As XmlNode

                Dim doci As New XmlDocument()

                doci.PreserveWhitespace = True
                doci.LoadXml(cabecMsg)

                el = doci.DocumentElement

                Dim x509 As New X509Certificate2
                x509 = CertificadoDigital.SelecionarCertificado(nCertificado)

                Dim Ws As New mdfeRetRecepcao.MDFeRetRecepcao
                ' The endpoint is set on the proxy before the call.
                Ws.Url = "https://mdfe.svrs.rs.gov.br/ws/MDFeRetRecepcao/MDFeRetRecepcao.asmx"

                Dim cabec As New mdfeRetRecepcao.mdfeCabecMsg
                cabec.cUF = UFCodigo
                cabec.versaoDados = "3.00"
                Ws.mdfeCabecMsgValue = cabec

                Ws.ClientCertificates.Add(x509)
                ' The timeout is in milliseconds, so the call waits up to 200 seconds.
                Ws.Timeout = 200000

                ' Certificate, header and query element are all set; the reply comes back as one
                ' XmlElement.
                Dim result As XmlElement = Ws.mdfeRetRecepcao(el)

                ' Top-level children of the reply are checked one at a time; only protMDFe
                ' children are processed.
                For Each xmlretorno As System.Xml.XmlNode In result
                    'Resultado do Lote
                    XMLProc = ""
                    xml = ""
                    If xmlretorno.Name = "protMDFe" Then

                        ' The whole protMDFe is kept as text, to be placed after the signed
                        ' manifest inside mdfeProc.
                        XMLProc = xmlretorno.OuterXml

                        ' Each protMDFe starts from empty fields, so after the loop the Sefaz
                        ' properties reflect the last protMDFe read.
                        SefazDataHoraRecibo = ""
                        SefazNumeroProtocolo = ""
                        SefazStatus = ""
                        SefazMotivo = ""
                        Dim ChaveMDFe As String = ""

                        For Each xmlretorno2 As System.Xml.XmlNode In xmlretorno.ChildNodes
                            If xmlretorno2.Name = "infProt" Then
                                For Each xmlretorno3 As System.Xml.XmlNode In xmlretorno2.ChildNodes
                                    If xmlretorno3.Name = "chMDFe" Then ChaveMDFe = xmlretorno3.InnerText
                                    If xmlretorno3.Name = "dhRecbto" Then SefazDataHoraRecibo = xmlretorno3.InnerText
                                    If xmlretorno3.Name = "nProt" Then SefazNumeroProtocolo = xmlretorno3.InnerText
                                    If xmlretorno3.Name = "xMotivo" Then SefazMotivo = xmlretorno3.InnerText
                                    If xmlretorno3.Name = "cStat" Then SefazStatus = xmlretorno3.InnerText
                                Next
                            End If
                        Next


                        ' Mid takes the first 30 characters, the full length of the rejection
                        ' text, so any reason that begins with it matches.
                        If SefazStatus = "100" Or Mid(SefazMotivo, 1, 30) = "Rejeição: Duplicidade de MDF-e" Then

                            dsLocal.Clear()
                            ' Isnull makes a missing XMLAssinado come back as an empty string, so
                            ' the assignment below cannot fail on null.
                            strSqlLocal = "SELECT isnull(XMLAssinado,'') As XMLAssinado FROM cManifestoNFe WHERE manCodigo = " & ManCodigo
                            daLocal = dbcLocal.ExecutaSelect(strSqlLocal)
                            daLocal.Fill(dsLocal)

                            If dsLocal.Tables(0).Rows.Count > 0 Then
                                ' This is the signed manifest that goes ahead of the protocol in
                                ' mdfeProc.
                                xml = dsLocal.Tables(0).Rows(0)("XMLAssinado")
                            End If
                            dsLocal.Clear()


                            Dim NewXML As String
                            NewXML = String.Empty

                            ' mdfeProc holds the signed manifest followed by the protMDFe text, in
                            ' that order, as plain string concatenation.
                            NewXML = "<mdfeProc xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""1.00"">"
                            NewXML = NewXML & xml
                            NewXML = NewXML & XMLProc
                            NewXML = NewXML & "</mdfeProc>"

                            'insere XML do Lote no Banco de Dados
                            strSqlLocal = "Update cManifestoNFe SET StatusMDFe=3, " &
                                               "XMLAutorizado = '" & Replace(NewXML, "'", "''") & "', " &
                                               " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' " &
                                               "where manCodigo=" & ManCodigo

                            ' StatusMDFe 3 is stored along with the wrapped XML and the protocol
                            ' number.
                            dbcLocal.ExecutaComando(strSqlLocal)

                        Else
                            If Mid(SefazMotivo, 1, 29) = "Rejeição: Duplicidade de MDF-e" And
                               SefazStatus = "204" Then

                                dsLocal.Clear()
                                strSqlLocal = "SELECT XMLAssinado FROM cManifestoNFe WHERE manCodigo = " & ManCodigo
                                daLocal = dbcLocal.ExecutaSelect(strSqlLocal)
                                daLocal.Fill(dsLocal)

                                If dsLocal.Tables(0).Rows.Count > 0 Then
                                    xml = dsLocal.Tables(0).Rows(0)("XMLAssinado")
                                End If

                                dsLocal.Clear()

                                Dim NewXML2 As String
                                NewXML2 = String.Empty

                                NewXML2 = "<mdfeProc xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""1.00"">"
                                NewXML2 = NewXML2 & xml
                                NewXML2 = NewXML2 & XMLProc
                                NewXML2 = NewXML2 & "</mdfeProc>"

                                'insere XML do Lote no Banco de Dados
                                strSqlLocal = "Update cManifestoNfe SET StatusMDFe=3, " &
                                              "XMLAutorizado = '" & Replace(NewXML2, "'", "''") & "', " &
                                              " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' " &
                                              "where manCodigo=" & ManCodigo

                                dbcLocal.ExecutaComando(strSqlLocal)

                            End If
                        End If
                    End If

                Next

                ' When no protMDFe supplied a reason, the top-level xMotivo of the reply is used.
                If SefazMotivo = "" Then

                    For Each xmlretorno As System.Xml.XmlNode In result
                        If xmlretorno.Name = "xMotivo" Then SefazMotivo = xmlretorno.InnerText
                    Next

                End If


            End Sub


            ''' <summary>
            ''' Asks for the current state of a key and classifies the reply as cancelled, closed or
            ''' authorized. When a protMDFe with status 100 is present, it stores mdfeProc and the
            ''' protocol with StatusMDFe 4, 5 or 3 to match, then leaves a summary in SefazMotivo.
            ''' </summary>
            Public Sub ConsultaSituacao(ByVal ChaveMdfe As String, ByVal CodigoEstado As String, ByVal Ambiente As String, ByVal nCertificado As String, ByVal ManCodigo As Integer) Implements iMDFeNFe.ConsultaSituacao
                'Procedimento Para Consulta de Situação

                SefazDataHoraRecibo = ""
                ' The Sefaz fields start empty so the summary at the end reflects only this reply.
                SefazNumeroProtocolo = ""
                SefazStatus = ""
                SefazMotivo = ""

                Dim strSqlLocal As String

                Dim dbcLocal As New Banco.DB
                Dim daLocal As New SqlClient.SqlDataAdapter
                Dim dsLocal As New DataSet

                strSqlLocal = "SELECT NRecibo From cManifestoNFe WHERE manCodigo=" & ManCodigo
                daLocal = dbcLocal.ExecutaSelect(strSqlLocal)
                daLocal.Fill(dsLocal)

                If dsLocal.Tables(0).Rows.Count > 0 Then
                    Dim NRecibo As String
                    NRecibo = dsLocal.Tables(0).Rows(0)("NRecibo").ToString
                End If


                Dim xml As String = ""
                Dim XMLProc As String = ""


                Dim UFCodigo As String = CodigoEstado

                ' The query names tpAmb 1 directly, and the key is inserted unescaped into the XML
                ' text.
                Dim cabecMsg As String = "<consSitMDFe xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""3.00""><tpAmb>1</tpAmb><xServ>CONSULTAR</xServ><chMDFe>" & ChaveMdfe & "</chMDFe></consSitMDFe>"

                Dim el As XmlNode
                Dim doci As New XmlDocument()
                doci.PreserveWhitespace = True

                doci.LoadXml(cabecMsg)
                el = doci.DocumentElement

                Dim x509 As New X509Certificate2
                x509 = CertificadoDigital.SelecionarCertificado(nCertificado)

                Dim Ws As New mdfeConsultaMDF.MDFeConsulta
                Ws.Url = "https://mdfe.svrs.rs.gov.br/ws/MDFeConsulta/MDFeConsulta.asmx"

                Dim cabec As New mdfeConsultaMDF.mdfeCabecMsg
                cabec.cUF = UFCodigo
                cabec.versaoDados = "3.00"
                Ws.mdfeCabecMsgValue = cabec
                Ws.ClientCertificates.Add(x509)
                ' Same 200-second timeout as the lot query.
                Ws.Timeout = 200000

                ' The reply element is both scanned as text for the status word and walked for
                ' protMDFe.
                Dim result As XmlElement = Ws.mdfeConsultaMDF(el)
                Dim status As String

                ' InnerText joins the text of every node in the reply without separators, so this
                ' tests a fixed window. Characters 21 to 32 are compared with the two 12-letter
                ' words, and characters 21 to 30 with "Autorizado". Text at any other position
                ' leaves status empty.
                If Mid(result.InnerText, 21, 12) = "Cancelamento" Then
                    status = "Cancelado"
                ElseIf Mid(result.InnerText, 21, 12) = "Encerramento" Then
                    status = "Encerrado"
                ElseIf Mid(result.InnerText, 21, 10) = "Autorizado" Then
                    status = "Autorizado"
                Else
                    status = ""
                End If


                ' Top-level children are scanned; only a protMDFe with status 100 leads to a
                ' database update.
                For Each xmlretorno As System.Xml.XmlNode In result
                    'Resultado do Lote
                    XMLProc = ""
                    xml = ""
                    ' Each protMDFe resets the Sefaz fields and reads its own infProt, as in
                    ' ConsultarLote.
                    If xmlretorno.Name = "protMDFe" Then

                        XMLProc = xmlretorno.OuterXml

                        SefazDataHoraRecibo = ""
                        SefazNumeroProtocolo = ""
                        SefazStatus = ""
                        SefazMotivo = ""

                        Dim nMDFe As String = ""

                        For Each xmlretorno2 As System.Xml.XmlNode In xmlretorno.ChildNodes
                            If xmlretorno2.Name = "infProt" Then
                                For Each xmlretorno3 As System.Xml.XmlNode In xmlretorno2.ChildNodes
                                    If xmlretorno3.Name = "chMDFe" Then nMDFe = xmlretorno3.InnerText
                                    If xmlretorno3.Name = "dhRecbto" Then SefazDataHoraRecibo = xmlretorno3.InnerText
                                    If xmlretorno3.Name = "nProt" Then SefazNumeroProtocolo = xmlretorno3.InnerText
                                    If xmlretorno3.Name = "xMotivo" Then SefazMotivo = xmlretorno3.InnerText
                                    If xmlretorno3.Name = "cStat" Then SefazStatus = xmlretorno3.InnerText
                                Next

                            End If
                        Next

                        ' Only authorized protocols are stored; other codes leave the row
                        ' untouched.
                        If SefazStatus = "100" Then

                            dsLocal.Clear()
                            ' A null XMLAssinado becomes an empty string, so mdfeProc may then
                            ' hold the protocol alone.
                            strSqlLocal = "SELECT isnull(XMLAssinado,'') As XMLAssinado FROM cManifestoNFe WHERE ManCodigo = " & ManCodigo
                            daLocal = dbcLocal.ExecutaSelect(strSqlLocal)
                            daLocal.Fill(dsLocal)

                            If dsLocal.Tables(0).Rows.Count > 0 Then
                                xml = dsLocal.Tables(0).Rows(0)("XMLAssinado")
                            End If

                            dsLocal.Clear()

                            Dim NewXML2 As String
                            NewXML2 = String.Empty

                            NewXML2 = "<mdfeProc xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""1.00"">"
                            NewXML2 = NewXML2 & xml
                            NewXML2 = NewXML2 & XMLProc
                            NewXML2 = NewXML2 & "</mdfeProc>"

                            'insere XML do Lote no Banco de Dados

                            If status = "Cancelado" Then
                                ' A cancelled manifest gets StatusMDFe 4, the value CancelarMDFe
                                ' also writes.
                                strSqlLocal = "Update cManifestoNFe SET StatusMDFe=4, " &
                                            "XMLAutorizado = '" & Replace(NewXML2, "'", "''") & "', " &
                                            " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' " &
                                            "where manCodigo=" & ManCodigo
                            ElseIf status = "Encerrado" Then
                                ' A closed manifest gets StatusMDFe 5, as Encerramento writes.
                                strSqlLocal = "Update cManifestoNfe SET StatusMDFe=5, " &
                                               "XMLAutorizado = '" & Replace(NewXML2, "'", "''") & "', " &
                                               " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' " &
                                               "where manCodigo=" & ManCodigo
                            Else
                                ' An empty status or "Autorizado" gives StatusMDFe 3, as
                                ' ConsultarLote stores.
                                strSqlLocal = "Update cManifestoNfe SET StatusMDFe=3, " &
                                               "XMLAutorizado = '" & Replace(NewXML2, "'", "''") & "', " &
                                               " NProtocolo  = '" & Replace(SefazNumeroProtocolo, "'", "''") & "' " &
                                               "where manCodigo=" & ManCodigo
                            End If

                            ' Each qualifying protMDFe runs its own update; with several, the last
                            ' one decides the row's final state.
                            dbcLocal.ExecutaComando(strSqlLocal)

                        End If
                    End If
                Next

                ' Without a protMDFe reason, the top-level xMotivo is used, prefixed with
                ' "Situação Atual: ".
                If SefazMotivo = "" Then
                    For Each xmlretorno As System.Xml.XmlNode In result
                        ' The prefix marks this as a summary rather than a raw reason.
                        If xmlretorno.Name = "xMotivo" Then SefazMotivo = "Situação Atual: " & xmlretorno.InnerText
                    Next
                End If
                ' A recognized status overrides any reason: a cancelled key ends with "Situação
                ' Atual: Cancelado".
                If status <> "" Then SefazMotivo = "Situação Atual: " & status

            End Sub

        End Class

End Namespace

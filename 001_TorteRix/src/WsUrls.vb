' Looks up the web service addresses and the numeric state code for one state abbreviation and
' returns them together in a single C_WebService.ListaUrl object. The one function builds a new
' object, branches once on the abbreviation, and in some branches also checks the environment
' string (any value other than PRODUCAO, compared in upper case, picks the homologation hosts) or
' the emission type (1 against any other value). Nothing is kept between calls, so each call
' builds a fresh result and calls may come in any order. A field that a branch does not assign
' keeps whatever ListaUrl holds straight after construction.
Option Strict Off
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

''' <summary>
''' Because this is a Module, BuscaURL is shared and can be called by name from anywhere in the
''' assembly without creating an instance.
''' </summary>
Module WsUrls

    ''' <summary>
    ''' Returns addresses for the state named by Sigla. AmbienteNFe is read only in the BA branch
    ''' when tpEmiss is 1 and in the CE and DF branches, where ToUpper is called on it, so it must
    ''' not be Nothing there. Every other branch ignores it. tpEmiss defaults to 1, so a caller that
    ''' omits it always gets the first path in BA, GO, MG and SP; any other number, such as 2 or 0,
    ''' takes the alternate path.
    ''' </summary>
    Public Function BuscaURL(ByVal Sigla As String, ByVal AmbienteNFe As String, Optional ByVal tpEmiss As Integer = 1) As C_WebService.ListaUrl
        ' A new object is created on every call and returned even when no Case matches, so callers
        ' never share one result and never receive Nothing from this function.
        Dim ListaUrl As New C_WebService.ListaUrl
        ' Sigla is compared against upper-case two-letter codes, and the Select has no Case Else.
        ' An abbreviation not listed here, for example PR, goes straight to End Select, and the
        ' caller gets an object with nothing assigned, including no CodigoUF.
        Select Case Sigla
            ' AC, AL, AP, ES, MA, PA, PI, PB, RJ, RO, RN, SE and TO all receive the same seven
            ' addresses and differ only in CodigoUF. Neither AmbienteNFe nor tpEmiss is read for
            ' these states.
            Case "AC"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ' In this shared set, the cancellation address is on the cte.sefaz.rs.gov.br host,
                ' while the other six use cte.svrs.rs.gov.br. Changing the common host therefore
                ' needs two separate edits in each of these states.
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ' CodigoUF is the numeric code paired with the abbreviation. Here "AC" yields 12,
                ' and each Case sets its own number, so the abbreviation-to-code pairing lives
                ' entirely in this Select.
                ListaUrl.CodigoUF = 12
            Case "AL"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 27
            Case "AP"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 16
            ' BA has three paths. For ("BA", "producao", 1), ToUpper gives PRODUCAO, so the
            ' production branch sets seven addresses and CodigoUF 29. For ("BA", "teste", 1), the
            ' homologation branch sets six addresses and CodigoUF 29. For ("BA", anything, 2), the
            ' alternate branch runs without reading AmbienteNFe.
            Case "BA"
                If tpEmiss = 1 Then
                    ' Only the exact letters PRODUCAO, in any case, select production. An empty
                    ' string, "HOMOLOGACAO" or "PRODUÇÃO" written with the cedilla all differ
                    ' after ToUpper and fall into the homologation branch. A Nothing value throws
                    ' when ToUpper is called.
                    If AmbienteNFe.ToUpper <> "PRODUCAO" Then
                        'HOMOLOGAÇÃO
                        ListaUrl.UrlNfeRecepcao = "https://cte-homologacao.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                        ' The homologation branch sets six addresses on the cte-homologacao host
                        ' and assigns no cancellation address, unlike the production branch below.
                        ListaUrl.UrlNfeRetRecepcao = "https://cte-homologacao.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                        ListaUrl.UrlNfeInutilizacao = "https://cte-homologacao.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                        ListaUrl.UrlNfeConsultaProtocolo = "https://cte-homologacao.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                        ListaUrl.UrlNfeStatusServico = "https://cte-homologacao.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                        ListaUrl.UrlNfeRecepcaoEvento = "https://cte-homologacao.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                        ListaUrl.CodigoUF = 29
                    Else
                        'PRODUÇÃO
                        ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                        ' The production branch uses the same seven addresses as the shared group
                        ' that starts at AC.
                        ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                        ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                        ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                        ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                        ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                        ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                        ListaUrl.CodigoUF = 29
                    End If
                Else
                    ' The branch for tpEmiss other than 1 sets six production-host addresses with
                    ' no cancellation address and does not assign CodigoUF. The 29 assigned in the
                    ' two branches above is not reached on this path.
                    ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                    ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                    ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                    ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                    ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                End If
            ' CE checks only the environment, so tpEmiss has no effect here. Neither branch
            ' assigns RecepcaoEvento.
            Case "CE"
                If AmbienteNFe.ToUpper <> "PRODUCAO" Then
                    'HOMOLOGAÇÃO
                    ListaUrl.UrlNfeRecepcao = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeRecepcao2"
                    ' The homologation addresses use the nfeh.sefaz.ce.gov.br host with the same
                    ' path layout, differing only in the final service name.
                    ListaUrl.UrlNfeRetRecepcao = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeRetRecepcao2"
                    ListaUrl.UrlNfeCancelamento = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeCancelamento2"
                    ListaUrl.UrlNfeInutilizacao = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeInutilizacao2"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeConsulta2"
                    ListaUrl.UrlNfeStatusServico = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeStatusServico2"
                    ListaUrl.CodigoUF = 23
                Else
                    'PRODUÇÃO
                    ListaUrl.UrlNfeRecepcao = ""
                    ListaUrl.UrlNfeRetRecepcao = ""
                    ListaUrl.UrlNfeCancelamento = ""
                    ListaUrl.UrlNfeInutilizacao = ""
                    ListaUrl.UrlNfeConsultaProtocolo = ""
                    ListaUrl.UrlNfeStatusServico = ""
                    ' CodigoUF 23 is set in both environment branches, so the state code is
                    ' present whichever environment the caller passes.
                    ListaUrl.CodigoUF = 23
                End If
            ' DF checks only the environment. Its two branches set the same six services and
            ' differ only in the homologacao. prefix on the host. RecepcaoEvento is never assigned
            ' for DF.
            Case "DF"
                If AmbienteNFe.ToUpper <> "PRODUCAO" Then
                    'HOMOLOGAÇÃO
                    ListaUrl.UrlNfeRecepcao = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao2.asmx"
                    ' Homologation and production paths match segment for segment, so only the
                    ' host needs to change when one side moves.
                    ListaUrl.UrlNfeRetRecepcao = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao2.asmx"
                    ListaUrl.UrlNfeCancelamento = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento2.asmx"
                    ListaUrl.UrlNfeInutilizacao = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao2.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta2.asmx"
                    ListaUrl.UrlNfeStatusServico = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico2.asmx"
                    ListaUrl.CodigoUF = 53
                Else
                    'PRODUÇÃO
                    ListaUrl.UrlNfeRecepcao = "https://nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao2.asmx"
                    ListaUrl.UrlNfeRetRecepcao = "https://nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao2.asmx"
                    ListaUrl.UrlNfeCancelamento = "https://nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento2.asmx"
                    ListaUrl.UrlNfeInutilizacao = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao2.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta2.asmx"
                    ListaUrl.UrlNfeStatusServico = "https://nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico2.asmx"
                    ' CodigoUF is set inside each branch here, rather than once after End If as in
                    ' GO, MG and SP. An edit must therefore update both copies.
                    ListaUrl.CodigoUF = 53
                End If
            ' ES belongs to the shared group described at AC. Only its CodigoUF, 32, is specific
            ' to it.
            Case "ES"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 32
            ' GO ignores AmbienteNFe. The two tpEmiss branches set identical addresses except that
            ' only the tpEmiss = 1 branch assigns the cancellation address, giving seven fields
            ' against six.
            Case "GO"
                If tpEmiss = 1 Then
                    ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                    ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                    ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                    ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                    ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                    ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                Else
                    ' This alternate branch repeats the first branch without the cancellation
                    ' line, so a change to any other GO address must be made in both branches.
                    ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                    ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                    ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                    ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                    ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                End If
                ' Placed after End If, this one assignment covers both tpEmiss paths, so GO always
                ' returns 52.
                ListaUrl.CodigoUF = 52
            ' MA belongs to the shared group at AC, with CodigoUF 21.
            Case "MA"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 21
            ' MG with tpEmiss 1 uses six MG-hosted addresses, including the event address, but no
            ' cancellation address. Any other tpEmiss switches to four addresses on the SP host
            ' (reception, return, query and status) and leaves cancellation, inutilization and
            ' event unassigned.
            Case "MG"
                If tpEmiss = 1 Then
                    ListaUrl.UrlNfeRecepcao = "https://cte.fazenda.mg.gov.br/cte/services/CteRecepcao"
                    ListaUrl.UrlNfeRetRecepcao = "https://cte.fazenda.mg.gov.br/cte/services/CteRetRecepcao"
                    ListaUrl.UrlNfeRecepcaoEvento = "https://cte.fazenda.mg.gov.br/cte/services/RecepcaoEvento"
                    ListaUrl.UrlNfeInutilizacao = "https://cte.fazenda.mg.gov.br/cte/services/CteInutilizacao.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://cte.fazenda.mg.gov.br/cte/services/CteConsulta"
                    ListaUrl.UrlNfeStatusServico = "https://cte.fazenda.mg.gov.br/cte/services/CteStatusServico"
                Else
                    ' These four addresses are the same host and paths that SP uses when tpEmiss
                    ' is 1, apart from letter case in the status path.
                    ListaUrl.UrlNfeRecepcao = "https://nfe.fazenda.sp.gov.br/cteWEB/services/cteRecepcao.asmx"
                    ListaUrl.UrlNfeRetRecepcao = "https://nfe.fazenda.sp.gov.br/cteWEB/services/CteRetRecepcao.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://nfe.fazenda.sp.gov.br/cteWEB/services/CteConsulta.asmx"
                    ListaUrl.UrlNfeStatusServico = "https://nfe.fazenda.sp.gov.br/cteWEB/services/CteStatusServico.asmx"
                End If
                ' Set after End If, so MG returns 31 on both tpEmiss paths.
                ListaUrl.CodigoUF = 31
            ' MS reads neither AmbienteNFe nor tpEmiss. It always returns this one set of six
            ' addresses, all on a host prefixed homologacao, and never assigns RecepcaoEvento.
            Case "MS"
                ListaUrl.UrlNfeRecepcao = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeRecepcao2"
                ListaUrl.UrlNfeRetRecepcao = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeRetRecepcao2"
                ListaUrl.UrlNfeCancelamento = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeCancelamento2"
                ListaUrl.UrlNfeInutilizacao = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeInutilizacao2"
                ListaUrl.UrlNfeConsultaProtocolo = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeConsulta2"
                ListaUrl.UrlNfeStatusServico = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeStatusServico2"
                ListaUrl.CodigoUF = 50
            ' MT follows the same pattern as MS: one fixed set of six homologacao-host addresses,
            ' with no event address, whatever the environment or emission type.
            Case "MT"
                ListaUrl.UrlNfeRecepcao = "https://homologacao.sefaz.mt.gov.br/nfews/NfeRecepcao2"
                ListaUrl.UrlNfeRetRecepcao = "https://homologacao.sefaz.mt.gov.br/nfews/NfeRetRecepcao2"
                ListaUrl.UrlNfeCancelamento = "https://homologacao.sefaz.mt.gov.br/nfews/NfeCancelamento2"
                ListaUrl.UrlNfeInutilizacao = "https://homologacao.sefaz.mt.gov.br/nfews/NfeInutilizacao2"
                ListaUrl.UrlNfeConsultaProtocolo = "https://homologacao.sefaz.mt.gov.br/nfews/NfeConsulta2"
                ListaUrl.UrlNfeStatusServico = "https://homologacao.sefaz.mt.gov.br/nfews/NfeStatusServico2"
                ListaUrl.CodigoUF = 51
            ' PA, PI, PB, RJ, RO and RN, which follow, belong to the shared group at AC. Each
            ' differs only in the CodigoUF it assigns.
            Case "PA"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 15
            Case "PI"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 22
            Case "PB"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 25
            ' RJ uses the shared seven addresses with CodigoUF 33, like the neighbouring group
            ' members.
            Case "RJ"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 33
            Case "RO"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 11
            Case "RN"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 24
            ' RS matches the shared group on six addresses. Its cancellation address instead
            ' points to the nfe.sefaz.rs.gov.br NfeCancelamento2 service, so RS is not a plain
            ' copy of the group.
            Case "RS"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://nfe.sefaz.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 43
            ' SC reads neither parameter. It sets six addresses on the nfe.sefazvirtual host, the
            ' same ones DF gets in production, and never assigns RecepcaoEvento.
            Case "SC"
                ListaUrl.UrlNfeRecepcao = "https://nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao2.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao2.asmx"
                ListaUrl.UrlNfeCancelamento = "https://nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento2.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao2.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta2.asmx"
                ListaUrl.UrlNfeStatusServico = "https://nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico2.asmx"
                ' For SC, the returned CodigoUF is 42.
                ListaUrl.CodigoUF = 42
            ' SE belongs to the shared group at AC, with CodigoUF 28.
            Case "SE"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 28
            ' SP ignores AmbienteNFe. With tpEmiss 1 it sets seven production addresses, with
            ' cancellation on the nfeweb path. Any other tpEmiss sets five addresses on the
            ' homologacao-prefixed host, with no cancellation or event address.
            Case "SP"
                If tpEmiss = 1 Then
                    ListaUrl.UrlNfeRecepcao = "https://nfe.fazenda.sp.gov.br/cteWEB/services/cteRecepcao.asmx"
                    ListaUrl.UrlNfeRetRecepcao = "https://nfe.fazenda.sp.gov.br/cteWEB/services/CteRetRecepcao.asmx"
                    ListaUrl.UrlNfeCancelamento = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nfecancelamento2.asmx"
                    ListaUrl.UrlNfeInutilizacao = "https://nfe.fazenda.sp.gov.br/cteWEB/services/cteInutilizacao.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://nfe.fazenda.sp.gov.br/cteWEB/services/CteConsulta.asmx"
                    ListaUrl.UrlNfeStatusServico = "https://nfe.fazenda.sp.gov.br/cteWEB/services/cteStatusServico.asmx"
                    ' The event address uses the lowercase cteweb path segment, while the others
                    ' in this branch use cteWEB.
                    ListaUrl.UrlNfeRecepcaoEvento = "https://nfe.fazenda.sp.gov.br/cteweb/services/cteRecepcaoEvento.asmx"
                Else
                    ' The choice of host in this branch depends only on tpEmiss. For ("SP",
                    ' "PRODUCAO", 2), these homologacao addresses are returned.
                    ListaUrl.UrlNfeRecepcao = "https://homologacao.nfe.fazenda.sp.gov.br/cteWEB/services/cteRecepcao.asmx"
                    ListaUrl.UrlNfeRetRecepcao = "https://homologacao.nfe.fazenda.sp.gov.br/cteWEB/services/CteRetRecepcao.asmx"
                    ListaUrl.UrlNfeInutilizacao = "https://homologacao.nfe.fazenda.sp.gov.br/cteWEB/services/cteInutilizacao.asmx"
                    ListaUrl.UrlNfeConsultaProtocolo = "https://homologacao.nfe.fazenda.sp.gov.br/cteWEB/services/CteConsulta.asmx"
                    ListaUrl.UrlNfeStatusServico = "https://homologacao.nfe.fazenda.sp.gov.br/cteWEB/services/CteStatusServico.asmx"
                End If
                ' After End If, so SP returns 35 whichever tpEmiss branch ran.
                ListaUrl.CodigoUF = 35
            ' TO, the last listed abbreviation, belongs to the shared group at AC, with CodigoUF
            ' 17.
            Case "TO"
                ListaUrl.UrlNfeRecepcao = "https://cte.svrs.rs.gov.br/ws/cterecepcao/CteRecepcao.asmx"
                ListaUrl.UrlNfeRetRecepcao = "https://cte.svrs.rs.gov.br/ws/cteretrecepcao/cteRetRecepcao.asmx"
                ListaUrl.UrlNfeCancelamento = "https://cte.sefaz.rs.gov.br/ws/ctecancelamento/ctecancelamento.asmx"
                ListaUrl.UrlNfeInutilizacao = "https://cte.svrs.rs.gov.br/ws/cteinutilizacao/cteinutilizacao.asmx"
                ListaUrl.UrlNfeConsultaProtocolo = "https://cte.svrs.rs.gov.br/ws/cteconsulta/CteConsulta.asmx"
                ListaUrl.UrlNfeStatusServico = "https://cte.svrs.rs.gov.br/ws/ctestatusservico/CteStatusServico.asmx"
                ListaUrl.UrlNfeRecepcaoEvento = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                ListaUrl.CodigoUF = 17
        End Select
        ' The object goes back to the caller whether a Case matched or not. Callers must therefore
        ' check the fields they need, since a matched state may still leave some addresses
        ' unassigned.
        Return ListaUrl
    End Function
End Module

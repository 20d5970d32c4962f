' Stand-in for the tax authority's (SEFAZ) web services for this project's runs and tests: the
' services of CT-e 3.00, MDF-e 3.00 and NF-e 2.00 (events 1.00, DF-e distribution 1.01), with the
' layouts and cStat/xMotivo codes of the integration manuals. It keeps what it received during the
' run (receipts, protocols, documents, events, voided ranges, DF-e) and answers from it.
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml

''' <summary>
''' Simulates the authority's CT-e, MDF-e and NF-e services in memory. Atender takes an operation
''' name and its request element under one lock and dispatches to a handler for each service, which
''' builds its answer XML by string concatenation through E and Raiz. Autorizar, reached from
''' RecepcaoLote, stores each authorized document under its access key. Consultations, events,
''' cancelling and distribution then read and update those records, so a document must first pass
''' through a lot before it can be consulted, cancelled or given events. The protocol, receipt and
''' NSU counters only grow during the run and are shared by all three models.
''' </summary>
Public Module Servicos

    ' 16 characters, as the authorities' application versions.
    Private Const VerAplic As String = "SEFAZTESTE-1.000"

    Private Class Modelo
        Public Sigla, Raiz, Ns, Versao, CampoChave, IdProt, Artigo As String
    End Class

    Private ReadOnly CTe As New Modelo With {.Sigla = "CT-e", .Raiz = "CTe", .Ns = "http://www.portalfiscal.inf.br/cte", .Versao = "3.00", .CampoChave = "chCTe", .IdProt = "CTe", .Artigo = "o"}
    Private ReadOnly MDFe As New Modelo With {.Sigla = "MDF-e", .Raiz = "MDFe", .Ns = "http://www.portalfiscal.inf.br/mdfe", .Versao = "3.00", .CampoChave = "chMDFe", .IdProt = "MDFe", .Artigo = "o"}
    Private ReadOnly NFe As New Modelo With {.Sigla = "NF-e", .Raiz = "NFe", .Ns = "http://www.portalfiscal.inf.br/nfe", .Versao = "2.00", .CampoChave = "chNFe", .IdProt = "ID", .Artigo = "a"}

    Private Class Documento
        Public Modelo As Modelo
        Public Chave, NProt, Situacao, Prot, Xml, RetCanc As String
        Public ReadOnly Eventos As New List(Of String)
        Public ReadOnly Registrados As New HashSet(Of String)
    End Class

    Private Class Lote
        Public Modelo As Modelo
        Public CUF, TpAmb As String
        Public Prots As List(Of String)
    End Class

    Private Class Faixa
        Public Modelo As Modelo
        Public CNPJ, Serie As String
        Public Inicio, Fim As Long
    End Class

    Private Class DFe
        Public NSU As Long
        Public CNPJ, Xml As String
    End Class

    Private ReadOnly trava As New Object
    Private ReadOnly documentos As New Dictionary(Of String, Documento)
    Private ReadOnly lotes As New Dictionary(Of String, Lote)
    Private ReadOnly faixas As New List(Of Faixa)
    Private ReadOnly recebidosDFe As New List(Of DFe)
    Private protocolos, recibos, nsus As Long

    ''' <summary>
    ''' Answers one operation; dados is the return of the data parameter (enviCTe, consSitMDFe, ...).
    ''' Returns the answer document's XML.
    ''' </summary>
    Public Function Atender(operacao As String, dados As XmlElement, cUF As String) As String
        SyncLock trava
            Select Case operacao
                Case "cteRecepcaoLote" : Return RecepcaoLote(CTe, dados, cUF)
                Case "mdfeRecepcaoLote" : Return RecepcaoLote(MDFe, dados, cUF)
                Case "nfeRecepcaoLote2" : Return RecepcaoLote(NFe, dados, cUF)
                Case "cteRetRecepcao" : Return RetRecepcao(CTe, dados, cUF)
                Case "mdfeRetRecepcao" : Return RetRecepcao(MDFe, dados, cUF)
                Case "nfeRetRecepcao2" : Return RetRecepcao(NFe, dados, cUF)
                Case "cteConsultaCT" : Return Consulta(CTe, dados, cUF)
                Case "mdfeConsultaMDF" : Return Consulta(MDFe, dados, cUF)
                Case "nfeConsultaNF2" : Return Consulta(NFe, dados, cUF)
                Case "cteStatusServicoCT" : Return Status(dados, cUF)
                Case "cteInutilizacaoCT" : Return Inutilizacao(CTe, dados, cUF)
                Case "nfeInutilizacaoNF2" : Return Inutilizacao(NFe, dados, cUF)
                Case "cteRecepcaoEvento" : Return "<retEventoCTe xmlns=""" & CTe.Ns & """ versao=""3.00"">" & Evento(CTe, dados) & "</retEventoCTe>"
                Case "mdfeRecepcaoEvento" : Return "<retEventoMDFe xmlns=""" & MDFe.Ns & """ versao=""3.00"">" & Evento(MDFe, dados) & "</retEventoMDFe>"
                Case "nfeRecepcaoEvento" : Return LoteEventos(dados)
                Case "nfeCancelamentoNF2" : Return CancelamentoNFe(dados, cUF)
                Case "nfeDistDFeInteresse" : Return Distribuicao(dados)
            End Select
        End SyncLock
        Throw New InvalidOperationException("Unknown operation " & operacao)
    End Function

#Region "Lots"
    Private Function RecepcaoLote(m As Modelo, envi As XmlElement, cUF As String) As String
        Dim docs = Filhos(envi, m.Raiz)
        Dim tpAmb As String = If(docs.Count > 0, Texto(docs(0), "tpAmb"), Nothing)
        Dim uf As String = CodigoUF(cUF, If(docs.Count > 0, ChaveDe(m, docs(0)), Nothing))
        Dim cStat, xMotivo, infRec As String
        Dim dh As String = Agora()
        If docs.Count = 0 Then
            cStat = "225" : xMotivo = "Rejeição: Falha no Schema XML do lote de " & m.Sigla
            infRec = ""
        Else
            Dim lote As New Lote With {.Modelo = m, .CUF = uf, .TpAmb = tpAmb, .Prots = New List(Of String)}
            For Each d In docs
                ' Each document is judged while the lot is being received, so a later RetRecepcao
                ' query finds every protocol at once with 104. The authority's services process
                ' lots asynchronously and can answer that a lot is still being processed.
                lote.Prots.Add(Autorizar(m, d, uf, tpAmb))
            Next
            recibos += 1
            Dim nRec As String = uf & "1" & recibos.ToString("000000000000")
            lotes(nRec) = lote
            cStat = "103" : xMotivo = "Lote recebido com sucesso"
            infRec = "<infRec>" & E("nRec", nRec) & If(m Is NFe, "", E("dhRecbto", dh)) & E("tMed", "1") & "</infRec>"
        End If
        Select Case m.Raiz
            Case "CTe"
                Return Raiz("retEnviCte", m) & E("tpAmb", tpAmb) & E("cUF", uf) & E("verAplic", VerAplic) & E("cStat", cStat) & E("xMotivo", xMotivo) & infRec & "</retEnviCte>"
            Case "MDFe"
                Return Raiz("retEnviMDFe", m) & E("tpAmb", tpAmb) & E("cUF", uf) & E("verAplic", VerAplic) & E("cStat", cStat) & E("xMotivo", xMotivo) & infRec & "</retEnviMDFe>"
            Case Else
                Return Raiz("retEnviNFe", m) & E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", uf) & E("dhRecbto", dh) & infRec & "</retEnviNFe>"
        End Select
    End Function

    ' Checks one document of a lot and gives its protocol (protCTe, protMDFe, protNFe).
    Private Function Autorizar(m As Modelo, doc As XmlElement, uf As String, tpAmb As String) As String
        Dim chave As String = ChaveDe(m, doc)
        Dim digVal As String = Nothing, isolado As String = Nothing
        Dim cStat, xMotivo As String, nProt As String = Nothing
        Dim dh As String = Agora()
        Dim existente As Documento = Nothing
        ' Only the signature, the check digit and duplicity are checked here. The authority's
        ' services also validate the schema and many business rules before they authorize a
        ' document.
        If Not Assinatura(doc, digVal, isolado) Then
            cStat = "297" : xMotivo = "Rejeição: Assinatura difere do calculado"
        ElseIf Not DigitoOk(chave) Then
            cStat = "236" : xMotivo = "Rejeição: Chave de Acesso com dígito verificador inválido"
        ElseIf documentos.TryGetValue(chave, existente) Then
            cStat = "204" : xMotivo = "Rejeição: Duplicidade de " & m.Sigla & " [nProt:" & existente.NProt & "]"
        Else
            nProt = NovoProtocolo(uf)
            cStat = "100" : xMotivo = "Autorizado o uso d" & m.Artigo & " " & m.Sigla
        End If
        Dim prot As String = "<prot" & m.Raiz & " versao=""" & m.Versao & """><infProt" & If(nProt Is Nothing, "", " Id=""" & m.IdProt & nProt & """") & ">" &
            E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E(m.CampoChave, chave) & E("dhRecbto", dh) & E("nProt", nProt) & E("digVal", digVal) &
            E("cStat", cStat) & E("xMotivo", xMotivo) & "</infProt></prot" & m.Raiz & ">"
        If nProt IsNot Nothing Then
            documentos(chave) = New Documento With {.Modelo = m, .Chave = chave, .NProt = nProt, .Situacao = "Autorizado", .Prot = prot, .Xml = isolado}
            If m Is NFe Then
                Dim dest As XmlElement = Filhos(InfDe(doc), "dest").FirstOrDefault()
                Dim cnpjDest As String = If(dest Is Nothing, Nothing, Texto(dest, "CNPJ"))
                If Not String.IsNullOrEmpty(cnpjDest) Then
                    nsus += 1
                    recebidosDFe.Add(New DFe With {.NSU = nsus, .CNPJ = cnpjDest, .Xml = "<nfeProc xmlns=""" & NFe.Ns & """ versao=""2.00"">" & isolado & prot & "</nfeProc>"})
                End If
            End If
        End If
        Return prot
    End Function

    Private Function RetRecepcao(m As Modelo, cons As XmlElement, cUF As String) As String
        Dim nRec As String = Texto(cons, "nRec")
        Dim tpAmb As String = Texto(cons, "tpAmb")
        Dim lote As Lote = Nothing
        Dim cStat, xMotivo As String, prots As String = ""
        Dim uf As String = cUF
        If nRec IsNot Nothing AndAlso lotes.TryGetValue(nRec, lote) AndAlso lote.Modelo Is m Then
            cStat = "104" : xMotivo = "Lote processado"
            prots = String.Concat(lote.Prots)
            uf = lote.CUF
        Else
            cStat = "106" : xMotivo = "Lote não localizado"
        End If
        Select Case m.Raiz
            Case "CTe"
                Return Raiz("retConsReciCTe", m) & E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E("nRec", nRec) & E("cUF", uf) & E("cStat", cStat) & E("xMotivo", xMotivo) & prots & "</retConsReciCTe>"
            Case "MDFe"
                Return Raiz("retConsReciMDFe", m) & E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E("nRec", nRec) & E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", uf) & prots & "</retConsReciMDFe>"
            Case Else
                Return Raiz("retConsReciNFe", m) & E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E("nRec", nRec) & E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", uf) & prots & "</retConsReciNFe>"
        End Select
    End Function
#End Region

#Region "Consult and status"
    Private Function Consulta(m As Modelo, cons As XmlElement, cUF As String) As String
        Dim chave As String = Texto(cons, m.CampoChave)
        Dim tpAmb As String = Texto(cons, "tpAmb")
        Dim d As Documento = Nothing
        Dim cStat, xMotivo As String, extra As String = ""
        If Not DigitoOk(chave) Then
            cStat = "236" : xMotivo = "Rejeição: Chave de Acesso com dígito verificador inválido"
        ElseIf Not documentos.TryGetValue(chave, d) OrElse d.Modelo IsNot m Then
            cStat = "217" : xMotivo = "Rejeição: " & m.Sigla & " não consta na base de dados da SEFAZ"
        Else
            Select Case d.Situacao
                Case "Cancelado" : cStat = "101" : xMotivo = "Cancelamento de " & m.Sigla & " homologado"
                Case "Encerrado" : cStat = "132" : xMotivo = "Encerramento de " & m.Sigla & " homologado"
                Case Else : cStat = "100" : xMotivo = "Autorizado o uso d" & m.Artigo & " " & m.Sigla
            End Select
            extra = d.Prot & If(d.RetCanc, "") & String.Concat(d.Eventos)
        End If
        Dim uf As String = CodigoUF(cUF, chave)
        Select Case m.Raiz
            Case "CTe"
                Return Raiz("retConsSitCTe", m) & E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", uf) & extra & "</retConsSitCTe>"
            Case "MDFe"
                Return Raiz("retConsSitMDFe", m) & E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", uf) & extra & "</retConsSitMDFe>"
            Case Else
                Return "<retConsSitNFe xmlns=""" & m.Ns & """ versao=""2.01"">" & E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", uf) & E("chNFe", chave) & extra & "</retConsSitNFe>"
        End Select
    End Function

    ' CT-e status service: consStatServCte answered by retConsStatServCte.
    Private Function Status(cons As XmlElement, cUF As String) As String
        Dim uf As String = If(cUF, Texto(cons, "cUF"))
        ' cStat is fixed at 107 and tMed at 1 whatever the request, so this stub never reports the
        ' service as stopped or slow, as the authority's service can.
        Return Raiz("retConsStatServCte", CTe) & E("tpAmb", Texto(cons, "tpAmb")) & E("verAplic", VerAplic) & E("cStat", "107") & E("xMotivo", "Serviço em Operação") &
            E("cUF", uf) & E("dhRecbto", Agora()) & E("tMed", "1") & "</retConsStatServCte>"
    End Function
#End Region

#Region "Events, cancelling and voiding"
    ' Registers one event (eventoCTe, eventoMDFe, evento of NF-e) and gives the infEvento answer.
    Private Function Evento(m As Modelo, ev As XmlElement) As String
        Dim inf As XmlElement = InfDe(ev)
        Dim chave As String = Texto(inf, m.CampoChave)
        Dim tpEvento As String = Texto(inf, "tpEvento")
        Dim nSeq As String = Texto(inf, "nSeqEvento")
        Dim tpAmb As String = Texto(inf, "tpAmb")
        Dim digVal As String = Nothing, isolado As String = Nothing
        Dim d As Documento = Nothing
        Dim cStat, xMotivo As String, nProt As String = Nothing
        Dim xEvento As String = Nothing
        ' Only correction letter, cancelling and closing events are known here, and each only for
        ' the models listed. Any other tpEvento gets 490, including event types that the
        ' authority's services accept.
        Select Case tpEvento
            Case "110110" : If m IsNot MDFe Then xEvento = "Carta de Correção"
            Case "110111" : If m IsNot NFe Then xEvento = "Cancelamento"
            Case "110112" : If m Is MDFe Then xEvento = "Encerramento"
        End Select
        Dim registro As String = tpEvento & "-" & Val(nSeq)
        If Not Assinatura(ev, digVal, isolado) Then
            cStat = "297" : xMotivo = "Rejeição: Assinatura difere do calculado"
        ElseIf Not DigitoOk(chave) Then
            cStat = "236" : xMotivo = "Rejeição: Chave de Acesso com dígito verificador inválido"
        ElseIf xEvento Is Nothing Then
            cStat = "490" : xMotivo = "Rejeição: Tipo do evento inválido"
        ElseIf Not documentos.TryGetValue(chave, d) OrElse d.Modelo IsNot m Then
            cStat = "217" : xMotivo = "Rejeição: " & m.Sigla & " não consta na base de dados da SEFAZ"
        ElseIf d.Registrados.Contains(registro) Then
            cStat = "573" : xMotivo = "Rejeição: Duplicidade de evento"
        ElseIf d.Situacao = "Cancelado" Then
            cStat = "218" : xMotivo = "Rejeição: " & m.Sigla & " já está cancelad" & m.Artigo & " na base de dados da SEFAZ"
        ElseIf d.Situacao = "Encerrado" Then
            cStat = "609" : xMotivo = "Rejeição: " & m.Sigla & " já encerrado"
        ElseIf tpEvento <> "110110" AndAlso Texto(inf, "nProt") <> d.NProt Then
            cStat = "222" : xMotivo = "Rejeição: Protocolo de Autorização de Uso difere do cadastrado"
        Else
            nProt = NovoProtocolo(CodigoUF(Texto(inf, "cOrgao"), chave))
            cStat = "135" : xMotivo = "Evento registrado e vinculado a " & m.Sigla
        End If
        Dim resposta As String = "<infEvento" & If(nProt Is Nothing, "", " Id=""ID" & nProt & """") & ">" &
            E("tpAmb", tpAmb) & E("verAplic", VerAplic) & E("cOrgao", Texto(inf, "cOrgao")) & E("cStat", cStat) & E("xMotivo", xMotivo) &
            E(m.CampoChave, chave) & E("tpEvento", tpEvento) & E("xEvento", xEvento) & E("nSeqEvento", nSeq) & E("dhRegEvento", Agora()) & E("nProt", nProt) & "</infEvento>"
        If nProt IsNot Nothing Then
            d.Registrados.Add(registro)
            If tpEvento = "110111" Then d.Situacao = "Cancelado"
            If tpEvento = "110112" Then d.Situacao = "Encerrado"
            Dim versao As String = If(m Is NFe, "1.00", m.Versao)
            Dim nomeRet As String = If(m Is NFe, "retEvento", "retEvento" & m.Raiz)
            d.Eventos.Add("<procEvento" & m.Raiz & " versao=""" & versao & """>" & isolado &
                          "<" & nomeRet & " versao=""" & versao & """>" & resposta & "</" & nomeRet & "></procEvento" & m.Raiz & ">")
        End If
        Return resposta
    End Function

    ' NF-e: envEvento (a lot of events) answered by retEnvEvento.
    Private Function LoteEventos(env As XmlElement) As String
        Dim eventos = Filhos(env, "evento")
        Dim respostas As New StringBuilder()
        For Each ev In eventos
            respostas.Append("<retEvento versao=""1.00"">").Append(Evento(NFe, ev)).Append("</retEvento>")
        Next
        Dim primeiro As XmlElement = If(eventos.Count > 0, InfDe(eventos(0)), Nothing)
        Return "<retEnvEvento xmlns=""" & NFe.Ns & """ versao=""1.00"">" & E("idLote", Texto(env, "idLote")) &
            E("tpAmb", If(primeiro Is Nothing, Nothing, Texto(primeiro, "tpAmb"))) & E("verAplic", VerAplic) &
            E("cOrgao", If(primeiro Is Nothing, Nothing, Texto(primeiro, "cOrgao"))) & E("cStat", "128") & E("xMotivo", "Lote de Evento Processado") &
            respostas.ToString() & "</retEnvEvento>"
    End Function

    ' NF-e 2.00 cancelling service: cancNFe answered by retCancNFe.
    Private Function CancelamentoNFe(canc As XmlElement, cUF As String) As String
        Dim inf As XmlElement = InfDe(canc)
        Dim chave As String = Texto(inf, "chNFe")
        Dim digVal As String = Nothing, isolado As String = Nothing
        Dim d As Documento = Nothing
        Dim cStat, xMotivo As String, nProt As String = Nothing
        If Not Assinatura(canc, digVal, isolado) Then
            cStat = "297" : xMotivo = "Rejeição: Assinatura difere do calculado"
        ElseIf Not DigitoOk(chave) Then
            cStat = "236" : xMotivo = "Rejeição: Chave de Acesso com dígito verificador inválido"
        ElseIf Not documentos.TryGetValue(chave, d) OrElse d.Modelo IsNot NFe Then
            cStat = "217" : xMotivo = "Rejeição: NF-e não consta na base de dados da SEFAZ"
        ElseIf d.Situacao = "Cancelado" Then
            cStat = "218" : xMotivo = "Rejeição: NF-e já está cancelada na base de dados da SEFAZ"
        ElseIf Texto(inf, "nProt") <> d.NProt Then
            cStat = "222" : xMotivo = "Rejeição: Protocolo de Autorização de Uso difere do cadastrado"
        Else
            nProt = NovoProtocolo(CodigoUF(cUF, chave))
            cStat = "101" : xMotivo = "Cancelamento de NF-e homologado"
        End If
        Dim ret As String = "<retCancNFe versao=""2.00""><infCanc" & If(nProt Is Nothing, "", " Id=""ID" & nProt & """") & ">" &
            E("tpAmb", Texto(inf, "tpAmb")) & E("verAplic", VerAplic) & E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", CodigoUF(cUF, chave)) &
            E("chNFe", chave) & E("dhRecbto", Agora()) & E("nProt", nProt) & "</infCanc></retCancNFe>"
        If nProt IsNot Nothing Then
            d.Situacao = "Cancelado"
            d.RetCanc = ret
        End If
        Return ret.Insert("<retCancNFe".Length, " xmlns=""" & NFe.Ns & """")
    End Function

    ' Voiding of a number range (inutCTe, inutNFe).
    Private Function Inutilizacao(m As Modelo, inut As XmlElement, cUF As String) As String
        Dim inf As XmlElement = InfDe(inut)
        Dim sufixo As String = If(m Is CTe, "CT", "NF")
        Dim cnpj As String = Texto(inf, "CNPJ"), serie As String = Texto(inf, "serie")
        Dim ini As String = Texto(inf, "n" & sufixo & "Ini"), fim As String = Texto(inf, "n" & sufixo & "Fin")
        Dim digVal As String = Nothing, isolado As String = Nothing
        Dim cStat, xMotivo As String, nProt As String = Nothing
        Dim uf As String = CodigoUF(If(Texto(inf, "cUF"), cUF), Nothing)
        If Not Assinatura(inut, digVal, isolado) Then
            cStat = "297" : xMotivo = "Rejeição: Assinatura difere do calculado"
        ElseIf Not IsNumeric(ini) OrElse Not IsNumeric(fim) OrElse CLng(ini) > CLng(fim) Then
            cStat = "214" : xMotivo = "Rejeição: Faixa de numeração inválida"
        ElseIf faixas.Any(Function(f) f.Modelo Is m AndAlso f.CNPJ = cnpj AndAlso Val(f.Serie) = Val(serie) AndAlso f.Inicio <= CLng(fim) AndAlso CLng(ini) <= f.Fim) Then
            cStat = "206" : xMotivo = "Rejeição: " & m.Sigla & " já está inutilizad" & m.Artigo & " na Base de dados da SEFAZ"
        Else
            faixas.Add(New Faixa With {.Modelo = m, .CNPJ = cnpj, .Serie = serie, .Inicio = CLng(ini), .Fim = CLng(fim)})
            nProt = NovoProtocolo(uf)
            cStat = "102" : xMotivo = "Inutilização de número homologado"
        End If
        Dim nome As String = "retInut" & m.Raiz
        Return Raiz(nome, m) & "<infInut" & If(nProt Is Nothing, "", " Id=""ID" & nProt & """") & ">" &
            E("tpAmb", Texto(inf, "tpAmb")) & E("verAplic", VerAplic) & E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", uf) & E("ano", Texto(inf, "ano")) &
            E("CNPJ", cnpj) & E("mod", Texto(inf, "mod")) & E("serie", serie) & E("n" & sufixo & "Ini", ini) & E("n" & sufixo & "Fin", fim) &
            E("dhRecbto", Agora()) & E("nProt", nProt) & "</infInut></" & nome & ">"
    End Function
#End Region

#Region "DF-e distribution"
    ' distDFeInt: the authorized NF-e of the run whose dest/CNPJ is the asking CNPJ, after ultNSU
    ' (distNSU), each as docZip = base64(gzip(nfeProc)).
    Private Function Distribuicao(dist As XmlElement) As String
        Dim cnpj As String = Texto(dist, "CNPJ")
        Dim ultPedido As Long = CLng(Val(If(Texto(dist, "ultNSU"), "0")))
        ' Only authorized NF-e whose dest/CNPJ is the asking CNPJ are distributed, and always as a
        ' full nfeProc. The authority's distribution also delivers summaries and events of
        ' documents.
        Dim doInteressado = recebidosDFe.Where(Function(x) x.CNPJ = cnpj).ToList()
        Dim achados = doInteressado.Where(Function(x) x.NSU > ultPedido).Take(50).ToList()
        Dim maxNSU As Long = If(doInteressado.Count = 0, 0, doInteressado.Max(Function(x) x.NSU))
        Dim ultNSU As Long = If(achados.Count = 0, ultPedido, achados.Last().NSU)
        Dim lote As New StringBuilder()
        For Each a In achados
            Dim zip As New MemoryStream()
            Using gz As New GZipStream(zip, CompressionLevel.Optimal, True)
                Dim b = Encoding.UTF8.GetBytes(a.Xml)
                gz.Write(b, 0, b.Length)
            End Using
            lote.Append("<docZip NSU=""").Append(a.NSU.ToString("000000000000000")).Append(""" schema=""procNFe_v2.00.xsd"">").Append(Convert.ToBase64String(zip.ToArray())).Append("</docZip>")
        Next
        Return "<retDistDFeInt xmlns=""" & NFe.Ns & """ versao=""1.01"">" & E("tpAmb", Texto(dist, "tpAmb")) & E("verAplic", VerAplic) &
            If(achados.Count = 0, E("cStat", "137") & E("xMotivo", "Nenhum documento localizado"), E("cStat", "138") & E("xMotivo", "Documento localizado")) &
            E("dhResp", Agora()) & E("ultNSU", ultNSU.ToString("000000000000000")) & E("maxNSU", maxNSU.ToString("000000000000000")) &
            If(achados.Count = 0, "", "<loteDistDFeInt>" & lote.ToString() & "</loteDistDFeInt>") & "</retDistDFeInt>"
    End Function
#End Region

#Region "Checks and helpers"
    ''' <summary>
    ''' The access key's check digit: mod 11 with weights 2 to 9 from the right over the first 43
    ''' digits; a remainder of 0 or 1 gives 0.
    ''' </summary>
    Private Function DigitoOk(chave As String) As Boolean
        If chave Is Nothing OrElse chave.Length <> 44 OrElse Not chave.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then Return False
        Dim soma As Integer = 0, peso As Integer = 2
        For i As Integer = 42 To 0 Step -1
            soma += (AscW(chave(i)) - 48) * peso
            peso = If(peso = 9, 2, peso + 1)
        Next
        Dim resto As Integer = soma Mod 11
        Return If(resto < 2, 0, 11 - resto) = AscW(chave(43)) - 48
    End Function

    ''' <summary>
    ''' Checks the enveloped signature of a document on its own (as it was signed): one reference
    ''' to the Id of its inf* element, verified with the embedded X509 certificate. Gives the
    ''' digest value and the document's own XML.
    ''' </summary>
    Private Function Assinatura(elemento As XmlElement, ByRef digVal As String, ByRef isolado As String) As Boolean
        Try
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            Dim raiz = CType(doc.ImportNode(elemento, True), XmlElement)
            If raiz.NamespaceURI <> "" AndAlso Not raiz.HasAttribute("xmlns") Then raiz.SetAttribute("xmlns", raiz.NamespaceURI)
            doc.AppendChild(raiz)
            isolado = raiz.OuterXml
            Dim inf As XmlElement = InfDe(raiz)
            Dim sig As XmlElement = Filhos(raiz, "Signature").FirstOrDefault(Function(x) x.NamespaceURI = SignedXml.XmlDsigNamespaceUrl)
            If inf Is Nothing OrElse sig Is Nothing Then Return False
            Dim sx As New SignedXml(doc)
            sx.LoadXml(sig)
            If sx.SignedInfo.References.Count <> 1 Then Return False
            Dim ref = CType(sx.SignedInfo.References(0), Reference)
            If ref.Uri <> "#" & inf.GetAttribute("Id") Then Return False
            Dim cert As X509Certificate2 = Nothing
            For Each clausula In sx.KeyInfo
                If TypeOf clausula Is KeyInfoX509Data AndAlso CType(clausula, KeyInfoX509Data).Certificates.Count > 0 Then
                    cert = CType(CType(clausula, KeyInfoX509Data).Certificates(0), X509Certificate2)
                End If
            Next
            ' CheckSignature is called with verifySignatureOnly set to True, so the certificate's
            ' chain and validity period are never checked here. The authority's services also
            ' validate the signer's certificate.
            If cert Is Nothing OrElse Not sx.CheckSignature(cert, True) Then Return False
            digVal = Convert.ToBase64String(ref.DigestValue)
            Return True
        Catch ex As Exception
            Console.Error.WriteLine("signature: " & ex.Message)
            Return False
        End Try
    End Function

    ' The first child element carrying an Id (infCte, infMDFe, infNFe, infEvento, infInut, infCanc).
    Private Function InfDe(doc As XmlElement) As XmlElement
        For Each n As XmlNode In doc.ChildNodes
            If TypeOf n Is XmlElement AndAlso CType(n, XmlElement).HasAttribute("Id") Then Return CType(n, XmlElement)
        Next
        Return Nothing
    End Function

    Private Function ChaveDe(m As Modelo, doc As XmlElement) As String
        Dim inf As XmlElement = InfDe(doc)
        Dim id As String = If(inf Is Nothing, "", inf.GetAttribute("Id"))
        Return If(id.StartsWith(m.Raiz, StringComparison.Ordinal), id.Substring(m.Raiz.Length), id)
    End Function

    Private Function Filhos(pai As XmlElement, nome As String) As List(Of XmlElement)
        Dim lista As New List(Of XmlElement)
        If pai Is Nothing Then Return lista
        For Each n As XmlNode In pai.ChildNodes
            If TypeOf n Is XmlElement AndAlso n.LocalName = nome Then lista.Add(CType(n, XmlElement))
        Next
        Return lista
    End Function

    ''' <summary>The text of the first descendant element with that local name, or Nothing.</summary>
    Public Function Texto(el As XmlElement, nome As String) As String
        If el Is Nothing Then Return Nothing
        Dim achados = el.GetElementsByTagName(nome, "*")
        Return If(achados.Count = 0, Nothing, achados(0).InnerText)
    End Function

    Private Function E(nome As String, valor As String) As String
        If valor Is Nothing Then Return ""
        Return "<" & nome & ">" & Security.SecurityElement.Escape(valor) & "</" & nome & ">"
    End Function

    Private Function Raiz(nome As String, m As Modelo) As String
        Return "<" & nome & " xmlns=""" & m.Ns & """ versao=""" & m.Versao & """>"
    End Function

    Private Function CodigoUF(cUF As String, chave As String) As String
        If cUF IsNot Nothing AndAlso cUF.Trim().Length <= 2 AndAlso IsNumeric(cUF) AndAlso Val(cUF) > 0 Then Return cUF.Trim().PadLeft(2, "0"c)
        If chave IsNot Nothing AndAlso chave.Length >= 2 AndAlso IsNumeric(chave.Substring(0, 2)) Then Return chave.Substring(0, 2)
        Return "91"
    End Function

    ' nProt: 1 (authorizer), cUF, year and a sequence of 10 digits; 15 digits.
    Private Function NovoProtocolo(uf As String) As String
        protocolos += 1
        Return "1" & uf & Date.Now.ToString("yy") & protocolos.ToString("0000000000")
    End Function

    Private Function Agora() As String
        Return DateTimeOffset.Now.ToString("yyyy-MM-dd'T'HH:mm:sszzz")
    End Function
#End Region

End Module

Imports TorteRix
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Namespace Global.NFE.NFeRoute

    ''' <summary>
    ''' Sends and manages the NF-e of table cNFE through the tax authority's NF-e 2.00 services,
    ''' signing with the certificate of the invoice's filial. Each call leaves the reply's text in
    ''' Retorno (the CC-e in retCartaCorrecao); the files it writes go under Caminho.
    ''' </summary>
    Public Class NFeRoute

        ''' <summary>
        ''' Namespace of every message built here. The root elements declare it as the default, so
        ''' the services and the schema in Validar see their children in it too.
        ''' </summary>
        Private Const NS As String = "http://www.portalfiscal.inf.br/nfe"
        ''' <summary>
        ''' Schema file loaded by Validar on each call. An NF-e is only signed and sent when this
        ''' file loads and the document validates against it.
        ''' </summary>
        Private Const SchemaNFe As String = "C:\Program Files\Valmeno\NFe\Schemas\nfe_v2.00.xsd"
        ' The program emits in one series.
        Private Const Serie As Integer = 1

        ''' <summary>
        ''' Folder that GerarXML, CancelaNFe, CartaNFe, Inutilizar and Distribuir write their files
        ''' into. It starts as the program's base folder and can be set before a call.
        ''' </summary>
        Public Caminho As String = AppDomain.CurrentDomain.BaseDirectory
        ''' <summary>
        ''' Reply text or error message of the last GerarXML, ConsultaSituacao, CancelaNFe,
        ''' Inutilizar or Distribuir. Each of them clears it first.
        ''' </summary>
        Public Retorno As String = ""
        ''' <summary>
        ''' CartaNFe writes its reply here instead of in Retorno, so sending a letter leaves Retorno
        ''' as it was.
        ''' </summary>
        Public retCartaCorrecao As String = ""

        ''' <summary>
        ''' Every query and update of this class goes through this one DB instance, which opens a
        ''' connection per call.
        ''' </summary>
        Private ReadOnly db As New Banco.DB
        ''' <summary>
        ''' Invariant culture for the XML's decimals and for parsing reply dates. A machine with a
        ''' comma decimal separator still writes "1.5000", not "1,5000".
        ''' </summary>
        Private ReadOnly en As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>
        ''' Builds the NF-e of the cNFE row, validates it, signs it, sends it in a lot and asks for
        ''' the lot's result; the key and protocol go to cNFE, the reply's text to Retorno.
        ''' </summary>
        Public Sub GerarXML(ByVal nfeCodigo As Integer)
            ' Cleared first so that a text left by an earlier call does not survive when this call
            ' ends early.
            Retorno = ""
            Try
                ' Joins the invoice to its client, nature, filial, the filial's city and state.
                ' The destination city comes from a LEFT JOIN on city name and state letters; when
                ' no city matches, destCodMun is null.
                Dim sql As String = "SELECT nfeNumero, nfeDataEmissao, nfeDataSaida, nfeEndereco, nfeEnderecoNumero, nfeCidade, SiglaUF, " &
                    " cliRazaoSocial, cliCnpjcpf, natDescricao, filCNPJ, filRazaoSocial, filNome, filEndereco, filNumero, filBairro, " &
                    " filCEP, filIE, filNumeroSerie, filTPEmiss, Ambiente, CidadeFilial.cidCodIBGE as filCodMun, " &
                    " CidadeFilial.cidDescricao as filMun, CidadeFilial.estCodigo as filUF, estCodigoIBGE, CidadeDest.cidCodIBGE as destCodMun " &
                    " FROM cNFE INNER JOIN cCliente ON cNFE.cliCodigo = cCliente.cliCodigo " &
                    " INNER JOIN cNFeNatureza ON cNFE.natCodigo = cNFeNatureza.natCodigo " &
                    " INNER JOIN cFilial ON cNFE.filCodigo = cFilial.filCodigo " &
                    " INNER JOIN cCidade CidadeFilial ON cFilial.cidCodigo = CidadeFilial.cidCodigo " &
                    " INNER JOIN cEstado ON CidadeFilial.estCodigo = cEstado.estCodigo " &
                    " LEFT JOIN cCidade CidadeDest ON CidadeDest.cidDescricao = cNFE.nfeCidade AND CidadeDest.estCodigo = SiglaUF " &
                    " WHERE nfeCodigo = @nfeCodigo"
                ' Linha returns Nothing when no row comes back (a missing join partner drops it
                ' too). That case ends the call with a message instead of an exception.
                Dim n As DataRow = Linha(sql, New SqlParameter("@nfeCodigo", nfeCodigo))
                If n Is Nothing Then
                    Retorno = "NF-e não encontrada"
                    Exit Sub
                End If
                ' Items in iteCodigo order. Their position in this order becomes nItem.
                Dim itens As New DataSet
                db.ExecutaSelect("SELECT iteCodigoProduto, iteDescricao, iteNCM, iteCFOP, iteUnidade, iteQuantidade, iteValorUnitario, iteValorTotal " &
                                 " FROM cNFeItens WHERE nfeCodigo = @nfeCodigo ORDER BY iteCodigo", New SqlParameter("@nfeCodigo", nfeCodigo)).Fill(itens)

                ' With no stored emission date the current clock is used, both for yyMM in the key
                ' and for dEmi.
                Dim emissao As Date = If(IsDBNull(n("nfeDataEmissao")), Now, CDate(n("nfeDataEmissao")))
                Dim cnpj As String = removeFormatacao(n("filCNPJ").ToString)
                ' An empty or null emission type falls back to "1". The same value goes into the
                ' key and into tpEmis, so the two agree.
                Dim tpEmis As String = If(n("filTPEmiss").ToString = "", "1", n("filTPEmiss").ToString)
                ' cNF is the emitter's random code of the key.
                Dim cNF As String = RandomNumber(99999999, 1).ToString("00000000")
                ' Key digits: state code, emission year and month, CNPJ, model 55, series in 3
                ' digits, number in 9 digits, emission type and cNF. With a 2-digit state code and
                ' a 14-digit CNPJ this is 43 digits; number 123 gives "000000123" and series 1
                ' gives "001".
                Dim chave As String = n("estCodigoIBGE").ToString & emissao.ToString("yyMM") & cnpj & "55" & Serie.ToString("000") &
                    CLng(n("nfeNumero")).ToString("000000000") & tpEmis & cNF
                ' modulo11 yields the check digit of those digits. Appended, it forms the access
                ' key used for the file name, the Id and the cNFE row.
                Dim cDV As Integer = modulo11(chave)
                chave &= cDV.ToString

                ' The unsigned NF-e goes to NFe<key>.xml. Assinado later reads the signed copy
                ' written beside it.
                Dim arquivo As String = Path.Combine(Caminho, "NFe" & chave & ".xml")
                Dim vTotal As Decimal = 0
                ' UTF-8 without a byte order mark. XmlWriter escapes the texts it writes, so names
                ' or addresses with & or < stay valid XML.
                Using w As XmlWriter = XmlWriter.Create(arquivo, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                    ' Only the root carries the namespace. Children written without one fall under
                    ' it as the default namespace.
                    w.WriteStartElement("NFe", NS)
                    w.WriteStartElement("infNFe")
                    w.WriteAttributeString("versao", "2.00")
                    w.WriteAttributeString("Id", "NFe" & chave)
                    w.WriteStartElement("ide")
                    ' cUF and cNF repeat parts of the key, so they must come from the same values
                    ' used to build it.
                    w.WriteElementString("cUF", n("estCodigoIBGE").ToString)
                    w.WriteElementString("cNF", cNF)
                    w.WriteElementString("natOp", n("natDescricao").ToString)
                    w.WriteElementString("indPag", "0")
                    w.WriteElementString("mod", "55")
                    w.WriteElementString("serie", Serie.ToString)
                    ' The number is unpadded here, while inside the key it is padded to 9 digits.
                    w.WriteElementString("nNF", CLng(n("nfeNumero")).ToString)
                    w.WriteElementString("dEmi", emissao.ToString("yyyy-MM-dd"))
                    ' dSaiEnt is written only when a departure date is stored; otherwise the
                    ' element is omitted.
                    If Not IsDBNull(n("nfeDataSaida")) Then w.WriteElementString("dSaiEnt", CDate(n("nfeDataSaida")).ToString("yyyy-MM-dd"))
                    w.WriteElementString("tpNF", "1")
                    w.WriteElementString("cMunFG", n("filCodMun").ToString)
                    w.WriteElementString("tpImp", "1")
                    w.WriteElementString("tpEmis", tpEmis)
                    w.WriteElementString("cDV", cDV.ToString)
                    ' Ambiente gives the same environment value that the later receipt query
                    ' sends.
                    w.WriteElementString("tpAmb", Ambiente(n))
                    w.WriteElementString("finNFe", "1")
                    w.WriteElementString("procEmi", "0")
                    w.WriteElementString("verProc", "Emissor")
                    w.WriteEndElement()
                    w.WriteStartElement("emit")
                    ' The same digits-only CNPJ string that went into the key.
                    w.WriteElementString("CNPJ", cnpj)
                    w.WriteElementString("xNome", n("filRazaoSocial").ToString)
                    w.WriteElementString("xFant", n("filNome").ToString)
                    w.WriteStartElement("enderEmit")
                    w.WriteElementString("xLgr", n("filEndereco").ToString)
                    w.WriteElementString("nro", n("filNumero").ToString)
                    w.WriteElementString("xBairro", n("filBairro").ToString)
                    w.WriteElementString("cMun", n("filCodMun").ToString)
                    w.WriteElementString("xMun", n("filMun").ToString)
                    w.WriteElementString("UF", n("filUF").ToString)
                    w.WriteElementString("CEP", removeFormatacao(n("filCEP").ToString))
                    w.WriteEndElement()
                    w.WriteElementString("IE", removeFormatacao(n("filIE").ToString))
                    w.WriteElementString("CRT", "1")
                    w.WriteEndElement()
                    w.WriteStartElement("dest")
                    ' A document of 11 digits is written as CPF; any other length is written as
                    ' CNPJ.
                    Dim doc As String = removeFormatacao(n("cliCnpjcpf").ToString)
                    w.WriteElementString(If(doc.Length = 11, "CPF", "CNPJ"), doc)
                    w.WriteElementString("xNome", n("cliRazaoSocial").ToString)
                    w.WriteStartElement("enderDest")
                    w.WriteElementString("xLgr", n("nfeEndereco").ToString)
                    w.WriteElementString("nro", n("nfeEnderecoNumero").ToString)
                    ' From the LEFT JOIN. A city name not found in cCidade produces an empty cMun
                    ' element, since a null's ToString is "".
                    w.WriteElementString("cMun", n("destCodMun").ToString)
                    w.WriteElementString("xMun", n("nfeCidade").ToString)
                    w.WriteElementString("UF", n("SiglaUF").ToString)
                    w.WriteEndElement()
                    w.WriteElementString("IE", "")
                    w.WriteEndElement()
                    Dim i As Integer = 0
                    For Each it As DataRow In itens.Tables(0).Rows
                        i += 1
                        ' Running total of the item values, written later as both vProd and vNF.
                        ' Items of 10.50 and 4.25 give "14.75".
                        vTotal += CDec(it("iteValorTotal"))
                        w.WriteStartElement("det")
                        w.WriteAttributeString("nItem", i.ToString)
                        w.WriteStartElement("prod")
                        w.WriteElementString("cProd", it("iteCodigoProduto").ToString)
                        w.WriteElementString("cEAN", "")
                        w.WriteElementString("xProd", it("iteDescricao").ToString)
                        w.WriteElementString("NCM", it("iteNCM").ToString)
                        w.WriteElementString("CFOP", it("iteCFOP").ToString)
                        w.WriteElementString("uCom", it("iteUnidade").ToString)
                        ' Quantities use 4 decimals and unit prices 10, with "." from the
                        ' invariant culture. A quantity of 2.5 becomes "2.5000".
                        w.WriteElementString("qCom", CDec(it("iteQuantidade")).ToString("0.0000", en))
                        w.WriteElementString("vUnCom", CDec(it("iteValorUnitario")).ToString("0.0000000000", en))
                        w.WriteElementString("vProd", CDec(it("iteValorTotal")).ToString("0.00", en))
                        w.WriteElementString("cEANTrib", "")
                        w.WriteElementString("uTrib", it("iteUnidade").ToString)
                        w.WriteElementString("qTrib", CDec(it("iteQuantidade")).ToString("0.0000", en))
                        w.WriteElementString("vUnTrib", CDec(it("iteValorUnitario")).ToString("0.0000000000", en))
                        w.WriteElementString("indTot", "1")
                        w.WriteEndElement()
                        ' Simples Nacional without ICMS credit, PIS and COFINS not levied.
                        w.WriteStartElement("imposto")
                        w.WriteStartElement("ICMS")
                        w.WriteStartElement("ICMSSN102")
                        w.WriteElementString("orig", "0")
                        w.WriteElementString("CSOSN", "102")
                        w.WriteEndElement()
                        w.WriteEndElement()
                        w.WriteStartElement("PIS")
                        w.WriteStartElement("PISNT")
                        w.WriteElementString("CST", "07")
                        w.WriteEndElement()
                        w.WriteEndElement()
                        w.WriteStartElement("COFINS")
                        w.WriteStartElement("COFINSNT")
                        w.WriteElementString("CST", "07")
                        w.WriteEndElement()
                        w.WriteEndElement()
                        w.WriteEndElement()
                        w.WriteEndElement()
                    Next
                    w.WriteStartElement("total")
                    w.WriteStartElement("ICMSTot")
                    ' Tax totals stay at zero, matching the per-item taxes written above. Only
                    ' vProd and vNF carry the summed value.
                    For Each campo As String In {"vBC", "vICMS", "vBCST", "vST"}
                        w.WriteElementString(campo, "0.00")
                    Next
                    w.WriteElementString("vProd", vTotal.ToString("0.00", en))
                    For Each campo As String In {"vFrete", "vSeg", "vDesc", "vII", "vIPI", "vPIS", "vCOFINS", "vOutro"}
                        w.WriteElementString(campo, "0.00")
                    Next
                    ' vNF equals vProd because freight, insurance, discount and the other values
                    ' are all written as zero.
                    w.WriteElementString("vNF", vTotal.ToString("0.00", en))
                    w.WriteEndElement()
                    w.WriteEndElement()
                    w.WriteStartElement("transp")
                    w.WriteElementString("modFrete", "9")
                    w.WriteEndElement()
                    w.WriteEndElement()
                    w.WriteEndElement()
                End Using

                ' The key is kept from the start; the protocol stays empty until one is given.
                Gravar(nfeCodigo, chave, "")

                ' Validates the file just written. Any message stops the call before signing or
                ' sending, with the key already stored in cNFE.
                Dim validacao As String = Validar(arquivo)
                If validacao <> "" Then
                    Retorno = "Erro ao Validar a NFe: " & validacao
                    Exit Sub
                End If

                ' The certificate is picked by the filial's stored serial number. The same
                ' certificate signs the NF-e and authenticates both service calls.
                Dim cert As X509Certificate2 = CertificadoDigital.SelecionarCertificado(n("filNumeroSerie").ToString)
                ' Signs infNFe and loads the signed file with its whitespace kept, so the signed
                ' content is not altered.
                Dim nfe As XmlDocument = Assinado(arquivo, cert, "infNFe")

                ' The lot uses the invoice code as idLote, and the signed NF-e becomes its only
                ' child.
                Dim lote As New XmlDocument
                lote.LoadXml("<enviNFe xmlns=""" & NS & """ versao=""2.00""><idLote>" & nfeCodigo & "</idLote></enviNFe>")
                ' ImportNode copies the signed element into the lot's document, because a node
                ' from another document cannot be appended directly.
                lote.DocumentElement.AppendChild(lote.ImportNode(nfe.DocumentElement, True))

                ' Forces TLS 1.2 before the first call. The setting is process-wide, so later
                ' calls of the other methods in the same process use it too.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                Dim recepcao As New Global.TorteRix.Recepcao2.NfeRecepcao2
                ' Header with the emitter's state code and layout 2.00. The certificate added next
                ' is presented on the HTTPS connection.
                recepcao.nfeCabecMsgValue = New Global.TorteRix.Recepcao2.nfeCabecMsg With {.cUF = n("estCodigoIBGE").ToString, .versaoDados = "2.00"}
                recepcao.ClientCertificates.Add(cert)
                Dim retLote As XmlNode = recepcao.nfeRecepcaoLote2(lote.DocumentElement)
                ' The lot reply's text is stored first, so it remains in Retorno when no later
                ' reply replaces it.
                Retorno = Texto(retLote, "xMotivo")
                ' Only cStat 103 comes with a receipt number. Any other status ends the call here
                ' with that reply's text.
                If Texto(retLote, "cStat") <> "103" Then Exit Sub

                ' The lot is received: its result is asked by the receipt; while it is still in
                ' processing (105) the received lot's text stays in Retorno.
                Dim cons As New XmlDocument
                ' The receipt query uses the filial's environment and the nRec taken from the lot
                ' reply.
                cons.LoadXml("<consReciNFe xmlns=""" & NS & """ versao=""2.00""><tpAmb>" & Ambiente(n) & "</tpAmb><nRec>" & Texto(retLote, "nRec") & "</nRec></consReciNFe>")
                Dim retRecepcao As New Global.TorteRix.RetRecepcao2.NfeRetRecepcao2
                retRecepcao.nfeCabecMsgValue = New Global.TorteRix.RetRecepcao2.nfeCabecMsg With {.cUF = n("estCodigoIBGE").ToString, .versaoDados = "2.00"}
                retRecepcao.ClientCertificates.Add(cert)
                Dim ret As XmlNode = Nothing
                ' Up to three queries, each after a one-second wait. The loop stops at the first
                ' reply whose cStat is not 105.
                For tentativa As Integer = 1 To 3
                    Threading.Thread.Sleep(1000)
                    ret = retRecepcao.nfeRetRecepcao2(cons.DocumentElement)
                    If Texto(ret, "cStat") <> "105" Then Exit For
                Next
                ' infProt is searched at any depth of the last reply. A Nothing reply gives
                ' Nothing here, not an exception.
                Dim prot As XmlNode = No(ret, "infProt")
                If prot IsNot Nothing Then
                    Retorno = Texto(prot, "xMotivo")
                    ' The protocol is stored under the same key. If infProt has no nProt, Texto
                    ' gives "" and the protocol stays empty.
                    Gravar(nfeCodigo, chave, Texto(prot, "nProt"))
                ElseIf Texto(ret, "cStat") <> "105" Then
                    ' A final reply without infProt replaces Retorno with its own xMotivo.
                    Retorno = Texto(ret, "xMotivo")
                End If
            Catch ex As Exception
                ' Any failure, whether database, file, schema, certificate or service, ends up in
                ' Retorno as its message.
                Retorno = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Asks the situation of the invoice by its stored key.
        ''' </summary>
        Public Sub ConsultaSituacao(ByVal nfeCodigo As Integer)
            Retorno = ""
            Try
                ' Nota throws when the invoice is missing, so that case reaches the catch and its
                ' message lands in Retorno.
                Dim n As DataRow = Nota(nfeCodigo)
                Dim cons As New XmlDocument
                ' Uses the key stored by GerarXML. This query uses layout 2.01 in both the message
                ' and the header.
                cons.LoadXml("<consSitNFe xmlns=""" & NS & """ versao=""2.01""><tpAmb>" & Ambiente(n) & "</tpAmb><xServ>CONSULTAR</xServ><chNFe>" & n("nfeChave").ToString & "</chNFe></consSitNFe>")
                Dim consulta As New Global.TorteRix.Consulta2.NfeConsulta2
                consulta.nfeCabecMsgValue = New Global.TorteRix.Consulta2.nfeCabecMsg With {.cUF = n("estCodigoIBGE").ToString, .versaoDados = "2.01"}
                consulta.ClientCertificates.Add(CertificadoDigital.SelecionarCertificado(n("filNumeroSerie").ToString))
                ' The query is sent unsigned, with the certificate only on the connection. Only
                ' the reply's xMotivo is kept.
                Retorno = Texto(consulta.nfeConsultaNF2(cons.DocumentElement), "xMotivo")
            Catch ex As Exception
                Retorno = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Cancels the invoice with its stored protocol and justification.
        ''' </summary>
        Public Sub CancelaNFe(ByVal nfeCodigo As Integer)
            Retorno = ""
            Try
                Dim n As DataRow = Nota(nfeCodigo)
                Dim chave As String = n("nfeChave").ToString
                Dim canc As New XmlDocument
                ' The Id is "ID" plus the key, on the element Assinado signs. The protocol is the
                ' one GerarXML stored.
                canc.LoadXml("<cancNFe xmlns=""" & NS & """ versao=""2.00""><infCanc Id=""ID" & chave & """><tpAmb>" & Ambiente(n) & "</tpAmb>" &
                             "<xServ>CANCELAR</xServ><chNFe>" & chave & "</chNFe><nProt>" & n("nfeProtocolo").ToString & "</nProt><xJust></xJust></infCanc></cancNFe>")
                ' The justification is set through InnerText after parsing, so characters such as
                ' & or < are escaped instead of breaking LoadXml.
                canc.GetElementsByTagName("xJust")(0).InnerText = n("nfeJustificativa").ToString
                Dim arquivo As String = Path.Combine(Caminho, "Canc" & chave & ".xml")
                ' Saved to Canc<key>.xml because Assinado works from a file path.
                canc.Save(arquivo)
                Dim cert As X509Certificate2 = CertificadoDigital.SelecionarCertificado(n("filNumeroSerie").ToString)
                Dim cancelamento As New Global.TorteRix.Cancelamento2.NfeCancelamento2
                cancelamento.nfeCabecMsgValue = New Global.TorteRix.Cancelamento2.nfeCabecMsg With {.cUF = n("estCodigoIBGE").ToString, .versaoDados = "2.00"}
                cancelamento.ClientCertificates.Add(cert)
                ' Signs infCanc, sends the signed document and keeps the reply's xMotivo. Nothing
                ' is written back to cNFE.
                Retorno = Texto(cancelamento.nfeCancelamentoNF2(Assinado(arquivo, cert, "infCanc").DocumentElement), "xMotivo")
            Catch ex As Exception
                Retorno = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Sends the invoice's correction letter picked in the grid (Geral.CodCarta), when not yet
        ''' transmitted, as a CC-e event and records the reply on the letter.
        ''' </summary>
        Public Sub CartaNFe(ByVal nfeCodigo As Integer)
            ' Only retCartaCorrecao is cleared; Retorno keeps whatever an earlier call left there.
            retCartaCorrecao = ""
            Try
                Dim n As DataRow = Nota(nfeCodigo)
                ' Only the letter picked in the grid, belonging to this invoice and not yet
                ' transmitted (a null flag counts as not transmitted). CodCarta is narrowed to
                ' Integer for the parameter.
                Dim carta As DataRow = Linha("SELECT carCodigo, Seq, Valor FROM cCartaCorrecaoNFe WHERE nfeCodigo = @nfeCodigo AND carCodigo = @carCodigo AND isnull(transmitida, 0) = 0",
                                             New SqlParameter("@nfeCodigo", nfeCodigo), New SqlParameter("@carCodigo", CInt(Geral.CodCarta)))
                If carta Is Nothing Then
                    retCartaCorrecao = "Nenhuma carta de correção a transmitir"
                    Exit Sub
                End If
                Dim chave As String = n("nfeChave").ToString
                ' The sequence goes into the Id with two digits and into nSeqEvento unpadded, so
                ' Seq 1 gives "01" and "1".
                Dim seq As Integer = CInt(carta("Seq"))
                Dim ev As New XmlDocument
                ' The event Id is "ID", the type 110110, the key and the two-digit sequence.
                ' dhEvento is the current local time with its UTC offset.
                ev.LoadXml("<evento xmlns=""" & NS & """ versao=""1.00""><infEvento Id=""ID110110" & chave & seq.ToString("00") & """>" &
                           "<cOrgao>" & n("estCodigoIBGE").ToString & "</cOrgao><tpAmb>" & Ambiente(n) & "</tpAmb><CNPJ>" & removeFormatacao(n("filCNPJ").ToString) & "</CNPJ>" &
                           "<chNFe>" & chave & "</chNFe><dhEvento>" & DateTimeOffset.Now.ToString("yyyy-MM-dd'T'HH:mm:sszzz") & "</dhEvento><tpEvento>110110</tpEvento>" &
                           "<nSeqEvento>" & seq & "</nSeqEvento><verEvento>1.00</verEvento><detEvento versao=""1.00""><descEvento>Carta de Correcao</descEvento>" &
                           "<xCorrecao></xCorrecao><xCondUso>A Carta de Correcao e disciplinada pelo paragrafo 1o-A do art. 7o do Convenio S/N, de 15 de dezembro de 1970 e pode ser utilizada para regularizacao de erro ocorrido na emissao de documento fiscal, desde que o erro nao esteja relacionado com: I - as variaveis que determinam o valor do imposto tais como: base de calculo, aliquota, diferenca de preco, quantidade, valor da operacao ou da prestacao; II - a correcao de dados cadastrais que implique mudanca do remetente ou do destinatario; III - a data de emissao ou de saida.</xCondUso>" &
                           "</detEvento></infEvento></evento>")
                ' The correction text goes in through InnerText, so it is escaped rather than
                ' parsed as markup.
                ev.GetElementsByTagName("xCorrecao")(0).InnerText = carta("Valor").ToString
                ' The two-digit sequence in the file name gives each letter of the same invoice
                ' its own file.
                Dim arquivo As String = Path.Combine(Caminho, "CCe" & chave & seq.ToString("00") & ".xml")
                ev.Save(arquivo)
                Dim cert As X509Certificate2 = CertificadoDigital.SelecionarCertificado(n("filNumeroSerie").ToString)
                Dim env As New XmlDocument
                ' The letter's code becomes idLote, and the signed event is appended as the
                ' batch's single child.
                env.LoadXml("<envEvento xmlns=""" & NS & """ versao=""1.00""><idLote>" & carta("carCodigo").ToString & "</idLote></envEvento>")
                env.DocumentElement.AppendChild(env.ImportNode(Assinado(arquivo, cert, "infEvento").DocumentElement, True))

                Dim recepcao As New Global.TorteRix.RecepcaoEvento.RecepcaoEvento
                recepcao.nfeCabecMsgValue = New Global.TorteRix.RecepcaoEvento.nfeCabecMsg With {.cUF = n("estCodigoIBGE").ToString, .versaoDados = "1.00"}
                recepcao.ClientCertificates.Add(cert)
                Dim ret As XmlNode = recepcao.nfeRecepcaoEvento(env.DocumentElement)
                ' The reply holds the event's result in an infEvento. When none is found, the
                ' whole reply is read instead, so a rejected batch still yields its xMotivo and
                ' cStat.
                Dim inf As XmlNode = No(ret, "infEvento")
                If inf Is Nothing Then inf = ret
                retCartaCorrecao = Texto(inf, "xMotivo")
                Dim cStat As String = Texto(inf, "cStat")
                ' Statuses 135 and 136 are treated as registered. Only then is the letter marked
                ' transmitted, with its date and protocol.
                If cStat = "135" Or cStat = "136" Then
                    Dim dhReg As DateTimeOffset
                    ' The registration time comes from dhRegEvento in the invariant culture. When
                    ' it is missing or unreadable, the current time is used; either way it is
                    ' stored as local time.
                    If Not DateTimeOffset.TryParse(Texto(inf, "dhRegEvento"), en, DateTimeStyles.None, dhReg) Then dhReg = DateTimeOffset.Now
                    db.ExecutaComando("UPDATE cCartaCorrecaoNFe SET transmitida = 1, DataAutorizacao = @data, Retorno = @retorno, Protocolo = @protocolo WHERE carCodigo = @carCodigo",
                                      New SqlParameter("@data", dhReg.LocalDateTime), New SqlParameter("@retorno", retCartaCorrecao),
                                      New SqlParameter("@protocolo", Texto(inf, "nProt")), New SqlParameter("@carCodigo", CInt(carta("carCodigo"))))
                Else
                    ' Any other status only stores the reply text. transmitida stays unset, so the
                    ' letter can be sent again.
                    db.ExecutaComando("UPDATE cCartaCorrecaoNFe SET Retorno = @retorno WHERE carCodigo = @carCodigo",
                                      New SqlParameter("@retorno", retCartaCorrecao), New SqlParameter("@carCodigo", CInt(carta("carCodigo"))))
                End If
            Catch ex As Exception
                ' Errors go to retCartaCorrecao, including Nota's invoice-not-found message.
                retCartaCorrecao = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Voids the number range of the cInutilizar row and records the reply on it.
        ''' </summary>
        Public Sub Inutilizar(ByVal inuCodigo As Integer)
            Retorno = ""
            Try
                ' The voiding row joined to its filial, city and state, for the CNPJ, certificate,
                ' environment and state code.
                Dim n As DataRow = Linha("SELECT inuInicio, inuFim, inuJustificativa, filCNPJ, filNumeroSerie, Ambiente, estCodigoIBGE FROM cInutilizar " &
                                         " INNER JOIN cFilial ON cInutilizar.filCodigo = cFilial.filCodigo " &
                                         " INNER JOIN cCidade ON cFilial.cidCodigo = cCidade.cidCodigo " &
                                         " INNER JOIN cEstado ON cCidade.estCodigo = cEstado.estCodigo WHERE inuCodigo = @inuCodigo",
                                         New SqlParameter("@inuCodigo", inuCodigo))
                If n Is Nothing Then
                    Retorno = "Inutilização não encontrada"
                    Exit Sub
                End If
                Dim cnpj As String = removeFormatacao(n("filCNPJ").ToString)
                ' The year in the Id and in ano comes from the current clock, not from the row.
                Dim ano As String = Now.ToString("yy")
                Dim inicio As Long = CLng(n("inuInicio")), fim As Long = CLng(n("inuFim"))
                Dim inut As New XmlDocument
                ' The Id is "ID", state code, two-digit year, CNPJ, model 55, series "001", then
                ' both range ends padded to 9 digits. Numbers 5 to 7 end it with
                ' "000000005000000007"; nNFIni and nNFFin carry them unpadded.
                inut.LoadXml("<inutNFe xmlns=""" & NS & """ versao=""2.00""><infInut Id=""ID" & n("estCodigoIBGE").ToString & ano & cnpj & "55" & Serie.ToString("000") &
                             inicio.ToString("000000000") & fim.ToString("000000000") & """><tpAmb>" & Ambiente(n) & "</tpAmb><xServ>INUTILIZAR</xServ>" &
                             "<cUF>" & n("estCodigoIBGE").ToString & "</cUF><ano>" & ano & "</ano><CNPJ>" & cnpj & "</CNPJ><mod>55</mod><serie>" & Serie & "</serie>" &
                             "<nNFIni>" & inicio & "</nNFIni><nNFFin>" & fim & "</nNFFin><xJust></xJust></infInut></inutNFe>")
                ' Set through InnerText so the justification is escaped instead of being parsed by
                ' LoadXml.
                inut.GetElementsByTagName("xJust")(0).InnerText = n("inuJustificativa").ToString
                Dim arquivo As String = Path.Combine(Caminho, "Inut" & inuCodigo & ".xml")
                ' Saved to Inut<code>.xml because Assinado signs from a file path.
                inut.Save(arquivo)
                Dim cert As X509Certificate2 = CertificadoDigital.SelecionarCertificado(n("filNumeroSerie").ToString)
                Dim inutilizacao As New Global.TorteRix.Inutilizacao2.NfeInutilizacao2
                inutilizacao.nfeCabecMsgValue = New Global.TorteRix.Inutilizacao2.nfeCabecMsg With {.cUF = n("estCodigoIBGE").ToString, .versaoDados = "2.00"}
                inutilizacao.ClientCertificates.Add(cert)
                ' Signs infInut and sends the signed document.
                Dim ret As XmlNode = inutilizacao.nfeInutilizacaoNF2(Assinado(arquivo, cert, "infInut").DocumentElement)
                Retorno = Texto(ret, "xMotivo")
                ' Status 102 is treated as the range being voided. The row is then marked
                ' authorized with date, reply text, protocol and receipt time.
                If Texto(ret, "cStat") = "102" Then
                    Dim recebido As DateTimeOffset
                    If Not DateTimeOffset.TryParse(Texto(ret, "dhRecbto"), en, DateTimeStyles.None, recebido) Then recebido = DateTimeOffset.Now
                    ' dhRecbto is stored twice: parsed into inuData and as raw text in inuRecibo.
                    db.ExecutaComando("UPDATE cInutilizar SET inuAutorizado = 1, inuData = @data, msgRetorno = @retorno, inuProtocolo = @protocolo, inuRecibo = @recibo WHERE inuCodigo = @inuCodigo",
                                      New SqlParameter("@data", recebido.LocalDateTime), New SqlParameter("@retorno", Retorno), New SqlParameter("@protocolo", Texto(ret, "nProt")),
                                      New SqlParameter("@recibo", Texto(ret, "dhRecbto")), New SqlParameter("@inuCodigo", inuCodigo))
                Else
                    ' Any other status only records the reply text, leaving inuAutorizado
                    ' unchanged.
                    db.ExecutaComando("UPDATE cInutilizar SET msgRetorno = @retorno WHERE inuCodigo = @inuCodigo",
                                      New SqlParameter("@retorno", Retorno), New SqlParameter("@inuCodigo", inuCodigo))
                End If
            Catch ex As Exception
                Retorno = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Asks for the documents addressed to the filial's CNPJ and keeps each one under Caminho.
        ''' </summary>
        Public Sub Distribuir(ByVal filCodigo As Integer)
            Retorno = ""
            Try
                Dim n As DataRow = Linha("SELECT filCNPJ, filNumeroSerie, Ambiente, estCodigoIBGE FROM cFilial " &
                                         " INNER JOIN cCidade ON cFilial.cidCodigo = cCidade.cidCodigo " &
                                         " INNER JOIN cEstado ON cCidade.estCodigo = cEstado.estCodigo WHERE filCodigo = @filCodigo",
                                         New SqlParameter("@filCodigo", filCodigo))
                If n Is Nothing Then
                    Retorno = "Filial não encontrada"
                    Exit Sub
                End If
                Dim dist As New XmlDocument
                ' Every call asks from NSU zero. No last NSU is read or stored, so the same
                ' documents can come back on later calls.
                dist.LoadXml("<distDFeInt xmlns=""" & NS & """ versao=""1.01""><tpAmb>" & Ambiente(n) & "</tpAmb><cUFAutor>" & n("estCodigoIBGE").ToString & "</cUFAutor>" &
                             "<CNPJ>" & removeFormatacao(n("filCNPJ").ToString) & "</CNPJ><distNSU><ultNSU>000000000000000</ultNSU></distNSU></distDFeInt>")
                Dim distribuicao As New Global.TorteRix.br.gov.fazenda.nfe.www1.NFeDistribuicaoDFe
                ' No SOAP header is set on this client; only the certificate is added before the
                ' call.
                distribuicao.ClientCertificates.Add(CertificadoDigital.SelecionarCertificado(n("filNumeroSerie").ToString))
                Dim ret As XmlNode = distribuicao.nfeDistDFeInteresse(dist.DocumentElement)
                Retorno = Texto(ret, "xMotivo")
                ' Every docZip element at any depth, whatever its namespace prefix.
                For Each docZip As XmlNode In ret.SelectNodes("//*[local-name()='docZip']")
                    ' Each docZip holds base64 text of gzip-compressed XML, decoded and
                    ' decompressed straight into DFe<NSU>.xml. File.Create overwrites an earlier
                    ' file with the same NSU.
                    Using zip As New GZipStream(New MemoryStream(Convert.FromBase64String(docZip.InnerText)), CompressionMode.Decompress),
                          arquivo As FileStream = File.Create(Path.Combine(Caminho, "DFe" & docZip.Attributes("NSU").Value & ".xml"))
                        zip.CopyTo(arquivo)
                    End Using
                Next
            Catch ex As Exception
                Retorno = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' The invoice with its filial's certificate, environment and state code.
        ''' </summary>
        Private Function Nota(ByVal nfeCodigo As Integer) As DataRow
            ' The key, protocol and justification read here are those GerarXML and the screens
            ' stored on cNFE.
            Dim n As DataRow = Linha("SELECT nfeChave, nfeProtocolo, nfeJustificativa, filCNPJ, filNumeroSerie, Ambiente, estCodigoIBGE FROM cNFE " &
                                     " INNER JOIN cFilial ON cNFE.filCodigo = cFilial.filCodigo " &
                                     " INNER JOIN cCidade ON cFilial.cidCodigo = cCidade.cidCodigo " &
                                     " INNER JOIN cEstado ON cCidade.estCodigo = cEstado.estCodigo WHERE nfeCodigo = @nfeCodigo",
                                     New SqlParameter("@nfeCodigo", nfeCodigo))
            ' A missing invoice becomes an exception, so each caller's catch reports it as text.
            If n Is Nothing Then Throw New Exception("NF-e não encontrada")
            Return n
        End Function

        ''' <summary>
        ''' Runs the query and returns only its first row, or Nothing when there is none; further
        ''' rows are ignored.
        ''' </summary>
        Private Function Linha(ByVal sql As String, ByVal ParamArray parametros() As SqlParameter) As DataRow
            Dim ds As New DataSet
            ' Fill opens and closes the connection by itself.
            db.ExecutaSelect(sql, parametros).Fill(ds)
            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0).Rows(0)
        End Function

        ''' <summary>
        ''' Overwrites key and protocol together. GerarXML calls it first with an empty protocol and
        ''' again with the granted one.
        ''' </summary>
        Private Sub Gravar(ByVal nfeCodigo As Integer, ByVal chave As String, ByVal protocolo As String)
            db.ExecutaComando("UPDATE cNFE SET nfeChave = @chave, nfeProtocolo = @protocolo WHERE nfeCodigo = @nfeCodigo",
                              New SqlParameter("@chave", chave), New SqlParameter("@protocolo", protocolo), New SqlParameter("@nfeCodigo", nfeCodigo))
        End Sub

        ''' <summary>
        ''' The filial's environment (1 production, 2 homologação); homologação when not set.
        ''' </summary>
        Private Shared Function Ambiente(ByVal n As DataRow) As String
            ' A null Ambiente also gives "2", because the ToString of DBNull is "".
            Return If(n("Ambiente").ToString = "", "2", n("Ambiente").ToString)
        End Function

        ''' <summary>
        ''' Signs the element of the file and returns the signed document as written.
        ''' </summary>
        Private Shared Function Assinado(ByVal arquivo As String, ByVal cert As X509Certificate2, ByVal tag As String) As XmlDocument
            ' Signs the element named by tag. The signed copy is then expected beside the input
            ' file, under the name built below.
            CertificadoDigital.AssinarCarta(arquivo, cert, "", tag, 0)
            ' PreserveWhitespace keeps the signed text exactly as written, so the document sent
            ' matches what was signed.
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            ' Mid drops the last four characters, the ".xml", so Canc<key>.xml becomes
            ' Canc<key>_Assinado.xml.
            doc.Load(Mid(arquivo, 1, Len(arquivo) - 4) & "_Assinado.xml")
            Return doc
        End Function

        ''' <summary>
        ''' Validates the file against the NF-e schema; "" when valid, else the validation text.
        ''' </summary>
        Private Shared Function Validar(ByVal arquivo As String) As String
            Dim erro As String = ""
            Dim cfg As New XmlReaderSettings With {.ValidationType = ValidationType.Schema}
            cfg.Schemas.Add(NS, SchemaNFe)
            ' Each validation event overwrites erro, so only the last message is reported.
            AddHandler cfg.ValidationEventHandler, Sub(s, e) erro = e.Message
            Try
                Using r As XmlReader = XmlReader.Create(arquivo, cfg)
                    ' Reading to the end is what runs the validation over every node.
                    Do While r.Read()
                    Loop
                End Using
            Catch ex As Exception
                ' A file or schema that cannot be loaded or parsed is reported in the same way as
                ' a validation message.
                erro = ex.Message
            End Try
            If erro = "" Then Return ""
            ' A non-empty message is framed between a heading and an end marker with line breaks;
            ' GerarXML adds its own prefix.
            Return "Resultado da validação " & vbCrLf & vbCrLf & erro & vbCrLf & "...Fim da validação"
        End Function

        ''' <summary>
        ''' Returns the first element, in document order, with that local name at any depth (raiz
        ''' itself included), ignoring namespaces. Returns Nothing for a null root or no match.
        ''' </summary>
        Private Shared Function No(ByVal raiz As XmlNode, ByVal nome As String) As XmlNode
            If raiz Is Nothing Then Return Nothing
            ' The name is placed into the XPath as given, so callers pass plain element names such
            ' as "cStat".
            Return raiz.SelectSingleNode("descendant-or-self::*[local-name()='" & nome & "']")
        End Function

        Private Shared Function Texto(ByVal raiz As XmlNode, ByVal nome As String) As String
            Dim n As XmlNode = No(raiz, nome)
            ' Returns "" instead of Nothing for a missing node, so comparisons like <> "103" need
            ' no null check.
            Return If(n Is Nothing, "", n.InnerText)
        End Function

    End Class

End Namespace

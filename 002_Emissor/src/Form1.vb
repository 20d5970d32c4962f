' Drives the issuing of Brazilian electronic invoices (NF-e) from one Windows form. It reads
' invoice, customer, branch, correction-letter and number-voiding rows through Banco.DB
' (ExecutaSelect returns an adapter that fills a DataSet; ExecutaComando runs updates). It passes
' an invoice code to an NFeRoute object to send, query, cancel, correct, void or distribute. The
' text that comes back in Retorno is written to cNFE.msgRetorno and mapped onto nfeStatus codes
' 0–5, whose labels come from the CASE in the loader queries. Form1_Load turns the first
' command-line argument into a mode, and several modes end the process when they finish.
' Geral.CodFilial and Geral.CodCarta carry the current branch and correction letter between
' methods.
Imports NFE
Imports System

Public Class Form1
    ''' <summary>
    ''' Refuses to send when the shown status is one of the two labels the loader CASE gives for
    ''' codes 1 and 2. txtStatus therefore has to be loaded first, by MostraCliente or
    ''' MostraClienteNFe. Form1_Load also goes through this handler, so an argument-driven run gets
    ''' the same check.
    ''' </summary>
    Private Sub btnGerar_Click(sender As Object, e As EventArgs) Handles btnGerar.Click
        txtResultado.Text = ""
        If txtStatus.Text = "Autorizado o uso" Or txtStatus.Text = "Impresso DANFE" Then
            txtResultado.Text = "NF-e já Autorizada!!! Consulte a Situação para mais informações sobre sua autenticidade."
        Else
            Gerar()
        End If
    End Sub


    ''' <summary>
    ''' Allocates a number when the invoice has none and transmits through NFeRoute.GerarXML. It
    ''' then branches on the returned text to set nfeStatus and msgRetorno, and optionally exits the
    ''' process.
    ''' </summary>
    Sub Gerar()

        Dim Route As New NFE.NFeRoute.NFeRoute

        ' Only this method sets Caminho; the other NFeRoute instances in this form are used
        ' without it.
        Route.Caminho = Application.StartupPath

        Dim sRetorno As String
        Dim Numero As String
        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        ' Numero is a String that starts as "0". The later "> 0" test compares it as a number,
        ' which VB does by converting the text.
        Numero = 0

        ' A number of "0" means none has been allocated yet. The next number is the highest
        ' nfeNumero of the branch in txtCodFilial plus one. For example, if branch 3's highest
        ' number is 1520, this invoice's row receives 1521, which is also shown in txtNumero.
        If txtNumero.Text = "0" Then

            SQL = " select max(nfeNumero)+1 as NumNovo FROM cNFE WHERE filCodigo=" & Val(txtCodFilial.Text)

            dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

            dadosAdapter.Fill(dadosDataSet)

            ' The aggregate query yields a single row, so the loop just copies that row's NumNovo.
            For i = 0 To dadosDataSet.Tables(0).Rows.Count - 1
                Numero = dadosDataSet.Tables(0).Rows(i).Item("numNovo").ToString
            Next

            If Numero > 0 Then

                SQL = "UPDATE cNFE set nfeNumero = " & Numero & " WHERE nfeCodigo=" & Val(txtCodigo.Text)
                BancoDeDados.ExecutaComando(SQL)
                txtNumero.Text = Numero

            End If

            ' The same DataSet is filled again after transmission and then read through Rows(0).
            ' Emptying it here makes that row the protocol/key row rather than this number row.
            dadosDataSet.Clear()

        End If

        ' The outcome of GerarXML is read only from Route.Retorno; every branch below matches its
        ' exact wording.
        Route.GerarXML(txtCodigo.Text)
        sRetorno = Route.Retorno
        ' The "!!!" suffix means each comparison below includes it. For example, a Retorno of
        ' "Autorizado o uso da NF-e" becomes "Autorizado o uso da NF-e!!!" and takes the first
        ' branch.
        txtResultado.Text = sRetorno & "!!!"

        ' On authorization the row moves to status 1, and its nfeChave and nfeProtocolo are read
        ' back for display. Rows(0) requires the row for txtCodigo to exist. Only this outcome
        ' centers the text.
        If txtResultado.Text = "Autorizado o uso da NF-e!!!" Then
            txtResultado.TextAlign = HorizontalAlignment.Center
            SQL = "UPDATE cNFE set nfeStatus=1 WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)

            SQL = " SELECT nfeProtocolo, nfeChave FROM cNFe WHERE nfeCodigo = " & Val(txtCodigo.Text)

            dadosAdapter = BancoDeDados.ExecutaSelect(SQL)
            dadosAdapter.Fill(dadosDataSet)
            txtChaveAcesso.Text = dadosDataSet.Tables(0).Rows(0).Item("nfeChave")
            txtProtocolo.Text = dadosDataSet.Tables(0).Rows(0).Item("nfeProtocolo")

        ElseIf txtResultado.Text = "Lote recebido com sucesso!!!" Then
            txtResultado.TextAlign = HorizontalAlignment.Left
            SQL = "UPDATE cNFE set nfeStatus=0, msgRetorno = '" & Replace(sRetorno, "'", "''") & "'"
            SQL += " WHERE nfeCodigo = " & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
            ConsultarSituacao()


        ElseIf txtResultado.Text = "Rejeição: Soma do valor das parcelas difere do Valor Líquido da Fatura!!!" Then
            txtResultado.TextAlign = HorizontalAlignment.Left
            txtResultado.Text = sRetorno
            SQL = "UPDATE cNFE set nfeStatus=0, msgRetorno = '" & Replace(sRetorno, "'", "''") & "'"
            SQL += " WHERE nfeCodigo = " & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)

        ElseIf txtResultado.Text = "Erro ao Validar a NFe: Resultado da validação " & vbCrLf & vbCrLf & "O valor do elemento 'http://www.portalfiscal.inf.br/nfe:tPag' é inválido de acordo com seu tipo de dados." & vbCrLf & "...Fim da validação!!!" Then
            txtResultado.TextAlign = HorizontalAlignment.Left
            txtResultado.Text = sRetorno
        ElseIf txtResultado.Text = "Certificado digital não encontrado!!!" Then
            txtResultado.TextAlign = HorizontalAlignment.Left
            txtResultado.Text = sRetorno
        Else
            txtResultado.TextAlign = HorizontalAlignment.Left
            SQL = "UPDATE cNFE set nfeStatus=4, msgRetorno = '" & Replace(sRetorno, "'", "''") & "'"
            SQL += " WHERE nfeCodigo = " & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)

            SQL = " SELECT nfeProtocolo, nfeChave FROM cNFe WHERE nfeCodigo = " & Val(txtCodigo.Text)

            dadosAdapter = BancoDeDados.ExecutaSelect(SQL)
            dadosAdapter.Fill(dadosDataSet)
            txtChaveAcesso.Text = dadosDataSet.Tables(0).Rows(0).Item("nfeChave")
            txtProtocolo.Text = dadosDataSet.Tables(0).Rows(0).Item("nfeProtocolo")
        End If

        ' End terminates the process right away. It applies in argument-driven runs, where chkSair
        ' starts checked, and whenever the user has ticked it.
        If chkSair.Checked = True Then
            End
        End If

    End Sub

    ''' <summary>
    ''' Loads one invoice by nfeCodigo, joined to its customer, into the form's fields and sets
    ''' Geral.CodFilial from the row. When a number is present, it reveals the action controls and
    ''' resizes the form to the 804×337 working layout.
    ''' </summary>
    Public Sub MostraCliente()

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        Dim EChave As String = ""
        Dim EProtoc As String = ""
        Dim EStatus As String = ""

        SQL = "select cliRazaoSocial, cliCnpjcpf, nfeNumero, "
        SQL += " filCodigo, nfeDataCadastro, nfeDataEmissao, nfeDataSaida, "
        ' isnull turns a missing key or protocol into 0 instead of NULL. CStr below would fail on
        ' a DBNull, so this keeps it from doing so.
        SQL += " isnull(nfeChave, 0) as nfeChave, isnull(nfeProtocolo,0) as nfeProtocolo, "
        ' The status labels produced here are the exact strings btnGerar_Click tests. A code
        ' outside 0–5 gives a NULL Status.
        SQL += " CASE WHEN nfeStatus = 0 THEN 'Em digitação' "
        SQL += " WHEN nfeStatus = 1 THEN 'Autorizado o uso' "
        SQL += " WHEN nfeStatus = 2 THEN 'Impresso DANFE' "
        SQL += " WHEN nfeStatus = 3 THEN 'Cancelado'        "
        SQL += " WHEN nfeStatus = 4 THEN 'Rejeitada' "
        SQL += " When nfeStatus = 5 Then 'Inutilizada' END As Status, "
        SQL += " nfeEndereco + ', ' + nfeEnderecoNumero as Endereco , "
        SQL += " nfeCidade + ' - ' + SiglaUF as Cidade FROM cNFE "
        ' Val of an empty or non-numeric code is 0, so the query still runs and just finds
        ' nothing.
        SQL += " INNER JOIN cCliente on cNFE.cliCodigo = cCliente.cliCodigo WHERE nfeCodigo=" & Val(txtCodigo.Text)
        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)
        ' The query has already run by this point; the check only decides whether the results are
        ' copied into the form.
        If txtCodigo.Text <> "" Then

            If dadosDataSet.Tables(0).Rows.Count > 0 Then

                Geral.CodFilial = CLng(dadosDataSet.Tables(0).Rows(0).Item("filCodigo"))
                EChave = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeChave"))
                If EChave <> "" Then
                    txtChaveAcesso.Text = EChave
                Else
                    txtChaveAcesso.Text = ""
                End If
                EProtoc = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeProtocolo"))
                If EProtoc <> "" Then
                    txtProtocolo.Text = EProtoc
                Else
                    txtProtocolo.Text = ""
                End If

                txtNumero.Text = dadosDataSet.Tables(0).Rows(0).Item("nfeNumero")
                txtCliente.Text = dadosDataSet.Tables(0).Rows(0).Item("cliRazaoSocial")
                TxtCNPJ.Text = dadosDataSet.Tables(0).Rows(0).Item("cliCnpjcpf")
                txtEndereco.Text = dadosDataSet.Tables(0).Rows(0).Item("Endereco")
                txtCidade.Text = dadosDataSet.Tables(0).Rows(0).Item("Cidade")
                txtDataCadastro.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeDataCadastro"))
                txtDataSaida.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeDataSaida"))
                txtDataEmissao.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeDataEmissao"))
                txtStatus.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("Status"))
                ' An 11-digit document is labelled CPF (an individual); any other length is
                ' labelled CNPJ (a company, normally 14 digits).
                If Len(TxtCNPJ.Text) = 11 Then
                    Label6.Text = "CPF"
                Else
                    Label6.Text = "CNPJ"
                End If
                txtResultado.Text = ""
            End If

            dadosDataSet.Clear()
        End If

        ' When no row is found, txtNumero keeps whatever it held before, so this test can still
        ' pass from an earlier invoice.
        If txtNumero.Text <> "" Then

            cmdConsultaSituacao.Visible = True
            btnGerar.Visible = True
            btnCancelar.Visible = True
            btnCartaCorrecao.Visible = True
            txtCorrecao.Visible = True
            chkSair.Visible = True

            Label2.Visible = True
            txtResultado.Visible = True

            ' Points the branch combo at the branch just read from the invoice.
            ComboFilial.SelectedValue = Geral.CodFilial

            Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
            Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
            ' 337 is the collapsed height that cmdAbrirCarta_Click toggles against to show or hide
            ' the letter grid.
            Me.Height = 337
            Me.Width = 804

        End If

    End Sub

    ''' <summary>
    ''' Works like MostraCliente but can search by invoice number within a branch. It writes the
    ''' found nfeCodigo into txtCodigo and locks the customer fields.
    ''' </summary>
    Public Sub MostraClienteNFe()

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()
        Dim i As Integer
        Dim Codigo As String

        Dim EChave As String = ""
        Dim EProtoc As String = ""
        Dim EStatus As String = ""

        Codigo = 0

        SQL = "select nfeCodigo, cliRazaoSocial, cliCnpjcpf, nfeNumero, "
        SQL += " filCodigo, nfeDataCadastro, nfeDataEmissao, nfeDataSaida, "
        SQL += " nfeChave, nfeProtocolo, "
        SQL += " CASE WHEN nfeStatus = 0 THEN 'Em digitação' "
        SQL += " WHEN nfeStatus = 1 THEN 'Autorizado o uso' "
        SQL += " WHEN nfeStatus = 2 THEN 'Impresso DANFE' "
        SQL += " WHEN nfeStatus = 3 THEN 'Cancelado'        "
        SQL += " WHEN nfeStatus = 4 THEN 'Rejeitada' "
        SQL += " When nfeStatus = 5 Then 'Inutilizada' END As Status, "
        SQL += " nfeEndereco + ', ' + nfeEnderecoNumero as Endereco , "
        SQL += " nfeCidade + ' - ' + SiglaUF as Cidade FROM cNFE "
        SQL += " INNER JOIN cCliente on cNFE.cliCodigo = cCliente.cliCodigo"

        ' A positive number searches by number and branch. For example, number 1521 with branch 3
        ' gives "WHERE nfenumero = 1521 AND filCodigo = 3". Otherwise the search falls back to the
        ' code in txtCodigo.
        If Val(txtNumero.Text) > 0 Then

            SQL += " WHERE nfenumero = " & Val(txtNumero.Text)
            SQL += " AND filCodigo = " & Val(txtCodFilial.Text)


        Else

            SQL += " WHERE nfeCodigo = " & Val(txtCodigo.Text)

        End If

        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)
        ' The guard tests txtNumero, the search box, rather than the code.
        If txtNumero.Text <> "" Then

            If dadosDataSet.Tables(0).Rows.Count > 0 Then

                Geral.CodFilial = CLng(dadosDataSet.Tables(0).Rows(0).Item("filCodigo"))
                txtNumero.Text = dadosDataSet.Tables(0).Rows(0).Item("nfeNumero")

                ' With several matches, txtCodigo takes the last row's nfeCodigo while every other
                ' field comes from the first row.
                For i = 0 To dadosDataSet.Tables(0).Rows.Count - 1
                    Codigo = dadosDataSet.Tables(0).Rows(i).Item("nfeCodigo").ToString
                Next

                txtCodigo.Text = Codigo

                txtCliente.Text = dadosDataSet.Tables(0).Rows(0).Item("cliRazaoSocial")
                txtCliente.Enabled = False

                TxtCNPJ.Text = dadosDataSet.Tables(0).Rows(0).Item("cliCnpjcpf")
                TxtCNPJ.Enabled = False

                txtEndereco.Text = dadosDataSet.Tables(0).Rows(0).Item("Endereco")
                txtEndereco.Enabled = False

                txtCidade.Text = dadosDataSet.Tables(0).Rows(0).Item("Cidade")
                txtDataCadastro.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeDataCadastro"))
                txtDataSaida.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeDataSaida"))
                txtDataEmissao.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeDataEmissao"))

                txtCidade.Enabled = False
                ' nfeChave and nfeProtocolo are not wrapped in isnull here. ToString turns a
                ' DBNull into an empty string, which the test then treats as "no key".
                EChave = dadosDataSet.Tables(0).Rows(0).Item("nfeChave").ToString
                If EChave <> "" Then
                    txtChaveAcesso.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeChave"))
                Else
                    txtChaveAcesso.Text = ""
                End If
                EProtoc = dadosDataSet.Tables(0).Rows(0).Item("nfeProtocolo").ToString
                If EProtoc <> "" Then
                    txtProtocolo.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("nfeProtocolo"))
                Else
                    txtProtocolo.Text = ""
                End If
                txtStatus.Text = CStr(dadosDataSet.Tables(0).Rows(0).Item("Status"))
                If Len(TxtCNPJ.Text) = 11 Then
                    Label6.Text = "CPF"
                Else
                    Label6.Text = "CNPJ"
                End If
                txtResultado.Text = ""

            End If

        End If

        ' Unlike MostraCliente, this does not select the invoice's branch in ComboFilial.
        If txtNumero.Text <> "" Then

            cmdConsultaSituacao.Visible = True
            btnGerar.Visible = True
            btnCancelar.Visible = True
            btnCartaCorrecao.Visible = True
            txtCorrecao.Visible = True
            chkSair.Visible = True

            Label2.Visible = True
            txtResultado.Visible = True

            Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
            Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
            Me.Height = 337
            Me.Width = 804

        End If

    End Sub

    ''' <summary>
    ''' Limits the branch combo to the single branch in Geral.CodFilial. It then runs the same query
    ''' again to reload Geral.CodFilial from that branch's row.
    ''' </summary>
    Public Sub MostraFilial()

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        SQL = "select filCodigo, filSigla FROM cFilial "
        ' Geral.CodFilial is concatenated as it stands. The CLIENTECA mode of Form1_Load sets it
        ' just before calling this.
        SQL += " WHERE filCodigo = " & Geral.CodFilial
        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)

        With (ComboFilial)

            .DisplayMember = "filSigla"
            .ValueMember = "filCodigo"
            .DataSource = dadosDataSet.Tables(0)
            .DropDownStyle = ComboBoxStyle.DropDown
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .AutoCompleteSource = AutoCompleteSource.ListItems

        End With

        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        ' A data set of its own, so the Clear below leaves the combo's table as it is.
        dadosDataSet = New DataSet()
        dadosAdapter.Fill(dadosDataSet)
        ' If the branch is not found, Geral.CodFilial keeps its previous value.
        If dadosDataSet.Tables(0).Rows.Count > 0 Then

            Geral.CodFilial = CLng(dadosDataSet.Tables(0).Rows(0).Item("filCodigo"))

        End If
        dadosDataSet.Clear()
        ' The action controls and the 804×337 layout appear only when an invoice number is already
        ' shown.
        If txtNumero.Text <> "" Then
            cmdConsultaSituacao.Visible = True
            btnGerar.Visible = True
            btnCancelar.Visible = True
            btnCartaCorrecao.Visible = True
            txtCorrecao.Visible = True
            chkSair.Visible = True

            Label2.Visible = True
            txtResultado.Visible = True

            ComboFilial.SelectedValue = Geral.CodFilial

            Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
            Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
            Me.Height = 337
            Me.Width = 804
        End If
    End Sub

    ''' <summary>
    ''' Loads the text of the correction letter picked in Grid, identified by Geral.CodCarta and
    ''' this invoice's code, into txtCorrecao. It then enables the send button.
    ''' </summary>
    Public Sub MostraCarta()

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        SQL = ""
        SQL += " SELECT carCodigo, Seq, Data, Case when transmitida=1 then 'Sim' Else 'Não' End, Valor "
        SQL += " FROM cCartaCorrecaoNFe WHERE nfeCodigo = " & Val(txtCodigo.Text)
        SQL += " AND carCodigo = " & Geral.CodCarta
        SQL += " order by Seq desc"

        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)

        If txtCodigoCarta.Text <> "" Then
            ' Rows(0) requires a matching letter. A table exists after Fill whether or not it has
            ' rows, so this test does not check for that.
            If dadosDataSet.Tables.Count > 0 Then

                txtCorrecao.Text = dadosDataSet.Tables(0).Rows(0).Item("Valor")

            End If
            btnCartaCorrecao.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Loads the justification of the voiding record picked in GridInu into
    ''' txtJustificativaInutilizacao and enables its send button.
    ''' </summary>
    Public Sub MostraInutilizacao()

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        SQL = ""
        SQL += " SELECT inuCodigo as Codigo, inuInicio as Inicio, inuFim as Final, "
        SQL += "  inuData as Data, "
        SQL += " Case when inuAutorizado=1 then 'Sim' Else 'Não' End as Transmitida, inuJustificativa as Justificativa "
        SQL += " FROM cInutilizar WHERE inuCodigo = " & Val(txtCodInutilizacao.Text)
        ' ORDER BY may use the column alias Codigo defined in this SELECT.
        SQL += " order by codigo desc"

        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)

        If txtCodInutilizacao.Text <> "" Then
            If dadosDataSet.Tables.Count > 0 Then

                txtJustificativaInutilizacao.Text = dadosDataSet.Tables(0).Rows(0).Item("Justificativa")

            End If
            BtnAutorizarInutilizacao.Enabled = True
        End If

    End Sub

    Private Sub cmdConsultaSituacao_Click(sender As Object, e As EventArgs) Handles cmdConsultaSituacao.Click
        ConsultarSituacao()
    End Sub

    ''' <summary>
    ''' Asks NFeRoute for the invoice's current situation, stores the reply in msgRetorno with
    ''' quotes removed, and maps it onto nfeStatus and txtStatus. Gerar calls it right after a batch
    ''' is accepted.
    ''' </summary>
    Sub ConsultarSituacao()

        txtResultado.Text = ""

        Dim Route As New NFE.NFeRoute.NFeRoute

        ' CInt requires txtCodigo to hold a number; an empty box raises an error here.
        Route.ConsultaSituacao(CInt(txtCodigo.Text))

        txtResultado.Text = Route.Retorno

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        ' Here single quotes are stripped; Gerar doubles them instead.
        SQL = "UPDATE cNFE set msgRetorno='" & Replace(txtResultado.Text, "'", "") & "' WHERE nfeCodigo=" & Val(txtCodigo.Text)
        BancoDeDados.ExecutaComando(SQL)

        ' Every reply other than the exact authorization text, a cancellation included, first sets
        ' status 4. For example, "Cancelamento de NF-e homologado" writes 4 here, then the If
        ' below writes 3 and shows "Cancelada".
        If txtResultado.Text <> "Autorizado o uso da NF-e" Then

            SQL = "UPDATE cNFE set nfeStatus=4  WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
            txtStatus.Text = "Rejeitado"


        ElseIf txtResultado.Text = "Autorizado o uso da NF-e" Then

            SQL = "UPDATE cNFE set nfeStatus=1  WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
            ' This label matches the guard in btnGerar_Click, so after this the invoice cannot be
            ' sent again from the form.
            txtStatus.Text = "Autorizado o uso"

        ElseIf txtResultado.Text = "Cancelamento de NF-e homologado" Then
            SQL = "UPDATE cNFE set nfeStatus=3  WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
        End If

        If txtResultado.Text = "Cancelamento de NF-e homologado" Then
            SQL = "UPDATE cNFE set nfeStatus=3  WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
            txtStatus.Text = "Cancelada"
        End If
    End Sub

    ''' <summary>
    ''' Runs the same msgRetorno and nfeStatus mapping as ConsultarSituacao on the Retorno of a
    ''' newly created NFeRoute. No route method is called before Retorno is read.
    ''' </summary>
    Sub ConsultarStatus()

        txtResultado.Text = ""

        Dim Route As New NFE.NFeRoute.NFeRoute

        txtResultado.Text = Route.Retorno

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        SQL = "UPDATE cNFE set msgRetorno='" & Replace(txtResultado.Text, "'", "") & "' WHERE nfeCodigo=" & Val(txtCodigo.Text)
        BancoDeDados.ExecutaComando(SQL)

        If txtResultado.Text <> "Autorizado o uso da NF-e" Then

            SQL = "UPDATE cNFE set nfeStatus=4  WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
            txtStatus.Text = "Rejeitado"


        ElseIf txtResultado.Text = "Autorizado o uso da NF-e" Then

            SQL = "UPDATE cNFE set nfeStatus=1  WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
            txtStatus.Text = "Autorizado o uso"

        ElseIf txtResultado.Text = "Cancelamento de NF-e homologado" Then
            SQL = "UPDATE cNFE set nfeStatus=3  WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
        End If

        If txtResultado.Text = "Cancelamento de NF-e homologado" Then
            SQL = "UPDATE cNFE set nfeStatus=3  WHERE nfeCodigo=" & Val(txtCodigo.Text)
            BancoDeDados.ExecutaComando(SQL)
            txtStatus.Text = "Cancelada"
        End If

    End Sub

    ''' <summary>
    ''' Writes the current result text and the justification held in txtResultado.Tag to the invoice
    ''' row, then calls CancelaNFe. nfeStatus is not changed here. Status 3 is set by
    ''' ConsultarSituacao when it sees the cancellation text.
    ''' </summary>
    Public Sub Cancelar()

        Dim Route As New NFE.NFeRoute.NFeRoute
        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()

        ' CStr of an unset Tag (Nothing) gives an empty string, so the justification is saved
        ' empty rather than failing.
        SQL = "UPDATE cNFE set msgRetorno='" & Replace(txtResultado.Text, "'", "") & "', nfeJustificativa = '" & Replace(CStr(txtResultado.Tag), "'", "''") & "' WHERE nfeCodigo=" & Val(txtCodigo.Text)

        BancoDeDados.ExecutaComando(SQL)

        Route.CancelaNFe(CInt(txtCodigo.Text))

        txtResultado.Text = Route.Retorno

    End Sub

    ''' <summary>
    ''' Sends the correction letter for the current invoice and stores the route's reply in
    ''' msgRetorno. It then reads that letter's return text, protocol and authorization date to
    ''' build the final message.
    ''' </summary>
    Public Sub Carta()

        Dim Route As New NFE.NFeRoute.NFeRoute

        Route.CartaNFe(CInt(txtCodigo.Text))

        txtResultado.Text = Route.retCartaCorrecao

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        SQL = "UPDATE cNFE set msgRetorno='" & Replace(txtResultado.Text, "'", "") & "' WHERE nfeCodigo=" & Val(txtCodigo.Text)
        BancoDeDados.ExecutaComando(SQL)

        SQL = " SELECT DataAutorizacao, Retorno, Protocolo FROM cCartaCorrecaoNFe WHERE nfeCodigo = " & Val(txtCodigo.Text)
        SQL += " AND carCodigo = @carta"

        ' The letter code goes in as an SQL parameter; the invoice code is concatenated.
        dadosAdapter = BancoDeDados.ExecutaSelect(SQL, New SqlClient.SqlParameter("@carta", Geral.CodCarta))

        dadosAdapter.Fill(dadosDataSet)
        ' The text finally shown is rebuilt from the cCartaCorrecaoNFe row of the letter sent
        ' (Geral.CodCarta), replacing retCartaCorrecao, which is kept only in msgRetorno.
        txtResultado.Text = dadosDataSet.Tables(0).Rows(0).Item("Retorno") & " Protocolo nº " & dadosDataSet.Tables(0).Rows(0).Item("Protocolo") & " Autorizada em " & dadosDataSet.Tables(0).Rows(0).Item("DataAutorizacao")

    End Sub

    ''' <summary>
    ''' Voids the number range of the record in txtCodInutilizacao. It then replaces the route's
    ''' reply with that record's message, protocol and date. Rows(0) requires the record to exist.
    ''' </summary>
    Public Sub Inutilizar()

        Dim Route As New NFE.NFeRoute.NFeRoute

        Route.Inutilizar(CInt(txtCodInutilizacao.Text))

        txtResultado.Text = Route.Retorno

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet

        SQL = " SELECT inuDAta, msgRetorno, inuProtocolo, inuRecibo "
        SQL += " FROM cInutilizar WHERE inuCodigo = " & Val(txtCodInutilizacao.Text)

        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)
        txtResultado.Text = dadosDataSet.Tables(0).Rows(0).Item("msgRetorno") & " Protocolo nº " & dadosDataSet.Tables(0).Rows(0).Item("inuProtocolo") & " Autorizada em " & dadosDataSet.Tables(0).Rows(0).Item("inuData")

    End Sub

    ''' <summary>
    ''' Runs distribution for the current branch and shows the route's reply.
    ''' </summary>
    Public Sub Distribuir()

        Dim Route As New NFE.NFeRoute.NFeRoute

        Route.Distribuir(Geral.CodFilial)

        txtResultado.Text = Route.Retorno

    End Sub

    ''' <summary>
    ''' Binds the branch combo to every branch, then reads the first command-line argument. Its
    ''' prefix chooses a mode, and the form is sized and centered according to that mode.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim tp As New ToolTip()

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        SQL = "select filCodigo, filSigla FROM cFilial "
        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)

        With (ComboFilial)

            .DisplayMember = "filSigla"
            .ValueMember = "filCodigo"
            .DataSource = dadosDataSet.Tables(0)
            .DropDownStyle = ComboBoxStyle.DropDown
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .AutoCompleteSource = AutoCompleteSource.ListItems

        End With

        ' Only the first argument is used. txtCodigo holds it raw, prefix included, until a branch
        ' below strips the prefix.
        If My.Application.CommandLineArgs.Count > 0 Then txtCodigo.Text = My.Application.CommandLineArgs(0)

        ' Val of a prefixed argument such as "CONSULTAR125" is 0, so only a purely numeric
        ' argument reaches this branch. The invoice is shown and sent at once, unless it is already
        ' authorized, and because chkSair starts checked in the designer, the process then ends.
        If Val(txtCodigo.Text) > 0 Then

            btnGerar.Visible = False
            cmdConsultaSituacao.Visible = False
            btnCartaCorrecao.Visible = False
            txtCorrecao.Visible = False
            chkSair.Visible = False
            txtCorrecao.Visible = False
            Label2.Visible = False
            txtResultado.Visible = False

            MostraCliente()
            ' Through the button's guard, so an authorized invoice is not sent again.
            btnGerar_Click(btnGerar, e)
            If chkSair.Checked = True Then
                End
            End If

        End If

        ' With no argument, the form opens compact (804×192) with the actions hidden. chkSair is
        ' unchecked so that a manual send does not end the process.
        If txtCodigo.Text = "" Then
            btnGerar.Visible = False
            cmdConsultaSituacao.Visible = False
            btnCartaCorrecao.Visible = False
            txtCorrecao.Visible = False
            chkSair.Visible = False
            txtCorrecao.Visible = False
            Label2.Visible = False
            txtResultado.Visible = False
            chkSair.Checked = False
            Me.Height = 192
            Me.Width = 804
        End If

        ' Mid compares the first nine characters and Replace then removes every occurrence of the
        ' prefix. For example, "CONSULTAR125" becomes "125", which is loaded and queried. Because
        ' chkSair is set just before its own test, this mode always ends the process.
        If Mid(txtCodigo.Text, 1, 9) = "CONSULTAR" Then

            txtCodigo.Text = Replace(txtCodigo.Text, "CONSULTAR", "")

            If Val(txtCodigo.Text) > 0 Then
                btnGerar.Visible = False
                cmdConsultaSituacao.Visible = False
                MostraCliente()
                ConsultarSituacao()
                chkSair.Checked = True

                If chkSair.Checked = True Then
                    End
                End If

            End If

        ElseIf Mid(txtCodigo.Text, 1, 9) = "CLIENTECO" Then

            txtCodigo.Text = Replace(txtCodigo.Text, "CLIENTECO", "")

            If Val(txtCodigo.Text) > 0 Then
                btnGerar.Visible = True
                cmdConsultaSituacao.Visible = True
                btnCancelar.Visible = True
                MostraCliente()

                If Geral.CodFilial > 0 Then

                    ComboFilial.SelectedValue = Geral.CodFilial

                End If

                chkSair.Checked = False

            End If

        ElseIf Mid(txtCodigo.Text, 1, 9) = "CLIENTECA" Then
            txtCodigo.Text = Replace(txtCodigo.Text, "CLIENTECA", "")
            Geral.CodFilial = Val(txtCodigo.Text)
            MostraFilial()

            If Geral.CodFilial > 0 Then

                ComboFilial.SelectedValue = Geral.CodFilial

            End If
            chkSair.Checked = False

        ElseIf Mid(txtCodigo.Text, 1, 8) = "CANCELAR" Then

            txtCodigo.Text = Replace(txtCodigo.Text, "CANCELAR", "")

            If Val(txtCodigo.Text) > 0 Then

                btnGerar.Visible = False
                cmdConsultaSituacao.Visible = False
                MostraCliente()
                ' Unlike btnCancelar_Click, this path asks for no confirmation. FormJustificativa
                ' takes the justification and runs Cancelar.
                FormJustificativa.ShowDialog()

            End If


        End If

        ' Centering comes last so that it uses whichever size the chosen mode set.
        Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
        Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2

        ' Configura o tempo que o ToolTip ficará visível caso 
        ' o cursor permaneça sobre algum objeto   
        tp.AutomaticDelay = 5000
        ' Configura o tempo que leva para o ToolTip aparecer  
        tp.InitialDelay = 1000
        ' Configura o tempo que o ToolTip aparecerá ao mover 
        ' o cursor de um objeto para outro 
        tp.ReshowDelay = 500
        ' Força o ToolTip a aparecer mesmo se o form ativo não 
        ' é o que o contém 
        tp.ShowAlways = True

        ' Configura a janela ToolTip com o texto que quiser 
        ' para cada objeto no seu formulário 

        tp.SetToolTip(txtNumero, "Digite o número da NF-e e tecle enter")
        tp.SetToolTip(btnGerar, "Clique para Autorizar a NF-e")
        tp.SetToolTip(cmdConsultaSituacao, "Clique para consultar se a NF-e está autorizada")
        tp.SetToolTip(btnProcurar, "Pesquisa NF-e")
        tp.SetToolTip(btnCancelar, "Cancela NF-e selecionada")
        tp.SetToolTip(cmdAbrirCarta, "Cria CC-e para a NF-e selecionada")

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Reloads the invoice for the typed code when the box loses focus.
    ''' </summary>
    Private Sub txtCodigo_LostFocus(sender As Object, e As EventArgs)
        MostraCliente()
        If txtNumero.Text <> "" Then
            cmdConsultaSituacao.Visible = True
            btnGerar.Visible = True
            btnCancelar.Visible = True
            btnCartaCorrecao.Visible = True
        End If
    End Sub

    Private Sub txtCodigo_TextChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub txtCliente_TextChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs)
        Form2.ShowDialog()
    End Sub

    ''' <summary>
    ''' Cancels only after a Yes. FormJustificativa opens modelessly here, so this handler returns
    ''' at once. The comparison works because MsgBoxResult.Yes and DialogResult.Yes share the value
    ''' 6.
    ''' </summary>
    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click

        Dim Resposta As MsgBoxResult

        Resposta = MessageBox.Show("Cancelar NF-e selecionada?",
                                     "Atenção!", MessageBoxButtons.YesNo)

        If Resposta = MsgBoxResult.Yes Then
            FormJustificativa.Show()
        Else


        End If

    End Sub

    ''' <summary>
    ''' The grid is reloaded after sending so that the letter's Transmitida column reflects the new
    ''' state.
    ''' </summary>
    Private Sub btnCartaCorrecao_Click(sender As Object, e As EventArgs) Handles btnCartaCorrecao.Click
        Carta()
        CarregaGrid()
    End Sub

    Private Sub btnSair_Click(sender As Object, e As EventArgs) Handles btnSair.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' When no branch is known yet, it is taken from txtCodFilial, which must then hold a number
    ''' for CLng.
    ''' </summary>
    Private Sub btnProcurar_Click(sender As Object, e As EventArgs) Handles btnProcurar.Click
        If Geral.CodFilial = 0 Then
            Geral.CodFilial = CLng(txtCodFilial.Text)
        End If
        Form2.ShowDialog()
    End Sub

    ''' <summary>
    ''' Toggles between the 337 and 456 heights to hide or reveal the letter grid. Any other height,
    ''' such as the 192 compact size, goes to 337.
    ''' </summary>
    Private Sub cmdAbrirCarta_Click(sender As Object, e As EventArgs) Handles cmdAbrirCarta.Click

        Me.Top = (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
        Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2

        CarregaGrid()

        If Me.Height = 337 Then
            Me.Height = 456
            Me.Width = 804
        Else
            Me.Height = 337
            Me.Width = 804
        End If
    End Sub

    ''' <summary>
    ''' Lists every correction letter of the current invoice, highest Seq first. The widths are set
    ''' by position, so they follow the SELECT's column order: Codigo, Seq, Data, Transmitida,
    ''' NovoValor.
    ''' </summary>
    Public Sub CarregaGrid()

        Dim SQL As String

        Dim BancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        SQL = ""
        SQL += " SELECT carCodigo as Codigo, Seq, Data, Case when transmitida=1 then 'Sim' Else 'Não' End as Transmitida, Valor as NovoValor "
        SQL += " FROM cCartaCorrecaoNFe WHERE nfeCodigo = " & Val(txtCodigo.Text)
        SQL += " order by Seq desc"

        dadosAdapter = BancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)

        Grid.DataSource = dadosDataSet.Tables(0)
        Grid.Columns(0).Width = 30
        Grid.Columns(1).Width = 40
        Grid.Columns(2).Width = 100
        Grid.Columns(3).Width = 70
        Grid.Columns(4).Width = 380

    End Sub

    ''' <summary>
    ''' Lists every voiding record, with no filter. The six widths follow the SELECT's column order.
    ''' </summary>
    Public Sub CarregaGridInut()

        Dim SQL As String

        Dim bancoDeDados As New Banco.DB()
        Dim dadosAdapter As New SqlClient.SqlDataAdapter
        Dim dadosDataSet As DataSet = New DataSet()

        SQL = ""
        SQL += " SELECT inuCodigo as Cod, inuInicio as Inicio, inuFim as Final, "
        SQL += "  inuData as Data, "
        SQL += " Case when inuAutorizado=1 then 'Sim' Else 'Não' End as Transmitida, inuJustificativa as Justificativa "
        SQL += " FROM cInutilizar "
        SQL += " order by Cod desc"

        dadosAdapter = bancoDeDados.ExecutaSelect(SQL)

        dadosAdapter.Fill(dadosDataSet)

        GridInu.DataSource = dadosDataSet.Tables(0)
        GridInu.Columns(0).Width = 30
        GridInu.Columns(1).Width = 50
        GridInu.Columns(2).Width = 50
        GridInu.Columns(3).Width = 80
        GridInu.Columns(4).Width = 70
        GridInu.Columns(5).Width = 380

    End Sub

    Private Sub Grid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles Grid.CellDoubleClick

        ' A double-click on the header row (RowIndex -1) or on an empty cell raises an error.
        ' Every following line still runs, so MostraCarta then uses whatever Geral.CodCarta
        ' already held.
        On Error Resume Next

        ' Column 0 is carCodigo, aliased Codigo in CarregaGrid.
        txtCodigoCarta.Text = Grid.Rows(e.RowIndex).Cells(0).Value
        Geral.CodCarta = CLng(Grid.Rows(e.RowIndex).Cells(0).Value)

        MostraCarta()

    End Sub

    Private Sub txtNumero_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtNumero.KeyPress

        If e.KeyChar = Convert.ToChar(Keys.Enter) Then

            ' Marking the key handled keeps the Enter keystroke from being processed further by
            ' the text box.
            e.Handled = True

            MostraClienteNFe()

        End If

    End Sub

    Private Sub ComboFilial_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboFilial.SelectedIndexChanged
        ' txtCodFilial feeds number allocation in Gerar, the number search in MostraClienteNFe,
        ' and btnProcurar_Click.
        txtCodFilial.Text = CStr(ComboFilial.SelectedValue)
    End Sub

    ''' <summary>
    ''' After a Yes, it moves the form to the top of the screen at height 591, hides the
    ''' correction-letter controls, and loads the voiding grid.
    ''' </summary>
    Private Sub btnInutilizar_Click(sender As Object, e As EventArgs) Handles btnInutilizar.Click

        Dim Resposta As MsgBoxResult

        Resposta = MessageBox.Show("Inutilizar faixa de números não utilizados?",
                                  "Atenção!", MessageBoxButtons.YesNo)

        If Resposta = MsgBoxResult.Yes Then

            Me.Top = 0
            Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
            Me.Height = 591
            cmdAbrirCarta.Visible = False
            Label7.Visible = False
            Grid.Visible = False
            btnCartaCorrecao.Visible = False
            txtCorrecao.Visible = False
            CarregaGridInut()

        Else

        End If


    End Sub

    Private Sub GridInu_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles GridInu.CellContentClick

        ' Column 0 is inuCodigo, aliased Cod in CarregaGridInut.
        txtCodInutilizacao.Text = GridInu.Rows(e.RowIndex).Cells(0).Value

        MostraInutilizacao()

    End Sub


    Private Sub BtnAutorizarInutilizacao_Click(sender As Object, e As EventArgs) Handles BtnAutorizarInutilizacao.Click

        ' Sends the voiding request, then reloads the grid so the Transmitida column updates.
        Inutilizar()
        CarregaGridInut()

    End Sub

    Private Sub btnDistribuicao_Click(sender As Object, e As EventArgs) Handles btnDistribuicao.Click

        ' Unlike the Distribuir method, this handler does not display the route's reply.
        Dim Route As New NFE.NFeRoute.NFeRoute

        Route.Distribuir(Geral.CodFilial)

    End Sub
End Class

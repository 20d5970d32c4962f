' Lists invoices from cNFE for one branch and date range, optionally narrowed to a single status,
' and hands the double-clicked invoice's code back to Form1. On load it binds the branch combo to
' cFilial, preselects the shared branch code and moves the start date back five days, then builds
' the first listing. CarregaGrid builds one SQL string from the date pickers, the shared branch
' code and the status boxes, fetches it through Banco.DB and binds the first result table to the
' grid. The search button copies the combo's choice into the shared code before reloading.
Imports NFE.Geral
Imports System.Data.SqlClient
Public Class Form2

    Private Sub Form2_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' If this changes the box's state, its CheckedChanged handler clears the other status
        ' boxes, so the first listing is filtered to status 0.
        chkDigitacao.Checked = True

        Dim dif As Integer = 5
        Dt1.Value.DayOfWeek.ToString()

        ' Moves the start back five days from whatever the picker holds while Dt2 keeps its value,
        ' so the first range spans six calendar days counting both ends.
        Dt1.Value = Dt1.Value.AddDays(-dif)
        Dt2.Value.DayOfWeek.ToString()

        Dim SQL As String
        Dim db As New Banco.DB
        Dim Adapter As New SqlDataAdapter
        Dim ds As New DataSet
        SQL = "select filCodigo, filSigla FROM cFilial "
        ' The combo is bound to the first filled table, showing filSigla and returning filCodigo
        ' as SelectedValue.
        Adapter = db.ExecutaSelect(SQL)
        Adapter.Fill(ds)

        With ComboFilial
            .DisplayMember = "filSigla"
            .ValueMember = "filCodigo"
            .DataSource = ds.Tables(0)
            ' DropDown lets the user type, and with Suggest and ListItems the typed text is
            ' matched against the listed branch abbreviations.
            .DropDownStyle = ComboBoxStyle.DropDown
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .AutoCompleteSource = AutoCompleteSource.ListItems

        End With
        ' This has to follow the binding, because SelectedValue is resolved against the bound
        ' filCodigo values.
        ComboFilial.SelectedValue = NFE.Geral.CodFilial
        CarregaGrid()

    End Sub
    ''' <summary>
    ''' Each call fills a new DataSet and binds its table, replacing the grid's previous source, so
    ''' it can be run any number of times.
    ''' </summary>
    Sub CarregaGrid()
        Dim SQL As String
        Dim db As New Banco.DB
        Dim Adapter As New SqlDataAdapter
        Dim ds As New DataSet
        Dim cont As Integer = 0
        ' The range covers whole days, from midnight of Dt1 to the last instant of Dt2 that a
        ' datetime holds, and BETWEEN includes both ends.
        Dim dtini As String = Dt1.Value.ToString("yyyy-MM-dd 00:00")
        Dim dtfin As String = Dt2.Value.ToString("yyyy-MM-dd 23:59:59.997")

        SQL = "select nfeCodigo as Codigo, nfeNumero as NumeroNFe, nfeDataCadastro as DataCadastro,"
        SQL += " filSigla as Emitente, cliRazaoSocial as RazaoSocial, nfeCPF as CPFCNPJ, natDescricao as Natureza, "
        ' The CASE turns the numeric status into a label, and a status outside 0 to 5 gives NULL
        ' in the Status column.
        SQL += " CASE WHEN nfeStatus = 0 THEN 'Em digitação' "
        SQL += " WHEN nfeStatus = 1 THEN 'Autorizado o uso' "
        SQL += " WHEN nfeStatus = 2 THEN 'Impresso DANFE' "
        SQL += " WHEN nfeStatus = 3 THEN 'Cancelado'        "
        SQL += " WHEN nfeStatus = 4 THEN 'Rejeitada' "
        SQL += " When nfeStatus = 5 Then 'Inutilizada' END As Status "
        SQL += " FROM cNFE "
        ' Inner joins leave out any invoice with no matching nature, client or branch row.
        SQL += " INNER JOIN cNFeNatureza ON cNFe.natCodigo = cNFeNatureza.natCodigo"
        SQL += " INNER JOIN cCliente ON cNFE.cliCodigo = cCliente.cliCodigo "
        SQL += " INNER JOIN cFilial ON cNFE.filCodigo = cFilial.filCodigo"
        ' The branch comes from NFE.Geral.CodFilial, not from ComboFilial. A new pick in the combo
        ' only takes effect once btnPesquisar copies it there.
        SQL += " WHERE cNFe.filCodigo = " & NFE.Geral.CodFilial
        SQL += " AND nfeDataCadastro between '" & dtini & "'"
        SQL += " AND '" & dtfin & "'"

        ' Each checked box adds one equality on nfeStatus. The boxes are not in numeric order:
        ' Rejeitada maps to 4 and Inutilizada to 5, matching the CASE labels.
        If chkAutorizadoUso.Checked Then
            SQL += " AND nfeStatus = 1  "

        End If

        If chkDigitacao.Checked Then
            SQL += " AND nfeStatus = 0  "

        End If

        If chkImpresso.Checked Then
            SQL += " AND nfeStatus =2  "

        End If
        If chkCancelada.Checked Then
            SQL += " AND nfeStatus = 3 "
        End If
        If chkInutilizada.Checked Then
            SQL += " AND nfeStatus = 5 "

        End If
        If chkRejeitada.Checked Then
            SQL += " AND nfeStatus = 4  "


        End If

        ' SQL Server accepts the select alias here, and the highest invoice numbers come first.
        SQL += " ORDER BY NumeroNFe desc "
        Adapter = db.ExecutaSelect(SQL)
        Adapter.Fill(ds)

        Grid.DataSource = ds.Tables(0)
        ' Widths are set by position and follow the select order Codigo, NumeroNFe, DataCadastro,
        ' Emitente, RazaoSocial, CPFCNPJ, Natureza, Status, so reordering the select list shifts
        ' them.
        Grid.Columns(0).Width = 50
        Grid.Columns(1).Width = 70
        Grid.Columns(2).Width = 80
        Grid.Columns(3).Width = 70
        Grid.Columns(4).Width = 330
        Grid.Columns(5).Width = 100
        Grid.Columns(6).Width = 110
        Grid.Columns(7).Width = 90

    End Sub

    Private Sub Grid_CellMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles Grid.CellMouseClick

    End Sub

    Private Sub Grid_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellDoubleClick
        ' Any error below is passed over and the next statement runs, so the form still closes.
        On Error Resume Next
        ' A header row (RowIndex -1) picks no invoice.
        If e.RowIndex < 0 Then Exit Sub
        ' Cell 0 is Codigo. It is written into the default Form1 instance before MostraCliente is
        ' called there.
        Form1.txtCodigo.Text = Grid.Rows(e.RowIndex).Cells(0).Value
        Form1.MostraCliente()
        Me.Close()
    End Sub

    Private Sub ComboFilial_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboFilial.SelectedIndexChanged

    End Sub

    Private Sub btnPesquisar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPesquisar.Click
        ' CarregaGrid reads the branch from this shared value, so it has to be set before the
        ' reload.
        ' Text that matches no branch leaves SelectedValue empty and the branch as it was.
        If ComboFilial.SelectedValue IsNot Nothing Then NFE.Geral.CodFilial = ComboFilial.SelectedValue

        ' Dates and status boxes are read directly by CarregaGrid, so only the branch needs
        ' copying first.
        CarregaGrid()
    End Sub

    ''' <summary>
    ''' A status box being checked clears the other five, so at most one stays checked. Their
    ''' clauses are joined with AND, so two checked boxes would match no row. With none checked,
    ''' every status is listed.
    ''' </summary>
    Private Sub chkRejeitada_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRejeitada.CheckedChanged
        ' Unchecking the others fires their handlers with Checked False, and they leave here, so
        ' the chain stops after one pass.
        If Not chkRejeitada.Checked Then Exit Sub
        chkDigitacao.Checked = False
        chkAutorizadoUso.Checked = False
        chkCancelada.Checked = False
        chkImpresso.Checked = False
        chkInutilizada.Checked = False
    End Sub

    Private Sub chkDigitacao_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDigitacao.CheckedChanged
        If Not chkDigitacao.Checked Then Exit Sub
        chkRejeitada.Checked = False
        chkAutorizadoUso.Checked = False
        chkCancelada.Checked = False
        chkImpresso.Checked = False
        chkInutilizada.Checked = False
    End Sub

    Private Sub chkAutorizadoUso_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutorizadoUso.CheckedChanged
        If Not chkAutorizadoUso.Checked Then Exit Sub
        chkDigitacao.Checked = False
        chkRejeitada.Checked = False
        chkCancelada.Checked = False
        chkImpresso.Checked = False
        chkInutilizada.Checked = False
    End Sub

    Private Sub chkInutilizada_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInutilizada.CheckedChanged
        If Not chkInutilizada.Checked Then Exit Sub
        chkDigitacao.Checked = False
        chkAutorizadoUso.Checked = False
        chkCancelada.Checked = False
        chkImpresso.Checked = False
        chkRejeitada.Checked = False
    End Sub

    Private Sub chkImpresso_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkImpresso.CheckedChanged
        If Not chkImpresso.Checked Then Exit Sub
        chkDigitacao.Checked = False
        chkAutorizadoUso.Checked = False
        chkCancelada.Checked = False
        chkRejeitada.Checked = False
        chkInutilizada.Checked = False
    End Sub

    Private Sub chkCancelada_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCancelada.CheckedChanged
        ' As in the other status handlers, the early exit keeps the unchecking of the other boxes
        ' from cascading.
        If Not chkCancelada.Checked Then Exit Sub
        chkDigitacao.Checked = False
        chkAutorizadoUso.Checked = False
        chkRejeitada.Checked = False
        chkImpresso.Checked = False
        chkInutilizada.Checked = False
    End Sub
End Class

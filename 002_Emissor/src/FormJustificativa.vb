''' <summary>
''' Asks the justification of the cancellation; Confirmar hands it to Form1 in txtResultado.Tag
''' and runs Form1.Cancelar, which stores it and cancels the invoice.
''' </summary>
Public Class FormJustificativa

    Private Sub btnConfirmar_Click(sender As Object, e As EventArgs) Handles btnConfirmar.Click
        Form1.txtResultado.Tag = txtJustificativa.Text
        Form1.Cancelar()
        Me.Close()
    End Sub

End Class

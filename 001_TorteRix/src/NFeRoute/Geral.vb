Namespace Global.NFE

    ''' <summary>
    ''' Values shared between the screens of the NF-e program: the current filial and the
    ''' correction letter picked in the grid. CodFilial has the type of filCodigo (int), so that
    ''' the filial combos find it as their SelectedValue.
    ''' </summary>
    Public Class Geral
        Public Shared CodFilial As Integer
        Public Shared CodCarta As Long
    End Class

End Namespace

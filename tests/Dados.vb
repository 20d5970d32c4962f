Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' What the tests read back from the database, through Banco.DB as the programs read it.
''' </summary>
Module Dados

    ''' <summary>
    ''' The first row of the query; codigo, when given, is its @codigo.
    ''' </summary>
    Function Linha(ByVal sql As String, Optional ByVal codigo As Object = Nothing) As DataRow
        Dim ds As New DataSet
        Dim parametros As SqlParameter() = If(codigo Is Nothing, {}, {New SqlParameter("@codigo", codigo)})
        Call New Banco.DB().ExecutaSelect(sql, parametros).Fill(ds)
        Return ds.Tables(0).Rows(0)
    End Function

End Module

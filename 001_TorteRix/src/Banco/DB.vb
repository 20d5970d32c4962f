Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.Banco

    ''' <summary>
    ''' The SQL Server database of the programs. Its connection string is the setting "Banco" in
    ''' the connectionStrings of the program's configuration file.
    ''' </summary>
    Public Class DB

        Private ReadOnly conexao As String = ConfigurationManager.ConnectionStrings("Banco").ConnectionString

        ''' <summary>
        ''' An adapter for the query, with its values as parameters (@name); its Fill opens the
        ''' connection and brings the rows.
        ''' </summary>
        Public Function ExecutaSelect(ByVal sql As String, ByVal ParamArray parametros() As SqlParameter) As SqlDataAdapter
            Dim da As New SqlDataAdapter(sql, conexao)
            da.SelectCommand.Parameters.AddRange(parametros)
            Return da
        End Function

        Public Sub ExecutaComando(ByVal sql As String, ByVal ParamArray parametros() As SqlParameter)
            Using cn As New SqlConnection(conexao), cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddRange(parametros)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace

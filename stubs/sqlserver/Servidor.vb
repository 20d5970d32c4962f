' Stand-in for SQL Server for this project's runs and tests: a small TDS listener on 127.0.0.1
' (port SQLSERVER_PORT, 14330 by default) for the System.Data.SqlClient of the programs. It
' answers prelogin without encryption, accepts any login, and hands each SQL batch and each
' sp_executesql call (with its parameters) to the PostgreSQL database named by PG_CONEXAO, where
' compat.sql makes the T-SQL of the code run unchanged. Results go back as COLMETADATA/ROW/DONE,
' errors as ERROR tokens.
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Threading
Imports Npgsql

Module Servidor

    Private conexaoPg As String
    ' Spelling of the names of db/*.sql (PostgreSQL gives them back in lower case).
    Private ReadOnly nomes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly colacao As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        Dim porta As Integer = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330"))
        conexaoPg = Environment.GetEnvironmentVariable("PG_CONEXAO")
        For Each pasta In args
            For Each f In Directory.GetFiles(pasta, "*.sql")
                For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(File.ReadAllText(f), "[A-Za-z_][A-Za-z0-9_]*")
                    If Not nomes.ContainsKey(m.Value) Then nomes(m.Value) = m.Value
                Next
            Next
        Next
        Dim ouvinte As New TcpListener(IPAddress.Loopback, porta)
        ouvinte.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & porta)
        Do
            Dim cliente = ouvinte.AcceptTcpClient()
            Dim t As New Thread(Sub() Atender(cliente))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Atender(cliente As TcpClient)
        Dim pg As NpgsqlConnection = Nothing
        Try
            Using cliente
                Dim s = cliente.GetStream()
                Dim tamanhoPacote As Integer = 4096
                Do
                    Dim tipo As Byte
                    Dim msg = LerMensagem(s, tipo)
                    If msg Is Nothing Then Exit Do
                    Select Case tipo
                        Case &H12
                            Enviar(s, RespostaPrelogin(), &H4, tamanhoPacote)
                        Case &H10
                            ' The packet size comes from the client's LOGIN7 request with only a
                            ' floor of 512 and no upper bound, while SQL Server keeps it between
                            ' 512 and 32767.
                            tamanhoPacote = Math.Max(512, BitConverter.ToInt32(msg, 8))
                            pg = New NpgsqlConnection(conexaoPg)
                            pg.Open()
                            Enviar(s, RespostaLogin(tamanhoPacote), &H4, tamanhoPacote)
                        Case &H1
                            Dim ini = PularCabecalhos(msg)
                            Dim sql = Encoding.Unicode.GetString(msg, ini, msg.Length - ini)
                            Enviar(s, Executar(pg, sql, New List(Of NpgsqlParameter)), &H4, tamanhoPacote)
                        Case &H3
                            Enviar(s, ExecutarRpc(pg, msg), &H4, tamanhoPacote)
                        Case Else
                            ' No other message (attention, transaction request, ...) comes from the programs.
                            Dim r As New MemoryStream
                            Erro(r, 50000, "TDS message type 0x" & tipo.ToString("X2") & " is not served by the SQL Server stand-in.")
                            Done(r, 2, 0)
                            Enviar(s, r.ToArray(), &H4, tamanhoPacote)
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("conexão: " & ex.Message)
        Finally
            If pg IsNot Nothing Then pg.Dispose()
        End Try
    End Sub

    ' ---- packets ----

    Private Function LerExato(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim lidos = 0
        While lidos < n
            Dim k = s.Read(b, lidos, n - lidos)
            If k <= 0 Then Return Nothing
            lidos += k
        End While
        Return b
    End Function

    Private Function LerMensagem(s As Stream, ByRef tipo As Byte) As Byte()
        Dim corpo As New MemoryStream
        Do
            Dim cab = LerExato(s, 8)
            If cab Is Nothing Then Return Nothing
            tipo = cab(0)
            Dim tam = cab(2) * 256 + cab(3)
            Dim dados = LerExato(s, tam - 8)
            If dados Is Nothing Then Return Nothing
            corpo.Write(dados, 0, dados.Length)
            If (cab(1) And 1) = 1 Then Return corpo.ToArray()
        Loop
    End Function

    Private Sub Enviar(s As Stream, dados As Byte(), tipo As Byte, tamanhoPacote As Integer)
        Dim pos = 0
        Dim id As Byte = 1
        Do
            Dim n = Math.Min(tamanhoPacote - 8, dados.Length - pos)
            Dim ultimo = pos + n >= dados.Length
            Dim cab As Byte() = {tipo, CByte(If(ultimo, 1, 0)), CByte((n + 8) \ 256), CByte((n + 8) Mod 256), 0, 0, id, 0}
            s.Write(cab, 0, 8)
            s.Write(dados, pos, n)
            pos += n
            id = CByte((id + 1) Mod 256)
            If ultimo Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Function PularCabecalhos(msg As Byte()) As Integer
        ' Only the length of ALL_HEADERS is read, to skip past them. Their transaction descriptor
        ' is ignored, whereas SQL Server uses it to place the request in the client's transaction.
        Return BitConverter.ToInt32(msg, 0)
    End Function

    ' ---- login ----

    Private Function RespostaPrelogin() As Byte()
        ' VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator.
        Dim r As New MemoryStream
        Dim dados As Byte() = {15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        Dim opcoes()() As Byte = {New Byte() {0, 0, 6}, New Byte() {1, 6, 1}, New Byte() {2, 7, 1}, New Byte() {3, 8, 4}, New Byte() {4, 12, 1}}
        Dim baseOff = opcoes.Length * 5 + 1
        For Each o In opcoes
            r.WriteByte(o(0))
            Dim off = baseOff + o(1)
            r.WriteByte(CByte(off \ 256)) : r.WriteByte(CByte(off Mod 256))
            r.WriteByte(0) : r.WriteByte(o(2))
        Next
        r.WriteByte(&HFF)
        r.Write(dados, 0, dados.Length)
        Return r.ToArray()
    End Function

    Private Function RespostaLogin(tamanhoPacote As Integer) As Byte()
        Dim r As New MemoryStream
        ' The database is always reported as backend, whatever the login asked for, whereas SQL
        ' Server reports the database the login actually opened.
        EnvChange(r, 1, BVarchar("backend"), BVarchar("master"))
        Dim col As New MemoryStream
        col.WriteByte(5) : col.Write(colacao, 0, 5)
        EnvChange(r, 7, col.ToArray(), New Byte() {0})
        EnvChange(r, 2, BVarchar("us_english"), BVarchar(""))
        Dim ack As New MemoryStream
        ack.WriteByte(1)
        ack.Write(New Byte() {&H74, 0, 0, 4}, 0, 4)
        Dim nome = BVarchar("Microsoft SQL Server")
        ack.Write(nome, 0, nome.Length)
        ack.Write(New Byte() {15, 0, 7, &HD0}, 0, 4)
        r.WriteByte(&HAD)
        Dim a = ack.ToArray()
        EscreverU16(r, a.Length)
        r.Write(a, 0, a.Length)
        EnvChange(r, 4, BVarchar(tamanhoPacote.ToString()), BVarchar(tamanhoPacote.ToString()))
        Done(r, 0, 0)
        Return r.ToArray()
    End Function

    Private Sub EnvChange(r As Stream, tipo As Byte, novo As Byte(), velho As Byte())
        r.WriteByte(&HE3)
        EscreverU16(r, 1 + novo.Length + velho.Length)
        r.WriteByte(tipo)
        r.Write(novo, 0, novo.Length)
        r.Write(velho, 0, velho.Length)
    End Sub

    Private Function BVarchar(t As String) As Byte()
        Dim b = Encoding.Unicode.GetBytes(t)
        Dim r(b.Length) As Byte
        r(0) = CByte(t.Length)
        Array.Copy(b, 0, r, 1, b.Length)
        Return r
    End Function

    Private Sub EscreverU16(r As Stream, v As Integer)
        r.WriteByte(CByte(v And &HFF)) : r.WriteByte(CByte((v >> 8) And &HFF))
    End Sub

    Private Sub Done(r As Stream, estado As Integer, linhas As Long, Optional comando As Integer = &HC5)
        r.WriteByte(&HFD)
        EscreverU16(r, estado)
        EscreverU16(r, comando)
        r.Write(BitConverter.GetBytes(linhas), 0, 8)
    End Sub

    Private Sub Erro(r As Stream, numero As Integer, texto As String)
        Dim c As New MemoryStream
        c.Write(BitConverter.GetBytes(numero), 0, 4)
        ' Every error carries state 1 and severity 16, and the line field written below is always
        ' 1, whereas SQL Server sends each error's own state, severity and line.
        c.WriteByte(1) : c.WriteByte(16)
        EscreverU16(c, texto.Length)
        Dim t = Encoding.Unicode.GetBytes(texto)
        c.Write(t, 0, t.Length)
        Dim srv = BVarchar("sqlserver-stand-in")
        c.Write(srv, 0, srv.Length)
        c.WriteByte(0)
        c.Write(BitConverter.GetBytes(1), 0, 4)
        r.WriteByte(&HAA)
        Dim b = c.ToArray()
        EscreverU16(r, b.Length)
        r.Write(b, 0, b.Length)
    End Sub

    ' ---- RPC: sp_executesql ----

    Private Function ExecutarRpc(pg As NpgsqlConnection, msg As Byte()) As Byte()
        Dim p = PularCabecalhos(msg)
        ' SqlClient names the procedure by its number after the marker FFFF: 10 is sp_executesql.
        Dim proc = BitConverter.ToUInt16(msg, p + 2) : p += 6
        Dim valores As New List(Of KeyValuePair(Of String, Object))
        While p < msg.Length AndAlso msg(p) <> &HFF AndAlso msg(p) <> &H80
            Dim n = msg(p) : p += 1
            Dim nome = Encoding.Unicode.GetString(msg, p, n * 2) : p += n * 2
            p += 1
            valores.Add(New KeyValuePair(Of String, Object)(nome, LerValor(msg, p)))
        End While
        ' Only sp_executesql is served. Any other procedure number, such as those of prepared
        ' statements, gets error 2812 here, though SQL Server runs them.
        If proc <> 10 Then
            Dim r As New MemoryStream
            Erro(r, 2812, "Could not find stored procedure '#" & proc & "'.")
            Done(r, 2, 0)
            Return r.ToArray()
        End If
        Dim parametros As New List(Of NpgsqlParameter)
        ' The first two values, the statement and its parameter declaration, are not passed on as
        ' parameters. The declared types are ignored and PostgreSQL infers each parameter's type
        ' from its value, unlike sp_executesql, which types the parameters by the declaration.
        For i = 2 To valores.Count - 1
            parametros.Add(New NpgsqlParameter(valores(i).Key.TrimStart("@"c), If(valores(i).Value, DBNull.Value)))
        Next
        Return Executar(pg, CStr(valores(0).Value), parametros)
    End Function

    ' The parameter types that the programs' SqlParameter values give: Integer and Long (INTN of 4
    ' and 8 bytes), String (NVARCHAR) and Date (DATETIMN of 8 bytes).
    Private Function LerValor(m As Byte(), ByRef p As Integer) As Object
        Dim tipo = m(p) : p += 1
        Select Case tipo
            Case &H26, &H6F
                p += 1
                Dim n = m(p) : p += 1
                If n = 0 Then Return Nothing
                Dim ini = p
                p += n
                If tipo = &H26 AndAlso n = 4 Then Return BitConverter.ToInt32(m, ini)
                If tipo = &H26 AndAlso n = 8 Then Return BitConverter.ToInt64(m, ini)
                If tipo = &H6F AndAlso n = 8 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, ini)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, ini + 4) * 10 / 3.0))
            Case &HE7
                p += 7 ' maximum length and collation
                Dim n = BitConverter.ToUInt16(m, p) : p += 2
                If n = &HFFFF Then Return Nothing
                p += n
                Return Encoding.Unicode.GetString(m, p - n, n)
        End Select
        Throw New NotSupportedException("tipo de parâmetro TDS 0x" & tipo.ToString("X2"))
    End Function

    ' ---- running a batch on PostgreSQL ----

    Private Function Executar(pg As NpgsqlConnection, sql As String, parametros As List(Of NpgsqlParameter)) As Byte()
        Dim r As New MemoryStream
        Dim texto = Reescrever(sql)
        Try
            Using cmd As New NpgsqlCommand(texto, pg)
                cmd.Parameters.AddRange(parametros.ToArray())
                Using leitor = cmd.ExecuteReader()
                    Do
                        If leitor.FieldCount > 0 Then
                            Dim linhas As Long = Resultado(r, leitor, sql)
                            Done(r, &H11, linhas, &HC1)
                        End If
                    Loop While leitor.NextResult()
                    Done(r, If(leitor.RecordsAffected >= 0, &H10, 0), Math.Max(0, leitor.RecordsAffected))
                End Using
            End Using
        Catch ex As PostgresException
            Erro(r, NumeroErro(ex.SqlState), ex.MessageText)
            Done(r, 2, 0)
        Catch ex As Exception
            Erro(r, 50000, ex.Message)
            Done(r, 2, 0)
        End Try
        Return r.ToArray()
    End Function

    Private Function NumeroErro(estado As String) As Integer
        Select Case estado
            Case "42601" : Return 102
            Case "42P01" : Return 208
            Case "42703" : Return 207
            Case "42883" : Return 195
            Case "23505" : Return 2627
            Case "23502" : Return 515
            Case "22P02", "22007", "22008" : Return 245
            Case "22003" : Return 8115
            Case "22012" : Return 8134
            ' A PostgreSQL error with no entry above comes back as 50000, so the programs never
            ' see SQL Server's own number for that error.
            Case Else : Return 50000
        End Select
    End Function

    ' Keeps string literals and comments; turns [name] into the lower-case name that PostgreSQL
    ' gives unquoted names.
    Private Function Reescrever(sql As String) As String
        Dim r As New StringBuilder
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            If c = "'"c Then
                Dim f = i + 1
                While f < sql.Length
                    If sql(f) = "'"c Then
                        If f + 1 < sql.Length AndAlso sql(f + 1) = "'"c Then f += 2 : Continue While
                        Exit While
                    End If
                    f += 1
                End While
                r.Append(sql, i, Math.Min(f + 1, sql.Length) - i)
                i = f + 1
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                Dim f = sql.IndexOf(ChrW(10), i)
                If f < 0 Then f = sql.Length
                r.Append(sql, i, f - i)
                i = f
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim f = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                f = If(f < 0, sql.Length, f + 2)
                r.Append(sql, i, f - i)
                i = f
            ElseIf c = "["c Then
                Dim f = sql.IndexOf("]"c, i + 1)
                If f < 0 Then f = sql.Length
                r.Append(""""c).Append(sql.Substring(i + 1, f - i - 1).ToLowerInvariant()).Append(""""c)
                i = f + 1
            Else
                r.Append(c)
                i += 1
            End If
        End While
        Return r.ToString()
    End Function

    ' ---- results ----

    Private Enum Tipo
        Bit
        Int16
        Int32
        Int64
        Real
        Dbl
        Dec
        Data
        Texto
        Binario
    End Enum

    Private Function Resultado(r As Stream, leitor As NpgsqlDataReader, sql As String) As Long
        Dim n = leitor.FieldCount
        Dim tipos(n - 1) As Tipo
        For i = 0 To n - 1
            Dim t = leitor.GetFieldType(i)
            tipos(i) = If(t Is GetType(Boolean), Tipo.Bit, If(t Is GetType(Short), Tipo.Int16, If(t Is GetType(Integer), Tipo.Int32,
                       If(t Is GetType(Long), Tipo.Int64, If(t Is GetType(Single), Tipo.Real, If(t Is GetType(Double), Tipo.Dbl,
                       If(t Is GetType(Decimal), Tipo.Dec, If(t Is GetType(DateTime), Tipo.Data, If(t Is GetType(Byte()), Tipo.Binario, Tipo.Texto)))))))))
        Next
        Dim linhas As New List(Of Object())
        While leitor.Read()
            Dim v(n - 1) As Object
            For i = 0 To n - 1
                v(i) = If(leitor.IsDBNull(i), Nothing, leitor.GetValue(i))
            Next
            linhas.Add(v)
        End While
        Dim escalas(n - 1) As Integer
        For i = 0 To n - 1
            If tipos(i) = Tipo.Dec Then
                For Each v In linhas
                    If v(i) IsNot Nothing Then escalas(i) = Math.Max(escalas(i), (Decimal.GetBits(CDec(v(i)))(3) >> 16) And &HFF)
                Next
            End If
        Next
        r.WriteByte(&H81)
        EscreverU16(r, n)
        For i = 0 To n - 1
            ' Every column is sent as nullable with user type 0, whatever the PostgreSQL column
            ' allows, whereas SQL Server sends each column's real nullability.
            r.Write(New Byte() {0, 0, 0, 0, 1, 0}, 0, 6)
            Select Case tipos(i)
                Case Tipo.Bit : r.WriteByte(&H68) : r.WriteByte(1)
                Case Tipo.Int16 : r.WriteByte(&H26) : r.WriteByte(2)
                Case Tipo.Int32 : r.WriteByte(&H26) : r.WriteByte(4)
                Case Tipo.Int64 : r.WriteByte(&H26) : r.WriteByte(8)
                Case Tipo.Real : r.WriteByte(&H6D) : r.WriteByte(4)
                Case Tipo.Dbl : r.WriteByte(&H6D) : r.WriteByte(8)
                ' Decimals always claim precision 38, with the largest scale found among the
                ' column's values, or 0 when all are null, whereas SQL Server sends the declared
                ' precision and scale.
                Case Tipo.Dec : r.WriteByte(&H6A) : r.WriteByte(17) : r.WriteByte(38) : r.WriteByte(CByte(escalas(i)))
                ' Every timestamp goes out as datetime, in three-hundredths of a second, whereas
                ' SQL Server sends a datetime2 column at its own precision.
                Case Tipo.Data : r.WriteByte(&H6F) : r.WriteByte(8)
                ' All text goes out as nvarchar(max) in the stub's fixed collation, and bytea as
                ' varbinary(max), whatever the column's declared type and length.
                Case Tipo.Texto : r.WriteByte(&HE7) : EscreverU16(r, &HFFFF) : r.Write(colacao, 0, 5)
                Case Tipo.Binario : r.WriteByte(&HA5) : EscreverU16(r, &HFFFF)
            End Select
            Dim nome = BVarchar(NomeColuna(leitor.GetName(i), sql))
            r.Write(nome, 0, nome.Length)
        Next
        For Each v In linhas
            r.WriteByte(&HD1)
            For i = 0 To n - 1
                EscreverValor(r, tipos(i), escalas(i), v(i))
            Next
        Next
        Return linhas.Count
    End Function

    ' The name as the query or db/*.sql spells it; PostgreSQL folds unquoted names to lower case.
    Private Function NomeColuna(nome As String, sql As String) As String
        If nome = "?column?" Then Return ""
        Dim palavra = RegularExpressions.Regex.Escape(nome) & "(?![A-Za-z0-9_])"
        Dim m = RegularExpressions.Regex.Match(sql, "(?<=\bas\s+)" & palavra, RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then m = RegularExpressions.Regex.Match(sql, "(?<![A-Za-z0-9_])" & palavra, RegularExpressions.RegexOptions.IgnoreCase)
        If m.Success Then Return m.Value
        Dim s As String = Nothing
        If nomes.TryGetValue(nome, s) Then Return s
        Return nome
    End Function

    Private Sub EscreverValor(r As Stream, t As Tipo, escala As Integer, v As Object)
        If v Is Nothing Then
            If t = Tipo.Texto OrElse t = Tipo.Binario Then
                r.Write(BitConverter.GetBytes(&HFFFFFFFFFFFFFFFFUL), 0, 8)
            Else
                r.WriteByte(0)
            End If
            Return
        End If
        Select Case t
            Case Tipo.Bit : r.WriteByte(1) : r.WriteByte(If(CBool(v), 1, 0))
            Case Tipo.Int16 : r.WriteByte(2) : r.Write(BitConverter.GetBytes(CShort(v)), 0, 2)
            Case Tipo.Int32 : r.WriteByte(4) : r.Write(BitConverter.GetBytes(CInt(v)), 0, 4)
            Case Tipo.Int64 : r.WriteByte(8) : r.Write(BitConverter.GetBytes(CLng(v)), 0, 8)
            Case Tipo.Real : r.WriteByte(4) : r.Write(BitConverter.GetBytes(CSng(v)), 0, 4)
            Case Tipo.Dbl : r.WriteByte(8) : r.Write(BitConverter.GetBytes(CDbl(v)), 0, 8)
            Case Tipo.Dec
                Dim d = CDec(v)
                Dim bits = Decimal.GetBits(d)
                Dim esc = (bits(3) >> 16) And &HFF
                Dim mag(12) As Byte
                Buffer.BlockCopy(bits, 0, mag, 0, 12)
                Dim inteiro = New BigInteger(mag) * BigInteger.Pow(10, escala - esc)
                Dim b = inteiro.ToByteArray()
                Dim saida(15) As Byte
                Array.Copy(b, saida, Math.Min(16, b.Length))
                r.WriteByte(17) : r.WriteByte(If(d < 0, 0, 1)) : r.Write(saida, 0, 16)
            Case Tipo.Data
                Dim d = CDate(v)
                Dim dias = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim tiques = CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                r.WriteByte(8) : r.Write(BitConverter.GetBytes(dias), 0, 4) : r.Write(BitConverter.GetBytes(tiques), 0, 4)
            Case Else
                Dim b = If(t = Tipo.Binario, CType(v, Byte()), Encoding.Unicode.GetBytes(If(TypeOf v Is String, CStr(v), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
                r.Write(BitConverter.GetBytes(CULng(b.Length)), 0, 8)
                If b.Length > 0 Then
                    r.Write(BitConverter.GetBytes(b.Length), 0, 4)
                    r.Write(b, 0, b.Length)
                End If
                r.Write(BitConverter.GetBytes(0), 0, 4)
        End Select
    End Sub

End Module

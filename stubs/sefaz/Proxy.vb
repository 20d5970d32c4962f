' Stand-in for the tax authority's (SEFAZ) web services for this project's runs and tests: an HTTP
' proxy on 127.0.0.1 that accepts CONNECT to any *.gov.br host, ends TLS there with a certificate
' for that host issued by the test CA (stubs/certificados), reads the SOAP 1.2 posts and answers
' them through Servicos.
Imports System.Collections.Concurrent
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Tasks

Module Proxy

    Private ca As X509Certificate2
    Private ReadOnly certificados As New ConcurrentDictionary(Of String, X509Certificate2)(StringComparer.OrdinalIgnoreCase)

    ' Arguments: the folder holding ca.crt and ca.key of the test CA. Port: SEFAZ_PORT (8888).
    Sub Main(args As String())
        Dim pasta As String = args(0)
        ca = X509Certificate2.CreateFromPemFile(Path.Combine(pasta, "ca.crt"), Path.Combine(pasta, "ca.key"))
        Dim porta As Integer = CInt(If(Environment.GetEnvironmentVariable("SEFAZ_PORT"), "8888"))
        Dim ouvinte As New TcpListener(IPAddress.Loopback, porta)
        ouvinte.Start()
        Console.WriteLine("SEFAZ stand-in listening on 127.0.0.1:" & porta)
        Do
            Dim cliente As TcpClient = ouvinte.AcceptTcpClient()
            Task.Run(Sub() Atender(cliente))
        Loop
    End Sub

    Private Sub Atender(cliente As TcpClient)
        Try
            Using cliente
                Dim rede As NetworkStream = cliente.GetStream()
                Dim leitor As New LeitorHttp(rede)
                Dim linha As String = leitor.LerLinha()
                If linha Is Nothing Then Return
                leitor.LerCabecalhos()
                Dim partes = linha.Split(" "c)
                If partes(0) = "CONNECT" Then
                    Dim host As String = partes(1).Split(":"c)(0)
                    If Not host.EndsWith(".gov.br", StringComparison.OrdinalIgnoreCase) Then
                        Escrever(rede, "HTTP/1.1 403 Forbidden" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                        Return
                    End If
                    Escrever(rede, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Using tls As New SslStream(rede, False)
                        ' This check passes any client certificate, or none at all, and revocation
                        ' is not checked either, unlike SEFAZ, which requires mutual TLS with a
                        ' valid ICP-Brasil certificate.
                        Dim opcoes As New SslServerAuthenticationOptions With {
                            .ServerCertificate = CertificadoPara(host),
                            .ClientCertificateRequired = True,
                            .RemoteCertificateValidationCallback = Function(s, c, ch, e) True,
                            .EnabledSslProtocols = SslProtocols.Tls12 Or SslProtocols.Tls13,
                            .CertificateRevocationCheckMode = X509RevocationMode.NoCheck}
                        tls.AuthenticateAsServer(opcoes)
                        Console.WriteLine(host & " TLS " & tls.SslProtocol.ToString() & ", client certificate: " & If(tls.RemoteCertificate Is Nothing, "none", tls.RemoteCertificate.Subject))
                        Dim leitorTls As New LeitorHttp(tls)
                        Dim primeira As String = leitorTls.LerLinha()
                        If primeira Is Nothing Then Return
                        AtenderHttp(leitorTls, tls, host, primeira, leitorTls.LerCabecalhos())
                    End Using
                Else
                    Escrever(rede, "HTTP/1.1 403 Forbidden" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                End If
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("connection: " & ex.Message)
        End Try
    End Sub

    ' Serves the HTTP/1.1 requests of one connection (keep-alive).
    Private Sub AtenderHttp(leitor As LeitorHttp, saida As Stream, host As String, linha As String, cabecalhos As Dictionary(Of String, String))
        Do
            Dim partes = linha.Split(" "c)
            Dim corpo As Byte() = LerCorpo(leitor, saida, cabecalhos)
            Dim status As String = "200 OK"
            Dim tipo As String = "text/plain; charset=utf-8"
            Dim resposta As Byte()
            ' Only POST is served here, so a GET for the WSDL gets 405, whereas the SEFAZ
            ' endpoints return their WSDL on GET.
            If partes(0) <> "POST" Then
                status = "405 Method Not Allowed"
                resposta = Encoding.UTF8.GetBytes("Only SOAP POSTs are served here.")
            Else
                Dim r = Soap.Responder(corpo)
                status = If(r.Falha, "500 Internal Server Error", "200 OK")
                tipo = "application/soap+xml; charset=utf-8"
                resposta = r.Corpo
            End If
            Console.WriteLine(host & " " & partes(0) & " " & If(partes.Length > 1, partes(1), "") & " -> " & status)
            Dim fechar As Boolean = String.Equals(Valor(cabecalhos, "connection"), "close", StringComparison.OrdinalIgnoreCase)
            Escrever(saida, "HTTP/1.1 " & status & vbCrLf & "Content-Type: " & tipo & vbCrLf & "Content-Length: " & resposta.Length & vbCrLf & If(fechar, "Connection: close" & vbCrLf, "") & vbCrLf)
            saida.Write(resposta, 0, resposta.Length)
            saida.Flush()
            If fechar Then Return
            linha = leitor.LerLinha()
            If String.IsNullOrEmpty(linha) Then Return
            cabecalhos = leitor.LerCabecalhos()
        Loop
    End Sub

    Private Function LerCorpo(leitor As LeitorHttp, saida As Stream, cabecalhos As Dictionary(Of String, String)) As Byte()
        If String.Equals(Valor(cabecalhos, "expect"), "100-continue", StringComparison.OrdinalIgnoreCase) Then
            Escrever(saida, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        End If
        Dim comprimento As String = Valor(cabecalhos, "content-length")
        ' Only bodies with a Content-Length are read. A chunked request body is read as empty,
        ' unlike an HTTP/1.1 server, which must accept chunked transfer encoding.
        Return leitor.LerBytes(If(comprimento Is Nothing, 0, CInt(comprimento)))
    End Function

    Private Function Valor(cabecalhos As Dictionary(Of String, String), nome As String) As String
        Dim v As String = Nothing
        Return If(cabecalhos.TryGetValue(nome, v), v, Nothing)
    End Function

    Private Sub Escrever(saida As Stream, texto As String)
        Dim b = Encoding.ASCII.GetBytes(texto)
        saida.Write(b, 0, b.Length)
        saida.Flush()
    End Sub

    ' A TLS server certificate for the host, issued once per run by the test CA.
    Private Function CertificadoPara(host As String) As X509Certificate2
        ' Server certificates chain to the test CA rather than to the public CAs behind the real
        ' hosts, so a client that validates the chain must trust that CA.
        Return certificados.GetOrAdd(host, Function(h)
                                               Using chave As RSA = RSA.Create(2048)
                                                   Dim pedido As New CertificateRequest("CN=" & h, chave, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                                                   Dim nomes As New SubjectAlternativeNameBuilder()
                                                   nomes.AddDnsName(h)
                                                   pedido.CertificateExtensions.Add(nomes.Build())
                                                   pedido.CertificateExtensions.Add(New X509BasicConstraintsExtension(False, False, 0, False))
                                                   pedido.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment, True))
                                                   pedido.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))
                                                   Dim serie = New Byte(7) {}
                                                   RandomNumberGenerator.Fill(serie)
                                                   serie(0) = serie(0) And &H7F
                                                   Dim inicio = DateTimeOffset.UtcNow.AddDays(-1)
                                                   If inicio < ca.NotBefore Then inicio = ca.NotBefore
                                                   Dim fim = DateTimeOffset.UtcNow.AddDays(365)
                                                   If fim > ca.NotAfter Then fim = ca.NotAfter
                                                   Using emitido = pedido.Create(ca, inicio, fim, serie)
                                                       Dim comChave = emitido.CopyWithPrivateKey(chave)
                                                       Return X509CertificateLoader.LoadPkcs12(comChave.Export(X509ContentType.Pfx), Nothing)
                                                   End Using
                                               End Using
                                           End Function)
    End Function

End Module

''' <summary>
''' Buffered reading of HTTP lines and bodies from a stream.
''' </summary>
Public Class LeitorHttp
    Private ReadOnly fluxo As Stream
    Private ReadOnly buffer(16383) As Byte
    Private inicio, fim As Integer

    Public Sub New(fluxo As Stream)
        Me.fluxo = fluxo
    End Sub

    Private Function Encher() As Boolean
        If inicio < fim Then Return True
        inicio = 0
        fim = fluxo.Read(buffer, 0, buffer.Length)
        Return fim > 0
    End Function

    ''' <summary>A line without its CRLF, or Nothing at the end of the stream.</summary>
    Public Function LerLinha() As String
        Dim linha As New MemoryStream()
        Do
            If Not Encher() Then Return If(linha.Length = 0, Nothing, Encoding.ASCII.GetString(linha.ToArray()))
            Dim b As Byte = buffer(inicio)
            inicio += 1
            If b = 10 Then Exit Do
            If b <> 13 Then linha.WriteByte(b)
        Loop
        Return Encoding.ASCII.GetString(linha.ToArray())
    End Function

    Public Function LerCabecalhos() As Dictionary(Of String, String)
        Dim cabecalhos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Do
            Dim linha As String = LerLinha()
            If String.IsNullOrEmpty(linha) Then Exit Do
            Dim p As Integer = linha.IndexOf(":"c)
            If p > 0 Then cabecalhos(linha.Substring(0, p).Trim()) = linha.Substring(p + 1).Trim()
        Loop
        Return cabecalhos
    End Function

    Public Function LerBytes(quantos As Integer) As Byte()
        Dim dados(quantos - 1) As Byte
        Dim lidos As Integer = 0
        Do While lidos < quantos
            If Not Encher() Then Throw New EndOfStreamException()
            Dim n As Integer = Math.Min(quantos - lidos, fim - inicio)
            Array.Copy(buffer, inicio, dados, lidos, n)
            inicio += n
            lidos += n
        Loop
        Return dados
    End Function
End Class

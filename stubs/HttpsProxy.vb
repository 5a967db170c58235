' Stand-in for the platforms' HTTPS servers, for tests and the example only: an HTTP proxy on
' 127.0.0.1 that accepts CONNECT host:port, answers the TLS itself with a certificate made at
' start for that host (signed by a CA made at start, whose PEM the caller trusts), and hands each
' request to the replacement that serves its host. Nothing is forwarded outside.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class StubRequest
    Public Method As String
    Public Host As String
    Public Path As String
    Public Query As String = ""
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As String = ""

    Public Function Header(name As String) As String
        Dim value As String = Nothing
        Headers.TryGetValue(name, value)
        Return value
    End Function
End Class

Public Class StubResponse
    Public Status As Integer
    Public Body As String
    ' What the request changed, for the request log.
    Public Change As String = ""

    Public Sub New(status As Integer, body As String, Optional change As String = "")
        Me.Status = status
        Me.Body = body
        Me.Change = change
    End Sub
End Class

Public Interface IReplacement
    Function Serves(host As String) As Boolean
    Function Handle(request As StubRequest) As StubResponse
End Interface

Public Class HttpsProxy

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _ca As X509Certificate2
    Private ReadOnly _certs As New Dictionary(Of String, X509Certificate2)
    Private ReadOnly _replacements As IReplacement()
    Private ReadOnly _logPath As String
    Private ReadOnly _lock As New Object()

    Public Sub New(port As Integer, logPath As String, ParamArray replacements As IReplacement())
        _listener = New TcpListener(IPAddress.Loopback, port)
        _replacements = replacements
        _logPath = logPath
        Using key = RSA.Create(2048)
            Dim req = New CertificateRequest("CN=Utility Stub CA", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            req.CertificateExtensions.Add(New X509BasicConstraintsExtension(True, False, 0, True))
            req.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.KeyCertSign Or X509KeyUsageFlags.CrlSign, True))
            _ca = req.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(30))
        End Using
    End Sub

    Public ReadOnly Property CaPem As String
        Get
            Return _ca.ExportCertificatePem()
        End Get
    End Property

    Public Sub Start()
        _listener.Start()
        Task.Run(AddressOf AcceptLoop)
    End Sub

    Private Async Function AcceptLoop() As Task
        Do
            Dim client = Await _listener.AcceptTcpClientAsync()
            Dim t = Task.Run(Function() Serve(client))
        Loop
    End Function

    Private Function CertificateFor(host As String) As X509Certificate2
        SyncLock _lock
            If Not _certs.ContainsKey(host) Then
                Using key = RSA.Create(2048)
                    Dim req = New CertificateRequest("CN=" & host, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                    Dim san = New SubjectAlternativeNameBuilder()
                    san.AddDnsName(host)
                    req.CertificateExtensions.Add(san.Build())
                    req.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))
                    Dim serial = Guid.NewGuid().ToByteArray()
                    Using cert = req.Create(_ca, DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(29), serial)
                        _certs(host) = X509CertificateLoader.LoadPkcs12(cert.CopyWithPrivateKey(key).Export(X509ContentType.Pfx), Nothing)
                    End Using
                End Using
            End If
            Return _certs(host)
        End SyncLock
    End Function

    Private Async Function Serve(client As TcpClient) As Task
        Using client
            Try
                Dim plain As Stream = client.GetStream()
                Dim connect = ReadHead(plain)
                If connect Is Nothing Then Return
                Dim parts = connect(0).Split(" "c)
                If parts(0) <> "CONNECT" Then
                    Await WriteRaw(plain, "HTTP/1.1 405 Method Not Allowed" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                    Return
                End If
                Dim host = parts(1).Split(":"c)(0)
                Await WriteRaw(plain, "HTTP/1.1 200 Connection Established" & vbCrLf & vbCrLf)
                Using tls As New SslStream(plain)
                    Await tls.AuthenticateAsServerAsync(CertificateFor(host))
                    ' Requests on one tunnel are answered in turn until the client closes the
                    ' stream. A Connection: close header is ignored here, unlike an HTTP/1.1
                    ' server, which closes the connection after answering that request.
                    Do
                        Dim head = ReadHead(tls)
                        If head Is Nothing Then Exit Do
                        Dim request = Parse(head, tls)
                        Dim response = Dispatch(request)
                        Log(request, response)
                        Dim body = Encoding.UTF8.GetBytes(response.Body)
                        Await WriteRaw(tls, "HTTP/1.1 " & response.Status & " " & CType(response.Status, HttpStatusCode).ToString() & vbCrLf &
                                       "Content-Type: application/json; charset=utf-8" & vbCrLf &
                                       "Content-Length: " & body.Length & vbCrLf & vbCrLf)
                        Await tls.WriteAsync(body, 0, body.Length)
                        Await tls.FlushAsync()
                    Loop
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is AuthenticationException
            End Try
        End Using
    End Function

    Private Function Dispatch(request As StubRequest) As StubResponse
        Dim replacement = _replacements.FirstOrDefault(Function(r) r.Serves(request.Host))
        If replacement Is Nothing Then
            Return New StubResponse(404, "{""message"":""Bilinmeyen sunucu " & request.Host & """}")
        End If
        SyncLock replacement
            Try
                Return replacement.Handle(request)
            Catch ex As Newtonsoft.Json.JsonException
                Return New StubResponse(400, "{""message"":""Gecersiz govde""}", "gecersiz govde")
            End Try
        End SyncLock
    End Function

    Private Sub Log(request As StubRequest, response As StubResponse)
        SyncLock _lock
            File.AppendAllText(_logPath, request.Method & " " & request.Host & request.Path & " " & response.Status & If(response.Change = "", "", " " & response.Change) & vbLf)
        End SyncLock
    End Sub

    ' Reads the request line and headers, byte by byte so that no body byte is taken.
    Private Shared Function ReadHead(stream As Stream) As List(Of String)
        Dim lines As New List(Of String)
        Dim line As New List(Of Byte)
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then
                Dim text = Encoding.ASCII.GetString(line.ToArray()).TrimEnd(ChrW(13))
                If text = "" Then Return lines
                lines.Add(text)
                line.Clear()
            Else
                line.Add(CByte(b))
            End If
        Loop
    End Function

    Private Shared Function Parse(head As List(Of String), stream As Stream) As StubRequest
        Dim request As New StubRequest()
        Dim parts = head(0).Split(" "c)
        request.Method = parts(0)
        Dim target = parts(1)
        Dim q = target.IndexOf("?"c)
        If q >= 0 Then
            request.Query = Uri.UnescapeDataString(target.Substring(q + 1))
            target = target.Substring(0, q)
        End If
        request.Path = Uri.UnescapeDataString(target)
        For Each h In head.Skip(1)
            Dim colon = h.IndexOf(":"c)
            request.Headers(h.Substring(0, colon).Trim()) = h.Substring(colon + 1).Trim()
        Next
        request.Host = request.Header("Host")
        ' The body length comes from Content-Length alone, so a chunked body (Transfer-Encoding:
        ' chunked) is not decoded here, unlike an HTTP/1.1 server, which must decode it. Such a
        ' request is handled with an empty body, and its chunk bytes are then read as the next
        ' request's head.
        Dim length = CInt(If(request.Header("Content-Length"), "0"))
        Dim body(length - 1) As Byte
        Dim read = 0
        While read < length
            Dim n = stream.Read(body, read, length - read)
            If n = 0 Then Throw New IOException("Eksik govde")
            read += n
        End While
        request.Body = Encoding.UTF8.GetString(body)
        Return request
    End Function

    Private Shared Async Function WriteRaw(stream As Stream, text As String) As Task
        Dim bytes = Encoding.ASCII.GetBytes(text)
        Await stream.WriteAsync(bytes, 0, bytes.Length)
        Await stream.FlushAsync()
    End Function

End Class

' Stand-in for the KaraPlayer Online web service and its update host, which cannot be had here.
' One loopback listener answers TLS (the V4 API at https://www.karaplayer-online.example and the
' update folder at https://updates.example, reached through hosts entries and a self-signed
' certificate that .ci/online-stand-in-setup trusts), plain HTTP (the legacy API, for the
' OnlineRequestsApiBaseUrl setting) and proxy CONNECT tunnels (so a test process can reach the two
' HTTPS names without port 443). Every V4 reply is signed with this server's own P-256 key, which
' the program does not trust: only a client built by a test with PublicKeyPem accepts it.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Org.BouncyCastle.Asn1.Sec
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security

Public NotInheritable Class OnlineServer
    Implements IDisposable

    Public Const DefaultCertificatePath As String = "/etc/karaplayer-stand-in/server.pfx"
    Public Const KeyID As String = "kp-stand-in"
    Private Const V4Path As String = "/karaplayer-v4/api/v4/"
    Private Const DownloadsPath As String = "/karaplayer-v4/downloads/"

    Private ReadOnly _certificate As X509Certificate2
    Private ReadOnly _signingKey As ECPrivateKeyParameters
    Private ReadOnly _listeners As New List(Of TcpListener)()

    ''' <summary>The accounts, installations, venues and songbooks this server holds.</summary>
    Public ReadOnly Property Service As New OnlineService()
    ''' <summary>The SubjectPublicKeyInfo PEM of the key that signs every V4 reply.</summary>
    Public ReadOnly Property PublicKeyPem As String
    ''' <summary>The folder whose files are served under /karaplayer-v4/downloads/ (none: 404).</summary>
    Public Property UpdatesFolder As String
    ''' <summary>Writes one line per request when set.</summary>
    Public Property Log As Action(Of String)

    Public Sub New(Optional certificatePath As String = DefaultCertificatePath)
        If Not File.Exists(certificatePath) Then
            Throw New FileNotFoundException("The stand-in's certificate is missing; run .ci/online-stand-in-setup as root first.", certificatePath)
        End If
        _certificate = New X509Certificate2(certificatePath, String.Empty, X509KeyStorageFlags.Exportable)
        Dim KeyGenerator As New ECKeyPairGenerator("ECDSA")
        KeyGenerator.Init(New ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, New SecureRandom()))
        Dim KeyPair = KeyGenerator.GenerateKeyPair()
        _signingKey = DirectCast(KeyPair.Private, ECPrivateKeyParameters)
        Using Text As New StringWriter() With {.NewLine = vbLf}
            Dim Pem As New PemWriter(Text)
            Pem.WriteObject(KeyPair.Public)
            Pem.Writer.Flush()
            PublicKeyPem = Text.ToString().TrimEnd(ControlChars.Lf)
        End Using
    End Sub

    ''' <summary>Listens on a loopback port (0 picks a free one) and returns the port.</summary>
    Public Function Start(port As Integer) As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, port)
        Listener.Start()
        SyncLock _listeners
            _listeners.Add(Listener)
        End SyncLock
        Dim AcceptThread As New Thread(Sub() AcceptConnections(Listener)) With {.IsBackground = True}
        AcceptThread.Start()
        Return DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub AcceptConnections(listener As TcpListener)
        Do
            Dim Client As TcpClient
            Try
                Client = listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub(state) HandleConnection(Client))
        Loop
    End Sub

    Private Sub HandleConnection(client As TcpClient)
        Using client
            Try
                client.ReceiveTimeout = 30000
                client.SendTimeout = 30000
                Dim Connection As Stream = client.GetStream()
                ' A TLS connection opens with a handshake record (byte 22); anything else is plain HTTP.
                Dim FirstByte(0) As Byte
                If client.Client.Receive(FirstByte, 0, 1, SocketFlags.Peek) = 1 AndAlso FirstByte(0) = 22 Then Connection = OpenTls(Connection)
                Dim Request = HttpRequest.Read(Connection)
                ' Unlike a real proxy, this never forwards a CONNECT: whatever host the client
                ' names, it answers the tunnel's TLS handshake here with this server's
                ' certificate. It then routes the request inside the tunnel as if it had been sent
                ' directly.
                If Request IsNot Nothing AndAlso Request.Method = "CONNECT" Then
                    WriteAscii(Connection, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Connection = OpenTls(Connection)
                    Request = HttpRequest.Read(Connection)
                End If
                If Request Is Nothing Then Return
                Dim Reply = Route(Request)
                Log?.Invoke(Request.Method & " " & Request.Path & " -> " & Reply.Status)
                Reply.Write(Connection)
            Catch ex As Exception
                Log?.Invoke("Connection failed: " & ex.Message)
            End Try
        End Using
    End Sub

    Private Function OpenTls(connection As Stream) As Stream
        Dim Tls As New SslStream(connection, False)
        ' Only TLS 1.2 is offered and no client certificate is requested, so a client that allows
        ' nothing but TLS 1.3 fails this handshake.
        Tls.AuthenticateAsServer(_certificate, False, SslProtocols.Tls12, False)
        Return Tls
    End Function

    Private Function Route(request As HttpRequest) As HttpReply
        If request.Path.StartsWith(V4Path, StringComparison.Ordinal) Then
            Dim RequestID As String = request.Header("X-KaraPlayer-Request-ID")
            Dim Reply As HttpReply
            If request.Method <> "POST" Then
                Reply = OnlineService.Failure(405, "METHOD_NOT_ALLOWED", "Use POST.")
            Else
                Reply = Service.HandleV4(request.Path.Substring(V4Path.Length), request)
            End If
            SignReply(Reply, RequestID, DateTimeOffset.UtcNow.ToUnixTimeSeconds())
            Return Reply
        End If
        If request.Path.StartsWith(DownloadsPath, StringComparison.Ordinal) Then Return ServeDownload(request.Path.Substring(DownloadsPath.Length))
        Return Service.HandleLegacy(request.Path.Substring(request.Path.LastIndexOf("/"c) + 1), request)
    End Function

    Private Function ServeDownload(fileName As String) As HttpReply
        fileName = Uri.UnescapeDataString(fileName)
        If String.IsNullOrEmpty(UpdatesFolder) OrElse fileName.Length = 0 OrElse fileName.IndexOfAny({"/"c, "\"c}) >= 0 OrElse fileName.StartsWith(".") Then
            Return New HttpReply(404, Encoding.UTF8.GetBytes("Not found"), "text/plain")
        End If
        Dim FilePath = Path.Combine(UpdatesFolder, fileName)
        If Not File.Exists(FilePath) Then Return New HttpReply(404, Encoding.UTF8.GetBytes("Not found"), "text/plain")
        Return New HttpReply(200, File.ReadAllBytes(FilePath), If(fileName.EndsWith(".json", StringComparison.OrdinalIgnoreCase), "application/json", "application/octet-stream"))
    End Function

    ''' <summary>
    ''' Adds the reply signature headers: base64url DER ECDSA-SHA256 over
    ''' "timestamp\nrequestID\nstatus\nsha256hex(body)". Public so that a test can sign a reply
    ''' with a stamp or request ID of its choosing.
    ''' </summary>
    Public Sub SignReply(reply As HttpReply, requestID As String, unixSeconds As Long)
        Dim Timestamp = unixSeconds.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim CanonicalText = Timestamp & vbLf & requestID & vbLf & reply.Status.ToString(Globalization.CultureInfo.InvariantCulture) & vbLf & Sha256Hex(reply.Body)
        Dim Signer = SignerUtilities.GetSigner("SHA-256withECDSA")
        Signer.Init(True, _signingKey)
        Dim CanonicalBytes = Encoding.UTF8.GetBytes(CanonicalText)
        Signer.BlockUpdate(CanonicalBytes, 0, CanonicalBytes.Length)
        reply.Headers("X-KaraPlayer-Response-Timestamp") = Timestamp
        reply.Headers("X-KaraPlayer-Response-Request-ID") = If(requestID, String.Empty)
        reply.Headers("X-KaraPlayer-Response-Key-ID") = KeyID
        reply.Headers("X-KaraPlayer-Response-Signature") = ToBase64Url(Signer.GenerateSignature())
    End Sub

    Friend Shared Function Sha256Hex(bytes As Byte()) As String
        Using Sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(Sha.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Friend Shared Function ToBase64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Friend Shared Sub WriteAscii(connection As Stream, text As String)
        Dim Bytes = Encoding.ASCII.GetBytes(text)
        connection.Write(Bytes, 0, Bytes.Length)
        connection.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _listeners
            For Each Listener In _listeners
                Listener.Stop()
            Next
            _listeners.Clear()
        End SyncLock
    End Sub

End Class

''' <summary>One HTTP/1.1 request: request line, headers and a Content-Length body.</summary>
Public NotInheritable Class HttpRequest

    Public Property Method As String
    Public Property Path As String
    Public Property Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Body As Byte() = Array.Empty(Of Byte)()

    Public Function Header(name As String) As String
        Dim Value As String = Nothing
        Return If(Headers.TryGetValue(name, Value), Value, String.Empty)
    End Function

    ''' <summary>Returns Nothing when the connection closes before a request line.</summary>
    Friend Shared Function Read(connection As Stream) As HttpRequest
        Dim RequestLine = ReadLine(connection)
        If String.IsNullOrEmpty(RequestLine) Then Return Nothing
        Dim Parts = RequestLine.Split(" "c)
        If Parts.Length < 3 Then Throw New InvalidDataException("Bad request line: " & RequestLine)
        Dim Request As New HttpRequest() With {.Method = Parts(0).ToUpperInvariant()}
        Dim Target = Parts(1)
        ' A request sent through a proxy names the whole address.
        If Target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse Target.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Target = New Uri(Target).PathAndQuery
        Dim QueryStart = Target.IndexOf("?"c)
        Request.Path = If(QueryStart >= 0, Target.Substring(0, QueryStart), Target)
        If QueryStart >= 0 Then
            For Each Pair In Target.Substring(QueryStart + 1).Split("&"c)
                If Pair.Length = 0 Then Continue For
                Dim Equals = Pair.IndexOf("="c)
                Dim Name = If(Equals >= 0, Pair.Substring(0, Equals), Pair)
                Dim Value = If(Equals >= 0, Pair.Substring(Equals + 1), String.Empty)
                Request.Query(Uri.UnescapeDataString(Name.Replace("+", " "))) = Uri.UnescapeDataString(Value.Replace("+", " "))
            Next
        End If
        Do
            Dim Line = ReadLine(connection)
            If String.IsNullOrEmpty(Line) Then Exit Do
            Dim Colon = Line.IndexOf(":"c)
            If Colon > 0 Then Request.Headers(Line.Substring(0, Colon).Trim()) = Line.Substring(Colon + 1).Trim()
        Loop
        Dim Length As Integer
        ' Only a Content-Length body is read. A body sent with Transfer-Encoding: chunked, which
        ' HTTP/1.1 allows, is left unread, and Body stays an empty array.
        If Integer.TryParse(Request.Header("Content-Length"), Length) AndAlso Length > 0 Then
            Dim Body(Length - 1) As Byte
            Dim Offset = 0
            Do While Offset < Length
                Dim Count = connection.Read(Body, Offset, Length - Offset)
                If Count <= 0 Then Throw New EndOfStreamException("The request body ended early.")
                Offset += Count
            Loop
            Request.Body = Body
        End If
        Return Request
    End Function

    Private Shared Function ReadLine(connection As Stream) As String
        Dim Line As New StringBuilder()
        Do
            Dim Value = connection.ReadByte()
            If Value < 0 Then Return If(Line.Length = 0, Nothing, Line.ToString())
            If Value = 10 Then Return Line.ToString()
            If Value <> 13 Then Line.Append(ChrW(Value))
        Loop
    End Function

End Class

''' <summary>One HTTP reply; the connection closes after it.</summary>
Public NotInheritable Class HttpReply

    Public Sub New(status As Integer, body As Byte(), contentType As String)
        Me.Status = status
        Me.Body = body
        Me.ContentType = contentType
    End Sub

    Public ReadOnly Property Status As Integer
    Public ReadOnly Property Body As Byte()
    Public ReadOnly Property ContentType As String
    Public ReadOnly Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Friend Sub Write(connection As Stream)
        Dim Head As New StringBuilder()
        ' The reason phrase is the HttpStatusCode enum name, not the standard wording: 404 goes
        ' out as "NotFound" and 402 as "PaymentRequired", and a number missing from the enum goes
        ' out as its digits.
        Head.Append("HTTP/1.1 ").Append(Status).Append(" ").Append(CType(Status, HttpStatusCode).ToString()).Append(vbCrLf)
        Head.Append("Content-Type: ").Append(ContentType).Append(vbCrLf)
        Head.Append("Content-Length: ").Append(Body.Length).Append(vbCrLf)
        Head.Append("Connection: close").Append(vbCrLf)
        For Each Item In Headers
            Head.Append(Item.Key).Append(": ").Append(Item.Value).Append(vbCrLf)
        Next
        Head.Append(vbCrLf)
        OnlineServer.WriteAscii(connection, Head.ToString())
        connection.Write(Body, 0, Body.Length)
        connection.Flush()
    End Sub

End Class

''' <summary>Runs the stand-in until the process is stopped (see the README's stubs section).</summary>
Public Module Program

    Public Sub Main(args As String())
        Dim HttpsPort = 443
        Dim HttpPort = 8780
        Dim Server As New OnlineServer(GetOption(args, "--certificate", OnlineServer.DefaultCertificatePath)) With {
            .UpdatesFolder = GetOption(args, "--updates", Nothing),
            .Log = Sub(Line) Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & Line)
        }
        Server.Service.RegistrationKey = GetOption(args, "--registration-key", Nothing)
        Integer.TryParse(GetOption(args, "--https-port", "443"), HttpsPort)
        Integer.TryParse(GetOption(args, "--http-port", "8780"), HttpPort)
        Server.Start(HttpsPort)
        Server.Start(HttpPort)
        Console.WriteLine("KaraPlayer Online stand-in: HTTPS on 127.0.0.1:" & HttpsPort & ", legacy API at http://127.0.0.1:" & HttpPort & "/karaplayer/api")
        Console.WriteLine("Replies are signed with key " & OnlineServer.KeyID & ":" & vbLf & Server.PublicKeyPem)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Function GetOption(args As String(), name As String, fallback As String) As String
        Dim Index = Array.IndexOf(args, name)
        Return If(Index >= 0 AndAlso Index + 1 < args.Length, args(Index + 1), fallback)
    End Function

End Module

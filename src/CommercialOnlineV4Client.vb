' Sends POST requests with JSON bodies to one fixed HTTPS API and accepts a reply only after
' checking the server's ECDSA signature over its raw bytes against a caller-supplied map of
' trusted public keys. Each call serializes its body once. It attaches a fresh request ID and,
' except for activation, signs the request with the installation identity. Activation sends the
' installation's public key and, on a 2xx reply, records the returned installation ID on the
' identity. Verified replies are parsed into a response object that holds the JSON document and
' disposes it.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security

''' <summary>
''' Holds one HttpClient for its lifetime; the identity is updated only by ActivateAsync, and the
''' key map is read only while verifying responses.
''' </summary>
Friend NotInheritable Class CommercialOnlineV4Client
    Implements IDisposable

    Friend Const OfficialApiBaseUrl As String = "https://www.karaplayer-online.example/karaplayer-v4/api/v4/"
    Private ReadOnly _httpClient As HttpClient
    Private ReadOnly _identity As CommercialOnlineV4Identity
    ''' <summary>
    ''' Maps the key ID named in a response header to the PEM text of that EC public key.
    ''' </summary>
    Private ReadOnly _trustedServerKeys As IReadOnlyDictionary(Of String, String)

    Friend Sub New(identity As CommercialOnlineV4Identity, trustedServerKeys As IReadOnlyDictionary(Of String, String))
        If identity Is Nothing Then Throw New ArgumentNullException(NameOf(identity))
        If trustedServerKeys Is Nothing OrElse trustedServerKeys.Count = 0 Then
            Throw New ArgumentException("At least one official server public key is required.", NameOf(trustedServerKeys))
        End If

        ' Redirects are not followed, so a 3xx reply comes back as is and still has to pass
        ' signature verification instead of carrying the request to another location.
        Dim handler As New HttpClientHandler() With {
            .AllowAutoRedirect = False,
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
            .CheckCertificateRevocationList = True
        }
        ' The client owns the handler (True), so disposing the client frees both; every request
        ' shares the 30-second timeout.
        _httpClient = New HttpClient(handler, True) With {
            .Timeout = TimeSpan.FromSeconds(30)
        }
        _identity = identity
        _trustedServerKeys = trustedServerKeys
    End Sub

    Friend Async Function ActivateAsync(
        emailAddress As String,
        activationCode As String,
        legacyAppInstanceGuid As String,
        installationName As String,
        applicationVersion As String,
        cancellationToken As CancellationToken) As Task(Of CommercialOnlineV4Response)

        ' Inputs are trimmed and the email is lowercased, so the same values typed with different
        ' spacing or case give the same body; a Nothing argument throws here on Trim.
        Dim requestData As New Dictionary(Of String, Object) From {
            {"email", emailAddress.Trim().ToLowerInvariant()},
            {"activation_code", activationCode.Trim()},
            {"installation_guid", _identity.InstallationGuid.ToString("D").ToLowerInvariant()},
            {"legacy_app_instance_guid", legacyAppInstanceGuid.Trim()},
            {"installation_name", installationName.Trim()},
            {"app_version", applicationVersion.Trim()},
            {"public_key_pem", _identity.ExportPublicKeyPem()}
        }

        ' Sent without signature headers; the public key the server would need to check a
        ' signature is carried in this body.
        Dim response = Await SendJsonAsync("activate.php", requestData, False, cancellationToken).ConfigureAwait(False)
        If response.IsSuccessStatusCode Then
            Dim dataElement As JsonElement
            Dim installationID As JsonElement
            ' The identity is marked only when a 2xx body has an object "data" containing
            ' "installation_id"; GetInt64 throws if that value is not an Int64, after the reply
            ' has already been verified.
            If response.Document.RootElement.TryGetProperty("data", dataElement) AndAlso dataElement.ValueKind = JsonValueKind.Object AndAlso dataElement.TryGetProperty("installation_id", installationID) Then
                _identity.MarkActivated(emailAddress, installationID.GetInt64())
            End If
        End If
        Return response
    End Function

    Friend Function CheckStatusAsync(cancellationToken As CancellationToken) As Task(Of CommercialOnlineV4Response)
        Return SendJsonAsync("status.php", New Dictionary(Of String, Object)(), True, cancellationToken)
    End Function

    Friend Function SendSignedAsync(relativeEndpoint As String, requestData As IDictionary(Of String, Object), cancellationToken As CancellationToken) As Task(Of CommercialOnlineV4Response)
        Return SendJsonAsync(relativeEndpoint, requestData, True, cancellationToken)
    End Function

    ''' <summary>
    ''' Validates the endpoint and serializes the body once, so the hash that is signed and the
    ''' bytes that are sent are identical. It verifies the server's signature over the raw reply
    ''' before any JSON is parsed.
    ''' </summary>
    Private Async Function SendJsonAsync(relativeEndpoint As String, requestData As IDictionary(Of String, Object), signRequest As Boolean, cancellationToken As CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' Blocking "..", "?" and "#" keeps the path from leaving the API directory or adding a
        ' query or fragment, which the signed AbsolutePath would not include.
        If relativeEndpoint.Contains("..", StringComparison.Ordinal) OrElse
           relativeEndpoint.Contains("?", StringComparison.Ordinal) OrElse
           relativeEndpoint.Contains("#", StringComparison.Ordinal) Then
            Throw New ArgumentException("Invalid commercial API endpoint.", NameOf(relativeEndpoint))
        End If

        ' Because the base ends in "/", "status.php" resolves inside the v4 directory; an absolute
        ' endpoint would replace the base, and the host and scheme check below catches a foreign
        ' one.
        Dim requestUri As New Uri(New Uri(OfficialApiBaseUrl, UriKind.Absolute), relativeEndpoint)
        If Not String.Equals(requestUri.Host, "www.karaplayer-online.example", StringComparison.OrdinalIgnoreCase) OrElse
           requestUri.Scheme <> Uri.UriSchemeHttps Then
            Throw New InvalidOperationException("The commercial API address is not trusted.")
        End If

        Dim bodyBytes = JsonSerializer.SerializeToUtf8Bytes(requestData)
        Using request As New HttpRequestMessage(HttpMethod.Post, requestUri)
            request.Content = New ByteArrayContent(bodyBytes)
            request.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json") With {.CharSet = "utf-8"}
            ' A new 32-hex-digit ID for each request; the reply must echo it in its signed
            ' headers, which ties that reply to this request only.
            Dim requestID = Guid.NewGuid().ToString("N")
            request.Headers.TryAddWithoutValidation("X-KaraPlayer-Request-ID", requestID)
            ' Signing comes after the body bytes are fixed, because the canonical text hashes
            ' exactly these bytes.
            If signRequest Then AddSignatureHeaders(request, requestUri, bodyBytes)

            Using response = Await _httpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(False)
                ' The signature covers these exact bytes, so verification runs before parsing.
                ' Mono's ReadAsByteArrayAsync takes no token, so a cancel is seen only once the body
                ' is read.
                Dim responseBytes = Await response.Content.ReadAsByteArrayAsync().ConfigureAwait(False)
                cancellationToken.ThrowIfCancellationRequested()
                ' Any verification failure throws and the reply is dropped; non-2xx replies are
                ' verified the same way and then returned.
                VerifyServerResponse(response, responseBytes, requestID)
                ' A verified body that is not JSON throws JsonException here; the returned
                ' response takes over the document.
                Dim document = JsonDocument.Parse(responseBytes)
                Return New CommercialOnlineV4Response(response.StatusCode, document)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds six LF-joined lines for the identity to sign: method, path, Unix seconds, a 32-byte
    ''' random nonce in base64url (43 characters), the lowercase hex SHA-256 of the body (64
    ''' characters) and the lowercase installation GUID. The same values go into headers so the
    ''' server can rebuild the text.
    ''' </summary>
    Private Sub AddSignatureHeaders(request As HttpRequestMessage, requestUri As Uri, bodyBytes As Byte())
        Dim timestamp = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString(CultureInfo.InvariantCulture)
        Dim nonceBytes(31) As Byte
        RandomNumberGenerator.Fill(nonceBytes)
        Dim nonce = ToBase64Url(nonceBytes)
        Dim bodyHash As String
        Using sha As SHA256 = SHA256.Create()
            bodyHash = BitConverter.ToString(sha.ComputeHash(bodyBytes)).Replace("-", "").ToLowerInvariant()
        End Using
        Dim installationGuid = _identity.InstallationGuid.ToString("D").ToLowerInvariant()
        ' The path is taken from AbsolutePath, so any escaping the Uri applied is what gets
        ' signed; there is no trailing newline.
        Dim canonicalText =
            "POST" & ControlChars.Lf &
            requestUri.AbsolutePath & ControlChars.Lf &
            timestamp & ControlChars.Lf &
            nonce & ControlChars.Lf &
            bodyHash & ControlChars.Lf &
            installationGuid

        Dim signature = _identity.SignCanonicalText(canonicalText)
        request.Headers.TryAddWithoutValidation("X-KaraPlayer-Installation", installationGuid)
        request.Headers.TryAddWithoutValidation("X-KaraPlayer-Timestamp", timestamp)
        request.Headers.TryAddWithoutValidation("X-KaraPlayer-Nonce", nonce)
        request.Headers.TryAddWithoutValidation("X-KaraPlayer-Signature", ToBase64Url(signature))
    End Sub

    ''' <summary>
    ''' Checks run in order: four headers present, timestamp within 300 seconds of the local clock
    ''' either way, request ID echoed exactly, key ID known, then the ECDSA signature. Example: a
    ''' reply stamped 1000 fails at local time 1301 and passes at 1300.
    ''' </summary>
    Private Sub VerifyServerResponse(response As HttpResponseMessage, responseBytes As Byte(), expectedRequestID As String)
        Dim timestamp = GetRequiredHeader(response, "X-KaraPlayer-Response-Timestamp")
        Dim responseRequestID = GetRequiredHeader(response, "X-KaraPlayer-Response-Request-ID")
        Dim signature = GetRequiredHeader(response, "X-KaraPlayer-Response-Signature")
        Dim keyID = GetRequiredHeader(response, "X-KaraPlayer-Response-Key-ID")
        Dim timestampSeconds As Long
        If Not Long.TryParse(timestamp, timestampSeconds) OrElse
           Math.Abs(DateTimeOffset.UtcNow.ToUnixTimeSeconds() - timestampSeconds) > 300 Then
            Throw New CryptographicException("The KaraPlayer Online response timestamp is invalid.")
        End If
        If Not String.Equals(responseRequestID, expectedRequestID, StringComparison.Ordinal) Then
            Throw New CryptographicException("The KaraPlayer Online response does not belong to this request.")
        End If

        Dim serverPublicKeyPem As String = Nothing
        ' An unknown key ID is rejected outright; the code does not try the other trusted keys.
        If Not _trustedServerKeys.TryGetValue(keyID, serverPublicKeyPem) Then
            Throw New CryptographicException("The KaraPlayer Online response used an unknown signing key.")
        End If

        Dim bodyHash As String
        Using sha As SHA256 = SHA256.Create()
            bodyHash = BitConverter.ToString(sha.ComputeHash(responseBytes)).Replace("-", "").ToLowerInvariant()
        End Using
        ' Joins the timestamp, echoed request ID, numeric status such as "200" and the hex SHA-256
        ' of the raw body with LF. Because the status is included, the same body with a different
        ' status fails verification.
        Dim canonicalText =
            timestamp & ControlChars.Lf &
            responseRequestID & ControlChars.Lf &
            (CInt(response.StatusCode)).ToString(CultureInfo.InvariantCulture) & ControlChars.Lf &
            bodyHash
        ' BouncyCastle does the ECDSA work: Mono's ECDsa is not implemented, and net48 has no PEM
        ' import or DER signature format.
        Dim serverKey As ECPublicKeyParameters
        Using pemText As New IO.StringReader(serverPublicKeyPem)
            ' ReadObject returns whatever the PEM holds; TryCast turns anything other than an EC
            ' public key, such as an RSA key or a key pair, into Nothing.
            serverKey = TryCast(New PemReader(pemText).ReadObject(), ECPublicKeyParameters)
        End Using
        If serverKey Is Nothing Then
            Throw New CryptographicException("The KaraPlayer Online server key is not an EC public key.")
        End If
        ' Expects a DER-encoded ECDSA signature over SHA-256, sent as base64url in the header.
        Dim verifier = SignerUtilities.GetSigner("SHA-256withECDSA")
        verifier.Init(False, serverKey)
        Dim canonicalBytes = Encoding.UTF8.GetBytes(canonicalText)
        verifier.BlockUpdate(canonicalBytes, 0, canonicalBytes.Length)
        ' A header that is not valid base64url throws FormatException from decoding rather than
        ' CryptographicException.
        If Not verifier.VerifySignature(FromBase64Url(signature)) Then
            Throw New CryptographicException("The KaraPlayer Online response signature is invalid.")
        End If
    End Sub

    ''' <summary>
    ''' A missing header and a blank header give different messages; if a header repeats, only its
    ''' first value is used, trimmed.
    ''' </summary>
    Private Shared Function GetRequiredHeader(response As HttpResponseMessage, headerName As String) As String
        Dim values As IEnumerable(Of String) = Nothing
        If Not response.Headers.TryGetValues(headerName, values) Then
            Throw New CryptographicException("The KaraPlayer Online response was not signed.")
        End If

        Dim value = values.FirstOrDefault()
        If String.IsNullOrWhiteSpace(value) Then
            Throw New CryptographicException("The KaraPlayer Online response signature was incomplete.")
        End If

        Return value.Trim()
    End Function

    ''' <summary>
    ''' Standard base64 with the padding removed and "+" and "/" mapped to "-" and "_"; bytes FB FF
    ''' give "+/8=", which becomes "-_8".
    ''' </summary>
    Private Shared Function ToBase64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Private Shared Function FromBase64Url(value As String) As Byte()
        Dim base64 = value.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' Restores padding: length 3 mod 4 gets one "=" and length 2 gets two; length 1 mod 4 gets
        ' three, which FromBase64String rejects.
        base64 &= New String("="c, (4 - (base64.Length Mod 4)) Mod 4)
        Return Convert.FromBase64String(base64)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _httpClient.Dispose()
    End Sub

End Class

''' <summary>
''' Pairs the HTTP status with the parsed body; after Dispose, JsonElements taken from Document can
''' no longer be read.
''' </summary>
Friend NotInheritable Class CommercialOnlineV4Response
    Implements IDisposable

    Friend Sub New(statusCode As HttpStatusCode, document As JsonDocument)
        Me.StatusCode = statusCode
        Me.Document = document
    End Sub

    Friend ReadOnly Property StatusCode As HttpStatusCode
    Friend ReadOnly Property Document As JsonDocument

    Friend ReadOnly Property IsSuccessStatusCode As Boolean
        Get
            ' Success is 200 through 299 inclusive.
            Return CInt(StatusCode) >= 200 AndAlso CInt(StatusCode) <= 299
        End Get
    End Property

    ''' <summary>
    ''' Returns the trimmed top-level string "message" when it is present and not blank; a
    ''' non-object root, a non-string value or whitespace yields fallbackMessage.
    ''' </summary>
    Friend Function GetMessage(fallbackMessage As String) As String
        If Document IsNot Nothing AndAlso Document.RootElement.ValueKind = JsonValueKind.Object Then
            Dim messageElement As JsonElement
            If Document.RootElement.TryGetProperty("message", messageElement) AndAlso messageElement.ValueKind = JsonValueKind.String Then
                Dim message = messageElement.GetString()
                If Not String.IsNullOrWhiteSpace(message) Then Return message.Trim()
            End If
        End If
        Return fallbackMessage
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Document.Dispose()
    End Sub

End Class

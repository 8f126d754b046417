' Part of the KaraPlayer Online stand-in (see OnlineServer.vb): accounts, installations, venues,
' requests and songbooks held in memory, and the V4 and legacy endpoints that work on them.
' Every account starts unpaid; only a test's own call to SetAccountPaid makes one paid.
Imports System.Globalization
Imports System.Text.Json
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security

Public NotInheritable Class OnlineService

    Private Const CodeLetters As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
    Private Shared ReadOnly RequestStatuses As String() = {"Queued", "UpNext", "Ignored", "Removed", "Completed"}
    Private ReadOnly _lock As New Object()
    Private ReadOnly _random As New SecureRandom()
    Private ReadOnly _accounts As New Dictionary(Of String, StandInAccount)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _installations As New Dictionary(Of String, StandInInstallation)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _uploads As New Dictionary(Of Integer, StandInUpload)()
    Private _lastID As Integer = 100

    Public ReadOnly Property Venues As New List(Of StandInVenue)()
    Public ReadOnly Property Songbooks As New List(Of StandInSongbook)()
    ''' <summary>The key register_venue.php accepts. With none set, every registration is refused.</summary>
    Public Property RegistrationKey As String

#Region "Calls for tests"

    ''' <summary>Marks an account paid or unpaid (accounts start unpaid).</summary>
    Public Sub SetAccountPaid(email As String, paid As Boolean)
        SyncLock _lock
            GetAccount(email).Paid = paid
        End SyncLock
    End Sub

    ''' <summary>Issues a one-use activation code for the account, as a purchase would.</summary>
    Public Function CreateActivationCode(email As String) As String
        SyncLock _lock
            Dim Code = RandomCode(10)
            GetAccount(email).ActivationCodes.Add(Code)
            Return Code
        End SyncLock
    End Function

    Public Function FindInstallation(installationGuid As String) As StandInInstallation
        SyncLock _lock
            Dim Installation As StandInInstallation = Nothing
            _installations.TryGetValue(If(installationGuid, String.Empty), Installation)
            Return Installation
        End SyncLock
    End Function

    Public Function FindVenue(venueCode As String) As StandInVenue
        SyncLock _lock
            Return Venues.FirstOrDefault(Function(v) String.Equals(v.VenueCode, If(venueCode, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function

    ''' <summary>
    ''' Submits a request as a singer's phone would. Refused while the venue's public requests are
    ''' closed or when the requester is blocked.
    ''' </summary>
    Public Function SubmitRequest(venueCode As String, singerName As String, artist As String, title As String,
                                  Optional requesterToken As String = "", Optional keyOrNote As String = "",
                                  Optional requestNote As String = "") As StandInRequest
        SyncLock _lock
            Dim Venue = FindVenue(venueCode)
            If Venue Is Nothing Then Throw New InvalidOperationException("Unknown venue code.")
            OpenIfScheduled(Venue)
            If CInt(Venue.Settings("PublicRequestsOpen")) = 0 Then Throw New InvalidOperationException("Requests are closed at this venue.")
            If Venue.BlockedRequesters.Contains(requesterToken) Then Throw New InvalidOperationException("This requester is blocked at this venue.")
            Dim Request As New StandInRequest() With {
                .RequestID = NextID(), .SingerName = singerName, .Artist = artist, .Title = title,
                .RequesterToken = requesterToken, .KeyOrNote = keyOrNote, .RequestNote = requestNote,
                .SubmittedAt = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)}
            Venue.Requests.Add(Request)
            Return Request
        End SyncLock
    End Function

#End Region

#Region "V4 API"

    Friend Function HandleV4(endpoint As String, request As HttpRequest) As HttpReply
        Dim Body As JsonElement
        Try
            Using Document = JsonDocument.Parse(request.Body)
                Body = Document.RootElement.Clone()
            End Using
        Catch ex As JsonException
            Return Failure(400, "BAD_REQUEST", "The request body is not JSON.")
        End Try
        If Body.ValueKind <> JsonValueKind.Object Then Return Failure(400, "BAD_REQUEST", "The request body is not a JSON object.")
        If Not {"activate.php", "status.php", "venues.php", "requests.php", "venue_settings.php", "songbooks.php", "songbook_upload.php"}.Contains(endpoint) Then
            Return Failure(404, "NOT_FOUND", "Unknown endpoint.")
        End If

        SyncLock _lock
            If endpoint = "activate.php" Then Return Activate(Body)
            Dim Installation As StandInInstallation = Nothing
            Dim Refusal = CheckSignature(request, Installation)
            If Refusal IsNot Nothing Then Return Refusal
            Dim Account = GetAccount(Installation.Email)
            If Not Account.Paid Then Return Failure(402, "SUBSCRIPTION_INACTIVE", "KaraPlayer Online access is not active for this account. Renew it to use the online services.")
            If endpoint = "status.php" Then
                Return Success("KaraPlayer Online access is active.", Data("plan_name", "KaraPlayer Online", "maximum_installations", 0, "maximum_active_venues", 0, "billing_interval", "MONTHLY"))
            End If
            If endpoint = "venues.php" Then Return VenuesAction(Body, Account)

            Dim Venue = Venues.FirstOrDefault(Function(v) v.OwnerEmail = Account.Email AndAlso String.Equals(v.VenueCode, Text(Body, "venue_code"), StringComparison.OrdinalIgnoreCase))
            If Venue Is Nothing Then Return Failure(404, "VENUE_NOT_FOUND", "This venue is not registered to the account.")
            Select Case endpoint
                Case "requests.php" : Return RequestsAction(Body, Venue)
                Case "venue_settings.php" : Return SettingsAction(Body, Venue)
                Case "songbooks.php" : Return SongbooksAction(Body, Venue, Account)
                Case Else : Return UploadAction(Body, Account)
            End Select
        End SyncLock
    End Function

    Private Function Activate(body As JsonElement) As HttpReply
        Dim Account As StandInAccount = Nothing
        If Not _accounts.TryGetValue(Text(body, "email").ToLowerInvariant(), Account) OrElse Not Account.Paid Then
            Return Failure(402, "SUBSCRIPTION_INACTIVE", "KaraPlayer Online access is not active for this account. Buy or renew access, then activate this computer.")
        End If
        Dim Code = Text(body, "activation_code")
        If Not Account.ActivationCodes.Contains(Code) Then Return Failure(401, "ACTIVATION_CODE_INVALID", "The one-use code is not valid for this account.")
        Dim InstallationGuid = Text(body, "installation_guid").ToLowerInvariant()
        Dim Key = ReadPublicKey(Text(body, "public_key_pem"))
        If Not Guid.TryParse(InstallationGuid, Nothing) OrElse Key Is Nothing Then Return Failure(400, "BAD_REQUEST", "The installation identity or public key is not valid.")

        Account.ActivationCodes.Remove(Code)
        Dim Installation As StandInInstallation = Nothing
        If Not _installations.TryGetValue(InstallationGuid, Installation) Then
            Installation = New StandInInstallation() With {.InstallationID = NextID(), .InstallationGuid = InstallationGuid}
            _installations(InstallationGuid) = Installation
        End If
        Installation.Email = Account.Email
        Installation.PublicKeyPem = Text(body, "public_key_pem")
        Installation.Key = Key
        Installation.InstallationName = Text(body, "installation_name")
        Installation.AppVersion = Text(body, "app_version")
        Installation.LegacyAppInstanceGuid = Text(body, "legacy_app_instance_guid")
        Return Success("This computer is activated for KaraPlayer Online.", Data("installation_id", CLng(Installation.InstallationID)))
    End Function

    ''' <summary>
    ''' Checks the installation's signature over "POST\npath\ntimestamp\nnonce\nsha256hex(body)\nguid"
    ''' with the key registered at activation, the time (within 300 seconds) and that the nonce is new.
    ''' </summary>
    Private Function CheckSignature(request As HttpRequest, ByRef installation As StandInInstallation) As HttpReply
        Dim InstallationGuid = request.Header("X-KaraPlayer-Installation").ToLowerInvariant()
        If Not _installations.TryGetValue(InstallationGuid, installation) Then Return Failure(401, "INSTALLATION_UNKNOWN", "This computer is not activated for KaraPlayer Online.")
        Dim Timestamp = request.Header("X-KaraPlayer-Timestamp")
        Dim Seconds As Long
        If Not Long.TryParse(Timestamp, Seconds) OrElse Math.Abs(DateTimeOffset.UtcNow.ToUnixTimeSeconds() - Seconds) > 300 Then
            Return Failure(401, "TIMESTAMP_INVALID", "The request time is more than five minutes from the server's time.")
        End If
        Dim Nonce = request.Header("X-KaraPlayer-Nonce")
        If Nonce.Length = 0 OrElse installation.SeenNonces.Contains(Nonce) Then Return Failure(401, "REQUEST_REPLAYED", "This request was already received.")
        Dim CanonicalText = "POST" & vbLf & request.Path & vbLf & Timestamp & vbLf & Nonce & vbLf & OnlineServer.Sha256Hex(request.Body) & vbLf & InstallationGuid
        Dim Valid As Boolean
        Try
            Dim Verifier = SignerUtilities.GetSigner("SHA-256withECDSA")
            Verifier.Init(False, installation.Key)
            Dim CanonicalBytes = Encoding.UTF8.GetBytes(CanonicalText)
            Verifier.BlockUpdate(CanonicalBytes, 0, CanonicalBytes.Length)
            Dim Signature = request.Header("X-KaraPlayer-Signature").Replace("-"c, "+"c).Replace("_"c, "/"c)
            Valid = Verifier.VerifySignature(Convert.FromBase64String(Signature & New String("="c, (4 - Signature.Length Mod 4) Mod 4)))
        Catch ex As Exception
            Valid = False
        End Try
        If Not Valid Then Return Failure(401, "SIGNATURE_INVALID", "The request signature is not valid.")
        installation.SeenNonces.Add(Nonce)
        Return Nothing
    End Function

    Private Function VenuesAction(body As JsonElement, account As StandInAccount) As HttpReply
        Select Case Text(body, "action")
            Case "create"
                Dim VenueName = Text(body, "venue_name")
                Dim LocalVenueGuid = Text(body, "local_venue_guid")
                If VenueName.Length = 0 OrElse LocalVenueGuid.Length = 0 Then Return Failure(400, "BAD_REQUEST", "The venue name and local venue ID are required.")
                Dim Venue = Venues.FirstOrDefault(Function(v) v.OwnerEmail = account.Email AndAlso v.LocalVenueGuid = LocalVenueGuid)
                If Venue Is Nothing Then
                    Venue = NewVenue()
                    Venue.OwnerEmail = account.Email
                    Venue.LocalVenueGuid = LocalVenueGuid
                End If
                Venue.VenueName = VenueName
                Venue.Status = "Active"
                Return Success("The venue is registered for KaraPlayer Online.", Data("venue_code", Venue.VenueCode, "venue_id", Venue.VenueID, "venue_name", Venue.VenueName))
            Case "list"
                Return Success("", Data("venues", Venues.Where(Function(v) v.OwnerEmail = account.Email).Select(Function(v) CObj(Data("venue_code", v.VenueCode, "venue_id", v.VenueID, "venue_name", v.VenueName, "venue_status", v.Status))).ToList()))
        End Select
        Return Failure(400, "BAD_REQUEST", "Unknown venue action.")
    End Function

    Private Function RequestsAction(body As JsonElement, venue As StandInVenue) As HttpReply
        Select Case Text(body, "action")
            Case "list_pending"
                Return Success("", Data("requests", venue.Requests.Where(Function(r) Not r.Fetched).Select(Function(r) CObj(Data(
                    "request_id", r.RequestID, "venue_code", venue.VenueCode, "singer_name", r.SingerName, "artist", r.Artist, "title", r.Title,
                    "key_or_note", r.KeyOrNote, "request_note", r.RequestNote, "requester_token", r.RequesterToken,
                    "submitted_at", r.SubmittedAt, "request_status", r.Status))).ToList()))
            Case "mark_fetched"
                Dim IDs As New HashSet(Of Integer)()
                Dim Values As JsonElement
                If body.TryGetProperty("request_ids", Values) AndAlso Values.ValueKind = JsonValueKind.Array Then
                    For Each Value In Values.EnumerateArray()
                        Dim ID As Integer
                        If Value.ValueKind = JsonValueKind.Number AndAlso Value.TryGetInt32(ID) Then IDs.Add(ID)
                    Next
                End If
                Dim Marked = venue.Requests.Where(Function(r) IDs.Contains(r.RequestID)).ToList()
                Marked.ForEach(Sub(r) r.Fetched = True)
                Return Success("", Data("updated_count", Marked.Count))
            Case "send_message", "update_status"
                Dim Request = venue.Requests.FirstOrDefault(Function(r) r.RequestID = Number(body, "request_id"))
                If Request Is Nothing Then Return Failure(404, "REQUEST_NOT_FOUND", "This request is not at this venue.")
                If Text(body, "action") = "send_message" Then
                    Dim Message = Text(body, "message")
                    If Message.Length = 0 OrElse Message.Length > 300 Then Return Failure(400, "BAD_REQUEST", "A message must be 1 to 300 characters.")
                    Request.Messages.Add(Message)
                    Return Success("The message was sent.", Data())
                End If
                Dim Status = RequestStatuses.FirstOrDefault(Function(s) s = Text(body, "status"))
                If Status Is Nothing Then Return Failure(400, "BAD_REQUEST", "Unknown request status.")
                Request.Status = Status
                Request.RepeatAlert = Flag(body, "repeat_alert")
                Return Success("The request status was updated.", Data())
            Case "set_requester_block"
                Dim Token = Text(body, "requester_token")
                If Token.Length = 0 Then Return Failure(400, "BAD_REQUEST", "The requester token is missing.")
                If Flag(body, "blocked") Then venue.BlockedRequesters.Add(Token) Else venue.BlockedRequesters.Remove(Token)
                Return Success(If(Flag(body, "blocked"), "The requester is blocked.", "The requester is unblocked."), Data())
        End Select
        Return Failure(400, "BAD_REQUEST", "Unknown request action.")
    End Function

    Private Function SettingsAction(body As JsonElement, venue As StandInVenue) As HttpReply
        Dim Settings = venue.Settings
        Select Case Text(body, "action")
            Case "get"
                OpenIfScheduled(venue)
                Return Success("", Data("settings", Settings))
            Case "set_availability"
                Settings("PublicRequestsOpen") = If(Flag(body, "public_requests_open"), 1, 0)
                Return Success(If(Flag(body, "public_requests_open"), "Requests are open.", "Requests are closed."), Data())
            Case "set_request_limit"
                If Number(body, "limit_per_session") < 1 OrElse Number(body, "limit_per_session") > 10 Then Return Failure(400, "BAD_REQUEST", "The request limit must be 1 to 10.")
                venue.RequestLimitEnabled = Flag(body, "limit_enabled")
                venue.RequestLimitPerSession = Number(body, "limit_per_session")
                Return Success("The request limit was saved.", Data())
            Case "set_schedule"
                Dim Mode = {"None", "OneOff", "Weekly"}.FirstOrDefault(Function(m) m = Text(body, "schedule_mode"))
                Dim Zone As TimeZoneInfo = Nothing
                Dim OpenAt As DateTime
                Dim WeeklyTime As DateTime
                If Mode Is Nothing OrElse Not TryFindZone(Text(body, "timezone"), Zone) OrElse
                   (Mode = "OneOff" AndAlso Not DateTime.TryParseExact(Text(body, "one_off_open_at"), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, OpenAt)) OrElse
                   (Mode = "Weekly" AndAlso (Number(body, "weekly_day") < 1 OrElse Number(body, "weekly_day") > 7 OrElse Not DateTime.TryParseExact(Text(body, "weekly_time"), "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, WeeklyTime))) Then
                    Return Failure(400, "BAD_REQUEST", "The opening schedule is not valid.")
                End If
                Settings("PublicRequestsScheduleMode") = Mode
                Settings("PublicRequestsScheduleTimezone") = Text(body, "timezone")
                Settings("PublicRequestsOneOffDateTime") = If(Mode = "OneOff", Text(body, "one_off_open_at"), "")
                Settings("PublicRequestsOneOffFired") = 0
                Settings("PublicRequestsWeeklyDay") = If(Mode = "Weekly", Number(body, "weekly_day"), 0)
                Settings("PublicRequestsWeeklyTime") = If(Mode = "Weekly", Text(body, "weekly_time"), "")
                Return Success("The opening schedule was saved.", Data())
        End Select
        Return Failure(400, "BAD_REQUEST", "Unknown settings action.")
    End Function

    ''' <summary>Opens public requests once a one-off or weekly opening time has passed in the venue's zone.</summary>
    Private Shared Sub OpenIfScheduled(venue As StandInVenue)
        Dim Settings = venue.Settings
        Dim Zone As TimeZoneInfo = Nothing
        If Not TryFindZone(CStr(Settings("PublicRequestsScheduleTimezone")), Zone) Then Return
        Dim LocalNow = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, Zone)
        Dim Today = LocalNow.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim DueAt As DateTime
        Select Case CStr(Settings("PublicRequestsScheduleMode"))
            Case "OneOff"
                If CInt(Settings("PublicRequestsOneOffFired")) <> 0 OrElse Not DateTime.TryParseExact(CStr(Settings("PublicRequestsOneOffDateTime")), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, DueAt) OrElse LocalNow < DueAt Then Return
                Settings("PublicRequestsOneOffFired") = 1
            Case "Weekly"
                Dim WeekDay = If(LocalNow.DayOfWeek = DayOfWeek.Sunday, 7, CInt(LocalNow.DayOfWeek))
                If WeekDay <> CInt(Settings("PublicRequestsWeeklyDay")) OrElse CStr(Settings("PublicRequestsWeeklyLastOpenedDate")) = Today OrElse
                   Not DateTime.TryParseExact(Today & " " & CStr(Settings("PublicRequestsWeeklyTime")), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, DueAt) OrElse LocalNow < DueAt Then Return
                Settings("PublicRequestsWeeklyLastOpenedDate") = Today
            Case Else
                Return
        End Select
        Settings("PublicRequestsOpen") = 1
        Settings("PublicRequestsLastScheduledOpenAt") = LocalNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Sub

    Private Shared Function TryFindZone(zoneID As String, ByRef zone As TimeZoneInfo) As Boolean
        Try
            zone = TimeZoneInfo.FindSystemTimeZoneById(zoneID)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function SongbooksAction(body As JsonElement, venue As StandInVenue, account As StandInAccount) As HttpReply
        Dim Owned = Songbooks.Where(Function(s) s.OwnerEmail = account.Email).ToList()
        Select Case Text(body, "action")
            Case "list"
                Dim Result = Data("songbooks", Owned.Select(Function(s) CObj(Data("songbook_id", s.SongbookID, "songbook_name", s.SongbookName, "song_count", s.Songs.Count, "is_master", If(s.IsMaster, 1, 0)))).ToList())
                Dim Assigned = Owned.FirstOrDefault(Function(s) s.SongbookID = venue.AssignedSongbookID)
                If Assigned IsNot Nothing Then Result("assigned_songbook") = Data("songbook_id", Assigned.SongbookID, "songbook_name", Assigned.SongbookName, "song_count", Assigned.Songs.Count)
                Return Success("", Result)
            Case "assign", "delete"
                Dim Songbook = Owned.FirstOrDefault(Function(s) s.SongbookID = Number(body, "songbook_id"))
                If Songbook Is Nothing Then Return Failure(404, "SONGBOOK_NOT_FOUND", "This songbook is not in the account.")
                If Text(body, "action") = "assign" Then
                    venue.AssignedSongbookID = Songbook.SongbookID
                    Return Success("The songbook is assigned to the venue.", Data())
                End If
                If Songbook.IsMaster Then Return Failure(409, "SONGBOOK_IS_MASTER", "The master songbook cannot be deleted.")
                Songbooks.Remove(Songbook)
                For Each Other In Venues.Where(Function(v) v.AssignedSongbookID = Songbook.SongbookID)
                    Other.AssignedSongbookID = 0
                Next
                Return Success("The songbook was deleted.", Data())
        End Select
        Return Failure(400, "BAD_REQUEST", "Unknown songbook action.")
    End Function

    Private Function UploadAction(body As JsonElement, account As StandInAccount) As HttpReply
        Dim Mode = Text(body, "mode")
        If Mode = "start" Then
            If Text(body, "songbook_name").Length = 0 Then Return Failure(400, "BAD_REQUEST", "The songbook name is missing.")
            Dim Started As New StandInUpload() With {.UploadID = NextID(), .UploadToken = RandomCode(32), .OwnerEmail = account.Email, .SongbookName = Text(body, "songbook_name")}
            _uploads(Started.UploadID) = Started
            Return Success("", Data("upload_id", Started.UploadID, "upload_token", Started.UploadToken))
        End If
        Dim Upload As StandInUpload = Nothing
        If Not _uploads.TryGetValue(Number(body, "upload_id"), Upload) OrElse Upload.OwnerEmail <> account.Email OrElse Upload.UploadToken <> Text(body, "upload_token") Then
            Return Failure(404, "UPLOAD_NOT_FOUND", "This songbook upload is not open.")
        End If
        Select Case Mode
            Case "batch"
                Dim Songs As JsonElement
                Dim Received, Inserted, Duplicates, Skipped As Integer
                If body.TryGetProperty("songs", Songs) AndAlso Songs.ValueKind = JsonValueKind.Array Then
                    For Each Song In Songs.EnumerateArray()
                        Received += 1
                        Dim Artist = If(Song.ValueKind = JsonValueKind.Object, Text(Song, "artist"), "")
                        Dim Title = If(Song.ValueKind = JsonValueKind.Object, Text(Song, "title"), "")
                        If Artist.Length = 0 OrElse Title.Length = 0 Then
                            Skipped += 1
                        ElseIf Upload.Songs.Any(Function(s) String.Equals(s.Key, Artist, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(s.Value, Title, StringComparison.OrdinalIgnoreCase)) Then
                            Duplicates += 1
                        Else
                            Upload.Songs.Add(New KeyValuePair(Of String, String)(Artist, Title))
                            Inserted += 1
                        End If
                    Next
                End If
                Return Success("", Data("received_count", Received, "inserted_count", Inserted, "duplicate_count", Duplicates, "skipped_count", Skipped))
            Case "finish"
                _uploads.Remove(Upload.UploadID)
                ' A songbook uploaded again under the same name keeps its ID and takes the new songs.
                Dim Songbook = Songbooks.FirstOrDefault(Function(s) s.OwnerEmail = account.Email AndAlso String.Equals(s.SongbookName, Upload.SongbookName, StringComparison.OrdinalIgnoreCase))
                If Songbook Is Nothing Then
                    Songbook = New StandInSongbook() With {.SongbookID = NextID(), .OwnerEmail = account.Email, .SongbookName = Upload.SongbookName}
                    Songbooks.Add(Songbook)
                End If
                Songbook.Songs.Clear()
                Songbook.Songs.AddRange(Upload.Songs)
                Return Success("The songbook was published.", Data("songbook_id", Songbook.SongbookID, "total_inserted_count", Songbook.Songs.Count))
            Case "cancel"
                _uploads.Remove(Upload.UploadID)
                Return Success("The songbook upload was cancelled.", Data())
        End Select
        Return Failure(400, "BAD_REQUEST", "Unknown upload mode.")
    End Function

#End Region

#Region "Legacy API"

    ''' <summary>
    ''' The pre-V4 endpoints the program still calls outside the V4 gate: registration (and the
    ''' venue-name repair) with the registration key, the others with the venue's private key.
    ''' </summary>
    Friend Function HandleLegacy(endpoint As String, request As HttpRequest) As HttpReply
        Dim Key As String = Nothing
        request.Query.TryGetValue("key", Key)
        SyncLock _lock
            Select Case endpoint.ToLowerInvariant()
                Case "register_venue.php"
                    If String.IsNullOrEmpty(RegistrationKey) OrElse Key <> RegistrationKey Then Return LegacyFailure(403, "The registration key is not valid.")
                    Dim Body = ReadLegacyBody(request)
                    Dim VenueName = Text(Body, "venue_name")
                    If Text(Body, "local_venue_guid").Length = 0 Then
                        ' The venue-name repair sends only the code and the name.
                        Dim Known = FindVenue(Text(Body, "venue_code"))
                        If Known Is Nothing OrElse VenueName.Length = 0 Then Return LegacyFailure(404, "No venue has this code.")
                        Known.VenueName = VenueName
                        Return LegacySuccess("The venue name was updated.", Data("venue_code", Known.VenueCode, "venue_id", Known.VenueID))
                    End If
                    Dim Venue = Venues.FirstOrDefault(Function(v) v.AppInstanceGuid = Text(Body, "app_instance_guid") AndAlso v.LocalVenueGuid = Text(Body, "local_venue_guid"))
                    Dim AlreadyRegistered = Venue IsNot Nothing
                    If Not AlreadyRegistered Then
                        Venue = NewVenue()
                        Venue.AppInstanceGuid = Text(Body, "app_instance_guid")
                        Venue.LocalVenueGuid = Text(Body, "local_venue_guid")
                        Venue.PrivateApiKey = RandomCode(32)
                    End If
                    Venue.VenueName = VenueName
                    Venue.Status = "Active"
                    Return LegacySuccess("Online venue activated.", Data("venue_code", Venue.VenueCode, "venue_id", Venue.VenueID, "already_registered", If(AlreadyRegistered, 1, 0),
                                                                       "private_api_key", Venue.PrivateApiKey, "private_api_key_version", 1))
                Case "set_venue_online_status.php", "update_request_status.php", "update_requester_block.php"
                    Dim Body = If(request.Method = "POST", ReadLegacyBody(request), Nothing)
                    Dim VenueCode As String = Nothing
                    If Not request.Query.TryGetValue("venue_code", VenueCode) Then VenueCode = Text(Body, "venue_code")
                    Dim Venue = FindVenue(VenueCode)
                    If Venue Is Nothing OrElse String.IsNullOrEmpty(Venue.PrivateApiKey) OrElse Key <> Venue.PrivateApiKey Then Return LegacyFailure(403, "The venue code or key is not valid.")
                    If endpoint = "set_venue_online_status.php" Then
                        Venue.Status = Text(Body, "venue_status")
                        Return LegacySuccess("The venue status was updated.", Data())
                    End If
                    If endpoint = "update_requester_block.php" Then
                        If Query(request, "blocked") = "1" Then Venue.BlockedRequesters.Add(Query(request, "requester_token")) Else Venue.BlockedRequesters.Remove(Query(request, "requester_token"))
                        Return LegacySuccess("The requester block was updated.", Data())
                    End If
                    Dim SongRequest = Venue.Requests.FirstOrDefault(Function(r) r.RequestID.ToString(CultureInfo.InvariantCulture) = Query(request, "request_id"))
                    Dim Status = RequestStatuses.FirstOrDefault(Function(s) s = Query(request, "status"))
                    If SongRequest Is Nothing OrElse Status Is Nothing Then Return LegacyFailure(404, "The request or status is not known.")
                    SongRequest.Status = Status
                    SongRequest.RepeatAlert = Query(request, "repeat_alert") = "1"
                    Return LegacySuccess("The request status was updated.", Data("updated_count", 1))
            End Select
        End SyncLock
        Return LegacyFailure(404, "Unknown endpoint.")
    End Function

    Private Shared Function ReadLegacyBody(request As HttpRequest) As JsonElement
        Try
            Using Document = JsonDocument.Parse(request.Body)
                Return Document.RootElement.Clone()
            End Using
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

    Private Shared Function Query(request As HttpRequest, name As String) As String
        Dim Value As String = Nothing
        Return If(request.Query.TryGetValue(name, Value), Value.Trim(), String.Empty)
    End Function

#End Region

#Region "Helpers"

    Private Function GetAccount(email As String) As StandInAccount
        Dim Key = If(email, String.Empty).Trim().ToLowerInvariant()
        Dim Account As StandInAccount = Nothing
        If Not _accounts.TryGetValue(Key, Account) Then
            Account = New StandInAccount() With {.Email = Key}
            _accounts(Key) = Account
        End If
        Return Account
    End Function

    Private Function NewVenue() As StandInVenue
        Dim Code As String
        Do
            Code = RandomCode(6)
        Loop While Venues.Any(Function(v) v.VenueCode = Code)
        Dim Venue As New StandInVenue() With {.VenueID = NextID(), .VenueCode = Code}
        Venues.Add(Venue)
        Return Venue
    End Function

    Private Function NextID() As Integer
        _lastID += 1
        Return _lastID
    End Function

    Private Function RandomCode(length As Integer) As String
        Dim Code As New StringBuilder()
        For Index = 1 To length
            Code.Append(CodeLetters(_random.Next(CodeLetters.Length)))
        Next
        Return Code.ToString()
    End Function

    Private Shared Function ReadPublicKey(pem As String) As ECPublicKeyParameters
        Try
            Using Reader As New StringReader(pem)
                Return TryCast(New PemReader(Reader).ReadObject(), ECPublicKeyParameters)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>A trimmed JSON string property, or "" for anything else.</summary>
    Private Shared Function Text(element As JsonElement, name As String) As String
        Dim Value As JsonElement
        If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, Value) AndAlso Value.ValueKind = JsonValueKind.String Then Return Value.GetString().Trim()
        Return String.Empty
    End Function

    Private Shared Function Number(element As JsonElement, name As String) As Integer
        Dim Value As JsonElement
        Dim Result As Integer
        If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, Value) AndAlso Value.ValueKind = JsonValueKind.Number AndAlso Value.TryGetInt32(Result) Then Return Result
        Return 0
    End Function

    Private Shared Function Flag(element As JsonElement, name As String) As Boolean
        Dim Value As JsonElement
        If element.ValueKind <> JsonValueKind.Object OrElse Not element.TryGetProperty(name, Value) Then Return False
        Return Value.ValueKind = JsonValueKind.True OrElse (Value.ValueKind = JsonValueKind.Number AndAlso Value.GetDouble() <> 0)
    End Function

    Private Shared Function Data(ParamArray namesAndValues As Object()) As Dictionary(Of String, Object)
        Dim Result As New Dictionary(Of String, Object)()
        For Index = 0 To namesAndValues.Length - 2 Step 2
            Result(CStr(namesAndValues(Index))) = namesAndValues(Index + 1)
        Next
        Return Result
    End Function

    Private Shared Function Json(status As Integer, value As Object) As HttpReply
        Return New HttpReply(status, JsonSerializer.SerializeToUtf8Bytes(value), "application/json; charset=utf-8")
    End Function

    Private Shared Function Success(message As String, values As Dictionary(Of String, Object)) As HttpReply
        Return Json(200, Data("success", True, "message", message, "data", values))
    End Function

    Public Shared Function Failure(status As Integer, errorCode As String, message As String) As HttpReply
        Return Json(status, Data("success", False, "message", message, "data", Data("error_code", errorCode)))
    End Function

    Private Shared Function LegacySuccess(message As String, values As Dictionary(Of String, Object)) As HttpReply
        Return Json(200, Data("success", True, "message", message, "data", values))
    End Function

    Private Shared Function LegacyFailure(status As Integer, message As String) As HttpReply
        Return Json(status, Data("success", False, "message", message))
    End Function

#End Region

End Class

Public NotInheritable Class StandInAccount
    Public Property Email As String
    Public Property Paid As Boolean
    Public ReadOnly Property ActivationCodes As New HashSet(Of String)()
End Class

Public NotInheritable Class StandInInstallation
    Public Property InstallationID As Integer
    Public Property InstallationGuid As String
    Public Property Email As String
    Public Property PublicKeyPem As String
    Public Property InstallationName As String
    Public Property AppVersion As String
    Public Property LegacyAppInstanceGuid As String
    Friend Property Key As ECPublicKeyParameters
    Friend ReadOnly Property SeenNonces As New HashSet(Of String)()
End Class

Public NotInheritable Class StandInVenue
    Public Property VenueID As Integer
    Public Property VenueCode As String
    Public Property VenueName As String
    Public Property Status As String = "Active"
    ''' <summary>The account of a V4 venue; blank for a legacy one.</summary>
    Public Property OwnerEmail As String = String.Empty
    Public Property LocalVenueGuid As String = String.Empty
    ''' <summary>The installation and private key of a legacy venue; blank for a V4 one.</summary>
    Public Property AppInstanceGuid As String = String.Empty
    Public Property PrivateApiKey As String = String.Empty
    Public Property AssignedSongbookID As Integer
    Public Property RequestLimitEnabled As Boolean
    Public Property RequestLimitPerSession As Integer = 1
    Public ReadOnly Property Requests As New List(Of StandInRequest)()
    Public ReadOnly Property BlockedRequesters As New HashSet(Of String)()
    ''' <summary>The opening state and schedule, under the names venue_settings.php returns.</summary>
    Public ReadOnly Property Settings As New Dictionary(Of String, Object) From {
        {"PublicRequestsOpen", 0}, {"PublicRequestsScheduleMode", "None"}, {"PublicRequestsScheduleTimezone", "Europe/London"},
        {"PublicRequestsOneOffDateTime", ""}, {"PublicRequestsOneOffFired", 0}, {"PublicRequestsWeeklyDay", 0},
        {"PublicRequestsWeeklyTime", ""}, {"PublicRequestsWeeklyLastOpenedDate", ""}, {"PublicRequestsLastScheduledOpenAt", ""}}
End Class

Public NotInheritable Class StandInRequest
    Public Property RequestID As Integer
    Public Property SingerName As String
    Public Property Artist As String
    Public Property Title As String
    Public Property KeyOrNote As String
    Public Property RequestNote As String
    Public Property RequesterToken As String
    Public Property SubmittedAt As String
    Public Property Status As String = "Pending"
    Public Property Fetched As Boolean
    Public Property RepeatAlert As Boolean
    Public ReadOnly Property Messages As New List(Of String)()
End Class

Public NotInheritable Class StandInSongbook
    Public Property SongbookID As Integer
    Public Property OwnerEmail As String
    Public Property SongbookName As String
    Public ReadOnly Property Songs As New List(Of KeyValuePair(Of String, String))()

    ''' <summary>The program treats the songbook named "Master Songbook" as the master.</summary>
    Public ReadOnly Property IsMaster As Boolean
        Get
            Return String.Equals(SongbookName, "Master Songbook", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
End Class

Friend NotInheritable Class StandInUpload
    Public Property UploadID As Integer
    Public Property UploadToken As String
    Public Property OwnerEmail As String
    Public Property SongbookName As String
    Public ReadOnly Property Songs As New List(Of KeyValuePair(Of String, String))()
End Class

' Validates, shapes and forwards hosted-service requests in two layers. CommercialOnlineV4Runtime
' checks arguments and builds one dictionary per action. It sends that dictionary through
' SendSessionRequestAsync, which stamps an upper-cased venue_code, then through
' SendActivatedAsync, which refuses to send until the local identity is activated.
' CommercialOnlineV4ServiceCoordinator owns one runtime, keeps a selected venue code under a lock
' and forwards calls: it supplies that venue for request and settings actions, while songbook and
' singer-message calls take a venue per call. No method here is declared Async, so validation
' failures throw at the call site instead of faulting the returned task.
Imports System.Text.Json

''' <summary>
''' Built from one identity and one client, both created in the constructor; the client is the
''' resource this class releases on Dispose.
''' </summary>
Friend NotInheritable Class CommercialOnlineV4Runtime
    Implements IDisposable

    ''' <summary>
    ''' Loaded or created once per runtime and handed to the client; its installation ID and email
    ''' alone decide IsLocallyActivated.
    ''' </summary>
    Private ReadOnly _identity As CommercialOnlineV4Identity
    ''' <summary>
    ''' Every server call made by this class, whether signed, status or activation, goes through
    ''' this one instance.
    ''' </summary>
    Private ReadOnly _client As CommercialOnlineV4Client

    Friend Sub New()
        ' Checked before the identity is touched, so a disabled build creates nothing; the
        ' coordinator's constructor builds a runtime, so it fails the same way.
        If Not CommercialOnlineV4Configuration.IsDesktopEnabled Then
            Throw New InvalidOperationException("KaraPlayer Online is not enabled in this desktop build.")
        End If
        ' The identity has to exist first because the client is constructed from it.
        _identity = CommercialOnlineV4Identity.LoadOrCreate()
        ' Alongside the identity, the client receives a one-entry map from a key identifier to a
        ' PEM-encoded public key.
        _client = New CommercialOnlineV4Client(_identity, New Dictionary(Of String, String) From {
            {"kp-live-2026-01", "-----BEGIN PUBLIC KEY-----" & vbLf &
                "MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAEcfv/aU7YMYYUD5i0lePOAz1f6L/x" & vbLf &
                "Eeu5z2s14KiEpo1zyXAx1tpdMl77B4YclQQ4XhDAasH8tqw/hyt6UdwnJQ==" & vbLf &
                "-----END PUBLIC KEY-----"}
        })
    End Sub

    Friend ReadOnly Property IsLocallyActivated As Boolean
        Get
            ' Both parts are required: an installation ID above 0 with a blank email, or an email
            ' with ID 0, still counts as not activated. Every server call here except
            ' ActivateAsync depends on this check.
            Return _identity.ServerInstallationID > 0 AndAlso Not String.IsNullOrWhiteSpace(_identity.AccountEmail)
        End Get
    End Property

    Friend ReadOnly Property AccountEmail As String
        Get
            Return _identity.AccountEmail
        End Get
    End Property

    Friend ReadOnly Property InstallationGuid As Guid
        Get
            Return _identity.InstallationGuid
        End Get
    End Property

    ''' <summary>
    ''' The only server call not gated on IsLocallyActivated.
    ''' </summary>
    Friend Function ActivateAsync(emailAddress As String, activationCode As String, legacyAppInstanceGuid As String, cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        If String.IsNullOrWhiteSpace(emailAddress) Then Throw New ArgumentException("Enter the account email address.", NameOf(emailAddress))
        If String.IsNullOrWhiteSpace(activationCode) Then Throw New ArgumentException("Enter the one-use activation code.", NameOf(activationCode))
        ' The email and the code must be non-blank, but the legacy instance GUID is forwarded
        ' unchecked. The machine name and application product version are added here rather than
        ' by the caller.
        Return _client.ActivateAsync(emailAddress, activationCode, legacyAppInstanceGuid,
                                     Environment.MachineName, Application.ProductVersion, cancellationToken)
    End Function

    ''' <summary>
    ''' Uses the client's own status call instead of SendSignedAsync, but keeps the same activation
    ''' precondition.
    ''' </summary>
    Friend Function CheckStatusAsync(cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        If Not IsLocallyActivated Then Throw New InvalidOperationException("This computer has not yet been activated for KaraPlayer Online.")
        Return _client.CheckStatusAsync(cancellationToken)
    End Function

    Friend Function ListVenuesAsync(cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' Account-level actions go straight to SendActivatedAsync, so no venue_code is added to
        ' their payload.
        Return SendActivatedAsync("venues.php", New Dictionary(Of String, Object) From {
            {"action", "list"}
        }, cancellationToken)
    End Function

    Friend Function RegisterVenueAsync(venueName As String, localVenueGuid As String,
                                       cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' A null name or GUID becomes an empty string after trimming; an empty value is not
        ' rejected locally.
        Return SendActivatedAsync("venues.php", New Dictionary(Of String, Object) From {
            {"action", "create"},
            {"venue_name", (If(venueName, String.Empty)).Trim()},
            {"local_venue_guid", (If(localVenueGuid, String.Empty)).Trim()}
        }, cancellationToken)
    End Function

    Friend Function ListPendingRequestsAsync(venueCode As String, sessionToken As String,
                                             cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' Every request, settings and songbook action funnels through SendSessionRequestAsync,
        ' which adds and validates venue_code before the activation check.
        Return SendSessionRequestAsync("requests.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "list_pending"}
        }, cancellationToken)
    End Function


    Friend Function MarkRequestsFetchedAsync(venueCode As String, sessionToken As String,
                                             requestIDs As IEnumerable(Of Integer),
                                             cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        If requestIDs Is Nothing Then Throw New ArgumentNullException(NameOf(requestIDs))
        ' Keeps positive IDs only, drops duplicates and caps the batch at 100 in enumeration
        ' order. For {5, 0, 5, -2, 7} the payload is [5, 7]. IDs past the first 100 distinct valid
        ' ones are left out without error, so a caller with more needs further calls.
        Dim values = requestIDs.Where(Function(value) value > 0).Distinct().Take(100).ToArray()
        ' Checked after filtering, so an input made only of zeros and negatives is rejected just
        ' like an empty one.
        If values.Length = 0 Then Throw New ArgumentException("At least one valid request ID is required.", NameOf(requestIDs))
        Return SendSessionRequestAsync("requests.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "mark_fetched"},
            {"request_ids", values}
        }, cancellationToken)
    End Function
    Friend Function SendSingerMessageAsync(venueCode As String, remoteRequestID As Integer, message As String,
                                            cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        If remoteRequestID <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(remoteRequestID))
        Dim trimmedMessage As String = If(message, String.Empty).Trim()
        ' Length is judged after trimming: "  hi  " is sent as "hi", while a message of only
        ' spaces counts as 0 characters and is rejected, as is a 301-character one.
        If trimmedMessage.Length = 0 OrElse trimmedMessage.Length > 300 Then _
            Throw New ArgumentException("Enter a message of 1 to 300 characters.", NameOf(message))
        ' The request ID and message are checked before SendSessionRequestAsync validates the
        ' venue code, so a bad message with a blank venue reports the message error first.
        Return SendSessionRequestAsync("requests.php", venueCode, String.Empty, New Dictionary(Of String, Object) From {
            {"action", "send_message"},
            {"request_id", remoteRequestID},
            {"message", trimmedMessage}
        }, cancellationToken)
    End Function

    Friend Function UpdateRequestStatusAsync(venueCode As String, sessionToken As String,
                                             remoteRequestID As Integer, requestStatus As String,
                                             repeatAlert As Boolean,
                                             cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        If remoteRequestID <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(remoteRequestID))
        ' Only presence is checked; the status text is trimmed and sent without comparing it to
        ' any set of known values.
        If String.IsNullOrWhiteSpace(requestStatus) Then Throw New ArgumentException("The request status is missing.", NameOf(requestStatus))
        Return SendSessionRequestAsync("requests.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "update_status"},
            {"request_id", remoteRequestID},
            {"status", requestStatus.Trim()},
            {"repeat_alert", repeatAlert}
        }, cancellationToken)
    End Function


    Friend Function SetRequesterBlockedAsync(venueCode As String, sessionToken As String,
                                             requesterToken As String, blocked As Boolean,
                                             displayName As String, singerName As String,
                                             artist As String, title As String,
                                             remoteRequestID As Integer,
                                             cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ' Only the requester token is mandatory; the descriptive fields fall back to empty
        ' strings.
        If String.IsNullOrWhiteSpace(requesterToken) Then Throw New ArgumentException("The requester token is missing.", NameOf(requesterToken))
        ' remote_request_id is clamped with Math.Max, so -3 is sent as 0 while 42 passes through
        ' unchanged.
        Return SendSessionRequestAsync("requests.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "set_requester_block"},
            {"requester_token", requesterToken.Trim()},
            {"blocked", blocked},
            {"display_name", (If(displayName, String.Empty)).Trim()},
            {"singer_name", (If(singerName, String.Empty)).Trim()},
            {"artist", (If(artist, String.Empty)).Trim()},
            {"title", (If(title, String.Empty)).Trim()},
            {"remote_request_id", Math.Max(0, remoteRequestID)}
        }, cancellationToken)
    End Function

    Friend Function GetVenueSettingsAsync(venueCode As String, sessionToken As String, cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' Settings actions use a different endpoint but the same venue stamping and activation
        ' gate as request actions.
        Return SendSessionRequestAsync("venue_settings.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {{"action", "get"}}, cancellationToken)
    End Function

    Friend Function SetVenueAvailabilityAsync(venueCode As String, sessionToken As String, requestsOpen As Boolean, cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        Return SendSessionRequestAsync("venue_settings.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "set_availability"}, {"public_requests_open", requestsOpen}
        }, cancellationToken)
    End Function

    Friend Function SetVenueRequestLimitAsync(venueCode As String, sessionToken As String, limitEnabled As Boolean,
                                              limitPerSession As Integer,
                                              cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' The 1 to 10 range is enforced even when limitEnabled is False, so turning the limit off
        ' still needs a valid value such as 1.
        If limitPerSession < 1 OrElse limitPerSession > 10 Then Throw New ArgumentOutOfRangeException(NameOf(limitPerSession), "The request limit must be between 1 and 10.")
        Return SendSessionRequestAsync("venue_settings.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "set_request_limit"},
            {"limit_enabled", limitEnabled},
            {"limit_per_session", limitPerSession}
        }, cancellationToken)
    End Function

    Friend Function SetVenueScheduleAsync(venueCode As String, sessionToken As String, scheduleMode As String, timezone As String,
                                          oneOffOpenAt As String, weeklyDay As Integer, weeklyTime As String,
                                          cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' Nothing is validated locally: strings are only null-coalesced and trimmed, and weeklyDay
        ' is sent as given, so range and format are not checked here.
        Return SendSessionRequestAsync("venue_settings.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "set_schedule"},
            {"schedule_mode", (If(scheduleMode, String.Empty)).Trim()},
            {"timezone", (If(timezone, String.Empty)).Trim()},
            {"one_off_open_at", (If(oneOffOpenAt, String.Empty)).Trim()},
            {"weekly_day", weeklyDay},
            {"weekly_time", (If(weeklyTime, String.Empty)).Trim()}
        }, cancellationToken)
    End Function


    Friend Function ListSongbooksAsync(venueCode As String, sessionToken As String,
                                       cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        Return SendSessionRequestAsync("songbooks.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "list"}
        }, cancellationToken)
    End Function

    Friend Function AssignSongbookAsync(venueCode As String, sessionToken As String, songbookID As Integer,
                                        cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' A songbook ID of 0 or below is rejected before any venue or activation check.
        If songbookID <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(songbookID))
        Return SendSessionRequestAsync("songbooks.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "assign"},
            {"songbook_id", songbookID}
        }, cancellationToken)
    End Function

    Friend Function DeleteSongbookAsync(venueCode As String, sessionToken As String, songbookID As Integer,
                                        cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        If songbookID <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(songbookID))
        Return SendSessionRequestAsync("songbooks.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"action", "delete"},
            {"songbook_id", songbookID}
        }, cancellationToken)
    End Function

    Friend Function StartSongbookUploadAsync(venueCode As String, sessionToken As String, songbookName As String,
                                             cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' First step of an upload. Unlike the batch, finish and cancel steps, it needs no upload
        ' ID or token, and like them it uses the mode key instead of action.
        If String.IsNullOrWhiteSpace(songbookName) Then Throw New ArgumentException("The songbook name is missing.", NameOf(songbookName))
        Return SendSessionRequestAsync("songbook_upload.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"mode", "start"},
            {"songbook_name", songbookName.Trim()}
        }, cancellationToken)
    End Function

    Friend Function UploadSongbookBatchAsync(venueCode As String, sessionToken As String, uploadID As Integer,
                                             uploadToken As String,
                                             songs As IEnumerable(Of IDictionary(Of String, Object)),
                                             cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        If uploadID <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(uploadID))
        If String.IsNullOrWhiteSpace(uploadToken) Then Throw New ArgumentException("The songbook upload token is missing.", NameOf(uploadToken))
        If songs Is Nothing Then Throw New ArgumentNullException(NameOf(songs))
        ' At most 1000 songs go out per call and items past the first 1000 are dropped without
        ' error, so a 2500-song book needs three batch calls. An empty sequence is allowed and
        ' sends an empty array.
        Dim values = songs.Take(1000).ToArray()
        Return SendSessionRequestAsync("songbook_upload.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"mode", "batch"},
            {"upload_id", uploadID},
            {"upload_token", uploadToken.Trim()},
            {"songs", values}
        }, cancellationToken)
    End Function

    Friend Function FinishSongbookUploadAsync(venueCode As String, sessionToken As String, uploadID As Integer,
                                              uploadToken As String,
                                              cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ' Finish and cancel differ only in the mode string passed to the shared helper.
        Return CompleteSongbookUploadAsync("finish", venueCode, sessionToken, uploadID, uploadToken,
                                           cancellationToken)
    End Function

    Friend Function CancelSongbookUploadAsync(venueCode As String, sessionToken As String, uploadID As Integer,
                                              uploadToken As String,
                                              cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return CompleteSongbookUploadAsync("cancel", venueCode, sessionToken, uploadID, uploadToken,
                                           cancellationToken)
    End Function

    Private Function CompleteSongbookUploadAsync(mode As String, venueCode As String, sessionToken As String,
                                                 uploadID As Integer, uploadToken As String,
                                                 cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ' Same ID and token checks as the batch step, so each step after start rejects an ID of 0
        ' or a blank token before sending.
        If uploadID <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(uploadID))
        If String.IsNullOrWhiteSpace(uploadToken) Then Throw New ArgumentException("The songbook upload token is missing.", NameOf(uploadToken))
        Return SendSessionRequestAsync("songbook_upload.php", venueCode, sessionToken, New Dictionary(Of String, Object) From {
            {"mode", mode},
            {"upload_id", uploadID},
            {"upload_token", uploadToken.Trim()}
        }, cancellationToken)
    End Function

    ''' <summary>
    ''' Returns the trimmed string at data.propertyName. A missing response or document, a missing
    ''' or non-object data, a missing property or a non-string value all give an empty string. For
    ''' {"data":{"name":" ab1 "}}, reading "name" yields "ab1", while {"data":{"name":5}} yields "".
    ''' </summary>
    Friend Shared Function ReadString(response As CommercialOnlineV4Response, propertyName As String) As String
        If response Is Nothing OrElse response.Document Is Nothing Then Return String.Empty
        Dim data As JsonElement
        Dim value As JsonElement
        If response.Document.RootElement.TryGetProperty("data", data) AndAlso
           data.ValueKind = JsonValueKind.Object AndAlso
           data.TryGetProperty(propertyName, value) AndAlso
           value.ValueKind = JsonValueKind.String Then Return (If(value.GetString(), String.Empty)).Trim()
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns data.propertyName only when it is a JSON number that fits an Int32, and
    ''' fallbackValue otherwise. A value of 7 gives 7, while 7.5, 3000000000 or the string "7" all
    ''' give the fallback, which is 0 unless stated.
    ''' </summary>
    Friend Shared Function ReadInteger(response As CommercialOnlineV4Response, propertyName As String,
                                       Optional fallbackValue As Integer = 0) As Integer
        If response Is Nothing OrElse response.Document Is Nothing Then Return fallbackValue
        Dim data As JsonElement
        Dim value As JsonElement
        Dim number As Integer
        If response.Document.RootElement.TryGetProperty("data", data) AndAlso
           data.ValueKind = JsonValueKind.Object AndAlso
           data.TryGetProperty(propertyName, value) AndAlso
           value.ValueKind = JsonValueKind.Number AndAlso value.TryGetInt32(number) Then Return number
        Return fallbackValue
    End Function

    Private Function SendActivatedAsync(endpoint As String, requestData As IDictionary(Of String, Object), cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ' The activation check runs here, after any argument checks in the caller, so an
        ' unactivated computer still sees validation errors first.
        If Not IsLocallyActivated Then Throw New InvalidOperationException("This computer has not yet been activated for KaraPlayer Online.")
        Return _client.SendSignedAsync(endpoint, requestData, cancellationToken)
    End Function

    Private Function SendSessionRequestAsync(endpoint As String, venueCode As String, sessionToken As String, requestData As IDictionary(Of String, Object), cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        If String.IsNullOrWhiteSpace(venueCode) Then Throw New ArgumentException("The venue code is missing.", NameOf(venueCode))
        If requestData Is Nothing Then Throw New ArgumentNullException(NameOf(requestData))
        ' Writes into the caller's dictionary and overwrites any existing venue_code entry, so the
        ' dictionary must be mutable; " ab12 " is sent as "AB12".
        requestData("venue_code") = venueCode.Trim().ToUpperInvariant()
        Return SendActivatedAsync(endpoint, requestData, cancellationToken)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the client is released; the identity is not disposed here.
        _client.Dispose()
    End Sub
End Class

''' <summary>
''' Keeps a single runtime and the currently selected venue; besides LastStatusMessage, the venue
''' code and the disposed flag are its only changing state.
''' </summary>
Friend NotInheritable Class CommercialOnlineV4ServiceCoordinator
    Implements IDisposable

    Private ReadOnly _runtime As CommercialOnlineV4Runtime
    ''' <summary>
    ''' Guards every read and write of _venueCode, so SelectActiveVenue and RequireVenueCode see a
    ''' whole value when called from different threads.
    ''' </summary>
    Private ReadOnly _stateLock As New Object()
    ''' <summary>
    ''' Empty means no venue is selected; RequireVenueCode refuses to proceed until
    ''' SelectActiveVenue stores a non-blank code.
    ''' </summary>
    Private _venueCode As String = String.Empty
    Private _disposed As Boolean

    Friend Sub New()
        _runtime = New CommercialOnlineV4Runtime()
    End Sub

    Friend ReadOnly Property IsLocallyActivated As Boolean
        Get
            Return _runtime.IsLocallyActivated
        End Get
    End Property

    Friend ReadOnly Property AccountEmail As String
        Get
            Return _runtime.AccountEmail
        End Get
    End Property

    Friend ReadOnly Property InstallationGuid As Guid
        Get
            Return _runtime.InstallationGuid
        End Get
    End Property

    ''' <summary>
    ''' The text of the last status reply handled for this coordinator, as the account dialog's
    ''' access check describes it. Empty until a check has run.
    ''' </summary>
    Friend Property LastStatusMessage As String = String.Empty

    Friend Function ActivateAsync(emailAddress As String, activationCode As String,
                                  legacyAppInstanceGuid As String,
                                  cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ThrowIfDisposed()
        Return _runtime.ActivateAsync(emailAddress, activationCode, legacyAppInstanceGuid, cancellationToken)
    End Function

    Friend Function CheckStatusAsync(cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ThrowIfDisposed()
        Return _runtime.CheckStatusAsync(cancellationToken)
    End Function

    Friend Function ListVenuesAsync(cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        ThrowIfDisposed()
        Return _runtime.ListVenuesAsync(cancellationToken)
    End Function

    Friend Function RegisterVenueAsync(venueName As String, localVenueGuid As String,
                                       cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ThrowIfDisposed()
        Return _runtime.RegisterVenueAsync(venueName, localVenueGuid, cancellationToken)
    End Function

    Friend Sub SelectActiveVenue(venueCode As String)
        ThrowIfDisposed()
        ' Stores the code in the same form SendSessionRequestAsync produces, so " ab12 " selects
        ' "AB12". A blank code throws before the lock and leaves any earlier selection in place.
        Dim normalized As String = (If(venueCode, String.Empty)).Trim().ToUpperInvariant()
        If normalized.Length = 0 Then Throw New ArgumentException("The venue code is missing.",
                                                                  NameOf(venueCode))
        SyncLock _stateLock
            _venueCode = normalized
        End SyncLock
    End Sub

    Friend Function ListPendingRequestsAsync(cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ' Venue-scoped calls like this one read the selection through RequireVenueCode, which also
        ' does the disposal check; every call from this class passes an empty session token.
        Return _runtime.ListPendingRequestsAsync(RequireVenueCode(), String.Empty, cancellationToken)
    End Function


    Friend Function MarkRequestsFetchedAsync(requestIDs As IEnumerable(Of Integer),
                                             cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.MarkRequestsFetchedAsync(RequireVenueCode(), String.Empty, requestIDs, cancellationToken)
    End Function
    Friend Function SendSingerMessageAsync(venueCode As String, remoteRequestID As Integer, message As String,
                                            cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ThrowIfDisposed()
        ' Uses the caller's venue code instead of the selection; the runtime trims, upper-cases
        ' and validates it.
        Return _runtime.SendSingerMessageAsync(venueCode, remoteRequestID, message, cancellationToken)
    End Function

    Friend Function UpdateRequestStatusAsync(remoteRequestID As Integer, requestStatus As String,
                                             repeatAlert As Boolean,
                                             cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.UpdateRequestStatusAsync(RequireVenueCode(), String.Empty, remoteRequestID, requestStatus,
                                                 repeatAlert, cancellationToken)
    End Function


    Friend Function SetRequesterBlockedAsync(requesterToken As String, blocked As Boolean,
                                             displayName As String, singerName As String,
                                             artist As String, title As String,
                                             remoteRequestID As Integer,
                                             cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.SetRequesterBlockedAsync(RequireVenueCode(), String.Empty, requesterToken, blocked,
                                                 displayName, singerName, artist, title, remoteRequestID,
                                                 cancellationToken)
    End Function

    Friend Function GetVenueSettingsAsync(cancellationToken As Threading.CancellationToken) As Task(Of CommercialOnlineV4Response)
        Return _runtime.GetVenueSettingsAsync(RequireVenueCode(), String.Empty, cancellationToken)
    End Function

    Friend Function SetVenueAvailabilityAsync(requestsOpen As Boolean,
                                              cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.SetVenueAvailabilityAsync(RequireVenueCode(), String.Empty, requestsOpen, cancellationToken)
    End Function

    Friend Function SetVenueRequestLimitAsync(limitEnabled As Boolean, limitPerSession As Integer,
                                              cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.SetVenueRequestLimitAsync(RequireVenueCode(), String.Empty, limitEnabled,
                                                  limitPerSession, cancellationToken)
    End Function

    Friend Function SetVenueScheduleAsync(scheduleMode As String, timezone As String, oneOffOpenAt As String,
                                          weeklyDay As Integer, weeklyTime As String,
                                          cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.SetVenueScheduleAsync(RequireVenueCode(), String.Empty, scheduleMode, timezone,
                                              oneOffOpenAt, weeklyDay, weeklyTime, cancellationToken)
    End Function
    Friend Function ListSongbooksAsync(venueCode As String,
                                       cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ' Normalizes here without rejecting a blank code. An empty result is still refused by the
        ' runtime's SendSessionRequestAsync with the same "venue code is missing"
        ' ArgumentException that NormalizeRequiredVenueCode throws.
        Return _runtime.ListSongbooksAsync((If(venueCode, String.Empty)).Trim().ToUpperInvariant(),
                                           String.Empty, cancellationToken)
    End Function

    Friend Function AssignSongbookAsync(venueCode As String, songbookID As Integer,
                                        cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        ' Songbook calls take an explicit venue code that is checked here, before the runtime
        ' repeats the same trimming and upper-casing.
        Return _runtime.AssignSongbookAsync(NormalizeRequiredVenueCode(venueCode), String.Empty, songbookID,
                                            cancellationToken)
    End Function

    Friend Function DeleteSongbookAsync(venueCode As String, songbookID As Integer,
                                        cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.DeleteSongbookAsync(NormalizeRequiredVenueCode(venueCode), String.Empty, songbookID,
                                            cancellationToken)
    End Function

    Friend Function StartSongbookUploadAsync(venueCode As String, songbookName As String,
                                             cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.StartSongbookUploadAsync(NormalizeRequiredVenueCode(venueCode), String.Empty,
                                                 songbookName, cancellationToken)
    End Function

    Friend Function UploadSongbookBatchAsync(venueCode As String, uploadID As Integer, uploadToken As String,
                                             songs As IEnumerable(Of IDictionary(Of String, Object)),
                                             cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.UploadSongbookBatchAsync(NormalizeRequiredVenueCode(venueCode), String.Empty,
                                                 uploadID, uploadToken, songs, cancellationToken)
    End Function

    Friend Function FinishSongbookUploadAsync(venueCode As String, uploadID As Integer, uploadToken As String,
                                              cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.FinishSongbookUploadAsync(NormalizeRequiredVenueCode(venueCode), String.Empty, uploadID,
                                                  uploadToken, cancellationToken)
    End Function

    Friend Function CancelSongbookUploadAsync(venueCode As String, uploadID As Integer, uploadToken As String,
                                              cancellationToken As Threading.CancellationToken) _
        As Task(Of CommercialOnlineV4Response)
        Return _runtime.CancelSongbookUploadAsync(NormalizeRequiredVenueCode(venueCode), String.Empty, uploadID,
                                                  uploadToken, cancellationToken)
    End Function

    ''' <summary>
    ''' Null or whitespace becomes an empty string and is rejected; " x9 " is returned as "X9".
    ''' </summary>
    Private Shared Function NormalizeRequiredVenueCode(venueCode As String) As String
        Dim normalized As String = (If(venueCode, String.Empty)).Trim().ToUpperInvariant()
        If normalized.Length = 0 Then Throw New ArgumentException("The venue code is missing.", NameOf(venueCode))
        Return normalized
    End Function

    Private Function RequireVenueCode() As String
        ThrowIfDisposed()
        SyncLock _stateLock
            ' Throws InvalidOperationException until the first SelectActiveVenue call; the code is
            ' returned while the lock is held.
            If _venueCode.Length = 0 Then Throw New InvalidOperationException("Select or resume a venue before using its hosted services.")
            Return _venueCode
        End SyncLock
    End Function

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(CommercialOnlineV4ServiceCoordinator))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the first call disposes the runtime and later calls return at once; after that,
        ' every method that checks _disposed throws ObjectDisposedException.
        If _disposed Then Return
        _disposed = True
        _runtime.Dispose()
    End Sub
End Class

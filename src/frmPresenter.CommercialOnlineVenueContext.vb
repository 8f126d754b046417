' Keeps the presenter form linked to the hosted online request service for the venue in use, and
' pulls pending song requests, venue settings and subscription status from it. The venue check
' registers the venue with a request GUID read from the database, stores the code the server
' returns and selects it on the coordinator. The request check runs that venue check first, then
' syncs settings, lists requests, saves them and acknowledges them. Server results come back as
' disposable responses used inside Using blocks, and failures become exceptions that both checks
' catch, log and report. Each check sets a flag while it runs, and only the subscription check
' skips itself when its flag is already set.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Windows.Forms
Imports AxWMPLib
Imports KaraPlayer.YouTube
Imports NAudio.SoundTouch
Imports NAudio.Wave
Imports QRCoder
Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Passes CurrentVenueID and CurrentVenueName on unchanged, so the same guards on ID and name
    ''' apply to the venue in use.
    ''' </summary>
    Private Async Function EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(Optional ByVal statusUpdate As Action(Of String) = Nothing,
                                                                                     Optional ByVal cancellationToken As CancellationToken = Nothing) As Task(Of String)
        Return Await EnsureCommercialOnlineV4VenueContextForVenueAsync(
        CurrentVenueID,
        CurrentVenueName,
        statusUpdate,
        cancellationToken)
    End Function

    ''' <summary>
    ''' Returns the venue code the server gives back, trimmed and upper-cased. Every failure ends in
    ''' an exception: no valid venue, no local activation, failed installation access, a non-success
    ''' registration or a blank code. The database status and the coordinator's selected venue
    ''' change only after all of these checks pass.
    ''' </summary>
    Private Async Function EnsureCommercialOnlineV4VenueContextForVenueAsync(ByVal venueID As Integer,
                                                                             ByVal venueName As String,
                                                                             Optional ByVal statusUpdate As Action(Of String) = Nothing,
                                                                             Optional ByVal cancellationToken As CancellationToken = Nothing) As Task(Of String)
        ' A venue ID of zero or less, or a blank or whitespace name, means no venue has been
        ' started or resumed.
        If venueID <= 0 OrElse String.IsNullOrWhiteSpace(venueName) Then
            Throw New InvalidOperationException("Start or resume a venue before using KaraPlayer Online.")
        End If

        Dim coordinator As CommercialOnlineV4ServiceCoordinator = GetCommercialOnlineV4Coordinator()
        If Not coordinator.IsLocallyActivated Then
            Throw New InvalidOperationException("This computer has not been activated for KaraPlayer Online.")
        End If

        ' Awaited before the request GUID is read, so an access failure throws before the database
        ' or the registration call is touched.
        Await EnsureCommercialOnlineV4InstallationAccessAsync(cancellationToken)

        Dim venueRequestGuid As String = DatabaseHelper.GetOrCreateVenueOnlineRequestGuid(venueID)
        statusUpdate?.Invoke("Checking the active venue registration for KaraPlayer Online...")
        Dim registerResponse As CommercialOnlineV4Response =
        Await coordinator.RegisterVenueAsync(venueName, venueRequestGuid, cancellationToken)
        Dim venueCode As String
        ' Error text comes from the server message when there is one, with the given sentence as
        ' the fallback; the response is disposed once the code has been read.
        Using registerResponse
            If Not registerResponse.IsSuccessStatusCode Then
                Throw New InvalidOperationException(
                registerResponse.GetMessage("The active venue could not be registered for KaraPlayer Online."))
            End If

            ' The code is normalised here so it is stored and selected in one form; for example "
            ' ab12 " becomes "AB12".
            venueCode = CommercialOnlineV4Runtime.ReadString(registerResponse, "venue_code").Trim().ToUpperInvariant()
        End Using
        ' A blank code stops the method before anything is saved or selected.
        If String.IsNullOrWhiteSpace(venueCode) Then
            Throw New CryptographicException("The KaraPlayer Online server did not return a venue code.")
        End If

        ' Both codes are already upper-cased, so the database is written only when the stored code
        ' really differs from the server's.
        Dim localVenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(venueID).Trim().ToUpperInvariant()
        If Not String.Equals(localVenueCode, venueCode, StringComparison.OrdinalIgnoreCase) Then
            DatabaseHelper.SaveVenueOnlineRequestCode(venueID, venueCode)
        End If

        DatabaseHelper.SaveVenueOnlineRequestStatus(venueID, "Active online")
        coordinator.SelectActiveVenue(venueCode)
        Return venueCode
    End Function
    ''' <summary>
    ''' Shows KaraPlayer Online progress text in lblOnlineRequestsStatus, from any thread.
    ''' </summary>
    Private Sub UpdateCommercialOnlineV4VenueStatus(StatusText As String)
        ' The null check runs inside the marshalled lambda, so a label that is missing when the
        ' call runs is skipped rather than failing.
        KaraPlayerUiHost.SafeInvoke(Me, Sub() If lblOnlineRequestsStatus IsNot Nothing Then lblOnlineRequestsStatus.Text = StatusText)
    End Sub

    ''' <summary>
    ''' Runs one full request poll. silentMode only hides the status text and the error dialog;
    ''' logging and the connection-failure handling still run. The in-progress flag is cleared in
    ''' Finally whatever the outcome.
    ''' </summary>
    Private Async Function CheckCommercialOnlineV4RequestsNowAsync(ByVal silentMode As Boolean) As Task
        OnlineRequestsAutoCheckInProgress = True

        Try
            If Not silentMode AndAlso lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = "Checking for live requests from KaraPlayer Online..."
            End If

            ' The progress callback is passed only when the call is not silent and the label
            ' exists; no cancellation token is passed, so the default is used.
            Dim onlineVenueCode As String =
                Await EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(
                    If(silentMode OrElse lblOnlineRequestsStatus Is Nothing,
                        Nothing,
                        New Action(Of String)(AddressOf UpdateCommercialOnlineV4VenueStatus)))

            Dim coordinator As CommercialOnlineV4ServiceCoordinator = GetCommercialOnlineV4Coordinator()
            ' Settings are synced before requests are listed, so the opening state and venue
            ' labels reflect the server even if a later step throws.
            Await SyncCommercialOnlineV4VenueSettingsAsync(coordinator, Nothing)

            Dim requestsToApply As New List(Of DatabaseHelper.OnlineRequestSummary)()
            Using pendingResponse As CommercialOnlineV4Response =
                Await coordinator.ListPendingRequestsAsync(CancellationToken.None)
                ' A 5xx status or a 408 timeout raises the unavailable warning first, and the
                ' non-success check below still throws for it.
                If CInt(pendingResponse.StatusCode) >= 500 OrElse
                   pendingResponse.StatusCode = System.Net.HttpStatusCode.RequestTimeout Then
                    WarnOnlineServerUnavailable()
                End If

                If Not pendingResponse.IsSuccessStatusCode Then
                    Throw New InvalidOperationException(
                        pendingResponse.GetMessage("KaraPlayer Online could not load pending requests."))
                End If

                Dim root As JsonElement = pendingResponse.Document.RootElement
                Dim data As JsonElement
                Dim requests As JsonElement
                ' The expected shape is {"data":{"requests":[...]}}. Any other shape leaves the
                ' list empty instead of throwing, so the save and acknowledge steps still run with
                ' nothing fetched.
                If root.TryGetProperty("data", data) AndAlso
                   data.ValueKind = JsonValueKind.Object AndAlso
                   data.TryGetProperty("requests", requests) AndAlso
                   requests.ValueKind = JsonValueKind.Array Then
                    For Each requestElement As JsonElement In requests.EnumerateArray()
                        Dim remoteRequestID As Integer =
                            GetJsonInteger(requestElement, "request_id")
                        ' Entries whose request_id reads as zero or less are skipped and never
                        ' saved or acknowledged.
                        If remoteRequestID <= 0 Then
                            Continue For
                        End If

                        requestsToApply.Add(New DatabaseHelper.OnlineRequestSummary() With {
                        .RemoteRequestID = remoteRequestID,
                        .VenueCode = GetJsonString(requestElement, "venue_code"),
                        .SingerName = GetJsonString(requestElement, "singer_name"),
                        .Artist = GetJsonString(requestElement, "artist"),
                        .Title = GetJsonString(requestElement, "title"),
                        .KeyOrNote = GetJsonString(requestElement, "key_or_note"),
                        .RequestNote = GetJsonString(requestElement, "request_note"),
                        .RequesterToken = GetOnlineRequestRequesterTokenFromJson(requestElement),
                        .SubmittedAt = GetJsonString(requestElement, "submitted_at"),
                        .OnlineStatus = GetJsonString(requestElement, "request_status"),
                        .LocalStatus = "New"
                    })
                    Next
                End If
            End Using

            ' The count returned here is used for the status message at the end.
            Dim newRequestCount As Integer =
                DatabaseHelper.SaveFetchedOnlineRequests(
                CurrentShowID,
                CurrentVenueID,
                onlineVenueCode,
                requestsToApply)
            ' The database helper builds the acknowledgement list from the show, the venue, the
            ' venue code and the fetched entries.
            Dim requestsToAcknowledge As List(Of DatabaseHelper.OnlineRequestSummary) =
                DatabaseHelper.GetLocallyStoredOnlineRequestsForAcknowledgement(
                CurrentShowID,
                CurrentVenueID,
                onlineVenueCode,
                requestsToApply)

            If requestsToAcknowledge.Count > 0 Then
                ' IDs are filtered to positive values and de-duplicated; for example 12, 12, 0 and
                ' 15 become 12 and 15.
                Dim remoteRequestIDs As Integer() =
                requestsToAcknowledge.
                    Select(Function(requestItem) requestItem.RemoteRequestID).
                    Where(Function(remoteRequestID) remoteRequestID > 0).
                    Distinct().
                    ToArray()
                ' A failed acknowledgement throws, so the connected state, the tab refresh and the
                ' result message below are skipped.
                Using fetchedResponse As CommercialOnlineV4Response =
                    Await coordinator.MarkRequestsFetchedAsync(remoteRequestIDs, CancellationToken.None)
                    If Not fetchedResponse.IsSuccessStatusCode Then
                        Throw New InvalidOperationException(
                        fetchedResponse.GetMessage("KaraPlayer Online could not acknowledge the requests."))
                    End If
                End Using
            End If

            ' Reached only when every step above has succeeded.
            OnlineServerConnected()
            RefreshOnlineRequestsTab(True)
            If Not silentMode AndAlso lblOnlineRequestsStatus IsNot Nothing Then
                ' A count of 1 gives the singular text, 3 gives "3 new KaraPlayer Online requests
                ' added.", and 0 gives the none-found text.
                lblOnlineRequestsStatus.Text = If(newRequestCount = 1,
                                              "1 new KaraPlayer Online request added.",
                                              If(newRequestCount > 1,
                                                 newRequestCount.ToString() & " new KaraPlayer Online requests added.",
                                                 "No new KaraPlayer Online requests found."))
            End If
        Catch ex As Exception
            ' Every failure is logged and passed to the connection-failure handler, even in silent
            ' mode; only the label and the dialog depend on silentMode.
            KaraPlayerDiagnosticsHelper.LogEvent(
            "KaraPlayer Online request check failed. Exception=" & ex.Message)
            OnlineServerConnectionFailed(ex)
            If Not silentMode Then
                If lblOnlineRequestsStatus IsNot Nothing Then
                    lblOnlineRequestsStatus.Text = "Online request check failed."
                End If

                frmKaraPlayerDialog.ShowError(
                Me,
                "KaraPlayer Online",
                "KaraPlayer could not check online requests." & Environment.NewLine &
                Environment.NewLine &
                ex.Message,
                "OK")
            End If
        Finally
            OnlineRequestsAutoCheckInProgress = False
        End Try
    End Function

    ''' <summary>
    ''' Applies the server's opening schedule to the controls and reports a change in the
    ''' public-requests-open state. A non-success response throws, which makes the request check
    ''' fail as well.
    ''' </summary>
    Private Async Function SyncCommercialOnlineV4VenueSettingsAsync(ByVal coordinator As CommercialOnlineV4ServiceCoordinator,
                                                                    ByVal cancellationToken As CancellationToken) As Task
        ' Read before the server state is applied, because SetCurrentVenuePublicRequestsOpen below
        ' overwrites it.
        Dim openingScheduleWasActive As Boolean = IsCurrentVenuePublicRequestsOpen()

        Using settingsResponse As CommercialOnlineV4Response =
            Await coordinator.GetVenueSettingsAsync(cancellationToken)
            If Not settingsResponse.IsSuccessStatusCode Then
                Throw New InvalidOperationException(
                    settingsResponse.GetMessage("KaraPlayer Online could not load the venue settings."))
            End If

            Dim openingScheduleInfo As OnlineRequestOpeningScheduleInfo =
                ParseCommercialOnlineV4OpeningScheduleResponse(settingsResponse)
            ApplyOnlineRequestOpeningScheduleInfoToControls(openingScheduleInfo)
            SetCurrentVenuePublicRequestsOpen(openingScheduleInfo.PublicRequestsOpen)
            UpdateOnlineRequestsOpenCloseButtonText()
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            UpdateOnlineRequestsButtonStates()

            ' The status text changes on a switch in either direction; with no switch, the
            ' existing text is left alone.
            If openingScheduleInfo.PublicRequestsOpen <> openingScheduleWasActive AndAlso
               lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text =
                    If(openingScheduleInfo.PublicRequestsOpen,
                        "Public song requests were opened online. KaraPlayer has synced the request state.",
                        "Public song requests were closed online. KaraPlayer has synced the request state.")
            End If

            ' The dialog appears only when requests go from closed to open, for example from False
            ' before to True now; a closing shows no dialog.
            If openingScheduleInfo.PublicRequestsOpen AndAlso
               Not openingScheduleWasActive Then
                frmKaraPlayerDialog.ShowInformation(
                    Me,
                    "Scheduled Request Opening",
                    "A scheduled request opening event has opened public song requests for this venue.",
                    "OK")
            End If
        End Using
    End Function

    ''' <summary>
    ''' Exits at once if a check is already running. An inactivated computer sets NotActivated and
    ''' returns before the Try block, so the timer and the hosted-feature UI are left untouched on
    ''' that path.
    ''' </summary>
    Private Async Function CheckCommercialOnlineV4SubscriptionAsync() As Task
        Dim coordinator As CommercialOnlineV4ServiceCoordinator
        If _commercialOnlineV4SubscriptionCheckInProgress Then
            Exit Function
        End If

        coordinator = GetCommercialOnlineV4Coordinator()
        If Not coordinator.IsLocallyActivated Then
            SetCommercialOnlineV4EntitlementState(
                CommercialOnlineV4EntitlementState.NotActivated)
            Exit Function
        End If

        ' Set only after the activation check, so the early exit paths never leave the flag stuck
        ' on.
        _commercialOnlineV4SubscriptionCheckInProgress = True
        Try
            Using statusResponse As CommercialOnlineV4Response =
                Await coordinator.CheckStatusAsync(CancellationToken.None)
                ' Success marks the server as connected, and a 5xx or 408 status warns; the
                ' entitlement state is updated from every response, whether it succeeded or not.
                If statusResponse.IsSuccessStatusCode Then
                    OnlineServerConnected()
                ElseIf CInt(statusResponse.StatusCode) >= 500 OrElse
                   statusResponse.StatusCode = System.Net.HttpStatusCode.RequestTimeout Then
                    WarnOnlineServerUnavailable()
                End If
                UpdateCommercialOnlineV4EntitlementStateFromResponse(statusResponse)
                If _commercialOnlineV4EntitlementState =
                   CommercialOnlineV4EntitlementState.Inactive Then
                    KaraPlayerDiagnosticsHelper.LogEvent(
                        "KaraPlayer Online subscription is inactive. Hosted online services are disabled.")
                End If
            End Using
        Catch ex As Exception
            ' Any exception, including a network failure, is treated as an unavailable entitlement
            ' rather than an inactive one.
            SetCommercialOnlineV4EntitlementState(
                CommercialOnlineV4EntitlementState.Unavailable)
            KaraPlayerDiagnosticsHelper.LogEvent(
                "KaraPlayer Online periodic subscription check could not complete. Exception=" &
                ex.Message)
            OnlineServerConnectionFailed(ex)
        Finally
            _commercialOnlineV4SubscriptionCheckInProgress = False
            If _commercialOnlineV4SubscriptionTimer IsNot Nothing Then
                ' When the state is Unavailable the check is retried at the request auto-check
                ' interval; otherwise it waits 900000 ms, which is 15 minutes.
                _commercialOnlineV4SubscriptionTimer.Interval =
                    If(_commercialOnlineV4EntitlementState =
                       CommercialOnlineV4EntitlementState.Unavailable,
                       OnlineRequestsAutoCheckIntervalMilliseconds,
                       900000)
            End If

            ' Runs after every check that got past the activation test, so hosted features follow
            ' the latest entitlement state on both success and failure.
            ApplyCommercialOnlineV4HostedFeatureStateToUi()
        End Try
    End Function

End Class

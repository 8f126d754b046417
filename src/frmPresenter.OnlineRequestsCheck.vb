' Backs the online-requests tab: three button handlers (refresh, check, settings), a check routine
' for the non-commercial path and an HTTP GET that reads the venue's request open/closed
' availability. A check runs in a fixed order: show and venue guard, commercial-account branch,
' local configuration check, availability sync, fetch, local save, then server acknowledgement of
' what was saved. The OnlineRequestsAutoCheckInProgress flag is shared with any other caller of
' the check and stops overlapping checks. CurrentShowID and CurrentVenueID decide whether a check
' can run at all.
Imports System.Net.Http
Imports System.Text.Json
Imports AxWMPLib
Imports WMPLib

Partial Public Class frmPresenter
    Inherits Form

    Private Async Sub cmdOnlineRequestsRefresh_Click(sender As Object, e As EventArgs)
        ' If the commercial-account handler takes over the click, nothing else on this tab runs.
        If HandleCommercialOnlineV4AccountAction() Then Return

        ' The tab is reloaded before the schedule summary is refreshed, and the summary refresh
        ' does not report errors.
        RefreshOnlineRequestsTab(True)
        Await RefreshOnlineRequestOpeningScheduleSummaryForCurrentVenueSilentlyAsync()
    End Sub

    Private Async Sub cmdOnlineRequestsCheck_Click(sender As Object, e As EventArgs)
        If HandleCommercialOnlineV4AccountAction() Then Return

        ' A manual click runs the check non-silently, so any problem is shown to the user in a
        ' dialog.
        Await CheckOnlineRequestsNowAsync(False)
    End Sub

    Private Async Sub cmdOnlineRequestsSettings_Click(sender As Object, e As EventArgs)
        If HandleCommercialOnlineV4AccountAction() Then Return

        ' The label is refreshed first, so it matches the stored state even when one of the guards
        ' below returns early.
        UpdateSettingsOnlineRequestsVenueCodeLabel()

        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Venue Selected", "Start or resume a show before activating online requests for a venue.", "OK")
            Return
        End If

        ' The URL is only checked and saved when the settings text box exists. A Nothing or
        ' whitespace-only value stops activation before anything is written.
        If txtSettingsOnlineRequestsApiBaseUrl IsNot Nothing Then
            Dim apiBaseUrl = If(txtSettingsOnlineRequestsApiBaseUrl.Text, "").Trim()
            If String.IsNullOrWhiteSpace(apiBaseUrl) Then
                frmKaraPlayerDialog.ShowWarning(Me, "Missing API Base URL", "Enter the online request API base URL before activating this venue online.", "OK")
                Return
            End If

            DatabaseHelper.SaveOnlineRequestsApiBaseUrl(apiBaseUrl)
        End If

        ' An already active venue is not activated again. The user is shown its stored code and
        ' the displays are refreshed.
        If CurrentVenueOnlineRequestsAreActive() Then
            frmKaraPlayerDialog.ShowInformation(Me, "Online Requests Active", "This venue already has an active online request code." & Environment.NewLine & Environment.NewLine &
                                                "Venue: " & CurrentVenueName & Environment.NewLine &
                                                "Code: " & DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID), "OK")
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            Return
        End If

        ' The activation result is not inspected here. The label, songbook display and tab are
        ' refreshed afterwards in every case.
        Await ActivateOnlineRequestsForCurrentVenueAsync(Me, False)
        UpdateSettingsOnlineRequestsVenueCodeLabel()
        UpdateSongbookVenueDisplay()
        RefreshOnlineRequestsTab(True)
    End Sub

    ''' <summary>
    ''' SilentMode suppresses every dialog and only updates the status label. A failed silent run is
    ''' labelled as an automatic check.
    ''' </summary>
    Private Async Function CheckOnlineRequestsNowAsync(Optional SilentMode As Boolean = False) As Task

        ' A check that is already running makes this call a no-op, even in interactive mode, and
        ' no message is shown.
        If OnlineRequestsAutoCheckInProgress Then Return
        If CurrentShowID <= 0 OrElse CurrentVenueID <= 0 Then
            If Not SilentMode Then
                frmKaraPlayerDialog.ShowWarning(Me, "No Active Show", "Start or resume a show before checking online requests.", "OK")
            End If
            Return
        End If

        If CommercialOnlineV4AccountActionRequired() Then
            ' When an account action is pending, interactive mode lets the handler prompt the
            ' user. Silent mode just stops.
            If Not SilentMode Then HandleCommercialOnlineV4AccountAction()
            Return
        End If

        ' An activated commercial account uses its own check routine, and none of the legacy steps
        ' below run.
        If CommercialOnlineV4IsActivated() Then
            Await CheckCommercialOnlineV4RequestsNowAsync(SilentMode)
            Return
        End If

        Dim apiBaseUrl = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        Dim apiKey = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID)
        ' The venue code is trimmed and upper-cased once, and the same form is used for the sync,
        ' the fetch, the save and the acknowledgement.
        Dim venueCode = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()
        Dim apiKeyError = GetOnlineApiKeyMissingMessage(CurrentVenueID)

        ' A missing URL, key or code, or any non-empty key error message, blocks the check.
        If String.IsNullOrWhiteSpace(apiBaseUrl) OrElse
            String.IsNullOrWhiteSpace(apiKey) OrElse
           Not String.IsNullOrWhiteSpace(apiKeyError) OrElse
           String.IsNullOrWhiteSpace(venueCode) Then

            If Not SilentMode Then
                Dim privateKeyStatus = "Private venue API key: " & If(CurrentVenueHasPrivateApiKey(), "stored locally", "not stored locally; using legacy fallback if available")
                ' Choosing Cancel returns here. Choosing Open Settings opens the settings dialog.
                If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Online Requests Not Active", "Online requests are not ready for this venue." & Environment.NewLine & Environment.NewLine &
                                       GetVenueOnlineRequestInactiveReason(CurrentVenueID) & Environment.NewLine & Environment.NewLine &
                                       privateKeyStatus & Environment.NewLine & Environment.NewLine &
                                       If(String.IsNullOrWhiteSpace(apiKeyError), "", apiKeyError & Environment.NewLine & Environment.NewLine) &
                                       "You need an API base URL, an active server-issued venue code, and either a private venue API key or the temporary legacy fallback key before checking online requests." & Environment.NewLine & Environment.NewLine &
                                       "Open the settings window now?", "Open Settings", "Cancel", KaraPlayerDialogIcon.Question) Then
                    Return
                End If

                ShowOnlineRequestsSettingsDialog()
            End If
            Return
        End If

        ' The flag and disabled button are reset in the Finally block. That happens on every exit
        ' from the Try, including the early return when requests are closed.
        OnlineRequestsAutoCheckInProgress = True
        If Not SilentMode Then
            If lblOnlineRequestsStatus IsNot Nothing Then
                If CurrentVenueHasPrivateApiKey() Then
                    lblOnlineRequestsStatus.Text = "Checking online requests using private venue API key."
                Else
                    lblOnlineRequestsStatus.Text = "Checking online requests using temporary legacy API key."
                End If
            End If
            ' The button is only disabled in interactive mode, but Finally re-enables it in both
            ' modes.
            If cmdOnlineRequestsCheck IsNot Nothing Then cmdOnlineRequestsCheck.Enabled = False
        End If
        Try
            ' Availability is synced before fetching, so a venue the server reports as closed is
            ' never fetched.
            Dim availabilitySynced = Await SyncOnlineRequestAvailabilityFromServerAsync(apiBaseUrl, venueCode, SilentMode)
            If Not CurrentVenueOnlineRequestsAreActive() Then
                ' In silent mode the tab is only reloaded when the sync succeeded. Interactive
                ' mode always reloads it and explains that requests are closed.
                If availabilitySynced Then RefreshOnlineRequestsTab(True)
                If Not SilentMode Then
                    RefreshOnlineRequestsTab(True)
                    frmKaraPlayerDialog.ShowInformation(Me, "Online Requests Closed", "Online requests are currently closed for this venue.", "OK")
                End If
                Return
            End If

            Dim onlineRequests = Await FetchOnlineRequestsFromApiAsync(apiBaseUrl, apiKey, venueCode)
            ' importedCount counts only the requests newly written by this save.
            Dim importedCount = DatabaseHelper.SaveFetchedOnlineRequests(CurrentShowID, CurrentVenueID, venueCode, onlineRequests)
            ' Acknowledgement uses the locally stored list, so the server is only told about
            ' requests that are already saved here.
            Dim fetchedRequests = DatabaseHelper.GetLocallyStoredOnlineRequestsForAcknowledgement(CurrentShowID, CurrentVenueID, venueCode, onlineRequests)
            Dim acknowledgementFailed = False
            If fetchedRequests.Count > 0 Then
                ' A failed acknowledgement is caught here and does not abort the check. The saved
                ' requests stay, the failure is logged and the connection is marked failed.
                Try
                    Await MarkOnlineRequestsFetchedAsync(apiBaseUrl, apiKey, venueCode, fetchedRequests)
                Catch acknowledgementEx As Exception
                    acknowledgementFailed = True
                    OnlineServerConnectionFailed(acknowledgementEx)
                    KaraPlayerDiagnosticsHelper.LogEvent("Online request acknowledgement deferred; locally saved requests will be retried. Message=" & acknowledgementEx.Message)
                End Try
            End If
            ' The server is only marked connected when no acknowledgement failure occurred.
            If Not acknowledgementFailed Then OnlineServerConnected()

            If SilentMode Then
                ' Silent checks only reload the tab when the sync succeeded or requests came back,
                ' which avoids needless reloads on idle polls.
                If availabilitySynced OrElse onlineRequests.Count > 0 OrElse importedCount > 0 Then
                    RefreshOnlineRequestsTab(True)
                End If
            Else
                RefreshOnlineRequestsTab(True)
                ' For example, 5 fetched with 2 imported gives 3 already tracked. Math.Max stops
                ' the count going negative if importedCount is larger than the fetched count.
                Dim alreadyTrackedCount = Math.Max(0, onlineRequests.Count - importedCount)
                Dim newRequestsMessage = If(importedCount = 1, "1 new request added.", importedCount.ToString() & " new requests added.")
                ' A count of 0 replaces the plural text. For example, 1 gives "1 new request
                ' added." and 3 gives "3 new requests added."
                If importedCount = 0 Then newRequestsMessage = "No new requests found."

                Dim alreadyTrackedMessage = ""
                If alreadyTrackedCount > 0 Then
                    alreadyTrackedMessage = Environment.NewLine & "Already in KaraPlayer: " & alreadyTrackedCount.ToString() & "."
                End If

                Dim availabilityMessage = ""
                If availabilitySynced Then
                    availabilityMessage = Environment.NewLine & "Request open/closed state synced."
                End If
                Dim acknowledgementMessage = ""
                If acknowledgementFailed Then
                    acknowledgementMessage = Environment.NewLine & "The requests were saved. Online confirmation will retry automatically."
                End If

                frmKaraPlayerDialog.ShowInformation(Me, "Online Requests Checked", newRequestsMessage & alreadyTrackedMessage & availabilityMessage & acknowledgementMessage, "OK")
            End If
        Catch ex As Exception
            ' Any exception from the sync, fetch or save ends up here and marks the server
            ' connection as failed.
            OnlineServerConnectionFailed(ex)

            ' Silent mode only updates the label. Interactive mode also shows the exception
            ' message in an error dialog.
            If SilentMode Then
                If lblOnlineRequestsStatus IsNot Nothing Then
                    lblOnlineRequestsStatus.Text = "Automatic online request check failed."
                End If
            Else
                If lblOnlineRequestsStatus IsNot Nothing Then
                    lblOnlineRequestsStatus.Text = "Online request check failed."
                End If

                frmKaraPlayerDialog.ShowError(Me, "Check Online Requests Error", "KaraPlayer could not complete the online request check." & Environment.NewLine & Environment.NewLine &
                            ex.Message, "OK")
            End If
        Finally
            OnlineRequestsAutoCheckInProgress = False
            If cmdOnlineRequestsCheck IsNot Nothing Then cmdOnlineRequestsCheck.Enabled = True
            UpdateOnlineRequestsButtonStates()
        End Try
    End Function

    Private Async Function LoadOnlineRequestAvailabilityFromServerAsync(ApiBaseUrl As String, VenueCode As String) As Task(Of Boolean)
        ' A new HttpClient with a 20-second timeout is used per call. A timeout surfaces as an
        ' exception from GetAsync.
        Dim requestUrl = BuildOnlineRequestAvailabilityGetUrl(ApiBaseUrl, VenueCode)

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(20)

            Using response = Await client.GetAsync(requestUrl)
                ' The body is read before the status check so that it can be included in the error
                ' text.
                Dim responseBody = Await response.Content.ReadAsStringAsync()
                If Not response.IsSuccessStatusCode Then
                    ' A non-success status throws, with the numeric HTTP code and the raw response
                    ' body in the message. Only successful bodies are parsed into the returned
                    ' flag.
                    Throw New InvalidOperationException("The request availability API returned HTTP " & CInt(response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & responseBody)
                End If

                Return ParseOnlineRequestAvailabilityResponse(responseBody)
            End Using
        End Using
    End Function

End Class

' Opens or closes a venue's public song requests online and pushes a per-phone request limit to
' the server. The click handler checks the venue, activation, API settings and songbook. It asks
' for confirmation only when closing, then awaits the online update and records the new state
' locally only after that succeeds. Both network methods branch: when commercial online V4 is
' activated they ensure the venue context and call the coordinator; otherwise they POST JSON to a
' URL built from the base URL and key. Failure reaches callers only as an exception, from a
' non-success HTTP status, a missing "success" property or a false "success" value.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    Private Async Sub cmdOnlineRequestsOpenClose_Click(sender As Object, e As EventArgs)
        ' When HandleCommercialOnlineV4AccountAction returns True, the handler stops here and
        ' nothing below runs.
        If HandleCommercialOnlineV4AccountAction() Then Exit Sub

        ' A venue ID of zero or less stops the handler before any database lookup that takes the
        ' ID.
        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Venue Selected", "Start or resume a show before changing public song request availability.", "OK")
            Exit Sub
        End If

        If Not CurrentVenueOnlineRequestsAreActive() Then
            frmKaraPlayerDialog.ShowWarning(Me, "Online Requests Not Active", "Activate online requests for this venue before opening or closing public song requests.", "OK")
            Exit Sub
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        Dim ApiKey As String = DatabaseHelper.GetVenueOnlineRequestPrivateApiKey(CurrentVenueID).Trim()
        ' In commercial mode the stored key is replaced by a fixed non-blank value, so the
        ' empty-key check below passes. The V4 branch of
        ' UpdateVenuePublicRequestAvailabilityOnlineAsync never reads the key.
        If CommercialOnlineV4IsActivated() Then
            ApiKey = "commercial-session"
        End If
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim()

        ' The base URL and venue code are checked before the key, so missing activation data gets
        ' its own message.
        If String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(VenueCode) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Online Requests Not Ready", "The online request API base URL or venue code is missing." & Environment.NewLine & Environment.NewLine & "Activate online requests for this venue before changing the public open/closed state.", "OK")
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(ApiKey) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Private Venue API Key Missing", "This venue does not have a private venue API key stored locally." & Environment.NewLine & Environment.NewLine & "After the PHP lock-down, KaraPlayer can no longer use the old built-in/bootstrap key to open or close public requests." & Environment.NewLine & Environment.NewLine & "Reactivate or repair online requests for this venue before changing the public open/closed state.", "OK")
            Exit Sub
        End If

        Dim RequestsAreOpen As Boolean = IsCurrentVenuePublicRequestsOpen()
        ' A songbook assignment is required only when opening; closing is allowed without one.
        If Not RequestsAreOpen AndAlso GetCachedVenueSongbookAssignmentID(CurrentVenueID) <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Songbook Assigned", "Assign an installation songbook to this venue before opening phone requests.", "OK")
            Exit Sub
        End If

        Dim NewRequestsOpen As Boolean = Not RequestsAreOpen
        ' Only closing asks for confirmation. Opening goes straight to the online update, and
        ' Cancel leaves everything untouched.
        If RequestsAreOpen Then
            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Close Song Requests", "Close public song requests for this venue?" & Environment.NewLine & Environment.NewLine & "The public songbook and request form will both be closed online." & Environment.NewLine & Environment.NewLine & "Public closed message:" & Environment.NewLine & "Song requests are now closed." & Environment.NewLine & "No more requests are being accepted.", "Close Requests", "Cancel", KaraPlayerDialogIcon.Warning) Then Exit Sub
        End If

        Try
            ' Both toggle buttons are disabled while the await runs, so a second click cannot
            ' start another toggle from this Async Sub.
            If cmdOnlineRequestsOpenClose IsNot Nothing Then cmdOnlineRequestsOpenClose.Enabled = False
            If cmdLiveOnlineRequestsOpenClose IsNot Nothing Then cmdLiveOnlineRequestsOpenClose.Enabled = False
            If lblOnlineRequestsStatus IsNot Nothing Then
                If NewRequestsOpen Then
                    lblOnlineRequestsStatus.Text = "Opening public song requests online."
                Else
                    lblOnlineRequestsStatus.Text = "Closing public song requests online."
                End If
                ' Refresh paints the label now, before the await yields control back to the
                ' message loop.
                lblOnlineRequestsStatus.Refresh()
            End If

            ' If this throws, control jumps to Catch before SetCurrentVenuePublicRequestsOpen, so
            ' the local state still matches the website.
            Await UpdateVenuePublicRequestAvailabilityOnlineAsync(ApiBaseUrl, ApiKey, VenueCode, NewRequestsOpen)

            SetCurrentVenuePublicRequestsOpen(NewRequestsOpen)
            UpdateOnlineRequestsOpenCloseButtonText()
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then
                ' The schedule label is rebuilt keeping everything after ". Scheduled opening: ".
                ' For example, "Current request state: Closed. Scheduled opening: X" becomes
                ' "Current request state: Open. Scheduled opening: X". When the marker is absent
                ' or nothing follows it, "Not loaded." is used.
                Dim CurrentScheduleText As String = If(lblOnlineRequestsScheduleStatus.Text, "").Trim()
                Dim ScheduledOpening As String = "Not loaded."
                Dim OpeningMarker As String = ". Scheduled opening: "
                Dim OpeningMarkerIndex As Integer = CurrentScheduleText.IndexOf(OpeningMarker, StringComparison.OrdinalIgnoreCase)
                If OpeningMarkerIndex >= 0 Then
                    ScheduledOpening = CurrentScheduleText.Substring(OpeningMarkerIndex + OpeningMarker.Length).Trim()
                End If
                If String.IsNullOrWhiteSpace(ScheduledOpening) Then ScheduledOpening = "Not loaded."
                ' The state is read back through IsCurrentVenuePublicRequestsOpen rather than
                ' taken from NewRequestsOpen, so the label shows what was actually stored.
                lblOnlineRequestsScheduleStatus.Text = "Current request state: " & If(IsCurrentVenuePublicRequestsOpen(), "Open", "Closed") & ". Scheduled opening: " & ScheduledOpening
            End If
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            RefreshOnlineRequestsTab(True)
        Catch ex As Exception
            ' The displays are refreshed from the unchanged local state, undoing the
            ' "Opening/Closing" status text.
            UpdateOnlineRequestsOpenCloseButtonText()
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = "Public song request state was not changed because the website could not be updated."
            End If
            frmKaraPlayerDialog.ShowError(Me, "Online Request Availability Error", "KaraPlayer could not update the public open/closed state on the website." & Environment.NewLine & Environment.NewLine & _
                "No local state change was saved, so KaraPlayer does not show a different state from the website." & Environment.NewLine & Environment.NewLine & _
                "Technical detail:" & Environment.NewLine & ex.Message, "OK")
        Finally
            ' This runs on the success and the error path alike, after the error dialog has been
            ' closed.
            UpdateOnlineRequestsOpenCloseButtonText()
        End Try
    End Sub

    ''' <summary>
    ''' Returns normally only when the server confirms the change. Every other outcome is an
    ''' exception whose message the caller shows.
    ''' </summary>
    Private Async Function UpdateVenuePublicRequestAvailabilityOnlineAsync(ApiBaseUrl As String, ApiKey As String, VenueCode As String, RequestsOpen As Boolean) As Task
        If CommercialOnlineV4IsActivated() Then
            ' The status label callback is passed only when the label exists; otherwise Nothing is
            ' passed.
            Await EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(If(lblOnlineRequestsStatus IsNot Nothing, Sub(message) lblOnlineRequestsStatus.Text = message, Nothing), CancellationToken.None)
            ' A non-success response becomes an exception carrying the coordinator's message, or
            ' the given fallback text when it has none.
            Using Response As CommercialOnlineV4Response = Await GetCommercialOnlineV4Coordinator().SetVenueAvailabilityAsync(RequestsOpen, CancellationToken.None)
                If Not Response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException(Response.GetMessage("KaraPlayer Online could not change request availability."))
                End If
            End Using
            ' Exit Function keeps the V4 path from also running the direct HTTP request below.
            Exit Function
        End If

        ' The key is used only to build the URL; the JSON body carries just the venue code and the
        ' flag.
        Dim ApiUrl As String = BuildOnlineVenueRequestAvailabilityUrl(ApiBaseUrl, ApiKey)
        ' The code is trimmed and upper-cased, so " ab12 " is sent as "AB12".
        Dim CleanVenueCode As String = If(VenueCode, "").Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(CleanVenueCode) Then Throw New InvalidOperationException("The venue code is missing.")
        ' For venue AB12 being opened, the body is {"venue_code":"AB12","requests_open":true}.
        Dim AvailabilityJson As String = "{""venue_code"":""" & CleanVenueCode.Replace("""", """""") & """,""requests_open"":" & If(RequestsOpen, "true", "false") & "}"

        ' A new client is created per call with a 20-second timeout; a timeout or connection
        ' failure surfaces as an exception to the caller.
        Using HttpClient As New HttpClient()
            HttpClient.Timeout = TimeSpan.FromSeconds(20)

            Using Content As New StringContent(AvailabilityJson, Encoding.UTF8, "application/json")
                Using Response As HttpResponseMessage = Await HttpClient.PostAsync(ApiUrl, Content)
                    ' The body is read before the status check, so an HTTP error message includes
                    ' the server's response text.
                    Dim ResponseText As String = Await Response.Content.ReadAsStringAsync()
                    If Not Response.IsSuccessStatusCode Then
                        Throw New InvalidOperationException("The request availability API returned HTTP " & CInt(Response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & ResponseText)
                    End If

                    ' A body that is not JSON makes Parse throw. A "success" value that is not a
                    ' JSON boolean makes GetBoolean throw.
                    Using Doc As JsonDocument = JsonDocument.Parse(ResponseText)
                        Dim Root As JsonElement = Doc.RootElement
                        Dim SuccessElement As JsonElement
                        If Not Root.TryGetProperty("success", SuccessElement) Then
                            Throw New InvalidOperationException("The request availability API response did not include a success value.")
                        End If

                        If Not SuccessElement.GetBoolean() Then
                            ' When "success" is false, the server's "message" is used if it is
                            ' non-blank; otherwise a generic text is used.
                            Dim ErrorMessage As String = GetJsonString(Root, "message")
                            If String.IsNullOrWhiteSpace(ErrorMessage) Then ErrorMessage = "The request availability API returned an error."
                            Throw New InvalidOperationException(ErrorMessage)
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Pushes the request limit by the same V4-or-HTTP branching and the same failure rules as the
    ''' availability update. The limit is clamped to 1 through 10, so 0 is sent as 1, 15 as 10 and 4
    ''' as 4.
    ''' </summary>
    Private Async Function SyncOnlineRequestLimitToServerAsync(LimitEnabled As Boolean, LimitPerPhone As Integer) As Task
        If CommercialOnlineV4IsActivated() Then
            Await EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(If(lblOnlineRequestsStatus IsNot Nothing, Sub(message) lblOnlineRequestsStatus.Text = message, Nothing), CancellationToken.None)
            Using Response As CommercialOnlineV4Response = Await GetCommercialOnlineV4Coordinator().SetVenueRequestLimitAsync(LimitEnabled, Math.Min(10, Math.Max(1, LimitPerPhone)), CancellationToken.None)
                If Not Response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException(Response.GetMessage("KaraPlayer Online could not change the request limit."))
                End If
            End Using
            Exit Function
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        ' The key comes from GetVenuePrivateApiKeyOrLegacyFallback, a different lookup from the
        ' one the click handler requires.
        Dim ApiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID).Trim()
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()
        ' All three settings must be non-blank, or the method throws before any network call.
        If String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(ApiKey) OrElse String.IsNullOrWhiteSpace(VenueCode) Then
            Throw New InvalidOperationException("The online request API settings are incomplete for this venue.")
        End If

        Dim ApiUrl As String = BuildOnlineRequestLimitUpdateUrl(ApiBaseUrl, ApiKey)
        ' The serializer builds a body such as
        ' {"venue_code":"AB12","request_limit_enabled":true,"request_limit_per_session":3},
        ' repeating the same 1-to-10 clamp as the V4 branch.
        Dim PayloadJson As String = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"venue_code", VenueCode},
            {"request_limit_enabled", LimitEnabled},
            {"request_limit_per_session", Math.Min(10, Math.Max(1, LimitPerPhone))}
        })

        Using HttpClient As New HttpClient()
            HttpClient.Timeout = TimeSpan.FromSeconds(20)
            Using Content As New StringContent(PayloadJson, Encoding.UTF8, "application/json")
                Using Response As HttpResponseMessage = Await HttpClient.PostAsync(ApiUrl, Content)
                    Dim ResponseText As String = Await Response.Content.ReadAsStringAsync()
                    ' A non-success status throws with the status code and the response text, as
                    ' the availability update does.
                    If Not Response.IsSuccessStatusCode Then
                        Throw New InvalidOperationException("The request limit API returned HTTP " & CInt(Response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & ResponseText)
                    End If

                    Using Doc As System.Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(ResponseText)
                        Dim Root As System.Text.Json.JsonElement = Doc.RootElement
                        Dim SuccessElement As System.Text.Json.JsonElement
                        If Not Root.TryGetProperty("success", SuccessElement) Then
                            Throw New InvalidOperationException("The request limit API response did not include a success value.")
                        End If

                        ' A false "success" throws the server's "message", or a generic text when
                        ' that is blank.
                        If Not SuccessElement.GetBoolean() Then
                            Dim ErrorMessage As String = GetJsonString(Root, "message")
                            If String.IsNullOrWhiteSpace(ErrorMessage) Then ErrorMessage = "The request limit API returned an error."
                            Throw New InvalidOperationException(ErrorMessage)
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Function

End Class

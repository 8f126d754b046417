' Loads and saves the venue's scheduled opening for online requests, and saves the per-phone
' request limit when its controls change. Each schedule method has two paths. When commercial
' online V4 is activated, it sets up the venue context and uses the shared coordinator. Otherwise
' it calls the schedule API directly over HTTP. Both paths turn a failed response into an
' InvalidOperationException and return a parsed OnlineRequestOpeningScheduleInfo, so callers must
' catch errors. The limit handler writes to the server before local settings and stops if the
' server write fails.
Imports System.Threading
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

Partial Public Class frmPresenter
    Inherits Form

#Region "Online Request Opening Schedule"

    ''' <summary>
    ''' Shows KaraPlayer Online progress text in lblOnlineRequestsScheduleStatus, from any thread.
    ''' </summary>
    Private Sub UpdateOnlineRequestsScheduleDebug(StatusText As String)
        ' The null check makes the update do nothing when the label does not exist.
        KaraPlayerUiHost.SafeInvoke(Me, Sub() If lblOnlineRequestsScheduleStatus IsNot Nothing Then lblOnlineRequestsScheduleStatus.Text = StatusText)
    End Sub

    ''' <summary>
    ''' The V4 branch never reads ApiBaseUrl, ApiKey or VenueCode. It relies on the venue context
    ''' set up for the current venue instead.
    ''' </summary>
    Private Async Function LoadOnlineRequestOpeningScheduleAsync(ByVal ApiBaseUrl As String, ByVal ApiKey As String, ByVal VenueCode As String) As Task(Of OnlineRequestOpeningScheduleInfo)
        If CommercialOnlineV4IsActivated() Then
            ' A progress callback is passed only when the status label exists. Otherwise Nothing
            ' is passed, so the context setup reports no progress.
            Await EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(If(lblOnlineRequestsScheduleStatus Is Nothing, Nothing, Sub(StatusMessage As String) UpdateOnlineRequestsScheduleDebug(StatusMessage)), CancellationToken.None)
            Dim ScheduleResponse As CommercialOnlineV4Response = Await GetCommercialOnlineV4Coordinator().GetVenueSettingsAsync(CancellationToken.None)
            Using ScheduleResponse
                If ScheduleResponse.IsSuccessStatusCode = False Then
                    Throw New InvalidOperationException(ScheduleResponse.GetMessage("KaraPlayer Online could not load the scheduled opening."))
                End If
                ' The Return sits inside the Using, so parsing finishes before the response is
                ' disposed.
                Return ParseCommercialOnlineV4OpeningScheduleResponse(ScheduleResponse)
            End Using
        End If

        ' On the direct path, the API key and venue code are carried in the GET URL built by the
        ' helper.
        Dim UrlText As String = BuildOnlineRequestOpeningScheduleGetUrl(ApiBaseUrl, ApiKey, VenueCode)

        ' A new HttpClient is made for each call with a 20-second timeout. A timeout surfaces as
        ' an exception to the caller, not as a status code.
        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(20)
            Using response As HttpResponseMessage = Await client.GetAsync(UrlText)
                ' The body is read before the status check so an error message can include the
                ' server's own text.
                Dim ResponseText As String = Await response.Content.ReadAsStringAsync()
                If response.IsSuccessStatusCode = False Then
                    Throw New InvalidOperationException("The scheduled opening API returned HTTP " & CInt(response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & ResponseText)
                End If
                Return ParseOnlineRequestOpeningScheduleResponse(ResponseText)
            End Using
        End Using
    End Function

    Private Async Function SaveOnlineRequestOpeningScheduleAsync(ByVal ApiBaseUrl As String, ByVal ApiKey As String, ByVal VenueCode As String, ByVal ScheduleMode As String, ByVal TimezoneText As String, ByVal OneOffDateText As String, ByVal OneOffTimeText As String, ByVal WeeklyDayNumber As Integer, ByVal WeeklyTimeText As String) As Task(Of OnlineRequestOpeningScheduleInfo)
        If CommercialOnlineV4IsActivated() Then
            Await EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(If(lblOnlineRequestsScheduleStatus Is Nothing, Nothing, Sub(StatusMessage As String) UpdateOnlineRequestsScheduleDebug(StatusMessage)), CancellationToken.None)
            ' Date and time are trimmed, joined with a space, and given seconds, so time "19:30"
            ' ends as "... 19:30:00". If either part is blank, an empty string is sent for both.
            Dim FullOneOffDateTextForV4 As String = If(String.IsNullOrWhiteSpace(OneOffDateText) OrElse String.IsNullOrWhiteSpace(OneOffTimeText), "", OneOffDateText.Trim() & " " & OneOffTimeText.Trim() & ":00")
            ' A weekly time of " 20:00 " becomes "20:00:00", and a blank time becomes "".
            Dim WeeklyTimeTextForV4 As String = If(String.IsNullOrWhiteSpace(WeeklyTimeText), "", WeeklyTimeText.Trim() & ":00")
            Dim SaveResponse As CommercialOnlineV4Response = Await GetCommercialOnlineV4Coordinator().SetVenueScheduleAsync(ScheduleMode, TimezoneText, FullOneOffDateTextForV4, WeeklyDayNumber, WeeklyTimeTextForV4, CancellationToken.None)
            Using SaveResponse
                If SaveResponse.IsSuccessStatusCode = False Then
                    Throw New InvalidOperationException(SaveResponse.GetMessage("KaraPlayer Online could not save the scheduled opening."))
                End If
            End Using
            ' Settings are read again after the save so the returned info shows what the server
            ' stored. The error text says the save already succeeded.
            Dim ScheduleResponse As CommercialOnlineV4Response = Await GetCommercialOnlineV4Coordinator().GetVenueSettingsAsync(CancellationToken.None)
            Using ScheduleResponse
                If ScheduleResponse.IsSuccessStatusCode = False Then
                    Throw New InvalidOperationException(ScheduleResponse.GetMessage("The scheduled opening was saved, but its updated status could not be loaded."))
                End If
                Return ParseCommercialOnlineV4OpeningScheduleResponse(ScheduleResponse)
            End Using
        End If

        Dim UrlText As String = BuildOnlineRequestOpeningScheduleUpdateUrl(ApiBaseUrl, ApiKey)
        ' Unlike the GET path, the venue code goes in the JSON body. Date and time are sent as
        ' entered, with no ":00" added.
        Dim JsonText As String = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"venue_code", VenueCode},
            {"schedule_mode", ScheduleMode},
            {"timezone", TimezoneText},
            {"one_off_date", OneOffDateText},
            {"one_off_time", OneOffTimeText},
            {"weekly_day", WeeklyDayNumber},
            {"weekly_time", WeeklyTimeText}
        })

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(20)
            Using content As New StringContent(JsonText, Encoding.UTF8, "application/json")
                Using response As HttpResponseMessage = Await client.PostAsync(UrlText, content)
                    Dim ResponseText As String = Await response.Content.ReadAsStringAsync()
                    If response.IsSuccessStatusCode = False Then
                        Throw New InvalidOperationException("The scheduled opening API returned HTTP " & CInt(response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & ResponseText)
                    End If
                    Return ParseOnlineRequestOpeningScheduleResponse(ResponseText)
                End Using
            End Using
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Handles changes to the limit controls. It saves the limit to the server, then locally, then
    ''' reports the result.
    ''' </summary>
    Private Async Sub OnlineRequestsLimitControl_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' This flag skips saving while the controls are being filled from settings, which would
        ' otherwise fire this handler.
        If OnlineRequestLimitControlsLoading Then
            Return
        End If

        ' Control states are refreshed before the venue check, so the controls react even when no
        ' venue is selected.
        UpdateOnlineRequestLimitControlStates()

        If CurrentVenueID <= 0 Then
            Return
        End If

        ' An unchecked "unlimited" box means the limit is on. A missing checkbox counts as
        ' unlimited.
        Dim LimitEnabled As Boolean = chkOnlineRequestsLimitUnlimited IsNot Nothing AndAlso chkOnlineRequestsLimitUnlimited.Checked = False
        Dim LimitPerPhone As Integer = GetSelectedOnlineRequestLimitPerPhone()

        ' The server is updated only while hosted features are available and this venue's online
        ' requests are active. If the server save fails, the controls revert and the local save is
        ' skipped, so local settings never get ahead of the server.
        If (Not CommercialOnlineV4Configuration.IsDesktopEnabled OrElse CommercialOnlineV4HostedFeaturesAvailable()) AndAlso CurrentVenueOnlineRequestsAreActive() Then
            Try
                Await SyncOnlineRequestLimitToServerAsync(LimitEnabled, LimitPerPhone)
            Catch ex As Exception
                frmKaraPlayerDialog.ShowError(Me, "Request Limit Error", "KaraPlayer could not save the online request limit to the server." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
                ' The controls are reset from the stored settings so they match what was last
                ' saved.
                ApplyOnlineRequestLimitControlsFromSettings()
                Return
            End Try
        End If

        SaveCurrentVenueOnlineRequestLimit(LimitEnabled, LimitPerPhone)

        If lblOnlineRequestsStatus IsNot Nothing Then
            ' For example, a limit of 3 shows "Online request limit saved: 3 active request(s) per
            ' phone."
            lblOnlineRequestsStatus.Text = If(LimitEnabled, "Online request limit saved: " & LimitPerPhone.ToString() & " active request(s) per phone.", "Online request limit saved: unlimited.")
        End If
    End Sub

End Class

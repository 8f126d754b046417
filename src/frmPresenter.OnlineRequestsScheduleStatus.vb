' Lets the presenter save and reload the website's scheduled opening for the current venue's
' online requests. The save handler turns the radio buttons and pickers into a schedule type plus
' either a date and time or a weekday and time, and sends them through
' SaveOnlineRequestOpeningScheduleAsync. The refresh functions fetch the same information through
' LoadOnlineRequestOpeningScheduleAsync. Every path then copies the returned info into the
' controls and stores its public-open flag for the venue. All paths need a positive
' CurrentVenueID, and read the API base URL, key and venue code from DatabaseHelper. Those
' readiness checks are skipped once CommercialOnlineV4IsActivated returns True.
Imports NAudio.Wave
Imports SoundTouch
Imports System.Text.Json
Imports System.Net.Http
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports System.IO.Compression

Partial Public Class frmPresenter
    Inherits Form

#Region "Online Requests Website Schedule Screen"

    Private Async Sub cmdOnlineRequestsSaveSchedule_Click(sender As Object, e As EventArgs)
        ' A True result means the click was taken over by the account action, so no schedule is
        ' saved.
        If HandleCommercialOnlineV4AccountAction() Then Exit Sub

        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Venue Selected", "Start or resume a show before saving a scheduled opening.", "OK")
            Exit Sub
        End If

        If Not CurrentVenueOnlineRequestsAreActive() Then
            frmKaraPlayerDialog.ShowWarning(Me, "Online Requests Not Active", "Activate online requests for this venue before saving a scheduled opening.", "OK")
            Exit Sub
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        Dim ApiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID)
        ' The venue code is trimmed and upper-cased before it is sent, so stored spacing or case
        ' does not change the request.
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()
        Dim OnlineApiKeyMissingMessage As String = GetOnlineApiKeyMissingMessage(CurrentVenueID)
        ' This check applies only without commercial activation. A blank URL, key or code, or any
        ' non-blank missing-key message, stops the save. The warning appends the missing-key
        ' message only when it has text.
        If Not CommercialOnlineV4IsActivated() AndAlso
           (String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse
            String.IsNullOrWhiteSpace(ApiKey) OrElse
            Not String.IsNullOrWhiteSpace(OnlineApiKeyMissingMessage) OrElse
            String.IsNullOrWhiteSpace(VenueCode)) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Online Requests Not Ready", "The online request API base URL, venue code, or venue API key is missing." & Environment.NewLine & Environment.NewLine & If(String.IsNullOrWhiteSpace(OnlineApiKeyMissingMessage), "", OnlineApiKeyMissingMessage), "OK")
            Exit Sub
        End If

        ' If neither radio button is checked, or both are Nothing, "None" is sent. The date and
        ' time strings stay empty and the weekday stays 0.
        Dim ScheduleType As String = "None"
        If radOnlineRequestsScheduleOneOff IsNot Nothing AndAlso radOnlineRequestsScheduleOneOff.Checked Then
            ScheduleType = "OneOff"
        ElseIf radOnlineRequestsScheduleWeekly IsNot Nothing AndAlso radOnlineRequestsScheduleWeekly.Checked Then
            ScheduleType = "Weekly"
        End If

        Dim SelectedTimezone As String = GetSelectedOnlineRequestsScheduleTimezone()
        ' A blank timezone from the selector falls back to "Europe/London" rather than blocking
        ' the save.
        If String.IsNullOrWhiteSpace(SelectedTimezone) Then SelectedTimezone = "Europe/London"

        Dim OneOffDate As String = ""
        Dim OneOffTime As String = ""
        Dim WeeklyDayOfWeek As Integer = 0
        Dim WeeklyTime As String = ""

        If ScheduleType = "OneOff" Then
            ' A missing picker ends the save silently, with no warning shown.
            If dtpOnlineRequestsOneOffDate Is Nothing OrElse dtpOnlineRequestsOneOffTime Is Nothing Then Exit Sub
            ' The date is sent as yyyy-MM-dd and the time in 24-hour HH:mm form, so 7:30 pm
            ' becomes "19:30".
            OneOffDate = dtpOnlineRequestsOneOffDate.Value.ToString("yyyy-MM-dd")
            OneOffTime = dtpOnlineRequestsOneOffTime.Value.ToString("HH:mm")
        ElseIf ScheduleType = "Weekly" Then
            Dim SelectedDay As OnlineRequestsWeeklyDayListItem = TryCast(cboOnlineRequestsWeeklyDay.SelectedItem, OnlineRequestsWeeklyDayListItem)
            ' Only day numbers 1 to 7 are accepted. A missing selection or out-of-range number
            ' asks the user to pick a day.
            If SelectedDay Is Nothing OrElse SelectedDay.DayNumber < 1 OrElse SelectedDay.DayNumber > 7 Then
                frmKaraPlayerDialog.ShowWarning(Me, "Weekly Opening", "Choose a weekly opening day.", "OK")
                Exit Sub
            End If
            WeeklyDayOfWeek = SelectedDay.DayNumber
            WeeklyTime = dtpOnlineRequestsWeeklyTime.Value.ToString("HH:mm")
        End If

        Try
            ' The button is disabled for the duration of the request. The Finally block calls
            ' UpdateOnlineRequestsScheduleControlStates on both success and failure to reset
            ' control states.
            If cmdOnlineRequestsSaveSchedule IsNot Nothing Then cmdOnlineRequestsSaveSchedule.Enabled = False
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then
                lblOnlineRequestsScheduleStatus.Text = If(CurrentVenueHasPrivateApiKey(), "Saving scheduled opening using private venue API key...", "Saving scheduled opening using temporary legacy API key...")
                ' Refresh repaints the label straight away, so the "Saving" text is visible before
                ' the await yields.
                lblOnlineRequestsScheduleStatus.Refresh()
            End If
            ' The server's reply, not the local selections, drives the controls from this point
            ' on.
            Dim Info As OnlineRequestOpeningScheduleInfo = Await SaveOnlineRequestOpeningScheduleAsync(ApiBaseUrl, ApiKey, VenueCode, ScheduleType, SelectedTimezone, OneOffDate, OneOffTime, WeeklyDayOfWeek, WeeklyTime)
            ApplyOnlineRequestOpeningScheduleInfoToControls(Info)
            ' The venue's open flag is updated from the server before the button text, labels,
            ' songbook display and button states are refreshed.
            SetCurrentVenuePublicRequestsOpen(Info.PublicRequestsOpen)
            UpdateOnlineRequestsOpenCloseButtonText()
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            UpdateOnlineRequestsButtonStates()
            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = If(CurrentVenueHasPrivateApiKey(), "Scheduled opening saved using private venue API key.", "Scheduled opening saved using temporary legacy API key.")
            End If
        Catch ex As Exception
            ' Any exception lands here, including one thrown by the control updates after a
            ' successful save, and the label then reports the opening as not saved.
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then lblOnlineRequestsScheduleStatus.Text = "Scheduled opening was not saved."
            frmKaraPlayerDialog.ShowError(Me, "Scheduled Opening Error", "KaraPlayer could not save the scheduled opening on the website." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            UpdateOnlineRequestsScheduleControlStates()
        End Try
    End Sub

    ''' <summary>
    ''' Interactive refresh: it shows progress in the schedule label and reports failures in an
    ''' error dialog.
    ''' </summary>
    Private Async Function RefreshOnlineRequestOpeningScheduleStatusAsync() As Task
        ' When an account action is required, only the control states are updated; nothing is
        ' fetched and the status label is left unchanged.
        If CommercialOnlineV4AccountActionRequired() Then
            UpdateOnlineRequestsScheduleControlStates()
            Exit Function
        End If

        ' Unlike saving, refreshing does not require online requests to be active for the venue.
        If CurrentVenueID <= 0 Then
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then lblOnlineRequestsScheduleStatus.Text = "Start or resume a show before refreshing the scheduled opening."
            Exit Function
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        Dim ApiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID)
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()
        Dim OnlineApiKeyMissingMessage As String = GetOnlineApiKeyMissingMessage(CurrentVenueID)
        If Not CommercialOnlineV4IsActivated() AndAlso
           (String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse
            String.IsNullOrWhiteSpace(ApiKey) OrElse
            Not String.IsNullOrWhiteSpace(OnlineApiKeyMissingMessage) OrElse
            String.IsNullOrWhiteSpace(VenueCode)) Then
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then lblOnlineRequestsScheduleStatus.Text = "Online request API base URL, venue code, or venue API key is missing."
            Exit Function
        End If

        Try
            ' Only the refresh button is disabled here; the Finally block resets control states as
            ' in the save handler.
            If cmdOnlineRequestsRefreshSchedule IsNot Nothing Then cmdOnlineRequestsRefreshSchedule.Enabled = False
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then
                lblOnlineRequestsScheduleStatus.Text = If(CurrentVenueHasPrivateApiKey(), "Loading scheduled opening using private venue API key...", "Loading scheduled opening using temporary legacy API key...")
                lblOnlineRequestsScheduleStatus.Refresh()
            End If
            Dim Info As OnlineRequestOpeningScheduleInfo = Await LoadOnlineRequestOpeningScheduleAsync(ApiBaseUrl, ApiKey, VenueCode)
            ApplyOnlineRequestOpeningScheduleInfoToControls(Info)
            SetCurrentVenuePublicRequestsOpen(Info.PublicRequestsOpen)
            UpdateOnlineRequestsOpenCloseButtonText()
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            UpdateOnlineRequestsButtonStates()
            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = If(CurrentVenueHasPrivateApiKey(), "Scheduled opening status refreshed using private venue API key.", "Scheduled opening status refreshed using temporary legacy API key.")
            End If
        Catch ex As Exception
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then lblOnlineRequestsScheduleStatus.Text = "Scheduled opening could not be loaded."
            frmKaraPlayerDialog.ShowError(Me, "Scheduled Opening Error", "KaraPlayer could not load the scheduled opening from the website." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            UpdateOnlineRequestsScheduleControlStates()
        End Try
    End Function

    ''' <summary>
    ''' Quiet variant for callers that already hold the URL and code. It returns True only when the
    ''' load and the control updates complete. It returns False for no venue, inactive requests,
    ''' blank values or any exception, and shows nothing to the user.
    ''' </summary>
    Private Async Function RefreshOnlineRequestOpeningScheduleSummarySilentlyAsync(ApiBaseUrl As String, VenueCode As String) As Task(Of Boolean)
        If CurrentVenueID <= 0 OrElse Not CurrentVenueOnlineRequestsAreActive() Then Return False
        Dim ApiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID)
        ' This check does not test the missing-key message, so it is looser than the interactive
        ' paths.
        If Not CommercialOnlineV4IsActivated() AndAlso
           (String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse
            String.IsNullOrWhiteSpace(ApiKey) OrElse
            String.IsNullOrWhiteSpace(VenueCode)) Then Return False
        Try
            Dim Info As OnlineRequestOpeningScheduleInfo = Await LoadOnlineRequestOpeningScheduleAsync(ApiBaseUrl, ApiKey, VenueCode)
            ApplyOnlineRequestOpeningScheduleInfoToControls(Info)
            SetCurrentVenuePublicRequestsOpen(Info.PublicRequestsOpen)
            UpdateOnlineRequestsOpenCloseButtonText()
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            ' Unlike the interactive paths, this does not call UpdateOnlineRequestsButtonStates
            ' and leaves the status labels and buttons untouched.
            UpdateSongbookVenueDisplay()
            Return True
        Catch ex As Exception
            ' The exception is dropped; callers learn of the failure only through the False
            ' result.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the URL and venue code for the current venue the same way as the interactive paths,
    ''' then delegates to the quiet variant.
    ''' </summary>
    Private Async Function RefreshOnlineRequestOpeningScheduleSummaryForCurrentVenueSilentlyAsync() As Task(Of Boolean)
        If CurrentVenueID <= 0 Then Return False
        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()
        Return Await RefreshOnlineRequestOpeningScheduleSummarySilentlyAsync(ApiBaseUrl, VenueCode)
    End Function

#End Region

End Class

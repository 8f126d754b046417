' Handles four presenter buttons: soft-resetting the current venue's online request setup,
' applying audience QR code settings, refreshing the scheduled-opening status, and cancelling a
' scheduled opening. The reset handler reads the venue's stored code, status and private key, asks
' for confirmation, then calls SoftResetCurrentVenueOnlineSetupAsync. That method retires the
' venue on the server, when it is active online, before it clears any local state. Both schedule
' handlers first let HandleCommercialOnlineV4AccountAction take over and stop. The reset and
' cancel handlers treat a CurrentVenueID of zero or less as no venue selected.
Partial Public Class frmPresenter
    Inherits Form

    Private Async Sub cmdSoftResetOnlineSetup_Click(sender As Object, e As EventArgs)

        ' The guards run in a fixed order: venue check, nothing-to-reset check, then confirmation.
        ' Only after all three pass are any buttons disabled.
        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "Soft Reset Online Setup", "Start or resume a show before resetting online setup.", "OK")
            Exit Sub
        End If

        ' The code is trimmed and upper-cased with the invariant culture, so the confirmation text
        ' and the reset both use the same normalized value.
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim.ToUpperInvariant
        Dim OnlineStatus As String = DatabaseHelper.GetVenueOnlineRequestStatus(CurrentVenueID).Trim
        Dim PrivateApiKey As String = DatabaseHelper.GetVenueOnlineRequestPrivateApiKey(CurrentVenueID).Trim

        ' The handler stops only when all three values are blank. For example, a stored status
        ' with no code or key still goes on to the reset.
        If String.IsNullOrWhiteSpace(VenueCode) AndAlso String.IsNullOrWhiteSpace(OnlineStatus) AndAlso String.IsNullOrWhiteSpace(PrivateApiKey) Then
            frmKaraPlayerDialog.ShowInformation(Me, "Soft Reset Online Setup", "This venue does not currently have any local online request setup to reset.", "OK")
            Exit Sub
        End If

        Dim ConfirmMessage As String = "This will reset the online request setup for the current venue only." & Environment.NewLine & Environment.NewLine &
                                      "Venue: " & CurrentVenueName & Environment.NewLine &
                                      "Current venue code: " & If(String.IsNullOrWhiteSpace(VenueCode), "(none)", VenueCode) & Environment.NewLine & Environment.NewLine &
                                      "KaraPlayer will keep:" & Environment.NewLine &
                                      "- the venue" & Environment.NewLine &
                                      "- singers" & Environment.NewLine &
                                      "- queue and show history" & Environment.NewLine &
                                      "- song catalogue" & Environment.NewLine &
                                      "- fill music" & Environment.NewLine & Environment.NewLine &
                                      "KaraPlayer will clear this venue's online request code, private venue API key, local online request cache and local online request state." & Environment.NewLine & Environment.NewLine &
                                      "If this venue is active online, KaraPlayer will retire the old public online venue code first." & Environment.NewLine & Environment.NewLine &
                                      "You will need to activate online requests again to create a fresh QR/request link."

        ' Declining the confirmation exits before any control is disabled, so the Finally refresh
        ' never runs in that case.
        If Not ShowSoftResetOnlineSetupConfirmation(ConfirmMessage) Then Exit Sub

        Try
            ' Both buttons are turned off while the await runs, so neither can be clicked again
            ' mid-reset.
            If cmdSoftResetOnlineSetup IsNot Nothing Then cmdSoftResetOnlineSetup.Enabled = False
            If cmdSettingsOnlineRequestsSettings IsNot Nothing Then cmdSettingsOnlineRequestsSettings.Enabled = False

            Await SoftResetCurrentVenueOnlineSetupAsync(VenueCode, PrivateApiKey)

            frmKaraPlayerDialog.ShowInformation(Me, "Soft Reset Online Setup", "The online setup for this venue has been reset." & Environment.NewLine & Environment.NewLine &
                                              "Venue kept: " & CurrentVenueName & Environment.NewLine &
                                              "Old venue code: " & If(String.IsNullOrWhiteSpace(VenueCode), "(none)", VenueCode) & Environment.NewLine & Environment.NewLine &
                                              "Activate online requests again when you want to create a fresh public QR/request link.", "OK")
        Catch ex As Exception
            ' This wording follows from the callee's order. Server retirement comes before the
            ' local clear, so a failed retirement throws before any local data is touched.
            frmKaraPlayerDialog.ShowError(Me, "Soft Reset Online Setup Error", "KaraPlayer could not complete the soft reset." & Environment.NewLine & Environment.NewLine &
                                              "No local online setup was cleared unless the server retirement step had already succeeded." & Environment.NewLine & Environment.NewLine &
                                              "Technical detail:" & Environment.NewLine & ex.Message, "OK")
        Finally
            ' These refresh calls run on both success and failure, so the tabs show whatever state
            ' the database ended in.
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateOnlineRequestsOpenCloseButtonText()
            RefreshOnlineRequestsTab(True)
            UpdateSongbookVenueDisplay()
            RefreshVenueManagementTab(0)
        End Try

    End Sub

    ''' <summary>
    ''' The order matters: retire on the server, then clear locally, then mark requests closed. If
    ''' retirement throws, the local code and key survive, so the reset can be retried. Venues that
    ''' are not active online skip the server step entirely.
    ''' </summary>
    Private Async Function SoftResetCurrentVenueOnlineSetupAsync(VenueCode As String, PrivateApiKey As String) As Task

        ' If(x, "") turns a Nothing argument into an empty string before Trim, so callers may pass
        ' Nothing.
        Dim SafeVenueCode As String = If(VenueCode, "").Trim.ToUpperInvariant
        Dim SafePrivateApiKey As String = If(PrivateApiKey, "").Trim

        If CurrentVenueOnlineRequestsAreActive() Then
            Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl.Trim
            ' Any missing value throws instead of clearing locally. Clearing here would leave a
            ' live public code on the server that KaraPlayer no longer holds the key to retire.
            If String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(SafeVenueCode) OrElse String.IsNullOrWhiteSpace(SafePrivateApiKey) Then
                Throw New InvalidOperationException("This venue is active online, but KaraPlayer does not have the API URL, venue code, or private venue API key needed to retire it safely.")
            End If

            ' The server-side ID is read fresh from the database for the current venue and passed
            ' along with the normalized code.
            Dim ServerVenueId As Integer = DatabaseHelper.GetVenueOnlineRequestServerID(CurrentVenueID)
            Await RetireVenueOnlineAsync(ApiBaseUrl, SafePrivateApiKey, ServerVenueId, SafeVenueCode, CurrentVenueName)
        End If

        ' The old normalized code is passed along with the venue ID. It may be empty when the
        ' venue was not active online.
        DatabaseHelper.SoftResetVenueOnlineRequestSetup(CurrentVenueID, SafeVenueCode)
        ' This runs only after the local reset succeeds and marks public requests closed for the
        ' current venue.
        SetCurrentVenuePublicRequestsOpen(False)

    End Function

    ''' <summary>
    ''' The settings are saved before any verification. If the assignment check below fails, the
    ''' settings stay saved but are not applied to the audience display.
    ''' </summary>
    Private Async Sub cmdApplyAudienceQrCodeSettings_Click(sender As Object, e As EventArgs)

        UpdateCurrentAudienceQrSettingsFromControls()
        SaveAudienceQrCodeSettings()
        UpdateAudienceQrCodeControlStates()

        ' The songbook assignment is loaded only when the QR is meant to show and no landing URL
        ' exists yet, since loading it may supply that URL.
        If CurrentAudienceShowQrCodeWhenIdle AndAlso
            String.IsNullOrWhiteSpace(GetActiveVenueSongbookPublicLandingPageUrl()) Then
            Try
                Await EnsureCurrentVenueSongbookAssignmentLoadedAsync()
            Catch ex As Exception
                UpdateAudienceQrCodeSettingsStatus("QR settings saved, but KaraPlayer could not verify the current venue songbook assignment.")
                KaraPlayerDiagnosticsHelper.LogEvent("Audience QR assignment check failed. " & ex.ToString)
                ' Exiting here skips ApplyAudienceQrCodeSettingsToAudienceDisplay, so the audience
                ' screen keeps its previous QR state.
                Exit Sub
            End Try
        End If

        ApplyAudienceQrCodeSettingsToAudienceDisplay()

        If CurrentAudienceShowQrCodeWhenIdle Then
            ' The URL is checked again after the possible load. If it is still blank, the
            ' unavailable text wins over the audience-screen messages.
            If String.IsNullOrWhiteSpace(GetActiveVenueSongbookPublicLandingPageUrl()) Then
                UpdateAudienceQrCodeSettingsStatus(GetAudienceQrCodeUnavailableStatusText())
            ElseIf AudienceDisplay Is Nothing OrElse AudienceDisplay.IsDisposed Then
                UpdateAudienceQrCodeSettingsStatus("QR settings saved. Open the audience screen to show it.")
            Else
                UpdateAudienceQrCodeSettingsStatus("QR settings saved and applied.")
            End If
        Else
            UpdateAudienceQrCodeSettingsStatus("QR code hidden and setting saved.")
        End If

    End Sub

    Private Async Sub cmdOnlineRequestsRefreshSchedule_Click(sender As Object, e As EventArgs)

        ' If the account action handles the click, no schedule refresh happens.
        If HandleCommercialOnlineV4AccountAction() Then Exit Sub
        Await RefreshOnlineRequestOpeningScheduleStatusAsync()

    End Sub

    Private Async Sub cmdOnlineRequestsCancelSchedule_Click(sender As Object, e As EventArgs)

        If HandleCommercialOnlineV4AccountAction() Then Exit Sub

        ' When there is no scheduled opening, the handler returns silently, before the venue check
        ' or any dialog.
        If Not CurrentOnlineRequestsScheduleHasOpening() Then Exit Sub

        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Venue Selected", "Start or resume a show before cancelling a scheduled opening.", "OK")
            Exit Sub
        End If

        If Not frmKaraPlayerDialog.ShowConfirmation(Me,
                                                    "Cancel Scheduled Opening",
                                                    "Cancel the scheduled online opening for this venue?" & Environment.NewLine & Environment.NewLine &
                                                    "This will not open or close public song requests.",
                                                    "Cancel Opening",
                                                    "Keep Schedule",
                                                    KaraPlayerDialogIcon.Question) Then
            Exit Sub
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl.Trim
        Dim PrivateApiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID)
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim.ToUpperInvariant
        Dim ApiKeyMessage As String = GetOnlineApiKeyMissingMessage(CurrentVenueID)

        ' The readiness check runs only when commercial V4 is not activated. When it is activated,
        ' the values are passed on even if blank.
        If Not CommercialOnlineV4IsActivated() Then
            ' A non-empty ApiKeyMessage blocks the cancel even when a key string was found.
            If String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(PrivateApiKey) OrElse Not String.IsNullOrWhiteSpace(ApiKeyMessage) OrElse String.IsNullOrWhiteSpace(VenueCode) Then
                frmKaraPlayerDialog.ShowWarning(Me, "Online Requests Not Ready", "The online request API base URL, venue code, or venue API key is missing." & Environment.NewLine & Environment.NewLine & If(String.IsNullOrWhiteSpace(ApiKeyMessage), "", ApiKeyMessage), "OK")
                Exit Sub
            End If

        End If

        Try
            If cmdOnlineRequestsCancelSchedule IsNot Nothing Then cmdOnlineRequestsCancelSchedule.Enabled = False
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then
                lblOnlineRequestsScheduleStatus.Text = "Cancelling scheduled opening..."
                ' Refresh repaints the label immediately, so the progress text shows before the
                ' await starts.
                lblOnlineRequestsScheduleStatus.Refresh()
            End If

            Dim TimeZone As String = GetSelectedOnlineRequestsScheduleTimezone()
            ' If no timezone is selected, "Europe/London" is used, so the save call never receives
            ' a blank zone.
            If String.IsNullOrWhiteSpace(TimeZone) Then TimeZone = "Europe/London"

            ' Cancelling works by saving a schedule of type "None" with blank and zero fields. The
            ' schedule the server returns then drives every control update below.
            Dim Schedule = Await SaveOnlineRequestOpeningScheduleAsync(ApiBaseUrl, PrivateApiKey, VenueCode,
                                                                       "None", TimeZone, "", "", 0, "")

            ApplyOnlineRequestOpeningScheduleInfoToControls(Schedule)
            ' The open flag comes from the server's reply rather than being toggled. This is what
            ' keeps public availability unchanged, as the confirmation promised.
            SetCurrentVenuePublicRequestsOpen(Schedule.PublicRequestsOpen)
            UpdateOnlineRequestsOpenCloseButtonText()
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            UpdateOnlineRequestsButtonStates()

            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = "Scheduled opening cancelled. Public request availability was left unchanged."
            End If
        Catch ex As Exception
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then
                lblOnlineRequestsScheduleStatus.Text = "Scheduled opening was not cancelled."
            End If
            frmKaraPlayerDialog.ShowError(Me, "Cancel Scheduled Opening Error", "KaraPlayer could not cancel the scheduled opening on the website." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            ' This runs on both paths, after the cancel button was disabled above, so the schedule
            ' controls are recomputed from the current state.
            UpdateOnlineRequestsScheduleControlStates()
        End Try

    End Sub

End Class

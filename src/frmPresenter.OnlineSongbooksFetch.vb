' Imports System.IO is needed for the Directory.Exists check on the installation folder, and
' System.Net.Http for HttpClient. The partial form class fetches a venue's online songbook list
' over HTTP, uploads a Master Songbook built from the local library, and makes sure the current
' venue's songbook assignment is known. The upload handler checks the venue, its online status,
' the credentials and the library folder, builds and confirms the upload, sends it with a progress
' dialog, and then refreshes the list. The assignment loader checks a cache first, then fetches,
' and reads CurrentSongbookAssignedSongbookID afterwards, so it depends on the fetch updating that
' field.
Imports System.IO
Imports System.Net.Http

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the request URL and sends one GET with a 30-second timeout. A non-success status
    ''' throws, while a success parses the song list and the assigned songbook from the same JSON
    ''' body. VenueCode defaults to an empty string.
    ''' </summary>
    Private Async Function FetchOnlineSongbooksFromApiAsync(ApiBaseUrl As String, ApiKey As String, Optional VenueCode As String = "") As Task(Of List(Of OnlineSongbookSummary))

        Dim RequestUrl As String = BuildGetOnlineSongbooksUrl(ApiBaseUrl, ApiKey, VenueCode)

        Using WebClient As New HttpClient()

            ' HttpClient.Timeout has to be set before the first request is sent. A request that
            ' runs longer than 30 seconds ends in a cancellation exception, which reaches the
            ' caller.
            WebClient.Timeout = TimeSpan.FromSeconds(30)

            Using Response As HttpResponseMessage = Await WebClient.GetAsync(RequestUrl)

                ' The body is read before the status check so that the error message can include
                ' what the server sent back.
                Dim JsonText As String = Await Response.Content.ReadAsStringAsync

                If Not Response.IsSuccessStatusCode Then

                    ' For example, a 401 response produces "The online songbook list API returned
                    ' HTTP 401." followed by two blank lines and the raw response body.
                    Throw New InvalidOperationException("The online songbook list API returned HTTP " & CInt(Response.StatusCode).ToString & "." & Environment.NewLine & Environment.NewLine & JsonText)

                End If

                Dim SongbookItems As List(Of OnlineSongbookSummary) = ReadOnlineSongbooksApiResponse(JsonText)
                ' This call is made for its side effect, and its result is not used.
                ' EnsureCurrentVenueSongbookAssignmentLoadedAsync reads
                ' CurrentSongbookAssignedSongbookID after calling this function.
                ReadAssignedSongbookFromApiResponse(JsonText)

                Return SongbookItems

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Click handler that replaces the online Master Songbook with the stored library song list.
    ''' Each early Exit Sub still runs the Finally block, so the button is re-enabled and the venue
    ''' display is refreshed on every path.
    ''' </summary>
    Private Async Sub cmdSongbookUploadFromLibrary_Click(sender As Object, e As EventArgs)

        ' If the account action consumes the click, nothing else runs, not even the status text or
        ' the Finally block.
        If HandleCommercialOnlineV4AccountAction() Then Exit Sub

        If lblSongbookStatus IsNot Nothing Then
            lblSongbookStatus.Text = "Preparing Master Songbook upload."
        End If

        Try

            Dim bCommercialOnlineV4IsActivated As Boolean = CommercialOnlineV4IsActivated()
            ' A venue chosen on the Songbook tab overrides the form's current venue. A null venue
            ' name becomes an empty string.
            Dim SelectedVenue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
            Dim VenueID As Integer = CurrentVenueID
            Dim VenueName As String = CurrentVenueName

            If SelectedVenue IsNot Nothing Then
                VenueID = SelectedVenue.VenueID
                VenueName = If(SelectedVenue.VenueName, "").Trim
            End If

            ' A venue ID of zero or less means no usable venue, so the handler stops here.
            If VenueID <= 0 Then
                frmKaraPlayerDialog.ShowWarning(Me, "Upload Master Songbook", "Select a venue before uploading the Master Songbook.", "OK")
                Exit Sub
            End If

            ' An activated commercial installation skips the per-venue online check.
            If (Not bCommercialOnlineV4IsActivated) AndAlso (Not VenueOnlineRequestsAreActive(VenueID)) Then

                frmKaraPlayerDialog.ShowWarning(Me, "Upload Master Songbook", "The selected venue is not active online." & Environment.NewLine & Environment.NewLine &
                    "Venue: " & VenueName & Environment.NewLine & Environment.NewLine &
                    GetVenueOnlineRequestInactiveReason(VenueID), "OK")
                Exit Sub

            End If

            Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl.Trim
            ' The venue code is trimmed and upper-cased with the invariant culture before it is
            ' sent and shown.
            Dim VenueCode As String = If(VenueID > 0, DatabaseHelper.GetVenueOnlineRequestCode(VenueID).Trim.ToUpperInvariant, "")
            ' CommercialOnlineV4 uses an installation-level account session. The selected
            ' venue is only used to identify the venue songbook to upload.
            Dim ApiKey As String = If(bCommercialOnlineV4IsActivated, "commercial-session", GetVenuePrivateApiKeyOrLegacyFallback(VenueID))

            ' Commercial mode has no per-venue key, so its missing-key message is always empty.
            Dim ApiKeyMissingMessage As String = If(bCommercialOnlineV4IsActivated, "", GetOnlineApiKeyMissingMessage(VenueID))

            ' This whole check is skipped in commercial mode, so a blank base URL or venue code is
            ' not caught here on that path.
            If Not bCommercialOnlineV4IsActivated AndAlso (String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(ApiKey) OrElse Not String.IsNullOrWhiteSpace(ApiKeyMissingMessage) OrElse
               String.IsNullOrWhiteSpace(VenueCode)) Then

                frmKaraPlayerDialog.ShowWarning(Me, "Upload Master Songbook", "The online request API base URL, venue code, or venue API key is missing." &
                    Environment.NewLine & Environment.NewLine & If(String.IsNullOrWhiteSpace(ApiKeyMissingMessage), "", ApiKeyMissingMessage), "OK")
                Exit Sub

            End If

            Dim InstallationFolderPath As String = DatabaseHelper.GetSettingValue("ActiveLibraryFolderPath").Trim
            If String.IsNullOrWhiteSpace(InstallationFolderPath) Then

                frmKaraPlayerDialog.ShowWarning(Me, "Upload Master Songbook", "Choose the installation karaoke folder on the Library tab before creating or replacing the Master Songbook.", "OK")
                Exit Sub

            End If

            If Not Directory.Exists(InstallationFolderPath) Then

                frmKaraPlayerDialog.ShowWarning(Me, "Upload Master Songbook", "The installation karaoke folder is not currently available." & Environment.NewLine & Environment.NewLine & InstallationFolderPath, "OK")
                Exit Sub

            End If

            Dim UploadBuild As DatabaseHelper.MasterSongbookUploadBuildResult = DatabaseHelper.BuildMasterSongbookUploadFromLibrary

            ' A null result, a null song list and an empty song list are all treated as nothing to
            ' upload.
            If UploadBuild Is Nothing OrElse UploadBuild.Songs Is Nothing OrElse UploadBuild.Songs.Count = 0 Then

                frmKaraPlayerDialog.ShowWarning(Me, "Upload Master Songbook", "No available songs were found to upload.", "OK")
                Exit Sub

            End If

            ' The summary shows which authorisation will be used and the build counts. Choosing
            ' Cancel returns False and ends the handler.
            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Upload Master Songbook",
                                                    "This will replace the online Master Songbook with the current stored KaraPlayer library song list." & Environment.NewLine & Environment.NewLine &
                                                    "Authorisation: " & If(bCommercialOnlineV4IsActivated, "KaraPlayer Online installation account", If(DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(VenueID), "private venue API key", "temporary legacy API key")) & Environment.NewLine & Environment.NewLine &
                                                    "Venue: " & VenueName & Environment.NewLine &
                                                    "Venue code: " & VenueCode & Environment.NewLine & Environment.NewLine &
                                                    "Source rows: " & UploadBuild.SourceCount.ToString & Environment.NewLine &
                                                    "Songs to upload: " & UploadBuild.Songs.Count.ToString & Environment.NewLine &
                                                    "Duplicates removed: " & UploadBuild.DuplicateCount.ToString & Environment.NewLine &
                                                    "Rows skipped: " & UploadBuild.SkippedCount.ToString & Environment.NewLine & Environment.NewLine &
                                                    "Continue?",
                                                    "Upload", "Cancel", KaraPlayerDialogIcon.Warning) Then

                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = "Master Songbook upload cancelled."
                End If

                Exit Sub

            End If

            ' The button is disabled across the awaits below so it cannot start a second upload.
            ' Finally turns it back on.
            If cmdSongbookUploadFromLibrary IsNot Nothing Then
                cmdSongbookUploadFromLibrary.Enabled = False
            End If

            ' The Using block disposes the progress dialog even if the upload throws.
            Using UploadProgress As New frmKaraPlayerProgressDialog()

                UploadProgress.Show(Me)
                UploadProgress.UpdateProgress("Adding Master Songbook", "Preparing upload.", 0, UploadBuild.Songs.Count)

                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = If(bCommercialOnlineV4IsActivated, "Uploading Master Songbook using KaraPlayer Online installation account.",
                        If(DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(VenueID), "Uploading Master Songbook using private venue API key.", "Uploading Master Songbook using temporary legacy API key."))
                End If

                ' Any exception from the upload skips the refresh and goes to the outer Catch,
                ' which reports the upload as failed.
                Dim UploadMessage As String = Await UploadMasterSongbookToWebsiteAsync(ApiBaseUrl, ApiKey, VenueCode, VenueID, VenueName, UploadBuild, UploadProgress)

                UploadProgress.UpdateProgress("Adding Master Songbook", "Upload complete.", UploadBuild.Songs.Count, UploadBuild.Songs.Count)
                UploadProgress.Close()

                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = "Refreshing online songbook list."
                End If

                ' A failure to refresh the list is logged but does not count as an upload failure.
                ' Only the follow-up message changes.
                Dim ListRefreshSucceeded As Boolean = True
                Try
                    Await LoadOnlineSongbooksForSongbookTabAsync(False)
                Catch RefreshEx As Exception
                    ListRefreshSucceeded = False
                    KaraPlayerDiagnosticsHelper.LogHandledError("Master Songbook list refresh after successful upload", RefreshEx.ToString)
                End Try

                If ListRefreshSucceeded Then
                    ' The Master Songbook is looked up in the list that was just refreshed. If it
                    ' is missing, the user is told to refresh and try again instead of being told
                    ' it is ready.
                    If FindMasterOnlineSongbook() IsNot Nothing Then
                        UploadMessage &= Environment.NewLine & Environment.NewLine & "The Master Songbook is ready. Select it and click Assign to make the venue link and QR code available."
                    Else
                        UploadMessage &= Environment.NewLine & Environment.NewLine & "The upload completed, but the Master Songbook was not returned in the refreshed list. Click Refresh and try again."
                    End If
                Else
                    UploadMessage &= Environment.NewLine & Environment.NewLine & "The Master Songbook was uploaded, but the list could not refresh. Click Refresh to reload it."
                End If

                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = If(ListRefreshSucceeded, "Master Songbook uploaded successfully. Online songbook list refreshed.", "Master Songbook uploaded successfully. Click Refresh to reload the list.")
                End If

                frmKaraPlayerDialog.ShowInformation(Me, "Upload Master Songbook", UploadMessage, "OK")

            End Using

        Catch ex As Exception

            ' The full exception text goes to the diagnostics log, and the user sees only a
            ' general message.
            KaraPlayerDiagnosticsHelper.LogHandledError("Master Songbook upload", ex.ToString)

            If lblSongbookStatus IsNot Nothing Then
                lblSongbookStatus.Text = "Master Songbook upload failed."
            End If

            frmKaraPlayerDialog.ShowError(Me, "Upload Master Songbook Error",
                                          "KaraPlayer could not upload the Master Songbook. Technical details were saved to the diagnostics log.", "OK")

        Finally

            If cmdSongbookUploadFromLibrary IsNot Nothing Then
                cmdSongbookUploadFromLibrary.Enabled = True
            End If
            ' This runs after success, failure and every early exit, so the venue display always
            ' matches the final state.
            UpdateSongbookVenueDisplay()

        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when a songbook assignment ID greater than zero is known for the current
    ''' venue. It returns False for an unsupported setup, no venue, or missing credentials.
    ''' </summary>
    Private Async Function EnsureCurrentVenueSongbookAssignmentLoadedAsync() As Task(Of Boolean)

        If CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso Not CommercialOnlineV4HostedFeaturesAvailable() Then Return False

        If CurrentVenueID <= 0 Then
            Return False
        End If

        ' As in the upload handler, an activated commercial installation bypasses the venue's
        ' online-active check.
        If (Not CommercialOnlineV4IsActivated()) AndAlso (Not CurrentVenueOnlineRequestsAreActive()) Then
            Return False
        End If

        ' A cached positive assignment avoids a network call. A cached zero does not count, so the
        ' fetch is tried again next time.
        If GetCachedVenueSongbookAssignmentID(CurrentVenueID) > 0 Then
            Return True
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl.Trim
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim.ToUpperInvariant

        If CommercialOnlineV4IsActivated() Then
            ' The commercial path keeps the fetched list in CurrentOnlineSongbooks, then caches
            ' whatever assignment ID the fetch left in place.
            CurrentOnlineSongbooks = Await FetchCommercialOnlineV4SongbooksAsync(CurrentVenueID, CurrentVenueName)
            CacheVenueSongbookAssignment(CurrentVenueID, CurrentSongbookAssignedSongbookID)
            Return CurrentSongbookAssignedSongbookID > 0
        End If

        Dim ApiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID)

        Dim ApiKeyMissingMessage As String = GetOnlineApiKeyMissingMessage(CurrentVenueID)

        ' Any blank setting or non-empty missing-key message returns False without calling the
        ' API.
        If String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(VenueCode) OrElse String.IsNullOrWhiteSpace(ApiKey) OrElse Not String.IsNullOrWhiteSpace(ApiKeyMissingMessage) Then Return False

        ' The returned list is not kept, because only the assignment read from the response
        ' matters here. A non-success HTTP status throws to this function's caller.
        Await FetchOnlineSongbooksFromApiAsync(ApiBaseUrl, ApiKey, VenueCode)
        CacheVenueSongbookAssignment(CurrentVenueID, CurrentSongbookAssignedSongbookID)

        Return CurrentSongbookAssignedSongbookID > 0

    End Function

End Class

' Uploads a CSV-derived songbook to the online request website as a named songbook for one venue.
' The click handler checks the venue and its credentials, picks the CSV, asks for a name, builds
' the song list and asks the user to confirm. It then passes everything to the upload function,
' which posts a "start" request, the songs in batches of up to 2500, and a "finish" request. All
' three steps carry the same venue code, instance GUID and songbook name. The handler then
' refreshes the online songbook list and shows a summary built from both the local and the website
' counts.
Imports System.Net.Http

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Returns the summary text shown to the user. Song batches are only sent between the "start"
    ''' and "finish" posts. Per-batch website counts are added together, and only the inserted count
    ''' can later be replaced by the finish response. ProgressDialog may be Nothing, and every
    ''' progress update is guarded for that.
    ''' </summary>
    Private Async Function UploadNamedSongbookToWebsiteAsync(ApiBaseUrl As String, ApiKey As String, VenueCode As String, VenueID As Integer, VenueName As String, SongbookName As String, UploadBuildResult As DatabaseHelper.MasterSongbookUploadBuildResult, ProgressDialog As frmKaraPlayerProgressDialog) As Task(Of String)

        ' In commercial mode the whole upload is handed to the commercial path. This happens
        ' before the venue code and name checks below, so ApiBaseUrl, ApiKey and VenueCode are
        ' never read in that mode.
        If CommercialOnlineV4IsActivated() Then
            Return Await UploadCommercialOnlineV4SongbookAsync(VenueID, VenueName, SongbookName, UploadBuildResult, ProgressDialog)
        End If

        ' Null-safe, trimmed and upper-cased once, so the same venue code string goes into every
        ' request of this upload.
        Dim VenueCodeUpper As String = If(VenueCode, "").Trim().ToUpperInvariant()

        If String.IsNullOrWhiteSpace(VenueCodeUpper) Then
            Throw New InvalidOperationException("The venue code is missing.")
        End If

        ' The trimmed name is the one sent in every request and shown in the summary, so
        ' surrounding spaces never reach the website.
        Dim SongbookNameTrimmed As String = If(SongbookName, "").Trim()

        If String.IsNullOrWhiteSpace(SongbookNameTrimmed) Then
            Throw New InvalidOperationException("The songbook name is missing.")
        End If

        ' The same instance GUID is sent with start, batch and finish, alongside the venue code
        ' and songbook name.
        Dim InstanceGuid As String = DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid()
        Dim UploadUrl As String = BuildNamedSongbookUploadUrl(ApiBaseUrl, ApiKey)

        ' These totals add up the figures each batch response reports. They are what the summary
        ' labels as "Website" counts.
        Dim ReceivedCount As Integer = 0
        Dim InsertedCount As Integer = 0
        Dim DuplicateCount As Integer = 0
        Dim SkippedCount As Integer = 0

        ' One client serves every request of this upload and is disposed when the summary is
        ' returned or an exception leaves the block. The 90-second timeout applies to each request
        ' separately.
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromSeconds(90.0)

            If ProgressDialog IsNot Nothing Then
                ProgressDialog.UpdateProgress("Adding Songbook", "Starting upload.", 0, UploadBuildResult.Songs.Count)
            End If

            Dim StartResult As MasterSongbookUploadApiResult = Await PostMasterSongbookUploadPayloadAsync(Client, UploadUrl, New With {
                .mode = "start",
                .venue_code = VenueCodeUpper,
                .app_instance_guid = InstanceGuid,
                .songbook_name = SongbookNameTrimmed
            })

            Dim TotalSongs As Integer = UploadBuildResult.Songs.Count
            Dim SentCount As Integer = 0

            ' With 0 songs the loop body never runs, so only start and finish are posted. The
            ' click handler refuses an empty song list before reaching here.
            For BatchStart As Integer = 0 To TotalSongs - 1 Step 2500

                Dim QueueBatch As New List(Of Object)

                ' BatchEnd is inclusive and capped at the last index. With a step of 2500 and 6000
                ' songs, the batches cover 0–2499, 2500–4999 and 5000–5999.
                Dim BatchEnd As Integer = Math.Min(BatchStart + 2500, TotalSongs) - 1

                For SongIndex As Integer = BatchStart To BatchEnd
                    Dim Song As DatabaseHelper.MasterSongbookUploadSong = UploadBuildResult.Songs(SongIndex)

                    ' Nothing entries are skipped rather than sent. A batch can therefore hold
                    ' fewer than 2500 songs, and SentCount can end below TotalSongs.
                    If Song IsNot Nothing Then
                        QueueBatch.Add(New With {
                            .artist = Song.Artist,
                            .title = Song.Title
                        })
                    End If
                Next

                Dim BatchResult As MasterSongbookUploadApiResult = Await PostMasterSongbookUploadPayloadAsync(Client, UploadUrl, New With {
                    .mode = "batch",
                    .venue_code = VenueCodeUpper,
                    .app_instance_guid = InstanceGuid,
                    .songbook_name = SongbookNameTrimmed,
                    .songs = QueueBatch
                })

                ' Counts only the songs actually queued, so the progress text reflects what was
                ' sent, not the index reached.
                SentCount += QueueBatch.Count

                ' Website-side counts come from each batch response and are added together.
                ' Example: batches reporting 2500 and 1200 received give 3700.
                ReceivedCount += BatchResult.ReceivedCount
                InsertedCount += BatchResult.InsertedCount
                DuplicateCount += BatchResult.DuplicateCount
                SkippedCount += BatchResult.SkippedCount

                Dim ProgressText As String =
                    "Uploading " & SentCount.ToString() & " of " & TotalSongs.ToString() & " songs."

                ' The form's status label mirrors the dialog's progress so the count stays visible
                ' on the form itself.
                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text =
                        "Adding named songbook. " & SentCount.ToString() & " of " & TotalSongs.ToString() & " songs sent."
                End If

                If ProgressDialog IsNot Nothing Then
                    ProgressDialog.UpdateProgress("Adding Songbook", ProgressText, SentCount, TotalSongs)
                End If

                ' Lets pending UI messages, such as repaints of the progress dialog, run before
                ' the next batch is built.
                Await Task.Yield()

            Next

            ' The bar is set to full before finish, even if skipped Nothing entries left SentCount
            ' lower.
            If ProgressDialog IsNot Nothing Then
                ProgressDialog.UpdateProgress("Adding Songbook", "Finishing upload.", TotalSongs, TotalSongs)
            End If

            Dim FinishResult As MasterSongbookUploadApiResult = Await PostMasterSongbookUploadPayloadAsync(Client, UploadUrl, New With {
                .mode = "finish",
                .venue_code = VenueCodeUpper,
                .app_instance_guid = InstanceGuid,
                .songbook_name = SongbookNameTrimmed
            })

            ' A positive total from finish replaces the summed batch figure; otherwise the sum
            ' stands. Example: batches summed to 2400 inserted and finish reports 2450, so 2450 is
            ' shown. If finish reports 0, 2400 is kept.
            If FinishResult.TotalInsertedCount > 0 Then
                InsertedCount = FinishResult.TotalInsertedCount
            End If

            ' The summary separates what was cleaned locally (source rows, duplicates removed,
            ' rows skipped) from what the website reported for the rows it received.
            Return "Named songbook uploaded successfully." & Environment.NewLine &
                Environment.NewLine &
                "Venue code: " & VenueCodeUpper & Environment.NewLine &
                "Songbook name: " & SongbookNameTrimmed & Environment.NewLine &
                Environment.NewLine &
                "CSV source rows: " & UploadBuildResult.SourceCount.ToString() & Environment.NewLine &
                "Local songs sent: " & UploadBuildResult.Songs.Count.ToString() & Environment.NewLine &
                "Local duplicates removed: " & UploadBuildResult.DuplicateCount.ToString() & Environment.NewLine &
                "Local rows skipped: " & UploadBuildResult.SkippedCount.ToString() & Environment.NewLine &
                Environment.NewLine &
                "Website rows received: " & ReceivedCount.ToString() & Environment.NewLine &
                "Website songs inserted: " & InsertedCount.ToString() & Environment.NewLine &
                "Website duplicates skipped: " & DuplicateCount.ToString() & Environment.NewLine &
                "Website incomplete rows skipped: " & SkippedCount.ToString()
        End Using

    End Function

    ''' <summary>
    ''' Each check ends the handler with a message before any upload starts. The order is venue,
    ''' online status, credentials, file, name, CSV content, then confirmation. Every exception
    ''' inside the Try is logged and shown as a generic error instead of escaping the Async Sub.
    ''' </summary>
    Private Async Sub cmdSongbookUploadCsv_Click(sender As Object, e As EventArgs)

        ' A True result ends the handler here, outside the Try, so the Finally block below does
        ' not run for this exit.
        If HandleCommercialOnlineV4AccountAction() Then
            Exit Sub
        End If

        Try
            ' Read once so every later branch in this handler uses the same mode, even if the
            ' activation state changes during the awaits.
            Dim IsCommercialOnlineV4Activated As Boolean = CommercialOnlineV4IsActivated()

            ' A venue chosen in the songbook venue selector overrides the current venue. Its name
            ' is trimmed, and Nothing is treated as empty.
            Dim SelectedVenue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
            Dim VenueID As Integer = CurrentVenueID
            Dim VenueName As String = CurrentVenueName

            If SelectedVenue IsNot Nothing Then
                VenueID = SelectedVenue.VenueID
                VenueName = If(SelectedVenue.VenueName, "").Trim()
            End If

            ' A VenueID of 0 or less means no venue was selected or started.
            If VenueID <= 0 Then
                frmKaraPlayerDialog.ShowWarning(
                    Me,
                    "Upload Songbook From CSV",
                    "Select or start a venue before uploading a named songbook CSV.",
                    "OK"
                )
                Exit Sub
            End If

            ' The online-active check applies only outside commercial mode.
            If Not IsCommercialOnlineV4Activated AndAlso Not VenueOnlineRequestsAreActive(VenueID) Then
                frmKaraPlayerDialog.ShowWarning(
                    Me,
                    "Upload Songbook From CSV",
                    "The selected venue is not active online." & Environment.NewLine &
                    Environment.NewLine &
                    "Venue: " & VenueName & Environment.NewLine &
                    Environment.NewLine &
                    GetVenueOnlineRequestInactiveReason(VenueID) &
                    Environment.NewLine &
                    Environment.NewLine &
                    "Activate online requests for this venue before uploading a named songbook CSV.",
                    "OK"
                )
                Exit Sub
            End If

            Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()

            ' Commercial online uses the KaraPlayer installation commercial session. Legacy/private venues still use a venue API key.
            Dim VenueCode As String = If(VenueID > 0, DatabaseHelper.GetVenueOnlineRequestCode(VenueID).Trim().ToUpperInvariant(), "")
            ' In commercial mode this value is never used, because the upload function returns
            ' through the commercial path before reading ApiKey.
            Dim ApiKey As String = If(IsCommercialOnlineV4Activated, "commercial-session", GetVenuePrivateApiKeyOrLegacyFallback(VenueID))
            ' An empty message in commercial mode means the credential check below cannot trip on
            ' it.
            Dim ApiKeyMissingMessage As String = If(IsCommercialOnlineV4Activated, "", GetOnlineApiKeyMissingMessage(VenueID))

            ' All four credential conditions are checked only outside commercial mode. Any one of
            ' them blocks the upload, and the specific key message is appended when there is one.
            If Not IsCommercialOnlineV4Activated AndAlso (String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse
                String.IsNullOrWhiteSpace(VenueCode) OrElse
                String.IsNullOrWhiteSpace(ApiKey) OrElse
                Not String.IsNullOrWhiteSpace(ApiKeyMissingMessage)) Then
                frmKaraPlayerDialog.ShowWarning(
                    Me,
                    "Upload Songbook From CSV",
                    "The online request API base URL, venue code, or venue API key is missing." &
                    Environment.NewLine &
                    Environment.NewLine &
                    If(String.IsNullOrWhiteSpace(ApiKeyMissingMessage), "", ApiKeyMissingMessage),
                    "OK"
                )
                Exit Sub
            End If

            Dim SelectedCsvPath As String = ""

            ' Cancelling the file picker exits silently, leaving the status label unchanged.
            Using OpenDialog As New OpenFileDialog()
                OpenDialog.Title = "Select Edited Songbook CSV"
                OpenDialog.Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"
                OpenDialog.Multiselect = False

                If OpenDialog.ShowDialog(Me) <> DialogResult.OK Then
                    Exit Sub
                End If

                SelectedCsvPath = OpenDialog.FileName
            End Using

            ' The CSV file name without its extension is offered as the default name. For example,
            ' "Friday Set.csv" suggests "Friday Set".
            Dim SuggestedSongbookName As String =
                IO.Path.GetFileNameWithoutExtension(SelectedCsvPath)

            Dim SongbookName As String =
                ShowSongbookNameInputDialog(SuggestedSongbookName)

            ' A blank or whitespace-only name is treated as a cancel.
            If String.IsNullOrWhiteSpace(SongbookName) Then
                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = "Named songbook upload cancelled."
                End If

                Exit Sub
            End If

            ' The reserved-name check trims the name and ignores case, so " master songbook " is
            ' rejected too.
            If String.Equals(SongbookName.Trim(), "Master Songbook", StringComparison.OrdinalIgnoreCase) Then
                frmKaraPlayerDialog.ShowWarning(
                    Me,
                    "Upload Songbook From CSV",
                    "The name 'Master Songbook' is reserved for the songbook generated from the KaraPlayer library." &
                    Environment.NewLine &
                    Environment.NewLine &
                    "Use a different name for an edited CSV songbook.",
                    "OK"
                )
                Exit Sub
            End If

            If lblSongbookStatus IsNot Nothing Then
                lblSongbookStatus.Text = "Reading edited songbook CSV."
            End If

            ' Any of Nothing, a missing song list or an empty song list blocks the upload with the
            ' same warning.
            Dim UploadBuildResult As DatabaseHelper.MasterSongbookUploadBuildResult =
                BuildNamedSongbookUploadFromCsvFile(SelectedCsvPath)

            If UploadBuildResult Is Nothing OrElse
               UploadBuildResult.Songs Is Nothing OrElse
               UploadBuildResult.Songs.Count = 0 Then
                frmKaraPlayerDialog.ShowWarning(
                    Me,
                    "Upload Songbook From CSV",
                    "No valid Artist and Title rows were found in the selected CSV file.",
                    "OK"
                )
                Exit Sub
            End If

            ' This description appears in both the confirmation and the status label. In
            ' non-commercial mode it depends on whether the venue has a private API key.
            Dim AuthorisationDescription As String =
                If(IsCommercialOnlineV4Activated,
                   "KaraPlayer Online installation account",
                   If(DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(VenueID),
                      "private venue API key",
                      "temporary legacy API key"))

            Dim ConfirmResult As Boolean = frmKaraPlayerDialog.ShowConfirmation(
                Me,
                "Upload Songbook From CSV",
                "This will upload the edited CSV as a named online songbook." &
                Environment.NewLine &
                Environment.NewLine &
                "Authorisation: " & AuthorisationDescription & Environment.NewLine &
                Environment.NewLine &
                "Venue: " & VenueName & Environment.NewLine &
                "Venue code: " & VenueCode & Environment.NewLine &
                "Songbook name: " & SongbookName.Trim() & Environment.NewLine &
                Environment.NewLine &
                "CSV source rows: " & UploadBuildResult.SourceCount.ToString() & Environment.NewLine &
                "Songs to upload: " & UploadBuildResult.Songs.Count.ToString() & Environment.NewLine &
                "Duplicates removed: " & UploadBuildResult.DuplicateCount.ToString() & Environment.NewLine &
                "Rows skipped: " & UploadBuildResult.SkippedCount.ToString() &
                Environment.NewLine &
                Environment.NewLine &
                "Continue?",
                "Upload",
                "Cancel",
                KaraPlayerDialogIcon.Warning
            )

            If Not ConfirmResult Then
                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = "Named songbook upload cancelled."
                End If

                Exit Sub
            End If

            ' The button is disabled so a second upload cannot start while this one is awaited.
            ' The Finally block re-enables it on every exit from the Try, including the early
            ' ones.
            If cmdSongbookUploadCsv IsNot Nothing Then
                cmdSongbookUploadCsv.Enabled = False
            End If

            ' The dialog is shown modelessly so the form keeps running during the awaits. Using
            ' disposes it even if the upload throws.
            Using ProgressDialog As New frmKaraPlayerProgressDialog()
                ProgressDialog.Show(Me)
                ProgressDialog.UpdateProgress("Adding Songbook", "Preparing upload.", 0, UploadBuildResult.Songs.Count)

                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = "Uploading named songbook using " & AuthorisationDescription & "."
                End If

                ' The upload runs only after confirmation. Any exception from it skips the refresh
                ' and goes to the outer Catch.
                Dim UploadResultText As String = Await UploadNamedSongbookToWebsiteAsync(
                        ApiBaseUrl,
                        ApiKey,
                        VenueCode,
                        VenueID,
                        VenueName,
                        SongbookName.Trim(),
                        UploadBuildResult,
                        ProgressDialog)

                ProgressDialog.UpdateProgress("Adding Songbook", "Upload complete.", UploadBuildResult.Songs.Count, UploadBuildResult.Songs.Count)
                ProgressDialog.Close()

                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text =
                        "Refreshing online songbook list."
                End If

                ' A failed list refresh does not turn a completed upload into an error. It is
                ' logged, and a note is added to the summary instead.
                Dim DidRefreshOnlineSongbooks As Boolean = True

                Try
                    Await LoadOnlineSongbooksForSongbookTabAsync(False)
                Catch RefreshEx As Exception
                    DidRefreshOnlineSongbooks = False

                    KaraPlayerDiagnosticsHelper.LogHandledError(
                        "Named songbook list refresh after successful upload",
                        RefreshEx.ToString()
                    )

                    UploadResultText &=
                        Environment.NewLine &
                        Environment.NewLine &
                        "The songbook was uploaded, but the list could not refresh. " &
                        "Click Refresh to reload it."
                End Try

                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text =
                        If(DidRefreshOnlineSongbooks,
                           "Named songbook uploaded successfully. Online songbook list refreshed.",
                           "Named songbook uploaded successfully. Click Refresh to reload the list.")
                End If

                frmKaraPlayerDialog.ShowInformation(
                    Me,
                    "Upload Songbook From CSV",
                    UploadResultText,
                    "OK"
                )
            End Using

        Catch ex As Exception
            ' Full details go only to the diagnostics log; the user sees a generic message.
            KaraPlayerDiagnosticsHelper.LogHandledError("Named songbook upload", ex.ToString())

            If lblSongbookStatus IsNot Nothing Then
                lblSongbookStatus.Text = "Named songbook upload failed."
            End If

            frmKaraPlayerDialog.ShowError(
                Me,
                "Upload Songbook From CSV Error",
                "KaraPlayer could not upload the edited songbook CSV. Technical details were saved to the diagnostics log.",
                "OK"
            )

        Finally
            If cmdSongbookUploadCsv IsNot Nothing Then
                cmdSongbookUploadCsv.Enabled = True
            End If

            ' Runs on every exit from the Try, whether success, warning, cancel or error, so the
            ' venue display is refreshed each time.
            UpdateSongbookVenueDisplay()
        End Try

    End Sub

    Private Async Sub cboSongbookVenues_SelectedIndexChanged(sender As Object, e As EventArgs)

        ' Changing the selected venue changes which online songbooks can carry the venue star.
        ' Clear the old assignment so the displayed star reflects the newly selected venue.
        CurrentSongbookAssignedSongbookID = 0
        CurrentSongbookAssignedSongbookName = ""
        CurrentSongbookAssignedSongbookCount = 0

        ' The cleared assignment is displayed before the list reload is awaited, so no stale star
        ' stays visible while it loads.
        UpdateSongbookAssignmentDisplay()

        ' This reload is not wrapped in a Try here, unlike the refresh after an upload.
        Await LoadOnlineSongbooksForSongbookTabAsync(False)

    End Sub

End Class

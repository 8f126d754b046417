' Sends a venue's master songbook to the online request website and archives venues, keeping the
' local database in step with the site. When KaraPlayer Online V4 is activated, the upload goes to
' the V4 songbook routine. Otherwise it uses a three-step protocol (start, batches of songs,
' finish) through one HttpClient, with every payload carrying the same venue code and app instance
' GUID. Every post goes through PostMasterSongbookUploadPayloadAsync, which throws on any
' non-success HTTP status, so a failed step stops the rest. Archiving a venue that is active
' online first retires it on the website, and changes the local archive flag only if that
' succeeds.
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text
Imports System.Text.Json
Imports System.Data.Common
Imports System.Threading.Tasks
Imports System.Threading


Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns a summary message for the user rather than a status code. Failures surface as
    ''' exceptions from validation or from the posting helper, so callers must catch them.
    ''' </summary>
    Private Async Function UploadMasterSongbookToWebsiteAsync(ApiBaseUrl As String,
                                                             ApiKey As String,
                                                             VenueCode As String,
                                                             VenueID As Integer,
                                                             VenueName As String,
                                                             UploadBuildResult As DatabaseHelper.MasterSongbookUploadBuildResult,
                                                             ProgressDialog As frmKaraPlayerProgressDialog) As Task(Of String)

        ' When V4 is activated, the venue code, base URL and API key are not used here, and the V4
        ' routine's result is returned as is.
        If CommercialOnlineV4IsActivated() Then
            Return Await UploadCommercialOnlineV4SongbookAsync(
                VenueID,
                VenueName,
                "Master Songbook",
                UploadBuildResult,
                ProgressDialog)
        End If

        ' If(VenueCode, "") turns Nothing into an empty string before Trim, so a missing code
        ' reaches the blank check instead of throwing. For example, " ab12 " becomes "AB12".
        Dim CleanVenueCode As String = If(VenueCode, "").Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(CleanVenueCode) Then
            Throw New InvalidOperationException("The venue code is missing.")
        End If

        Dim UploadUrl As String = BuildMasterSongbookUploadUrl(ApiBaseUrl, ApiKey, CleanVenueCode)
        ' The same GUID goes in the start, batch and finish payloads, so all three steps of one
        ' upload share one identifier.
        Dim UploadSessionGuid As String = DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid()
        ' These totals add up the counts the website reports for each batch. They are shown to the
        ' user, not checked against local counts.
        Dim TotalReceived As Integer = 0
        Dim TotalInserted As Integer = 0
        Dim TotalDuplicates As Integer = 0
        Dim TotalSkipped As Integer = 0

        ' One client serves every post in this upload. The 90-second timeout applies to each
        ' request separately, not to the whole upload.
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromSeconds(90.0)

            If ProgressDialog IsNot Nothing Then
                ProgressDialog.UpdateProgress("Adding Master Songbook",
                                             "Starting upload.",
                                             0,
                                             UploadBuildResult.Songs.Count)
            End If

            ' The start response is discarded. Its only effect is that a non-success status throws
            ' here, before any songs are sent.
            Await PostMasterSongbookUploadPayloadAsync(Client,
                                                      UploadUrl,
                                                      New With {.mode = "start",
                                                                .venue_code = CleanVenueCode,
                                                                .app_instance_guid = UploadSessionGuid})

            Dim QueuedSongs As Integer = UploadBuildResult.Songs.Count
            Dim SentSongs As Integer = 0
            ' Songs go up in slices of 2500. Math.Min clips the last slice, so 6000 songs give
            ' 0–2499, 2500–4999 and 5000–5999.
            For BatchStart As Integer = 0 To QueuedSongs - 1 Step 2500

                Dim Songs As New List(Of Object)()
                For SongIndex As Integer = BatchStart To Math.Min(BatchStart + 2500, QueuedSongs) - 1
                    Dim Song = UploadBuildResult.Songs(SongIndex)
                    ' Nothing entries are left out without being counted. A slice can then hold
                    ' fewer than 2500 songs, and SentSongs can finish below QueuedSongs.
                    If Song Is Nothing Then Continue For
                    Songs.Add(New With {
                        .artist = Song.Artist,
                        .title = Song.Title
                    })
                Next

                ' Only artist and title are sent for each song. The anonymous type's lowercase
                ' property names become the JSON keys.
                Dim BatchResult As MasterSongbookUploadApiResult = Await PostMasterSongbookUploadPayloadAsync(Client,
                                                                                                          UploadUrl,
                                                                                                          New With {.mode = "batch",
                                                                                                                    .venue_code = CleanVenueCode,
                                                                                                                    .app_instance_guid = UploadSessionGuid,
                                                                                                                    .songs = Songs})
                ' SentSongs counts only the songs actually sent. With 6000 queued and no Nothing
                ' entries, the progress runs 2500, 5000, 6000.
                SentSongs += Songs.Count
                TotalReceived += BatchResult.ReceivedCount
                TotalInserted += BatchResult.InsertedCount
                TotalDuplicates += BatchResult.DuplicateCount
                TotalSkipped += BatchResult.SkippedCount

                Dim ProgressText As String = "Uploading " & SentSongs.ToString() & " of " & QueuedSongs.ToString() & " songs."
                ' The status label is updated as well as the optional dialog, so progress shows
                ' even when no dialog is passed.
                If Me.lblSongbookStatus IsNot Nothing Then
                    Me.lblSongbookStatus.Text = "Adding Master Songbook. " & SentSongs.ToString() & " of " & QueuedSongs.ToString() & " songs sent."
                End If

                If ProgressDialog IsNot Nothing Then
                    ProgressDialog.UpdateProgress("Adding Master Songbook",
                                                 ProgressText,
                                                 SentSongs,
                                                 QueuedSongs)
                End If

                ' Yielding between batches lets the UI thread paint the label and dialog updates
                ' before the next request starts.
                Await Task.Yield()
            Next

            ' The dialog is set to full before finish is posted, whatever SentSongs reached,
            ' because every slice has been processed by now.
            If ProgressDialog IsNot Nothing Then
                ProgressDialog.UpdateProgress("Adding Master Songbook",
                                             "Finishing upload.",
                                             QueuedSongs,
                                             QueuedSongs)
            End If

            ' If there are no songs, the loop never runs, but start and finish are still posted.
            Dim FinishResult As MasterSongbookUploadApiResult = Await PostMasterSongbookUploadPayloadAsync(Client,
                                                                                                          UploadUrl,
                                                                                                          New With {.mode = "finish",
                                                                                                                    .venue_code = CleanVenueCode,
                                                                                                                    .app_instance_guid = UploadSessionGuid})

            ' The live website can complete the serverside replace transaction during
            ' the final finish action rather than when the final batch is processed.
            ' Keep the user-facing result aligned with the actual insert count returned
            ' by the API so the local KaraPlayer feedback matches the website.
            If FinishResult.TotalInsertedCount > 0 Then
                ' For example, if the batches reported 5800 inserted and finish reports 5900, the
                ' message shows 5900. If finish reports 0, the 5800 batch total stays.
                TotalInserted = FinishResult.TotalInsertedCount
            End If

            ' The Master Songbook upload contains duplicate-removed and artist/title-cleaned
            ' rows. Keep the user-facing upload feedback aligned with the database upload,
            ' not with the full raw source state.
            Dim CredentialSource As String = If(DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(VenueID), "Private venue API key", "Temporary legacy API key")

            ' Local counts come from the build result, while website counts come from the API
            ' responses. The two groups can differ, for example when the site skips rows the local
            ' cleaning kept.
            Return "Master Songbook uploaded successfully." & Environment.NewLine & Environment.NewLine &
                   "Authorisation used: " & CredentialSource & Environment.NewLine & Environment.NewLine &
                   "Venue code: " & CleanVenueCode & Environment.NewLine & Environment.NewLine &
                   "Local source rows: " & UploadBuildResult.SourceCount.ToString() & Environment.NewLine &
                   "Local songs sent: " & UploadBuildResult.Songs.Count.ToString() & Environment.NewLine &
                   "Local duplicates removed: " & UploadBuildResult.DuplicateCount.ToString() & Environment.NewLine &
                   "Local rows skipped: " & UploadBuildResult.SkippedCount.ToString() & Environment.NewLine & Environment.NewLine &
                   "Website rows received: " & TotalReceived.ToString() & Environment.NewLine &
                   "Website songs inserted: " & TotalInserted.ToString() & Environment.NewLine &
                   "Website duplicates skipped: " & TotalDuplicates.ToString() & Environment.NewLine &
                   "Website incomplete rows skipped: " & TotalSkipped.ToString()

        End Using
    End Function

    ''' <summary>
    ''' Serializes the payload with System.Text.Json and posts it as UTF-8 JSON. On success it
    ''' returns the parsed API result.
    ''' </summary>
    Private Async Function PostMasterSongbookUploadPayloadAsync(Client As HttpClient,
                                                               UploadUrl As String,
                                                               UploadPayload As Object) As Task(Of MasterSongbookUploadApiResult)

        Dim JsonPayload As String = JsonSerializer.Serialize(UploadPayload)
        Using Content As New StringContent(JsonPayload,
                                          Encoding.UTF8,
                                          "application/json")

            Using Response As HttpResponseMessage = Await Client.PostAsync(UploadUrl, Content)
                ' The body is read before the status check so that an error message can include
                ' the server's own response text.
                Dim ResponseText As String = Await Response.Content.ReadAsStringAsync()
                If Not Response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("The songbook upload API returned HTTP " & CType(Response.StatusCode, Integer).ToString() & "." & Environment.NewLine & Environment.NewLine & ResponseText)
                End If

                Return ReadMasterSongbookUploadApiResponse(ResponseText)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Archives the selected venue. If it is active online, the online venue is retired first, and
    ''' a failure there leaves the local venue unchanged.
    ''' </summary>
    Private Async Sub cmdVenueManagementArchive_Click(sender As Object, e As EventArgs)

        Dim SelectedVenue As DatabaseHelper.VenueManagementSummary = GetSelectedVenueManagementVenue()

        If SelectedVenue Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me,
                                 "Archive Venue",
                                 "Select a venue first.",
                                 "OK")
            Exit Sub
        End If

        ' A venue that is already inactive is ignored without any message.
        If Not SelectedVenue.IsActive Then
            Exit Sub
        End If

        ' The venue used by the current show cannot be archived, so the active show never points
        ' at a hidden venue.
        If CurrentVenueID = SelectedVenue.VenueID Then
            frmKaraPlayerDialog.ShowWarning(Me,
                                 "Archive Venue",
                                 "You cannot archive the venue currently being used by the active show.",
                                 "OK")
            Exit Sub
        End If

        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(SelectedVenue.VenueID).Trim().ToUpperInvariant()
        Dim VenueServerID As Integer = DatabaseHelper.GetVenueOnlineRequestServerID(SelectedVenue.VenueID)
        ' This flag decides everything that follows: the credential checks, the confirmation
        ' wording, the retire call and the error text.
        Dim OnlineRequestsActive As Boolean = VenueOnlineRequestsAreActive(SelectedVenue.VenueID)

        Dim OnlineBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        Dim ApiKey As String = ""
        Dim ApiKeyMissingMessage As String = ""
        Dim RetireAuthenticationSource As String = "not needed"

        ' Credentials are looked up only for venues that are active online. A purely local archive
        ' needs no URL, key or venue code.
        If OnlineRequestsActive Then

            ApiKey = GetVenuePrivateApiKeyOrLegacyFallback(SelectedVenue.VenueID)
            ApiKeyMissingMessage = GetOnlineApiKeyMissingMessage(SelectedVenue.VenueID)

            ' Any one of these conditions stops the archive before the confirmation is shown. A
            ' non-empty missing-key message blocks even when a fallback key was found.
            If String.IsNullOrWhiteSpace(OnlineBaseUrl) OrElse
               String.IsNullOrWhiteSpace(ApiKey) OrElse
               Not String.IsNullOrWhiteSpace(ApiKeyMissingMessage) OrElse
               String.IsNullOrWhiteSpace(VenueCode) Then

                frmKaraPlayerDialog.ShowWarning(Me,
                                     "Archive Venue",
                                     "This venue is active online, so KaraPlayer must retire the online venue before it can be archived locally." & Environment.NewLine & Environment.NewLine &
                                     "Venue: " & SelectedVenue.VenueName & Environment.NewLine &
                                     "Venue code: " & VenueCode & Environment.NewLine & Environment.NewLine &
                                     "The online request API base URL, venue code, or venue API key is missing." & Environment.NewLine & Environment.NewLine &
                                     If(String.IsNullOrWhiteSpace(ApiKeyMissingMessage), "", ApiKeyMissingMessage),
                                     "OK")
                Exit Sub
            End If

            ' This label only describes which credential was used for the retire call. It does not
            ' change the request.
            RetireAuthenticationSource = If(DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(SelectedVenue.VenueID),
                                              "private venue API key",
                                              "temporary legacy API key")

        End If

        Dim ArchiveMessage As String = "This will hide the venue from normal venue lists." & Environment.NewLine & Environment.NewLine &
                                       "Venue: " & SelectedVenue.VenueName & Environment.NewLine &
                                       "Venue code: " & If(String.IsNullOrWhiteSpace(VenueCode), "(none)", VenueCode) & Environment.NewLine & Environment.NewLine &
                                       "Shows, singers, history, online requests, QR codes and songbook records will be kept."

        If OnlineRequestsActive Then
            ArchiveMessage = ArchiveMessage & Environment.NewLine & Environment.NewLine &
                             "This venue is currently active online." & Environment.NewLine &
                             "KaraPlayer will retire the online public venue code first using " & RetireAuthenticationSource & "." & Environment.NewLine & Environment.NewLine &
                             "If online retirement fails, the venue will NOT be archived locally."
        Else
            ArchiveMessage = ArchiveMessage & Environment.NewLine & Environment.NewLine &
                             "This venue is not currently active online, so only the local archive flag will be changed."
        End If

        ' Nothing is changed until the user confirms. Cancel or close exits with no side effects.
        If Not frmKaraPlayerDialog.ShowConfirmation(Me,
                                         "Archive Venue",
                                         ArchiveMessage,
                                         "Archive",
                                         "Cancel",
                                         KaraPlayerDialogIcon.Warning) Then
            Exit Sub
        End If

        Try
            ' The button is disabled during the await so a second click cannot start a parallel
            ' archive.
            If cmdVenueManagementArchive IsNot Nothing Then
                cmdVenueManagementArchive.Enabled = False
            End If

            If OnlineRequestsActive Then
                ' If the retire call throws, control jumps to Catch, so neither the status save
                ' nor SetVenueArchived runs.
                Await RetireVenueOnlineAsync(OnlineBaseUrl,
                                             ApiKey,
                                             VenueServerID,
                                             VenueCode,
                                             SelectedVenue.VenueName)

                ' Archive only after the website has accepted the public venue retirement.
                DatabaseHelper.SaveVenueOnlineRequestStatus(SelectedVenue.VenueID,
                                                         "Retired online")
            End If

            ' For offline venues this is the only change made. For online venues it runs only
            ' after the retire call and the status save have completed.
            DatabaseHelper.SetVenueArchived(SelectedVenue.VenueID, True)

            ' Show Archived is switched on so that the newly archived venue stays visible in the
            ' refreshed management list.
            If chkVenueManagementShowArchived IsNot Nothing Then
                chkVenueManagementShowArchived.Checked = True
            End If

            ' The songbook venue drop-down, the management tab and the songbook display are all
            ' refreshed, so no view keeps showing the venue as active.
            LoadSongbookVenueDropDown()
            RefreshVenueManagementTab(0)
            UpdateSongbookVenueDisplay()

            If OnlineRequestsActive Then
                frmKaraPlayerDialog.ShowInformation(Me,
                                     "Archive Venue",
                                     "The online venue was retired and the local venue was archived." & Environment.NewLine & Environment.NewLine &
                                     "Authorisation used: " & RetireAuthenticationSource & Environment.NewLine & Environment.NewLine &
                                     "Venue: " & SelectedVenue.VenueName & Environment.NewLine &
                                     "Venue code: " & VenueCode,
                                     "OK")
            Else
                frmKaraPlayerDialog.ShowInformation(Me,
                                     "Archive Venue",
                                     "The local venue was archived." & Environment.NewLine & Environment.NewLine &
                                     "Venue: " & SelectedVenue.VenueName,
                                     "OK")
            End If

        Catch ex As Exception
            ' The error text depends on OnlineRequestsActive. For online venues it stresses that
            ' the local archive was held back.
            frmKaraPlayerDialog.ShowError(Me,
                               "Archive Venue Error",
                               "KaraPlayer could not archive the venue." & Environment.NewLine & Environment.NewLine &
                               If(OnlineRequestsActive,
                                  "Because this venue is active online, KaraPlayer has not archived it locally. This prevents the local database and the website from getting out of sync.",
                                  "No local archive change was completed.") & Environment.NewLine & Environment.NewLine &
                               "Technical detail:" & Environment.NewLine &
                               ex.Message,
                               "OK")
        Finally
            ' The button is re-enabled on both paths.
            If cmdVenueManagementArchive IsNot Nothing Then
                cmdVenueManagementArchive.Enabled = True
            End If

            ' This runs after the button is re-enabled, so whatever state this method sets is the
            ' one that remains.
            UpdateVenueManagementButtonStates()
        End Try

    End Sub

    ''' <summary>
    ''' Checks that this installation still has KaraPlayer Online access. It returns normally on
    ''' success and throws otherwise.
    ''' </summary>
    Private Async Function EnsureCommercialOnlineV4InstallationAccessAsync(Optional cancellationToken As CancellationToken = Nothing) As Task
        Dim Coordinator = GetCommercialOnlineV4Coordinator()
        ' The local activation check comes first, so an unactivated computer fails without
        ' contacting the server.
        If Not Coordinator.IsLocallyActivated Then Throw New InvalidOperationException("This computer has not been activated for KaraPlayer Online.")
        Dim Result = Await Coordinator.CheckStatusAsync(cancellationToken)
        ' Using disposes the status result once it has been read.
        Using Result
            ' The stored entitlement state is updated from the response before any success check,
            ' so a failed check still records what the server returned.
            UpdateCommercialOnlineV4EntitlementStateFromResponse(Result)
            ' A 5xx status or 408 timeout shows the server-unavailable warning. Because those
            ' statuses are not success codes, the next line then throws as well.
            If CInt(Result.StatusCode) >= 500 OrElse Result.StatusCode = System.Net.HttpStatusCode.RequestTimeout Then WarnOnlineServerUnavailable()
            ' The server's message is used when the response has one. Otherwise the fixed fallback
            ' text is thrown.
            If Not Result.IsSuccessStatusCode Then Throw New InvalidOperationException(Result.GetMessage("KaraPlayer Online access could not be confirmed."))
        End Using
    End Function

End Class

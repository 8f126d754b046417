' Connects the presenter form to the venue's online songbook service and also runs a local factory
' reset. Each online call first gets a venue token from
' EnsureCommercialOnlineV4VenueContextForVenueAsync, then asks the coordinator from
' GetCommercialOnlineV4Coordinator for a response, checks its status inside a Using block, and
' turns a failed status into an InvalidOperationException carrying the server's message or a
' fallback. Listing songbooks also stores the venue's assigned songbook in form fields. Uploading
' runs start, batched send and finish calls tied together by one upload ID and token. Factory
' reset goes through backup, online retirement and moving the database aside, in that order,
' before exiting.
Option Explicit On
Imports NAudio.Wave
Imports System.Threading
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports DrawingIcon = System.Drawing.Icon
Imports SystemIcons = System.Drawing.SystemIcons
Imports DrawingColor = System.Drawing.Color
Imports DrawingBitmap = System.Drawing.Bitmap
Imports System.Security.Cryptography
Imports QRCoder

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Shows KaraPlayer Online progress text in lblSongbookStatus, from any thread.
    ''' </summary>
    Private Sub SetStatusText(StatusText As String)
        ' SafeInvoke is used to reach the label so that callers off the UI thread can pass this
        ' method as a status callback; when the label is Nothing, the call does nothing instead of
        ' throwing.
        KaraPlayerUiHost.SafeInvoke(Me, Sub() If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = StatusText)
    End Sub

    ''' <summary>
    ''' Returns the songbooks parsed from data.songbooks and also refreshes the
    ''' CurrentSongbookAssigned fields from data.assigned_songbook. A payload of an unexpected shape
    ''' gives an empty list rather than an error.
    ''' </summary>
    Private Async Function FetchCommercialOnlineV4SongbooksAsync(ByVal venueID As Integer, ByVal venueName As String) As Task(Of List(Of OnlineSongbookSummary))
        ' Fails before any network work when no venue is selected; an ID of zero or below, or a
        ' blank name, counts as no selection.
        If venueID <= 0 OrElse String.IsNullOrWhiteSpace(venueName) Then
            Throw New InvalidOperationException("Select a venue before loading its online songbooks.")
        End If

        ' The status callback is wired up only when the label exists, so progress text from
        ' setting up the venue context reaches lblSongbookStatus; nothing here can cancel the
        ' call.
        Dim venueToken As String = Await Me.EnsureCommercialOnlineV4VenueContextForVenueAsync(venueID, venueName, If(Me.lblSongbookStatus Is Nothing, Nothing, Sub(statusText) Me.SetStatusText(statusText)), CancellationToken.None)
        Dim response As CommercialOnlineV4Response = Await Me.GetCommercialOnlineV4Coordinator().ListSongbooksAsync(venueToken, CancellationToken.None)

        ' Using disposes the response on every exit path, including the throw just below.
        Using response
            If Not response.IsSuccessStatusCode Then
                Throw New InvalidOperationException(response.GetMessage("KaraPlayer Online could not load the songbooks."))
            End If

            Dim songbooks As New List(Of OnlineSongbookSummary)

            Dim data As JsonElement
            Dim songbooksElement As JsonElement
            ' When data is absent or not an object, neither the list nor the assigned-songbook
            ' fields are touched, so those fields keep the values from an earlier call.
            If response.Document.RootElement.TryGetProperty("data", data) AndAlso data.ValueKind = JsonValueKind.Object Then
                If data.TryGetProperty("songbooks", songbooksElement) AndAlso songbooksElement.ValueKind = JsonValueKind.Array Then
                    For Each item As JsonElement In songbooksElement.EnumerateArray()
                        Dim itemSongbookID As Integer = Me.GetJsonInteger(item, "songbook_id")
                        ' Entries whose songbook_id is 0 or below are dropped, so they never
                        ' appear in the returned list.
                        If itemSongbookID > 0 Then
                            ' IsMaster is true only when is_master equals 1; any other number,
                            ' such as 2, reads as not master.
                            songbooks.Add(New OnlineSongbookSummary() With {
                                .SongbookID = itemSongbookID,
                                .SongbookName = Me.GetJsonString(item, "songbook_name"),
                                .SongCount = Me.GetJsonInteger(item, "song_count"),
                                .IsMaster = Me.GetJsonInteger(item, "is_master") = 1
                            })
                        End If
                    Next
                End If

                Dim assignedSongbookElement As JsonElement
                ' An absent or non-object assigned_songbook clears all three fields, so the form
                ' shows no assignment rather than a stale one.
                If data.TryGetProperty("assigned_songbook", assignedSongbookElement) AndAlso assignedSongbookElement.ValueKind = JsonValueKind.Object Then
                    Me.CurrentSongbookAssignedSongbookID = Me.GetJsonInteger(assignedSongbookElement, "songbook_id")
                    Me.CurrentSongbookAssignedSongbookName = Me.GetJsonString(assignedSongbookElement, "songbook_name")
                    Me.CurrentSongbookAssignedSongbookCount = Me.GetJsonInteger(assignedSongbookElement, "song_count")
                Else
                    Me.CurrentSongbookAssignedSongbookID = 0
                    Me.CurrentSongbookAssignedSongbookName = String.Empty
                    Me.CurrentSongbookAssignedSongbookCount = 0
                End If
            End If

            Return songbooks
        End Using
    End Function

    ''' <summary>
    ''' Does not touch the CurrentSongbookAssigned fields; those change only the next time
    ''' FetchCommercialOnlineV4SongbooksAsync reads the list.
    ''' </summary>
    Private Async Function AssignCommercialOnlineV4SongbookAsync(ByVal venueID As Integer, ByVal venueName As String, ByVal songbookID As Integer) As Task
        Dim venueToken As String = Await Me.EnsureCommercialOnlineV4VenueContextForVenueAsync(venueID, venueName, If(Me.lblSongbookStatus Is Nothing, Nothing, Sub(statusText) Me.SetStatusText(statusText)), CancellationToken.None)
        Dim response As CommercialOnlineV4Response = Await Me.GetCommercialOnlineV4Coordinator().AssignSongbookAsync(venueToken, songbookID, CancellationToken.None)

        Using response
            If Not response.IsSuccessStatusCode Then
                Throw New InvalidOperationException(response.GetMessage("KaraPlayer Online could not assign the songbook."))
            End If
        End Using
    End Function

    ''' <summary>
    ''' Sends the song list in three phases: start returns an upload_id and upload_token, batches of
    ''' up to 1000 songs are posted with that pair, and finish closes the upload. Progress goes to
    ''' the optional dialog and the status label, and the return value is a summary text for the
    ''' user.
    ''' </summary>
    Private Async Function UploadCommercialOnlineV4SongbookAsync(ByVal venueID As Integer, ByVal venueName As String, ByVal songbookName As String, ByVal uploadBuildResult As DatabaseHelper.MasterSongbookUploadBuildResult, ByVal progressDialog As frmKaraPlayerProgressDialog) As Task(Of String)
        If uploadBuildResult Is Nothing OrElse uploadBuildResult.Songs Is Nothing Then
            Throw New ArgumentNullException(NameOf(uploadBuildResult))
        End If

        Dim venueToken As String = Await Me.EnsureCommercialOnlineV4VenueContextForVenueAsync(venueID, venueName, If(Me.lblSongbookStatus Is Nothing, Nothing, Sub(statusText) Me.SetStatusText(statusText)), CancellationToken.None)
        Dim coordinator As CommercialOnlineV4ServiceCoordinator = Me.GetCommercialOnlineV4Coordinator()
        ' The three count variables add up across batches, and the final insert total may be
        ' replaced by the server's figure after finish.
        Dim uploadID As Integer = 0
        Dim uploadToken As String = String.Empty
        Dim totalSongs As Integer = 0
        Dim insertedCount As Integer = 0
        Dim duplicateCount As Integer = 0
        Dim skippedCount As Integer = 0

        Using startResponse As CommercialOnlineV4Response = Await coordinator.StartSongbookUploadAsync(venueToken, songbookName, CancellationToken.None)
            If Not startResponse.IsSuccessStatusCode Then
                Throw New InvalidOperationException(startResponse.GetMessage("KaraPlayer Online could not start the songbook upload."))
            End If

            uploadID = CommercialOnlineV4Runtime.ReadInteger(startResponse, "upload_id", 0)
            uploadToken = CommercialOnlineV4Runtime.ReadString(startResponse, "upload_token")
        End Using

        ' A non-positive ID or a blank token stops the upload before any song is sent, because
        ' every batch call and the finish call need both.
        If uploadID <= 0 OrElse String.IsNullOrWhiteSpace(uploadToken) Then
            Throw New CryptographicException("KaraPlayer Online returned an invalid songbook upload identity.")
        End If

        totalSongs = uploadBuildResult.Songs.Count
        Dim i As Integer = 0
        Do While i < totalSongs
            Dim batchSongs As New List(Of IDictionary(Of String, Object))()
            ' uploadedCount is the exclusive end of this batch. With 2500 songs, the batches cover
            ' indexes 0–999, 1000–1999 and 2000–2499, so uploadedCount is 1000, then 2000, then
            ' 2500.
            Dim uploadedCount As Integer = Math.Min(i + 1000, totalSongs)

            For j As Integer = i To uploadedCount - 1
                Dim song As DatabaseHelper.MasterSongbookUploadSong = uploadBuildResult.Songs(j)
                ' Null entries are left out of the batch but still count toward the progress
                ' figures and the "Local songs sent" line.
                If song IsNot Nothing Then
                    batchSongs.Add(New Dictionary(Of String, Object) From {
                    {"artist", song.Artist},
                    {"title", song.Title}
                })
                End If
            Next

            ' A rejected batch ends the whole upload with an exception; the finish call is then
            ' never made, and batches already sent are not undone here.
            Using batchResponse As CommercialOnlineV4Response = Await coordinator.UploadSongbookBatchAsync(venueToken, uploadID, uploadToken, batchSongs, CancellationToken.None)
                If Not batchResponse.IsSuccessStatusCode Then
                    Throw New InvalidOperationException(batchResponse.GetMessage("KaraPlayer Online rejected a songbook batch."))
                End If

                ' A count missing from a batch response adds 0.
                insertedCount += CommercialOnlineV4Runtime.ReadInteger(batchResponse, "inserted_count", 0)
                duplicateCount += CommercialOnlineV4Runtime.ReadInteger(batchResponse, "duplicate_count", 0)
                skippedCount += CommercialOnlineV4Runtime.ReadInteger(batchResponse, "skipped_count", 0)
            End Using

            Dim displayedSongs As Integer = Math.Min(uploadedCount, totalSongs)
            If progressDialog IsNot Nothing Then
                progressDialog.UpdateProgress("Adding Songbook", $"Uploading {displayedSongs.ToString()} of {totalSongs.ToString()} songs.", displayedSongs, totalSongs)
            End If
            If Me.lblSongbookStatus IsNot Nothing Then
                Me.lblSongbookStatus.Text = $"Adding songbook. {displayedSongs.ToString()} of {totalSongs.ToString()} songs sent securely."
            End If

            ' Yielding lets the UI message loop handle pending messages, such as repainting the
            ' progress, before the next batch is built.
            Await Task.Yield()
            i += 1000
        Loop

        Using finishResponse As CommercialOnlineV4Response = Await coordinator.FinishSongbookUploadAsync(venueToken, uploadID, uploadToken, CancellationToken.None)
            If Not finishResponse.IsSuccessStatusCode Then
                Throw New InvalidOperationException(finishResponse.GetMessage("KaraPlayer Online could not finish the songbook upload."))
            End If

            ' When the server reports total_inserted_count, it replaces the sum of per-batch
            ' inserts. The -1 default marks the value as absent, so a real 0 is still accepted.
            ' Duplicate and skipped counts stay as summed from the batches.
            Dim totalInserted As Integer = CommercialOnlineV4Runtime.ReadInteger(finishResponse, "total_inserted_count", -1)
            If totalInserted >= 0 Then
                insertedCount = totalInserted
            End If
        End Using

        Return songbookName &
               " uploaded securely to KaraPlayer Online." & Environment.NewLine & Environment.NewLine &
               "Local songs sent: " & uploadBuildResult.Songs.Count.ToString() & Environment.NewLine &
               "Website songs inserted: " & insertedCount.ToString() & Environment.NewLine &
               "Website duplicates skipped: " & duplicateCount.ToString() & Environment.NewLine &
               "Website incomplete rows skipped: " & skippedCount.ToString()
    End Function

    ''' <summary>
    ''' Refuses to run during playback, asks for confirmation, then makes a safety backup, retires
    ''' the online venues and moves the database aside. A failed backup cancels before any online or
    ''' local change. An exception from the retirement step leaves the database in place, because
    ''' the move comes after it.
    ''' </summary>
    Private Async Sub cmdFactoryResetKaraPlayer_Click(sender As Object, e As EventArgs)
        ' Reset is refused while karaoke playback or fill music is active.
        If Me.IsKaraokePlaybackActive() OrElse Me.IsFillMusicPlaying() Then
            frmKaraPlayerDialog.ShowWarning(Me, "Factory Reset Not Available", "Stop karaoke playback and fill music before using Factory Reset.", "OK")
            Return
        End If

        If Not Me.ShowFactoryResetKaraPlayerConfirmation() Then
            Return
        End If

        Try
            ' The buttons stay disabled for the whole run and are turned back on in Finally,
            ' including after the early return when the backup fails.
            Me.SetBackupRestoreResetButtonsEnabled(False)

            If Me.lblKaraPlayerBackupStatus IsNot Nothing Then
                Me.lblKaraPlayerBackupStatus.Text = "Creating safety backup before factory reset."
                ' Refresh repaints the label immediately, because the backup and the database move
                ' that follow are called synchronously on the UI thread.
                Me.lblKaraPlayerBackupStatus.Refresh()
            End If

            Dim backupFilePath As String = DatabaseHelper.BuildDefaultBackupFilePath()
            Dim backupResult As DatabaseHelper.KaraPlayerBackupResult = DatabaseHelper.CreateKaraPlayerBackup(backupFilePath)

            ' No online or local change has happened yet at this point, so returning leaves
            ' everything as it was apart from any partial backup file.
            If Not backupResult.Success Then
                frmKaraPlayerDialog.ShowError(Me, "Factory Reset Cancelled", "KaraPlayer could not create a safety backup, so Factory Reset has been cancelled." & Environment.NewLine & Environment.NewLine & backupResult.Message, "OK")
                If Me.lblKaraPlayerBackupStatus IsNot Nothing Then
                    Me.lblKaraPlayerBackupStatus.Text = "Factory reset cancelled. Safety backup failed."
                End If
                Return
            End If

            If Me.lblKaraPlayerBackupStatus IsNot Nothing Then
                Me.lblKaraPlayerBackupStatus.Text = "Retiring online venue records before local reset."
                Me.lblKaraPlayerBackupStatus.Refresh()
            End If

            Await Me.RetireOnlineVenuesForFactoryResetAsync()

            If Me.lblKaraPlayerBackupStatus IsNot Nothing Then
                Me.lblKaraPlayerBackupStatus.Text = "Moving local KaraPlayer database aside."
                Me.lblKaraPlayerBackupStatus.Refresh()
            End If

            Dim movedDatabasePath As String = DatabaseHelper.MoveDatabaseAsideForFactoryReset()

            If Me.lblKaraPlayerBackupStatus IsNot Nothing Then
                Me.lblKaraPlayerBackupStatus.Text = "Factory reset complete. KaraPlayer will now close."
                Me.lblKaraPlayerBackupStatus.Refresh()
            End If

            Dim message As String
            message = "KaraPlayer has been returned to a Day 0 first-run state." & Environment.NewLine & Environment.NewLine & "A safety backup was created here:" & Environment.NewLine & backupResult.BackupFilePath
            ' When the returned path is blank, the message leaves out the paragraph about the
            ' moved database.
            If Not String.IsNullOrWhiteSpace(movedDatabasePath) Then
                message = message & Environment.NewLine & Environment.NewLine & "The old local database was also moved here:" & Environment.NewLine & movedDatabasePath
            End If
            message = message & Environment.NewLine & Environment.NewLine & "Your karaoke files, music files, backup files and server files were not touched." & Environment.NewLine & Environment.NewLine & "KaraPlayer will now close. Reopen it to start from a blank database."

            frmKaraPlayerDialog.ShowInformation(Me, "Factory Reset Complete", message, "OK")

            ' The flag is raised before Application.Exit so that close-time code checking it can
            ' let the application close without its show prompt.
            Me.AllowApplicationCloseWithoutShowPrompt = True
            Application.Exit()
        Catch ex As Exception
            If Me.lblKaraPlayerBackupStatus IsNot Nothing Then
                Me.lblKaraPlayerBackupStatus.Text = "Factory reset failed."
            End If

            frmKaraPlayerDialog.ShowError(Me, "Factory Reset Error", "KaraPlayer could not complete Factory Reset." & Environment.NewLine & Environment.NewLine & "The local database has not been reset unless the final database move step completed." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            Me.SetBackupRestoreResetButtonsEnabled(True)
        End Try
    End Sub

End Class

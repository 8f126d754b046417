' Covers two jobs: retiring online venue records during a Factory Reset, and handling the Fill
' Music option checkboxes and the Fill Music folder scan. The retire step picks only venues
' flagged for online retirement that hold a private API key, and retires them one at a time
' against the configured online request API. Each checkbox handler stores its choice as "1" or "0"
' through SaveSettingValueAsync without waiting, refreshes the dependent Fill Music UI state, and
' awaits the save last. The scan finds audio files in the background, syncs them into the database
' in the background, and reports both phases in a modal-style progress dialog.
' FillMusicFolderScanInProgress guards the scan against being started twice.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Forms
Imports KaraPlayer.DatabaseHelper
Imports KaraPlayer.frmMain
Imports Microsoft.Data.Sqlite
Imports NAudio.Dmo.Effect
Imports NAudio.MediaFoundation
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports QRCoder
Imports SoundTouch
Imports SoundTouch.Net.NAudioSupport
Imports WMPLib


Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Any exception from the URL check or from a single retire call leaves this method, so a
    ''' caller that awaits it sees the failure directly.
    ''' </summary>
    Private Async Function RetireOnlineVenuesForFactoryResetAsync() As Task
        Dim candidates = GetFactoryResetOnlineVenueCandidates().Where(
            Function(Item) Item.ShouldRetireOnline AndAlso Item.HasPrivateApiKey).ToList()

        ' With nothing to retire, this returns before the API URL is read, so a missing URL does
        ' not block a reset that has no online work.
        If candidates.Count = 0 Then
            If lblKaraPlayerBackupStatus IsNot Nothing Then
                lblKaraPlayerBackupStatus.Text = "No private-key online venue records need retiring."
                lblKaraPlayerBackupStatus.Refresh()
            End If

            Return
        End If

        ' Trim turns a whitespace-only setting into an empty string, which the next check rejects
        ' with an exception rather than sending requests to a blank address.
        Dim onlineBaseUrl As String = GetOnlineRequestsApiBaseUrl().Trim()

        If String.IsNullOrWhiteSpace(onlineBaseUrl) Then
            Throw New InvalidOperationException("Factory Reset cannot retire online venue records because the online request API URL is missing.")
        End If

        ' Venues are retired one after another. The label shows "Main Hall / MH1" when a name
        ' exists, or just "MH1" when the name is blank, and Refresh paints it straight away.
        For Each candidate In candidates
            If lblKaraPlayerBackupStatus IsNot Nothing Then
                lblKaraPlayerBackupStatus.Text = "Retiring online venue: " & If(
                    String.IsNullOrWhiteSpace(candidate.VenueName),
                    candidate.VenueCode,
                    $"{candidate.VenueName} / {candidate.VenueCode}")

                lblKaraPlayerBackupStatus.Refresh()
            End If

            ' Each call is awaited before the next starts, so an exception here stops the loop and
            ' leaves any later venues in the list unretired.
            Await RetireVenueOnlineAsync(
                onlineBaseUrl,
                candidate.PrivateApiKey,
                candidate.VenueID,
                candidate.VenueCode,
                candidate.VenueName)
        Next
    End Function
    ''' <summary>
    ''' The save is started first but awaited only at the end, so the UI updates below run while it
    ''' is in flight. Awaiting inside the Async Sub still lets a save exception surface.
    ''' </summary>
    Private Async Sub chkPauseInterruptedFillMusic_CheckedChanged(sender As Object, e As EventArgs)
        Dim pauseInterruptedFillMusicValue As String = If(chkPauseInterruptedFillMusic.Checked, "1", "0")


        ' Save the user preference for pausing interrupted Fill Music.
        Dim saveTask = SaveSettingValueAsync(PauseInterruptedFillMusicSettingName, pauseInterruptedFillMusicValue)

        ' Turning the option off drops any pending resume of interrupted Fill Music and puts its
        ' track back in the live queue, so nothing is left waiting to resume.
        If Not chkPauseInterruptedFillMusic.Checked Then
            AbandonInterruptedFillMusicResumeAndReturnTrackToLiveQueue()
        End If

        UpdateFillMusicFolderState()
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()

        Await saveTask
    End Sub

    Private Async Sub chkFillMusicAutoStart_CheckedChanged(sender As Object, e As EventArgs)
        If Not chkFillMusicAutoStart.Checked Then
            ' A prepared handover is cancelled before the setting is saved, so switching Auto
            ' Start off cannot fire a fill that was already queued.
            CancelPreparedFillHandover(True)
        End If

        Dim fillMusicAutoStartValue As String = If(chkFillMusicAutoStart.Checked, "1", "0")
        Dim saveTask = SaveSettingValueAsync(FillMusicAutoStartSettingName, fillMusicAutoStartValue)

        If chkFillMusicAutoStart.Checked Then
            ' Only arm Auto Fill immediately when a Karaoke Playback Session is
            ' active and a Fill Music track has already been prepared.
            If IsKaraokePlaybackActive() AndAlso HasPreparedFillMusicTrack() Then
                ' If the box is checked but playback is inactive or no track is prepared, the
                ' armed flag is left unchanged here.
                FillMusicAutoStartArmed = True
            End If
        Else
            FillMusicAutoStartArmed = False
        End If

        ' Dependency state is updated before the folder, button and status updates, in the same
        ' order the Intro Fill handler uses.
        UpdateFillMusicOptionDependencyState()
        UpdateFillMusicFolderState()
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()

        Await saveTask
    End Sub

    ''' <summary>
    ''' Unlike the checkbox handlers, this handler awaits the whole scan. Errors are shown by the
    ''' scan itself rather than thrown back here.
    ''' </summary>
    Private Async Sub cmdFillMusicScanFolderSongs_Click(sender As Object, e As EventArgs)
        Await ScanConfiguredFillMusicFolderAsync()
    End Sub

    Private Async Function ScanConfiguredFillMusicFolderAsync() As Task
        ' A second click while a scan is running returns silently.
        If FillMusicFolderScanInProgress Then Return

        Dim fillMusicFolderPath As String = GetConfiguredFillMusicFolder()

        ' For an invalid or missing folder, the warning is shown before the in-progress flag is
        ' set, so no cleanup is needed.
        If String.IsNullOrWhiteSpace(fillMusicFolderPath) OrElse Not Directory.Exists(fillMusicFolderPath) Then
            UpdateFillMusicFolderState()
            frmKaraPlayerDialog.ShowWarning(Me, "Fill Music Folder Missing", "Choose a valid Fill Music folder before scanning.", "OK")
            Return
        End If

        ' Show a live progress dialog while the folder is scanned.
        ' The scan then builds the database-backed Fill Music track list.
        Dim progressDialogForm As Form = Nothing
        Dim progressStatusLabel As Label = Nothing
        Dim progressFolderLabel As Label = Nothing
        Dim progressTracksBar As ProgressBar = Nothing

        ' The flag is set just before the Try, so the Finally block always clears it, even when
        ' the dialog fails to build.
        FillMusicFolderScanInProgress = True

        Try
            progressDialogForm = CreateFillMusicScanProgressDialog(progressStatusLabel, progressFolderLabel, progressTracksBar)
            progressDialogForm.Show(Me)
            progressDialogForm.Refresh()

            UpdateFillMusicFolderState()

            If grpFillMusicFolderTracks IsNot Nothing Then
                grpFillMusicFolderTracks.Text = "Fill Music Library — Scanning..."
            End If

            If lblFillMusicStatus IsNot Nothing Then
                lblFillMusicStatus.Text = "Scanning Fill Music folder..."
            End If

            If progressStatusLabel IsNot Nothing Then
                progressStatusLabel.Text = "Finding audio files..."
            End If

            If progressFolderLabel IsNot Nothing Then
                progressFolderLabel.Text = fillMusicFolderPath
            End If

            If progressTracksBar IsNot Nothing Then
                ' The bar uses a marquee while files are being found, because the total is not yet
                ' known.
                progressTracksBar.Style = ProgressBarStyle.Marquee
                progressTracksBar.MarqueeAnimationSpeed = 30
            End If

            ' The Progress object is created on the UI thread, so its callbacks from the
            ' background discovery run on the UI thread and can touch the labels.
            Dim discoveryProgress As New Progress(Of Integer)(
                Sub(discoveredFileCount)
                    If progressFolderLabel IsNot Nothing Then
                        progressFolderLabel.Text = discoveredFileCount.ToString() & " audio files found."
                    End If
                End Sub)

            ' File discovery runs on a thread-pool thread so the form stays responsive. Its count
            ' reports arrive through discoveryProgress.
            Dim fillMusicFilePaths As List(Of String) = Await Task.Run(Function() GetFillMusicAudioFilesForScan(fillMusicFolderPath, discoveryProgress))

            If progressTracksBar IsNot Nothing Then
                progressTracksBar.MarqueeAnimationSpeed = 0
                progressTracksBar.Style = ProgressBarStyle.Continuous
                progressTracksBar.Minimum = 0
                ' Math.Max keeps Maximum at least 1. For example, 0 files gives Maximum 1 with
                ' Value 0, instead of an empty range.
                progressTracksBar.Maximum = Math.Max(1, fillMusicFilePaths.Count)
                progressTracksBar.Value = 0
            End If

            If progressStatusLabel IsNot Nothing Then
                progressStatusLabel.Text = "Updating Fill Music database..."
            End If

            If progressFolderLabel IsNot Nothing Then
                progressFolderLabel.Text = "0 of " & fillMusicFilePaths.Count.ToString() & " tracks synced."
            End If

            If lblFillMusicStatus IsNot Nothing Then
                lblFillMusicStatus.Text = "Updating Fill Music database..."
            End If

            Dim storageProgress As New Progress(Of Integer)(
                Sub(processedTrackCount)
                    If progressFolderLabel IsNot Nothing Then
                        progressFolderLabel.Text = processedTrackCount.ToString() & " of " & fillMusicFilePaths.Count.ToString() & " tracks synced."
                    End If

                    ' Values are written only when they are within the bar's range, so a count
                    ' above the total, or an empty file list, never sets an invalid Value.
                    If progressTracksBar IsNot Nothing AndAlso
                       fillMusicFilePaths.Count > 0 AndAlso
                       processedTrackCount <= fillMusicFilePaths.Count Then
                        progressTracksBar.Value = processedTrackCount
                    End If
                End Sub)

            ' Reading the tags and replacing the stored tracks run off the UI thread.
            Dim syncedTrackCount As Integer = Await Task.Run(Function() DatabaseHelper.SyncFillMusicTracksFromFiles(fillMusicFilePaths, storageProgress, fillMusicFolderPath))

            ' The filter is cleared so the refreshed list shows every synced track, not just a
            ' subset left over from an earlier search.
            If txtFillMusicFolderTrackFilter IsNot Nothing Then
                txtFillMusicFolderTrackFilter.Text = ""
            End If

            RefreshFillMusicFolderTracks()

            If grpFillMusicFolderTracks IsNot Nothing Then
                grpFillMusicFolderTracks.Text = "Fill Music Library — " & syncedTrackCount.ToString() & " scanned"
            End If

            If lblFillMusicStatus IsNot Nothing Then
                lblFillMusicStatus.Text = "Fill Music scan complete — " & syncedTrackCount.ToString() & " tracks synced."
            End If

            If progressStatusLabel IsNot Nothing Then
                progressStatusLabel.Text = "Fill Music scan complete."
            End If

            If progressFolderLabel IsNot Nothing Then
                progressFolderLabel.Text = syncedTrackCount.ToString() & " tracks synced."
            End If

        Catch ex As Exception
            ' The dialog is closed before the error box so it does not sit over it. Finally checks
            ' IsDisposed and skips a second close.
            If progressDialogForm IsNot Nothing AndAlso Not progressDialogForm.IsDisposed Then
                progressDialogForm.Close()
            End If

            frmKaraPlayerDialog.ShowError(Me, "Fill Music Folder Scan Error", "The Fill Music folder could not be scanned." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            ' The Finally block re-enables scanning and refreshes the track list and editor
            ' buttons whether the scan succeeded or failed.
            FillMusicFolderScanInProgress = False

            If progressDialogForm IsNot Nothing AndAlso Not progressDialogForm.IsDisposed Then
                progressDialogForm.Close()
            End If

            UpdateFillMusicFolderState()
            RefreshFillMusicFolderTracks()

            UpdateFillMusicPlaylistEditorButtonStates()
        End Try
    End Function

    Private Async Sub chkFillMusicIntroFill_CheckedChanged(sender As Object, e As EventArgs)
        ' The Hold Fill button is updated first, before the save starts. The option dependency and
        ' folder state follow, and the save is awaited last.
        UpdateHoldFillButton()
        Dim fillMusicIntroFillValue As String = If(chkFillMusicIntroFill.Checked, "1", "0")
        Dim saveTask = SaveSettingValueAsync(FillMusicIntroFillSettingName, fillMusicIntroFillValue)
        UpdateFillMusicOptionDependencyState()
        UpdateFillMusicFolderState()
        Await saveTask
    End Sub

End Class

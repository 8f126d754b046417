' Drives the presenter's queue: starting the selected queued singer, reordering, holding and
' removing entries, turning a matched online request into a queue entry, and preparing track
' timing in the background. Playback start first checks the show, the selection and the
' placeholder state. It then either hands off to a switch fade or walks the stored file locations
' until one loads. Queue edits pass through ExecuteQueueMutation, which logs, runs a
' DatabaseHelper call, pushes any linked phone status and refreshes the grid with a chosen
' selection. Everything keys off CurrentShowID, and playback start writes the CurrentPerformance
' fields that later steps read.
Imports NAudio.Wave
Imports AxWMPLib
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text.Json
Imports QRCoder
Imports NAudio.Dsp
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Threading.Volatile
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports Windows.Win32.Storage.FileSystem
Imports System.Threading.Tasks
Imports System.Net.Http
Imports SoundTouch.Net.NAudioSupport
Imports System.Threading.Tasks.Task


Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts the grid's current queue row as the live performance. The guards run in order: an
    ''' active show, a selected row, a real entry rather than the holding separator, an assigned
    ''' song, and confirmation for an out-of-order start. When karaoke is already playing it only
    ''' confirms, then hands both entry IDs to BeginKaraokeSwitchFade. Otherwise a held entry is
    ''' promoted first, and each stored location is tried until one loads and playback begins.
    ''' </summary>
    Private Sub StartSelectedQueuedPerformance()
        If CurrentShowID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Active Show", "Start or resume a show before playing a queued song.", "OK")
            Return
        End If

        Dim SelectedRow = grdSingerQueue.CurrentRow
        If SelectedRow Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Queue Entry Selected", "Select a singer from the queue before pressing Enter.", "OK")
            Return
        End If

        ' Rows bound to anything other than a QueueEntrySummary, and the separator row between the
        ' active and holding sections, are ignored without a message.
        Dim SelectedQueueEntry = TryCast(SelectedRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)
        If SelectedQueueEntry Is Nothing OrElse SelectedQueueEntry.IsHoldingSeparator Then
            Return
        End If

        If SelectedQueueEntry.IsSingerPlaceholder Then
            ' A placeholder with no song is moved to the end of the active queue so the next
            ' singer moves up, but only when at least one other active entry exists. With a single
            ' active entry, or for a held placeholder, the presenter is told to assign a song
            ' instead.
            If SelectedQueueEntry.IsActiveQueueEntry AndAlso DatabaseHelper.CountActiveQueueEntries(CurrentShowID) > 1 Then
                MoveQueueEntryToEndOfQueue(SelectedQueueEntry.QueueEntryID)
            Else
                frmKaraPlayerDialog.ShowWarning(Me, "No Song Assigned", "This queued singer does not have a song assigned yet." & Environment.NewLine & Environment.NewLine &
                    "Singer: " & SelectedQueueEntry.SingerForPresenter & Environment.NewLine & Environment.NewLine &
                    "Double-click this queue entry, or use Add a Singer, to assign a song.", "OK")
            End If
            Return
        End If

        ' Held entries skip this check; only an active entry below the first displayed active
        ' entry needs confirmation.
        If SelectedQueueEntry.IsActiveQueueEntry AndAlso Not QueueEntryIsFirstActiveDisplayedQueueEntry(SelectedQueueEntry.QueueEntryID) Then
            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Start Singer Out Of Order", "The selected singer is not at the top of the active queue." & Environment.NewLine & Environment.NewLine &
                "Selected: " & SelectedQueueEntry.SingerForPresenter & " - " & SelectedQueueEntry.Song & Environment.NewLine & Environment.NewLine &
                "Start this singer now anyway?", "Start Now", "Cancel", KaraPlayerDialogIcon.Warning) Then
                Return
            End If
        End If

        'If a playing karaoke track is loaded, stop and remove it, then immediately begin the
        'selected queued singer. Fill music remains suppressed for the whole switch.
        If IsKaraokePlaybackActive() Then
            ' Starting the entry that is already playing would remove and restart it, so it is
            ' refused.
            If SelectedQueueEntry.QueueEntryID = CurrentQueueEntryID Then
                frmKaraPlayerDialog.ShowInformation(Me, "Performance Already Playing", "This selected singer is already the current performance.", "OK")
                Return
            End If

            ' The current entry's ID and text are read before the confirmation. If(…, "") keeps
            ' the message buildable when the singer or song is null.
            Dim CurrentQueueEntryIDToRemove As Integer = CurrentQueueEntryID
            Dim CurrentSingerToRemove = If(CurrentPerformanceSinger, "").Trim()
            Dim CurrentSongToRemove = If(CurrentPerformanceSong, "").Trim()

            If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Switch Karaoke Track", "A karaoke song is already playing." & Environment.NewLine & Environment.NewLine &
                "Stop and remove the current playing song, then immediately start the selected queued song?" & Environment.NewLine & Environment.NewLine &
                "Current song to remove: " & CurrentSingerToRemove & " — " & CurrentSongToRemove & Environment.NewLine &
                "New song to start: " & SelectedQueueEntry.Singer & " — " & SelectedQueueEntry.Song & Environment.NewLine & Environment.NewLine &
                "Fill music will not start between the two karaoke songs.", "Switch Now", "Cancel", KaraPlayerDialogIcon.Warning) Then
                Return
            End If

            ' An ID of 0 or less means no queue entry is recorded for the playing track, so there
            ' is nothing to remove and the switch stops after the confirmation.
            If CurrentQueueEntryIDToRemove <= 0 Then
                frmKaraPlayerDialog.ShowError(Me, "Switch Karaoke Track", "KaraPlayer could not identify the current playing queue entry.", "OK")
                Return
            End If

            ' The fade routine owns stopping the current entry, removing it and starting the new
            ' one; this method returns without touching files or the database.
            BeginKaraokeSwitchFade(SelectedQueueEntry.QueueEntryID, CurrentQueueEntryIDToRemove)
            Return
        End If

        ' A held entry is moved to the top of the active queue and set Waiting before loading, and
        ' the in-memory Status is set to match. If that fails, the error is already shown and
        ' False stops the start.
        If SelectedQueueEntry.IsHeldQueueEntry Then
            If Not PromoteHeldQueueEntryForImmediatePlayback(SelectedQueueEntry.QueueEntryID) Then
                Return
            End If
            SelectedQueueEntry.Status = "Waiting"
        End If

        ' Captured before playback changes the queue, and stored later as
        ' CurrentPerformanceStartedFromFirstActiveQueueEntry.
        Dim WasFirstActiveEntry As Boolean = SelectedQueueEntry.IsActiveQueueEntry AndAlso QueueEntryIsFirstActiveDisplayedQueueEntry(SelectedQueueEntry.QueueEntryID)

        Dim LibraryPath As String = txtLibraryFolder.Text.Trim()

        ' File lookup needs the library root because stored locations are relative, so a blank or
        ' missing folder stops the start before any database read.
        If String.IsNullOrWhiteSpace(LibraryPath) OrElse Not Directory.Exists(LibraryPath) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Karaoke Drive Missing", "The active karaoke folder cannot be found." & Environment.NewLine & Environment.NewLine &
                "Reconnect or select the correct karaoke drive before loading a track.", "OK")
            Return
        End If

        ' Becomes true once the entry is marked Playing in the database, which tells the catch
        ' block whether database and display state must be rolled back.
        Dim PlaybackStartedForAttempt As Boolean = False

        Try
            'Track files are located only through stored relative path data and the active library root.
            Dim TrackFileLocations As List(Of DatabaseHelper.AvailableTrackLocation) = DatabaseHelper.GetAvailableTrackLocations(SelectedQueueEntry.TrackID)

            If TrackFileLocations.Count = 0 Then
                frmKaraPlayerDialog.ShowWarning(Me, "Track Location Missing", "No available physical file location is stored for the selected queued track." & Environment.NewLine & Environment.NewLine &
                    "Run Scan Selected Folder on the Library tab to refresh the catalogue.", "OK")
                Return
            End If

            ' Locations are tried in the order returned, and a location with missing files simply
            ' moves on to the next. Example: with three locations where the first MP3+CDG lacks
            ' its CDG and the second is a ZIP that extracts cleanly, the second is played and the
            ' third is never examined.
            For TrackLocationIndex As Integer = 0 To TrackFileLocations.Count - 1
                ' For MP4 and ZIP locations, RelativeMp3Path holds the path of the video or
                ' archive file itself.
                If IsMp4MediaType(TrackFileLocations(TrackLocationIndex).MediaType) Then
                    Dim Mp4FilePath As String = Path.Combine(LibraryPath, TrackFileLocations(TrackLocationIndex).RelativeMp3Path)

                    If Not File.Exists(Mp4FilePath) Then
                        Continue For
                    End If

                    LoadTrack(Mp4FilePath, "MP4")

                    ' A null video player after LoadTrack is taken as a failed load. The method
                    ' then stops without trying other locations or marking the entry.
                    If PresenterVideoPlayer Is Nothing Then
                        Return
                    End If
                ElseIf IsZipMediaType(TrackFileLocations(TrackLocationIndex).MediaType) Then
                    Dim ZipFilePath As String = Path.Combine(LibraryPath, TrackFileLocations(TrackLocationIndex).RelativeMp3Path)

                    If Not File.Exists(ZipFilePath) Then
                        Continue For
                    End If

                    Dim ExtractedAudioPath As String = ""
                    Dim ExtractedCdgPath As String = ""

                    ' The archive is unpacked into the playback cache using the stored CDG entry
                    ' name. Both extracted files must exist on disk before the audio is loaded,
                    ' and any failure falls through to the next location.
                    If Not ExtractZipTrackToPlaybackCache(ZipFilePath, TrackFileLocations(TrackLocationIndex).RelativeCdgPath, ExtractedAudioPath, ExtractedCdgPath) _
                        OrElse Not File.Exists(ExtractedAudioPath) _
                        OrElse Not File.Exists(ExtractedCdgPath) Then

                        Continue For
                    End If

                    ' Once extracted, a ZIP track plays through the same MP3+G path as loose
                    ' files.
                    LoadTrack(ExtractedAudioPath, "MP3G")

                    ' A missing audio output or reader after loading means the audio load failed,
                    ' and the attempt ends here rather than trying the next location.
                    If AudioOutput Is Nothing OrElse AudioReader Is Nothing Then
                        Return
                    End If
                Else
                    Dim TrackFilePath As String = Path.Combine(LibraryPath, TrackFileLocations(TrackLocationIndex).RelativeMp3Path)
                    Dim CdgFilePath As String = Path.Combine(LibraryPath, TrackFileLocations(TrackLocationIndex).RelativeCdgPath)

                    ' A loose MP3 needs its CDG partner; if either file is missing, this location
                    ' is skipped.
                    If Not System.IO.File.Exists(TrackFilePath) OrElse Not System.IO.File.Exists(CdgFilePath) Then
                        Continue For
                    End If

                    LoadTrack(TrackFilePath, "MP3G")

                    If AudioOutput Is Nothing OrElse AudioReader Is Nothing Then
                        Return
                    End If
                End If

                ' Reached only after a successful load. The Playing mark is written before any
                ' in-memory performance state, so a failure from here on triggers the recovery in
                ' the catch block.
                DatabaseHelper.MarkQueueEntryAsPlaying(CurrentShowID, SelectedQueueEntry.QueueEntryID)
                PlaybackStartedForAttempt = True

                ' For a singer kept in the queue, a new placeholder for that singer is added once
                ' this entry starts.
                If SelectedQueueEntry.KeepSingerInQueue Then
                    DatabaseHelper.AddRetainedSingerPlaceholderAfterQueueEntryStarted(CurrentShowID, SelectedQueueEntry.QueueEntryID)
                End If

                ' These fields describe the live performance and are read by the display and audio
                ' steps below. They are written only after the database accepted the Playing mark.
                CurrentPerformanceStartedFromFirstActiveQueueEntry = WasFirstActiveEntry
                CurrentQueueEntryID = SelectedQueueEntry.QueueEntryID
                CurrentPerformanceTrackID = SelectedQueueEntry.TrackID
                CurrentPerformanceSingerID = SelectedQueueEntry.SingerID
                CurrentPerformanceSinger = SelectedQueueEntry.Singer
                CurrentPerformanceSong = SelectedQueueEntry.Song
                CurrentPerformanceArtist = SelectedQueueEntry.Artist
                CurrentPerformanceDiscCode = SelectedQueueEntry.DiscCode
                CurrentPerformanceKeyChange = SelectedQueueEntry.KeyChange
                CurrentPerformanceTempoChange = SelectedQueueEntry.TempoChange

                ' Stored key and tempo changes are applied only to audio tracks; videos skip this
                ' step.
                If Not IsCurrentLoadedVideo() Then
                    ApplyCurrentAudioAdjustments()
                End If

                ' Display and the acapella ending are prepared on the loaded track before
                ' StartLoadedTrackPlayback begins output. The linked phone request is then cleared
                ' and the grid refreshed.
                UpdateCurrentPerformanceDisplay()
                PrepareAcapellaEnding()
                StartLoadedTrackPlayback()
                ClearLinkedOnlineRequestFromSingerPhoneWhenPerformanceStarts(SelectedQueueEntry.QueueEntryID, SelectedQueueEntry.TrackID)
                RefreshSingerQueue(0, "", 0)

                Return
            Next

            ' Reached only when every stored location was skipped for missing or unextractable
            ' files.
            frmKaraPlayerDialog.ShowWarning(Me, "Track Files Missing", "KaraPlayer could not find a usable MP3+CDG file pair, zipped MP3+G file, or MP4 file for the selected queued track." & Environment.NewLine & Environment.NewLine &
                "Run Scan Selected Folder on the Library tab to refresh the catalogue.", "OK")
        Catch Ex As Exception
            ' Recovery runs only if the entry was already marked Playing; earlier failures leave
            ' the database as it was and need just the error dialog.
            Dim RecoveryAttempted As Boolean = False

            If PlaybackStartedForAttempt Then
                RecoveryAttempted = True

                ' Cleanup has its own Try, so a second failure is logged instead of replacing the
                ' original error shown below.
                Try
                    ' Every Playing entry in the show is interrupted and the live display and
                    ' audio are cleared. The grid is then refreshed with the failed entry
                    ' selected.
                    DatabaseHelper.InterruptPlayingQueueEntries(CurrentShowID)
                    ClearCurrentPerformanceDisplayAndAudio(True)
                    RefreshSingerQueue(SelectedQueueEntry.QueueEntryID, "automatic recovery after playback start failure", 0)
                    DeliverPendingOnlineRequestStatusUpdatesAsync()
                Catch CleanupException As Exception
                    KaraPlayerDiagnosticsHelper.LogEvent("Queue playback recovery failed. Exception=" & CleanupException.ToString())
                End Try
            End If

            ' The diagnostic report for the show and entry is appended to the dialog, so queue
            ' state appears beside the exception message.
            Dim DiagnosticReport As String = DatabaseHelper.GetQueuePlaybackDiagnosticReport(CurrentShowID, If(SelectedQueueEntry IsNot Nothing, SelectedQueueEntry.QueueEntryID, 0))

            frmKaraPlayerDialog.ShowError(Me, "Queue Playback Error", "The queued performance could not be started." & Environment.NewLine & Environment.NewLine &
                Ex.Message & Environment.NewLine & Environment.NewLine &
                DiagnosticReport, "OK")
        End Try
    End Sub
    ''' <summary>
    ''' With auto-start disabled, the armed flag is cleared. With it enabled, the flag is set only
    ''' while karaoke is playing and fill tracks are queued, and it is never cleared on this path,
    ''' so an earlier armed state survives. In both cases the fill controls are refreshed, and on
    ''' the enabled path the next fill path is looked up first.
    ''' </summary>
    Private Sub ArmFillMusicAutoStartForCurrentQueueIfNeeded()
        If Not IsFillMusicAutoStartEnabled() Then
            FillMusicAutoStartArmed = False
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return
        End If

        If IsKaraokePlaybackActive() AndAlso CurrentFillMusicQueue IsNot Nothing AndAlso CurrentFillMusicQueue.Count > 0 Then
            FillMusicAutoStartArmed = True
        End If

        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
    End Sub
    ''' <summary>
    ''' Writes a call status to the database and copies it into the displayed summary, so the grid
    ''' shows it without a reload. A missing show, an ID of 0 or less, or a blank status does
    ''' nothing. The status is trimmed first, so " Waiting " is stored as "Waiting".
    ''' </summary>
    Private Sub SetQueueEntryCallStatusInKernel(QueueEntryID As Integer, NewCallStatus As String)
        If CurrentShowID <= 0 OrElse QueueEntryID <= 0 Then
            Return
        End If

        Dim CleanCallStatus As String = If(NewCallStatus, "").Trim()

        If String.IsNullOrWhiteSpace(CleanCallStatus) Then
            Return
        End If

        KaraPlayerDiagnosticsHelper.LogEvent("Queue call status update starting. ShowID=" & CurrentShowID.ToString() & "; QueueEntryID=" & QueueEntryID.ToString() & "; CallStatus=" & CleanCallStatus)
        DatabaseHelper.SetQueueEntryCallStatus(CurrentShowID, QueueEntryID, CleanCallStatus)

        Dim DisplayedQueueEntry = GetDisplayedQueueEntryByID(QueueEntryID)
        If DisplayedQueueEntry IsNot Nothing Then
            DisplayedQueueEntry.CallStatus = CleanCallStatus
        End If

        KaraPlayerDiagnosticsHelper.LogEvent("Queue call status update completed. ShowID=" & CurrentShowID.ToString() & "; QueueEntryID=" & QueueEntryID.ToString() & "; CallStatus=" & CleanCallStatus)
    End Sub
    ''' <summary>
    ''' Overload for a summary object that may not be the instance shown in the grid. After the
    ''' write it also sets the trimmed status on the object passed in.
    ''' </summary>
    Private Sub SetQueueEntryCallStatusInKernel(QueueEntry As DatabaseHelper.QueueEntrySummary, NewCallStatus As String)
        If QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then
            Return
        End If

        SetQueueEntryCallStatusInKernel(QueueEntry.QueueEntryID, NewCallStatus)
        QueueEntry.CallStatus = If(NewCallStatus, "").Trim()
    End Sub
    ''' <summary>
    ''' These InKernel methods are thin wrappers that bind each DatabaseHelper queue call to
    ''' CurrentShowID. They do no validation, logging or refresh, so callers route them through
    ''' ExecuteQueueMutation or log around them as PromoteHeldQueueEntryForImmediatePlayback does.
    ''' </summary>
    Private Sub MoveQueueEntryToActiveIndexInKernel(QueueEntryID As Integer, TargetActiveIndex As Integer)
        DatabaseHelper.PromoteQueueEntryToActiveIndex(CurrentShowID, QueueEntryID, TargetActiveIndex)
    End Sub
    Private Sub MoveActiveQueueEntryToIndexInKernel(QueueEntryID As Integer, TargetActiveIndex As Integer)
        DatabaseHelper.MoveQueueEntryToIndex(CurrentShowID, QueueEntryID, TargetActiveIndex)
    End Sub
    Private Sub MoveHeldQueueEntryToHoldingIndexInKernel(QueueEntryID As Integer, TargetHoldingIndex As Integer)
        DatabaseHelper.MoveHeldQueueEntryToHoldingIndex(CurrentShowID, QueueEntryID, TargetHoldingIndex)
    End Sub
    Private Sub RemoveQueueEntryInKernel(QueueEntryID As Integer)
        DatabaseHelper.RemoveQueueEntry(CurrentShowID, QueueEntryID)
    End Sub
    Private Sub MarkQueueEntryAsHoldingStatusInKernel(QueueEntryID As Integer, HoldingStatus As String)
        DatabaseHelper.MarkQueueEntryAsHoldingStatus(CurrentShowID, QueueEntryID, HoldingStatus)
    End Sub
    ''' <summary>
    ''' Runs an active-list reorder through the shared wrapper, so it is logged, failures are
    ''' reported with the caller's title and text, and the moved entry is reselected after the
    ''' refresh.
    ''' </summary>
    Private Sub ExecuteActiveQueueReorderMutation(MutationName As String, QueueEntryID As Integer, TargetActiveIndex As Integer, UserErrorTitle As String, UserErrorMessage As String)
        ExecuteQueueMutation(MutationName, QueueEntryID, UserErrorTitle, UserErrorMessage, Sub()
                                                                                               MoveActiveQueueEntryToIndexInKernel(QueueEntryID, TargetActiveIndex)
                                                                                           End Sub)
    End Sub
    ''' <summary>
    ''' Same as the active reorder, but the target index is a position in the holding list.
    ''' </summary>
    Private Sub ExecuteHeldQueueReorderMutation(MutationName As String, QueueEntryID As Integer, TargetHoldingIndex As Integer, UserErrorTitle As String, UserErrorMessage As String)
        ExecuteQueueMutation(MutationName, QueueEntryID, UserErrorTitle, UserErrorMessage, Sub()
                                                                                               MoveHeldQueueEntryToHoldingIndexInKernel(QueueEntryID, TargetHoldingIndex)
                                                                                           End Sub)
    End Sub
    ''' <summary>
    ''' The remote request IDs are read while the entry still exists. RemovalSucceeded is set only
    ''' if RemoveQueueEntryInKernel returns normally. ExecuteQueueMutation shows an exception and
    ''' does not rethrow it, so this flag is the only signal for sending Removed statuses to the
    ''' server.
    ''' </summary>
    Private Sub ExecuteQueueRemoveMutation(QueueEntryID As Integer, UserErrorTitle As String, UserErrorMessage As String)
        Dim RetainedRemoteRequestIDs As List(Of Integer) = DatabaseHelper.GetActiveOnlineRequestRemoteIDsForQueueEntry(QueueEntryID)
        Dim RemovalSucceeded As Boolean = False

        ' Selection 0 is passed because a removed entry cannot be reselected.
        ExecuteQueueMutation("remove queue entry", 0, UserErrorTitle, UserErrorMessage, Sub()
                                                                                           RemoveQueueEntryInKernel(QueueEntryID)
                                                                                           RemovalSucceeded = True
                                                                                       End Sub)

        If RemovalSucceeded Then
            For Each RemoteRequestID In RetainedRemoteRequestIDs
                QueueOnlineRequestServerStatusUpdate(RemoteRequestID, "Removed", False)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Moves an entry into the holding area under the given trimmed status, and
    ''' QueueEntryIDToSelect chooses the row selected after the refresh. A blank phone status passes
    ''' 0 as the linked entry ID, which ExecuteQueueMutation skips, so the linked request is updated
    ''' only when a status is supplied.
    ''' </summary>
    Private Sub ExecuteQueueHoldingStatusMutation(QueueEntryID As Integer, HoldingStatus As String, QueueEntryIDToSelect As Integer, LinkedOnlinePhoneStatus As String)
        Dim CleanHoldingStatus As String = (If(HoldingStatus, "")).Trim()

        ExecuteQueueMutation("mark queue entry as " & CleanHoldingStatus, QueueEntryIDToSelect, "Queue Holding Error", "The selected singer could not be moved to the holding area.", Sub()
                                                                                                                                                                                              MarkQueueEntryAsHoldingStatusInKernel(QueueEntryID, CleanHoldingStatus)
                                                                                                                                                                                          End Sub, If(String.IsNullOrWhiteSpace(LinkedOnlinePhoneStatus), 0, QueueEntryID), LinkedOnlinePhoneStatus)
    End Sub
    ''' <summary>
    ''' Turns an online request into a queue entry and returns its ID, or 0 when a guard fails or
    ''' the presenter cancels. It needs an active show and venue, a request, a track ID above 0, and
    ''' either a selected singer or a typed name. Key and tempo come from explicit values, else the
    ''' track's last values, else the singer's stored settings for this track. The song fills an
    ''' existing placeholder or queues a new or existing singer, and the request is then marked
    ''' queued.
    ''' </summary>
    Private Function QueueMatchedOnlineRequestInKernel(OwnerWindow As IWin32Window, SelectedRequest As DatabaseHelper.OnlineRequestSummary, SelectedTrack As TrackSearchResult, TypedSingerName As String, SelectedSinger As DatabaseHelper.SingerSearchResult, Optional ExplicitKeyChange As Integer = 0, Optional ExplicitTempoChange As Integer = 0, Optional UseExplicitAudioSettings As Boolean = False, Optional ExplicitNewSinger As Boolean = False, Optional SingerNotes As String = "") As Integer
        If CurrentShowID <= 0 OrElse CurrentVenueID <= 0 Then
            Return 0
        End If

        If SelectedRequest Is Nothing OrElse SelectedTrack Is Nothing OrElse SelectedTrack.TrackID <= 0 Then
            Return 0
        End If

        Dim CleanTypedSingerName As String = (If(TypedSingerName, "")).Trim()
        If SelectedSinger Is Nothing AndAlso String.IsNullOrWhiteSpace(CleanTypedSingerName) Then
            Return 0
        End If

        ' Read before any insert, because whether a callable entry already exists decides below if
        ' the new entry starts Suppressed.
        Dim VenueHasQueuedSingers As Boolean = GetFirstCallableDisplayedQueueEntry() IsNot Nothing
        Dim NewQueueEntryID As Integer = 0
        ' Example: with UseExplicitAudioSettings false and the track's last key and tempo both 0,
        ' a selected singer's stored settings for this track, say key +2 and tempo 0, replace
        ' them. If either track value is non-zero, the track values are kept.
        Dim KeyChangeToPersist As Integer = If(UseExplicitAudioSettings, ExplicitKeyChange, SelectedTrack.LastKeyChange)
        Dim TempoChangeToPersist As Integer = If(UseExplicitAudioSettings, ExplicitTempoChange, SelectedTrack.LastTempoChange)

        If Not UseExplicitAudioSettings AndAlso SelectedSinger IsNot Nothing AndAlso KeyChangeToPersist = 0 AndAlso TempoChangeToPersist = 0 Then
            Dim AudioSettings As DatabaseHelper.StoredAudioSettings = DatabaseHelper.GetMostRecentSingerSongAudioSettings(SelectedSinger.SingerID, SelectedTrack.TrackID)

            If AudioSettings IsNot Nothing AndAlso AudioSettings.SettingsFound Then
                KeyChangeToPersist = AudioSettings.KeyChange
                TempoChangeToPersist = AudioSettings.TempoChange
            End If
        End If

        Dim OnlineRequestingSingerID As Integer = If(SelectedSinger IsNot Nothing, SelectedSinger.SingerID, 0)
        Dim OnlineRequestingSingerName As String = If(SelectedSinger IsNot Nothing, SelectedSinger.SingerNameForPresenter, CleanTypedSingerName)
        ' ExplicitNewSinger skips the placeholder search, so the request always makes a fresh
        ' entry even when a placeholder with the same name exists.
        Dim ExistingPlaceholderEntry As DatabaseHelper.QueueEntrySummary = If(ExplicitNewSinger, Nothing, DatabaseHelper.FindActiveSingerPlaceholderQueueEntry(CurrentShowID, OnlineRequestingSingerID, OnlineRequestingSingerName))
        ' When only a typed name was given but it matched a placeholder tied to a real singer,
        ' that singer's stored settings fill a zero key and tempo, just as a selected singer's
        ' would.
        If Not UseExplicitAudioSettings AndAlso ExistingPlaceholderEntry IsNot Nothing AndAlso SelectedSinger Is Nothing AndAlso ExistingPlaceholderEntry.SingerID > 0 AndAlso KeyChangeToPersist = 0 AndAlso TempoChangeToPersist = 0 Then
            Dim AudioSettings As DatabaseHelper.StoredAudioSettings = DatabaseHelper.GetMostRecentSingerSongAudioSettings(ExistingPlaceholderEntry.SingerID, SelectedTrack.TrackID)

            If AudioSettings IsNot Nothing AndAlso AudioSettings.SettingsFound Then
                KeyChangeToPersist = AudioSettings.KeyChange
                TempoChangeToPersist = AudioSettings.TempoChange
            End If
        End If

        ' Confirmation is needed only when a singer would be created implicitly: no selected
        ' singer, no explicit-new flag, and no placeholder with a singer ID above 0. Cancel
        ' returns 0 before anything is written.
        If Not ExplicitNewSinger AndAlso SelectedSinger Is Nothing AndAlso (ExistingPlaceholderEntry Is Nothing OrElse ExistingPlaceholderEntry.SingerID <= 0) Then
            If Not frmKaraPlayerDialog.ShowConfirmation(OwnerWindow, "Create New Singer", "No existing singer is selected." & Environment.NewLine & Environment.NewLine &
                    "Create a new singer from this online request?" & Environment.NewLine & Environment.NewLine &
                    "Singer: " & CleanTypedSingerName & Environment.NewLine &
                    "Song: " & SelectedTrack.Artist & " - " & SelectedTrack.Title, "Create Singer", "Cancel", KaraPlayerDialogIcon.Warning) Then

                Return 0
            End If
        End If

        'A new singer request is forced to become a fresh queue entry.
        KaraPlayerDiagnosticsHelper.LogEvent("Online request queue kernel starting. LocalOnlineRequestID=" & SelectedRequest.LocalOnlineRequestID.ToString() &
            "; RemoteRequestID=" & SelectedRequest.RemoteRequestID.ToString() &
            "; TrackID=" & SelectedTrack.TrackID.ToString() &
            "; KeyChange=" & KeyChangeToPersist.ToString() &
            "; TempoChange=" & TempoChangeToPersist.ToString() &
            "; ExplicitAudio=" & UseExplicitAudioSettings.ToString() &
            "; SelectedSingerID=" & If(SelectedSinger Is Nothing, "0", SelectedSinger.SingerID.ToString()))
        Dim AddedSingerQueueSongID As Integer = 0

        ' There are three paths: fill an existing placeholder and keep its stay-in-queue flag, add
        ' a new singer from the typed name, or add the selected singer. Each yields the queue
        ' entry ID and, when present, the song record ID stored with the request.
        If ExistingPlaceholderEntry IsNot Nothing Then
            Dim PlaceholderAssignmentResult = DatabaseHelper.AssignSongToExistingPlaceholder(CurrentShowID, CurrentVenueID, ExistingPlaceholderEntry, If(SelectedSinger Is Nothing, 0, SelectedSinger.SingerID), CleanTypedSingerName, SelectedSinger IsNot Nothing, SelectedTrack.TrackID, KeyChangeToPersist, TempoChangeToPersist, ExistingPlaceholderEntry.KeepSingerInQueue)

            If PlaceholderAssignmentResult IsNot Nothing Then
                AddedSingerQueueSongID = PlaceholderAssignmentResult.SingerQueueSongID
            End If

            ' The placeholder's own ID is reused, because the song is assigned into that entry
            ' rather than into a new one.
            NewQueueEntryID = ExistingPlaceholderEntry.QueueEntryID
            KaraPlayerDiagnosticsHelper.LogEvent("Online request assigned to existing singer placeholder. LocalOnlineRequestID=" & SelectedRequest.LocalOnlineRequestID.ToString() & "; QueueEntryID=" & NewQueueEntryID.ToString() & "; TrackID=" & SelectedTrack.TrackID.ToString())
        ElseIf SelectedSinger Is Nothing Then
            Dim NewSingerQueueAdd = DatabaseHelper.AddNewSingerToQueueWithResult(CurrentShowID, CurrentVenueID, SelectedTrack.TrackID, CleanTypedSingerName, KeyChangeToPersist, TempoChangeToPersist, False, ExplicitNewSinger, SingerNotes)

            NewQueueEntryID = NewSingerQueueAdd.QueueEntryID

            If NewSingerQueueAdd.SingerQueueSongAddResult IsNot Nothing Then
                AddedSingerQueueSongID = NewSingerQueueAdd.SingerQueueSongAddResult.SingerQueueSongID
            End If
        Else
            Dim ExistingSingerQueueAdd = DatabaseHelper.AddExistingSingerToQueueWithResult(CurrentShowID, CurrentVenueID, SelectedTrack.TrackID, SelectedSinger.SingerID, KeyChangeToPersist, TempoChangeToPersist, False)

            NewQueueEntryID = ExistingSingerQueueAdd.QueueEntryID

            If ExistingSingerQueueAdd.SingerQueueSongAddResult IsNot Nothing Then
                AddedSingerQueueSongID = ExistingSingerQueueAdd.SingerQueueSongAddResult.SingerQueueSongID
            End If
        End If

        ' The local request records the entry, track and song record IDs. The server is told only
        ' for requests whose remote ID is above 0.
        DatabaseHelper.MarkLocalOnlineRequestQueued(SelectedRequest.LocalOnlineRequestID, NewQueueEntryID, SelectedTrack.TrackID, AddedSingerQueueSongID)

        If SelectedRequest.RemoteRequestID > 0 Then
            QueueOnlineRequestServerStatusUpdate(SelectedRequest.RemoteRequestID, "Queued", False)
        End If

        'Normal queue entries must be callable by default. Only suppress newly queued
        'singers when the venue has no callable singer with which this entry could stick.
        If Not VenueHasQueuedSingers Then
            SetQueueEntryCallStatusInKernel(NewQueueEntryID, "Suppressed")
        End If

        ' The grid reload selects the new entry, then the online requests tab is refreshed.
        RefreshSingerQueue(NewQueueEntryID, "", 0)
        RefreshOnlineRequestsTab(True)
        KaraPlayerDiagnosticsHelper.LogEvent("Online request queue kernel completed. LocalOnlineRequestID=" & SelectedRequest.LocalOnlineRequestID.ToString() & "; QueueEntryID=" & NewQueueEntryID.ToString())

        Return NewQueueEntryID
    End Function
    ''' <summary>
    ''' Shared wrapper for queue edits. It logs the start, runs the action, optionally pushes a
    ''' linked phone status, refreshes the grid with QueueEntryIDToSelect selected, and logs
    ''' completion. Any exception from these steps is logged in full and shown with the caller's
    ''' title and message plus the exception text, and it is not rethrown. With no active show or no
    ''' action, nothing happens.
    ''' </summary>
    Private Sub ExecuteQueueMutation(MutationName As String, QueueEntryIDToSelect As Integer, UserErrorTitle As String, UserErrorMessage As String, MutationAction As Action, Optional LinkedOnlineQueueEntryID As Integer = 0, Optional LinkedOnlinePhoneStatus As String = "")
        If CurrentShowID <= 0 OrElse MutationAction Is Nothing Then
            Return
        End If

        ' A null name falls back to a generic label, so every log line has one.
        Dim CleanMutationName As String = (If(MutationName, "queue mutation")).Trim()

        Try
            KaraPlayerDiagnosticsHelper.LogEvent("Queue mutation starting. Name=" & CleanMutationName &
                "; ShowID=" & CurrentShowID.ToString() &
                "; QueueEntryIDToSelect=" & QueueEntryIDToSelect.ToString())
            MutationAction()

            ' The phone status is pushed only after the action returned without error and before
            ' the refresh, so a failed mutation never updates the linked request.
            If LinkedOnlineQueueEntryID > 0 AndAlso Not String.IsNullOrWhiteSpace(LinkedOnlinePhoneStatus) Then
                UpdateLinkedOnlineRequestPhoneStatusForQueueEntry(LinkedOnlineQueueEntryID, LinkedOnlinePhoneStatus)
            End If

            RefreshSingerQueue(QueueEntryIDToSelect, "queue mutation: " & CleanMutationName, 0)
            KaraPlayerDiagnosticsHelper.LogEvent("Queue mutation completed. Name=" & CleanMutationName &
                "; ShowID=" & CurrentShowID.ToString() &
                "; QueueEntryIDToSelect=" & QueueEntryIDToSelect.ToString())
        Catch Ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent("Queue mutation failed. Name=" & CleanMutationName &
                "; ShowID=" & CurrentShowID.ToString() &
                "; QueueEntryIDToSelect=" & QueueEntryIDToSelect.ToString() &
                "; Exception=" & Ex.ToString())
            frmKaraPlayerDialog.ShowError(Me, UserErrorTitle, UserErrorMessage & Environment.NewLine & Environment.NewLine & Ex.Message, "OK")
        End Try
    End Sub
    ''' <summary>
    ''' Moves an entry to a position in the active list. Whether it is held is read from the
    ''' displayed summary before the action runs, and an entry missing from the grid counts as not
    ''' held. For a held entry, the same action also resets the call status to Waiting and marks the
    ''' linked online request Queued. An active entry gets neither step.
    ''' </summary>
    Private Sub ExecuteQueuePromotionMutation(MutationName As String, QueueEntryID As Integer, TargetActiveIndex As Integer, UserErrorTitle As String, UserErrorMessage As String)
        If QueueEntryID <= 0 Then
            Return
        End If

        Dim DisplayedQueueEntry = GetDisplayedQueueEntryByID(QueueEntryID)
        Dim QueueEntryIsHeld As Boolean = DisplayedQueueEntry IsNot Nothing AndAlso DisplayedQueueEntry.IsHeldQueueEntry

        ExecuteQueueMutation(MutationName, QueueEntryID, UserErrorTitle, UserErrorMessage, Sub()
                                                                                               MoveQueueEntryToActiveIndexInKernel(QueueEntryID, TargetActiveIndex)

                                                                                               If QueueEntryIsHeld Then
                                                                                                   SetQueueEntryCallStatusInKernel(QueueEntryID, "Waiting")
                                                                                               End If
                                                                                           End Sub, If(QueueEntryIsHeld, QueueEntryID, 0), If(QueueEntryIsHeld, "Queued", ""))
    End Sub
    ''' <summary>
    ''' Used by the start path to move a held entry to active index 0 and set it Waiting. Unlike
    ''' ExecuteQueueMutation it neither refreshes the grid nor updates phone status, because the
    ''' caller goes straight on to loading and refreshes afterwards. A failure is shown here, and
    ''' returning False makes the caller stop.
    ''' </summary>
    Private Function PromoteHeldQueueEntryForImmediatePlayback(QueueEntryID As Integer) As Boolean
        If CurrentShowID <= 0 OrElse QueueEntryID <= 0 Then
            Return False
        End If

        Try
            KaraPlayerDiagnosticsHelper.LogEvent("Queue mutation starting. Name=promote held queue entry for immediate playback" &
                "; ShowID=" & CurrentShowID.ToString() &
                "; QueueEntryID=" & QueueEntryID.ToString())
            MoveQueueEntryToActiveIndexInKernel(QueueEntryID, 0)
            SetQueueEntryCallStatusInKernel(QueueEntryID, "Waiting")
            KaraPlayerDiagnosticsHelper.LogEvent("Queue mutation completed. Name=promote held queue entry for immediate playback" &
                "; ShowID=" & CurrentShowID.ToString() &
                "; QueueEntryID=" & QueueEntryID.ToString())
            Return True
        Catch Ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent("Queue mutation failed. Name=promote held queue entry for immediate playback" &
                "; ShowID=" & CurrentShowID.ToString() &
                "; QueueEntryID=" & QueueEntryID.ToString() &
                "; Exception=" & Ex.ToString())
            frmKaraPlayerDialog.ShowError(Me, "Queue Promotion Error", "The selected held singer could not be moved into the active queue." & Environment.NewLine & Environment.NewLine & Ex.Message, "OK")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the list of track IDs awaiting timing analysis: active entries with a track, minus
    ''' the one now playing, with duplicates removed so a song queued twice is analysed once. The
    ''' 750 ms timer and the FormClosed cleanup are attached on the first call only. Later calls
    ''' just replace the pending list that PrepareNextQueuedTiming reads on each tick.
    ''' </summary>
    Private Sub RefreshQueueTimingPreparation(entries As List(Of DatabaseHelper.QueueEntrySummary))
        Me.queueTimingPending = entries.Where(Function(e) e.IsActiveQueueEntry AndAlso e.TrackID > 0 AndAlso e.QueueEntryID <> Me.CurrentQueueEntryID).Select(Function(e) e.TrackID).Distinct().ToList()
        If Me.queueTimingTimer Is Nothing Then
            Me.queueTimingTimer = New System.Windows.Forms.Timer With {.Interval = 750}
            AddHandler Me.queueTimingTimer.Tick, AddressOf Me.PrepareNextQueuedTiming
            AddHandler Me.FormClosed, AddressOf DisposeQueuedTimingAnalysis
            Me.queueTimingTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' True while any karaoke output is not stopped, or while the visual tail or the switch fade is
    ''' running; a null output counts as stopped.
    ''' </summary>
    Private Function KaraokeBlocksQueueAnalysis() As Boolean
        Return If((Me.AudioOutput Is Nothing OrElse Me.AudioOutput.PlaybackState = PlaybackState.Stopped) AndAlso (Me.VideoAudioOutput Is Nothing OrElse Me.VideoAudioOutput.PlaybackState = PlaybackState.Stopped) AndAlso Not Me.KaraokeVisualTailActive AndAlso Not Me.KaraokeSwitchFadeActive, False, True)
    End Function
    ''' <summary>
    ''' Only signals cancellation; the token source is disposed in DisposeQueuedTimingAnalysis.
    ''' </summary>
    Private Sub CancelQueuedTimingAnalysis()
        If Me.queueTimingCancellation IsNot Nothing Then
            Me.queueTimingCancellation.Cancel()
        End If
    End Sub
    ''' <summary>
    ''' Prepares timing for the file about to load. Queued analysis is cancelled first, and the work
    ''' is skipped after the form closes, during an intensive scan, or while karaoke output is busy.
    ''' The source must lie under the library root: GetRelativePath yields a path starting with ..
    ''' for a file outside the root, and a rooted path when the drives differ. The calling thread
    ''' waits up to the budget.
    ''' </summary>
    Private Sub PrepareTimingBeforeLoad(source As String, Optional storedPair As String = Nothing)
        CancelQueuedTimingAnalysis()
        If Me.queueTimingClosed OrElse Me.intensiveScanOpen OrElse KaraokeBlocksQueueAnalysis() Then
            Return
        End If
        Try
            Dim libraryRoot As String = Me.txtLibraryFolder.Text.Trim()
            If String.IsNullOrWhiteSpace(libraryRoot) Then Return
            Dim relativePath As String = Path.GetRelativePath(libraryRoot, source)
            If relativePath.StartsWith("..") OrElse Path.IsPathRooted(relativePath) Then Return
            Dim activeLibraryKey As String = DatabaseHelper.GetSettingValue("ActiveLibraryKey")
            Dim timingCancellation As New CancellationTokenSource(QueueTimingBudgetMilliseconds)
            Dim prepareTask = Task.Run(Function() PreparePresenterTrackTimingAsync(activeLibraryKey, relativePath, libraryRoot, storedPair, QueueTimingBudgetMilliseconds, timingCancellation.Token))
            ' If the budget runs out, the task keeps running. The fault-only continuation reads
            ' its Exception, so a later failure counts as observed rather than surfacing as an
            ' unobserved task exception.
            If Not prepareTask.Wait(QueueTimingBudgetMilliseconds) Then
                KaraPlayerDiagnosticsHelper.LogEvent("Track preparation time budget reached; using existing transition fallback.")
                prepareTask.ContinueWith(Sub(t)
                                             Dim ignored = t.Exception
                                         End Sub, TaskContinuationOptions.OnlyOnFaulted)
            End If
        Catch ex As Exception
            ' Any error here, including from GetRelativePath or the settings read, is logged and
            ' loading goes on.
            KaraPlayerDiagnosticsHelper.LogEvent("Track preparation unavailable; using existing transition fallback: " & ex.GetBaseException().Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a pool thread and touches no control. The catalogued location of the file about to
    ''' load is analysed through the same worker as the queue, so stored markers that still match
    ''' are kept and only a missing or stale result is measured. For a ZIP location storedPair is
    ''' the stored "audioEntry|graphicsEntry" text, and only that pair of the archive is prepared.
    ''' </summary>
    Private Async Function PreparePresenterTrackTimingAsync(libraryKey As String, relativePath As String, libraryRoot As String, storedPair As String, budgetMs As Integer, token As CancellationToken) As Task
        ' A blank library key leaves nothing to match in the catalogue, so nothing is prepared.
        If String.IsNullOrWhiteSpace(libraryKey) Then Return
        ' The budget also bounds the work when the caller's token has no timeout of its own.
        Using budget As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(token)
            budget.CancelAfter(budgetMs)
            ' The job list is built inside the worker. With storedPair Nothing, every job for this
            ' path is kept. Otherwise only the job whose audio and graphics entries, joined by
            ' "|", equal storedPair ignoring case is kept. ConfigureAwait(False) lets the rest
            ' finish without returning to the UI thread.
            Await Me.queueTimingWorker.PrepareAsync(Function() DatabaseHelper.TimingJobs(libraryRoot, libraryKey, 0, relativePath).
                                                        Where(Function(job) storedPair Is Nothing OrElse
                                                                  String.Equals(job.AudioEntry & "|" & job.GraphicsEntry, storedPair, StringComparison.OrdinalIgnoreCase)).
                                                        ToList(),
                                                    budget.Token).ConfigureAwait(False)
        End Using
    End Function
    ''' <summary>
    ''' FormClosed handler attached by RefreshQueueTimingPreparation. The closed flag stops any
    ''' further preparation before the timer and the running analysis are shut down.
    ''' </summary>
    Private Sub DisposeQueuedTimingAnalysis(sender As Object, e As FormClosedEventArgs)
        ' Set first, so the flag already reads closed before the timer and the analysis are shut
        ' down below.
        Me.queueTimingClosed = True
        If Me.queueTimingTimer IsNot Nothing Then
            Me.queueTimingTimer.Stop()
            Me.queueTimingTimer.Dispose()
            Me.queueTimingTimer = Nothing
        End If
        ' Cancel comes before dispose so running work sees the signal. The field is then cleared,
        ' which makes later cancel calls do nothing.
        CancelQueuedTimingAnalysis()
        If Me.queueTimingCancellation IsNot Nothing Then
            Me.queueTimingCancellation.Dispose()
            Me.queueTimingCancellation = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Shown after a repertoire song is queued. Each value is printed as given, so an empty value
    ''' appears as a label with nothing after it.
    ''' </summary>
    Private Sub ShowRepertoireSongAddedToQueueDialog(SingerName As String, SongTitle As String, ArtistName As String, MediaTypeText As String, DiscCode As String, AudioText As String)
        frmKaraPlayerDialog.ShowInformation(Me, "Song Added to Queue", "Added this song to the queue." & Environment.NewLine & Environment.NewLine &
            "Singer: " & SingerName & Environment.NewLine &
            "Song: " & SongTitle & Environment.NewLine &
            "Artist: " & ArtistName & Environment.NewLine &
            "Type: " & MediaTypeText & Environment.NewLine &
            "Disc: " & DiscCode & Environment.NewLine &
            "Audio: " & AudioText, "OK")
    End Sub
End Class

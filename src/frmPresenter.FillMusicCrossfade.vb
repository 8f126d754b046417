' Manages the live fill-music queue and the automatic hand-off from one fill track to the next
' while karaoke is not holding the audio. The queue is saved to and restored from the database for
' each show, and its durations are summed and formatted for display. An end-detection timer
' watches the last 20 seconds of the playing track. After enough quiet ticks it prepares the next
' queued track as a second, idle output pipeline and starts a crossfade timer. That timer lowers
' the outgoing volume, starts the incoming output at half volume or below, and on its last step
' moves the incoming reader, monitor and output into the current fill-music fields and re-arms end
' detection. Button states and the hand-over after a finished performance use the same
' karaoke-activity checks.
Partial Public Class frmPresenter
    Inherits Form

    Private Sub RemoveCurrentFillMusicQueueTrackByPath(FilePath As String)

        ' A missing queue or a blank path is a no-op rather than an error.
        If CurrentFillMusicQueue Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(FilePath) Then Exit Sub

        ' Only the first entry whose path matches, ignoring case, is removed. Later duplicates of
        ' the same file stay in the queue.
        For i = 0 To CurrentFillMusicQueue.Count - 1

            Dim Item = CurrentFillMusicQueue(i)

            If Item IsNot Nothing AndAlso
               String.Equals(Item.FilePath, FilePath, StringComparison.OrdinalIgnoreCase) Then

                ' Removal goes through the index-based remover, so any bookkeeping it does also
                ' applies to removals by path.
                RemoveCurrentFillMusicQueueTrackAtIndex(i)
                Exit Sub

            End If

        Next

    End Sub

    Private Function AskFillMusicSavedPlaylistLoadMode(SelectedPlaylist As DatabaseHelper.FillMusicPlaylistSummary) As FillMusicSavedPlaylistLoadMode

        ' A null selection is treated as a cancel, so callers need only one branch for "do
        ' nothing".
        If SelectedPlaylist Is Nothing Then
            Return FillMusicSavedPlaylistLoadMode.Cancel
        End If

        ' With an empty live queue, replacing and appending give the same result, so the operator
        ' is not asked.
        If CurrentFillMusicQueue.Count = 0 Then
            Return FillMusicSavedPlaylistLoadMode.ReplaceLiveFillQueue
        End If

        Dim Result = frmKaraPlayerDialog.ShowDialogMessage(Me,
                                                        "Load Saved Fill Playlist",
                                                        "You already have songs in the Live Fill Queue." &
                                                        Environment.NewLine &
                                                        Environment.NewLine &
                                                        "Saved Fill Playlist:" & Environment.NewLine & SelectedPlaylist.PlaylistName &
                                                        Environment.NewLine &
                                                        Environment.NewLine &
                                                        "Do you want to replace the Live Fill Queue, or add this saved playlist to the end?",
                                                        "Replace Queue",
                                                        "Add to End",
                                                        "Cancel",
                                                        KaraPlayerDialogIcon.Question)

        ' The primary button maps to replace and the secondary to append. Closing the dialog or
        ' any other result falls through to Cancel.
        Select Case Result

            Case KaraPlayerDialogResult.PrimaryAction
                Return FillMusicSavedPlaylistLoadMode.ReplaceLiveFillQueue

            Case KaraPlayerDialogResult.SecondaryAction
                Return FillMusicSavedPlaylistLoadMode.AddToEndOfLiveFillQueue

            Case Else
                Return FillMusicSavedPlaylistLoadMode.Cancel

        End Select

    End Function


    Private Sub PersistCurrentFillMusicQueue()

        ' Without a positive show ID there is no row to save against, so the queue is held only in
        ' memory.
        If CurrentShowID <= 0 Then Exit Sub

        Try

            Dim FillMusicTrackIDs As New List(Of Integer)

            ' Null entries and entries without a positive track ID are skipped. The saved list can
            ' therefore be shorter than the on-screen queue, and a restore returns only the
            ' persisted tracks.
            For i = 0 To CurrentFillMusicQueue.Count - 1

                If CurrentFillMusicQueue(i) IsNot Nothing AndAlso
                   CurrentFillMusicQueue(i).FillMusicTrackID > 0 Then

                    FillMusicTrackIDs.Add(CurrentFillMusicQueue(i).FillMusicTrackID)

                End If

            Next

            ' The source playlist ID is saved with the track IDs so that a restore can show which
            ' saved playlist the queue came from.
            DatabaseHelper.SaveFillMusicLiveQueue(CurrentShowID,
                                              CurrentFillMusicPlaylistID,
                                              FillMusicTrackIDs)

        Catch ex As Exception

            ' A save failure is reported but not rethrown, so the caller's queue edit still stands
            ' in memory.
            frmKaraPlayerDialog.ShowError(Me,
                                      "Live Fill Queue Save Error",
                                      "The Live Fill Queue could not be saved for show recovery." &
                                      Environment.NewLine &
                                      Environment.NewLine &
                                      ex.Message,
                                      "OK")

        End Try

    End Sub


    Private Sub RestoreLiveFillQueueForCurrentShow()

        ' The in-memory queue is cleared before anything else, so a show without an ID ends with
        ' an empty queue and no playlist name.
        CurrentFillMusicQueue.Clear()

        If CurrentShowID <= 0 Then

            CurrentFillMusicPlaylistID = 0
            CurrentFillMusicPlaylistName = ""

            RefreshFillMusicCurrentPlaylist()

            Exit Sub

        End If

        Try

            ' Each restored row is copied into a new summary object instead of being added
            ' directly, so the live queue owns its own instances.
            Dim Queue = DatabaseHelper.GetFillMusicLiveQueue(CurrentShowID)

            For i = 0 To Queue.Count - 1

                ' SortOrder is assigned from the loop position. Three rows become 1, 2 and 3
                ' whatever order values were stored.
                CurrentFillMusicQueue.Add(New DatabaseHelper.FillMusicPlaylistTrackSummary With {
                .FillMusicPlaylistTrackID = Queue(i).FillMusicPlaylistTrackID,
                .FillMusicPlaylistID = Queue(i).FillMusicPlaylistID,
                .FillMusicTrackID = Queue(i).FillMusicTrackID,
                .SortOrder = i + 1,
                .FilePath = Queue(i).FilePath,
                .FileName = Queue(i).FileName,
                .Artist = Queue(i).Artist,
                .Title = Queue(i).Title,
                .DurationSeconds = Queue(i).DurationSeconds
            })

            Next

            ' The playlist name is looked up from the restored source ID, so the displayed name
            ' follows the database rather than the last in-memory value.
            CurrentFillMusicPlaylistID = DatabaseHelper.GetFillMusicLiveQueueSourcePlaylistID(CurrentShowID)

            CurrentFillMusicPlaylistName =
            DatabaseHelper.GetFillMusicPlaylistNameByID(CurrentFillMusicPlaylistID)

            ' The queue is renumbered before the list view refreshes, so the displayed order
            ' matches SortOrder.
            RenumberCurrentFillMusicQueue()
            RefreshFillMusicCurrentPlaylist()

            UpdateFillMusicPlaylistEditorButtonStates()
            UpdateLiveFillMusicStatus()

        Catch ex As Exception

            ' If loading fails part-way, the rows added so far stay in the queue and only the
            ' error dialog is shown.
            frmKaraPlayerDialog.ShowError(Me,
                                      "Live Fill Queue Restore Error",
                                      "The Live Fill Queue could not be restored." &
                                      Environment.NewLine &
                                      Environment.NewLine &
                                      ex.Message,
                                      "OK")

        End Try

    End Sub

    Private Function GetFillMusicQueueTotalSeconds(QueueItems As List(Of DatabaseHelper.FillMusicPlaylistTrackSummary)) As Integer

        ' Null entries and durations of zero or less add nothing. Durations of 180, 0 and 240 give
        ' 420.
        If QueueItems Is Nothing Then Return 0

        Dim TotalSeconds As Integer = 0

        For i = 0 To QueueItems.Count - 1

            If QueueItems(i) IsNot Nothing AndAlso
           QueueItems(i).DurationSeconds > 0 Then

                TotalSeconds += QueueItems(i).DurationSeconds

            End If

        Next

        Return TotalSeconds

    End Function

    Private Function FormatFillMusicTotalDuration(TotalSeconds As Integer) As String

        ' A zero or negative total gives an empty string, so an empty queue shows no duration at
        ' all.
        If TotalSeconds <= 0 Then Return ""

        Dim Ts As TimeSpan = TimeSpan.FromSeconds(TotalSeconds)

        ' TotalHours is used instead of Hours so totals past a day keep counting. 3725 seconds
        ' gives "1:02:05", and 90000 seconds gives "25:00:00".
        If Ts.TotalHours >= 1 Then
            Return CInt(Math.Floor(Ts.TotalHours)).ToString & ":" & Ts.Minutes.ToString("00") & ":" & Ts.Seconds.ToString("00")
        Else
            ' Under an hour the minutes are not zero-padded. 125 seconds gives "2:05".
            Return Ts.Minutes.ToString & ":" & Ts.Seconds.ToString("00")
        End If

    End Function

    ' =====================================================
    ' FILL MUSIC END DETECTION & AUTO-CROSSFADE
    ' =====================================================

    Private Sub StartFillMusicEndDetection()

        ' Each new track starts with a cleared quiet counter, so silence measured on the previous
        ' track cannot carry over.
        FillMusicEndQuietMilliseconds = 0

        If tmrFillMusicEndDetection IsNot Nothing Then
            tmrFillMusicEndDetection.Interval = FillMusicEndDetectionTimerIntervalMilliseconds  ' Fast polling for responsive detection
            ' The timer runs only when the output, reader and level monitor all exist and the
            ' output is playing. Otherwise it is left off, and a later call must re-arm it.
            If FillMusicOutput Is Nothing OrElse FillMusicReader Is Nothing OrElse FillMusicAudioMonitor Is Nothing Then
                tmrFillMusicEndDetection.Enabled = False

            Else
                If FillMusicOutput.PlaybackState <> NAudio.Wave.PlaybackState.Playing Then
                    tmrFillMusicEndDetection.Enabled = False
                Else
                    tmrFillMusicEndDetection.Enabled = True
                End If
            End If
        End If

    End Sub

    Private Sub StopFillMusicEndDetection()

        FillMusicEndQuietMilliseconds = 0
        ' The quiet counter is cleared here as well, so re-enabling the timer later always starts
        ' a fresh count.
        tmrFillMusicEndDetection.Enabled = False
    End Sub

    Private Sub tmrFillMusicEndDetection_Tick(sender As Object, e As EventArgs) Handles tmrFillMusicEndDetection.Tick

        Try

            ' While a crossfade is running, this timer does not count silence, so a second
            ' crossfade cannot be triggered from the fading track.
            If FillMusicCrossfadeActive Then
                FillMusicEndQuietMilliseconds = 0
                Exit Sub
            End If

            ' Do not let idle fill-music silence trigger a queue transition while the karaoke device/output is active.
            If IsKaraokeBlockingFillMusicControls() Then

                ' The counter and the peak are both reset, so a karaoke period cannot leave stale
                ' quiet time or an old loud peak for the first tick afterwards.
                FillMusicEndQuietMilliseconds = 0

                If FillMusicAudioMonitor IsNot Nothing Then
                    FillMusicAudioMonitor.ResetPeak()
                End If

                Exit Sub

            End If

            If FillMusicOutput Is Nothing OrElse FillMusicReader Is Nothing OrElse FillMusicAudioMonitor Is Nothing Then

                ' Missing playback objects or a non-playing state turn the timer off. It is
                ' re-armed only by StartFillMusicEndDetection.
                StopFillMusicEndDetection()
                UpdateLiveFillMusicStatus()

                Exit Sub

            End If

            If FillMusicOutput.PlaybackState <> NAudio.Wave.PlaybackState.Playing Then

                StopFillMusicEndDetection()
                UpdateLiveFillMusicStatus()

                Exit Sub

            End If

            ' Safety check: only listen for the end during the last 20 seconds of the track
            If FillMusicReader.TotalTime.TotalMilliseconds - FillMusicReader.CurrentTime.TotalMilliseconds > 20000 Then
                ' Outside the final window the peak is discarded on every tick, so the first
                ' reading inside the window covers only recent audio. A 200-second track is first
                ' examined at about 180 seconds.
                FillMusicEndQuietMilliseconds = 0
                FillMusicAudioMonitor.ResetPeak()
                Exit Sub
            End If

            Dim Peak = FillMusicAudioMonitor.GetAndResetPeak()

            ' Each quiet tick adds a fixed 100 ms whatever the timer interval. The 600 ms trigger
            ' therefore means six consecutive quiet ticks, and any louder tick starts the count
            ' again.
            If Peak <= FillMusicEndDetectionThreshold Then
                FillMusicEndQuietMilliseconds += 100
            Else
                FillMusicEndQuietMilliseconds = 0
            End If

            If FillMusicEndQuietMilliseconds >= 600 Then

                ' The counter is not reset here. If no next track can be peeked, each further
                ' quiet tick tries again, so a track queued during the silence is still picked up.
                BeginFillMusicCrossfadeToNext()

            End If

        Catch ex As Exception

            HandleFillMusicTransitionRuntimeError("Fill music end detection failed.",
                                              ex,
                                              CurrentFillMusicPath)

        End Try

    End Sub

    Private Sub BeginFillMusicCrossfadeToNext()

        Try

            If FillMusicCrossfadeActive Then Exit Sub

            ' Never prepare a crossfade to the next fill track while karaoke audio is active.
            If IsKaraokeBlockingFillMusicControls() Then

                ' If karaoke has taken the audio, fill music is stopped outright instead of being
                ' handed to the next track.
                StopFillMusicImmediately()

                Exit Sub

            End If

            If FillMusicOutput Is Nothing OrElse FillMusicReader Is Nothing Then Exit Sub

            If FillMusicOutput.PlaybackState <> NAudio.Wave.PlaybackState.Playing Then Exit Sub

            ' A separate fade is already in progress, so no crossfade starts on top of it.
            If tmrFillMusicFade.Enabled Then Exit Sub

            Dim NextPath As String = ""
            Dim NextQueueIndex As Integer = -1

            If Not TryPeekNextQueuedFillMusicTrackPath(NextQueueIndex, NextPath) Then

                ' With nothing queued, the pending next-path is cleared so the status display does
                ' not announce a track that will not play.
                NextFillMusicPath = ""
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
                Exit Sub

            End If

            If Not TryPrepareIncomingFillMusic(NextPath) Then

                ' A failed preparation resets the counter, so another 600 ms of quiet is needed
                ' before the next attempt. The queue entry is still in the queue because removal
                ' happens only after success.
                FillMusicEndQuietMilliseconds = 0
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
                Exit Sub

            End If

            ' The entry leaves the queue only once its pipeline is ready, so a file that cannot be
            ' opened is never silently dropped.
            RemoveCurrentFillMusicQueueTrackAtIndex(NextQueueIndex)

            ' End detection is switched off for the whole crossfade and switched back on when the
            ' crossfade completes or is abandoned.
            StopFillMusicEndDetection()

            ' Build a 3-second linear crossfade from the current Live Fill Queue track.
            ' The incoming track starts in tmrFillMusicCrossfade_Tick once the outgoing
            ' volume has dropped to half or less.

            Try
                ' The fade starts from the reader's actual volume. If that cannot be read, or is
                ' zero or less, the configured fill volume is used instead, so the fade always has
                ' a positive starting level.
                FillMusicCrossfadeStartingVolume = FillMusicReader.Volume
            Catch
                FillMusicCrossfadeStartingVolume = GetFillMusicPlaybackVolumeScalar()
            End Try

            If FillMusicCrossfadeStartingVolume <= 0.0F Then
                FillMusicCrossfadeStartingVolume = GetFillMusicPlaybackVolumeScalar()
            End If

            FillMusicCrossfadeStepNumber = 0
            ' The active flag is set before the timer starts, because the crossfade tick stops
            ' itself at once when the flag is false.
            FillMusicCrossfadeActive = True

            tmrFillMusicCrossfade.Interval = FillMusicCrossfadeTimerIntervalMilliseconds
            tmrFillMusicCrossfade.Enabled = True

            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()

        Catch ex As Exception

            HandleFillMusicTransitionRuntimeError("Fill music crossfade could not start.",
                                              ex,
                                              CurrentFillMusicPath)

        End Try

    End Sub

    Private Function TryPrepareIncomingFillMusic(FilePath As String) As Boolean

        ' An unusable file is rejected before any pipeline objects are created.
        If Not IsUsableFillMusicFile(FilePath) Then Return False

        Try

            ' Any earlier incoming pipeline is retired first, so at most one incoming track is
            ' held at a time.
            DisposeIncomingFillMusic()

            IncomingFillMusicPath = FilePath
            IncomingFillMusicReader = New NAudio.Wave.AudioFileReader(IncomingFillMusicPath)
            IncomingFillMusicReader.Volume = GetFillMusicPlaybackVolumeScalar()
            ' The pipeline runs reader, then level monitor, then output. The output plays the
            ' monitor, so the incoming track's peaks are measured once it becomes current.
            IncomingFillMusicAudioMonitor = New KaraokeAudioMonitorWaveProvider(IncomingFillMusicReader)

            IncomingFillMusicOutput = CreateFillMusicWaveOutEvent()

            ' The output is initialised but not played. Playback starts in the crossfade tick.
            IncomingFillMusicOutput.Init(IncomingFillMusicAudioMonitor)

            Return True

        Catch ex As Exception

            ' Partly built objects are released before the error is reported, so the incoming
            ' fields are left empty.
            DisposeIncomingFillMusic()

            HandleFillMusicTransitionRuntimeError("Incoming fill music track could not be prepared.",
                                              ex,
                                              FilePath)

            Return False

        End Try

    End Function

    Private Sub tmrFillMusicCrossfade_Tick(sender As Object, e As EventArgs) Handles tmrFillMusicCrossfade.Tick

        Try

            If Not FillMusicCrossfadeActive Then
                tmrFillMusicCrossfade.Enabled = False
                Exit Sub
            End If

            ' If the incoming pipeline has gone, the crossfade is abandoned and end detection is
            ' re-armed for the outgoing track, which keeps playing at whatever volume it has
            ' reached.
            If IncomingFillMusicOutput Is Nothing OrElse IncomingFillMusicReader Is Nothing Then
                tmrFillMusicCrossfade.Enabled = False
                FillMusicCrossfadeActive = False
                DisposeIncomingFillMusic()
                StartFillMusicEndDetection()
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
                Exit Sub
            End If

            FillMusicCrossfadeStepNumber += 1

            ' 30 steps at roughly 100 milliseconds each equals about 3 seconds.
            Dim Progress As Single = CSng(FillMusicCrossfadeStepNumber) / FillMusicCrossfadeTotalSteps

            ' Clamping keeps the progress between 0 and 1 even if the step count runs past the
            ' configured total.
            If Progress > 1.0F Then Progress = 1.0F
            If Progress < 0.0F Then Progress = 0.0F

            ' Simple linear volume fade from the current outgoing-track volume.
            Dim OutgoingVolume As Single = FillMusicCrossfadeStartingVolume * (1.0F - Progress)

            If OutgoingVolume < 0.0F Then OutgoingVolume = 0.0F

            ' A failure to set the outgoing volume is ignored, so the fade keeps going and the
            ' hand-off still completes.
            Try
                If FillMusicReader IsNot Nothing Then
                    FillMusicReader.Volume = OutgoingVolume
                End If
            Catch
            End Try

            ' The incoming track starts at full configured volume, not ramped, once the outgoing
            ' level is 0.5 or less. With a starting volume of 0.8 and 30 total steps, this happens
            ' at step 12 (0.8 × 0.6 = 0.48). With a starting volume of 0.5 or less it happens on
            ' the first tick. The playing-state check keeps Play from being called again on later
            ' ticks.
            If OutgoingVolume <= 0.5F AndAlso IncomingFillMusicOutput.PlaybackState <> NAudio.Wave.PlaybackState.Playing Then
                IncomingFillMusicReader.Volume = GetFillMusicPlaybackVolumeScalar()
                IncomingFillMusicOutput.Play()
            End If

            UpdateLiveFillMusicStatus()

            ' The fade ends only when progress reaches 1. The timer is disabled before completion
            ' so a queued tick cannot run completion twice.
            If Progress < 1.0F Then Exit Sub

            tmrFillMusicCrossfade.Enabled = False

            CompleteFillMusicCrossfade()

        Catch ex As Exception

            HandleFillMusicTransitionRuntimeError("Fill music crossfade timer failed.",
                                              ex,
                                              IncomingFillMusicPath)

        End Try

    End Sub

    Private Sub CompleteFillMusicCrossfade()

        Try

            ' The incoming objects are copied to locals and the fields are cleared, so a later
            ' DisposeIncomingFillMusic call cannot retire the pipeline that is about to become
            ' current.
            Dim OldOutput = IncomingFillMusicOutput
            Dim OldReader = IncomingFillMusicReader
            Dim OldMonitor = IncomingFillMusicAudioMonitor
            Dim OldPath = IncomingFillMusicPath

            IncomingFillMusicOutput = Nothing
            IncomingFillMusicReader = Nothing
            IncomingFillMusicAudioMonitor = Nothing
            IncomingFillMusicPath = ""

            Try
                If OldReader IsNot Nothing Then
                    ' The promoted reader is set to the configured volume in case the setting
                    ' changed while it was waiting.
                    OldReader.Volume = GetFillMusicPlaybackVolumeScalar()
                End If
            Catch
            End Try

            Dim OldCurrentOutput = FillMusicOutput
            Dim OldCurrentReader = FillMusicReader

            If OldCurrentOutput IsNot Nothing Then
                ' The stopped handler is removed before the old output is retired, so stopping the
                ' outgoing track is not treated as the end of the newly current track.
                RemoveHandler OldCurrentOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped
            End If

            QuiescentWaveOutEvent.RetirePipeline(OldCurrentOutput, OldCurrentReader)

            ' From here on the former incoming pipeline is the current fill music. Later
            ' fill-music calls act on it.
            FillMusicOutput = OldOutput
            FillMusicReader = OldReader
            FillMusicAudioMonitor = OldMonitor
            CurrentFillMusicPath = OldPath

            If FillMusicReader IsNot Nothing Then
                ' The effective end time is worked out from the new path and its total length.
                ' Without a reader it is zero.
                CurrentFillMusicEffectiveEndTime =
                GetFillMusicEffectiveEndTime(CurrentFillMusicPath, FillMusicReader.TotalTime)
            Else
                CurrentFillMusicEffectiveEndTime = TimeSpan.Zero
            End If

            If FillMusicOutput IsNot Nothing Then
                ' The stopped handler is attached to the promoted output so its natural end is
                ' handled like any other current track.
                AddHandler FillMusicOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped
            End If

            ' The crossfade flag is cleared before end detection restarts, because the detection
            ' tick does nothing while the flag is set.
            FillMusicCrossfadeActive = False
            FillMusicCrossfadeStepNumber = 0

            PrimeNextFillMusicTrack(CurrentFillMusicPath)
            StartFillMusicStatusTimer()
            StartFillMusicEndDetection()

            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()

        Catch ex As Exception

            HandleFillMusicTransitionRuntimeError("Fill music crossfade completion failed.",
                                              ex,
                                              IncomingFillMusicPath)

        End Try

    End Sub

    Private Sub DisposeIncomingFillMusic()

        ' The fields are cleared before the objects are retired, so the button and status code no
        ' longer sees an incoming track. The monitor wraps the reader and is only dropped.
        Dim OldOutput = IncomingFillMusicOutput
        Dim OldReader = IncomingFillMusicReader

        IncomingFillMusicOutput = Nothing
        IncomingFillMusicReader = Nothing
        IncomingFillMusicAudioMonitor = Nothing
        IncomingFillMusicPath = ""

        QuiescentWaveOutEvent.RetirePipeline(OldOutput, OldReader)

    End Sub

    Private Function IsKaraokePausedForManualFillMusic() As Boolean

        ' For a loaded video, either the video player's paused state or a paused separate video
        ' audio output counts as paused. For audio-only karaoke, only the audio output is checked.
        If IsCurrentLoadedVideo() Then

            If PresenterVideoPlayer IsNot Nothing AndAlso
           PresenterVideoPlayer.playState = WMPLib.WMPPlayState.wmppsPaused Then

                Return True

            ElseIf VideoAudioOutput IsNot Nothing AndAlso
               VideoAudioOutput.PlaybackState = NAudio.Wave.PlaybackState.Paused Then

                Return True

            End If

        Else

            If AudioOutput IsNot Nothing AndAlso
           AudioOutput.PlaybackState = NAudio.Wave.PlaybackState.Paused Then

                Return True

            End If

        End If

        Return False

    End Function

    Private Sub BeginFillMusicFadeIn()

        ' Reset the fill-music to karaoke envelope.
        FillToKaraokeEnvelope.Reset()

        ' If the fill music is playing, fade it in from silence to the
        ' current volume setting.
        If FillMusicOutput IsNot Nothing AndAlso
           FillMusicReader IsNot Nothing AndAlso
           FillMusicOutput.PlaybackState = NAudio.Wave.PlaybackState.Playing Then

            ' Any running fade is stopped so two volume ramps do not set the reader's volume at
            ' the same time.
            tmrFillMusicFade.Enabled = False
            tmrFillMusicFadeIn.Interval = 50
            ' The target is read once at the start. A volume change during the ramp is not picked
            ' up until the next fade-in.
            FillMusicFadeInTargetVolume = GetFillMusicPlaybackVolumeScalar()
            FillMusicFadeInStepNumber = 0

            Try
                ' Volume is forced to silence before the timer starts, so the first audible level
                ' comes from step 1.
                FillMusicReader.Volume = 0.0F
            Catch
            End Try

            tmrFillMusicFadeIn.Enabled = True

            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()

        End If

    End Sub

    Private Sub tmrFillMusicFadeIn_Tick(sender As Object, e As EventArgs) Handles tmrFillMusicFadeIn.Tick

        Try

            ' The ramp stops if the pipeline disappears or stops playing. The reader's volume is
            ' left where the ramp had set it.
            If FillMusicReader Is Nothing OrElse FillMusicOutput Is Nothing Then
                tmrFillMusicFadeIn.Enabled = False
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
                Exit Sub
            End If

            If FillMusicOutput.PlaybackState <> NAudio.Wave.PlaybackState.Playing Then
                tmrFillMusicFadeIn.Enabled = False
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
                Exit Sub
            End If

            FillMusicFadeInStepNumber += 1

            ' With 30 steps at 50 ms the ramp takes about 1.5 seconds. For a target of 0.8, step
            ' 10 gives about 0.27 and step 30 gives 0.8, which also stops the timer.
            Dim Progress As Single = FillMusicFadeInStepNumber / 30.0F

            If Progress >= 1.0F Then
                Progress = 1.0F
                tmrFillMusicFadeIn.Enabled = False
            End If

            Dim VolumeValue As Single = FillMusicFadeInTargetVolume * Progress

            If VolumeValue > 1.0F Then VolumeValue = 1.0F
            If VolumeValue < 0.0F Then VolumeValue = 0.0F

            Try
                FillMusicReader.Volume = VolumeValue
            Catch rampEx As Exception
                ' If the volume cannot be set, the ramp is abandoned rather than retried every
                ' tick.
                tmrFillMusicFadeIn.Enabled = False
            End Try

            ' Buttons and status are refreshed only when the ramp ends, not on every 50 ms step.
            If Not tmrFillMusicFadeIn.Enabled Then
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
            End If

        Catch ex As Exception

            Try
                tmrFillMusicFadeIn.Enabled = False
            Catch
            End Try

            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()

        End Try

    End Sub

    Private Function ShouldEnableManualFillMusicButton() As Boolean

        ' No manual control is offered while a crossfade is running.
        If FillMusicCrossfadeActive Then Return False

        ' While karaoke audio is active and not paused, the Play button is unavailable.
        If IsKaraokeBlockingFillMusicControls() AndAlso
           Not IsKaraokePausedForManualFillMusic() Then
            Return False
        End If

        ' Music that is already playing, paused or cued can be controlled.
        If IsFillMusicPlaying() OrElse
           IsFillMusicPaused() OrElse
           IsFillMusicLoaded() Then
            Return True
        End If

        ' No music is active: Play may start the first track if the configured
        ' fill music folder exists.
        Dim Folder As String = GetConfiguredFillMusicFolder()

        ' With nothing loaded, Play is offered only if the configured fill folder is set and
        ' exists on disk.
        If String.IsNullOrWhiteSpace(Folder) Then Return False
        If Not System.IO.Directory.Exists(Folder) Then Return False

        Return True

    End Function

    Private Function IsKaraokePlaybackActive() As Boolean

        ' A current queue entry counts as active even when no audio object exists, so fill
        ' controls stay blocked between loading and playing a performance.
        If CurrentQueueEntryID > 0 Then Return True

        ' A paused audio output still counts as active, because only the Stopped state is
        ' excluded.
        If AudioOutput IsNot Nothing AndAlso
       AudioOutput.PlaybackState <> NAudio.Wave.PlaybackState.Stopped Then
            Return True
        End If

        If PresenterVideoPlayer IsNot Nothing AndAlso IsCurrentLoadedVideo() Then
            ' For video, playing, paused and buffering count as active. Other player states do
            ' not.
            If PresenterVideoPlayer.playState = WMPLib.WMPPlayState.wmppsPlaying OrElse
           PresenterVideoPlayer.playState = WMPLib.WMPPlayState.wmppsPaused OrElse
           PresenterVideoPlayer.playState = WMPLib.WMPPlayState.wmppsBuffering Then
                Return True
            End If
        End If

        Return False
    End Function

    Private Function IsKaraokeBlockingFillMusicControls() As Boolean

        ' Once the fullscreen karaoke strip is in its completion/tail phase, manual
        ' fill music is intentionally allowed to resume underneath the selected tail.
        If KaraokeVisualTailActive Then
            Return False
        End If

        Return IsKaraokePlaybackActive()

    End Function

    Private Sub cmdPlayFillMusic_Click(sender As Object, e As EventArgs)

        ' During a crossfade a click only refreshes the display, so the hand-off cannot be
        ' interrupted from this button.
        If FillMusicCrossfadeActive Then
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Exit Sub
        End If

        ' The one button works as a toggle. Playing music is paused, paused or cued music resumes,
        ' and only when nothing is loaded does a new manual session start.
        If IsFillMusicPlaying() Then
            PauseFillMusic()
            Exit Sub
        End If

        If IsFillMusicPaused() OrElse IsFillMusicLoaded() Then
            ResumeFillMusic(False)
            Exit Sub
        End If

        StartManualFillMusic()

    End Sub

    Private Sub CompleteCurrentPerformance(Optional SuppressCallNextOnRefreshAfterCompletion As Boolean = False)

        ' Without a current queue entry there is nothing to record or hand over, and nothing is
        ' refreshed.
        If CurrentQueueEntryID > 0 Then
            ' The IDs are captured first because clearing the current performance below can reset
            ' the fields they come from.
            Dim CompletedShowID = CurrentShowID
            Dim CompletedQueueEntryID = CurrentQueueEntryID
            Dim PerformanceSaveException As Exception = Nothing

            Try
                DatabaseHelper.CompleteQueueEntryPerformance(CompletedShowID, CompletedQueueEntryID)
                KaraPlayerDiagnosticsHelper.LogEvent("Performance completion saved before audio handover. QueueEntryID=" & CompletedQueueEntryID.ToString())
            Catch ex As Exception
                ' Keep the error and report it after the audio handover.
                PerformanceSaveException = ex
                KaraPlayerDiagnosticsHelper.LogHandledError("Save performance before audio handover", ex.ToString())
            End Try

            ' Hand the audio over to fill music and time the handover.
            Dim TransitionStopwatch As Stopwatch = Stopwatch.StartNew()

            Try
                If SuppressCallNextOnRefreshAfterCompletion Then
                    CancelDelayedCallNextSinger()
                End If

                ' The karaoke display and audio are cleared before fill music starts. A prepared
                ' karaoke-to-fill transition track is then promoted so it carries on as fill music
                ' instead of starting over.
                ClearCurrentPerformanceDisplayAndAudio(False)

                If KaraokeToFillMp3TransitionOutput IsNot Nothing AndAlso KaraokeToFillMp3TransitionReader IsNot Nothing Then
                    PromoteKaraokeToFillMp3TransitionToFillMusic()
                End If

                StartAutoFillMusicIfRequired()

                TransitionStopwatch.Stop()
                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: audio handover completed before performance housekeeping. ElapsedMilliseconds=" &
                                                 TransitionStopwatch.ElapsedMilliseconds.ToString() &
                                                 "; QueueEntryID=" & CompletedQueueEntryID.ToString())
            Catch audioEx As Exception
                TransitionStopwatch.Stop()
                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: audio handover failed. ElapsedMilliseconds=" &
                                                 TransitionStopwatch.ElapsedMilliseconds.ToString() &
                                                 "; QueueEntryID=" & CompletedQueueEntryID.ToString() &
                                                 "; Message=" & audioEx.Message)
            End Try

            Try
                If PerformanceSaveException IsNot Nothing Then
                    ' The stored exception is wrapped and thrown so the single catch below reports
                    ' it. The dialog shows the wrapper's message, not the original one.
                    Throw New InvalidOperationException("The finished song could not be recorded.", PerformanceSaveException)
                End If
            Catch ex As Exception
                frmKaraPlayerDialog.ShowError(Me,
                                          "Performance History Error",
                                          "The completed performance could not be saved." &
                                          Environment.NewLine &
                                          Environment.NewLine &
                                          ex.Message,
                                          "OK")
            Finally
                ' The refreshes are in Finally, so queue and audience state update whether or not
                ' the save failed.
                RefreshSingerQueue(0, "", 0)
                UpdateQueueToolButtonStates()
                UpdateAudienceMainScreenButtonStates()
                RefreshAudienceOutputState()
            End Try

        End If

    End Sub

    Private Sub UpdateCurrentPerformanceDisplay()

        ' With no current entry, the label shows a placeholder instead of stale singer details.
        If CurrentQueueEntryID <= 0 Then
            lblTrack.Text = "No current performance"
            Exit Sub
        End If

        lblTrack.Text =
            "Singer: " & CurrentPerformanceSinger & Environment.NewLine &
            "Song: " & CurrentPerformanceSong & Environment.NewLine &
            "Artist: " & CurrentPerformanceArtist & Environment.NewLine &
            "Disc ID: " & CurrentPerformanceDiscCode

    End Sub

    Private Sub UpdateFillMusicButtonState()

        Dim KaraokePausedForManualFillMusic = IsKaraokePausedForManualFillMusic()
        ' The karaoke tail phase does not count as blocking, so controls can be re-enabled during
        ' the tail even though karaoke is still loaded.
        Dim KaraokeAudioActive = IsKaraokeBlockingFillMusicControls()

        Dim AllowManualFillMusicControl As Boolean

        If Not KaraokeAudioActive Then
            AllowManualFillMusicControl = True
        Else
            ' While karaoke is active, manual control is allowed only when karaoke is paused.
            AllowManualFillMusicControl = KaraokePausedForManualFillMusic
        End If

        If cmdPlayFillMusic IsNot Nothing Then

            ' During a crossfade the button shows the pause glyph, because audio is playing, but
            ' it is disabled.
            If FillMusicCrossfadeActive Then

                cmdPlayFillMusic.Text = "⏸"
                cmdPlayFillMusic.Enabled = False

            ElseIf IsFillMusicPlaying() Then

                cmdPlayFillMusic.Text = "⏸"
                cmdPlayFillMusic.Enabled = AllowManualFillMusicControl

            ElseIf IsFillMusicPaused() OrElse IsFillMusicLoaded() Then

                cmdPlayFillMusic.Text = "▶"
                cmdPlayFillMusic.Enabled = AllowManualFillMusicControl

            Else

                ' When nothing is loaded, enabling Play also depends on the fill folder existing
                ' on disk.
                cmdPlayFillMusic.Text = "▶"
                cmdPlayFillMusic.Enabled = ShouldEnableManualFillMusicButton()

            End If

        End If

        If cmdSkipFillMusic IsNot Nothing Then
            cmdSkipFillMusic.Text = "⏭"
            ' Skip needs a loaded track, permission for manual control and no crossfade. It is
            ' never enabled for a transition or incoming pipeline alone.
            cmdSkipFillMusic.Enabled = IsFillMusicLoaded() AndAlso
                           AllowManualFillMusicControl AndAlso
                           Not FillMusicCrossfadeActive
        End If

        If cmdStopFillMusic IsNot Nothing Then
            cmdStopFillMusic.Text = "■"
            ' Stop also counts a karaoke-to-fill transition or a prepared incoming pipeline as
            ' something to stop, so those can be stopped before they become the current track.
            Dim HasFillMusicToStop = IsFillMusicLoaded() OrElse
                                 KaraokeToFillMp3TransitionActive OrElse
                                 KaraokeToFillMp3TransitionOutput IsNot Nothing OrElse
                                 KaraokeToFillMp3TransitionReader IsNot Nothing OrElse
                                 IncomingFillMusicOutput IsNot Nothing OrElse
                                 IncomingFillMusicReader IsNot Nothing
            cmdStopFillMusic.Enabled = HasFillMusicToStop AndAlso
                               AllowManualFillMusicControl AndAlso
                               Not FillMusicCrossfadeActive
        End If

        If cmdFillMusicJumpNearEnd IsNot Nothing Then
            cmdFillMusicJumpNearEnd.Text = "30s"
            ' The jump button is hidden and disabled every time buttons are refreshed, so it
            ' cannot be used from the normal interface.
            cmdFillMusicJumpNearEnd.Visible = False
            cmdFillMusicJumpNearEnd.Enabled = False
        End If

    End Sub

    Private Sub cmdFillMusicJumpNearEnd_Click(sender As Object, e As EventArgs)

        If FillMusicReader IsNot Nothing AndAlso
       FillMusicOutput IsNot Nothing AndAlso
       FillMusicOutput.PlaybackState = NAudio.Wave.PlaybackState.Playing Then

            Try
                ' The jump lands 30 seconds before the end, or at zero for shorter tracks. On a
                ' 200-second track it seeks to 170 seconds, so end detection starts listening
                ' about 10 seconds later.
                Dim JumpToTime = FillMusicReader.TotalTime - TimeSpan.FromSeconds(30)

                If JumpToTime < TimeSpan.Zero Then
                    JumpToTime = TimeSpan.Zero
                End If

                ' Seek errors are swallowed, and playback continues from its previous position.
                FillMusicReader.CurrentTime = JumpToTime

                UpdateLiveFillMusicStatus()

            Catch
            End Try

        End If

    End Sub

End Class

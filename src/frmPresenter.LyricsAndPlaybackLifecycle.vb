Imports System.ComponentModel
Imports NAudio.Wave
Imports SoundTouch.Net.NAudioSupport

Partial Public Class frmPresenter
    Inherits Form

#Region "Forms Designer"

    Private WithEvents tmrFade As Timer
    Private WithEvents tmrKaraokeSwitchFade As Timer
#End Region

#Region "Private Fields"

    ' Audience main screen next singer state

    ' Lyrics display
    'The most recent lyrics timer tick timestamp, used to measure tick gaps.

    'The most recent time a delayed lyrics tick was logged.

    'The prepared first track for the seamless Fill handover.

    'The generation of the current Fill handover request.

    'True while a Fill handover is pending.

    'The reusable context menu for the singer queue.

    'The most recent online remote request connected with a phone "Up next" status output.

    ' Performance state
    'True when the current performance started from the first active queue entry.

    ' Audio output
    'The best audio path:
    'MP3G: QuiescentWaveOutEvent -> SoundTouchWaveStream -> AudioFileReader -> MP3G file.

    'The audio output used for MP4 video playback.

    'The current synchronised audio and CDG files.

    'Detect karaoke background audio during instrumentals and quiet passages.

    'The current audience screen state.

    'The current user-entered audience message.

    ' Playback UI updates
    'Counter used to update the position label less frequently than the timer ticks.

    'Tracks when the user is manually moving the playback progress slider.

    ' Fade before applying a pending queue action during normal playback.

    ' Fade before switching karaoke tracks without ending the performance history.
    'True while the pending karaoke switch fade is running.

    'The target queue entry for the pending karaoke switch fade.

    'The current queue entry being replaced by the pending karaoke switch.

    'The starting MP3G volume for the pending karaoke switch fade.

    'The starting Video volume for the pending karaoke switch fade.

    'The current karaoke switch fade step.

    'The total number of karaoke switch fade timer steps.

    ' Playback boundary calls.

    ' Lyrics.
    'The shared CDG lyrics renderer for the main presenter and dedicated audience screen.

    'The NAudio playback time shared by the main presenter and audience display lyrics clocks.

    'The QuiescentWaveOutEvent output position used to update the shared karaoke lyrics clock.

    'True once the shared karaoke lyrics clock has been initialised for the current track.

    ' Audience Display
    'The dedicated carrier for the full audience screen.

    ' Current Performance
    'Current Performance track details

#End Region

#Region "Lyrics Timing"
    ''' <summary>
    ''' Resets the shared karaoke lyrics clock to a known playback time and current audio backend output position.
    ''' </summary>
    Private Sub ResetKaraokeLyricsPlaybackClock(PlaybackTime As TimeSpan)
        ' The clock is anchored to a position within 0 and the track length. The flag must be set
        ' before PublishAudienceLyrics runs, because that call publishes a blank snapshot while
        ' the clock is uninitialised.
        If PlaybackTime < TimeSpan.Zero Then PlaybackTime = TimeSpan.Zero

        'If the audio file reader is not empty, check whether the playback time is past the total length, and clamp it once if it is.
        If AudioReader IsNot Nothing AndAlso AudioReader.TotalTime > TimeSpan.Zero AndAlso PlaybackTime > AudioReader.TotalTime Then
            PlaybackTime = AudioReader.TotalTime
        End If

        'The karaoke lyrics clock now starts from this match point.
        KaraokeLyricsPlaybackTime = PlaybackTime
        ' The baseline is zeroed first so a failed position read does not leave the previous
        ' track's byte count in place.
        KaraokeLyricsLastOutputPositionBytes = 0

        'If the audio output is not empty, attempt to get the correct output position in bytes.
        If AudioOutput IsNot Nothing Then
            Try
                KaraokeLyricsLastOutputPositionBytes = AudioOutput.GetPosition()
            Catch
            End Try
        End If

        'The clock has been initialised at this moment.
        KaraokeLyricsClockInitialised = True

        'Audience lyrics are immediately checked and updated to the current state.
        PublishAudienceLyrics()
    End Sub

    ''' <summary>
    ''' Clears the shared karaoke lyrics clock.
    ''' </summary>
    Private Sub ClearKaraokeLyricsPlaybackClock()
        ' After a clear, the next read re-anchors the clock to the reader's current time. Passing
        ' Nothing blanks the audience lyrics.
        KaraokeLyricsPlaybackTime = TimeSpan.Zero
        KaraokeLyricsLastOutputPositionBytes = 0
        KaraokeLyricsClockInitialised = False
        AudienceDisplay?.PublishLyrics(Nothing)
    End Sub

    ''' <summary>
    ''' Returns the live NAudio karaoke lyrics playback time.
    ''' </summary>
    Private Function GetCurrentKaraokeLyricsPlaybackTime() As TimeSpan
        ' With no reader loaded, the time is zero and the clock is left uninitialised.
        If AudioReader Is Nothing Then Return TimeSpan.Zero

        'If the lyrics clock has not been initialised yet, start from the current reader time.
        If Not KaraokeLyricsClockInitialised Then
            ' The clock initialises lazily from the reader's own position the first time it is
            ' read after a clear or a track load.
            ResetKaraokeLyricsPlaybackClock(AudioReader.CurrentTime)
        End If

        'If the audio output is empty, return the karaoke lyrics playback time.
        If AudioOutput Is Nothing Then Return KaraokeLyricsPlaybackTime

        'Track the new position up to the position in the sound file.
        Dim CurrentOutputPositionBytes As Long
        Dim AverageBytesPerSecond As Integer

        'Get the output position and byte rate.
        Try
            CurrentOutputPositionBytes = AudioOutput.GetPosition()
            AverageBytesPerSecond = AudioOutput.OutputWaveFormat.AverageBytesPerSecond
        Catch
            ' If the output cannot report its position or format, the last known time is returned
            ' unchanged.
            Return KaraokeLyricsPlaybackTime
        End Try

        'If the output position has gone backwards, resynchronise the last output position.
        If CurrentOutputPositionBytes < KaraokeLyricsLastOutputPositionBytes Then
            KaraokeLyricsLastOutputPositionBytes = CurrentOutputPositionBytes
            Return KaraokeLyricsPlaybackTime
        End If

        'Find the duration of the current part of the sound wave and establish a new playback time.
        Dim DeltaBytes As Long = CurrentOutputPositionBytes - KaraokeLyricsLastOutputPositionBytes
        KaraokeLyricsLastOutputPositionBytes = CurrentOutputPositionBytes

        If DeltaBytes > 0 AndAlso AverageBytesPerSecond > 0 Then
            ' Output bytes measure time as heard, and scaling by the tempo rate turns that into
            ' track time. For example, 88200 bytes at 176400 bytes per second is 0.5 s heard, and
            ' at a rate of 1.2 the lyrics clock advances 0.6 s.
            Dim PlayedSeconds As Double = DeltaBytes / AverageBytesPerSecond * GetCurrentTempoPlaybackRate()
            KaraokeLyricsPlaybackTime = KaraokeLyricsPlaybackTime.Add(TimeSpan.FromSeconds(PlayedSeconds))
        End If

        'If the playback time has moved past the total length of the sound wave, keep it inside the range.
        If AudioReader.TotalTime > TimeSpan.Zero AndAlso KaraokeLyricsPlaybackTime > AudioReader.TotalTime Then
            KaraokeLyricsPlaybackTime = AudioReader.TotalTime
        End If

        'Return the current playback time.
        Return KaraokeLyricsPlaybackTime
    End Function

    ' Playback position updates
    Private Sub tmrPosition_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrPosition.Tick
        'Lyrics timing has the most impact when audio playback is running, and shows a slight delay without correction if left alone.
        Dim TickStartedAt As Long = Stopwatch.GetTimestamp()
        Dim TickGapMilliseconds As Double = 0
        If IsKaraokePlaybackActive() Then
            'The gap between the last completed lyrics tick and the start of this tick may indicate a delay due to other work during the playback ticks.
            If LastLyricsTickTimestamp <> 0 Then
                ' This is only measured when a previous tick was recorded, so the first tick after
                ' playback starts reports a gap of 0.
                TickGapMilliseconds = TimeSpan.FromSeconds((TickStartedAt - LastLyricsTickTimestamp) / CDbl(Stopwatch.Frequency)).TotalMilliseconds
            End If
            LastLyricsTickTimestamp = TickStartedAt
        Else
            'Stop lyrics timing if playback is ceasing.
            LastLyricsTickTimestamp = 0
        End If

        'Update the position label less frequently than the timer ticks, to prevent flicker and reduce risk of delay.
        PositionLabelTickCount += 1
        ' The label is updated on every 12th tick only.
        If PositionLabelTickCount >= 12 Then
            PositionLabelTickCount = 0
            UpdatePositionLabel()
        End If

        'Check whether playback remains on track to reach beginning-of-track, end-of-track and fill quickly, and correct this if necessary.
        CheckKaraokeBoundaryPlaybackRules()
        ' This timestamp splits the logged tick time into boundary work and render-and-display
        ' work.
        Dim KaraokeBoundaryCompletedAt As Long = Stopwatch.GetTimestamp()
        EnsureMiniPlayerTickerTimerRunning()

        'Routine timing for video and audio.
        ' MP4
        If IsCurrentLoadedVideo() Then
            ' A video track uses its own synchronisation, and no CDG rendering is done on this
            ' path.
            SynchroniseMp4VideoToAudioClock(False)

            'MP3G
        ElseIf AudioReader IsNot Nothing AndAlso LyricsRenderer.HasTrack Then
            'Keep the shared CDG renderer synchronised with the NAudio playback time.
            If LyricsRenderer.RenderToTime(GetKaraokeLyricsRenderTime(GetCurrentKaraokeLyricsPlaybackTime())) Then
                ' The lyrics image is only refreshed when the render reports that it changed.
                RefreshLyricsImage()
            End If

            'Internal audience lyrics update.
            PublishAudienceLyrics()

            'Check for any lyrics delays and report them if requested.
            Dim CdgRenderCompletedAt As Long = Stopwatch.GetTimestamp()
            Dim CdgOperationMilliseconds As Double =
                TimeSpan.FromSeconds((CdgRenderCompletedAt - TickStartedAt) / CDbl(Stopwatch.Frequency)).TotalMilliseconds
            ' A delay is logged when the gap since the previous tick is at least 150 ms, or when
            ' this tick's work took at least 80 ms.
            If TickGapMilliseconds >= 150 OrElse CdgOperationMilliseconds >= 80 Then
                ' Logging is limited to once every 10 seconds. A timestamp of 0 means nothing has
                ' been logged yet.
                If LastLyricsDelayLogTimestamp = 0 OrElse
                   TimeSpan.FromSeconds((CdgRenderCompletedAt - LastLyricsDelayLogTimestamp) / CDbl(Stopwatch.Frequency)).TotalSeconds >= 10 Then
                    LastLyricsDelayLogTimestamp = CdgRenderCompletedAt
                    KaraPlayerDiagnosticsHelper.LogEvent(
                        $"Lyrics UI delay: TickGapMilliseconds={TickGapMilliseconds:F0}; TickWorkMilliseconds={CdgOperationMilliseconds:F0}; BoundaryMilliseconds={TimeSpan.FromSeconds((KaraokeBoundaryCompletedAt - TickStartedAt) / CDbl(Stopwatch.Frequency)).TotalMilliseconds:F0}; RenderAndDisplayMilliseconds={TimeSpan.FromSeconds((CdgRenderCompletedAt - KaraokeBoundaryCompletedAt) / CDbl(Stopwatch.Frequency)).TotalMilliseconds:F0}")
                End If
            End If
        End If
    End Sub

    Private Sub UpdatePositionLabel()
        If IsCurrentLoadedVideo() Then
            ' While the slider is being dragged, the label follows the slider, and the slider is
            ' not moved back to the playback position.
            If IsDraggingPlaybackPosition Then
                UpdatePositionLabelFromSlider()
                Exit Sub
            End If
            lblPosition.Text = CallFormatTime(GetCurrentVideoPosition()) & " / " & CallFormatTime(GetCurrentVideoDuration())
            UpdatePlaybackPositionSlider()
        Else
            If AudioReader Is Nothing Then
                lblPosition.Text = "00:00 / 00:00"
                UpdatePlaybackPositionSlider()
            Else
                If IsDraggingPlaybackPosition Then
                    UpdatePositionLabelFromSlider()
                    Exit Sub
                End If
                lblPosition.Text = CallFormatTime(AudioReader.CurrentTime) & " / " & CallFormatTime(AudioReader.TotalTime)
                UpdatePlaybackPositionSlider()
            End If
        End If
    End Sub

    Private Function CallFormatTime(ByVal TimeValue As TimeSpan) As String
        ' Only the minutes and seconds parts are shown, so a time of 1:02:03 is displayed as
        ' 02:03.
        Return TimeValue.ToString("mm\:ss")
    End Function
#End Region

#Region "Playback Lifecycle"
    Private Sub AudioOutput_PlaybackStopped(ByVal sender As Object, ByVal e As StoppedEventArgs)
        'Only react to the current output object.
        If Not ReferenceEquals(sender, AudioOutput) Then Exit Sub

        'The playback stopped event may be raised by a deliberate stop, or if playback has genuinely ceased.
        If IgnoreNextPlaybackStoppedEvent Then
            ' The flag is consumed by the one stop event it was set for.
            IgnoreNextPlaybackStoppedEvent = False
            Exit Sub
        End If

        'Ignore the event while the form is closing, or during a karaoke switch fade without an error.
        If IsDisposed OrElse Disposing Then Exit Sub
        ' A clean stop during a switch fade is expected and is handled by the switch itself. A
        ' stop with an error still goes on to end-of-playback handling.
        If KaraokeSwitchFadeActive AndAlso e.Exception Is Nothing Then Exit Sub

        ' End-of-playback handling is posted to the form's thread and runs after this handler
        ' returns.
        BeginInvoke(New Action(AddressOf HandleEndOfPlayback))
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once the karaoke output has stopped by itself: at the end of the
    ''' track, at the effective audio end, or after an audio error. The performance is completed,
    ''' which releases the audio and hands over to fill music and the next singer.
    ''' </summary>
    Private Sub HandleEndOfPlayback()
        If IsDisposed OrElse Disposing Then Exit Sub

        tmrPosition.Enabled = False
        tmrCdg.Enabled = False
        UpdatePositionLabel()
        cmdPlay.Enabled = True
        cmdPause.Enabled = False
        cmdRestart.Enabled = True
        cmdStop.Enabled = True
        If CurrentQueueEntryID > 0 Then
            CompleteCurrentPerformance(False)
        Else
            DisposeAudio()
        End If
        UpdateAudienceMainScreenButtonStates()
    End Sub

    ''' <summary>
    ''' Bytes played by the output, or Nothing when there is no output or its position cannot be
    ''' read without waiting.
    ''' </summary>
    Private Shared Function GetReliableOutputPositionBytes(Output As QuiescentWaveOutEvent) As Long?
        Dim PositionBytes As Long
        If Output Is Nothing OrElse Not Output.TryGetLyricsPosition(PositionBytes) Then Return Nothing
        Return PositionBytes
    End Function

    Private Sub DisposeAudio()
        ' The clock is cleared first so the audience screen goes blank before the reader and
        ' output are released.
        ClearKaraokeLyricsPlaybackClock()
        StopKaraokeAudioDetection()
        ResetKaraokeAudioBoundaryState()

        ' Local copies keep the old pipeline reachable for retirement after the fields are
        ' cleared.
        Dim audio_output_to_dispose As QuiescentWaveOutEvent = AudioOutput
        Dim audio_processing_stream_to_dispose As SoundTouchWaveStream = AudioProcessingStream
        Dim AudioReaderToDispose As AudioFileReader = AudioReader

        If audio_output_to_dispose IsNot Nothing Then
            ' The handler is detached before the pipeline is retired, so stopping the old output
            ' cannot start end-of-playback handling for a track that is being replaced.
            RemoveHandler audio_output_to_dispose.PlaybackStopped, AddressOf AudioOutput_PlaybackStopped
        End If

        ' The fields are cleared before retirement so ticks and callbacks see no pipeline, and
        ' PlaybackStopped from the old output fails the ReferenceEquals check.
        AudioOutput = Nothing
        AudioProcessingStream = Nothing
        AudioReader = Nothing
        KaraokeAudioMonitor = Nothing
        ' The one-shot flag is cleared so a pending ignore meant for the old output cannot swallow
        ' the first stop event of the next one.
        IgnoreNextPlaybackStoppedEvent = False

        QuiescentWaveOutEvent.RetirePipeline(
            audio_output_to_dispose,
            audio_processing_stream_to_dispose,
            AudioReaderToDispose)

        'Clean up video.
        StopPresenterVideoPlayer()
    End Sub
#End Region

#Region "Lyrics Display"
    Private Sub cmdTestCdg_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTestCdg.Click
        If Not LyricsRenderer.HasTrack Then
            frmKaraPlayerDialog.ShowWarning(Me, "CDG Test", "No CDG file has been loaded.", "OK")
            Exit Sub
        End If

        'Reset the lyrics renderer and redraw at 30 seconds.
        LyricsRenderer.Reset()
        Dim ImageChanged As Boolean = LyricsRenderer.RenderToTime(TimeSpan.FromSeconds(30))
        RefreshLyricsImage()

        'Report the render result.
        frmKaraPlayerDialog.ShowInformation(Me, "CDG Test",
            "CDG rendered to 30 seconds." & Environment.NewLine & Environment.NewLine &
            "Image changed: " & ImageChanged.ToString(), "OK")
    End Sub

    Private Sub RefreshLyricsImage()
        'Get the current CDG bitmap
        Dim CdgBitmap As Bitmap = LyricsRenderer.CreateBitmap()

        'Put the image on the owner.
        If picLyrics.Image Is Nothing Then picLyrics.Image = CdgBitmap Else picLyrics.Invalidate()

        'Refresh the audience display.
        If AudienceDisplay Is Nothing OrElse AudienceDisplay.IsDisposed Then Exit Sub
        PublishAudienceLyrics()
    End Sub

    ''' <summary>
    ''' Publish the shared CDG lyrics render to the internal audience screen.
    ''' </summary>
    Private Sub PublishAudienceLyrics()

        'Return if an audience screen is not enabled.
        Dim AudienceScreen As AudienceDisplayHost = AudienceDisplay
        ' A local copy keeps the check and the later calls on the same instance.
        If AudienceScreen Is Nothing OrElse AudienceScreen.IsDisposed Then Exit Sub

        'If there is nothing to display, publish a blank lyrics snapshot.
        If IsCurrentLoadedVideo() OrElse
        Not LyricsRenderer.HasTrack OrElse
        AudioReader Is Nothing OrElse
        AudioOutput Is Nothing OrElse
        Not KaraokeLyricsClockInitialised Then
            ' Video playback, a missing CDG track, a missing reader or output, or an uninitialised
            ' clock all publish a blank snapshot.
            AudienceScreen.PublishLyrics(Nothing)
            Exit Sub
        End If

        'Get a reliable position in bytes, using a local alias.
        Dim audio_output_local As QuiescentWaveOutEvent = AudioOutput
        ' The delegate captures the local output, not the AudioOutput field, so the snapshot keeps
        ' querying the output it was built from even after DisposeAudio sets the field to Nothing.
        Dim GetOutputPositionAction As Func(Of Long?) = Function() GetReliableOutputPositionBytes(audio_output_local)

        'Publish live lyrics.
        AudienceScreen.PublishLyrics(New AudienceLyricsSnapshot(
                LyricsRenderer.TrackBytes,
                GetOutputPositionAction,
                KaraokeLyricsLastOutputPositionBytes,
                KaraokeLyricsPlaybackTime,
                AudioReader.TotalTime,
                audio_output_local.OutputWaveFormat.AverageBytesPerSecond,
                GetCurrentTempoPlaybackRate(),
                0))
    End Sub
#End Region

    'Close the audience screen
    Private Sub CloseDedicatedAudience(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) _
    Handles Me.FormClosed
        AudienceDisplay?.Close()
        AudienceDisplay = Nothing
    End Sub

    ''' <summary>
    ''' Fades the current karaoke track out over 20 timer steps, then removes that performance and
    ''' starts the selected queue entry.
    ''' </summary>
    Private Sub BeginKaraokeSwitchFade(ByVal SelectedQueueEntryID As Integer, ByVal CurrentPlayingQueueEntryID As Integer)
        ' Both queue entry IDs must be positive, and a second request while a switch fade is
        ' running is ignored.
        If SelectedQueueEntryID <= 0 Then Exit Sub
        If CurrentPlayingQueueEntryID <= 0 Then Exit Sub
        If KaraokeSwitchFadeActive OrElse tmrKaraokeSwitchFade.Enabled Then Exit Sub

        Try
            'Stop the normal fade timer and remove it from the pending queue action flow.
            tmrFade.Enabled = False
            PendingFadeAction = FadeCompletionAction.None
            PendingKaraokeSwitchQueueEntryID = SelectedQueueEntryID
            PendingKaraokeSwitchCurrentQueueEntryID = CurrentPlayingQueueEntryID
            KaraokeSwitchFadeActive = True
            KaraokeSwitchFadeStepNumber = 0

            'Stop background detection immediately, but keep normal playback histories until after the fade.
            StopKaraokeAudioDetection()

            'Stop immediately, Fill does not fade.
            StopFillMusicImmediately()

            'Store the current volume levels for the active playback source.
            Dim HasMp3gPlayback As Boolean = Not IsCurrentLoadedVideo() AndAlso AudioOutput IsNot Nothing AndAlso AudioReader IsNot Nothing AndAlso AudioOutput.PlaybackState = PlaybackState.Playing
            Dim HasVideoPlayback As Boolean = IsCurrentLoadedVideo() AndAlso VideoAudioOutput IsNot Nothing AndAlso VideoAudioOutput.PlaybackState = PlaybackState.Playing

            ' Starting volumes are only captured for a source that is actually playing. A paused
            ' or stopped source does not trigger the fade.
            If HasMp3gPlayback Then
                KaraokeSwitchFadeStartingMp3gVolume = AudioReader.Volume
                If KaraokeSwitchFadeStartingMp3gVolume <= 0! Then KaraokeSwitchFadeStartingMp3gVolume = 1!
            End If

            If HasVideoPlayback Then
                KaraokeSwitchFadeStartingVideoVolume = VideoAudioOutput.Volume
                If KaraokeSwitchFadeStartingVideoVolume <= 0! Then KaraokeSwitchFadeStartingVideoVolume = 1!
            End If

            'The playback controls are disabled for the duration of the switch.
            cmdPlay.Enabled = False
            ' The playback controls stay disabled until the switch completes, so play or stop
            ' cannot interrupt the fade.
            cmdPause.Enabled = False
            cmdRestart.Enabled = False
            cmdStop.Enabled = False

            'Nothing is playing.
            If Not HasMp3gPlayback AndAlso Not HasVideoPlayback Then
                ' With nothing audible to fade, the switch happens at once.
                CompleteKaraokeSwitchFadeAction()
                Exit Sub
            End If

            'Start the karaoke switch fade timer.
            tmrKaraokeSwitchFade.Interval = KaraokeSwitchFadeTimerIntervalMilliseconds
            tmrKaraokeSwitchFade.Enabled = True

        Catch ex As Exception
            'Reset the switch state and report the problem in full for diagnosis.
            ResetKaraokeSwitchFadeState()
            frmKaraPlayerDialog.ShowError(Me, "Switch Karaoke Track",
                "KaraPlayer could not start the karaoke switch fade safely." & Environment.NewLine & Environment.NewLine &
                ex.Message, "OK")
        End Try
    End Sub

    Private Sub tmrKaraokeSwitchFade_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrKaraokeSwitchFade.Tick
        ' A tick that arrives after the switch state was reset only stops the timer.
        If Not KaraokeSwitchFadeActive Then
            tmrKaraokeSwitchFade.Enabled = False
            Exit Sub
        End If

        'Calculate the current volume scalar from the starting volume and the step number.
        KaraokeSwitchFadeStepNumber += 1
        ' The volume scalar is (20 - step) / 20, so step 1 gives 0.95, step 10 gives 0.5 and step
        ' 20 gives 0.
        Dim VolumeScalar As Single = CSng(KaraokeSwitchFadeTotalSteps - KaraokeSwitchFadeStepNumber) /
                                     CSng(KaraokeSwitchFadeTotalSteps)
        ' This is kept at 0 or above, since the step can only go past 20 if the timer fires again.
        If VolumeScalar < 0! Then VolumeScalar = 0!

        'Apply the scaled volume to each available output.
        Dim VolumeAppliedThisStep As Boolean = False

        If AudioReader IsNot Nothing Then
            AudioReader.Volume = KaraokeSwitchFadeStartingMp3gVolume * VolumeScalar
            VolumeAppliedThisStep = True
        End If

        If VideoAudioOutput IsNot Nothing Then
            VideoAudioOutput.Volume = KaraokeSwitchFadeStartingVideoVolume * VolumeScalar
            VolumeAppliedThisStep = True
        End If

        'The timer exits if all steps have been completed, or if playback volume can no longer be applied.
        If KaraokeSwitchFadeStepNumber >= KaraokeSwitchFadeTotalSteps OrElse Not VolumeAppliedThisStep Then
            ' The fade ends after the last step, or at once when neither the MP3G reader nor the
            ' video output is left to take the volume.
            tmrKaraokeSwitchFade.Enabled = False
            CompleteKaraokeSwitchFadeAction()
        End If
    End Sub

    Private Sub CompleteKaraokeSwitchFadeAction()
        'Keep these values because the pending fields are reset during the switch.
        Dim SelectedQueueEntryID As Integer = PendingKaraokeSwitchQueueEntryID
        Dim CurrentPlayingQueueEntryID As Integer = PendingKaraokeSwitchCurrentQueueEntryID

        Try
            tmrKaraokeSwitchFade.Enabled = False

            'The performance is removed from the queue, including its entire history, and the audio stops.
            'This detection needs to stop before, because the UI clear may run detection changes.
            StopKaraokeAudioDetection()

            ' Normal volume is restored before the clear, so no output is left at the faded level.
            If AudioReader IsNot Nothing Then AudioReader.Volume = GetKaraokePlaybackVolumeScalar()
            If VideoAudioOutput IsNot Nothing Then VideoAudioOutput.Volume = GetKaraokePlaybackVolumeScalar()

            ' The queue entry is removed in the database before the UI is cleared, so the queue
            ' refresh no longer lists it.
            DatabaseHelper.RemovePlayingQueueEntryAsWrongSong(CurrentShowID, CurrentPlayingQueueEntryID)

            'Refresh all the UI state, so the app does not use a cleared queue entry as the current performance.
            ClearCurrentPerformanceDisplayAndAudio()
            RefreshAudienceOutputState()

            'Select the queued entry and start it.
            ResetKaraokeSwitchFadeState()
            ' The switch state was reset just above, so KaraokeSwitchFadeActive is False before
            ' the new track starts and its PlaybackStopped events are no longer ignored.
            SelectQueueEntryByID(SelectedQueueEntryID)
            Dim CurrentSummary As DatabaseHelper.QueueEntrySummary = Nothing
            If grdSingerQueue IsNot Nothing AndAlso grdSingerQueue.CurrentRow IsNot Nothing Then
                CurrentSummary = TryCast(grdSingerQueue.CurrentRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)
            End If

            ' The switch stops if the selected entry vanished from the grid after the refresh, or
            ' if selecting it landed on another row.
            If CurrentSummary Is Nothing OrElse CurrentSummary.QueueEntryID <> SelectedQueueEntryID Then
                Throw New InvalidOperationException("The selected queued song is no longer available.")
            End If
            StartSelectedQueuedPerformance()

        Catch ex As Exception
            'If an error happens during switching, the final error is reported so the problem can be remedied.
            'No fallback playback resumes or stops because this is an unrecoverable error.
            If AudioReader IsNot Nothing Then AudioReader.Volume = GetKaraokePlaybackVolumeScalar()
            If VideoAudioOutput IsNot Nothing Then VideoAudioOutput.Volume = GetKaraokePlaybackVolumeScalar()
            ' The switch state is reset on failure too, so a later switch is not blocked by the
            ' re-entry guard.
            ResetKaraokeSwitchFadeState()
            ' Playback controls return while the previous track is still loaded, so it can be paused or stopped.
            If AudioReader IsNot Nothing OrElse VideoAudioOutput IsNot Nothing Then
                cmdPause.Enabled = True
                cmdRestart.Enabled = True
                cmdStop.Enabled = True
            End If
            UpdateQueueToolButtonStates()
            UpdateAudienceMainScreenButtonStates()

            frmKaraPlayerDialog.ShowError(Me, "Switch Karaoke Track",
                "KaraPlayer could not remove the current performance safely." & Environment.NewLine & Environment.NewLine &
                ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' The starting volumes return to 1, so a later fade never reuses this switch's levels.
    ''' </summary>
    Private Sub ResetKaraokeSwitchFadeState()
        tmrKaraokeSwitchFade.Enabled = False
        KaraokeSwitchFadeActive = False
        PendingKaraokeSwitchQueueEntryID = 0
        PendingKaraokeSwitchCurrentQueueEntryID = 0
        KaraokeSwitchFadeStartingMp3gVolume = 1!
        KaraokeSwitchFadeStartingVideoVolume = 1!
        KaraokeSwitchFadeStepNumber = 0
    End Sub

    ''' <summary>
    ''' Clears every field of the current performance and releases its audio and lyrics, so nothing
    ''' stale is treated as playing.
    ''' </summary>
    Private Sub ClearCurrentPerformanceDisplayAndAudio(Optional ByVal RefreshQueueAfterClear As Boolean = True)
        CurrentQueueEntryID = 0
        CurrentPerformanceStartedFromFirstActiveQueueEntry = False
        CurrentPerformanceTrackID = 0
        UpdateHoldFillButton()
        CurrentPerformanceSingerID = 0
        CurrentPerformanceSinger = ""
        CurrentPerformanceSong = ""
        CurrentPerformanceArtist = ""
        CurrentPerformanceDiscCode = ""
        CurrentPerformanceKeyChange = 0
        CurrentPerformanceTempoChange = 0

        ' Prevent older media events from changing fresh UI.
        DisposeAudio()

        SelectedMp3Path = ""
        SelectedCdgPath = ""

        ' Clear lyrics.
        LyricsRenderer.ClearTrack()
        RefreshLyricsImage()

        ' Reset playback controls.
        lblPosition.Text = "00:00 / 00:00"
        UpdatePlaybackPositionSlider()
        UpdateAudioAdjustmentDisplay()
        cmdPlay.Enabled = False
        cmdPause.Enabled = False
        cmdRestart.Enabled = False
        cmdStop.Enabled = False

        ' Business logic.
        UpdateCurrentPerformanceDisplay()
        ' Callers that pass False must refresh the queue and the button states themselves.
        If RefreshQueueAfterClear Then
            RefreshSingerQueue(0, "", 0)
            UpdateQueueToolButtonStates()
            UpdateAudienceMainScreenButtonStates()
        End If
    End Sub

    ''' <summary>
    ''' Prepare the first track for the seamless Fill handover, when it can be predicted safely.
    ''' </summary>
    Private Function RequestPreparedFill(ByVal path As String) As Task(Of PreparedFillTrack)

        ' The factory only runs when PreparedFill asks for it, and the preparation is tied to this
        ' path.
        Return PreparedFill.Request(
        path,
        Function() CreatePreparedFillTrack(path))
    End Function

    ''' <summary>
    ''' Runs off the UI thread: opens the track with its leading silence skipped and measures where
    ''' its audible end is, so the handover can start it at once.
    ''' </summary>
    Private Function CreatePreparedFillTrack(ByVal path As String) As PreparedFillTrack
        Dim Prepared As New PreparedFillTrack()
        Try
            Prepared.Reader = CreateFillMusicReaderWithLeadingSilenceSkip(path, Prepared.Provider)
            Prepared.EffectiveEnd = GetFillMusicEffectiveEndTime(path, Prepared.Reader.TotalTime)
        Catch
            Prepared.Dispose()
            Throw
        End Try
        Return Prepared
    End Function

    ''' <summary>
    ''' Prepare the next Fill handover when karaoke playback is active and no Fill Music is current.
    ''' Prepares playback from the next track early to increase the probability of a seamless handover.
    ''' </summary>
    Private Sub PrimeKaraokeFillHandover()
        ' Preparation only happens while karaoke is playing with Fill auto-start enabled, no Fill
        ' loaded and no handover already pending.
        If FillHandoverPending OrElse Not IsFillMusicAutoStartEnabled() OrElse Not IsKaraokePlaybackActive() OrElse IsFillMusicLoaded() Then Exit Sub

        Dim NextPath As String = GetNextQueuedFillMusicTrackPath()
        If String.IsNullOrWhiteSpace(NextPath) Then

            'Later queuing can change the next Fill track, so no current prepared track is kept.
            PreparedFill.Invalidate()
            Exit Sub
        End If
        ' The returned task is not awaited here. The prepared track is taken from PreparedFill at
        ' handover time.
        RequestPreparedFill(NextPath)
    End Sub

    ''' <summary>
    ''' Cancels the pending asynchronous Fill handover.  Any prepared state can be incorrect and may be reset.
    ''' </summary>
    Private Sub CancelPreparedFillHandover(Optional ByVal discardPreparation As Boolean = False)
        ' Any handover captured with an earlier generation no longer matches this value.
        FillHandoverGeneration += 1
        FillHandoverPending = False
        If discardPreparation Then PreparedFill.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns the single shared context menu with all of its previous items disposed and removed.
    ''' It is owned by components, so it is disposed with the form.
    ''' </summary>
    Private Function GetSingerQueueContextMenu() As ContextMenuStrip

        ' Reuse one ContextMenuStrip.
        If SingerQueueContextMenu Is Nothing Then SingerQueueContextMenu = New ContextMenuStrip(components)

        ' Clear old entries.
        While SingerQueueContextMenu.Items.Count > 0
            ' Disposing a ToolStripItem removes it from its owner's Items, so the count falls each
            ' pass. Items.Clear alone would leave the removed items undisposed.
            SingerQueueContextMenu.Items(0).Dispose()
        End While

        Return SingerQueueContextMenu
    End Function

    ''' <summary>
    ''' Return the first displayed active queue entry, including Non-Singer placeholder entries.
    ''' </summary>
    Private Function GetFirstActiveDisplayedQueueEntry() As DatabaseHelper.QueueEntrySummary

        'The display is not active if the singer queue is unavailable.
        If grdSingerQueue Is Nothing Then Return Nothing

        ' Rows are checked in display order. Rows not bound to a QueueEntrySummary are skipped.
        For Each Row As DataGridViewRow In grdSingerQueue.Rows
            Dim QueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(Row.DataBoundItem, DatabaseHelper.QueueEntrySummary)
            If QueueEntry IsNot Nothing AndAlso QueueEntry.IsActiveQueueEntry Then Return QueueEntry
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Return True if the queue entry has an assigned song that can be called.
    ''' False for Non-Singer placeholder entries.
    ''' </summary>
    Private Function QueueEntryHasAssignedSong(ByVal QueueEntry As DatabaseHelper.QueueEntrySummary) As Boolean

        'There is no assigned song if the queue entry is unavailable, or a Non-Singer or Collection placeholder.
        If QueueEntry Is Nothing Then Return False
        If QueueEntry.IsHoldingSeparator OrElse QueueEntry.IsSingerPlaceholder Then Return False

        ' A placeholder entry has no positive TrackID.
        If QueueEntry.TrackID <= 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Return True if the queue entry can be called or displayed as the next singer.
    ''' </summary>
    Private Function QueueEntryCanBeCalledOrDisplayedAsNextSinger(ByVal QueueEntry As DatabaseHelper.QueueEntrySummary) As Boolean

        'A next singer can only be shown if the entry is active and is a real singer entry rather than a placeholder.
        If QueueEntry Is Nothing Then Return False
        If QueueEntry.QueueEntryID <= 0 Then Return False
        If Not QueueEntry.IsActiveQueueEntry Then Return False
        Return QueueEntryHasAssignedSong(QueueEntry)
    End Function

    ''' <summary>
    ''' Return the first displayed queue entry that can be called or displayed as the next singer.
    ''' </summary>
    Private Function GetFirstCallableDisplayedQueueEntry() As DatabaseHelper.QueueEntrySummary

        'The display is empty if the singer queue is unavailable.
        If grdSingerQueue Is Nothing Then Return Nothing

        For Each Row As DataGridViewRow In grdSingerQueue.Rows
            Dim QueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(Row.DataBoundItem, DatabaseHelper.QueueEntrySummary)
            If QueueEntryCanBeCalledOrDisplayedAsNextSinger(QueueEntry) Then Return QueueEntry
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only show the next singer if the queue entry is the first active entry in the display.
    ''' </summary>
    Private Function GetAudienceMainScreenNextSingerQueueEntry() As DatabaseHelper.QueueEntrySummary

        ' Get the selected entry if one has been explicitly designated.
        Dim QueueEntry As DatabaseHelper.QueueEntrySummary = Nothing
        ' An explicitly chosen entry is looked up by ID, and it must still pass the same checks as
        ' an automatic pick.
        If AudienceMainScreenNextSingerQueueEntryID > 0 Then
            QueueEntry = GetDisplayedQueueEntryByID(AudienceMainScreenNextSingerQueueEntryID)

            'If there is no status yet on the audience screen, the first active entry is taken.
            ' This allows the next singer to appear automatically after a performance.
        Else
            QueueEntry = GetFirstActiveDisplayedQueueEntry()
        End If

        'A next singer cannot be displayed if it is not available or able to be called.
        If QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Return Nothing

        'Do not show a non-singer placeholder or collection placeholder.
        If Not QueueEntryCanBeCalledOrDisplayedAsNextSinger(QueueEntry) Then Return Nothing

        ' Cannot be shown if it is not at the front of the queue.
        If Not QueueEntryIsFirstActiveDisplayedQueueEntry(QueueEntry.QueueEntryID) Then Return Nothing

        ' Cannot be shown if it has been explicitly requested as a called status, but is not called.
        If AudienceMainScreenNextSingerRequiresCalledStatus AndAlso
           Not QueueEntry.IsCalled Then Return Nothing

        Return QueueEntry
    End Function

    ''' <summary>
    ''' Clear audience main screen from the next singer display, falling back to custom message or normal display mode.
    ''' </summary>
    Private Sub ClearAudienceMainScreenNextSingerDisplay()

        ' There may be something to clear if a message is being alternated with next singers.
        Dim ShouldRefresh As Boolean =
           AudienceMainScreenAlternatingActive OrElse
           CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.NextSinger

        ' Kill next singer alternating message, and reset current state.
        StopAudienceMainScreenNextSingerMessageAlternation(False)
        AudienceMainScreenNextSingerQueueEntryID = 0
        ' After a clear, an automatically chosen first entry must also be in called status before
        ' it is shown.
        AudienceMainScreenNextSingerRequiresCalledStatus = True
        If ShouldRefresh Then

            ' Display a message, or a normal screen.
            If String.IsNullOrWhiteSpace(CurrentAudienceMessage) Then
                CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.Normal
            Else
                CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage
            End If

            'Send the updates to the UI.
            RefreshAudienceOutputState()
            UpdateAudienceMainScreenButtonStates()
            UpdateAudienceTicker()
        End If
    End Sub

    ''' <summary>
    ''' Clear the audience main screen from the circumstances where it had needed a next singer but no longer qualifies.
    ''' </summary>
    Private Sub ReconcileAudienceMainScreenNextSingerDisplay()

        ' Only check if the display is likely to be a next singer or alternating.
        If AudienceMainScreenAlternatingActive OrElse
        CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.NextSinger Then

            ' Clear the next singer if qualifications are no longer met.
            If GetAudienceMainScreenNextSingerQueueEntry() Is Nothing Then ClearAudienceMainScreenNextSingerDisplay()
        End If
    End Sub

    ''' <summary>
    ''' Show the next singer on the audience screen for the queue entry if it qualifies.
    ''' </summary>
    Private Sub ShowNextSingerOnAudienceMainScreenForQueueEntry(
    ByVal QueueEntry As DatabaseHelper.QueueEntrySummary,
    ByVal RequiresCalledStatus As Boolean)

        'Do not change the audience screen if it is showing the current performance or nothing is selected.
        If IsKaraokePlaybackActive() Then Exit Sub
        ' The audience screen is not changed during karaoke playback, and an entry without a
        ' positive ID is ignored.
        If QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Exit Sub

        'Only show a next singer that has a song, is drawn from the active queue, and is at the current top of the queue.
        If Not QueueEntryCanBeCalledOrDisplayedAsNextSinger(QueueEntry) Then Exit Sub
        If Not QueueEntryIsFirstActiveDisplayedQueueEntry(QueueEntry.QueueEntryID) Then Exit Sub

        'Only call button and playback auto-status can ask for a called entry to be displayed.
        If RequiresCalledStatus AndAlso Not QueueEntry.IsCalled Then Exit Sub
        ' The entry and its called-status rule are stored so that
        ' ReconcileAudienceMainScreenNextSingerDisplay can re-check them after queue changes.
        AudienceMainScreenNextSingerQueueEntryID = QueueEntry.QueueEntryID
        AudienceMainScreenNextSingerRequiresCalledStatus = RequiresCalledStatus

        'If there is no custom message, show the next singer status immediately.
        If String.IsNullOrWhiteSpace(CurrentAudienceMessage) Then
            ' Without a custom message, any running alternation is stopped and the next singer is
            ' shown alone.
            StopAudienceMainScreenNextSingerMessageAlternation(False)
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.NextSinger
            RefreshAudienceOutputState()
            UpdateAudienceMainScreenButtonStates()
            UpdateAudienceTicker()
            Exit Sub
        End If

        'If there is a custom message, alternate the custom message with a "Next singer" message.
        StartAudienceMainScreenNextSingerMessageAlternation()
        UpdateAudienceTicker()
    End Sub

    ''' <summary>
    ''' Apply the complete customer-facing and online-Server state for one queue entry.
    ''' </summary>
    Private Sub ApplyQueueEntryCallLifecycle(
    ByVal QueueEntry As DatabaseHelper.QueueEntrySummary,
    ByVal CallStatus As String,
    ByVal PhoneStatus As String,
    ByVal ShowAsNextSinger As Boolean,
    Optional ByVal RepeatPhoneAlert As Boolean = False)

        'Queue entry call lifecycle changes are not available without a live show, and empty queue entry.
        If CurrentShowID <= 0 OrElse QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Exit Sub

        'Update the call status first.
        SetQueueEntryCallStatusInKernel(QueueEntry, CallStatus)

        'The online request is updated if the singer is using a phone.
        Dim RequestSummary As DatabaseHelper.OnlineRequestSummary =
            DatabaseHelper.GetOnlineRequestForQueueEntry(QueueEntry.QueueEntryID, QueueEntry.TrackID)

        'Singers who submit via the internet are sent a message to their phone.
        If RequestSummary IsNot Nothing AndAlso RequestSummary.RemoteRequestID > 0 AndAlso
           Not String.IsNullOrWhiteSpace(PhoneStatus) Then

            ' Send "UpNext" only once per request unless a repeat alert is asked for.
            Dim IsUpNextPhoneStatus As Boolean = String.Equals(PhoneStatus, "UpNext", StringComparison.OrdinalIgnoreCase)
            ' Statuses other than "UpNext" are always sent. "UpNext" is only sent again for the
            ' same request when a repeat alert is asked for.
            If Not IsUpNextPhoneStatus OrElse
            RepeatPhoneAlert OrElse
            RequestSummary.RemoteRequestID <> LastOnlineRequestUpNextRemoteRequestID Then
                QueueOnlineRequestServerStatusUpdate(RequestSummary.RemoteRequestID, PhoneStatus, RepeatPhoneAlert)
            End If

            ' Remember the current Up Next request, or forget it once its status moves on.
            If IsUpNextPhoneStatus Then
                ' The remembered request ID stops duplicate "UpNext" alerts. A later status for
                ' the same request clears it.
                LastOnlineRequestUpNextRemoteRequestID = RequestSummary.RemoteRequestID
            ElseIf RequestSummary.RemoteRequestID = LastOnlineRequestUpNextRemoteRequestID Then
                LastOnlineRequestUpNextRemoteRequestID = 0
            End If

        ElseIf String.Equals(PhoneStatus, "UpNext", StringComparison.OrdinalIgnoreCase) Then

            ' Without an online request, reset the remembered Up Next request so the next status is not blocked.
            LastOnlineRequestUpNextRemoteRequestID = 0
        End If

        'Show or clear the next singer on the audience main screen.
        If ShowAsNextSinger Then
            ' True means only an entry already in called status is shown.
            ShowNextSingerOnAudienceMainScreenForQueueEntry(QueueEntry, True)
        Else
            ClearAudienceMainScreenNextSingerForQueueEntry(QueueEntry)
        End If
    End Sub

    ''' <summary>
    ''' Reset a called or suppressed queue entry back to waiting after a replay request is cancelled, and update the phone status.
    ''' </summary>
    Private Sub ResetQueueEntryCallStateToWaitingAndNotifyPhone(ByVal QueueEntry As DatabaseHelper.QueueEntrySummary)

        'Nothing to reset without a live show or a valid queue entry.
        If CurrentShowID <= 0 OrElse QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Exit Sub

        'Only reset a real state.
        If Not (QueueEntry.IsCalled OrElse QueueEntry.IsCallSuppressed) Then Exit Sub
        ' The entry returns to "Waiting" with the phone status "Queued", and it is taken off the
        ' audience next-singer display.
        ApplyQueueEntryCallLifecycle(QueueEntry, "Waiting", "Queued", False)
    End Sub

    ''' <summary>
    ''' Reset accidentally active call states after a queue rebuild, ignoring the first active called entry.
    ''' </summary>
    Private Sub ReconcileNonTopActiveQueueEntryCallStates(ByVal ActiveQueueEntries As System.Collections.Generic.List(Of DatabaseHelper.QueueEntrySummary))
        ' With fewer than two active entries there is nothing below the top entry to reset.
        If CurrentShowID <= 0 OrElse ActiveQueueEntries Is Nothing OrElse ActiveQueueEntries.Count <= 1 Then Exit Sub

        ' The loop starts at index 1, so the top entry keeps its called or suppressed state.
        For Index = 1 To ActiveQueueEntries.Count - 1
            Dim QueueEntry As DatabaseHelper.QueueEntrySummary = ActiveQueueEntries(Index)
            If QueueEntry IsNot Nothing AndAlso QueueEntry.QueueEntryID > 0 AndAlso
            (QueueEntry.IsCalled OrElse QueueEntry.IsCallSuppressed) Then
                ResetQueueEntryCallStateToWaitingAndNotifyPhone(QueueEntry)
            End If
        Next
    End Sub

End Class

' Hands playback over between karaoke and fill music in the presenter form, with separate paths
' for a loaded video and for MP3+G audio. CheckKaraokeBoundaryPlaybackRules is the periodic entry
' point: while karaoke output is playing, it fades fill music out before karaoke audio starts and
' starts fill music once playback passes the detected karaoke audio end. Shared form flags
' (KaraokeBoundaryEndFillStarted, KaraokeBoundaryCompletionRequested, KaraokeVisualTailActive and
' the KaraokeToFillMp3Transition fields) stop each trigger from firing twice or overlapping
' another. Audio scans find where fill music first becomes audible and where karaoke goes quiet.
' The boundary threshold is loaded from a database setting, and changing it recomputes the active
' boundary.
Imports System.Data.Common
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms
Imports NAudio.Wave
Imports SoundTouch

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so its Tick can be bound with a Handles clause.
    ''' </summary>
    Private WithEvents tmrKaraokeBoundaryThresholdRefresh As System.Windows.Forms.Timer

    ''' <summary>
    ''' Recomputes the start and end boundaries of the karaoke now loaded after the volume threshold
    ''' changes. It does nothing once end fill has started, completion was requested or the visual
    ''' tail is running, so a handover already under way is not checked against a moved boundary.
    ''' </summary>
    Private Sub RefreshCurrentKaraokeAudioBoundaryForThresholdChange()
        If KaraokeBoundaryEndFillStarted OrElse KaraokeBoundaryCompletionRequested OrElse KaraokeVisualTailActive Then
            Exit Sub
        End If

        ' The source follows the loaded media: the video path with its audio reader's length, or
        ' the MP3 path with AudioReader's length. A missing reader leaves the length at zero, and
        ' the method then exits below.
        Dim CurrentKaraokeFilePath As String = ""
        Dim CurrentKaraokeTotalTime As TimeSpan = TimeSpan.Zero
        If IsCurrentLoadedVideo() Then
            CurrentKaraokeFilePath = SelectedVideoPath
            If VideoAudioReader IsNot Nothing Then
                CurrentKaraokeTotalTime = VideoAudioReader.TotalTime
            End If
        Else
            CurrentKaraokeFilePath = SelectedMp3Path
            If AudioReader IsNot Nothing Then
                CurrentKaraokeTotalTime = AudioReader.TotalTime
            End If
        End If

        If String.IsNullOrWhiteSpace(CurrentKaraokeFilePath) OrElse CurrentKaraokeTotalTime <= TimeSpan.Zero Then
            Exit Sub
        End If

        ' The start and end times are both overwritten, even when AnalysisSucceeded is False; the
        ' log records which case occurred.
        Dim ThresholdBoundary As KaraokeAudioBoundaryInfo = GetKaraokeAudioBoundaryInfo(CurrentKaraokeFilePath, CurrentKaraokeTotalTime)
        CurrentKaraokeAudioStartTime = ThresholdBoundary.AudioStartTime
        CurrentKaraokeAudioEndTime = ThresholdBoundary.AudioEndTime
        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill threshold changed; active boundary refreshed. Threshold=" & KaraokeAudioBoundaryThreshold.ToString("0.000000") & "; EndMilliseconds=" & CurrentKaraokeAudioEndTime.TotalMilliseconds.ToString("0") & "; AnalysisSucceeded=" & ThresholdBoundary.AnalysisSucceeded.ToString() & "; FilePath=" & CurrentKaraokeFilePath)
    End Sub

    ''' <summary>
    ''' Hold-button state and handover priming run on every call, even during a switch fade. The
    ''' start-fade and end-transition checks run only while the karaoke output is playing and
    ''' completion has not been requested. Only the MP3+G path also checks the effective audio end.
    ''' </summary>
    Private Sub CheckKaraokeBoundaryPlaybackRules()
        UpdateHoldFillButton()
        PrimeKaraokeFillHandover()
        If KaraokeSwitchFadeActive Then
            Exit Sub
        End If

        If IsCurrentLoadedVideo() Then
            If VideoAudioOutput IsNot Nothing AndAlso VideoAudioOutput.PlaybackState = PlaybackState.Playing AndAlso KaraokeBoundaryCompletionRequested = False Then
                CheckKaraokeStartFillMusicFade()
                CheckKaraokeToFillMp4TransitionFixedPoint()
            End If
        Else
            If AudioReader IsNot Nothing AndAlso AudioOutput IsNot Nothing AndAlso AudioOutput.PlaybackState = PlaybackState.Playing AndAlso KaraokeBoundaryCompletionRequested = False Then
                CheckKaraokeStartFillMusicFade()
                CheckKaraokeToFillMp3TransitionFixedPoint()
                CheckKaraokeEffectiveAudioEnd()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a fill track and returns its reader. The ByRef PlaybackProvider receives either that
    ''' reader or a wrapper that skips the leading silence, so the caller plays the provider and can
    ''' still read TotalTime and CurrentTime from the returned reader.
    ''' </summary>
    Private Function CreateFillMusicReaderWithLeadingSilenceSkip(ByVal FilePath As String, ByRef PlaybackProvider As IWaveProvider) As AudioFileReader
        ' Cleared first so the caller's variable is Nothing if the file check below throws.
        PlaybackProvider = Nothing

        ' An unusable path throws FileNotFoundException instead of returning Nothing.
        If IsUsableFillMusicFile(FilePath) = False Then
            Throw New FileNotFoundException("The selected Fill Music file could not be found.", FilePath)
        End If

        Dim SkipBytesToWrite As Long = 0
        Dim SkipMilliseconds As Double = 0

        ' Analysis uses its own reader, disposed by Using, so the playback reader opened later
        ' starts at position zero. Any exception here resets the skip to zero and playback starts
        ' at the very beginning.
        Try
            Using AnalyseReader As New AudioFileReader(FilePath)
                If AnalyseReader.TotalTime > TimeSpan.Zero Then
                    ' The scan covers whichever is shorter, the configured scan length or the
                    ' whole file.
                    Dim ScanWindow As TimeSpan = TimeSpan.FromMilliseconds(Math.Min(FillMusicLeadingSilenceScanMilliseconds, AnalyseReader.TotalTime.TotalMilliseconds))
                    Dim Channels As Integer = Math.Max(1, AnalyseReader.WaveFormat.Channels)
                    ' The buffer holds 20 ms of interleaved samples and never less than one frame.
                    ' Example: 44100 Hz stereo gives 44100*2*0.02 = 1764 samples, which is 882
                    ' frames or 20 ms.
                    Dim Buffer As Single() = New Single(Math.Max(Channels, CInt(AnalyseReader.WaveFormat.SampleRate * Channels * 0.02)) - 1) {}
                    Dim FirstAudibleWindowStart As TimeSpan = TimeSpan.Zero
                    Dim AudibleMilliseconds As Integer = 0

                    ' Reads one 20 ms buffer at a time until the scan window is passed or the
                    ' reader returns no samples.
                    Do While AnalyseReader.CurrentTime < ScanWindow
                        Dim WindowStart As TimeSpan = AnalyseReader.CurrentTime
                        Dim SamplesRead As Integer = AnalyseReader.Read(Buffer, 0, Buffer.Length)
                        If SamplesRead <= 0 Then Exit Do

                        ' Peak is the largest absolute sample value in the buffer.
                        Dim Peak As Single = 0!
                        For index As Integer = 0 To SamplesRead - 1
                            Dim ValueAbsolute As Single = Math.Abs(Buffer(index))
                            If ValueAbsolute > Peak Then
                                Peak = ValueAbsolute
                            End If
                        Next index

                        ' An audible buffer adds to a run of consecutive audible buffers. A quiet
                        ' buffer resets the run, so six audible buffers in a row (120 ms) are
                        ' needed.
                        If Peak >= FillMusicLeadingSilenceThreshold Then
                            If AudibleMilliseconds = 0 Then
                                FirstAudibleWindowStart = WindowStart
                            End If

                            ' Each scan buffer holds 20 ms of audio, so the run counter grows by
                            ' 20 for each audible buffer.
                            AudibleMilliseconds += 20
                            ' After 120 ms of audible audio, the skip point is the start of that
                            ' run minus 250 ms of pre-roll, clamped at zero. Example: a run
                            ' starting at 1.000 s skips to 0.750 s; a run starting at 0.100 s
                            ' gives -0.150 s, which becomes 0.
                            If AudibleMilliseconds >= 120 Then
                                Dim SkipTime As TimeSpan = FirstAudibleWindowStart - TimeSpan.FromMilliseconds(250)
                                If SkipTime < TimeSpan.Zero Then SkipTime = TimeSpan.Zero
                                ' A skip at or past the end would leave nothing to play, so it
                                ' falls back to no skip.
                                If SkipTime >= AnalyseReader.TotalTime Then SkipTime = TimeSpan.Zero

                                ' Time becomes bytes through AverageBytesPerSecond and is then cut
                                ' down to a whole block, so the skip lands on a frame boundary.
                                ' Example: 0.75 s of 44100 Hz stereo float (352800 bytes/s) is
                                ' 264600 bytes, already a multiple of the 8-byte block.
                                Dim RawBytesToSkip As Long = CLng(Math.Floor(SkipTime.TotalSeconds * AnalyseReader.WaveFormat.AverageBytesPerSecond))
                                Dim BlockAlign As Integer = Math.Max(1, AnalyseReader.WaveFormat.BlockAlign)
                                SkipBytesToWrite = Math.Max(0L, RawBytesToSkip)
                                SkipBytesToWrite -= SkipBytesToWrite Mod BlockAlign
                                SkipMilliseconds = SkipTime.TotalMilliseconds
                                Exit Do
                            End If
                        Else
                            ' A quiet buffer breaks the run, so sounds shorter than 120 ms do not
                            ' set the skip point.
                            FirstAudibleWindowStart = TimeSpan.Zero
                            AudibleMilliseconds = 0
                        End If
                    Loop
                End If
            End Using
        Catch Ex As Exception
            SkipBytesToWrite = 0
            SkipMilliseconds = 0
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: fill leading-silence analysis failed. Message=" & Ex.Message & "; FilePath=" & FilePath)
        End Try

        ' When no 120 ms run is found inside the scan window, SkipBytesToWrite stays 0 and the
        ' reader itself is the playback provider.
        Dim NewReader As New AudioFileReader(FilePath)
        PlaybackProvider = NewReader
        If SkipBytesToWrite > 0 Then
            PlaybackProvider = New LeadingSilenceSkipWaveProvider(NewReader, SkipBytesToWrite)
        End If
        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: fill leading-silence skip calculated. SkipMilliseconds=" & SkipMilliseconds.ToString("0") & "; BytesToSkip=" & SkipBytesToWrite.ToString() & "; FillTotalMilliseconds=" & NewReader.TotalTime.TotalMilliseconds.ToString("0") & "; ScanMilliseconds=" & FillMusicLeadingSilenceScanMilliseconds.ToString() & "; Threshold=" & FillMusicLeadingSilenceThreshold.ToString("0.000000") & "; RequiredAudibleMilliseconds=" & 120.ToString() & "; PreRollMilliseconds=" & 250.ToString() & "; FilePath=" & FilePath)
        Return NewReader
    End Function

    ''' <summary>
    ''' Returns the end of the last 100 ms block between WindowStart and WindowEnd whose RMS reaches
    ''' KaraokeAudioBoundaryThreshold, or TimeSpan.Zero if no block does. It moves the caller's
    ''' reader position.
    ''' </summary>
    Private Function GetLastAudibleTimeInKaraokeWindow(ByVal AnalyseReader As AudioFileReader, ByVal WindowStart As TimeSpan, ByVal WindowEnd As TimeSpan) As TimeSpan
        AnalyseReader.CurrentTime = WindowStart
        ' The buffer holds 100 ms of interleaved samples, with at least one frame.
        Dim Buffer As Single() = New Single(Math.Max(CInt(AnalyseReader.WaveFormat.SampleRate * AnalyseReader.WaveFormat.Channels * 0.1), AnalyseReader.WaveFormat.Channels) - 1) {}
        Dim LastAudibleTime As TimeSpan = TimeSpan.Zero

        Do While AnalyseReader.CurrentTime < WindowEnd
            Dim ReadStartTime As TimeSpan = AnalyseReader.CurrentTime
            Dim SecondsRemaining As Double = (WindowEnd - ReadStartTime).TotalSeconds
            If SecondsRemaining <= 0 Then Exit Do
            ' Near WindowEnd the read shrinks to the time left, rounded up and at least one frame,
            ' so the last block stops close to the window edge. Example: 30 ms left at 44100 Hz
            ' stereo reads ceil(0.03*88200) = 2646 samples.
            Dim SamplesToRead As Integer = Math.Min(Buffer.Length, Math.Max(AnalyseReader.WaveFormat.Channels, CInt(Math.Ceiling(SecondsRemaining * AnalyseReader.WaveFormat.SampleRate * AnalyseReader.WaveFormat.Channels))))
            Dim SamplesRead As Integer = AnalyseReader.Read(Buffer, 0, SamplesToRead)
            If SamplesRead <= 0 Then Exit Do

            Dim SumSquares As Double = 0
            For index As Integer = 0 To SamplesRead - 1
                Dim Value As Double = Buffer(index)
                SumSquares += Value * Value
            Next index

            ' RMS averages energy over the whole block, so a short click in an otherwise quiet
            ' block counts for less than it would as a peak.
            Dim Rms As Single = CSng(Math.Sqrt(SumSquares / Math.Max(1, SamplesRead)))
            If Rms >= KaraokeAudioBoundaryThreshold Then
                ' Records the end of the block, not its start: the block start plus the samples
                ' read divided by rate times channels. Example: 8820 samples at 44100 Hz stereo
                ' read from 180.0 s give 180.1 s. Later audible blocks overwrite this value, so
                ' the last one wins.
                LastAudibleTime = ReadStartTime + TimeSpan.FromSeconds(CDbl(SamplesRead) / (AnalyseReader.WaveFormat.SampleRate * AnalyseReader.WaveFormat.Channels))
            End If
        Loop

        Return LastAudibleTime
    End Function

    ''' <summary>
    ''' Video path: starts fill music once the video position reaches the karaoke audio end, or the
    ''' video duration when no end boundary is known. It proceeds only with auto-start on, no
    ''' crossfade, video audio playing, and either no fill loaded or an interrupted fill ready to
    ''' resume.
    ''' </summary>
    Private Sub CheckKaraokeToFillMp4TransitionFixedPoint()
        If KaraokeBoundaryEndFillStarted Then Exit Sub
        If IsCurrentLoadedVideo() = False Then Exit Sub
        If IsFillMusicAutoStartEnabled() = False Then Exit Sub

        Dim PrimaryFillIsInterruptedResume As Boolean = IsInterruptedFillMusicReadyForKaraokeTail()
        If IsFillMusicLoaded() AndAlso PrimaryFillIsInterruptedResume = False Then Exit Sub
        If FillMusicCrossfadeActive Then Exit Sub
        If VideoAudioReader Is Nothing OrElse VideoAudioOutput Is Nothing Then Exit Sub
        If VideoAudioOutput.PlaybackState <> PlaybackState.Playing Then Exit Sub

        Dim FillMusicFilePath As String = ""
        If PrimaryFillIsInterruptedResume = False Then
            FillMusicFilePath = GetNextQueuedFillMusicTrackPath()
            If IsUsableFillMusicFile(FillMusicFilePath) = False Then Exit Sub
        End If

        If PrimaryFillIsInterruptedResume AndAlso IsInterruptedFillMusicReadyForKaraokeTail() = False Then Exit Sub

        Dim BoundaryEndTime As TimeSpan = CurrentKaraokeAudioEndTime
        ' Without a detected end boundary, the trigger falls back to the full video duration.
        If BoundaryEndTime <= TimeSpan.Zero Then BoundaryEndTime = GetCurrentVideoDuration()
        If BoundaryEndTime <= TimeSpan.Zero Then Exit Sub
        If GetCurrentVideoPosition() < BoundaryEndTime Then Exit Sub

        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: MP4 transition trigger reached. PlaybackMilliseconds=" & GetCurrentVideoPosition().TotalMilliseconds.ToString("0") & "; TriggerEndMilliseconds=" & BoundaryEndTime.TotalMilliseconds.ToString("0") & "; BoundaryEndMilliseconds=" & CurrentKaraokeAudioEndTime.TotalMilliseconds.ToString("0") & "; VideoDurationMilliseconds=" & GetCurrentVideoDuration().TotalMilliseconds.ToString("0") & "; HasInterruptedFillMusicForTail=" & PrimaryFillIsInterruptedResume.ToString() & "; SelectedFillPath=" & FillMusicFilePath)
        ' An interrupted fill is tried first. If it cannot start the tail, the next queued track
        ' is fetched here, because the earlier fetch was skipped on this path.
        If PrimaryFillIsInterruptedResume Then
            If StartInterruptedFillMusicKaraokeTail(True) Then Exit Sub
            FillMusicFilePath = GetNextQueuedFillMusicTrackPath()
            If IsUsableFillMusicFile(FillMusicFilePath) = False Then Exit Sub
        End If

        StartKaraokeToFillMp4Transition(FillMusicFilePath)
    End Sub

    ''' <summary>
    ''' Delegates to StartPreparedKaraokeFill, the same call the MP3+G path ends in.
    ''' </summary>
    Private Sub StartKaraokeToFillMp4Transition(ByVal FillMusicFilePath As String)
        StartPreparedKaraokeFill(FillMusicFilePath)
    End Sub

    ''' <summary>
    ''' MP3+G path, with the same purpose as the video path. It also waits while a held fill blocks
    ''' it, refuses to run while a transition pipeline exists, and resets the quiet-trigger state
    ''' whenever playback is outside the final window or no usable fill exists.
    ''' </summary>
    Private Sub CheckKaraokeToFillMp3TransitionFixedPoint()
        ' A held fill blocks the transition until AudioReader reaches its total time.
        If IsCurrentFillHeld() AndAlso AudioReader IsNot Nothing AndAlso AudioReader.CurrentTime < AudioReader.TotalTime Then Exit Sub
        If KaraokeBoundaryEndFillStarted Then Exit Sub
        If KaraokeToFillMp3TransitionActive OrElse KaraokeToFillMp3TransitionOutput IsNot Nothing OrElse KaraokeToFillMp3TransitionReader IsNot Nothing Then Exit Sub
        If IsCurrentLoadedVideo() Then Exit Sub
        If IsFillMusicAutoStartEnabled() = False Then
            Exit Sub
        End If

        Dim PrimaryFillIsInterruptedResume As Boolean = IsInterruptedFillMusicReadyForKaraokeTail()
        If IsFillMusicLoaded() AndAlso PrimaryFillIsInterruptedResume = False Then
            Exit Sub
        End If
        If FillMusicCrossfadeActive Then Exit Sub
        If AudioReader Is Nothing OrElse AudioOutput Is Nothing Then Exit Sub
        If AudioOutput.PlaybackState <> PlaybackState.Playing Then Exit Sub

        Dim FillMusicFilePath As String = ""
        If PrimaryFillIsInterruptedResume = False Then
            FillMusicFilePath = GetNextQueuedFillMusicTrackPath()
            If IsUsableFillMusicFile(FillMusicFilePath) = False Then
                ResetKaraokeToFillMp3TransitionTriggerState()
                Exit Sub
            End If
        End If

        Dim BoundaryEndTime As TimeSpan = CurrentKaraokeAudioEndTime
        If BoundaryEndTime <= TimeSpan.Zero Then BoundaryEndTime = AudioReader.TotalTime
        If BoundaryEndTime <= TimeSpan.Zero Then
            ResetKaraokeToFillMp3TransitionTriggerState()
            Exit Sub
        End If
        ' The end window opens 30 s before the boundary, clamped at zero. Example: a boundary at
        ' 200 s opens the window at 170 s, and every check before that resets the trigger state. A
        ' song shorter than 30 s has its window start at zero.
        Dim EndWindowStartTime As TimeSpan = BoundaryEndTime - TimeSpan.FromMilliseconds(30000)
        If EndWindowStartTime < TimeSpan.Zero Then EndWindowStartTime = TimeSpan.Zero
        If AudioReader.CurrentTime < EndWindowStartTime Then
            ResetKaraokeToFillMp3TransitionTriggerState()
            Exit Sub
        End If
        ' Between the window start and the boundary the trigger state is kept, not reset; the
        ' transition starts only once playback reaches the boundary.
        If AudioReader.CurrentTime >= BoundaryEndTime Then

            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: MP3+G transition trigger reached. PlaybackMilliseconds=" & AudioReader.CurrentTime.TotalMilliseconds.ToString("0") & "; TriggerEndMilliseconds=" & BoundaryEndTime.TotalMilliseconds.ToString("0") & "; BoundaryEndMilliseconds=" & CurrentKaraokeAudioEndTime.TotalMilliseconds.ToString("0") & "; TotalMilliseconds=" & AudioReader.TotalTime.TotalMilliseconds.ToString("0") & "; EndWindowStartMilliseconds=" & EndWindowStartTime.TotalMilliseconds.ToString("0") & "; HasInterruptedFillMusicForTail=" & PrimaryFillIsInterruptedResume.ToString() & "; SelectedFillPath=" & FillMusicFilePath)
            If PrimaryFillIsInterruptedResume Then
                If StartInterruptedFillMusicKaraokeTail(True) Then Exit Sub
                FillMusicFilePath = GetNextQueuedFillMusicTrackPath()
                If IsUsableFillMusicFile(FillMusicFilePath) = False Then
                    ResetKaraokeToFillMp3TransitionTriggerState()
                    Exit Sub
                End If
            End If

            StartKaraokeToFillMp3Transition(FillMusicFilePath, "audio-end")
        End If
    End Sub

    ''' <summary>
    ''' TriggerReason is not passed on, and the call is the same one the video path makes.
    ''' </summary>
    Private Sub StartKaraokeToFillMp3Transition(ByVal FillMusicFilePath As String, Optional ByVal TriggerReason As String = "")
        StartPreparedKaraokeFill(FillMusicFilePath)
    End Sub

    ''' <summary>
    ''' Makes the transition pipeline (output, reader, monitor, path) the fill music pipeline. The
    ''' old fill is disposed first, then the transition fields are cleared, so a later
    ''' DisposeKaraokeToFillMp3Transition finds nothing to retire.
    ''' </summary>
    Private Sub PromoteKaraokeToFillMp3TransitionToFillMusic()
        If KaraokeToFillMp3TransitionOutput Is Nothing OrElse KaraokeToFillMp3TransitionReader Is Nothing Then
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: MP3+G transition promotion skipped because transition output/reader was missing.")
            Exit Sub
        End If

        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: MP3+G transition promotion starting. FillCurrentMilliseconds=" & KaraokeToFillMp3TransitionReader.CurrentTime.TotalMilliseconds.ToString("0") & "; FillTotalMilliseconds=" & KaraokeToFillMp3TransitionReader.TotalTime.TotalMilliseconds.ToString("0") & "; FillPath=" & KaraokeToFillMp3TransitionPath)

        ' The fade timer is stopped and its step reset before the swap, so fade stepping does not
        ' continue onto the new pipeline.
        tmrFillMusicFade.Enabled = False
        FillMusicFadeStepNumber = 0
        DisposeFillMusic()

        FillMusicOutput = KaraokeToFillMp3TransitionOutput
        FillMusicReader = KaraokeToFillMp3TransitionReader
        FillMusicAudioMonitor = KaraokeToFillMp3TransitionAudioMonitor
        CurrentFillMusicPath = KaraokeToFillMp3TransitionPath
        KaraokeToFillMp3TransitionOutput = Nothing
        KaraokeToFillMp3TransitionReader = Nothing
        KaraokeToFillMp3TransitionAudioMonitor = Nothing
        KaraokeToFillMp3TransitionPath = ""
        KaraokeToFillMp3TransitionActive = False

        ' The promoted output now reports its stop through the fill music handler, as any fill
        ' output does.
        AddHandler FillMusicOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped
        ' End detection, the next queued path and the promotion timestamp are all refreshed for
        ' the promoted track.
        CurrentFillMusicEffectiveEndTime = GetFillMusicEffectiveEndTime(CurrentFillMusicPath, FillMusicReader.TotalTime)
        FillMusicAutoStartArmed = True
        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()
        LastKaraokeToFillPromotionUtc = Date.UtcNow
        StartFillMusicStatusTimer()
        StartFillMusicEndDetection()
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()

        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: MP3+G transition promoted to fill music. CurrentFillMilliseconds=" & If(FillMusicReader IsNot Nothing, FillMusicReader.CurrentTime.TotalMilliseconds.ToString("0"), "0") & "; EffectiveEndMilliseconds=" & CurrentFillMusicEffectiveEndTime.TotalMilliseconds.ToString("0") & "; CurrentFillPath=" & CurrentFillMusicPath)
    End Sub

    ''' <summary>
    ''' The flag and fields are cleared before the pipeline is retired, so other code no longer sees
    ''' it as an active transition. Only the output and reader go to RetirePipeline; the monitor
    ''' reference is dropped.
    ''' </summary>
    Private Sub DisposeKaraokeToFillMp3Transition()
        KaraokeToFillMp3TransitionActive = False
        Dim OutputToDispose As QuiescentWaveOutEvent = KaraokeToFillMp3TransitionOutput
        Dim ReaderToDispose As AudioFileReader = KaraokeToFillMp3TransitionReader
        KaraokeToFillMp3TransitionOutput = Nothing
        KaraokeToFillMp3TransitionReader = Nothing
        KaraokeToFillMp3TransitionAudioMonitor = Nothing
        KaraokeToFillMp3TransitionPath = ""
        QuiescentWaveOutEvent.RetirePipeline(OutputToDispose, New IDisposable() {ReaderToDispose})
    End Sub

    ''' <summary>
    ''' Fits the fade into the wall-clock time left before karaoke audio starts: the media time left
    ''' divided by the tempo rate, minus a 1 s gap when more than 1 s remains, then clamped between
    ''' one timer interval and the configured duration. Example with 2000 ms configured: 3000 ms
    ''' left at rate 1.0 gives 2000; 1500 ms left gives 500; 3000 media ms at rate 1.25 gives 2400,
    ''' then 1400.
    ''' </summary>
    Private Function GetKaraokeStartFillFadeDuration(ByVal CurrentPlaybackTime As TimeSpan, ByVal KaraokeAudioStartTime As TimeSpan) As Integer
        If KaraokeAudioStartTime <= TimeSpan.Zero Then Return KaraokeStartFillFadeDurationMilliseconds
        Dim RemainingMilliseconds As Double = (KaraokeAudioStartTime - CurrentPlaybackTime).TotalMilliseconds / GetCurrentTempoPlaybackRate()
        ' Once the start time is reached or passed, the fade lasts one timer interval, and never
        ' less than 1 ms.
        If RemainingMilliseconds <= 0 Then Return Math.Max(1, tmrFillMusicFade.Interval)
        Dim FadeMilliseconds As Double = RemainingMilliseconds
        If RemainingMilliseconds > 1000 Then FadeMilliseconds = RemainingMilliseconds - 1000
        Return Math.Max(Math.Max(1, tmrFillMusicFade.Interval), Math.Min(KaraokeStartFillFadeDurationMilliseconds, CInt(Math.Floor(FadeMilliseconds))))
    End Function

    ''' <summary>
    ''' While a fill-to-karaoke envelope is scheduled and not complete, its clock advances on every
    ''' call, before the early exits and even after the fade has begun.
    ''' </summary>
    Private Sub CheckKaraokeStartFillMusicFade()
        If FillToKaraokeEnvelope.IsScheduled AndAlso FillToKaraokeEnvelope.IsComplete = False Then
            FillToKaraokeEnvelope.UpdateClock(CaptureFillTransitionClock())
        End If

        If KaraokeBoundaryFillFadeStarted Then Exit Sub
        If IsFillMusicPlaying() = False Then Exit Sub

        ' With intro fill disabled, or with no start boundary detected, the fade starts at once
        ' with the full configured duration.
        If IsFillMusicIntroFillEnabled() = False Then
            KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke fade starting immediately because intro fill is disabled.")
            BeginFillMusicFadeOutForKaraokeStart(KaraokeStartFillFadeDurationMilliseconds)
            KaraokeBoundaryFillFadeStarted = True
            Exit Sub
        End If

        If CurrentKaraokeAudioStartTime <= TimeSpan.Zero Then
            KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke fade starting immediately because no karaoke audio start boundary was detected.")
            BeginFillMusicFadeOutForKaraokeStart(KaraokeStartFillFadeDurationMilliseconds)
            KaraokeBoundaryFillFadeStarted = True
            Exit Sub
        End If

        Dim CurrentPlaybackTime As TimeSpan
        If IsCurrentLoadedVideo() Then
            CurrentPlaybackTime = GetCurrentVideoPosition()
        Else
            If AudioReader Is Nothing Then Exit Sub
            CurrentPlaybackTime = AudioReader.CurrentTime
        End If

        ' The early point is the gap plus the fade length before karaoke audio starts; the latest
        ' point is only the fade length before it. Example: start at 12 s with a 2000 ms fade
        ' gives an early point of 9 s and a latest point of 10 s. Before 9 s nothing happens and
        ' the next call checks again.
        Dim StartFadeRunsDuringGapMilliseconds As Integer = 1000
        Dim StartFadeEarlyWindow As TimeSpan = TimeSpan.FromMilliseconds(StartFadeRunsDuringGapMilliseconds + KaraokeStartFillFadeDurationMilliseconds)
        Dim EarlyFadeStartTime As TimeSpan = CurrentKaraokeAudioStartTime - StartFadeEarlyWindow
        If EarlyFadeStartTime < TimeSpan.Zero Then EarlyFadeStartTime = TimeSpan.Zero
        Dim LatestFadeStartTime As TimeSpan = CurrentKaraokeAudioStartTime - TimeSpan.FromMilliseconds(KaraokeStartFillFadeDurationMilliseconds)
        If LatestFadeStartTime < TimeSpan.Zero Then LatestFadeStartTime = TimeSpan.Zero

        ' Both branches take their length from GetKaraokeStartFillFadeDuration and set the started
        ' flag; only the log messages differ.
        If CurrentPlaybackTime >= LatestFadeStartTime Then
            Dim LateFadeDurationMilliseconds As Integer = GetKaraokeStartFillFadeDuration(CurrentPlaybackTime, CurrentKaraokeAudioStartTime)
            KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke fade starting at last safe point. PlaybackMilliseconds=" & CurrentPlaybackTime.TotalMilliseconds.ToString("0") & "; AudioStartMilliseconds=" & CurrentKaraokeAudioStartTime.TotalMilliseconds.ToString("0") & "; FadeMilliseconds=" & LateFadeDurationMilliseconds.ToString() & "; GapMilliseconds=" & StartFadeRunsDuringGapMilliseconds.ToString())
            BeginFillMusicFadeOutForKaraokeStart(LateFadeDurationMilliseconds)
            KaraokeBoundaryFillFadeStarted = True
        ElseIf CurrentPlaybackTime >= EarlyFadeStartTime Then
            KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke fade starting for configured gap. PlaybackMilliseconds=" & CurrentPlaybackTime.TotalMilliseconds.ToString("0") & "; AudioStartMilliseconds=" & CurrentKaraokeAudioStartTime.TotalMilliseconds.ToString("0") & "; FadeMilliseconds=" & KaraokeStartFillFadeDurationMilliseconds.ToString() & "; GapMilliseconds=" & StartFadeRunsDuringGapMilliseconds.ToString())
            BeginFillMusicFadeOutForKaraokeStart(GetKaraokeStartFillFadeDuration(CurrentPlaybackTime, CurrentKaraokeAudioStartTime))
            KaraokeBoundaryFillFadeStarted = True
        End If
    End Sub

    ''' <summary>
    ''' Completes the karaoke once playback passes the boundary end, adding no delay. It acts only
    ''' when that boundary falls before the file's total length and a usable fill track is queued,
    ''' though that track is not started here.
    ''' </summary>
    Private Sub CheckKaraokeEffectiveAudioEnd()
        If IsCurrentFillHeld() Then Exit Sub
        If CurrentKaraokeAudioEndTime <= TimeSpan.Zero OrElse AudioReader Is Nothing OrElse AudioReader.TotalTime <= TimeSpan.Zero Then Exit Sub
        If KaraokeVisualTailActive OrElse KaraokeToFillMp3TransitionActive OrElse KaraokeToFillMp3TransitionOutput IsNot Nothing OrElse KaraokeToFillMp3TransitionReader IsNot Nothing OrElse IsFillMusicAutoStartEnabled() = False Then Exit Sub

        Dim FillMusicFilePath As String = GetNextQueuedFillMusicTrackPath()
        If IsUsableFillMusicFile(FillMusicFilePath) = False Then Exit Sub

        Dim EffectiveEndTime As TimeSpan = CurrentKaraokeAudioEndTime + TimeSpan.FromMilliseconds(0)
        If EffectiveEndTime >= AudioReader.TotalTime Then Exit Sub
        If AudioReader.CurrentTime < EffectiveEndTime Then Exit Sub

        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: effective audio-end completion trigger reached. PlaybackMilliseconds=" & AudioReader.CurrentTime.TotalMilliseconds.ToString("0") & "; BoundaryEndMilliseconds=" & CurrentKaraokeAudioEndTime.TotalMilliseconds.ToString("0") & "; DelayMilliseconds=" & 0.ToString() & "; EffectiveCompletionMilliseconds=" & EffectiveEndTime.TotalMilliseconds.ToString("0") & "; TotalMilliseconds=" & AudioReader.TotalTime.TotalMilliseconds.ToString("0") & "; SelectedFillPath=" & FillMusicFilePath)
        CompleteKaraokeAtEffectiveAudioEnd()
    End Sub

    ''' <summary>
    ''' Sets the completion flag before stopping, so repeated checks cannot enter again. When an
    ''' output exists, completion waits for PlaybackStopped; otherwise the performance completes
    ''' directly. On an exception the flag is cleared so a later check can retry.
    ''' </summary>
    Private Sub CompleteKaraokeAtEffectiveAudioEnd()
        If KaraokeBoundaryCompletionRequested OrElse CurrentQueueEntryID <= 0 Then Exit Sub
        If KaraokeVisualTailActive OrElse KaraokeToFillMp3TransitionActive OrElse KaraokeToFillMp3TransitionOutput IsNot Nothing OrElse KaraokeToFillMp3TransitionReader IsNot Nothing Then Exit Sub

        KaraokeBoundaryCompletionRequested = True
        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: completing karaoke at effective audio end. QueueEntryID=" & CurrentQueueEntryID.ToString() & "; BoundaryEndMilliseconds=" & CurrentKaraokeAudioEndTime.TotalMilliseconds.ToString("0") & "; PlaybackMilliseconds=" & If(AudioReader Is Nothing, 0.0, AudioReader.CurrentTime.TotalMilliseconds).ToString("0"))
        StopKaraokeAudioDetection()

        Try
            If AudioOutput IsNot Nothing Then
                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: requesting karaoke output stop; performance completion will wait for PlaybackStopped. QueueEntryID=" & CurrentQueueEntryID.ToString())
                AudioOutput.Stop()
            Else
                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: no karaoke output exists at effective audio end; completing performance directly. QueueEntryID=" & CurrentQueueEntryID.ToString())
                CompleteCurrentPerformance(False)
            End If
        Catch Ex As Exception
            KaraokeBoundaryCompletionRequested = False
            KaraPlayerDiagnosticsHelper.LogHandledError("CompleteKaraokeAtEffectiveAudioEnd.Stop", Ex.ToString())
        End Try

        ' The position and CDG timers are disabled whenever the guards passed, whether or not the
        ' stop succeeded.
        tmrPosition.Enabled = False
        tmrCdg.Enabled = False
    End Sub

    ''' <summary>
    ''' Stops itself when there is no fill pipeline or the output has stopped. While paused it only
    ''' refreshes the status, and while playing it updates the time label.
    ''' </summary>
    Private Sub tmrFillMusicStatus_Tick(sender As Object, e As EventArgs) Handles tmrFillMusicStatus.Tick
        If FillMusicReader Is Nothing OrElse FillMusicOutput Is Nothing Then
            StopFillMusicStatusTimer()
            UpdateLiveFillMusicStatus()
            Exit Sub
        End If

        If FillMusicOutput.PlaybackState = PlaybackState.Stopped Then
            StopFillMusicStatusTimer()
            UpdateLiveFillMusicStatus()
            Exit Sub
        End If

        If FillMusicOutput.PlaybackState <> PlaybackState.Playing Then
            UpdateLiveFillMusicStatus()
            Exit Sub
        End If

        If lblLiveFillMusicTime IsNot Nothing Then
            lblLiveFillMusicTime.Text = "Time: " & GetFillMusicTimeDisplayText()
        End If
    End Sub

    ''' <summary>
    ''' Clears the quiet counter, the last monitor time and the monitor peak, so quiet-time tracking
    ''' starts fresh.
    ''' </summary>
    Private Sub ResetKaraokeToFillMp3TransitionTriggerState()
        KaraokeToFillMp3TransitionQuietMilliseconds = 0
        KaraokeToFillMp3TransitionLastMonitorTime = TimeSpan.Zero
        If KaraokeAudioMonitor IsNot Nothing Then KaraokeAudioMonitor.ResetPeak()
    End Sub

    ''' <summary>
    ''' Lyrics are drawn at the playback time unchanged.
    ''' </summary>
    Private Function GetKaraokeLyricsRenderTime(ByVal PlaybackTime As TimeSpan) As TimeSpan
        Return PlaybackTime
    End Function

    ''' <summary>
    ''' Reads the threshold as a whole percent. A value that does not parse uses the default, and
    ''' any value is clamped to the minimum and maximum before being divided by 100. Example: "15"
    ''' gives a threshold of 0.15.
    ''' </summary>
    Private Sub LoadKaraokeToFillVolumeThresholdSetting()
        Dim ThresholdText As String = DatabaseHelper.GetSettingValue(KaraokeToFillVolumeThresholdSettingName).Trim()
        Dim ThresholdPercent As Integer = DefaultKaraokeToFillVolumeThresholdPercent
        Dim ParsedThresholdPercent As Integer
        If Integer.TryParse(ThresholdText, ParsedThresholdPercent) Then
            ThresholdPercent = ParsedThresholdPercent
        End If
        ThresholdPercent = Math.Max(MinimumKaraokeToFillVolumeThresholdPercent, Math.Min(MaximumKaraokeToFillVolumeThresholdPercent, ThresholdPercent))
        KaraokeAudioBoundaryThreshold = CSng(ThresholdPercent / 100.0)
    End Sub

End Class

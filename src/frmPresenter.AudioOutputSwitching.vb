' Lets the operator move karaoke audio (MP3+G or MP4) and fill music between sound devices during
' a show, and play a short test tone on a chosen device. Device choices are stored as text keys,
' in memory or in saved settings, and resolved to NAudio device numbers each time an output is
' created. Switching a live pipeline reads its position, volume and pitch/tempo, retires the old
' output chain, builds a new one on the resolved device and seeks it back to that position. Volume
' sliders write the shared percent fields and push them straight into whichever readers and
' outputs exist.
Imports System.IO
Imports AxWMPLib
Imports NAudio.Wave
Imports SoundTouch.Net.NAudioSupport
Imports System.Threading
Imports WMPLib

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' ApplyPlaybackVolumeSettingsToActiveAudio checks both fade timers and leaves the fill
    ''' reader's volume alone while either runs, so moving a slider does not fight a fade in
    ''' progress.
    ''' </summary>
    Private WithEvents tmrFillMusicFade As System.Windows.Forms.Timer
    Private WithEvents tmrFillMusicFadeIn As System.Windows.Forms.Timer
    ''' <summary>
    ''' Re-enabled after an MP3+G device switch, whatever the play state.
    ''' </summary>
    Private WithEvents cmdRestart As System.Windows.Forms.Button

    ''' <summary>
    ''' Only one test may run at a time. The flag and the two test buttons are set here on the UI
    ''' thread and are cleared only through BeginInvoke when the worker finishes or fails.
    ''' </summary>
    Private Sub PlayAudioOutputTestTone(ByVal DeviceNumber As Integer, ByVal OutputName As String, ByVal Frequency As Double)
        If AudioOutputTestInProgress Then
            UpdateAudioOutputSettingsStatus("A test tone is already playing.")
            Return
        End If

        AudioOutputTestInProgress = True
        If cmdTestKaraokeAudioOutput IsNot Nothing Then cmdTestKaraokeAudioOutput.Enabled = False
        If cmdTestFillMusicAudioOutput IsNot Nothing Then cmdTestFillMusicAudioOutput.Enabled = False
        UpdateAudioOutputSettingsStatus("Playing " & OutputName & " test tone...")

        ' The tone plays on a worker thread so that the 50 ms polling wait does not freeze the
        ' form.
        Task.Run(Sub()
                     Dim OutputEvent As QuiescentWaveOutEvent = Nothing
                     Dim Monitor As KaraokeAudioMonitorWaveProvider = Nothing
                     Try
                         ' The raw bytes are 44.1 kHz, 16-bit stereo PCM, and the WaveFormat must
                         ' match the generator's arguments or the tone plays at the wrong pitch or
                         ' speed.
                         Dim Provider As IWaveProvider = New RawSourceWaveStream(
                             New IO.MemoryStream(GenerateAudioOutputTestToneBytes(44100, 2, Frequency, 1.2)),
                             New WaveFormat(44100, 16, 2))
                         Monitor = New KaraokeAudioMonitorWaveProvider(Provider)
                         OutputEvent = New QuiescentWaveOutEvent(AddressOf KaraPlayerDiagnosticsHelper.LogEvent) With {
                             .DeviceNumber = DeviceNumber
                         }
                         OutputEvent.Init(Monitor)
                         OutputEvent.Play()

                         ' Polls until the output leaves Playing, which happens once the 1.2 s
                         ' buffer runs out.
                         Do While OutputEvent.PlaybackState = PlaybackState.Playing
                             Thread.Sleep(50)
                         Loop

                         ' BeginInvoke on a disposed form throws, so the UI reset is skipped when
                         ' the form is closing.
                         If Not Me.IsDisposed AndAlso Not Me.Disposing Then
                             Me.BeginInvoke(New System.Action(Sub()
                                                                  AudioOutputTestInProgress = False
                                                                  If cmdTestKaraokeAudioOutput IsNot Nothing Then cmdTestKaraokeAudioOutput.Enabled = True
                                                                  If cmdTestFillMusicAudioOutput IsNot Nothing Then cmdTestFillMusicAudioOutput.Enabled = True
                                                                  UpdateAudioOutputSettingsStatus("")
                                                              End Sub))
                         End If
                     Catch ex As System.Exception
                         If Not Me.IsDisposed AndAlso Not Me.Disposing Then
                             Me.BeginInvoke(New System.Action(Sub()
                                                                  AudioOutputTestInProgress = False
                                                                  If cmdTestKaraokeAudioOutput IsNot Nothing Then cmdTestKaraokeAudioOutput.Enabled = True
                                                                  If cmdTestFillMusicAudioOutput IsNot Nothing Then cmdTestFillMusicAudioOutput.Enabled = True
                                                                  UpdateAudioOutputSettingsStatus("Audio output test could not play: " & ex.Message)
                                                              End Sub))
                         End If
                     Finally
                         ' Runs on success and on failure, so the output and monitor created here
                         ' never outlive the task. The monitor is not IDisposable, so a plain
                         ' conversion failed the cast and left the task faulted; TryCast gives Nothing.
                         QuiescentWaveOutEvent.RetirePipeline(OutputEvent, TryCast(Monitor, IDisposable))
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Builds interleaved 16-bit PCM. With 44100 Hz, 2 channels and 1.2 s, FrameCount is 52920 and
    ''' the buffer holds 52920 × 2 × 2 = 211680 bytes.
    ''' </summary>
    Private Function GenerateAudioOutputTestToneBytes(ByVal SampleRate As Integer,
                                                      ByVal ChannelCount As Integer,
                                                      ByVal Frequency As Double,
                                                      ByVal DurationSeconds As Double) As Byte()
        Dim FrameCount As Integer = CInt(SampleRate * DurationSeconds)
        Dim Bytes(FrameCount * ChannelCount * 2 - 1) As Byte
        Dim ByteIndex As Integer = 0
        ' 40 ms ramps (1764 frames at 44100 Hz) at each end avoid clicks when the tone starts and
        ' stops.
        Dim FadeSamples As Integer = CInt(SampleRate * 0.04)

        For FrameIndex As Integer = 0 To FrameCount - 1
            Dim Time As Double = FrameIndex / CDbl(SampleRate)
            Dim Gain As Double = 1.0
            If FrameIndex < FadeSamples Then
                Gain = FrameIndex / CDbl(FadeSamples)
            ElseIf FrameIndex > FrameCount - FadeSamples Then
                Gain = (FrameCount - FrameIndex) / CDbl(FadeSamples)
            End If
            Gain = Math.Max(0.0, Math.Min(1.0, Gain))

            ' The scaling by 0.25 peaks near 8192, a quarter of full scale, so the test is audible
            ' but not loud.
            Dim SampleValue As Short = CShort(Math.Sin(2 * Math.PI * Frequency * Time) * 32767 * 0.25 * Gain)
            ' BitConverter returns the machine's byte order, which is little-endian on Windows and
            ' matches the PCM layout NAudio expects.
            Dim SampleBytes() As Byte = BitConverter.GetBytes(SampleValue)
            ' The same sample goes to every channel, so the tone sounds centred.
            For ChannelIndex As Integer = 0 To ChannelCount - 1
                Bytes(ByteIndex) = SampleBytes(0)
                Bytes(ByteIndex + 1) = SampleBytes(1)
                ByteIndex += 2
            Next
        Next

        Return Bytes
    End Function

    ''' <summary>
    ''' The device number is resolved on every call, so each new karaoke output picks up the current
    ''' setting.
    ''' </summary>
    Private Function CreateKaraokeWaveOutEvent() As QuiescentWaveOutEvent
        Return New QuiescentWaveOutEvent(AddressOf KaraPlayerDiagnosticsHelper.LogEvent) With {
            .DeviceNumber = GetCurrentKaraokeAudioOutputDeviceNumber()
        }
    End Function

    ''' <summary>
    ''' Fill outputs also carry FillToKaraokeEnvelope, which karaoke outputs do not get.
    ''' </summary>
    Private Function CreateFillMusicWaveOutEvent() As QuiescentWaveOutEvent
        Return New QuiescentWaveOutEvent(AddressOf KaraPlayerDiagnosticsHelper.LogEvent) With {
            .FillEnvelope = FillToKaraokeEnvelope,
            .DeviceNumber = GetCurrentFillMusicAudioOutputDeviceNumber()
        }
    End Function

    ''' <summary>
    ''' Lookup order is the in-memory key, then the saved setting, then the default key. The default
    ''' key resolves to -1, which NAudio's WaveOut treats as the system default device.
    ''' Concatenating with an empty string turns Nothing into an empty string before Trim.
    ''' </summary>
    Private Function GetCurrentKaraokeAudioOutputDeviceNumber() As Integer
        Dim DeviceKey As String = (CurrentKaraokeAudioOutputDeviceKey & "").Trim()
        If String.IsNullOrWhiteSpace(DeviceKey) Then
            DeviceKey = DatabaseHelper.GetSettingValue(KaraokeAudioOutputDeviceSettingName).Trim()
        End If

        If String.IsNullOrWhiteSpace(DeviceKey) Then DeviceKey = AudioOutputDeviceDefaultKey
        Return ResolveAudioOutputDeviceNumberFromKey(DeviceKey, -1)
    End Function

    Private Function GetCurrentFillMusicAudioOutputDeviceNumber() As Integer
        Dim DeviceKey As String = (CurrentFillMusicAudioOutputDeviceKey & "").Trim()
        If String.IsNullOrWhiteSpace(DeviceKey) Then
            DeviceKey = DatabaseHelper.GetSettingValue(FillMusicAudioOutputDeviceSettingName).Trim()
        End If

        ' With nothing configured, fill music follows the karaoke device.
        If String.IsNullOrWhiteSpace(DeviceKey) Then DeviceKey = AudioOutputDeviceSameAsKaraokeKey

        ' The same-as-karaoke key is compared without regard to case and delegates to the karaoke
        ' lookup, so both outputs resolve to the same number.
        If String.Equals(DeviceKey, AudioOutputDeviceSameAsKaraokeKey, StringComparison.OrdinalIgnoreCase) Then
            Return GetCurrentKaraokeAudioOutputDeviceNumber()
        End If

        Return ResolveAudioOutputDeviceNumberFromKey(DeviceKey, -1)
    End Function

    ''' <summary>
    ''' Returns the fallback for a blank or default key. Otherwise it scans the WaveOut devices,
    ''' returns at once on an exact key match, and else returns the first device that
    ''' AudioOutputDeviceKeysMatch accepts. If neither matches, the fallback is returned.
    ''' </summary>
    Private Function ResolveAudioOutputDeviceNumberFromKey(ByVal DeviceKey As String, ByVal FallbackDeviceNumber As Integer) As Integer
        Dim TrimmedKey As String = (DeviceKey & "").Trim()
        If String.IsNullOrWhiteSpace(TrimmedKey) OrElse
           String.Equals(TrimmedKey, AudioOutputDeviceDefaultKey, StringComparison.OrdinalIgnoreCase) Then
            Return FallbackDeviceNumber
        End If

        ' A device whose key equals the saved key wins over an earlier one with the same name.
        Dim NameMatchedDeviceNumber As Integer = -1
        Try
            For I As Integer = 0 To WaveOut.DeviceCount - 1
                Dim Capabilities As WaveOutCapabilities = WaveOut.GetCapabilities(I)
                Dim ProductName As String = (Capabilities.ProductName & "").Trim()
                ' Devices with a blank product name get a synthetic name, so a key can still be
                ' built and compared for them.
                If String.IsNullOrWhiteSpace(ProductName) Then ProductName = "Audio output " & I.ToString()
                Dim CandidateKey As String = BuildAudioOutputDeviceKey(I, ProductName)
                If String.Equals(CandidateKey, TrimmedKey, StringComparison.OrdinalIgnoreCase) Then Return I
                If NameMatchedDeviceNumber < 0 AndAlso AudioOutputDeviceKeysMatch(CandidateKey, TrimmedKey) Then NameMatchedDeviceNumber = I
            Next
        Catch
        End Try

        If NameMatchedDeviceNumber >= 0 Then Return NameMatchedDeviceNumber
        Return FallbackDeviceNumber
    End Function

    ''' <summary>
    ''' Turns the tempo change percentage into a rate and clamps it to 0.5–2.0. For example, +25
    ''' gives 1.25, and −60 would give 0.4 but is raised to 0.5.
    ''' </summary>
    Private Function GetCurrentTempoPlaybackRate() As Double
        Dim PlaybackRate As Double = 1.0R + (CurrentPerformanceTempoChange / 100.0R)
        If PlaybackRate < 0.5R Then PlaybackRate = 0.5R
        If PlaybackRate > 2.0R Then PlaybackRate = 2.0R
        Return PlaybackRate
    End Function

    ''' <summary>
    ''' Applies the same rate to the presenter's video player and the audience display so both
    ''' videos stay in step with the tempo-shifted audio.
    ''' </summary>
    Private Sub ApplyCurrentMp4VideoPlaybackRate()
        If Not IsCurrentLoadedVideo() Then
            Return
        End If

        Dim PlaybackRate As Double = GetCurrentTempoPlaybackRate()
        Try
            If PresenterVideoPlayer IsNot Nothing Then
                ' The player is kept muted, because the MP4's sound is played through the separate
                ' VideoAudio pipeline built from the same file.
                PresenterVideoPlayer.settings.mute = True
                PresenterVideoPlayer.settings.rate = PlaybackRate
                PresenterVideoPlayer.settings.mute = True
            End If
        Catch
        End Try

        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
            AudienceDisplay.SetAudienceVideoPlaybackRate(PlaybackRate)
        End If
    End Sub

    ''' <summary>
    ''' The old references are copied and the fields cleared before retiring. The PlaybackStopped
    ''' handler is removed first, so the stop raised by retiring never reaches
    ''' VideoAudioOutput_PlaybackStopped, which would dispose again and click Stop.
    ''' </summary>
    Private Sub DisposeVideoAudio()
        ResetMp4RenderedAudioClock()

        Dim OldOutput As QuiescentWaveOutEvent = VideoAudioOutput
        Dim OldProcessingStream As SoundTouchWaveStream = VideoAudioProcessingStream
        Dim OldReader As AudioFileReader = VideoAudioReader

        If OldOutput IsNot Nothing Then RemoveHandler OldOutput.PlaybackStopped, AddressOf VideoAudioOutput_PlaybackStopped

        VideoAudioOutput = Nothing
        VideoAudioProcessingStream = Nothing
        VideoAudioReader = Nothing
        IgnoreNextVideoAudioStoppedEvent = False

        QuiescentWaveOutEvent.RetirePipeline(OldOutput, OldProcessingStream, OldReader)
    End Sub

    Private Function GetVideoAudioIsPlaying() As Boolean
        If VideoAudioOutput Is Nothing Then Return False
        Return VideoAudioOutput.PlaybackState = PlaybackState.Playing
    End Function

    ''' <summary>
    ''' Rebuilds reader, SoundTouch stream and output on the current karaoke device at the current
    ''' position. Any failure leaves all three fields Nothing rather than a half-built chain.
    ''' </summary>
    Private Sub RebuildVideoAudioPipelineAtCurrentPosition(ByVal ResumeAfterRebuild As Boolean)
        If String.IsNullOrWhiteSpace(SelectedVideoPath) OrElse Not File.Exists(SelectedVideoPath) Then
            DisposeVideoAudio()
            Throw New FileNotFoundException("The selected MP4 file could not be found while rebuilding the processed audio stream.", SelectedVideoPath)
        End If

        ' Position comes from the video player when there is one, and otherwise from the old
        ' reader. It must be read before DisposeVideoAudio clears the reader.
        Dim TargetPositionSeconds As Double = 0.0R
        Try
            If PresenterVideoPlayer IsNot Nothing Then
                TargetPositionSeconds = PresenterVideoPlayer.Ctlcontrols.currentPosition
            ElseIf VideoAudioReader IsNot Nothing Then
                TargetPositionSeconds = VideoAudioReader.CurrentTime.TotalSeconds
            End If
        Catch
        End Try

        DisposeVideoAudio()

        Try
            VideoAudioReader = New AudioFileReader(SelectedVideoPath)
            VideoAudioProcessingStream = New SoundTouchWaveStream(VideoAudioReader)
            ' Pitch and tempo are taken from the current performance values, so a rebuild keeps
            ' the key and tempo changes.
            VideoAudioProcessingStream.PitchSemiTones = CurrentPerformanceKeyChange
            VideoAudioProcessingStream.TempoChange = CurrentPerformanceTempoChange

            VideoAudioOutput = CreateKaraokeWaveOutEvent()
            AddHandler VideoAudioOutput.PlaybackStopped, AddressOf VideoAudioOutput_PlaybackStopped
            VideoAudioOutput.Init(VideoAudioProcessingStream)
            ' MP4 volume is applied on the output device, while the MP3+G path applies it on the
            ' reader.
            VideoAudioOutput.Volume = GetKaraokePlaybackVolumeScalar()

            ' Seeking happens after Init and before Play, so playback starts at the restored
            ' position.
            SeekVideoAudioToSeconds(TargetPositionSeconds)

            If ResumeAfterRebuild Then
                IgnoreNextVideoAudioStoppedEvent = False
                ' Play is reached only when resuming, and the ignore flag is cleared so a later
                ' genuine stop is handled.
                CancelQueuedTimingAnalysis()
                VideoAudioOutput.Play()
            End If
        Catch ex As Exception
            DisposeVideoAudio()
            Throw New InvalidOperationException("KaraPlayer could not rebuild the processed MP4 audio stream. The MP4 may use an audio codec this computer cannot decode, or the selected audio device may not be available.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the target into the file and moves the reader there. For a 180 s file, a target of
    ''' 200 s becomes 179.9 s.
    ''' </summary>
    Private Sub SeekVideoAudioToSeconds(ByVal TargetSeconds As Double)
        If VideoAudioReader Is Nothing Then
            Return
        End If

        If TargetSeconds < 0.0R Then TargetSeconds = 0.0R

        Try
            Dim TargetPosition As TimeSpan = TimeSpan.FromSeconds(TargetSeconds)
            If VideoAudioReader.TotalTime > TimeSpan.Zero AndAlso TargetPosition >= VideoAudioReader.TotalTime Then
                TargetPosition = VideoAudioReader.TotalTime.Subtract(TimeSpan.FromMilliseconds(100))
            End If
            If TargetPosition < TimeSpan.Zero Then TargetPosition = TimeSpan.Zero

            VideoAudioReader.CurrentTime = TargetPosition
            ' Flushing drops SoundTouch's buffered samples from the old position, so no stale
            ' audio plays after the jump.
            If VideoAudioProcessingStream IsNot Nothing Then VideoAudioProcessingStream.Flush()
            ' The rendered-audio clock is started from the clamped position, not the requested
            ' one.
            CaptureMp4RenderedAudioClock(TargetPosition.TotalSeconds)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if any of the four pipelines has both an output and a reader and is not
    ''' Stopped; Paused counts as live.
    ''' </summary>
    Private Function IsAudioOutputSwitchNeededForLivePlayback() As Boolean
        If AudioOutput IsNot Nothing AndAlso AudioReader IsNot Nothing AndAlso AudioOutput.PlaybackState <> PlaybackState.Stopped Then Return True
        If VideoAudioOutput IsNot Nothing AndAlso VideoAudioReader IsNot Nothing AndAlso VideoAudioOutput.PlaybackState <> PlaybackState.Stopped Then Return True
        If FillMusicOutput IsNot Nothing AndAlso FillMusicReader IsNot Nothing AndAlso FillMusicOutput.PlaybackState <> PlaybackState.Stopped Then Return True
        If IncomingFillMusicOutput IsNot Nothing AndAlso IncomingFillMusicReader IsNot Nothing AndAlso IncomingFillMusicOutput.PlaybackState <> PlaybackState.Stopped Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Only one karaoke pipeline is switched, chosen by whether a video is loaded. Each pipeline is
    ''' tried on its own, so a failing device does not block the others, and all messages are thrown
    ''' together as one exception, one per line.
    ''' </summary>
    Private Sub SwitchLiveAudioOutputsToSavedSettings()
        Dim Errors As New List(Of String)

        If IsCurrentLoadedVideo() Then
            If VideoAudioOutput IsNot Nothing AndAlso VideoAudioReader IsNot Nothing Then
                Try
                    SwitchCurrentVideoAudioOutputToSavedSettings()
                Catch ex As System.Exception
                    Errors.Add("MP4 karaoke audio: " & ex.Message)
                End Try
            End If
        Else
            If AudioOutput IsNot Nothing AndAlso AudioReader IsNot Nothing Then
                Try
                    SwitchCurrentMp3gAudioOutputToSavedSettings()
                Catch ex As System.Exception
                    Errors.Add("MP3+G karaoke audio: " & ex.Message)
                End Try
            End If
        End If

        If FillMusicOutput IsNot Nothing AndAlso FillMusicReader IsNot Nothing Then
            Try
                SwitchCurrentFillMusicOutputToSavedSettings()
            Catch ex As System.Exception
                Errors.Add("Fill music: " & ex.Message)
            End Try
        End If

        If IncomingFillMusicOutput IsNot Nothing AndAlso IncomingFillMusicReader IsNot Nothing Then
            Try
                SwitchIncomingFillMusicOutputToSavedSettings()
            Catch ex As System.Exception
                Errors.Add("Incoming fill music: " & ex.Message)
            End Try
        End If

        If Errors.Count > 0 Then
            Throw New InvalidOperationException(String.Join(Environment.NewLine, Errors))
        End If
    End Sub

    ''' <summary>
    ''' The new reader and SoundTouch stream are built before the old chain is retired, so a
    ''' file-open failure leaves the current pipeline playing untouched.
    ''' </summary>
    Private Sub SwitchCurrentMp3gAudioOutputToSavedSettings()
        If AudioReader Is Nothing OrElse AudioProcessingStream Is Nothing OrElse KaraokeAudioMonitor Is Nothing Then
            Return
        End If

        Dim WasPlaying As Boolean = AudioOutput IsNot Nothing AndAlso AudioOutput.PlaybackState = PlaybackState.Playing
        Dim WasPaused As Boolean = AudioOutput IsNot Nothing AndAlso AudioOutput.PlaybackState = PlaybackState.Paused
        Dim CurrentTime As TimeSpan = AudioReader.CurrentTime

        Dim NewReader As AudioFileReader = New AudioFileReader(AudioReader.FileName)
        NewReader.Volume = AudioReader.Volume

        Dim NewProcessingStream As SoundTouchWaveStream = Nothing
        Try
            NewProcessingStream = New SoundTouchWaveStream(NewReader)
            NewProcessingStream.PitchSemiTones = AudioProcessingStream.PitchSemiTones
            NewProcessingStream.TempoChange = AudioProcessingStream.TempoChange
        Catch
            ' Disposes the new reader when SoundTouch setup fails, so the failed attempt holds no
            ' file open.
            NewReader.Dispose()
            Throw
        End Try

        Dim OldOutput As QuiescentWaveOutEvent = AudioOutput
        If OldOutput IsNot Nothing Then RemoveHandler OldOutput.PlaybackStopped, AddressOf AudioOutput_PlaybackStopped
        ' The handler is removed before retiring, so the old output's stop does not reach
        ' AudioOutput_PlaybackStopped.
        QuiescentWaveOutEvent.RetirePipeline(OldOutput, AudioProcessingStream, AudioReader)

        AudioOutput = Nothing
        AudioReader = NewReader
        AudioProcessingStream = NewProcessingStream
        ' The monitor wraps the processing stream and the output plays the monitor. Chain: reader
        ' → SoundTouch → monitor → output.
        KaraokeAudioMonitor = New KaraokeAudioMonitorWaveProvider(AudioProcessingStream)

        ' Same clamp as SeekVideoAudioToSeconds: a position at or past the end moves to 100 ms
        ' before it.
        If AudioReader.TotalTime > TimeSpan.Zero AndAlso CurrentTime >= AudioReader.TotalTime Then
            CurrentTime = AudioReader.TotalTime.Subtract(TimeSpan.FromMilliseconds(100))
        End If
        If CurrentTime < TimeSpan.Zero Then CurrentTime = TimeSpan.Zero

        AudioReader.CurrentTime = CurrentTime
        AudioProcessingStream.Flush()
        KaraokeAudioMonitor.ResetPeak()

        AudioOutput = CreateKaraokeWaveOutEvent()
        AddHandler AudioOutput.PlaybackStopped, AddressOf AudioOutput_PlaybackStopped
        AudioOutput.Init(KaraokeAudioMonitor)
        ' The lyrics clock is restarted at the restored time, so the display follows the new
        ' output.
        ResetKaraokeLyricsPlaybackClock(CurrentTime)

        ' A paused pipeline is not resumed. The new output stays initialised but not playing, and
        ' the buttons below are set as for a pause.
        If WasPlaying Then
            IgnoreNextPlaybackStoppedEvent = False
            CancelQueuedTimingAnalysis()
            AudioOutput.Play()
        End If

        tmrPosition.Enabled = WasPlaying
        tmrCdg.Enabled = False
        cmdPlay.Enabled = Not WasPlaying
        cmdPause.Enabled = WasPlaying
        cmdRestart.Enabled = True
        cmdStop.Enabled = True
        If WasPaused Then
            cmdPlay.Enabled = True
            cmdPause.Enabled = False
        End If
        UpdatePositionLabel()

    End Sub

    Private Sub SwitchCurrentVideoAudioOutputToSavedSettings()
        If VideoAudioReader Is Nothing Then
            Return
        End If

        Dim WasPlaying As Boolean = False
        If VideoAudioOutput IsNot Nothing AndAlso VideoAudioOutput.PlaybackState = PlaybackState.Playing Then
            WasPlaying = True
        End If
        ' Counts as playing if either the audio output or the video player is playing, so the
        ' rebuilt audio resumes whenever the video is running.
        If PresenterVideoPlayer IsNot Nothing AndAlso PresenterVideoPlayer.playState = WMPPlayState.wmppsPlaying Then
            WasPlaying = True
        End If

        RebuildVideoAudioPipelineAtCurrentPosition(WasPlaying)
        UpdatePositionLabel()
    End Sub

    ''' <summary>
    ''' Fill music plays straight from the reader, without SoundTouch or a monitor. Volume is copied
    ''' from the old reader rather than the setting, so a level mid-fade is kept.
    ''' </summary>
    Private Sub SwitchCurrentFillMusicOutputToSavedSettings()
        If FillMusicReader Is Nothing Then Return

        Dim WasPlaying As Boolean = FillMusicOutput IsNot Nothing AndAlso
                                    FillMusicOutput.PlaybackState = PlaybackState.Playing
        Dim WasPaused As Boolean = FillMusicOutput IsNot Nothing AndAlso
                                   FillMusicOutput.PlaybackState = PlaybackState.Paused
        Dim CurrentTime As TimeSpan = FillMusicReader.CurrentTime
        Dim Volume As Single = FillMusicReader.Volume
        ' Opened before the old chain is retired, so an open failure leaves the current fill music
        ' as it was.
        Dim NewReader As New AudioFileReader(FillMusicReader.FileName)
        Dim OldOutput As QuiescentWaveOutEvent = FillMusicOutput
        If OldOutput IsNot Nothing Then RemoveHandler OldOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped
        QuiescentWaveOutEvent.RetirePipeline(OldOutput, FillMusicReader)

        FillMusicOutput = Nothing
        FillMusicReader = NewReader
        ' The monitor is cleared because the new output is initialised on the reader alone.
        FillMusicAudioMonitor = Nothing
        If FillMusicReader.TotalTime > TimeSpan.Zero AndAlso CurrentTime >= FillMusicReader.TotalTime Then
            CurrentTime = FillMusicReader.TotalTime.Subtract(TimeSpan.FromMilliseconds(100))
        End If
        If CurrentTime < TimeSpan.Zero Then CurrentTime = TimeSpan.Zero

        FillMusicReader.CurrentTime = CurrentTime
        FillMusicReader.Volume = Volume

        FillMusicOutput = CreateFillMusicWaveOutEvent()

        AddHandler FillMusicOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped
        FillMusicOutput.Init(FillMusicReader)

        ' A paused track is rebuilt but not played, and its status timer is stopped.
        If WasPlaying Then
            FillMusicOutput.Play()
            StartFillMusicStatusTimer()
        ElseIf WasPaused Then
            StopFillMusicStatusTimer()
        End If

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
    End Sub

    ''' <summary>
    ''' Follows the same steps as the current fill switch, for the track being brought in, without
    ''' touching buttons or status.
    ''' </summary>
    Private Sub SwitchIncomingFillMusicOutputToSavedSettings()
        If IncomingFillMusicReader Is Nothing Then Return

        Dim WasPlaying As Boolean = IncomingFillMusicOutput IsNot Nothing AndAlso
                                    IncomingFillMusicOutput.PlaybackState = PlaybackState.Playing
        Dim CurrentTime As TimeSpan = IncomingFillMusicReader.CurrentTime
        Dim Volume As Single = IncomingFillMusicReader.Volume
        Dim NewReader As New AudioFileReader(IncomingFillMusicReader.FileName)
        QuiescentWaveOutEvent.RetirePipeline(IncomingFillMusicOutput, IncomingFillMusicReader)

        IncomingFillMusicOutput = Nothing
        IncomingFillMusicReader = NewReader
        IncomingFillMusicAudioMonitor = Nothing
        If IncomingFillMusicReader.TotalTime > TimeSpan.Zero AndAlso CurrentTime >= IncomingFillMusicReader.TotalTime Then
            CurrentTime = IncomingFillMusicReader.TotalTime.Subtract(TimeSpan.FromMilliseconds(100))
        End If
        If CurrentTime < TimeSpan.Zero Then CurrentTime = TimeSpan.Zero

        IncomingFillMusicReader.CurrentTime = CurrentTime
        IncomingFillMusicReader.Volume = Volume

        IncomingFillMusicOutput = CreateFillMusicWaveOutEvent()
        IncomingFillMusicOutput.Init(IncomingFillMusicReader)

        If WasPlaying Then
            IncomingFillMusicOutput.Play()
        End If
    End Sub

    ''' <summary>
    ''' The ignore flag is consumed once. Only a stop that carries an exception tears the video
    ''' audio down and presses Stop, marshalled to the UI thread; a normal end is not acted on here.
    ''' </summary>
    Private Sub VideoAudioOutput_PlaybackStopped(sender As Object, e As StoppedEventArgs)
        If IgnoreNextVideoAudioStoppedEvent Then
            IgnoreNextVideoAudioStoppedEvent = False
            Return
        End If
        If Me.IsDisposed OrElse Me.Disposing Then Return
        If e.Exception IsNot Nothing Then
            BeginInvoke(New System.Action(Sub()
                                              DisposeVideoAudio()
                                              cmdStop.PerformClick()
                                          End Sub))
        End If
    End Sub

    Private Sub LoadPlaybackVolumeSettings()
        KaraokePlaybackVolumePercent = ReadPlaybackVolumePercent(KaraokePlaybackVolumeSettingName)
        FillMusicPlaybackVolumePercent = ReadPlaybackVolumePercent(FillMusicPlaybackVolumeSettingName)
    End Sub

    ''' <summary>
    ''' Missing or non-numeric values give 100 and others are clamped to 0–100. For example, "150"
    ''' gives 100 and "-5" gives 0.
    ''' </summary>
    Private Function ReadPlaybackVolumePercent(ByVal SettingName As String) As Integer
        Dim SavedValue As Integer
        If Not Integer.TryParse(DatabaseHelper.GetSettingValue(SettingName).Trim(), SavedValue) Then
            Return 100
        End If
        Return Math.Max(0, Math.Min(100, SavedValue))
    End Function

    Private Sub SavePlaybackVolumeSettings()
        DatabaseHelper.SaveSettingValue(KaraokePlaybackVolumeSettingName, KaraokePlaybackVolumePercent.ToString())
        DatabaseHelper.SaveSettingValue(FillMusicPlaybackVolumeSettingName, FillMusicPlaybackVolumePercent.ToString())
    End Sub

    ''' <summary>
    ''' 75 percent gives 0.75.
    ''' </summary>
    Private Function GetKaraokePlaybackVolumeScalar() As Single
        Return CSng(KaraokePlaybackVolumePercent / 100.0R)
    End Function

    Private Function GetFillMusicPlaybackVolumeScalar() As Single
        Return CSng(FillMusicPlaybackVolumePercent / 100.0R)
    End Function

    ''' <summary>
    ''' Each assignment has its own Try, so one failure does not stop the other volumes from being
    ''' applied.
    ''' </summary>
    Private Sub ApplyPlaybackVolumeSettingsToActiveAudio()
        Dim KaraokeVolume As Single = GetKaraokePlaybackVolumeScalar()
        Dim FillVolume As Single = GetFillMusicPlaybackVolumeScalar()

        Try
            If AudioReader IsNot Nothing Then AudioReader.Volume = KaraokeVolume
        Catch
        End Try

        Try
            If VideoAudioOutput IsNot Nothing Then VideoAudioOutput.Volume = KaraokeVolume
        Catch
        End Try

        Try
            If FillMusicReader IsNot Nothing AndAlso Not tmrFillMusicFade.Enabled AndAlso Not tmrFillMusicFadeIn.Enabled Then
                FillMusicReader.Volume = FillVolume
            End If
        Catch
        End Try

        Try
            ' The incoming fill track always gets the slider level, with no check on the fade
            ' timers.
            If IncomingFillMusicReader IsNot Nothing Then IncomingFillMusicReader.Volume = FillVolume
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds one slider row: a 150 px caption, a slider that fills the remaining width, and a 72
    ''' px percent label. The slider and label are stored in form fields so other code can reach
    ''' them.
    ''' </summary>
    Private Function BuildPlaybackVolumeRow(ByVal IsKaraokeVolume As Boolean) As TableLayoutPanel
        Dim RowPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        RowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        RowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        RowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))

        Dim LabelControl As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = If(IsKaraokeVolume, "Karaoke volume:", "Fill music volume:"),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        Dim TrackBarControl As New TrackBar With {
            .Dock = DockStyle.Fill,
            .Minimum = 0,
            .Maximum = 100,
            .SmallChange = 1,
            .LargeChange = 5,
            .TickFrequency = 10,
            .Value = If(IsKaraokeVolume, KaraokePlaybackVolumePercent, FillMusicPlaybackVolumePercent),
            .Margin = New Padding(0, 2, 8, 2)
        }

        Dim ValueLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = TrackBarControl.Value.ToString() & "%",
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0)
        }

        ' The lambda captures IsKaraokeVolume and ValueLabel, so each row updates only its own
        ' percent and label. Changes apply live but are not saved here.
        AddHandler TrackBarControl.ValueChanged, Sub()
                                                     Dim NewValue As Integer = TrackBarControl.Value
                                                     ValueLabel.Text = NewValue.ToString() & "%"
                                                     If IsKaraokeVolume Then
                                                         KaraokePlaybackVolumePercent = NewValue
                                                         ApplyPlaybackVolumeSettingsToActiveAudio()
                                                     Else
                                                         FillMusicPlaybackVolumePercent = NewValue
                                                         ApplyPlaybackVolumeSettingsToActiveAudio()
                                                     End If
                                                 End Sub

        If IsKaraokeVolume Then
            trkKaraokePlaybackVolume = TrackBarControl
            lblKaraokePlaybackVolumeValue = ValueLabel
        Else
            trkFillMusicPlaybackVolume = TrackBarControl
            lblFillMusicPlaybackVolumeValue = ValueLabel
        End If

        RowPanel.Controls.Add(LabelControl, 0, 0)
        RowPanel.Controls.Add(TrackBarControl, 1, 0)
        RowPanel.Controls.Add(ValueLabel, 2, 0)

        Return RowPanel
    End Function

    ''' <summary>
    ''' Opens the dialog that hosts the volume rows.
    ''' </summary>
    Private Sub cmdLiveVolumes_Click(sender As Object, e As EventArgs)
        ShowPlaybackVolumesDialog()
    End Sub

End Class

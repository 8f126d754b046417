' Prepares and plays MP4 karaoke tracks, muting the Windows Media Player video and playing the
' file's audio through NAudio and SoundTouch so key and tempo can change. Before playback, a file
' can be checked for a fragmented MP4 layout and remuxed with FFmpeg into a cache folder, which is
' later pruned by age and by total size. LoadVideoTrack must run before StartLoadedVideoPlayback,
' because it opens the player URL, the audio reader, the processing stream and the output device
' that playback and sync read. While playing, the video is seeked to follow a clock derived from
' how many audio bytes the output device has rendered. StopLoadedVideoImmediately and the
' media-ended event both stop the audio with a flag set so its PlaybackStopped event is ignored,
' then complete the current queue performance.
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports System.Windows.Forms
Imports Microsoft.Data.Sqlite
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports SoundTouch.Net.NAudioSupport
Imports AxWMPLib
Imports QRCoder

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Deletes cached remux files whose later of last-access and last-write time is at least the
    ''' maximum age, skipping the file about to be played. Each file is handled in its own Try, so a
    ''' locked or vanished file is skipped and the scan continues.
    ''' </summary>
    Private Sub DeleteOldMp4CompatibilityRemuxFiles(ByVal CacheFolder As String, ByVal PreserveFullPath As String, ByVal NowUtc As DateTime)
        Dim DeletedCount As Integer = 0

        For Each CachedFilePath In Directory.EnumerateFiles(CacheFolder, "*_karaplayer.mp4", SearchOption.TopDirectoryOnly)
            If PathsMatch(CachedFilePath, PreserveFullPath) Then Continue For

            Try
                Dim CachedFileInfo As New FileInfo(CachedFilePath)
                ' Using the later of the two times keeps a file that was recently played, even if
                ' it was written long ago.
                Dim FileAgeBasis As DateTime = If(CachedFileInfo.LastAccessTimeUtc > CachedFileInfo.LastWriteTimeUtc,
                                                  CachedFileInfo.LastAccessTimeUtc,
                                                  CachedFileInfo.LastWriteTimeUtc)

                If (NowUtc - FileAgeBasis).TotalDays < Mp4CompatibilityCacheMaxAgeDays Then
                    Continue For
                End If

                CachedFileInfo.Delete()
                DeletedCount += 1
            Catch
            End Try
        Next

        If DeletedCount > 0 Then
            KaraPlayerDiagnosticsHelper.LogEvent("MP4 compatibility cache cleanup removed " & DeletedCount.ToString() & " old cached remux file(s).")
        End If
    End Sub

    ''' <summary>
    ''' Trims the cache only once its total passes the maximum, then deletes until it is at or below
    ''' the lower target, so the cache does not trim again on every small growth.
    ''' </summary>
    Private Sub TrimMp4CompatibilityCacheSize(ByVal CacheFolder As String, ByVal PreserveFullPath As String)
        Dim CacheFiles As New List(Of FileInfo)()

        For Each CachedFilePath In Directory.EnumerateFiles(CacheFolder, "*_karaplayer.mp4", SearchOption.TopDirectoryOnly)
            If PathsMatch(CachedFilePath, PreserveFullPath) Then Continue For

            Try
                CacheFiles.Add(New FileInfo(CachedFilePath))
            Catch
            End Try
        Next

        ' The preserved file is counted toward the total but is never in the deletion list, so it
        ' alone can keep the total above the target.
        Dim PreservedFileSize As Long = 0
        If Not String.IsNullOrWhiteSpace(PreserveFullPath) Then
            Try
                If File.Exists(PreserveFullPath) Then
                    PreservedFileSize = New FileInfo(PreserveFullPath).Length
                End If
            Catch
            End Try
        End If

        Dim TotalCacheSize As Long = PreservedFileSize + CacheFiles.Sum(Function(Info) Info.Length)
        If TotalCacheSize <= Mp4CompatibilityCacheMaxBytes Then Return

        Dim DeletedCount As Integer = 0
        Dim DeletedBytes As Long = 0

        ' Oldest files go first, ranked by the later of access and write time. For example, files
        ' of 3, 2 and 4 units in that age order, with 9 units in total and a target of 5, lose the
        ' 3 and the 2 and keep the 4. A delete that throws leaves the total unchanged, so the next
        ' file is tried.
        For Each CacheFile In CacheFiles.OrderBy(Function(CacheFileA) If(CacheFileA.LastAccessTimeUtc > CacheFileA.LastWriteTimeUtc, CacheFileA.LastAccessTimeUtc, CacheFileA.LastWriteTimeUtc))
            If TotalCacheSize <= Mp4CompatibilityCacheTargetBytes Then
                Exit For
            End If

            Try
                Dim CacheFileSize As Long = CacheFile.Length
                CacheFile.Delete()
                TotalCacheSize -= CacheFileSize
                DeletedBytes += CacheFileSize
                DeletedCount += 1
            Catch
            End Try
        Next

        If DeletedCount > 0 Then
            KaraPlayerDiagnosticsHelper.LogEvent("MP4 compatibility cache cleanup trimmed " & DeletedCount.ToString() & " cached file(s), freeing " & FormatBytesForDiagnostics(DeletedBytes) & ".")
        End If
    End Sub

    ''' <summary>
    ''' Blank or null paths never match, so a blank preserve path preserves nothing. Full paths are
    ''' compared without regard to case, so "a\..\Song_karaplayer.mp4" matches "Song_karaplayer.mp4"
    ''' in the same folder.
    ''' </summary>
    Private Function PathsMatch(ByVal FirstPath As String, ByVal SecondPath As String) As Boolean
        If String.IsNullOrWhiteSpace(FirstPath) OrElse String.IsNullOrWhiteSpace(SecondPath) Then
            Return False
        End If

        Try
            Return String.Equals(Path.GetFullPath(FirstPath), Path.GetFullPath(SecondPath), StringComparison.OrdinalIgnoreCase)
        Catch
            ' GetFullPath throws on malformed paths, so the raw strings are compared instead.
            Return String.Equals(FirstPath, SecondPath, StringComparison.OrdinalIgnoreCase)
        End Try
    End Function

    ''' <summary>
    ''' Picks a unit for log text. For example, 5,242,880 bytes gives "5.0 MB" when it is below the
    ''' target size, and 512 gives "512 bytes". The gigabyte form starts at the cache target size,
    ''' not at one gigabyte.
    ''' </summary>
    Private Function FormatBytesForDiagnostics(ByVal ByteCount As Long) As String
        If ByteCount >= Mp4CompatibilityCacheTargetBytes Then
            Return (ByteCount / 1024.0 ^ 3).ToString("0.00") & " GB"
        ElseIf ByteCount >= 1048576 Then
            Return (ByteCount / 1048576.0).ToString("0.0") & " MB"
        Else
            Return ByteCount.ToString() & " bytes"
        End If
    End Function

    ''' <summary>
    ''' Walks the top-level MP4 boxes and returns True as soon as a "moof" box appears, which only
    ''' fragmented files have. Each box starts with a 4-byte big-endian size and a 4-byte type. For
    ''' example, size 32 and type "ftyp" move the scan 32 bytes ahead. Any read or seek failure
    ''' returns False.
    ''' </summary>
    Private Function Mp4UsesFragmentedContainer(ByVal VideoPath As String) As Boolean
        Try
            Using SourceStream As New FileStream(VideoPath, FileMode.Open, IO.FileAccess.Read, FileShare.ReadWrite)
                ' Stops when fewer than 8 bytes remain, because a box header cannot fit.
                While SourceStream.Position + 8 <= SourceStream.Length
                    Dim AtomStartPosition As Long = SourceStream.Position
                    Dim AtomLength As ULong = ReadMp4BigEndianUInt32(SourceStream)
                    Dim AtomTypeBytes(3) As Byte

                    If SourceStream.Read(AtomTypeBytes, 0, AtomTypeBytes.Length) <> AtomTypeBytes.Length Then
                        Return False
                    End If

                    Dim AtomType As String = System.Text.Encoding.ASCII.GetString(AtomTypeBytes)
                    Dim HeaderLength As ULong = 8
                    ' A size of 1 means a 64-bit size follows the type, which makes the header 16
                    ' bytes. A size of 0 means the box runs to the end of the file.
                    If AtomLength = 1 Then
                        AtomLength = ReadMp4BigEndianUInt64(SourceStream)
                        HeaderLength = 16
                    ElseIf AtomLength = 0 Then
                        AtomLength = CULng(SourceStream.Length - AtomStartPosition)
                    End If

                    ' The type is checked before the size, so a "moof" header is enough even if
                    ' its size is malformed.
                    If String.Equals(AtomType, "moof", StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If

                    ' A size no larger than its own header could not move the scan forward, so the
                    ' file is treated as not fragmented.
                    If AtomLength <= HeaderLength Then Return False

                    Dim NextAtomPosition As Long = AtomStartPosition + CLng(AtomLength)
                    ' A next position at or before this box, or past the end of the file, means a
                    ' corrupt size. Returning False here keeps the loop from spinning or seeking
                    ' past the data.
                    If NextAtomPosition <= AtomStartPosition OrElse NextAtomPosition > SourceStream.Length Then
                        Return False
                    End If

                    SourceStream.Position = NextAtomPosition
                End While
            End Using
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Builds the value most significant byte first, so bytes 00 00 01 00 give 256. A short read
    ''' returns 0, which the box walker reads as a box running to the end of the file.
    ''' </summary>
    Private Function ReadMp4BigEndianUInt32(ByVal Stream As IO.Stream) As UInteger
        Dim Bytes(3) As Byte
        If Stream.Read(Bytes, 0, Bytes.Length) <> Bytes.Length Then Return 0

        Return (CUInt(Bytes(0)) << 24) Or
               (CUInt(Bytes(1)) << 16) Or
               (CUInt(Bytes(2)) << 8) Or
               CUInt(Bytes(3))
    End Function

    ''' <summary>
    ''' Reads the high 32 bits and then the low 32 bits. For example, high 1 and low 0 give
    ''' 4,294,967,296.
    ''' </summary>
    Private Function ReadMp4BigEndianUInt64(ByVal Stream As IO.Stream) As ULong
        Dim HighPart As ULong = ReadMp4BigEndianUInt32(Stream)
        Dim LowPart As ULong = ReadMp4BigEndianUInt32(Stream)
        Return (HighPart << 32) Or LowPart
    End Function

    ''' <summary>
    ''' Names the cached copy after a hash of the lowercased full path, the length and the
    ''' last-write ticks. Editing or replacing the source therefore gives a new name instead of
    ''' reusing a stale remux.
    ''' </summary>
    Private Function BuildMp4CompatibilityCachePath(ByVal SourcePath As String, ByVal CacheFolder As String) As String
        Dim SourceFileInfo As New FileInfo(SourcePath)
        Dim SourceSignature As String = "v2|" & SourceFileInfo.FullName.ToLowerInvariant() & "|" &
                                        SourceFileInfo.Length.ToString() & "|" &
                                        SourceFileInfo.LastWriteTimeUtc.Ticks.ToString()
        Dim SourceHashBytes As Byte()
        Using SourceHasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            SourceHashBytes = SourceHasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(SourceSignature))
        End Using
        ' Keeps the first 16 hex characters, which are the first 8 hash bytes, to keep the file
        ' name short.
        Dim SourceHash As String = BitConverter.ToString(SourceHashBytes).Replace("-", "").ToLowerInvariant().Substring(0, 16)
        Dim SafeBaseName As String = Path.GetFileNameWithoutExtension(SourcePath)

        ' Characters the platform rejects in file names become underscores. Names over 80
        ' characters keep their first 80, so a 100-character title is shortened before the
        ' "_v2_<hash>_karaplayer.mp4" suffix is added.
        For Each InvalidCharacter In Path.GetInvalidFileNameChars()
            SafeBaseName = SafeBaseName.Replace(InvalidCharacter, "_"c)
        Next

        If SafeBaseName.Length > 80 Then SafeBaseName = SafeBaseName.Substring(0, 80)

        ' The "_karaplayer.mp4" ending is the pattern that both cleanup methods enumerate, so
        ' changing it would hide older copies from cleanup.
        Return Path.Combine(CacheFolder, SafeBaseName & "_v2_" & SourceHash & "_karaplayer.mp4")
    End Function

    Private Function FindFfmpegExecutable() As String
        Dim CandidatePaths As New List(Of String)
        CandidatePaths.Add(Path.Combine(AppContext.BaseDirectory, "ffmpeg.exe"))
        CandidatePaths.Add(Path.Combine(AppContext.BaseDirectory, "Tools", "ffmpeg.exe"))
        CandidatePaths.Add(Path.Combine(AppContext.BaseDirectory, "Tools", "ffmpeg", "bin", "ffmpeg.exe"))
        CandidatePaths.Add("C:\ffmpeg\bin\ffmpeg.exe")
        CandidatePaths.Add("C:\Program Files\ffmpeg\bin\ffmpeg.exe")
        CandidatePaths.Add("C:\Program Files\FFmpeg\bin\ffmpeg.exe")

        ' Local copies beside the application come first, then fixed install folders, then PATH,
        ' where Linux installs it as plain "ffmpeg". An empty string means FFmpeg was not found.
        For Each CandidatePath In CandidatePaths
            If File.Exists(CandidatePath) Then Return CandidatePath
        Next

        Dim PathValue As String = Environment.GetEnvironmentVariable("PATH")
        If Not String.IsNullOrWhiteSpace(PathValue) Then
            For Each PathFolder In PathValue.Split(Path.PathSeparator)
                If String.IsNullOrWhiteSpace(PathFolder) Then Continue For
                For Each ExecutableName In {"ffmpeg.exe", "ffmpeg"}
                    Dim CandidatePath As String = Path.Combine(PathFolder.Trim(), ExecutableName)
                    If File.Exists(CandidatePath) Then Return CandidatePath
                Next
            Next
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Copies every stream of the source into a new MP4 without re-encoding. It regenerates missing
    ''' timestamps, shifts negative timestamps to start at zero, moves the index to the front and
    ''' overwrites any existing target. It returns a failure message, or on a zero exit code the
    ''' error text if there is any, otherwise the standard output.
    ''' </summary>
    Private Function RunFfmpegMp4Remux(ByVal FfmpegPath As String, ByVal SourcePath As String, ByVal TargetPath As String) As String
        Dim ProcessStart As New ProcessStartInfo()
        ProcessStart.FileName = FfmpegPath
        ProcessStart.UseShellExecute = False
        ProcessStart.CreateNoWindow = True
        ProcessStart.RedirectStandardError = True
        ProcessStart.RedirectStandardOutput = True
        ProcessStart.ArgumentList.Add("-y")
        ProcessStart.ArgumentList.Add("-hide_banner")
        ProcessStart.ArgumentList.Add("-loglevel")
        ProcessStart.ArgumentList.Add("error")
        ProcessStart.ArgumentList.Add("-fflags")
        ProcessStart.ArgumentList.Add("+genpts")
        ProcessStart.ArgumentList.Add("-i")
        ProcessStart.ArgumentList.Add(SourcePath)
        ProcessStart.ArgumentList.Add("-map")
        ProcessStart.ArgumentList.Add("0")
        ProcessStart.ArgumentList.Add("-c")
        ProcessStart.ArgumentList.Add("copy")
        ProcessStart.ArgumentList.Add("-avoid_negative_ts")
        ProcessStart.ArgumentList.Add("make_zero")
        ProcessStart.ArgumentList.Add("-movflags")
        ProcessStart.ArgumentList.Add("+faststart")
        ProcessStart.ArgumentList.Add(TargetPath)

        ' Mono's Process.Start ignores ArgumentList, so each item is quoted into Arguments and
        ' the list is then emptied, as .NET refuses both together.
        ' Windows file names cannot hold quotes, so quoting alone is enough there. Elsewhere the
        ' library's backslash paths, which Mono's IO maps, become slashes for ffmpeg, and Mono
        ' splits the line like a shell, where a quote inside quotes needs a backslash.
        Dim QuoteArgument = Function(Argument As String) As String
                                If Path.DirectorySeparatorChar = "\"c Then Return """" & Argument & """"
                                Return """" & Argument.Replace("\", "/").Replace("""", "\""") & """"
                            End Function
        ' Each argument is wrapped in quotes, so a source path with spaces stays one argument.
        ProcessStart.Arguments = String.Join(" ", ProcessStart.ArgumentList.Select(QuoteArgument))
        ProcessStart.ArgumentList.Clear()

        ' Process.Start can return Nothing, for example when an existing process is reused, so
        ' that case is reported instead of being dereferenced.
        Using FfmpegProcess As Process = Process.Start(ProcessStart)
            If FfmpegProcess Is Nothing Then
                Return "FFmpeg could not be started."
            End If

            ' Waits at most 5 minutes. FFmpeg starts no child processes, so Kill() ends it all.
            If Not FfmpegProcess.WaitForExit(300000) Then
                Try
                    FfmpegProcess.Kill()
                Catch
                End Try
                Return "FFmpeg timed out while creating the compatible MP4 copy."
            End If

            Dim ErrorText As String = FfmpegProcess.StandardError.ReadToEnd()
            Dim OutputText As String = FfmpegProcess.StandardOutput.ReadToEnd()

            If FfmpegProcess.ExitCode <> 0 Then
                ' The non-zero exit code is reported with FFmpeg's error text, so the user sees
                ' why the remux failed.
                Return "FFmpeg exited with code " & FfmpegProcess.ExitCode.ToString() & "." & Environment.NewLine & Environment.NewLine & ErrorText
            End If

            Return If(String.IsNullOrWhiteSpace(ErrorText), OutputText, ErrorText)
        End Using
    End Function

    ''' <summary>
    ''' Any failure inside the outer Try, including the missing-file throw, leaves the form in a
    ''' no-track state with every transport button disabled, and shows one error dialog.
    ''' </summary>
    Private Sub LoadVideoTrack(ByVal VideoPath As String)
        Try
            ' The previous track's audio devices are released before any state changes, so two
            ' outputs never play at once.
            DisposeAudio()

            CurrentLoadedMediaType = "MP4"
            SelectedVideoPath = If(VideoPath, "").Trim()
            SelectedMp3Path = ""
            SelectedCdgPath = ""
            VideoPlaybackCompletionHandled = False
            LyricsRenderer.ClearTrack()
            RefreshLyricsImage()

            If String.IsNullOrWhiteSpace(SelectedVideoPath) OrElse Not File.Exists(SelectedVideoPath) Then
                Throw New FileNotFoundException("The selected MP4 file could not be found.", SelectedVideoPath)
            End If

            Dim OriginalVideoPath As String = SelectedVideoPath
            ' Playback may use a different file from the one selected, such as a remuxed copy.
            ' OriginalVideoPath keeps the user's file for the label and the dialog.
            SelectedVideoPath = ResolveMp4PlaybackPathForKaraPlayer(OriginalVideoPath)

            If Not String.IsNullOrWhiteSpace(CurrentMp4CompatibilityStatus) Then
                frmKaraPlayerDialog.ShowInformation(Me, "MP4 Compatibility Diagnostic", CurrentMp4CompatibilityStatus & Environment.NewLine & Environment.NewLine &
                      "Original file:" & Environment.NewLine & OriginalVideoPath & Environment.NewLine & Environment.NewLine &
                      "Playback file:" & Environment.NewLine & SelectedVideoPath, "OK")
            End If

            ShowPresenterVideo()

            If PresenterVideoPlayer Is Nothing Then
                Throw New InvalidOperationException("The presenter video player has not been created.")
            End If

            Try
                ' The video control only shows pictures. It is muted because the processed audio
                ' is played separately, and it is stopped so it stays loaded but paused at the
                ' start.
                PresenterVideoPlayer.URL = SelectedVideoPath
                PresenterVideoPlayer.settings.mute = True
                PresenterVideoPlayer.Ctlcontrols.stop()
            Catch ex As Exception
                Throw New InvalidOperationException("Windows Media Player could not load the MP4 video stream. The file may use a video codec that this computer cannot play.", ex)
            End Try

            Try
                ' Audio is read from the same playback file and passed through SoundTouch before
                ' the output device, which lets the key and tempo change without touching the
                ' video.
                VideoAudioReader = New AudioFileReader(SelectedVideoPath)
                VideoAudioProcessingStream = New SoundTouchWaveStream(VideoAudioReader)
                VideoAudioOutput = CreateKaraokeWaveOutEvent()
                AddHandler VideoAudioOutput.PlaybackStopped, AddressOf VideoAudioOutput_PlaybackStopped
                VideoAudioOutput.Init(VideoAudioProcessingStream)
                VideoAudioOutput.Volume = GetKaraokePlaybackVolumeScalar()
                ' Anchors the rendered-audio clock at the reader's start position against the
                ' device's current byte count, before any audio has played.
                CaptureMp4RenderedAudioClock(VideoAudioReader.CurrentTime.TotalSeconds)
            Catch ex As Exception
                Throw New InvalidOperationException("KaraPlayer could not open the MP4 audio stream for key/tempo processing. The file may use an audio codec that this computer cannot read.", ex)
            End Try

            ApplyCurrentAudioAdjustments()
            ResetMp4VideoSyncClock()

            ' The compatibility status is shown in brackets after the file name, with its "MP4
            ' compatibility: " prefix removed.
            lblTrack.Text = "MP4 selected: " & System.IO.Path.GetFileName(OriginalVideoPath) & If(String.IsNullOrWhiteSpace(CurrentMp4CompatibilityStatus), "", " (" & CurrentMp4CompatibilityStatus.Replace("MP4 compatibility: ", "") & ")")
            lblPosition.Text = "00:00 / 00:00"
            UpdatePlaybackPositionSlider()
            UpdateAudioAdjustmentDisplay()
            cmdPlay.Enabled = True
            cmdPause.Enabled = False
            cmdRestart.Enabled = True
            cmdStop.Enabled = True
        Catch ex As Exception
            StopPresenterVideoPlayer()
            CurrentLoadedMediaType = "MP3G"
            lblTrack.Text = "The selected MP4 track could not be loaded."
            lblPosition.Text = "00:00 / 00:00"
            cmdPlay.Enabled = False
            cmdPause.Enabled = False
            cmdRestart.Enabled = False
            cmdStop.Enabled = False
            UpdateAudioAdjustmentDisplay()
            frmKaraPlayerDialog.ShowError(Me, "MP4 Load Error", "The selected MP4 track could not be loaded." & Environment.NewLine & Environment.NewLine &
                      "File: " & If(String.IsNullOrWhiteSpace(VideoPath), "(no file path)", VideoPath) & Environment.NewLine & Environment.NewLine &
                      ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no player, path or file is present. It works both for a fresh start and
    ''' for resuming after a manual fill-music pause, and some steps depend on which of the two it
    ''' is.
    ''' </summary>
    Private Sub StartLoadedVideoPlayback()
        If PresenterVideoPlayer Is Nothing OrElse String.IsNullOrWhiteSpace(SelectedVideoPath) OrElse Not File.Exists(SelectedVideoPath) Then Return

        Dim StartingManualFillPause As Boolean = IsKaraokePausedForManualFillMusic()
        Dim StartFillAlreadyFading As Boolean

        ' Audio boundaries are looked up only once per load, while the end time is still zero, and
        ' never when resuming from a manual fill pause.
        If Not StartingManualFillPause AndAlso CurrentKaraokeAudioEndTime <= TimeSpan.Zero AndAlso VideoAudioReader IsNot Nothing Then
            Dim BoundaryInfo As KaraokeAudioBoundaryInfo = GetKaraokeAudioBoundaryInfo(SelectedVideoPath, VideoAudioReader.TotalTime)
            CurrentKaraokeAudioStartTime = BoundaryInfo.AudioStartTime
            CurrentKaraokeAudioEndTime = BoundaryInfo.AudioEndTime
        End If

        ' A karaoke-to-fill transition that is running, or is still holding its output or reader,
        ' counts as a fade that has already happened for this start.
        StartFillAlreadyFading = KaraokeToFillMp3TransitionActive OrElse KaraokeToFillMp3TransitionOutput IsNot Nothing OrElse KaraokeToFillMp3TransitionReader IsNot Nothing

        If Not StartingManualFillPause Then
            KaraokeBoundaryFillFadeStarted = False
            KaraokeBoundaryEndFillStarted = False
            KaraokeBoundaryCompletionRequested = False
            KaraokeVisualTailActive = False
            If StartFillAlreadyFading Then
                StopFillMusicImmediately()
                KaraokeBoundaryFillFadeStarted = True
            End If
        End If

        ' Resuming from a manual fill pause stops any fill music at once, rather than fading it
        ' under the karaoke.
        If StartingManualFillPause AndAlso (IsFillMusicPlaying() OrElse IsFillMusicLoaded() OrElse FillMusicCrossfadeActive) Then
            StopFillMusicImmediately()
            KaraokeBoundaryFillFadeStarted = True
        End If

        ' With intro fill off, playing fill music fades at once over the fixed start duration.
        ' With intro fill on, it fades only when the start time is unknown or no more than 4
        ' seconds away. For example, with karaoke starting at 12 s and the video at 0 s it waits,
        ' but at 9 s there are 3 s left, so the fade begins.
        If Not StartingManualFillPause AndAlso IsFillMusicPlaying() Then
            If Not IsFillMusicIntroFillEnabled() Then
                BeginFillMusicFadeOutForKaraokeStart(KaraokeStartFillFadeDurationMilliseconds)
                KaraokeBoundaryFillFadeStarted = True
            Else
                Dim KaraokeStartFillFadeLeadTime As TimeSpan = TimeSpan.FromMilliseconds(4000)
                Dim TimeUntilKaraokeStarts As TimeSpan = CurrentKaraokeAudioStartTime - GetCurrentVideoPosition()
                If CurrentKaraokeAudioStartTime <= TimeSpan.Zero OrElse TimeUntilKaraokeStarts <= KaraokeStartFillFadeLeadTime Then
                    BeginFillMusicFadeOutForKaraokeStart(GetKaraokeStartFillFadeDuration(GetCurrentVideoPosition(), CurrentKaraokeAudioStartTime))
                    KaraokeBoundaryFillFadeStarted = True
                End If
            End If
        End If

        ClearAudienceMainScreenMessage(False)

        VideoPlaybackCompletionHandled = False

        Try
            If PresenterVideoPlayer.URL <> SelectedVideoPath Then
                PresenterVideoPlayer.URL = SelectedVideoPath
            End If
            ' The tempo rate is set again after play(), so it is in force whatever state play()
            ' leaves the control in.
            ApplyCurrentMp4VideoPlaybackRate()
            PresenterVideoPlayer.settings.mute = True
            PresenterVideoPlayer.Ctlcontrols.play()
            ApplyCurrentMp4VideoPlaybackRate()
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "MP4 Video Playback Error", "KaraPlayer could not start the MP4 video." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            Exit Sub
        End Try

        Try
            If VideoAudioOutput IsNot Nothing AndAlso VideoAudioOutput.PlaybackState <> PlaybackState.Playing Then
                ' Clears the ignore flag before playing, so the next PlaybackStopped event from
                ' this output is handled as a real stop.
                IgnoreNextVideoAudioStoppedEvent = False
                CancelQueuedTimingAnalysis()
                VideoAudioOutput.Play()
            End If
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "MP4 Audio Playback Error", "KaraPlayer could not start the processed MP4 audio." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            Exit Sub
        End Try

        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
            ' The audience copy starts at the presenter's position and at the current tempo, so
            ' both screens show the same frame.
            AudienceDisplay.PlayAudienceVideo(SelectedVideoPath, GetCurrentVideoPosition().TotalSeconds)
            AudienceDisplay.SetAudienceVideoPlaybackRate(GetCurrentTempoPlaybackRate())
        End If

        ' A forced correction skips the 150 ms throttle and the drift threshold, so the video is
        ' snapped to the audio clock right away.
        SynchroniseMp4VideoToAudioClock(True)
        tmrPosition.Enabled = True
        tmrCdg.Enabled = False
        cmdPlay.Enabled = False
        cmdPause.Enabled = True
        cmdRestart.Enabled = True
        cmdStop.Enabled = True
        ' Audio detection for fill music starts only when no fill fade was begun above. Otherwise
        ' the fill status is just refreshed.
        If Not KaraokeBoundaryFillFadeStarted Then
            BeginKaraokeAudioDetectionForFillMusic()
        Else
            UpdateLiveFillMusicStatus()
        End If
        UpdateQueueToolButtonStates()
        UpdateAudienceMainScreenButtonStates()
    End Sub

    ''' <summary>
    ''' Rewinds the video, the audio and the audience screen to zero and leaves the track loaded and
    ''' ready to play again. The performance is completed only for a StopTrack action while a queue
    ''' entry is current.
    ''' </summary>
    Private Sub StopLoadedVideoImmediately(ByVal CompletionAction As FadeCompletionAction, Optional ByVal SuppressCallNextOnStopCompletion As Boolean = False)
        If PresenterVideoPlayer Is Nothing Then Exit Sub

        Try
            PresenterVideoPlayer.Ctlcontrols.stop()
            PresenterVideoPlayer.Ctlcontrols.currentPosition = 0
        Catch
        End Try

        Try
            If VideoAudioOutput IsNot Nothing Then
                ' Setting this flag before Stop makes the PlaybackStopped handler ignore this
                ' deliberate stop.
                IgnoreNextVideoAudioStoppedEvent = True
                VideoAudioOutput.Stop()
            End If
        Catch
        End Try

        SeekVideoAudioToSeconds(0)
        ResetMp4VideoSyncClock()

        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
            AudienceDisplay.StopAudienceVideo()
        End If

        tmrPosition.Enabled = False
        tmrCdg.Enabled = False
        UpdatePositionLabel()
        cmdPlay.Enabled = True
        cmdPause.Enabled = False
        cmdRestart.Enabled = True
        cmdStop.Enabled = True

        If CompletionAction = FadeCompletionAction.StopTrack AndAlso CurrentQueueEntryID > 0 Then
            CompleteCurrentPerformance(SuppressCallNextOnStopCompletion)
        End If

        UpdateAudienceMainScreenButtonStates()
    End Sub

    Private Sub PresenterVideoPlayer_PlayStateChange(ByVal sender As Object, ByVal e As AxWMPLib._WMPOCXEvents_PlayStateChangeEvent)
        If Not IsCurrentLoadedVideo() Then Return
        ' State 8 is Windows Media Player's media-ended state. Other states, another track's
        ' events, a switch fade and a second end event are all ignored.
        If e.newState <> 8 Then Return
        If KaraokeSwitchFadeActive OrElse VideoPlaybackCompletionHandled Then Return

        ' Set at once so a repeated end event cannot complete the performance twice.
        ' LoadVideoTrack and StartLoadedVideoPlayback clear it again.
        VideoPlaybackCompletionHandled = True

        Try
            If VideoAudioOutput IsNot Nothing Then
                IgnoreNextVideoAudioStoppedEvent = True
                VideoAudioOutput.Stop()
            End If
        Catch
        End Try

        If Not IsDisposed AndAlso Not Disposing Then
            ' The UI and queue updates are queued to run after this event handler returns, and are
            ' skipped if the form is closing.
            BeginInvoke(New Action(Sub()
                                       tmrPosition.Enabled = False
                                       UpdatePositionLabel()
                                       cmdPlay.Enabled = True
                                       cmdPause.Enabled = False
                                       cmdRestart.Enabled = True
                                       cmdStop.Enabled = True
                                       If CurrentQueueEntryID > 0 Then
                                           CompleteCurrentPerformance(False)
                                       End If
                                       UpdateAudienceMainScreenButtonStates()
                                   End Sub))
        End If
    End Sub

    ''' <summary>
    ''' MinValue tells the sync routine that no check or log has happened yet, so the next check and
    ''' diagnostic are not throttled.
    ''' </summary>
    Private Sub ResetMp4VideoSyncClock()
        LastMp4VideoSyncCheckUtc = DateTime.MinValue
        LastMp4VideoSyncDiagnosticUtc = DateTime.MinValue
    End Sub

    Private Sub ResetMp4RenderedAudioClock()
        Mp4RenderedAudioClockMediaSeconds = 0
        Mp4RenderedAudioClockOutputBytes = 0
        Mp4RenderedAudioClockReady = False
    End Sub

    ''' <summary>
    ''' Records which media time the device's current byte count stands for. Later readings are
    ''' measured from this pair. A missing output or processing stream, or a failed position read,
    ''' leaves the clock not ready.
    ''' </summary>
    Private Sub CaptureMp4RenderedAudioClock(ByVal mediaSeconds As Double)
        ResetMp4RenderedAudioClock()

        If VideoAudioOutput Is Nothing OrElse VideoAudioProcessingStream Is Nothing Then Return

        Try
            Mp4RenderedAudioClockMediaSeconds = Math.Max(0, mediaSeconds)
            Mp4RenderedAudioClockOutputBytes = VideoAudioOutput.GetPosition()
            Mp4RenderedAudioClockReady = True
        Catch
            ResetMp4RenderedAudioClock()
        End Try
    End Sub

    ''' <summary>
    ''' Media time is the anchor plus the seconds of audio rendered since then, multiplied by the
    ''' tempo rate, because each output second covers that many media seconds. For example, with an
    ''' anchor of 30 s, 176,400 bytes per second, 352,800 bytes rendered and a rate of 1.25, the
    ''' result is 30 + 2 × 1.25 = 32.5 s.
    ''' </summary>
    Private Function TryGetMp4RenderedAudioSeconds(ByRef mediaSeconds As Double) As Boolean
        mediaSeconds = 0

        If Not Mp4RenderedAudioClockReady OrElse VideoAudioOutput Is Nothing OrElse VideoAudioProcessingStream Is Nothing Then
            Return False
        End If

        Try
            Dim averageBytesPerSecond As Integer = VideoAudioProcessingStream.WaveFormat.AverageBytesPerSecond
            If averageBytesPerSecond <= 0 Then Return False

            Dim renderedOutputBytes As Long = VideoAudioOutput.GetPosition() - Mp4RenderedAudioClockOutputBytes
            ' A device position lower than the anchor means the output count went back, so the
            ' clock is re-anchored at the reader's time and this reading is reported as
            ' unavailable.
            If renderedOutputBytes < 0 Then
                CaptureMp4RenderedAudioClock(If(VideoAudioReader Is Nothing, 0, VideoAudioReader.CurrentTime.TotalSeconds))
                Return False
            End If

            Dim renderedDeltaSeconds As Double = CDbl(renderedOutputBytes) / averageBytesPerSecond
            mediaSeconds = Mp4RenderedAudioClockMediaSeconds + (renderedDeltaSeconds * GetCurrentTempoPlaybackRate())
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs only while this MP4 is loaded, its audio is playing and the user is not dragging the
    ''' slider. Outside forced calls, checks happen at most every 150 ms, and drift under the
    ''' threshold is left alone.
    ''' </summary>
    Private Sub SynchroniseMp4VideoToAudioClock(Optional ByVal forceCorrection As Boolean = False)
        If Not IsCurrentLoadedVideo() OrElse IsDraggingPlaybackPosition OrElse PresenterVideoPlayer Is Nothing OrElse VideoAudioReader Is Nothing Then Return
        If VideoAudioOutput Is Nothing OrElse VideoAudioOutput.PlaybackState <> PlaybackState.Playing Then Return

        Dim nowUtc As DateTime = DateTime.UtcNow
        If Not forceCorrection AndAlso LastMp4VideoSyncCheckUtc <> DateTime.MinValue AndAlso (nowUtc - LastMp4VideoSyncCheckUtc).TotalMilliseconds < 150 Then
            Return
        End If

        LastMp4VideoSyncCheckUtc = nowUtc

        Dim expectedAudioSeconds As Double
        If Not TryGetMp4RenderedAudioSeconds(expectedAudioSeconds) Then
            ' When the rendered clock is unavailable, the reader's position is used as the audio
            ' time instead.
            expectedAudioSeconds = VideoAudioReader.CurrentTime.TotalSeconds
        End If

        Dim currentVideoSeconds As Double = GetPresenterVideoPlayerPositionSeconds()
        ' Positive drift means the video is ahead. For example, video at 61.40 s against audio at
        ' 61.10 s gives +300 ms, which is corrected only if it reaches the threshold.
        Dim driftMilliseconds As Double = (currentVideoSeconds - expectedAudioSeconds) * 1000.0

        If Not forceCorrection AndAlso Math.Abs(driftMilliseconds) < Mp4VideoSyncCorrectionThresholdMilliseconds Then
            Return
        End If

        ' Logs a diagnostic at most once every 2 seconds, so frequent corrections do not flood the
        ' log.
        If LastMp4VideoSyncDiagnosticUtc = DateTime.MinValue OrElse (nowUtc - LastMp4VideoSyncDiagnosticUtc).TotalSeconds >= 2 Then
            LastMp4VideoSyncDiagnosticUtc = nowUtc
            KaraPlayerDiagnosticsHelper.LogEvent("MP4 rendered-clock correction. VideoSeconds=" & currentVideoSeconds.ToString("0.000") & "; RenderedAudioSeconds=" & expectedAudioSeconds.ToString("0.000") & "; ReaderSeconds=" & VideoAudioReader.CurrentTime.TotalSeconds.ToString("0.000") & "; DriftMilliseconds=" & driftMilliseconds.ToString("0"))
        End If

        ' The video is always moved to match the audio, and never the reverse, so the pitch- and
        ' tempo-processed sound stays the master clock for both screens.
        SeekPresenterAndAudienceVideoToAudioClock(expectedAudioSeconds)
    End Sub

End Class

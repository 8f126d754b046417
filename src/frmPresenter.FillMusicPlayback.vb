' Runs fill-music playback for the presenter form: it starts tracks from the session fill queue,
' skips and stops them, and keeps the live status labels up to date. To start a track, the queue
' is peeked through TryPeekNextQueuedFillMusicTrackPath, which first prunes null or unusable head
' entries. TryStartFillMusicFile then disposes the previous track, opens an NAudio reader, wraps
' it in a monitor provider, measures the audible end, and plays it through a WaveOut output. A
' queue entry is removed only after its start attempt. CurrentFillMusicQueue, NextFillMusicPath,
' CurrentFillMusicPath, the reader/output fields and the fill timers are shared by every method
' here. IgnoreNextFillMusicStoppedEvent must be set before an output is stopped on purpose, and
' DisposeFillMusic clears it again.
Imports Microsoft.VisualBasic.ApplicationServices
Imports NAudio.CoreAudioApi
Imports System.Text.Json
Imports System.ComponentModel
Imports NAudio.Wave
Imports System.Runtime.InteropServices
Imports System.Security.Authentication
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.IO.Compression
Imports Microsoft.Data.Sqlite
Imports System.IO
Imports System.Reflection.Metadata.Ecma335
Imports System.Runtime.CompilerServices

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Plays the first usable entry of the session queue, not a random pick. If that entry fails to
    ''' start, it is dropped and the next one is tried, until one plays or the queue is empty.
    ''' StartWithFadeIn is passed through as StartMuted, so the track opens at volume 0 and
    ''' BeginFillMusicFadeIn raises it. ShowWarnings only governs the two dialogs here.
    ''' TryStartFillMusicFile still shows its own error dialog when an exception occurs.
    ''' </summary>
    Private Sub StartNextRandomFillMusicTrack(ShowWarnings As Boolean, Optional StartWithFadeIn As Boolean = False)

        ' While karaoke holds the fill controls, fill music is stopped outright and nothing is
        ' started, unless karaoke is paused for manual fill music.
        If IsKaraokeBlockingFillMusicControls() AndAlso Not IsKaraokePausedForManualFillMusic() Then
            StopFillMusicImmediately()
            Exit Sub
        End If

        Dim NextFilePath As String = ""
        Dim NextQueueIndex As Integer = -1

        ' The peek has already pruned null and unusable entries, so a failure here means the queue
        ' is empty. Clearing NextFillMusicPath makes the Next label read None.
        If Not TryPeekNextQueuedFillMusicTrackPath(NextQueueIndex, NextFilePath) Then
            NextFillMusicPath = ""

            If ShowWarnings Then
                frmKaraPlayerDialog.ShowWarning(Me, "No Fill Music Queued", "There are no songs in the current Fill Music queue." & Environment.NewLine & Environment.NewLine & "Add songs to the Current Playlist before playing Fill Music.", "OK")
            End If

            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Exit Sub
        End If

        If TryStartFillMusicFile(NextFilePath, StartWithFadeIn) Then
            ' The index from the peek is still valid because the start path only reads the queue.
            ' PrimeNextFillMusicTrack pointed NextFillMusicPath at this same head entry, and the
            ' removal recomputes it to the real next track.
            RemoveCurrentFillMusicQueueTrackAtIndex(NextQueueIndex)

            If StartWithFadeIn Then
                BeginFillMusicFadeIn()
            End If

            Exit Sub
        End If

        ' The head track may already be marked as used in SQL; if it fails to open or start, remove it from this session queue and promote the next item.
        RemoveCurrentFillMusicQueueTrackAtIndex(NextQueueIndex)

        ' Each pass removes one entry whether or not it started, so the loop always ends. Example:
        ' for the queue [A missing, B ok, C], A is pruned by the peek, B is found at index 0, B
        ' starts and B is removed, leaving [C].
        While TryPeekNextQueuedFillMusicTrackPath(NextQueueIndex, NextFilePath)
            If TryStartFillMusicFile(NextFilePath, StartWithFadeIn) Then
                RemoveCurrentFillMusicQueueTrackAtIndex(NextQueueIndex)

                If StartWithFadeIn Then
                    BeginFillMusicFadeIn()
                End If

                Exit Sub
            End If

            RemoveCurrentFillMusicQueueTrackAtIndex(NextQueueIndex)
        End While

        ' Reached only after every remaining queue entry has failed to start, so the queue is now
        ' empty.
        NextFillMusicPath = ""

        If ShowWarnings Then
            frmKaraPlayerDialog.ShowWarning(Me, "Fill Music Playback Error", "KaraPlayer could not play any of the songs remaining in the current Fill Music queue.", "OK")
        End If

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()

    End Sub
    ''' <summary>
    ''' Returns False without a dialog when the file is missing or has an unsupported extension. Any
    ''' exception is logged together with the last CurrentStage reached and the elapsed startup
    ''' time, then the partial setup is disposed, an error dialog is shown, and False is returned.
    ''' The stage text is what tells a reader of the log which step threw.
    ''' </summary>
    Private Function TryStartFillMusicFile(FilePath As String, Optional StartMuted As Boolean = False, Optional SkipLeadingSilence As Boolean = False) As Boolean

        Dim CurrentStage As String = "dispose previous fill"
        Dim StartupStopwatch As Stopwatch = Stopwatch.StartNew()

        Try
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: TryStartFillMusicFile requested. StartMuted=" & StartMuted.ToString() & "; SkipLeadingSilence=" & SkipLeadingSilence.ToString() & "; FilePath=" & FilePath)

            ' The previous track is released before the new file is even checked, so a rejected
            ' file leaves no fill music playing.
            DisposeFillMusic()

            CurrentStage = "validate file"
            KaraPlayerDiagnosticsHelper.LogEvent("Fill startup stage: " & CurrentStage)

            If Not IsUsableFillMusicFile(FilePath) Then
                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: TryStartFillMusicFile rejected unusable file. FilePath=" & FilePath)
                Return False
            End If

            ' CurrentFillMusicPath is assigned only once the file has passed validation.
            CurrentFillMusicPath = FilePath

            Dim MeasurementProvider As IWaveProvider = Nothing

            CurrentStage = "open audio reader"
            KaraPlayerDiagnosticsHelper.LogEvent("Fill startup stage: " & CurrentStage)


            ' With SkipLeadingSilence the helper returns the reader and hands back a separate
            ' provider for the monitor through MeasurementProvider. Otherwise the reader itself is
            ' monitored. The output plays the monitor, so all audio passes through it.
            If SkipLeadingSilence Then
                FillMusicReader = CreateFillMusicReaderWithLeadingSilenceSkip(CurrentFillMusicPath, MeasurementProvider)
            Else
                FillMusicReader = New AudioFileReader(CurrentFillMusicPath)
                MeasurementProvider = FillMusicReader
            End If

            ' A muted start lets a caller fade the track in from silence. Otherwise the configured
            ' playback volume applies straight away.
            If StartMuted Then
                FillMusicReader.Volume = 0
            Else
                FillMusicReader.Volume = GetFillMusicPlaybackVolumeScalar()
            End If
            FillMusicAudioMonitor = New KaraokeAudioMonitorWaveProvider(MeasurementProvider)

            CurrentStage = "analyse effective end"
            KaraPlayerDiagnosticsHelper.LogEvent("Fill startup stage: " & CurrentStage)
            ' This opens a second reader on the same file to find the last loud point. If that
            ' fails, the reader's TotalTime is used as the end.
            CurrentFillMusicEffectiveEndTime = GetFillMusicEffectiveEndTime(CurrentFillMusicPath, FillMusicReader.TotalTime)

            CurrentStage = "create output"
            KaraPlayerDiagnosticsHelper.LogEvent("Fill startup stage: " & CurrentStage)

            FillMusicOutput = CreateFillMusicWaveOutEvent()
            ' The stop handler is attached before Init and Play, so a stop raised by either call
            ' is still seen.
            AddHandler FillMusicOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped

            CurrentStage = "initialise output"
            KaraPlayerDiagnosticsHelper.LogEvent("Fill startup stage: " & CurrentStage)

            FillMusicOutput.Init(FillMusicAudioMonitor)

            CurrentStage = "play output"
            KaraPlayerDiagnosticsHelper.LogEvent("Fill startup stage: " & CurrentStage)

            ' The envelope is reset just before Play, so it starts from its initial state for the
            ' new track.
            FillToKaraokeEnvelope.Reset()
            FillMusicOutput.Play()
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: fill output started. StartMuted=" & StartMuted.ToString() & "; SkipLeadingSilence=" & SkipLeadingSilence.ToString() & "; CurrentMilliseconds=" & FillMusicReader.CurrentTime.TotalMilliseconds.ToString("0") & "; TotalMilliseconds=" & FillMusicReader.TotalTime.TotalMilliseconds.ToString("0") & "; EffectiveEndMilliseconds=" & CurrentFillMusicEffectiveEndTime.TotalMilliseconds.ToString("0") & "; FilePath=" & CurrentFillMusicPath)

            ' This sets NextFillMusicPath to the first usable queue entry. When
            ' StartNextRandomFillMusicTrack is the caller, that entry is still the track being
            ' started until the caller removes it.
            PrimeNextFillMusicTrack(CurrentFillMusicPath)

            ' The status and end-detection timers start only after Play succeeded, so a failed
            ' start never leaves them running.
            StartFillMusicStatusTimer()
            StartFillMusicEndDetection()
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()

            Return True

        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: TryStartFillMusicFile failed. Message=" & ex.ToString() & "; Stage=" & CurrentStage & "; ElapsedMilliseconds=" & StartupStopwatch.ElapsedMilliseconds.ToString() & "; FilePath=" & FilePath & "; StartMuted=" & StartMuted.ToString() & "; SkipLeadingSilence=" & SkipLeadingSilence.ToString())

            ' Disposing here releases any reader, monitor or output created before the failing
            ' stage. The dialog that follows appears whatever the caller asked for.
            DisposeFillMusic()
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()

            frmKaraPlayerDialog.ShowError(Me, "Fill Music Playback Error", "KaraPlayer could not start this fill music track." & Environment.NewLine & Environment.NewLine & FilePath & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns an empty list, never Nothing, for a blank or missing folder. Otherwise it lists
    ''' supported files in the folder and all subfolders, sorted case-insensitively by full path.
    ''' </summary>
    Private Function GetFillMusicAudioFiles(FolderPath As String) As List(Of String)

        Dim Results As New List(Of String)

        If String.IsNullOrWhiteSpace(FolderPath) Then Return Results
        If Not Directory.Exists(FolderPath) Then Return Results

        AddFillMusicAudioFilesFromFolder(FolderPath, Results)
        Results.Sort(StringComparer.OrdinalIgnoreCase)

        Return Results

    End Function
    ''' <summary>
    ''' Files and subfolders are read in separate Try blocks. An error listing one does not stop the
    ''' other, and an unreadable folder is simply left out of the results.
    ''' </summary>
    Private Sub AddFillMusicAudioFilesFromFolder(FolderPath As String, Results As List(Of String))

        If Results Is Nothing Then Exit Sub

        Try
            ' Files are added in directory order before recursing. The caller's sort sets the
            ' final order.
            For Each FilePath In Directory.GetFiles(FolderPath)
                If IsSupportedFillMusicAudioFile(FilePath) Then
                    Results.Add(FilePath)
                End If
            Next
        Catch
        End Try

        Try
            For Each SubFolderPath In Directory.GetDirectories(FolderPath)
                AddFillMusicAudioFilesFromFolder(SubFolderPath, Results)
            Next
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' A manual stop ends fill playback and disarms auto-start. During the karaoke visual tail or a
    ''' boundary end fill, the stop is flagged as a tail stop. In that case no next track is shown.
    ''' Otherwise the queue head is shown as next, because stopping does not consume the queue.
    ''' </summary>
    Private Sub cmdStopFillMusic_Click(sender As Object, e As EventArgs)

        ' Manual Fill Music Stop
        ClearInterruptedFillMusicResumeState()

        If KaraokeVisualTailActive OrElse KaraokeBoundaryEndFillStarted Then
            FillMusicManualStopRequestedDuringKaraokeTail = True
        End If

        FillMusicAutoStartArmed = False
        StopFillMusicImmediately()

        If FillMusicManualStopRequestedDuringKaraokeTail Then
            NextFillMusicPath = ""
        Else
            NextFillMusicPath = GetNextQueuedFillMusicTrackPath()
        End If

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()

    End Sub
    ''' <summary>
    ''' Offline takes priority and returns before the palette and layout are applied, so the label
    ''' keeps the font and back colour of its previous state. The other three states each set their
    ''' own font size and colour.
    ''' </summary>
    Private Sub UpdateLiveOnlineRequestsStateIndicator()

        If lblLiveOnlineRequestsState Is Nothing Then Exit Sub

        If OnlineConnectionAlert.IsOffline Then
            lblLiveOnlineRequestsState.Text = "NOT ONLINE"
            lblLiveOnlineRequestsState.ForeColor = Color.OrangeRed
            Exit Sub
        End If

        Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)

        lblLiveOnlineRequestsState.BackColor = Palette.PanelBackColour
        lblLiveOnlineRequestsState.TextAlign = ContentAlignment.MiddleCenter
        lblLiveOnlineRequestsState.AutoEllipsis = False
        lblLiveOnlineRequestsState.UseMnemonic = False
        lblLiveOnlineRequestsState.Margin = New Padding(0)
        lblLiveOnlineRequestsState.Padding = New Padding(0)

        ' A venue ID of zero or less counts as requests not active, whatever the venue flags say.
        If CurrentVenueID <= 0 OrElse Not CurrentVenueOnlineRequestsAreActive() Then
            lblLiveOnlineRequestsState.Text = "REQUESTS NOT ACTIVE"
            lblLiveOnlineRequestsState.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.0F), FontStyle.Bold)
            lblLiveOnlineRequestsState.ForeColor = Color.FromArgb(110, 110, 110)

        ElseIf IsCurrentVenuePublicRequestsOpen() Then
            lblLiveOnlineRequestsState.Text = "REQUESTS OPEN"
            lblLiveOnlineRequestsState.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(LiveFillMusicRequestStatusFontSize), FontStyle.Bold)
            lblLiveOnlineRequestsState.ForeColor = Color.FromArgb(0, 130, 70)

        Else
            lblLiveOnlineRequestsState.Text = "REQUESTS CLOSED"
            lblLiveOnlineRequestsState.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.5F), FontStyle.Bold)
            lblLiveOnlineRequestsState.ForeColor = Color.FromArgb(170, 35, 35)
        End If

    End Sub
    ''' <summary>
    ''' Karaoke counts as playing only outside its visual tail. During the tail the Now label
    ''' already shows the fill track.
    ''' </summary>
    Private Sub UpdateLiveFillMusicStatus()

        Dim KaraokePlaybackActive As Boolean = False

        If IsKaraokePlaybackActive() Then
            If Not KaraokeVisualTailActive Then
                KaraokePlaybackActive = True

            End If
        End If

        If lblLiveFillMusicNow IsNot Nothing Then
            If KaraokePlaybackActive Then
                lblLiveFillMusicNow.Text = "Now: Karaoke Track"
            ElseIf IsFillMusicLoaded() OrElse FillMusicCrossfadeActive Then
                lblLiveFillMusicNow.Text = "Now: " & GetFillMusicDisplayName(CurrentFillMusicPath)
            Else
                lblLiveFillMusicNow.Text = "Now: Stopped"
            End If
        End If

        If lblLiveFillMusicNext IsNot Nothing Then
            ' Next shows a name only for an existing file with a supported extension. A stale or
            ' deleted path reads None.
            If IsUsableFillMusicFile(NextFillMusicPath) Then
                lblLiveFillMusicNext.Text = "Next: " & GetFillMusicDisplayName(NextFillMusicPath)
            Else
                lblLiveFillMusicNext.Text = "Next: None"
            End If
        End If

        If lblLiveFillMusicTime IsNot Nothing Then
            lblLiveFillMusicTime.Text = "Time: " & GetFillMusicTimeDisplayText()
        End If

        If lblLiveFillMusicMode IsNot Nothing Then
            lblLiveFillMusicMode.Text = "Mode: " & GetLiveFillMusicModeText()
        End If

        ' Live Online Requests Open/Closed
        ' The state can change independently of the fill/karaoke state, so refresh it with the same
        ' UI heartbeat without repeatedly touching the database.
        UpdateLiveOnlineRequestsStateIndicator()

    End Sub
    ''' <summary>
    ''' The checks run in priority order: intro-fill detection, then playing, then paused or loaded,
    ''' then the idle mode. Example: a playing track with auto-start enabled but not armed reads
    ''' "Playing", not "Auto playing".
    ''' </summary>
    Private Function GetLiveFillMusicModeText() As String

        ' Live fill music layout:
        ' This status is deliberately a mode summary, not a full state-machine trace.
        If tmrKaraokeAudioDetection IsNot Nothing AndAlso tmrKaraokeAudioDetection.Enabled Then
            Return "Intro fill"
        ElseIf IsFillMusicPlaying() Then
            If IsFillMusicAutoStartEnabled() AndAlso FillMusicAutoStartArmed Then
                Return "Auto playing"
            Else
                Return "Playing"
            End If
        ElseIf IsFillMusicPaused() OrElse IsFillMusicLoaded() Then
            If IsFillMusicAutoStartEnabled() AndAlso FillMusicAutoStartArmed Then
                Return "Auto paused"
            Else
                Return "Paused"
            End If
        ElseIf IsFillMusicAutoStartEnabled() Then
            If IsFillMusicIntroFillEnabled() Then
                Return "Auto / intro"
            Else
                Return "Auto"
            End If
        Else
            If IsFillMusicIntroFillEnabled() Then
                Return "Manual / intro"
            Else
                Return "Manual"
            End If
        End If

    End Function
    ''' <summary>
    ''' Resolves a label in three stages. First comes the queue entry with a matching trimmed path,
    ''' compared case-insensitively. Next comes the active database row for that path. Last is the
    ''' file name. The first two stages give "Title - Artist", but the file-name stage puts the
    ''' second part first. Any result over 60 characters is cut to 57 plus "...".
    ''' </summary>
    Private Function GetFillMusicDisplayName(FilePath As String) As String

        If String.IsNullOrWhiteSpace(FilePath) Then Return "None"

        Dim CleanFilePath As String = FilePath.Trim()
        Dim DisplayName As String = ""

        Try
            If CurrentFillMusicQueue IsNot Nothing Then
                For Index As Integer = 0 To CurrentFillMusicQueue.Count - 1
                    Dim Track As DatabaseHelper.FillMusicPlaylistTrackSummary = CurrentFillMusicQueue(Index)
                    ' Null entries, and matches with a blank title, are passed over, and the
                    ' search continues to later entries.
                    If Track Is Nothing Then Continue For

                    If String.Equals((Track.FilePath & "").Trim(), CleanFilePath, StringComparison.OrdinalIgnoreCase) Then
                        Dim Title As String = (Track.Title & "").Trim()
                        Dim Artist As String = (Track.Artist & "").Trim()

                        If Not String.IsNullOrWhiteSpace(Title) Then
                            If String.IsNullOrWhiteSpace(Artist) Then
                                DisplayName = Title
                            Else
                                DisplayName = Title & " - " & Artist
                            End If
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        If String.IsNullOrWhiteSpace(DisplayName) Then
            Try
                ' Database errors are swallowed, so a failing connection falls through to the
                ' file-name stage.
                Using Conn As SqliteConnection = DatabaseHelper.GetConnection
                    Using Cmd As SqliteCommand = Conn.CreateCommand
                        ' COLLATE NOCASE matches the case-insensitive comparison used against the
                        ' queue. Inactive rows never supply a name.
                        Cmd.CommandText = "SELECT COALESCE(Title, '') AS Title, COALESCE(Artist, '') AS Artist FROM FillMusicTracks WHERE FilePath = $FilePath COLLATE NOCASE AND IsActive = 1 LIMIT 1;"
                        Cmd.Parameters.AddWithValue("$FilePath", CleanFilePath)

                        Using Reader As SqliteDataReader = Cmd.ExecuteReader
                            If Reader.Read Then
                                Dim Title As String = Reader("Title").ToString.Trim()
                                Dim Artist As String = Reader("Artist").ToString.Trim()

                                If Not String.IsNullOrWhiteSpace(Title) Then
                                    If String.IsNullOrWhiteSpace(Artist) Then
                                        DisplayName = Title
                                    Else
                                        DisplayName = Title & " - " & Artist
                                    End If
                                End If
                            End If
                        End Using
                    End Using
                End Using
            Catch
            End Try
        End If

        If String.IsNullOrWhiteSpace(DisplayName) Then
            Try
                Dim FileNameWithoutExtension As String = System.IO.Path.GetFileNameWithoutExtension(CleanFilePath)
                If String.IsNullOrWhiteSpace(FileNameWithoutExtension) Then Return "Unknown track"

                DisplayName = FileNameWithoutExtension.Trim()

                ' Fill music files are expected to use the "Title - Artist" format.
                ' In filenames this displays as "Artist - Title".
                Dim Sections() As String = DisplayName.Split(New String() {" - "}, StringSplitOptions.None)

                ' A name without " - " stays as the whole trimmed file name. Blank artist sections
                ' are dropped. If the title or the joined artist is blank, the unswapped name is
                ' kept.
                If Sections.Length >= 2 Then
                    Dim Title As String = Sections(0).Trim()
                    Dim ArtistParts As New List(Of String)

                    For Index As Integer = 1 To Sections.Length - 1
                        If Not String.IsNullOrWhiteSpace(Sections(Index)) Then
                            ArtistParts.Add(Sections(Index).Trim())
                        End If
                    Next

                    Dim Artist As String = String.Join(" - ", ArtistParts).Trim()

                    If Not String.IsNullOrWhiteSpace(Artist) AndAlso Not String.IsNullOrWhiteSpace(Title) Then
                        DisplayName = Artist & " - " & Title
                    End If
                End If
            Catch
                Return "Unknown track"
            End Try
        End If

        DisplayName = DisplayName.Trim()

        If String.IsNullOrWhiteSpace(DisplayName) Then Return "Unknown track"

        ' Example: a 75-character name becomes its first 57 characters plus "...", which is 60 in
        ' total.
        If DisplayName.Length > 60 Then
            Return DisplayName.Substring(0, 57) & "..."
        End If

        Return DisplayName

    End Function
    ''' <summary>
    ''' A path is usable only when it is non-blank, exists on disk and has one of the supported
    ''' extensions. Queue pruning and the Next label both rely on this test.
    ''' </summary>
    Private Function IsUsableFillMusicFile(FilePath As String) As Boolean

        If String.IsNullOrWhiteSpace(FilePath) Then Return False
        If Not File.Exists(FilePath) Then Return False

        Return IsSupportedFillMusicAudioFile(FilePath)

    End Function
    ''' <summary>
    ''' Rescans the configured folder tree on every call. Each file except ExcludeFilePath is a
    ''' candidate, and with one file or no exclusion every file is. If exclusion leaves nothing, the
    ''' full list is used, so any non-empty folder yields a pick. Example: [a, b, c] excluding b
    ''' picks a or c. Next's upper bound is exclusive, so the index stays in range.
    ''' </summary>
    Private Function PickRandomFillMusicTrack(ExcludeFilePath As String) As String

        Dim FolderPath As String = GetConfiguredFillMusicFolder()
        If String.IsNullOrWhiteSpace(FolderPath) OrElse Not Directory.Exists(FolderPath) Then
            Return ""
        End If

        Dim FolderFillTracks As List(Of String) = GetFillMusicAudioFiles(FolderPath)
        If FolderFillTracks.Count = 0 Then Return ""

        Dim AvailableTracks As New List(Of String)

        For Index As Integer = 0 To FolderFillTracks.Count - 1
            If FolderFillTracks.Count <= 1 OrElse String.IsNullOrWhiteSpace(ExcludeFilePath) OrElse Not String.Equals(FolderFillTracks(Index), ExcludeFilePath, StringComparison.OrdinalIgnoreCase) Then
                AvailableTracks.Add(FolderFillTracks(Index))
            End If
        Next

        If AvailableTracks.Count = 0 Then
            AvailableTracks = FolderFillTracks
        End If

        Dim RandomWinnerIndex As Integer = FillMusicRandom.Next(0, AvailableTracks.Count)
        Return AvailableTracks(RandomWinnerIndex)

    End Function
    ''' <summary>
    ''' Reads the first usable queue entry into NextFillMusicPath without changing the queue.
    ''' </summary>
    Private Sub PrimeNextFillMusicTrack(CurrentTrackPath As String)

        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

    End Sub
    ''' <summary>
    ''' Ignored when nothing is loaded, karaoke holds the controls, or a crossfade is running. The
    ''' cached next path is preferred, and a random folder pick is the fallback. If neither exists,
    ''' only the labels refresh.
    ''' </summary>
    Private Sub cmdSkipFillMusic_Click(sender As Object, e As EventArgs)

        ' Manual Fill Music Skip
        ClearInterruptedFillMusicResumeState()

        If Not IsFillMusicLoaded() OrElse IsKaraokeBlockingFillMusicControls() OrElse FillMusicCrossfadeActive Then Exit Sub

        ' A loaded track that is not playing is paused or cued (a track that an earlier Skip loaded
        ' paused), and both stay that way.
        Dim WasPaused As Boolean = Not IsFillMusicPlaying()
        Dim NextPath As String = ""

        If IsUsableFillMusicFile(NextFillMusicPath) Then
            NextPath = NextFillMusicPath
        Else
            NextPath = PickRandomFillMusicTrack(CurrentFillMusicPath)
        End If

        If String.IsNullOrWhiteSpace(NextPath) Then
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Exit Sub
        End If

        ' Treat this as a Stop/Play at the File / Track Level
        ' rather than a normal completion event, but the state
        ' stays the same Playing or Paused as it was before.

        IgnoreNextFillMusicStoppedEvent = True

        Try
            If FillMusicOutput IsNot Nothing Then
                FillMusicOutput.Stop()
            End If
        Catch
        End Try

        DisposeFillMusic()

        NextFillMusicPath = NextPath

        ' The paused state is kept: a paused player loads the new track without playing it, and a
        ' playing one starts the next queued track. Either way the track leaves the live queue.
        If WasPaused Then
            If TryLoadPausedFillMusicFile(NextPath) Then RemoveCurrentFillMusicQueueTrackByPath(NextPath)
        Else
            StartNextRandomFillMusicTrack(False, False)
        End If

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()

    End Sub
    Private Function IsSupportedFillMusicAudioFile(FilePath As String) As Boolean

        If String.IsNullOrWhiteSpace(FilePath) Then Return False

        ' Lower-casing makes the match case-insensitive. A path with no extension gives an empty
        ' extension and is rejected.
        Dim Extension As String = IO.Path.GetExtension(FilePath).ToLowerInvariant()

        ' KaraPlayer sends fill music through the same WaveOut-compatible audio
        ' path as karaoke, so the safe fill-music formats are uncompressed PCM WAV
        ' and the MediaFoundation/WMP codecs available on the target Windows PC.
        If Extension = ".mp3" Then Return True
        If Extension = ".wav" Then Return True
        If Extension = ".wma" Then Return True
        If Extension = ".m4a" Then Return True
        If Extension = ".aac" Then Return True

        Return False

    End Function
    Private Sub StopFillMusicImmediately()

        ' The prepared handover is cancelled and all four fill timers are disabled before anything
        ' is stopped. This keeps a fade, crossfade or end-detection tick from acting on outputs
        ' being torn down.
        CancelPreparedFillHandover(True)

        tmrFillMusicFade.Enabled = False
        tmrFillMusicFadeIn.Enabled = False
        tmrFillMusicEndDetection.Enabled = False
        tmrFillMusicCrossfade.Enabled = False

        FillMusicCrossfadeActive = False
        FillMusicEndQuietMilliseconds = 0

        ' Records which of the two playback paths hold resources, so only those are stopped and
        ' disposed.
        Dim NormalFillOutputActive As Boolean = (FillMusicOutput IsNot Nothing OrElse FillMusicReader IsNot Nothing OrElse IncomingFillMusicOutput IsNot Nothing OrElse IncomingFillMusicReader IsNot Nothing)
        Dim KaraokeFillTransitionActive As Boolean = (KaraokeToFillMp3TransitionActive OrElse KaraokeToFillMp3TransitionOutput IsNot Nothing OrElse KaraokeToFillMp3TransitionReader IsNot Nothing)

        If Not NormalFillOutputActive AndAlso Not KaraokeFillTransitionActive Then
            ' Intro Fill is driven by Karaoke playback, not by a normal MP3 fill output.
            ' It can still be waiting for Karaoke audio to drop below the trigger threshold,
            ' so this is not a true no-op while Karaoke is active.
            CurrentFillMusicPath = ""
            IncomingFillMusicPath = ""
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Exit Sub
        End If

        ' Ignore the ProccessPlaybackStopped firing, as we are manually forcing it.
        If NormalFillOutputActive Then
            IgnoreNextFillMusicStoppedEvent = True
        End If

        ' Each output is stopped in its own Try, so a failure stopping one does not prevent
        ' stopping the other.
        Try
            If FillMusicOutput IsNot Nothing Then
                FillMusicOutput.Stop()
            End If
        Catch ex As Exception
        End Try

        Try
            If IncomingFillMusicOutput IsNot Nothing Then
                IncomingFillMusicOutput.Stop()
            End If
        Catch ex As Exception
        End Try

        If NormalFillOutputActive Then
            DisposeFillMusic()
        End If

        If KaraokeFillTransitionActive Then
            DisposeKaraokeToFillMp3Transition()
        End If

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()

    End Sub
    ''' <summary>
    ''' Tears down every fill timer and counter, then disposes the incoming crossfade resources
    ''' before the current track. Last, it clears the ignore flag and resets both fade volumes to
    ''' the configured playback volume, so the next fade starts from the current setting.
    ''' </summary>
    Private Sub DisposeFillMusic()

        tmrFillMusicFade.Enabled = False
        tmrFillMusicFadeIn.Enabled = False
        tmrFillMusicEndDetection.Enabled = False
        tmrFillMusicCrossfade.Enabled = False

        StopFillMusicStatusTimer()

        FillMusicCrossfadeActive = False
        FillMusicEndQuietMilliseconds = 0
        FillMusicCrossfadeStepNumber = 0
        CurrentFillMusicEffectiveEndTime = TimeSpan.Zero

        ' Lifecycle cleanup removes any incoming/crossfade resources before
        ' disposing the current track. MainFill cleanup then only handles the
        ' current/outgoing fill-music objects.
        DisposeIncomingFillMusic()
        DisposeMainFillMusicOnly(True)

        IgnoreNextFillMusicStoppedEvent = False
        FillMusicFadeStepNumber = 0
        FillMusicFadeStartingVolume = GetFillMusicPlaybackVolumeScalar()

        FillMusicFadeInStepNumber = 0
        FillMusicFadeInTargetVolume = GetFillMusicPlaybackVolumeScalar()

    End Sub
    ''' <summary>
    ''' Finds where audible sound ends by scanning the last 60 seconds in 0.1-second blocks. Any
    ''' block whose peak absolute sample reaches 0.5 marks its end as audible. Then 350 ms is added
    ''' and the result is capped at the file length. Nothing audible, an end under 5 seconds, or any
    ''' error returns FallbackEndTime. Example: a 200 s file whose last loud block starts at 187.3 s
    ''' gives 187.4 + 0.35 = 187.75 s.
    ''' </summary>
    Private Function GetFillMusicEffectiveEndTime(FilePath As String, FallbackEndTime As TimeSpan) As TimeSpan

        If String.IsNullOrWhiteSpace(FilePath) Then Return FallbackEndTime
        If Not File.Exists(FilePath) Then Return FallbackEndTime

        Try
            Using AudioReader As New AudioFileReader(FilePath)
                Dim FileTotalTime As TimeSpan = AudioReader.TotalTime

                If FileTotalTime <= TimeSpan.Zero Then
                    Return FallbackEndTime
                End If

                ' Scan from 60 seconds before the physical end of file.
                Dim ScanStartTime As TimeSpan = FileTotalTime - TimeSpan.FromSeconds(60)
                If ScanStartTime < TimeSpan.Zero Then ScanStartTime = TimeSpan.Zero

                AudioReader.CurrentTime = ScanStartTime

                Dim SampleRate As Integer = AudioReader.WaveFormat.SampleRate
                Dim ChannelCount As Integer = Math.Max(1, AudioReader.WaveFormat.Channels)
                Dim SampleBlockSeconds As Double = 0.1
                ' The buffer holds 0.1 s of interleaved samples, for example 44100 × 2 × 0.1 =
                ' 8820 floats for stereo at 44.1 kHz. The Max keeps at least one frame.
                Dim SampleBuffer(Math.Max(ChannelCount, CInt(SampleRate * ChannelCount * SampleBlockSeconds)) - 1) As Single
                Dim LastAudiblePointInFile As TimeSpan = TimeSpan.Zero
                Dim AudibleThreshold As Single = 0.5F
                While AudioReader.CurrentTime < FileTotalTime
                    ' The block start is taken before Read advances the position. The end mark
                    ' always adds the nominal 0.1 s, even for a short final block, which is why
                    ' the result is capped at the file length.
                    Dim BlockStartTime As TimeSpan = AudioReader.CurrentTime
                    Dim SamplesRead As Integer = AudioReader.Read(SampleBuffer, 0, SampleBuffer.Length)

                    If SamplesRead <= 0 Then Exit While

                    Dim BlockPeakAmplitude As Single = 0.0F

                    For Index As Integer = 0 To SamplesRead - 1
                        Dim SampleAmplitude As Single = Math.Abs(SampleBuffer(Index))
                        If SampleAmplitude > BlockPeakAmplitude Then
                            BlockPeakAmplitude = SampleAmplitude
                        End If
                    Next

                    If BlockPeakAmplitude >= AudibleThreshold Then
                        LastAudiblePointInFile = BlockStartTime + TimeSpan.FromSeconds(SampleBlockSeconds)
                    End If
                End While

                If LastAudiblePointInFile <= TimeSpan.Zero Then
                    Return FallbackEndTime
                End If

                Dim EffectiveEndTime As TimeSpan = LastAudiblePointInFile + TimeSpan.FromMilliseconds(350)
                If EffectiveEndTime > FileTotalTime Then EffectiveEndTime = FileTotalTime

                ' Avoid false early endings for weird/very short files.
                If EffectiveEndTime < TimeSpan.FromSeconds(5) Then Return FallbackEndTime

                Return EffectiveEndTime
            End Using
        Catch
            Return FallbackEndTime
        End Try

    End Function
    Private Sub StartFillMusicStatusTimer()

        ' Ticks once per second. Stopping only disables the timer, and the interval is set again
        ' on each start.
        tmrFillMusicStatus.Interval = 1000
        tmrFillMusicStatus.Enabled = True

    End Sub
    Private Sub StopFillMusicStatusTimer()

        tmrFillMusicStatus.Enabled = False

    End Sub
    ''' <summary>
    ''' True when a track is loaded, the cached next path is usable, or the current path still
    ''' exists. Only the current path's existence is checked, not its extension.
    ''' </summary>
    Private Function HasPreparedFillMusicTrack() As Boolean

        If IsFillMusicLoaded() Then
            Return True
        ElseIf IsUsableFillMusicFile(NextFillMusicPath) Then
            Return True
        ElseIf Not String.IsNullOrWhiteSpace(CurrentFillMusicPath) AndAlso File.Exists(CurrentFillMusicPath) Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns the first usable queue path without pruning anything, or an empty string when the
    ''' queue is Nothing or holds no usable entry.
    ''' </summary>
    Private Function GetNextQueuedFillMusicTrackPath() As String

        If CurrentFillMusicQueue Is Nothing Then Return ""

        For Index As Integer = 0 To CurrentFillMusicQueue.Count - 1
            If CurrentFillMusicQueue(Index) IsNot Nothing AndAlso IsUsableFillMusicFile(CurrentFillMusicQueue(Index).FilePath) Then
                Return CurrentFillMusicQueue(Index).FilePath
            End If
        Next

        Return ""

    End Function
    ''' <summary>
    ''' Removes null and unusable entries from the front until the first usable one, which is
    ''' returned with its index. Entries after it are not checked. The index is not advanced after
    ''' RemoveAt because the list shifts down. Example: [null, missing, X] prunes two entries and
    ''' returns X at index 0. The queue is renumbered, saved and redisplayed only when something was
    ''' removed. The editor buttons and live labels are refreshed every time.
    ''' </summary>
    Private Function TryPeekNextQueuedFillMusicTrackPath(ByRef QueueIndex As Integer, ByRef FilePath As String) As Boolean

        ' Fill Music Playlist:
        ' Playback now reads from CurrentFillMusicQueue instead of NextFillMusicPath.
        ' NextFillMusicPath is only a compatibility/cache value used for live display.

        FilePath = ""
        QueueIndex = -1

        If CurrentFillMusicQueue Is Nothing Then Return False

        Dim QueueChanged As Boolean = False
        Dim Index As Integer = 0

        While Index < CurrentFillMusicQueue.Count
            Dim QueueTrack As DatabaseHelper.FillMusicPlaylistTrackSummary = CurrentFillMusicQueue(Index)

            If QueueTrack Is Nothing Then
                CurrentFillMusicQueue.RemoveAt(Index)
                QueueChanged = True
                Continue While
            End If

            If IsUsableFillMusicFile(QueueTrack.FilePath) Then
                QueueIndex = Index
                FilePath = QueueTrack.FilePath
                NextFillMusicPath = FilePath

                If QueueChanged Then
                    RenumberCurrentFillMusicQueue()
                    PersistCurrentFillMusicQueue()
                    RefreshFillMusicCurrentPlaylist()
                End If

                UpdateFillMusicPlaylistEditorButtonStates()
                UpdateLiveFillMusicStatus()
                Return True
            End If

            CurrentFillMusicQueue.RemoveAt(Index)
            QueueChanged = True
        End While

        NextFillMusicPath = ""

        If QueueChanged Then
            RenumberCurrentFillMusicQueue()
            PersistCurrentFillMusicQueue()
            RefreshFillMusicCurrentPlaylist()
        End If

        UpdateFillMusicPlaylistEditorButtonStates()
        UpdateLiveFillMusicStatus()
        Return False

    End Function
    ''' <summary>
    ''' An out-of-range index or a Nothing queue is ignored. After a removal the queue is
    ''' renumbered, saved and redisplayed, and NextFillMusicPath is recomputed, so the Next label
    ''' follows the new head.
    ''' </summary>
    Private Sub RemoveCurrentFillMusicQueueTrackAtIndex(QueueIndex As Integer)

        If CurrentFillMusicQueue Is Nothing Then Exit Sub
        If QueueIndex < 0 OrElse QueueIndex >= CurrentFillMusicQueue.Count Then Exit Sub

        CurrentFillMusicQueue.RemoveAt(QueueIndex)
        RenumberCurrentFillMusicQueue()
        PersistCurrentFillMusicQueue()
        RefreshFillMusicCurrentPlaylist()
        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()
        UpdateFillMusicPlaylistEditorButtonStates()
        UpdateLiveFillMusicStatus()

    End Sub
End Class

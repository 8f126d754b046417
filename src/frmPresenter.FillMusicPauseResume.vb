' Manages the fill-music pipeline around karaoke playback. The pipeline is a wave output fed by an
' audio file reader and tracked together with CurrentFillMusicPath, and this file pauses it,
' resumes it, loads a track without playing it, and retires it; the same file also builds the
' Factory Reset confirmation dialog. When karaoke interrupts fill music, the track path and
' position are recorded. That record is later either resumed at the karaoke tail, resumed by the
' auto-fill check, or abandoned with the track put back at the top of the live queue. Most paths
' end by refreshing the fill buttons and the live status, so the UI follows whatever state the
' shared fields were left in.
Option Strict Off

Imports System.IO
Imports NAudio.Wave

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Both timers are switched off by HandleFillMusicTransitionRuntimeError, so no crossfade step
    ''' or end check keeps running against a pipeline left behind by an audio error.
    ''' </summary>
    Private WithEvents tmrFillMusicEndDetection As Timer
    Private WithEvents tmrFillMusicCrossfade As Timer

    ' If True, Fill Music was manually stopped during the karaoke visual tail. The system must not autostart Fill Music again from that finished karaoke track.

    ' Current fill music playlist state.

    Private Function ShowFactoryResetKaraPlayerConfirmation() As Boolean
        ' Builds the confirmation dialog in code and returns True only when it closes with OK. OK
        ' is the result of the Factory Reset button, which starts disabled; turning it on is left
        ' to the dialog state's TextChanged handler.
        Using Dlg As New Form()
            Dim DialogState As New FactoryResetConfirmationDialogState()
            Dlg.Text = "Factory Reset KaraPlayer"
            Dlg.StartPosition = FormStartPosition.CenterParent
            Dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            Dlg.MinimizeBox = False
            Dlg.MaximizeBox = False
            Dlg.ShowInTaskbar = False
            Dlg.ClientSize = New Size(780, 640)

            Dim MainLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3,
                .Padding = New Padding(18),
                .Margin = New Padding(0)
            }
            ' The warning row takes all the height left over after the fixed 54 px confirmation
            ' box row and the 58 px button row.
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0!))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0!))

            Dim WarningMessage As String = "Factory Reset will return KaraPlayer to Day 0 / first boot." & Environment.NewLine & Environment.NewLine &
                "It will remove KaraPlayer's local database state, including:" & Environment.NewLine &
                "- venues" & Environment.NewLine &
                "- singers" & Environment.NewLine &
                "- singer history and repertoire" & Environment.NewLine &
                "- queue and show state" & Environment.NewLine &
                "- local song catalogue records" & Environment.NewLine &
                "- fill music playlists stored in KaraPlayer" & Environment.NewLine &
                "- online request settings and local request records" & Environment.NewLine &
                "- saved KaraPlayer settings" & Environment.NewLine & Environment.NewLine &
                "KaraPlayer will first create a safety backup and retire online venue records it can prove belong to this installation." & Environment.NewLine & Environment.NewLine &
                "It will not touch your karaoke files, music files, backup files, PHP/server files or private server configuration." & Environment.NewLine & Environment.NewLine &
                "To continue, type FACTORY RESET below."

            Dim WarningLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 1,
                .Padding = New Padding(0),
                .Margin = New Padding(0)
            }
            ' The 64 px glyph column matches the 64 px left margin of the confirmation box, so the
            ' box lines up under the warning text rather than under the icon.
            WarningLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 64.0!))
            WarningLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))

            Dim WarningGlyph As New Label() With {
                .Dock = DockStyle.Top,
                .AutoSize = False,
                .Text = ChrW(&H26A0),
                .TextAlign = ContentAlignment.TopCenter,
                .Font = New Font("Segoe UI Symbol", 30.0!, FontStyle.Regular),
                .Height = 58,
                .Margin = New Padding(0, 4, 10, 0)
            }

            Dim WarningScrollSurface As New Panel() With {
                .Dock = DockStyle.Fill,
                .AutoScroll = True,
                .Margin = New Padding(0)
            }
            ' A MaximumSize of 650 wide and 0 high wraps the text at 650 px with no height limit,
            ' and the AutoScroll panel around it scrolls whatever does not fit.
            Dim WarningText As New Label() With {
                .AutoSize = True,
                .MaximumSize = New Size(650, 0),
                .Text = WarningMessage,
                .Font = New Font("Arial Narrow", 14.0!, FontStyle.Regular),
                .Margin = New Padding(0)
            }
            WarningScrollSurface.Controls.Add(WarningText)

            WarningLayout.Controls.Add(WarningGlyph, 0, 0)
            WarningLayout.Controls.Add(WarningScrollSurface, 1, 0)

            DialogState.ConfirmationText = New TextBox() With {
                .Dock = DockStyle.Fill,
                .Font = New Font("Arial Narrow", 16.0!, FontStyle.Bold),
                .TextAlign = HorizontalAlignment.Center,
                .Margin = New Padding(64, 8, 0, 8)
            }

            ' With right-to-left flow, the first control added (Cancel) sits at the far right and
            ' Factory Reset sits to its left.
            Dim ButtonPanel As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 8, 0, 0),
                .Margin = New Padding(0)
            }
            Dim Cancel As New Button()
            Cancel.Text = "Cancel"
            Cancel.Width = 150
            Cancel.Height = 42
            Cancel.DialogResult = DialogResult.Cancel
            Cancel.Font = New Font("Arial Narrow", 12.0!, FontStyle.Regular)
            Cancel.Margin = New Padding(12, 0, 0, 0)
            Dim FactoryReset As New Button()
            FactoryReset.Text = "Factory Reset"
            FactoryReset.Width = 170
            FactoryReset.Height = 42
            FactoryReset.Enabled = False
            FactoryReset.DialogResult = DialogResult.OK
            FactoryReset.Font = New Font("Arial Narrow", 12.0!, FontStyle.Bold)
            FactoryReset.Margin = New Padding(0)
            DialogState.FactoryResetButton = FactoryReset

            ' The handler lives on DialogState, which holds the text box and the button it may
            ' enable, so the rule for enabling the button is kept out of this method.
            AddHandler DialogState.ConfirmationText.TextChanged, AddressOf DialogState.HandleConfirmationTextChanged

            ButtonPanel.Controls.Add(Cancel)
            ButtonPanel.Controls.Add(FactoryReset)

            MainLayout.Controls.Add(WarningLayout, 0, 0)
            MainLayout.Controls.Add(DialogState.ConfirmationText, 0, 1)
            MainLayout.Controls.Add(ButtonPanel, 0, 2)
            Dlg.Controls.Add(MainLayout)
            ' Enter maps to Factory Reset and Esc to Cancel; both buttons carry a DialogResult, so
            ' either one closes the modal dialog without a click handler.
            Dlg.AcceptButton = FactoryReset
            Dlg.CancelButton = Cancel

            ' A styling failure is ignored so that the dialog still opens. The glyph colour is set
            ' after styling so the theme cannot replace it, and it is skipped too if styling
            ' throws.
            Try
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(Dlg, KaraPlayerThemeArea.Management)
                WarningGlyph.ForeColor = Color.Goldenrod
            Catch
            End Try
            ' Mono sizes an AutoSize label by its unwrapped lines, so the lines wrapped at its
            ' maximum width fell off the bottom; there it is kept as high as its wrapped text.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then WarningText.MinimumSize = New Size(0, WarningText.GetPreferredSize(WarningText.MaximumSize).Height)
            DialogState.ConfirmationText.Focus()
            ' Me becomes the dialog's owner, which keeps it centred on the presenter; the Using
            ' block disposes the form and its child controls once it closes.
            Return Dlg.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Detaches and clears the main fill pipeline, then hands the old output and reader to
    ''' RetirePipeline together.
    ''' </summary>
    Private Sub DisposeMainFillMusicOnly(ClearCurrentPath As Boolean)
        Dim OldOutput As QuiescentWaveOutEvent = FillMusicOutput
        Dim OldReader As AudioFileReader = FillMusicReader

        If OldOutput IsNot Nothing Then
            ' Unhooking first means that stopping the retired output cannot raise
            ' FillMusicOutput_PlaybackStopped and make the handler act on whatever pipeline
            ' replaces it.
            RemoveHandler OldOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped
        End If

        ' The fields are cleared before retirement, so any code reached while the old objects shut
        ' down sees no main pipeline.
        FillMusicOutput = Nothing
        FillMusicReader = Nothing
        FillMusicAudioMonitor = Nothing

        ' With False the path survives, so callers can still tell which track was current after
        ' the audio objects are gone.
        If ClearCurrentPath Then
            CurrentFillMusicPath = ""
        End If

        QuiescentWaveOutEvent.RetirePipeline(OldOutput, New IDisposable() {OldReader})
    End Sub

    Private Function IsFillMusicPlaying() As Boolean
        Return FillMusicOutput IsNot Nothing AndAlso FillMusicOutput.PlaybackState = PlaybackState.Playing
    End Function

    Private Function IsFillMusicPaused() As Boolean
        ' Paused also needs the reader, because resuming resets its Volume.
        Return FillMusicOutput IsNot Nothing AndAlso FillMusicReader IsNot Nothing AndAlso FillMusicOutput.PlaybackState = PlaybackState.Paused
    End Function

    Private Function IsFillMusicLoaded() As Boolean
        ' A track whose reader sits at its end counts as not loaded, even though the output and
        ' reader still exist.
        Return FillMusicOutput IsNot Nothing AndAlso FillMusicReader IsNot Nothing AndAlso Not IsFillMusicAtEnd() AndAlso Not String.IsNullOrWhiteSpace(CurrentFillMusicPath)
    End Function

    ''' <summary>
    ''' Treats the track as finished within 100 ms of its length. For example, with a TotalTime of
    ''' 3:00.000 and a CurrentTime of 2:59.950, the check 2:59.950 &gt;= 2:59.900 holds. A zero or
    ''' unknown length, or a reader that throws, gives False.
    ''' </summary>
    Private Function IsFillMusicAtEnd() As Boolean
        If FillMusicReader Is Nothing Then Return False

        Try
            If FillMusicReader.TotalTime <= TimeSpan.Zero Then Return False
            Return FillMusicReader.CurrentTime >= FillMusicReader.TotalTime.Subtract(TimeSpan.FromMilliseconds(100))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pauses only a playing output. When there is no output, or it is stopped or already paused,
    ''' the method just refreshes the UI.
    ''' </summary>
    Private Sub PauseFillMusic()
        If FillMusicOutput Is Nothing Then
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return
        End If

        If FillMusicOutput.PlaybackState <> PlaybackState.Playing Then
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return
        End If

        Try
            ' A failure to pause is swallowed, and the status timer is still stopped so the
            ' position display freezes either way.
            FillMusicOutput.Pause()
        Catch
        End Try

        StopFillMusicStatusTimer()
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
    End Sub

    Private Sub ResumeFillMusic(Optional ForceFadeIn As Boolean = False)
        ' A fade-in is used when the caller asks for one, or when fill music takes over from
        ' karaoke that was paused for it.
        Dim ShouldFadeIn As Boolean = ForceFadeIn OrElse IsKaraokePausedForManualFillMusic()

        ' With no pipeline there is nothing to resume, so the call becomes a manual start of the
        ' next queued track.
        If FillMusicOutput Is Nothing OrElse FillMusicReader Is Nothing Then
            StartManualFillMusic()
            Return
        End If

        ' Karaoke that is blocking the controls refuses a plain resume, but a fading takeover may
        ' proceed.
        If IsKaraokeBlockingFillMusicControls() AndAlso Not ShouldFadeIn Then
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return
        End If

        Try
            If IsFillMusicAutoStartEnabled() Then FillMusicAutoStartArmed = True

            If ShouldFadeIn Then
                ' For a fade the reader starts silent, and BeginFillMusicFadeIn raises it once
                ' Play has begun.
                FillMusicReader.Volume = 0.0!
            Else
                FillMusicReader.Volume = GetFillMusicPlaybackVolumeScalar()
            End If

            ' The envelope is reset before Play, so a fill-to-karaoke ramp left over from earlier
            ' does not shape the resumed audio.
            FillToKaraokeEnvelope.Reset()
            FillMusicOutput.Play()
            ' The interrupted record is cleared only after Play succeeds; if Play throws, the
            ' record stays pending.
            If FillMusicInterruptedResumePending Then ClearInterruptedFillMusicResumeState()
            StartFillMusicStatusTimer()

            If ShouldFadeIn Then
                BeginFillMusicFadeIn()
            End If
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Fill Music Resume Error", "KaraPlayer could not resume the fill music track." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
    End Sub

    ''' <summary>
    ''' Loads a track ready to play but leaves it stopped. It returns False, without touching the
    ''' current pipeline, when the file is not usable.
    ''' </summary>
    Private Function TryLoadPausedFillMusicFile(FilePath As String) As Boolean
        If Not IsUsableFillMusicFile(FilePath) Then Return False

        Try
            DisposeFillMusic()
            CurrentFillMusicPath = FilePath
            FillMusicReader = New AudioFileReader(CurrentFillMusicPath)
            FillMusicReader.Volume = GetFillMusicPlaybackVolumeScalar()
            FillMusicAudioMonitor = Nothing
            ' The effective end is computed per path from the reader's full length and stored for
            ' the end-detection logic.
            CurrentFillMusicEffectiveEndTime = GetFillMusicEffectiveEndTime(CurrentFillMusicPath, FillMusicReader.TotalTime)

            FillMusicOutput = CreateFillMusicWaveOutEvent()
            AddHandler FillMusicOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped
            FillMusicOutput.Init(FillMusicReader)

            PrimeNextFillMusicTrack(CurrentFillMusicPath)

            ' Nothing is playing yet, so end detection and the status timer are stopped; otherwise
            ' they would tick against the stopped track.
            StopFillMusicEndDetection()
            StopFillMusicStatusTimer()

            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return True
        Catch ex As Exception
            ' On any load failure the half-built pipeline is disposed before the error is shown,
            ' so no reader or output remains with a stale path.
            DisposeFillMusic()
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            frmKaraPlayerDialog.ShowError(Me, "Fill Music Playback Error", "KaraPlayer could not load this fill music track." & Environment.NewLine & Environment.NewLine & FilePath & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            Return False
        End Try
    End Function

    Private Sub ClearInterruptedFillMusicResumeState()
        FillMusicInterruptedResumePending = False
        InterruptedFillMusicPath = ""
        InterruptedFillMusicPosition = TimeSpan.Zero
    End Sub

    ''' <summary>
    ''' Gives up on resuming the interrupted track and, when it can be found in the catalogue, puts
    ''' it back at the top of the live queue so it plays again from the start.
    ''' </summary>
    Private Sub AbandonInterruptedFillMusicResumeAndReturnTrackToLiveQueue()
        Dim TrackPath As String = If(InterruptedFillMusicPath, "").Trim()
        ' The current path is the fallback when no interrupted path was recorded.
        If String.IsNullOrWhiteSpace(TrackPath) Then TrackPath = If(CurrentFillMusicPath, "").Trim()

        Dim RestoredTrack As DatabaseHelper.FillMusicTrackSummary = Nothing
        If Not String.IsNullOrWhiteSpace(TrackPath) AndAlso File.Exists(TrackPath) Then
            Try
                ' A failed lookup leaves RestoredTrack as Nothing, and the method then only stops
                ' playback and refreshes the UI.
                RestoredTrack = DatabaseHelper.GetFillMusicTrackByFilePath(TrackPath)
            Catch
            End Try
        End If

        ' The record is cleared before stopping, so nothing reached through the stop can resume
        ' it.
        ClearInterruptedFillMusicResumeState()
        If IsFillMusicLoaded() Then StopFillMusicImmediately()

        If RestoredTrack Is Nothing OrElse RestoredTrack.FillMusicTrackID <= 0 Then
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return
        End If

        ' If the reader is still at its end, the track has already been heard; the method advances
        ' to the next queued track instead of requeuing this one.
        If IsFillMusicAtEnd() Then
            KaraPlayerDiagnosticsHelper.LogEvent("Fill music resume found a finished track; advancing to the next queued track. Path=" & CurrentFillMusicPath)
            DisposeFillMusic()
            StartNextRandomFillMusicTrack(False, True)
            Return
        End If

        If Not CurrentFillMusicQueueContainsTrack(RestoredTrack.FillMusicTrackID) Then
            ' The requeued entry has no playlist-track row (ID 0) and SortOrder 1.
            ' RenumberCurrentFillMusicQueue then renumbers the whole list before it is persisted.
            CurrentFillMusicQueue.Insert(0, New DatabaseHelper.FillMusicPlaylistTrackSummary() With {
                .FillMusicPlaylistTrackID = 0,
                .FillMusicPlaylistID = CurrentFillMusicPlaylistID,
                .FillMusicTrackID = RestoredTrack.FillMusicTrackID,
                .SortOrder = 1,
                .FilePath = RestoredTrack.FilePath,
                .FileName = RestoredTrack.FileName,
                .Artist = RestoredTrack.Artist,
                .Title = RestoredTrack.Title,
                .DurationSeconds = RestoredTrack.DurationSeconds
            })
            RenumberCurrentFillMusicQueue()
            PersistCurrentFillMusicQueue()
            RefreshFillMusicCurrentPlaylist()
            SelectCurrentFillMusicQueueTrack(RestoredTrack.FillMusicTrackID)
        Else
            RefreshFillMusicCurrentPlaylist()
        End If

        ' The next path is read again because the head of the queue may have changed.
        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
    End Sub

    ''' <summary>
    ''' Records the playing track and position for a later resume and returns True. It does not
    ''' pause the output itself. It declines during a crossfade, when nothing is playing, or when
    ''' the file is no longer on disk.
    ''' </summary>
    Private Function TryPauseFillMusicForKaraokeInterruption() As Boolean
        If Not IsPauseInterruptedFillMusicEnabled() Then Return False
        If FillMusicCrossfadeActive Then Return False
        If FillMusicOutput Is Nothing OrElse FillMusicReader Is Nothing Then Return False
        If FillMusicOutput.PlaybackState <> PlaybackState.Playing Then Return False
        If String.IsNullOrWhiteSpace(CurrentFillMusicPath) OrElse Not File.Exists(CurrentFillMusicPath) Then Return False

        InterruptedFillMusicPath = CurrentFillMusicPath
        InterruptedFillMusicPosition = FillMusicReader.CurrentTime
        FillMusicInterruptedResumePending = True

        ' Stops any fade-in in progress so that it does not keep raising volume on the interrupted
        ' track.
        tmrFillMusicFadeIn.Enabled = False

        Return True
    End Function

    ''' <summary>
    ''' Resumes the recorded track only when the same path, compared case-insensitively, is still
    ''' loaded. Each failed check clears the record so that it cannot fire later against a different
    ''' track.
    ''' </summary>
    Private Function ResumeInterruptedFillMusicIfPending(Optional FadeIn As Boolean = False) As Boolean
        If Not FillMusicInterruptedResumePending Then Return False

        If Not IsPauseInterruptedFillMusicEnabled() Then
            ClearInterruptedFillMusicResumeState()
            Return False
        End If

        If FillMusicOutput Is Nothing OrElse FillMusicReader Is Nothing Then
            ClearInterruptedFillMusicResumeState()
            Return False
        End If

        If Not String.Equals(CurrentFillMusicPath, InterruptedFillMusicPath, StringComparison.OrdinalIgnoreCase) Then
            ClearInterruptedFillMusicResumeState()
            Return False
        End If

        ' A plain resume restores full volume here, because an interrupted fade may have left the
        ' reader quiet.
        If Not FadeIn Then FillMusicReader.Volume = GetFillMusicPlaybackVolumeScalar()
        ResumeFillMusic(FadeIn)

        ' Returns True only if the output is actually playing afterwards; a refused or failed
        ' resume gives False.
        If Not IsFillMusicPlaying() Then Return False

        Return True
    End Function


    ''' <summary>
    ''' Ready only if the output is paused rather than stopped or disposed, the file still exists,
    ''' and the loaded path is still the recorded one.
    ''' </summary>
    Private Function IsInterruptedFillMusicReadyForKaraokeTail() As Boolean
        If Not FillMusicInterruptedResumePending Then Return False
        If Not IsPauseInterruptedFillMusicEnabled() Then Return False
        If Not IsFillMusicPaused() Then Return False
        If String.IsNullOrWhiteSpace(InterruptedFillMusicPath) OrElse Not File.Exists(InterruptedFillMusicPath) Then Return False
        Return String.Equals(CurrentFillMusicPath, InterruptedFillMusicPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Resumes the interrupted track as the karaoke tail starts. With cached timing and intro fill
    ''' turned on, the fade-in is dropped and the track comes back at full volume.
    ''' </summary>
    Private Function StartInterruptedFillMusicKaraokeTail(Optional FadeIn As Boolean = False) As Boolean
        If HasCachedCurrentTiming() AndAlso IsFillMusicIntroFillEnabled() Then FadeIn = False
        If Not IsInterruptedFillMusicReadyForKaraokeTail() Then Return False

        Dim PreviousVisualTailActive As Boolean = KaraokeVisualTailActive
        Dim PreviousBoundaryEndFillStarted As Boolean = KaraokeBoundaryEndFillStarted
        Dim PreviousBoundaryFadeStarted As Boolean = KaraokeBoundaryFillFadeStarted

        ' The three tail flags are raised before the resume and restored from the saved copies if
        ' it fails, so a refused resume leaves the karaoke tail state unchanged.
        KaraokeVisualTailActive = True
        KaraokeBoundaryEndFillStarted = True
        KaraokeBoundaryFillFadeStarted = True

        If Not ResumeInterruptedFillMusicIfPending(FadeIn) Then
            KaraokeVisualTailActive = PreviousVisualTailActive
            KaraokeBoundaryEndFillStarted = PreviousBoundaryEndFillStarted
            KaraokeBoundaryFillFadeStarted = PreviousBoundaryFadeStarted
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return False
        End If

        ' When no effective end was computed, the track's full length is used so that end
        ' detection has a limit.
        If CurrentFillMusicEffectiveEndTime <= TimeSpan.Zero Then CurrentFillMusicEffectiveEndTime = FillMusicReader.TotalTime
        FillMusicAutoStartArmed = True
        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

        ' This timestamp lets StartAutoFillMusicIfRequired skip a second start for 45 seconds
        ' after this promotion.
        LastKaraokeToFillPromotionUtc = DateTime.UtcNow
        StartFillMusicStatusTimer()
        StartFillMusicEndDetection()
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
        Return True
    End Function

    ''' <summary>
    ''' Recovers from an audio error during a fill transition. It drops the incoming track and keeps
    ''' the main track going where it can. Calls made off the UI thread are re-posted with
    ''' BeginInvoke, and they are dropped when the form has no handle yet.
    ''' </summary>
    Private Sub HandleFillMusicTransitionRuntimeError(ContextText As String, ex As Exception, Optional FilePath As String = "")
        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            If IsHandleCreated Then
                Try
                    BeginInvoke(New Action(Sub() HandleFillMusicTransitionRuntimeError(ContextText, ex, FilePath)))
                Catch
                End Try
            End If

            Return
        End If

        Try
            ' Each step has its own Try, so one failing step does not skip the later resets.
            If tmrFillMusicCrossfade IsNot Nothing Then tmrFillMusicCrossfade.Enabled = False
        Catch
        End Try

        Try
            If tmrFillMusicEndDetection IsNot Nothing Then tmrFillMusicEndDetection.Enabled = False
        Catch
        End Try

        FillMusicCrossfadeActive = False
        FillMusicCrossfadeStepNumber = 0
        FillMusicEndQuietMilliseconds = 0

        Try
            DisposeIncomingFillMusic()
        Catch
        End Try

        Try
            ' Below 0.05 the main track was probably mid-fade, so it is set back to normal
            ' playback volume rather than left near silent.
            If FillMusicReader IsNot Nothing AndAlso FillMusicReader.Volume < 0.05F Then
                FillMusicReader.Volume = GetFillMusicPlaybackVolumeScalar()
            End If
        Catch
        End Try

        ' The text is built as context | File: path | message, and anything past 1000 characters
        ' is cut off before it is stored.
        Dim FriendlyMessage As String = (ContextText & "").Trim()
        If Not String.IsNullOrWhiteSpace(FilePath) Then FriendlyMessage = FriendlyMessage & " | File: " & FilePath
        If ex IsNot Nothing Then FriendlyMessage = FriendlyMessage & " | " & ex.Message
        If FriendlyMessage.Length > 1000 Then FriendlyMessage = FriendlyMessage.Substring(0, 1000)

        Try
            ' The time is saved in UTC next to the message, so the last transition error can be
            ' read back later.
            DatabaseHelper.SaveSettingValue("LastFillMusicTransitionErrorUtc", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
            DatabaseHelper.SaveSettingValue("LastFillMusicTransitionError", FriendlyMessage)
        Catch
        End Try

        Try
            If lblLiveFillMusicMode IsNot Nothing Then lblLiveFillMusicMode.Text = "Fill transition skipped after an audio error."
        Catch
        End Try

        Try
            ' Timers are restarted only if the main track is still playing; otherwise the status
            ' timer is stopped.
            If FillMusicOutput IsNot Nothing AndAlso FillMusicReader IsNot Nothing AndAlso FillMusicOutput.PlaybackState = PlaybackState.Playing Then
                StartFillMusicStatusTimer()
                StartFillMusicEndDetection()
            Else
                StopFillMusicStatusTimer()
            End If
        Catch
        End Try

        Try
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
        Catch
        End Try
    End Sub

    Private Sub StartManualFillMusic()
        ' Karaoke paused for manual fill music may be taken over; any other blocking karaoke makes
        ' the method show a warning and return.
        Dim CanTakeOverFromKaraoke As Boolean = IsKaraokePausedForManualFillMusic()

        If IsKaraokeBlockingFillMusicControls() AndAlso Not CanTakeOverFromKaraoke Then
            frmKaraPlayerDialog.ShowWarning(Me, "Karaoke Playback Active", "Fill music cannot be started while a karaoke track is playing.", "OK")
            UpdateFillMusicButtonState()
            Return
        End If

        ' Arming here lets the automatic logic carry on after this manual start, when auto-start
        ' is enabled.
        If IsFillMusicAutoStartEnabled() Then FillMusicAutoStartArmed = True

        ' Restart Fill Music always moves to the next track in the active fill music queue.
        StartNextRandomFillMusicTrack(True, CanTakeOverFromKaraoke)
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
    End Sub

    ''' <summary>
    ''' Decides after karaoke whether to start fill music; the checks run in a fixed priority order.
    ''' A pending handover exits at once with no log. Otherwise the checks are, in turn: a manual
    ''' stop during the tail, auto-start turned off, a recent promotion that is still playing,
    ''' karaoke still active, a pending interrupted resume, fill already playing, a paused or loaded
    ''' track, and finally the next queued track.
    ''' </summary>
    Private Sub StartAutoFillMusicIfRequired()
        If FillHandoverPending Then Return

        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill evaluation starting. " & "AutoStartEnabled=" & IsFillMusicAutoStartEnabled().ToString() & "; " & "KaraokePlaybackActive=" & IsKaraokePlaybackActive().ToString() & "; " & "FillPlaying=" & IsFillMusicPlaying().ToString() & "; " & "FillLoaded=" & IsFillMusicLoaded().ToString() & "; " & "FillPaused=" & IsFillMusicPaused().ToString() & "; " & "CrossfadeActive=" & FillMusicCrossfadeActive.ToString() & "; " & "ManualStopDuringTail=" & FillMusicManualStopRequestedDuringKaraokeTail.ToString() & "; " & "LastKaraokeToFillPromotionUtc=" & If(LastKaraokeToFillPromotionUtc = DateTime.MinValue, "", LastKaraokeToFillPromotionUtc.ToString("O")))

        ' The flag applies only once. It is cleared here, so only the next evaluation after a
        ' manual stop is suppressed.
        If FillMusicManualStopRequestedDuringKaraokeTail Then
            FillMusicManualStopRequestedDuringKaraokeTail = False
            FillMusicAutoStartArmed = False
            ClearInterruptedFillMusicResumeState()
            NextFillMusicPath = ""
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill skipped because fill was manually stopped during karaoke tail.")
            Return
        End If

        If Not IsFillMusicAutoStartEnabled() Then
            FillMusicAutoStartArmed = False
            ClearInterruptedFillMusicResumeState()
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill skipped because auto-start is disabled.")
            Return
        End If

        If LastKaraokeToFillPromotionUtc > DateTime.MinValue Then
            Dim AgeMilliseconds As Double = (DateTime.UtcNow - LastKaraokeToFillPromotionUtc).TotalMilliseconds

            ' A promotion 12,000 ms ago with fill playing is skipped. A negative age, where the
            ' clock moved backwards, does not count as recent.
            If AgeMilliseconds >= 0 AndAlso AgeMilliseconds <= 45000 AndAlso (IsFillMusicPlaying() OrElse FillMusicCrossfadeActive) Then
                Dim CurrentFillState As String = If(FillMusicOutput Is Nothing, "NoOutput", FillMusicOutput.PlaybackState.ToString())
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill skipped because recent karaoke-to-fill promotion is already playing. PromotionAgeMilliseconds=" & AgeMilliseconds.ToString("0") & "; FillState=" & CurrentFillState)
                Return
            End If
        End If

        ' While karaoke plays, the method only arms auto-start and records the next usable path;
        ' the start itself waits for a later call.
        If IsKaraokePlaybackActive() Then
            If IsUsableFillMusicFile(GetNextQueuedFillMusicTrackPath()) Then
                FillMusicAutoStartArmed = True
                NextFillMusicPath = GetNextQueuedFillMusicTrackPath()
            End If

            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill armed but deferred because karaoke is still active. NextFillPath=" & NextFillMusicPath)
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return
        End If

        ' The interrupted track takes priority over a new one, and it comes back with a fade-in.
        If ResumeInterruptedFillMusicIfPending(True) Then
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill resumed interrupted fill music.")
            Return
        End If

        If IsFillMusicPlaying() OrElse FillMusicCrossfadeActive Then
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill skipped because fill is already playing or crossfading.")
            Return
        End If

        ' A paused track that has not finished, or one still loaded, is resumed with a fade rather
        ' than replaced.
        If (IsFillMusicPaused() AndAlso Not IsFillMusicAtEnd()) OrElse IsFillMusicLoaded() Then
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill resuming loaded/paused fill music. CurrentFillPath=" & CurrentFillMusicPath)
            ResumeFillMusic(True)
            Return
        End If

        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

        ' With no usable queued track, auto-start is disarmed so later checks do not keep trying
        ' to start it.
        If Not IsUsableFillMusicFile(NextFillMusicPath) Then
            FillMusicAutoStartArmed = False
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill skipped because no usable next fill track was queued.")
            Return
        End If

        FillMusicAutoStartArmed = True
        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke-to-fill diagnostic: auto-fill starting next fill track with fade-in. NextFillPath=" & NextFillMusicPath)
        StartPreparedKaraokeFill(NextFillMusicPath)
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
    End Sub

End Class

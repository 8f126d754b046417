' Imports fill music from an intake folder into the configured fill library and shows its progress
' in a modal dialog that refuses to close until the background work finishes or fails. Handles the
' fill output's PlaybackStopped event by filtering out stale or expected stops, taking a snapshot
' of the track state on the raising thread, and posting it to the UI thread for a FillStoppedState
' to act on. Runs fill fade-outs with tmrFillMusicFade and FillToKaraokeEnvelope:
' BeginFillMusicFadeOut arms both, and each tick waits for the envelope to finish, then either
' pauses the output for a later resume or stops and disposes it. Decides how fill music reacts
' when karaoke starts (arm an intro-fill transition, fade out, or stop at once), and wires and
' refreshes the playlist editor's grids, combo box and buttons. IgnoreNextFillMusicStoppedEvent
' links the code that stops the output on purpose to the stopped handler, which consumes it.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports NAudio.Wave
Imports SoundTouch

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a 4-column, 2-row table with the heading on row 0 and the read-only path box plus
    ''' three buttons on row 1. When initialPath is Nothing, the path comes from the stored
    ''' FillIntakeSetting value.
    ''' </summary>
    Private Function BuildFillMusicIntakePanel(Optional initialPath As String = Nothing) As Control

        Dim t As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 2,
            .Margin = New Padding(32, 3, 0, 0)
        }

        ' Column 0 is the only percentage column, so the path box takes all the width the three
        ' fixed button columns (82, 65 and 85 px) leave over.
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        For Each v As Integer In {82, 65, 85}
            t.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, v))
        Next

        ' Row 0 is fixed at 22 px for the heading, and row 1 takes the remaining height.
        t.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        t.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim l As New Label() With {
            .Text = "Fill music intake folder",
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Margin = Padding.Empty
        }

        t.Controls.Add(l, 0, 0)
        ' The heading spans all four columns so it also runs above the buttons.
        t.SetColumnSpan(l, 4)

        ' fillIntakePath is a form field that the browse, open and import handlers read later.
        ' Because it is read-only, the user can only change it through Browse.
        fillIntakePath = New TextBox() With {
            .ReadOnly = True,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 4, 0),
            .Text = If(initialPath, DatabaseHelper.GetSettingValue(FillIntakeSetting))
        }
        t.Controls.Add(fillIntakePath, 0, 1)

        Dim btnBrowse As New Button() With {
            .Text = "Browse",
            .Margin = New Padding(0, 2, 4, 0)
        }

        Dim btnOpen As New Button() With {
            .Text = "Open",
            .Margin = New Padding(0, 2, 4, 0)
        }

        Dim btnImport As New Button() With {
            .Text = "Import",
            .Margin = New Padding(0, 2, 0, 0),
            .Tag = "Primary"
        }

        ' Each button gets a fixed height of 32 and is anchored left and right, so it stretches to
        ' fill its absolute-width column.
        For Each b In {btnBrowse, btnOpen, btnImport}
            b.AutoSize = False
            b.Height = 32
            b.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            b.TextAlign = ContentAlignment.MiddleCenter
            b.Padding = Padding.Empty
        Next

        t.Controls.Add(btnBrowse, 1, 1)
        t.Controls.Add(btnOpen, 2, 1)
        t.Controls.Add(btnImport, 3, 1)

        AddHandler btnBrowse.Click, AddressOf cmdBrowseFillIntake_Click
        AddHandler btnOpen.Click, AddressOf cmdOpenFillIntake_Click
        AddHandler btnImport.Click, AddressOf ImportFillIntake

        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(
            t,
            KaraPlayerThemeArea.Management
        )

        Return t

    End Function

    ''' <summary>
    ''' Starts the folder dialog at the current path when that folder still exists. On OK it updates
    ''' both the text box and the stored setting, so the choice survives a restart. Cancel leaves
    ''' both unchanged.
    ''' </summary>
    Private Sub cmdBrowseFillIntake_Click(sender As Object, e As EventArgs)

        Using FolderDialog As New FolderBrowserDialog()
            FolderDialog.Description = "Choose the fill music intake folder"
            If IO.Directory.Exists(fillIntakePath.Text) Then FolderDialog.SelectedPath = fillIntakePath.Text
            If FolderDialog.ShowDialog(Me) <> DialogResult.OK Then Return
            fillIntakePath.Text = FolderDialog.SelectedPath
            DatabaseHelper.SaveSettingValue(FillIntakeSetting, FolderDialog.SelectedPath)
        End Using

    End Sub

    ''' <summary>
    ''' A path that no longer exists is ignored without a message. A shell failure is shown as a
    ''' warning that includes the exception text.
    ''' </summary>
    Private Sub cmdOpenFillIntake_Click(sender As Object, e As EventArgs)

        Dim intakeFolder As String = fillIntakePath.Text.Trim()
        If Not IO.Directory.Exists(intakeFolder) Then Return
        Try
            StartInShell(New ProcessStartInfo() With {.FileName = intakeFolder, .UseShellExecute = True})
        Catch ex As Exception
            frmKaraPlayerDialog.ShowWarning(Me, "Fill music intake", "The intake folder could not be opened." & Environment.NewLine & ex.Message, "OK")
        End Try

    End Sub

    ''' <summary>
    ''' Checks both folders, then opens a status dialog whose Shown handler starts the import on a
    ''' background task. Progress lines, the database sync, the list refresh and the summary all
    ''' follow, and only then can the dialog close.
    ''' </summary>
    Private Sub ImportFillIntake(sender As Object, e As EventArgs)

        ' The click is ignored without any message while FillMusicFolderScanInProgress is set.
        If FillMusicFolderScanInProgress Then
            Return
        End If

        ' Both folders are read once here. The background task captures these locals, so later
        ' edits to the text box do not affect an import that is already running.
        Dim intakeFolder As String = fillIntakePath.Text.Trim()
        Dim libraryFolder As String = GetConfiguredFillMusicFolder()

        If Not (
            IO.Directory.Exists(intakeFolder) AndAlso
            IO.Directory.Exists(libraryFolder)
        ) Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "Fill music intake",
                "Choose an available intake folder and fill music library first.",
                "OK"
            )
            Return
        End If

        ' A new dialog is built for each import and is disposed in the Finally block after
        ' ShowDialog returns.
        Dim dlg As New Form() With {
            .Text = "Import fill music",
            .Size = New Size(630, 300),
            .MinimumSize = New Size(530, 280),
            .StartPosition = FormStartPosition.CenterParent,
            .MinimizeBox = False,
            .MaximizeBox = False
        }

        Try
            Dim txtStatus As New TextBox() With {
                .Multiline = True,
                .ReadOnly = True,
                .ScrollBars = ScrollBars.Vertical,
                .Dock = DockStyle.Fill
            }

            Dim btnClose As New Button() With {
                .Text = "Close",
                .Dock = DockStyle.Bottom,
                .Height = 42,
                .Enabled = False
            }

            dlg.Padding = New Padding(12)
            dlg.Controls.Add(txtStatus)
            dlg.Controls.Add(btnClose)

            KaraPlayerStyleHelper.ApplyDialogFormStyle(dlg)

            ' This flag is shared by the FormClosing handler and the UI callbacks. It is cleared
            ' when the dialog is shown and set again only by the success or failure callback.
            Dim importCanClose As Boolean = True

            AddHandler btnClose.Click, Sub()
                                           dlg.Close()
                                       End Sub

            ' While the flag is False, every close attempt is cancelled, including the title-bar
            ' X. This keeps the dialog on screen until the import ends.
            AddHandler dlg.FormClosing, Sub(senderDialog, eDialog)

                                            If Not importCanClose Then
                                                eDialog.Cancel = True
                                                Return
                                            End If

                                        End Sub

            ' Starting the work in Shown means the dialog is already visible before the first
            ' progress line arrives.
            AddHandler dlg.Shown, Sub()

                                      KaraPlayerUiHost.SafeInvoke(dlg,
                                          Sub()

                                              btnClose.Enabled = False
                                              importCanClose = False
                                              Cursor.Current = Cursors.WaitCursor

                                              dlg.Refresh()

                                          End Sub)

                                      ' Task.Run puts the import on a thread-pool thread, so every
                                      ' touch of the dialog's controls from this point goes
                                      ' through KaraPlayerUiHost.SafeInvoke on dlg.
                                      Task.Run(Sub()

                                                   ' The Progress instance is created on the pool
                                                   ' thread, where there is no UI synchronization
                                                   ' context, so its callback can run off the UI
                                                   ' thread. That is why each message is marshalled
                                                   ' again through SafeInvoke before AppendText.
                                                   Dim result = FillMusicIntakeHelper.Import(
                                                       intakeFolder,
                                                       libraryFolder,
                                                       New Progress(Of String)(Sub(msg)

                                                           KaraPlayerUiHost.SafeInvoke(dlg,
                                                               Sub()

                                                                   txtStatus.AppendText(msg & Environment.NewLine)
                                                                   dlg.Refresh()

                                                               End Sub)
                                                       End Sub)
                                                   )

                                                   ' Once the import returns, the database is saved and
                                                   ' the lists are refreshed before the summary is
                                                   ' shown and the Close button is enabled.
                                                   ' Persist the updated fill library.
                                                   DatabaseHelper.SyncFillMusicTracksFromFiles(result.Paths, Nothing, Nothing)

                                                   ' The playlist and library lists are refreshed on
                                                   ' the UI thread only after
                                                   ' SyncFillMusicTracksFromFiles has returned, so they
                                                   ' read the updated database.
                                                   KaraPlayerUiHost.SafeInvoke(dlg,
                                                       Sub()

                                                           txtStatus.AppendText(Environment.NewLine)

                                                           ' Refresh playlist editor
                                                           ' without suppressing UI feedback.
                                                           RefreshFillMusicSavedPlaylists()
                                                           RefreshFillMusicFolderTracks()
                                                           UpdateFillMusicPlaylistEditorButtonStates()

                                                           ' For example, 3 added, 2 existing and 1 issue
                                                           ' prints "Imported: 3", "Skipped, already imported:
                                                           ' 2" and "Issues: 1", followed by that issue's text.
                                                           ' Issues are joined one per line.
                                                           txtStatus.AppendText(
                                                               $"Import completed.{Environment.NewLine}{Environment.NewLine}" &
                                                               $"Imported: {result.Added}{Environment.NewLine}" &
                                                               $"Skipped, already imported: {result.Existing}{Environment.NewLine}" &
                                                               $"Issues: {result.Issues.Count}{Environment.NewLine}" &
                                                               String.Join(Environment.NewLine, result.Issues)
                                                           )
                                                           ' Re-enabling Close and setting importCanClose
                                                           ' together releases the FormClosing block.
                                                           btnClose.Enabled = True
                                                           importCanClose = True
                                                           Cursor.Current = Cursors.Default
                                                       End Sub)
                                               End Sub).ContinueWith(Sub(importTask)

                                                   ' A failed import or save still lets the dialog
                                                   ' close; files already copied stay in place.
                                                   If Not importTask.IsFaulted Then Return
                                                   ' This runs only for a faulted task.
                                                   ' GetBaseException unwraps the task's
                                                   ' AggregateException so the innermost cause's
                                                   ' message is shown, and Close is re-enabled exactly
                                                   ' as on the success path.
                                                   KaraPlayerUiHost.SafeInvoke(dlg,
                                                       Sub()
                                                           txtStatus.AppendText(Environment.NewLine & "Import could not finish: " & importTask.Exception.GetBaseException().Message & Environment.NewLine &
                                                               "Copied files are retained. Retry the import to register them.")
                                                           btnClose.Enabled = True
                                                           importCanClose = True
                                                           Cursor.Current = Cursors.Default
                                                       End Sub)
                                               End Sub)
                                  End Sub

            ' Blocks until the user closes the dialog, which the FormClosing handler allows only
            ' after one of the two completion callbacks has run.
            dlg.ShowDialog(Me)

        Finally

            dlg.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Can be raised off the UI thread, so it reads every value it needs here and hands them to
    ''' HandleFillMusicOutputPlaybackStopped through BeginInvoke. Stops from an output that is no
    ''' longer FillMusicOutput, stops during a crossfade, expected stops, and stops during form
    ''' teardown all end here without a post.
    ''' </summary>
    Private Sub FillMusicOutput_PlaybackStopped(sender As Object, e As StoppedEventArgs)

        Try

            If Not ReferenceEquals(sender, FillMusicOutput) Then
                Return
            End If

            ' Ignore stale crossfade stopped events.
            If FillMusicCrossfadeActive Then
                Return
            End If


            ' The tick handler sets this one-shot flag just before it calls Stop on purpose. The
            ' flag is cleared on first use, so only the next stop is swallowed.
            If IgnoreNextFillMusicStoppedEvent Then

                IgnoreNextFillMusicStoppedEvent = False

                Return

            End If

            ' BeginInvoke needs a live window handle, so nothing is posted while the form is
            ' disposing or has no handle yet.
            If IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then
                Return
            End If

            ' When e is Nothing, the stop is treated as having no error.
            Dim audioStoppedException As Exception = Nothing
            If e IsNot Nothing Then
                audioStoppedException = e.Exception
            End If
            Dim audioStoppedPath As String = CurrentFillMusicPath
            Dim audioStoppedCurrentTime As TimeSpan = TimeSpan.Zero
            Dim audioStoppedTotalTime As TimeSpan = TimeSpan.Zero
            ' Position and length are read now, at the moment of the stop. If the reader throws,
            ' both stay at TimeSpan.Zero instead of failing the handler.
            If FillMusicReader IsNot Nothing Then
                Try
                    audioStoppedCurrentTime = FillMusicReader.CurrentTime
                    audioStoppedTotalTime = FillMusicReader.TotalTime
                Catch
                End Try
            End If
            ' The raising output is passed along so the UI-side handling can compare it against
            ' whichever output is current when the posted call runs.
            BeginInvoke(Sub()
                            HandleFillMusicOutputPlaybackStopped(audioStoppedException, audioStoppedPath, audioStoppedCurrentTime, audioStoppedTotalTime, sender)
                        End Sub)
        Catch ex As Exception

            ' Any failure while filtering or capturing is routed to the transition error handler,
            ' together with the current track path.
            HandleFillMusicTransitionRuntimeError(
                "Fill music stopped event failed.",
                ex,
                CurrentFillMusicPath
            )

        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. The output that raised the event is passed on, so a stop from an
    ''' output that has been replaced since is ignored.
    ''' </summary>
    Private Sub HandleFillMusicOutputPlaybackStopped(StoppedException As Exception, StoppedPath As String, StoppedPosition As TimeSpan, StoppedDuration As TimeSpan, StoppedOutput As Object)
        ' Packs the snapshot, including the raising output and this form as owner, into a
        ' FillStoppedState, which then handles the stop itself.
        Dim StoppedState As New FillStoppedState With {
            .Error = StoppedException,
            .TrackPath = StoppedPath,
            .Position = StoppedPosition,
            .Duration = StoppedDuration,
            .OutputState = New FillOutputState With {.Output = StoppedOutput, .Owner = Me}
        }
        StoppedState.HandlePlaybackStopped()
    End Sub

    ''' <summary>
    ''' Steps = ceiling(duration / timer interval), with at least 1 step. For example, 3000 ms at a
    ''' 50 ms interval gives 60 steps and a 3000 ms envelope, while 1000 ms at 300 ms gives 4 steps
    ''' and a 1200 ms envelope, because the length rounds up to whole ticks. A duration of 0 or less
    ''' uses FillMusicFadeTotalSteps. While the timer is already running, later calls change
    ''' nothing, so a fade in progress keeps its length.
    ''' </summary>
    Private Sub BeginFillMusicFadeOut(Optional FadeDurationMilliseconds As Integer = -1)
        ' FadeDurationMilliseconds <= 0 keeps the original fill-pause fade.
        If FillMusicOutput Is Nothing OrElse FillMusicReader Is Nothing Then
            Return
        End If

        ' Output that is not currently playing has nothing to fade, so it is stopped at once.
        If FillMusicOutput.PlaybackState <> PlaybackState.Playing Then
            StopFillMusicImmediately()
            Return
        End If

        If Not tmrFillMusicFade.Enabled Then
            ' If the reader volume is 0 or below, the karaoke ducking volume is used as the
            ' starting level instead.
            FillMusicFadeStartingVolume = FillMusicReader.Volume

            If FillMusicFadeStartingVolume <= 0.0F Then
                FillMusicFadeStartingVolume = FillMusicKaraokeDuckingVolume
            End If

            FillMusicFadeStepNumber = 0
            If FadeDurationMilliseconds > 0 Then
                FillMusicFadeTotalStepsForCurrentFade = Math.Max(1, CInt(Math.Ceiling(CDbl(FadeDurationMilliseconds) / CDbl(Math.Max(1, tmrFillMusicFade.Interval)))))
            Else
                FillMusicFadeTotalStepsForCurrentFade = FillMusicFadeTotalSteps
            End If
            ' Any running fade-in is halted before the fade-out starts.
            tmrFillMusicFadeIn.Stop()
            ' The envelope is given steps × interval so that its length matches the time the fade
            ' timer runs.
            Dim activeFillEnvelopeDurationMilliseconds As Integer = FillMusicFadeTotalStepsForCurrentFade * Math.Max(1, tmrFillMusicFade.Interval)
            FillToKaraokeEnvelope.FadeNow(activeFillEnvelopeDurationMilliseconds)
            tmrFillMusicFade.Enabled = True

            UpdateFillMusicButtonState()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until FillToKaraokeEnvelope reports completion; this handler never advances
    ''' FillMusicFadeStepNumber. When the envelope is complete, it silences the reader and then
    ''' either pauses the output for a later resume or stops and disposes it.
    ''' </summary>
    Private Sub tmrFillMusicFade_Tick(sender As Object, e As EventArgs) Handles tmrFillMusicFade.Tick
        ' The boundary-end path takes over, so this tick only switches the fade timer off, resets
        ' the step count, and refreshes the button and status displays.
        If KaraokeBoundaryEndFillStarted Then
            ' Once the boundary-end fade has started, pause-interruption fades
            ' must not repeatedly force themselves to a paused state on later ticks.
            tmrFillMusicFade.Enabled = False
            FillMusicFadeStepNumber = 0
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return
        End If

        ' If the output or reader has already gone, the timer is turned off and any remaining fill
        ' objects are disposed.
        If FillMusicReader Is Nothing OrElse FillMusicOutput Is Nothing Then
            tmrFillMusicFade.Enabled = False
            DisposeFillMusic()
            UpdateFillMusicButtonState()
            Return
        End If

        If FillToKaraokeEnvelope.IsComplete Then
            KaraPlayerDiagnosticsHelper.LogEvent("Fill-to-karaoke audio envelope reached silence; completing fill pause/stop.")
            tmrFillMusicFade.Enabled = False
            Try
                FillMusicReader.Volume = 0.0F
            Catch
            End Try
            ' A resume is only set up when one is pending and pause-interruption is enabled.
            ' Pausing keeps the output and reader alive, and the path and position recorded here
            ' say where to resume.
            If FillMusicInterruptedResumePending AndAlso IsPauseInterruptedFillMusicEnabled() Then
                InterruptedFillMusicPath = CurrentFillMusicPath
                If FillMusicReader IsNot Nothing Then
                    InterruptedFillMusicPosition = FillMusicReader.CurrentTime
                End If
                Try
                    If FillMusicOutput IsNot Nothing Then
                        FillMusicOutput.Pause()
                    End If
                Catch
                    ' If the pause throws, the resume state is dropped and the track is stopped
                    ' and disposed instead, the same as the plain stop path below.
                    ClearInterruptedFillMusicResumeState()
                    Try
                        If FillMusicOutput IsNot Nothing Then
                            ' Set before Stop so the PlaybackStopped event it raises is swallowed
                            ' by the handler above and not taken as a normal end of track.
                            IgnoreNextFillMusicStoppedEvent = True
                            FillMusicOutput.Stop()
                        End If
                    Catch
                    End Try
                    DisposeFillMusic()
                    UpdateFillMusicButtonState()
                    Return
                End Try
                ' On a successful pause, only the status timer stops. The output and reader are
                ' not disposed, because they are needed for the resume.
                StopFillMusicStatusTimer()
                UpdateFillMusicButtonState()
                UpdateLiveFillMusicStatus()
                Return
            End If
            Try
                ' Same one-shot flag as in the pause path, set before this deliberate stop.
                IgnoreNextFillMusicStoppedEvent = True
                FillMusicOutput.Stop()
            Catch
            End Try
            DisposeFillMusic()
            UpdateFillMusicButtonState()
        End If
    End Sub

    ''' <summary>
    ''' Always clears karaoke detection first. If fill music is not playing, it only refreshes the
    ''' status. With intro fill off, it fades out (when pause-interruption is enabled) or stops at
    ''' once. With intro fill on, it resets the boundary flags and arms the transition on the audio
    ''' clock.
    ''' </summary>
    Private Sub BeginKaraokeAudioDetectionForFillMusic()

        StopKaraokeAudioDetection()

        If Not IsFillMusicPlaying() Then
            UpdateLiveFillMusicStatus()
            Return
        End If

        If Not IsFillMusicIntroFillEnabled() Then
            If IsPauseInterruptedFillMusicEnabled() Then
                BeginFillMusicFadeOutForKaraokeStart(KaraokeStartFillFadeDurationMilliseconds)
            Else
                StopFillMusicImmediately()
            End If
            UpdateLiveFillMusicStatus()
            Return
        End If

        KaraokeBoundaryFillFadeStarted = False
        KaraokeAudioDetectionActive = False

        ' Arm the boundary transition immediately on the music clock.
        ArmFillTransitionOnAudioClock()

        UpdateLiveFillMusicStatus()

    End Sub

    ''' <summary>
    ''' Clears the detection flag and both millisecond counters and disables the detection timer,
    ''' returning detection to its idle state.
    ''' </summary>
    Private Sub StopKaraokeAudioDetection()

        KaraokeAudioDetectionActive = False
        KaraokeAudioDetectionElapsedMilliseconds = 0
        KaraokeAudioDetectionSustainedMilliseconds = 0
        tmrKaraokeAudioDetection.Enabled = False

    End Sub

    ''' <summary>
    ''' Its only action is to disable its own timer, so once enabled this timer fires at most one
    ''' tick.
    ''' </summary>
    Private Sub tmrKaraokeAudioDetection_Tick(sender As Object, e As EventArgs) Handles tmrKaraokeAudioDetection.Tick

        ' Kept as a safety stop only.
        StopKaraokeAudioDetection()

    End Sub

    ''' <summary>
    ''' Used when karaoke starts, with a default fade of 3000 ms. The interruption pause is prepared
    ''' and end-of-track detection is stopped before the fade begins. Output that is missing or not
    ''' playing skips the fade.
    ''' </summary>
    Private Sub BeginFillMusicFadeOutForKaraokeStart(Optional FadeDurationMilliseconds As Integer = 3000)

        If FillMusicOutput Is Nothing OrElse FillMusicReader Is Nothing Then
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            Return
        End If

        If FillMusicOutput.PlaybackState <> PlaybackState.Playing Then
            StopFillMusicImmediately()
            Return
        End If

        TryPauseFillMusicForKaraokeInterruption()
        StopFillMusicEndDetection()
        BeginFillMusicFadeOut(FadeDurationMilliseconds)

        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()

    End Sub

    ''' <summary>
    ''' A blank stored value counts as enabled. Otherwise only "1", "True" or "Yes" in any letter
    ''' case enable it, so "YES" gives True and "no" or "0" gives False.
    ''' </summary>
    Private Function IsStoredFillMusicIntroFillEnabled() As Boolean

        Dim rawValue As String = DatabaseHelper.GetSettingValue(FillMusicIntroFillSettingName).Trim()

        If String.IsNullOrWhiteSpace(rawValue) Then Return True
        If String.Equals(rawValue, "1", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(rawValue, "True", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(rawValue, "Yes", StringComparison.OrdinalIgnoreCase) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Auto-start being off forces False regardless of any other setting. Otherwise the live
    ''' checkbox wins whenever it exists, and the stored setting is only the fallback.
    ''' </summary>
    Private Function IsFillMusicIntroFillEnabled() As Boolean

        ' The Live toolbar checkbox is the immediate UI mirror of the active
        ' segment's Intro-Fill setting, so use it for live decisions.
        If Not IsFillMusicAutoStartEnabled() Then
            Return False
        End If

        If chkFillMusicIntroFill IsNot Nothing Then
            Return chkFillMusicIntroFill.Checked
        End If

        Return IsStoredFillMusicIntroFillEnabled()

    End Function

    ''' <summary>
    ''' Each control is wired only when it exists. For the rename and edit-track buttons, the
    ''' handler is removed before it is added, so repeated calls leave exactly one handler on those
    ''' two buttons.
    ''' </summary>
    Private Sub WireFillMusicPlaylistEditorEvents()

        If txtFillMusicFolderTrackFilter IsNot Nothing Then
            AddHandler txtFillMusicFolderTrackFilter.TextChanged, AddressOf txtFillMusicFolderTrackFilter_TextChanged
        End If

        If txtFillMusicCurrentPlaylistFilter IsNot Nothing Then
            AddHandler txtFillMusicCurrentPlaylistFilter.TextChanged, AddressOf txtFillMusicCurrentPlaylistFilter_TextChanged
        End If

        If cboFillMusicSavedPlaylists IsNot Nothing Then
            AddHandler cboFillMusicSavedPlaylists.SelectedIndexChanged, AddressOf cboFillMusicSavedPlaylists_SelectedIndexChanged
        End If

        If grdFillMusicSavedPlaylists IsNot Nothing Then
            AddHandler grdFillMusicSavedPlaylists.SelectionChanged, AddressOf grdFillMusicSavedPlaylists_SelectionChanged

            AddHandler grdFillMusicSavedPlaylists.CellDoubleClick, AddressOf grdFillMusicSavedPlaylists_CellDoubleClick
        End If

        If grdFillMusicCurrentPlaylist IsNot Nothing Then
            AddHandler grdFillMusicCurrentPlaylist.SelectionChanged, AddressOf grdFillMusicCurrentPlaylist_SelectionChanged
            AddHandler grdFillMusicCurrentPlaylist.MouseDown, AddressOf grdFillMusicCurrentPlaylist_MouseDown
            AddHandler grdFillMusicCurrentPlaylist.MouseMove, AddressOf grdFillMusicCurrentPlaylist_MouseMove
            AddHandler grdFillMusicCurrentPlaylist.DragOver, AddressOf grdFillMusicCurrentPlaylist_DragOver
            AddHandler grdFillMusicCurrentPlaylist.DragLeave, AddressOf grdFillMusicCurrentPlaylist_DragLeave
            AddHandler grdFillMusicCurrentPlaylist.DragDrop, AddressOf grdFillMusicCurrentPlaylist_DragDrop
            AddHandler grdFillMusicCurrentPlaylist.Paint, AddressOf grdFillMusicCurrentPlaylist_Paint
            AddHandler grdFillMusicCurrentPlaylist.KeyDown, AddressOf grdFillMusicCurrentPlaylist_KeyDown
        End If

        If grdFillMusicFolderTracks IsNot Nothing Then
            AddHandler grdFillMusicFolderTracks.SelectionChanged, AddressOf grdFillMusicFolderTracks_SelectionChanged
            AddHandler grdFillMusicFolderTracks.CellMouseDown, AddressOf grdFillMusicFolderTracks_CellMouseDown
            AddHandler grdFillMusicFolderTracks.MouseDown, AddressOf grdFillMusicFolderTracks_MouseDown
            AddHandler grdFillMusicFolderTracks.MouseMove, AddressOf grdFillMusicFolderTracks_MouseMove
            AddHandler grdFillMusicFolderTracks.CellDoubleClick, AddressOf grdFillMusicFolderTracks_CellDoubleClick
        End If

        If cmdFillMusicLoadPlaylist IsNot Nothing Then
            AddHandler cmdFillMusicLoadPlaylist.Click, AddressOf cmdFillMusicLoadPlaylist_Click
        End If

        If cmdFillMusicNewPlaylist IsNot Nothing Then
            AddHandler cmdFillMusicNewPlaylist.Click, AddressOf cmdFillMusicNewPlaylist_Click
        End If

        If cmdFillMusicRenamePlaylist IsNot Nothing Then
            RemoveHandler cmdFillMusicRenamePlaylist.Click, AddressOf cmdFillMusicRenamePlaylist_Click
            AddHandler cmdFillMusicRenamePlaylist.Click, AddressOf cmdFillMusicRenamePlaylist_Click
        End If

        If cmdFillMusicDeletePlaylist IsNot Nothing Then
            AddHandler cmdFillMusicDeletePlaylist.Click, AddressOf cmdFillMusicDeletePlaylist_Click
        End If

        If cmdFillMusicAddToPlaylist IsNot Nothing Then
            AddHandler cmdFillMusicAddToPlaylist.Click, AddressOf cmdFillMusicAddToPlaylist_Click
        End If

        If cmdFillMusicRemoveFromPlaylist IsNot Nothing Then
            AddHandler cmdFillMusicRemoveFromPlaylist.Click, AddressOf cmdFillMusicRemoveFromPlaylist_Click
        End If

        If cmdFillMusicEditPlaylistTrack IsNot Nothing Then
            RemoveHandler cmdFillMusicEditPlaylistTrack.Click, AddressOf cmdFillMusicEditPlaylistTrack_Click
            AddHandler cmdFillMusicEditPlaylistTrack.Click, AddressOf cmdFillMusicEditPlaylistTrack_Click
        End If

        If cmdFillMusicMovePlaylistTrackToTop IsNot Nothing Then
            AddHandler cmdFillMusicMovePlaylistTrackToTop.Click, AddressOf cmdFillMusicMovePlaylistTrackToTop_Click
        End If

        If cmdFillMusicMovePlaylistTrackUp IsNot Nothing Then
            AddHandler cmdFillMusicMovePlaylistTrackUp.Click, AddressOf cmdFillMusicMovePlaylistTrackUp_Click
        End If

        If cmdFillMusicMovePlaylistTrackDown IsNot Nothing Then
            AddHandler cmdFillMusicMovePlaylistTrackDown.Click, AddressOf cmdFillMusicMovePlaylistTrackDown_Click
        End If

        If cmdFillMusicClearPlaylist IsNot Nothing Then
            AddHandler cmdFillMusicClearPlaylist.Click, AddressOf cmdFillMusicClearPlaylist_Click
        End If

        If cmdFillMusicShufflePlaylist IsNot Nothing Then
            AddHandler cmdFillMusicShufflePlaylist.Click, AddressOf cmdFillMusicShufflePlaylist_Click
        End If

        If cmdFillMusicSavePlaylistOrder IsNot Nothing Then
            AddHandler cmdFillMusicSavePlaylistOrder.Click, AddressOf cmdFillMusicSavePlaylistOrder_Click
        End If

    End Sub

    ''' <summary>
    ''' Reacts only to Delete. The key is marked handled before the confirmation appears, so the
    ''' grid itself never acts on it, even if the user then cancels.
    ''' </summary>
    Private Sub grdFillMusicCurrentPlaylist_KeyDown(sender As Object, e As KeyEventArgs)
        ' When keyboard focus is in the Live Fill Data queue, Delete performs the
        ' same action as the context menu's Remove Selected from Current Playlist.
        ' The active live queue is removed only; the fill music file is untouched.
        If e.KeyCode <> Keys.Delete OrElse grdFillMusicCurrentPlaylist Is Nothing Then
            Return
        End If

        Dim selectedQueueItems As List(Of DatabaseHelper.FillMusicPlaylistTrackSummary) = GetSelectedCurrentFillMusicQueueItems()
        If selectedQueueItems Is Nothing OrElse selectedQueueItems.Count = 0 Then
            Return
        End If

        e.Handled = True
        e.SuppressKeyPress = True

        Dim confirmationMessage As String
        If selectedQueueItems.Count = 1 Then
            Dim track As DatabaseHelper.FillMusicPlaylistTrackSummary = selectedQueueItems(0)
            Dim trackDisplay As String = ""
            If track IsNot Nothing Then
                ' The label is built as "Artist - Title" when both parts are present, so "A" and
                ' "B" give "A - B". A blank artist gives just the title, and if both are blank the
                ' generic "the selected song" text is used.
                trackDisplay = If(track.Artist, "").Trim()
                If Not String.IsNullOrWhiteSpace(trackDisplay) Then
                    trackDisplay &= " - "
                End If
                trackDisplay &= If(track.Title, "").Trim()
            End If
            If String.IsNullOrWhiteSpace(trackDisplay) Then
                trackDisplay = "the selected song"
            End If

            confirmationMessage =
                "Remove this song from the Live Fill Queue?" & Environment.NewLine &
                Environment.NewLine &
                trackDisplay & Environment.NewLine &
                Environment.NewLine &
                "This will not delete the audio file."
        Else
            confirmationMessage =
                "Remove these " & selectedQueueItems.Count.ToString() & " songs from the Live Fill Queue?" & Environment.NewLine &
                Environment.NewLine &
                "This will not delete the audio files."
        End If

        If Not frmKaraPlayerDialog.ShowConfirmation(
                Me,
                "Remove Fill Music Songs",
                confirmationMessage,
                "Remove",
                "Cancel",
                KaraPlayerDialogIcon.Question) Then
            Return
        End If

        ' When the Remove button is enabled, clicking it runs the same path as the button.
        ' Otherwise the removal method is called directly.
        If cmdFillMusicRemoveFromPlaylist IsNot Nothing AndAlso cmdFillMusicRemoveFromPlaylist.Enabled Then
            cmdFillMusicRemoveFromPlaylist.PerformClick()
        Else
            RemoveSelectedCurrentFillMusicQueueTrack()
        End If
    End Sub

    Private Sub grdFillMusicFolderTracks_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' The header row has RowIndex -1, so header double-clicks are ignored.
        If e.RowIndex < 0 Then Return

        AddSelectedFillMusicFolderTracksToCurrentQueue()
    End Sub

    ''' <summary>
    ''' Reloads the saved playlists and the library list first. The current queue then comes from
    ''' the show when CurrentShowID is positive, otherwise from the playlist. Button states are
    ''' updated last, against the refreshed data.
    ''' </summary>
    Private Sub RefreshFillMusicPlaylistEditor()
        RefreshFillMusicSavedPlaylists()
        RefreshFillMusicFolderTracks()

        If CurrentShowID > 0 Then
            RestoreLiveFillQueueForCurrentShow()
        Else
            RefreshFillMusicCurrentPlaylist()
        End If

        UpdateFillMusicPlaylistEditorButtonStates()
    End Sub

    ''' <summary>
    ''' Selects PlaylistIDToSelect when it is positive, otherwise CurrentFillMusicPlaylistID. If
    ''' that ID is not found, the first entry is selected, and an empty list leaves no selection.
    ''' For example, with IDs 4, 7 and 9, a target of 7 selects index 1, and a target of 5 selects
    ''' index 0.
    ''' </summary>
    Private Sub RefreshFillMusicSavedPlaylists(Optional PlaylistIDToSelect As Integer = 0)
        If cboFillMusicSavedPlaylists Is Nothing Then Return

        ' The ignore flag stays True while the combo is rebound and is always reset in Finally,
        ' even when loading fails.
        IgnoreFillMusicSavedPlaylistSelectionChanged = True

        Try
            Dim playlists = DatabaseHelper.GetFillMusicPlaylists()

            ' The data source is cleared before DisplayMember and ValueMember are set, then
            ' reassigned, so the new list binds with those members already in place.
            cboFillMusicSavedPlaylists.DataSource = Nothing
            cboFillMusicSavedPlaylists.DisplayMember = "PlaylistName"
            cboFillMusicSavedPlaylists.ValueMember = "FillMusicPlaylistID"
            cboFillMusicSavedPlaylists.DataSource = playlists

            Dim targetPlaylistID As Integer = PlaylistIDToSelect
            If targetPlaylistID <= 0 Then
                targetPlaylistID = CurrentFillMusicPlaylistID
            End If

            Dim selectedIndex As Integer = -1

            If targetPlaylistID > 0 Then
                For index As Integer = 0 To playlists.Count - 1
                    If playlists(index).FillMusicPlaylistID = targetPlaylistID Then
                        selectedIndex = index
                        Exit For
                    End If
                Next
            End If

            If selectedIndex >= 0 Then
                cboFillMusicSavedPlaylists.SelectedIndex = selectedIndex
            ElseIf playlists.Count > 0 Then
                cboFillMusicSavedPlaylists.SelectedIndex = 0
            Else
                cboFillMusicSavedPlaylists.SelectedIndex = -1
            End If

        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me,
                "Fill Music Playlist Error",
                "The saved Fill Music playlists could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message,
                "OK")
        Finally
            IgnoreFillMusicSavedPlaylistSelectionChanged = False
        End Try

        UpdateFillMusicSavedPlaylistHeading()
        UpdateFillMusicPlaylistEditorButtonStates()
    End Sub

    ''' <summary>
    ''' Every text change runs the full saved-playlist refresh.
    ''' </summary>
    Private Sub txtFillMusicSavedPlaylistFilter_TextChanged(sender As Object, e As EventArgs)
        RefreshFillMusicSavedPlaylists()
    End Sub

    ''' <summary>
    ''' Clears the grid and shows a notice when the library folder is blank or missing. Otherwise it
    ''' loads tracks matching the trimmed filter (passed with a 2000 argument), selects the first
    ''' row, and shows in the heading how many rows were returned.
    ''' </summary>
    Private Sub RefreshFillMusicFolderTracks()
        If grdFillMusicFolderTracks Is Nothing Then Return

        Try
            Dim FillMusicLibraryFolder As String = GetConfiguredFillMusicFolder()

            If String.IsNullOrWhiteSpace(FillMusicLibraryFolder) OrElse
               Not IO.Directory.Exists(FillMusicLibraryFolder) Then

                grdFillMusicFolderTracks.DataSource = Nothing

                If grpFillMusicFolderTracks IsNot Nothing Then
                    grpFillMusicFolderTracks.Text = "Fill Music Library — No valid library folder"
                End If

                UpdateFillMusicPlaylistEditorButtonStates()
                Return
            End If

            Dim filter As String = ""

            If txtFillMusicFolderTrackFilter IsNot Nothing Then
                filter = txtFillMusicFolderTrackFilter.Text.Trim()
            End If

            Dim tracks = DatabaseHelper.GetFillMusicTracks(filter, 2000)

            grdFillMusicFolderTracks.DataSource = Nothing

            ' Assign the new list so the DataGridView replaces its
            ' previous contents immediately.
            grdFillMusicFolderTracks.DataSource = tracks

            ' The binding may leave a selection, so it is cleared before only row 0 is selected.
            ' The current cell moves to Title only when that column exists.
            grdFillMusicFolderTracks.ClearSelection()

            If tracks.Count > 0 Then
                grdFillMusicFolderTracks.Rows(0).Selected = True

                If grdFillMusicFolderTracks.Columns.Contains("Title") Then
                    grdFillMusicFolderTracks.CurrentCell =
                        grdFillMusicFolderTracks.Rows(0).Cells("Title")
                End If
            End If

            If grpFillMusicFolderTracks IsNot Nothing Then
                If String.IsNullOrWhiteSpace(filter) Then
                    grpFillMusicFolderTracks.Text = "Fill Music Library — " & tracks.Count.ToString() & " shown"
                Else
                    ' For example, the filter love with 12 rows returned gives: Fill Music Library
                    ' — 12 shown for "love".
                    grpFillMusicFolderTracks.Text = "Fill Music Library — " & tracks.Count.ToString() & " shown for """ & filter & """"
                End If
            End If

        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me,
                "Fill Music Library Error",
                "The Fill Music Library could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message,
                "OK")
        End Try

        ' Runs after both success and failure, so button states always match what the grid now
        ' shows.
        UpdateFillMusicPlaylistEditorButtonStates()
    End Sub

    ''' <summary>
    ''' The single-argument overload always uses ReplaceLiveFillQueue mode.
    ''' </summary>
    Private Sub LoadFillMusicPlaylist(FillMusicPlaylistID As Integer)
        LoadFillMusicPlaylist(FillMusicPlaylistID, FillMusicSavedPlaylistLoadMode.ReplaceLiveFillQueue)
    End Sub


End Class

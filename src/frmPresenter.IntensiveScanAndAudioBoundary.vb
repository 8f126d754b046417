' Builds the live fill-music panel, times the fill-to-karaoke fade against the karaoke audio
' clock, runs the intensive library scan dialog and works out where a karaoke track's audible
' audio starts and ends. For an MP3, boundary lookup first tries stored timing, kept in
' activeTrackTiming and activeTrackTimingPath. Otherwise it measures the file itself: forward in
' short blocks for the start, and backward in 30-second windows for the end. The results land in
' CurrentKaraokeAudioStartTime and CurrentKaraokeAudioEndTime, which ArmFillTransitionOnAudioClock
' and CaptureFillTransitionClock read. The scan dialog analyses jobs one at a time on pool threads
' and saves each result, raising KaraPlayerTimingVersion each time. An estimate prepared through
' KaraPlayerBackgroundWorker is thrown away when that version has moved on by the time its result
' is posted back to the UI thread.
Imports Microsoft.Data.Sqlite
Imports NAudio.Wave
Imports SoundTouch.Net.NAudioSupport
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text.Json
Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns a group box whose content host is positioned by hand below the caption strip rather
    ''' than docked. It assigns the form's fill-music and request fields and wires their click
    ''' handlers, so each call replaces those fields with new controls.
    ''' </summary>
    Private Function BuildLiveFillMusicPanel() As GroupBox
        ' The 325-pixel minimum height equals the host panel's starting height, so the seven fixed
        ' rows have room before the first resize.
        Dim pnlLiveFillMusic As New GroupBox With {
            .Text = "Fill Music",
            .Dock = DockStyle.Fill,
            .Font = New Drawing.Font("Arial Narrow", 12, FontStyle.Bold),
            .Padding = New Padding(0),
            .MinimumSize = New Drawing.Size(0, 325)
        }
        Dim fillMusicTitleHeight As Integer
        ' The caption strip is the font height plus 2, but never under 18 pixels; a font height of
        ' 19 gives 21, and a font height of 14 gives 18.
        fillMusicTitleHeight = Math.Max(18, pnlLiveFillMusic.Font.Height + 2)
        ' Anchored instead of docked so it can start at the caption height; its starting width of
        ' 1 is replaced by fitLabelContent straight away, and Math.Max(1, 325) is simply 325.
        Dim pnlLiveFillMusicContentHost As New Panel With {
            .Name = "pnlLiveFillMusicContentHost",
            .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top,
            .Location = New Point(0, fillMusicTitleHeight),
            .Size = New Size(1, Math.Max(1, 325)),
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        ' Rows 0 to 6 hold Now, Next, Time, Mode, the button strip, request status and the request
        ' button, and the RowStyles added below must stay in that same order to match the row
        ' indexes used when the controls are added.
        Dim tlpLiveFillMusicContent As New TableLayoutPanel With {
            .Name = "tlpLiveFillMusicContent",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 7,
            .Padding = New Padding(0),
            .Margin = New Padding(0),
            .CellBorderStyle = TableLayoutPanelCellBorderStyle.None
        }
        tlpLiveFillMusicContent.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlpLiveFillMusicContent.RowStyles.Add(New RowStyle(SizeType.Absolute, LiveFillMusicNowRowHeight))
        tlpLiveFillMusicContent.RowStyles.Add(New RowStyle(SizeType.Absolute, LiveFillMusicNextRowHeight))
        tlpLiveFillMusicContent.RowStyles.Add(New RowStyle(SizeType.Absolute, LiveFillMusicTimeRowHeight))
        tlpLiveFillMusicContent.RowStyles.Add(New RowStyle(SizeType.Absolute, LiveFillMusicModeRowHeight))
        tlpLiveFillMusicContent.RowStyles.Add(New RowStyle(SizeType.Absolute, LiveFillMusicButtonRowHeight))
        tlpLiveFillMusicContent.RowStyles.Add(New RowStyle(SizeType.Absolute, LiveFillMusicRequestStatusRowHeight))
        tlpLiveFillMusicContent.RowStyles.Add(New RowStyle(SizeType.Absolute, LiveFillMusicRequestButtonRowHeight))
        ' AutoEllipsis trims long track names with "…"; UseMnemonic False keeps an ampersand in a
        ' title visible instead of turning it into an underline on the next letter.
        lblLiveFillMusicNow = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Now: None",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Drawing.Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .AutoEllipsis = True,
            .UseMnemonic = False
        }
        lblLiveFillMusicNext = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Next: None",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Drawing.Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .AutoEllipsis = True,
            .UseMnemonic = False
        }
        ' Time and Mode have no AutoEllipsis, so text too wide for the row is clipped rather than
        ' shortened with an ellipsis.
        lblLiveFillMusicTime = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Time: 00:00 / 00:00",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Drawing.Font("Arial Narrow", 11, FontStyle.Bold),
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .UseMnemonic = False
        }
        lblLiveFillMusicMode = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Mode: Auto",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Drawing.Font("Arial Narrow", 11, FontStyle.Regular),
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .UseMnemonic = False
        }
        ' One row of three equal columns for play, skip and stop.
        Dim tlpLiveFillMusicButtons As New TableLayoutPanel With {
            .Name = "tlpLiveFillMusicButtons",
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0),
            .CellBorderStyle = TableLayoutPanelCellBorderStyle.None
        }
        ' The three percentages add up to exactly 100 (33.3333 + 33.3334 + 33.3333), with the
        ' spare fraction given to the middle column.
        tlpLiveFillMusicButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333F))
        tlpLiveFillMusicButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3334F))
        tlpLiveFillMusicButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333F))
        tlpLiveFillMusicButtons.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' Left and right margins of 5 pixels keep the docked buttons from touching each other.
        Dim fillMusicSymbolButtonMargin As Integer = 5
        ' Segoe UI Symbol is used so the ▶, ⏭ and ■ glyphs draw on the symbol buttons.
        cmdPlayFillMusic = New Button With {
            .Dock = DockStyle.Fill,
            .Text = "▶",
            .Font = New Drawing.Font("Segoe UI Symbol", LiveFillMusicSymbolButtonFontSize, FontStyle.Regular),
            .Margin = New Padding(fillMusicSymbolButtonMargin, 0, fillMusicSymbolButtonMargin, 0)
        }
        cmdSkipFillMusic = New Button With {
            .Dock = DockStyle.Fill,
            .Text = "⏭",
            .Font = New Drawing.Font("Segoe UI Symbol", LiveFillMusicSymbolButtonFontSize, FontStyle.Regular),
            .Margin = New Padding(fillMusicSymbolButtonMargin, 0, fillMusicSymbolButtonMargin, 0)
        }
        cmdStopFillMusic = New Button With {
            .Dock = DockStyle.Fill,
            .Text = "■",
            .Font = New Drawing.Font("Segoe UI Symbol", LiveFillMusicSymbolButtonFontSize, FontStyle.Regular),
            .Margin = New Padding(fillMusicSymbolButtonMargin, 0, fillMusicSymbolButtonMargin, 0)
        }
        cmdFillMusicJumpNearEnd = New Button With {
            .Width = 64,
            .Height = 46,
            .Text = "30s",
            .Font = New Drawing.Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0),
            .Visible = False,
            .Enabled = False
        }
        AddHandler cmdPlayFillMusic.Click, AddressOf cmdPlayFillMusic_Click
        AddHandler cmdSkipFillMusic.Click, AddressOf cmdSkipFillMusic_Click
        AddHandler cmdStopFillMusic.Click, AddressOf cmdStopFillMusic_Click
        AddHandler cmdFillMusicJumpNearEnd.Click, AddressOf cmdFillMusicJumpNearEnd_Click
        tlpLiveFillMusicButtons.Controls.Add(cmdPlayFillMusic, 0, 0)
        tlpLiveFillMusicButtons.Controls.Add(cmdSkipFillMusic, 1, 0)
        tlpLiveFillMusicButtons.Controls.Add(cmdStopFillMusic, 2, 0)
        ' Starts in the inactive wording; the status label and the open/close button take the last
        ' two fixed rows.
        lblLiveOnlineRequestsState = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "REQUESTS NOT ACTIVE",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Drawing.Font("Arial Narrow", LiveFillMusicRequestStatusFontSize, FontStyle.Bold),
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .UseMnemonic = False
        }
        ' UseVisualStyleBackColor False lets a BackColor assigned to this button be drawn instead
        ' of the visual-style colour.
        cmdLiveOnlineRequestsOpenClose = New Button With {
            .Dock = DockStyle.Fill,
            .Text = "Requests Not Active",
            .Font = New Drawing.Font("Arial Narrow", 11.5F, FontStyle.Bold),
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .UseVisualStyleBackColor = False
        }
        AddHandler cmdLiveOnlineRequestsOpenClose.Click, AddressOf cmdOnlineRequestsOpenClose_Click
        tlpLiveFillMusicContent.Controls.Add(lblLiveFillMusicNow, 0, 0)
        tlpLiveFillMusicContent.Controls.Add(lblLiveFillMusicNext, 0, 1)
        tlpLiveFillMusicContent.Controls.Add(lblLiveFillMusicTime, 0, 2)
        tlpLiveFillMusicContent.Controls.Add(lblLiveFillMusicMode, 0, 3)
        tlpLiveFillMusicContent.Controls.Add(tlpLiveFillMusicButtons, 0, 4)
        tlpLiveFillMusicContent.Controls.Add(lblLiveOnlineRequestsState, 0, 5)
        tlpLiveFillMusicContent.Controls.Add(cmdLiveOnlineRequestsOpenClose, 0, 6)
        pnlLiveFillMusicContentHost.Controls.Add(tlpLiveFillMusicContent)
        pnlLiveFillMusic.Controls.Add(pnlLiveFillMusicContentHost)
        ' Sizes the host to fill the group box below the caption strip: the width is the client
        ' width, and the height is the client height minus the caption, both floored at 1. For
        ' example, a 300×325 client area with a 21-pixel caption gives a 300×304 host at y = 21.
        Dim fitLabelContent = Sub()
                                  Dim available As Integer
                                  available = pnlLiveFillMusic.ClientSize.Height - fillMusicTitleHeight
                                  pnlLiveFillMusicContentHost.Location = New Point(0, fillMusicTitleHeight)
                                  pnlLiveFillMusicContentHost.Size = New Size(Math.Max(1, pnlLiveFillMusic.ClientSize.Width), Math.Max(1, available))
                              End Sub
        ' Runs on every resize so the host follows docking and window changes; the direct call
        ' after it sizes the host from the box's current size before the first resize arrives.
        AddHandler pnlLiveFillMusic.SizeChanged, Sub() fitLabelContent()
        fitLabelContent()
        Return pnlLiveFillMusic
    End Function
    ''' <summary>
    ''' Takes a snapshot now of the active output (video audio when a video is loaded, karaoke audio
    ''' otherwise), its rendered byte count, bytes per second, tempo rate and the track's audio
    ''' start. It returns a function that turns these into a media position in seconds, and every
    ''' call of that function reads the values captured here rather than live counters.
    ''' </summary>
    Private Function CaptureFillTransitionClock() As Func(Of Double?)
        Dim sourceOutput = If(IsCurrentLoadedVideo(), VideoAudioOutput, AudioOutput)
        ' Without an output there is no clock, so the returned function yields no value on every
        ' call.
        If sourceOutput Is Nothing Then Return Function() CType(Nothing, Double?)
        Dim outputBytes = If(IsCurrentLoadedVideo(), Mp4RenderedAudioClockOutputBytes, KaraokeLyricsLastOutputPositionBytes)
        Dim mediaSeconds = If(IsCurrentLoadedVideo(), Mp4RenderedAudioClockMediaSeconds, KaraokeLyricsPlaybackTime.TotalSeconds)
        Dim bytesPerSecond = sourceOutput.OutputWaveFormat.AverageBytesPerSecond
        Dim tempoPlaybackRate = GetCurrentTempoPlaybackRate()
        Dim audioStartSeconds = CurrentKaraokeAudioStartTime.TotalSeconds
        Return Function()
                   Dim renderedBytes = outputBytes
                   ' A non-positive byte rate or a negative byte count yields no value instead of
                   ' dividing by zero or giving a negative position.
                   If bytesPerSecond <= 0 OrElse renderedBytes < 0 Then Return CType(Nothing, Double?)
                   Dim renderedSeconds = renderedBytes / bytesPerSecond
                   ' The tempo rate only scales the time when it is above 0.0001 and finite. For
                   ' example, 352800 bytes at 176400 bytes per second is 2 s, which at rate 1.25
                   ' becomes 1.6 s.
                   If tempoPlaybackRate > 0.0001 AndAlso Not Double.IsNaN(tempoPlaybackRate) AndAlso Not Double.IsInfinity(tempoPlaybackRate) Then
                       renderedSeconds = renderedSeconds / tempoPlaybackRate
                   End If
                   renderedSeconds = Math.Max(0.0, renderedSeconds)
                   ' The audio start is added on top, so with a 5 s start the example above
                   ' reports 6.6 s.
                   Return Math.Max(0.0, audioStartSeconds + renderedSeconds)
               End Function
    End Function

    ''' <summary>
    ''' Arms the fill fade only while fill music plays, intro fill is enabled, no boundary fade has
    ''' started yet and the karaoke track has a positive audio start. A track whose audio begins at
    ''' zero therefore never gets this envelope.
    ''' </summary>
    Private Sub ArmFillTransitionOnAudioClock()
        If Not IsFillMusicPlaying() OrElse KaraokeBoundaryFillFadeStarted Then Return
        If Not IsFillMusicIntroFillEnabled() Then Return
        If CurrentKaraokeAudioStartTime <= TimeSpan.Zero Then Return

        ' The fade-in timer's state is saved and put back after the pause call, so whatever that
        ' call does to tmrFillMusicFadeIn is undone.
        Dim introResumeSuppressed = tmrFillMusicFadeIn.Enabled
        TryPauseFillMusicForKaraokeInterruption()
        tmrFillMusicFadeIn.Enabled = introResumeSuppressed
        StopFillMusicEndDetection()
        ' The envelope is driven by the rendered-audio clock snapshot, with the configured fade
        ' length and a 1000 ms gap; the log line below reports the same gap.
        FillToKaraokeEnvelope.Schedule(CaptureFillTransitionClock(),
                                       KaraokeStartFillFadeDurationMilliseconds,
                                       1000)
        ' Set after scheduling so a repeated call returns at the first guard;
        ' ResetKaraokeAudioBoundaryState clears it for the next track.
        KaraokeBoundaryFillFadeStarted = True
        tmrFillMusicFade.Start()
        KaraPlayerDiagnosticsHelper.LogEvent(
            "Fill-to-karaoke audio-worker envelope armed; " &
            "audio boundary=" & CurrentKaraokeAudioStartTime.TotalMilliseconds.ToString("0") & "ms; " &
            "fade=" & KaraokeStartFillFadeDurationMilliseconds.ToString() & "ms; " &
            "gap=" & (1000).ToString() & "ms.")
    End Sub
#Region "Library Tab"
    ''' <summary>
    ''' PrepareLibraryTabButton receives the same text and 180×55 size set in the initializer; a
    ''' click opens the intensive scan dialog.
    ''' </summary>
    Private Sub AddIntensiveScanButton(panel As FlowLayoutPanel)
        Dim cmdIntensiveScan As New Button With {
            .Name = "cmdIntensiveScan",
            .Text = "Intensive Scan…",
            .AutoSize = False,
            .Width = 180,
            .Height = 55,
            .Margin = New Padding(4)
        }
        PrepareLibraryTabButton(cmdIntensiveScan, "Intensive Scan…", 180, 55)
        AddHandler cmdIntensiveScan.Click, AddressOf OpenIntensiveScan
        panel.Controls.Add(cmdIntensiveScan)
    End Sub
#Region "Karaoke Audio Boundary Analysis"
    ''' <summary>
    ''' True only when timing is cached for the selected MP3. The path comparison ignores case, so
    ''' "C:\A.mp3" matches "c:\a.MP3", and unlike GetKaraokeAudioBoundaryInfo it does not re-check
    ''' the files with Matches.
    ''' </summary>
    Private Function HasCachedCurrentTiming() As Boolean
        Return activeTrackTiming IsNot Nothing AndAlso
            String.Equals(activeTrackTimingPath, SelectedMp3Path, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Raised each time the intensive scan saves a result, so an estimate prepared before then is
    ''' recognised as out of date.
    ''' </summary>
    Private KaraPlayerTimingVersion As Integer

    ''' <summary>
    ''' A missing checkbox counts as unchecked.
    ''' </summary>
    Private Shared Function ReanalyseAllCurrentlyChecked(cb As CheckBox) As Boolean
        Return cb IsNot Nothing AndAlso cb.Checked
    End Function

    ''' <summary>
    ''' Queued timing analysis is cancelled before any guard, even when the dialog then refuses to
    ''' open. The dialog opens only if it is not already open, the library scan button is enabled,
    ''' every audio output is stopped, the library folder exists and its drive marker can be read.
    ''' </summary>
    Private Sub OpenIntensiveScan(sender As Object, e As EventArgs)
        CancelQueuedTimingAnalysis()
        If intensiveScanOpen OrElse Not cmdScanLibrary.Enabled Then Return
        ' A paused output is not Stopped, so pausing does not satisfy this check; every karaoke,
        ' video and fill output must be fully stopped.
        If (AudioOutput IsNot Nothing AndAlso AudioOutput.PlaybackState <> PlaybackState.Stopped) OrElse
           (VideoAudioOutput IsNot Nothing AndAlso VideoAudioOutput.PlaybackState <> PlaybackState.Stopped) OrElse
           (FillMusicOutput IsNot Nothing AndAlso FillMusicOutput.PlaybackState <> PlaybackState.Stopped) OrElse
           (IncomingFillMusicOutput IsNot Nothing AndAlso IncomingFillMusicOutput.PlaybackState <> PlaybackState.Stopped) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Intensive Scan", "Stop karaoke and fill playback before scanning. Do not run an intensive scan during a gig.", "OK")
            Return
        End If
        ' A blank or whitespace entry trims to an empty path, which Directory.Exists rejects, so
        ' the warning is shown.
        Dim rootPath = txtLibraryFolder.Text.Trim()
        If Not Directory.Exists(rootPath) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Intensive Scan", "Connect and validate the active library drive first.", "OK")
            Return
        End If
        Dim libraryKey As String
        Try
            ' The library key from the drive-root marker scopes both the estimate and the job
            ' list; any failure reading it is shown as an error and the dialog does not open.
            libraryKey = LibraryMarkerHelper.ReadMarkerFromDriveRoot(LibraryMarkerHelper.GetDriveRoot(rootPath)).LibraryKey
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Intensive Scan", ex.Message, "OK")
            Return
        End Try
        ' Set before the Try so the Finally clears it even if building or showing the dialog
        ' throws.
        intensiveScanOpen = True
        Try
            Using dialog As New Form With {
                .Text = "Intensive Library Scan",
                .Size = New Size(740, 420),
                .MinimumSize = New Size(640, 380),
                .StartPosition = FormStartPosition.CenterParent,
                .MinimizeBox = False,
                .MaximizeBox = False
            }
                Dim layout As New TableLayoutPanel With {
                    .Dock = DockStyle.Fill,
                    .Padding = New Padding(16),
                    .ColumnCount = 1,
                    .RowCount = 4
                }
                ' Row 0 takes whatever height is left for the message; the progress bar, checkbox
                ' and button strip have fixed heights.
                layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 55))
                Dim text As New Label With {
                    .Dock = DockStyle.Fill,
                    .Text =
                        "Measures audio and lyric-wipe markers for catalogued MP3+G tracks." & vbCrLf & vbCrLf &
                        "This may take hours. First, measure a sample to estimate the remaining work. You can " &
                        "stop and resume later; completed results are saved." & vbCrLf & vbCrLf &
                        "Run Quick Scan first to include new files. Loose and ZIP MP3+G tracks are supported. " &
                        "MP4 locations are excluded and counted separately.",
                    .AutoEllipsis = True
                }
                Dim progress As New ProgressBar With {.Dock = DockStyle.Fill}
                Dim reanalyseAll As New CheckBox() With {
                    .Text = "Reanalyse all (including cached tracks)",
                    .Dock = DockStyle.Fill
                }
                ' RightToLeft flow puts the first added button, Close, at the far right and Start
                ' scan at the left.
                Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
                Dim close As New Button With {.Text = "Close", .AutoSize = True, .Height = 40}
                Dim estimate As New Button With {.Text = "Estimate scan time", .AutoSize = True, .Height = 40}
                Dim start As New Button With {.Text = "Start scan", .AutoSize = True, .Height = 40}
                buttons.Controls.Add(close)
                buttons.Controls.Add(estimate)
                buttons.Controls.Add(start)
                layout.Controls.Add(text, 0, 0)
                layout.Controls.Add(progress, 0, 1)
                layout.Controls.Add(reanalyseAll, 0, 2)
                layout.Controls.Add(buttons, 0, 3)
                dialog.Controls.Add(layout)
                KaraPlayerStyleHelper.ApplyDialogFormStyle(dialog)
                ' These locals are shared by the handlers below through their closures. The scan's
                ' Await resumes on the dialog's UI context, so they are read and written on the UI
                ' thread.
                Dim dialogCancel As CancellationTokenSource = Nothing
                Dim dialogRunning = False
                Dim dialogLibraryUpdate As Boolean, dialogPauseRequested As Boolean
                Dim analysisTask As Task = Nothing
                Dim dialogProcessed = 0, dialogTotal = 0
                Dim dialogElapsedSeconds = 0.0
                Dim dialogAnalysed = 0, dialogUnreadable = 0
                ' While a scan runs, Close asks for a pause: it cancels the token and leaves the
                ' dialog open, and the scan's Finally closes it once the current job has stopped.
                ' When idle, it closes at once.
                AddHandler close.Click, Sub()
                                            dialogPauseRequested = dialogRunning AndAlso Not dialogLibraryUpdate
                                            dialogCancel?.Cancel()
                                            If dialogLibraryUpdate Then close.Enabled = False
                                            If Not dialogRunning Then dialog.Close()
                                        End Sub
                ' A close attempt during a scan is refused after cancelling the token. The scan's
                ' Finally clears dialogRunning before calling Close again, so that second close
                ' goes through.
                AddHandler dialog.FormClosing, Sub(s2, e2)
                                                   dialogPauseRequested = dialogRunning AndAlso Not dialogLibraryUpdate
                                                   dialogCancel?.Cancel()
                                                   If dialogRunning Then e2.Cancel = True : Return
                                               End Sub
                ' Shows the estimate straight away when the database already has it. Otherwise it
                ' prepares the data on a pool thread, disabling Estimate, Close and the checkbox
                ' until the result is posted back.
                AddHandler estimate.Click, Sub()
                                               If dialogRunning OrElse dialogLibraryUpdate Then Return
                                               Dim analysed = 0, unreadable = 0, totalMovable = 0, total = 0
                                               Dim elapsedSeconds = 0.0
                                               If Not DatabaseHelper.TryGetOfflineTimingEstimationData(libraryKey,
                                                                                                       ReanalyseAllCurrentlyChecked(reanalyseAll),
                                                                                                       analysed,
                                                                                                       unreadable,
                                                                                                       totalMovable,
                                                                                                       elapsedSeconds,
                                                                                                       total) Then
                                                   progress.Style = ProgressBarStyle.Blocks
                                                   text.Text = "Loading scan estimate in the background. Analysis can continue while this estimate is prepared."
                                                   estimate.Enabled = False
                                                   close.Enabled = False
                                                   reanalyseAll.Enabled = False
                                                   ' The timing version is recorded now so a result
                                                   ' prepared while a scan saves new results can be
                                                   ' recognised and dropped when it arrives.
                                                   Dim estimateMovable = 0, estimateTiming = Me.KaraPlayerTimingVersion
                                                   ' The checkbox is read once on the UI thread, so the
                                                   ' pool thread never touches the control.
                                                   Dim estimateReanalyseAll = ReanalyseAllCurrentlyChecked(reanalyseAll)
                                                   ' Repaints the new message and disabled buttons
                                                   ' before the background work starts.
                                                   dialog.Refresh()
                                                   ' This extra handler, added each time this path
                                                   ' runs, cancels any running scan's token when the
                                                   ' window closes.
                                                   AddHandler dialog.FormClosing, Sub()
                                                                                      dialogCancel?.Cancel()
                                                                                  End Sub
                                                   ' On a pool thread this prepares the estimate data
                                                   ' and then reads it back into the outer counters,
                                                   ' which the closure shares. If the work throws,
                                                   ' RunTask logs it and passes an all-zero tuple to
                                                   ' the UI callback.
                                                   KaraPlayerBackgroundWorker.RunTask(Function()
                                                                                          DatabaseHelper.PrepareOfflineTimingEstimationData(
                                                                                              libraryKey,
                                                                                              estimateReanalyseAll,
                                                                                              estimateMovable,
                                                                                              estimateTiming)
                                                                                          ' Cleared before the second read, whose Boolean
                                                                                          ' result is not checked, so leftovers from the first
                                                                                          ' attempt are not reported.
                                                                                          analysed = 0
                                                                                          unreadable = 0
                                                                                          totalMovable = 0
                                                                                          elapsedSeconds = 0
                                                                                          total = 0
                                                                                          DatabaseHelper.TryGetOfflineTimingEstimationData(
                                                                                              libraryKey,
                                                                                              estimateReanalyseAll,
                                                                                              analysed,
                                                                                              unreadable,
                                                                                              totalMovable,
                                                                                              elapsedSeconds,
                                                                                              total)
                                                                                          ' The tuple's element names are inferred from the
                                                                                          ' variable names, which is what lets the callback
                                                                                          ' read result.analysed and the others.
                                                                                          Return (
                                                                                              analysed,
                                                                                              unreadable,
                                                                                              totalMovable,
                                                                                              elapsedSeconds,
                                                                                              total
                                                                                          )
                                                                                      End Function,
                                                                                      Sub(result)
                                                                                          Dim currentAnalysed = result.analysed
                                                                                          Dim currentUnreadable = result.unreadable
                                                                                          Dim currentTotalMovable = result.totalMovable
                                                                                          Dim currentElapsedSeconds = result.elapsedSeconds
                                                                                          Dim currentTotal = result.total
                                                                                          ' The result is dropped if a scan has saved a result
                                                                                          ' since the estimate began (the version moved on) or
                                                                                          ' the dialog is no longer visible.
                                                                                          If Me.KaraPlayerTimingVersion <> estimateTiming OrElse Not dialog.Visible Then Return
                                                                                          ' Unlike the immediate path, the bar is reset to
                                                                                          ' zero here instead of showing completed work.
                                                                                          progress.Value = 0
                                                                                          estimate.Enabled = True
                                                                                          close.Enabled = True
                                                                                          reanalyseAll.Enabled = True
                                                                                          Dim currentSummary =
                                                                                              DatabaseHelper.FormatOfflineTimingEstimate(
                                                                                                  currentAnalysed,
                                                                                                  currentUnreadable,
                                                                                                  currentTotalMovable,
                                                                                                  currentElapsedSeconds,
                                                                                                  currentTotal
                                                                                              )
                                                                                          text.Text = currentSummary & vbCrLf & vbCrLf & "Run Quick Scan first so new tracks are counted."
                                                                                      End Sub)
                                                   Return
                                               End If
                                               ' The bar shows completed work against the total,
                                               ' with a maximum of at least 1 so an empty library
                                               ' still has a valid range. For example, 120 analysed
                                               ' and 5 unreadable out of 1000 puts the bar at 125
                                               ' of 1000.
                                               progress.Style = ProgressBarStyle.Continuous
                                               progress.Maximum = Math.Max(1, total)
                                               progress.Value = analysed + unreadable
                                               Dim summary =
                                                   DatabaseHelper.FormatOfflineTimingEstimate(
                                                       analysed,
                                                       unreadable,
                                                       totalMovable,
                                                       elapsedSeconds,
                                                       total
                                                   )
                                               text.Text = summary & vbCrLf & vbCrLf & "Run Quick Scan first so new tracks are counted."
                                           End Sub
                ' Start analyses, one at a time on a pool thread, the tracks whose saved markers
                ' do not match their files (or all of them with Reanalyse all). Each result is
                ' saved at once, so a stopped scan continues where it left off on the next start.
                AddHandler start.Click, Async Sub()
                                            ' Ignores a second click while a scan is already
                                            ' running.
                                            If dialogRunning OrElse dialogLibraryUpdate Then Return
                                            dialogRunning = True
                                            dialogPauseRequested = False
                                            ' Each run gets a fresh token source, which the
                                            ' Finally disposes and clears so Close and FormClosing
                                            ' only cancel a live scan.
                                            dialogCancel = New CancellationTokenSource()
                                            Dim token = dialogCancel.Token
                                            ' Read once so toggling the checkbox cannot change the
                                            ' job list part-way through.
                                            Dim scanReanalyseAll = ReanalyseAllCurrentlyChecked(reanalyseAll)
                                            start.Enabled = False
                                            estimate.Enabled = False
                                            reanalyseAll.Enabled = False
                                            ' Close stays enabled during the scan and becomes the
                                            ' stop control.
                                            close.Enabled = True
                                            close.Text = "Stop — resume later"
                                            progress.Style = ProgressBarStyle.Continuous
                                            progress.Value = 0
                                            text.Text = "Checking catalogue and saved markers (not analysing)…"
                                            dialogProcessed = 0
                                            dialogAnalysed = 0
                                            dialogUnreadable = 0
                                            dialogElapsedSeconds = 0
                                            Dim supportedCount = 0
                                            Try
                                                ' The job list is built off the UI thread, and
                                                ' supportedCount is filled through the closure.
                                                ' "Already usable" is supportedCount minus the job
                                                ' count; 5000 supported tracks with 1200 jobs shows
                                                ' 3800.
                                                Dim jobs = Await Task.Run(Function() DatabaseHelper.OfflineTimingJobs(rootPath, libraryKey, scanReanalyseAll, supportedCount, token), token)
                                                dialogTotal = jobs.Count
                                                progress.Maximum = Math.Max(1, dialogTotal)
                                                For Each job In jobs
                                                    ' Checked between jobs, so a stop requested after
                                                    ' one job finishes ends the loop before the next
                                                    ' starts and lands in the cancellation handler.
                                                    token.ThrowIfCancellationRequested()
                                                    ' The estimate is the average time per track so far
                                                    ' times the tracks left.
                                                    text.Text = $"Analysing: {dialogProcessed:N0}/{dialogTotal:N0}" & vbCrLf &
                                                        Path.GetFileName(job.Audio) & vbCrLf &
                                                        $"Analysed {dialogAnalysed:N0}; unreadable {dialogUnreadable:N0}; already usable {supportedCount - dialogTotal:N0}." & vbCrLf &
                                                        If(dialogProcessed > 0, "Approximate remaining: " & TimingDuration(dialogElapsedSeconds / dialogProcessed * (dialogTotal - dialogProcessed)), "Calculating time estimate…")
                                                    ' Each job is timed including its hand-off to the
                                                    ' pool. For example, 10 jobs taking 300 s in all,
                                                    ' with 1000 jobs, estimate 30 s × 990 = 29700 s,
                                                    ' shown as "8h 15m".
                                                    Dim analysisWatch = Stopwatch.StartNew()
                                                    ' Cancellation is re-thrown so a stop ends the whole
                                                    ' scan. Any other failure is logged and counted as
                                                    ' unreadable, and the loop moves on to the next job.
                                                    Dim succeeded As Boolean = Await Task.Run(Function()
                                                                                                  Try
                                                                                                      Dim markers = job.Analyse(token)
                                                                                                      ' Nothing is saved once a stop has
                                                                                                      ' been requested.
                                                                                                      token.ThrowIfCancellationRequested()
                                                                                                      DatabaseHelper.SaveTiming(job.LocationID, markers)
                                                                                                      Return True
                                                                                                  Catch ex As OperationCanceledException
                                                                                                      Throw
                                                                                                  Catch ex As Exception
                                                                                                      KaraPlayerDiagnosticsHelper.LogEvent("Intensive scan failed: " & job.Audio & "; " & ex.Message)
                                                                                                      Return False
                                                                                                  End Try
                                                                                              End Function, token)
                                                    ' Reached only when the job returned, so a cancelled
                                                    ' job neither counts towards the totals nor has its
                                                    ' outcome saved.
                                                    dialogElapsedSeconds += analysisWatch.Elapsed.TotalSeconds
                                                    dialogProcessed += 1
                                                    If succeeded Then dialogAnalysed += 1 Else dialogUnreadable += 1
                                                    ' The new version makes any estimate still being
                                                    ' prepared out of date.
                                                    Me.KaraPlayerTimingVersion += 1
                                                    ' Failed jobs are recorded too, with their elapsed
                                                    ' time and the new version.
                                                    DatabaseHelper.SaveOfflineTimingResult(job.LocationID, succeeded, analysisWatch.Elapsed.TotalSeconds, Me.KaraPlayerTimingVersion)
                                                    progress.Value = dialogProcessed
                                                Next
                                                ' The already-usable figure uses the same
                                                ' supportedCount minus job count as the progress
                                                ' text.
                                                text.Text = $"Scan complete: {dialogAnalysed:N0} analysed; {dialogUnreadable:N0} unreadable; {supportedCount - dialogTotal:N0} already usable." & vbCrLf &
                                                    "Unreadable files are tried again on the next scan."
                                            Catch ex As OperationCanceledException
                                                ' The count covers only this session; results from
                                                ' earlier sessions are already saved.
                                                text.Text = $"Progress saved. {dialogAnalysed:N0} results completed in this session. Start the scan again to continue."
                                            Catch ex As Exception
                                                ' Any other failure, such as one while building the
                                                ' job list, stops the scan and shows its message.
                                                text.Text = "Scan could not continue: " & ex.Message
                                            Finally
                                                ' dialogRunning must be False before the pause-close
                                                ' below; otherwise FormClosing would cancel the
                                                ' close again.
                                                dialogRunning = False
                                                dialogCancel.Dispose()
                                                dialogCancel = Nothing
                                                start.Enabled = True
                                                estimate.Enabled = True
                                                reanalyseAll.Enabled = True
                                                close.Enabled = True
                                                close.Text = "Close"
                                                ' Close or the window's close box asked to pause: the
                                                ' dialog closes now that the scan has stopped.
                                                If dialogPauseRequested Then dialog.Close()
                                            End Try
                                        End Sub
                ' Blocks until the dialog closes; the Using block then disposes the form and its
                ' child controls.
                dialog.ShowDialog(Me)
            End Using
        Finally
            intensiveScanOpen = False
        End Try
    End Sub

    ''' <summary>
    ''' Negative input is treated as zero. From one hour up it shows whole hours plus the minutes
    ''' part, so 29700 s gives "8h 15m". Under an hour it rounds minutes up, so 61 s gives "2
    ''' minutes" and 0 gives "0 minutes".
    ''' </summary>
    Private Shared Function TimingDuration(seconds As Double) As String
        Dim delay = TimeSpan.FromSeconds(Math.Max(0, seconds))
        Return If(delay.TotalHours >= 1,
                  $"{Math.Floor(delay.TotalHours):N0}h {delay.Minutes}m",
                  $"{Math.Ceiling(delay.TotalMinutes):N0} minutes")
    End Function
    ''' <summary>
    ''' For an MP3, stored timing is reused when it is cached for this path and still matches the
    ''' MP3 and CDG files; otherwise it is looked up again. Without usable stored timing, or for
    ''' other file types, the file's audio is measured, and every failure ends in a whole-track
    ''' result marked as not analysed.
    ''' </summary>
    Private Function GetKaraokeAudioBoundaryInfo(
        FilePath As String,
        FallbackTotalTime As TimeSpan
    ) As KaraokeAudioBoundaryInfo
        ' The extension check ignores case, so ".MP3" files also use stored timing.
        If String.Equals(Path.GetExtension(FilePath),
                         ".mp3",
                         StringComparison.OrdinalIgnoreCase) Then
            Try
                If activeTrackTiming Is Nothing OrElse
                        Not String.Equals(
                            activeTrackTimingPath,
                            FilePath,
                            StringComparison.OrdinalIgnoreCase
                        ) OrElse
                        Not activeTrackTiming.Matches(
                            FilePath,
                            Path.ChangeExtension(FilePath, ".cdg")
                        ) Then
                    activeTrackTiming = DatabaseHelper.TimingForPlayback(
                        FilePath,
                        Nothing,
                        Nothing
                    )
                    activeTrackTimingPath = FilePath
                End If
                If activeTrackTiming IsNot Nothing Then
                    ' Bounds gives start and end in seconds as Item1 and Item2, which become the
                    ' returned TimeSpans.
                    Dim bounds = activeTrackTiming.Bounds(
                        KaraokeAudioBoundaryThreshold,
                        False
                    )
                    Return New KaraokeAudioBoundaryInfo With {
                        .AudioStartTime = TimeSpan.FromSeconds(bounds.Item1),
                        .AudioEndTime = TimeSpan.FromSeconds(bounds.Item2),
                        .AnalysisSucceeded = True
                    }
                End If
            Catch ex As Exception
                ' A failed lookup clears the cache so the next call tries the database again, and
                ' this call goes on to measure the file.
                activeTrackTiming = Nothing
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Stored timing unavailable: " & ex.Message
                )
            End Try
        End If
        ' Logged only when stored timing was not used, just before the file is measured.
        KaraPlayerDiagnosticsHelper.LogEvent(
            "Karaoke-to-fill diagnostic: boundary analysis requested. " &
            "FallbackTotalMilliseconds=" &
            FallbackTotalTime.TotalMilliseconds.ToString("0") &
            "; ScanMilliseconds=" &
            KaraokeAudioBoundaryScanMilliseconds.ToString() &
            "; Threshold=" &
            KaraokeAudioBoundaryThreshold.ToString("0.000000") &
            "; FilePath=" & FilePath
        )
        ' The default result spans the whole track (zero to FallbackTotalTime) and is not marked
        ' as analysed. It is returned for a blank path, a missing file, a non-positive length or
        ' any exception, and is filled in when measurement succeeds.
        Dim Fallback = New KaraokeAudioBoundaryInfo With {
            .AudioStartTime = TimeSpan.Zero,
            .AudioEndTime = FallbackTotalTime,
            .AnalysisSucceeded = False
        }
        If String.IsNullOrWhiteSpace(FilePath) Then Return Fallback
        If Not File.Exists(FilePath) Then Return Fallback

        Try
            ' AudioFileReader yields float samples, which the start scan reads directly; the end
            ' scan opens its own reader.
            Using AnalyseReader As New AudioFileReader(FilePath)
                Dim TotalTime = AnalyseReader.TotalTime
                If TotalTime <= TimeSpan.Zero Then Return Fallback

                Fallback.AudioStartTime = GetKaraokeEffectiveAudioStartTime(AnalyseReader, TotalTime)
                Fallback.AudioEndTime = GetKaraokeEffectiveAudioEndTime(FilePath, TotalTime)

                ' An end at or before the start is rejected and the whole track is used instead;
                ' for example, a start of 12 s with an end of 10 s falls back to 0 to TotalTime.
                If Fallback.AudioEndTime <= Fallback.AudioStartTime Then
                    Fallback.AudioStartTime = TimeSpan.Zero
                    Fallback.AudioEndTime = TotalTime
                    Fallback.AnalysisSucceeded = False
                    Return Fallback
                End If

                Fallback.AnalysisSucceeded = True
                Return Fallback
            End Using
        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent(
                "Karaoke-to-fill diagnostic: boundary analysis failed. " &
                "Message=" & ex.Message &
                "; FilePath=" & FilePath
            )
            Return Fallback
        End Try
    End Function
    ''' <summary>
    ''' Reads the first 30 seconds (or the whole track if shorter) in blocks of about 0.1 s and
    ''' returns where the first block starts whose RMS reaches KaraokeAudioBoundaryThreshold. If no
    ''' block reaches it, or reading fails, the start is zero.
    ''' </summary>
    Private Function GetKaraokeEffectiveAudioStartTime(
        AnalyseReader As AudioFileReader,
        TotalTime As TimeSpan
    ) As TimeSpan
        Try
            ' Rewinds first because the reader may not be at the start; the caller does not
            ' position it.
            AnalyseReader.CurrentTime = TimeSpan.Zero
            Dim Limit = TimeSpan.FromMilliseconds(
                Math.Min(
                    30000,
                    TotalTime.TotalMilliseconds
                )
            )
            Dim ScanSeconds = 0.1
            ' A block holds 0.1 s of interleaved samples, so 44100 Hz stereo gives 8820 samples,
            ' and never fewer than one sample per channel.
            Dim Buffer(
                Math.Max(
                    CInt(AnalyseReader.WaveFormat.SampleRate * AnalyseReader.WaveFormat.Channels * ScanSeconds),
                    AnalyseReader.WaveFormat.Channels
                ) - 1
            ) As Single
            ' The position is checked before each read, so the last block may run a little past
            ' the 30-second limit; running out of data also ends the loop.
            Do While AnalyseReader.CurrentTime < Limit
                Dim CurrentPosition = AnalyseReader.CurrentTime
                Dim ReadCount = AnalyseReader.Read(Buffer, 0, Buffer.Length)
                If ReadCount <= 0 Then Exit Do
                Dim SumSquares As Double = 0
                For Index = 0 To ReadCount - 1
                    Dim Sample = CDbl(Buffer(Index))
                    SumSquares += Sample * Sample
                Next
                ' RMS is the square root of the mean squared sample, so a block of samples all at
                ' 0.02 has an RMS of 0.02. The result is the start of that block, so it can be up
                ' to one block early.
                If CSng(Math.Sqrt(SumSquares / Math.Max(1, ReadCount))) >= KaraokeAudioBoundaryThreshold Then
                    Return CurrentPosition
                End If
            Loop
            Return TimeSpan.Zero
        Catch
            Return TimeSpan.Zero
        End Try
    End Function
    ''' <summary>
    ''' Steps backward from the end in 30-second windows and returns the first positive last-audible
    ''' time found, capped at TotalTime. A 200 s track is searched in windows 170–200, 140–170 and
    ''' so on down to 0–20. A blank path, a missing file, a search with no audible result or a read
    ''' failure all give TotalTime.
    ''' </summary>
    Private Function GetKaraokeEffectiveAudioEndTime(
        FilePath As String,
        TotalTime As TimeSpan
    ) As TimeSpan
        If String.IsNullOrWhiteSpace(FilePath) Then Return TotalTime
        If Not File.Exists(FilePath) Then Return TotalTime
        Try
            Using EndReader As New AudioFileReader(FilePath)
                Dim WindowEnd = TotalTime
                Do While WindowEnd > TimeSpan.Zero
                    Dim WindowStart = TimeSpan.FromMilliseconds(
                        Math.Max(
                            0,
                            WindowEnd.TotalMilliseconds -
                            30000
                        )
                    )
                    Dim lastAudibleTime As TimeSpan = GetLastAudibleTimeInKaraokeWindow(EndReader,
                                                                                        WindowStart,
                                                                                        WindowEnd)
                    If lastAudibleTime > TimeSpan.Zero Then
                        Return If(lastAudibleTime > TotalTime, TotalTime, lastAudibleTime)
                    End If
                    ' The next window ends where this one started, and the loop stops once a
                    ' window reaches zero.
                    WindowEnd = WindowStart
                Loop
                Return TotalTime
            End Using
        Catch
            Return TotalTime
        End Try
    End Function
    ''' <summary>
    ''' Clears the per-track acapella choice, the prepared handover, both boundary times and every
    ''' boundary flag. With the start back at zero, ArmFillTransitionOnAudioClock stays idle until a
    ''' new boundary is applied.
    ''' </summary>
    Private Sub ResetKaraokeAudioBoundaryState()
        currentAcapella = Nothing
        acapellaTrackID = 0
        UpdateHoldFillButton()
        CancelPreparedFillHandover(False)
        CurrentKaraokeAudioStartTime = TimeSpan.Zero
        CurrentKaraokeAudioEndTime = TimeSpan.Zero
        KaraokeBoundaryFillFadeStarted = False
        KaraokeBoundaryEndFillStarted = False
        KaraokeBoundaryCompletionRequested = False
        KaraokeVisualTailActive = False
        ResetKaraokeToFillMp3TransitionTriggerState()
    End Sub
    Private Sub ApplyKaraokeAudioBoundaryInfo(FilePath As String)
        ' Resetting first stops flags and times from the previous track carrying over. If no audio
        ' reader is open, the boundary stays at zero.
        ResetKaraokeAudioBoundaryState()
        If AudioReader Is Nothing Then Return
        ' The open reader's length is the fallback end when neither stored timing nor measurement
        ' gives a boundary.
        Dim Boundary = GetKaraokeAudioBoundaryInfo(FilePath, AudioReader.TotalTime)
        CurrentKaraokeAudioStartTime = Boundary.AudioStartTime
        CurrentKaraokeAudioEndTime = Boundary.AudioEndTime
        ' EndUsesTotalLength is True when the end is the full track, whether because the audio
        ' runs to the end or because the fallback was used.
        KaraPlayerDiagnosticsHelper.LogEvent(
            "Karaoke audio boundary applied. " &
            "StartMilliseconds=" & CurrentKaraokeAudioStartTime.TotalMilliseconds.ToString("0") &
            "; EndMilliseconds=" & CurrentKaraokeAudioEndTime.TotalMilliseconds.ToString("0") &
            "; TotalMilliseconds=" & AudioReader.TotalTime.TotalMilliseconds.ToString("0") &
            "; EndUsesTotalLength=" & (CurrentKaraokeAudioEndTime >= AudioReader.TotalTime).ToString() &
            "; AnalysisSucceeded=" & Boundary.AnalysisSucceeded.ToString() &
            "; FilePath=" & FilePath
        )
    End Sub
#End Region
#End Region
End Class

''' <summary>
''' Runs work on a pool thread and hands its result back to the UI thread that started it.
''' </summary>
Friend NotInheritable Class KaraPlayerBackgroundWorker
    ''' <summary>
    ''' The private constructor prevents instances; the class is used only through its shared
    ''' method.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Called on the UI thread; onUiThread runs there once work has finished. If work throws, the
    ''' failure is logged and onUiThread receives the default value of T, so a dialog waiting for
    ''' the result is never left disabled.
    ''' </summary>
    Public Shared Sub RunTask(Of T)(work As Func(Of T), onUiThread As Action(Of T))
        ' The context has to be captured here on the caller's thread, because the continuation
        ' runs on a pool thread where SynchronizationContext.Current would not be the UI context.
        Dim uiContext As SynchronizationContext = If(SynchronizationContext.Current, New WindowsFormsSynchronizationContext())
        ' The continuation runs on the default scheduler whether the work succeeded or failed, and
        ' both paths post back, so onUiThread runs once either way.
        Task.Run(work).ContinueWith(Sub(finished)
                                        ' Stays at T's default on failure; for the estimate tuple,
                                        ' that is every count and time at zero.
                                        Dim result As T = Nothing
                                        If finished.IsFaulted Then
                                            ' GetBaseException unwraps the task's
                                            ' AggregateException so the log shows the original
                                            ' failure's message.
                                            KaraPlayerDiagnosticsHelper.LogEvent("Background task failed: " & finished.Exception.GetBaseException().Message)
                                        Else
                                            result = finished.Result
                                        End If
                                        ' Post queues onUiThread on the UI message loop without
                                        ' waiting for it.
                                        uiContext.Post(Sub(state) onUiThread(result), Nothing)
                                    End Sub, TaskScheduler.Default)
    End Sub
End Class

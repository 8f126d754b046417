' Holds small state classes that carry controls, values and a back-reference to the owning
' frmPresenter, so event handlers and background task delegates can act on them through
' parameterless or standard-signature methods. In an import, ImportRunState.RunImport builds an
' ImportTaskState, runs ImportFiles and then SyncImportedTracks on the thread pool, and then asks
' the owner to refresh its track list. A folder sync reads its path and controls through its
' FolderScanState. Fill playback stops are handled by FillStoppedState, which compares its output
' with the owner's current one. Methods dereference their fields without null checks, so every
' field must be assigned before a handler is wired.
Partial Class frmPresenter
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class SplitterLayoutState
        Public Splitter As SplitContainer
        ''' <summary>
        ''' Set after the first successful split; later calls skip the split and only reapply the
        ''' background colour and scaling, so the splitter position is not recomputed again.
        ''' </summary>
        Public LayoutApplied As Boolean
        Public MinLeftWidth As Integer
        Public MinRightWidth As Integer
        ''' <summary>
        ''' Fraction of the available width wanted for the left panel; the result is then clamped by
        ''' MinLeftWidth and MinRightWidth.
        ''' </summary>
        Public LeftRatio As Double
        Public LeftContent As Control
        Public UpperGroup As GroupBox
        Public LowerGroup As GroupBox
        Public Owner As frmPresenter

        ''' <summary>
        ''' Computes the first splitter position from the ratio and styles the panels; any exception
        ''' is caught and ignored, so a layout problem cannot escape to the caller.
        ''' </summary>
        Friend Sub ApplyInitialLayout()
            Try
                If Splitter Is Nothing OrElse Splitter.IsDisposed Then Return
                If LayoutApplied Then
                    Splitter.BackColor = Color.White
                    Owner.ApplySimpleCurrentPerformanceContentLayoutScaling()
                    Return
                End If
                Dim AvailableWidth As Integer = Splitter.ClientSize.Width - Splitter.SplitterWidth
                ' Returns without setting LayoutApplied when the splitter is too narrow, so a
                ' later call with a wider client area can still apply the layout.
                If AvailableWidth <= MinLeftWidth + MinRightWidth OrElse AvailableWidth < 320 Then Return
                ' Example: ClientSize width 1000, SplitterWidth 4 gives 996; ratio 0.4 gives 398,
                ' inside the limits. With ratio 0.8 (796) and MinRightWidth 300, it is capped at
                ' 696; MinLeftWidth wins last if the limits cross.
                Dim SplitterPosition As Integer = Math.Max(MinLeftWidth, Math.Min(CInt(AvailableWidth * LeftRatio), AvailableWidth - MinRightWidth))
                Splitter.SplitterDistance = SplitterPosition
                ' Set before styling, so if a style call throws, the split is not redone on the
                ' next call.
                LayoutApplied = True
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(LeftContent, KaraPlayerThemeArea.Management)
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(UpperGroup, KaraPlayerThemeArea.Management)
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(LowerGroup, KaraPlayerThemeArea.Management)
                KaraPlayerStyleHelper.ApplyGroupBoxStyle(UpperGroup, KaraPlayerThemeArea.Management)
                KaraPlayerStyleHelper.ApplyGroupBoxStyle(LowerGroup, KaraPlayerThemeArea.Management)
                Splitter.BackColor = Color.White
                Owner.ApplySimpleCurrentPerformanceContentLayoutScaling()
            Catch
            End Try
        End Sub
    End Class

    Friend NotInheritable Class FactoryResetConfirmationDialogState
        Public FactoryResetButton As Button
        Public ConfirmationText As TextBox

        Friend Sub HandleConfirmationTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            UpdateConfirmButton()
        End Sub

        ''' <summary>
        ''' Enables the button only for an exact, case-sensitive match after trimming: "  FACTORY
        ''' RESET " enables it, "factory reset" does not.
        ''' </summary>
        Friend Sub UpdateConfirmButton()
            FactoryResetButton.Enabled = String.Equals(ConfirmationText.Text.Trim(), "FACTORY RESET", StringComparison.Ordinal)
        End Sub
    End Class

    ''' <summary>
    ''' Bundles the error details so the report can be made later through the parameterless
    ''' ReportError.
    ''' </summary>
    Friend NotInheritable Class TransitionErrorState
        Public Message As String
        Public [Error] As Exception
        Public TrackPath As String
        Public Owner As frmPresenter

        Friend Sub ReportError()
            Owner.HandleFillMusicTransitionRuntimeError(Message, [Error], TrackPath)
        End Sub
    End Class

    Friend NotInheritable Class FolderScanState
        Public StatusLabel As Label
        Public FolderPath As String
        Public SyncProgressBar As ProgressBar
        Public CountLabel As Label
        Public Owner As frmPresenter

        ''' <summary>
        ''' The dialog label is checked for disposal, but the owner's label and group box are only
        ''' checked for Nothing.
        ''' </summary>
        Friend Sub ReportFilesFound(ByVal FileCount As Integer)
            If StatusLabel IsNot Nothing AndAlso Not StatusLabel.IsDisposed Then
                StatusLabel.Text = "Finding audio files — " & FileCount.ToString() & " found..."
            End If
            If Owner.lblFillMusicStatus IsNot Nothing Then
                Owner.lblFillMusicStatus.Text = "Scanning Fill Music folder — " & FileCount.ToString() & " audio files found."
            End If
            If Owner.grpFillMusicFolderTracks IsNot Nothing Then
                Owner.grpFillMusicFolderTracks.Text = "Fill Music Library — Scanning, " & FileCount.ToString() & " found."
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Takes the folder path and every progress control from Scan, so Scan must be set before any
    ''' method here runs.
    ''' </summary>
    Friend NotInheritable Class FolderSyncState
        Public ScanProgress As Progress(Of Integer)
        Public AudioFiles As List(Of String)
        Public SyncProgress As Progress(Of Integer)
        Public Scan As FolderScanState

        Friend Function FindAudioFiles() As List(Of String)
            Return Scan.Owner.GetFillMusicAudioFilesForScan(Scan.FolderPath, ScanProgress)
        End Function

        Friend Sub ReportSyncProgress(ByVal SyncedSoFar As Integer)
            If Scan.SyncProgressBar IsNot Nothing AndAlso Not Scan.SyncProgressBar.IsDisposed Then
                ' Clamped because a ProgressBar throws when Value is outside Minimum..Maximum;
                ' with Maximum 100, a count of 150 shows 100.
                Dim ProgressValue As Integer = Math.Max(Scan.SyncProgressBar.Minimum, Math.Min(Scan.SyncProgressBar.Maximum, SyncedSoFar))
                Scan.SyncProgressBar.Value = ProgressValue
            End If
            If Scan.CountLabel IsNot Nothing AndAlso Not Scan.CountLabel.IsDisposed Then
                ' AudioFiles must already hold the scanned list when progress arrives, because its
                ' Count is the total shown.
                Scan.CountLabel.Text = SyncedSoFar.ToString() & " of " & AudioFiles.Count.ToString() & " tracks synced."
            End If
            If Scan.StatusLabel IsNot Nothing AndAlso Not Scan.StatusLabel.IsDisposed Then
                Scan.StatusLabel.Text = "Reading tags and updating Fill Music database..."
            End If
        End Sub

        Friend Function SyncTracks() As Integer
            Return DatabaseHelper.SyncFillMusicTracksFromFiles(AudioFiles, SyncProgress, Scan.FolderPath)
        End Function
    End Class

    Friend NotInheritable Class ImportDialogState
        Public Dialog As Form
        Public Request As ImportRequest

        Friend Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            CloseDialog()
        End Sub

        Friend Sub CloseDialog()
            Dialog.Close()
        End Sub
    End Class

    Friend NotInheritable Class ImportRunState
        Public ImportRunning As Boolean
        Public StatusText As TextBox
        Public ActionButton As Button
        Public DialogState As ImportDialogState
        Public ProgressHandler As Action(Of String)

        ''' <summary>
        ''' Refuses to close the dialog while an import is in progress; the Finally in RunImport
        ''' clears the flag again.
        ''' </summary>
        Friend Sub Dialog_FormClosing(ByVal s As Object, ByVal args As FormClosingEventArgs)
            args.Cancel = ImportRunning
        End Sub

        Friend Sub ImportButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            RunImport()
        End Sub

        Friend Sub ShowStatusMessage(ByVal message As String)
            StatusText.Text = message
        End Sub

        ''' <summary>
        ''' Async Sub started from the button handler. The ImportRunning check ignores clicks while
        ''' a run is active, and the awaits return to the calling context, so the later StatusText
        ''' writes happen there rather than on the worker thread.
        ''' </summary>
        Friend Async Sub RunImport()
            Dim TaskState As ImportTaskState
            If ImportRunning Then Return
            ImportRunning = True
            ActionButton.Enabled = False
            Try
                TaskState = New ImportTaskState()
                TaskState.RunState = Me
                ' When no handler was supplied, progress messages replace the status box text.
                If ProgressHandler Is Nothing Then
                    ProgressHandler = AddressOf ShowStatusMessage
                End If
                ' Progress(Of String) captures the current synchronization context here, so
                ' reports raised inside the worker are delivered back to the thread that started
                ' the import.
                TaskState.Progress = New Progress(Of String)(ProgressHandler)
                ' ImportResult is stored on TaskState before the second task starts, because
                ' SyncImportedTracks reads ImportResult.Paths.
                TaskState.ImportResult = Await Task.Run(Of FillMusicIntakeHelper.Result)(AddressOf TaskState.ImportFiles)
                StatusText.Text = "Updating fill music library…"
                ' Runs only after the import finished, so the database sync sees every path the
                ' import produced.
                Await Task.Run(Of Integer)(AddressOf TaskState.SyncImportedTracks)
                DialogState.Request.Owner.RefreshFillMusicFolderTracks()
                ' The summary line is followed by each issue on its own line; with no issues the
                ' text ends after the two fixed lines.
                StatusText.Text = String.Format("Import complete. Added: {0}; already imported: {1}; issues: {2}.", TaskState.ImportResult.Added, TaskState.ImportResult.Existing, TaskState.ImportResult.Issues.Count) & vbCrLf & "Original files were left in place. The live queue was not changed." & vbCrLf & String.Join(vbCrLf, TaskState.ImportResult.Issues)
            Catch ex As Exception
                ' Any exception from either task or from the refresh lands here, so a failed sync
                ' still reports and never leaves the dialog locked.
                StatusText.Text = "Import could not finish: " & ex.Message & vbCrLf & "Copied files are retained. Retry the import to register them."
            Finally
                ' Reset in Finally so the dialog can close again and the button is re-enabled on
                ' success and failure alike.
                ImportRunning = False
                ActionButton.Enabled = True
            End Try
        End Sub
    End Class

    Friend NotInheritable Class ImportRequest
        Public SourcePath As String
        Public DestinationPath As String
        Public Owner As frmPresenter
    End Class

    Friend NotInheritable Class ImportTaskState
        Public Progress As Progress(Of String)
        Public ImportResult As FillMusicIntakeHelper.Result
        Public RunState As ImportRunState

        Friend Function ImportFiles() As FillMusicIntakeHelper.Result
            Return FillMusicIntakeHelper.Import(RunState.DialogState.Request.SourcePath, RunState.DialogState.Request.DestinationPath, Progress)
        End Function

        Friend Function SyncImportedTracks() As Integer
            ' Passes Nothing for both progress and folder path, so this sync reports no progress.
            Return DatabaseHelper.SyncFillMusicTracksFromFiles(ImportResult.Paths, Nothing, Nothing)
        End Function
    End Class

    Friend NotInheritable Class FillOutputState
        ''' <summary>
        ''' Compared by reference with the owner's FillMusicOutput to tell a stop from the current
        ''' output from one from an older output.
        ''' </summary>
        Public Output As Object
        Public Owner As frmPresenter
    End Class

    Friend NotInheritable Class FillStoppedState
        Public [Error] As Exception
        Public TrackPath As String
        Public Duration As TimeSpan
        Public Position As TimeSpan
        Public OutputState As FillOutputState

        ''' <summary>
        ''' Decides what follows a fill-music stop: report an error, stay idle while karaoke blocks
        ''' fill controls, start the next random track, or log and stay stopped.
        ''' </summary>
        Friend Sub HandlePlaybackStopped()
            Try
                ' A stop raised by an output that has since been replaced, or after the form is
                ' closing, is ignored so it cannot dispose or advance the newer playback.
                If OutputState.Owner.IsDisposed OrElse OutputState.Owner.Disposing OrElse Not Object.ReferenceEquals(OutputState.Output, OutputState.Owner.FillMusicOutput) Then Return
                OutputState.Owner.DisposeFillMusic()
                If [Error] IsNot Nothing Then
                    OutputState.Owner.HandleFillMusicTransitionRuntimeError("Fill music playback stopped with an audio error.", [Error], TrackPath)
                    OutputState.Owner.UpdateFillMusicButtonState()
                    OutputState.Owner.UpdateLiveFillMusicStatus()
                    Return
                End If
                If OutputState.Owner.IsKaraokeBlockingFillMusicControls() Then
                    OutputState.Owner.UpdateFillMusicButtonState()
                    OutputState.Owner.UpdateLiveFillMusicStatus()
                    Return
                End If
                Dim RemainingMs As Double = Duration.TotalMilliseconds - Position.TotalMilliseconds
                ' Advances only near the end. Example: Duration 210000 ms and Position 195000 ms
                ' leave 15000 ms, so the next track starts; Position 60000 ms leaves 150000 ms, so
                ' it only logs. A zero Duration never advances.
                If Duration > TimeSpan.Zero AndAlso Position >= TimeSpan.Zero AndAlso RemainingMs <= 20000 Then
                    OutputState.Owner.StartNextRandomFillMusicTrack(False, False)
                Else
                    KaraPlayerDiagnosticsHelper.LogEvent("Fill music stopped before the automatic-advance window; next track was not started. Path=" & TrackPath & "; PositionMs=" & Position.TotalMilliseconds.ToString("0") & "; DurationMs=" & Duration.TotalMilliseconds.ToString("0") & "; RemainingMs=" & RemainingMs.ToString("0"))
                    OutputState.Owner.UpdateFillMusicButtonState()
                    OutputState.Owner.UpdateLiveFillMusicStatus()
                End If
            Catch ex As Exception
                ' Errors inside this handler are reported through the same path as playback
                ' errors, with the track path attached.
                OutputState.Owner.HandleFillMusicTransitionRuntimeError("Fill music stopped handler failed.", ex, TrackPath)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class HoldFillMenuState
        Public Menu As ContextMenuStrip
        Public Owner As frmPresenter

        Friend Sub Menu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
            ' The menu does not open while the hold-fill button is disabled, and its first item is
            ' usable only when there is a current acapella that is marked or overridden.
            e.Cancel = Not Owner.cmdHoldFill.Enabled
            Menu.Items(0).Enabled = Owner.currentAcapella IsNot Nothing AndAlso (Owner.currentAcapella.Marked OrElse Owner.currentAcapella.Overridden)
        End Sub
    End Class

    Friend NotInheritable Class TrackSelectionState
        Public SelectedTracks As List(Of DatabaseHelper.FillMusicTrackSummary)
        Public Owner As frmPresenter

        Friend Sub RestoreSelection()
            Owner.RestoreFillMusicFolderTrackGridSelection(SelectedTracks)
        End Sub
    End Class

    Friend NotInheritable Class PlaylistPickerState
        Public PlaylistGrid As DataGridView
        Public NameText As TextBox
        Public DialogState As PlaylistDialogState

        ''' <summary>
        ''' Copies the grid and text box from arg0; DialogState is not copied and has to be assigned
        ''' separately.
        ''' </summary>
        Public Sub New(ByVal arg0 As PlaylistPickerState)
            If arg0 IsNot Nothing Then
                PlaylistGrid = arg0.PlaylistGrid
                NameText = arg0.NameText
            End If
        End Sub

        Friend Sub Grid_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            CopySelectedName()
        End Sub

        Friend Sub CopySelectedName()
            ' Only the first selected row is used; rows whose bound item is not a playlist summary
            ' leave the text unchanged.
            If PlaylistGrid.SelectedRows.Count = 0 Then Return
            Dim Summary As DatabaseHelper.FillMusicPlaylistSummary = TryCast(PlaylistGrid.SelectedRows(0).DataBoundItem, DatabaseHelper.FillMusicPlaylistSummary)
            If Summary Is Nothing Then Return
            NameText.Text = Summary.PlaylistName
            ' Puts the caret at the end of the copied name so typing extends it.
            NameText.SelectionStart = NameText.Text.Length
        End Sub

        Friend Sub Grid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            ' RowIndex is -1 for a header double-click, which is ignored.
            If e.RowIndex >= 0 Then
                Dim Summary As DatabaseHelper.FillMusicPlaylistSummary = TryCast(PlaylistGrid.Rows(e.RowIndex).DataBoundItem, DatabaseHelper.FillMusicPlaylistSummary)
                If Summary IsNot Nothing Then
                    NameText.Text = Summary.PlaylistName
                    ' DialogResult is set before Close so the code that showed the dialog reads OK
                    ' and the chosen name.
                    DialogState.Dialog.DialogResult = DialogResult.OK
                    DialogState.Dialog.Close()
                End If
            End If
        End Sub
    End Class

    Friend NotInheritable Class PlaylistDialogState
        Public Dialog As Form

        Public Sub New(ByVal arg0 As PlaylistDialogState)
            If arg0 IsNot Nothing Then
                Dialog = arg0.Dialog
            End If
        End Sub
    End Class

    Friend NotInheritable Class GroupLayoutState
        Public Group As GroupBox
        Public ContentPanel As Panel
        Public LayoutAction As Action

        Friend Sub LayoutContent()
            If Group IsNot Nothing AndAlso Not Group.IsDisposed AndAlso ContentPanel IsNot Nothing AndAlso Not ContentPanel.IsDisposed Then
                ' Reserves room for the group caption: a 16 px font gives the floor of 18, a 20 px
                ' font gives 22.
                Dim HeaderHeight As Integer = Math.Max(18, Group.Font.Height + 2)
                ' The panel fills the area below the caption; width and height are kept at least 1
                ' even when the group is shorter than the header.
                ContentPanel.Bounds = New Rectangle(0, HeaderHeight, Math.Max(1, Group.ClientSize.Width), Math.Max(1, Group.ClientSize.Height - HeaderHeight))
            End If
        End Sub

        ''' <summary>
        ''' Delegates to LayoutAction, which must be assigned before the Resize handler is attached.
        ''' </summary>
        Friend Sub Group_Resize(fillMusicGroupSender As Object, fillMusicGroupArgs As EventArgs)
            LayoutAction.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class LyricsTimingState
        Public Output As QuiescentWaveOutEvent
        Public StartMs As Double
        Public StartBytes As Long
        Public BytesPerMillisecond As Integer
        Public PlaybackRate As Double
        Public TargetMs As Double

        ''' <summary>
        ''' Returns Nothing when the output cannot give a position; otherwise the wall-clock
        ''' milliseconds until TargetMs, which is negative once the target has passed.
        ''' </summary>
        Friend Function GetRemainingMs() As Double?
            Dim playedBytes As Long
            If Not Output.TryGetLyricsPosition(playedBytes) Then Return Nothing
            ' Example: StartMs 1000, StartBytes 0, 200 bytes/ms, 400000 bytes played and rate 1.5
            ' give 1000 + 2000 × 1.5 = 4000 ms of track time; Max stops bytes before StartBytes
            ' from counting backwards.
            Dim playedMs As Double = StartMs + (CDbl(Math.Max(0L, playedBytes - StartBytes)) / BytesPerMillisecond) * PlaybackRate
            ' Divided by the rate to turn track time into real time: with TargetMs 5000, (5000 −
            ' 4000) / 1.5 ≈ 667 ms.
            Return (TargetMs - playedMs) / PlaybackRate
        End Function
    End Class

    ' The intensive scan's state in another shape; the live scan runs in OpenIntensiveScan
    ' (frmPresenter.IntensiveScanAndAudioBoundary.vb). Nothing creates this class and it calls a missing lambda, so it stays
    ' out of the build.
#If KARAPLAYER_OTHER_VERSION Then
    Partial Friend NotInheritable Class TimingScanState
        ''' <summary>
        ''' True while a scan runs; it decides whether Stop cancels or closes and whether closing
        ''' the dialog is refused.
        ''' </summary>
        Public ScanRunning As Boolean
        Public Cancellation As System.Threading.CancellationTokenSource
        Public StopButton As Button
        Public StatusLabel As Label
        Public StartButton As Button
        Public OptionCheckBox As CheckBox
        Public Jobs As List(Of TrackTimingJob)
        Public ProcessedCount As Integer
        Public UpdatedCount As Integer
        Public SkippedCount As Integer
        Public FailedCount As Integer
        Public AverageSeconds As Double
        Public ScanProgressBar As ProgressBar
        Public ScanDialog As hw
        Public StatusHandler As Action(Of String)

        ''' <summary>
        ''' Copies the scan fields from arg0; ScanDialog and StatusHandler are left unassigned in
        ''' the new instance.
        ''' </summary>
        Public Sub New(ByVal arg0 As TimingScanState)
            If arg0 IsNot Nothing Then
                ScanRunning = arg0.ScanRunning
                Cancellation = arg0.Cancellation
                StopButton = arg0.StopButton
                StatusLabel = arg0.StatusLabel
                StartButton = arg0.StartButton
                OptionCheckBox = arg0.OptionCheckBox
                Jobs = arg0.Jobs
                ProcessedCount = arg0.ProcessedCount
                UpdatedCount = arg0.UpdatedCount
                SkippedCount = arg0.SkippedCount
                FailedCount = arg0.FailedCount
                AverageSeconds = arg0.AverageSeconds
                ScanProgressBar = arg0.ScanProgressBar
            End If
        End Sub

        Friend Sub StopButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            StopOrClose()
        End Sub

        ''' <summary>
        ''' While scanning, requests cancellation and disables Stop so it cannot be pressed twice;
        ''' otherwise closes the dialog.
        ''' </summary>
        Friend Sub StopOrClose()
            If ScanRunning Then
                Cancellation.Cancel()
                StopButton.Enabled = False
                StatusLabel.Text = "Stopping scan; completed results are saved…"
            Else
                ScanDialog.brk.Close()
            End If
        End Sub

        ''' <summary>
        ''' Closing during a scan is refused but still requests cancellation, so the user can close
        ''' again once the scan stops.
        ''' </summary>
        Friend Sub Dialog_FormClosing(ByVal s As Object, ByVal args As FormClosingEventArgs)
            If ScanRunning Then
                args.Cancel = True
                Cancellation.Cancel()
            End If
        End Sub

        Friend Sub StartButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            bri()
        End Sub

        Friend Sub ShowStatusMessage(ByVal message As String)
            StatusLabel.Text = message
        End Sub
    End Class
#End If

End Class

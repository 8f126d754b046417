' Holds form-level enums, a two-pass timing scan, and three folder-driven library actions:
' catalogue import, validation and downloaded-song import. The timing scan keeps its progress in
' private fields. A first run analyses a small sample and reports an estimate, and the next run
' continues from the same index through the rest of the shuffled job list. Each library action
' asks for a folder with frmAddDirectoryToSearch and runs helper work on the thread pool. It
' reports through Progress callbacks to a progress dialog and a status label, and re-enables its
' button when the work ends. Catalogue import chains scan, confirmation, import and duration
' population, each step started from the previous step's continuation.
Partial Public Class frmPresenter
    Inherits Form

    Private Enum AudienceMainDisplayMode
        Normal = 0
        NextSinger = 1
        CustomMessage = 2
    End Enum

    ''' <summary>
    ''' NotActivated is zero, so it is the value of any unassigned variable of this type.
    ''' </summary>
    Private Enum CommercialOnlineV4EntitlementState
        NotActivated = 0
        Checking = 1
        Active = 2
        Inactive = 3
        AuthenticationRequired = 4
        Unavailable = 5
    End Enum

    ''' <summary>
    ''' None is zero, so a variable of this type holds None until it is set.
    ''' </summary>
    Private Enum FadeCompletionAction
        None = 0
        StopTrack = 1
        RestartTrack = 2
    End Enum

    ''' <summary>
    ''' Cancel is zero, so an unassigned variable of this type defaults to Cancel.
    ''' </summary>
    Private Enum FillMusicSavedPlaylistLoadMode
        Cancel = 0
        ReplaceLiveFillQueue = 1
        AddToEndOfLiveFillQueue = 2
    End Enum

' Lines below are another version's intensive scan and import handlers, wired to controls this
' version does not have; they stay out of the build (see README).
#If KARAPLAYER_OTHER_VERSION Then
    ''' <summary>
    ''' True from the first line of StartOrResumeValidatedTimingScan until its Finally block runs.
    ''' </summary>
    Private IntensiveScanRunning As Boolean
    ''' <summary>
    ''' A new source is created for each run and is disposed and cleared in the Finally block.
    ''' Cancelling it stops both the job-list build and the analysis loop through the shared token.
    ''' </summary>
    Private IntensiveScanCancellation As Threading.CancellationTokenSource
    ''' <summary>
    ''' Nothing means the job list must be rebuilt from the catalogue. Once built, the list survives
    ''' between runs, so the sample run and the follow-up run share the same order and index.
    ''' </summary>
    Private IntensiveScanPendingJobs As List(Of TrackTimingJob)
    ''' <summary>
    ''' These counters are filled while the job list is built and are reset only when a run is
    ''' cancelled or fails. Every progress and summary message shows them.
    ''' </summary>
    Private IntensiveScanUnsupportedCount As Integer
    Private IntensiveScanCachedCount As Integer
    ''' <summary>
    ''' Next position in IntensiveScanPendingJobs, and also the number of analyses attempted. Zero
    ''' marks the next run as the timing sample.
    ''' </summary>
    Private IntensiveScanIndex As Integer
    ''' <summary>
    ''' Counts analyses that threw. It is subtracted from IntensiveScanIndex to report how many
    ''' results were saved.
    ''' </summary>
    Private IntensiveScanFailureCount As Integer
    ''' <summary>
    ''' Sum of per-track analysis time, including failed attempts. It is divided by
    ''' IntensiveScanIndex to get the average used for time estimates.
    ''' </summary>
    Private IntensiveScanElapsedSeconds As Double
    ''' <summary>
    ''' Passed unchanged as the first two arguments of DatabaseHelper.TimingJobs when the pending
    ''' list is built.
    ''' </summary>
    Private TimingJobFirstFilter As String
    Private TimingJobSecondFilter As String

    ''' <summary>
    ''' Works in passes over shared fields. If no pending list exists, one is built on the thread
    ''' pool. The first pass analyses at most 12 jobs to measure speed and shows an estimate, and
    ''' the next call analyses everything left. With 40 pending jobs, the first call handles indices
    ''' 0 to 11 and the second resumes at 12 and runs to 39. Cancellation and unexpected errors both
    ''' clear all scan state.
    ''' </summary>
    Private Async Sub StartOrResumeValidatedTimingScan()
        IntensiveScanRunning = True
        btnStartIntensiveScan.Enabled = False
        chkIncludeScanned.Enabled = False
        btnClose.Text = "Stop — resume later"
        ' The token is taken before any await, so the background lambdas and the UI loop observe
        ' the same cancellation.
        IntensiveScanCancellation = New Threading.CancellationTokenSource()
        Dim Token As Threading.CancellationToken = IntensiveScanCancellation.Token
        ' Read on the UI thread before Task.Run, so the background lambda works from a copy rather
        ' than the checkbox.
        Dim IncludePreviouslyMarked As Boolean = chkIncludeScanned.Checked
        ' Progress captures the UI synchronisation context here, so reports from the thread-pool
        ' lambda update the label on the UI thread.
        Dim Progress As New Progress(Of String)(AddressOf SetIntensiveScanProgress)

        Try
            ' Only the first call of a scan builds the list. A resumed call skips straight to
            ' analysis.
            If IntensiveScanPendingJobs Is Nothing Then
                lblIntensiveScanProgress.Text = "Checking catalogue and cached markers…"
                IntensiveScanPendingJobs = Await Task.Run(Function()
                                                              Dim Jobs As List(Of TrackTimingJob) = DatabaseHelper.TimingJobs(TimingJobFirstFilter, TimingJobSecondFilter, 0, Nothing)
                                                              Dim PendingJobs As New List(Of TrackTimingJob)

                                                              For JobIndex = 0 To Jobs.Count - 1
                                                                  ' Checked for each job, so a stop request during a
                                                                  ' long catalogue pass ends it promptly with
                                                                  ' OperationCanceledException.
                                                                  Token.ThrowIfCancellationRequested()
                                                                  Dim Job As TrackTimingJob = Jobs(JobIndex)
                                                                  ' Unsupported jobs are counted and never queued.
                                                                  If Not Job.Supported Then
                                                                      IntensiveScanUnsupportedCount += 1
                                                                      Continue For
                                                                  End If

                                                                  Dim ExistingMarkers As TrackTimingMarkers = Nothing
                                                                  ' When previously marked tracks are included, no
                                                                  ' saved markers are read and AlreadyUsable stays
                                                                  ' False, so every supported job is queued. A read
                                                                  ' failure is treated as having no saved markers.
                                                                  Try
                                                                      If Not IncludePreviouslyMarked Then ExistingMarkers = DatabaseHelper.ReadTiming(Job.LocationID)
                                                                  Catch
                                                                      ExistingMarkers = Nothing
                                                                  End Try

                                                                  Dim AlreadyUsable As Boolean = False
                                                                  ' Cancellation is rethrown so it reaches the outer
                                                                  ' handler. Any other failure is logged and leaves
                                                                  ' AlreadyUsable False, so the job is queued for a
                                                                  ' fresh analysis.
                                                                  Try
                                                                      If Not IncludePreviouslyMarked Then AlreadyUsable = Job.ReuseCached(ExistingMarkers, Token)
                                                                  Catch ex As OperationCanceledException
                                                                      Throw
                                                                  Catch ex As Exception
                                                                      KaraPlayerDiagnosticsHelper.LogEvent("Intensive scan cache check failed: " & Job.Audio & "; " & ex.Message)
                                                                  End Try

                                                                  If AlreadyUsable Then
                                                                      IntensiveScanCachedCount += 1
                                                                  Else
                                                                      PendingJobs.Add(Job)
                                                                  End If

                                                                  ' Reports at indices 0, 100, 200 and so on, which
                                                                  ' keeps UI updates rare on large catalogues.
                                                                  If JobIndex Mod 100 = 0 Then
                                                                      DirectCast(Progress, IProgress(Of String)).Report($"Checking saved markers (not analysing): {JobIndex + 1:N0}/{Jobs.Count:N0}; already scanned/skipped {IntensiveScanCachedCount:N0}; need analysis {PendingJobs.Count:N0}")
                                                                  End If
                                                              Next

                                                              ' Each sort key comes from a Random seeded with the
                                                              ' job's LocationID. This gives a shuffled but
                                                              ' repeatable order, so the 12-job sample is drawn
                                                              ' from across the list rather than its first
                                                              ' entries.
                                                              Return PendingJobs.OrderBy(Function(j) New Random(j.LocationID).Next()).ToList()
                                                          End Function, Token)

                ' Exit Sub still runs the Finally block. With an empty list and index 0, the start
                ' button ends up disabled.
                If IntensiveScanPendingJobs.Count = 0 Then
                    lblIntensiveScanProgress.Text = $"No analysis required. Cached: {IntensiveScanCachedCount:N0}; unsupported: {IntensiveScanUnsupportedCount:N0}."
                    Exit Sub
                End If
            End If

            ' Index zero means no analysis has run yet, so this pass is the timing sample.
            Dim MeasuringSample As Boolean = (IntensiveScanIndex = 0)
            ' The sample pass stops at 12 jobs, or fewer if fewer are pending. A later pass runs
            ' to the end of the list.
            Dim BatchSize As Integer = If(MeasuringSample, Math.Min(12, IntensiveScanPendingJobs.Count), IntensiveScanPendingJobs.Count)
            While IntensiveScanIndex < BatchSize
                Token.ThrowIfCancellationRequested()
                Dim Current As TrackTimingJob = IntensiveScanPendingJobs(IntensiveScanIndex)
                ' Remaining time is the average seconds so far times the jobs left. For example,
                ' 10 jobs taking 50 seconds with 40 pending gives 5 × 30 = 150 seconds. At index 0
                ' there is no average yet, so a placeholder is shown.
                lblIntensiveScanProgress.Text = $"{If(MeasuringSample, "Measuring sample", "Analysing")}: {IntensiveScanIndex:N0}/{IntensiveScanPendingJobs.Count:N0}" & vbCrLf &
                    IO.Path.GetFileName(Current.Audio) & vbCrLf &
                    $"Cached {IntensiveScanCachedCount:N0}; excluded {IntensiveScanUnsupportedCount:N0}; failures {IntensiveScanFailureCount:N0}." & vbCrLf &
                    If(IntensiveScanIndex > 0, "Approximate remaining: " & TimingDuration((IntensiveScanElapsedSeconds / IntensiveScanIndex) * (IntensiveScanPendingJobs.Count - IntensiveScanIndex)), "Calculating time estimate…")
                Dim AnalysisStopwatch As Stopwatch = Stopwatch.StartNew()
                Try
                    ' Analysis and saving run off the UI thread. The check after Analyse stops a
                    ' cancelled run from saving markers for the current track.
                    Await Task.Run(Sub()
                                       Dim Markers As TrackTimingMarkers = Current.Analyse(Token)
                                       Token.ThrowIfCancellationRequested()
                                       DatabaseHelper.SaveTiming(Current.LocationID, Markers)
                                   End Sub, Token)
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    IntensiveScanFailureCount += 1
                    KaraPlayerDiagnosticsHelper.LogEvent("Intensive scan failed: " & Current.Audio & "; " & ex.Message)
                End Try
                ' Time is added even for failed attempts, so failures count towards the average
                ' used in estimates.
                IntensiveScanElapsedSeconds += AnalysisStopwatch.Elapsed.TotalSeconds
                IntensiveScanIndex += 1
                ' Percentage of the whole pending list: 12 done of 40 gives 30.
                pbrIntensiveScanProgress.Value = CInt(IntensiveScanIndex * 100 / IntensiveScanPendingJobs.Count)
            End While

            ' Only the sample pass stops short of the end. The button text then offers to start
            ' the rest.
            If IntensiveScanIndex < IntensiveScanPendingJobs.Count Then
                Dim RemainingAnalyses As Integer = IntensiveScanPendingJobs.Count - IntensiveScanIndex
                ' IntensiveScanIndex is at least 1 here, because the sample pass ran at least one
                ' job from a non-empty list. For example, 12 jobs in 60 seconds with 28 left gives
                ' 5 × 28 = 140 seconds. The 0.75 and 1.5 factors turn that into a 105 to 210
                ' second range.
                Dim EstimatedRemainingSeconds As Double = (IntensiveScanElapsedSeconds / IntensiveScanIndex) * RemainingAnalyses
                lblIntensiveScanProgress.Text = $"Sample complete: {IntensiveScanIndex:N0} tracks; {RemainingAnalyses:N0} remaining." & vbCrLf &
                    "Estimated remaining: " & TimingDuration(EstimatedRemainingSeconds) & vbCrLf &
                    "Allow approximately " & TimingDuration(EstimatedRemainingSeconds * 0.75) & "–" & TimingDuration(EstimatedRemainingSeconds * 1.5) & ". Drive speed and track lengths vary." & vbCrLf &
                    $"Cached: {IntensiveScanCachedCount:N0}; unsupported: {IntensiveScanUnsupportedCount:N0}; failures: {IntensiveScanFailureCount:N0}." & vbCrLf &
                    "Continue now, or close and resume later."
                btnStartIntensiveScan.Text = "Start remaining scan"
            Else
                ' The saved count is attempts minus failures.
                lblIntensiveScanProgress.Text = $"Scan complete: {IntensiveScanIndex - IntensiveScanFailureCount:N0} saved; {IntensiveScanFailureCount:N0} failed; {IntensiveScanCachedCount:N0} cached; {IntensiveScanUnsupportedCount:N0} excluded." & vbCrLf &
                    "Failed files will be retried on the next scan."
            End If
        Catch ex As OperationCanceledException
            ' Stopping clears every scan field, so the next start rebuilds the pending list from
            ' the catalogue rather than continuing from this index.
            lblIntensiveScanProgress.Text = $"Progress saved. {IntensiveScanIndex - IntensiveScanFailureCount:N0} results completed in this session. Open Intensive Scan again to continue."
            IntensiveScanPendingJobs = Nothing
            IntensiveScanIndex = 0
            IntensiveScanElapsedSeconds = 0
            IntensiveScanCachedCount = 0
            IntensiveScanUnsupportedCount = 0
            IntensiveScanFailureCount = 0
            btnStartIntensiveScan.Text = "Estimate scan time"
        Catch ex As Exception
            ' Any other error also clears all scan state and resets the button to its first-pass
            ' label.
            lblIntensiveScanProgress.Text = "Scan could not continue: " & ex.Message
            IntensiveScanPendingJobs = Nothing
            IntensiveScanIndex = 0
            IntensiveScanElapsedSeconds = 0
            IntensiveScanCachedCount = 0
            IntensiveScanUnsupportedCount = 0
            IntensiveScanFailureCount = 0
            btnStartIntensiveScan.Text = "Estimate scan time"
        Finally
            ' Runs on every exit, including the early Exit Sub. The start button stays enabled
            ' only while a list is still to be built or still has unanalysed jobs.
            IntensiveScanRunning = False
            btnClose.Enabled = True
            btnClose.Text = "Close"
            btnStartIntensiveScan.Enabled = IntensiveScanPendingJobs Is Nothing OrElse IntensiveScanIndex < IntensiveScanPendingJobs.Count
            ' Disposed and set to Nothing so each source serves exactly one run.
            IntensiveScanCancellation.Dispose()
            IntensiveScanCancellation = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Chains three background steps through StartOperation continuations: count valid track pairs,
    ''' ask for confirmation, import into the chosen catalogue tab, then fill in missing track
    ''' durations. btnImport stays disabled through the chain and is re-enabled on each path that
    ''' ends it.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        Dim AdhDlg As New frmAddDirectoryToSearch
        If AdhDlg.ShowDialog <> DialogResult.OK Then Exit Sub

        ' Dialog values are copied into locals before background work starts, so the lambdas never
        ' read the dialog's controls.
        Dim SelectedDirectory As String = AdhDlg.Directory
        Dim IncludeMp4 As Boolean = AdhDlg.chkIncludeMp4.Checked
        Dim CatalogueTab As String = AdhDlg.rbCatalogueTab.SelectedTab.Text

        Dim ProgressDialog As frmKaraPlayerProgressDialog = CreateProgressDialog("Karaoke Library Import",
                                                                                 "Scanning subdirectories to add to the catalogue", 0, 100)
        btnImport.Enabled = False
        lblScanStatus.Text = "Scanning..."

        ' Receives reports from CountValidTrackPairs. Because it is created on the UI thread, each
        ' update is posted back to it.
        Dim ScanProgress As New Progress(Of TrackLibraryHelper.LibraryScanProgress)(Sub(CurrentProgress)
                                                                                        Dim ProgressMessage As String = "Scanning... " & CurrentProgress.Mp3FilesChecked.ToString("N0") & " MP3 files checked. " &
                                                                                            CurrentProgress.Mp4FilesChecked.ToString("N0") & " MP4 files checked. " &
                                                                                            CurrentProgress.ZipFilesChecked.ToString("N0") & " ZIP files checked. " &
                                                                                            CurrentProgress.ValidTrackPairs.ToString("N0") & " valid tracks found."
                                                                                        lblScanStatus.Text = ProgressMessage
                                                                                        ProgressDialog.UpdateLibraryScanProgress(ProgressMessage)
                                                                                    End Sub)

        ' Both are captured by CatalogueProgress but stay zero until the scan continuation sets
        ' them, before the import step can report.
        Dim CatalogueProgressMaximum As Integer
        Dim TotalAudioFiles As Integer

        Dim CatalogueProgress As New Progress(Of TrackLibraryHelper.LibraryImportProgress)(Sub(CurrentProgress)
                                                                                               Dim FilesChecked As Integer = CurrentProgress.Mp3FilesChecked + CurrentProgress.Mp4FilesChecked + CurrentProgress.ZipFilesChecked
                                                                                               ' Clamped to 0 through the maximum, so the bar value
                                                                                               ' stays in range even if more files are counted than
                                                                                               ' the scan found.
                                                                                               Dim BarValue As Integer = Math.Max(0, Math.Min(FilesChecked, CatalogueProgressMaximum))
                                                                                               Dim ProgressMessage As String = "Updating catalogue: " & FilesChecked.ToString("N0") & " of " & TotalAudioFiles.ToString("N0") & " files processed. " &
                                                                                                    CurrentProgress.TracksInserted.ToString("N0") & " new tracks added. " &
                                                                                                    CurrentProgress.ExistingTracksSkipped.ToString("N0") & " existing tracks recognised."
                                                                                               lblScanStatus.Text = ProgressMessage
                                                                                               ProgressDialog.UpdateCatalogueProgress(ProgressMessage, BarValue, CatalogueProgressMaximum)
                                                                                           End Sub)

        Dim DurationProgress As New Progress(Of TrackLibraryHelper.DurationImportProgress)(Sub(CurrentProgress)
                                                                                               Dim ProgressMessage As String = "Reading track lengths: " & CurrentProgress.TracksProcessed.ToString("N0") & " of " & CurrentProgress.TotalTracks.ToString("N0") & " checked. " &
                                                                                                   CurrentProgress.DurationsStored.ToString("N0") & " lengths found."
                                                                                               lblScanStatus.Text = ProgressMessage
                                                                                               ' The maximum is at least 1, so the bar has a valid
                                                                                               ' range when no tracks need a length.
                                                                                               ProgressDialog.UpdateCatalogueProgress(ProgressMessage, CurrentProgress.TracksProcessed, Math.Max(1, CurrentProgress.TotalTracks))
                                                                                           End Sub)

        ProgressDialog.StartOperation(Task.Run(Function() TrackLibraryHelper.CountValidTrackPairs(SelectedDirectory, ScanProgress, IncludeMp4)),
            Sub(ScanResult)
                ' A failed scan ends the chain without importing. The dialog, a message box and
                ' the log each record the failure.
                If Not ScanResult.Success Then
                    ProgressDialog.CompleteOperation(False, False, "No tracks added to the catalogue.", ScanResult.Information)
                    ShowKaraokeMessage(ScanResult.ToString, "No tracks added to the catalogue.")
                    KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library catalogue import ended because the scan failed. " & ScanResult.ToString)
                    btnImport.Enabled = True
                    Return
                End If

                ' A successful scan with no pairs also ends the chain and reports the total number
                ' of files checked.
                If ScanResult.ValidTrackPairs = 0 Then
                    Dim Summary As String = $"No supported Song and Backing pairs were found.

{ScanResult}

No tracks added to the catalogue."
                    ProgressDialog.CompleteOperation(False, False, "No tracks added to the catalogue.",
                        $"No valid track pairs were found after scanning {(ScanResult.Mp3FilesChecked + ScanResult.Mp4FilesChecked + ScanResult.ZipFilesChecked):N0} files.")
                    ShowKaraokeMessage(Summary, "No tracks added to the catalogue.")
                    KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library catalogue import found no valid tracks. " & ScanResult.ToString)
                    btnImport.Enabled = True
                    Return
                End If

                ' The sum of all three file counts sets the catalogue bar range, and Math.Max
                ' keeps it at least 1. For example, 250 MP3, 0 MP4 and 10 ZIP files give 260.
                TotalAudioFiles = ScanResult.Mp3FilesChecked + ScanResult.Mp4FilesChecked + ScanResult.ZipFilesChecked
                CatalogueProgressMaximum = Math.Max(1, TotalAudioFiles)
                Dim ImportConfirmation As String = $"Scan complete.

{ScanResult}

Karaoke Catalogue Management will now scan {TotalAudioFiles:N0} AUDIO file(s) to check audio lengths and catalogue them. This can take a long time.

On the next screen, only tracks with a genuine length over 30 minutes will be displayed by default. Shorter tracks and tracks with no length recorded will be hidden unless they are selected under the option ‘Include tracks less than 30 minutes or without an established length’.

Do you want to import information into the karaoke catalogue with this information?"

                Dim ConfirmResult As MsgBoxResult = MsgBox(ImportConfirmation, MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, "Import into the karaoke catalogue")
                ' Both No and Cancel end the chain here, after the scan but before anything is
                ' written to the catalogue.
                If ConfirmResult <> vbYes Then
                    ProgressDialog.CompleteOperation(False, True, "Catalogue import cancelled.",
                        $"The scan found {ScanResult.ValidTrackPairs:N0} valid track pair(s), but catalogue import was cancelled.")
                    KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library catalogue import cancelled after scan. " & ScanResult.ToString)
                    lblScanStatus.Text = $"Catalogue import cancelled. {ScanResult.ValidTrackPairs:N0} valid track pair(s) found, but not imported."
                    btnImport.Enabled = True
                    Return
                End If

                ProgressDialog.UpdateLibraryScanProgress($"Scan complete. Importing {ScanResult.ValidTrackPairs:N0} validated track pair(s) into the karaoke catalogue.")
                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library catalogue import starting. " & ScanResult.ToString)

                ' Second step. It starts only after the user confirmed.
                ProgressDialog.StartOperation(Task.Run(Function()
                                                           KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library catalogue import starting with fast duration-deferred scan path.")
                                                           Return TrackLibraryHelper.ImportValidTrackPairs(SelectedDirectory, CatalogueProgress, CatalogueTab, IncludeMp4)
                                                       End Function),
                    Sub(ImportResult)
                        ' A result with no pairs, no inserts and no duration failures is treated
                        ' as nothing imported, even though the scan found pairs.
                        If ImportResult.ValidTrackPairs = 0 AndAlso ImportResult.TracksInserted = 0 AndAlso ImportResult.DurationFailures = 0 Then
                            ProgressDialog.CompleteOperation(False, False, "No tracks added to the catalogue.",
                                $"The scan found {ScanResult.ValidTrackPairs:N0} valid track pair(s), but the import returned no tracks to add.")
                            ShowKaraokeMessage(
                                $"The scan found valid track pairs, but no tracks were added to the catalogue.{Environment.NewLine}{ScanResult}",
                                "No tracks added to the catalogue.")
                            KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library catalogue import returned no tracks despite a successful scan. " & ScanResult.ToString)
                            btnImport.Enabled = True
                            Return
                        End If

                        ProgressDialog.UpdateCatalogueProgress("Refreshing tracks now available for search...", ImportResult.ValidTrackPairs, Math.Max(1, ImportResult.ValidTrackPairs))
                        ' Read once after import and reused in the final message after durations
                        ' are populated.
                        Dim CatalogueCount As Integer = DatabaseHelper.RecordsWithSavedCrownPosition()
                        ProgressDialog.CompleteOperation(True, False, "Karaoke catalogue import complete!",
                            $"Catalogue now contains {CatalogueCount:N0} song(s).")
                        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library catalogue import complete. " & ImportResult.ToString)
                        lblScanStatus.Text = $"Catalogue updated. {ImportResult.TracksInserted:N0} new track(s) added. Now working to record track lengths."

                        ProgressDialog.UpdateCatalogueProgress("Catalogue updated. Now working to record track lengths.", 0,
                                Math.Max(1, ImportResult.ValidTrackPairs))
                        KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library duration population starting after catalogue import.")

                        ' Third step, started after the dialog has been marked complete. btnImport
                        ' is re-enabled only when duration population returns.
                        ProgressDialog.StartOperation(Task.Run(Function() TrackLibraryHelper.PopulateMissingTrackDurations(SelectedDirectory, DurationProgress)),
                            Sub(DurationResult)
                                ProgressDialog.CompleteOperation(True, False, "Karaoke catalogue import complete",
                                    $"Catalogue now contains {CatalogueCount:N0} song(s).")
                                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library duration population complete. " & DurationResult.ToString)
                                btnImport.Enabled = True
                            End Sub, PresentationBridge)
                    End Sub, PresentationBridge)
            End Sub, PresentationBridge)
    End Sub

    ''' <summary>
    ''' Runs CountValidTrackPairs on the folder without MP4 files and without importing, then shows
    ''' the result. The dialog bar stays at 0 of 100; only the message changes.
    ''' </summary>
    Private Sub btnValidateLibrary_Click(sender As Object, e As EventArgs) Handles btnValidateLibrary.Click
        Dim AdhDlg As New frmAddDirectoryToSearch
        If AdhDlg.ShowDialog <> DialogResult.OK Then Exit Sub

        Dim SelectedDirectory As String = AdhDlg.Directory

        Dim ProgressDialog As frmKaraPlayerProgressDialog = CreateProgressDialog("Karaoke Library Validation",
                                                                                 "Checking selected folder for valid track pairs", 0, 100)
        btnValidateLibrary.Enabled = False
        lblScanStatus.Text = "Validating..."

        Dim ValidationProgress As New Progress(Of TrackLibraryHelper.LibraryScanProgress)(Sub(CurrentProgress)
                                                                                              Dim ProgressMessage As String = "Validating... " & CurrentProgress.Mp3FilesChecked.ToString("N0") & " MP3 files checked."
                                                                                              lblScanStatus.Text = ProgressMessage
                                                                                              ProgressDialog.UpdateProgress("Karaoke Library Validation", ProgressMessage, 0, 100)
                                                                                          End Sub)

        ProgressDialog.StartOperation(Task.Run(Function() TrackLibraryHelper.CountValidTrackPairs(SelectedDirectory, ValidationProgress, False)),
            Sub(ValidationResult)
                ' Completion reports success and whether the helper was cancelled. The button is
                ' re-enabled in this continuation whatever the outcome.
                ProgressDialog.CompleteOperation(ValidationResult.Success, ValidationResult.WasCancelled())
                ShowKaraokeMessage(ValidationResult.ToString, "Library Validation Results")
                KaraPlayerDiagnosticsHelper.LogEvent("Karaoke library validation complete. " & ValidationResult.ToString)
                btnValidateLibrary.Enabled = True
            End Sub, PresentationBridge)
    End Sub

    ''' <summary>
    ''' Asks for a folder of downloaded files with the MP4 and tab choices hidden. It then runs
    ''' DownloadedSongsImportHelper.ImportDownloadedSongs on the thread pool and opens the folder
    ''' the files were moved to.
    ''' </summary>
    Private Sub btnImportDownloadedSongs_Click(sender As Object, e As EventArgs) Handles btnImportDownloadedSongs.Click
        Dim AdhDlg As New frmAddDirectoryToSearch

        AdhDlg.Text = "Import downloaded karaoke files"
        AdhDlg.chkIncludeMp4.Visible = False
        AdhDlg.rbCatalogueTab.Visible = False

        Select Case AdhDlg.ShowDialog
            Case DialogResult.OK         '   Run Import process
                Dim SelectedDirectory As String = AdhDlg.Directory
                ' The tab selector is hidden but still read, so its current selection is passed to
                ' the helper.
                Dim CatalogueTab As String = AdhDlg.rbCatalogueTab.SelectedTab.Text

                Dim DownloadProgressDialog As frmKaraPlayerProgressDialog = CreateProgressDialog("Import downloaded karaoke files",
                                                                                     "Preparing downloaded files for import", 0, 100)

                ' Each report shows the running file count and the current file name. The dialog's
                ' bar stays at 0 of 100.
                Dim DownloadProgress As New Progress(Of DownloadedSongsImportHelper.DownloadedSongsImportProgress)(Sub(ProgressStatus)
                                                                                                                       Dim ProgressMessage As String = "Checking files found..." & Environment.NewLine _
                                                                                                                                 & ProgressStatus.CurrentFileCount & " of " & ProgressStatus.TotalFileCount & vbCrLf _
                                                                                                                                 & ProgressStatus.CurrentFile
                                                                                                                       DownloadProgressDialog.UpdateProgress("Import downloaded karaoke files", ProgressMessage, 0, 100)
                                                                                                                       lblDownloadStatus.Text = ProgressStatus.CurrentFileCount & " of " & ProgressStatus.TotalFileCount & " - " & ProgressStatus.CurrentFile
                                                                                                                   End Sub)

                DownloadProgressDialog.StartOperation(Task.Run(Function() DownloadedSongsImportHelper.ImportDownloadedSongs(SelectedDirectory, CatalogueTab, DownloadProgress)),
                                Sub(ImportResult)
                                    DownloadProgressDialog.CompleteOperation(ImportResult.Success)
                                    ' Called after completion and before Explorer opens the move
                                    ' location.
                                    DownloadProgressDialog.SuppressAudienceDisplayRestoration()
                                    ' The shell "explore" verb opens ImportResult.MoveLocation in
                                    ' a file explorer window. The final argument 1 is the normal
                                    ' show-window value.
                                    ShellExecute(Me.Handle, "explore", ImportResult.MoveLocation, 0, 0, 1)
                                    ShowKaraokeMessage($"{ImportResult.ExtractedCount} karaoke files found." & vbCrLf & vbCrLf &
                                                       $"{ImportResult.MovedFiles} karaoke files moved to import location." & vbCrLf & vbCrLf &
                                                       $"{ImportResult.FailedFiles} files failed to import." & vbCrLf & vbCrLf &
                                                       ImportResult.MoveLocation & " will now open to start the import process.",
                                                  "Download conversion complete!")
                                    lblDownloadStatus.Text = $"Karaoke files imported. {ImportResult.MovedFiles} files."
                                End Sub, PresentationBridge)
            ' Cancel returns without doing any work. Any other dialog result falls through the
            ' Select without action.
            Case DialogResult.Cancel
                Exit Sub
        End Select
    End Sub

#End If
End Class

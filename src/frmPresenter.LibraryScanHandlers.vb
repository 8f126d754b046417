' Handlers on the presenter form's Library tab build, check and extend the karaoke catalogue, each
' running its long file work on a thread-pool task. Scanning makes three passes over the chosen
' folder: a count and fingerprint pass, an import pass that parses filenames, and a pass that
' fills in missing track lengths. Between the first two passes the library marker and its summary
' are saved. Validation repeats only the count pass and compares the result with that stored
' summary. Downloaded-song import copies from an intake folder into the active library and reports
' progress through a shared callback. Each handler disables its buttons while it awaits and
' restores them in Finally.
Imports System
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports NAudio.Wave
Imports NAudio.Dsp
Imports Microsoft.Data.Sqlite
Imports WMPLib

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Three awaited background passes run in order over the same folder, each with its own
    ''' Progress callback driving the same dialog. The marker is written only after the first pass
    ''' finds at least one valid track. The catalogue and length passes run only after the marker is
    ''' written.
    ''' </summary>
    Private Async Sub cmdScanLibrary_Click(sender As Object, e As EventArgs) Handles cmdScanLibrary.Click
        Dim selectedFolder As String = txtLibraryFolder.Text.Trim()

        If String.IsNullOrWhiteSpace(selectedFolder) Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Karaoke Folder Selected", "Choose a karaoke folder before starting the scan.", "OK")
            Exit Sub
        End If

        If Not Directory.Exists(selectedFolder) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Karaoke Folder Missing", "The selected karaoke folder cannot be found.", "OK")
            Exit Sub
        End If

        ' The format and ZIP choice are read from the controls once, before any await, so every
        ' pass in this run uses the same values even if the user changes the controls meanwhile.
        Dim selectedFilenameFormat As String = GetSelectedLibraryFilenameFormat()
        Dim selectedFilenameFormatText As String = GetSelectedLibraryFilenameFormatDisplayText()
        Dim includeZipMp3GFiles As Boolean = False
        ' If the checkbox is absent, zipped MP3+G files are left out.
        If chkLibraryIncludeZipMp3GFiles IsNot Nothing Then
            includeZipMp3GFiles = chkLibraryIncludeZipMp3GFiles.Checked
        End If

        ' The buttons stay disabled across every await so a second click cannot start an
        ' overlapping scan or validation; Finally turns them back on on every path.
        cmdBrowseLibraryFolder.Enabled = False
        cmdScanLibrary.Enabled = False
        cmdValidateLibrary.Enabled = False
        lblScanStatus.Text = "Scanning karaoke folder."
        ' scanPhase is advanced before each stage so the error dialog in Catch names the stage
        ' that threw.
        Dim scanPhase As String = "scanning the karaoke folder"

        Try
            Using progressDialog As New frmKaraPlayerProgressDialog()
                progressDialog.Show(Me)
                progressDialog.BeginLibraryScanProgress("Karaoke Library Scan", "Scanning karaoke folder.")

                ' The Progress object is created here on the UI thread, so its callback is
                ' marshalled back to that thread and can update the dialog while the count runs in
                ' the background.
                Dim scanProgress As New Progress(Of TrackLibraryHelper.LibraryScanProgress)(
                    Sub(currentProgress)
                        progressDialog.UpdateLibraryScanProgress("Scanning... " & currentProgress.Mp3FilesChecked.ToString("N0") & " MP3 files checked. " &
                            currentProgress.Mp4FilesChecked.ToString("N0") & " MP4 files checked. " &
                            currentProgress.ZipFilesChecked.ToString("N0") & " ZIP files checked. " &
                            currentProgress.ValidTrackPairs.ToString("N0") & " valid tracks found.")
                    End Sub)
                ' Task.Run keeps the form responsive during the scan. The lambda uses only locals
                ' read from the controls beforehand, so no control is touched off the UI thread.
                ' This first pass only counts and fingerprints; filenames are parsed by the import.
                Dim scanResult As TrackLibraryHelper.LibraryScanResult = Await Task.Run(
                    Function() TrackLibraryHelper.CountValidTrackPairs(selectedFolder, scanProgress, includeZipMp3GFiles)
                )

                ' With zero valid tracks no marker is created or updated. Exit Try leaves the
                ' Using block, which disposes the dialog, and Finally still restores the buttons.
                If scanResult.ValidTrackPairs = 0 Then
                    progressDialog.CompleteLibraryScanProgress("No valid karaoke tracks found.")
                    progressDialog.Close()
                    lblScanStatus.Text = "No valid karaoke tracks found."

                    frmKaraPlayerDialog.ShowWarning(Me, "No Karaoke Tracks Found", "The selected folder did not contain any valid karaoke tracks." & Environment.NewLine & Environment.NewLine & "No KaraPlayer marker file has been created.", "OK")

                    Exit Try
                End If

                scanPhase = "updating the library marker"
                progressDialog.UpdateLibraryScanProgress("Folder scan complete. Updating the library marker.")
                ' The marker must exist before its summary can be updated. The summary is then
                ' saved to the database, where validation later looks it up by the marker's
                ' library key and compares it with a fresh count and fingerprint.
                Dim markerInfo As LibraryMarkerHelper.LibraryMarkerInfo = LibraryMarkerHelper.EnsureMarkerForSelectedFolder(selectedFolder)
                LibraryMarkerHelper.UpdateMarkerScanSummary(markerInfo, scanResult.ValidTrackPairs, scanResult.ContentFingerprint)
                DatabaseHelper.SaveLibraryScanSummary(markerInfo)
                progressDialog.CompleteLibraryScanProgress("Folder scan and library marker complete.")

                scanPhase = "updating the track catalogue"
                lblScanStatus.Text = "Updating track catalogue."
                ' The bar's total comes from the first pass's file counts, e.g. 120 MP3 + 30 MP4 +
                ' 5 ZIP gives 155 files.
                Dim totalElements As Integer = scanResult.Mp3FilesChecked + scanResult.Mp4FilesChecked + scanResult.ZipFilesChecked
                ' A maximum of 1 keeps the bar valid when the counts sum to zero.
                Dim maximumProgress As Integer = Math.Max(1, totalElements)
                progressDialog.BeginCatalogueProgress("Updating catalogue: 0 of " & totalElements.ToString("N0") & " files processed.", maximumProgress)

                Dim importProgress As New Progress(Of TrackLibraryHelper.LibraryImportProgress)(
                    Sub(currentProgress)
                        ' Progress is measured in files looked at, not tracks found, so it matches
                        ' the total derived from the first pass.
                        Dim filesChecked As Integer = currentProgress.Mp3FilesChecked + currentProgress.Mp4FilesChecked + currentProgress.ZipFilesChecked
                        ' The import walks the folder again and may see more files than the scan
                        ' counted; the dialog clamps the bar to its maximum.
                        progressDialog.UpdateCatalogueProgress("Updating catalogue: " & filesChecked.ToString("N0") & " of " & totalElements.ToString("N0") & " files processed. " &
                            currentProgress.TracksInserted.ToString("N0") & " new tracks added. " &
                            currentProgress.ExistingTracksSkipped.ToString("N0") & " existing tracks recognised.", filesChecked, maximumProgress)
                    End Sub)
                ' The import rescans the folder itself, this time parsing filenames in the selected
                ' format.
                Dim importResult As TrackLibraryHelper.LibraryImportResult = Await Task.Run(
                    Function() TrackLibraryHelper.ImportValidTrackPairs(selectedFolder, importProgress, selectedFilenameFormat, includeZipMp3GFiles)
                )

                ' The dialog is reused for the length pass. Each update passes the pass's own
                ' TotalTracks as the maximum, so the bar rescales once that total is known.
                scanPhase = "reading track lengths"
                progressDialog.BeginCatalogueProgress("Reading track lengths: preparing missing tracks.", Math.Max(1, totalElements))
                Dim durationProgress As New Progress(Of TrackLibraryHelper.DurationImportProgress)(
                    Sub(currentProgress)
                        progressDialog.UpdateCatalogueProgress("Reading track lengths: " & currentProgress.TracksProcessed.ToString("N0") & " of " & currentProgress.TotalTracks.ToString("N0") & " checked. " &
                            currentProgress.DurationsStored.ToString("N0") & " lengths found.", currentProgress.TracksProcessed, Math.Max(1, currentProgress.TotalTracks))
                    End Sub)
                Dim durationResult As TrackLibraryHelper.DurationImportResult = Await Task.Run(
                    Function() TrackLibraryHelper.PopulateMissingTrackDurations(selectedFolder, durationProgress)
                )
                ' The floor of 1 guards a pass that found no tracks missing a length.
                progressDialog.CompleteCatalogueProgress("Track lengths complete: " & durationResult.DurationsStored.ToString("N0") & " stored.", Math.Max(1, durationResult.TotalTracks))
                ' The count shown is read back from the database after all passes, so it includes
                ' records that existed before this scan.
                Dim storedTrackCount As Integer = TrackLibraryHelper.GetStoredTrackCount()
                progressDialog.Close()

                lblScanStatus.Text = "Catalogue ready: " & storedTrackCount.ToString("N0") & " tracks stored."
                lblTrackCount.Text = "Tracks in database: " & storedTrackCount.ToString("N0")
                ' The singer queue is refreshed once the catalogue has changed.
                RefreshSingerQueue(0, "", 0)

                ' The report mixes figures from all three passes. The valid, missing-CDG,
                ' invalid-ZIP and skipped-folder counts come from the first pass. The added,
                ' recognised and location counts come from the import. The length counts come from
                ' the last pass.
                frmKaraPlayerDialog.ShowInformation(Me, "Karaoke Library Catalogue", "Karaoke library scan and catalogue update complete." & Environment.NewLine & Environment.NewLine & "Filename format used: " & selectedFilenameFormatText & Environment.NewLine & "Include zipped MP3+G files: " & If(includeZipMp3GFiles, "Yes", "No") & Environment.NewLine & Environment.NewLine & "Valid MP3+CDG track pairs found: " & scanResult.ValidMp3GTracks.ToString("N0") & Environment.NewLine & "Valid MP4 tracks found: " & scanResult.ValidMp4Tracks.ToString("N0") & Environment.NewLine & "Valid ZIP MP3+G tracks found: " & scanResult.ValidZipMp3GTracks.ToString("N0") & Environment.NewLine & "New track records added: " & importResult.TracksInserted.ToString("N0") & Environment.NewLine & "Existing track records recognised: " & importResult.ExistingTracksSkipped.ToString("N0") & Environment.NewLine & "Available physical track locations: " & importResult.AvailableTrackLocations.ToString("N0") & Environment.NewLine & "Track lengths stored: " & durationResult.DurationsStored.ToString("N0") & Environment.NewLine & "Track lengths unavailable: " & durationResult.DurationsUnavailable.ToString("N0") & Environment.NewLine & "Duplicate physical track locations: " & importResult.DuplicateTrackLocations.ToString("N0") & Environment.NewLine & "Unavailable stored locations: " & importResult.UnavailableTrackLocations.ToString("N0") & Environment.NewLine & "MP3 files without matching CDG files: " & scanResult.MissingCdgFiles.ToString("N0") & Environment.NewLine & "Invalid ZIP files skipped: " & scanResult.InvalidZipFiles.ToString("N0") & Environment.NewLine & "Folders skipped because they could not be read: " & scanResult.FoldersSkipped.ToString("N0") & Environment.NewLine & Environment.NewLine & "Logical track records in database: " & storedTrackCount.ToString("N0") & Environment.NewLine & Environment.NewLine & "Library marker file:" & Environment.NewLine & markerInfo.MarkerPath, "OK")
            End Using

        Catch ex As Exception
            lblScanStatus.Text = "Library update failed."

            ' ex.Message is shown after the stage name held in scanPhase.
            frmKaraPlayerDialog.ShowError(Me, "Karaoke Library Update Error", "KaraPlayer encountered a problem while " & scanPhase & "." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            cmdBrowseLibraryFolder.Enabled = True
            ' The scan button comes back only if the folder in the text box still exists.
            cmdScanLibrary.Enabled = Directory.Exists(txtLibraryFolder.Text)
            cmdValidateLibrary.Enabled = True
            UpdateSongbookVenueDisplay()
        End Try
    End Sub

    ''' <summary>
    ''' Validation reads the marker from the root of the folder's drive, looks up the stored summary
    ''' for its library key, and recounts the folder in the background. The drive counts as ready
    ''' only when both the track count and the content fingerprint match the stored summary.
    ''' </summary>
    Private Async Sub cmdValidateLibrary_Click(sender As Object, e As EventArgs) Handles cmdValidateLibrary.Click
        Dim selectedFolder As String = txtLibraryFolder.Text.Trim()

        If String.IsNullOrWhiteSpace(selectedFolder) Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Karaoke Folder Selected", "Choose a karaoke folder before validating the library drive.", "OK")
            Exit Sub
        End If

        If Not Directory.Exists(selectedFolder) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Karaoke Folder Missing", "The selected karaoke folder cannot be found.", "OK")
            Exit Sub
        End If

        ' The path is made absolute first, so a relative entry resolves against the current
        ' directory before its drive root is taken.
        Dim selectedDriveRoot As String = LibraryMarkerHelper.GetDriveRoot(Path.GetFullPath(selectedFolder))

        ' The marker is looked for at the drive root, not in the selected folder itself.
        If Not LibraryMarkerHelper.MarkerExistsOnDrive(selectedDriveRoot) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Library Marker Missing", "No KaraPlayer marker file was found on this drive." & Environment.NewLine & Environment.NewLine & "Scan the karaoke folder first.", "OK")
            Exit Sub
        End If

        cmdBrowseLibraryFolder.Enabled = False
        cmdScanLibrary.Enabled = False
        cmdValidateLibrary.Enabled = False
        lblScanStatus.Text = "Validating active library drive..."

        Try
            Using progressDialog As New frmKaraPlayerProgressDialog()
                progressDialog.Show(Me)
                progressDialog.UpdateProgress("Karaoke Library Validation", "Validating active library drive.", 0, 100)
                Dim validationProgress As New Progress(Of TrackLibraryHelper.LibraryScanProgress)(
                    Sub(currentProgress)
                        progressDialog.UpdateLibraryScanProgress("Validating... " & currentProgress.Mp3FilesChecked.ToString("N0") & " MP3 files checked.")
                    End Sub)
                Dim markerInfo As LibraryMarkerHelper.LibraryMarkerInfo = LibraryMarkerHelper.ReadMarkerFromDriveRoot(selectedDriveRoot)
                Dim storedSummary As DatabaseHelper.StoredLibrarySummary = DatabaseHelper.GetStoredLibrarySummary(markerInfo.LibraryKey)

                ' A marker with no matching summary is thrown as an error, so it reaches Catch and
                ' is shown through the error dialog.
                If Not storedSummary.LibraryFound Then
                    Throw New InvalidOperationException("The detected drive belongs to a KaraPlayer library, but no matching catalogue summary exists in the local database." & Environment.NewLine & Environment.NewLine & "Scan the folder to register this library on the current computer.")
                End If

                ' Validation counts with the stored ZIP setting, the choice Quick Scan stored its
                ' count with. The count-only scan parses no filenames, so no format is passed.
                Dim currentScanResult As TrackLibraryHelper.LibraryScanResult = Await Task.Run(
                    Function() TrackLibraryHelper.CountValidTrackPairs(selectedFolder,
                                                                      validationProgress,
                                                                      LibraryScanSettings.DefaultIncludeZipMp3GFiles)
                )

                progressDialog.UpdateProgress("Karaoke Library Validation", "Validation complete.", 100, 100)
                progressDialog.Close()

                ' Both checks must pass. An equal count with a different fingerprint, e.g. one
                ' track replaced by another, still gives the warning.
                Dim trackCountMatches As Boolean = currentScanResult.ValidTrackPairs = storedSummary.ExpectedTrackCount
                ' The comparison ignores case, so fingerprints that differ only in letter case
                ' count as equal.
                Dim fingerprintMatches As Boolean = String.Equals(currentScanResult.ContentFingerprint, storedSummary.ExpectedFingerprint, StringComparison.OrdinalIgnoreCase)

                If trackCountMatches AndAlso fingerprintMatches Then
                    lblScanStatus.Text = "Library drive ready: " & currentScanResult.ValidTrackPairs.ToString("N0") & " valid karaoke tracks."

                    frmKaraPlayerDialog.ShowInformation(Me, "KaraPlayer Library Validation", "The active library drive matches the stored catalogue." & Environment.NewLine & Environment.NewLine & "Valid MP3+CDG track pairs: " & currentScanResult.ValidTrackPairs.ToString("N0") & Environment.NewLine & "Status: Ready", "OK")
                Else
                    lblScanStatus.Text = "Library warning: active drive differs from stored catalogue."

                    frmKaraPlayerDialog.ShowWarning(Me, "KaraPlayer Library Warning", "The active drive belongs to the correct KaraPlayer library, but its contents differ from the stored catalogue." & Environment.NewLine & Environment.NewLine & "Stored track count: " & storedSummary.ExpectedTrackCount.ToString("N0") & Environment.NewLine & "Current track count: " & currentScanResult.ValidTrackPairs.ToString("N0") & Environment.NewLine & "Fingerprint match: " & fingerprintMatches.ToString() & Environment.NewLine & Environment.NewLine & "Run Scan Selected Folder to update the stored catalogue only after confirming that this is the library version you want to use.", "OK")
                End If
            End Using

        Catch ex As Exception
            lblScanStatus.Text = "Library validation failed."

            frmKaraPlayerDialog.ShowError(Me, "KaraPlayer Library Validation Error", "The active library drive could not be validated." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            cmdBrowseLibraryFolder.Enabled = True
            cmdScanLibrary.Enabled = Directory.Exists(txtLibraryFolder.Text)
            cmdValidateLibrary.Enabled = True
            UpdateSongbookVenueDisplay()
        End Try
    End Sub

    ''' <summary>
    ''' The intake folder and the active library folder must both exist before the copy starts. The
    ''' import runs on a background task and reports through UpdateDownloadedSongsImportProgress. On
    ''' success it refreshes the track count and any live search.
    ''' </summary>
    Private Async Sub cmdImportDownloadedSongs_Click(sender As Object, e As EventArgs)
        ' The empty default means a missing textbox ends in the same warning as an empty path.
        Dim downloadedSongsFolder As String = ""

        If txtDownloadedSongsFolder IsNot Nothing Then
            downloadedSongsFolder = txtDownloadedSongsFolder.Text.Trim()
        End If

        If String.IsNullOrWhiteSpace(downloadedSongsFolder) OrElse
           Not Directory.Exists(downloadedSongsFolder) Then

            ' The folder state display is refreshed before warning, so the tab reflects the
            ' invalid folder.
            UpdateDownloadedSongsFolderState()
            frmKaraPlayerDialog.ShowWarning(Me, "Downloaded Songs Folder Missing", "Choose a valid downloaded-songs intake folder on the Library tab first.", "OK")
            Exit Sub
        End If

        Dim activeLibraryFolder As String = txtLibraryFolder.Text.Trim()

        If String.IsNullOrWhiteSpace(activeLibraryFolder) OrElse
           Not Directory.Exists(activeLibraryFolder) Then

            frmKaraPlayerDialog.ShowWarning(Me, "Active Library Folder Missing", "The active karaoke library folder cannot be found." & Environment.NewLine & Environment.NewLine & "Check the active library drive on the Library tab.", "OK")
            Exit Sub
        End If

        cmdImportDownloadedSongs.Enabled = False
        lblDownloadedSongsStatus.Text = "Importing."

        If prgDownloadedSongsImport IsNot Nothing Then
            prgDownloadedSongsImport.Value = 0
            prgDownloadedSongsImport.Visible = True
        End If

        ' The flag lets Finally set the failure text again after UpdateDownloadedSongsFolderState
        ' has run, whatever that call leaves in the label.
        Dim importFailed As Boolean = False
        ' Created on the UI thread, so each report from the background import is posted back to it
        ' before the method touches the bar and label.
        Dim progress As New Progress(Of DownloadedSongsImportHelper.DownloadedSongsImportProgress)(AddressOf UpdateDownloadedSongsImportProgress)

        Try
            Dim importResult As DownloadedSongsImportHelper.DownloadedSongsImportResult =
                Await Task.Run(
                    Function()
                        Return DownloadedSongsImportHelper.ImportDownloadedSongs(
                            downloadedSongsFolder,
                            activeLibraryFolder,
                            progress
                        )
                    End Function
                )

            If prgDownloadedSongsImport IsNot Nothing Then
                ' The bar is forced to full even if the last reported percentage was lower.
                prgDownloadedSongsImport.Value = 100
            End If

            lblTrackCount.Text = "Tracks in stored catalogue: " & importResult.StoredTrackCount.ToString("N0")

            ' A search of two or more characters is run again so its results include the newly
            ' added songs; shorter text is left alone.
            If txtLiveSearch.Text.Trim().Length >= 2 Then
                txtLiveSearch_TextChanged(txtLiveSearch, EventArgs.Empty)
            End If

            lblDownloadedSongsStatus.Text = "Ready"

            frmKaraPlayerDialog.ShowReport(
                Me,
                "Downloaded Songs Import",
                "Downloaded-song import complete." & Environment.NewLine & Environment.NewLine &
                "New songs added: " & importResult.TracksInserted.ToString("N0") & Environment.NewLine &
                "MP3+G: " & importResult.PairsCopied.ToString("N0") & Environment.NewLine &
                "MP4: " & importResult.Mp4FilesCopied.ToString("N0") & Environment.NewLine &
                "From ZIP files: " & importResult.ZipTracksCopied.ToString("N0"),
                "Close"
            )

        Catch ex As Exception
            importFailed = True
            lblDownloadedSongsStatus.Text = "Import failed"

            frmKaraPlayerDialog.ShowError(Me, "Downloaded Songs Import Error", "The downloaded songs could not be imported." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            ' The bar is hidden and reset on both success and failure, ready for the next import.
            If prgDownloadedSongsImport IsNot Nothing Then
                prgDownloadedSongsImport.Visible = False
                prgDownloadedSongsImport.Value = 0
            End If

            UpdateDownloadedSongsFolderState()

            If importFailed AndAlso lblDownloadedSongsStatus IsNot Nothing Then
                lblDownloadedSongsStatus.Text = "Import failed"
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through the Progress(Of T) built in cmdImportDownloadedSongs_Click.
    ''' The bar ranges from 0 to 100, so the reported percentage is clamped into that range.
    ''' </summary>
    Private Sub UpdateDownloadedSongsImportProgress(p As DownloadedSongsImportHelper.DownloadedSongsImportProgress)
        ' A missing report is ignored and leaves the bar and label unchanged.
        If p Is Nothing Then Exit Sub

        If prgDownloadedSongsImport IsNot Nothing Then
            ' For example, a reported 120 shows as 100 and -5 as 0, so an out-of-range value
            ' cannot make the assignment throw.
            prgDownloadedSongsImport.Value = Math.Max(0, Math.Min(100, p.ProgressPercent))
        End If

        ' For example, "Scanning and copying downloaded MP4 songs. 3 of 8".
        If lblDownloadedSongsStatus IsNot Nothing Then
            ' When TotalWorkItems is zero, only the stage text is shown and the count suffix is
            ' left out.
            lblDownloadedSongsStatus.Text = p.Stage & If(p.TotalWorkItems > 0, " " & p.CompletedWorkItems.ToString("N0") & " of " & p.TotalWorkItems.ToString("N0"), "")
        End If
    End Sub

End Class

''' <summary>
''' Scan options used when the form's own choices do not apply, as in library validation. Zipped
''' MP3+G files are left out unless the "Include zipped MP3+G" box is ticked, as its stored
''' setting says, so the count matches the one Quick Scan stored.
''' </summary>
Friend NotInheritable Class LibraryScanSettings
    ''' <summary>
    ''' Only a stored value of exactly "1" returns True. A missing setting or any other value gives
    ''' False, because String.Equals with Nothing on one side is False.
    ''' </summary>
    Public Shared Function DefaultIncludeZipMp3GFiles() As Boolean
        Return String.Equals(DatabaseHelper.GetSettingValue("LibraryIncludeZipMp3GFiles"), "1", StringComparison.OrdinalIgnoreCase)
    End Function
End Class

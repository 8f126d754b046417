' Chooses and restores the karaoke library folder, keeps the downloaded-songs folder controls in
' step with its setting, and extracts zipped tracks for playback. At startup a stored folder is
' reused if it exists and its drive marker carries the stored library key. Failing that, marked
' drives with that key are searched: one match is applied, several prompt the user, and none
' leaves a status message. Both manual and detected choices save settings through DatabaseHelper
' and then refresh the queue and live search. Zip tracks are extracted by an "mp3|cdg" entry-name
' pair into a fresh subfolder of a temp cache that is pruned of old folders first, and the
' remaining helpers scale Fill Music tab sizes.
Option Strict On
Option Explicit On
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection.Emit
Imports System.Security.Permissions
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Data.Common
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports Microsoft.Data.Sqlite
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports System.Text.Json
Imports AxWMPLib
Imports WMPLib
Imports System.IO.Compression
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports SoundTouch
Imports SoundTouch.NAudio
Imports NAudio.Dsp
Imports System.ComponentModel.Design.ObjectSelectorEditor

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' AutoSize is off so the given width and height are kept rather than recalculated from the
    ''' text; the 10-pixel right margin spaces the button from whatever follows it.
    ''' </summary>
    Private Sub PrepareLibraryTabButton(ButtonControl As Button, ButtonText As String, ButtonWidth As Integer, ButtonHeight As Integer)
        ButtonControl.Text = ButtonText
        ButtonControl.Width = ButtonWidth
        ButtonControl.Height = ButtonHeight
        ButtonControl.Margin = New Padding(0, 0, 10, 0)
        ButtonControl.Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular)
        ButtonControl.AutoSize = False
    End Sub

    ''' <summary>
    ''' Does nothing when the text box is Nothing; otherwise shows the trimmed stored setting and
    ''' recomputes button and label state from it.
    ''' </summary>
    Private Sub LoadDownloadedSongsFolderSetting()
        If txtDownloadedSongsFolder IsNot Nothing Then
            txtDownloadedSongsFolder.Text = DatabaseHelper.GetSettingValue(DownloadedSongsFolderSettingName).Trim()
            UpdateDownloadedSongsFolderState()
        End If
    End Sub

    ''' <summary>
    ''' Works from the text box rather than the stored setting, so it reflects what is currently
    ''' shown. Each control is null-checked on its own, so any subset of them can be present.
    ''' </summary>
    Private Sub UpdateDownloadedSongsFolderState()
        Dim folderPath As String = ""
        If txtDownloadedSongsFolder IsNot Nothing Then
            folderPath = txtDownloadedSongsFolder.Text.Trim()
        End If
        ' AndAlso skips the disk check for a blank path; both buttons are enabled only when the
        ' path is non-blank and exists on disk.
        Dim folderExists As Boolean = Not String.IsNullOrWhiteSpace(folderPath) AndAlso Directory.Exists(folderPath)
        If cmdOpenDownloadedSongsFolder IsNot Nothing Then
            cmdOpenDownloadedSongsFolder.Enabled = folderExists
        End If
        If cmdImportDownloadedSongs IsNot Nothing Then
            cmdImportDownloadedSongs.Enabled = folderExists
        End If
        If lblDownloadedSongsStatus IsNot Nothing Then
            ' Blank is tested before existence, giving three states: blank means setup pending, an
            ' existing folder means ready, anything else means unavailable.
            If String.IsNullOrWhiteSpace(folderPath) Then
                lblDownloadedSongsStatus.Text = "Folder setup pending"
                Return
            End If
            If folderExists Then
                lblDownloadedSongsStatus.Text = "Ready"
                Return
            End If
            lblDownloadedSongsStatus.Text = "Folder unavailable"
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens at the current folder only when that folder exists. Cancelling leaves the
    ''' text and the setting untouched.
    ''' </summary>
    Private Sub cmdBrowseDownloadedSongsFolder_Click(sender As Object, e As EventArgs)
        Using folderDialog As New FolderBrowserDialog()
            folderDialog.Description = "Choose the folder where newly downloaded karaoke songs are saved."
            folderDialog.ShowNewFolderButton = True
            If txtDownloadedSongsFolder IsNot Nothing AndAlso Directory.Exists(txtDownloadedSongsFolder.Text) Then
                folderDialog.SelectedPath = txtDownloadedSongsFolder.Text
            End If
            If folderDialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            ' GetFullPath turns the chosen path into an absolute, normalised form before it is
            ' shown and saved.
            Dim selectedFolder As String = Path.GetFullPath(folderDialog.SelectedPath)
            txtDownloadedSongsFolder.Text = selectedFolder
            DatabaseHelper.SaveSettingValue(DownloadedSongsFolderSettingName, selectedFolder)
            UpdateDownloadedSongsFolderState()
        End Using
    End Sub

    ''' <summary>
    ''' The folder is checked again at click time because it can vanish after the button was
    ''' enabled. Refreshing state then disables the buttons and sets the label before the warning is
    ''' shown.
    ''' </summary>
    Private Sub cmdOpenDownloadedSongsFolder_Click(sender As Object, e As EventArgs)
        Dim folderPath As String = txtDownloadedSongsFolder.Text.Trim()
        If String.IsNullOrWhiteSpace(folderPath) OrElse Not Directory.Exists(folderPath) Then
            UpdateDownloadedSongsFolderState()
            frmKaraPlayerDialog.ShowWarning(Me, "Downloaded Songs Folder Missing", "The configured downloaded-songs folder cannot be found.", "OK")
            Return
        End If
        Try
            ' Shell execution opens the folder itself in the system file browser; any failure is
            ' reported in a dialog rather than thrown.
            StartInShell(New ProcessStartInfo() With {.FileName = folderPath, .UseShellExecute = True})
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Open Folder Error", "The downloaded-songs folder could not be opened." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' A blank key returns True, so with no registered library any folder is accepted. Otherwise
    ''' the marker at the folder's drive root must carry the same key, ignoring case. For stored key
    ''' "abc", a folder on E: passes only if the marker on E:'s root reads "abc" or "ABC". Any
    ''' exception, such as a missing or unreadable marker, counts as a mismatch.
    ''' </summary>
    Private Shared Function StoredLibraryFolderIdentityMatches(folder As String, libraryKey As String) As Boolean
        If String.IsNullOrWhiteSpace(libraryKey) Then
            Return True
        End If
        Try
            Return String.Equals(LibraryMarkerHelper.ReadMarkerFromDriveRoot(LibraryMarkerHelper.GetDriveRoot(Path.GetFullPath(folder))).LibraryKey, libraryKey, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries the stored folder first, then marked drives with the stored key, then falls back to
    ''' status text. Any exception, including ApplyDetectedLibraryDrive's missing-folder error,
    ''' lands in the catch.
    ''' </summary>
    Private Sub InitialiseLibraryDriveAtStartup()
        Try
            Dim activeLibraryKey As String = DatabaseHelper.GetSettingValue("ActiveLibraryKey").Trim()
            Dim activeFolderPath As String = DatabaseHelper.GetSettingValue("ActiveLibraryFolderPath").Trim()
            ' Going through ApplyManuallySelectedLibraryFolder re-saves the folder and
            ' re-evaluates the marker, exactly as a user choice would.
            If Not String.IsNullOrWhiteSpace(activeFolderPath) AndAlso Directory.Exists(activeFolderPath) AndAlso StoredLibraryFolderIdentityMatches(activeFolderPath, activeLibraryKey) Then
                ApplyManuallySelectedLibraryFolder(activeFolderPath)
                lblScanStatus.Text = "Active library folder: " & activeFolderPath
                Return
            End If
            ' Only usable drives whose key equals the stored key count. With a blank stored key
            ' nothing can match, so control falls through to the status messages.
            Dim detectedDrives As List(Of LibraryMarkerHelper.DetectedLibraryDriveInfo) = LibraryMarkerHelper.DetectMarkedLibraryDrives()
            Dim matchingDrives As New List(Of LibraryMarkerHelper.DetectedLibraryDriveInfo)()
            For index As Integer = 0 To detectedDrives.Count - 1
                Dim driveInfo As LibraryMarkerHelper.DetectedLibraryDriveInfo = detectedDrives(index)
                If driveInfo.IsUsable AndAlso Not String.IsNullOrWhiteSpace(activeLibraryKey) AndAlso String.Equals(driveInfo.LibraryKey, activeLibraryKey, StringComparison.OrdinalIgnoreCase) Then
                    matchingDrives.Add(driveInfo)
                End If
            Next
            ' A single match is applied without asking.
            If matchingDrives.Count = 1 Then
                ApplyDetectedLibraryDrive(matchingDrives(0))
                Return
            End If
            If matchingDrives.Count > 1 Then
                ' Several matches are offered for choice; cancelling applies nothing, and the
                ' method returns either way.
                Using selectionForm As New frmLibraryDriveSelection(matchingDrives)
                    If selectionForm.ShowDialog(Me) = DialogResult.OK Then
                        ApplyDetectedLibraryDrive(selectionForm.SelectedDrive)
                    Else
                        lblScanStatus.Text = "More than one valid library drive is attached. No drive has been selected."
                    End If
                End Using
                Return
            End If
            ' Message order: no registered key comes first, then no marked drive at all, then
            ' marked drives that carry other keys.
            If String.IsNullOrWhiteSpace(activeLibraryKey) Then
                lblScanStatus.Text = "No KaraPlayer library has been registered on this computer."
            ElseIf detectedDrives.Count = 0 Then
                lblScanStatus.Text = "No marked KaraPlayer library drive was detected."
            Else
                lblScanStatus.Text = "The previously selected KaraPlayer library drive is not currently attached."
            End If
            ' A stored folder that is offline is still restored for display even when no matching
            ' drive is found. A folder present on disk here was rejected by the identity check.
            If Not String.IsNullOrWhiteSpace(activeFolderPath) AndAlso Not Directory.Exists(activeFolderPath) Then
                RestoreInstallationLibraryStateAfterVenueChange()
                Return
            End If
            ' Clears the displayed folder and disables scanning and validation without changing
            ' any stored setting.
            txtLibraryFolder.Text = ""
            lblTrackCount.Text = "Tracks in stored catalogue: 0"
            cmdScanLibrary.Enabled = False
            cmdValidateLibrary.Enabled = False
        Catch ex As Exception
            ' Resets the controls the same way as the no-library path, so the form stays usable
            ' after the error dialog.
            txtLibraryFolder.Text = ""
            lblScanStatus.Text = "KaraPlayer could not initialise the library drive."
            lblTrackCount.Text = "Tracks in stored catalogue: 0"
            cmdScanLibrary.Enabled = False
            cmdValidateLibrary.Enabled = False
            frmKaraPlayerDialog.ShowError(Me, "Library Drive Error", "KaraPlayer could not initialise the library drive." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is treated as empty; after trimming, either the current or the legacy zip type token
    ''' matches, ignoring case.
    ''' </summary>
    Private Function IsZipMediaType(MediaType As String) As Boolean
        Dim trimmedType As String = If(MediaType, "").Trim()
        Return String.Equals(trimmedType, ZipMediaType, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(trimmedType, LegacyZipMediaType, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Creates the cache root under the user's temp path on demand, so every caller gets a folder
    ''' that exists.
    ''' </summary>
    Private Function BuildZipPlaybackCacheRootFolder() As String
        Dim rootFolder As String = Path.Combine(Path.GetTempPath(), ZipPlaybackCacheFolderName)
        If Not Directory.Exists(rootFolder) Then
            Directory.CreateDirectory(rootFolder)
        End If
        Return rootFolder
    End Function

    ''' <summary>
    ''' Deletes cache subfolders created more than ZipPlaybackCacheMaxAgeHours ago. If that value
    ''' were 24, a folder created 25 hours ago would be removed and one created 23 hours ago kept.
    ''' The inner Try lets one undeletable folder, for example one holding files in use, not block
    ''' the rest. The outer Try swallows failures to reach the root.
    ''' </summary>
    Private Sub CleanOldZipPlaybackCacheFolders()
        Try
            Dim rootFolder As String = BuildZipPlaybackCacheRootFolder()
            Dim rootInfo As New DirectoryInfo(rootFolder)
            Dim cacheFolders As DirectoryInfo() = rootInfo.GetDirectories()
            For Each cacheFolder As DirectoryInfo In cacheFolders
                Try
                    ' A negative Compare result means the folder was created before the cutoff
                    ' time.
                    If DateTime.Compare(cacheFolder.CreationTimeUtc, DateTime.UtcNow.AddHours(-ZipPlaybackCacheMaxAgeHours)) < 0 Then
                        cacheFolder.Delete(True)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when both extracted files exist. The ByRef paths are cleared first, so a
    ''' failing call never leaves earlier paths behind. Timing lookup problems are logged and do not
    ''' fail the extraction.
    ''' </summary>
    Private Function ExtractZipTrackToPlaybackCache(ZipPath As String, StoredEntryPairText As String, ByRef ExtractedMp3Path As String, ByRef ExtractedCdgPath As String) As Boolean
        ExtractedMp3Path = ""
        ExtractedCdgPath = ""
        If String.IsNullOrWhiteSpace(ZipPath) OrElse Not File.Exists(ZipPath) Then
            Return False
        End If
        Dim mp3EntryName As String = ""
        Dim cdgEntryName As String = ""
        ParseStoredZipEntryPair(StoredEntryPairText, mp3EntryName, cdgEntryName)
        ' Both entry names must be present; a pair without a bar yields two empty names and fails
        ' here.
        If String.IsNullOrWhiteSpace(mp3EntryName) OrElse String.IsNullOrWhiteSpace(cdgEntryName) Then
            Return False
        End If
        ' Pruning runs before the new folder is created, so the folder made for this extraction is
        ' never its target.
        CleanOldZipPlaybackCacheFolders()
        PrepareTimingBeforeLoad(ZipPath, StoredEntryPairText)
        ' The folder name is a 17-digit UTC timestamp down to milliseconds, an underscore, and a
        ' 32-hex-digit GUID. Repeat extractions of the same track therefore never share files, and
        ' the folder's creation time feeds the age-based pruning.
        Dim cacheFolder As String = Path.Combine(BuildZipPlaybackCacheRootFolder(), DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") & "_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(cacheFolder)
        Using archive As ZipArchive = ZipFile.OpenRead(ZipPath)
            Dim mp3Entry As ZipArchiveEntry = FindZipEntryByStoredName(archive, mp3EntryName)
            Dim cdgEntry As ZipArchiveEntry = FindZipEntryByStoredName(archive, cdgEntryName)
            ' With either entry missing there is no playable pair, so False is returned before any
            ' file is written.
            If mp3Entry Is Nothing OrElse cdgEntry Is Nothing Then
                Return False
            End If
            ' Both files are named from the MP3 entry's last path segment, so they share one stem.
            ' Entry "Songs/Artist - Title.mp3" gives "Artist - Title.mp3" and "Artist -
            ' Title.cdg". A blank name falls back to the zip file's own name.
            Dim baseName As String = Path.GetFileNameWithoutExtension(If(mp3Entry.Name, "")).Trim()
            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = Path.GetFileNameWithoutExtension(ZipPath)
            End If
            baseName = MakeSafeCacheFileName(baseName)
            ExtractedMp3Path = Path.Combine(cacheFolder, baseName & ".mp3")
            ExtractedCdgPath = Path.Combine(cacheFolder, baseName & ".cdg")
            mp3Entry.ExtractToFile(ExtractedMp3Path, True)
            cdgEntry.ExtractToFile(ExtractedCdgPath, True)
        End Using
        Try
            ' The timing record is looked up by zip path plus both entry names, and
            ' activeTrackTimingPath points at the extracted MP3.
            activeTrackTiming = DatabaseHelper.TimingForPlayback(ZipPath, mp3EntryName, cdgEntryName)
            activeTrackTimingPath = ExtractedMp3Path
            If activeTrackTiming IsNot Nothing Then
                Dim audioInfo As New FileInfo(ExtractedMp3Path)
                Dim graphicsInfo As New FileInfo(ExtractedCdgPath)
                ' The record is kept only when both extracted lengths equal the stored sizes. Its
                ' tick values are then replaced with the extracted files' last-write times, so
                ' they describe the cache copies.
                If audioInfo.Length <> activeTrackTiming.AudioSize OrElse graphicsInfo.Length <> activeTrackTiming.GraphicsSize Then
                    activeTrackTiming = Nothing
                Else
                    activeTrackTiming.AudioTicks = audioInfo.LastWriteTimeUtc.Ticks
                    activeTrackTiming.GraphicsTicks = graphicsInfo.LastWriteTimeUtc.Ticks
                End If
            End If
        Catch ex As Exception
            activeTrackTiming = Nothing
            KaraPlayerDiagnosticsHelper.LogEvent("ZIP timing unavailable: " & ex.Message)
        End Try
        Return File.Exists(ExtractedMp3Path) AndAlso File.Exists(ExtractedCdgPath)
    End Function

    ''' <summary>
    ''' Splits at the first bar only, with a limit of 2, and trims both halves. " a.mp3 | b.cdg "
    ''' gives "a.mp3" and "b.cdg". Text without a bar leaves both names empty.
    ''' </summary>
    Private Sub ParseStoredZipEntryPair(StoredEntryPairText As String, ByRef Mp3EntryName As String, ByRef CdgEntryName As String)
        Mp3EntryName = ""
        CdgEntryName = ""
        Dim pairText As String = If(StoredEntryPairText, "").Trim()
        If Not String.IsNullOrWhiteSpace(pairText) Then
            Dim parts As String() = pairText.Split(New String() {"|"}, 2, StringSplitOptions.None)
            If parts.Length = 2 Then
                Mp3EntryName = parts(0).Trim()
                CdgEntryName = parts(1).Trim()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Backslashes become forward slashes on both sides before a case-insensitive comparison, so a
    ''' name stored as "Songs\a.mp3" matches entry "songs/A.MP3". The scan is linear and returns the
    ''' first match; a blank name returns Nothing.
    ''' </summary>
    Private Function FindZipEntryByStoredName(Archive As ZipArchive, StoredEntryName As String) As ZipArchiveEntry
        If Archive Is Nothing Then
            Return Nothing
        End If
        Dim normalisedName As String = If(StoredEntryName, "").Replace("\"c, "/"c).Trim()
        If String.IsNullOrWhiteSpace(normalisedName) Then
            Return Nothing
        End If
        For Each entry As ZipArchiveEntry In Archive.Entries
            If entry IsNot Nothing Then
                If String.Equals(If(entry.FullName, "").Replace("\"c, "/"c).Trim(), normalisedName, StringComparison.OrdinalIgnoreCase) Then
                    Return entry
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A blank name gets a fixed fallback. Every character the platform forbids in file names
    ''' becomes an underscore, so on Windows "AC/DC: Song" becomes "AC_DC_ Song".
    ''' </summary>
    Private Function MakeSafeCacheFileName(FileNameText As String) As String
        Dim safeName As String = If(FileNameText, "").Trim()
        If String.IsNullOrWhiteSpace(safeName) Then
            safeName = "KaraPlayerZipTrack"
        End If
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars()
        For Each invalidChar As Char In invalidChars
            safeName = safeName.Replace(invalidChar, "_"c)
        Next
        Return safeName
    End Function

    ''' <summary>
    ''' Nothing throws ArgumentNullException, and the callers' catch reports it. With no previous
    ''' folder, the drive's first existing library folder is used. Otherwise the previous folder is
    ''' remapped onto the detected drive root.
    ''' </summary>
    Private Sub ApplyDetectedLibraryDrive(DetectedDrive As LibraryMarkerHelper.DetectedLibraryDriveInfo)
        If DetectedDrive Is Nothing Then
            Throw New ArgumentNullException("DetectedDrive")
        End If
        Dim previousFolderPath As String = DatabaseHelper.GetSettingValue("ActiveLibraryFolderPath").Trim()
        Dim libraryFolderPath As String = If(String.IsNullOrWhiteSpace(previousFolderPath), LibraryMarkerHelper.GetFirstExistingLibraryFolderPath(DetectedDrive), LibraryPathRemapping.MapToDrive(previousFolderPath, DetectedDrive.DriveRoot))
        ' Throws before any control or setting changes, so a drive with a missing folder leaves
        ' the prior state intact.
        If Not Directory.Exists(libraryFolderPath) Then
            Throw New DirectoryNotFoundException("The marked library was detected, but its karaoke folder is missing: " & libraryFolderPath)
        End If
        txtLibraryFolder.Text = libraryFolderPath
        lblScanStatus.Text = "Active library drive: " & libraryFolderPath
        cmdScanLibrary.Enabled = True
        cmdValidateLibrary.Enabled = True
        ' Mapped before the selection is saved, while the old drive root is still the stored one.
        Dim downloadedFolderPath As String = LibraryPathRemapping.MapCompanion(DatabaseHelper.GetSettingValue(DownloadedSongsFolderSettingName), previousFolderPath, DetectedDrive.DriveRoot)
        DatabaseHelper.SaveActiveLibrarySelection(DetectedDrive.LibraryKey, DetectedDrive.DriveRoot, libraryFolderPath)
        ' The downloaded-songs setting is overwritten only when the remapped folder exists;
        ' otherwise the old value stays.
        If Not String.IsNullOrWhiteSpace(downloadedFolderPath) AndAlso Directory.Exists(downloadedFolderPath) Then
            DatabaseHelper.SaveSettingValue(DownloadedSongsFolderSettingName, downloadedFolderPath)
            LoadDownloadedSongsFolderSetting()
        End If
        KaraPlayerDiagnosticsHelper.LogEvent("Library marker remap: " & previousFolderPath & " -> " & libraryFolderPath)
        ' The track count comes from the stored summary for this library key. "unknown" means no
        ' stored record was found for that key.
        Dim librarySummary As DatabaseHelper.StoredLibrarySummary = DatabaseHelper.GetStoredLibrarySummary(DetectedDrive.LibraryKey)
        If librarySummary.LibraryFound Then
            lblTrackCount.Text = "Tracks in stored catalogue: " & librarySummary.ExpectedTrackCount.ToString("N0")
        Else
            lblTrackCount.Text = "Tracks in stored catalogue: unknown"
        End If
        RefreshLibraryDependentDisplaysAfterPathChange()
    End Sub

    ''' <summary>
    ''' Cancelling only updates the status label; no setting changes.
    ''' </summary>
    Private Sub PromptForManualLibraryFolderSelection()
        Using folderDialog As New FolderBrowserDialog()
            folderDialog.Description = "Choose the folder containing your karaoke library."
            ' Mono's FolderBrowserDialog has no UseDescriptionForTitle (a .NET Core 3 addition); it
            ' shows the description inside the dialog instead.
            ' folderDialog.UseDescriptionForTitle = True
            folderDialog.ShowNewFolderButton = False
            If folderDialog.ShowDialog(Me) <> DialogResult.OK Then
                lblScanStatus.Text = "No karaoke folder selected."
                Return
            End If
            ApplyManuallySelectedLibraryFolder(folderDialog.SelectedPath)
        End Using
    End Sub

    ''' <summary>
    ''' Saves the folder before any marker check, so it is kept even when the marker cannot be read.
    ''' Validation is enabled only if the folder's drive root holds a marker.
    ''' </summary>
    Private Sub ApplyManuallySelectedLibraryFolder(SelectedFolder As String)
        If String.IsNullOrWhiteSpace(SelectedFolder) OrElse Not Directory.Exists(SelectedFolder) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Karaoke Folder Missing", "The selected karaoke folder cannot be found.", "OK")
            Return
        End If
        txtLibraryFolder.Text = SelectedFolder
        lblScanStatus.Text = "Selected folder: " & SelectedFolder
        cmdScanLibrary.Enabled = True
        DatabaseHelper.SaveSettingValue("ActiveLibraryFolderPath", SelectedFolder)
        Dim driveRoot As String = LibraryMarkerHelper.GetDriveRoot(Path.GetFullPath(SelectedFolder))
        cmdValidateLibrary.Enabled = LibraryMarkerHelper.MarkerExistsOnDrive(driveRoot)
        If Not cmdValidateLibrary.Enabled Then
            RefreshLibraryDependentDisplaysAfterPathChange()
            Return
        End If
        Try
            Dim markerInfo As LibraryMarkerHelper.LibraryMarkerInfo = LibraryMarkerHelper.ReadMarkerFromDriveRoot(driveRoot)
            Dim activeLibraryKey As String = DatabaseHelper.GetSettingValue("ActiveLibraryKey")
            ' The stored selection is updated with this drive root only when the marker's key
            ' equals the active key. Nothing is passed for the folder path, and marker read
            ' failures are ignored.
            If String.Equals(markerInfo.LibraryKey, activeLibraryKey, StringComparison.OrdinalIgnoreCase) Then
                DatabaseHelper.SaveActiveLibrarySelection(markerInfo.LibraryKey, driveRoot, Nothing)
            End If
        Catch ex As Exception
        End Try
        RefreshLibraryDependentDisplaysAfterPathChange()
    End Sub

    ''' <summary>
    ''' Reloads the singer queue and, if the search box has text, reruns the live search so results
    ''' follow the new path.
    ''' </summary>
    Private Sub RefreshLibraryDependentDisplaysAfterPathChange()
        RefreshSingerQueue(0, "Library path changed", 0)
        If txtLiveSearch IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtLiveSearch.Text) Then
            RunLiveSongSearchFromSearchBox()
        End If
    End Sub

    ''' <summary>
    ''' A blank stored folder leaves every control unchanged. Otherwise the stored track count is
    ''' shown even when the folder is offline. An existing folder enables scanning and, if its drive
    ''' root has a marker, validation; a missing folder disables both.
    ''' </summary>
    Private Sub RestoreInstallationLibraryStateAfterVenueChange()
        Dim activeFolderPath As String = DatabaseHelper.GetSettingValue("ActiveLibraryFolderPath").Trim()
        If Not String.IsNullOrWhiteSpace(activeFolderPath) Then
            txtLibraryFolder.Text = activeFolderPath
            Dim storedTrackCount As Integer = TrackLibraryHelper.GetStoredTrackCount()
            lblTrackCount.Text = "Tracks in stored catalogue: " & storedTrackCount.ToString("N0")
            If Directory.Exists(activeFolderPath) Then
                lblScanStatus.Text = "Active library folder: " & activeFolderPath
                cmdScanLibrary.Enabled = True
                Dim driveRoot As String = LibraryMarkerHelper.GetDriveRoot(Path.GetFullPath(activeFolderPath))
                cmdValidateLibrary.Enabled = LibraryMarkerHelper.MarkerExistsOnDrive(driveRoot)
                Return
            End If
            lblScanStatus.Text = "The installation library folder is currently unavailable: " & activeFolderPath
            cmdScanLibrary.Enabled = False
            cmdValidateLibrary.Enabled = False
        End If
    End Sub

    Private Sub cmdBrowseLibraryFolder_Click(sender As Object, e As EventArgs) Handles cmdBrowseLibraryFolder.Click
        PromptForManualLibraryFolderSelection()
    End Sub

    Private Sub chkLibraryIncludeZipMp3GFiles_CheckedChanged(sender As Object, e As EventArgs)
        If chkLibraryIncludeZipMp3GFiles IsNot Nothing Then
            ' Stored as "1" or "0" text; a missing check box saves nothing.
            DatabaseHelper.SaveSettingValue(LibraryIncludeZipMp3GFilesSettingName, If(chkLibraryIncludeZipMp3GFiles.Checked, "1", "0"))
        End If
    End Sub

    ''' <summary>
    ''' The scaled width never drops below 1. The three settings-button baseline widths never shrink
    ''' below themselves: were FillMusicSettingsBrowseButtonWidth 90 and the scaled value 60, the
    ''' result would be 90.
    ''' </summary>
    Private Function ScaleFillMusicTabWidth(OriginalWidth As Integer) As Integer
        Dim scaledWidth As Integer = ScaleControlWidth(tabFillMusic, FillMusicTabScaleBaselineAvailableWidth, OriginalWidth)
        Dim minimumWidth As Integer = 1
        If OriginalWidth = FillMusicSettingsBrowseButtonWidth Then
            minimumWidth = Math.Max(minimumWidth, FillMusicSettingsBrowseButtonWidth)
        End If
        If OriginalWidth = FillMusicSettingsOpenButtonWidth Then
            minimumWidth = Math.Max(minimumWidth, FillMusicSettingsOpenButtonWidth)
        End If
        If OriginalWidth = FillMusicSettingsScanButtonWidth Then
            minimumWidth = Math.Max(minimumWidth, FillMusicSettingsScanButtonWidth)
        End If
        Return Math.Max(minimumWidth, scaledWidth)
    End Function

    ''' <summary>
    ''' Each floor is chosen by exact equality with the baseline height, and Math.Max keeps the
    ''' largest when several checks match. So 32 floors at 30, 38 at 34, 42 at 38 and 58 at 52,
    ''' while the named row constants floor at 120, 108 or 30. A baseline of 42 that scales down to
    ''' 25 returns 38.
    ''' </summary>
    Private Function ScaleFillMusicTabHeight(OriginalHeight As Integer) As Integer
        Dim scaledHeight As Integer = ScaleControlHeight(tabFillMusic, FillMusicTabScaleBaselineAvailableHeight, OriginalHeight)
        Dim minimumHeight As Integer = 1
        If OriginalHeight = FillMusicTabSettingsPanelRowHeight Then
            minimumHeight = Math.Max(minimumHeight, 120)
        End If
        If OriginalHeight = 32 Then
            minimumHeight = Math.Max(minimumHeight, 30)
        End If
        If OriginalHeight = 42 Then
            minimumHeight = Math.Max(minimumHeight, 36)
        End If
        If OriginalHeight = 58 Then
            minimumHeight = Math.Max(minimumHeight, 52)
        End If
        If OriginalHeight = 32 Then
            minimumHeight = Math.Max(minimumHeight, 28)
        End If
        If OriginalHeight = 38 Then
            minimumHeight = Math.Max(minimumHeight, 34)
        End If
        If OriginalHeight = FillMusicFolderSongsAddButtonHeight Then
            minimumHeight = Math.Max(minimumHeight, 30)
        End If
        If OriginalHeight = FillMusicSavedPlaylistsPanelRowHeight Then
            minimumHeight = Math.Max(minimumHeight, 108)
        End If
        If OriginalHeight = 38 Then
            minimumHeight = Math.Max(minimumHeight, 34)
        End If
        If OriginalHeight = 42 Then
            minimumHeight = Math.Max(minimumHeight, 38)
        End If
        If OriginalHeight = 32 Then
            minimumHeight = Math.Max(minimumHeight, 30)
        End If
        Return Math.Max(minimumHeight, scaledHeight)
    End Function

    Private Function ScaleFillMusicTabPadding(OriginalPadding As Integer) As Integer
        ' Padding is scaled against both the width and height baselines of the tab.
        Return ScaleControlPadding(tabFillMusic, FillMusicTabScaleBaselineAvailableWidth, FillMusicTabScaleBaselineAvailableHeight, OriginalPadding)
    End Function

    Private Function ScaleFillMusicTabFontSize(OriginalFontSize As Single) As Single
        ' Fonts scale with available height and never go below 8 points.
        Return ScaleControlFontSize(tabFillMusic, FillMusicTabScaleBaselineAvailableHeight, OriginalFontSize, 8.0F)
    End Function

    ''' <summary>
    ''' Header height is kept at 22 or more and row height at 20 or more, even after the scaling
    ''' floors. Existing rows are resized in the loop because the row template only shapes rows
    ''' added later.
    ''' </summary>
    Private Sub ApplyFillMusicGridRowHeights(GridControl As DataGridView, BaselineHeaderHeight As Integer, BaselineRowHeight As Integer)
        If GridControl IsNot Nothing AndAlso Not GridControl.IsDisposed Then
            GridControl.ColumnHeadersHeight = Math.Max(22, ScaleFillMusicTabHeight(BaselineHeaderHeight))
            GridControl.RowTemplate.Height = Math.Max(20, ScaleFillMusicTabHeight(BaselineRowHeight))
            For Each gridRow As DataGridViewRow In GridControl.Rows
                gridRow.Height = GridControl.RowTemplate.Height
            Next
        End If
    End Sub
End Class

' Builds and runs the fill-music folder section of the presenter form: the settings group box,
' loading and saving the chosen folder and option checkboxes through DatabaseHelper settings,
' folder scanning helpers and a scan progress dialog. A folder is stored both as a full path and
' as a library key plus relative path from LibraryMarkerHelper. This lets
' ResolveStoredFillMusicFolder find the same folder after it appears under a different drive root,
' and ask DatabaseHelper to rebase stored track paths. UpdateFillMusicFolderState is the common
' refresh point: it recomputes button states and the status shown in the group title, then
' refreshes the track list and queue buttons. The controls stay Nothing until
' BuildFillMusicFolderPanel runs, so most readers check for Nothing and fall back to stored
' settings.
Imports System.Data.Common
Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.Http
Imports System.Windows.Forms
Imports WMPLib
Imports NAudio
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports KaraPlayer.LyricLineCueHelper
Imports KaraPlayer.AudioTimingHelper
Imports QRCoder


Partial Public Class frmPresenter
    Inherits Form


    ''' <summary>
    ''' Produces the "remaining / total" text for the fill player. The total is the effective end
    ''' time when it is positive, otherwise the reader's full length. For example, an end of 3:30
    ''' with the position at 1:10 gives "02:20 remaining / 03:30".
    ''' </summary>
    Private Function GetFillMusicTimeDisplayText() As String
        If FillMusicReader Is Nothing Then
            Return "--:-- remaining / --:--"
        End If

        Try
            Dim TotalFillMusicTime As TimeSpan = CurrentFillMusicEffectiveEndTime
            ' A zero or negative effective end is treated as "no end set", so the whole track
            ' length is used.
            If TotalFillMusicTime <= TimeSpan.Zero Then
                TotalFillMusicTime = FillMusicReader.TotalTime
            End If

            Dim CurrentFillMusicTime As TimeSpan = FillMusicReader.CurrentTime
            Dim RemainingTime As TimeSpan = TotalFillMusicTime - CurrentFillMusicTime
            ' The position can pass a trimmed effective end, which would give a negative
            ' remainder; it is shown as zero instead.
            If RemainingTime.TotalMilliseconds < 0 Then
                RemainingTime = TimeSpan.Zero
            End If

            Return FormatShortTimeSpan(RemainingTime) & " remaining / " & FormatShortTimeSpan(TotalFillMusicTime)
        Catch
            ' Any exception raised while reading the reader gives the same placeholder as having
            ' no reader at all.
            Return "--:-- remaining / --:--"
        End Try
    End Function

    ''' <summary>
    ''' Under one hour the format is mm:ss, and from one hour it is hh:mm:ss. Hours come from
    ''' floored TotalHours, so days fold into the hour count. For example, 1:05:09 becomes
    ''' "01:05:09", 0:04:07 becomes "04:07", and 25 hours becomes "25:00:00".
    ''' </summary>
    Private Function FormatShortTimeSpan(Value As TimeSpan) As String
        If Value.TotalHours >= 1 Then
            Return CInt(Math.Floor(Value.TotalHours)).ToString("00") & ":" &
               Value.Minutes.ToString("00") & ":" &
               Value.Seconds.ToString("00")
        End If

        Return Value.Minutes.ToString("00") & ":" &
           Value.Seconds.ToString("00")
    End Function

    ''' <summary>
    ''' Creates the group box and assigns the folder, button, checkbox and status fields. Row 0
    ''' holds the folder text, Browse, Open, Scan and the option checkboxes. Row 1 spans all five
    ''' columns and splits 45/55 between the karaoke-to-fill threshold panel and the intake panel.
    ''' </summary>
    Private Function BuildFillMusicFolderPanel() As GroupBox
        Dim FillMusicGroup As New GroupBox() With {
            .Text = "Fill Music Settings — Folder setup pending",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 7, 4, 4),
            .Margin = New Padding(0, 0, 0, 2),
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        }

        ' Kept in a field so UpdateFillMusicFolderState can rewrite the group title with the
        ' current status.
        Me.grpFillMusicSettings = FillMusicGroup

        Dim FillMusicLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 2,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        ' Column 0 (the folder path) takes whatever width is left after the four fixed columns of
        ' 85, 64, 130 and 650 pixels.
        FillMusicLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        FillMusicLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 85))
        FillMusicLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 64))
        FillMusicLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        FillMusicLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 650))
        FillMusicLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        FillMusicLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Read-only, so the folder only changes through Browse, which also saves the reference and
        ' rebases track paths.
        Me.txtFillMusicFolder = New TextBox() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .Margin = New Padding(0, 1, 4, 0),
            .Font = New Font("Arial Narrow", 11, FontStyle.Regular)
        }

        Me.cmdBrowseFillMusicFolder = New Button() With {
            .Text = "Browse...",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 4, 0),
            .Font = New Font("Arial Narrow", 10.5, FontStyle.Regular)
        }

        Me.cmdOpenFillMusicFolder = New Button() With {
            .Text = "Open",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 4, 0),
            .Font = New Font("Arial Narrow", 10.5, FontStyle.Regular)
        }

        Me.chkPauseInterruptedFillMusic = New CheckBox() With {
            .AutoSize = True,
            .Text = "Pause during karaoke",
            .Margin = New Padding(0, 0, 0, 0),
            .Font = New Font("Arial Narrow", 11, FontStyle.Regular)
        }

        Me.cmdFillMusicScanFolderSongs = New Button() With {
            .Text = "Scan/Rescan",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 8, 0),
            .Font = New Font("Arial Narrow", 10.5, FontStyle.Bold)
        }

        Dim FillMusicOptionsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 2, 0, 0),
            .Margin = New Padding(0)
        }

        Me.chkFillMusicAutoStart = New CheckBox() With {
            .AutoSize = True,
            .Text = "Auto-start between singers",
            .Margin = New Padding(0, 0, 18, 0),
            .Font = New Font("Arial Narrow", 11, FontStyle.Regular)
        }

        Me.chkFillMusicIntroFill = New CheckBox() With {
            .AutoSize = True,
            .Text = "Fill intro silence",
            .Margin = New Padding(0, 0, 18, 0),
            .Font = New Font("Arial Narrow", 11, FontStyle.Regular)
        }

        FillMusicOptionsPanel.Controls.Add(chkFillMusicAutoStart)
        FillMusicOptionsPanel.Controls.Add(chkFillMusicIntroFill)
        FillMusicOptionsPanel.Controls.Add(chkPauseInterruptedFillMusic)

        ' This label is not placed in the layout here. Its text follows the status, which the user
        ' sees through the group title.
        Me.lblFillMusicStatus = New Label With {
            .Visible = False,
            .Text = "Folder setup pending"
        }

        ' LoadFillMusicSettings detaches and reattaches the checkbox handlers wired here while it
        ' sets stored values.
        AddHandler cmdBrowseFillMusicFolder.Click, AddressOf cmdBrowseFillMusicFolder_Click
        AddHandler cmdOpenFillMusicFolder.Click, AddressOf cmdOpenFillMusicFolder_Click
        AddHandler chkPauseInterruptedFillMusic.CheckedChanged, AddressOf chkPauseInterruptedFillMusic_CheckedChanged
        AddHandler cmdFillMusicScanFolderSongs.Click, AddressOf cmdFillMusicScanFolderSongs_Click
        AddHandler chkFillMusicAutoStart.CheckedChanged, AddressOf chkFillMusicAutoStart_CheckedChanged
        AddHandler chkFillMusicIntroFill.CheckedChanged, AddressOf chkFillMusicIntroFill_CheckedChanged

        FillMusicLayout.Controls.Add(txtFillMusicFolder, 0, 0)
        FillMusicLayout.Controls.Add(cmdBrowseFillMusicFolder, 1, 0)
        FillMusicLayout.Controls.Add(cmdOpenFillMusicFolder, 2, 0)
        FillMusicLayout.Controls.Add(cmdFillMusicScanFolderSongs, 3, 0)
        FillMusicLayout.Controls.Add(FillMusicOptionsPanel, 4, 0)

        Dim ThresholdPanel As TableLayoutPanel = BuildKaraokeToFillThresholdPanel(True)
        Dim FillMusicLowerPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0)
        }
        FillMusicLowerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        FillMusicLowerPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        FillMusicLowerPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        FillMusicLowerPanel.Controls.Add(ThresholdPanel, 0, 0)
        FillMusicLowerPanel.Controls.Add(BuildFillMusicIntakePanel(Nothing), 1, 0)

        FillMusicLayout.Controls.Add(FillMusicLowerPanel, 0, 1)
        ' Spanning all five columns lets the lower panels use the full width below the top row.
        FillMusicLayout.SetColumnSpan(FillMusicLowerPanel, 5)

        FillMusicGroup.Controls.Add(FillMusicLayout)

        Return FillMusicGroup
    End Function

    ''' <summary>
    ''' Once the panel exists, the text box is the source of truth. Before that, the raw stored path
    ''' is returned without the drive-resolution steps of ResolveStoredFillMusicFolder.
    ''' </summary>
    Private Function GetConfiguredFillMusicFolder() As String
        If txtFillMusicFolder IsNot Nothing Then
            Return txtFillMusicFolder.Text.Trim()
        End If

        Return DatabaseHelper.GetSettingValue(FillMusicFolderSettingName).Trim()
    End Function

    ''' <summary>
    ''' Writes three settings together: the full path, the library key and the relative path. A null
    ''' or blank folder clears all three.
    ''' </summary>
    Private Sub SaveFillMusicFolderReference(SelectedFolder As String)
        Dim TrimmedFolder As String = If(SelectedFolder, "").Trim()

        If String.IsNullOrWhiteSpace(TrimmedFolder) Then
            DatabaseHelper.SaveSettingValue(FillMusicFolderSettingName, "")
            DatabaseHelper.SaveSettingValue(FillMusicFolderLibraryKeySettingName, "")
            DatabaseHelper.SaveSettingValue(FillMusicFolderRelativePathSettingName, "")
            Return
        End If

        ' Normalised to an absolute path, so relative input and trailing forms are stored
        ' consistently.
        TrimmedFolder = Path.GetFullPath(TrimmedFolder)
        DatabaseHelper.SaveSettingValue(FillMusicFolderSettingName, TrimmedFolder)

        Dim LibraryKey As String = ""
        Dim RelativePath As String = ""

        ' When no marked reference can be made, the key and relative path are cleared. Otherwise
        ' values left over from an earlier folder would still resolve to that old location.
        If LibraryMarkerHelper.TryCreateMarkedPathReference(TrimmedFolder, LibraryKey, RelativePath) Then
            DatabaseHelper.SaveSettingValue(FillMusicFolderLibraryKeySettingName, LibraryKey)
            DatabaseHelper.SaveSettingValue(FillMusicFolderRelativePathSettingName, RelativePath)
        Else
            DatabaseHelper.SaveSettingValue(FillMusicFolderLibraryKeySettingName, "")
            DatabaseHelper.SaveSettingValue(FillMusicFolderRelativePathSettingName, "")
        End If
    End Sub

    ''' <summary>
    ''' Detects a folder that now lives under a different root, for example E:\ to F:\, and asks the
    ''' database to rewrite stored track paths from the old root to the new one. The method does
    ''' nothing when either path is blank, cannot be parsed or has no root, or when the roots match
    ''' case-insensitively.
    ''' </summary>
    Private Sub RebaseFillMusicTrackDriveIfRequired(PreviousFolderPath As String, CurrentFolderPath As String)
        If String.IsNullOrWhiteSpace(PreviousFolderPath) OrElse
           String.IsNullOrWhiteSpace(CurrentFolderPath) Then
            Return
        End If

        Dim OldDriveRoot As String
        Dim NewDriveRoot As String
        Try
            OldDriveRoot = Path.GetPathRoot(Path.GetFullPath(PreviousFolderPath))
            NewDriveRoot = Path.GetPathRoot(Path.GetFullPath(CurrentFolderPath))
        Catch
            Return
        End Try

        If String.IsNullOrWhiteSpace(OldDriveRoot) OrElse
           String.IsNullOrWhiteSpace(NewDriveRoot) OrElse
           String.Equals(OldDriveRoot, NewDriveRoot, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        DatabaseHelper.RebaseFillMusicTrackDriveRoot(OldDriveRoot, NewDriveRoot)
    End Sub

    ''' <summary>
    ''' Works through these attempts in order. First, the saved key and relative path, if they
    ''' resolve to an existing folder. Next, the stored full path, if it exists. After that, a
    ''' relative path taken from the stored path's drive, tried with the saved key, or, when there
    ''' is no key, matched across marked libraries. Each success rebases track paths and re-saves
    ''' all three settings. If every attempt fails, the stored path is returned unchanged so the UI
    ''' can report the folder as unavailable.
    ''' </summary>
    Private Function ResolveStoredFillMusicFolder() As String
        Dim StoredFolder As String = DatabaseHelper.GetSettingValue(FillMusicFolderSettingName).Trim()
        Dim LibraryKey As String = DatabaseHelper.GetSettingValue(FillMusicFolderLibraryKeySettingName).Trim()
        Dim RelativePath As String = DatabaseHelper.GetSettingValue(FillMusicFolderRelativePathSettingName).Trim()

        Dim ResolvedFolder As String = ""

        If Not String.IsNullOrWhiteSpace(LibraryKey) AndAlso
           Not String.IsNullOrWhiteSpace(RelativePath) AndAlso
           LibraryMarkerHelper.TryResolveMarkedPath(LibraryKey, RelativePath, ResolvedFolder) AndAlso
           Directory.Exists(ResolvedFolder) Then

            ' The rebase must come before the save, because the save overwrites the stored path
            ' that supplies the old root.
            RebaseFillMusicTrackDriveIfRequired(StoredFolder, ResolvedFolder)
            SaveFillMusicFolderReference(ResolvedFolder)
            Return ResolvedFolder
        End If

        Dim StoredFolderExists As Boolean = False
        If Not String.IsNullOrWhiteSpace(StoredFolder) Then
            StoredFolderExists = Directory.Exists(StoredFolder)
        End If

        ' The path still exists in place, so no rebase is needed. Re-saving fills in a key and
        ' relative path if that drive is now marked.
        If StoredFolderExists Then
            Dim ResolvedStoredFolder As String = Path.GetFullPath(StoredFolder)
            SaveFillMusicFolderReference(ResolvedStoredFolder)
            Return ResolvedStoredFolder
        End If

        ' When no relative path was saved, one is derived from the drive-relative part of the
        ' stored full path.
        Dim LegacyRelativePath As String = RelativePath
        If String.IsNullOrWhiteSpace(LegacyRelativePath) AndAlso Not String.IsNullOrWhiteSpace(StoredFolder) Then
            LibraryMarkerHelper.TryGetDriveRelativePath(StoredFolder, LegacyRelativePath)
        End If

        ' With no relative path there is nothing to search for, so the stored value is returned
        ' as-is.
        If String.IsNullOrWhiteSpace(LegacyRelativePath) Then
            Return StoredFolder
        End If

        ' A key exists but the first attempt failed. Only that library is tried with the derived
        ' path, and there is no cross-library search.
        If Not String.IsNullOrWhiteSpace(LibraryKey) Then
            If LibraryMarkerHelper.TryResolveMarkedPath(LibraryKey, LegacyRelativePath, ResolvedFolder) AndAlso
               Directory.Exists(ResolvedFolder) Then

                RebaseFillMusicTrackDriveIfRequired(StoredFolder, ResolvedFolder)
                SaveFillMusicFolderReference(ResolvedFolder)
                Return ResolvedFolder
            End If

            Return StoredFolder
        End If

        ' Without a key, the relative path is looked up across marked libraries, and the result is
        ' used only when that lookup succeeds and the folder exists.
        Dim MatchingLibraryKey As String = ""
        If LibraryMarkerHelper.TryResolveUniqueMarkedPath(LegacyRelativePath, MatchingLibraryKey, ResolvedFolder) AndAlso
           Directory.Exists(ResolvedFolder) Then

            RebaseFillMusicTrackDriveIfRequired(StoredFolder, ResolvedFolder)
            SaveFillMusicFolderReference(ResolvedFolder)
            Return ResolvedFolder
        End If

        Return StoredFolder
    End Function

    ''' <summary>
    ''' Resolves the folder, which may rewrite the settings, and puts it in the text box. It then
    ''' sets each checkbox from storage and refreshes the dependent states. The status label text
    ''' set here is later replaced by UpdateFillMusicFolderState.
    ''' </summary>
    Private Sub LoadFillMusicSettings()
        Dim SavedFolder As String = ResolveStoredFillMusicFolder()

        If txtFillMusicFolder IsNot Nothing Then
            txtFillMusicFolder.Text = SavedFolder
        End If

        If chkFillMusicAutoStart IsNot Nothing Then
            ' The handler is detached so that loading the stored value does not run the change
            ' handler as if the user had clicked.
            RemoveHandler chkFillMusicAutoStart.CheckedChanged, AddressOf chkFillMusicAutoStart_CheckedChanged
            chkFillMusicAutoStart.Checked = IsStoredFillMusicAutoStartEnabled()
            AddHandler chkFillMusicAutoStart.CheckedChanged, AddressOf chkFillMusicAutoStart_CheckedChanged
        End If

        If chkPauseInterruptedFillMusic IsNot Nothing Then
            RemoveHandler chkPauseInterruptedFillMusic.CheckedChanged, AddressOf chkPauseInterruptedFillMusic_CheckedChanged
            chkPauseInterruptedFillMusic.Checked = IsStoredPauseInterruptedFillMusicEnabled()
            AddHandler chkPauseInterruptedFillMusic.CheckedChanged, AddressOf chkPauseInterruptedFillMusic_CheckedChanged
        End If

        If chkFillMusicIntroFill IsNot Nothing Then
            RemoveHandler chkFillMusicIntroFill.CheckedChanged, AddressOf chkFillMusicIntroFill_CheckedChanged
            chkFillMusicIntroFill.Checked = IsStoredFillMusicIntroFillEnabled()
            AddHandler chkFillMusicIntroFill.CheckedChanged, AddressOf chkFillMusicIntroFill_CheckedChanged
        End If

        ' Has to run after the checkboxes are set, because whether intro fill is enabled depends
        ' on auto-start.
        UpdateFillMusicOptionDependencyState()

        If lblFillMusicStatus IsNot Nothing Then
            If String.IsNullOrWhiteSpace(SavedFolder) Then
                lblFillMusicStatus.Text = "Fill music settings loaded."
            ElseIf Directory.Exists(SavedFolder) Then
                lblFillMusicStatus.Text = "Fill music settings loaded."
            Else
                lblFillMusicStatus.Text = "The configured Fill Music drive is not currently available."
            End If
        End If

        ' Both buttons are enabled here, then UpdateFillMusicFolderState recalculates Open from
        ' whether the folder is available.
        If cmdOpenFillMusicFolder IsNot Nothing Then
            cmdOpenFillMusicFolder.Enabled = True
        End If

        If cmdBrowseFillMusicFolder IsNot Nothing Then
            cmdBrowseFillMusicFolder.Enabled = True
        End If

        UpdateFillMusicFolderState()
        UpdateFillMusicButtonState()
        UpdateLiveFillMusicStatus()
    End Sub

    ''' <summary>
    ''' Only "1", "True" or "Yes" (any case, trimmed) count as enabled. Any other value, including
    ''' an empty one, is false. For example, "yes" gives true and "0" gives false.
    ''' </summary>
    Private Function IsStoredFillMusicAutoStartEnabled() As Boolean
        Dim StoredValue As String = DatabaseHelper.GetSettingValue(FillMusicAutoStartSettingName).Trim()

        If String.Equals(StoredValue, "1", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If String.Equals(StoredValue, "True", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If String.Equals(StoredValue, "Yes", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The live checkbox wins once built, so unsaved clicks count. Before that, the stored value is
    ''' used.
    ''' </summary>
    Private Function IsFillMusicAutoStartEnabled() As Boolean
        If chkFillMusicAutoStart IsNot Nothing Then
            Return chkFillMusicAutoStart.Checked
        End If

        Return IsStoredFillMusicAutoStartEnabled()
    End Function

    ''' <summary>
    ''' Uses the same "1"/"True"/"Yes" rule as the auto-start setting, but reads the
    ''' pause-during-karaoke setting.
    ''' </summary>
    Private Function IsStoredPauseInterruptedFillMusicEnabled() As Boolean
        Dim StoredValue As String = DatabaseHelper.GetSettingValue(PauseInterruptedFillMusicSettingName).Trim()

        If String.Equals(StoredValue, "1", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If String.Equals(StoredValue, "True", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If String.Equals(StoredValue, "Yes", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return False
    End Function

    Private Function IsPauseInterruptedFillMusicEnabled() As Boolean
        If chkPauseInterruptedFillMusic IsNot Nothing Then
            Return chkPauseInterruptedFillMusic.Checked
        End If

        Return IsStoredPauseInterruptedFillMusicEnabled()
    End Function

    ''' <summary>
    ''' Intro fill can only be edited while auto-start is on. Disabling the box keeps its checked
    ''' value.
    ''' </summary>
    Private Sub UpdateFillMusicOptionDependencyState()
        UpdateHoldFillButton()
        UpdateKaraokeToFillVolumeThresholdEnabledState()

        If chkFillMusicIntroFill IsNot Nothing Then
            chkFillMusicIntroFill.Enabled = IsFillMusicAutoStartEnabled()
        End If
    End Sub

    ''' <summary>
    ''' The folder counts as available only when it is non-blank and exists. Open and Scan also stay
    ''' disabled while a scan is running.
    ''' </summary>
    Private Sub UpdateFillMusicFolderState()
        Dim CurrentFolder As String = ""

        If txtFillMusicFolder IsNot Nothing Then
            CurrentFolder = txtFillMusicFolder.Text.Trim()
        End If

        Dim FolderAvailable As Boolean =
        Not String.IsNullOrWhiteSpace(CurrentFolder) AndAlso
        Directory.Exists(CurrentFolder)

        If cmdOpenFillMusicFolder IsNot Nothing Then
            cmdOpenFillMusicFolder.Enabled = FolderAvailable AndAlso Not FillMusicFolderScanInProgress
        End If

        If cmdFillMusicScanFolderSongs IsNot Nothing Then
            cmdFillMusicScanFolderSongs.Enabled = FolderAvailable AndAlso Not FillMusicFolderScanInProgress
        End If

        UpdateFillMusicOptionDependencyState()

        Dim StatusText As String

        ' Status priority is scanning, then no folder, then ready, then unavailable. For example,
        ' auto-start on with intro fill off gives "Ready — Auto, stop at start".
        If FillMusicFolderScanInProgress Then
            StatusText = "Scanning Fill Music folder..."
        ElseIf String.IsNullOrWhiteSpace(CurrentFolder) Then
            StatusText = "Folder setup pending"
        ElseIf FolderAvailable Then
            Dim ModeText As String = If(IsFillMusicAutoStartEnabled(), "Auto", "Manual")
            Dim FillText As String = If(IsFillMusicIntroFillEnabled(), "fill intro", "stop at start")
            StatusText = "Ready — " & ModeText & ", " & FillText
        Else
            StatusText = "Folder unavailable"
        End If

        If lblFillMusicStatus IsNot Nothing Then
            lblFillMusicStatus.Text = StatusText
        End If

        If grpFillMusicSettings IsNot Nothing Then
            grpFillMusicSettings.Text = "Fill Music Settings — " & StatusText
        End If

        ' Runs last, so the track list and queue tool buttons see the updated folder and option
        ' state.
        RefreshFillMusicFolderTracks()
        UpdateQueueToolButtonStates()
    End Sub

    ''' <summary>
    ''' Collects every supported audio file in the folder and its subfolders, sorted by full path
    ''' ignoring case. A missing or blank folder gives an empty list. The final report gives the
    ''' exact total, because the walk only reports at multiples of 250.
    ''' </summary>
    Private Function GetFillMusicAudioFilesForScan(FolderPath As String,
                                       Optional FileCountProgress As IProgress(Of Integer) = Nothing) As List(Of String)
        Dim Results As New List(Of String)

        If String.IsNullOrWhiteSpace(FolderPath) OrElse Not Directory.Exists(FolderPath) Then
            Return Results
        End If

        AddFillMusicAudioFilesFromFolderForScan(FolderPath, Results, FileCountProgress)

        Results.Sort(StringComparer.OrdinalIgnoreCase)
        If FileCountProgress IsNot Nothing Then
            FileCountProgress.Report(Results.Count)
        End If

        Return Results
    End Function

    ''' <summary>
    ''' Walks depth-first: the files in this folder first, then each subfolder recursively,
    ''' appending to the shared list. Progress is reported at 250, 500 and so on. An exception while
    ''' listing a folder is swallowed, and files already added stay in the list.
    ''' </summary>
    Private Sub AddFillMusicAudioFilesFromFolderForScan(FolderPath As String,
                                        Results As List(Of String),
                                        Optional FileCountProgress As IProgress(Of Integer) = Nothing)
        If Results Is Nothing OrElse
           String.IsNullOrWhiteSpace(FolderPath) OrElse
           Not Directory.Exists(FolderPath) Then
            Return
        End If

        Try
            For Each FilePath As String In Directory.EnumerateFiles(FolderPath)
                If IsSupportedFillMusicAudioFile(FilePath) Then
                    Results.Add(FilePath)
                    If FileCountProgress IsNot Nothing AndAlso
                       Results.Count Mod 250 = 0 Then
                        FileCountProgress.Report(Results.Count)
                    End If
                End If
            Next
        Catch
        End Try

        ' A separate Try means that a failure while listing this folder's files does not skip its
        ' subfolders, and the reverse.
        Try
            For Each SubFolderPath As String In Directory.EnumerateDirectories(FolderPath)
                AddFillMusicAudioFilesFromFolderForScan(SubFolderPath, Results, FileCountProgress)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the scan dialog without showing it. The status label, detail label and progress bar
    ''' are handed back through ByRef so the caller can update them during the scan. ControlBox is
    ''' off, so the dialog has no close button.
    ''' </summary>
    Private Function CreateFillMusicScanProgressDialog(ByRef StatusLabel As Label,
      ByRef DetailLabel As Label,
      ByRef ScanProgressBar As ProgressBar) As Form
        Dim ProgressForm As New Form() With {
            .Text = "Scanning Fill Music",
            .StartPosition = FormStartPosition.CenterScreen,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MinimizeBox = False,
            .MaximizeBox = False,
            .ShowInTaskbar = False,
            .ControlBox = False,
            .ClientSize = New Size(560, 175),
            .Font = New Font("Arial Narrow", 12.5F, FontStyle.Regular)
        }

        Dim Layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(18),
            .Margin = New Padding(0)
        }

        Layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        Layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        Layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        StatusLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "Preparing Fill Music scan...",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 14.0F, FontStyle.Bold),
            .AutoEllipsis = True,
            .Margin = New Padding(0)
        }

        DetailLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "",
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0, 0, 0, 4)
        }

        ' Starts as a marquee because the total is unknown. The 0–100 range applies if the caller
        ' switches to a continuous style.
        ScanProgressBar = New ProgressBar() With {
            .Dock = DockStyle.Fill,
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Marquee,
            .MarqueeAnimationSpeed = 30,
            .Margin = New Padding(0, 4, 0, 4)
        }

        Dim MessageLabel As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "Please wait. KaraPlayer is reading the folder and updating stored Fill Music details.",
            .TextAlign = ContentAlignment.TopLeft,
            .AutoEllipsis = True,
            .Font = New Font("Arial Narrow", 11, FontStyle.Italic),
            .Margin = New Padding(0, 8, 0, 0)
        }

        Layout.Controls.Add(StatusLabel, 0, 0)
        Layout.Controls.Add(DetailLabel, 0, 1)
        Layout.Controls.Add(ScanProgressBar, 0, 2)
        Layout.Controls.Add(MessageLabel, 0, 3)

        ProgressForm.Controls.Add(Layout)
        Try
            ' A styling failure is ignored, so the dialog is still returned and usable unstyled.
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(ProgressForm, KaraPlayerThemeArea.Management)
        Catch
        End Try

        Return ProgressForm
    End Function

    ''' <summary>
    ''' Lets the user pick a folder, starting from the current one if it exists. The previous
    ''' settings are read before saving, because the save replaces them. They are used to tell
    ''' whether the new choice is the same folder moved to another drive.
    ''' </summary>
    Private Sub cmdBrowseFillMusicFolder_Click(sender As Object, e As EventArgs)
        Using FolderDialog As New FolderBrowserDialog()
            FolderDialog.Description = "Choose the folder containing background/fill music."
            FolderDialog.ShowNewFolderButton = True

            If txtFillMusicFolder IsNot Nothing AndAlso Directory.Exists(txtFillMusicFolder.Text) Then
                FolderDialog.SelectedPath = txtFillMusicFolder.Text
            End If

            If FolderDialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim PreviousStoredFolder As String = DatabaseHelper.GetSettingValue(FillMusicFolderSettingName).Trim()
            Dim PreviousLibraryKey As String = DatabaseHelper.GetSettingValue(FillMusicFolderLibraryKeySettingName).Trim()
            Dim PreviousRelativePath As String = DatabaseHelper.GetSettingValue(FillMusicFolderRelativePathSettingName).Trim()
            Dim SelectedFolder As String = Path.GetFullPath(FolderDialog.SelectedPath)
            Dim NewLibraryKey As String = ""
            Dim NewRelativePath As String = ""
            Dim CreatedReference As Boolean = LibraryMarkerHelper.TryCreateMarkedPathReference(
            SelectedFolder, NewLibraryKey, NewRelativePath)
            Dim SameRelativePathOnSameLibrary As Boolean = False

            ' Same library key and relative path means the same folder reached through a different
            ' root.
            If CreatedReference AndAlso
               Not String.IsNullOrWhiteSpace(PreviousLibraryKey) AndAlso
               Not String.IsNullOrWhiteSpace(PreviousRelativePath) Then

                SameRelativePathOnSameLibrary = String.Equals(PreviousLibraryKey, NewLibraryKey, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(PreviousRelativePath, NewRelativePath, StringComparison.OrdinalIgnoreCase)

            ElseIf CreatedReference AndAlso
           String.IsNullOrWhiteSpace(PreviousLibraryKey) AndAlso
           Not String.IsNullOrWhiteSpace(PreviousStoredFolder) AndAlso
           Not Directory.Exists(PreviousStoredFolder) Then

                ' No key was saved and the old path is gone: the old path's drive-relative part is
                ' compared with the new relative path.
                Dim PreviousLegacyRelativePath As String = ""
                If LibraryMarkerHelper.TryGetDriveRelativePath(PreviousStoredFolder, PreviousLegacyRelativePath) Then
                    SameRelativePathOnSameLibrary = String.Equals(PreviousLegacyRelativePath, NewRelativePath, StringComparison.OrdinalIgnoreCase)
                End If

            End If

            ' Track paths are rebased only for a folder recognised as moved. Picking a different
            ' folder leaves them alone.
            If SameRelativePathOnSameLibrary Then
                RebaseFillMusicTrackDriveIfRequired(PreviousStoredFolder, SelectedFolder)
            End If


            txtFillMusicFolder.Text = SelectedFolder
            SaveFillMusicFolderReference(SelectedFolder)
            UpdateFillMusicFolderState()
        End Using
    End Sub

    ''' <summary>
    ''' Opens the configured folder through the shell. If it is blank or missing, the folder state
    ''' is refreshed first so the buttons and status match, then a warning is shown.
    ''' </summary>
    Private Sub cmdOpenFillMusicFolder_Click(sender As Object, e As EventArgs)
        Dim FolderPath As String = ""

        If txtFillMusicFolder IsNot Nothing Then
            FolderPath = txtFillMusicFolder.Text.Trim()
        End If

        If String.IsNullOrWhiteSpace(FolderPath) OrElse Not Directory.Exists(FolderPath) Then
            UpdateFillMusicFolderState()

            frmKaraPlayerDialog.ShowWarning(
            Me,
            "Fill Music Folder Missing",
            "The configured fill-music folder cannot be found.",
            "OK")

            Return
        End If

        Try
            ' With UseShellExecute set, a folder path is opened by the shell's default handler
            ' instead of being run as a program.
            StartInShell(New ProcessStartInfo() With {
                .FileName = FolderPath,
                .UseShellExecute = True
            })
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(
            Me,
            "Open Folder Error",
            "The fill-music folder could not be opened." & Environment.NewLine &
            Environment.NewLine & ex.Message,
            "OK")
        End Try
    End Sub

End Class

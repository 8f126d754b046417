' Builds the presenter form's Library tab in code and wires the settings controls it hosts.
' BuildLibraryTabLayout runs once and replaces the tab's controls with a three-row grid holding
' the active-drive group and the downloaded-songs intake group. The filename-format picker saves a
' format key to the settings database on each change. It also shows a live preview by parsing a
' sample filename with that key. BuildKaraokeToFillThresholdPanel returns a separate slider panel
' for the caller to place: the slider updates KaraokeAudioBoundaryThreshold and its stored
' percentage at once, but waits on a restartable timer before refreshing the boundary. Handlers
' are attached only after each control's starting value is set, so building the UI writes no
' settings.
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Returns a new one-row panel holding the slider, its percent label and a help label. Each
    ''' call replaces the pnl, trk and lbl fields with fresh controls, so the caller must place the
    ''' returned panel. Pass loadSettings False when KaraokeAudioBoundaryThreshold already holds the
    ''' wanted value.
    ''' </summary>
    Private Function BuildKaraokeToFillThresholdPanel(Optional loadSettings As Boolean = True) As TableLayoutPanel

        If loadSettings Then LoadKaraokeToFillVolumeThresholdSetting()

        ' The threshold is kept as a fraction and shown as a whole percent, so 0.35 becomes
        ' CInt(35.0) = 35. CInt rounds half to even, so 0.125 gives 12, not 13.
        Dim ThresholdPercent As Integer = CInt(KaraokeAudioBoundaryThreshold * 100)

        pnlKaraokeToFillVolumeThreshold = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0, 6, 0, 0)
        }

        ' Fixed widths for the label, slider, value and help text. The fifth, percent-sized column
        ' takes the leftover width and holds no control, which keeps the four controls packed to
        ' the left.
        pnlKaraokeToFillVolumeThreshold.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        pnlKaraokeToFillVolumeThreshold.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200))
        pnlKaraokeToFillVolumeThreshold.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 38))
        pnlKaraokeToFillVolumeThreshold.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        pnlKaraokeToFillVolumeThreshold.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblThreshold As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Fill start threshold:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        ' The initializer sets Minimum and Maximum before Value, so Value is checked against the
        ' final range. A stored percentage outside that range makes the TrackBar throw when Value
        ' is assigned.
        trkKaraokeToFillVolumeThreshold = New TrackBar With {
            .Dock = DockStyle.Fill,
            .Minimum = MinimumKaraokeToFillVolumeThresholdPercent,
            .Maximum = MaximumKaraokeToFillVolumeThresholdPercent,
            .SmallChange = 1,
            .LargeChange = 2,
            .TickFrequency = 1,
            .Value = ThresholdPercent,
            .Margin = New Padding(0, 0, 4, 0)
        }

        lblKaraokeToFillVolumeThresholdValue = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = $"{ThresholdPercent}%",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11, FontStyle.Regular),
            .Margin = New Padding(0)
        }

        Dim lblThresholdHelp As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Higher starts earlier.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 10.5!, FontStyle.Regular),
            .Margin = New Padding(4, 0, 0, 0)
        }

        ' Wired after Value is set so the initial assignment does not fire the handler, which
        ' would save the setting and start a boundary refresh while the panel is still being
        ' built.
        AddHandler trkKaraokeToFillVolumeThreshold.ValueChanged, AddressOf trkKaraokeToFillVolumeThreshold_ValueChanged

        pnlKaraokeToFillVolumeThreshold.Controls.Add(lblThreshold, 0, 0)
        pnlKaraokeToFillVolumeThreshold.Controls.Add(trkKaraokeToFillVolumeThreshold, 1, 0)
        pnlKaraokeToFillVolumeThreshold.Controls.Add(lblKaraokeToFillVolumeThresholdValue, 2, 0)
        pnlKaraokeToFillVolumeThreshold.Controls.Add(lblThresholdHelp, 3, 0)

        BuildKaraokeToFillThresholdPanel = pnlKaraokeToFillVolumeThreshold

    End Function

    ''' <summary>
    ''' Applies a slider move at once to the in-memory threshold, the value label and the stored
    ''' setting, then defers the boundary refresh to the timer. Moving to 30, for example, sets the
    ''' threshold to 0.3, shows "30%" and saves "30".
    ''' </summary>
    Private Sub trkKaraokeToFillVolumeThreshold_ValueChanged(sender As Object, e As EventArgs)

        ' Returns quietly if the slider field has not been assigned.
        If trkKaraokeToFillVolumeThreshold Is Nothing Then Exit Sub

        Dim PercentValue As Integer = trkKaraokeToFillVolumeThreshold.Value

        KaraokeAudioBoundaryThreshold = CSng(PercentValue / 100.0)

        If lblKaraokeToFillVolumeThresholdValue IsNot Nothing Then lblKaraokeToFillVolumeThresholdValue.Text = $"{PercentValue}%"

        ' Stored as a whole-percent string, the same unit the slider uses, not the fraction held
        ' in memory.
        DatabaseHelper.SaveSettingValue(KaraokeToFillVolumeThresholdSettingName, PercentValue.ToString())

        ' Stopping before starting restarts the countdown. Dragging through several values
        ' therefore triggers only one refresh, after the slider has stayed still for the timer's
        ' interval.
        tmrKaraokeBoundaryThresholdRefresh.Stop()
        tmrKaraokeBoundaryThresholdRefresh.Start()

    End Sub

    Private Sub tmrKaraokeBoundaryThresholdRefresh_Tick(sender As Object, e As EventArgs) Handles tmrKaraokeBoundaryThresholdRefresh.Tick

        ' Stopped first so the refresh runs once per burst of slider changes instead of repeating
        ' every interval.
        tmrKaraokeBoundaryThresholdRefresh.Stop()

        RefreshCurrentKaraokeAudioBoundaryForThresholdChange()

    End Sub

    ''' <summary>
    ''' Enables the threshold controls only while fill music auto-start is on. Does nothing before
    ''' the panel has been built.
    ''' </summary>
    Private Sub UpdateKaraokeToFillVolumeThresholdEnabledState()

        If pnlKaraokeToFillVolumeThreshold Is Nothing Then Exit Sub

        pnlKaraokeToFillVolumeThreshold.Enabled = IsFillMusicAutoStartEnabled()

    End Sub

#Region "Library Tab Build"

    Private Sub BuildLibraryTabLayout()

        ' The flag is set before any control is built, so later calls return at once even if this
        ' first build did not finish.
        If LibraryTabLayoutBuilt Then Return

        LibraryTabLayoutBuilt = True

        ' Layout is suspended while the tab's existing controls are cleared and the new grid is
        ' added. It is then resumed with a forced layout pass so the docked children are sized
        ' together once.
        tabLibrary.SuspendLayout()
        tabLibrary.Controls.Clear()

        tabLibrary.Padding = New Padding(10)

        Dim pnlLibraryMain As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' Rows of 330 and 200 pixels hold the two group boxes. The third, percent-sized row takes
        ' the rest of the tab height and holds no control.
        pnlLibraryMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 330))
        pnlLibraryMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 200))
        pnlLibraryMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim grpActiveDrive As GroupBox = BuildActiveLibraryDrivePanel()
        Dim grpDownloadedSongs As GroupBox = BuildDownloadedSongsFolderPanel()

        pnlLibraryMain.Controls.Add(grpActiveDrive, 0, 0)
        pnlLibraryMain.Controls.Add(grpDownloadedSongs, 0, 1)

        tabLibrary.Controls.Add(pnlLibraryMain)

        ' Styling runs after the controls are added so it reaches every control in the new tree.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabLibrary, KaraPlayerThemeArea.Management)

        tabLibrary.ResumeLayout(True)

    End Sub

    ''' <summary>
    ''' Builds the active-drive group on six fixed-height rows (46, 46, 34, 34, 34 and 72, totalling
    ''' 266 pixels). The folder text box, browse button, status and count labels and the scan
    ''' buttons are existing form fields that are only re-docked and set up here. The format picker,
    ''' its preview label and the zip check box are created new on each call.
    ''' </summary>
    Private Function BuildActiveLibraryDrivePanel() As GroupBox

        Dim grp As New GroupBox() With {
            .Text = "Active Library Drive"
        }

        grp.Dock = DockStyle.Fill
        grp.Padding = New Padding(10)
        grp.Margin = New Padding(0, 0, 0, 8)

        Dim pnlContent As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        pnlContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        pnlContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        pnlContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        pnlContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        pnlContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        pnlContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))

        Dim pnlLibraryFolderPath As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        pnlLibraryFolderPath.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        pnlLibraryFolderPath.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        pnlLibraryFolderPath.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 235))

        Dim lblLibraryFolder As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Karaoke folder:",
            .TextAlign = ContentAlignment.MiddleLeft
        }

        txtLibraryFolder.Dock = DockStyle.Fill
        txtLibraryFolder.Margin = New Padding(0, 5, 8, 5)
        ' ReadOnly, so the user cannot type a path into the box.
        txtLibraryFolder.ReadOnly = True

        PrepareLibraryTabButton(cmdBrowseLibraryFolder, "Choose Karaoke Folder", 225, 42)

        pnlLibraryFolderPath.Controls.Add(lblLibraryFolder, 0, 0)
        pnlLibraryFolderPath.Controls.Add(txtLibraryFolder, 1, 0)
        pnlLibraryFolderPath.Controls.Add(cmdBrowseLibraryFolder, 2, 0)

        Dim pnlLibraryFilenameFormat As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        pnlLibraryFilenameFormat.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        pnlLibraryFilenameFormat.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 330))
        pnlLibraryFilenameFormat.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblLibraryFilenameFormat As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Filename format:",
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' DropDownList style limits the user to the listed formats, so the selection is always one
        ' of the added entries or nothing.
        cboLibraryFilenameFormat = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 5, 8, 5)
        }

        ' Created before the picker is populated, because PopulateLibraryFilenameFormatPicker ends
        ' by updating this label and that update does nothing while the label is Nothing.
        lblLibraryFilenameFormatPreview = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 10.5!, FontStyle.Regular),
            .Margin = New Padding(0, 0, 0, 0)
        }

        ' Populating and restoring the stored format happen before the handler is attached, so
        ' restoring the saved choice does not save it again. The populate step refreshes the
        ' preview itself for that reason.
        PopulateLibraryFilenameFormatPicker()
        AddHandler cboLibraryFilenameFormat.SelectedIndexChanged, AddressOf cboLibraryFilenameFormat_SelectedIndexChanged

        pnlLibraryFilenameFormat.Controls.Add(lblLibraryFilenameFormat, 0, 0)
        pnlLibraryFilenameFormat.Controls.Add(cboLibraryFilenameFormat, 1, 0)
        pnlLibraryFilenameFormat.Controls.Add(lblLibraryFilenameFormatPreview, 2, 0)

        ' The 145-pixel left margin matches the label column width of the two rows above, lining
        ' the check box up with the text box and picker.
        chkLibraryIncludeZipMp3GFiles = New CheckBox() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Include zipped MP3+G files during library scans",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11.5!, FontStyle.Regular),
            .Checked = LibraryScanSettings.DefaultIncludeZipMp3GFiles(),
            .Margin = New Padding(145, 0, 0, 0)
        }

        ' Attached after Checked receives its default so the initial value does not raise the
        ' handler.
        AddHandler chkLibraryIncludeZipMp3GFiles.CheckedChanged, AddressOf chkLibraryIncludeZipMp3GFiles_CheckedChanged

        lblScanStatus.Dock = DockStyle.Fill
        lblScanStatus.AutoSize = False
        lblScanStatus.TextAlign = ContentAlignment.MiddleLeft

        lblTrackCount.Dock = DockStyle.Fill
        lblTrackCount.AutoSize = False
        lblTrackCount.TextAlign = ContentAlignment.MiddleLeft

        ' Buttons flow left to right without wrapping. AutoScroll adds a scroll bar when the group
        ' is narrower than the buttons.
        Dim pnlThemeSwitchLibraryTab As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(0, 6, 0, 4),
            .Margin = New Padding(0)
        }

        PrepareLibraryTabButton(cmdScanLibrary, "Quick Scan", 175, 55)
        PrepareLibraryTabButton(cmdValidateLibrary, "Validate Active Drive", 195, 55)

        pnlThemeSwitchLibraryTab.Controls.Add(cmdScanLibrary)
        pnlThemeSwitchLibraryTab.Controls.Add(cmdValidateLibrary)
        ' AddIntensiveScanButton receives the same flow panel, so whatever it adds follows the two
        ' scan buttons in the row.
        AddIntensiveScanButton(pnlThemeSwitchLibraryTab)

        pnlContent.Controls.Add(pnlLibraryFolderPath, 0, 0)
        pnlContent.Controls.Add(pnlLibraryFilenameFormat, 0, 1)
        pnlContent.Controls.Add(chkLibraryIncludeZipMp3GFiles, 0, 2)
        pnlContent.Controls.Add(lblScanStatus, 0, 3)
        pnlContent.Controls.Add(lblTrackCount, 0, 4)
        pnlContent.Controls.Add(pnlThemeSwitchLibraryTab, 0, 5)

        grp.Controls.Add(pnlContent)

        Return grp

    End Function

    ''' <summary>
    ''' Fills the picker with nine formats, each pairing the text the user sees with the FormatKey
    ''' that is stored and passed to the parser. It then restores the stored key and shows its
    ''' preview. A stored key that matches no entry falls back to the first entry, so renaming a
    ''' FormatKey changes what existing settings select.
    ''' </summary>
    Private Sub PopulateLibraryFilenameFormatPicker()

        If cboLibraryFilenameFormat Is Nothing Then Exit Sub

        ' Cleared first so a repeated call does not duplicate the entries.
        cboLibraryFilenameFormat.Items.Clear()

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Disc - Artist - Title",
            .FormatKey = "DiscArtistTitle"
        })

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Disc_Track - Artist - Title",
            .FormatKey = "DiscTrackArtistTitle"
        })

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Disc-Track - Artist - Title",
            .FormatKey = "DiscHyphenTrackArtistTitle"
        })

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Disc - Track - Artist - Title",
            .FormatKey = "DiscTrackSeparateArtistTitle"
        })

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Artist - Title",
            .FormatKey = "ArtistTitle"
        })

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Title - Artist",
            .FormatKey = "TitleArtist"
        })

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Disc - Title - Artist",
            .FormatKey = "DiscTitleArtist"
        })

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Artist - Title - Disc",
            .FormatKey = "ArtistTitleDisc"
        })

        cboLibraryFilenameFormat.Items.Add(New LibraryFilenameFormatListItem() With {
            .DisplayText = "Title - Artist - Disc",
            .FormatKey = "TitleArtistDisc"
        })

        ' The stored value is trimmed, and a blank one means the default key DiscArtistTitle,
        ' which is also the first entry added above.
        Dim SelectedFormat As String = DatabaseHelper.GetSettingValue(LibraryFilenameFormatSettingName).Trim()

        If String.IsNullOrWhiteSpace(SelectedFormat) Then SelectedFormat = "DiscArtistTitle"

        SetLibraryFilenameFormatSelection(SelectedFormat)

        UpdateLibraryFilenameFormatPreview()

    End Sub

    ''' <summary>
    ''' Returns the trimmed key of the chosen entry. It falls back to DiscArtistTitle when the
    ''' picker is missing, nothing is selected or the key is blank, so callers never get an empty
    ''' key.
    ''' </summary>
    Private Function GetSelectedLibraryFilenameFormat() As String

        If cboLibraryFilenameFormat Is Nothing Then Return "DiscArtistTitle"

        Dim SelectedItem = TryCast(cboLibraryFilenameFormat.SelectedItem, LibraryFilenameFormatListItem)

        If SelectedItem Is Nothing Then Return "DiscArtistTitle"
        If String.IsNullOrWhiteSpace(SelectedItem.FormatKey) Then Return "DiscArtistTitle"

        Return SelectedItem.FormatKey.Trim()

    End Function

    ''' <summary>
    ''' Mirrors GetSelectedLibraryFilenameFormat for the shown text, with the same fallbacks ending
    ''' at the default entry's label.
    ''' </summary>
    Private Function GetSelectedLibraryFilenameFormatDisplayText() As String

        If cboLibraryFilenameFormat Is Nothing Then Return "Disc - Artist - Title"

        Dim SelectedItem = TryCast(cboLibraryFilenameFormat.SelectedItem, LibraryFilenameFormatListItem)

        If SelectedItem Is Nothing Then Return "Disc - Artist - Title"
        If String.IsNullOrWhiteSpace(SelectedItem.DisplayText) Then Return "Disc - Artist - Title"

        Return SelectedItem.DisplayText.Trim()

    End Function

    ''' <summary>
    ''' Selects the entry whose key matches FormatKey ignoring case, so a stored "discartisttitle"
    ''' still selects the first entry. Nothing or blank means DiscArtistTitle, and an unknown key
    ''' selects index 0 when the list has entries. Once the change handler is attached, a selection
    ''' made here also saves the key.
    ''' </summary>
    Private Sub SetLibraryFilenameFormatSelection(FormatKey As String)

        If cboLibraryFilenameFormat Is Nothing Then Exit Sub

        Dim WantedFormatKey As String = If(FormatKey, "").Trim()

        If String.IsNullOrWhiteSpace(WantedFormatKey) Then WantedFormatKey = "DiscArtistTitle"

        For Each Item In cboLibraryFilenameFormat.Items

            Dim ListItem = TryCast(Item, LibraryFilenameFormatListItem)

            ' Skips any item that is not a LibraryFilenameFormatListItem.
            If ListItem Is Nothing Then Continue For

            If String.Equals(ListItem.FormatKey, WantedFormatKey, StringComparison.OrdinalIgnoreCase) Then
                cboLibraryFilenameFormat.SelectedItem = ListItem
                Exit Sub
            End If

        Next

        If cboLibraryFilenameFormat.Items.Count > 0 Then cboLibraryFilenameFormat.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Each user choice is saved immediately, then the preview is redrawn for the new key.
    ''' </summary>
    Private Sub cboLibraryFilenameFormat_SelectedIndexChanged(sender As Object, e As EventArgs)

        Dim SelectedFormat As String = GetSelectedLibraryFilenameFormat()

        DatabaseHelper.SaveSettingValue(LibraryFilenameFormatSettingName, SelectedFormat)

        UpdateLibraryFilenameFormatPreview()

    End Sub

    ''' <summary>
    ''' Picks a sample filename laid out in the selected format and parses it with the same key
    ''' through TrackLibraryHelper.ParseTrackFilename. The label then shows the disc, artist and
    ''' title the parser returns for that layout, not a fixed description of it.
    ''' </summary>
    Private Sub UpdateLibraryFilenameFormatPreview()

        If lblLibraryFilenameFormatPreview Is Nothing Then Exit Sub

        Dim SelectedFormat As String = GetSelectedLibraryFilenameFormat()

        Dim SampleFilename As String = ""

        ' Key matching ignores case, as it does in SetLibraryFilenameFormatSelection.
        If String.Equals(SelectedFormat, "ArtistTitle", StringComparison.OrdinalIgnoreCase) Then
            SampleFilename = "Queen - Don't Stop Me Now.mp3"
        ElseIf String.Equals(SelectedFormat, "TitleArtist", StringComparison.OrdinalIgnoreCase) Then
            SampleFilename = "Don't Stop Me Now - Queen.mp3"
        ElseIf String.Equals(SelectedFormat, "DiscTrackArtistTitle", StringComparison.OrdinalIgnoreCase) Then
            SampleFilename = "SF123_01 - Queen - Don't Stop Me Now.mp3"
        ElseIf String.Equals(SelectedFormat, "DiscHyphenTrackArtistTitle", StringComparison.OrdinalIgnoreCase) Then
            SampleFilename = "SF123-01 - Queen - Don't Stop Me Now.mp3"
        ElseIf String.Equals(SelectedFormat, "DiscTrackSeparateArtistTitle", StringComparison.OrdinalIgnoreCase) Then
            SampleFilename = "SF123 - 01 - Queen - Don't Stop Me Now.mp3"
        ElseIf String.Equals(SelectedFormat, "DiscTitleArtist", StringComparison.OrdinalIgnoreCase) Then
            SampleFilename = "SF123 - Don't Stop Me Now - Queen.mp3"
        ElseIf String.Equals(SelectedFormat, "ArtistTitleDisc", StringComparison.OrdinalIgnoreCase) Then
            SampleFilename = "Queen - Don't Stop Me Now - SF123.mp3"
        ElseIf String.Equals(SelectedFormat, "TitleArtistDisc", StringComparison.OrdinalIgnoreCase) Then
            SampleFilename = "Don't Stop Me Now - Queen - SF123.mp3"
        Else
            ' DiscArtistTitle and any unrecognised key land here, matching the default used
            ' throughout this file.
            SampleFilename = "SF123 - Queen - Don't Stop Me Now.mp3"
        End If

        Dim PreviewDisc As String = ""
        Dim PreviewArtist As String = ""
        Dim PreviewTitle As String = ""

        ' ParseTrackFilename fills the three Preview variables through its arguments. Any part it
        ' leaves empty or whitespace is shown as "(blank)" in the label below.
        Call TrackLibraryHelper.ParseTrackFilename(SampleFilename, PreviewDisc, PreviewArtist, PreviewTitle, SelectedFormat)

        lblLibraryFilenameFormatPreview.Text =
            "Preview: Disc=" & If(String.IsNullOrWhiteSpace(PreviewDisc), "(blank)", PreviewDisc) &
            " | Artist=" & If(String.IsNullOrWhiteSpace(PreviewArtist), "(blank)", PreviewArtist) &
            " | Title=" & If(String.IsNullOrWhiteSpace(PreviewTitle), "(blank)", PreviewTitle)

    End Sub

    ''' <summary>
    ''' Builds the intake-folder group: an instruction row, the read-only folder path with browse
    ''' and open buttons, a full-width import button and a status line. The five fixed rows total
    ''' 164 pixels, inside the 200-pixel row this group gets. The open and import buttons start
    ''' disabled, and this method never enables them.
    ''' </summary>
    Private Function BuildDownloadedSongsFolderPanel() As GroupBox

        Dim grp As New GroupBox() With {.Text = "Downloaded Songs Intake Folder"}
        grp.Dock = DockStyle.Fill
        grp.Padding = New Padding(8)
        grp.Margin = New Padding(0, 0, 0, 8)

        Dim pnlDownloadedSongs As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 5,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The first column stretches to fit the path text box, and the two fixed columns hold the
        ' browse and open buttons. Full-width rows span all three columns.
        pnlDownloadedSongs.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        pnlDownloadedSongs.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        pnlDownloadedSongs.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 155))
        pnlDownloadedSongs.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        pnlDownloadedSongs.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        pnlDownloadedSongs.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        pnlDownloadedSongs.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        pnlDownloadedSongs.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))

        'Top label
        Dim lblInstruction As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Choose the folder where newly purchased supplier files are downloaded.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11, FontStyle.Regular),
            .Margin = New Padding(0)
        }
        pnlDownloadedSongs.Controls.Add(lblInstruction, 0, 0)
        pnlDownloadedSongs.SetColumnSpan(lblInstruction, 3)

        'Middle row: textbox
        txtDownloadedSongsFolder = New TextBox() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .Font = New Font("Arial Narrow", 11, FontStyle.Regular),
            .Margin = New Padding(0, 5, 8, 5)
        }
        pnlDownloadedSongs.Controls.Add(txtDownloadedSongsFolder, 0, 1)

        cmdBrowseDownloadedSongsFolder = New Button() With {
            .Text = "Browse.",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Arial Narrow", 11.5!, FontStyle.Regular),
            .Margin = New Padding(0, 4, 8, 4)
        }

        cmdOpenDownloadedSongsFolder = New Button() With {
            .Text = "Open Folder",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Arial Narrow", 11.5!, FontStyle.Regular),
            .Margin = New Padding(0, 4, 0, 4),
            .Enabled = False
        }

        pnlDownloadedSongs.Controls.Add(cmdBrowseDownloadedSongsFolder, 1, 1)
        pnlDownloadedSongs.Controls.Add(cmdOpenDownloadedSongsFolder, 2, 1)

        'Import button
        cmdImportDownloadedSongs = New Button() With {
            .Text = "Import Downloaded Songs",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Enabled = False,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0, 5, 0, 5)
        }
        pnlDownloadedSongs.Controls.Add(cmdImportDownloadedSongs, 0, 2)
        pnlDownloadedSongs.SetColumnSpan(cmdImportDownloadedSongs, 3)

        lblDownloadedSongsStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Folder setup pending",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 10.5!, FontStyle.Regular),
            .Margin = New Padding(0)
        }
        pnlDownloadedSongs.Controls.Add(lblDownloadedSongsStatus, 0, 3)
        pnlDownloadedSongs.SetColumnSpan(lblDownloadedSongsStatus, 3)

        ' Starts hidden at 0 with a 0 to 100 range, so any value set later reads directly as a
        ' percentage.
        prgDownloadedSongsImport = New ProgressBar() With {
            .Dock = DockStyle.Fill,
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous,
            .Visible = False,
            .Margin = New Padding(0, 2, 0, 0)
        }

        pnlDownloadedSongs.Controls.Add(prgDownloadedSongsImport, 0, 4)
        pnlDownloadedSongs.SetColumnSpan(prgDownloadedSongsImport, 3)

        ' Click handlers are attached to the buttons just created, so each build wires its own new
        ' instances.
        AddHandler cmdBrowseDownloadedSongsFolder.Click, AddressOf cmdBrowseDownloadedSongsFolder_Click
        AddHandler cmdOpenDownloadedSongsFolder.Click, AddressOf cmdOpenDownloadedSongsFolder_Click
        AddHandler cmdImportDownloadedSongs.Click, AddressOf cmdImportDownloadedSongs_Click

        grp.Controls.Add(pnlDownloadedSongs)

        Return grp

    End Function

#End Region

End Class

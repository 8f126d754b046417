' Builds the Audio Output Settings panel on the Settings tab and handles its device choices, and
' also arranges and scales every panel on that tab. The build step creates the controls and fills
' both device lists from the NAudio wave-out devices. It then restores the saved device keys
' through DatabaseHelper and stacks the tab's panels into two columns. Device choices are stored
' as keys rather than list positions, and a saved key is matched back to the current device list
' by exact key, then by device name, then by a fallback entry. The tab's layout is scaled from
' size baselines that are captured once per control and reapplied from those same values on each
' resize of tabSettings. The Apply button saves the keys and volumes and can also switch audio
' that is already live.
Imports Microsoft.VisualBasic.FileIO
Imports QRCoder
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Net.Http
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports WMPLib

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    'Class Subs
    Private Sub BuildAudioOutputSettingsPanelOnSettingsTab()

        If AudioOutputSettingsPanelBuilt Then
            Exit Sub
        End If

        AudioOutputSettingsPanelBuilt = True

        If tabSettings Is Nothing Then
            Exit Sub
        End If

        tabSettings.AutoScroll = True

        ApplySettingsTabAppearance()

        ' Cleared on every build. The matching checkbox below starts unchecked, hidden and
        ' disabled, so nothing on this panel can turn it back on.
        ShowFillMusic30SecondButton = False

        ' Volume settings are loaded before the two BuildPlaybackVolumeRow calls further down
        ' create the volume rows.
        LoadPlaybackVolumeSettings()

        ' The location is only a starting point, because ShiftSettingsPanelsForAudioOutput later
        ' moves the panel into the left column. The Name is how that method finds the panel with
        ' Controls.Find, so renaming it would leave the panel unplaced.
        Dim Panel As New GroupBox With {
            .Name = "grpAudioOutputSettings",
            .Text = "Audio Output Settings",
            .Location = New Point(8, 155),
            .Size = New Size(GetSettingsPanelPreferredWidth(), 335),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
            .Padding = New Padding(14, 18, 14, 14),
            .Margin = New Padding(8),
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        }

        Dim MainLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 7,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' Fixed row heights are 40, 40, 52, 52 and 44, which is 228 px in total. The 0 px row
        ' holds the hidden checkbox, and the status label takes whatever height the group box has
        ' left. These Absolute values become the row baselines that are rescaled on resize.
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        ' Even this 0 px row ends up at least 1 px tall after scaling, because
        ' ScaleSettingsTabHeight is called with a minimum of 1 for Absolute rows.
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 0.0F))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        'Row 0: Karaoke device selection
        Dim KaraokeDeviceLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' Columns are a 150 px label, a 460 px combo and a filler column. The combo keeps its
        ' scaled fixed width instead of stretching across the whole panel.
        KaraokeDeviceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        KaraokeDeviceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 460.0F))
        KaraokeDeviceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        Dim KaraokeDeviceLabel As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Karaoke output:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        ' Kept in a form field because the refresh, load, save and test methods read it later.
        ' DropDownList means only listed items can be chosen, so a selected key always comes from
        ' an AudioOutputDeviceListItem.
        cboKaraokeAudioOutputDevice = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 4, 0, 4)
        }

        KaraokeDeviceLayout.Controls.Add(KaraokeDeviceLabel, 0, 0)
        KaraokeDeviceLayout.Controls.Add(cboKaraokeAudioOutputDevice, 1, 0)

        'Row 1: Fill music device selection
        Dim FillMusicDeviceLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        FillMusicDeviceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        FillMusicDeviceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 460.0F))
        FillMusicDeviceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        Dim FillMusicDeviceLabel As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Fill music output:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        ' Built the same way as the karaoke combo. Its list also gets a "Same as karaoke output"
        ' entry, which makes it follow the karaoke choice.
        cboFillMusicAudioOutputDevice = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 4, 0, 4)
        }

        FillMusicDeviceLayout.Controls.Add(FillMusicDeviceLabel, 0, 0)
        FillMusicDeviceLayout.Controls.Add(cboFillMusicAudioOutputDevice, 1, 0)

        'Row 2: Karaoke output volume
        'Row 3: Fill music output volume

        'Row 4: Buttons
        Dim ButtonsFlow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }

        ' WrapContents is False, so the three buttons stay on one row. Their widths plus right
        ' margins come to 180+12+170+12+180+12 = 566 px before scaling.
        cmdApplyAudioOutputSettings = New Button() With {
            .Text = "Apply Audio Settings",
            .Width = 180,
            .Height = 36,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 0, 12, 0)
        }

        cmdTestKaraokeAudioOutput = New Button() With {
            .Text = "Test Karaoke Output",
            .Width = 170,
            .Height = 36,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 0, 12, 0)
        }

        cmdTestFillMusicAudioOutput = New Button() With {
            .Text = "Test Fill Music Output",
            .Width = 180,
            .Height = 36,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 0, 12, 0)
        }

        ' The handlers are attached only here, behind the built flag, so each click runs its
        ' handler once.
        AddHandler cmdApplyAudioOutputSettings.Click, AddressOf cmdApplyAudioOutputSettings_Click
        AddHandler cmdTestKaraokeAudioOutput.Click, AddressOf cmdTestKaraokeAudioOutput_Click
        AddHandler cmdTestFillMusicAudioOutput.Click, AddressOf cmdTestFillMusicAudioOutput_Click

        ButtonsFlow.Controls.Add(cmdApplyAudioOutputSettings)
        ButtonsFlow.Controls.Add(cmdTestKaraokeAudioOutput)
        ButtonsFlow.Controls.Add(cmdTestFillMusicAudioOutput)

        chkSettingsShowFillMusic30SecondButton = New CheckBox() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Temporary testing: show Fill Music 30s button",
            .Checked = False,
            .Visible = False,
            .Enabled = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 2, 0, 2)
        }

        ' The checkbox is created disabled and invisible in a 0 px row, so its handler only runs
        ' if code elsewhere changes Checked.
        AddHandler chkSettingsShowFillMusic30SecondButton.CheckedChanged, AddressOf chkSettingsShowFillMusic30SecondButton_CheckedChanged

        'Row 5: Status
        lblAudioOutputSettingsStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11.5F, FontStyle.Regular),
            .Padding = New Padding(0, 2, 0, 2),
            .Margin = New Padding(0)
        }

        ' Each control is placed in column 0 at the row whose RowStyle was added in the same order
        ' above.
        MainLayout.Controls.Add(KaraokeDeviceLayout, 0, 0)
        MainLayout.Controls.Add(FillMusicDeviceLayout, 0, 1)
        ' The Boolean selects which volume row is built. Following the row comments above, True
        ' gives the karaoke row and False gives the fill music row.
        MainLayout.Controls.Add(BuildPlaybackVolumeRow(True), 0, 2)
        MainLayout.Controls.Add(BuildPlaybackVolumeRow(False), 0, 3)
        MainLayout.Controls.Add(ButtonsFlow, 0, 4)
        MainLayout.Controls.Add(chkSettingsShowFillMusic30SecondButton, 0, 5)
        MainLayout.Controls.Add(lblAudioOutputSettingsStatus, 0, 6)

        Panel.Controls.Add(MainLayout)

        ' The panel must be on the tab before placement and baseline capture, because both only
        ' see direct children of tabSettings.
        tabSettings.Controls.Add(Panel)

        ' Styling is applied to the whole panel tree. BringToFront keeps the panel drawn above any
        ' sibling it overlaps at its starting location.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(Panel, KaraPlayerThemeArea.Management)
        Panel.BringToFront()

        EnsureSettingsTabResizeHandler()

        ' Devices are listed before the saved settings are loaded. Otherwise both selection calls
        ' would find empty combos and return False, and the status would wrongly report a missing
        ' device.
        RefreshAudioOutputDeviceLists()
        LoadAudioOutputSettings()

        'Apply setting here too, otherwise the button can be hidden at startup because AudioOutputSettingsPanelBuilt was already True.
        ApplyFillMusic30SecondButtonVisibility()

        ' Runs last so the new panel's final height is known when the left column is stacked.
        ShiftSettingsPanelsForAudioOutput()

    End Sub

    ''' <summary>
    ''' Stacks the tab's panels top-down in two columns, and each next panel starts 16 px below the
    ''' previous panel's Bottom. For example, with a preferred width of 900 the right column starts
    ''' at X = 8 + 900 + 16 = 924. A theme panel 140 px tall at Y 8 puts Audio Output at Y 164. The
    ''' method also runs on every SizeChanged of tabSettings.
    ''' </summary>
    Private Sub ShiftSettingsPanelsForAudioOutput()

        'Top-level safety wrapper for the moved Settings tab layout.
        'This method is only about positioning Settings panels, it does not change playback, Online Requests, Call Next Singer or database settings.

        If PresenterStartupLayoutInProgress Then
            Exit Sub
        End If

        If tabSettings Is Nothing Then
            Exit Sub
        End If

        ApplySettingsTabAppearance()

        ' searchAllChildren is False, so only direct children of the tab are found. A panel that
        ' is absent is skipped, and the panels below it in that column move up.
        Dim ThemeSettingsPanel As Control = tabSettings.Controls.Find("grpThemeSettings", False).FirstOrDefault()
        Dim AudioOutputPanel As Control = tabSettings.Controls.Find("grpAudioOutputSettings", False).FirstOrDefault()
        Dim BackupAndRestorePanel As Control = tabSettings.Controls.Find("grpBackupRestoreSettings", False).FirstOrDefault()
        Dim OnlineRequestsPanel As Control = tabSettings.Controls.Find("grpOnlineRequestsSettings", False).FirstOrDefault()
        Dim CallNextSingerPanel As Control = tabSettings.Controls.Find("grpCallNextSingerSettings", False).FirstOrDefault()
        Dim LiveLayoutPanel As Control = tabSettings.Controls.Find("grpLiveLayoutSettings", False).FirstOrDefault()
        Dim FactoryResetPanel As Control = tabSettings.Controls.Find("grpFactoryResetSettings", False).FirstOrDefault()

        Dim LeftColumnX As Integer = 8
        Dim SettingsPanelWidth As Integer = GetSettingsPanelPreferredWidth()
        ' The column gap is 16 px and also serves as the vertical gap between panels in a column.
        Dim ColumnGap As Integer = 16
        Dim RightColumnX As Integer = LeftColumnX + SettingsPanelWidth + ColumnGap

        Dim LeftColumnY As Integer = 8
        Dim RightColumnY As Integer = 8

        'Left column: Theme, Audio Output, Online Requests
        If ThemeSettingsPanel IsNot Nothing Then
            ThemeSettingsPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            ThemeSettingsPanel.Location = New Point(LeftColumnX, LeftColumnY)
            ThemeSettingsPanel.Width = SettingsPanelWidth
            ' Bottom reflects the panel's current height, which an earlier scaling pass may
            ' already have changed, so stacking follows the scaled heights.
            LeftColumnY = ThemeSettingsPanel.Bottom + ColumnGap
        End If

        If AudioOutputPanel IsNot Nothing Then
            AudioOutputPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            AudioOutputPanel.Location = New Point(LeftColumnX, LeftColumnY)
            AudioOutputPanel.Width = SettingsPanelWidth
            LeftColumnY = AudioOutputPanel.Bottom + ColumnGap
        End If

        If OnlineRequestsPanel IsNot Nothing Then
            OnlineRequestsPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            OnlineRequestsPanel.Location = New Point(LeftColumnX, LeftColumnY)
            OnlineRequestsPanel.Width = SettingsPanelWidth
            LeftColumnY = OnlineRequestsPanel.Bottom + ColumnGap
        End If

        'Right column: Call Next Singer, Live Layout, Backup and Restore, then Factory Reset
        If CallNextSingerPanel IsNot Nothing Then
            CallNextSingerPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            CallNextSingerPanel.Location = New Point(RightColumnX, RightColumnY)
            CallNextSingerPanel.Width = SettingsPanelWidth
            RightColumnY = CallNextSingerPanel.Bottom + ColumnGap
        End If

        If LiveLayoutPanel IsNot Nothing Then
            LiveLayoutPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            LiveLayoutPanel.Location = New Point(RightColumnX, RightColumnY)
            LiveLayoutPanel.Width = SettingsPanelWidth
            RightColumnY = LiveLayoutPanel.Bottom + ColumnGap
        End If

        If BackupAndRestorePanel IsNot Nothing Then
            BackupAndRestorePanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            BackupAndRestorePanel.Location = New Point(RightColumnX, RightColumnY)
            BackupAndRestorePanel.Width = SettingsPanelWidth
            RightColumnY = BackupAndRestorePanel.Bottom + ColumnGap
        End If

        If FactoryResetPanel IsNot Nothing Then
            FactoryResetPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            FactoryResetPanel.Location = New Point(RightColumnX, RightColumnY)
            FactoryResetPanel.Width = SettingsPanelWidth
            ' Factory Reset is last in its column, so RightColumnY is not advanced. Each
            ' ScaleSettingsTabHeight term is clamped to its own minimum, so the height is never
            ' below 210 + 10 = 220.
            FactoryResetPanel.Height = ScaleSettingsTabHeight(210, 210) + ScaleSettingsTabHeight(10, 10)
        End If

        ' Removing before adding keeps exactly one subscription, even though this method runs at
        ' build time and again on every resize.
        RemoveHandler Me.tabSettings.SizeChanged, AddressOf tabSettings_SizeChanged
        AddHandler Me.tabSettings.SizeChanged, AddressOf tabSettings_SizeChanged

        ' Baselines are captured only once, right after the first column placement, so each
        ' panel's baseline Location is its stacked position at that moment. Controls added after
        ' this capture have no baseline, and scaling skips them and their children.
        If SettingsTabControlScalingBaselines.Count = 0 Then
            CaptureSettingsTabScalingBaselines()
        End If

        ' Scaling resets each panel's top and height from its baseline, so the Factory Reset
        ' height is applied again afterwards.
        ApplySettingsTabScaling()
        If FactoryResetPanel IsNot Nothing AndAlso Not FactoryResetPanel.IsDisposed Then
            FactoryResetPanel.Height = ScaleSettingsTabHeight(210, 210) + ScaleSettingsTabHeight(10, 10)
        End If
        ' BeginInvoke needs a window handle, so the second pass is queued only when one exists. It
        ' runs after pending messages, when layout has settled. The panel is looked up again
        ' inside the lambda because it may have been removed or disposed by then.
        If Me.tabSettings.IsHandleCreated Then
            Me.tabSettings.BeginInvoke(CType(Sub()
                                                 ApplySettingsTabScaling()
                                                 Dim DelayedFactoryResetPanel As Control = Me.tabSettings.Controls.Find("grpFactoryResetSettings", False).FirstOrDefault()
                                                 If DelayedFactoryResetPanel IsNot Nothing AndAlso Not DelayedFactoryResetPanel.IsDisposed Then
                                                     DelayedFactoryResetPanel.Height = ScaleSettingsTabHeight(210, 210) + ScaleSettingsTabHeight(10, 10)
                                                 End If
                                             End Sub, MethodInvoker))
        End If

    End Sub

    ''' <summary>
    ''' Each resize re-runs the whole placement, including the scaling pass and the queued second
    ''' pass.
    ''' </summary>
    Private Sub tabSettings_SizeChanged(sender As Object, e As EventArgs)
        ' The panels' columns and widths follow the new tab width first; the positioning then
        ' scales the rest from the captured baselines.
        ShiftSettingsPanelsForAudioOutput()
    End Sub

    ''' <summary>
    ''' Scales against the baseline available width through ScaleControlWidth, and never returns
    ''' less than MinimumWidth. For example, a 460 px column scaled with minimum 1 stays at least 1
    ''' px wide.
    ''' </summary>
    Private Function ScaleSettingsTabWidth(OriginalWidth As Integer, MinimumWidth As Integer) As Integer
        Return Math.Max(MinimumWidth, ScaleControlWidth(tabSettings, SettingsTabScaleBaselineAvailableWidth, OriginalWidth))
    End Function

    Private Function ScaleSettingsTabHeight(OriginalHeight As Integer, MinimumHeight As Integer) As Integer
        Return Math.Max(MinimumHeight, ScaleControlHeight(tabSettings, SettingsTabScaleBaselineAvailableHeight, OriginalHeight))
    End Function

    ''' <summary>
    ''' Each side is scaled separately from the baseline width and height. Margin and Padding both
    ''' pass through here.
    ''' </summary>
    Private Function ScaleSettingsTabPadding(OriginalPadding As Padding) As Padding
        Return New Padding(ScaleControlPadding(tabSettings, SettingsTabScaleBaselineAvailableWidth, SettingsTabScaleBaselineAvailableHeight, OriginalPadding.Left),
                           ScaleControlPadding(tabSettings, SettingsTabScaleBaselineAvailableWidth, SettingsTabScaleBaselineAvailableHeight, OriginalPadding.Top),
                           ScaleControlPadding(tabSettings, SettingsTabScaleBaselineAvailableWidth, SettingsTabScaleBaselineAvailableHeight, OriginalPadding.Right),
                           ScaleControlPadding(tabSettings, SettingsTabScaleBaselineAvailableWidth, SettingsTabScaleBaselineAvailableHeight, OriginalPadding.Bottom))
    End Function

    ''' <summary>
    ''' Walks only the controls on the tab at the moment of the call.
    ''' </summary>
    Private Sub CaptureSettingsTabScalingBaselines()
        For Each ChildControl As Control In tabSettings.Controls
            CaptureSettingsTabControlScalingBaselineRecursive(ChildControl)
        Next
    End Sub

    ''' <summary>
    ''' Baselines are keyed by control instance, so a control that is replaced by a new instance
    ''' does not inherit its baseline.
    ''' </summary>
    Private Sub CaptureSettingsTabControlScalingBaselineRecursive(TargetControl As Control)

        If TargetControl Is Nothing OrElse TargetControl.IsDisposed Then Return

        ' As on the Audience Screen tab, a baseline is taken once and never overwritten.
        If Not SettingsTabControlScalingBaselines.ContainsKey(TargetControl) Then
            ' The font is stored as family, size and style instead of as a Font object. Each pass
            ' can then build a new Font from the original size, so repeated resizes do not
            ' compound the scaling.
            Dim ControlBaseline As New SettingsTabControlScalingBaseline With {
                .LocationValue = TargetControl.Location,
                .MarginValue = TargetControl.Margin,
                .PaddingValue = TargetControl.Padding,
                .ControlWidth = TargetControl.Width,
                .ControlHeight = TargetControl.Height,
                .MinimumSizeValue = TargetControl.MinimumSize,
                .MaximumSizeValue = TargetControl.MaximumSize,
                .DockStyleValue = TargetControl.Dock,
                .AutoSizeValue = TargetControl.AutoSize,
                .HasFont = (TargetControl.Font IsNot Nothing)
            }
            If ControlBaseline.HasFont Then
                ControlBaseline.FontFamilyName = TargetControl.Font.FontFamily.Name
                ControlBaseline.FontSizeValue = TargetControl.Font.Size
                ControlBaseline.FontStyleValue = TargetControl.Font.Style
            End If
            SettingsTabControlScalingBaselines.Add(TargetControl, ControlBaseline)
        End If

        Dim TargetLayout As TableLayoutPanel = TryCast(TargetControl, TableLayoutPanel)
        ' Row and column size types are stored in lists that run in parallel with their values,
        ' matched by index.
        If TargetLayout IsNot Nothing AndAlso Not SettingsTabTableLayoutScalingBaselines.ContainsKey(TargetLayout) Then
            Dim LayoutBaseline As New SettingsTabTableLayoutScalingBaseline()
            For Each RowStyle As RowStyle In TargetLayout.RowStyles
                LayoutBaseline.RowSizeTypes.Add(RowStyle.SizeType)
                LayoutBaseline.RowValues.Add(RowStyle.Height)
            Next
            For Each ColumnStyle As ColumnStyle In TargetLayout.ColumnStyles
                LayoutBaseline.ColumnSizeTypes.Add(ColumnStyle.SizeType)
                LayoutBaseline.ColumnValues.Add(ColumnStyle.Width)
            Next
            SettingsTabTableLayoutScalingBaselines.Add(TargetLayout, LayoutBaseline)
        End If

        ' Recursion also reaches the cells of nested TableLayoutPanels and FlowLayoutPanels.
        For Each ChildControl As Control In TargetControl.Controls
            CaptureSettingsTabControlScalingBaselineRecursive(ChildControl)
        Next

    End Sub

    ''' <summary>
    ''' Scales every captured control from its baseline against the 1912 x 942 reference. A call
    ''' made while a pass is running is remembered and repeated once that pass ends.
    ''' </summary>
    Private Sub ApplySettingsTabScaling()

        ' Nothing happens before any baselines exist or while the tab has no client area, for
        ' example when the window is minimized, so sizes are never scaled toward zero.
        If tabSettings Is Nothing OrElse tabSettings.IsDisposed OrElse SettingsTabControlScalingBaselines.Count = 0 Then Return
        If tabSettings.ClientSize.Width <= 0 OrElse tabSettings.ClientSize.Height <= 0 Then Return

        ' Setting sizes and fonts below can raise SizeChanged on the tab and call this method
        ' again. That nested call is only recorded as pending here.
        If SettingsTabScalingInProgress Then
            SettingsTabScalingPending = True
            Return
        End If

        SettingsTabScalingInProgress = True
        Try
            ' Another pass runs only if a nested call arrived and the tab's client size now
            ' differs from the size just scaled to. Repeating a pass at the same size would give
            ' the same result.
            Do
                SettingsTabScalingPending = False
                SettingsTabLastScaledClientSize = tabSettings.ClientSize
                ' Suspending layout batches all the size changes, and ResumeLayout(True) performs
                ' a single layout at the end.
                tabSettings.SuspendLayout()
                For Each ChildControl As Control In tabSettings.Controls
                    ApplySettingsTabControlScalingRecursive(ChildControl)
                Next
                tabSettings.ResumeLayout(True)
            Loop While SettingsTabScalingPending AndAlso tabSettings.ClientSize <> SettingsTabLastScaledClientSize
        Finally
            ' Runs even if a pass throws. Otherwise every later call would only mark itself
            ' pending and no scaling would happen again.
            SettingsTabScalingInProgress = False
        End Try

    End Sub

    Private Sub ApplySettingsTabControlScalingRecursive(TargetControl As Control)

        ' Controls captured after the baseline snapshot are not in the dictionary, so they and all
        ' their children keep their current sizes.
        If TargetControl Is Nothing OrElse TargetControl.IsDisposed OrElse Not SettingsTabControlScalingBaselines.ContainsKey(TargetControl) Then Return

        Dim ControlBaseline As SettingsTabControlScalingBaseline = SettingsTabControlScalingBaselines(TargetControl)

        Dim TargetLayout As TableLayoutPanel = TryCast(TargetControl, TableLayoutPanel)
        If TargetLayout IsNot Nothing AndAlso SettingsTabTableLayoutScalingBaselines.ContainsKey(TargetLayout) Then
            Dim LayoutBaseline As SettingsTabTableLayoutScalingBaseline = SettingsTabTableLayoutScalingBaselines(TargetLayout)
            ' Only Absolute rows and columns are rescaled.
            For Index As Integer = 0 To Math.Min(TargetLayout.RowStyles.Count, LayoutBaseline.RowValues.Count) - 1
                ' The loop stops at the smaller of the current and captured counts in case styles
                ' changed after capture. Percent and AutoSize rows are left alone. For example, a
                ' 40 px baseline row becomes ScaleSettingsTabHeight(40, 1).
                If LayoutBaseline.RowSizeTypes(Index) = SizeType.Absolute Then
                    TargetLayout.RowStyles(Index).Height = ScaleSettingsTabHeight(CInt(LayoutBaseline.RowValues(Index)), 1)
                End If
            Next
            For Index As Integer = 0 To Math.Min(TargetLayout.ColumnStyles.Count, LayoutBaseline.ColumnValues.Count) - 1
                If LayoutBaseline.ColumnSizeTypes(Index) = SizeType.Absolute Then
                    ' Column widths follow the tab width, so the 150 px label and 460 px combo
                    ' columns grow or shrink with the tab.
                    TargetLayout.ColumnStyles(Index).Width = ScaleSettingsTabWidth(CInt(LayoutBaseline.ColumnValues(Index)), 1)
                End If
            Next
        End If

        ' Margin and Padding are always rebuilt from their baselines, never from the current
        ' values, so repeated passes do not accumulate changes.
        TargetControl.Margin = ScaleSettingsTabPadding(ControlBaseline.MarginValue)
        TargetControl.Padding = ScaleSettingsTabPadding(ControlBaseline.PaddingValue)

        ' GroupBoxes keep their own font. Every other control gets a new Font from its captured
        ' size, scaled by height and passed SettingsTabMinimumFontSize as the minimum.
        If ControlBaseline.HasFont AndAlso TypeOf TargetControl IsNot GroupBox Then
            TargetControl.Font = New Font(ControlBaseline.FontFamilyName,
                                          ScaleControlFontSize(tabSettings, SettingsTabScaleBaselineAvailableHeight, ControlBaseline.FontSizeValue, SettingsTabMinimumFontSize),
                                          ControlBaseline.FontStyleValue, GraphicsUnit.Point)
        End If

        ' Free controls keep their place relative to the reference size; docked ones are placed by
        ' layout, and auto-sized ones keep the size their content gives them. The tab's own panels
        ' already get their column and width from the tab's current width in
        ' ShiftSettingsPanelsForAudioOutput, so only their top and height are scaled here.
        Dim PlacedByLayout As Boolean = TargetControl.Parent Is tabSettings
        If ControlBaseline.DockStyleValue = DockStyle.None Then
            ' For the tab's own panels, X stays at the column position set earlier. The Y value is
            ' always the baseline Y times the vertical scale. For example, a baseline Y of 164 at
            ' a scale of 0.9 gives CInt(147.6) = 148.
            TargetControl.Location = New Point(If(PlacedByLayout, TargetControl.Left, CInt(ControlBaseline.LocationValue.X * GetControlScaleX(tabSettings, SettingsTabScaleBaselineAvailableWidth))),
                                               CInt(ControlBaseline.LocationValue.Y * GetControlScaleY(tabSettings, SettingsTabScaleBaselineAvailableHeight)))
            If Not ControlBaseline.AutoSizeValue Then
                ' Width is skipped for the tab's own panels because their width comes from
                ' GetSettingsPanelPreferredWidth. Height is scaled for every free control that is
                ' not auto-sized.
                If ControlBaseline.ControlWidth > 0 AndAlso Not PlacedByLayout Then TargetControl.Width = ScaleSettingsTabWidth(ControlBaseline.ControlWidth, 1)
                If ControlBaseline.ControlHeight > 0 Then TargetControl.Height = ScaleSettingsTabHeight(ControlBaseline.ControlHeight, 1)
            End If
        End If

        ' A zero dimension means no limit in WinForms, so it stays 0 instead of being clamped up
        ' to 1.
        If ControlBaseline.MinimumSizeValue.Width > 0 OrElse ControlBaseline.MinimumSizeValue.Height > 0 Then
            TargetControl.MinimumSize = New Size(If(ControlBaseline.MinimumSizeValue.Width > 0, ScaleSettingsTabWidth(ControlBaseline.MinimumSizeValue.Width, 1), 0),
                                                 If(ControlBaseline.MinimumSizeValue.Height > 0, ScaleSettingsTabHeight(ControlBaseline.MinimumSizeValue.Height, 1), 0))
        End If

        If ControlBaseline.MaximumSizeValue.Width > 0 OrElse ControlBaseline.MaximumSizeValue.Height > 0 Then
            TargetControl.MaximumSize = New Size(If(ControlBaseline.MaximumSizeValue.Width > 0, ScaleSettingsTabWidth(ControlBaseline.MaximumSizeValue.Width, 1), 0),
                                                 If(ControlBaseline.MaximumSizeValue.Height > 0, ScaleSettingsTabHeight(ControlBaseline.MaximumSizeValue.Height, 1), 0))
        End If

        For Each ChildControl As Control In TargetControl.Controls
            ApplySettingsTabControlScalingRecursive(ChildControl)
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds both device lists while keeping the current selections. The selected keys are read
    ''' before Clear and matched back afterwards. Karaoke falls back to the default key, and fill
    ''' music falls back to the same-as-karaoke key.
    ''' </summary>
    Private Sub RefreshAudioOutputDeviceLists()

        If cboKaraokeAudioOutputDevice Is Nothing OrElse cboFillMusicAudioOutputDevice Is Nothing Then
            Exit Sub
        End If

        Dim PreviousKaraokeDeviceKey As String = GetSelectedAudioOutputDeviceKey(cboKaraokeAudioOutputDevice, AudioOutputDeviceDefaultKey)
        Dim PreviousFillMusicDeviceKey As String = GetSelectedAudioOutputDeviceKey(cboFillMusicAudioOutputDevice, AudioOutputDeviceSameAsKaraokeKey)

        cboKaraokeAudioOutputDevice.Items.Clear()
        cboFillMusicAudioOutputDevice.Items.Clear()

        ' Fixed entries come first and carry negative numbers: -1 for the Windows default and -2
        ' for same-as-karaoke. The device-number getters below map these to -1 or to the karaoke
        ' choice.
        cboKaraokeAudioOutputDevice.Items.Add(New AudioOutputDeviceListItem() With {
            .DisplayText = "Windows default output",
            .DeviceKey = AudioOutputDeviceDefaultKey,
            .DeviceNumber = -1,
            .DeviceName = ""
        })

        cboFillMusicAudioOutputDevice.Items.Add(New AudioOutputDeviceListItem() With {
            .DisplayText = "Same as karaoke output",
            .DeviceKey = AudioOutputDeviceSameAsKaraokeKey,
            .DeviceNumber = -2,
            .DeviceName = ""
        })

        cboFillMusicAudioOutputDevice.Items.Add(New AudioOutputDeviceListItem() With {
            .DisplayText = "Windows default output",
            .DeviceKey = AudioOutputDeviceDefaultKey,
            .DeviceNumber = -1,
            .DeviceName = ""
        })

        Try
            ' NAudio numbers the wave-out devices from 0 to DeviceCount-1. Each device is added to
            ' both combos as two separate item instances.
            For DeviceNumber As Integer = 0 To NAudio.Wave.WaveOut.DeviceCount - 1

                Dim DeviceCapabilities As NAudio.Wave.WaveOutCapabilities = NAudio.Wave.WaveOut.GetCapabilities(DeviceNumber)

                ' A blank or missing product name becomes "Audio output N". For example, device 2
                ' named "Speakers" gets the key "DEVICE|2|Speakers" and is shown as "2 -
                ' Speakers".
                Dim DeviceName As String = If(DeviceCapabilities.ProductName, "").Trim()
                If String.IsNullOrWhiteSpace(DeviceName) Then
                    DeviceName = "Audio output " & DeviceNumber.ToString()
                End If

                Dim DeviceKey As String = BuildAudioOutputDeviceKey(DeviceNumber, DeviceName)
                Dim DisplayText As String = DeviceNumber.ToString() & " - " & DeviceName

                cboKaraokeAudioOutputDevice.Items.Add(New AudioOutputDeviceListItem() With {
                    .DisplayText = DisplayText,
                    .DeviceKey = DeviceKey,
                    .DeviceNumber = DeviceNumber,
                    .DeviceName = DeviceName
                })

                cboFillMusicAudioOutputDevice.Items.Add(New AudioOutputDeviceListItem() With {
                    .DisplayText = DisplayText,
                    .DeviceKey = DeviceKey,
                    .DeviceNumber = DeviceNumber,
                    .DeviceName = DeviceName
                })
            Next

        Catch ex As Exception
            ' If listing fails, the fixed entries and any devices added before the failure stay in
            ' the lists.
            UpdateAudioOutputSettingsStatus("Audio outputs could not be listed: " & ex.Message)
        End Try

        ' A device that has changed index but kept its name is found again by name. If the device
        ' is gone, the fallback entry is selected.
        SetAudioOutputComboSelection(cboKaraokeAudioOutputDevice, PreviousKaraokeDeviceKey, AudioOutputDeviceDefaultKey)
        SetAudioOutputComboSelection(cboFillMusicAudioOutputDevice, PreviousFillMusicDeviceKey, AudioOutputDeviceSameAsKaraokeKey)

    End Sub

    ''' <summary>
    ''' Reads the saved keys and uses the defaults for blank values. A blank saved value therefore
    ''' matches its fallback entry exactly and counts as found.
    ''' </summary>
    Private Sub LoadAudioOutputSettings()

        CurrentKaraokeAudioOutputDeviceKey = DatabaseHelper.GetSettingValue(KaraokeAudioOutputDeviceSettingName).Trim()
        If String.IsNullOrWhiteSpace(CurrentKaraokeAudioOutputDeviceKey) Then
            CurrentKaraokeAudioOutputDeviceKey = AudioOutputDeviceDefaultKey
        End If

        CurrentFillMusicAudioOutputDeviceKey = DatabaseHelper.GetSettingValue(FillMusicAudioOutputDeviceSettingName).Trim()
        If String.IsNullOrWhiteSpace(CurrentFillMusicAudioOutputDeviceKey) Then
            CurrentFillMusicAudioOutputDeviceKey = AudioOutputDeviceSameAsKaraokeKey
        End If

        ' Either call returns False when it had to fall back, and the status line then reports the
        ' missing device.
        Dim KaraokeMatched As Boolean = SetAudioOutputComboSelection(cboKaraokeAudioOutputDevice, CurrentKaraokeAudioOutputDeviceKey, AudioOutputDeviceDefaultKey)
        Dim FillMusicMatched As Boolean = SetAudioOutputComboSelection(cboFillMusicAudioOutputDevice, CurrentFillMusicAudioOutputDeviceKey, AudioOutputDeviceSameAsKaraokeKey)

        If Not KaraokeMatched OrElse Not FillMusicMatched Then
            UpdateAudioOutputSettingsStatus("One saved audio output was not found on this computer. KaraPlayer has selected a safe fallback.")
        Else
            UpdateAudioOutputSettingsStatus("Audio output settings loaded. Routing will be connected in the next stage.")
        End If

    End Sub

    ''' <summary>
    ''' Stores the selected item's key, not its display text. With nothing selected, the fallback
    ''' keys are saved.
    ''' </summary>
    Private Sub SaveAudioOutputSettings()

        CurrentKaraokeAudioOutputDeviceKey = GetSelectedAudioOutputDeviceKey(cboKaraokeAudioOutputDevice, AudioOutputDeviceDefaultKey)
        CurrentFillMusicAudioOutputDeviceKey = GetSelectedAudioOutputDeviceKey(cboFillMusicAudioOutputDevice, AudioOutputDeviceSameAsKaraokeKey)

        DatabaseHelper.SaveSettingValue(KaraokeAudioOutputDeviceSettingName, CurrentKaraokeAudioOutputDeviceKey)
        DatabaseHelper.SaveSettingValue(FillMusicAudioOutputDeviceSettingName, CurrentFillMusicAudioOutputDeviceKey)

    End Sub

    Private Function BuildAudioOutputDeviceKey(ByVal DeviceNumber As Integer, ByVal DeviceName As String) As String

        ' Keys have the form "DEVICE|index|name" with the name trimmed. The name part is what
        ' AudioOutputDeviceKeysMatch compares when the index has changed.
        Return "DEVICE|" & DeviceNumber.ToString() & "|" & If(DeviceName, "").Trim()

    End Function

    ''' <summary>
    ''' The fallback is returned for a missing combo, an empty selection or a blank key.
    ''' </summary>
    Private Function GetSelectedAudioOutputDeviceKey(ByVal DeviceCombo As ComboBox, ByVal FallbackKey As String) As String

        If DeviceCombo Is Nothing Then
            Return FallbackKey
        End If

        Dim SelectedDevice As AudioOutputDeviceListItem = TryCast(DeviceCombo.SelectedItem, AudioOutputDeviceListItem)

        If SelectedDevice Is Nothing Then
            Return FallbackKey
        End If

        If String.IsNullOrWhiteSpace(SelectedDevice.DeviceKey) Then
            Return FallbackKey
        End If

        Return SelectedDevice.DeviceKey

    End Function

    ''' <summary>
    ''' Selection goes in four steps: an item whose key equals WantedKey, then the first item in
    ''' list order matching WantedKey under AudioOutputDeviceKeysMatch, then the fallback key, then
    ''' index 0. Only the first two steps return True.
    ''' </summary>
    Private Function SetAudioOutputComboSelection(ByVal DeviceCombo As ComboBox, ByVal WantedDeviceKey As String, ByVal FallbackKey As String) As Boolean

        If DeviceCombo Is Nothing Then
            Return False
        End If

        ' A null or blank wanted key is replaced by the fallback key, so it normally matches a
        ' fixed entry in the first pass.
        Dim WantedKey As String = If(WantedDeviceKey, "").Trim()

        If String.IsNullOrWhiteSpace(WantedKey) Then
            WantedKey = FallbackKey
        End If

        ' The exact pass runs before the name pass. With "DEVICE|0|USB Audio" and "DEVICE|1|USB
        ' Audio" both listed, a wanted "DEVICE|1|USB Audio" selects index 1. A wanted
        ' "DEVICE|3|USB Audio" only matches by name and selects the first, index 0.
        For Each Item As Object In DeviceCombo.Items
            Dim ExactItem As AudioOutputDeviceListItem = TryCast(Item, AudioOutputDeviceListItem)
            If ExactItem IsNot Nothing AndAlso String.Equals(If(ExactItem.DeviceKey, "").Trim(), WantedKey, StringComparison.OrdinalIgnoreCase) Then
                DeviceCombo.SelectedItem = ExactItem
                Return True
            End If
        Next

        For Each Item As Object In DeviceCombo.Items

            Dim DeviceItem As AudioOutputDeviceListItem = TryCast(Item, AudioOutputDeviceListItem)

            If DeviceItem Is Nothing Then
                Continue For
            End If

            If AudioOutputDeviceKeysMatch(DeviceItem.DeviceKey, WantedKey) Then
                DeviceCombo.SelectedItem = DeviceItem
                Return True
            End If

        Next

        For Each Item As Object In DeviceCombo.Items

            Dim DeviceItem As AudioOutputDeviceListItem = TryCast(Item, AudioOutputDeviceListItem)

            If DeviceItem Is Nothing Then
                Continue For
            End If

            ' A match here returns False, which tells the caller the saved device was not found.
            If String.Equals(DeviceItem.DeviceKey, FallbackKey, StringComparison.OrdinalIgnoreCase) Then
                DeviceCombo.SelectedItem = DeviceItem
                Return False
            End If

        Next

        ' With the lists built by RefreshAudioOutputDeviceLists, both fallback keys are present.
        ' This line is reached only for another fallback key or an empty list, and an empty list
        ' leaves nothing selected.
        If DeviceCombo.Items.Count > 0 Then
            DeviceCombo.SelectedIndex = 0
        End If

        Return False

    End Function

    ''' <summary>
    ''' Keys that are equal after trimming and ignoring case always match. Otherwise both must start
    ''' with DEVICE| and have at least three parts, and only the name part is compared. For example,
    ''' "DEVICE|1|Speakers" matches "DEVICE|4|speakers".
    ''' </summary>
    Private Function AudioOutputDeviceKeysMatch(ByVal AvailableKey As String, ByVal WantedKey As String) As Boolean

        Dim CleanAvailableKey As String = If(AvailableKey, "").Trim()
        Dim CleanWantedKey As String = If(WantedKey, "").Trim()

        If String.Equals(CleanAvailableKey, CleanWantedKey, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If Not CleanAvailableKey.StartsWith("DEVICE|", StringComparison.OrdinalIgnoreCase) OrElse
           Not CleanWantedKey.StartsWith("DEVICE|", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim AvailableBits As String() = CleanAvailableKey.Split("|"c, StringSplitOptions.None)
        Dim WantedBits As String() = CleanWantedKey.Split("|"c, StringSplitOptions.None)

        If AvailableBits.Length < 3 OrElse WantedBits.Length < 3 Then
            Return False
        End If

        'Fall back to device name if the numeric device index has changed, but only if the name still matches.
        Return String.Equals(AvailableBits(2), WantedBits(2), StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Returns -1 for no selection or the default entry, and otherwise the NAudio device index.
    ''' </summary>
    Private Function GetSelectedKaraokeAudioOutputDeviceNumber() As Integer

        Dim SelectedDevice As AudioOutputDeviceListItem = TryCast(cboKaraokeAudioOutputDevice.SelectedItem, AudioOutputDeviceListItem)

        If SelectedDevice Is Nothing Then
            Return -1
        End If

        If SelectedDevice.DeviceNumber < 0 Then
            Return -1
        End If

        Return SelectedDevice.DeviceNumber

    End Function

    ''' <summary>
    ''' Same-as-karaoke and no selection both give the karaoke number. The -2 of the same-as entry
    ''' is never returned, because that entry is caught by its key first.
    ''' </summary>
    Private Function GetSelectedFillMusicAudioOutputDeviceNumber() As Integer

        Dim SelectedDevice As AudioOutputDeviceListItem = TryCast(cboFillMusicAudioOutputDevice.SelectedItem, AudioOutputDeviceListItem)

        If SelectedDevice Is Nothing Then
            Return GetSelectedKaraokeAudioOutputDeviceNumber()
        End If

        If String.Equals(SelectedDevice.DeviceKey, AudioOutputDeviceSameAsKaraokeKey, StringComparison.OrdinalIgnoreCase) Then
            Return GetSelectedKaraokeAudioOutputDeviceNumber()
        End If

        If SelectedDevice.DeviceNumber < 0 Then
            Return -1
        End If

        Return SelectedDevice.DeviceNumber

    End Function

    Private Sub UpdateAudioOutputSettingsStatus(ByVal StatusText As String)

        If lblAudioOutputSettingsStatus IsNot Nothing Then
            ' A null status text is shown as an empty label.
            lblAudioOutputSettingsStatus.Text = If(StatusText, "")
        End If

    End Sub

    ''' <summary>
    ''' Cancel in the live-switch prompt leaves before anything is saved. The default of No covers
    ''' the case where no live audio is loaded. Saving runs before switching, so the new outputs and
    ''' volumes are kept even if the live switch throws.
    ''' </summary>
    Private Sub cmdApplyAudioOutputSettings_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim SwitchLiveOutputsNow As DialogResult = DialogResult.No

        If IsAudioOutputSwitchNeededForLivePlayback() Then

            SwitchLiveOutputsNow = ShowLiveAudioOutputSwitchChoice()

            If SwitchLiveOutputsNow = DialogResult.Cancel Then
                UpdateAudioOutputSettingsStatus("Audio output settings were not changed.")
                Exit Sub
            End If

        End If

        SaveAudioOutputSettings()
        SavePlaybackVolumeSettings()
        ' Volumes are applied to active audio for both Yes and No. Only the device switch depends
        ' on the choice.
        ApplyPlaybackVolumeSettingsToActiveAudio()

        If SwitchLiveOutputsNow = DialogResult.Yes Then
            Try
                SwitchLiveAudioOutputsToSavedSettings()
                UpdateAudioOutputSettingsStatus("Audio output settings saved and live outputs switched.")
            Catch Ex As Exception
                UpdateAudioOutputSettingsStatus("Audio output settings saved, but live switching failed.")
                frmKaraPlayerDialog.ShowError(Me, "Live Audio Output Switch Error", "KaraPlayer saved the selected audio outputs, but could not switch one or more live audio streams." & Environment.NewLine & Environment.NewLine & Ex.Message, "OK")
            End Try
        Else
            UpdateAudioOutputSettingsStatus("Audio output settings saved. New playback will use these outputs.")
        End If

    End Sub

    Private Function ShowLiveAudioOutputSwitchChoice() As DialogResult

        ' Primary maps to Yes and Secondary maps to No. Any other result, such as closing the
        ' dialog, maps to Cancel, so nothing is saved.
        Select Case frmKaraPlayerDialog.ShowChoice(
                    Me,
                    "Apply Audio Output Settings",
                    "Audio is currently loaded or playing." & Environment.NewLine & Environment.NewLine &
                    "Switch the live outputs now?" & Environment.NewLine & Environment.NewLine &
                    "There may be a brief audio interruption if you switch now.",
                    "Switch Now",
                    "Next Track Only",
                    "Cancel",
                    KaraPlayerDialogIcon.Question)

            Case KaraPlayerDialogResult.PrimaryAction
                Return DialogResult.Yes

            Case KaraPlayerDialogResult.SecondaryAction
                Return DialogResult.No

            Case Else
                Return DialogResult.Cancel

        End Select

    End Function

    Private Sub cmdTestKaraokeAudioOutput_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim DeviceNumber As Integer = GetSelectedKaraokeAudioOutputDeviceNumber()

        ' Karaoke tests at 880 Hz and fill music at 660 Hz, so the two tests sound different.
        PlayAudioOutputTestTone(DeviceNumber, "karaoke", 880.0R)

    End Sub

    Private Sub cmdTestFillMusicAudioOutput_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim DeviceNumber As Integer = GetSelectedFillMusicAudioOutputDeviceNumber()

        ' With same-as-karaoke chosen, this tone plays on the karaoke device.
        PlayAudioOutputTestTone(DeviceNumber, "fill music", 660.0R)

    End Sub

End Class

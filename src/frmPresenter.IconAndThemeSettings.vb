' Gives the presenter form its window icon and builds a Light/Dark theme picker on the settings
' tab. The icon is set in the constructor and again whenever a native handle is created, and the
' icon handle and taskbar identity are then passed to the taskbar helper. The icon comes from the
' first source that works: the form's existing icon, an .ico file under the startup folder, then
' the icon associated with the executable. The theme mode is kept in KaraPlayerThemeManager and
' stored as a database setting by its enum name. Clicking Apply Theme updates both, then restyles
' the existing controls.
Option Strict On
Option Explicit On

Imports System.IO

Partial Public Class frmPresenter

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The icon is set before any handle may exist, so the handle-level step inside
    ''' ApplyPresenterApplicationIcon can be skipped here and left to OnHandleCreated.
    ''' </summary>
    Public Sub New()

        InitializeComponent()
        ApplyPresenterApplicationIcon()
        RegisterPresenterDiagnosticsContext()

    End Sub

#Region "Application Icon"

    ''' <summary>
    ''' Runs on every handle creation, including re-creation, so each new native window receives the
    ''' icon handles and taskbar identity.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)

        ' The base call comes first so Handle is valid and HandleCreated subscribers run before
        ' the helper calls.
        MyBase.OnHandleCreated(e)

        ApplyPresenterApplicationIcon()

        ' All icon sources may fail and leave Icon as Nothing, so only the taskbar identity is
        ' applied in that case.
        If Me.Icon IsNot Nothing Then

            KaraPlayerTaskbarIdentityHelper.ApplyWindowIconHandles(
                Me.Handle,
                Me.Icon.Handle)

        End If

        KaraPlayerTaskbarIdentityHelper.ApplyWindowTaskbarIdentity(Me.Handle)

    End Sub

    ''' <summary>
    ''' Tries three sources in order and stops at the first that sets an icon; if every source
    ''' fails, Icon is left unchanged.
    ''' </summary>
    Private Sub ApplyPresenterApplicationIcon()

        ' An icon already on the form, from the designer or an earlier call, is reused, so later
        ' handle creations do not reload from disk.
        If Me.Icon IsNot Nothing Then

            Me.ShowIcon = True
            ApplyPresenterIconToWindowHandle(Me.Icon)

            Return

        End If

        ' Any failure while loading the file is swallowed, and control falls through to the
        ' executable's associated icon.
        Try

            Dim presenterIconFile As String =
                Path.Combine(Application.StartupPath,
                             "Resources",
                             "icons",
                             "karaplayer.ico")

            If File.Exists(presenterIconFile) Then

                Using presenterIconImage As New System.Drawing.Icon(presenterIconFile)

                    ' The loaded icon is disposed when the Using block ends, so the form keeps a
                    ' clone of it.
                    Me.Icon = CType(presenterIconImage.Clone(), System.Drawing.Icon)
                    Me.ShowIcon = True

                    ApplyPresenterIconToWindowHandle(Me.Icon)

                End Using

                ' Returns only after the file loaded without error; a missing file or a failed
                ' load goes on to the next source.
                Return

            End If

        Catch

        End Try

        ' Last resort: the icon associated with the running executable. Errors are ignored here
        ' too.
        Try

            Dim extractedIcon As System.Drawing.Icon =
                System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)

            If extractedIcon IsNot Nothing Then

                Me.Icon = extractedIcon
                Me.ShowIcon = True
                ApplyPresenterIconToWindowHandle(Me.Icon)

            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Does nothing before the handle exists or when no icon is given, which makes it safe to call
    ''' from the constructor.
    ''' </summary>
    Private Sub ApplyPresenterIconToWindowHandle(ByVal PresenterIcon As System.Drawing.Icon)

        If Not Me.IsHandleCreated OrElse PresenterIcon Is Nothing Then

            Return

        End If

        KaraPlayerTaskbarIdentityHelper.ApplyWindowIconHandles(
            Me.Handle,
            PresenterIcon.Handle)

    End Sub

#End Region

    ''' <summary>
    ''' Builds the panel only once. The flag is set before tabSettings is checked, so a first call
    ''' while tabSettings is Nothing still marks the panel as built.
    ''' </summary>
    Private Sub BuildThemeSettingsPanelOnSettingsTab()

        If ThemeSettingsPanelBuilt Then

            Return

        End If

        ThemeSettingsPanelBuilt = True

        If tabSettings Is Nothing Then

            Return

        End If

        tabSettings.AutoScroll = True
        ApplySettingsTabAppearance()

        Dim themePanel As New GroupBox() With {
            .Name = "grpThemeSettings",
            .Text = "Theme",
            .Location = New Point(8, 8),
            .Size = New Size(GetSettingsPanelPreferredWidth(), 180),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
            .Padding = New Padding(14, 18, 14, 14),
            .Margin = New Padding(8),
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        }

        ' Rows are 44 px for the label and combo, 48 px for the button bar, and the rest for the
        ' status label.
        Dim rootLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim selectionLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' Columns are 120 px for the label and 260 px for the combo; the third column takes the
        ' remaining width and is left empty.
        selectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        selectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 260))
        selectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim themeLabel As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Theme:",
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0),
            .Tag = "Heading"
        }

        cboKaraPlayerThemeMode = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 5, 0, 5)
        }

        ' Only two modes are offered, and each item pairs its display text with the mode that
        ' Apply reads back.
        cboKaraPlayerThemeMode.Items.Add(New ThemeModeListItem() With {
            .DisplayText = "Light",
            .ThemeMode = KaraPlayerThemeMode.ModernLight
        })
        cboKaraPlayerThemeMode.Items.Add(New ThemeModeListItem() With {
            .DisplayText = "Dark",
            .ThemeMode = KaraPlayerThemeMode.DarkPresenter
        })

        selectionLayout.Controls.Add(themeLabel, 0, 0)
        selectionLayout.Controls.Add(cboKaraPlayerThemeMode, 1, 0)

        Dim buttonBar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 5, 0, 0),
            .Margin = New Padding(0)
        }

        cmdApplyKaraPlayerThemeMode = New Button() With {
            .Text = "Apply Theme",
            .Width = 155,
            .Height = 36,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0, 0, 12, 0),
            .Tag = "Primary"
        }

        AddHandler cmdApplyKaraPlayerThemeMode.Click, AddressOf cmdApplyKaraPlayerThemeMode_Click
        buttonBar.Controls.Add(cmdApplyKaraPlayerThemeMode)

        lblKaraPlayerThemeModeStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Arial Narrow", 11.5!, FontStyle.Regular),
            .Padding = New Padding(0, 6, 0, 4),
            .Margin = New Padding(0),
            .Tag = "Status"
        }

        rootLayout.Controls.Add(selectionLayout, 0, 0)
        rootLayout.Controls.Add(buttonBar, 0, 1)
        rootLayout.Controls.Add(lblKaraPlayerThemeModeStatus, 0, 2)

        themePanel.Controls.Add(rootLayout)
        tabSettings.Controls.Add(themePanel)
        ' Styling is applied after every child has been added, so the whole tree is covered.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(themePanel, KaraPlayerThemeArea.Management)
        themePanel.BringToFront()

        EnsureSettingsTabResizeHandler()
        ' The combo and status line show the mode that KaraPlayerThemeManager holds at build time.
        SelectCurrentThemeModeInSettingsCombo()
        UpdateKaraPlayerThemeModeStatus("Current theme: " & GetThemeModeDisplayName(KaraPlayerThemeManager.CurrentThemeMode) & ". Choose Light or Dark and click Apply Theme.")
        ShiftSettingsPanelsForAudioOutput()

    End Sub

    Private Sub LoadKaraPlayerThemeModeSetting()

        ' Only an exact match with an enum name after trimming is accepted; for example "
        ' DarkPresenter " selects Dark.
        Dim savedThemeModeText As String = DatabaseHelper.GetSettingValue(KaraPlayerThemeModeSettingName).Trim()

        If savedThemeModeText = KaraPlayerThemeMode.DarkPresenter.ToString() Then

            KaraPlayerThemeManager.CurrentThemeMode = KaraPlayerThemeMode.DarkPresenter

        ElseIf savedThemeModeText = KaraPlayerThemeMode.ModernLight.ToString() Then

            KaraPlayerThemeManager.CurrentThemeMode = KaraPlayerThemeMode.ModernLight

        Else

            ' Any other text, including an empty value, falls back to Light and is written back,
            ' so the next load finds a valid name.
            KaraPlayerThemeManager.CurrentThemeMode = KaraPlayerThemeMode.ModernLight
            DatabaseHelper.SaveSettingValue(KaraPlayerThemeModeSettingName, KaraPlayerThemeMode.ModernLight.ToString())

        End If

    End Sub

    ''' <summary>
    ''' Stores the enum name, which is the same text LoadKaraPlayerThemeModeSetting compares
    ''' against.
    ''' </summary>
    Private Sub SaveKaraPlayerThemeModeSetting(ByVal ThemeMode As KaraPlayerThemeMode)

        DatabaseHelper.SaveSettingValue(KaraPlayerThemeModeSettingName, ThemeMode.ToString())

    End Sub

    Private Sub SelectCurrentThemeModeInSettingsCombo()

        If cboKaraPlayerThemeMode Is Nothing Then

            Return

        End If

        ' Selects the first item whose mode equals the manager's current mode.
        For itemIndex As Integer = 0 To cboKaraPlayerThemeMode.Items.Count - 1

            Dim themeItem As ThemeModeListItem = TryCast(cboKaraPlayerThemeMode.Items(itemIndex), ThemeModeListItem)

            If themeItem IsNot Nothing AndAlso themeItem.ThemeMode = KaraPlayerThemeManager.CurrentThemeMode Then

                cboKaraPlayerThemeMode.SelectedIndex = itemIndex

                Return

            End If

        Next

        ' If nothing matches, the first item (Light) is selected.
        If cboKaraPlayerThemeMode.Items.Count > 0 Then

            cboKaraPlayerThemeMode.SelectedIndex = 0

        End If

    End Sub

    ''' <summary>
    ''' Falls back to the current mode when the combo is missing or has no selection, so Apply then
    ''' just re-saves the current mode.
    ''' </summary>
    Private Function GetSelectedThemeModeFromSettingsCombo() As KaraPlayerThemeMode

        If cboKaraPlayerThemeMode Is Nothing Then

            Return KaraPlayerThemeManager.CurrentThemeMode

        End If

        Dim selectedThemeItem As ThemeModeListItem = TryCast(cboKaraPlayerThemeMode.SelectedItem, ThemeModeListItem)

        If selectedThemeItem Is Nothing Then

            Return KaraPlayerThemeManager.CurrentThemeMode

        Else

            Return selectedThemeItem.ThemeMode

        End If

    End Function

    Private Function GetThemeModeDisplayName(ByVal ThemeMode As KaraPlayerThemeMode) As String

        ' Every value except DarkPresenter is shown as "Light".
        Select Case ThemeMode

            Case KaraPlayerThemeMode.DarkPresenter
                Return "Dark"

            Case Else
                Return "Light"

        End Select

    End Function

    Private Sub UpdateKaraPlayerThemeModeStatus(ByVal StatusText As String)

        If lblKaraPlayerThemeModeStatus IsNot Nothing Then

            ' Nothing is shown as an empty label.
            lblKaraPlayerThemeModeStatus.Text = If(StatusText Is Nothing, "", StatusText)

        End If

    End Sub

    Private Sub cmdApplyKaraPlayerThemeMode_Click(sender As Object, e As EventArgs)

        Dim selectedThemeMode As KaraPlayerThemeMode = GetSelectedThemeModeFromSettingsCombo()

        ' Any mode other than DarkPresenter is normalized to ModernLight, matching the two values
        ' the loader accepts.
        If selectedThemeMode <> KaraPlayerThemeMode.DarkPresenter Then

            selectedThemeMode = KaraPlayerThemeMode.ModernLight

        End If

        ' The manager is updated and the setting saved before the restyling calls that follow.
        KaraPlayerThemeManager.CurrentThemeMode = selectedThemeMode
        SaveKaraPlayerThemeModeSetting(selectedThemeMode)

        ApplyPresenterThemeToExistingControls()
        ApplySettingsTabAppearance()
        ShiftSettingsPanelsForAudioOutput()
        UpdateAudienceMainScreenButtonStates()
        ' Re-syncs the combo with the mode that was actually applied after normalization.
        SelectCurrentThemeModeInSettingsCombo()
        UpdateKaraPlayerThemeModeStatus("Theme applied: " & GetThemeModeDisplayName(selectedThemeMode) & ".")

    End Sub

End Class

' Builds the ticker settings group box for the presenter form and converts between the ticker's
' stored speed, size and position values and the text shown in its drop-down lists. Colour
' handlers keep the chosen ticker and idle-screen colours in form fields and copy them into
' preview swatches; the idle text colour can instead be derived from the idle background's
' brightness. The ticker controls are assigned to form fields in BuildAudienceTickerSettingsPanel,
' and the helpers that touch controls check for Nothing first, returning Medium or doing nothing
' when the controls don't exist. Saved settings are read through DatabaseHelper.GetSettingValue
' and normalised to a fixed set of choices, so unknown or blank values fall back to a default.
Partial Public Class frmPresenter
    Inherits Form

    ' -------- Show ticker settings --------

    Private Function BuildAudienceTickerSettingsPanel() As GroupBox
        ' The caller decides where the returned group box goes; Dock Fill lets it take that space,
        ' and the left margin of 8 keeps it off whatever sits to its left.
        Dim gp As New GroupBox() With {.Text = "Show Ticker Settings"}
        gp.Dock = DockStyle.Fill
        gp.Padding = New Padding(12)
        gp.Margin = New Padding(8, 0, 0, 0)

        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 9,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        ' Row heights in order: checkbox 44, the five setting rows 48 each, help text 34, buttons
        ' 48, which is 44+240+34+48 = 366 fixed pixels; the last row is a 100% row that takes
        ' whatever height remains, so a short group box squeezes only the status label.
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Assigned to a form field rather than a local so the checkbox stays reachable after this
        ' method returns; it starts checked.
        chkAudienceTickerVisible = New CheckBox() With {.Dock = DockStyle.Fill}
        chkAudienceTickerVisible.Text = "Show ticker"
        chkAudienceTickerVisible.Checked = True
        chkAudienceTickerVisible.Font = New Font("Arial Narrow", 15, FontStyle.Bold)
        chkAudienceTickerVisible.TextAlign = ContentAlignment.MiddleLeft
        chkAudienceTickerVisible.Margin = New Padding(0)
        chkAudienceTickerVisible.Padding = New Padding(0)

        ' Each setting row is its own one-row table with fixed 130-pixel label and 150-pixel
        ' control columns, so labels and combos line up across rows; the third column stretches
        ' for help text, and the 4-pixel bottom margin leaves 44 of the row's 48 pixels for
        ' content.
        Dim pnlPosition As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        pnlPosition.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        pnlPosition.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        pnlPosition.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblPosition As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Position:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        ' DropDownList blocks free typing, so SelectedItem is either one of the added strings or
        ' Nothing; the 7-pixel top and bottom margins keep the combo vertically centred in its
        ' row.
        cboAudienceTickerPosition = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 13, FontStyle.Regular),
            .Margin = New Padding(0, 7, 10, 7)
        }
        cboAudienceTickerPosition.Items.Add("Top")
        cboAudienceTickerPosition.Items.Add("Bottom")
        ' Top is selected by default, which is also the fallback of every position helper further
        ' down.
        cboAudienceTickerPosition.SelectedIndex = 0

        Dim lblPositionHelp As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Top or bottom of audience screen",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0)
        }

        pnlPosition.Controls.Add(lblPosition, 0, 0)
        pnlPosition.Controls.Add(cboAudienceTickerPosition, 1, 0)
        pnlPosition.Controls.Add(lblPositionHelp, 2, 0)

        Dim pnlSpeed As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        pnlSpeed.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        pnlSpeed.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        pnlSpeed.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblSpeed As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Ticker speed:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        cboAudienceTickerSpeed = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 13, FontStyle.Regular),
            .Margin = New Padding(0, 7, 10, 7)
        }
        ' Slow and Fast use shared display-text constants while Medium is a literal; the
        ' text-to-value helpers compare against the same constants and literal, so renaming an
        ' item means changing the matching comparison as well.
        cboAudienceTickerSpeed.Items.Add(AudienceTickerSpeedSlowDisplayText)
        cboAudienceTickerSpeed.Items.Add("Medium")
        cboAudienceTickerSpeed.Items.Add(AudienceTickerSpeedFastDisplayText)
        ' Selection by value only works because "Medium" equals the added item; a different string
        ' would match nothing and leave the combo unselected.
        cboAudienceTickerSpeed.SelectedItem = "Medium"

        Dim lblSpeedHelp As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Slow / Medium / Fast",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0)
        }

        pnlSpeed.Controls.Add(lblSpeed, 0, 0)
        pnlSpeed.Controls.Add(cboAudienceTickerSpeed, 1, 0)
        pnlSpeed.Controls.Add(lblSpeedHelp, 2, 0)

        Dim pnlSize As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        pnlSize.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        pnlSize.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        pnlSize.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblSize As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Ticker size:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        cboAudienceTickerSize = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 13, FontStyle.Regular),
            .Margin = New Padding(0, 7, 10, 7)
        }
        ' These strings must match the literals in GetAudienceTickerSizeDisplayText exactly and
        ' those in GetAudienceTickerSizeValueFromDisplayText apart from letter case.
        cboAudienceTickerSize.Items.Add("Small")
        cboAudienceTickerSize.Items.Add("Medium")
        cboAudienceTickerSize.Items.Add("Large")
        cboAudienceTickerSize.SelectedItem = "Medium"

        Dim lblSizeHelp As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Small / Medium / Large",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0)
        }

        pnlSize.Controls.Add(lblSize, 0, 0)
        pnlSize.Controls.Add(cboAudienceTickerSize, 1, 0)
        pnlSize.Controls.Add(lblSizeHelp, 2, 0)

        ' Colour rows use four columns: 130 for the label, 70 for the swatch (58 wide plus 8 right
        ' margin), 145 for the button (132 plus 8), and an empty stretching column that absorbs
        ' the rest of the width.
        Dim pnlTextColour As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        pnlTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        pnlTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        pnlTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        pnlTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblTextColour As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Text colour:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        ' White is only the starting look; UpdateAudienceTickerColourPreviews overwrites it from
        ' CurrentAudienceTickerTextColour.
        pnlAudienceTickerTextColourPreview = New Panel() With {
            .Width = 58,
            .Height = 28,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Margin = New Padding(0, 9, 8, 9)
        }

        cmdChooseAudienceTickerTextColour = New Button()
        cmdChooseAudienceTickerTextColour.Text = "Choose"
        cmdChooseAudienceTickerTextColour.Width = 132
        cmdChooseAudienceTickerTextColour.Height = 30
        cmdChooseAudienceTickerTextColour.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        cmdChooseAudienceTickerTextColour.Margin = New Padding(0, 8, 8, 8)
        AddHandler cmdChooseAudienceTickerTextColour.Click, AddressOf cmdChooseAudienceTickerTextColour_Click

        pnlTextColour.Controls.Add(lblTextColour, 0, 0)
        pnlTextColour.Controls.Add(pnlAudienceTickerTextColourPreview, 1, 0)
        pnlTextColour.Controls.Add(cmdChooseAudienceTickerTextColour, 2, 0)

        Dim pnlBackColour As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        pnlBackColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        pnlBackColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        pnlBackColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        pnlBackColour.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lblBackColour As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Back colour:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0)
        }

        ' Same layout as the text colour row; black is only the starting look until
        ' UpdateAudienceTickerColourPreviews copies in CurrentAudienceTickerBackgroundColour.
        pnlAudienceTickerBackgroundColourPreview = New Panel() With {
            .Width = 58,
            .Height = 28,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.Black,
            .Margin = New Padding(0, 9, 8, 9)
        }

        cmdChooseAudienceTickerBackgroundColour = New Button()
        cmdChooseAudienceTickerBackgroundColour.Text = "Choose"
        cmdChooseAudienceTickerBackgroundColour.Width = 132
        cmdChooseAudienceTickerBackgroundColour.Height = 30
        cmdChooseAudienceTickerBackgroundColour.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        cmdChooseAudienceTickerBackgroundColour.Margin = New Padding(0, 8, 8, 8)
        AddHandler cmdChooseAudienceTickerBackgroundColour.Click, AddressOf cmdChooseAudienceTickerBackgroundColour_Click

        pnlBackColour.Controls.Add(lblBackColour, 0, 0)
        pnlBackColour.Controls.Add(pnlAudienceTickerBackgroundColourPreview, 1, 0)
        pnlBackColour.Controls.Add(cmdChooseAudienceTickerBackgroundColour, 2, 0)

        Dim lblTickerHelp As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Ticker hidden = main audience display uses full height.",
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }

        ' WrapContents False keeps both buttons on one line; with AutoScroll off, a panel narrower
        ' than 175+8+115 = 298 pixels clips the Reset button instead of wrapping or scrolling it.
        Dim pnlTickerCommandButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 5, 0, 0),
            .Margin = New Padding(0)
        }

        cmdApplyAudienceTickerSettings = New Button() With {
            .Text = "Apply Ticker Settings",
            .Width = 175,
            .Height = 38,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0, 0, 8, 0)
        }

        cmdResetAudienceTickerSettings = New Button() With {
            .Text = "Reset Ticker",
            .Width = 115,
            .Height = 38,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0, 0, 0, 0)
        }

        AddHandler cmdApplyAudienceTickerSettings.Click, AddressOf cmdApplyAudienceTickerSettings_Click
        AddHandler cmdResetAudienceTickerSettings.Click, AddressOf cmdResetAudienceTickerSettings_Click

        pnlTickerCommandButtons.Controls.Add(cmdApplyAudienceTickerSettings)
        pnlTickerCommandButtons.Controls.Add(cmdResetAudienceTickerSettings)

        ' Starts empty; with AutoSize off and Dock Fill in the stretching last row, longer status
        ' text wraps within the remaining height.
        lblAudienceTickerSettingsStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Arial Narrow", 11, FontStyle.Bold),
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }

        ' Row indexes here must follow the RowStyles order above; adding a row means inserting its
        ' RowStyle at the same position and raising RowCount.
        tlp.Controls.Add(chkAudienceTickerVisible, 0, 0)
        tlp.Controls.Add(pnlPosition, 0, 1)
        tlp.Controls.Add(pnlSpeed, 0, 2)
        tlp.Controls.Add(pnlSize, 0, 3)
        tlp.Controls.Add(pnlTextColour, 0, 4)
        tlp.Controls.Add(pnlBackColour, 0, 5)
        tlp.Controls.Add(lblTickerHelp, 0, 6)
        tlp.Controls.Add(pnlTickerCommandButtons, 0, 7)
        tlp.Controls.Add(lblAudienceTickerSettingsStatus, 0, 8)

        gp.Controls.Add(tlp)
        Return gp
    End Function

    ''' <summary>
    ''' Thresholds checked with Slow first: any value at or below the slow constant shows as Slow,
    ''' any at or above the fast constant shows as Fast, and everything between shows as Medium, so
    ''' out-of-range stored numbers still land on one of the three combo items.
    ''' </summary>
    Private Function GetAudienceTickerSpeedDisplayText(SpeedValue As Integer) As String
        If SpeedValue <= AudienceTickerSpeedSlowValue Then
            Return AudienceTickerSpeedSlowDisplayText
        ElseIf SpeedValue >= AudienceTickerSpeedFastValue Then
            Return AudienceTickerSpeedFastDisplayText
        Else
            Return "Medium"
        End If
    End Function

    ''' <summary>
    ''' Same threshold scheme as the speed mapping: at or below the small constant gives Small, at
    ''' or above the large constant gives Large, anything between gives Medium.
    ''' </summary>
    Private Function GetAudienceTickerSizeDisplayText(SizeValue As Integer) As String
        If SizeValue <= AudienceTickerSizeSmallValue Then
            Return "Small"
        ElseIf SizeValue >= AudienceTickerSizeLargeValue Then
            Return "Large"
        Else
            Return "Medium"
        End If
    End Function

    ''' <summary>
    ''' Inverse of GetAudienceTickerSpeedDisplayText: Nothing becomes an empty string, text is
    ''' trimmed and compared ignoring case, and empty or unrecognised text yields the medium value,
    ''' so a round trip from a slow or fast value returns the same constant.
    ''' </summary>
    Private Function GetAudienceTickerSpeedValueFromDisplayText(DisplayText As String) As Integer
        Dim CleanText As String = (If(DisplayText, "")).Trim()

        If String.Equals(CleanText, AudienceTickerSpeedSlowDisplayText, StringComparison.OrdinalIgnoreCase) Then
            Return AudienceTickerSpeedSlowValue
        ElseIf String.Equals(CleanText, AudienceTickerSpeedFastDisplayText, StringComparison.OrdinalIgnoreCase) Then
            Return AudienceTickerSpeedFastValue
        Else
            Return AudienceTickerSpeedMediumValue
        End If
    End Function

    ''' <summary>
    ''' Trims and ignores case, so " large " returns the large value; Nothing, empty and unknown
    ''' text all return the medium value.
    ''' </summary>
    Private Function GetAudienceTickerSizeValueFromDisplayText(DisplayText As String) As Integer
        Dim CleanText As String = (If(DisplayText, "")).Trim()

        If String.Equals(CleanText, "Small", StringComparison.OrdinalIgnoreCase) Then
            Return AudienceTickerSizeSmallValue
        ElseIf String.Equals(CleanText, "Large", StringComparison.OrdinalIgnoreCase) Then
            Return AudienceTickerSizeLargeValue
        Else
            Return AudienceTickerSizeMediumValue
        End If
    End Function

    ''' <summary>
    ''' Before the panel is built the medium value is returned directly; with no selection the
    ''' literal "Medium" is passed on, which falls through to the medium branch.
    ''' </summary>
    Private Function GetSelectedAudienceTickerSpeedValue() As Integer
        If cboAudienceTickerSpeed Is Nothing Then Return AudienceTickerSpeedMediumValue
        Return GetAudienceTickerSpeedValueFromDisplayText((If(cboAudienceTickerSpeed.SelectedItem, "Medium")).ToString())
    End Function

    Private Function GetSelectedAudienceTickerSizeValue() As Integer
        ' Same fallbacks as the speed reader: no combo or no selection both end at the medium size
        ' value.
        If cboAudienceTickerSize Is Nothing Then Return AudienceTickerSizeMediumValue
        Return GetAudienceTickerSizeValueFromDisplayText((If(cboAudienceTickerSize.SelectedItem, "Medium")).ToString())
    End Function

    ''' <summary>
    ''' Setting SelectedItem to text that isn't in the list doesn't change the selection, so the
    ''' index check falls back to Medium whenever the combo is still unselected afterwards.
    ''' </summary>
    Private Sub SetAudienceTickerSpeedComboFromValue(SpeedValue As Integer)
        If cboAudienceTickerSpeed Is Nothing Then Exit Sub
        cboAudienceTickerSpeed.SelectedItem = GetAudienceTickerSpeedDisplayText(SpeedValue)
        If cboAudienceTickerSpeed.SelectedIndex < 0 Then cboAudienceTickerSpeed.SelectedItem = "Medium"
    End Sub

    ''' <summary>
    ''' Mirrors the speed setter: pick the item for the value's band, then fall back to Medium if
    ''' nothing is selected.
    ''' </summary>
    Private Sub SetAudienceTickerSizeComboFromValue(SizeValue As Integer)
        If cboAudienceTickerSize Is Nothing Then Exit Sub
        cboAudienceTickerSize.SelectedItem = GetAudienceTickerSizeDisplayText(SizeValue)
        If cboAudienceTickerSize.SelectedIndex < 0 Then cboAudienceTickerSize.SelectedItem = "Medium"
    End Sub

    ''' <summary>
    ''' No trimming here: only "Bottom" in any letter case gives Bottom, while Nothing, empty text
    ''' and " Bottom" with spaces all give Top.
    ''' </summary>
    Private Function GetAudienceTickerPositionDisplayText(PositionValue As String) As String
        If String.Equals(PositionValue, "Bottom", StringComparison.OrdinalIgnoreCase) Then Return "Bottom"
        Return "Top"
    End Function

    ''' <summary>
    ''' Trims first, so " bottom " becomes "Bottom"; Nothing is treated as empty and, like any other
    ''' text, gives Top.
    ''' </summary>
    Private Function GetAudienceTickerPositionFromDisplayText(DisplayText As String) As String
        If String.Equals((If(DisplayText, "")).Trim(), "Bottom", StringComparison.OrdinalIgnoreCase) Then
            Return "Bottom"
        End If
        Return "Top"
    End Function

    ''' <summary>
    ''' The saved value is trimmed and any case of Bottom gives Bottom; an unset or unrecognised
    ''' setting places the ticker at Top.
    ''' </summary>
    Private Function GetSavedAudienceTickerPosition() As String
        Dim SavedValue As String = DatabaseHelper.GetSettingValue(AudienceTickerPositionSettingName).Trim()
        If String.Equals(SavedValue, "Bottom", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(SavedValue, "Bottom", StringComparison.OrdinalIgnoreCase) Then
            Return "Bottom"
        End If
        Return "Top"
    End Function

    ''' <summary>
    ''' Each swatch is checked for Nothing so this can run before the panel exists; call it after
    ''' changing either ticker colour field so the swatches follow.
    ''' </summary>
    Private Sub UpdateAudienceTickerColourPreviews()
        If pnlAudienceTickerTextColourPreview IsNot Nothing Then
            pnlAudienceTickerTextColourPreview.BackColor = CurrentAudienceTickerTextColour
        End If
        If pnlAudienceTickerBackgroundColourPreview IsNot Nothing Then
            pnlAudienceTickerBackgroundColourPreview.BackColor = CurrentAudienceTickerBackgroundColour
        End If
    End Sub

    ''' <summary>
    ''' The picker opens fully expanded, seeded with the current colour. Cancel leaves the field and
    ''' swatch unchanged, and Exit Sub inside Using still disposes the dialog. On OK only the
    ''' in-memory field and swatch change; nothing is saved here.
    ''' </summary>
    Private Sub cmdChooseAudienceTickerTextColour_Click(sender As Object, e As EventArgs)
        Using ColourDialog As New ColorDialog()
            ColourDialog.AllowFullOpen = True
            ColourDialog.AnyColor = True
            ColourDialog.FullOpen = True
            ColourDialog.Color = CurrentAudienceTickerTextColour

            If ColourDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            CurrentAudienceTickerTextColour = ColourDialog.Color
            UpdateAudienceTickerColourPreviews()
            UpdateAudienceTickerSettingsStatus("Ticker text colour selected. Click Apply Screen Settings to save it.")
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as the text colour picker, acting on CurrentAudienceTickerBackgroundColour and its
    ''' swatch.
    ''' </summary>
    Private Sub cmdChooseAudienceTickerBackgroundColour_Click(sender As Object, e As EventArgs)
        Using ColourDialog As New ColorDialog()
            ColourDialog.AllowFullOpen = True
            ColourDialog.AnyColor = True
            ColourDialog.FullOpen = True
            ColourDialog.Color = CurrentAudienceTickerBackgroundColour

            If ColourDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            CurrentAudienceTickerBackgroundColour = ColourDialog.Color
            UpdateAudienceTickerColourPreviews()
            UpdateAudienceTickerSettingsStatus("Ticker background colour selected. Click Apply Screen Settings to save it.")
        End Using
    End Sub

    ''' <summary>
    ''' Scales each channel to 0–1 and weights green most and blue least; the weights sum to 1.
    ''' White (255,255,255) gives 1.0, so black; pure green gives 0.7152, so black; pure red gives
    ''' 0.2126, so white; grey 128 gives about 0.502, so black, while grey 127 gives about 0.498, so
    ''' white.
    ''' </summary>
    Private Function GetContrastingAudienceIdleTextColour(BackgroundColour As Color) As Color
        Dim Red As Double = BackgroundColour.R / 255.0
        Dim Green As Double = BackgroundColour.G / 255.0
        Dim Blue As Double = BackgroundColour.B / 255.0
        Dim Brightness As Double = (0.2126 * Red) + (0.7152 * Green) + (0.0722 * Blue)

        If Brightness > 0.5 Then
            Return Color.Black
        Else
            Return Color.White
        End If
    End Function

    ''' <summary>
    ''' With auto-contrast on, the stored manual colour is ignored but kept, so turning
    ''' auto-contrast off brings it back.
    ''' </summary>
    Private Function GetCurrentAudienceIdleTextColourForPreview() As Color
        If CurrentAudienceIdleTextAutoContrast Then Return GetContrastingAudienceIdleTextColour(CurrentAudienceIdleBackgroundColour)
        Return CurrentAudienceIdleTextColour
    End Function

    ''' <summary>
    ''' The choose button is disabled while auto-contrast is on, because the manual colour isn't
    ''' shown then.
    ''' </summary>
    Private Sub UpdateAudienceIdleTextColourPreview()
        If pnlAudienceIdleTextColourPreview IsNot Nothing Then
            pnlAudienceIdleTextColourPreview.BackColor = GetCurrentAudienceIdleTextColourForPreview()
        End If
        If cmdChooseAudienceIdleTextColour IsNot Nothing Then
            cmdChooseAudienceIdleTextColour.Enabled = Not CurrentAudienceIdleTextAutoContrast
        End If
    End Sub

    ''' <summary>
    ''' The field follows the checkbox before the preview and status are refreshed, so both read the
    ''' new state.
    ''' </summary>
    Private Sub chkAudienceIdleTextAutoContrast_CheckedChanged(sender As Object, e As EventArgs)
        If chkAudienceIdleTextAutoContrast IsNot Nothing Then
            CurrentAudienceIdleTextAutoContrast = chkAudienceIdleTextAutoContrast.Checked
        End If

        UpdateAudienceIdleTextColourPreview()
        UpdateAudienceScreenSettingsStatus(If(CurrentAudienceIdleTextAutoContrast, "Auto text colour selected. Click Apply Screen Settings to save it.", "Manual text colour selected. Choose a text colour, then click Apply Screen Settings."))
    End Sub

    Private Sub cmdChooseAudienceIdleTextColour_Click(sender As Object, e As EventArgs)
        Using ColourDialog As New ColorDialog()
            ColourDialog.AllowFullOpen = True
            ColourDialog.AnyColor = True
            ColourDialog.FullOpen = True
            ColourDialog.Color = CurrentAudienceIdleTextColour

            If ColourDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            CurrentAudienceIdleTextColour = ColourDialog.Color
            ' The field is cleared before unchecking the box. If the box was checked, setting
            ' Checked raises CheckedChanged, which reads the box into this same field and posts
            ' the manual-colour status; the status line below then replaces that message.
            CurrentAudienceIdleTextAutoContrast = False

            If chkAudienceIdleTextAutoContrast IsNot Nothing Then
                chkAudienceIdleTextAutoContrast.Checked = False
            End If

            UpdateAudienceIdleTextColourPreview()
            UpdateAudienceScreenSettingsStatus("Text colour selected. Click Apply Screen Settings to save it.")
        End Using
    End Sub

    ''' <summary>
    ''' Blank or whitespace means False. Stretch is recognised as the stored constant, its display
    ''' text, "1" or "true", in any letter case; any other value also returns False.
    ''' </summary>
    Private Function GetSavedAudienceMediaStretchToFill() As Boolean
        Dim SavedValue As String = DatabaseHelper.GetSettingValue(AudienceMediaFitModeSettingName).Trim()
        If String.IsNullOrWhiteSpace(SavedValue) Then Return False

        If String.Equals(SavedValue, AudienceMediaFitModeStretch, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(SavedValue, AudienceMediaFitModeStretchDisplayText, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(SavedValue, "1", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(SavedValue, "true", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return False
    End Function
End Class

' Builds the audience screen settings group for the presenter form: a group box holding a
' seven-row table with these rows in order: the MP3+G fit mode chooser, the idle background
' colour, the idle text colour with an Auto option, the idle graphic choice, the Apply and Reset
' buttons, and a status line. The combo box, checkboxes, buttons, colour previews, graphic path
' label and status label are stored in form-level fields, and their Click or CheckedChanged events
' are wired to the form's handler methods. Those handlers, and any code reading these fields,
' therefore depend on this builder having run first. Every table uses fixed pixel sizes with a
' trailing percent row or column, so leftover space collects in one empty spot instead of
' stretching the controls.
Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Returns a new group box with no parent, so the caller must add it to a container. Calling
    ''' this again would create fresh controls and overwrite the form fields, while the earlier
    ''' controls would keep their handlers attached.
    ''' </summary>
    Private Function BuildAudienceScreenMainSettingsPanel() As GroupBox
        ' ========================================================================================
        ' ── AUDIENCE SCREEN MAIN SETTINGS - Presenter launcher screen settings group ──
        ' ========================================================================================

        Dim grp As New GroupBox With {
            .Text = "Audience Screen Settings"
        }
        ' Fill docking sizes the group to its parent. The 12-pixel padding keeps the inner table
        ' away from the border, and the 8-pixel right margin spaces the group from a neighbour on
        ' its right when it sits in a layout panel.
        grp.Dock = DockStyle.Fill
        grp.Padding = New Padding(12)
        grp.Margin = New Padding(0, 0, 8, 0)

        Dim tlsAudienceScreen As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 7,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The six fixed rows total 50+56+56+90+48+34 = 334 pixels. The seventh row is a percent
        ' row that holds no control and takes whatever height remains, so a taller group grows
        ' empty space at the bottom instead of spreading the settings apart.
        tlsAudienceScreen.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        tlsAudienceScreen.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        tlsAudienceScreen.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        tlsAudienceScreen.RowStyles.Add(New RowStyle(SizeType.Absolute, 90))
        tlsAudienceScreen.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlsAudienceScreen.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        tlsAudienceScreen.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' The columns are 135 pixels for the label, 230 for the combo box and the rest for the
        ' hint. The 4-pixel bottom margin leaves a 46-pixel cell in the 50-pixel row, and the
        ' combo box's 7-pixel top and bottom margins leave 32 of that for the box.
        Dim tlsAudienceMediaFitMode As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        ' The same 135-pixel first column appears in the colour and graphic rows, so all the row
        ' labels line up.
        tlsAudienceMediaFitMode.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        tlsAudienceMediaFitMode.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230))
        tlsAudienceMediaFitMode.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim lblAudienceMediaFitMode As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "MP3+G fit:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0)
        }
        ' DropDownList lets the user pick only a listed entry and never type free text.
        cboAudienceMediaFitMode = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 13, FontStyle.Regular),
            .Margin = New Padding(0, 7, 10, 7)
        }
        ' Normal is added first, so index 0 is the normal entry and index 1 the stretch entry.
        cboAudienceMediaFitMode.Items.Add(AudienceMediaFitModeNormalDisplayText)
        cboAudienceMediaFitMode.Items.Add(AudienceMediaFitModeStretchDisplayText)
        ' This must come after the Add calls, because index 0 on an empty list would throw. It
        ' starts the box on the normal entry.
        cboAudienceMediaFitMode.SelectedIndex = 0
        Dim lblAudienceMediaFitModeHint As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Normal keeps shape / Stretch fills screen",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0)
        }
        ' Each control goes into an explicit column and row, so the order of these Add calls does
        ' not affect where the controls appear.
        tlsAudienceMediaFitMode.Controls.Add(lblAudienceMediaFitMode, 0, 0)
        tlsAudienceMediaFitMode.Controls.Add(cboAudienceMediaFitMode, 1, 0)
        tlsAudienceMediaFitMode.Controls.Add(lblAudienceMediaFitModeHint, 2, 0)

        ' Label, preview and button take 135+70+145 = 350 pixels. The fourth, percent column stays
        ' empty and absorbs the remaining width.
        Dim tlsAudienceIdleBackgroundColour As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        tlsAudienceIdleBackgroundColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        tlsAudienceIdleBackgroundColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        tlsAudienceIdleBackgroundColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        tlsAudienceIdleBackgroundColour.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim lblAudienceIdleBackgroundColour As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Idle back colour:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0)
        }
        ' The preview is not docked. 28 high with 10 above and below, it fills 48 of the 56 row.
        pnlAudienceIdleBackgroundColourPreview = New Panel With {
            .Width = 58,
            .Height = 28,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.Black,
            .Margin = New Padding(0, 10, 8, 10)
        }
        ' The button is not docked. At 132 wide plus an 8-pixel right margin it fits the 145
        ' column, and at 32 high with 8 above and below it takes the same 48 pixels as the preview
        ' beside it.
        cmdChooseAudienceIdleBackgroundColour = New Button With {
            .Text = "Choose",
            .Width = 132,
            .Height = 32,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 8, 8, 8)
        }
        AddHandler cmdChooseAudienceIdleBackgroundColour.Click, AddressOf cmdChooseAudienceIdleBackgroundColour_Click
        tlsAudienceIdleBackgroundColour.Controls.Add(lblAudienceIdleBackgroundColour, 0, 0)
        tlsAudienceIdleBackgroundColour.Controls.Add(pnlAudienceIdleBackgroundColourPreview, 1, 0)
        tlsAudienceIdleBackgroundColour.Controls.Add(cmdChooseAudienceIdleBackgroundColour, 2, 0)

        ' This row follows the background colour pattern but adds a 125-pixel column for the Auto
        ' checkbox: 135+125+70+145 = 475 fixed pixels, with the fifth column left empty.
        Dim tlsAudienceIdleTextColour As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        tlsAudienceIdleTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        tlsAudienceIdleTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 125))
        tlsAudienceIdleTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        tlsAudienceIdleTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        tlsAudienceIdleTextColour.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim lblAudienceIdleTextColour As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Idle text colour:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0)
        }
        ' The box starts checked. Its CheckedChanged handler is attached only after this
        ' initializer, so setting True here raises no event, and whatever that handler does on a
        ' change is not run for this starting state.
        chkAudienceIdleTextAutoContrast = New CheckBox With {
            .Dock = DockStyle.Fill,
            .Text = "Auto",
            .Checked = True,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 8, 4, 8)
        }
        AddHandler chkAudienceIdleTextAutoContrast.CheckedChanged, AddressOf chkAudienceIdleTextAutoContrast_CheckedChanged
        ' The preview starts white, against the black background preview above. It has the same 58
        ' by 28 size and 10-pixel vertical margins as that preview, so the two colour rows line
        ' up.
        pnlAudienceIdleTextColourPreview = New Panel With {
            .Width = 58,
            .Height = 28,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Margin = New Padding(0, 10, 8, 10)
        }
        cmdChooseAudienceIdleTextColour = New Button With {
            .Text = "Choose",
            .Width = 132,
            .Height = 32,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 8, 8, 8)
        }
        AddHandler cmdChooseAudienceIdleTextColour.Click, AddressOf cmdChooseAudienceIdleTextColour_Click
        tlsAudienceIdleTextColour.Controls.Add(lblAudienceIdleTextColour, 0, 0)
        tlsAudienceIdleTextColour.Controls.Add(chkAudienceIdleTextAutoContrast, 1, 0)
        tlsAudienceIdleTextColour.Controls.Add(pnlAudienceIdleTextColourPreview, 2, 0)
        tlsAudienceIdleTextColour.Controls.Add(cmdChooseAudienceIdleTextColour, 3, 0)

        ' The two 42-pixel rows make 84 pixels, which fits the 86 left in the 90-pixel outer row
        ' after this panel's 4-pixel bottom margin. Column 0 of row 1 gets no control, so the path
        ' label sits under the buttons, not under the checkbox.
        Dim tlsAudienceIdleGraphic As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0)
        }
        tlsAudienceIdleGraphic.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        tlsAudienceIdleGraphic.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlsAudienceIdleGraphic.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        tlsAudienceIdleGraphic.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        ' False is already the CheckBox default, and the handler is attached afterwards, so
        ' nothing fires while the panel is being built.
        chkAudienceIdleBackgroundImageEnabled = New CheckBox With {
            .Dock = DockStyle.Fill,
            .Text = "Use idle graphic",
            .Checked = False,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 6, 4, 6)
        }
        AddHandler chkAudienceIdleBackgroundImageEnabled.CheckedChanged, AddressOf chkAudienceIdleBackgroundImageEnabled_CheckedChanged
        ' WrapContents False keeps the two buttons on one line, which needs 140+8+80 = 228 pixels.
        ' With AutoScroll off, any part that does not fit a narrower column is clipped, not
        ' wrapped or scrolled.
        Dim pnlAudienceIdleGraphicButtons As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 4, 0, 0)
        }
        ' The flow panel's 4-pixel top padding plus this 32-pixel height leaves 6 pixels spare
        ' below the button in the 42-pixel row.
        cmdChooseAudienceIdleBackgroundImage = New Button With {
            .Text = "Choose Graphic",
            .Width = 140,
            .Height = 32,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0, 0, 8, 0)
        }
        AddHandler cmdChooseAudienceIdleBackgroundImage.Click, AddressOf cmdChooseAudienceIdleBackgroundImage_Click
        cmdClearAudienceIdleBackgroundImage = New Button With {
            .Text = "Clear",
            .Width = 80,
            .Height = 32,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0)
        }
        AddHandler cmdClearAudienceIdleBackgroundImage.Click, AddressOf cmdClearAudienceIdleBackgroundImage_Click
        ' Controls in a flow panel appear in the order they are added, so Choose Graphic is on the
        ' left and Clear on the right.
        pnlAudienceIdleGraphicButtons.Controls.Add(cmdChooseAudienceIdleBackgroundImage)
        pnlAudienceIdleGraphicButtons.Controls.Add(cmdClearAudienceIdleBackgroundImage)
        ' AutoEllipsis cuts a long path short with an ellipsis, so it does not wrap or spill out
        ' of its fixed 42-pixel cell. The starting text stands in until a graphic is chosen.
        lblAudienceIdleBackgroundImagePath = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "No graphic selected",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 10.5, FontStyle.Regular),
            .AutoEllipsis = True,
            .Margin = New Padding(0, 0, 0, 0)
        }
        tlsAudienceIdleGraphic.Controls.Add(chkAudienceIdleBackgroundImageEnabled, 0, 0)
        tlsAudienceIdleGraphic.Controls.Add(pnlAudienceIdleGraphicButtons, 1, 0)
        tlsAudienceIdleGraphic.Controls.Add(lblAudienceIdleBackgroundImagePath, 1, 1)

        ' The 5-pixel top padding plus the 38-pixel buttons uses 43 of the 48-pixel row. Apply
        ' appears left of Reset because it is added first.
        Dim tlsAudienceScreenBottomActions As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 5, 0, 0),
            .Margin = New Padding(0)
        }
        cmdApplyAudienceScreenSettings = New Button With {
            .Text = "Apply Screen Settings",
            .Width = 180,
            .Height = 38,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0, 0, 8, 0)
        }
        cmdResetAudienceScreenSettings = New Button With {
            .Text = "Reset Screen",
            .Width = 115,
            .Height = 38,
            .Font = New Font("Arial Narrow", 11.5, FontStyle.Regular),
            .Margin = New Padding(0, 0, 0, 0)
        }
        AddHandler cmdApplyAudienceScreenSettings.Click, AddressOf cmdApplyAudienceScreenSettings_Click
        AddHandler cmdResetAudienceScreenSettings.Click, AddressOf cmdResetAudienceScreenSettings_Click
        tlsAudienceScreenBottomActions.Controls.Add(cmdApplyAudienceScreenSettings)
        tlsAudienceScreenBottomActions.Controls.Add(cmdResetAudienceScreenSettings)

        ' The label starts empty in the 34-pixel row. Top-left alignment with 4 pixels of top
        ' padding holds any text it shows just under the action buttons.
        lblAudienceScreenSettingsStatus = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Arial Narrow", 11, FontStyle.Bold),
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }

        ' Rows 0 to 5 receive the nested panels in the order their heights were set above. Row 6
        ' gets nothing and only serves as the filler.
        tlsAudienceScreen.Controls.Add(tlsAudienceMediaFitMode, 0, 0)
        tlsAudienceScreen.Controls.Add(tlsAudienceIdleBackgroundColour, 0, 1)
        tlsAudienceScreen.Controls.Add(tlsAudienceIdleTextColour, 0, 2)
        tlsAudienceScreen.Controls.Add(tlsAudienceIdleGraphic, 0, 3)
        tlsAudienceScreen.Controls.Add(tlsAudienceScreenBottomActions, 0, 4)
        tlsAudienceScreen.Controls.Add(lblAudienceScreenSettingsStatus, 0, 5)

        ' Only the outer table is added to the group; the nested tables and flow panels reach the
        ' group through it.
        grp.Controls.Add(tlsAudienceScreen)

        Return grp
    End Function

End Class

' Builds the presenter form's Online Requests tab at run time and attaches it to the same
' TabControl that holds tabSettings, so the tab exists only after BuildOnlineRequestsTab has run.
' The build creates every control, stores it in a form field, wires its handlers and stacks
' everything into a five-row layout. Once the tree is complete it styles the tree, sets which
' schedule pickers apply, then refreshes the tab's data. The timezone picker is filled with
' IANA-style identifiers with Europe/London selected. GetSelectedOnlineRequestsScheduleTimezone
' reads the choice back and falls back to Europe/London whenever no usable item is selected.
Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Runs at most once per form and creates the tab's controls in dependency order: grids, button
    ''' row, limit controls, then the schedule group. Each control is assigned to its field before
    ''' handlers are attached. The whole tree is added to the tab before styling, and data is
    ''' refreshed only at the end.
    ''' </summary>
    Private Sub BuildOnlineRequestsTab()
        ' The flag is set before the parent lookup, so a call that ends at the error dialog still
        ' counts as built, and every later call returns here at once.
        If OnlineRequestsTabBuilt Then
            Exit Sub
        End If

        OnlineRequestsTabBuilt = True

        ' The new tab goes into whichever TabControl owns tabSettings; TryCast gives Nothing when
        ' that parent is some other kind of container or is not yet set.
        Dim mainTabControl As TabControl = TryCast(tabSettings.Parent, TabControl)
        If mainTabControl Is Nothing Then
            ' After the error no controls are created, so every Online Requests field stays
            ' Nothing.
            frmKaraPlayerDialog.ShowError(Me, "Online Requests Error", "The main tab control could not be found.", "OK")
            Exit Sub
        End If

        tabOnlineRequests = New TabPage() With {
            .Name = "tabOnlineRequests",
            .Text = "Online Requests",
            .Padding = New Padding(10)
        }

        mainTabControl.TabPages.Add(tabOnlineRequests)

        Dim mainLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50.0F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 118.0F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))

        lblOnlineRequestsHeading = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Online Requests",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Arial Narrow", 16.0F, FontStyle.Bold)
        }

        ' Both grids are read-only with single full-row selection, so the selection handlers see
        ' at most one selected row. AutoGenerateColumns is off, so the only columns are the ones
        ' ConfigureOnlineRequestsGrid adds.
        grdOnlineRequests = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False,
            .BackgroundColor = Color.White,
            .RowTemplate = New DataGridViewRow() With {
                .Height = 30
            }
        }

        ConfigureOnlineRequestsGrid()

        ' The requests grid gets three handlers, while the blocked-requesters grid below is wired
        ' only for SelectionChanged.
        AddHandler grdOnlineRequests.SelectionChanged, AddressOf grdOnlineRequests_SelectionChanged
        AddHandler grdOnlineRequests.CellDoubleClick, AddressOf grdOnlineRequests_CellDoubleClick
        AddHandler grdOnlineRequests.CellMouseDown, AddressOf grdOnlineRequests_CellMouseDown

        ' These settings match the requests grid except for the row height, which is 28 px instead
        ' of 30.
        grdBlockedOnlineRequesters = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False,
            .BackgroundColor = Color.White,
            .RowTemplate = New DataGridViewRow() With {
                .Height = 28
            }
        }

        ConfigureBlockedOnlineRequestersGrid()
        AddHandler grdBlockedOnlineRequesters.SelectionChanged, AddressOf grdBlockedOnlineRequesters_SelectionChanged

        ' The requests grid takes the remaining height and the blocked-requesters group a fixed
        ' 210 px; with 420 px available, each gets 210 px.
        Dim onlineRequestsLowerSectionLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        onlineRequestsLowerSectionLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        onlineRequestsLowerSectionLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 210.0F))

        ' The grid inside is Fill-docked, so the group's Padding sets its inset. The top margin of
        ' 6 separates the group from the requests grid above.
        Dim grpBlockedOnlineRequesters As New GroupBox() With {
            .Dock = DockStyle.Fill,
            .Text = "Blocked Requesters",
            .Font = New Font("Arial Narrow", 11.5F, FontStyle.Bold),
            .Padding = New Padding(6, 8, 6, 6),
            .Margin = New Padding(0, 6, 0, 0)
        }
        grpBlockedOnlineRequesters.Controls.Add(grdBlockedOnlineRequesters)
        onlineRequestsLowerSectionLayout.Controls.Add(grdOnlineRequests, 0, 0)
        onlineRequestsLowerSectionLayout.Controls.Add(grpBlockedOnlineRequesters, 0, 1)

        ' With no wrapping and no scrolling, controls past the right edge are clipped. The seven
        ' buttons, the label, the combo and the checkbox add up to 1112 px of widths before
        ' margins.
        Dim buttonsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 7, 0, 0),
            .Margin = New Padding(0)
        }

        ' Buttons get only their text here; their widths are passed later through
        ' PrepareOnlineRequestsButton.
        cmdOnlineRequestsCheck = New Button() With {
            .Text = "Check Online"
        }
        cmdOnlineRequestsOpenClose = New Button() With {
            .Text = "Close Requests"
        }
        cmdOnlineRequestsRefresh = New Button() With {
            .Text = "Refresh"
        }
        cmdOnlineRequestsAddToQueue = New Button() With {
            .Text = "Add to Queue"
        }
        cmdOnlineRequestsIgnore = New Button() With {
            .Text = "Ignore Request"
        }
        cmdOnlineRequestsBlockRequester = New Button() With {
            .Text = "Block Requester"
        }

        ' Checked is set in the initializer, before the CheckedChanged handler is attached, so the
        ' starting Unlimited state raises no limit-change call.
        chkOnlineRequestsLimitUnlimited = New CheckBox() With {
            .Text = "Unlimited",
            .AutoSize = False,
            .Width = 130,
            .Height = 28,
            .Margin = New Padding(6, 2, 2, 0),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Arial Narrow", 11.0F, FontStyle.Bold),
            .Checked = True
        }

        lblOnlineRequestsLimit = New Label() With {
            .Text = "Limit:",
            .AutoSize = False,
            .Width = 58,
            .Height = 28,
            .Margin = New Padding(24, 4, 0, 0),
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Arial Narrow", 11.0F, FontStyle.Bold)
        }

        ' DropDownList stops free typing, so the selected text is always one of the listed
        ' numbers.
        cboOnlineRequestsLimit = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 54,
            .Height = 28,
            .Margin = New Padding(4, 3, 4, 0),
            .Font = New Font("Arial Narrow", 11.0F, FontStyle.Bold)
        }

        ' Items are the strings "1" to "10", so index i holds the value i + 1.
        For requestLimitValue As Integer = 1 To 10
            cboOnlineRequestsLimit.Items.Add(requestLimitValue.ToString())
        Next

        ' Index 2 selects "3". Like the checkbox state, this is set before the
        ' SelectedIndexChanged handler is attached.
        cboOnlineRequestsLimit.SelectedIndex = 2
        cmdOnlineRequestsUnblockRequester = New Button() With {
            .Text = "Unblock"
        }

        ' The width given for each button differs, while the same helper is reused for the
        ' schedule buttons further down.
        PrepareOnlineRequestsButton(cmdOnlineRequestsCheck, 120)
        PrepareOnlineRequestsButton(cmdOnlineRequestsOpenClose, 150)
        PrepareOnlineRequestsButton(cmdOnlineRequestsRefresh, 90)
        PrepareOnlineRequestsButton(cmdOnlineRequestsAddToQueue, 130)
        PrepareOnlineRequestsButton(cmdOnlineRequestsIgnore, 130)
        PrepareOnlineRequestsButton(cmdOnlineRequestsBlockRequester, 145)
        PrepareOnlineRequestsButton(cmdOnlineRequestsUnblockRequester, 105)

        AddHandler cmdOnlineRequestsCheck.Click, AddressOf cmdOnlineRequestsCheck_Click
        AddHandler cmdOnlineRequestsOpenClose.Click, AddressOf cmdOnlineRequestsOpenClose_Click
        AddHandler cmdOnlineRequestsRefresh.Click, AddressOf cmdOnlineRequestsRefresh_Click
        AddHandler cmdOnlineRequestsAddToQueue.Click, AddressOf cmdOnlineRequestsAddToQueue_Click
        AddHandler cmdOnlineRequestsIgnore.Click, AddressOf cmdOnlineRequestsIgnore_Click
        AddHandler cmdOnlineRequestsBlockRequester.Click, AddressOf cmdOnlineRequestsBlockRequester_Click
        ' The checkbox and the combo share one handler, so both toggling Unlimited and picking a
        ' number go through OnlineRequestsLimitControl_Changed.
        AddHandler chkOnlineRequestsLimitUnlimited.CheckedChanged, AddressOf OnlineRequestsLimitControl_Changed
        AddHandler cboOnlineRequestsLimit.SelectedIndexChanged, AddressOf OnlineRequestsLimitControl_Changed
        AddHandler cmdOnlineRequestsUnblockRequester.Click, AddressOf cmdOnlineRequestsUnblockRequester_Click

        ' Add order is display order in the left-to-right flow: the action buttons first, then the
        ' Limit label, the number and the Unlimited box.
        buttonsPanel.Controls.Add(cmdOnlineRequestsCheck)
        buttonsPanel.Controls.Add(cmdOnlineRequestsOpenClose)
        buttonsPanel.Controls.Add(cmdOnlineRequestsRefresh)
        buttonsPanel.Controls.Add(cmdOnlineRequestsAddToQueue)
        buttonsPanel.Controls.Add(cmdOnlineRequestsIgnore)
        buttonsPanel.Controls.Add(cmdOnlineRequestsBlockRequester)
        buttonsPanel.Controls.Add(cmdOnlineRequestsUnblockRequester)
        buttonsPanel.Controls.Add(lblOnlineRequestsLimit)
        buttonsPanel.Controls.Add(cboOnlineRequestsLimit)
        buttonsPanel.Controls.Add(chkOnlineRequestsLimitUnlimited)

        ' This group fills the 118 px fourth row of the main layout.
        grpOnlineRequestsSchedule = New GroupBox() With {
            .Dock = DockStyle.Fill,
            .Text = "Scheduled Opening",
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Bold),
            .Padding = New Padding(10, 10, 10, 8),
            .Margin = New Padding(0, 0, 0, 4)
        }

        ' The picker row is fixed at 48 px, and the status label takes the rest of the group's
        ' inner height.
        Dim scheduleLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        scheduleLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        scheduleLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim schedulePickerPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }

        ' All three radio buttons share one parent panel, so WinForms keeps them mutually
        ' exclusive. "No scheduled" starts checked.
        radOnlineRequestsScheduleNone = New RadioButton() With {
            .Text = "No scheduled",
            .Width = 160,
            .Height = 34,
            .Checked = True,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 10, 0)
        }

        radOnlineRequestsScheduleOneOff = New RadioButton() With {
            .Text = "One-off",
            .Width = 145,
            .Height = 34,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 10, 0)
        }

        radOnlineRequestsScheduleWeekly = New RadioButton() With {
            .Text = "Weekly",
            .Width = 135,
            .Height = 34,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 14, 0)
        }

        ' The date is shown as yyyy-MM-dd. The time pickers use HH:mm, a 24-hour clock, with
        ' up-down spinners instead of a calendar drop-down.
        dtpOnlineRequestsOneOffDate = New DateTimePicker() With {
            .Width = 132,
            .Height = 34,
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "yyyy-MM-dd",
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 8, 0)
        }

        dtpOnlineRequestsOneOffTime = New DateTimePicker() With {
            .Width = 88,
            .Height = 34,
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "HH:mm",
            .ShowUpDown = True,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 14, 0)
        }

        ' DropDownList restricts the weekly day to the seven items added below.
        cboOnlineRequestsWeeklyDay = New ComboBox() With {
            .Width = 120,
            .Height = 34,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 8, 0)
        }

        ' Items are objects rather than strings so each day's number travels with the selection.
        ' Monday is 1 and Sunday is 7.
        cboOnlineRequestsWeeklyDay.Items.Add(New OnlineRequestsWeeklyDayListItem() With {
            .DisplayText = "Monday",
            .DayNumber = 1
        })
        cboOnlineRequestsWeeklyDay.Items.Add(New OnlineRequestsWeeklyDayListItem() With {
            .DisplayText = "Tuesday",
            .DayNumber = 2
        })
        cboOnlineRequestsWeeklyDay.Items.Add(New OnlineRequestsWeeklyDayListItem() With {
            .DisplayText = "Wednesday",
            .DayNumber = 3
        })
        cboOnlineRequestsWeeklyDay.Items.Add(New OnlineRequestsWeeklyDayListItem() With {
            .DisplayText = "Thursday",
            .DayNumber = 4
        })
        cboOnlineRequestsWeeklyDay.Items.Add(New OnlineRequestsWeeklyDayListItem() With {
            .DisplayText = "Friday",
            .DayNumber = 5
        })
        cboOnlineRequestsWeeklyDay.Items.Add(New OnlineRequestsWeeklyDayListItem() With {
            .DisplayText = "Saturday",
            .DayNumber = 6
        })
        cboOnlineRequestsWeeklyDay.Items.Add(New OnlineRequestsWeeklyDayListItem() With {
            .DisplayText = "Sunday",
            .DayNumber = 7
        })
        ' Index 5 selects Saturday, whose DayNumber is 6.
        cboOnlineRequestsWeeklyDay.SelectedIndex = 5

        dtpOnlineRequestsWeeklyTime = New DateTimePicker() With {
            .Width = 88,
            .Height = 34,
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "HH:mm",
            .ShowUpDown = True,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 14, 0)
        }

        cboOnlineRequestsScheduleTimezone = New ComboBox() With {
            .Width = 300,
            .Height = 34,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 10, 0)
        }
        ' Called only after the combo is assigned, because the helper exits without doing anything
        ' while the field is Nothing.
        PopulateOnlineRequestsScheduleTimezonePicker()

        cmdOnlineRequestsSaveSchedule = New Button() With {.Text = "Save Schedule"}
        cmdOnlineRequestsRefreshSchedule = New Button() With {.Text = "Refresh"}
        txtOnlineRequestsScheduledOpeningSummary = New TextBox() With {
            .ReadOnly = True,
            .Width = 430,
            .Height = 34,
            .Text = "No scheduled opening.",
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Margin = New Padding(16, 4, 8, 0)
        }
        cmdOnlineRequestsCancelSchedule = New Button() With {.Text = "Cancel"}

        ' The schedule buttons pass through the same helper as the action buttons.
        PrepareOnlineRequestsButton(cmdOnlineRequestsSaveSchedule, 130)
        PrepareOnlineRequestsButton(cmdOnlineRequestsRefreshSchedule, 140)
        PrepareOnlineRequestsButton(cmdOnlineRequestsCancelSchedule, 90)

        ' The Enabled values are set after PrepareOnlineRequestsButton, so these values are the
        ' ones that hold: Cancel starts disabled, while Save and Refresh start enabled.
        cmdOnlineRequestsSaveSchedule.Enabled = True
        cmdOnlineRequestsRefreshSchedule.Enabled = True
        cmdOnlineRequestsCancelSchedule.Enabled = False

        ' One handler serves all three radios. CheckedChanged fires for the button being cleared
        ' as well as the one being checked, so a single mode switch calls it twice.
        AddHandler radOnlineRequestsScheduleNone.CheckedChanged, AddressOf OnlineRequestsScheduleMode_CheckedChanged
        AddHandler radOnlineRequestsScheduleOneOff.CheckedChanged, AddressOf OnlineRequestsScheduleMode_CheckedChanged
        AddHandler radOnlineRequestsScheduleWeekly.CheckedChanged, AddressOf OnlineRequestsScheduleMode_CheckedChanged
        AddHandler cmdOnlineRequestsSaveSchedule.Click, AddressOf cmdOnlineRequestsSaveSchedule_Click
        AddHandler cmdOnlineRequestsRefreshSchedule.Click, AddressOf cmdOnlineRequestsRefreshSchedule_Click
        AddHandler cmdOnlineRequestsCancelSchedule.Click, AddressOf cmdOnlineRequestsCancelSchedule_Click

        ' Controls for every schedule mode share one no-wrap panel.
        ' UpdateOnlineRequestsScheduleModeVisibility is called once the tree is complete.
        schedulePickerPanel.Controls.Add(radOnlineRequestsScheduleNone)
        schedulePickerPanel.Controls.Add(radOnlineRequestsScheduleOneOff)
        schedulePickerPanel.Controls.Add(radOnlineRequestsScheduleWeekly)
        schedulePickerPanel.Controls.Add(dtpOnlineRequestsOneOffDate)
        schedulePickerPanel.Controls.Add(dtpOnlineRequestsOneOffTime)
        schedulePickerPanel.Controls.Add(cboOnlineRequestsWeeklyDay)
        schedulePickerPanel.Controls.Add(dtpOnlineRequestsWeeklyTime)
        schedulePickerPanel.Controls.Add(cboOnlineRequestsScheduleTimezone)
        schedulePickerPanel.Controls.Add(cmdOnlineRequestsSaveSchedule)
        schedulePickerPanel.Controls.Add(cmdOnlineRequestsRefreshSchedule)
        schedulePickerPanel.Controls.Add(txtOnlineRequestsScheduledOpeningSummary)
        schedulePickerPanel.Controls.Add(cmdOnlineRequestsCancelSchedule)

        ' This placeholder text stays until a schedule status is loaded into the label.
        lblOnlineRequestsScheduleStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Scheduled opening status not loaded.",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Arial Narrow", 11.5F, FontStyle.Regular),
            .Margin = New Padding(0)
        }

        scheduleLayout.Controls.Add(schedulePickerPanel, 0, 0)
        scheduleLayout.Controls.Add(lblOnlineRequestsScheduleStatus, 0, 1)
        grpOnlineRequestsSchedule.Controls.Add(scheduleLayout)

        lblOnlineRequestsStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' The row indexes follow the order the RowStyles were added, from the 50 px heading row at
        ' 0 to the 34 px status row at 4.
        mainLayout.Controls.Add(lblOnlineRequestsHeading, 0, 0)
        mainLayout.Controls.Add(onlineRequestsLowerSectionLayout, 0, 1)
        mainLayout.Controls.Add(buttonsPanel, 0, 2)
        mainLayout.Controls.Add(grpOnlineRequestsSchedule, 0, 3)
        mainLayout.Controls.Add(lblOnlineRequestsStatus, 0, 4)

        tabOnlineRequests.Controls.Add(mainLayout)

        ' Styling runs after the whole tree is attached to the tab, so it can reach every control
        ' added above; anything added to the tab after this call is not covered by it.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabOnlineRequests, KaraPlayerThemeArea.Management)

        ' Runs after the radios and pickers exist, starting from the "No scheduled" state.
        UpdateOnlineRequestsScheduleModeVisibility()

        ' Data refreshes come last, once every field they may touch has been assigned.
        RefreshOnlineRequestsTab(False)
        RefreshVenueManagementTab(0)
    End Sub

    ''' <summary>
    ''' The list is cleared first, so calling this again replaces the thirteen entries instead of
    ''' duplicating them. Each item keeps its display text separate from the IANA-style identifier
    ''' that is read back.
    ''' </summary>
    Private Sub PopulateOnlineRequestsScheduleTimezonePicker()
        If cboOnlineRequestsScheduleTimezone Is Nothing Then
            Exit Sub
        End If

        cboOnlineRequestsScheduleTimezone.Items.Clear()

        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "United Kingdom - Europe/London",
            .TimezoneId = "Europe/London"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "Ireland - Europe/Dublin",
            .TimezoneId = "Europe/Dublin"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "UTC",
            .TimezoneId = "UTC"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "Central Europe - Europe/Paris",
            .TimezoneId = "Europe/Paris"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "Spain - Europe/Madrid",
            .TimezoneId = "Europe/Madrid"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "Portugal - Europe/Lisbon",
            .TimezoneId = "Europe/Lisbon"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "Eastern Europe - Europe/Athens",
            .TimezoneId = "Europe/Athens"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "US Eastern - America/New_York",
            .TimezoneId = "America/New_York"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "US Central - America/Chicago",
            .TimezoneId = "America/Chicago"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "US Mountain - America/Denver",
            .TimezoneId = "America/Denver"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "US Pacific - America/Los_Angeles",
            .TimezoneId = "America/Los_Angeles"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "Australia Eastern - Australia/Sydney",
            .TimezoneId = "Australia/Sydney"
        })
        cboOnlineRequestsScheduleTimezone.Items.Add(New OnlineRequestsTimezoneListItem() With {
            .DisplayText = "New Zealand - Pacific/Auckland",
            .TimezoneId = "Pacific/Auckland"
        })

        ' The default choice depends on SetOnlineRequestsScheduleTimezoneSelection matching
        ' "Europe/London" against the TimezoneId values added above.
        SetOnlineRequestsScheduleTimezoneSelection("Europe/London")
    End Sub

    ''' <summary>
    ''' Returns the selected item's TimezoneId with surrounding spaces trimmed, so an id of " UTC "
    ''' comes back as "UTC". Europe/London is returned in three cases: the combo has not been built,
    ''' the selection is empty or not a timezone item, or the id is blank.
    ''' </summary>
    Private Function GetSelectedOnlineRequestsScheduleTimezone() As String
        If cboOnlineRequestsScheduleTimezone Is Nothing Then
            Return "Europe/London"
        End If

        ' TryCast gives Nothing for an empty selection as well as for any item that is not an
        ' OnlineRequestsTimezoneListItem; both cases use the fallback below.
        Dim selectedItem As OnlineRequestsTimezoneListItem =
            TryCast(cboOnlineRequestsScheduleTimezone.SelectedItem, OnlineRequestsTimezoneListItem)

        If selectedItem Is Nothing Then
            Return "Europe/London"
        End If

        ' Every id added above is non-blank, so this guard matters only if the list is filled some
        ' other way.
        If String.IsNullOrWhiteSpace(selectedItem.TimezoneId) Then
            Return "Europe/London"
        End If

        Return selectedItem.TimezoneId.Trim()
    End Function

End Class

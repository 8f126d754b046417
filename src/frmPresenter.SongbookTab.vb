' Creates the presenter's Songbook tab at runtime, inside the same TabControl that holds the
' settings tab, and wires its controls to event handlers of this form. BuildSongbookTab stacks six
' rows: a venue heading, a QR code and public link group, a venue-to-songbook assignment group, a
' row of publishing buttons, a delete group and a bottom status label. The created controls are
' kept in form fields, and the SongbookTabBuilt flag turns every later call into a no-op. Once the
' tab exists, the method refreshes the venue display and loads the venue drop-down. It then
' reloads that drop-down after a subscription check on every tab change, and queues a load of the
' online songbooks to run after the method returns.
Partial Public Class frmPresenter
    Inherits Form


    ''' <summary>
    ''' Builds the whole tab in one pass, so controls, handlers and the tab page are each created
    ''' exactly once per form instance.
    ''' </summary>
    Private Sub BuildSongbookTab()
        If SongbookTabBuilt Then Exit Sub

        ' The flag is set before the parent lookup. If the TabControl cannot be found, the error
        ' is shown once and later calls exit silently instead of retrying.
        SongbookTabBuilt = True

        ' The target TabControl is found through tabSettings' parent. This needs tabSettings to
        ' already sit directly on a TabControl page list, or the cast yields Nothing.
        Dim tabs = TryCast(tabSettings.Parent, TabControl)

        If tabs Is Nothing Then
            frmKaraPlayerDialog.ShowError(Me, "Songbook Error", "The main tab control could not be found.", "OK")
            Exit Sub
        End If

        tabSongbook = New TabPage With {
            .Name = "tabSongbook",
            .Text = "Songbook",
            .Padding = New Padding(10)
        }

        ' Add places the new page after every existing page, so the Songbook tab always appears
        ' last at the time it is built.
        tabs.TabPages.Add(tabSongbook)

        ' The five absolute rows add up to 48 + 135 + 240 + 120 + 120 = 663 pixels. The final 100%
        ' row, which holds the status label, gets whatever height remains, or none when the tab is
        ' shorter than that.
        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 135))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 240))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 120))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 120))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        lblSongbookVenueStatus = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 16, FontStyle.Bold),
            .Text = "Songbook"
        }

        Dim qrGroup As New GroupBox With {
            .Text = "Venue QR Code / Public Link"
        }

        qrGroup.Dock = DockStyle.Fill
        ' The larger top padding keeps the group's caption text from overlapping the inner layout.
        qrGroup.Padding = New Padding(10, 22, 10, 10)
        qrGroup.Margin = New Padding(0, 0, 0, 8)
        qrGroup.Font = New Font("Arial Narrow", 13, FontStyle.Regular)

        ' The link box takes the width left after three 150 px button columns. For example, an 800
        ' px wide group body leaves 800 - 450 = 350 px for the link. Row 0 holds the link and
        ' buttons at 68 px, and row 1 gives the rest to the help label.
        Dim qrLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 2,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        qrLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        qrLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        qrLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        qrLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))

        qrLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 68))
        qrLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        txtSongbookPublicLink = New TextBox With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .Font = New Font("Arial Narrow", 13, FontStyle.Regular),
            .Margin = New Padding(0, 16, 14, 10)
        }

        cmdSongbookCopyPublicLink = New Button With {
            .Text = "Copy Link"
        }

        cmdSongbookSaveQrCode = New Button With {
            .Text = "Save QR"
        }

        cmdSongbookPrintQrCode = New Button With {
            .Text = "Print QR"
        }

        PrepareSongbookButton(cmdSongbookCopyPublicLink, 135)
        PrepareSongbookButton(cmdSongbookSaveQrCode, 135)
        PrepareSongbookButton(cmdSongbookPrintQrCode, 135)

        ' Handlers are attached here only once, because the build flag stops this method from
        ' running twice. Each click therefore raises its handler a single time.
        AddHandler cmdSongbookCopyPublicLink.Click, AddressOf cmdSongbookCopyPublicLink_Click
        AddHandler cmdSongbookSaveQrCode.Click, AddressOf cmdSongbookSaveQrCode_Click
        AddHandler cmdSongbookPrintQrCode.Click, AddressOf cmdSongbookPrintQrCode_Click

        Dim lblQrHelp As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Text = "This public venue link is used for the QR code landing page."
        }

        qrLayout.Controls.Add(txtSongbookPublicLink, 0, 0)
        qrLayout.Controls.Add(cmdSongbookCopyPublicLink, 1, 0)
        qrLayout.Controls.Add(cmdSongbookSaveQrCode, 2, 0)
        qrLayout.Controls.Add(cmdSongbookPrintQrCode, 3, 0)
        qrLayout.Controls.Add(lblQrHelp, 0, 1)
        ' Spanning all four columns lets the help text use the full group width instead of only
        ' the link column.
        qrLayout.SetColumnSpan(lblQrHelp, 4)

        qrGroup.Controls.Add(qrLayout)

        Dim assignmentGroup As New GroupBox With {
            .Text = "Venue Songbook Assignment"
        }

        assignmentGroup.Dock = DockStyle.Fill
        assignmentGroup.Padding = New Padding(10, 24, 10, 10)
        assignmentGroup.Margin = New Padding(0, 0, 0, 8)
        assignmentGroup.Font = New Font("Arial Narrow", 13, FontStyle.Regular)

        ' The two 40% columns split equally whatever width remains after the fixed 180 and 155 px
        ' button columns. For example, 1000 px leaves 665 px, so each drop-down column gets 332.5
        ' px.
        Dim assignmentLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        assignmentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        assignmentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        assignmentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180))
        assignmentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 155))

        assignmentLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        assignmentLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        assignmentLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblVenue As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Venue",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold)
        }

        Dim lblOnlineSongbook As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Online songbook",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold)
        }

        ' DropDownList restricts the venue choice to items already in the list; no free text can
        ' be typed.
        cboSongbookVenues = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 13.5, FontStyle.Regular),
            .Margin = New Padding(0, 8, 14, 8)
        }

        cboSongbookOnlineSongbooks = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 13.5, FontStyle.Regular),
            .Margin = New Padding(0, 8, 14, 8)
        }

        cmdSongbookAssignSelectedToVenue = New Button With {
            .Text = "Assign"
        }

        cmdSongbookRefreshOnlineSongbooks = New Button With {
            .Text = "Refresh"
        }

        PrepareSongbookButton(cmdSongbookAssignSelectedToVenue, 165)
        PrepareSongbookButton(cmdSongbookRefreshOnlineSongbooks, 140)

        ' These handlers are attached while both lists are still empty. They fire later, when
        ' items are loaded and a selection is made.
        AddHandler cboSongbookVenues.SelectedIndexChanged, AddressOf cboSongbookVenues_SelectedIndexChanged
        AddHandler cboSongbookOnlineSongbooks.SelectedIndexChanged, AddressOf cboSongbookOnlineSongbooks_SelectedIndexChanged
        AddHandler cmdSongbookAssignSelectedToVenue.Click, AddressOf cmdSongbookAssignSelectedToVenue_Click
        AddHandler cmdSongbookRefreshOnlineSongbooks.Click, AddressOf cmdSongbookRefreshOnlineSongbooks_Click

        ' The read-only multiline box with no scroll bars shows only what fits its row. Its
        ' initial text announces the loads started at the end of this method.
        txtSongbookAssignmentStatus = New TextBox With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .Multiline = True,
            .ScrollBars = ScrollBars.None,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .BackColor = SystemColors.Control,
            .ForeColor = Color.Black,
            .Margin = New Padding(0, 6, 0, 0),
            .Text = "Loading venues and online songbooks."
        }

        assignmentLayout.Controls.Add(lblVenue, 0, 0)
        assignmentLayout.Controls.Add(lblOnlineSongbook, 1, 0)
        assignmentLayout.Controls.Add(cboSongbookVenues, 0, 1)
        assignmentLayout.Controls.Add(cboSongbookOnlineSongbooks, 1, 1)
        assignmentLayout.Controls.Add(cmdSongbookAssignSelectedToVenue, 2, 1)
        assignmentLayout.Controls.Add(cmdSongbookRefreshOnlineSongbooks, 3, 1)
        assignmentLayout.Controls.Add(txtSongbookAssignmentStatus, 0, 2)
        ' The status box spans every column of row 2, under both drop-downs and both buttons.
        assignmentLayout.SetColumnSpan(txtSongbookAssignmentStatus, 4)

        assignmentGroup.Controls.Add(assignmentLayout)

        Dim publishingGroup As New GroupBox With {
            .Text = "Songbook Publishing Tools"
        }

        publishingGroup.Dock = DockStyle.Fill
        publishingGroup.Padding = New Padding(10, 24, 10, 10)
        publishingGroup.Margin = New Padding(0, 0, 0, 8)
        publishingGroup.Font = New Font("Arial Narrow", 13, FontStyle.Regular)

        Dim publishingLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' Three fixed columns hold the three buttons. The fourth, percentage column takes the
        ' remaining width and stays empty, which keeps the buttons packed to the left.
        publishingLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 195))
        publishingLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165))
        publishingLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))
        publishingLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        publishingLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        cmdSongbookUploadFromLibrary = New Button With {
            .Text = "Upload Master"
        }

        cmdSongbookExportCsv = New Button With {
            .Text = "Export CSV"
        }

        cmdSongbookUploadCsv = New Button With {
            .Text = "Upload Named CSV"
        }

        PrepareSongbookButton(cmdSongbookUploadFromLibrary, 180)
        PrepareSongbookButton(cmdSongbookExportCsv, 150)
        PrepareSongbookButton(cmdSongbookUploadCsv, 195)

        AddHandler cmdSongbookUploadFromLibrary.Click, AddressOf cmdSongbookUploadFromLibrary_Click
        AddHandler cmdSongbookExportCsv.Click, AddressOf cmdSongbookExportCsv_Click
        AddHandler cmdSongbookUploadCsv.Click, AddressOf cmdSongbookUploadCsv_Click

        publishingLayout.Controls.Add(cmdSongbookUploadFromLibrary, 0, 0)
        publishingLayout.Controls.Add(cmdSongbookExportCsv, 1, 0)
        publishingLayout.Controls.Add(cmdSongbookUploadCsv, 2, 0)

        publishingGroup.Controls.Add(publishingLayout)

        Dim deleteGroup As New GroupBox With {
            .Text = "Delete Online Songbook"
        }

        deleteGroup.Dock = DockStyle.Fill
        deleteGroup.Padding = New Padding(10, 24, 10, 10)
        deleteGroup.Margin = New Padding(0, 0, 0, 8)
        deleteGroup.Font = New Font("Arial Narrow", 13, FontStyle.Regular)

        Dim deleteLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' Widths are 175 px for the label, 575 px for the drop-down and 130 px for the Delete
        ' button. The help label in the last column gets whatever width is left.
        deleteLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 175))
        deleteLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 575))
        deleteLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        deleteLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        deleteLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblDeleteSongbook As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Deletable songbook",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0, 0, 12, 0)
        }

        cboSongbookDeleteOnlineSongbooks = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Arial Narrow", 13.5, FontStyle.Regular),
            .Margin = New Padding(0, 12, 12, 12)
        }

        cmdSongbookDeleteSelectedSongbook = New Button With {
            .Text = "Delete"
        }

        PrepareSongbookButton(cmdSongbookDeleteSelectedSongbook, 110)

        ' The explicit size, with equal minimum and maximum, pins the Delete button to 110 x 38
        ' whatever the earlier call set. The top margin of 12 matches the drop-down's top margin
        ' so the two line up.
        cmdSongbookDeleteSelectedSongbook.Height = 38
        cmdSongbookDeleteSelectedSongbook.MinimumSize = New Size(110, 38)
        cmdSongbookDeleteSelectedSongbook.MaximumSize = New Size(110, 38)
        cmdSongbookDeleteSelectedSongbook.Margin = New Padding(0, 12, 16, 12)
        ' Anchoring to left and top, rather than filling, stops the button from stretching across
        ' its 130 px cell.
        cmdSongbookDeleteSelectedSongbook.Anchor = AnchorStyles.Left Or AnchorStyles.Top

        AddHandler cboSongbookDeleteOnlineSongbooks.SelectedIndexChanged, AddressOf cboSongbookDeleteOnlineSongbooks_SelectedIndexChanged
        AddHandler cmdSongbookDeleteSelectedSongbook.Click, AddressOf cmdSongbookDeleteSelectedSongbook_Click

        Dim lblDeleteHelp As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Text = "Only named songbooks are listed here. Uploading a new Master Songbook replaces the Master Songbook.",
            .Margin = New Padding(12, 0, 0, 0)
        }

        deleteLayout.Controls.Add(lblDeleteSongbook, 0, 0)
        deleteLayout.Controls.Add(cboSongbookDeleteOnlineSongbooks, 1, 0)
        deleteLayout.Controls.Add(cmdSongbookDeleteSelectedSongbook, 2, 0)
        deleteLayout.Controls.Add(lblDeleteHelp, 3, 0)

        deleteGroup.Controls.Add(deleteLayout)

        ' Starts empty and fills the last, percentage-sized row of the main layout.
        lblSongbookStatus = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12.5, FontStyle.Bold),
            .Text = ""
        }

        ' The row indexes here must match the order of the RowStyles above, since each row's fixed
        ' height was chosen for the group placed in it.
        layout.Controls.Add(lblSongbookVenueStatus, 0, 0)
        layout.Controls.Add(qrGroup, 0, 1)
        layout.Controls.Add(assignmentGroup, 0, 2)
        layout.Controls.Add(publishingGroup, 0, 3)
        layout.Controls.Add(deleteGroup, 0, 4)
        layout.Controls.Add(lblSongbookStatus, 0, 5)

        tabSongbook.Controls.Add(layout)

        ' Styling runs after every control has been added, so it reaches the whole tree. A control
        ' added to the tab after this point would not be covered by this call.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabSongbook, KaraPlayerThemeArea.Management)

        ' The venue display and the venue drop-down are filled before the tab-change handler and
        ' the deferred load are set up.
        UpdateSongbookVenueDisplay()
        Call LoadSongbookVenueDropDown()

        ' This fires on a change to any tab, not only the Songbook tab. The subscription check is
        ' awaited first, and only after it completes is the venue drop-down reloaded.
        AddHandler tabs.SelectedIndexChanged, Async Sub(centerSender, centerEventArgs)
                                                  Await CheckCommercialOnlineV4SubscriptionAsync()
                                                  Call LoadSongbookVenueDropDown()
                                              End Sub

        ' BeginInvoke posts the load to the form's message queue, so it starts only after
        ' BuildSongbookTab has returned and the layout is in place. BeginInvoke needs the form's
        ' window handle to exist already.
        BeginInvoke(
            New MethodInvoker(
        Async Sub()
            ' False is passed through to the online songbook load as its only argument.
            Await LoadOnlineSongbooksForSongbookTabAsync(False)
        End Sub)
    )

    End Sub

End Class

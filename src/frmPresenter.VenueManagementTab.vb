' Builds and runs the presenter's venue management tab. A search box and an archived-venues
' checkbox filter a grid of venue summaries loaded from DatabaseHelper. The selected row drives a
' details text box, the history panel and which action buttons are enabled.
' BuildVenueManagementTab creates the controls once and wires their handlers.
' RefreshVenueManagementTab reloads the list, restores the previous selection, then updates the
' details and buttons. Editing notes saves through DatabaseHelper and then refreshes the tab so
' the grid shows the stored values.
Option Strict On
Option Explicit On
Option Infer On

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Builds the tab at most once per form. With loadData False, the archived checkbox ignores the
    ''' saved setting, no tab-switch handler is attached and no list is loaded, so the controls
    ''' exist but stay empty until RefreshVenueManagementTab is called.
    ''' </summary>
    Private Sub BuildVenueManagementTab(Optional ByVal loadData As Boolean = True)
        If VenueManagementTabBuilt Then
            Return
        End If
        ' The flag is set before the parent lookup, so a missing tab control shows the error once
        ' and later calls return silently instead of retrying.
        VenueManagementTabBuilt = True
        ' The new page goes into the same TabControl that hosts the settings page, found as that
        ' page's parent.
        Dim tabs As TabControl = TryCast(tabSettings.Parent, TabControl)
        If tabs Is Nothing Then
            frmKaraPlayerDialog.ShowError(Me, "Venue Management Error", "The main tab control could not be found.", "OK")
            Return
        End If
        tabVenueManagement = New TabPage() With {.Name = "tabVenueManagement", .Text = "Venue Management", .Padding = New Padding(10)}
        tabs.TabPages.Add(tabVenueManagement)
        ' Row 0 is a 58 px filter bar spanning both columns. Row 1 holds the grid on the left
        ' (42%) and the details and history on the right (58%). Row 2 is a 68 px strip for the
        ' count label and buttons.
        Dim mainTable As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3, .Padding = New Padding(0), .Margin = New Padding(0)}
        mainTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42))
        mainTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 68))
        Dim filterTable As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Padding = New Padding(0), .Margin = New Padding(0)}
        filterTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 95))
        filterTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        filterTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 260))
        Dim lblSearch As New Label() With {.Dock = DockStyle.Fill, .Text = "Search:", .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial Narrow", 13, FontStyle.Bold)}
        txtVenueManagementSearch = New TextBox() With {.Dock = DockStyle.Fill, .Font = New Font("Arial Narrow", 13, FontStyle.Regular), .Margin = New Padding(0, 9, 12, 9)}
        ' The box is checked only when loadData is true and the stored setting equals "1",
        ' ignoring case; any other value leaves it unchecked. Its CheckedChanged handler is
        ' attached later, so setting this initial value does not trigger a reload.
        chkVenueManagementShowArchived = New CheckBox() With {.Dock = DockStyle.Fill, .Text = "SHOW ARCHIVED VENUES", .Font = New Font("Arial Narrow", 12, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .BackColor = Color.LemonChiffon, .Padding = New Padding(8, 0, 0, 0), .Margin = New Padding(0, 8, 0, 8), .Checked = loadData AndAlso String.Equals(DatabaseHelper.GetSettingValue(VenueManagementShowArchivedSettingName), "1", StringComparison.OrdinalIgnoreCase)}
        filterTable.Controls.Add(lblSearch, 0, 0)
        filterTable.Controls.Add(txtVenueManagementSearch, 1, 0)
        filterTable.Controls.Add(chkVenueManagementShowArchived, 2, 0)
        grdVenueManagementVenues = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AutoGenerateColumns = False, .BackgroundColor = Color.White, .RowTemplate = New DataGridViewRow() With {.Height = 30}, .Margin = New Padding(0, 0, 10, 8)}
        ' ConfigureVenueManagementGrid clears and recreates the columns, so the loop below must
        ' run after it.
        ConfigureVenueManagementGrid()
        For Each column As DataGridViewColumn In grdVenueManagementVenues.Columns
            column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            column.MinimumWidth = 35
            ' Every column becomes Fill here, replacing the fixed widths and the 220/190 minimums
            ' set in ConfigureVenueManagementGrid. With six columns the weights total 150 + 110 +
            ' 4 × 65 = 520, so the venue name gets about 29% of the width and each 65-weight
            ' column about 12.5%.
            column.FillWeight = If(column.Name = "VenueName", 150, If(column.Name = "OnlineText", 110, 65))
        Next
        ' This replaces the DisableResizing mode set in ConfigureVenueManagementGrid, so the
        ' header height follows the header text instead of staying at 36.
        grdVenueManagementVenues.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Dim detailsGroup As New GroupBox() With {.Dock = DockStyle.Fill, .Text = "Selected Venue Details", .Font = New Font("Arial Narrow", 12, FontStyle.Bold), .Padding = New Padding(10), .Margin = New Padding(0, 0, 0, 8)}
        txtVenueManagementDetails = New TextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Font = New Font("Arial Narrow", 13, FontStyle.Regular), .BackColor = Color.White, .Margin = New Padding(0)}
        detailsGroup.Controls.Add(txtVenueManagementDetails)
        Dim buttonsTable As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(0, 6, 10, 0), .Margin = New Padding(0)}
        buttonsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The button strip is a fixed 860 px and the count label takes whatever width is left.
        buttonsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 860))
        lblVenueManagementCount = New Label() With {.Dock = DockStyle.Fill, .Text = "", .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial Narrow", 12, FontStyle.Bold), .Margin = New Padding(0)}
        ' RightToLeft puts the first control added at the right edge. Refresh ends up rightmost,
        ' then Restore, Archive, Edit Notes, Edit Name, with Show History furthest left.
        Dim buttonFlow As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .AutoScroll = False, .Padding = New Padding(0), .Margin = New Padding(0)}
        cmdVenueManagementRefresh = New Button() With {.Text = "Refresh", .Width = 95, .Height = 44, .Margin = New Padding(8, 0, 0, 0)}
        cmdVenueManagementRestore = New Button() With {.Text = "Restore", .Width = 105, .Height = 44, .Margin = New Padding(8, 0, 0, 0)}
        cmdVenueManagementArchive = New Button() With {.Text = "Archive", .Width = 105, .Height = 44, .Margin = New Padding(8, 0, 0, 0)}
        cmdVenueManagementEditNotes = New Button() With {.Text = "Edit Notes", .Width = 120, .Height = 44, .Margin = New Padding(8, 0, 0, 0)}
        cmdVenueManagementEditName = New Button() With {.Text = "Edit Name", .Width = 125, .Height = 44, .Margin = New Padding(8, 0, 0, 0)}
        PrepareVenueManagementButton(cmdVenueManagementRefresh)
        PrepareVenueManagementButton(cmdVenueManagementRestore)
        PrepareVenueManagementButton(cmdVenueManagementArchive)
        PrepareVenueManagementButton(cmdVenueManagementEditNotes)
        PrepareVenueManagementButton(cmdVenueManagementEditName)
        buttonFlow.Controls.Add(cmdVenueManagementRefresh)
        buttonFlow.Controls.Add(cmdVenueManagementRestore)
        buttonFlow.Controls.Add(cmdVenueManagementArchive)
        buttonFlow.Controls.Add(cmdVenueManagementEditNotes)
        buttonFlow.Controls.Add(cmdVenueManagementEditName)
        ' Show History starts disabled. UpdateVenueManagementButtonStates does not set its Enabled
        ' value directly; it only passes the selection to UpdateVenueHistorySelection.
        cmdVenueShowHistory = New Button() With {.Text = "Show History...", .Width = 165, .Height = 44, .Margin = New Padding(8, 0, 0, 0), .Enabled = False}
        PrepareVenueManagementButton(cmdVenueShowHistory)
        AddHandler cmdVenueShowHistory.Click, AddressOf ShowVenueHistory_Click
        buttonFlow.Controls.Add(cmdVenueShowHistory)
        buttonsTable.Controls.Add(lblVenueManagementCount, 0, 0)
        buttonsTable.Controls.Add(buttonFlow, 1, 0)
        mainTable.Controls.Add(filterTable, 0, 0)
        mainTable.SetColumnSpan(filterTable, 2)
        mainTable.Controls.Add(grdVenueManagementVenues, 0, 1)
        Dim rightPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0)}
        rightPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 30))
        rightPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 70))
        rightPanel.Controls.Add(detailsGroup, 0, 0)
        ' The history panel fills the lower 70% of the right column, under the details box.
        rightPanel.Controls.Add(BuildVenueHistoryPanel(), 0, 1)
        mainTable.Controls.Add(rightPanel, 1, 1)
        mainTable.Controls.Add(buttonsTable, 0, 2)
        mainTable.SetColumnSpan(buttonsTable, 2)
        tabVenueManagement.Controls.Add(mainTable)
        ' Handlers are attached only after every control exists and has its initial value, so
        ' building the layout does not fire a refresh or a selection update.
        AddHandler txtVenueManagementSearch.TextChanged, AddressOf txtVenueManagementSearch_TextChanged
        AddHandler chkVenueManagementShowArchived.CheckedChanged, AddressOf chkVenueManagementShowArchived_CheckedChanged
        AddHandler grdVenueManagementVenues.SelectionChanged, AddressOf grdVenueManagementVenues_SelectionChanged
        AddHandler grdVenueManagementVenues.CellDoubleClick, AddressOf grdVenueManagementVenues_CellDoubleClick
        AddHandler cmdVenueManagementRefresh.Click, AddressOf cmdVenueManagementRefresh_Click
        AddHandler cmdVenueManagementEditName.Click, AddressOf cmdVenueManagementEditName_Click
        AddHandler cmdVenueManagementEditNotes.Click, AddressOf cmdVenueManagementEditNotes_Click
        AddHandler cmdVenueManagementArchive.Click, AddressOf cmdVenueManagementArchive_Click
        AddHandler cmdVenueManagementRestore.Click, AddressOf cmdVenueManagementRestore_Click
        ' The list reloads whenever this page is selected only when the tab was built with
        ' loadData.
        If loadData Then AddHandler tabs.SelectedIndexChanged, AddressOf MainTabControl_SelectedIndexChangedForVenueManagement
        ' Theme styling is applied to the whole control tree before the first load fills the grid.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabVenueManagement, KaraPlayerThemeArea.Management)
        If loadData Then RefreshVenueManagementTab()
    End Sub

    ''' <summary>
    ''' AutoSize is off so the fixed widths hold. The six buttons take 95 + 105 + 105 + 120 + 125 +
    ''' 165 = 715 px plus 6 × 8 px margins, 763 px in all, which fits the 860 px column less its 10
    ''' px right padding.
    ''' </summary>
    Private Sub PrepareVenueManagementButton(ByVal ButtonControl As Button)
        ButtonControl.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.AutoSize = False
    End Sub


    ''' <summary>
    ''' Clearing the columns first means a repeated call rebuilds them rather than adding
    ''' duplicates. AutoGenerateColumns is off, so only these columns show, each bound by
    ''' DataPropertyName to a VenueManagementSummary property. Other code looks up the "VenueName"
    ''' column by name.
    ''' </summary>
    Private Sub ConfigureVenueManagementGrid()
        grdVenueManagementVenues.Columns.Clear()
        grdVenueManagementVenues.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdVenueManagementVenues.ColumnHeadersHeight = 36
        grdVenueManagementVenues.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        grdVenueManagementVenues.DefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        grdVenueManagementVenues.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "VenueID", .HeaderText = "ID", .DataPropertyName = "VenueID", .Width = 65})
        grdVenueManagementVenues.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "VenueName", .HeaderText = "Venue", .DataPropertyName = "VenueName", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .FillWeight = 42, .MinimumWidth = 220})
        grdVenueManagementVenues.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "StatusText", .HeaderText = "Status", .DataPropertyName = "StatusText", .Width = 95})
        grdVenueManagementVenues.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "OnlineText", .HeaderText = "Online", .DataPropertyName = "OnlineText", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .FillWeight = 36, .MinimumWidth = 190})
        grdVenueManagementVenues.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "LastUsedText", .HeaderText = "Last Used", .DataPropertyName = "LastUsedText", .Width = 145})
        grdVenueManagementVenues.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ShowCount", .HeaderText = "Shows", .DataPropertyName = "ShowCount", .Width = 75})
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdVenueManagementVenues, KaraPlayerThemeArea.Management)
    End Sub

    ''' <summary>
    ''' A positive VenueIDToSelect wins; zero or less keeps whichever venue was selected before the
    ''' reload, matched by ID. The early return covers calls made before the tab is built.
    ''' </summary>
    Private Sub RefreshVenueManagementTab(Optional ByVal VenueIDToSelect As Integer = 0)
        If grdVenueManagementVenues Is Nothing Then
            Return
        End If
        Dim selectedVenueID As Integer = VenueIDToSelect
        Dim selectedVenue As DatabaseHelper.VenueManagementSummary = GetSelectedVenueManagementVenue()
        If selectedVenueID <= 0 AndAlso selectedVenue IsNot Nothing Then
            selectedVenueID = selectedVenue.VenueID
        End If
        ' Rebinding the grid can raise SelectionChanged several times. The flag stays raised until
        ' Finally clears it and updates the details and buttons once against the final selection.
        IgnoreVenueManagementSelectionChanged = True
        Try
            Dim searchText As String = ""
            If txtVenueManagementSearch IsNot Nothing Then
                searchText = txtVenueManagementSearch.Text.Trim()
            End If
            Dim showArchived As Boolean = False
            If chkVenueManagementShowArchived IsNot Nothing Then
                showArchived = chkVenueManagementShowArchived.Checked
            End If
            ' At most 500 summaries are requested, so the count label shows the loaded count, not
            ' the total number of matching venues.
            CurrentVenueManagementVenues = DatabaseHelper.GetVenueManagementSummaries(searchText, showArchived, 500)
            ' The grid is unbound first, then bound to the new list.
            grdVenueManagementVenues.DataSource = Nothing
            grdVenueManagementVenues.DataSource = CurrentVenueManagementVenues
            ' If the remembered venue is not in the new list, for example because it is archived
            ' and archived venues are hidden, no row is picked here and the grid keeps whatever
            ' selection binding left.
            If selectedVenueID > 0 Then
                Dim rowIndex As Integer
                For rowIndex = 0 To grdVenueManagementVenues.Rows.Count - 1
                    Dim venue As DatabaseHelper.VenueManagementSummary = TryCast(grdVenueManagementVenues.Rows(rowIndex).DataBoundItem, DatabaseHelper.VenueManagementSummary)
                    If venue IsNot Nothing AndAlso venue.VenueID = selectedVenueID Then
                        grdVenueManagementVenues.Rows(rowIndex).Selected = True
                        ' Setting CurrentCell also moves the current row to the match, keeping
                        ' keyboard navigation in step with the highlighted row.
                        grdVenueManagementVenues.CurrentCell = grdVenueManagementVenues.Rows(rowIndex).Cells("VenueName")
                        Exit For
                    End If
                Next
            End If
            If lblVenueManagementCount IsNot Nothing Then
                lblVenueManagementCount.Text = CurrentVenueManagementVenues.Count.ToString() & " venue(s) shown."
            End If
        Catch ex As Exception
            ' On failure the list is emptied and the grid unbound, so no stale row stays selected
            ' for the buttons to act on.
            CurrentVenueManagementVenues = New List(Of DatabaseHelper.VenueManagementSummary)()
            grdVenueManagementVenues.DataSource = Nothing
            If lblVenueManagementCount IsNot Nothing Then
                lblVenueManagementCount.Text = "Venue list could not be loaded."
            End If
            frmKaraPlayerDialog.ShowError(Me, "Venue Management Error", "KaraPlayer could not load the venue list." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            ' This runs after both success and failure, so the details text and button states
            ' always reflect the grid as it is now.
            IgnoreVenueManagementSelectionChanged = False
            UpdateVenueManagementDetails()
            UpdateVenueManagementButtonStates()
        End Try
    End Sub

    ''' <summary>
    ''' MultiSelect is off, so there is at most one selected row. The result is Nothing when no row
    ''' is selected or when the bound item is not a VenueManagementSummary.
    ''' </summary>
    Private Function GetSelectedVenueManagementVenue() As DatabaseHelper.VenueManagementSummary
        If grdVenueManagementVenues Is Nothing OrElse grdVenueManagementVenues.SelectedRows.Count = 0 Then
            Return Nothing
        End If
        Return TryCast(grdVenueManagementVenues.SelectedRows(0).DataBoundItem, DatabaseHelper.VenueManagementSummary)
    End Function

    Private Sub UpdateVenueManagementDetails()
        If txtVenueManagementDetails Is Nothing Then
            Return
        End If
        Dim selectedVenue As DatabaseHelper.VenueManagementSummary = GetSelectedVenueManagementVenue()
        If selectedVenue Is Nothing Then
            txtVenueManagementDetails.Text = "No venue selected."
            Return
        End If
        ' A blank online code shows "Not activated", a blank online status shows a placeholder,
        ' and blank notes show nothing after the label.
        txtVenueManagementDetails.Text = "Venue: " & selectedVenue.VenueName & Environment.NewLine & "Venue ID: " & selectedVenue.VenueID.ToString() & Environment.NewLine & "Status: " & selectedVenue.StatusText & Environment.NewLine & "Last used: " & selectedVenue.LastUsedText & Environment.NewLine & "Shows: " & selectedVenue.ShowCount.ToString() & Environment.NewLine & "Online venue code: " & If(String.IsNullOrWhiteSpace(selectedVenue.OnlineRequestVenueCode), "Not activated", selectedVenue.OnlineRequestVenueCode) & Environment.NewLine & "Online status: " & If(String.IsNullOrWhiteSpace(selectedVenue.OnlineRequestVenueStatus), "Not active / not confirmed", selectedVenue.OnlineRequestVenueStatus) & Environment.NewLine & "Notes: " & If(String.IsNullOrWhiteSpace(selectedVenue.Notes), "", selectedVenue.Notes)
    End Sub

    Private Sub UpdateVenueManagementButtonStates()
        Dim selectedVenue As DatabaseHelper.VenueManagementSummary = GetSelectedVenueManagementVenue()
        Dim hasVenue As Boolean = selectedVenue IsNot Nothing
        UpdateVenueHistorySelection(selectedVenue)
        If cmdVenueManagementEditName IsNot Nothing Then cmdVenueManagementEditName.Enabled = hasVenue
        If cmdVenueManagementEditNotes IsNot Nothing Then cmdVenueManagementEditNotes.Enabled = hasVenue
        ' Archive is enabled only for an active venue and Restore only for an inactive one; with
        ' no selection both are off. AndAlso stops selectedVenue from being read when it is
        ' Nothing.
        If cmdVenueManagementArchive IsNot Nothing Then cmdVenueManagementArchive.Enabled = hasVenue AndAlso selectedVenue.IsActive
        If cmdVenueManagementRestore IsNot Nothing Then cmdVenueManagementRestore.Enabled = hasVenue AndAlso Not selectedVenue.IsActive
        ' Refresh stays enabled even with no selection or after a failed load, so the user can
        ' always retry.
        If cmdVenueManagementRefresh IsNot Nothing Then cmdVenueManagementRefresh.Enabled = True
    End Sub

    Private Sub MainTabControl_SelectedIndexChangedForVenueManagement(ByVal sender As Object, ByVal e As EventArgs)
        Dim tabs As TabControl = TryCast(sender, TabControl)
        ' The handler sits on the whole tab control, so it checks that this page is the one just
        ' selected before reloading.
        If tabs IsNot Nothing AndAlso tabVenueManagement IsNot Nothing AndAlso tabs.SelectedTab Is tabVenueManagement Then
            RefreshVenueManagementTab()
        End If
    End Sub

    Private Sub cmdVenueManagementEditNotes_Click(sender As Object, e As EventArgs)
        EditSelectedVenueManagementVenueNotes()
    End Sub

    Private Sub EditSelectedVenueManagementVenueNotes()
        Dim selectedVenue As DatabaseHelper.VenueManagementSummary = GetSelectedVenueManagementVenue()
        If selectedVenue Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "Edit Venue Notes", "Select a venue first.", "OK")
            Return
        End If
        ' A Nothing result means the dialog was cancelled, and nothing is saved.
        Dim newNotes As String = ShowVenueManagementNotesDialog(selectedVenue.VenueName, selectedVenue.Notes)
        If newNotes Is Nothing Then
            Return
        End If
        ' Missing notes compare as empty text, so saving an empty box for a venue without notes is
        ' skipped. The ordinal comparison treats a change that only alters case as a real edit.
        If String.Equals(newNotes, If(selectedVenue.Notes, ""), StringComparison.Ordinal) Then
            Return
        End If
        Try
            DatabaseHelper.SaveVenueNotes(selectedVenue.VenueID, newNotes)
            ' The refresh is called without an ID, so the edited venue stays selected through its
            ' currently selected row and the details show the saved notes.
            RefreshVenueManagementTab()
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Edit Venue Notes Error", "KaraPlayer could not save the venue notes." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub
End Class

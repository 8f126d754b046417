''' <summary>
''' Lets the user pick an existing venue from a search grid, or create one from the typed search
''' text. The choice is returned through SelectedVenueID and SelectedVenueName with DialogResult OK;
''' otherwise the result is Cancel. On load the grid columns are built before layout, styling and
''' the first search, and every keystroke re-queries the database for up to 100 matches. Each
''' refresh also picks the default button: Enter uses the selected venue when there are results and
''' goes to adding a venue when there are none. Button click, Enter in the grid and double-click all
''' go through UseSelectedVenue, which falls back to the add path when no bound venue row is
''' current.
''' </summary>
Public Class frmSelectVenue

    ''' <summary>
    ''' Filled only on an OK close, from the chosen row or from GetOrCreateVenue; otherwise it keeps
    ''' its default of 0.
    ''' </summary>
    Public Property SelectedVenueID As Integer
    Public Property SelectedVenueName As String = ""

    Private Sub frmSelectVenue_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Must run before RefreshVenueResults, because binding depends on these hand-made columns
        ' and the refresh looks up the "VenueName" cell by name.
        ConfigureVenueGrid()

        KaraPlayerStyleHelper.AddThemeTag(cmdUseSelectedVenue, "Primary")
        KaraPlayerStyleHelper.AddThemeTag(cmdAddNewVenue, "Secondary")
        KaraPlayerStyleHelper.AddThemeTag(cmdCancel, "Secondary")

        ApplySelectVenueLayout()
        KaraPlayerStyleHelper.ApplyDialogFormStyle(Me)
        KaraPlayerStyleHelper.ApplyGridStyle(grdVenues, KaraPlayerThemeArea.Dialog)

        RefreshVenueResults()
        txtVenueSearch.Focus()
    End Sub

    Private Sub ApplySelectVenueLayout()
        Me.Text = "Venue Selection"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.ClientSize = New Size(760, 420)
        ' Both limits take the outer Size that results from the 760x420 client area, so the dialog
        ' cannot be resized.
        Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size

        ' Only top-level controls are scanned; any label whose trimmed text equals the caption,
        ' ignoring case, is hidden so the title shows only in the caption bar.
        For Each control As Control In Me.Controls
            Dim label As Label = TryCast(control, Label)

            If label IsNot Nothing Then
                If String.Equals(If(label.Text, "").Trim(), "Venue Selection", StringComparison.OrdinalIgnoreCase) Then
                    label.Visible = False
                End If
            End If
        Next

        Dim searchLabel As Label = Nothing

        ' Takes the first top-level label whose text starts with "Search"; if there is none, the
        ' label is left where it is.
        For Each control As Control In Me.Controls
            Dim label As Label = TryCast(control, Label)

            If label IsNot Nothing Then
                If If(label.Text, "").Trim().StartsWith("Search", StringComparison.OrdinalIgnoreCase) Then
                    searchLabel = label
                    Exit For
                End If
            End If
        Next

        If searchLabel IsNot Nothing Then
            searchLabel.Left = 24
            searchLabel.Top = 28
            searchLabel.Width = 110
            searchLabel.Height = 32
            searchLabel.TextAlign = ContentAlignment.MiddleLeft
        End If

        txtVenueSearch.Left = 140
        txtVenueSearch.Top = 28
        txtVenueSearch.Width = 590
        txtVenueSearch.Height = 32

        grdVenues.Left = 24
        grdVenues.Top = 78
        grdVenues.Width = 706
        grdVenues.Height = 230

        cmdCancel.Width = 110
        cmdCancel.Height = 60
        cmdCancel.Left = 620
        cmdCancel.Top = 340

        ' Buttons are laid out right to left from Cancel with 14 px gaps: Cancel spans 620 to 730,
        ' Add starts at 620 - 150 - 14 = 456, and Use starts at 456 - 170 - 14 = 272.
        cmdAddNewVenue.Width = 150
        cmdAddNewVenue.Height = 60
        cmdAddNewVenue.Left = cmdCancel.Left - cmdAddNewVenue.Width - 14
        cmdAddNewVenue.Top = cmdCancel.Top

        cmdUseSelectedVenue.Width = 170
        cmdUseSelectedVenue.Height = 60
        cmdUseSelectedVenue.Left = cmdAddNewVenue.Left - cmdUseSelectedVenue.Width - 14
        cmdUseSelectedVenue.Top = cmdCancel.Top
    End Sub

    Private Sub ConfigureVenueGrid()
        ' With auto-generation off, only the three columns below appear; the hidden VenueID column
        ' is still bound.
        grdVenues.AutoGenerateColumns = False
        grdVenues.Columns.Clear()
        grdVenues.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdVenues.MultiSelect = False

        Dim venueIDColumn As New DataGridViewTextBoxColumn()
        venueIDColumn.Name = "VenueID"
        venueIDColumn.DataPropertyName = "VenueID"
        venueIDColumn.Visible = False

        Dim venueNameColumn As New DataGridViewTextBoxColumn()
        venueNameColumn.Name = "VenueName"
        venueNameColumn.HeaderText = "Venue"
        venueNameColumn.DataPropertyName = "VenueName"
        venueNameColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        Dim notesColumn As New DataGridViewTextBoxColumn()
        notesColumn.Name = "Notes"
        notesColumn.HeaderText = "Notes"
        notesColumn.DataPropertyName = "Notes"
        notesColumn.Width = 220

        grdVenues.Columns.Add(venueIDColumn)
        grdVenues.Columns.Add(venueNameColumn)
        grdVenues.Columns.Add(notesColumn)
    End Sub

    Private Sub txtVenueSearch_TextChanged(sender As Object, e As EventArgs) Handles txtVenueSearch.TextChanged
        RefreshVenueResults()
    End Sub

    Private Sub RefreshVenueResults()
        Try
            ' Whitespace-only text becomes an empty search term, and results are capped at 100
            ' rows.
            Dim venues = DatabaseHelper.SearchVenues(txtVenueSearch.Text.Trim(), 100)

            ' Clears the old binding before assigning the new list, so the grid rebuilds its rows
            ' from the fresh results.
            grdVenues.DataSource = Nothing
            grdVenues.DataSource = venues

            ' With results, the first row becomes current and Enter triggers Use. With none, Use
            ' is disabled and Enter goes to Add instead, and the theme tags swap to match.
            If grdVenues.Rows.Count > 0 Then
                grdVenues.Rows(0).Selected = True
                grdVenues.CurrentCell = grdVenues.Rows(0).Cells("VenueName")
                cmdUseSelectedVenue.Enabled = True
                Me.AcceptButton = cmdUseSelectedVenue
                KaraPlayerStyleHelper.AddThemeTag(cmdUseSelectedVenue, "Primary")
                KaraPlayerStyleHelper.AddThemeTag(cmdAddNewVenue, "Secondary")
            Else
                grdVenues.ClearSelection()
                cmdUseSelectedVenue.Enabled = False
                Me.AcceptButton = cmdAddNewVenue
                KaraPlayerStyleHelper.AddThemeTag(cmdUseSelectedVenue, "Secondary")
                KaraPlayerStyleHelper.AddThemeTag(cmdAddNewVenue, "Primary")
            End If

            ' Styles are applied again because the tags above may have changed.
            KaraPlayerStyleHelper.ApplyDialogFormStyle(Me)
            KaraPlayerStyleHelper.ApplyGridStyle(grdVenues, KaraPlayerThemeArea.Dialog)
        Catch ex As Exception
            ' On failure the grid is emptied and Add becomes the default, so a venue can still be
            ' created.
            grdVenues.DataSource = Nothing
            cmdUseSelectedVenue.Enabled = False
            Me.AcceptButton = cmdAddNewVenue

            frmKaraPlayerDialog.ShowError(
                Me,
                "Venue Search Error",
                $"The venue list could not be loaded.{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "OK")
        End Try
    End Sub

    Private Sub cmdUseSelectedVenue_Click(sender As Object, e As EventArgs) Handles cmdUseSelectedVenue.Click
        UseSelectedVenue()
    End Sub

    Private Sub grdVenues_KeyDown(sender As Object, e As KeyEventArgs) Handles grdVenues.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Marks the key as handled so the grid's own Enter handling does not move the current
            ' cell down a row before the selection is read.
            e.Handled = True
            e.SuppressKeyPress = True
            UseSelectedVenue()
        End If
    End Sub

    Private Sub UseSelectedVenue()
        ' With no current row, the Add button's handler runs instead; it checks the text and asks
        ' for confirmation itself.
        If grdVenues.CurrentRow Is Nothing Then
            If cmdAddNewVenue.Enabled Then
                cmdAddNewVenue.PerformClick()
            End If
            Return
        End If

        ' Gives Nothing if the row is not bound to a VenueSearchResult, and that case is handled
        ' the same way as having no row.
        Dim selectedVenue = TryCast(grdVenues.CurrentRow.DataBoundItem, DatabaseHelper.VenueSearchResult)

        If selectedVenue Is Nothing Then
            If cmdAddNewVenue.Enabled Then
                cmdAddNewVenue.PerformClick()
            End If
            Return
        End If

        Me.SelectedVenueID = selectedVenue.VenueID
        Me.SelectedVenueName = selectedVenue.VenueName
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdAddNewVenue_Click(sender As Object, e As EventArgs) Handles cmdAddNewVenue.Click
        ' The new venue's name is taken from the search text, trimmed.
        Dim venueName = txtVenueSearch.Text.Trim()

        If String.IsNullOrWhiteSpace(venueName) Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "Venue Name Required",
                "Enter a venue name before creating a new venue.",
                "OK")

            txtVenueSearch.Focus()
            Return
        End If

        Dim confirmed = frmKaraPlayerDialog.ShowConfirmation(
            Me,
            "Add New Venue",
            $"Create this venue?{Environment.NewLine}{Environment.NewLine}{venueName}",
            "Create Venue",
            "Return to Venue Selection",
            KaraPlayerDialogIcon.Question)

        ' Declining leaves the dialog open with the search text unchanged.
        If confirmed Then
            Try
                ' If this throws, neither property is assigned and the dialog stays open after the
                ' error message.
                Me.SelectedVenueID = DatabaseHelper.GetOrCreateVenue(venueName)
                Me.SelectedVenueName = venueName
                Me.DialogResult = DialogResult.OK
                Me.Close()

            Catch ex As Exception
                frmKaraPlayerDialog.ShowError(
                    Me,
                    "Add Venue Error",
                    $"The venue could not be created.{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                    "OK")
            End Try
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' The selection properties keep whatever values they already had.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub grdVenues_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdVenues.CellDoubleClick
        ' A double-click on the column header has RowIndex -1 and is ignored.
        If e.RowIndex < 0 OrElse e.RowIndex >= grdVenues.Rows.Count Then
            Return
        End If

        ' Makes the clicked row current, because UseSelectedVenue reads CurrentRow rather than the
        ' event's row index.
        grdVenues.ClearSelection()
        grdVenues.Rows(e.RowIndex).Selected = True
        grdVenues.CurrentCell = grdVenues.Rows(e.RowIndex).Cells("VenueName")

        UseSelectedVenue()
    End Sub
End Class

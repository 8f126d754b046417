' Lets an operator settle rows of a singer CSV import preview by hand, picking a local track for
' one chosen preview row. ChooseLegacySingerCsvPreviewRowMatch reads the selected preview row and
' checks that a singer with a positive ID is chosen. It then opens a modal search dialog built in
' code, and on a confirmed choice hands the track to ApplyLegacySingerCsvSelectedTrackSearchResult
' with the status "Manually matched" before redrawing the preview. The dialog seeds its search box
' from the row's CSV artist, track and disc; each search, whether from the button, from Enter or
' on opening, refills one binding source and preselects the first hit.
' IsLegacySingerCsvManualAttentionRow decides which rows still need a person, using the same
' action and status strings the preview grid's columns display.
Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Returns True for a row still waiting on a person: either its action reads "Needs choice", or
    ''' its action is "Skip" without the status "Manually skipped". A null row counts as needing
    ''' nothing. The shared String.Equals treats a null ActionText or MatchStatus as unequal instead
    ''' of throwing. Case is ignored, so action "skip" with status "No match" returns True, while
    ''' action "SKIP" with status "manually skipped" returns False.
    ''' </summary>
    Private Function IsLegacySingerCsvManualAttentionRow(PreviewRow As LegacySingerCsvPreviewRow) As Boolean
        If PreviewRow Is Nothing Then
            Return False
        End If

        If String.Equals(PreviewRow.ActionText, "Needs choice", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' A skip with the manual status is settled; a skip with any other status, including a null
        ' one, still needs attention.
        If String.Equals(PreviewRow.ActionText, "Skip", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(PreviewRow.MatchStatus, "Manually skipped", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the LegacySingerCsvPreviewRow bound to the first selected row. It returns Nothing
    ''' when there is no grid, when no whole row is selected, or when the bound item is of another
    ''' type. SelectedRows lists only rows that are selected as rows, so selected cells alone give
    ''' Nothing here.
    ''' </summary>
    Private Function GetSelectedLegacySingerCsvPreviewRow(PreviewGrid As DataGridView) As LegacySingerCsvPreviewRow
        If PreviewGrid Is Nothing Then
            Return Nothing
        End If

        If PreviewGrid.SelectedRows.Count = 0 Then
            Return Nothing
        End If

        ' TryCast yields Nothing rather than an exception when the row is bound to some other
        ' type.
        Return TryCast(PreviewGrid.SelectedRows(0).DataBoundItem, LegacySingerCsvPreviewRow)
    End Function

    ''' <summary>
    ''' Runs one manual match: it validates the selection and singer, lets the user pick a track,
    ''' writes the track into the row and redraws the preview. The grid, binding source, list,
    ''' heading, path and filter flag are used only to pass through unchanged to
    ''' RefreshLegacySingerCsvImportPreviewDisplay, so the redraw keeps the current view.
    ''' </summary>
    Private Sub ChooseLegacySingerCsvPreviewRowMatch(PreviewGrid As DataGridView,
                                                    PreviewBindingSource As BindingSource,
                                                    PreviewRows As List(Of LegacySingerCsvPreviewRow),
                                                    SingerChoice As LegacySingerCsvSingerChoiceResult,
                                                    HeadingLabel As Label,
                                                    CsvFilePath As String,
                                                    ManualRowsOnly As Boolean)
        Dim SelectedPreviewRow As LegacySingerCsvPreviewRow = GetSelectedLegacySingerCsvPreviewRow(PreviewGrid)

        ' Each check warns and exits before anything is changed, so a missing selection or singer
        ' leaves every row as it was.
        If SelectedPreviewRow Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "Singer CSV Import Preview",
                "Select a preview row first.",
                "OK"
            )
            Exit Sub
        End If

        ' A singer ID of zero or below is treated the same as a missing choice object.
        If SingerChoice Is Nothing OrElse SingerChoice.SingerID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "Singer CSV Import Preview",
                "The selected singer is missing.",
                "OK"
            )
            Exit Sub
        End If

        ' Nothing here means the dialog was cancelled, or it was confirmed with no track selected;
        ' in both cases the row is left untouched and no redraw happens.
        Dim SelectedTrack As TrackSearchResult = ShowLegacySingerCsvTrackChoiceDialog(SelectedPreviewRow)

        If SelectedTrack Is Nothing Then
            Exit Sub
        End If

        ' The row receives the singer's ID, the chosen track and the status "Manually matched".
        ' That status is not one IsLegacySingerCsvManualAttentionRow tests, so whether the row
        ' still needs attention rests on the action text it is left with.
        ApplyLegacySingerCsvSelectedTrackSearchResult(
            SelectedPreviewRow,
            SingerChoice.SingerID,
            SelectedTrack,
            "Manually matched"
        )

        ' The preview is redrawn from the same list, singer and filter flag after the edit, so the
        ' grid and heading show the row's new values.
        RefreshLegacySingerCsvImportPreviewDisplay(
            HeadingLabel,
            CsvFilePath,
            SingerChoice,
            PreviewRows,
            PreviewBindingSource,
            PreviewGrid,
            ManualRowsOnly
        )
    End Sub


    ''' <summary>
    ''' Builds and shows a modal dialog for picking a local track for one preview row, and returns
    ''' the picked TrackSearchResult. It returns Nothing when the row is null, when the dialog
    ''' closes with anything but OK, or when no grid row is selected at confirmation. The form and
    ''' its controls are created in one Using block, so they are disposed on every return path,
    ''' after the selected item has been read from the grid.
    ''' </summary>
    Private Function ShowLegacySingerCsvTrackChoiceDialog(PreviewRow As LegacySingerCsvPreviewRow) As TrackSearchResult
        If PreviewRow Is Nothing Then
            Return Nothing
        End If

        Dim InitialSearchText As String = BuildLegacySingerCsvSearchText(
            PreviewRow.CsvArtist,
            PreviewRow.CsvTrack,
            PreviewRow.CsvDisc
        )

        ' If artist, track and disc together give only blank text, the text is rebuilt without the
        ' disc. If it is still blank, the dialog opens with an empty search box and zero results.
        If String.IsNullOrWhiteSpace(InitialSearchText) Then
            InitialSearchText = BuildLegacySingerCsvSearchText(
                PreviewRow.CsvArtist,
                PreviewRow.CsvTrack,
                ""
            )
        End If

        Using DialogForm As New Form()

            DialogForm.Text = "Choose Local Track Match"
            DialogForm.StartPosition = FormStartPosition.CenterParent
            DialogForm.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            DialogForm.MinimizeBox = False
            DialogForm.MaximizeBox = True
            DialogForm.ShowInTaskbar = False
            DialogForm.ClientSize = New Size(980, 650)

            ' Five stacked rows with fixed heights of 104, 42, 46 and 56 for the CSV details,
            ' search bar, result count and buttons; the 100 percent row holds the grid, so only
            ' the grid grows when the 980 by 650 form is resized or maximized.
            Dim RootLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(12),
            .Margin = New Padding(0)
        }

            RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 104))
            RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
            RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
            RootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))

            Dim InfoLabel As New Label()
            InfoLabel.Dock = DockStyle.Fill
            InfoLabel.AutoSize = False
            InfoLabel.TextAlign = ContentAlignment.MiddleLeft
            InfoLabel.Font = New Font("Arial Narrow", 11.5, FontStyle.Regular)
            ' The raw CSV values stay visible above the search so the user can compare them with
            ' the hits; VB's & operator treats a null field as empty, so a missing value shows as
            ' a bare label.
            InfoLabel.Text =
            "CSV row: " & PreviewRow.CsvRowNumber.ToString() & Environment.NewLine &
            "CSV artist: " & PreviewRow.CsvArtist & Environment.NewLine &
            "CSV track: " & PreviewRow.CsvTrack & Environment.NewLine &
            "CSV disc: " & PreviewRow.CsvDisc

            Dim SearchLayout As New TableLayoutPanel()
            SearchLayout.Dock = DockStyle.Fill
            SearchLayout.ColumnCount = 3
            SearchLayout.RowCount = 1
            SearchLayout.Margin = New Padding(0)
            SearchLayout.Padding = New Padding(0)
            ' Columns of 90 and 120 pixels hold the label and button, and the text box takes
            ' whatever width remains.
            SearchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
            SearchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            SearchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))

            Dim SearchLabel As New Label()
            SearchLabel.Dock = DockStyle.Fill
            SearchLabel.AutoSize = False
            SearchLabel.Text = "Search:"
            SearchLabel.TextAlign = ContentAlignment.MiddleLeft
            SearchLabel.Font = New Font("Arial Narrow", 12.0, FontStyle.Bold)

            Dim SearchTextBox As New TextBox()
            SearchTextBox.Dock = DockStyle.Fill
            SearchTextBox.Text = InitialSearchText
            SearchTextBox.Font = New Font("Arial Narrow", 12.0, FontStyle.Regular)
            SearchTextBox.Margin = New Padding(0, 5, 8, 5)

            Dim SearchButton As New Button()
            SearchButton.Dock = DockStyle.Fill
            SearchButton.Text = "Search"
            SearchButton.Font = New Font("Arial Narrow", 12.0, FontStyle.Bold)
            SearchButton.Margin = New Padding(0, 4, 0, 4)

            SearchLayout.Controls.Add(SearchLabel, 0, 0)
            SearchLayout.Controls.Add(SearchTextBox, 1, 0)
            SearchLayout.Controls.Add(SearchButton, 2, 0)

            Dim ResultCountLabel As New Label()
            ResultCountLabel.Dock = DockStyle.Fill
            ResultCountLabel.AutoSize = False
            ResultCountLabel.Text = ""
            ResultCountLabel.TextAlign = ContentAlignment.MiddleLeft
            ResultCountLabel.Font = New Font("Arial Narrow", 11.5, FontStyle.Regular)

            ' Single full-row selection means SelectedRows holds at most one row, which is the row
            ' the OK path reads back.
            Dim MatchesGrid As New DataGridView()
            MatchesGrid.Dock = DockStyle.Fill
            MatchesGrid.ReadOnly = True
            MatchesGrid.AllowUserToAddRows = False
            MatchesGrid.AllowUserToDeleteRows = False
            MatchesGrid.AllowUserToResizeRows = False
            MatchesGrid.MultiSelect = False
            MatchesGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            MatchesGrid.RowHeadersVisible = False
            ' Automatic columns are off, so only the five columns built by
            ' ConfigureLegacySingerCsvTrackChoiceGrid appear, whatever other properties
            ' TrackSearchResult has.
            MatchesGrid.AutoGenerateColumns = False
            MatchesGrid.BackgroundColor = Color.White

            ConfigureLegacySingerCsvTrackChoiceGrid(MatchesGrid)

            ' One binding source serves the grid for the dialog's whole life; each search replaces
            ' its DataSource instead of rebinding the grid.
            Dim MatchBindingSource As New BindingSource()
            MatchesGrid.DataSource = MatchBindingSource

            Dim ButtonsPanel As New FlowLayoutPanel()
            ButtonsPanel.Dock = DockStyle.Fill
            ' Right-to-left flow puts the first control added at the right edge, so Cancel sits
            ' rightmost with Use Selected to its left.
            ButtonsPanel.FlowDirection = FlowDirection.RightToLeft
            ButtonsPanel.WrapContents = False
            ButtonsPanel.Padding = New Padding(0, 8, 0, 0)
            ButtonsPanel.Margin = New Padding(0)

            ' Giving the buttons a DialogResult makes a click close the modal dialog with that
            ' result, with no click handler needed.
            Dim CancelButton As New Button() With {
            .Text = "Cancel",
            .Width = 120,
            .Height = 38,
            .DialogResult = Windows.Forms.DialogResult.Cancel,
            .Font = New Font("Arial Narrow", 12.0, FontStyle.Regular),
            .Margin = New Padding(8, 0, 0, 0)
        }

            Dim UseButton As New Button() With {
            .Text = "Use Selected",
            .Width = 140,
            .Height = 38,
            .DialogResult = Windows.Forms.DialogResult.OK,
            .Font = New Font("Arial Narrow", 12.0, FontStyle.Bold),
            .Margin = New Padding(8, 0, 0, 0)
        }

            ButtonsPanel.Controls.Add(CancelButton)
            ButtonsPanel.Controls.Add(UseButton)

            RootLayout.Controls.Add(InfoLabel, 0, 0)
            RootLayout.Controls.Add(SearchLayout, 0, 1)
            RootLayout.Controls.Add(ResultCountLabel, 0, 2)
            RootLayout.Controls.Add(MatchesGrid, 0, 3)
            RootLayout.Controls.Add(ButtonsPanel, 0, 4)

            DialogForm.Controls.Add(RootLayout)
            ' Enter normally triggers Use Selected and Escape triggers Cancel; the search box's
            ' key handlers below take Enter back while that box has focus.
            DialogForm.AcceptButton = UseButton
            DialogForm.CancelButton = CancelButton
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(DialogForm, KaraPlayerThemeArea.Management)

            AddHandler SearchButton.Click, Sub(sender, e)
                                               RefreshLegacySingerCsvTrackChoiceSearch(
                                               SearchTextBox,
                                               MatchBindingSource,
                                               MatchesGrid,
                                               ResultCountLabel
                                           )
                                           End Sub

            ' Marking Enter as an input key keeps the form's accept button from taking it, so the
            ' KeyDown handler below receives it.
            AddHandler SearchTextBox.PreviewKeyDown, Sub(sender, e)
                                                         If e.KeyCode = Keys.Enter Then
                                                             e.IsInputKey = True
                                                         End If
                                                     End Sub

            AddHandler SearchTextBox.KeyDown, Sub(sender, e)
                                                  ' SuppressKeyPress keeps the Enter from going on to
                                                  ' the text box as a key press, so the only effect is
                                                  ' a fresh search.
                                                  If e.KeyCode = Keys.Enter Then
                                                      e.SuppressKeyPress = True

                                                      RefreshLegacySingerCsvTrackChoiceSearch(
                                                          SearchTextBox,
                                                          MatchBindingSource,
                                                          MatchesGrid,
                                                          ResultCountLabel
                                                      )
                                                  End If
                                              End Sub

            ' Double-clicking a data row confirms it, because the clicks have already selected
            ' that row for the OK path below to read. A RowIndex of -1 is the header row, and it
            ' is ignored so that header clicks cannot confirm.
            AddHandler MatchesGrid.CellDoubleClick, Sub(sender, e)
                                                        If e.RowIndex >= 0 Then
                                                            DialogForm.DialogResult = Windows.Forms.DialogResult.OK
                                                            DialogForm.Close()
                                                        End If
                                                    End Sub

            ' The first search runs before the dialog is shown, so it opens already filled with
            ' hits for the text taken from the CSV row.
            RefreshLegacySingerCsvTrackChoiceSearch(
            SearchTextBox,
            MatchBindingSource,
            MatchesGrid,
            ResultCountLabel
        )

            ' ShowDialog with this form as owner blocks until the dialog closes; Cancel, Escape or
            ' the close box give a result other than OK and end with Nothing.
            If DialogForm.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                Return Nothing
            End If

            ' OK can arrive with no row selected, for example after a search that found nothing,
            ' so the user is warned and Nothing is returned rather than an empty match.
            If MatchesGrid.SelectedRows.Count = 0 Then
                frmKaraPlayerDialog.ShowWarning(
                Me,
                "Choose Local Track Match",
                "Select a local track first.",
                "OK"
            )
                Return Nothing
            End If

            Return TryCast(MatchesGrid.SelectedRows(0).DataBoundItem, TrackSearchResult)
        End Using
    End Function

    ''' <summary>
    ''' Searches and rebinds: it trims the box text and passes it with 250 to
    ''' DatabaseHelper.SearchAvailableTracks, then binds the list, selects the first row and writes
    ''' the count. Blank text skips the database and binds an empty list. A null result from the
    ''' search is also replaced with an empty list, so the count can always be written. Each control
    ''' parameter is checked for null on its own, so a missing control only skips its own step.
    ''' </summary>
    Private Sub RefreshLegacySingerCsvTrackChoiceSearch(SearchTextBox As TextBox,
                                                       MatchBindingSource As BindingSource,
                                                       MatchesGrid As DataGridView,
                                                       ResultCountLabel As Label)
        Dim SearchText As String = ""

        If SearchTextBox IsNot Nothing Then
            ' If() covers a null Text before Trim, and whitespace-only text trims to empty and is
            ' then treated as blank.
            SearchText = If(SearchTextBox.Text, "").Trim()
        End If

        Dim MatchingTracks As New List(Of TrackSearchResult)

        If Not String.IsNullOrWhiteSpace(SearchText) Then
            MatchingTracks = DatabaseHelper.SearchAvailableTracks(SearchText, 250)

            If MatchingTracks Is Nothing Then
                MatchingTracks = New List(Of TrackSearchResult)
            End If
        End If

        If MatchBindingSource IsNot Nothing Then
            MatchBindingSource.DataSource = MatchingTracks
            ' ResetBindings(False) tells the grid the list's contents changed so every row is
            ' redrawn, while False keeps the existing column layout.
            MatchBindingSource.ResetBindings(False)
        End If

        ' The first hit is preselected so Use Selected works straight after a search without
        ' clicking a row. Moving CurrentCell as well shifts the focus and scroll position to that
        ' row. This needs the grid to have a column named "Title", which
        ' ConfigureLegacySingerCsvTrackChoiceGrid creates.
        If MatchesGrid IsNot Nothing AndAlso MatchesGrid.Rows.Count > 0 Then
            MatchesGrid.ClearSelection()
            MatchesGrid.Rows(0).Selected = True
            MatchesGrid.CurrentCell = MatchesGrid.Rows(0).Cells("Title")
        End If

        If ResultCountLabel IsNot Nothing Then
            ' The count is that of the bound list, so blank text reads "0 local tracks found..."
            ' and a search returning 12 tracks reads "12 local tracks found...".
            ResultCountLabel.Text =
            MatchingTracks.Count.ToString() & " local tracks found. Double-click a row or select one and click Use Selected."
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the match grid's five columns from scratch, and Columns.Clear first keeps a
    ''' repeated call from stacking duplicates. A cell only fills when its DataPropertyName matches
    ''' a TrackSearchResult property. The column Name "Title" is also what the search refresh uses
    ''' to place the current cell.
    ''' </summary>
    Private Sub ConfigureLegacySingerCsvTrackChoiceGrid(TargetGrid As DataGridView)
        TargetGrid.Columns.Clear()

        TargetGrid.ColumnHeadersHeight = 38
        TargetGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        TargetGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        TargetGrid.DefaultCellStyle.Font = New Font("Arial Narrow", 11.0, FontStyle.Regular)
        TargetGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 11.0, FontStyle.Bold)
        TargetGrid.DefaultCellStyle.ForeColor = Color.Black
        TargetGrid.DefaultCellStyle.SelectionForeColor = Color.White

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "TrackID",
        .HeaderText = "TrackID",
        .DataPropertyName = "TrackID",
        .Width = 80
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "DiscCode",
        .HeaderText = "Disc",
        .DataPropertyName = "DiscCode",
        .Width = 110
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "Artist",
        .HeaderText = "Artist",
        .DataPropertyName = "Artist",
        .Width = 220
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "Title",
        .HeaderText = "Title",
        .DataPropertyName = "Title",
        .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
        .MinimumWidth = 260
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "MediaTypeForPresenter",
        .HeaderText = "Media",
        .DataPropertyName = "MediaTypeForPresenter",
        .Width = 90
    })

        ' The black text and white selected-text colors are set both before and after the theme
        ' helper, so whatever the helper assigns to those two properties is replaced.
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(TargetGrid, KaraPlayerThemeArea.Management)
        TargetGrid.DefaultCellStyle.ForeColor = Color.Black
        TargetGrid.DefaultCellStyle.SelectionForeColor = Color.White
    End Sub

    ''' <summary>
    ''' The MatchStatus and ActionText columns show the same strings that
    ''' IsLegacySingerCsvManualAttentionRow compares.
    ''' </summary>
    Private Sub ConfigureLegacySingerCsvPreviewGrid(TargetGrid As DataGridView)
        ' Clears and rebuilds fourteen fixed columns. The CSV values come first, then the match
        ' status, the chosen local track's fields, the duplicate status and the action. Clearing
        ' first keeps repeated calls from stacking columns.
        TargetGrid.Columns.Clear()

        TargetGrid.ColumnHeadersHeight = 38
        TargetGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        ' Auto-sizing is off so the widths below hold; they add up to 1675 pixels and no column
        ' fills, so in a narrower grid the default scroll bars let the user pan sideways.
        TargetGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        TargetGrid.DefaultCellStyle.Font = New Font("Arial Narrow", 10.5, FontStyle.Regular)
        TargetGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 10.5, FontStyle.Bold)
        ' Wrapping is off for cells and headers, so long artist or title text is cut at the column
        ' edge and every row keeps a single line height.
        TargetGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.False

        TargetGrid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "CsvRowNumber",
        .HeaderText = "CSV Row",
        .DataPropertyName = "CsvRowNumber",
        .Width = 70
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "CsvSinger",
        .HeaderText = "CSV Singer",
        .DataPropertyName = "CsvSinger",
        .Width = 110
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "CsvArtist",
        .HeaderText = "CSV Artist",
        .DataPropertyName = "CsvArtist",
        .Width = 150
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "CsvTrack",
        .HeaderText = "CSV Track",
        .DataPropertyName = "CsvTrack",
        .Width = 170
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "CsvDisc",
        .HeaderText = "CSV Disc",
        .DataPropertyName = "CsvDisc",
        .Width = 95
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "CsvKey",
        .HeaderText = "Key",
        .DataPropertyName = "CsvKey",
        .Width = 55
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "MatchStatus",
        .HeaderText = "Match Status",
        .DataPropertyName = "MatchStatus",
        .Width = 190
    })

        ' The columns from here through Media describe the local track chosen for the row, so its
        ' CSV values and its match read across one line.
        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "SelectedTrackID",
        .HeaderText = "TrackID",
        .DataPropertyName = "SelectedTrackID",
        .Width = 70
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "SelectedDisc",
        .HeaderText = "Local Disc",
        .DataPropertyName = "SelectedDisc",
        .Width = 95
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "SelectedArtist",
        .HeaderText = "Local Artist",
        .DataPropertyName = "SelectedArtist",
        .Width = 150
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "SelectedTitle",
        .HeaderText = "Local Title",
        .DataPropertyName = "SelectedTitle",
        .Width = 170
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "SelectedMediaType",
        .HeaderText = "Media",
        .DataPropertyName = "SelectedMediaType",
        .Width = 70
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "DuplicateStatus",
        .HeaderText = "Duplicate",
        .DataPropertyName = "DuplicateStatus",
        .Width = 165
    })

        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
        .Name = "ActionText",
        .HeaderText = "Action",
        .DataPropertyName = "ActionText",
        .Width = 115
    })

        ' Unlike the match grid, this grid does not force any text colors after the theme helper,
        ' so it keeps whatever colors the helper sets.
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(TargetGrid, KaraPlayerThemeArea.Management)
    End Sub


End Class

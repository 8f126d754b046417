' Builds the Repertoire Management tab at runtime and runs a singer CSV import that moves through
' three stages: parse the file, match each row against the track database, then let the operator
' review and commit. BuildRepertoireManagementTab adds the tab once, placing a singer panel beside
' a songs panel, and reloads the singer list whenever the tab is selected. The import handler
' reads and analyses the CSV rows, asks which singer to import for, and turns each row into a
' preview row with a match status and an action. The modal preview dialog shares one list of
' preview rows and one manual-rows flag across its button handlers, and every edit is followed by
' a refresh. The import commits only the rows that hold a track ID, then refreshes both singer
' lists.
Partial Public Class frmPresenter
    Inherits Form

#Region "Repertoire Management"

    Private Sub BuildRepertoireManagementTab()

        Dim tc As TabControl
        ' The flag is set before the parent tab control is looked up, so a failed lookup is not
        ' retried on later calls, and the SelectedIndexChanged handler below is attached only
        ' once.
        If RepertoireManagementTabBuilt Then Exit Sub
        RepertoireManagementTabBuilt = True

        ' The new tab goes into whichever TabControl hosts tabSettings, so it appears beside the
        ' settings tab.
        tc = TryCast(tabSettings.Parent, TabControl)

        If tc Is Nothing Then
            frmKaraPlayerDialog.ShowError(Me, "Repertoire Management Error", "The main tab control could not be found.", "OK")
            Exit Sub
        End If

        tabRepertoireManagement = New TabPage() With {
            .Name = "tabRepertoireManagement",
            .Text = "Repertoire Management",
            .Padding = New Padding(10)
        }

        tc.TabPages.Add(tabRepertoireManagement)

        ' Every tab switch on the main control reaches this handler, which reacts only when the
        ' repertoire tab becomes selected.
        AddHandler tc.SelectedIndexChanged, AddressOf OnMainTabControlSelectedIndexChanged

        Dim repertoireLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The singer list takes 38% of the width and the songs panel takes the remaining 62%, both
        ' in a single full-height row.
        repertoireLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38.0!))
        repertoireLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62.0!))
        repertoireLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        Dim singerPanel As Control = BuildRepertoireManagementSingerListPanel()
        Dim songsPanel As Control = BuildRepertoireManagementSongsPanel()

        repertoireLayout.Controls.Add(singerPanel, 0, 0)
        repertoireLayout.Controls.Add(songsPanel, 1, 0)

        tabRepertoireManagement.Controls.Add(repertoireLayout)

        ' Each resize of the tab rescales the songs grid, so the grid follows the window size as
        ' well as its initial layout.
        AddHandler tabRepertoireManagement.SizeChanged,
        Sub(sender, e)
            ApplyRepertoireManagementSongsGridScaling()
        End Sub

        ' Styling is applied to the whole control tree once all child controls exist, so every one
        ' of them receives the Management theme.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabRepertoireManagement, KaraPlayerThemeArea.Management)

        ' A singer ID of 0 asks the refresh to reselect no singer, which matches what the
        ' tab-switch handler passes when nothing is selected.
        RefreshRepertoireManagementSingerList(0)
        ClearRepertoireManagementSongs()

        ' BeginInvoke needs a window handle, so the deferred scaling is queued only when the form
        ' already has one; it then runs after the current message, once layout has sized the new
        ' controls.
        If Me.IsHandleCreated Then
            Me.BeginInvoke(
            CType(Sub()
                      ApplyRepertoireManagementSongsGridScaling()
                  End Sub, MethodInvoker))
        End If


    End Sub

    Private Function BuildRepertoireManagementSingerListPanel() As Control

        Dim singerGroup As New GroupBox()

        singerGroup.Text = "Singers"
        singerGroup.Dock = DockStyle.Fill
        singerGroup.Padding = New Padding(10)
        singerGroup.Margin = New Padding(0, 0, 6, 0)

        Dim singerLayout As New TableLayoutPanel()

        singerLayout.Dock = DockStyle.Fill
        singerLayout.ColumnCount = 1
        singerLayout.RowCount = 3
        singerLayout.Padding = New Padding(0)
        singerLayout.Margin = New Padding(0)

        ' The rows are a 46-pixel search box, a singer grid that fills the remaining space, and a
        ' 34-pixel count label; a fourth row is added further down.
        singerLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0!))
        singerLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        singerLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0!))

        txtRepertoireManagementSingerSearch = New TextBox()

        txtRepertoireManagementSingerSearch.Dock = DockStyle.Fill
        txtRepertoireManagementSingerSearch.Font = New Font("Arial Narrow", 14.0!, FontStyle.Regular)
        txtRepertoireManagementSingerSearch.Margin = New Padding(0, 4, 0, 8)

        AddHandler txtRepertoireManagementSingerSearch.TextChanged, AddressOf txtRepertoireManagementSingerSearch_TextChanged

        grdRepertoireManagementSingers = New DataGridView()

        grdRepertoireManagementSingers.Dock = DockStyle.Fill
        grdRepertoireManagementSingers.ReadOnly = True
        grdRepertoireManagementSingers.AllowUserToAddRows = False
        grdRepertoireManagementSingers.AllowUserToDeleteRows = False
        grdRepertoireManagementSingers.AllowUserToResizeRows = False
        grdRepertoireManagementSingers.MultiSelect = False
        grdRepertoireManagementSingers.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdRepertoireManagementSingers.RowHeadersVisible = False
        grdRepertoireManagementSingers.AutoGenerateColumns = False
        grdRepertoireManagementSingers.BackgroundColor = Color.White
        ' Assigning a template row with height 30 makes every added singer row 30 pixels tall.
        grdRepertoireManagementSingers.RowTemplate = New DataGridViewRow() With {.Height = 30}

        ' The grid columns are set up before the event handlers are attached, and
        ' AutoGenerateColumns is off, so only the configured columns appear.
        ConfigureRepertoireManagementSingerGrid()

        AddHandler grdRepertoireManagementSingers.SelectionChanged, AddressOf grdRepertoireManagementSingers_SelectionChanged
        AddHandler grdRepertoireManagementSingers.ColumnHeaderMouseClick, AddressOf grdRepertoireManagementSingers_ColumnHeaderMouseClick

        lblRepertoireManagementSingerCount = New Label()

        lblRepertoireManagementSingerCount.Dock = DockStyle.Fill
        lblRepertoireManagementSingerCount.AutoSize = False
        lblRepertoireManagementSingerCount.TextAlign = ContentAlignment.MiddleLeft
        ' This placeholder stays until the first singer list refresh replaces the count.
        lblRepertoireManagementSingerCount.Text = "0 singers"

        singerLayout.Controls.Add(txtRepertoireManagementSingerSearch, 0, 0)
        singerLayout.Controls.Add(grdRepertoireManagementSingers, 0, 1)
        singerLayout.Controls.Add(lblRepertoireManagementSingerCount, 0, 2)

        ' The row count grows from three to four here, and a 110-pixel row is added below the
        ' count label to hold the notes editor.
        singerLayout.RowCount = 4
        singerLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 110.0!))

        Dim repertoireSingerNotes As New SingerNotesEditor(False)
        repertoireSingerNotes.Name = "RepertoireManagementSingerNotes"
        ' The notes editor is bound to this form and to the singer grid, so it works alongside the
        ' singer list in the same column.
        repertoireSingerNotes.BindTo(Me, grdRepertoireManagementSingers)

        singerLayout.Controls.Add(repertoireSingerNotes, 0, 3)

        singerGroup.Controls.Add(singerLayout)

        Return singerGroup

    End Function

#End Region

    ''' <summary>
    ''' The import runs in a fixed order: check for a venue, pick a file, read the rows, analyse
    ''' them, choose a singer, build the preview rows and show the preview. An exception at any step
    ''' after the file is chosen ends the import with an error dialog that includes the exception
    ''' message.
    ''' </summary>
    Private Sub cmdRepertoireManagementImportSingerCsv_Click(sender As Object, e As EventArgs)

        '' Import a singer-specific CSV export into that singer's repertoire.
        '' The import is venue-specific, so a current venue is required.
        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Current Venue",
                                           "Choose or create the current venue before importing a singer CSV." & Environment.NewLine & Environment.NewLine &
                                           "The import is venue-specific.", "OK")
            ' The venue check comes before the file dialog, so without a venue the user is never
            ' asked for a file.
            Exit Sub
        End If

        Using dlg As New OpenFileDialog()
            dlg.Title = "Choose Singer CSV Export"
            dlg.Filter = "CSV files (*.csv)|*.csv|Text files (*.txt)|*.txt|All files (*.*)|*.*"
            dlg.Multiselect = False

            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Try
                ' Rows are read from the chosen path, and an empty result ends the import with a
                ' warning before analysis or singer selection runs.
                Dim dryRunRows As List(Of LegacySingerCsvDryRunRow) = ReadLegacySingerCsvDryRunRows(dlg.FileName)

                If dryRunRows.Count = 0 Then
                    frmKaraPlayerDialog.ShowWarning(Me, "Singer CSV Import",
                                                   "No usable song rows were found in the selected CSV file.", "OK")
                    Exit Sub
                End If

                ' Analysis works on the same list that is passed to singer selection and preview
                ' building, so anything it records on the rows is visible to those later steps.
                AnalyseLegacySingerCsvDryRunRows(dryRunRows)

                '' Let the user choose the target singer.
                Dim singerChoice As LegacySingerCsvSingerChoiceResult =
                    ChooseLegacySingerCsvImportSinger(dryRunRows, dlg.FileName)

                ' A Nothing result is treated the same as a cancel, and both end the import
                ' silently.
                If singerChoice Is Nothing OrElse singerChoice.Cancelled Then
                    Exit Sub
                End If

                '' Build the preview rows from the parsed CSV rows and their
                '' track-match results.
                Dim previewRows As List(Of LegacySingerCsvPreviewRow) =
                    BuildLegacySingerCsvPreviewRows(dryRunRows, singerChoice.SingerID)

                '' Show the import preview screen so the user can review
                '' the matched rows and make manual choices before importing.
                ShowLegacySingerCsvImportPreview(dlg.FileName, singerChoice, previewRows)

            Catch ex As Exception
                frmKaraPlayerDialog.ShowError(Me, "Singer CSV Import Error",
                                              "KaraPlayer could not read or import the selected singer CSV file." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Each non-null CSV row becomes one preview row through a cascade of searches. A single strict
    ''' artist/title/disc hit is applied directly. Several strict hits, or any artist/title-only
    ''' hits, give "Needs choice". No hits at all give "Skip". Rows that come out as "Needs choice"
    ''' or "Skip" get no SelectedTrackID from this pass. Null input returns an empty list, and null
    ''' rows are dropped, so CsvRowNumber is what links a preview row back to its CSV line.
    ''' </summary>
    Private Function BuildLegacySingerCsvPreviewRows(ByVal DryRunRows As List(Of LegacySingerCsvDryRunRow),
                                                ByVal SelectedSingerID As Integer) As List(Of LegacySingerCsvPreviewRow)

        Dim result As New List(Of LegacySingerCsvPreviewRow)

        If DryRunRows Is Nothing Then
            Return result
        End If

        For iIndex As Integer = 0 To DryRunRows.Count - 1

            Dim dryRunRow As LegacySingerCsvDryRunRow = DryRunRows(iIndex)

            If dryRunRow Is Nothing Then
                Continue For
            End If

            Dim previewRow As New LegacySingerCsvPreviewRow()

            previewRow.CsvRowNumber = dryRunRow.CsvRowNumber
            ' Each text field is null-coalesced and trimmed before use, so the search texts and
            ' the later display never see Nothing or padding.
            previewRow.CsvSinger = (If(dryRunRow.SingerName, "")).Trim()
            previewRow.CsvArtist = (If(dryRunRow.ArtistName, "")).Trim()
            previewRow.CsvTrack = (If(dryRunRow.TrackName, "")).Trim()
            previewRow.CsvDisc = (If(dryRunRow.DiscCode, "")).Trim()
            previewRow.CsvKey = (If(dryRunRow.KeyText, "")).Trim()
            previewRow.KeyChange = dryRunRow.KeyChange

            '' First try strict artist/title/disc matching. Disc codes are useful
            '' when a song exists in more than one source, so this search should
            '' normally produce the best result where the CSV contains a clean
            '' artist - title - disc row.
            Dim fullSearchText As String = BuildLegacySingerCsvSearchText(previewRow.CsvArtist,
                                                                     previewRow.CsvTrack,
                                                                     previewRow.CsvDisc)

            '' Keep an artist/title-only search in reserve. If the strict search
            '' finds nothing, this fallback helps identify cases where the CSV
            '' disc differs from the preferred disc that has been installed.
            Dim artistTitleSearchText As String = BuildLegacySingerCsvSearchText(previewRow.CsvArtist,
                                                                            previewRow.CsvTrack,
                                                                            "")

            ' Only a row whose artist and title are both blank falls into this case; a disc code
            ' by itself is never searched.
            If String.IsNullOrWhiteSpace(artistTitleSearchText) Then
                previewRow.MatchStatus = "No searchable artist/title"
                previewRow.DuplicateStatus = "Not checked"
                previewRow.ActionText = "Skip"
                result.Add(previewRow)
                Continue For
            End If

            '' Use a modest result limit here so one awkward imported line
            '' cannot freeze the presenter.
            Dim strictMatches As New List(Of TrackSearchResult)()

            If Not String.IsNullOrWhiteSpace(fullSearchText) Then
                ' Both searches pass a limit of 51, and MatchCount and SuggestionCount record
                ' however many results come back.
                strictMatches = DatabaseHelper.SearchAvailableTracks(fullSearchText, 51)

                If strictMatches Is Nothing Then
                    strictMatches = New List(Of TrackSearchResult)()
                End If
            End If

            ' MatchCount is recorded even when it is 0, so the preview can show that the strict
            ' search found nothing.
            previewRow.MatchCount = strictMatches.Count

            If strictMatches.Count = 1 Then
                ' Example: artist "ABBA", track "Waterloo", disc "SF001" gives the search "ABBA
                ' Waterloo SF001"; a single hit sets the track, copies its details and runs the
                ' duplicate check against the chosen singer.
                ApplyLegacySingerCsvSelectedTrackSearchResult(previewRow,
                                                              SelectedSingerID,
                                                              strictMatches(0),
                                                              "Matched by Artist/Title/Disc search")

                result.Add(previewRow)
                Continue For
            End If

            ' None of the strict hits is selected here, so the row stays without a track until the
            ' operator picks one in the preview.
            If strictMatches.Count > 1 Then
                '' Several strict matches can mean several versions of the same
                '' track, for example multiple disc sources. That should not be
                '' hidden as a lower-confidence suggestion: the operator needs
                '' the full strict-match choice list immediately.
                previewRow.MatchStatus = "Multiple Artist/Title/Disc matches (" & strictMatches.Count.ToString() & ")"
                previewRow.DuplicateStatus = "Not checked"
                previewRow.ActionText = "Needs choice"
                result.Add(previewRow)
                Continue For
            End If

            '' No strict match. Run an artist/title-only lookup so this row
            '' appears as Needs choice rather than being treated as a clean failure.
            Dim suggestionMatches As List(Of TrackSearchResult) =
                DatabaseHelper.SearchAvailableTracks(artistTitleSearchText, 51)

            If suggestionMatches Is Nothing Then
                suggestionMatches = New List(Of TrackSearchResult)()
            End If

            ' SuggestionCount is set only on this path, after the strict search found no hits.
            previewRow.SuggestionCount = suggestionMatches.Count

            ' Suggestion hits are not applied automatically, even when there is exactly one,
            ' because the disc did not match.
            If suggestionMatches.Count > 0 Then
                previewRow.MatchStatus = "Artist/Title found - Disc differs or missing (" & suggestionMatches.Count.ToString() & ")"
                previewRow.DuplicateStatus = "Not checked"
                previewRow.ActionText = "Needs choice"
                result.Add(previewRow)
                Continue For
            End If

            '' In this automatic preview pass, no match means Skip.
            previewRow.MatchStatus = "No match"
            previewRow.DuplicateStatus = "Not checked"
            previewRow.ActionText = "Skip"
            result.Add(previewRow)

        Next

        Return result

    End Function

    ''' <summary>
    ''' Trims each non-blank part and joins the parts with single spaces, dropping blank ones. For
    ''' example ("  ABBA ", "Waterloo", "") gives "ABBA Waterloo", and three blank inputs give an
    ''' empty string.
    ''' </summary>
    Private Function BuildLegacySingerCsvSearchText(ByVal ArtistName As String,
                                               ByVal TrackName As String,
                                               ByVal DiscCode As String) As String

        Dim parts As New List(Of String)

        If Not String.IsNullOrWhiteSpace(ArtistName) Then parts.Add(ArtistName.Trim())
        If Not String.IsNullOrWhiteSpace(TrackName) Then parts.Add(TrackName.Trim())
        If Not String.IsNullOrWhiteSpace(DiscCode) Then parts.Add(DiscCode.Trim())

        Return String.Join(" ", parts)

    End Function

    ''' <summary>
    ''' Copies the chosen track's ID, disc, artist, title and media type onto the preview row,
    ''' null-coalescing and trimming the text fields. It then sets the row's duplicate status and
    ''' action from whether that singer already has that track. This is used for automatic single
    ''' matches and takes the status text to display as a parameter.
    ''' </summary>
    Private Sub ApplyLegacySingerCsvSelectedTrackSearchResult(ByVal PreviewRow As LegacySingerCsvPreviewRow,
                                                         ByVal SelectedSingerID As Integer,
                                                         ByVal SelectedTrack As TrackSearchResult,
                                                         ByVal MatchStatusText As String)

        ' When either the row or the track is Nothing, the method returns without changing
        ' anything, so the row keeps its earlier status.
        If PreviewRow Is Nothing OrElse SelectedTrack Is Nothing Then
            Exit Sub
        End If

        PreviewRow.MatchStatus = MatchStatusText
        PreviewRow.SelectedTrackID = SelectedTrack.TrackID
        PreviewRow.SelectedDisc = (If(SelectedTrack.DiscCode, "")).Trim()
        PreviewRow.SelectedArtist = (If(SelectedTrack.Artist, "")).Trim()
        PreviewRow.SelectedTitle = (If(SelectedTrack.Title, "")).Trim()
        PreviewRow.SelectedMediaType = SelectedTrack.MediaTypeForPresenter

        '' Duplicate checking runs at preview time so the operator can see
        '' what their choice will do before committing the import.
        If DatabaseHelper.LegacySingerCsvSingerTrackAlreadyExists(SelectedSingerID,
                                                                  SelectedTrack.TrackID) Then
            PreviewRow.DuplicateStatus = "Duplicate - already in repertoire"
            PreviewRow.ActionText = "Skip duplicate"
        Else
            PreviewRow.DuplicateStatus = "New"
            PreviewRow.ActionText = "Import"
        End If

    End Sub

#Region "Singer CSV Import Preview"

    ''' <summary>
    ''' Builds and shows a modal preview form. Its button and grid handlers all work on the same
    ''' PreviewRows list and call RefreshLegacySingerCsvImportPreviewDisplay after each change, so
    ''' the heading counts and the grid stay in step with the rows.
    ''' </summary>
    Private Sub ShowLegacySingerCsvImportPreview(ByVal CsvFilePath As String,
                                            ByVal SingerChoice As LegacySingerCsvSingerChoiceResult,
                                            ByVal PreviewRows As List(Of LegacySingerCsvPreviewRow))

        ' A Nothing list is replaced with an empty one, so the dialog still opens and shows zero
        ' counts.
        If PreviewRows Is Nothing Then PreviewRows = New List(Of LegacySingerCsvPreviewRow)

        Using dlg As New Form()

            ' The lambdas below capture this local, and the toggle receives it ByRef, so flipping
            ' it there changes the value that the Choose Match, Skip Row and double-click
            ' refreshes later read.
            Dim showingManualRowsOnly As Boolean = False

            dlg.Text = "Singer CSV Import Preview"
            dlg.StartPosition = FormStartPosition.CenterScreen
            dlg.FormBorderStyle = FormBorderStyle.Sizable
            dlg.MinimizeBox = False
            dlg.MaximizeBox = True
            dlg.ShowInTaskbar = False
            dlg.ClientSize = New Size(1180, 720)

            Dim layout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3,
                .Padding = New Padding(12),
                .Margin = New Padding(0)
            }

            ' The layout has a 132-pixel heading for the summary lines, a grid that fills the
            ' remaining height, and a 58-pixel button row.
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 132.0!))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0!))

            Dim headingLabel As New Label() With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = "",
                .TextAlign = ContentAlignment.TopLeft,
                .Font = New Font("Arial Narrow", 11.5!, FontStyle.Regular),
                .Padding = New Padding(4)
            }

            Dim previewGrid As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AllowUserToResizeRows = False,
                .MultiSelect = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .RowHeadersVisible = False,
                .AutoGenerateColumns = False,
                .BackgroundColor = Color.White
            }

            ConfigureLegacySingerCsvPreviewGrid(previewGrid)

            ' The grid binds through a BindingSource so that each refresh can swap in a newly
            ' filtered list without setting up the grid again.
            Dim previewBindingSource As New BindingSource()
            previewGrid.DataSource = previewBindingSource

            Dim buttonPanel As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False,
                .Padding = New Padding(0, 8, 0, 0),
                .Margin = New Padding(0)
            }

            Dim closeButton As New Button()
            closeButton.Text = "Close Preview"
            closeButton.Width = 140
            closeButton.Height = 38
            ' Giving the close button a Cancel DialogResult closes the modal form when it is
            ' clicked.
            closeButton.DialogResult = DialogResult.Cancel
            closeButton.Font = New Font("Arial Narrow", 12.0!, FontStyle.Bold)
            closeButton.Margin = New Padding(8, 0, 0, 0)

            Dim importMatchedButton As New Button()
            importMatchedButton.Text = "Import Matched Rows"
            importMatchedButton.Width = 175
            importMatchedButton.Height = 38
            importMatchedButton.Font = New Font("Arial Narrow", 12.0!, FontStyle.Bold)
            importMatchedButton.Margin = New Padding(8, 0, 0, 0)

            Dim showManualRowsOnlyButton As New Button()
            showManualRowsOnlyButton.Text = "Manual Rows Only"
            showManualRowsOnlyButton.Width = 165
            showManualRowsOnlyButton.Height = 38
            showManualRowsOnlyButton.Font = New Font("Arial Narrow", 12.0!, FontStyle.Bold)
            showManualRowsOnlyButton.Margin = New Padding(8, 0, 0, 0)

            Dim chooseMatchButton As New Button()
            chooseMatchButton.Text = "Choose Match"
            chooseMatchButton.Width = 140
            chooseMatchButton.Height = 38
            chooseMatchButton.Font = New Font("Arial Narrow", 12.0!, FontStyle.Bold)
            chooseMatchButton.Margin = New Padding(8, 0, 0, 0)

            Dim skipRowButton As New Button()
            skipRowButton.Text = "Skip Row"
            skipRowButton.Width = 120
            skipRowButton.Height = 38
            skipRowButton.Font = New Font("Arial Narrow", 12.0!, FontStyle.Regular)
            skipRowButton.Margin = New Padding(8, 0, 0, 0)

            buttonPanel.Controls.Add(closeButton)
            buttonPanel.Controls.Add(importMatchedButton)
            buttonPanel.Controls.Add(showManualRowsOnlyButton)
            buttonPanel.Controls.Add(chooseMatchButton)
            buttonPanel.Controls.Add(skipRowButton)

            layout.Controls.Add(headingLabel, 0, 0)
            layout.Controls.Add(previewGrid, 0, 1)
            layout.Controls.Add(buttonPanel, 0, 2)

            dlg.Controls.Add(layout)

            ' Pressing Enter triggers Close Preview rather than the import, so committing always
            ' requires an explicit click on Import Matched Rows.
            dlg.AcceptButton = closeButton

            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(dlg, KaraPlayerThemeArea.Management)

            ' The first refresh fills the heading and the grid before any handler is attached and
            ' before the dialog is shown.
            RefreshLegacySingerCsvImportPreviewDisplay(headingLabel, CsvFilePath, SingerChoice,
                                                       PreviewRows, previewBindingSource, previewGrid,
                                                       showingManualRowsOnly)

            AddHandler previewGrid.DataBindingComplete,
                Sub(sender, e)

                    ' De-select on bind so the first row doesn't appear
                    ' highlighted on dialog open.
                    previewGrid.ClearSelection()

                End Sub

            AddHandler showManualRowsOnlyButton.Click,
                Sub(sender, e)

                    ToggleLegacySingerCsvManualRowFilter(headingLabel, CsvFilePath, SingerChoice,
                                                         PreviewRows, previewBindingSource, previewGrid,
                                                         showingManualRowsOnly)

                End Sub

            AddHandler chooseMatchButton.Click,
                Sub(sender, e)

                    ' Choosing a match can change the selected row's track and action, so the
                    ' display is refreshed afterwards to update the counts and the visible rows.
                    ChooseLegacySingerCsvPreviewRowMatch(previewGrid, previewBindingSource, PreviewRows, SingerChoice,
                                                         headingLabel, CsvFilePath, showingManualRowsOnly)

                    RefreshLegacySingerCsvImportPreviewDisplay(headingLabel, CsvFilePath, SingerChoice,
                                                               PreviewRows, previewBindingSource, previewGrid,
                                                               showingManualRowsOnly)

                End Sub

            AddHandler skipRowButton.Click,
                Sub(sender, e)

                    MarkLegacySingerCsvRowSkipped(previewGrid, PreviewRows)

                    RefreshLegacySingerCsvImportPreviewDisplay(headingLabel, CsvFilePath, SingerChoice,
                                                               PreviewRows, previewBindingSource, previewGrid,
                                                               showingManualRowsOnly)

                End Sub

            AddHandler importMatchedButton.Click,
                Sub(sender, e)

                    ' No refresh follows this call, because a successful import closes the form
                    ' and a failed one leaves the rows unchanged.
                    ImportLegacySingerCsvMatchedPreviewRows(dlg, CsvFilePath, SingerChoice, PreviewRows)

                End Sub

            AddHandler previewGrid.CellDoubleClick,
                Sub(sender, e)

                    ' A double-click on the column header reports RowIndex -1 and is ignored, so
                    ' only data rows open the match chooser.
                    If e.RowIndex < 0 Then Exit Sub

                    ChooseLegacySingerCsvPreviewRowMatch(previewGrid, previewBindingSource, PreviewRows, SingerChoice,
                                                         headingLabel, CsvFilePath, showingManualRowsOnly)
                    RefreshLegacySingerCsvImportPreviewDisplay(headingLabel, CsvFilePath, SingerChoice,
                                                               PreviewRows, previewBindingSource, previewGrid,
                                                               showingManualRowsOnly)

                End Sub

            ' The call blocks until the form closes, through Close Preview, the window's close box
            ' or a successful import; the Using block then disposes it.
            dlg.ShowDialog(Me)

        End Using

    End Sub

    ''' <summary>
    ''' Switches the preview between all rows and only the rows that still need the presenter.
    ''' </summary>
    Private Sub ToggleLegacySingerCsvManualRowFilter(ByVal HeadingLabel As Label,
                                                     ByVal CsvFilePath As String,
                                                     ByVal SingerChoice As LegacySingerCsvSingerChoiceResult,
                                                     ByVal PreviewRows As List(Of LegacySingerCsvPreviewRow),
                                                     ByVal PreviewBindingSource As BindingSource,
                                                     ByVal PreviewGrid As DataGridView,
                                                     ByRef ManualRowsOnly As Boolean)

        ' The flag is flipped before the refresh, so the grid immediately shows the new filter.
        ManualRowsOnly = Not ManualRowsOnly
        RefreshLegacySingerCsvImportPreviewDisplay(HeadingLabel, CsvFilePath, SingerChoice,
                                                   PreviewRows, PreviewBindingSource, PreviewGrid,
                                                   ManualRowsOnly)

    End Sub

    ''' <summary>
    ''' The selected preview row is left out of the import: the import commits every row with a
    ''' track, so the chosen track is cleared, and "Manually skipped" settles the row.
    ''' </summary>
    Private Sub MarkLegacySingerCsvRowSkipped(ByVal PreviewGrid As DataGridView,
                                              ByVal PreviewRows As List(Of LegacySingerCsvPreviewRow))

        Dim SelectedPreviewRow As LegacySingerCsvPreviewRow = GetSelectedLegacySingerCsvPreviewRow(PreviewGrid)

        ' The selected grid row has to be one of this preview's own rows; otherwise only a warning
        ' is shown and nothing changes.
        If SelectedPreviewRow Is Nothing OrElse PreviewRows Is Nothing OrElse Not PreviewRows.Contains(SelectedPreviewRow) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Singer CSV Import Preview", "Select a preview row first.", "OK")
            Exit Sub
        End If

        ' Setting the track ID to 0 is what removes the row from the import, because the import
        ' takes only rows with SelectedTrackID above 0. DuplicateStatus is left as it was.
        SelectedPreviewRow.SelectedTrackID = 0
        SelectedPreviewRow.MatchStatus = "Manually skipped"
        SelectedPreviewRow.ActionText = "Skip"

    End Sub

    ''' <summary>
    ''' Collects every preview row that holds a track into commit items, each carrying its track ID
    ''' and key change, and commits them in a single database call for the chosen singer. On success
    ''' it refreshes both singer lists, writes a summary to both status labels and closes the
    ''' preview form.
    ''' </summary>
    Private Sub ImportLegacySingerCsvMatchedPreviewRows(ByVal PreviewForm As Form,
                                                         ByVal CsvFilePath As String,
                                                         ByVal SingerChoice As LegacySingerCsvSingerChoiceResult,
                                                         ByVal PreviewRows As List(Of LegacySingerCsvPreviewRow))

        ' A missing singer, or a singer ID of 0 or less, stops the import before any row is
        ' examined.
        If SingerChoice Is Nothing OrElse SingerChoice.SingerID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "Singer CSV Import",
                                           "The selected singer is missing.", "OK")
            Exit Sub
        End If

        If PreviewRows Is Nothing Then
            PreviewRows = New List(Of LegacySingerCsvPreviewRow)
        End If

        Dim commitItems As New List(Of DatabaseHelper.LegacySingerCsvCommitItem)
        Dim ignoredCount As Integer = 0
        Dim reviewedCount As Integer = 0

        For Each previewRow As LegacySingerCsvPreviewRow In PreviewRows
            If previewRow Is Nothing Then Continue For

            ' Example: 10 non-null rows, 7 with a track and 3 without, give 7 commit items,
            ' Reviewed 10 and Ignored 3. If the database then reports 5 imported and 2 duplicates,
            ' the summary reads "imported: 5, duplicates skipped: 2".
            reviewedCount += 1

            If previewRow.SelectedTrackID > 0 Then

                commitItems.Add(
                    New DatabaseHelper.LegacySingerCsvCommitItem() With {
                        .TrackID = previewRow.SelectedTrackID,
                        .KeyChange = previewRow.KeyChange
                    })

            Else
                ignoredCount += 1
            End If

        Next

        ' When every row lacks a track, a warning is shown and the form stays open, so the
        ' operator can still choose matches.
        If commitItems.Count = 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "Singer CSV Import",
                                           "There are no matched rows to import." & Environment.NewLine & Environment.NewLine &
                                           "Unmatched rows will not be imported.", "OK")
            Exit Sub
        End If

        Try
            ' Disable the preview while the import runs.
            If PreviewForm IsNot Nothing AndAlso Not PreviewForm.IsDisposed Then
                PreviewForm.Text = "Singer CSV Import Preview - Importing..."
                PreviewForm.Cursor = Cursors.WaitCursor
                PreviewForm.Enabled = False
                System.Windows.Forms.Application.DoEvents()
            End If

            Dim commitResult As DatabaseHelper.LegacySingerCsvCommitResult =
            DatabaseHelper.ImportLegacySingerCsvRepertoireRows(SingerChoice.SingerID, commitItems)

            ' Both singer lists are reloaded with the imported singer selected, so the new
            ' repertoire is visible on either tab.
            RefreshRepertoireManagementSingerList(SingerChoice.SingerID)
            RefreshSingerManagementSingerList(SingerChoice.SingerID)

            Dim summaryText As String = "Singer CSV import complete for " & SingerChoice.SingerName &
            ". Reviewed: " & reviewedCount.ToString() &
            ", imported: " & commitResult.ImportedCount.ToString() &
            ", duplicates skipped: " & commitResult.DuplicateCount.ToString() &
            ", ignored: " & ignoredCount.ToString()

            ' The invalid count is added to the summary only when the commit reports one or more
            ' skipped items.
            If commitResult.SkippedCount > 0 Then
                summaryText &= ", invalid skipped: " & commitResult.SkippedCount.ToString()
            End If

            If lblRepertoireManagementStatus IsNot Nothing Then
                lblRepertoireManagementStatus.Text = summaryText
            End If

            If lblSingerManagementStatus IsNot Nothing Then
                lblSingerManagementStatus.Text = summaryText
            End If

            If PreviewForm IsNot Nothing AndAlso Not PreviewForm.IsDisposed Then
                ' Setting DialogResult and closing the form ends the blocking ShowDialog call in
                ' ShowLegacySingerCsvImportPreview.
                PreviewForm.DialogResult = DialogResult.OK
                PreviewForm.Close()
            End If

        Catch ex As Exception
            ' The catch re-enables the form and restores its title and cursor so the operator can
            ' try again; the success path needs no restore because it closes the form.
            If PreviewForm IsNot Nothing AndAlso Not PreviewForm.IsDisposed Then
                PreviewForm.Enabled = True
                PreviewForm.Cursor = Cursors.Default
                PreviewForm.Text = "Singer CSV Import Preview"
            End If

            frmKaraPlayerDialog.ShowError(Me, "Singer CSV Import Error",
                                   "The matched rows could not be imported." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try

    End Sub

    ''' <summary>
    ''' Counts the rows by ActionText without regard to case, counts the rows that need manual
    ''' attention, writes the heading, rebinds the grid to the filtered rows, restyles them and
    ''' selects the first row. Rows whose action is none of the four known texts add to no action
    ''' count but are still shown in the grid.
    ''' </summary>
    Private Sub RefreshLegacySingerCsvImportPreviewDisplay(ByVal HeadingLabel As Label,
                                                      ByVal CsvFilePath As String,
                                                      ByVal SingerChoice As LegacySingerCsvSingerChoiceResult,
                                                      ByVal PreviewRows As List(Of LegacySingerCsvPreviewRow),
                                                      ByVal PreviewBindingSource As BindingSource,
                                                      ByVal PreviewGrid As DataGridView,
                                                      ByVal ManualRowsOnly As Boolean)

        If PreviewRows Is Nothing Then PreviewRows = New List(Of LegacySingerCsvPreviewRow)

        Dim matchedCount As Integer = 0
        Dim duplicateCount As Integer = 0
        Dim multipleChoiceCount As Integer = 0
        Dim ignoredCount As Integer = 0
        Dim manualRowsRemainingCount As Integer = 0

        For Each previewRow As LegacySingerCsvPreviewRow In PreviewRows
            If previewRow Is Nothing Then Continue For

            If String.Equals(previewRow.ActionText, "Import", StringComparison.OrdinalIgnoreCase) Then
                matchedCount += 1
            ElseIf String.Equals(previewRow.ActionText, "Skip duplicate", StringComparison.OrdinalIgnoreCase) Then
                duplicateCount += 1
            ElseIf String.Equals(previewRow.ActionText, "Needs choice", StringComparison.OrdinalIgnoreCase) Then
                multipleChoiceCount += 1
            ElseIf String.Equals(previewRow.ActionText, "Skip", StringComparison.OrdinalIgnoreCase) Then
                ignoredCount += 1
            End If

            ' Manual-attention rows are counted separately from the action counts, so one row can
            ' add to both its action count and this count.
            If IsLegacySingerCsvManualAttentionRow(previewRow) Then
                manualRowsRemainingCount += 1
            End If
        Next

        If HeadingLabel IsNot Nothing Then

            Dim singerName As String = ""
            Dim singerIdText As String = ""

            If SingerChoice IsNot Nothing Then
                singerName = (If(SingerChoice.SingerName, "")).Trim()
                If SingerChoice.SingerID > 0 Then
                    singerIdText = " (#" & SingerChoice.SingerID.ToString() & ")"
                End If
            End If

            Dim visibleRowsText As String = "Showing all rows"
            If ManualRowsOnly Then
                visibleRowsText = "Showing manual rows only"
            End If

            ' The heading reads the form's CurrentVenueName each time, so it shows the venue that
            ' is current at each refresh rather than the venue at the moment the dialog opened.
            HeadingLabel.Text =
            "Current venue: " & CurrentVenueName & Environment.NewLine &
            "Singer: " & singerName & singerIdText & Environment.NewLine &
            "CSV file: " & CsvFilePath & Environment.NewLine & Environment.NewLine &
            "Review the matched rows below, make any manual choices needed, then click Import Matched Rows. " & visibleRowsText & "." & Environment.NewLine &
            "Ready to import: " & matchedCount.ToString() &
            "    Duplicates skipped: " & duplicateCount.ToString() &
            "    Needs choice: " & multipleChoiceCount.ToString() &
            "    Skipped: " & ignoredCount.ToString() &
            "    Manual rows remaining: " & manualRowsRemainingCount.ToString()

        End If

        If PreviewBindingSource IsNot Nothing Then
            ' Every refresh binds a new list, and ResetBindings makes the grid rebuild its rows
            ' from it.
            PreviewBindingSource.DataSource = BuildLegacySingerCsvVisiblePreviewRows(PreviewRows, ManualRowsOnly)
            PreviewBindingSource.ResetBindings(False)
        End If

        If PreviewGrid IsNot Nothing Then
            ' Styling is applied after rebinding because it works on the grid rows that exist at
            ' that moment.
            ApplyLegacySingerCsvPreviewRowStyling(PreviewGrid)
            If PreviewGrid.Rows.Count > 0 Then
                PreviewGrid.ClearSelection()
                PreviewGrid.Rows(0).Selected = True
                ' This lookup relies on the preview grid having a column named CsvTrack; when the
                ' filter leaves no rows, no row is selected.
                PreviewGrid.CurrentCell = PreviewGrid.Rows(0).Cells("CsvTrack")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns a new list each time: all non-null rows, or only the rows needing manual attention
    ''' when ManualRowsOnly is set. Nothing gives an empty list.
    ''' </summary>
    Private Function BuildLegacySingerCsvVisiblePreviewRows(ByVal PreviewRows As List(Of LegacySingerCsvPreviewRow),
                                                       ByVal ManualRowsOnly As Boolean) As List(Of LegacySingerCsvPreviewRow)

        Dim result As New List(Of LegacySingerCsvPreviewRow)

        If PreviewRows Is Nothing Then Return result

        For Each previewRow As LegacySingerCsvPreviewRow In PreviewRows
            If previewRow Is Nothing Then Continue For

            If ManualRowsOnly Then
                If IsLegacySingerCsvManualAttentionRow(previewRow) Then
                    result.Add(previewRow)
                End If
            Else
                result.Add(previewRow)
            End If

        Next

        Return result

    End Function

#End Region

    ''' <summary>
    ''' Each switch to the Repertoire Management tab reloads the singer list from the database and
    ''' keeps the selected singer.
    ''' </summary>
    Private Sub OnMainTabControlSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim tabs As TabControl = TryCast(sender, TabControl)
        ' The handler returns early unless the sender is a TabControl and the repertoire tab
        ' exists and is the one now selected.
        If tabs Is Nothing OrElse tabRepertoireManagement Is Nothing OrElse tabs.SelectedTab IsNot tabRepertoireManagement Then Return
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        ' With no singer selected, 0 is passed so the refresh reselects nothing.
        RefreshRepertoireManagementSingerList(If(SelectedSinger Is Nothing, 0, SelectedSinger.SingerID))
    End Sub

End Class

' Drives three presenter areas: the repertoire singer search with its cached song filter, the
' venue event history, and the Singer Management tab, which is built on first use. A singer
' refresh searches the database, gives duplicate names at the current venue an ID suffix, sorts
' and binds the list, reselects a row and then loads that singer's songs. Song filtering never
' queries again; it narrows CurrentRepertoireManagementSongs and hands the result to one bind
' routine, which also sets the labels and buttons. Venue history keeps the chosen venue in
' HistoryVenueID and its events in VenueHistoryEvents, and the event picker reads both.
' SingerManagementTabBuilt stops the tab being built twice, and a tab-change handler refreshes its
' list whenever it is shown.
Partial Public Class frmPresenter
    Inherits Form

    ' Audience Ticker display size options.

    ' Searchable repertoire results for the Repertoire Management tab.

    ' Lets the presenter review completed events for the selected venue.

    ' Refresh the singer search results and select the requested singer when supplied.
    Private Sub RefreshRepertoireManagementSingerList(Optional SingerIDToSelect As Integer = 0)

        ' Returns before the suppression flag is set, so this path needs no reset.
        If grdRepertoireManagementSingers Is Nothing Then
            Exit Sub
        End If

        ' Prevent jumpy selection events while the grid is being rebuilt.
        IgnoreRepertoireManagementSingerSelectionChanged = True

        ' Try to load and display matching singers.
        Try

            ' One list object goes through the name pass, the sort and the bind, so the grid shows
            ' it in the state those steps leave it.
            Dim Singers As List(Of DatabaseHelper.SingerRepertoireSingerSummary)

            Singers = DatabaseHelper.SearchSingersForRepertoire(txtRepertoireManagementSingerSearch.Text, 500)

            ' PresenterDisplayName is filled on every summary before binding, so the grid shows
            ' the venue-specific names.
            ApplyPresenterSingerNamesToRepertoireManagementResults(Singers)

            ApplyRepertoireManagementSingerSort(Singers)

            ' Clearing the source first makes the grid drop its old rows before it builds rows
            ' from the new list.
            grdRepertoireManagementSingers.DataSource = Nothing
            grdRepertoireManagementSingers.DataSource = Singers
            UpdateRepertoireManagementSingerSortGlyph()

            ' Singular only for exactly one: 1 gives "1 singer", while 0 and 2 give "0 singers"
            ' and "2 singers".
            lblRepertoireManagementSingerCount.Text = Singers.Count.ToString() & If(Singers.Count = 1, " singer", " singers")

            ' Reselect a specific singer if requested.
            Dim SingerIndexToSelect As Integer = -1

            ' The default of 0, or any negative ID, means no specific singer was requested.
            If SingerIDToSelect > 0 Then

                ' Row index equals list index because the grid is bound straight to this list.
                For RowIndex As Integer = 0 To Singers.Count - 1

                    If Singers(RowIndex).SingerID = SingerIDToSelect Then

                        SingerIndexToSelect = RowIndex

                        Exit For

                    End If

                Next

            End If

            If SingerIndexToSelect >= 0 Then

                grdRepertoireManagementSingers.Rows(SingerIndexToSelect).Selected = True
                ' Setting CurrentCell moves the grid's current row too; a missing "DisplayName"
                ' column would throw, and the Catch below reports it.
                grdRepertoireManagementSingers.CurrentCell = grdRepertoireManagementSingers.Rows(SingerIndexToSelect).Cells("DisplayName")

            Else

                ' Otherwise select the first singer if there are any.
                If Singers.Count > 0 Then

                    ' Also reached when the requested ID is not among the results, so a refresh
                    ' always lands on the first row when there are any.
                    grdRepertoireManagementSingers.Rows(0).Selected = True
                    grdRepertoireManagementSingers.CurrentCell = grdRepertoireManagementSingers.Rows(0).Cells("DisplayName")

                End If

            End If

        Catch ex As Exception

            ' The error is shown, and the Finally and the song load below still run.
            frmKaraPlayerDialog.ShowError(Me, "Repertoire Management Error", "The singer list could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")

        Finally

            ' Cleared even after a failure, so later clicks are handled; the song load that
            ' follows runs once here, not once for each selection change during the rebind.
            IgnoreRepertoireManagementSingerSelectionChanged = False

        End Try

        ' Load songs for the selected singer.
        LoadSelectedRepertoireManagementSinger()

    End Sub

    ' Validate singer names against the current presenter venue when one is selected.
    Private Sub ApplyPresenterSingerNamesToRepertoireManagementResults(SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary))

        ' A null list has nothing to name.
        If SingerResults Is Nothing Then
            Exit Sub
        End If

        ' With no current venue there is nothing to disambiguate against, so every singer keeps
        ' its plain DisplayName.
        If CurrentVenueID <= 0 Then

            For SingerIndex As Integer = 0 To SingerResults.Count - 1
                SingerResults(SingerIndex).PresenterDisplayName = SingerResults(SingerIndex).DisplayName
            Next

            Exit Sub

        End If

        ' Caches venue matches per name, so each distinct name costs one database call per
        ' refresh; "Sam", "SAM" and " sam" all share the key "SAM".
        Dim VenueNameMatchesByName As New Dictionary(Of String, List(Of DatabaseHelper.VenueSingerNameMatchSummary))(StringComparer.OrdinalIgnoreCase)

        For SingerIndex As Integer = 0 To SingerResults.Count - 1

            Dim Singer As DatabaseHelper.SingerRepertoireSingerSummary = SingerResults(SingerIndex)
            ' Reset first, so a suffix from an earlier pass cannot linger and skipped rows still
            ' get a name.
            Singer.PresenterDisplayName = Singer.DisplayName

            ' Rows without a positive ID are left with the plain name and no lookup.
            If Singer.SingerID <= 0 Then
                Continue For
            End If

            ' A null DisplayName becomes an empty key and is skipped below.
            Dim NameKey As String = If(Singer.DisplayName, "").Trim().ToUpperInvariant()

            If String.IsNullOrWhiteSpace(NameKey) Then
                Continue For
            End If

            If Not VenueNameMatchesByName.ContainsKey(NameKey) Then
                ' The lookup uses the untrimmed DisplayName of the first singer seen with this
                ' key, and its result serves every later singer with the same key.
                VenueNameMatchesByName.Add(NameKey, DatabaseHelper.GetExactVenueSingerNameMatches(CurrentVenueID, Singer.DisplayName, 0))
            End If

            ' More than one exact match at the venue makes the name ambiguous; singers 12 and 40
            ' both called "Sam" show as "Sam (#12)" and "Sam (#40)". With zero or one match the
            ' plain name stays.
            If VenueNameMatchesByName(NameKey).Count > 1 Then
                Singer.PresenterDisplayName = Singer.DisplayName & " (#" & Singer.SingerID.ToString() & ")"
            End If

        Next

    End Sub

    ' The filter applies to the current singer's repertoire only.
    Private Sub txtRepertoireManagementSongFilter_TextChanged(sender As Object, e As EventArgs)

        ' Each keystroke reruns the filter over the cached songs only.
        ApplyRepertoireManagementSongFilter()

    End Sub

    ' Filter the cached repertoire songs - we never need to query the database again to apply this filter.
    Private Sub ApplyRepertoireManagementSongFilter()

        ' The songs grid may not have been created yet.
        If grdRepertoireManagementSongs Is Nothing Then Exit Sub

        Dim FilterText As String = ""

        ' With no filter box the filter stays empty, and every cached song is shown.
        If txtRepertoireManagementSongFilter IsNot Nothing Then
            FilterText = txtRepertoireManagementSongFilter.Text.Trim()
        End If

        Dim FilteredResults As New List(Of DatabaseHelper.SingerRepertoireTrackSummary)

        ' If there is no filter, show all cached songs for the selected singer.
        If String.IsNullOrWhiteSpace(FilterText) Then

            ' ToList gives a separate list, so the sort in BindRepertoireManagementSongs cannot
            ' reorder CurrentRepertoireManagementSongs itself.
            FilteredResults = CurrentRepertoireManagementSongs.ToList()

        Else

            ' Otherwise only keep songs where any searchable field contains the filter text.
            For Each SongItem As DatabaseHelper.SingerRepertoireTrackSummary In CurrentRepertoireManagementSongs

                ' Matching songs keep the order they have in the cache until the bind step sorts
                ' them.
                If RepertoireManagementSongMatchesFilter(SongItem, FilterText) Then
                    FilteredResults.Add(SongItem)
                End If

            Next

        End If

        BindRepertoireManagementSongs(FilteredResults, FilterText)

    End Sub

    ' Check whether one repertoire song matches the current filter text.
    Private Function RepertoireManagementSongMatchesFilter(SongItem As DatabaseHelper.SingerRepertoireTrackSummary, FilterText As String) As Boolean

        ' A null entry never matches, even an empty filter.
        If SongItem Is Nothing Then
            Return False
        End If

        ' Blank filter text matches everything; ApplyRepertoireManagementSongFilter only calls
        ' this with non-blank text.
        If String.IsNullOrWhiteSpace(FilterText) Then
            Return True
        End If

        ' Trimmed again so callers may pass raw text box contents.
        Dim SearchText As String = FilterText.Trim()

        ' Each text field is a case-insensitive substring test, and blank or null fields are
        ' skipped so IndexOf is never called on Nothing.
        If Not String.IsNullOrWhiteSpace(SongItem.Artist) AndAlso SongItem.Artist.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If Not String.IsNullOrWhiteSpace(SongItem.Title) AndAlso SongItem.Title.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If Not String.IsNullOrWhiteSpace(SongItem.DiscCode) AndAlso SongItem.DiscCode.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If Not String.IsNullOrWhiteSpace(SongItem.Audio) AndAlso SongItem.Audio.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        ' TimesSung is matched as its digits, so a filter of "1" matches counts of 1, 10 and 21.
        If SongItem.TimesSung.ToString().IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        ' LastSungForPresenter is compared as stored text, so a date filter matches only when
        ' typed in the same form that text uses.
        If Not String.IsNullOrWhiteSpace(SongItem.LastSungForPresenter) AndAlso SongItem.LastSungForPresenter.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        ' No searchable field contains the text.
        Return False

    End Function

    ' Bind the filtered repertoire songs to the grid and update supporting labels.
    Private Sub BindRepertoireManagementSongs(SongsToShow As List(Of DatabaseHelper.SingerRepertoireTrackSummary), FilterText As String)

        ' The sort runs on every bind, so filtered and unfiltered views share one ordering.
        ApplyRepertoireManagementSongSort(SongsToShow)

        ' Clearing first makes the grid rebuild its rows from the new list.
        grdRepertoireManagementSongs.DataSource = Nothing
        grdRepertoireManagementSongs.DataSource = SongsToShow

        ' Select the first song so the detail panel has something useful to show.
        If SongsToShow.Count > 0 Then

            ' Row 0 is the first song after sorting.
            grdRepertoireManagementSongs.Rows(0).Selected = True

            ' The Title cell is used only if that column exists, so a missing column leaves the
            ' selection as it is.
            If grdRepertoireManagementSongs.Columns.Contains("Title") Then
                grdRepertoireManagementSongs.CurrentCell = grdRepertoireManagementSongs.Rows(0).Cells("Title")
            End If

        End If

        If lblRepertoireManagementSongCount IsNot Nothing Then

            If String.IsNullOrWhiteSpace(FilterText) Then
                ' With a filter the total is the cached count, for example "5 of 12 songs shown";
                ' the plural follows the total, so 0 of 1 reads "0 of 1 song shown".
                lblRepertoireManagementSongCount.Text = SongsToShow.Count.ToString() & If(SongsToShow.Count = 1, " song", " songs")
            Else
                lblRepertoireManagementSongCount.Text = SongsToShow.Count.ToString() & " of " & CurrentRepertoireManagementSongs.Count.ToString() & If(CurrentRepertoireManagementSongs.Count = 1, " song", " songs") & " shown"
            End If

        End If

        If lblRepertoireManagementStatus IsNot Nothing Then

            ' Order matters: an empty repertoire is reported before an empty filter result, so a
            ' singer with no songs never sees the filter message.
            If CurrentRepertoireManagementSongs.Count = 0 Then
                lblRepertoireManagementStatus.Text = "No repertoire found for this singer yet."
            ElseIf SongsToShow.Count = 0 Then
                lblRepertoireManagementStatus.Text = "No repertoire songs match the current filter."
            ElseIf String.IsNullOrWhiteSpace(FilterText) Then
                lblRepertoireManagementStatus.Text = "Showing songs previously performed by this singer."
            Else
                lblRepertoireManagementStatus.Text = "Showing filtered repertoire results."
            End If

        End If

        ' Scaling runs now and again once queued messages are processed; BeginInvoke needs a live
        ' handle, hence the guard, and the second pass sees the layout after rebinding.
        ApplyRepertoireManagementSongsGridScaling()
        UpdateRepertoireManagementSongSortGlyph()

        If grdRepertoireManagementSongs IsNot Nothing AndAlso Not grdRepertoireManagementSongs.IsDisposed AndAlso grdRepertoireManagementSongs.IsHandleCreated Then

            grdRepertoireManagementSongs.BeginInvoke(New MethodInvoker(AddressOf ApplyRepertoireManagementSongsGridScaling))

        End If

        ' Button states are updated last so they reflect the grid just bound.
        UpdateRepertoireManagementActionButtonStates()

    End Sub

    ' No singer selected, so there is no repertoire state worth showing.
    Private Sub ClearRepertoireManagementSongs()

        ' Emptying the cache means any later filter pass also shows nothing.
        CurrentRepertoireManagementSongs.Clear()

        If lblRepertoireManagementSelectedSinger IsNot Nothing Then
            lblRepertoireManagementSelectedSinger.Text = "Select a singer to view repertoire."
        End If

        If txtRepertoireManagementSongFilter IsNot Nothing Then

            txtRepertoireManagementSongFilter.Text = ""
            ' The filter box is emptied and disabled while no singer is selected.
            txtRepertoireManagementSongFilter.Enabled = False

        End If

        If grdRepertoireManagementSongs IsNot Nothing Then
            grdRepertoireManagementSongs.DataSource = Nothing
        End If

        If lblRepertoireManagementSongCount IsNot Nothing Then
            lblRepertoireManagementSongCount.Text = "0 songs"
        End If

        If lblRepertoireManagementStatus IsNot Nothing Then
            lblRepertoireManagementStatus.Text = ""
        End If

        ' Buttons are updated last so they reflect the cleared grid.
        UpdateRepertoireManagementActionButtonStates()

    End Sub

    ' Venue history is intentionally concise: event name and date first, detailed performance history only when requested.
    Private Function BuildVenueHistoryPanel() As Control

        ' Builds the label and grid that UpdateVenueHistorySelection and ShowVenueHistory_Click
        ' later fill, storing both in form fields.
        Dim HistoryGroupBox As New GroupBox With {
            .Text = "Event History",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10)
        }

        Dim HistoryPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 2,
            .ColumnCount = 1
        }

        ' The 56-pixel top row leaves room for the two-line summary that ShowVenueHistory_Click
        ' writes.
        HistoryPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        HistoryPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' UseMnemonic is off, so an ampersand in a venue name is displayed rather than taken as an
        ' access key.
        lblVenueShowHistory = New Label With {
            .Dock = DockStyle.Fill,
            .Text = "Select a venue to view previous events.",
            .UseMnemonic = False
        }

        ' The performance grid shares the event picker's style.
        grdVenueShowHistory = NewHistoryGrid()

        HistoryPanel.Controls.Add(lblVenueShowHistory, 0, 0)
        HistoryPanel.Controls.Add(grdVenueShowHistory, 0, 1)

        HistoryGroupBox.Controls.Add(HistoryPanel)

        Return HistoryGroupBox

    End Function

    ' One grid style is used for both event selection and performance history.
    Private Shared Function NewHistoryGrid() As DataGridView

        Dim HistoryGrid As New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White,
            .AutoGenerateColumns = True
        }

        ' Only the visual style is themed; the behaviour set above is kept.
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(HistoryGrid, KaraPlayerThemeArea.Management)

        Return HistoryGrid

    End Function

    ' Load event history rows only when the selected venue changes.
    Private Sub UpdateVenueHistorySelection(venue As DatabaseHelper.VenueManagementSummary)

        ' Without the history button the history panel has not been built, so nothing here may be
        ' touched.
        If cmdVenueShowHistory Is Nothing Then

            Exit Sub

        End If

        ' No venue counts as ID 0.
        Dim SelectedVenueID As Integer = If(venue Is Nothing, 0, venue.VenueID)

        ' The grid is cleared only when the venue actually changes, so reselecting the same venue
        ' keeps the performances on show.
        If SelectedVenueID <> HistoryVenueID Then

            HistoryVenueID = SelectedVenueID
            grdVenueShowHistory.DataSource = Nothing
            lblVenueShowHistory.Text = "Choose Show History to view a previous event."

        End If

        Try

            ' Events are reread on every call, even for the same venue, so the button reflects the
            ' latest stored events.
            VenueHistoryEvents = ShowHistoryReader.Events(DatabaseHelper.DatabasePath, SelectedVenueID, CurrentShowID)
            ' The button needs both a real venue and at least one event.
            cmdVenueShowHistory.Enabled = SelectedVenueID > 0 AndAlso VenueHistoryEvents.Rows.Count > 0
            If Not cmdVenueShowHistory.Enabled Then
                ' The message distinguishes no venue (ID 0) from a venue that has no events.
                lblVenueShowHistory.Text = If(SelectedVenueID = 0, "Select a venue to view previous events.", "No previous events are recorded for this venue.")
            End If

        Catch ex As Exception

            ' A read failure disables the button and is logged, with no dialog shown.
            cmdVenueShowHistory.Enabled = False
            lblVenueShowHistory.Text = "Event history could not be read. Try Refresh."
            KaraPlayerDiagnosticsHelper.LogHandledError("Read venue history", ex.ToString())

        End Try

    End Sub

    ' Let the presenter choose a completed event and only then show its detailed performance history.
    Private Sub ShowVenueHistory_Click(sender As Object, e As EventArgs)

        ' With no events there is nothing to choose from.
        If VenueHistoryEvents Is Nothing OrElse VenueHistoryEvents.Rows.Count = 0 Then

            Exit Sub

        End If

        ' Captures the venue so the result is dropped if HistoryVenueID changes while the picker
        ' is open.
        Dim VenueForHistory As Integer = HistoryVenueID

        Try

            ' Show all recorded events for the selected venue as a slightly dressed selection grid.
            Using SelectionDialog As New Form With {
                .Text = "Choose a previous event",
                .StartPosition = FormStartPosition.CenterParent,
                .Size = New Size(740, 440),
                .MinimumSize = New Size(460, 300),
                .ShowInTaskbar = False,
                .AutoScaleMode = AutoScaleMode.Dpi,
                .MinimizeBox = False
            }

                ' The grid takes all spare height and the buttons get a fixed 50-pixel row.
                Dim SelectionLayout As New TableLayoutPanel With {
                    .Dock = DockStyle.Fill,
                    .RowCount = 2,
                    .ColumnCount = 1,
                    .Padding = New Padding(12)
                }

                SelectionLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                SelectionLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50.0F))

                Dim EventsGrid As DataGridView = NewHistoryGrid()
                ' Copy gives the picker its own table, so sorting in the dialog leaves
                ' VenueHistoryEvents as it is.
                EventsGrid.DataSource = VenueHistoryEvents.Copy()

                ' Right-to-left flow puts the first button added, Cancel, at the far right with
                ' View event to its left.
                Dim ButtonPanel As New FlowLayoutPanel With {
                    .Dock = DockStyle.Fill,
                    .FlowDirection = FlowDirection.RightToLeft
                }

                ' A button's DialogResult closes the modal dialog with that result when clicked.
                Dim CancelButton As New Button With {
                    .Text = "Cancel",
                    .AutoSize = True,
                    .Height = 38,
                    .DialogResult = DialogResult.Cancel
                }

                Dim ShowButton As New Button With {
                    .Text = "View event",
                    .AutoSize = True,
                    .Height = 38,
                    .DialogResult = DialogResult.OK
                }

                ButtonPanel.Controls.Add(CancelButton)
                ButtonPanel.Controls.Add(ShowButton)

                SelectionLayout.Controls.Add(EventsGrid, 0, 0)
                SelectionLayout.Controls.Add(ButtonPanel, 0, 1)

                SelectionDialog.Controls.Add(SelectionLayout)

                ' Use the management palette
                Dim MyPalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)

                SelectionDialog.BackColor = MyPalette.WindowBackColour
                SelectionDialog.ForeColor = MyPalette.BodyTextColour

                ' Enter chooses View event and Escape cancels.
                SelectionDialog.AcceptButton = ShowButton
                SelectionDialog.CancelButton = CancelButton

                ' Focus goes to the grid on showing, so the arrow keys move through events
                ' straight away.
                AddHandler SelectionDialog.Shown, AddressOf EventsGrid.Focus
                ' RowIndex is -1 for the header row, so only a double-click on an event row closes
                ' the dialog with OK.
                AddHandler EventsGrid.CellDoubleClick, Sub(s As Object, args As DataGridViewCellEventArgs) If args.RowIndex >= 0 Then SelectionDialog.DialogResult = System.Windows.Forms.DialogResult.OK

                ' Leaves without changes on cancel, when no row is current, or when the venue
                ' changed while the dialog was open.
                If SelectionDialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK OrElse EventsGrid.CurrentRow Is Nothing OrElse HistoryVenueID <> VenueForHistory Then

                    Exit Sub

                End If

                ' The grid is bound to a DataTable, so each row's bound item is a DataRowView; its
                ' "ShowID" value selects the performances.
                Dim SelectedEvent As DataRowView = CType(EventsGrid.CurrentRow.DataBoundItem, DataRowView)
                Dim Performances As DataTable = ShowHistoryReader.Performances(DatabaseHelper.DatabasePath, Convert.ToInt32(SelectedEvent("ShowID")))

                ' These lines depend on the returned table having columns named "HistoryID",
                ' "PerformedDate" and "Time started"; any exception falls to the Catch below.
                grdVenueShowHistory.DataSource = Performances
                grdVenueShowHistory.Columns("HistoryID").Visible = False
                grdVenueShowHistory.Columns("PerformedDate").Visible = False

                ' Moved to first place; a FillWeight of 65 against the default 100 makes it
                ' narrower than the other fill columns.
                Dim TimeColumn As DataGridViewColumn = grdVenueShowHistory.Columns("Time started")
                TimeColumn.DisplayIndex = 0
                TimeColumn.FillWeight = 65.0F
                ' Times show as 24-hour hours, minutes and seconds, and DBNull values display as
                ' "Unknown".
                TimeColumn.DefaultCellStyle.Format = "HH:mm:ss"
                TimeColumn.DefaultCellStyle.NullValue = "Unknown"

                ' Reads venue, then date as day/month/year with 24-hour time, then "N songs
                ' started"; a DBNull date shows "Unknown date", and a second line gives the
                ' sorting hint.
                lblVenueShowHistory.Text = Convert.ToString(SelectedEvent("Venue")) & " — " & If(IsDBNull(SelectedEvent("Event date")), "Unknown date", Convert.ToDateTime(SelectedEvent("Event date")).ToString("dd/MM/yyyy HH:mm")) & " — " & Performances.Rows.Count.ToString() & " songs started" & Environment.NewLine & "Click a column heading to sort."

            End Using

        Catch ex As Exception

            ' Any failure while picking or loading is shown here, and the history panel keeps
            ' whatever it showed before.
            frmKaraPlayerDialog.ShowError(Me, "Show History", "The event history could not be loaded." & Environment.NewLine & ex.Message, "OK")

        End Try

    End Sub

    ' Build the tab only when needed, then load the first page of management singers.
    Private Sub BuildSingerManagementTab()

        ' The flag makes every later call return at once.
        If SingerManagementTabBuilt = True Then

            ' Don't try to build this again if it's done already
            Exit Sub

        End If

        ' Don't try to build this again in future.
        SingerManagementTabBuilt = True

        ' Add this tab to the main presenter tab control.
        Dim MainTabControl As TabControl = TryCast(tabSettings.Parent, TabControl)
        ' The flag is already set, so if the tab control is missing this error appears once and
        ' the tab is never built on later calls.
        If MainTabControl Is Nothing Then
            frmKaraPlayerDialog.ShowError(Me, "Singer Management Error", "The main tab control could not be found.", "OK")
            Exit Sub
        End If

        ' The tab is added after any existing pages.
        tabSingerManagement = New TabPage With {
            .Name = "tabSingerManagement",
            .Text = "Singer Management",
            .Padding = New Padding(10)
        }

        MainTabControl.TabPages.Add(tabSingerManagement)

        ' Load the singer list when the tab is shown.
        AddHandler MainTabControl.SelectedIndexChanged, AddressOf MainTabControl_SelectedIndexChanged

        ' List on the left, full-tab singer details on the right.
        Dim MainLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The list gets 42% of the width and the details get 58%.
        MainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42.0F))
        MainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58.0F))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Both builders assign form fields, such as the search box and grid, that the refresh and
        ' clear calls below rely on.
        Dim ListPanel As Control = BuildSingerManagementListPanel()
        Dim DetailsPanel As Control = BuildSingerManagementDetailsPanel()

        MainLayout.Controls.Add(ListPanel, 0, 0)
        MainLayout.Controls.Add(DetailsPanel, 1, 0)

        tabSingerManagement.Controls.Add(MainLayout)
        ' Scaling is queued with BeginInvoke, so it runs after the resize layout; the guard skips
        ' it once the tab is disposed or has no handle.
        AddHandler tabSingerManagement.SizeChanged, Sub()

                                                        If tabSingerManagement Is Nothing OrElse tabSingerManagement.IsDisposed OrElse Not tabSingerManagement.IsHandleCreated Then Exit Sub

                                                        tabSingerManagement.BeginInvoke(New MethodInvoker(AddressOf ApplySingerManagementSingersGridScaling))

                                                    End Sub

        ' Apply standard management tab styling so text boxes and grids follow the selected presenter theme.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabSingerManagement, KaraPlayerThemeArea.Management)

        ' Load the first page of singers.
        RefreshSingerManagementSingerList(0)

        ' Start with no singer selected.
        ClearSingerManagementDetails()

        ' Re-apply the singers grid scaling after the tab has been created.
        If Me.IsHandleCreated Then

            ' A second deferred pass applies scaling once the newly built tab has been laid out.
            Me.BeginInvoke(New MethodInvoker(AddressOf ApplySingerManagementSingersGridScaling))

        End If

    End Sub

    ' Create the searchable singer list for the Singer Management tab.
    Private Function BuildSingerManagementListPanel() As Control

        ' The right margin of 6 leaves a gap before the details panel.
        Dim ListGroupBox As New GroupBox With {
            .Text = "Singers",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10),
            .Margin = New Padding(0, 0, 6, 0)
        }

        Dim ListPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' Search panel at the top.
        ListPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))

        ' Singer list in the middle.
        ListPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Count label at the bottom.
        ListPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))

        ' Each keystroke in this box reaches txtSingerManagementSearch_TextChanged.
        txtSingerManagementSearch = New TextBox With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Arial Narrow", 14.0F, FontStyle.Regular),
            .Margin = New Padding(0, 4, 0, 8)
        }

        AddHandler txtSingerManagementSearch.TextChanged, AddressOf txtSingerManagementSearch_TextChanged

        ' AutoGenerateColumns is off, so ConfigureSingerManagementSingerGrid must define every
        ' column; rows are a fixed 32 pixels and cannot be resized.
        grdSingerManagementSingers = New DataGridView With {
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
                .Height = 32
            }
        }

        ' Set up the singer grid columns.
        ConfigureSingerManagementSingerGrid()

        ' Selection drives the details panel and header clicks drive sorting.
        AddHandler grdSingerManagementSingers.SelectionChanged, AddressOf grdSingerManagementSingers_SelectionChanged
        AddHandler grdSingerManagementSingers.ColumnHeaderMouseClick, AddressOf grdSingerManagementSingers_ColumnHeaderMouseClick

        ' Starts at "0 singers" until the first refresh sets the real count.
        lblSingerManagementCount = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "0 singers"
        }

        ListPanel.Controls.Add(txtSingerManagementSearch, 0, 0)
        ListPanel.Controls.Add(grdSingerManagementSingers, 0, 1)
        ListPanel.Controls.Add(lblSingerManagementCount, 0, 2)

        ListGroupBox.Controls.Add(ListPanel)

        Return ListGroupBox

    End Function

    ''' <summary>
    ''' Loads the singer list each time the Singer Management tab is shown, keeping the selected
    ''' singer.
    ''' </summary>
    Private Sub MainTabControl_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Acts only when the Singer Management page is the one selected; other tab changes are
        ' ignored.
        Dim tabs As TabControl = TryCast(sender, TabControl)
        If tabs Is Nothing OrElse tabSingerManagement Is Nothing OrElse tabs.SelectedTab IsNot tabSingerManagement Then Return
        ' The current singer's ID is passed on so the refresh can reselect it; with no selection,
        ' 0 asks for no specific singer.
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedSingerManagementSinger()
        RefreshSingerManagementSingerList(If(SelectedSinger Is Nothing, 0, SelectedSinger.SingerID))
    End Sub

End Class

' Builds the controls of the presenter's online-request match dialog that pair a request with a
' known singer and a local karaoke track. Singer candidates come from up to three spellings of the
' request's singer name, each searched at the venue in turn and merged without duplicate singer
' IDs. The track panel is a group box holding Songbook and Singer Repertoire tabs, each with a
' search box, a results grid and a status label. A TrackMatchSearchScope object is given those
' controls and two search routines, and every control event is routed to it. The remaining methods
' set up the singer grid's columns and fit singer and track columns to each grid's visible width.
Imports System.Globalization

Partial Public Class frmPresenter
    Inherits Form


    ''' <summary>
    ''' Returns up to MaximumResults venue singers for an online request's singer name by searching
    ''' up to three name variants in order: the best-guess text itself, the form with a trailing
    ''' number joined to the word before it, and the form with that number dropped. Results keep the
    ''' order in which variants found them, so matches on the exact text come first. Example:
    ''' best-guess text "Jo Smith 2" is searched as "Jo Smith 2", then "Jo Smith2", then "Jo Smith".
    ''' </summary>
    Private Function GetOnlineRequestSingerBestGuessMatches(ByVal SingerName As String, ByVal VenueID As Integer, ByVal MaximumResults As Integer) As List(Of DatabaseHelper.SingerSearchResult)
        Dim MatchedSingers As New List(Of DatabaseHelper.SingerSearchResult)
        Dim MatchedSingerIDs As New HashSet(Of Integer)
        Dim SearchTexts As New List(Of String)
        Dim ExactSearchText As String = BuildOnlineRequestBestGuessSearchText(SingerName)
        ' A blank best-guess text is not searched. If every variant is blank, no search runs and
        ' the empty list is returned.
        If Not String.IsNullOrWhiteSpace(ExactSearchText) Then SearchTexts.Add(ExactSearchText)
        Dim SingerBestGuessText As String = BuildOnlineRequestSingerBestGuessSearchText(SingerName)
        ' A variant equal to one already listed, ignoring case, is skipped. For a name with no
        ' numeric tail both builders give the same text, so it is searched only once.
        If Not String.IsNullOrWhiteSpace(SingerBestGuessText) AndAlso Not SearchTexts.Contains(SingerBestGuessText, StringComparer.OrdinalIgnoreCase) Then SearchTexts.Add(SingerBestGuessText)
        ' The numeric-tail test below is the same as in
        ' BuildOnlineRequestSingerBestGuessSearchText, but this branch drops the last word instead
        ' of joining it. A single-word name has nothing to drop and keeps only its earlier
        ' variants.
        Dim SearchWords As String() = ExactSearchText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If SearchWords.Length > 1 Then
            Dim LastWord As String = SearchWords(SearchWords.Length - 1)
            Dim IsNumericTail As Boolean = True
            ' The tail counts as numeric only when every character passes Char.IsDigit.
            ' RemoveEmptyEntries ensures the last word has at least one character, so an empty
            ' word cannot pass the test by default.
            For CharacterIndex = 0 To LastWord.Length - 1
                If Not Char.IsDigit(LastWord(CharacterIndex)) Then
                    IsNumericTail = False
                    Exit For
                End If
            Next
            If IsNumericTail Then
                Dim NonNumericWords As New List(Of String)
                ' Copies every word except the last; for "Jo Smith 2" this gives Jo and Smith,
                ' joined back as "Jo Smith".
                For WordIndex = 0 To SearchWords.Length - 2
                    NonNumericWords.Add(SearchWords(WordIndex))
                Next
                Dim SingerWithoutTrailingDigits As String = String.Join(" ", NonNumericWords).Trim
                If Not String.IsNullOrWhiteSpace(SingerWithoutTrailingDigits) AndAlso Not SearchTexts.Contains(SingerWithoutTrailingDigits, StringComparer.OrdinalIgnoreCase) Then SearchTexts.Add(SingerWithoutTrailingDigits)
            End If
        End If
        ' Each variant is its own venue search capped at MaximumResults. A Nothing result list, or
        ' a Nothing entry inside one, is skipped, so the remaining variants still contribute.
        For SearchTextIndex = 0 To SearchTexts.Count - 1
            Dim MatchingSingers As List(Of DatabaseHelper.SingerSearchResult) = DatabaseHelper.SearchSingersForVenue(SearchTexts(SearchTextIndex), VenueID, 0, MaximumResults)
            Dim HasMatchingSingers As Boolean = MatchingSingers IsNot Nothing
            If HasMatchingSingers Then
                For MatchingSingerIndex = 0 To MatchingSingers.Count - 1
                    Dim MatchedSinger As DatabaseHelper.SingerSearchResult = MatchingSingers(MatchingSingerIndex)
                    Dim HasMatchedSinger As Boolean = MatchedSinger IsNot Nothing
                    If HasMatchedSinger Then
                        ' The ID set removes singers found by more than one variant, keeping the
                        ' entry from the earliest variant that found them.
                        If Not MatchedSingerIDs.Contains(MatchedSinger.SingerID) Then
                            MatchedSingerIDs.Add(MatchedSinger.SingerID)
                            MatchedSingers.Add(MatchedSinger)
                            ' Returns as soon as the merged list reaches MaximumResults, so a
                            ' later variant's search only runs while the earlier ones left room.
                            Dim HasReachedMaximumResults As Boolean = MatchedSingers.Count >= MaximumResults
                            If HasReachedMaximumResults Then Return MatchedSingers
                        End If
                    End If
                Next
            End If
        Next
        Return MatchedSingers
    End Function

    ''' <summary>
    ''' Builds the docked group box in which the host picks the local track that fulfils
    ''' SelectedRequest. The controls of both tabs are created here and handed to a
    ''' TrackMatchSearchScope, and every timer, text box, grid, tab and disposal event is routed to
    ''' that scope. SelectedSingerGrid supplies the singer whose repertoire fills the second tab;
    ''' when it is Nothing, no singer handlers are attached. When previewTracks is given, the
    ''' Songbook search shows that list instead of querying the database, whatever text is typed.
    ''' </summary>
    Private Function BuildOnlineRequestTrackMatchPanel(ByVal SelectedRequest As DatabaseHelper.OnlineRequestSummary, ByVal SelectedSingerGrid As DataGridView, Optional ByVal previewTracks As List(Of TrackSearchResult) = Nothing) As Control
        Dim TrackMatchPanel As New GroupBox With {.Text = "Local Karaoke Track Match"}
        TrackMatchPanel.Dock = DockStyle.Fill
        TrackMatchPanel.Padding = New Padding(10)
        TrackMatchPanel.Margin = New Padding(6, 0, 0, 0)

        ' Songbook tab
        Dim SongbookSearchPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(0), .Margin = New Padding(0)}
        ' Three rows: a fixed-height search box on top, a grid that takes all remaining height,
        ' and a fixed-height status label at the bottom. The controls are placed into these rows
        ' further down.
        SongbookSearchPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, OnlineRequestMatchDialogSearchRowHeight))
        SongbookSearchPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        SongbookSearchPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, OnlineRequestMatchDialogTrackStatusRowHeight))
        ' The Songbook box starts with a best-guess text built from the request's title and
        ' artist. It is set in the initializer, before any TextChanged handler is attached, so
        ' filling it does not itself start a search.
        Dim SongbookSearchText As String = BuildOnlineRequestBestGuessSearchText(SelectedRequest.Title, SelectedRequest.Artist)
        Dim SongbookSearchTextBox As New TextBox With {.Name = "txtOnlineRequestTrackSearch", .Dock = DockStyle.Fill, .Font = New Font("Arial Narrow", 12.5F, FontStyle.Regular), .Text = SongbookSearchText, .Margin = New Padding(0, 4, 0, 6)}
        Dim SongbookTrackMatchGrid As New DataGridView With {.Name = "grdOnlineRequestTrackMatches", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AutoGenerateColumns = False, .BackgroundColor = Color.White, .RowTemplate = New DataGridViewRow() With {.Height = 30}}
        ' Both grids get the same column setup, which lets the repertoire tab bind
        ' TrackSearchResult rows exactly as the songbook tab does.
        ConfigureOnlineRequestTrackMatchGrid(SongbookTrackMatchGrid)
        Dim SongbookSearchStatusLabel As New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial Narrow", 10.5, FontStyle.Bold), .Text = ""}
        ' Other version: state of its songbook status label.
#If KARAPLAYER_OTHER_VERSION Then
        ' While a search is pending the status label turns orange. The other flags choose which
        ' library name the label shows once a search has finished.
        Dim SongbookSearchIsPending As Boolean = True
        Dim SongbookRepertoireCanBeTrusted As Boolean = False
        Dim SongbookPreferScopedResults As Boolean
        Dim SongbookVisibleSongCount As Integer = 0
        Dim SongbookVisibleSongCountText As String
#End If
        ' Created disabled; its Tick handler runs the songbook search, and edits restart it, so a
        ' burst of typing leads to one search 350 ms after the last keystroke.
        Dim SongbookSearchTimer As New Timer With {.Interval = 350, .Enabled = False}
        ' Assigned further down. The lambdas capture the variable itself, not its value, so they
        ' see the search object once it has been created.
        Dim SongbookSearchRequest As LatestUiSearch

        ' Other version: songbook search through the XML database API; the scope's RunLocalSearch below takes its place.
#If KARAPLAYER_OTHER_VERSION Then
        ' While pending, only the colour changes, so the previous text stays visible in orange.
        ' Otherwise the label names the singer's repertoire when it is trusted and preferred, the
        ' matched venue library when the request has a performing singer ID above zero, or the
        ' company library.
        Dim UpdateSongbookSearchStatusLabel = Sub()
                                                  If SongbookSearchIsPending Then
                                                      SongbookSearchStatusLabel.ForeColor = Color.DarkOrange
                                                      Exit Sub
                                                  End If
                                                  If SongbookRepertoireCanBeTrusted AndAlso SongbookPreferScopedResults Then
                                                      SongbookSearchStatusLabel.Text = $"Current Singer's Repertoire ({SongbookVisibleSongCountText})"
                                                      SongbookSearchStatusLabel.ForeColor = Color.DarkGreen
                                                  ElseIf SelectedRequest.PerformingSingerID > 0 Then
                                                      SongbookSearchStatusLabel.Text = $"Matched Venue Library ({SongbookVisibleSongCountText})"
                                                      SongbookSearchStatusLabel.ForeColor = Color.SteelBlue
                                                  Else
                                                      SongbookSearchStatusLabel.Text = $"Karaoke Company Library ({SongbookVisibleSongCountText})"
                                                      SongbookSearchStatusLabel.ForeColor = Color.SteelBlue
                                                  End If
                                              End Sub

        ' Each edit marks the search pending and restarts the timer. Blank text stops the timer
        ' and runs no search, so the label stays in its orange pending colour.
        Dim TriggerSongbookSearch = Sub()
                                        Dim SearchText As String = SongbookSearchTextBox.Text.Trim
                                        SongbookSearchIsPending = True
                                        UpdateSongbookSearchStatusLabel()
                                        SongbookSearchTimer.Stop()
                                        If String.IsNullOrWhiteSpace(SearchText) Then
                                            UpdateSongbookSearchStatusLabel()
                                            Exit Sub
                                        End If
                                        SongbookSearchTimer.Start()
                                    End Sub

        ' Rows are cleared first, so a blank box shows an empty grid reported as 0 available. The
        ' search is scoped to the selected singer's repertoire only when the repertoire is trusted
        ' and a singer and venue scope can be read from the singer grid.
        Dim ApplySongbookSearch = Sub()
                                      SongbookSearchTimer.Stop()
                                      SongbookTrackMatchGrid.Rows.Clear()
                                      Dim SearchText As String = SongbookSearchTextBox.Text.Trim
                                      If String.IsNullOrWhiteSpace(SearchText) Then
                                          SongbookSearchIsPending = False
                                          SongbookVisibleSongCount = 0
                                          SongbookVisibleSongCountText = "0 available"
                                          UpdateSongbookSearchStatusLabel()
                                          Exit Sub
                                      End If
                                      Dim CurrentSinger As DatabaseHelper.SingerSearchResult = GetSelectedLiveSinger(SelectedSingerGrid)
                                      Dim ScopedSingerID As Integer = Nothing
                                      Dim ScopedVenueID As Integer = Nothing
                                      Dim ShouldScopeToSingerRepertoire As Boolean = SongbookRepertoireCanBeTrusted AndAlso TryGetSelectedLiveRepertoireScope(SelectedSingerGrid, ScopedSingerID, ScopedVenueID)
                                      ' The token is read before the search is queued. The
                                      ' completion action takes the count from the grid's rows,
                                      ' clears the pending flag and redraws the label.
                                      Dim SearchRequest As LatestUiSearch = SongbookSearchRequest
                                      Dim RequestToken As Integer = SearchRequest?.GetCurrentToken
                                      QueueLatestUiSearch(SongbookSearchRequest, "Online Request Songbook Match Search", "Online Request Songbook Match Lookup Failed", Sub() SearchVenueTracksXMLV2(ConnectionVariables.VenueDatabasePath, SearchText, ConnectionVariables.KarPlayerConnRead, ShouldScopeToSingerRepertoire, ScopedSingerID, ScopedVenueID, True), AddressOf AddTrackToGrid, SongbookTrackMatchGrid, RequestToken, Sub() AddHandler SongbookSearchTextBox.Disposed, Sub() SearchRequest?.Invalidate(), New Action(Sub()
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                       SongbookVisibleSongCount = SongbookTrackMatchGrid.Rows.Count
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                       SongbookVisibleSongCountText = $"{SongbookVisibleSongCount} available"
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                       SongbookSearchIsPending = False
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                       UpdateSongbookSearchStatusLabel()
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                   End Sub))
                                  End Sub
#End If
        ' Each search takes a new ticket from this object, so results of a superseded search are
        ' dropped.
        SongbookSearchRequest = New LatestUiSearch()
        ' Other version: presentation state and songbook handlers (row selection helper, album art); the scope's handlers below take their place.
#If KARAPLAYER_OTHER_VERSION Then
        ' The repertoire is trusted whenever the singer grid has a selected singer, and trust also
        ' makes scoped results the preferred label.
        Dim RefreshSongbookPresentationState = Sub()
                                                   Dim CurrentSinger As DatabaseHelper.SingerSearchResult = GetSelectedLiveSinger(SelectedSingerGrid)
                                                   SongbookRepertoireCanBeTrusted = CurrentSinger IsNot Nothing
                                                   SongbookPreferScopedResults = SongbookRepertoireCanBeTrusted
                                                   UpdateSongbookSearchStatusLabel()
                                               End Sub

        ' The timer stops itself before searching, so each start of the timer leads to at most one
        ' search.
        AddHandler SongbookSearchTimer.Tick, Sub()
                                                 SongbookSearchTimer.Stop()
                                                 ApplySongbookSearch()
                                             End Sub
        AddHandler TrackMatchPanel.Disposed, Sub()
                                                 SongbookSearchTimer.Stop()
                                             End Sub
        AddHandler SongbookSearchTextBox.TextChanged, Sub()
                                                          TriggerSongbookSearch()
                                                      End Sub
        AddHandler SongbookTrackMatchGrid.MouseDown, Sub(Sender As Object, E As MouseEventArgs)
                                                         PerformGridRowMouseSelection(SongbookTrackMatchGrid, Sender, E)
                                                     End Sub
        AddHandler SongbookTrackMatchGrid.SelectionChanged, Sub()
                                                                Dim SelectedTrack As TrackSearchResult = GetSelectedLiveTrackSelection(SongbookTrackMatchGrid)
                                                                Dim HasAlbumArt As Boolean = SelectedTrack IsNot Nothing AndAlso LoadMatchedOnlineRequestTrackAlbumArt(SelectedTrack)
                                                            End Sub
        ' Clicks on the header row, where the row index is below zero, are ignored. A cell click
        ' loads album art for the selected track, as a selection change does.
        AddHandler SongbookTrackMatchGrid.CellClick, Sub(Sender As Object, E As DataGridViewCellEventArgs)
                                                         If E.RowIndex < 0 Then Exit Sub
                                                         Dim SelectedTrack As TrackSearchResult = GetSelectedLiveTrackSelection(SongbookTrackMatchGrid)
                                                         Dim HasAlbumArt As Boolean = SelectedTrack IsNot Nothing AndAlso LoadMatchedOnlineRequestTrackAlbumArt(SelectedTrack)
                                                     End Sub
#End If

        ' Singer Repertoire tab
        Dim RepertoireSearchPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(0), .Margin = New Padding(0)}
        ' Same three-row layout as the Songbook tab: search box, grid, status label.
        RepertoireSearchPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, OnlineRequestMatchDialogSearchRowHeight))
        RepertoireSearchPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        RepertoireSearchPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, OnlineRequestMatchDialogTrackStatusRowHeight))
        ' Starts empty, so the whole repertoire of the chosen singer is listed: this version's
        ' repertoire filter matches one phrase, which the best-guess title and artist text never is.
        Dim RepertoireSearchTextBox As New TextBox With {.Name = "txtOnlineRequestRepertoireSearch", .Dock = DockStyle.Fill, .Font = New Font("Arial Narrow", 12.5F, FontStyle.Regular), .Text = "", .Margin = New Padding(0, 4, 0, 6)}
        Dim RepertoireTrackMatchGrid As New DataGridView With {.Name = "grdOnlineRequestRepertoireMatches", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AutoGenerateColumns = False, .BackgroundColor = Color.White, .RowTemplate = New DataGridViewRow() With {.Height = 30}}
        ConfigureOnlineRequestTrackMatchGrid(RepertoireTrackMatchGrid)
        Dim RepertoireSearchStatusLabel As New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial Narrow", 10.5, FontStyle.Bold), .Text = ""}
        ' Repertoire debounce timer, created disabled with the same 350 ms interval as the
        ' songbook one.
        Dim RepertoireSearchTimer As New Timer With {.Interval = 350, .Enabled = False}
        Dim RepertoireSearchRequest As LatestUiSearch

        ' Other version: repertoire search through the XML database API; the scope's RunRepertoireSearch below takes its place.
#If KARAPLAYER_OTHER_VERSION Then
        ' An empty box, or no singer and venue scope readable from the singer grid, shows a zero
        ' count without searching. Otherwise the search is always scoped to that singer's
        ' repertoire.
        Dim ApplyRepertoireSearch = Sub()
                                        RepertoireSearchTimer.Stop()
                                        RepertoireTrackMatchGrid.Rows.Clear()
                                        Dim SearchText As String = RepertoireSearchTextBox.Text.Trim
                                        If String.IsNullOrWhiteSpace(SearchText) Then
                                            RepertoireSearchStatusLabel.Text = "Current Singer's Repertoire (0 repertoire)"
                                            RepertoireSearchStatusLabel.ForeColor = Color.DarkGreen
                                            Exit Sub
                                        End If
                                        Dim ScopedSingerID As Integer = Nothing
                                        Dim ScopedVenueID As Integer = Nothing
                                        If Not TryGetSelectedLiveRepertoireScope(SelectedSingerGrid, ScopedSingerID, ScopedVenueID) Then
                                            RepertoireSearchStatusLabel.Text = "Current Singer's Repertoire (0 repertoire)"
                                            RepertoireSearchStatusLabel.ForeColor = Color.DarkGreen
                                            Exit Sub
                                        End If
                                        Dim SearchRequest As LatestUiSearch = RepertoireSearchRequest
                                        Dim RequestToken As Integer = SearchRequest?.GetCurrentToken
                                        QueueLatestUiSearch(RepertoireSearchRequest, "Online Request Repertoire Match Search", "Online Request Repertoire Match Lookup Failed", Sub() SearchVenueTracksXMLV2(ConnectionVariables.VenueDatabasePath, SearchText, ConnectionVariables.KarPlayerConnRead, True, ScopedSingerID, ScopedVenueID, True), AddressOf AddTrackToGrid, RepertoireTrackMatchGrid, RequestToken, Sub() AddHandler RepertoireSearchTextBox.Disposed, Sub() SearchRequest?.Invalidate(), New Action(Sub()
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                           RepertoireSearchStatusLabel.Text = $"Current Singer's Repertoire ({RepertoireTrackMatchGrid.Rows.Count} repertoire)"
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                           RepertoireSearchStatusLabel.ForeColor = Color.DarkGreen
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                       End Sub))
                                    End Sub
#End If
        ' The repertoire tab's own search object. It is handed to the scope as RepertoireSearch,
        ' and RunRepertoireSearch takes its tickets from it, so songbook and repertoire searches
        ' never make each other stale.
        RepertoireSearchRequest = New LatestUiSearch()
        ' Other version: repertoire trigger, singer-grid and album-art handlers; the scope's handlers below take their place.
#If KARAPLAYER_OTHER_VERSION Then
        ' Edits turn the label orange and restart the timer. Blank text only stops the timer, so
        ' clearing the box runs no repertoire search.
        Dim TriggerRepertoireSearch = Sub()
                                          Dim SearchText As String = RepertoireSearchTextBox.Text.Trim
                                          RepertoireSearchStatusLabel.ForeColor = Color.DarkOrange
                                          RepertoireSearchTimer.Stop()
                                          If String.IsNullOrWhiteSpace(SearchText) Then
                                              Exit Sub
                                          End If
                                          RepertoireSearchTimer.Start()
                                      End Sub

        AddHandler RepertoireSearchTimer.Tick, Sub()
                                                   RepertoireSearchTimer.Stop()
                                                   ApplyRepertoireSearch()
                                               End Sub
        AddHandler TrackMatchPanel.Disposed, Sub()
                                                 RepertoireSearchTimer.Stop()
                                             End Sub
        AddHandler RepertoireSearchTextBox.TextChanged, Sub()
                                                            TriggerRepertoireSearch()
                                                        End Sub
        ' Both the selection-state object's Changed event and the grid's own SelectionChanged
        ' refresh the songbook label state here.
        If SelectedSingerGrid IsNot Nothing Then
            Dim SelectedSingerGridSelection As OnlineSingerSelectionState = TryCast(SelectedSingerGrid.Tag, OnlineSingerSelectionState)
            If SelectedSingerGridSelection IsNot Nothing Then
                AddHandler SelectedSingerGridSelection.Changed, Sub()
                                                                    RefreshSongbookPresentationState()
                                                                End Sub
            End If
            AddHandler SelectedSingerGrid.SelectionChanged, Sub()
                                                                RefreshSongbookPresentationState()
                                                            End Sub
        End If

        AddHandler RepertoireTrackMatchGrid.CellClick, Sub(Sender As Object, E As DataGridViewCellEventArgs)
                                                           If E.RowIndex < 0 Then Exit Sub
                                                           Dim SelectedTrack As TrackSearchResult = GetSelectedLiveTrackSelection(RepertoireTrackMatchGrid)
                                                           Dim HasAlbumArt As Boolean = SelectedTrack IsNot Nothing AndAlso LoadMatchedOnlineRequestTrackAlbumArt(SelectedTrack)
                                                       End Sub
#End If

        ' Each control goes into column 0 of one of the three rows defined above: search box,
        ' grid, then status label.
        RepertoireSearchPanel.Controls.Add(RepertoireSearchTextBox, 0, 0)
        RepertoireSearchPanel.Controls.Add(RepertoireTrackMatchGrid, 0, 1)
        RepertoireSearchPanel.Controls.Add(RepertoireSearchStatusLabel, 0, 2)

        SongbookSearchPanel.Controls.Add(SongbookSearchTextBox, 0, 0)
        SongbookSearchPanel.Controls.Add(SongbookTrackMatchGrid, 0, 1)
        SongbookSearchPanel.Controls.Add(SongbookSearchStatusLabel, 0, 2)

        ' The Songbook page is added first and the Singer Repertoire page second. The repertoire
        ' page is also handed to the scope below.
        Dim SongbookTabControl As New TabControl With {.Name = "tabOnlineRequestTrackSource", .Dock = DockStyle.Fill}
        Dim SongbookTabPage As New TabPage With {.Name = "tabOnlineRequestSongbookPage", .Text = "Songbook"}
        Dim RepertoireTabPage As New TabPage With {.Name = "tabOnlineRequestRepertoirePage", .Text = "Singer Repertoire"}
        SongbookTabPage.Controls.Add(SongbookSearchPanel)
        RepertoireTabPage.Controls.Add(RepertoireSearchPanel)

        SongbookTabControl.TabPages.Add(SongbookTabPage)
        SongbookTabControl.TabPages.Add(RepertoireTabPage)
        ' Colours come from the Management theme palette. The same palette is given to the scope,
        ' whose DrawItem handler paints the tabs.
        Dim SongbookTabPalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)
        ' With OwnerDrawFixed, tab headers are painted only by the DrawItem handler attached
        ' below. Fixed size mode gives both headers the same 150 by 30 size.
        SongbookTabControl.DrawMode = TabDrawMode.OwnerDrawFixed
        SongbookTabControl.SizeMode = TabSizeMode.Fixed
        SongbookTabControl.ItemSize = New Size(150, 30)
        SongbookTabControl.Font = New Font("Arial Narrow", 11.5, FontStyle.Bold, GraphicsUnit.Point)
        SongbookTabControl.BackColor = SongbookTabPalette.PanelBackColour
        ' Each page takes the palette's panel back colour and body text colour, matching the tab
        ' control's own background.
        For Each TrackSourceTab As TabPage In SongbookTabControl.TabPages
            TrackSourceTab.BackColor = SongbookTabPalette.PanelBackColour
            TrackSourceTab.ForeColor = SongbookTabPalette.BodyTextColour
        Next
        ' This version's track search: the searches, grids, timers and status labels of both tabs
        ' share one scope, and its handlers stand in for the other version's lambdas above.
        Dim TrackSearchScope As New TrackMatchSearchScope(Nothing) With {
            .Presenter = Me,
            .OnlineRequest = SelectedRequest,
            .MatchGroupBox = TrackMatchPanel,
            .MatchTabs = SongbookTabControl,
            .RepertoireTabPage = RepertoireTabPage,
            .Theme = SongbookTabPalette,
            .SingerGrid = SelectedSingerGrid,
            .LocalTrackGrid = SongbookTrackMatchGrid,
            .LocalTrackStatusLabel = SongbookSearchStatusLabel,
            .LocalSearchTextBox = SongbookSearchTextBox,
            .LocalSearchTimer = SongbookSearchTimer,
            .LocalSearch = SongbookSearchRequest,
            .LocalSearchResults = New List(Of TrackSearchResult)(),
            .RepertoireGrid = RepertoireTrackMatchGrid,
            .RepertoireStatusLabel = RepertoireSearchStatusLabel,
            .RepertoireSearchTextBox = RepertoireSearchTextBox,
            .RepertoireSearchTimer = RepertoireSearchTimer,
            .RepertoireSearch = RepertoireSearchRequest
        }
        ' These three delegates point back at the scope's own methods. The songbook search routine
        ' below calls ClearLocalSelection and ShowLocalMatchStatus through them after each rebind.
        TrackSearchScope.ShowLocalMatchStatus = AddressOf TrackSearchScope.ShowNoTrackSelectedStatus
        TrackSearchScope.ClearLocalSelection = AddressOf TrackSearchScope.ClearLocalTrackSelection
        TrackSearchScope.ResetLocalSelection = AddressOf TrackSearchScope.ScheduleLocalSelectionReset
        ' Typed text searches the available tracks. Blank text searches for the request's own
        ' artist and title, and preview tracks, when given, stand in for the lookup.
        TrackSearchScope.RunLocalSearch = Async Sub()
                                              ' Taking a new ticket first makes any songbook
                                              ' search still running stale, so its results are
                                              ' dropped when it returns. The box text and the
                                              ' request's artist and title are read before the
                                              ' await, with Nothing turned into an empty string,
                                              ' so edits made while the query runs do not change
                                              ' this search.
                                              Dim SearchTicket As Integer = TrackSearchScope.LocalSearch.Invalidate()
                                              Dim SearchText As String = If(SongbookSearchTextBox.Text, "").Trim()
                                              Dim RequestArtist As String = If(SelectedRequest.Artist, "").Trim()
                                              Dim RequestTitle As String = If(SelectedRequest.Title, "").Trim()
                                              Try
                                                  ' Preview tracks take precedence over any text.
                                                  ' Blank text looks up tracks for the request's
                                                  ' artist and title, and typed text searches all
                                                  ' available tracks; both database lookups are capped
                                                  ' at 200 results.
                                                  Dim FoundTracks As List(Of TrackSearchResult) = Await TrackSearchScope.LocalSearch.RunAsync(SearchTicket,
                                                      Function() As List(Of TrackSearchResult)
                                                          If previewTracks IsNot Nothing Then Return previewTracks
                                                          If String.IsNullOrWhiteSpace(SearchText) Then Return DatabaseHelper.SearchAvailableTracksForOnlineRequest(RequestArtist, RequestTitle, 200)
                                                          Return DatabaseHelper.SearchAvailableTracks(SearchText, 200)
                                                      End Function)
                                                  ' Results of a superseded search or a closed dialog are dropped.
                                                  If Not TrackSearchScope.LocalSearch.IsCurrent(SearchTicket) OrElse TrackMatchPanel.IsDisposed Then Return
                                                  ' A Nothing result becomes an empty list, so the
                                                  ' count, the binding and the selection code after it
                                                  ' never see Nothing.
                                                  TrackSearchScope.LocalSearchResults = If(FoundTracks, New List(Of TrackSearchResult)())
                                                  TrackSearchScope.LastLocalSearchText = SearchText
                                                  TrackSearchScope.LocalMatchCount = TrackSearchScope.LocalSearchResults.Count
                                                  ' The flag is set around the rebind, which raises
                                                  ' selection changes. The Finally clears it even if
                                                  ' binding throws, so it cannot stay set.
                                                  TrackSearchScope.SuppressLocalSelectionEvents = True
                                                  Try
                                                      ' Setting the data source to Nothing first makes the
                                                      ' grid bind afresh even when the same list instance,
                                                      ' such as previewTracks, is assigned again.
                                                      SongbookTrackMatchGrid.DataSource = Nothing
                                                      SongbookTrackMatchGrid.DataSource = TrackSearchScope.LocalSearchResults
                                                      ' The current row goes first, so the queue buttons, which
                                                      ' follow the selection change below, see no track.
                                                      SongbookTrackMatchGrid.CurrentCell = Nothing
                                                  Finally
                                                      TrackSearchScope.SuppressLocalSelectionEvents = False
                                                  End Try
                                                  ' Binding selects the first row. It is cleared, so no track is
                                                  ' chosen until the host clicks one.
                                                  TrackSearchScope.LocalTrackRowClicked = False
                                                  TrackSearchScope.ClearLocalSelection.Invoke()
                                                  TrackSearchScope.ShowLocalMatchStatus.Invoke()
                                              Catch ex As Exception
                                                  ' An error from a superseded search, or one arriving
                                                  ' after the panel is disposed, is ignored so it
                                                  ' cannot overwrite newer results. Otherwise the
                                                  ' count drops to 0, the grid is unbound and the
                                                  ' label shows the exception's message.
                                                  If Not TrackSearchScope.LocalSearch.IsCurrent(SearchTicket) OrElse TrackMatchPanel.IsDisposed Then Return
                                                  TrackSearchScope.LocalMatchCount = 0
                                                  SongbookTrackMatchGrid.DataSource = Nothing
                                                  SongbookSearchStatusLabel.Text = "Track search error: " & ex.Message
                                              End Try
                                          End Sub
        ' The repertoire is that of the singer chosen in the singer panel. A new singer has none,
        ' so the tab stays empty until an existing singer is chosen.
        TrackSearchScope.RunRepertoireSearch = Async Sub()
                                                   ' The ticket is taken before the singer check, so
                                                   ' even when no singer is selected, an earlier
                                                   ' repertoire search still running becomes stale and
                                                   ' cannot refill the grid.
                                                   Dim SearchTicket As Integer = TrackSearchScope.RepertoireSearch.Invalidate()
                                                   Dim SearchText As String = If(RepertoireSearchTextBox.Text, "").Trim()
                                                   Dim CurrentSinger As DatabaseHelper.SingerSearchResult = GetSelectedOnlineRequestSingerMatch(SelectedSingerGrid)
                                                   ' With no singer selected, the grid is unbound and
                                                   ' the label shows a zero count without any database
                                                   ' call.
                                                   If CurrentSinger Is Nothing Then
                                                       RepertoireTrackMatchGrid.DataSource = Nothing
                                                       RepertoireSearchStatusLabel.Text = "Current Singer's Repertoire (0 repertoire)"
                                                       RepertoireSearchStatusLabel.ForeColor = Color.DarkGreen
                                                       Return
                                                   End If
                                                   ' The singer ID is copied before the await, so the
                                                   ' query uses the singer chosen when this search
                                                   ' began, even if the selection changes meanwhile.
                                                   Dim ScopedSingerID As Integer = CurrentSinger.SingerID
                                                   Try
                                                       ' The trimmed box text is passed as it stands and
                                                       ' may be empty.
                                                       Dim RepertoireSongs As List(Of DatabaseHelper.SingerRepertoireSongSummary) = Await TrackSearchScope.RepertoireSearch.RunAsync(SearchTicket, Function() DatabaseHelper.GetSingerRepertoireSongs(ScopedSingerID, SearchText))
                                                       If Not TrackSearchScope.RepertoireSearch.IsCurrent(SearchTicket) OrElse TrackMatchPanel.IsDisposed Then Return
                                                       ' Each song keeps the key and tempo of the singer's latest
                                                       ' performance of it.
                                                       Dim RepertoireTracks As New List(Of TrackSearchResult)
                                                       ' A Nothing result is treated as an empty
                                                       ' repertoire. Each summary is copied into a
                                                       ' TrackSearchResult so this grid, set up with the
                                                       ' same columns as the songbook grid, can bind it;
                                                       ' KeyChange and TempoChange fill the LastKeyChange
                                                       ' and LastTempoChange fields.
                                                       For Each RepertoireSong As DatabaseHelper.SingerRepertoireSongSummary In If(RepertoireSongs, New List(Of DatabaseHelper.SingerRepertoireSongSummary)())
                                                           RepertoireTracks.Add(New TrackSearchResult With {
                                                               .TrackID = RepertoireSong.TrackID,
                                                               .DiscCode = RepertoireSong.DiscCode,
                                                               .MediaType = RepertoireSong.MediaType,
                                                               .Artist = RepertoireSong.Artist,
                                                               .Title = RepertoireSong.Title,
                                                               .LastKeyChange = RepertoireSong.KeyChange,
                                                               .LastTempoChange = RepertoireSong.TempoChange
                                                           })
                                                       Next
                                                       ' Unbinding first forces a fresh binding. The
                                                       ' current cell is then cleared and the scope's
                                                       ' repertoire selection reset, so no repertoire track
                                                       ' is chosen until the host clicks one.
                                                       RepertoireTrackMatchGrid.DataSource = Nothing
                                                       RepertoireTrackMatchGrid.DataSource = RepertoireTracks
                                                       RepertoireTrackMatchGrid.CurrentCell = Nothing
                                                       TrackSearchScope.ClearRepertoireSelection()
                                                       ' The count comes from the mapped list, so it always
                                                       ' matches the rows just bound.
                                                       RepertoireSearchStatusLabel.Text = $"Current Singer's Repertoire ({RepertoireTracks.Count} repertoire)"
                                                       RepertoireSearchStatusLabel.ForeColor = Color.DarkGreen
                                                   Catch ex As Exception
                                                       ' As in the songbook search, an error from a stale
                                                       ' search or after the panel is disposed is dropped;
                                                       ' otherwise the grid is unbound and the message
                                                       ' shown.
                                                       If Not TrackSearchScope.RepertoireSearch.IsCurrent(SearchTicket) OrElse TrackMatchPanel.IsDisposed Then Return
                                                       RepertoireTrackMatchGrid.DataSource = Nothing
                                                       RepertoireSearchStatusLabel.Text = "Repertoire search error: " & ex.Message
                                                   End Try
                                               End Sub
        ' Every control event of both tabs goes to the scope. The panel's Disposed event gets two
        ' handlers, one for each search.
        AddHandler SongbookSearchTimer.Tick, AddressOf TrackSearchScope.LocalSearchTimer_Tick
        AddHandler TrackMatchPanel.Disposed, AddressOf TrackSearchScope.LocalSearchDisposed
        AddHandler SongbookSearchTextBox.TextChanged, AddressOf TrackSearchScope.LocalSearchTextBox_TextChanged
        AddHandler SongbookTrackMatchGrid.MouseDown, AddressOf TrackSearchScope.LocalTrackGrid_MouseDown
        AddHandler SongbookTrackMatchGrid.SelectionChanged, AddressOf TrackSearchScope.LocalTrackGrid_SelectionChanged
        AddHandler SongbookTrackMatchGrid.CellClick, AddressOf TrackSearchScope.LocalTrackGrid_CellClick
        AddHandler RepertoireSearchTimer.Tick, AddressOf TrackSearchScope.RepertoireSearchTimer_Tick
        AddHandler TrackMatchPanel.Disposed, AddressOf TrackSearchScope.RepertoireSearchDisposed
        AddHandler RepertoireSearchTextBox.TextChanged, AddressOf TrackSearchScope.RepertoireSearchTextBox_TextChanged
        AddHandler RepertoireTrackMatchGrid.CellClick, AddressOf TrackSearchScope.RepertoireGrid_CellClick
        ' A tab switch is passed to the scope as well.
        AddHandler SongbookTabControl.SelectedIndexChanged, AddressOf TrackSearchScope.MatchTabs_SelectedIndexChanged
        ' The repertoire follows the singer chosen in the singer panel: through the selection-state
        ' object in the grid's Tag when there is one, otherwise through the grid's own selection.
        If SelectedSingerGrid IsNot Nothing Then
            ' Only one singer event is attached: the state object's Changed event when the grid's
            ' Tag holds one, otherwise the grid's SelectionChanged. A single singer change
            ' therefore reaches the repertoire search through one handler only.
            Dim ChosenSingerState As OnlineSingerSelectionState = TryCast(SelectedSingerGrid.Tag, OnlineSingerSelectionState)
            If ChosenSingerState IsNot Nothing Then
                AddHandler ChosenSingerState.Changed, AddressOf TrackSearchScope.RepertoireSearchRequested
            Else
                AddHandler SelectedSingerGrid.SelectionChanged, AddressOf TrackSearchScope.RepertoireSearchRefreshRequested
            End If
        End If
        ' Because the tabs are owner-drawn, this handler is what paints their headers and
        ' captions.
        AddHandler SongbookTabControl.DrawItem, AddressOf TrackSearchScope.MatchTabs_DrawItem
        ' Other version: switching tabs restarted both searches; the scope's tab handler above runs the repertoire search.
#If KARAPLAYER_OTHER_VERSION Then
        ' Switching tabs restarts both debounce timers, so both searches run again after the
        ' delay.
        AddHandler SongbookTabControl.SelectedIndexChanged, Sub()
                                                                TriggerSongbookSearch()
                                                                TriggerRepertoireSearch()
                                                            End Sub
#End If

        ' The tab control is the group box's only child and fills it.
        TrackMatchPanel.Controls.Add(SongbookTabControl)
        ' Both searches run once the panel has a handle, so the singer selected when the panel is
        ' shown scopes the repertoire.
        AddHandler TrackMatchPanel.HandleCreated, AddressOf TrackSearchScope.MatchForm_Shown
        Return TrackMatchPanel
    End Function

    ''' <summary>
    ''' Joins a trailing all-digit word onto the word before it. Example: best-guess text "Jo Smith
    ''' 2" splits into Jo, Smith and 2; index 0 adds Jo, index 1 is the second-to-last so it adds
    ''' Smith2 and the loop stops, giving "Jo Smith2". A blank input returns an empty string, and a
    ''' single word or a last word with any non-digit comes back unchanged. When the join happens,
    ''' runs of spaces between words become single spaces.
    ''' </summary>
    Private Function BuildOnlineRequestSingerBestGuessSearchText(ByVal SingerName As String) As String
        Dim BestGuessSearchText As String = BuildOnlineRequestBestGuessSearchText(SingerName)
        If String.IsNullOrWhiteSpace(BestGuessSearchText) Then Return ""
        Dim SearchWords As String() = BestGuessSearchText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If SearchWords.Length < 2 Then Return BestGuessSearchText
        Dim LastWord As String = SearchWords(SearchWords.Length - 1)
        Dim IsNumericTail As Boolean = True
        For CharacterIndex = 0 To LastWord.Length - 1
            If Not Char.IsDigit(LastWord(CharacterIndex)) Then
                IsNumericTail = False
                Exit For
            End If
        Next
        If Not IsNumericTail Then Return BestGuessSearchText
        Dim JoinedWords As New List(Of String)
        For WordIndex = 0 To SearchWords.Length - 1
            ' The loop stops at the second-to-last word, so the last word is never added on its
            ' own; it appears only attached to its neighbour.
            If WordIndex = SearchWords.Length - 2 Then
                JoinedWords.Add(SearchWords(WordIndex) & LastWord)
                Exit For
            End If
            JoinedWords.Add(SearchWords(WordIndex))
        Next
        Return String.Join(" ", JoinedWords)
    End Function

    ''' <summary>
    ''' Sizes the five singer-grid columns. A grid whose Tag is an OnlineSingerSelectionState gets
    ''' proportional fill columns with minimum widths and wrapping, auto-sized headers. Any other
    ''' grid gets fixed pixel widths fitted to its visible client width. A grid that is Nothing or
    ''' disposed is left alone.
    ''' </summary>
    Private Sub ApplyOnlineRequestSingerMatchGridColumnScaling(ByVal TargetGrid As DataGridView)
        If TargetGrid Is Nothing OrElse TargetGrid.IsDisposed Then Exit Sub
        Dim IsOnlineSingerSelectionGrid As Boolean = TypeOf TargetGrid.Tag Is OnlineSingerSelectionState
        If IsOnlineSingerSelectionGrid Then
            ' The three arrays are read in parallel by index, so they must keep the same length
            ' and order. Columns(name) is read without a Contains check, so every name must exist
            ' in the grid. The weights add up to 100, making each one the column's share of the
            ' width beyond the minimums.
            Dim OnlineSingerSelectionVisibleColumns As String() = New String() {"SingerID", "DisplayName", "VenueMatch", "TimesUsedAtVenue", "LastUsed"}
            Dim OnlineSingerSelectionMinimumWidths As Integer() = New Integer() {30, 90, 62, 36, 52}
            Dim OnlineSingerSelectionFillWeights As Single() = New Single() {8.0F, 44.0F, 18.0F, 10.0F, 20.0F}
            For ColumnIndex = 0 To OnlineSingerSelectionVisibleColumns.Length - 1
                Dim ThisColumn As DataGridViewColumn = TargetGrid.Columns(OnlineSingerSelectionVisibleColumns(ColumnIndex))
                ThisColumn.MinimumWidth = OnlineSingerSelectionMinimumWidths(ColumnIndex)
                ThisColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                ThisColumn.FillWeight = OnlineSingerSelectionFillWeights(ColumnIndex)
            Next
            TargetGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            TargetGrid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
            Exit Sub
        End If
        ' The fixed-width path needs a parent, and a positive client width on both grid and
        ' parent. Before layout has given them a size, the call does nothing.
        If TargetGrid Is Nothing OrElse TargetGrid.IsDisposed OrElse TargetGrid.Parent Is Nothing OrElse TargetGrid.Parent.IsDisposed Then Exit Sub
        If TargetGrid.ClientSize.Width <= 0 Then Exit Sub
        If TargetGrid.Parent.ClientSize.Width <= 0 Then Exit Sub
        Dim AvailableWidth As Integer = TargetGrid.ClientSize.Width
        ' A visible vertical scrollbar among the grid's child controls takes the system scrollbar
        ' width off the space, and 2 more pixels are held back; the result never drops below 1.
        For Each ControlItem As Control In TargetGrid.Controls
            Dim ScrollBarControl As VScrollBar = TryCast(ControlItem, VScrollBar)
            If ScrollBarControl IsNot Nothing AndAlso ScrollBarControl.Visible Then
                AvailableWidth -= SystemInformation.VerticalScrollBarWidth
                Exit For
            End If
        Next
        AvailableWidth = Math.Max(1, AvailableWidth - 2)
        ' Each column's width is the larger of a scaled minimum and a base width multiplied by
        ' ScaleFactor.
        Dim MinimumSingerIDWidth As Integer = ScaleOnlineRequestMatchDialogWidth(38, 1)
        Dim MinimumSingerWidth As Integer = ScaleOnlineRequestMatchDialogWidth(275, 1)
        Dim MinimumVenueWidth As Integer = ScaleOnlineRequestMatchDialogWidth(95, 1)
        Dim MinimumTimesWidth As Integer = ScaleOnlineRequestMatchDialogWidth(65, 1)
        Dim MinimumLastWidth As Integer = ScaleOnlineRequestMatchDialogWidth(80, 1)
        Dim SingerIDWidth As Integer = 0
        Dim SingerWidth As Integer = 0
        Dim VenueWidth As Integer = 0
        Dim TimesWidth As Integer = 0
        Dim LastWidth As Integer = 0
        Dim ScaleFactor As Double = 1.0
        ' ScaleFactor drops by 0.05 each pass until the five widths fit. Only the base part
        ' shrinks, so once every column sits at its minimum the total stops falling; if even the
        ' minimums do not fit, the loop ends after about twenty passes and the columns keep their
        ' minimum widths, totalling more than the available width.
        Do
            SingerIDWidth = Math.Max(MinimumSingerIDWidth, CInt(34 * ScaleFactor))
            SingerWidth = Math.Max(MinimumSingerWidth, CInt(150 * ScaleFactor))
            VenueWidth = Math.Max(MinimumVenueWidth, CInt(72 * ScaleFactor))
            TimesWidth = Math.Max(MinimumTimesWidth, CInt(45 * ScaleFactor))
            LastWidth = Math.Max(MinimumLastWidth, CInt(72 * ScaleFactor))
            Dim TotalWidth As Integer = SingerIDWidth + SingerWidth + VenueWidth + TimesWidth + LastWidth
            If TotalWidth <= AvailableWidth Then Exit Do
            ScaleFactor -= 0.05
        Loop While ScaleFactor > 0
        If ScaleFactor <= 0 Then ScaleFactor = 0
        ' Only a column that exists and is visible is resized, so a hidden column keeps its width.
        Dim SetColumnWidth = Sub(ColumnName As String, ColumnWidth As Integer)
                                 If TargetGrid.Columns.Contains(ColumnName) AndAlso TargetGrid.Columns(ColumnName).Visible Then TargetGrid.Columns(ColumnName).Width = ColumnWidth
                             End Sub
        SetColumnWidth("SingerID", SingerIDWidth)
        SetColumnWidth("DisplayName", SingerWidth)
        SetColumnWidth("VenueMatch", VenueWidth)
        SetColumnWidth("TimesUsedAtVenue", TimesWidth)
        SetColumnWidth("LastUsed", LastWidth)
    End Sub

    ''' <summary>
    ''' Fits the four track columns into the grid's visible width. Minimums come from a 580-pixel
    ''' reference layout of 125, 85, 200 and 170, scaled down, never up, for a narrower grid; base
    ''' widths then shrink in 0.05 steps until the sum fits. Example: client width 402 with no
    ''' scrollbar leaves 400, scale 0.69, minimums 86, 59, 138 and 117. Factor 1 gives
    ''' 86+59+150+117=412, factor 0.95 gives a title of 142 and 404, and factor 0.9 brings the title
    ''' to its minimum, 400 in all, which fits.
    ''' </summary>
    Private Sub ApplyOnlineRequestTrackMatchGridColumnScaling(ByVal TargetGrid As DataGridView)
        If TargetGrid Is Nothing OrElse TargetGrid.IsDisposed OrElse TargetGrid.Parent Is Nothing OrElse TargetGrid.Parent.IsDisposed Then Exit Sub
        If TargetGrid.ClientSize.Width <= 0 Then Exit Sub
        If TargetGrid.Parent.ClientSize.Width <= 0 Then Exit Sub
        Dim AvailableWidth As Integer = TargetGrid.ClientSize.Width
        For Each ControlItem As Control In TargetGrid.Controls
            Dim ScrollBarControl As VScrollBar = TryCast(ControlItem, VScrollBar)
            If ScrollBarControl IsNot Nothing AndAlso ScrollBarControl.Visible Then
                AvailableWidth -= SystemInformation.VerticalScrollBarWidth
                Exit For
            End If
        Next
        AvailableWidth = Math.Max(1, AvailableWidth - 2)
        Dim ReferenceTargetWidth As Integer = 580
        Dim WidthScale As Double = 1.0
        ' At 580 pixels or more the scale stays 1. The minimums then total 580 and are larger than
        ' every base width, so the columns stay at 125, 85, 200 and 170 however wide the grid is.
        If ReferenceTargetWidth > 0 Then WidthScale = Math.Min(1.0, AvailableWidth / ReferenceTargetWidth)
        Dim MinimumDiscWidth As Integer = Math.Max(1, CInt(125 * WidthScale))
        Dim MinimumMediaTypeWidth As Integer = Math.Max(1, CInt(85 * WidthScale))
        Dim MinimumTitleWidth As Integer = Math.Max(1, CInt(200 * WidthScale))
        Dim MinimumArtistWidth As Integer = Math.Max(1, CInt(170 * WidthScale))
        Dim DiscWidth As Integer = 0
        Dim MediaTypeWidth As Integer = 0
        Dim TitleWidth As Integer = 0
        Dim ArtistWidth As Integer = 0
        Dim ScaleFactor As Double = 1.0
        Do
            DiscWidth = Math.Max(MinimumDiscWidth, CInt(72 * ScaleFactor))
            MediaTypeWidth = Math.Max(MinimumMediaTypeWidth, CInt(52 * ScaleFactor))
            TitleWidth = Math.Max(MinimumTitleWidth, CInt(150 * ScaleFactor))
            ArtistWidth = Math.Max(MinimumArtistWidth, CInt(95 * ScaleFactor))
            If DiscWidth + MediaTypeWidth + TitleWidth + ArtistWidth <= AvailableWidth Then Exit Do
            ScaleFactor -= 0.05
        Loop While ScaleFactor > 0
        If ScaleFactor <= 0 Then ScaleFactor = 0
        Dim SetColumnWidth = Sub(ColumnName As String, ColumnWidth As Integer)
                                 If TargetGrid.Columns.Contains(ColumnName) AndAlso TargetGrid.Columns(ColumnName).Visible Then TargetGrid.Columns(ColumnName).Width = ColumnWidth
                             End Sub
        SetColumnWidth("DiscCode", DiscWidth)
        SetColumnWidth("MediaTypeForPresenter", MediaTypeWidth)
        SetColumnWidth("Title", TitleWidth)
        SetColumnWidth("Artist", ArtistWidth)
        ' Only a vertical scrollbar is allowed, and the horizontal offset is reset to 0 so the
        ' first column is in view. Any exception raised by that reset is ignored.
        TargetGrid.ScrollBars = ScrollBars.Vertical

        Try
            TargetGrid.HorizontalScrollingOffset = 0
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the singer grid's columns from scratch: five fixed-width text columns, each bound
    ''' to the property of the same name, with the names the scaling routine above looks up. The
    ''' header height is fixed and cells stay on one line. The Management theme's grid style is
    ''' applied last.
    ''' </summary>
    Private Sub ConfigureOnlineRequestSingerMatchGrid(ByVal TargetGrid As DataGridView)
        TargetGrid.Columns.Clear()
        TargetGrid.ColumnHeadersHeight = OnlineRequestMatchDialogGridHeaderHeight
        TargetGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        TargetGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        TargetGrid.DefaultCellStyle.Font = New Font("Arial Narrow", 11.5, FontStyle.Regular)
        TargetGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 11.5, FontStyle.Bold)
        ' Keep best-guess singer rows compact so more candidates are visible without scrolling.
        TargetGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        TargetGrid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "SingerID", .HeaderText = "ID", .DataPropertyName = "SingerID", .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "DisplayName", .HeaderText = "Singer", .DataPropertyName = "DisplayName", .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "VenueMatch", .HeaderText = "Venue", .DataPropertyName = "VenueMatch", .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "TimesUsedAtVenue", .HeaderText = "Times", .DataPropertyName = "TimesUsedAtVenue", .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
        TargetGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "LastUsed", .HeaderText = "Last", .DataPropertyName = "LastUsed", .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
        ' LastUsed cells are changed for display only. The text is tried as yyyy-MM-dd HH:mm:ss,
        ' then yyyy-MM-dd HH:mm, then any invariant-culture date, then any current-culture date,
        ' and the first parse that succeeds is shown as day/month/two-digit year in the en-GB
        ' culture. Text that fails every parse, and null or blank values, are shown unchanged.
        AddHandler TargetGrid.CellFormatting, Sub(sender As Object, e As DataGridViewCellFormattingEventArgs)
                                                  If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                                                      Dim FormattingGrid As DataGridView = TryCast(sender, DataGridView)
                                                      ' The column is identified by name, ignoring case,
                                                      ' rather than by position.
                                                      If FormattingGrid IsNot Nothing AndAlso FormattingGrid.Columns(e.ColumnIndex).Name.Equals("LastUsed", StringComparison.OrdinalIgnoreCase) AndAlso e.Value IsNot Nothing Then
                                                          Dim LastUsedText As String = Convert.ToString(e.Value).Trim
                                                          If Not String.IsNullOrWhiteSpace(LastUsedText) Then
                                                              Dim LastUsedDate As DateTime
                                                              If DateTime.TryParseExact(LastUsedText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, LastUsedDate) OrElse DateTime.TryParseExact(LastUsedText, "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, LastUsedDate) OrElse DateTime.TryParse(LastUsedText, CultureInfo.InvariantCulture, DateTimeStyles.None, LastUsedDate) OrElse DateTime.TryParse(LastUsedText, CultureInfo.CurrentCulture, DateTimeStyles.None, LastUsedDate) Then
                                                                  e.Value = LastUsedDate.ToString("dd/MM/yy", CultureInfo.GetCultureInfo("en-GB"))
                                                                  e.FormattingApplied = True
                                                              End If
                                                          End If
                                                      End If
                                                  End If
                                              End Sub
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(TargetGrid, KaraPlayerThemeArea.Management)
    End Sub

End Class

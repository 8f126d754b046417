' Builds two parts of the presenter window: a Live Layout group on the Settings tab, and the song
' search panel on the Live tab. It also stores the four Live splitter positions as proportions
' between 0.1 and 0.9 in the settings database. Song search is paged and driven by the database.
' Typing restarts a debounce timer. The tick resets the shared CurrentLiveSearch* state and calls
' LoadNextLiveSongSearchPage, which adds only tracks whose files exist in the library folder and
' then rebinds the grid. Show All, header clicks and scrolling to the last visible row all go
' through that same state and loader, and CurrentLiveSearchLoadInProgress stops a second load from
' starting while one is running.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports QRCoder
Imports WMPLib

Partial Public Class frmPresenter
    Inherits Form

    ' -------------------------------------------------------------------------
    '  LIVE SEARCH WINDOW  (Live Search tab — song-level search)
    ' -------------------------------------------------------------------------

    Private WithEvents tmrLiveSongSearchDebounce As System.Windows.Forms.Timer

#Region "Layout configuration and splitters"
    ''' <summary>
    ''' Builds the Live Layout group at most once. The built flag is set before tabSettings is
    ''' checked, so a call made while tabSettings is Nothing still counts as the build, and later
    ''' calls return early.
    ''' </summary>
    Private Sub BuildLiveLayoutSettingsPanelOnSettingsTab()
        If LiveLayoutSettingsPanelBuilt Then Return
        LiveLayoutSettingsPanelBuilt = True

        If tabSettings Is Nothing Then Return

        ' Let the whole Settings tab scroll if windows are resized to smaller sizes
        tabSettings.AutoScroll = True

        ' Create the Live Layout settings group box, then fill it with a small table that contains
        ' plain text for the explanation and the Reset Live Layout button.
        Dim grpLiveLayout As New GroupBox With {
            .Name = "grpLiveLayoutSettings",
            .Text = "Live Layout",
            .Location = New Point(8, 1000),
            .Size = New Size(GetSettingsPanelPreferredWidth(), 125),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
            .Padding = New Padding(14, 18, 14, 14),
            .Margin = New Padding(8),
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        }

        ' Create the settings table that will fill the group box.
        Dim tblLiveLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        ' The description label takes whatever width is left, and the button keeps a fixed 170 px
        ' column.
        tblLiveLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tblLiveLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
        tblLiveLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Create the descriptive label.
        Dim lblLiveLayoutDescription As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Reset the Live tab panel sizes to their default layout.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 0, 12, 0)
        }

        ' Create the reset button.
        cmdResetLiveLayout = New Button With {
            .Text = "Reset Live Layout",
            .Dock = DockStyle.Fill,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Margin = New Padding(0, 6, 0, 6)
        }
        ' The button is created inside this one-time build, so this handler is attached only once.
        AddHandler cmdResetLiveLayout.Click, AddressOf cmdResetLiveLayout_Click

        ' Put the label and button inside the group box, then add the group box to the Settings tab.
        tblLiveLayout.Controls.Add(lblLiveLayoutDescription, 0, 0)
        tblLiveLayout.Controls.Add(cmdResetLiveLayout, 1, 0)
        grpLiveLayout.Controls.Add(tblLiveLayout)
        tabSettings.Controls.Add(grpLiveLayout)
        ' Styling runs after the group is in the tab's control tree, so the style pass can reach
        ' the table, label and button as well.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpLiveLayout, KaraPlayerThemeArea.Management)
        grpLiveLayout.BringToFront()
        EnsureSettingsTabResizeHandler()
        ShiftSettingsPanelsForAudioOutput()
    End Sub

    ''' <summary>
    ''' The confirmation appears after the reset and save have finished, including when the reset
    ''' did nothing because the Live layout has not been built.
    ''' </summary>
    Private Sub cmdResetLiveLayout_Click(sender As Object, e As EventArgs)
        ' Reset the live panel sizes, then confirm what has happened.
        ResetLiveLayoutToDefaults()
        frmKaraPlayerDialog.ShowInformation(Me, "Live Layout Reset", "The Live tab layout has been reset to its default panel sizes.", "OK")
    End Sub

    ''' <summary>
    ''' What gets saved comes from the splitters' actual distances after SetSplitterProportion has
    ''' clamped them, so the stored value can differ a little from the default proportion.
    ''' </summary>
    Private Sub ResetLiveLayoutToDefaults()
        If Not LiveLayoutBuilt Then Return

        ' Put the Live splitters back to their normal default positions.
        SetSplitterProportion(splLiveMain, DefaultLiveMainProportion)
        SetSplitterProportion(splLiveTop, DefaultLiveTopProportion)
        SetSplitterProportion(splLiveBottom, DefaultLiveBottomProportion)
        SetSplitterProportion(splLiveRight, DefaultLiveRightProportion)

        ' Save the default splitter positions so they are used next time.
        SaveLiveLayoutSettings()
    End Sub

    ''' <summary>
    ''' The guard flag keeps repeated calls from attaching the handler twice, which would save each
    ''' move twice.
    ''' </summary>
    Private Sub AttachLiveSplitterEvents()
        If LiveSplitterEventsAttached Then Return
        AddHandler splLiveMain.SplitterMoved, AddressOf LiveSplitter_SplitterMoved
        AddHandler splLiveTop.SplitterMoved, AddressOf LiveSplitter_SplitterMoved
        AddHandler splLiveBottom.SplitterMoved, AddressOf LiveSplitter_SplitterMoved
        AddHandler splLiveRight.SplitterMoved, AddressOf LiveSplitter_SplitterMoved
        LiveSplitterEventsAttached = True
    End Sub

    ''' <summary>
    ''' Moves raised while LiveSplitterPositionsApplied is False are ignored, so resizing that
    ''' happens before the saved positions are applied cannot overwrite the stored proportions.
    ''' </summary>
    Private Sub LiveSplitter_SplitterMoved(sender As Object, e As SplitterEventArgs)
        If Not LiveSplitterPositionsApplied Then Return
        Dim MovedSplitter As SplitContainer = TryCast(sender, SplitContainer)
        If MovedSplitter Is Nothing Then Return
        If MovedSplitter Is splLiveMain Then
            ' These four setting keys must match the ones in SaveLiveLayoutSettings, so a key
            ' changed in one place must be changed in both.
            SaveSplitterProportion(LiveLayoutMainAudioControlsSetting, splLiveMain)
        ElseIf MovedSplitter Is splLiveTop Then
            SaveSplitterProportion(LiveLayoutTopAudioControlsSetting, splLiveTop)
        ElseIf MovedSplitter Is splLiveBottom Then
            SaveSplitterProportion("LiveLayout_Bottom", splLiveBottom)
        ElseIf MovedSplitter Is splLiveRight Then
            SaveSplitterProportion("LiveLayout_Right", splLiveRight)
        End If
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture, so a value such as "0.3500" written by
    ''' SaveSplitterProportion reads back the same whatever decimal separator the user's locale has.
    ''' A value that cannot be parsed, or lies outside 0.1 to 0.9 (for example 0.95), gives the
    ''' caller's default.
    ''' </summary>
    Private Function GetSavedSplitterProportion(SettingName As String, DefaultValue As Double) As Double
        Dim SavedValue As Double
        If Not Double.TryParse(DatabaseHelper.GetSettingValue(SettingName), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, SavedValue) Then
            Return DefaultValue
        End If
        If SavedValue < 0.1 OrElse SavedValue > 0.9 Then Return DefaultValue
        Return SavedValue
    End Function

    ''' <summary>
    ''' A Horizontal container stacks its panels vertically, so the usable length is the client
    ''' height minus the splitter bar. For example, a height of 605 with a 5 px bar gives 600, and a
    ''' proportion of 0.4 gives a distance of 240.
    ''' </summary>
    Private Sub SetSplitterProportion(Splitter As SplitContainer, Panel1Proportion As Double)
        If Splitter Is Nothing Then Return
        Dim UsableSize As Integer
        If Splitter.Orientation = Orientation.Horizontal Then
            UsableSize = Splitter.ClientSize.Height - Splitter.SplitterWidth
        Else
            UsableSize = Splitter.ClientSize.Width - Splitter.SplitterWidth
        End If
        ' Keeping 100 px on each side needs more than 200 px in total, so a container that is too
        ' small, or not yet laid out, is left as it is.
        If UsableSize <= 200 Then Return
        Dim NewDistance As Integer = Convert.ToInt32(UsableSize * Panel1Proportion)
        ' The distance is clamped so each panel keeps at least 100 px. With a usable length of
        ' 600, a proportion of 0.1 would give 60, which becomes 100, and 0.9 would give 540, which
        ' becomes 500.
        NewDistance = Math.Max(100, Math.Min(NewDistance, UsableSize - 100))
        Splitter.SplitterDistance = NewDistance
    End Sub

    Private Sub SaveLiveLayoutSettings()
        If Not LiveLayoutBuilt OrElse Not LiveSplitterPositionsApplied Then Return
        SaveSplitterProportion(LiveLayoutMainAudioControlsSetting, splLiveMain)
        SaveSplitterProportion(LiveLayoutTopAudioControlsSetting, splLiveTop)
        SaveSplitterProportion("LiveLayout_Bottom", splLiveBottom)
        SaveSplitterProportion("LiveLayout_Right", splLiveRight)
    End Sub

    ''' <summary>
    ''' Reverses SetSplitterProportion. A distance of 240 in a usable length of 600 is stored as
    ''' "0.4000", using four decimals and the invariant culture.
    ''' </summary>
    Private Sub SaveSplitterProportion(SettingName As String, Splitter As SplitContainer)
        If Splitter Is Nothing Then Return
        Dim UsableSize As Integer
        If Splitter.Orientation = Orientation.Horizontal Then
            UsableSize = Splitter.ClientSize.Height - Splitter.SplitterWidth
        Else
            UsableSize = Splitter.ClientSize.Width - Splitter.SplitterWidth
        End If
        ' Skips a collapsed or not yet sized container, so no proportion is computed from a zero
        ' or negative length.
        If UsableSize <= 0 Then Return
        Dim Proportion As Double = Splitter.SplitterDistance / UsableSize
        ' A proportion outside 0.1 to 0.9 is not written, so the last stored value stays in place.
        If Proportion < 0.1 OrElse Proportion > 0.9 Then Return
        DatabaseHelper.SaveSettingValue(SettingName, Proportion.ToString("0.0000", System.Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Any TrackSearchResult sequence is copied with ToList, so the grid binds to a snapshot. Rows
    ''' added to CurrentLiveSearchResults later only appear after another bind. Nothing and any
    ''' other value are passed through unchanged.
    ''' </summary>
    Private Sub SetLiveSearchGridDataSourceSafely(Value As Object)
        If grdLiveSearchResults Is Nothing OrElse grdLiveSearchResults.IsDisposed Then Return

        ' The scroll and header-click handlers return early while BindingUpdateInProgress is set,
        ' and EndSafeBindingUpdate in the Finally block runs even if binding throws.
        grdLiveSearchResults.BeginSafeBindingUpdate()
        Try
            Dim SearchRowsEnumerable As IEnumerable(Of TrackSearchResult) = TryCast(Value, IEnumerable(Of TrackSearchResult))
            If SearchRowsEnumerable IsNot Nothing Then
                grdLiveSearchResults.DataSource = SearchRowsEnumerable.ToList()
            Else
                grdLiveSearchResults.DataSource = Value
            End If
        Finally
            grdLiveSearchResults.EndSafeBindingUpdate()
        End Try
    End Sub
#End Region

#Region "Live layout definitions"
    ''' <summary>
    ''' Lays out an 85 px label column and a 42 px search row. Inside that row, the text box
    ''' stretches and the Show All button's column sizes to fit. The results grid fills the second
    ''' row across both columns.
    ''' </summary>
    Private Sub BuildSongSearchPanel(HostPanel As Control)

        ' Create a group box for the song search controls
        Dim grpSongSearch As New GroupBox With {
            .Text = "Song Search",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10)
        }

        ' Create a new table to contain the search tools
        Dim tblLiveSearch As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        tblLiveSearch.ColumnStyles.Clear()
        tblLiveSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 85))
        tblLiveSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tblLiveSearch.RowStyles.Clear()
        tblLiveSearch.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        tblLiveSearch.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Create a nested table in the top right that holds the search text box and the Show All button together
        Dim tblSearchBox As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0),
            .GrowStyle = TableLayoutPanelGrowStyle.FixedSize
        }
        tblSearchBox.ColumnStyles.Clear()
        tblSearchBox.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tblSearchBox.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        tblSearchBox.RowStyles.Clear()
        tblSearchBox.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Style the search label
        lblLiveSearch.Dock = DockStyle.Fill
        lblLiveSearch.AutoSize = False
        lblLiveSearch.TextAlign = ContentAlignment.MiddleLeft
        lblLiveSearch.Margin = New Padding(0)
        lblLiveSearch.Padding = New Padding(0)

        ' Style the search text box.
        txtLiveSearch.Dock = DockStyle.Fill
        txtLiveSearch.Enabled = True
        txtLiveSearch.ReadOnly = False
        txtLiveSearch.TabStop = True
        txtLiveSearch.Margin = New Padding(0)

        ' Create and style the Show All button
        cmdLiveSearchShowAll = New Button With {
            .Name = "cmdLiveSearchShowAll",
            .Text = "Show All",
            .Dock = DockStyle.None,
            .Anchor = AnchorStyles.Right,
            .AutoSize = False,
            .Height = 32,
            .Margin = New Padding(6, 0, 0, 0),
            .Tag = "Secondary"
        }

        ' Style the grid of search results
        grdLiveSearchResults.Dock = DockStyle.Fill
        grdLiveSearchResults.Margin = New Padding(0, 5, 0, 0)
        grdLiveSearchResults.Enabled = True

        ' Bind the search controls
        Try
            ' Removing both handlers before adding them keeps repeated builds from attaching them
            ' twice, which would run each search twice on every keystroke.
            RemoveHandler txtLiveSearch.TextChanged, AddressOf txtLiveSearch_TextChanged
            RemoveHandler txtLiveSearch.TextChanged, AddressOf txtLiveSearch_ShowAllModeTextChanged
        Catch
        End Try
        AddHandler txtLiveSearch.TextChanged, AddressOf txtLiveSearch_TextChanged
        AddHandler txtLiveSearch.TextChanged, AddressOf txtLiveSearch_ShowAllModeTextChanged
        ' A new Show All button is created on every call, so its Click handler is attached fresh
        ' each time.
        AddHandler cmdLiveSearchShowAll.Click, AddressOf cmdLiveSearchShowAll_Click

        ' Arrange the items
        tblSearchBox.Controls.Add(txtLiveSearch, 0, 0)
        tblSearchBox.Controls.Add(cmdLiveSearchShowAll, 1, 0)
        AddHoldFillButton(tblSearchBox)
        tblLiveSearch.Controls.Add(lblLiveSearch, 0, 0)
        tblLiveSearch.Controls.Add(tblSearchBox, 1, 0)
        tblLiveSearch.Controls.Add(grdLiveSearchResults, 0, 1)
        tblLiveSearch.SetColumnSpan(grdLiveSearchResults, 2)
        grpSongSearch.Controls.Add(tblLiveSearch)
        HostPanel.Controls.Add(grpSongSearch)
        KaraPlayerStyleHelper.ApplySecondaryButtonStyle(cmdLiveSearchShowAll, KaraPlayerThemeArea.Live)
        ' The search box table is laid out before scaling runs, so the scaling code works on the
        ' arranged controls.
        tblSearchBox.PerformLayout()
        ApplySimpleLiveSongSearchPanelScaling()
    End Sub

    ''' <summary>
    ''' Clearing the box inside RunLiveSongShowAll also raises this handler. That is why
    ''' RunLiveSongShowAll sets Show All mode back to True only after the Clear.
    ''' </summary>
    Private Sub txtLiveSearch_ShowAllModeTextChanged(sender As Object, e As EventArgs)
        ' A manual text change means the user wants a filtered search again.
        CurrentLiveSearchShowAllMode = False
    End Sub

    Private Sub cmdLiveSearchShowAll_Click(sender As Object, e As EventArgs)
        RunLiveSongShowAll()
    End Sub

    ''' <summary>
    ''' Restarts paging from catalogue offset 0 with an empty result list, then loads the first set
    ''' through the shared loader.
    ''' </summary>
    Private Sub RunLiveSongShowAll()
        ' Show all available tracks, sorted by disc code unless the user has chosen a sort column.
        ' Each scroll loads the next set.
        If tmrLiveSongSearchDebounce IsNot Nothing Then tmrLiveSongSearchDebounce.Stop()
        ' Clearing the text raises both TextChanged handlers. Between them they switch off Show
        ' All mode and stop paging, so every state change below must come after this line to take
        ' effect.
        If txtLiveSearch IsNot Nothing AndAlso txtLiveSearch.TextLength > 0 Then txtLiveSearch.Clear()
        CurrentLiveSearchShowAllMode = True
        Dim HasUserSorting As Boolean = False
        ' A saved sort column is kept only if it still exists in the grid and its header shows a
        ' glyph. Otherwise the list sorts by DiscCode ascending.
        If grdLiveSearchResults IsNot Nothing AndAlso Not grdLiveSearchResults.IsDisposed AndAlso Not String.IsNullOrWhiteSpace(CurrentLiveSearchSortColumnName) AndAlso grdLiveSearchResults.Columns.Contains(CurrentLiveSearchSortColumnName) Then
            HasUserSorting = (grdLiveSearchResults.Columns(CurrentLiveSearchSortColumnName).HeaderCell.SortGlyphDirection <> SortOrder.None)
        End If
        If Not HasUserSorting Then
            CurrentLiveSearchSortColumnName = "DiscCode"
            CurrentLiveSearchSortAscending = True
        End If
        CurrentLiveSearchText = ""
        CurrentLiveSearchCatalogueOffset = 0
        CurrentLiveSearchHasMoreResults = True
        CurrentLiveSearchResults.Clear()
        SetLiveSearchGridDataSourceSafely(Nothing)
        UpdateLiveSearchSortGlyph()
        LoadNextLiveSongSearchPage()
    End Sub

    ''' <summary>
    ''' Every keystroke stops the pending timer and starts it again, so typing "abc" quickly leads
    ''' to a single search after the pause. Fewer than two trimmed characters clear the results at
    ''' once, with no timer.
    ''' </summary>
    Private Sub txtLiveSearch_TextChanged(sender As Object, e As EventArgs)
        If tmrLiveSongSearchDebounce IsNot Nothing Then tmrLiveSongSearchDebounce.Stop()
        If txtLiveSearch Is Nothing Then Return
        Dim SearchText As String = txtLiveSearch.Text.Trim()
        ' Paging stops straight away, so a scroll before the debounced search runs cannot load
        ' further pages of the previous query.
        CurrentLiveSearchHasMoreResults = False
        CurrentLiveSearchCatalogueOffset = 0
        If SearchText.Length < 2 Then
            CurrentLiveSearchText = ""
            CurrentLiveSearchResults.Clear()
            If grdLiveSearchResults IsNot Nothing AndAlso Not grdLiveSearchResults.IsDisposed Then
                SetLiveSearchGridDataSourceSafely(Nothing)
            End If
            UpdateLiveSearchSortGlyph()
            Return
        End If
        tmrLiveSongSearchDebounce.Interval = LiveSongSearchDebounceMilliseconds
        tmrLiveSongSearchDebounce.Start()
    End Sub

    ''' <summary>
    ''' A Forms timer repeats until it is stopped, so it is stopped first and the search runs only
    ''' once per pause.
    ''' </summary>
    Private Sub tmrLiveSongSearchDebounce_Tick(sender As Object, e As EventArgs) Handles tmrLiveSongSearchDebounce.Tick
        tmrLiveSongSearchDebounce.Stop()
        RunLiveSongSearchFromSearchBox()
    End Sub

    ''' <summary>
    ''' Reads the box when the timer fires, not when the key was pressed, so the search uses the
    ''' final text. Each run starts again at offset 0 with an empty list.
    ''' </summary>
    Private Sub RunLiveSongSearchFromSearchBox()
        Dim SearchText As String = txtLiveSearch.Text.Trim()
        If SearchText.Length < 2 Then
            CurrentLiveSearchText = ""
            CurrentLiveSearchCatalogueOffset = 0
            CurrentLiveSearchHasMoreResults = False
            CurrentLiveSearchResults.Clear()
            SetLiveSearchGridDataSourceSafely(Nothing)
            UpdateLiveSearchSortGlyph()
            Return
        End If
        CurrentLiveSearchText = SearchText
        CurrentLiveSearchCatalogueOffset = 0
        CurrentLiveSearchHasMoreResults = True
        CurrentLiveSearchResults.Clear()
        SetLiveSearchGridDataSourceSafely(Nothing)
        UpdateLiveSearchSortGlyph()
        LoadNextLiveSongSearchPage()
    End Sub

    Private Sub LoadNextLiveSongSearchPage()
        ' Keep visible search results consistent. A fresh search or sort starts with
        ' the first page.  Each scroll request asks the database for the next page
        ' of tracks, then checks whether each returned track has at least one usable
        ' disc/file location in the selected library. Only tracks with an available
        ' file are displayed in the search results grid.
        If CurrentLiveSearchLoadInProgress OrElse Not CurrentLiveSearchHasMoreResults Then Return

        Dim ShowAllMode As Boolean = CurrentLiveSearchShowAllMode
        Dim ActiveSearchText As String = CurrentLiveSearchText.Trim()
        ' The query held in CurrentLiveSearchText must still match the box, ignoring case, before
        ' a page loads. In Show All mode, any typed text stops loading.
        If Not ShowAllMode AndAlso ActiveSearchText.Length < 2 Then Return

        If txtLiveSearch Is Nothing Then Return
        If ShowAllMode Then
            If txtLiveSearch.Text.Trim().Length > 0 Then Return
        ElseIf Not String.Equals(txtLiveSearch.Text.Trim(), ActiveSearchText, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim ExistingResultCount As Integer = CurrentLiveSearchResults.Count
        ' A "page" here is LiveSongSearchPageSize more playable results, not that many database
        ' rows. For example, with 50 shown and a page size of 50, loading continues until 100
        ' playable tracks are held or the catalogue runs out.
        Dim PageEndAvailableResultCount As Integer = ExistingResultCount + LiveSongSearchPageSize
        CurrentLiveSearchLoadInProgress = True

        Try
            Dim ActiveLibraryFolder As String = ""
            If txtLibraryFolder IsNot Nothing Then ActiveLibraryFolder = txtLibraryFolder.Text.Trim()

            ' Without a valid library folder no track could pass the file check, so the loop is
            ' skipped and only the results already held are bound.
            If String.IsNullOrWhiteSpace(ActiveLibraryFolder) OrElse Not Directory.Exists(ActiveLibraryFolder) Then
                CurrentLiveSearchHasMoreResults = False
            End If

            ' Several database pages may be read in one call, because tracks without files do not
            ' count towards the target.
            Do While CurrentLiveSearchHasMoreResults AndAlso CurrentLiveSearchResults.Count < PageEndAvailableResultCount
                Dim PageOfTracks As List(Of TrackSearchResult)
                If ShowAllMode Then
                    PageOfTracks = DatabaseHelper.GetAllAvailableTracksPage(CurrentLiveSearchSortColumnName, CurrentLiveSearchSortAscending, LiveSongSearchPageSize, CurrentLiveSearchCatalogueOffset)
                Else
                    PageOfTracks = DatabaseHelper.SearchAvailableTracksPage(ActiveSearchText, CurrentLiveSearchSortColumnName, CurrentLiveSearchSortAscending, LiveSongSearchPageSize, CurrentLiveSearchCatalogueOffset)
                End If
                If PageOfTracks Is Nothing OrElse PageOfTracks.Count = 0 Then
                    CurrentLiveSearchHasMoreResults = False
                    Exit Do
                End If

                Dim CatalogueTracksRead As Integer = 0
                For Each CatalogueTrack As TrackSearchResult In PageOfTracks
                    ' The offset counts every catalogue row examined, including rejected ones. If
                    ' the target is reached at the 30th row of a 50-row page, the offset advances
                    ' by 30, and the next request starts at the 31st row.
                    CurrentLiveSearchCatalogueOffset += 1
                    CatalogueTracksRead += 1

                    If CatalogueTrack IsNot Nothing AndAlso TrackHasUsableFileLocation(CatalogueTrack.TrackID, ActiveLibraryFolder) Then
                        CurrentLiveSearchResults.Add(CatalogueTrack)
                    End If

                    If CurrentLiveSearchResults.Count >= PageEndAvailableResultCount Then Exit For
                Next
                ' A short page that was read to the end means the catalogue is exhausted. If the
                ' loop left the page early, rows remain unread, so paging continues.
                If CatalogueTracksRead >= PageOfTracks.Count AndAlso PageOfTracks.Count < LiveSongSearchPageSize Then CurrentLiveSearchHasMoreResults = False
                ' Reading no rows would mean no progress, so paging stops rather than looping
                ' forever.
                If CatalogueTracksRead = 0 Then CurrentLiveSearchHasMoreResults = False
            Loop

            ' The grid position is kept only when rows are being appended. A first page binds
            ' fresh at the top.
            ApplyLiveSearchSortAndBind(ExistingResultCount > 0)
        Catch Ex As Exception
            ' An error ends paging. Rows from earlier pages stay on screen, and only a first page
            ' that failed clears the grid.
            CurrentLiveSearchHasMoreResults = False
            If ExistingResultCount = 0 Then
                CurrentLiveSearchResults.Clear()
                SetLiveSearchGridDataSourceSafely(Nothing)
            End If
            frmKaraPlayerDialog.ShowError(Me, "Track Search Error", "KaraPlayer could not load the next set of track-search results." & Environment.NewLine & Environment.NewLine & "Any results already displayed have not been changed." & Environment.NewLine & Environment.NewLine & Ex.Message, "OK")
        Finally
            ' The in-progress flag is reset in Finally, so a failed load does not block later
            ' loads.
            CurrentLiveSearchLoadInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns True at the first usable location. MP4 and zip entries need the single file at
    ''' RelativeMp3Path, and any other media type needs both the MP3 and the CDG file. A
    ''' non-positive ID, a missing folder, no locations, or any exception all give False. This makes
    ''' one database call for each candidate track.
    ''' </summary>
    Private Function TrackHasUsableFileLocation(TrackID As Integer, ActiveLibraryFolder As String) As Boolean
        If TrackID <= 0 Then Return False
        If String.IsNullOrWhiteSpace(ActiveLibraryFolder) OrElse Not Directory.Exists(ActiveLibraryFolder) Then Return False

        Try
            Dim CatalogueTrackLocations As List(Of DatabaseHelper.AvailableTrackLocation) = DatabaseHelper.GetAvailableTrackLocations(TrackID)
            If CatalogueTrackLocations Is Nothing OrElse CatalogueTrackLocations.Count = 0 Then Return False
            For Each CatalogueTrackLocation As DatabaseHelper.AvailableTrackLocation In CatalogueTrackLocations
                If CatalogueTrackLocation Is Nothing Then Continue For
                If IsMp4MediaType(CatalogueTrackLocation.MediaType) Then
                    Dim VideoAudioPath As String = Path.Combine(ActiveLibraryFolder, CatalogueTrackLocation.RelativeMp3Path)
                    If File.Exists(VideoAudioPath) Then Return True
                ElseIf IsZipMediaType(CatalogueTrackLocation.MediaType) Then
                    Dim ZipArchivePath As String = Path.Combine(ActiveLibraryFolder, CatalogueTrackLocation.RelativeMp3Path)
                    If File.Exists(ZipArchivePath) Then Return True
                Else
                    Dim DiscAudioPath As String = Path.Combine(ActiveLibraryFolder, CatalogueTrackLocation.RelativeMp3Path)
                    Dim DiscCdgPath As String = Path.Combine(ActiveLibraryFolder, CatalogueTrackLocation.RelativeCdgPath)
                    If File.Exists(DiscAudioPath) AndAlso File.Exists(DiscCdgPath) Then Return True
                End If
            Next CatalogueTrackLocation
        Catch
            Return False
        End Try

        Return False
    End Function

    Private Sub grdLiveSearchResults_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Handles clicked arrows for the song search results grid.  Clicking the
        ' same active header changes asc/desc.  Clicking a different header sorts
        ' by that header ascending first. Sorting re-reads the playable database search
        ' tracks with the active search text, so paging remains database-driven rather than sorting only the visible rows in memory.
        If grdLiveSearchResults.BindingUpdateInProgress OrElse e.ColumnIndex < 0 Then Return
        Dim SortColumn As DataGridViewColumn = grdLiveSearchResults.Columns(e.ColumnIndex)
        ' Columns marked NotSortable do nothing when clicked.
        If SortColumn.SortMode = DataGridViewColumnSortMode.NotSortable Then Return

        ' Clicking DiscCode twice gives ascending and then descending. Clicking Title afterwards
        ' starts it ascending.
        If String.Equals(CurrentLiveSearchSortColumnName, SortColumn.Name, StringComparison.OrdinalIgnoreCase) Then
            CurrentLiveSearchSortAscending = Not CurrentLiveSearchSortAscending
        Else
            CurrentLiveSearchSortColumnName = SortColumn.Name
            CurrentLiveSearchSortAscending = True
        End If
        ' Sorting restarts the query from offset 0, so the order comes from the database across
        ' all pages, not just the loaded rows. The glyph is set first: Show All keeps a sort
        ' column only while its header shows one.
        UpdateLiveSearchSortGlyph()
        If CurrentLiveSearchShowAllMode Then
            RunLiveSongShowAll()
        Else
            RunLiveSongSearchFromSearchBox()
        End If
    End Sub

    Private Sub grdLiveSearchResults_Scroll(sender As Object, e As ScrollEventArgs)
        ' Handles scrolling for the song search results grid.  Reaching the last
        ' displayed row loads the next page of available tracks, up to the end
        ' of the results.
        If grdLiveSearchResults.BindingUpdateInProgress OrElse e.ScrollOrientation <> ScrollOrientation.VerticalScroll OrElse CurrentLiveSearchLoadInProgress OrElse Not CurrentLiveSearchHasMoreResults Then Return
        If grdLiveSearchResults Is Nothing OrElse grdLiveSearchResults.IsDisposed OrElse grdLiveSearchResults.Rows.Count = 0 Then Return
        Dim FirstDisplayedRow As Integer
        ' Reading FirstDisplayedScrollingRowIndex can throw while the grid is being rebuilt, so a
        ' failure just skips this scroll event.
        Try
            FirstDisplayedRow = grdLiveSearchResults.FirstDisplayedScrollingRowIndex
        Catch
            Return
        End Try
        If FirstDisplayedRow < 0 Then Return
        Dim DisplayedRowCount As Integer = grdLiveSearchResults.DisplayedRowCount(False)
        If DisplayedRowCount <= 0 Then Return
        ' DisplayedRowCount(False) counts only fully visible rows. With the first row at 40 and 20
        ' rows visible, the last is row 59, so in a 60-row grid 59 >= 59 loads the next page.
        Dim LastDisplayedRow As Integer = FirstDisplayedRow + DisplayedRowCount - 1
        If LastDisplayedRow >= grdLiveSearchResults.Rows.Count - 1 Then LoadNextLiveSongSearchPage()
    End Sub

    ''' <summary>
    ''' Does not sort in memory; the row order is whatever the database query returned. Before
    ''' rebinding it records the top visible row and the selected TrackID, and afterwards it
    ''' restores both, because binding a new list resets them.
    ''' </summary>
    Private Sub ApplyLiveSearchSortAndBind(Optional PreserveGridPosition As Boolean = False)
        grdLiveSearchResults.BeginSafeBindingUpdate()
        Try
            Dim PreviousFirstDisplayedRowIndex As Integer = -1
            Dim PreviousSelectedTrackID As Integer = 0
            If PreserveGridPosition AndAlso grdLiveSearchResults IsNot Nothing AndAlso Not grdLiveSearchResults.IsDisposed Then
                Try
                    PreviousFirstDisplayedRowIndex = grdLiveSearchResults.FirstDisplayedScrollingRowIndex
                Catch
                    PreviousFirstDisplayedRowIndex = -1
                End Try
                If grdLiveSearchResults.CurrentRow IsNot Nothing Then
                    Dim PreviousResultRow As TrackSearchResult = TryCast(grdLiveSearchResults.CurrentRow.DataBoundItem, TrackSearchResult)
                    If PreviousResultRow IsNot Nothing Then PreviousSelectedTrackID = PreviousResultRow.TrackID
                End If
            End If

            SetLiveSearchGridDataSourceSafely(CurrentLiveSearchResults)
            UpdateLiveSearchSortGlyph()

            ' Fresh searches stop here and leave the grid at its default top position.
            If Not PreserveGridPosition Then Return
            ' The selection is found again by TrackID rather than row index, and with no match
            ' nothing is selected.
            If PreviousSelectedTrackID > 0 Then
                grdLiveSearchResults.ClearSelection()
                For Index As Integer = 0 To grdLiveSearchResults.Rows.Count - 1
                    Dim SearchResultRow As TrackSearchResult = TryCast(grdLiveSearchResults.Rows(Index).DataBoundItem, TrackSearchResult)
                    If SearchResultRow IsNot Nothing AndAlso SearchResultRow.TrackID = PreviousSelectedTrackID Then
                        grdLiveSearchResults.Rows(Index).Selected = True
                        If grdLiveSearchResults.Columns.Contains("DiscCode") Then grdLiveSearchResults.CurrentCell = grdLiveSearchResults.Rows(Index).Cells("DiscCode")
                        Exit For
                    End If
                Next Index
            End If

            ' The top row is restored after the selection, so the saved scroll position is the one
            ' that remains. The index is bounds-checked, and a setter failure is ignored.
            If PreviousFirstDisplayedRowIndex >= 0 AndAlso PreviousFirstDisplayedRowIndex < grdLiveSearchResults.Rows.Count Then
                Try
                    grdLiveSearchResults.FirstDisplayedScrollingRowIndex = PreviousFirstDisplayedRowIndex
                Catch
                End Try
            End If
        Finally
            ' Ending in Finally keeps BindingUpdateInProgress from staying set if restoring the
            ' selection or scroll position throws.
            grdLiveSearchResults.EndSafeBindingUpdate()
        End Try
    End Sub

#End Region

End Class

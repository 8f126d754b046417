' Runs the repertoire management view of the presenter form: a singer grid, a songs grid that
' depends on it, and a text report of song history. Picking a singer row fills the summary label,
' fetches that singer's track summaries into CurrentRepertoireManagementSongs and passes them
' through ApplyRepertoireManagementSongFilter. A header click on either grid toggles or replaces a
' sort column name and direction held in form fields, then rebuilds the list; the comparers and
' the glyph routines read those same fields. Sorting keys on the column Name values set when the
' grids are configured, so those names and the Select Case strings must stay in step.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Text

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Needs both a selected singer and a selected song; if either is missing it shows a warning
    ''' and stops without touching the database. Otherwise it fetches that pair's performances and
    ''' shows them as plain text in an information dialog.
    ''' </summary>
    Private Sub ShowSelectedRepertoireSongHistory()
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        If SelectedSinger Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected", "Select a singer before viewing song history.", "OK")
            Exit Sub
        End If

        Dim SelectedTrack As DatabaseHelper.SingerRepertoireTrackSummary = GetSelectedRepertoireManagementTrack()
        If SelectedTrack Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Song Selected", "Select a song before viewing song history.", "OK")
            Exit Sub
        End If

        ' The Try covers both the database fetch and the report build, so a failure in either
        ' shows one error dialog with the exception text instead of escaping to the caller.
        Try
            Dim HistoryItems As List(Of DatabaseHelper.SingerTrackPerformanceHistorySummary) = DatabaseHelper.GetSingerTrackPerformanceHistory(SelectedSinger.SingerID, SelectedTrack.TrackID)
            Dim HistoryText As String = BuildRepertoireManagementHistoryReport(SelectedSinger, SelectedTrack, HistoryItems)

            frmKaraPlayerDialog.ShowInformation(Me, "Song History", HistoryText, "OK")
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Song History Error", "The song history could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a header of singer, song, artist and disc, then a numbered block per performance. For
    ''' two items this gives "1. &lt;date&gt;", an optional venue line, an audio line and a blank
    ''' line, then the same block starting "2. ".
    ''' </summary>
    Private Function BuildRepertoireManagementHistoryReport(ByVal SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary,
                                                            ByVal SelectedTrack As DatabaseHelper.SingerRepertoireTrackSummary,
                                                            ByVal HistoryItems As List(Of DatabaseHelper.SingerTrackPerformanceHistorySummary)) As String


        Dim Report As New Text.StringBuilder

        Report.AppendLine("Singer: " & SelectedSinger.SingerNameForPresenter)
        Report.AppendLine("Song: " & SelectedTrack.Title)
        Report.AppendLine("Artist: " & SelectedTrack.Artist)
        Report.AppendLine("Disc: " & SelectedTrack.DiscCode)
        Report.AppendLine()

        ' A Nothing or empty list is not an error: the header is still printed, followed by a
        ' single sentence saying no history was found.
        If HistoryItems Is Nothing OrElse HistoryItems.Count = 0 Then
            Report.AppendLine("No detailed performance history was found for this singer and song.")
            ' TrimEnd drops the trailing line break that AppendLine leaves, so the dialog text
            ' ends on the last visible line.
            Return Report.ToString.TrimEnd
        End If

        Report.AppendLine("Performances:")
        Report.AppendLine()

        ' Numbering starts at 1, so the item at index 0 prints as "1. ".
        For Index As Integer = 0 To HistoryItems.Count - 1
            Dim HistoryItem As DatabaseHelper.SingerTrackPerformanceHistorySummary = HistoryItems(Index)

            Report.AppendLine((Index + 1).ToString & ". " & HistoryItem.PerformedDateForPresenter)

            ' The venue line is left out when the name is Nothing, empty or whitespace. The audio
            ' line below is always printed, even when its value is blank.
            If Not String.IsNullOrWhiteSpace(HistoryItem.VenueName) Then
                Report.AppendLine("   Venue: " & HistoryItem.VenueName)
            End If

            Report.AppendLine("   Audio: " & HistoryItem.Audio)
            Report.AppendLine()
        Next

        ' Each block ends with an empty AppendLine, so TrimEnd removes the blank line after the
        ' last performance.
        Return Report.ToString.TrimEnd
    End Function

    ''' <summary>
    ''' Called when the singer selection changes. It updates the summary label for the selected
    ''' singer and reloads that singer's songs grid.
    ''' </summary>
    Private Sub LoadSelectedRepertoireManagementSinger()
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        ' With no singer selected, the songs grid is cleared, so it never shows songs from an
        ' earlier selection.
        If SelectedSinger Is Nothing Then
            ClearRepertoireManagementSongs()
            Exit Sub
        End If

        If lblRepertoireManagementSelectedSinger IsNot Nothing Then
            ' The summary picks singular or plural for each count on its own. For example, 1
            ' version and 3 performances gives "<name> — 1 song, 3 performances".
            lblRepertoireManagementSelectedSinger.Text = SelectedSinger.SingerNameForPresenter & " — " &
                                                         SelectedSinger.RepertoireVersionCount.ToString &
                                                         If(SelectedSinger.RepertoireVersionCount = 1, " song, ", " songs, ") &
                                                         SelectedSinger.TotalPerformances.ToString &
                                                         If(SelectedSinger.TotalPerformances = 1, " performance", " performances")
        End If

        RefreshRepertoireManagementSongs(SelectedSinger.SingerID)
    End Sub

    ''' <summary>
    ''' Reloads the songs for one singer from the database, then hands them to the filter, which
    ''' fills the grid.
    ''' </summary>
    Private Sub RefreshRepertoireManagementSongs(ByVal SingerID As Integer)
        If grdRepertoireManagementSongs Is Nothing Then Exit Sub

        ' An ID of zero or less is treated as no singer: the grid is cleared and no query runs.
        If SingerID <= 0 Then
            ClearRepertoireManagementSongs()
            Exit Sub
        End If

        Try
            ' The full list is kept in a form field so the filter and sort can rebuild the grid
            ' from it later without another query.
            CurrentRepertoireManagementSongs = DatabaseHelper.GetSingerRepertoireTrackSummaries(SingerID)

            If txtRepertoireManagementSongFilter IsNot Nothing Then
                ' The song filter box is only usable when the singer has at least one song.
                txtRepertoireManagementSongFilter.Enabled = CurrentRepertoireManagementSongs.Count > 0
            End If

            ApplyRepertoireManagementSongFilter()
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Repertoire Management Error", "The selected singer repertoire could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try

        ' Runs after both success and a caught error, so the button states always reflect what the
        ' grid shows at the end.
        UpdateRepertoireManagementActionButtonStates()
    End Sub

    ''' <summary>
    ''' Rebuilds the singer grid columns from scratch. The Name values "SingerID",
    ''' "RepertoireVersionCount" and "TotalPerformances" are the keys
    ''' ApplyRepertoireManagementSingerSort switches on, and "DisplayName" falls to its default
    ''' case.
    ''' </summary>
    Private Sub ConfigureRepertoireManagementSingerGrid()
        grdRepertoireManagementSingers.Columns.Clear()
        ' With grid-wide auto-size off, the fixed Width values hold for each column. Only the
        ' singer name column fills the remaining space, through its own AutoSizeMode.
        grdRepertoireManagementSingers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdRepertoireManagementSingers.ColumnHeadersHeight = 42
        grdRepertoireManagementSingers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdRepertoireManagementSingers.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdRepertoireManagementSingers.DefaultCellStyle.WrapMode = DataGridViewTriState.False

        grdRepertoireManagementSingers.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        grdRepertoireManagementSingers.DefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        grdRepertoireManagementSingers.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Bold)

        ' Programmatic sort mode stops the grid from sorting on its own. Header clicks go to
        ' grdRepertoireManagementSingers_ColumnHeaderMouseClick, which re-sorts the list itself.
        Dim SingerIDColumn As New DataGridViewTextBoxColumn With {
            .Name = "SingerID",
            .DataPropertyName = "SingerID",
            .HeaderText = "ID",
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Width = 70
        }

        ' The Name "DisplayName" differs from the bound property "SingerNameForPresenter". Sort
        ' state stores the Name, which is why the comparer treats this column as its default case.
        Dim DisplayNameColumn As New DataGridViewTextBoxColumn With {
            .Name = "DisplayName",
            .HeaderText = "Singer",
            .DataPropertyName = "SingerNameForPresenter",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 180,
            .SortMode = DataGridViewColumnSortMode.Programmatic
        }

        Dim SongsColumn As New DataGridViewTextBoxColumn With {
            .Name = "RepertoireVersionCount",
            .HeaderText = "Songs",
            .DataPropertyName = "RepertoireVersionCount",
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Width = 75
        }

        Dim SungColumn As New DataGridViewTextBoxColumn With {
            .Name = "TotalPerformances",
            .HeaderText = "Sung",
            .DataPropertyName = "TotalPerformances",
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Width = 70
        }

        grdRepertoireManagementSingers.Columns.Add(SingerIDColumn)
        grdRepertoireManagementSingers.Columns.Add(DisplayNameColumn)
        grdRepertoireManagementSingers.Columns.Add(SongsColumn)
        grdRepertoireManagementSingers.Columns.Add(SungColumn)

        ' The theme style is applied only after the columns exist, so they receive it.
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdRepertoireManagementSingers, KaraPlayerThemeArea.Management)
    End Sub

    ''' <summary>
    ''' Rebuilds the songs grid columns. Columns that can be sorted use Programmatic mode and Name
    ''' values that ApplyRepertoireManagementSongSort switches on. Column widths can be resized by
    ''' the user.
    ''' </summary>
    Private Sub ConfigureRepertoireManagementSongsGrid()
        grdRepertoireManagementSongs.Columns.Clear()
        grdRepertoireManagementSongs.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdRepertoireManagementSongs.AllowUserToResizeColumns = True
        grdRepertoireManagementSongs.ColumnHeadersHeight = 42
        grdRepertoireManagementSongs.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdRepertoireManagementSongs.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdRepertoireManagementSongs.DefaultCellStyle.WrapMode = DataGridViewTriState.False

        grdRepertoireManagementSongs.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        grdRepertoireManagementSongs.DefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        grdRepertoireManagementSongs.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        grdRepertoireManagementSongs.DefaultCellStyle.Padding = New Padding(3, 0, 3, 0)

        ' These starting widths are set once here; each column also sets a MinimumWidth below
        ' which the user cannot drag it.
        Dim ArtistWidth As Integer = 220
        Dim SongWidth As Integer = 300
        Dim MediaTypeWidth As Integer = 80
        Dim DiscCodeWidth As Integer = 140
        Dim SungCountWidth As Integer = 70
        Dim LastSungWidth As Integer = 150
        Dim AudioWidth As Integer = 170

        ' The hidden TrackID column keeps the ID bound with each row without showing it.
        Dim TrackIDColumn As New DataGridViewTextBoxColumn With {
            .Name = "TrackID",
            .DataPropertyName = "TrackID",
            .Visible = False
        }

        Dim ArtistColumn As New DataGridViewTextBoxColumn With {
            .Name = "Artist",
            .HeaderText = "Artist",
            .DataPropertyName = "Artist",
            .Width = ArtistWidth,
            .MinimumWidth = 150,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Resizable = DataGridViewTriState.True
        }

        Dim SongColumn As New DataGridViewTextBoxColumn With {
            .Name = "Title",
            .HeaderText = "Song",
            .DataPropertyName = "Title",
            .Width = SongWidth,
            .MinimumWidth = 180,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Resizable = DataGridViewTriState.True
        }

        ' Type and Disc are marked NotSortable, so the songs header-click handler ignores clicks
        ' on them.
        Dim MediaTypeColumn As New DataGridViewTextBoxColumn With {
            .Name = "MediaTypeForPresenter",
            .HeaderText = "Type",
            .DataPropertyName = "MediaTypeForPresenter",
            .Width = MediaTypeWidth,
            .MinimumWidth = 65,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.NotSortable,
            .Resizable = DataGridViewTriState.True
        }

        Dim DiscCodeColumn As New DataGridViewTextBoxColumn With {
            .Name = "DiscCode",
            .HeaderText = "Disc",
            .DataPropertyName = "DiscCode",
            .Width = DiscCodeWidth,
            .MinimumWidth = 95,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.NotSortable,
            .Resizable = DataGridViewTriState.True
        }

        Dim SungCountColumn As New DataGridViewTextBoxColumn With {
            .Name = "TimesSung",
            .HeaderText = "Times",
            .DataPropertyName = "TimesSung",
            .Width = SungCountWidth,
            .MinimumWidth = 60,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Resizable = DataGridViewTriState.True
        }

        Dim LastSungColumn As New DataGridViewTextBoxColumn With {
            .Name = "LastSungForPresenter",
            .HeaderText = "Last Sung",
            .DataPropertyName = "LastSungForPresenter",
            .Width = LastSungWidth,
            .MinimumWidth = 120,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Resizable = DataGridViewTriState.True
        }

        ' Audio leaves SortMode at its default rather than Programmatic, so a click on its header
        ' never reaches the custom sort.
        Dim AudioColumn As New DataGridViewTextBoxColumn With {
            .Name = "Audio",
            .HeaderText = "Audio",
            .DataPropertyName = "Audio",
            .Width = AudioWidth,
            .MinimumWidth = 130,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Resizable = DataGridViewTriState.True
        }

        ' The order of the Add calls sets the on-screen order: Disc, Type, Song, Artist, Times,
        ' Last Sung, Audio. It does not follow the order the columns are declared in.
        grdRepertoireManagementSongs.Columns.Add(TrackIDColumn)
        grdRepertoireManagementSongs.Columns.Add(DiscCodeColumn)
        grdRepertoireManagementSongs.Columns.Add(MediaTypeColumn)
        grdRepertoireManagementSongs.Columns.Add(SongColumn)
        grdRepertoireManagementSongs.Columns.Add(ArtistColumn)
        grdRepertoireManagementSongs.Columns.Add(SungCountColumn)
        grdRepertoireManagementSongs.Columns.Add(LastSungColumn)
        grdRepertoireManagementSongs.Columns.Add(AudioColumn)

        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdRepertoireManagementSongs, KaraPlayerThemeArea.Management)
    End Sub

    ''' <summary>
    ''' Every keystroke in the search box rebuilds the singer list. It passes 0, whereas the
    ''' header-click handler passes the current singer's ID.
    ''' </summary>
    Private Sub txtRepertoireManagementSingerSearch_TextChanged(sender As Object, e As EventArgs)
        RefreshRepertoireManagementSingerList(0)
    End Sub

    Private Sub grdRepertoireManagementSingers_ColumnHeaderMouseClick(sender As Object,
                                                                  e As DataGridViewCellMouseEventArgs)
        ' Clicks outside the column range, such as on the row header area, are ignored.
        If e.ColumnIndex < 0 OrElse e.ColumnIndex >= grdRepertoireManagementSingers.Columns.Count Then Exit Sub

        Dim ClickedColumn As DataGridViewColumn = grdRepertoireManagementSingers.Columns(e.ColumnIndex)
        ' This check only rejects NotSortable columns, while the songs handler requires
        ' Programmatic. Every singer column is Programmatic, so the two currently behave the same.
        If ClickedColumn.SortMode = DataGridViewColumnSortMode.NotSortable Then Exit Sub

        ' The selected singer's ID is captured before the list is rebuilt and passed to the
        ' refresh. With no selection, 0 is passed.
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        Dim SelectedSingerID As Integer = If(SelectedSinger Is Nothing, 0, SelectedSinger.SingerID)

        ' Clicking the current sort column flips the direction, and clicking a different one
        ' starts Ascending. For example, two clicks on "Songs" give ascending, then descending.
        ' Names are matched without regard to case.
        If String.Equals(RepertoireManagementSingerSortColumnName, ClickedColumn.Name, StringComparison.OrdinalIgnoreCase) Then
            RepertoireManagementSingerSortDirection = If(RepertoireManagementSingerSortDirection = ListSortDirection.Ascending,
                                                     ListSortDirection.Descending,
                                                     ListSortDirection.Ascending)
        Else
            RepertoireManagementSingerSortColumnName = ClickedColumn.Name
            RepertoireManagementSingerSortDirection = ListSortDirection.Ascending
        End If

        RefreshRepertoireManagementSingerList(SelectedSingerID)
    End Sub

    ''' <summary>
    ''' Same toggle logic as the singer grid, but it only proceeds for columns with Programmatic
    ''' sort mode.
    ''' </summary>
    Private Sub grdRepertoireManagementSongs_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.ColumnIndex < 0 OrElse e.ColumnIndex >= grdRepertoireManagementSongs.Columns.Count Then Exit Sub

        Dim ClickedColumn As DataGridViewColumn = grdRepertoireManagementSongs.Columns(e.ColumnIndex)
        If ClickedColumn.SortMode <> DataGridViewColumnSortMode.Programmatic Then Exit Sub

        If String.Equals(RepertoireManagementSongSortColumnName, ClickedColumn.Name, StringComparison.OrdinalIgnoreCase) Then
            RepertoireManagementSongSortDirection = If(RepertoireManagementSongSortDirection = ListSortDirection.Ascending,
                                                   ListSortDirection.Descending,
                                                   ListSortDirection.Ascending)
        Else
            RepertoireManagementSongSortColumnName = ClickedColumn.Name
            RepertoireManagementSongSortDirection = ListSortDirection.Ascending
        End If

        ' Re-sorting goes back through the filter over the stored list, with no new database
        ' query.
        ApplyRepertoireManagementSongFilter()
    End Sub

    ''' <summary>
    ''' Sorts the given list in place using the current song sort fields. Nothing or a list of one
    ''' item or fewer is left as it is.
    ''' </summary>
    Private Sub ApplyRepertoireManagementSongSort(ByVal SongResults As List(Of DatabaseHelper.SingerRepertoireTrackSummary))
        If SongResults Is Nothing OrElse SongResults.Count <= 1 Then Exit Sub

        SongResults.Sort(Function(LeftSong As DatabaseHelper.SingerRepertoireTrackSummary,
                            RightSong As DatabaseHelper.SingerRepertoireTrackSummary) As Integer
                             Dim SortResult As Integer
                             ' The keys are column Name values. "Title" and any name not listed,
                             ' including an empty one, fall through to the title comparison.
                             Select Case RepertoireManagementSongSortColumnName
                                 Case "Artist"
                                     SortResult = StringComparer.CurrentCultureIgnoreCase.Compare(If(LeftSong.Artist, ""), If(RightSong.Artist, ""))
                                 Case "TimesSung"
                                     SortResult = LeftSong.TimesSung.CompareTo(RightSong.TimesSung)
                                 Case "LastSungForPresenter"
                                     ' Last Sung compares the raw LastSung strings character by
                                     ' character, not as dates, so the order is only by date if
                                     ' that text happens to sort that way. Nothing is treated as
                                     ' an empty string.
                                     SortResult = StringComparer.OrdinalIgnoreCase.Compare(If(LeftSong.LastSung, ""), If(RightSong.LastSung, ""))
                                 Case Else
                                     SortResult = StringComparer.CurrentCultureIgnoreCase.Compare(If(LeftSong.Title, ""), If(RightSong.Title, ""))
                             End Select

                             ' The direction is flipped before the tie-break, so equal entries are
                             ' always ordered by ascending TrackID. For example, two songs both
                             ' sung 3 times with IDs 5 and 9 list 5 first in either direction,
                             ' which keeps the order stable across re-sorts.
                             If RepertoireManagementSongSortDirection = ListSortDirection.Descending Then SortResult = -SortResult
                             If SortResult = 0 Then SortResult = LeftSong.TrackID.CompareTo(RightSong.TrackID)

                             Return SortResult
                         End Function)
    End Sub

    ''' <summary>
    ''' All glyphs are cleared first, so only the active sort column shows an arrow.
    ''' </summary>
    Private Sub UpdateRepertoireManagementSongSortGlyph()
        For Each GridColumn As DataGridViewColumn In grdRepertoireManagementSongs.Columns
            GridColumn.HeaderCell.SortGlyphDirection = Windows.Forms.SortOrder.None
        Next

        ' Contains guards against a sort name that matches no column, such as a name whose column
        ' the user cannot click, leaving every glyph cleared.
        If grdRepertoireManagementSongs.Columns.Contains(RepertoireManagementSongSortColumnName) Then
            grdRepertoireManagementSongs.Columns(RepertoireManagementSongSortColumnName).HeaderCell.SortGlyphDirection =
            If(RepertoireManagementSongSortDirection = ListSortDirection.Ascending, SortOrder.Ascending, SortOrder.Descending)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the song sort: sort in place by the current singer column, flip for
    ''' descending, then break ties by SingerID.
    ''' </summary>
    Private Sub ApplyRepertoireManagementSingerSort(ByVal SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary))
        If SingerResults Is Nothing OrElse SingerResults.Count <= 1 Then Exit Sub

        SingerResults.Sort(Function(LeftSinger As DatabaseHelper.SingerRepertoireSingerSummary,
                               RightSinger As DatabaseHelper.SingerRepertoireSingerSummary) As Integer
                               Dim SortResult As Integer
                               Select Case RepertoireManagementSingerSortColumnName
                                   Case "SingerID"
                                       SortResult = LeftSinger.SingerID.CompareTo(RightSinger.SingerID)
                                   Case "RepertoireVersionCount"
                                       SortResult = LeftSinger.RepertoireVersionCount.CompareTo(RightSinger.RepertoireVersionCount)
                                   Case "TotalPerformances"
                                       SortResult = LeftSinger.TotalPerformances.CompareTo(RightSinger.TotalPerformances)
                                   Case Else ' DisplayName
                                       SortResult = StringComparer.CurrentCultureIgnoreCase.Compare(
                                            If(LeftSinger.SingerNameForPresenter, ""),
                                            If(RightSinger.SingerNameForPresenter, ""))
                               End Select

                               ' The flip comes before the ID tie-break, so singers with equal
                               ' values keep ascending ID order in both directions.
                               If RepertoireManagementSingerSortDirection = ListSortDirection.Descending Then
                                   SortResult = -SortResult
                               End If

                               If SortResult = 0 Then
                                   SortResult = LeftSinger.SingerID.CompareTo(RightSinger.SingerID)
                               End If

                               Return SortResult
                           End Function)
    End Sub

    ''' <summary>
    ''' Mirrors the singer sort fields onto the header arrows, with one arrow at most.
    ''' </summary>
    Private Sub UpdateRepertoireManagementSingerSortGlyph()
        For Each GridColumn As DataGridViewColumn In grdRepertoireManagementSingers.Columns
            GridColumn.HeaderCell.SortGlyphDirection = Windows.Forms.SortOrder.None
        Next

        If grdRepertoireManagementSingers.Columns.Contains(RepertoireManagementSingerSortColumnName) Then
            grdRepertoireManagementSingers.Columns(RepertoireManagementSingerSortColumnName).HeaderCell.SortGlyphDirection =
                If(RepertoireManagementSingerSortDirection = ListSortDirection.Ascending,
                   Windows.Forms.SortOrder.Ascending,
                   Windows.Forms.SortOrder.Descending)
        End If
    End Sub

    ''' <summary>
    ''' While IgnoreRepertoireManagementSingerSelectionChanged is set, selection changes do nothing,
    ''' so changes to the rows made in code do not reload songs.
    ''' </summary>
    Private Sub grdRepertoireManagementSingers_SelectionChanged(sender As Object, e As EventArgs)
        If IgnoreRepertoireManagementSingerSelectionChanged Then Exit Sub

        If lblRepertoireManagementStatus IsNot Nothing Then
            ' Any previous status message is cleared when the user moves to another singer.
            lblRepertoireManagementStatus.Text = ""
        End If

        LoadSelectedRepertoireManagementSinger()
    End Sub

    ''' <summary>
    ''' Returns the singer bound to the first selected row. It returns Nothing if the grid is
    ''' missing or nothing is selected, and TryCast also gives Nothing when the row's bound item is
    ''' not a singer summary.
    ''' </summary>
    Private Function GetSelectedRepertoireManagementSinger() As DatabaseHelper.SingerRepertoireSingerSummary
        If grdRepertoireManagementSingers Is Nothing Then Return Nothing
        If grdRepertoireManagementSingers.SelectedRows.Count = 0 Then Return Nothing

        Return TryCast(grdRepertoireManagementSingers.SelectedRows(0).DataBoundItem, DatabaseHelper.SingerRepertoireSingerSummary)
    End Function

#Region "Fill Music Settings Actions"

#End Region


End Class

' Manages the Live Fill Queue, the ordered list of fill-music tracks held in
' CurrentFillMusicQueue, and the ways a presenter edits it: dragging or adding songs from the
' library folder grid, reordering by drag or by step moves, shuffling, removing, and saving the
' queue as a named saved playlist. Most changes follow the same sequence: change the in-memory
' list, renumber SortOrder to match list position, persist, refresh the grid, reselect a track by
' ID, then recompute NextFillMusicPath and update the editor and status displays. The library-grid
' mouse handlers share a drag start point, a snapshot list and a handled flag, so a multi-row
' selection survives the grid's own mouse-down processing. Queue entries are matched by
' FillMusicTrackID throughout, and both add paths skip any track whose positive ID is already
' queued.
Imports System.Data.Common
Imports System.Text.RegularExpressions

Imports KaraPlayer.DatabaseHelper

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

#Region "Fill Music System"

    ' Random number generator used for optional shuffle/automix fill-music selection.

    ' Live Fill Queue filter, grid, playlist queue model, and drag state.

    ' Current working Live Fill Queue model.

#End Region

    ' Tracks the known current show so the UI can detect and handle show-changed refreshes.

    ' Inserts the library songs from the selected FolderTracks immediately into the Live Fill Queue.
    Private Sub InsertFillMusicFolderTracksIntoLiveQueue(ByVal FolderTracks As List(Of FillMusicTrackSummary), ByVal TargetInsertIndex As Integer)

        ' Called from the drop handler with the dragged library list. A null or empty list changes
        ' nothing and shows no dialog.
        If FolderTracks Is Nothing OrElse FolderTracks.Count = 0 Then
            Return
        End If

        ' Clamp the drop position to the range 0 to Count so Insert cannot throw. For a
        ' three-track queue, a target of 7 becomes 3, which appends at the end.
        If TargetInsertIndex < 0 Then
            TargetInsertIndex = 0
        End If

        If TargetInsertIndex > CurrentFillMusicQueue.Count Then
            TargetInsertIndex = CurrentFillMusicQueue.Count
        End If

        ' RequestedCount counts only non-null entries, so the partial-add message compares added
        ' songs against songs actually offered.
        Dim AddedCount As Integer = 0
        Dim DuplicateCount As Integer = 0
        Dim LastAddedTrackID As Integer = 0
        Dim RequestedCount As Integer = 0

        For Counter As Integer = 0 To FolderTracks.Count - 1

            Dim LibraryTrack As FillMusicTrackSummary = FolderTracks(Counter)

            If LibraryTrack IsNot Nothing Then

                RequestedCount += 1

                ' Skips tracks already queued by ID, including ones inserted earlier in this same
                ' loop, so a list that holds the same track twice inserts it once.
                If CurrentFillMusicQueueContainsTrack(LibraryTrack.FillMusicTrackID) = True Then

                    DuplicateCount += 1
                    Continue For

                End If

                ' A FillMusicPlaylistTrackID of 0 marks a new row. The SortOrder set here is
                ' provisional, since RenumberCurrentFillMusicQueue rewrites every SortOrder from
                ' list position below.
                CurrentFillMusicQueue.Insert(TargetInsertIndex, New FillMusicPlaylistTrackSummary With {
                .FillMusicPlaylistTrackID = 0,
                .FillMusicPlaylistID = CurrentFillMusicPlaylistID,
                .FillMusicTrackID = LibraryTrack.FillMusicTrackID,
                .SortOrder = TargetInsertIndex + 1,
                .FilePath = LibraryTrack.FilePath,
                .FileName = LibraryTrack.FileName,
                .Artist = LibraryTrack.Artist,
                .Title = LibraryTrack.Title,
                .DurationSeconds = LibraryTrack.DurationSeconds
            })

                LastAddedTrackID = LibraryTrack.FillMusicTrackID
                AddedCount += 1
                ' Advancing the index keeps dropped songs in their dragged order. Dropping A, B
                ' and C at index 1 puts A at 1, B at 2 and C at 3, and pushes the old row 1 to
                ' index 4.
                TargetInsertIndex += 1

            End If

        Next

        ' When nothing was inserted, the queue is left untouched: it is not renumbered or
        ' persisted. The dialog appears only if duplicates were the reason.
        If AddedCount = 0 Then

            If DuplicateCount > 0 Then

                frmKaraPlayerDialog.ShowInformation(Me,
                                                    "Songs Already In Live Fill Queue",
                                                    "The selected song" & If(DuplicateCount = 1, " is", "s are") & " already in the Live Fill Queue.",
                                                    "OK")

            End If

            Return

        End If

        ' Renumber before persisting so stored SortOrder values match the new positions. Refresh
        ' the grid before selecting, because selection looks up rows in the grid.
        RenumberCurrentFillMusicQueue()
        PersistCurrentFillMusicQueue()
        RefreshFillMusicCurrentPlaylist()

        If LastAddedTrackID > 0 Then
            SelectCurrentFillMusicQueueTrack(LastAddedTrackID)
        End If

        ' The inserted songs may now sit ahead of the previously next track, so the next path is
        ' recomputed before auto-start is armed.
        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()
        ArmFillMusicAutoStartForCurrentQueueIfNeeded()

        ' Partial success is reported with counts. For example, 5 songs offered with 2 already
        ' queued reports Only 3 of 5.
        If DuplicateCount > 0 Then

            frmKaraPlayerDialog.ShowInformation(Me,
                                                "Some Songs Already In Live Fill Queue",
                                                "Only " & AddedCount.ToString() & " of " & RequestedCount.ToString() & " selected songs were added." & Environment.NewLine & Environment.NewLine &
                                                "Some of the selected songs are already in the Live Fill Queue.",
                                                "OK")

        End If

        UpdateFillMusicPlaylistEditorButtonStates()
        UpdateLiveFillMusicStatus()

    End Sub


    Private Sub grdFillMusicFolderTracks_MouseDown(sender As Object, e As MouseEventArgs)
        ' Record the left-mouse start point so we can detect whether the user has begun
        ' a deliberate drag gesture for a library folder-track selection.
        FillMusicFolderTracksDragStartPoint = New Point(e.X, e.Y)

        ' Any non-left press discards the previous snapshot and flag, so a later left drag cannot
        ' reuse stale items.
        If e.Button <> Windows.Forms.MouseButtons.Left Then

            FillMusicFolderTracksDragItems.Clear()
            FillMusicFolderTracksCellMouseDownHandledDragSnapshot = False
            Return

        End If

        ' Current DataGridView rows raise CellMouseDown before the grid-level MouseDown.
        ' If CellMouseDown already built the drag snapshot, do not overwrite it here.
        If FillMusicFolderTracksCellMouseDownHandledDragSnapshot = False Then

            FillMusicFolderTracksDragItems = GetSelectedFillMusicFolderTrackItemsForDrag()

        End If

    End Sub


    Private Sub grdFillMusicFolderTracks_MouseMove(sender As Object, e As MouseEventArgs)
        ' Start a drag/drop operation only after the pointer moves beyond the drag threshold.
        If e.Button <> Windows.Forms.MouseButtons.Left OrElse grdFillMusicFolderTracks Is Nothing Then
            Return
        End If

        ' The rectangle is centred on the press point and sized by the system drag size. With a 4
        ' by 4 drag size and a press at (100,100), it covers x 98 to 101, so moving to x 102
        ' starts the drag.
        Dim DragThreshold As Rectangle = New Rectangle(
            FillMusicFolderTracksDragStartPoint.X - (SystemInformation.DragSize.Width \ 2),
            FillMusicFolderTracksDragStartPoint.Y - (SystemInformation.DragSize.Height \ 2),
            SystemInformation.DragSize.Width,
            SystemInformation.DragSize.Height)

        If DragThreshold.Contains(e.Location) = True Then
            Return
        End If

        Dim SelectedFolderTracks As List(Of FillMusicTrackSummary)

        ' Prefer the mouse-down snapshot, copied so that clearing the shared list in Finally does
        ' not empty the list being dragged. Fall back to the current selection if no snapshot
        ' exists.
        If FillMusicFolderTracksDragItems IsNot Nothing AndAlso FillMusicFolderTracksDragItems.Count > 0 Then
            SelectedFolderTracks = New List(Of FillMusicTrackSummary)(FillMusicFolderTracksDragItems)
        Else
            SelectedFolderTracks = GetSelectedFillMusicFolderTrackItemsForDrag()
        End If

        If SelectedFolderTracks Is Nothing OrElse SelectedFolderTracks.Count = 0 Then
            Return
        End If

        Try
            ' DoDragDrop does not return until the drag ends, so the Finally runs after the drop
            ' handler. The Copy effect matches what the queue grid's DragOver grants for library
            ' lists.
            grdFillMusicFolderTracks.DoDragDrop(SelectedFolderTracks, DragDropEffects.Copy)
        Finally
            ' Reset the snapshot and flag so the next press starts fresh, whether the drop
            ' succeeded, was cancelled or threw.
            FillMusicFolderTracksDragItems.Clear()
            FillMusicFolderTracksCellMouseDownHandledDragSnapshot = False
        End Try


    End Sub


    Private Sub grdFillMusicFolderTracks_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Capture the current selection at the cell mouse-down phase so a potential drag
        ' operation can identify which folder tracks are being selected.
        FillMusicFolderTracksCellMouseDownHandledDragSnapshot = False
        ' Both are reset first, so every early return below leaves no snapshot. The grid-level
        ' MouseDown then rebuilds one from the selection while the flag is still False.
        FillMusicFolderTracksDragItems.Clear()

        If e.Button <> Windows.Forms.MouseButtons.Left OrElse grdFillMusicFolderTracks Is Nothing Then
            Return
        End If

        ' A negative row index is a header click, which builds no drag snapshot.
        If e.RowIndex < 0 Then
            Return
        End If

        Dim ClickedRow As DataGridViewRow
        Dim ClickedFolderTrack As FillMusicTrackSummary

        ClickedRow = grdFillMusicFolderTracks.Rows(e.RowIndex)

        If ClickedRow Is Nothing Then
            Return
        End If

        ClickedFolderTrack = TryCast(ClickedRow.DataBoundItem, FillMusicTrackSummary)

        If ClickedFolderTrack Is Nothing Then
            Return
        End If

        ' Pressing on one row of an existing multi-selection drags the whole selection. Pressing
        ' anywhere else drags only the clicked track, the single row the grid is about to select.
        If ClickedRow.Selected = True AndAlso grdFillMusicFolderTracks.SelectedRows.Count > 1 Then

            ' Multi-row source selections can collapse when the grid processes the mouse-down.
            ' Snapshot the whole selected set now, but only arm the drag on MouseMove after
            ' the normal WinForms row-selection work has had a chance to complete.
            FillMusicFolderTracksDragItems = GetSelectedFillMusicFolderTrackItemsForDrag()
            FillMusicFolderTracksCellMouseDownHandledDragSnapshot = True

            ' A separate copy is captured for the deferred restore, because the shared snapshot
            ' list is cleared when a drag ends and could be empty by the time the posted call
            ' runs.
            Dim SelectedTracksDuringMouseDown As List(Of FillMusicTrackSummary) = New List(Of FillMusicTrackSummary)(FillMusicFolderTracksDragItems)

            Try
                ' Restore visually only. Do not arm drag yet.
                grdFillMusicFolderTracks.BeginInvoke(New Action(
                                           Sub()
                                               RestoreFillMusicFolderTrackGridSelection(SelectedTracksDuringMouseDown)
                                           End Sub))
            Catch
            End Try

        Else

            FillMusicFolderTracksDragItems.Add(ClickedFolderTrack)
            FillMusicFolderTracksCellMouseDownHandledDragSnapshot = True

        End If

    End Sub


    ''' <summary>
    ''' Linear search by track ID that ignores null entries. A null list contains nothing.
    ''' </summary>
    Private Function FillMusicTrackListContainsTrack(ByVal TrackList As List(Of FillMusicTrackSummary), ByVal FillMusicTrackID As Integer) As Boolean

        Dim Counter As Integer

        If TrackList Is Nothing Then
            Return False
        End If

        For Counter = 0 To TrackList.Count - 1

            If TrackList(Counter) IsNot Nothing AndAlso TrackList(Counter).FillMusicTrackID = FillMusicTrackID Then
                Return True
            End If

        Next

        Return False

    End Function


    ''' <summary>
    ''' Clears the grid selection, then reselects exactly the rows whose bound track ID appears in
    ''' TracksToSelect. Each row is checked against the whole list, so cost grows with rows times
    ''' selected tracks. Errors from the grid are swallowed, and a failed restore leaves whatever
    ''' selection exists.
    ''' </summary>
    Private Sub RestoreFillMusicFolderTrackGridSelection(ByVal TracksToSelect As List(Of FillMusicTrackSummary))

        Dim Counter As Integer
        Dim FolderTrack As FillMusicTrackSummary

        If grdFillMusicFolderTracks Is Nothing OrElse TracksToSelect Is Nothing OrElse TracksToSelect.Count = 0 Then
            Return
        End If

        Try
            grdFillMusicFolderTracks.ClearSelection()

            For Counter = 0 To grdFillMusicFolderTracks.Rows.Count - 1

                FolderTrack = TryCast(grdFillMusicFolderTracks.Rows(Counter).DataBoundItem, FillMusicTrackSummary)

                If FolderTrack IsNot Nothing AndAlso FillMusicTrackListContainsTrack(TracksToSelect, FolderTrack.FillMusicTrackID) = True Then
                    grdFillMusicFolderTracks.Rows(Counter).Selected = True
                End If

            Next
        Catch
        End Try

    End Sub


    Private Sub cmdFillMusicClearPlaylist_Click(sender As Object, e As EventArgs)

        ClearCurrentFillMusicQueue()

    End Sub


    ''' <summary>
    ''' Only the start point is stored here. Unlike the library grid, the queue grid reads its drag
    ''' item at move time.
    ''' </summary>
    Private Sub grdFillMusicCurrentPlaylist_MouseDown(sender As Object, e As MouseEventArgs)

        FillMusicQueueDragStartPoint = New Point(e.X, e.Y)

    End Sub


    ''' <summary>
    ''' Starts a Move drag of one queue item once the pointer leaves the drag rectangle, as in the
    ''' library grid. Only the first entry of SelectedRows is dragged, even when several rows are
    ''' selected.
    ''' </summary>
    Private Sub grdFillMusicCurrentPlaylist_MouseMove(sender As Object, e As MouseEventArgs)

        Dim SelectedQueueItem As FillMusicPlaylistTrackSummary
        Dim DragThreshold As Rectangle

        If e.Button <> Windows.Forms.MouseButtons.Left Then
            Return
        End If

        ' No reordering drag starts while a filter is active. The grid then shows only matching
        ' rows, so a row position would not equal a queue index.
        If IsLiveFillQueueFilterActive() = True Then
            Return
        End If

        If grdFillMusicCurrentPlaylist Is Nothing Then
            Return
        End If

        If grdFillMusicCurrentPlaylist.SelectedRows.Count = 0 Then
            Return
        End If

        DragThreshold = New Rectangle(
        FillMusicQueueDragStartPoint.X - (SystemInformation.DragSize.Width \ 2),
        FillMusicQueueDragStartPoint.Y - (SystemInformation.DragSize.Height \ 2),
        SystemInformation.DragSize.Width,
        SystemInformation.DragSize.Height)

        If DragThreshold.Contains(e.Location) = True Then
            Return
        End If

        SelectedQueueItem = GetSelectedCurrentFillMusicQueueItem()

        If SelectedQueueItem Is Nothing Then
            Return
        End If

        grdFillMusicCurrentPlaylist.DoDragDrop(SelectedQueueItem, DragDropEffects.Move)

    End Sub

    ''' <summary>
    ''' Runs repeatedly during a drag over the queue grid. It decides the allowed effect and moves
    ''' the insertion indicator to the row position under the pointer.
    ''' </summary>
    Private Sub grdFillMusicCurrentPlaylist_DragOver(sender As Object, e As DragEventArgs)

        Dim ClientPoint As Point
        Dim HasLibrarySongList As Boolean
        Dim HasSavedPlaylistItem As Boolean
        Dim InsertIndex As Integer

        If IsLiveFillQueueFilterActive() = True Then

            e.Effect = DragDropEffects.None
            SetFillMusicQueueDragInsertIndex(-1)
            Return

        End If

        If e.Data Is Nothing Then

            e.Effect = DragDropEffects.None
            SetFillMusicQueueDragInsertIndex(-1)
            Return

        End If

        ' Two payload types are accepted: a single queue item from this grid, which is a reorder,
        ' and a list of library tracks from the folder grid, which is an insert. Any other data is
        ' refused and clears the indicator.
        HasSavedPlaylistItem = e.Data.GetDataPresent(GetType(FillMusicPlaylistTrackSummary))
        HasLibrarySongList = e.Data.GetDataPresent(GetType(List(Of FillMusicTrackSummary)))

        If HasSavedPlaylistItem = False AndAlso HasLibrarySongList = False Then

            e.Effect = DragDropEffects.None
            SetFillMusicQueueDragInsertIndex(-1)
            Return

        End If

        ' Drag event coordinates are in screen space, so they are converted to grid client
        ' coordinates before the row position is found.
        ClientPoint = grdFillMusicCurrentPlaylist.PointToClient(New Point(e.X, e.Y))

        InsertIndex = GetFillMusicQueueInsertIndexFromClientPoint(ClientPoint)
        SetFillMusicQueueDragInsertIndex(InsertIndex)

        ' A library list wins when both types are present. This matches the drop handler, which
        ' also tests for the library list first.
        If HasLibrarySongList Then

            e.Effect = DragDropEffects.Copy
            Return

        End If

        e.Effect = DragDropEffects.Move

    End Sub

    ''' <summary>
    ''' Hides the insertion indicator when the pointer leaves the grid without dropping.
    ''' </summary>
    Private Sub grdFillMusicCurrentPlaylist_DragLeave(sender As Object, e As EventArgs)

        SetFillMusicQueueDragInsertIndex(-1)

    End Sub


    ''' <summary>
    ''' Completes a drop onto the queue grid. It either inserts library songs or moves an existing
    ''' queue item to the position last shown by DragOver.
    ''' </summary>
    Private Sub grdFillMusicCurrentPlaylist_DragDrop(sender As Object, e As DragEventArgs)

        If IsLiveFillQueueFilterActive() = True Then
            SetFillMusicQueueDragInsertIndex(-1)
            Return
        End If

        If e.Data Is Nothing Then
            SetFillMusicQueueDragInsertIndex(-1)
            Return
        End If

        Dim DraggedQueueItem As FillMusicPlaylistTrackSummary
        Dim OriginalIndex As Integer
        Dim DropIndex As Integer
        Dim ClientPoint As Point

        ' Use the index DragOver last set. A value of -1 means it was cleared, so the index is
        ' recomputed from the drop point.
        DropIndex = FillMusicQueueDragInsertIndex

        If DropIndex < 0 Then

            ClientPoint = grdFillMusicCurrentPlaylist.PointToClient(New Point(e.X, e.Y))
            DropIndex = GetFillMusicQueueInsertIndexFromClientPoint(ClientPoint)

        End If

        ' The Finally clears the indicator on every path, including the early Returns inside the
        ' Try.
        Try
            If e.Data.GetDataPresent(GetType(List(Of FillMusicTrackSummary))) Then

                Dim FolderTracks As List(Of FillMusicTrackSummary)

                FolderTracks = TryCast(e.Data.GetData(GetType(List(Of FillMusicTrackSummary))), List(Of FillMusicTrackSummary))

                InsertFillMusicFolderTracksIntoLiveQueue(FolderTracks, DropIndex)

                Return

            End If

            If e.Data.GetDataPresent(GetType(FillMusicPlaylistTrackSummary)) = False Then
                Return
            End If

            DraggedQueueItem = TryCast(e.Data.GetData(GetType(FillMusicPlaylistTrackSummary)), FillMusicPlaylistTrackSummary)

            If DraggedQueueItem Is Nothing Then
                Return
            End If

            ' The position is found by track ID in CurrentFillMusicQueue, not by grid row. A track
            ' no longer in the queue ends the drop without change.
            OriginalIndex = GetCurrentFillMusicQueueIndex(DraggedQueueItem)

            If OriginalIndex < 0 Then
                Return
            End If

            MoveCurrentFillMusicQueueItem(OriginalIndex, DropIndex)
        Finally
            SetFillMusicQueueDragInsertIndex(-1)
        End Try

    End Sub

    ''' <summary>
    ''' Randomises the live queue order. When a filter is typed, only the matching tracks are
    ''' reordered, among the slots they already occupy. Afterwards the queue is renumbered and
    ''' persisted, and the previous selection is restored.
    ''' </summary>
    Private Sub ShuffleCurrentFillMusicQueue()

        Dim SelectedTrackID As Integer
        Dim SelectedQueueItem As FillMusicPlaylistTrackSummary
        Dim FilterText As String
        Dim FilteredQueue As List(Of FillMusicPlaylistTrackSummary)
        Dim FilteredIndex As Integer
        Dim QueueIndex As Integer

        If CurrentFillMusicQueue Is Nothing OrElse CurrentFillMusicQueue.Count < 2 Then
            Return
        End If

        ' The selected track is remembered by ID so it can be reselected after the grid is
        ' refreshed.
        SelectedQueueItem = GetSelectedCurrentFillMusicQueueItem()

        SelectedTrackID = 0

        If SelectedQueueItem IsNot Nothing Then
            SelectedTrackID = SelectedQueueItem.FillMusicTrackID
        End If

        FilterText = ""

        If txtFillMusicCurrentPlaylistFilter IsNot Nothing Then
            FilterText = txtFillMusicCurrentPlaylistFilter.Text.Trim()
        End If

        If String.IsNullOrWhiteSpace(FilterText) = True Then

            ShuffleFillMusicQueueList(CurrentFillMusicQueue)

        Else

            ' GetFilteredCurrentFillMusicQueue returns a new list holding the same item objects.
            ' Shuffling it therefore moves nothing in CurrentFillMusicQueue until the write-back
            ' below.
            FilteredQueue = GetFilteredCurrentFillMusicQueue(FilterText)

            If FilteredQueue.Count < 2 Then
                Return
            End If

            ShuffleFillMusicQueueList(FilteredQueue)

            FilteredIndex = 0

            ' Write-back: each matching slot, in queue order, receives the next shuffled item, so
            ' non-matching tracks keep their positions. With queue A, x, B, y, where A and B match
            ' and the shuffle gives B, A, the result is B, x, A, y.
            For QueueIndex = 0 To CurrentFillMusicQueue.Count - 1

                If CurrentFillMusicQueue(QueueIndex) IsNot Nothing AndAlso FillMusicQueueItemMatchesFilter(CurrentFillMusicQueue(QueueIndex), FilterText) = True Then

                    CurrentFillMusicQueue(QueueIndex) = FilteredQueue(FilteredIndex)
                    FilteredIndex += 1

                    If FilteredIndex >= FilteredQueue.Count Then
                        Exit For
                    End If

                End If

            Next

        End If

        RenumberCurrentFillMusicQueue()
        PersistCurrentFillMusicQueue()
        RefreshFillMusicCurrentPlaylist()

        If SelectedTrackID > 0 Then
            SelectCurrentFillMusicQueueTrack(SelectedTrackID)
        End If

        ' The order changed, so the next track to play is recomputed. Unlike the add paths,
        ' auto-start arming is not called here, because the set of queued tracks is the same.
        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

        UpdateFillMusicPlaylistEditorButtonStates()
        UpdateLiveFillMusicStatus()

    End Sub


    ''' <summary>
    ''' Fisher-Yates shuffle in place. Walking from the last index down to 1, each position swaps
    ''' with a random index from 0 up to itself; Random.Next excludes its upper bound, so passing
    ''' Counter + 1 makes Counter itself a possible pick. For 3 items, Counter 2 picks from 0 to 2,
    ''' then Counter 1 picks from 0 to 1.
    ''' </summary>
    Private Sub ShuffleFillMusicQueueList(ByVal QueueItems As List(Of FillMusicPlaylistTrackSummary))

        Dim Counter As Integer
        Dim SwapIndex As Integer
        Dim TempItem As FillMusicPlaylistTrackSummary

        If QueueItems Is Nothing OrElse QueueItems.Count < 2 Then
            Return
        End If

        For Counter = QueueItems.Count - 1 To 1 Step -1

            SwapIndex = FillMusicRandom.Next(0, Counter + 1)

            If SwapIndex <> Counter Then

                TempItem = QueueItems(Counter)
                QueueItems(Counter) = QueueItems(SwapIndex)
                QueueItems(SwapIndex) = TempItem

            End If

        Next

    End Sub


    Private Sub cmdFillMusicShufflePlaylist_Click(sender As Object, e As EventArgs)

        ShuffleCurrentFillMusicQueue()

    End Sub


    ''' <summary>
    ''' Returns a new list of the same item objects, in queue order. A null, empty or whitespace
    ''' filter returns every item, including any null entries. A real filter drops null items,
    ''' because the match check rejects them.
    ''' </summary>
    Private Function GetFilteredCurrentFillMusicQueue(ByVal FilterText As String) As List(Of FillMusicPlaylistTrackSummary)

        Dim FilteredQueue As List(Of FillMusicPlaylistTrackSummary)
        Dim CleanFilterText As String
        Dim Counter As Integer
        Dim QueueItem As FillMusicPlaylistTrackSummary

        FilteredQueue = New List(Of FillMusicPlaylistTrackSummary)
        CleanFilterText = If(FilterText, "").Trim()

        For Counter = 0 To CurrentFillMusicQueue.Count - 1

            QueueItem = CurrentFillMusicQueue(Counter)

            If String.IsNullOrWhiteSpace(CleanFilterText) Then
                FilteredQueue.Add(QueueItem)
            ElseIf FillMusicQueueItemMatchesFilter(QueueItem, CleanFilterText) Then
                FilteredQueue.Add(QueueItem)
            End If

        Next

        Return FilteredQueue

    End Function


    ''' <summary>
    ''' Case-insensitive substring match, tried against Artist, Title, FileName and FilePath in turn
    ''' and stopping at the first hit. For example, the filter beat matches a Title of Beat It. The
    ''' filter is used as given, so callers trim it. A null item never matches, and a blank filter
    ''' matches any non-null item.
    ''' </summary>
    Private Function FillMusicQueueItemMatchesFilter(ByVal QueueItem As FillMusicPlaylistTrackSummary, ByVal FilterText As String) As Boolean

        If QueueItem Is Nothing Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(FilterText) Then
            Return True
        End If

        If QueueItem.Artist IsNot Nothing AndAlso QueueItem.Artist.IndexOf(FilterText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If QueueItem.Title IsNot Nothing AndAlso QueueItem.Title.IndexOf(FilterText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If QueueItem.FileName IsNot Nothing AndAlso QueueItem.FileName.IndexOf(FilterText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If QueueItem.FilePath IsNot Nothing AndAlso QueueItem.FilePath.IndexOf(FilterText, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' Returns the bound item of the first entry in SelectedRows. Returns Nothing when the grid is
    ''' missing, nothing is selected, or the row is not bound to a queue item.
    ''' </summary>
    Private Function GetSelectedCurrentFillMusicQueueItem() As FillMusicPlaylistTrackSummary

        If grdFillMusicCurrentPlaylist Is Nothing Then
            Return Nothing
        End If

        If grdFillMusicCurrentPlaylist.SelectedRows.Count = 0 Then
            Return Nothing
        End If

        Return TryCast(grdFillMusicCurrentPlaylist.SelectedRows(0).DataBoundItem, FillMusicPlaylistTrackSummary)

    End Function


    ''' <summary>
    ''' Looks up the position by FillMusicTrackID rather than object identity, so an item from a
    ''' grid row or a drag payload maps to its queue slot. Returns -1 for a null item or a track
    ''' that is not queued.
    ''' </summary>
    Private Function GetCurrentFillMusicQueueIndex(ByVal QueueItem As FillMusicPlaylistTrackSummary) As Integer

        Dim Counter As Integer

        If QueueItem Is Nothing Then
            Return -1
        End If

        For Counter = 0 To CurrentFillMusicQueue.Count - 1

            If CurrentFillMusicQueue(Counter).FillMusicTrackID = QueueItem.FillMusicTrackID Then
                Return Counter
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Makes each SortOrder equal to its 1-based list position. The insert, add, shuffle, remove
    ''' and step-move paths here call this before persisting, so the stored order follows the list.
    ''' </summary>
    Private Sub RenumberCurrentFillMusicQueue()

        For Counter = 0 To CurrentFillMusicQueue.Count - 1
            CurrentFillMusicQueue(Counter).SortOrder = Counter + 1
        Next

    End Sub

    ''' <summary>
    ''' Non-positive IDs are never reported as present, so tracks with ID 0 are not treated as
    ''' duplicates. Otherwise this is a linear scan by ID.
    ''' </summary>
    Private Function CurrentFillMusicQueueContainsTrack(ByVal FillMusicTrackID As Integer) As Boolean

        Dim Counter As Integer

        If FillMusicTrackID <= 0 Then
            Return False
        End If

        For Counter = 0 To CurrentFillMusicQueue.Count - 1

            If CurrentFillMusicQueue(Counter).FillMusicTrackID = FillMusicTrackID Then
                Return True
            End If

        Next

        Return False

    End Function


    ''' <summary>
    ''' Selects the first grid row bound to the given track ID and makes its Title cell current.
    ''' Does nothing if no grid row has that ID or the ID is not positive.
    ''' </summary>
    Private Sub SelectCurrentFillMusicQueueTrack(ByVal FillMusicTrackID As Integer)

        If grdFillMusicCurrentPlaylist Is Nothing OrElse FillMusicTrackID <= 0 Then
            Return
        End If

        For Counter = 0 To grdFillMusicCurrentPlaylist.Rows.Count - 1

            Dim QueueItem As FillMusicPlaylistTrackSummary

            QueueItem = TryCast(grdFillMusicCurrentPlaylist.Rows(Counter).DataBoundItem, FillMusicPlaylistTrackSummary)

            If QueueItem IsNot Nothing AndAlso QueueItem.FillMusicTrackID = FillMusicTrackID Then

                grdFillMusicCurrentPlaylist.ClearSelection()
                grdFillMusicCurrentPlaylist.Rows(Counter).Selected = True

                ' Setting CurrentCell also scrolls the row into view. The column check avoids an
                ' exception when no column is named Title.
                If grdFillMusicCurrentPlaylist.Columns.Contains("Title") Then
                    grdFillMusicCurrentPlaylist.CurrentCell = grdFillMusicCurrentPlaylist.Rows(Counter).Cells("Title")
                End If

                Exit For

            End If

        Next

    End Sub

    ''' <summary>
    ''' Appends the selected library rows to the end of the queue. This is the button-driven
    ''' counterpart of the drag insert. Renumbering, persisting and refreshing run even when every
    ''' selected song was a duplicate.
    ''' </summary>
    Private Sub AddSelectedFillMusicFolderTracksToCurrentQueue()

        Dim AddedCount As Integer
        Dim DuplicateCount As Integer
        Dim LastDuplicateTrackID As Integer
        Dim LastAddedTrackID As Integer
        Dim SelectedLibraryItem As FillMusicTrackSummary

        If grdFillMusicFolderTracks Is Nothing OrElse grdFillMusicFolderTracks.SelectedRows.Count = 0 Then

            frmKaraPlayerDialog.ShowWarning(Me, "No Library Songs Selected", "Select one or more library songs before adding them to the Live Fill Queue.", "OK")

            Return

        End If

        AddedCount = 0
        DuplicateCount = 0
        LastAddedTrackID = 0
        LastDuplicateTrackID = 0

        For Counter = 0 To grdFillMusicFolderTracks.SelectedRows.Count - 1

            ' Rows whose bound item is not a library track are skipped silently and count as
            ' neither added nor duplicate.
            SelectedLibraryItem = TryCast(grdFillMusicFolderTracks.SelectedRows(Counter).DataBoundItem, FillMusicTrackSummary)

            If SelectedLibraryItem IsNot Nothing Then

                If CurrentFillMusicQueueContainsTrack(SelectedLibraryItem.FillMusicTrackID) = True Then
                    DuplicateCount += 1
                    LastDuplicateTrackID = SelectedLibraryItem.FillMusicTrackID
                Else
                    ' SortOrder is Count + 1 taken before the Add, which equals the new 1-based
                    ' position. Renumbering below sets it again regardless.
                    CurrentFillMusicQueue.Add(New FillMusicPlaylistTrackSummary With {
                    .FillMusicPlaylistTrackID = 0,
                    .FillMusicPlaylistID = CurrentFillMusicPlaylistID,
                    .FillMusicTrackID = SelectedLibraryItem.FillMusicTrackID,
                    .SortOrder = CurrentFillMusicQueue.Count + 1,
                    .FilePath = SelectedLibraryItem.FilePath,
                    .FileName = SelectedLibraryItem.FileName,
                    .Artist = SelectedLibraryItem.Artist,
                    .Title = SelectedLibraryItem.Title,
                    .DurationSeconds = SelectedLibraryItem.DurationSeconds
                })

                    LastAddedTrackID = SelectedLibraryItem.FillMusicTrackID
                    AddedCount += 1

                End If

            End If

        Next

        RenumberCurrentFillMusicQueue()
        PersistCurrentFillMusicQueue()
        RefreshFillMusicCurrentPlaylist()

        If LastAddedTrackID > 0 Then
            SelectCurrentFillMusicQueueTrack(LastAddedTrackID)
        End If

        ' Auto-start is armed only when something new was queued.
        If AddedCount > 0 Then
            ArmFillMusicAutoStartForCurrentQueueIfNeeded()
        End If

        ' A dialog appears only when every usable selection was a duplicate. A mix of added and
        ' duplicate songs shows nothing, unlike the drag insert's partial-add message.
        If AddedCount = 0 AndAlso DuplicateCount > 0 Then

            ' With a filter active, the existing entry may not be shown. So the filter is cleared,
            ' the grid refreshed, and the last duplicate selected to show where it already sits.
            If IsLiveFillQueueFilterActive() = True AndAlso txtFillMusicCurrentPlaylistFilter IsNot Nothing Then

                txtFillMusicCurrentPlaylistFilter.Text = ""

                RefreshFillMusicCurrentPlaylist()

                If LastDuplicateTrackID > 0 Then
                    SelectCurrentFillMusicQueueTrack(LastDuplicateTrackID)
                End If

                frmKaraPlayerDialog.ShowInformation(Me,
                                                    "Songs Already In Live Fill Queue",
                                                    "The selected song is already in the Live Fill Queue." & Environment.NewLine & Environment.NewLine &
                "The live queue filter has been cleared so you can see it.",
                                                    "OK")

            Else

                frmKaraPlayerDialog.ShowInformation(Me,
                                                    "Songs Already In Live Fill Queue",
                                                    "The selected song is already in the Live Fill Queue.",
                                                    "OK")

            End If

        End If

        UpdateFillMusicPlaylistEditorButtonStates()
        UpdateLiveFillMusicStatus()

    End Sub

    ''' <summary>
    ''' Acts only for a current show with a positive ID and a queue entry with a positive ID, and
    ''' only when that entry is call-suppressed. It then returns the entry to waiting through
    ''' ResetQueueEntryCallStateToWaitingAndNotifyPhone. An entry that is not suppressed is left
    ''' unchanged.
    ''' </summary>
    Private Sub ClearQueueEntryCallSuppressionForTopOfQueue(ByVal QueueEntry As QueueEntrySummary)

        If CurrentShowID <= 0 OrElse QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then
            Return
        End If

        If QueueEntry.IsCallSuppressed = True Then

            ResetQueueEntryCallStateToWaitingAndNotifyPhone(QueueEntry)

        End If

    End Sub


    ''' <summary>
    ''' Removes every queue entry whose track ID matches any selected grid row. Renumbering,
    ''' persisting and refreshing happen only if something was removed.
    ''' </summary>
    Private Sub RemoveSelectedCurrentFillMusicQueueTrack()

        Dim SelectedTracks As List(Of FillMusicPlaylistTrackSummary)
        Dim RemovedCount As Integer

        SelectedTracks = GetSelectedCurrentFillMusicQueueItems()

        If SelectedTracks Is Nothing OrElse SelectedTracks.Count = 0 Then

            frmKaraPlayerDialog.ShowWarning(Me, "No Live Fill Queue Songs Selected", "Select one or more songs in the Live Fill Queue before removing them.", "OK")

            Return

        End If

        RemovedCount = 0

        ' Walks the queue from the end so RemoveAt does not shift entries not yet visited. For
        ' example, removing index 2 of 4 leaves indices 0 and 1 where they were for the later
        ' steps.
        For QueueIndex = CurrentFillMusicQueue.Count - 1 To 0 Step -1

            Dim QueuedTrack As FillMusicPlaylistTrackSummary

            QueuedTrack = CurrentFillMusicQueue(QueueIndex)

            If QueuedTrack Is Nothing Then
                Continue For
            End If

            For SelectedIndex = 0 To SelectedTracks.Count - 1

                Dim TrackToRemove As FillMusicPlaylistTrackSummary = SelectedTracks(SelectedIndex)

                If TrackToRemove IsNot Nothing AndAlso QueuedTrack.FillMusicTrackID = TrackToRemove.FillMusicTrackID Then

                    CurrentFillMusicQueue.RemoveAt(QueueIndex)
                    RemovedCount += 1
                    ' Stop the inner search after one removal, because this queue slot no longer
                    ' holds a track to compare.
                    Exit For

                End If

            Next

        Next

        If RemovedCount > 0 Then

            RenumberCurrentFillMusicQueue()
            PersistCurrentFillMusicQueue()
            RefreshFillMusicCurrentPlaylist()

            ' The removed tracks may include the one due next, so the next path is recomputed.
            NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

            UpdateFillMusicPlaylistEditorButtonStates()
            UpdateLiveFillMusicStatus()

        End If

    End Sub

    ''' <summary>
    ''' Collects the bound queue items of all selected rows, in SelectedRows order. Always returns a
    ''' list, which is empty when nothing usable is selected.
    ''' </summary>
    Private Function GetSelectedCurrentFillMusicQueueItems() As List(Of FillMusicPlaylistTrackSummary)

        Dim SelectedItems As List(Of FillMusicPlaylistTrackSummary)

        SelectedItems = New List(Of FillMusicPlaylistTrackSummary)

        If grdFillMusicCurrentPlaylist Is Nothing OrElse grdFillMusicCurrentPlaylist.SelectedRows.Count = 0 Then
            Return SelectedItems
        End If

        For Counter = 0 To grdFillMusicCurrentPlaylist.SelectedRows.Count - 1

            Dim QueuedTrack As FillMusicPlaylistTrackSummary

            QueuedTrack = TryCast(grdFillMusicCurrentPlaylist.SelectedRows(Counter).DataBoundItem, FillMusicPlaylistTrackSummary)

            If QueuedTrack IsNot Nothing Then
                SelectedItems.Add(QueuedTrack)
            End If

        Next

        Return SelectedItems

    End Function

    ''' <summary>
    ''' Moves the selected track by MoveOffset positions; a negative offset moves it toward the
    ''' start of the queue. Refuses while a filter is typed and ignores moves past either end.
    ''' </summary>
    Private Sub MoveSelectedCurrentFillMusicQueueTrack(ByVal MoveOffset As Integer)

        Dim SelectedQueueItem As FillMusicPlaylistTrackSummary
        Dim OriginalIndex As Integer
        Dim NewIndex As Integer

        SelectedQueueItem = GetSelectedCurrentFillMusicQueueItem()

        If SelectedQueueItem Is Nothing Then
            Return
        End If

        If txtFillMusicCurrentPlaylistFilter IsNot Nothing AndAlso String.IsNullOrWhiteSpace(txtFillMusicCurrentPlaylistFilter.Text) = False Then

            frmKaraPlayerDialog.ShowWarning(Me, "Filter Active", "Clear the Live Fill Queue filter before moving songs up or down.", "OK")

            Return

        End If
        OriginalIndex = GetCurrentFillMusicQueueIndex(SelectedQueueItem)

        If OriginalIndex < 0 Then
            Return
        End If

        NewIndex = OriginalIndex + MoveOffset

        ' Bounds are checked against the full count before removal. In a 5-track queue, moving
        ' index 4 by +1 gives 5 and is ignored, while moving index 4 by -1 removes the track and
        ' reinserts it at 3.
        If NewIndex < 0 OrElse NewIndex >= CurrentFillMusicQueue.Count Then
            Return
        End If

        CurrentFillMusicQueue.RemoveAt(OriginalIndex)
        CurrentFillMusicQueue.Insert(NewIndex, SelectedQueueItem)

        RenumberCurrentFillMusicQueue()
        PersistCurrentFillMusicQueue()
        RefreshFillMusicCurrentPlaylist()

        SelectCurrentFillMusicQueueTrack(SelectedQueueItem.FillMusicTrackID)

        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

    End Sub

    ''' <summary>
    ''' Prompts for a playlist name and confirms overwriting if that name already exists. It then
    ''' saves the queue's track IDs under that name and makes that playlist the current one.
    ''' </summary>
    Private Sub SaveCurrentFillMusicQueueToSelectedPlaylist()

        Dim SuggestedPlaylistName As String
        Dim PlaylistName As String
        Dim ExistingPlaylistID As Integer
        Dim OverwriteConfirmed As Boolean
        Dim NewPlaylistID As Integer
        Dim TrackIDList As List(Of Integer)
        Dim SelectedSavedPlaylist As FillMusicPlaylistSummary

        SelectedSavedPlaylist = GetSelectedFillMusicSavedPlaylist()

        SuggestedPlaylistName = ""

        If SelectedSavedPlaylist IsNot Nothing Then
            SuggestedPlaylistName = SelectedSavedPlaylist.PlaylistName
        End If

        ' The suggested name falls back to the current playlist name when no saved playlist is
        ' selected or its name is blank.
        If String.IsNullOrWhiteSpace(SuggestedPlaylistName) Then
            SuggestedPlaylistName = CurrentFillMusicPlaylistName
        End If

        PlaylistName = AskForFillMusicPlaylistName("Save Live Fill Queue",
                                           "Choose an existing saved Fill Playlist to overwrite, or type a new title:",
                                           SuggestedPlaylistName,
                                           True)

        ' A blank or null name ends the save with no change.
        If String.IsNullOrWhiteSpace(PlaylistName) = True Then

            Return

        End If

        ExistingPlaylistID = GetFillMusicPlaylistIDByName(PlaylistName)

        OverwriteConfirmed = False

        ' OverwriteConfirmed stays False for a new name and is passed to the save call. It is True
        ' only after the user agreed to replace an existing playlist.
        If ExistingPlaylistID > 0 Then

            OverwriteConfirmed = frmKaraPlayerDialog.ShowConfirmation(Me,
                                                                  "Overwrite Saved Fill Playlist",
                                                                  "A saved Fill Playlist already exists with this title." & Environment.NewLine & Environment.NewLine &
                                                                  "Playlist: " & PlaylistName & Environment.NewLine &
                                                                  "Tracks in Live Fill Queue: " & CurrentFillMusicQueue.Count.ToString() & Environment.NewLine & Environment.NewLine &
                                                                  "Do you want to replace the saved playlist contents with the current Live Fill Queue?",
                                                                  "Overwrite",
                                                                  "Cancel",
                                                                  KaraPlayerDialogIcon.Question)

            If OverwriteConfirmed = False Then

                Return

            End If

        End If

        Try

            TrackIDList = GetCurrentFillMusicQueueTrackIDList()

            NewPlaylistID = SaveFillMusicPlaylistFromTrackIDs(PlaylistName, TrackIDList, OverwriteConfirmed)

            ' The live queue is now tied to the saved playlist's ID and name, and is persisted
            ' again after the switch.
            CurrentFillMusicPlaylistID = NewPlaylistID
            CurrentFillMusicPlaylistName = PlaylistName

            PersistCurrentFillMusicQueue()
            RefreshFillMusicSavedPlaylists(NewPlaylistID)
            RefreshFillMusicCurrentPlaylist()

            frmKaraPlayerDialog.ShowInformation(Me,
                                                "Saved Fill Playlist Saved",
                                                "The Live Fill Queue has been saved as a saved Fill Playlist." & Environment.NewLine & Environment.NewLine &
                                                "Playlist: " & PlaylistName,
                                                "OK")

        Catch ex As Exception

            ' Any exception from collecting IDs, saving or refreshing is reported with its
            ' message. The current playlist ID and name change only if the save call returned,
            ' since they are assigned after it.
            frmKaraPlayerDialog.ShowError(Me,
                                          "Save Saved Fill Playlist Error",
                                          "The Live Fill Queue could not be saved as a saved Fill Playlist." & Environment.NewLine & Environment.NewLine &
                                          ex.Message,
                                          "OK")

        End Try

    End Sub


    ''' <summary>
    ''' Builds the list in queue order, skipping null entries and non-positive track IDs, so only
    ''' positive IDs are handed to the save.
    ''' </summary>
    Private Function GetCurrentFillMusicQueueTrackIDList() As List(Of Integer)

        Dim TrackIDList As List(Of Integer)
        Dim Counter As Integer

        TrackIDList = New List(Of Integer)

        For Counter = 0 To CurrentFillMusicQueue.Count - 1

            If CurrentFillMusicQueue(Counter) IsNot Nothing AndAlso CurrentFillMusicQueue(Counter).FillMusicTrackID > 0 Then

                TrackIDList.Add(CurrentFillMusicQueue(Counter).FillMusicTrackID)

            End If

        Next

        Return TrackIDList

    End Function

End Class

' Manages the Live Fill Queue, the in-memory CurrentFillMusicQueue list, and the editor controls
' around it: loading a saved playlist into the queue, showing it in a filtered grid, enabling
' buttons, moving, editing and clearing tracks, and working out and painting the drop position
' while dragging. The methods share CurrentFillMusicQueue, CurrentFillMusicPlaylistID and Name,
' NextFillMusicPath and FillMusicQueueDragInsertIndex. Methods that change the queue follow a
' fixed order: change the list, renumber, persist, rebind the grid, reselect the affected track by
' its track ID, and then update the buttons and live status. Queue positions always mean indexes
' in the full queue, not grid row numbers, because a filter can hide rows.
Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Leaves the queue untouched when the mode is Cancel, the ID is not positive, or the ID is not
    ''' among the saved playlists.
    ''' </summary>
    Private Sub LoadFillMusicPlaylist(ByVal FillMusicPlaylistID As Integer, ByVal LoadMode As FillMusicSavedPlaylistLoadMode)
        ' Cancel mode and non-positive IDs return before any database read, so no warning is shown
        ' for them.
        If LoadMode = FillMusicSavedPlaylistLoadMode.Cancel _
            OrElse FillMusicPlaylistID <= 0 Then
            Return
        End If

        ' All saved playlist summaries are read and scanned in a straight loop; the first one
        ' whose ID matches is used.
        Dim Playlists As List(Of DatabaseHelper.FillMusicPlaylistSummary) = DatabaseHelper.GetFillMusicPlaylists()
        Dim Playlist As DatabaseHelper.FillMusicPlaylistSummary = Nothing

        For I As Integer = 0 To Playlists.Count - 1
            If Playlists(I).FillMusicPlaylistID = FillMusicPlaylistID Then
                Playlist = Playlists(I)
                Exit For
            End If
        Next

        ' A positive ID that matches no saved playlist shows a warning before returning, so the
        ' queue is not changed.
        If Playlist Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "Saved Fill Playlist Missing", "The selected saved Fill Music playlist could not be found.", "OK")
            Return
        End If

        ' The tracks are read before the queue is cleared, so an exception from either database
        ' read leaves the queue as it was.
        Dim QueueRows As List(Of DatabaseHelper.FillMusicPlaylistTrackSummary) = DatabaseHelper.GetFillMusicPlaylistTracks(FillMusicPlaylistID, "")

        ' FillMusic P4.15.59:
        ' Replace mode empties the Live Fill Queue first; otherwise the saved
        ' playlist's tracks are added after the tracks already queued.
        If LoadMode = FillMusicSavedPlaylistLoadMode.ReplaceLiveFillQueue Then
            CurrentFillMusicQueue.Clear()
        End If

        ' The loaded playlist becomes the current playlist even in append mode, so the combined
        ' queue is linked to the playlist that was loaded last.
        CurrentFillMusicPlaylistID = Playlist.FillMusicPlaylistID
        CurrentFillMusicPlaylistName = Playlist.PlaylistName

        For I As Integer = 0 To QueueRows.Count - 1
            ' Each row is a new object with track ID 0, so the queue never shares row objects with
            ' the database result. SortOrder is computed before Add: with 3 tracks already queued,
            ' the first loaded track gets 4 and the next gets 5.
            CurrentFillMusicQueue.Add(New DatabaseHelper.FillMusicPlaylistTrackSummary() With {
                .FillMusicPlaylistTrackID = 0,
                .FillMusicPlaylistID = Playlist.FillMusicPlaylistID,
                .FillMusicTrackID = QueueRows(I).FillMusicTrackID,
                .SortOrder = CurrentFillMusicQueue.Count + 1,
                .FilePath = QueueRows(I).FilePath,
                .FileName = QueueRows(I).FileName,
                .Artist = QueueRows(I).Artist,
                .Title = QueueRows(I).Title,
                .DurationSeconds = QueueRows(I).DurationSeconds
            })
        Next

        ' The queue is renumbered after loading, so the final order no longer depends on the
        ' SortOrder values assigned in the loop.
        RenumberCurrentFillMusicQueue()
        ' The queue is persisted before the saved-playlist list and the grid are refreshed, so
        ' both show the state that was stored.
        PersistCurrentFillMusicQueue()
        RefreshFillMusicSavedPlaylists(CurrentFillMusicPlaylistID)
        RefreshFillMusicCurrentPlaylist()

        ' FillMusic P4.20: Explicit load into Live Fill Queue arms Auto Start.
        ArmFillMusicAutoStartForCurrentQueueIfNeeded()
        UpdateFillMusicPlaylistEditorButtonStates()
    End Sub

    Private Sub RefreshFillMusicCurrentPlaylist()
        ' When the grid does not exist this returns before the button update at the end of the
        ' method, so the button states stay as they were.
        If grdFillMusicCurrentPlaylist Is Nothing Then
            Return
        End If

        Try
            ' The filter is trimmed, so a filter made only of spaces counts as no filter
            ' everywhere below.
            Dim QueueFilter As String = ""

            If txtFillMusicCurrentPlaylistFilter IsNot Nothing Then
                QueueFilter = txtFillMusicCurrentPlaylistFilter.Text.Trim()
            End If

            Dim VisibleRows As List(Of DatabaseHelper.FillMusicPlaylistTrackSummary) = GetFilteredCurrentFillMusicQueue(QueueFilter)

            ' Setting DataSource to Nothing first drops the old binding before the filtered list
            ' is bound.
            grdFillMusicCurrentPlaylist.DataSource = Nothing
            grdFillMusicCurrentPlaylist.DataSource = VisibleRows

            ' Each refresh moves the selection back to the first visible row. Callers that want a
            ' different row therefore call SelectCurrentFillMusicQueueTrack after refreshing.
            If VisibleRows.Count > 0 Then
                grdFillMusicCurrentPlaylist.Rows(0).Selected = True

                If grdFillMusicCurrentPlaylist.Columns.Contains("Title") Then
                    grdFillMusicCurrentPlaylist.CurrentCell = grdFillMusicCurrentPlaylist.Rows(0).Cells("Title")
                End If
            End If

            If grpFillMusicCurrentPlaylist IsNot Nothing Then
                ' The total counts only the visible rows, so under a filter the heading shows the
                ' length of the filtered rows. A total of zero leaves out the duration part.
                Dim QueueTotalSeconds As Integer = GetFillMusicQueueTotalSeconds(VisibleRows)
                Dim QueueTotalText As String = FormatFillMusicTotalDuration(QueueTotalSeconds)

                If String.IsNullOrWhiteSpace(QueueFilter) Then
                    ' With no filter the heading counts the whole queue and uses the singular for
                    ' one, for example "Live Fill Queue — 1 track".
                    grpFillMusicCurrentPlaylist.Text = "Live Fill Queue — " _
                        & CurrentFillMusicQueue.Count.ToString() _
                        & If(CurrentFillMusicQueue.Count = 1, " track", " tracks") _
                        & If(QueueTotalSeconds > 0, " — " & QueueTotalText, "")
                Else
                    ' With a filter the heading shows the number of visible rows and quotes the
                    ' filter text.
                    grpFillMusicCurrentPlaylist.Text = "Live Fill Queue — " _
                        & VisibleRows.Count.ToString() _
                        & " shown for """ & QueueFilter & """" _
                        & If(QueueTotalSeconds > 0, " — " & QueueTotalText, "")
                End If
            End If

            If lblFillMusicCurrentPlaylistStatus IsNot Nothing Then
                ' The checks run in priority order. For example, with 12 queued tracks and a
                ' filter that matches none, the label reads "hiding all 12" and not "0 of 12".
                If Not String.IsNullOrWhiteSpace(QueueFilter) _
                    AndAlso CurrentFillMusicQueue.Count > 0 _
                    AndAlso VisibleRows.Count = 0 Then
                    lblFillMusicCurrentPlaylistStatus.Text = "Live queue filter is hiding all " & CurrentFillMusicQueue.Count.ToString() & " queued tracks. Clear the filter to show the queue."
                ElseIf Not String.IsNullOrWhiteSpace(QueueFilter) Then
                    lblFillMusicCurrentPlaylistStatus.Text = VisibleRows.Count.ToString() & " of " & CurrentFillMusicQueue.Count.ToString() & " queued tracks shown by the filter."
                ElseIf CurrentFillMusicQueue.Count = 0 Then
                    lblFillMusicCurrentPlaylistStatus.Text = "Live Fill Queue is empty."
                Else
                    lblFillMusicCurrentPlaylistStatus.Text = "Live Fill Queue ready."
                End If
            End If
        Catch Ex As Exception
            ' A refresh failure is reported in a dialog, and the button states are still updated
            ' after the Try block.
            frmKaraPlayerDialog.ShowError(Me, "Live Fill Queue Error", "The Live Fill Queue could not be refreshed." & Environment.NewLine & Environment.NewLine & Ex.Message, "OK")
        End Try

        UpdateFillMusicPlaylistEditorButtonStates()
    End Sub

    ''' <summary>
    ''' The combo box takes precedence. The saved-playlist grid is read only when the combo box does
    ''' not exist, and either source gives Nothing if the selected item is not a playlist summary.
    ''' </summary>
    Private Function GetSelectedFillMusicSavedPlaylist() As DatabaseHelper.FillMusicPlaylistSummary
        If cboFillMusicSavedPlaylists IsNot Nothing Then
            Return TryCast(cboFillMusicSavedPlaylists.SelectedItem, DatabaseHelper.FillMusicPlaylistSummary)
        End If

        If grdFillMusicSavedPlaylists Is Nothing _
            OrElse grdFillMusicSavedPlaylists.SelectedRows.Count = 0 Then
            Return Nothing
        End If

        Return TryCast(grdFillMusicSavedPlaylists.SelectedRows(0).DataBoundItem, DatabaseHelper.FillMusicPlaylistSummary)
    End Function

    Private Sub cboFillMusicSavedPlaylists_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' While this flag is set, selection changes do not update the heading or the buttons.
        If IgnoreFillMusicSavedPlaylistSelectionChanged Then
            Return
        End If

        UpdateFillMusicSavedPlaylistHeading()
        UpdateFillMusicPlaylistEditorButtonStates()
    End Sub

    ''' <summary>
    ''' The heading shows the selected playlist's name and its stored TrackCount, using "track" for
    ''' exactly one.
    ''' </summary>
    Private Sub UpdateFillMusicSavedPlaylistHeading()
        If grpFillMusicSavedPlaylists Is Nothing Then
            Return
        End If

        Dim SelectedPlaylist As DatabaseHelper.FillMusicPlaylistSummary = GetSelectedFillMusicSavedPlaylist()

        If SelectedPlaylist Is Nothing Then
            grpFillMusicSavedPlaylists.Text = "Saved Fill Playlists — None selected"
        Else
            grpFillMusicSavedPlaylists.Text = "Saved Fill Playlists — " _
                & SelectedPlaylist.PlaylistName _
                & " — " _
                & SelectedPlaylist.TrackCount.ToString() _
                & If(SelectedPlaylist.TrackCount = 1, " track", " tracks")
        End If
    End Sub

    ''' <summary>
    ''' Recomputes every editor button from the current selections and queue state. It is called
    ''' after almost every queue change and after each grid refresh.
    ''' </summary>
    Private Sub UpdateFillMusicPlaylistEditorButtonStates()
        Dim SelectedPlaylist As DatabaseHelper.FillMusicPlaylistSummary = GetSelectedFillMusicSavedPlaylist()
        Dim HasSavedPlaylistSelection As Boolean = SelectedPlaylist IsNot Nothing
        Dim HasFolderSelection As Boolean = (grdFillMusicFolderTracks IsNot Nothing AndAlso grdFillMusicFolderTracks.SelectedRows.Count > 0)
        Dim CurrentQueueItem As DatabaseHelper.FillMusicPlaylistTrackSummary = GetSelectedCurrentFillMusicQueueItem()
        Dim HasCurrentQueueSelection As Boolean = CurrentQueueItem IsNot Nothing
        ' Edit needs exactly one selected grid row that resolves to a queue item. A multi-row
        ' selection whose current item resolves still enables Remove.
        Dim HasSingleCurrentQueueSelection As Boolean = (grdFillMusicCurrentPlaylist IsNot Nothing AndAlso grdFillMusicCurrentPlaylist.SelectedRows.Count = 1 AndAlso HasCurrentQueueSelection)
        Dim QueueFilterActive As Boolean = (txtFillMusicCurrentPlaylistFilter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtFillMusicCurrentPlaylistFilter.Text))
        Dim SelectedQueueIndex As Integer = -1

        If CurrentQueueItem IsNot Nothing Then
            ' SelectedQueueIndex is the item's position in the full queue, or -1 when nothing is
            ' selected, so filtered row numbers do not affect the move buttons.
            SelectedQueueIndex = GetCurrentFillMusicQueueIndex(CurrentQueueItem)
        End If

        Dim EditableQueueCount As Integer = CurrentFillMusicQueue.Count

        If QueueFilterActive Then
            ' With a filter active, only the visible tracks count, so Shuffle needs at least two
            ' matching tracks.
            EditableQueueCount = GetFilteredCurrentFillMusicQueue(txtFillMusicCurrentPlaylistFilter.Text.Trim()).Count
        End If

        ' FillMusic P4.15.40: Enable editor buttons only when their selected
        ' target exists.
        If cmdFillMusicLoadPlaylist IsNot Nothing Then
            cmdFillMusicLoadPlaylist.Enabled = HasSavedPlaylistSelection
        End If

        If cmdFillMusicNewPlaylist IsNot Nothing Then
            cmdFillMusicNewPlaylist.Enabled = True
        End If

        If cmdFillMusicRenamePlaylist IsNot Nothing Then
            cmdFillMusicRenamePlaylist.Enabled = HasSavedPlaylistSelection
        End If

        If cmdFillMusicDeletePlaylist IsNot Nothing Then
            ' AndAlso stops before IsDefault is read when nothing is selected. The default
            ' playlist can never be deleted.
            cmdFillMusicDeletePlaylist.Enabled = HasSavedPlaylistSelection _
                AndAlso Not SelectedPlaylist.IsDefault
        End If

        If cmdFillMusicAddToPlaylist IsNot Nothing Then
            cmdFillMusicAddToPlaylist.Enabled = HasFolderSelection
        End If

        ' Remove applies to the selected Live Fill Queue row.
        If cmdFillMusicRemoveFromPlaylist IsNot Nothing Then
            cmdFillMusicRemoveFromPlaylist.Enabled = HasCurrentQueueSelection
        End If

        If cmdFillMusicEditPlaylistTrack IsNot Nothing Then
            cmdFillMusicEditPlaylistTrack.Enabled = HasSingleCurrentQueueSelection
        End If

        ' FillMusic P4.15.40: When a queue filter is active, Move Up and Move
        ' Down are disabled because clicking them would be confusing/out of sync.
        If cmdFillMusicMovePlaylistTrackToTop IsNot Nothing Then
            ' Move to Top does not check the filter, unlike Up and Down. It is enabled for any
            ' selected item that is not already first in the full queue.
            cmdFillMusicMovePlaylistTrackToTop.Enabled = HasCurrentQueueSelection _
                AndAlso SelectedQueueIndex > 0
        End If

        If cmdFillMusicMovePlaylistTrackUp IsNot Nothing Then
            cmdFillMusicMovePlaylistTrackUp.Enabled = HasCurrentQueueSelection _
                AndAlso Not QueueFilterActive _
                AndAlso SelectedQueueIndex > 0
        End If

        If cmdFillMusicMovePlaylistTrackDown IsNot Nothing Then
            ' Down needs a valid index below the last position. For example, in a queue of 5
            ' tracks, index 4 or a lookup result of -1 disables Down.
            cmdFillMusicMovePlaylistTrackDown.Enabled = HasCurrentQueueSelection _
                AndAlso Not QueueFilterActive _
                AndAlso SelectedQueueIndex >= 0 _
                AndAlso SelectedQueueIndex < CurrentFillMusicQueue.Count - 1
        End If

        If cmdFillMusicClearPlaylist IsNot Nothing Then
            ' Clear depends on the full queue, so it stays enabled even when a filter hides every
            ' row.
            cmdFillMusicClearPlaylist.Enabled = CurrentFillMusicQueue.Count > 0
        End If

        If cmdFillMusicShufflePlaylist IsNot Nothing Then
            cmdFillMusicShufflePlaylist.Enabled = EditableQueueCount > 1
        End If

        If cmdFillMusicSavePlaylistOrder IsNot Nothing Then
            cmdFillMusicSavePlaylistOrder.Enabled = True
        End If
    End Sub

    Private Sub cmdFillMusicMovePlaylistTrackToTop_Click(ByVal sender As Object, ByVal e As EventArgs)
        MoveSelectedCurrentFillMusicQueueTrackToTop()
    End Sub

    Private Sub MoveSelectedCurrentFillMusicQueueTrackToTop()
        Dim CurrentQueueItem As DatabaseHelper.FillMusicPlaylistTrackSummary = GetSelectedCurrentFillMusicQueueItem()

        If CurrentQueueItem Is Nothing Then
            Return
        End If

        ' The filter state is read before the queue changes because the filter may be cleared
        ' further down.
        Dim QueueFilterWasActive As Boolean = (txtFillMusicCurrentPlaylistFilter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtFillMusicCurrentPlaylistFilter.Text))
        Dim SourceIndex As Integer = GetCurrentFillMusicQueueIndex(CurrentQueueItem)

        ' This covers both index 0, where the track is already first, and -1, where the item is
        ' not found in the queue. In both cases nothing moves.
        If SourceIndex <= 0 Then
            ' The track is already first. If a filter was active, clear it so
            ' the user can see the whole queue clearly.
            If QueueFilterWasActive AndAlso txtFillMusicCurrentPlaylistFilter IsNot Nothing Then
                txtFillMusicCurrentPlaylistFilter.Text = ""
                RefreshFillMusicCurrentPlaylist()
                SelectCurrentFillMusicQueueTrack(CurrentQueueItem.FillMusicTrackID)
            End If

            Return
        End If

        ' The same item object is removed and inserted at the front, so later selection by its
        ' track ID finds it.
        CurrentFillMusicQueue.RemoveAt(SourceIndex)
        CurrentFillMusicQueue.Insert(0, CurrentQueueItem)
        RenumberCurrentFillMusicQueue()
        PersistCurrentFillMusicQueue()

        ' The track that plays next can change when the front of the queue changes, so
        ' NextFillMusicPath is recomputed.
        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

        ' Clearing the filter makes the moved track visible at the top. The refresh then selects
        ' row 0, and the following call reselects the moved track by its ID.
        If QueueFilterWasActive AndAlso txtFillMusicCurrentPlaylistFilter IsNot Nothing Then
            txtFillMusicCurrentPlaylistFilter.Text = ""
        End If

        RefreshFillMusicCurrentPlaylist()
        SelectCurrentFillMusicQueueTrack(CurrentQueueItem.FillMusicTrackID)
        UpdateFillMusicPlaylistEditorButtonStates()
        UpdateLiveFillMusicStatus()
    End Sub

    ' FillMusic P4.15.40: Edit Song updates the selected track metadata in the
    ' Fill Music library tables, then refreshes the Live Fill Queue/display rows.
    ' The track's duration is rechecked at the same time.
    Private Sub cmdFillMusicEditPlaylistTrack_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditSelectedCurrentFillMusicQueueTrack()
    End Sub

    Private Sub EditSelectedCurrentFillMusicQueueTrack()
        Dim CurrentQueueItem As DatabaseHelper.FillMusicPlaylistTrackSummary = GetSelectedCurrentFillMusicQueueItem()

        If CurrentQueueItem Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Live Fill Queue Song Selected", "Select one song in the Live Fill Queue before editing it.", "OK")
            Return
        End If

        ' This check runs only when the grid exists. It rejects a selection of more than one row
        ' even though a current item was found.
        If grdFillMusicCurrentPlaylist IsNot Nothing AndAlso grdFillMusicCurrentPlaylist.SelectedRows.Count <> 1 Then
            frmKaraPlayerDialog.ShowWarning(Me, "Edit Fill Music Song", "Select only one Live Fill Queue song before editing it.", "OK")
            Return
        End If

        Dim FillMusicTrackID As Integer = CurrentQueueItem.FillMusicTrackID
        ' Null artist and title values become empty strings before they are passed ByRef to the
        ' dialog.
        Dim Artist As String = If(CurrentQueueItem.Artist, "")
        Dim Title As String = If(CurrentQueueItem.Title, "")

        ' The dialog writes the edited values back through ByRef. A False result means the user
        ' cancelled, and nothing is changed.
        If Not ShowFillMusicTrackEditDialog(Artist, Title) Then
            Return
        End If

        Artist = Artist.Trim()
        Title = Title.Trim()

        ' A blank title is rejected, but a blank artist is accepted.
        If String.IsNullOrWhiteSpace(Title) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Edit Fill Music Song", "The song title cannot be blank.", "OK")
            Return
        End If

        Try
            ' The database is updated first and returns the rechecked duration. If it throws, the
            ' in-memory queue stays unchanged and the error dialog is shown.
            Dim NewDurationSeconds As Integer = DatabaseHelper.UpdateFillMusicTrackDetailsAndRefreshDuration(FillMusicTrackID, Artist, Title)

            ' Every queue entry with the same track ID is updated, because one track can be queued
            ' more than once.
            For I As Integer = 0 To CurrentFillMusicQueue.Count - 1
                Dim QueueItem As DatabaseHelper.FillMusicPlaylistTrackSummary = CurrentFillMusicQueue(I)

                If QueueItem IsNot Nothing AndAlso QueueItem.FillMusicTrackID = FillMusicTrackID Then
                    QueueItem.Artist = Artist
                    QueueItem.Title = Title
                    QueueItem.DurationSeconds = NewDurationSeconds
                End If
            Next

            ' The queue is persisted before both grids are refreshed. The folder grid is refreshed
            ' as well because the library details of the track changed.
            PersistCurrentFillMusicQueue()
            RefreshFillMusicCurrentPlaylist()
            RefreshFillMusicFolderTracks()
            SelectCurrentFillMusicQueueTrack(FillMusicTrackID)
            UpdateFillMusicPlaylistEditorButtonStates()
            UpdateLiveFillMusicStatus()
        Catch Ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Edit Fill Music Song Error", "KaraPlayer could not update the selected Fill Music song." & Environment.NewLine & Environment.NewLine & Ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a modal dialog in code each time it is called. The Using block disposes the form and
    ''' its controls when the method returns.
    ''' </summary>
    Private Function ShowFillMusicTrackEditDialog(ByRef Artist As String, ByRef Title As String) As Boolean
        Using Dialog As New Form()
            Dialog.Text = "Edit Fill Music Song"
            Dialog.StartPosition = FormStartPosition.CenterParent
            Dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            Dialog.MinimizeBox = False
            Dialog.MaximizeBox = False
            Dialog.ShowInTaskbar = False
            Dialog.ClientSize = New Size(520, 205)
            Dialog.Font = New Font("Arial Narrow", 13, FontStyle.Regular)

            ' The layout is a 2 by 3 table: a fixed 90-pixel label column, a text column that
            ' takes the remaining width, two 48-pixel field rows and a button row that fills the
            ' rest.
            Dim ContentPanel As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 3,
                .Padding = New Padding(14),
                .Margin = New Padding(0)
            }

            ContentPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
            ContentPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ContentPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
            ContentPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
            ContentPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim ArtistLabel As New Label() With {
                .Text = "Artist:",
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
                .Margin = New Padding(0)
            }

            Dim ArtistTextBox As New TextBox() With {
                .Dock = DockStyle.Fill,
                .Text = If(Artist, ""),
                .Margin = New Padding(0, 6, 0, 6)
            }

            Dim TitleLabel As New Label() With {
                .Text = "Title:",
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
                .Margin = New Padding(0)
            }

            Dim TitleTextBox As New TextBox() With {
                .Dock = DockStyle.Fill,
                .Text = If(Title, ""),
                .Margin = New Padding(0, 6, 0, 6)
            }

            ' The panel flows right to left, so Save, which is added first, sits at the right edge
            ' with Cancel to its left.
            Dim ButtonPanel As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 12, 0, 0),
                .Margin = New Padding(0)
            }

            Dim SaveButton As New Button() With {
                .Text = "Save",
                .DialogResult = DialogResult.OK,
                .Width = 110,
                .Height = 38,
                .Margin = New Padding(8, 0, 0, 0)
            }

            Dim CancelButton As New Button() With {
                .Text = "Cancel",
                .DialogResult = DialogResult.Cancel,
                .Width = 110,
                .Height = 38,
                .Margin = New Padding(8, 0, 0, 0)
            }

            ButtonPanel.Controls.Add(SaveButton)
            ButtonPanel.Controls.Add(CancelButton)

            ContentPanel.Controls.Add(ArtistLabel, 0, 0)
            ContentPanel.Controls.Add(ArtistTextBox, 1, 0)
            ContentPanel.Controls.Add(TitleLabel, 0, 1)
            ContentPanel.Controls.Add(TitleTextBox, 1, 1)
            ContentPanel.SetColumnSpan(ButtonPanel, 2)
            ContentPanel.Controls.Add(ButtonPanel, 0, 2)
            Dialog.Controls.Add(ContentPanel)

            ' These settings make Enter act as Save and Escape act as Cancel.
            Dialog.AcceptButton = SaveButton
            Dialog.CancelButton = CancelButton
            ' The title text is preselected, so typing replaces the whole title.
            TitleTextBox.SelectAll()
            TitleTextBox.Focus()

            ' Any result other than OK, including closing the window, returns False and leaves the
            ' ByRef arguments unchanged.
            If Dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If

            ' The values are written back trimmed only after Save.
            Artist = ArtistTextBox.Text.Trim()
            Title = TitleTextBox.Text.Trim()
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Compares the live queue with the stored tracks of the current playlist by track ID, position
    ''' by position.
    ''' </summary>
    Private Function IsCurrentLiveFillQueueSavedAsCurrentPlaylist() As Boolean
        ' With no current playlist, an empty queue counts as saved and any non-empty queue counts
        ' as unsaved.
        If CurrentFillMusicPlaylistID <= 0 Then
            Return CurrentFillMusicQueue.Count = 0
        End If

        Try
            Dim SavedRows As List(Of DatabaseHelper.FillMusicPlaylistTrackSummary) = DatabaseHelper.GetFillMusicPlaylistTracks(CurrentFillMusicPlaylistID, "")

            ' A different track count means the queue is unsaved, and the per-item loop below is
            ' not needed.
            If SavedRows.Count <> CurrentFillMusicQueue.Count Then
                Return False
            End If

            For I As Integer = 0 To CurrentFillMusicQueue.Count - 1
                If CurrentFillMusicQueue(I) Is Nothing Then
                    Return False
                End If

                ' The comparison depends on order, so the same tracks in a different order count
                ' as unsaved.
                If SavedRows(I).FillMusicTrackID <> CurrentFillMusicQueue(I).FillMusicTrackID Then
                    Return False
                End If
            Next

            Return True
        Catch Ex As Exception
            ' A database error counts as unsaved, which leads ClearCurrentFillMusicQueue to show
            ' the stronger warning.
            Return False
        End Try
    End Function

    Private Sub ClearCurrentFillMusicQueue()
        ' An empty queue returns without asking the user anything.
        If CurrentFillMusicQueue.Count = 0 Then
            Return
        End If

        ' The comparison only picks the wording of the prompt. Clearing always requires
        ' confirmation.
        Dim QueueIsSavedAsCurrentPlaylist As Boolean = IsCurrentLiveFillQueueSavedAsCurrentPlaylist()
        Dim ConfirmedClear As Boolean = False

        ' FillMusic P4.14.2:
        ' Avoid false confirmation prompts by comparing the live queue to the
        ' current saved playlist if possible.
        ' If they match, ask once and treat that confirmation as enough.
        ' If they do not match, warn that the live queue does not appear saved.
        ' Clearing only clears the live queue and leaves the saved playlist
        ' unchanged.
        If QueueIsSavedAsCurrentPlaylist Then
            ConfirmedClear = frmKaraPlayerDialog.ShowConfirmation(Me,
                "Clear Live Fill Queue",
                "This will empty the Live Fill Queue." & Environment.NewLine & Environment.NewLine &
                "The selected saved Fill Playlist will not be deleted or changed." & Environment.NewLine & Environment.NewLine &
                "Do you want to continue?",
                "Clear Queue",
                "Cancel",
                KaraPlayerDialogIcon.Question)
        Else
            ConfirmedClear = frmKaraPlayerDialog.ShowConfirmation(Me,
                "Clear Unsaved Live Fill Queue",
                "This will empty the Live Fill Queue." & Environment.NewLine & Environment.NewLine &
                "The current set of tunes does not appear to be saved as the current Saved Fill Playlist." & Environment.NewLine & Environment.NewLine &
                "The selected saved Fill Playlist will not be deleted or changed." & Environment.NewLine & Environment.NewLine &
                "Do you want to continue?",
                "Clear Queue",
                "Cancel",
                KaraPlayerDialogIcon.Question)
        End If

        If Not ConfirmedClear Then
            Return
        End If

        ' After confirmation the cleared queue is persisted, and NextFillMusicPath is blanked
        ' because no queued track is left.
        CurrentFillMusicQueue.Clear()
        PersistCurrentFillMusicQueue()

        NextFillMusicPath = ""

        RefreshFillMusicCurrentPlaylist()
        UpdateFillMusicPlaylistEditorButtonStates()
        UpdateLiveFillMusicStatus()
    End Sub

    Private Function IsLiveFillQueueFilterActive() As Boolean
        Return txtFillMusicCurrentPlaylistFilter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtFillMusicCurrentPlaylistFilter.Text)
    End Function

    ''' <summary>
    ''' TargetInsertIndex is a slot from 0 to Count in positions taken before the removal. For
    ''' example, moving index 1 to slot 4 in a queue of 5 tracks becomes slot 3 after the removal,
    ''' so the item ends up between the old items 3 and 4.
    ''' </summary>
    Private Sub MoveCurrentFillMusicQueueItem(ByVal SourceIndex As Integer, ByVal TargetInsertIndex As Integer)
        ' An invalid source index is ignored. An out-of-range target is clamped to the first or
        ' last slot.
        If SourceIndex < 0 OrElse SourceIndex >= CurrentFillMusicQueue.Count Then
            Return
        End If

        If TargetInsertIndex < 0 Then
            TargetInsertIndex = 0
        End If

        If TargetInsertIndex > CurrentFillMusicQueue.Count Then
            TargetInsertIndex = CurrentFillMusicQueue.Count
        End If

        ' Dropping a row back into its immediate original insertion slot means no change.
        If TargetInsertIndex = SourceIndex OrElse TargetInsertIndex = SourceIndex + 1 Then
            Return
        End If

        Dim MovingItem As DatabaseHelper.FillMusicPlaylistTrackSummary = CurrentFillMusicQueue(SourceIndex)

        CurrentFillMusicQueue.RemoveAt(SourceIndex)

        ' After removing the source row, indexes after the source shift up by one.
        If TargetInsertIndex > SourceIndex Then
            TargetInsertIndex -= 1
        End If

        ' The target is clamped again because the list is now one item shorter.
        If TargetInsertIndex < 0 Then TargetInsertIndex = 0
        If TargetInsertIndex > CurrentFillMusicQueue.Count Then TargetInsertIndex = CurrentFillMusicQueue.Count

        CurrentFillMusicQueue.Insert(TargetInsertIndex, MovingItem)
        RenumberCurrentFillMusicQueue()
        PersistCurrentFillMusicQueue()

        RefreshFillMusicCurrentPlaylist()
        SelectCurrentFillMusicQueueTrack(MovingItem.FillMusicTrackID)

        ' NextFillMusicPath is recomputed because the move may have changed which track comes
        ' first.
        NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

        UpdateFillMusicPlaylistEditorButtonStates()
        UpdateLiveFillMusicStatus()
    End Sub

    Private Sub SetFillMusicQueueDragInsertIndex(ByVal NewInsertIndex As Integer)
        ' The grid is invalidated only when the slot changes, which limits repaints while the
        ' mouse moves during a drag.
        If FillMusicQueueDragInsertIndex = NewInsertIndex Then
            Return
        End If

        FillMusicQueueDragInsertIndex = NewInsertIndex

        If grdFillMusicCurrentPlaylist IsNot Nothing Then
            grdFillMusicCurrentPlaylist.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Converts a point in grid client coordinates into an insertion slot in the full queue. It
    ''' returns -1 when there is no grid and 0 when the grid has no rows.
    ''' </summary>
    Private Function GetFillMusicQueueInsertIndexFromClientPoint(ByVal ClientPoint As Point) As Integer
        If grdFillMusicCurrentPlaylist Is Nothing Then
            Return -1
        End If

        If grdFillMusicCurrentPlaylist.Rows.Count = 0 Then
            Return 0
        End If

        ' Rows whose display rectangle is empty are skipped, so the first visible row that the
        ' point is above, or inside, decides the result.
        For I As Integer = 0 To grdFillMusicCurrentPlaylist.Rows.Count - 1
            Dim RowRect As Rectangle = grdFillMusicCurrentPlaylist.GetRowDisplayRectangle(I, True)

            If RowRect.IsEmpty Then
                Continue For
            End If

            ' A point above the middle of a row inserts before that row's queue item. For example,
            ' over the top half of the row for queue index 2 the result is 2, and over the bottom
            ' half it is 3.
            If ClientPoint.Y < RowRect.Top + RowRect.Height \ 2 Then
                Dim RowData As DatabaseHelper.FillMusicPlaylistTrackSummary = TryCast(grdFillMusicCurrentPlaylist.Rows(I).DataBoundItem, DatabaseHelper.FillMusicPlaylistTrackSummary)

                If RowData Is Nothing Then
                    ' A row that is not bound to a queue item falls back to its grid row number.
                    Return I
                End If

                Return GetCurrentFillMusicQueueIndex(RowData)
            End If

            If ClientPoint.Y <= RowRect.Bottom Then
                Dim RowData As DatabaseHelper.FillMusicPlaylistTrackSummary = TryCast(grdFillMusicCurrentPlaylist.Rows(I).DataBoundItem, DatabaseHelper.FillMusicPlaylistTrackSummary)

                If RowData Is Nothing Then
                    Return I + 1
                End If

                Return GetCurrentFillMusicQueueIndex(RowData) + 1
            End If
        Next

        ' A point below every visible row gives Count, which means the end of the queue.
        Return CurrentFillMusicQueue.Count
    End Function

    Private Sub grdFillMusicCurrentPlaylist_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' A negative insertion index means no drag is in progress, so nothing is drawn.
        If FillMusicQueueDragInsertIndex < 0 OrElse grdFillMusicCurrentPlaylist Is Nothing Then
            Return
        End If

        ' The line starts at the bottom of the column headers, which is where it stays when no
        ' later row matches.
        Dim LineY As Integer = grdFillMusicCurrentPlaylist.ColumnHeadersHeight

        If grdFillMusicCurrentPlaylist.Rows.Count = 0 Then
            LineY = grdFillMusicCurrentPlaylist.ColumnHeadersHeight + 1
        ElseIf FillMusicQueueDragInsertIndex >= CurrentFillMusicQueue.Count Then
            Dim LastRowIndex As Integer = grdFillMusicCurrentPlaylist.Rows.Count - 1
            Dim LastRect As Rectangle = grdFillMusicCurrentPlaylist.GetRowDisplayRectangle(LastRowIndex, True)
            LineY = LastRect.Bottom - 1
        Else
            For I As Integer = 0 To grdFillMusicCurrentPlaylist.Rows.Count - 1
                Dim RowData As DatabaseHelper.FillMusicPlaylistTrackSummary = TryCast(grdFillMusicCurrentPlaylist.Rows(I).DataBoundItem, DatabaseHelper.FillMusicPlaylistTrackSummary)

                ' Under a filter the slot's own row may be hidden, so the line goes above the
                ' first shown row whose queue index is at or after the slot.
                If RowData IsNot Nothing AndAlso GetCurrentFillMusicQueueIndex(RowData) >= FillMusicQueueDragInsertIndex Then
                    Dim RowRect As Rectangle = grdFillMusicCurrentPlaylist.GetRowDisplayRectangle(I, True)
                    LineY = RowRect.Top
                    Exit For
                End If
            Next
        End If

        ' A row that is scrolled out of view has an empty rectangle, so its Top is 0. This clamp
        ' keeps the line from being drawn over the headers.
        If LineY < grdFillMusicCurrentPlaylist.ColumnHeadersHeight Then
            LineY = grdFillMusicCurrentPlaylist.ColumnHeadersHeight
        End If

        Using LinePen As New Pen(Color.Black, 3)
            e.Graphics.DrawLine(LinePen, 0, LineY, grdFillMusicCurrentPlaylist.ClientSize.Width, LineY)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the selected folder tracks in top-to-bottom grid order. It returns an empty list,
    ''' never Nothing, when there is no grid or no selection.
    ''' </summary>
    Private Function GetSelectedFillMusicFolderTrackItemsForDrag() As List(Of DatabaseHelper.FillMusicTrackSummary)
        Dim Tracks As New List(Of DatabaseHelper.FillMusicTrackSummary)()

        If grdFillMusicFolderTracks Is Nothing Then
            Return Tracks
        End If

        If grdFillMusicFolderTracks.SelectedRows.Count = 0 Then
            Return Tracks
        End If

        Dim SelectedRows As New List(Of DataGridViewRow)()

        For I As Integer = 0 To grdFillMusicFolderTracks.SelectedRows.Count - 1
            SelectedRows.Add(grdFillMusicFolderTracks.SelectedRows(I))
        Next

        ' SelectedRows can be in selection order rather than grid order, so the rows are sorted by
        ' Index so that dragged tracks keep their displayed order.
        SelectedRows.Sort(Function(FirstRow As DataGridViewRow, SecondRow As DataGridViewRow) FirstRow.Index.CompareTo(SecondRow.Index))

        For I As Integer = 0 To SelectedRows.Count - 1
            Dim Track As DatabaseHelper.FillMusicTrackSummary = TryCast(SelectedRows(I).DataBoundItem, DatabaseHelper.FillMusicTrackSummary)

            ' Rows that are not bound to a track summary are left out of the drag.
            If Track Is Nothing Then
                Continue For
            End If

            Tracks.Add(Track)
        Next

        Return Tracks
    End Function

End Class

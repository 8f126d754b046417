' Drives the presenter's singer queue grid: disambiguated singer names, row selection, keyboard
' and double-click actions, the right-click menu, drag-and-drop reordering and row highlighting. A
' drag is armed in MouseDown, which records the entry ID, its held flag and the start point.
' MouseMove starts DoDragDrop with the ID as invariant text once the pointer leaves the system
' drag rectangle. DragOver keeps QueueDragInsertIndex current for Paint to draw an insert line,
' and DragDrop parses the ID and routes it to a promotion or reorder mutation depending on the
' held flag and the drop slot. Most grid event handlers do nothing while BindingUpdateInProgress
' is set. ApplyMissingQueueFileRowFormatting reads the ID set that UpdateMissingQueueFileEntries
' rebuilds, so the set must be rebuilt before rows are restyled.
Imports System.Globalization

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

#Region "Singer Queue"

    ' Bold font shared by all highlighted queue rows, made from the grid's cell font.
    Private QueueRowBoldFont As Font

    ''' <summary>
    ''' Sets PresenterSinger on each entry, adding " (#ID)" when more than one singer at the venue
    ''' shares the displayed name. For example, if two venue singers are named "Sam" and the count
    ''' for "SAM" is 2, the entry with SingerID 12 shows "Sam (#12)". A count of 1 or a missing key
    ''' keeps the plain name.
    ''' </summary>
    Private Sub ApplyPresenterSingerNamesToQueueEntries(ByVal QueueEntries As List(Of DatabaseHelper.QueueEntrySummary))

        ' Without a list or a venue, nothing is written, so PresenterSinger keeps whatever value
        ' it already had.
        If QueueEntries Is Nothing OrElse CurrentVenueID <= 0 Then
            Exit Sub
        End If

        ' The names are gathered so that one batched lookup can return all counts; null entries
        ' contribute no name.
        Dim SingerNames As New List(Of String)
        For Each QueueEntry In QueueEntries

            If QueueEntry IsNot Nothing Then
                SingerNames.Add(QueueEntry.Singer)
            End If
        Next

        ' The lookup below uses trimmed, upper-invariant names as keys, so " sam " and "Sam" read
        ' the same count.
        Dim SingerNameMatchCounts As Dictionary(Of String, Integer) = DatabaseHelper.GetVenueSingerNameMatchCounts(CurrentVenueID, SingerNames)
        For QueueIndex As Integer = 0 To QueueEntries.Count - 1
            Dim QueueEntry As DatabaseHelper.QueueEntrySummary = QueueEntries(QueueIndex)
            ' Starts from the plain name, so entries with no singer ID or a blank name keep it
            ' unchanged.
            QueueEntry.PresenterSinger = QueueEntry.Singer

            If QueueEntry.SingerID <= 0 Then
                Continue For
            End If

            Dim SingerDisplayKey As String = If(QueueEntry.Singer, "").Trim.ToUpperInvariant
            If String.IsNullOrWhiteSpace(SingerDisplayKey) Then
                Continue For
            End If

            Dim SingerMatchCount As Integer = 0
            If SingerNameMatchCounts.ContainsKey(SingerDisplayKey) Then
                SingerMatchCount = SingerNameMatchCounts(SingerDisplayKey)
            End If

            ' Only a shared name gets the ID suffix; a unique name stays as entered.
            If SingerMatchCount > 1 Then
                QueueEntry.PresenterSinger = QueueEntry.Singer & " (#" & QueueEntry.SingerID.ToString & ")"
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scans the rows in order and selects the first one bound to this ID, making its Singer cell
    ''' current so CurrentRow, which the edit and remove actions read, points at it. IDs of zero or
    ''' less are ignored, and if no row matches, the selection is left as it was.
    ''' </summary>
    Private Sub SelectQueueEntryByID(ByVal QueueEntryID As Integer)

        If QueueEntryID <= 0 Then
            Exit Sub
        End If

        For Rows As Integer = 0 To grdSingerQueue.Rows.Count - 1
            Dim SelectedQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(grdSingerQueue.Rows(Rows).DataBoundItem, DatabaseHelper.QueueEntrySummary)
            If SelectedQueueEntry IsNot Nothing AndAlso SelectedQueueEntry.QueueEntryID = QueueEntryID Then
                grdSingerQueue.ClearSelection()
                grdSingerQueue.Rows(Rows).Selected = True
                grdSingerQueue.CurrentCell = grdSingerQueue.Rows(Rows).Cells("Singer")
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Enter starts the selected queued performance and Delete removes the selected entry after
    ''' confirmation. Other keys pass through to the grid.
    ''' </summary>
    Private Sub grdSingerQueue_KeyDown(sender As Object, e As KeyEventArgs) Handles grdSingerQueue.KeyDown
        If grdSingerQueue.BindingUpdateInProgress Then
            Exit Sub
        End If

        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Return Then
            ' Marking the key handled and suppressed stops the grid's own Enter handling from
            ' moving the current row before the performance starts.
            e.Handled = True
            e.SuppressKeyPress = True
            StartSelectedQueuedPerformance()
            Exit Sub
        End If

        If e.KeyCode = Keys.Delete Then
            e.Handled = True
            e.SuppressKeyPress = True
            RemoveSelectedQueueEntry()
        End If
    End Sub

    Private Sub grdSingerQueue_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdSingerQueue.CellDoubleClick

        ' A RowIndex of -1 is a column-header double-click, which has no entry to edit.
        If grdSingerQueue.BindingUpdateInProgress OrElse e.RowIndex < 0 Then
            Exit Sub
        End If

        EditSelectedQueueEntry()
    End Sub

    ''' <summary>
    ''' Opens the repertoire dialog modally for the current row and refreshes the queue only when it
    ''' closes with OK. It does nothing with no show, no current row or a holding separator. While
    ''' the dialog is open, its QueueChanged and OnlineRequestStatusChangeRequested events go to
    ''' this form's handlers.
    ''' </summary>
    Private Sub EditSelectedQueueEntry()

        If grdSingerQueue.BindingUpdateInProgress OrElse CurrentShowID <= 0 OrElse grdSingerQueue.CurrentRow Is Nothing Then
            Exit Sub
        End If

        Dim SelectedQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(grdSingerQueue.CurrentRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)
        If SelectedQueueEntry Is Nothing OrElse SelectedQueueEntry.IsHoldingSeparator Then
            Exit Sub
        End If

        ' Capture the row identity before opening the child dialog. The child dialog
        ' can trigger queue-change notifications while it is open, and the grid row
        ' object or selected singer text may no longer be a reliable way to refresh
        ' the same queue row after saving.
        Dim QueueEntryID As Integer = SelectedQueueEntry.QueueEntryID

        Dim SearchTrack As New TrackSearchResult
        SearchTrack.TrackID = SelectedQueueEntry.TrackID
        SearchTrack.DiscCode = SelectedQueueEntry.DiscCode
        SearchTrack.Artist = SelectedQueueEntry.Artist
        SearchTrack.Title = SelectedQueueEntry.Song

        ' The Using block disposes the dialog on every path, including the early exit below on a
        ' non-OK result.
        Using NewRepertoireForm As New frmSingerRepertoire(CurrentShowID, CurrentVenueID, SelectedQueueEntry, False)
            AddHandler NewRepertoireForm.QueueChanged, AddressOf SingerRepertoire_QueueChanged
            AddHandler NewRepertoireForm.OnlineRequestStatusChangeRequested, AddressOf SingerRepertoire_OnlineRequestStatusChangeRequested
            KaraPlayerDiagnosticsHelper.LogEvent("Edit Queued Singer dialog opening. QueueEntryID=" & QueueEntryID.ToString & "; ShowID=" & CurrentShowID.ToString)
            Dim DialogResult As DialogResult = NewRepertoireForm.ShowDialog(Me)
            KaraPlayerDiagnosticsHelper.LogEvent("Edit Queued Singer dialog closed. DialogResult=" & DialogResult.ToString & "; QueueEntryID=" & QueueEntryID.ToString)

            ' Cancel or any other non-OK result leaves the queue as the dialog's own notifications
            ' left it.
            If DialogResult <> DialogResult.OK Then
                Exit Sub
            End If
        End Using

        ' Refresh the queue from the exact queue entry captured before the
        ' Edit Queued Singer dialog opened.
        KaraPlayerDiagnosticsHelper.LogEvent("Presenter queue refresh requested after Edit Queued Singer save. QueueEntryID=" & QueueEntryID.ToString)
        ' The refresh is keyed by the ID captured before the dialog opened, not by the current
        ' row.
        RefreshSingerQueue(QueueEntryID, "Edit Queued Singer save", 0)
        KaraPlayerDiagnosticsHelper.LogEvent("Presenter queue refresh completed after Edit Queued Singer save. QueueEntryID=" & QueueEntryID.ToString)
    End Sub

    ''' <summary>
    ''' Resolves the current row's entry and passes it on. Holding separators cannot be removed this
    ''' way.
    ''' </summary>
    Private Sub RemoveSelectedQueueEntry()

        If CurrentShowID <= 0 OrElse grdSingerQueue.CurrentRow Is Nothing Then
            Exit Sub
        End If

        Dim SelectedQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(grdSingerQueue.CurrentRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)
        If SelectedQueueEntry Is Nothing OrElse SelectedQueueEntry.IsHoldingSeparator Then
            Exit Sub
        End If

        RemoveQueueEntryFromQueue(SelectedQueueEntry)
    End Sub

    ''' <summary>
    ''' Asks for confirmation, showing the singer and song, and removes the entry only when the user
    ''' chooses Remove Singer. The context menu also calls this directly for held entries, using the
    ''' entry object captured when the menu was built.
    ''' </summary>
    Private Sub RemoveQueueEntryFromQueue(ByVal SelectedQueueEntry As DatabaseHelper.QueueEntrySummary)

        If CurrentShowID <= 0 OrElse SelectedQueueEntry Is Nothing OrElse SelectedQueueEntry.IsHoldingSeparator Then
            Exit Sub
        End If

        Dim ConfirmationMessage As String = "Remove this singer and song from the queue?" & Environment.NewLine & Environment.NewLine &
                                            "Singer: " & SelectedQueueEntry.Singer & Environment.NewLine &
                                            "Song: " & SelectedQueueEntry.Song & Environment.NewLine & Environment.NewLine &
                                            "If this song came from an online request, it will also be removed from the singer's phone status page."

        ' Choosing Keep Singer in Queue, or closing the dialog, returns False and nothing is
        ' removed.
        If Not frmKaraPlayerDialog.ShowConfirmation(Me,
                                                    "Remove Singer from Queue",
                                                    ConfirmationMessage,
                                                    "Remove Singer",
                                                    "Keep Singer in Queue",
                                                    KaraPlayerDialogIcon.Question) Then
            Exit Sub
        End If

        ' Only the entry ID and the error texts are passed; the removal and any error reporting
        ' happen inside the mutation helper.
        ExecuteQueueRemoveMutation(SelectedQueueEntry.QueueEntryID,
                                   "Queue Removal Error",
                                   "The selected singer could not be removed from the queue.")
    End Sub

    ''' <summary>
    ''' Promotes the entry to active index 0, the same index scale that drag-and-drop uses when it
    ''' converts a display slot with GetActiveInsertIndexFromDisplayIndex.
    ''' </summary>
    Private Sub MakeQueueEntryNextSinger(ByVal QueueEntryID As Integer)

        If CurrentShowID <= 0 OrElse QueueEntryID <= 0 Then
            Exit Sub
        End If

        ExecuteQueuePromotionMutation("make next singer",
                                      QueueEntryID,
                                      0,
                                      "Queue Promotion Error",
                                      "The selected singer could not be moved to the next singer position.")
    End Sub

    Private Sub MoveQueueEntryToEndOfQueue(ByVal QueueEntryID As Integer)

        If CurrentShowID <= 0 OrElse QueueEntryID <= 0 Then
            Exit Sub
        End If

        ' Integer.MaxValue is used as the target active index, a position beyond any real queue
        ' length, so the requested place is after every existing entry.
        ExecuteQueuePromotionMutation("move queue entry to end",
                                      QueueEntryID,
                                      Integer.MaxValue,
                                      "Queue Promotion Error",
                                      "The selected singer could not be moved to the end of the active queue.")
    End Sub

    Private Sub MarkQueueEntryAsMissed(ByVal QueueEntryID As Integer)
        MarkQueueEntryAsHoldingStatus(QueueEntryID, "Missed")
    End Sub

    Private Sub MarkQueueEntryAsReserve(ByVal QueueEntryID As Integer)
        MarkQueueEntryAsHoldingStatus(QueueEntryID, "Reserve")
    End Sub

    ''' <summary>
    ''' Trims the status and passes the entry ID and "Missed" as the last two arguments only when
    ''' the status is Missed, in any case; every other status passes 0 and an empty string. For
    ''' example, Reserve for entry 57 becomes (57, "Reserve", 0, "").
    ''' </summary>
    Private Sub MarkQueueEntryAsHoldingStatus(ByVal QueueEntryID As Integer, ByVal HoldingStatus As String)

        If CurrentShowID <= 0 OrElse QueueEntryID <= 0 Then
            Exit Sub
        End If

        Dim NormalizedAction As String = If(HoldingStatus, "").Trim
        ExecuteQueueHoldingStatusMutation(QueueEntryID,
                                          NormalizedAction,
                                          If(String.Equals(NormalizedAction, "Missed", StringComparison.OrdinalIgnoreCase), QueueEntryID, 0),
                                          If(String.Equals(NormalizedAction, "Missed", StringComparison.OrdinalIgnoreCase), "Missed", ""))
    End Sub

    ''' <summary>
    ''' Stores the slot where the insert line is drawn, with -1 meaning no line. The grid is
    ''' repainted only when the slot changes, so repeated DragOver events over the same slot cause
    ''' no extra redraws.
    ''' </summary>
    Private Sub SetQueueDragInsertIndex(ByVal NewInsertIndex As Integer)
        If QueueDragInsertIndex = NewInsertIndex Then
            Exit Sub
        End If

        QueueDragInsertIndex = NewInsertIndex
        If grdSingerQueue IsNot Nothing Then
            grdSingerQueue.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Maps a grid client point to an insert slot. Over a row it returns that row's index, meaning
    ''' insert before it; over the column headers it returns 0; and below the last row it returns
    ''' Rows.Count, meaning the end. With 5 rows, a point on row 2 gives 2 and a point under the
    ''' rows gives 5. An empty grid gives 0, and a missing grid gives -1.
    ''' </summary>
    Private Function GetQueueDragInsertIndexFromClientPoint(ByVal ClientPoint As Point) As Integer
        If grdSingerQueue Is Nothing Then
            Return -1
        End If

        If grdSingerQueue.Rows.Count = 0 Then
            Return 0
        End If

        Dim HitTestInfo As DataGridView.HitTestInfo = grdSingerQueue.HitTest(ClientPoint.X, ClientPoint.Y)
        If HitTestInfo.RowIndex >= 0 Then
            Return HitTestInfo.RowIndex
        End If

        If ClientPoint.Y < grdSingerQueue.ColumnHeadersHeight Then
            Return 0
        End If

        Return grdSingerQueue.Rows.Count
    End Function

    ''' <summary>
    ''' Clears any drag left from an earlier press, then selects the row under the pointer. A
    ''' right-click opens the context menu for any row except a separator. A left-click on a
    ''' non-separator arms a drag by recording the entry ID, its held flag and the start point; the
    ''' drag only begins in MouseMove.
    ''' </summary>
    Private Sub grdSingerQueue_MouseDown(sender As Object, e As MouseEventArgs) Handles grdSingerQueue.MouseDown
        If grdSingerQueue.BindingUpdateInProgress Then
            Exit Sub
        End If

        ' State is reset before the hit test, so a click on empty space or on a separator leaves
        ' no armed drag and no stale insert line.
        DraggedQueueEntryID = 0
        DraggedQueueEntryWasHeld = False
        QueueDragInsertIndex = -1
        If grdSingerQueue IsNot Nothing Then
            grdSingerQueue.Invalidate()
        End If

        Dim HitTestInfo As DataGridView.HitTestInfo = grdSingerQueue.HitTest(e.X, e.Y)
        If HitTestInfo.RowIndex < 0 Then
            Exit Sub
        End If

        Dim ClickedRow As DataGridViewRow = grdSingerQueue.Rows(HitTestInfo.RowIndex)
        Dim SelectedQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(ClickedRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)
        If SelectedQueueEntry Is Nothing Then
            Exit Sub
        End If

        ' Selecting the row and making its Singer cell current first keeps CurrentRow on the
        ' clicked entry, so the menu, Enter and Delete all act on the same row.
        grdSingerQueue.ClearSelection()
        ClickedRow.Selected = True
        grdSingerQueue.CurrentCell = ClickedRow.Cells("Singer")

        Dim RightButtonPressed As Boolean = e.Button = MouseButtons.Right
        If RightButtonPressed Then
            If Not SelectedQueueEntry.IsHoldingSeparator Then
                ShowSingerQueueContextMenu(SelectedQueueEntry, e.Location)
            End If
            Exit Sub
        End If

        If e.Button = MouseButtons.Left AndAlso Not SelectedQueueEntry.IsHoldingSeparator Then
            DraggedQueueEntryID = SelectedQueueEntry.QueueEntryID
            DraggedQueueEntryWasHeld = SelectedQueueEntry.IsHeldQueueEntry
            QueueDragStartPoint = e.Location
        End If
    End Sub
    ''' <summary>
    ''' Adds the actions for one entry to the menu from GetSingerQueueContextMenu and shows it at
    ''' the click point. Each click handler captures SelectedQueueEntryID or the QueueEntry object
    ''' as they were when the menu was built, so the action targets that entry even if the grid is
    ''' refreshed before the click.
    ''' </summary>
    Private Sub ShowSingerQueueContextMenu(ByVal QueueEntry As DatabaseHelper.QueueEntrySummary, ByVal MenuLocation As Point)
        If QueueEntry Is Nothing OrElse QueueEntry.IsHoldingSeparator Then
            Exit Sub
        End If

        Dim SelectedQueueEntryID As Integer = QueueEntry.QueueEntryID
        Dim QueueEntryIsHeld As Boolean = QueueEntry.IsHeldQueueEntry
        ' Computed once and used both to offer the calling actions and to disable Make next
        ' singer.
        Dim QueueEntryIsFirstDisplayed As Boolean = QueueEntryIsFirstActiveDisplayedQueueEntry(SelectedQueueEntryID)
        Dim QueueContextMenu As ContextMenuStrip = GetSingerQueueContextMenu()

        ' Calling actions require an entry that can be called, is not held and is first among the
        ' active displayed entries.
        If QueueEntryCanBeCalledOrDisplayedAsNextSinger(QueueEntry) AndAlso Not QueueEntryIsHeld Then

            ' Calling actions are shown only while the selected singer is displayed
            ' first among the active queued singers.
            If QueueEntryIsFirstDisplayed Then

                ' An entry already called gets Call Singer Again, disabled while karaoke playback
                ' is active, and Change back to Queued. An uncalled entry gets Call Singer Now.
                If QueueEntry.IsCalled Then
                    Dim CallSingerAgainMenuItem As New ToolStripMenuItem("Call Singer Again")
                    CallSingerAgainMenuItem.Enabled = Not IsKaraokePlaybackActive()
                    AddHandler CallSingerAgainMenuItem.Click, Sub()
                                                                   CallQueueEntryAgainFromPresenter(SelectedQueueEntryID)
                                                               End Sub
                    QueueContextMenu.Items.Add(CallSingerAgainMenuItem)

                    Dim ChangeBackToQueuedMenuItem As New ToolStripMenuItem("Change back to Queued")
                    AddHandler ChangeBackToQueuedMenuItem.Click, Sub()
                                                                     ChangeQueueEntryBackToQueuedFromPresenter(SelectedQueueEntryID)
                                                                 End Sub
                    QueueContextMenu.Items.Add(ChangeBackToQueuedMenuItem)
                Else
                    Dim CallSingerNowMenuItem As New ToolStripMenuItem("Call Singer Now")
                    AddHandler CallSingerNowMenuItem.Click, Sub()
                                                                CallQueueEntryNowFromPresenter(SelectedQueueEntryID)
                                                            End Sub
                    QueueContextMenu.Items.Add(CallSingerNowMenuItem)
                End If

                QueueContextMenu.Items.Add(New ToolStripSeparator)
            End If
        End If

        ' The action is disabled when the selected singer is already displayed first
        ' among the active queued singers.
        Dim MakeNextSingerMenuItem As New ToolStripMenuItem("Make next singer") With {.Enabled = Not QueueEntryIsFirstDisplayed}
        ' Held entries also get this item, so it can move them from the holding area straight to
        ' the front of the active queue.
        AddHandler MakeNextSingerMenuItem.Click, Sub()
                                                     MakeQueueEntryNextSinger(SelectedQueueEntryID)
                                                 End Sub
        QueueContextMenu.Items.Add(MakeNextSingerMenuItem)

        ' Hosts can send a text message to a queued online-request performer. The
        ' action is enabled only where no message is being sent, the desktop online
        ' path is enabled and the queue entry's linked online request can be messaged.
        Dim LinkedOnlineRequest As DatabaseHelper.OnlineRequestSummary = GetLinkedOnlineRequestForQueueEntry(QueueEntry)
        ' The enabled state is worked out once, when the menu is built, from the sending flag, the
        ' desktop setting and the linked request, which may be Nothing.
        Dim MessageSingerMenuItem As New ToolStripMenuItem("Message singer...") With {
            .Enabled = Not SingerMessageSending AndAlso
                       CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso
                       CanMessageQueuedSinger(LinkedOnlineRequest)
        }
        MessageSingerMenuItem.ToolTipText = "Send to the phone linked to this queued online request."
        ' Because the handler is an Async Sub, the click returns at the first Await and the send
        ' continues after the menu closes.
        AddHandler MessageSingerMenuItem.Click, Async Sub()
                                                    Await SendSingerMessageAsync(LinkedOnlineRequest, QueueEntry)
                                                End Sub
        QueueContextMenu.Items.Add(MessageSingerMenuItem)

        ' Blocking is offered only for a linked request that has a positive remote ID and a
        ' non-blank requester token.
        If LinkedOnlineRequest IsNot Nothing AndAlso LinkedOnlineRequest.RemoteRequestID > 0 AndAlso Not String.IsNullOrWhiteSpace(LinkedOnlineRequest.RequesterToken) Then
            Dim BlockSingerMenuItem As New ToolStripMenuItem("Block online requests from this singer")
            AddHandler BlockSingerMenuItem.Click, Sub()
                                                      BlockLinkedOnlineRequesterFromQueue(QueueEntry)
                                                  End Sub
            QueueContextMenu.Items.Add(BlockSingerMenuItem)
        End If

        ' Held entries get Move to end and Remove. Active entries instead get Mark as Missed and
        ' Mark as Reserve after a separator, which moves them into the holding area.
        If QueueEntryIsHeld Then
            Dim MoveToEndMenuItem As New ToolStripMenuItem("Move to end of queue")
            AddHandler MoveToEndMenuItem.Click, Sub()
                                                    MoveQueueEntryToEndOfQueue(SelectedQueueEntryID)
                                                End Sub
            QueueContextMenu.Items.Add(MoveToEndMenuItem)

            Dim RemoveFromQueueMenuItem As New ToolStripMenuItem("Remove from queue")
            AddHandler RemoveFromQueueMenuItem.Click, Sub()
                                                          RemoveQueueEntryFromQueue(QueueEntry)
                                                      End Sub
            QueueContextMenu.Items.Add(RemoveFromQueueMenuItem)
        Else
            QueueContextMenu.Items.Add(New ToolStripSeparator)

            Dim MarkAsMissedMenuItem As New ToolStripMenuItem("Mark as Missed")
            AddHandler MarkAsMissedMenuItem.Click, Sub()
                                                       MarkQueueEntryAsMissed(SelectedQueueEntryID)
                                                   End Sub
            Dim MarkAsReserveMenuItem As New ToolStripMenuItem("Mark as Reserve")
            AddHandler MarkAsReserveMenuItem.Click, Sub()
                                                        MarkQueueEntryAsReserve(SelectedQueueEntryID)
                                                    End Sub
            QueueContextMenu.Items.Add(MarkAsMissedMenuItem)
            QueueContextMenu.Items.Add(MarkAsReserveMenuItem)
        End If

        QueueContextMenu.Show(grdSingerQueue, MenuLocation)
    End Sub
    ''' <summary>
    ''' Starts the drag once the left button is down, a drag is armed and the pointer leaves a
    ''' rectangle of size SystemInformation.DragSize centred on the press point. With a 4 by 4 size
    ''' and a press at (100, 50), the rectangle spans x 98 to 101 and y 48 to 51, and a move to x
    ''' 102 starts the drag.
    ''' </summary>
    Private Sub grdSingerQueue_MouseMove(sender As Object, e As MouseEventArgs) Handles grdSingerQueue.MouseMove
        If grdSingerQueue.BindingUpdateInProgress OrElse
           e.Button <> MouseButtons.Left OrElse
           DraggedQueueEntryID <= 0 Then
            Exit Sub
        End If

        Dim DragSize As Size = SystemInformation.DragSize
        Dim DragRectangle As New Rectangle(QueueDragStartPoint.X - CInt(DragSize.Width / 2),
                                           QueueDragStartPoint.Y - CInt(DragSize.Height / 2),
                                           DragSize.Width,
                                           DragSize.Height)

        If Not DragRectangle.Contains(e.Location) Then
            ' The payload is the ID as invariant text, which DragDrop parses back. DoDragDrop does
            ' not return until the drop ends, so the reset below runs after the DragDrop handler.
            ' Clearing the ID also stops a second drag from starting during the same press.
            grdSingerQueue.DoDragDrop(DraggedQueueEntryID.ToString(CultureInfo.InvariantCulture), DragDropEffects.Move)
            DraggedQueueEntryID = 0
            QueueDragInsertIndex = -1
            grdSingerQueue.Invalidate()
        End If
    End Sub
    Private Sub grdSingerQueue_DragOver(sender As Object, e As DragEventArgs) Handles grdSingerQueue.DragOver
        If grdSingerQueue.BindingUpdateInProgress Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If

        ' Any text data is accepted as a move. The slot under the pointer goes through
        ' GetAdjustedQueueDragDisplayIndex before it is stored for Paint.
        If e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.Text) Then
            e.Effect = DragDropEffects.Move
            Dim ClientPoint As Point = grdSingerQueue.PointToClient(New Point(e.X, e.Y))
            Dim DisplayIndex As Integer = GetQueueDragInsertIndexFromClientPoint(ClientPoint)
            Dim AdjustedDisplayIndex As Integer = GetAdjustedQueueDragDisplayIndex(DisplayIndex)
            SetQueueDragInsertIndex(AdjustedDisplayIndex)
        Else
            e.Effect = DragDropEffects.None
            SetQueueDragInsertIndex(-1)
        End If
    End Sub

    Private Sub grdSingerQueue_DragLeave(sender As Object, e As EventArgs) Handles grdSingerQueue.DragLeave
        ' Leaving the grid removes the insert line, so a drag that ends elsewhere leaves nothing
        ' drawn.
        SetQueueDragInsertIndex(-1)
    End Sub

    ''' <summary>
    ''' Parses the dragged ID from the text payload, ignoring anything non-numeric, and works out
    ''' the drop slot from the drop point. It then routes the move by the held flag recorded in
    ''' MouseDown.
    ''' </summary>
    Private Sub grdSingerQueue_DragDrop(sender As Object, e As DragEventArgs) Handles grdSingerQueue.DragDrop
        If grdSingerQueue.BindingUpdateInProgress Then
            Exit Sub
        End If

        If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.Text) Then
            SetQueueDragInsertIndex(-1)
            Exit Sub
        End If

        Dim DraggedIDText As String = Convert.ToString(e.Data.GetData(DataFormats.Text))
        Dim DraggedID As Integer = 0
        If Not Integer.TryParse(DraggedIDText, DraggedID) Then
            SetQueueDragInsertIndex(-1)
            Exit Sub
        End If

        Dim ClientPoint As Point = grdSingerQueue.PointToClient(New Point(e.X, e.Y))
        Dim NewInsertIndex As Integer = GetQueueDragInsertIndexFromClientPoint(ClientPoint)
        ' The slot is negative only when the grid is missing; it then falls back to the end
        ' position.
        If NewInsertIndex < 0 Then
            NewInsertIndex = grdSingerQueue.Rows.Count
        End If

        Try
            ' A held entry dropped at or above the active row count is promoted into the active
            ' queue; a lower drop reorders it within the holding area. For example, if
            ' GetActiveQueueGridRowCount returns 4, slot 3 or 4 promotes the entry and slot 6
            ' reorders it among the held entries. An entry that was not held is always reordered
            ' within the active queue.
            If DraggedQueueEntryWasHeld Then
                Dim TotalActiveQueueGridRows As Integer = GetActiveQueueGridRowCount()

                If NewInsertIndex <= TotalActiveQueueGridRows Then
                    ExecuteQueuePromotionMutation("drag held queue entry to active queue",
                                                  DraggedID,
                                                  GetActiveInsertIndexFromDisplayIndex(NewInsertIndex),
                                                  "Queue Reordering Error",
                                                  "The singer queue order could not be changed.")
                Else
                    ExecuteHeldQueueReorderMutation("drag held queue entry within holding area",
                                                    DraggedID,
                                                    GetHeldInsertIndexFromDisplayIndex(NewInsertIndex),
                                                    "Queue Reordering Error",
                                                    "The singer queue order could not be changed.")
                End If
            Else
                ExecuteActiveQueueReorderMutation("drag active queue entry",
                                                  DraggedID,
                                                  GetActiveInsertIndexFromDisplayIndex(NewInsertIndex),
                                                  "Queue Reordering Error",
                                                  "The singer queue order could not be changed.")
            End If
        Catch ex As Exception
            ' Any exception thrown while converting indexes or running the chosen mutation is
            ' reported here instead of escaping the drag-drop event.
            frmKaraPlayerDialog.ShowError(Me,
                                          "Queue Reordering Error",
                                          "The singer queue order could not be changed." & Environment.NewLine & Environment.NewLine & ex.Message,
                                          "OK")
        Finally
            ' Finally clears the drag state and the insert line whether the move succeeded or
            ' failed.
            DraggedQueueEntryID = 0
            DraggedQueueEntryWasHeld = False
            SetQueueDragInsertIndex(-1)
        End Try
    End Sub
    ''' <summary>
    ''' Determine whether a queued track has a usable playable file location.
    ''' Delegates to TrackHasUsableFileLocation.
    ''' </summary>
    Private Function QueuedTrackHasUsableFileLocation(ByVal QueueEntry As DatabaseHelper.QueueEntrySummary,
                                                      ByVal ActiveLibraryFolder As String) As Boolean

        ' An absent entry counts as having no usable file.
        If QueueEntry Is Nothing Then
            Return False
        End If

        Return TrackHasUsableFileLocation(QueueEntry.TrackID, ActiveLibraryFolder)
    End Function
    ''' <summary>
    ''' Rebuild the list of singer queue entries whose resolved track file is not
    ''' currently usable. These entries are kept visible and can be managed normally,
    ''' but the presenter highlights them so the KJ can see which entries will fail
    ''' when the queue reaches them.
    ''' </summary>
    Private Sub UpdateMissingQueueFileEntries(ByVal QueueEntries As List(Of DatabaseHelper.QueueEntrySummary))

        ' Clearing first means entries that have left the queue, or whose files are now usable,
        ' are no longer flagged; null or empty input leaves the set empty.
        MissingQueueFileEntryIDs.Clear()

        If QueueEntries Is Nothing OrElse QueueEntries.Count = 0 Then
            Exit Sub
        End If

        ' The library folder text is trimmed and used as it is; if the text box is missing, an
        ' empty string is passed.
        Dim ActiveLibraryFolder As String = ""

        If txtLibraryFolder IsNot Nothing Then
            ActiveLibraryFolder = txtLibraryFolder.Text.Trim
        End If

        For QueueIndex As Integer = 0 To QueueEntries.Count - 1
            Dim QueueEntry As DatabaseHelper.QueueEntrySummary = QueueEntries(QueueIndex)

            ' Placeholders have no song to check; they get their own styling instead.
            If QueueEntry Is Nothing OrElse QueueEntry.IsSingerPlaceholder Then
                Continue For
            End If

            If Not QueuedTrackHasUsableFileLocation(QueueEntry, ActiveLibraryFolder) Then
                MissingQueueFileEntryIDs.Add(QueueEntry.QueueEntryID)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Apply visual highlighting for queue entries whose track file cannot currently be
    ''' resolved to a usable playable file, as well as placeholder rows, held entries
    ''' and holding separators.
    ''' </summary>
    Private Sub ApplyMissingQueueFileRowFormatting()

        If grdSingerQueue Is Nothing Then
            Exit Sub
        End If

        ' The grid's cell font changes with scaling, so the bold font is made again when its size
        ' no longer matches. The one it replaces is released once every row has been restyled.
        Dim ReplacedBoldFont As Font = Nothing
        ' Rebuilt when missing or when its size no longer matches the grid's cell font, so every
        ' bold row uses the same current font.
        If QueueRowBoldFont Is Nothing OrElse QueueRowBoldFont.Size <> grdSingerQueue.DefaultCellStyle.Font.Size Then
            ReplacedBoldFont = QueueRowBoldFont
            QueueRowBoldFont = New Font(grdSingerQueue.DefaultCellStyle.Font, FontStyle.Bold)
        End If

        ' Each row is first reset to the grid's default colours, font and empty tooltips, so a row
        ' whose status changed keeps no highlighting from an earlier pass.
        For Each ExistingRow As DataGridViewRow In grdSingerQueue.Rows

            Dim QueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(ExistingRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)

            ExistingRow.DefaultCellStyle.ForeColor = grdSingerQueue.DefaultCellStyle.ForeColor
            ExistingRow.DefaultCellStyle.BackColor = grdSingerQueue.DefaultCellStyle.BackColor
            ExistingRow.DefaultCellStyle.SelectionForeColor = grdSingerQueue.DefaultCellStyle.SelectionForeColor
            ExistingRow.DefaultCellStyle.SelectionBackColor = grdSingerQueue.DefaultCellStyle.SelectionBackColor
            ExistingRow.DefaultCellStyle.Font = grdSingerQueue.DefaultCellStyle.Font

            For Each ExistingCell As DataGridViewCell In ExistingRow.Cells
                ExistingCell.ToolTipText = ""
                ExistingCell.Style.Font = grdSingerQueue.DefaultCellStyle.Font
            Next

            If QueueEntry IsNot Nothing Then

                ' Only the first matching case applies, in the order separator, placeholder, held,
                ' missing file. A held entry whose file is missing therefore shows the held
                ' colours and tooltip, not the missing-file ones.
                If QueueEntry.IsHoldingSeparator Then

                    ExistingRow.DefaultCellStyle.BackColor = Color.Gainsboro
                    ExistingRow.DefaultCellStyle.ForeColor = Color.DimGray
                    ExistingRow.DefaultCellStyle.SelectionBackColor = Color.Gainsboro
                    ExistingRow.DefaultCellStyle.SelectionForeColor = Color.DimGray
                    ExistingRow.DefaultCellStyle.Font = QueueRowBoldFont
                    For Each ExistingCell As DataGridViewCell In ExistingRow.Cells
                        ExistingCell.ToolTipText = "Holding area separator. This is not a playable queue entry."
                    Next

                ElseIf QueueEntry.IsSingerPlaceholder Then

                    ExistingRow.DefaultCellStyle.ForeColor = Color.Red
                    ExistingRow.DefaultCellStyle.SelectionForeColor = Color.White
                    ExistingRow.DefaultCellStyle.Font = QueueRowBoldFont
                    For Each ExistingCell As DataGridViewCell In ExistingRow.Cells
                        ExistingCell.ToolTipText = "This singer is being kept in the queue but no song has been assigned yet."
                    Next

                ElseIf QueueEntry.IsHeldQueueEntry Then

                    ' Missed held entries are shown in red tones; any other held status, such as
                    ' Reserve, is shown in orange tones.
                    If String.Equals(QueueEntry.Status, "Missed", StringComparison.OrdinalIgnoreCase) Then
                        ExistingRow.DefaultCellStyle.ForeColor = Color.Firebrick
                        ExistingRow.DefaultCellStyle.SelectionForeColor = Color.White
                        ExistingRow.DefaultCellStyle.BackColor = Color.MistyRose
                        ExistingRow.DefaultCellStyle.SelectionBackColor = Color.Firebrick
                    Else
                        ExistingRow.DefaultCellStyle.ForeColor = Color.DarkOrange
                        ExistingRow.DefaultCellStyle.SelectionForeColor = Color.White
                        ExistingRow.DefaultCellStyle.BackColor = Color.OldLace
                        ExistingRow.DefaultCellStyle.SelectionBackColor = Color.DarkOrange
                    End If

                    ' Checking for the column first avoids looking up a cell by a column name the
                    ' grid does not have, which would throw.
                    If grdSingerQueue.Columns.Contains("MediaTypeForPresenter") Then
                        ExistingRow.Cells("MediaTypeForPresenter").Style.Font = QueueRowBoldFont
                    End If

                    For Each ExistingCell As DataGridViewCell In ExistingRow.Cells
                        ExistingCell.ToolTipText = "This singer is in the holding area and is not counted in the active queue time."
                    Next

                ElseIf MissingQueueFileEntryIDs.Contains(QueueEntry.QueueEntryID) Then
                    ExistingRow.DefaultCellStyle.ForeColor = Color.Red
                    ExistingRow.DefaultCellStyle.SelectionForeColor = Color.White
                    ExistingRow.DefaultCellStyle.Font = QueueRowBoldFont
                    For Each ExistingCell As DataGridViewCell In ExistingRow.Cells
                        ExistingCell.ToolTipText = "The file for this queued song is not currently available. Check the selected karaoke folder/drive or refresh the library catalogue."
                    Next
                End If

            End If

        Next

        ' The old bold font is released only after every row's font has been reset, so no row
        ' still uses it once it is disposed.
        If ReplacedBoldFont IsNot Nothing Then
            ReplacedBoldFont.Dispose()
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Draws a 3-pixel black line across the grid at the pending insert slot: at the top of the
    ''' target row, or at the bottom of the last row when the slot is past the end. No line is drawn
    ''' with no pending slot or an empty grid.
    ''' </summary>
    Private Sub grdSingerQueue_Paint(sender As Object, e As PaintEventArgs) Handles grdSingerQueue.Paint
        If QueueDragInsertIndex < 0 OrElse grdSingerQueue Is Nothing OrElse grdSingerQueue.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim InsertLineY As Integer
        If QueueDragInsertIndex >= grdSingerQueue.Rows.Count Then
            Dim LastRowRectangle As Rectangle = grdSingerQueue.GetRowDisplayRectangle(grdSingerQueue.Rows.Count - 1, True)
            ' Bottom - 1 keeps the line inside the last row's rectangle instead of on the pixel
            ' below it.
            InsertLineY = LastRowRectangle.Bottom - 1
        Else
            InsertLineY = grdSingerQueue.GetRowDisplayRectangle(QueueDragInsertIndex, True).Top
        End If

        ' A row that is not on screen gives an empty display rectangle, with a top of 0, so the
        ' line is pushed below the column headers instead of being drawn over them.
        If InsertLineY < grdSingerQueue.ColumnHeadersHeight Then
            InsertLineY = grdSingerQueue.ColumnHeadersHeight
        End If

        Using InsertLinePen As New Pen(Color.Black, 3)
            e.Graphics.DrawLine(InsertLinePen, 0, InsertLineY, grdSingerQueue.ClientSize.Width, InsertLineY)
        End Using
    End Sub
End Class

' Keeps the per-show queue in SQLite ordered. Each entry is either active (Waiting or Interrupted)
' or held (Missed or Reserve), and each of these two lists is numbered 1, 2, 3… in the same
' QueuePosition column. Every public method checks its IDs first. It then enters the database
' write gate, opens a connection and transaction, changes status or order, renumbers whichever
' lists were affected, calls TouchShow, commits, and leaves the gate in a Finally block. Fair
' rotation reads the active list and per-singer performance counts, then gets a new order for
' movable Waiting entries from BuildFairRotationWaitingOrder and ImproveFairRotationTail. It
' writes that order back around the protected and Interrupted slots.
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    Public Shared Sub RemoveQueueEntry(ShowID As Integer, QueueEntryID As Integer)
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")

        ' The write gate is always entered before the connection opens and released in the Finally
        ' below, so an exception thrown anywhere inside cannot leave it held.
        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' The status filter in the WHERE clause makes this a conditional update.
                        ' An entry that is already Removed, belongs to another show or does not
                        ' exist matches no row.
                        Command.CommandText = "UPDATE QueueEntries SET Status = 'Removed' WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status IN ('Waiting', 'Interrupted', 'Missed', 'Reserve');"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        ' Anything other than exactly one affected row aborts the method. The
                        ' exception leaves the Using blocks without Commit, so the transaction is
                        ' discarded by disposal and nothing below runs.
                        If Command.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("The selected singer is no longer available in the queue.")
                    End Using

                    ' This runs in the same transaction, so the linked status change commits or
                    ' fails together with the removal.
                    QueueLinkedOnlineRequestStatusUpdatesCore(Connection, Transaction, QueueEntryID, 0, "Removed")
                    ' The removed entry may have been in either list, so both are renumbered to
                    ' close the gap. For example, active positions 1, 2, 4 become 1, 2, 3.
                    RenumberActiveQueuePositions(Connection, Transaction, ShowID)
                    RenumberHeldQueuePositions(Connection, Transaction, ShowID)

                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Moves an active entry into the holding list under a normalized status and leaves it there
    ''' without picking a holding index. RenumberHeldQueuePositions places it by its old
    ''' QueuePosition value.
    ''' </summary>
    Public Shared Sub MarkQueueEntryAsHoldingStatus(ShowID As Integer, QueueEntryID As Integer, HoldingStatus As String)
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")

        ' Null becomes an empty string, which matches neither status and throws below. Mixed case
        ' and spaces are accepted, so " missed" is stored as "Missed".
        Dim UseStatus = If(HoldingStatus, "").Trim()
        If String.Equals(UseStatus, "Missed", StringComparison.OrdinalIgnoreCase) Then
            UseStatus = "Missed"
        ElseIf String.Equals(UseStatus, "Reserve", StringComparison.OrdinalIgnoreCase) Then
            UseStatus = "Reserve"
        Else
            Throw New ArgumentException("The holding status must be Missed or Reserve.")
        End If

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Only Waiting or Interrupted entries match. An entry that is already held
                        ' cannot be switched between Missed and Reserve here: zero rows are
                        ' affected and the method throws.
                        Command.CommandText = "UPDATE QueueEntries SET Status = $Status WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status IN ('Waiting', 'Interrupted');"
                        Command.Parameters.AddWithValue("$Status", UseStatus)
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        If Command.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("The selected singer is no longer waiting in the active queue.")
                    End Using

                    ' The entry keeps its old active QueuePosition while joining the held list. If
                    ' it was active position 2 and held positions are 1, 2, 3, it ties with held
                    ' position 2, and the QueueEntryID tiebreak decides their order before
                    ' renumbering.
                    RenumberActiveQueuePositions(Connection, Transaction, ShowID)
                    RenumberHeldQueuePositions(Connection, Transaction, ShowID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Puts an active or held entry at a zero-based index in the active list, turning a held entry
    ''' back into Waiting first.
    ''' </summary>
    Public Shared Sub PromoteQueueEntryToActiveIndex(ShowID As Integer, QueueEntryID As Integer, NewIndex As Integer)
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Dim CurrentStatus = ""
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' The status is read first so that only a held entry is rewritten. An
                        ' Interrupted entry keeps its status when it is moved.
                        Command.CommandText = "SELECT Status FROM QueueEntries WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status IN ('Waiting', 'Interrupted', 'Missed', 'Reserve') LIMIT 1;"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        Dim Result = Command.ExecuteScalar()
                        ' ExecuteScalar returns Nothing when no row matches, which covers a wrong
                        ' show, a missing ID and an entry in any other status.
                        If Result Is Nothing OrElse Result Is DBNull.Value Then Throw New InvalidOperationException("The selected singer is no longer available in the queue.")
                        CurrentStatus = Result.ToString()
                    End Using

                    If String.Equals(CurrentStatus, "Missed", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(CurrentStatus, "Reserve", StringComparison.OrdinalIgnoreCase) Then
                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            ' After this update the entry still carries its held QueuePosition. It
                            ' therefore appears somewhere in the active list read below, but its
                            ' place is replaced by the remove-and-insert that follows.
                            Command.CommandText = "UPDATE QueueEntries SET Status = 'Waiting' WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID;"
                            Command.Parameters.AddWithValue("$ShowID", ShowID)
                            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                            Command.ExecuteNonQuery()
                        End Using
                    End If

                    Dim ActiveIDs As New List(Of Integer)
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        Command.CommandText = "SELECT QueueEntryID FROM QueueEntries WHERE ShowID = $ShowID AND Status IN ('Waiting', 'Interrupted') ORDER BY QueuePosition, QueueEntryID;"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Using Reader = Command.ExecuteReader()
                            Do While Reader.Read()
                                ActiveIDs.Add(Reader.GetInt32(0))
                            Loop
                        End Using
                    End Using

                    ' This guards against the entry not showing up as active after the status
                    ' change, before the list is rewritten.
                    If Not ActiveIDs.Contains(QueueEntryID) Then Throw New InvalidOperationException("The selected singer could not be promoted into the active queue.")

                    ActiveIDs.Remove(QueueEntryID)
                    ' The index is clamped against the list without the moved entry. With four
                    ' other active entries, 10 becomes 4 (the end) and -1 becomes 0 (the front).
                    NewIndex = Math.Max(0, Math.Min(NewIndex, ActiveIDs.Count))
                    ActiveIDs.Insert(NewIndex, QueueEntryID)
                    ' Every active entry is rewritten with a position from 1 upward, so this loop
                    ' also serves as the active renumbering.
                    For QueuePositionIndex = 0 To ActiveIDs.Count - 1
                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            Command.CommandText = "UPDATE QueueEntries SET QueuePosition = $QueuePosition WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID;"
                            Command.Parameters.AddWithValue("$QueuePosition", QueuePositionIndex + 1)
                            Command.Parameters.AddWithValue("$ShowID", ShowID)
                            Command.Parameters.AddWithValue("$QueueEntryID", ActiveIDs(QueuePositionIndex))
                            Command.ExecuteNonQuery()
                        End Using
                    Next

                    ' A held entry left the holding list, so its remaining entries are closed up.
                    ' This also runs when the entry was already active.
                    RenumberHeldQueuePositions(Connection, Transaction, ShowID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Reorders only the holding list. Active entries and all statuses are untouched.
    ''' </summary>
    Public Shared Sub MoveHeldQueueEntryToHoldingIndex(ShowID As Integer, QueueEntryID As Integer, NewHoldingIndex As Integer)
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Dim HeldIDs As New List(Of Integer)
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        Command.CommandText = "SELECT QueueEntryID FROM QueueEntries WHERE ShowID = $ShowID AND Status IN ('Missed', 'Reserve') ORDER BY QueuePosition, QueueEntryID;"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Using Reader = Command.ExecuteReader()
                            Do While Reader.Read()
                                HeldIDs.Add(Reader.GetInt32(0))
                            Loop
                        End Using
                    End Using

                    ' An active entry, or one that has meanwhile been removed, is rejected rather
                    ' than moved.
                    If Not HeldIDs.Contains(QueueEntryID) Then Throw New InvalidOperationException("The selected singer is no longer in the holding area.")

                    HeldIDs.Remove(QueueEntryID)
                    ' Clamping works as in the active moves. With three other held entries, any
                    ' index of 3 or more puts the entry last.
                    NewHoldingIndex = Math.Max(0, Math.Min(NewHoldingIndex, HeldIDs.Count))
                    HeldIDs.Insert(NewHoldingIndex, QueueEntryID)
                    ' Positions restart at 1 within the holding list, independent of the active
                    ' numbering in the same column.
                    For PositionIndex = 0 To HeldIDs.Count - 1
                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            Command.CommandText = "UPDATE QueueEntries SET QueuePosition = $QueuePosition WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID;"
                            Command.Parameters.AddWithValue("$QueuePosition", PositionIndex + 1)
                            Command.Parameters.AddWithValue("$ShowID", ShowID)
                            Command.Parameters.AddWithValue("$QueueEntryID", HeldIDs(PositionIndex))
                            Command.ExecuteNonQuery()
                        End Using
                    Next

                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites QueuePosition for the show's Waiting and Interrupted entries as 1..n, keeping their
    ''' current relative order. It runs inside the caller's transaction and commits nothing itself.
    ''' </summary>
    Private Shared Sub RenumberActiveQueuePositions(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer)
        Dim ActiveIDs As New List(Of Integer)
        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' QueueEntryID breaks ties when two entries share a position, for example after an
            ' entry moves in from the other list, so the resulting order is repeatable.
            Command.CommandText = "SELECT QueueEntryID FROM QueueEntries WHERE ShowID = $ShowID AND Status IN ('Waiting', 'Interrupted') ORDER BY QueuePosition, QueueEntryID;"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Using Reader = Command.ExecuteReader()
                Do While Reader.Read()
                    ActiveIDs.Add(Reader.GetInt32(0))
                Loop
            End Using
        End Using

        ' Each active row is updated, including those whose position does not change. An empty
        ' list updates nothing.
        For QueuePositionIndex = 0 To ActiveIDs.Count - 1
            Using Command = Connection.CreateCommand()
                Command.Transaction = Transaction
                Command.CommandText = "UPDATE QueueEntries SET QueuePosition = $QueuePosition WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID;"
                Command.Parameters.AddWithValue("$QueuePosition", QueuePositionIndex + 1)
                Command.Parameters.AddWithValue("$ShowID", ShowID)
                Command.Parameters.AddWithValue("$QueueEntryID", ActiveIDs(QueuePositionIndex))
                Command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Does the same for the Missed and Reserve entries. Their numbering also starts at 1, because
    ''' the two lists share the QueuePosition column but are counted separately.
    ''' </summary>
    Private Shared Sub RenumberHeldQueuePositions(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer)
        Dim HeldIDs As New List(Of Integer)
        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT QueueEntryID FROM QueueEntries WHERE ShowID = $ShowID AND Status IN ('Missed', 'Reserve') ORDER BY QueuePosition, QueueEntryID;"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Using Reader = Command.ExecuteReader()
                Do While Reader.Read()
                    HeldIDs.Add(Reader.GetInt32(0))
                Loop
            End Using
        End Using

        For PositionIndex = 0 To HeldIDs.Count - 1
            Using Command = Connection.CreateCommand()
                Command.Transaction = Transaction
                Command.CommandText = "UPDATE QueueEntries SET QueuePosition = $QueuePosition WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID;"
                Command.Parameters.AddWithValue("$QueuePosition", PositionIndex + 1)
                Command.Parameters.AddWithValue("$ShowID", ShowID)
                Command.Parameters.AddWithValue("$QueueEntryID", HeldIDs(PositionIndex))
                Command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Moves an entry within the active list only. Held entries are neither read nor renumbered,
    ''' because their positions are unaffected.
    ''' </summary>
    Public Shared Sub MoveQueueEntryToIndex(ShowID As Integer, QueueEntryID As Integer, NewIndex As Integer)
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Dim ActiveIDs As New List(Of Integer)
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        Command.CommandText = "SELECT QueueEntryID FROM QueueEntries WHERE ShowID = $ShowID AND Status IN ('Waiting', 'Interrupted') ORDER BY QueuePosition, QueueEntryID;"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Using Reader = Command.ExecuteReader()
                            Do While Reader.Read()
                                ActiveIDs.Add(Reader.GetInt32(0))
                            Loop
                        End Using
                    End Using

                    ' A held or removed entry is rejected here. Moving a held entry into the
                    ' active list goes through PromoteQueueEntryToActiveIndex instead.
                    If Not ActiveIDs.Contains(QueueEntryID) Then Throw New InvalidOperationException("The selected singer is no longer waiting in the queue.")

                    Call ActiveIDs.Remove(QueueEntryID)
                    ' The index is zero-based and clamped after removal. In an active list of
                    ' five, moving the third entry to index 0 yields positions 1..5 with that
                    ' entry at 1.
                    NewIndex = Math.Max(0, Math.Min(NewIndex, ActiveIDs.Count))
                    Call ActiveIDs.Insert(NewIndex, QueueEntryID)

                    For QueuePositionIndex = 0 To ActiveIDs.Count - 1
                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            Command.CommandText = "UPDATE QueueEntries SET QueuePosition = $QueuePosition WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID;"
                            Command.Parameters.AddWithValue("$QueuePosition", QueuePositionIndex + 1)
                            Command.Parameters.AddWithValue("$ShowID", ShowID)
                            Command.Parameters.AddWithValue("$QueueEntryID", ActiveIDs(QueuePositionIndex))
                            Command.ExecuteNonQuery()
                        End Using
                    Next

                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Reorders the movable Waiting entries after the first ProtectedActiveCount active entries.
    ''' Failures that can be handled are reported through the result's Message instead of an
    ''' exception.
    ''' </summary>
    Public Shared Function ApplyFairRotationToActiveQueue(ShowID As Integer, ProtectedActiveCount As Integer) As FairRotationResult
        ' ProtectedCount records the caller's value before clamping, so a negative argument is
        ' reported as given while 0 entries are actually protected.
        Dim Result As New FairRotationResult With {.Success = False, .ProtectedCount = ProtectedActiveCount, .ReorderedCount = 0}
        If ShowID <= 0 Then
            Result.Message = "The active show is missing."
            Return Result
        End If

        ProtectedActiveCount = Math.Max(0, ProtectedActiveCount)
        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Try
                        Dim AllItems = GetFairRotationActiveQueueItems(Connection, Transaction, ShowID)
                        ' With three active entries and three protected, nothing is left to
                        ' reorder. The transaction is rolled back explicitly, and the Finally
                        ' still releases the gate after this Return.
                        If AllItems.Count <= ProtectedActiveCount Then
                            Result.Message = "There are not enough queue entries after the protected section to rotate."
                            Transaction.Rollback()
                            Return Result
                        End If

                        ' The protected prefix is taken from the active list as read, whatever
                        ' each entry's status.
                        Dim ProtectedItems = AllItems.Take(ProtectedActiveCount).ToList()
                        Dim EditableItems = AllItems.Skip(ProtectedActiveCount).ToList()
                        Dim WaitingItems = EditableItems.Where(Function(CurrentItem) String.Equals(CurrentItem.Status, "Waiting", StringComparison.OrdinalIgnoreCase)).ToList()
                        ' One Waiting entry has no other order, so at least two are needed.
                        ' Interrupted entries never count toward this.
                        If WaitingItems.Count <= 1 Then
                            Result.Message = "There are not enough movable waiting entries after the protected section to rotate."
                            Transaction.Rollback()
                            Return Result
                        End If

                        Dim PerformanceCounts = GetFairRotationPerformanceCounts(Connection, Transaction, ShowID)
                        Dim NewWaitingOrder = BuildFairRotationWaitingOrder(WaitingItems, ProtectedItems, PerformanceCounts)
                        ' NewWaitingOrder is refined in place before being written back.
                        ImproveFairRotationTail(NewWaitingOrder)

                        ' Waiting slots are refilled in order from the new sequence, while
                        ' Interrupted entries keep their slots. For example, editable [W1, I, W2,
                        ' W3] with new order [W3, W1, W2] becomes [W3, I, W1, W2]. Dequeue throws
                        ' if the new order is shorter than the number of Waiting slots, and the
                        ' Catch below then rolls back.
                        Dim ReplacementQueue As New Queue(Of FairRotationWorkItem)(NewWaitingOrder)
                        Dim NewActiveOrder As New List(Of FairRotationWorkItem)
                        NewActiveOrder.AddRange(ProtectedItems)
                        For EditableIndex = 0 To EditableItems.Count - 1
                            Dim CurrentItem = EditableItems(EditableIndex)
                            If String.Equals(CurrentItem.Status, "Waiting", StringComparison.OrdinalIgnoreCase) Then
                                NewActiveOrder.Add(ReplacementQueue.Dequeue())
                            Else
                                NewActiveOrder.Add(CurrentItem)
                            End If
                        Next

                        ' The whole active list, protected part included, is renumbered from 1 in
                        ' one pass. Held entries are not touched.
                        For QueuePositionIndex = 0 To NewActiveOrder.Count - 1
                            Using Command = Connection.CreateCommand()
                                Command.Transaction = Transaction
                                Command.CommandText = "UPDATE QueueEntries SET QueuePosition = $QueuePosition WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID;"
                                Command.Parameters.AddWithValue("$QueuePosition", QueuePositionIndex + 1)
                                Command.Parameters.AddWithValue("$ShowID", ShowID)
                                Command.Parameters.AddWithValue("$QueueEntryID", NewActiveOrder(QueuePositionIndex).QueueEntryID)
                                Command.ExecuteNonQuery()
                            End Using
                        Next

                        TouchShow(Connection, Transaction, ShowID)
                        Transaction.Commit()

                        Result.Success = True
                        ' ReorderedCount is the length of the new waiting order, whether or not
                        ' any entry actually changed place.
                        Result.ReorderedCount = NewWaitingOrder.Count
                        Result.Message = "Fair rotation has been applied." & Environment.NewLine & Environment.NewLine &
                                         "Protected queue entries: " & ProtectedItems.Count.ToString() & Environment.NewLine &
                                         "Waiting entries reordered: " & NewWaitingOrder.Count.ToString() & Environment.NewLine & Environment.NewLine &
                                         "The queue remains fully editable."
                        Return Result
                    Catch
                        ' A failing rollback is swallowed so that the bare Throw rethrows the
                        ' original exception with its stack trace intact.
                        Try
                            Transaction.Rollback()
                        Catch
                        End Try
                        Throw
                    End Try
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Reads the show's active entries in queue order as work items. OriginalIndex records each
    ''' item's zero-based place in that order, 0 for the first entry.
    ''' </summary>
    Private Shared Function GetFairRotationActiveQueueItems(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer) As List(Of FairRotationWorkItem)
        Dim Items As New List(Of FairRotationWorkItem)
        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' COALESCE turns a missing SingerID into 0, which the key helper receives as the
            ' signal to fall back to the name.
            Command.CommandText =
                "SELECT QueueEntryID, COALESCE(SingerID, 0), SingerName, Status " &
                "FROM QueueEntries WHERE ShowID = $ShowID AND Status IN ('Waiting', 'Interrupted') ORDER BY QueuePosition, QueueEntryID;"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Using Reader = Command.ExecuteReader()
                Do While Reader.Read()
                    ' Convert.ToInt32 accepts the integer type the SQLite provider returns for
                    ' this computed column. The other integer columns are read with GetInt32.
                    Dim SingerID As Integer = Convert.ToInt32(Reader.GetValue(1))
                    Dim SingerName As String = Reader.GetString(2)
                    ' Every item gets the same EstimatedSeconds value, so that field cannot tell
                    ' items apart here.
                    Dim Item As New FairRotationWorkItem With {
                        .QueueEntryID = Reader.GetInt32(0),
                        .SingerID = SingerID,
                        .SingerName = SingerName,
                        .SingerKey = GetFairRotationSingerKey(SingerID, SingerName),
                        .Status = Reader.GetString(3),
                        .OriginalIndex = Items.Count,
                        .EstimatedSeconds = 300
                    }
                    Items.Add(Item)
                Loop
            End Using
        End Using
        Return Items
    End Function

    ''' <summary>
    ''' Counts past performances per singer for the show, keyed the same way for both registered and
    ''' name-only singers. The returned dictionary compares keys case-insensitively.
    ''' </summary>
    Private Shared Function GetFairRotationPerformanceCounts(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer) As Dictionary(Of String, Integer)
        Dim Counts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' A SingerID above zero gives a key such as "ID:12". Otherwise the trimmed,
            ' upper-cased name is used, so " ann " gives "NAME:ANN". GROUP BY repeats the same
            ' expression, producing one row per key.
            Command.CommandText =
                "SELECT CASE WHEN COALESCE(SingerID, 0) > 0 THEN 'ID:' || CAST(SingerID AS TEXT) ELSE 'NAME:' || UPPER(TRIM(SingerName)) END AS SingerKey, COUNT(*) AS PerformanceCount " &
                "FROM PerformanceHistory WHERE ShowID = $ShowID " &
                "GROUP BY CASE WHEN COALESCE(SingerID, 0) > 0 THEN 'ID:' || CAST(SingerID AS TEXT) ELSE 'NAME:' || UPPER(TRIM(SingerName)) END;"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Using Reader = Command.ExecuteReader()
                Do While Reader.Read()
                    ' Assignment rather than Add means a repeated key would overwrite instead of
                    ' throwing. Lookups by a work item's SingerKey only find a count when
                    ' GetFairRotationSingerKey produces this same form.
                    Counts(Reader.GetString(0)) = Convert.ToInt32(Reader.GetValue(1))
                Loop
            End Using
        End Using
        Return Counts
    End Function

End Class

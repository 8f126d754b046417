' Keeps one live queue card per singer in a show's SQLite queue, and manages the SingerQueueSongs
' rows that hang off a QueueEntries row along with the QueueItems rows derived from them. During
' the current-riser handoff, the songs after the head move from the Playing row onto the singer's
' retained kept row. When an interrupted performance returns, that retained row is set to Removed
' and its songs are appended back onto the Playing row. The public add methods take the database
' write gate and run in one transaction. They route a request onto an existing kept card or
' placeholder where one exists, and otherwise insert a new QueueEntries row before committing
' once. Private helpers all take the caller's connection and transaction, so every step commits or
' rolls back together.
Imports System.Data.Common
Imports System.Linq
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ' -------------------------------------------------
    ' Explicit current-riser header (singer queue control handoff)
    ' -------------------------------------------------

    Private Shared Function FindActiveKeptSingerQueueEntry(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer, SingerID As Integer, SingerName As String, Optional QueueEntryIDToExclude As Integer = 0) As QueueEntrySummary
        ' Finds the earliest kept singer card for a singer in a show: KeepSingerInQueue = 1 and
        ' status Waiting or Interrupted. It can skip one row, and returns Nothing when no row
        ' matches. A null name becomes empty and is trimmed before it is used in the query.
        Dim displayName As String = If(SingerName, "").Trim()

        ' A non-positive show ID cannot match any row, so no query is run.
        If ShowID <= 0 Then
            Return Nothing
        End If

        ' With neither a positive SingerID nor a non-blank name there is nothing to match on, and
        ' the query would otherwise select by an empty name.
        If SingerID <= 0 AndAlso String.IsNullOrWhiteSpace(displayName) Then
            Return Nothing
        End If

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' Rows match on SingerID when it is positive and on exact SingerName otherwise. For
            ' example, SingerID 7 ignores the name entirely, while SingerID 0 with name "Ann"
            ' matches only rows whose SingerName is exactly "Ann". Ordering by QueuePosition, then
            ' QueueEntryID, returns the earliest card if duplicates exist. The default exclusion
            ' of 0 skips no row with a positive ID.
            Command.CommandText = "SELECT QueueEntryID, TrackID, COALESCE(SingerID, 0), SingerName, " & _
                                  "KeyChange, TempoChange, Status, CallStatus, COALESCE(IsSingerPlaceholder, 0) " & _
                                  "FROM QueueEntries " & _
                                  "WHERE ShowID = $ShowID AND QueueEntryID <> $QueueEntryIDToExclude " & _
                                  "AND COALESCE(KeepSingerInQueue, 0) = 1 " & _
                                  "AND Status IN ('Waiting', 'Interrupted') " & _
                                  "AND (($SingerID > 0 AND COALESCE(SingerID, 0) = $SingerID) OR ($SingerID <= 0 AND SingerName = $SingerName)) " & _
                                  "ORDER BY QueuePosition, QueueEntryID LIMIT 1;"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Command.Parameters.AddWithValue("$QueueEntryIDToExclude", QueueEntryIDToExclude)
            Command.Parameters.AddWithValue("$SingerID", SingerID)
            Command.Parameters.AddWithValue("$SingerName", displayName)

            Using Reader = Command.ExecuteReader()
                If Not Reader.Read() Then Return Nothing

                ' KeepSingerInQueue is set to True without being read, because the WHERE clause
                ' returns only rows with that flag. GetString on SingerName, Status and CallStatus
                ' requires those columns to hold text for any matched row.
                Return New QueueEntrySummary With {
                    .QueueEntryID = Reader.GetInt32(0),
                    .TrackID = Reader.GetInt32(1),
                    .SingerID = Reader.GetInt32(2),
                    .Singer = Reader.GetString(3),
                    .KeyChange = Reader.GetInt32(4),
                    .TempoChange = Reader.GetInt32(5),
                    .Status = Reader.GetString(6),
                    .CallStatus = Reader.GetString(7),
                    .IsSingerPlaceholder = Reader.GetInt32(8) = 1,
                    .KeepSingerInQueue = True
                }
            End Using
        End Using
    End Function

    ' -------------------------------------------------
    ' Singer-queue song helpers used during the explicit current-riser handoff
    ' -------------------------------------------------

    Private Shared Function ReadSingerQueueSongs(Connection As SqliteConnection, Transaction As SqliteTransaction, QueueEntryID As Integer) As List(Of SingerQueueSongSummary)
        ' Returns the songs attached to one queue entry in QueuePosition order, with
        ' SingerQueueSongID breaking ties, or an empty list when there are none. Element 0 is the
        ' head song, which the handoff treats as the song being performed.
        Dim Result As New List(Of SingerQueueSongSummary)()

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT SingerQueueSongID, QueueEntryID, TrackID, QueuePosition, KeyChange, TempoChange " & _
                                  "FROM SingerQueueSongs WHERE QueueEntryID = $QueueEntryID ORDER BY QueuePosition, SingerQueueSongID;"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

            Using Reader = Command.ExecuteReader()
                Do While Reader.Read()
                    Result.Add(New SingerQueueSongSummary With {
                        .SingerQueueSongID = Reader.GetInt32(0),
                        .QueueEntryID = Reader.GetInt32(1),
                        .TrackID = Reader.GetInt32(2),
                        .QueuePosition = Reader.GetInt32(3),
                        .KeyChange = Reader.GetInt32(4),
                        .TempoChange = Reader.GetInt32(5)
                    })
                Loop
            End Using
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Removes the QueueItems rows derived from one singer-queue song, found through
    ''' SourceSingerQueueSongID. Non-positive IDs are ignored.
    ''' </summary>
    Private Shared Sub DeleteNormalisedQueueItemsForSingerQueueSong(Connection As SqliteConnection, Transaction As SqliteTransaction, SingerQueueSongID As Integer)
        If SingerQueueSongID <= 0 Then Exit Sub

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "DELETE FROM QueueItems WHERE SourceSingerQueueSongID = $SingerQueueSongID;"
            Command.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongID)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Does the same cleanup for every song of a queue entry at once, through a subquery on
    ''' SingerQueueSongs. It must run while those song rows still exist, because once they are
    ''' deleted the subquery finds nothing and the QueueItems rows are left behind.
    ''' </summary>
    Private Shared Sub DeleteNormalisedQueueItemsForSingerQueueEntry(Connection As SqliteConnection, Transaction As SqliteTransaction, QueueEntryID As Integer)
        If QueueEntryID <= 0 Then Exit Sub

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "DELETE FROM QueueItems WHERE SourceSingerQueueSongID IN (" & _
                                  "SELECT SingerQueueSongID FROM SingerQueueSongs WHERE QueueEntryID = $QueueEntryID);"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes an entry's songs whose TrackID no longer exists in Tracks, together with their
    ''' derived QueueItems, and logs what was removed. Returns the number of rows removed, which is
    ''' 0 when the entry ID is not positive or every track exists.
    ''' </summary>
    Private Shared Function RemoveInvalidSingerQueueSongsForQueueEntry(Connection As SqliteConnection, Transaction As SqliteTransaction, QueueEntryID As Integer, DiagnosticContext As String) As Integer
        If QueueEntryID <= 0 Then Return 0

        ' The IDs are collected and the reader is closed before any delete runs, so no write
        ' executes on the connection while the reader is still open.
        Dim InvalidSingerQueueSongIDs As New List(Of Integer)()

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT SingerQueueSongID FROM SingerQueueSongs " & _
                                  "WHERE QueueEntryID = $QueueEntryID " & _
                                  "AND NOT EXISTS (SELECT 1 FROM Tracks WHERE Tracks.TrackID = SingerQueueSongs.TrackID);"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

            Using Reader = Command.ExecuteReader()
                Do While Reader.Read()
                    InvalidSingerQueueSongIDs.Add(Reader.GetInt32(0))
                Loop
            End Using
        End Using

        If InvalidSingerQueueSongIDs.Count = 0 Then Return 0

        ' QueueItems rows are deleted before their source songs, so none is left pointing at a
        ' SingerQueueSongID that no longer exists.
        For Each SingerQueueSongID In InvalidSingerQueueSongIDs
            DeleteNormalisedQueueItemsForSingerQueueSong(Connection, Transaction, SingerQueueSongID)
        Next

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' The IDs are integers read back from the database, so they are joined straight into
            ' the IN list; for example, IDs 12 and 15 produce "IN (12,15)". The list is never
            ' empty here because of the earlier return.
            Command.CommandText = "DELETE FROM SingerQueueSongs WHERE SingerQueueSongID IN (" & String.Join(",", InvalidSingerQueueSongIDs) & ");"
            Command.ExecuteNonQuery()
        End Using

        ' The context text passed by the caller identifies which operation triggered the cleanup
        ' in the diagnostics log.
        KaraPlayerDiagnosticsHelper.LogEvent("Queue playback diagnostic: removed " & InvalidSingerQueueSongIDs.Count.ToString() & _
                                             " invalid singer-queue song row(s). Context=" & DiagnosticContext & _
                                             "; QueueEntryID=" & QueueEntryID.ToString() & _
                                             "; SingerQueueSongIDs=" & String.Join(",", InvalidSingerQueueSongIDs) & ".")

        Return InvalidSingerQueueSongIDs.Count
    End Function

    ''' <summary>
    ''' Clears an entry's whole singer queue. The derived QueueItems go first, because their
    ''' subquery needs the song rows to still exist, and then the songs themselves are deleted.
    ''' </summary>
    Private Shared Sub DeleteSingerQueueSongs(Connection As SqliteConnection, Transaction As SqliteTransaction, QueueEntryID As Integer)
        DeleteNormalisedQueueItemsForSingerQueueEntry(Connection, Transaction, QueueEntryID)

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "DELETE FROM SingerQueueSongs WHERE QueueEntryID = $QueueEntryID;"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Both IDs must be positive, otherwise nothing happens. The Playing row keeps only its head
    ''' song, and the rest of its list replaces the retained row's list entirely. The retained row
    ''' then shows the new head, is reset to not-yet-called, and receives the online requests for
    ''' the songs that moved.
    ''' </summary>
    Private Shared Sub TransferSingerQueueRemainderToRetainedEntry(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer, PlayingQueueEntryID As Integer, RetainedQueueEntryID As Integer)
        ' Explicit current-riser to current-performance handoff. The transferred row has
        ' already become the Playing row, so the rest of its singer-queue songs move to the
        ' retained KeepSingerInQueue row immediately, even while Playing remains true.
        If PlayingQueueEntryID <= 0 OrElse RetainedQueueEntryID <= 0 Then Exit Sub

        ' Keep the selected singer's queue source in sync with the transfer, then apply the
        ' new head song to the retained row so the singer slot does not appear broken in the UI.
        EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, PlayingQueueEntryID)
        ' Songs whose tracks no longer exist are dropped before the list is read, so the
        ' head/remainder split counts only songs that still have a track.
        RemoveInvalidSingerQueueSongsForQueueEntry(Connection, Transaction, PlayingQueueEntryID, "transfer retained singer queue")

        ' oldSongs(0) is treated as the song now playing; it is the only row that stays on the
        ' Playing entry.
        Dim oldSongs = ReadSingerQueueSongs(Connection, Transaction, PlayingQueueEntryID)

        ' The retained row's previous songs and their QueueItems are discarded, so the moved
        ' remainder becomes its whole list. Without this, old and moved songs would interleave by
        ' QueuePosition.
        DeleteSingerQueueSongs(Connection, Transaction, RetainedQueueEntryID)

        ' With one song or none there is no remainder to move. The retained row's list is then
        ' left empty, and the head is still applied below.
        If oldSongs.Count > 1 Then
            Using Command = Connection.CreateCommand()
                Command.Transaction = Transaction
                ' Every song except the head moves, and each position is lowered by one. For
                ' example, if the positions were 1, 2 and 3 with the head at 1, the songs at 2 and
                ' 3 become 1 and 2 on the retained row. This keeps the list contiguous only when
                ' the head had the lowest position.
                Command.CommandText = "UPDATE SingerQueueSongs SET QueueEntryID = $RetainedQueueEntryID, " & _
                                      "QueuePosition = QueuePosition - 1 " & _
                                      "WHERE QueueEntryID = $PlayingQueueEntryID AND SingerQueueSongID <> $PlayingSingerQueueSongID;"
                Command.Parameters.AddWithValue("$RetainedQueueEntryID", RetainedQueueEntryID)
                Command.Parameters.AddWithValue("$PlayingQueueEntryID", PlayingQueueEntryID)
                Command.Parameters.AddWithValue("$PlayingSingerQueueSongID", oldSongs(0).SingerQueueSongID)
                Command.ExecuteNonQuery()
            End Using
        End If

        ' Runs after the move so it reads the retained row's new head song rather than the list
        ' that was just deleted.
        ApplySingerQueueHeadToQueueEntry(Connection, Transaction, ShowID, RetainedQueueEntryID)

        ' Marks the retained row as waiting to be called again, but only while it is still Waiting
        ' or Interrupted, so a row that has since started or been removed is left alone.
        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "UPDATE QueueEntries SET CallStatus = 'Waiting' WHERE ShowID = $ShowID " & _
                                  "AND QueueEntryID = $QueueEntryID AND Status IN ('Waiting', 'Interrupted');"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Command.Parameters.AddWithValue("$QueueEntryID", RetainedQueueEntryID)
            Command.ExecuteNonQuery()
        End Using

        ' Runs last because it selects requests by the songs now attached to the retained row;
        ' running it earlier would find nothing to relink.
        RelinkOnlineRequestsForTransferredSingerQueueSongs(Connection, Transaction, PlayingQueueEntryID, RetainedQueueEntryID)
    End Sub

    ' -------------------------------------------------
    ' Explicit current-riser stable-remainder migration
    ' -------------------------------------------------

    Private Shared Sub RelinkOnlineRequestsForTransferredSingerQueueSongs(Connection As SqliteConnection, Transaction As SqliteTransaction, SourceQueueEntryID As Integer, TargetQueueEntryID As Integer)
        ' Moves active, Queued online requests from one entry to another, but only those whose
        ' song now belongs to the target. A request matches by its SingerQueueSongID, or, when
        ' SingerQueueSongID is 0, by a MatchedTrackID found among the target's tracks.
        ' Non-positive or identical IDs mean there is nothing to move.
        If SourceQueueEntryID <= 0 OrElse TargetQueueEntryID <= 0 OrElse SourceQueueEntryID = TargetQueueEntryID Then Exit Sub

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "UPDATE OnlineRequests SET QueueEntryID = $TargetQueueEntryID, LastUpdated = CURRENT_TIMESTAMP " & _
                                  "WHERE QueueEntryID = $SourceQueueEntryID AND IsActive = 1 AND LocalStatus = 'Queued' " & _
                                  "AND (SingerQueueSongID IN (SELECT SingerQueueSongID FROM SingerQueueSongs WHERE QueueEntryID = $TargetQueueEntryID) " & _
                                  "OR (SingerQueueSongID = 0 AND MatchedTrackID IN (SELECT TrackID FROM SingerQueueSongs WHERE QueueEntryID = $TargetQueueEntryID)));"
            Command.Parameters.AddWithValue("$SourceQueueEntryID", SourceQueueEntryID)
            Command.Parameters.AddWithValue("$TargetQueueEntryID", TargetQueueEntryID)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reverses the handoff for each kept Playing row in the show. The singer's separate kept
    ''' Waiting/Interrupted card is set to Removed, and its songs are appended after the Playing
    ''' row's own songs, so the singer is back to a single card in the queue.
    ''' </summary>
    Private Shared Sub ReturnKeptSingerQueuesForInterruptedPerformances(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer)
        ' The Playing rows are loaded into a list first, so the reader is closed before the
        ' per-row reads and updates run on the same connection.
        Dim PlayingEntries As New List(Of QueueEntrySummary)

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT QueueEntryID, TrackID, COALESCE(SingerID, 0), SingerName, KeyChange, TempoChange " & _
                                  "FROM QueueEntries WHERE ShowID = $ShowID AND Status = 'Playing' " & _
                                  "AND COALESCE(KeepSingerInQueue, 0) = 1;"
            Command.Parameters.AddWithValue("$ShowID", ShowID)

            Using Reader = Command.ExecuteReader()
                Do While Reader.Read()
                    PlayingEntries.Add(New QueueEntrySummary With {
                        .QueueEntryID = Reader.GetInt32(0),
                        .TrackID = Reader.GetInt32(1),
                        .SingerID = Reader.GetInt32(2),
                        .Singer = Reader.GetString(3),
                        .KeyChange = Reader.GetInt32(4),
                        .TempoChange = Reader.GetInt32(5),
                        .KeepSingerInQueue = True
                    })
                Loop
            End Using
        End Using

        For Each PlayingEntry In PlayingEntries
            ' Resume/start may execute immediately after transfer and before the UI has had
            ' another pass. Re-resolve the retained entry by singer before preserving the
            ' playing entry remainder, otherwise one singer can briefly occupy two queue slots.
            Dim RetainedEntry = FindActiveKeptSingerQueueEntry(Connection, Transaction, ShowID, PlayingEntry.SingerID, PlayingEntry.Singer, PlayingEntry.QueueEntryID)
            Dim RetainedSongsBeforeTransfer As New List(Of SingerQueueSongSummary)()

            If RetainedEntry IsNot Nothing Then
                EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, RetainedEntry.QueueEntryID)
                ' Seeding runs before the snapshot so the retained row's current song is counted.
                ' The snapshot is used only for its count, which decides whether any songs need
                ' moving.
                RetainedSongsBeforeTransfer = ReadSingerQueueSongs(Connection, Transaction, RetainedEntry.QueueEntryID)

                Using Command = Connection.CreateCommand()
                    Command.Transaction = Transaction
                    ' Retires the retained card while its songs are still attached to it; they are
                    ' moved onto the Playing row below. The status filter leaves a row that has
                    ' changed state untouched.
                    Command.CommandText = "UPDATE QueueEntries SET Status = 'Removed' WHERE ShowID = $ShowID " & _
                                          "AND QueueEntryID = $QueueEntryID AND Status IN ('Waiting', 'Interrupted');"
                    Command.Parameters.AddWithValue("$ShowID", ShowID)
                    Command.Parameters.AddWithValue("$QueueEntryID", RetainedEntry.QueueEntryID)
                    Command.ExecuteNonQuery()
                End Using
            End If

            ' Makes sure the Playing row has its own song rows before anything is appended, so
            ' PlayingSongCount includes its current song.
            EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, PlayingEntry.QueueEntryID)

            If RetainedEntry IsNot Nothing AndAlso RetainedSongsBeforeTransfer.Count > 0 Then
                ' The retained songs are shifted up by the Playing row's song count so they sort
                ' after it. For example, with 2 playing songs, retained positions 1 and 2 become 3
                ' and 4.
                Dim PlayingSongCount = GetSingerQueueSongCount(Connection, Transaction, PlayingEntry.QueueEntryID)

                Using Command = Connection.CreateCommand()
                    Command.Transaction = Transaction
                    Command.CommandText = "UPDATE SingerQueueSongs SET QueueEntryID = $PlayingQueueEntryID, " & _
                                          "QueuePosition = QueuePosition + $PlayingSongCount WHERE QueueEntryID = $RetainedQueueEntryID;"
                    Command.Parameters.AddWithValue("$PlayingQueueEntryID", PlayingEntry.QueueEntryID)
                    Command.Parameters.AddWithValue("$PlayingSongCount", PlayingSongCount)
                    Command.Parameters.AddWithValue("$RetainedQueueEntryID", RetainedEntry.QueueEntryID)
                    Command.ExecuteNonQuery()
                End Using
            End If

            If RetainedEntry IsNot Nothing Then
                ' Requests follow the songs that just moved, back onto the Playing row. It runs
                ' even when no songs moved; the subqueries then match only songs the Playing row
                ' already had.
                RelinkOnlineRequestsForTransferredSingerQueueSongs(Connection, Transaction, RetainedEntry.QueueEntryID, PlayingEntry.QueueEntryID)
            End If

            Using Command = Connection.CreateCommand()
                Command.Transaction = Transaction
                ' There is no status filter here, unlike the handoff, because this row is Playing.
                Command.CommandText = "UPDATE QueueEntries SET CallStatus = 'Waiting' WHERE ShowID = $ShowID " & _
                                      "AND QueueEntryID = $QueueEntryID;"
                Command.Parameters.AddWithValue("$ShowID", ShowID)
                Command.Parameters.AddWithValue("$QueueEntryID", PlayingEntry.QueueEntryID)
                Command.ExecuteNonQuery()
            End Using

            ' Passes the Playing row to the shared online-request status update with status
            ' "Queued", which also covers any requests just relinked to it.
            QueueLinkedOnlineRequestStatusUpdatesCore(Connection, Transaction, PlayingEntry.QueueEntryID, 0, "Queued")
        Next
    End Sub

    ''' <summary>
    ''' Decides where a song for a singer should go without creating a new row. If the singer has a
    ''' kept card, the song is added to that card's singer queue. Otherwise, if a placeholder
    ''' exists, it is turned into a live row carrying the song. Otherwise the result is "not
    ''' handled", so the caller inserts a new row.
    ''' </summary>
    Private Shared Function TryRouteSongToSingerPlaceholderQueueEntry(Connection As SqliteConnection,
                                                                    Transaction As SqliteTransaction,
                                                                    ShowID As Integer,
                                                                    VenueID As Integer,
                                                                    TrackID As Integer,
                                                                    SingerID As Integer,
                                                                    SingerName As String,
                                                                    KeyChange As Integer,
                                                                    TempoChange As Integer,
                                                                    KeepSingerInQueue As Boolean,
                                                                    Optional AllowSingerNameFallback As Boolean = False) As SingerQueueAddPolicyResult
        Dim displayName As String = If(SingerName, "").Trim()

        ' Without a show or a track there is nothing to route, and the caller falls back to its
        ' own insert path.
        If ShowID <= 0 OrElse TrackID <= 0 Then
            Return CreateNoSingerQueueAddPolicyResult()
        End If

        ' Rich-queue singer policy: once a singer already has a live active row,
        ' additional current/new-show song requests for that singer must join that
        ' row's singer-queue song rows. They must never create a second live
        ' QueueEntries row for the same ShowID/SingerID.
        Dim ExistingKeptEntry = FindActiveKeptSingerQueueEntry(Connection, Transaction, ShowID, SingerID, displayName, 0)

        ' The song joins the kept card's SingerQueueSongs rows, and no QueueEntries row is
        ' written.
        If ExistingKeptEntry IsNot Nothing Then
            Dim SingerQueueSongResult = AddSongToSingerQueue(Connection,
                                                            Transaction,
                                                            ShowID,
                                                            ExistingKeptEntry.QueueEntryID,
                                                            TrackID,
                                                            KeyChange,
                                                            TempoChange)
            Return CreateSingerQueueAddPolicyResult(SingerQueueAddPolicyAction.AddToSingerQueue,
                                                    ExistingKeptEntry.QueueEntryID,
                                                    SingerQueueSongResult)
        End If

        Dim Placeholder = FindActiveSingerPlaceholderQueueEntry(Connection, Transaction, ShowID, SingerID, displayName)
        ' The second lookup passes SingerID 0, which makes matching use the display name alone.
        If Placeholder Is Nothing AndAlso AllowSingerNameFallback AndAlso Not String.IsNullOrWhiteSpace(displayName) Then
            ' First-song entry from the current shared-queue setup screen may intentionally pass
            ' the display name without a stable database SingerID. This fallback is not used for
            ' current/new-show additions, so weak name-only matching does not cross sessions.
            Placeholder = FindActiveSingerPlaceholderQueueEntry(Connection, Transaction, ShowID, 0, displayName)
        End If

        If Placeholder Is Nothing Then
            Return CreateNoSingerQueueAddPolicyResult()
        End If

        ' The singer already exists as a passive WAITING/INTERRUPTED queue owner.
        ' Convert that placeholder into the singer's live queue owner with the requested
        ' song, so the singer does not need to re-add themselves.
        Dim ForcedSingerID As Integer = SingerID
        ' The singer ID comes from the caller, or else from the placeholder. If neither is
        ' positive, the request is not handled, because the converted row needs a real singer.
        If ForcedSingerID <= 0 Then ForcedSingerID = Placeholder.SingerID
        If ForcedSingerID <= 0 Then Return CreateNoSingerQueueAddPolicyResult()

        Dim DisplayNameToUse As String = displayName
        ' The display name falls back from the argument to the placeholder's stored name, and then
        ' to a Singers lookup by ID. In the call below, the keep flag stays True once the
        ' placeholder had it and otherwise takes the caller's value.
        If String.IsNullOrWhiteSpace(DisplayNameToUse) Then DisplayNameToUse = If(Placeholder.Singer, "").Trim()
        If String.IsNullOrWhiteSpace(DisplayNameToUse) Then DisplayNameToUse = GetSingerDisplayName(Connection, Transaction, ForcedSingerID)

        ' Preserve the placeholder owner while turning it into the singer's live queue row:
        ' update the existing row's singer identity, track and keep-live flag.
        UpdateEditableQueueEntry(Connection, Transaction, ShowID, Placeholder.QueueEntryID, ForcedSingerID, DisplayNameToUse, KeyChange, TempoChange, TrackID, True, If(Placeholder.KeepSingerInQueue, True, KeepSingerInQueue))
        TouchShow(Connection, Transaction, ShowID)
        ' No song result is attached, because the song went onto the QueueEntries row itself
        ' rather than into SingerQueueSongs.
        Return CreateSingerQueueAddPolicyResult(SingerQueueAddPolicyAction.UpdateExistingPlaceholderWithSong, Placeholder.QueueEntryID, Nothing)
    End Function

    ''' <summary>
    ''' Counts a singer's other Waiting/Interrupted rows in a show, whatever their keep or
    ''' placeholder flags. It uses the same ID-else-name matching as FindActiveKeptSingerQueueEntry
    ''' and returns 0 for an invalid show or singer.
    ''' </summary>
    Private Shared Function CountOtherActiveQueueEntriesForSinger(Connection As SqliteConnection,
                                                                 Transaction As SqliteTransaction,
                                                                 ShowID As Integer,
                                                                 QueueEntryIDToExclude As Integer,
                                                                 SingerID As Integer,
                                                                 SingerName As String) As Integer
        Dim displayName As String = If(SingerName, "").Trim()

        If ShowID <= 0 Then Return 0
        If SingerID <= 0 AndAlso String.IsNullOrWhiteSpace(displayName) Then Return 0

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT COUNT(*) FROM QueueEntries " & _
                                  "WHERE ShowID = $ShowID AND QueueEntryID <> $QueueEntryIDToExclude " & _
                                  "AND Status IN ('Waiting', 'Interrupted') " & _
                                  "AND (($SingerID > 0 AND COALESCE(SingerID, 0) = $SingerID) OR ($SingerID <= 0 AND SingerName = $SingerName));"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Command.Parameters.AddWithValue("$QueueEntryIDToExclude", QueueEntryIDToExclude)
            Command.Parameters.AddWithValue("$SingerID", SingerID)
            Command.Parameters.AddWithValue("$SingerName", displayName)
            ' ExecuteScalar returns the COUNT as a boxed integer, and Convert turns it into
            ' Integer.
            Return Convert.ToInt32(Command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Throws only when a keep card is requested and at least one other live row exists for the
    ''' singer. Passing the row being edited as the exclusion lets that row mark itself without
    ''' counting as its own duplicate.
    ''' </summary>
    Private Shared Sub ValidateKeepSingerQueueSlotIsAvailable(Connection As SqliteConnection,
                                                              Transaction As SqliteTransaction,
                                                              ShowID As Integer,
                                                              QueueEntryIDToExclude As Integer,
                                                              SingerID As Integer,
                                                              SingerName As String,
                                                              KeepSingerInQueue As Boolean)
        ' The privilege singer queue is a one-card-per-singer system. If a singer already has
        ' another WAITING/INTERRUPTED queue entry and we are trying to mark another entry as
        ' KeepSingerInQueue, surface a friendly one-card message instead.
        If Not KeepSingerInQueue Then Exit Sub
        If CountOtherActiveQueueEntriesForSinger(Connection, Transaction, ShowID, QueueEntryIDToExclude, SingerID, SingerName) <= 0 Then Exit Sub

        Throw New InvalidOperationException("This singer already has another entry in the live queue. Edit that entry to keep this singer in queue, or remove the duplicate queue entry first.")
    End Sub

    ''' <summary>
    ''' Turns an existing Waiting/Interrupted placeholder row into a kept card, after confirming
    ''' that the singer has no other live row.
    ''' </summary>
    Private Shared Sub PromotePlaceholderQueueEntryKeepSingerInQueue(Connection As SqliteConnection,
                                                                    Transaction As SqliteTransaction,
                                                                    ShowID As Integer,
                                                                    QueueEntryID As Integer,
                                                                    SingerID As Integer,
                                                                    SingerName As String)
        ValidateKeepSingerQueueSlotIsAvailable(Connection, Transaction, ShowID, QueueEntryID, SingerID, SingerName, True)

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "UPDATE QueueEntries SET KeepSingerInQueue = 1 WHERE ShowID = $ShowID " & _
                                  "AND QueueEntryID = $QueueEntryID AND Status IN ('Waiting', 'Interrupted') " & _
                                  "AND COALESCE(IsSingerPlaceholder, 0) = 1;"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

            ' Exactly one row must change. 0 means the row is no longer waiting or is not a
            ' placeholder, and the exception leaves the enclosing transaction uncommitted.
            If Command.ExecuteNonQuery() <> 1 Then
                Throw New InvalidOperationException("The selected singer placeholder is no longer waiting in the queue.")
            End If
        End Using

        TouchShow(Connection, Transaction, ShowID)
    End Sub

    Private Shared Function TryReuseActiveSingerPlaceholderQueueEntry(Connection As SqliteConnection,
                                                                   Transaction As SqliteTransaction,
                                                                   ShowID As Integer,
                                                                   SingerID As Integer,
                                                                   SingerName As String,
                                                                   KeepSingerInQueue As Boolean) As SingerQueueAddPolicyResult
        ' Handles add-singer actions that carry no song: an existing placeholder for the singer is
        ' reused rather than a second row being inserted.
        Dim Placeholder = FindActiveSingerPlaceholderQueueEntry(Connection, Transaction, ShowID, SingerID, SingerName)

        If Placeholder Is Nothing Then
            Return CreateNoSingerQueueAddPolicyResult()
        End If

        ' Existing active singer owner row: if this addition explicitly asks for a keep-queue
        ' card, promote that exact row instead of creating a second row for the same singer.
        If KeepSingerInQueue AndAlso Not Placeholder.KeepSingerInQueue Then
            ' The caller's ID and name are preferred, with the placeholder's values used when they
            ' are missing.
            PromotePlaceholderQueueEntryKeepSingerInQueue(Connection, Transaction, ShowID, Placeholder.QueueEntryID, If(SingerID > 0, SingerID, Placeholder.SingerID), If(String.IsNullOrWhiteSpace(SingerName), Placeholder.Singer, SingerName))
        End If

        ' The result counts as handled even when no promotion happened, so a duplicate add returns
        ' the existing row instead of inserting another.
        Return CreateSingerQueueAddPolicyResult(SingerQueueAddPolicyAction.ReuseExistingPlaceholder, Placeholder.QueueEntryID, Nothing)
    End Function


    ''' <summary>
    ''' Checks the IDs before the write gate is entered, so invalid arguments never take the gate.
    ''' Once entered, the Finally block releases the gate even when a later step throws.
    ''' </summary>
    Public Shared Function AddExistingSingerToQueueWithResult(ShowID As Integer,
                                                              VenueID As Integer,
                                                              TrackID As Integer,
                                                              SingerID As Integer,
                                                              Optional KeyChange As Integer = 0,
                                                              Optional TempoChange As Integer = 0,
                                                              Optional KeepSingerInQueue As Boolean = False) As QueueAddResult
        If ShowID <= 0 Then
            Throw New ArgumentException("The active show is missing.")
        End If
        If TrackID <= 0 Then
            Throw New ArgumentException("The selected track is missing.")
        End If
        If SingerID <= 0 Then
            Throw New ArgumentException("The selected singer is missing.")
        End If

        EnterDatabaseWriteGate("AddExistingSingerToQueueWithResult")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Dim SingerName As String
                    Using Reader = Connection.CreateCommand()
                        Reader.Transaction = Transaction
                        Reader.CommandText = "SELECT DisplayName FROM Singers WHERE SingerID = $SingerID;"
                        Reader.Parameters.AddWithValue("$SingerID", SingerID)
                        Dim FoundName = Reader.ExecuteScalar()
                        ' A missing singer row or a NULL name aborts the add before anything is
                        ' written.
                        If FoundName Is Nothing OrElse FoundName Is DBNull.Value Then
                            Throw New InvalidOperationException("The selected singer could not be found.")
                        End If
                        SingerName = FoundName.ToString()
                    End Using

                    ' If the same singer already has an active entry at this live show, this
                    ' selection is another request for that same live singer-queue card.
                    ' Check active singer continuity before the KeepSingerInQueue flag can affect
                    ' duplicate policy, so a second KeepSingerInQueue row is never created here.
                    Dim ExistingAddPolicy = TryRouteSongToSingerPlaceholderQueueEntry(Connection, Transaction, ShowID, VenueID, TrackID, SingerID, SingerName, KeyChange, TempoChange, KeepSingerInQueue, False)
                    ' Name fallback is off (False is passed above) because a verified SingerID is
                    ' always present here.
                    If ExistingAddPolicy.WasHandled Then
                        Transaction.Commit()
                        Return CreateQueueAddResult(ExistingAddPolicy.QueueEntryID, ExistingAddPolicy)
                    End If

                    ' Reached only when no kept card or placeholder took the song. The exclusion
                    ' of 0 means every live row for the singer counts toward the duplicate check.
                    ValidateKeepSingerQueueSlotIsAvailable(Connection, Transaction, ShowID, 0, SingerID, SingerName, KeepSingerInQueue)

                    Dim NewQueueEntryID = InsertQueueEntry(Connection, Transaction, ShowID, TrackID, SingerID, SingerName, KeyChange, TempoChange, False, KeepSingerInQueue)

                    If KeepSingerInQueue Then
                        ' A new kept card has its singer-queue song rows seeded from the entry
                        ' just inserted, so later handoffs have a list to split.
                        EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, NewQueueEntryID)
                    End If

                    UpdateSingerVenueUsage(Connection, Transaction, SingerID, VenueID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                    ' A policy of Nothing marks a direct insert rather than a routed one.
                    Return CreateQueueAddResult(NewQueueEntryID, Nothing)
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    Public Shared Function AddExistingSingerToQueue(ShowID As Integer,
                                                    VenueID As Integer,
                                                    TrackID As Integer,
                                                    SingerID As Integer,
                                                    Optional KeyChange As Integer = 0,
                                                    Optional TempoChange As Integer = 0,
                                                    Optional KeepSingerInQueue As Boolean = False) As Integer
        ' Wrapper that returns only the ID of the new or reused queue entry.
        Return AddExistingSingerToQueueWithResult(ShowID, VenueID, TrackID, SingerID, KeyChange, TempoChange, KeepSingerInQueue).QueueEntryID
    End Function

    ''' <summary>
    ''' Adds a singer with no song. The row is inserted with track 0, no key or tempo change, and
    ''' True in the argument position where the song add passes False.
    ''' </summary>
    Public Shared Function AddExistingSingerPlaceholderToQueue(ShowID As Integer, VenueID As Integer, SingerID As Integer, Optional KeepSingerInQueue As Boolean = False) As Integer
        If ShowID <= 0 Then
            Throw New ArgumentException("The active show is missing.")
        End If
        If SingerID <= 0 Then
            Throw New ArgumentException("The selected singer is missing.")
        End If

        EnterDatabaseWriteGate("AddExistingSingerPlaceholderToQueue")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Dim SingerName = GetSingerDisplayName(Connection, Transaction, SingerID)

                    ' Singer placeholders represent live queue owners. Duplicate add-singer
                    ' actions must not create another row for a singer who is already queued;
                    ' instead, the existing owner card is reused, and promoted when
                    ' KeepSingerInQueue is requested.
                    Dim ReuseResult = TryReuseActiveSingerPlaceholderQueueEntry(Connection, Transaction, ShowID, SingerID, SingerName, KeepSingerInQueue)
                    ' The existing owner row is returned, promoted if requested, and no new row is
                    ' inserted.
                    If ReuseResult.WasHandled Then
                        Transaction.Commit()
                        Return ReuseResult.QueueEntryID
                    End If

                    ' The exclusion of 0 means any live row for the singer blocks a new keep card.
                    ValidateKeepSingerQueueSlotIsAvailable(Connection, Transaction, ShowID, 0, SingerID, SingerName, KeepSingerInQueue)

                    Dim NewQueueEntryID = InsertQueueEntry(Connection, Transaction, ShowID, 0, SingerID, SingerName, 0, 0, True, KeepSingerInQueue)

                    UpdateSingerVenueUsage(Connection, Transaction, SingerID, VenueID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                    Return NewQueueEntryID
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Trims and upper-cases with invariant culture, and treats null as empty; for example, "  ann
    ''' " becomes "ANN". Venue matching compares this value against Singers.NormalisedDisplayName,
    ''' so both must hold the same form.
    ''' </summary>
    Private Shared Function NormaliseSingerName(SingerName As String) As String
        Return If(SingerName, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Returns singers linked to a venue through SingerVenues whose normalised name equals the
    ''' given one, optionally excluding one ID, with the most recently used first. It only reads, so
    ''' it opens its own connection without a transaction or the write gate.
    ''' </summary>
    Public Shared Function GetExactVenueSingerNameMatches(VenueID As Integer, SingerName As String, Optional ExcludeSingerID As Integer = 0) As List(Of VenueSingerNameMatchSummary)
        Dim Result As New List(Of VenueSingerNameMatchSummary)()
        Dim DisplayName As String = If(SingerName, "").Trim()

        ' An invalid venue or a blank name returns an empty list without touching the database.
        If VenueID <= 0 OrElse String.IsNullOrWhiteSpace(DisplayName) Then Return Result

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' LastUsed falls back from the venue's value to the singer's and then to an empty
                ' string, so singers with no date sort last in descending order. Ties are broken
                ' by SingerID, and an ExcludeSingerID of 0 disables the exclusion.
                Command.CommandText = "SELECT Singers.SingerID, Singers.DisplayName, COALESCE(SingerVenues.TimesUsed, 0), COALESCE(SingerVenues.LastUsed, Singers.LastUsed, '') " & _
                                      "FROM Singers INNER JOIN SingerVenues ON SingerVenues.SingerID = Singers.SingerID " & _
                                      "WHERE SingerVenues.VenueID = $VenueID AND Singers.NormalisedDisplayName = $NormalisedDisplayName " & _
                                      "AND ($ExcludeSingerID = 0 OR Singers.SingerID <> $ExcludeSingerID) " & _
                                      "ORDER BY COALESCE(SingerVenues.LastUsed, Singers.LastUsed, '') DESC, Singers.SingerID;"
                Command.Parameters.AddWithValue("$VenueID", VenueID)
                Command.Parameters.AddWithValue("$NormalisedDisplayName", NormaliseSingerName(DisplayName))
                Command.Parameters.AddWithValue("$ExcludeSingerID", ExcludeSingerID)

                Using Reader = Command.ExecuteReader()
                    Do While Reader.Read()
                        Result.Add(New VenueSingerNameMatchSummary With {
                            .SingerID = Reader.GetInt32(0),
                            .DisplayName = Reader.GetString(1),
                            .TimesUsedAtVenue = Reader.GetInt32(2),
                            .LastUsed = Reader.GetString(3)
                        })
                    Loop
                End Using
            End Using
        End Using

        Return Result
    End Function

End Class

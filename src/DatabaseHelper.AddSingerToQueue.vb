' Creates singers and places them in a show's queue, renames singers, moves a queued entry to a
' newly created singer, and counts how many of a venue's singers share given names, all against
' SQLite tables for singers, venues, queue entries, performance history, tracks and shows. Each
' public write method checks its arguments, enters the shared database write gate, opens one
' connection and one transaction, and passes that pair to the private helpers, so all of its
' inserts and updates are committed together or not at all. The helpers keep two side records in
' step with queue changes: SingerVenues usage counts, which rise on each add and fall when an
' entry moves to another singer, and the show's rebuilt queues and LastUpdated stamp through
' TouchShow. Singer-only entries point at one hidden, inactive track row that is found by a fixed
' disc code and created the first time it is needed.
Option Strict On
Option Explicit On

Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper
    ''' <summary>
    ''' Returns, for each distinct normalised name in SingerNames, how many singers linked to the
    ''' venue carry that NormalisedDisplayName. Names with no match get no key at all, so callers
    ''' must use TryGetValue or ContainsKey rather than expect a zero. Lookups on the result ignore
    ''' case because of the comparer used below.
    ''' </summary>
    Public Shared Function GetVenueSingerNameMatchCounts(VenueID As Integer,
                                                         SingerNames As List(Of String)
                                                        ) As Dictionary(Of String, Integer)
        ' The result is built even on the early exits, so callers always receive a dictionary and
        ' never Nothing.
        Dim Matches As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' A venue ID of zero or less, a null list or an empty list gives an empty result without
        ' opening a connection.
        If VenueID <= 0 OrElse SingerNames Is Nothing OrElse SingerNames.Count = 0 Then Return Matches
        ' The list keeps the first-seen order for parameter numbering, and the set drops repeats.
        Dim NormalisedSingerNames As New List(Of String)()
        ' Because this set ignores case, two normalised values that differ only in letter case
        ' count as one name and are bound only once.
        Dim SeenNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each SingerName As String In SingerNames
            Dim NormalisedSingerName As String = NormaliseSingerName(SingerName)
            ' Blank results from normalisation are dropped, so a list of only blank names ends in
            ' the empty-result return below.
            If String.IsNullOrWhiteSpace(NormalisedSingerName) Then Continue For
            If SeenNames.Add(NormalisedSingerName) = False Then Continue For
            NormalisedSingerNames.Add(NormalisedSingerName)
        Next
        ' The check is needed because an IN () with no parameters would not be valid SQL.
        If NormalisedSingerNames.Count = 0 Then Return Matches
        Using Connection As SqliteConnection = GetConnection()
            Using cmd As SqliteCommand = Connection.CreateCommand()
                ' Each name gets its own numbered parameter, so values are bound and never pasted
                ' into the SQL. Three names give "$Name0, $Name1, $Name2" inside the IN list.
                Dim ParameterNames As New List(Of String)()
                For Index As Integer = 0 To NormalisedSingerNames.Count - 1
                    Dim ParameterName As String = "$Name" & Index.ToString()
                    ParameterNames.Add(ParameterName)
                    cmd.Parameters.AddWithValue(ParameterName, NormalisedSingerNames(Index))
                Next
                ' The join limits the count to singers that have a SingerVenues row for this
                ' venue. SingerVenues is unique on (SingerID, VenueID), which the ON CONFLICT
                ' upsert in UpdateSingerVenueUsage relies on, so the count is the number of
                ' distinct singers with that name at the venue.
                cmd.CommandText = "SELECT Singers.NormalisedDisplayName, COUNT(*) " &
                                  "FROM Singers " &
                                  "INNER JOIN SingerVenues ON SingerVenues.SingerID = Singers.SingerID " &
                                  "WHERE SingerVenues.VenueID = $VenueID " &
                                  "AND Singers.NormalisedDisplayName IN (" & String.Join(", ", ParameterNames) & ") " &
                                  "GROUP BY Singers.NormalisedDisplayName;"
                ' Parameters are matched by name, so binding $VenueID after the CommandText is set
                ' works the same as binding it first.
                cmd.Parameters.AddWithValue("$VenueID", VenueID)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' The key comes from the stored column rather than the caller's input, so
                        ' its letter case is whatever the database holds.
                        Matches(reader.GetString(0)) = reader.GetInt32(1)
                    End While
                End Using
            End Using
        End Using
        Return Matches
    End Function

    ''' <summary>
    ''' True when the list from GetExactVenueSingerNameMatches for this venue and name has at least
    ''' one item. ExcludeSingerID is passed through unchanged, and its default is 0.
    ''' </summary>
    Public Shared Function ExactVenueSingerNameExists(VenueID As Integer,
                                                      SingerName As String,
                                                      Optional ExcludeSingerID As Integer = 0
                                                     ) As Boolean
        Return GetExactVenueSingerNameMatches(VenueID, SingerName, ExcludeSingerID).Count > 0
    End Function

    ''' <summary>
    ''' True only when two or more matches come back. Passing 0 for the exclusion argument is the
    ''' same as calling ExactVenueSingerNameExists with its default.
    ''' </summary>
    Public Shared Function ExactVenueSingerNameIsDuplicated(VenueID As Integer,
                                                            SingerName As String
                                                           ) As Boolean
        Return GetExactVenueSingerNameMatches(VenueID, SingerName, 0).Count > 1
    End Function

    ''' <summary>
    ''' Adds a song to the queue for a singer given by name, creating a new Singers row unless the
    ''' placeholder routing call claims the request. The routing is tried twice: first before any
    ''' singer exists (SingerID 0, last argument False), then again with the new singer's ID (last
    ''' argument True). Only if neither attempt handles it is a normal queue entry inserted.
    ''' CreateDistinctSinger skips both routing calls, so a new singer and a normal entry are always
    ''' created in that case.
    ''' </summary>
    Public Shared Function AddNewSingerToQueueWithResult(ShowID As Integer,
                                                         VenueID As Integer,
                                                         TrackID As Integer,
                                                         SingerName As String,
                                                         Optional KeyChange As Integer = 0,
                                                         Optional TempoChange As Integer = 0,
                                                         Optional KeepSingerInQueue As Boolean = False,
                                                         Optional CreateDistinctSinger As Boolean = False,
                                                         Optional SingerNotes As String = ""
                                                        ) As QueueAddResult
        ' A null name becomes empty and surrounding spaces are removed, so the later blank check
        ' and the stored DisplayName both use the trimmed value.
        Dim DisplayName As String = If(SingerName, "").Trim()
        ' The checks come before the write gate, so bad input throws without taking or holding the
        ' gate. VenueID is not checked here; a value of zero or less only skips the SingerVenues
        ' upsert later.
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If TrackID <= 0 Then Throw New ArgumentException("The selected track is missing.")
        If String.IsNullOrWhiteSpace(DisplayName) Then Throw New ArgumentException("Enter the singer name before creating a new singer.")
        ' The gate is entered outside the Try, so the Finally exits only a gate that was actually
        ' entered.
        EnterDatabaseWriteGate("AddNewSingerToQueueWithResult")
        Try
            Using Connection As SqliteConnection = GetConnection
                ' Each early Return inside this block commits first. Any exception leaves the
                ' transaction uncommitted, and disposing it rolls back every row written here,
                ' including the new singer.
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    ' With CreateDistinctSinger set, the routing call is skipped and a newly
                    ' constructed result is used, which the WasHandled check below then tests.
                    Dim PlaceholderResult As SingerQueueAddPolicyResult =
                        If(CreateDistinctSinger,
                           New SingerQueueAddPolicyResult(),
                           TryRouteSongToSingerPlaceholderQueueEntry(Connection,
                                                                     Transaction,
                                                                     ShowID,
                                                                     VenueID,
                                                                     TrackID,
                                                                     0,
                                                                     DisplayName,
                                                                     KeyChange,
                                                                     TempoChange,
                                                                     KeepSingerInQueue,
                                                                     False))
                    ' When the first routing attempt handles the request, the method commits and
                    ' returns before any Singers row is created.
                    If PlaceholderResult.WasHandled Then
                        Transaction.Commit()
                        Return CreateQueueAddResult(PlaceholderResult.QueueEntryID, PlaceholderResult)
                    End If
                    ' The singer insert and the id lookup run in one command. ExecuteScalar
                    ' returns last_insert_rowid() from the same connection, which is the SingerID
                    ' just assigned.
                    Dim NewSingerID As Integer
                    Using command As SqliteCommand = Connection.CreateCommand()
                        command.Transaction = Transaction
                        command.CommandText = "INSERT INTO Singers (DisplayName, NormalisedDisplayName, LastUsed) " &
                                              "VALUES ($DisplayName, $NormalisedDisplayName, CURRENT_TIMESTAMP); " &
                                              "SELECT last_insert_rowid();"
                        command.Parameters.AddWithValue("$DisplayName", DisplayName)
                        ' The normalised form is stored next to the display name, and that is the
                        ' column GetVenueSingerNameMatchCounts searches.
                        command.Parameters.AddWithValue("$NormalisedDisplayName", NormaliseSingerName(DisplayName))
                        NewSingerID = Convert.ToInt32(command.ExecuteScalar())
                    End Using
                    ' Notes are written in a separate update on the row just inserted. A null
                    ' SingerNotes is stored as an empty string.
                    Using command As SqliteCommand = Connection.CreateCommand()
                        command.Transaction = Transaction
                        command.CommandText = "UPDATE Singers SET Notes = $notes WHERE SingerID = $id;"
                        command.Parameters.AddWithValue("$notes", If(SingerNotes, ""))
                        command.Parameters.AddWithValue("$id", NewSingerID)
                        command.ExecuteNonQuery()
                    End Using
                    ' The second routing attempt gets the new singer's ID and True as its last
                    ' argument, unlike the first, which got 0 and False.
                    Dim SingerPlaceholderResult As SingerQueueAddPolicyResult =
                        If(CreateDistinctSinger,
                           New SingerQueueAddPolicyResult(),
                           TryRouteSongToSingerPlaceholderQueueEntry(Connection,
                                                                     Transaction,
                                                                     ShowID,
                                                                     VenueID,
                                                                     TrackID,
                                                                     NewSingerID,
                                                                     DisplayName,
                                                                     KeyChange,
                                                                     TempoChange,
                                                                     KeepSingerInQueue,
                                                                     True))
                    ' On this path the venue usage is recorded, but TouchShow is not called,
                    ' unlike the fallback path below.
                    If SingerPlaceholderResult.WasHandled Then
                        UpdateSingerVenueUsage(Connection, Transaction, NewSingerID, VenueID)
                        Transaction.Commit()
                        Return CreateQueueAddResult(SingerPlaceholderResult.QueueEntryID, SingerPlaceholderResult)
                    End If
                    ' Runs before the insert, so a refused keep-in-queue slot throws and rolls
                    ' back the new singer along with everything else. QueueEntryID 0 is passed
                    ' because the entry does not exist yet.
                    ValidateKeepSingerQueueSlotIsAvailable(Connection, Transaction, ShowID, 0, NewSingerID, DisplayName, KeepSingerInQueue)
                    ' This inserts a normal song entry: the placeholder flag is False, so the
                    ' TrackID already checked above is stored as given.
                    Dim NewQueueEntryID As Integer = InsertQueueEntry(Connection, Transaction, ShowID, TrackID, NewSingerID, DisplayName, KeyChange, TempoChange, False, KeepSingerInQueue)
                    ' Seeding the singer queue from the new entry happens only when the singer is
                    ' kept in the queue, and it must follow the insert because it needs
                    ' NewQueueEntryID.
                    If KeepSingerInQueue Then
                        EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, NewQueueEntryID)
                    End If
                    UpdateSingerVenueUsage(Connection, Transaction, NewSingerID, VenueID)
                    ' TouchShow comes last, after all queue rows are written, so the queue rebuild
                    ' it starts sees the new entry.
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                    ' This path passes Nothing as the policy result, because no placeholder
                    ' routing took part.
                    Return CreateQueueAddResult(NewQueueEntryID, Nothing)
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' A shorthand for AddNewSingerToQueueWithResult that leaves CreateDistinctSinger False and
    ''' notes empty, and returns only the queue entry ID. A routed request returns the ID from the
    ''' routing result.
    ''' </summary>
    Public Shared Function AddNewSingerToQueue(ShowID As Integer,
                                               VenueID As Integer,
                                               TrackID As Integer,
                                               SingerName As String,
                                               Optional KeyChange As Integer = 0,
                                               Optional TempoChange As Integer = 0,
                                               Optional KeepSingerInQueue As Boolean = False
                                              ) As Integer
        Return AddNewSingerToQueueWithResult(ShowID, VenueID, TrackID, SingerName, KeyChange, TempoChange, KeepSingerInQueue).QueueEntryID
    End Function

    ''' <summary>
    ''' Adds a singer with no song. It first asks TryReuseActiveSingerPlaceholderQueueEntry to reuse
    ''' an existing entry for the same name. Otherwise it creates a Singers row and a placeholder
    ''' queue entry on the shared placeholder track, with key and tempo at 0. Returns the queue
    ''' entry ID either way.
    ''' </summary>
    Public Shared Function AddNewSingerPlaceholderToQueue(ShowID As Integer,
                                                          VenueID As Integer,
                                                          SingerName As String,
                                                          Optional KeepSingerInQueue As Boolean = False,
                                                          Optional SingerNotes As String = ""
                                                         ) As Integer
        ' TrackID is not asked for, so only the show ID and the trimmed name are checked before
        ' the gate is entered.
        Dim DisplayName As String = If(SingerName, "").Trim()
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If String.IsNullOrWhiteSpace(DisplayName) Then Throw New ArgumentException("Enter the singer name before creating a new singer.")
        EnterDatabaseWriteGate("AddNewSingerPlaceholderToQueue")
        Try
            Using Connection As SqliteConnection = GetConnection
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    ' SingerID 0 is passed because no singer has been created yet. When the call
                    ' handles the request, no Singers row is added.
                    Dim PlaceholderResult As SingerQueueAddPolicyResult = TryReuseActiveSingerPlaceholderQueueEntry(Connection,
                                                                                                                   Transaction,
                                                                                                                   ShowID,
                                                                                                                   0,
                                                                                                                   DisplayName,
                                                                                                                   KeepSingerInQueue)
                    If PlaceholderResult.WasHandled Then
                        Transaction.Commit()
                        Return PlaceholderResult.QueueEntryID
                    End If
                    Dim NewSingerID As Integer
                    Using command As SqliteCommand = Connection.CreateCommand()
                        command.Transaction = Transaction
                        command.CommandText = "INSERT INTO Singers (DisplayName, NormalisedDisplayName, LastUsed) " &
                                              "VALUES ($DisplayName, $NormalisedDisplayName, CURRENT_TIMESTAMP); " &
                                              "SELECT last_insert_rowid();"
                        command.Parameters.AddWithValue("$DisplayName", DisplayName)
                        command.Parameters.AddWithValue("$NormalisedDisplayName", NormaliseSingerName(DisplayName))
                        ' The new ID comes from last_insert_rowid() on the same connection, as in
                        ' the song path above.
                        NewSingerID = Convert.ToInt32(command.ExecuteScalar())
                    End Using
                    ' The keep-slot check runs before the notes update here. A refusal throws, and
                    ' the uncommitted transaction is rolled back when it is disposed, which also
                    ' removes the new singer.
                    ValidateKeepSingerQueueSlotIsAvailable(Connection, Transaction, ShowID, 0, NewSingerID, DisplayName, KeepSingerInQueue)
                    Using command As SqliteCommand = Connection.CreateCommand()
                        command.Transaction = Transaction
                        command.CommandText = "UPDATE Singers SET Notes = $notes WHERE SingerID = $id;"
                        command.Parameters.AddWithValue("$notes", If(SingerNotes, ""))
                        command.Parameters.AddWithValue("$id", NewSingerID)
                        command.ExecuteNonQuery()
                    End Using
                    ' TrackID 0 with IsSingerPlaceholder True makes InsertQueueEntry substitute
                    ' the shared placeholder track. KeyChange and TempoChange are fixed at 0
                    ' because there is no song yet.
                    Dim NewQueueEntryID As Integer = InsertQueueEntry(Connection,
                                                                      Transaction,
                                                                      ShowID,
                                                                      0,
                                                                      NewSingerID,
                                                                      DisplayName,
                                                                      0,
                                                                      0,
                                                                      True,
                                                                      KeepSingerInQueue)
                    ' Unlike the song path, no singer-queue seeding is done here, even when
                    ' KeepSingerInQueue is set.
                    UpdateSingerVenueUsage(Connection, Transaction, NewSingerID, VenueID)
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
    ''' Renames a singer everywhere in the database, and also in the given show's active queue
    ''' entries and its performance history. Returns False without touching the database for a
    ''' non-positive ID or a blank name. Returns True after commit even when no Singers row has that
    ''' ID, because the update's affected-row count is not checked.
    ''' </summary>
    Public Shared Function UpdateSingerDisplayName(SingerID As Integer,
                                                   CurrentShowID As Integer,
                                                   NewDisplayName As String
                                                  ) As Boolean
        Dim DisplayName As String = If(NewDisplayName, "").Trim()
        If SingerID <= 0 Then
            Return False
        End If
        If String.IsNullOrWhiteSpace(DisplayName) Then
            Return False
        End If
        ' The gate is entered only after both early returns, so those paths never hold it.
        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    ' This method rolls back explicitly on any error and then rethrows, so callers
                    ' see the original exception.
                    Try
                        Using command As SqliteCommand = Connection.CreateCommand()
                            command.Transaction = Transaction
                            command.CommandText = "UPDATE Singers " &
                                                  "SET DisplayName = $DisplayName, " &
                                                  "NormalisedDisplayName = $NormalisedDisplayName, " &
                                                  "LastUsed = CURRENT_TIMESTAMP " &
                                                  "WHERE SingerID = $SingerID;"
                            command.Parameters.AddWithValue("$DisplayName", DisplayName)
                            ' DisplayName and NormalisedDisplayName change together, so later
                            ' searches by normalised name find the new name.
                            command.Parameters.AddWithValue("$NormalisedDisplayName", NormaliseSingerName(DisplayName))
                            command.Parameters.AddWithValue("$SingerID", SingerID)
                            command.ExecuteNonQuery()
                        End Using
                        ' A CurrentShowID of zero or less renames only the Singers row. Queue and
                        ' history rows keep the old text, and no show is touched.
                        If CurrentShowID > 0 Then
                            Using command As SqliteCommand = Connection.CreateCommand()
                                command.Transaction = Transaction
                                ' Only entries still Waiting, Playing or Interrupted in this show
                                ' take the new name. Entries with other statuses keep the name
                                ' they were queued with.
                                command.CommandText = "UPDATE QueueEntries " &
                                                      "SET SingerName = $DisplayName " &
                                                      "WHERE ShowID = $ShowID " &
                                                      "AND SingerID = $SingerID " &
                                                      "AND Status IN ('Waiting', 'Playing', 'Interrupted');"
                                command.Parameters.AddWithValue("$DisplayName", DisplayName)
                                command.Parameters.AddWithValue("$ShowID", CurrentShowID)
                                command.Parameters.AddWithValue("$SingerID", SingerID)
                                command.ExecuteNonQuery()
                            End Using
                            Using command As SqliteCommand = Connection.CreateCommand()
                                command.Transaction = Transaction
                                ' History is renamed only for this show. Rows from earlier shows
                                ' keep the old name.
                                command.CommandText = "UPDATE PerformanceHistory " &
                                                      "SET SingerName = $DisplayName " &
                                                      "WHERE ShowID = $ShowID " &
                                                      "AND SingerID = $SingerID;"
                                command.Parameters.AddWithValue("$DisplayName", DisplayName)
                                command.Parameters.AddWithValue("$ShowID", CurrentShowID)
                                command.Parameters.AddWithValue("$SingerID", SingerID)
                                command.ExecuteNonQuery()
                            End Using
                            TouchShow(Connection, Transaction, CurrentShowID)
                        End If
                        Transaction.Commit()
                        Return True
                    Catch
                        Transaction.Rollback()
                        Throw
                    End Try
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Gives an existing, still-editable queue entry a brand-new singer. A new Singers row is
    ''' always created, even if another singer already has that name. The entry's usage count at the
    ''' venue is moved from the old singer to the new one. TrackID 0 leaves the song unchanged. A
    ''' positive TrackID sets a song, and a negative one turns the entry into a singer-only
    ''' placeholder.
    ''' </summary>
    Public Shared Sub UpdateQueueEntryWithNewSinger(ShowID As Integer,
                                                   VenueID As Integer,
                                                   QueueEntryID As Integer,
                                                   SingerName As String,
                                                   KeyChange As Integer,
                                                   TempoChange As Integer,
                                                   Optional TrackID As Integer = 0,
                                                   Optional UpdateKeepSingerInQueue As Boolean = False,
                                                   Optional KeepSingerInQueue As Boolean = False,
                                                   Optional SingerNotes As String = ""
                                                  )
        Dim DisplayName As String = If(SingerName, "").Trim()
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")
        If String.IsNullOrWhiteSpace(DisplayName) Then Throw New ArgumentException("Enter the singer name before creating a new singer.")
        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    ' Read first because it both checks that the entry is still Waiting or
                    ' Interrupted (otherwise it throws before anything is written) and captures
                    ' the singer whose venue usage must be reversed.
                    Dim OldSingerID As Integer = GetEditableQueueEntrySingerID(Connection, Transaction, ShowID, QueueEntryID)
                    Dim NewSingerID As Integer
                    Using command As SqliteCommand = Connection.CreateCommand()
                        command.Transaction = Transaction
                        command.CommandText = "INSERT INTO Singers (DisplayName, NormalisedDisplayName, LastUsed) " &
                                              "VALUES ($DisplayName, $NormalisedDisplayName, CURRENT_TIMESTAMP); " &
                                              "SELECT last_insert_rowid();"
                        command.Parameters.AddWithValue("$DisplayName", DisplayName)
                        command.Parameters.AddWithValue("$NormalisedDisplayName", NormaliseSingerName(DisplayName))
                        ' The new singer's ID comes from last_insert_rowid() on this connection.
                        NewSingerID = Convert.ToInt32(command.ExecuteScalar())
                    End Using
                    Using command As SqliteCommand = Connection.CreateCommand()
                        command.Transaction = Transaction
                        command.CommandText = "UPDATE Singers SET Notes = $notes WHERE SingerID = $id;"
                        command.Parameters.AddWithValue("$notes", If(SingerNotes, ""))
                        command.Parameters.AddWithValue("$id", NewSingerID)
                        command.ExecuteNonQuery()
                    End Using
                    ' Throws if the entry left an editable status after the read above, and the
                    ' transaction then rolls back the new singer too.
                    UpdateEditableQueueEntry(Connection,
                                             Transaction,
                                             ShowID,
                                             QueueEntryID,
                                             NewSingerID,
                                             DisplayName,
                                             KeyChange,
                                             TempoChange,
                                             TrackID,
                                             UpdateKeepSingerInQueue,
                                             KeepSingerInQueue)
                    ' Reversing comes before adding. An entry that had no singer gives OldSingerID
                    ' 0, and ReverseSingerVenueUsage then does nothing.
                    ReverseSingerVenueUsage(Connection, Transaction, OldSingerID, VenueID)
                    UpdateSingerVenueUsage(Connection, Transaction, NewSingerID, VenueID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the singer ID of a queue entry that is Waiting or Interrupted in the given show. A
    ''' Playing entry, another show's entry or a missing ID throws InvalidOperationException. An
    ''' entry with a NULL SingerID returns 0 through COALESCE, so only a missing row produces the
    ''' exception.
    ''' </summary>
    Private Shared Function GetEditableQueueEntrySingerID(Connection As SqliteConnection,
                                                          Transaction As SqliteTransaction,
                                                          ShowID As Integer,
                                                          QueueEntryID As Integer
                                                         ) As Integer
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            command.CommandText = "SELECT COALESCE(SingerID, 0) " &
                                  "FROM QueueEntries " &
                                  "WHERE ShowID = $ShowID " &
                                  "AND QueueEntryID = $QueueEntryID " &
                                  "AND Status IN ('Waiting', 'Interrupted') " &
                                  "LIMIT 1;"
            command.Parameters.AddWithValue("$ShowID", ShowID)
            command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            Dim Result As Object = command.ExecuteScalar()
            If Result Is Nothing OrElse Result Is DBNull.Value Then
                Throw New InvalidOperationException("The selected singer is no longer waiting in the queue.")
            End If
            Return Convert.ToInt32(Result)
        End Using
    End Function

    ''' <summary>
    ''' Returns the DisplayName of the given singer inside the caller's transaction. It throws
    ''' InvalidOperationException when no row exists or the stored name is NULL.
    ''' </summary>
    Private Shared Function GetSingerDisplayName(Connection As SqliteConnection,
                                                 Transaction As SqliteTransaction,
                                                 SingerID As Integer
                                                ) As String
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            command.CommandText = "SELECT DisplayName " &
                                  "FROM Singers " &
                                  "WHERE SingerID = $SingerID " &
                                  "LIMIT 1;"
            command.Parameters.AddWithValue("$SingerID", SingerID)
            Dim Result As Object = command.ExecuteScalar()
            If Result Is Nothing OrElse Result Is DBNull.Value Then
                Throw New InvalidOperationException("The selected singer could not be found.")
            End If
            Return Result.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Rewrites the singer, name, key and tempo of a queue entry in the given show that is still
    ''' Waiting or Interrupted. It can also change the track and the keep flag, then copies the
    ''' singer fields onto that entry's PerformanceHistory rows. The UPDATE must change exactly one
    ''' row or the method throws, which is how a status change made between read and write is
    ''' caught.
    ''' </summary>
    Private Shared Sub UpdateEditableQueueEntry(Connection As SqliteConnection,
                                                Transaction As SqliteTransaction,
                                                ShowID As Integer,
                                                QueueEntryID As Integer,
                                                SingerID As Integer,
                                                SingerName As String,
                                                KeyChange As Integer,
                                                TempoChange As Integer,
                                                Optional TrackID As Integer = 0,
                                                Optional UpdateKeepSingerInQueue As Boolean = False,
                                                Optional KeepSingerInQueue As Boolean = False
                                               )
        ' The keep-slot check runs before any write and receives the real QueueEntryID, whereas
        ' new-entry paths pass 0.
        If UpdateKeepSingerInQueue Then
            ValidateKeepSingerQueueSlotIsAvailable(Connection, Transaction, ShowID, QueueEntryID, SingerID, SingerName, KeepSingerInQueue)
        End If
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            Dim TrackSql As String = ""
            Dim KeepSql As String = ""
            ' Each fragment ends in ", " because it is placed before the SingerID assignment.
            ' Giving the entry a real track clears its placeholder flag. A TrackID below zero
            ' clears the song instead, and the entry becomes a singer-only placeholder.
            If TrackID > 0 Then TrackSql = "TrackID = $TrackID, IsSingerPlaceholder = 0, "
            ' For a negative TrackID, $TrackID is bound to the shared placeholder track's ID, not
            ' the negative number. For example, TrackID -1 stores the placeholder track's ID and
            ' sets IsSingerPlaceholder to 1.
            If TrackID < 0 Then TrackSql = "TrackID = $TrackID, IsSingerPlaceholder = 1, "
            ' When UpdateKeepSingerInQueue is False, the KeepSingerInQueue column is left as it
            ' was, whatever the KeepSingerInQueue argument says.
            If UpdateKeepSingerInQueue Then KeepSql = "KeepSingerInQueue = $KeepSingerInQueue, "
            command.CommandText = "UPDATE QueueEntries " &
                                  "SET " & TrackSql & KeepSql & "SingerID = $SingerID, " &
                                  "SingerName = $SingerName, " &
                                  "KeyChange = $KeyChange, " &
                                  "TempoChange = $TempoChange " &
                                  "WHERE ShowID = $ShowID " &
                                  "AND QueueEntryID = $QueueEntryID " &
                                  "AND Status IN ('Waiting', 'Interrupted');"
            command.Parameters.AddWithValue("$SingerID", SingerID)
            command.Parameters.AddWithValue("$SingerName", SingerName)
            ' The parameters bound for $TrackID and $KeepSingerInQueue follow the same conditions
            ' as the SQL fragments above, so each placeholder in the text has a bound value.
            If TrackID > 0 Then command.Parameters.AddWithValue("$TrackID", TrackID)
            If TrackID < 0 Then command.Parameters.AddWithValue("$TrackID", GetOrCreateSingerPlaceholderTrackID(Connection, Transaction))
            If UpdateKeepSingerInQueue Then command.Parameters.AddWithValue("$KeepSingerInQueue", If(KeepSingerInQueue, 1, 0))
            command.Parameters.AddWithValue("$KeyChange", KeyChange)
            command.Parameters.AddWithValue("$TempoChange", TempoChange)
            command.Parameters.AddWithValue("$ShowID", ShowID)
            command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            ' Zero rows means the entry is gone, belongs to another show, or is no longer Waiting
            ' or Interrupted.
            If command.ExecuteNonQuery() <> 1 Then
                Throw New InvalidOperationException("The selected singer is no longer waiting in the queue.")
            End If
        End Using
        If UpdateKeepSingerInQueue Then
            ' AndAlso short-circuits, so UpdateSingerQueueHeadAudioSettings runs only for kept
            ' entries whose track was left alone or cleared (TrackID 0 or below).
            ' ApplySingerQueueHeadToQueueEntry runs only when that call returns True.
            If KeepSingerInQueue AndAlso TrackID <= 0 AndAlso UpdateSingerQueueHeadAudioSettings(Connection, Transaction, ShowID, QueueEntryID, KeyChange, TempoChange) Then
                ApplySingerQueueHeadToQueueEntry(Connection, Transaction, ShowID, QueueEntryID)
            End If
        End If
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            ' History rows are matched by QueueEntryID alone, with no show or status filter, so
            ' every history row for this entry takes the new singer, key and tempo.
            command.CommandText = "UPDATE PerformanceHistory " &
                                  "SET SingerID = $SingerID, " &
                                  "SingerName = $SingerName, " &
                                  "KeyChange = $KeyChange, " &
                                  "TempoChange = $TempoChange " &
                                  "WHERE QueueEntryID = $QueueEntryID;"
            command.Parameters.AddWithValue("$SingerID", SingerID)
            command.Parameters.AddWithValue("$SingerName", SingerName)
            command.Parameters.AddWithValue("$KeyChange", KeyChange)
            command.Parameters.AddWithValue("$TempoChange", TempoChange)
            command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Undoes one use of a singer at a venue: decrements TimesUsed with a floor of zero, then
    ''' deletes the link row once it reaches zero. For example, 3 becomes 2 and the row stays, while
    ''' 1 becomes 0 and the row is removed. Does nothing for a non-positive singer or venue ID.
    ''' </summary>
    Private Shared Sub ReverseSingerVenueUsage(Connection As SqliteConnection,
                                               Transaction As SqliteTransaction,
                                               SingerID As Integer,
                                               VenueID As Integer
                                              )
        If SingerID <= 0 OrElse VenueID <= 0 Then Exit Sub
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            ' The CASE keeps a count that is already 0 at 0 instead of going negative.
            command.CommandText = "UPDATE SingerVenues " &
                                  "SET TimesUsed = CASE WHEN TimesUsed > 0 THEN TimesUsed - 1 ELSE 0 END " &
                                  "WHERE SingerID = $SingerID AND VenueID = $VenueID;"
            command.Parameters.AddWithValue("$SingerID", SingerID)
            command.Parameters.AddWithValue("$VenueID", VenueID)
            command.ExecuteNonQuery()
        End Using
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            ' Runs after the decrement, so a singer whose only use here was moved away is no
            ' longer linked to the venue and drops out of the venue name counts.
            command.CommandText = "DELETE FROM SingerVenues " &
                                  "WHERE SingerID = $SingerID AND VenueID = $VenueID AND TimesUsed <= 0;"
            command.Parameters.AddWithValue("$SingerID", SingerID)
            command.Parameters.AddWithValue("$VenueID", VenueID)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Appends an entry to the end of the show's active queue with Status and CallStatus both
    ''' 'Waiting', and returns its new QueueEntryID. A SingerID of zero or less is stored as NULL.
    ''' </summary>
    Private Shared Function InsertQueueEntry(Connection As SqliteConnection,
                                             Transaction As SqliteTransaction,
                                             ShowID As Integer,
                                             TrackID As Integer,
                                             SingerID As Integer,
                                             SingerName As String,
                                             KeyChange As Integer,
                                             TempoChange As Integer,
                                             Optional IsSingerPlaceholder As Boolean = False,
                                             Optional KeepSingerInQueue As Boolean = False
                                            ) As Integer
        Dim TrackIDToInsert As Integer = TrackID
        ' Only placeholder entries with no positive TrackID get the shared placeholder track. A
        ' non-placeholder entry stores TrackID as given, so callers check it first.
        If IsSingerPlaceholder AndAlso TrackIDToInsert <= 0 Then
            TrackIDToInsert = GetOrCreateSingerPlaceholderTrackID(Connection, Transaction)
        End If
        Dim QueuePosition As Integer
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            ' The new position is one past the highest among Waiting, Playing and Interrupted
            ' entries, and 1 when there are none. For example, active positions 1, 2 and 5 give 6.
            ' Entries in other statuses are ignored.
            command.CommandText = "SELECT COALESCE(MAX(QueuePosition), 0) + 1 " &
                                  "FROM QueueEntries " &
                                  "WHERE ShowID = $ShowID " &
                                  "AND Status IN ('Waiting', 'Playing', 'Interrupted');"
            command.Parameters.AddWithValue("$ShowID", ShowID)
            QueuePosition = Convert.ToInt32(command.ExecuteScalar())
        End Using
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            command.CommandText = "INSERT INTO QueueEntries " &
                                  "(ShowID, TrackID, SingerID, SingerName, QueuePosition, KeyChange, TempoChange, Status, CallStatus, IsSingerPlaceholder, KeepSingerInQueue) " &
                                  "VALUES " &
                                  "($ShowID, $TrackID, $SingerID, $SingerName, $QueuePosition, $KeyChange, $TempoChange, 'Waiting', 'Waiting', $IsSingerPlaceholder, $KeepSingerInQueue); " &
                                  "SELECT last_insert_rowid();"
            command.Parameters.AddWithValue("$ShowID", ShowID)
            command.Parameters.AddWithValue("$TrackID", TrackIDToInsert)
            ' The cast to Object lets both branches of If share a type, so the parameter gets
            ' either the ID or a database NULL.
            command.Parameters.AddWithValue("$SingerID", If(SingerID > 0, CType(SingerID, Object), DBNull.Value))
            command.Parameters.AddWithValue("$SingerName", SingerName)
            command.Parameters.AddWithValue("$QueuePosition", QueuePosition)
            command.Parameters.AddWithValue("$KeyChange", KeyChange)
            command.Parameters.AddWithValue("$TempoChange", TempoChange)
            ' SQLite has no boolean type here, so flags are stored as 1 or 0.
            command.Parameters.AddWithValue("$IsSingerPlaceholder", If(IsSingerPlaceholder, 1, 0))
            command.Parameters.AddWithValue("$KeepSingerInQueue", If(KeepSingerInQueue, 1, 0))
            Return Convert.ToInt32(command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Returns the ID of the single hidden track row used by singer-only entries. It finds the row
    ''' by its fixed disc code and inserts it the first time it is needed. The insert is part of the
    ''' caller's transaction, so a rollback removes a newly created row as well.
    ''' </summary>
    Private Shared Function GetOrCreateSingerPlaceholderTrackID(Connection As SqliteConnection,
                                                                 Transaction As SqliteTransaction
                                                                ) As Integer
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            command.CommandText = "SELECT TrackID FROM Tracks WHERE DiscCode = $DiscCode LIMIT 1;"
            command.Parameters.AddWithValue("$DiscCode", "__KARAPLAYER_SINGER_PLACEHOLDER__")
            Dim Result As Object = command.ExecuteScalar()
            ' A found row is returned at once, so repeated calls reuse one track rather than
            ' adding another.
            If Result IsNot Nothing AndAlso Result IsNot DBNull.Value Then
                Return Convert.ToInt32(Result)
            End If
        End Using
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            ' IsActive is written as 0 on this row.
            command.CommandText = "INSERT INTO Tracks " &
                                  "(DiscCode, Artist, Title, MediaType, OriginalFilename, NormalisedDiscCode, NormalisedArtist, NormalisedTitle, IsActive) " &
                                  "VALUES " &
                                  "($DiscCode, $Artist, $Title, $MediaType, $OriginalFilename, $NormalisedDiscCode, $NormalisedArtist, $NormalisedTitle, 0); " &
                                  "SELECT last_insert_rowid();"
            command.Parameters.AddWithValue("$DiscCode", "__KARAPLAYER_SINGER_PLACEHOLDER__")
            command.Parameters.AddWithValue("$Artist", "KaraPlayer")
            command.Parameters.AddWithValue("$Title", "Singer-only placeholder")
            command.Parameters.AddWithValue("$MediaType", "Placeholder")
            command.Parameters.AddWithValue("$OriginalFilename", "")
            command.Parameters.AddWithValue("$NormalisedDiscCode", "__KARAPLAYER_SINGER_PLACEHOLDER__")
            command.Parameters.AddWithValue("$NormalisedArtist", "KARAPLAYER")
            command.Parameters.AddWithValue("$NormalisedTitle", "SINGER ONLY PLACEHOLDER")
            Return Convert.ToInt32(command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Marks a singer as just used and, for a positive VenueID, records one more use at that venue.
    ''' The first use inserts TimesUsed 1. Each later use goes through the ON CONFLICT branch and
    ''' adds 1, for example 1 becomes 2. ReverseSingerVenueUsage undoes one such step.
    ''' </summary>
    Private Shared Sub UpdateSingerVenueUsage(Connection As SqliteConnection,
                                              Transaction As SqliteTransaction,
                                              SingerID As Integer,
                                              VenueID As Integer
                                             )
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            ' LastUsed on the singer is refreshed even when VenueID is zero or less and no
            ' SingerVenues row is written.
            command.CommandText = "UPDATE Singers SET LastUsed = CURRENT_TIMESTAMP WHERE SingerID = $SingerID;"
            command.Parameters.AddWithValue("$SingerID", SingerID)
            command.ExecuteNonQuery()
        End Using
        If VenueID > 0 Then
            Using command As SqliteCommand = Connection.CreateCommand()
                command.Transaction = Transaction
                command.CommandText = "INSERT INTO SingerVenues (SingerID, VenueID, TimesUsed, LastUsed) " &
                                      "VALUES ($SingerID, $VenueID, 1, CURRENT_TIMESTAMP) " &
                                      "ON CONFLICT(SingerID, VenueID) DO UPDATE SET " &
                                      "TimesUsed = TimesUsed + 1, " &
                                      "LastUsed = CURRENT_TIMESTAMP;"
                command.Parameters.AddWithValue("$SingerID", SingerID)
                command.Parameters.AddWithValue("$VenueID", VenueID)
                command.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the show's normalised queues through RebuildNormalisedQueuesForShow, then stamps
    ''' the show's LastUpdated with the current time, both inside the caller's transaction. The
    ''' write paths call it after their queue changes, so the rebuild works on the updated rows.
    ''' </summary>
    Private Shared Sub TouchShow(Connection As SqliteConnection,
                                  Transaction As SqliteTransaction,
                                  ShowID As Integer
                                 )
        ' The rebuild shares the caller's transaction, so its changes are committed or rolled back
        ' together with the queue edits that caused it.
        RebuildNormalisedQueuesForShow(Connection, Transaction, ShowID)
        Using command As SqliteCommand = Connection.CreateCommand()
            command.Transaction = Transaction
            command.CommandText = "UPDATE Shows SET LastUpdated = CURRENT_TIMESTAMP WHERE ShowID = $ShowID;"
            command.Parameters.AddWithValue("$ShowID", ShowID)
            command.ExecuteNonQuery()
        End Using
    End Sub
End Class

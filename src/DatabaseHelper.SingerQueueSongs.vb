' Keeps each show's per-singer song lists (SingerQueueSongs rows keyed by QueueEntryID) in step
' with the QueueEntries row that stands for that singer in the main queue. Most public methods
' take the database write gate, open a connection and a transaction, run their SQL, then call
' ApplySingerQueueHeadToQueueEntry so the entry's TrackID, KeyChange and TempoChange mirror the
' head of the singer's list, call TouchShow and commit. Writes to entries are filtered to rows
' whose Status is Waiting or Interrupted, so a started or finished entry is left as it is.
' RebuildNormalisedQueuesForShow separately derives the Queues and QueueItems tables from
' QueueEntries and SingerQueueSongs: one Main queue per show plus one Singer queue for each entry
' that keeps its singer.
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Rebuilds Queues and QueueItems for one show from scratch inside the caller's connection and
    ''' transaction, so the rebuild commits or rolls back together with whatever change triggered
    ''' it. A ShowID of zero or less returns before any statement runs.
    ''' </summary>
    Private Shared Sub RebuildNormalisedQueuesForShow(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer)
        If ShowID <= 0 Then Exit Sub

        ' Items are deleted before their queues because they are found through a subquery on
        ' Queues; deleting the Queues rows first would leave that subquery empty and the items
        ' orphaned.
        Using deleteItemsCommand = Connection.CreateCommand()
            deleteItemsCommand.Transaction = Transaction
            deleteItemsCommand.CommandText =
               "DELETE FROM QueueItems
WHERE QueueID IN (SELECT QueueID FROM Queues WHERE ShowID = $ShowID);"
            deleteItemsCommand.Parameters.AddWithValue("$ShowID", ShowID)
            deleteItemsCommand.ExecuteNonQuery()
        End Using

        Using deleteQueuesCommand = Connection.CreateCommand()
            deleteQueuesCommand.Transaction = Transaction
            deleteQueuesCommand.CommandText = "DELETE FROM Queues WHERE ShowID = $ShowID;"
            deleteQueuesCommand.Parameters.AddWithValue("$ShowID", ShowID)
            deleteQueuesCommand.ExecuteNonQuery()
        End Using

        ' One Main queue per show, with singer and entry IDs of 0 and the final flag True; the
        ' Singer queues below set that flag only for Waiting or Interrupted entries.
        Dim mainQueueID = InsertNormalisedQueue(Connection, Transaction, ShowID, "Main", 0, 0, True)

        ' All entry rows are buffered before any insert, so the reader is closed before
        ' InsertNormalisedQueue and InsertNormalisedQueueItem write on the same connection.
        Dim entryRows As New List(Of NormalisedQueueEntrySeedRow)()
        Using selectEntriesCommand = Connection.CreateCommand()
            selectEntriesCommand.Transaction = Transaction
            ' COALESCE maps NULL SingerID, flags and DateStarted to 0 or an empty string so the
            ' typed Get calls below do not meet DBNull. The CASE column is 1 when the entry has at
            ' least one SingerQueueSongs row. Ordering by QueueEntryID after QueuePosition keeps
            ' entries that share a position in a stable order.
            selectEntriesCommand.CommandText =
               "SELECT QueueEntryID, TrackID, COALESCE(SingerID, 0), SingerName, QueuePosition,
       KeyChange, TempoChange, Status, CallStatus,
       COALESCE(IsSingerPlaceholder, 0), COALESCE(KeepSingerInQueue, 0), DateAdded, COALESCE(DateStarted, ''),
       CASE
           WHEN EXISTS (SELECT 1 FROM SingerQueueSongs WHERE SingerQueueSongs.QueueEntryID = QueueEntries.QueueEntryID) THEN 1
           ELSE 0
       END
FROM QueueEntries
WHERE ShowID = $ShowID
ORDER BY QueuePosition, QueueEntryID;"
            selectEntriesCommand.Parameters.AddWithValue("$ShowID", ShowID)
            Using entryReader = selectEntriesCommand.ExecuteReader()
                While entryReader.Read()
                    ' Ordinals follow the SELECT column order exactly; adding or moving a column
                    ' in the query means renumbering these reads.
                    entryRows.Add(New NormalisedQueueEntrySeedRow With {
                       .QueueEntryID = entryReader.GetInt32(0),
                       .TrackID = entryReader.GetInt32(1),
                       .SingerID = entryReader.GetInt32(2),
                       .SingerName = entryReader.GetString(3),
                       .QueuePosition = entryReader.GetInt32(4),
                       .KeyChange = entryReader.GetInt32(5),
                       .TempoChange = entryReader.GetInt32(6),
                       .Status = entryReader.GetString(7),
                       .CallStatus = entryReader.GetString(8),
                       .IsSingerPlaceholder = entryReader.GetInt32(9) = 1,
                       .KeepSingerInQueue = entryReader.GetInt32(10) = 1,
                       .DateAdded = entryReader.GetString(11),
                       .DateStarted = entryReader.GetString(12),
                       .HasSingerQueueSongs = entryReader.GetInt32(13) = 1
                    })
                End While
            End Using
        End Using

        For Each entryRow In entryRows
            ' The Main queue item carries a real track only when the entry's song is not held
            ' elsewhere. Keep=1 with a song list gives 0, because the songs go into the Singer
            ' queue instead; a placeholder gives 0; otherwise the entry's own TrackID. For
            ' example, Keep=1, no songs, not a placeholder, TrackID 42 gives 42.
            Dim seedTrackID = If(entryRow.KeepSingerInQueue AndAlso entryRow.HasSingerQueueSongs,
                                 0,
                                 If(entryRow.IsSingerPlaceholder, 0, entryRow.TrackID))
            ' Parent item ID and SingerQueueSongID are passed as 0 for a Main queue item. Key and
            ' tempo are copied only when a track was seeded, so trackless items always store 0 and
            ' 0. The returned item ID becomes the parent of this entry's Singer queue items.
            Dim seedParentItemID = InsertNormalisedQueueItem(Connection, Transaction,
                  mainQueueID, 0, entryRow.QueueEntryID, 0,
                  entryRow.SingerID, entryRow.SingerName, seedTrackID,
                  entryRow.QueuePosition, If(seedTrackID > 0, entryRow.KeyChange, 0), If(seedTrackID > 0, entryRow.TempoChange, 0),
                  entryRow.Status, entryRow.CallStatus, "QueueEntry", entryRow.DateAdded, entryRow.DateStarted)

            ' The final argument is True only when the entry's Status equals Waiting or
            ' Interrupted, compared case-insensitively.
            If entryRow.KeepSingerInQueue Then
                Dim singerQueueID = InsertNormalisedQueue(Connection, Transaction, ShowID, "Singer", entryRow.SingerID, entryRow.QueueEntryID,
                                                          String.Equals(entryRow.Status, "Waiting", StringComparison.OrdinalIgnoreCase) OrElse
                                                          String.Equals(entryRow.Status, "Interrupted", StringComparison.OrdinalIgnoreCase))
                ' Inside this branch Keep is already true, so the seed track works out to the same
                ' value as seedTrackID above. It is 0 whenever a song list exists, which leaves
                ' the list rows alone to fill the Singer queue.
                InsertNormalisedSingerQueueItems(Connection, Transaction,
                  entryRow.QueueEntryID, singerQueueID, seedParentItemID,
                  entryRow.SingerID, entryRow.SingerName,
                  If(entryRow.HasSingerQueueSongs, 0, If(entryRow.IsSingerPlaceholder, 0, entryRow.TrackID)),
                  entryRow.KeyChange, entryRow.TempoChange, entryRow.DateAdded)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies one entry's SingerQueueSongs rows into its Singer queue as children of
    ''' ParentQueueItemID. When the list is empty it falls back to a single item built from the
    ''' entry's own track, if that track is positive.
    ''' </summary>
    Private Shared Sub InsertNormalisedSingerQueueItems(Connection As SqliteConnection,
                                                         Transaction As SqliteTransaction,
                                                         QueueEntryID As Integer,
                                                         SingerQueueID As Integer,
                                                         ParentQueueItemID As Integer,
                                                         SingerID As Integer,
                                                         SingerName As String,
                                                         SeedTrackID As Integer,
                                                         SeedKeyChange As Integer,
                                                         SeedTempoChange As Integer,
                                                         SeedDateAdded As String)
        ' Counts the list rows inserted below; after the loop it equals singerSongRows.Count and
        ' decides whether the fallback seed item is needed.
        Dim insertedQueueSongCount As Integer = 0
        ' Rows are buffered so the reader is closed before the inserts reuse the connection.
        Dim singerSongRows As New List(Of NormalisedSingerQueueSeedRow)()
        Using selectSongsCommand = Connection.CreateCommand()
            selectSongsCommand.Transaction = Transaction
            selectSongsCommand.CommandText =
               "SELECT SingerQueueSongID, TrackID, QueuePosition, KeyChange, TempoChange, DateAdded
FROM SingerQueueSongs
WHERE QueueEntryID = $QueueEntryID
ORDER BY QueuePosition, SingerQueueSongID;"
            selectSongsCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            Using songReader = selectSongsCommand.ExecuteReader()
                While songReader.Read()
                    singerSongRows.Add(New NormalisedSingerQueueSeedRow With {
                       .SingerQueueSongID = songReader.GetInt32(0),
                       .TrackID = songReader.GetInt32(1),
                       .QueuePosition = songReader.GetInt32(2),
                       .KeyChange = songReader.GetInt32(3),
                       .TempoChange = songReader.GetInt32(4),
                       .DateAdded = songReader.GetString(5)
                    })
                End While
            End Using
        End Using

        ' Each list song keeps its own position, key and tempo, and is stored with Waiting and
        ' Waiting status, source "SingerQueueSong" and an empty DateStarted.
        For Each singerSongRow In singerSongRows
            insertedQueueSongCount += 1
            InsertNormalisedQueueItem(Connection, Transaction,
                     SingerQueueID, ParentQueueItemID, QueueEntryID, singerSongRow.SingerQueueSongID,
                     SingerID, SingerName, singerSongRow.TrackID, singerSongRow.QueuePosition,
                     singerSongRow.KeyChange, singerSongRow.TempoChange,
                     "Waiting", "Waiting", "SingerQueueSong", singerSongRow.DateAdded, "")
        Next

        ' Fallback when the list is empty: one "QueueEntrySeed" item at position 1, with
        ' QueueEntryID and SingerQueueSongID passed as 0. For example, an entry kept in the queue
        ' with no songs and TrackID 42 gets a single item for track 42 at position 1. A seed of 0
        ' (placeholder or no track) inserts nothing.
        If insertedQueueSongCount = 0 AndAlso SeedTrackID > 0 Then
            InsertNormalisedQueueItem(Connection, Transaction,
                     SingerQueueID, ParentQueueItemID, 0, 0,
                     SingerID, SingerName, SeedTrackID, 1,
                     SeedKeyChange, SeedTempoChange, "Waiting", "Waiting", "QueueEntrySeed", SeedDateAdded, "")
        End If
    End Sub

    ''' <summary>
    ''' Copies the head song onto the QueueEntries row, picking the lowest QueuePosition with ties
    ''' broken by the lowest ID. If the entry has no songs, it turns the entry into a placeholder on
    ''' the shared placeholder track instead. Both branches force KeepSingerInQueue to 1 and match
    ''' only Waiting or Interrupted entries of this show. firstSongID staying 0 is the signal that
    ''' no head row was found.
    ''' </summary>
    Private Shared Sub ApplySingerQueueHeadToQueueEntry(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer, QueueEntryID As Integer)
        Dim firstSongID As Integer = 0
        Dim firstTrackID As Integer = 0
        Dim firstKeyChange As Integer = 0
        Dim firstTempoChange As Integer = 0

        Using selectFirstSongCommand = Connection.CreateCommand()
            selectFirstSongCommand.Transaction = Transaction
            selectFirstSongCommand.CommandText =
               "SELECT SingerQueueSongID, TrackID, KeyChange, TempoChange
FROM SingerQueueSongs
WHERE QueueEntryID = $QueueEntryID
ORDER BY QueuePosition, SingerQueueSongID
LIMIT 1;"
            selectFirstSongCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            Using firstSongReader = selectFirstSongCommand.ExecuteReader()
                If firstSongReader.Read() Then
                    firstSongID = firstSongReader.GetInt32(0)
                    firstTrackID = firstSongReader.GetInt32(1)
                    firstKeyChange = firstSongReader.GetInt32(2)
                    firstTempoChange = firstSongReader.GetInt32(3)
                End If
            End Using
        End Using

        ' Head found: the entry takes the head's track, key and tempo, and stops being a
        ' placeholder.
        If firstSongID > 0 Then
            Using updateEntryCommand = Connection.CreateCommand()
                updateEntryCommand.Transaction = Transaction
                updateEntryCommand.CommandText =
                   "UPDATE QueueEntries
SET TrackID = $TrackID,
    KeyChange = $KeyChange,
    TempoChange = $TempoChange,
    IsSingerPlaceholder = 0,
    KeepSingerInQueue = 1
WHERE ShowID = $ShowID
  AND QueueEntryID = $QueueEntryID
  AND Status IN ('Waiting', 'Interrupted');"
                updateEntryCommand.Parameters.AddWithValue("$TrackID", firstTrackID)
                updateEntryCommand.Parameters.AddWithValue("$KeyChange", firstKeyChange)
                updateEntryCommand.Parameters.AddWithValue("$TempoChange", firstTempoChange)
                updateEntryCommand.Parameters.AddWithValue("$ShowID", ShowID)
                updateEntryCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                updateEntryCommand.ExecuteNonQuery()
            End Using
        Else
            ' Empty list: key and tempo reset to 0, and the placeholder track ID is fetched or
            ' created within the same transaction so it commits or rolls back with this update.
            Using updateEntryCommand = Connection.CreateCommand()
                updateEntryCommand.Transaction = Transaction
                updateEntryCommand.CommandText =
                   "UPDATE QueueEntries
SET TrackID = $TrackID,
    KeyChange = 0,
    TempoChange = 0,
    IsSingerPlaceholder = 1,
    KeepSingerInQueue = 1
WHERE ShowID = $ShowID
  AND QueueEntryID = $QueueEntryID
  AND Status IN ('Waiting', 'Interrupted');"
                updateEntryCommand.Parameters.AddWithValue("$TrackID", GetOrCreateSingerPlaceholderTrackID(Connection, Transaction))
                updateEntryCommand.Parameters.AddWithValue("$ShowID", ShowID)
                updateEntryCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                updateEntryCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sets key and tempo on the head song only, using the same head ordering as
    ''' ApplySingerQueueHeadToQueueEntry. It returns False when nothing changed: an empty list, an
    ''' entry in another show, or an entry no longer Waiting or Interrupted. It does not write
    ''' QueueEntries; that copy is done by ApplySingerQueueHeadToQueueEntry.
    ''' </summary>
    Private Shared Function UpdateSingerQueueHeadAudioSettings(Connection As SqliteConnection,
                                                                Transaction As SqliteTransaction,
                                                                ShowID As Integer,
                                                                QueueEntryID As Integer,
                                                                KeyChange As Integer,
                                                                TempoChange As Integer) As Boolean
        Using headSongUpdateCommand = Connection.CreateCommand()
            headSongUpdateCommand.Transaction = Transaction
            headSongUpdateCommand.CommandText =
               "UPDATE SingerQueueSongs
SET KeyChange = $KeyChange,
    TempoChange = $TempoChange
WHERE QueueEntryID = $QueueEntryID
  AND SingerQueueSongID = (SELECT HeadSongs.SingerQueueSongID
                           FROM SingerQueueSongs AS HeadSongs
                           WHERE HeadSongs.QueueEntryID = $QueueEntryID
                           ORDER BY HeadSongs.QueuePosition, HeadSongs.SingerQueueSongID
                           LIMIT 1)
  AND EXISTS (SELECT 1
              FROM QueueEntries
              WHERE QueueEntries.QueueEntryID = SingerQueueSongs.QueueEntryID
                AND QueueEntries.ShowID = $ShowID
                AND QueueEntries.Status IN ('Waiting', 'Interrupted'));"
            headSongUpdateCommand.Parameters.AddWithValue("$KeyChange", KeyChange)
            headSongUpdateCommand.Parameters.AddWithValue("$TempoChange", TempoChange)
            headSongUpdateCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            headSongUpdateCommand.Parameters.AddWithValue("$ShowID", ShowID)
            Return headSongUpdateCommand.ExecuteNonQuery() > 0
        End Using
    End Function

    ''' <summary>
    ''' Core add used inside an existing transaction. The order of steps is validate, mark the entry
    ''' as keeping its singer, seed the list, insert the song, re-apply the head, then touch the
    ''' show. It throws before any write when an ID is zero or negative.
    ''' </summary>
    Private Shared Function AddSongToSingerQueue(Connection As SqliteConnection,
                                                 Transaction As SqliteTransaction,
                                                 ShowID As Integer,
                                                 QueueEntryID As Integer,
                                                 TrackID As Integer,
                                                 KeyChange As Integer,
                                                 TempoChange As Integer) As SingerQueueSongAddResult
        If ShowID <= 0 OrElse QueueEntryID <= 0 OrElse TrackID <= 0 Then
            Throw New ArgumentException("The singer queue song details are incomplete.")
        End If

        ' This update doubles as the existence and status check: anything other than exactly one
        ' matched row means the entry is missing, in another show, or no longer Waiting or
        ' Interrupted.
        Using markKeepCommand = Connection.CreateCommand()
            markKeepCommand.Transaction = Transaction
            markKeepCommand.CommandText =
               "UPDATE QueueEntries
SET KeepSingerInQueue = 1
WHERE ShowID = $ShowID
  AND QueueEntryID = $QueueEntryID
  AND Status IN ('Waiting', 'Interrupted');"
            markKeepCommand.Parameters.AddWithValue("$ShowID", ShowID)
            markKeepCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

            If markKeepCommand.ExecuteNonQuery() <> 1 Then
                ' The throw leaves the caller's transaction uncommitted, so no partial add
                ' survives.
                Throw New InvalidOperationException("The selected singer is no longer waiting in the queue.")
            End If
        End Using

        ' The count returned here drives the result flags. For example, 0 means the new song
        ' becomes the current song; 3 means it was appended behind existing songs.
        Dim legacySongCount = EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, QueueEntryID)
        Dim addResult = InsertSingerQueueSong(Connection, Transaction, QueueEntryID, TrackID, KeyChange, TempoChange)
        addResult.BecameCurrentSong = (legacySongCount = 0)
        addResult.AppendedToQueue = (legacySongCount > 0)
        ' Run after the insert so the entry reflects whichever song now heads the list; for a
        ' first song, that is the one just added.
        ApplySingerQueueHeadToQueueEntry(Connection, Transaction, ShowID, QueueEntryID)
        TouchShow(Connection, Transaction, ShowID)
        Return addResult
    End Function

    ''' <summary>
    ''' Public wrapper that owns the gate, connection and transaction. An exception skips Commit, so
    ''' disposing the transaction discards the writes, while Finally still releases the gate.
    ''' </summary>
    Public Shared Function AddSongToSingerQueue(ShowID As Integer,
                                                 QueueEntryID As Integer,
                                                 TrackID As Integer,
                                                 KeyChange As Integer,
                                                 TempoChange As Integer) As SingerQueueSongAddResult
        EnterDatabaseWriteGate(NameOf(AddSongToSingerQueue))
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Dim addResult = AddSongToSingerQueue(Connection, Transaction, ShowID, QueueEntryID, TrackID, KeyChange, TempoChange)
                    Transaction.Commit()
                    Return addResult
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Edits any song in the list, not just the head, and requires exactly one row to change.
    ''' ApplySingerQueueHeadToQueueEntry then re-copies the head, so the entry's key and tempo
    ''' change only when the edited song is the head. For example, editing the song at position 2
    ''' leaves the entry as it was.
    ''' </summary>
    Public Shared Sub UpdateSingerQueueSongAudioSettings(ShowID As Integer, QueueEntryID As Integer, SingerQueueSongID As Integer, KeyChange As Integer, TempoChange As Integer)
        ' Validation runs before the gate is taken, so bad IDs never block other writers.
        If ShowID <= 0 OrElse QueueEntryID <= 0 OrElse SingerQueueSongID <= 0 Then
            Throw New ArgumentException("The singer queue song details are incomplete.")
        End If

        EnterDatabaseWriteGate(NameOf(UpdateSingerQueueSongAudioSettings))
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Using headSongUpdateCommand = Connection.CreateCommand()
                        headSongUpdateCommand.Transaction = Transaction
                        headSongUpdateCommand.CommandText =
                   "UPDATE SingerQueueSongs
SET KeyChange = $KeyChange,
    TempoChange = $TempoChange
WHERE SingerQueueSongID = $SingerQueueSongID
  AND QueueEntryID = $QueueEntryID
  AND EXISTS (SELECT 1
              FROM QueueEntries
              WHERE QueueEntries.QueueEntryID = SingerQueueSongs.QueueEntryID
                AND QueueEntries.ShowID = $ShowID
                AND QueueEntries.Status IN ('Waiting', 'Interrupted'));"
                        headSongUpdateCommand.Parameters.AddWithValue("$KeyChange", KeyChange)
                        headSongUpdateCommand.Parameters.AddWithValue("$TempoChange", TempoChange)
                        headSongUpdateCommand.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongID)
                        headSongUpdateCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        headSongUpdateCommand.Parameters.AddWithValue("$ShowID", ShowID)

                        ' Zero rows means a wrong song or entry pairing, another show, or an entry
                        ' that has left Waiting or Interrupted; throwing here rolls the
                        ' transaction back.
                        If headSongUpdateCommand.ExecuteNonQuery() <> 1 Then
                            Throw New InvalidOperationException("The selected singer queue song could not be updated.")
                        End If
                    End Using

                    ApplySingerQueueHeadToQueueEntry(Connection, Transaction, ShowID, QueueEntryID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Fills an existing placeholder entry by one of two paths, and passes no connection or
    ''' transaction to the calls it makes. If either KeepSinger or the placeholder's own flag is
    ''' set, the singer is updated with track 0 and the song is added to the singer list, returning
    ''' that add's result. Otherwise the track is written straight onto the entry and the function
    ''' returns Nothing, so callers must handle a Nothing result.
    ''' </summary>
    Public Shared Function AssignSongToExistingPlaceholder(ShowID As Integer,
                                                           VenueID As Integer,
                                                           ExistingPlaceholder As QueueEntrySummary,
                                                           SelectedSingerID As Integer,
                                                           NewSingerName As String,
                                                           UseSelectedSinger As Boolean,
                                                           TrackID As Integer,
                                                           KeyChange As Integer,
                                                           TempoChange As Integer,
                                                           KeepSinger As Boolean) As SingerQueueSongAddResult
        If ExistingPlaceholder Is Nothing OrElse ExistingPlaceholder.QueueEntryID <= 0 Then
            Throw New ArgumentException("The existing queue placeholder is missing.")
        End If
        If TrackID <= 0 Then
            Throw New ArgumentException("The selected song is missing.")
        End If

        ' In both paths the singer is chosen the same way: the selected singer when
        ' UseSelectedSinger is set and its ID is positive, else the placeholder's existing singer,
        ' else a new singer from NewSingerName.
        If KeepSinger OrElse ExistingPlaceholder.KeepSingerInQueue Then
            If UseSelectedSinger AndAlso SelectedSingerID > 0 Then
                ' Track 0 and the placeholder's own key and tempo are passed here because the
                ' chosen song and its settings arrive through AddSongToSingerQueue below.
                UpdateQueueEntryWithExistingSinger(ShowID, VenueID, ExistingPlaceholder.QueueEntryID, SelectedSingerID, ExistingPlaceholder.KeyChange, ExistingPlaceholder.TempoChange, 0, True, True)
            ElseIf ExistingPlaceholder.SingerID > 0 Then
                UpdateQueueEntryWithExistingSinger(ShowID, VenueID, ExistingPlaceholder.QueueEntryID, ExistingPlaceholder.SingerID, ExistingPlaceholder.KeyChange, ExistingPlaceholder.TempoChange, 0, True, True)
            Else
                UpdateQueueEntryWithNewSinger(ShowID, VenueID, ExistingPlaceholder.QueueEntryID, NewSingerName, ExistingPlaceholder.KeyChange, ExistingPlaceholder.TempoChange, 0, True, True, "")
            End If

            Return AddSongToSingerQueue(ShowID, ExistingPlaceholder.QueueEntryID, TrackID, KeyChange, TempoChange)
        End If

        If UseSelectedSinger AndAlso SelectedSingerID > 0 Then
            ' Direct path: the chosen track, key and tempo go onto the entry itself, and
            ' KeepSinger is passed through as given.
            UpdateQueueEntryWithExistingSinger(ShowID, VenueID, ExistingPlaceholder.QueueEntryID, SelectedSingerID, KeyChange, TempoChange, TrackID, True, KeepSinger)
        ElseIf ExistingPlaceholder.SingerID > 0 Then
            UpdateQueueEntryWithExistingSinger(ShowID, VenueID, ExistingPlaceholder.QueueEntryID, ExistingPlaceholder.SingerID, KeyChange, TempoChange, TrackID, True, KeepSinger)
        Else
            UpdateQueueEntryWithNewSinger(ShowID, VenueID, ExistingPlaceholder.QueueEntryID, NewSingerName, KeyChange, TempoChange, TrackID, True, KeepSinger, "")
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Transactional wrapper around seeding only; unlike the other public methods it neither
    ''' re-applies the head nor touches the show.
    ''' </summary>
    Public Shared Sub EnsureSingerQueueSeededForQueueEntry(ShowID As Integer, QueueEntryID As Integer)
        EnterDatabaseWriteGate(NameOf(EnsureSingerQueueSeededForQueueEntry))
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, QueueEntryID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Marks an entry as keeping its singer only when it is Waiting or Interrupted, is not a
    ''' placeholder and has a positive TrackID. The affected row count is not checked, so seeding
    ''' and TouchShow run even when the update matched nothing. Non-positive IDs return before the
    ''' gate is taken.
    ''' </summary>
    Public Shared Sub PromoteQueueEntryKeepSingerInQueueAndSeed(ShowID As Integer, QueueEntryID As Integer)
        If ShowID <= 0 OrElse QueueEntryID <= 0 Then Exit Sub

        EnterDatabaseWriteGate(NameOf(PromoteQueueEntryKeepSingerInQueueAndSeed))
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Using markKeepCommand = Connection.CreateCommand()
                        markKeepCommand.Transaction = Transaction
                        markKeepCommand.CommandText =
                           "UPDATE QueueEntries
SET KeepSingerInQueue = 1
WHERE ShowID = $ShowID
  AND QueueEntryID = $QueueEntryID
  AND Status IN ('Waiting', 'Interrupted')
  AND COALESCE(IsSingerPlaceholder, 0) = 0
  AND TrackID > 0;"
                        markKeepCommand.Parameters.AddWithValue("$ShowID", ShowID)
                        markKeepCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        markKeepCommand.ExecuteNonQuery()
                    End Using

                    EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, QueueEntryID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Swaps a song with its nearest neighbour in the direction of MoveOffset's sign; the size of
    ''' the offset is ignored, so -3 moves up only one place. An offset of 0 returns before the gate
    ''' is taken.
    ''' </summary>
    Public Shared Sub MoveSingerQueueSong(ShowID As Integer, QueueEntryID As Integer, SingerQueueSongID As Integer, MoveOffset As Integer)
        If MoveOffset = 0 Then Exit Sub

        EnterDatabaseWriteGate(NameOf(MoveSingerQueueSong))
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Dim currentPosition As Integer = 0

                    Using selectPositionCommand = Connection.CreateCommand()
                        selectPositionCommand.Transaction = Transaction
                        selectPositionCommand.CommandText =
                           "SELECT QueuePosition
FROM SingerQueueSongs
WHERE SingerQueueSongID = $SingerQueueSongID
  AND QueueEntryID = $QueueEntryID;"
                        selectPositionCommand.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongID)
                        selectPositionCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        Dim positionValue = selectPositionCommand.ExecuteScalar()
                        ' A song that does not exist in this entry's list ends the call quietly,
                        ' committing the empty transaction.
                        If positionValue Is Nothing OrElse positionValue Is DBNull.Value Then
                            Transaction.Commit()
                            Exit Sub
                        End If
                        currentPosition = Convert.ToInt32(positionValue)
                    End Using

                    ' Only these fixed literals are concatenated into the SQL below; all values
                    ' still travel as parameters.
                    Dim comparison = If(MoveOffset < 0, "<", ">")
                    Dim ordering = If(MoveOffset < 0, "DESC", "ASC")
                    Dim targetSongID As Integer = 0
                    Dim targetPosition As Integer = 0

                    Using selectTargetCommand = Connection.CreateCommand()
                        selectTargetCommand.Transaction = Transaction
                        ' Neighbour search. For example, with positions 1, 2 and 3, moving the
                        ' song at 2 with a negative offset selects "< 2 ORDER BY DESC" and finds
                        ' the song at 1; a positive offset finds the song at 3. A song already
                        ' first or last finds no row and the call ends. Because the test is
                        ' strict, a song sharing the same position is never picked.
                        selectTargetCommand.CommandText =
                           "SELECT SingerQueueSongID, QueuePosition
FROM SingerQueueSongs
WHERE QueueEntryID = $QueueEntryID
  AND QueuePosition " & comparison & " $CurrentPosition
ORDER BY QueuePosition " & ordering & ", SingerQueueSongID " & ordering & "
LIMIT 1;"
                        selectTargetCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        selectTargetCommand.Parameters.AddWithValue("$CurrentPosition", currentPosition)
                        Using targetReader = selectTargetCommand.ExecuteReader()
                            If Not targetReader.Read() Then
                                Transaction.Commit()
                                Exit Sub
                            End If
                            targetSongID = targetReader.GetInt32(0)
                            targetPosition = targetReader.GetInt32(1)
                        End Using
                    End Using

                    Using updatePositionsCommand = Connection.CreateCommand()
                        updatePositionsCommand.Transaction = Transaction
                        ' Both positions are swapped in a single statement, so there is no moment
                        ' where the two rows hold the same value. For example, current 2 and
                        ' target 1 give the moved song 1 and the other song 2.
                        updatePositionsCommand.CommandText =
                           "UPDATE SingerQueueSongs
SET QueuePosition = CASE
    WHEN SingerQueueSongID = $SingerQueueSongID THEN $TargetPosition
    WHEN SingerQueueSongID = $TargetSongID THEN $CurrentPosition
    ELSE QueuePosition
END
WHERE SingerQueueSongID IN ($SingerQueueSongID, $TargetSongID);"
                        updatePositionsCommand.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongID)
                        updatePositionsCommand.Parameters.AddWithValue("$TargetSongID", targetSongID)
                        updatePositionsCommand.Parameters.AddWithValue("$TargetPosition", targetPosition)
                        updatePositionsCommand.Parameters.AddWithValue("$CurrentPosition", currentPosition)
                        updatePositionsCommand.ExecuteNonQuery()
                    End Using

                    ' Renumbering runs before the head is re-applied, so the head is read from the
                    ' final order.
                    RenumberSingerQueueSongs(Connection, Transaction, QueueEntryID)
                    ApplySingerQueueHeadToQueueEntry(Connection, Transaction, ShowID, QueueEntryID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Removes one song from a singer's list. Online requests linked to the song are first given a
    ''' "Removed" status update, then unlinked. Its normalised queue items are deleted next, then
    ''' the song row itself. Finally the list is renumbered, the head re-applied and the show
    ''' touched.
    ''' </summary>
    Public Shared Sub RemoveSingerQueueSong(ShowID As Integer, QueueEntryID As Integer, SingerQueueSongID As Integer)
        EnterDatabaseWriteGate(NameOf(RemoveSingerQueueSong))
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    ' Must run before the link is cleared below, because that update sets every
                    ' OnlineRequests row pointing at this song to SingerQueueSongID 0.
                    QueueLinkedOnlineRequestStatusUpdatesCore(Connection,
                                                             Transaction,
                                                             QueueEntryID,
                                                             SingerQueueSongID,
                                                             "Removed")

                    Using clearLinkCommand = Connection.CreateCommand()
                        clearLinkCommand.Transaction = Transaction
                        ' The link is cleared by song ID alone, without filtering on the entry or
                        ' show.
                        clearLinkCommand.CommandText =
                           "UPDATE OnlineRequests
SET SingerQueueSongID = 0,
    LastUpdated = CURRENT_TIMESTAMP
WHERE SingerQueueSongID = $SingerQueueSongID;"
                        clearLinkCommand.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongID)
                        clearLinkCommand.ExecuteNonQuery()
                    End Using

                    DeleteNormalisedQueueItemsForSingerQueueSong(Connection, Transaction, SingerQueueSongID)

                    Using deleteCommand = Connection.CreateCommand()
                        deleteCommand.Transaction = Transaction
                        deleteCommand.CommandText =
                           "DELETE FROM SingerQueueSongs
WHERE SingerQueueSongID = $SingerQueueSongID
  AND QueueEntryID = $QueueEntryID;"
                        deleteCommand.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongID)
                        deleteCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        ' The affected row count is not checked, so a missing song still leads to
                        ' renumbering and head re-application.
                        deleteCommand.ExecuteNonQuery()
                    End Using

                    RenumberSingerQueueSongs(Connection, Transaction, QueueEntryID)
                    ' Removing the head promotes the next song onto the entry; removing the last
                    ' song turns the entry into a placeholder with KeepSingerInQueue 1.
                    ApplySingerQueueHeadToQueueEntry(Connection, Transaction, ShowID, QueueEntryID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Reduces a singer's list to its first song and hands that song back to the main queue entry.
    ''' The list is seeded first so an entry with only its own track still has a head. Linked
    ''' requests, normalised items and rows are removed for every song after the first. Finally
    ''' KeepSingerInQueue is cleared on the entry.
    ''' </summary>
    Public Shared Sub CollapseSingerQueueToSingleMainSong(ShowID As Integer, QueueEntryID As Integer)
        EnterDatabaseWriteGate(NameOf(CollapseSingerQueueToSingleMainSong))
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    EnsureSingerQueueSeededFromQueueEntry(Connection, Transaction, ShowID, QueueEntryID)

                    Dim firstTrackID As Integer = 0
                    Dim firstKeyChange As Integer = 0
                    Dim firstTempoChange As Integer = 0

                    Using selectFirstSongCommand = Connection.CreateCommand()
                        selectFirstSongCommand.Transaction = Transaction
                        selectFirstSongCommand.CommandText =
                           "SELECT TrackID, KeyChange, TempoChange
FROM SingerQueueSongs
WHERE QueueEntryID = $QueueEntryID
ORDER BY QueuePosition, SingerQueueSongID
LIMIT 1;"
                        selectFirstSongCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        Using firstSongReader = selectFirstSongCommand.ExecuteReader()
                            If firstSongReader.Read() Then
                                firstTrackID = firstSongReader.GetInt32(0)
                                firstKeyChange = firstSongReader.GetInt32(1)
                                firstTempoChange = firstSongReader.GetInt32(2)
                            End If
                        End Using
                    End Using

                    ' The loop starts at index 1, so the first row returned by
                    ' ReadSingerQueueSongs is kept; a list of zero or one songs deletes nothing.
                    ' For example, a three-song list loses the songs at indexes 1 and 2.
                    Dim singerSongs = ReadSingerQueueSongs(Connection, Transaction, QueueEntryID)
                    For songIndex = 1 To singerSongs.Count - 1
                        ' Same per-song sequence as RemoveSingerQueueSong: status update while the
                        ' link still exists, unlink, delete normalised items, delete the row.
                        QueueLinkedOnlineRequestStatusUpdatesCore(Connection,
                                                                 Transaction,
                                                                 QueueEntryID,
                                                                 singerSongs(songIndex).SingerQueueSongID,
                                                                 "Removed")

                        Using clearLinkCommand = Connection.CreateCommand()
                            clearLinkCommand.Transaction = Transaction
                            clearLinkCommand.CommandText =
                               "UPDATE OnlineRequests
SET SingerQueueSongID = 0,
    LastUpdated = CURRENT_TIMESTAMP
WHERE SingerQueueSongID = $SingerQueueSongID;"
                            clearLinkCommand.Parameters.AddWithValue("$SingerQueueSongID", singerSongs(songIndex).SingerQueueSongID)
                            clearLinkCommand.ExecuteNonQuery()
                        End Using

                        DeleteNormalisedQueueItemsForSingerQueueSong(Connection, Transaction, singerSongs(songIndex).SingerQueueSongID)

                        Using deleteCommand = Connection.CreateCommand()
                            deleteCommand.Transaction = Transaction
                            deleteCommand.CommandText =
                               "DELETE FROM SingerQueueSongs
WHERE SingerQueueSongID = $SingerQueueSongID
  AND QueueEntryID = $QueueEntryID;"
                            deleteCommand.Parameters.AddWithValue("$SingerQueueSongID", singerSongs(songIndex).SingerQueueSongID)
                            deleteCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                            deleteCommand.ExecuteNonQuery()
                        End Using
                    Next

                    ' ApplySingerQueueHeadToQueueEntry is deliberately not called here, because it
                    ' always sets KeepSingerInQueue back to 1 and would undo the collapse.
                    Using collapseCommand = Connection.CreateCommand()
                        collapseCommand.Transaction = Transaction

                        ' With a head track, the entry takes that track, key and tempo and stops
                        ' being a placeholder. Without one, only KeepSingerInQueue is cleared and
                        ' the entry's track and placeholder flag stay as they were.
                        If firstTrackID > 0 Then
                            collapseCommand.CommandText =
                               "UPDATE QueueEntries
SET TrackID = $TrackID,
    KeyChange = $KeyChange,
    TempoChange = $TempoChange,
    IsSingerPlaceholder = 0,
    KeepSingerInQueue = 0
WHERE ShowID = $ShowID
  AND QueueEntryID = $QueueEntryID
  AND Status IN ('Waiting', 'Interrupted');"
                            collapseCommand.Parameters.AddWithValue("$TrackID", firstTrackID)
                            collapseCommand.Parameters.AddWithValue("$KeyChange", firstKeyChange)
                            collapseCommand.Parameters.AddWithValue("$TempoChange", firstTempoChange)
                        Else
                            collapseCommand.CommandText =
                               "UPDATE QueueEntries
SET KeepSingerInQueue = 0
WHERE ShowID = $ShowID
  AND QueueEntryID = $QueueEntryID
  AND Status IN ('Waiting', 'Interrupted');"
                        End If

                        collapseCommand.Parameters.AddWithValue("$ShowID", ShowID)
                        collapseCommand.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        collapseCommand.ExecuteNonQuery()
                    End Using

                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

End Class

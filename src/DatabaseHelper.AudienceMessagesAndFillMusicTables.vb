' Provides the SQLite routines behind queue completion, venue online-request resets, factory-reset
' database backups, audience-screen messages, queue-entry singer edits and the fill-music tables,
' including moving stored track paths to a new drive root. Each public writer shown enters the
' database write gate before opening a connection and leaves it in a Finally block, so these
' writes never overlap one another. Writes with several statements run in one transaction that
' commits only after every step has succeeded. The private schema helpers take the caller's
' connection and transaction so they can run inside a larger setup transaction. The drive-root
' rebase reads a snapshot of all track rows, works out each path on the new root, folds any row
' already stored at that path into the current row, and then rewrites the path.
Imports System.ComponentModel
Imports System.IO.Compression
Imports Microsoft.Data.Sqlite
Imports NAudio.Wave
Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Moves one queue entry from Playing to Completed and touches its show in the same
    ''' transaction. The Status = 'Playing' guard means an entry that is still queued, already
    ''' completed or belongs to another show matches no row. That case throws before commit, so
    ''' TouchShow never runs for it.
    ''' </summary>
    Public Shared Sub CompleteQueueEntryPerformance(ShowID As Integer, QueueEntryID As Integer)

        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The current queue entry is missing.")

        ' The gate is taken before the connection opens and is released in Finally, so it is freed
        ' even when validation inside the transaction throws.
        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    Using Command As SqliteCommand = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        Command.CommandText = "UPDATE QueueEntries SET Status = 'Completed' " &
                                 "WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status = 'Playing';"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        ' Exactly one row must change; zero means the entry was not playing in
                        ' this show.
                        If Command.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("The queued performance could not be completed.")
                    End Using
                    ' Runs on the same transaction after the status change, so both changes commit
                    ' together or not at all.
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

    ''' <summary>
    ''' Clears a venue's online-request identity and key columns, deletes requests tied to the venue
    ''' by ID or by its previous code, and removes the venue's public-open setting. All three steps
    ''' run in one transaction. The venue row itself is kept. An unknown VenueID updates nothing and
    ''' raises no error.
    ''' </summary>
    Public Shared Sub SoftResetVenueOnlineRequestSetup(VenueID As Integer, PreviousVenueCode As String)

        If VenueID <= 0 Then Throw New ArgumentException("The selected venue is missing.")
        ' Null becomes empty, and the code is trimmed and upper-cased so it matches
        ' UPPER(VenueCode) below whatever case was stored. For example, " ab12 " becomes "AB12".
        Dim PreviousVenueCodeName As String = If(PreviousVenueCode, "").Trim.ToUpperInvariant

        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection(), Transaction As SqliteTransaction = Connection.BeginTransaction()
                Try
                    Using Command As SqliteCommand = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Text fields are blanked and numeric fields zeroed, but the key's
                        ' last-updated column is stamped with the current time instead of being
                        ' cleared.
                        Command.CommandText = "UPDATE Venues SET OnlineRequestVenueCode = '', OnlineRequestVenueGuid = '', " &
                                 "OnlineRequestVenueServerID = 0, OnlineRequestVenueStatus = '', OnlineRequestVenuePrivateApiKey = '', " &
                                 "OnlineRequestVenuePrivateApiKeyVersion = 0, OnlineRequestVenuePrivateApiKeyCreatedAt = '', " &
                                 "OnlineRequestVenuePrivateApiKeyLastUpdated = CURRENT_TIMESTAMP " &
                                 "WHERE VenueID = $VenueID;"
                        Command.Parameters.AddWithValue("$VenueID", VenueID)
                        Command.ExecuteNonQuery()
                    End Using
                    Using Command As SqliteCommand = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' The $VenueCode <> '' test stops an empty previous code from matching
                        ' every request whose VenueCode is null or blank, since COALESCE turns
                        ' those values into ''.
                        Command.CommandText = "DELETE FROM OnlineRequests WHERE VenueID = $VenueID OR ($VenueCode <> '' AND UPPER(COALESCE(VenueCode, '')) = $VenueCode);"
                        Command.Parameters.AddWithValue("$VenueID", VenueID)
                        Command.Parameters.AddWithValue("$VenueCode", PreviousVenueCodeName)
                        Command.ExecuteNonQuery()
                    End Using
                    Using Command As SqliteCommand = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        Command.CommandText = "DELETE FROM Settings WHERE SettingName = $OpenSettingName;"
                        ' The setting name is built per venue; for example, VenueID 7 gives
                        ' "OnlineRequestsPublicOpen_Venue_7".
                        Command.Parameters.AddWithValue("$OpenSettingName", "OnlineRequestsPublicOpen_Venue_" & VenueID.ToString)
                        Command.ExecuteNonQuery()
                    End Using
                    Transaction.Commit()
                Catch
                    Try
                        Transaction.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

    ''' <summary>
    ''' Lists venues where the online-request code, private key or status is non-blank after
    ''' trimming, ordered by name and then ID. The code is trimmed and upper-cased, the status and
    ''' key are trimmed, and the name is returned as stored with null read as empty. This read does
    ''' not take the write gate.
    ''' </summary>
    Public Shared Function GetFactoryResetOnlineVenueCandidates() As List(Of FactoryResetOnlineVenueCandidate)

        Dim ReturnList As New List(Of FactoryResetOnlineVenueCandidate)
        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT VenueID, COALESCE(VenueName, '') AS VenueName, " &
                     "COALESCE(OnlineRequestVenueCode, '') AS OnlineRequestVenueCode, " &
                     "COALESCE(OnlineRequestVenueStatus, '') AS OnlineRequestVenueStatus, " &
                     "COALESCE(OnlineRequestVenuePrivateApiKey, '') AS OnlineRequestVenuePrivateApiKey " &
                     "FROM Venues WHERE TRIM(COALESCE(OnlineRequestVenueCode, '')) <> '' OR TRIM(COALESCE(OnlineRequestVenuePrivateApiKey, '')) <> '' OR TRIM(COALESCE(OnlineRequestVenueStatus, '')) <> '' ORDER BY VenueName, VenueID;"
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Do While Reader.Read()
                        ReturnList.Add(New FactoryResetOnlineVenueCandidate With {.VenueID = Convert.ToInt32(Reader("VenueID")), .VenueName = Reader("VenueName").ToString, .VenueCode = (Reader("OnlineRequestVenueCode").ToString).Trim.ToUpperInvariant, .VenueStatus = Reader("OnlineRequestVenueStatus").ToString.Trim, .PrivateApiKey = Reader("OnlineRequestVenuePrivateApiKey").ToString.Trim})
                    Loop
                End Using
            End Using
        End Using
        Return ReturnList

    End Function

    ''' <summary>
    ''' Runs the whole move-and-recreate sequence under the write gate, so no gated writer can open
    ''' the database file while it is being moved.
    ''' </summary>
    Public Shared Function MoveDatabaseAsideForFactoryReset() As String

        EnterDatabaseWriteGate("")
        Try
            Return MoveDatabaseAsideForFactoryResetCore()
        Finally
            ExitDatabaseWriteGate()
        End Try

    End Function

    ''' <summary>
    ''' If no database file exists yet, this creates a fresh one and returns "", meaning there is no
    ''' backup. Otherwise it moves the database and any -wal and -shm companion files into a
    ''' timestamped backup, creates a new database at the original path and returns the backup path.
    ''' </summary>
    Private Shared Function MoveDatabaseAsideForFactoryResetCore() As String

        CreateDatabaseFolder()
        ' Pooled connections can keep the database file open; clearing the pools first lets the
        ' file be moved.
        SqliteConnection.ClearAllPools()
        If Not IO.File.Exists(DatabaseFile) Then
            InitialiseDatabaseCore()
            Return ""
        End If

        Dim BackupFolder As String = IO.Path.Combine(DatabaseFolder, "Factory Reset Backups")
        If Not IO.Directory.Exists(BackupFolder) Then IO.Directory.CreateDirectory(BackupFolder)
        ' The timestamp has one-second resolution and uses local time.
        Dim Timestamp As String = DateTime.Now.ToString("yyyyMMdd-HHmmss")
        Dim BackupFile As String = IO.Path.Combine(BackupFolder, "KaraPlayer Factory Reset " & Timestamp & ".db")
        IO.File.Move(DatabaseFile, BackupFile)
        Dim WalFile As String = DatabaseFile & "-wal"
        ' The companion files keep the backup's suffix pattern, so the backup copy stays together
        ' with any committed pages still held in its write-ahead log.
        If IO.File.Exists(WalFile) Then IO.File.Move(WalFile, BackupFile & "-wal")
        Dim ShmFile As String = DatabaseFile & "-shm"
        If IO.File.Exists(ShmFile) Then IO.File.Move(ShmFile, BackupFile & "-shm")
        ' Cleared again so that initialisation does not reuse any handle pooled before the move.
        SqliteConnection.ClearAllPools()
        InitialiseDatabaseCore()
        Return BackupFile

    End Function

#Region "Audience Messages"
    ''' <summary>
    ''' Returns only active messages, ordered by SortOrder with the ID breaking ties, so the order
    ''' stays stable when two messages share a sort value.
    ''' </summary>
    Public Shared Function GetAudienceMessages() As List(Of AudienceMessageSummary)

        Dim ReturnList As New List(Of AudienceMessageSummary)
        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT AudienceMessageID, MessageText " &
                                      "FROM AudienceMessages WHERE IsActive = 1 ORDER BY SortOrder, AudienceMessageID;"
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Do While Reader.Read()
                        ReturnList.Add(New AudienceMessageSummary With {
                            .AudienceMessageID = Reader.GetInt32(0),
                            .MessageText = Reader.GetString(1)
                        })
                    Loop
                End Using
            End Using
        End Using
        Return ReturnList

    End Function

    ''' <summary>
    ''' Trims the text, rejects blank input, appends the message after the last active one and
    ''' returns its new ID.
    ''' </summary>
    Public Shared Function AddAudienceMessage(MessageText As String) As Integer

        Dim SavedMessageText As String = If(MessageText, "").Trim()
        If String.IsNullOrWhiteSpace(SavedMessageText) Then
            Throw New ArgumentException("Enter an audience-screen message before saving it.")
        End If

        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection(),
                  Transaction As SqliteTransaction = Connection.BeginTransaction()
                Dim SortOrder As Integer
                Using Command As SqliteCommand = Connection.CreateCommand()
                    Command.Transaction = Transaction
                    ' The next position is one past the highest active SortOrder. An empty list
                    ' gives 0 + 1 = 1, and active orders 1, 2 and 5 give 6. Deleted messages are
                    ' ignored, so their positions can be reused.
                    Command.CommandText = "SELECT COALESCE(MAX(SortOrder), 0) + 1 FROM AudienceMessages WHERE IsActive = 1;"
                    SortOrder = Convert.ToInt32(Command.ExecuteScalar())
                End Using

                Using Command As SqliteCommand = Connection.CreateCommand()
                    Command.Transaction = Transaction
                    ' The INSERT and the SELECT run as one batch on the same connection, so
                    ' ExecuteScalar yields the row ID that this insert produced.
                    Command.CommandText = "INSERT INTO AudienceMessages (MessageText, SortOrder) " &
                                           "VALUES ($MessageText, $SortOrder); SELECT last_insert_rowid();"
                    Command.Parameters.AddWithValue("$MessageText", SavedMessageText)
                    Command.Parameters.AddWithValue("$SortOrder", SortOrder)
                    Dim NewAudienceMessageID As Integer = Convert.ToInt32(Command.ExecuteScalar())
                    ' Commits before returning. The Return inside the Using blocks still disposes
                    ' the command, transaction and connection.
                    Transaction.Commit()
                    Return NewAudienceMessageID
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try

    End Function

    ''' <summary>
    ''' Replaces the text of an active message and stamps LastUpdated. A missing ID or a
    ''' soft-deleted message matches no row, so the call throws. It is a single statement, so no
    ''' explicit transaction is used.
    ''' </summary>
    Public Shared Sub UpdateAudienceMessage(AudienceMessageID As Integer, MessageText As String)

        Dim SavedMessageText As String = If(MessageText, "").Trim()
        If AudienceMessageID <= 0 Then Throw New ArgumentException("Select a saved audience-screen message before updating it.")
        If String.IsNullOrWhiteSpace(SavedMessageText) Then Throw New ArgumentException("Enter an audience-screen message before updating it.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Command As SqliteCommand = Connection.CreateCommand()
                    Command.CommandText = "UPDATE AudienceMessages SET MessageText = $MessageText, " &
                                          "LastUpdated = CURRENT_TIMESTAMP " &
                                          "WHERE AudienceMessageID = $AudienceMessageID AND IsActive = 1;"
                    Command.Parameters.AddWithValue("$MessageText", SavedMessageText)
                    Command.Parameters.AddWithValue("$AudienceMessageID", AudienceMessageID)
                    If Command.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("The selected saved message could not be updated.")
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

    ''' <summary>
    ''' Soft delete: setting IsActive to 0 keeps the row but hides it from GetAudienceMessages and
    ''' from the SortOrder maximum in AddAudienceMessage. Deleting the same message twice throws the
    ''' second time, because the IsActive = 1 guard then matches nothing.
    ''' </summary>
    Public Shared Sub DeleteAudienceMessage(AudienceMessageID As Integer)

        If AudienceMessageID <= 0 Then Throw New ArgumentException("Select a saved audience-screen message before deleting it.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Command As SqliteCommand = Connection.CreateCommand()
                    Command.CommandText = "UPDATE AudienceMessages SET IsActive = 0, LastUpdated = CURRENT_TIMESTAMP " &
                                          "WHERE AudienceMessageID = $AudienceMessageID AND IsActive = 1;"
                    Command.Parameters.AddWithValue("$AudienceMessageID", AudienceMessageID)
                    If Command.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("The selected saved message could not be deleted.")
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

#End Region

#Region "Fill Music Tracks"
    ''' <summary>
    ''' Reassigns a queue entry to an existing singer and passes key, tempo, the optional track and
    ''' the keep-in-queue flags through to the update. Singer venue usage is only adjusted when the
    ''' singer actually changes. VenueID is not validated here and is used only for that usage
    ''' adjustment.
    ''' </summary>
    Public Shared Sub UpdateQueueEntryWithExistingSinger(ShowID As Integer, VenueID As Integer, QueueEntryID As Integer, SingerID As Integer, KeyChange As Integer, TempoChange As Integer, Optional TrackID As Integer = 0, Optional UpdateKeepSingerInQueue As Boolean = False, Optional KeepSingerInQueue As Boolean = False)

        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")
        If SingerID <= 0 Then Throw New ArgumentException("The selected singer is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection(), Transaction As SqliteTransaction = Connection.BeginTransaction()
                ' Read before UpdateEditableQueueEntry overwrites the entry, because the
                ' comparison below needs the old singer.
                Dim PreviousSingerID As Integer = GetEditableQueueEntrySingerID(Connection, Transaction, ShowID, QueueEntryID)
                ' Looked up inside the same transaction and passed to the update together with the
                ' singer ID.
                Dim SingerDisplayName As String = GetSingerDisplayName(Connection, Transaction, SingerID)
                UpdateEditableQueueEntry(Connection, Transaction, ShowID, QueueEntryID, SingerID, SingerDisplayName, KeyChange, TempoChange, TrackID, UpdateKeepSingerInQueue, KeepSingerInQueue)
                ' Previous singer 12 and new singer 12 leaves usage untouched. Previous 12 and new
                ' 15 reverses the usage for 12 and records usage for 15 at this venue.
                If PreviousSingerID <> SingerID Then
                    ReverseSingerVenueUsage(Connection, Transaction, PreviousSingerID, VenueID)
                    UpdateSingerVenueUsage(Connection, Transaction, SingerID, VenueID)
                End If
                TouchShow(Connection, Transaction, ShowID)
                Transaction.Commit()
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

    ''' <summary>
    ''' IF NOT EXISTS lets this run on every initialisation, but an existing table keeps its old
    ''' column set, which is why EnsureFillMusicTracksColumns exists. DurationSeconds defaults to 0,
    ''' which the merge and duration code treat as unknown.
    ''' </summary>
    Private Shared Sub CreateFillMusicTracksTable(Connection As SqliteConnection, Transaction As SqliteTransaction)

        Dim SQL As String = "CREATE TABLE IF NOT EXISTS FillMusicTracks (" &
                            "FillMusicTrackID INTEGER PRIMARY KEY AUTOINCREMENT, " &
                            "FilePath TEXT NOT NULL, " &
                            "FileName TEXT NOT NULL DEFAULT '', " &
                            "Artist TEXT NOT NULL DEFAULT '', " &
                            "Title TEXT NOT NULL DEFAULT '', " &
                            "DurationSeconds INTEGER NOT NULL DEFAULT 0, " &
                            "MetadataManuallyEdited INTEGER NOT NULL DEFAULT 0, " &
                            "IsActive INTEGER NOT NULL DEFAULT 1, " &
                            "DateAdded TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
                            "LastSeen TEXT NULL);"
        ExecuteNonQuery(Connection, Transaction, SQL)

    End Sub

    ''' <summary>
    ''' Adds these two columns when an existing table lacks them. Each definition carries a default
    ''' of 0, so rows already in the table take 0.
    ''' </summary>
    Private Shared Sub EnsureFillMusicTracksColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)

        EnsureColumnExists(Connection, Transaction, "FillMusicTracks", "DurationSeconds", "INTEGER NOT NULL DEFAULT 0")
        EnsureColumnExists(Connection, Transaction, "FillMusicTracks", "MetadataManuallyEdited", "INTEGER NOT NULL DEFAULT 0")

    End Sub

    Private Shared Function TableColumnExists(Connection As SqliteConnection, Transaction As SqliteTransaction, TableName As String, ColumnName As String) As Boolean

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "PRAGMA table_info(" & TableName & ");"
            Using Reader As SqliteDataReader = Command.ExecuteReader()
                Do While Reader.Read()
                    If String.Equals(Reader("name").ToString, ColumnName, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                Loop
            End Using
        End Using
        Return False

    End Function

    ''' <summary>
    ''' Reads the length with NAudio's AudioFileReader. A blank path, a missing file or any read
    ''' failure returns 0. CInt rounds half to even, so 182.5 seconds gives 182 and 183.5 gives 184.
    ''' </summary>
    Private Shared Function GetFillMusicDurationSeconds(FilePath As String) As Integer

        If String.IsNullOrWhiteSpace(FilePath) Then Return 0
        If Not IO.File.Exists(FilePath) Then Return 0
        Try
            Using Reader As New AudioFileReader(FilePath)
                Return CInt(Reader.TotalTime.TotalSeconds)
            End Using
        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Folds the duplicate row into the canonical one and then deletes the duplicate. The canonical
    ''' row takes the duplicate's artist and title only if the canonical row was not manually edited
    ''' and the duplicate was. It takes the duplicate's duration only if its own is 0 or less. It
    ''' becomes active if either row was active. Playlist and live-queue references are then moved
    ''' before the delete.
    ''' </summary>
    Private Shared Sub MergeDuplicateFillMusicTrackForDriveRebase(Connection As SqliteConnection, Transaction As SqliteTransaction, CanonicalFillMusicTrackID As Integer, DuplicateFillMusicTrackID As Integer)

        ' Equal IDs would make the final DELETE remove the only row, so that case and non-positive
        ' IDs return without changes.
        If CanonicalFillMusicTrackID <= 0 OrElse DuplicateFillMusicTrackID <= 0 OrElse CanonicalFillMusicTrackID = DuplicateFillMusicTrackID Then Exit Sub

        Dim DuplicateArtist As String = ""
        Dim DuplicateTitle As String = ""
        Dim DuplicateDurationSeconds As Integer = 0
        Dim DuplicateMetadataManuallyEdited As Integer = 0
        Dim DuplicateIsActive As Integer = 0

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT COALESCE(Artist, ''), COALESCE(Title, ''), COALESCE(DurationSeconds, 0), " &
                                  "COALESCE(MetadataManuallyEdited, 0), COALESCE(IsActive, 0) " &
                                  "FROM FillMusicTracks WHERE FillMusicTrackID = $FillMusicTrackID LIMIT 1;"
            Command.Parameters.AddWithValue("$FillMusicTrackID", DuplicateFillMusicTrackID)
            Using Reader As SqliteDataReader = Command.ExecuteReader()
                ' If the duplicate row is missing, the defaults (blank, 0, 0, inactive) leave
                ' every canonical column unchanged apart from LastSeen.
                If Reader.Read() Then
                    DuplicateArtist = Reader.GetString(0)
                    DuplicateTitle = Reader.GetString(1)
                    DuplicateDurationSeconds = Reader.GetInt32(2)
                    DuplicateMetadataManuallyEdited = Reader.GetInt32(3)
                    DuplicateIsActive = Reader.GetInt32(4)
                End If
            End Using
        End Using

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' Worked case: canonical edited = 0 with artist "A", duplicate edited = 1 with artist
            ' "B" gives "B" and edited = 1. A canonical duration of 0 with a duplicate duration of
            ' 215 gives 215. A canonical row with edited = 1 keeps its own artist and title.
            Command.CommandText = "UPDATE FillMusicTracks SET " &
                                  "Artist = CASE WHEN COALESCE(MetadataManuallyEdited, 0) = 0 AND $DuplicateMetadataManuallyEdited = 1 THEN $DuplicateArtist ELSE Artist END, " &
                                  "Title = CASE WHEN COALESCE(MetadataManuallyEdited, 0) = 0 AND $DuplicateMetadataManuallyEdited = 1 THEN $DuplicateTitle ELSE Title END, " &
                                  "DurationSeconds = CASE WHEN COALESCE(DurationSeconds, 0) <= 0 AND $DuplicateDurationSeconds > 0 THEN $DuplicateDurationSeconds ELSE DurationSeconds END, " &
                                  "MetadataManuallyEdited = CASE WHEN COALESCE(MetadataManuallyEdited, 0) = 0 AND $DuplicateMetadataManuallyEdited = 1 THEN 1 ELSE MetadataManuallyEdited END, " &
                                  "IsActive = CASE WHEN COALESCE(IsActive, 0) = 1 OR $DuplicateIsActive = 1 THEN 1 ELSE 0 END, " &
                                  "LastSeen = CURRENT_TIMESTAMP " &
                                  "WHERE FillMusicTrackID = $CanonicalFillMusicTrackID;"
            Command.Parameters.AddWithValue("$CanonicalFillMusicTrackID", CanonicalFillMusicTrackID)
            Command.Parameters.AddWithValue("$DuplicateArtist", DuplicateArtist)
            Command.Parameters.AddWithValue("$DuplicateTitle", DuplicateTitle)
            Command.Parameters.AddWithValue("$DuplicateDurationSeconds", DuplicateDurationSeconds)
            Command.Parameters.AddWithValue("$DuplicateMetadataManuallyEdited", DuplicateMetadataManuallyEdited)
            Command.Parameters.AddWithValue("$DuplicateIsActive", DuplicateIsActive)
            Command.ExecuteNonQuery()
        End Using

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' Where the duplicate was active in a playlist in which the canonical row already has
            ' an inactive entry, that canonical entry is switched back on before the duplicate's
            ' memberships move.
            Command.CommandText = "UPDATE FillMusicPlaylistTracks SET IsActive = 1 " &
                                  "WHERE FillMusicTrackID = $CanonicalFillMusicTrackID " &
                                  "AND FillMusicPlaylistID IN (SELECT FillMusicPlaylistID FROM FillMusicPlaylistTracks WHERE FillMusicTrackID = $DuplicateFillMusicTrackID AND IsActive = 1);"
            Command.Parameters.AddWithValue("$CanonicalFillMusicTrackID", CanonicalFillMusicTrackID)
            Command.Parameters.AddWithValue("$DuplicateFillMusicTrackID", DuplicateFillMusicTrackID)
            Command.ExecuteNonQuery()
        End Using

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' OR IGNORE skips any row whose repointing would break a table constraint. Such rows
            ' stay on the duplicate ID and are removed by the next DELETE.
            Command.CommandText = "UPDATE OR IGNORE FillMusicPlaylistTracks SET FillMusicTrackID = $CanonicalFillMusicTrackID WHERE FillMusicTrackID = $DuplicateFillMusicTrackID;"
            Command.Parameters.AddWithValue("$CanonicalFillMusicTrackID", CanonicalFillMusicTrackID)
            Command.Parameters.AddWithValue("$DuplicateFillMusicTrackID", DuplicateFillMusicTrackID)
            Command.ExecuteNonQuery()
        End Using

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' Deletes whatever membership rows are still on the duplicate, so no playlist row
            ' refers to a track that is about to be deleted.
            Command.CommandText = "DELETE FROM FillMusicPlaylistTracks WHERE FillMusicTrackID = $DuplicateFillMusicTrackID;"
            Command.Parameters.AddWithValue("$DuplicateFillMusicTrackID", DuplicateFillMusicTrackID)
            Command.ExecuteNonQuery()
        End Using

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' Live-queue entries are repointed instead of removed, so anything already queued
            ' stays queued under the canonical ID.
            Command.CommandText = "UPDATE FillMusicLiveQueue SET FillMusicTrackID = $CanonicalFillMusicTrackID, LastUpdated = CURRENT_TIMESTAMP WHERE FillMusicTrackID = $DuplicateFillMusicTrackID;"
            Command.Parameters.AddWithValue("$CanonicalFillMusicTrackID", CanonicalFillMusicTrackID)
            Command.Parameters.AddWithValue("$DuplicateFillMusicTrackID", DuplicateFillMusicTrackID)
            Command.ExecuteNonQuery()
        End Using

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' Runs last, after every reference shown above has been moved off the duplicate.
            Command.CommandText = "DELETE FROM FillMusicTracks WHERE FillMusicTrackID = $DuplicateFillMusicTrackID;"
            Command.Parameters.AddWithValue("$DuplicateFillMusicTrackID", DuplicateFillMusicTrackID)
            Command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Rewrites stored track paths from the previous drive root to the current one and returns how
    ''' many rows were rewritten. For example, with roots E:\ and F:\, the path E:\Music\song.mp3
    ''' becomes F:\Music\song.mp3. Paths on any other root are left alone. Blank roots, roots that
    ''' cannot be resolved, or equal roots return 0 without opening the database.
    ''' </summary>
    Public Shared Function RebaseFillMusicTrackDriveRoot(PreviousDriveRoot As String, CurrentDriveRoot As String) As Integer

        If String.IsNullOrWhiteSpace(PreviousDriveRoot) OrElse String.IsNullOrWhiteSpace(CurrentDriveRoot) Then Return 0

        Dim PreviousRoot As String
        Dim CurrentRoot As String
        Try
            ' GetFullPath followed by GetPathRoot reduces any folder to its root, so "E:\Music"
            ' gives "E:\". GetFullPath throws on an invalid path, and that case returns 0.
            PreviousRoot = IO.Path.GetPathRoot(IO.Path.GetFullPath(PreviousDriveRoot))
            CurrentRoot = IO.Path.GetPathRoot(IO.Path.GetFullPath(CurrentDriveRoot))
        Catch
            Return 0
        End Try
        If String.IsNullOrWhiteSpace(PreviousRoot) OrElse String.IsNullOrWhiteSpace(CurrentRoot) Then Return 0

        ' Compared ignoring case, so "e:\" and "E:\" count as the same root and nothing is
        ' rebased.
        If String.Equals(PreviousRoot, CurrentRoot, StringComparison.OrdinalIgnoreCase) Then
            Return 0
        End If

        ' IDs and paths are read into parallel lists before any row changes, so the updates below
        ' do not change which rows the loop visits.
        Dim PreviousTrackIDs As New List(Of Integer)
        Dim PreviousFilePaths As New List(Of String)
        Dim RebasedCount As Integer = 0

        EnterDatabaseWriteGate("")
        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    Try
                        Using Command As SqliteCommand = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            Command.CommandText = "SELECT FillMusicTrackID, FilePath FROM FillMusicTracks ORDER BY FillMusicTrackID;"
                            Using Reader As SqliteDataReader = Command.ExecuteReader()
                                Do While Reader.Read()
                                    PreviousTrackIDs.Add(Reader.GetInt32(0))
                                    PreviousFilePaths.Add(Reader.GetString(1))
                                Loop
                            End Using
                        End Using

                        ' Holds rows that were merged away and deleted earlier in this loop but
                        ' are still in the snapshot. For example, track 3 moves to a path where
                        ' track 9 already sits, so 9 is merged into 3 and deleted. When the loop
                        ' reaches 9, it is skipped.
                        Dim DeletedDuplicateTrackIDs As New HashSet(Of Integer)
                        For TrackIndex As Integer = 0 To PreviousTrackIDs.Count - 1
                            Dim FillMusicTrackID As Integer = PreviousTrackIDs(TrackIndex)
                            If DeletedDuplicateTrackIDs.Contains(FillMusicTrackID) Then Continue For

                            Dim StoredFilePath As String = If(PreviousFilePaths(TrackIndex), "").Trim()
                            If String.IsNullOrWhiteSpace(StoredFilePath) Then Continue For

                            Dim ExistingFullPath As String
                            Dim ExistingRoot As String
                            Try
                                ' A stored path that cannot be resolved is skipped instead of
                                ' aborting the whole rebase.
                                ExistingFullPath = IO.Path.GetFullPath(StoredFilePath)
                                ExistingRoot = IO.Path.GetPathRoot(ExistingFullPath)
                            Catch
                                Continue For
                            End Try
                            If Not String.Equals(ExistingRoot, PreviousRoot, StringComparison.OrdinalIgnoreCase) Then Continue For

                            Dim RelativePath As String = IO.Path.GetRelativePath(PreviousRoot, ExistingFullPath)
                            ' Skips blank results and any result that climbs out of the root or
                            ' stays rooted, so the new path always lies under CurrentRoot.
                            If String.IsNullOrWhiteSpace(RelativePath) OrElse RelativePath.StartsWith("..", StringComparison.Ordinal) OrElse IO.Path.IsPathRooted(RelativePath) Then Continue For

                            Dim MovedFullPath As String
                            Try
                                MovedFullPath = IO.Path.GetFullPath(IO.Path.Combine(CurrentRoot, RelativePath))
                            Catch
                                Continue For
                            End Try

                            ' Paths that differ only in case are left untouched and are not
                            ' counted.
                            If Not String.Equals(ExistingFullPath, MovedFullPath, StringComparison.OrdinalIgnoreCase) Then
                                Dim ExistingCanonicalTrackID As Integer = 0
                                Using Command As SqliteCommand = Connection.CreateCommand()
                                    Command.Transaction = Transaction
                                    ' Looks for another row already stored at the target path,
                                    ' ignoring case and excluding the current row.
                                    Command.CommandText = "SELECT FillMusicTrackID FROM FillMusicTracks WHERE FilePath COLLATE NOCASE = $FilePath AND FillMusicTrackID <> $FillMusicTrackID LIMIT 1;"
                                    Command.Parameters.AddWithValue("$FilePath", MovedFullPath)
                                    Command.Parameters.AddWithValue("$FillMusicTrackID", FillMusicTrackID)
                                    Dim FoundValue As Object = Command.ExecuteScalar()
                                    If FoundValue IsNot Nothing AndAlso FoundValue IsNot DBNull.Value Then
                                        ExistingCanonicalTrackID = Convert.ToInt32(FoundValue)
                                    End If
                                End Using
                                If ExistingCanonicalTrackID > 0 Then
                                    ' The current row is passed as the canonical row and the row
                                    ' found at the target path as the duplicate, so the existing
                                    ' row is folded into this one and deleted.
                                    MergeDuplicateFillMusicTrackForDriveRebase(Connection, Transaction, FillMusicTrackID, ExistingCanonicalTrackID)
                                    DeletedDuplicateTrackIDs.Add(ExistingCanonicalTrackID)
                                End If

                                Using Command As SqliteCommand = Connection.CreateCommand()
                                    Command.Transaction = Transaction
                                    ' FileName is derived again from the new path, and LastSeen is
                                    ' stamped.
                                    Command.CommandText = "UPDATE FillMusicTracks SET FilePath = $FilePath, FileName = $FileName, LastSeen = CURRENT_TIMESTAMP WHERE FillMusicTrackID = $FillMusicTrackID;"
                                    Command.Parameters.AddWithValue("$FilePath", MovedFullPath)
                                    Command.Parameters.AddWithValue("$FileName", IO.Path.GetFileName(MovedFullPath))
                                    Command.Parameters.AddWithValue("$FillMusicTrackID", FillMusicTrackID)
                                    Command.ExecuteNonQuery()
                                End Using
                                ' Counts rewritten rows only; a merge done on the way does not add
                                ' to the count.
                                RebasedCount += 1
                            End If
                        Next

                        Transaction.Commit()
                    Catch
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

        ' Returned after the gate is released, because the counter is filled inside the gated
        ' block.
        Return RebasedCount

    End Function

    ''' <summary>
    ''' Creates the playlists table if needed and then calls EnsureDefaultFillMusicPlaylist on the
    ''' same transaction, whether the table is new or already existed.
    ''' </summary>
    Private Shared Sub CreateFillMusicPlaylistsTable(Connection As SqliteConnection, Transaction As SqliteTransaction)

        Dim SQL As String = "CREATE TABLE IF NOT EXISTS FillMusicPlaylists (" &
                            "FillMusicPlaylistID INTEGER PRIMARY KEY AUTOINCREMENT, " &
                            "PlaylistName TEXT NOT NULL, " &
                            "IsDefault INTEGER NOT NULL DEFAULT 0, " &
                            "SortOrder INTEGER NOT NULL DEFAULT 0, " &
                            "IsActive INTEGER NOT NULL DEFAULT 1, " &
                            "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
                            "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP);"
        ExecuteNonQuery(Connection, Transaction, SQL)
        EnsureDefaultFillMusicPlaylist(Connection, Transaction)

    End Sub

    ''' <summary>
    ''' Join table linking playlists to tracks, with its own SortOrder and IsActive per membership.
    ''' SQLite checks the declared foreign keys only when foreign-key enforcement is on for the
    ''' connection.
    ''' </summary>
    Private Shared Sub CreateFillMusicPlaylistTracksTable(Connection As SqliteConnection, Transaction As SqliteTransaction)

        Dim SQL As String = "CREATE TABLE IF NOT EXISTS FillMusicPlaylistTracks (" &
                            "FillMusicPlaylistTrackID INTEGER PRIMARY KEY AUTOINCREMENT, " &
                            "FillMusicPlaylistID INTEGER NOT NULL, " &
                            "FillMusicTrackID INTEGER NOT NULL, " &
                            "SortOrder INTEGER NOT NULL DEFAULT 0, " &
                            "IsActive INTEGER NOT NULL DEFAULT 1, " &
                            "DateAdded TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
                            "FOREIGN KEY (FillMusicPlaylistID) REFERENCES FillMusicPlaylists(FillMusicPlaylistID), " &
                            "FOREIGN KEY (FillMusicTrackID) REFERENCES FillMusicTracks(FillMusicTrackID));"
        ExecuteNonQuery(Connection, Transaction, SQL)

    End Sub

#End Region


End Class

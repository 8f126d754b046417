' Handles SQLite schema setup, the steps of merging one singer's rows into another, and lookups
' and get-or-create identifiers for singers, venues and online requests. InitialiseDatabase and
' the public get-or-create functions take the database write gate, run their work in a Try block,
' and release the gate in Finally. The merge helpers never open a connection themselves: each one
' runs a single statement on the caller's connection and transaction, so one merge commits or
' rolls back as a unit. Table and column names are quoted with QuoteSQLiteIdentifierForMerge,
' because SQL parameters can bind only values.
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Counts the rows whose given column equals the singer ID; only the ID is bound as a
    ''' parameter. SQLite returns COUNT(*) as a 64-bit value, so Convert.ToInt32 narrows it to the
    ''' Integer result.
    ''' </summary>
    Private Shared Function CountSingerReferenceRowsForMerge(connection As Object, transaction As Object, tableName As String, columnName As String, singerID As Integer) As Integer

        Using command = connection.CreateCommand()
            ' Putting the command in the caller's transaction lets the count see changes the merge
            ' has made but not yet committed.
            command.Transaction = transaction
            command.CommandText = "SELECT COUNT(*) FROM " & QuoteSQLiteIdentifierForMerge(tableName) & " WHERE " & QuoteSQLiteIdentifierForMerge(columnName) & " = @SingerID;"
            command.Parameters.AddWithValue("@SingerID", singerID)

            Return Convert.ToInt32(command.ExecuteScalar())
        End Using

    End Function

    ''' <summary>
    ''' Matches a case-insensitive substring anywhere in the table name, not the whole name. For
    ''' example "SingerVenues" becomes "singervenues", which contains "venue", so it returns True,
    ''' while "PerformanceHistory" matches no pattern and returns False. Both spellings of favourite
    ''' are checked.
    ''' </summary>
    Private Shared Function IsSingerMergeDuplicateFriendlyTable(tableName As String) As Boolean

        Dim LowerTableName As String = tableName.ToLowerInvariant()

        If LowerTableName.Contains("venue") Then

            Return True

        End If

        If LowerTableName.Contains("repertoire") Then

            Return True

        End If

        If LowerTableName.Contains("preference") Then

            Return True

        End If

        If LowerTableName.Contains("favourite") Then

            Return True

        End If

        If LowerTableName.Contains("favorite") Then

            Return True

        End If

        Return False

    End Function

    Private Shared Sub MergeDuplicateFriendlySingerTable(connection As Object, transaction As Object, tableName As String, sourceSingerID As Integer, targetSingerID As Integer)

        ' For venue, repertoire, preference and favourite-style tables, first transfer rows
        ' to the surviving Singer using UPDATE OR IGNORE semantics. If the target already has
        ' the same row, the existing duplicate is simply removed. Any other rows are moved by
        ' updating their SingerID reference.

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            ' OR IGNORE skips any row whose move would break a uniqueness constraint, and that row
            ' keeps the source ID. Example with source 5, target 9 and a unique key on SingerID
            ' plus VenueID: row (5, 3) becomes (9, 3), but (5, 2) stays because (9, 2) already
            ' exists.
            command.CommandText = "UPDATE OR IGNORE " & QuoteSQLiteIdentifierForMerge(tableName) & " SET SingerID = @TargetSingerID WHERE SingerID = @SourceSingerID;"
            command.Parameters.AddWithValue("@SourceSingerID", sourceSingerID)
            command.Parameters.AddWithValue("@TargetSingerID", targetSingerID)
            command.ExecuteNonQuery()
        End Using

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            ' This DELETE must run after the UPDATE. Run first, it would remove rows that had not
            ' yet been moved; run after, it removes only the leftovers the UPDATE skipped, such as
            ' (5, 2) in the example above.
            command.CommandText = "DELETE FROM " & QuoteSQLiteIdentifierForMerge(tableName) & " WHERE SingerID = @SourceSingerID;"
            command.Parameters.AddWithValue("@SourceSingerID", sourceSingerID)
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Moves the fixed SingerID column with a plain UPDATE. If a move breaks a uniqueness
    ''' constraint, the statement fails and the row is not skipped, so the failure reaches the
    ''' caller's transaction.
    ''' </summary>
    Private Shared Sub UpdateSingerIDInTableForMerge(connection As Object, transaction As Object, tableName As String, sourceSingerID As Integer, targetSingerID As Integer)

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "UPDATE " & QuoteSQLiteIdentifierForMerge(tableName) & " SET SingerID = @TargetSingerID WHERE SingerID = @SourceSingerID;"
            command.Parameters.AddWithValue("@SourceSingerID", sourceSingerID)
            command.Parameters.AddWithValue("@TargetSingerID", targetSingerID)
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Same move as UpdateSingerIDInTableForMerge, but for a reference column with any name. The
    ''' quoted column name appears in both the SET and the WHERE clause.
    ''' </summary>
    Private Shared Sub UpdateSingerReferenceInTableForMerge(connection As Object, transaction As Object, tableName As String, columnName As String, sourceSingerID As Integer, targetSingerID As Integer)

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "UPDATE " & QuoteSQLiteIdentifierForMerge(tableName) & " SET " & QuoteSQLiteIdentifierForMerge(columnName) & " = @TargetSingerID WHERE " & QuoteSQLiteIdentifierForMerge(columnName) & " = @SourceSingerID;"
            command.Parameters.AddWithValue("@SourceSingerID", sourceSingerID)
            command.Parameters.AddWithValue("@TargetSingerID", targetSingerID)
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Removes the source singer itself. In a merge it belongs after the references are moved, so
    ''' that no row still holds the removed ID.
    ''' </summary>
    Private Shared Sub DeleteSourceSingerForMerge(connection As Object, transaction As Object, sourceSingerID As Integer)

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "DELETE FROM Singers WHERE SingerID = @SourceSingerID;"
            command.Parameters.AddWithValue("@SourceSingerID", sourceSingerID)
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Wraps the name in double quotes and doubles any double quote inside it, which is SQLite's
    ''' identifier quoting. For example My"Table becomes "My""Table". A null name throws rather than
    ''' producing broken SQL.
    ''' </summary>
    Private Shared Function QuoteSQLiteIdentifierForMerge(identifier As String) As String

        If identifier Is Nothing Then

            Throw New ArgumentNullException(NameOf(identifier))

        End If

        Return """" & identifier.Replace("""", """""") & """"

    End Function

    ''' <summary>
    ''' Builds one summary per track the singer has performed, read from PerformanceHistory. A
    ''' non-positive ID returns an empty list without touching the database.
    ''' </summary>
    Public Shared Function GetSingerRepertoireTrackSummaries(SingerID As Integer) As List(Of SingerRepertoireTrackSummary)

        Dim Summaries As New List(Of SingerRepertoireTrackSummary)()

        If SingerID <= 0 Then

            Return Summaries

        End If

        Using connection As SqliteConnection = GetConnection()

            Using command As SqliteCommand = connection.CreateCommand()

                ' Groups history rows by track: TimesSung is the row count and LastSung is the
                ' highest PerformedDate text. If a SingerSongPreferences row matches on normalised
                ' artist and title, its key and tempo are used. Otherwise the correlated
                ' subqueries take the values from this singer's latest performance of the track,
                ' with 0 when absent. The COALESCE defaults keep NULLs away from the GetString and
                ' GetInt32 calls below.
                command.CommandText = "SELECT t.TrackID, COALESCE(t.DiscCode, '') AS DiscCode, COALESCE(t.MediaType, 'MP3G') AS MediaType, COALESCE(t.Artist, '') AS Artist, COALESCE(t.Title, '') AS Title, COUNT(*) AS TimesSung, MAX(COALESCE(ph.PerformedDate, '')) AS LastSung, " & "CASE WHEN ssp.SingerSongPreferenceID IS NOT NULL THEN COALESCE(ssp.PreferredKeyChange, 0) " & "ELSE COALESCE((SELECT ph2.KeyChange FROM PerformanceHistory ph2 WHERE ph2.SingerID = ph.SingerID AND ph2.TrackID = ph.TrackID ORDER BY COALESCE(ph2.PerformedDate, '') DESC LIMIT 1), 0) END AS LastKeyChange, " & "CASE WHEN ssp.SingerSongPreferenceID IS NOT NULL THEN COALESCE(ssp.PreferredTempoChange, 0) " & "ELSE COALESCE((SELECT ph3.TempoChange FROM PerformanceHistory ph3 WHERE ph3.SingerID = ph.SingerID AND ph3.TrackID = ph.TrackID ORDER BY COALESCE(ph3.PerformedDate, '') DESC LIMIT 1), 0) END AS LastTempoChange, " & "CASE WHEN ssp.SingerSongPreferenceID IS NULL THEN 0 ELSE 1 END AS PreferenceFound FROM PerformanceHistory ph INNER JOIN Tracks t ON t.TrackID = ph.TrackID " & "LEFT JOIN SingerSongPreferences ssp ON ssp.SingerID = ph.SingerID AND ssp.NormalisedArtist = t.NormalisedArtist AND ssp.NormalisedTitle = t.NormalisedTitle " & "WHERE ph.SingerID = $SingerID GROUP BY t.TrackID, t.DiscCode, t.MediaType, t.Artist, t.Title, ssp.SingerSongPreferenceID, ssp.PreferredKeyChange, ssp.PreferredTempoChange ORDER BY t.Artist, t.Title, t.MediaType, t.DiscCode;"
                command.Parameters.AddWithValue("$SingerID", SingerID)

                Using reader As SqliteDataReader = command.ExecuteReader()

                    While reader.Read()

                        ' Columns are read by position 0 to 9, so the SELECT list order must stay
                        ' in step with these assignments. PreferenceFound turns the query's 0/1
                        ' flag into a Boolean.
                        Summaries.Add(New SingerRepertoireTrackSummary With {
                                      .TrackID = reader.GetInt32(0),
                                      .DiscCode = reader.GetString(1),
                                      .MediaType = reader.GetString(2),
                                      .Artist = reader.GetString(3),
                                      .Title = reader.GetString(4),
                                      .TimesSung = reader.GetInt32(5),
                                      .LastSung = reader.GetString(6),
                                      .LastKeyChange = reader.GetInt32(7),
                                      .LastTempoChange = reader.GetInt32(8),
                                      .PreferenceFound = (reader.GetInt32(9) <> 0)})

                    End While

                End Using

            End Using

        End Using

        Return Summaries

    End Function

    ''' <summary>
    ''' Exposes the same DatabaseFile value that ConnectionString uses.
    ''' </summary>
    Public Shared ReadOnly Property DatabasePath As String

        Get

            Return DatabaseFile

        End Get

    End Property

    Private Shared ReadOnly Property ConnectionString As String

        Get

            Return "Data Source=" & DatabaseFile

        End Get

    End Property

    ''' <summary>
    ''' The gate is released in Finally, so it is freed even when schema setup throws.
    ''' </summary>
    Public Shared Sub InitialiseDatabase()

        EnterDatabaseWriteGate("")
        Try

            InitialiseDatabaseCore()

        Finally

            ExitDatabaseWriteGate()

        End Try

    End Sub

    ''' <summary>
    ''' Creates the database folder before opening, so SQLite has a directory in which to create the
    ''' file. Connection-level setup runs before BeginTransaction, outside the schema transaction.
    ''' </summary>
    Private Shared Sub InitialiseDatabaseCore()

        CreateDatabaseFolder()

        Using connection As New SqliteConnection(ConnectionString)

            connection.Open()
            EnableForeignKeys(connection)
            EnableWriteAheadLogging(connection)

            ' Every create, column check, index and migration shares one transaction, so a failure
            ' before Commit leaves none of them applied. Disposing an uncommitted
            ' SqliteTransaction rolls it back. Each Ensure call follows the Create for its table,
            ' and indexes and migration come after all tables and columns exist.
            Using transaction As SqliteTransaction = connection.BeginTransaction()

                CreateLibrariesTable(connection, transaction)
                EnsureLibrariesColumns(connection, transaction)
                CreateLibraryFoldersTable(connection, transaction)
                CreateTracksTable(connection, transaction)
                EnsureTracksColumns(connection, transaction)
                CreateTrackLocationsTable(connection, transaction)
                EnsureTrackLocationsColumns(connection, transaction)
                CreateVenuesTable(connection, transaction)
                EnsureVenuesColumns(connection, transaction)
                CreateSingersTable(connection, transaction)
                EnsureSingersColumns(connection, transaction)
                CreateSingerAliasesTable(connection, transaction)
                CreateSingerSongPreferencesTable(connection, transaction)
                CreateSingerVenuesTable(connection, transaction)
                CreateShowsTable(connection, transaction)
                EnsureShowsColumns(connection, transaction)
                CreateQueueEntriesTable(connection, transaction)
                EnsureQueueEntriesColumns(connection, transaction)
                CreateSingerQueueSongsTable(connection, transaction)
                CreateQueuesTable(connection, transaction)
                CreateQueueItemsTable(connection, transaction)
                CreatePerformanceHistoryTable(connection, transaction)
                EnsurePerformanceHistoryColumns(connection, transaction)
                CreateAudienceMessagesTable(connection, transaction)
                CreateFillMusicTracksTable(connection, transaction)
                EnsureFillMusicTracksColumns(connection, transaction)
                CreateFillMusicPlaylistsTable(connection, transaction)
                CreateFillMusicPlaylistTracksTable(connection, transaction)
                CreateFillMusicLiveQueueTable(connection, transaction)
                CreateOnlineRequestsTable(connection, transaction)
                EnsureOnlineRequestsColumns(connection, transaction)
                CreateOnlineRequestStatusOutboxTable(connection, transaction)
                CreateOnlineBlockedRequestersTable(connection, transaction)
                CreateSettingsTable(connection, transaction)
                CreateLocalSchemaMigrationsTable(connection, transaction)
                CreateIndexes(connection, transaction)
                MigrateDatabaseSchema(connection, transaction)

                transaction.Commit()

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Each definition is NOT NULL with a DEFAULT. SQLite requires a default when a NOT NULL column
    ''' is added to a table that may already hold rows, and existing venues take that default.
    ''' </summary>
    Private Shared Sub EnsureVenuesColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)

        EnsureColumnExists(Connection, Transaction, "Venues", "OnlineRequestVenueCode", "TEXT NOT NULL DEFAULT ''")
        EnsureColumnExists(Connection, Transaction, "Venues", "OnlineRequestVenueGuid", "TEXT NOT NULL DEFAULT ''")
        EnsureColumnExists(Connection, Transaction, "Venues", "OnlineRequestVenueServerID", "INTEGER NOT NULL DEFAULT 0")
        EnsureColumnExists(Connection, Transaction, "Venues", "OnlineRequestVenueStatus", "TEXT NOT NULL DEFAULT ''")
        EnsureColumnExists(Connection, Transaction, "Venues", "OnlineRequestVenuePrivateApiKey", "TEXT NOT NULL DEFAULT ''")
        EnsureColumnExists(Connection, Transaction, "Venues", "OnlineRequestVenuePrivateApiKeyVersion", "INTEGER NOT NULL DEFAULT 0")
        EnsureColumnExists(Connection, Transaction, "Venues", "OnlineRequestVenuePrivateApiKeyCreatedAt", "TEXT NOT NULL DEFAULT ''")
        EnsureColumnExists(Connection, Transaction, "Venues", "OnlineRequestVenuePrivateApiKeyLastUpdated", "TEXT NOT NULL DEFAULT ''")

    End Sub

    ''' <summary>
    ''' The read, check and possible write of the instance GUID all happen while the gate is held.
    ''' </summary>
    Public Shared Function GetOrCreateKaraPlayerAppInstanceGuid() As String

        EnterDatabaseWriteGate("")
        Try

            Return GetOrCreateKaraPlayerAppInstanceGuidCore()

        Finally

            ExitDatabaseWriteGate()

        End Try

    End Function

    ''' <summary>
    ''' A stored value is reused only if it passes IsValidStoredGuidText after trimming. Otherwise a
    ''' new GUID is formatted with "D" (36 characters: hex digits in hyphenated groups) and saved.
    ''' The Core save is used because this runs inside the wrapper's gate.
    ''' </summary>
    Private Shared Function GetOrCreateKaraPlayerAppInstanceGuidCore() As String

        Dim ExistingGuid As String = GetSettingValue("KaraPlayerAppInstanceGuid").Trim()

        If IsValidStoredGuidText(ExistingGuid) Then

            Return ExistingGuid

        End If

        Dim NewGuid As String = Guid.NewGuid().ToString("D")
        SaveSettingValueCore("KaraPlayerAppInstanceGuid", NewGuid)

        Return NewGuid

    End Function

    ''' <summary>
    ''' Returns distinct remote request IDs in ascending order, for requests on this queue entry
    ''' that are active, have a positive remote ID and are not Completed, Removed or Ignored. A
    ''' non-positive entry ID returns an empty list.
    ''' </summary>
    Public Shared Function GetActiveOnlineRequestRemoteIDsForQueueEntry(QueueEntryID As Integer) As List(Of Integer)

        Dim RemoteIDs As New List(Of Integer)()

        If QueueEntryID <= 0 Then

            Return RemoteIDs

        End If

        Using Connection As SqliteConnection = GetConnection()

            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT DISTINCT RemoteRequestID FROM OnlineRequests " &
                    "WHERE QueueEntryID = $QueueEntryID AND IsActive = 1 AND RemoteRequestID > 0 " &
                    "AND LocalStatus NOT IN ('Completed', 'Removed', 'Ignored') ORDER BY RemoteRequestID;"
                Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()

                    While Reader.Read()

                        RemoteIDs.Add(Reader.GetInt32(0))

                    End While

                End Using

            End Using

        End Using

        Return RemoteIDs

    End Function


    ''' <summary>
    ''' Looks first for requests linked to the singer queue song, using the same active and status
    ''' filters as the queue-entry lookup.
    ''' </summary>
    Public Shared Function GetActiveOnlineRequestRemoteIDsForSingerQueueSong(SingerQueueSongID As Integer, Optional QueueEntryID As Integer = 0, Optional TrackID As Integer = 0) As List(Of Integer)

        Dim RemoteIDs As New List(Of Integer)()

        If SingerQueueSongID <= 0 Then

            Return RemoteIDs

        End If

        Using Connection As SqliteConnection = GetConnection()

            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT DISTINCT RemoteRequestID FROM OnlineRequests " &
                    "WHERE SingerQueueSongID = $SingerQueueSongID AND IsActive = 1 AND RemoteRequestID > 0 " &
                    "AND LocalStatus NOT IN ('Completed', 'Removed', 'Ignored') ORDER BY RemoteRequestID;"
                Command.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()

                    While Reader.Read()

                        RemoteIDs.Add(Reader.GetInt32(0))

                    End While

                End Using

            End Using

        End Using

        ' The fallback runs only when the first lookup found nothing and both optional IDs were
        ' given. It returns at most one ID: the newest (highest LocalOnlineRequestID) active
        ' request on that queue entry for the same matched track that is not linked to any singer
        ' queue song. Example: song 12 finds nothing, QueueEntryID 4 and TrackID 88, so it picks
        ' the newest unlinked request for entry 4 and track 88.
        If RemoteIDs.Count = 0 AndAlso QueueEntryID > 0 AndAlso TrackID > 0 Then

            Using Connection As SqliteConnection = GetConnection()

                Using Command As SqliteCommand = Connection.CreateCommand()
                    Command.CommandText = "SELECT RemoteRequestID FROM OnlineRequests " &
                        "WHERE SingerQueueSongID = 0 AND QueueEntryID = $QueueEntryID AND MatchedTrackID = $TrackID " &
                        "AND IsActive = 1 AND RemoteRequestID > 0 AND LocalStatus NOT IN ('Completed', 'Removed', 'Ignored') " &
                        "ORDER BY LocalOnlineRequestID DESC LIMIT 1;"
                    Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                    Command.Parameters.AddWithValue("$TrackID", TrackID)

                    Dim Result As Object = Command.ExecuteScalar()

                    ' ExecuteScalar gives Nothing when no row matches, so the list stays empty in
                    ' that case.
                    If Result IsNot Nothing AndAlso Result IsNot DBNull.Value Then

                        RemoteIDs.Add(Convert.ToInt32(Result))

                    End If

                End Using

            End Using

        End If

        Return RemoteIDs

    End Function

    ''' <summary>
    ''' Finds requests attached to every singer queue song of the entry except the first, where
    ''' first means lowest QueuePosition with ties broken by lowest ID. Example: songs 7 (position
    ''' 1) and 8 (position 2) give the active remote IDs on song 8 only. With no songs, COALESCE
    ''' yields 0 and nothing can match.
    ''' </summary>
    Public Shared Function GetOnlineRequestRemoteIDsDiscardedBySingerQueueCollapse(QueueEntryID As Integer) As List(Of Integer)

        Dim RemoteIDs As New List(Of Integer)()

        If QueueEntryID <= 0 Then

            Return RemoteIDs

        End If

        Using Connection As SqliteConnection = GetConnection()

            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT DISTINCT OnlineRequests.RemoteRequestID FROM OnlineRequests " &
                    "INNER JOIN SingerQueueSongs ON SingerQueueSongs.SingerQueueSongID = OnlineRequests.SingerQueueSongID " &
                    "WHERE SingerQueueSongs.QueueEntryID = $QueueEntryID " &
                    "AND SingerQueueSongs.SingerQueueSongID <> COALESCE((SELECT SingerQueueSongID FROM SingerQueueSongs WHERE QueueEntryID = $QueueEntryID ORDER BY QueuePosition, SingerQueueSongID LIMIT 1), 0) " &
                    "AND OnlineRequests.IsActive = 1 AND OnlineRequests.RemoteRequestID > 0 " &
                    "AND OnlineRequests.LocalStatus NOT IN ('Completed', 'Removed', 'Ignored') ORDER BY OnlineRequests.RemoteRequestID;"
                ' The one $QueueEntryID parameter binds both places it appears in the SQL.
                Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()

                    While Reader.Read()

                        RemoteIDs.Add(Reader.GetInt32(0))

                    End While

                End Using

            End Using

        End Using

        Return RemoteIDs

    End Function

    ''' <summary>
    ''' A non-positive ID is rejected before the gate is taken. Inside the gate, a valid stored GUID
    ''' is returned as-is, and only otherwise is a new one written.
    ''' </summary>
    Public Shared Function GetOrCreateVenueOnlineRequestGuid(VenueID As Integer) As String

        If VenueID <= 0 Then

            Throw New ArgumentException("The selected venue is missing.")

        End If

        EnterDatabaseWriteGate("")
        Try

            Using Connection As SqliteConnection = GetConnection()

                Dim ExistingGuid As String = ""

                Using Command As SqliteCommand = Connection.CreateCommand()

                    Command.CommandText = "SELECT OnlineRequestVenueGuid FROM Venues WHERE VenueID = $VenueID LIMIT 1;"
                    Command.Parameters.AddWithValue("$VenueID", VenueID)

                    Dim Result As Object = Command.ExecuteScalar()

                    If Result IsNot Nothing AndAlso Result IsNot DBNull.Value Then

                        ExistingGuid = Result.ToString().Trim()

                    End If

                End Using

                If IsValidStoredGuidText(ExistingGuid) Then

                    Return ExistingGuid

                End If

                Dim NewGuid As String = Guid.NewGuid().ToString("D")

                Using Command As SqliteCommand = Connection.CreateCommand()

                    Command.CommandText = "UPDATE Venues SET OnlineRequestVenueGuid = $OnlineRequestVenueGuid WHERE VenueID = $VenueID;"
                    Command.Parameters.AddWithValue("$VenueID", VenueID)
                    Command.Parameters.AddWithValue("$OnlineRequestVenueGuid", NewGuid)

                    ' A venue that does not exist also reaches this point, because the SELECT
                    ' returned nothing and the empty text fails validation. Zero updated rows is
                    ' how that case is detected and reported.
                    If Command.ExecuteNonQuery() = 0 Then

                        Throw New ArgumentException("The selected venue is missing.")

                    End If

                End Using

                ' Returning from inside the Try still runs Finally, so the gate is released on
                ' every path.
                Return NewGuid

            End Using

        Finally

            ExitDatabaseWriteGate()

        End Try

    End Function

    ''' <summary>
    ''' Read-only: it takes no gate and does not check the GUID format, returning the trimmed stored
    ''' text. It returns an empty string for a non-positive ID, a missing venue or a NULL value.
    ''' </summary>
    Public Shared Function GetVenueOnlineRequestGuid(VenueID As Integer) As String

        If VenueID <= 0 Then

            Return ""

        End If

        Using Connection As SqliteConnection = GetConnection()

            Using Command As SqliteCommand = Connection.CreateCommand()

                Command.CommandText = "SELECT OnlineRequestVenueGuid FROM Venues WHERE VenueID = $VenueID LIMIT 1;"
                Command.Parameters.AddWithValue("$VenueID", VenueID)

                Dim Result As Object = Command.ExecuteScalar()

                If Result Is Nothing OrElse Result Is DBNull.Value Then

                    Return ""

                End If

                Return Result.ToString().Trim()

            End Using

        End Using

    End Function

    ''' <summary>
    ''' True only when the venue's code contains at least one non-whitespace character.
    ''' </summary>
    Public Shared Function VenueHasOnlineRequestCode(VenueID As Integer) As Boolean

        Return Not String.IsNullOrWhiteSpace(GetVenueOnlineRequestCode(VenueID))

    End Function


End Class

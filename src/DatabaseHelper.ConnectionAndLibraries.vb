' Keeps the program's SQLite data: fill-music track lookup, per-show live fill-music queues,
' singer repertoire removal, library scan records, venue request codes and name/value settings,
' plus the table creation and column-adding steps behind them. Every public read or write opens
' its own connection through GetConnection, which creates the database folder and turns on foreign
' keys first. Each write is wrapped in EnterDatabaseWriteGate and ExitDatabaseWriteGate inside
' Try/Finally, so the gate is released even when the write throws. Multi-step writes share one
' SqliteTransaction; on failure it is rolled back and the first error is rethrown.
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Returns up to MaximumRows active fill-music tracks, sorted by artist, title and file name.
    ''' An optional filter narrows them, and every word in it must match at least one of four text
    ''' columns.
    ''' </summary>
    Public Shared Function GetFillMusicTracks(FilterText As String,
                                              MaximumRows As Integer) _
                                              As List(Of FillMusicTrackSummary)

        Dim Tracks As New List(Of FillMusicTrackSummary)

        ' Zero or a negative limit becomes 1, so the LIMIT clause never gets a value that returns
        ' no rows or no limit at all.
        MaximumRows = Math.Max(1, MaximumRows)

        ' Appending an empty string turns a Nothing filter into "", so Trim and the later checks
        ' never see null.
        Dim SafeFilterText As String = (FilterText + "").Trim()
        Dim SearchWords As New List(Of String)

        If Not String.IsNullOrWhiteSpace(SafeFilterText) Then
            ' Words are split on spaces and tabs, and empty entries are dropped. For example,
            ' "abba  gold" becomes the two words "abba" and "gold".
            Dim RawWords As String() = SafeFilterText.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)

            For Index As Integer = 0 To RawWords.Length - 1
                Dim SearchWord As String = (RawWords(Index) + "").Trim()

                If Not String.IsNullOrWhiteSpace(SearchWord) Then
                    SearchWords.Add(SearchWord)
                End If
            Next
        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()

                Dim CommandText As String =
                    "SELECT FillMusicTrackID, FilePath, FileName, Artist, Title, DurationSeconds " &
                    "FROM FillMusicTracks " &
                    "WHERE IsActive = 1 "

                ' Each word adds its own AND group, so the words narrow the result together. With
                ' "abba gold", a row passes only if "abba" appears in one of Artist, Title,
                ' FileName or FilePath and "gold" also appears in one of them, not necessarily the
                ' same column.
                If SearchWords.Count > 0 Then
                    For WordIndex As Integer = 0 To SearchWords.Count - 1
                        ' Parameter names are numbered by word position ($FilterText0,
                        ' $FilterText1, …). Each group therefore binds its own value, and one
                        ' parameter is reused across all four LIKE tests for that word.
                        Dim ParameterName As String = "$FilterText" & WordIndex.ToString()

                        CommandText =
                            CommandText &
                            "AND (Artist LIKE " & ParameterName & " " &
                            "OR Title LIKE " & ParameterName & " " &
                            "OR FileName LIKE " & ParameterName & " " &
                            "OR FilePath LIKE " & ParameterName & ") "

                        ' The word is wrapped in % so LIKE matches it anywhere in the column.
                        ' SQLite's LIKE ignores case for ASCII letters by default.
                        Command.Parameters.AddWithValue(ParameterName, "%" & SearchWords(WordIndex) & "%")
                    Next
                End If

                ' COLLATE NOCASE makes the ordering ignore ASCII case, so "abba" and "ABBA" sort
                ' together.
                CommandText =
                    CommandText &
                    "ORDER BY Artist COLLATE NOCASE, " &
                    "Title COLLATE NOCASE, " &
                    "FileName COLLATE NOCASE " &
                    "LIMIT $MaximumRows;"

                Command.CommandText = CommandText
                ' The limit is bound as a parameter after the filter parameters. Their order does
                ' not matter because SQLite binds by name.
                Command.Parameters.AddWithValue("$MaximumRows", MaximumRows)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    While Reader.Read()

                        ' Text columns are read with ToString, so a NULL text value becomes "".
                        ' The two integer columns go through Convert.ToInt32.
                        Dim Track As New FillMusicTrackSummary With {
                            .FillMusicTrackID = Convert.ToInt32(Reader("FillMusicTrackID")),
                            .FilePath = Reader("FilePath").ToString(),
                            .FileName = Reader("FileName").ToString(),
                            .Artist = Reader("Artist").ToString(),
                            .Title = Reader("Title").ToString(),
                            .DurationSeconds = Convert.ToInt32(Reader("DurationSeconds"))
                        }

                        Tracks.Add(Track)

                    End While
                End Using

            End Using
        End Using

        Return Tracks

    End Function

    ''' <summary>
    ''' Finds one active track by its stored file path, ignoring ASCII case. Returns Nothing for a
    ''' blank path or when no active row matches.
    ''' </summary>
    Public Shared Function GetFillMusicTrackByFilePath(FilePath As String) As FillMusicTrackSummary

        ' Nothing becomes "", and surrounding spaces are trimmed before the blank check and the
        ' lookup.
        Dim SafeFilePath As String = (FilePath + "").Trim()

        If String.IsNullOrWhiteSpace(SafeFilePath) Then
            Return Nothing
        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()

                Command.CommandText =
                    "SELECT FillMusicTrackID, FilePath, FileName, Artist, Title, DurationSeconds " &
                    "FROM FillMusicTracks " &
                    "WHERE IsActive = 1 " &
                    "AND FilePath = $FilePath COLLATE NOCASE " &
                    "LIMIT 1;"

                Command.Parameters.AddWithValue("$FilePath", SafeFilePath)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    If Reader.Read() Then
                        ' Returning from inside the Using blocks still disposes the reader,
                        ' command and connection.
                        Return New FillMusicTrackSummary With {
                            .FillMusicTrackID = Convert.ToInt32(Reader("FillMusicTrackID")),
                            .FilePath = Reader("FilePath").ToString(),
                            .FileName = Reader("FileName").ToString(),
                            .Artist = Reader("Artist").ToString(),
                            .Title = Reader("Title").ToString(),
                            .DurationSeconds = Convert.ToInt32(Reader("DurationSeconds"))
                        }
                    End If
                End Using

            End Using
        End Using

        Return Nothing

    End Function

    ''' <summary>
    ''' Creates the per-show queue table and its index inside the caller's transaction. IF NOT
    ''' EXISTS makes both statements harmless on every startup.
    ''' </summary>
    Private Shared Sub CreateFillMusicLiveQueueTable(Connection As SqliteConnection,
                                                     Transaction As SqliteTransaction)

        Dim CommandText As String =
            "CREATE TABLE IF NOT EXISTS FillMusicLiveQueue (" &
            "FillMusicLiveQueueID INTEGER PRIMARY KEY AUTOINCREMENT, " &
            "ShowID INTEGER NOT NULL, " &
            "FillMusicTrackID INTEGER NOT NULL, " &
            "SourceFillMusicPlaylistID INTEGER NOT NULL DEFAULT 0, " &
            "SortOrder INTEGER NOT NULL DEFAULT 0, " &
            "IsActive INTEGER NOT NULL DEFAULT 1, " &
            "DateAdded TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "FOREIGN KEY (ShowID) REFERENCES Shows(ShowID), " &
            "FOREIGN KEY (FillMusicTrackID) REFERENCES FillMusicTracks(FillMusicTrackID));"

        ExecuteNonQuery(Connection, Transaction, CommandText)
        ' The index columns (ShowID, IsActive, SortOrder) follow the WHERE and ORDER BY used by
        ' the queue reads below.
        ExecuteNonQuery(Connection,
                        Transaction,
                        "CREATE INDEX IF NOT EXISTS IX_FillMusicLiveQueue_ShowOrder " &
                        "ON FillMusicLiveQueue(ShowID, IsActive, SortOrder);")

    End Sub

    ''' <summary>
    ''' Replaces a show's entire live queue with the given track IDs, in list order. All rows carry
    ''' the same source playlist ID. A Nothing or empty list clears the queue, and ShowID of zero or
    ''' less does nothing.
    ''' </summary>
    Public Shared Sub SaveFillMusicLiveQueue(ShowID As Integer,
                                             SourceFillMusicPlaylistID As Integer,
                                             FillMusicTrackIDs As List(Of Integer))

        If ShowID <= 0 Then
            Return
        End If

        If FillMusicTrackIDs Is Nothing Then
            FillMusicTrackIDs = New List(Of Integer)
        End If

        ' The write gate is taken before the connection opens and released in Finally, so a failed
        ' delete or insert cannot leave it held.
        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    Try
                        ' All existing rows for the show are deleted, inactive ones included,
                        ' before the new list is written. The queue is always rebuilt and never
                        ' merged.
                        Using DeleteCommand As SqliteCommand = Connection.CreateCommand()
                            DeleteCommand.Transaction = Transaction
                            DeleteCommand.CommandText = "DELETE FROM FillMusicLiveQueue WHERE ShowID = $ShowID;"
                            DeleteCommand.Parameters.AddWithValue("$ShowID", ShowID)
                            DeleteCommand.ExecuteNonQuery()
                        End Using

                        ' SortOrder counts only rows actually inserted, so the stored order stays
                        ' 1, 2, 3… with no gaps. For example, IDs {5, 0, 9} produce track 5 at
                        ' SortOrder 1 and track 9 at SortOrder 2.
                        Dim SortOrder As Integer = 1

                        For Index As Integer = 0 To FillMusicTrackIDs.Count - 1
                            Dim FillMusicTrackID As Integer = FillMusicTrackIDs(Index)

                            ' IDs of zero or less are skipped. Repeated IDs are inserted again,
                            ' each with its own position.
                            If FillMusicTrackID > 0 Then
                                Using InsertCommand As SqliteCommand = Connection.CreateCommand()
                                    InsertCommand.Transaction = Transaction
                                    InsertCommand.CommandText =
                                        "INSERT INTO FillMusicLiveQueue (" &
                                        "ShowID, FillMusicTrackID, SourceFillMusicPlaylistID, SortOrder, IsActive" &
                                        ") VALUES (" &
                                        "$ShowID, $FillMusicTrackID, $SourceFillMusicPlaylistID, $SortOrder, 1" &
                                        ");"

                                    InsertCommand.Parameters.AddWithValue("$ShowID", ShowID)
                                    InsertCommand.Parameters.AddWithValue("$FillMusicTrackID", FillMusicTrackID)
                                    InsertCommand.Parameters.AddWithValue("$SourceFillMusicPlaylistID", SourceFillMusicPlaylistID)
                                    InsertCommand.Parameters.AddWithValue("$SortOrder", SortOrder)
                                    InsertCommand.ExecuteNonQuery()
                                End Using

                                SortOrder += 1
                            End If
                        Next

                        Transaction.Commit()

                    Catch
                        ' A failing rollback is swallowed so that the bare Throw below rethrows
                        ' the original error rather than the rollback's.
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

    End Sub

    ''' <summary>
    ''' Reads a show's active queue in play order, joined to the track details. An empty list is
    ''' returned for ShowID of zero or less.
    ''' </summary>
    Public Shared Function GetFillMusicLiveQueue(ShowID As Integer) As List(Of FillMusicPlaylistTrackSummary)

        Dim Tracks As New List(Of FillMusicPlaylistTrackSummary)

        If ShowID <= 0 Then
            Return Tracks
        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()

                ' The INNER JOIN together with t.IsActive = 1 drops queue rows whose track is
                ' missing or inactive. Sorting falls back to the queue row ID when two rows share
                ' a SortOrder.
                Command.CommandText =
                    "SELECT lq.FillMusicLiveQueueID, " &
                    "lq.ShowID, " &
                    "lq.FillMusicTrackID, " &
                    "lq.SourceFillMusicPlaylistID, " &
                    "lq.SortOrder, " &
                    "t.FilePath, t.FileName, t.Artist, t.Title, t.DurationSeconds " &
                    "FROM FillMusicLiveQueue lq " &
                    "INNER JOIN FillMusicTracks t " &
                    "ON t.FillMusicTrackID = lq.FillMusicTrackID " &
                    "WHERE lq.ShowID = $ShowID " &
                    "AND lq.IsActive = 1 " &
                    "AND t.IsActive = 1 " &
                    "ORDER BY lq.SortOrder, lq.FillMusicLiveQueueID;"

                Command.Parameters.AddWithValue("$ShowID", ShowID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        ' Queue rows are returned in the playlist-track shape.
                        ' FillMusicPlaylistTrackID holds the queue row ID, and FillMusicPlaylistID
                        ' holds the source playlist ID.
                        Dim Track As New FillMusicPlaylistTrackSummary With {
                            .FillMusicPlaylistTrackID = Convert.ToInt32(Reader("FillMusicLiveQueueID")),
                            .FillMusicPlaylistID = Convert.ToInt32(Reader("SourceFillMusicPlaylistID")),
                            .FillMusicTrackID = Convert.ToInt32(Reader("FillMusicTrackID")),
                            .SortOrder = Convert.ToInt32(Reader("SortOrder")),
                            .FilePath = Reader("FilePath").ToString(),
                            .FileName = Reader("FileName").ToString(),
                            .Artist = Reader("Artist").ToString(),
                            .Title = Reader("Title").ToString(),
                            .DurationSeconds = Convert.ToInt32(Reader("DurationSeconds"))
                        }

                        Tracks.Add(Track)
                    End While
                End Using

            End Using
        End Using

        Return Tracks

    End Function

    ''' <summary>
    ''' Returns the source playlist ID of the first active queue row that has one, in queue order,
    ''' or 0 when the show is invalid or no row has a positive source. After SaveFillMusicLiveQueue
    ''' this is the ID passed at that save.
    ''' </summary>
    Public Shared Function GetFillMusicLiveQueueSourcePlaylistID(ShowID As Integer) As Integer

        If ShowID <= 0 Then
            Return 0
        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()

                Command.CommandText =
                    "SELECT SourceFillMusicPlaylistID " &
                    "FROM FillMusicLiveQueue " &
                    "WHERE ShowID = $ShowID " &
                    "AND IsActive = 1 " &
                    "AND SourceFillMusicPlaylistID > 0 " &
                    "ORDER BY SortOrder, FillMusicLiveQueueID " &
                    "LIMIT 1;"

                Command.Parameters.AddWithValue("$ShowID", ShowID)

                Dim Result As Object = Command.ExecuteScalar()

                ' ExecuteScalar returns Nothing when there is no row, and DBNull when the column
                ' is NULL. Both cases map to 0.
                If Result Is Nothing OrElse Result Is DBNull.Value Then
                    Return 0
                End If

                Return Convert.ToInt32(Result)

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Returns the name of an active playlist, or "" when the ID is zero or less, the playlist is
    ''' inactive or missing, or the name is NULL.
    ''' </summary>
    Public Shared Function GetFillMusicPlaylistNameByID(FillMusicPlaylistID As Integer) As String

        If FillMusicPlaylistID <= 0 Then
            Return ""
        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()

                Command.CommandText =
                    "SELECT PlaylistName " &
                    "FROM FillMusicPlaylists " &
                    "WHERE FillMusicPlaylistID = $FillMusicPlaylistID " &
                    "AND IsActive = 1 " &
                    "LIMIT 1;"

                Command.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)

                Dim Result As Object = Command.ExecuteScalar()

                If Result Is Nothing OrElse Result Is DBNull.Value Then
                    Return ""
                End If

                Return Result.ToString()

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Creates the AudienceMessages table inside the caller's transaction. It is skipped when the
    ''' table already exists.
    ''' </summary>
    Private Shared Sub CreateAudienceMessagesTable(Connection As SqliteConnection,
                                                   Transaction As SqliteTransaction)

        Dim CommandText As String =
            "CREATE TABLE IF NOT EXISTS AudienceMessages (" &
            "AudienceMessageID INTEGER PRIMARY KEY AUTOINCREMENT, " &
            "MessageText TEXT NOT NULL, " &
            "SortOrder INTEGER NOT NULL DEFAULT 0, " &
            "IsActive INTEGER NOT NULL DEFAULT 1, " &
            "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP);"

        ExecuteNonQuery(Connection, Transaction, CommandText)

    End Sub

    ''' <summary>
    ''' Opens a new connection for each call, and the caller owns it and must dispose it. SQLite's
    ''' foreign_keys setting applies per connection and is off by default, so it is switched on here
    ''' every time.
    ''' </summary>
    Public Shared Function GetConnection() As SqliteConnection

        ' The folder must exist before Open, because SQLite can create the database file but not a
        ' missing directory.
        CreateDatabaseFolder()

        Dim Connection As New SqliteConnection(ConnectionString)

        Connection.Open()
        EnableForeignKeys(Connection)

        Return Connection

    End Function

    Private Shared Sub CreateDatabaseFolder()

        If Not IO.Directory.Exists(DatabaseFolder) Then
            IO.Directory.CreateDirectory(DatabaseFolder)
        End If

    End Sub

    ''' <summary>
    ''' Deletes every PerformanceHistory row for this singer and exact track, then updates the
    ''' singer's song preference. Returns the number of history rows deleted.
    ''' </summary>
    Public Shared Function RemoveSingerRepertoireTrackVersion(SingerID As Integer,
                                                              TrackID As Integer) As Integer

        ' Invalid IDs are rejected with ArgumentException before the write gate is taken.
        If SingerID <= 0 Then

            Throw New ArgumentException("The selected singer is missing.")

        End If

        If TrackID <= 0 Then

            Throw New ArgumentException("The selected song version is missing.")

        End If

        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    Try

                        '' Remove the exact selected performance record/version from the singer's repertoire history.
                        Dim DeletedPerformanceCount As Integer = 0

                        Using Command As SqliteCommand = Connection.CreateCommand()

                            Command.Transaction = Transaction
                            Command.CommandText =
                                    "DELETE FROM PerformanceHistory " &
                                    "WHERE SingerID = $SingerID " &
                                    "AND TrackID = $TrackID;"

                            Command.Parameters.AddWithValue("$SingerID", SingerID)
                            Command.Parameters.AddWithValue("$TrackID", TrackID)

                            ' ExecuteNonQuery returns the number of rows deleted. Several
                            ' performances of the same version all go, so the result can be
                            ' greater than 1.
                            DeletedPerformanceCount = Command.ExecuteNonQuery()

                        End Using

                        ' Throwing here sends control to the Catch below, which rolls back. A call
                        ' that deletes nothing therefore changes nothing.
                        If DeletedPerformanceCount = 0 Then

                            Throw New InvalidOperationException(
                                    "No matching repertoire history was found for this singer and song version.")

                        End If

                        '' If no other version of the same artist/title remains, remove the preference; otherwise clear it if it pointed at this version.
                        Dim MatchingTitleCount As Integer = 0

                        Using Command As SqliteCommand = Connection.CreateCommand()

                            Command.Transaction = Transaction
                            ' Counts the singer's remaining history rows, after the delete, for
                            ' any track with the same normalised artist and title as the removed
                            ' track. The selected track is joined a second time only to supply
                            ' those two values.
                            Command.CommandText =
                                    "SELECT COUNT(*) " &
                                    "FROM PerformanceHistory " &
                                    "INNER JOIN Tracks AS HistoryTrack " &
                                    "ON HistoryTrack.TrackID = PerformanceHistory.TrackID " &
                                    "INNER JOIN Tracks AS SelectedTrack " &
                                    "ON SelectedTrack.TrackID = $TrackID " &
                                    "WHERE PerformanceHistory.SingerID = $SingerID " &
                                    "AND HistoryTrack.NormalisedArtist = SelectedTrack.NormalisedArtist " &
                                    "AND HistoryTrack.NormalisedTitle = SelectedTrack.NormalisedTitle;"

                            Command.Parameters.AddWithValue("$SingerID", SingerID)
                            Command.Parameters.AddWithValue("$TrackID", TrackID)

                            MatchingTitleCount = Convert.ToInt32(Command.ExecuteScalar())

                        End Using

                        ' For example, a history of tracks 12 and 15 that share a normalised
                        ' artist and title gives a count of 1 after removing 12. The preference is
                        ' kept. If 12 was the only one, the count is 0 and the preference row is
                        ' deleted.
                        If MatchingTitleCount = 0 Then

                            Using Command As SqliteCommand = Connection.CreateCommand()

                                Command.Transaction = Transaction
                                ' The subqueries read the normalised artist and title of the
                                ' removed track. If that track row is missing they yield NULL, and
                                ' the comparisons match no preference.
                                Command.CommandText =
                                        "DELETE FROM SingerSongPreferences " &
                                        "WHERE SingerID = $SingerID " &
                                        "AND NormalisedArtist = " &
                                        "(SELECT NormalisedArtist FROM Tracks WHERE TrackID = $TrackID) " &
                                        "AND NormalisedTitle = " &
                                        "(SELECT NormalisedTitle FROM Tracks WHERE TrackID = $TrackID);"

                                Command.Parameters.AddWithValue("$SingerID", SingerID)
                                Command.Parameters.AddWithValue("$TrackID", TrackID)

                                Command.ExecuteNonQuery()

                            End Using

                        Else

                            Using Command As SqliteCommand = Connection.CreateCommand()

                                Command.Transaction = Transaction
                                ' Other versions remain, so only a preference that points at the
                                ' removed version has its PreferredTrackID cleared. The preference
                                ' itself stays.
                                Command.CommandText =
                                        "UPDATE SingerSongPreferences " &
                                        "SET PreferredTrackID = NULL, " &
                                        "LastUpdated = CURRENT_TIMESTAMP " &
                                        "WHERE SingerID = $SingerID " &
                                        "AND PreferredTrackID = $TrackID;"

                                Command.Parameters.AddWithValue("$SingerID", SingerID)
                                Command.Parameters.AddWithValue("$TrackID", TrackID)

                                Command.ExecuteNonQuery()

                            End Using

                        End If

                        ' The delete and the preference change are committed together, so the
                        ' preference never disagrees with the remaining history.
                        Transaction.Commit()

                        Return DeletedPerformanceCount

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

    End Function

    ''' <summary>
    ''' Runs on each newly opened connection from GetConnection, because the foreign key setting
    ''' does not carry over between connections.
    ''' </summary>
    Private Shared Sub EnableForeignKeys(Connection As SqliteConnection)

        Using Command As SqliteCommand = Connection.CreateCommand()

            Command.CommandText = "PRAGMA foreign_keys = ON;"
            Command.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Unlike foreign_keys, journal_mode WAL is stored in the database file and stays in effect for
    ''' later connections.
    ''' </summary>
    Private Shared Sub EnableWriteAheadLogging(Connection As SqliteConnection)

        Using Command As SqliteCommand = Connection.CreateCommand()

            Command.CommandText = "PRAGMA journal_mode = WAL;"
            Command.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Creates the Libraries table inside the caller's transaction if it does not already exist.
    ''' </summary>
    Private Shared Sub CreateLibrariesTable(Connection As SqliteConnection,
                                            Transaction As SqliteTransaction)

        Dim CommandText As String =
            "CREATE TABLE IF NOT EXISTS Libraries (" &
            "LibraryID INTEGER PRIMARY KEY AUTOINCREMENT, " &
            "LibraryKey TEXT NOT NULL, " &
            "LibraryName TEXT NOT NULL DEFAULT '', " &
            "ExpectedTrackCount INTEGER NOT NULL DEFAULT 0, " &
            "ExpectedFingerprint TEXT NOT NULL DEFAULT '', " &
            "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "LastScanned TEXT NULL);"

        ExecuteNonQuery(Connection, Transaction, CommandText)

    End Sub

    ''' <summary>
    ''' Adds ExpectedTrackCount and ExpectedFingerprint to a Libraries table that lacks them. SQLite
    ''' only allows ADD COLUMN with NOT NULL when a non-null default is given, which is why both
    ''' definitions include one.
    ''' </summary>
    Private Shared Sub EnsureLibrariesColumns(Connection As SqliteConnection,
                                              Transaction As SqliteTransaction)

        EnsureColumnExists(Connection,
                           Transaction,
                           "Libraries",
                           "ExpectedTrackCount",
                           "INTEGER NOT NULL DEFAULT 0")

        EnsureColumnExists(Connection,
                           Transaction,
                           "Libraries",
                           "ExpectedFingerprint",
                           "TEXT NOT NULL DEFAULT ''")

    End Sub

    Private Shared Sub EnsureColumnExists(Connection As SqliteConnection,
                                          Transaction As SqliteTransaction,
                                          TableName As String,
                                          ColumnName As String,
                                          ColumnDefinition As String)

        Dim ColumnExists As Boolean = False

        Using Command As SqliteCommand = Connection.CreateCommand()

            Command.Transaction = Transaction
            ' Table and column names cannot be bound as parameters, so TableName, ColumnName and
            ' ColumnDefinition are spliced into the SQL text. Callers pass fixed literals.
            Command.CommandText = "PRAGMA table_info(" & TableName & ");"

            Using Reader As SqliteDataReader = Command.ExecuteReader()

                While Reader.Read()
                    ' Field 1 of each table_info row is the column name. The match ignores case,
                    ' as SQLite does for identifiers.
                    If String.Equals(Reader.GetString(1),
                                     ColumnName,
                                     StringComparison.OrdinalIgnoreCase) Then

                        ColumnExists = True
                        Exit While

                    End If
                End While

            End Using

        End Using

        If Not ColumnExists Then

            ExecuteNonQuery(Connection,
                            Transaction,
                            "ALTER TABLE " & TableName & " ADD COLUMN " & ColumnName & " " & ColumnDefinition & ";")

        End If

    End Sub

    ''' <summary>
    ''' Records the result of a library scan in one transaction. It upserts the library row, upserts
    ''' each relative folder, and sets the ActiveLibraryKey and ActiveDriveRoot settings to this
    ''' library.
    ''' </summary>
    Public Shared Sub SaveLibraryScanSummary(MarkerInfo As LibraryMarkerHelper.LibraryMarkerInfo)

        If MarkerInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(MarkerInfo))
        End If

        If String.IsNullOrWhiteSpace(MarkerInfo.LibraryKey) Then
            Throw New InvalidOperationException("The library marker does not contain a LibraryKey.")
        End If

        ' A blank scan time is filled with the current UTC time in round-trip "O" format. This
        ' changes the caller's MarkerInfo, and the same value is stored on the library and on
        ' every folder.
        If String.IsNullOrWhiteSpace(MarkerInfo.LastScannedUtc) Then
            MarkerInfo.LastScannedUtc = DateTime.UtcNow.ToString("O", Globalization.CultureInfo.InvariantCulture)
        End If

        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()

                    Using Command As SqliteCommand = Connection.CreateCommand()

                        Command.Transaction = Transaction
                        ' ON CONFLICT(LibraryKey) needs a unique index or constraint on
                        ' LibraryKey. With one in place, rescanning the same key updates the
                        ' counts, fingerprint and time instead of adding a second row.
                        Command.CommandText =
                            "INSERT INTO Libraries " &
                            "(LibraryKey, ExpectedTrackCount, ExpectedFingerprint, LastScanned) " &
                            "VALUES " &
                            "($LibraryKey, $ExpectedTrackCount, $ExpectedFingerprint, $LastScanned) " &
                            "ON CONFLICT(LibraryKey) DO UPDATE SET " &
                            "ExpectedTrackCount = excluded.ExpectedTrackCount, " &
                            "ExpectedFingerprint = excluded.ExpectedFingerprint, " &
                            "LastScanned = excluded.LastScanned;"

                        Command.Parameters.AddWithValue("$LibraryKey", MarkerInfo.LibraryKey)
                        Command.Parameters.AddWithValue("$ExpectedTrackCount", MarkerInfo.TrackCount)
                        Command.Parameters.AddWithValue("$ExpectedFingerprint", MarkerInfo.ContentFingerprint)
                        Command.Parameters.AddWithValue("$LastScanned", MarkerInfo.LastScannedUtc)

                        Command.ExecuteNonQuery()

                    End Using

                    ' The ID is read back after the upsert, on the same transaction, so it covers
                    ' both a new row and an existing one.
                    Dim LibraryID As Integer = GetLibraryID(Connection,
                                                            Transaction,
                                                            MarkerInfo.LibraryKey)

                    ' Listed folders are inserted or reactivated. Folders stored earlier but
                    ' missing from this list are not touched.
                    For FolderIndex As Integer = 0 To MarkerInfo.RelativeFolders.Count - 1
                        SaveLibraryFolder(Connection,
                                          Transaction,
                                          LibraryID,
                                          MarkerInfo.RelativeFolders(FolderIndex),
                                          MarkerInfo.LastScannedUtc)
                    Next

                    SaveSetting(Connection,
                                Transaction,
                                "ActiveLibraryKey",
                                MarkerInfo.LibraryKey)

                    SaveSetting(Connection,
                                Transaction,
                                "ActiveDriveRoot",
                                MarkerInfo.DriveRoot)

                    ' No Commit is reached if any step throws, so nothing from this scan is kept.
                    Transaction.Commit()

                End Using
            End Using

        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the LibraryID for a key, using the caller's transaction so it sees uncommitted rows
    ''' from the same scan.
    ''' </summary>
    Private Shared Function GetLibraryID(Connection As SqliteConnection,
                                         Transaction As SqliteTransaction,
                                         LibraryKey As String) As Integer

        Using Command As SqliteCommand = Connection.CreateCommand()

            Command.Transaction = Transaction
            Command.CommandText = "SELECT LibraryID FROM Libraries WHERE LibraryKey = $LibraryKey;"
            Command.Parameters.AddWithValue("$LibraryKey", LibraryKey)

            Return Convert.ToInt32(Command.ExecuteScalar())

        End Using

    End Function

    ''' <summary>
    ''' Upserts one folder of a library. A folder that already exists for this library is set active
    ''' again and gets the new scan time.
    ''' </summary>
    Private Shared Sub SaveLibraryFolder(Connection As SqliteConnection,
                                         Transaction As SqliteTransaction,
                                         LibraryID As Integer,
                                         RelativeFolderPath As String,
                                         LastScannedUtc As String)

        Using Command As SqliteCommand = Connection.CreateCommand()

            Command.Transaction = Transaction
            ' ON CONFLICT(LibraryID, RelativeFolderPath) depends on a uniqueness rule over that
            ' pair of columns in LibraryFolders.
            Command.CommandText =
                "INSERT INTO LibraryFolders " &
                "(LibraryID, RelativeFolderPath, IsActive, LastScanned) " &
                "VALUES ($LibraryID, $RelativeFolderPath, 1, $LastScanned) " &
                "ON CONFLICT(LibraryID, RelativeFolderPath) DO UPDATE SET " &
                "IsActive = 1, LastScanned = excluded.LastScanned;"

            Command.Parameters.AddWithValue("$LibraryID", LibraryID)
            Command.Parameters.AddWithValue("$RelativeFolderPath", RelativeFolderPath)
            Command.Parameters.AddWithValue("$LastScanned", LastScannedUtc)

            Command.ExecuteNonQuery()

        End Using

    End Sub

    Public Shared Function GetOnlineRequestsApiBaseUrl() As String

        ' GetSettingValue returns "" rather than Nothing when the setting is missing, so Trim is
        ' always called on a string.
        Return GetSettingValue("OnlineRequestsApiBaseUrl").Trim()

    End Function

    Public Shared Sub SaveOnlineRequestsApiBaseUrl(ApiBaseUrl As String)

        ' Nothing becomes "", and the value is trimmed before saving, so an empty input stores an
        ' empty setting instead of failing.
        Dim SafeApiBaseUrl As String = (ApiBaseUrl + "").Trim()

        SaveSettingValue("OnlineRequestsApiBaseUrl",
                         SafeApiBaseUrl)

    End Sub

    Public Shared Function GetOnlineRequestsApiKey() As String

        ' Trimmed in the same way as the base URL. A missing setting comes back as "".
        Return GetSettingValue("OnlineRequestsApiKey").Trim()

    End Function

    Public Shared Sub SaveOnlineRequestsApiKey(ApiKey As String)

        ' Nothing becomes "", and the value is trimmed, so a key pasted with stray spaces is
        ' stored without them.
        Dim SafeApiKey As String = (ApiKey + "").Trim()

        SaveSettingValue("OnlineRequestsApiKey",
                         SafeApiKey)

    End Sub

    ''' <summary>
    ''' Returns the venue's trimmed online request code. Returns "" for an ID of zero or less, a
    ''' missing venue or a NULL code.
    ''' </summary>
    Public Shared Function GetVenueOnlineRequestCode(VenueID As Integer) As String

        If VenueID <= 0 Then
            Return ""
        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()

                Command.CommandText =
                    "SELECT OnlineRequestVenueCode " &
                    "FROM Venues " &
                    "WHERE VenueID = $VenueID " &
                    "LIMIT 1;"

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
    ''' Stores a trimmed venue code. Nothing is saved as "", and an ID of zero or less throws before
    ''' the write gate is taken.
    ''' </summary>
    Public Shared Sub SaveVenueOnlineRequestCode(VenueID As Integer,
                                                 OnlineRequestVenueCode As String)

        If VenueID <= 0 Then
            Throw New ArgumentException("The selected venue is missing.")
        End If

        Dim SafeVenueCode As String = (OnlineRequestVenueCode + "").Trim()

        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Command As SqliteCommand = Connection.CreateCommand()
                    ' This is a single UPDATE without a transaction. When no venue has the ID it
                    ' changes zero rows and raises no error.
                    Command.CommandText =
                        "UPDATE Venues " &
                        "SET OnlineRequestVenueCode = $OnlineRequestVenueCode " &
                        "WHERE VenueID = $VenueID;"

                    Command.Parameters.AddWithValue("$VenueID", VenueID)
                    Command.Parameters.AddWithValue("$OnlineRequestVenueCode", SafeVenueCode)

                    Command.ExecuteNonQuery()
                End Using
            End Using

        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

    ''' <summary>
    ''' Reads one setting without the write gate. Returns "" for a blank name, a missing row or a
    ''' NULL value, and does not trim the result.
    ''' </summary>
    Public Shared Function GetSettingValue(SettingName As String) As String

        If String.IsNullOrWhiteSpace(SettingName) Then
            Return ""
        End If

        Using Connection As SqliteConnection = GetConnection()

            Using Command As SqliteCommand = Connection.CreateCommand()

                Command.CommandText = "SELECT SettingValue FROM Settings WHERE SettingName = $SettingName;"
                Command.Parameters.AddWithValue("$SettingName", SettingName)

                Dim Result As Object = Command.ExecuteScalar()

                If Result Is Nothing OrElse Result Is DBNull.Value Then
                    Return ""
                End If

                Return Result.ToString()

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Creates a minimal Settings table, keyed by SettingName, on a connection without a
    ''' transaction. A read of Settings then finds a table instead of raising an error.
    ''' </summary>
    Private Shared Sub EnsureSettingsTableExistsForSafeRead(Connection As SqliteConnection)

        Using Command As SqliteCommand = Connection.CreateCommand()

            Command.CommandText =
                "CREATE TABLE IF NOT EXISTS Settings (SettingName TEXT PRIMARY KEY, SettingValue TEXT NOT NULL DEFAULT '');"
            Command.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Sets the active library key and drive root together in one transaction, and optionally the
    ''' folder path. Blank key or root values throw before the gate is taken.
    ''' </summary>
    Public Shared Sub SaveActiveLibrarySelection(LibraryKey As String,
                                                 DriveRoot As String,
                                                 Optional LibraryFolder As String = Nothing)

        If String.IsNullOrWhiteSpace(LibraryKey) Then
            Throw New ArgumentException("The active library key is missing.")
        End If

        If String.IsNullOrWhiteSpace(DriveRoot) Then
            Throw New ArgumentException("The active drive root is missing.")
        End If

        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    SaveSetting(Connection, Transaction, "ActiveLibraryKey", LibraryKey)
                    SaveSetting(Connection, Transaction, "ActiveDriveRoot", DriveRoot)

                    ' Passing Nothing leaves the stored ActiveLibraryFolderPath as it was. An
                    ' empty string overwrites it with "".
                    If LibraryFolder IsNot Nothing Then
                        SaveSetting(Connection, Transaction, "ActiveLibraryFolderPath", LibraryFolder)
                    End If

                    Transaction.Commit()
                End Using
            End Using

        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

    ''' <summary>
    ''' Public entry point that holds the write gate around SaveSettingValueCore, and releases it in
    ''' Finally even when the core throws on a blank name.
    ''' </summary>
    Public Shared Sub SaveSettingValue(SettingName As String,
                                       SettingValue As String)

        EnterDatabaseWriteGate("")

        Try
            SaveSettingValueCore(SettingName, SettingValue)

        Finally
            ExitDatabaseWriteGate()
        End Try

    End Sub

    ''' <summary>
    ''' Writes one setting in its own transaction. Callers must already hold the write gate, as
    ''' SaveSettingValue does.
    ''' </summary>
    Private Shared Sub SaveSettingValueCore(SettingName As String,
                                            SettingValue As String)

        If String.IsNullOrWhiteSpace(SettingName) Then

            Throw New ArgumentException("The setting name is missing.")

        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Transaction As SqliteTransaction = Connection.BeginTransaction()

                SaveSetting(Connection,
                            Transaction,
                            SettingName,
                            SettingValue + "")

                Transaction.Commit()

            End Using
        End Using

    End Sub

End Class

Option Strict On
Option Explicit On

Imports System.Text
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Searches local singer records.
    ''' Singers known at the supplied venue are ranked first, then those who have sung the selected song there,
    ''' then by how closely the name matches the search text.
    ''' </summary>
    Public Shared Function SearchSingersForVenue(SearchText As String, VenueID As Integer, SelectedTrackID As Integer, MaximumResults As Integer) As List(Of SingerSearchResult)
        Dim Singers As New List(Of SingerSearchResult)

        ' A zero or negative limit falls back to 100 rows rather than returning nothing or being
        ' passed to LIMIT unchanged.
        If MaximumResults <= 0 Then MaximumResults = 100

        ' The text is trimmed and upper-cased with the ASCII helper so it lines up with SQLite's
        ' built-in UPPER on DisplayName, which changes only ASCII letters. Null input becomes
        ' empty, which the WHERE clause treats as match-all. For "ann" the bound values become
        ' ANN, %ANN% and ANN%.
        Dim CleanSearchText As String = ToAsciiUpper(If(SearchText, "").Trim())

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' Rows come back in tiers. Singers with a SingerVenues row for this venue come
                ' first, then those whose history at this venue has a track with the selected
                ' track's normalised artist and title. Next comes exact name (0), prefix (1) or
                ' other (2), then normalised name, most recent LastUsed, and SingerID as the final
                ' tie-break. Searching ANN, a venue regular named JOANNE still ranks above a
                ' non-regular named ANN. If SelectedTrackID matches no track, the subqueries yield
                ' NULL and SangThisSongRank is 0 for everyone.
                Command.CommandText =
                    "SELECT " &
                    "    Singers.SingerID, " &
                    "    Singers.DisplayName, " &
                    "    CASE WHEN SingerVenues.SingerVenueID IS NULL THEN 'Other venue' ELSE 'This venue' END AS VenueMatch, " &
                    "    COALESCE(SingerVenues.TimesUsed, 0), " &
                    "    COALESCE(SingerVenues.LastUsed, Singers.LastUsed, ''), " &
                    "    CASE WHEN EXISTS ( " &
                    "        SELECT 1 " &
                    "        FROM PerformanceHistory " &
                    "        INNER JOIN Tracks AS HistoryTracks ON HistoryTracks.TrackID = PerformanceHistory.TrackID " &
                    "        INNER JOIN Shows AS HistoryShows ON HistoryShows.ShowID = PerformanceHistory.ShowID " &
                    "        WHERE PerformanceHistory.SingerID = Singers.SingerID " &
                    "        AND HistoryShows.VenueID = $VenueID " &
                    "        AND HistoryTracks.NormalisedArtist = (SELECT NormalisedArtist FROM Tracks WHERE TrackID = $SelectedTrackID) " &
                    "        AND HistoryTracks.NormalisedTitle = (SELECT NormalisedTitle FROM Tracks WHERE TrackID = $SelectedTrackID) " &
                    "    ) THEN 1 ELSE 0 END AS SangThisSongRank, " &
                    "    COALESCE(Singers.Notes, '') " &
                    "FROM Singers " &
                    "LEFT JOIN SingerVenues ON SingerVenues.SingerID = Singers.SingerID AND SingerVenues.VenueID = $VenueID " &
                    "WHERE ($SearchText = '' OR UPPER(Singers.DisplayName) LIKE $ContainsSearchText) " &
                    "ORDER BY " &
                    "    CASE WHEN SingerVenues.SingerVenueID IS NULL THEN 1 ELSE 0 END, " &
                    "    SangThisSongRank DESC, " &
                    "    CASE WHEN UPPER(Singers.DisplayName) = $SearchText THEN 0 WHEN UPPER(Singers.DisplayName) LIKE $StartsWithSearchText THEN 1 ELSE 2 END, " &
                    "    Singers.NormalisedDisplayName, " &
                    "    COALESCE(SingerVenues.LastUsed, Singers.LastUsed, '') DESC, " &
                    "    Singers.SingerID " &
                    "LIMIT $MaximumResults;"

                Command.Parameters.AddWithValue("$VenueID", VenueID)
                Command.Parameters.AddWithValue("$SelectedTrackID", SelectedTrackID)
                Command.Parameters.AddWithValue("$SearchText", CleanSearchText)
                ' The contains pattern filters rows, while the starts-with pattern only affects
                ' ranking. With an empty search the filter is bypassed and every name ranks as
                ' exact or prefix, so ordering falls to the later keys.
                Command.Parameters.AddWithValue("$ContainsSearchText", "%" & CleanSearchText & "%")
                Command.Parameters.AddWithValue("$StartsWithSearchText", CleanSearchText & "%")
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Do While Reader.Read()
                        ' Columns are read by ordinal, so this mapping must follow the SELECT
                        ' list: ordinal 5 is SangThisSongRank and ordinal 6 is Notes, read out of
                        ' order here. The rank 1 or 0 becomes the display strings Yes or No.
                        Singers.Add(New SingerSearchResult() With {
                            .SingerID = Reader.GetInt32(0),
                            .DisplayName = Reader.GetString(1),
                            .VenueMatch = Reader.GetString(2),
                            .TimesUsedAtVenue = Reader.GetInt32(3),
                            .LastUsed = Reader.GetString(4),
                            .Notes = Reader.GetString(6),
                            .SangThisSong = If(Reader.GetInt32(5) = 1, "Yes", "No")
                        })
                    Loop
                End Using
            End Using
        End Using

        Return Singers
    End Function

    ''' <summary>
    ''' Finds a current singer placeholder for the supplied singer.
    ''' </summary>
    Public Shared Function FindActiveSingerPlaceholderQueueEntry(ShowID As Integer, SingerID As Integer, SingerName As String) As QueueEntrySummary
        Dim CleanSingerName As String = If(SingerName, "").Trim()

        ' Nothing is returned without a show, or when there is neither a positive SingerID nor a
        ' non-blank name to match on.
        If ShowID <= 0 Then Return Nothing
        If SingerID <= 0 AndAlso String.IsNullOrWhiteSpace(CleanSingerName) Then Return Nothing

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' A positive SingerID matches on ID alone and the name is ignored; otherwise the
                ' trimmed name must equal SingerName exactly. Only placeholder rows still Waiting
                ' or Interrupted qualify, and when several do, the earliest by QueuePosition then
                ' QueueEntryID wins.
                Command.CommandText =
                    "SELECT QueueEntryID, TrackID, COALESCE(SingerID, 0), SingerName, KeyChange, TempoChange, Status, CallStatus, COALESCE(KeepSingerInQueue, 0) " &
                    "FROM QueueEntries " &
                    "WHERE ShowID = $ShowID " &
                    "AND COALESCE(IsSingerPlaceholder, 0) = 1 " &
                    "AND Status IN ('Waiting', 'Interrupted') " &
                    "AND (($SingerID > 0 AND COALESCE(SingerID, 0) = $SingerID) OR ($SingerID <= 0 AND SingerName = $SingerName)) " &
                    "ORDER BY QueuePosition, QueueEntryID " &
                    "LIMIT 1;"

                Command.Parameters.AddWithValue("$ShowID", ShowID)
                Command.Parameters.AddWithValue("$SingerID", SingerID)
                Command.Parameters.AddWithValue("$SingerName", CleanSingerName)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    ' No matching row yields Nothing rather than an empty summary, so callers test
                    ' the result for Nothing.
                    If Not Reader.Read() Then Return Nothing

                    ' Song, Artist, DiscCode and MediaType are fixed display values because a
                    ' placeholder row carries no song; KeepSingerInQueue turns the stored 0 or 1
                    ' into a Boolean.
                    Return New QueueEntrySummary() With {
                        .QueueEntryID = Reader.GetInt32(0),
                        .TrackID = Reader.GetInt32(1),
                        .SingerID = Reader.GetInt32(2),
                        .Singer = Reader.GetString(3),
                        .Song = "No song assigned",
                        .Artist = "",
                        .DiscCode = "",
                        .MediaType = "Placeholder",
                        .KeyChange = Reader.GetInt32(4),
                        .TempoChange = Reader.GetInt32(5),
                        .Status = Reader.GetString(6),
                        .CallStatus = Reader.GetString(7),
                        .IsSingerPlaceholder = True,
                        .KeepSingerInQueue = Reader.GetInt32(8) = 1
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same lookup, run on the caller's connection and transaction.
    ''' </summary>
    Private Shared Function FindActiveSingerPlaceholderQueueEntry(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer, SingerID As Integer, SingerName As String) As QueueEntrySummary
        ' Same guards and query as the public overload, but the command joins the caller's
        ' transaction, so it sees rows written earlier in that transaction and leaves the
        ' connection's lifetime to the caller.
        Dim CleanSingerName As String = If(SingerName, "").Trim()

        If ShowID <= 0 Then Return Nothing
        If SingerID <= 0 AndAlso String.IsNullOrWhiteSpace(CleanSingerName) Then Return Nothing

        Using Command As SqliteCommand = Connection.CreateCommand()
            ' The command must be enlisted in the open transaction, since Microsoft.Data.Sqlite
            ' refuses to run a command on a connection with a pending transaction unless it is
            ' assigned.
            Command.Transaction = Transaction
            Command.CommandText =
                "SELECT QueueEntryID, TrackID, COALESCE(SingerID, 0), SingerName, KeyChange, TempoChange, Status, CallStatus, COALESCE(KeepSingerInQueue, 0) " &
                "FROM QueueEntries " &
                "WHERE ShowID = $ShowID " &
                "AND COALESCE(IsSingerPlaceholder, 0) = 1 " &
                "AND Status IN ('Waiting', 'Interrupted') " &
                "AND (($SingerID > 0 AND COALESCE(SingerID, 0) = $SingerID) OR ($SingerID <= 0 AND SingerName = $SingerName)) " &
                "ORDER BY QueuePosition, QueueEntryID " &
                "LIMIT 1;"

            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Command.Parameters.AddWithValue("$SingerID", SingerID)
            Command.Parameters.AddWithValue("$SingerName", CleanSingerName)

            Using Reader As SqliteDataReader = Command.ExecuteReader()
                If Not Reader.Read() Then Return Nothing

                Return New QueueEntrySummary() With {
                    .QueueEntryID = Reader.GetInt32(0),
                    .TrackID = Reader.GetInt32(1),
                    .SingerID = Reader.GetInt32(2),
                    .Singer = Reader.GetString(3),
                    .Song = "No song assigned",
                    .Artist = "",
                    .DiscCode = "",
                    .MediaType = "Placeholder",
                    .KeyChange = Reader.GetInt32(4),
                    .TempoChange = Reader.GetInt32(5),
                    .Status = Reader.GetString(6),
                    .CallStatus = Reader.GetString(7),
                    .IsSingerPlaceholder = True,
                    .KeepSingerInQueue = Reader.GetInt32(8) = 1
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Packs a routing decision with the affected queue entry and, when a song went onto a singer's
    ''' list, the add details; that last value stays Nothing otherwise.
    ''' </summary>
    Private Shared Function CreateSingerQueueAddPolicyResult(Action As SingerQueueAddPolicyAction, QueueEntryID As Integer, Optional SingerQueueSongAddResult As SingerQueueSongAddResult = Nothing) As SingerQueueAddPolicyResult
        Return New SingerQueueAddPolicyResult() With {
            .Action = Action,
            .QueueEntryID = QueueEntryID,
            .SingerQueueSongAddResult = SingerQueueSongAddResult
        }
    End Function

    ''' <summary>
    ''' Neutral result with action None and queue entry 0, for cases where no singer-queue routing
    ''' applies.
    ''' </summary>
    Private Shared Function CreateNoSingerQueueAddPolicyResult() As SingerQueueAddPolicyResult
        Return CreateSingerQueueAddPolicyResult(SingerQueueAddPolicyAction.None, 0)
    End Function

    ''' <summary>
    ''' Wraps a queue entry ID into a QueueAddResult; without a routing result the singer-queue
    ''' fields keep their defaults.
    ''' </summary>
    Private Shared Function CreateQueueAddResult(QueueEntryID As Integer, Optional RouteResult As SingerQueueAddPolicyResult = Nothing) As QueueAddResult
        Dim AddResult As New QueueAddResult() With {.QueueEntryID = QueueEntryID}

        If RouteResult IsNot Nothing Then
            ' AddedToSingerQueue is true only for the AddToSingerQueue action; any other action,
            ' None included, leaves it false while still copying whatever add details the route
            ' carried.
            AddResult.AddedToSingerQueue = RouteResult.Action = SingerQueueAddPolicyAction.AddToSingerQueue
            AddResult.SingerQueueSongAddResult = RouteResult.SingerQueueSongAddResult
        End If

        Return AddResult
    End Function

    Public Shared Function GetSingerQueueSongs(QueueEntryID As Integer) As List(Of SingerQueueSongSummary)
        Dim SingerQueueSongs As New List(Of SingerQueueSongSummary)
        ' Non-positive IDs return an empty list without opening a connection.
        If QueueEntryID <= 0 Then Return SingerQueueSongs

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' Media type is chosen in order. It is Zip if any available location is ZIP or
                ' ZIPMP3G, then MP4 if the track or any available location is MP4, else the
                ' track's own type, or MP3G when that is null. A track stored as MP3G with an
                ' available ZIP location therefore shows as Zip. The inner join drops songs whose
                ' track row no longer exists, and ordering by position then ID keeps ties stable.
                Command.CommandText =
                    "SELECT " &
                    "    SingerQueueSongs.SingerQueueSongID, " &
                    "    SingerQueueSongs.QueueEntryID, " &
                    "    SingerQueueSongs.TrackID, " &
                    "    SingerQueueSongs.QueuePosition, " &
                    "    COALESCE(Tracks.DiscCode, ''), " &
                    "    CASE " &
                    "        WHEN EXISTS (SELECT 1 FROM TrackLocations ZipLocations WHERE ZipLocations.TrackID = Tracks.TrackID AND ZipLocations.IsAvailable = 1 AND UPPER(COALESCE(ZipLocations.MediaType, '')) IN ('ZIP', 'ZIPMP3G')) THEN 'Zip' " &
                    "        WHEN UPPER(COALESCE(Tracks.MediaType, '')) = 'MP4' OR EXISTS (SELECT 1 FROM TrackLocations Mp4Locations WHERE Mp4Locations.TrackID = Tracks.TrackID AND Mp4Locations.IsAvailable = 1 AND UPPER(COALESCE(Mp4Locations.MediaType, '')) = 'MP4') THEN 'MP4' " &
                    "        ELSE COALESCE(Tracks.MediaType, 'MP3G') " &
                    "    END, " &
                    "    COALESCE(Tracks.Artist, ''), " &
                    "    COALESCE(Tracks.Title, ''), " &
                    "    SingerQueueSongs.KeyChange, " &
                    "    SingerQueueSongs.TempoChange " &
                    "FROM SingerQueueSongs " &
                    "INNER JOIN Tracks ON Tracks.TrackID = SingerQueueSongs.TrackID " &
                    "WHERE SingerQueueSongs.QueueEntryID = $QueueEntryID " &
                    "ORDER BY SingerQueueSongs.QueuePosition, SingerQueueSongs.SingerQueueSongID;"

                Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Do While Reader.Read()
                        SingerQueueSongs.Add(New SingerQueueSongSummary() With {
                            .SingerQueueSongID = Reader.GetInt32(0),
                            .QueueEntryID = Reader.GetInt32(1),
                            .TrackID = Reader.GetInt32(2),
                            .QueuePosition = Reader.GetInt32(3),
                            .DiscCode = Reader.GetString(4),
                            .MediaType = Reader.GetString(5),
                            .Artist = Reader.GetString(6),
                            .Title = Reader.GetString(7),
                            .KeyChange = Reader.GetInt32(8),
                            .TempoChange = Reader.GetInt32(9)
                        })
                    Loop
                End Using
            End Using
        End Using

        Return SingerQueueSongs
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the transactional overload with no transaction;
    ''' non-positive IDs return 0 before any connection is opened.
    ''' </summary>
    Public Shared Function GetSingerQueueSongCount(QueueEntryID As Integer) As Integer
        If QueueEntryID <= 0 Then Return 0

        Using Connection As SqliteConnection = GetConnection()
            Return GetSingerQueueSongCount(Connection, Nothing, QueueEntryID)
        End Using
    End Function

    Private Shared Function GetSingerQueueSongCount(Connection As SqliteConnection, Transaction As SqliteTransaction, QueueEntryID As Integer) As Integer
        If QueueEntryID <= 0 Then Return 0

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT COUNT(*) FROM SingerQueueSongs WHERE QueueEntryID = $QueueEntryID;"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            ' COUNT(*) always yields one row, so the scalar is never null and converts directly.
            Return Convert.ToInt32(Command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Appends a song to the end of one singer's list and returns its new row ID and position;
    ''' running both commands in one transaction keeps the position read and the insert together.
    ''' </summary>
    Private Shared Function InsertSingerQueueSong(Connection As SqliteConnection, Transaction As SqliteTransaction, QueueEntryID As Integer, TrackID As Integer, KeyChange As Integer, TempoChange As Integer) As SingerQueueSongAddResult
        Dim NextQueuePosition As Integer = 0

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' The next position is the current maximum plus one, or 1 for an empty list; positions
            ' 1, 2 and 5 give 6, so gaps are not filled here.
            Command.CommandText = "SELECT COALESCE(MAX(QueuePosition), 0) + 1 FROM SingerQueueSongs WHERE QueueEntryID = $QueueEntryID;"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            NextQueuePosition = Convert.ToInt32(Command.ExecuteScalar())
        End Using

        Dim SingerQueueSongID As Integer
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' The trailing SELECT last_insert_rowid() is the batch's only result set, so
            ' ExecuteScalar returns the new SingerQueueSongID.
            Command.CommandText =
                "INSERT INTO SingerQueueSongs (QueueEntryID, TrackID, QueuePosition, KeyChange, TempoChange) " &
                "VALUES ($QueueEntryID, $TrackID, $QueuePosition, $KeyChange, $TempoChange); SELECT last_insert_rowid();"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            Command.Parameters.AddWithValue("$TrackID", TrackID)
            Command.Parameters.AddWithValue("$QueuePosition", NextQueuePosition)
            Command.Parameters.AddWithValue("$KeyChange", KeyChange)
            Command.Parameters.AddWithValue("$TempoChange", TempoChange)
            SingerQueueSongID = Convert.ToInt32(Command.ExecuteScalar())
        End Using

        Return New SingerQueueSongAddResult() With {
            .QueueEntryID = QueueEntryID,
            .SingerQueueSongID = SingerQueueSongID,
            .QueuePosition = NextQueuePosition
        }
    End Function

    ''' <summary>
    ''' Seeds SingerQueueSongs from the legacy one-song queue entry the first time a singer queue is managed.
    ''' Singer placeholders are intentionally excluded because they have no song to archive.
    ''' </summary>
    Private Shared Function EnsureSingerQueueSeededFromQueueEntry(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer, QueueEntryID As Integer) As Integer
        ' An already seeded list returns its count unchanged, which keeps repeated calls from
        ' adding the entry's song a second time.
        Dim ExistingCount As Integer = GetSingerQueueSongCount(Connection, Transaction, QueueEntryID)
        If ExistingCount > 0 Then Return ExistingCount

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' The entry must belong to the given show and be Waiting, Interrupted or Playing; any
            ' other entry returns 0.
            Command.CommandText =
                "SELECT TrackID, KeyChange, TempoChange, COALESCE(IsSingerPlaceholder, 0), COALESCE(KeepSingerInQueue, 0) " &
                "FROM QueueEntries " &
                "WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status IN ('Waiting', 'Interrupted', 'Playing') LIMIT 1;"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

            Using Reader As SqliteDataReader = Command.ExecuteReader()
                If Not Reader.Read() Then Return 0

                ' Seeding happens only when KeepSingerInQueue is 1, the entry is not a
                ' placeholder, and it has a positive TrackID; otherwise 0 is returned and nothing
                ' is written. The return value is the list's song count after the call.
                If Reader.GetInt32(4) <> 1 OrElse Reader.GetInt32(3) = 1 OrElse Reader.GetInt32(0) <= 0 Then Return 0

                ' The insert runs while this reader is still open, through the same connection and
                ' transaction; the list was empty, so the song lands at position 1.
                InsertSingerQueueSong(Connection, Transaction, QueueEntryID, Reader.GetInt32(0), Reader.GetInt32(1), Reader.GetInt32(2))
                Return 1
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rewrites positions as 1 to N in their current order, closing gaps: positions 1, 3 and 7
    ''' become 1, 2 and 3, and equal positions are split by SingerQueueSongID.
    ''' </summary>
    Private Shared Sub RenumberSingerQueueSongs(Connection As SqliteConnection, Transaction As SqliteTransaction, QueueEntryID As Integer)
        Dim SingerQueueSongIDs As New List(Of Integer)

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT SingerQueueSongID FROM SingerQueueSongs WHERE QueueEntryID = $QueueEntryID ORDER BY QueuePosition, SingerQueueSongID;"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

            ' IDs are buffered first so the reader is closed before the update loop writes to the
            ' same table.
            Using Reader As SqliteDataReader = Command.ExecuteReader()
                Do While Reader.Read()
                    SingerQueueSongIDs.Add(Reader.GetInt32(0))
                Loop
            End Using
        End Using

        For QueuePosition As Integer = 0 To SingerQueueSongIDs.Count - 1
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.Transaction = Transaction
                Command.CommandText = "UPDATE SingerQueueSongs SET QueuePosition = $QueuePosition WHERE SingerQueueSongID = $SingerQueueSongID;"
                Command.Parameters.AddWithValue("$QueuePosition", QueuePosition + 1)
                Command.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongIDs(QueuePosition))
                Command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Shared Sub CreateLocalSchemaMigrationsTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        ' IF NOT EXISTS lets this run on every open without error. MigrationCode is the primary
        ' key, so each code is stored once; AppliedAt defaults to the current UTC time from
        ' datetime('now') and ApplicationVersion to an empty string.
        ExecuteNonQuery(Connection, Transaction,
            "CREATE TABLE IF NOT EXISTS LocalSchemaMigrations (" &
            "MigrationCode TEXT PRIMARY KEY, " &
            "AppliedAt TEXT NOT NULL DEFAULT (datetime('now')), " &
            "ApplicationVersion TEXT NOT NULL DEFAULT '');")
    End Sub

    Private Shared Sub RecordLocalSchemaMigration(Connection As SqliteConnection, Transaction As SqliteTransaction, MigrationCode As String)
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' INSERT OR IGNORE keeps the first row for a code, so re-recording an applied
            ' migration leaves its original time and application version untouched.
            Command.CommandText =
                "INSERT OR IGNORE INTO LocalSchemaMigrations (MigrationCode, ApplicationVersion) " &
                "VALUES ($MigrationCode, $ApplicationVersion);"
            Command.Parameters.AddWithValue("$MigrationCode", MigrationCode)
            Command.Parameters.AddWithValue("$ApplicationVersion", KaraPlayerDiagnosticsHelper.DisplayVersion)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs fixed SQL text with no parameters on the caller's transaction and returns the raw
    ''' scalar.
    ''' </summary>
    Private Shared Function ExecuteScalar(Connection As SqliteConnection, Transaction As SqliteTransaction, Sql As String) As Object
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = Sql
            Return Command.ExecuteScalar()
        End Using
    End Function

    Private Shared Function GetDatabaseUserVersion(Connection As SqliteConnection, Transaction As SqliteTransaction) As Integer
        Return Convert.ToInt32(ExecuteScalar(Connection, Transaction, "PRAGMA user_version;"))
    End Function

    Private Shared Sub SetDatabaseSchemaVersion(Connection As SqliteConnection, Transaction As SqliteTransaction, SchemaVersion As Integer)
        ExecuteNonQuery(Connection, Transaction, "PRAGMA user_version = " & SchemaVersion.ToString() & ";")

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' The same number is mirrored into Settings as text; SQLite accepts this ON CONFLICT
            ' target only if SettingName carries a unique or primary key constraint.
            Command.CommandText =
                "INSERT INTO Settings (SettingName, SettingValue) VALUES ('DatabaseSchemaVersion', $SchemaVersion) " &
                "ON CONFLICT(SettingName) DO UPDATE SET SettingValue = excluded.SettingValue;"
            Command.Parameters.AddWithValue("$SchemaVersion", SchemaVersion.ToString())
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Performs local-only schema and queue projection migrations.
    ''' </summary>
    Private Shared Sub MigrateDatabaseSchema(Connection As SqliteConnection, Transaction As SqliteTransaction)
        ' Versions above 2 end the call with an exception before any write, so a file at a higher
        ' version is left untouched.
        Dim CurrentVersion As Integer = GetDatabaseUserVersion(Connection, Transaction)

        If CurrentVersion > 2 Then
            Throw New InvalidOperationException("This KaraPlayer database was created by a newer version of KaraPlayer and cannot be opened safely.")
        End If

        ' Only databases below version 1 get the full projection rebuild; a version 0 file, for
        ' example, rebuilds every show, records both codes and is stamped 2.
        If CurrentVersion < 1 Then
            RebuildNormalisedQueuesForAllShows(Connection, Transaction)
        End If

        ' Code 001 is recorded on every run, and INSERT OR IGNORE turns repeats into no-ops.
        RecordLocalSchemaMigration(Connection, Transaction, "001_normalised_queues")

        If CurrentVersion < 2 Then
            RecordLocalSchemaMigration(Connection, Transaction, "002_commercial_v4_status_outbox")
        End If

        SetDatabaseSchemaVersion(Connection, Transaction, 2)
    End Sub

    Private Shared Sub RebuildNormalisedQueuesForAllShows(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim ShowIDs As New List(Of Integer)

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' Show IDs are collected and the reader closed before any per-show rebuild writes, and
            ' ShowID order makes the rebuild sequence repeatable.
            Command.CommandText = "SELECT ShowID FROM Shows ORDER BY ShowID;"
            Using Reader As SqliteDataReader = Command.ExecuteReader()
                Do While Reader.Read()
                    ShowIDs.Add(Reader.GetInt32(0))
                Loop
            End Using
        End Using

        For Each ShowID As Integer In ShowIDs
            RebuildNormalisedQueuesForShow(Connection, Transaction, ShowID)
        Next
    End Sub

    ''' <summary>
    ''' Public maintenance wrapper that rebuilds the normalised queue projection for every show
    ''' inside one transaction and stamps the current schema version.
    ''' </summary>
    Public Shared Sub RebuildNormalisedQueueProjection()
        ' The write gate is taken before the connection opens and released in Finally, so an
        ' exception during the rebuild still frees it.
        EnterDatabaseWriteGate("RebuildNormalisedQueueProjection")
        Try
            Using Connection As SqliteConnection = GetConnection()
                ' If anything throws before Commit, disposing the uncommitted transaction rolls it
                ' back, leaving every show's projection and the version stamp as they were.
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    RebuildNormalisedQueuesForAllShows(Connection, Transaction)
                    SetDatabaseSchemaVersion(Connection, Transaction, 2)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Adds one Queues row and returns its rowid. Owner IDs of 0 or less are stored as NULL, so a
    ''' queue with no owner passes 0 for both, and IsActive is stored as 1 or 0.
    ''' </summary>
    Private Shared Function InsertNormalisedQueue(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowID As Integer, QueueType As String, OwnerSingerID As Integer, OwnerQueueEntryID As Integer, IsActive As Boolean) As Integer
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText =
                "INSERT INTO Queues (ShowID, QueueType, OwnerSingerID, OwnerQueueEntryID, IsActive, LastUpdated) " &
                "VALUES ($ShowID, $QueueType, $OwnerSingerID, $OwnerQueueEntryID, $IsActive, CURRENT_TIMESTAMP); SELECT last_insert_rowid();"
            Command.Parameters.AddWithValue("$ShowID", ShowID)
            Command.Parameters.AddWithValue("$QueueType", QueueType)
            Command.Parameters.AddWithValue("$OwnerSingerID", If(OwnerSingerID > 0, CType(OwnerSingerID, Object), DBNull.Value))
            Command.Parameters.AddWithValue("$OwnerQueueEntryID", If(OwnerQueueEntryID > 0, CType(OwnerQueueEntryID, Object), DBNull.Value))
            Command.Parameters.AddWithValue("$IsActive", If(IsActive, 1, 0))
            Return Convert.ToInt32(Command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Adds one QueueItems row and returns its rowid. Non-positive IDs, TrackID included, become
    ''' NULL; null statuses fall back to Waiting, and a null name or source type becomes empty text.
    ''' </summary>
    Private Shared Function InsertNormalisedQueueItem(Connection As SqliteConnection, Transaction As SqliteTransaction, QueueID As Integer, ParentQueueItemID As Integer, SourceQueueEntryID As Integer, SourceSingerQueueSongID As Integer, SingerID As Integer, SingerName As String, TrackID As Integer, QueuePosition As Integer, KeyChange As Integer, TempoChange As Integer, Status As String, CallStatus As String, SourceType As String, DateAdded As String, DateStarted As String) As Integer
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText =
                "INSERT INTO QueueItems (QueueID, ParentQueueItemID, SourceQueueEntryID, SourceSingerQueueSongID, SingerID, SingerName, TrackID, QueuePosition, KeyChange, TempoChange, Status, CallStatus, SourceType, DateAdded, DateStarted, LastUpdated) " &
                "VALUES ($QueueID, $ParentQueueItemID, $SourceQueueEntryID, $SourceSingerQueueSongID, $SingerID, $SingerName, $TrackID, $QueuePosition, $KeyChange, $TempoChange, $Status, $CallStatus, $SourceType, COALESCE($DateAdded, CURRENT_TIMESTAMP), $DateStarted, CURRENT_TIMESTAMP); SELECT last_insert_rowid();"
            Command.Parameters.AddWithValue("$QueueID", QueueID)
            Command.Parameters.AddWithValue("$ParentQueueItemID", If(ParentQueueItemID > 0, CType(ParentQueueItemID, Object), DBNull.Value))
            Command.Parameters.AddWithValue("$SourceQueueEntryID", If(SourceQueueEntryID > 0, CType(SourceQueueEntryID, Object), DBNull.Value))
            Command.Parameters.AddWithValue("$SourceSingerQueueSongID", If(SourceSingerQueueSongID > 0, CType(SourceSingerQueueSongID, Object), DBNull.Value))
            Command.Parameters.AddWithValue("$SingerID", If(SingerID > 0, CType(SingerID, Object), DBNull.Value))
            Command.Parameters.AddWithValue("$SingerName", If(SingerName, ""))
            Command.Parameters.AddWithValue("$TrackID", If(TrackID > 0, CType(TrackID, Object), DBNull.Value))
            Command.Parameters.AddWithValue("$QueuePosition", QueuePosition)
            Command.Parameters.AddWithValue("$KeyChange", KeyChange)
            Command.Parameters.AddWithValue("$TempoChange", TempoChange)
            Command.Parameters.AddWithValue("$Status", If(Status, "Waiting"))
            Command.Parameters.AddWithValue("$CallStatus", If(CallStatus, "Waiting"))
            Command.Parameters.AddWithValue("$SourceType", If(SourceType, ""))
            ' A blank DateAdded is sent as NULL and the COALESCE in the SQL replaces it with
            ' CURRENT_TIMESTAMP; a blank DateStarted stays NULL.
            Command.Parameters.AddWithValue("$DateAdded", If(String.IsNullOrWhiteSpace(DateAdded), DBNull.Value, CType(DateAdded, Object)))
            Command.Parameters.AddWithValue("$DateStarted", If(String.IsNullOrWhiteSpace(DateStarted), DBNull.Value, CType(DateStarted, Object)))
            Return Convert.ToInt32(Command.ExecuteScalar())
        End Using
    End Function
End Class

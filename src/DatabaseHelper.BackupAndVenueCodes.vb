' Handles database backup and restore, public venue codes, the venue management list, and several
' fill-music, venue and singer maintenance operations as shared members of DatabaseHelper. Methods
' that run their own write commands or page copies hold the write gate through
' EnterDatabaseWriteGate and release it with ExitDatabaseWriteGate in a Finally block, so the gate
' is freed even when a command throws. A backup runs a checkpoint, copies pages with SQLite's
' online backup API, then checks the new file with ValidateKaraPlayerBackup. A restore validates
' first and only then copies the backup over the live database. Fill-music MP3 tags are parsed by
' hand from ID3v2 frames, with an ID3v1 reader tried as a second step.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Soft-deletes a saved fill playlist and its track links by clearing IsActive inside one
    ''' transaction, so either both tables change or neither does. The rows stay in the database and
    ''' are only flagged inactive.
    ''' </summary>
    Public Shared Sub DeleteFillMusicPlaylist(FillMusicPlaylistID As Integer)
        ' IDs of zero or below never name a stored playlist, so they are rejected before the gate
        ' is taken.
        If FillMusicPlaylistID <= 0 Then Throw New ArgumentException("The selected saved Fill Playlist is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using DatabaseConnection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = DatabaseConnection.BeginTransaction()
                    Try
                        Dim IsDefaultPlaylist As Boolean = False
                        Using CheckCommand As SqliteCommand = DatabaseConnection.CreateCommand()
                            CheckCommand.Transaction = Transaction
                            ' Only an active row counts. A playlist that was already soft-deleted
                            ' returns no row and is reported as not found rather than deleted
                            ' twice.
                            CheckCommand.CommandText = "SELECT IsDefault FROM FillMusicPlaylists WHERE FillMusicPlaylistID = $FillMusicPlaylistID AND IsActive = 1 LIMIT 1;"
                            CheckCommand.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)

                            Dim Result As Object = CheckCommand.ExecuteScalar()

                            If Result Is Nothing OrElse Result Is DBNull.Value Then
                                Throw New InvalidOperationException("The selected saved Fill Playlist could not be found.")
                            End If

                            ' IsDefault is read as an integer flag. Only the value 1 marks the
                            ' default playlist; any other value lets the deletion go ahead.
                            IsDefaultPlaylist = (Convert.ToInt32(Result) = 1)
                        End Using

                        ' Throwing here, inside the transaction's Try, still passes through the
                        ' rollback below even though nothing has been written yet.
                        If IsDefaultPlaylist Then Throw New InvalidOperationException("The default saved Fill Playlist cannot be deleted.")

                        Using DeleteCommand As SqliteCommand = DatabaseConnection.CreateCommand()
                            DeleteCommand.Transaction = Transaction
                            DeleteCommand.CommandText = "UPDATE FillMusicPlaylists SET IsActive = 0, LastUpdated = CURRENT_TIMESTAMP WHERE FillMusicPlaylistID = $FillMusicPlaylistID;"
                            DeleteCommand.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)
                            DeleteCommand.ExecuteNonQuery()
                        End Using

                        ' Track rows are deactivated by playlist ID whatever their current
                        ' IsActive value, and unlike the playlist row they get no LastUpdated
                        ' stamp.
                        Using DeleteTrackCommand As SqliteCommand = DatabaseConnection.CreateCommand()
                            DeleteTrackCommand.Transaction = Transaction
                            DeleteTrackCommand.CommandText = "UPDATE FillMusicPlaylistTracks SET IsActive = 0 WHERE FillMusicPlaylistID = $FillMusicPlaylistID;"
                            DeleteTrackCommand.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)
                            DeleteTrackCommand.ExecuteNonQuery()
                        End Using

                        Transaction.Commit()
                    Catch
                        ' The rollback has its own Try so that a failure while rolling back cannot
                        ' replace the original exception. The bare Throw then rethrows that
                        ' original exception with its stack intact.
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
    ''' Builds an 8-character code by drawing each character uniformly from SafeChars with the
    ''' cryptographic RandomNumberGenerator. With 32 symbols over 8 positions there are 32^8
    ''' possible codes, about 1.1 trillion.
    ''' </summary>
    Private Shared Function GenerateVenueOnlineRequestCode() As String
        ' The alphabet leaves out I, O, 0 and 1, which read alike. That leaves 24 letters plus the
        ' digits 2 to 9, for 32 symbols.
        Const SafeChars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"

        Dim CodeBuilder As New StringBuilder()

        For Index As Integer = 0 To 7
            ' GetInt32's upper bound is exclusive, so CharIndex ranges from 0 to 31 and every
            ' symbol can be drawn.
            Dim CharIndex As Integer = RandomNumberGenerator.GetInt32(0, SafeChars.Length)
            CodeBuilder.Append(SafeChars(CharIndex))
        Next

        Return CodeBuilder.ToString()
    End Function

    ''' <summary>
    ''' Reports whether any venue already holds this code. It runs on the caller's connection and
    ''' transaction, so rows written earlier in that same transaction are seen too.
    ''' </summary>
    Private Shared Function VenueOnlineRequestCodeExists(Connection As SqliteConnection,
                                                         Transaction As SqliteTransaction,
                                                         VenueCode As String) As Boolean

        ' A blank code is treated as not taken and is never queried.
        If String.IsNullOrWhiteSpace(VenueCode) Then Return False

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT COUNT(*) FROM Venues WHERE OnlineRequestVenueCode = $OnlineRequestVenueCode;"
            ' The code is trimmed before the comparison, so surrounding spaces never cause a miss.
            Command.Parameters.AddWithValue("$OnlineRequestVenueCode", VenueCode.Trim())
            Return Convert.ToInt32(Command.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Tries up to 50 freshly drawn codes and returns the first one not found in Venues. The
    ''' exception below means every one of the 50 draws matched an existing code.
    ''' </summary>
    Private Shared Function GenerateUniqueVenueOnlineRequestCode(Connection As SqliteConnection,
                                                                 Transaction As SqliteTransaction) As String

        For Index As Integer = 1 To 50
            Dim NewCode As String = GenerateVenueOnlineRequestCode()
            If Not VenueOnlineRequestCodeExists(Connection, Transaction, NewCode) Then Return NewCode
        Next

        Throw New InvalidOperationException("KaraPlayer could not generate a unique public venue code.")
    End Function

    ''' <summary>
    ''' Returns the saved backup folder setting when it holds a non-blank value, otherwise a
    ''' KaraPlayer Backups folder under the user's Documents. The folder is not created here;
    ''' CreateKaraPlayerBackup creates the destination folder when it writes.
    ''' </summary>
    Public Shared Function GetDefaultBackupFolder() As String
        Dim SavedBackupFolder As String = ""

        ' Any failure while reading the setting is swallowed, so an unreadable setting falls back
        ' to the default path instead of throwing. A Nothing value would make Trim throw and also
        ' land here.
        Try
            SavedBackupFolder = GetSettingValue("KaraPlayerBackupFolder").Trim()
        Catch
        End Try

        If Not String.IsNullOrWhiteSpace(SavedBackupFolder) Then Return SavedBackupFolder

        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "KaraPlayer Backups")
    End Function

    ''' <summary>
    ''' Combines the default backup folder with a timestamped file name.
    ''' </summary>
    Public Shared Function BuildDefaultBackupFilePath() As String
        Dim BackupFolder As String = GetDefaultBackupFolder()
        ' The time uses hyphens instead of colons because colons are not allowed in Windows file
        ' names. The resolution is one second, so two calls in the same second give the same path,
        ' and CreateKaraPlayerBackup deletes any existing file at that path before writing.
        Dim BackupFileName As String = "KaraPlayer Backup " & DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss") & ".karabackup"
        Return Path.Combine(BackupFolder, BackupFileName)
    End Function

    ''' <summary>
    ''' Nothing and whitespace-only input both become empty after the If and Trim and are rejected.
    ''' The trimmed value is what gets stored.
    ''' </summary>
    Public Shared Sub SaveDefaultBackupFolder(BackupFolder As String)
        Dim CleanFolder As String = If(BackupFolder, "").Trim()
        If String.IsNullOrWhiteSpace(CleanFolder) Then Throw New ArgumentException("The backup folder is missing.")

        SaveSettingValue("KaraPlayerBackupFolder", CleanFolder)
    End Sub

    ''' <summary>
    ''' Never throws. Every failure, including a failed validation of the finished file, is caught
    ''' and returned as a result with Success False and the exception text in Message.
    ''' </summary>
    Public Shared Function CreateKaraPlayerBackup(DestinationFilePath As String) As KaraPlayerBackupResult
        Dim Result As New KaraPlayerBackupResult()

        Try
            If String.IsNullOrWhiteSpace(DestinationFilePath) Then Throw New ArgumentException("No backup file path was supplied.")

            CreateDatabaseFolder()
            If Not File.Exists(DatabaseFile) Then Throw New FileNotFoundException("The KaraPlayer database file could not be found.", DatabaseFile)

            Dim DestinationFolderPath As String = Path.GetDirectoryName(DestinationFilePath)
            If String.IsNullOrWhiteSpace(DestinationFolderPath) Then Throw New ArgumentException("The backup folder could not be identified.")

            ' Creates any missing destination folders and deletes any existing file at the path,
            ' so the page copy starts from an empty file.
            If Not Directory.Exists(DestinationFolderPath) Then Directory.CreateDirectory(DestinationFolderPath)
            If File.Exists(DestinationFilePath) Then File.Delete(DestinationFilePath)

            ' The gate is entered only after the path checks, so invalid input never waits on
            ' other writers.
            EnterDatabaseWriteGate("")
            Try
                ' The database file is checked again once other writers are held off, because the
                ' first check ran before the gate was taken.
                If Not File.Exists(DatabaseFile) Then Throw New FileNotFoundException("The KaraPlayer database file could not be found.", DatabaseFile)

                Using SourceConnection As New SqliteConnection(ConnectionString)
                    SourceConnection.Open()

                    Using CheckpointCommand As SqliteCommand = SourceConnection.CreateCommand()
                        ' A FULL checkpoint copies committed write-ahead log content back into the
                        ' main database file before the page copy runs.
                        CheckpointCommand.CommandText = "PRAGMA wal_checkpoint(FULL);"
                        CheckpointCommand.ExecuteNonQuery()
                    End Using

                    Using DestinationConnection As New SqliteConnection("Data Source=" & DestinationFilePath)
                        DestinationConnection.Open()
                        ' BackupDatabase uses SQLite's online backup API, copying the source's
                        ' main database page by page into the destination connection's file.
                        SourceConnection.BackupDatabase(DestinationConnection)
                    End Using
                End Using
            Finally
                ExitDatabaseWriteGate()
            End Try

            ' Validation runs after the gate is released and reopens the new file on its own
            ' connection. A non-empty message becomes an exception so that it flows into the
            ' failure result below.
            Dim BackupCheckResult As String = ValidateKaraPlayerBackup(DestinationFilePath)
            If BackupCheckResult <> "" Then Throw New InvalidOperationException(BackupCheckResult)

            Result.Success = True
            Result.BackupFilePath = DestinationFilePath
            Result.Message = "Backup created successfully."

            Return Result
        Catch Ex As Exception
            Result.Success = False
            ' BackupFilePath is filled on failure too, so the attempted path is reported either
            ' way.
            Result.BackupFilePath = DestinationFilePath
            Result.Message = "Backup failed." & Environment.NewLine & Environment.NewLine & Ex.Message
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when the file is a sound SQLite database holding the five core
    ''' tables, and a user-facing message otherwise, so callers test for "" rather than a Boolean.
    ''' Exceptions, such as those from reading a file that is not a SQLite database, are caught and
    ''' returned as messages.
    ''' </summary>
    Public Shared Function ValidateKaraPlayerBackup(BackupFilePath As String) As String
        If String.IsNullOrWhiteSpace(BackupFilePath) Then Return "No backup file path was supplied."
        If Not File.Exists(BackupFilePath) Then Return "The selected backup file does not exist."

        Try
            Using TestConnection As New SqliteConnection("Data Source=" & BackupFilePath)
                TestConnection.Open()

                Using CheckCommand As SqliteCommand = TestConnection.CreateCommand()
                    CheckCommand.CommandText = "PRAGMA integrity_check;"
                    ' integrity_check returns the single row "ok" when the database is sound.
                    ' ExecuteScalar reads only the first row, so when there are problems only the
                    ' first one reported appears in the message.
                    Dim IntegrityResult As Object = CheckCommand.ExecuteScalar()

                    ' A missing or NULL result is treated as unverifiable, not as sound.
                    If IntegrityResult Is Nothing OrElse IntegrityResult Is DBNull.Value Then Return "The backup could not be checked."
                    If Not String.Equals(IntegrityResult.ToString(), "ok", StringComparison.OrdinalIgnoreCase) Then
                        Return "The backup failed SQLite integrity check: " & IntegrityResult.ToString()
                    End If
                End Using

                Using CheckCommand As SqliteCommand = TestConnection.CreateCommand()
                    ' Each of the five names can match at most one table, so the count reaches 5
                    ' only when all of them exist. A database with four of them, for example,
                    ' returns 4 and is rejected.
                    CheckCommand.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name IN ('Settings', 'Tracks', 'Singers', 'Shows', 'QueueEntries');"
                    Dim MajorTableCount As Integer = Convert.ToInt32(CheckCommand.ExecuteScalar())
                    If MajorTableCount < 5 Then Return "The selected file is not recognised as a KaraPlayer backup."
                End Using
            End Using

            Return ""
        Catch Ex As Exception
            Return "The selected backup could not be opened." & Environment.NewLine & Environment.NewLine & Ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Validates the chosen file first, then copies its pages over the live database through the
    ''' online backup API while the write gate is held. A file that fails validation never touches
    ''' the live database. As in CreateKaraPlayerBackup, failures are returned in the result rather
    ''' than thrown.
    ''' </summary>
    Public Shared Function RestoreKaraPlayerBackup(BackupFilePath As String) As KaraPlayerBackupResult
        Dim Result As New KaraPlayerBackupResult()

        Try
            Dim BackupCheckResult As String = ValidateKaraPlayerBackup(BackupFilePath)
            If BackupCheckResult <> "" Then Throw New InvalidOperationException(BackupCheckResult)

            CreateDatabaseFolder()

            EnterDatabaseWriteGate("")
            Try
                ' The direction is the reverse of CreateKaraPlayerBackup: the backup file is the
                ' source and the configured ConnectionString is the destination, so the live
                ' contents are replaced page for page.
                Using SourceConnection As New SqliteConnection("Data Source=" & BackupFilePath)
                    SourceConnection.Open()

                    Using DestinationConnection As New SqliteConnection(ConnectionString)
                        DestinationConnection.Open()
                        SourceConnection.BackupDatabase(DestinationConnection)
                    End Using
                End Using
            Finally
                ExitDatabaseWriteGate()
            End Try

            Result.Success = True
            Result.BackupFilePath = BackupFilePath
            Result.Message = "Backup restored successfully."

            Return Result
        Catch Ex As Exception
            Result.Success = False
            Result.BackupFilePath = BackupFilePath
            Result.Message = "Restore failed." & Environment.NewLine & Environment.NewLine & Ex.Message
            Return Result
        End Try
    End function

    ''' <summary>
    ''' Lists every available track one page at a time by passing the match-all pattern "%" to
    ''' SearchAvailableTracksPage, along with the caller's sort and paging arguments.
    ''' </summary>
    Public Shared Function GetAllAvailableTracksPage(SortColumnName As String,
                                                     SortAscending As Boolean,
                                                     MaximumResults As Integer,
                                                     ResultOffset As Integer) As List(Of TrackSearchResult)

        Return SearchAvailableTracksPage("%", SortColumnName, SortAscending, MaximumResults, ResultOffset)
    End function

    ''' <summary>
    ''' Returns venue rows for the management list together with their show counts. COALESCE on
    ''' every text column keeps GetString from meeting NULL, and a NULL IsActive is treated as
    ''' active.
    ''' </summary>
    Public Shared Function GetVenueManagementSummaries(SearchText As String, IncludeArchived As Boolean, MaximumResults As Integer) As List(Of VenueManagementSummary)
        Dim Results As New List(Of VenueManagementSummary)()
        ' A limit of zero or below falls back to 100 rows rather than returning nothing.
        If MaximumResults <= 0 Then MaximumResults = 100

        Dim NormalisedSearchText As String = NormaliseVenueName(SearchText)

        Using DatabaseConnection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = DatabaseConnection.CreateCommand()
                ' A search text that normalises to blank lists venues by activity and recency.
                ' Otherwise the normalised name is matched as a substring.
                If String.IsNullOrWhiteSpace(NormalisedSearchText) Then
                    ' Ordering puts active venues first, then venues with a LastUsed value before
                    ' those without, most recent LastUsed first, then sorts by name.
                    Command.CommandText =
                        "SELECT v.VenueID, COALESCE(v.VenueName, '') AS VenueName, COALESCE(v.Notes, '') AS Notes, " &
                        "COALESCE(v.IsActive, 1) AS IsActive, COALESCE(v.LastUsed, '') AS LastUsed, " &
                        "COALESCE(v.OnlineRequestVenueCode, '') AS OnlineRequestVenueCode, " &
                        "COALESCE(v.OnlineRequestVenueStatus, '') AS OnlineRequestVenueStatus, " &
                        "(SELECT COUNT(*) FROM Shows s WHERE s.VenueID = v.VenueID) AS ShowCount " &
                        "FROM Venues v " &
                        "WHERE ($IncludeArchived = 1 OR COALESCE(v.IsActive, 1) = 1) " &
                        "ORDER BY COALESCE(v.IsActive, 1) DESC, CASE WHEN v.LastUsed IS NULL OR v.LastUsed = '' THEN 1 ELSE 0 END, v.LastUsed DESC, v.VenueName " &
                        "LIMIT $MaximumResults;"
                Else
                    ' Matching uses the stored NormalisedVenueName. Ranking puts exact matches (0)
                    ' before prefix matches (1) before other substring matches (2), then sorts by
                    ' display name.
                    Command.CommandText =
                        "SELECT v.VenueID, COALESCE(v.VenueName, '') AS VenueName, COALESCE(v.Notes, '') AS Notes, " &
                        "COALESCE(v.IsActive, 1) AS IsActive, COALESCE(v.LastUsed, '') AS LastUsed, " &
                        "COALESCE(v.OnlineRequestVenueCode, '') AS OnlineRequestVenueCode, " &
                        "COALESCE(v.OnlineRequestVenueStatus, '') AS OnlineRequestVenueStatus, " &
                        "(SELECT COUNT(*) FROM Shows s WHERE s.VenueID = v.VenueID) AS ShowCount " &
                        "FROM Venues v " &
                        "WHERE ($IncludeArchived = 1 OR COALESCE(v.IsActive, 1) = 1) AND COALESCE(v.NormalisedVenueName, '') LIKE $SearchText " &
                        "ORDER BY COALESCE(v.IsActive, 1) DESC, CASE WHEN COALESCE(v.NormalisedVenueName, '') = $ExactSearchText THEN 0 " &
                        "WHEN COALESCE(v.NormalisedVenueName, '') LIKE $StartsWithSearchText THEN 1 ELSE 2 END, v.VenueName " &
                        "LIMIT $MaximumResults;"
                    ' For a normalised search N the three parameters are %N%, N and N%. A venue
                    ' whose normalised name is N followed by more text matches the substring and
                    ' prefix patterns but not the exact one, so it ranks 1.
                    Command.Parameters.AddWithValue("$SearchText", "%" & NormalisedSearchText & "%")
                    Command.Parameters.AddWithValue("$ExactSearchText", NormalisedSearchText)
                    Command.Parameters.AddWithValue("$StartsWithSearchText", NormalisedSearchText & "%")
                End If

                ' Bound in both branches. A value of 1 lets the WHERE clause accept archived rows;
                ' 0 keeps only active ones.
                Command.Parameters.AddWithValue("$IncludeArchived", If(IncludeArchived, 1, 0))
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        ' Column ordinals follow the SELECT list. IsActive becomes True for any
                        ' non-zero value.
                        Results.Add(New VenueManagementSummary() With {
                            .VenueID = Reader.GetInt32(0),
                            .VenueName = Reader.GetString(1),
                            .Notes = Reader.GetString(2),
                            .IsActive = Reader.GetInt32(3) <> 0,
                            .LastUsed = Reader.GetString(4),
                            .OnlineRequestVenueCode = Reader.GetString(5),
                            .OnlineRequestVenueStatus = Reader.GetString(6),
                            .ShowCount = Reader.GetInt32(7)
                        })
                    End While
                End Using
            End Using
        End Using

        Return Results
    End function

    ''' <summary>
    ''' Updates the display name and its normalised form together, so GetVenueManagementSummaries
    ''' finds the venue under its new name. An unknown VenueID updates no rows and raises no error.
    ''' </summary>
    Public Shared Sub RenameVenue(VenueID As Integer, NewVenueName As String)
        If VenueID <= 0 Then Throw New ArgumentException("Select a venue first.")

        Dim CleanVenueName As String = If(NewVenueName, "").Trim()
        If String.IsNullOrWhiteSpace(CleanVenueName) Then Throw New ArgumentException("Enter a venue name.")

        Dim NormalisedVenueName As String = NormaliseVenueName(CleanVenueName)

        EnterDatabaseWriteGate("")
        Try
            Using DatabaseConnection As SqliteConnection = GetConnection()
                Using RenameCommand As SqliteCommand = DatabaseConnection.CreateCommand()
                    RenameCommand.CommandText =
                        "UPDATE Venues SET VenueName = $VenueName, NormalisedVenueName = $NormalisedVenueName WHERE VenueID = $VenueID;"
                    RenameCommand.Parameters.AddWithValue("$VenueID", VenueID)
                    RenameCommand.Parameters.AddWithValue("$VenueName", CleanVenueName)
                    RenameCommand.Parameters.AddWithValue("$NormalisedVenueName", NormalisedVenueName)
                    RenameCommand.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Saves a fill track's artist and title, measures its duration again from the file, and
    ''' returns the new duration in seconds. A blank artist is allowed; only the title is required.
    ''' </summary>
    Public Shared Function UpdateFillMusicTrackDetailsAndRefreshDuration(FillMusicTrackID As Integer, Artist As String, Title As String) As Integer
        If FillMusicTrackID <= 0 Then Throw New ArgumentException("The selected Fill Music track is missing.")

        Dim CleanArtist As String = If(Artist, "").Trim()
        Dim CleanTitle As String = If(Title, "").Trim()

        If String.IsNullOrWhiteSpace(CleanTitle) Then Throw New ArgumentException("The Fill Music song title cannot be blank.")

        Dim FilePath As String = ""

        Using DatabaseConnection As SqliteConnection = GetConnection()
            Using LoadCommand As SqliteCommand = DatabaseConnection.CreateCommand()
                ' Only active tracks load. An inactive or unknown ID ends here with an exception
                ' before anything is written.
                LoadCommand.CommandText = "SELECT FilePath FROM FillMusicTracks WHERE FillMusicTrackID = $FillMusicTrackID AND IsActive = 1 LIMIT 1;"
                LoadCommand.Parameters.AddWithValue("$FillMusicTrackID", FillMusicTrackID)

                Dim Result As Object = LoadCommand.ExecuteScalar()

                If Result Is Nothing OrElse Result Is DBNull.Value Then
                    Throw New InvalidOperationException("The selected Fill Music track could not be found.")
                End If

                FilePath = Result.ToString().Trim()
            End Using

            ' The duration is measured before the write gate is entered, so reading the track file
            ' does not hold other writers back.
            Dim DurationSeconds As Integer = GetFillMusicDurationSeconds(FilePath)

            EnterDatabaseWriteGate("")
            Try
                Using UpdateCommand As SqliteCommand = DatabaseConnection.CreateCommand()
                    ' Every save through this method sets MetadataManuallyEdited to 1 and
                    ' refreshes LastSeen to the current time.
                    UpdateCommand.CommandText =
                    "UPDATE FillMusicTracks SET Artist = $Artist, Title = $Title, DurationSeconds = $DurationSeconds, MetadataManuallyEdited = 1, LastSeen = CURRENT_TIMESTAMP WHERE FillMusicTrackID = $FillMusicTrackID;"
                    UpdateCommand.Parameters.AddWithValue("$Artist", CleanArtist)
                    UpdateCommand.Parameters.AddWithValue("$Title", CleanTitle)
                    UpdateCommand.Parameters.AddWithValue("$DurationSeconds", DurationSeconds)
                    UpdateCommand.Parameters.AddWithValue("$FillMusicTrackID", FillMusicTrackID)
                    UpdateCommand.ExecuteNonQuery()
                End Using

                ' Returning inside the Try still runs the Finally, so the gate is released before
                ' the value reaches the caller.
                Return DurationSeconds
            Finally
                ExitDatabaseWriteGate()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reads artist and title from an MP3 file, trying the ID3v2 parser first and the ID3v1 reader
    ''' only when the first returns False. Returns True when at least one value is non-blank. Both
    ''' outputs are always assigned and are empty when nothing is found.
    ''' </summary>
    Private Shared Function TryReadFillMusicMp3TagDisplayParts(FilePath As String,
                                                               ByRef Artist As String,
                                                               ByRef Title As String) As Boolean

        Artist = ""
        Title = ""

        Dim CleanFilePath As String = If(FilePath, "").Trim()

        If String.IsNullOrWhiteSpace(CleanFilePath) Then Return False
        If Not File.Exists(CleanFilePath) Then Return False
        ' Only the .mp3 extension is accepted, compared without regard to case, so .MP3 passes
        ' too.
        If Not String.Equals(Path.GetExtension(CleanFilePath), ".mp3", StringComparison.OrdinalIgnoreCase) Then Return False

        ' An exception from either parser is swallowed and skips any remaining step. Whatever the
        ' ByRef outputs held when it was thrown is kept, then trimmed and judged below.
        Try
            If TryReadId3V2ArtistTitle(CleanFilePath, Artist, Title) Then Return True
            If TryReadId3V1ArtistTitle(CleanFilePath, Artist, Title) Then Return True
        Catch
        End Try

        Artist = If(Artist, "").Trim()
        Title = If(Title, "").Trim()

        Return (Not String.IsNullOrWhiteSpace(Artist) OrElse Not String.IsNullOrWhiteSpace(Title))
    End Function

    ''' <summary>
    ''' Parses an ID3v2.2, 2.3 or 2.4 tag at the start of the file and extracts the lead artist and
    ''' title text frames. It walks the frames in order and stops at padding, at a malformed or
    ''' oversized frame, or once both values are found.
    ''' </summary>
    Private Shared Function TryReadId3V2ArtistTitle(FilePath As String,
                                                    ByRef Artist As String,
                                                    ByRef Title As String) As Boolean

        Artist = ""
        Title = ""

        Using Reader As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' An ID3v2 header is exactly 10 bytes: the "ID3" marker, the major version, the
            ' revision, a flags byte and a 4-byte size.
            If Reader.Length < 10 Then Return False

            Dim HeaderBuffer(9) As Byte
            If Reader.Read(HeaderBuffer, 0, HeaderBuffer.Length) <> HeaderBuffer.Length Then Return False

            If HeaderBuffer(0) <> Asc("I"c) OrElse HeaderBuffer(1) <> Asc("D"c) OrElse HeaderBuffer(2) <> Asc("3"c) Then Return False

            ' Byte 3 is the major version. Only versions 2, 3 and 4 are accepted, because only
            ' their frame layouts are handled below.
            Dim Version As Integer = HeaderBuffer(3)
            If Version < 2 OrElse Version > 4 Then Return False

            ' Under ID3v2 the size in bytes 6 to 9 is synchsafe and counts the bytes after the
            ' 10-byte header, which is where the stream now sits.
            Dim TagSize As Integer = ReadSynchsafeInteger(HeaderBuffer, 6)
            If TagSize <= 0 Then Return False

            ' Caps the read at 1,048,576 bytes (1 MiB), so a tag that claims more is parsed only
            ' up to that point. Any frame that runs past the cap ends the loop.
            TagSize = Math.Min(TagSize, 1048576)

            Dim TagBuffer(TagSize - 1) As Byte
            Dim BytesRead As Integer = Reader.Read(TagBuffer, 0, TagBuffer.Length)
            If BytesRead <= 0 Then Return False

            ' A file shorter than its declared tag is parsed with whatever was read, and the frame
            ' bounds checks then use the shorter length.
            If BytesRead < TagBuffer.Length Then Array.Resize(TagBuffer, BytesRead)

            Dim Position As Integer = 0

            ' Flag bit 0x40 in byte 5 marks an extended header, which SkipId3V2ExtendedHeader is
            ' given so that parsing starts at the first frame.
            If (HeaderBuffer(5) And &H40) <> 0 Then Position = SkipId3V2ExtendedHeader(TagBuffer, Version)

            Do While Position < TagBuffer.Length
                If Version = 2 Then
                    ' ID3v2.2 frames have a 6-byte header: a 3-character ID followed by a 3-byte
                    ' big-endian size, with no flags.
                    If Position + 6 > TagBuffer.Length Then Exit Do

                    Dim FrameId2 As String = Encoding.ASCII.GetString(TagBuffer, Position, 3)
                    If String.IsNullOrWhiteSpace(FrameId2) Then Exit Do
                    ' Padding after the last frame is zero bytes. IsNullOrWhiteSpace does not
                    ' treat NUL as whitespace, so this explicit check is what ends the walk there.
                    If FrameId2 = Chr(0) & Chr(0) & Chr(0) Then Exit Do

                    Dim FrameSize As Integer = ReadBigEndian24(TagBuffer, Position + 3)
                    If FrameSize <= 0 Then Exit Do
                    If Position + 6 + FrameSize > TagBuffer.Length Then Exit Do

                    ' TP1 and TT2 are the v2.2 IDs for the lead artist and title frames. A later
                    ' frame with the same ID overwrites the earlier value.
                    If FrameId2.Equals("TP1", StringComparison.OrdinalIgnoreCase) Then
                        Artist = DecodeId3TextFrame(TagBuffer, Position + 6, FrameSize)
                    ElseIf FrameId2.Equals("TT2", StringComparison.OrdinalIgnoreCase) Then
                        Title = DecodeId3TextFrame(TagBuffer, Position + 6, FrameSize)
                    End If

                    ' For example, a TT2 frame of size 12 at position 0 moves the next frame to
                    ' position 18.
                    Position += 6 + FrameSize
                Else
                    ' ID3v2.3 and 2.4 frame headers are 10 bytes: a 4-character ID, a 4-byte size
                    ' and 2 flag bytes.
                    If Position + 10 > TagBuffer.Length Then Exit Do

                    Dim FrameId As String = Encoding.ASCII.GetString(TagBuffer, Position, 4)
                    If String.IsNullOrWhiteSpace(FrameId) Then Exit Do
                    If FrameId = Chr(0) & Chr(0) & Chr(0) & Chr(0) Then Exit Do

                    Dim FrameSize As Integer
                    ' Version 4 stores frame sizes as synchsafe integers and version 3 as plain
                    ' big-endian, so the same four bytes decode differently.
                    If Version = 4 Then
                        FrameSize = ReadSynchsafeInteger(TagBuffer, Position + 4)
                    Else
                        FrameSize = ReadBigEndian32(TagBuffer, Position + 4)
                    End If

                    If FrameSize <= 0 Then Exit Do
                    If Position + 10 + FrameSize > TagBuffer.Length Then Exit Do

                    ' TPE1 and TIT2 are the lead artist and title frames in ID3v2.3 and 2.4. The
                    ' frame body starts right after the 10-byte header.
                    If FrameId.Equals("TPE1", StringComparison.OrdinalIgnoreCase) Then
                        Artist = DecodeId3TextFrame(TagBuffer, Position + 10, FrameSize)
                    ElseIf FrameId.Equals("TIT2", StringComparison.OrdinalIgnoreCase) Then
                        Title = DecodeId3TextFrame(TagBuffer, Position + 10, FrameSize)
                    End If

                    Position += 10 + FrameSize
                End If

                ' Stops as soon as both values are found, so later frames in a large tag are not
                ' scanned.
                If Not String.IsNullOrWhiteSpace(Artist) AndAlso Not String.IsNullOrWhiteSpace(Title) Then Exit Do
            Loop
        End Using

        Artist = If(Artist, "").Trim()
        Title = If(Title, "").Trim()

        Return (Not String.IsNullOrWhiteSpace(Artist) OrElse Not String.IsNullOrWhiteSpace(Title))
End Function

    ''' <summary>
    ''' Gathers what a delete confirmation needs: the singer's name, a block on deletion while the
    ''' singer has active queue entries, and per-table counts of linked rows split into rows to
    ''' remove and rows to detach. It only reads. CanDelete becomes True only when the method
    ''' reaches its end.
    ''' </summary>
    Public Shared Function GetSingerDeletePreview(SingerID As Integer, CurrentShowID As Integer) As SingerDeletePreview
        Dim PreviewResult As New SingerDeletePreview() With {
            .SingerID = SingerID,
            .DisplayName = "",
            .ActiveQueueCount = 0,
            .CanDelete = False,
            .WarningText = ""
        }

        ' Every early return leaves CanDelete False, with WarningText explaining why.
        If SingerID <= 0 Then
            PreviewResult.WarningText = "No singer has been selected."
            Return PreviewResult
        End If

        Using DatabaseConnection As SqliteConnection = GetConnection()
            ' Nothing is passed for the transaction because this preview runs on a plain
            ' connection with no transaction open.
            PreviewResult.DisplayName = GetSingerDisplayNameForMerge(DatabaseConnection, Nothing, SingerID)

            ' A blank display name is taken to mean the singer does not exist.
            If String.IsNullOrWhiteSpace(PreviewResult.DisplayName) Then
                PreviewResult.WarningText = "The selected singer could not be found."
                Return PreviewResult
            End If

            ' CurrentShowID is passed through to the count helper. Any count above zero blocks the
            ' deletion outright.
            PreviewResult.ActiveQueueCount = CountActiveQueueEntriesForSingerDelete(DatabaseConnection,
                                                                                    Nothing,
                                                                                    SingerID,
                                                                                    CurrentShowID)

            If PreviewResult.ActiveQueueCount > 0 Then
                PreviewResult.CanDelete = False
                PreviewResult.WarningText =
                    "You can't delete this singer because they have a song or singer entry in the active queue." & Environment.NewLine &
                    Environment.NewLine &
                    "Remove or finish their active queue entries first, then try again."
                Return PreviewResult
            End If

            ' Tables are found by their SingerID column rather than listed by hand, so every table
            ' with that column is counted. Singers itself is skipped because its row is the singer
            ' record.
            Dim TableNames As List(Of String) = GetTablesContainingColumnForMerge(DatabaseConnection, Nothing, "SingerID")

            For Each TableName In TableNames
                If String.Equals(TableName, "Singers", StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim RowCount As Integer = CountSingerRowsForMerge(DatabaseConnection,
                                                                  Nothing,
                                                                  TableName,
                                                                  SingerID)

                ' Tables with no linked rows are left out of the preview.
                If RowCount > 0 Then
                    PreviewResult.TableRows.Add(New SingerDeleteTablePreview() With {
                        .TableName = TableName,
                        .RowCount = RowCount
                    })
                End If
            Next
        End Using

        ' The message is built after the connection closes. It describes the whole delete and
        ' lists the counted rows under separate headings.
        Dim Message As New StringBuilder()

        Message.AppendLine("This will permanently delete this singer:")
        Message.AppendLine()
        Message.AppendLine(PreviewResult.DisplayName & "  [SingerID " & SingerID.ToString() & "]")
        Message.AppendLine()
        Message.AppendLine("This cannot be undone.")
        Message.AppendLine()
        Message.AppendLine("KaraPlayer will delete this singer record and local singer profile rows such as aliases, preferences, and venue links.")
        Message.AppendLine()
        Message.AppendLine("Old queue and performance rows will be kept for show history, but detached from this SingerID. Their stored singer name will remain visible.")
        Message.AppendLine()
        Message.AppendLine("This will not delete any karaoke tracks from the song library.")

        ' SingerDeleteShouldDetachTable decides the split: tables for which it returns True are
        ' listed as kept and detached, and every other table is listed as removed.
        If PreviewResult.TableRows.Count > 0 Then
            Dim RowsToDelete As List(Of SingerDeleteTablePreview) =
            PreviewResult.TableRows.Where(Function(TableRow) Not SingerDeleteShouldDetachTable(TableRow.TableName)).ToList()

            Dim RowsToDetach As List(Of SingerDeleteTablePreview) =
        PreviewResult.TableRows.Where(Function(TableRow) SingerDeleteShouldDetachTable(TableRow.TableName)).ToList()

            If RowsToDelete.Count > 0 Then
                Message.AppendLine("")
                Message.AppendLine("Rows that will be removed:")

                For Each TableRow In RowsToDelete
                    Message.AppendLine(" - " & TableRow.TableName & ": " & TableRow.RowCount.ToString())
                Next
            End If

            If RowsToDetach.Count > 0 Then
                Message.AppendLine("")
                Message.AppendLine("Rows that will be kept for history and detached from this SingerID:")

                For Each TableRow In RowsToDetach
                    Message.AppendLine(" - " & TableRow.TableName & ": " & TableRow.RowCount.ToString())
                Next
            End If
        Else
            Message.AppendLine()
            Message.AppendLine("No linked singer rows were found outside the Singers table.")
        End If

        PreviewResult.CanDelete = True
        ' TrimEnd drops the trailing line break left by the last AppendLine.
        PreviewResult.WarningText = Message.ToString().TrimEnd()

        Return PreviewResult
    End Function

End Class

' Indexes a karaoke folder tree in three passes, all keyed by paths relative to the selected root.
' CountValidTrackPairs counts MP3+CDG pairs, MP4 files and, optionally, single-pair ZIP archives,
' then hashes sorted per-file entries into a SHA-256 fingerprint without touching the database.
' ImportValidTrackPairs needs the folder to be registered already. In one write gate and
' transaction it marks that folder's TrackLocations unavailable, finds or inserts a Tracks row per
' parsed filename, and upserts a location that flips back to available.
' PopulateMissingTrackDurations probes locations still lacking a duration in parallel and writes
' the results in a second transaction.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports NAudio.Wave

Public Class TrackLibraryHelper

    ''' <summary>
    ''' MediaType value written to both Tracks and TrackLocations for archive tracks.
    ''' GetOrCreateTrackID also maps the spelling ZIPMP3G onto it, and PopulateMissingTrackDurations
    ''' compares against it case-insensitively to choose the ZIP probe.
    ''' </summary>
    Public Const LibraryMediaTypeZip As String = "Zip"


    ''' <summary>
    ''' Format keys compared by ParseTrackFilename's Select Case; each names the order of the parts
    ''' between " - " separators. TitleArtistDisc takes the last part as disc code, the first as
    ''' title, and everything between as artist.
    ''' </summary>
    Public Const LibraryFilenameFormatTitleArtistDisc As String = "TitleArtistDisc"

    ''' <summary>
    ''' The default whenever no format is given. ParseTrackFilename has no explicit case for it and
    ''' handles it in Case Else, which also accepts two-part Artist - Title names.
    ''' </summary>
    Public Const LibraryFilenameFormatDiscArtistTitle As String = "DiscArtistTitle"

    ''' <summary>
    ''' Expects disc and track joined in the first part, as in "SC1001-05 - Artist - Title"; the
    ''' first part is kept whole as the disc code.
    ''' </summary>
    Public Const LibraryFilenameFormatDiscTrackArtistTitle As String = "DiscTrackArtistTitle"

    ''' <summary>
    ''' Parsed exactly like DiscTrackArtistTitle: the first part, hyphen included, becomes the disc
    ''' code.
    ''' </summary>
    Public Const LibraryFilenameFormatDiscHyphenTrackArtistTitle As String = "DiscHyphenTrackArtistTitle"

    ''' <summary>
    ''' Disc and track arrive as separate parts, e.g. "SC1001 - 05 - Artist - Title", and are
    ''' rejoined as "SC1001-05". Needs at least four parts.
    ''' </summary>
    Public Const LibraryFilenameFormatDiscTrackSeparateArtistTitle As String = "DiscTrackSeparateArtistTitle"

    ''' <summary>
    ''' The first part is the artist, and all remaining parts, with separators restored, form the
    ''' title.
    ''' </summary>
    Public Const LibraryFilenameFormatArtistTitle As String = "ArtistTitle"

    ''' <summary>
    ''' The first part is the title, and all remaining parts, with separators restored, form the
    ''' artist.
    ''' </summary>
    Public Const LibraryFilenameFormatTitleArtist As String = "TitleArtist"

    ''' <summary>
    ''' Disc code first, then the title as the second part, then the remaining parts as artist.
    ''' </summary>
    Public Const LibraryFilenameFormatDiscTitleArtist As String = "DiscTitleArtist"

    ''' <summary>
    ''' The last part is the disc code, the first part the artist, and the middle parts the title.
    ''' </summary>
    Public Const LibraryFilenameFormatArtistTitleDisc As String = "ArtistTitleDisc"

    'Scan-only validation pass.
    'This walks the selected card/folder tree, counts valid MP3+CDG pairs, and
    'creates the shared content fingerprint.
    'It still deliberately stays as the low-cost scan pass: no filename parsing,
    'no duration probing and no database write happens here.
    Public Shared Function CountValidTrackPairs(
    ByVal RootFolder As String,
    ByVal ProgressReporter As IProgress(Of LibraryScanProgress),
    Optional ByVal IncludeZipMp3GFiles As Boolean = False) As LibraryScanResult

        ' Blank and missing roots throw before any counting, so a returned result always comes
        ' from a real walk of an existing folder.
        If String.IsNullOrWhiteSpace(RootFolder) Then
            Throw New ArgumentException("No karaoke folder has been selected.")
        End If

        If Not Directory.Exists(RootFolder) Then
            Throw New DirectoryNotFoundException("The selected karaoke folder cannot be found.")
        End If

        ' Relative paths in fingerprint entries are computed against this full path. The same tree
        ' placed under a different drive letter or parent folder therefore yields identical
        ' entries and the same hash.
        Dim FullRootFolder As String = Path.GetFullPath(RootFolder)

        Dim CurrentProgressResult As New LibraryScanResult()
        ' An explicit stack gives a depth-first walk without recursion, so folder depth never
        ' grows the call stack. Visit order does not affect the result, because entries are sorted
        ' before hashing.
        Dim PendingFolders As New Stack(Of String)()
        Dim ScanFingerprintEntries As New List(Of String)()

        PendingFolders.Push(FullRootFolder)

        While PendingFolders.Count > 0
            Dim CurrentFolder As String = PendingFolders.Pop()

            ' Only immediate subfolders are queued here. They are processed on later iterations,
            ' the most recently pushed first.
            AddScanSubfolders(CurrentFolder, PendingFolders, CurrentProgressResult)
            CountMp3FilesInFolder(FullRootFolder, CurrentFolder, CurrentProgressResult, ScanFingerprintEntries, ProgressReporter)

            CountMp4FilesInFolder(FullRootFolder, CurrentFolder, CurrentProgressResult, ScanFingerprintEntries, ProgressReporter)

            ' ZIP entries enter the fingerprint only when requested, so a tree holding valid
            ' archives hashes differently with and without this flag.
            If IncludeZipMp3GFiles Then
                CountZipMp3GFilesInFolder(FullRootFolder, CurrentFolder, CurrentProgressResult, ScanFingerprintEntries, ProgressReporter)
            End If
        End While

        ' Computed once over all entries after the walk. An empty tree still yields a fixed
        ' 64-character hash rather than an empty fingerprint.
        CurrentProgressResult.ContentFingerprint = CalculateContentFingerprint(ScanFingerprintEntries)

        ' This final report catches counts past the last multiple of 250; e.g. 1,010 MP3s report
        ' at 250, 500, 750 and 1,000, and then 1,010 here.
        ReportScanProgress(CurrentProgressResult, ProgressReporter)

        Return CurrentProgressResult

    End Function
    'Scan pass for MP4 audio files.
    'This counts valid MP4 entries for content identity without probing media.
    Private Shared Sub CountMp4FilesInFolder(
    ByVal RootFolder As String,
    ByVal CurrentFolder As String,
    ByVal Result As LibraryScanResult,
    ByVal FingerprintEntries As List(Of String),
    ByVal ProgressReporter As IProgress(Of LibraryScanProgress))

        Dim FileList() As String

        ' A folder that cannot be listed counts as skipped and contributes no MP4 entries; the
        ' rest of the walk continues.
        Try
            FileList = Directory.GetFiles(CurrentFolder, "*.mp4", SearchOption.TopDirectoryOnly)
        Catch ex As UnauthorizedAccessException
            Result.FoldersSkipped += 1
            Return
        Catch ex As IOException
            Result.FoldersSkipped += 1
            Return
        End Try

        For Each MediaPath As String In FileList

            Dim FullMediaPath As String = Path.GetFullPath(MediaPath)

            ' Counted as checked before any file access, so a file that disappears mid-scan still
            ' raises Mp4FilesChecked but not ValidMp4Tracks.
            Result.Mp4FilesChecked += 1

            Try
                Dim MediaInfo As New FileInfo(FullMediaPath)
                Dim RelativeMediaPath As String =
                    Path.GetRelativePath(RootFolder, FullMediaPath).Replace("/"c, "\"c)

                ' Entry layout is MP4|relative path|byte length, e.g.
                ' "MP4|Disc1\Song.mp4|4200000". A resized file changes the fingerprint; a file
                ' rewritten at the same size does not.
                Dim FingerprintEntry As String =
                    "MP4|" & RelativeMediaPath & "|" & MediaInfo.Length.ToString()

                FingerprintEntries.Add(FingerprintEntry)

                ' Every readable MP4 counts as a valid track; the scan makes no audio check.
                Result.ValidTrackPairs += 1
                Result.ValidMp4Tracks += 1

            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try

            ' Mp4FilesChecked is cumulative across folders, so reports fire at every 250th MP4
            ' over the whole walk, not per folder.
            If Result.Mp4FilesChecked Mod 250 = 0 Then
                ReportScanProgress(Result, ProgressReporter)
            End If

        Next

    End Sub


    'Import pass for validated MP3+CDG pairs.
    'This registers or finds the track, records each physical location, and writes
    'the cheap file/lifecycle fields. Duration extraction is deliberately deferred.
    Public Shared Function ImportValidTrackPairs(
    ByVal RootFolder As String,
    ByVal ProgressReporter As IProgress(Of LibraryImportProgress),
    Optional ByVal FilenameFormat As String = "",
    Optional ByVal IncludeZipMp3GFiles As Boolean = False) As LibraryImportResult

        If String.IsNullOrWhiteSpace(RootFolder) Then
            Throw New ArgumentException("No karaoke folder has been selected.")
        End If

        If Not Directory.Exists(RootFolder) Then
            Throw New DirectoryNotFoundException("The selected karaoke folder cannot be found.")
        End If

        'Import must be filename-format aware, but old script commands can omit this
        'argument. In that case fall back to the default DiscArtistTitle format.
        Dim CurrentFilenameFormat As String = If(FilenameFormat, "").Trim()

        If String.IsNullOrWhiteSpace(CurrentFilenameFormat) Then
            CurrentFilenameFormat = LibraryFilenameFormatDiscArtistTitle
        End If

        ' The library marker is read from the drive root. The selected folder is then identified
        ' by the marker's LibraryKey together with its path relative to that root.
        Dim FullRootFolder As String = Path.GetFullPath(RootFolder)
        Dim DriveRoot As String = LibraryMarkerHelper.GetDriveRoot(FullRootFolder)

        If String.IsNullOrWhiteSpace(DriveRoot) Then
            Throw New InvalidOperationException("The drive root could not be identified.")
        End If

        'Resolve the selected root to the already-registered LibraryFolderID.
        'Import never discovers new biblio folders; use Register Biblio Folder and
        'Scan Selected Folder first so relative path storage has a fixed home.
        Dim MarkerInfo As LibraryMarkerHelper.LibraryMarkerInfo =
            LibraryMarkerHelper.ReadMarkerFromDriveRoot(DriveRoot)

        ' E.g. drive root "E:\" and folder "E:\Karaoke\Pop\" give "Karaoke\Pop". The trailing
        ' separator is trimmed so both spellings of the folder map to one key.
        Dim RelativeRootFolder As String =
            Path.GetRelativePath(DriveRoot, FullRootFolder).Replace("/"c, "\"c).TrimEnd("\"c)

        ' Selecting the drive root itself gives "." from GetRelativePath, and the guard maps an
        ' empty result to "." as well. PopulateMissingTrackDurations repeats this rule, so both
        ' passes resolve the same LibraryFolderID.
        If String.IsNullOrWhiteSpace(RelativeRootFolder) Then
            RelativeRootFolder = "."
        End If

        Dim RegisteredLibraryFolderID As Integer =
            DatabaseHelper.GetRegisteredLibraryFolderID(MarkerInfo.LibraryKey, RelativeRootFolder)

        ' 0 means no registration was found. Import refuses to create one, so stored relative
        ' paths always belong to a registered folder.
        If RegisteredLibraryFolderID = 0 Then
            Throw New InvalidOperationException(
            "The selected karaoke folder has not been registered in the local database." &
            Environment.NewLine &
            Environment.NewLine &
            "Run Scan Selected Folder before importing tracks.")
        End If

        Dim CurrentImportResult As New LibraryImportResult()
        Dim PendingFolders As New Stack(Of String)()

        PendingFolders.Push(FullRootFolder)

        'Keep the whole import in one database write gate so large imports do not
        'contend with small track-editing transactions.
        DatabaseHelper.EnterDatabaseWriteGate("")

        ' The gate is entered before the Try, so ExitDatabaseWriteGate in Finally runs only after
        ' a successful enter. Any exception inside still releases the gate.
        Try
            Using Connection As SqliteConnection = DatabaseHelper.GetConnection()
                ' Everything below runs in this one transaction. If any statement throws, Commit
                ' is never reached and disposing the transaction rolls it back, which also undoes
                ' the unavailable marking; the folder then keeps its previous state.
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()

                    'Clear the temporary lifecycle flag for everything in this import root first.
                    'Rows found during this pass are switched straight back to IsAvailable=1.
                    MarkLibraryFolderLocationsUnavailable(Connection, Transaction, RegisteredLibraryFolderID)

                    Using SelectTrackCommand As SqliteCommand = Connection.CreateCommand()
                        'Per-transaction duplicate guard. ON CONFLICT upserts the
                        'location but cannot "merge" it; we need the TrackID first.
                        SelectTrackCommand.Transaction = Transaction
                        ' Tracks are matched on normalised text plus MediaType, so the same song
                        ' as MP3G, MP4 and ZIP gets three separate Tracks rows. LIMIT 1 picks one
                        ' row if the table already holds several matches.
                        SelectTrackCommand.CommandText =
                        "SELECT TrackID FROM Tracks " &
                        "WHERE NormalisedDiscCode = $NormalisedDiscCode " &
                        "AND NormalisedArtist = $NormalisedArtist " &
                        "AND NormalisedTitle = $NormalisedTitle " &
                        "AND MediaType = $MediaType " &
                        "LIMIT 1;"

                        SelectTrackCommand.Parameters.Add("$NormalisedDiscCode", SqliteType.Text)
                        SelectTrackCommand.Parameters.Add("$NormalisedArtist", SqliteType.Text)
                        SelectTrackCommand.Parameters.Add("$NormalisedTitle", SqliteType.Text)
                        SelectTrackCommand.Parameters.Add("$MediaType", SqliteType.Text)

                        ' Prepared once and reused for every file. GetOrCreateTrackID overwrites
                        ' all four parameters before each execution, so no value carries over from
                        ' the previous file.
                        SelectTrackCommand.Prepare()

                        Using InsertTrackCommand As SqliteCommand = Connection.CreateCommand()
                            'Reuse the prepared insert command for every new Tracks row.
                            'ExecuteScalar returns the inserted TrackID.
                            InsertTrackCommand.Transaction = Transaction
                            InsertTrackCommand.CommandText =
                            "INSERT INTO Tracks " &
                            "(DiscCode, Artist, Title, MediaType, OriginalFilename, " &
                            "NormalisedDiscCode, NormalisedArtist, NormalisedTitle) " &
                            "VALUES " &
                            "($DiscCode, $Artist, $Title, $MediaType, $OriginalFilename, " &
                            "$NormalisedDiscCode, $NormalisedArtist, $NormalisedTitle); " &
                            "SELECT last_insert_rowid();"

                            InsertTrackCommand.Parameters.Add("$DiscCode", SqliteType.Text)
                            InsertTrackCommand.Parameters.Add("$Artist", SqliteType.Text)
                            InsertTrackCommand.Parameters.Add("$Title", SqliteType.Text)
                            InsertTrackCommand.Parameters.Add("$MediaType", SqliteType.Text)
                            InsertTrackCommand.Parameters.Add("$OriginalFilename", SqliteType.Text)
                            InsertTrackCommand.Parameters.Add("$NormalisedDiscCode", SqliteType.Text)
                            InsertTrackCommand.Parameters.Add("$NormalisedArtist", SqliteType.Text)
                            InsertTrackCommand.Parameters.Add("$NormalisedTitle", SqliteType.Text)

                            InsertTrackCommand.Prepare()

                            'The location table is unique per library/relative MP3 path.
                            'Re-importing the same location refreshes metadata/size/availability.
                            Using SaveLocationCommand As SqliteCommand = Connection.CreateCommand()
                                SaveLocationCommand.Transaction = Transaction
                                ' Keyed on LibraryFolderID plus RelativeMp3Path; MP4 and ZIP rows
                                ' store their own path in RelativeMp3Path, so one key column
                                ' serves all three media types. The update branch also replaces
                                ' TrackID, so a location whose filename now parses to a different
                                ' identity moves to that track.
                                SaveLocationCommand.CommandText =
                                "INSERT INTO TrackLocations " &
                                "(TrackID, LibraryFolderID, MediaType, RelativeMp3Path, RelativeCdgPath, " &
                                "Mp3FileSize, CdgFileSize, DurationSeconds, MediaLastWriteUtcTicks, IsAvailable, LastSeen) " &
                                "VALUES " &
                                "($TrackID, $LibraryFolderID, $MediaType, $RelativeMp3Path, $RelativeCdgPath, " &
                                "$Mp3FileSize, $CdgFileSize, $DurationSeconds, $MediaLastWriteUtcTicks, 1, CURRENT_TIMESTAMP) " &
                                "ON CONFLICT(LibraryFolderID, RelativeMp3Path) " &
                                "DO UPDATE SET " &
                                "TrackID = excluded.TrackID, " &
                                "MediaType = excluded.MediaType, " &
                                "RelativeCdgPath = excluded.RelativeCdgPath, " &
                                "Mp3FileSize = excluded.Mp3FileSize, " &
                                "CdgFileSize = excluded.CdgFileSize, " &
                                "DurationSeconds = excluded.DurationSeconds, " &
                                "MediaLastWriteUtcTicks = excluded.MediaLastWriteUtcTicks, " &
                                "IsAvailable = 1, " &
                                "LastSeen = CURRENT_TIMESTAMP;"

                                SaveLocationCommand.Parameters.Add("$TrackID", SqliteType.Integer)
                                SaveLocationCommand.Parameters.Add("$LibraryFolderID", SqliteType.Integer)
                                SaveLocationCommand.Parameters.Add("$MediaType", SqliteType.Text)
                                SaveLocationCommand.Parameters.Add("$RelativeMp3Path", SqliteType.Text)
                                SaveLocationCommand.Parameters.Add("$RelativeCdgPath", SqliteType.Text)
                                SaveLocationCommand.Parameters.Add("$Mp3FileSize", SqliteType.Integer)
                                SaveLocationCommand.Parameters.Add("$CdgFileSize", SqliteType.Integer)
                                SaveLocationCommand.Parameters.Add("$DurationSeconds", SqliteType.Integer)
                                SaveLocationCommand.Parameters.Add("$MediaLastWriteUtcTicks", SqliteType.Integer)

                                ' Each import helper sets all nine parameters before every
                                ' ExecuteNonQuery, two of them through
                                ' SetLocationDurationParameters.
                                SaveLocationCommand.Prepare()

                                ' Same depth-first stack walk as the scan. Each folder is listed
                                ' once per media type, and for ZIPs only when requested.
                                While PendingFolders.Count > 0
                                    Dim CurrentFolder As String = PendingFolders.Pop()

                                    AddImportSubfolders(CurrentFolder, PendingFolders, CurrentImportResult)
                                    ImportMp3FilesInFolder(FullRootFolder, CurrentFolder, RegisteredLibraryFolderID, SelectTrackCommand, InsertTrackCommand, SaveLocationCommand, CurrentImportResult, ProgressReporter, CurrentFilenameFormat)
                                    ImportMp4FilesInFolder(FullRootFolder, CurrentFolder, RegisteredLibraryFolderID, SelectTrackCommand, InsertTrackCommand, SaveLocationCommand, CurrentImportResult, ProgressReporter, CurrentFilenameFormat)
                                    If IncludeZipMp3GFiles Then
                                        ImportZipMp3GFilesInFolder(FullRootFolder, CurrentFolder, RegisteredLibraryFolderID, SelectTrackCommand, InsertTrackCommand, SaveLocationCommand, CurrentImportResult, ProgressReporter, CurrentFilenameFormat)
                                    End If
                                End While
                            End Using
                        End Using
                    End Using

                    'Lightweight post-action summary for this import root.
                    'Read these before Commit so they reflect the root's final state.
                    CurrentImportResult.AvailableTrackLocations = CountLibraryFolderLocations(Connection, Transaction, RegisteredLibraryFolderID, True)
                    ' These counts run inside the uncommitted transaction, so they see this
                    ' import's upserts; e.g. 120 available rows spread over 118 TrackIDs give 2.
                    CurrentImportResult.DuplicateTrackLocations = CountDuplicateLibraryFolderLocations(Connection, Transaction, RegisteredLibraryFolderID)
                    ' Rows still at IsAvailable=0 are locations from earlier imports that were not
                    ' found again in this pass.
                    CurrentImportResult.UnavailableTrackLocations = CountLibraryFolderLocations(Connection, Transaction, RegisteredLibraryFolderID, False)

                    Transaction.Commit()
                End Using
            End Using
        Finally
            DatabaseHelper.ExitDatabaseWriteGate()
        End Try

        ' Sent after the write gate is released. Mid-walk reports fire only at multiples of 250
        ' files or 100 ZIPs, so the final counts arrive here.
        ReportImportProgress(CurrentImportResult, ProgressReporter)

        Return CurrentImportResult

    End Function


    'Counts Tracks.TrackID values with more than one TrackLocation row for this
    'LibraryFolderID. It is intentionally conservative: conflicts with another
    'root, another disc or another division only mean "another TrackLocation
    'already exists for this Track", not that these locations are duplicates.
    Private Shared Function CountDuplicateLibraryFolderLocations(
    ByVal Connection As SqliteConnection,
    ByVal Transaction As SqliteTransaction,
    ByVal LibraryFolderID As Integer) As Integer

        ' Counts surplus rows rather than TrackIDs. One TrackID with three available locations
        ' adds 2, and two TrackIDs with two locations each also add 2 in total. Unavailable rows
        ' are ignored.
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText =
            "SELECT COUNT(*) - COUNT(DISTINCT TrackID) " &
            "FROM TrackLocations WHERE LibraryFolderID = $LibraryFolderID AND IsAvailable = 1;"

            Command.Parameters.AddWithValue("$LibraryFolderID", LibraryFolderID)

            Dim Value As Object = Command.ExecuteScalar()

            ' With no matching rows the expression is 0 minus 0; this check only guards the
            ' conversion below.
            If Value Is Nothing OrElse Value Is DBNull.Value Then
                Return 0
            End If

            Return Math.Max(0, Convert.ToInt32(Value))
        End Using
    End Function
    'Sets the DurationSeconds value for a TrackLocation row during import.
    '0 is treated as "known unavailable", not as "failed to process".
    Private Shared Sub SetLocationDurationParameters(
    ByVal SaveLocationCommand As SqliteCommand,
    ByVal LibraryFolderID As Integer,
    ByVal RelativeMediaPath As String,
    ByVal FullMediaPath As String,
    ByVal MediaType As String,
    ByVal MediaFileSize As Long,
    ByVal MediaLastWriteUtcTicks As Long,
    Optional ByVal ZipMp3EntryName As String = "")

        ' These defaults store a duration of 0 unless an existing row shows the media is
        ' unchanged.
        Dim DurationSeconds As Integer = 0
        Dim ExistingDurationSeconds As Integer = 0
        ' The -1 sentinels cannot equal a real file length or tick count, so a missing row or a
        ' failed lookup always forces DurationSeconds to 0.
        Dim ExistingFileSize As Long = -1
        Dim ExistingLastWriteUtcTicks As Long = -1

        Try
            ' Uses the save command's connection and transaction. It therefore sees rows upserted
            ' earlier in this import, and older rows just marked unavailable, which keep their
            ' previous duration, size and ticks.
            Using DurationCommand As SqliteCommand = SaveLocationCommand.Connection.CreateCommand()
                DurationCommand.Transaction = SaveLocationCommand.Transaction
                ' COALESCE turns NULL columns into 0, so a row without a duration reads as 0 and
                ' never counts as known.
                DurationCommand.CommandText =
                "SELECT COALESCE(DurationSeconds, 0), COALESCE(Mp3FileSize, 0), COALESCE(MediaLastWriteUtcTicks, 0) FROM TrackLocations " &
                "WHERE LibraryFolderID = $LibraryFolderID " &
                "AND RelativeMp3Path = $RelativeMp3Path " &
                "LIMIT 1;"

                DurationCommand.Parameters.AddWithValue("$LibraryFolderID", LibraryFolderID)
                DurationCommand.Parameters.AddWithValue("$RelativeMp3Path", RelativeMediaPath)

                Using DurationReader As SqliteDataReader = DurationCommand.ExecuteReader()
                    If DurationReader.Read() Then
                        ExistingDurationSeconds = Convert.ToInt32(DurationReader.GetValue(0))
                        ExistingFileSize = Convert.ToInt64(DurationReader.GetValue(1))
                        ExistingLastWriteUtcTicks = Convert.ToInt64(DurationReader.GetValue(2))
                    End If
                End Using
            End Using
        Catch
            ' Any read failure resets all three values, so the comparison below falls through to
            ' 0.
            ExistingDurationSeconds = 0
            ExistingFileSize = -1
            ExistingLastWriteUtcTicks = -1
        End Try

        ' Keeps the old duration only when it is positive and both the stored size and the
        ' last-write ticks match. E.g. 215 s stored with 5,120,000 bytes and unchanged ticks keeps
        ' 215; a rewritten file with new ticks stores 0 and is queued again by the duration pass.
        If ExistingDurationSeconds > 0 AndAlso
           ExistingFileSize = MediaFileSize AndAlso
           ExistingLastWriteUtcTicks = MediaLastWriteUtcTicks Then
            DurationSeconds = ExistingDurationSeconds
        Else
            DurationSeconds = 0
        End If

        ' Only these two parameters are set here; the caller sets the other seven beforehand.
        SaveLocationCommand.Parameters("$DurationSeconds").Value = DurationSeconds

        ' Stored on every upsert, so the next import can detect a changed file by its ticks even
        ' when the size is the same.
        SaveLocationCommand.Parameters("$MediaLastWriteUtcTicks").Value = MediaLastWriteUtcTicks
    End Sub
    'Reads an audio duration from an MP3 or MP4 file.
    '0 is used for unknown-but-valid media.
    Private Shared Function TryReadMediaDurationSeconds(
    ByVal MediaPath As String,
    ByVal MediaType As String,
    ByRef DurationSeconds As Integer) As Boolean

        ' Reset first, so every False return leaves the ByRef value at 0.
        DurationSeconds = 0

        ' A missing file returns False without opening a reader, and the duration pass simply
        ' counts it as unavailable.
        If String.IsNullOrWhiteSpace(MediaPath) OrElse
           Not File.Exists(MediaPath) Then
            Return False
        End If

        Try
            Dim Duration As TimeSpan = TimeSpan.Zero

            ' MP4 goes through MediaFoundationReader, which relies on Windows Media Foundation.
            ' Every other type, MP3G included, goes through AudioFileReader.
            If String.Equals(MediaType, "MP4", StringComparison.OrdinalIgnoreCase) Then
                Using Reader As New MediaFoundationReader(MediaPath)
                    Duration = Reader.TotalTime
                End Using
            Else
                Using Reader As New AudioFileReader(MediaPath)
                    Duration = Reader.TotalTime
                End Using
            End If

            ' A zero or negative length counts as unresolved rather than as a 0-second track.
            If Duration.TotalSeconds <= 0 Then
                Return False
            End If

            ' CInt rounds halves to the even neighbour, e.g. 214.5 s gives 214 and 215.5 s gives
            ' 216. Math.Max lifts anything that rounds to 0 up to 1, so a resolved track never
            ' stores 0.
            DurationSeconds = Math.Max(1, CInt(Duration.TotalSeconds))
            Return True

        Catch
            ' Decoder and file errors are swallowed, so one bad file cannot stop the parallel loop
            ' that calls this.
            DurationSeconds = 0
            Return False
        End Try
    End Function
    'Reads an audio duration from one exact MP3 entry inside a ZIP library.
    'Returns False when the archive/entry cannot be probed; DurationSeconds then stays 0.
    Private Shared Function TryReadZipMp3DurationSeconds(
    ByVal ZipPath As String,
    ByVal StoredMp3EntryName As String,
    ByRef DurationSeconds As Integer) As Boolean

        ' Reset first for the same reason as the file probe: every False return leaves 0.
        DurationSeconds = 0

        If String.IsNullOrWhiteSpace(ZipPath) OrElse
           Not File.Exists(ZipPath) Then
            Return False
        End If

        ' An empty entry name comes from a row whose packed entry names were blank; without a name
        ' there is nothing to match.
        If String.IsNullOrWhiteSpace(StoredMp3EntryName) Then
            Return False
        End If

        Try
            ' Stored names and archive names are both converted to forward slashes and compared
            ' case-insensitively, so "Disc1\Song.MP3" matches an entry listed as "disc1/song.mp3".
            Dim NormalisedEntryName As String =
                StoredMp3EntryName.Replace("\"c, "/"c).Trim()

            Using Archive As ZipArchive = ZipFile.OpenRead(ZipPath)
                Dim FoundEntry As ZipArchiveEntry = Nothing

                ' Linear search over the entry list; the first matching entry wins.
                For Each Entry As ZipArchiveEntry In Archive.Entries
                    If Entry IsNot Nothing Then
                        Dim CurrentEntryName As String =
                            (If(Entry.FullName, "")).Replace("\"c, "/"c).Trim()

                        If String.Equals(CurrentEntryName,
                                         NormalisedEntryName,
                                         StringComparison.OrdinalIgnoreCase) Then
                            FoundEntry = Entry
                            Exit For
                        End If
                    End If
                Next

                If FoundEntry Is Nothing Then
                    Return False
                End If

                ' The entry is decompressed into memory because a ZIP entry stream opened for
                ' reading cannot seek. Position is reset to 0 so the reader starts at the
                ' beginning of the audio.
                Using EntryStream As Stream = FoundEntry.Open()
                    Using MemoryAudio As New MemoryStream()
                        EntryStream.CopyTo(MemoryAudio)
                        MemoryAudio.Position = 0

                        ' Mp3FileReader is used directly because the pair check already required
                        ' an .mp3 extension. The same positive-length and rounding rules as the
                        ' file probe apply.
                        Using Reader As New Mp3FileReader(MemoryAudio)
                            Dim Duration As TimeSpan = Reader.TotalTime

                            If Duration.TotalSeconds <= 0 Then
                                Return False
                            End If

                            DurationSeconds = Math.Max(1, CInt(Duration.TotalSeconds))
                            Return True
                        End Using
                    End Using
                End Using
            End Using

        Catch
            DurationSeconds = 0
            Return False
        End Try
    End Function

    'Duration import pass.
    'This full pass records durations or 0 for known-unavailable media.
    Public Shared Function PopulateMissingTrackDurations(
    ByVal RootFolder As String,
    ByVal ProgressReporter As IProgress(Of DurationImportProgress)) As DurationImportResult

        ' Unlike the import, a blank root also throws DirectoryNotFoundException, so callers see
        ' one exception type for both cases.
        If String.IsNullOrWhiteSpace(RootFolder) OrElse
           Not Directory.Exists(RootFolder) Then

            Throw New DirectoryNotFoundException(
            "The selected karaoke folder cannot be found.")
        End If

        Dim FullRoot As String = Path.GetFullPath(RootFolder)
        Dim DriveRoot As String = LibraryMarkerHelper.GetDriveRoot(FullRoot)

        Dim MarkerInfo =
        LibraryMarkerHelper.ReadMarkerFromDriveRoot(DriveRoot)

        ' Same relative-root rule as ImportValidTrackPairs, so both passes resolve the same
        ' LibraryFolderID.
        Dim RelativeRoot As String =
        Path.GetRelativePath(
            DriveRoot,
            FullRoot
        ).Replace("/"c, "\"c).TrimEnd("\"c)

        If String.IsNullOrWhiteSpace(RelativeRoot) Then
            RelativeRoot = "."
        End If

        Dim LibraryFolderID As Integer =
        DatabaseHelper.GetRegisteredLibraryFolderID(
            MarkerInfo.LibraryKey,
            RelativeRoot
        )

        ' Negative IDs are rejected as well as 0.
        If LibraryFolderID <= 0 Then
            Throw New InvalidOperationException(
            "The selected karaoke folder has not been " &
            "registered in the local database."
        )
        End If

        ' Rows are copied into memory and the reader is closed before any probing, so no
        ' connection stays open during the slow parallel pass.
        Dim PendingItems As New List(Of PendingDurationItem)()

        Using Connection As SqliteConnection =
        DatabaseHelper.GetConnection()

            Using Command As SqliteCommand =
            Connection.CreateCommand()

                ' Selects available locations whose duration is NULL, 0 or negative. That includes
                ' rows the import reset because size or ticks changed, and rows an earlier
                ' duration pass could not resolve.
                Command.CommandText =
                "SELECT " &
                "TrackLocationID, " &
                "MediaType, " &
                "RelativeMp3Path, " &
                "RelativeCdgPath " &
                "FROM TrackLocations " &
                "WHERE LibraryFolderID = $LibraryFolderID " &
                "AND IsAvailable = 1 " &
                "AND COALESCE(DurationSeconds, 0) <= 0;"

                Command.Parameters.AddWithValue(
                "$LibraryFolderID",
                LibraryFolderID
            )

                Using Reader As SqliteDataReader =
                Command.ExecuteReader()

                    While Reader.Read()

                        Dim RelativeMp3Path As String =
                        Convert.ToString(
                            Reader("RelativeMp3Path")
                        )

                        Dim RelativeCdgPath As String =
                        Convert.ToString(
                            Reader("RelativeCdgPath")
                        )

                        Dim ZipMp3EntryName As String = ""

                        ' ZIP rows keep "mp3 entry|cdg entry" in this column, so the part before
                        ' the first pipe is the MP3 entry name. MP3G rows also produce a value
                        ' here, but only the ZIP probe reads it; MP4 rows leave it empty.
                        If Not String.IsNullOrWhiteSpace(RelativeCdgPath) Then
                            ZipMp3EntryName =
                            RelativeCdgPath.Split("|"c, StringSplitOptions.None)(0)
                        End If

                        ' The full path joins the selected root with the stored relative path. For
                        ' ZIP rows this is the archive itself, not the MP3 inside it.
                        PendingItems.Add(
                            New PendingDurationItem With {
                            .TrackLocationID =
                                Convert.ToInt32(
                                    Reader("TrackLocationID")
                                ),
                            .MediaType =
                                Convert.ToString(
                                    Reader("MediaType")
                                ),
                            .FullMediaPath =
                                Path.Combine(
                                    FullRoot,
                                    RelativeMp3Path
                                ),
                            .ZipMp3EntryName =
                                ZipMp3EntryName
                        }
                        )

                    End While

                End Using

            End Using

        End Using

        Dim Result As New DurationImportResult With {
        .TotalTracks = PendingItems.Count
    }

        ' Returns before the probe and write phases, so no write gate is taken when nothing is
        ' pending.
        If PendingItems.Count = 0 Then
            Return Result
        End If

        ' ConcurrentBag collects results from worker threads without an explicit lock. Order does
        ' not matter, because each update targets its own TrackLocationID.
        Dim ResolvedItems As New ConcurrentBag(Of ResolvedDurationItem)()

        ' Plain Integers shared by the worker threads. Every change goes through Interlocked, and
        ' every read during the loop goes through Volatile.
        Dim DurationsStored As Integer = 0
        Dim DurationsUnavailable As Integer = 0
        Dim TracksProcessed As Integer = 0

        ' Half the logical processors, capped at 4 and never below 1. 8 processors give 4, 6 give
        ' 3, and 2 give 1; 1 processor gives 0 from integer division, which Max lifts to 1.
        Dim ParallelOptions As New ParallelOptions With {
        .MaxDegreeOfParallelism =
            Math.Max(
                1,
                Math.Min(
                    4,
                    Environment.ProcessorCount \ 2
                )
            )
    }

        'Parallel probe pass only. Database access stays outside this loop.
        Parallel.ForEach(
        PendingItems,
        ParallelOptions,
        Sub(CurrentItem)

            Dim DurationSeconds As Integer = 0

            Dim DurationResolved As Boolean

            ' ZIP locations need the archive path plus the entry name. Every other media type is
            ' probed by file path, and its MediaType picks the reader.
            If String.Equals(
                CurrentItem.MediaType,
                LibraryMediaTypeZip,
                StringComparison.OrdinalIgnoreCase) Then

                DurationResolved =
                TryReadZipMp3DurationSeconds(
                    CurrentItem.FullMediaPath,
                    CurrentItem.ZipMp3EntryName,
                    DurationSeconds
                )

            Else

                DurationResolved =
                TryReadMediaDurationSeconds(
                    CurrentItem.FullMediaPath,
                    CurrentItem.MediaType,
                    DurationSeconds
                )

            End If

            ' Only positive durations are queued for writing. Unresolved items are counted and
            ' otherwise left untouched, so their rows keep a non-positive value and are selected
            ' again on the next call.
            If DurationResolved AndAlso
                DurationSeconds > 0 Then

                ResolvedItems.Add(
                    New ResolvedDurationItem With {
                        .TrackLocationID =
                            CurrentItem.TrackLocationID,
                        .DurationSeconds =
                            DurationSeconds
                    }
                )

                Threading.Interlocked.Increment(DurationsStored)

            Else

                Threading.Interlocked.Increment(DurationsUnavailable)

            End If

            ' Increment returns the new total, so each thread gets a distinct Processed value and
            ' exactly one thread reports each multiple of 25 and the final item; e.g. 60 items
            ' report at 25, 50 and 60.
            Dim Processed As Integer =
            Threading.Interlocked.Increment(TracksProcessed)

            If ProgressReporter IsNot Nothing Then

                If Processed Mod 25 = 0 OrElse
               Processed = PendingItems.Count Then

                    ' Report is called from worker threads, and the counters are read at that
                    ' moment. Stored plus unavailable can therefore briefly differ from
                    ' TracksProcessed while other threads are still running.
                    ProgressReporter.Report(
                        New DurationImportProgress With {
                            .TotalTracks =
                                PendingItems.Count,
                            .TracksProcessed =
                                Processed,
                            .DurationsStored =
                                Threading.Volatile.Read(DurationsStored),
                            .DurationsUnavailable =
                                Threading.Volatile.Read(DurationsUnavailable)
                        }
                    )

                End If

            End If

        End Sub
    )

        'Write pass. Do not hold the database write gate while probing files.
        DatabaseHelper.EnterDatabaseWriteGate("")

        ' The gate is taken only after all probing has finished, so other writers wait only for
        ' the batch of UPDATEs.
        Try

            Using Connection As SqliteConnection =
            DatabaseHelper.GetConnection()

                Using Transaction As SqliteTransaction =
                Connection.BeginTransaction()

                    Using UpdateCommand As SqliteCommand =
                    Connection.CreateCommand()

                        UpdateCommand.Transaction = Transaction

                        ' Updates by TrackLocationID only. If nothing resolved, the transaction
                        ' commits with no changes.
                        UpdateCommand.CommandText =
                        "UPDATE TrackLocations " &
                        "SET DurationSeconds = $DurationSeconds " &
                        "WHERE TrackLocationID = $TrackLocationID;"

                        UpdateCommand.Parameters.Add(
                        "$DurationSeconds",
                        SqliteType.Integer
                    )

                        UpdateCommand.Parameters.Add(
                        "$TrackLocationID",
                        SqliteType.Integer
                    )

                        UpdateCommand.Prepare()

                        ' All resolved durations are written in the same transaction, so a failure
                        ' on any update rolls back all of them.
                        For Each CurrentItem In ResolvedItems

                            UpdateCommand.Parameters(
                            "$DurationSeconds"
                        ).Value =
                            CurrentItem.DurationSeconds

                            UpdateCommand.Parameters(
                            "$TrackLocationID"
                        ).Value =
                            CurrentItem.TrackLocationID

                            UpdateCommand.ExecuteNonQuery()

                        Next

                    End Using

                    Transaction.Commit()

                End Using

            End Using

        Finally
            DatabaseHelper.ExitDatabaseWriteGate()
        End Try

        ' Read after Parallel.ForEach has returned and every worker has finished, so the totals
        ' are final and add up to TotalTracks.
        Result.DurationsStored =
        DurationsStored

        Result.DurationsUnavailable =
        DurationsUnavailable

        Return Result

    End Function

    'Import inserts/refreshes TrackLocations for one whole LibraryFolderID.
    'Older rows for the same root therefore receive a temporary IsAvailable=0 at
    'the start of the import transaction. Rows that are found again during the
    'current pass are switched back to IsAvailable=1 by the normal upsert.
    'The global Tracks table is deliberately not changed here; MediaType is part
    'of TrackLocations because MP3G/MP4 are different physical locations even
    'when they point to the same logical Track.
    Private Shared Sub MarkLibraryFolderLocationsUnavailable(
    ByVal Connection As SqliteConnection,
    ByVal Transaction As SqliteTransaction,
    ByVal LibraryFolderID As Integer)

        ' Flags every location of this folder regardless of media type. A type skipped in this
        ' pass, e.g. ZIPs when IncludeZipMp3GFiles is False, therefore ends the import marked
        ' unavailable.
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText =
                 "UPDATE TrackLocations SET IsAvailable = 0 " &
                 "WHERE LibraryFolderID = $LibraryFolderID;"

            Command.Parameters.AddWithValue("$LibraryFolderID", LibraryFolderID)
            Command.ExecuteNonQuery()
        End Using

    End Sub
    ''' <summary>
    ''' Counts one folder's locations in one availability state. Callers run it inside the import
    ''' transaction, so it sees uncommitted upserts.
    ''' </summary>
    Private Shared Function CountLibraryFolderLocations(
    ByVal Connection As SqliteConnection,
    ByVal Transaction As SqliteTransaction,
    ByVal LibraryFolderID As Integer,
    ByVal IsAvailable As Boolean) As Integer

        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText =
               "SELECT COUNT(*) FROM TrackLocations " &
               "WHERE LibraryFolderID = $LibraryFolderID AND IsAvailable = $IsAvailable;"

            Command.Parameters.AddWithValue("$LibraryFolderID", LibraryFolderID)
            ' The Boolean is mapped to 1 or 0, matching the integer flag written by the upsert and
            ' by the unavailable marking.
            Command.Parameters.AddWithValue("$IsAvailable", If(IsAvailable, 1, 0))

            Dim Value As Object = Command.ExecuteScalar()

            Return Convert.ToInt32(Value)
        End Using

    End Function

    'Returns the number of logical rows in Tracks.
    Public Shared Function GetStoredTrackCount() As Integer
        ' Counts every Tracks row across all folders and media types, including tracks whose
        ' locations are all unavailable. Runs on its own connection without the write gate.
        Using Connection As SqliteConnection = DatabaseHelper.GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT COUNT(*) FROM Tracks;"
                Dim Value As Object = Command.ExecuteScalar()
                Return Convert.ToInt32(Value)
            End Using
        End Using
    End Function

    'Adds sub-folders to the folder list so that the scan can be continued.
    Private Shared Sub AddScanSubfolders(CurrentFolder As String, PendingFolders As Stack(Of String), Result As LibraryScanResult)
        Try
            ' Only immediate subfolders are pushed; deeper levels are found when each one is
            ' popped. A folder that cannot be listed adds to FoldersSkipped, and its subtree is
            ' not visited.
            Dim SubFolders As String() = Directory.GetDirectories(CurrentFolder)
            For i As Integer = 0 To SubFolders.Length - 1
                PendingFolders.Push(SubFolders(i))
            Next
        Catch ex As UnauthorizedAccessException
            Result.FoldersSkipped += 1
        Catch ex As IOException
            Result.FoldersSkipped += 1
        End Try
    End Sub

    'Selects a list of Mp3 files in the current folder.
    Private Shared Sub CountMp3FilesInFolder(ByVal RootFolder As String, CurrentFolder As String, Result As LibraryScanResult, FingerprintEntries As List(Of String), ProgressReporter As IProgress(Of LibraryScanProgress))
        Dim FileList As String()

        Try
            FileList = Directory.GetFiles(CurrentFolder, "*.mp3", SearchOption.TopDirectoryOnly)
        Catch ex As UnauthorizedAccessException
            Result.FoldersSkipped += 1
            Return
        Catch ex As IOException
            Result.FoldersSkipped += 1
            Return
        End Try

        'For each MP3, the CDG (file of same name) is checked for.
        'If it is found, the pair info is added to the Fingerprint list.

        For i As Integer = 0 To FileList.Length - 1

            Dim MP3Path As String = Path.GetFullPath(FileList(i))
            ' The CDG partner must have the same folder and base name; ChangeExtension swaps only
            ' the extension, so Disc1\Song.mp3 looks for Disc1\Song.cdg.
            Dim CDGPath As String = Path.ChangeExtension(MP3Path, ".cdg")

            Result.Mp3FilesChecked += 1

            If File.Exists(CDGPath) Then
                Try
                    Dim MP3Info As New FileInfo(MP3Path)
                    Dim CDGInfo As New FileInfo(CDGPath)
                    Dim RelativeMp3Path As String = Path.GetRelativePath(RootFolder, MP3Path).Replace("/"c, "\"c)
                    Dim RelativeCdgPath As String = Path.GetRelativePath(RootFolder, CDGPath).Replace("/"c, "\"c)
                    ' Entry layout is MP3G|mp3 path|mp3 size|cdg path|cdg size, with all paths
                    ' relative and backslash-separated. A size change in either file changes the
                    ' fingerprint.
                    Dim FingerprintEntry As String = "MP3G|" & RelativeMp3Path & "|" & MP3Info.Length.ToString() & "|" & RelativeCdgPath & "|" & CDGInfo.Length.ToString()
                    FingerprintEntries.Add(FingerprintEntry)
                    Result.ValidTrackPairs += 1
                    Result.ValidMp3GTracks += 1
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Else
                ' An MP3 without a CDG counts as missing and adds nothing to the fingerprint.
                Result.MissingCdgFiles += 1
            End If

            'Report progress every 250 MP3 files found, so that neither
            'long delays, nor too many progress reports are given.

            If Result.Mp3FilesChecked Mod 250 = 0 Then
                ReportScanProgress(Result, ProgressReporter)
            End If

        Next

    End Sub

    'The format of the Fingerprint is fixed so that the SHA-256 hash is always produced the same way by all computers.
    'Do not change these lines of code unless you really DO want to generate a new hash value.
    Private Shared Function CalculateContentFingerprint(FingerprintEntries As List(Of String)) As String
        ' Sorting with the ordinal comparer makes the hash independent of folder walk order and of
        ' culture. The sort is in place, so it also reorders the caller's list.
        FingerprintEntries.Sort(StringComparer.Ordinal)
        ' Joined with LF only, with no trailing separator, so the text does not depend on the
        ' platform's newline.
        Dim FingerprintText As String = String.Join(vbLf, FingerprintEntries)
        ' UTF-8 makes non-ASCII filenames hash to the same bytes on every machine.
        Dim Buffer As Byte() = Encoding.UTF8.GetBytes(FingerprintText)
        Using Analyser As SHA256 = SHA256.Create()
            Dim Hash As Byte() = Analyser.ComputeHash(Buffer)
            ' BitConverter, less its dashes, gives 64 upper-case hex characters for the 32-byte
            ' SHA-256 hash.
            Return BitConverter.ToString(Hash).Replace("-", "")
        End Using
    End Function

    'A copy of the current scan state is passed back to the caller here.
    Private Shared Sub ReportScanProgress(Result As LibraryScanResult, ProgressReporter As IProgress(Of LibraryScanProgress))
        ' A fresh object is built for each report. A receiver that handles it later, as
        ' Progress(Of T) does by posting to its captured context, still sees the counts as of this
        ' moment.
        If ProgressReporter IsNot Nothing Then
            Dim CurrentProgress As New LibraryScanProgress With {
                    .Mp3FilesChecked = Result.Mp3FilesChecked,
                    .Mp4FilesChecked = Result.Mp4FilesChecked,
                    .ZipFilesChecked = Result.ZipFilesChecked,
                    .ValidTrackPairs = Result.ValidTrackPairs,
                    .ValidMp3GTracks = Result.ValidMp3GTracks,
                    .ValidMp4Tracks = Result.ValidMp4Tracks,
                    .ValidZipMp3GTracks = Result.ValidZipMp3GTracks,
                    .MissingCdgFiles = Result.MissingCdgFiles,
                    .InvalidZipFiles = Result.InvalidZipFiles,
                    .FoldersSkipped = Result.FoldersSkipped
                }
            ProgressReporter.Report(CurrentProgress)
        End If
    End Sub

    'Adds sub-folders to the import folder list so that the import can be continued.
    Private Shared Sub AddImportSubfolders(
    ByVal CurrentFolder As String,
    ByVal PendingFolders As Stack(Of String),
    ByVal Result As LibraryImportResult)

        ' Same as the scan version, but counts unreadable folders into the import result.
        Try
            Dim SubFolders As String() = Directory.GetDirectories(CurrentFolder)

            For i As Integer = 0 To SubFolders.Length - 1
                PendingFolders.Push(SubFolders(i))
            Next

        Catch ex As UnauthorizedAccessException
            Result.FoldersSkipped += 1

        Catch ex As IOException
            Result.FoldersSkipped += 1
        End Try
    End Sub

    'Import valid MP3+CDG pairs found in the current folder into the local SQLite database.
    'This first pass reads file metadata and TrackLocation/Tracks, but deliberately
    'does not parse media durations. Duration population is a later, separate pass.
    Private Shared Sub ImportMp3FilesInFolder(
    ByVal RootFolder As String,
    ByVal CurrentFolder As String,
    ByVal LibraryFolderID As Integer,
    ByVal SelectTrackCommand As SqliteCommand,
    ByVal InsertTrackCommand As SqliteCommand,
    ByVal SaveLocationCommand As SqliteCommand,
    ByVal Result As LibraryImportResult,
    ByVal ProgressReporter As IProgress(Of LibraryImportProgress),
    ByVal FilenameFormat As String)

        Dim FileList As String()

        Try
            FileList = Directory.GetFiles(CurrentFolder, "*.mp3", SearchOption.TopDirectoryOnly)
        Catch ex As UnauthorizedAccessException
            Result.FoldersSkipped += 1
            Return
        Catch ex As IOException
            Result.FoldersSkipped += 1
            Return
        End Try

        For i As Integer = 0 To FileList.Length - 1

            Dim MP3Path As String = Path.GetFullPath(FileList(i))
            Dim CDGPath As String = Path.ChangeExtension(MP3Path, ".cdg")

            Result.Mp3FilesChecked += 1

            If File.Exists(CDGPath) Then
                Try
                    ' Counted as valid as soon as the CDG exists, before parsing or any database
                    ' work.
                    Result.ValidTrackPairs += 1
                    Result.ValidMp3GTracks += 1

                    'Parse the logical track identity and get TrackID
                    'from the canonical Tracks table.

                    Dim DiscCode As String
                    Dim Artist As String
                    Dim Title As String

                    ' Identity comes from the MP3 filename alone. The CDG name always matches,
                    ' because it was derived from the MP3 path.
                    ParseTrackFilename(MP3Path, DiscCode, Artist, Title, FilenameFormat)

                    ' Tracks are matched on these normalised forms; the display forms are only
                    ' stored when a new row is inserted.
                    Dim NormalisedDiscCode As String = NormaliseSearchText(DiscCode)
                    Dim NormalisedArtist As String = NormaliseSearchText(Artist)
                    Dim NormalisedTitle As String = NormaliseSearchText(Title)

                    ' E.g. two copies of "SC1001 - Artist - Song.mp3" in different subfolders: the
                    ' first inserts a Tracks row, the second reuses its TrackID and adds to
                    ' ExistingTracksSkipped, and each gets its own TrackLocations row.
                    Dim TrackID As Integer = GetOrCreateTrackID(MP3Path, "MP3G", DiscCode, Artist, Title, NormalisedDiscCode, NormalisedArtist, NormalisedTitle, SelectTrackCommand, InsertTrackCommand, Result)

                    'Save the physical media location and currently known file metadata.

                    Dim RelativeMp3Path As String = Path.GetRelativePath(RootFolder, MP3Path).Replace("/"c, "\"c)
                    Dim RelativeCdgPath As String = Path.GetRelativePath(RootFolder, CDGPath).Replace("/"c, "\"c)

                    ' A file removed since the listing throws FileNotFoundException, which is an
                    ' IOException, so only this file is skipped.
                    Dim MP3Info As New FileInfo(MP3Path)
                    Dim CDGInfo As New FileInfo(CDGPath)

                    SaveLocationCommand.Parameters("$TrackID").Value = TrackID
                    SaveLocationCommand.Parameters("$LibraryFolderID").Value = LibraryFolderID
                    SaveLocationCommand.Parameters("$MediaType").Value = "MP3G"
                    SaveLocationCommand.Parameters("$RelativeMp3Path").Value = RelativeMp3Path
                    SaveLocationCommand.Parameters("$RelativeCdgPath").Value = RelativeCdgPath
                    SaveLocationCommand.Parameters("$Mp3FileSize").Value = MP3Info.Length
                    SaveLocationCommand.Parameters("$CdgFileSize").Value = CDGInfo.Length
                    ' Ticks come from the MP3 only, so a changed CDG beside an unchanged MP3 keeps
                    ' the stored duration, which depends only on the audio.
                    SetLocationDurationParameters(
                    SaveLocationCommand,
                    LibraryFolderID,
                    RelativeMp3Path,
                    MP3Path,
                    "MP3G",
                    MP3Info.Length,
                    MP3Info.LastWriteTimeUtc.Ticks)
                    ' Inserts or refreshes the location and sets IsAvailable back to 1, undoing
                    ' the marking made at the start of the import.
                    SaveLocationCommand.ExecuteNonQuery()

                Catch ex As UnauthorizedAccessException
                Catch ex As IOException
                End Try
            Else
                Result.MissingCdgFiles += 1
            End If

            If Result.Mp3FilesChecked Mod 250 = 0 Then
                ReportImportProgress(Result, ProgressReporter)
            End If

        Next

    End Sub
    'Import audio-only MP4 files into the local SQLite database.
    'This creates Tracks and TrackLocations rows, but deliberately does not probe
    'media durations here. DurationSeconds stays unknown until the separate duration
    'population pass.
    Private Shared Sub ImportMp4FilesInFolder(
    ByVal RootFolder As String,
    ByVal CurrentFolder As String,
    ByVal LibraryFolderID As Integer,
    ByVal SelectTrackCommand As SqliteCommand,
    ByVal InsertTrackCommand As SqliteCommand,
    ByVal SaveLocationCommand As SqliteCommand,
    ByVal Result As LibraryImportResult,
    ByVal ProgressReporter As IProgress(Of LibraryImportProgress),
    ByVal FilenameFormat As String)

        Dim FileList As String()

        Try
            FileList = Directory.GetFiles(CurrentFolder, "*.mp4", SearchOption.TopDirectoryOnly)
        Catch ex As UnauthorizedAccessException
            Result.FoldersSkipped += 1
            Return
        Catch ex As IOException
            Result.FoldersSkipped += 1
            Return
        End Try

        For i As Integer = 0 To FileList.Length - 1

            Dim MP4Path As String = Path.GetFullPath(FileList(i))

            Result.Mp4FilesChecked += 1

            Try
                ' Every MP4 file counts as valid; no content check is made.
                Result.ValidTrackPairs += 1
                Result.ValidMp4Tracks += 1

                'Parse the logical track identity and get TrackID
                'from the canonical Tracks table.

                Dim DiscCode As String
                Dim Artist As String
                Dim Title As String

                ' Parsed with the same format as MP3 names, so one filename convention covers
                ' every media type in a folder.
                ParseTrackFilename(MP4Path, DiscCode, Artist, Title, FilenameFormat)

                Dim NormalisedDiscCode As String = NormaliseSearchText(DiscCode)
                Dim NormalisedArtist As String = NormaliseSearchText(Artist)
                Dim NormalisedTitle As String = NormaliseSearchText(Title)

                Dim TrackID As Integer = GetOrCreateTrackID(
                MP4Path,
                "MP4",
                DiscCode,
                Artist,
                Title,
                NormalisedDiscCode,
                NormalisedArtist,
                NormalisedTitle,
                SelectTrackCommand,
                InsertTrackCommand,
                Result
            )
                'Save the physical media location and currently known file metadata.
                Dim RelativeMp4Path As String =
                Path.GetRelativePath(RootFolder, MP4Path).Replace("/"c, "\"c)

                Dim MP4Info As New FileInfo(MP4Path)

                SaveLocationCommand.Parameters("$TrackID").Value = TrackID
                SaveLocationCommand.Parameters("$LibraryFolderID").Value = LibraryFolderID
                SaveLocationCommand.Parameters("$MediaType").Value = "MP4"
                ' The MP4 path goes into RelativeMp3Path because that column is half of the
                ' upsert's conflict key.
                SaveLocationCommand.Parameters("$RelativeMp3Path").Value = RelativeMp4Path
                ' No CDG, so an empty path and zero size. The duration pass then derives an empty
                ' ZIP entry name for this row and probes the file directly.
                SaveLocationCommand.Parameters("$RelativeCdgPath").Value = ""
                SaveLocationCommand.Parameters("$Mp3FileSize").Value = MP4Info.Length
                SaveLocationCommand.Parameters("$CdgFileSize").Value = 0
                SetLocationDurationParameters(
                SaveLocationCommand,
                LibraryFolderID,
                RelativeMp4Path,
                MP4Path,
                "MP4",
                MP4Info.Length,
                MP4Info.LastWriteTimeUtc.Ticks)
                SaveLocationCommand.ExecuteNonQuery()

            Catch ex As UnauthorizedAccessException
            Catch ex As IOException
            End Try

            If Result.Mp4FilesChecked Mod 250 = 0 Then
                ReportImportProgress(Result, ProgressReporter)
            End If

        Next

    End Sub


    'Gets an existing TrackID from Tracks, or creates a new Tracks row.
    'This intentionally does not check TrackLocations because the logical track
    'identity is separate from the physical file location.
    Private Shared Function GetOrCreateTrackID(
    ByVal FilePath As String,
    ByVal MediaType As String,
    ByVal DiscCode As String,
    ByVal Artist As String,
    ByVal Title As String,
    ByVal NormalisedDiscCode As String,
    ByVal NormalisedArtist As String,
    ByVal NormalisedTitle As String,
    ByVal SelectTrackCommand As SqliteCommand,
    ByVal InsertTrackCommand As SqliteCommand,
    ByVal Result As LibraryImportResult) As Integer

        ' Canonicalises the type before lookup: "mp4" becomes "MP4", "Zip" or "ZIPMP3G" in any
        ' case becomes "Zip", and anything else, including null or blank, becomes "MP3G".
        Dim ActualMediaType As String = If(MediaType, "").Trim()
        If String.Equals(ActualMediaType, "MP4", StringComparison.OrdinalIgnoreCase) Then
            ActualMediaType = "MP4"
        ElseIf String.Equals(ActualMediaType, LibraryMediaTypeZip, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(ActualMediaType, "ZIPMP3G", StringComparison.OrdinalIgnoreCase) Then
            ActualMediaType = LibraryMediaTypeZip
        Else
            ActualMediaType = "MP3G"
        End If

        SelectTrackCommand.Parameters("$NormalisedDiscCode").Value = NormalisedDiscCode
        SelectTrackCommand.Parameters("$NormalisedArtist").Value = NormalisedArtist
        SelectTrackCommand.Parameters("$NormalisedTitle").Value = NormalisedTitle
        SelectTrackCommand.Parameters("$MediaType").Value = ActualMediaType

        ' ExecuteScalar yields Nothing when no row matches.
        Dim ExistingTrackObject As Object = SelectTrackCommand.ExecuteScalar()

        If ExistingTrackObject IsNot Nothing AndAlso ExistingTrackObject IsNot DBNull.Value Then
            ' Counts every reuse, including a second file in the same import that parsed to the
            ' same identity, so this is not limited to tracks from earlier imports.
            Result.ExistingTracksSkipped += 1
            Return Convert.ToInt32(ExistingTrackObject)
        End If

        InsertTrackCommand.Parameters("$DiscCode").Value = DiscCode
        InsertTrackCommand.Parameters("$Artist").Value = Artist
        InsertTrackCommand.Parameters("$Title").Value = Title
        InsertTrackCommand.Parameters("$MediaType").Value = ActualMediaType
        ' Records the filename of whichever file first created the track; later matches never
        ' update it.
        InsertTrackCommand.Parameters("$OriginalFilename").Value = Path.GetFileName(FilePath)
        InsertTrackCommand.Parameters("$NormalisedDiscCode").Value = NormalisedDiscCode
        InsertTrackCommand.Parameters("$NormalisedArtist").Value = NormalisedArtist
        InsertTrackCommand.Parameters("$NormalisedTitle").Value = NormalisedTitle

        Dim NewTrackObject As Object = InsertTrackCommand.ExecuteScalar()

        ' The returned rowid becomes the TrackID for the location upsert.
        Result.TracksInserted += 1

        Return Convert.ToInt32(NewTrackObject)
    End Function

    'Counts ZIP files that hold exactly one valid MP3+CDG pair and adds each
    'valid archive to the fingerprint list; other archives count as invalid.
    Private Shared Sub CountZipMp3GFilesInFolder(
    ByVal RootFolder As String,
    ByVal CurrentFolder As String,
    ByVal Result As LibraryScanResult,
    ByVal FingerprintEntries As List(Of String),
    ByVal ProgressReporter As IProgress(Of LibraryScanProgress))

        Dim FileList As String()

        Try
            FileList = Directory.GetFiles(CurrentFolder, "*.zip", SearchOption.TopDirectoryOnly)
        Catch ex As UnauthorizedAccessException
            Result.FoldersSkipped += 1
            Return
        Catch ex As IOException
            Result.FoldersSkipped += 1
            Return
        End Try

        For i As Integer = 0 To FileList.Length - 1

            Dim ZipPath As String = Path.GetFullPath(FileList(i))

            Result.ZipFilesChecked += 1

            Try
                Dim Mp3EntryName As String = ""
                Dim CdgEntryName As String = ""
                Dim Mp3EntrySize As Long = 0
                Dim CdgEntrySize As Long = 0

                ' Opening and validating the archive can throw InvalidDataException for corrupt
                ' data, which is caught below and counted as an invalid ZIP.
                If TryGetSingleMp3GPairFromZip(ZipPath, Mp3EntryName, CdgEntryName, Mp3EntrySize, CdgEntrySize) Then

                    Dim RelativeZipPath As String =
                    Path.GetRelativePath(RootFolder, ZipPath).Replace("/"c, "\"c)

                    Dim ZipInfo As New FileInfo(ZipPath)

                    ' Entry layout is ZIPMP3G|zip path|zip size|mp3 entry|mp3 size|cdg entry|cdg
                    ' size. Entry sizes are uncompressed lengths, so changes to the archive size
                    ' or to the content size both alter the hash.
                    Dim FingerprintEntry As String =
                    "ZIPMP3G|" & RelativeZipPath & "|" &
                    ZipInfo.Length.ToString() & "|" &
                    Mp3EntryName & "|" &
                    Mp3EntrySize.ToString() & "|" &
                    CdgEntryName & "|" &
                    CdgEntrySize.ToString()

                    FingerprintEntries.Add(FingerprintEntry)
                    Result.ValidTrackPairs += 1
                    Result.ValidZipMp3GTracks += 1
                Else
                    Result.InvalidZipFiles += 1
                End If

            Catch ex As InvalidDataException
                Result.InvalidZipFiles += 1
            Catch ex As IOException
                Result.InvalidZipFiles += 1
            Catch ex As UnauthorizedAccessException
                Result.InvalidZipFiles += 1
            End Try

            ' ZIPs report every 100 rather than every 250, since each one is opened and its entry
            ' list read.
            If Result.ZipFilesChecked Mod 100 = 0 Then
                ReportScanProgress(Result, ProgressReporter)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Imports each single-pair ZIP as one ZIP location: the archive path is the location key, and
    ''' the two entry names are packed into RelativeCdgPath.
    ''' </summary>
    Private Shared Sub ImportZipMp3GFilesInFolder(
    ByVal RootFolder As String,
    ByVal CurrentFolder As String,
    ByVal LibraryFolderID As Integer,
    ByVal SelectTrackCommand As SqliteCommand,
    ByVal InsertTrackCommand As SqliteCommand,
    ByVal SaveLocationCommand As SqliteCommand,
    ByVal Result As LibraryImportResult,
    ByVal ProgressReporter As IProgress(Of LibraryImportProgress),
    ByVal FilenameFormat As String)

        Dim FileList As String()

        Try
            FileList = Directory.GetFiles(CurrentFolder, "*.zip", SearchOption.TopDirectoryOnly)
        Catch ex As UnauthorizedAccessException
            Result.FoldersSkipped += 1
            Return
        Catch ex As IOException
            Result.FoldersSkipped += 1
            Return
        End Try

        For i As Integer = 0 To FileList.Length - 1

            Dim ZipPath As String = Path.GetFullPath(FileList(i))

            Result.ZipFilesChecked += 1

            Try
                Dim Mp3EntryName As String = ""
                Dim CdgEntryName As String = ""
                Dim Mp3EntrySize As Long = 0
                Dim CdgEntrySize As Long = 0

                ' Rejected archives are counted and skipped before any parsing or database work.
                If Not TryGetSingleMp3GPairFromZip(ZipPath, Mp3EntryName, CdgEntryName, Mp3EntrySize, CdgEntrySize) Then
                    Result.InvalidZipFiles += 1
                    Continue For
                End If

                Result.ValidTrackPairs += 1
                Result.ValidZipMp3GTracks += 1

                Dim DiscCode As String = ""
                Dim Artist As String = ""
                Dim Title As String = ""

                ' Identity comes from the ZIP filename, not from the entry names inside it.
                ParseTrackFilename(ZipPath, DiscCode, Artist, Title, FilenameFormat)

                Dim NormalisedDiscCode As String = NormaliseSearchText(DiscCode)
                Dim NormalisedArtist As String = NormaliseSearchText(Artist)
                Dim NormalisedTitle As String = NormaliseSearchText(Title)

                Dim TrackID As Integer = GetOrCreateTrackID(
                ZipPath,
                LibraryMediaTypeZip,
                DiscCode,
                Artist,
                Title,
                NormalisedDiscCode,
                NormalisedArtist,
                NormalisedTitle,
                SelectTrackCommand,
                InsertTrackCommand,
                Result
            )

                Dim RelativeZipPath As String =
                Path.GetRelativePath(RootFolder, ZipPath).Replace("/"c, "\"c)

                Dim ZipInfo As New FileInfo(ZipPath)

                SaveLocationCommand.Parameters("$TrackID").Value = TrackID
                SaveLocationCommand.Parameters("$LibraryFolderID").Value = LibraryFolderID
                SaveLocationCommand.Parameters("$MediaType").Value = LibraryMediaTypeZip
                SaveLocationCommand.Parameters("$RelativeMp3Path").Value = RelativeZipPath
                ' Packs "mp3 entry|cdg entry", e.g. "Song.mp3|Song.cdg".
                ' PopulateMissingTrackDurations splits on the first pipe to recover the MP3 entry
                ' name.
                SaveLocationCommand.Parameters("$RelativeCdgPath").Value = Mp3EntryName & "|" & CdgEntryName
                ' The size columns hold uncompressed entry sizes, not the archive size.
                SaveLocationCommand.Parameters("$Mp3FileSize").Value = Mp3EntrySize
                SaveLocationCommand.Parameters("$CdgFileSize").Value = CdgEntrySize
                ' Duration reuse compares the MP3 entry size with the archive's last-write ticks.
                ' Rewriting the archive therefore resets the duration even when the MP3 entry is
                ' unchanged.
                SetLocationDurationParameters(
                SaveLocationCommand,
                LibraryFolderID,
                RelativeZipPath,
                ZipPath,
                LibraryMediaTypeZip,
                Mp3EntrySize,
                ZipInfo.LastWriteTimeUtc.Ticks,
                Mp3EntryName)
                SaveLocationCommand.ExecuteNonQuery()

            Catch ex As InvalidDataException
                Result.InvalidZipFiles += 1
            Catch ex As UnauthorizedAccessException
                Result.InvalidZipFiles += 1
            Catch ex As IOException
                Result.InvalidZipFiles += 1
            End Try

            If Result.ZipFilesChecked Mod 100 = 0 Then
                ReportImportProgress(Result, ProgressReporter)
            End If

        Next

    End Sub
    'A ZIP is only accepted as one Track when it contains exactly one usable MP3
    'and exactly one usable CDG, and both files use the same base filename.
    'Directory entries are ignored.
    Private Shared Function TryGetSingleMp3GPairFromZip(
    ByVal ZipPath As String,
    ByRef Mp3EntryName As String,
    ByRef CdgEntryName As String,
    ByRef Mp3EntrySize As Long,
    ByRef CdgEntrySize As Long) As Boolean

        ' Outputs are cleared first, so a False return never leaves values from a previous
        ' archive.
        Mp3EntryName = ""
        CdgEntryName = ""
        Mp3EntrySize = 0
        CdgEntrySize = 0

        ' OpenRead exceptions, such as InvalidDataException for a damaged archive, are not caught
        ' here and reach the caller.
        Using Archive As ZipArchive = ZipFile.OpenRead(ZipPath)

            Dim Mp3Entries As New List(Of ZipArchiveEntry)()
            Dim CdgEntries As New List(Of ZipArchiveEntry)()

            For Each Entry As ZipArchiveEntry In Archive.Entries

                If Entry Is Nothing Then
                    Continue For
                End If

                If IsZipDirectoryEntry(Entry) Then
                    Continue For
                End If

                Dim EntryName As String = If(Entry.FullName, "").Trim()

                If String.IsNullOrWhiteSpace(EntryName) Then
                    Continue For
                End If

                ' Only .mp3 and .cdg entries are collected. Other files, such as text or images,
                ' are ignored and do not disqualify the archive.
                Dim Extension As String = Path.GetExtension(EntryName.Replace("/"c, "\"c))

                If String.Equals(Extension, ".mp3", StringComparison.OrdinalIgnoreCase) Then
                    Mp3Entries.Add(Entry)
                ElseIf String.Equals(Extension, ".cdg", StringComparison.OrdinalIgnoreCase) Then
                    CdgEntries.Add(Entry)
                End If
            Next

            ' Exactly one of each is required: an archive with two MP3s, or with an MP3 and no
            ' CDG, is rejected.
            If Mp3Entries.Count <> 1 OrElse CdgEntries.Count <> 1 Then
                Return False
            End If

            Dim Mp3Entry As ZipArchiveEntry = Mp3Entries(0)
            Dim CdgEntry As ZipArchiveEntry = CdgEntries(0)

            Dim Mp3BaseName As String = GetZipEntryBaseName(Mp3Entry)
            Dim CdgBaseName As String = GetZipEntryBaseName(CdgEntry)

            ' Base names ignore folders and case, so "Disc1/Song.mp3" pairs with "Song.CDG", but
            ' "Song.mp3" with "Song (1).cdg" is rejected.
            If Not String.Equals(Mp3BaseName, CdgBaseName, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            ' FullName is returned as stored, with any folder prefix and its original slashes. The
            ' duration probe normalises the slashes when it matches the name later.
            Mp3EntryName = Mp3Entry.FullName
            CdgEntryName = CdgEntry.FullName
            ' Length is the uncompressed size of the entry.
            Mp3EntrySize = Mp3Entry.Length
            CdgEntrySize = CdgEntry.Length

            Return True
        End Using
    End Function
    ''' <summary>
    ''' Treats null or blank names as directories too, so the caller skips them. A trailing slash of
    ''' either kind marks a folder entry.
    ''' </summary>
    Private Shared Function IsZipDirectoryEntry(ByVal Entry As ZipArchiveEntry) As Boolean
        If Entry Is Nothing Then
            Return True
        End If

        Dim EntryName As String = If(Entry.FullName, "")

        If String.IsNullOrWhiteSpace(EntryName) Then
            Return True
        End If

        Return EntryName.EndsWith("/", StringComparison.OrdinalIgnoreCase) OrElse
               EntryName.EndsWith("\", StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Converts to backslashes so Path drops any folder prefix, then trims the spaces around the
    ''' name.
    ''' </summary>
    Private Shared Function GetZipEntryBaseName(ByVal Entry As ZipArchiveEntry) As String
        If Entry Is Nothing Then
            Return ""
        End If

        Return Path.GetFileNameWithoutExtension((If(Entry.FullName, "")).Replace("/"c, "\"c)).Trim()
    End Function

    'Normalises the search text for matching purposes.
    'This is the strictest matching procedure, resulting in single-case text and no outlying spaces.
    Friend Shared Function NormaliseSearchText(ByVal Value As String) As String
        ' Null becomes empty, so SQL parameters receive "" rather than Nothing.
        If Value Is Nothing Then
            Return ""
        End If
        ' Only outer spaces are removed, and case is folded invariantly; e.g. "  Abba " gives
        ' "ABBA". Inner spacing and punctuation stay, so "The  Beatles" with two spaces stays
        ' distinct from one space.
        Return Value.Trim().ToUpperInvariant()
    End Function

    'Parses the track filename, returning Disc Code, Artist and Title.
    'This parser also supports scene-style filenames. It breaks the
    'filename into parts and works from both ends so any extra separators can
    'be kept in the Title instead of breaking the parse.
    Friend Shared Sub ParseTrackFilename(ByVal FilePath As String, ByRef DiscCode As String, ByRef Artist As String, ByRef Title As String, Optional ByVal FilenameFormat As String = "")

        ' Folder and extension are dropped, so only the base name is parsed; for ZIPs that is the
        ' archive name.
        Dim Filename As String = Path.GetFileNameWithoutExtension(FilePath)
        ' Splits only on space-hyphen-space, so hyphens inside a name such as "SC1001-05" or
        ' "Jay-Z" stay within one part.
        Dim Parts As String() = Filename.Split(New String() {" - "}, StringSplitOptions.None)

        Dim CurrentFilenameFormat As String = If(FilenameFormat, "").Trim()

        If String.IsNullOrWhiteSpace(CurrentFilenameFormat) Then
            CurrentFilenameFormat = LibraryFilenameFormatDiscArtistTitle
        End If

        ' When a format needs more parts than exist, disc code and artist stay empty and the whole
        ' filename becomes the title.
        DiscCode = ""
        Artist = ""
        Title = Filename

        ' DiscArtistTitle has no case of its own, so it falls into Case Else, as does any
        ' unrecognised format value.
        Select Case CurrentFilenameFormat
            Case LibraryFilenameFormatArtistTitle
                If Parts.Length >= 2 Then
                    Artist = Parts(0).Trim()
                    ' Rejoining with " - " keeps extra separators inside the title, e.g. "Artist -
                    ' Song - Live" gives the title "Song - Live".
                    Title = String.Join(" - ", Parts, 1, Parts.Length - 1).Trim()
                End If

            Case LibraryFilenameFormatTitleArtist
                If Parts.Length >= 2 Then
                    Title = Parts(0).Trim()
                    Artist = String.Join(" - ", Parts, 1, Parts.Length - 1).Trim()
                End If

            Case LibraryFilenameFormatDiscTrackArtistTitle
                If Parts.Length >= 3 Then
                    DiscCode = Parts(0).Trim()
                    Artist = Parts(1).Trim()
                    ' E.g. "SC1001-05 - Artist - Song" gives the disc "SC1001-05", the artist
                    ' "Artist" and the title "Song".
                    Title = String.Join(" - ", Parts, 2, Parts.Length - 2).Trim()
                End If

            Case LibraryFilenameFormatDiscHyphenTrackArtistTitle
                If Parts.Length >= 3 Then
                    DiscCode = Parts(0).Trim()
                    Artist = Parts(1).Trim()
                    Title = String.Join(" - ", Parts, 2, Parts.Length - 2).Trim()
                End If

            Case LibraryFilenameFormatDiscTrackSeparateArtistTitle
                If Parts.Length >= 4 Then
                    DiscCode = Parts(0).Trim() & "-" & Parts(1).Trim()
                    Artist = Parts(2).Trim()
                    Title = String.Join(" - ", Parts, 3, Parts.Length - 3).Trim()
                End If

            Case LibraryFilenameFormatDiscTitleArtist
                If Parts.Length >= 3 Then
                    DiscCode = Parts(0).Trim()
                    Title = Parts(1).Trim()
                    Artist = String.Join(" - ", Parts, 2, Parts.Length - 2).Trim()
                End If

            Case LibraryFilenameFormatArtistTitleDisc
                If Parts.Length >= 3 Then
                    ' E.g. "Artist - Song - Live - SC1001": the disc is the last part and the
                    ' artist the first, and Join from index 1 with count Length-2 = 2 gives the
                    ' title "Song - Live".
                    DiscCode = Parts(Parts.Length - 1).Trim()
                    Artist = Parts(0).Trim()
                    Title = String.Join(" - ", Parts, 1, Parts.Length - 2).Trim()
                End If

            Case LibraryFilenameFormatTitleArtistDisc
                If Parts.Length >= 3 Then
                    DiscCode = Parts(Parts.Length - 1).Trim()
                    Title = Parts(0).Trim()
                    ' Mirrors the case above: the disc is last, the title first, and the middle
                    ' parts form the artist.
                    Artist = String.Join(" - ", Parts, 1, Parts.Length - 2).Trim()
                End If

            Case Else
                'This keeps scene-style filenames readable, while
                'default filenames are also handled naturally.
                If Parts.Length >= 3 Then
                    DiscCode = Parts(0).Trim()
                    Artist = Parts(1).Trim()
                    Title = String.Join(" - ", Parts, 2, Parts.Length - 2).Trim()
                ElseIf Parts.Length = 2 Then
                    ' Two parts are read as artist then title. A single part leaves the whole
                    ' filename as the title.
                    Artist = Parts(0).Trim()
                    Title = Parts(1).Trim()
                End If
        End Select

        ' Guards against empty titles, e.g. "SC1001 - Artist - .mp3" splits into a blank third
        ' part, so the title falls back to the whole base name.
        If String.IsNullOrWhiteSpace(Title) Then
            Title = Filename
        End If

    End Sub
    'A copy of the current import state is passed back to the caller here.
    Private Shared Sub ReportImportProgress(
    ByVal Result As LibraryImportResult,
    ByVal ProgressReporter As IProgress(Of LibraryImportProgress))

        ' Same snapshot approach as the scan report, with the insert and reuse counts added.
        If ProgressReporter IsNot Nothing Then
            Dim CurrentProgress As New LibraryImportProgress With {
            .Mp3FilesChecked = Result.Mp3FilesChecked,
            .Mp4FilesChecked = Result.Mp4FilesChecked,
            .ZipFilesChecked = Result.ZipFilesChecked,
            .ValidTrackPairs = Result.ValidTrackPairs,
            .ValidMp3GTracks = Result.ValidMp3GTracks,
            .ValidMp4Tracks = Result.ValidMp4Tracks,
            .ValidZipMp3GTracks = Result.ValidZipMp3GTracks,
            .TracksInserted = Result.TracksInserted,
            .ExistingTracksSkipped = Result.ExistingTracksSkipped,
            .MissingCdgFiles = Result.MissingCdgFiles,
            .InvalidZipFiles = Result.InvalidZipFiles,
            .FoldersSkipped = Result.FoldersSkipped
        }

            ProgressReporter.Report(CurrentProgress)
        End If

    End Sub
    ''' <summary>
    ''' Snapshot sent during a scan. It has the same counters as LibraryScanResult but no
    ''' fingerprint, which exists only once the walk has ended.
    ''' </summary>
    Public Class LibraryScanProgress
        Public Property Mp3FilesChecked As Integer
        Public Property Mp4FilesChecked As Integer
        Public Property ZipFilesChecked As Integer
        Public Property ValidTrackPairs As Integer
        Public Property ValidMp3GTracks As Integer
        Public Property ValidMp4Tracks As Integer
        Public Property ValidZipMp3GTracks As Integer
        Public Property MissingCdgFiles As Integer
        Public Property InvalidZipFiles As Integer
        Public Property FoldersSkipped As Integer
    End Class

    ''' <summary>
    ''' Returned once by CountValidTrackPairs. ValidTrackPairs equals the sum of the three per-type
    ''' valid counts, and ContentFingerprint is the upper-case hex SHA-256 of the sorted entries.
    ''' </summary>
    Public Class LibraryScanResult
        Public Property Mp3FilesChecked As Integer
        Public Property Mp4FilesChecked As Integer
        Public Property ZipFilesChecked As Integer
        Public Property ValidTrackPairs As Integer
        Public Property ValidMp3GTracks As Integer
        Public Property ValidMp4Tracks As Integer
        Public Property ValidZipMp3GTracks As Integer
        Public Property MissingCdgFiles As Integer
        Public Property InvalidZipFiles As Integer
        Public Property FoldersSkipped As Integer
        Public Property ContentFingerprint As String = ""
    End Class

    ''' <summary>
    ''' Snapshot sent during an import. It lacks the three location summaries, which are computed
    ''' only just before commit.
    ''' </summary>
    Public Class LibraryImportProgress
        Public Property Mp3FilesChecked As Integer
        Public Property Mp4FilesChecked As Integer
        Public Property ZipFilesChecked As Integer
        Public Property ValidTrackPairs As Integer
        Public Property ValidMp3GTracks As Integer
        Public Property ValidMp4Tracks As Integer
        Public Property ValidZipMp3GTracks As Integer
        Public Property TracksInserted As Integer
        Public Property ExistingTracksSkipped As Integer
        Public Property MissingCdgFiles As Integer
        Public Property InvalidZipFiles As Integer
        Public Property FoldersSkipped As Integer
    End Class

    ''' <summary>
    ''' Returned by ImportValidTrackPairs. TracksInserted plus ExistingTracksSkipped gives the
    ''' number of files that reached the Tracks lookup.
    ''' </summary>
    Public Class LibraryImportResult
        Public Property Mp3FilesChecked As Integer
        Public Property Mp4FilesChecked As Integer
        Public Property ZipFilesChecked As Integer
        Public Property ValidTrackPairs As Integer
        Public Property ValidMp3GTracks As Integer
        Public Property ValidMp4Tracks As Integer
        Public Property ValidZipMp3GTracks As Integer
        Public Property TracksInserted As Integer
        Public Property ExistingTracksSkipped As Integer
        Public Property MissingCdgFiles As Integer
        Public Property InvalidZipFiles As Integer
        Public Property FoldersSkipped As Integer
        'Diagnostic summary for the selected LibraryFolderID after import.
        Public Property AvailableTrackLocations As Integer
        ''' <summary>
        ''' Surplus available rows beyond one per TrackID, as computed by
        ''' CountDuplicateLibraryFolderLocations.
        ''' </summary>
        Public Property DuplicateTrackLocations As Integer
        Public Property UnavailableTrackLocations As Integer
    End Class
    ''' <summary>
    ''' Progress from the parallel duration probe: TracksProcessed counts probed locations out of
    ''' TotalTracks.
    ''' </summary>
    Public Class DurationImportProgress
        Public Property TotalTracks As Integer
        Public Property TracksProcessed As Integer
        Public Property DurationsStored As Integer
        Public Property DurationsUnavailable As Integer
    End Class

    ''' <summary>
    ''' TotalTracks is the number of locations queued; only the DurationsStored rows were updated.
    ''' </summary>
    Public Class DurationImportResult
        Public Property TotalTracks As Integer
        Public Property DurationsStored As Integer
        Public Property DurationsUnavailable As Integer
    End Class
    ''' <summary>
    ''' One queued location, copied out of the reader so probing needs no open connection.
    ''' ZipMp3EntryName is read only for ZIP rows.
    ''' </summary>
    Private Class PendingDurationItem
        Public Property TrackLocationID As Integer
        Public Property MediaType As String = ""
        Public Property FullMediaPath As String = ""
        Public Property ZipMp3EntryName As String = ""
    End Class

    ''' <summary>
    ''' A successful probe waiting for the write phase; DurationSeconds is always at least 1 here,
    ''' because only positive results are added.
    ''' </summary>
    Private Class ResolvedDurationItem
        Public Property TrackLocationID As Integer
        Public Property DurationSeconds As Integer
    End Class
End Class

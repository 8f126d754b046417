' Stores and reads Fill Music data in SQLite: a track library built from scanned files, named
' playlists, and the ordered link rows that tie tracks to playlists. A scan's file list goes
' through SyncFillMusicTracksFromFiles, which reads saved durations and file metadata first and
' only then opens a write transaction to deactivate missing rows and upsert every prepared track.
' Playlist writes check the playlist, delete its link rows, and reinsert them with SortOrder 1..n
' in caller order, skipping duplicates. Every writer here enters EnterDatabaseWriteGate before
' opening its connection and leaves it in a Finally block, and rolls back on any error before
' rethrowing.
Imports System.IO
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Works inside the caller's connection and transaction rather than opening its own, so nothing
    ''' here is committed until the caller commits. It either reactivates an existing "Default Fill
    ''' Music" row and flags it as default, or inserts one with SortOrder 0.
    ''' </summary>
    Private Shared Sub EnsureDefaultFillMusicPlaylist(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim defaultPlaylistID As Integer = 0

        ' Check for an existing default playlist by name
        Using checkCmd As SqliteCommand = Connection.CreateCommand()
            checkCmd.Transaction = Transaction
            ' An exact name match under SQLite's default binary collation, unlike the NOCASE
            ' lookups further down, so a row named "default fill music" would not be found and a
            ' second row would be inserted.
            checkCmd.CommandText = "SELECT FillMusicPlaylistID FROM FillMusicPlaylists WHERE PlaylistName = $PlaylistName LIMIT 1;"
            checkCmd.Parameters.AddWithValue("$PlaylistName", "Default Fill Music")
            Dim existingID As Object = checkCmd.ExecuteScalar()
            If existingID IsNot Nothing AndAlso existingID IsNot DBNull.Value Then
                defaultPlaylistID = Convert.ToInt32(existingID)
            End If
        End Using

        ' Zero means the lookup found no row, because SQLite row IDs start at 1.
        If defaultPlaylistID > 0 Then
            ' Already exists: make sure it is the active default
            Using updateCmd As SqliteCommand = Connection.CreateCommand()
                updateCmd.Transaction = Transaction
                updateCmd.CommandText = "UPDATE FillMusicPlaylists SET IsDefault = 1, IsActive = 1, LastUpdated = CURRENT_TIMESTAMP WHERE FillMusicPlaylistID = $FillMusicPlaylistID;"
                updateCmd.Parameters.AddWithValue("$FillMusicPlaylistID", defaultPlaylistID)
                updateCmd.ExecuteNonQuery()
            End Using
        Else
            ' Create it
            Using insertCmd As SqliteCommand = Connection.CreateCommand()
                insertCmd.Transaction = Transaction
                insertCmd.CommandText = "INSERT INTO FillMusicPlaylists (PlaylistName, IsDefault, SortOrder, IsActive) VALUES ($PlaylistName, 1, 0, 1);"
                insertCmd.Parameters.AddWithValue("$PlaylistName", "Default Fill Music")
                insertCmd.ExecuteNonQuery()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Zero or negative durations give an empty string, so unknown lengths show nothing. Examples:
    ''' 125 gives "2:05" and 3725 gives "1:02:05".
    ''' </summary>
    Private Shared Function FormatDurationForPresenter(DurationSeconds As Integer) As String
        If DurationSeconds <= 0 Then Return ""

        Dim span As TimeSpan = TimeSpan.FromSeconds(DurationSeconds)
        ' Times under an hour drop the hour field so short tracks read as minutes and seconds
        ' only.
        If span.TotalHours >= 1 Then
            Return span.ToString("h\:mm\:ss")
        End If

        Return span.ToString("m\:ss")
    End Function

    ' Updates the Fill Playlist rows from the files that were just scanned.
    ' Adds or refreshes each scanned file, and when ScannedRoot is supplied it marks
    ' rows whose files have been deleted from disk as inactive so they stop showing.
    Public Shared Function SyncFillMusicTracksFromFiles(FillMusicFiles As List(Of String), Optional SyncProgress As IProgress(Of Integer) = Nothing, Optional ScannedRoot As String = Nothing) As Integer
        ' A null list is a no-op that returns 0 without touching the database, and nothing is
        ' deactivated.
        If FillMusicFiles Is Nothing Then Return 0

        ' Maps each saved FilePath to its stored duration. It serves as a cache so files that
        ' already have a positive duration are not probed again, and its keys are the saved paths
        ' handed to missing-file reconciliation. Ordinal comparison means a path that differs only
        ' in letter case is a cache miss.
        Dim durationByPath As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        ' This read runs on its own short-lived connection and outside the write gate, so the slow
        ' per-file work below never holds the write transaction open.
        Using conn As SqliteConnection = GetConnection()
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT FilePath, COALESCE(DurationSeconds, 0) AS DurationSeconds FROM FillMusicTracks;"
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do While reader.Read()
                        Dim existingPath As String = reader("FilePath").ToString()
                        If Not String.IsNullOrWhiteSpace(existingPath) Then
                            durationByPath(existingPath) = Convert.ToInt32(reader("DurationSeconds"))
                        End If
                    Loop
                End Using
            End Using
        End Using

        Dim preparedTracks As New List(Of PreparedFillMusicTrackSyncItem)()

        ' Which saved rows no longer have a matching file on disk. These get marked
        ' inactive instead of being deleted, so user data is preserved.
        Dim missingPaths As List(Of String) = New List(Of String)()
        If Not String.IsNullOrWhiteSpace(ScannedRoot) Then
            Try
                ' Uses the path set loaded above, so only rows that were already saved before this
                ' scan can be reported missing.
                missingPaths = LibraryScanReconciliation.FindMissingFiles(ScannedRoot, durationByPath.Keys)
            Catch ex As Exception
                ' A reconciliation failure is logged and leaves missingPaths empty, so the sync
                ' still upserts scanned files but deactivates nothing.
                KaraPlayerDiagnosticsHelper.LogHandledError("Fill scan: missing-file reconciliation skipped", ex.ToString())
            End Try
        End If

        For index As Integer = 0 To FillMusicFiles.Count - 1
            ' Appending "" turns a Nothing entry into an empty string before Trim, so null entries
            ' are skipped by the next check instead of throwing.
            Dim filePath As String = (FillMusicFiles(index) & "").Trim()
            ' Files that no longer exist at sync time are skipped, so they are neither inserted
            ' nor counted in the return value.
            If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then Continue For

            Dim artist As String = ""
            Dim title As String = ""
            ' Filename parsing gives the fallback names. Non-blank MP3 tag values then override
            ' each part separately, so a file with only a title tag keeps the artist taken from
            ' its filename.
            GetFillMusicFileDisplayParts(filePath, artist, title)

            Dim tagArtist, tagTitle As String
            tagArtist = ""
            tagTitle = ""
            If TryReadFillMusicMp3TagDisplayParts(filePath, tagArtist, tagTitle) Then
                If Not String.IsNullOrWhiteSpace(tagArtist) Then artist = tagArtist.Trim()
                If Not String.IsNullOrWhiteSpace(tagTitle) Then title = tagTitle.Trim()
            End If

            ' Guarantees a non-blank title even when both the filename split and the tags yield
            ' nothing.
            If String.IsNullOrWhiteSpace(title) Then
                title = Path.GetFileNameWithoutExtension(filePath)
            End If

            Dim durationSeconds As Integer = 0
            ' On a miss TryGetValue leaves durationSeconds at 0, which sends the file to the probe
            ' below. A stored value of 0 is treated the same way and is probed again.
            durationByPath.TryGetValue(filePath, durationSeconds)
            If durationSeconds <= 0 Then
                durationSeconds = GetFillMusicDurationSeconds(filePath)
            End If

            preparedTracks.Add(New PreparedFillMusicTrackSyncItem() With {
                .FilePath = filePath,
                .FileName = Path.GetFileName(filePath),
                .Artist = artist,
                .Title = title,
                .DurationSeconds = durationSeconds
            })

            ' Reports the running prepared count every 25 tracks and on the final index. For
            ' example, 60 files give reports of 25, 50 and 60 when none are skipped.
            If SyncProgress IsNot Nothing AndAlso (preparedTracks.Count Mod 25 = 0 OrElse index = FillMusicFiles.Count - 1) Then
                SyncProgress.Report(preparedTracks.Count)
            End If
        Next

        ' Counts upserted rows, so after a successful commit it equals preparedTracks.Count. This
        ' is the function's return value.
        Dim updatedCount As Integer = 0
        EnterDatabaseWriteGate("")
        Try
            Using conn As SqliteConnection = GetConnection()
                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    Try
                        ' Mark rows whose files are no longer on disk as inactive.
                        ' Guarded by directory existence so a transient unmounted/offline
                        ' folder can't wipe out otherwise-valid entries.
                        If Not String.IsNullOrWhiteSpace(ScannedRoot) AndAlso Directory.Exists(ScannedRoot) Then
                            For Each deletedPath As String In missingPaths
                                Using deactivateCmd As SqliteCommand = conn.CreateCommand()
                                    deactivateCmd.Transaction = transaction
                                    ' Rows are only flagged, never deleted, so playlist links
                                    ' pointing at them survive. GetFillMusicPlaylistTracks hides
                                    ' them through its t.IsActive filter.
                                    deactivateCmd.CommandText = "UPDATE FillMusicTracks SET IsActive = 0 WHERE FilePath = $path;"
                                    deactivateCmd.Parameters.AddWithValue("$path", deletedPath)
                                    deactivateCmd.ExecuteNonQuery()
                                End Using
                            Next
                        End If

                        For i As Integer = 0 To preparedTracks.Count - 1
                            Dim item As PreparedFillMusicTrackSyncItem = preparedTracks(i)
                            Using cmd As SqliteCommand = conn.CreateCommand()
                                cmd.Transaction = transaction
                                ' The upsert keys on FilePath. Artist and Title are refreshed only
                                ' when MetadataManuallyEdited is 0 or NULL, so hand edits persist
                                ' across rescans. A stored positive duration is never overwritten,
                                ' and IsActive and LastSeen are always refreshed, which revives
                                ' rows that were previously deactivated.
                                cmd.CommandText = "INSERT INTO FillMusicTracks (FilePath, FileName, Artist, Title, DurationSeconds, MetadataManuallyEdited, IsActive, LastSeen) VALUES ($FilePath, $FileName, $Artist, $Title, $DurationSeconds, 0, 1, CURRENT_TIMESTAMP) ON CONFLICT(FilePath) DO UPDATE SET FileName = excluded.FileName, Artist = CASE WHEN COALESCE(FillMusicTracks.MetadataManuallyEdited, 0) = 0 THEN excluded.Artist ELSE FillMusicTracks.Artist END, Title = CASE WHEN COALESCE(FillMusicTracks.MetadataManuallyEdited, 0) = 0 THEN excluded.Title ELSE FillMusicTracks.Title END, DurationSeconds = CASE WHEN FillMusicTracks.DurationSeconds IS NULL OR FillMusicTracks.DurationSeconds <= 0 THEN excluded.DurationSeconds ELSE FillMusicTracks.DurationSeconds END, IsActive = 1, LastSeen = CURRENT_TIMESTAMP;"
                                cmd.Parameters.AddWithValue("$FilePath", item.FilePath)
                                cmd.Parameters.AddWithValue("$FileName", item.FileName)
                                cmd.Parameters.AddWithValue("$Artist", item.Artist)
                                cmd.Parameters.AddWithValue("$Title", item.Title)
                                cmd.Parameters.AddWithValue("$DurationSeconds", item.DurationSeconds)
                                cmd.ExecuteNonQuery()
                            End Using
                            updatedCount += 1
                        Next

                        ' The final progress report comes after the commit, so listeners only see
                        ' the full count once the data is durable.
                        transaction.Commit()

                        If SyncProgress IsNot Nothing Then
                            SyncProgress.Report(updatedCount)
                        End If
                    Catch
                        ' Rollback is wrapped separately so that a failure while rolling back
                        ' cannot replace the original exception, which the bare Throw then
                        ' rethrows with its stack intact.
                        Try
                            transaction.Rollback()
                        Catch
                        End Try
                        Throw
                    End Try
                End Using
            End Using
        Finally
            ' Runs on success, on exception and on the early exits inside the Try, so every
            ' EnterDatabaseWriteGate call is matched.
            ExitDatabaseWriteGate()
        End Try

        Return updatedCount
    End Function

    ''' <summary>
    ''' Splits the file name without its extension on " - ". The first piece is the artist, and the
    ''' non-blank remaining pieces are rejoined as the title. Example: "Queen - Under Pressure -
    ''' Live.mp3" gives artist "Queen" and title "Under Pressure - Live". "Song.mp3" gives artist ""
    ''' and title "Song".
    ''' </summary>
    Private Shared Sub GetFillMusicFileDisplayParts(filePath As String, ByRef artist As String, ByRef title As String)
        artist = ""
        title = ""

        Dim rawName As String = Path.GetFileNameWithoutExtension(filePath & "").Trim()
        ' Covers names such as ".mp3", where removing the extension leaves nothing. The full file
        ' name is then used as the title.
        If String.IsNullOrWhiteSpace(rawName) Then
            title = Path.GetFileName(filePath & "")
            Return
        End If

        ' Splitting on the spaced separator keeps hyphenated words such as "Jay-Z" intact. Because
        ' the name was trimmed first, a leading " - " at the start of a name never produces an
        ' empty artist piece.
        Dim parts As String() = rawName.Split(New String() {" - "}, StringSplitOptions.None)
        If parts.Length >= 2 Then
            artist = parts(0).Trim()

            Dim titleParts As New List(Of String)()
            For i As Integer = 1 To parts.Length - 1
                If Not String.IsNullOrWhiteSpace(parts(i)) Then titleParts.Add(parts(i).Trim())
            Next

            title = String.Join(" - ", titleParts).Trim()
            ' If every piece after the artist was blank, the whole raw name becomes the title so
            ' it is never empty.
            If String.IsNullOrWhiteSpace(title) Then title = rawName
        Else
            title = rawName
        End If
    End Sub

    ''' <summary>
    ''' Lists active playlists in display order: the default first, then SortOrder, then name
    ''' ignoring case. GetDefaultFillMusicPlaylistID uses the same order, so its result is the first
    ''' entry here.
    ''' </summary>
    Public Shared Function GetFillMusicPlaylists() As List(Of FillMusicPlaylistSummary)
        Dim playlists As New List(Of FillMusicPlaylistSummary)()

        Using conn As SqliteConnection = GetConnection()
            Using cmd As SqliteCommand = conn.CreateCommand()
                ' The LEFT JOIN keeps playlists with no links, which show TrackCount 0. The count
                ' includes only active link rows and does not check FillMusicTracks.IsActive, so
                ' it can be higher than the number of rows GetFillMusicPlaylistTracks returns.
                cmd.CommandText =
                    "SELECT p.FillMusicPlaylistID, p.PlaylistName, p.IsDefault, COUNT(pt.FillMusicPlaylistTrackID) AS TrackCount " &
                    "FROM FillMusicPlaylists p " &
                    "LEFT JOIN FillMusicPlaylistTracks pt ON pt.FillMusicPlaylistID = p.FillMusicPlaylistID AND pt.IsActive = 1 " &
                    "WHERE p.IsActive = 1 " &
                    "GROUP BY p.FillMusicPlaylistID, p.PlaylistName, p.IsDefault, p.SortOrder " &
                    "ORDER BY p.IsDefault DESC, p.SortOrder, p.PlaylistName COLLATE NOCASE;"

                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do While reader.Read()
                        playlists.Add(New FillMusicPlaylistSummary() With {
                            .FillMusicPlaylistID = Convert.ToInt32(reader("FillMusicPlaylistID")),
                            .PlaylistName = reader("PlaylistName").ToString(),
                            .TrackCount = Convert.ToInt32(reader("TrackCount")),
                            .IsDefault = Convert.ToInt32(reader("IsDefault")) = 1
                        })
                    Loop
                End Using
            End Using
        End Using

        Return playlists
    End Function

    ''' <summary>
    ''' Falls back to the first active playlist in display order when none is flagged default, and
    ''' returns 0 when there are no active playlists at all. Callers should treat 0 as meaning there
    ''' is no playlist.
    ''' </summary>
    Public Shared Function GetDefaultFillMusicPlaylistID() As Integer
        Using conn As SqliteConnection = GetConnection()
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT FillMusicPlaylistID FROM FillMusicPlaylists WHERE IsActive = 1 ORDER BY IsDefault DESC, SortOrder, PlaylistName COLLATE NOCASE LIMIT 1;"
                Dim result As Object = cmd.ExecuteScalar()
                If result Is Nothing OrElse result Is DBNull.Value Then Return 0
                Return Convert.ToInt32(result)
            End Using
        End Using
    End Function

    ' Reads the tracks in a playlist that match FilterText. The filter searches the
    ' artist, title, filename, and file path. Results are ordered by the playlist's
    ' stored order so the saved sequence is preserved.
    Public Shared Function GetFillMusicPlaylistTracks(FillMusicPlaylistID As Integer, FilterText As String) As List(Of FillMusicPlaylistTrackSummary)
        Dim tracks As New List(Of FillMusicPlaylistTrackSummary)()
        ' Non-positive IDs return an empty list without opening a connection. This matches the 0
        ' that the lookup functions return for "not found".
        If FillMusicPlaylistID <= 0 Then Return tracks

        Dim searchText As String = (FilterText & "").Trim()

        Using conn As SqliteConnection = GetConnection()
            Using cmd As SqliteCommand = conn.CreateCommand()
                Dim sql As String =
                    "SELECT pt.FillMusicPlaylistTrackID, pt.FillMusicPlaylistID, pt.FillMusicTrackID, pt.SortOrder, " &
                    "t.FilePath, t.FileName, t.Artist, t.Title, t.DurationSeconds " &
                    "FROM FillMusicPlaylistTracks pt " &
                    "INNER JOIN FillMusicTracks t ON t.FillMusicTrackID = pt.FillMusicTrackID " &
                    "WHERE pt.FillMusicPlaylistID = $FillMusicPlaylistID AND pt.IsActive = 1 AND t.IsActive = 1 "

                ' The LIKE clause and its parameter are added under the same condition, so the SQL
                ' never references an unbound $FilterText. One parameter is shared by all four
                ' comparisons.
                If Not String.IsNullOrWhiteSpace(searchText) Then
                    sql &= "AND (t.Artist LIKE $FilterText OR t.Title LIKE $FilterText OR t.FileName LIKE $FilterText OR t.FilePath LIKE $FilterText) "
                End If

                ' FillMusicPlaylistTrackID breaks ties between equal SortOrder values, which keeps
                ' the order stable from one read to the next.
                sql &= "ORDER BY pt.SortOrder, pt.FillMusicPlaylistTrackID;"
                cmd.CommandText = sql

                cmd.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)
                If Not String.IsNullOrWhiteSpace(searchText) Then
                    ' The search text is wrapped as "%text%" for a substring match. Any % or _
                    ' typed by the user is not escaped, so it also acts as a wildcard. SQLite's
                    ' LIKE ignores case for ASCII letters.
                    cmd.Parameters.AddWithValue("$FilterText", "%" & searchText & "%")
                End If

                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do While reader.Read()
                        tracks.Add(New FillMusicPlaylistTrackSummary() With {
                            .FillMusicPlaylistTrackID = Convert.ToInt32(reader("FillMusicPlaylistTrackID")),
                            .FillMusicPlaylistID = Convert.ToInt32(reader("FillMusicPlaylistID")),
                            .FillMusicTrackID = Convert.ToInt32(reader("FillMusicTrackID")),
                            .SortOrder = Convert.ToInt32(reader("SortOrder")),
                            .FilePath = reader("FilePath").ToString(),
                            .FileName = reader("FileName").ToString(),
                            .Artist = reader("Artist").ToString(),
                            .Title = reader("Title").ToString(),
                            .DurationSeconds = Convert.ToInt32(reader("DurationSeconds"))
                        })
                    Loop
                End Using
            End Using
        End Using

        Return tracks
    End Function

    ' Replaces the playlist contents with the given ordered list of FillMusicTrackIDs.
    ' FillMusicTracks remains the canonical track library; only the playlist link rows
    ' are rewritten. Duplicate track IDs are removed so each track appears once.
    Public Shared Sub ReplaceFillMusicPlaylistTracks(FillMusicPlaylistID As Integer, FillMusicTrackIDs As List(Of Integer))
        ' Validation happens before the write gate is entered, so bad arguments never take the
        ' gate.
        If FillMusicPlaylistID <= 0 Then Throw New ArgumentException("The selected Fill Music playlist is missing.")
        If FillMusicTrackIDs Is Nothing Then Throw New ArgumentNullException(NameOf(FillMusicTrackIDs))

        EnterDatabaseWriteGate("")
        Try
            Using conn As SqliteConnection = GetConnection()
                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    Try
                        Dim playlistExists As Boolean = False
                        Using checkCmd As SqliteCommand = conn.CreateCommand()
                            checkCmd.Transaction = transaction
                            ' The existence check runs inside the transaction, so the playlist
                            ' cannot be deactivated by another writer between this check and the
                            ' rewrite below.
                            checkCmd.CommandText = "SELECT COUNT(*) FROM FillMusicPlaylists WHERE FillMusicPlaylistID = $FillMusicPlaylistID AND IsActive = 1;"
                            checkCmd.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)
                            playlistExists = Convert.ToInt32(checkCmd.ExecuteScalar()) > 0
                        End Using

                        If Not playlistExists Then
                            Throw New InvalidOperationException("The selected Fill Music playlist could not be found.")
                        End If

                        Using deleteCmd As SqliteCommand = conn.CreateCommand()
                            deleteCmd.Transaction = transaction
                            ' Removes every link row for the playlist, including inactive ones, so
                            ' the new list fully replaces the old one rather than merging with it.
                            deleteCmd.CommandText = "DELETE FROM FillMusicPlaylistTracks WHERE FillMusicPlaylistID = $FillMusicPlaylistID;"
                            deleteCmd.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)
                            deleteCmd.ExecuteNonQuery()
                        End Using

                        Dim writtenTrackIDs As New HashSet(Of Integer)()
                        ' SortOrder starts at 1 and counts only written rows, leaving no gaps.
                        ' Example: IDs [5, 0, 7, 5, 9] are written as 5→1, 7→2, 9→3. The 0 and the
                        ' repeated 5 are skipped.
                        Dim sortOrder As Integer = 1

                        For index As Integer = 0 To FillMusicTrackIDs.Count - 1
                            Dim fillMusicTrackID As Integer = FillMusicTrackIDs(index)
                            If fillMusicTrackID <= 0 OrElse writtenTrackIDs.Contains(fillMusicTrackID) Then Continue For

                            writtenTrackIDs.Add(fillMusicTrackID)

                            Using insertCmd As SqliteCommand = conn.CreateCommand()
                                insertCmd.Transaction = transaction
                                insertCmd.CommandText = "INSERT INTO FillMusicPlaylistTracks (FillMusicPlaylistID, FillMusicTrackID, SortOrder, IsActive) VALUES ($FillMusicPlaylistID, $FillMusicTrackID, $SortOrder, 1);"
                                insertCmd.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)
                                insertCmd.Parameters.AddWithValue("$FillMusicTrackID", fillMusicTrackID)
                                insertCmd.Parameters.AddWithValue("$SortOrder", sortOrder)
                                insertCmd.ExecuteNonQuery()
                            End Using

                            sortOrder += 1
                        Next

                        Using updatePlaylistCmd As SqliteCommand = conn.CreateCommand()
                            updatePlaylistCmd.Transaction = transaction
                            ' Touches LastUpdated even when the new list is empty, because
                            ' clearing the playlist is still a change.
                            updatePlaylistCmd.CommandText = "UPDATE FillMusicPlaylists SET LastUpdated = CURRENT_TIMESTAMP WHERE FillMusicPlaylistID = $FillMusicPlaylistID;"
                            updatePlaylistCmd.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)
                            updatePlaylistCmd.ExecuteNonQuery()
                        End Using

                        ' The delete and all inserts commit together, so readers never see a
                        ' half-rewritten playlist.
                        transaction.Commit()
                    Catch
                        Try
                            transaction.Rollback()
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

    ' Looks up a saved Fill Playlist by name and returns its ID, or 0 when not found.
    Public Shared Function GetFillMusicPlaylistIDByName(PlaylistName As String) As Integer
        Dim cleanName As String = (PlaylistName & "").Trim()
        ' Blank or Nothing names return 0 without a query.
        If String.IsNullOrWhiteSpace(cleanName) Then Return 0

        Using conn As SqliteConnection = GetConnection()
            Using cmd As SqliteCommand = conn.CreateCommand()
                ' NOCASE plus the trimmed name means " chill " and "Chill" find the same active
                ' playlist. Inactive playlists are never matched.
                cmd.CommandText = "SELECT FillMusicPlaylistID FROM FillMusicPlaylists WHERE IsActive = 1 AND PlaylistName = $PlaylistName COLLATE NOCASE LIMIT 1;"
                cmd.Parameters.AddWithValue("$PlaylistName", cleanName)
                Dim result As Object = cmd.ExecuteScalar()
                If result Is Nothing OrElse result Is DBNull.Value Then Return 0
                Return Convert.ToInt32(result)
            End Using
        End Using
    End Function

    ' Creates or overwrites a named saved Fill Playlist and replaces its track links with
    ' the supplied ordered list of FillMusicTrackIDs. Returns the saved playlist ID.
    Public Shared Function SaveFillMusicPlaylistFromTrackIDs(PlaylistName As String, FillMusicTrackIDs As List(Of Integer), OverwriteExisting As Boolean) As Integer
        Dim cleanName As String = (PlaylistName & "").Trim()
        If String.IsNullOrWhiteSpace(cleanName) Then Throw New ArgumentException("The saved Fill Playlist name is missing.")
        ' A Nothing list is treated as empty, so saving creates or clears the playlist rather than
        ' failing.
        If FillMusicTrackIDs Is Nothing Then FillMusicTrackIDs = New List(Of Integer)

        EnterDatabaseWriteGate("")
        Try
            Using conn As SqliteConnection = GetConnection()
                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    Try
                        Dim existingPlaylistID As Integer = 0
                        Using findCmd As SqliteCommand = conn.CreateCommand()
                            findCmd.Transaction = transaction
                            ' This duplicate check uses the same rules as
                            ' GetFillMusicPlaylistIDByName but runs inside the write transaction,
                            ' so another writer cannot create the same name between the check and
                            ' the insert.
                            findCmd.CommandText = "SELECT FillMusicPlaylistID FROM FillMusicPlaylists WHERE IsActive = 1 AND PlaylistName = $PlaylistName COLLATE NOCASE LIMIT 1;"
                            findCmd.Parameters.AddWithValue("$PlaylistName", cleanName)
                            Dim existingValue As Object = findCmd.ExecuteScalar()
                            If existingValue IsNot Nothing AndAlso existingValue IsNot DBNull.Value Then
                                existingPlaylistID = Convert.ToInt32(existingValue)
                            End If
                        End Using

                        ' Without OverwriteExisting, a name clash aborts before anything is
                        ' written. The Catch block rolls back the still-empty transaction and
                        ' rethrows.
                        If existingPlaylistID > 0 AndAlso Not OverwriteExisting Then
                            Throw New InvalidOperationException("A saved Fill Playlist already exists with this name.")
                        End If

                        Dim playlistID As Integer = existingPlaylistID

                        If playlistID <= 0 Then
                            Dim nextSortOrder As Integer = 1

                            Using sortCmd As SqliteCommand = conn.CreateCommand()
                                sortCmd.Transaction = transaction
                                ' The next SortOrder is taken over every playlist, including
                                ' inactive ones, and new playlists go last. Example: a highest
                                ' SortOrder of 4 gives 5, and an empty table gives 1.
                                sortCmd.CommandText = "SELECT COALESCE(MAX(SortOrder), 0) + 1 FROM FillMusicPlaylists;"
                                nextSortOrder = Convert.ToInt32(sortCmd.ExecuteScalar())
                            End Using

                            Using insertCmd As SqliteCommand = conn.CreateCommand()
                                insertCmd.Transaction = transaction
                                ' The insert and the ID query run in one command on the same
                                ' connection, so ExecuteScalar returns the row ID of the playlist
                                ' just inserted.
                                insertCmd.CommandText = "INSERT INTO FillMusicPlaylists (PlaylistName, IsDefault, SortOrder, IsActive) VALUES ($PlaylistName, 0, $SortOrder, 1); SELECT last_insert_rowid();"
                                insertCmd.Parameters.AddWithValue("$PlaylistName", cleanName)
                                insertCmd.Parameters.AddWithValue("$SortOrder", nextSortOrder)
                                playlistID = Convert.ToInt32(insertCmd.ExecuteScalar())
                            End Using
                        Else
                            Using updateCmd As SqliteCommand = conn.CreateCommand()
                                updateCmd.Transaction = transaction
                                ' Rewrites the stored name as well, so overwriting "chill" with
                                ' "Chill" also updates the stored letter case.
                                updateCmd.CommandText = "UPDATE FillMusicPlaylists SET PlaylistName = $PlaylistName, IsActive = 1, LastUpdated = CURRENT_TIMESTAMP WHERE FillMusicPlaylistID = $FillMusicPlaylistID;"
                                updateCmd.Parameters.AddWithValue("$PlaylistName", cleanName)
                                updateCmd.Parameters.AddWithValue("$FillMusicPlaylistID", playlistID)
                                updateCmd.ExecuteNonQuery()
                            End Using

                            ' When overwriting, the old links are cleared here. A newly created
                            ' playlist has no links, so this step is skipped for it.
                            Using deleteCmd As SqliteCommand = conn.CreateCommand()
                                deleteCmd.Transaction = transaction
                                deleteCmd.CommandText = "DELETE FROM FillMusicPlaylistTracks WHERE FillMusicPlaylistID = $FillMusicPlaylistID;"
                                deleteCmd.Parameters.AddWithValue("$FillMusicPlaylistID", playlistID)
                                deleteCmd.ExecuteNonQuery()
                            End Using
                        End If

                        ' Uses the same dedupe and 1..n numbering as
                        ' ReplaceFillMusicPlaylistTracks, so saved playlists and replaced
                        ' playlists end up with matching link layouts.
                        Dim sortOrder As Integer = 1
                        Dim writtenTrackIDs As New HashSet(Of Integer)()

                        For index As Integer = 0 To FillMusicTrackIDs.Count - 1
                            Dim fillMusicTrackID As Integer = FillMusicTrackIDs(index)
                            If fillMusicTrackID <= 0 OrElse writtenTrackIDs.Contains(fillMusicTrackID) Then Continue For

                            writtenTrackIDs.Add(fillMusicTrackID)
                            Using insertLinkCmd As SqliteCommand = conn.CreateCommand()
                                insertLinkCmd.Transaction = transaction
                                insertLinkCmd.CommandText = "INSERT INTO FillMusicPlaylistTracks (FillMusicPlaylistID, FillMusicTrackID, SortOrder, IsActive) VALUES ($FillMusicPlaylistID, $FillMusicTrackID, $SortOrder, 1);"
                                insertLinkCmd.Parameters.AddWithValue("$FillMusicPlaylistID", playlistID)
                                insertLinkCmd.Parameters.AddWithValue("$FillMusicTrackID", fillMusicTrackID)
                                insertLinkCmd.Parameters.AddWithValue("$SortOrder", sortOrder)
                                insertLinkCmd.ExecuteNonQuery()
                            End Using
                            sortOrder += 1
                        Next

                        Using updatePlaylistCmd As SqliteCommand = conn.CreateCommand()
                            updatePlaylistCmd.Transaction = transaction
                            updatePlaylistCmd.CommandText = "UPDATE FillMusicPlaylists SET LastUpdated = CURRENT_TIMESTAMP WHERE FillMusicPlaylistID = $FillMusicPlaylistID;"
                            updatePlaylistCmd.Parameters.AddWithValue("$FillMusicPlaylistID", playlistID)
                            updatePlaylistCmd.ExecuteNonQuery()
                        End Using

                        transaction.Commit()
                        ' Returning from inside the Try still runs the Finally below, so the write
                        ' gate is released on this path too.
                        Return playlistID
                    Catch
                        Try
                            transaction.Rollback()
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

    ' Renames a saved Fill Playlist. The playlist ID stays the same so saved playlist
    ' tracks and the active fill music queue link are not affected. Duplicate names are
    ' blocked here before the database sees a unique-index error.
    Public Shared Sub RenameFillMusicPlaylist(FillMusicPlaylistID As Integer, NewPlaylistName As String)
        Dim cleanName As String = (NewPlaylistName & "").Trim()
        If FillMusicPlaylistID <= 0 Then Throw New ArgumentException("The selected saved Fill Playlist is missing.")
        If String.IsNullOrWhiteSpace(cleanName) Then Throw New ArgumentException("The new saved Fill Playlist name is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using conn As SqliteConnection = GetConnection()
                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    Try
                        Using existingCmd As SqliteCommand = conn.CreateCommand()
                            existingCmd.Transaction = transaction
                            ' Excludes the playlist's own ID, so changing only the letter case of
                            ' its own name is allowed and is not reported as a clash.
                            existingCmd.CommandText = "SELECT FillMusicPlaylistID FROM FillMusicPlaylists WHERE IsActive = 1 AND PlaylistName = $PlaylistName COLLATE NOCASE AND FillMusicPlaylistID <> $FillMusicPlaylistID LIMIT 1;"
                            existingCmd.Parameters.AddWithValue("$PlaylistName", cleanName)
                            existingCmd.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)

                            Dim existingValue As Object = existingCmd.ExecuteScalar()
                            If existingValue IsNot Nothing AndAlso existingValue IsNot DBNull.Value Then
                                Throw New InvalidOperationException("Another saved Fill Playlist already has this name.")
                            End If
                        End Using

                        Using renameCmd As SqliteCommand = conn.CreateCommand()
                            renameCmd.Transaction = transaction
                            ' The IsActive filter means an inactive or unknown ID updates 0 rows.
                            ' That raises the exception below, and the Catch block rolls the
                            ' transaction back.
                            renameCmd.CommandText = "UPDATE FillMusicPlaylists SET PlaylistName = $PlaylistName, LastUpdated = CURRENT_TIMESTAMP WHERE FillMusicPlaylistID = $FillMusicPlaylistID AND IsActive = 1;"
                            renameCmd.Parameters.AddWithValue("$PlaylistName", cleanName)
                            renameCmd.Parameters.AddWithValue("$FillMusicPlaylistID", FillMusicPlaylistID)
                            If renameCmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("The selected saved Fill Playlist could not be found.")
                        End Using

                        transaction.Commit()
                    Catch
                        Try
                            transaction.Rollback()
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

End Class

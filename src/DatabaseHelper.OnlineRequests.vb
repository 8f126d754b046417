' Keeps a local SQLite record of song requests fetched from an online venue service and moves each
' one through a local status: rows start as 'New' and become 'Queued', 'Ignored', 'Duplicate' or
' 'Blocked', and unblocking turns 'Blocked' back into 'New'. Each fetched batch is inserted in one
' transaction. Callers can then find which remote requests are already stored, retire duplicates,
' apply venue-wide requester blocks, and list or count what is still new. Blocks live in a
' per-venue table that is unique on venue and requester token. Every public write runs between
' EnterDatabaseWriteGate and ExitDatabaseWriteGate, with the exit in a Finally block, while reads
' open their own connection without the gate.
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Schema step that runs on the caller's connection and transaction, so it commits or rolls
    ''' back together with the rest of the caller's schema work.
    ''' </summary>
    Private Shared Sub EnsureOnlineRequestsColumns(Connection As SqliteConnection, Transaction As SqliteTransaction)
        EnsureColumnExists(Connection, Transaction, "OnlineRequests", "RequesterToken", "TEXT NOT NULL DEFAULT ''")
        EnsureColumnExists(Connection, Transaction, "OnlineRequests", "SingerQueueSongID", "INTEGER NOT NULL DEFAULT 0")
        ' Backfills the link to a specific SingerQueueSongs row for requests that were queued with
        ' a track but without a song id. A row is filled only when exactly one SingerQueueSongs
        ' row matches its queue entry and track, so MIN just picks that single row. If queue entry
        ' 5 holds track 12 twice, the count is 2 and the row stays at 0 rather than guessing. The
        ' SingerQueueSongID = 0 filter makes the statement safe to run again, and it also picks up
        ' rows later saved by MarkLocalOnlineRequestQueued without a song id.
        ExecuteNonQuery(Connection, Transaction, "UPDATE OnlineRequests SET SingerQueueSongID = (SELECT MIN(SingerQueueSongs.SingerQueueSongID) FROM SingerQueueSongs WHERE SingerQueueSongs.QueueEntryID = OnlineRequests.QueueEntryID AND SingerQueueSongs.TrackID = OnlineRequests.MatchedTrackID) WHERE SingerQueueSongID = 0 AND QueueEntryID > 0 AND MatchedTrackID > 0 AND 1 = (SELECT COUNT(*) FROM SingerQueueSongs WHERE SingerQueueSongs.QueueEntryID = OnlineRequests.QueueEntryID AND SingerQueueSongs.TrackID = OnlineRequests.MatchedTrackID);")
        ' Supports lookups of requests by their queue song together with their active flag and
        ' local status.
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_OnlineRequests_SingerQueueSong ON OnlineRequests(SingerQueueSongID, IsActive, LocalStatus);")
    End Sub

    ''' <summary>
    ''' Creates the per-venue block list. Rows are deactivated rather than deleted, so IsActive
    ''' decides whether a block applies.
    ''' </summary>
    Private Shared Sub CreateOnlineBlockedRequestersTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim sql As String =
            "CREATE TABLE IF NOT EXISTS OnlineBlockedRequesters (" &
            "OnlineBlockedRequesterID INTEGER PRIMARY KEY AUTOINCREMENT, " &
            "VenueID INTEGER NOT NULL, " &
            "RequesterToken TEXT NOT NULL DEFAULT '', " &
            "DisplayName TEXT NOT NULL DEFAULT '', " &
            "LastSingerName TEXT NOT NULL DEFAULT '', " &
            "LastArtist TEXT NOT NULL DEFAULT '', " &
            "LastTitle TEXT NOT NULL DEFAULT '', " &
            "LastRemoteRequestID INTEGER NOT NULL DEFAULT 0, " &
            "DateBlocked TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "IsActive INTEGER NOT NULL DEFAULT 1, " &
            "FOREIGN KEY (VenueID) REFERENCES Venues(VenueID)" &
            ");"
        ExecuteNonQuery(Connection, Transaction, sql)
        ' This unique index is the conflict target that the ON CONFLICT(VenueID, RequesterToken)
        ' upsert in BlockOnlineRequesterForVenue requires. SQLite rejects an upsert whose conflict
        ' target has no matching unique index, and the index also keeps a single block row per
        ' token per venue.
        ExecuteNonQuery(Connection, Transaction,
                        "CREATE UNIQUE INDEX IF NOT EXISTS UX_OnlineBlockedRequesters_VenueToken " &
                        "ON OnlineBlockedRequesters(VenueID, RequesterToken);")
        ' Matches the filter and sort of GetActiveOnlineBlockedRequesters: venue, active flag,
        ' then display name.
        ExecuteNonQuery(Connection, Transaction,
                        "CREATE INDEX IF NOT EXISTS IX_OnlineBlockedRequesters_VenueActive " &
                        "ON OnlineBlockedRequesters(VenueID, IsActive, DisplayName);")
    End Sub

    ''' <summary>
    ''' Stores a fetched batch and returns how many rows were actually inserted. Bad show, venue or
    ''' venue code throw, but a null or empty list returns 0 before any database access.
    ''' </summary>
    Public Shared Function SaveFetchedOnlineRequests(ShowID As Integer, VenueID As Integer, VenueCode As String, Requests As List(Of OnlineRequestSummary)) As Integer
        If ShowID <= 0 Then Throw New ArgumentException("An active show is required before online requests can be saved locally.")
        If VenueID <= 0 Then Throw New ArgumentException("An active venue is required before online requests can be saved locally.")

        Dim normalizedVenueCode As String = (If(VenueCode, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedVenueCode) Then Throw New ArgumentException("The online venue code is missing.")
        ' Every inserted row gets this trimmed venue code, so the acknowledgement lookup, which
        ' filters on VenueCode, has to receive the same code.
        If Requests Is Nothing OrElse Requests.Count = 0 Then Return 0

        Dim insertedCount As Integer = 0
        ' The gate is entered before the connection opens and released in the Finally block, so it
        ' is released even when validation inside the loop or the transaction throws.
        EnterDatabaseWriteGate("")
        Try
            Using connection = GetConnection()
                Using transaction = connection.BeginTransaction()
                    Try
                        For i = 0 To Requests.Count - 1
                            Dim request = Requests(i)
                            ' Entries that are null or have no positive remote id are skipped
                            ' silently and do not count toward the result.
                            If request Is Nothing OrElse request.RemoteRequestID <= 0 Then Continue For

                            Using command = connection.CreateCommand()
                                command.Transaction = transaction
                                ' INSERT OR IGNORE skips a row that the table's constraints reject
                                ' instead of failing the batch. ExecuteNonQuery then returns 0 for
                                ' that row, so insertedCount counts only rows that are really new.
                                ' MatchedTrackID and QueueEntryID start at 0 and IsActive at 1, so
                                ' every new row is unqueued and visible.
                                command.CommandText =
                                    "INSERT OR IGNORE INTO OnlineRequests " &
                                    "(ShowID, VenueID, RemoteRequestID, VenueCode, SingerName, Artist, Title, " &
                                    "KeyOrNote, RequestNote, RequesterToken, SubmittedAt, DateFetched, OnlineStatus, LocalStatus, " &
                                    "MatchedTrackID, QueueEntryID, IsActive, LastUpdated) " &
                                    "VALUES ($ShowID, $VenueID, $RemoteRequestID, $VenueCode, $SingerName, $Artist, $Title, " &
                                    "$KeyOrNote, $RequestNote, $RequesterToken, $SubmittedAt, CURRENT_TIMESTAMP, $OnlineStatus, $LocalStatus, " &
                                    "0, 0, 1, CURRENT_TIMESTAMP);"
                                command.Parameters.AddWithValue("$ShowID", ShowID)
                                command.Parameters.AddWithValue("$VenueID", VenueID)
                                command.Parameters.AddWithValue("$RemoteRequestID", request.RemoteRequestID)
                                command.Parameters.AddWithValue("$VenueCode", normalizedVenueCode)
                                ' Text fields are stored trimmed, and null becomes an empty
                                ' string. The duplicate check compares these same columns after
                                ' TRIM and LOWER.
                                command.Parameters.AddWithValue("$SingerName", If(request.SingerName, "").Trim())
                                command.Parameters.AddWithValue("$Artist", If(request.Artist, "").Trim())
                                command.Parameters.AddWithValue("$Title", If(request.Title, "").Trim())
                                command.Parameters.AddWithValue("$KeyOrNote", If(request.KeyOrNote, "").Trim())
                                command.Parameters.AddWithValue("$RequestNote", If(request.RequestNote, "").Trim())
                                command.Parameters.AddWithValue("$RequesterToken", If(request.RequesterToken, "").Trim())
                                command.Parameters.AddWithValue("$SubmittedAt", If(request.SubmittedAt, "").Trim())
                                ' The defaults 'Fetched' and 'New' apply only when the value is
                                ' null. An empty string stays empty after Trim, and a row whose
                                ' LocalStatus is empty is never picked up by the 'New' queries.
                                command.Parameters.AddWithValue("$OnlineStatus", If(request.OnlineStatus, "Fetched").Trim())
                                command.Parameters.AddWithValue("$LocalStatus", If(request.LocalStatus, "New").Trim())
                                insertedCount += command.ExecuteNonQuery()
                            End Using
                        Next

                        ' The whole batch commits at once, so a failure on any row leaves none of
                        ' the batch stored.
                        transaction.Commit()
                    Catch
                        ' A failing Rollback is swallowed so that the bare Throw below rethrows
                        ' the original insert error instead of the rollback error.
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

        Return insertedCount
    End Function

    ''' <summary>
    ''' Returns the caller's own request objects, not new ones, for those remote ids that already
    ''' have an active local row for this show, venue and code. Invalid arguments give an empty list
    ''' rather than an exception.
    ''' </summary>
    Public Shared Function GetLocallyStoredOnlineRequestsForAcknowledgement(ShowID As Integer, VenueID As Integer, VenueCode As String, Requests As List(Of OnlineRequestSummary)) As List(Of OnlineRequestSummary)
        Dim localRows As New List(Of OnlineRequestSummary)

        If ShowID <= 0 OrElse VenueID <= 0 OrElse Requests Is Nothing OrElse Requests.Count = 0 Then
            Return localRows
        End If

        Dim normalizedVenueCode As String = (If(VenueCode, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedVenueCode) Then
            Return localRows
        End If

        ' Keeps only the first object for each positive remote id. For input ids 7, 9 and 7, the
        ' dictionary holds the first 7 and the 9.
        Dim remoteRequestsById As New Dictionary(Of Integer, OnlineRequestSummary)
        For Each request In Requests
            If request IsNot Nothing AndAlso request.RemoteRequestID > 0 AndAlso Not remoteRequestsById.ContainsKey(request.RemoteRequestID) Then
                remoteRequestsById.Add(request.RemoteRequestID, request)
            End If
        Next

        If remoteRequestsById.Count = 0 Then
            Return localRows
        End If

        Using connection = GetConnection()
            Using command = connection.CreateCommand()
                ' Reads every active row for the show, venue and code, then matches them in
                ' memory. Rows made inactive as 'Duplicate' or 'Blocked' are therefore not
                ' reported, while 'Ignored' and 'Queued' rows, which stay active, are.
                command.CommandText =
                    "SELECT RemoteRequestID FROM OnlineRequests " &
                    "WHERE ShowID = $ShowID AND VenueID = $VenueID AND VenueCode = $VenueCode AND IsActive = 1;"
                command.Parameters.AddWithValue("$ShowID", ShowID)
                command.Parameters.AddWithValue("$VenueID", VenueID)
                command.Parameters.AddWithValue("$VenueCode", normalizedVenueCode)

                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim remoteRequestID As Integer = Convert.ToInt32(reader("RemoteRequestID"))
                        Dim request As OnlineRequestSummary = Nothing
                        If remoteRequestsById.TryGetValue(remoteRequestID, request) Then
                            localRows.Add(request)
                            ' Removing a matched id means a remote request is returned at most
                            ' once, even when several local rows share it. The result follows the
                            ' reader's row order, not the input order.
                            remoteRequestsById.Remove(remoteRequestID)
                        End If
                    End While
                End Using
            End Using
        End Using

        Return localRows
    End Function

    ''' <summary>
    ''' Lists the requests still waiting for a decision. It uses the same filter as
    ''' GetNewLocalOnlineRequestCount, so the count and the list agree at the same moment.
    ''' </summary>
    Public Shared Function GetNewLocalOnlineRequests(ShowID As Integer, VenueID As Integer) As List(Of OnlineRequestSummary)
        Dim rows As New List(Of OnlineRequestSummary)

        If ShowID <= 0 OrElse VenueID <= 0 Then
            Return rows
        End If

        Using connection = GetConnection()
            Using command = connection.CreateCommand()
                ' The sort key is submission time, then remote id, then local id, which makes the
                ' order deterministic even when timestamps tie.
                command.CommandText =
                    "SELECT LocalOnlineRequestID, ShowID, VenueID, RemoteRequestID, VenueCode, SingerName, Artist, Title, KeyOrNote, RequestNote, RequesterToken, SubmittedAt, DateFetched, OnlineStatus, LocalStatus, MatchedTrackID, QueueEntryID, SingerQueueSongID " &
                    "FROM OnlineRequests " &
                    "WHERE ShowID = $ShowID AND VenueID = $VenueID AND IsActive = 1 AND LocalStatus = 'New' " &
                    "ORDER BY SubmittedAt, RemoteRequestID, LocalOnlineRequestID;"
                command.Parameters.AddWithValue("$ShowID", ShowID)
                command.Parameters.AddWithValue("$VenueID", VenueID)

                Using reader = command.ExecuteReader()
                    While reader.Read()
                        rows.Add(New OnlineRequestSummary With {
                            .LocalOnlineRequestID = Convert.ToInt32(reader("LocalOnlineRequestID")),
                            .ShowID = Convert.ToInt32(reader("ShowID")),
                            .VenueID = Convert.ToInt32(reader("VenueID")),
                            .RemoteRequestID = Convert.ToInt32(reader("RemoteRequestID")),
                            .VenueCode = reader("VenueCode").ToString(),
                            .SingerName = reader("SingerName").ToString(),
                            .Artist = reader("Artist").ToString(),
                            .Title = reader("Title").ToString(),
                            .KeyOrNote = reader("KeyOrNote").ToString(),
                            .RequestNote = reader("RequestNote").ToString(),
                            .RequesterToken = reader("RequesterToken").ToString(),
                            .SubmittedAt = reader("SubmittedAt").ToString(),
                            .DateFetched = reader("DateFetched").ToString(),
                            .OnlineStatus = reader("OnlineStatus").ToString(),
                            .LocalStatus = reader("LocalStatus").ToString(),
                            .MatchedTrackID = Convert.ToInt32(reader("MatchedTrackID")),
                            .QueueEntryID = Convert.ToInt32(reader("QueueEntryID")),
                            .SingerQueueSongID = Convert.ToInt32(reader("SingerQueueSongID"))
                        })
                    End While
                End Using
            End Using
        End Using

        Return rows
    End Function

    ''' <summary>
    ''' Marks active 'New' requests as 'Duplicate' and inactive, and returns how many were retired.
    ''' A request counts as the same as another row when it has the same remote id. It also counts
    ''' as the same when it has a different remote id but the same non-blank requester token, equal
    ''' trimmed case-insensitive singer, artist, title, key and note, and submission times within 10
    ''' seconds of each other.
    ''' </summary>
    Public Shared Function RetireDuplicateNewOnlineRequests(ShowID As Integer, VenueID As Integer) As Integer
        If ShowID <= 0 OrElse VenueID <= 0 Then Return 0

        EnterDatabaseWriteGate("")
        Try
            Using connection = GetConnection()
                Using command = connection.CreateCommand()
                    command.CommandText =
                        "UPDATE OnlineRequests " &
                        "SET LocalStatus = 'Duplicate', IsActive = 0, LastUpdated = CURRENT_TIMESTAMP " &
                        "WHERE LocalOnlineRequestID IN (" &
                        "SELECT CurrentRequest.LocalOnlineRequestID " &
                        "FROM OnlineRequests CurrentRequest " &
                        "WHERE CurrentRequest.ShowID = $ShowID " &
                        "AND CurrentRequest.VenueID = $VenueID " &
                        "AND CurrentRequest.IsActive = 1 " &
                        "AND CurrentRequest.LocalStatus = 'New' " &
                        "AND CurrentRequest.RemoteRequestID > 0 " &
                        "AND (" &
                        "EXISTS (" &
                        "SELECT 1 FROM OnlineRequests DealtRequest " &
                        "WHERE DealtRequest.ShowID = CurrentRequest.ShowID " &
                        "AND DealtRequest.VenueID = CurrentRequest.VenueID " &
                        "AND (DealtRequest.RemoteRequestID = CurrentRequest.RemoteRequestID " &
                        "OR (DealtRequest.RemoteRequestID <> CurrentRequest.RemoteRequestID " &
                        "AND TRIM(CurrentRequest.RequesterToken) <> '' " &
                        "AND DealtRequest.RequesterToken = CurrentRequest.RequesterToken " &
                        "AND LOWER(TRIM(DealtRequest.SingerName)) = LOWER(TRIM(CurrentRequest.SingerName)) " &
                        "AND LOWER(TRIM(DealtRequest.Artist)) = LOWER(TRIM(CurrentRequest.Artist)) " &
                        "AND LOWER(TRIM(DealtRequest.Title)) = LOWER(TRIM(CurrentRequest.Title)) " &
                        "AND LOWER(TRIM(DealtRequest.KeyOrNote)) = LOWER(TRIM(CurrentRequest.KeyOrNote)) " &
                        "AND LOWER(TRIM(DealtRequest.RequestNote)) = LOWER(TRIM(CurrentRequest.RequestNote)) " &
                        "AND ABS((julianday(DealtRequest.SubmittedAt) - julianday(CurrentRequest.SubmittedAt)) * 86400.0) <= 10.0)) " &
                        "AND DealtRequest.LocalOnlineRequestID <> CurrentRequest.LocalOnlineRequestID " &
                        "AND (DealtRequest.LocalStatus <> 'New' OR DealtRequest.QueueEntryID > 0 OR DealtRequest.IsActive = 0)" &
                        ") OR EXISTS (" &
                        "SELECT 1 FROM OnlineRequests EarlierNewRequest " &
                        "WHERE EarlierNewRequest.ShowID = CurrentRequest.ShowID " &
                        "AND EarlierNewRequest.VenueID = CurrentRequest.VenueID " &
                        "AND (EarlierNewRequest.RemoteRequestID = CurrentRequest.RemoteRequestID " &
                        "OR (EarlierNewRequest.RemoteRequestID <> CurrentRequest.RemoteRequestID " &
                        "AND TRIM(CurrentRequest.RequesterToken) <> '' " &
                        "AND EarlierNewRequest.RequesterToken = CurrentRequest.RequesterToken " &
                        "AND LOWER(TRIM(EarlierNewRequest.SingerName)) = LOWER(TRIM(CurrentRequest.SingerName)) " &
                        "AND LOWER(TRIM(EarlierNewRequest.Artist)) = LOWER(TRIM(CurrentRequest.Artist)) " &
                        "AND LOWER(TRIM(EarlierNewRequest.Title)) = LOWER(TRIM(CurrentRequest.Title)) " &
                        "AND LOWER(TRIM(EarlierNewRequest.KeyOrNote)) = LOWER(TRIM(CurrentRequest.KeyOrNote)) " &
                        "AND LOWER(TRIM(EarlierNewRequest.RequestNote)) = LOWER(TRIM(CurrentRequest.RequestNote)) " &
                        "AND ABS((julianday(EarlierNewRequest.SubmittedAt) - julianday(CurrentRequest.SubmittedAt)) * 86400.0) <= 10.0)) " &
                        "AND EarlierNewRequest.IsActive = 1 " &
                        "AND EarlierNewRequest.LocalStatus = 'New' " &
                        "AND EarlierNewRequest.LocalOnlineRequestID < CurrentRequest.LocalOnlineRequestID" &
                        ")" &
                        ")" &
                        ");"
                    command.Parameters.AddWithValue("$ShowID", ShowID)
                    command.Parameters.AddWithValue("$VenueID", VenueID)
                    Return command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' A plain count read, so it runs without the write gate. It returns 0 for invalid ids instead
    ''' of throwing.
    ''' </summary>
    Public Shared Function GetNewLocalOnlineRequestCount(ShowID As Integer, VenueID As Integer) As Integer
        If ShowID <= 0 OrElse VenueID <= 0 Then Return 0

        Using connection = GetConnection()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "SELECT COUNT(*) FROM OnlineRequests " &
                    "WHERE ShowID = $ShowID AND VenueID = $VenueID AND IsActive = 1 AND LocalStatus = 'New';"
                command.Parameters.AddWithValue("$ShowID", ShowID)
                command.Parameters.AddWithValue("$VenueID", VenueID)
                Return Convert.ToInt32(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Changes only the status. The row stays active, so it is still reported to the
    ''' acknowledgement lookup, and it counts as handled when later copies are checked for
    ''' duplicates. An id with no matching row updates nothing and raises no error.
    ''' </summary>
    Public Shared Sub MarkLocalOnlineRequestIgnored(LocalOnlineRequestID As Integer)
        If LocalOnlineRequestID <= 0 Then Throw New ArgumentException("The selected online request is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using connection = GetConnection()
                Using command = connection.CreateCommand()
                    command.CommandText =
                        "UPDATE OnlineRequests " &
                        "SET LocalStatus = 'Ignored', LastUpdated = CURRENT_TIMESTAMP " &
                        "WHERE LocalOnlineRequestID = $LocalOnlineRequestID;"
                    command.Parameters.AddWithValue("$LocalOnlineRequestID", LocalOnlineRequestID)
                    command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Records where a request went in the queue. IsActive is left unchanged, so the row still
    ''' counts as handled for the duplicate check.
    ''' </summary>
    Public Shared Sub MarkLocalOnlineRequestQueued(LocalOnlineRequestID As Integer, QueueEntryID As Integer, MatchedTrackID As Integer, Optional SingerQueueSongID As Integer = 0)
        If LocalOnlineRequestID <= 0 Then Throw New ArgumentException("The selected online request is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The queue entry is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using connection = GetConnection()
                Using command = connection.CreateCommand()
                    command.CommandText =
                        "UPDATE OnlineRequests " &
                        "SET LocalStatus = 'Queued', QueueEntryID = $QueueEntryID, MatchedTrackID = $MatchedTrackID, SingerQueueSongID = $SingerQueueSongID, " &
                        "LastUpdated = CURRENT_TIMESTAMP " &
                        "WHERE LocalOnlineRequestID = $LocalOnlineRequestID;"
                    command.Parameters.AddWithValue("$LocalOnlineRequestID", LocalOnlineRequestID)
                    command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                    ' Negative track and song ids are stored as 0. A song id of 0 leaves the row
                    ' eligible for the backfill in EnsureOnlineRequestsColumns when the match
                    ' there is unambiguous.
                    command.Parameters.AddWithValue("$MatchedTrackID", Math.Max(0, MatchedTrackID))
                    command.Parameters.AddWithValue("$SingerQueueSongID", Math.Max(0, SingerQueueSongID))
                    command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Applies the venue's active blocks to this show's still-new requests. Blocks are stored per
    ''' venue, so one block covers every show at that venue whenever this is called for it.
    ''' </summary>
    Public Shared Function ApplyBlockedOnlineRequestersToNewRequests(ShowID As Integer, VenueID As Integer) As Integer
        If ShowID <= 0 OrElse VenueID <= 0 Then Return 0

        EnterDatabaseWriteGate("")
        Try
            Using connection = GetConnection()
                Using command = connection.CreateCommand()
                    ' Rows with blank tokens are never blocked. Tokens must match exactly, and
                    ' both sides are stored trimmed because the save and block methods trim them.
                    command.CommandText =
                        "UPDATE OnlineRequests " &
                        "SET LocalStatus = 'Blocked', IsActive = 0, LastUpdated = CURRENT_TIMESTAMP " &
                        "WHERE ShowID = $ShowID " &
                        "AND VenueID = $VenueID " &
                        "AND IsActive = 1 " &
                        "AND LocalStatus = 'New' " &
                        "AND TRIM(RequesterToken) <> '' " &
                        "AND EXISTS (" &
                        "SELECT 1 FROM OnlineBlockedRequesters BlockedRequester " &
                        "WHERE BlockedRequester.VenueID = OnlineRequests.VenueID " &
                        "AND BlockedRequester.RequesterToken = OnlineRequests.RequesterToken " &
                        "AND BlockedRequester.IsActive = 1" &
                        ");"
                    command.Parameters.AddWithValue("$ShowID", ShowID)
                    command.Parameters.AddWithValue("$VenueID", VenueID)
                    Return command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Returns only active blocks for the venue, sorted by display name without regard to case and
    ''' then by the most recently updated entry. An invalid venue gives an empty list.
    ''' </summary>
    Public Shared Function GetActiveOnlineBlockedRequesters(VenueID As Integer) As List(Of DatabaseHelper.OnlineBlockedRequesterSummary)
        Dim rows As New List(Of OnlineBlockedRequesterSummary)
        If VenueID <= 0 Then Return rows

        Using connection = GetConnection()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "SELECT OnlineBlockedRequesterID, VenueID, RequesterToken, DisplayName, LastSingerName, LastArtist, LastTitle, " &
                    "LastRemoteRequestID, DateBlocked, LastUpdated " &
                    "FROM OnlineBlockedRequesters " &
                    "WHERE VenueID = $VenueID AND IsActive = 1 " &
                    "ORDER BY DisplayName COLLATE NOCASE, LastUpdated DESC;"
                command.Parameters.AddWithValue("$VenueID", VenueID)

                Using reader = command.ExecuteReader()
                    While reader.Read()
                        rows.Add(New OnlineBlockedRequesterSummary With {
                            .OnlineBlockedRequesterID = Convert.ToInt32(reader("OnlineBlockedRequesterID")),
                            .VenueID = Convert.ToInt32(reader("VenueID")),
                            .RequesterToken = reader("RequesterToken").ToString(),
                            .DisplayName = reader("DisplayName").ToString(),
                            .LastSingerName = reader("LastSingerName").ToString(),
                            .LastArtist = reader("LastArtist").ToString(),
                            .LastTitle = reader("LastTitle").ToString(),
                            .LastRemoteRequestID = Convert.ToInt32(reader("LastRemoteRequestID")),
                            .DateBlocked = reader("DateBlocked").ToString(),
                            .LastUpdated = reader("LastUpdated").ToString()
                        })
                    End While
                End Using
            End Using
        End Using

        Return rows
    End Function

    ''' <summary>
    ''' Records or refreshes a block for the token. When ShowID is positive, it also blocks that
    ''' show's 'New' requests from the token in the same transaction. The return value is the number
    ''' of requests blocked, which is 0 when no show is given even though the block is stored.
    ''' </summary>
    Public Shared Function BlockOnlineRequesterForVenue(VenueID As Integer, RequesterToken As String, DisplayName As String,
                                                        LastSingerName As String, LastArtist As String, LastTitle As String,
                                                        LastRemoteRequestID As Integer, Optional ShowID As Integer = 0) As Integer
        If VenueID <= 0 Then Throw New ArgumentException("The selected venue is missing.")
        Dim normalizedToken As String = (If(RequesterToken, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedToken) Then
            Throw New ArgumentException("The selected online request does not include a requester token.")
        End If

        Dim affectedRequestCount As Integer = 0
        EnterDatabaseWriteGate("")
        Try
            Using connection = GetConnection()
                Using transaction = connection.BeginTransaction()
                    Using command = connection.CreateCommand()
                        command.Transaction = transaction
                        ' On a repeated block, the upsert updates the existing row: it reactivates
                        ' the row and refreshes the display details and LastUpdated, but keeps the
                        ' original ID and DateBlocked.
                        command.CommandText =
                            "INSERT INTO OnlineBlockedRequesters (VenueID, RequesterToken, DisplayName, LastSingerName, LastArtist, LastTitle, LastRemoteRequestID, DateBlocked, LastUpdated, IsActive) " &
                            "VALUES ($VenueID, $RequesterToken, $DisplayName, $LastSingerName, $LastArtist, $LastTitle, $LastRemoteRequestID, CURRENT_TIMESTAMP, CURRENT_TIMESTAMP, 1) " &
                            "ON CONFLICT(VenueID, RequesterToken) DO UPDATE SET " &
                            "DisplayName = excluded.DisplayName, LastSingerName = excluded.LastSingerName, LastArtist = excluded.LastArtist, " &
                            "LastTitle = excluded.LastTitle, LastRemoteRequestID = excluded.LastRemoteRequestID, " &
                            "LastUpdated = CURRENT_TIMESTAMP, IsActive = 1;"
                        command.Parameters.AddWithValue("$VenueID", VenueID)
                        command.Parameters.AddWithValue("$RequesterToken", normalizedToken)
                        command.Parameters.AddWithValue("$DisplayName", If(DisplayName, "").Trim())
                        command.Parameters.AddWithValue("$LastSingerName", If(LastSingerName, "").Trim())
                        command.Parameters.AddWithValue("$LastArtist", If(LastArtist, "").Trim())
                        command.Parameters.AddWithValue("$LastTitle", If(LastTitle, "").Trim())
                        command.Parameters.AddWithValue("$LastRemoteRequestID", Math.Max(0, LastRemoteRequestID))
                        command.ExecuteNonQuery()
                    End Using

                    If ShowID > 0 Then
                        Using command = connection.CreateCommand()
                            command.Transaction = transaction
                            ' Unlike ApplyBlockedOnlineRequestersToNewRequests, this update does
                            ' not filter on IsActive and only touches the one given show.
                            command.CommandText =
                                "UPDATE OnlineRequests " &
                                "SET LocalStatus = 'Blocked', IsActive = 0, LastUpdated = CURRENT_TIMESTAMP " &
                                "WHERE ShowID = $ShowID AND VenueID = $VenueID AND RequesterToken = $RequesterToken AND LocalStatus = 'New';"
                            command.Parameters.AddWithValue("$ShowID", ShowID)
                            command.Parameters.AddWithValue("$VenueID", VenueID)
                            command.Parameters.AddWithValue("$RequesterToken", normalizedToken)
                            affectedRequestCount = command.ExecuteNonQuery()
                        End Using
                    End If

                    ' There is no explicit Rollback here. If either command throws, the
                    ' transaction is disposed without being committed, so neither the block nor
                    ' the status change is kept.
                    transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try

        Return affectedRequestCount
    End Function

    ''' <summary>
    ''' Deactivates the block rather than deleting it, so blocking the token again goes through the
    ''' upsert and reactivates the same row. When ShowID is positive, it returns the number of that
    ''' show's requests released.
    ''' </summary>
    Public Shared Function UnblockOnlineRequesterForVenue(VenueID As Integer, RequesterToken As String, Optional ShowID As Integer = 0) As Integer
        If VenueID <= 0 Then Throw New ArgumentException("The selected venue is missing.")
        Dim normalizedToken As String = (If(RequesterToken, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedToken) Then Throw New ArgumentException("The selected requester token is missing.")

        Dim releasedRequestCount As Integer = 0
        EnterDatabaseWriteGate("")
        Try
            Using connection = GetConnection()
                Using transaction = connection.BeginTransaction()
                    Using command = connection.CreateCommand()
                        command.Transaction = transaction
                        ' Updating a token that was never blocked matches no row and is not an
                        ' error.
                        command.CommandText =
                            "UPDATE OnlineBlockedRequesters SET IsActive = 0, LastUpdated = CURRENT_TIMESTAMP " &
                            "WHERE VenueID = $VenueID AND RequesterToken = $RequesterToken;"
                        command.Parameters.AddWithValue("$VenueID", VenueID)
                        command.Parameters.AddWithValue("$RequesterToken", normalizedToken)
                        command.ExecuteNonQuery()
                    End Using

                    If ShowID > 0 Then
                        Using command = connection.CreateCommand()
                            command.Transaction = transaction
                            ' Only rows still marked 'Blocked' are restored to active 'New'. Rows
                            ' retired as 'Duplicate' or already queued stay as they are, and
                            ' restored rows can be checked again by
                            ' RetireDuplicateNewOnlineRequests.
                            command.CommandText =
                                "UPDATE OnlineRequests SET LocalStatus = 'New', IsActive = 1, LastUpdated = CURRENT_TIMESTAMP " &
                                "WHERE ShowID = $ShowID AND VenueID = $VenueID AND RequesterToken = $RequesterToken AND LocalStatus = 'Blocked';"
                            command.Parameters.AddWithValue("$ShowID", ShowID)
                            command.Parameters.AddWithValue("$VenueID", VenueID)
                            command.Parameters.AddWithValue("$RequesterToken", normalizedToken)
                            releasedRequestCount = command.ExecuteNonQuery()
                        End Using
                    End If

                    ' Both updates commit together, so the block list and the show's request
                    ' statuses never disagree after a failure.
                    transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try

        Return releasedRequestCount
    End Function

End Class

' Stores and reads the online-request settings of each venue, the local copies of fetched online
' requests, and an outbox of status changes waiting to go back to the request server, all in
' SQLite through this partial DatabaseHelper. Every write first enters the database write gate and
' leaves it in a Finally block. Status changes update the OnlineRequests rows and upsert one
' outbox row per venue and remote request in a single transaction. A sender reads pending rows
' with GetPendingOnlineRequestStatusUpdates, then reports each result through
' CompleteOnlineRequestStatusUpdate or FailOnlineRequestStatusUpdate by OutboxID.
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Returns "" when the ID is not positive, when no venue row matches (ExecuteScalar gives
    ''' Nothing), or when the column is NULL; otherwise it returns the stored text with surrounding
    ''' whitespace trimmed.
    ''' </summary>
    Public Shared Function GetVenueOnlineRequestStatus(VenueID As Integer) As String
        If VenueID <= 0 Then
            Return ""
        End If

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT OnlineRequestVenueStatus FROM Venues WHERE VenueID = $VenueID LIMIT 1;"
                Command.Parameters.AddWithValue("$VenueID", VenueID)
                Dim Result = Command.ExecuteScalar()
                If Result Is Nothing OrElse Result Is DBNull.Value Then
                    Return ""
                End If

                Return Result.ToString().Trim()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns 0 for a non-positive ID, a missing venue or a NULL column, so 0 also means "no
    ''' server ID". Stored values are converted with Convert.ToInt32.
    ''' </summary>
    Public Shared Function GetVenueOnlineRequestServerID(VenueID As Integer) As Integer
        If VenueID <= 0 Then
            Return 0
        End If

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT OnlineRequestVenueServerID FROM Venues WHERE VenueID = $VenueID LIMIT 1;"
                Command.Parameters.AddWithValue("$VenueID", VenueID)
                Dim Result = Command.ExecuteScalar()
                If Result Is Nothing OrElse Result Is DBNull.Value Then
                    Return 0
                End If

                Return Convert.ToInt32(Result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Records the code, server ID and status the server issued for a venue. The key columns change
    ''' only when a non-blank private key is supplied, so refreshing the code without a key keeps
    ''' any stored key. Blank input throws ArgumentException before the gate is entered.
    ''' </summary>
    Public Shared Sub SaveServerIssuedVenueOnlineRequestCode(VenueID As Integer,
                                                             OnlineRequestVenueCode As String,
                                                             OnlineRequestVenueServerID As Integer,
                                                             OnlineRequestVenueStatus As String,
                                                             Optional OnlineRequestVenuePrivateApiKey As String = Nothing,
                                                             Optional OnlineRequestVenuePrivateApiKeyVersion As Integer = 0)
        If VenueID <= 0 Then Throw New ArgumentException("The selected venue is missing.")
        ' The code is compared after trimming and upper-casing, so " abc1 " is stored as "ABC1".
        Dim Key As String = If(OnlineRequestVenueCode, "").Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(Key) Then Throw New ArgumentException("The server did not return an online venue code.")
        Dim StatusText As String = If(OnlineRequestVenueStatus, "").Trim()
        ' A blank or missing status falls back to "Active online". SaveVenueOnlineRequestStatus
        ' has no such fallback.
        If String.IsNullOrWhiteSpace(StatusText) Then StatusText = "Active online"

        Dim PrivateKey As String = If(OnlineRequestVenuePrivateApiKey, "").Trim()
        ' The gate is entered just before the Try. The Finally then releases it even when the
        ' connection or the update throws.
        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    ' The key parameters are added only in the branch whose SQL uses them. This
                    ' keeps each command's parameter list matched to its statement.
                    If String.IsNullOrWhiteSpace(PrivateKey) Then
                        Command.CommandText = "UPDATE Venues SET OnlineRequestVenueCode = $OnlineRequestVenueCode, OnlineRequestVenueServerID = $OnlineRequestVenueServerID, OnlineRequestVenueStatus = $OnlineRequestVenueStatus WHERE VenueID = $VenueID;"
                    Else
                        ' CreatedAt is stamped only when it is NULL or "", so it keeps the first
                        ' save time. After ClearVenueOnlineRequestPrivateApiCredentials blanks it,
                        ' the next save stamps it again. LastUpdated is refreshed on every save.
                        Command.CommandText = "UPDATE Venues SET OnlineRequestVenueCode = $OnlineRequestVenueCode, OnlineRequestVenueServerID = $OnlineRequestVenueServerID, OnlineRequestVenueStatus = $OnlineRequestVenueStatus, OnlineRequestVenuePrivateApiKey = $OnlineRequestVenuePrivateApiKey, OnlineRequestVenuePrivateApiKeyVersion = $OnlineRequestVenuePrivateApiKeyVersion, OnlineRequestVenuePrivateApiKeyCreatedAt = CASE WHEN COALESCE(OnlineRequestVenuePrivateApiKeyCreatedAt, '') = '' THEN CURRENT_TIMESTAMP ELSE OnlineRequestVenuePrivateApiKeyCreatedAt END, OnlineRequestVenuePrivateApiKeyLastUpdated = CURRENT_TIMESTAMP WHERE VenueID = $VenueID;"
                        Command.Parameters.AddWithValue("$OnlineRequestVenuePrivateApiKey", PrivateKey)
                        ' Negative versions are stored as 0. For example, -3 becomes 0, and 5
                        ' stays 5.
                        Command.Parameters.AddWithValue("$OnlineRequestVenuePrivateApiKeyVersion", Math.Max(0, OnlineRequestVenuePrivateApiKeyVersion))
                    End If
                    Command.Parameters.AddWithValue("$VenueID", VenueID)
                    Command.Parameters.AddWithValue("$OnlineRequestVenueCode", Key)
                    ' A negative server ID is clamped to 0, the same value the getter returns when
                    ' none is stored.
                    Command.Parameters.AddWithValue("$OnlineRequestVenueServerID", Math.Max(0, OnlineRequestVenueServerID))
                    Command.Parameters.AddWithValue("$OnlineRequestVenueStatus", StatusText)
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored private key trimmed, or "" when the ID is not positive, the venue is
    ''' missing, or the value is NULL.
    ''' </summary>
    Public Shared Function GetVenueOnlineRequestPrivateApiKey(VenueID As Integer) As String
        If VenueID <= 0 Then Return ""
        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT OnlineRequestVenuePrivateApiKey FROM Venues WHERE VenueID = $VenueID LIMIT 1;"
                Command.Parameters.AddWithValue("$VenueID", VenueID)
                Dim Result = Command.ExecuteScalar()
                If Result Is Nothing OrElse Result Is DBNull.Value Then Return ""
                Return Result.ToString().Trim()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns 0 for a non-positive ID, a missing venue or a NULL version. This matches the 0 that
    ''' ClearVenueOnlineRequestPrivateApiCredentials writes.
    ''' </summary>
    Public Shared Function GetVenueOnlineRequestPrivateApiKeyVersion(VenueID As Integer) As Integer
        If VenueID <= 0 Then Return 0
        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT OnlineRequestVenuePrivateApiKeyVersion FROM Venues WHERE VenueID = $VenueID LIMIT 1;"
                Command.Parameters.AddWithValue("$VenueID", VenueID)
                Dim Result = Command.ExecuteScalar()
                If Result Is Nothing OrElse Result Is DBNull.Value Then Return 0
                Return Convert.ToInt32(Result)
            End Using
        End Using
    End Function

    Public Shared Function VenueHasOnlineRequestPrivateApiKey(VenueID As Integer) As Boolean
        ' True only when the stored key has at least one non-whitespace character. An invalid ID
        ' or missing venue therefore gives False.
        Return Not String.IsNullOrWhiteSpace(GetVenueOnlineRequestPrivateApiKey(VenueID))
    End Function

    ''' <summary>
    ''' Lists the active requests of a show that came from the server (RemoteRequestID &gt; 0) and
    ''' are not yet Ignored, Duplicate or Removed, ordered by local ID. The filter is the same as
    ''' the one in MarkOnlineRequestsRemovedForClosedShow. Call this before marking: afterwards the
    ''' same rows have IsActive = 0 and LocalStatus 'Removed', and the list comes back empty.
    ''' </summary>
    Public Shared Function GetOnlineRequestsToClearFromPhonesForClosedShow(ShowID As Integer) As List(Of OnlineRequestSummary)
        Dim Results As New List(Of OnlineRequestSummary)()
        ' A non-positive show ID gives an empty list without opening a connection.
        If ShowID <= 0 Then Return Results

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT LocalOnlineRequestID, ShowID, VenueID, RemoteRequestID, VenueCode, SingerName, Artist, Title, KeyOrNote, RequestNote, RequesterToken, SubmittedAt, DateFetched, OnlineStatus, LocalStatus, MatchedTrackID, QueueEntryID FROM OnlineRequests WHERE ShowID = $ShowID AND IsActive = 1 AND RemoteRequestID > 0 AND LocalStatus NOT IN ('Ignored', 'Duplicate', 'Removed') ORDER BY LocalOnlineRequestID;"
                Command.Parameters.AddWithValue("$ShowID", ShowID)
                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        ' Text columns are declared NOT NULL with defaults, so ToString gives ""
                        ' rather than failing for unset values. The integer conversions rely on
                        ' the same NOT NULL defaults of 0.
                        Results.Add(New OnlineRequestSummary With {
                            .LocalOnlineRequestID = Convert.ToInt32(Reader("LocalOnlineRequestID")),
                            .ShowID = Convert.ToInt32(Reader("ShowID")),
                            .VenueID = Convert.ToInt32(Reader("VenueID")),
                            .RemoteRequestID = Convert.ToInt32(Reader("RemoteRequestID")),
                            .VenueCode = Reader("VenueCode").ToString(),
                            .SingerName = Reader("SingerName").ToString(),
                            .Artist = Reader("Artist").ToString(),
                            .Title = Reader("Title").ToString(),
                            .KeyOrNote = Reader("KeyOrNote").ToString(),
                            .RequestNote = Reader("RequestNote").ToString(),
                            .SubmittedAt = Reader("SubmittedAt").ToString(),
                            .DateFetched = Reader("DateFetched").ToString(),
                            .OnlineStatus = Reader("OnlineStatus").ToString(),
                            .LocalStatus = Reader("LocalStatus").ToString(),
                            .MatchedTrackID = Convert.ToInt32(Reader("MatchedTrackID")),
                            .QueueEntryID = Convert.ToInt32(Reader("QueueEntryID"))
                        })
                    End While
                End Using
            End Using
        End Using

        Return Results
    End Function

    ''' <summary>
    ''' Soft-deletes the rows the listing above returns: they are set to 'Removed', deactivated and
    ''' re-stamped, and are not deleted. If the two WHERE clauses are edited, keep them in step so
    ''' exactly the listed rows get marked.
    ''' </summary>
    Public Shared Sub MarkOnlineRequestsRemovedForClosedShow(ShowID As Integer)
        If ShowID <= 0 Then Return

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    ' Rows already Ignored, Duplicate or Removed, inactive rows, and rows without
                    ' a remote ID are left untouched. Their LastUpdated therefore does not change.
                    Command.CommandText = "UPDATE OnlineRequests SET LocalStatus = 'Removed', IsActive = 0, LastUpdated = CURRENT_TIMESTAMP WHERE ShowID = $ShowID AND IsActive = 1 AND RemoteRequestID > 0 AND LocalStatus NOT IN ('Ignored', 'Duplicate', 'Removed');"
                    Command.Parameters.AddWithValue("$ShowID", ShowID)
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Saves only the private key and its version for a venue, with the same CreatedAt and
    ''' LastUpdated rules as SaveServerIssuedVenueOnlineRequestCode. A blank key throws instead of
    ''' clearing; clearing is done by ClearVenueOnlineRequestPrivateApiCredentials.
    ''' </summary>
    Public Shared Sub SaveVenueOnlineRequestPrivateApiCredentials(VenueID As Integer,
                                                                  PrivateApiKey As String,
                                                                  PrivateApiKeyVersion As Integer)
        If VenueID <= 0 Then Throw New ArgumentException("The selected venue is missing.")
        Dim Key As String = If(PrivateApiKey, "").Trim()
        If String.IsNullOrWhiteSpace(Key) Then Throw New ArgumentException("The private venue API key is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    Command.CommandText = "UPDATE Venues SET OnlineRequestVenuePrivateApiKey = $OnlineRequestVenuePrivateApiKey, OnlineRequestVenuePrivateApiKeyVersion = $OnlineRequestVenuePrivateApiKeyVersion, OnlineRequestVenuePrivateApiKeyCreatedAt = CASE WHEN COALESCE(OnlineRequestVenuePrivateApiKeyCreatedAt, '') = '' THEN CURRENT_TIMESTAMP ELSE OnlineRequestVenuePrivateApiKeyCreatedAt END, OnlineRequestVenuePrivateApiKeyLastUpdated = CURRENT_TIMESTAMP WHERE VenueID = $VenueID;"
                    Command.Parameters.AddWithValue("$VenueID", VenueID)
                    Command.Parameters.AddWithValue("$OnlineRequestVenuePrivateApiKey", Key)
                    ' A negative version is stored as 0.
                    Command.Parameters.AddWithValue("$OnlineRequestVenuePrivateApiKeyVersion", Math.Max(0, PrivateApiKeyVersion))
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Blanks the key, resets the version to 0 and empties CreatedAt, so the next save stamps a
    ''' fresh creation time. LastUpdated records when the clear happened. A missing venue row
    ''' updates nothing and raises no error.
    ''' </summary>
    Public Shared Sub ClearVenueOnlineRequestPrivateApiCredentials(VenueID As Integer)
        If VenueID <= 0 Then Throw New ArgumentException("The selected venue is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    Command.CommandText = "UPDATE Venues SET OnlineRequestVenuePrivateApiKey = '', OnlineRequestVenuePrivateApiKeyVersion = 0, OnlineRequestVenuePrivateApiKeyCreatedAt = '', OnlineRequestVenuePrivateApiKeyLastUpdated = CURRENT_TIMESTAMP WHERE VenueID = $VenueID;"
                    Command.Parameters.AddWithValue("$VenueID", VenueID)
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    Public Shared Sub SaveVenueOnlineRequestStatus(VenueID As Integer, OnlineRequestVenueStatus As String)
        If VenueID <= 0 Then Throw New ArgumentException("The selected venue is missing.")
        ' The status is trimmed but may be empty, in which case "" is stored.
        ' GetVenueOnlineRequestStatus then returns "" for it.
        Dim StatusText As String = If(OnlineRequestVenueStatus, "").Trim()

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    Command.CommandText = "UPDATE Venues SET OnlineRequestVenueStatus = $OnlineRequestVenueStatus WHERE VenueID = $VenueID;"
                    Command.Parameters.AddWithValue("$VenueID", VenueID)
                    Command.Parameters.AddWithValue("$OnlineRequestVenueStatus", StatusText)
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' True only when the trimmed text parses as a Guid. Null, empty or whitespace-only text
    ''' returns False before parsing.
    ''' </summary>
    Private Shared Function IsValidStoredGuidText(GuidText As String) As Boolean
        If String.IsNullOrWhiteSpace(GuidText) Then Return False
        Dim Parsed As Guid
        Return Guid.TryParse(GuidText.Trim(), Parsed)
    End Function

    ''' <summary>
    ''' Applies a status to the local request rows and queues it for the server in one transaction,
    ''' so both changes are committed together or neither is. Invalid input returns silently, before
    ''' the gate is entered. QueueOnlineRequestStatusUpdateCore runs the same two statements on a
    ''' caller's transaction.
    ''' </summary>
    Public Shared Sub QueueOnlineRequestStatusUpdate(VenueID As Integer, RemoteRequestID As Integer, RequestStatus As String, Optional RepeatAlert As Boolean = False)
        Dim StatusText As String = If(RequestStatus, "").Trim()
        If VenueID <= 0 OrElse RemoteRequestID <= 0 OrElse String.IsNullOrWhiteSpace(StatusText) Then Return
        EnterDatabaseWriteGate(NameOf(QueueOnlineRequestStatusUpdate))
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Using UpdateCommand = Connection.CreateCommand()
                        UpdateCommand.Transaction = Transaction
                        ' Terminal states win over earlier ones. For example, with OnlineStatus
                        ' 'Completed' and $RequestStatus 'Queued', both columns stay 'Completed'.
                        ' A stored 'Removed' never changes. 'UpNext' sets OnlineStatus to 'UpNext'
                        ' and LocalStatus to 'Queued'. Any other text goes into OnlineStatus and
                        ' leaves LocalStatus as it was. Every row with this venue and remote ID is
                        ' updated, whatever its ShowID.
                        UpdateCommand.CommandText = "UPDATE OnlineRequests SET OnlineStatus = CASE WHEN OnlineStatus = 'Removed' THEN OnlineStatus WHEN OnlineStatus = 'Completed' AND $RequestStatus IN ('Queued', 'UpNext') THEN OnlineStatus ELSE $RequestStatus END, LocalStatus = CASE WHEN LocalStatus = 'Removed' THEN LocalStatus WHEN LocalStatus = 'Completed' AND $RequestStatus IN ('Queued', 'UpNext') THEN LocalStatus WHEN $RequestStatus = 'Completed' THEN 'Completed' WHEN $RequestStatus = 'Removed' THEN 'Removed' WHEN $RequestStatus IN ('Queued', 'UpNext') THEN 'Queued' ELSE LocalStatus END, LastUpdated = CURRENT_TIMESTAMP WHERE VenueID = $VenueID AND RemoteRequestID = $RemoteRequestID;"
                        UpdateCommand.Parameters.AddWithValue("$RequestStatus", StatusText)
                        UpdateCommand.Parameters.AddWithValue("$VenueID", VenueID)
                        UpdateCommand.Parameters.AddWithValue("$RemoteRequestID", RemoteRequestID)
                        UpdateCommand.ExecuteNonQuery()
                    End Using

                    Using InsertCommand = Connection.CreateCommand()
                        InsertCommand.Transaction = Transaction
                        ' The UNIQUE(VenueID, RemoteRequestID) constraint keeps one outbox row per
                        ' request, so a new status replaces the pending one in place and keeps its
                        ' OutboxID. The same terminal rules hold: a pending 'Removed' is kept, and
                        ' a pending 'Completed' is kept against 'Queued' or 'UpNext'.
                        ' AttemptCount, LastError, DateCreated and LastAttempt are reset on each
                        ' upsert.
                        InsertCommand.CommandText = "INSERT INTO OnlineRequestStatusOutbox (VenueID, RemoteRequestID, RequestStatus, RepeatAlert) VALUES ($VenueID, $RemoteRequestID, $RequestStatus, $RepeatAlert) ON CONFLICT(VenueID, RemoteRequestID) DO UPDATE SET RequestStatus = CASE WHEN OnlineRequestStatusOutbox.RequestStatus = 'Removed' THEN OnlineRequestStatusOutbox.RequestStatus WHEN OnlineRequestStatusOutbox.RequestStatus = 'Completed' AND excluded.RequestStatus IN ('Queued', 'UpNext') THEN OnlineRequestStatusOutbox.RequestStatus ELSE excluded.RequestStatus END, RepeatAlert = CASE WHEN OnlineRequestStatusOutbox.RequestStatus IN ('Completed', 'Removed') AND excluded.RequestStatus IN ('Queued', 'UpNext') THEN OnlineRequestStatusOutbox.RepeatAlert ELSE excluded.RepeatAlert END, AttemptCount = 0, LastError = '', DateCreated = CURRENT_TIMESTAMP, LastAttempt = NULL;"
                        InsertCommand.Parameters.AddWithValue("$VenueID", VenueID)
                        InsertCommand.Parameters.AddWithValue("$RemoteRequestID", RemoteRequestID)
                        InsertCommand.Parameters.AddWithValue("$RequestStatus", StatusText)
                        ' Stored as 1 or 0, which GetPendingOnlineRequestStatusUpdates reads back
                        ' as True only for 1.
                        InsertCommand.Parameters.AddWithValue("$RepeatAlert", If(RepeatAlert, 1, 0))
                        InsertCommand.ExecuteNonQuery()
                    End Using

                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same request update and outbox upsert as QueueOnlineRequestStatusUpdate, but on the
    ''' connection and transaction it is given. It enters no write gate and commits nothing; both
    ''' are left to the caller that owns the transaction. Unlike the public method, it does not trim
    ''' or check RequestStatus.
    ''' </summary>
    Private Shared Sub QueueOnlineRequestStatusUpdateCore(Connection As SqliteConnection,
                                                          Transaction As SqliteTransaction,
                                                          VenueID As Integer,
                                                          RemoteRequestID As Integer,
                                                          RequestStatus As String,
                                                          Optional RepeatAlert As Boolean = False)
        If VenueID <= 0 OrElse RemoteRequestID <= 0 Then Return

        Using UpdateCommand = Connection.CreateCommand()
            UpdateCommand.Transaction = Transaction
            UpdateCommand.CommandText = "UPDATE OnlineRequests SET OnlineStatus = CASE WHEN OnlineStatus = 'Removed' THEN OnlineStatus WHEN OnlineStatus = 'Completed' AND $RequestStatus IN ('Queued', 'UpNext') THEN OnlineStatus ELSE $RequestStatus END, LocalStatus = CASE WHEN LocalStatus = 'Removed' THEN LocalStatus WHEN LocalStatus = 'Completed' AND $RequestStatus IN ('Queued', 'UpNext') THEN LocalStatus WHEN $RequestStatus = 'Completed' THEN 'Completed' WHEN $RequestStatus = 'Removed' THEN 'Removed' WHEN $RequestStatus IN ('Queued', 'UpNext') THEN 'Queued' ELSE LocalStatus END, LastUpdated = CURRENT_TIMESTAMP WHERE VenueID = $VenueID AND RemoteRequestID = $RemoteRequestID;"
            UpdateCommand.Parameters.AddWithValue("$RequestStatus", RequestStatus)
            UpdateCommand.Parameters.AddWithValue("$VenueID", VenueID)
            UpdateCommand.Parameters.AddWithValue("$RemoteRequestID", RemoteRequestID)
            UpdateCommand.ExecuteNonQuery()
        End Using

        Using InsertCommand = Connection.CreateCommand()
            InsertCommand.Transaction = Transaction
            InsertCommand.CommandText = "INSERT INTO OnlineRequestStatusOutbox (VenueID, RemoteRequestID, RequestStatus, RepeatAlert) VALUES ($VenueID, $RemoteRequestID, $RequestStatus, $RepeatAlert) ON CONFLICT(VenueID, RemoteRequestID) DO UPDATE SET RequestStatus = CASE WHEN OnlineRequestStatusOutbox.RequestStatus = 'Removed' THEN OnlineRequestStatusOutbox.RequestStatus WHEN OnlineRequestStatusOutbox.RequestStatus = 'Completed' AND excluded.RequestStatus IN ('Queued', 'UpNext') THEN OnlineRequestStatusOutbox.RequestStatus ELSE excluded.RequestStatus END, RepeatAlert = CASE WHEN OnlineRequestStatusOutbox.RequestStatus IN ('Completed', 'Removed') AND excluded.RequestStatus IN ('Queued', 'UpNext') THEN OnlineRequestStatusOutbox.RepeatAlert ELSE excluded.RepeatAlert END, AttemptCount = 0, LastError = '', DateCreated = CURRENT_TIMESTAMP, LastAttempt = NULL;"
            InsertCommand.Parameters.AddWithValue("$VenueID", VenueID)
            InsertCommand.Parameters.AddWithValue("$RemoteRequestID", RemoteRequestID)
            InsertCommand.Parameters.AddWithValue("$RequestStatus", RequestStatus)
            InsertCommand.Parameters.AddWithValue("$RepeatAlert", If(RepeatAlert, 1, 0))
            InsertCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Queues a status for every active server request linked to a queue item that is not already
    ''' Completed, Removed or Ignored locally. When SingerQueueSongID is positive it alone selects
    ''' rows. Otherwise QueueEntryID does: for example, SingerQueueSongID 0 and QueueEntryID 12
    ''' match rows with QueueEntryID 12.
    ''' </summary>
    Private Shared Sub QueueLinkedOnlineRequestStatusUpdatesCore(Connection As SqliteConnection,
                                                                 Transaction As SqliteTransaction,
                                                                 QueueEntryID As Integer,
                                                                 SingerQueueSongID As Integer,
                                                                 RequestStatus As String)
        Dim LinkedRequests As New List(Of KeyValuePair(Of Integer, Integer))()
        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            ' DISTINCT collapses rows sharing a venue and remote ID, such as copies under
            ' different shows. Each request is then queued once, and the update inside the core
            ' call reaches all of its rows anyway.
            Command.CommandText = "SELECT DISTINCT VenueID, RemoteRequestID FROM OnlineRequests WHERE IsActive = 1 AND RemoteRequestID > 0 AND LocalStatus NOT IN ('Completed', 'Removed', 'Ignored') AND (($SingerQueueSongID > 0 AND SingerQueueSongID = $SingerQueueSongID) OR ($SingerQueueSongID <= 0 AND QueueEntryID = $QueueEntryID));"
            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
            Command.Parameters.AddWithValue("$SingerQueueSongID", SingerQueueSongID)
            ' All pairs are read into the list and the reader is disposed before any update runs,
            ' so no reader is open on these rows while they are being changed.
            Using Reader = Command.ExecuteReader()
                While Reader.Read()
                    LinkedRequests.Add(New KeyValuePair(Of Integer, Integer)(Reader.GetInt32(0), Reader.GetInt32(1)))
                End While
            End Using
        End Using

        For Each LinkedRequest In LinkedRequests
            ' RepeatAlert is left at its default False for linked updates.
            QueueOnlineRequestStatusUpdateCore(Connection, Transaction, LinkedRequest.Key, LinkedRequest.Value, RequestStatus)
        Next
    End Sub

    ''' <summary>
    ''' Returns up to 100 pending outbox rows for a venue, oldest OutboxID first. Rows are not
    ''' filtered by AttemptCount or LastAttempt, so a failed row comes back on every read until it
    ''' is completed. An upsert keeps the row's ID, so it also keeps its place in this order.
    ''' </summary>
    Public Shared Function GetPendingOnlineRequestStatusUpdates(VenueID As Integer) As List(Of OnlineRequestStatusOutboxSummary)
        Dim Results As New List(Of OnlineRequestStatusOutboxSummary)()
        If VenueID <= 0 Then Return Results
        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT OnlineRequestStatusOutboxID, VenueID, RemoteRequestID, RequestStatus, RepeatAlert, AttemptCount FROM OnlineRequestStatusOutbox WHERE VenueID = $VenueID ORDER BY OnlineRequestStatusOutboxID LIMIT 100;"
                Command.Parameters.AddWithValue("$VenueID", VenueID)
                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        ' RepeatAlert is True only when the stored value is 1.
                        Results.Add(New OnlineRequestStatusOutboxSummary With {
                            .OutboxID = Reader.GetInt32(0), .VenueID = Reader.GetInt32(1), .RemoteRequestID = Reader.GetInt32(2),
                            .RequestStatus = Reader.GetString(3), .RepeatAlert = Reader.GetInt32(4) = 1, .AttemptCount = Reader.GetInt32(5)
                        })
                    End While
                End Using
            End Using
        End Using
        Return Results
    End Function

    ''' <summary>
    ''' Deletes the outbox row only if it still holds the status that was sent. If a newer status
    ''' replaced it meanwhile, for example 'Queued' was sent but the row now says 'Completed',
    ''' nothing is deleted and the newer status stays pending.
    ''' </summary>
    Public Shared Sub CompleteOnlineRequestStatusUpdate(OutboxID As Integer, RequestStatus As String)
        If OutboxID <= 0 Then Return
        EnterDatabaseWriteGate(NameOf(CompleteOnlineRequestStatusUpdate))
        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    Command.CommandText = "DELETE FROM OnlineRequestStatusOutbox WHERE OnlineRequestStatusOutboxID = $OutboxID AND RequestStatus = $RequestStatus;"
                    Command.Parameters.AddWithValue("$OutboxID", OutboxID)
                    ' The status is trimmed so it can match the trimmed value
                    ' QueueOnlineRequestStatusUpdate stored.
                    Command.Parameters.AddWithValue("$RequestStatus", If(RequestStatus, "").Trim())
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the row pending and records the attempt: the count goes up by one, LastAttempt gets
    ''' the current time and LastError gets the trimmed message, or "" for Nothing. A later upsert
    ''' from QueueOnlineRequestStatusUpdate resets these fields.
    ''' </summary>
    Public Shared Sub FailOnlineRequestStatusUpdate(OutboxID As Integer, ErrorMessage As String)
        If OutboxID <= 0 Then Return
        EnterDatabaseWriteGate(NameOf(FailOnlineRequestStatusUpdate))
        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    Command.CommandText = "UPDATE OnlineRequestStatusOutbox SET AttemptCount = AttemptCount + 1, LastAttempt = CURRENT_TIMESTAMP, LastError = $LastError WHERE OnlineRequestStatusOutboxID = $OutboxID;"
                    Command.Parameters.AddWithValue("$OutboxID", OutboxID)
                    Command.Parameters.AddWithValue("$LastError", If(ErrorMessage, "").Trim())
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the local request table and its indexes inside the caller's transaction. Every
    ''' column except RemoteRequestID has a default, so inserts may omit them. The NOT NULL defaults
    ''' are what let the readers above convert values without NULL checks.
    ''' </summary>
    Private Shared Sub CreateOnlineRequestsTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim TableSql As String =
            "CREATE TABLE IF NOT EXISTS OnlineRequests (" &
            "LocalOnlineRequestID INTEGER PRIMARY KEY AUTOINCREMENT, " &
            "ShowID INTEGER NOT NULL DEFAULT 0, " &
            "VenueID INTEGER NOT NULL DEFAULT 0, " &
            "RemoteRequestID INTEGER NOT NULL, " &
            "VenueCode TEXT NOT NULL DEFAULT '', " &
            "SingerName TEXT NOT NULL DEFAULT '', " &
            "Artist TEXT NOT NULL DEFAULT '', " &
            "Title TEXT NOT NULL DEFAULT '', " &
            "KeyOrNote TEXT NOT NULL DEFAULT '', " &
            "RequestNote TEXT NOT NULL DEFAULT '', " &
            "RequesterToken TEXT NOT NULL DEFAULT '', " &
            "SubmittedAt TEXT NOT NULL DEFAULT '', " &
            "DateFetched TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "OnlineStatus TEXT NOT NULL DEFAULT 'Fetched', " &
            "LocalStatus TEXT NOT NULL DEFAULT 'New', " &
            "MatchedTrackID INTEGER NOT NULL DEFAULT 0, " &
            "QueueEntryID INTEGER NOT NULL DEFAULT 0, " &
            "SingerQueueSongID INTEGER NOT NULL DEFAULT 0, " &
            "IsActive INTEGER NOT NULL DEFAULT 1, " &
            "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "LastUpdated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "FOREIGN KEY (ShowID) REFERENCES Shows(ShowID), " &
            "FOREIGN KEY (VenueID) REFERENCES Venues(VenueID)" &
            ");"

        ExecuteNonQuery(Connection, Transaction, TableSql)
        ' The unique index is dropped and created again under the same name. CREATE INDEX IF NOT
        ' EXISTS alone would keep whatever definition already exists under that name; dropping it
        ' first ensures the four-column key below is in place.
        ExecuteNonQuery(Connection, Transaction, "DROP INDEX IF EXISTS UX_OnlineRequests_VenueRemoteRequest;")
        ' Uniqueness covers show, venue, venue code and remote ID. The same remote request may
        ' therefore have separate rows in different shows, which is why status updates keyed only
        ' by venue and remote ID can touch several rows.
        ExecuteNonQuery(Connection, Transaction, "CREATE UNIQUE INDEX IF NOT EXISTS UX_OnlineRequests_VenueRemoteRequest ON OnlineRequests(ShowID, VenueID, VenueCode, RemoteRequestID);")
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_OnlineRequests_ShowVenueStatus ON OnlineRequests(ShowID, VenueID, LocalStatus, IsActive);")
    End Sub

    ''' <summary>
    ''' Creates the outbox table inside the caller's transaction. The UNIQUE(VenueID,
    ''' RemoteRequestID) constraint is the conflict target the status upserts rely on, so removing
    ''' it would make those INSERT statements fail.
    ''' </summary>
    Private Shared Sub CreateOnlineRequestStatusOutboxTable(Connection As SqliteConnection, Transaction As SqliteTransaction)
        Dim TableSql As String =
            "CREATE TABLE IF NOT EXISTS OnlineRequestStatusOutbox (" &
            "OnlineRequestStatusOutboxID INTEGER PRIMARY KEY AUTOINCREMENT, " &
            "VenueID INTEGER NOT NULL, " &
            "RemoteRequestID INTEGER NOT NULL, " &
            "RequestStatus TEXT NOT NULL, " &
            "RepeatAlert INTEGER NOT NULL DEFAULT 0, " &
            "AttemptCount INTEGER NOT NULL DEFAULT 0, " &
            "LastError TEXT NOT NULL DEFAULT '', " &
            "DateCreated TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
            "LastAttempt TEXT NULL, " &
            "UNIQUE(VenueID, RemoteRequestID), " &
            "FOREIGN KEY (VenueID) REFERENCES Venues(VenueID)" &
            ");"
        ExecuteNonQuery(Connection, Transaction, TableSql)
        ' Matches the venue filter and OutboxID ordering used by
        ' GetPendingOnlineRequestStatusUpdates.
        ExecuteNonQuery(Connection, Transaction, "CREATE INDEX IF NOT EXISTS IX_OnlineRequestStatusOutbox_Venue ON OnlineRequestStatusOutbox(VenueID, OnlineRequestStatusOutboxID);")
    End Sub

End Class

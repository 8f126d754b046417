' Reads and changes a show's live queue as singers are listed, called, started, adjusted, removed
' or interrupted, using SQLite through the class's shared connection and write gate. Each method
' here that writes queue rows enters EnterDatabaseWriteGate before connecting and leaves it in a
' Finally. It does its statements in one transaction that normally ends with TouchShow and Commit,
' so a failed check throws before Commit and no partial change is committed. Entries flagged
' KeepSingerInQueue take their track, key and tempo from the singer's head SingerQueueSongs row,
' meaning the lowest QueuePosition with the lowest SingerQueueSongID breaking ties, and both the
' listing query and MarkQueueEntryAsPlaying repeat that rule.
' UpdateCurrentPerformanceAudioSettings and RemovePlayingQueueEntryAsWrongSong need an entry in
' 'Playing', which only MarkQueueEntryAsPlaying sets in this file.
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper
    ''' <summary>
    ''' Lists the show's open entries (Waiting, Interrupted, Missed, Reserve) for display. Waiting
    ''' and Interrupted sort ahead of Missed and Reserve, then by QueuePosition, with QueueEntryID
    ''' as the final tie-break, so the order is fixed even when positions repeat.
    ''' </summary>
    Public Shared Function GetActiveQueueEntries(ShowID As Integer) As List(Of QueueEntrySummary)
        Dim Entries As New List(Of QueueEntrySummary)()
        ' A zero or negative show ID returns the empty list without opening a connection.
        If ShowID <= 0 Then Return Entries

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' The LEFT JOIN keeps at most one SingerQueueSongs row per entry: a row survives
                ' only if no other row for the same entry has a lower QueuePosition, or an equal
                ' position and a lower SingerQueueSongID. For example, rows (position 2, ID 7) and
                ' (position 2, ID 5) leave ID 5. EffectiveTracks then joins on the head track when
                ' KeepSingerInQueue is 1 and a head exists, otherwise on the entry's own TrackID.
                ' A placeholder entry with no head song reports 'No song assigned', a blank artist
                ' and disc, and MediaType 'Placeholder'.
                Command.CommandText =
                    "SELECT " &
                    "QueueEntries.QueueEntryID, " &
                    "CASE WHEN COALESCE(QueueEntries.KeepSingerInQueue, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NOT NULL THEN HeadSingerQueueSongs.TrackID ELSE QueueEntries.TrackID END, " &
                    "COALESCE(QueueEntries.SingerID, 0), " &
                    "QueueEntries.SingerName, " &
                    "CASE WHEN COALESCE(QueueEntries.IsSingerPlaceholder, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NULL THEN 'No song assigned' ELSE COALESCE(EffectiveTracks.Title, '') END, " &
                    "CASE WHEN COALESCE(QueueEntries.IsSingerPlaceholder, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NULL THEN '' ELSE COALESCE(EffectiveTracks.Artist, '') END, " &
                    "CASE WHEN COALESCE(QueueEntries.IsSingerPlaceholder, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NULL THEN '' ELSE COALESCE(EffectiveTracks.DiscCode, '') END, " &
                    "CASE " &
                    "WHEN COALESCE(QueueEntries.IsSingerPlaceholder, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NULL THEN 'Placeholder' " &
                    "WHEN EXISTS (SELECT 1 FROM TrackLocations ZipLocations WHERE ZipLocations.TrackID = EffectiveTracks.TrackID AND ZipLocations.IsAvailable = 1 AND UPPER(COALESCE(ZipLocations.MediaType, '')) IN ('ZIP', 'ZIPMP3G')) THEN 'Zip' " &
                    "WHEN UPPER(COALESCE(EffectiveTracks.MediaType, '')) = 'MP4' OR EXISTS (SELECT 1 FROM TrackLocations Mp4Locations WHERE Mp4Locations.TrackID = EffectiveTracks.TrackID AND Mp4Locations.IsAvailable = 1 AND UPPER(COALESCE(Mp4Locations.MediaType, '')) = 'MP4') THEN 'MP4' " &
                    "ELSE COALESCE(EffectiveTracks.MediaType, 'MP3G') END AS MediaType, " &
                    "CASE WHEN COALESCE(QueueEntries.KeepSingerInQueue, 0) = 1 AND HeadSingerQueueSongs.SingerQueueSongID IS NOT NULL THEN HeadSingerQueueSongs.KeyChange ELSE QueueEntries.KeyChange END, " &
                    "CASE WHEN COALESCE(QueueEntries.KeepSingerInQueue, 0) = 1 AND HeadSingerQueueSongs.SingerQueueSongID IS NOT NULL THEN HeadSingerQueueSongs.TempoChange ELSE QueueEntries.TempoChange END, " &
                    "QueueEntries.Status, " &
                    "QueueEntries.CallStatus, " &
                    "CASE WHEN COALESCE(QueueEntries.IsSingerPlaceholder, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NULL THEN 1 ELSE 0 END, " &
                    "COALESCE(QueueEntries.KeepSingerInQueue, 0), " &
                    "COALESCE((SELECT Notes FROM Singers WHERE Singers.SingerID = QueueEntries.SingerID), '') " &
                    "FROM QueueEntries " &
                    "LEFT JOIN SingerQueueSongs AS HeadSingerQueueSongs ON HeadSingerQueueSongs.QueueEntryID = QueueEntries.QueueEntryID " &
                    "AND NOT EXISTS (SELECT 1 FROM SingerQueueSongs EarlierSingerQueueSongs WHERE EarlierSingerQueueSongs.QueueEntryID = HeadSingerQueueSongs.QueueEntryID AND (EarlierSingerQueueSongs.QueuePosition < HeadSingerQueueSongs.QueuePosition OR (EarlierSingerQueueSongs.QueuePosition = HeadSingerQueueSongs.QueuePosition AND EarlierSingerQueueSongs.SingerQueueSongID < HeadSingerQueueSongs.SingerQueueSongID))) " &
                    "LEFT JOIN Tracks AS EffectiveTracks ON EffectiveTracks.TrackID = CASE WHEN COALESCE(QueueEntries.KeepSingerInQueue, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NOT NULL THEN HeadSingerQueueSongs.TrackID ELSE QueueEntries.TrackID END " &
                    "WHERE QueueEntries.ShowID = $ShowID AND QueueEntries.Status IN ('Waiting', 'Interrupted', 'Missed', 'Reserve') " &
                    "ORDER BY " &
                    "CASE WHEN QueueEntries.Status IN ('Waiting', 'Interrupted') THEN 0 ELSE 1 END, " &
                    "QueueEntries.QueuePosition, " &
                    "QueueEntries.QueueEntryID;"
                ' The show ID is bound as a parameter rather than joined into the SQL text.
                Command.Parameters.AddWithValue("$ShowID", ShowID)

                ' MediaType is chosen in this order: 'Placeholder', then 'Zip' if any available
                ' location is ZIP or ZIPMP3G, then 'MP4' if the track or any available location is
                ' MP4, otherwise the track's own MediaType, or 'MP3G' when that is NULL.
                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        ' Columns are read by ordinal, so this mapping must follow the SELECT list
                        ' order. The two flag columns come back as 0 or 1 and become Booleans by
                        ' comparing with 1.
                        Entries.Add(New QueueEntrySummary With {
                            .QueueEntryID = Reader.GetInt32(0),
                            .TrackID = Reader.GetInt32(1),
                            .SingerID = Reader.GetInt32(2),
                            .Singer = Reader.GetString(3),
                            .Song = Reader.GetString(4),
                            .Artist = Reader.GetString(5),
                            .DiscCode = Reader.GetString(6),
                            .MediaType = Reader.GetString(7),
                            .KeyChange = Reader.GetInt32(8),
                            .TempoChange = Reader.GetInt32(9),
                            .Status = Reader.GetString(10),
                            .CallStatus = Reader.GetString(11),
                            .IsSingerPlaceholder = Reader.GetInt32(12) = 1,
                            .KeepSingerInQueue = Reader.GetInt32(13) = 1,
                            .SingerNotes = Reader.GetString(14)
                        })
                    End While
                End Using
            End Using
        End Using

        ' The list keeps the query's sort order.
        Return Entries
    End Function

    ''' <summary>
    ''' Trims the input and matches case-insensitively, returning the canonical spelling. For
    ''' example, " called " becomes "Called". A Nothing value is treated as an empty string.
    ''' </summary>
    Private Shared Function NormaliseQueueEntryCallStatus(CallStatus As String) As String
        Dim CleanCallStatus = If(CallStatus, "").Trim()
        If String.Equals(CleanCallStatus, "Waiting", StringComparison.OrdinalIgnoreCase) Then Return "Waiting"
        If String.Equals(CleanCallStatus, "Called", StringComparison.OrdinalIgnoreCase) Then Return "Called"
        If String.Equals(CleanCallStatus, "Suppressed", StringComparison.OrdinalIgnoreCase) Then Return "Suppressed"
        ' Anything other than the three known values, including a blank string, is rejected rather
        ' than stored.
        Throw New ArgumentException("The queue call status must be Waiting, Called, or Suppressed.")
    End Function


    ''' <summary>
    ''' Sets the call status of one open entry. The entry must belong to the given show and still be
    ''' in an open status, or the method throws.
    ''' </summary>
    Public Shared Sub SetQueueEntryCallStatus(ShowID As Integer, QueueEntryID As Integer, CallStatus As String)
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")
        ' The status is normalised before the gate is entered, so invalid input throws without
        ' taking the gate or opening a connection.
        Dim TargetCallStatus = NormaliseQueueEntryCallStatus(CallStatus)

        ' Every path after this point leaves through the Finally, which releases the gate.
        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' The status filter stops a call status from being written to an entry
                        ' that is already playing, finished or removed.
                        Command.CommandText = "UPDATE QueueEntries SET CallStatus = $CallStatus WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status IN ('Waiting', 'Interrupted', 'Missed', 'Reserve');"
                        Command.Parameters.AddWithValue("$CallStatus", TargetCallStatus)
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

                        ' Zero rows means the entry is gone, in another show or no longer open.
                        ' Throwing here skips Commit, so TouchShow is not committed either.
                        If Command.ExecuteNonQuery() <> 1 Then
                            Throw New InvalidOperationException("The selected singer is no longer available in the queue.")
                        End If
                    End Using
                    ' TouchShow runs on the same connection and transaction, so it commits or
                    ' fails together with the update.
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Trims and matches case-insensitively. Blank, Nothing and unknown values all fall back to
    ''' "Off".
    ''' </summary>
    Private Shared Function NormaliseCallNextSingerMode(CallNextSingerMode As String) As String
        Dim CleanMode = If(CallNextSingerMode, "").Trim()
        If String.Equals(CleanMode, "Auto", StringComparison.OrdinalIgnoreCase) Then Return "Auto"
        If String.Equals(CleanMode, "Ask", StringComparison.OrdinalIgnoreCase) Then Return "Ask"
        If String.Equals(CleanMode, "Off", StringComparison.OrdinalIgnoreCase) Then Return "Off"
        Return "Off"
    End Function

    ''' <summary>
    ''' Values read back are normalised as well, so callers only ever get "Auto", "Ask" or "Off",
    ''' even if the stored setting is missing or edited.
    ''' </summary>
    Public Shared Function GetCallNextSingerMode() As String
        Return NormaliseCallNextSingerMode(GetSettingValue("CallNextSingerMode"))
    End Function

    ''' <summary>
    ''' Normalises before saving, so an unknown mode is stored as "Off".
    ''' </summary>
    Public Shared Sub SaveCallNextSingerMode(CallNextSingerMode As String)
        SaveSettingValue("CallNextSingerMode", NormaliseCallNextSingerMode(CallNextSingerMode))
    End Sub

    ''' <summary>
    ''' Starts a performance. It refuses if another entry in the show is already 'Playing', reads
    ''' the entry's effective song, checks that the track exists, and flips the status to 'Playing'.
    ''' On the entry's first start it also writes one PerformanceHistory row. All of this happens in
    ''' one transaction, so any thrown check leaves the entry as it was.
    ''' </summary>
    Public Shared Sub MarkQueueEntryAsPlaying(ShowID As Integer, QueueEntryID As Integer)
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The selected queue entry is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' The entry itself is excluded from the count. The later status filter
                        ' allows only Waiting or Interrupted, so an entry that is already
                        ' 'Playing' fails at the next read.
                        Command.CommandText = "SELECT COUNT(*) FROM QueueEntries WHERE ShowID = $ShowID AND Status = 'Playing' AND QueueEntryID <> $QueueEntryID;"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

                        If Convert.ToInt32(Command.ExecuteScalar()) > 0 Then
                            Throw New InvalidOperationException("Another queued performance is already marked as playing.")
                        End If
                    End Using

                    ' These locals carry the values from the read step to the later history
                    ' insert.
                    Dim TrackID As Integer = 0
                    Dim SingerID As Integer = 0
                    Dim SingerName As String = ""
                    Dim KeyChange As Integer = 0
                    Dim TempoChange As Integer = 0
                    Dim SingerIsPlaceholder As Boolean = False
                    Dim IsPlaceholderEntry As Boolean = False

                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' This uses the same head-song rule as GetActiveQueueEntries, but only
                        ' Waiting and Interrupted qualify, so Missed and Reserve entries cannot be
                        ' started directly. Column 5 is DateStarted, read only to test for NULL.
                        Command.CommandText = "SELECT CASE WHEN COALESCE(QueueEntries.KeepSingerInQueue, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NOT NULL THEN HeadSingerQueueSongs.TrackID ELSE QueueEntries.TrackID END, COALESCE(QueueEntries.SingerID, 0), QueueEntries.SingerName, CASE WHEN COALESCE(QueueEntries.KeepSingerInQueue, 0) = 1 AND HeadSingerQueueSongs.SingerQueueSongID IS NOT NULL THEN HeadSingerQueueSongs.KeyChange ELSE QueueEntries.KeyChange END, CASE WHEN COALESCE(QueueEntries.KeepSingerInQueue, 0) = 1 AND HeadSingerQueueSongs.SingerQueueSongID IS NOT NULL THEN HeadSingerQueueSongs.TempoChange ELSE QueueEntries.TempoChange END, QueueEntries.DateStarted, CASE WHEN COALESCE(QueueEntries.IsSingerPlaceholder, 0) = 1 AND HeadSingerQueueSongs.TrackID IS NULL THEN 1 ELSE 0 END FROM QueueEntries LEFT JOIN SingerQueueSongs AS HeadSingerQueueSongs ON HeadSingerQueueSongs.QueueEntryID = QueueEntries.QueueEntryID AND NOT EXISTS (SELECT 1 FROM SingerQueueSongs EarlierSingerQueueSongs WHERE EarlierSingerQueueSongs.QueueEntryID = HeadSingerQueueSongs.QueueEntryID AND (EarlierSingerQueueSongs.QueuePosition < HeadSingerQueueSongs.QueuePosition OR (EarlierSingerQueueSongs.QueuePosition = HeadSingerQueueSongs.QueuePosition AND EarlierSingerQueueSongs.SingerQueueSongID < HeadSingerQueueSongs.SingerQueueSongID))) WHERE QueueEntries.QueueEntryID = $QueueEntryID AND QueueEntries.ShowID = $ShowID AND QueueEntries.Status IN ('Waiting', 'Interrupted') LIMIT 1;"
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        Command.Parameters.AddWithValue("$ShowID", ShowID)

                        Using Reader = Command.ExecuteReader()
                            If Not Reader.Read() Then
                                Throw New InvalidOperationException("The selected singer is no longer waiting in the active queue.")
                            End If

                            TrackID = Reader.GetInt32(0)
                            SingerID = Reader.GetInt32(1)
                            SingerName = Reader.GetString(2)
                            KeyChange = Reader.GetInt32(3)
                            TempoChange = Reader.GetInt32(4)
                            ' SingerIsPlaceholder holds whether DateStarted was NULL, meaning the
                            ' entry has never started before. A resumed Interrupted entry keeps
                            ' its DateStarted, so it skips the history insert below.
                            SingerIsPlaceholder = Reader.IsDBNull(5)
                            IsPlaceholderEntry = Reader.GetInt32(6) = 1
                        End Using
                    End Using

                    ' A placeholder with no head song, or a zero track, cannot play.
                    If IsPlaceholderEntry OrElse TrackID <= 0 Then
                        Throw New InvalidOperationException("This queued singer does not have a song assigned.")
                    End If
                    ' A TrackID that no longer matches a Tracks row is logged with the entry ID,
                    ' track ID and singer name. The method then throws before any write, so
                    ' nothing changes.
                    If Not TrackExists(Connection, Transaction, TrackID) Then
                        KaraPlayerDiagnosticsHelper.LogEvent("Queue playback diagnostic: stale TrackID detected while starting performance. QueueEntryID=" & QueueEntryID.ToString() & "; TrackID=" & TrackID.ToString() & "; SingerName=" & SingerName & "; the queued song must be re-added from the current library.")
                        Throw New InvalidOperationException("The queued song no longer exists in the current library." & Environment.NewLine & Environment.NewLine & "Remove this queue entry and add the song again from the rebuilt songbook.")
                    End If

                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' COALESCE keeps the original start time when an Interrupted entry is
                        ' resumed. The status filter repeats the read's condition so the update
                        ' only hits an entry that is still startable.
                        Command.CommandText = "UPDATE QueueEntries SET Status = 'Playing', DateStarted = COALESCE(DateStarted, CURRENT_TIMESTAMP) WHERE QueueEntryID = $QueueEntryID AND ShowID = $ShowID AND Status IN ('Waiting', 'Interrupted');"
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        If Command.ExecuteNonQuery() <> 1 Then
                            Throw New InvalidOperationException("The selected singer is no longer waiting in the active queue.")
                        End If
                    End Using

                    ' The history row is written only on the first start. A stale singer ID is
                    ' logged and stored as NULL, while the singer name is still kept.
                    If SingerIsPlaceholder Then
                        Dim PerformanceSingerID As Integer = SingerID
                        ' An ID of 0 already means no singer and skips the lookup. Only a positive
                        ' ID with no Singers row is treated as stale.
                        If PerformanceSingerID > 0 AndAlso Not SingerExists(Connection, Transaction, PerformanceSingerID) Then
                            KaraPlayerDiagnosticsHelper.LogEvent("Queue playback diagnostic: stale SingerID detected while starting performance. QueueEntryID=" & QueueEntryID.ToString() & "; SingerID=" & PerformanceSingerID.ToString() & "; SingerName=" & SingerName & "; PerformanceHistory will store SingerID as NULL.")
                            PerformanceSingerID = 0
                        End If

                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            Command.CommandText = "INSERT INTO PerformanceHistory (QueueEntryID, TrackID, SingerID, SingerName, ShowID, KeyChange, TempoChange) VALUES ($QueueEntryID, $TrackID, $SingerID, $SingerName, $ShowID, $KeyChange, $TempoChange);"
                            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                            Command.Parameters.AddWithValue("$TrackID", TrackID)
                            ' A PerformanceSingerID of 0 is written as DBNull, so the column is
                            ' NULL rather than 0.
                            If PerformanceSingerID > 0 Then
                                Command.Parameters.AddWithValue("$SingerID", PerformanceSingerID)
                            Else
                                Command.Parameters.AddWithValue("$SingerID", DBNull.Value)
                            End If
                            Command.Parameters.AddWithValue("$SingerName", SingerName)
                            Command.Parameters.AddWithValue("$ShowID", ShowID)
                            Command.Parameters.AddWithValue("$KeyChange", KeyChange)
                            Command.Parameters.AddWithValue("$TempoChange", TempoChange)
                            Command.ExecuteNonQuery()
                        End Using
                    End If
                    ' Reached only after every check has passed. The status change, any history
                    ' row and TouchShow commit together.
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub


    ''' <summary>
    ''' Returns False for a non-positive ID without querying. It runs on the caller's transaction,
    ''' so it sees that transaction's uncommitted writes.
    ''' </summary>
    Private Shared Function SingerExists(Connection As SqliteConnection, Transaction As SqliteTransaction, SingerID As Integer) As Boolean
        If SingerID <= 0 Then Return False

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT COUNT(*) FROM Singers WHERE SingerID = $SingerID;"
            Command.Parameters.AddWithValue("$SingerID", SingerID)
            Return Convert.ToInt32(Command.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Works the same way as SingerExists, but against Tracks.
    ''' </summary>
    Private Shared Function TrackExists(Connection As SqliteConnection, Transaction As SqliteTransaction, TrackID As Integer) As Boolean
        If TrackID <= 0 Then Return False

        Using Command = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT COUNT(*) FROM Tracks WHERE TrackID = $TrackID;"
            Command.Parameters.AddWithValue("$TrackID", TrackID)
            Return Convert.ToInt32(Command.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Builds a multi-line text report about one entry for the presenter. It never throws: any
    ''' failure is appended as a "Diagnostic failed" line after whatever was already gathered. It
    ''' uses its own connection with no write gate or transaction, so it only reads.
    ''' </summary>
    Public Shared Function GetQueuePlaybackDiagnosticReport(ShowID As Integer, QueueEntryID As Integer) As String
        Dim Builder As New System.Text.StringBuilder()
        Builder.AppendLine("Diagnostic: QPLAY-FK")
        Builder.AppendLine("ShowID=" & ShowID.ToString() & "; QueueEntryID=" & QueueEntryID.ToString())

        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    ' The lookup is by QueueEntryID alone, so the ShowID shown in the header is
                    ' not checked against the row. It reports the entry's own TrackID, not the
                    ' head-song track.
                    Command.CommandText = "SELECT QueueEntries.QueueEntryID, QueueEntries.ShowID, QueueEntries.TrackID, COALESCE(QueueEntries.SingerID, 0), QueueEntries.SingerName, QueueEntries.Status, COALESCE(QueueEntries.KeepSingerInQueue, 0), COALESCE(QueueEntries.IsSingerPlaceholder, 0), CASE WHEN Tracks.TrackID IS NULL THEN 0 ELSE 1 END, CASE WHEN QueueEntries.SingerID IS NULL THEN 1 WHEN Singers.SingerID IS NULL THEN 0 ELSE 1 END FROM QueueEntries LEFT JOIN Tracks ON Tracks.TrackID = QueueEntries.TrackID LEFT JOIN Singers ON Singers.SingerID = QueueEntries.SingerID WHERE QueueEntries.QueueEntryID = $QueueEntryID LIMIT 1;"
                    Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                    Using Reader = Command.ExecuteReader()
                        If Reader.Read() Then
                            ' TrackExists is 1 when the LEFT JOIN found a Tracks row.
                            ' SingerExistsOrBlank is 1 when SingerID is NULL or a matching Singers
                            ' row exists, and 0 only for a dangling singer ID.
                            Builder.AppendLine("QueueEntry: TrackID=" & Reader.GetInt32(2).ToString() _
                                               & " TrackExists=" & Reader.GetInt32(8).ToString() _
                                               & " SingerID=" & Reader.GetInt32(3).ToString() _
                                               & " SingerExistsOrBlank=" & Reader.GetInt32(9).ToString())
                            Builder.AppendLine("QueueEntry: Singer='" & Reader.GetString(4) & "' Status=" & Reader.GetString(5) _
                                               & " Keep=" & Reader.GetInt32(6).ToString() _
                                               & " Placeholder=" & Reader.GetInt32(7).ToString())
                        Else
                            Builder.AppendLine("QueueEntry: not found")
                        End If
                    End Using
                End Using

                Using Command = Connection.CreateCommand()
                    ' Lists up to five of the entry's singer-queue rows in head-first order.
                    ' MirrorRows counts the QueueItems rows whose SourceSingerQueueSongID points
                    ' at each one.
                    Command.CommandText = "SELECT SingerQueueSongs.SingerQueueSongID, SingerQueueSongs.TrackID, SingerQueueSongs.QueuePosition, CASE WHEN Tracks.TrackID IS NULL THEN 0 ELSE 1 END, (SELECT COUNT(*) FROM QueueItems WHERE QueueItems.SourceSingerQueueSongID = SingerQueueSongs.SingerQueueSongID) FROM SingerQueueSongs LEFT JOIN Tracks ON Tracks.TrackID = SingerQueueSongs.TrackID WHERE SingerQueueSongs.QueueEntryID = $QueueEntryID ORDER BY SingerQueueSongs.QueuePosition, SingerQueueSongs.SingerQueueSongID LIMIT 5;"
                    Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                    Using Reader = Command.ExecuteReader()
                        Dim Count As Integer = 0
                        While Reader.Read()
                            Count += 1
                            Builder.AppendLine("SingerQueue[" & Count.ToString() & "]: SQS=" & Reader.GetInt32(0).ToString() _
                                               & " TrackID=" & Reader.GetInt32(1).ToString() _
                                               & " TrackExists=" & Reader.GetInt32(3).ToString() _
                                               & " MirrorRows=" & Reader.GetInt32(4).ToString())
                        End While
                        If Count = 0 Then Builder.AppendLine("SingerQueue: no rows")
                    End Using
                End Using

                Using Command = Connection.CreateCommand()
                    ' SQLite's foreign_key_check returns one row per broken reference, with the
                    ' table, rowid, parent table and foreign-key index. Only the first five are
                    ' reported.
                    Command.CommandText = "PRAGMA foreign_key_check;"
                    Using Reader = Command.ExecuteReader()
                        Dim Count As Integer = 0
                        While Reader.Read() AndAlso Count < 5
                            Count += 1
                            Builder.AppendLine("FK[" & Count.ToString() & "]: table=" & Reader.GetString(0) _
                                               & " rowid=" & Reader.GetInt64(1).ToString() _
                                               & " parent=" & Reader.GetString(2) _
                                               & " fkid=" & Reader.GetInt32(3).ToString())
                        End While
                        If Count = 0 Then Builder.AppendLine("FK check: no existing broken rows")
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Only the message is kept, so the report still returns and is logged.
            Builder.AppendLine("Diagnostic failed: " & ex.Message)
        End Try

        ' Trim removes the last line break. The logged copy replaces line breaks with " | " so the
        ' report fits on one log line.
        Dim Report As String = Builder.ToString().Trim()
        KaraPlayerDiagnosticsHelper.LogEvent("Queue playback diagnostic shown to presenter: " & Report.Replace(Environment.NewLine, " | "))
        Return Report
    End Function

    ''' <summary>
    ''' Called once an entry is playing. If that entry has KeepSingerInQueue set, the singer's
    ''' remaining songs move to another queue entry. An existing entry chosen by
    ''' TryReuseActiveSingerPlaceholderQueueEntry is used if available, otherwise a new one is
    ''' inserted. The method returns the new entry's ID, or 0 when nothing was inserted, including
    ''' when an existing entry was reused.
    ''' </summary>
    Public Shared Function AddRetainedSingerPlaceholderAfterQueueEntryStarted(ShowID As Integer, QueueEntryID As Integer) As Integer
        If ShowID <= 0 OrElse QueueEntryID <= 0 Then Return 0

        ' The Return statements inside the Try still run the Finally, so the gate is always
        ' released.
        EnterDatabaseWriteGate("AddRetainedSingerPlaceholderAfterQueueEntryStarted")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Dim SingerID As Integer = 0
                    Dim SingerName As String = ""
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Only a 'Playing' entry with KeepSingerInQueue set qualifies. For any
                        ' other entry the method commits the empty transaction and returns 0.
                        Command.CommandText =
                            "SELECT COALESCE(SingerID, 0), SingerName " &
                            "FROM QueueEntries " &
                            "WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status = 'Playing' AND COALESCE(KeepSingerInQueue, 0) = 1 " &
                            "LIMIT 1;"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

                        Using Reader = Command.ExecuteReader()
                            If Not Reader.Read() Then
                                Transaction.Commit()
                                Return 0
                            End If

                            SingerID = Reader.GetInt32(0)
                            SingerName = Reader.GetString(1)
                        End Using
                    End Using

                    ' A dangling singer ID is logged and replaced with 0 before it is passed on,
                    ' so the reuse lookup and the insert never receive an ID missing from Singers.
                    If SingerID > 0 AndAlso Not SingerExists(Connection, Transaction, SingerID) Then
                        KaraPlayerDiagnosticsHelper.LogEvent("Queue playback diagnostic: stale SingerID detected while creating retained singer placeholder. SourceQueueEntryID=" & QueueEntryID.ToString() & "; SingerID=" & SingerID.ToString() & "; SingerName=" & SingerName & "; retained placeholder will store SingerID as NULL.")
                        SingerID = 0
                    End If

                    ' When an existing entry handles the singer, the remainder is transferred into
                    ' it and the method returns 0. TouchShow is not called on this path.
                    Dim ReusePolicy = TryReuseActiveSingerPlaceholderQueueEntry(Connection, Transaction, ShowID, SingerID, SingerName, True)
                    If ReusePolicy.WasHandled Then
                        TransferSingerQueueRemainderToRetainedEntry(Connection, Transaction, ShowID, QueueEntryID, ReusePolicy.QueueEntryID)
                        Transaction.Commit()
                        Return 0
                    End If

                    ' Only this path creates a row, and its ID is returned so the caller can tell
                    ' that a new entry was added.
                    Dim RetainedQueueEntryID As Integer = InsertQueueEntry(Connection, Transaction, ShowID, 0, SingerID, SingerName, 0, 0, True, True)
                    TransferSingerQueueRemainderToRetainedEntry(Connection, Transaction, ShowID, QueueEntryID, RetainedQueueEntryID)
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                    Return RetainedQueueEntryID
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Applies a live key or tempo change to the playing entry and to its PerformanceHistory row.
    ''' Non-positive IDs return silently, but an entry that is no longer playing throws.
    ''' </summary>
    Public Shared Sub UpdateCurrentPerformanceAudioSettings(ShowID As Integer, QueueEntryID As Integer, KeyChange As Integer, TempoChange As Integer)
        If ShowID <= 0 OrElse QueueEntryID <= 0 Then Return

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' The Status filter means a stopped or interrupted performance cannot be
                        ' edited here. Any row count other than 1 throws, so the history is not
                        ' touched either.
                        Command.CommandText = "UPDATE QueueEntries SET KeyChange = $KeyChange, TempoChange = $TempoChange WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status = 'Playing';"
                        Command.Parameters.AddWithValue("$KeyChange", KeyChange)
                        Command.Parameters.AddWithValue("$TempoChange", TempoChange)
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        If Command.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("The current performance is no longer marked as playing.")
                    End Using

                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Updates exactly one history row. It prefers a row tied to this
                        ' QueueEntryID; otherwise it falls back to a row with no QueueEntryID in
                        ' the same show whose TrackID and SingerName match the entry's own
                        ' columns. Newest HistoryID wins within each group. If nothing matches,
                        ' the subquery yields NULL and no row changes.
                        Command.CommandText = "UPDATE PerformanceHistory SET KeyChange = $KeyChange, TempoChange = $TempoChange WHERE HistoryID = (SELECT HistoryID FROM PerformanceHistory WHERE QueueEntryID = $QueueEntryID OR (QueueEntryID IS NULL AND ShowID = $ShowID AND TrackID = (SELECT TrackID FROM QueueEntries WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID) AND SingerName = (SELECT SingerName FROM QueueEntries WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID)) ORDER BY CASE WHEN QueueEntryID = $QueueEntryID THEN 0 ELSE 1 END, HistoryID DESC LIMIT 1);"
                        Command.Parameters.AddWithValue("$KeyChange", KeyChange)
                        Command.Parameters.AddWithValue("$TempoChange", TempoChange)
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                        ' The row count is not checked, because a performance without a history
                        ' row is allowed to change key and tempo.
                        Command.ExecuteNonQuery()
                    End Using
                    TouchShow(Connection, Transaction, ShowID)
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Undoes a start: it deletes the entry's PerformanceHistory rows and marks the entry
    ''' 'Removed'. Both steps share a transaction that is explicitly rolled back on failure.
    ''' </summary>
    Public Shared Sub RemovePlayingQueueEntryAsWrongSong(ShowID As Integer, QueueEntryID As Integer)
        If ShowID <= 0 Then Throw New ArgumentException("The active show is missing.")
        If QueueEntryID <= 0 Then Throw New ArgumentException("The current queue entry is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Try
                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            ' The history delete runs first. If the status update below fails, the
                            ' rollback restores these rows.
                            Command.CommandText = "DELETE FROM PerformanceHistory WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID;"
                            Command.Parameters.AddWithValue("$ShowID", ShowID)
                            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
                            Command.ExecuteNonQuery()
                        End Using

                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            ' Only a 'Playing' entry can be removed this way. Any other status
                            ' gives zero rows and throws, which rolls back the delete.
                            Command.CommandText = "UPDATE QueueEntries SET Status = 'Removed' WHERE ShowID = $ShowID AND QueueEntryID = $QueueEntryID AND Status = 'Playing';"
                            Command.Parameters.AddWithValue("$ShowID", ShowID)
                            Command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)

                            If Command.ExecuteNonQuery() <> 1 Then
                                Throw New InvalidOperationException("The current playing queue entry could not be removed.")
                            End If
                        End Using

                        TouchShow(Connection, Transaction, ShowID)
                        Transaction.Commit()
                    Catch
                        ' The rollback is wrapped in its own Try, so a rollback failure cannot
                        ' hide the original exception, which the bare Throw rethrows with its
                        ' stack.
                        Try : Transaction.Rollback() : Catch : End Try
                        Throw
                    End Try
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Moves every 'Playing' entry in the show to 'Interrupted'. A non-positive show ID, or no
    ''' playing entries, changes nothing and raises no error.
    ''' </summary>
    Public Shared Sub InterruptPlayingQueueEntries(ShowID As Integer)
        If ShowID <= 0 Then Exit Sub

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    ' This runs inside the same transaction while the entries still have Status
                    ' 'Playing', so its changes commit or fail together with the status update.
                    ReturnKeptSingerQueuesForInterruptedPerformances(Connection, Transaction, ShowID)

                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Because it affects all playing rows in the show rather than one ID, this
                        ' also clears any extra 'Playing' rows.
                        Command.CommandText = "UPDATE QueueEntries SET Status = 'Interrupted' WHERE ShowID = $ShowID AND Status = 'Playing';"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.ExecuteNonQuery()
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

' Stores per-track a cappella ending flags, the call-next-singer trigger percentage, and merges
' one singer into another in the local SQLite database. Writes go through one process-wide
' semaphore taken by EnterDatabaseWriteGate and released in a Finally by ExitDatabaseWriteGate, so
' only one gated operation runs at a time. The merge path works from the live schema: it lists
' every table with a SingerID column and every foreign key that points at Singers, then repoints
' or merges those rows inside one transaction. Only after that does it delete the source singer.
' The preview runs the same discovery and counting without the gate or a transaction.
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public Class DatabaseHelper
	Private Const CurrentDatabaseSchemaVersion As Integer = 2
	''' <summary>
	''' Waits for the write gate at or above this many milliseconds are logged; shorter waits are
	''' silent.
	''' </summary>
	Private Const DatabaseWriteGateSlowWaitMilliseconds As Long = 1000
	' Serialises short database write transactions throughout the application.
	Private Shared ReadOnly DatabaseWriteGate As New SemaphoreSlim(1, 1)
	''' <summary>
	''' Key passed to GetSettingValue and SaveSettingValue for the trigger percentage, and the
	''' parameter name reported when a save is rejected.
	''' </summary>
	Private Const CallNextSingerTriggerPercentageSettingName As String = "CallNextSingerTriggerPercentage"
	''' <summary>
	''' Together these define the allowed values 25, 30, 35 … 90 (fourteen steps). Anything else
	''' read or saved is treated as invalid and replaced by the default of 50.
	''' </summary>
	Public Const CallNextSingerTriggerMinimumPercentage As Integer = 25
	Public Const CallNextSingerTriggerMaximumPercentage As Integer = 90
	Public Const CallNextSingerTriggerIncrementPercentage As Integer = 5
	Public Const CallNextSingerTriggerDefaultPercentage As Integer = 50
	''' <summary>
	''' Per-user local application data folder, so each Windows user gets a separate database file.
	''' </summary>
	Private Shared ReadOnly DatabaseFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "KaraPlayer")
	Private Shared ReadOnly DatabaseFile As String = Path.Combine(DatabaseFolder, "KaraPlayer.db")

	' Ensures the TrackAcapellaEndings table exists.
	Private Shared Sub EnsureAcapellaTable(connection As SqliteConnection)
		' Called on every read and write of a cappella state, so the table is created lazily the
		' first time any of these methods runs.
		Using c = connection.CreateCommand()
			' TrackID is the primary key, so each track has at most one row. The cascade removes a
			' track's row with the track only when the connection enforces foreign keys.
			c.CommandText = "CREATE TABLE IF NOT EXISTS TrackAcapellaEndings (TrackID INTEGER PRIMARY KEY REFERENCES Tracks(TrackID) ON DELETE CASCADE, Marked INTEGER NOT NULL DEFAULT 0, Detected INTEGER NOT NULL DEFAULT 0, Overridden INTEGER NOT NULL DEFAULT 0);"
			c.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Returns all-false flags when the track has no row yet, so callers never receive Nothing.
	''' </summary>
	Friend Shared Function ReadAcapellaEnding(trackID As Integer) As AcapellaEnding
		' The gate is taken even for this read because EnsureAcapellaTable may create the table,
		' which is a schema write.
		EnterDatabaseWriteGate()
		Try
			Using c = GetConnection()
				EnsureAcapellaTable(c)
				Using cmd = c.CreateCommand()
					cmd.CommandText = "SELECT Marked, Detected, Overridden FROM TrackAcapellaEndings WHERE TrackID=$id;"
					cmd.Parameters.AddWithValue("$id", trackID)
					Using r = cmd.ExecuteReader()
						If r.Read() Then
							' Flags are stored as integers; any non-zero value reads as True.
							Return New AcapellaEnding With {.Marked = r.GetInt32(0) <> 0, .Detected = r.GetInt32(1) <> 0, .Overridden = r.GetInt32(2) <> 0}
						End If
					End Using
				End Using
			End Using
			' Reached only when no row matched, for example for a track never saved or for an ID
			' of 0.
			Return New AcapellaEnding()
		Finally
			ExitDatabaseWriteGate()
		End Try
	End Function

	Friend Shared Sub SaveAcapellaEnding(trackID As Integer, state As AcapellaEnding)
		' Rejected before the gate is taken, so an invalid call never waits on or holds the
		' semaphore.
		If trackID <= 0 Then Throw New ArgumentException("No current track.")
		EnterDatabaseWriteGate()
		Try
			Using c = GetConnection()
				WriteAcapellaState(c, trackID, state)
			End Using
		Finally
			ExitDatabaseWriteGate()
		End Try
	End Sub

	''' <summary>
	''' Does not take the write gate itself. A caller outside SaveAcapellaEnding must already hold
	''' the gate, or run inside its own transaction on the same connection, to keep writes
	''' serialised.
	''' </summary>
	Friend Shared Sub WriteAcapellaState(connection As SqliteConnection, trackID As Integer, state As AcapellaEnding)
		EnsureAcapellaTable(connection)
		Using cmd = connection.CreateCommand()
			' Upsert keyed on TrackID: inserts the first time, then overwrites all three flags on
			' later saves, so the row always reflects the last state passed in.
			cmd.CommandText = "INSERT INTO TrackAcapellaEndings(TrackID,Marked,Detected,Overridden) VALUES($id,$m,$d,$o) ON CONFLICT(TrackID) DO UPDATE SET Marked=$m,Detected=$d,Overridden=$o;"
			cmd.Parameters.AddWithValue("$id", trackID)
			cmd.Parameters.AddWithValue("$m", If(state.Marked, 1, 0))
			cmd.Parameters.AddWithValue("$d", If(state.Detected, 1, 0))
			cmd.Parameters.AddWithValue("$o", If(state.Overridden, 1, 0))
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Invalid values fall back to the default rather than the nearest step. For example, 55 is
	''' kept because (55 − 25) mod 5 = 0, 52 becomes 50 because 27 mod 5 = 2, and 95 becomes 50
	''' because it exceeds 90.
	''' </summary>
	Private Shared Function NormaliseCallNextSingerTriggerPercentage(CallNextSingerTriggerPercentage As Integer) As Integer
		If CallNextSingerTriggerPercentage < CallNextSingerTriggerMinimumPercentage OrElse
		   CallNextSingerTriggerPercentage > CallNextSingerTriggerMaximumPercentage OrElse
		   (CallNextSingerTriggerPercentage - CallNextSingerTriggerMinimumPercentage) Mod CallNextSingerTriggerIncrementPercentage <> 0 Then
			Return CallNextSingerTriggerDefaultPercentage
		End If
		Return CallNextSingerTriggerPercentage
	End Function

	Public Shared Function GetCallNextSingerTriggerPercentage() As Integer
		Dim CallNextSingerTriggerPercentage As Integer
		' Non-numeric or blank stored text yields the default; a stored number still goes through
		' normalisation, so an out-of-range or off-step value also reads back as 50.
		If Not Integer.TryParse(GetSettingValue(CallNextSingerTriggerPercentageSettingName).Trim(), CallNextSingerTriggerPercentage) Then
			Return CallNextSingerTriggerDefaultPercentage
		End If
		Return NormaliseCallNextSingerTriggerPercentage(CallNextSingerTriggerPercentage)
	End Function

	Public Shared Sub SaveCallNextSingerTriggerPercentage(CallNextSingerTriggerPercentage As Integer)
		Dim NormalisedCallNextSingerTriggerPercentage As Integer = NormaliseCallNextSingerTriggerPercentage(CallNextSingerTriggerPercentage)
		' Normalisation changes only invalid input, so any difference means the value was not an
		' allowed step. For example, 52 normalises to 50 and is rejected instead of being silently
		' saved as 50.
		If NormalisedCallNextSingerTriggerPercentage <> CallNextSingerTriggerPercentage Then
			Throw New ArgumentOutOfRangeException(CallNextSingerTriggerPercentageSettingName, "The call next singer trigger percentage must be between " & CallNextSingerTriggerMinimumPercentage.ToString() & "% and " & CallNextSingerTriggerMaximumPercentage.ToString() & "% in " & CallNextSingerTriggerIncrementPercentage.ToString() & "% increments.")
		End If
		SaveSettingValue(CallNextSingerTriggerPercentageSettingName, NormalisedCallNextSingerTriggerPercentage.ToString())
	End Sub

	''' <summary>
	''' Blocks with no timeout until the gate is free. The semaphore allows one holder and does not
	''' re-enter, so a gated method must not call another gated method while it holds the gate.
	''' </summary>
	Friend Shared Sub EnterDatabaseWriteGate(Optional OperationName As String = "")
		Dim WaitTimer As Stopwatch = Stopwatch.StartNew()
		DatabaseWriteGate.Wait()
		WaitTimer.Stop()
		' For example, a 1,250 ms wait for "Import" logs "Database write gate waited 1250 ms for
		' Import."; a blank OperationName ends the message with a plain full stop.
		If WaitTimer.ElapsedMilliseconds >= DatabaseWriteGateSlowWaitMilliseconds Then
			KaraPlayerDiagnosticsHelper.LogEvent("Database write gate waited " & WaitTimer.ElapsedMilliseconds.ToString() & " ms" & If(String.IsNullOrWhiteSpace(OperationName), ".", " for " & OperationName.Trim() & "."))
		End If
	End Sub

	''' <summary>
	''' Must be called exactly once for each successful Enter, always from a Finally. An extra
	''' release pushes the semaphore past its maximum count of one, and SemaphoreSlim throws.
	''' </summary>
	Friend Shared Sub ExitDatabaseWriteGate()
		DatabaseWriteGate.Release()
	End Sub

#Region "Singer Merging"
	''' <summary>
	''' Read-only: it takes no gate and no transaction (Nothing is passed as the transaction), so
	''' counts can change before MergeSingerIntoTarget runs. That is why the merge repeats every
	''' check.
	''' </summary>
	Public Shared Function GetSingerMergePreview(sourceSingerID As Integer, targetSingerID As Integer, Optional currentShowID As Integer = 0) As SingerMergePreview
		Dim result As New SingerMergePreview() With {.SourceSingerID = sourceSingerID, .TargetSingerID = targetSingerID, .CanMerge = False, .WarningText = ""}
		If sourceSingerID <= 0 Then
			result.WarningText = "No source singer has been selected."
			Return result
		End If
		If targetSingerID <= 0 Then
			result.WarningText = "No target singer has been selected."
			Return result
		End If
		If sourceSingerID = targetSingerID Then
			result.WarningText = "The source singer and target singer must be different singers."
			Return result
		End If

		Using connection = GetConnection()
			' A missing singer or one whose display name is blank both come back as blank here,
			' and both are reported as not found.
			result.SourceDisplayName = GetSingerDisplayNameForMerge(connection, Nothing, sourceSingerID)
			result.TargetDisplayName = GetSingerDisplayNameForMerge(connection, Nothing, targetSingerID)
			If String.IsNullOrWhiteSpace(result.SourceDisplayName) Then
				result.WarningText = "The selected source singer could not be found."
				Return result
			End If
			If String.IsNullOrWhiteSpace(result.TargetDisplayName) Then
				result.WarningText = "The selected target singer could not be found."
				Return result
			End If

			' Blocks the merge when the source singer still has queue entries counted as active
			' for the given show.
			result.ActiveQueueCount = CountActiveQueueEntriesForSingerDelete(connection, Nothing, sourceSingerID, currentShowID)

			Dim tablesWithSingerID = GetTablesContainingColumnForMerge(connection, Nothing, "SingerID")
			For Each tableName In tablesWithSingerID
				' Singers is skipped because its SingerID is the primary key of the singer rows
				' themselves, not a reference.
				If String.Equals(tableName, "Singers", StringComparison.OrdinalIgnoreCase) Then
					Continue For
				End If
				Dim sourceRows As Integer = CountSingerRowsForMerge(connection, Nothing, tableName, sourceSingerID)
				Dim targetRows As Integer = CountSingerRowsForMerge(connection, Nothing, tableName, targetSingerID)
				' Only tables where either singer has rows are listed, so an unaffected table
				' never appears in the preview.
				If sourceRows > 0 OrElse targetRows > 0 Then
					result.TableRows.Add(New SingerMergeTablePreview() With {.TableName = tableName, .SourceRows = sourceRows, .TargetRows = targetRows})
				End If
			Next

			' Some tables may reference Singers(SingerID) with a differently named
			' column. Include those too so the merge remains general.
			Dim singerForeignKeys = GetSingerForeignKeyReferencesForMerge(connection, Nothing)
			' Columns literally named SingerID were already counted by the loop above, so only
			' differently named references are added here. Each one is labelled as Table.Column.
			For Each foreignKey In singerForeignKeys
				If String.Equals(foreignKey.ColumnName, "SingerID", StringComparison.OrdinalIgnoreCase) Then
					Continue For
				End If
				Dim sourceRows As Integer = CountSingerReferenceRowsForMerge(connection, Nothing, foreignKey.TableName, foreignKey.ColumnName, sourceSingerID)
				Dim targetRows As Integer = CountSingerReferenceRowsForMerge(connection, Nothing, foreignKey.TableName, foreignKey.ColumnName, targetSingerID)
				If sourceRows > 0 OrElse targetRows > 0 Then
					result.TableRows.Add(New SingerMergeTablePreview() With {.TableName = foreignKey.TableName & "." & foreignKey.ColumnName, .SourceRows = sourceRows, .TargetRows = targetRows})
				End If
			Next
		End Using

		Dim warning As New StringBuilder()
		warning.AppendLine("This will merge:")
		warning.AppendLine()
		warning.AppendLine("FROM: " & result.SourceDisplayName & "  [SingerID " & sourceSingerID.ToString() & "]")
		warning.AppendLine("INTO: " & result.TargetDisplayName & "  [SingerID " & targetSingerID.ToString() & "]")
		warning.AppendLine()
		warning.AppendLine("This cannot be undone.")
		warning.AppendLine()
		warning.AppendLine("KaraPlayer will move queue entries, performance history, venue links, repertoire/preferences and any other database rows that refer to the source singer.")
		warning.AppendLine()
		warning.AppendLine("The target singer record will remain. The source singer record will be removed after the merge.")

		' When blocked, the full warning text is still returned with the blocking reason appended,
		' so the caller can show why the merge cannot proceed.
		If result.ActiveQueueCount > 0 Then
			warning.AppendLine()
			warning.AppendLine("This merge is blocked because the source singer is still in the active queue/live show.")
			warning.AppendLine()
			warning.AppendLine("Remove or finish their active queue entries first, then try again.")
			result.WarningText = warning.ToString()
			result.CanMerge = False
			Return result
		End If

		result.WarningText = warning.ToString()
		result.CanMerge = True
		Return result
	End Function

	''' <summary>
	''' Returns Nothing for a non-positive ID or when no active, unfinished online request is linked
	''' to the queue entry.
	''' </summary>
	Public Shared Function GetOnlineRequestForQueueEntry(QueueEntryID As Integer, Optional MatchedTrackID As Integer = 0) As OnlineRequestSummary
		If QueueEntryID <= 0 Then Return Nothing
		Using connection = GetConnection()
			Using command = connection.CreateCommand()
				' Ranking picks one row: first a request tied to the queue entry's first song
				' (lowest QueuePosition, then lowest SingerQueueSongID), then a request with no
				' song link (0), then any other. Ties go to the newest LocalOnlineRequestID.
				command.CommandText = "SELECT LocalOnlineRequestID, ShowID, VenueID, RemoteRequestID, VenueCode, SingerName, Artist, Title, KeyOrNote, RequestNote, SubmittedAt, DateFetched, OnlineStatus, LocalStatus, MatchedTrackID, QueueEntryID, SingerQueueSongID, RequesterToken FROM OnlineRequests WHERE QueueEntryID = $QueueEntryID AND ($MatchedTrackID <= 0 OR MatchedTrackID = $MatchedTrackID) AND IsActive = 1 AND LocalStatus NOT IN ('Completed', 'Removed', 'Ignored') ORDER BY CASE WHEN SingerQueueSongID > 0 AND SingerQueueSongID = COALESCE((SELECT SingerQueueSongID FROM SingerQueueSongs WHERE SingerQueueSongs.QueueEntryID = $QueueEntryID ORDER BY QueuePosition, SingerQueueSongID LIMIT 1), 0) THEN 0 WHEN SingerQueueSongID = 0 THEN 1 ELSE 2 END, LocalOnlineRequestID DESC LIMIT 1;"
				command.Parameters.AddWithValue("$QueueEntryID", QueueEntryID)
				' Negative track IDs are clamped to 0, which turns off the MatchedTrackID filter
				' in the query.
				command.Parameters.AddWithValue("$MatchedTrackID", Math.Max(0, MatchedTrackID))
				Using reader = command.ExecuteReader()
					If reader.Read() Then
						Return New OnlineRequestSummary() With {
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
							.SubmittedAt = reader("SubmittedAt").ToString(),
							.DateFetched = reader("DateFetched").ToString(),
							.OnlineStatus = reader("OnlineStatus").ToString(),
							.LocalStatus = reader("LocalStatus").ToString(),
							.MatchedTrackID = Convert.ToInt32(reader("MatchedTrackID")),
							.QueueEntryID = Convert.ToInt32(reader("QueueEntryID")),
							.SingerQueueSongID = Convert.ToInt32(reader("SingerQueueSongID")),
							.RequesterToken = reader("RequesterToken").ToString()}
					End If
				End Using
			End Using
		End Using
		Return Nothing
	End Function

	Public Shared Function MergeSingerIntoTarget(sourceSingerID As Integer, targetSingerID As Integer, Optional currentShowID As Integer = 0) As SingerMergeResult
		Dim result As New SingerMergeResult() With {.Success = False, .Message = ""}
		If sourceSingerID <= 0 Then
			result.Message = "No source singer has been selected."
			Return result
		End If
		If targetSingerID <= 0 Then
			result.Message = "No target singer has been selected."
			Return result
		End If
		If sourceSingerID = targetSingerID Then
			result.Message = "The source singer and target singer must be different singers."
			Return result
		End If

		' The gate is held for the whole transaction, and the Finally releases it on every return
		' path, including early rollbacks and failures.
		EnterDatabaseWriteGate()
		Try
			Using connection = GetConnection()
				Using transaction = connection.BeginTransaction()
					Try
						' Existence and queue checks are repeated inside the transaction because
						' the preview ran without one, and data may have changed since.
						Dim sourceDisplayName As String = GetSingerDisplayNameForMerge(connection, transaction, sourceSingerID)
						Dim targetDisplayName As String = GetSingerDisplayNameForMerge(connection, transaction, targetSingerID)
						If String.IsNullOrWhiteSpace(sourceDisplayName) Then
							transaction.Rollback()
							result.Message = "The selected source singer could not be found."
							Return result
						End If
						If String.IsNullOrWhiteSpace(targetDisplayName) Then
							transaction.Rollback()
							result.Message = "The selected target singer could not be found."
							Return result
						End If
						If CountActiveQueueEntriesForSingerDelete(connection, transaction, sourceSingerID, currentShowID) > 0 Then
							transaction.Rollback()
							result.Message = "Singer merge was blocked because '" & sourceDisplayName & "' is still in the active queue/live show." & Environment.NewLine & Environment.NewLine & "Remove or finish their active queue entries first, then try again."
							Return result
						End If

						Dim tablesWithSingerID = GetTablesContainingColumnForMerge(connection, transaction, "SingerID")
						For Each tableName In tablesWithSingerID
							If String.Equals(tableName, "Singers", StringComparison.OrdinalIgnoreCase) Then
								Continue For
							End If
							' Tables that can hold rows for both the source and the target singer
							' are merged in application code so duplicate target rows are not created.
							If IsSingerMergeDuplicateFriendlyTable(tableName) Then
								MergeDuplicateFriendlySingerTable(connection, transaction, tableName, sourceSingerID, targetSingerID)
							Else
								' Other tables just have their SingerID values repointed from
								' source to target.
								UpdateSingerIDInTableForMerge(connection, transaction, tableName, sourceSingerID, targetSingerID)
							End If
						Next

						Dim singerForeignKeys = GetSingerForeignKeyReferencesForMerge(connection, transaction)
						For Each foreignKey In singerForeignKeys
							If String.Equals(foreignKey.ColumnName, "SingerID", StringComparison.OrdinalIgnoreCase) Then
								Continue For
							End If
							' Differently named columns that reference Singers are repointed after
							' the SingerID tables. Together the two loops cover both kinds of
							' reference found by schema discovery.
							UpdateSingerReferenceInTableForMerge(connection, transaction, foreignKey.TableName, foreignKey.ColumnName, sourceSingerID, targetSingerID)
						Next

						' Runs last, after every reference has been moved to the target, so no
						' discovered row still points at the source when it is removed.
						DeleteSourceSingerForMerge(connection, transaction, sourceSingerID)
						transaction.Commit()
						result.Success = True
						result.Message = "Singer merge completed. '" & sourceDisplayName & "' has been merged into '" & targetDisplayName & "'."
						Return result
					Catch ex As Exception
						' Rollback is wrapped in its own Try because it can itself throw after a
						' failed statement. That second error is ignored, so the original
						' exception is the one logged.
						Try
							transaction.Rollback()
						Catch
						End Try
						result.Success = False
						' The transaction was not committed, so the database is left as it was
						' before the merge began.
						result.Message = "Singer merge failed. No changes were saved."
						KaraPlayerDiagnosticsHelper.LogHandledError("Singer merge", ex.ToString())
						Return result
					End Try
				End Using
			End Using
		Finally
			ExitDatabaseWriteGate()
		End Try
	End Function

	''' <summary>
	''' Parameters are Object, so calls on them are late-bound. The same helper therefore serves the
	''' preview, which passes Nothing as the transaction, and the merge, which passes a live one.
	''' </summary>
	Private Shared Function GetSingerDisplayNameForMerge(connection As Object, transaction As Object, singerID As Integer) As String
		Using command = connection.CreateCommand()
			command.Transaction = transaction
			command.CommandText = "SELECT DisplayName FROM Singers WHERE SingerID = @SingerID LIMIT 1;"
			command.Parameters.AddWithValue("@SingerID", singerID)
			Dim value = command.ExecuteScalar()
			' No row and a NULL DisplayName both become an empty string, which callers treat as
			' not found.
			If value Is Nothing OrElse value Is DBNull.Value Then Return ""
			Return value.ToString()
		End Using
	End Function

	Private Shared Function GetTablesContainingColumnForMerge(connection As Object, transaction As Object, columnName As String) As List(Of String)
		Dim result As New List(Of String)()
		Dim tableNames As New List(Of String)()
		Using command = connection.CreateCommand()
			command.Transaction = transaction
			command.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%' ORDER BY name;"
			Using reader = command.ExecuteReader()
				While reader.Read()
					tableNames.Add(reader("name").ToString())
				End While
			End Using
		End Using

		For Each tableName In tableNames
			Using command = connection.CreateCommand()
				command.Transaction = transaction
				command.CommandText = "PRAGMA table_info(" & QuoteSQLiteIdentifierForMerge(tableName) & ");"
				Using reader = command.ExecuteReader()
					While reader.Read()
						' Matching ignores case, like SQLite's own column names. Exit While stops
						' at the first match, so each table appears at most once, in name order.
						If String.Equals(reader("name").ToString(), columnName, StringComparison.OrdinalIgnoreCase) Then
							result.Add(tableName)
							Exit While
						End If
					End While
				End Using
			End Using
		Next
		Return result
	End Function

	Private Shared Function GetSingerForeignKeyReferencesForMerge(connection As Object, transaction As Object) As List(Of SingerMergeForeignKeyReference)
		Dim result As New List(Of SingerMergeForeignKeyReference)()
		Dim tableNames As New List(Of String)()
		Using command = connection.CreateCommand()
			command.Transaction = transaction
			command.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%' ORDER BY name;"
			Using reader = command.ExecuteReader()
				While reader.Read()
					tableNames.Add(reader("name").ToString())
				End While
			End Using
		End Using

		For Each tableName In tableNames
			Using command = connection.CreateCommand()
				command.Transaction = transaction
				' Each row from foreign_key_list describes one column of one foreign key. Here
				' "table" is the referenced table and "from" is the local column.
				command.CommandText = "PRAGMA foreign_key_list(" & QuoteSQLiteIdentifierForMerge(tableName) & ");"
				Using reader = command.ExecuteReader()
					While reader.Read()
						If String.Equals(reader("table").ToString(), "Singers", StringComparison.OrdinalIgnoreCase) Then
							Dim fromColumn As String = reader("from").ToString().Trim()
							If fromColumn.Length > 0 Then
								' A table with two columns referencing Singers yields two entries,
								' one per column.
								result.Add(New SingerMergeForeignKeyReference() With {.TableName = tableName, .ColumnName = fromColumn})
							End If
						End If
					End While
				End Using
			End Using
		Next
		Return result
	End Function

	Private Shared Function CountSingerRowsForMerge(connection As Object, transaction As Object, tableName As String, singerID As Integer) As Integer
		Using command = connection.CreateCommand()
			command.Transaction = transaction
			' The table name is quoted into the SQL while the singer ID is bound as a parameter.
			' The caller passes only tables found to have a SingerID column.
			command.CommandText = "SELECT COUNT(*) FROM " & QuoteSQLiteIdentifierForMerge(tableName) & " WHERE SingerID = @SingerID;"
			command.Parameters.AddWithValue("@SingerID", singerID)
			Return Convert.ToInt32(command.ExecuteScalar())
		End Using
	End Function

#End Region
End Class

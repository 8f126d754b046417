' Stores and reads singer-related data in a SQLite database: legacy CSV repertoire imports into
' PerformanceHistory, show closing, singer notes, per-song key and tempo preferences, and
' repertoire searches. Each write method takes EnterDatabaseWriteGate before opening its
' connection and releases it with ExitDatabaseWriteGate in a Finally block. Writes with more than
' one step share a single transaction that is committed only after every step has succeeded. Song
' preferences are keyed by singer plus the track's NormalisedArtist and NormalisedTitle, so a
' preference saved through one track also applies to any other track with the same normalised
' values. GetMostRecentSingerSongAudioSettings uses that stored preference first and otherwise
' falls back to the singer's latest matching performance history row.
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper
    ''' <summary>
    ''' Adds one PerformanceHistory row per usable item and returns counts per outcome. For example,
    ''' the items [Nothing, TrackID 7 already in this singer's history, TrackID 9 new] give
    ''' SkippedCount 1, DuplicateCount 1 and ImportedCount 1. Argument checks run before the gate is
    ''' taken, so a bad SingerID throws without touching the database.
    ''' </summary>
    Public Shared Function ImportLegacySingerCsvRepertoireRows(SingerID As Integer, ImportItems As List(Of LegacySingerCsvCommitItem)) As LegacySingerCsvCommitResult
        Dim Result As New LegacySingerCsvCommitResult()

        If SingerID <= 0 Then
            Throw New ArgumentException("The selected singer is missing.")
        End If

        ' A null or empty list returns all-zero counts without taking the write gate or opening a
        ' connection.
        If ImportItems Is Nothing OrElse ImportItems.Count = 0 Then
            Return Result
        End If

        ' The gate is entered just before the Try so that the matching ExitDatabaseWriteGate in
        ' Finally runs on every path once the gate is held.
        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    Try
                        ' The display name is read once inside the transaction and copied onto
                        ' every inserted history row.
                        Dim SingerName As String = ""

                        Using SingerCommand As SqliteCommand = Connection.CreateCommand()
                            SingerCommand.Transaction = Transaction
                            SingerCommand.CommandText = "SELECT DisplayName FROM Singers WHERE SingerID = $SingerID LIMIT 1;"
                            SingerCommand.Parameters.AddWithValue("$SingerID", SingerID)
                            Dim SingerValue = SingerCommand.ExecuteScalar()

                            If SingerValue IsNot Nothing AndAlso SingerValue IsNot DBNull.Value Then
                                SingerName = SingerValue.ToString().Trim()
                            End If
                        End Using

                        ' A missing or blank singer throws inside the inner Try, so the Catch
                        ' rolls back and rethrows, and nothing from the list is imported.
                        If String.IsNullOrWhiteSpace(SingerName) Then
                            Throw New InvalidOperationException("The selected singer could not be found.")
                        End If

                        For Index As Integer = 0 To ImportItems.Count - 1
                            Dim Item As LegacySingerCsvCommitItem = ImportItems(Index)

                            ' Null items and non-positive TrackIDs are counted as skipped. This
                            ' loop does not check that the TrackID exists in Tracks.
                            If Item Is Nothing OrElse Item.TrackID <= 0 Then
                                Result.SkippedCount += 1
                                Continue For
                            End If

                            Dim ExistingHistoryCount As Integer = 0

                            ' The duplicate check matches the exact TrackID only, not the
                            ' normalised artist and title. Because it runs in the same
                            ' transaction, it sees rows inserted earlier in this loop, so a track
                            ' listed twice is imported once and then counted as a duplicate.
                            Using HistoryCommand As SqliteCommand = Connection.CreateCommand()
                                HistoryCommand.Transaction = Transaction
                                HistoryCommand.CommandText = "SELECT COUNT(*) FROM PerformanceHistory WHERE SingerID = $SingerID AND TrackID = $TrackID;"
                                HistoryCommand.Parameters.AddWithValue("$SingerID", SingerID)
                                HistoryCommand.Parameters.AddWithValue("$TrackID", Item.TrackID)
                                ExistingHistoryCount = Convert.ToInt32(HistoryCommand.ExecuteScalar())
                            End Using

                            If ExistingHistoryCount > 0 Then
                                Result.DuplicateCount += 1
                                Continue For
                            End If

                            Using InsertCommand As SqliteCommand = Connection.CreateCommand()
                                InsertCommand.Transaction = Transaction
                                ' Imported rows have no queue entry and no show, and TempoChange
                                ' is fixed at 0. PerformedDate is an empty string, which sorts
                                ' before any non-empty text, so these rows rank behind dated
                                ' performances in the "latest first" queries in this class.
                                InsertCommand.CommandText = "INSERT INTO PerformanceHistory (QueueEntryID, TrackID, SingerID, SingerName, ShowID, KeyChange, TempoChange, PerformedDate, Notes) VALUES ($QueueEntryID, $TrackID, $SingerID, $SingerName, $ShowID, $KeyChange, 0, '', $Notes);"
                                InsertCommand.Parameters.AddWithValue("$QueueEntryID", DBNull.Value)
                                InsertCommand.Parameters.AddWithValue("$TrackID", Item.TrackID)
                                InsertCommand.Parameters.AddWithValue("$SingerID", SingerID)
                                InsertCommand.Parameters.AddWithValue("$SingerName", SingerName)
                                InsertCommand.Parameters.AddWithValue("$ShowID", DBNull.Value)
                                InsertCommand.Parameters.AddWithValue("$KeyChange", Item.KeyChange)
                                InsertCommand.Parameters.AddWithValue("$Notes", "Imported from legacy singer CSV")
                                InsertCommand.ExecuteNonQuery()
                            End Using

                            Result.ImportedCount += 1
                        Next

                        Transaction.Commit()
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

        Return Result
    End Function

    Private Shared Function ReadLegacySingerCsvTrackMatchSummaryFromReader(Reader As SqliteDataReader, MatchReason As String) As LegacySingerCsvTrackMatchSummary
        Return New LegacySingerCsvTrackMatchSummary() With {
            .TrackID = Convert.ToInt32(Reader("TrackID")),
            .DiscCode = Reader("DiscCode").ToString(),
            .MediaType = Reader("MediaType").ToString(),
            .Artist = Reader("Artist").ToString(),
            .Title = Reader("Title").ToString(),
            .MatchReason = If(MatchReason, "").Trim()
        }
    End Function

    ''' <summary>
    ''' Keeps only letters and digits, upper-cased with the invariant culture. For example, "AC/DC -
    ''' Back In Black" becomes "ACDCBACKINBLACK". Null, empty or whitespace-only input returns "".
    ''' </summary>
    Private Shared Function NormaliseLegacySingerCsvSearchText(InputText As String) As String
        If String.IsNullOrWhiteSpace(InputText) Then
            Return ""
        End If

        Dim Builder As New Text.StringBuilder()

        For Index As Integer = 0 To InputText.Length - 1
            Dim CurrentCharacter As Char = InputText(Index)

            If Char.IsLetterOrDigit(CurrentCharacter) Then
                Builder.Append(Char.ToUpperInvariant(CurrentCharacter))
            End If
        Next

        Return Builder.ToString()
    End Function

    ''' <summary>
    ''' Ends a show in one transaction: live queue entries are removed, the show is marked Closed,
    ''' and the active show and venue settings are cleared if they pointed at this show.
    ''' Non-positive IDs return silently without taking the gate. If any step throws, Commit is
    ''' never reached.
    ''' </summary>
    Public Shared Sub CloseShow(ShowID As Integer)
        If ShowID <= 0 Then
            Return
        End If

        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    Using Command As SqliteCommand = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Only entries in Waiting, Playing or Interrupted status become Removed;
                        ' entries in any other status keep it.
                        Command.CommandText = "UPDATE QueueEntries SET Status = 'Removed' WHERE ShowID = $ShowID AND Status IN ('Waiting', 'Playing', 'Interrupted');"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.ExecuteNonQuery()
                    End Using

                    Using ShowCommand As SqliteCommand = Connection.CreateCommand()
                        ShowCommand.Transaction = Transaction
                        ' The Status = 'Active' condition means a second call on an already closed
                        ' show leaves its DateEnded unchanged.
                        ShowCommand.CommandText = "UPDATE Shows SET Status = 'Closed', DateEnded = CURRENT_TIMESTAMP, LastUpdated = CURRENT_TIMESTAMP WHERE ShowID = $ShowID AND Status = 'Active';"
                        ShowCommand.Parameters.AddWithValue("$ShowID", ShowID)
                        ShowCommand.ExecuteNonQuery()
                    End Using

                    ' A missing or non-numeric setting reads as 0, and 0 never equals a valid
                    ' ShowID here because non-positive IDs already returned.
                    Dim ActiveShowID As Integer = GetSettingIntegerValue(Connection, Transaction, "ActiveShowID")

                    If ActiveShowID = ShowID Then
                        SaveSetting(Connection, Transaction, "ActiveShowID", "0")
                        SaveSetting(Connection, Transaction, "ActiveVenueID", "0")
                    End If

                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Closes every Active show except ShowIDToKeep, using the caller's connection and transaction.
    ''' The queue update must run first, because its subquery looks for shows still marked Active.
    ''' If the shows were closed first, that subquery would find none and their queue entries would
    ''' stay live. Unlike CloseShow, this method leaves the ActiveShowID and ActiveVenueID settings
    ''' alone.
    ''' </summary>
    Private Shared Sub CloseOtherActiveShows(Connection As SqliteConnection, Transaction As SqliteTransaction, ShowIDToKeep As Integer)
        Using QueueCommand As SqliteCommand = Connection.CreateCommand()
            QueueCommand.Transaction = Transaction
            QueueCommand.CommandText = "UPDATE QueueEntries SET Status = 'Removed' WHERE Status IN ('Waiting', 'Playing', 'Interrupted') AND ShowID IN (SELECT ShowID FROM Shows WHERE Status = 'Active' AND ShowID <> $ShowIDToKeep);"
            QueueCommand.Parameters.AddWithValue("$ShowIDToKeep", ShowIDToKeep)
            QueueCommand.ExecuteNonQuery()
        End Using

        Using ShowCommand As SqliteCommand = Connection.CreateCommand()
            ShowCommand.Transaction = Transaction
            ShowCommand.CommandText = "UPDATE Shows SET Status = 'Closed', DateEnded = CURRENT_TIMESTAMP, LastUpdated = CURRENT_TIMESTAMP WHERE Status = 'Active' AND ShowID <> $ShowIDToKeep;"
            ShowCommand.Parameters.AddWithValue("$ShowIDToKeep", ShowIDToKeep)
            ShowCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads a setting as an integer inside the caller's transaction. It returns 0 when the row is
    ''' missing, the value is NULL, or Integer.TryParse rejects the text; for example, "12" gives 12
    ''' and "abc" gives 0.
    ''' </summary>
    Private Shared Function GetSettingIntegerValue(Connection As SqliteConnection, Transaction As SqliteTransaction, SettingName As String) As Integer
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.Transaction = Transaction
            Command.CommandText = "SELECT SettingValue FROM Settings WHERE SettingName = $SettingName;"
            Command.Parameters.AddWithValue("$SettingName", SettingName)
            Dim Value = Command.ExecuteScalar()
            Dim ParsedValue As Integer

            If Value IsNot Nothing AndAlso Value IsNot DBNull.Value AndAlso Integer.TryParse(Value.ToString(), ParsedValue) Then
                Return ParsedValue
            End If

            Return 0
        End Using
    End Function

    ''' <summary>
    ''' Builds a text diagnostic of the Shows table. Each required column is marked present or
    ''' missing, the stored Active show count is listed, and the result is pass or fail. The pass or
    ''' fail verdict depends only on missing columns, not on the active count. Any exception, such
    ''' as a missing Shows table making the COUNT query fail, is returned as failure text instead of
    ''' being thrown.
    ''' </summary>
    Public Shared Function GetShowLifecycleTestReport() As String
        Dim RequiredShowColumns As String() = {
            "ShowID",
            "VenueID",
            "ShowDate",
            "Venue",
            "Notes",
            "Status",
            "DateEnded",
            "LastUpdated"
        }
        Dim ExistingShowColumns As New List(Of String)()
        Try
            Using Connection As SqliteConnection = GetConnection()
                Using PragmaCommand As SqliteCommand = Connection.CreateCommand()
                    PragmaCommand.CommandText = "PRAGMA table_info(Shows);"
                    Using PragmaReader As SqliteDataReader = PragmaCommand.ExecuteReader()
                        While PragmaReader.Read()
                            ExistingShowColumns.Add(PragmaReader.GetString(1))
                        End While
                    End Using
                End Using

                Dim ActiveShowCount As Integer
                Using CountCommand As SqliteCommand = Connection.CreateCommand()
                    CountCommand.CommandText = "SELECT COUNT(*) FROM Shows WHERE Status = 'Active';"
                    ActiveShowCount = Convert.ToInt32(CountCommand.ExecuteScalar())
                End Using

                Dim Report As New Text.StringBuilder()
                Report.AppendLine("Show lifecycle fields:")

                Dim MissingColumnCount As Integer = 0

                For Index As Integer = 0 To RequiredShowColumns.Length - 1
                    Dim RequiredColumn As String = RequiredShowColumns(Index)

                    ' Column names are compared case-insensitively, so "showid" in the schema
                    ' satisfies "ShowID".
                    If ExistingShowColumns.Any(Function(Column) Column.Equals(RequiredColumn, StringComparison.OrdinalIgnoreCase)) Then
                        Report.AppendLine("✓ " & RequiredColumn)
                    Else
                        Report.AppendLine("✗ MISSING: " & RequiredColumn)
                        MissingColumnCount += 1
                    End If
                Next

                Report.AppendLine()
                Report.AppendLine("Active shows currently stored: " & ActiveShowCount.ToString())
                Report.AppendLine()

                If MissingColumnCount = 0 Then
                    Report.AppendLine("Show lifecycle test passed.")
                Else
                    Report.AppendLine("Show lifecycle test failed.")
                End If

                Return Report.ToString()
            End Using
        Catch ex As Exception
            Return "Show lifecycle test failed." & Environment.NewLine & Environment.NewLine & ex.Message
        End Try
    End Function

#Region "Preferences"
    ''' <summary>
    ''' The returned summary always carries the requested SingerID. SingerFound stays False for
    ''' non-positive IDs and for unknown singers. The placeholder columns at ordinals 1 and 2 are
    ''' never read; only ordinals 0 and 3 are used.
    ''' </summary>
    Public Shared Function GetSingerPreferenceSummary(SingerID As Integer) As SingerPreferenceSummary
        Dim Summary As New SingerPreferenceSummary() With {
            .SingerID = SingerID
        }

        If SingerID <= 0 Then Return Summary

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT DisplayName, '', 0, Notes FROM Singers WHERE SingerID = $SingerID LIMIT 1;"
                Command.Parameters.AddWithValue("$SingerID", SingerID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    If Reader.Read() Then
                        Summary.SingerFound = True
                        Summary.DisplayName = Reader.GetString(0)
                        Summary.Notes = Reader.GetString(3)
                    End If
                End Using
            End Using
        End Using

        Return Summary
    End Function

    ''' <summary>
    ''' Stores the notes exactly as given, with null stored as "" and no trimming. The single UPDATE
    ''' runs without a transaction, and any affected-row count other than 1 throws.
    ''' </summary>
    Public Shared Sub SaveSingerNotes(SingerID As Integer, Notes As String)
        If SingerID <= 0 Then
            Throw New ArgumentException("The selected singer is missing.")
        End If

        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Command As SqliteCommand = Connection.CreateCommand()
                    Command.CommandText = "UPDATE Singers SET Notes = $notes WHERE SingerID = $id;"
                    Command.Parameters.AddWithValue("$notes", If(Notes, ""))
                    Command.Parameters.AddWithValue("$id", SingerID)

                    If Command.ExecuteNonQuery() <> 1 Then
                        Throw New InvalidOperationException("Singer no longer exists.")
                    End If
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Finds the preference by joining the selected track's NormalisedArtist and NormalisedTitle,
    ''' not its TrackID, so a preference saved through another version of the same song is returned.
    ''' An unknown track yields no join row and leaves PreferenceFound False. Ordinals 4 to 7 are
    ''' placeholders and are skipped.
    ''' </summary>
    Public Shared Function GetSingerSongPreference(SingerID As Integer, SelectedTrackID As Integer) As SingerSongPreferenceSummary
        Dim Summary As New SingerSongPreferenceSummary() With {
            .SingerID = SingerID
        }

        If SingerID <= 0 OrElse SelectedTrackID <= 0 Then
            Return Summary
        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT SingerSongPreferences.SingerSongPreferenceID, SingerSongPreferences.SingerID, SingerSongPreferences.NormalisedArtist, SingerSongPreferences.NormalisedTitle, 0, '', '', '', SingerSongPreferences.PreferredKeyChange, SingerSongPreferences.PreferredTempoChange, SingerSongPreferences.Notes FROM SingerSongPreferences INNER JOIN Tracks AS SelectedTrack ON SelectedTrack.TrackID = $SelectedTrackID WHERE SingerSongPreferences.SingerID = $SingerID AND SingerSongPreferences.NormalisedArtist = SelectedTrack.NormalisedArtist AND SingerSongPreferences.NormalisedTitle = SelectedTrack.NormalisedTitle LIMIT 1;"
                Command.Parameters.AddWithValue("$SingerID", SingerID)
                Command.Parameters.AddWithValue("$SelectedTrackID", SelectedTrackID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    If Reader.Read() Then
                        Summary.PreferenceFound = True
                        Summary.SingerSongPreferenceID = Reader.GetInt32(0)
                        Summary.SingerID = Reader.GetInt32(1)
                        Summary.NormalisedArtist = Reader.GetString(2)
                        Summary.NormalisedTitle = Reader.GetString(3)
                        Summary.PreferredKeyChange = Reader.GetInt32(8)
                        Summary.PreferredTempoChange = Reader.GetInt32(9)
                        Summary.Notes = Reader.GetString(10)
                    End If
                End Using
            End Using
        End Using

        Return Summary
    End Function

    ''' <summary>
    ''' Validates the inputs, then upserts one preference row keyed by singer and the selected
    ''' track's normalised artist and title. Both ranges are inclusive: a key change of 12 or a
    ''' tempo change of -30 is accepted, while 13 or -31 throws before the gate is taken. Notes are
    ''' trimmed, with null stored as "".
    ''' </summary>
    Public Shared Sub SaveSingerSongPreference(SingerID As Integer, SelectedTrackID As Integer, PreferredKeyChange As Integer, PreferredTempoChange As Integer, Notes As String)
        If SingerID <= 0 Then
            Throw New ArgumentException("The selected singer is missing.")
        End If

        If SelectedTrackID <= 0 Then
            Throw New ArgumentException("The selected song is missing.")
        End If

        If PreferredKeyChange < -12 OrElse PreferredKeyChange > 12 Then
            Throw New ArgumentException("The preferred key change must be between -12 and +12.")
        End If

        If PreferredTempoChange < -30 OrElse PreferredTempoChange > 30 Then
            Throw New ArgumentException("The preferred tempo change must be between -30% and +30%.")
        End If

        Dim CleanedNotes As String = If(Notes, "").Trim()

        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Transaction As SqliteTransaction = Connection.BeginTransaction()
                    Using Command As SqliteCommand = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' INSERT ... SELECT produces no row when the TrackID is unknown. On a key
                        ' conflict the existing row is updated in place, and PreferredTrackID is
                        ' always written as NULL here.
                        Command.CommandText = "INSERT INTO SingerSongPreferences (SingerID, NormalisedArtist, NormalisedTitle, PreferredTrackID, PreferredKeyChange, PreferredTempoChange, Notes, LastUpdated) SELECT $SingerID, Tracks.NormalisedArtist, Tracks.NormalisedTitle, $PreferredTrackID, $PreferredKeyChange, $PreferredTempoChange, $Notes, CURRENT_TIMESTAMP FROM Tracks WHERE Tracks.TrackID = $SelectedTrackID ON CONFLICT(SingerID, NormalisedArtist, NormalisedTitle) DO UPDATE SET PreferredTrackID = excluded.PreferredTrackID, PreferredKeyChange = excluded.PreferredKeyChange, PreferredTempoChange = excluded.PreferredTempoChange, Notes = excluded.Notes, LastUpdated = CURRENT_TIMESTAMP;"
                        Command.Parameters.AddWithValue("$SingerID", SingerID)
                        Command.Parameters.AddWithValue("$PreferredTrackID", DBNull.Value)
                        Command.Parameters.AddWithValue("$PreferredKeyChange", PreferredKeyChange)
                        Command.Parameters.AddWithValue("$PreferredTempoChange", PreferredTempoChange)
                        Command.Parameters.AddWithValue("$Notes", CleanedNotes)
                        Command.Parameters.AddWithValue("$SelectedTrackID", SelectedTrackID)

                        ' SQLite reports one change for both a fresh insert and a conflict update,
                        ' so 1 means success either way. A count of 0 means the track was not
                        ' found; the throw skips Commit, so nothing is saved.
                        If Command.ExecuteNonQuery() <> 1 Then
                            Throw New InvalidOperationException("The selected song could not be found.")
                        End If
                    End Using

                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the singer's preference for every track sharing the selected track's normalised
    ''' artist and title. An unknown TrackID makes both subqueries NULL, which matches nothing, so
    ''' no row is deleted and no error is raised. Non-positive IDs return without taking the gate.
    ''' </summary>
    Public Shared Sub DeleteSingerSongPreference(SingerID As Integer, SelectedTrackID As Integer)
        If SingerID <= 0 OrElse SelectedTrackID <= 0 Then Return

        EnterDatabaseWriteGate("")

        Try
            Using Connection As SqliteConnection = GetConnection()
                Using Command As SqliteCommand = Connection.CreateCommand()
                    Command.CommandText = "DELETE FROM SingerSongPreferences WHERE SingerID = $SingerID AND NormalisedArtist = (SELECT NormalisedArtist FROM Tracks WHERE TrackID = $SelectedTrackID) AND NormalisedTitle = (SELECT NormalisedTitle FROM Tracks WHERE TrackID = $SelectedTrackID);"
                    Command.Parameters.AddWithValue("$SingerID", SingerID)
                    Command.Parameters.AddWithValue("$SelectedTrackID", SelectedTrackID)
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves key and tempo in three steps. A stored preference wins first. Otherwise the latest
    ''' history row for any track with the same normalised artist and title is used. Failing both,
    ''' SettingsFound stays False with default values. The preference lookup opens and closes its
    ''' own connection before the history query opens this one.
    ''' </summary>
    Public Shared Function GetMostRecentSingerSongAudioSettings(SingerID As Integer, TrackID As Integer) As StoredAudioSettings
        Dim Settings As New StoredAudioSettings()

        If SingerID <= 0 OrElse TrackID <= 0 Then
            Return Settings
        End If

        Dim Preference As SingerSongPreferenceSummary = GetSingerSongPreference(SingerID, TrackID)

        If Preference.PreferenceFound Then
            Settings.SettingsFound = True
            Settings.KeyChange = Preference.PreferredKeyChange
            Settings.TempoChange = Preference.PreferredTempoChange
            Return Settings
        End If

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' HistoryID DESC breaks ties between equal PerformedDate values. For example,
                ' among several imported rows with empty dates, the most recently inserted one
                ' wins.
                Command.CommandText = "SELECT PerformanceHistory.KeyChange, PerformanceHistory.TempoChange FROM PerformanceHistory INNER JOIN Tracks AS HistoryTracks ON HistoryTracks.TrackID = PerformanceHistory.TrackID INNER JOIN Tracks AS SelectedTrack ON SelectedTrack.TrackID = $TrackID WHERE PerformanceHistory.SingerID = $SingerID AND HistoryTracks.NormalisedArtist = SelectedTrack.NormalisedArtist AND HistoryTracks.NormalisedTitle = SelectedTrack.NormalisedTitle ORDER BY PerformanceHistory.PerformedDate DESC, PerformanceHistory.HistoryID DESC LIMIT 1;"
                Command.Parameters.AddWithValue("$SingerID", SingerID)
                Command.Parameters.AddWithValue("$TrackID", TrackID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    If Reader.Read() Then
                        Settings.SettingsFound = True
                        Settings.KeyChange = Reader.GetInt32(0)
                        Settings.TempoChange = Reader.GetInt32(1)
                    End If
                End Using
            End Using
        End Using

        Return Settings
    End Function

#End Region

#Region "Repertoire Manager"
    ''' <summary>
    ''' A non-positive MaximumResults becomes 100. The search text is only trimmed and upper-cased,
    ''' so any % or _ it contains act as LIKE wildcards. An empty search matches every singer.
    ''' </summary>
    Public Shared Function SearchSingersForRepertoire(SearchText As String, MaximumResults As Integer) As List(Of SingerRepertoireSingerSummary)
        Dim Results As New List(Of SingerRepertoireSingerSummary)()

        If MaximumResults <= 0 Then MaximumResults = 100

        Dim TrimmedSearchText As String = If(SearchText, "").Trim().ToUpperInvariant()

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' Matches on the normalised display name or any normalised alias. Ranking puts an
                ' exact name match first (0), then a prefix match (1), then everything else (2),
                ' followed by most recent LastUsed and then DisplayName. For example, searching
                ' "AN" ranks "AN" before "ANNA" before "JOAN". Ordinals 2 and 3 are placeholders.
                Command.CommandText = "SELECT Singers.SingerID, Singers.DisplayName, '', 0, (SELECT COUNT(DISTINCT PerformanceHistory.TrackID) FROM PerformanceHistory WHERE PerformanceHistory.SingerID = Singers.SingerID), (SELECT COUNT(*) FROM PerformanceHistory WHERE PerformanceHistory.SingerID = Singers.SingerID), COALESCE(Singers.LastUsed, '') FROM Singers WHERE $SearchText = '' OR Singers.NormalisedDisplayName LIKE $ContainsSearchText OR EXISTS (SELECT 1 FROM SingerAliases WHERE SingerAliases.SingerID = Singers.SingerID AND SingerAliases.NormalisedAliasText LIKE $ContainsSearchText) ORDER BY CASE WHEN Singers.NormalisedDisplayName = $SearchText THEN 0 WHEN Singers.NormalisedDisplayName LIKE $StartsWithSearchText THEN 1 ELSE 2 END, COALESCE(Singers.LastUsed, '') DESC, Singers.DisplayName LIMIT $MaximumResults;"
                Command.Parameters.AddWithValue("$SearchText", TrimmedSearchText)
                Command.Parameters.AddWithValue("$ContainsSearchText", "%" & TrimmedSearchText & "%")
                Command.Parameters.AddWithValue("$StartsWithSearchText", TrimmedSearchText & "%")
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        ' RepertoireVersionCount counts distinct TrackIDs sung, while
                        ' TotalPerformances counts every history row, so a singer with three
                        ' performances of one track gets 1 and 3.
                        Results.Add(New SingerRepertoireSingerSummary() With {
                            .SingerID = Reader.GetInt32(0),
                            .DisplayName = Reader.GetString(1),
                            .RepertoireVersionCount = Reader.GetInt32(4),
                            .TotalPerformances = Reader.GetInt32(5),
                            .LastUsed = Reader.GetString(6)
                        })
                    End While
                End Using
            End Using
        End Using

        Return Results
    End Function

    ''' <summary>
    ''' Returns one row per track in the singer's history, most recently sung first, then by artist,
    ''' title, media type and disc code, ignoring case. Non-positive IDs return an empty list
    ''' without opening a connection.
    ''' </summary>
    Public Shared Function GetSingerRepertoireSongs(SingerID As Integer, FilterText As String) As List(Of SingerRepertoireSongSummary)
        Dim Results As New List(Of SingerRepertoireSongSummary)()

        If SingerID <= 0 Then Return Results

        ' The filter is passed through ToAsciiUpper and compared with SQLite UPPER() of each
        ' column, and that built-in function folds only ASCII letters. An empty filter keeps all
        ' of the singer's tracks.
        Dim TrimmedFilterText As String = ToAsciiUpper(If(FilterText, "").Trim())

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' TimesSung and LastSung come from the grouped history rows. KeyChange and
                ' TempoChange come from the latest history row for this exact TrackID, ordered by
                ' date and then HistoryID. A NULL MediaType is shown as 'MP3G'.
                Command.CommandText = "SELECT HistoryTracks.TrackID, COALESCE(HistoryTracks.DiscCode, ''), COALESCE(HistoryTracks.MediaType, 'MP3G'), COALESCE(HistoryTracks.Artist, ''), COALESCE(HistoryTracks.Title, ''), COUNT(*), MAX(PerformanceHistory.PerformedDate), '', (SELECT LatestHistory.KeyChange FROM PerformanceHistory AS LatestHistory WHERE LatestHistory.SingerID = $SingerID AND LatestHistory.TrackID = HistoryTracks.TrackID ORDER BY LatestHistory.PerformedDate DESC, LatestHistory.HistoryID DESC LIMIT 1), (SELECT LatestHistory.TempoChange FROM PerformanceHistory AS LatestHistory WHERE LatestHistory.SingerID = $SingerID AND LatestHistory.TrackID = HistoryTracks.TrackID ORDER BY LatestHistory.PerformedDate DESC, LatestHistory.HistoryID DESC LIMIT 1) FROM PerformanceHistory INNER JOIN Tracks AS HistoryTracks ON HistoryTracks.TrackID = PerformanceHistory.TrackID LEFT JOIN SingerSongPreferences ON SingerSongPreferences.SingerID = PerformanceHistory.SingerID AND SingerSongPreferences.NormalisedArtist = HistoryTracks.NormalisedArtist AND SingerSongPreferences.NormalisedTitle = HistoryTracks.NormalisedTitle WHERE PerformanceHistory.SingerID = $SingerID AND ($FilterText = '' OR UPPER(COALESCE(HistoryTracks.Artist, '')) LIKE '%' || $FilterText || '%' OR UPPER(COALESCE(HistoryTracks.Title, '')) LIKE '%' || $FilterText || '%' OR UPPER(COALESCE(HistoryTracks.DiscCode, '')) LIKE '%' || $FilterText || '%' OR UPPER(COALESCE(HistoryTracks.MediaType, 'MP3G')) LIKE '%' || $FilterText || '%' ) GROUP BY HistoryTracks.TrackID, HistoryTracks.DiscCode, HistoryTracks.MediaType, HistoryTracks.Artist, HistoryTracks.Title, SingerSongPreferences.PreferredTrackID ORDER BY MAX(PerformanceHistory.PerformedDate) DESC, HistoryTracks.Artist COLLATE NOCASE, HistoryTracks.Title COLLATE NOCASE, HistoryTracks.MediaType COLLATE NOCASE, HistoryTracks.DiscCode COLLATE NOCASE;"
                Command.Parameters.AddWithValue("$SingerID", SingerID)
                Command.Parameters.AddWithValue("$FilterText", TrimmedFilterText)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        ' A NULL LastSung becomes "", and a NULL key or tempo becomes 0.
                        ' Convert.ToInt32 accepts whichever integer type SQLite returns for these
                        ' columns.
                        Results.Add(New SingerRepertoireSongSummary() With {
                            .TrackID = Convert.ToInt32(Reader.GetValue(0)),
                            .DiscCode = Reader.GetString(1),
                            .MediaType = Reader.GetString(2),
                            .Artist = Reader.GetString(3),
                            .Title = Reader.GetString(4),
                            .TimesSung = Convert.ToInt32(Reader.GetValue(5)),
                            .LastSung = If(Reader.IsDBNull(6), "", Reader.GetString(6)),
                            .KeyChange = If(Reader.IsDBNull(8), 0, Convert.ToInt32(Reader.GetValue(8))),
                            .TempoChange = If(Reader.IsDBNull(9), 0, Convert.ToInt32(Reader.GetValue(9)))
                        })
                    End While
                End Using
            End Using
        End Using

        Return Results
    End Function

#End Region

End Class

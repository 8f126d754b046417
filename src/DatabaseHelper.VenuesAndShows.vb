' Reads and writes venues, shows, songbook exports and legacy singer CSV matches in a SQLite
' database through Microsoft.Data.Sqlite, with each method opening its own connection from
' GetConnection. Every method that writes enters the database write gate before opening its
' connection and leaves it in a Finally block. Multi-step writes run inside one transaction, so an
' exception leaves none of their changes committed. The current show is recorded twice: as a Shows
' row with Status 'Active', and in the ActiveShowID and ActiveVenueID settings. StartNewShow and
' ResumeShow update both inside one transaction, and GetCurrentShowID and
' GetRecoverableShowSummary read them back. Every track query here uses the same filter: an active
' track with at least one available TrackLocations row.
Imports Microsoft.Data.Sqlite
Imports System.Text

Partial Public Class DatabaseHelper

    ' -----------------------------------------------------------------------
    ' Venues
    ' -----------------------------------------------------------------------

    Public Shared Function SearchVenues(SearchText As String, MaximumResults As Integer) As List(Of VenueSearchResult)
        ' Returns active venues matching a typed search, or the most recently used venues when the
        ' search is blank. A non-positive limit falls back to 50 rather than returning nothing.
        Dim Results As New List(Of VenueSearchResult)()
        If MaximumResults <= 0 Then MaximumResults = 50

        ' Searching on the normalised column lets spelling variants that normalise the same way
        ' find the same venue; the raw VenueName is only used for display and tie-break ordering.
        Dim NormalisedSearchText = NormaliseVenueName(SearchText)

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' The blank-search branch is the initial picker list. Venues never used have a
                ' NULL LastUsed, and the CASE puts them after all used venues, which are sorted
                ' newest first. StartNewShow is what stamps LastUsed.
                If String.IsNullOrWhiteSpace(NormalisedSearchText) Then
                    Command.CommandText = "SELECT VenueID, VenueName, Notes FROM Venues WHERE IsActive = 1 ORDER BY CASE WHEN LastUsed IS NULL THEN 1 ELSE 0 END, LastUsed DESC, VenueName LIMIT $MaximumResults;"
                Else
                    ' Ranking puts exact matches first, then prefix matches, then matches anywhere
                    ' in the name. For a search normalising to "red lion": "red lion" ranks 0,
                    ' "red lion inn" ranks 1 and "the red lion" ranks 2, with VenueName breaking
                    ' ties inside each rank.
                    Command.CommandText = "SELECT VenueID, VenueName, Notes FROM Venues WHERE IsActive = 1 AND NormalisedVenueName LIKE $SearchText ORDER BY CASE WHEN NormalisedVenueName = $ExactSearchText THEN 0 WHEN NormalisedVenueName LIKE $StartsWithSearchText THEN 1 ELSE 2 END, VenueName LIMIT $MaximumResults;"
                    ' The same normalised text is bound three ways: wrapped in % for the contains
                    ' filter, bare for the exact rank and with a trailing % for the starts-with
                    ' rank.
                    Command.Parameters.AddWithValue("$SearchText", "%" & NormalisedSearchText & "%")
                    Command.Parameters.AddWithValue("$ExactSearchText", NormalisedSearchText)
                    Command.Parameters.AddWithValue("$StartsWithSearchText", NormalisedSearchText & "%")
                End If
                ' The limit is bound as a parameter in both branches, so both SQL texts must keep
                ' the $MaximumResults placeholder.
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)

                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        Results.Add(New VenueSearchResult() With {
                            .VenueID = Reader.GetInt32(0),
                            .VenueName = Reader.GetString(1),
                            .Notes = Reader.GetString(2)
                        })
                    End While
                End Using
            End Using
        End Using

        Return Results
    End Function

    ''' <summary>
    ''' Returns the ID of the active venue whose normalised name matches, or creates one. A match on
    ''' an archived venue is refused instead of being reused or duplicated.
    ''' </summary>
    Public Shared Function GetOrCreateVenue(VenueName As String) As Integer
        ' A null name becomes empty and is then rejected, so the database never receives a blank
        ' venue name.
        Dim CleanName = If(VenueName, "").Trim()
        If String.IsNullOrWhiteSpace(CleanName) Then Throw New ArgumentException("Enter a venue name before creating a new venue.")

        Dim NormalisedName = NormaliseVenueName(CleanName)

        ' The gate is entered before the Try so that ExitDatabaseWriteGate only runs when the
        ' enter call has returned.
        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Try
                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            ' A NULL IsActive is read as active through COALESCE, so older rows
                            ' without the flag still match and are reused.
                            Command.CommandText = "SELECT VenueID, COALESCE(IsActive, 1) AS IsActive FROM Venues WHERE NormalisedVenueName = $NormalisedVenueName LIMIT 1;"
                            Command.Parameters.AddWithValue("$NormalisedVenueName", NormalisedName)
                            Using Reader = Command.ExecuteReader()
                                If Reader.Read() Then
                                    Dim ExistingVenueID = Reader.GetInt32(0)
                                    Dim VenueIsActive = Reader.GetInt32(1) <> 0
                                    If VenueIsActive Then
                                        ' The lookup-only path still commits before returning, so
                                        ' the transaction ends normally instead of being disposed
                                        ' uncommitted.
                                        Transaction.Commit()
                                        Return ExistingVenueID
                                    End If
                                    ' This throw lands in the Catch below, which rolls back the
                                    ' transaction (nothing was written) and rethrows to the caller
                                    ' with this message.
                                    Throw New InvalidOperationException("This venue name already exists, but the venue is archived." & Environment.NewLine & Environment.NewLine & "Venue: " & CleanName & Environment.NewLine & Environment.NewLine & "Restore it from Venue Management before using it for a new show.")
                                End If
                            End Using
                        End Using

                        ' The online request code is generated on the same connection and
                        ' transaction as the insert, so it is chosen and stored while this method
                        ' holds the write gate.
                        Dim OnlineRequestVenueCode = GenerateUniqueVenueOnlineRequestCode(Connection, Transaction)
                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            ' The INSERT and the SELECT run as one command. ExecuteScalar returns
                            ' the first value of the SELECT, which is the rowid just assigned on
                            ' this connection.
                            Command.CommandText = "INSERT INTO Venues (VenueName, NormalisedVenueName, OnlineRequestVenueCode, IsActive) VALUES ($VenueName, $NormalisedVenueName, $OnlineRequestVenueCode, 1); SELECT last_insert_rowid();"
                            Command.Parameters.AddWithValue("$VenueName", CleanName)
                            Command.Parameters.AddWithValue("$NormalisedVenueName", NormalisedName)
                            Command.Parameters.AddWithValue("$OnlineRequestVenueCode", OnlineRequestVenueCode)
                            Dim NewVenueID = Convert.ToInt32(Command.ExecuteScalar())
                            Transaction.Commit()
                            Return NewVenueID
                        End Using
                    Catch
                        ' Rollback failures are swallowed so that the original exception, not a
                        ' rollback error, is the one rethrown.
                        Try : Transaction.Rollback() : Catch : End Try
                        Throw
                    End Try
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a venue's notes with the trimmed text. A null becomes an empty string, and an
    ''' unknown VenueID updates no rows without raising an error.
    ''' </summary>
    Public Shared Sub SaveVenueNotes(VenueID As Integer, VenueNotes As String)
        If VenueID <= 0 Then Throw New ArgumentException("Select a venue first.")
        Dim CleanNotes = If(VenueNotes, "").Trim()

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Command = Connection.CreateCommand()
                    ' A single UPDATE needs no explicit transaction, but the write gate is still
                    ' taken so this write is serialised with the other gated writes.
                    Command.CommandText = "UPDATE Venues SET Notes = $Notes WHERE VenueID = $VenueID;"
                    Command.Parameters.AddWithValue("$VenueID", VenueID)
                    Command.Parameters.AddWithValue("$Notes", CleanNotes)
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the comparison key used to spot duplicate songs before a master songbook upload.
    ''' Letters and digits are lower-cased and kept, and each run of other characters becomes a
    ''' single space.
    ''' </summary>
    Private Shared Function NormaliseMasterSongbookUploadText(InputText As String) As String
        If String.IsNullOrWhiteSpace(InputText) Then Return ""

        Dim Builder As New StringBuilder()
        ' Starting as True stops leading punctuation or spaces from producing a leading space.
        Dim LastWasSpace As Boolean = True

        For CharacterIndex = 0 To InputText.Length - 1
            Dim CurrentCharacter = InputText(CharacterIndex)
            ' Char.IsLetterOrDigit accepts letters from any script, not just ASCII, so accented
            ' and non-Latin names keep their letters.
            If Char.IsLetterOrDigit(CurrentCharacter) Then
                Builder.Append(Char.ToLowerInvariant(CurrentCharacter))
                LastWasSpace = False
            ElseIf Not LastWasSpace Then
                Builder.Append(" "c)
                LastWasSpace = True
            End If
        Next

        ' Trim only has trailing spaces to remove, because leading spaces are never added. Input
        ' with no letters or digits returns an empty string.
        Return Builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Returns one row per distinct disc code, artist and title among playable tracks, sorted
    ''' case-insensitively by artist, title and disc.
    ''' </summary>
    Public Shared Function GetFullSongbookCsvExportRows() As List(Of SongbookCsvExportRow)
        Dim Results As New List(Of SongbookCsvExportRow)()

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' DISTINCT runs over the COALESCE'd values, so tracks that differ only in columns
                ' not selected, or only by NULL versus empty text, collapse into one export row.
                Command.CommandText = "SELECT DISTINCT COALESCE(Tracks.DiscCode, '') AS DiscID, COALESCE(Tracks.Artist, '') AS Artist, COALESCE(Tracks.Title, '') AS Title FROM Tracks WHERE Tracks.IsActive = 1 AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID AND TrackLocations.IsAvailable = 1) ORDER BY Tracks.Artist COLLATE NOCASE, Tracks.Title COLLATE NOCASE, Tracks.DiscCode COLLATE NOCASE;"

                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        ' Reading by column alias keeps this mapping tied to the AS names in the
                        ' SELECT rather than to column positions.
                        Results.Add(New SongbookCsvExportRow() With {
                            .DiscID = Reader("DiscID").ToString(),
                            .Artist = Reader("Artist").ToString(),
                            .Title = Reader("Title").ToString()
                        })
                    End While
                End Using
            End Using
        End Using

        Return Results
    End Function

    ''' <summary>
    ''' Builds the list of unique artist/title pairs to upload, with counts explaining every source
    ''' row. SourceCount always equals Songs.Count + SkippedCount + DuplicateCount, because each row
    ''' read adds to exactly one of these.
    ''' </summary>
    Public Shared Function BuildMasterSongbookUploadFromLibrary() As MasterSongbookUploadBuildResult
        Dim Result As New MasterSongbookUploadBuildResult()
        ' Keys are already lower-cased by normalisation, so ignoring case here changes nothing for
        ' them; the set only decides first-seen versus duplicate.
        Dim SeenSongKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' Disc codes are not selected, so the same song on several discs becomes
                ' duplicates of itself in the loop below.
                Command.CommandText = "SELECT COALESCE(Tracks.Artist, '') AS Artist, COALESCE(Tracks.Title, '') AS Title FROM Tracks WHERE Tracks.IsActive = 1 AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID AND TrackLocations.IsAvailable = 1) ORDER BY Tracks.Artist COLLATE NOCASE, Tracks.Title COLLATE NOCASE;"

                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        Result.SourceCount += 1
                        Dim ArtistName = If(Reader("Artist"), "").ToString().Trim()
                        Dim TitleName = If(Reader("Title"), "").ToString().Trim()

                        ' Rows with a blank artist or title are counted as skipped, not dropped
                        ' silently, so the result can report them.
                        If String.IsNullOrWhiteSpace(ArtistName) OrElse String.IsNullOrWhiteSpace(TitleName) Then
                            Result.SkippedCount += 1
                            Continue While
                        End If

                        Dim NormalisedArtist = NormaliseMasterSongbookUploadText(ArtistName)
                        Dim NormalisedTitle = NormaliseMasterSongbookUploadText(TitleName)
                        ' Text can be non-blank yet normalise to nothing, such as a title made
                        ' only of punctuation; these rows are also counted as skipped.
                        If String.IsNullOrWhiteSpace(NormalisedArtist) OrElse String.IsNullOrWhiteSpace(NormalisedTitle) Then
                            Result.SkippedCount += 1
                            Continue While
                        End If

                        ' Example: "Queen" / "Bohemian Rhapsody" and "QUEEN" / "Bohemian
                        ' Rhapsody." both give "queen|bohemian rhapsody", so the second one read
                        ' is counted as a duplicate.
                        Dim SongKey = NormalisedArtist & "|" & NormalisedTitle
                        If SeenSongKeys.Contains(SongKey) Then
                            Result.DuplicateCount += 1
                            Continue While
                        End If

                        SeenSongKeys.Add(SongKey)
                        ' The song stores the trimmed original spelling of the first row seen for
                        ' its key, and the query's artist and title ordering decides which row
                        ' that is.
                        Result.Songs.Add(New MasterSongbookUploadSong() With {
                            .Artist = ArtistName,
                            .Title = TitleName
                        })
                    End While
                End Using
            End Using
        End Using

        Return Result
    End Function

    ' -----------------------------------------------------------------------
    ' Shows
    ' -----------------------------------------------------------------------

    Public Shared Function StartNewShow(VenueID As Integer) As Integer
        ' Creates a new active show for an active venue and makes it the current show. The venue
        ' check, the insert, the LastUsed stamp and both settings commit together.
        If VenueID <= 0 Then Throw New ArgumentException("Select a venue before starting a show.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    ' The venue name is copied onto the show row, so the show keeps the name as it
                    ' was when the show started.
                    Dim VenueName As String
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        Command.CommandText = "SELECT VenueName FROM Venues WHERE VenueID = $VenueID AND IsActive = 1;"
                        Command.Parameters.AddWithValue("$VenueID", VenueID)
                        Dim VenueValue = Command.ExecuteScalar()
                        ' A missing or archived venue throws here. The transaction is then
                        ' disposed without Commit and nothing is written.
                        If VenueValue Is Nothing OrElse VenueValue Is DBNull.Value Then Throw New InvalidOperationException("The selected venue could not be found.")
                        VenueName = VenueValue.ToString()
                    End Using

                    ' Runs in the same transaction before the insert, so its changes commit or
                    ' roll back together with the new show. ResumeShow calls it with a show ID,
                    ' while this call passes 0.
                    CloseOtherActiveShows(Connection, Transaction, 0)

                    Dim NewShowID As Integer
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Status 'Active' and the LastUpdated stamp are what
                        ' GetActiveShowSummaryByID and the fallback query in
                        ' GetRecoverableShowSummary look for.
                        Command.CommandText = "INSERT INTO Shows (VenueID, Venue, Status, LastUpdated) VALUES ($VenueID, $Venue, 'Active', CURRENT_TIMESTAMP); SELECT last_insert_rowid();"
                        Command.Parameters.AddWithValue("$VenueID", VenueID)
                        Command.Parameters.AddWithValue("$Venue", VenueName)
                        NewShowID = Convert.ToInt32(Command.ExecuteScalar())
                    End Using

                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Stamping LastUsed moves this venue to the top of the blank-search list
                        ' in SearchVenues.
                        Command.CommandText = "UPDATE Venues SET LastUsed = CURRENT_TIMESTAMP WHERE VenueID = $VenueID;"
                        Command.Parameters.AddWithValue("$VenueID", VenueID)
                        Command.ExecuteNonQuery()
                    End Using

                    ' The settings are saved on this connection and transaction, so they only
                    ' change if the show insert commits as well.
                    SaveSetting(Connection, Transaction, "ActiveShowID", NewShowID.ToString())
                    SaveSetting(Connection, Transaction, "ActiveVenueID", VenueID.ToString())
                    Transaction.Commit()
                    Return NewShowID
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when the stored ActiveShowID does not parse as an integer. Callers treat 0 as no
    ''' show, because every show lookup here rejects IDs of 0 or below.
    ''' </summary>
    Public Shared Function GetCurrentShowID() As Integer
        Dim ShowIDValue As Integer
        If Integer.TryParse(GetSettingValue("ActiveShowID"), ShowIDValue) Then Return ShowIDValue
        Return 0
    End Function

    ''' <summary>
    ''' Finds a show to reopen: first the show named by ActiveShowID if it is still Active,
    ''' otherwise the most recently updated Active show. An empty summary (ShowFound False) means
    ''' there is none.
    ''' </summary>
    Public Shared Function GetRecoverableShowSummary() As CurrentShowSummary
        Dim ActiveSummary = GetActiveShowSummaryByID(GetCurrentShowID())
        If ActiveSummary.ShowFound Then Return ActiveSummary

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' Ties on LastUpdated go to the higher ShowID. ResumeShow refreshes LastUpdated,
                ' so a resumed show wins this ordering afterwards.
                Command.CommandText = "SELECT ShowID FROM Shows WHERE Status = 'Active' ORDER BY LastUpdated DESC, ShowID DESC LIMIT 1;"
                Dim ShowIDValue = Command.ExecuteScalar()
                If ShowIDValue Is Nothing OrElse ShowIDValue Is DBNull.Value Then Return New CurrentShowSummary()
                ' The chosen ID is loaded through the same summary method, which checks again that
                ' the show is still Active.
                Return GetActiveShowSummaryByID(Convert.ToInt32(ShowIDValue))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns a summary with ShowFound set only when the show exists with Status 'Active'.
    ''' Otherwise the default summary is returned.
    ''' </summary>
    Private Shared Function GetActiveShowSummaryByID(ShowID As Integer) As CurrentShowSummary
        Dim Summary As New CurrentShowSummary()
        If ShowID <= 0 Then Return Summary

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' The correlated subquery counts queue entries in the same three statuses as
                ' CountActiveQueueEntries, so the two counts agree while those status lists match.
                Command.CommandText = "SELECT Shows.ShowID, COALESCE(Shows.VenueID, 0), Shows.Venue, Shows.ShowDate, (SELECT COUNT(*) FROM QueueEntries WHERE QueueEntries.ShowID = Shows.ShowID AND QueueEntries.Status IN ('Waiting', 'Playing', 'Interrupted')) FROM Shows WHERE Shows.ShowID = $ShowID AND Shows.Status = 'Active' LIMIT 1;"
                Command.Parameters.AddWithValue("$ShowID", ShowID)

                Using Reader = Command.ExecuteReader()
                    If Reader.Read() Then
                        Summary.ShowFound = True
                        Summary.ShowID = Reader.GetInt32(0)
                        Summary.VenueID = Reader.GetInt32(1)
                        Summary.VenueName = Reader.GetString(2)
                        Summary.ShowDate = Reader.GetString(3)
                        Summary.ActiveQueueCount = Reader.GetInt32(4)
                    End If
                End Using
            End Using
        End Using

        Return Summary
    End Function

    ''' <summary>
    ''' Counts queue entries still Waiting, Playing or Interrupted for a show. A non-positive ID
    ''' returns 0 without opening a connection.
    ''' </summary>
    Public Shared Function CountActiveQueueEntries(ShowID As Integer) As Integer
        If ShowID <= 0 Then Return 0

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT COUNT(*) FROM QueueEntries WHERE ShowID = $ShowID AND Status IN ('Waiting', 'Playing', 'Interrupted');"
                Command.Parameters.AddWithValue("$ShowID", ShowID)
                Return Convert.ToInt32(Command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Makes an existing Active show current again and resets its Playing entries to Interrupted,
    ''' with all changes in one transaction.
    ''' </summary>
    Public Shared Sub ResumeShow(ShowID As Integer)
        If ShowID <= 0 Then Throw New ArgumentException("The show ID is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    ' Runs before the show is checked below. If the show turns out not to be
                    ' active, the throw means the transaction is never committed and this step is
                    ' undone too.
                    CloseOtherActiveShows(Connection, Transaction, ShowID)

                    Dim ShowVenueID As Integer
                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Entries left Playing are marked Interrupted, so after a resume no entry
                        ' is still flagged as playing. Interrupted still counts as an active queue
                        ' entry.
                        Command.CommandText = "UPDATE QueueEntries SET Status = 'Interrupted' WHERE ShowID = $ShowID AND Status = 'Playing';"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.ExecuteNonQuery()
                    End Using

                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        Command.CommandText = "SELECT COALESCE(VenueID, 0) FROM Shows WHERE ShowID = $ShowID AND Status = 'Active';"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Dim VenueValue = Command.ExecuteScalar()
                        ' A show that is missing or no longer Active throws here, and no earlier
                        ' update in this method is committed.
                        If VenueValue Is Nothing OrElse VenueValue Is DBNull.Value Then Throw New InvalidOperationException("The selected show is no longer active.")
                        ShowVenueID = Convert.ToInt32(VenueValue)
                    End Using

                    Using Command = Connection.CreateCommand()
                        Command.Transaction = Transaction
                        ' Refreshing LastUpdated makes this show the first fallback choice in
                        ' GetRecoverableShowSummary.
                        Command.CommandText = "UPDATE Shows SET LastUpdated = CURRENT_TIMESTAMP WHERE ShowID = $ShowID;"
                        Command.Parameters.AddWithValue("$ShowID", ShowID)
                        Command.ExecuteNonQuery()
                    End Using

                    ' ActiveVenueID is taken from the show row rather than the caller, so it
                    ' always matches the resumed show's venue.
                    SaveSetting(Connection, Transaction, "ActiveShowID", ShowID.ToString())
                    SaveSetting(Connection, Transaction, "ActiveVenueID", ShowVenueID.ToString())
                    Transaction.Commit()
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Sub

    ' -----------------------------------------------------------------------
    ' Legacy singer CSV import
    ' -----------------------------------------------------------------------

    Public Shared Function LegacySingerCsvSingerTrackAlreadyExists(SingerID As Integer, TrackID As Integer) As Boolean
        ' Reports whether any PerformanceHistory row links this singer and track. Non-positive IDs
        ' return False without querying.
        If SingerID <= 0 OrElse TrackID <= 0 Then Return False

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT COUNT(*) FROM PerformanceHistory WHERE SingerID = $SingerID AND TrackID = $TrackID;"
                Command.Parameters.AddWithValue("$SingerID", SingerID)
                Command.Parameters.AddWithValue("$TrackID", TrackID)
                Return Convert.ToInt32(Command.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Always inserts a new singer, with no check against existing names, and links them to the
    ''' venue. No queue entry is created.
    ''' </summary>
    Public Shared Function CreateSingerForVenueWithoutQueue(VenueID As Integer, SingerName As String) As Integer
        Dim CleanName = If(SingerName, "").Trim()
        ' The venue is validated before the name, so when both are missing the venue message is
        ' the one shown.
        If VenueID <= 0 Then Throw New ArgumentException("The current venue is missing.")
        If String.IsNullOrWhiteSpace(CleanName) Then Throw New ArgumentException("The singer name is missing.")

        EnterDatabaseWriteGate("")
        Try
            Using Connection = GetConnection()
                Using Transaction = Connection.BeginTransaction()
                    Try
                        Dim NewSingerID As Integer = 0
                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            Command.CommandText = "INSERT INTO Singers (DisplayName, NormalisedDisplayName) VALUES ($DisplayName, $NormalisedDisplayName); SELECT last_insert_rowid();"
                            Command.Parameters.AddWithValue("$DisplayName", CleanName)
                            ' The normalised name is stored next to the display name so later
                            ' lookups can compare on the normalised form.
                            Command.Parameters.AddWithValue("$NormalisedDisplayName", NormaliseSingerName(CleanName))
                            NewSingerID = Convert.ToInt32(Command.ExecuteScalar())
                        End Using

                        Using Command = Connection.CreateCommand()
                            Command.Transaction = Transaction
                            ' The link starts with TimesUsed 0 and empty notes. OR IGNORE turns a
                            ' constraint conflict into a skipped insert instead of an error that
                            ' would roll back the new singer.
                            Command.CommandText = "INSERT OR IGNORE INTO SingerVenues (SingerID, VenueID, TimesUsed, Notes) VALUES ($SingerID, $VenueID, 0, '');"
                            Command.Parameters.AddWithValue("$SingerID", NewSingerID)
                            Command.Parameters.AddWithValue("$VenueID", VenueID)
                            Command.ExecuteNonQuery()
                        End Using

                        Transaction.Commit()
                        Return NewSingerID
                    Catch
                        ' Rollback errors are swallowed so the original exception is the one
                        ' rethrown.
                        Try : Transaction.Rollback() : Catch : End Try
                        Throw
                    End Try
                End Using
            End Using
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Finds playable tracks whose disc code matches the CSV's disc code, either as trimmed
    ''' case-insensitive raw text or as an equal normalised disc code. Blank input returns an empty
    ''' list.
    ''' </summary>
    Public Shared Function FindLegacySingerCsvTrackMatchesByDisc(DiscCode As String, Optional MaximumResults As Integer = 50) As List(Of LegacySingerCsvTrackMatchSummary)
        Dim Results As New List(Of LegacySingerCsvTrackMatchSummary)()
        Dim CleanDiscCode = If(DiscCode, "").Trim()
        If String.IsNullOrWhiteSpace(CleanDiscCode) Then Return Results

        If MaximumResults <= 0 Then MaximumResults = 50

        Dim NormalisedDiscCode = NormaliseLegacySingerCsvSearchText(CleanDiscCode)

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' Results are ordered by MediaType first, so tracks of one media type are grouped
                ' before artist and title. A NULL MediaType is reported as 'MP3G' but sorts by its
                ' raw NULL.
                Command.CommandText = "SELECT Tracks.TrackID, COALESCE(Tracks.DiscCode, '') AS DiscCode, COALESCE(Tracks.MediaType, 'MP3G') AS MediaType, COALESCE(Tracks.Artist, '') AS Artist, COALESCE(Tracks.Title, '') AS Title FROM Tracks WHERE Tracks.IsActive = 1 AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID AND TrackLocations.IsAvailable = 1) AND (UPPER(TRIM(Tracks.DiscCode)) = UPPER(TRIM($DiscCode)) OR Tracks.NormalisedDiscCode = $NormalisedDiscCode) ORDER BY Tracks.MediaType, Tracks.Artist COLLATE NOCASE, Tracks.Title COLLATE NOCASE, Tracks.DiscCode COLLATE NOCASE LIMIT $MaximumResults;"
                Command.Parameters.AddWithValue("$DiscCode", CleanDiscCode)
                Command.Parameters.AddWithValue("$NormalisedDiscCode", NormalisedDiscCode)
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)

                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        ' Each row is tagged with a match label so callers can tell which of the
                        ' three lookups produced it.
                        Results.Add(ReadLegacySingerCsvTrackMatchSummaryFromReader(Reader, "Disc match"))
                    End While
                End Using
            End Using
        End Using

        Return Results
    End Function

    ''' <summary>
    ''' The strictest lookup: the disc code must match either way used in the disc-only lookup, and
    ''' the artist and title must equal the stored normalised columns. All three inputs are
    ''' required.
    ''' </summary>
    Public Shared Function FindLegacySingerCsvTrackMatchesByDiscArtistTitle(DiscCode As String, ArtistName As String, TrackName As String, Optional MaximumResults As Integer = 50) As List(Of LegacySingerCsvTrackMatchSummary)
        Dim Results As New List(Of LegacySingerCsvTrackMatchSummary)()
        Dim CleanDiscCode = If(DiscCode, "").Trim()
        Dim CleanArtistName = If(ArtistName, "").Trim()
        Dim CleanTrackName = If(TrackName, "").Trim()
        If String.IsNullOrWhiteSpace(CleanDiscCode) OrElse String.IsNullOrWhiteSpace(CleanArtistName) OrElse String.IsNullOrWhiteSpace(CleanTrackName) Then Return Results

        If MaximumResults <= 0 Then MaximumResults = 50

        Dim NormalisedDiscCode = NormaliseLegacySingerCsvSearchText(CleanDiscCode)
        Dim NormalisedArtistName = NormaliseLegacySingerCsvSearchText(CleanArtistName)
        Dim NormalisedTrackName = NormaliseLegacySingerCsvSearchText(CleanTrackName)
        ' Values that are non-blank but normalise to empty also return no results, so an empty
        ' normalised key never acts as a filter.
        If String.IsNullOrWhiteSpace(NormalisedDiscCode) OrElse String.IsNullOrWhiteSpace(NormalisedArtistName) OrElse String.IsNullOrWhiteSpace(NormalisedTrackName) Then Return Results

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT Tracks.TrackID, COALESCE(Tracks.DiscCode, '') AS DiscCode, COALESCE(Tracks.MediaType, 'MP3G') AS MediaType, COALESCE(Tracks.Artist, '') AS Artist, COALESCE(Tracks.Title, '') AS Title FROM Tracks WHERE Tracks.IsActive = 1 AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID AND TrackLocations.IsAvailable = 1) AND (UPPER(TRIM(Tracks.DiscCode)) = UPPER(TRIM($DiscCode)) OR Tracks.NormalisedDiscCode = $NormalisedDiscCode) AND Tracks.NormalisedArtist = $NormalisedArtistName AND Tracks.NormalisedTitle = $NormalisedTrackName ORDER BY Tracks.MediaType, Tracks.Artist COLLATE NOCASE, Tracks.Title COLLATE NOCASE, Tracks.DiscCode COLLATE NOCASE LIMIT $MaximumResults;"
                Command.Parameters.AddWithValue("$DiscCode", CleanDiscCode)
                Command.Parameters.AddWithValue("$NormalisedDiscCode", NormalisedDiscCode)
                Command.Parameters.AddWithValue("$NormalisedArtistName", NormalisedArtistName)
                Command.Parameters.AddWithValue("$NormalisedTrackName", NormalisedTrackName)
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)

                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        Results.Add(ReadLegacySingerCsvTrackMatchSummaryFromReader(Reader, "Disc + artist/title match"))
                    End While
                End Using
            End Using
        End Using

        Return Results
    End Function

    ''' <summary>
    ''' A looser lookup used for suggestions. It needs an artist or a title, filters on the ones
    ''' given, and uses the disc code only to move matching discs to the top.
    ''' </summary>
    Public Shared Function FindLegacySingerCsvTrackSuggestions(ArtistName As String, TrackName As String, DiscCode As String, Optional MaximumResults As Integer = 50) As List(Of LegacySingerCsvTrackMatchSummary)
        Dim Results As New List(Of LegacySingerCsvTrackMatchSummary)()
        Dim CleanArtistName = If(ArtistName, "").Trim()
        Dim CleanTrackName = If(TrackName, "").Trim()
        Dim CleanDiscCode = If(DiscCode, "").Trim()
        ' Only when both artist and title are blank does this return early. A blank disc code
        ' alone is allowed, because it only affects ordering.
        If String.IsNullOrWhiteSpace(CleanArtistName) AndAlso String.IsNullOrWhiteSpace(CleanTrackName) Then Return Results

        If MaximumResults <= 0 Then MaximumResults = 50

        Dim NormalisedArtistName = NormaliseLegacySingerCsvSearchText(CleanArtistName)
        Dim NormalisedTrackName = NormaliseLegacySingerCsvSearchText(CleanTrackName)
        Dim NormalisedDiscCode = NormaliseLegacySingerCsvSearchText(CleanDiscCode)

        Using Connection = GetConnection()
            Using Command = Connection.CreateCommand()
                ' Each filter passes when its normalised value is empty, so a missing artist or
                ' title drops that filter. Otherwise a track matches on equal normalised text or
                ' on the upper-cased raw column containing the input. Example: artist "Queen",
                ' blank title, disc "SF001" lists every playable track whose artist matches Queen,
                ' with tracks whose normalised disc code equals the normalised "SF001" first.
                Command.CommandText = "SELECT Tracks.TrackID, COALESCE(Tracks.DiscCode, '') AS DiscCode, COALESCE(Tracks.MediaType, 'MP3G') AS MediaType, COALESCE(Tracks.Artist, '') AS Artist, COALESCE(Tracks.Title, '') AS Title FROM Tracks WHERE Tracks.IsActive = 1 AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID AND TrackLocations.IsAvailable = 1) AND ($NormalisedArtist = '' OR Tracks.NormalisedArtist = $NormalisedArtist OR UPPER(Tracks.Artist) LIKE $ArtistLike) AND ($NormalisedTitle = '' OR Tracks.NormalisedTitle = $NormalisedTitle OR UPPER(Tracks.Title) LIKE $TitleLike) ORDER BY CASE WHEN $NormalisedDiscCode <> '' AND Tracks.NormalisedDiscCode = $NormalisedDiscCode THEN 0 ELSE 1 END, Tracks.Artist COLLATE NOCASE, Tracks.Title COLLATE NOCASE, Tracks.MediaType, Tracks.DiscCode COLLATE NOCASE LIMIT $MaximumResults;"
                Command.Parameters.AddWithValue("$NormalisedArtist", NormalisedArtistName)
                Command.Parameters.AddWithValue("$NormalisedTitle", NormalisedTrackName)
                Command.Parameters.AddWithValue("$NormalisedDiscCode", NormalisedDiscCode)
                ' Both sides of the LIKE are upper-cased, with the input made upper-case here and
                ' the column by UPPER in SQL, so these contains matches ignore case for ASCII
                ' letters.
                Command.Parameters.AddWithValue("$ArtistLike", "%" & ToAsciiUpper(CleanArtistName) & "%")
                Command.Parameters.AddWithValue("$TitleLike", "%" & ToAsciiUpper(CleanTrackName) & "%")
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)

                Using Reader = Command.ExecuteReader()
                    While Reader.Read()
                        Results.Add(ReadLegacySingerCsvTrackMatchSummaryFromReader(Reader, "Artist/title suggestion"))
                    End While
                End Using
            End Using
        End Using

        Return Results
    End Function

End Class

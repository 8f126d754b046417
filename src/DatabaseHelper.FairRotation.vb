' Orders a queue of waiting work items so that singers take turns, and serves several library and
' history queries against the SQLite database. BuildFairRotationWaitingOrder splits the movable
' items into one queue per singer, replays the protected items to set up its running clock and
' per-singer counts, then repeatedly takes the lowest-scoring front item, scored by
' CalculateFairRotationScore. ImproveFairRotationTail reorders a finished list in place to break
' up back-to-back runs by one singer near the end, and asks
' FairRotationMoveWouldReverseSingerOrder whether each move is allowed. The remaining methods each
' open their own connection, run one parameterized query and map the rows into result objects or a
' text report.
Imports Microsoft.Data.Sqlite
Imports System.Text

Partial Public Class DatabaseHelper

    ''' <summary>
    ''' Returns the movable items in their new order; protected items only seed the state and are
    ''' not returned. Items are taken only from the front of each singer's queue, so each singer's
    ''' own songs keep their original relative order. A null or empty movable list returns an empty
    ''' list.
    ''' </summary>
    Private Shared Function BuildFairRotationWaitingOrder(MovableItems As List(Of FairRotationWorkItem),
                                                         ProtectedItems As List(Of FairRotationWorkItem),
                                                         PerformanceCounts As Dictionary(Of String, Integer)) As List(Of FairRotationWorkItem)
        Dim OrderedItems As New List(Of FairRotationWorkItem)()
        If MovableItems Is Nothing OrElse MovableItems.Count = 0 Then Return OrderedItems

        ' Singer keys compare case-insensitively. SingerOrder keeps the order in which each singer
        ' first appears, which fixes the order candidates are compared in.
        Dim RemainingBySinger As New Dictionary(Of String, Queue(Of FairRotationWorkItem))(StringComparer.OrdinalIgnoreCase)
        Dim SingerOrder As New List(Of String)()

        For Index As Integer = 0 To MovableItems.Count - 1
            Dim Item As FairRotationWorkItem = MovableItems(Index)
            If Not RemainingBySinger.ContainsKey(Item.SingerKey) Then
                RemainingBySinger.Add(Item.SingerKey, New Queue(Of FairRotationWorkItem)())
                SingerOrder.Add(Item.SingerKey)
            End If
            RemainingBySinger(Item.SingerKey).Enqueue(Item)
        Next

        ' EstimatedSeconds is a projected clock of when the next item would start. The two
        ' dictionaries record each singer's last projected start and how many items that singer
        ' has been given. Both are always updated together.
        Dim LastPlacedStartSeconds As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim PlacedInThisRotation As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim EstimatedSeconds As Integer = 0
        Dim LastSingerKey As String = ""

        ' Protected items go before the movable ones, so they advance the clock and the counts
        ' first. Their singers then count as already placed and recently started. Null entries are
        ' skipped.
        If ProtectedItems IsNot Nothing Then
            For Each ProtectedItem In ProtectedItems
                If ProtectedItem Is Nothing Then Continue For
                LastPlacedStartSeconds(ProtectedItem.SingerKey) = EstimatedSeconds
                If Not PlacedInThisRotation.ContainsKey(ProtectedItem.SingerKey) Then
                    PlacedInThisRotation(ProtectedItem.SingerKey) = 0
                End If
                PlacedInThisRotation(ProtectedItem.SingerKey) += 1
                LastSingerKey = ProtectedItem.SingerKey
                ' Each item takes at least 60 seconds of the clock. For example, protected items
                ' estimated at 30 and 240 seconds move the clock to 60 and then to 300.
                EstimatedSeconds += Math.Max(60, ProtectedItem.EstimatedSeconds)
            Next
        End If

        ' Each pass places exactly one item, so the loop ends once every queue is empty, or
        ' earlier if the guard below finds no candidate.
        Do While RemainingBySinger.Any(Function(CurrentPair) CurrentPair.Value.Count > 0)
            Dim AvailableSingers As New List(Of String)()
            For Each SingerKey In SingerOrder
                If RemainingBySinger.ContainsKey(SingerKey) AndAlso RemainingBySinger(SingerKey).Count > 0 Then
                    AvailableSingers.Add(SingerKey)
                End If
            Next

            ' The placement counts are never reset inside this method. A singer who has been
            ' placed once, including through a protected item, therefore stays out of the unused
            ' set for the rest of the build.
            Dim UnusedSingers As New List(Of String)()
            For Each SingerKey In AvailableSingers
                If Not PlacedInThisRotation.ContainsKey(SingerKey) OrElse PlacedInThisRotation(SingerKey) = 0 Then
                    UnusedSingers.Add(SingerKey)
                End If
            Next

            ' While any waiting singer has no placement yet, only those singers compete. Everyone
            ' with items gets a first turn before anyone gets a second.
            Dim SingersToCompare As List(Of String)
            If UnusedSingers.Count > 0 Then
                SingersToCompare = UnusedSingers
            Else
                SingersToCompare = AvailableSingers
            End If

            Dim BestSinger As String = ""
            Dim BestWorkItem As FairRotationWorkItem = Nothing
            ' BestScore starts at Double.MaxValue, so the first finite score always becomes the
            ' best.
            Dim BestScore As Double = Double.MaxValue

            For Each SingerKey In SingersToCompare
                If Not RemainingBySinger.ContainsKey(SingerKey) OrElse RemainingBySinger(SingerKey).Count = 0 Then Continue For
                Dim CandidateItem As FairRotationWorkItem = RemainingBySinger(SingerKey).Peek()
                Dim Score As Double = CalculateFairRotationScore(CandidateItem, LastSingerKey, EstimatedSeconds, LastPlacedStartSeconds, PlacedInThisRotation, PerformanceCounts, RemainingBySinger)
                If Score < BestScore Then
                    BestScore = Score
                    BestSinger = SingerKey
                    BestWorkItem = CandidateItem
                ElseIf Math.Abs(Score - BestScore) < 0.0001 AndAlso BestWorkItem IsNot Nothing AndAlso CandidateItem.OriginalIndex < BestWorkItem.OriginalIndex Then
                    BestSinger = SingerKey
                    BestWorkItem = CandidateItem
                End If
            Next

            If BestWorkItem Is Nothing OrElse String.IsNullOrWhiteSpace(BestSinger) Then Exit Do

            ' The dequeued item is the one peeked during scoring. Its start is recorded at the
            ' current clock value before the clock moves past its duration.
            Dim SelectedWorkItem As FairRotationWorkItem = RemainingBySinger(BestSinger).Dequeue()
            OrderedItems.Add(SelectedWorkItem)
            LastPlacedStartSeconds(BestSinger) = EstimatedSeconds
            If Not PlacedInThisRotation.ContainsKey(BestSinger) Then
                PlacedInThisRotation(BestSinger) = 0
            End If
            PlacedInThisRotation(BestSinger) += 1
            LastSingerKey = BestSinger
            EstimatedSeconds += Math.Max(60, SelectedWorkItem.EstimatedSeconds)
        Loop

        Return OrderedItems
    End Function
    ''' <summary>
    ''' Returns a cost, and lower is better. A flat 100000 makes repeating the previous singer lose
    ''' unless no one else is waiting or the other terms are far higher. Each past performance adds
    ''' 900. For example, a singer with 2 performances, placed once already, last started 200
    ''' seconds ago, with 4 singers waiting, at OriginalIndex 5, scores 1800 + 1800 + 350 + 0.05 =
    ''' 3950.05.
    ''' </summary>
    Private Shared Function CalculateFairRotationScore(CandidateItem As FairRotationWorkItem,
                                                    LastSingerKey As String,
                                                    CurrentEstimatedSeconds As Integer,
                                                    LastPlacedStartSeconds As Dictionary(Of String, Integer),
                                                    PlacedInThisRotation As Dictionary(Of String, Integer),
                                                    PerformanceCounts As Dictionary(Of String, Integer),
                                                    RemainingBySinger As Dictionary(Of String, Queue(Of FairRotationWorkItem))) As Double
        Dim Score As Double = 0

        If String.Equals(CandidateItem.SingerKey, LastSingerKey, StringComparison.OrdinalIgnoreCase) Then Score += 100000

        Dim PerformanceCount As Integer = 0
        If PerformanceCounts IsNot Nothing AndAlso PerformanceCounts.ContainsKey(CandidateItem.SingerKey) Then PerformanceCount = PerformanceCounts(CandidateItem.SingerKey)
        Score += PerformanceCount * 900

        Dim CurrentRotationCount As Integer = 0
        If PlacedInThisRotation IsNot Nothing AndAlso PlacedInThisRotation.ContainsKey(CandidateItem.SingerKey) Then
            CurrentRotationCount = PlacedInThisRotation(CandidateItem.SingerKey)
        End If

        ' A singer with no placement gets a 2500 bonus. Every earlier placement adds 1800 instead.
        If CurrentRotationCount = 0 Then
            Score -= 2500
        Else
            Score += CurrentRotationCount * 1800
        End If

        ' The two dictionaries are filled together, so a singer with no recorded start also has no
        ' placement. Such a singer gets the 800 bonus here on top of the 2500, 3300 in all.
        If LastPlacedStartSeconds IsNot Nothing AndAlso LastPlacedStartSeconds.ContainsKey(CandidateItem.SingerKey) Then
            Dim SecondsSinceLastStart As Integer = CurrentEstimatedSeconds - LastPlacedStartSeconds(CandidateItem.SingerKey)
            ' The waiting count includes the candidate's own singer whenever that singer still has
            ' items queued.
            Dim WaitingSingerCount As Integer = 0
            If RemainingBySinger IsNot Nothing Then
                For Each CurrentPair In RemainingBySinger
                    If CurrentPair.Value IsNot Nothing AndAlso CurrentPair.Value.Count > 0 Then WaitingSingerCount += 1
                Next
            End If
            ' The target gap is 300 seconds for each other waiting singer, clamped between 300 and
            ' 2100. For example, 4 waiting gives 900, 1 waiting gives 300, and 9 waiting gives
            ' 2400, which is cut to 2100.
            Dim TargetGapSeconds As Integer = Math.Max(300, Math.Min(2100, Math.Max(1, WaitingSingerCount - 1) * 300))
            If SecondsSinceLastStart < TargetGapSeconds Then
                ' Adds half a point for each second the singer falls short of the target gap. A
                ' singer who started 200 seconds ago against a 900-second target adds 350.
                Score += (TargetGapSeconds - SecondsSinceLastStart) / 2.0
            End If
        Else
            Score -= 800
        End If

        ' Adds 0.01 per original position, which nudges otherwise equal candidates toward the item
        ' that came earlier.
        Score += CandidateItem.OriginalIndex * 0.01
        Return Score
    End Function
    ''' <summary>
    ''' Works on the list in place. Each pass finds the run of two or more same-singer items closest
    ''' to the end. It then looks backward for the nearest item by another singer that can move
    ''' forward without passing one of its own singer's later items, and places that item right
    ''' after the run's first entry. For example, A B C C becomes A C B C. Lists of fewer than 4
    ''' items are left alone.
    ''' </summary>
    Private Shared Sub ImproveFairRotationTail(OrderedItems As List(Of FairRotationWorkItem))
        If OrderedItems Is Nothing OrElse OrderedItems.Count < 4 Then Return

        Dim Changed As Boolean = True
        Dim Passes As Integer = 0

        ' Passes are capped at twice the item count, so the loop ends even when moves keep
        ' creating new runs.
        Do While Changed AndAlso Passes < OrderedItems.Count * 2
            Changed = False
            Passes += 1

            Dim RunStart As Integer = -1
            Dim RunEnd As Integer = -1
            Dim Index As Integer = OrderedItems.Count - 1

            ' Scans from the end one run at a time. Start walks back to the first item of the run
            ' that ends at Index, and Index then jumps to just before that run.
            Do While Index > 0
                Dim CurrentSingerKey As String = OrderedItems(Index).SingerKey
                Dim Start As Integer = Index

                Do While Start > 0 AndAlso String.Equals(OrderedItems(Start - 1).SingerKey, CurrentSingerKey, StringComparison.OrdinalIgnoreCase)
                    Start -= 1
                Loop

                ' Only the run nearest the end is handled in a pass, and later passes pick up any
                ' earlier runs.
                If (Index - Start + 1) >= 2 Then
                    RunStart = Start
                    RunEnd = Index
                    Exit Do
                End If

                Index = Start - 1
            Loop

            If RunStart < 0 OrElse RunEnd < 0 Then Exit Do

            Dim RunSingerKey As String = OrderedItems(RunStart).SingerKey
            Dim IntruderIndex As Integer = -1

            For SearchIndex As Integer = RunStart - 1 To 0 Step -1
                Dim Candidate As FairRotationWorkItem = OrderedItems(SearchIndex)
                If String.Equals(Candidate.SingerKey, RunSingerKey, StringComparison.OrdinalIgnoreCase) Then Continue For
                ' The candidate would jump over positions SearchIndex+1 to RunStart-1. If its
                ' singer appears there, moving it would put that singer's later item ahead of the
                ' earlier one.
                If FairRotationMoveWouldReverseSingerOrder(OrderedItems, SearchIndex + 1, RunStart - 1, Candidate.SingerKey) Then Continue For

                IntruderIndex = SearchIndex
                Exit For
            Next

            If IntruderIndex < 0 Then Exit Do

            ' Removing the intruder from a lower index shifts the run left by one. The anchor item
            ' is therefore held and found again with IndexOf instead of reusing RunStart.
            Dim RunAnchor As FairRotationWorkItem = OrderedItems(RunStart)
            Dim Intruder As FairRotationWorkItem = OrderedItems(IntruderIndex)
            OrderedItems.RemoveAt(IntruderIndex)

            Dim AnchorIndex As Integer = OrderedItems.IndexOf(RunAnchor)
            If AnchorIndex < 0 Then Exit Do
            OrderedItems.Insert(AnchorIndex + 1, Intruder)
            Changed = True
        Loop
    End Sub
    ''' <summary>
    ''' Reports whether SingerKey occurs within the inclusive index range after it is clamped to the
    ''' list. A null list or a blank key returns True, which blocks the move. An empty range returns
    ''' False.
    ''' </summary>
    Private Shared Function FairRotationMoveWouldReverseSingerOrder(OrderedItems As List(Of FairRotationWorkItem),
                                                                  StartIndex As Integer,
                                                                  EndIndex As Integer,
                                                                  SingerKey As String) As Boolean
        If OrderedItems Is Nothing OrElse String.IsNullOrWhiteSpace(SingerKey) Then Return True
        StartIndex = Math.Max(0, StartIndex)
        EndIndex = Math.Min(OrderedItems.Count - 1, EndIndex)
        If StartIndex > EndIndex Then Return False

        For Index As Integer = StartIndex To EndIndex
            If String.Equals(OrderedItems(Index).SingerKey, SingerKey, StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False
    End Function
    ''' <summary>
    ''' The name is trimmed and upper-cased and SingerID is ignored. For example, " Ann " becomes
    ''' "NAME:ANN", and a null name becomes "NAME:".
    ''' </summary>
    Private Shared Function GetFairRotationSingerKey(SingerID As Integer, SingerName As String) As String
        'Public fairness is based on the singer who will actually receive
        'the performance credit. Two singers may share a first name, so
        'this key must never fall back to SingerID alone.
        Return "NAME:" & If(SingerName, "").Trim().ToUpperInvariant()
    End Function


    ''' <summary>
    ''' Returns 0 when the library key is blank or no folder row matches. A blank relative path is
    ''' looked up as "." before querying.
    ''' </summary>
    Public Shared Function GetRegisteredLibraryFolderID(LibraryKey As String, RelativeFolderPath As String) As Integer
        If String.IsNullOrWhiteSpace(LibraryKey) Then Return 0
        If String.IsNullOrWhiteSpace(RelativeFolderPath) Then RelativeFolderPath = "."
        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT LibraryFolders.LibraryFolderID FROM LibraryFolders INNER JOIN Libraries ON Libraries.LibraryID = LibraryFolders.LibraryID WHERE Libraries.LibraryKey = $LibraryKey AND LibraryFolders.RelativeFolderPath = $RelativeFolderPath LIMIT 1;"
                Command.Parameters.AddWithValue("$LibraryKey", LibraryKey)
                Command.Parameters.AddWithValue("$RelativeFolderPath", RelativeFolderPath)
                Dim Result As Object = Command.ExecuteScalar()
                If Result Is Nothing OrElse Result Is DBNull.Value Then Return 0
                Return Convert.ToInt32(Result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The returned summary always carries the requested key. LibraryFound stays False when the key
    ''' is blank or no library row exists. LastScannedUtc keeps its default when the column is NULL.
    ''' </summary>
    Public Shared Function GetStoredLibrarySummary(LibraryKey As String) As StoredLibrarySummary
        Dim Summary As New StoredLibrarySummary() With {
            .LibraryKey = LibraryKey
        }

        If String.IsNullOrWhiteSpace(LibraryKey) Then Return Summary

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT ExpectedTrackCount, ExpectedFingerprint, LastScanned FROM Libraries WHERE LibraryKey = $LibraryKey;"
                Command.Parameters.AddWithValue("$LibraryKey", LibraryKey)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    If Reader.Read() Then
                        Summary.LibraryFound = True
                        Summary.ExpectedTrackCount = Reader.GetInt32(0)
                        Summary.ExpectedFingerprint = Reader.GetString(1)
                        If Not Reader.IsDBNull(2) Then
                            Summary.LastScannedUtc = Reader.GetString(2)
                        End If
                    End If
                End Using
            End Using
        End Using

        Return Summary
    End Function

    ''' <summary>
    ''' Lists only tracks with more than one available location, and shows only their available
    ''' locations. Every row of one track shares its artist, title and disc code, and TrackID
    ''' follows those in the sort. So a track's rows arrive together and a change of TrackID starts
    ''' a new group.
    ''' </summary>
    Public Shared Function GetMergedTrackAuditReport() As String
        Dim Report As New StringBuilder()

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT Tracks.TrackID, Tracks.DiscCode, Tracks.Artist, Tracks.Title, Tracks.OriginalFilename, TrackLocations.RelativeMp3Path, TrackLocations.Mp3FileSize, TrackLocations.CdgFileSize FROM Tracks INNER JOIN TrackLocations ON TrackLocations.TrackID = Tracks.TrackID WHERE TrackLocations.IsAvailable = 1 AND Tracks.TrackID IN (SELECT TrackID FROM TrackLocations WHERE IsAvailable = 1 GROUP BY TrackID HAVING COUNT(*) > 1) ORDER BY Tracks.Artist, Tracks.Title, Tracks.DiscCode, Tracks.TrackID, TrackLocations.RelativeMp3Path;"
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Dim CurrentTrackID As Integer = -1
                    Dim LogicalRecords As Integer = 0
                    Dim PhysicalLocations As Integer = 0

                    Do While Reader.Read()
                        Dim TrackID As Integer = Reader.GetInt32(0)
                        If TrackID <> CurrentTrackID Then
                            ' Puts a blank line between groups, but not before the first one.
                            If CurrentTrackID <> -1 Then Report.AppendLine()
                            LogicalRecords += 1
                            Report.AppendLine("============================================================")
                            Report.AppendLine("TrackID: " & TrackID.ToString())
                            Report.AppendLine("Disc code: " & Reader.GetString(1))
                            Report.AppendLine("Artist: " & Reader.GetString(2))
                            Report.AppendLine("Title: " & Reader.GetString(3))
                            Report.AppendLine("Original filename: " & Reader.GetString(4))
                            Report.AppendLine("Locations:")
                            CurrentTrackID = TrackID
                        End If

                        PhysicalLocations += 1
                        Report.AppendLine("  " & Reader.GetString(5))
                        Report.AppendLine("    MP3 bytes: " & Reader.GetInt64(6).ToString("N0") & " | CDG bytes: " & Reader.GetInt64(7).ToString("N0"))
                    Loop

                    ' The heading is inserted at the front because both counts are known only
                    ' after every row has been read. With no matching rows the report is just the
                    ' heading with zero counts.
                    Report.Insert(0, "KaraPlayer merged-track audit" & Environment.NewLine & Environment.NewLine &
                                  "Logical records with more than one available location: " & LogicalRecords.ToString() & Environment.NewLine &
                                  "Physical locations listed in those groups: " & PhysicalLocations.ToString() & Environment.NewLine & Environment.NewLine)
                End Using
            End Using
        End Using

        Return Report.ToString()
    End Function

    ''' <summary>
    ''' Returns an empty list without querying when either ID is zero or negative. Rows come newest
    ''' first by the PerformedDate text, then by HistoryID. The COALESCE defaults keep the typed
    ''' getters away from NULL, and the LEFT JOIN keeps entries that have no matching show.
    ''' </summary>
    Public Shared Function GetSingerTrackPerformanceHistory(SingerID As Integer, TrackID As Integer) As List(Of SingerTrackPerformanceHistorySummary)

        Dim Results As New List(Of SingerTrackPerformanceHistorySummary)()
        If SingerID <= 0 OrElse TrackID <= 0 Then Return Results

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT PerformanceHistory.HistoryID, COALESCE(PerformanceHistory.PerformedDate, '') AS PerformedDate, COALESCE(PerformanceHistory.ShowID, 0) AS ShowID, COALESCE(Shows.Venue, '') AS VenueName, COALESCE(PerformanceHistory.KeyChange, 0) AS KeyChange, COALESCE(PerformanceHistory.TempoChange, 0) AS TempoChange FROM PerformanceHistory LEFT JOIN Shows ON Shows.ShowID = PerformanceHistory.ShowID WHERE PerformanceHistory.SingerID = $SingerID AND PerformanceHistory.TrackID = $TrackID ORDER BY COALESCE(PerformanceHistory.PerformedDate, '') DESC, PerformanceHistory.HistoryID DESC;"
                Command.Parameters.AddWithValue("$SingerID", SingerID)
                Command.Parameters.AddWithValue("$TrackID", TrackID)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Do While Reader.Read()
                        Results.Add(New SingerTrackPerformanceHistorySummary() With {.HistoryID = Reader.GetInt32(0), .PerformedDate = Reader.GetString(1), .ShowID = Reader.GetInt32(2), .VenueName = Reader.GetString(3), .KeyChange = Reader.GetInt32(4), .TempoChange = Reader.GetInt32(5)})
                    Loop
                End Using
            End Using
        End Using

        Return Results
    End Function
    ''' <summary>
    ''' Shifts only the letters a to z down by 32 to their capitals. Every other character, accented
    ''' letters included, passes through unchanged.
    ''' </summary>
    Private Shared Function ToAsciiUpper(Value As String) As String
        Dim Buffer() As Char = Value.ToCharArray()
        For Index As Integer = 0 To Buffer.Length - 1
            If Buffer(Index) >= "a"c AndAlso Buffer(Index) <= "z"c Then Buffer(Index) = ChrW(AscW(Buffer(Index)) - 32)
        Next
        Return New String(Buffer)
    End Function
    ''' <summary>
    ''' Returns only active tracks with at least one available location. Each space-separated term
    ''' must match at least one of disc code, artist, title, track media type, or any available
    ''' location's media type. For example, "abba 01" binds "%ABBA%" and "%01%", and both must
    ''' match. A limit of zero or less becomes 200.
    ''' </summary>
    Public Shared Function SearchAvailableTracks(SearchText As String, MaximumResults As Integer) As List(Of TrackSearchResult)
        Dim Results As New List(Of TrackSearchResult)()
        If String.IsNullOrWhiteSpace(SearchText) Then Return Results
        If MaximumResults <= 0 Then MaximumResults = 200

        ' Terms are upper-cased here, ASCII letters only, because the columns are compared through UPPER.
        Dim SearchTerms() As String = ToAsciiUpper(SearchText.Trim()).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If SearchTerms.Length = 0 Then Return Results

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Dim SQL As New StringBuilder()
                SQL.AppendLine("SELECT ")
                SQL.AppendLine("Tracks.TrackID, ")
                SQL.AppendLine("Tracks.DiscCode, ")
                ' The reported media type is 'Zip' if any available location is a zip type.
                ' Otherwise it is 'MP4' if the track or an available location is MP4, and
                ' otherwise it is the track's own type, defaulting to 'MP3G'.
                SQL.AppendLine("CASE ")
                SQL.AppendLine("WHEN EXISTS (")
                SQL.AppendLine("    SELECT 1 ")
                SQL.AppendLine("    FROM TrackLocations ZipLocations ")
                SQL.AppendLine("    WHERE ZipLocations.TrackID = Tracks.TrackID ")
                SQL.AppendLine("    AND ZipLocations.IsAvailable = 1 ")
                SQL.AppendLine("    AND UPPER(COALESCE(ZipLocations.MediaType, '')) IN ('ZIP', 'ZIPMP3G')")
                SQL.AppendLine(") THEN 'Zip' ")
                SQL.AppendLine("WHEN UPPER(COALESCE(Tracks.MediaType, '')) = 'MP4' ")
                SQL.AppendLine("OR EXISTS (")
                SQL.AppendLine("    SELECT 1 ")
                SQL.AppendLine("    FROM TrackLocations Mp4Locations ")
                SQL.AppendLine("    WHERE Mp4Locations.TrackID = Tracks.TrackID ")
                SQL.AppendLine("    AND Mp4Locations.IsAvailable = 1 ")
                SQL.AppendLine("    AND UPPER(COALESCE(Mp4Locations.MediaType, '')) = 'MP4'")
                SQL.AppendLine(") THEN 'MP4' ")
                SQL.AppendLine("ELSE COALESCE(Tracks.MediaType, 'MP3G') ")
                SQL.AppendLine("END AS MediaType, ")
                SQL.AppendLine("Tracks.Artist, ")
                SQL.AppendLine("Tracks.Title ")
                SQL.AppendLine("FROM Tracks ")
                SQL.AppendLine("WHERE Tracks.IsActive = 1 ")
                SQL.AppendLine("AND EXISTS (")
                SQL.AppendLine("    SELECT 1 ")
                SQL.AppendLine("    FROM TrackLocations ")
                SQL.AppendLine("    WHERE TrackLocations.TrackID = Tracks.TrackID ")
                SQL.AppendLine("    AND TrackLocations.IsAvailable = 1")
                SQL.AppendLine(") ")

                ' Each term gets its own numbered parameter, used five times within its clause.
                ' Only the parameter name enters the SQL text, and the term itself is bound as a
                ' value.
                For Index As Integer = 0 To SearchTerms.Length - 1
                    Dim ParameterName As String = "$SearchTerm" & Index.ToString()
                    SQL.AppendLine("AND (" &
                        "UPPER(Tracks.DiscCode) LIKE " & ParameterName & " OR " &
                        "UPPER(Tracks.Artist) LIKE " & ParameterName & " OR " &
                        "UPPER(Tracks.Title) LIKE " & ParameterName & " OR " &
                        "UPPER(COALESCE(Tracks.MediaType, 'MP3G')) LIKE " & ParameterName & " OR " &
                        "EXISTS (SELECT 1 FROM TrackLocations SearchLocations WHERE SearchLocations.TrackID = Tracks.TrackID AND SearchLocations.IsAvailable = 1 AND UPPER(COALESCE(SearchLocations.MediaType, '')) LIKE " & ParameterName & ")" &
                        ") ")
                    ' The term is wrapped in % for a contains match. Any % or _ in the user's text
                    ' still acts as a LIKE wildcard.
                    Command.Parameters.AddWithValue(ParameterName, "%" & SearchTerms(Index) & "%")
                Next

                SQL.AppendLine("ORDER BY ")
                SQL.AppendLine("Tracks.Artist COLLATE NOCASE, ")
                SQL.AppendLine("Tracks.Title COLLATE NOCASE, ")
                SQL.AppendLine("Tracks.DiscCode COLLATE NOCASE, ")
                ' This sort key refers to the computed MediaType alias from the select list, not
                ' to the column on Tracks.
                SQL.AppendLine("MediaType COLLATE NOCASE ")
                SQL.AppendLine("LIMIT $MaximumResults;")

                Command.CommandText = SQL.ToString()
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)

                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Do While Reader.Read()
                        Results.Add(New TrackSearchResult() With {
                            .TrackID = Reader.GetInt32(0),
                            .DiscCode = Reader.GetString(1),
                            .MediaType = Reader.GetString(2),
                            .Artist = Reader.GetString(3),
                            .Title = Reader.GetString(4)
                        })
                    Loop
                End Using
            End Using
        End Using

        Return Results
    End Function


End Class

' Runs the track-lookup queries against the SQLite catalogue: a paged keyword search with a choice
' of sort order, a random pick, a ranked fuzzy match for online song requests, a list of the
' available locations for one track, and a text report that counts matches at each filter stage.
' Each public method opens its own connection from GetConnection, builds its SQL with search terms
' bound as parameters, and maps rows into TrackSearchResult or AvailableTrackLocation objects by
' column position. Because of that, the SELECT column order and the reader indexes must stay in
' step. The paged, random and online-request searches only return active tracks that have at least
' one available TrackLocations row. The online-request path narrows candidates in SQL, then
' normalises, tokenises and scores them in memory before sorting and trimming the list.
Imports Microsoft.Data.Sqlite
Imports System.IO

Partial Public Class DatabaseHelper

    ' DatabaseHelper partial class 9

    Public Shared Function SearchAvailableTracksPage(SearchText As String, SortColumnName As String, SortAscending As Boolean, MaximumResults As Integer, ResultOffset As Integer) As List(Of TrackSearchResult)
        ' Blank or whitespace-only search text returns an empty list without touching the
        ' database, so an empty search box never lists the whole catalogue.
        Dim results As New List(Of TrackSearchResult)
        If String.IsNullOrWhiteSpace(SearchText) Then
            Return results
        End If
        ' A zero or negative page size falls back to 250 rows, and a negative offset is clamped to
        ' 0, so LIMIT and OFFSET always get usable values.
        If MaximumResults <= 0 Then
            MaximumResults = 250
        End If
        If ResultOffset < 0 Then
            ResultOffset = 0
        End If
        ' Words are split on spaces, with runs of spaces dropped, and each word becomes its own
        ' AND condition below. For example, "abba gold" gives ABBA and GOLD, and both must match
        ' somewhere on the track.
        Dim SearchWords As String() = ToAsciiUpper(SearchText.Trim()).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If SearchWords.Length = 0 Then
            Return results
        End If
        ' Only ASC or DESC and fixed column lists are ever spliced into the SQL; the caller's
        ' column name just picks one of these strings. Every list ends with TrackID so rows that
        ' tie on text keep a stable order across pages.
        Dim SortDirection As String = If(SortAscending, "ASC", "DESC")
        Dim SortExpression As String
        ' A null, unknown or empty column name falls through to the Artist-first ordering.
        Select Case (If(SortColumnName, "")).Trim().ToUpperInvariant()
            Case "DISCCODE"
                SortExpression = "Tracks.DiscCode COLLATE NOCASE " & SortDirection & ", Tracks.Artist COLLATE NOCASE " & SortDirection & ", Tracks.Title COLLATE NOCASE " & SortDirection & ", MediaType COLLATE NOCASE " & SortDirection & ", Tracks.TrackID " & SortDirection
            Case "MEDIATYPEFORPRESENTER"
                SortExpression = "MediaType COLLATE NOCASE " & SortDirection & ", Tracks.Artist COLLATE NOCASE " & SortDirection & ", Tracks.Title COLLATE NOCASE " & SortDirection & ", Tracks.DiscCode COLLATE NOCASE " & SortDirection & ", Tracks.TrackID " & SortDirection
            Case "LENGTHFORPRESENTER"
                ' The leading CASE is always ASC, so tracks with no known duration (0) stay at the
                ' end whichever direction is chosen. Only the tracks that have a length get
                ' reversed.
                SortExpression = "CASE WHEN DurationSeconds > 0 THEN 0 ELSE 1 END ASC, DurationSeconds " & SortDirection & ", Tracks.Artist COLLATE NOCASE " & SortDirection & ", Tracks.Title COLLATE NOCASE " & SortDirection & ", Tracks.DiscCode COLLATE NOCASE " & SortDirection & ", MediaType COLLATE NOCASE " & SortDirection & ", Tracks.TrackID " & SortDirection
            Case "TITLE"
                SortExpression = "Tracks.Title COLLATE NOCASE " & SortDirection & ", Tracks.Artist COLLATE NOCASE " & SortDirection & ", Tracks.DiscCode COLLATE NOCASE " & SortDirection & ", MediaType COLLATE NOCASE " & SortDirection & ", Tracks.TrackID " & SortDirection
            Case Else
                SortExpression = "Tracks.Artist COLLATE NOCASE " & SortDirection & ", Tracks.Title COLLATE NOCASE " & SortDirection & ", Tracks.DiscCode COLLATE NOCASE " & SortDirection & ", MediaType COLLATE NOCASE " & SortDirection & ", Tracks.TrackID " & SortDirection
        End Select
        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Dim SqlText As New System.Text.StringBuilder
                SqlText.AppendLine("SELECT ")
                SqlText.AppendLine("Tracks.TrackID, ")
                ' Text columns are COALESCEd to empty strings because the reader below calls
                ' GetString, which cannot read NULL.
                SqlText.AppendLine("COALESCE(Tracks.DiscCode, '') AS DiscCode, ")
                ' MediaType is derived rather than read straight from the track. Any available ZIP
                ' or ZIPMP3G location gives 'Zip'. Otherwise an MP4 track type or any available
                ' MP4 location gives 'MP4'. Otherwise the stored type is used, defaulting to
                ' 'MP3G'. The MediaType sort keys order by this derived value.
                SqlText.AppendLine("CASE ")
                SqlText.AppendLine("WHEN EXISTS (")
                SqlText.AppendLine("    SELECT 1 ")
                SqlText.AppendLine("    FROM TrackLocations ZipLocations ")
                SqlText.AppendLine("    WHERE ZipLocations.TrackID = Tracks.TrackID ")
                SqlText.AppendLine("    AND ZipLocations.IsAvailable = 1 ")
                SqlText.AppendLine("    AND UPPER(COALESCE(ZipLocations.MediaType, '')) IN ('ZIP', 'ZIPMP3G')")
                SqlText.AppendLine(") THEN 'Zip' ")
                SqlText.AppendLine("WHEN UPPER(COALESCE(Tracks.MediaType, '')) = 'MP4' ")
                SqlText.AppendLine("OR EXISTS (")
                SqlText.AppendLine("    SELECT 1 ")
                SqlText.AppendLine("    FROM TrackLocations Mp4Locations ")
                SqlText.AppendLine("    WHERE Mp4Locations.TrackID = Tracks.TrackID ")
                SqlText.AppendLine("    AND Mp4Locations.IsAvailable = 1 ")
                SqlText.AppendLine("    AND UPPER(COALESCE(Mp4Locations.MediaType, '')) = 'MP4'")
                SqlText.AppendLine(") THEN 'MP4' ")
                SqlText.AppendLine("ELSE COALESCE(Tracks.MediaType, 'MP3G') ")
                SqlText.AppendLine("END AS MediaType, ")
                SqlText.AppendLine("COALESCE(Tracks.Artist, '') AS Artist, ")
                SqlText.AppendLine("COALESCE(Tracks.Title, '') AS Title, ")
                ' Duration comes from the first available location that has a positive duration,
                ' taken in TrackLocationID order. It is 0 only when no available location has one.
                SqlText.AppendLine("COALESCE((")
                SqlText.AppendLine("    SELECT COALESCE(DurationLocations.DurationSeconds, 0) ")
                SqlText.AppendLine("    FROM TrackLocations DurationLocations ")
                SqlText.AppendLine("    WHERE DurationLocations.TrackID = Tracks.TrackID ")
                SqlText.AppendLine("    AND DurationLocations.IsAvailable = 1 ")
                SqlText.AppendLine("    ORDER BY ")
                SqlText.AppendLine("        CASE WHEN COALESCE(DurationLocations.DurationSeconds, 0) > 0 ")
                SqlText.AppendLine("        THEN 0 ELSE 1 END, ")
                SqlText.AppendLine("        DurationLocations.TrackLocationID ")
                SqlText.AppendLine("    LIMIT 1")
                SqlText.AppendLine("), 0) AS DurationSeconds ")
                SqlText.AppendLine("FROM Tracks ")
                ' Base filter: the track must be active and have at least one available location.
                ' The per-word conditions appended below narrow this further.
                SqlText.AppendLine("WHERE Tracks.IsActive = 1 ")
                SqlText.AppendLine("AND EXISTS (")
                SqlText.AppendLine("    SELECT 1 ")
                SqlText.AppendLine("    FROM TrackLocations ")
                SqlText.AppendLine("    WHERE TrackLocations.TrackID = Tracks.TrackID ")
                SqlText.AppendLine("    AND TrackLocations.IsAvailable = 1")
                SqlText.AppendLine(") ")
                ' Each word matches if it appears in the disc code, artist, title, the stored
                ' track media type (defaulting to MP3G), or the media type of any available
                ' location. For example, searching "zip" finds tracks with a Zip location even if
                ' ZIP is in none of their text.
                For WordIndex As Integer = 0 To SearchWords.Length - 1
                    Dim ParameterName As String = "$SearchTerm" & WordIndex.ToString()
                    SqlText.AppendLine("AND (UPPER(Tracks.DiscCode) LIKE " & ParameterName & " OR UPPER(Tracks.Artist) LIKE " & ParameterName & " OR UPPER(Tracks.Title) LIKE " & ParameterName & " OR UPPER(COALESCE(Tracks.MediaType, 'MP3G')) LIKE " & ParameterName & " OR EXISTS (SELECT 1 FROM TrackLocations SearchLocations WHERE SearchLocations.TrackID = Tracks.TrackID AND SearchLocations.IsAvailable = 1 AND UPPER(COALESCE(SearchLocations.MediaType, '')) LIKE " & ParameterName & ")) ")
                    ' Each word gets its own numbered parameter wrapped in % wildcards, so it
                    ' matches as a substring anywhere in the field.
                    Command.Parameters.AddWithValue(ParameterName, "%" & SearchWords(WordIndex) & "%")
                Next
                SqlText.AppendLine("ORDER BY " & SortExpression & " ")
                ' Paging is applied after sorting, so the same sort and search must be passed for
                ' every page to get consistent slices.
                SqlText.AppendLine("LIMIT $MaximumResults OFFSET $ResultOffset;")
                Command.CommandText = SqlText.ToString()
                Command.Parameters.AddWithValue("$MaximumResults", MaximumResults)
                Command.Parameters.AddWithValue("$ResultOffset", ResultOffset)
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        ' Column indexes 0 to 5 follow the SELECT order above: TrackID, DiscCode,
                        ' MediaType, Artist, Title, DurationSeconds.
                        results.Add(New TrackSearchResult With {
                            .TrackID = Reader.GetInt32(0),
                            .DiscCode = Reader.GetString(1),
                            .MediaType = Reader.GetString(2),
                            .Artist = Reader.GetString(3),
                            .Title = Reader.GetString(4),
                            .DurationSeconds = Reader.GetInt32(5)
                        })
                    End While
                End Using
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Picks one searchable track at random, or returns Nothing when no active track has an
    ''' available location.
    ''' </summary>
    Public Shared Function GetRandomAvailableTrack() As TrackSearchResult
        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' The CTE draws a random ID between 1 and the highest eligible TrackID. The main
                ' query returns the first eligible track whose ID is at or above that number. If
                ' none qualifies, the CASE sends it to the lowest eligible ID, so gaps in the IDs
                ' still yield a track. The other columns repeat the paged search's MediaType and
                ' duration rules.
                Command.CommandText = "WITH RandomPick AS (SELECT 1 + ABS(RANDOM()) % COALESCE(MAX(Tracks.TrackID), 1) AS RandomTrackID FROM Tracks WHERE Tracks.IsActive = 1 AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID AND TrackLocations.IsAvailable = 1)) SELECT Tracks.TrackID, COALESCE(Tracks.DiscCode, '') AS DiscCode, CASE WHEN EXISTS (SELECT 1 FROM TrackLocations ZipLocations WHERE ZipLocations.TrackID = Tracks.TrackID AND ZipLocations.IsAvailable = 1 AND UPPER(COALESCE(ZipLocations.MediaType, '')) IN ('ZIP', 'ZIPMP3G')) THEN 'Zip' WHEN UPPER(COALESCE(Tracks.MediaType, '')) = 'MP4' OR EXISTS (SELECT 1 FROM TrackLocations Mp4Locations WHERE Mp4Locations.TrackID = Tracks.TrackID AND Mp4Locations.IsAvailable = 1 AND UPPER(COALESCE(Mp4Locations.MediaType, '')) = 'MP4') THEN 'MP4' ELSE COALESCE(Tracks.MediaType, 'MP3G') END AS MediaType, COALESCE(Tracks.Artist, '') AS Artist, COALESCE(Tracks.Title, '') AS Title, COALESCE((SELECT COALESCE(DurationLocations.DurationSeconds, 0) FROM TrackLocations DurationLocations WHERE DurationLocations.TrackID = Tracks.TrackID AND DurationLocations.IsAvailable = 1 ORDER BY CASE WHEN COALESCE(DurationLocations.DurationSeconds, 0) > 0 THEN 0 ELSE 1 END, DurationLocations.TrackLocationID LIMIT 1), 0) AS DurationSeconds FROM Tracks CROSS JOIN RandomPick WHERE Tracks.IsActive = 1 AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID AND TrackLocations.IsAvailable = 1) ORDER BY CASE WHEN Tracks.TrackID >= RandomPick.RandomTrackID THEN 0 ELSE 1 END, Tracks.TrackID LIMIT 1;"
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    ' Only the first row is read. Returning from inside the Using blocks still
                    ' disposes the reader, command and connection.
                    If Reader.Read() Then
                        Return New TrackSearchResult With {
                        .TrackID = Reader.GetInt32(0),
                        .DiscCode = Reader.GetString(1),
                        .MediaType = Reader.GetString(2),
                        .Artist = Reader.GetString(3),
                        .Title = Reader.GetString(4),
                        .DurationSeconds = Reader.GetInt32(5)
                    }
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns tracks ranked by how well they match a requested artist and title, best first,
    ''' capped at MaximumResults (default 200 when zero or negative).
    ''' </summary>
    Public Shared Function SearchAvailableTracksForOnlineRequest(RequestArtist As String, RequestTitle As String, MaximumResults As Integer) As List(Of TrackSearchResult)

        Dim Results As New List(Of TrackSearchResult)

        If MaximumResults <= 0 Then
            MaximumResults = 200
        End If

        ' Both request fields are reduced to upper-case letters and digits separated by single
        ' spaces. The same form is applied to each track's text before scoring, so the comparisons
        ' line up.
        Dim CleanArtist As String = NormaliseOnlineRequestTrackSearchText(RequestArtist)
        Dim CleanTitle As String = NormaliseOnlineRequestTrackSearchText(RequestTitle)

        Dim ArtistTokens As List(Of String) = GetOnlineRequestTrackSearchTokens(CleanArtist)
        Dim TitleTokens As List(Of String) = GetOnlineRequestTrackSearchTokens(CleanTitle)

        ' Artist and title tokens are merged without case-insensitive duplicates for the SQL
        ' prefilter. The separate lists are kept for scoring, where artist and title matches are
        ' weighted differently.
        Dim AllTokens As New List(Of String)

        For Each ArtistToken As String In ArtistTokens
            If Not AllTokens.Contains(ArtistToken, StringComparer.OrdinalIgnoreCase) Then
                AllTokens.Add(ArtistToken)
            End If
        Next

        For Each TitleToken As String In TitleTokens
            If Not AllTokens.Contains(TitleToken, StringComparer.OrdinalIgnoreCase) Then
                AllTokens.Add(TitleToken)
            End If
        Next

        ' If every word was too short or a stop-word, no search runs. For example, "The One"
        ' leaves ONE, but "Do It" leaves nothing.
        If AllTokens.Count = 0 Then
            Return Results
        End If

        Dim CandidateTracks As New List(Of TrackSearchResult)

        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()

                Dim SqlText As New System.Text.StringBuilder

                ' DISTINCT is needed because the inner join gives one row per available location,
                ' and a track with several locations would otherwise appear several times.
                SqlText.AppendLine("SELECT DISTINCT ")
                SqlText.AppendLine("Tracks.TrackID, ")
                SqlText.AppendLine("COALESCE(Tracks.DiscCode, '') AS DiscCode, ")
                SqlText.AppendLine("COALESCE(Tracks.Artist, '') AS Artist, ")
                SqlText.AppendLine("COALESCE(Tracks.Title, '') AS Title ")
                SqlText.AppendLine("FROM Tracks ")
                SqlText.AppendLine("INNER JOIN TrackLocations ")
                SqlText.AppendLine("ON TrackLocations.TrackID = Tracks.TrackID ")
                SqlText.AppendLine("WHERE Tracks.IsActive = 1 ")
                SqlText.AppendLine("AND TrackLocations.IsAvailable = 1 ")
                SqlText.AppendLine("AND (")

                ' Token conditions are ORed, so a track is a candidate if any one token appears in
                ' its artist, title or disc code. Ranking is then left to the scoring step.
                For TermIndex As Integer = 0 To AllTokens.Count - 1

                    If TermIndex > 0 Then
                        SqlText.AppendLine("OR")
                    End If

                    SqlText.AppendLine("(")
                    SqlText.AppendLine("UPPER(COALESCE(Tracks.Artist, '')) LIKE $CandidateTerm" & TermIndex.ToString())
                    SqlText.AppendLine("OR UPPER(COALESCE(Tracks.Title, '')) LIKE $CandidateTerm" & TermIndex.ToString())
                    SqlText.AppendLine("OR UPPER(COALESCE(Tracks.DiscCode, '')) LIKE $CandidateTerm" & TermIndex.ToString())
                    SqlText.AppendLine(")")

                    ' Tokens are already upper case after normalisation; ToUpperInvariant keeps
                    ' the parameter in step with the UPPER() columns.
                    Command.Parameters.AddWithValue("$CandidateTerm" & TermIndex.ToString(), "%" & AllTokens(TermIndex).ToUpperInvariant() & "%")

                Next

                SqlText.AppendLine(") ")
                SqlText.AppendLine("ORDER BY ")
                SqlText.AppendLine("Tracks.Artist COLLATE NOCASE, ")
                SqlText.AppendLine("Tracks.Title COLLATE NOCASE, ")
                SqlText.AppendLine("Tracks.DiscCode COLLATE NOCASE ")
                ' The candidate pool is capped at 10000 rows in Artist/Title/DiscCode order before
                ' any scoring. A common token can therefore leave later-sorted matches out of the
                ' ranking.
                SqlText.AppendLine("LIMIT 10000;")

                Command.CommandText = SqlText.ToString()

                Using Reader As SqliteDataReader = Command.ExecuteReader()

                    While Reader.Read()

                        ' Columns are read by name, and MediaType and DurationSeconds are left
                        ' unset on these results.
                        Dim Track As New TrackSearchResult With {
                .TrackID = Convert.ToInt32(Reader("TrackID")),
                .DiscCode = Reader("DiscCode").ToString(),
                .Artist = Reader("Artist").ToString(),
                .Title = Reader("Title").ToString()
            }

                        CandidateTracks.Add(Track)

                    End While

                End Using

            End Using
        End Using

        ' Holds each kept track's score for the sort comparison. Its keys also reject a TrackID
        ' seen a second time, so only the first copy is kept.
        Dim ScoresByTrackID As New Dictionary(Of Integer, Integer)

        For Each Track As TrackSearchResult In CandidateTracks

            Dim Score As Integer = ScoreOnlineRequestTrackCandidate(
        Track,
        CleanArtist,
        CleanTitle,
        ArtistTokens,
        TitleTokens
    )

            ' Candidates scoring 0 are dropped, so only tracks with at least one scored match
            ' survive.
            If Score > 0 AndAlso Not ScoresByTrackID.ContainsKey(Track.TrackID) Then
                ScoresByTrackID.Add(Track.TrackID, Score)
                Results.Add(Track)
            End If
        Next

        Results.Sort(
    Function(FirstTrack As TrackSearchResult, SecondTrack As TrackSearchResult) As Integer

        Dim FirstScore As Integer = 0
        Dim SecondScore As Integer = 0

        If Not ScoresByTrackID.TryGetValue(FirstTrack.TrackID, FirstScore) Then
            FirstScore = 0
        End If

        If Not ScoresByTrackID.TryGetValue(SecondTrack.TrackID, SecondScore) Then
            SecondScore = 0
        End If

        ' The score comparison is reversed (second against first) so higher scores sort first.
        ' Ties fall back to artist, title and disc code, ignoring case.
        Dim ScoreComparison As Integer = SecondScore.CompareTo(FirstScore)

        If ScoreComparison <> 0 Then
            Return ScoreComparison
        End If

        Dim ArtistComparison As Integer = String.Compare(
            FirstTrack.Artist,
            SecondTrack.Artist,
            StringComparison.OrdinalIgnoreCase
        )

        If ArtistComparison <> 0 Then
            Return ArtistComparison
        End If

        Dim TitleComparison As Integer = String.Compare(
            FirstTrack.Title,
            SecondTrack.Title,
            StringComparison.OrdinalIgnoreCase
        )

        If TitleComparison <> 0 Then
            Return TitleComparison
        End If

        Return String.Compare(
            FirstTrack.DiscCode,
            SecondTrack.DiscCode,
            StringComparison.OrdinalIgnoreCase
        )

    End Function
)

        ' Trimming happens after sorting, so the best-scoring tracks are the ones kept.
        If Results.Count > MaximumResults Then
            Results = Results.Take(MaximumResults).ToList()
        End If

        Return Results

    End Function

    ''' <summary>
    ''' Upper-cases letters and digits and turns each run of any other characters into a single
    ''' space, then trims. For example, "Don't  Stop!" becomes "DON T STOP". Null or blank input
    ''' gives an empty string.
    ''' </summary>
    Private Shared Function NormaliseOnlineRequestTrackSearchText(InputText As String) As String

        If String.IsNullOrWhiteSpace(InputText) Then
            Return ""
        End If

        Dim Builder As New System.Text.StringBuilder
        ' Starting as True stops leading punctuation or spaces from producing a leading space.
        Dim PreviousCharacterWasSpace As Boolean = True

        For CharIndex As Integer = 0 To InputText.Length - 1

            Dim CharacterValue As Char = InputText(CharIndex)

            If Char.IsLetterOrDigit(CharacterValue) Then
                Builder.Append(Char.ToUpperInvariant(CharacterValue))
                PreviousCharacterWasSpace = False
            ElseIf Not PreviousCharacterWasSpace Then
                Builder.Append(" ")
                PreviousCharacterWasSpace = True
            End If

        Next

        ' Trim removes the single trailing space left when the input ends in non-alphanumeric
        ' characters.
        Return Builder.ToString().Trim()

    End Function

    ''' <summary>
    ''' Splits normalised text into unique tokens for matching. Words under three characters and a
    ''' fixed list of common words are skipped. For example, "DON T STOP" yields only DON and STOP.
    ''' </summary>
    Private Shared Function GetOnlineRequestTrackSearchTokens(CleanText As String) As List(Of String)

        Dim Tokens As New List(Of String)

        If String.IsNullOrWhiteSpace(CleanText) Then
            Return Tokens
        End If

        Dim Words As String() = CleanText.Split(
        New Char() {" "c},
        StringSplitOptions.RemoveEmptyEntries
    )

        For WordIndex As Integer = 0 To Words.Length - 1

            Dim Token As String = Words(WordIndex).Trim()

            If String.IsNullOrWhiteSpace(Token) Then
                Continue For
            End If

            If Token.Length < 3 Then
                Continue For
            End If

            If Token = "THE" _
            OrElse Token = "AND" _
            OrElse Token = "WITH" _
            OrElse Token = "FOR" _
            OrElse Token = "YOU" _
            OrElse Token = "YOUR" _
            OrElse Token = "HER" _
            OrElse Token = "HIM" _
            OrElse Token = "SHE" _
            OrElse Token = "HE" _
            OrElse Token = "TO" _
            OrElse Token = "OF" Then
                Continue For
            End If

            ' The case-insensitive check keeps each token once, so a repeated word cannot add its
            ' score twice.
            If Not Tokens.Contains(Token, StringComparer.OrdinalIgnoreCase) Then
                Tokens.Add(Token)
            End If

        Next

        Return Tokens

    End Function

    ''' <summary>
    ''' Adds weighted points for how a track's normalised artist, title and disc code relate to the
    ''' request. Exact and whole-phrase matches weigh most, then per-token hits, then a bonus of 80
    ''' when any token hits its own field. For example, a request for Queen / Bohemian Rhapsody
    ''' against that exact track scores 500+300+220+180, plus 60×2 for the title tokens, plus 55 for
    ''' QUEEN, plus 80+80, for a total of 1535.
    ''' </summary>
    Private Shared Function ScoreOnlineRequestTrackCandidate(Track As TrackSearchResult, CleanArtist As String, CleanTitle As String, ArtistTokens As List(Of String), TitleTokens As List(Of String)) As Integer

        If Track Is Nothing Then
            Return 0
        End If

        Dim Score As Integer = 0

        ' Track text is normalised the same way as the request, so punctuation and case
        ' differences don't block the equality and Contains checks.
        Dim TrackArtist As String = NormaliseOnlineRequestTrackSearchText(Track.Artist)
        Dim TrackTitle As String = NormaliseOnlineRequestTrackSearchText(Track.Title)
        Dim TrackCode As String = NormaliseOnlineRequestTrackSearchText(Track.DiscCode)

        ' An exact match also satisfies the Contains check below, so an exact title earns both 500
        ' and 220.
        If CleanTitle <> "" AndAlso TrackTitle = CleanTitle Then
            Score = Score + 500
        End If

        If CleanArtist <> "" AndAlso TrackArtist = CleanArtist Then
            Score = Score + 300
        End If

        If CleanTitle <> "" AndAlso TrackTitle.Contains(CleanTitle) Then
            Score = Score + 220
        End If

        If CleanArtist <> "" AndAlso TrackArtist.Contains(CleanArtist) Then
            Score = Score + 180
        End If

        ' Title tokens score most in the title (60), less in the artist (18), and least in the
        ' disc code (4). This lets a right title with a loosely matched artist still rank well.
        For Each Token As String In TitleTokens
            If OnlineRequestTrackTextContainsToken(TrackTitle, Token) Then
                Score = Score + 60
            End If

            If OnlineRequestTrackTextContainsToken(TrackArtist, Token) Then
                Score = Score + 18
            End If

            If OnlineRequestTrackTextContainsToken(TrackCode, Token) Then
                Score = Score + 4
            End If
        Next

        ' Artist tokens mirror the title weights, with the fields swapped: 55 in the artist, 15 in
        ' the title, 4 in the disc code.
        For Each Token As String In ArtistTokens
            If OnlineRequestTrackTextContainsToken(TrackArtist, Token) Then
                Score = Score + 55
            End If

            If OnlineRequestTrackTextContainsToken(TrackTitle, Token) Then
                Score = Score + 15
            End If

            If OnlineRequestTrackTextContainsToken(TrackCode, Token) Then
                Score = Score + 4
            End If
        Next

        ' This bonus is a flat 80 however many artist tokens hit, rewarding any artist match once
        ' on top of the per-token points.
        If ArtistTokens.Count > 0 Then
            Dim AnyArtistTokenMatched As Boolean = False

            For Each Token As String In ArtistTokens
                If OnlineRequestTrackTextContainsToken(TrackArtist, Token) Then
                    AnyArtistTokenMatched = True
                    Exit For
                End If
            Next

            If AnyArtistTokenMatched Then
                Score = Score + 80
            End If
        End If

        If TitleTokens.Count > 0 Then
            Dim AnyTitleTokenMatched As Boolean = False

            For Each Token As String In TitleTokens
                If OnlineRequestTrackTextContainsToken(TrackTitle, Token) Then
                    AnyTitleTokenMatched = True
                    Exit For
                End If
            Next

            If AnyTitleTokenMatched Then
                Score = Score + 80
            End If
        End If

        Return Score

    End Function

    ''' <summary>
    ''' Matches a token as a plain substring of the normalised text, so ONE also matches SOMEONE. If
    ''' that fails, it retries with one common English suffix removed. Empty text or an empty token
    ''' never matches.
    ''' </summary>
    Private Shared Function OnlineRequestTrackTextContainsToken(CleanText As String, Token As String) As Boolean

        If String.IsNullOrWhiteSpace(CleanText) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(Token) Then
            Return False
        End If

        If CleanText.Contains(Token) Then
            Return True
        End If

        ' Only one suffix is stripped, checked in the order ER, ING, ED, S, and each only on
        ' longer words. For example, DANCING (7 letters) becomes DANC and matches DANCE. SING (4
        ' letters) is left unchanged.
        Dim SimpleStem As String = Token

        If SimpleStem.EndsWith("ER") AndAlso SimpleStem.Length > 4 Then
            SimpleStem = SimpleStem.Substring(0, SimpleStem.Length - 2)
        ElseIf SimpleStem.EndsWith("ING") AndAlso SimpleStem.Length > 5 Then
            SimpleStem = SimpleStem.Substring(0, SimpleStem.Length - 3)
        ElseIf SimpleStem.EndsWith("ED") AndAlso SimpleStem.Length > 4 Then
            SimpleStem = SimpleStem.Substring(0, SimpleStem.Length - 2)
        ElseIf SimpleStem.EndsWith("S") AndAlso SimpleStem.Length > 4 Then
            SimpleStem = SimpleStem.Substring(0, SimpleStem.Length - 1)
        End If

        ' Stems shorter than three characters are rejected so very short fragments can't match
        ' almost anything.
        If SimpleStem.Length < 3 Then
            Return False
        End If

        Return CleanText.Contains(SimpleStem)

    End Function

    ''' <summary>
    ''' Builds a readable report showing how many tracks survive each filter the searches apply, to
    ''' explain why a search returns nothing. Unlike the paged search, the whole trimmed text is one
    ''' pattern matched against disc code, artist and title only.
    ''' </summary>
    Public Shared Function GetTrackSearchDiagnosticReport(SearchText As String) As String
        Dim CleanSearchText As String = (If(SearchText, "")).Trim()
        If String.IsNullOrWhiteSpace(CleanSearchText) Then
            Return "No search text was entered."
        End If
        ' A single pattern wraps the entire search text, so "abba gold" here only matches that
        ' exact phrase, not the two words separately.
        Dim SearchPattern As String = "%" & ToAsciiUpper(CleanSearchText) & "%"
        Dim ReportText As New System.Text.StringBuilder
        ' One connection is shared by every count query and the sample listing below, and it is
        ' disposed once the report is built.
        Using Connection As SqliteConnection = GetConnection()
            ReportText.AppendLine("KaraPlayer live search diagnostic")
            ReportText.AppendLine()
            ReportText.AppendLine("Search text: " & CleanSearchText)
            ReportText.AppendLine()
            ReportText.AppendLine("Database file:")
            ReportText.AppendLine(DatabasePath)
            ReportText.AppendLine()
            ReportText.AppendLine("Track counts:")
            ReportText.AppendLine("Total Tracks rows: " & GetDiagnosticScalarCount(Connection, "SELECT COUNT(*) FROM Tracks;", Nothing))
            ReportText.AppendLine("Active Tracks rows: " & GetDiagnosticScalarCount(Connection, "SELECT COUNT(*) FROM Tracks WHERE IsActive = 1;", Nothing))
            ReportText.AppendLine("Total TrackLocations rows: " & GetDiagnosticScalarCount(Connection, "SELECT COUNT(*) FROM TrackLocations;", Nothing))
            ReportText.AppendLine("Available TrackLocations rows: " & GetDiagnosticScalarCount(Connection, "SELECT COUNT(*) FROM TrackLocations WHERE IsAvailable = 1;", Nothing))
            ReportText.AppendLine()
            ReportText.AppendLine("Search-match counts:")
            ' The four match counts add one filter at a time: any track, then active, then any
            ' location, then an available location. The step where the number drops shows which
            ' filter excludes the tracks.
            ReportText.AppendLine("Tracks matching text, ignoring active/location filters: " & GetDiagnosticScalarCount(Connection, "SELECT COUNT(*) FROM Tracks WHERE UPPER(DiscCode) LIKE $SearchPattern OR UPPER(Artist) LIKE $SearchPattern OR UPPER(Title) LIKE $SearchPattern;", SearchPattern))
            ReportText.AppendLine("Active tracks matching text: " & GetDiagnosticScalarCount(Connection, "SELECT COUNT(*) FROM Tracks WHERE IsActive = 1 AND (UPPER(DiscCode) LIKE $SearchPattern OR UPPER(Artist) LIKE $SearchPattern OR UPPER(Title) LIKE $SearchPattern);", SearchPattern))
            ReportText.AppendLine("Active matching tracks with any TrackLocations row: " & GetDiagnosticScalarCount(Connection, "SELECT COUNT(*) FROM Tracks WHERE IsActive = 1 AND (UPPER(DiscCode) LIKE $SearchPattern OR UPPER(Artist) LIKE $SearchPattern OR UPPER(Title) LIKE $SearchPattern) AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID);", SearchPattern))
            ReportText.AppendLine("Active matching tracks with available TrackLocations row: " & GetDiagnosticScalarCount(Connection, "SELECT COUNT(*) FROM Tracks WHERE IsActive = 1 AND (UPPER(DiscCode) LIKE $SearchPattern OR UPPER(Artist) LIKE $SearchPattern OR UPPER(Title) LIKE $SearchPattern) AND EXISTS (SELECT 1 FROM TrackLocations WHERE TrackLocations.TrackID = Tracks.TrackID AND TrackLocations.IsAvailable = 1);", SearchPattern))
            ReportText.AppendLine()
            ReportText.AppendLine("First 10 matching tracks ignoring active/location filters:")
            ' The sample rows skip the active and location filters and show IsActive, so inactive
            ' matches are visible too.
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = "SELECT TrackID, COALESCE(DiscCode, ''), COALESCE(Artist, ''), COALESCE(Title, ''), COALESCE(IsActive, 0) FROM Tracks WHERE UPPER(DiscCode) LIKE $SearchPattern OR UPPER(Artist) LIKE $SearchPattern OR UPPER(Title) LIKE $SearchPattern ORDER BY Artist COLLATE NOCASE, Title COLLATE NOCASE, DiscCode COLLATE NOCASE LIMIT 10;"
                Command.Parameters.AddWithValue("$SearchPattern", SearchPattern)
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Dim RowCount As Integer = 0
                    While Reader.Read()
                        RowCount = RowCount + 1
                        ReportText.AppendLine(RowCount.ToString() & ". TrackID " & Reader.GetInt32(0).ToString() & " | " & Reader.GetString(1) & " | " & Reader.GetString(2) & " | " & Reader.GetString(3) & " | IsActive=" & Reader.GetInt32(4).ToString())
                    End While
                    ' An explicit line is written when the sample is empty, so the report never
                    ' ends under a bare heading.
                    If RowCount = 0 Then
                        ReportText.AppendLine("No matching tracks found at all.")
                    End If
                End Using
            End Using
        End Using
        Return ReportText.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Runs a COUNT query on the caller's connection and returns the result as an Integer. The
    ''' connection stays open for the caller's next query.
    ''' </summary>
    Private Shared Function GetDiagnosticScalarCount(Connection As SqliteConnection, SqlText As String, SearchPattern As String) As Integer
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.CommandText = SqlText
            ' $SearchPattern is only bound when a pattern is given; the plain table counts pass
            ' Nothing because their SQL has no parameter.
            If SearchPattern IsNot Nothing Then
                Command.Parameters.AddWithValue("$SearchPattern", SearchPattern)
            End If
            Return Convert.ToInt32(Command.ExecuteScalar())
        End Using
    End Function


    ''' <summary>
    ''' Lists the media type and relative file paths of every available location for one track, in
    ''' TrackLocationID order. A zero or negative TrackID returns an empty list without a query.
    ''' </summary>
    Public Shared Function GetAvailableTrackLocations(TrackID As Integer) As List(Of AvailableTrackLocation)
        Dim LocationsList As New List(Of AvailableTrackLocation)
        If TrackID <= 0 Then
            Return LocationsList
        End If
        Using Connection As SqliteConnection = GetConnection()
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' Only MediaType is COALESCEd (to MP3G), and the two path columns are read with
                ' GetString as stored.
                Command.CommandText = "SELECT COALESCE(MediaType, 'MP3G') AS MediaType, " & "RelativeMp3Path, " & "RelativeCdgPath FROM TrackLocations WHERE TrackID = $TrackID " & "AND IsAvailable = 1 ORDER BY TrackLocationID;"
                Command.Parameters.AddWithValue("$TrackID", TrackID)
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        LocationsList.Add(New AvailableTrackLocation With {
                            .MediaType = Reader.GetString(0),
                            .RelativeMp3Path = Reader.GetString(1),
                            .RelativeCdgPath = Reader.GetString(2)
                        })
                    End While
                End Using
            End Using
        End Using
        Return LocationsList
    End Function

    ''' <summary>
    ''' Gives a trimmed, upper-case form of a venue name; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function NormaliseVenueName(VenueName As String) As String
        If VenueName Is Nothing Then
            Return ""
        End If
        Return VenueName.Trim().ToUpperInvariant()
    End Function

End Class

' Nested result and summary types carry rows and operation outcomes out of DatabaseHelper, and
' several of them add read-only ForPresenter or Audio properties that turn raw stored values into
' display text. Each display property works its answer out from the object's current property
' values on every read and keeps no cache, so the underlying properties can be set in any order.
' Media codes collapse to three labels, parseable dates are reformatted, key and tempo shifts
' become signed text, and blank parts are dropped before joining so no stray separators appear.
' The same media and audio rules appear in more than one class, so a change to one display rule
' has to be repeated in each copy to keep screens consistent.
Partial Public Class DatabaseHelper

    Partial Public Class SingerRepertoireTrackSummary

        ' --- NEW HELPER PROPERTIES FOR DISPLAY ---
        Public ReadOnly Property MediaTypeForPresenter As String
            Get
                ' A Nothing media type becomes an empty string here, so it falls through to the
                ' MP3+G label instead of throwing.
                Dim lMediaType As String = If(MediaType, "").Trim
                If String.Equals(lMediaType, "MP4", StringComparison.OrdinalIgnoreCase) Then
                    Return "MP4"
                ElseIf String.Equals(lMediaType, "Zip", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(lMediaType, "ZIP", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(lMediaType, "ZIPMP3G", StringComparison.OrdinalIgnoreCase) Then
                    Return "Zip"
                Else
                    ' Any other value, including empty, "MP3G" or an unrecognised code, is shown
                    ' as "MP3+G".
                    Return "MP3+G"
                End If
            End Get
        End Property

        Public ReadOnly Property LastSungForPresenter As String
            Get
                ' A blank or whitespace-only value means the track has no recorded performance,
                ' shown as "Never".
                If String.IsNullOrWhiteSpace(LastSung) Then
                    Return "Never"
                Else
                    Dim lDate As DateTime
                    ' TryParse uses the current culture and does not throw, so text it cannot read
                    ' is returned unchanged below rather than failing the display.
                    If DateTime.TryParse(LastSung, lDate) Then
                        Return lDate.ToString("dd/MM/yyyy HH:mm")
                    Else
                        Return LastSung
                    End If
                End If
            End Get
        End Property

        Public ReadOnly Property Audio As String
            Get
                Dim lParts As New List(Of String)()
                ' Zero shifts are left out, and only positives get an explicit "+" because
                ' negatives already carry a minus sign: key 2 and tempo -5 give "Key +2, Tempo
                ' -5%".
                If LastKeyChange <> 0 Then
                    lParts.Add("Key " & If(LastKeyChange > 0, "+" & LastKeyChange.ToString(), LastKeyChange.ToString()))
                End If
                If LastTempoChange <> 0 Then
                    lParts.Add("Tempo " & If(LastTempoChange > 0, "+" & LastTempoChange.ToString(), LastTempoChange.ToString()) & "%")
                End If

                ' With both shifts at zero the list is empty, so "Normal" is shown instead of an
                ' empty string.
                If lParts.Count = 0 Then
                    Return "Normal"
                End If

                Return String.Join(", ", lParts)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Outcome of a singer merge: a success flag and a message for the user.
    ''' </summary>
    Public Class SingerMergeResult
        Public Property Success As Boolean
        Public Property Message As String
    End Class

    Public Class OnlineRequestSummary
        Public Property LocalOnlineRequestID As Integer
        Public Property ShowID As Integer
        Public Property VenueID As Integer
        Public Property RemoteRequestID As Integer
        Public Property VenueCode As String = ""
        Public Property SingerName As String = ""
        Public Property Artist As String = ""
        Public Property Title As String = ""
        Public Property KeyOrNote As String = ""
        Public Property RequestNote As String = ""
        Public Property RequesterToken As String = ""
        Public Property SubmittedAt As String = ""
        Public Property DateFetched As String = ""
        ''' <summary>
        ''' A new instance starts with these two statuses and with every ID at 0 until a caller sets
        ''' them.
        ''' </summary>
        Public Property OnlineStatus As String = "Fetched"
        Public Property LocalStatus As String = "New"
        Public Property MatchedTrackID As Integer = 0
        Public Property QueueEntryID As Integer = 0
        Public Property SingerQueueSongID As Integer = 0

        Public ReadOnly Property SongForPresenter As String
            Get
                Dim lArtist As String = If(Artist, "").Trim
                Dim lTitle As String = If(Title, "").Trim
                ' Both parts are trimmed first: artist " A " and title "B" give "A - B"; with only
                ' one present, that one is returned alone; with neither, the result is empty.
                If lArtist <> "" AndAlso lTitle <> "" Then Return lArtist & " - " & lTitle
                If lTitle <> "" Then Return lTitle
                Return lArtist
            End Get
        End Property

        Public ReadOnly Property NotesForPresenter As String
            Get
                Dim lParts As New List(Of String)
                ' Blank parts are skipped, so a request with only a note shows just the note and
                ' one with neither shows an empty string.
                If Not String.IsNullOrWhiteSpace(KeyOrNote) Then lParts.Add(KeyOrNote.Trim)
                If Not String.IsNullOrWhiteSpace(RequestNote) Then lParts.Add(RequestNote.Trim)
                Return String.Join(" | ", lParts)
            End Get
        End Property
    End Class

    Public Class OnlineRequestStatusOutboxSummary
        Public Property OutboxID As Integer
        Public Property VenueID As Integer
        Public Property RemoteRequestID As Integer
        Public Property RequestStatus As String = ""
        Public Property RepeatAlert As Boolean
        Public Property AttemptCount As Integer
    End Class

    Public Class OnlineBlockedRequesterSummary
        Public Property OnlineBlockedRequesterID As Integer
        Public Property VenueID As Integer
        Public Property RequesterToken As String = ""
        Public Property DisplayName As String = ""
        Public Property LastSingerName As String = ""
        Public Property LastArtist As String = ""
        Public Property LastTitle As String = ""
        Public Property LastRemoteRequestID As Integer
        Public Property DateBlocked As String = ""
        Public Property LastUpdated As String = ""

        Public ReadOnly Property RequesterTokenForPresenter As String
            Get
                Dim lToken As String = If(RequesterToken, "").Trim
                ' Tokens of up to 8 characters are shown whole; longer ones keep only their last
                ' 8, so a 12-character token shows as "..." followed by characters 5 to 12.
                If lToken.Length <= 8 Then Return lToken
                Return "..." & lToken.Substring(lToken.Length - 8)
            End Get
        End Property

        Public ReadOnly Property LastRequestForPresenter As String
            Get
                Dim lParts As New List(Of String)
                If Not String.IsNullOrWhiteSpace(LastArtist) Then lParts.Add(LastArtist.Trim)
                If Not String.IsNullOrWhiteSpace(LastTitle) Then lParts.Add(LastTitle.Trim)
                ' Joining only the non-blank parts means a lone title or artist appears without a
                ' dangling " - ".
                Return String.Join(" - ", lParts)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reports a fair-rotation run: whether it worked, a message, and how many entries were left in
    ''' place versus moved.
    ''' </summary>
    Public Class FairRotationResult
        Public Property Success As Boolean
        Public Property Message As String = ""
        Public Property ProtectedCount As Integer
        Public Property ReorderedCount As Integer
    End Class

    ''' <summary>
    ''' Private, so only DatabaseHelper's own code can build these.
    ''' </summary>
    Private Class FairRotationWorkItem
        Public Property QueueEntryID As Integer
        Public Property SingerID As Integer
        Public Property SingerName As String = ""
        Public Property SingerKey As String = ""
        Public Property Status As String = ""
        Public Property OriginalIndex As Integer
        ''' <summary>
        ''' Starts at 300 seconds, five minutes, for any item whose estimate is never set.
        ''' </summary>
        Public Property EstimatedSeconds As Integer = 300
    End Class

    Public Class StoredLibrarySummary
        ''' <summary>
        ''' With LibraryFound false, the other fields keep their empty or zero defaults.
        ''' </summary>
        Public Property LibraryFound As Boolean
        Public Property LibraryKey As String = ""
        Public Property ExpectedTrackCount As Integer
        Public Property ExpectedFingerprint As String = ""
        Public Property LastScannedUtc As String = ""
    End Class

    Public Class SingerTrackPerformanceHistorySummary
        Public Property HistoryID As Integer
        Public Property PerformedDate As String = ""
        Public Property ShowID As Integer
        Public Property VenueName As String = ""
        Public Property KeyChange As Integer
        Public Property TempoChange As Integer

        Public ReadOnly Property PerformedDateForPresenter As String
            Get
                ' Blank values show "Unknown date"; parseable ones use the same dd/MM/yyyy HH:mm
                ' format as LastSungForPresenter, and anything else is returned unchanged.
                If String.IsNullOrWhiteSpace(PerformedDate) Then Return "Unknown date"
                Dim lDate As DateTime
                If DateTime.TryParse(PerformedDate, lDate) Then
                    Return lDate.ToString("dd/MM/yyyy HH:mm")
                End If
                Return PerformedDate
            End Get
        End Property
        ''' <summary>
        ''' Follows the same rule as the repertoire Audio property, applied to the shifts recorded
        ''' for this one performance.
        ''' </summary>
        Public ReadOnly Property Audio As String
            Get
                Dim lParts As New List(Of String)
                If KeyChange <> 0 Then
                    lParts.Add("Key " & If(KeyChange > 0, "+" & KeyChange.ToString, KeyChange.ToString))
                End If
                If TempoChange <> 0 Then
                    lParts.Add("Tempo " & If(TempoChange > 0, "+" & TempoChange.ToString, TempoChange.ToString) & "%")
                End If
                If lParts.Count = 0 Then Return "Normal"
                Return String.Join(", ", lParts)
            End Get
        End Property
    End Class


    Public Class AvailableTrackLocation
        ''' <summary>
        ''' The default "MP3G" maps to the "MP3+G" label below.
        ''' </summary>
        Public Property MediaType As String = "MP3G"
        Public Property RelativeMp3Path As String = ""
        Public Property RelativeCdgPath As String = ""

        Public ReadOnly Property MediaTypeForPresenter As String
            Get
                ' Same three-way mapping as in SingerRepertoireTrackSummary; Nothing and unknown
                ' codes also end up as "MP3+G".
                Dim lMediaType As String = If(MediaType, "").Trim
                If String.Equals(lMediaType, "MP4", StringComparison.OrdinalIgnoreCase) Then
                    Return "MP4"
                ElseIf String.Equals(lMediaType, "Zip", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(lMediaType, "ZIP", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(lMediaType, "ZIPMP3G", StringComparison.OrdinalIgnoreCase) Then
                    Return "Zip"
                Else
                    Return "MP3+G"
                End If
            End Get
        End Property
    End Class

    Public Class VenueSearchResult
        Public Property VenueID As Integer
        Public Property VenueName As String = ""
        Public Property Notes As String = ""
    End Class

    Public Class SongbookCsvExportRow
        Public Property DiscID As String = ""
        Public Property Artist As String = ""
        Public Property Title As String = ""
    End Class

    Public Class MasterSongbookUploadSong
        Public Property Artist As String = ""
        Public Property Title As String = ""
    End Class

    Partial Public Class MasterSongbookUploadBuildResult
        ''' <summary>
        ''' Songs starts as an empty list and the counts at zero, so a builder can add songs and
        ''' increment counts straight away without null checks.
        ''' </summary>
        Public Sub New()
            Songs = New List(Of MasterSongbookUploadSong)
            SourceCount = 0
            DuplicateCount = 0
            SkippedCount = 0
        End Sub
    End Class
End Class

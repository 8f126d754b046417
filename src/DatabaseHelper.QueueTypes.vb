' Holds the result and summary shapes that queue, singer and songbook code fills in and the
' display reads back, all nested inside DatabaseHelper. Most are plain property bags. The logic
' sits in read-only properties that turn stored text and offsets into short labels: media type
' text becomes "MP4", "Zip" or "MP3+G", and key and tempo offsets become an "Audio" label. Queue
' entry status and call status decide whether an entry counts as held, active, called or
' suppressed. A queue list can also carry a synthetic holding-area row from
' CreateHoldingSeparator, whose flag short-circuits the label properties.
Imports Microsoft.Data.Sqlite
Imports System.Text.Json

Partial Public Class DatabaseHelper
    Partial Public Class MasterSongbookUploadBuildResult
        Public Property Songs As List(Of MasterSongbookUploadSong)
        Public Property SourceCount As Integer
        Public Property DuplicateCount As Integer
        Public Property SkippedCount As Integer
    End Class
    ''' <summary>
    ''' String properties start as empty rather than Nothing, so display code can read VenueName and
    ''' ShowDate without null checks.
    ''' </summary>
    Public Class CurrentShowSummary
        Public Property ShowFound As Boolean
        Public Property ShowID As Integer
        Public Property VenueID As Integer
        Public Property VenueName As String = ""
        Public Property ShowDate As String = ""
        Public Property ActiveQueueCount As Integer
    End Class
    Public Class LegacySingerCsvTrackMatchSummary
        Public Property TrackID As Integer
        Public Property DiscCode As String = ""
        ''' <summary>
        ''' The default "MP3G" matches none of the special cases below, so it is shown as "MP3+G".
        ''' </summary>
        Public Property MediaType As String = "MP3G"
        Public Property Artist As String = ""
        Public Property Title As String = ""
        Public Property MatchReason As String = ""

        ''' <summary>
        ''' Trims and compares case-insensitively, so " mp4 " gives "MP4", and "zipmp3g" or "ZIP"
        ''' gives "Zip". Anything else, including Nothing or an empty string, falls through to
        ''' "MP3+G". The same mapping appears in QueueEntrySummary and SingerQueueSongSummary, so
        ''' all three show the same label for the same value.
        ''' </summary>
        Public ReadOnly Property MediaTypeForPresenter As String
            Get
                Dim media As String = If(MediaType, "").Trim()
                If String.Equals(media, "MP4", StringComparison.OrdinalIgnoreCase) Then
                    Return "MP4"
                ElseIf String.Equals(media, "Zip", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(media, "ZIPMP3G", StringComparison.OrdinalIgnoreCase) Then
                    Return "Zip"
                End If

                Return "MP3+G"
            End Get
        End Property

        Public ReadOnly Property TrackForPresenter As String
            Get
                ' With Artist "A", Title "T", DiscCode "X1" and MediaType "zip", this gives "A - T
                ' [X1, Zip]".
                Return $"{Artist} - {Title} [{DiscCode}, {MediaTypeForPresenter}]"
            End Get
        End Property
    End Class

    Public Class LegacySingerCsvCommitItem
        Public Property TrackID As Integer
        Public Property KeyChange As Integer
    End Class

    Public Class LegacySingerCsvCommitResult
        Public Property ImportedCount As Integer
        Public Property DuplicateCount As Integer
        Public Property SkippedCount As Integer
    End Class

    Public Class SingerSearchResult
        Public Property Notes As String = ""
        Public Property PreviouslyMatchedPhone As Boolean
        ''' <summary>
        ''' Returns DisplayName as it is, ignoring PresenterDisplayName, unlike
        ''' SingerNameForPresenter.
        ''' </summary>
        Public ReadOnly Property OnlineMatchDisplayName As String
            Get
                Return DisplayName
            End Get
        End Property
        Public Property SingerID As Integer
        Public Property DisplayName As String = ""
        Public Property PresenterDisplayName As String = ""
        Public Property VenueMatch As String = ""
        Public Property SangThisSong As String = ""
        Public Property TimesUsedAtVenue As Integer
        Public Property LastUsed As String = ""
        ''' <summary>
        ''' Falls back to DisplayName when PresenterDisplayName is Nothing, empty or only
        ''' whitespace.
        ''' </summary>
        Public ReadOnly Property SingerNameForPresenter As String
            Get
                If String.IsNullOrWhiteSpace(PresenterDisplayName) Then
                    Return DisplayName
                End If

                Return PresenterDisplayName
            End Get
        End Property
    End Class

    Public Class QueueEntrySummary
        Public Property SingerNotes As String = ""
        Public Property QueueEntryID As Integer
        Public Property TrackID As Integer
        Public Property SingerID As Integer
        Public Property Singer As String = ""
        Public Property PresenterSinger As String = ""
        Public Property Song As String = ""
        Public Property Artist As String = ""
        Public Property DiscCode As String = ""
        Public Property MediaType As String = "MP3G"
        Public Property KeyChange As Integer
        Public Property TempoChange As Integer
        Public Property Status As String = ""
        ''' <summary>
        ''' Because of this default, a new entry is neither IsCalled nor IsCallSuppressed until
        ''' CallStatus is set to "Called" or "Suppressed".
        ''' </summary>
        Public Property CallStatus As String = "Waiting"
        Public Property IsSingerPlaceholder As Boolean = False
        Public Property KeepSingerInQueue As Boolean = False

        Public Property IsHoldingSeparator As Boolean = False

        ''' <summary>
        ''' The order of the checks matters. The separator row gets no label and a placeholder shows
        ''' "Hold". A Missed or Reserve status then wins over the media type, so a Missed MP4 entry
        ''' shows "Miss", not "MP4".
        ''' </summary>
        Public ReadOnly Property MediaTypeForPresenter As String
            Get
                If IsHoldingSeparator Then Return ""
                If IsSingerPlaceholder Then Return "Hold"
                If String.Equals(Status, "Missed", StringComparison.OrdinalIgnoreCase) Then
                    Return "Miss"
                End If
                If String.Equals(Status, "Reserve", StringComparison.OrdinalIgnoreCase) Then
                    Return "Rsrv"
                End If

                Dim media As String = If(MediaType, "").Trim()
                If String.Equals(media, "MP4", StringComparison.OrdinalIgnoreCase) Then
                    Return "MP4"
                ElseIf String.Equals(media, "Zip", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(media, "ZIPMP3G", StringComparison.OrdinalIgnoreCase) Then
                    Return "Zip"
                End If

                Return "MP3+G"
            End Get
        End Property
        ''' <summary>
        ''' KeyChange 2 and TempoChange -5 give "Key +2 | Tempo -5%". KeyChange -3 alone gives "Key
        ''' -3". Both at zero give "Normal". The separator and placeholder rows give an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property Audio As String
            Get
                If IsHoldingSeparator Then Return ""
                If IsSingerPlaceholder Then Return ""
                If KeyChange = 0 AndAlso TempoChange = 0 Then Return "Normal"

                Dim Items As New List(Of String)
                If KeyChange <> 0 Then
                    Items.Add($"Key {If(KeyChange > 0, "+" & KeyChange.ToString(), KeyChange.ToString())}")
                End If
                If TempoChange <> 0 Then
                    Items.Add($"Tempo {If(TempoChange > 0, "+" & TempoChange.ToString(), TempoChange.ToString())}%")
                End If
                Return String.Join(" | ", Items)
            End Get
        End Property

        ''' <summary>
        ''' The result has Status "Separator", which is neither held nor active, and an empty
        ''' CallStatus, so IsCalled and IsCallSuppressed are both False. Its empty MediaType never
        ''' reaches the media mapping, because IsHoldingSeparator returns first.
        ''' </summary>
        Public Shared Function CreateHoldingSeparator() As QueueEntrySummary
            Return New QueueEntrySummary With {
        .QueueEntryID = -1,
        .TrackID = 0,
        .SingerID = 0,
        .Singer = "──── Holding Area ────",
        .PresenterSinger = "──── Holding Area ────",
        .Song = "",
        .Artist = "",
        .DiscCode = "",
        .MediaType = "",
        .KeyChange = 0,
        .TempoChange = 0,
        .Status = "Separator",
        .CallStatus = "",
        .IsHoldingSeparator = True
    }
        End Function

        ''' <summary>
        ''' Missed and Reserve are the two statuses that MediaTypeForPresenter labels "Miss" and
        ''' "Rsrv". Any other status, including Nothing, is not held.
        ''' </summary>
        Public ReadOnly Property IsHeldQueueEntry As Boolean
            Get
                Return String.Equals(Status, "Missed", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(Status, "Reserve", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' The status sets are disjoint, so no entry is both active and held. A status outside
        ''' these four values is neither.
        ''' </summary>
        Public ReadOnly Property IsActiveQueueEntry As Boolean
            Get
                Return String.Equals(Status, "Waiting", StringComparison.OrdinalIgnoreCase) OrElse
       String.Equals(Status, "Interrupted", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsCalled As Boolean
            Get
                Return String.Equals(CallStatus, "Called", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsCallSuppressed As Boolean
            Get
                Return String.Equals(CallStatus, "Suppressed", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property SingerForPresenter As String
            Get
                ' The separator always shows the fixed holding-area label, whatever Singer and
                ' PresenterSinger hold.
                If IsHoldingSeparator Then Return "──── Holding Area ────"

                If String.IsNullOrWhiteSpace(PresenterSinger) Then
                    Return Singer
                End If

                Return PresenterSinger
            End Get
        End Property

    End Class

    Public Class SingerQueueSongSummary
        Public Property SingerQueueSongID As Integer
        Public Property QueueEntryID As Integer
        Public Property TrackID As Integer
        Public Property QueuePosition As Integer
        Public Property DiscCode As String = ""
        Public Property MediaType As String = "MP3G"
        Public Property Artist As String = ""
        Public Property Title As String = ""
        Public Property KeyChange As Integer
        Public Property TempoChange As Integer

        ''' <summary>
        ''' The mapping is the same as in the other summaries, but there are no status labels,
        ''' because this type has no Status.
        ''' </summary>
        Public ReadOnly Property MediaTypeForPresenter As String
            Get
                Dim media As String = If(MediaType, "").Trim()
                If String.Equals(media, "MP4", StringComparison.OrdinalIgnoreCase) Then
                    Return "MP4"
                ElseIf String.Equals(media, "Zip", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(media, "ZIPMP3G", StringComparison.OrdinalIgnoreCase) Then
                    Return "Zip"
                End If

                Return "MP3+G"
            End Get
        End Property

        ''' <summary>
        ''' Same format as QueueEntrySummary.Audio, for example "Key +1 | Tempo +10%". There are no
        ''' separator or placeholder checks, so zero offsets always give "Normal".
        ''' </summary>
        Public ReadOnly Property Audio As String
            Get
                If KeyChange = 0 AndAlso TempoChange = 0 Then Return "Normal"

                Dim Items As New List(Of String)
                If KeyChange <> 0 Then
                    Items.Add($"Key {If(KeyChange > 0, "+" & KeyChange.ToString(), KeyChange.ToString())}")
                End If
                If TempoChange <> 0 Then
                    Items.Add($"Tempo {If(TempoChange > 0, "+" & TempoChange.ToString(), TempoChange.ToString())}%")
                End If
                Return String.Join(" | ", Items)
            End Get
        End Property
    End Class

    Public Class SingerQueueSongAddResult
        Public Property QueueEntryID As Integer
        Public Property SingerQueueSongID As Integer
        Public Property QueuePosition As Integer
        Public Property BecameCurrentSong As Boolean
        Public Property AppendedToQueue As Boolean
    End Class

    Public Class QueueAddResult
        Public Property QueueEntryID As Integer
        Public Property AddedToSingerQueue As Boolean
        Public Property SingerQueueSongAddResult As SingerQueueSongAddResult
        ''' <summary>
        ''' False when no singer-queue result was attached, so callers need not check for Nothing
        ''' first.
        ''' </summary>
        Public ReadOnly Property AppendedToSingerQueue As Boolean
            Get
                Return SingerQueueSongAddResult IsNot Nothing AndAlso SingerQueueSongAddResult.AppendedToQueue
            End Get
        End Property
    End Class

    Public Class SingerPreferenceSummary
        Public Property SingerFound As Boolean
        Public Property SingerID As Integer
        Public Property DisplayName As String = ""
        Public Property Notes As String = ""
    End Class

    Partial Public Class SingerSongPreferenceSummary
        ''' <summary>
        ''' Backing fields. The two normalised strings and _Notes start as Nothing, unlike the
        ''' string properties elsewhere here, which default to empty.
        ''' </summary>
        Private _PreferenceFound As Boolean
        Private _SingerSongPreferenceID As Integer
        Private _SingerID As Integer
        Private _NormalisedArtist As String
        Private _NormalisedTitle As String
        Private _PreferredKeyChange As Integer
        Private _PreferredTempoChange As Integer
        Private _Notes As String
    End Class
End Class

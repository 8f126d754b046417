' Declares the data-carrier classes that DatabaseHelper methods fill from query results and hand
' to queue logic, presenter screens and form grids. Most types only hold values. A few add
' read-only properties that turn the stored values into display text: the presenter name, the
' media type, the audio label and the duration. The private classes carry in-between state for
' queue normalisation and for the decision on adding a singer queue song. Constructors and
' initialisers set string members to empty text so readers do not get Nothing by default.
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper

    ' -----------------------------------------------------------------------
    ' SINGER RESERVED TRACK QUEUE HELPERS
    ' -----------------------------------------------------------------------

    Private Class SingerQueueAddPolicyResult
        ''' <summary>
        ''' Every default here means "nothing done", so a new instance reports WasHandled as False
        ''' until the policy code sets both Action and QueueEntryID.
        ''' </summary>
        Public Property Action As SingerQueueAddPolicyAction = SingerQueueAddPolicyAction.None
        Public Property QueueEntryID As Integer = 0
        Public Property SingerQueueSongAddResult As SingerQueueSongAddResult = Nothing
        ''' <summary>
        ''' This needs both a real action and a positive entry ID. For example, Action set with
        ''' QueueEntryID still 0 gives False, and so does QueueEntryID 7 with Action None.
        ''' </summary>
        Public ReadOnly Property WasHandled As Boolean
            Get
                Return Action <> SingerQueueAddPolicyAction.None AndAlso QueueEntryID > 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds one queue entry as it is read for normalisation. Status and CallStatus start as
    ''' "Waiting" and dates start empty, so a row that is only partly filled still has defined text.
    ''' </summary>
    Private Class NormalisedQueueEntrySeedRow
        Public Property QueueEntryID As Integer
        Public Property TrackID As Integer
        Public Property SingerID As Integer
        Public Property SingerName As String = ""
        Public Property QueuePosition As Integer
        Public Property KeyChange As Integer
        Public Property TempoChange As Integer
        Public Property Status As String = "Waiting"
        Public Property CallStatus As String = "Waiting"
        Public Property IsSingerPlaceholder As Boolean
        Public Property KeepSingerInQueue As Boolean
        Public Property DateAdded As String = ""
        Public Property DateStarted As String = ""
        ''' <summary>
        ''' This is a plain flag set by whatever code fills the row. Nothing in this class works it
        ''' out.
        ''' </summary>
        Public Property HasSingerQueueSongs As Boolean
    End Class

    ''' <summary>
    ''' Holds one singer queue song with its own position and key and tempo offsets. It stays
    ''' separate from the main queue entry row.
    ''' </summary>
    Private Class NormalisedSingerQueueSeedRow
        Public Property SingerQueueSongID As Integer
        Public Property TrackID As Integer
        Public Property QueuePosition As Integer
        Public Property KeyChange As Integer
        Public Property TempoChange As Integer
        Public Property DateAdded As String = ""
    End Class

    ' -----------------------------------------------------------------------
    ' SINGER STORED AUDIO PREFERENCES
    ' -----------------------------------------------------------------------
    Partial Public Class SingerSongPreferenceSummary

        ''' <summary>
        ''' Starts the three text properties as empty strings instead of Nothing, so formatting or
        ''' comparing a new summary needs no null checks.
        ''' </summary>
        Public Sub New()
            NormalisedArtist = ""
            NormalisedTitle = ""
            Notes = ""
        End Sub

        ''' <summary>
        ''' Lets a caller tell a stored preference apart from an empty result. The numeric fields
        ''' default to zero either way, so zero alone cannot show that nothing was found.
        ''' </summary>
        Public Property PreferenceFound As Boolean
            Get
                Return _PreferenceFound
            End Get
            Set(value As Boolean)
                _PreferenceFound = value
            End Set
        End Property

        Public Property SingerSongPreferenceID As Integer
            Get
                Return _SingerSongPreferenceID
            End Get
            Set(value As Integer)
                _SingerSongPreferenceID = value
            End Set
        End Property

        Public Property SingerID As Integer
            Get
                Return _SingerID
            End Get
            Set(value As Integer)
                _SingerID = value
            End Set
        End Property

        Public Property NormalisedArtist As String
            Get
                Return _NormalisedArtist
            End Get
            Set(value As String)
                _NormalisedArtist = value
            End Set
        End Property

        Public Property NormalisedTitle As String
            Get
                Return _NormalisedTitle
            End Get
            Set(value As String)
                _NormalisedTitle = value
            End Set
        End Property

        ''' <summary>
        ''' This is a signed offset. Zero means no change, matching how the repertoire summary reads
        ''' KeyChange.
        ''' </summary>
        Public Property PreferredKeyChange As Integer
            Get
                Return _PreferredKeyChange
            End Get
            Set(value As Integer)
                _PreferredKeyChange = value
            End Set
        End Property

        Public Property PreferredTempoChange As Integer
            Get
                Return _PreferredTempoChange
            End Get
            Set(value As Integer)
                _PreferredTempoChange = value
            End Set
        End Property

        Public Property Notes As String
            Get
                Return _Notes
            End Get
            Set(value As String)
                _Notes = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' SettingsFound separates "no stored settings" from "stored settings that are both zero". Both
    ''' cases have KeyChange and TempoChange equal to 0.
    ''' </summary>
    Public Class StoredAudioSettings
        Public Property SettingsFound As Boolean
        Public Property KeyChange As Integer
        Public Property TempoChange As Integer
    End Class

    ' -----------------------------------------------------------------------
    ' SINGER REPERTOIRE LIST / HISTORY HELPERS
    ' -----------------------------------------------------------------------
    Public Class SingerRepertoireSingerSummary
        ''' <summary>
        ''' Carries one singer row for the repertoire list. It holds counts of saved versions and
        ''' performances plus the last-used text.
        ''' </summary>
        Public Property SingerID As Integer
        Public Property DisplayName As String = ""
        Public Property PresenterDisplayName As String = ""
        Public Property RepertoireVersionCount As Integer
        Public Property TotalPerformances As Integer
        Public Property LastUsed As String = ""

        ' -------------------------------------------------------------------
        ' SHORT PRESENTER NAME HELPER
        ' -------------------------------------------------------------------
        ' Returns the short presenter-safe name first when available, while
        ' keeping DisplayName as the main internal singer identity.
        ' -------------------------------------------------------------------
        Public ReadOnly Property SingerNameForPresenter As String
            Get
                ' Both null and whitespace-only presenter names fall back. For example,
                ' PresenterDisplayName "   " returns DisplayName unchanged.
                If String.IsNullOrWhiteSpace(PresenterDisplayName) Then
                    Return DisplayName
                End If

                Return PresenterDisplayName
            End Get
        End Property
    End Class

    Public Class SingerRepertoireSongSummary
        Public Property TrackID As Integer
        Public Property DiscCode As String = ""
        ''' <summary>
        ''' Defaults to "MP3G", so a row whose media type is never set is shown as MP3+G.
        ''' </summary>
        Public Property MediaType As String = "MP3G"
        Public Property Artist As String = ""
        Public Property Title As String = ""
        Public Property TimesSung As Integer
        Public Property LastSung As String = ""
        Public Property KeyChange As Integer
        Public Property TempoChange As Integer

        ' -------------------------------------------------------------------
        ' PRESENTER MEDIA TYPE HELPER
        ' -------------------------------------------------------------------
        ' Normalises the stored media type when showing repertoire summaries
        ' to presenters. MP4 stays MP4, while other values are treated as the
        ' normal MP3+G case.
        ' -------------------------------------------------------------------
        Public ReadOnly Property MediaTypeForPresenter As String
            Get
                ' A null MediaType becomes empty text, and the value is trimmed and compared
                ' without regard to case. For example, " mp4 " gives "MP4", while "MP3G", "" or
                ' any other text falls through to "MP3+G".
                If String.Equals(If(MediaType, "").Trim(), "MP4", StringComparison.OrdinalIgnoreCase) Then
                    Return "MP4"
                End If

                Return "MP3+G"
            End Get
        End Property

        ' -------------------------------------------------------------------
        ' SAVED AUDIO DISPLAY HELPER
        ' -------------------------------------------------------------------
        ' Summarises the saved repertoire audio preference in one short label
        ' for grid display. Zero-value settings are shown as Normal.
        ' -------------------------------------------------------------------

        Public ReadOnly Property Audio As String
            Get
                ' Both offsets at zero return "Normal" straight away. Otherwise only the non-zero
                ' parts are listed.
                If KeyChange = 0 AndAlso TempoChange = 0 Then
                    Return "Normal"
                End If

                ' Builds the label from the parts that apply and joins them with " | ". For
                ' example, KeyChange 2 and TempoChange -5 give "Key +2 | Tempo -5%". KeyChange 0
                ' and TempoChange 10 give just "Tempo +10%".
                Dim audioParts As List(Of String) = New List(Of String)()

                If KeyChange <> 0 Then
                    audioParts.Add("Key " & FormatSignedValue(KeyChange))
                End If

                If TempoChange <> 0 Then
                    audioParts.Add("Tempo " & FormatSignedValue(TempoChange) & "%")
                End If

                Return String.Join(" | ", audioParts)
            End Get
        End Property

        ''' <summary>
        ''' Adds "+" only to positive values, because negative numbers already carry "-" from
        ''' ToString. For example, 3 gives "+3", -3 gives "-3" and 0 gives "0".
        ''' </summary>
        Private Shared Function FormatSignedValue(ByVal NumericValue As Integer) As String
            If NumericValue > 0 Then
                Return "+" & NumericValue.ToString()
            End If

            Return NumericValue.ToString()
        End Function

    End Class

    ''' <summary>
    ''' Carries one candidate singer for the venue name match list. It holds how often that record
    ''' was used at the venue and when.
    ''' </summary>
    Public Class VenueSingerNameMatchSummary
        Public Property SingerID As Integer
        Public Property DisplayName As String = ""
        Public Property TimesUsedAtVenue As Integer
        Public Property LastUsed As String = ""

        ' -------------------------------------------------------------------
        ' TESTER-FACING NAME/ID HELPER
        ' -------------------------------------------------------------------
        ' Keeps venue singer presets clear when two records share the same
        ' displayed name. The internal SingerID remains visible as a label.
        ' -------------------------------------------------------------------
        Public ReadOnly Property PresenterDisplayName As String
            Get
                ' Adds the ID to the name so two records with the same name look different. For
                ' example, DisplayName "Guest" with SingerID 12 gives "Guest (#12)".
                Return DisplayName & " (#" & SingerID.ToString() & ")"
            End Get
        End Property
    End Class

    ' -----------------------------------------------------------------------
    ' FACTORY RESET ONLINE VENUE CANDIDATE
    ' -----------------------------------------------------------------------
    ' Holds the currently assigned venue and PrivateApiKey before local
    ' Factory Reset clears venue identity from the database.
    ' -----------------------------------------------------------------------
    Public Class FactoryResetOnlineVenueCandidate
        Public Property VenueID As Integer
        Public Property VenueName As String
        Public Property VenueCode As String
        Public Property VenueStatus As String
        Public Property PrivateApiKey As String

        ''' <summary>
        ''' True only when the key has at least one non-whitespace character. Null, empty and blank
        ''' keys all count as absent.
        ''' </summary>
        Public ReadOnly Property HasPrivateApiKey As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(PrivateApiKey)
            End Get
        End Property

        ''' <summary>
        ''' This looks only at VenueCode and VenueStatus, not at HasPrivateApiKey, so callers that
        ''' need the key must check it on their own.
        ''' </summary>
        Public ReadOnly Property ShouldRetireOnline As Boolean
            Get
                ' A blank or null venue code means there is nothing to retire online.
                If String.IsNullOrWhiteSpace(VenueCode) Then Return False
                ' The status check ignores case, so "retired" also returns False. A null status
                ' does not equal "Retired", so a venue with a code and no status returns True.
                If String.Equals(VenueStatus, "Retired", StringComparison.OrdinalIgnoreCase) Then Return False
                Return True
            End Get
        End Property
    End Class

    ' -----------------------------------------------------------------------
    ' AUDIENCE MESSAGE DATA HELPERS
    ' -----------------------------------------------------------------------
    Public Class AudienceMessageSummary
        Public Property AudienceMessageID As Integer
        Public Property MessageText As String = ""

        ''' <summary>
        ''' Returning the text lets list and combo controls show the message directly when the
        ''' summary objects are bound as items.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return MessageText
        End Function
    End Class

    ' -----------------------------------------------------------------------
    ' FILL MUSIC DATA HELPERS
    ' -----------------------------------------------------------------------

    ' Fill Music playlist track row returned to Fill Music form grids.
    Public Class FillMusicTrackSummary
        ''' <summary>
        ''' Holds one track row for the Fill Music grids. DurationSeconds is the stored length in
        ''' whole seconds.
        ''' </summary>
        Public Property FillMusicTrackID As Integer
        Public Property FilePath As String = ""
        Public Property FileName As String = ""
        Public Property Artist As String = ""
        Public Property Title As String = ""
        Public Property DurationSeconds As Integer

        ''' <summary>
        ''' Uses FormatDurationForPresenter, the same helper as FillMusicPlaylistTrackSummary, so
        ''' both grids show durations in one format.
        ''' </summary>
        Public ReadOnly Property DurationDisplay As String
            Get
                Return FormatDurationForPresenter(DurationSeconds)
            End Get
        End Property
    End Class

    ' Fill Music playlist header returned to Fill Music form playlist selector.
    Public Class FillMusicPlaylistSummary
        ''' <summary>
        ''' TrackCount and IsDefault are read straight from the query. This class does not count
        ''' tracks or enforce a single default.
        ''' </summary>
        Public Property FillMusicPlaylistID As Integer
        Public Property PlaylistName As String = ""
        Public Property TrackCount As Integer
        Public Property IsDefault As Boolean
    End Class

    ' Fill Music playlist-track row returned to the Playlist Contents grid.
    Public Class FillMusicPlaylistTrackSummary
        ''' <summary>
        ''' This row carries three IDs: FillMusicPlaylistTrackID for the link row itself, and
        ''' FillMusicPlaylistID and FillMusicTrackID for the playlist and track it joins. SortOrder
        ''' gives the track's place within that playlist.
        ''' </summary>
        Public Property FillMusicPlaylistTrackID As Integer
        Public Property FillMusicPlaylistID As Integer
        Public Property FillMusicTrackID As Integer
        Public Property SortOrder As Integer
        Public Property FilePath As String = ""
        Public Property FileName As String = ""
        Public Property Artist As String = ""
        Public Property Title As String = ""
        Public Property DurationSeconds As Integer

        Public ReadOnly Property DurationDisplay As String
            Get
                ' Uses the shared duration formatter, so a track shows the same duration text here
                ' as in FillMusicTrackSummary.
                Return FormatDurationForPresenter(DurationSeconds)
            End Get
        End Property
    End Class

    ' Private sync carrier for prepared Fill Music track items.
    Partial Private Class PreparedFillMusicTrackSyncItem

        ''' <summary>
        ''' Sets the four text properties to empty strings so a prepared sync item can be compared
        ''' or written before every field has been filled.
        ''' </summary>
        Public Sub New()
            FilePath = ""
            FileName = ""
            Artist = ""
            Title = ""
        End Sub
    End Class

End Class

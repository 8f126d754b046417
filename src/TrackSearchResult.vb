''' <summary>
''' Holds one track found by a search and formats two fields for display: the media type becomes one
''' of three labels and the duration becomes a clock-style string.
''' </summary>
Public Class TrackSearchResult
    Public Property TrackID As Integer
    Public Property DiscCode As String = ""
    Public Property MediaType As String = "MP3G"
    Public Property Artist As String = ""
    Public Property Title As String = ""
    Public Property DurationSeconds As Integer = 0
    Public Property LastKeyChange As Integer
    Public Property LastTempoChange As Integer

    Public ReadOnly Property MediaTypeForPresenter As String
        Get
            Dim raw As String = If(MediaType, "").Trim()
            If String.Equals(raw, "MP4", StringComparison.OrdinalIgnoreCase) Then Return "MP4"
            ' Matching ignores case, so "zipmp3g" also shows as Zip; anything else that is not
            ' MP4, including blank or null, shows as MP3+G.
            If String.Equals(raw, "Zip", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(raw, "ZIP", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(raw, "ZIPMP3G", StringComparison.OrdinalIgnoreCase) Then Return "Zip"
            Return "MP3+G"
        End Get
    End Property

    Public ReadOnly Property LengthForPresenter As String
        Get
            If DurationSeconds <= 0 Then Return ""
            Dim ts As TimeSpan = TimeSpan.FromSeconds(DurationSeconds)
            ' Zero or negative durations give an empty string. 3725 seconds shows as 1:02:05 with
            ' unpadded hours, and 125 shows as 02:05.
            If ts.TotalHours >= 1 Then
                Dim totalHours As Integer = CInt(Math.Floor(ts.TotalHours))
                Return totalHours.ToString() & ":" & ts.Minutes.ToString("00") & ":" & ts.Seconds.ToString("00")
            End If
            Return ts.Minutes.ToString("00") & ":" & ts.Seconds.ToString("00")
        End Get
    End Property

End Class

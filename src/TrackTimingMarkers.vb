' Holds timing data for a track (duration, loudness levels sampled every 0.1 s, lyric span) and
' the file sizes and UTC write times needed to tell whether that data still matches its source
' files. Matches checks separate audio and graphics files, while MatchesArchive checks one archive
' file plus its entry names. Bounds builds on AudioBounds, widening the span with the lyric times
' and then applying the held flag.
Imports System
Imports System.IO
Imports System.Linq

Public Class TrackTimingMarkers

    Public Property Version As Integer = 1
    Public Property Duration As Double
    Public Property Levels As Single()

    Public Property LyricStart As Double = -1
    Public Property LyricEnd As Double = -1
    Public Property GraphicsStatus As String = "Unknown"

    Public Property AudioHash As String
    Public Property GraphicsHash As String

    ' Fast validation only.
    Public Property AudioSize As Long
    Public Property GraphicsSize As Long
    Public Property AudioTicks As Long
    Public Property GraphicsTicks As Long

    ' Archive-based validation.
    Public Property ArchiveSize As Long
    Public Property ArchiveTicks As Long
    Public Property ArchiveHash As String
    Public Property AudioEntry As String
    Public Property GraphicsEntry As String

    Public Function MatchesArchive(archive As String, audioName As String, graphicsName As String) As Boolean
        Dim ai As New FileInfo(archive)

        ' Any Version other than 1 fails at once, as does a missing archive or a size mismatch,
        ' before timestamps or entry names are compared.
        If Version <> 1 OrElse Not ai.Exists OrElse ai.Length <> ArchiveSize Then Return False
        If ai.LastWriteTimeUtc.Ticks <> ArchiveTicks Then Return False
        If Not String.Equals(AudioEntry, audioName, StringComparison.OrdinalIgnoreCase) Then Return False

        Return String.Equals(GraphicsEntry, graphicsName, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function Matches(audio As String, graphics As String) As Boolean
        Dim ai As New FileInfo(audio)
        Dim gi As New FileInfo(graphics)

        If Version <> 1 OrElse Not ai.Exists OrElse Not gi.Exists OrElse ai.Length <> AudioSize OrElse gi.Length <> GraphicsSize Then Return False
        If ai.LastWriteTimeUtc.Ticks <> AudioTicks Then Return False

        Return gi.LastWriteTimeUtc.Ticks = GraphicsTicks
    End Function

    Public Function AudioBounds(threshold As Single) As (Double, Double)
        ' Each level covers 0.1 s. With Levels = {0, 0.5, 0.6, 0} and threshold 0.5, s = 1 and e =
        ' 2, giving (0.1, 0.3), with the end capped at Duration.
        Dim s = Array.FindIndex(Levels, Function(v) v >= threshold)
        Dim e = Array.FindLastIndex(Levels, Function(v) v >= threshold)

        ' If no sample reaches the threshold, the whole track (0, Duration) is returned.
        If s < 0 OrElse e < s Then Return (0, Duration)
        Return (s * 0.1, Math.Min(Duration, (e + 1) * 0.1))
    End Function

    Public Function Bounds(threshold As Single, held As Boolean) As (Double, Double)
        Dim b = AudioBounds(threshold)

        ' Lyric times are used only when the status is "Estimated" and they form a valid span
        ' inside Duration.
        If GraphicsStatus = "Estimated" AndAlso LyricStart >= 0 AndAlso LyricEnd >= LyricStart AndAlso LyricEnd <= Duration Then
            b.Item1 = Math.Min(b.Item1, LyricStart)
            ' The end moves only when the lyrics run past the audio end, and then to one second
            ' after them, capped at Duration.
            If LyricEnd > b.Item2 Then b.Item2 = Math.Min(Duration, LyricEnd + 1)
        End If

        If held Then b.Item2 = Duration

        Return b
    End Function

End Class

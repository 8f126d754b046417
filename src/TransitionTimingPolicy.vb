''' <summary>
''' Computes transition timing: the delay before karaoke starts, the point where audible intro
''' begins, and the end of a fill span. Each result is clamped so it never goes below zero.
''' </summary>
Module TransitionTimingPolicy
    Friend Const IntroThreshold As Single = 0.004F
    Friend Const FillFadeMilliseconds As Integer = 3000
    Friend Const OutputSafetyMilliseconds As Integer = 350
    Friend Function KaraokeStartDelay(startMilliseconds As Double, rate As Double, introFill As Boolean) As Integer
        ' With intro fill, start 2000 at rate 2 counts as 1000 ms already played, so the delay is
        ' 3350. The rate is floored at 0.01 so the division stays finite.
        Dim musicMovingAhead As Double = If(introFill, Math.Max(0, startMilliseconds) / Math.Max(0.01, rate), 0)
        Return CInt(Math.Ceiling(Math.Max(0, 4350.0 - musicMovingAhead)))
    End Function
    Friend Function IntroStart(levels As Single(), lyricStart As Double, useLyrics As Boolean) As Double
        If levels Is Nothing OrElse levels.Length = 0 Then Return 0
        Dim firstToneIndex = Array.FindIndex(levels, Function(value) value >= IntroThreshold)
        If firstToneIndex < 0 Then Return 0
        Dim introStartSeconds = Math.Max(0, firstToneIndex * 0.1 - 0.1)
        If useLyrics AndAlso lyricStart >= 0 Then introStartSeconds = Math.Min(introStartSeconds, lyricStart)
        Return introStartSeconds
    End Function
    Friend Function FillEnd(effective As Double, total As Double) As Double
        If effective > 0 AndAlso effective <= total Then Return effective
        Return Math.Max(0, total)
    End Function
End Module

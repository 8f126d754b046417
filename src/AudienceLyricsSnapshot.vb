''' <summary>
''' Turns a live byte position into the lyrics time to render: TryGetTime calls the position
''' delegate on every use, scales the bytes past the anchor by bytes per second and rate, then
''' applies the delay.
''' </summary>
Friend NotInheritable Class AudienceLyricsSnapshot

    Public ReadOnly Data As Byte()
    Private ReadOnly readPosition As Func(Of Long?)
    Private ReadOnly anchorBytes As Long
    Private ReadOnly anchorTime As TimeSpan
    Private ReadOnly duration As TimeSpan
    Private ReadOnly bytesPerSecond As Integer
    Private ReadOnly rate As Double
    Private ReadOnly delay As Double

    Public Sub New(data As Byte(), position As Func(Of Long?), anchorBytes As Long, anchorTime As TimeSpan, duration As TimeSpan, bytesPerSecond As Integer, rate As Double, delayMilliseconds As Double)
        Me.Data = data
        readPosition = position
        Me.anchorBytes = anchorBytes
        Me.anchorTime = anchorTime
        Me.duration = duration
        Me.bytesPerSecond = bytesPerSecond
        Me.rate = rate
        delay = delayMilliseconds
    End Sub

    Public Function TryGetTime(ByRef time As TimeSpan) As Boolean
        Dim bytePosition = readPosition()
        If Not bytePosition.HasValue OrElse bytesPerSecond <= 0 Then Return False

        ' Example: anchor 10 s at byte 0, position 352,800, 176,400 bytes per second and rate 1.0
        ' give 12 s; the value is clamped to duration, then a 500 ms delay gives 11.5 s, never
        ' below 0.
        Dim seconds = anchorTime.TotalSeconds +
                      CDbl(Math.Max(0L, bytePosition.Value - anchorBytes)) / bytesPerSecond * rate
        seconds = Math.Max(0, Math.Min(duration.TotalSeconds, seconds) - delay / 1000)
        time = TimeSpan.FromSeconds(seconds)
        Return True
    End Function

End Class

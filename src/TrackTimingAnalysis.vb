' Builds a TrackTimingMarkers record for an audio file and its CD+G graphics file, then estimates
' when the sung lyrics start and end. Analyse records each file's size, write time and SHA-256
' hash, and reduces the audio to one RMS level per tenth of a second. ReadWipes replays the CD+G
' packet stream to find colour-to-colour "wipe" highlights. It groups those wipes into
' left-to-right sweeps and sets LyricStart, LyricEnd and GraphicsStatus. Analyse runs Matches last
' and throws if it returns false.
Imports System.Security.Cryptography

Friend Class TrackTimingAnalysis
   Private Class Wipe
      Public T, X, Y As Double
      Public Pair As Integer
   End Class
   Private Class Sweep
      Public First, Last As Double
      Public Pair, Band As Integer
   End Class
   Public Shared Function Analyse(ByVal audio As String, ByVal graphics As String, ByVal cancel As System.Threading.CancellationToken) As TrackTimingMarkers
      Dim a As New IO.FileInfo(audio), g As New IO.FileInfo(graphics),
         m As New TrackTimingMarkers With {.AudioSize = a.Length, .GraphicsSize = g.Length,
         .AudioTicks = a.LastWriteTimeUtc.Ticks, .GraphicsTicks = g.LastWriteTimeUtc.Ticks}
      m.AudioHash = Fingerprint(audio, cancel)
      m.GraphicsHash = Fingerprint(graphics, cancel)
      Dim levels As New List(Of Single)
      Dim block As Integer, samples() As Single, total As Long
      Using r As NAudio.Wave.AudioFileReader = New NAudio.Wave.AudioFileReader(audio)
         ' One block is a tenth of a second of interleaved samples, for example 44100 Hz stereo
         ' gives 8820 samples; the last block may be shorter, so k rather than block is used
         ' below.
         block = CInt(r.WaveFormat.SampleRate * r.WaveFormat.Channels / 10) : ReDim samples(block - 1)
         Do
            cancel.ThrowIfCancellationRequested()
            Dim k As Integer = 0
            ' Read can return fewer samples than asked, so it is repeated until the block is full
            ' or the stream ends.
            Do While k < block
               Dim t As Integer = r.Read(samples, k, block - k)
               If t = 0 Then Exit Do
               k += t
            Loop
            If k = 0 Then Exit Do
            Dim n As Double = 0
            For i = 0 To k - 1
               If Single.IsNaN(samples(i)) OrElse Single.IsInfinity(samples(i)) Then Throw New IO.InvalidDataException("Invalid audio samples")
               n += CDbl(samples(i)) * samples(i)
            Next
            levels.Add(CSng(Math.Sqrt(n / k)))
            total += k
         Loop
         ' total counts interleaved samples, so dividing by rate times channels gives seconds.
         m.Duration = total / (r.WaveFormat.SampleRate * r.WaveFormat.Channels)
      End Using
      If m.Duration <= 0 Then Throw New IO.InvalidDataException("Empty audio")
      m.Levels = levels.ToArray()
      ReadWipes(graphics, m, cancel)
      If Not m.Matches(audio, graphics) Then Throw New IO.IOException("Media changed during analysis; retry this track")
      Return m
   End Function
   Public Shared Function Fingerprint(ByVal path As String, ByVal cancel As System.Threading.CancellationToken) As String
      ' SHA256 rather than IncrementalHash, which both Mono's System.Core and the referenced
      ' System.Security.Cryptography.Algorithms 4.3.0 package define; the hash is the same.
      Using s As IO.FileStream = IO.File.OpenRead(path), h As SHA256 = SHA256.Create()
         Dim b(65535) As Byte, n As Integer
         Do
            cancel.ThrowIfCancellationRequested() : n = s.Read(b, 0, b.Length)
            If n = 0 Then Exit Do Else h.TransformBlock(b, 0, n, Nothing, 0)
         Loop
         ' The empty final block finalises the hash; the result is uppercase hex with the dashes
         ' removed.
         h.TransformFinalBlock(b, 0, 0)
         Return BitConverter.ToString(h.Hash).Replace("-", "")
      End Using
   End Function
   Private Shared Sub ReadWipes(ByVal path As String, ByVal m As TrackTimingMarkers, ByVal cancel As System.Threading.CancellationToken)
      Dim data() As Byte = IO.File.ReadAllBytes(path)
      ' Each CD+G packet is 24 bytes, so any other length means a partial packet.
      If data.LongLength Mod 24 <> 0 Then m.GraphicsStatus = "Unknown: truncated CDG" : Exit Sub
      Dim screen(215, 299) As Integer, borders(15) As Integer, transparent As Integer
      Dim wipes As New List(Of Wipe)
      For i = 0 To data.Length - 24 Step 24
         ' 7200 bytes is one second of packets, so cancellation is checked once per second of
         ' graphics.
         If i Mod 7200 = 0 Then
            cancel.ThrowIfCancellationRequested()
         End If
         ' Only packets whose mode is 9 (CD+G graphics) are interpreted.
         If (data(i) And &H3F) <> 9 Then Continue For
         Dim command As Integer = data(i + 1) And &H3F, p As Integer = i + 4
         Select Case command
            Case 1
               ' A nonzero repeat field marks a resend of a memory preset, which is ignored.
               If (data(p + 1) And &HF) <> 0 Then Continue For
               transparent = data(p) And &HF
               For y = 0 To 215
                  For x = 0 To 299
                     screen(y, x) = transparent
                  Next
               Next
            Case 2
               For y = 0 To 215
                  For x = 0 To 299
                     If y < 12 OrElse y >= 204 OrElse x < 6 OrElse x >= 294 Then screen(y, x) = (data(p) And &HF)
                  Next
               Next
            Case 30, 31
               For index = 0 To 7
                  ' Each colour-table entry joins two 6-bit bytes into a 12-bit value, for example
                  ' 0x3C and 0x0F give (60 << 6) Or 15 = 3855; command 30 fills entries 0-7 and 31
                  ' fills 8-15.
                  borders(If(command = 30, 0, 8) + index) = ((data(p + 2 * index) And &H3F) << 6) Or (data(p + 2 * index + 1) And &H3F)
               Next
            ' Scrolling moves pixels this replay does not track, so the lyric estimate is
            ' abandoned.
            Case 20, 24 : m.GraphicsStatus = "Unknown: scrolling CDG" : Exit Sub
            Case 6, 38
               Dim row As Integer = (data(p + 2) And &H1F) * 12, column As Integer = (data(p + 3) And &H3F) * 6
               If row >= 216 OrElse column >= 300 Then Continue For
               Dim [xor](11, 5) As Integer, pixels As New Dictionary(Of Integer, List(Of (X As Integer, Y As Integer))), [single] As Boolean = True
               For y = 0 To 11
                  For x = 0 To 5
                     Dim color As Integer = If((data(p + 4 + y) And (1 << (5 - x))) <> 0, data(p + 1) And &HF, data(p) And &HF)
                     If command = 38 Then color = color Xor screen(row + y, column + x)
                     ' before and after are colour-table values, so two indices holding the same
                     ' colour compare equal.
                     [xor](y, x) = color : Dim before = borders(screen(row + y, column + x)), after = borders(color), [default] = borders(transparent)
                     ' A pixel that changes to or from the background colour clears [single], so
                     ' the tile counts as a wipe only if every changed pixel moves between two
                     ' non-background colours.
                     If before = [default] <> (after = [default]) Then [single] = False
                     If before <> after Then
                        If before = [default] Then [single] = False
                        ' A 12-bit colour value is below 4096, so before * 4096 + after keys each
                        ' (before, after) pair uniquely; below, \ 4096 and Mod 4096 recover them.
                        Dim pair As Integer = before * 4096 + after
                        If Not pixels.ContainsKey(pair) Then pixels(pair) = New List(Of (X As Integer, Y As Integer))
                        pixels(pair).Add((column + x, row + y))
                     End If
                  Next
               Next
               If [single] Then
                  For Each pixel In pixels
                     If pixel.Value.Count >= 2 Then
                        ' Around the centroid of the changed pixels, a window of ±12 rows and ±3
                        ' columns of the not-yet-updated screen is searched for either colour of
                        ' the pair.
                        Dim x As Integer = CInt(Math.Floor(pixel.Value.Average(Function(q) q.X))), y As Integer = CInt(Math.Floor(pixel.Value.Average(Function(q) q.Y))), top As Integer = 999, bottom As Integer = -1
                        For yy = Math.Max(0, y - 12) To Math.Min(215, y + 12)
                           For xx = Math.Max(0, x - 3) To Math.Min(299, x + 3)
                              Dim color As Integer = borders(screen(yy, xx))
                              If color = pixel.Key \ 4096 OrElse color = pixel.Key Mod 4096 Then top = Math.Min(top, yy) : bottom = Math.Max(bottom, yy)
                           Next
                        Next
                        ' The pair's colours must span at least 7 rows, like a character glyph; T
                        ' is the packet offset in seconds.
                        If bottom - top + 1 >= 7 Then wipes.Add(New Wipe With {.T = i / (75 * 96), .Pair = pixel.Key, .X = pixel.Value.Average(Function(q) q.X), .Y = pixel.Value.Average(Function(q) q.Y)})
                     End If
                  Next
               End If
               ' The screen is written only after the checks above, so before always reflects the
               ' previous state.
               For y = 0 To 11
                  For x = 0 To 5
                     screen(row + y, column + x) = [xor](y, x)
                  Next
               Next
         End Select
      Next
      Dim duration As Double = data.Length / (75 * 96)
      Dim middle As IEnumerable(Of Wipe) = wipes.Where(Function(e) e.T >= duration * 0.15 AndAlso e.T <= duration * 0.85)
      ' Only wipes in the middle 70% of the graphics are counted; a pair's score is the number of
      ' distinct whole seconds in which it wiped.
      Dim touches As Dictionary(Of Integer, Integer) = middle.GroupBy(Function(e) e.Pair).ToDictionary(Function(gp) gp.Key, Function(gp) gp.Select(Function(e) CInt(Math.Floor(e.T))).Distinct().Count()) : If touches.Count = 0 Then Exit Sub
      ' A pair needs at least 8 seconds or 20% of the best pair's score, for example a best score
      ' of 50 sets 10 and a best score of 20 sets 8.
      Dim threshold As Double = Math.Max(8, touches.Values.Max() * 0.2)
      Dim good As HashSet(Of Integer) = touches.Where(Function(k) k.Value >= threshold).Select(Function(k) k.Key).ToHashSet()
      ' Once pairs are chosen, wipes from the whole track are used again.
      Dim actual As List(Of Wipe) = wipes.Where(Function(e) good.Contains(e.Pair)).ToList()
      Dim runs As New List(Of Sweep)
      ' Wipes are grouped by colour pair and 24-row band; GroupBy keeps their time order.
      For Each group In actual.GroupBy(Function(e) (e.Pair, CInt(Math.Floor(e.Y / 24))))
         Dim run As List(Of Wipe) = New List(Of Wipe)()
         For Each w As Wipe In group
            If run.Count > 0 Then
               Dim last As Wipe = run(run.Count - 1)
               ' A gap over 0.8 s, or a jump more than 35 px left after over 0.04 s, starts a new
               ' run.
               If w.T - last.T > 0.8 OrElse (w.X < last.X - 35 AndAlso w.T - last.T > 0.04) Then AddSweep(run, runs) : run.Clear()
            End If
            run.Add(w)
         Next
         AddSweep(run, runs)
      Next
      If runs.Count = 0 Then Exit Sub
      ' Wipes of the same pair within 0.35 s of a sweep's span and 24 px of its band centre are
      ' kept as lyric context.
      Dim context As List(Of Wipe) = actual.Where(Function(e) runs.Any(Function(r) r.Pair = e.Pair AndAlso e.T >= r.First - 0.35 AndAlso e.T <= r.Last + 0.35 AndAlso Math.Abs(e.Y - (r.Band * 24 + 12)) <= 24)).ToList()
      If context.Count = 0 Then Exit Sub
      ' Context is widened by good-pair wipes up to 1 s before and 3 s after it.
      Dim earliest As Double = context.Min(Function(e) e.T), latest As Double = context.Max(Function(e) e.T) : context.AddRange(actual.Where(Function(e) (e.T >= earliest - 1 AndAlso e.T < earliest) OrElse (e.T > latest AndAlso e.T <= latest + 3)))
      m.LyricStart = context.Min(Function(e) e.T) : m.LyricEnd = context.Max(Function(e) e.T)
      If m.LyricEnd > m.Duration Then m.GraphicsStatus = "Unknown: lyrics exceed MP3 duration" : Exit Sub
      m.GraphicsStatus = "Estimated"
   End Sub
   Private Shared Sub AddSweep(ByVal g As List(Of Wipe), ByVal runs As List(Of Sweep))
      ' A run is kept only if it has at least 4 wipes, mostly rightward steps, at least 0.12 s
      ' duration and at least 9 px horizontal spread.
      If g.Count < 4 Then Exit Sub
      Dim first As Wipe = g(0), last As Wipe = g(g.Count - 1), total As Integer, right As Integer
      For i = 1 To g.Count - 1
         Dim d As Double = g(i).X - g(i - 1).X
         ' Steps under 3 px are ignored; for example X 10, 14, 15, 20, 26 gives 3 counted steps,
         ' all rightward, so the ratio is 1.0.
         If Math.Abs(d) < 3 Then Continue For
         total += 1 : If d > 0 Then right += 1
      Next
      If total = 0 OrElse right / total < 0.65 OrElse last.T - first.T < 0.12 OrElse g.Max(Function(e) e.X) - g.Min(Function(e) e.X) < 9 Then Exit Sub
      runs.Add(New Sweep With {.First = first.T, .Last = last.T, .Pair = first.Pair, .Band = CInt(Math.Floor(first.Y / 24))})
   End Sub
End Class

' Decides whether a song's ending should be held for an a cappella finish by combining a user
' mark, automatic detection and a user override. Held is true when the song is marked, or when it
' is detected and not overridden. Toggle flips that effective state by setting either Marked or
' Overridden, and RestoreAutomatic clears both so detection alone decides. Detect scans the last
' 14 seconds of the audio file and checks whether its final samples form a long enough run of
' near-silence.
Imports NAudio.Wave

Friend Class AcapellaEnding
    Friend Const Threshold As Single = 0.001F
    Friend Const RequiredSilenceSeconds As Integer = 12

    Public Property Marked As Boolean
    Public Property Detected As Boolean
    Public Property Overridden As Boolean

    Public ReadOnly Property Held As Boolean
        Get
            ' For example, with Detected true and Overridden false the ending is held; calling
            ' Toggle sets Overridden, so Held becomes false even though Detected stays true.
            Return Marked OrElse (Detected AndAlso Not Overridden)
        End Get
    End Property

    Public Sub Toggle()
        If Held Then
            Marked = False
            Overridden = True
            Return
        End If
        Marked = True
        Overridden = False
    End Sub

    Public Sub RestoreAutomatic()
        Marked = False
        Overridden = False
    End Sub

    Friend Shared Function Detect(path As String) As Boolean?
        'If the singer performs the final ~12 seconds a cappella, catch
        'the tail-AC pattern by looking for digital silence at the end of
        'the file. Returns Nothing when the file can't be analysed.
        Try
            Using reader As New AudioFileReader(path)
                If reader.TotalTime.TotalSeconds < RequiredSilenceSeconds Then Return False
                ' Seeking starts 2 seconds earlier than the required window, so a 200-second file
                ' is read from 186 seconds on.
                reader.CurrentTime = TimeSpan.FromSeconds(Math.Max(0, reader.TotalTime.TotalSeconds - RequiredSilenceSeconds - 2))

                Dim buffer(4095) As Single
                Dim consecutiveSilent As Long = 0
                Do
                    Dim read = reader.Read(buffer, 0, buffer.Length)
                    If read = 0 Then Exit Do
                    For i = 0 To read - 1
                        ' A NaN sample counts as sound, and any sound resets the run, so only the
                        ' silence that ends the file is counted.
                        If Single.IsNaN(buffer(i)) OrElse Math.Abs(buffer(i)) >= Threshold Then
                            consecutiveSilent = 0
                        Else
                            consecutiveSilent += 1
                        End If
                    Next
                Loop
                ' Samples are interleaved across channels, so a 44,100 Hz stereo file needs 44,100
                ' × 2 × 12 = 1,058,400 trailing silent samples.
                Return consecutiveSilent >= CLng(reader.WaveFormat.SampleRate) * CLng(reader.WaveFormat.Channels) * RequiredSilenceSeconds
            End Using
        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent("A cappella tail analysis unavailable: " & ex.Message)
            Return Nothing
        End Try
    End Function
End Class

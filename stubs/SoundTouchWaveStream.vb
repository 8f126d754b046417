' Stand-in for SoundTouch.Net's SoundTouchWaveStream, which is not to be had here. Tempo is real:
' the float samples are resampled, so output time = track time / (1 + TempoChange / 100). Pitch is
' kept as a value only; pitch shifting is not rebuilt.
Imports NAudio.Wave

Namespace Global.SoundTouch.Net.NAudioSupport

    Public Class SoundTouchWaveStream
        Inherits WaveStream

        Private ReadOnly Source As WaveStream
        ''' <summary>Flush and seeks come from the UI thread while the output reads on its own.</summary>
        Private ReadOnly Gate As New Object()
        Private ReadOnly Channels As Integer
        Private Frames As Single() = New Single() {}
        Private FrameCount As Integer
        ''' <summary>Read position, in frames, inside Frames.</summary>
        Private Cursor As Double

        Public Property PitchSemiTones As Double
        Public Property TempoChange As Double

        Public Sub New(source As WaveStream)
            Me.Source = source
            Channels = source.WaveFormat.Channels
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return Source.WaveFormat
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return Source.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return Source.Position
            End Get
            Set(value As Long)
                SyncLock Gate
                    Source.Position = value
                    Flush()
                End SyncLock
            End Set
        End Property

        ''' <summary>Drops what was read ahead, after a seek of the source.</summary>
        Public Overrides Sub Flush()
            SyncLock Gate
                FrameCount = 0
                Cursor = 0
            End SyncLock
        End Sub

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            SyncLock Gate
                Return ReadResampled(buffer, offset, count)
            End SyncLock
        End Function

        Private Function ReadResampled(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Dim Rate As Double = Math.Max(0.1, 1.0 + TempoChange / 100.0)
            Dim OutFrames As Integer = count \ (4 * Channels)
            Dim Output(OutFrames * Channels - 1) As Single
            Dim Written As Integer = 0
            Do While Written < OutFrames
                If Cursor + 1 >= FrameCount AndAlso Not Refill() AndAlso Cursor >= FrameCount Then Exit Do
                Dim Index As Integer = CInt(Math.Floor(Cursor))
                Dim Fraction As Single = CSng(Cursor - Index)
                Dim NextIndex As Integer = Math.Min(Index + 1, FrameCount - 1)
                For C As Integer = 0 To Channels - 1
                    Dim A As Single = Frames(Index * Channels + C)
                    Output(Written * Channels + C) = A + (Frames(NextIndex * Channels + C) - A) * Fraction
                Next
                Written += 1
                Cursor += Rate
            Loop
            System.Buffer.BlockCopy(Output, 0, buffer, offset, Written * Channels * 4)
            Return Written * Channels * 4
        End Function

        ''' <summary>Keeps the unread tail and appends the next block of the source.</summary>
        Private Function Refill() As Boolean
            Dim Keep As Integer = Math.Max(0, FrameCount - CInt(Math.Floor(Cursor)))
            Dim Block(4096 * Channels * 4 - 1) As Byte
            Dim Count As Integer = Source.Read(Block, 0, 4096 * Channels * 4)
            Dim NewFrames As Integer = Count \ (4 * Channels)
            If NewFrames = 0 Then Return False
            Dim Combined((Keep + NewFrames) * Channels - 1) As Single
            Array.Copy(Frames, (FrameCount - Keep) * Channels, Combined, 0, Keep * Channels)
            System.Buffer.BlockCopy(Block, 0, Combined, Keep * Channels * 4, NewFrames * Channels * 4)
            Cursor -= FrameCount - Keep
            Frames = Combined
            FrameCount = Keep + NewFrames
            Return True
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Source.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace

Namespace Global.SoundTouch
End Namespace

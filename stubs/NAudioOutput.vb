' Stand-in for NAudio's Windows audio output (WaveOutEvent, WaveOut, WaveOutCapabilities), which
' calls winmm.dll. There is no sound device here: the output pulls its provider at real-time pace
' into no device, so GetPosition advances with the bytes played.
Imports System.Threading

Namespace Global.NAudio.Wave

    Public Structure WaveOutCapabilities
        Public ProductName As String
    End Structure

    Public NotInheritable Class WaveOut
        ''' <summary>No sound devices exist on this machine.</summary>
        Public Shared ReadOnly Property DeviceCount As Integer
            Get
                ' Always zero in this stub, while NAudio asks winmm for the number of audio output
                ' devices that are present.
                Return 0
            End Get
        End Property

        Public Shared Function GetCapabilities(devNumber As Integer) As WaveOutCapabilities
            ' Throws for every device number in this stub, while NAudio queries winmm for the
            ' device and reports a failure as an MmException rather than an
            ' ArgumentOutOfRangeException.
            Throw New ArgumentOutOfRangeException(NameOf(devNumber), "No audio output devices.")
        End Function
    End Class

    Public Class WaveOutEvent
        Implements IWavePlayer, IWavePosition

        Private ReadOnly Gate As New Object()
        Private Provider As IWaveProvider
        Private Worker As Thread
        Private State As PlaybackState = PlaybackState.Stopped
        Private PlayedBytes As Long
        Private StopRequested As Boolean

        Public Property DeviceNumber As Integer = -1
        Public Property DesiredLatency As Integer = 300
        Public Property NumberOfBuffers As Integer = 2
        ''' <summary>
        ''' Only stored in this stub: the worker never scales the samples by it, and values outside
        ''' 0 to 1 are accepted, while NAudio applies the volume to the output device.
        ''' </summary>
        Public Property Volume As Single = 1.0F Implements IWavePlayer.Volume

        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped

        Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
            Get
                Return State
            End Get
        End Property

        Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat, IWavePosition.OutputWaveFormat
            Get
                Return If(Provider Is Nothing, Nothing, Provider.WaveFormat)
            End Get
        End Property

        Public Sub Init(waveProvider As IWaveProvider) Implements IWavePlayer.Init
            If State <> PlaybackState.Stopped Then Throw New InvalidOperationException("Can't re-initialize during playback")
            Provider = waveProvider
            PlayedBytes = 0
        End Sub

        Public Function GetPosition() As Long Implements IWavePosition.GetPosition
            SyncLock Gate
                Return PlayedBytes
            End SyncLock
        End Function

        Public Sub Play() Implements IWavePlayer.Play
            If Provider Is Nothing Then Throw New InvalidOperationException("Must call Init first")
            SyncLock Gate
                If State = PlaybackState.Playing Then Return
                State = PlaybackState.Playing
                If Worker IsNot Nothing Then
                    Monitor.PulseAll(Gate)
                    Return
                End If
                StopRequested = False
                ' As winmm's reset after Stop, a new run counts its position from zero.
                PlayedBytes = 0
                Worker = New Thread(AddressOf PlaybackThread) With {.IsBackground = True, .Name = "WaveOutEvent stand-in"}
            End SyncLock
            Worker.Start()
        End Sub

        Public Sub Pause() Implements IWavePlayer.Pause
            SyncLock Gate
                If State = PlaybackState.Playing Then State = PlaybackState.Paused
            End SyncLock
        End Sub

        ' As in NAudio, Stop returns at once and the worker raises PlaybackStopped when it has
        ' finished. Waiting for the worker here would block a caller holding a lock that the
        ' PlaybackStopped handler needs.
        Public Sub [Stop]() Implements IWavePlayer.Stop
            SyncLock Gate
                If State = PlaybackState.Stopped AndAlso Worker Is Nothing Then Return
                State = PlaybackState.Stopped
                StopRequested = True
                Monitor.PulseAll(Gate)
            End SyncLock
        End Sub

        Private Sub PlaybackThread()
            Dim Failure As Exception = Nothing
            Try
                Dim Format As WaveFormat = Provider.WaveFormat
                Dim ChunkMilliseconds As Integer = Math.Max(10, DesiredLatency \ Math.Max(1, NumberOfBuffers))
                Dim ChunkBytes As Integer = Math.Max(Format.BlockAlign, Format.AverageBytesPerSecond * ChunkMilliseconds \ 1000)
                ChunkBytes -= ChunkBytes Mod Format.BlockAlign
                Dim Buffer(ChunkBytes - 1) As Byte
                Dim Clock As Stopwatch = Stopwatch.StartNew()
                Dim ClockBytes As Long = 0
                Do
                    SyncLock Gate
                        Do While State = PlaybackState.Paused AndAlso Not StopRequested
                            Monitor.Wait(Gate)
                            Clock.Restart()
                            ClockBytes = 0
                        Loop
                        If StopRequested Then Exit Do
                    End SyncLock
                    Dim Count As Integer = Provider.Read(Buffer, 0, ChunkBytes)
                    If Count <= 0 Then Exit Do
                    ClockBytes += Count
                    Dim DueMilliseconds As Long = ClockBytes * 1000L \ Format.AverageBytesPerSecond
                    Dim WaitMilliseconds As Long = DueMilliseconds - Clock.ElapsedMilliseconds
                    If WaitMilliseconds > 0 Then
                        SyncLock Gate
                            If Not StopRequested Then Monitor.Wait(Gate, CInt(WaitMilliseconds))
                        End SyncLock
                    End If
                    SyncLock Gate
                        PlayedBytes += Count
                    End SyncLock
                Loop
            Catch ex As Exception
                Failure = ex
            Finally
                SyncLock Gate
                    State = PlaybackState.Stopped
                    Worker = Nothing
                End SyncLock
            End Try
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(Failure))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

End Namespace

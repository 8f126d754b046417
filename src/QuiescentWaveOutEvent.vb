' Wraps an NAudio WaveOutEvent so playback can be stopped, restarted and disposed without racing
' the output's background worker. Every state change takes the Gate lock. WorkerActive records
' whether the worker is still running, and a Play that arrives after a stop but before the worker
' reports it is held as RestartPending and carried out from the worker's PlaybackStopped handler.
' Retire stops output and leaves disposal of the device and any handed-over resources to whichever
' of Retire or the worker handler runs last. Generation rises on each Play and Retire, so a stop
' notice posted through the captured context is dropped once it is stale.
Imports System.Threading
Imports NAudio.Wave

Friend NotInheritable Class QuiescentWaveOutEvent
    Implements IDisposable

    Private ReadOnly Gate As New Object()
    Private ReadOnly WaveOutput As WaveOutEvent
    Private ReadOnly Context As SynchronizationContext
    Private ReadOnly Log As Action(Of String)
    Private ReadOnly RetainedResources As New List(Of IDisposable)()
    ''' <summary>
    ''' True from a successful WaveOutput.Play until WorkerStopped runs. While it is set, Init is
    ''' refused and Retire leaves disposal to the worker handler.
    ''' </summary>
    Private WorkerActive As Boolean
    ''' <summary>
    ''' A Play deferred because the worker had not yet reported its stop. Pause, Stop, Retire and
    ''' WorkerStopped clear it.
    ''' </summary>
    Private RestartPending As Boolean
    Private Retired As Boolean
    ''' <summary>
    ''' Separate from Retired: Retired is set at once, but Cleaned only becomes true once disposal
    ''' has actually happened, which makes Cleanup run its work a single time.
    ''' </summary>
    Private Cleaned As Boolean
    ''' <summary>
    ''' The worker handler snapshots this value and the posted callback compares against it. An
    ''' intervening Play or Retire therefore suppresses a stop notice that would otherwise arrive
    ''' late.
    ''' </summary>
    Private Generation As Long

    Public Sub New(Optional logger As Action(Of String) = Nothing)
        Log = logger
        ' Clearing the current context while the output is built stops it from capturing the
        ' caller's context, so WorkerStopped is not marshalled and this class posts through
        ' Context itself. The Finally restores the caller's context even if construction throws.
        Context = SynchronizationContext.Current
        Try
            SynchronizationContext.SetSynchronizationContext(Nothing)
            WaveOutput = New WaveOutEvent()
        Finally
            SynchronizationContext.SetSynchronizationContext(Context)
        End Try
        AddHandler WaveOutput.PlaybackStopped, AddressOf WorkerStopped
    End Sub

    Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)

    Friend Property FillEnvelope As FillTransitionEnvelope

    Public Property DeviceNumber As Integer
        Get
            Return WaveOutput.DeviceNumber
        End Get
        Set(value As Integer)
            WaveOutput.DeviceNumber = value
        End Set
    End Property

    Public Property Volume As Single
        Get
            Return WaveOutput.Volume
        End Get
        Set(value As Single)
            WaveOutput.Volume = value
        End Set
    End Property

    Public ReadOnly Property PlaybackState As NAudio.Wave.PlaybackState
        Get
            SyncLock Gate
                ' While a restart is pending, the underlying output still reads Stopped, so
                ' callers are told Playing to match the Play they already issued.
                If RestartPending Then Return NAudio.Wave.PlaybackState.Playing
                Return WaveOutput.PlaybackState
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property OutputWaveFormat As WaveFormat
        Get
            Return WaveOutput.OutputWaveFormat
        End Get
    End Property

    Public Function GetPosition() As Long
        Return WaveOutput.GetPosition()
    End Function

    Public Function TryGetLyricsPosition(ByRef position As Long) As Boolean
        ' Uses TryEnter rather than waiting, so a caller polling the position never blocks behind
        ' Init, Retire or the worker handler. A False result leaves position unchanged.
        If Not Monitor.TryEnter(Gate) Then Return False
        Try
            If Retired OrElse Cleaned Then Return False
            position = WaveOutput.GetPosition()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Monitor.Exit(Gate)
        End Try
    End Function

    Public Sub Init(provider As IWaveProvider)
        SyncLock Gate
            If Retired Then Throw New ObjectDisposedException("QuiescentWaveOutEvent")
            If WorkerActive Then Throw New InvalidOperationException("Playback worker is still active.")
            ' With a fill envelope, latency is raised to 300 ms and the provider is wrapped before
            ' the output is initialised.
            If FillEnvelope IsNot Nothing Then WaveOutput.DesiredLatency = 300
            WaveOutput.Init(If(FillEnvelope Is Nothing, provider, FillEnvelope.Wrap(provider)))
        End SyncLock
    End Sub

    Public Sub Play()
        SyncLock Gate
            If Retired Then Throw New ObjectDisposedException("QuiescentWaveOutEvent")
            Generation += 1
            ' Playing after a Stop whose worker has not finished would overlap the ending worker.
            ' For example, a Stop immediately followed by Play sets RestartPending, and the actual
            ' Play runs inside WorkerStopped.
            If WorkerActive AndAlso WaveOutput.PlaybackState = NAudio.Wave.PlaybackState.Stopped Then
                RestartPending = True
                Return
            End If
            StartOrResume()
        End SyncLock
    End Sub

    Private Sub StartOrResume()
        ' If Play throws, the previous flag is restored so a failed start neither blocks Init nor
        ' defers cleanup to a worker that never ran.
        Dim previous = WorkerActive
        WorkerActive = True
        Try
            WaveOutput.Play()
        Catch ex As Exception
            WorkerActive = previous
            Throw
        End Try
    End Sub

    Public Sub Pause()
        SyncLock Gate
            If Retired Then Return
            RestartPending = False
            WaveOutput.Pause()
        End SyncLock
    End Sub

    Public Sub [Stop]()
        SyncLock Gate
            If Retired Then Return
            RestartPending = False
            WaveOutput.Stop()
        End SyncLock
    End Sub

    Public Sub Retire(ParamArray ownedResources As IDisposable())
        SyncLock Gate
            If Retired Then Return
            For Each resource In ownedResources
                ' Duplicates within one call are dropped by reference identity so no resource is
                ' disposed twice; later Retire calls return early and add nothing.
                If resource IsNot Nothing AndAlso Not RetainedResources.Exists(Function(item) ReferenceEquals(item, resource)) Then
                    RetainedResources.Add(resource)
                End If
            Next
            Retired = True
            Generation += 1
            RestartPending = False
            ' A failed stop is logged rather than thrown so retirement still completes. Resources
            ' stay held until the worker reports its end.
            Try
                WaveOutput.Stop()
            Catch ex As Exception
                Report("Audio retirement stop failed; retaining resources until worker completion: " & ex.ToString())
            End Try
            ' With no worker running, disposal happens now; otherwise WorkerStopped performs it
            ' after the worker ends.
            If Not WorkerActive Then Cleanup()
        End SyncLock
    End Sub

    Private Sub WorkerStopped(sender As Object, e As StoppedEventArgs)
        Dim completedGeneration As Long
        SyncLock Gate
            WorkerActive = False
            If Retired Then
                Cleanup()
                Return
            End If
            ' If the deferred restart succeeds, no stop is reported. If it throws, the error
            ' replaces the stop arguments so subscribers see why playback did not resume.
            If RestartPending Then
                RestartPending = False
                Try
                    StartOrResume()
                    Return
                Catch ex As Exception
                    e = New StoppedEventArgs(ex)
                End Try
            End If
            completedGeneration = Generation
        End SyncLock
        Dim callback As New SendOrPostCallback(
            Sub(state)
                SyncLock Gate
                    ' Checked again at delivery time. If the worker stopped at Generation 4 and a
                    ' Play raised it to 5 before the post ran, the event is skipped.
                    If Retired OrElse Generation <> completedGeneration Then Return
                End SyncLock
                RaiseEvent PlaybackStopped(Me, e)
            End Sub)
        ' Without a captured context, the event is raised directly on the thread that reported the
        ' stop.
        If Context Is Nothing Then
            callback(Nothing)
            Return
        End If
        Try
            Context.Post(callback, Nothing)
        Catch ex As Exception
            Report("Audio completion could not be posted: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Always called with Gate held. The output is disposed first, then retained resources in the
    ''' order they were handed over. Each failure is logged on its own so one failure does not skip
    ''' the rest.
    ''' </summary>
    Private Sub Cleanup()
        If Not Cleaned Then
            Cleaned = True
            Try
                WaveOutput.Dispose()
            Catch ex As Exception
                Report("Audio output disposal failed: " & ex.ToString())
            End Try
            For Each resource In RetainedResources
                Try
                    resource.Dispose()
                Catch ex As Exception
                    Report("Audio resource disposal failed: " & ex.ToString())
                End Try
            Next
            RetainedResources.Clear()
            RemoveHandler WaveOutput.PlaybackStopped, AddressOf WorkerStopped
        End If
    End Sub

    ''' <summary>
    ''' Exceptions from the logger are swallowed so logging cannot break disposal or the worker
    ''' handler.
    ''' </summary>
    Private Sub Report(message As String)
        Try
            If Log IsNot Nothing Then Log.Invoke(message)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Same as Retire with no extra resources; repeated calls do nothing.
        Retire()
    End Sub

    ''' <summary>
    ''' When an output exists, the resources pass to it and are disposed once its worker ends.
    ''' Otherwise they are disposed here, continuing past failures, and the first failure is
    ''' rethrown wrapped.
    ''' </summary>
    Public Shared Sub RetirePipeline(output As QuiescentWaveOutEvent, ParamArray resources As IDisposable())
        If output IsNot Nothing Then
            output.Retire(resources)
            Return
        End If
        Dim failure As Exception = Nothing
        For Each resource In resources
            Try
                If resource IsNot Nothing Then resource.Dispose()
            Catch ex As Exception
                If failure Is Nothing Then failure = ex
            End Try
        Next
        If failure IsNot Nothing Then
            Throw New InvalidOperationException("Audio construction cleanup failed.", failure)
        End If
    End Sub
End Class

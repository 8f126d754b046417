' Fades audio out at the sample level for NAudio playback. Wrap inserts EnvelopeSamples into a
' chain, and each Read passes the buffer through Apply. FadeNow drives the fade by elapsed wall
' time, while Schedule drives it from a caller-supplied clock that UpdateClock can replace. All
' methods share one FadePlan swapped atomically through Current, and Reset removes it so audio
' passes unchanged. IsComplete reports when the audio has stayed fully muted long enough.
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Friend NotInheritable Class FillTransitionEnvelope
    Private NotInheritable Class FadePlan
        Public Started As Long = Stopwatch.GetTimestamp()
        Public Duration As Double
        Public Gap As Double
        Public Clock As Func(Of Double?)
        Public Scheduled As Boolean
        Public Progress As Double
        Public MutedAt As Long
        Public LastClockAt As Long = Stopwatch.GetTimestamp()
        Public ReadOnly Gate As New Object
    End Class

    Private Sub Apply(samples As Single(), offset As Integer, count As Integer, format As WaveFormat)
        Dim plan = Volatile.Read(Current)
        If plan Is Nothing Then Return

        Dim fade As Double
        If plan.Scheduled Then
            Dim clock = Volatile.Read(plan.Clock)
            Dim clockPosition As Double?
            Try
                clockPosition = clock.Invoke()
            Catch
                clockPosition = Nothing
            End Try
            If Not clockPosition.HasValue Then
                ' With no usable clock reading, the fade jumps to full only after 500 ms without
                ' one. Until then it yields 0, which the Progress maximum below keeps from undoing
                ' an earlier fade.
                fade = If((Stopwatch.GetTimestamp() - Interlocked.Read(plan.LastClockAt)) * 1000.0 / Stopwatch.Frequency >= 500, 1, 0)
            Else
                Interlocked.Exchange(plan.LastClockAt, Stopwatch.GetTimestamp())
                ' Example with Gap 0.5 s and Duration 2 s: a clock reading of 2.5 gives fade 0,
                ' 1.5 gives 0.5, and 0.5 gives 1.
                fade = 1 - (clockPosition.Value - plan.Gap) / plan.Duration
            End If
        Else
            ' The fraction of Duration elapsed since the plan was created: 250 ms into a 1000 ms
            ' fade gives 0.25.
            fade = (Stopwatch.GetTimestamp() - plan.Started) / Stopwatch.Frequency / plan.Duration
        End If

        SyncLock plan.Gate
            ' The fade never moves backward, even if the clock jumps or stops answering.
            fade = Math.Clamp(Math.Max(plan.Progress, fade), 0, 1)
            Dim first = plan.Progress
            For frame As Integer = 0 To count - 1
                ' The loop counts samples, so dividing by Channels ramps per frame. Example: a
                ' stereo count of 4 gives frames 0,0,1,1, with amounts first, first, fade, fade.
                ' The Max(1, …) avoids division by zero for a single frame.
                Dim amount = first + (fade - first) * (frame \ format.Channels) / Math.Max(1, CInt(count \ format.Channels) - 1)
                ' Smoothstep gain: amount 0.5 gives 1 − 0.5 = 0.5, while amounts near 0 or 1
                ' change gain slowly, easing both ends.
                samples(offset + frame) *= CSng(1 - amount * amount * (3 - 2 * amount))
            Next
            plan.Progress = Math.Max(plan.Progress, Math.Min(1, fade))
            ' MutedAt is stamped only once a buffer starts already fully faded, that is, the
            ' buffer after the one reaching 1.
            If first >= 1 AndAlso plan.MutedAt = 0 Then Interlocked.Exchange(plan.MutedAt, Stopwatch.GetTimestamp())
        End SyncLock
    End Sub

    Private NotInheritable Class EnvelopeSamples
        Implements ISampleProvider
        Private ReadOnly Source As ISampleProvider
        Private ReadOnly Owner As FillTransitionEnvelope

        Public Sub New(provider As ISampleProvider, envelope As FillTransitionEnvelope)
            Me.Source = provider
            Me.Owner = envelope
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return Source.WaveFormat
            End Get
        End Property

        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim readCount = Source.Read(buffer, offset, count)
            Owner.Apply(buffer, offset, readCount, WaveFormat)
            Return readCount
        End Function
    End Class

    Private Current As FadePlan

    Public Sub Reset()
        Volatile.Write(Current, Nothing)
    End Sub

    Public Sub FadeNow(milliseconds As Integer)
        ' Each call installs a fresh plan whose Progress is 0, so fading again restarts from full
        ' volume. The 1 ms floor prevents division by zero.
        Volatile.Write(Current, New FadePlan With {.Duration = Math.Max(0.001, milliseconds / 1000.0)})
    End Sub

    Public Sub Schedule(clock As Func(Of Double?), durationMilliseconds As Integer, gapMilliseconds As Integer)
        Volatile.Write(Current, New FadePlan With {.Clock = clock, .Scheduled = True,
                                       .Duration = Math.Max(0.001, durationMilliseconds / 1000.0),
                                       .Gap = Math.Max(0, gapMilliseconds / 1000.0)})
    End Sub

    Public Sub UpdateClock(clock As Func(Of Double?))
        Dim plan = Volatile.Read(Current)
        If plan IsNot Nothing AndAlso plan.Scheduled Then Volatile.Write(plan.Clock, clock)
    End Sub

    Public ReadOnly Property IsScheduled As Boolean
        Get
            Dim plan = Volatile.Read(Current)
            Return plan IsNot Nothing AndAlso plan.Scheduled
        End Get
    End Property

    Public ReadOnly Property IsComplete As Boolean
        Get
            Dim plan = Volatile.Read(Current)
            Dim mutedAt = If(plan Is Nothing, 0L, Interlocked.Read(plan.MutedAt))
            ' Complete once the audio has stayed muted for at least 350 ms after MutedAt.
            Return mutedAt <> 0L AndAlso
                (Stopwatch.GetTimestamp() - mutedAt) * 1000.0 / Stopwatch.Frequency >= 350
        End Get
    End Property

    Public Function Wrap(provider As IWaveProvider) As IWaveProvider
        ' Converts to float samples for the envelope, then back to a wave provider so the result
        ' fits the same playback chain.
        Return New SampleToWaveProvider(New EnvelopeSamples(provider.ToSampleProvider(), Me))
    End Function
End Class

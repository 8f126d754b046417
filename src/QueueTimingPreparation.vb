' Brings stored timing markers up to date for a list of tracks. Callers queue on the semaphore,
' resolve supplies the jobs, and a supported job is analysed only when its stored markers do not
' match and no retry time is pending. Successful results are saved by location; any other failure
' records a retry time keyed by the audio and entry names.
Imports System.Collections.Concurrent

' Runs track timing analysis one batch at a time in the background. Tracks
' whose stored markers already match are skipped, and a failed analysis is
' not retried for five minutes.
Friend Class QueueTimingPreparation
    ''' <summary>
    ''' A single slot, so overlapping calls wait instead of analysing the same tracks twice.
    ''' </summary>
    Private ReadOnly gate As New Threading.SemaphoreSlim(1, 1)
    Private ReadOnly retryAfter As New ConcurrentDictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)

    Friend Async Function PrepareAsync(resolve As Func(Of List(Of TrackTimingJob)), token As Threading.CancellationToken) As Task
        Await gate.WaitAsync(token).ConfigureAwait(False)
        Try
            token.ThrowIfCancellationRequested()
            For Each job In resolve()
                token.ThrowIfCancellationRequested()
                If Not job.Supported Then Continue For
                ' The retry delay belongs to this audio and entry combination.
                Dim key As String = job.Audio & "|" & job.AudioEntry & "|" & job.GraphicsEntry
                Dim current As TrackTimingMarkers = Nothing
                Try
                    ' An unreadable record counts as no markers, so the track is analysed again.
                    current = DatabaseHelper.ReadTiming(job.LocationID)
                Catch
                End Try
                If job.Matches(current) Then Continue For
                Dim retryAt As Date
                If retryAfter.TryGetValue(key, retryAt) AndAlso retryAt > Date.UtcNow Then Continue For
                Try
                    Dim markers = job.Analyse(token)
                    token.ThrowIfCancellationRequested()
                    DatabaseHelper.SaveTiming(job.LocationID, markers)
                    ' Success clears any pending retry time for the key.
                    retryAfter.TryRemove(key, retryAt)
                Catch ex As OperationCanceledException
                    ' Cancellation ends the whole batch and is not recorded as a failed analysis.
                    Throw
                Catch
                    retryAfter(key) = Date.UtcNow.AddMinutes(5)
                End Try
            Next
        Finally
            ' Released on every exit, including cancellation, so the next caller can proceed.
            gate.Release()
        End Try
    End Function
End Class

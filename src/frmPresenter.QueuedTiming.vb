' Prepares timing data for queued tracks in the background, one track at a time. The event handler
' wraps the core routine so failures are only logged. The core routine takes the oldest pending
' track ID, checks the library folder and key, and runs the worker on the thread pool under a
' cancellation source with a time budget. The busy flag, the pending list and the shared
' cancellation field are form state, and the core routine sets and clears them. A track stopped by
' cancellation goes back to the front of the list only when karaoke still blocks analysis in the
' same show.
Option Strict On
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exceptions escaping an Async Sub are raised on the UI synchronization context, so everything
    ''' is caught and logged here.
    ''' </summary>
    Private Async Sub PrepareNextQueuedTiming(sender As Object, e As EventArgs)
        Try
            Await PrepareNextQueuedTimingCore()
        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent("Queue timing preparation unavailable: " & ex.Message)
        End Try
    End Sub

    Private Async Function PrepareNextQueuedTimingCore() As Task
        Dim selectedTrackID As Integer
        Dim libraryFolder As String
        Dim libraryKey As String
        Dim timingStartupCancellation As CancellationTokenSource
        Dim preparationShowID As Integer

        ' Do not start a preparation while a singer is about to sing
        ' or after intensive analysis has been requested.
        If queueTimingClosed OrElse intensiveScanOpen OrElse KaraokeBlocksQueueAnalysis() Then
            CancelQueuedTimingAnalysis()
            Exit Function
        End If

        If queueTimingBusy OrElse queueTimingPending.Count = 0 OrElse CurrentShowID <= 0 Then Exit Function

        ' The track leaves the list before the folder and key checks, so a missing folder or key
        ' drops it without retrying.
        selectedTrackID = queueTimingPending(0)
        queueTimingPending.RemoveAt(0)

        libraryFolder = txtLibraryFolder.Text.Trim()
        libraryKey = DatabaseHelper.GetSettingValue("ActiveLibraryKey")
        If Not Directory.Exists(libraryFolder) OrElse String.IsNullOrWhiteSpace(libraryKey) Then Exit Function

        ' The busy flag is set before the first Await, so a second trigger during the run exits at
        ' the busy check.
        queueTimingBusy = True
        timingStartupCancellation = New CancellationTokenSource(QueueTimingBudgetMilliseconds)
        ' The shared field lets other form code reach this run's token source while the worker
        ' runs.
        queueTimingCancellation = timingStartupCancellation
        ' The show ID is captured so the cancellation handler can tell whether the show changed
        ' during the Await.
        preparationShowID = CurrentShowID
        Try
            ' The worker analyses every available location of the track whose saved markers no
            ' longer match, and saves the results for playback to read.
            Await Task.Run(Async Function()
                               ' The job list is passed as a function, so the worker builds it on
                               ' the thread pool, not here.
                               Await queueTimingWorker.PrepareAsync(Function() DatabaseHelper.TimingJobs(libraryFolder,
                                                                                                        libraryKey,
                                                                                                        selectedTrackID),
                                                                    timingStartupCancellation.Token)
                           End Function)
        Catch ex As OperationCanceledException
            ' When the budget expires and karaoke no longer blocks analysis, the track is dropped.
            ' The Contains check keeps the track from being queued twice.
            If Not queueTimingClosed AndAlso preparationShowID = CurrentShowID AndAlso
               KaraokeBlocksQueueAnalysis() AndAlso
               Not queueTimingPending.Contains(selectedTrackID) Then
                queueTimingPending.Insert(0, selectedTrackID)
            End If
        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent("Queue timing preparation skipped: " & ex.Message)
        Finally
            ' The identity check stops this run from clearing a newer run's source that replaced
            ' it in the field.
            If queueTimingCancellation Is timingStartupCancellation Then queueTimingCancellation = Nothing
            timingStartupCancellation.Dispose()
            queueTimingBusy = False
        End Try
    End Function
End Class

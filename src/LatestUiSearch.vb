' Runs background loads so only the newest request yields a result: Invalidate issues a ticket,
' and RunAsync returns Nothing (T's default) once that ticket is superseded or Close was called. A
' semaphore lets one loader run at a time.
Imports System.Threading

Friend NotInheritable Class LatestUiSearch
    Private ReadOnly gate As New SemaphoreSlim(1, 1)
    Private revision As Integer
    Private closed As Boolean

    Public Function Invalidate() As Integer
        revision += 1
        Return revision
    End Function

    Public Function IsCurrent(ticket As Integer) As Boolean
        Return Not closed AndAlso ticket = revision
    End Function

    Public Sub Close()
        closed = True
        Invalidate()
    End Sub

    Public Async Function RunAsync(Of T)(ticket As Integer, loader As Func(Of T), Optional delayMilliseconds As Integer = 0) As Task(Of T)
        If delayMilliseconds > 0 Then
            Await Task.Delay(delayMilliseconds)
        End If
        If Not IsCurrent(ticket) Then
            Return Nothing
        End If
        Await gate.WaitAsync()
        Try
            ' Checked again because a newer ticket may have been issued while this call waited for
            ' the gate.
            If Not IsCurrent(ticket) Then
                Return Nothing
            End If
            Return Await Task.Run(loader)
        Finally
            gate.Release()
        End Try
    End Function
End Class

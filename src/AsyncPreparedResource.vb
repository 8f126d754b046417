''' <summary>
''' 준비 비용이 큰 리소스를 정확히 하나만 유지하는 작은 async 준비 슬롯.
''' 같은 key 요청은 기존 Task 를 돌려주고, invalidate 된 작업은 결과 소유권을 전이한다.
''' </summary>
Friend NotInheritable Class AsyncPreparedResource(Of T As {Class, IDisposable})
    ''' <summary>
    ''' One preparation attempt; Taken is set under Gate by TryTake or by the invalidation
    ''' continuation, so its result is handed out or disposed only once.
    ''' </summary>
    Private Class Entry
        Public Key As String
        Public Work As Task(Of T)
        Public Taken As Boolean
    End Class

    Private ReadOnly Gate As New Object
    Private Current As Entry
    ''' <summary>
    ''' Each new work awaits the previous work, so factories run one after another in request order
    ''' and never overlap.
    ''' </summary>
    Private Tail As Task = Task.CompletedTask

    Public Function Request(key As String, factory As Func(Of T)) As Task(Of T)
        SyncLock Gate
            ' Keys compare ordinal and case-insensitive, so requests for "Cache" and "cache" share
            ' one task.
            If Current IsNot Nothing AndAlso String.Equals(Current.Key, key, StringComparison.OrdinalIgnoreCase) Then
                Return Current.Work
            End If

            InvalidateCore()
            Dim dependency As Task = Tail
            Dim entry As Entry = New Entry With {.Key = key}
            Current = entry
            entry.Work = Task.Run(Async Function() As Task(Of T)
                                      Try
                                          ' A failure in the previous work is ignored here; it
                                          ' only sets the order.
                                          Await dependency.ConfigureAwait(False)
                                      Catch
                                      End Try
                                      SyncLock Gate
                                          ' If a later request or Invalidate replaced this entry
                                          ' while it waited, the factory is skipped and awaiters
                                          ' get Nothing.
                                          If Not ReferenceEquals(Current, entry) Then Return Nothing
                                      End SyncLock
                                      Return factory()
                                  End Function)
            Tail = entry.Work
            Return entry.Work
        End SyncLock
    End Function

    Public Function TryTake(key As String, ByRef resource As T) As Boolean
        SyncLock Gate
            resource = Nothing
            ' A pending or faulted task for the key leaves the slot unchanged.
            If Current Is Nothing OrElse Not String.Equals(Current.Key, key, StringComparison.OrdinalIgnoreCase) OrElse
               Not Current.Work.IsCompletedSuccessfully Then Return False
            resource = Current.Work.Result
            Current.Taken = True
            ' Clearing Current passes ownership to the caller, so a later Invalidate has nothing
            ' to dispose.
            Current = Nothing
            ' A superseded work that returned Nothing still empties the slot but reports False.
            Return resource IsNot Nothing
        End SyncLock
    End Function

    Public Sub Invalidate()
        SyncLock Gate
            InvalidateCore()
        End SyncLock
    End Sub

    Private Sub InvalidateCore()
        Dim old As Entry = Current
        Current = Nothing
        If old Is Nothing OrElse old.Taken Then Return
        ' When the dropped work finishes, its result is claimed under Gate and disposed outside
        ' the lock.
        old.Work.ContinueWith(Sub(work)
                                  Dim orphan As T = Nothing
                                  SyncLock Gate
                                      If old.Taken Then Return
                                      old.Taken = True
                                      If work.IsCompletedSuccessfully Then orphan = work.Result
                                      If work.IsFaulted Then
                                          ' Reading Exception marks the fault as observed.
                                          Dim ignored = work.Exception
                                      End If
                                  End SyncLock
                                  If orphan IsNot Nothing Then orphan.Dispose()
                              End Sub, TaskScheduler.Default)
    End Sub
End Class

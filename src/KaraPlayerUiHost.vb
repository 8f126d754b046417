''' <summary>
''' Runs an action on the UI thread of a control, from any thread. Nothing runs once the control
''' is gone.
''' </summary>
Friend NotInheritable Class KaraPlayerUiHost

    Friend Shared Sub SafeInvoke(TargetControl As Control, Action As Action)
        If TargetControl Is Nothing OrElse TargetControl.IsDisposed OrElse Not TargetControl.IsHandleCreated Then Return
        Try
            If TargetControl.InvokeRequired Then
                TargetControl.BeginInvoke(Action)
            Else
                Action()
            End If
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

End Class

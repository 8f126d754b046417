' Sends a short text message to an online singer through the cloud service. The message can start
' from the pending online requests list or from a queue entry linked to a request. After the
' guards pass, the dialog composes the text, which is trimmed and limited to 300 characters. The
' code then confirms that the cloud session points at the request's venue and checks again that
' the local request is unchanged. Finally it sends the message with a 30-second timeout and
' reports success or failure in a dialog. The SingerMessageSending flag keeps a second send from
' starting while one is in flight.
Option Strict On
Imports System.Threading
Imports System.Threading.Tasks

Partial Public Class frmPresenter
    ''' <summary>
    ''' Passing Nothing for the queue entry selects the pending-request checks.
    ''' </summary>
    Private Async Sub MessageOnlineSinger_Click(sender As Object, e As EventArgs)
        Await SendSingerMessageAsync(GetSelectedOnlineRequest(), Nothing)
    End Sub

    Private Async Function SendSingerMessageAsync(request As DatabaseHelper.OnlineRequestSummary,
                                                  Optional queueEntry As DatabaseHelper.QueueEntrySummary = Nothing) As Task
        Dim requestVenueCode As String
        Dim requestID As Integer
        Dim messageText As String
        Dim timeout As CancellationTokenSource

        ' The inline If chooses the permission check by origin: the online-list check when there
        ' is no queue entry, otherwise the queued-singer check.
        If SingerMessageSending OrElse Not CommercialOnlineV4Configuration.IsDesktopEnabled OrElse
           (If(queueEntry Is Nothing, Not CanMessageOnlineSinger(request), Not CanMessageQueuedSinger(request))) Then Exit Function
        ' The venue code and remote ID are captured before the dialog opens. Every later check
        ' compares against these values, not against the current selection.
        requestVenueCode = request.VenueCode
        requestID = request.RemoteRequestID
        messageText = frmSingerMessageDialog.Compose(Me,
                                                     request.SingerName,
                                                     request.SongForPresenter)
        ' A blank or Nothing result from the dialog ends the send silently.
        If String.IsNullOrWhiteSpace(messageText) Then Exit Function
        messageText = messageText.Trim()
        ' The limit applies after trimming, so 298 characters with a space at each end become 298
        ' and pass.
        If messageText.Length > 300 Then
            frmKaraPlayerDialog.ShowWarning(Me,
                                            "Message too long",
                                            "Please shorten the message to 300 characters or fewer.",
                                            "OK")
            Exit Function
        End If

        ' The flag is set before the first Await and cleared in the outer Finally, whatever the
        ' result.
        SingerMessageSending = True
        Try
            ' A stored online location does not prove that the cloud session still
            ' points at this venue. Refresh if necessary and ignore the stored code
            ' until the server confirms the active venue again.
            Dim activeVenueCode As String =
                Await EnsureCommercialOnlineV4SessionForCurrentVenueAsync(Nothing, Nothing)
            ' The comparison ignores case. A mismatch throws into the outer Catch, so the user
            ' sees the error dialog instead of a send.
            If Not String.Equals(activeVenueCode, requestVenueCode, StringComparison.OrdinalIgnoreCase) Then _
                Throw New InvalidOperationException("The active venue changed. Select the request again before sending.")

            ' The queue can change while the desktop waits for cloud authentication.
            ' Verify the exact local selection state immediately before the message leaves.
            If queueEntry Is Nothing Then
                ' From the list, the request must still be among the new local requests for its
                ' show and venue, matched by local ID.
                If Not DatabaseHelper.GetNewLocalOnlineRequests(request.ShowID,
                                                                request.VenueID).Any(
                                                                    Function(candidate) candidate.LocalOnlineRequestID =
                                                                                        request.LocalOnlineRequestID) Then _
                    Throw New InvalidOperationException("This request is no longer pending. No message was sent.")
            Else
                ' From the queue, the linked request is reloaded, and its local ID, remote ID,
                ' requester token and venue code must all equal the captured ones.
                Dim currentRequest As DatabaseHelper.OnlineRequestSummary =
                    DatabaseHelper.GetOnlineRequestForQueueEntry(queueEntry.QueueEntryID, queueEntry.TrackID)
                If Not CanMessageQueuedSinger(currentRequest) OrElse
                   currentRequest.LocalOnlineRequestID <> request.LocalOnlineRequestID OrElse
                   currentRequest.RemoteRequestID <> requestID OrElse
                   currentRequest.RequesterToken <> request.RequesterToken OrElse
                   currentRequest.VenueCode <> requestVenueCode Then _
                    Throw New InvalidOperationException(
                        "The linked request changed. No message was sent; select the singer again.")
            End If

            ' A dedicated server confirmation should be much quicker. Abandon our
            ' wait after 30 seconds.
            timeout = New CancellationTokenSource(TimeSpan.FromSeconds(30))
            ' The inner Finally disposes the timeout source even when the send throws. The
            ' exception then reaches the outer Catch.
            Try
                Using response As CommercialOnlineV4Response =
                    Await GetCommercialOnlineV4Coordinator().SendSingerMessageAsync(
                        requestVenueCode, requestID, messageText, timeout.Token)

                    ' A non-success status becomes an exception carrying the server's message, or
                    ' the fallback text if it has none.
                    If Not response.IsSuccessStatusCode Then
                        Throw New InvalidOperationException(response.GetMessage("The message could not be sent."))
                    End If
                End Using
            Finally
                timeout.Dispose()
            End Try

            ' The form may have closed during the Await, so the dialog is shown only on a live
            ' form.
            If Not IsDisposed AndAlso Not Disposing Then
                frmKaraPlayerDialog.ShowInformation(Me,
                           "Message sent",
                           "The message is available on the singer's phone request page. " &
                           "They need that page open to see it." & Environment.NewLine &
                           "Their request and queue position have not been changed.",
                           "OK")
            End If

        Catch ex As Exception
            ' A timeout cancellation also ends here, which is why the text warns that the message
            ' may have reached the server.
            If Not IsDisposed AndAlso Not Disposing Then
                frmKaraPlayerDialog.ShowError(Me,
                           "Message not confirmed",
                           "KaraPlayer could not confirm delivery. " &
                           "The request has not been changed. If the connection timed out, " &
                           "the message may still have reached the server." &
                           Environment.NewLine & ex.Message,
                           "OK")
            End If

        Finally
            SingerMessageSending = False
        End Try
    End Function

End Class

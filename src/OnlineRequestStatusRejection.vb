Imports System.Text.Json

Module OnlineRequestStatusRejection

    ''' <summary>
    ''' Interprets an HTTP 409 rejection the server sends for a request
    ''' status transition. Only the error codes this flow tolerates are
    ''' returned, and only when the envelope is a non-retryable failure whose
    ''' data echoes the exact request identity. Any deviation yields Nothing
    ''' so the caller keeps failing closed.
    ''' </summary>
    Friend Function PermanentReason(statusCode As Integer, document As JsonDocument, remoteRequestID As Integer, requestedStatus As String) As String
        ' Only a 409 with a parsed body can be permanent.
        If statusCode <> 409 OrElse document Is Nothing Then Return Nothing
        Dim root = document.RootElement
        Dim successElement As JsonElement
        ' success must be the JSON literal false; a missing value, a string or true all return
        ' Nothing.
        If root.ValueKind <> JsonValueKind.Object OrElse
                Not root.TryGetProperty("success", successElement) OrElse
                successElement.ValueKind <> JsonValueKind.False Then Return Nothing
        Dim data As JsonElement
        If Not root.TryGetProperty("data", data) OrElse data.ValueKind <> JsonValueKind.Object Then Return Nothing
        Dim retryable As JsonElement
        Dim errorCode As JsonElement
        Dim requestIDElement As JsonElement
        Dim requested As JsonElement
        ' retryable must also be literal false, and every echoed field must exist with the exact
        ' JSON kind.
        If Not data.TryGetProperty("retryable", retryable) OrElse retryable.ValueKind <> JsonValueKind.False OrElse
                Not data.TryGetProperty("error_code", errorCode) OrElse errorCode.ValueKind <> JsonValueKind.String OrElse
                Not data.TryGetProperty("remote_request_id", requestIDElement) OrElse requestIDElement.ValueKind <> JsonValueKind.Number OrElse
                Not data.TryGetProperty("requested_status", requested) OrElse requested.ValueKind <> JsonValueKind.String Then Return Nothing
        Dim returnedID As Integer
        ' A fractional or out-of-range ID fails TryGetInt32. The echo must match this request's ID
        ' and status exactly, compared case-sensitively.
        If Not requestIDElement.TryGetInt32(returnedID) OrElse returnedID <> remoteRequestID OrElse
                Not String.Equals(requested.GetString(), requestedStatus, StringComparison.Ordinal) Then Return Nothing
        ' Unlisted codes return Nothing even when everything else matched.
        Select Case errorCode.GetString()
            Case "REQUEST_STATUS_INVALID", "REQUEST_TRANSITION_INVALID", "REQUEST_NOT_FOUND"
                Return errorCode.GetString()
            Case Else
                Return Nothing
        End Select
    End Function
End Module

' Pushes locally stored venue names to the online venue-registration API once, and marks venues
' retired online through a separate status API. StartOnlineVenueNameRepairFromLocalDatabase
' launches RepairOnlineVenueNamesFromLocalDatabaseAsync, which reads candidates from
' DatabaseHelper and sends each one to RepairSingleOnlineVenueNameFromLocalDatabaseAsync. Progress
' is kept in settings values: a done flag, the last run time, success and failure counts, and the
' last error. Both request methods report any rejected call by throwing InvalidOperationException,
' and the batch loop counts those exceptions as failures.
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' This is an Async Sub, so callers cannot await it. The empty Catch stops any exception from
    ''' being raised on the form's synchronization context.
    ''' </summary>
    Private Async Sub StartOnlineVenueNameRepairFromLocalDatabase()

        Try
            Await RepairOnlineVenueNamesFromLocalDatabaseAsync()

        Catch
        End Try

    End Sub

    Private Async Function RepairOnlineVenueNamesFromLocalDatabaseAsync() As Task

        ' The done flag is written only after a run with zero failures. Once it reads "1", every
        ' later call returns here without contacting the API.
        If String.Equals(DatabaseHelper.GetSettingValue("OnlineVenueNameRepair_20260705_Done").Trim(), "1", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ' A blank configured base URL falls back to the fixed default address.
        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()

        If String.IsNullOrWhiteSpace(ApiBaseUrl) Then
            ApiBaseUrl = "https://www.venue-requests.example/karaplayer/api"
        End If

        Dim ApiKey As String = KaraPlayerOnlineRegistrationBootstrapKey.Trim()

        ' A blank key, or a key equal to this literal, records the run time and an error but does
        ' not set the done flag. The whole repair is therefore attempted again on the next start.
        If String.IsNullOrWhiteSpace(ApiKey) OrElse String.Equals(ApiKey, "PASTE_TEST_API_KEY_HERE", StringComparison.OrdinalIgnoreCase) Then
            DatabaseHelper.SaveSettingValue("OnlineVenueNameRepair_20260705_LastRunUtc", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
            DatabaseHelper.SaveSettingValue("OnlineVenueNameRepair_20260705_LastError", "Built-in online registration key is missing.")

            Return
        End If

        ' A null result is treated as an empty list. With no candidates the run saves counts of 0
        ' and sets the done flag.
        Dim Candidates As List(Of DatabaseHelper.FactoryResetOnlineVenueCandidate) = DatabaseHelper.GetFactoryResetOnlineVenueCandidates()

        If Candidates Is Nothing Then
            Candidates = New List(Of DatabaseHelper.FactoryResetOnlineVenueCandidate)()
        End If

        Dim SuccessCount As Integer = 0
        Dim FailureCount As Integer = 0
        Dim LastError As String = ""

        For Each Candidate In Candidates

            If Candidate Is Nothing Then
                Continue For
            End If

            ' The venue code is normalised to trimmed upper case before the blank check. This
            ' keeps the failure text in LastError consistent with what is sent.
            Dim VenueCode As String = If(Candidate.VenueCode, "").Trim().ToUpperInvariant()
            Dim VenueName As String = If(Candidate.VenueName, "").Trim()
            Dim VenueStatus As String = If(Candidate.VenueStatus, "").Trim()

            If String.IsNullOrWhiteSpace(VenueCode) OrElse String.IsNullOrWhiteSpace(VenueName) Then
                Continue For
            End If

            ' Retired venues are skipped and count as neither success nor failure.
            If String.Equals(VenueStatus, "Retired", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' Each venue has its own Try, so one rejected request does not stop the rest. For
            ' example, with three candidates where one is retired, one succeeds and one returns
            ' HTTP 500, the run saves SuccessCount 1 and FailureCount 1 and leaves the flag unset.
            ' The next run then resends the successful venue too.
            Try
                Await RepairSingleOnlineVenueNameFromLocalDatabaseAsync(ApiBaseUrl, ApiKey, VenueCode, VenueName)

                SuccessCount += 1

            Catch ex As Exception
                FailureCount += 1
                ' LastError is overwritten on each failure, so only the last failing venue's code
                ' and message are saved.
                LastError = VenueCode + ": " + If(String.IsNullOrWhiteSpace(ex.Message), ex.ToString(), ex.Message)
            End Try

        Next

        DatabaseHelper.SaveSettingValue("OnlineVenueNameRepair_20260705_LastRunUtc", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
        DatabaseHelper.SaveSettingValue("OnlineVenueNameRepair_20260705_SuccessCount", SuccessCount.ToString())
        DatabaseHelper.SaveSettingValue("OnlineVenueNameRepair_20260705_FailureCount", FailureCount.ToString())
        DatabaseHelper.SaveSettingValue("OnlineVenueNameRepair_20260705_LastError", LastError)

        ' Only mark as done when there were no failures.
        If FailureCount = 0 Then
            DatabaseHelper.SaveSettingValue("OnlineVenueNameRepair_20260705_Done", "1")
        End If

    End Function

    ''' <summary>
    ''' Posts {venue_code, venue_name} as UTF-8 JSON to the registration URL built from the base URL
    ''' and key. It completes only when the status is 2xx and the body contains success=true. A body
    ''' that is not JSON throws JsonException, which the caller also counts as a failure.
    ''' </summary>
    Private Async Function RepairSingleOnlineVenueNameFromLocalDatabaseAsync(ApiBaseUrl As String, ApiKey As String, VenueCode As String, VenueName As String) As Task

        ' Returning here sends no request, but the caller still counts the venue as a success.
        If String.IsNullOrWhiteSpace(VenueCode) OrElse String.IsNullOrWhiteSpace(VenueName) Then
            Return
        End If

        Dim Url As String = BuildOnlineVenueRegistrationUrl(ApiBaseUrl, ApiKey)
        Dim Body As String = JsonSerializer.Serialize(New With {
            .venue_code = VenueCode.Trim().ToUpperInvariant(),
            .venue_name = VenueName.Trim()
        })

        ' A fresh client is created for each venue. A 20-second timeout raises an exception that
        ' the caller records as a failure.
        Using Client As New System.Net.Http.HttpClient()
            Client.Timeout = TimeSpan.FromSeconds(20)

            Using Content As New System.Net.Http.StringContent(Body, Encoding.UTF8, "application/json")
                Using Response As System.Net.Http.HttpResponseMessage = Await Client.PostAsync(Url, Content)

                    Dim ResponseText As String = Await Response.Content.ReadAsStringAsync()

                    If Not Response.IsSuccessStatusCode Then
                        ' The message carries the numeric status code and the raw response body.
                        Throw New InvalidOperationException("Venue name repair API returned HTTP " + CInt(Response.StatusCode).ToString() + "." + Environment.NewLine + Environment.NewLine + ResponseText)
                    End If

                    Using Doc As JsonDocument = JsonDocument.Parse(ResponseText)
                        Dim Root As JsonElement = Doc.RootElement
                        Dim SuccessElement As JsonElement

                        ' A missing "success" property counts as failure here, unlike in
                        ' RetireVenueOnlineAsync. A non-boolean value makes GetBoolean throw.
                        If Not Root.TryGetProperty("success", SuccessElement) OrElse Not SuccessElement.GetBoolean() Then
                            Dim FailureMessage As String = GetJsonString(Root, "message")

                            If String.IsNullOrWhiteSpace(FailureMessage) Then
                                FailureMessage = "Venue name repair API returned success=false."
                            End If

                            Throw New InvalidOperationException(FailureMessage)
                        End If
                    End Using
                End Using
            End Using
        End Using

    End Function


    ''' <summary>
    ''' Posts the venue with venue_status "Retired" to the status URL. Blank codes, non-2xx
    ''' responses, unparsable bodies and success=false all surface as InvalidOperationException.
    ''' </summary>
    Private Async Function RetireVenueOnlineAsync(ApiBaseUrl As String, ApiKey As String, VenueID As Integer, VenueCode As String, VenueName As String) As Task

        Dim Url As String = BuildOnlineVenueStatusUrl(ApiBaseUrl, ApiKey)
        Dim NormalisedVenueCode As String = If(VenueCode, "").Trim().ToUpperInvariant()

        If String.IsNullOrWhiteSpace(NormalisedVenueCode) Then
            Throw New InvalidOperationException("The venue does not have an online venue code to retire.")
        End If

        Dim Body As String = JsonSerializer.Serialize(New With {
        .venue_id = 0,
        .venue_code = NormalisedVenueCode,
        .venue_name = If(VenueName, "").Trim(),
        .venue_status = "Retired"
    })

        Using Client As New System.Net.Http.HttpClient()
            Client.Timeout = TimeSpan.FromSeconds(20)

            Using Content As New System.Net.Http.StringContent(Body, Encoding.UTF8, "application/json")
                Using Response As System.Net.Http.HttpResponseMessage = Await Client.PostAsync(Url, Content)

                    Dim ResponseText As String = Await Response.Content.ReadAsStringAsync()

                    ' For a non-2xx response the body is included raw and is never parsed.
                    If Not Response.IsSuccessStatusCode Then
                        Throw New InvalidOperationException(
                        "The venue online status API returned HTTP " + CInt(Response.StatusCode).ToString() + "." +
                        Environment.NewLine +
                        Environment.NewLine +
                        ResponseText
                    )
                    End If

                    ' The catch below rewraps only JSON parse errors, so callers see a single
                    ' exception type for a malformed body.
                    Try
                        Using Doc As JsonDocument = JsonDocument.Parse(ResponseText)
                            Dim Root As JsonElement = Doc.RootElement
                            Dim SuccessElement As JsonElement

                            ' A response without "success" is accepted as done. Only an explicit
                            ' false is rejected, and then the full response text is appended to
                            ' the message.
                            If Root.TryGetProperty("success", SuccessElement) Then
                                If Not SuccessElement.GetBoolean() Then
                                    Dim FailureMessage As String = GetJsonString(Root, "message")

                                    If String.IsNullOrWhiteSpace(FailureMessage) Then
                                        FailureMessage = "The venue online status API returned an error."
                                    End If

                                    Throw New InvalidOperationException(
                                    FailureMessage +
                                    Environment.NewLine +
                                    Environment.NewLine +
                                    "Full API response:" +
                                    Environment.NewLine +
                                    ResponseText
                                )
                                End If
                            End If
                        End Using
                    Catch ex As JsonException
                        ' The original JsonException is dropped, and only the raw response text is
                        ' kept in the new message.
                        Throw New InvalidOperationException(
                        "The venue online status response was not valid JSON." +
                        Environment.NewLine +
                        Environment.NewLine +
                        ResponseText
                    )
                    End Try
                End Using
            End Using
        End Using

    End Function

End Class

' Polls a web API for the current venue's online song requests and keeps the presenter's local
' open/closed request state in step with the server. The timer tick skips work while a check is in
' progress or no show and venue are selected, and otherwise awaits CheckOnlineRequestsNowAsync.
' The fetch method downloads pending requests and parses them into OnlineRequestSummary objects.
' The mark-fetched method sends their request IDs back to a separate endpoint. Both HTTP methods
' throw InvalidOperationException on a non-success HTTP status, a missing success value or a false
' success value, leaving error handling to their callers.
Imports KaraPlayer.DatabaseHelper
Imports KaraPlayer.LocalApiModule
Imports NAudio.Wave
Imports QRCoder
Imports SoundTouch
Imports System.Linq
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Returns True when something visible changed, meaning either the open flag flipped or the
    ''' schedule summary refresh reported a change. The server flag is loaded before the local flag
    ''' is read. The schedule summary is refreshed on every call, whether or not the flag changed.
    ''' </summary>
    Private Async Function SyncOnlineRequestAvailabilityFromServerAsync(ApiBaseUrl As String, VenueCode As String, SilentMode As Boolean) As Task(Of Boolean)
        Dim NewPublicRequestsOpen As Boolean = Await LoadOnlineRequestAvailabilityFromServerAsync(ApiBaseUrl, VenueCode)
        Dim OldPublicRequestsOpen As Boolean = IsCurrentVenuePublicRequestsOpen()
        Dim ScheduleSummaryChanged As Boolean = False

        ScheduleSummaryChanged = Await RefreshOnlineRequestOpeningScheduleSummarySilentlyAsync(ApiBaseUrl, VenueCode)

        ' With no flip, only the schedule summary result matters, and the label, venue and dialog
        ' updates below are skipped.
        If NewPublicRequestsOpen = OldPublicRequestsOpen Then
            Return ScheduleSummaryChanged
        End If

        SetCurrentVenuePublicRequestsOpen(NewPublicRequestsOpen)
        UpdateOnlineRequestsOpenCloseButtonText()

        ' When the summary refresh reported no change, the status line is rebuilt from local state
        ' so it reflects the open flag just stored.
        If Not ScheduleSummaryChanged Then
            RefreshOnlineRequestsScheduleStatusLineFromLocalState()
        End If

        UpdateSettingsOnlineRequestsVenueCodeLabel()
        UpdateSongbookVenueDisplay()

        If lblOnlineRequestsStatus IsNot Nothing Then
            If NewPublicRequestsOpen Then
                lblOnlineRequestsStatus.Text = "Public song requests were opened online. KaraPlayer has synced the request state."
            Else
                lblOnlineRequestsStatus.Text = "Public song requests were closed online. KaraPlayer has synced the request state."
            End If
        End If

        ' The dialog appears only on a closed-to-open transition. For example, old False and new
        ' True shows it, while old True and new False only updates the status label.
        If NewPublicRequestsOpen AndAlso Not OldPublicRequestsOpen Then
            frmKaraPlayerDialog.ShowInformation(
            Me,
            "Scheduled Request Opening",
            "A scheduled request opening event has opened public song requests for this venue.",
            "OK"
        )
        End If

        Return True
    End Function

    ''' <summary>
    ''' The button text is refreshed on every tick, even when the rest of the tick is skipped. A
    ''' tick that fires while OnlineRequestsAutoCheckInProgress is set returns at once, so a slow
    ''' check is not started a second time.
    ''' </summary>
    Private Async Sub tmrOnlineRequestsAutoCheck_Tick(sender As Object, e As EventArgs) Handles tmrOnlineRequestsAutoCheck.Tick
        UpdateOnlineRequestsOpenCloseButtonText()
        If OnlineRequestsAutoCheckInProgress Then
            Return
        End If

        ' With no show or venue selected there is nothing to poll, so only the auto-check state is
        ' re-evaluated.
        If CurrentShowID <= 0 OrElse CurrentVenueID <= 0 Then
            UpdateOnlineRequestsAutoCheckState()
            Return
        End If

        ' The auto-check state is re-evaluated only after the awaited check finishes.
        Await CheckOnlineRequestsNowAsync(True)
        UpdateOnlineRequestsAutoCheckState()
    End Sub

    ''' <summary>
    ''' Returns the server's updated_count. It returns 0 for null or empty input, when no usable IDs
    ''' remain, or when the response has no data object.
    ''' </summary>
    Private Async Function MarkOnlineRequestsFetchedAsync(
        ApiBaseUrl As String,
        ApiKey As String,
        VenueCode As String,
        FetchedRequests As List(Of OnlineRequestSummary)
    ) As Task(Of Integer)

        If FetchedRequests Is Nothing OrElse FetchedRequests.Count = 0 Then
            Return 0
        End If

        Dim RemoteRequestIDs As New List(Of Integer)

        ' Builds a distinct list of positive IDs, so null items and non-positive IDs are dropped.
        ' For example, IDs 5, 5, 0 and 7 become [5, 7].
        For i As Integer = 0 To FetchedRequests.Count - 1
            Dim Item As OnlineRequestSummary = FetchedRequests(i)
            If Item IsNot Nothing AndAlso Item.RemoteRequestID > 0 AndAlso Not RemoteRequestIDs.Contains(Item.RemoteRequestID) Then
                RemoteRequestIDs.Add(Item.RemoteRequestID)
            End If
        Next

        If RemoteRequestIDs.Count = 0 Then
            Return 0
        End If

        Dim MarkFetchedUrl As String = BuildOnlineRequestsMarkFetchedUrl(
        ApiBaseUrl,
        ApiKey,
        VenueCode,
        RemoteRequestIDs
    )

        ' A new client is created per call with a 20-second timeout. A timeout surfaces as an
        ' exception to the caller rather than a 0 result.
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromSeconds(20)

            ' The body is read before the status check so the thrown message can include the
            ' server's error text.
            Using Response As HttpResponseMessage = Await Client.GetAsync(MarkFetchedUrl)
                Dim ResponseJson As String = Await Response.Content.ReadAsStringAsync()

                If Not Response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException(
                    "The online mark-fetched API returned HTTP " & CInt(Response.StatusCode).ToString() & "." & Environment.NewLine &
                    Environment.NewLine &
                    ResponseJson
                )
                End If

                Using Document As JsonDocument = JsonDocument.Parse(ResponseJson)
                    Dim Root As JsonElement = Document.RootElement
                    Dim SuccessElement As JsonElement

                    ' A missing success property is an error. GetBoolean also throws if the value
                    ' is not a JSON boolean.
                    If Not Root.TryGetProperty("success", SuccessElement) Then
                        Throw New InvalidOperationException("The mark-fetched API response did not include a success value.")
                    End If

                    If Not SuccessElement.GetBoolean() Then
                        Dim ApiMessage As String = GetJsonString(Root, "message")
                        If String.IsNullOrWhiteSpace(ApiMessage) Then
                            ApiMessage = "The mark-fetched API returned an error."
                        End If

                        Throw New InvalidOperationException(ApiMessage)
                    End If

                    Dim DataElement As JsonElement

                    ' A successful response without data falls through to the final return 0.
                    If Root.TryGetProperty("data", DataElement) Then
                        Return GetJsonInteger(DataElement, "updated_count")
                    End If
                End Using
            End Using
        End Using

        Return 0
    End Function

    ''' <summary>
    ''' Returns an empty list when the data object is missing, when data has no requests property,
    ''' or when requests is not an array. HTTP and API failures throw in the same way as the
    ''' mark-fetched call.
    ''' </summary>
    Private Async Function FetchOnlineRequestsFromApiAsync(ApiBaseUrl As String, ApiKey As String, VenueCode As String) As Task(Of List(Of OnlineRequestSummary))
        Dim Results As New List(Of OnlineRequestSummary)
        Dim RequestsGetUrl As String = BuildOnlineRequestsGetUrl(ApiBaseUrl, ApiKey, VenueCode)

        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromSeconds(20)

            Using Response As HttpResponseMessage = Await Client.GetAsync(RequestsGetUrl)
                Dim ResponseJson As String = Await Response.Content.ReadAsStringAsync()

                If Not Response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException(
                    "The online request API returned HTTP " & CInt(Response.StatusCode).ToString() & "." & Environment.NewLine &
                    Environment.NewLine &
                    ResponseJson
                )
                End If

                Using Document As JsonDocument = JsonDocument.Parse(ResponseJson)
                    Dim Root As JsonElement = Document.RootElement
                    Dim SuccessElement As JsonElement
                    Dim DataElement As JsonElement
                    Dim RequestsElement As JsonElement

                    Root.TryGetProperty("success", SuccessElement)

                    If Not Root.TryGetProperty("success", SuccessElement) Then
                        Throw New InvalidOperationException("The online request API response did not include a success value.")
                    End If

                    Dim Success As Boolean = SuccessElement.GetBoolean()
                    ' The message is read up front but is only used when success is false.
                    Dim ApiMessage As String = GetJsonString(Root, "message")

                    If Not Success Then
                        If String.IsNullOrWhiteSpace(ApiMessage) Then
                            ApiMessage = "The online request API returned an error."
                        End If

                        Throw New InvalidOperationException(ApiMessage)
                    End If

                    If Not Root.TryGetProperty("data", DataElement) Then
                        Return Results
                    End If

                    If Not DataElement.TryGetProperty("requests", RequestsElement) Then
                        Return Results
                    End If

                    If RequestsElement.ValueKind <> JsonValueKind.Array Then
                        Return Results
                    End If

                    For Each RequestElement As JsonElement In RequestsElement.EnumerateArray()
                        Dim Summary As New OnlineRequestSummary()

                        Dim RemoteRequestID As Integer = GetJsonInteger(RequestElement, "request_id")

                        ' Entries whose request_id is not positive are skipped, so every returned
                        ' summary carries a usable ID for the mark-fetched call.
                        If RemoteRequestID <= 0 Then
                            Continue For
                        End If

                        Summary.RemoteRequestID = RemoteRequestID
                        Summary.VenueCode = GetJsonString(RequestElement, "venue_code")
                        Summary.SingerName = GetJsonString(RequestElement, "singer_name")
                        Summary.Artist = GetJsonString(RequestElement, "artist")
                        Summary.Title = GetJsonString(RequestElement, "title")
                        Summary.KeyOrNote = GetJsonString(RequestElement, "key_or_note")
                        Summary.RequestNote = GetJsonString(RequestElement, "request_note")
                        Summary.RequesterToken = GetOnlineRequestRequesterTokenFromJson(RequestElement)
                        Summary.SubmittedAt = GetJsonString(RequestElement, "submitted_at")
                        Summary.OnlineStatus = GetJsonString(RequestElement, "request_status")
                        ' Every parsed request starts locally as "New", while OnlineStatus keeps
                        ' the server's own request_status value.
                        Summary.LocalStatus = "New"

                        Results.Add(Summary)
                    Next
                End Using
            End Using
        End Using

        Return Results
    End Function

End Class

' Hands playback over from a karaoke track to a pre-buffered fill-music track, and delivers queued
' online-request status changes to a remote server. The handover waits for the prepared track,
' then checks again that the handover generation, the auto-start setting and the karaoke position
' still allow it. It then moves the prepared reader and a new output into the live fill-music
' fields and starts playback. Status changes are written to a database outbox first. One delivery
' loop at a time then drains that outbox, using either the commercial coordinator or a plain HTTP
' GET endpoint, and records each item as completed or failed.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Runs as a fire-and-forget Async Sub. FillHandoverPending stops a second handover from
    ''' starting while this one waits for the prepared track.
    ''' </summary>
    Private Async Sub StartPreparedKaraokeFill(ByVal path As String)
        If FillHandoverPending OrElse Not IsFillMusicAutoStartEnabled() Then
            Exit Sub
        End If

        ' The generation is captured here and compared after the await and in Catch and Finally.
        ' If another caller bumps FillHandoverGeneration meanwhile, this run does not invalidate
        ' the prepared fill, clear the pending flag, or requeue work.
        Dim handoverGeneration As Integer = FillHandoverGeneration
        FillHandoverPending = True

        Dim preparedFrontTrack As PreparedFillTrack = Nothing
        Dim playbackPipeline As QuiescentWaveOutEvent = Nothing
        Dim requeueAutoHandoverAfterFailure As Boolean = False
        Try
            Await RequestPreparedFill(path)

            ' After the await, the form may be disposed, the generation bumped, auto-start turned
            ' off, or a manual stop requested. Any of these abandons the handover before the
            ' prepared track is taken.
            If IsDisposed OrElse Disposing OrElse handoverGeneration <> FillHandoverGeneration OrElse Not IsFillMusicAutoStartEnabled() OrElse FillMusicManualStopRequestedDuringKaraokeTail Then
                Exit Sub
            End If

            ' With stored timing, fill must not start before the karaoke audio reaches its end
            ' point. A held fill waits for the reader's full TotalTime. These exits leave the
            ' prepared track in PreparedFill for a later call.
            If HasCachedCurrentTiming() AndAlso AudioReader IsNot Nothing Then
                If IsCurrentFillHeld() AndAlso AudioReader.CurrentTime < AudioReader.TotalTime Then
                    Exit Sub
                End If

                If AudioReader.CurrentTime < CurrentKaraokeAudioEndTime Then
                    Exit Sub
                End If
            End If

            Dim nextFillPath = GetNextQueuedFillMusicTrackPath()
            ' If the queue's front track changed while this one was being prepared, the flag makes
            ' Finally call StartAutoFillMusicIfRequired, so the new front track gets its own
            ' handover.
            If Not String.Equals(path, nextFillPath, StringComparison.OrdinalIgnoreCase) Then
                requeueAutoHandoverAfterFailure = True
                Exit Sub
            End If

            ' TryTake gives this method ownership of the prepared track. From here on, Finally
            ' disposes whatever it still holds.
            If Not PreparedFill.TryTake(path, preparedFrontTrack) Then
                Exit Sub
            End If

            ' If fill music is already playing or crossfading, the taken track is disposed in
            ' Finally rather than interrupting it.
            If IsFillMusicPlaying() OrElse FillMusicCrossfadeActive Then
                Exit Sub
            End If

            ' The output is built and initialised before DisposeFillMusic. A failure in Init
            ' therefore leaves the current fill music untouched, and Finally retires the
            ' half-built pipeline together with the prepared reader.
            playbackPipeline = CreateFillMusicWaveOutEvent()
            Dim fillAudioMonitor As New KaraokeAudioMonitorWaveProvider(preparedFrontTrack.Provider)
            playbackPipeline.Init(fillAudioMonitor)

            DisposeFillMusic()
            FillMusicOutput = playbackPipeline
            FillMusicReader = preparedFrontTrack.Reader
            FillMusicAudioMonitor = fillAudioMonitor
            CurrentFillMusicPath = path
            CurrentFillMusicEffectiveEndTime = preparedFrontTrack.EffectiveEnd
            ' Clearing both locals hands ownership to the form fields. Finally then skips retiring
            ' the live output, and the track no longer refers to the live reader when it is
            ' disposed.
            preparedFrontTrack.Reader = Nothing
            playbackPipeline = Nothing

            AddHandler FillMusicOutput.PlaybackStopped, AddressOf FillMusicOutput_PlaybackStopped
            ' With stored timing and intro fill enabled, the fade timers are stopped, the envelope
            ' is reset and the volume is set straight to the playback level. Otherwise playback
            ' starts and fades in.
            If HasCachedCurrentTiming() AndAlso IsFillMusicIntroFillEnabled() Then
                tmrFillMusicFade.Enabled = False
                tmrFillMusicFadeIn.Enabled = False
                FillToKaraokeEnvelope.Reset()
                FillMusicReader.Volume = GetFillMusicPlaybackVolumeScalar()
                FillMusicOutput.Play()
            Else
                FillMusicOutput.Play()
                BeginFillMusicFadeIn()
            End If

            KaraokeVisualTailActive = IsKaraokePlaybackActive()
            KaraokeBoundaryEndFillStarted = True
            KaraokeBoundaryFillFadeStarted = True
            FillMusicAutoStartArmed = True
            LastKaraokeToFillPromotionUtc = DateTime.UtcNow
            ' The started track leaves the queue before NextFillMusicPath is read. The cached next
            ' path is therefore the track after it.
            RemoveCurrentFillMusicQueueTrackByPath(path)
            NextFillMusicPath = GetNextQueuedFillMusicTrackPath()

            StartFillMusicStatusTimer()
            StartFillMusicEndDetection()
            UpdateFillMusicButtonState()
            UpdateLiveFillMusicStatus()
            KaraPlayerDiagnosticsHelper.LogEvent("Prepared karaoke-to-fill handover started. StoredTiming=" & HasCachedCurrentTiming().ToString() & "; FilePath=" & path)
        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent("Prepared karaoke-to-fill handover failed: " & ex.ToString())
            ' Only the current generation invalidates the prepared fill, because a stale run would
            ' otherwise discard a newer preparation.
            If handoverGeneration = FillHandoverGeneration Then
                PreparedFill.Invalidate()
            End If
        Finally
            ' playbackPipeline is non-null only when an exception hit between creating the output
            ' and handing it to the fields.
            If playbackPipeline IsNot Nothing Then
                QuiescentWaveOutEvent.RetirePipeline(playbackPipeline, If(preparedFrontTrack Is Nothing, Nothing, preparedFrontTrack.Reader))
                If preparedFrontTrack IsNot Nothing Then
                    preparedFrontTrack.Reader = Nothing
                End If
            End If

            If preparedFrontTrack IsNot Nothing Then
                preparedFrontTrack.Dispose()
            End If

            If handoverGeneration = FillHandoverGeneration Then
                FillHandoverPending = False
            End If

            ' Requeueing happens only after the front-track mismatch, and only if no newer
            ' handover took over and the form is still alive.
            If requeueAutoHandoverAfterFailure AndAlso handoverGeneration = FillHandoverGeneration AndAlso Not IsDisposed AndAlso Not Disposing Then
                StartAutoFillMusicIfRequired()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fire-and-forget. A zero or negative ID, no venue, or inactive online requests skip the
    ''' update. Otherwise it is recorded in the outbox before any network attempt, and delivery
    ''' reads it back from there.
    ''' </summary>
    Private Async Sub QueueOnlineRequestServerStatusUpdate(ByVal RemoteRequestID As Integer, ByVal RequestStatus As String, Optional ByVal RepeatAlert As Boolean = False)
        If RemoteRequestID <= 0 OrElse CurrentVenueID <= 0 OrElse Not CurrentVenueOnlineRequestsAreActive() Then Exit Sub

        DatabaseHelper.QueueOnlineRequestStatusUpdate(CurrentVenueID, RemoteRequestID, RequestStatus, RepeatAlert)
        KaraPlayerDiagnosticsHelper.LogEvent("Online request status queued for delivery. RemoteRequestID=" & RemoteRequestID.ToString() & "; Status=" & RequestStatus & "; RepeatAlert=" & RepeatAlert.ToString())
        Await DeliverPendingOnlineRequestStatusUpdatesAsync()
    End Sub

    Private Async Function DeliverPendingOnlineRequestStatusUpdatesAsync() As Task
        ' The flag is set before the in-progress check. A call that arrives during a running
        ' delivery is then picked up by that loop's Loop While instead of starting a second loop.
        OnlineRequestStatusOutboxDeliveryRequested = True
        If OnlineRequestStatusOutboxDeliveryInProgress Then Exit Function

        If CurrentVenueID <= 0 OrElse Not CurrentVenueOnlineRequestsAreActive() Then
            OnlineRequestStatusOutboxDeliveryRequested = False
            Exit Function
        End If

        If CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso Not CommercialOnlineV4HostedFeaturesAvailable() Then
            OnlineRequestStatusOutboxDeliveryRequested = False
            Exit Function
        End If

        Dim isCommercialDelivery As Boolean = CommercialOnlineV4Configuration.IsDesktopEnabled
        Dim apiBaseUrl As String = String.Empty
        Dim apiKey As String = String.Empty
        Dim venueCode As String = String.Empty

        If Not isCommercialDelivery Then
            apiBaseUrl = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
            apiKey = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID).Trim()
            venueCode = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()
            ' When legacy settings are missing, nothing is sent. The requested flag stays True and
            ' InProgress stays False.
            If String.IsNullOrWhiteSpace(apiBaseUrl) OrElse String.IsNullOrWhiteSpace(apiKey) OrElse String.IsNullOrWhiteSpace(venueCode) Then
                Exit Function
            End If
        End If

        OnlineRequestStatusOutboxDeliveryInProgress = True
        Try
            If isCommercialDelivery Then
                ' This establishes the commercial session once before draining. If it throws, the
                ' outer Catch ends this delivery.
                venueCode = Await EnsureCommercialOnlineV4SessionForCurrentVenueAsync(Nothing, Nothing)
            End If

            Do
                ' The flag is cleared at the start of each pass. Calls that arrive during the pass
                ' set it again and cause another pass over the pending list.
                OnlineRequestStatusOutboxDeliveryRequested = False
                Dim pendingUpdates = DatabaseHelper.GetPendingOnlineRequestStatusUpdates(CurrentVenueID)
                For Each pendingUpdate In pendingUpdates
                    ' The per-item Try means one failed update is recorded with its message, and
                    ' the rest of the list is still attempted.
                    Try
                        If isCommercialDelivery Then
                            Using update = Await GetCommercialOnlineV4Coordinator().UpdateRequestStatusAsync(pendingUpdate.RemoteRequestID, pendingUpdate.RequestStatus, pendingUpdate.RepeatAlert, CancellationToken.None)
                                If Not update.IsSuccessStatusCode Then
                                    Throw New InvalidOperationException(update.GetMessage("KaraPlayer Online could not update the phone request."))
                                End If
                            End Using
                        Else
                            Await UpdateOnlineRequestStatusOnServerAsync(apiBaseUrl, apiKey, venueCode, pendingUpdate.RemoteRequestID, pendingUpdate.RequestStatus, pendingUpdate.RepeatAlert)
                        End If
                        ' An item is marked complete only after the server call returned without
                        ' throwing.
                        DatabaseHelper.CompleteOnlineRequestStatusUpdate(pendingUpdate.OutboxID, pendingUpdate.RequestStatus)
                        KaraPlayerDiagnosticsHelper.LogEvent("Online request status delivered. RemoteRequestID=" & pendingUpdate.RemoteRequestID.ToString() & "; Status=" & pendingUpdate.RequestStatus & "; RepeatAlert=" & pendingUpdate.RepeatAlert.ToString())
                    Catch ex As Exception
                        DatabaseHelper.FailOnlineRequestStatusUpdate(pendingUpdate.OutboxID, ex.Message)
                        KaraPlayerDiagnosticsHelper.LogEvent("Online request status delivery deferred. RemoteRequestID=" & pendingUpdate.RemoteRequestID.ToString() & "; Status=" & pendingUpdate.RequestStatus & "; Exception=" & ex.Message)
                    End Try
                Next
            Loop While OnlineRequestStatusOutboxDeliveryRequested
        Catch ex As Exception
            ' Clearing the flag stops the trailing check from immediately repeating a delivery
            ' that failed as a whole.
            OnlineRequestStatusOutboxDeliveryRequested = False
            KaraPlayerDiagnosticsHelper.LogEvent("Online request status delivery deferred. Exception=" & ex.Message)
        Finally
            OnlineRequestStatusOutboxDeliveryInProgress = False
        End Try

        ' This catches a request that set the flag after the loop's last check, while InProgress
        ' was still True.
        If OnlineRequestStatusOutboxDeliveryRequested Then
            Await DeliverPendingOnlineRequestStatusUpdatesAsync()
        End If
    End Function

    ''' <summary>
    ''' Returns True only on success, and every failure throws, so the caller treats "no exception"
    ''' as delivered. Each call uses a new HttpClient with a 20-second timeout.
    ''' </summary>
    Private Async Function UpdateOnlineRequestStatusOnServerAsync(ByVal ApiBaseUrl As String, ByVal ApiKey As String, ByVal VenueCode As String, ByVal RemoteRequestID As Integer, ByVal RequestStatus As String, Optional ByVal RepeatAlert As Boolean = False) As Task(Of Boolean)
        Dim requestUrl = BuildOnlineRequestStatusUpdateUrl(ApiBaseUrl, ApiKey, VenueCode, RemoteRequestID, RequestStatus, RepeatAlert)
        Using httpClient As New HttpClient()
            httpClient.Timeout = TimeSpan.FromSeconds(20)
            Using response = Await httpClient.GetAsync(requestUrl)
                Dim responseBody = Await response.Content.ReadAsStringAsync()
                If Not response.IsSuccessStatusCode Then
                    ' A non-success HTTP status throws with the status code and the raw response
                    ' body in the message.
                    Throw New InvalidOperationException("The online request status API returned HTTP " & CInt(response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & responseBody)
                End If

                Using apiResponse As JsonDocument = JsonDocument.Parse(responseBody)
                    Dim rootResponse As JsonElement = apiResponse.RootElement
                    Dim successValue As JsonElement
                    ' A success response must be JSON with a "success" property. Parse throws on
                    ' malformed JSON, and GetBoolean throws if the value is not true or false.
                    If Not rootResponse.TryGetProperty("success", successValue) Then
                        Throw New InvalidOperationException("The request status API response did not include a success value.")
                    End If
                    If Not successValue.GetBoolean() Then
                        ' success=false throws with the server's "message" when one is present,
                        ' and a fixed text otherwise.
                        Dim errorMessage As String = GetJsonString(rootResponse, "message")
                        If String.IsNullOrWhiteSpace(errorMessage) Then errorMessage = "The request status API returned an error."
                        Throw New InvalidOperationException(errorMessage)
                    End If
                End Using
            End Using
        End Using

        Return True
    End Function

End Class

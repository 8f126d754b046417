' Drives the call-next-singer flow for the presenter form. Each time the active queue is reloaded,
' the top entry is checked, and in Ask or Auto mode a pending call is armed on a timer, but only
' while a performance started from the top of the queue is playing. The timer polls until the
' track passes a set percentage of its length. It then rechecks that the same entry is still
' first, uncalled and unsuppressed before applying the mode. The pending entry and the performance
' it was armed for live in shared fields that CancelDelayedCallNextSinger resets together. Manual
' call, call-again, back-to-queued and block actions reuse the same lifecycle helpers, and the
' audience main screen is toggled between next singer and message.
Imports NAudio.Wave

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Polls for the moment a pending call should fire. ScheduleDelayedCallNextSinger arms it and
    ''' sets its interval, and CancelDelayedCallNextSinger stops it. Its Tick handler decides each
    ''' time whether to keep waiting, give up or apply the call.
    ''' </summary>
    Private WithEvents tmrDelayedCallNextSinger As Timer

    ''' <summary>
    ''' Entry point after a queue reload, where item 0 of the list is treated as the top of the
    ''' queue. It clears tracking state, respects calls or suppressions already made, and in Ask or
    ''' Auto mode schedules the delayed call. It never calls the singer directly. The call only
    ''' happens later in the timer Tick.
    ''' </summary>
    Private Sub NotifyOnlineRequestIfFirstActiveQueueEntryIsUpNext(ActiveQueueEntries As List(Of DatabaseHelper.QueueEntrySummary))

        ' An empty queue resets both tracking IDs to 0, so whichever entry next reaches the top is
        ' seen as changed.
        If ActiveQueueEntries Is Nothing OrElse ActiveQueueEntries.Count = 0 Then
            LastFirstActiveQueueEntryID = 0
            LastOnlineRequestUpNextRemoteRequestID = 0
            CancelDelayedCallNextSinger()
            ClearAudienceMainScreenNextSingerDisplay()
            Exit Sub
        End If

        Dim FirstActiveQueueEntry As DatabaseHelper.QueueEntrySummary = ActiveQueueEntries.Item(0)

        ' A missing top entry, or one whose ID is not positive, is handled exactly like an empty
        ' queue.
        If FirstActiveQueueEntry Is Nothing OrElse FirstActiveQueueEntry.QueueEntryID <= 0 Then
            LastFirstActiveQueueEntryID = 0
            LastOnlineRequestUpNextRemoteRequestID = 0
            CancelDelayedCallNextSinger()
            ClearAudienceMainScreenNextSingerDisplay()
            Exit Sub
        End If

        ' Both reconcile steps run before the callable check, so lower entries and the audience
        ' display are updated even when the top entry cannot be called.
        ReconcileNonTopActiveQueueEntryCallStates(ActiveQueueEntries)
        ReconcileAudienceMainScreenNextSingerDisplay()

        If Not QueueEntryCanBeCalledOrDisplayedAsNextSinger(FirstActiveQueueEntry) Then
            CancelDelayedCallNextSinger()
            ClearAudienceMainScreenNextSingerDisplay()
            Exit Sub
        End If

        ' LastFirstActiveQueueEntryID is only updated past the callable check. If the last top was
        ' 12 and entry 15 now leads, this is True; on the next reload with 15 still on top it is
        ' False.
        Dim FirstActiveQueueEntryChanged As Boolean = FirstActiveQueueEntry.QueueEntryID <> LastFirstActiveQueueEntryID
        LastFirstActiveQueueEntryID = FirstActiveQueueEntry.QueueEntryID

        ' An entry that is already called is never called again here. Only a pending timer aimed
        ' at this same entry is dropped.
        If FirstActiveQueueEntry.IsCalled Then
            If PendingDelayedCallNextQueueEntryID = FirstActiveQueueEntry.QueueEntryID Then
                CancelDelayedCallNextSinger()
            End If

            Exit Sub
        End If

        Dim CallNextSingerMode As String = DatabaseHelper.GetCallNextSingerMode()

        If String.Equals(CallNextSingerMode, "Off", StringComparison.OrdinalIgnoreCase) Then
            If PendingDelayedCallNextQueueEntryID = FirstActiveQueueEntry.QueueEntryID Then
                CancelDelayedCallNextSinger()
            End If

            Exit Sub
        End If

        ' A suppression is honoured only while the same entry stays on top. Once a suppressed
        ' entry newly reaches the top, it falls through, has its suppression cleared below, and
        ' goes through the call flow again.
        If FirstActiveQueueEntry.IsCallSuppressed AndAlso
           Not FirstActiveQueueEntryChanged Then
            If PendingDelayedCallNextQueueEntryID = FirstActiveQueueEntry.QueueEntryID Then
                CancelDelayedCallNextSinger()
            End If

            Exit Sub
        End If

        If FirstActiveQueueEntry.IsCallSuppressed Then
            ClearQueueEntryCallSuppressionForTopOfQueue(FirstActiveQueueEntry)
        End If

        ' Auto arms the timer only while a performance is playing and that performance was started
        ' from the first active entry. Otherwise any pending call is cancelled and the reason is
        ' logged.
        If String.Equals(CallNextSingerMode, "Auto", StringComparison.OrdinalIgnoreCase) Then
            If CurrentQueueEntryID > 0 AndAlso IsKaraokePlaybackActive() Then
                If CurrentPerformanceStartedFromFirstActiveQueueEntry = False Then
                    KaraPlayerDiagnosticsHelper.LogEvent("Automatic Call Next Singer suppressed because the current performance was started out of queue order. CurrentQueueEntryID=" & CurrentQueueEntryID.ToString() & "; CandidateQueueEntryID=" & FirstActiveQueueEntry.QueueEntryID.ToString())
                    CancelDelayedCallNextSinger()
                    Exit Sub
                End If

                ScheduleDelayedCallNextSinger(FirstActiveQueueEntry)
                Exit Sub
            End If

            KaraPlayerDiagnosticsHelper.LogEvent("Automatic Call Next Singer deferred because no current karaoke performance is active. CandidateQueueEntryID=" & FirstActiveQueueEntry.QueueEntryID.ToString())
            CancelDelayedCallNextSinger()

            Exit Sub
        End If

        ' Ask follows the same gating as Auto. The two modes differ only once the timer fires, in
        ' ApplyCallNextSingerModeToQueueEntry.
        If String.Equals(CallNextSingerMode, "Ask", StringComparison.OrdinalIgnoreCase) Then
            If CurrentQueueEntryID > 0 AndAlso IsKaraokePlaybackActive() Then
                If CurrentPerformanceStartedFromFirstActiveQueueEntry = False Then
                    KaraPlayerDiagnosticsHelper.LogEvent("Automatic Call Next Singer prompt suppressed because the current performance was started out of queue order. CurrentQueueEntryID=" & CurrentQueueEntryID.ToString() & "; CandidateQueueEntryID=" & FirstActiveQueueEntry.QueueEntryID.ToString())
                    CancelDelayedCallNextSinger()
                    Exit Sub
                End If

                ScheduleDelayedCallNextSinger(FirstActiveQueueEntry)
                Exit Sub
            End If

            KaraPlayerDiagnosticsHelper.LogEvent("Automatic Call Next Singer prompt deferred because no current karaoke performance is active. CandidateQueueEntryID=" & FirstActiveQueueEntry.QueueEntryID.ToString())
            CancelDelayedCallNextSinger()

            Exit Sub
        End If

        ' Any mode string other than Off, Auto or Ask drops a pending call.
        CancelDelayedCallNextSinger()

    End Sub

    ''' <summary>
    ''' Searches the grid's bound items, not the database, so it returns only entries currently
    ''' shown. The result is Nothing for an ID that is not positive or not displayed.
    ''' </summary>
    Private Function GetDisplayedQueueEntryByID(QueueEntryID As Integer) As DatabaseHelper.QueueEntrySummary

        If QueueEntryID <= 0 Then
            Return Nothing
        End If

        For Each QueueRow As DataGridViewRow In grdSingerQueue.Rows
            Dim QueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(QueueRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)

            If QueueEntry IsNot Nothing AndAlso
               QueueEntry.QueueEntryID = QueueEntryID Then
                Return QueueEntry
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns 0 as the "no entry" value when the queue has no first active entry.
    ''' </summary>
    Private Function GetFirstActiveDisplayedQueueEntryID() As Integer

        Dim FirstActiveQueueEntry As DatabaseHelper.QueueEntrySummary = GetFirstActiveDisplayedQueueEntry()

        If FirstActiveQueueEntry Is Nothing Then
            Return 0
        End If

        Return FirstActiveQueueEntry.QueueEntryID

    End Function

    ''' <summary>
    ''' The guard stops ID 0 from matching the 0 that GetFirstActiveDisplayedQueueEntryID returns
    ''' when there is no first entry.
    ''' </summary>
    Private Function QueueEntryIsFirstActiveDisplayedQueueEntry(QueueEntryID As Integer) As Boolean

        If QueueEntryID <= 0 Then
            Return False
        End If

        Return QueueEntryID = GetFirstActiveDisplayedQueueEntryID()

    End Function

    ''' <summary>
    ''' Builds a modal prompt in code and returns True only when Call Singer Now is clicked. Enter
    ''' maps to that button through AcceptButton. Escape, Not Now or closing the window all give
    ''' Cancel and so False.
    ''' </summary>
    Private Function ConfirmCallNextSingerNow(QueueEntry As DatabaseHelper.QueueEntrySummary) As Boolean

        If QueueEntry Is Nothing Then Return False

        Using frm As New Form
            frm.Text = "Call Next Singer"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.MinimizeBox = False
            frm.MaximizeBox = False
            frm.ShowInTaskbar = False
            frm.ClientSize = New Size(700, 360)
            frm.MinimumSize = New Size(700, 360)

            Dim OuterLayout As New TableLayoutPanel
            OuterLayout.Dock = DockStyle.Fill
            OuterLayout.ColumnCount = 1
            OuterLayout.RowCount = 2
            OuterLayout.Padding = New Padding(18)
            OuterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            OuterLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            ' The buttons get a fixed 62-pixel row, and the message area takes all remaining
            ' height.
            OuterLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 62))

            Dim ContentLayout As New TableLayoutPanel
            ContentLayout.Dock = DockStyle.Fill
            ContentLayout.ColumnCount = 2
            ContentLayout.RowCount = 1
            ' The icon column is fixed at 62 pixels, and the text column fills the rest of the
            ' width.
            ContentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 62))
            ContentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ContentLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim Icon As New PictureBox
            Icon.Image = SystemIcons.Question.ToBitmap()
            ' ToBitmap creates a new bitmap, and the PictureBox does not free its Image on its
            ' own. This handler releases it when the Using block disposes the form.
            AddHandler frm.Disposed, Sub() Icon.Image.Dispose()
            Icon.SizeMode = PictureBoxSizeMode.CenterImage
            Icon.Dock = DockStyle.Top
            Icon.Width = 48
            Icon.Height = 48

            Dim MessageLayout As New TableLayoutPanel
            MessageLayout.Dock = DockStyle.Fill
            MessageLayout.ColumnCount = 1
            MessageLayout.RowCount = 2
            MessageLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            MessageLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
            MessageLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim TitleLabel As New Label
            TitleLabel.Text = "Call this singer now?"
            TitleLabel.Dock = DockStyle.Fill
            TitleLabel.TextAlign = ContentAlignment.MiddleLeft
            TitleLabel.Font = New Font(frm.Font.FontFamily, 15, FontStyle.Regular)

            Dim QuestionLabel As New Label
            QuestionLabel.Text = "Singer: " & QueueEntry.Singer & Environment.NewLine &
                                 "Song: " & QueueEntry.Artist & " — " & QueueEntry.Song & Environment.NewLine & Environment.NewLine &
                                 "Call Singer Now will show You're up next on their phone if this is an online request." & Environment.NewLine &
                                 "Not Now leaves them queued so they can be called later from the singer queue."
            QuestionLabel.Dock = DockStyle.Fill
            QuestionLabel.TextAlign = ContentAlignment.TopLeft
            QuestionLabel.Font = New Font(frm.Font.FontFamily, 12.5F, FontStyle.Regular)

            Dim ButtonsLayout As New TableLayoutPanel
            ButtonsLayout.Dock = DockStyle.Fill
            ButtonsLayout.ColumnCount = 2
            ButtonsLayout.RowCount = 1
            ButtonsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            ButtonsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            ButtonsLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            ButtonsLayout.Padding = New Padding(0, 10, 0, 0)

            Dim CallNowButton As New Button
            CallNowButton.Text = "Call Singer Now"
            KaraPlayerStyleHelper.AddThemeTag(CallNowButton, "Primary")
            CallNowButton.Dock = DockStyle.Fill
            CallNowButton.DialogResult = DialogResult.OK
            CallNowButton.Font = New Font(frm.Font.FontFamily, 10, FontStyle.Bold)

            Dim NotNowButton As New Button
            NotNowButton.Text = "Not Now"
            KaraPlayerStyleHelper.AddThemeTag(NotNowButton, "Secondary")
            NotNowButton.Dock = DockStyle.Fill
            NotNowButton.DialogResult = DialogResult.Cancel
            NotNowButton.Font = New Font(frm.Font.FontFamily, 10, FontStyle.Bold)

            MessageLayout.Controls.Add(TitleLabel, 0, 0)
            MessageLayout.Controls.Add(QuestionLabel, 0, 1)

            ContentLayout.Controls.Add(Icon, 0, 0)
            ContentLayout.Controls.Add(MessageLayout, 1, 0)

            ButtonsLayout.Controls.Add(CallNowButton, 0, 0)
            ButtonsLayout.Controls.Add(NotNowButton, 1, 0)

            OuterLayout.Controls.Add(ContentLayout, 0, 0)
            OuterLayout.Controls.Add(ButtonsLayout, 0, 1)

            frm.Controls.Add(OuterLayout)
            KaraPlayerStyleHelper.ApplyDialogFormStyle(frm)
            frm.AcceptButton = CallNowButton
            frm.CancelButton = NotNowButton

            ' Shown with this form as owner, so CenterParent centres it over the presenter.
            Return frm.ShowDialog(Me) = DialogResult.OK
        End Using

    End Function

    ''' <summary>
    ''' A queue entry counts as online only when the lookup finds a record with a positive
    ''' RemoteRequestID.
    ''' </summary>
    Private Function QueueEntryHasLinkedOnlineRequest(QueueEntry As DatabaseHelper.QueueEntrySummary) As Boolean

        If QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Return False

        Dim OnlineRequest As DatabaseHelper.OnlineRequestSummary = DatabaseHelper.GetOnlineRequestForQueueEntry(QueueEntry.QueueEntryID, QueueEntry.TrackID)

        Return OnlineRequest IsNot Nothing AndAlso OnlineRequest.RemoteRequestID > 0

    End Function

    Private Function GetLinkedOnlineRequestForQueueEntry(QueueEntry As DatabaseHelper.QueueEntrySummary) As DatabaseHelper.OnlineRequestSummary

        If QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Return Nothing

        Return DatabaseHelper.GetOnlineRequestForQueueEntry(QueueEntry.QueueEntryID, QueueEntry.TrackID)

    End Function

    ''' <summary>
    ''' Validates the linked request and the venue, asks for confirmation, then updates the server,
    ''' records the block locally, queues an Ignored status and refreshes the online tab. Because
    ''' the server call comes first, an exception there leaves no local block. Nothing in this
    ''' method removes queue entries.
    ''' </summary>
    Private Sub BlockLinkedOnlineRequesterFromQueue(QueueEntry As DatabaseHelper.QueueEntrySummary)

        Dim OnlineRequest As DatabaseHelper.OnlineRequestSummary = GetLinkedOnlineRequestForQueueEntry(QueueEntry)

        ' The requester token is passed to both the server update and the local block, so a blank
        ' token stops the action before anything changes.
        If OnlineRequest Is Nothing OrElse OnlineRequest.RemoteRequestID <= 0 OrElse String.IsNullOrWhiteSpace(OnlineRequest.RequesterToken) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Block Online Singer", "This queue entry cannot be linked safely to an online requester.", "OK")
            Exit Sub
        End If

        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "Block Online Singer", "Select an active venue before blocking an online singer.", "OK")
            Exit Sub
        End If

        Dim ConfirmationMessage As String = "Block " & OnlineRequest.SingerName & " from sending further requests to this venue?" & Environment.NewLine & Environment.NewLine &
                                            "Their current online requests will also be hidden."

        If frmKaraPlayerDialog.ShowConfirmation(Me, "Block Online Singer", ConfirmationMessage, "Block Singer", "Cancel", KaraPlayerDialogIcon.Warning) = False Then
            Exit Sub
        End If

        Try
            UpdateOnlineRequesterBlockOnServerBlocking(OnlineRequest.RequesterToken, True, OnlineRequest.SingerName, OnlineRequest.SingerName, OnlineRequest.Artist, OnlineRequest.Title, OnlineRequest.RemoteRequestID)
            DatabaseHelper.BlockOnlineRequesterForVenue(CurrentVenueID, OnlineRequest.RequesterToken, OnlineRequest.SingerName, OnlineRequest.SingerName, OnlineRequest.Artist, OnlineRequest.Title, OnlineRequest.RemoteRequestID, CurrentShowID)
            QueueOnlineRequestServerStatusUpdate(OnlineRequest.RemoteRequestID, "Ignored", False)
            RefreshOnlineRequestsTab(True)
        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogHandledError("BlockLinkedOnlineRequesterFromQueue", ex.ToString())
            frmKaraPlayerDialog.ShowError(Me, "Block Online Singer", "KaraPlayer could not block this online singer. No queue entries were removed.", "OK")
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches on the configured mode. Off does nothing. Ask suppresses non-online entries
    ''' without a prompt and asks about online ones. Auto calls the entry outright. Any other value
    ''' also does nothing.
    ''' </summary>
    Private Sub ApplyCallNextSingerModeToQueueEntry(QueueEntry As DatabaseHelper.QueueEntrySummary)

        If QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Exit Sub

        Dim CallNextSingerMode As String = DatabaseHelper.GetCallNextSingerMode()

        If String.Equals(CallNextSingerMode, "Off", StringComparison.OrdinalIgnoreCase) Then Exit Sub

        If String.Equals(CallNextSingerMode, "Ask", StringComparison.OrdinalIgnoreCase) Then

            If QueueEntryHasLinkedOnlineRequest(QueueEntry) = False Then
                KaraPlayerDiagnosticsHelper.LogEvent("Call Next Singer Ask mode suppressed automatic non-online queue entry. QueueEntryID=" & QueueEntry.QueueEntryID.ToString())
                SetQueueEntrySuppressedAndNotifyPhone(QueueEntry)
                Exit Sub
            End If

            If ConfirmCallNextSingerNow(QueueEntry) Then
                SetQueueEntryCalledAndNotifyPhone(QueueEntry)
            Else
                SetQueueEntrySuppressedAndNotifyPhone(QueueEntry)
            End If

            Exit Sub

        End If

        If String.Equals(CallNextSingerMode, "Auto", StringComparison.OrdinalIgnoreCase) Then
            SetQueueEntryCalledAndNotifyPhone(QueueEntry)
        End If

    End Sub

    ''' <summary>
    ''' Clears the main-screen next-singer display only when it is showing this entry. That is true
    ''' when the display holds this entry's ID explicitly. It is also true when no ID is set and
    ''' this entry is first while alternation or NextSinger mode is on.
    ''' </summary>
    Private Sub ClearAudienceMainScreenNextSingerForQueueEntry(QueueEntry As DatabaseHelper.QueueEntrySummary)

        If QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Exit Sub

        Dim NextSingerIsQueueEntry As Boolean = (AudienceMainScreenNextSingerQueueEntryID = QueueEntry.QueueEntryID)
        Dim FirstQueuedAudienceDisplayIsActive As Boolean = (AudienceMainScreenNextSingerQueueEntryID <= 0 AndAlso
                                                             QueueEntryIsFirstActiveDisplayedQueueEntry(QueueEntry.QueueEntryID) AndAlso
                                                             (AudienceMainScreenAlternatingActive OrElse CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.NextSinger))

        If NextSingerIsQueueEntry OrElse FirstQueuedAudienceDisplayIsActive Then
            ClearAudienceMainScreenNextSingerDisplay()
        End If

    End Sub

    ''' <summary>
    ''' Records both the entry to call and the performance it was armed during. The Tick handler can
    ''' then cancel if a different performance starts. A CurrentQueueEntryID of 0 means nothing is
    ''' performing, so nothing is armed.
    ''' </summary>
    Private Sub ScheduleDelayedCallNextSinger(QueueEntry As DatabaseHelper.QueueEntrySummary)

        If QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 OrElse CurrentQueueEntryID <= 0 Then
            CancelDelayedCallNextSinger()
            Exit Sub
        End If

        Dim CallNextSingerMode As String = DatabaseHelper.GetCallNextSingerMode()

        ' The mode is re-read here, so a mode switched to Off since the queue check still prevents
        ' arming.
        If Not String.Equals(CallNextSingerMode, "Ask", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(CallNextSingerMode, "Auto", StringComparison.OrdinalIgnoreCase) Then
            CancelDelayedCallNextSinger()
            Exit Sub
        End If

        PendingDelayedCallNextQueueEntryID = QueueEntry.QueueEntryID
        PendingDelayedCallNextPerformanceQueueEntryID = CurrentQueueEntryID
        tmrDelayedCallNextSinger.Interval = DelayedCallNextSingerTimerIntervalMilliseconds
        tmrDelayedCallNextSinger.Enabled = True

    End Sub

    ''' <summary>
    ''' Every give-up path in this file ends here, which keeps the timer state and both pending IDs
    ''' consistent with each other.
    ''' </summary>
    Private Sub CancelDelayedCallNextSinger()

        tmrDelayedCallNextSinger.Enabled = False
        PendingDelayedCallNextQueueEntryID = 0
        PendingDelayedCallNextPerformanceQueueEntryID = 0

    End Sub

    ''' <summary>
    ''' Returns False while a fade is running or playback is paused or stopped. The Tick handler
    ''' treats that as "wait", not "cancel". Video state comes from the Windows Media Player
    ''' control, and audio state from the NAudio output device.
    ''' </summary>
    Private Function IsCurrentKaraokePlaybackRunningForDelayedCallNext() As Boolean

        If tmrFade IsNot Nothing AndAlso tmrFade.Enabled Then
            Return False
        End If

        If IsCurrentLoadedVideo() Then
            If PresenterVideoPlayer Is Nothing Then
                Return False
            End If

            Return PresenterVideoPlayer.playState = WMPLib.WMPPlayState.wmppsPlaying
        End If

        If AudioOutput Is Nothing Then
            Return False
        End If

        Return AudioOutput.PlaybackState = PlaybackState.Playing

    End Function

    ''' <summary>
    ''' The trigger is reached when position is at least duration × percentage / 100. For a
    ''' 200-second track at 75, that is at 150 seconds. An unknown or zero duration returns False,
    ''' so the timer keeps polling.
    ''' </summary>
    Private Function CurrentKaraokePlaybackHasReachedDelayedCallNextPoint() As Boolean

        Dim CurrentPosition As TimeSpan = TimeSpan.Zero
        Dim TotalDuration As TimeSpan = TimeSpan.Zero

        If IsCurrentLoadedVideo() Then
            CurrentPosition = GetCurrentVideoPosition()
            TotalDuration = GetCurrentVideoDuration()
        Else
            If AudioReader Is Nothing Then
                Return False
            End If

            CurrentPosition = AudioReader.CurrentTime
            TotalDuration = AudioReader.TotalTime
        End If

        If TotalDuration.TotalMilliseconds <= 0 Then Return False
        If CurrentPosition.TotalMilliseconds < 0 Then Return False

        Dim TriggerPercentage As Double = CurrentCallNextSingerTriggerPercentage / 100

        Return CurrentPosition.TotalMilliseconds >= TotalDuration.TotalMilliseconds * TriggerPercentage

    End Function

    ''' <summary>
    ''' Checks run from cheapest to most specific. First, is something pending? Next, is the same
    ''' performance still active? Then, is playback running, and is the entry still first, callable
    ''' and untouched? Is the mode still valid? Only when the trigger point is reached does anything
    ''' change.
    ''' </summary>
    Private Sub tmrDelayedCallNextSinger_Tick(sender As Object, e As EventArgs) Handles tmrDelayedCallNextSinger.Tick

        If PendingDelayedCallNextQueueEntryID <= 0 Then
            CancelDelayedCallNextSinger()
            Exit Sub
        End If

        ' A different performance, or a stopped show, cancels the call, because the arming
        ' condition no longer holds.
        If CurrentShowID <= 0 OrElse CurrentQueueEntryID <= 0 OrElse PendingDelayedCallNextPerformanceQueueEntryID <> CurrentQueueEntryID OrElse IsKaraokePlaybackActive() = False Then
            CancelDelayedCallNextSinger()
            Exit Sub
        End If

        ' A fade or pause only delays the call, so the pending state is kept for a later tick.
        If Not IsCurrentKaraokePlaybackRunningForDelayedCallNext() Then
            Exit Sub
        End If

        Dim QueueEntryID As Integer = PendingDelayedCallNextQueueEntryID
        Dim QueueEntry As DatabaseHelper.QueueEntrySummary = GetDisplayedQueueEntryByID(QueueEntryID)

        ' The entry is read from the grid again, so reordering, a manual call or a suppression
        ' made since scheduling all cancel the automatic call.
        If QueueEntry Is Nothing OrElse QueueEntry.IsHoldingSeparator OrElse
           Not QueueEntryCanBeCalledOrDisplayedAsNextSinger(QueueEntry) OrElse
           QueueEntry.IsCalled OrElse
           QueueEntry.IsCallSuppressed OrElse
           Not QueueEntryIsFirstActiveDisplayedQueueEntry(QueueEntryID) Then
            CancelDelayedCallNextSinger()
            Exit Sub
        End If

        Dim CallNextSingerMode As String = DatabaseHelper.GetCallNextSingerMode()

        If String.Equals(CallNextSingerMode, "Off", StringComparison.OrdinalIgnoreCase) Then
            CancelDelayedCallNextSinger()
            Exit Sub
        End If

        If Not String.Equals(CallNextSingerMode, "Ask", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(CallNextSingerMode, "Auto", StringComparison.OrdinalIgnoreCase) Then
            CancelDelayedCallNextSinger()
            Exit Sub
        End If

        If CurrentKaraokePlaybackHasReachedDelayedCallNextPoint() = False Then
            Exit Sub
        End If

        ' Cancels before applying the mode. Ask mode may open a modal dialog whose message loop
        ' keeps delivering Tick events, and this stops the same call from firing twice.
        CancelDelayedCallNextSinger()

        Try
            ApplyCallNextSingerModeToQueueEntry(QueueEntry)
            RefreshSingerQueue(QueueEntryID, "", 0)
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Call Next Singer", "KaraPlayer could not update the next singer call status." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the other guards, the callable and first-entry checks throw. Callers catch the
    ''' exception and show its message. The call-again path passes True as the final lifecycle
    ''' argument where this one passes False.
    ''' </summary>
    Private Sub SetQueueEntryCalledAndNotifyPhone(QueueEntry As DatabaseHelper.QueueEntrySummary)

        If CurrentShowID <= 0 OrElse QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Exit Sub

        If Not QueueEntryCanBeCalledOrDisplayedAsNextSinger(QueueEntry) Then
            Throw New InvalidOperationException("This queued singer cannot be called because no song is assigned.")
        End If

        If Not QueueEntryIsFirstActiveDisplayedQueueEntry(QueueEntry.QueueEntryID) Then
            Throw New InvalidOperationException("Only the first active singer in the queue can be called.")
        End If

        ApplyQueueEntryCallLifecycle(QueueEntry, "Called", "UpNext", True, False)

    End Sub

    ''' <summary>
    ''' A pending delayed call for this entry is cancelled first, so the timer cannot call an entry
    ''' the operator just set back.
    ''' </summary>
    Private Sub SetQueueEntrySuppressedAndNotifyPhone(QueueEntry As DatabaseHelper.QueueEntrySummary)

        If CurrentShowID <= 0 OrElse QueueEntry Is Nothing OrElse QueueEntry.QueueEntryID <= 0 Then Exit Sub

        If PendingDelayedCallNextQueueEntryID = QueueEntry.QueueEntryID Then
            CancelDelayedCallNextSinger()
        End If

        ApplyQueueEntryCallLifecycle(QueueEntry, "Suppressed", "Queued", False, False)

    End Sub

    ''' <summary>
    ''' The first-entry check runs before the lookup so the operator gets a warning.
    ''' SetQueueEntryCalledAndNotifyPhone repeats both checks and throws if the state changed in
    ''' between.
    ''' </summary>
    Private Sub CallQueueEntryNowFromPresenter(QueueEntryID As Integer)

        If CurrentShowID <= 0 OrElse QueueEntryID <= 0 Then
            Exit Sub
        End If

        If Not QueueEntryIsFirstActiveDisplayedQueueEntry(QueueEntryID) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Call Singer Now", "Only the first active singer in the queue can be called now.", "OK")
            Exit Sub
        End If

        Dim QueueEntry As DatabaseHelper.QueueEntrySummary = GetDisplayedQueueEntryByID(QueueEntryID)

        If QueueEntry Is Nothing Then
            Exit Sub
        End If

        If Not QueueEntryCanBeCalledOrDisplayedAsNextSinger(QueueEntry) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Call Singer Now", "This queued singer cannot be called because no song is assigned." & Environment.NewLine & Environment.NewLine & "Double-click this queue entry, or use Add a Singer, to assign a song.", "OK")
            Exit Sub
        End If

        Try
            SetQueueEntryCalledAndNotifyPhone(QueueEntry)
            RefreshSingerQueue(QueueEntryID, "", 0)
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Call Singer Now", "KaraPlayer could not call the selected singer." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try

    End Sub

    ''' <summary>
    ''' Refused while a track plays and for entries not yet called, so it only repeats an earlier
    ''' call for the current top entry.
    ''' </summary>
    Private Sub CallQueueEntryAgainFromPresenter(QueueEntryID As Integer)

        If CurrentShowID <= 0 OrElse QueueEntryID <= 0 Then
            Exit Sub
        End If

        If IsKaraokePlaybackActive() Then
            frmKaraPlayerDialog.ShowWarning(Me, "Call Singer Again", "The singer cannot be called again while a karaoke track is playing.", "OK")
            Exit Sub
        End If

        If Not QueueEntryIsFirstActiveDisplayedQueueEntry(QueueEntryID) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Call Singer Again", "Only the first active singer in the queue can be called again.", "OK")
            Exit Sub
        End If

        Dim QueueEntry As DatabaseHelper.QueueEntrySummary = GetDisplayedQueueEntryByID(QueueEntryID)

        If QueueEntry Is Nothing Then
            Exit Sub
        End If

        If Not QueueEntryCanBeCalledOrDisplayedAsNextSinger(QueueEntry) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Call Singer Again", "This queued singer cannot be called because no song is assigned." & Environment.NewLine & Environment.NewLine & "Double-click this queue entry, or use Add a Singer, to assign a song.", "OK")
            Exit Sub
        End If

        If Not QueueEntry.IsCalled Then
            frmKaraPlayerDialog.ShowWarning(Me, "Call Singer Again", "The selected singer has not been called yet.", "OK")
            Exit Sub
        End If

        Try
            ApplyQueueEntryCallLifecycle(QueueEntry, "Called", "UpNext", True, True)
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Call Singer Again", "KaraPlayer could not call the selected singer again." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try

    End Sub

    ''' <summary>
    ''' Unlike calling, this has no first-entry check, so any displayed entry can be set back to
    ''' queued.
    ''' </summary>
    Private Sub ChangeQueueEntryBackToQueuedFromPresenter(QueueEntryID As Integer)

        If CurrentShowID <= 0 OrElse QueueEntryID <= 0 Then
            Exit Sub
        End If

        Dim QueueEntry As DatabaseHelper.QueueEntrySummary = GetDisplayedQueueEntryByID(QueueEntryID)

        If QueueEntry Is Nothing Then
            Exit Sub
        End If

        Try
            SetQueueEntrySuppressedAndNotifyPhone(QueueEntry)
            RefreshSingerQueue(QueueEntryID, "", 0)
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Change Back to Queued", "KaraPlayer could not change the selected singer back to queued." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try

    End Sub

    ''' <summary>
    ''' Adding an empty string turns a Nothing argument into an empty string before Trim. Only one
    ''' trailing slash is removed, so "X/api/" becomes "X/api". The venue code is upper-cased with
    ''' the invariant culture, and every value is escaped. repeat_alert=1 is appended only for
    ''' repeat calls.
    ''' </summary>
    Private Function BuildOnlineRequestStatusUpdateUrl(ApiBaseUrl As String,
                                                       ApiKey As String,
                                                       VenueCode As String,
                                                       RemoteRequestID As Integer,
                                                       RequestStatus As String,
                                                       Optional RepeatAlert As Boolean = False) As String

        Dim BaseUrl As String = (ApiBaseUrl & "").Trim()
        If BaseUrl.EndsWith("/") Then BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)

        Dim ResultUrl As String = BaseUrl & "/update_request_status.php?venue_code=" & Uri.EscapeDataString((VenueCode & "").Trim().ToUpperInvariant()) &
                                  "&request_id=" & Uri.EscapeDataString(RemoteRequestID.ToString(Globalization.CultureInfo.InvariantCulture)) &
                                  "&status=" & Uri.EscapeDataString((RequestStatus & "").Trim()) &
                                  "&key=" & Uri.EscapeDataString((ApiKey & "").Trim())

        If RepeatAlert Then
            ResultUrl &= "&repeat_alert=1"
        End If

        Return ResultUrl

    End Function

    ''' <summary>
    ''' While a track plays, or when there is no next-singer text, alternation stops and the screen
    ''' returns to Normal. With no audience message, the next singer is shown steadily without the
    ''' timer. Otherwise alternation starts with the next singer visible.
    ''' </summary>
    Private Sub StartAudienceMainScreenNextSingerMessageAlternation()

        If IsKaraokePlaybackActive() Then
            StopAudienceMainScreenNextSingerMessageAlternation(True)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(GetNextSingerMainScreenText()) Then
            StopAudienceMainScreenNextSingerMessageAlternation(True)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(CurrentAudienceMessage) Then
            StopAudienceMainScreenNextSingerMessageAlternation(False)
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.NextSinger
            RefreshAudienceOutputState()
            UpdateAudienceMainScreenButtonStates()
            Exit Sub
        End If

        AudienceMainScreenAlternatingActive = True
        AudienceMainScreenAlternateNextSingerVisible = True
        CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.NextSinger
        tmrAudienceMainScreenAlternate.Interval = AudienceMainScreenAlternateIntervalMilliseconds
        tmrAudienceMainScreenAlternate.Enabled = True

        RefreshAudienceOutputState()
        UpdateAudienceMainScreenButtonStates()

    End Sub

    ''' <summary>
    ''' Always leaves the next singer marked visible, so a later start begins on it. The display
    ''' mode returns to Normal only when the caller asks for it.
    ''' </summary>
    Private Sub StopAudienceMainScreenNextSingerMessageAlternation(Optional ResetMainScreenMode As Boolean = False)

        AudienceMainScreenAlternatingActive = False
        AudienceMainScreenAlternateNextSingerVisible = True

        If tmrAudienceMainScreenAlternate IsNot Nothing Then
            tmrAudienceMainScreenAlternate.Enabled = False
        End If

        If ResetMainScreenMode Then
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.Normal
        End If

    End Sub

End Class

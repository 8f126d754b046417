' Turns the scheduled-opening API's JSON reply into an OnlineRequestOpeningScheduleInfo and loads
' it into the presenter's schedule controls and status line. It also builds, in code, the modal
' dialog that matches a selected online request to a local singer and track before queueing it.
' Parsing throws InvalidOperationException for a reply with no success value, a false success or
' no data object, and fills a blank mode, timezone or summary with defaults. In the dialog, a
' RequestMatchScope holds the key and tempo labels, the grids, tabs, buttons and the singer
' selection state, and the button, grid, tab, text and closing events are routed to its handlers.
' Sizes are scaled when the dialog is built and again on every resize and when it is first shown.
Imports System.Text.Json

Partial Public Class frmPresenter
    Inherits Form

#Region "Online Requests Opening Schedule"

    ''' <summary>
    ''' Every error path throws. JsonDocument.Parse throws JsonException on malformed text, and the
    ''' checks below throw InvalidOperationException, so a caller gets either a complete info object
    ''' or an exception, never a partial result.
    ''' </summary>
    Private Function ParseOnlineRequestOpeningScheduleResponse(ResponseText As String) As OnlineRequestOpeningScheduleInfo
        ' The document is disposed at the end of the Using, and its JsonElements are only valid
        ' until then. Every value is therefore copied into scheduleInfo as a string or integer
        ' before the return.
        Using json = JsonDocument.Parse(ResponseText)
            Dim root = json.RootElement
            Dim successElement As JsonElement
            ' A reply with no "success" property at all is rejected before anything else is read.
            If Not root.TryGetProperty("success", successElement) Then
                Throw New InvalidOperationException("The scheduled opening API response did not include a success value.")
            End If

            ' GetBoolean accepts only JSON true or false and throws for any other kind of value,
            ' such as 1 or "true". A numeric or string success flag therefore fails here rather
            ' than being read as true.
            If Not successElement.GetBoolean() Then
                ' The server's message is taken from the root object, not from data. For
                ' {"success":false} with no message, the exception text becomes the generic "The
                ' scheduled opening API returned an error."
                Dim message = GetJsonString(root, "message")
                If String.IsNullOrWhiteSpace(message) Then
                    message = "The scheduled opening API returned an error."
                End If
                Throw New InvalidOperationException(message)
            End If

            Dim dataElement As JsonElement
            ' data must be present and must be a JSON object. An array or a null data value is
            ' treated the same as a missing one.
            If Not root.TryGetProperty("data", dataElement) OrElse dataElement.ValueKind <> JsonValueKind.Object Then
                Throw New InvalidOperationException("The scheduled opening API response did not include venue data.")
            End If

            ' The open flag is read as an integer, and any nonzero value counts as open. For
            ' example, 1 gives True and 0 gives False.
            Dim scheduleInfo As New OnlineRequestOpeningScheduleInfo With {
                .PublicRequestsOpen = GetJsonInteger(dataElement, "public_requests_open") <> 0
            }

            Dim scheduleElement As JsonElement
            ' The schedule object is optional. If it is missing or is not an object, every
            ' schedule field keeps its unset value, and the defaults below supply the mode,
            ' timezone and summary.
            If dataElement.TryGetProperty("schedule", scheduleElement) AndAlso scheduleElement.ValueKind = JsonValueKind.Object Then
                scheduleInfo.ScheduleMode = GetJsonString(scheduleElement, "schedule_mode")
                scheduleInfo.Timezone = GetJsonString(scheduleElement, "timezone")
                scheduleInfo.OneOffOpenAt = GetJsonString(scheduleElement, "one_off_open_at")
                scheduleInfo.OneOffFired = GetJsonInteger(scheduleElement, "one_off_fired")
                scheduleInfo.WeeklyDay = GetJsonInteger(scheduleElement, "weekly_day")
                scheduleInfo.WeeklyDayName = GetJsonString(scheduleElement, "weekly_day_name")
                scheduleInfo.WeeklyTime = GetJsonString(scheduleElement, "weekly_time")
                scheduleInfo.WeeklyLastOpenedDate = GetJsonString(scheduleElement, "weekly_last_opened_date")
                scheduleInfo.LastScheduledOpenAt = GetJsonString(scheduleElement, "last_scheduled_open_at")
                scheduleInfo.Summary = GetJsonString(scheduleElement, "summary")
            End If

            ' The defaults are applied after the schedule block. They therefore cover both an
            ' absent schedule object and blank or whitespace-only strings inside a present one.
            ' For example, "schedule_mode":"  " becomes "None".
            If String.IsNullOrWhiteSpace(scheduleInfo.ScheduleMode) Then
                scheduleInfo.ScheduleMode = "None"
            End If
            If String.IsNullOrWhiteSpace(scheduleInfo.Timezone) Then
                scheduleInfo.Timezone = "Europe/London"
            End If
            If String.IsNullOrWhiteSpace(scheduleInfo.Summary) Then
                scheduleInfo.Summary = "No scheduled opening."
            End If

            Return scheduleInfo
        End Using
    End Function


    ''' <summary>
    ''' Does nothing for Nothing. Otherwise the radio buttons, timezone, day and time pickers are
    ''' set from the info, and only then are visibility, the status line and the enabled states
    ''' refreshed.
    ''' </summary>
    Private Sub ApplyOnlineRequestOpeningScheduleInfoToControls(ScheduleInfo As OnlineRequestOpeningScheduleInfo)
        If ScheduleInfo Is Nothing Then
            Return
        End If

        ' The loading flag is raised for every control change in the Try. The Finally clears it,
        ' so an exception from any setter cannot leave it set.
        OnlineRequestsScheduleControlsLoading = True
        Try
            ' A null mode is read as "None". The trimmed value is compared case-insensitively, so
            ' " weekly " selects the weekly radio. Any mode other than OneOff or Weekly, including
            ' an unknown one, falls to the None radio.
            Dim scheduleMode = If(ScheduleInfo.ScheduleMode, "None").Trim()
            ' The stored mode keeps the case it arrived with ("weekly" stays "weekly"). Only a
            ' blank value is replaced by "None".
            CurrentOnlineRequestsScheduleMode = If(String.IsNullOrWhiteSpace(scheduleMode), "None", scheduleMode)
            ' A null timezone is replaced by "Europe/London" before trimming, so the selection
            ' call always receives a non-null string.
            SetOnlineRequestsScheduleTimezoneSelection(If(ScheduleInfo.Timezone, "Europe/London").Trim())

            If String.Equals(scheduleMode, "OneOff", StringComparison.OrdinalIgnoreCase) Then
                If radOnlineRequestsScheduleOneOff IsNot Nothing Then
                    radOnlineRequestsScheduleOneOff.Checked = True
                End If
                ' Only the one-off pickers are touched in OneOff mode, and only the weekly
                ' controls in Weekly mode. Controls of the inactive mode keep whatever they showed
                ' before.
                ApplyOnlineRequestsOneOffDateTime(ScheduleInfo.OneOffOpenAt)
            ElseIf String.Equals(scheduleMode, "Weekly", StringComparison.OrdinalIgnoreCase) Then
                If radOnlineRequestsScheduleWeekly IsNot Nothing Then
                    radOnlineRequestsScheduleWeekly.Checked = True
                End If
                SelectOnlineRequestsWeeklyDay(ScheduleInfo.WeeklyDay)
                ApplyOnlineRequestsWeeklyTime(ScheduleInfo.WeeklyTime)
            Else
                If radOnlineRequestsScheduleNone IsNot Nothing Then
                    radOnlineRequestsScheduleNone.Checked = True
                End If
            End If
        Finally
            OnlineRequestsScheduleControlsLoading = False
        End Try

        ' These refreshes run after the loading flag is cleared, so they see the final state of
        ' every control set above.
        UpdateOnlineRequestsScheduleModeVisibility()
        If lblOnlineRequestsScheduleStatus IsNot Nothing Then
            ' The status line always has the form "Current request state: X. Scheduled opening:
            ' Y". RefreshOnlineRequestsScheduleStatusLineFromLocalState finds the summary again by
            ' the ". Scheduled opening: " marker, so the two methods must build the same text.
            lblOnlineRequestsScheduleStatus.Text =
                "Current request state: " & If(ScheduleInfo.PublicRequestsOpen, "Open", "Closed") &
                ". Scheduled opening: " & ScheduleInfo.Summary
        End If
        If txtOnlineRequestsScheduledOpeningSummary IsNot Nothing Then
            ' This box re-checks for a blank summary. The status line above uses the summary as it
            ' is.
            txtOnlineRequestsScheduledOpeningSummary.Text =
                If(String.IsNullOrWhiteSpace(ScheduleInfo.Summary), "No scheduled opening.", ScheduleInfo.Summary)
        End If
        UpdateOnlineRequestsScheduleControlStates()
    End Sub

    ''' <summary>
    ''' A null or unparseable value leaves both pickers unchanged. DateTime.TryParse uses the
    ''' current culture, and a value carrying a UTC offset is converted to local time before it is
    ''' split into date and time.
    ''' </summary>
    Private Sub ApplyOnlineRequestsOneOffDateTime(OneOffOpenAt As String)
        Dim parsedValue As DateTime
        If Not DateTime.TryParse(If(OneOffOpenAt, ""), parsedValue) Then
            Return
        End If

        If dtpOnlineRequestsOneOffDate IsNot Nothing Then
            ' The date picker takes only the date part, and its time part is midnight.
            dtpOnlineRequestsOneOffDate.Value = parsedValue.Date
        End If
        If dtpOnlineRequestsOneOffTime IsNot Nothing Then
            ' The time picker gets the parsed time of day placed on today's date. A parsed 19:30
            ' becomes today at 19:30, so only its time part carries meaning.
            dtpOnlineRequestsOneOffTime.Value = DateTime.Today.Add(parsedValue.TimeOfDay)
        End If
    End Sub

    ''' <summary>
    ''' The weekly time gets the same treatment as the one-off time. A string such as "19:30" parses
    ''' to today at 19:30, and its time of day goes into the picker. A null or unparseable string
    ''' leaves the picker as it was.
    ''' </summary>
    Private Sub ApplyOnlineRequestsWeeklyTime(WeeklyTime As String)
        Dim parsedValue As DateTime
        If Not DateTime.TryParse(If(WeeklyTime, ""), parsedValue) Then
            Return
        End If
        If dtpOnlineRequestsWeeklyTime IsNot Nothing Then
            dtpOnlineRequestsWeeklyTime.Value = DateTime.Today.Add(parsedValue.TimeOfDay)
        End If
    End Sub

    ''' <summary>
    ''' Does a linear search of the combo's items and skips any item that is not an
    ''' OnlineRequestsWeeklyDayListItem. The first item with a matching DayNumber is selected.
    ''' </summary>
    Private Sub SelectOnlineRequestsWeeklyDay(DayNumber As Integer)
        If cboOnlineRequestsWeeklyDay Is Nothing Then
            Return
        End If
        For Each listItem In cboOnlineRequestsWeeklyDay.Items
            Dim dayItem = TryCast(listItem, OnlineRequestsWeeklyDayListItem)
            If dayItem IsNot Nothing AndAlso dayItem.DayNumber = DayNumber Then
                cboOnlineRequestsWeeklyDay.SelectedItem = dayItem
                Return
            End If
        Next
        ' If no item matches, for example a day number of 9, the first item is selected. An empty
        ' list leaves the selection as it is.
        If cboOnlineRequestsWeeklyDay.Items.Count > 0 Then
            cboOnlineRequestsWeeklyDay.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the status line with the current open or closed state from
    ''' IsCurrentVenuePublicRequestsOpen, keeping the summary text already on the label. For
    ''' example, "Current request state: Closed. Scheduled opening: Weekly" becomes "Current request
    ''' state: Open. Scheduled opening: Weekly" once requests are open.
    ''' </summary>
    Private Sub RefreshOnlineRequestsScheduleStatusLineFromLocalState()
        If lblOnlineRequestsScheduleStatus Is Nothing Then
            Return
        End If

        Dim existingStatus = If(lblOnlineRequestsScheduleStatus.Text, "").Trim()
        Dim scheduleSummary = "Not loaded."
        Dim scheduleMarker = ". Scheduled opening: "
        ' The search is case-insensitive and uses the first occurrence of the marker. Everything
        ' after that first marker is kept, even if it contains the marker again.
        Dim markerIndex = existingStatus.IndexOf(scheduleMarker, StringComparison.OrdinalIgnoreCase)
        ' A label that was never filled by ApplyOnlineRequestOpeningScheduleInfoToControls has no
        ' marker, so its summary falls back to "Not loaded.".
        If markerIndex >= 0 Then
            scheduleSummary = existingStatus.Substring(markerIndex + scheduleMarker.Length).Trim()
        End If
        If String.IsNullOrWhiteSpace(scheduleSummary) Then
            scheduleSummary = "Not loaded."
        End If

        lblOnlineRequestsScheduleStatus.Text =
            "Current request state: " & If(IsCurrentVenuePublicRequestsOpen(), "Open", "Closed") &
            ". Scheduled opening: " & scheduleSummary
    End Sub

#End Region

#Region "Online Requests Match Dialog"

    ''' <summary>
    ''' Requires a show ID and a venue ID above zero, plus a request. The three optional arguments,
    ''' when given, replace the grid's selected request and the two built match panels. The dialog
    ''' is modal and disposed on close. Any exception raised while building or showing it is
    ''' reported by an error dialog rather than rethrown.
    ''' </summary>
    Private Sub FindLocalMatchForSelectedOnlineRequest(Optional previewRequest As DatabaseHelper.OnlineRequestSummary = Nothing, Optional previewSingerPanel As Control = Nothing, Optional previewTrackPanel As Control = Nothing)

        If CurrentShowID <= 0 OrElse CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Active Show", "Start or resume a show before matching online requests.", "OK")
            Return
        End If

        ' A preview request takes precedence. The grid's current selection is used only when no
        ' preview request is passed.
        Dim selectedRequest = If(previewRequest, GetSelectedOnlineRequest())
        If selectedRequest Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Online Request Selected", "Select an online request before adding it to the queue.", "OK")
            Return
        End If

        Try
            ' The Using disposes the form and its child controls once ShowDialog returns. The
            ' handlers attached below all belong to this form's controls and are released with it.
            Using matchDialog As New Form
                matchDialog.Text = "Add Online Request to Queue"
                matchDialog.StartPosition = FormStartPosition.CenterParent
                matchDialog.FormBorderStyle = FormBorderStyle.Sizable
                matchDialog.MinimizeBox = False
                matchDialog.MaximizeBox = True
                matchDialog.ShowInTaskbar = False
                ' The minimum size and the starting client size both come from the scaling
                ' helpers, so the dialog follows the presenter's scaled layout rather than fixed
                ' pixel sizes.
                matchDialog.MinimumSize = New Size(
                    ScaleOnlineRequestMatchDialogWidth(OnlineRequestMatchDialogMinimumWidth, 760),
                    ScaleOnlineRequestMatchDialogHeight(600, 520))
                matchDialog.ClientSize = GetScaledOnlineRequestMatchDialogClientSize()

                ' The root layout has four rows: details and audio, the match split, the helper
                ' text and the buttons. The fixed heights here are starting values only.
                ' ApplySimpleOnlineRequestMatchDialogScaling rewrites rows 0, 2 and 3 by index and
                ' finds the buttons at row 3, so this row order must not change.
                Dim root As New TableLayoutPanel With {
                    .Dock = DockStyle.Fill,
                    .ColumnCount = 1,
                    .RowCount = 4,
                    .Padding = New Padding(OnlineRequestMatchDialogPadding),
                    .Margin = New Padding(0)
                }
                ' Rows 0, 2 and 3 have absolute heights and row 1 takes the rest, so resizing the
                ' dialog grows or shrinks only the match split.
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 110))
                root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))

                ' The details panel goes into the left 62 percent column of the top row, beside
                ' the audio group.
                Dim detailsPanel As New OnlineRequestDetailsPanel(selectedRequest)
                ' Other version: key and tempo were locals of this method.
#If KARAPLAYER_OTHER_VERSION Then
                Dim singerAudioValue As Integer = 0
                Dim trackAudioValue As Integer = 0
#End If
                ' Key, tempo and the dialog's controls live on one scope object, so the audio buttons, the
                ' grids and both queue buttons share the same values.
                Dim matchScope As New RequestMatchScope With {
                    .DialogScope = New MatchDialogScope With {
                        .MatchForm = matchDialog,
                        .RequestScope = New OnlineRequestScope With {.Request = selectedRequest, .Presenter = Me}
                    }
                }

                ' The two value labels are handed to the scope as KeyStatusLabel and
                ' TempoStatusLabel. The scope's ShowKeyAndTempo fills them through the formatter
                ' assigned below.
                Dim singerAudioValueLabel As New Label() With {
                   .Dock = DockStyle.Fill,
                   .AutoSize = False,
                   .TextAlign = ContentAlignment.MiddleCenter,
                   .Font = New Font("Arial Narrow", 11.5F, FontStyle.Bold)
                }
                Dim tempoValueLabel As New Label() With {
                   .Dock = DockStyle.Fill,
                   .AutoSize = False,
                   .TextAlign = ContentAlignment.MiddleCenter,
                   .Font = New Font("Arial Narrow", 11.5F, FontStyle.Bold)
                }

                ' The formatter gives positive values an explicit plus sign and leaves zero and
                ' negatives as they are. For example, 3 gives "+3", 0 gives "0" and -5 gives "-5".
                Dim formatAudioValue As Func(Of Integer, String) = Function(Value As Integer) As String
                                                                       If Value > 0 Then
                                                                           Return "+" & Value.ToString()
                                                                       Else
                                                                           Return Value.ToString()
                                                                       End If
                                                                   End Function

                ' Other version: the labels showed its local key and tempo values.
#If KARAPLAYER_OTHER_VERSION Then
                Dim updateAudioValueDisplay As Action = Sub()
                                                            singerAudioValueLabel.Text = formatAudioValue(singerAudioValue)
                                                            tempoValueLabel.Text = formatAudioValue(trackAudioValue)
                                                        End Sub
#End If
                ' The display delegate is bound to the scope. Its labels, formatter and delegate
                ' are all assigned before the first call, which runs after the layout is built.
                Dim updateAudioValueDisplay As Action = AddressOf matchScope.ShowKeyAndTempo
                matchScope.KeyStatusLabel = singerAudioValueLabel
                matchScope.TempoStatusLabel = tempoValueLabel
                matchScope.FormatChange = formatAudioValue
                matchScope.UpdateStatusLabels = updateAudioValueDisplay

                ' Builds each key and tempo button with the same dock, margin, bold narrow font
                ' and "Secondary" theme tag. Only the caption differs.
                Dim styleAudioButton = Function(ButtonText As String) As Button
                                           Dim btn As New Button()
                                           btn.Text = ButtonText
                                           btn.Dock = DockStyle.Fill
                                           btn.Margin = New Padding(4, 2, 4, 2)
                                           btn.Font = New Font("Arial Narrow", 10.5F, FontStyle.Bold)
                                           KaraPlayerStyleHelper.AddThemeTag(btn, "Secondary")
                                           Return btn
                                       End Function

                Dim singerAudioDownButton As Button = styleAudioButton("-1")
                Dim singerAudioZeroButton As Button = styleAudioButton("0")
                Dim singerAudioUpButton As Button = styleAudioButton("+1")
                Dim trackAudioDownButton As Button = styleAudioButton("-5")
                Dim trackAudioZeroButton As Button = styleAudioButton("0")
                Dim trackAudioUpButton As Button = styleAudioButton("+5")

                ' Other version: key and tempo both moved in steps of 1 within -5 to +5 on local values.
#If KARAPLAYER_OTHER_VERSION Then
                AddHandler singerAudioDownButton.Click, Sub(sender As Object, e As EventArgs)
                                                            If singerAudioValue > -5 Then
                                                                singerAudioValue -= 1
                                                                updateAudioValueDisplay()
                                                            End If
                                                        End Sub
                AddHandler singerAudioZeroButton.Click, Sub(sender As Object, e As EventArgs)
                                                            singerAudioValue = 0
                                                            updateAudioValueDisplay()
                                                        End Sub
                AddHandler singerAudioUpButton.Click, Sub(sender As Object, e As EventArgs)
                                                          If singerAudioValue < 5 Then
                                                              singerAudioValue += 1
                                                              updateAudioValueDisplay()
                                                          End If
                                                      End Sub
                AddHandler trackAudioDownButton.Click, Sub(sender As Object, e As EventArgs)
                                                           If trackAudioValue > -5 Then
                                                               trackAudioValue -= 1
                                                               updateAudioValueDisplay()
                                                           End If
                                                       End Sub
                AddHandler trackAudioZeroButton.Click, Sub(sender As Object, e As EventArgs)
                                                           trackAudioValue = 0
                                                           updateAudioValueDisplay()
                                                       End Sub
                AddHandler trackAudioUpButton.Click, Sub(sender As Object, e As EventArgs)
                                                         If trackAudioValue < 5 Then
                                                             trackAudioValue += 1
                                                             updateAudioValueDisplay()
                                                         End If
                                                     End Sub
#End If
                ' Key moves in steps of 1 and tempo in steps of 5 percent, as the button captions show.
                AddHandler singerAudioDownButton.Click, AddressOf matchScope.KeyDownButton_Click
                AddHandler singerAudioZeroButton.Click, AddressOf matchScope.KeyResetButton_Click
                AddHandler singerAudioUpButton.Click, AddressOf matchScope.KeyUpButton_Click
                AddHandler trackAudioDownButton.Click, AddressOf matchScope.TempoDownButton_Click
                AddHandler trackAudioZeroButton.Click, AddressOf matchScope.TempoResetButton_Click
                AddHandler trackAudioUpButton.Click, AddressOf matchScope.TempoUpButton_Click

                ' The audio group sits in the right 38 percent column of the top row. Its left
                ' margin separates it from the details panel.
                Dim audioGroup As New GroupBox() With {
                    .Text = "Starting Audio",
                    .Dock = DockStyle.Fill,
                    .Padding = New Padding(10, 8, 10, 8),
                    .Margin = New Padding(8, 0, 0, 0)
                }

                ' The audio grid has five columns: a 76-pixel caption, a value label that fills
                ' the remaining width, and three 50-pixel buttons. Row 0 holds the key controls
                ' and row 1 the tempo controls.
                Dim audioLayout As New TableLayoutPanel() With {
                    .Dock = DockStyle.Fill,
                    .ColumnCount = 5,
                    .RowCount = 2,
                    .Margin = New Padding(0),
                    .Padding = New Padding(0)
                }
                audioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 76))
                audioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                audioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50))
                audioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50))
                audioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50))
                audioLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
                audioLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

                Dim keyLabel As New Label() With {.Text = "Key:", .Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
                Dim tempoLabel As New Label() With {.Text = "Tempo:", .Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}

                audioLayout.Controls.Add(keyLabel, 0, 0)
                audioLayout.Controls.Add(singerAudioValueLabel, 1, 0)
                audioLayout.Controls.Add(singerAudioDownButton, 2, 0)
                audioLayout.Controls.Add(singerAudioZeroButton, 3, 0)
                audioLayout.Controls.Add(singerAudioUpButton, 4, 0)
                audioLayout.Controls.Add(tempoLabel, 0, 1)
                audioLayout.Controls.Add(tempoValueLabel, 1, 1)
                audioLayout.Controls.Add(trackAudioDownButton, 2, 1)
                audioLayout.Controls.Add(trackAudioZeroButton, 3, 1)
                audioLayout.Controls.Add(trackAudioUpButton, 4, 1)
                audioGroup.Controls.Add(audioLayout)

                Dim detailsAudioLayout As New TableLayoutPanel() With {
                    .Dock = DockStyle.Fill,
                    .ColumnCount = 2,
                    .RowCount = 1,
                    .Margin = New Padding(0),
                    .Padding = New Padding(0)
                }
                ' The top row is split 62 to 38 between the request details and the audio
                ' controls.
                detailsAudioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62))
                detailsAudioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38))
                detailsAudioLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                detailsAudioLayout.Controls.Add(detailsPanel, 0, 0)
                detailsAudioLayout.Controls.Add(audioGroup, 1, 0)
                ' This first call fills the key and tempo labels before any button is clicked, so
                ' they never show empty.
                updateAudioValueDisplay()

                Dim matchSplit As New SplitContainer With {
                    .Dock = DockStyle.Fill,
                    .Orientation = Orientation.Vertical
                }
                ' The singer panel is built first because its grid, found by the name
                ' "grdOnlineRequestSingerMatches", is passed into the track panel's builder. A
                ' preview singer panel must therefore contain a grid with that name for the track
                ' panel to be linked to it.
                Dim singerPanel As Control = If(previewSingerPanel, BuildOnlineRequestSingerMatchPanel(selectedRequest))
                Dim singerMatchGrid = FindControlByName(Of DataGridView)(singerPanel, "grdOnlineRequestSingerMatches")
                Dim trackPanel As Control = If(previewTrackPanel, BuildOnlineRequestTrackMatchPanel(selectedRequest, singerMatchGrid, Nothing))
                matchSplit.Panel1.Controls.Add(singerPanel)
                matchSplit.Panel2.Controls.Add(trackPanel)

                ' The helper label is later handed to the scope as its StatusLabel, so this
                ' starting instruction can be replaced by the scope's messages.
                Dim helperLabel As New Label With {
                    .Dock = DockStyle.Fill,
                    .AutoSize = False,
                    .Text = "Select a song, then choose an existing singer or enter a name to create a new singer.",
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
                }

                Dim buttonPanel As New FlowLayoutPanel With {
                    .Dock = DockStyle.Fill,
                    .FlowDirection = FlowDirection.RightToLeft,
                    .WrapContents = False,
                    .AutoScroll = False,
                    .Padding = New Padding(0, 8, 0, 0),
                    .Margin = New Padding(0)
                }

                ' Only Cancel has a DialogResult, so it closes the dialog without a handler. The
                ' scaling code also uses that DialogResult to give Cancel its narrower width, so
                ' the other two buttons must keep DialogResult.None.
                Dim btnCancel As New Button With {.Text = "Cancel", .Width = 110, .Height = 42, .DialogResult = DialogResult.Cancel, .Margin = New Padding(8, 0, 0, 0)}
                Dim btnCreateNewSinger As New Button With {.Text = "Create New Singer", .Width = 150, .Height = 42, .Margin = New Padding(8, 0, 0, 0)}
                Dim btnAddAndPinQueue As New Button With {.Text = "Add to Queue", .Width = 150, .Height = 42, .Margin = New Padding(8, 0, 0, 0)}
                ' With a right-to-left flow, the first button added sits rightmost. From left to
                ' right the row reads Add to Queue, Create New Singer, Cancel.
                buttonPanel.Controls.Add(btnCancel)
                buttonPanel.Controls.Add(btnCreateNewSinger)
                buttonPanel.Controls.Add(btnAddAndPinQueue)

                ' The cells used here must match the row styles above. The scaling code finds the
                ' button panel at column 0, row 3.
                root.Controls.Add(detailsAudioLayout, 0, 0)
                root.Controls.Add(matchSplit, 0, 1)
                root.Controls.Add(helperLabel, 0, 2)
                root.Controls.Add(buttonPanel, 0, 3)
                matchDialog.Controls.Add(root)

                ' The whole control tree is styled first. The group boxes and layouts below are
                ' then given the palette's body text and window colours explicitly, overriding
                ' whatever the tree style set on them.
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(matchDialog, KaraPlayerThemeArea.Management)
                Dim matchDialogPalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)
                ' The panels are typed as Control, so the colours are applied only when a panel
                ' really is a GroupBox, whether it was built here or passed in as a preview.
                Dim singerPanelGroup = TryCast(singerPanel, GroupBox)
                If singerPanelGroup IsNot Nothing Then
                    singerPanelGroup.ForeColor = matchDialogPalette.BodyTextColour
                    singerPanelGroup.BackColor = matchDialogPalette.WindowBackColour
                    singerPanelGroup.Invalidate()
                End If
                Dim trackPanelGroup = TryCast(trackPanel, GroupBox)
                If trackPanelGroup IsNot Nothing Then
                    trackPanelGroup.ForeColor = matchDialogPalette.BodyTextColour
                    trackPanelGroup.BackColor = matchDialogPalette.WindowBackColour
                    trackPanelGroup.Invalidate()
                End If
                audioGroup.ForeColor = matchDialogPalette.BodyTextColour
                audioGroup.BackColor = matchDialogPalette.WindowBackColour
                audioLayout.BackColor = matchDialogPalette.WindowBackColour
                detailsAudioLayout.BackColor = matchDialogPalette.WindowBackColour
                detailsPanel.BackColor = matchDialogPalette.WindowBackColour
                detailsPanel.ForeColor = matchDialogPalette.BodyTextColour
                ' Scaling runs once now, then again on every SizeChanged and when the dialog is
                ' first shown, since the split and grid widths settle only once the form is laid
                ' out on screen.
                ApplySimpleOnlineRequestMatchDialogScaling(matchDialog, matchSplit)
                AddHandler matchDialog.SizeChanged, Sub(sender, e) ApplySimpleOnlineRequestMatchDialogScaling(matchDialog, matchSplit)
                AddHandler matchDialog.Shown, Sub(sender, e) ApplySimpleOnlineRequestMatchDialogScaling(matchDialog, matchSplit)

                ' The grids, the tabs and the search box are looked up by name across the whole
                ' dialog, so those in preview panels are found too. Each AddHandler below checks
                ' for Nothing, so a missing control simply gets no handlers.
                Dim openedSingerMatchGrid = FindControlByName(Of DataGridView)(matchDialog, "grdOnlineRequestSingerMatches")
                Dim openedTrackMatchGrid = FindControlByName(Of DataGridView)(matchDialog, "grdOnlineRequestTrackMatches")
                Dim openedRepertoireMatchGrid = FindControlByName(Of DataGridView)(matchDialog, "grdOnlineRequestRepertoireMatches")
                Dim trackSourceTabs = FindControlByName(Of TabControl)(matchDialog, "tabOnlineRequestTrackSource")
                Dim singerSearchInput = FindControlByName(Of TextBox)(matchDialog, "txtOnlineRequestSingerSearch")
                ' The scope's handlers act on the controls just found. The singer search text is also the
                ' name of a new singer, and the helper label shows the scope's messages.
                matchScope.MatchSplitContainer = matchSplit
                matchScope.SingerGrid = openedSingerMatchGrid
                matchScope.SongbookGrid = openedTrackMatchGrid
                matchScope.RepertoireGrid = openedRepertoireMatchGrid
                matchScope.TrackTabs = trackSourceTabs
                matchScope.AddToQueueButton = btnAddAndPinQueue
                matchScope.CreateSingerButton = btnCreateNewSinger
                matchScope.NewSingerNameTextBox = singerSearchInput
                matchScope.StatusLabel = helperLabel
                ' The scope refreshes both queue buttons through this delegate. It is invoked once
                ' all the scope's controls and the singer selection have been assigned.
                matchScope.RefreshQueueButtons = AddressOf matchScope.UpdateQueueButtons

                ' Other version: a track choice set its original-sung control; in this version it loads the
                ' key and tempo to start with.
#If KARAPLAYER_OTHER_VERSION Then
                Dim updateOriginalSungFromSelectedTrack As Action(Of TrackSearchResult) = Sub(TrackResult As TrackSearchResult)
                                                                                              Dim isTracklessSelection = TrackResult Is Nothing OrElse TrackResult.track_id <= 0
                                                                                              nudOriginalSungTrackLarge.Enabled = Not isTracklessSelection
                                                                                              If TrackResult Is Nothing OrElse isTracklessSelection OrElse Not TrackAvailableForHost(TrackResult) Then
                                                                                                  TrackSelectedOriginalSung = -1
                                                                                                  nudOriginalSungTrackLarge.Value = 0
                                                                                                  Exit Sub
                                                                                              End If
                                                                                              nudOriginalSungTrackLarge.Value = CInt(TrackResult.original_sung)
                                                                                              TrackSelectedOriginalSung = CInt(TrackResult.original_sung)
                                                                                          End Sub
#End If
                ' Track settings are loaded through the scope. Each songbook or repertoire
                ' selection change, and each tab switch, passes the selected match to
                ' LoadTrackSettings.
                Dim updateOriginalSungFromSelectedTrack As Action(Of TrackSearchResult) = AddressOf matchScope.LoadTrackSettings
                matchScope.ApplyTrackSettings = updateOriginalSungFromSelectedTrack

                ' These handlers are attached before the scope's own SelectionChanged and tab
                ' handlers. Event handlers run in the order they were added, so track settings are
                ' loaded before the queue buttons are refreshed for the same change.
                If openedTrackMatchGrid IsNot Nothing Then
                    AddHandler openedTrackMatchGrid.SelectionChanged, Sub(sender, e)
                                                                          updateOriginalSungFromSelectedTrack(GetSelectedOnlineRequestTrackMatch(openedTrackMatchGrid))
                                                                      End Sub
                End If
                If openedRepertoireMatchGrid IsNot Nothing Then
                    AddHandler openedRepertoireMatchGrid.SelectionChanged, Sub(sender, e)
                                                                               updateOriginalSungFromSelectedTrack(GetSelectedOnlineRequestTrackMatch(openedRepertoireMatchGrid))
                                                                           End Sub
                End If
                If trackSourceTabs IsNot Nothing Then
                    AddHandler trackSourceTabs.SelectedIndexChanged, Sub(sender, e)
                                                                         ' A tab switch passes the tab control and both grids
                                                                         ' to the selection helper, so the match comes from
                                                                         ' whichever grid the new tab shows.
                                                                         updateOriginalSungFromSelectedTrack(GetSelectedOnlineRequestTrackMatch(trackSourceTabs, openedTrackMatchGrid, openedRepertoireMatchGrid))
                                                                     End Sub
                End If
                ' Every selection, click, tab and name change refreshes both queue buttons.
                If openedTrackMatchGrid IsNot Nothing Then
                    ' CellClick is handled as well as SelectionChanged, because clicking a row
                    ' that is already selected raises CellClick but not SelectionChanged.
                    AddHandler openedTrackMatchGrid.SelectionChanged, AddressOf matchScope.SongbookSelectionChanged
                    AddHandler openedTrackMatchGrid.CellClick, AddressOf matchScope.SongbookCellClick
                End If
                If openedRepertoireMatchGrid IsNot Nothing Then
                    AddHandler openedRepertoireMatchGrid.SelectionChanged, AddressOf matchScope.RepertoireSelectionChanged
                    AddHandler openedRepertoireMatchGrid.CellClick, AddressOf matchScope.RepertoireCellClick
                End If
                If trackSourceTabs IsNot Nothing Then
                    AddHandler trackSourceTabs.SelectedIndexChanged, AddressOf matchScope.TrackTabChanged
                End If
                If singerSearchInput IsNot Nothing Then
                    AddHandler singerSearchInput.TextChanged, AddressOf matchScope.NewSingerNameChanged
                End If

                ' The singer panel's selection state, from its grid's Tag. The scope reads the chosen
                ' singer and the new singer's notes from it.
                Dim selectedSingerState As OnlineSingerSelectionState = Nothing
                ' Other version: a count of the singer's audio tracks in a label this version does not have.
#If KARAPLAYER_OTHER_VERSION Then
                Dim updateSingerSelection As Action = Sub()
                                                          Dim selectedOnlineSingerId = If(selectedSingerState Is Nothing OrElse selectedSingerState.Singer Is Nothing, -1, NormalizeSingerId(selectedSingerState.Singer.singer_id))
                                                          Dim selectionParts As New List(Of String)
                                                          selectionParts.Add("Audio tracks: " & CalculateTracksSelectedbySinger(selectedOnlineSingerId).ToString())
                                                          lblRacksSelectedbySinger.Text = String.Join("  |  ", selectionParts)
                                                      End Sub
#End If
                ' The singer panel stores its selection state in its grid's Tag. TryCast gives
                ' Nothing if the Tag holds anything else, and then the scope gets no selection and
                ' no Changed handler is attached below.
                selectedSingerState = TryCast(openedSingerMatchGrid.Tag, OnlineSingerSelectionState)
                matchScope.SingerSelection = selectedSingerState

                ' Other version: closing reset its nud* controls and original-sung/forced-replacing state, which this version does not have.
#If KARAPLAYER_OTHER_VERSION Then
                AddHandler matchDialog.FormClosing, Sub(sender, e)
                                                        ' On close, ensure audio variables are neutral ready for next time.
                                                        singerAudioValue = 0
                                                        trackAudioValue = 0
                                                        nudOriginalSungTrackLarge.Value = 0
                                                        nudPresenterTempo.Value = 0
                                                        nudPresenterPitch.Value = 0
                                                        nudOriginalSungTrackLarge.Text = "0"
                                                        nudPresenterTempo.Text = "0"
                                                        nudPresenterPitch.Text = "0"
                                                        TrackSelectedOriginalSung = -1
                                                        TrackForceReplacingOnCompletion = ""
                                                        TrackForcedReplacingSinger = Nothing
                                                        TrackForcedReplacingChangedPosition = False
                                                    End Sub
#End If
                ' Closing saves any notes edited for the chosen singer.
                AddHandler matchDialog.FormClosing, AddressOf matchScope.MatchForm_FormClosing

                If selectedSingerState IsNot Nothing Then
                    ' A change of the chosen singer reaches the scope through this event, so the
                    ' queue buttons follow singer choices as well as track choices.
                    AddHandler selectedSingerState.Changed, AddressOf matchScope.SingerSelectionChanged
                End If
                ' Other version: its repertoire panel (RepertoireSinger, LoadOnlineRequestRepertoirePanel) followed the track grids; here the track panel's own scope runs the repertoire search.
#If KARAPLAYER_OTHER_VERSION Then
                If openedTrackMatchGrid IsNot Nothing Then
                    AddHandler openedTrackMatchGrid.SelectionChanged, Sub(sender, e)
                                                                          LoadOnlineRequestRepertoirePanel(openedRepertoireMatchGrid, TryCast(openedSingerMatchGrid.Tag, RepertoireSinger))
                                                                      End Sub
                End If
                ' Capture actual row clicks, including clicking a row that is already selected.
                If openedTrackMatchGrid IsNot Nothing Then
                    AddHandler openedTrackMatchGrid.CellClick, Sub(sender, e)
                                                                   If e.RowIndex >= 0 Then
                                                                       LoadOnlineRequestRepertoirePanel(openedRepertoireMatchGrid, TryCast(openedSingerMatchGrid.Tag, RepertoireSinger))
                                                                   End If
                                                               End Sub
                End If
                If openedRepertoireMatchGrid IsNot Nothing Then
                    AddHandler openedRepertoireMatchGrid.SelectionChanged, Sub(sender, e)
                                                                               Dim grid = TryCast(sender, DataGridView)
                                                                               If grid IsNot Nothing AndAlso grid.CurrentRow IsNot Nothing AndAlso grid.CurrentRow.DataBoundItem IsNot Nothing Then
                                                                                   CacheRepertoirePanelState(grid)
                                                                               End If
                                                                           End Sub
                End If
                If openedRepertoireMatchGrid IsNot Nothing Then
                    AddHandler openedRepertoireMatchGrid.CellClick, Sub(sender, e)
                                                                        If e.RowIndex >= 0 Then
                                                                            Dim grid = TryCast(sender, DataGridView)

                                                                            LoadOnlineRequestRepertoirePanel(grid, TryCast(openedSingerMatchGrid.Tag, RepertoireSinger))
                                                                        End If
                                                                    End Sub
                End If
                If trackSourceTabs IsNot Nothing Then
                    AddHandler trackSourceTabs.SelectedIndexChanged, Sub(sender, e)
                                                                         LoadOnlineRequestRepertoirePanel(openedRepertoireMatchGrid, TryCast(openedSingerMatchGrid.Tag, RepertoireSinger))
                                                                     End Sub
                End If
#End If
                ' The group title colours are reapplied once the dialog is first shown, covering
                ' nested group boxes that the direct colour settings above do not reach.
                AddHandler matchDialog.Shown, Sub(sender, e) ApplyOnlineRequestMatchDialogGroupTitleTheme(matchDialog)
                ' The queue buttons get their starting enabled state before the dialog opens, from
                ' the initial selections.
                matchScope.RefreshQueueButtons.Invoke()

                ' One handler serves both buttons and tells them apart by sender identity. The
                ' sender is passed on unchanged to the handler that is called.
                ' Other version: the two buttons called its own click handlers.
#If KARAPLAYER_OTHER_VERSION Then
                Dim queueButtonClick As EventHandler = Sub(sender, e)
                                                           If sender Is btnCreateNewSinger Then
                                                               btnCreateNewSingerFromMatch_Click(sender, e)
                                                           Else
                                                               btnAddOnlineRequestAndPinQueue_Click(sender, e)
                                                           End If
                                                       End Sub
#End If
                ' The delegate is created once and attached to both buttons, so the scope's
                ' handler receives each button itself as the sender.
                Dim queueButtonClick As EventHandler = AddressOf matchScope.QueueButton_Click
                AddHandler btnAddAndPinQueue.Click, queueButtonClick
                AddHandler btnCreateNewSinger.Click, queueButtonClick
                If openedTrackMatchGrid IsNot Nothing Then
                    ' Double-clicking a row in either track grid is handled by the scope, with
                    ' separate handlers for the songbook and repertoire grids.
                    AddHandler openedTrackMatchGrid.CellDoubleClick, AddressOf matchScope.SongbookGrid_CellDoubleClick
                End If
                If openedRepertoireMatchGrid IsNot Nothing Then
                    AddHandler openedRepertoireMatchGrid.CellDoubleClick, AddressOf matchScope.RepertoireGrid_CellDoubleClick
                End If
                ' Shows the dialog modally with the presenter as owner. The method continues only
                ' after the dialog closes, and the form is then disposed by the Using.
                matchDialog.ShowDialog(Me)
            End Using
        Catch ex As Exception
            ' The error dialog includes the exception's own message after a blank line, so the
            ' cause is shown to the user.
            frmKaraPlayerDialog.ShowError(Me, "Add Online Request Error", "KaraPlayer could not open the online request queue window." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Sizes the match dialog's rows, buttons and grids from the presenter's size against the
    ''' 1912 × 942 baseline, and splits the width between the singer and track panels. It runs
    ''' again on every resize, so the split keeps its proportion (a dragged splitter is reset) and
    ''' the grid columns follow the grid widths. Parts that are missing or not yet sized are left
    ''' as they are.
    ''' </summary>
    Private Sub ApplySimpleOnlineRequestMatchDialogScaling(matchDialog As Form, matchSplit As SplitContainer)
        ' A disposed dialog is skipped. This can be reached through the SizeChanged and Shown
        ' handlers, which call this method with the dialog.
        If matchDialog Is Nothing OrElse matchDialog.IsDisposed Then
            Return
        End If

        ' Rows of the dialog's root layout: details and audio, the split view, the helper text and
        ' the buttons. The minimums keep the fixed-size fonts readable on a small presenter.
        Dim root = matchDialog.Controls.OfType(Of TableLayoutPanel)().FirstOrDefault()
        ' Only the three absolute rows are rescaled. Row 1 keeps its percent style and takes the
        ' remaining height. Fewer than four row styles means the layout is not the one built
        ' above, so the rows and buttons are left alone.
        If root IsNot Nothing AndAlso root.RowStyles.Count >= 4 Then
            ' The padding is scaled with the same helpers as the sizes, so the content area grows
            ' and shrinks with the presenter.
            root.Padding = New Padding(ScaleOnlineRequestMatchDialogPadding(OnlineRequestMatchDialogPadding))
            root.RowStyles(0).Height = ScaleOnlineRequestMatchDialogHeight(OnlineRequestMatchDialogSummaryRowHeight, 96)
            root.RowStyles(2).Height = ScaleOnlineRequestMatchDialogHeight(OnlineRequestMatchDialogStatusRowHeight, 40)
            root.RowStyles(3).Height = ScaleOnlineRequestMatchDialogHeight(OnlineRequestMatchDialogButtonRowHeight, 52)

            ' Cancel is the narrow button; Create New Singer and Add to Queue share the wide size.
            Dim buttonPanel = TryCast(root.GetControlFromPosition(0, 3), FlowLayoutPanel)
            If buttonPanel IsNot Nothing Then
                For Each actionButton As Button In buttonPanel.Controls.OfType(Of Button)()
                    ' Cancel is recognised by its DialogResult, not by its caption. Every other
                    ' button in the panel gets the wide size.
                    Dim buttonWidth = If(actionButton.DialogResult = DialogResult.Cancel,
                                         ScaleOnlineRequestMatchDialogWidth(OnlineRequestMatchDialogCancelButtonWidth, 100),
                                         ScaleOnlineRequestMatchDialogWidth(OnlineRequestMatchDialogAddButtonWidth, 136))
                    actionButton.Size = New Size(buttonWidth, ScaleOnlineRequestMatchDialogHeight(OnlineRequestMatchDialogActionButtonHeight, 38))
                Next
            End If
        End If

        ' Each grid is found by name and scaled in turn. All three grids are handled the same way,
        ' whichever panel they sit in.
        For Each matchGridName In {"grdOnlineRequestSingerMatches", "grdOnlineRequestTrackMatches", "grdOnlineRequestRepertoireMatches"}
            ApplyOnlineRequestMatchGridScaling(FindControlByName(Of DataGridView)(matchDialog, matchGridName))
        Next
        ' The repertoire grid has the songbook grid's columns, so it takes the same widths.
        ApplyOnlineRequestTrackMatchGridColumnScaling(FindControlByName(Of DataGridView)(matchDialog, "grdOnlineRequestRepertoireMatches"))

        ' The singer panel gets 40 percent of the width and the track panel the rest, each kept
        ' above a scaled minimum. A split too narrow for both minimums keeps its current layout.
        If matchSplit IsNot Nothing AndAlso Not matchSplit.IsDisposed Then
            ' Worked example: suppose the scaled minimums come out as 320 and 480, and the split
            ' is 1204 wide with a 4-pixel splitter. Available width is then 1200, 40 percent of
            ' that is 480, and the track side could take up to 720, so the splitter goes at 480.
            ' With 800 available, it goes at exactly 320. With 790 available, nothing is changed.
            Dim singerMinimum = ScaleOnlineRequestMatchDialogWidth(320, 240)
            Dim trackMinimum = ScaleOnlineRequestMatchDialogWidth(480, 360)
            Dim availableWidth = matchSplit.Width - matchSplit.SplitterWidth
            If availableWidth >= singerMinimum + trackMinimum Then
                Try
                    ' The distance is set first and then the panel minimums. Any range error
                    ' raised by the SplitContainer is logged and not rethrown, so it cannot escape
                    ' the resize and shown handlers that call this method.
                    matchSplit.SplitterDistance = Math.Max(singerMinimum, Math.Min(availableWidth - trackMinimum, CInt(availableWidth * 0.4)))
                    matchSplit.Panel1MinSize = singerMinimum
                    matchSplit.Panel2MinSize = trackMinimum
                Catch ex As Exception
                    KaraPlayerDiagnosticsHelper.LogEvent("Online request match dialog split not scaled: " & ex.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the whole control tree recursively, starting at ParentControl. Only group boxes whose
    ''' caption is "Singer Match" or "Local Karaoke Track Match", in any case, get the palette's
    ''' text and back colours. All other group boxes keep their colours.
    ''' </summary>
    Private Sub ApplyOnlineRequestMatchDialogGroupTitleTheme(ParentControl As Control)
        If ParentControl Is Nothing OrElse ParentControl.IsDisposed Then
            Return
        End If

        ' The palette is fetched once per call. Each recursive level fetches it again.
        Dim paletteValue = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)

        For Each controlItem As Control In ParentControl.Controls
            Dim groupBoxControl = TryCast(controlItem, GroupBox)
            If groupBoxControl IsNot Nothing Then
                If String.Equals(groupBoxControl.Text, "Singer Match", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(groupBoxControl.Text, "Local Karaoke Track Match", StringComparison.OrdinalIgnoreCase) Then
                    groupBoxControl.ForeColor = paletteValue.BodyTextColour
                    groupBoxControl.BackColor = paletteValue.WindowBackColour
                    ' Invalidate forces a repaint, so the new colours show on the group caption at
                    ' once.
                    groupBoxControl.Invalidate()
                End If
            End If

            ' The method recurses into every control that has children, including matched group
            ' boxes. The recursion is as deep as the control nesting.
            If controlItem.HasChildren Then
                ApplyOnlineRequestMatchDialogGroupTitleTheme(controlItem)
            End If
        Next
    End Sub

#End Region

End Class

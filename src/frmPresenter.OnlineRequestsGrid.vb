' Runs the presenter's online-requests tab: it lays out the pending-requests and
' blocked-requesters grids, reloads both from the local database, enables buttons from the current
' selection and account state, and drives the scheduled-opening controls, including the schedule
' API URLs and parsing of the schedule reply. RefreshOnlineRequestsTab is the hub. It sets
' IgnoreOnlineRequestsSelectionChanged while it rebinds, then fills CurrentOnlineRequests and
' CurrentBlockedOnlineRequesters. In its Finally block it re-derives limits and button states and
' starts delivery of pending status updates. UpdateOnlineRequestsButtonStates reads each grid's
' selected bound item, so it is only meaningful after rebinding. The cancel-schedule button
' depends on CurrentOnlineRequestsScheduleMode, which is shared state.
Imports NAudio.Wave
Imports System.Collections.Concurrent
Imports System.Windows.Forms
Imports SoundTouch
Imports QRCoder
Imports AxWMPLib
Imports System.Media
Imports NAudio.CoreAudioApi
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Linq
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

#Region "Live Requests"

    ''' <summary>
    ''' Rebuilds the requests grid's columns from nothing. Each DataPropertyName must match a
    ''' property of the bound request items, or its column shows blanks.
    ''' </summary>
    Private Sub ConfigureOnlineRequestsGrid()

        ' Clearing first lets this run more than once without stacking duplicate columns.
        grdOnlineRequests.Columns.Clear()

        ' The 36-pixel header height only holds while header resizing is disabled; an auto-size
        ' mode would recompute the height.
        grdOnlineRequests.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdOnlineRequests.ColumnHeadersHeight = 36
        grdOnlineRequests.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        grdOnlineRequests.DefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        grdOnlineRequests.DefaultCellStyle.WrapMode = DataGridViewTriState.[False]
        grdOnlineRequests.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.[False]

        ' This hidden column keeps each row's local ID in the grid without showing it to the
        ' presenter.
        Dim LocalOnlineRequestID As New DataGridViewTextBoxColumn()
        LocalOnlineRequestID.Name = "LocalOnlineRequestID"
        LocalOnlineRequestID.HeaderText = "Local ID"
        LocalOnlineRequestID.DataPropertyName = "LocalOnlineRequestID"
        LocalOnlineRequestID.Visible = False
        grdOnlineRequests.Columns.Add(LocalOnlineRequestID)

        Dim SingerName As New DataGridViewTextBoxColumn()
        SingerName.Name = "SingerName"
        SingerName.HeaderText = "Singer"
        SingerName.DataPropertyName = "SingerName"
        SingerName.Width = 150
        grdOnlineRequests.Columns.Add(SingerName)

        Dim Artist As New DataGridViewTextBoxColumn()
        Artist.Name = "Artist"
        Artist.HeaderText = "Artist"
        Artist.DataPropertyName = "Artist"
        ' Artist, Title and Notes split the leftover width in the ratio 26:32:24 of their fill
        ' weights. For example, 820 spare pixels give Artist 260, Title 320 and Notes 240, but
        ' none shrinks below its MinimumWidth.
        Artist.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Artist.FillWeight = 26
        Artist.MinimumWidth = 170
        grdOnlineRequests.Columns.Add(Artist)

        Dim Title As New DataGridViewTextBoxColumn()
        Title.Name = "Title"
        Title.HeaderText = "Title"
        Title.DataPropertyName = "Title"
        Title.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Title.FillWeight = 32
        Title.MinimumWidth = 190
        grdOnlineRequests.Columns.Add(Title)

        Dim NotesForPresenter As New DataGridViewTextBoxColumn()
        NotesForPresenter.Name = "NotesForPresenter"
        NotesForPresenter.HeaderText = "Notes"
        NotesForPresenter.DataPropertyName = "NotesForPresenter"
        NotesForPresenter.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        NotesForPresenter.FillWeight = 24
        NotesForPresenter.MinimumWidth = 150
        grdOnlineRequests.Columns.Add(NotesForPresenter)

        Dim SubmittedAt As New DataGridViewTextBoxColumn()
        SubmittedAt.Name = "SubmittedAt"
        SubmittedAt.HeaderText = "Submitted"
        SubmittedAt.DataPropertyName = "SubmittedAt"
        SubmittedAt.Width = 145
        grdOnlineRequests.Columns.Add(SubmittedAt)

        Dim LocalStatus As New DataGridViewTextBoxColumn()
        LocalStatus.Name = "LocalStatus"
        LocalStatus.HeaderText = "Status"
        LocalStatus.DataPropertyName = "LocalStatus"
        LocalStatus.Width = 85
        grdOnlineRequests.Columns.Add(LocalStatus)

        ' The theme styling is applied last, after every column exists.
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdOnlineRequests, KaraPlayerThemeArea.Management)
    End Sub

    ''' <summary>
    ''' Does the same for the blocked-requesters grid. It is a no-op when that grid control is
    ''' absent, so the rest of the tab still works without it.
    ''' </summary>
    Private Sub ConfigureBlockedOnlineRequestersGrid()

        If grdBlockedOnlineRequesters Is Nothing Then
            Exit Sub
        End If

        grdBlockedOnlineRequesters.Columns.Clear()

        grdBlockedOnlineRequesters.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdBlockedOnlineRequesters.ColumnHeadersHeight = 32
        grdBlockedOnlineRequesters.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 11, FontStyle.Bold)
        grdBlockedOnlineRequesters.DefaultCellStyle.Font = New Font("Arial Narrow", 11, FontStyle.Regular)
        grdBlockedOnlineRequesters.DefaultCellStyle.WrapMode = DataGridViewTriState.[False]

        Dim DisplayName As New DataGridViewTextBoxColumn()
        DisplayName.Name = "DisplayName"
        DisplayName.HeaderText = "Requester"
        DisplayName.DataPropertyName = "DisplayName"
        DisplayName.Width = 180
        grdBlockedOnlineRequesters.Columns.Add(DisplayName)

        ' The column's Name and DataPropertyName are both RequesterTokenForPresenter, even though
        ' the local variable is called RequesterToken.
        Dim RequesterToken As New DataGridViewTextBoxColumn()
        RequesterToken.Name = "RequesterTokenForPresenter"
        RequesterToken.HeaderText = "Token"
        RequesterToken.DataPropertyName = "RequesterTokenForPresenter"
        RequesterToken.Width = 95
        grdBlockedOnlineRequesters.Columns.Add(RequesterToken)

        Dim LastRequest As New DataGridViewTextBoxColumn()
        LastRequest.Name = "LastRequestForPresenter"
        LastRequest.HeaderText = "Last Request"
        LastRequest.DataPropertyName = "LastRequestForPresenter"
        ' Last Request is the only fill column, so it takes all spare width but never less than
        ' 240 pixels.
        LastRequest.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        LastRequest.MinimumWidth = 240
        grdBlockedOnlineRequesters.Columns.Add(LastRequest)

        Dim DateBlocked As New DataGridViewTextBoxColumn()
        DateBlocked.Name = "DateBlocked"
        DateBlocked.HeaderText = "Blocked"
        DateBlocked.DataPropertyName = "DateBlocked"
        DateBlocked.Width = 145
        grdBlockedOnlineRequesters.Columns.Add(DateBlocked)

        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdBlockedOnlineRequesters, KaraPlayerThemeArea.Management)
    End Sub

    ''' <summary>
    ''' Gives a tab button its uniform size and font. The 10-pixel right margin spaces it from its
    ''' neighbour when it sits in a layout panel. Every button prepared here starts disabled;
    ''' UpdateOnlineRequestsButtonStates enables it later.
    ''' </summary>
    Private Sub PrepareOnlineRequestsButton(ByVal ButtonControl As System.Windows.Forms.Button, ByVal ButtonWidth As Integer)
        ButtonControl.Width = ButtonWidth
        ButtonControl.Height = 42
        ButtonControl.Margin = New System.Windows.Forms.Padding(0, 0, 10, 0)
        ButtonControl.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.AutoSize = False
        ButtonControl.Enabled = False
    End Sub

    ''' <summary>
    ''' Reloads both grids and rebuilds the heading and status texts for the current show and venue.
    ''' When ShowErrorMessage is False, a load failure only changes the status label and shows no
    ''' dialog.
    ''' </summary>
    Private Sub RefreshOnlineRequestsTab(Optional ByVal ShowErrorMessage As Boolean = True)

        If grdOnlineRequests Is Nothing Then
            Exit Sub
        End If

        ' Rebinding raises selection changes, so this flag is set for the whole reload. The
        ' Finally block clears it on every path past the grid check, including the early Exit Sub.
        IgnoreOnlineRequestsSelectionChanged = True

        Try
            ' The shared lists are emptied up front, so the no-show branch leaves them empty
            ' rather than holding the previous show's data.
            CurrentOnlineRequests.Clear()
            CurrentBlockedOnlineRequesters.Clear()

            ' With no active show or venue (either ID zero or below), both grids are unbound and
            ' the labels are reset. The schedule mode becomes "None", which keeps the
            ' cancel-schedule button disabled. A tab count of 0 stops the tab flash.
            If CurrentShowID <= 0 OrElse CurrentVenueID <= 0 Then
                grdOnlineRequests.DataSource = Nothing

                If grdBlockedOnlineRequesters IsNot Nothing Then
                    grdBlockedOnlineRequesters.DataSource = Nothing
                End If

                If lblOnlineRequestsHeading IsNot Nothing Then
                    lblOnlineRequestsHeading.Text = "Online Requests"
                End If

                If lblOnlineRequestsStatus IsNot Nothing Then
                    lblOnlineRequestsStatus.Text = "Start or resume a show before viewing online requests."
                End If

                CurrentOnlineRequestsScheduleMode = "None"

                If txtOnlineRequestsScheduledOpeningSummary IsNot Nothing Then
                    txtOnlineRequestsScheduledOpeningSummary.Text = "No scheduled opening."
                End If

                UpdateOnlineRequestsTabText(0)
                Exit Sub
            End If

            ' These two database updates run before the read. Duplicates are retired first, then
            ' requests from blocked requesters. The returned row counts are used only to build the
            ' "hidden" parts of the status message.
            Dim DuplicateVisibilityRowsUpdated As Integer = DatabaseHelper.RetireDuplicateNewOnlineRequests(CurrentShowID, CurrentVenueID)
            Dim BlockedVisibilityRowsUpdated As Integer = DatabaseHelper.ApplyBlockedOnlineRequestersToNewRequests(CurrentShowID, CurrentVenueID)

            CurrentOnlineRequests = DatabaseHelper.GetNewLocalOnlineRequests(CurrentShowID, CurrentVenueID)
            ' Blocked requesters are scoped to the venue alone, while requests are scoped to both
            ' show and venue.
            CurrentBlockedOnlineRequesters = DatabaseHelper.GetActiveOnlineBlockedRequesters(CurrentVenueID)

            ' Setting Nothing first makes the grid drop its old rows and rebind, even when the
            ' same list instance is passed back.
            grdOnlineRequests.DataSource = Nothing
            grdOnlineRequests.DataSource = CurrentOnlineRequests

            If grdBlockedOnlineRequesters IsNot Nothing Then
                grdBlockedOnlineRequesters.DataSource = Nothing
                grdBlockedOnlineRequesters.DataSource = CurrentBlockedOnlineRequesters
            End If

            Dim RequestCount As Integer = CurrentOnlineRequests.Count
            Dim BlockedRequesterCount As Integer = CurrentBlockedOnlineRequesters.Count
            Dim PublicRequestStateText As String = GetCurrentVenuePublicRequestStateText()

            If lblOnlineRequestsHeading IsNot Nothing Then
                lblOnlineRequestsHeading.Text = "Online Requests - " & CurrentVenueName & " - " & PublicRequestStateText
            End If

            If lblOnlineRequestsStatus IsNot Nothing Then
                ' Each fragment after the count starts with a space and stays empty when its count
                ' is 0, so the pieces join cleanly. For example, 3 requests, 1 duplicate hidden, 0
                ' blocked hidden and 2 blocked requesters produce "3 new local online requests. 1
                ' duplicate request was hidden. 2 requesters are blocked for this venue."
                Dim StatusMessage As String = ""

                If RequestCount = 0 Then
                    StatusMessage = "No new local online requests for this show."
                ElseIf RequestCount = 1 Then
                    StatusMessage = "1 new local online request."
                Else
                    StatusMessage = RequestCount.ToString() & " new local online requests."
                End If

                Dim DuplicateMessage As String = ""

                If DuplicateVisibilityRowsUpdated = 1 Then
                    DuplicateMessage = " 1 duplicate request was hidden."
                ElseIf DuplicateVisibilityRowsUpdated > 1 Then
                    DuplicateMessage = " " & DuplicateVisibilityRowsUpdated.ToString() & " duplicate requests were hidden."
                End If

                Dim BlockedRequestMessage As String = ""

                If BlockedVisibilityRowsUpdated = 1 Then
                    BlockedRequestMessage = " 1 blocked request was hidden."
                ElseIf BlockedVisibilityRowsUpdated > 1 Then
                    BlockedRequestMessage = " " & BlockedVisibilityRowsUpdated.ToString() & " blocked requests were hidden."
                End If

                Dim BlockedMessage As String = ""

                If BlockedRequesterCount = 1 Then
                    BlockedMessage = " 1 requester is blocked for this venue."
                ElseIf BlockedRequesterCount > 1 Then
                    BlockedMessage = " " & BlockedRequesterCount.ToString() & " requesters are blocked for this venue."
                End If

                ' The closed-state text, including the quoted closed message, is fixed here rather
                ' than read from settings.
                If IsCurrentVenuePublicRequestsOpen() = True Then
                    lblOnlineRequestsStatus.Text = "Public song requests are open. " & StatusMessage & DuplicateMessage & BlockedRequestMessage & BlockedMessage
                Else
                    lblOnlineRequestsStatus.Text = "Public song requests are closed. Closed message: Song requests are now closed. No more requests are being accepted. " & StatusMessage & DuplicateMessage & BlockedRequestMessage & BlockedMessage
                End If
            End If

            UpdateOnlineRequestsTabText(RequestCount)

        Catch ex As Exception

            ' On failure only the requests grid is unbound. The label reports the failure, and a
            ' dialog with the exception text appears only when ShowErrorMessage allows it.
            grdOnlineRequests.DataSource = Nothing

            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = "Online requests could not be loaded."
            End If

            If ShowErrorMessage = True Then
                frmKaraPlayerDialog.ShowError(Me, "Online Requests Error", _
                    "KaraPlayer could not load the local online requests." & System.Environment.NewLine & _
                    System.Environment.NewLine & _
                    ex.Message, _
                    "OK")
            End If
        Finally
            ' The flag is cleared before the state updates, so they see the real selection. Limits
            ' are applied before button states, and pending status deliveries start last. The
            ' delivery call is not awaited here, so the refresh does not wait for it.
            IgnoreOnlineRequestsSelectionChanged = False
            ApplyOnlineRequestLimitControlsFromSettings()
            UpdateOnlineRequestsButtonStates()
            DeliverPendingOnlineRequestStatusUpdatesAsync()
        End Try

    End Sub

    ''' <summary>
    ''' Records the tab's request count and starts or stops the header flash. A negative count is
    ''' stored as 0 and, like 0, stops the flash and resets the acknowledged count. For example, -1
    ''' gives MainTabOnlineRequestCount 0 and no flash.
    ''' </summary>
    Private Sub UpdateOnlineRequestsTabText(ByVal RequestCount As Integer)

        If tabOnlineRequests Is Nothing Then Exit Sub

        MainTabOnlineRequestCount = Math.Max(0, RequestCount)

        If RequestCount > 0 Then
            StartOnlineRequestsTabFlash(RequestCount)
        Else
            StopOnlineRequestsTabFlash()
            OnlineRequestsTabFlashAcknowledgedCount = 0
        End If

        ' Header widths are refitted and the header repainted only when the tab is hosted in a
        ' TabControl; otherwise only the count and flash state change.
        Dim TabParent As TabControl = TryCast(tabOnlineRequests.Parent, TabControl)

        If TabParent IsNot Nothing Then
            FitMainTabHeadersToAvailableWidth(TabParent)
            InvalidateOnlineRequestsTabHeader()
        End If

    End Sub

    ''' <summary>
    ''' Returns the bound request behind the first selected row. It returns Nothing when there is no
    ''' grid, no selected row, or a bound item of another type. Selecting single cells leaves
    ''' SelectedRows empty, so that also yields Nothing.
    ''' </summary>
    Private Function GetSelectedOnlineRequest() As DatabaseHelper.OnlineRequestSummary

        If grdOnlineRequests Is Nothing Then
            Return Nothing
        End If

        If grdOnlineRequests.SelectedRows.Count = 0 Then
            Return Nothing
        End If

        Return TryCast(grdOnlineRequests.SelectedRows(0).DataBoundItem, DatabaseHelper.OnlineRequestSummary)

    End Function

    ''' <summary>
    ''' Mirrors GetSelectedOnlineRequest for the blocked-requesters grid and returns Nothing in the
    ''' same cases.
    ''' </summary>
    Private Function GetSelectedBlockedOnlineRequester() As DatabaseHelper.OnlineBlockedRequesterSummary

        If grdBlockedOnlineRequesters Is Nothing Then
            Return Nothing
        End If

        If grdBlockedOnlineRequesters.SelectedRows.Count = 0 Then
            Return Nothing
        End If

        Return TryCast(grdBlockedOnlineRequesters.SelectedRows(0).DataBoundItem, DatabaseHelper.OnlineBlockedRequesterSummary)

    End Function

    ''' <summary>
    ''' Enables each tab button from a few flags. When account action is required, that state
    ''' overrides the rest: the check button reads "Get Online" and stays enabled, while refresh,
    ''' queue, ignore, block and unblock are disabled. Otherwise, queue needs a selection and a show
    ''' and venue; ignore needs only a selection. Block additionally needs a non-blank
    ''' RequesterToken. For example, selecting a request with a blank token enables queue and
    ''' ignore, but block stays disabled and is drawn grey.
    ''' </summary>
    Private Sub UpdateOnlineRequestsButtonStates()

        Dim SelectedRequest As DatabaseHelper.OnlineRequestSummary = GetSelectedOnlineRequest()
        Dim SelectedBlockedRequester As DatabaseHelper.OnlineBlockedRequesterSummary = GetSelectedBlockedOnlineRequester()

        Dim RequestSelected As Boolean = (SelectedRequest IsNot Nothing)
        Dim RequesterCanBeBlocked As Boolean = (RequestSelected AndAlso Not String.IsNullOrWhiteSpace(SelectedRequest.RequesterToken))
        Dim BlockedRequesterSelected As Boolean = (SelectedBlockedRequester IsNot Nothing)
        Dim ShowAndVenueReady As Boolean = (CurrentShowID > 0 AndAlso CurrentVenueID > 0)
        ' Checking online and opening or closing also require the venue's online requests to be
        ' active and hosted features to be available. Adding to the queue does not require either.
        Dim CanAcceptNewRequests As Boolean = ShowAndVenueReady AndAlso CurrentVenueOnlineRequestsAreActive() AndAlso CommercialOnlineV4HostedFeaturesAvailable()
        Dim AccountActionRequired As Boolean = CommercialOnlineV4AccountActionRequired()

        If cmdOnlineRequestsCheck IsNot Nothing Then
            cmdOnlineRequestsCheck.Text = If(AccountActionRequired, "Get Online", "Check Online")
            cmdOnlineRequestsCheck.Enabled = If(AccountActionRequired, True, CanAcceptNewRequests)
        End If

        If cmdOnlineRequestsOpenClose IsNot Nothing Then
            cmdOnlineRequestsOpenClose.Enabled = CanAcceptNewRequests
            UpdateOnlineRequestsOpenCloseButtonText()
        End If

        If cmdOnlineRequestsSettings IsNot Nothing Then
            cmdOnlineRequestsSettings.Enabled = True
        End If

        If cmdOnlineRequestsRefresh IsNot Nothing Then
            cmdOnlineRequestsRefresh.Enabled = Not AccountActionRequired
        End If

        If cmdOnlineRequestsAddToQueue IsNot Nothing Then
            cmdOnlineRequestsAddToQueue.Enabled = If(AccountActionRequired OrElse RequestSelected = False, False, ShowAndVenueReady)
        End If

        If cmdOnlineRequestsIgnore IsNot Nothing Then
            cmdOnlineRequestsIgnore.Enabled = If(AccountActionRequired, False, RequestSelected)
        End If

        If cmdOnlineRequestsBlockRequester IsNot Nothing Then
            cmdOnlineRequestsBlockRequester.Enabled = If(AccountActionRequired OrElse ShowAndVenueReady = False, False, RequesterCanBeBlocked)
            ' The highlight follows the block button's final enabled state, so the warning colours
            ' appear only when blocking is actually possible.
            ApplyOnlineRequesterBlockButtonHighlight(cmdOnlineRequestsBlockRequester.Enabled)
        End If

        If cmdOnlineRequestsUnblockRequester IsNot Nothing Then
            cmdOnlineRequestsUnblockRequester.Enabled = If(AccountActionRequired OrElse ShowAndVenueReady = False, False, BlockedRequesterSelected)
        End If

        ' These sub-updates run before the account check below, so the text set there overwrites
        ' whatever they wrote to the status labels.
        UpdateOnlineRequestLimitControlStates()
        UpdateOnlineRequestsScheduleControlStates()

        ' While account action is required, both status labels show the marketing or
        ' required-service text, replacing the counts written by the refresh.
        If AccountActionRequired Then
            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = GetCommercialOnlineV4MarketingMessage()
            End If

            If lblOnlineRequestsScheduleStatus IsNot Nothing Then
                lblOnlineRequestsScheduleStatus.Text = "KaraPlayer Online is required for scheduled request opening."
            End If
        End If

    End Sub

    ''' <summary>
    ''' Styles the block button as flat on every call, because BackColor only shows once
    ''' UseVisualStyleBackColor is False. When enabled, the button gets amber warning colours; when
    ''' disabled, it gets the theme's secondary back colour with grey text and border.
    ''' </summary>
    Private Sub ApplyOnlineRequesterBlockButtonHighlight(ByVal HighlightButton As Boolean)

        If cmdOnlineRequestsBlockRequester Is Nothing Then Exit Sub

        cmdOnlineRequestsBlockRequester.UseVisualStyleBackColor = False
        cmdOnlineRequestsBlockRequester.FlatStyle = FlatStyle.Flat
        cmdOnlineRequestsBlockRequester.FlatAppearance.BorderSize = 1

        If HighlightButton = True Then
            cmdOnlineRequestsBlockRequester.BackColor = Color.FromArgb(255, 235, 210)
            cmdOnlineRequestsBlockRequester.ForeColor = Color.FromArgb(150, 45, 45)
            cmdOnlineRequestsBlockRequester.FlatAppearance.BorderColor = Color.FromArgb(190, 120, 35)
            Exit Sub
        End If

        Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)
        cmdOnlineRequestsBlockRequester.BackColor = Palette.SecondaryButtonBackColour
        cmdOnlineRequestsBlockRequester.ForeColor = Color.FromArgb(110, 110, 110)
        cmdOnlineRequestsBlockRequester.FlatAppearance.BorderColor = Color.FromArgb(110, 110, 110)

    End Sub

    ''' <summary>
    ''' Changes made while OnlineRequestsScheduleControlsLoading is set are ignored, so loading a
    ''' saved schedule into the radios does not toggle visibility part-way through.
    ''' </summary>
    Private Sub OnlineRequestsScheduleMode_CheckedChanged(sender As Object, e As EventArgs)

        If OnlineRequestsScheduleControlsLoading = True Then
            Exit Sub
        End If

        UpdateOnlineRequestsScheduleModeVisibility()

    End Sub

    ''' <summary>
    ''' Shows only the inputs for the checked mode: date and time for one-off, day and time for
    ''' weekly. With "None" checked, or the radios absent, all four inputs are hidden; a missing
    ''' radio counts as unchecked.
    ''' </summary>
    Private Sub UpdateOnlineRequestsScheduleModeVisibility()

        Dim OneOffSelected As Boolean = (radOnlineRequestsScheduleOneOff IsNot Nothing AndAlso radOnlineRequestsScheduleOneOff.Checked = True)
        Dim WeeklySelected As Boolean = (radOnlineRequestsScheduleWeekly IsNot Nothing AndAlso radOnlineRequestsScheduleWeekly.Checked = True)

        If dtpOnlineRequestsOneOffDate IsNot Nothing Then
            dtpOnlineRequestsOneOffDate.Visible = OneOffSelected
        End If

        If dtpOnlineRequestsOneOffTime IsNot Nothing Then
            dtpOnlineRequestsOneOffTime.Visible = OneOffSelected
        End If

        If cboOnlineRequestsWeeklyDay IsNot Nothing Then
            cboOnlineRequestsWeeklyDay.Visible = WeeklySelected
        End If

        If dtpOnlineRequestsWeeklyTime IsNot Nothing Then
            dtpOnlineRequestsWeeklyTime.Visible = WeeklySelected
        End If

    End Sub

    ''' <summary>
    ''' The mode is compared case-insensitively. Only "OneOff" and "Weekly" count as an opening;
    ''' "None" or any other value gives False.
    ''' </summary>
    Private Function CurrentOnlineRequestsScheduleHasOpening() As Boolean

        Return String.Equals(CurrentOnlineRequestsScheduleMode, "OneOff", StringComparison.OrdinalIgnoreCase) OrElse _
               String.Equals(CurrentOnlineRequestsScheduleMode, "Weekly", StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Takes one of two paths. With the desktop configuration enabled, readiness equals
    ''' hosted-feature availability. Otherwise the API base URL, the venue's private API key and the
    ''' venue code must all be non-blank.
    ''' </summary>
    Private Function OnlineRequestScheduleConnectionIsReady() As Boolean

        If CommercialOnlineV4Configuration.IsDesktopEnabled = True Then
            Return CommercialOnlineV4HostedFeaturesAvailable()
        End If

        Return (String.IsNullOrWhiteSpace(DatabaseHelper.GetOnlineRequestsApiBaseUrl()) = False AndAlso _
               String.IsNullOrWhiteSpace(DatabaseHelper.GetVenueOnlineRequestPrivateApiKey(CurrentVenueID)) = False AndAlso _
               String.IsNullOrWhiteSpace(DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID)) = False)

    End Function

    ''' <summary>
    ''' Schedule management needs a venue with active online requests, available hosted features and
    ''' a ready connection. It checks the venue ID but not the show ID, unlike the request buttons.
    ''' </summary>
    Private Sub UpdateOnlineRequestsScheduleControlStates()

        Dim AccountActionRequired As Boolean = CommercialOnlineV4AccountActionRequired()
        Dim CanManageSchedule As Boolean = (CurrentVenueID > 0 AndAlso _
                                            CurrentVenueOnlineRequestsAreActive() AndAlso _
                                            CommercialOnlineV4HostedFeaturesAvailable() AndAlso _
                                            OnlineRequestScheduleConnectionIsReady())

        If radOnlineRequestsScheduleNone IsNot Nothing Then
            radOnlineRequestsScheduleNone.Enabled = CanManageSchedule
        End If

        If radOnlineRequestsScheduleOneOff IsNot Nothing Then
            radOnlineRequestsScheduleOneOff.Enabled = CanManageSchedule
        End If

        If radOnlineRequestsScheduleWeekly IsNot Nothing Then
            radOnlineRequestsScheduleWeekly.Enabled = CanManageSchedule
        End If

        If dtpOnlineRequestsOneOffDate IsNot Nothing Then
            dtpOnlineRequestsOneOffDate.Enabled = CanManageSchedule
        End If

        If dtpOnlineRequestsOneOffTime IsNot Nothing Then
            dtpOnlineRequestsOneOffTime.Enabled = CanManageSchedule
        End If

        If cboOnlineRequestsWeeklyDay IsNot Nothing Then
            cboOnlineRequestsWeeklyDay.Enabled = CanManageSchedule
        End If

        If dtpOnlineRequestsWeeklyTime IsNot Nothing Then
            dtpOnlineRequestsWeeklyTime.Enabled = CanManageSchedule
        End If

        If cboOnlineRequestsScheduleTimezone IsNot Nothing Then
            cboOnlineRequestsScheduleTimezone.Enabled = CanManageSchedule
        End If

        If cmdOnlineRequestsSaveSchedule IsNot Nothing Then
            cmdOnlineRequestsSaveSchedule.Enabled = CanManageSchedule
        End If

        ' When account action is required, this button becomes "Get Online" and stays enabled even
        ' though the other schedule controls are disabled.
        If cmdOnlineRequestsRefreshSchedule IsNot Nothing Then
            cmdOnlineRequestsRefreshSchedule.Enabled = If(AccountActionRequired, True, CanManageSchedule)
            cmdOnlineRequestsRefreshSchedule.Text = If(AccountActionRequired, "Get Online", "Refresh")
        End If

        If txtOnlineRequestsScheduledOpeningSummary IsNot Nothing Then
            ' The summary box stays enabled in every state, so its text remains readable.
            txtOnlineRequestsScheduledOpeningSummary.Enabled = True
        End If

        If cmdOnlineRequestsCancelSchedule IsNot Nothing Then
            ' Cancelling is offered only when a one-off or weekly opening is currently recorded.
            cmdOnlineRequestsCancelSchedule.Enabled = (CanManageSchedule AndAlso CurrentOnlineRequestsScheduleHasOpening())
        End If

        ' The status label is written only when management is blocked; otherwise it keeps whatever
        ' text was last set elsewhere.
        If CanManageSchedule = False Then
            If lblOnlineRequestsScheduleStatus IsNot Nothing Then
                If AccountActionRequired Then
                    lblOnlineRequestsScheduleStatus.Text = GetCommercialOnlineV4MarketingMessage()
                Else
                    lblOnlineRequestsScheduleStatus.Text = "Start or resume a show with active KaraPlayer Online requests before managing scheduled opening."
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the schedule-read URL. It trims the base, removes a single trailing slash, escapes
    ''' the trimmed key and escapes the upper-cased venue code. Nothing is treated as an empty
    ''' string. For example, base "api/", key "a b" and code "abc" give
    ''' "api/get_request_opening_schedule.php?key=a%20b&amp;venue_code=ABC". A base ending in "//"
    ''' keeps one slash.
    ''' </summary>
    Private Function BuildOnlineRequestOpeningScheduleGetUrl(ByVal ApiBaseUrl As String, _
                                                             ByVal ApiKey As String, _
                                                             ByVal VenueCode As String) As String

        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()

        If BaseUrl.EndsWith("/") = True Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/get_request_opening_schedule.php?key=" & Uri.EscapeDataString(If(ApiKey, "").Trim()) & _
               "&venue_code=" & Uri.EscapeDataString(If(VenueCode, "").Trim().ToUpperInvariant())

    End Function

    ''' <summary>
    ''' Normalises the base the same way as the read URL, but the query string carries only the
    ''' escaped key.
    ''' </summary>
    Private Function BuildOnlineRequestOpeningScheduleUpdateUrl(ByVal ApiBaseUrl As String, _
                                                               ByVal ApiKey As String) As String

        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()

        If BaseUrl.EndsWith("/") = True Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/update_request_opening_schedule.php?key=" & Uri.EscapeDataString(If(ApiKey, "").Trim())

    End Function

    ''' <summary>
    ''' Turns a hosted reply into schedule info. It requires an object at data.settings and throws
    ''' InvalidOperationException otherwise, so callers must handle that exception.
    ''' </summary>
    Private Function ParseCommercialOnlineV4OpeningScheduleResponse(ByVal Response As CommercialOnlineV4Response) As OnlineRequestOpeningScheduleInfo

        If Response Is Nothing OrElse Response.Document Is Nothing Then
            Throw New InvalidOperationException("KaraPlayer Online returned no venue settings.")
        End If

        Dim DataElement As JsonElement
        Dim SettingsElement As JsonElement

        If Response.Document.RootElement.TryGetProperty("data", DataElement) = False OrElse _
           DataElement.ValueKind <> JsonValueKind.Object OrElse _
           DataElement.TryGetProperty("settings", SettingsElement) = False OrElse _
           SettingsElement.ValueKind <> JsonValueKind.Object Then
            Throw New InvalidOperationException("KaraPlayer Online did not return the venue schedule settings.")
        End If

        Dim ScheduleInfo As New OnlineRequestOpeningScheduleInfo() With { _
            .PublicRequestsOpen = (GetJsonInteger(SettingsElement, "PublicRequestsOpen") <> 0), _
            .ScheduleMode = GetJsonString(SettingsElement, "PublicRequestsScheduleMode"), _
            .Timezone = GetJsonString(SettingsElement, "PublicRequestsScheduleTimezone"), _
            .OneOffOpenAt = GetJsonString(SettingsElement, "PublicRequestsOneOffDateTime"), _
            .OneOffFired = GetJsonInteger(SettingsElement, "PublicRequestsOneOffFired"), _
            .WeeklyDay = GetJsonInteger(SettingsElement, "PublicRequestsWeeklyDay"), _
            .WeeklyTime = GetJsonString(SettingsElement, "PublicRequestsWeeklyTime"), _
            .WeeklyLastOpenedDate = GetJsonString(SettingsElement, "PublicRequestsWeeklyLastOpenedDate"), _
            .LastScheduledOpenAt = GetJsonString(SettingsElement, "PublicRequestsLastScheduledOpenAt") _
        }

        ' A blank mode falls back to "None", and a blank timezone falls back to "Europe/London".
        ' These defaults are applied before the summary is built.
        If String.IsNullOrWhiteSpace(ScheduleInfo.ScheduleMode) = True Then
            ScheduleInfo.ScheduleMode = "None"
        End If

        If String.IsNullOrWhiteSpace(ScheduleInfo.Timezone) = True Then
            ScheduleInfo.Timezone = "Europe/London"
        End If

        ' Day numbers run 1 for Monday to 7 for Sunday; index 0 is padding. An out-of-range day
        ' leaves WeeklyDayName unset, so a weekly summary then has no day name.
        Dim DayNames() As String = {"", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}

        If ScheduleInfo.WeeklyDay >= 1 AndAlso ScheduleInfo.WeeklyDay <= 7 Then
            ScheduleInfo.WeeklyDayName = DayNames(ScheduleInfo.WeeklyDay)
        End If

        ' For example, mode "Weekly", day 3, time "19:30" and timezone Europe/London give "Weekly
        ' opening: Wednesday 19:30 (Europe/London)." An unrecognised mode such as "Monthly" keeps
        ' its value but is summarised as "No scheduled opening."
        If String.Equals(ScheduleInfo.ScheduleMode, "OneOff", StringComparison.OrdinalIgnoreCase) Then
            ScheduleInfo.Summary = "One-off opening: " & ScheduleInfo.OneOffOpenAt & " (" & ScheduleInfo.Timezone & ")."
        ElseIf String.Equals(ScheduleInfo.ScheduleMode, "Weekly", StringComparison.OrdinalIgnoreCase) Then
            ScheduleInfo.Summary = "Weekly opening: " & ScheduleInfo.WeeklyDayName & " " & ScheduleInfo.WeeklyTime & " (" & ScheduleInfo.Timezone & ")."
        Else
            ScheduleInfo.Summary = "No scheduled opening."
        End If

        Return ScheduleInfo

    End Function

#End Region

End Class

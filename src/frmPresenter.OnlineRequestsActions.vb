' Implements the presenter form's online song request actions. A code-built settings dialog saves
' the API base URL and shows the venue code. Handlers ignore, block or unblock a selected
' requester and then refresh the tab. Server calls build query-string URLs from the stored base
' URL, the venue's private key and its uppercased venue code, send a blocking HTTP GET and require
' a JSON reply whose "success" is true. The tab-flash methods share the
' OnlineRequestsTabFlashActive, Phase and AcknowledgedCount fields with the timer's Tick handler,
' and they repaint only the tab header.
Imports System.Data
Imports System.Data.Common
Imports System.Threading
Imports System.IO
Imports System.Net.Http
Imports System.Net.WebRequestMethods
Imports System.Security.Permissions

Imports System.Text.Json
Imports System.Globalization
Imports System.Threading.Tasks
Imports AxWMPLib
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports WMPLib

Imports QRCoder

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on tmrOnlineRequestsTabFlash_Tick binds to it.
    ''' Every method here checks it for Nothing before touching it.
    ''' </summary>
    Private WithEvents tmrOnlineRequestsTabFlash As System.Windows.Forms.Timer
    ''' <summary>
    ''' Builds the dialog in code on each call. Only the API base URL is written back on Save. The
    ''' venue code is shown read-only, and activation is delegated to
    ''' ActivateVenueOnlineRequestsFromSettings while the dialog stays open. The outer Finally
    ''' disposes the dialog on every exit path, including Cancel and save errors.
    ''' </summary>
    Private Sub ShowOnlineRequestsSettingsDialog()
        Dim dialog As New Form()

        Try
            dialog.Text = "Online Requests Settings"
            dialog.StartPosition = FormStartPosition.CenterScreen
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = New Size(820, 360)

            ' Column 0 is a fixed 210 px label column and column 1 takes the remaining width. The
            ' six fixed-height rows hold, in order: URL, venue code, activation button, help text,
            ' current venue, and the Save/Cancel buttons.
            Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 6,
            .Padding = New Padding(18),
            .Margin = New Padding(0)
        }
            root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210.0F))
            root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 82.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))

            Dim txtApiBaseUrl As New TextBox() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Arial Narrow", 13.0F, FontStyle.Regular),
            .Text = DatabaseHelper.GetOnlineRequestsApiBaseUrl()
        }
            ' A blank stored URL is replaced by a default, so pressing Save on a fresh install
            ' still writes a non-empty base URL.
            If String.IsNullOrWhiteSpace(txtApiBaseUrl.Text) Then txtApiBaseUrl.Text = "https://www.requests.example/karaplayer/api"

            ' Read-only because the code comes from the server. The box is still passed to the
            ' activation handler along with the other controls.
            Dim txtVenueCode As New TextBox() With {
    .Dock = DockStyle.Left,
    .Width = 135,
    .ReadOnly = True,
    .TextAlign = HorizontalAlignment.Center,
    .Font = New Font("Arial Narrow", 13.0F, FontStyle.Bold),
    .Text = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID)
}

            Dim lblHelp As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "The API key is built into this KaraPlayer test build and is not shown to the presenter." & Environment.NewLine &
                    "The online venue code is issued by the server. QR codes and public request links are only available after activation.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11.5F, FontStyle.Italic)
        }

            ' If(CurrentVenueName, "") turns Nothing into an empty string before Trim, so a
            ' missing venue name shows "Current venue: " rather than throwing.
            Dim lblCurrentVenue As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Current venue: " & If(CurrentVenueName, "").Trim(),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 11.5F, FontStyle.Bold)
        }

            Dim leftButtonsPanel As New FlowLayoutPanel() With {
    .Dock = DockStyle.Fill,
    .FlowDirection = FlowDirection.LeftToRight,
    .WrapContents = False,
    .AutoScroll = False,
    .Padding = New Padding(0, 7, 0, 0),
    .Margin = New Padding(0)
}

            Dim btnActivateOnlineRequests As New Button() With {
    .Text = "Activate Online Requests",
    .Width = 230,
    .Height = 42,
    .Margin = New Padding(0, 0, 12, 0),
    .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular)
}

            ' Both conditions disable the button, but only a real venue that already has a code
            ' gets the "Active" caption. With no venue selected, the original caption remains on
            ' the disabled button.
            If CurrentVenueID <= 0 OrElse DatabaseHelper.VenueHasOnlineRequestCode(CurrentVenueID) Then
                btnActivateOnlineRequests.Enabled = False

                ' New records are disabled until a venue is selected. Existing records
                ' are disabled because this venue already has an online venue code.
                If CurrentVenueID > 0 Then
                    btnActivateOnlineRequests.Text = "Online Requests Active"
                End If
            End If

            leftButtonsPanel.Controls.Add(btnActivateOnlineRequests)

            ' With RightToLeft flow, the first control added (Save) sits at the far right and
            ' Cancel lands to its left.
            Dim buttonPanel As New FlowLayoutPanel() With {
    .Dock = DockStyle.Fill,
    .FlowDirection = FlowDirection.RightToLeft,
    .WrapContents = False,
    .AutoScroll = False,
    .Padding = New Padding(0, 8, 0, 0),
    .Margin = New Padding(0)
}

            ' Setting DialogResult makes a click close the modal dialog and return OK from
            ' ShowDialog, so no Click handler is needed.
            Dim btnOK As New Button() With {
                        .Text = "Save Settings",
                        .Width = 150,
                        .Height = 42,
                        .DialogResult = DialogResult.OK,
                        .Margin = New Padding(8, 0, 0, 0)
                    }
            Dim btnCancel As New Button() With {
                        .Text = "Cancel",
                        .Width = 110,
                        .Height = 42,
                        .DialogResult = DialogResult.Cancel,
                        .Margin = New Padding(8, 0, 0, 0)
                    }

            ' The lambda captures the dialog and its controls, so the activation handler can read
            ' and change them while the dialog is still open.
            AddHandler btnActivateOnlineRequests.Click,
                Sub(sender As Object, e As EventArgs)
                    ActivateVenueOnlineRequestsFromSettings(sender, e, dialog, btnActivateOnlineRequests, txtApiBaseUrl, txtVenueCode)
                End Sub

            buttonPanel.Controls.Add(btnOK)
            buttonPanel.Controls.Add(btnCancel)

            ' Only rows 0 and 1 get a caption in column 0. The activation panel in row 2 sits in
            ' column 1 so it lines up under the input boxes.
            AddOnlineRequestsSettingsLabel(root, "API base URL:", 0)
            root.Controls.Add(txtApiBaseUrl, 1, 0)

            AddOnlineRequestsSettingsLabel(root, "Venue code:", 1)
            root.Controls.Add(txtVenueCode, 1, 1)

            root.Controls.Add(leftButtonsPanel, 1, 2)

            root.Controls.Add(lblHelp, 0, 3)
            root.SetColumnSpan(lblHelp, 2)

            root.Controls.Add(lblCurrentVenue, 0, 4)
            root.SetColumnSpan(lblCurrentVenue, 2)

            root.Controls.Add(buttonPanel, 0, 5)
            root.SetColumnSpan(buttonPanel, 2)

            dialog.Controls.Add(root)

            ' Enter triggers Save and Esc triggers Cancel.
            dialog.AcceptButton = btnOK
            dialog.CancelButton = btnCancel

            ' Cancel, Esc or closing the window all return without saving; the Finally block still
            ' disposes the dialog.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Save errors are shown to the presenter and not rethrown. The two refresh calls run
            ' only after the URL has been stored, so the other displays reflect the saved
            ' settings.
            Try
                DatabaseHelper.SaveOnlineRequestsApiBaseUrl(txtApiBaseUrl.Text)
                UpdateSettingsOnlineRequestsVenueCodeLabel()
                UpdateSongbookVenueDisplay()
            Catch ex As Exception
                frmKaraPlayerDialog.ShowError(Me, "Online Requests Settings Error",
                          "The online request settings could not be saved." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            End Try
        Finally
            dialog.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Removes one trailing slash so that "…/api/" and "…/api" both produce
    ''' "…/api/register_venue.php?key=…". A Nothing key becomes an empty escaped value.
    ''' </summary>
    Private Function BuildOnlineVenueRegistrationUrl(ApiBaseUrl As String, ApiKey As String) As String
        Dim baseUrl As String = If(ApiBaseUrl, "").Trim()
        If baseUrl.EndsWith("/") Then baseUrl = baseUrl.Substring(0, baseUrl.Length - 1)

        Return baseUrl &
               "/register_venue.php?key=" &
               Uri.EscapeDataString(If(ApiKey, "").Trim())
    End Function

    ''' <summary>
    ''' Returns "" for a non-positive venue ID without touching the database; otherwise returns the
    ''' venue's stored private key, trimmed. Callers treat a blank result as "no key".
    ''' </summary>
    Private Function GetVenuePrivateApiKeyOrLegacyFallback(VenueID As Integer) As String
        If VenueID <= 0 Then Return ""
        Return DatabaseHelper.GetVenueOnlineRequestPrivateApiKey(VenueID).Trim()
    End Function

    ''' <summary>
    ''' Returns False when no venue is selected, without a database lookup.
    ''' </summary>
    Private Function CurrentVenueHasPrivateApiKey() As Boolean
        If CurrentVenueID <= 0 Then Return False
        Return DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(CurrentVenueID)
    End Function

    ''' <summary>
    ''' An empty return means "nothing is missing", so callers can test the message for blank. A
    ''' non-positive ID and a blank stored key each produce their own text.
    ''' </summary>
    Private Function GetOnlineApiKeyMissingMessage(VenueID As Integer) As String
        If VenueID <= 0 Then Return "No current venue is selected."
        If Not String.IsNullOrWhiteSpace(DatabaseHelper.GetVenueOnlineRequestPrivateApiKey(VenueID).Trim()) Then Return ""

        Return "This venue does not have a private venue API key stored locally. Reactivate or repair online requests for this venue before using private online actions."
    End Function

    ''' <summary>
    ''' Places a bold caption in column 0 of the given row. The right padding keeps the text off the
    ''' input column.
    ''' </summary>
    Private Sub AddOnlineRequestsSettingsLabel(HostLayout As TableLayoutPanel, LabelText As String, RowNumber As Integer)
        Dim lbl As New Label() With {
        .Dock = DockStyle.Fill,
        .AutoSize = False,
        .Text = LabelText,
        .TextAlign = ContentAlignment.MiddleLeft,
        .Padding = New Padding(0, 0, 8, 0),
        .Font = New Font("Arial Narrow", 12.5F, FontStyle.Bold)
    }

        HostLayout.Controls.Add(lbl, 0, RowNumber)
    End Sub

    ''' <summary>
    ''' Passes Nothing for all three arguments, leaving every choice to
    ''' FindLocalMatchForSelectedOnlineRequest and the current selection.
    ''' </summary>
    Private Sub cmdOnlineRequestsAddToQueue_Click(sender As Object, e As EventArgs)
        FindLocalMatchForSelectedOnlineRequest(Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The local ignore is written first, then the server status is queued, then the list is
    ''' refreshed. An exception at any step skips the rest and is shown in an error dialog.
    ''' </summary>
    Private Sub cmdOnlineRequestsIgnore_Click(sender As Object, e As EventArgs)
        Dim selected As DatabaseHelper.OnlineRequestSummary = GetSelectedOnlineRequest()

        If selected Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Request Selected", "Select an online request before ignoring it.", "OK")
            Return
        End If

        If frmKaraPlayerDialog.ShowConfirmation(Me,
        "Ignore Online Request",
        "Ignore this online request?" & Environment.NewLine & Environment.NewLine &
        "Singer: " & selected.SingerName & Environment.NewLine &
        "Song: " & selected.SongForPresenter & Environment.NewLine & Environment.NewLine &
        "This will hide it from the local new-requests list and clear it from the singer's phone status page.",
        "Ignore Request",
        "Keep Request",
        KaraPlayerDialogIcon.Question) = False Then
            Return
        End If

        Try
            DatabaseHelper.MarkLocalOnlineRequestIgnored(selected.LocalOnlineRequestID)

            ' A RemoteRequestID of 0 or less means the request has no server-side record, so only
            ' the local row is changed.
            If selected.RemoteRequestID > 0 Then
                QueueOnlineRequestServerStatusUpdate(selected.RemoteRequestID, "Ignored", False)
            End If

            RefreshOnlineRequestsTab(True)
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Ignore Request Error",
                  "KaraPlayer could not ignore the selected online request." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Blocking is keyed on the requester token, so a request without one cannot be blocked. The
    ''' presenter is pointed to Ignore for that single request instead.
    ''' </summary>
    Private Sub cmdOnlineRequestsBlockRequester_Click(sender As Object, e As EventArgs)
        Dim selected As DatabaseHelper.OnlineRequestSummary = GetSelectedOnlineRequest()

        If selected Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Request Selected", "Select an online request before blocking its requester.", "OK")
            Return
        End If

        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Venue Selected", "Start or resume a show before blocking an online requester.", "OK")
            Return
        End If

        If String.IsNullOrWhiteSpace(selected.RequesterToken) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Requester Token Missing",
                    "This online request does not include a requester token, so KaraPlayer cannot safely block the requester." & Environment.NewLine & Environment.NewLine &
                    "Use Ignore Request for this individual request.", "OK")
            Return
        End If

        ' Only the last 8 characters of the token are shown. Math.Max keeps short tokens valid: a
        ' 5-character token gives Substring(0), the whole token.
        If Not frmKaraPlayerDialog.ShowConfirmation(Me,
            "Block Online Requester",
            "Block this requester for the current venue?" & Environment.NewLine & Environment.NewLine &
            "Singer shown: " & selected.SingerName & Environment.NewLine &
            "Song: " & selected.SongForPresenter & Environment.NewLine &
            "Requester token: ..." & selected.RequesterToken.Substring(Math.Max(0, selected.RequesterToken.Length - 8)) & Environment.NewLine & Environment.NewLine &
            "Future requests from the same phone/browser token will be hidden for this venue only.",
            "Block Requester",
            "Cancel",
            KaraPlayerDialogIcon.Warning).Equals(True) Then

            Return
        End If

        Try
            ' The server is updated before the local database. If that call throws, the local
            ' block is never written. The Boolean result is not checked, because failures surface
            ' as exceptions. The singer name is sent as both the display name and the singer name.
            UpdateOnlineRequesterBlockOnServerBlocking(selected.RequesterToken, True, selected.SingerName, selected.SingerName, selected.Artist, selected.Title, selected.RemoteRequestID)

            ' Returns how many current requests were hidden by the block; the count is shown in
            ' the status label below.
            Dim hiddenCount As Integer = DatabaseHelper.BlockOnlineRequesterForVenue(CurrentVenueID, selected.RequesterToken,
                                                                                    selected.SingerName, selected.SingerName,
                                                                                    selected.Artist, selected.Title,
                                                                                    selected.RemoteRequestID, CurrentShowID)

            ' Besides blocking future requests, the selected request itself is reported to the
            ' server as Ignored.
            If selected.RemoteRequestID > 0 Then
                QueueOnlineRequestServerStatusUpdate(selected.RemoteRequestID, "Ignored", False)
            End If

            RefreshOnlineRequestsTab(True)

            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = "Blocked requester for this venue. " & hiddenCount.ToString() & " current request(s) were hidden."
            End If
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Block Requester Error",
                  "KaraPlayer could not block this online requester." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the block flow. The server call uses the display name and last request details saved
    ''' with the block record, and then the local block is lifted.
    ''' </summary>
    Private Sub cmdOnlineRequestsUnblockRequester_Click(sender As Object, e As EventArgs)
        Dim selected As DatabaseHelper.OnlineBlockedRequesterSummary = GetSelectedBlockedOnlineRequester()

        If selected Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Blocked Requester Selected", "Select a blocked requester before unblocking.", "OK")
            Return
        End If

        If CurrentVenueID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Venue Selected", "Start or resume a show before unblocking an online requester.", "OK")
            Return
        End If

        If Not frmKaraPlayerDialog.ShowConfirmation(Me,
            "Unblock Online Requester",
            "Unblock this requester for the current venue?" & Environment.NewLine & Environment.NewLine &
            "Requester: " & selected.DisplayName & Environment.NewLine &
            "Token: " & selected.RequesterTokenForPresenter,
            "Unblock",
            "Cancel",
            KaraPlayerDialogIcon.Question) Then

            Return
        End If

        Try
            ' As with blocking, the server goes first. If it throws, the local block stays in
            ' place and no requests are restored.
            UpdateOnlineRequesterBlockOnServerBlocking(selected.RequesterToken, False, selected.DisplayName, selected.LastSingerName, selected.LastArtist, selected.LastTitle, selected.LastRemoteRequestID)

            Dim restoredCount As Integer = DatabaseHelper.UnblockOnlineRequesterForVenue(CurrentVenueID, selected.RequesterToken, CurrentShowID)

            RefreshOnlineRequestsTab(True)

            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = "Requester unblocked for this venue. " & restoredCount.ToString() & " current request(s) were restored."
            End If
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Unblock Requester Error",
                  "KaraPlayer could not unblock this online requester." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Takes one of two paths. When CommercialOnlineV4IsActivated is true,
    ''' SetOnlineRequesterBlockedAsync runs on a thread-pool thread via Task.Run and the caller
    ''' blocks for its result. Otherwise it sends one GET with a 20-second timeout. That second path
    ''' returns True or throws and never returns False.
    ''' </summary>
    Private Function UpdateOnlineRequesterBlockOnServerBlocking(RequesterToken As String, Blocked As Boolean, DisplayName As String,
                                                    SingerName As String, Artist As String, Title As String,
                                                    RemoteRequestID As Integer) As Boolean

        If CommercialOnlineV4IsActivated() Then
            Return Task.Run(Function() SetOnlineRequesterBlockedAsync(RequesterToken, Blocked, DisplayName, SingerName, Artist, Title, RemoteRequestID)).GetAwaiter().GetResult()
        End If
        Dim apiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        Dim apiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID).Trim()
        Dim venueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()

        ' Missing settings fail before any network call, and the caller's Catch shows the message.
        If String.IsNullOrWhiteSpace(apiBaseUrl) OrElse String.IsNullOrWhiteSpace(apiKey) OrElse String.IsNullOrWhiteSpace(venueCode) Then
            Throw New InvalidOperationException("The online request API settings are incomplete for this venue.")
        End If

        Dim requestUrl As String = BuildOnlineRequesterBlockUpdateUrl(apiBaseUrl, apiKey, venueCode, RequesterToken, Blocked, DisplayName, SingerName, Artist, Title, RemoteRequestID)

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(20)

            ' GetAwaiter().GetResult() blocks the calling thread until the reply arrives. The body
            ' is read before the status check so it can be included in the HTTP error text.
            Using response As HttpResponseMessage = client.GetAsync(requestUrl).ConfigureAwait(False).GetAwaiter().GetResult()
                Dim body As String = response.Content.ReadAsStringAsync().ConfigureAwait(False).GetAwaiter().GetResult()

                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("The requester block API returned HTTP " & CInt(response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & body)
                End If

                ' The body must parse as JSON with a boolean "success" property. Invalid JSON, a
                ' missing property or a non-boolean value all end in an exception.
                Using doc As JsonDocument = JsonDocument.Parse(body)
                    Dim root As JsonElement = doc.RootElement
                    Dim successValue As JsonElement

                    If Not root.TryGetProperty("success", successValue) Then
                        Throw New InvalidOperationException("The requester block API response did not include a success value.")
                    End If

                    If Not successValue.GetBoolean() Then
                        ' A server-supplied "message" becomes the exception text; otherwise a
                        ' generic message is used.
                        Dim message As String = GetJsonString(root, "message")
                        If String.IsNullOrWhiteSpace(message) Then message = "The requester block API returned an error."
                        Throw New InvalidOperationException(message)
                    End If
                End Using
            End Using
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Every text value is trimmed (Nothing becomes "") and URL-escaped, and the venue code is
    ''' uppercased, so " ab12 " is sent as "AB12". Blocked is sent as 1 or 0. A negative request ID
    ''' is clamped to 0 and formatted with the invariant culture. The key is appended last.
    ''' </summary>
    Private Function BuildOnlineRequesterBlockUpdateUrl(ApiBaseUrl As String, ApiKey As String,
                                                    VenueCode As String, RequesterToken As String,
                                                    Blocked As Boolean, DisplayName As String,
                                                    SingerName As String, Artist As String,
                                                    Title As String, RemoteRequestID As Integer) As String

        Dim baseUrl As String = If(ApiBaseUrl, "").Trim()
        If baseUrl.EndsWith("/") Then baseUrl = baseUrl.Substring(0, baseUrl.Length - 1)

        Return baseUrl &
           "/update_requester_block.php" &
           "?venue_code=" & Uri.EscapeDataString(If(VenueCode, "").Trim().ToUpperInvariant()) &
           "&requester_token=" & Uri.EscapeDataString(If(RequesterToken, "").Trim()) &
           "&blocked=" & If(Blocked, "1", "0") &
           "&display_name=" & Uri.EscapeDataString(If(DisplayName, "").Trim()) &
           "&singer_name=" & Uri.EscapeDataString(If(SingerName, "").Trim()) &
           "&artist=" & Uri.EscapeDataString(If(Artist, "").Trim()) &
           "&title=" & Uri.EscapeDataString(If(Title, "").Trim()) &
           "&remote_request_id=" & Uri.EscapeDataString(Math.Max(0, RemoteRequestID).ToString(System.Globalization.CultureInfo.InvariantCulture)) &
           "&key=" & Uri.EscapeDataString(If(ApiKey, "").Trim())
    End Function
    ''' <summary>
    ''' Passes a queue entry's new status to the server for its linked online request. The track ID
    ''' comes from the displayed queue row, or is 0 if the entry is not displayed; both values are
    ''' used for the lookup. Nothing is sent for a non-positive ID, a blank status, no linked
    ''' request, or a request with no remote ID.
    ''' </summary>
    Private Sub UpdateLinkedOnlineRequestPhoneStatusForQueueEntry(QueueEntryID As Integer, RequestStatus As String)
        If QueueEntryID <= 0 Then Return

        Dim status As String = If(RequestStatus, "").Trim()
        If String.IsNullOrWhiteSpace(status) Then Return

        Dim queueRow As DatabaseHelper.QueueEntrySummary = GetDisplayedQueueEntryByID(QueueEntryID)
        Dim trackID As Integer = If(queueRow Is Nothing, 0, queueRow.TrackID)

        Dim onlineRequest As DatabaseHelper.OnlineRequestSummary =
        DatabaseHelper.GetOnlineRequestForQueueEntry(QueueEntryID, trackID)

        If onlineRequest IsNot Nothing AndAlso onlineRequest.RemoteRequestID > 0 Then
            QueueOnlineRequestServerStatusUpdate(onlineRequest.RemoteRequestID, status, False)
        End If
    End Sub
    ''' <summary>
    ''' RequestCount is compared with OnlineRequestsTabFlashAcknowledgedCount. A count of zero or
    ''' less stops the flash and resets the acknowledged count to 0, so the next arrival flashes
    ''' again. Viewing the tab raises the acknowledged count to at least RequestCount. Away from the
    ''' tab, flashing starts only when the count exceeds it. For example, with 3 acknowledged, a
    ''' count of 3 changes nothing and a count of 4 starts flashing.
    ''' </summary>
    Private Sub StartOnlineRequestsTabFlash(RequestCount As Integer)

        If RequestCount <= 0 Then
            StopOnlineRequestsTabFlash()

            OnlineRequestsTabFlashAcknowledgedCount = 0

            Return

        End If
        Dim parentTabControl As TabControl = Nothing

        If tabOnlineRequests IsNot Nothing Then

            parentTabControl = TryCast(tabOnlineRequests.Parent, TabControl)

        End If

        If parentTabControl IsNot Nothing AndAlso parentTabControl.SelectedTab Is tabOnlineRequests Then

            OnlineRequestsTabFlashAcknowledgedCount = Math.Max(OnlineRequestsTabFlashAcknowledgedCount, RequestCount)

            StopOnlineRequestsTabFlash()

            Return

        End If
        ' New request logic:
        '
        ' If new requests arrive while the tab is not selected, start or resume flashing.
        ' If the presenter clicks the Online Requests tab, the selected-tab path above
        ' clears the flash.
        ' If more requests arrive while away, increasing RequestCount resumes flashing.

        If RequestCount > OnlineRequestsTabFlashAcknowledgedCount Then
            OnlineRequestsTabFlashActive = True
            ' The phase is toggled at once so the header changes look immediately instead of
            ' waiting for the first tick.
            OnlineRequestsTabFlashPhase = Not OnlineRequestsTabFlashPhase

            If tmrOnlineRequestsTabFlash IsNot Nothing Then
                ' The interval is reapplied on every start from the configured interval field.
                tmrOnlineRequestsTabFlash.Interval = OnlineRequestsTabFlashIntervalMilliseconds
                tmrOnlineRequestsTabFlash.Enabled = True
            End If

            If parentTabControl IsNot Nothing Then

                InvalidateOnlineRequestsTabHeader()

            End If

        End If

    End Sub
    ''' <summary>
    ''' Repaints only the Online Requests tab header rather than the whole TabControl. It returns
    ''' early if the tab is missing, has no TabControl parent, or is not among its pages. The
    ''' rectangle is widened by 2 px on each side to cover the header border, and False leaves child
    ''' controls alone.
    ''' </summary>
    Private Sub InvalidateOnlineRequestsTabHeader()
        If tabOnlineRequests Is Nothing Then Return

        Dim tc As TabControl = TryCast(tabOnlineRequests.Parent, TabControl)
        If tc Is Nothing Then Return

        Dim index As Integer = tc.TabPages.IndexOf(tabOnlineRequests)
        If index < 0 Then Return

        Dim headerRect As Rectangle = tc.GetTabRect(index)

        headerRect.Inflate(2, 2)
        tc.Invalidate(headerRect, False)
    End Sub
    ''' <summary>
    ''' Clears the active flag and resets the phase to False so the final repaint shows the header
    ''' in its normal state. The timer is also disabled.
    ''' </summary>
    Private Sub StopOnlineRequestsTabFlash()

        OnlineRequestsTabFlashActive = False

        OnlineRequestsTabFlashPhase = False

        If tmrOnlineRequestsTabFlash IsNot Nothing Then

            tmrOnlineRequestsTabFlash.Enabled = False

        End If

        If tabOnlineRequests IsNot Nothing AndAlso tabOnlineRequests.Parent IsNot Nothing Then

            InvalidateOnlineRequestsTabHeader()

        End If

    End Sub

    ''' <summary>
    ''' If the active flag was cleared elsewhere, the timer switches itself off. Otherwise each tick
    ''' flips the phase and repaints the header, so the phase alternates once per interval.
    ''' </summary>
    Private Sub tmrOnlineRequestsTabFlash_Tick(sender As Object, e As EventArgs) Handles tmrOnlineRequestsTabFlash.Tick
        If Not OnlineRequestsTabFlashActive Then
            If tmrOnlineRequestsTabFlash IsNot Nothing Then tmrOnlineRequestsTabFlash.Enabled = False
            Return
        End If

        OnlineRequestsTabFlashPhase = Not OnlineRequestsTabFlashPhase

        If tabOnlineRequests IsNot Nothing AndAlso tabOnlineRequests.Parent IsNot Nothing Then
            InvalidateOnlineRequestsTabHeader()
        End If
    End Sub
    ''' <summary>
    ''' Tells the server that every phone-visible request from the closed show is Removed, then
    ''' marks them locally. Errors are swallowed, so closing a show never fails here. With no
    ''' requests, no current venue or incomplete API settings, it returns before the local marking
    ''' as well.
    ''' </summary>
    Private Sub RemoveAllOnlineRequestPhoneStatusesForClosedShow(ShowID As Integer)
        If ShowID <= 0 Then Return

        Dim requests As List(Of DatabaseHelper.OnlineRequestSummary) = DatabaseHelper.GetOnlineRequestsToClearFromPhonesForClosedShow(ShowID)
        If requests Is Nothing OrElse requests.Count = 0 Then Return

        If CurrentVenueID <= 0 Then Return

        Dim apiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        Dim apiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(CurrentVenueID).Trim()
        Dim venueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()

        If String.IsNullOrWhiteSpace(apiBaseUrl) OrElse
           String.IsNullOrWhiteSpace(apiKey) OrElse
           String.IsNullOrWhiteSpace(venueCode) Then
            Return
        End If

        For Each onlineRequest As DatabaseHelper.OnlineRequestSummary In requests
            If onlineRequest Is Nothing Then Continue For
            ' Requests without a remote ID were never sent to the server, so there is no status to
            ' clear.
            If onlineRequest.RemoteRequestID <= 0 Then Continue For

            ' A failure for one request is ignored so the remaining requests are still processed.
            Try
                UpdateOnlineRequestStatusOnServerBlocking(
                apiBaseUrl,
                apiKey,
                venueCode,
                onlineRequest.RemoteRequestID,
                "Removed"
            )
            Catch ex As Exception
            End Try
        Next

        ' Runs after the loop whatever the server outcomes were, so local rows are marked Removed
        ' even if some server updates failed.
        Try
            DatabaseHelper.MarkOnlineRequestsRemovedForClosedShow(ShowID)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for a non-positive remote ID without any network call. Otherwise it follows
    ''' the same GET, HTTP-status and JSON "success" checks as the block update, and either returns
    ''' True or throws.
    ''' </summary>
    Private Function UpdateOnlineRequestStatusOnServerBlocking(ApiBaseUrl As String, ApiKey As String,
                                                   VenueCode As String, RemoteRequestID As Integer,
                                                   RequestStatus As String) As Boolean

        If RemoteRequestID <= 0 Then Return False

        Dim requestUrl As String = BuildOnlineRequestStatusUpdateUrl(ApiBaseUrl, ApiKey, VenueCode, RemoteRequestID, RequestStatus, False)

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(20)

            Using response As HttpResponseMessage = client.GetAsync(requestUrl).ConfigureAwait(False).GetAwaiter().GetResult()
                Dim body As String = response.Content.ReadAsStringAsync().ConfigureAwait(False).GetAwaiter().GetResult()

                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("The online request status API returned HTTP " & CInt(response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & body)
                End If

                Using doc As JsonDocument = JsonDocument.Parse(body)
                    Dim root As JsonElement = doc.RootElement

                    Dim successValue As JsonElement
                    If Not root.TryGetProperty("success", successValue) Then
                        Throw New InvalidOperationException("The request status API response did not include a success value.")
                    End If

                    If Not successValue.GetBoolean() Then
                        Dim message As String = GetJsonString(root, "message")
                        If String.IsNullOrWhiteSpace(message) Then message = "The request status API returned an error."
                        Throw New InvalidOperationException(message)
                    End If
                End Using
            End Using
        End Using

        Return True
    End Function
    ''' <summary>
    ''' Uses the same single-trailing-slash trim and escaped key as the other URL builders.
    ''' </summary>
    Private Function BuildOnlineVenueStatusUrl(ApiBaseUrl As String, ApiKey As String) As String
        Dim baseUrl As String = If(ApiBaseUrl, "").Trim()
        If baseUrl.EndsWith("/") Then baseUrl = baseUrl.Substring(0, baseUrl.Length - 1)
        Return baseUrl & "/set_venue_online_status.php?key=" & Uri.EscapeDataString(If(ApiKey, "").Trim())
    End Function

End Class

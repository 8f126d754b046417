' Handles two songbook actions on the presenter form: assigning an online songbook to a venue, and
' deleting a named online songbook from the website. Each click handler runs in the same order. It
' checks the selection and settings, asks the user to confirm, disables its button, awaits the
' website call, updates local assignment state and reports the result in a dialog. Assignment goes
' through AssignVenueSongbookToWebsiteAsync, which uses the commercial session route when it is
' active and otherwise posts JSON to the assign endpoint. Both handlers share the
' CurrentSongbookAssigned* fields and the per-venue assignment cache.
Imports System.Data.Common
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports NAudio.CoreAudioApi
Imports SoundTouch

Partial Public Class frmPresenter

    ''' <summary>
    ''' Async Sub event handler. The guards run in a fixed order: account action, venue selection,
    ''' songbook selection, online activation, API URL, then API key. Only exceptions from the code
    ''' inside the Try reach the error dialog.
    ''' </summary>
    Private Async Sub cmdSongbookAssignSelectedToVenue_Click(sender As Object, e As EventArgs)

        ' When HandleCommercialOnlineV4AccountAction returns True, the click counts as handled and
        ' nothing below runs.
        If HandleCommercialOnlineV4AccountAction() Then Exit Sub

        Dim Venue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
        Dim Summary As OnlineSongbookSummary = Nothing

        ' A missing combo box leaves Summary as Nothing, which falls through to the "select an
        ' online songbook" warning.
        If cboSongbookOnlineSongbooks IsNot Nothing Then
            Summary = TryCast(cboSongbookOnlineSongbooks.SelectedItem, OnlineSongbookSummary)
        End If

        If Venue Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "Assign Songbook", "Select a venue first.", "OK")
            Exit Sub
        End If

        If Summary Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "Assign Songbook", "Select an online songbook first.", "OK")
            Exit Sub
        End If

        ' The code is normalised to trimmed upper case here, so the confirmation, success and
        ' error dialogs all show the same form that the request sends.
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(Venue.VenueID).Trim.ToUpperInvariant
        If Not VenueOnlineRequestsAreActive(Venue.VenueID) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Assign Songbook", "The selected venue is not active online." & Environment.NewLine & Environment.NewLine & "Venue: " & Venue.VenueName & Environment.NewLine & Environment.NewLine & GetVenueOnlineRequestInactiveReason(Venue.VenueID) & Environment.NewLine & Environment.NewLine & "Activate online requests for this venue before assigning a public songbook.", "OK")
            Exit Sub
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl.Trim
        Dim ApiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(Venue.VenueID)
        ' With a commercial session, the key becomes a placeholder and the missing-key message is
        ' cleared, so the check below passes. Real authorisation then happens inside the
        ' commercial route of AssignVenueSongbookToWebsiteAsync.
        Dim UsingCommercialSession As Boolean = CommercialOnlineV4IsActivated()
        If UsingCommercialSession Then ApiKey = "commercial-session"
        Dim ApiKeyMissingMessage As String = GetOnlineApiKeyMissingMessage(Venue.VenueID)
        If UsingCommercialSession Then ApiKeyMissingMessage = ""

        ' The URL is required here even in commercial mode, unlike the delete handler, which
        ' checks it only when no commercial session is active.
        If String.IsNullOrWhiteSpace(ApiBaseUrl) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Assign Songbook", "The online request API base URL is missing.", "OK")
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(ApiKey) OrElse Not String.IsNullOrWhiteSpace(ApiKeyMissingMessage) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Assign Songbook", "The venue API key is missing." & Environment.NewLine & Environment.NewLine & If(String.IsNullOrWhiteSpace(ApiKeyMissingMessage), "", ApiKeyMissingMessage), "OK")
            Exit Sub
        End If

        ' Used only as wording for the dialogs and status label. The choice is the session if
        ' active, else the private key if the venue has one, else the legacy key.
        Dim ApiKeySource As String = If(UsingCommercialSession,
                                        "KaraPlayer Online secure session",
                                        If(DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(Venue.VenueID), "private venue API key", "temporary legacy API key"))

        ' Cancelling exits before any control is disabled or any request is made.
        If Not frmKaraPlayerDialog.ShowConfirmation(
            Me,
            "Assign Songbook To Venue",
            "This will change the public online songbook used by this venue." & Environment.NewLine & Environment.NewLine &
            "Authorisation: " & ApiKeySource & Environment.NewLine & Environment.NewLine &
            "Venue: " & Venue.VenueName & Environment.NewLine &
            "Venue code: " & VenueCode & Environment.NewLine &
            "Songbook: " & Summary.DisplayText & Environment.NewLine & Environment.NewLine &
            "Continue?",
            "Assign",
            "Cancel",
            KaraPlayerDialogIcon.Warning) Then
            Exit Sub
        End If

        ' These are declared outside the Try so the Catch can print them. They stay empty if the
        ' failure happens before they are fetched.
        Dim AppInstanceGuid As String = ""
        Dim LocalVenueGuid As String = ""

        Try
            ' Disabled so the button cannot be clicked again while the request is awaited.
            If cmdSongbookAssignSelectedToVenue IsNot Nothing Then cmdSongbookAssignSelectedToVenue.Enabled = False
            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Assigning songbook to venue using " & ApiKeySource & "."

            ' Fetched inside the Try, so a database failure here is reported through the same
            ' error dialog as a failed request.
            AppInstanceGuid = DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid()
            LocalVenueGuid = DatabaseHelper.GetOrCreateVenueOnlineRequestGuid(Venue.VenueID)

            Await AssignVenueSongbookToWebsiteAsync(
                ApiBaseUrl,
                ApiKey,
                VenueCode,
                Summary.SongbookID,
                AppInstanceGuid,
                LocalVenueGuid)

            ' Local state changes only after the await returns without throwing, so a failed
            ' request leaves the previous assignment shown. The fields and cache are set before
            ' UpdateSongbookAssignmentDisplay runs.
            CurrentSongbookAssignedSongbookID = Summary.SongbookID
            CurrentSongbookAssignedSongbookName = Summary.SongbookName
            CurrentSongbookAssignedSongbookCount = Summary.SongCount
            CacheVenueSongbookAssignment(Venue.VenueID, Summary.SongbookID)
            UpdateSongbookAssignmentDisplay()

            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Songbook assigned to venue using " & ApiKeySource & "."

            frmKaraPlayerDialog.ShowInformation(
                Me,
                "Assign Songbook",
                "Songbook assigned successfully." & Environment.NewLine & Environment.NewLine &
                "Authorisation used: " & ApiKeySource & Environment.NewLine & Environment.NewLine &
                "Venue: " & Venue.VenueName & Environment.NewLine &
                "Venue code: " & VenueCode & Environment.NewLine &
                "Songbook: " & Summary.DisplayText,
                "OK")

        Catch ex As Exception
            ' Catches every exception. The detail falls back to ex.ToString when the message is
            ' blank.
            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Songbook assignment failed."

            frmKaraPlayerDialog.ShowError(
                Me,
                "Assign Songbook Error",
                "KaraPlayer could not assign the selected songbook to the venue." & Environment.NewLine & Environment.NewLine &
                "Technical detail:" & Environment.NewLine &
                If(String.IsNullOrWhiteSpace(ex.Message), ex.ToString, ex.Message) & Environment.NewLine & Environment.NewLine &
                "Venue: " & Venue.VenueName & Environment.NewLine &
                "Venue code: " & VenueCode & Environment.NewLine &
                "Songbook ID: " & Summary.SongbookID.ToString & Environment.NewLine &
                "API URL:" & Environment.NewLine &
                ApiBaseUrl & Environment.NewLine & Environment.NewLine &
                "App instance GUID:" & Environment.NewLine &
                AppInstanceGuid & Environment.NewLine & Environment.NewLine &
                "Local venue GUID:" & Environment.NewLine &
                LocalVenueGuid,
                "OK")

        Finally
            ' Runs after both success and failure, so the venue display is refreshed either way.
            UpdateSongbookVenueDisplay()
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a blank venue code or a songbook ID of zero or less by throwing; the caller's Catch
    ''' shows these. All other exceptions also propagate to the caller.
    ''' </summary>
    Private Async Function AssignVenueSongbookToWebsiteAsync(ApiBaseUrl As String, ApiKey As String, VenueCode As String, SongbookID As Integer, AppInstanceGuid As String, LocalVenueGuid As String) As Task

        If String.IsNullOrWhiteSpace(VenueCode) Then Throw New InvalidOperationException("The venue code is missing.")
        If SongbookID <= 0 Then Throw New InvalidOperationException("The selected songbook is missing.")

        ' The commercial route reads the venue again from the current selection rather than from
        ' the parameters. ApiBaseUrl, ApiKey and the GUIDs are not used on this route.
        If CommercialOnlineV4IsActivated() Then
            Dim SelectedVenue = GetSelectedSongbookVenue()
            If SelectedVenue Is Nothing Then Throw New InvalidOperationException("Select a venue before assigning a songbook.")
            Await AssignCommercialOnlineV4SongbookAsync(SelectedVenue.VenueID, SelectedVenue.VenueName, SongbookID)
            Exit Function
        End If

        ' The Nothing guard is defensive: a blank code was already rejected above, so this only
        ' trims and uppercases.
        Dim SafeVenueCode As String = If(VenueCode, "").Trim.ToUpperInvariant
        Dim Endpoint As String = BuildAssignVenueSongbookUrl(ApiBaseUrl, ApiKey)

        ' A new HttpClient is created per call and disposed by Using. If the 30-second timeout is
        ' exceeded, the request throws and the exception reaches the caller.
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromSeconds(30)

            ' Serialised with the property names exactly as written, e.g.
            ' {"venue_code":"ABC1","app_instance_guid":"…","local_venue_guid":"…","songbook_id":12}.
            Dim Payload = New With {
                .venue_code = SafeVenueCode,
                .app_instance_guid = AppInstanceGuid,
                .local_venue_guid = LocalVenueGuid,
                .songbook_id = SongbookID
            }

            Dim JsonText As String = JsonSerializer.Serialize(Payload)

            Using Content As New StringContent(JsonText, Encoding.UTF8, "application/json")
                Using Response As HttpResponseMessage = Await Client.PostAsync(Endpoint, Content)
                    ' The body is read before the status check so a non-success message can
                    ' include the server's response text.
                    Dim ResponseText As String = Await Response.Content.ReadAsStringAsync

                    If Not Response.IsSuccessStatusCode Then
                        Throw New InvalidOperationException("The venue songbook assignment API returned HTTP " & CType(Response.StatusCode, Integer).ToString & "." & Environment.NewLine & Environment.NewLine & ResponseText)
                    End If

                    ' Even on a success status, the body is handed to
                    ' ReadAssignVenueSongbookApiResponse. Anything it throws reaches the caller's
                    ' Catch.
                    ReadAssignVenueSongbookApiResponse(ResponseText)

                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Deletes a named online songbook. The venue is only needed for authorisation and the cache
    ''' reset, and it may come from the current venue when none is selected.
    ''' </summary>
    Private Async Sub cmdSongbookDeleteSelectedSongbook_Click(sender As Object, e As EventArgs)

        If HandleCommercialOnlineV4AccountAction() Then Exit Sub

        Dim Summary As OnlineSongbookSummary = GetSelectedDeleteOnlineSongbook()

        ' A songbook ID of zero or less is not treated as a named online songbook.
        If Summary Is Nothing OrElse Summary.SongbookID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "Delete Online Songbook", "Select a named online songbook to delete.", "OK")
            Exit Sub
        End If

        ' The Master Songbook is protected by its flag or by its trimmed, case-insensitive name,
        ' so " master songbook " is blocked too.
        If Summary.IsMaster OrElse String.Equals(If(Summary.SongbookName, "").Trim, "Master Songbook", StringComparison.OrdinalIgnoreCase) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Delete Online Songbook", "The Master Songbook cannot be deleted." & Environment.NewLine & Environment.NewLine & "Upload a new Master Songbook to replace it.", "OK")
            Exit Sub
        End If

        Dim Venue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
        Dim VenueID As Integer = 0
        Dim VenueCode As String = ""
        Dim VenueName As String = ""

        ' Resolution order is the selected venue first, then CurrentVenueID with CurrentVenueName.
        ' If neither applies, VenueID stays 0 and the check below stops the delete.
        If Venue IsNot Nothing Then
            VenueID = Venue.VenueID
            VenueName = If(Venue.VenueName, "").Trim
            VenueCode = DatabaseHelper.GetVenueOnlineRequestCode(Venue.VenueID).Trim.ToUpperInvariant
        ElseIf CurrentVenueID > 0 Then
            VenueID = CurrentVenueID
            VenueName = If(CurrentVenueName, "").Trim
            VenueCode = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim.ToUpperInvariant
        End If

        Dim UsingCommercialSession As Boolean = CommercialOnlineV4IsActivated()

        ' Either a missing ID or a blank name stops the delete, even when a venue ID was found.
        If VenueID <= 0 OrElse String.IsNullOrWhiteSpace(VenueName) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Delete Online Songbook", "Select a venue before deleting an online songbook.", "OK")
            Exit Sub
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl.Trim
        ' Same placeholder substitution as in the assign handler: the session supplies
        ' authorisation instead of a stored key.
        Dim ApiKey As String = If(UsingCommercialSession, "commercial-session", GetVenuePrivateApiKeyOrLegacyFallback(VenueID))
        Dim ApiKeyMissingMessage As String = If(UsingCommercialSession, "", GetOnlineApiKeyMissingMessage(VenueID))

        ' In commercial mode the URL and key checks are skipped entirely, so an empty base URL
        ' does not block the delete.
        If Not UsingCommercialSession Then
            If String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(ApiKey) OrElse Not String.IsNullOrWhiteSpace(ApiKeyMissingMessage) Then
                frmKaraPlayerDialog.ShowWarning(Me, "Delete Online Songbook", "The online request API base URL or venue API key is missing." & Environment.NewLine & Environment.NewLine & If(String.IsNullOrWhiteSpace(ApiKeyMissingMessage), "", ApiKeyMissingMessage), "OK")
                Exit Sub
            End If
        End If

        If Not frmKaraPlayerDialog.ShowConfirmation(
            Me,
            "Delete Online Songbook",
            "This will delete the selected named online songbook from the website." & Environment.NewLine & Environment.NewLine &
            "Songbook: " & Summary.DisplayText & Environment.NewLine & Environment.NewLine &
            "This cannot be undone from KaraPlayer." & Environment.NewLine & Environment.NewLine &
            "The Master Songbook will not be affected." & Environment.NewLine & Environment.NewLine &
            "Continue?",
            "Delete",
            "Cancel",
            KaraPlayerDialogIcon.Warning) Then
            Exit Sub
        End If

        ' The button is disabled before the request. The Finally step recomputes the delete
        ' controls' state afterwards.
        Try
            If cmdSongbookDeleteSelectedSongbook IsNot Nothing Then cmdSongbookDeleteSelectedSongbook.Enabled = False
            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Deleting online songbook."

            Await DeleteOnlineSongbookFromWebsiteAsync(
                ApiBaseUrl,
                ApiKey,
                VenueCode,
                VenueID,
                VenueName,
                Summary.SongbookID,
                Summary.SongbookName)

            ' Local assignment state is cleared only when the deleted songbook is the one
            ' currently assigned. The cache entry is reset for the venue resolved before the
            ' delete, including the CurrentVenueID fallback.
            If CurrentSongbookAssignedSongbookID = Summary.SongbookID Then
                CurrentSongbookAssignedSongbookID = 0
                CurrentSongbookAssignedSongbookName = ""
                CurrentSongbookAssignedSongbookCount = 0

                CacheVenueSongbookAssignment(VenueID, 0)
            End If

            ' The list reload is inside the same Try. If the reload fails, the error dialog
            ' appears even though the delete request itself completed.
            Await LoadOnlineSongbooksForSongbookTabAsync(False)

            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Online songbook deleted."

            frmKaraPlayerDialog.ShowInformation(
                Me,
                "Delete Online Songbook",
                "The online songbook has been deleted." & Environment.NewLine & Environment.NewLine &
                "Songbook: " & Summary.DisplayText,
                "OK")

        Catch ex As Exception
            ' Local assignment state is not touched on failure, because the reset above happens
            ' only after the delete call returns.
            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Online songbook delete failed."

            frmKaraPlayerDialog.ShowError(
                Me,
                "Delete Online Songbook Error",
                "KaraPlayer could not delete the selected online songbook." & Environment.NewLine & Environment.NewLine &
                "Technical detail:" & Environment.NewLine &
                If(String.IsNullOrWhiteSpace(ex.Message), ex.ToString, ex.Message) & Environment.NewLine & Environment.NewLine &
                "Songbook ID: " & Summary.SongbookID.ToString & Environment.NewLine &
                "Songbook: " & Summary.SongbookName,
                "OK")

        Finally
            ' Runs on both paths, so the delete controls reflect the current selection after the
            ' list may have changed.
            UpdateSongbookDeleteControlState()
        End Try
    End Sub

End Class

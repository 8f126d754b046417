' Deletes and lists online songbooks for the presenter form's songbook tab over two backends: a
' commercial V4 path that goes through a coordinator object, and a legacy path that talks to the
' online request API using a venue API key. The refresh button runs the loader. The loader picks
' the effective venue, then chooses a backend. It fills CurrentOnlineSongbooks, binds the songbook
' combo box, and refreshes the delete drop-down and the venue displays. Every early return and
' every catch in the loader clears the shared songbook list and the assigned songbook ID, name and
' count together. The delete method reports every failure by throwing InvalidOperationException,
' so the caller decides how to show it.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Deletes one songbook on the server. On the V4 path, ApiBaseUrl, ApiKey and VenueCode are not
    ''' used; the venue context comes from VenueID and VenueName instead.
    ''' </summary>
    Private Async Function DeleteOnlineSongbookFromWebsiteAsync(
        ByVal ApiBaseUrl As String,
        ByVal ApiKey As String,
        ByVal VenueCode As String,
        ByVal VenueID As Integer,
        ByVal VenueName As String,
        ByVal SongbookID As Integer,
        ByVal SongbookName As String
    ) As Task
        ' When V4 is active, the SongbookID check below is skipped and only the coordinator call
        ' runs.
        If CommercialOnlineV4IsActivated() Then
            Dim CommercialVenueCode As String = Await EnsureCommercialOnlineV4VenueContextForVenueAsync(VenueID, VenueName, Nothing, CancellationToken.None)

            ' The response is disposed by Using. A non-success status becomes an exception
            ' carrying the server's message, or the fallback text when the response provides none.
            Using DeleteResponse As CommercialOnlineV4Response = Await GetCommercialOnlineV4Coordinator().DeleteSongbookAsync(CommercialVenueCode, SongbookID, CancellationToken.None)
                If Not DeleteResponse.IsSuccessStatusCode Then
                    Throw New InvalidOperationException(DeleteResponse.GetMessage("KaraPlayer Online could not delete the songbook."))
                End If
            End Using

            ' This return stops the V4 path from falling through to the legacy HTTP post.
            Return
        End If

        If SongbookID <= 0 Then
            Throw New InvalidOperationException("The selected songbook ID is missing.")
        End If

        ' A null code becomes empty before trimming, so " ab12 " is sent as "AB12". This matches
        ' the uppercase codes the loader builds.
        Dim NormalizedVenueCode As String = If(VenueCode, "").Trim().ToUpperInvariant()
        ' The API key goes to the URL builder rather than into the JSON body. The body instead
        ' identifies this installation by its app instance GUID.
        Dim DeleteUrl As String = BuildDeleteOnlineSongbookUrl(ApiBaseUrl, ApiKey)

        ' Each call creates its own client with a 30-second timeout. If the timeout expires,
        ' HttpClient throws TaskCanceledException, which propagates to the caller.
        Using HttpClient As New HttpClient()
            HttpClient.Timeout = TimeSpan.FromSeconds(30)

            Dim PayloadJson As String = JsonSerializer.Serialize(New With {
                .venue_code = NormalizedVenueCode,
                .app_instance_guid = DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid(),
                .songbook_id = SongbookID,
                .songbook_name = If(SongbookName, "").Trim()
            })

            Using Content As New StringContent(PayloadJson, Encoding.UTF8, "application/json")
                Using ResponseMessage As HttpResponseMessage = Await HttpClient.PostAsync(DeleteUrl, Content)
                    ' The body is read before the status check so the error message can include
                    ' the server's text.
                    Dim ResponseBody As String = Await ResponseMessage.Content.ReadAsStringAsync()

                    If Not ResponseMessage.IsSuccessStatusCode Then
                        ' For example, a 404 reply produces "The delete songbook API returned HTTP
                        ' 404." followed by a blank line and the raw body.
                        Throw New InvalidOperationException("The delete songbook API returned HTTP " & CInt(ResponseMessage.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & ResponseBody)
                    End If

                    ' A 2xx status is not taken as success by itself: the body is still passed to
                    ' the response reader.
                    ReadDeleteOnlineSongbookApiResponse(ResponseBody)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' An Async Sub is used because this is an event handler. If the V4 account action is handled,
    ''' no load happens. Passing True makes failures show a dialog instead of only updating labels.
    ''' </summary>
    Private Async Sub cmdSongbookRefreshOnlineSongbooks_Click(sender As Object, e As EventArgs)
        If HandleCommercialOnlineV4AccountAction() Then Return
        Await LoadOnlineSongbooksForSongbookTabAsync(True)
    End Sub

    ''' <summary>
    ''' Reloads the tab's songbook list. The success flag is cleared first, so it stays False on
    ''' every branch except a completed fetch.
    ''' </summary>
    Private Async Function LoadOnlineSongbooksForSongbookTabAsync(Optional ByVal ShowWarningIfUnavailable As Boolean = False) As Task
        CurrentOnlineSongbooksLoadedSuccessfully = False

        ' When a V4 account action is still pending, the state and bindings are cleared quietly,
        ' without a dialog or status text.
        If CommercialOnlineV4AccountActionRequired() Then
            CurrentOnlineSongbooks.Clear()
            CurrentSongbookAssignedSongbookID = 0
            CurrentSongbookAssignedSongbookName = ""
            CurrentSongbookAssignedSongbookCount = 0

            If cboSongbookOnlineSongbooks IsNot Nothing Then cboSongbookOnlineSongbooks.DataSource = Nothing

            PopulateSongbookDeleteDropDown()
            UpdateSongbookVenueDisplay()

            Return
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl().Trim()
        ' The venue picked on the songbook tab takes priority. CurrentVenueID is used only when
        ' nothing is picked there. The venue code is trimmed and uppercased for the legacy API.
        Dim SelectedVenue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
        Dim EffectiveVenueID As Integer = 0
        Dim EffectiveVenueCode As String = ""

        If SelectedVenue IsNot Nothing Then
            EffectiveVenueID = SelectedVenue.VenueID
            EffectiveVenueCode = DatabaseHelper.GetVenueOnlineRequestCode(SelectedVenue.VenueID).Trim().ToUpperInvariant()
        ElseIf CurrentVenueID > 0 Then
            EffectiveVenueID = CurrentVenueID
            EffectiveVenueCode = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim().ToUpperInvariant()
        End If

        ' With no venue there is nothing to query. The list and assignment are cleared, and a
        ' warning is shown only for the user-initiated refresh.
        If EffectiveVenueID <= 0 Then
            CurrentOnlineSongbooks.Clear()
            CurrentSongbookAssignedSongbookID = 0
            CurrentSongbookAssignedSongbookName = ""
            CurrentSongbookAssignedSongbookCount = 0

            If cboSongbookOnlineSongbooks IsNot Nothing Then cboSongbookOnlineSongbooks.DataSource = Nothing

            PopulateSongbookDeleteDropDown()

            If lblSongbookSelectedOnlineSongbook IsNot Nothing Then lblSongbookSelectedOnlineSongbook.Text = "No online songbook selected."
            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "No venue selected. Create or select a venue before loading online songbooks."

            If txtSongbookAssignmentStatus IsNot Nothing Then
                txtSongbookAssignmentStatus.ForeColor = Color.DimGray
                txtSongbookAssignmentStatus.Text = "No venue selected."
            End If

            If ShowWarningIfUnavailable Then
                frmKaraPlayerDialog.ShowWarning(Me,
                    "Online Songbooks",
                    "Create or select a venue before loading online songbooks.",
                    "OK"
                )
            End If

            Return
        End If

        ' The V4 path needs only the venue ID and name. The base URL and venue code resolved above
        ' are not used.
        If CommercialOnlineV4IsActivated() Then
            Try
                ' The refresh button is disabled while the load runs, which blocks overlapping
                ' reloads. The Finally block re-enables it.
                If cmdSongbookRefreshOnlineSongbooks IsNot Nothing Then cmdSongbookRefreshOnlineSongbooks.Enabled = False
                If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Loading KaraPlayer Online songbooks."

                Dim VenueName As String = If(SelectedVenue IsNot Nothing, SelectedVenue.VenueName, CurrentVenueName)

                ' Unlike the legacy path, the assigned songbook fields are not cleared before this
                ' fetch. The selection match below uses whatever ID they hold once the fetch
                ' returns.
                CurrentOnlineSongbooks = Await FetchCommercialOnlineV4SongbooksAsync(EffectiveVenueID, VenueName)
                CurrentOnlineSongbooksLoadedSuccessfully = True

                ' The assignment is cached only after a successful fetch. Failures jump to the
                ' catch and leave the cache untouched.
                CacheVenueSongbookAssignment(EffectiveVenueID, CurrentSongbookAssignedSongbookID)

                If cboSongbookOnlineSongbooks IsNot Nothing Then
                    ' The data source is detached before the members are changed and the list is
                    ' rebound. This makes the combo re-read the list even when the same list
                    ' object is assigned again.
                    cboSongbookOnlineSongbooks.DataSource = Nothing
                    cboSongbookOnlineSongbooks.DisplayMember = "DisplayText"
                    cboSongbookOnlineSongbooks.ValueMember = "SongbookID"
                    cboSongbookOnlineSongbooks.DataSource = CurrentOnlineSongbooks

                    If CurrentOnlineSongbooks.Count > 0 Then
                        Dim SelectedIndex As Integer = 0

                        ' The first songbook whose ID equals the assigned ID is selected. If none
                        ' matches, the first entry (index 0) is selected. For example, with IDs 5,
                        ' 9 and 12 and an assigned ID of 9, index 1 is selected.
                        For SongbookIndex As Integer = 0 To CurrentOnlineSongbooks.Count - 1
                            If CurrentOnlineSongbooks(SongbookIndex).SongbookID = CurrentSongbookAssignedSongbookID Then
                                SelectedIndex = SongbookIndex
                                Exit For
                            End If
                        Next

                        cboSongbookOnlineSongbooks.SelectedIndex = SelectedIndex
                    End If
                End If

                PopulateSongbookDeleteDropDown()
                UpdateSongbookAssignmentDisplay()

                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = CurrentOnlineSongbooks.Count.ToString() & " KaraPlayer Online songbooks loaded securely."
                End If
            Catch Ex As Exception
                ' A failed V4 load clears the list and the assignment so the tab never shows
                ' songbooks from an earlier venue.
                CurrentOnlineSongbooks.Clear()
                CurrentSongbookAssignedSongbookID = 0
                CurrentSongbookAssignedSongbookName = ""
                CurrentSongbookAssignedSongbookCount = 0

                If cboSongbookOnlineSongbooks IsNot Nothing Then cboSongbookOnlineSongbooks.DataSource = Nothing

                PopulateSongbookDeleteDropDown()

                If txtSongbookAssignmentStatus IsNot Nothing Then
                    txtSongbookAssignmentStatus.ForeColor = Color.Firebrick
                    txtSongbookAssignmentStatus.Text = "KaraPlayer Online songbooks could not be loaded." & Environment.NewLine & Ex.Message
                End If

                If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "KaraPlayer Online songbooks could not be loaded."

                If ShowWarningIfUnavailable Then
                    frmKaraPlayerDialog.ShowError(Me,
                        "KaraPlayer Online Songbooks",
                        "KaraPlayer could not load the online songbook list." & Environment.NewLine & Environment.NewLine & Ex.Message,
                        "OK"
                    )
                End If
            Finally
                ' This runs on success and failure alike, so the button is never left disabled.
                If cmdSongbookRefreshOnlineSongbooks IsNot Nothing Then cmdSongbookRefreshOnlineSongbooks.Enabled = True
                UpdateSongbookVenueDisplay()
            End Try

            Return
        End If

        ' The key lookup may return a legacy fallback key when the venue has no private key.
        Dim ApiKey As String = GetVenuePrivateApiKeyOrLegacyFallback(EffectiveVenueID)
        Dim MissingApiKeyMessage As String = GetOnlineApiKeyMissingMessage(EffectiveVenueID)

        ' Any one of three conditions blocks the load: an empty base URL, an empty key, or a
        ' non-empty missing-key message (even when a key was found).
        If String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(ApiKey) OrElse Not String.IsNullOrWhiteSpace(MissingApiKeyMessage) Then
            CurrentOnlineSongbooks.Clear()
            CurrentSongbookAssignedSongbookID = 0
            CurrentSongbookAssignedSongbookName = ""
            CurrentSongbookAssignedSongbookCount = 0

            If cboSongbookOnlineSongbooks IsNot Nothing Then cboSongbookOnlineSongbooks.DataSource = Nothing

            PopulateSongbookDeleteDropDown()

            If lblSongbookSelectedOnlineSongbook IsNot Nothing Then lblSongbookSelectedOnlineSongbook.Text = "No online songbook selected."
            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Online songbooks are not available until this venue has active online request settings."

            If txtSongbookAssignmentStatus IsNot Nothing Then
                txtSongbookAssignmentStatus.ForeColor = Color.DimGray
                txtSongbookAssignmentStatus.Text = "Online songbooks are not available for this venue yet."
            End If

            If ShowWarningIfUnavailable Then
                frmKaraPlayerDialog.ShowWarning(Me,
                    "Online Songbooks",
                    "The online request API base URL or venue API key is missing." & Environment.NewLine & Environment.NewLine &
                    If(String.IsNullOrWhiteSpace(MissingApiKeyMessage), "", MissingApiKeyMessage),
                    "OK"
                )
            End If

            Return
        End If

        Try
            If cmdSongbookRefreshOnlineSongbooks IsNot Nothing Then cmdSongbookRefreshOnlineSongbooks.Enabled = False
            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Loading online songbooks."

            ' The assignment is cleared before the fetch. The value cached below is therefore the
            ' one that exists after the fetch returns.
            CurrentSongbookAssignedSongbookID = 0
            CurrentSongbookAssignedSongbookName = ""
            CurrentSongbookAssignedSongbookCount = 0

            Dim Songbooks As List(Of OnlineSongbookSummary) = Await FetchOnlineSongbooksFromApiAsync(ApiBaseUrl, ApiKey, EffectiveVenueCode)

            CurrentOnlineSongbooks = Songbooks
            CurrentOnlineSongbooksLoadedSuccessfully = True
            CacheVenueSongbookAssignment(EffectiveVenueID, CurrentSongbookAssignedSongbookID)

            If cboSongbookOnlineSongbooks IsNot Nothing Then
                cboSongbookOnlineSongbooks.DataSource = Nothing
                cboSongbookOnlineSongbooks.DisplayMember = "DisplayText"
                cboSongbookOnlineSongbooks.ValueMember = "SongbookID"
                cboSongbookOnlineSongbooks.DataSource = CurrentOnlineSongbooks

                If CurrentOnlineSongbooks.Count > 0 Then
                    Dim SelectedIndex As Integer = 0

                    ' An unassigned ID of 0 skips the search, so the first songbook is selected.
                    If CurrentSongbookAssignedSongbookID > 0 Then
                        For SongbookIndex As Integer = 0 To CurrentOnlineSongbooks.Count - 1
                            If CurrentOnlineSongbooks(SongbookIndex).SongbookID = CurrentSongbookAssignedSongbookID Then
                                SelectedIndex = SongbookIndex
                                Exit For
                            End If
                        Next
                    End If

                    cboSongbookOnlineSongbooks.SelectedIndex = SelectedIndex
                End If
            End If

            PopulateSongbookDeleteDropDown()
            UpdateSongbookAssignmentDisplay()

            If lblSongbookStatus IsNot Nothing Then
                ' The status suffix tells the user whether the venue's private key or the legacy
                ' fallback key was used.
                Dim KeyMessage As String = If(EffectiveVenueID > 0 AndAlso DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(EffectiveVenueID),
                    " using private venue API key.",
                    " using temporary legacy API key."
                )

                ' Picks singular or plural wording: one songbook reads "1 online songbook loaded",
                ' any other count uses the plural.
                If CurrentOnlineSongbooks.Count = 1 Then
                    lblSongbookStatus.Text = "1 online songbook loaded" & KeyMessage
                Else
                    lblSongbookStatus.Text = CurrentOnlineSongbooks.Count.ToString() & " online songbooks loaded" & KeyMessage
                End If
            End If
        Catch Ex As Exception
            ' The data source is detached before the list is cleared, so the combo box is not
            ' bound to a list while it is being emptied.
            If cboSongbookOnlineSongbooks IsNot Nothing Then cboSongbookOnlineSongbooks.DataSource = Nothing

            CurrentOnlineSongbooks.Clear()
            PopulateSongbookDeleteDropDown()
            CurrentSongbookAssignedSongbookID = 0
            CurrentSongbookAssignedSongbookName = ""
            CurrentSongbookAssignedSongbookCount = 0

            If txtSongbookAssignmentStatus IsNot Nothing Then
                txtSongbookAssignmentStatus.ForeColor = Color.Firebrick
                txtSongbookAssignmentStatus.Text = "Online songbooks or venue assignment could not be loaded." & Environment.NewLine & Ex.Message
            End If

            If lblSongbookStatus IsNot Nothing Then lblSongbookStatus.Text = "Online songbooks could not be loaded."

            If ShowWarningIfUnavailable Then
                frmKaraPlayerDialog.ShowError(Me,
                    "Online Songbooks Error",
                    "KaraPlayer could not load the online songbook list." & Environment.NewLine & Environment.NewLine & Ex.Message,
                    "OK"
                )
            End If
        Finally
            ' The same cleanup as the V4 path. It also refreshes the venue display after both
            ' success and failure.
            If cmdSongbookRefreshOnlineSongbooks IsNot Nothing Then cmdSongbookRefreshOnlineSongbooks.Enabled = True
            UpdateSongbookVenueDisplay()
        End Try
    End Function

End Class

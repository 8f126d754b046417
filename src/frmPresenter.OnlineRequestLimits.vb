' Reads and saves per-venue online request settings (whether public requests are open, whether a
' per-phone limit applies, and that limit) under setting names built from a prefix plus the venue
' ID. Reads are lenient: blank or unknown values fall back to defaults, and counts are clamped to
' 1–10. Those settings drive the limit controls and the open/close buttons, whose enabled state
' and wording also depend on the current show, venue activity, hosted-feature availability and
' network state. The file also builds query URLs for the request web API, parses its JSON with
' helpers that tolerate missing or null fields, and reads the chosen row from the singer and track
' match grids.
Imports System.Text.Json

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so Handles clauses can bind to its Tick.
    ''' UpdateOnlineRequestsAutoCheckState runs it only while both a show and a venue are current.
    ''' </summary>
    Private WithEvents tmrOnlineRequestsAutoCheck As Timer

    ''' <summary>
    ''' Rebuilds the grid as five bound columns, with a hidden TrackID first, then Disc, Type, Title
    ''' and Artist. Each DataPropertyName must match a property on the bound items. Automatic sizing
    ''' is off throughout, so column widths stay fixed rather than following the content.
    ''' </summary>
    Private Sub ConfigureOnlineRequestTrackMatchGrid(ByVal TargetGrid As DataGridView)
        ' Clearing first lets this run again on the same grid without duplicating columns.
        TargetGrid.Columns.Clear()
        TargetGrid.ColumnHeadersHeight = OnlineRequestMatchDialogGridHeaderHeight
        TargetGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        TargetGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        TargetGrid.DefaultCellStyle.Font = New Font("Arial Narrow", 11.5F, FontStyle.Regular)
        TargetGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 11.5F, FontStyle.Bold)
        TargetGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        TargetGrid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False

        ' Kept as a hidden bound column so each row still carries its track ID without showing it.
        Dim TrackIDColumn As New DataGridViewTextBoxColumn With {
            .Name = "TrackID",
            .DataPropertyName = "TrackID",
            .Visible = False
        }

        Dim DiscColumn As New DataGridViewTextBoxColumn With {
            .Name = "DiscCode",
            .HeaderText = "Disc",
            .DataPropertyName = "DiscCode",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        }

        Dim TypeColumn As New DataGridViewTextBoxColumn With {
            .Name = "MediaTypeForPresenter",
            .HeaderText = "Type",
            .DataPropertyName = "MediaTypeForPresenter",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        }

        Dim TitleColumn As New DataGridViewTextBoxColumn With {
            .Name = "Title",
            .HeaderText = "Title",
            .DataPropertyName = "Title",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        }

        Dim ArtistColumn As New DataGridViewTextBoxColumn With {
            .Name = "Artist",
            .HeaderText = "Artist",
            .DataPropertyName = "Artist",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        }

        TargetGrid.Columns.Add(TrackIDColumn)
        TargetGrid.Columns.Add(DiscColumn)
        TargetGrid.Columns.Add(TypeColumn)
        TargetGrid.Columns.Add(TitleColumn)
        TargetGrid.Columns.Add(ArtistColumn)
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(TargetGrid, KaraPlayerThemeArea.Management)
    End Sub

    ''' <summary>
    ''' Tries the sources in order: a selection-state object in the grid's Tag, the first selected
    ''' row, the current row, then the current cell's row. TryCast yields Nothing when the bound
    ''' item is not a singer result.
    ''' </summary>
    Private Function GetSelectedOnlineRequestSingerMatch(ByVal TargetGrid As DataGridView) As DatabaseHelper.SingerSearchResult
        If TargetGrid Is Nothing Then
            Return Nothing
        End If

        Dim SelectionState As OnlineSingerSelectionState = TryCast(TargetGrid.Tag, OnlineSingerSelectionState)
        ' Once a state object sits in Tag, its SelectedSinger is returned even when that is
        ' Nothing. The grid's own row selection is then never consulted.
        If SelectionState IsNot Nothing Then
            Return SelectionState.SelectedSinger
        End If

        If TargetGrid.SelectedRows.Count > 0 Then
            Return TryCast(TargetGrid.SelectedRows(0).DataBoundItem, DatabaseHelper.SingerSearchResult)
        End If

        If TargetGrid.CurrentRow IsNot Nothing AndAlso Not TargetGrid.CurrentRow.IsNewRow Then
            Return TryCast(TargetGrid.CurrentRow.DataBoundItem, DatabaseHelper.SingerSearchResult)
        End If

        If TargetGrid.CurrentCell Is Nothing Then
            Return Nothing
        End If

        Dim RowIndex As Integer = TargetGrid.CurrentCell.RowIndex
        ' Guards against a stale index and against the placeholder new row, which has no bound
        ' result.
        If RowIndex < 0 OrElse RowIndex >= TargetGrid.Rows.Count OrElse TargetGrid.Rows(RowIndex).IsNewRow Then
            Return Nothing
        End If

        Return TryCast(TargetGrid.Rows(RowIndex).DataBoundItem, DatabaseHelper.SingerSearchResult)
    End Function

    ''' <summary>
    ''' Same fallback chain as the singer lookup, except there is no Tag state object to check.
    ''' </summary>
    Private Function GetSelectedOnlineRequestTrackMatch(ByVal TargetGrid As DataGridView) As TrackSearchResult
        If TargetGrid Is Nothing Then
            Return Nothing
        End If

        If TargetGrid.SelectedRows.Count > 0 Then
            Return TryCast(TargetGrid.SelectedRows(0).DataBoundItem, TrackSearchResult)
        End If

        If TargetGrid.CurrentRow IsNot Nothing AndAlso Not TargetGrid.CurrentRow.IsNewRow Then
            Return TryCast(TargetGrid.CurrentRow.DataBoundItem, TrackSearchResult)
        End If

        If TargetGrid.CurrentCell Is Nothing Then
            Return Nothing
        End If

        Dim RowIndex As Integer = TargetGrid.CurrentCell.RowIndex
        If RowIndex < 0 OrElse RowIndex >= TargetGrid.Rows.Count OrElse TargetGrid.Rows(RowIndex).IsNewRow Then
            Return Nothing
        End If

        Return TryCast(TargetGrid.Rows(RowIndex).DataBoundItem, TrackSearchResult)
    End Function

    ''' <summary>
    ''' Reads from the repertoire grid only when the selected tab's name matches, ignoring case.
    ''' With no tabs, no selected tab or any other tab, the songbook grid is used.
    ''' </summary>
    Private Function GetSelectedOnlineRequestTrackMatch(ByVal TrackSourceTabs As TabControl,
                                                        ByVal SongbookGrid As DataGridView,
                                                        ByVal RepertoireGrid As DataGridView) As TrackSearchResult
        If TrackSourceTabs IsNot Nothing AndAlso TrackSourceTabs.SelectedTab IsNot Nothing AndAlso
           String.Equals(TrackSourceTabs.SelectedTab.Name, "tabOnlineRequestRepertoirePage", StringComparison.OrdinalIgnoreCase) Then
            Return GetSelectedOnlineRequestTrackMatch(RepertoireGrid)
        End If

        Return GetSelectedOnlineRequestTrackMatch(SongbookGrid)
    End Function

    ''' <summary>
    ''' Each venue gets its own setting key, e.g. venue 12 gives the prefix followed by "12". The
    ''' two functions below follow the same pattern.
    ''' </summary>
    Private Function GetOnlineRequestsPublicOpenSettingName(ByVal VenueID As Integer) As String
        Return OnlineRequestsPublicOpenSettingPrefix & VenueID.ToString()
    End Function

    Private Function GetOnlineRequestsLimitEnabledSettingName(ByVal VenueID As Integer) As String
        Return OnlineRequestsLimitEnabledSettingPrefix & VenueID.ToString()
    End Function

    Private Function GetOnlineRequestsLimitPerPhoneSettingName(ByVal VenueID As Integer) As String
        Return OnlineRequestsLimitPerPhoneSettingPrefix & VenueID.ToString()
    End Function

    ''' <summary>
    ''' Defaults to open. When the desktop integration is enabled but hosted features are
    ''' unavailable, it reports closed whatever is stored. With no venue it reports open.
    ''' </summary>
    Private Function IsCurrentVenuePublicRequestsOpen() As Boolean
        If CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso Not CommercialOnlineV4HostedFeaturesAvailable() Then
            Return False
        End If
        If CurrentVenueID <= 0 Then
            Return True
        End If

        Dim SettingValue As String = DatabaseHelper.GetSettingValue(GetOnlineRequestsPublicOpenSettingName(CurrentVenueID)).Trim()
        If String.IsNullOrWhiteSpace(SettingValue) Then
            Return True
        End If

        ' Only these three words, ignoring case and surrounding spaces, mean closed. For example "
        ' Closed " gives False, while "no" or "2" give True.
        If String.Equals(SettingValue, "0", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(SettingValue, "false", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(SettingValue, "closed", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Does nothing without a venue. A request to open is stored as closed when access is confirmed
    ''' unavailable. It writes "1" or "0", which the reader above interprets.
    ''' </summary>
    Private Sub SetCurrentVenuePublicRequestsOpen(ByVal RequestsOpen As Boolean)
        If CurrentVenueID <= 0 Then
            Return
        End If
        If RequestsOpen AndAlso CommercialOnlineV4AccessIsConfirmedUnavailable() Then
            RequestsOpen = False
        End If

        DatabaseHelper.SaveSettingValue(GetOnlineRequestsPublicOpenSettingName(CurrentVenueID), If(RequestsOpen, "1", "0"))
    End Sub

    ''' <summary>
    ''' Defaults to off, the reverse of the public-open default. Only "1", "true" or "enabled",
    ''' ignoring case, turn the limit on; blank or any other text leaves it off.
    ''' </summary>
    Private Function IsCurrentVenueOnlineRequestLimitEnabled() As Boolean
        If CurrentVenueID <= 0 Then
            Return False
        End If

        Dim SettingValue As String = DatabaseHelper.GetSettingValue(GetOnlineRequestsLimitEnabledSettingName(CurrentVenueID)).Trim()
        If String.IsNullOrWhiteSpace(SettingValue) Then
            Return False
        End If

        Return String.Equals(SettingValue, "1", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(SettingValue, "true", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(SettingValue, "enabled", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns 3 when there is no venue or the value is blank. A failed Integer.TryParse sets the
    ''' value to 0, which the clamp raises to 1. So "abc" gives 1, "25" gives 10, and "5" gives 5.
    ''' </summary>
    Private Function GetCurrentVenueOnlineRequestLimitPerPhone() As Integer
        If CurrentVenueID <= 0 Then
            Return 3
        End If

        Dim SettingValue As String = DatabaseHelper.GetSettingValue(GetOnlineRequestsLimitPerPhoneSettingName(CurrentVenueID)).Trim()
        Dim LimitPerPhone As Integer = 3
        If Not String.IsNullOrWhiteSpace(SettingValue) Then
            Integer.TryParse(SettingValue, LimitPerPhone)
        End If

        Return Math.Min(10, Math.Max(1, LimitPerPhone))
    End Function

    ''' <summary>
    ''' Both values are written together, and the count is clamped to the same 1–10 range the reader
    ''' uses, so 0 is stored as "1".
    ''' </summary>
    Private Sub SaveCurrentVenueOnlineRequestLimit(ByVal LimitEnabled As Boolean, ByVal LimitPerPhone As Integer)
        If CurrentVenueID <= 0 Then
            Return
        End If

        DatabaseHelper.SaveSettingValue(GetOnlineRequestsLimitEnabledSettingName(CurrentVenueID), If(LimitEnabled, "1", "0"))
        DatabaseHelper.SaveSettingValue(GetOnlineRequestsLimitPerPhoneSettingName(CurrentVenueID), Math.Min(10, Math.Max(1, LimitPerPhone)).ToString())
    End Sub

    ''' <summary>
    ''' Loads the stored settings into the checkbox and combo box. Returns without doing anything if
    ''' either control has not been created.
    ''' </summary>
    Private Sub ApplyOnlineRequestLimitControlsFromSettings()
        If chkOnlineRequestsLimitUnlimited Is Nothing OrElse cboOnlineRequestsLimit Is Nothing Then
            Return
        End If

        ' The flag stays raised while both controls are assigned. Finally clears it even if an
        ' assignment throws.
        OnlineRequestLimitControlsLoading = True
        Try
            Dim LimitEnabled As Boolean = IsCurrentVenueOnlineRequestLimitEnabled()
            Dim LimitPerPhone As Integer = GetCurrentVenueOnlineRequestLimitPerPhone()
            ' The checkbox means unlimited, so it holds the inverse of the enabled setting.
            chkOnlineRequestsLimitUnlimited.Checked = Not LimitEnabled
            ' Maps limit n to item n − 1, clamped to indexes 0–9, so a limit of 3 selects index 2.
            ' This assumes the combo lists 1 to 10 in order.
            Dim LimitIndex As Integer = Math.Min(9, Math.Max(0, LimitPerPhone - 1))
            cboOnlineRequestsLimit.SelectedIndex = LimitIndex
        Finally
            OnlineRequestLimitControlsLoading = False
        End Try

        ' Runs after the flag is cleared so the enabled states reflect the values just loaded.
        UpdateOnlineRequestLimitControlStates()
    End Sub

    ''' <summary>
    ''' Prefers the combo's current item text and falls back to the stored setting when nothing is
    ''' selected. Unparsable text becomes 0 and is then clamped to 1.
    ''' </summary>
    Private Function GetSelectedOnlineRequestLimitPerPhone() As Integer
        If cboOnlineRequestsLimit Is Nothing OrElse cboOnlineRequestsLimit.SelectedItem Is Nothing Then
            Return GetCurrentVenueOnlineRequestLimitPerPhone()
        End If

        Dim LimitPerPhone As Integer = 3
        Integer.TryParse(cboOnlineRequestsLimit.SelectedItem.ToString(), LimitPerPhone)

        Return Math.Min(10, Math.Max(1, LimitPerPhone))
    End Function

    Private Sub UpdateOnlineRequestLimitControlStates()
        ' Limit controls are editable only with a current show and venue, active online requests
        ' for the venue, and hosted features available.
        Dim ControlsEnabled As Boolean = CurrentShowID > 0 AndAlso CurrentVenueID > 0 AndAlso CurrentVenueOnlineRequestsAreActive() AndAlso CommercialOnlineV4HostedFeaturesAvailable()

        If chkOnlineRequestsLimitUnlimited IsNot Nothing Then
            chkOnlineRequestsLimitUnlimited.Enabled = ControlsEnabled
        End If

        If lblOnlineRequestsLimit IsNot Nothing Then
            lblOnlineRequestsLimit.Enabled = ControlsEnabled
        End If

        If cboOnlineRequestsLimit IsNot Nothing Then
            ' The count stays disabled while unlimited is checked, even if the other conditions
            ' hold.
            cboOnlineRequestsLimit.Enabled = ControlsEnabled AndAlso chkOnlineRequestsLimitUnlimited IsNot Nothing AndAlso Not chkOnlineRequestsLimitUnlimited.Checked
        End If
    End Sub

    Private Function GetCurrentVenuePublicRequestStateText() As String
        Return If(IsCurrentVenuePublicRequestsOpen(), "Open", "Closed")
    End Function

    ''' <summary>
    ''' Sets the wording, colours and enabled state of both open/close buttons from one calculation.
    ''' When enabled, the text names the action, so an open venue shows "Close Requests" in red and
    ''' a closed one shows "Open Requests" in green.
    ''' </summary>
    Private Sub UpdateOnlineRequestsOpenCloseButtonText()
        Dim VenueIsActive As Boolean = CurrentVenueID > 0 AndAlso CurrentVenueOnlineRequestsAreActive()
        Dim OnlineAvailable As Boolean = CommercialOnlineV4HostedFeaturesAvailable()
        ' An offline alert counts as no connection even when the network reports available.
        Dim NetworkConnectionAvailable As Boolean = OnlineNetworkConnectionAvailable() AndAlso Not OnlineConnectionAlert.IsOffline
        ' Equivalent to requiring all four conditions: a current show, an active venue, hosted
        ' features and a network connection.
        Dim ButtonEnabled As Boolean = If(CurrentShowID > 0 AndAlso VenueIsActive AndAlso OnlineAvailable, NetworkConnectionAvailable, False)
        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)
        ' Starting text and grey colours for the disabled case. These are overwritten below when a
        ' more specific state applies.
        Dim ButtonText As String = If(CommercialOnlineV4AccountActionRequired(), "Online Required", "Requests Not Active")
        Dim ButtonColor As Color = ThemePalette.SecondaryButtonBackColour
        Dim ButtonTextColor As Color = Color.FromArgb(110, 110, 110)
        Dim ButtonBorderColor As Color = Color.FromArgb(110, 110, 110)

        ' "Not Online" replaces the starting text only when the venue is active and hosted
        ' features are available but there is no connection.
        If VenueIsActive Then
            If OnlineAvailable AndAlso Not NetworkConnectionAvailable Then
                ButtonText = "Not Online"
            End If
        End If

        If ButtonEnabled Then
            If IsCurrentVenuePublicRequestsOpen() Then
                ButtonText = "Close Requests"
                ButtonTextColor = Color.FromArgb(170, 35, 35)
                ButtonBorderColor = Color.FromArgb(170, 35, 35)
            Else
                ButtonText = "Open Requests"
                ButtonTextColor = Color.FromArgb(0, 130, 70)
                ButtonBorderColor = Color.FromArgb(0, 130, 70)
            End If
        End If

        If cmdOnlineRequestsOpenClose IsNot Nothing Then
            ' Visual-style back colour is turned off and flat style is used so that the custom
            ' BackColor and border colour are actually drawn.
            cmdOnlineRequestsOpenClose.UseVisualStyleBackColor = False
            cmdOnlineRequestsOpenClose.FlatStyle = FlatStyle.Flat
            cmdOnlineRequestsOpenClose.FlatAppearance.BorderSize = 1
            ' An offline alert overrides every other wording. The button is already disabled in
            ' that case, because the connection check includes the alert.
            cmdOnlineRequestsOpenClose.Text = If(OnlineConnectionAlert.IsOffline, "Not Online", ButtonText)
            cmdOnlineRequestsOpenClose.BackColor = ButtonColor
            cmdOnlineRequestsOpenClose.ForeColor = ButtonTextColor
            cmdOnlineRequestsOpenClose.FlatAppearance.BorderColor = ButtonBorderColor
            cmdOnlineRequestsOpenClose.Enabled = ButtonEnabled
        End If

        If cmdLiveOnlineRequestsOpenClose IsNot Nothing Then
            cmdLiveOnlineRequestsOpenClose.UseVisualStyleBackColor = False
            cmdLiveOnlineRequestsOpenClose.FlatStyle = FlatStyle.Flat
            cmdLiveOnlineRequestsOpenClose.FlatAppearance.BorderSize = 1
            cmdLiveOnlineRequestsOpenClose.Text = If(OnlineConnectionAlert.IsOffline, "Not Online", ButtonText)
            cmdLiveOnlineRequestsOpenClose.BackColor = ButtonColor
            cmdLiveOnlineRequestsOpenClose.ForeColor = ButtonTextColor
            cmdLiveOnlineRequestsOpenClose.FlatAppearance.BorderColor = ButtonBorderColor
            cmdLiveOnlineRequestsOpenClose.Enabled = ButtonEnabled
        End If

        UpdateLiveOnlineRequestsStateIndicator()
    End Sub

    ''' <summary>
    ''' An exception while checking is treated as connected, so a failing check never marks the
    ''' venue offline by itself.
    ''' </summary>
    Private Function OnlineNetworkConnectionAvailable() As Boolean
        Try
            Return My.Computer.Network.IsAvailable
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Trims the base and removes at most one trailing slash, so a base ending "/api/" becomes
    ''' ".../api/update_request_availability.php". The key is trimmed and escaped, so "a b" becomes
    ''' "a%20b". Nothing-valued arguments are treated as empty.
    ''' </summary>
    Private Function BuildOnlineVenueRequestAvailabilityUrl(ByVal ApiBaseUrl As String, ByVal ApiKey As String) As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()
        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/update_request_availability.php?key=" & Uri.EscapeDataString(If(ApiKey, "").Trim())
    End Function

    ''' <summary>
    ''' Built the same way as the availability URL, but targets the limit-update endpoint.
    ''' </summary>
    Private Function BuildOnlineRequestLimitUpdateUrl(ByVal ApiBaseUrl As String, ByVal ApiKey As String) As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()
        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/update_request_limit.php?key=" & Uri.EscapeDataString(If(ApiKey, "").Trim())
    End Function

    Private Sub grdOnlineRequests_SelectionChanged(sender As Object, e As EventArgs)
        ' Lets code that changes the online request grid's selection in bulk skip button updates.
        ' The blocked-requesters handler below has no such guard.
        If IgnoreOnlineRequestsSelectionChanged Then
            Return
        End If

        UpdateOnlineRequestsButtonStates()
    End Sub

    Private Sub grdBlockedOnlineRequesters_SelectionChanged(sender As Object, e As EventArgs)
        UpdateOnlineRequestsButtonStates()
    End Sub
    ''' <summary>
    ''' The only builder here that sends no key. The venue code is trimmed and upper-cased, so "
    ''' ab12 " is sent as "AB12".
    ''' </summary>
    Private Function BuildOnlineRequestAvailabilityGetUrl(ByVal ApiBaseUrl As String, ByVal VenueCode As String) As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()
        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/get_request_availability.php?v=" & Uri.EscapeDataString(If(VenueCode, "").Trim().ToUpperInvariant())
    End Function

    ''' <summary>
    ''' Returns True when public_requests_open is non-zero. The value is read from a "data" object
    ''' when one is present, otherwise from the root, and a missing value reads as 0, meaning
    ''' closed. Invalid JSON, a missing success value, or success false all throw. A success value
    ''' that is not a JSON boolean makes GetBoolean throw.
    ''' </summary>
    Private Function ParseOnlineRequestAvailabilityResponse(ByVal ResponseText As String) As Boolean
        Using ResponseDocument As JsonDocument = JsonDocument.Parse(ResponseText)
            Dim Root As JsonElement = ResponseDocument.RootElement
            Dim SuccessElement As JsonElement

            If Not Root.TryGetProperty("success", SuccessElement) Then
                Throw New InvalidOperationException("The request availability API response did not include a success value.")
            End If

            If Not SuccessElement.GetBoolean() Then
                Dim ErrorMessage As String = GetJsonString(Root, "message")
                ' Uses the server's message when one is present, otherwise a generic one.
                If String.IsNullOrWhiteSpace(ErrorMessage) Then
                    ErrorMessage = "The request availability API returned an error."
                End If

                Throw New InvalidOperationException(ErrorMessage)
            End If

            Dim DataElement As JsonElement
            If Root.TryGetProperty("data", DataElement) AndAlso DataElement.ValueKind = JsonValueKind.Object Then
                Return GetJsonInteger(DataElement, "public_requests_open") <> 0
            End If

            Return GetJsonInteger(Root, "public_requests_open") <> 0
        End Using
    End Function

    ''' <summary>
    ''' Re-applies the interval on each call, so a changed interval setting takes effect the next
    ''' time this runs.
    ''' </summary>
    Private Sub UpdateOnlineRequestsAutoCheckState()
        If tmrOnlineRequestsAutoCheck Is Nothing Then
            Return
        End If

        If CurrentShowID > 0 AndAlso CurrentVenueID > 0 Then
            tmrOnlineRequestsAutoCheck.Interval = OnlineRequestsAutoCheckIntervalMilliseconds
            tmrOnlineRequestsAutoCheck.Enabled = True
        Else
            tmrOnlineRequestsAutoCheck.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Ids are joined with commas and then escaped, so [4, 7] becomes "4,7" and is sent as "4%2C7".
    ''' An empty list sends an empty request_ids value.
    ''' </summary>
    Private Function BuildOnlineRequestsMarkFetchedUrl(ByVal ApiBaseUrl As String, ByVal ApiKey As String, ByVal VenueCode As String, ByVal RequestIDs As List(Of Integer)) As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()
        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Dim RequestIDsText As String = String.Join(Of Integer)(",", RequestIDs)
        Return BaseUrl & "/mark_fetched.php?venue_code=" & Uri.EscapeDataString(If(VenueCode, "").Trim().ToUpperInvariant()) &
            "&request_ids=" & Uri.EscapeDataString(RequestIDsText) &
            "&key=" & Uri.EscapeDataString(If(ApiKey, "").Trim())
    End Function

    ''' <summary>
    ''' Prefers requester_token and falls back to singer_session_token. Both are trimmed, and the
    ''' result is an empty string when neither has text.
    ''' </summary>
    Private Function GetOnlineRequestRequesterTokenFromJson(ByVal RequestElement As JsonElement) As String
        Dim RequesterToken As String = GetJsonString(RequestElement, "requester_token").Trim()
        If Not String.IsNullOrWhiteSpace(RequesterToken) Then
            Return RequesterToken
        End If

        Return GetJsonString(RequestElement, "singer_session_token").Trim()
    End Function
    ''' <summary>
    ''' Built like the other builders. The venue code is trimmed and upper-cased, and the key is
    ''' trimmed and escaped.
    ''' </summary>
    Private Function BuildOnlineRequestsGetUrl(ByVal ApiBaseUrl As String, ByVal ApiKey As String, ByVal VenueCode As String) As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()
        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/get_requests.php?venue_code=" & Uri.EscapeDataString(If(VenueCode, "").Trim().ToUpperInvariant()) &
            "&key=" & Uri.EscapeDataString(If(ApiKey, "").Trim())
    End Function

    ''' <summary>
    ''' Never returns Nothing: a missing or null property gives "". String values come back
    ''' unescaped, while numbers, objects and arrays return their JSON text.
    ''' </summary>
    Private Function GetJsonString(ByVal Element As JsonElement, ByVal PropertyName As String) As String
        Dim PropertyValue As JsonElement
        If Not Element.TryGetProperty(PropertyName, PropertyValue) Then
            Return ""
        End If

        If PropertyValue.ValueKind = JsonValueKind.Null OrElse PropertyValue.ValueKind = JsonValueKind.Undefined Then
            Return ""
        End If

        Return PropertyValue.ToString()
    End Function

    ''' <summary>
    ''' Never throws: a missing property, a non-integer such as 1.5, a number beyond Int32 range, or
    ''' unparsable text all give 0.
    ''' </summary>
    Private Function GetJsonInteger(ByVal Element As JsonElement, ByVal PropertyName As String) As Integer
        Dim PropertyValue As JsonElement
        If Not Element.TryGetProperty(PropertyName, PropertyValue) Then
            Return 0
        End If

        If PropertyValue.ValueKind = JsonValueKind.Number Then
            Dim Value As Integer = 0
            If PropertyValue.TryGetInt32(Value) Then
                Return Value
            End If
        End If

        ' Reached for non-number kinds and for numbers that do not fit Int32. A string such as "1"
        ' parses to 1, while true gives "True", which fails and returns 0.
        Dim TextValue As String = PropertyValue.ToString()
        Dim ParsedValue As Integer = 0
        If Integer.TryParse(TextValue, ParsedValue) Then
            Return ParsedValue
        End If

        Return 0
    End Function

End Class

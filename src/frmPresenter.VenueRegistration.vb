' Registers the current venue with the online request service and records the result locally.
' There are two paths. When CommercialOnlineV4Configuration.IsDesktopEnabled is true,
' ActivateOnlineRequestsForCurrentVenueAsync hands the work to
' EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync. Otherwise it takes the legacy path:
' RegisterVenueCodeOnlineAsync posts the app instance GUID, venue GUID and name as JSON, and
' DatabaseHelper stores the returned code and key. The settings dialog saves the API base URL to
' the database before activating, because activation reads the URL from there. All paths share
' CurrentVenueID, CurrentVenueName and the settings venue-code label.
Imports System.Data.SqlTypes
Imports Microsoft.Data.Sqlite
Imports System.Drawing.Drawing2D
Imports System.Text
Imports NAudio
Imports NAudio.Wave
Imports System.Threading
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text.Json

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    '===== Online Requests API activation =====

    Private Async Function RegisterVenueCodeOnlineAsync(ApiBaseUrl As String, ApiKey As String, AppInstanceGuid As String, LocalVenueGuid As String, VenueName As String) As Task(Of OnlineVenueActivationResult)
        ' The bootstrap key is passed only into the URL builder, so it travels in the URL and
        ' never appears in the JSON body.
        Dim RegisterUrl As String = BuildOnlineVenueRegistrationUrl(ApiBaseUrl, ApiKey)
        ' A Nothing or blank name becomes a fixed default, so the server always receives a
        ' non-empty venue_name.
        Dim CleanVenueName As String = If(VenueName, "").Trim()
        If String.IsNullOrWhiteSpace(CleanVenueName) Then
            CleanVenueName = "KaraPlayer Venue"
        End If
        ' The anonymous type's property names become the JSON keys unchanged. A Nothing GUID is
        ' sent as an empty string rather than null.
        Dim PayloadJson As String = JsonSerializer.Serialize(New With {
            .app_instance_guid = If(AppInstanceGuid, "").Trim(),
            .local_venue_guid = If(LocalVenueGuid, "").Trim(),
            .venue_name = CleanVenueName
        })

        ' Each call creates and disposes its own HttpClient. If the 20-second timeout passes,
        ' PostAsync throws, and the exception reaches the caller's Catch.
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromSeconds(20)
            Using Content As New StringContent(PayloadJson, System.Text.Encoding.UTF8, "application/json")
                Using Response As HttpResponseMessage = Await Client.PostAsync(RegisterUrl, Content)
                    ' The body is read before the status check so that a failing response's text
                    ' can be included in the exception message.
                    Dim ResponseBody As String = Await Response.Content.ReadAsStringAsync
                    If Not Response.IsSuccessStatusCode Then
                        Throw New InvalidOperationException("The venue activation API returned HTTP " & CInt(Response.StatusCode).ToString() & "." & Environment.NewLine & Environment.NewLine & ResponseBody)
                    End If

                    ' A body that is not JSON makes Parse throw, and the exception propagates to
                    ' the caller like an HTTP failure.
                    Using Document As JsonDocument = JsonDocument.Parse(ResponseBody)
                        Dim Root As JsonElement = Document.RootElement
                        Dim SuccessElement As JsonElement
                        ' GetBoolean also throws when success is present but is not a JSON true or
                        ' false, for example the string "true".
                        If Not Root.TryGetProperty("success", SuccessElement) Then
                            Throw New InvalidOperationException("The venue activation API response did not include a success value.")
                        End If

                        Dim Result As New OnlineVenueActivationResult With {
                            .Success = SuccessElement.GetBoolean,
                            .Message = GetJsonString(Root, "message")
                        }

                        ' A logical failure reported by the server becomes an exception carrying
                        ' the server's message. Callers can therefore handle HTTP, parse and
                        ' server-reported errors in one Catch.
                        If Not Result.Success Then
                            If String.IsNullOrWhiteSpace(Result.Message) Then
                                Result.Message = "The venue activation API returned an error."
                            End If
                            Throw New InvalidOperationException(Result.Message)
                        End If

                        Dim DataElement As JsonElement
                        ' With no data object, VenueCode is never set, and the check below rejects
                        ' the response.
                        If Root.TryGetProperty("data", DataElement) Then
                            ' The code is trimmed and uppercased, so " ab12 " is stored as "AB12".
                            Result.VenueCode = GetJsonString(DataElement, "venue_code").Trim.ToUpperInvariant
                            Result.OnlineVenueID = GetJsonInteger(DataElement, "venue_id")
                            ' Only the integer 1 counts as already registered; any other value is
                            ' False.
                            Result.AlreadyRegistered = GetJsonInteger(DataElement, "already_registered") = 1
                            ' The key is looked up under three property names in turn, and the
                            ' first non-blank value wins.
                            Result.PrivateApiKey = GetJsonString(DataElement, "private_api_key").Trim
                            If String.IsNullOrWhiteSpace(Result.PrivateApiKey) Then Result.PrivateApiKey = GetJsonString(DataElement, "api_key").Trim
                            If String.IsNullOrWhiteSpace(Result.PrivateApiKey) Then Result.PrivateApiKey = GetJsonString(DataElement, "venue_private_api_key").Trim
                            ' The version is read from private_api_key_version, then key_version.
                            ' If both give zero or less and a key was found, the version becomes
                            ' 1. With no key, the value read is kept.
                            Result.PrivateApiKeyVersion = GetJsonInteger(DataElement, "private_api_key_version")
                            If Result.PrivateApiKeyVersion <= 0 Then Result.PrivateApiKeyVersion = GetJsonInteger(DataElement, "key_version")
                            If Result.PrivateApiKeyVersion <= 0 AndAlso Not String.IsNullOrWhiteSpace(Result.PrivateApiKey) Then Result.PrivateApiKeyVersion = 1
                        End If

                        If String.IsNullOrWhiteSpace(Result.VenueCode) Then
                            Throw New InvalidOperationException("The venue activation API did not return a venue code.")
                        End If

                        ' This default is the text shown first in the activation dialog when the
                        ' server sends no message.
                        If String.IsNullOrWhiteSpace(Result.Message) Then
                            Result.Message = "Online venue activated."
                        End If
                        Return Result
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Settings-dialog entry point: it validates the venue and base URL, activates non-silently,
    ''' then copies the stored code into the dialog's textbox.
    ''' </summary>
    Private Async Function RegisterVenueCodeOnlineFromSettingsDialogAsync(OwnerForm As Form, txtApiBaseUrl As TextBox, txtVenueCode As TextBox) As Task
        Try
            If CurrentVenueID <= 0 Then
                frmKaraPlayerDialog.ShowWarning(OwnerForm,
                                    "No Venue Selected",
                                    "Start or resume a show before activating online requests for a venue.",
                                    "OK")
                Exit Function
            End If

            ' In legacy mode an already active venue is only reported and is not registered again.
            ' In commercial mode the check is skipped, so the V4 path can rebuild its venue
            ' context.
            If Not CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso CurrentVenueOnlineRequestsAreActive() Then
                frmKaraPlayerDialog.ShowInformation(OwnerForm,
                                    "Online Requests Active",
                                    "This venue already has an active online request code." & Environment.NewLine & Environment.NewLine &
                                    "Venue: " & CurrentVenueName & Environment.NewLine &
                                    "Code: " & DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID),
                                    "OK")
                Exit Function
            End If

            Dim ApiBaseUrl As String = ""
            ' A missing textbox is treated like an empty URL and leads to the warning below.
            If txtApiBaseUrl IsNot Nothing Then
                ApiBaseUrl = If(txtApiBaseUrl.Text, "").Trim
            End If
            If String.IsNullOrWhiteSpace(ApiBaseUrl) Then
                frmKaraPlayerDialog.ShowWarning(OwnerForm,
                                    "Missing API Base URL",
                                    "Enter the online request API base URL before activating this venue online.",
                                    "OK")
                Exit Function
            End If

            ' The URL must be saved first, because activation reads it from DatabaseHelper and not
            ' from the textbox. It stays saved even if activation then fails.
            DatabaseHelper.SaveOnlineRequestsApiBaseUrl(ApiBaseUrl)

            Dim Activated As Boolean = Await ActivateOnlineRequestsForCurrentVenueAsync(OwnerForm, False)
            ' The code is read back from the database, so the textbox shows exactly what was
            ' stored.
            If Activated AndAlso txtVenueCode IsNot Nothing Then
                txtVenueCode.Text = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID)
            End If
        Catch Ex As Exception
            ' This catches failures not handled inside activation, such as an error while saving
            ' the URL. Ex.ToString is used when the message is blank.
            frmKaraPlayerDialog.ShowError(OwnerForm,
                                    "Venue Activation Error",
                                    "KaraPlayer could not activate online requests for this venue." & Environment.NewLine & Environment.NewLine &
                                    "Technical detail:" & Environment.NewLine &
                                    If(String.IsNullOrWhiteSpace(Ex.Message), Ex.ToString, Ex.Message),
                                    "OK")
        End Try
    End Function

    ''' <summary>
    ''' Shows KaraPlayer Online progress text in lblSettingsOnlineRequestsVenueCode, from any thread.
    ''' </summary>
    Private Sub UpdateOnlineProEditionStatusLabel(StatusText As String)
        KaraPlayerUiHost.SafeInvoke(Me, Sub() If lblSettingsOnlineRequestsVenueCode IsNot Nothing Then lblSettingsOnlineRequestsVenueCode.Text = StatusText)
    End Sub

    ''' <summary>
    ''' Returns True when the venue ends up with an active code. SilentMode suppresses every dialog
    ''' and all progress text but leaves the outcome the same.
    ''' </summary>
    Private Async Function ActivateOnlineRequestsForCurrentVenueAsync(OwnerForm As Form, SilentMode As Boolean) As Task(Of Boolean)
        If CurrentVenueID <= 0 Then
            If Not SilentMode Then
                frmKaraPlayerDialog.ShowWarning(OwnerForm,
                                    "No Venue Selected",
                                    "Start or resume a show before activating online requests for a venue.",
                                    "OK")
            End If
            Return False
        End If

        ' The commercial path returns from both its branches, so it never reaches the legacy
        ' checks below.
        If CommercialOnlineV4Configuration.IsDesktopEnabled Then
            Try
                ' A progress callback is passed only when not silent and the label exists;
                ' otherwise Nothing is passed.
                Dim ActiveVenueCode As String = Await EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(If(SilentMode OrElse lblSettingsOnlineRequestsVenueCode Is Nothing, Nothing, Sub(Status) UpdateOnlineProEditionStatusLabel(Status)), CancellationToken.None)
                UpdateSettingsOnlineRequestsVenueCodeLabel()
                UpdateSongbookVenueDisplay()
                RefreshOnlineRequestsTab(True)
                RefreshVenueManagementTab(0)
                If Not SilentMode Then
                    frmKaraPlayerDialog.ShowInformation(OwnerForm,
                                        "KaraPlayer Online Active",
                                        "This venue is registered for KaraPlayer Online." & Environment.NewLine & Environment.NewLine &
                                        "Venue: " & CurrentVenueName & Environment.NewLine &
                                        "Venue code: " & ActiveVenueCode,
                                        "OK")
                End If
                ' The result depends on whether the returned code is non-blank.
                Return Not String.IsNullOrWhiteSpace(ActiveVenueCode)
            Catch Ex As Exception
                ' The error is logged and the labels are refreshed so they show the stored state
                ' again. The tabs are not refreshed on this branch.
                KaraPlayerDiagnosticsHelper.LogHandledError("Register current venue with KaraPlayer Online", Ex.ToString)
                UpdateSettingsOnlineRequestsVenueCodeLabel()
                UpdateSongbookVenueDisplay()
                If Not SilentMode Then
                    frmKaraPlayerDialog.ShowError(OwnerForm,
                                        "KaraPlayer Online",
                                        "This venue could not be connected to KaraPlayer Online." & Environment.NewLine & Environment.NewLine &
                                        "Check that this computer is activated and the account has active online access, then try again.",
                                        "OK")
                End If
                Return False
            End Try
        End If

        ' An already active legacy venue returns True at once, without any network call.
        If CurrentVenueOnlineRequestsAreActive() Then
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            Return True
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl.Trim
        Dim ApiKey As String = KaraPlayerOnlineRegistrationBootstrapKey.Trim
        If String.IsNullOrWhiteSpace(ApiBaseUrl) Then
            If Not SilentMode Then
                frmKaraPlayerDialog.ShowWarning(OwnerForm,
                                    "Missing API Base URL",
                                    "Enter the online request API base URL before activating this venue online.",
                                    "OK")
            End If
            Return False
        End If

        ' A key equal to the placeholder text, compared without regard to case, is treated the
        ' same as a missing key.
        If String.IsNullOrWhiteSpace(ApiKey) OrElse String.Equals(ApiKey, "PASTE_TEST_API_KEY_HERE", StringComparison.OrdinalIgnoreCase) Then
            If Not SilentMode Then
                frmKaraPlayerDialog.ShowWarning(OwnerForm,
                                    "Missing Built-In API Key",
                                    "The built-in KaraPlayer online request API key has not been set in this build.",
                                    "OK")
            End If
            Return False
        End If

        ' These are declared outside the Try so the error dialog can show them. They stay empty if
        ' the failure happens before they are assigned.
        Dim AppInstanceGuid As String = ""
        Dim LocalVenueGuid As String = ""

        Try
            ' The label is set directly and repainted with Refresh, so the progress text appears
            ' before the awaited network call.
            If Not SilentMode AndAlso lblSettingsOnlineRequestsVenueCode IsNot Nothing Then
                lblSettingsOnlineRequestsVenueCode.Text = "Current venue: " & CurrentVenueName & " - activating online requests..."
                lblSettingsOnlineRequestsVenueCode.Refresh()
            End If

            ' Both GUIDs are fetched or created once and then reused, so repeated activations send
            ' the same identifiers.
            AppInstanceGuid = DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid
            LocalVenueGuid = DatabaseHelper.GetOrCreateVenueOnlineRequestGuid(CurrentVenueID)

            Dim Response As OnlineVenueActivationResult = Await RegisterVenueCodeOnlineAsync(
                ApiBaseUrl,
                ApiKey,
                AppInstanceGuid,
                LocalVenueGuid,
                CurrentVenueName)

            ' The code, venue id, status text, key and version are saved before the UI refresh
            ' calls below, which read the stored values.
            DatabaseHelper.SaveServerIssuedVenueOnlineRequestCode(CurrentVenueID, Response.VenueCode, Response.OnlineVenueID, "Active online", Response.PrivateApiKey, Response.PrivateApiKeyVersion)

            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()

            RefreshOnlineRequestsTab(True)
            RefreshVenueManagementTab(0)

            If Not SilentMode Then
                ' The message tells the user whether a private key came back, without showing the
                ' key itself.
                Dim KeyMessage As String = "No private venue API key was returned by the server."
                If Not String.IsNullOrWhiteSpace(Response.PrivateApiKey) Then
                    KeyMessage = "Private venue API key saved locally."
                End If

                frmKaraPlayerDialog.ShowInformation(OwnerForm,
                                    "Online Requests Activated",
                                    Response.Message & Environment.NewLine & Environment.NewLine &
                                    "Venue: " & CurrentVenueName & Environment.NewLine &
                                    "Venue code: " & Response.VenueCode & Environment.NewLine & Environment.NewLine &
                                    KeyMessage,
                                    "OK")
            End If

            Return True

        Catch Ex As Exception
            ' The status save has its own Try so that a database failure here cannot replace the
            ' original activation error.
            Try
                DatabaseHelper.SaveVenueOnlineRequestStatus(CurrentVenueID, "Could not activate online requests")
            Catch
            End Try

            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()

            If Not SilentMode Then
                ' The dialog lists the URL and both GUIDs to help diagnose failed activations.
                Dim ErrorMessage As String = If(String.IsNullOrWhiteSpace(Ex.Message), Ex.ToString, Ex.Message)
                frmKaraPlayerDialog.ShowError(OwnerForm,
                                    "Online Requests Activation Error",
                                    "KaraPlayer could not activate online requests for this venue." & Environment.NewLine & Environment.NewLine &
                                    "The venue can still be used locally, but QR codes and online requests will not be available until activation succeeds." & Environment.NewLine & Environment.NewLine &
                                    "Technical detail:" & Environment.NewLine &
                                    ErrorMessage & Environment.NewLine & Environment.NewLine &
                                    "API URL:" & Environment.NewLine &
                                    ApiBaseUrl & Environment.NewLine & Environment.NewLine &
                                    "App instance GUID:" & Environment.NewLine &
                                    AppInstanceGuid & Environment.NewLine & Environment.NewLine &
                                    "Local venue GUID:" & Environment.NewLine &
                                    LocalVenueGuid,
                                    "OK")
            End If

            Return False
        End Try
    End Function


    Private Async Sub MainTabControl_SelectedIndexChangedForOnlineRequestsFlash(sender As Object, e As EventArgs)
        Dim SelectedTabControl As TabControl = TryCast(sender, TabControl)
        If SelectedTabControl Is Nothing Then Exit Sub

        If tabOnlineRequests IsNot Nothing AndAlso SelectedTabControl.SelectedTab Is tabOnlineRequests Then
            ' Math.Max stops the acknowledged count from going down. For example, 5 acknowledged
            ' with 3 current requests stays 5.
            OnlineRequestsTabFlashAcknowledgedCount = Math.Max(OnlineRequestsTabFlashAcknowledgedCount, CurrentOnlineRequests.Count)

            StopOnlineRequestsTabFlash()

            ' When the feature offer is shown, the opening-schedule refresh is skipped.
            If ShowCommercialOnlineV4FeatureOffer("Online Requests") Then Exit Sub

            Await RefreshOnlineRequestOpeningScheduleSummaryForCurrentVenueSilentlyAsync()
        ElseIf tabSongbook IsNot Nothing AndAlso SelectedTabControl.SelectedTab Is tabSongbook Then
            ' Selecting the Songbook tab only checks for the feature offer; its result is ignored.
            ShowCommercialOnlineV4FeatureOffer("Songbook")
        End If
    End Sub

End Class

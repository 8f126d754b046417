' Turns a CSV of Artist/Title rows into a deduplicated upload list, builds the URLs for the
' songbook upload, list, assign and delete endpoints, and parses their JSON replies into form
' state. Parsed songbook summaries fill combo boxes, and the selections in those boxes decide the
' status texts and which buttons are enabled. UpdateSongbookVenueDisplay,
' UpdateSongbookAssignmentDisplay and UpdateSongbookDeleteControlState all read shared fields such
' as CurrentVenueID, CurrentOnlineSongbooks and the CurrentSongbookAssigned* values. Those fields
' must be set first, for example by ReadAssignedSongbookFromApiResponse, for the displays to be
' current. Most UI routines check each control for Nothing and quietly skip it.
Imports System.IO
Imports System.Text
Imports System.Text.Json

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the CSV, finds the Artist and Title columns by header name, and returns one song per
    ''' distinct artist/title pair. Each non-blank data row adds one to SourceCount and then ends in
    ''' exactly one outcome. It is skipped if it has too few fields or an empty value after trimming
    ''' or normalising, counted as a duplicate, or added to Songs. So, with counters starting at
    ''' zero, SourceCount = SkippedCount + DuplicateCount + Songs.Count. It throws for a blank or
    ''' missing path or a missing header, and an empty file gives an empty result.
    ''' </summary>
    Private Function BuildNamedSongbookUploadFromCsvFile(CsvFilePath As String) As DatabaseHelper.MasterSongbookUploadBuildResult
        If String.IsNullOrWhiteSpace(CsvFilePath) OrElse Not File.Exists(CsvFilePath) Then
            Throw New FileNotFoundException("The selected CSV file could not be found.", CsvFilePath)
        End If

        Dim Result As New DatabaseHelper.MasterSongbookUploadBuildResult()
        ' Holds the normalised "artist|title" keys already accepted, compared without case; the
        ' first row with a key wins and later rows with it only add to DuplicateCount.
        Dim SeenKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Lines As String() = File.ReadAllLines(CsvFilePath, Encoding.UTF8)

        If Lines Is Nothing OrElse Lines.Length = 0 Then
            Return Result
        End If

        ' Header lookup trims and ignores case, so a header cell " artist " still matches and the
        ' column order does not matter.
        Dim Headers As List(Of String) = ParseCsvLine(Lines(0))
        Dim ArtistIndex As Integer = FindCsvColumnIndex(Headers, "Artist")
        Dim TitleIndex As Integer = FindCsvColumnIndex(Headers, "Title")

        If ArtistIndex < 0 OrElse TitleIndex < 0 Then
            Throw New InvalidOperationException("The CSV file must contain header columns named Artist and Title.")
        End If

        ' Starting at 1 skips the header row; blank lines are passed over before SourceCount, so
        ' they are counted nowhere.
        For LineIndex As Integer = 1 To Lines.Length - 1
            Dim LineText As String = Lines(LineIndex)
            If String.IsNullOrWhiteSpace(LineText) Then Continue For

            Result.SourceCount += 1

            Dim Values As List(Of String) = ParseCsvLine(LineText)
            ' Both columns must exist in this row. With a header Artist,Title,Year the indices are
            ' 0 and 1, so a row with a single field (Count 1, not above 1) is skipped while a
            ' two-field row is kept.
            If Values.Count <= Math.Max(ArtistIndex, TitleIndex) Then
                Result.SkippedCount += 1
                Continue For
            End If

            ' The If(..., "") guard keeps Trim from running on a Nothing entry; the trimmed text
            ' is what is stored in the result.
            Dim ArtistText As String = If(Values(ArtistIndex), "").Trim()
            Dim TitleText As String = If(Values(TitleIndex), "").Trim()

            If String.IsNullOrWhiteSpace(ArtistText) OrElse String.IsNullOrWhiteSpace(TitleText) Then
                Result.SkippedCount += 1
                Continue For
            End If

            ' The normalised forms are used only for the empty check and duplicate detection; the
            ' stored song keeps the trimmed original text. A title made only of punctuation, such
            ' as "!!!", normalises to "" and is skipped.
            Dim NormalisedArtist As String = NormaliseNamedSongbookUploadText(ArtistText)
            Dim NormalisedTitle As String = NormaliseNamedSongbookUploadText(TitleText)

            If String.IsNullOrWhiteSpace(NormalisedArtist) OrElse String.IsNullOrWhiteSpace(NormalisedTitle) Then
                Result.SkippedCount += 1
                Continue For
            End If

            ' Normalising turns "|" into a space, so the separator can never occur inside either
            ' part. That keeps "a b" + "c" (key "a b|c") distinct from "a" + "b c" (key "a|b c").
            Dim SongKey As String = NormalisedArtist & "|" & NormalisedTitle
            If SeenKeys.Contains(SongKey) Then
                Result.DuplicateCount += 1
                Continue For
            End If

            SeenKeys.Add(SongKey)
            Result.Songs.Add(New DatabaseHelper.MasterSongbookUploadSong() With {.Artist = ArtistText, .Title = TitleText})
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Splits one line on commas that are outside double quotes. A quote toggles quoted mode, and
    ''' inside quotes a doubled quote gives one literal quote. The quote marks themselves are
    ''' dropped and fields are not trimmed. For example a,"b,c","say ""hi""" gives the three values
    ''' a, b,c and say "hi". The result always has at least one value: an empty line gives one empty
    ''' field, and "a," gives "a" and "".
    ''' </summary>
    Private Function ParseCsvLine(InputLine As String) As List(Of String)
        Dim Values As New List(Of String)()

        If InputLine Is Nothing Then
            Values.Add("")
            Return Values
        End If

        Dim CurrentValue As New StringBuilder()
        Dim InQuotes As Boolean = False
        Dim Position As Integer = 0

        While Position < InputLine.Length
            Dim Ch As Char = InputLine(Position)

            If Ch = """"c Then
                ' The doubled-quote escape applies only in quoted mode. Outside quotes, "" toggles
                ' twice and adds nothing, so an empty quoted field becomes an empty string.
                If InQuotes AndAlso Position + 1 < InputLine.Length AndAlso InputLine(Position + 1) = """"c Then
                    CurrentValue.Append(""""c)
                    Position += 2
                Else
                    InQuotes = Not InQuotes
                    Position += 1
                End If
            ElseIf Ch = ","c AndAlso Not InQuotes Then
                Values.Add(CurrentValue.ToString())
                CurrentValue.Clear()
                Position += 1
            Else
                CurrentValue.Append(Ch)
                Position += 1
            End If
        End While

        ' Adds the final field, which has no trailing comma; an unclosed quote simply runs to the
        ' end of the line.
        Values.Add(CurrentValue.ToString())
        Return Values
    End Function

    ''' <summary>
    ''' Returns the index of the first header whose trimmed text equals ColumnName ignoring case. It
    ''' returns -1 when there is no match or when either argument is empty, and the CSV builder
    ''' treats -1 as a missing required column.
    ''' </summary>
    Private Function FindCsvColumnIndex(Columns As List(Of String), ColumnName As String) As Integer
        If Columns Is Nothing OrElse String.IsNullOrWhiteSpace(ColumnName) Then
            Return -1
        End If

        For ColumnIndex As Integer = 0 To Columns.Count - 1
            If String.Equals(If(Columns(ColumnIndex), "").Trim(), ColumnName, StringComparison.OrdinalIgnoreCase) Then
                Return ColumnIndex
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Lowercases letters and digits with the invariant culture and collapses each run of other
    ''' characters into one space, then trims. LastWasSpace starts True so leading separators add
    ''' nothing. Example: "  Rock/Roll - Live!" becomes "rock roll live". Blank input, or input with
    ''' no letters or digits, returns "".
    ''' </summary>
    Private Function NormaliseNamedSongbookUploadText(InputText As String) As String
        If String.IsNullOrWhiteSpace(InputText) Then
            Return ""
        End If

        Dim Builder As New StringBuilder()
        Dim LastWasSpace As Boolean = True

        For CharIndex As Integer = 0 To InputText.Length - 1
            Dim Ch As Char = InputText(CharIndex)

            If Char.IsLetterOrDigit(Ch) Then
                Builder.Append(Char.ToLowerInvariant(Ch))
                LastWasSpace = False
            ElseIf Not LastWasSpace Then
                Builder.Append(" ")
                LastWasSpace = True
            End If
        Next

        Return Builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Removes one trailing slash so the endpoint path is joined with a single "/"; two trailing
    ''' slashes would still leave one. The key is escaped with Uri.EscapeDataString so characters
    ''' such as &amp; or = in it cannot break the query string.
    ''' </summary>
    Private Function BuildNamedSongbookUploadUrl(ApiBaseUrl As String, ApiKey As String) As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()

        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/upload_songbook.php?key=" & Uri.EscapeDataString(ApiKey)
    End Function

    ''' <summary>
    ''' Reloads the venue combo with up to 500 venues from an empty search and preselects the
    ''' current show venue. It falls back to index 0 when CurrentVenueID is 0 or not in the list.
    ''' DataSource is cleared before DisplayMember and ValueMember are set and the list is rebound.
    ''' Any failure is shown in the assignment status box instead of being thrown to the caller.
    ''' </summary>
    Private Sub LoadSongbookVenueDropDown()
        Try
            CurrentSongbookVenues = DatabaseHelper.SearchVenues("", 500)

            If cboSongbookVenues IsNot Nothing Then
                cboSongbookVenues.DataSource = Nothing
                cboSongbookVenues.DisplayMember = "VenueName"
                cboSongbookVenues.ValueMember = "VenueID"
                cboSongbookVenues.DataSource = CurrentSongbookVenues

                If CurrentSongbookVenues IsNot Nothing AndAlso CurrentSongbookVenues.Count > 0 Then
                    Dim SelectedIndex As Integer = 0

                    ' A linear scan by VenueID; only the first match is used.
                    If CurrentVenueID > 0 Then
                        For VenueIndex As Integer = 0 To CurrentSongbookVenues.Count - 1
                            If CurrentSongbookVenues(VenueIndex).VenueID = CurrentVenueID Then
                                SelectedIndex = VenueIndex
                                Exit For
                            End If
                        Next
                    End If

                    cboSongbookVenues.SelectedIndex = SelectedIndex
                End If
            End If

            ' Both refresh methods read the venue selected just above, so they must run after the
            ' combo has been bound and selected.
            UpdateSongbookAssignmentDisplay()
            UpdateSongbookVenueDisplay()
        Catch ex As Exception
            If txtSongbookAssignmentStatus IsNot Nothing Then
                txtSongbookAssignmentStatus.ForeColor = Color.Firebrick
                txtSongbookAssignmentStatus.Text = "Venues could not be loaded." & Environment.NewLine & ex.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the combo is missing, has no selection, or holds an item that is not a
    ''' VenueSearchResult.
    ''' </summary>
    Private Function GetSelectedSongbookVenue() As DatabaseHelper.VenueSearchResult
        If cboSongbookVenues Is Nothing OrElse cboSongbookVenues.SelectedItem Is Nothing Then
            Return Nothing
        End If

        Return TryCast(cboSongbookVenues.SelectedItem, DatabaseHelper.VenueSearchResult)
    End Function

    ''' <summary>
    ''' Picks the status text from three facts: whether a venue is selected, whether an assigned
    ''' songbook ID is known (greater than 0), and whether the online combo's selection matches it.
    ''' Grey text means there is no assignment or a different songbook is selected but not assigned
    ''' yet. Black means the assignment is shown as it stands. It reads the CurrentSongbookAssigned*
    ''' fields, so it reflects the last ReadAssignedSongbookFromApiResponse.
    ''' </summary>
    Private Sub UpdateSongbookAssignmentDisplay()
        If txtSongbookAssignmentStatus Is Nothing Then Return

        Dim SelectedVenue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
        Dim SelectedSongbook As OnlineSongbookSummary = Nothing

        If cboSongbookOnlineSongbooks IsNot Nothing Then
            SelectedSongbook = TryCast(cboSongbookOnlineSongbooks.SelectedItem, OnlineSongbookSummary)
        End If

        If SelectedVenue Is Nothing Then
            txtSongbookAssignmentStatus.ForeColor = Color.Firebrick
            txtSongbookAssignmentStatus.Text = "No venue selected."
            Return
        End If

        If CurrentSongbookAssignedSongbookID <= 0 Then
            If SelectedSongbook Is Nothing Then
                txtSongbookAssignmentStatus.ForeColor = Color.DimGray
                txtSongbookAssignmentStatus.Text = "Venue: " & SelectedVenue.VenueName & Environment.NewLine & "No songbook is currently assigned."
                Return
            End If

            txtSongbookAssignmentStatus.ForeColor = Color.DimGray
            txtSongbookAssignmentStatus.Text = "Venue: " & SelectedVenue.VenueName & Environment.NewLine & "No songbook is currently assigned. Selected: " & SelectedSongbook.DisplayText & " — not assigned yet."
            Return
        End If

        ' Label fallback. With no name it shows the ID, such as "Songbook ID 12". With a name and
        ' a count of 25 it reads "name — 25 songs". A zero count shows the name alone, and a
        ' nameless songbook never shows a count.
        Dim AssignedText As String = CurrentSongbookAssignedSongbookName

        If String.IsNullOrWhiteSpace(AssignedText) Then
            AssignedText = "Songbook ID " & CurrentSongbookAssignedSongbookID.ToString()
        ElseIf CurrentSongbookAssignedSongbookCount > 0 Then
            AssignedText = AssignedText & " — " & CurrentSongbookAssignedSongbookCount.ToString() & " songs"
        End If

        ' A matching selection and no selection at all (the final branch) both show the assignment
        ' in black without a "not assigned yet" note.
        If SelectedSongbook IsNot Nothing AndAlso SelectedSongbook.SongbookID = CurrentSongbookAssignedSongbookID Then
            txtSongbookAssignmentStatus.ForeColor = Color.Black
            txtSongbookAssignmentStatus.Text = "Venue: " & SelectedVenue.VenueName & Environment.NewLine & "Assigned songbook: " & AssignedText
            Return
        End If

        If SelectedSongbook IsNot Nothing Then
            txtSongbookAssignmentStatus.ForeColor = Color.DimGray
            txtSongbookAssignmentStatus.Text = "Venue: " & SelectedVenue.VenueName & Environment.NewLine & "Assigned: " & AssignedText & ". Selected: " & SelectedSongbook.DisplayText & " — not assigned yet."
            Return
        End If

        txtSongbookAssignmentStatus.ForeColor = Color.Black
        txtSongbookAssignmentStatus.Text = "Venue: " & SelectedVenue.VenueName & Environment.NewLine & "Assigned songbook: " & AssignedText
    End Sub

    ''' <summary>
    ''' Uses the same base-URL slash trimming and key escaping as the upload URL, pointed at the
    ''' venue assignment endpoint.
    ''' </summary>
    Private Function BuildAssignVenueSongbookUrl(ApiBaseUrl As String, ApiKey As String) As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()

        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/assign_venue_songbook.php?key=" & Uri.EscapeDataString(ApiKey)
    End Function

    ''' <summary>
    ''' Accepts the reply only when the root has "success" set to true. A missing or false flag
    ''' throws with the server's "message", or a default text, followed by the full response. Text
    ''' that is not valid JSON is rethrown as an InvalidOperationException carrying the raw
    ''' response.
    ''' </summary>
    Private Sub ReadAssignVenueSongbookApiResponse(ResponseText As String)
        Try
            Using Document As JsonDocument = JsonDocument.Parse(ResponseText)
                Dim Root As JsonElement = Document.RootElement
                Dim SuccessElement As JsonElement

                If Not Root.TryGetProperty("success", SuccessElement) OrElse Not SuccessElement.GetBoolean() Then
                    Dim Message As String = GetJsonString(Root, "message")

                    If String.IsNullOrWhiteSpace(Message) Then
                        Message = "The venue songbook assignment API returned an error."
                    End If

                    Throw New InvalidOperationException(Message & Environment.NewLine & Environment.NewLine & "Full API response:" & Environment.NewLine & ResponseText)
                End If
            End Using
        Catch ex As JsonException
            Throw New InvalidOperationException("The venue songbook assignment response was not valid JSON." & Environment.NewLine & Environment.NewLine & ResponseText)
        End Try
    End Sub

    ''' <summary>
    ''' Fixes the height at 48 and pins MinimumSize to the same width and height, with AutoSize off
    ''' so layout cannot resize the button. The right margin of 14 spaces buttons placed in a row. A
    ''' new Font is created on each call.
    ''' </summary>
    Private Sub PrepareSongbookButton(ButtonControl As Button, ButtonWidth As Integer)
        ButtonControl.Width = ButtonWidth
        ButtonControl.Height = 48
        ButtonControl.MinimumSize = New Size(ButtonWidth, 48)
        ButtonControl.Margin = New Padding(0, 4, 14, 4)
        ButtonControl.Padding = New Padding(0)
        ButtonControl.Font = New Font("Arial Narrow", 13.0F, FontStyle.Regular)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.AutoSize = False
        ButtonControl.UseVisualStyleBackColor = True
    End Sub

    ''' <summary>
    ''' Refreshes the venue banner, the public-link box and the enabled state of the songbook
    ''' buttons. The banner is chosen in order: no venue, then online requests inactive, then open
    ''' or closed. Export CSV is always enabled. The other online actions need
    ''' OnlineFeaturesAvailable. In desktop mode that comes from the hosted-features check.
    ''' Otherwise it needs a non-empty API base URL, a venue ID and no missing-key message for that
    ''' venue.
    ''' </summary>
    Private Sub UpdateSongbookVenueDisplay()
        If lblSongbookVenueStatus Is Nothing Then Return

        Dim HasVenue As Boolean = CurrentVenueID > 0
        Dim VenueCode As String = ""
        Dim RequestsActive As Boolean = False
        ' Defaults to open, but it is only consulted when a venue exists; without one the "no
        ' active venue" branch is taken first.
        Dim PublicRequestsOpen As Boolean = True

        If HasVenue Then
            VenueCode = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim()
            RequestsActive = CurrentVenueOnlineRequestsAreActive()
            PublicRequestsOpen = IsCurrentVenuePublicRequestsOpen()
        End If

        If Not HasVenue Then
            lblSongbookVenueStatus.Text = "Songbook — no active venue"
        ElseIf Not RequestsActive Then
            lblSongbookVenueStatus.Text = "Songbook — " & CurrentVenueName & " — online requests not active"
        ElseIf PublicRequestsOpen Then
            lblSongbookVenueStatus.Text = "Songbook — " & CurrentVenueName & " — venue code " & VenueCode & " — public requests open"
        Else
            lblSongbookVenueStatus.Text = "Songbook — " & CurrentVenueName & " — venue code " & VenueCode & " — public requests closed"
        End If

        ' The link box shows the URL when there is one. When the URL is blank and the songbook
        ' list loaded, it tells the user what to do next: upload a songbook if none exist,
        ' otherwise assign one. If the list failed to load the box stays blank, and it is always
        ' blank while account action is required.
        Dim PublicUrl As String = GetSongbookPublicLandingPageUrl()
        Dim AccountActionRequired As Boolean = CommercialOnlineV4AccountActionRequired()
        Dim PublicLinkText As String = PublicUrl

        If AccountActionRequired Then
            PublicLinkText = ""
        ElseIf String.IsNullOrWhiteSpace(PublicUrl) AndAlso CurrentOnlineSongbooksLoadedSuccessfully Then
            If CurrentOnlineSongbooks Is Nothing OrElse CurrentOnlineSongbooks.Count = 0 Then
                PublicLinkText = "Please upload a songbook."
            ElseIf CurrentSongbookAssignedSongbookID <= 0 Then
                PublicLinkText = "Please assign a songbook to this venue."
            End If
        End If

        If txtSongbookPublicLink IsNot Nothing Then
            txtSongbookPublicLink.Text = PublicLinkText
        End If

        ' The copy and QR buttons need a real URL; guidance text placed in the link box does not
        ' count.
        Dim PublicLinkAvailable As Boolean = Not AccountActionRequired AndAlso Not String.IsNullOrWhiteSpace(PublicUrl)

        If cmdSongbookCopyPublicLink IsNot Nothing Then
            cmdSongbookCopyPublicLink.Enabled = PublicLinkAvailable
        End If

        If cmdSongbookSaveQrCode IsNot Nothing Then
            cmdSongbookSaveQrCode.Enabled = PublicLinkAvailable
        End If

        If cmdSongbookPrintQrCode IsNot Nothing Then
            cmdSongbookPrintQrCode.Enabled = PublicLinkAvailable
        End If

        ' The venue in the combo wins, then the current show venue; an ID of 0 means neither,
        ' which makes the non-desktop availability check false.
        Dim SelectedVenue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
        Dim SelectedVenueID As Integer = 0

        If SelectedVenue IsNot Nothing Then
            SelectedVenueID = SelectedVenue.VenueID
        ElseIf CurrentVenueID > 0 Then
            SelectedVenueID = CurrentVenueID
        End If

        Dim IsActivated As Boolean = CommercialOnlineV4IsActivated()
        Dim OnlineFeaturesAvailable As Boolean = If(CommercialOnlineV4Configuration.IsDesktopEnabled,
            CommercialOnlineV4HostedFeaturesAvailable(),
            Not String.IsNullOrWhiteSpace(DatabaseHelper.GetOnlineRequestsApiBaseUrl()) AndAlso SelectedVenueID > 0 AndAlso String.IsNullOrWhiteSpace(GetOnlineApiKeyMissingMessage(SelectedVenueID)))

        If cmdSongbookRefreshOnlineSongbooks IsNot Nothing Then
            ' While account action is required the button is relabelled "Get Online" and stays
            ' enabled even if online features are unavailable.
            cmdSongbookRefreshOnlineSongbooks.Enabled = AccountActionRequired OrElse OnlineFeaturesAvailable
            cmdSongbookRefreshOnlineSongbooks.Text = If(AccountActionRequired, "Get Online", "Refresh")
        End If

        If cboSongbookOnlineSongbooks IsNot Nothing Then
            cboSongbookOnlineSongbooks.Enabled = OnlineFeaturesAvailable
        End If

        If cboSongbookDeleteOnlineSongbooks IsNot Nothing Then
            cboSongbookDeleteOnlineSongbooks.Enabled = OnlineFeaturesAvailable
        End If

        If cmdSongbookUploadFromLibrary IsNot Nothing Then
            ' Uploading from the library also needs the configured library folder to exist on
            ' disk.
            cmdSongbookUploadFromLibrary.Enabled = OnlineFeaturesAvailable AndAlso Directory.Exists(DatabaseHelper.GetSettingValue("ActiveLibraryFolderPath").Trim())
        End If

        If cmdSongbookExportCsv IsNot Nothing Then
            cmdSongbookExportCsv.Enabled = True
        End If

        If cmdSongbookUploadCsv IsNot Nothing Then
            cmdSongbookUploadCsv.Enabled = OnlineFeaturesAvailable
        End If

        If cmdSongbookAssignSelectedToVenue IsNot Nothing Then
            ' HasVenue and RequestsActive come from the current show venue, not from the combo, so
            ' assigning needs an active show with online requests on.
            cmdSongbookAssignSelectedToVenue.Enabled = HasVenue AndAlso RequestsActive AndAlso OnlineFeaturesAvailable
        End If

        ' The delete button uses its own method, which repeats the same availability rule and adds
        ' the selection checks.
        UpdateSongbookDeleteControlState()

        ' This block runs last so the subscription message replaces the banner and status texts
        ' set earlier.
        If AccountActionRequired Then
            Dim MarketingMessage As String = GetCommercialOnlineV4MarketingMessage()
            lblSongbookVenueStatus.Text = "KaraPlayer Online - subscription required"

            If txtSongbookAssignmentStatus IsNot Nothing Then
                txtSongbookAssignmentStatus.Text = MarketingMessage
            End If

            If lblSongbookStatus IsNot Nothing Then
                lblSongbookStatus.Text = MarketingMessage & " Select Get Online to continue."
            End If
        ElseIf lblSongbookStatus IsNot Nothing Then
            If Not HasVenue AndAlso IsActivated Then
                lblSongbookStatus.Text = "Installation songbooks are available. Select a venue only when assigning a public songbook."
            ElseIf Not HasVenue Then
                lblSongbookStatus.Text = "Start or resume a show before managing the venue songbook."
            ElseIf Not RequestsActive Then
                lblSongbookStatus.Text = "Activate online requests before publishing the public songbook or QR code."
            ElseIf PublicRequestsOpen Then
                lblSongbookStatus.Text = "Public song requests are open."
            Else
                lblSongbookStatus.Text = "Public song requests are closed. Closed message: Song requests are now closed. No more requests are being accepted."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the delete combo from CurrentOnlineSongbooks, leaving out null entries, IDs of 0 or
    ''' less, and songbooks flagged as master. It also leaves out any named "Master Songbook"
    ''' (trimmed, case-insensitive) even when it is not flagged. A new filtered list is bound, the
    ''' first entry is selected if there is one, and the delete button state is refreshed.
    ''' </summary>
    Private Sub PopulateSongbookDeleteDropDown()
        If cboSongbookDeleteOnlineSongbooks Is Nothing Then Return

        Dim DeletableSongbooks As New List(Of OnlineSongbookSummary)()

        If CurrentOnlineSongbooks IsNot Nothing Then
            For Each Songbook As OnlineSongbookSummary In CurrentOnlineSongbooks
                If Songbook IsNot Nothing AndAlso Songbook.SongbookID > 0 AndAlso Not Songbook.IsMaster Then
                    If Not String.Equals(If(Songbook.SongbookName, "").Trim(), "Master Songbook", StringComparison.OrdinalIgnoreCase) Then
                        DeletableSongbooks.Add(Songbook)
                    End If
                End If
            Next
        End If

        cboSongbookDeleteOnlineSongbooks.DataSource = Nothing
        cboSongbookDeleteOnlineSongbooks.DisplayMember = "DisplayText"
        cboSongbookDeleteOnlineSongbooks.ValueMember = "SongbookID"
        cboSongbookDeleteOnlineSongbooks.DataSource = DeletableSongbooks

        ' With an empty list there is no selection, so the delete button ends up disabled.
        If DeletableSongbooks.Count > 0 Then
            cboSongbookDeleteOnlineSongbooks.SelectedIndex = 0
        End If

        UpdateSongbookDeleteControlState()
    End Sub

    Private Function GetSelectedDeleteOnlineSongbook() As OnlineSongbookSummary
        If cboSongbookDeleteOnlineSongbooks Is Nothing OrElse cboSongbookDeleteOnlineSongbooks.SelectedItem Is Nothing Then
            Return Nothing
        End If

        Return TryCast(cboSongbookDeleteOnlineSongbooks.SelectedItem, OnlineSongbookSummary)
    End Function

    ''' <summary>
    ''' Enables delete only when online features are available and the selected songbook has a
    ''' positive ID and is not flagged as master. The "Master Songbook" name check is not repeated
    ''' here because the combo was already filtered by name.
    ''' </summary>
    Private Sub UpdateSongbookDeleteControlState()
        If cmdSongbookDeleteSelectedSongbook Is Nothing Then Return

        Dim SelectedVenue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
        Dim SelectedVenueID As Integer = 0

        If SelectedVenue IsNot Nothing Then
            SelectedVenueID = SelectedVenue.VenueID
        ElseIf CurrentVenueID > 0 Then
            SelectedVenueID = CurrentVenueID
        End If

        Dim OnlineFeaturesAvailable As Boolean = If(CommercialOnlineV4Configuration.IsDesktopEnabled,
            CommercialOnlineV4HostedFeaturesAvailable(),
            Not String.IsNullOrWhiteSpace(DatabaseHelper.GetOnlineRequestsApiBaseUrl()) AndAlso SelectedVenueID > 0 AndAlso String.IsNullOrWhiteSpace(GetOnlineApiKeyMissingMessage(SelectedVenueID)))

        Dim SelectedSongbook As OnlineSongbookSummary = GetSelectedDeleteOnlineSongbook()

        cmdSongbookDeleteSelectedSongbook.Enabled = OnlineFeaturesAvailable AndAlso SelectedSongbook IsNot Nothing AndAlso SelectedSongbook.SongbookID > 0 AndAlso Not SelectedSongbook.IsMaster
    End Sub

    Private Sub cboSongbookDeleteOnlineSongbooks_SelectedIndexChanged(sender As Object, e As EventArgs)
        UpdateSongbookDeleteControlState()
    End Sub

    ''' <summary>
    ''' Uses the same base-URL trimming and key escaping as the other endpoint builders, aimed at
    ''' the delete endpoint.
    ''' </summary>
    Private Function BuildDeleteOnlineSongbookUrl(ApiBaseUrl As String, ApiKey As String) As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()

        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Return BaseUrl & "/delete_songbook.php?key=" & Uri.EscapeDataString(ApiKey)
    End Function

    ''' <summary>
    ''' Uses the same success check as the assignment reader. On failure the raw response follows
    ''' the message directly, without a "Full API response" heading.
    ''' </summary>
    Private Sub ReadDeleteOnlineSongbookApiResponse(ResponseText As String)
        Try
            Using Document As JsonDocument = JsonDocument.Parse(ResponseText)
                Dim Root As JsonElement = Document.RootElement
                Dim SuccessElement As JsonElement

                If Not Root.TryGetProperty("success", SuccessElement) OrElse Not SuccessElement.GetBoolean() Then
                    Dim Message As String = GetJsonString(Root, "message")

                    If String.IsNullOrWhiteSpace(Message) Then
                        Message = "The delete songbook API returned an error."
                    End If

                    Throw New InvalidOperationException(Message & Environment.NewLine & Environment.NewLine & ResponseText)
                End If
            End Using
        Catch ex As JsonException
            Throw New InvalidOperationException("The delete songbook response was not valid JSON." & Environment.NewLine & Environment.NewLine & ResponseText)
        End Try
    End Sub

    ''' <summary>
    ''' The assignment text depends on which songbook is selected here ("not assigned yet" versus
    ''' matching), so it is recomputed on every selection change.
    ''' </summary>
    Private Sub cboSongbookOnlineSongbooks_SelectedIndexChanged(sender As Object, e As EventArgs)
        If cboSongbookOnlineSongbooks Is Nothing Then Return

        Dim SelectedSongbook As OnlineSongbookSummary = TryCast(cboSongbookOnlineSongbooks.SelectedItem, OnlineSongbookSummary)

        If lblSongbookSelectedOnlineSongbook IsNot Nothing Then
            If SelectedSongbook Is Nothing Then
                lblSongbookSelectedOnlineSongbook.Text = "No online songbook selected."
            Else
                lblSongbookSelectedOnlineSongbook.Text = "Selected online songbook: " & SelectedSongbook.DisplayText
            End If
        End If

        UpdateSongbookAssignmentDisplay()
    End Sub

    ''' <summary>
    ''' Adds the value from DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid on every call and,
    ''' when one is given, the trimmed venue code, each escaped. A blank venue code leaves out the
    ''' venue_code parameter entirely.
    ''' </summary>
    Private Function BuildGetOnlineSongbooksUrl(ApiBaseUrl As String, ApiKey As String, Optional VenueCode As String = "") As String
        Dim BaseUrl As String = If(ApiBaseUrl, "").Trim()

        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Dim Url As String = BaseUrl & "/get_songbooks.php?key=" & Uri.EscapeDataString(ApiKey)
        Url = Url & "&app_instance_guid=" & Uri.EscapeDataString(DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid())

        If Not String.IsNullOrWhiteSpace(VenueCode) Then
            Url = Url & "&venue_code=" & Uri.EscapeDataString(VenueCode.Trim())
        End If

        Return Url
    End Function

    ''' <summary>
    ''' Reads data.assigned_songbook into the three CurrentSongbookAssigned* fields without checking
    ''' "success". Any exception resets them to none. The result, including an ID of 0, is then
    ''' cached for the combo's venue, or for CurrentVenueID when nothing is selected, so the cache
    ''' also records "no assignment".
    ''' </summary>
    Private Sub ReadAssignedSongbookFromApiResponse(ResponseText As String)
        ' Reset first so that every early exit or failed parse leaves the "none assigned" state
        ' (ID 0) rather than stale values.
        CurrentSongbookAssignedSongbookID = 0
        CurrentSongbookAssignedSongbookName = ""
        CurrentSongbookAssignedSongbookCount = 0

        Try
            Using Document As JsonDocument = JsonDocument.Parse(ResponseText)
                Dim Root As JsonElement = Document.RootElement
                Dim DataElement As JsonElement

                ' Exit Try leaves the Using block, which disposes the document, and carries on to
                ' the caching step with the zeroed values.
                If Not Root.TryGetProperty("data", DataElement) OrElse DataElement.ValueKind <> JsonValueKind.Object Then
                    Exit Try
                End If

                Dim AssignedElement As JsonElement

                If Not DataElement.TryGetProperty("assigned_songbook", AssignedElement) OrElse AssignedElement.ValueKind <> JsonValueKind.Object Then
                    Exit Try
                End If

                CurrentSongbookAssignedSongbookID = GetJsonInteger(AssignedElement, "songbook_id")
                CurrentSongbookAssignedSongbookName = GetJsonString(AssignedElement, "songbook_name")
                CurrentSongbookAssignedSongbookCount = GetJsonInteger(AssignedElement, "song_count")
            End Using
        Catch ex As Exception
            CurrentSongbookAssignedSongbookID = 0
            CurrentSongbookAssignedSongbookName = ""
            CurrentSongbookAssignedSongbookCount = 0
        End Try

        Dim SelectedVenue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
        Dim VenueID As Integer = If(SelectedVenue Is Nothing, CurrentVenueID, SelectedVenue.VenueID)
        CacheVenueSongbookAssignment(VenueID, CurrentSongbookAssignedSongbookID)
    End Sub

    ''' <summary>
    ''' Throws with the server message when "success" is missing or false. Songbooks are read from
    ''' data.songbooks first and otherwise from a top-level songbooks array. If neither exists the
    ''' list comes back empty rather than as an error. The failure InvalidOperationException is not
    ''' a JsonException, so it passes out unchanged and without the raw response.
    ''' </summary>
    Private Function ReadOnlineSongbooksApiResponse(ResponseText As String) As List(Of OnlineSongbookSummary)
        Dim Results As New List(Of OnlineSongbookSummary)()

        Try
            Using Document As JsonDocument = JsonDocument.Parse(ResponseText)
                Dim Root As JsonElement = Document.RootElement
                Dim SuccessElement As JsonElement
                Dim SongbooksElement As JsonElement

                If Not Root.TryGetProperty("success", SuccessElement) OrElse Not SuccessElement.GetBoolean() Then
                    Dim Message As String = GetJsonString(Root, "message")

                    If String.IsNullOrWhiteSpace(Message) Then
                        Message = "The online songbook list API returned an error."
                    End If

                    Throw New InvalidOperationException(Message)
                End If

                If Root.TryGetProperty("data", SongbooksElement) AndAlso SongbooksElement.ValueKind = JsonValueKind.Object Then
                    Dim DataElement As JsonElement = SongbooksElement

                    If DataElement.TryGetProperty("songbooks", SongbooksElement) AndAlso SongbooksElement.ValueKind = JsonValueKind.Array Then
                        AddOnlineSongbooksFromJsonArray(SongbooksElement, Results)
                        Return Results
                    End If
                End If

                If Root.TryGetProperty("songbooks", SongbooksElement) AndAlso SongbooksElement.ValueKind = JsonValueKind.Array Then
                    AddOnlineSongbooksFromJsonArray(SongbooksElement, Results)
                    Return Results
                End If

                Return Results
            End Using
        Catch ex As JsonException
            Throw New InvalidOperationException("The online songbook list response was not valid JSON." & Environment.NewLine & Environment.NewLine & ResponseText)
        End Try
    End Function

    ''' <summary>
    ''' Reads each field by its snake_case name first and falls back to the PascalCase name when the
    ''' first gives 0 or blank. So a genuine song_count of 0 also triggers the fallback lookup.
    ''' Non-object entries are skipped. is_master accepts a JSON boolean or a number, where nonzero
    ''' means true; a missing flag or other kinds give False. Entries with ID 0 are still added, and
    ''' the delete list filters them out later.
    ''' </summary>
    Private Sub AddOnlineSongbooksFromJsonArray(SongbooksArray As JsonElement, Results As List(Of OnlineSongbookSummary))
        For Each SongbookElement As JsonElement In SongbooksArray.EnumerateArray()
            If SongbookElement.ValueKind <> JsonValueKind.Object Then Continue For

            Dim SongbookID As Integer = GetJsonInteger(SongbookElement, "songbook_id")
            If SongbookID = 0 Then
                SongbookID = GetJsonInteger(SongbookElement, "SongbookID")
            End If

            Dim SongbookName As String = GetJsonString(SongbookElement, "songbook_name")
            If String.IsNullOrWhiteSpace(SongbookName) Then
                SongbookName = GetJsonString(SongbookElement, "SongbookName")
            End If

            Dim SongCount As Integer = GetJsonInteger(SongbookElement, "song_count")
            If SongCount = 0 Then
                SongCount = GetJsonInteger(SongbookElement, "SongCount")
            End If

            Dim IsMaster As Boolean = False
            Dim MasterElement As JsonElement

            If SongbookElement.TryGetProperty("is_master", MasterElement) Then
                If MasterElement.ValueKind = JsonValueKind.True OrElse MasterElement.ValueKind = JsonValueKind.False Then
                    IsMaster = MasterElement.GetBoolean()
                ElseIf MasterElement.ValueKind = JsonValueKind.Number Then
                    IsMaster = MasterElement.GetInt32() <> 0
                End If
            End If

            Results.Add(New OnlineSongbookSummary() With {
                .SongbookID = SongbookID,
                .SongbookName = SongbookName,
                .SongCount = SongCount,
                .IsMaster = IsMaster
            })
        Next
    End Sub

    ''' <summary>
    ''' Stops if the account-action handler took over. Otherwise it refreshes the display so buttons
    ''' and link match the current state, then reads the URL again. Clipboard.SetText rejects null
    ''' or empty text, so the blank check must come before the copy.
    ''' </summary>
    Private Sub cmdSongbookCopyPublicLink_Click(sender As Object, e As EventArgs)
        If HandleCommercialOnlineV4AccountAction() Then Return

        UpdateSongbookVenueDisplay()

        Dim PublicUrl As String = GetSongbookPublicLandingPageUrl()

        If String.IsNullOrWhiteSpace(PublicUrl) Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Public Link", "The public venue link is not available yet.", "OK")
            Return
        End If

        Clipboard.SetText(PublicUrl)

        If lblSongbookStatus IsNot Nothing Then
            lblSongbookStatus.Text = "Public venue link copied to clipboard."
        End If
    End Sub

End Class

' Creates, saves and prints the QR code for a venue's public songbook page, exports the full
' songbook as CSV, reads songbook upload responses and builds upload URLs, and drives the startup
' splash overlay. The QR handlers pass the commercial account check first, then ask
' GetSongbookPublicLandingPageUrl for a link; an empty string means "no link" and stops the action
' with a warning. Venue-to-songbook assignments are cached as settings keyed by venue ID, and both
' the link builder and the status-text helper read that cache. The overlay panel is created lazily
' by ShowPresenterStartupOverlay and kept in pnlPresenterStartupOverlay, so the update, hide and
' position methods do nothing until it has been shown once.
Imports AxWMPLib
Imports NAudio.Wave
Imports QRCoder
Imports SoundTouch
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms
Imports WMPLib

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' A True result from HandleCommercialOnlineV4AccountAction ends the handler before any link
    ''' lookup or dialog, so the account gate always takes precedence over the missing-link warning.
    ''' </summary>
    Private Sub cmdSongbookSaveQrCode_Click(sender As Object, e As EventArgs)
        If HandleCommercialOnlineV4AccountAction() Then
            Return
        End If

        Try
            Dim QrLinkText As String = GetSongbookPublicLandingPageUrl()
            If String.IsNullOrWhiteSpace(QrLinkText) Then
                frmKaraPlayerDialog.ShowWarning(Me, "Save QR Code", "No public songbook link is available for the current venue.", "OK")
                Return
            End If

            Using SaveDialog As New SaveFileDialog()
                SaveDialog.Title = "Save Venue QR Code"
                SaveDialog.Filter = "PNG image (*.png)|*.png"
                ' Suggested name is built from the venue name, e.g. "The Red Lion" becomes
                ' "karaplayer_The_Red_Lion_qr.png"; a blank name falls back to "venue".
                SaveDialog.FileName = "karaplayer_" & SanitiseQrFileNamePart(CurrentVenueName) & "_qr.png"

                If SaveDialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If

                ' Twenty pixels per module gives a large file image; with the quiet zone drawn, a
                ' 29-module symbol becomes 37 modules across, so 740 pixels square.
                Using QrBitmap As Bitmap = GenerateSongbookQrCodeBitmap(QrLinkText, 20)
                    QrBitmap.Save(SaveDialog.FileName, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End Using

            frmKaraPlayerDialog.ShowInformation(Me, "Save QR Code", "The venue QR code has been saved.", "OK")
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Save QR Code Error", "KaraPlayer could not save the QR code." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    Private Sub cmdSongbookPrintQrCode_Click(sender As Object, e As EventArgs)
        If HandleCommercialOnlineV4AccountAction() Then
            Return
        End If

        Try
            Dim QrLinkText As String = GetSongbookPublicLandingPageUrl()
            If String.IsNullOrWhiteSpace(QrLinkText) Then
                frmKaraPlayerDialog.ShowWarning(Me, "Print QR Code", "No public songbook link is available for the current venue.", "OK")
                Return
            End If

            Using PrintDocument As New PrintDocument()
                PrintDocument.DocumentName = "KaraPlayer Venue QR Code"

                ' The handler captures QrLinkText and regenerates the bitmap on every page render,
                ' so the preview and a later print from the preview each get their own bitmap,
                ' disposed after drawing.
                AddHandler PrintDocument.PrintPage,
                Sub(sender2 As Object, e2 As PrintPageEventArgs)
                    Dim MarginX As Single = e2.MarginBounds.Left
                    Dim MarginY As Single = e2.MarginBounds.Top

                    Dim QrPixelSize As Integer = Math.Min(e2.MarginBounds.Width, e2.MarginBounds.Height)
                    QrPixelSize = Math.Max(QrPixelSize, 300)

                    Using QrBitmap As Bitmap = GenerateSongbookQrCodeBitmap(QrLinkText, 10)
                        ' The image is drawn at its own size unless it exceeds the margin width or
                        ' height, each of which is clamped separately.
                        Dim DrawWidth As Integer = Math.Min(QrBitmap.Width, e2.MarginBounds.Width)
                        Dim DrawHeight As Integer = Math.Min(QrBitmap.Height, e2.MarginBounds.Height)

                        e2.Graphics.DrawImage(QrBitmap, MarginX, MarginY, DrawWidth, DrawHeight)
                    End Using
                End Sub

                ' Nothing reaches the printer unless the user prints from this preview; the
                ' PrintDocument is disposed as soon as the preview closes.
                Using PreviewDialog As New PrintPreviewDialog()
                    PreviewDialog.Document = PrintDocument
                    PreviewDialog.WindowState = FormWindowState.Maximized
                    PreviewDialog.ShowDialog(Me)
                End Using
            End Using
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Print QR Code Error", "KaraPlayer could not print the QR code." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    Private Function GenerateSongbookQrCodeBitmap(QrText As String, PixelsPerModule As Integer) As Bitmap
        ' Callers check for a blank link first, so this guard only fires on other use; the
        ' handlers' Catch blocks turn it into an error dialog.
        If String.IsNullOrWhiteSpace(QrText) Then Throw New ArgumentException("QR text cannot be blank.")

        Using QRGenerator As New QRCodeGenerator()
            ' ECC level Q lets roughly a quarter of the symbol be damaged or covered and still
            ' scan; a requested version of -1 lets QRCoder pick the smallest version that fits the
            ' text.
            Using QrData As QRCodeData = QRGenerator.CreateQrCode(QrText, QRCodeGenerator.ECCLevel.Q, False, False, QRCodeGenerator.EciMode.[Default], -1)
                Using Qr As New QRCode(QrData)
                    ' The returned Bitmap belongs to the caller, which must dispose it; the
                    ' generator and data objects can be disposed safely once it exists.
                    Return Qr.GetGraphic(PixelsPerModule, Color.Black, Color.White, True)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Example: "  Rock &amp; Roll: Bar " trims, has the invalid ':' replaced, has spaces turned to
    ''' underscores, giving "Rock_&amp;_Roll__Bar", and then collapses to "Rock_&amp;_Roll_Bar".
    ''' Input made only of invalid characters ends up as an empty string.
    ''' </summary>
    Private Function SanitiseQrFileNamePart(InputText As String) As String
        Dim Result As String = If(InputText, "").Trim()

        If String.IsNullOrWhiteSpace(Result) Then Result = "venue"

        For Each Ch In Path.GetInvalidFileNameChars()
            Result = Result.Replace(Ch, "_"c)
        Next

        Result = Result.Replace(" ", "_")

        ' Each pass shortens the string, so the loop always ends; runs of any length shrink to one
        ' underscore.
        While Result.Contains("__")
            Result = Result.Replace("__", "_")
        End While

        Return Result.Trim("_"c)
    End Function

    ''' <summary>
    ''' A venue chosen in the songbook venue picker takes precedence; with no selection the link is
    ''' for the venue currently active.
    ''' </summary>
    Private Function GetSongbookPublicLandingPageUrl() As String
        Dim SelectedVenue As DatabaseHelper.VenueSearchResult = GetSelectedSongbookVenue()
        Dim VenueIDForLink As Integer = If(SelectedVenue IsNot Nothing, SelectedVenue.VenueID, CurrentVenueID)

        Return GetSongbookPublicLandingPageUrlForVenue(VenueIDForLink)
    End Function

    ''' <summary>
    ''' Ignores the songbook picker selection and always uses the active venue.
    ''' </summary>
    Private Function GetActiveVenueSongbookPublicLandingPageUrl() As String
        Return GetSongbookPublicLandingPageUrlForVenue(CurrentVenueID)
    End Function

    ''' <summary>
    ''' Returns an empty string as soon as any gate fails, in this order: no venue, hosted features
    ''' unavailable while desktop mode is enabled, neither activation nor active online requests, no
    ''' cached songbook assignment, then missing URL parts.
    ''' </summary>
    Private Function GetSongbookPublicLandingPageUrlForVenue(VenueIDForLink As Integer) As String
        If VenueIDForLink <= 0 Then
            Return ""
        End If

        If CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso Not CommercialOnlineV4HostedFeaturesAvailable() Then
            Return ""
        End If

        If Not CommercialOnlineV4IsActivated() AndAlso Not CurrentVenueOnlineRequestsAreActive() Then
            Return ""
        End If

        ' Comes from the local settings cache, not the server, so the link reflects the last
        ' assignment saved through CacheVenueSongbookAssignment.
        Dim AssignedSongbookID As Integer = GetCachedVenueSongbookAssignmentID(VenueIDForLink)

        If AssignedSongbookID <= 0 Then
            Return ""
        End If

        Dim ApiBaseUrl As String = DatabaseHelper.GetOnlineRequestsApiBaseUrl()
        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(VenueIDForLink)

        ' The activated path needs only a venue code and ignores the API base URL; the venue code
        ' is trimmed and upper-cased, so " ab12 " becomes "AB12".
        If CommercialOnlineV4IsActivated() Then
            If String.IsNullOrWhiteSpace(VenueCode) Then
                Return ""
            End If

            Return "https://songbook-links.example/karaplayer-v4/venue.php?v=" & Uri.EscapeDataString(VenueCode.Trim().ToUpperInvariant())
        End If

        ' The non-activated path needs both the API base and the venue code, and uses the code
        ' exactly as stored.
        If String.IsNullOrWhiteSpace(ApiBaseUrl) OrElse String.IsNullOrWhiteSpace(VenueCode) Then
            Return ""
        End If

        Dim PublicBaseUrl As String = ApiBaseUrl.Trim()
        If PublicBaseUrl.EndsWith("/") Then
            PublicBaseUrl = PublicBaseUrl.Substring(0, PublicBaseUrl.Length - 1)
        End If

        If PublicBaseUrl.EndsWith("/api", StringComparison.OrdinalIgnoreCase) Then
            PublicBaseUrl = PublicBaseUrl.Substring(0, PublicBaseUrl.Length - 4)
        End If

        Return PublicBaseUrl & "/venue.php?v=" & Uri.EscapeDataString(VenueCode)
    End Function

    ''' <summary>
    ''' Rows are loaded before the save dialog opens, so an empty songbook warns without asking for
    ''' a file name.
    ''' </summary>
    Private Sub cmdSongbookExportCsv_Click(sender As Object, e As EventArgs)
        Try
            Dim ExportRows As List(Of DatabaseHelper.SongbookCsvExportRow) = DatabaseHelper.GetFullSongbookCsvExportRows()

            If ExportRows Is Nothing OrElse ExportRows.Count = 0 Then
                frmKaraPlayerDialog.ShowWarning(Me, "Export Full Songbook CSV", "No available karaoke tracks were found to export.", "OK")
                Return
            End If

            Using SaveDialog As New SaveFileDialog()
                SaveDialog.Title = "Export Full Songbook CSV"
                SaveDialog.Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"
                SaveDialog.DefaultExt = "csv"
                SaveDialog.AddExtension = True
                SaveDialog.OverwritePrompt = True
                ' Timestamped default name keeps repeated exports from suggesting the same file.
                SaveDialog.FileName = "KaraPlayer Full Songbook " & DateTime.Now.ToString("yyyy-MM-dd HHmm") & ".csv"

                If SaveDialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If

                Dim CsvText As String = BuildFullSongbookCsvText(ExportRows)

                ' The UTF8Encoding(True) instance writes a byte order mark, which lets spreadsheet
                ' programs detect UTF-8 artist and title text.
                File.WriteAllText(
                    SaveDialog.FileName,
                    CsvText,
                    New UTF8Encoding(True)
                )

                ' The status label may not exist on this form instance, so it is only updated when
                ' present.
                If lblSongbookStatus IsNot Nothing Then
                    lblSongbookStatus.Text = "Exported " & ExportRows.Count.ToString() & " songbook rows to CSV."
                End If

                frmKaraPlayerDialog.ShowInformation(
                    Me,
                    "Export Full Songbook CSV",
                    "Songbook CSV exported successfully." & Environment.NewLine & Environment.NewLine &
                    "Rows exported: " & ExportRows.Count.ToString() & Environment.NewLine & Environment.NewLine &
                    SaveDialog.FileName,
                    "OK"
                )
            End Using
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(
                Me,
                "Export Full Songbook CSV Error",
                "KaraPlayer could not export the full songbook CSV." & Environment.NewLine & Environment.NewLine &
                ex.Message,
                "OK"
            )
        End Try
    End Sub

    ''' <summary>
    ''' Each line ends with Environment.NewLine via AppendLine; Nothing rows are skipped, and a
    ''' Nothing list yields a header-only CSV.
    ''' </summary>
    Private Function BuildFullSongbookCsvText(ExportRows As List(Of DatabaseHelper.SongbookCsvExportRow)) As String
        Dim Csv As New StringBuilder()

        ' Use a traditional CSV header with no spaces around the commas.
        ' Spaces after commas can cause strict CSV importers to treat
        ' the second column as " Artist" rather than "Artist", which
        ' prevents header-name column detection from working correctly.
        Csv.AppendLine("DiscID,Artist,Title")

        If ExportRows IsNot Nothing Then
            For Each Row In ExportRows
                If Row Is Nothing Then Continue For

                Csv.AppendLine(
                    EscapeCsvValue(Row.DiscID) & "," &
                    EscapeCsvValue(Row.Artist) & "," &
                    EscapeCsvValue(Row.Title)
                )
            Next
        End If

        Return Csv.ToString()
    End Function

    ''' <summary>
    ''' Values are quoted only when they hold a comma, quote, CR or LF. Example: He said "hi", ok
    ''' becomes "He said ""hi"", ok". Nothing becomes an empty field.
    ''' </summary>
    Private Function EscapeCsvValue(InputText As String) As String
        Dim Result As String = If(InputText, "")
        Dim NeedsQuotes As Boolean = Result.Contains(",") OrElse
                                     Result.Contains(ControlChars.Quote) OrElse
                                     Result.Contains(ControlChars.Cr) OrElse
                                     Result.Contains(ControlChars.Lf)

        ' Doubling runs on every value but only changes text that has a quote, and such text is
        ' always wrapped in quotes.
        Result = Result.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)

        If NeedsQuotes Then
            Return ControlChars.Quote & Result & ControlChars.Quote
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Returns the first entry, in list order, that is either flagged IsMaster or named "Master
    ''' Songbook" (trimmed, any case); Nothing when there is no list or no match.
    ''' </summary>
    Private Function FindMasterOnlineSongbook() As OnlineSongbookSummary
        If CurrentOnlineSongbooks Is Nothing Then Return Nothing

        For Each Songbook In CurrentOnlineSongbooks
            If Songbook Is Nothing Then Continue For
            If Not Songbook.IsMaster AndAlso Not String.Equals((If(Songbook.SongbookName, "")).Trim(), "Master Songbook", StringComparison.OrdinalIgnoreCase) Then Continue For

            Return Songbook
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Follows the same gate order as GetSongbookPublicLandingPageUrlForVenue for the active venue,
    ''' so the message names the first reason a link would be empty; the last line covers the case
    ''' where every check passes but the venue code or API base is missing.
    ''' </summary>
    Private Function GetAudienceQrCodeUnavailableStatusText() As String
        If CommercialOnlineV4AccountActionRequired() Then
            Return GetCommercialOnlineV4MarketingMessage()
        End If

        If CurrentVenueID <= 0 Then
            Return "QR settings saved, but no venue is selected."
        End If

        If Not CommercialOnlineV4IsActivated() AndAlso Not CurrentVenueOnlineRequestsAreActive() Then
            Return "QR settings saved, but online requests are not active for the current venue."
        End If

        Dim AssignedSongbookID As Integer = GetCachedVenueSongbookAssignmentID(CurrentVenueID)

        If AssignedSongbookID <= 0 Then
            Return "QR settings saved, but no songbook is assigned to the current venue."
        End If

        Return "QR settings saved, but the current venue link is incomplete."
    End Function

    ''' <summary>
    ''' Venue 12 maps to the setting name "VenueSongbookAssignmentID:12".
    ''' </summary>
    Private Function GetVenueSongbookAssignmentSettingName(VenueID As Integer) As String
        Return "VenueSongbookAssignmentID:" & VenueID.ToString()
    End Function

    ''' <summary>
    ''' Missing or non-numeric settings give 0, and negative stored values are clamped to 0; callers
    ''' treat 0 as "no songbook assigned".
    ''' </summary>
    Private Function GetCachedVenueSongbookAssignmentID(VenueID As Integer) As Integer
        If VenueID <= 0 Then Return 0

        Dim SavedValue As String = DatabaseHelper.GetSettingValue(GetVenueSongbookAssignmentSettingName(VenueID))
        Dim ParsedValue As Integer = 0

        If Not Integer.TryParse(SavedValue, ParsedValue) Then
            Return 0
        End If

        Return Math.Max(0, ParsedValue)
    End Function

    ''' <summary>
    ''' A negative songbook ID is stored as "0", which clears the assignment for later reads;
    ''' non-positive venue IDs are ignored.
    ''' </summary>
    Private Sub CacheVenueSongbookAssignment(VenueID As Integer, SongbookID As Integer)
        If VenueID <= 0 Then Return

        DatabaseHelper.SaveSettingValue(GetVenueSongbookAssignmentSettingName(VenueID), Math.Max(0, SongbookID).ToString())
    End Sub

    ''' <summary>
    ''' Any response whose Success ends up false is turned into an InvalidOperationException
    ''' carrying the server message, or generic text when that message is blank.
    ''' </summary>
    Private Function ReadMasterSongbookUploadApiResponse(ResponseText As String) As MasterSongbookUploadApiResult
        Try
            Using Doc As JsonDocument = JsonDocument.Parse(ResponseText)
                Dim Root As JsonElement = Doc.RootElement

                Dim Result As New MasterSongbookUploadApiResult()

                Dim SuccessElement As JsonElement
                If Root.TryGetProperty("success", SuccessElement) Then
                    Result.Success = SuccessElement.GetBoolean()
                End If

                Dim MessageElement As JsonElement
                If Root.TryGetProperty("message", MessageElement) Then
                    Result.Message = If(MessageElement.GetString(), "")
                End If

                Dim DataElement As JsonElement
                ' Counts are read only when "data" is a JSON object; otherwise they keep the
                ' result type's defaults.
                If Root.TryGetProperty("data", DataElement) AndAlso DataElement.ValueKind = JsonValueKind.Object Then
                    Result.ReceivedCount = GetJsonInteger(DataElement, "received_count")
                    Result.InsertedCount = GetJsonInteger(DataElement, "inserted_count")
                    Result.DuplicateCount = GetJsonInteger(DataElement, "duplicate_count")
                    Result.SkippedCount = GetJsonInteger(DataElement, "skipped_count")
                    Result.TotalInsertedCount = GetJsonInteger(DataElement, "total_inserted_count")
                End If

                If Not Result.Success Then
                    If String.IsNullOrWhiteSpace(Result.Message) Then
                        Result.Message = "The songbook upload API returned an error."
                    End If

                    ' This exception is not a JsonException, so it passes the Catch below
                    ' unchanged.
                    Throw New InvalidOperationException(Result.Message)
                End If

                Return Result
            End Using
        Catch ex As JsonException
            ' The raw response text is included so a server error page can be seen in the error
            ' dialog.
            Throw New InvalidOperationException("The songbook upload response was not valid JSON." & Environment.NewLine & Environment.NewLine & ResponseText)
        End Try
    End Function

    Private Function BuildMasterSongbookUploadUrl(ApiBaseUrl As String, ApiKey As String, VenueCode As String) As String
        Dim BaseUrl As String = (If(ApiBaseUrl, "")).Trim()

        If BaseUrl.EndsWith("/") Then
            BaseUrl = BaseUrl.Substring(0, BaseUrl.Length - 1)
        End If

        Dim EndpointUrl As String = BaseUrl & "/upload_master_songbook.php?key=" & Uri.EscapeDataString((If(ApiKey, "")).Trim())

        If Not String.IsNullOrWhiteSpace(VenueCode) Then
            EndpointUrl &= "&venue_code=" & Uri.EscapeDataString(VenueCode.Trim().ToUpperInvariant())
        End If

        Return EndpointUrl
    End Function

    ''' <summary>
    ''' The panel is created only on the first call and reused afterwards; later calls just update
    ''' the text, reposition it and raise it.
    ''' </summary>
    Private Sub ShowPresenterStartupOverlay(StatusText As String)
        If pnlPresenterStartupOverlay Is Nothing Then
            Dim Splash As New PresenterStartupSplashPanel() With {
                .Name = "pnlPresenterStartupOverlay",
                .Dock = DockStyle.None,
                .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom,
                .Visible = False,
                .BackColor = Color.Black
            }

            Dim SplashPath As String = IO.Path.Combine(Application.StartupPath, "Resources", "Splash", "karaplayer_splash_background.png")
            If IO.File.Exists(SplashPath) Then
                Try
                    ' The file is opened with shared read/write, and the image is copied into a
                    ' new Bitmap, so the stream can close and the file is not held open while the
                    ' splash is shown.
                    Using SplashStream As New IO.FileStream(SplashPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                        Using LoadedImage As Image = Image.FromStream(SplashStream)
                            Splash.SplashImage = New Bitmap(LoadedImage)
                        End Using
                    End Using
                Catch
                    ' A missing or unreadable image leaves a plain black splash, so startup
                    ' continues without it.
                    Splash.SplashImage = Nothing
                    Splash.BackColor = Color.Black
                End Try
            End If

            pnlPresenterStartupOverlay = Splash
            ' The splash panel draws its own status text, so the label reference is cleared and
            ' UpdatePresenterStartupOverlay uses the panel path.
            lblPresenterStartupOverlay = Nothing
            Me.Controls.Add(pnlPresenterStartupOverlay)

            PositionPresenterStartupOverlay()
        End If

        Dim SplashPanel As PresenterStartupSplashPanel = TryCast(pnlPresenterStartupOverlay, PresenterStartupSplashPanel)
        If SplashPanel IsNot Nothing Then
            ' Nothing falls back to "Starting KaraPlayer." here and in
            ' UpdatePresenterStartupOverlay.
            SplashPanel.StatusText = If(StatusText, "Starting KaraPlayer.")
        End If

        PositionPresenterStartupOverlay()

        pnlPresenterStartupOverlay.Visible = True
        pnlPresenterStartupOverlay.BringToFront()
        pnlPresenterStartupOverlay.Invalidate()
        ' Refresh paints at once rather than waiting for the message loop, so the splash appears
        ' even while startup work keeps the UI thread busy.
        pnlPresenterStartupOverlay.Refresh()
    End Sub

    ''' <summary>
    ''' Does nothing until ShowPresenterStartupOverlay has created the panel; the label branch is
    ''' only used when the panel is not a PresenterStartupSplashPanel.
    ''' </summary>
    Private Sub UpdatePresenterStartupOverlay(StatusText As String)
        If pnlPresenterStartupOverlay Is Nothing Then Return

        Dim SplashPanel As PresenterStartupSplashPanel = TryCast(pnlPresenterStartupOverlay, PresenterStartupSplashPanel)
        If SplashPanel IsNot Nothing Then
            SplashPanel.StatusText = If(StatusText, "Starting KaraPlayer.")
            Return
        End If

        If lblPresenterStartupOverlay IsNot Nothing Then
            lblPresenterStartupOverlay.Text = If(StatusText, "Starting KaraPlayer.")
            lblPresenterStartupOverlay.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The panel is hidden, not disposed, so a later ShowPresenterStartupOverlay reuses it along
    ''' with its loaded image.
    ''' </summary>
    Private Sub HidePresenterStartupOverlay()
        If pnlPresenterStartupOverlay IsNot Nothing Then
            pnlPresenterStartupOverlay.Visible = False
        End If
    End Sub

    Private Sub SetMainTabControlVisibleForStartup(IsVisible As Boolean)
        Dim MainTabs As TabControl = GetPresenterMainTabControl()
        If MainTabs Is Nothing Then Return

        MainTabs.Visible = IsVisible

        ' Showing or hiding the tabs can change layout and stacking, so a visible overlay is
        ' resized and raised again to stay on top.
        If pnlPresenterStartupOverlay IsNot Nothing AndAlso pnlPresenterStartupOverlay.Visible Then
            PositionPresenterStartupOverlay()
            pnlPresenterStartupOverlay.BringToFront()
            pnlPresenterStartupOverlay.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Bounds fall back from the client area, to the form size at the origin, to the primary screen
    ''' size at the origin, so the panel gets a non-empty size even before the form has been laid
    ''' out.
    ''' </summary>
    Private Sub PositionPresenterStartupOverlay()
        If pnlPresenterStartupOverlay Is Nothing Then Return

        Dim OverlayBounds As Rectangle = Me.ClientRectangle

        If OverlayBounds.Width <= 0 OrElse OverlayBounds.Height <= 0 Then
            OverlayBounds = New Rectangle(Point.Empty, Me.Size)
        End If

        If OverlayBounds.Width <= 0 OrElse OverlayBounds.Height <= 0 Then
            OverlayBounds = Screen.PrimaryScreen.Bounds
            OverlayBounds.Location = Point.Empty
        End If

        ' This panel is a child of the Form, so its coordinates must be
        ' relative to the form's client area, not desktop/screen coordinates.
        pnlPresenterStartupOverlay.Dock = DockStyle.None
        pnlPresenterStartupOverlay.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom

        ' Bounds are assigned only when they differ, avoiding a needless layout pass and repaint
        ' on repeated calls.
        If pnlPresenterStartupOverlay.Bounds <> OverlayBounds Then
            pnlPresenterStartupOverlay.Bounds = OverlayBounds
        End If

        pnlPresenterStartupOverlay.BringToFront()
    End Sub

    ''' <summary>
    ''' The main tab control is found as the parent of the queue tab, or else the settings tab;
    ''' Nothing when neither page sits in a TabControl.
    ''' </summary>
    Private Function GetPresenterMainTabControl() As TabControl
        If tabQueue IsNot Nothing Then
            Dim ParentTabs As TabControl = TryCast(tabQueue.Parent, TabControl)
            If ParentTabs IsNot Nothing Then Return ParentTabs
        End If

        If tabSettings IsNot Nothing Then
            Dim ParentTabs As TabControl = TryCast(tabSettings.Parent, TabControl)
            If ParentTabs IsNot Nothing Then Return ParentTabs
        End If

        Return Nothing
    End Function

End Class

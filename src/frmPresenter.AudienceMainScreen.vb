' Drives the audience main screen from the presenter form: it styles and lays out the live
' audience button panel, scrolls a one-line preview of the current audience message, and decides
' what the audience display and the presenter's mini player show (overlay text, video, lyrics,
' idle background, QR code and ticker). Button handlers change shared state
' (CurrentAudienceMainDisplayMode, CurrentAudienceMessage, AudienceTickerClearedByPresenter and
' the next-singer tracking fields), then call RefreshAudienceOutputState,
' UpdateAudienceMainScreenButtonStates and UpdateAudienceTicker in that order so both screens and
' the buttons agree. AudienceDisplay is the open audience window or Nothing, and is cleared when
' that window closes. The settings tab gets a preferred panel width and a coalesced relayout when
' it is resized.
Partial Public Class frmPresenter
    Inherits Form

#Region "Fields"


#End Region

#Region "Audience Main Screen Queue Management"
#End Region

#Region "Audience Screen Preview"
#End Region

#Region "Custom Messages Subs"
    ''' <summary>
    ''' Gives one audience button the management theme's flat styling. Colours are chosen from the
    ''' button's Enabled value at the time of the call, so this must run again after Enabled
    ''' changes, as UpdateAudienceMainScreenButtonStates does. A Nothing button is ignored.
    ''' </summary>
    Private Sub PrepareAudienceScreenButton(ByVal ButtonControl As Button)

        If ButtonControl Is Nothing Then
            Exit Sub
        End If

        Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)

        ButtonControl.Dock = DockStyle.Fill
        ButtonControl.Margin = New Padding(4)
        ButtonControl.Font = New Font("Arial Narrow", 11, FontStyle.Regular)
        ButtonControl.FlatStyle = FlatStyle.Flat
        ButtonControl.FlatAppearance.BorderSize = 1
        ButtonControl.UseVisualStyleBackColor = False

        ' Enabled buttons get the secondary-button colours; disabled ones take the panel border
        ' colour, so their outline blends into the panel.
        If ButtonControl.Enabled Then
            ButtonControl.BackColor = Palette.SecondaryButtonBackColour
            ButtonControl.ForeColor = Palette.SecondaryButtonTextColour
            ButtonControl.FlatAppearance.BorderColor = Palette.ButtonBorderColour
        Else
            ButtonControl.BackColor = Palette.DisabledBackColour
            ButtonControl.ForeColor = Palette.DisabledTextColour
            ButtonControl.FlatAppearance.BorderColor = Palette.PanelBorderColour
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the two-column, four-row grid that holds the audience buttons and restyles the
    ''' message preview and the four buttons at the current scale. The grid is found as
    ''' cmdShowAudience's parent, so nothing happens unless that button sits directly in a
    ''' TableLayoutPanel.
    ''' </summary>
    Private Sub ApplySimpleLiveAudienceControlsPanelScaling()

        If cmdShowAudience Is Nothing OrElse cmdShowAudience.IsDisposed Then
            Exit Sub
        End If

        Dim ButtonsLayoutPanel As TableLayoutPanel = TryCast(cmdShowAudience.Parent, TableLayoutPanel)

        If ButtonsLayoutPanel Is Nothing OrElse ButtonsLayoutPanel.IsDisposed Then
            Exit Sub
        End If

        Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)

        ' The enclosing GroupBox is optional; only its padding is changed.
        Dim ParentGroupBox As GroupBox = TryCast(ButtonsLayoutPanel.Parent, GroupBox)

        If ParentGroupBox IsNot Nothing AndAlso Not ParentGroupBox.IsDisposed Then
            ParentGroupBox.Padding = New Padding(ScaleLiveButtonPadding(4))
        End If

        ' Keep this panel compact so the Live grid below has as much room as possible.
        Dim TopRowHeight As Integer = Math.Max(LiveFillMusicModeRowHeight, ScaleLiveButtonHeight(42))
        ' Audience button rows never fall below 32 pixels: if ScaleLiveButtonHeight(46) returned
        ' 28, the row would still be 32.
        Dim AudienceButtonRowHeight As Integer = Math.Max(32, ScaleLiveButtonHeight(46))

        ' Layout is suspended so the many property changes below cause one layout pass, in the
        ' Finally block.
        ButtonsLayoutPanel.SuspendLayout()

        Try
            ButtonsLayoutPanel.Dock = DockStyle.Fill
            ButtonsLayoutPanel.Padding = New Padding(0)
            ButtonsLayoutPanel.Margin = New Padding(0)
            ButtonsLayoutPanel.ColumnCount = 2
            ' Styles are cleared before they are added because this method runs on every
            ' button-state update; without clearing, each call would add more styles.
            ButtonsLayoutPanel.ColumnStyles.Clear()
            ButtonsLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            ButtonsLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            ButtonsLayoutPanel.RowCount = 4
            ButtonsLayoutPanel.RowStyles.Clear()
            ButtonsLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, TopRowHeight))
            ButtonsLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, AudienceButtonRowHeight))
            ButtonsLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, AudienceButtonRowHeight))
            ' The fourth row takes all the height left after the three fixed rows.
            ButtonsLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            If pnlAudienceMessagePreview IsNot Nothing AndAlso Not pnlAudienceMessagePreview.IsDisposed Then
                pnlAudienceMessagePreview.Margin = New Padding(ScaleLiveButtonPadding(2))
                pnlAudienceMessagePreview.Padding = New Padding(0)
                pnlAudienceMessagePreview.BackColor = Palette.PanelBackColour
                pnlAudienceMessagePreview.ForeColor = Palette.BodyTextColour
                pnlAudienceMessagePreview.Invalidate()
            End If

            If lblAudienceMessagePreview IsNot Nothing AndAlso Not lblAudienceMessagePreview.IsDisposed Then
                lblAudienceMessagePreview.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(LiveAudienceMessagePreviewFontSize), FontStyle.Regular)
                lblAudienceMessagePreview.BackColor = Palette.PanelBackColour
                lblAudienceMessagePreview.ForeColor = Palette.BodyTextColour
                lblAudienceMessagePreview.Invalidate()
            End If

            ' Buttons are checked one by one below, so a missing or disposed button skips only its
            ' own styling.
            Dim AudienceButtons As New List(Of Button) From {
                cmdShowAudience,
                cmdShowNextSinger,
                cmdShowAudienceMessage,
                cmdClearAudienceMainScreen
            }

            For Each AudienceButton As Button In AudienceButtons

                If AudienceButton Is Nothing OrElse AudienceButton.IsDisposed Then
                    Continue For
                End If

                AudienceButton.Dock = DockStyle.Fill
                AudienceButton.Margin = New Padding(ScaleLiveButtonPadding(2))
                AudienceButton.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(13), FontStyle.Regular)
                AudienceButton.Padding = New Padding(0)
                AudienceButton.TextAlign = ContentAlignment.MiddleCenter

            Next

        Finally
            ' Layout resumes in Finally, so the panel is not left suspended if a property set
            ' throws.
            ButtonsLayoutPanel.ResumeLayout(True)
        End Try

        ' Row heights and fonts may have changed, so the preview label is centred again and its
        ' need to scroll is checked, starting with the text visible at the left.
        ResetAudienceMessagePreviewPosition(True)

    End Sub

    ''' <summary>
    ''' Newlines become spaces so a multi-line message previews as one line. A blank message shows a
    ''' placeholder. The position is then reset because the new text may change whether the label
    ''' has to scroll.
    ''' </summary>
    Private Sub UpdateLiveAudienceMessagePreview()

        If pnlAudienceMessagePreview Is Nothing OrElse lblAudienceMessagePreview Is Nothing Then
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(CurrentAudienceMessage) Then
            lblAudienceMessagePreview.Text = "No audience message selected."
        Else
            lblAudienceMessagePreview.Text = CurrentAudienceMessage.Replace(Environment.NewLine, " ")
        End If

        ResetAudienceMessagePreviewPosition(True)

    End Sub

    ''' <summary>
    ''' Centres the label vertically, then either parks it at a left offset of 6 with the timer
    ''' stopped, or starts scrolling. ShowImmediately True starts the scroll at 6 so the text is
    ''' readable at once; False starts it at the panel's right edge so the text slides in from the
    ''' right.
    ''' </summary>
    Private Sub ResetAudienceMessagePreviewPosition(Optional ShowImmediately As Boolean = False)

        If pnlAudienceMessagePreview Is Nothing OrElse lblAudienceMessagePreview Is Nothing Then
            Exit Sub
        End If

        ' Example: a panel client height of 30 and a label height of 20 give Top 5. A label taller
        ' than the panel is clamped to Top 0.
        lblAudienceMessagePreview.Top = Math.Max(0, CInt((pnlAudienceMessagePreview.ClientSize.Height - lblAudienceMessagePreview.Height) / 2))

        If Not AudienceMessagePreviewNeedsScrolling() Then
            AudienceMessagePreviewLeft = 6
            lblAudienceMessagePreview.Left = AudienceMessagePreviewLeft

            If tmrAudienceMessagePreview IsNot Nothing Then
                tmrAudienceMessagePreview.Enabled = False
            End If

            Exit Sub
        End If

        If ShowImmediately Then
            AudienceMessagePreviewLeft = 6
        Else
            AudienceMessagePreviewLeft = pnlAudienceMessagePreview.ClientSize.Width
        End If

        lblAudienceMessagePreview.Left = AudienceMessagePreviewLeft

        If tmrAudienceMessagePreview IsNot Nothing Then
            tmrAudienceMessagePreview.Enabled = True
        End If

    End Sub

    Private Function AudienceMessagePreviewNeedsScrolling() As Boolean

        If pnlAudienceMessagePreview Is Nothing OrElse lblAudienceMessagePreview Is Nothing Then
            Return False
        End If

        ' Leaves 6 pixels on each side, matching the left offset of 6 used when parked. With a
        ' panel 200 wide, a 190-wide label scrolls (190 > 188) and a 188-wide one does not.
        Return lblAudienceMessagePreview.Width > (pnlAudienceMessagePreview.ClientSize.Width - 12)

    End Function

    ''' <summary>
    ''' Each tick moves the label 2 pixels left. Once its right edge passes 0, it restarts from the
    ''' panel's right edge. If the text now fits, for example after a resize, the label is parked
    ''' and the timer stops.
    ''' </summary>
    Private Sub tmrAudienceMessagePreview_Tick(sender As Object, e As EventArgs)

        If pnlAudienceMessagePreview Is Nothing OrElse lblAudienceMessagePreview Is Nothing Then
            Exit Sub
        End If

        If Not AudienceMessagePreviewNeedsScrolling() Then
            ResetAudienceMessagePreviewPosition(True)
            Exit Sub
        End If

        ' The position is kept in AudienceMessagePreviewLeft and copied to the label, so a reset
        ' and a tick always work from the same value.
        AudienceMessagePreviewLeft -= 2
        lblAudienceMessagePreview.Left = AudienceMessagePreviewLeft

        If lblAudienceMessagePreview.Right < 0 Then
            ResetAudienceMessagePreviewPosition(False)
        End If

    End Sub

    ''' <summary>
    ''' A resize can change whether the text fits, so scrolling is checked again from the readable
    ''' start position.
    ''' </summary>
    Private Sub pnlAudienceMessagePreview_Resize(sender As Object, e As EventArgs)
        ResetAudienceMessagePreviewPosition(True)
    End Sub

    ''' <summary>
    ''' Works out what both screens show. Overlay text exists only outside karaoke playback, when
    ''' the mode is NextSinger or CustomMessage and the text is not blank. Video and lyrics never
    ''' show together, and both are suppressed by the idle background or an overlay. The result goes
    ''' to the presenter preview, to the audience display if it is open, then to the mini-player
    ''' state and the ticker.
    ''' </summary>
    Private Sub RefreshAudienceOutputState()

        Dim OverlayText As String = ""
        Dim ShowOverlay As Boolean = False

        ' The presenter overlay is only used for next-singer and custom-message text.
        ' It must never survive into karaoke playback.
        If Not IsKaraokePlaybackActive() Then

            Select Case CurrentAudienceMainDisplayMode

                Case AudienceMainDisplayMode.NextSinger
                    OverlayText = GetNextSingerMainScreenText()
                    ShowOverlay = Not String.IsNullOrWhiteSpace(OverlayText)

                Case AudienceMainDisplayMode.CustomMessage
                    OverlayText = CurrentAudienceMessage
                    ShowOverlay = Not String.IsNullOrWhiteSpace(OverlayText)

            End Select

        End If

        Dim ShowIdleBackground As Boolean = GetAudienceIdleBackgroundShouldBeVisible()
        ' Example: no idle background, a video loaded and no overlay show the video and hide the
        ' lyrics. Adding an overlay makes both False.
        Dim ShowAudienceVideo As Boolean = Not ShowIdleBackground AndAlso IsCurrentLoadedVideo() AndAlso Not ShowOverlay
        Dim ShowAudienceLyrics As Boolean = Not ShowIdleBackground AndAlso Not IsCurrentLoadedVideo() AndAlso Not ShowOverlay

        If lblMiniPlayerOverlay IsNot Nothing Then
            ' UseMnemonic is turned off so an "&" in a singer or song name is shown as text and
            ' not taken as an access-key marker.
            lblMiniPlayerOverlay.UseMnemonic = False
            lblMiniPlayerOverlay.Text = OverlayText
            lblMiniPlayerOverlay.Visible = ShowOverlay

            If ShowOverlay Then
                lblMiniPlayerOverlay.BringToFront()
            End If
        End If

        ' When a video is loaded but hidden by the idle background or an overlay, the presenter
        ' player is parked and the lyrics picture is hidden too, so nothing plays behind the
        ' overlay.
        If IsCurrentLoadedVideo() Then

            If ShowAudienceVideo Then
                ShowPresenterVideo()
            Else

                If PresenterVideoPlayer IsNot Nothing Then
                    ParkPresenterVideoPlayer()
                End If

                If picLyrics IsNot Nothing Then
                    picLyrics.Visible = False
                End If

            End If

        Else

            ' Without a loaded video, the lyrics picture follows ShowAudienceLyrics and the video
            ' player is parked whatever the other flags are.
            If picLyrics IsNot Nothing Then
                picLyrics.Visible = ShowAudienceLyrics
            End If

            If PresenterVideoPlayer IsNot Nothing Then
                ParkPresenterVideoPlayer()
            End If

        End If

        ' The audience window gets the same flags computed above, so it matches the presenter
        ' preview. The QR code decision is based on the idle-background flag.
        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
            AudienceDisplay.SetIdleBackgroundColour(CurrentAudienceIdleBackgroundColour)
            AudienceDisplay.SetVideoVisible(ShowAudienceVideo)
            AudienceDisplay.SetLyricsVisible(ShowAudienceLyrics)
            AudienceDisplay.SetIdleBackgroundActive(ShowIdleBackground)
            AudienceDisplay.SetIdleMessage(OverlayText, ShowOverlay)
            AudienceDisplay.SetIdleQrCodeActive(AudienceQrCodeShouldBeVisibleOnAudienceDisplay(ShowIdleBackground))
        End If

        ApplyMiniPlayerAudienceVisualState(OverlayText, ShowOverlay, ShowIdleBackground)
        ApplyMiniPlayerTickerSettings()
        ApplyMiniPlayerQrCodeState(ShowIdleBackground)
        UpdateAudienceTicker()

    End Sub

    ''' <summary>
    ''' The ticker is blank while the presenter has cleared it. ShowNextSingerOnAudienceMainScreen
    ''' and ShowCustomMessageOnAudienceMainScreen reset that flag, and
    ''' ClearAudienceMainScreenMessage sets it. The same text goes to the mini player and to the
    ''' open audience display.
    ''' </summary>
    Private Sub UpdateAudienceTicker()

        Dim TickerText As String = If(AudienceTickerClearedByPresenter, "", GetNextSingerTickerText())
        SetMiniPlayerTickerText(TickerText)

        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
            AudienceDisplay.SetTickerText(TickerText)
        End If

    End Sub

    ''' <summary>
    ''' Scans the queue grid in display order and builds text from the first row that
    ''' QueueEntryCanBeCalledOrDisplayedAsNextSinger accepts; a row whose bound item is not a
    ''' QueueEntrySummary reaches that check as Nothing. Example: singer "A", song "X" and no artist
    ''' give "NEXT: A - X"; with artist "B" it is "NEXT: A - X by B".
    ''' </summary>
    Private Function GetNextSingerTickerText() As String

        ' An empty grid returns early; the loop would also end with "".
        If grdSingerQueue.Rows.Count = 0 Then
            Return ""
        End If

        For Each Row As DataGridViewRow In grdSingerQueue.Rows
            Dim SummaryEntry As DatabaseHelper.QueueEntrySummary = TryCast(Row.DataBoundItem, DatabaseHelper.QueueEntrySummary)

            If QueueEntryCanBeCalledOrDisplayedAsNextSinger(SummaryEntry) Then
                Dim Singer As String = If(SummaryEntry.Singer, "").Trim()
                Dim Song As String = If(SummaryEntry.Song, "").Trim()
                Dim Artist As String = If(SummaryEntry.Artist, "").Trim()

                Dim TickerText As String = "NEXT: " & Singer & " - " & Song

                If Not String.IsNullOrWhiteSpace(Artist) Then
                    TickerText &= " by " & Artist
                End If

                Return TickerText
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Does nothing during karaoke playback, in line with the button being disabled then. The
    ''' ticker-cleared flag is reset before the lookup, so it stays reset even when the "No Next
    ''' Singer" dialog is shown.
    ''' </summary>
    Private Sub ShowNextSingerOnAudienceMainScreen()

        If IsKaraokePlaybackActive() Then
            Exit Sub
        End If

        AudienceTickerClearedByPresenter = False

        Dim NextEntry As DatabaseHelper.QueueEntrySummary = GetFirstCallableDisplayedQueueEntry()

        If NextEntry Is Nothing Then

            frmKaraPlayerDialog.ShowInformation(Me, "No Next Singer", "There is no singer with a song assigned waiting in the queue.", "OK")

            Exit Sub

        End If

        ShowNextSingerOnAudienceMainScreenForQueueEntry(NextEntry, False)

    End Sub

    ''' <summary>
    ''' Builds the overlay as "NEXT SINGER", a blank line, the singer, a blank line, then the song.
    ''' The entry comes from GetAudienceMainScreenNextSingerQueueEntry, not from the first grid row
    ''' as the ticker does. An empty result makes RefreshAudienceOutputState hide the overlay.
    ''' </summary>
    Private Function GetNextSingerMainScreenText() As String

        Dim NextEntry As DatabaseHelper.QueueEntrySummary = GetAudienceMainScreenNextSingerQueueEntry()

        If NextEntry Is Nothing Then
            Return ""
        End If

        Dim Singer As String = NormaliseAudienceMainScreenQueueDisplayText(NextEntry.Singer)
        Dim Song As String = NormaliseAudienceMainScreenQueueDisplayText(NextEntry.Song)

        Return "NEXT SINGER" & Environment.NewLine & Environment.NewLine &
            Singer & Environment.NewLine & Environment.NewLine &
            Song

    End Function

    ''' <summary>
    ''' Turns stored names into display text: HTML entities are decoded, then percent tokens, then
    ''' underscore word tokens, then any remaining underscore becomes a space, and finally
    ''' whitespace is collapsed and control characters are dropped. Example: "AC%2FDC" gives
    ''' "AC/DC", and "Rock_amp_Roll" gives "Rock &amp; Roll".
    ''' </summary>
    Private Function NormaliseAudienceMainScreenQueueDisplayText(ByVal SourceText As String) As String

        Dim CleanText As String = If(SourceText, "")

        If CleanText.Length = 0 Then
            Return ""
        End If

        ' HTML entities are decoded first, so an encoded "&amp;" becomes "&" before the token
        ' replacements below run on the result.
        CleanText = Net.WebUtility.HtmlDecode(CleanText)

        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "%26", "&")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "%2D", "-")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "%2B", "+")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "%2F", "/")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "%27", "'")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "%28", "(")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "%29", ")")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "%2C", ",")

        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "_amp_", " & ")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "_dash_", " - ")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "_hyphen_", " - ")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "_plus_", " + ")
        CleanText = ReplaceAudienceMainScreenDisplayToken(CleanText, "_slash_", " / ")
        ' This must follow the word-token replacements; run earlier, "_amp_" would turn into " amp
        ' " and never be replaced.
        CleanText = CleanText.Replace("_"c, " "c)

        Dim Builder As New Text.StringBuilder(CleanText.Length)
        Dim LastCharacterWasSpace As Boolean = False

        ' Any run of whitespace, including tabs and newlines, becomes one space, and control
        ' characters are removed. Trim then drops a leading or trailing space, so "  A\t\tB "
        ' becomes "A B".
        For Each CurrentCharacter As Char In CleanText

            If Char.IsWhiteSpace(CurrentCharacter) Then

                If Not LastCharacterWasSpace Then
                    Builder.Append(" "c)
                    LastCharacterWasSpace = True
                End If

            ElseIf Not Char.IsControl(CurrentCharacter) Then

                Builder.Append(CurrentCharacter)
                LastCharacterWasSpace = False

            End If

        Next

        Return Builder.ToString().Trim()

    End Function

    ''' <summary>
    ''' The Visual Basic Replace function with CompareMethod.Text matches without regard to case, so
    ''' "%2f" and "_AMP_" are replaced as well.
    ''' </summary>
    Private Function ReplaceAudienceMainScreenDisplayToken(ByVal SourceText As String, ByVal Token As String, ByVal ReplacementText As String) As String
        Return Replace(SourceText, Token, ReplacementText, Compare:=CompareMethod.Text)
    End Function

    ''' <summary>
    ''' Needs a non-blank message; otherwise a dialog is shown and the mode is left unchanged. It is
    ''' not blocked during playback: the mode becomes CustomMessage, but RefreshAudienceOutputState
    ''' keeps the overlay hidden until playback is no longer active.
    ''' </summary>
    Private Sub ShowCustomMessageOnAudienceMainScreen()

        ' The ticker-cleared flag is reset before the message check, so it stays reset even when
        ' no message is selected.
        AudienceTickerClearedByPresenter = False

        If String.IsNullOrWhiteSpace(CurrentAudienceMessage) Then

            frmKaraPlayerDialog.ShowInformation(Me, "No Audience Message", "No audience-screen message has been selected." & Environment.NewLine & Environment.NewLine & "The editable messages are managed from the Audience Screen tab.", "OK")
            Exit Sub

        End If

        StopAudienceMainScreenNextSingerMessageAlternation(False)

        ' These next-singer fields are set to the same values here, in Hide and in Clear, so every
        ' way out of next-singer display leaves them alike.
        AudienceMainScreenNextSingerQueueEntryID = 0
        AudienceMainScreenNextSingerRequiresCalledStatus = True

        CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage
        RefreshAudienceOutputState()
        UpdateAudienceMainScreenButtonStates()
        UpdateAudienceTicker()

    End Sub

    ''' <summary>
    ''' Returns the screen to Normal mode. Unlike Show, it leaves the ticker-cleared flag as it is.
    ''' </summary>
    Private Sub HideCustomMessageOnAudienceMainScreen()

        StopAudienceMainScreenNextSingerMessageAlternation(False)

        AudienceMainScreenNextSingerQueueEntryID = 0
        AudienceMainScreenNextSingerRequiresCalledStatus = True

        CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.Normal
        RefreshAudienceOutputState()
        UpdateAudienceMainScreenButtonStates()
        UpdateAudienceTicker()

    End Sub

    ''' <summary>
    ''' Next-singer and clear buttons are disabled during karaoke playback. The message toggle is
    ''' always enabled, and its text follows the mode. The open/close text follows whether
    ''' AudienceDisplay is alive. Restyling comes after the Enabled changes because
    ''' PrepareAudienceScreenButton colours by Enabled, and the grid rescale also resets the preview
    ''' position.
    ''' </summary>
    Private Sub UpdateAudienceMainScreenButtonStates()

        Dim KaraokePlaybackActive As Boolean = IsKaraokePlaybackActive()

        If cmdShowNextSinger IsNot Nothing Then
            cmdShowNextSinger.Enabled = Not KaraokePlaybackActive
        End If

        If cmdShowAudienceMessage IsNot Nothing Then
            cmdShowAudienceMessage.Enabled = True
            If CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage Then
                cmdShowAudienceMessage.Text = "Hide Message"
            Else
                cmdShowAudienceMessage.Text = "Show Message"
            End If
        End If

        If cmdClearAudienceMainScreen IsNot Nothing Then
            cmdClearAudienceMainScreen.Enabled = Not KaraokePlaybackActive
        End If

        If cmdShowAudience IsNot Nothing Then

            If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
                cmdShowAudience.Text = "Close Audience Screen"
            Else
                cmdShowAudience.Text = "Open Audience Screen"
            End If

            cmdShowAudience.Enabled = True

        End If

        Dim AudienceButtonGroup As GroupBox = Nothing

        ' The group box is the button's grandparent (button, then TableLayoutPanel, then
        ' GroupBox), the same nesting ApplySimpleLiveAudienceControlsPanelScaling expects.
        If cmdShowAudience IsNot Nothing AndAlso cmdShowAudience.Parent IsNot Nothing AndAlso cmdShowAudience.Parent.Parent IsNot Nothing Then
            AudienceButtonGroup = TryCast(cmdShowAudience.Parent.Parent, GroupBox)
        End If

        If AudienceButtonGroup IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGroupBoxStyle(AudienceButtonGroup, KaraPlayerThemeArea.Management)
        End If

        PrepareAudienceScreenButton(cmdShowAudience)
        PrepareAudienceScreenButton(cmdShowNextSinger)
        PrepareAudienceScreenButton(cmdShowAudienceMessage)
        PrepareAudienceScreenButton(cmdClearAudienceMainScreen)
        ApplySimpleLiveAudienceControlsPanelScaling()

    End Sub

    ''' <summary>
    ''' Clears the main screen back to Normal. There is one exception: during karaoke playback, with
    ''' a non-blank message that is showing or alternating, the mode stays CustomMessage. Example:
    ''' playback active, message "Welcome", mode CustomMessage gives CustomMessage again. With
    ''' ClearTicker left True, the ticker stays blank until a Show call resets the flag.
    ''' </summary>
    Private Sub ClearAudienceMainScreenMessage(Optional ByVal ClearTicker As Boolean = True)

        Dim KaraokePlaybackActive As Boolean = IsKaraokePlaybackActive()

        ' This condition is worked out before the alternation is stopped below, so it uses the
        ' alternation state as it was at the start of the call.
        Dim ClearingPresenterCustomMessage As Boolean = KaraokePlaybackActive AndAlso
                                                        Not String.IsNullOrWhiteSpace(CurrentAudienceMessage) AndAlso
                                                        (CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage OrElse
                                                         AudienceMainScreenAlternatingActive)

        StopAudienceMainScreenNextSingerMessageAlternation(False)

        AudienceMainScreenNextSingerQueueEntryID = 0
        AudienceMainScreenNextSingerRequiresCalledStatus = True

        If ClearTicker Then
            AudienceTickerClearedByPresenter = True
        End If

        If ClearingPresenterCustomMessage Then
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage
        Else
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.Normal
        End If

        RefreshAudienceOutputState()
        UpdateAudienceMainScreenButtonStates()
        UpdateAudienceTicker()

    End Sub

    Private Sub cmdShowNextSinger_Click(sender As Object, e As EventArgs)

        ShowNextSingerOnAudienceMainScreen()

    End Sub

    ''' <summary>
    ''' The button toggles: in CustomMessage mode it hides the message, in any other mode it shows
    ''' it.
    ''' </summary>
    Private Sub cmdShowAudienceMessage_Click(sender As Object, e As EventArgs)

        If CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage Then
            HideCustomMessageOnAudienceMainScreen()
        Else
            ShowCustomMessageOnAudienceMainScreen()
        End If

    End Sub

    Private Sub cmdClearAudienceMainScreen_Click(sender As Object, e As EventArgs)

        ' Repeats the disabled state UpdateAudienceMainScreenButtonStates sets during playback, so
        ' a click that reaches this handler then does nothing.
        If IsKaraokePlaybackActive() Then
            Exit Sub
        End If

        ClearAudienceMainScreenMessage()

    End Sub

    ''' <summary>
    ''' Toggles the audience window. When it is open, the user confirms before it is closed and
    ''' released. When it is not, a new host is created, its close is watched, settings are applied,
    ''' and it starts on the current video position or the lyrics image.
    ''' </summary>
    Private Sub cmdShowAudience_Click(sender As Object, e As EventArgs) Handles cmdShowAudience.Click

        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then

            Dim ConfirmCloseResult As Boolean = frmKaraPlayerDialog.ShowConfirmation(Me, "Close Audience Screen", "Close the audience screen on the extended desktop?" & Environment.NewLine & Environment.NewLine & "This will only close the audience display. It will not stop karaoke playback, fill music, or the presenter screen.", "Close Audience Screen", "Keep Open", KaraPlayerDialogIcon.Warning)

            If Not ConfirmCloseResult Then
                ' On "Keep Open" the buttons are still refreshed so their text and styling match
                ' the open window.
                UpdateAudienceMainScreenButtonStates()
                Exit Sub
            End If

            ' Any exception from Close is swallowed, and the field is cleared either way, so the
            ' button then offers to open a new window.
            Try
                AudienceDisplay.Close()
            Catch
            End Try

            AudienceDisplay = Nothing

            UpdateAudienceMainScreenButtonStates()
            Exit Sub

        End If

        AudienceDisplay = New AudienceDisplayHost(False)
        ' The close handler queues its work onto the form's thread with BeginInvoke. It clears
        ' AudienceDisplay only if the field still holds the closed host, so a newer window opened
        ' in the meantime is kept. Nothing is queued once the form is disposed or has no handle.
        AddHandler AudienceDisplay.FormClosed,
            Sub(ClosedSender As Object, ClosedArgs As FormClosedEventArgs)
                Dim ClosedDisplay As AudienceDisplayHost = TryCast(ClosedSender, AudienceDisplayHost)

                Try
                    If Not IsDisposed AndAlso IsHandleCreated Then
                        BeginInvoke(New Action(Sub()
                                                   If AudienceDisplay Is ClosedDisplay Then
                                                       AudienceDisplay = Nothing
                                                   End If

                                                   UpdateAudienceMainScreenButtonStates()
                                               End Sub))
                    End If
                Catch
                End Try
            End Sub
        ' Screen, ticker and QR settings are sent both before and after ShowOnAudienceScreen, so
        ' the window has them when it appears and again once it is on screen.
        ApplyAudienceScreenSettingsToAudienceDisplay()
        ApplyAudienceTickerSettingsToAudienceDisplay()
        ApplyAudienceQrCodeSettingsToAudienceDisplay()
        AudienceDisplay.ShowOnAudienceScreen()
        ApplyAudienceScreenSettingsToAudienceDisplay()
        ApplyAudienceTickerSettingsToAudienceDisplay()
        ApplyAudienceQrCodeSettingsToAudienceDisplay()

        ' A loaded video is started on the audience window at the presenter's current position so
        ' the two stay in step; otherwise the lyrics image is rebuilt before the output state is
        ' refreshed.
        If IsCurrentLoadedVideo() AndAlso Not String.IsNullOrWhiteSpace(SelectedVideoPath) Then
            AudienceDisplay.PlayAudienceVideo(SelectedVideoPath, GetCurrentVideoPosition().TotalSeconds)
            RefreshAudienceOutputState()
        Else
            RefreshLyricsImage()
            RefreshAudienceOutputState()
        End If

        UpdateAudienceMainScreenButtonStates()

    End Sub

#End Region

#Region "Presenter Settings Sub"
    ''' <summary>
    ''' Gives each settings panel half the tab's width after 16-pixel margins, clamped to 500–840,
    ''' or 840 when there is no tab. Example: width 1200 gives usable 1184, then (1168)\2 = 584;
    ''' width 600 gives 500; width 2000 gives 984, capped at 840.
    ''' </summary>
    Private Function GetSettingsPanelPreferredWidth() As Integer

        If tabSettings Is Nothing Then
            Return 840
        End If

        Dim TabUsableWidth As Integer = Math.Max(500, tabSettings.ClientSize.Width - 16)
        Dim EachPanelWidth As Integer = Math.Max(500, (TabUsableWidth - 16) \ 2)

        Return Math.Max(500, Math.Min(840, EachPanelWidth))

    End Function

    ''' <summary>
    ''' The flag makes sure the resize handler is attached only once, however often this is called.
    ''' </summary>
    Private Sub EnsureSettingsTabResizeHandler()

        If SettingsTabResizeHandlerAttached OrElse tabSettings Is Nothing OrElse tabSettings.IsDisposed Then
            Exit Sub
        End If

        AddHandler tabSettings.Resize, AddressOf tabSettings_ResizeRelayout
        SettingsTabResizeHandlerAttached = True

    End Sub

    ''' <summary>
    ''' Merges bursts of resize events into one queued relayout. Events are ignored while a relayout
    ''' is pending, during startup layout, or when the size matches the last relayout. BeginInvoke
    ''' runs the relayout after the current messages; it clears the pending flag first and records
    ''' the size it handled.
    ''' </summary>
    Private Sub tabSettings_ResizeRelayout(sender As Object, e As EventArgs)

        If SettingsTabRelayoutPending OrElse
           PresenterStartupLayoutInProgress OrElse
           tabSettings Is Nothing OrElse
           tabSettings.IsDisposed OrElse
           Not tabSettings.IsHandleCreated Then
            Exit Sub
        End If

        Dim CurrentSize As Size = tabSettings.Size

        ' SettingsTabLastRelayoutSize is updated only when the queued relayout runs, so this
        ' compares against the last size actually laid out.
        If CurrentSize = SettingsTabLastRelayoutSize Then
            Exit Sub
        End If

        SettingsTabRelayoutPending = True

        tabSettings.BeginInvoke(CType(Sub()
                                          SettingsTabRelayoutPending = False
                                          SettingsTabLastRelayoutSize = CurrentSize

                                          If IsDisposed OrElse
                                             PresenterStartupLayoutInProgress OrElse
                                             tabSettings Is Nothing OrElse
                                             tabSettings.IsDisposed Then
                                              Exit Sub
                                          End If

                                          tabSettings.ResumeLayout(True)

                                      End Sub, MethodInvoker))

    End Sub

    ''' <summary>
    ''' Colours the settings tab from the management palette; without a tab, nothing changes.
    ''' </summary>
    Private Sub ApplySettingsTabAppearance()

        If tabSettings Is Nothing Then
            Exit Sub
        End If

        Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)

        tabSettings.BackColor = Palette.WindowBackColour
        tabSettings.ForeColor = Palette.BodyTextColour

    End Sub

#End Region

End Class

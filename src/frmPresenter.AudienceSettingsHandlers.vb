' Handles the presenter's audience-screen settings and its saved audience messages. The settings
' handlers change the Current* fields and their controls but only stage the change, except Apply
' and Reset, which call the Save routine and then push the result to the audience display. The
' message handlers keep the list box, the editor text, CurrentAudienceMessageID and the live
' CurrentAudienceMessage in step. IgnoreAudienceMessageSelectionChanged stops the selection
' handler from firing while selections are changed from code. SetCurrentAudienceMessage is the
' single point that stores the live message and refreshes the previews.
' BuildAudienceScreenControlsPanel creates the preview strip and the main-screen buttons that
' these routines update.
#Region "Imports"

Imports NAudio.Wave
Imports Microsoft.VisualBasic

#End Region

Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Resizes the mini-player QR code so it stays proportionate to the display area and docks cleanly in the chosen corner.
    ''' </summary>
    Private Sub ApplyMiniPlayerQrCodeLayout()
        ' Returns early while the controls do not exist yet or the panel has no area, so the size
        ' maths below never works from a zero or negative base.
        If picMiniPlayerQrCode Is Nothing OrElse pnlMiniPlayerDisplay Is Nothing Then Exit Sub
        If pnlMiniPlayerDisplay.ClientSize.Width <= 0 OrElse pnlMiniPlayerDisplay.ClientSize.Height <= 0 Then Exit Sub

        ' The shorter side sets the scale. In a 400x300 panel the base is 300, so the default
        ' factor gives 60 px, "Small" gives 45 px and "Large" gives 81 px.
        Dim BaseDimension As Integer = Math.Min(pnlMiniPlayerDisplay.ClientSize.Width, pnlMiniPlayerDisplay.ClientSize.Height)
        Dim QrSizeFactor As Double = 0.2
        Select Case CurrentAudienceQrCodeSize
            Case "Small"
                QrSizeFactor = 0.15
            Case "Large"
                QrSizeFactor = 0.27
        End Select

        ' The size is held between 42 and 130 px. A 200 px base with "Small" gives 30, which rises
        ' to 42, and a 600 px base with "Large" gives 162, which drops to 130.
        Dim QrSize As Integer = Math.Max(42, CInt(BaseDimension * QrSizeFactor))
        QrSize = Math.Min(130, QrSize)
        ' The margin is 3.5% of the base with a floor of 8. For a base of 300, CInt rounds 10.5
        ' half-to-even to 10; a base of 200 gives 7, which rises to 8.
        Dim EdgeMargin As Integer = Math.Max(8, CInt(BaseDimension * 0.035))
        Dim TickerTopHeight As Integer = 0
        Dim TickerBottomHeight As Integer = 0

        ' A visible ticker docked at the top or bottom takes up part of the panel, so its height
        ' moves the QR code off that edge. Any other dock style leaves both offsets at zero.
        If pnlMiniPlayerTicker IsNot Nothing AndAlso pnlMiniPlayerTicker.Visible Then
            If pnlMiniPlayerTicker.Dock = DockStyle.Top Then
                TickerTopHeight = pnlMiniPlayerTicker.Height
            ElseIf pnlMiniPlayerTicker.Dock = DockStyle.Bottom Then
                TickerBottomHeight = pnlMiniPlayerTicker.Height
            End If
        End If

        Dim QrX As Integer = EdgeMargin
        Dim QrY As Integer = TickerTopHeight + EdgeMargin

        Select Case CurrentAudienceQrCodePosition
            Case AudienceQrCodePositionTopLeft
                QrX = EdgeMargin
                QrY = TickerTopHeight + EdgeMargin
            Case AudienceQrCodePositionTopRight
                QrX = pnlMiniPlayerDisplay.ClientSize.Width - QrSize - EdgeMargin
                QrY = TickerTopHeight + EdgeMargin
            Case AudienceQrCodePositionBottomLeft
                QrX = EdgeMargin
                QrY = pnlMiniPlayerDisplay.ClientSize.Height - TickerBottomHeight - QrSize - EdgeMargin
            ' Any position value other than the three named above, including an unrecognised one,
            ' puts the code in the bottom-right corner.
            Case Else
                QrX = pnlMiniPlayerDisplay.ClientSize.Width - QrSize - EdgeMargin
                QrY = pnlMiniPlayerDisplay.ClientSize.Height - TickerBottomHeight - QrSize - EdgeMargin
        End Select

        picMiniPlayerQrCode.Size = New Size(QrSize, QrSize)
        ' Coordinates are clamped at zero so a panel that is too small pins the code to the top or
        ' left edge. For example, a width of 45 with a 42 px code and an 8 px margin gives -5,
        ' which becomes 0.
        picMiniPlayerQrCode.Location = New Point(Math.Max(0, QrX), Math.Max(0, QrY))
    End Sub

    ''' <summary>
    ''' A Nothing status becomes an empty string, and the call does nothing until the label has been
    ''' created.
    ''' </summary>
    Private Sub UpdateAudienceScreenSettingsStatus(ByVal StatusText As String)
        If lblAudienceScreenSettingsStatus Is Nothing Then Exit Sub
        lblAudienceScreenSettingsStatus.Text = If(StatusText, "")
    End Sub

    ''' <summary>
    ''' Saving comes before applying so the stored settings and the audience display agree. The
    ''' message then depends on whether an audience window exists and has not been disposed.
    ''' </summary>
    Private Sub cmdApplyAudienceScreenSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        SaveAudienceScreenSettings()
        ApplyAudienceScreenSettingsToAudienceDisplay()

        If AudienceDisplay Is Nothing OrElse AudienceDisplay.IsDisposed Then
            UpdateAudienceScreenSettingsStatus("Screen settings saved. Open the audience screen to see them.")
        Else
            UpdateAudienceScreenSettingsStatus("Screen settings saved and applied.")
        End If
    End Sub


    ''' <summary>
    ''' Resets the field and its control together for each screen setting. Unlike the single-setting
    ''' handlers, which wait for Apply, it saves and applies at once.
    ''' </summary>
    Private Sub cmdResetAudienceScreenSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        CurrentAudienceMediaStretchToFill = False

        If cboAudienceMediaFitMode IsNot Nothing Then
            cboAudienceMediaFitMode.SelectedItem = AudienceMediaFitModeNormalDisplayText
            ' If the normal fit-mode text is not among the combo items, the first item is selected
            ' so the combo never stays blank.
            If cboAudienceMediaFitMode.SelectedIndex < 0 Then
                cboAudienceMediaFitMode.SelectedIndex = 0
            End If
        End If

        CurrentAudienceIdleBackgroundColour = Color.Black
        CurrentAudienceIdleTextAutoContrast = True
        If chkAudienceIdleTextAutoContrast IsNot Nothing Then
            chkAudienceIdleTextAutoContrast.Checked = True
        End If
        CurrentAudienceIdleTextColour = Color.White
        CurrentAudienceIdleBackgroundImageEnabled = False
        CurrentAudienceIdleBackgroundImagePath = ""
        If chkAudienceIdleBackgroundImageEnabled IsNot Nothing Then
            chkAudienceIdleBackgroundImageEnabled.Checked = False
        End If
        CurrentAudienceHideIdleGraphicWhenTextVisible = False
        If chkAudienceHideIdleGraphicWhenTextVisible IsNot Nothing Then
            chkAudienceHideIdleGraphicWhenTextVisible.Checked = False
        End If

        ' The previews and control states are refreshed only after every field holds its default.
        ' Because the image is now disabled, the control-state pass reads the auto-contrast
        ' checkbox again and leaves the field True.
        UpdateAudienceIdleBackgroundColourPreview()
        UpdateAudienceIdleTextColourPreview()
        UpdateAudienceIdleBackgroundImagePathLabel()
        UpdateAudienceIdleBackgroundImageControlStates()

        SaveAudienceScreenSettings()
        ApplyAudienceScreenSettingsToAudienceDisplay()
        UpdateAudienceScreenSettingsStatus("Audience screen settings reset to defaults.")
    End Sub


    ''' <summary>
    ''' Only records the choice and explains it; nothing is saved or applied until Apply Screen
    ''' Settings.
    ''' </summary>
    Private Sub chkAudienceHideIdleGraphicWhenTextVisible_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If chkAudienceHideIdleGraphicWhenTextVisible IsNot Nothing Then
            CurrentAudienceHideIdleGraphicWhenTextVisible = chkAudienceHideIdleGraphicWhenTextVisible.Checked
        End If

        UpdateAudienceScreenSettingsStatus(If(CurrentAudienceHideIdleGraphicWhenTextVisible,
            "The idle graphic will be hidden whenever main-screen text is shown after you click Apply Screen Settings.",
            "The idle graphic will remain visible behind main-screen text after you click Apply Screen Settings."))
    End Sub

    ''' <summary>
    ''' The text is passed to the label as given, and the call does nothing while the label does not
    ''' exist.
    ''' </summary>
    Private Sub UpdateAudienceTickerSettingsStatus(ByVal StatusText As String)
        If lblAudienceTickerSettingsStatus Is Nothing Then Exit Sub
        lblAudienceTickerSettingsStatus.Text = StatusText
    End Sub


    ''' <summary>
    ''' Follows the same save-then-apply order as the screen settings, with the status based on
    ''' whether an audience window is open.
    ''' </summary>
    Private Sub cmdApplyAudienceTickerSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        SaveAudienceTickerSettings()
        ApplyAudienceTickerSettingsToAudienceDisplay()

        If AudienceDisplay Is Nothing OrElse AudienceDisplay.IsDisposed Then
            UpdateAudienceTickerSettingsStatus("Ticker settings saved. Open the audience screen to see them.")
        Else
            UpdateAudienceTickerSettingsStatus("Ticker settings saved and applied.")
        End If
    End Sub

    ''' <summary>
    ''' Restores the ticker defaults: visible, docked "Top", speed 7, size 13, white text on black.
    ''' Then it saves and applies at once, just as the screen reset does.
    ''' </summary>
    Private Sub cmdResetAudienceTickerSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        CurrentAudienceTickerVisible = True
        If chkAudienceTickerVisible IsNot Nothing Then
            chkAudienceTickerVisible.Checked = True
        End If

        CurrentAudienceTickerPosition = "Top"
        If cboAudienceTickerPosition IsNot Nothing Then
            cboAudienceTickerPosition.SelectedItem = "Top"
            ' Falls back to the first item when "Top" is not in the combo's items.
            If cboAudienceTickerPosition.SelectedIndex < 0 Then
                cboAudienceTickerPosition.SelectedIndex = 0
            End If
        End If

        SetAudienceTickerSpeedComboFromValue(7)
        SetAudienceTickerSizeComboFromValue(13)
        CurrentAudienceTickerTextColour = Color.White
        CurrentAudienceTickerBackgroundColour = Color.Black
        UpdateAudienceTickerColourPreviews()

        SaveAudienceTickerSettings()
        ApplyAudienceTickerSettingsToAudienceDisplay()
        UpdateAudienceTickerSettingsStatus("Ticker settings reset to defaults.")
    End Sub

    ''' <summary>
    ''' The image counts as usable only when it is enabled, a path is set and the file exists at the
    ''' moment of the call. A file that has been moved or deleted therefore turns this False without
    ''' any setting changing.
    ''' </summary>
    Private Function AudienceIdleBackgroundImageCanBeUsed() As Boolean
        If Not CurrentAudienceIdleBackgroundImageEnabled Then Return False
        If String.IsNullOrWhiteSpace(CurrentAudienceIdleBackgroundImagePath) Then Return False
        Return IO.File.Exists(CurrentAudienceIdleBackgroundImagePath)
    End Function

    ''' <summary>
    ''' Has three states: no path, a path whose file exists (only the file name is shown), and a
    ''' missing file (the full path is shown so the operator can find it).
    ''' </summary>
    Private Sub UpdateAudienceIdleBackgroundImagePathLabel()
        If lblAudienceIdleBackgroundImagePath Is Nothing Then Exit Sub

        If String.IsNullOrWhiteSpace(CurrentAudienceIdleBackgroundImagePath) Then
            lblAudienceIdleBackgroundImagePath.Text = "No graphic selected."
        Else
            If IO.File.Exists(CurrentAudienceIdleBackgroundImagePath) Then
                lblAudienceIdleBackgroundImagePath.Text = "Selected: " & IO.Path.GetFileName(CurrentAudienceIdleBackgroundImagePath)
            Else
                lblAudienceIdleBackgroundImagePath.Text = "Selected file not found: " & CurrentAudienceIdleBackgroundImagePath
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the auto-contrast option and the image mutually exclusive. A usable image forces
    ''' auto-contrast off and disables its checkbox; otherwise the checkbox decides.
    ''' </summary>
    Private Sub UpdateAudienceIdleBackgroundImageControlStates()
        Dim ImageCanBeUsed As Boolean = AudienceIdleBackgroundImageCanBeUsed()

        If cmdClearAudienceIdleBackgroundImage IsNot Nothing Then
            ' The Clear button depends only on a path being stored, so it stays enabled for a
            ' disabled or missing image.
            cmdClearAudienceIdleBackgroundImage.Enabled = Not String.IsNullOrWhiteSpace(CurrentAudienceIdleBackgroundImagePath)
        End If

        If chkAudienceIdleTextAutoContrast IsNot Nothing Then
            chkAudienceIdleTextAutoContrast.Enabled = Not ImageCanBeUsed
            If ImageCanBeUsed Then
                chkAudienceIdleTextAutoContrast.Checked = False
            End If
        End If

        If ImageCanBeUsed Then
            CurrentAudienceIdleTextAutoContrast = False
        ElseIf chkAudienceIdleTextAutoContrast IsNot Nothing Then
            CurrentAudienceIdleTextAutoContrast = chkAudienceIdleTextAutoContrast.Checked
        End If

        UpdateAudienceIdleTextColourPreview()
    End Sub

    ''' <summary>
    ''' The checkbox first updates the field, then the dependent controls, so ImageCanBeUsed
    ''' reflects the new state.
    ''' </summary>
    Private Sub chkAudienceIdleBackgroundImageEnabled_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If chkAudienceIdleBackgroundImageEnabled IsNot Nothing Then
            CurrentAudienceIdleBackgroundImageEnabled = chkAudienceIdleBackgroundImageEnabled.Checked
        End If

        UpdateAudienceIdleBackgroundImageControlStates()

        If CurrentAudienceIdleBackgroundImageEnabled Then
            UpdateAudienceScreenSettingsStatus("Graphic background enabled. Click Apply Screen Settings to save it.")
        Else
            UpdateAudienceScreenSettingsStatus("Graphic background disabled. Click Apply Screen Settings to save it.")
        End If
    End Sub

    Private Sub cmdChooseAudienceIdleBackgroundImage_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using PictureDialog As New OpenFileDialog()
            PictureDialog.Title = "Choose Audience Screen Background Graphic"
            PictureDialog.Filter = "Image files|*.jpg;*.jpeg;*.png;*.bmp;*.gif|JPEG files|*.jpg;*.jpeg|PNG files|*.png|All files|*.*"
            PictureDialog.CheckFileExists = True
            PictureDialog.CheckPathExists = True
            PictureDialog.Multiselect = False

            ' The dialog opens on the current graphic only if that file still exists.
            If Not String.IsNullOrWhiteSpace(CurrentAudienceIdleBackgroundImagePath) AndAlso IO.File.Exists(CurrentAudienceIdleBackgroundImagePath) Then
                PictureDialog.FileName = CurrentAudienceIdleBackgroundImagePath
            End If

            ' Cancelling leaves the path, the enabled flag and the controls untouched. Choosing a
            ' file stores the path and also turns the graphic on.
            If PictureDialog.ShowDialog(Me) = DialogResult.OK Then
                CurrentAudienceIdleBackgroundImagePath = PictureDialog.FileName
                CurrentAudienceIdleBackgroundImageEnabled = True

                If chkAudienceIdleBackgroundImageEnabled IsNot Nothing Then
                    chkAudienceIdleBackgroundImageEnabled.Checked = True
                End If

                UpdateAudienceIdleBackgroundImagePathLabel()
                UpdateAudienceIdleBackgroundImageControlStates()
                UpdateAudienceScreenSettingsStatus("Graphic selected. Click Apply Screen Settings to save it.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Clears both the path and the enabled flag, so the label returns to "No graphic selected."
    ''' and the auto-contrast checkbox becomes available again.
    ''' </summary>
    Private Sub cmdClearAudienceIdleBackgroundImage_Click(ByVal sender As Object, ByVal e As EventArgs)
        CurrentAudienceIdleBackgroundImageEnabled = False
        CurrentAudienceIdleBackgroundImagePath = ""

        If chkAudienceIdleBackgroundImageEnabled IsNot Nothing Then
            chkAudienceIdleBackgroundImageEnabled.Checked = False
        End If

        UpdateAudienceIdleBackgroundImagePathLabel()
        UpdateAudienceIdleBackgroundImageControlStates()
        UpdateAudienceScreenSettingsStatus("Graphic background cleared. Click Apply Screen Settings to save it.")
    End Sub

    ''' <summary>
    ''' Reads a stored colour in HTML form such as "#FF8000". A blank value, or one that
    ''' ColorTranslator.FromHtml cannot parse, returns the default instead of raising an error.
    ''' </summary>
    Private Function GetSavedColourSetting(ByVal SettingName As String, ByVal DefaultColour As Color) As Color
        Dim SavedValue As String = DatabaseHelper.GetSettingValue(SettingName).Trim()

        If String.IsNullOrWhiteSpace(SavedValue) Then
            Return DefaultColour
        Else
            Try
                Return ColorTranslator.FromHtml(SavedValue)
            Catch
                Return DefaultColour
            End Try
        End If
    End Function

    ''' <summary>
    ''' Writes only red, green and blue as uppercase two-digit hex, dropping alpha. For example, RGB
    ''' 255,128,0 becomes "#FF8000", which GetSavedColourSetting reads back as an opaque colour.
    ''' </summary>
    Private Function ColourToSettingValue(ByVal ColourValue As Color) As String
        Return "#" & ColourValue.R.ToString("X2") & ColourValue.G.ToString("X2") & ColourValue.B.ToString("X2")
    End Function

    ''' <summary>
    ''' The text-colour preview is refreshed as well, so the two previews stay in step whenever the
    ''' background changes.
    ''' </summary>
    Private Sub UpdateAudienceIdleBackgroundColourPreview()
        If pnlAudienceIdleBackgroundColourPreview Is Nothing Then Exit Sub
        pnlAudienceIdleBackgroundColourPreview.BackColor = CurrentAudienceIdleBackgroundColour
        UpdateAudienceIdleTextColourPreview()
    End Sub

    ''' <summary>
    ''' The idle background is meant to show whenever karaoke playback is not active.
    ''' </summary>
    Private Function GetAudienceIdleBackgroundShouldBeVisible() As Boolean
        Return Not IsKaraokePlaybackActive()
    End Function

    Private Sub cmdChooseAudienceIdleBackgroundColour_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' The picker opens on the current background colour. Cancelling changes nothing, and an
        ' accepted colour is only staged until Apply Screen Settings.
        Using ColourPicker As New ColorDialog()
            ColourPicker.AllowFullOpen = True
            ColourPicker.AnyColor = True
            ColourPicker.FullOpen = True
            ColourPicker.Color = CurrentAudienceIdleBackgroundColour

            If ColourPicker.ShowDialog(Me) = DialogResult.OK Then
                CurrentAudienceIdleBackgroundColour = ColourPicker.Color
                UpdateAudienceIdleBackgroundColourPreview()
                UpdateAudienceIdleTextColourPreview()
                UpdateAudienceScreenSettingsStatus("Background colour selected. Click Apply Screen Settings to save it.")
            End If
        End Using

    End Sub


    Private Sub txtAudienceMessageEditor_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateAudienceMessageEditorState()
    End Sub

    ''' <summary>
    ''' Updates the audience message buttons so the operator can see clearly whether they are creating,
    ''' updating, deleting, or simply editing text that has not yet been saved to the database.
    ''' </summary>
    Private Sub UpdateAudienceMessageEditorState()
        If txtAudienceMessageEditor Is Nothing Then Exit Sub

        Dim SelectedAudienceMessage As DatabaseHelper.AudienceMessageSummary = GetSelectedAudienceMessage()
        Dim EditorText As String = txtAudienceMessageEditor.Text.Trim()
        Dim EditorHasText As Boolean = Not String.IsNullOrWhiteSpace(EditorText)
        Dim SelectedMessageExists As Boolean = SelectedAudienceMessage IsNot Nothing
        Dim EditorHasUnsavedChanges As Boolean = False

        ' Both sides are trimmed before an ordinal comparison. "Hello " against "Hello" counts as
        ' unchanged, but "hello" against "Hello" counts as an edit.
        If SelectedMessageExists Then
            EditorHasUnsavedChanges = Not String.Equals(EditorText, SelectedAudienceMessage.MessageText.Trim(), StringComparison.Ordinal)
        End If

        If cmdSaveNewAudienceMessage IsNot Nothing Then
            cmdSaveNewAudienceMessage.Enabled = EditorHasText
        End If

        If cmdUpdateAudienceMessage IsNot Nothing Then
            ' Update needs a selected message, non-blank text and an actual difference from the
            ' stored text, so re-saving identical text is not offered.
            cmdUpdateAudienceMessage.Enabled = SelectedMessageExists AndAlso EditorHasText AndAlso EditorHasUnsavedChanges
        End If

        If cmdDeleteAudienceMessage IsNot Nothing Then
            cmdDeleteAudienceMessage.Enabled = SelectedMessageExists
        End If

        If cmdClearAudienceMessageEditor IsNot Nothing Then
            cmdClearAudienceMessageEditor.Enabled = EditorHasText OrElse SelectedMessageExists
        End If

        If lblCurrentAudienceMessageStatus IsNot Nothing Then
            ' The status label shows the live message, not the editor text. Line breaks become
            ' spaces so a multi-line message fits on one line.
            If String.IsNullOrWhiteSpace(CurrentAudienceMessage) Then
                lblCurrentAudienceMessageStatus.Text = "No message selected"
            Else
                lblCurrentAudienceMessageStatus.Text = CurrentAudienceMessage.Replace(Environment.NewLine, " ")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Ensures the message-editor buttons stay compact enough for the Management sidebar while trimming
    ''' long labels with an ellipsis instead of relying on automatic sizing.
    ''' </summary>
    Private Sub PrepareAudienceMessageEditorButton(ByVal ButtonControl As Button)
        If ButtonControl Is Nothing Then Exit Sub

        ButtonControl.Width = 160
        ButtonControl.Height = 34
        ButtonControl.Margin = New Padding(0, 2, 8, 2)
        ButtonControl.Font = New Font("Arial Narrow", 11.5F, FontStyle.Regular)
        ButtonControl.Padding = New Padding(0)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.AutoEllipsis = True
        ButtonControl.AutoSize = False
    End Sub


    ''' <summary>
    ''' Reloads the saved messages and chooses a selection. A positive ID selects that message and
    ''' stops at the first match. An ID of 0 selects a message whose text equals the live message,
    ''' and because that branch does not exit, the last such match wins. A negative or unmatched ID
    ''' selects nothing and puts the live message into the editor.
    ''' </summary>
    Private Sub RefreshAudienceMessageList(Optional ByVal AudienceMessageIDToSelect As Integer = 0)
        If lstAudienceMessages Is Nothing Then Exit Sub

        ' Setting the flag keeps the rebinding and selection changes below from reaching
        ' lstAudienceMessages_SelectedIndexChanged, which would otherwise make a message live.
        IgnoreAudienceMessageSelectionChanged = True

        Try
            Dim LoadedMessages As List(Of DatabaseHelper.AudienceMessageSummary) = DatabaseHelper.GetAudienceMessages()

            lstAudienceMessages.DataSource = Nothing
            lstAudienceMessages.DataSource = LoadedMessages
            ' Binding a list box selects its first item, so the selection and
            ' CurrentAudienceMessageID are cleared before the chosen message is applied.
            lstAudienceMessages.ClearSelected()
            CurrentAudienceMessageID = 0

            ' With no saved messages, the editor simply shows the live message. The early exit
            ' still runs the Finally block, so the flag is reset and the buttons are refreshed.
            If LoadedMessages.Count = 0 Then
                txtAudienceMessageEditor.Text = CurrentAudienceMessage
                Exit Sub
            End If

            Dim MessageIndexToSelect As Integer = -1

            For MessageIndex As Integer = 0 To LoadedMessages.Count - 1
                Dim LoadedMessage As DatabaseHelper.AudienceMessageSummary = LoadedMessages(MessageIndex)

                If AudienceMessageIDToSelect > 0 AndAlso LoadedMessage.AudienceMessageID = AudienceMessageIDToSelect Then
                    MessageIndexToSelect = MessageIndex
                    Exit For
                End If

                If AudienceMessageIDToSelect = 0 AndAlso Not String.IsNullOrWhiteSpace(CurrentAudienceMessage) AndAlso String.Equals(LoadedMessage.MessageText, CurrentAudienceMessage, StringComparison.Ordinal) Then
                    MessageIndexToSelect = MessageIndex
                End If
            Next

            If MessageIndexToSelect >= 0 Then
                Dim SelectedMessage As DatabaseHelper.AudienceMessageSummary = LoadedMessages(MessageIndexToSelect)
                lstAudienceMessages.SelectedIndex = MessageIndexToSelect
                CurrentAudienceMessageID = SelectedMessage.AudienceMessageID
                txtAudienceMessageEditor.Text = SelectedMessage.MessageText
            Else
                lstAudienceMessages.ClearSelected()
                txtAudienceMessageEditor.Text = CurrentAudienceMessage
            End If

        Catch ex As Exception
            ' If loading fails, an error dialog is shown, and the Finally block still resets the
            ' flag and the button states.
            frmKaraPlayerDialog.ShowError(Me, "Audience Message Error", "The saved audience-screen messages could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            IgnoreAudienceMessageSelectionChanged = False
            UpdateAudienceMessageEditorState()
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when no item is selected or when the selected item is not an
    ''' AudienceMessageSummary.
    ''' </summary>
    Private Function GetSelectedAudienceMessage() As DatabaseHelper.AudienceMessageSummary
        If lstAudienceMessages Is Nothing OrElse lstAudienceMessages.SelectedItem Is Nothing Then Return Nothing
        Return TryCast(lstAudienceMessages.SelectedItem, DatabaseHelper.AudienceMessageSummary)
    End Function


    ''' <summary>
    ''' Selecting a message by hand makes it live immediately through SetCurrentAudienceMessage, and
    ''' does not just load it for editing. Deselecting only resets the ID and leaves both the editor
    ''' text and the live message as they were.
    ''' </summary>
    Private Sub lstAudienceMessages_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IgnoreAudienceMessageSelectionChanged Then Exit Sub

        Dim SelectedAudienceMessage As DatabaseHelper.AudienceMessageSummary = GetSelectedAudienceMessage()

        If SelectedAudienceMessage Is Nothing Then
            CurrentAudienceMessageID = 0
            UpdateAudienceMessageEditorState()
            Exit Sub
        End If

        CurrentAudienceMessageID = SelectedAudienceMessage.AudienceMessageID
        txtAudienceMessageEditor.Text = SelectedAudienceMessage.MessageText
        SetCurrentAudienceMessage(SelectedAudienceMessage.MessageText)
        UpdateAudienceMessageEditorState()

    End Sub

    ''' <summary>
    ''' Stores the editor text as a new message, makes it live and reloads the list with the new ID
    ''' selected. If the insert fails, neither the live message nor the list changes.
    ''' </summary>
    Private Sub cmdSaveNewAudienceMessage_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim NewAudienceMessageID As Integer = DatabaseHelper.AddAudienceMessage(txtAudienceMessageEditor.Text)
            SetCurrentAudienceMessage(txtAudienceMessageEditor.Text)
            RefreshAudienceMessageList(NewAudienceMessageID)
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Audience Message Error", "The new audience-screen message could not be saved." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    Private Sub cmdUpdateAudienceMessage_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Guards against updating while no saved message is bound to the editor.
        If CurrentAudienceMessageID <= 0 Then
            frmKaraPlayerDialog.ShowInformation(Me, "No Message Selected", "Select a saved audience-screen message before updating it.", "OK")
            Exit Sub
        End If

        Try
            DatabaseHelper.UpdateAudienceMessage(CurrentAudienceMessageID, txtAudienceMessageEditor.Text)
            ' The ID is held locally and passed to the refresh so the updated message is selected
            ' again after the reload, which resets CurrentAudienceMessageID to 0.
            Dim UpdatedAudienceMessageID As Integer = CurrentAudienceMessageID
            SetCurrentAudienceMessage(txtAudienceMessageEditor.Text)
            RefreshAudienceMessageList(UpdatedAudienceMessageID)
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Audience Message Error", "The selected audience-screen message could not be updated." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    Private Sub cmdDeleteAudienceMessage_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim SelectedAudienceMessage As DatabaseHelper.AudienceMessageSummary = GetSelectedAudienceMessage()

        If SelectedAudienceMessage Is Nothing Then
            frmKaraPlayerDialog.ShowInformation(Me, "No Message Selected", "Select a saved audience-screen message before deleting it.", "OK")
            Exit Sub
        End If

        If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Delete Audience-Screen Message", "Delete this saved audience-screen message?" & Environment.NewLine & Environment.NewLine & SelectedAudienceMessage.MessageText, "Delete Message", "Keep Message", KaraPlayerDialogIcon.Question) Then
            Exit Sub
        End If

        Try
            ' Whether the message is live is decided before the delete, by exact text. The live
            ' message is cleared only when the deleted text was what the screen was using.
            Dim WasLiveMessage As Boolean = String.Equals(SelectedAudienceMessage.MessageText, CurrentAudienceMessage, StringComparison.Ordinal)
            DatabaseHelper.DeleteAudienceMessage(SelectedAudienceMessage.AudienceMessageID)
            CurrentAudienceMessageID = 0
            txtAudienceMessageEditor.Clear()

            If WasLiveMessage Then
                SetCurrentAudienceMessage("")
            End If

            ' Called without an ID, so the reload selects nothing unless a remaining message
            ' matches the live text.
            RefreshAudienceMessageList()
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Audience Message Error", "The selected audience-screen message could not be deleted." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Empties the editor and the selection without touching the live message. The flag stops
    ''' ClearSelected from running the selection handler.
    ''' </summary>
    Private Sub cmdClearAudienceMessageEditor_Click(ByVal sender As Object, ByVal e As EventArgs)
        IgnoreAudienceMessageSelectionChanged = True

        Try
            CurrentAudienceMessageID = 0
            lstAudienceMessages.ClearSelected()
            txtAudienceMessageEditor.Clear()
        Finally
            IgnoreAudienceMessageSelectionChanged = False
        End Try

        txtAudienceMessageEditor.Focus()
        UpdateAudienceMessageEditorState()
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string and the text is trimmed before being stored under the
    ''' "CurrentAudienceMessage" setting, so the saved and in-memory values match. The previews and
    ''' button states are refreshed on every call. The audience output is rebuilt only when the main
    ''' display is in custom-message mode, so other modes are not disturbed.
    ''' </summary>
    Private Sub SetCurrentAudienceMessage(ByVal MessageText As String)
        CurrentAudienceMessage = If(MessageText, "").Trim()
        DatabaseHelper.SaveSettingValue("CurrentAudienceMessage", CurrentAudienceMessage)
        UpdateLiveAudienceMessagePreview()
        UpdateAudienceMainScreenButtonStates()
        UpdateAudienceMessageEditorState()

        If CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage Then
            RefreshAudienceOutputState()
        End If
    End Sub

    ''' <summary>
    ''' Builds a two-column table with three rows: a 40 px preview strip spanning both columns at
    ''' the top, then two equal rows holding the four buttons.
    ''' </summary>
    Private Sub BuildAudienceScreenControlsPanel(ByVal HostPanel As Control)
        Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)

        Dim AudienceGroup As New GroupBox() With {
            .Text = "Audience Screen",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8)
        }

        Dim AudienceLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        AudienceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        AudienceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        AudienceLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        AudienceLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        AudienceLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        pnlAudienceMessagePreview = New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4),
            .Padding = New Padding(0),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Palette.PanelBackColour
        }
        ' The preview panel's Resize handler is wired here, when the panel is created.
        AddHandler pnlAudienceMessagePreview.Resize, AddressOf pnlAudienceMessagePreview_Resize

        lblAudienceMessagePreview = New Label() With {
            .AutoSize = True,
            .BackColor = Palette.PanelBackColour,
            .ForeColor = Palette.BodyTextColour,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular),
            .Text = ""
        }
        pnlAudienceMessagePreview.Controls.Add(lblAudienceMessagePreview)

        ' The 30 ms preview timer starts disabled, and only its Tick handler is attached at this
        ' point.
        tmrAudienceMessagePreview = New Timer() With {
            .Interval = 30,
            .Enabled = False
        }
        AddHandler tmrAudienceMessagePreview.Tick, AddressOf tmrAudienceMessagePreview_Tick

        ' cmdShowAudience already exists and is only relabelled and restyled here, and no Click
        ' handler is added for it. The other three buttons are created here and wired below.
        cmdShowAudience.Text = "Open Audience Screen"
        PrepareAudienceScreenButton(cmdShowAudience)

        cmdShowNextSinger = New Button() With {.Text = "Show Next Singer"}
        PrepareAudienceScreenButton(cmdShowNextSinger)

        cmdShowAudienceMessage = New Button() With {.Text = "Show Message"}
        PrepareAudienceScreenButton(cmdShowAudienceMessage)

        cmdClearAudienceMainScreen = New Button() With {.Text = "Clear Main Screen"}
        PrepareAudienceScreenButton(cmdClearAudienceMainScreen)

        AddHandler cmdShowNextSinger.Click, AddressOf cmdShowNextSinger_Click
        AddHandler cmdShowAudienceMessage.Click, AddressOf cmdShowAudienceMessage_Click
        AddHandler cmdClearAudienceMainScreen.Click, AddressOf cmdClearAudienceMainScreen_Click

        AudienceLayout.Controls.Add(pnlAudienceMessagePreview, 0, 0)
        AudienceLayout.SetColumnSpan(pnlAudienceMessagePreview, 2)
        AudienceLayout.Controls.Add(cmdShowAudience, 0, 1)
        AudienceLayout.Controls.Add(cmdShowNextSinger, 1, 1)
        AudienceLayout.Controls.Add(cmdShowAudienceMessage, 0, 2)
        AudienceLayout.Controls.Add(cmdClearAudienceMainScreen, 1, 2)

        AudienceGroup.Controls.Add(AudienceLayout)
        HostPanel.Controls.Add(AudienceGroup)

        ' The preview and button states are set once the controls exist, so the panel first
        ' appears showing the current message and mode.
        UpdateLiveAudienceMessagePreview()
        UpdateAudienceMainScreenButtonStates()
    End Sub


End Class

' Loads, saves and applies the audience-screen, ticker and idle QR code settings, and mirrors them
' onto a mini player preview inside the form. Stored text values from DatabaseHelper become the
' Current* fields, which then fill the checkboxes and combo boxes; saving and applying go the
' other way, reading the controls back into the fields. The apply methods push those fields to
' AudienceDisplay only while it exists and is not disposed. The mini player code lays out a ticker
' row, scrolls the ticker label on a timer, and caches a decoded idle background image and a QR
' code bitmap, reusing them until the wanted path or URL changes. ApplyingMiniPlayerTickerLayout
' guards the layout code against re-entry from its own resize events.
Option Strict On
Option Explicit On
Option Infer Off

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each value is stored in its Current* field even when the matching control is Nothing, so the
    ''' display code still gets loaded values. The auto-contrast override further down runs only
    ''' after the idle image enabled flag and path have been read.
    ''' </summary>
    Private Sub LoadAudienceTickerSettings()

        EnsureAudienceHideIdleGraphicWhenTextVisibleOption()

        CurrentAudienceTickerVisible = GetSavedBooleanSetting(AudienceTickerVisibleSettingName, True)
        If chkAudienceTickerVisible IsNot Nothing Then chkAudienceTickerVisible.Checked = CurrentAudienceTickerVisible

        CurrentAudienceTickerPosition = GetSavedAudienceTickerPosition()
        If cboAudienceTickerPosition IsNot Nothing Then
            cboAudienceTickerPosition.SelectedItem = GetAudienceTickerPositionDisplayText(CurrentAudienceTickerPosition)
            ' If the saved text is not one of the combo's items, assigning SelectedItem leaves
            ' SelectedIndex at -1, so the first item is selected instead of leaving the combo
            ' blank.
            If cboAudienceTickerPosition.SelectedIndex < 0 Then cboAudienceTickerPosition.SelectedIndex = 0
        End If

        CurrentAudienceTickerTextColour = GetSavedColourSetting(AudienceTickerTextColourSettingName, Color.White)
        CurrentAudienceTickerBackgroundColour = GetSavedColourSetting(AudienceTickerBackgroundColourSettingName, Color.Black)

        ' Speed is clamped to 1..10 with default 7, and height percent to 6..22 with default 13.
        ' For example, a stored "40" height becomes 22, and an unparseable value becomes 13.
        SetAudienceTickerSpeedComboFromValue(GetSavedIntegerSetting(AudienceTickerSpeedSettingName, 7, 1, 10))
        SetAudienceTickerSizeComboFromValue(GetSavedIntegerSetting(AudienceTickerHeightPercentSettingName, 13, 6, 22))

        CurrentAudienceMediaStretchToFill = GetSavedAudienceMediaStretchToFill()
        If cboAudienceMediaFitMode IsNot Nothing Then
            If CurrentAudienceMediaStretchToFill Then
                cboAudienceMediaFitMode.SelectedItem = AudienceMediaFitModeStretchDisplayText
            Else
                cboAudienceMediaFitMode.SelectedItem = AudienceMediaFitModeNormalDisplayText
            End If
            If cboAudienceMediaFitMode.SelectedIndex < 0 Then cboAudienceMediaFitMode.SelectedIndex = 0
        End If

        CurrentAudienceIdleBackgroundColour = GetSavedColourSetting(AudienceIdleBackgroundColourSettingName, Color.Black)
        CurrentAudienceIdleTextAutoContrast = GetSavedBooleanSetting(AudienceIdleTextAutoContrastSettingName, True)
        CurrentAudienceIdleTextColour = GetSavedColourSetting(AudienceIdleTextColourSettingName, Color.White)
        CurrentAudienceIdleBackgroundImageEnabled = GetSavedBooleanSetting(AudienceIdleBackgroundImageEnabledSettingName, False)
        ' The image path has no default and is only trimmed; an empty setting leaves the path
        ' empty.
        CurrentAudienceIdleBackgroundImagePath = DatabaseHelper.GetSettingValue(AudienceIdleBackgroundImagePathSettingName).Trim()

        If chkAudienceIdleBackgroundImageEnabled IsNot Nothing Then
            chkAudienceIdleBackgroundImageEnabled.Checked = CurrentAudienceIdleBackgroundImageEnabled
        End If

        CurrentAudienceHideIdleGraphicWhenTextVisible = GetSavedBooleanSetting(AudienceHideIdleGraphicWhenTextVisibleSettingName, False)
        If chkAudienceHideIdleGraphicWhenTextVisible IsNot Nothing Then
            chkAudienceHideIdleGraphicWhenTextVisible.Checked = CurrentAudienceHideIdleGraphicWhenTextVisible
        End If

        ' When an idle background image is usable, auto-contrast is forced off in memory whatever
        ' was stored; the stored value is only overwritten on the next screen-settings save.
        If AudienceIdleBackgroundImageCanBeUsed() Then
            CurrentAudienceIdleTextAutoContrast = False
        End If

        If chkAudienceIdleTextAutoContrast IsNot Nothing Then
            chkAudienceIdleTextAutoContrast.Checked = CurrentAudienceIdleTextAutoContrast
        End If

        CurrentAudienceShowQrCodeWhenIdle = GetSavedBooleanSetting(AudienceShowQrCodeWhenIdleSettingName, False)
        If chkAudienceShowQrCodeWhenIdle IsNot Nothing Then
            chkAudienceShowQrCodeWhenIdle.Checked = CurrentAudienceShowQrCodeWhenIdle
        End If

        CurrentAudienceQrCodePosition = GetSavedAudienceQrCodePosition()
        If cboAudienceQrCodePosition IsNot Nothing Then
            cboAudienceQrCodePosition.SelectedItem = GetAudienceQrCodePositionDisplayText(CurrentAudienceQrCodePosition)
            If cboAudienceQrCodePosition.SelectedIndex < 0 Then cboAudienceQrCodePosition.SelectedIndex = 0
        End If

        CurrentAudienceQrCodeSize = GetSavedAudienceQrCodeSize()
        If cboAudienceQrCodeSize IsNot Nothing Then
            cboAudienceQrCodeSize.SelectedItem = CurrentAudienceQrCodeSize
            ' If the saved size text is not an item, "Medium" is tried. If that is missing too,
            ' the index stays at -1.
            If cboAudienceQrCodeSize.SelectedIndex < 0 Then
                cboAudienceQrCodeSize.SelectedItem = "Medium"
            End If
        End If

        ' The previews and control states are refreshed only after every field is loaded, so each
        ' one sees the final values, including the auto-contrast override.
        UpdateAudienceIdleBackgroundColourPreview()
        UpdateAudienceIdleTextColourPreview()
        UpdateAudienceTickerColourPreviews()
        UpdateAudienceIdleBackgroundImagePathLabel()
        UpdateAudienceIdleBackgroundImageControlStates()
        UpdateAudienceQrCodeControlStates()
        UpdateAudienceScreenSettingsStatus("Audience screen settings loaded.")
        UpdateAudienceTickerSettingsStatus("Ticker settings loaded.")
        UpdateAudienceQrCodeSettingsStatus(If(CurrentAudienceShowQrCodeWhenIdle, "QR code setting loaded.", "QR code hidden by default."))

    End Sub

    ''' <summary>
    ''' Matching is done after trimming and ignores case. For example, " Yes " gives True and "OFF"
    ''' gives False. Blank or unrecognised text such as "2" returns DefaultValue rather than
    ''' failing.
    ''' </summary>
    Private Function GetSavedBooleanSetting(SettingName As String, DefaultValue As Boolean) As Boolean

        Dim SavedValue As String = DatabaseHelper.GetSettingValue(SettingName).Trim()

        If String.IsNullOrWhiteSpace(SavedValue) Then
            Return DefaultValue
        ElseIf String.Equals(SavedValue, "1", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(SavedValue, "true", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(SavedValue, "yes", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(SavedValue, "on", StringComparison.OrdinalIgnoreCase) Then
            Return True
        ElseIf String.Equals(SavedValue, "0", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(SavedValue, "false", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(SavedValue, "no", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(SavedValue, "off", StringComparison.OrdinalIgnoreCase) Then
            Return False
        Else
            Return DefaultValue
        End If

    End Function

    ''' <summary>
    ''' Only a successfully parsed value is clamped. A parse failure returns DefaultValue unclamped,
    ''' even though TryParse has set ParsedValue to 0. For example, with range 1..10, "0" gives 1
    ''' and "x" gives the default.
    ''' </summary>
    Private Function GetSavedIntegerSetting(SettingName As String, DefaultValue As Integer, MinimumValue As Integer, MaximumValue As Integer) As Integer

        Dim SavedValue As String = DatabaseHelper.GetSettingValue(SettingName).Trim()

        Dim ParsedValue As Integer = DefaultValue
        If Integer.TryParse(SavedValue, ParsedValue) Then
            If ParsedValue < MinimumValue Then ParsedValue = MinimumValue
            If ParsedValue > MaximumValue Then ParsedValue = MaximumValue
            Return ParsedValue
        End If

        Return DefaultValue

    End Function

    ''' <summary>
    ''' Copies the visible flag and position from the controls into the fields, then writes all six
    ''' ticker values. Booleans are written as "1"/"0", which GetSavedBooleanSetting reads back. The
    ''' colours are not read from any control here; whatever the colour fields hold is saved.
    ''' </summary>
    Private Sub SaveAudienceTickerSettings()

        If chkAudienceTickerVisible IsNot Nothing Then
            CurrentAudienceTickerVisible = chkAudienceTickerVisible.Checked

            If CurrentAudienceTickerVisible Then
                ' Ticking the ticker visible clears AudienceTickerClearedByPresenter. Unticking
                ' leaves that flag as it was.
                AudienceTickerClearedByPresenter = False
            End If
        End If

        If cboAudienceTickerPosition IsNot Nothing Then
            ' With nothing selected, the display text "Top" is converted instead.
            CurrentAudienceTickerPosition = GetAudienceTickerPositionFromDisplayText((If(cboAudienceTickerPosition.SelectedItem, "Top")).ToString())
        End If

        DatabaseHelper.SaveSettingValue(AudienceTickerVisibleSettingName, If(CurrentAudienceTickerVisible, "1", "0"))
        DatabaseHelper.SaveSettingValue(AudienceTickerPositionSettingName, CurrentAudienceTickerPosition)
        DatabaseHelper.SaveSettingValue(AudienceTickerTextColourSettingName, ColourToSettingValue(CurrentAudienceTickerTextColour))
        DatabaseHelper.SaveSettingValue(AudienceTickerBackgroundColourSettingName, ColourToSettingValue(CurrentAudienceTickerBackgroundColour))
        DatabaseHelper.SaveSettingValue(AudienceTickerSpeedSettingName, GetSelectedAudienceTickerSpeedValue().ToString())
        DatabaseHelper.SaveSettingValue(AudienceTickerHeightPercentSettingName, GetSelectedAudienceTickerSizeValue().ToString())

    End Sub

    ''' <summary>
    ''' Saves the screen settings, reconciling the controls with the fields first. The idle colours
    ''' and the image path are written from the fields as they stand, because no control is read for
    ''' them here.
    ''' </summary>
    Private Sub SaveAudienceScreenSettings()

        If cboAudienceMediaFitMode IsNot Nothing Then
            ' The fit mode is Stretch only when the selected display text equals the stretch
            ' display text, ignoring case. No selection counts as the normal text, so it saves as
            ' normal.
            CurrentAudienceMediaStretchToFill = String.Equals((If(cboAudienceMediaFitMode.SelectedItem, AudienceMediaFitModeNormalDisplayText)).ToString(), AudienceMediaFitModeStretchDisplayText, StringComparison.OrdinalIgnoreCase)
        End If

        If chkAudienceIdleBackgroundImageEnabled IsNot Nothing Then
            CurrentAudienceIdleBackgroundImageEnabled = chkAudienceIdleBackgroundImageEnabled.Checked
        End If

        If chkAudienceHideIdleGraphicWhenTextVisible IsNot Nothing Then
            CurrentAudienceHideIdleGraphicWhenTextVisible = chkAudienceHideIdleGraphicWhenTextVisible.Checked
        End If

        ' This runs after the image checkbox has been read, so a usable image forces auto-contrast
        ' off and unticks its checkbox. The saved value then agrees with what
        ' LoadAudienceTickerSettings would compute.
        If AudienceIdleBackgroundImageCanBeUsed() Then
            CurrentAudienceIdleTextAutoContrast = False
            If chkAudienceIdleTextAutoContrast IsNot Nothing Then
                chkAudienceIdleTextAutoContrast.Checked = False
            End If
        ElseIf chkAudienceIdleTextAutoContrast IsNot Nothing Then
            CurrentAudienceIdleTextAutoContrast = chkAudienceIdleTextAutoContrast.Checked
        End If

        ' The fit mode is stored through the AudienceMediaFitMode* values, not the display texts
        ' the combo shows.
        DatabaseHelper.SaveSettingValue(AudienceMediaFitModeSettingName, If(CurrentAudienceMediaStretchToFill, AudienceMediaFitModeStretch, AudienceMediaFitModeNormal))
        DatabaseHelper.SaveSettingValue(AudienceIdleBackgroundColourSettingName, ColourToSettingValue(CurrentAudienceIdleBackgroundColour))
        DatabaseHelper.SaveSettingValue(AudienceIdleTextAutoContrastSettingName, If(CurrentAudienceIdleTextAutoContrast, "1", "0"))
        DatabaseHelper.SaveSettingValue(AudienceIdleTextColourSettingName, ColourToSettingValue(CurrentAudienceIdleTextColour))
        DatabaseHelper.SaveSettingValue(AudienceIdleBackgroundImageEnabledSettingName, If(CurrentAudienceIdleBackgroundImageEnabled, "1", "0"))
        DatabaseHelper.SaveSettingValue(AudienceHideIdleGraphicWhenTextVisibleSettingName, If(CurrentAudienceHideIdleGraphicWhenTextVisible, "1", "0"))
        DatabaseHelper.SaveSettingValue(AudienceIdleBackgroundImagePathSettingName, CurrentAudienceIdleBackgroundImagePath)

    End Sub

    ''' <summary>
    ''' Applies the ticker controls to the live displays without saving anything. Unlike
    ''' SaveAudienceTickerSettings, it does not reset AudienceTickerClearedByPresenter when the
    ''' ticker is ticked visible.
    ''' </summary>
    Private Sub ApplyAudienceTickerSettingsToAudienceDisplay()

        If chkAudienceTickerVisible IsNot Nothing Then
            CurrentAudienceTickerVisible = chkAudienceTickerVisible.Checked
        End If

        If cboAudienceTickerPosition IsNot Nothing Then
            CurrentAudienceTickerPosition = GetAudienceTickerPositionFromDisplayText((If(cboAudienceTickerPosition.SelectedItem, "Top")).ToString())
        End If

        UpdateAudienceTickerColourPreviews()

        ' Size, speed, position and colours are sent before visibility, so the ticker is already
        ' configured when it is shown.
        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then
            AudienceDisplay.SetTickerSettings(GetSelectedAudienceTickerSizeValue(), GetSelectedAudienceTickerSpeedValue(), CurrentAudienceTickerPosition, CurrentAudienceTickerTextColour, CurrentAudienceTickerBackgroundColour)
            AudienceDisplay.SetTickerVisible(CurrentAudienceTickerVisible)
        End If

        ' The mini player layout is updated even when there is no audience display, so the preview
        ' follows the controls either way.
        ApplyMiniPlayerTickerSettings()
        UpdateAudienceTicker()

    End Sub

    ''' <summary>
    ''' Uses the same control-to-field reconciliation as SaveAudienceScreenSettings but writes
    ''' nothing to the database. Without a live audience display, only the control states and
    ''' RefreshAudienceOutputState are updated.
    ''' </summary>
    Private Sub ApplyAudienceScreenSettingsToAudienceDisplay()

        If cboAudienceMediaFitMode IsNot Nothing Then
            CurrentAudienceMediaStretchToFill = String.Equals((If(cboAudienceMediaFitMode.SelectedItem, AudienceMediaFitModeNormalDisplayText)).ToString(), AudienceMediaFitModeStretchDisplayText, StringComparison.OrdinalIgnoreCase)
        End If

        If chkAudienceIdleBackgroundImageEnabled IsNot Nothing Then
            CurrentAudienceIdleBackgroundImageEnabled = chkAudienceIdleBackgroundImageEnabled.Checked
        End If

        If chkAudienceHideIdleGraphicWhenTextVisible IsNot Nothing Then
            CurrentAudienceHideIdleGraphicWhenTextVisible = chkAudienceHideIdleGraphicWhenTextVisible.Checked
        End If

        If AudienceIdleBackgroundImageCanBeUsed() Then
            CurrentAudienceIdleTextAutoContrast = False
            If chkAudienceIdleTextAutoContrast IsNot Nothing Then
                chkAudienceIdleTextAutoContrast.Checked = False
            End If
        ElseIf chkAudienceIdleTextAutoContrast IsNot Nothing Then
            CurrentAudienceIdleTextAutoContrast = chkAudienceIdleTextAutoContrast.Checked
        End If

        UpdateAudienceIdleBackgroundImageControlStates()

        If AudienceDisplay Is Nothing OrElse AudienceDisplay.IsDisposed Then
            RefreshAudienceOutputState()
            Return
        End If

        AudienceDisplay.SetMediaStretchToFill(CurrentAudienceMediaStretchToFill)
        AudienceDisplay.SetIdleBackgroundColour(CurrentAudienceIdleBackgroundColour)
        AudienceDisplay.SetIdleMessageTextColourSettings(CurrentAudienceIdleTextAutoContrast, CurrentAudienceIdleTextColour)
        AudienceDisplay.SetHideIdleGraphicWhenTextVisible(CurrentAudienceHideIdleGraphicWhenTextVisible)
        AudienceDisplay.SetIdleBackgroundImageSettings(CurrentAudienceIdleBackgroundImageEnabled, CurrentAudienceIdleBackgroundImagePath)
        ' Whether the idle background is active is set last, after the fit, colour, text and image
        ' settings it may depend on have been sent.
        AudienceDisplay.SetIdleBackgroundActive(GetAudienceIdleBackgroundShouldBeVisible())

        RefreshAudienceOutputState()

    End Sub

    ''' <summary>
    ''' With the default arguments, the preview goes black with no overlay text and no idle image.
    ''' The overlay counts as showing text either from the arguments or from the label's current
    ''' visible text. For example, with the hide-graphic option on and the label showing "Next up",
    ''' the idle image is removed but the idle colour stays.
    ''' </summary>
    Private Sub ApplyMiniPlayerAudienceVisualState(Optional MainScreenText As String = "",
                                                   Optional ShowMainScreenOverlay As Boolean = False,
                                                   Optional ShowIdleBackground As Boolean = False)

        If pnlMiniPlayerDisplay Is Nothing Then Return

        ' The image cache is brought up to date first, so the enabled flag and bitmap tested below
        ' match the current settings.
        EnsureMiniPlayerIdleBackgroundImageLoaded()

        ' The idle colour is used only when ShowIdleBackground is True; otherwise the panel and
        ' lyrics box stay black.
        Dim ResolvedIdleBackgroundColour As Color = Color.Black
        If ShowIdleBackground Then ResolvedIdleBackgroundColour = CurrentAudienceIdleBackgroundColour

        Dim HasMainScreenOverlayText As Boolean = ShowMainScreenOverlay AndAlso Not String.IsNullOrWhiteSpace(MainScreenText)
        If Not HasMainScreenOverlayText AndAlso lblMiniPlayerOverlay IsNot Nothing Then
            HasMainScreenOverlayText = lblMiniPlayerOverlay.Visible AndAlso Not String.IsNullOrWhiteSpace(lblMiniPlayerOverlay.Text)
        End If

        Dim ShowIdleGraphicNow As Boolean = True
        If CurrentAudienceHideIdleGraphicWhenTextVisible AndAlso HasMainScreenOverlayText Then
            ShowIdleGraphicNow = False
        End If

        Dim ShowIdleBackgroundImage As Boolean = ShowIdleBackground AndAlso
                                                 MiniPlayerIdleBackgroundImageEnabled AndAlso
                                                 MiniPlayerIdleBackgroundImage IsNot Nothing AndAlso
                                                 ShowIdleGraphicNow

        pnlMiniPlayerDisplay.BackColor = ResolvedIdleBackgroundColour

        If ShowIdleBackgroundImage Then
            ' The cached bitmap is assigned only when the panel does not already hold that same
            ' object.
            If Not Object.ReferenceEquals(pnlMiniPlayerDisplay.BackgroundImage, MiniPlayerIdleBackgroundImage) Then
                pnlMiniPlayerDisplay.BackgroundImage = MiniPlayerIdleBackgroundImage
            End If

            pnlMiniPlayerDisplay.BackgroundImageLayout = ImageLayout.Zoom
        Else
            pnlMiniPlayerDisplay.BackgroundImage = Nothing
        End If

        If picLyrics IsNot Nothing Then
            picLyrics.BackColor = If(ShowIdleBackground, ResolvedIdleBackgroundColour, Color.Black)
            picLyrics.SizeMode = If(CurrentAudienceMediaStretchToFill, PictureBoxSizeMode.StretchImage, PictureBoxSizeMode.Zoom)
        End If

        If lblMiniPlayerOverlay IsNot Nothing Then
            ' With UseMnemonic off, an "&" in the overlay text is drawn literally instead of being
            ' treated as an access-key marker.
            lblMiniPlayerOverlay.UseMnemonic = False
            ' The label is transparent only over the idle image, so the image shows behind the
            ' text. Otherwise it is painted in the same colour as the panel.
            lblMiniPlayerOverlay.BackColor = If(ShowIdleBackgroundImage, Color.Transparent, ResolvedIdleBackgroundColour)
            lblMiniPlayerOverlay.ForeColor = GetCurrentMiniPlayerIdleTextColour()
            ' These calls run in a fixed order: overlay, then QR code, then ticker. Each
            ' BringToFront puts its control above the previous one, so the ticker ends up on top.
            If lblMiniPlayerOverlay.Visible Then lblMiniPlayerOverlay.BringToFront()
        End If

        If picMiniPlayerQrCode IsNot Nothing AndAlso picMiniPlayerQrCode.Visible Then
            picMiniPlayerQrCode.BringToFront()
        End If

        If pnlMiniPlayerTicker IsNot Nothing AndAlso pnlMiniPlayerTicker.Visible Then
            pnlMiniPlayerTicker.BringToFront()
        End If

    End Sub

    ''' <summary>
    ''' The cache is keyed by the enabled flag and the trimmed path, compared ignoring case. A
    ''' disabled image is cached as False with an empty path. If neither part changes, the existing
    ''' bitmap is kept and nothing is reloaded.
    ''' </summary>
    Private Sub EnsureMiniPlayerIdleBackgroundImageLoaded()

        Dim WantsIdleBackgroundImage As Boolean = AudienceIdleBackgroundImageCanBeUsed()
        Dim WantedPath As String = ""

        If WantsIdleBackgroundImage Then
            WantedPath = If(CurrentAudienceIdleBackgroundImagePath, "").Trim()
        End If

        If MiniPlayerIdleBackgroundImageEnabled = WantsIdleBackgroundImage AndAlso
           String.Equals(MiniPlayerIdleBackgroundImagePath, WantedPath, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If MiniPlayerIdleBackgroundImage IsNot Nothing Then
            ' The bitmap is detached from the panel before it is disposed, so the panel never
            ' keeps a reference to a disposed image.
            If pnlMiniPlayerDisplay IsNot Nothing AndAlso Object.ReferenceEquals(pnlMiniPlayerDisplay.BackgroundImage, MiniPlayerIdleBackgroundImage) Then
                pnlMiniPlayerDisplay.BackgroundImage = Nothing
            End If

            MiniPlayerIdleBackgroundImage.Dispose()
            MiniPlayerIdleBackgroundImage = Nothing
        End If

        MiniPlayerIdleBackgroundImageEnabled = WantsIdleBackgroundImage
        MiniPlayerIdleBackgroundImagePath = WantedPath

        If WantsIdleBackgroundImage Then
            Try
                ' The file is opened for reading while allowing other writers. The decoded image
                ' is copied into a new Bitmap, so the returned image does not depend on the stream
                ' after both Using blocks close it.
                Using Fs As New IO.FileStream(WantedPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Using LoadedImage As Image = Image.FromStream(Fs)
                        MiniPlayerIdleBackgroundImage = New Bitmap(LoadedImage)
                    End Using
                End Using
            Catch
                ' Any failure resets the cache to disabled with an empty path. The next call that
                ' still wants an image sees a mismatch and tries the load again.
                MiniPlayerIdleBackgroundImageEnabled = False
                MiniPlayerIdleBackgroundImagePath = ""
                MiniPlayerIdleBackgroundImage = Nothing
            End Try
        End If

    End Sub

    ''' <summary>
    ''' A loaded idle image always uses the chosen text colour, ignoring auto-contrast. Without one,
    ''' auto-contrast picks a colour from the idle background colour, and otherwise the chosen
    ''' colour is used.
    ''' </summary>
    Private Function GetCurrentMiniPlayerIdleTextColour() As Color

        If MiniPlayerIdleBackgroundImageEnabled AndAlso MiniPlayerIdleBackgroundImage IsNot Nothing Then
            Return CurrentAudienceIdleTextColour
        ElseIf CurrentAudienceIdleTextAutoContrast Then
            Return GetContrastingAudienceIdleTextColour(CurrentAudienceIdleBackgroundColour)
        Else
            Return CurrentAudienceIdleTextColour
        End If

    End Function

    Private Sub ApplyMiniPlayerTickerSettings()

        ' The flag stops nested calls. Moving rows and changing row styles can resize
        ' pnlMiniPlayerDisplay, whose Resize handler calls this method again. The Finally block
        ' always clears the flag, even if an exception is thrown.
        If ApplyingMiniPlayerTickerLayout Then Return
        If tblMiniPlayerLayout Is Nothing OrElse pnlMiniPlayerDisplay Is Nothing OrElse pnlMiniPlayerTicker Is Nothing OrElse lblMiniPlayerTicker Is Nothing Then Return

        ApplyingMiniPlayerTickerLayout = True

        Try
            Dim TickerRowIndex As Integer = 0
            Dim DisplayRowIndex As Integer = 1

            ' The ticker sits in row 0 and the display in row 1 unless the position is "Bottom",
            ' ignoring case. Any other text keeps the ticker on top.
            If String.Equals(CurrentAudienceTickerPosition, "Bottom", StringComparison.OrdinalIgnoreCase) Then
                TickerRowIndex = 1
                DisplayRowIndex = 0
            End If

            If tblMiniPlayerLayout.GetRow(pnlMiniPlayerTicker) <> TickerRowIndex Then
                tblMiniPlayerLayout.SetRow(pnlMiniPlayerTicker, TickerRowIndex)
            End If

            If tblMiniPlayerLayout.GetRow(pnlMiniPlayerDisplay) <> DisplayRowIndex Then
                tblMiniPlayerLayout.SetRow(pnlMiniPlayerDisplay, DisplayRowIndex)
            End If

            ' The height is the layout height times the size percent times 0.55, clamped to 24..42
            ' pixels. For example, 400 px at 13% gives 28.6, rounded to 29. At 200 px the result
            ' is 14, which is raised to 24.
            Dim TickerHeight As Integer = Math.Max(24, CInt(Math.Round(tblMiniPlayerLayout.ClientSize.Height * (GetSelectedAudienceTickerSizeValue() / 100.0R) * 0.55R)))
            TickerHeight = Math.Min(42, TickerHeight)

            ' The display row takes all remaining space. The ticker row has a fixed height, which
            ' is 0 when the ticker is hidden, so the display fills the whole area.
            tblMiniPlayerLayout.RowStyles(DisplayRowIndex).SizeType = SizeType.Percent
            tblMiniPlayerLayout.RowStyles(DisplayRowIndex).Height = 100.0F

            tblMiniPlayerLayout.RowStyles(TickerRowIndex).SizeType = SizeType.Absolute
            tblMiniPlayerLayout.RowStyles(TickerRowIndex).Height = If(CurrentAudienceTickerVisible, TickerHeight, 0)

            pnlMiniPlayerTicker.Dock = DockStyle.Fill
            pnlMiniPlayerTicker.BackColor = CurrentAudienceTickerBackgroundColour
            pnlMiniPlayerTicker.Visible = CurrentAudienceTickerVisible
            lblMiniPlayerTicker.ForeColor = CurrentAudienceTickerTextColour
            ' The previous font is kept so it can be passed to DisposeReplacedFont once the label
            ' holds the new one. The new size is 42% of the ticker height with a floor of 10
            ' points; for example, 29 px gives 12.18.
            Dim OldTickerFont As Font = lblMiniPlayerTicker.Font
            lblMiniPlayerTicker.Font = New Font("Arial Narrow", Math.Max(10, CSng(TickerHeight * 0.42)), FontStyle.Bold)
            DisposeReplacedFont(OldTickerFont, lblMiniPlayerTicker)
            lblMiniPlayerTicker.Height = pnlMiniPlayerTicker.ClientSize.Height
            lblMiniPlayerTicker.Top = Math.Max(0, CInt(Math.Round((pnlMiniPlayerTicker.ClientSize.Height - lblMiniPlayerTicker.Height) / 2.0R)))

            ' The timer state is rechecked because the visibility may just have changed.
            UpdateMiniPlayerTickerTimerState()
        Finally
            ApplyingMiniPlayerTickerLayout = False
        End Try

    End Sub

    ''' <summary>
    ''' The scroll restarts from the right edge only when the label goes from blank to non-blank
    ''' text. Replacing one non-blank message with another keeps the current scroll position.
    ''' </summary>
    Private Sub SetMiniPlayerTickerText(MessageText As String)

        If lblMiniPlayerTicker Is Nothing Then Return

        ' Handles Nothing as empty, and decodes HTML entities so "&amp;" shows as "&".
        Dim DisplayText As String = Net.WebUtility.HtmlDecode(If(MessageText, "")).Trim()
        Dim WasBlank As Boolean = String.IsNullOrWhiteSpace(lblMiniPlayerTicker.Text)

        If Not String.Equals(lblMiniPlayerTicker.Text, DisplayText, StringComparison.Ordinal) Then
            lblMiniPlayerTicker.Text = DisplayText

            If WasBlank AndAlso Not String.IsNullOrWhiteSpace(DisplayText) Then
                ResetMiniPlayerTickerPosition()
            End If
        End If

        If pnlMiniPlayerTicker IsNot Nothing Then
            ' The panel and label show only when the ticker option is on and the decoded text is
            ' not blank. Blank text hides them and, through the timer update, stops the scroll.
            pnlMiniPlayerTicker.Visible = CurrentAudienceTickerVisible AndAlso Not String.IsNullOrWhiteSpace(DisplayText)
        End If

        lblMiniPlayerTicker.Visible = CurrentAudienceTickerVisible AndAlso Not String.IsNullOrWhiteSpace(DisplayText)
        UpdateMiniPlayerTickerTimerState()

    End Sub

    Private Sub tmrMiniPlayerTicker_Tick(sender As Object, e As EventArgs)

        If lblMiniPlayerTicker Is Nothing OrElse pnlMiniPlayerTicker Is Nothing Then Return

        ' The position is accumulated in MiniPlayerTickerLeftPosition, so fractional steps such as
        ' 0.7 px build up instead of being lost when the label's integer Left is rounded.
        MiniPlayerTickerLeftPosition -= GetMiniPlayerTickerPixelsPerTick()
        lblMiniPlayerTicker.Left = CInt(Math.Round(MiniPlayerTickerLeftPosition))

        ' Once the label's right edge has passed the panel's left edge, the text is fully off
        ' screen and starts again from the right.
        If lblMiniPlayerTicker.Right < 0 Then
            ResetMiniPlayerTickerPosition()
        End If

    End Sub

    Private Sub ResetMiniPlayerTickerPosition()

        If lblMiniPlayerTicker Is Nothing OrElse pnlMiniPlayerTicker Is Nothing Then Return

        ' AutoSize makes the label as wide as its text, which the Right test in the tick handler
        ' depends on. The start position is the panel width, never below 0.
        lblMiniPlayerTicker.AutoSize = True
        lblMiniPlayerTicker.Height = pnlMiniPlayerTicker.ClientSize.Height
        lblMiniPlayerTicker.Top = Math.Max(0, CInt(Math.Round((pnlMiniPlayerTicker.ClientSize.Height - lblMiniPlayerTicker.Height) / 2.0R)))
        MiniPlayerTickerLeftPosition = Math.Max(0, pnlMiniPlayerTicker.ClientSize.Width)
        lblMiniPlayerTicker.Left = CInt(Math.Round(MiniPlayerTickerLeftPosition))

    End Sub

    Private Sub UpdateMiniPlayerTickerTimerState()

        If tmrMiniPlayerTicker Is Nothing OrElse pnlMiniPlayerTicker Is Nothing OrElse lblMiniPlayerTicker Is Nothing Then Return

        ' The timer runs only while the option is on, the panel is visible and the label has text.
        ' In every other case it is stopped.
        If CurrentAudienceTickerVisible AndAlso pnlMiniPlayerTicker.Visible AndAlso Not String.IsNullOrWhiteSpace(lblMiniPlayerTicker.Text) Then
            ' A non-positive interval is replaced with 30 ms. The timer is started only when it is
            ' not already running.
            If tmrMiniPlayerTicker.Interval <= 0 Then
                tmrMiniPlayerTicker.Interval = 30
            End If

            If Not tmrMiniPlayerTicker.Enabled Then
                tmrMiniPlayerTicker.Start()
            End If
        Else
            tmrMiniPlayerTicker.Stop()
        End If

    End Sub

    ''' <summary>
    ''' This does exactly what UpdateMiniPlayerTickerTimerState does; it may also stop the timer,
    ''' not only start it.
    ''' </summary>
    Private Sub EnsureMiniPlayerTickerTimerRunning()

        UpdateMiniPlayerTickerTimerState()

    End Sub

    ''' <summary>
    ''' The base step scales with panel width at one pixel per 650, with a floor of 0.7. The speed
    ''' value divided by 5 is clamped to 0.2..2. For example, a 1300 px width at speed 7 gives 2 ×
    ''' 1.4 = 2.8 px per tick. A zero width gives the 0.7 floor.
    ''' </summary>
    Private Function GetMiniPlayerTickerPixelsPerTick() As Single

        Dim DisplayAreaWidth As Integer = 0

        If pnlMiniPlayerTicker IsNot Nothing Then
            DisplayAreaWidth = pnlMiniPlayerTicker.ClientSize.Width
        End If

        Dim BaseDistancePerLoop As Single = Math.Max(0.7F, Math.Max(1, DisplayAreaWidth) / 650.0F)
        Dim SpeedMultiplier As Single = GetSelectedAudienceTickerSpeedValue() / 5.0F

        If SpeedMultiplier < 0.2F Then SpeedMultiplier = 0.2F
        If SpeedMultiplier > 2.0F Then SpeedMultiplier = 2.0F

        Return BaseDistancePerLoop * SpeedMultiplier

    End Function

    ''' <summary>
    ''' Both the ticker row height and the QR code placement depend on the display size, so both are
    ''' recomputed on every resize.
    ''' </summary>
    Private Sub pnlMiniPlayerDisplay_Resize(sender As Object, e As EventArgs)

        ApplyMiniPlayerTickerSettings()
        ApplyMiniPlayerQrCodeLayout()

    End Sub

    ''' <summary>
    ''' A change in ticker width restarts the scroll from the new right edge.
    ''' </summary>
    Private Sub pnlMiniPlayerTicker_Resize(sender As Object, e As EventArgs)

        ResetMiniPlayerTickerPosition()

    End Sub

    ''' <summary>
    ''' The QR code shows only when the option is on, the idle background is showing and a
    ''' landing-page URL exists. The bitmap is regenerated only when there is none yet or the URL
    ''' differs by ordinal comparison.
    ''' </summary>
    Private Sub ApplyMiniPlayerQrCodeState(ShowIdleBackground As Boolean)

        If picMiniPlayerQrCode Is Nothing OrElse pnlMiniPlayerDisplay Is Nothing Then Return

        Dim QrCodeUrl As String = If(GetActiveVenueSongbookPublicLandingPageUrl(), "").Trim()
        Dim ShouldShowQrCode As Boolean =
            CurrentAudienceShowQrCodeWhenIdle AndAlso
            ShowIdleBackground AndAlso
            Not String.IsNullOrWhiteSpace(QrCodeUrl)

        If Not ShouldShowQrCode Then
            ' The cached bitmap is disposed when hidden, so the next time the code shows it is
            ' rebuilt from the current URL.
            ClearMiniPlayerQrCodeImage()
            picMiniPlayerQrCode.Visible = False
            Exit Sub
        End If

        If picMiniPlayerQrCode.Image Is Nothing OrElse
           Not String.Equals(MiniPlayerQrCodeText, QrCodeUrl, StringComparison.Ordinal) Then

            ClearMiniPlayerQrCodeImage()

            Try
                picMiniPlayerQrCode.Image = GenerateSongbookQrCodeBitmap(QrCodeUrl, 6)
                MiniPlayerQrCodeText = QrCodeUrl
            Catch
                picMiniPlayerQrCode.Visible = False
                Exit Sub
            End Try

        End If

        ' The layout is applied before the code is made visible. The ticker is then raised above
        ' the QR code so the code never covers it.
        ApplyMiniPlayerQrCodeLayout()
        picMiniPlayerQrCode.Visible = True
        picMiniPlayerQrCode.BringToFront()

        If pnlMiniPlayerTicker IsNot Nothing AndAlso pnlMiniPlayerTicker.Visible Then
            pnlMiniPlayerTicker.BringToFront()
        End If

    End Sub

    Private Sub ClearMiniPlayerQrCodeImage()

        If picMiniPlayerQrCode Is Nothing Then Exit Sub

        ' The image is detached from the picture box before it is disposed, so the control never
        ' holds a disposed image. Resetting MiniPlayerQrCodeText makes the next show generate the
        ' image again.
        If picMiniPlayerQrCode.Image IsNot Nothing Then
            Dim OldImage As Image = picMiniPlayerQrCode.Image
            picMiniPlayerQrCode.Image = Nothing
            OldImage.Dispose()
        End If

        MiniPlayerQrCodeText = ""

    End Sub

End Class

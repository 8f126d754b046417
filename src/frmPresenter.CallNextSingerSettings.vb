' Builds and runs the Call Next Singer section of the Settings tab, and holds the form's logic for
' gating the paid online service. The settings part creates a mode drop-down and a
' trigger-percentage spinner, each with its own Apply button and status label. Those controls are
' refreshed from saved values when the Settings tab is selected, and saved through DatabaseHelper
' when Apply is clicked. The online part keeps an entitlement state in a form field and re-checks
' it on a Windows Forms timer. Every state change flows through
' SetCommercialOnlineV4EntitlementState, which sets the poll interval, can close public requests
' for the current venue, and refreshes the dependent UI on the UI thread.
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports QRCoder

Partial Public Class frmPresenter
    Inherits Form

    Private Const CommercialOnlineV4BillingUrl As String = "https://www.karaoke-billing.example/karaplayer-v4/billing/"

    'Settings tab CallNextSinger controls


    Private Sub BuildCallNextSingerSettingsPanelOnSettingsTab()

        ' The flag makes the builder run at most once per form, so the controls, the tab-change
        ' handler and the resize handler are never added twice.
        If CallNextSingerSettingsPanelBuilt Then
            Exit Sub
        End If

        ' The flag is set before the tabSettings check, so a call made while tabSettings is
        ' Nothing still counts as built, and later calls return at the first check.
        CallNextSingerSettingsPanelBuilt = True

        If tabSettings Is Nothing Then
            Exit Sub
        End If

        ' The trigger percentage is read from the database only here and cached in
        ' CurrentCallNextSingerTriggerPercentage; the trigger status label and the spinner are
        ' later filled from that cache, not from a fresh read.
        Dim CurrentVenueTriggerPercentage As Integer = DatabaseHelper.GetCallNextSingerTriggerPercentage()

        CurrentCallNextSingerTriggerPercentage = CurrentVenueTriggerPercentage

        ' AutoScroll lets the user reach panels placed below the visible part of the tab, such as
        ' this group, which starts 700 pixels down and is 290 pixels tall.
        tabSettings.AutoScroll = True

        Dim grpCallNextSingerSettings As New GroupBox()

        grpCallNextSingerSettings.Name = "grpCallNextSingerSettings"
        grpCallNextSingerSettings.Text = "Call Next Singer"

        grpCallNextSingerSettings.Location = New Point(8, 700)
        grpCallNextSingerSettings.Size = New Size(GetSettingsPanelPreferredWidth(), 290)
        grpCallNextSingerSettings.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        grpCallNextSingerSettings.Padding = New Padding(14, 18, 14, 14)
        grpCallNextSingerSettings.Margin = New Padding(8)
        grpCallNextSingerSettings.Font = New Font("Arial Narrow", 12, FontStyle.Bold)

        Dim tlpCallNextSingerSettings As New TableLayoutPanel()

        tlpCallNextSingerSettings.Dock = DockStyle.Fill
        tlpCallNextSingerSettings.ColumnCount = 1
        ' Six rows: intro text, mode row, mode status, trigger row, trigger status, info text. The
        ' five absolute rows take 44+48+38+48+38 = 216 pixels, and the last, percent row gets
        ' whatever height remains.
        tlpCallNextSingerSettings.RowCount = 6
        tlpCallNextSingerSettings.Padding = New Padding(0)
        tlpCallNextSingerSettings.Margin = New Padding(0)
        tlpCallNextSingerSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        tlpCallNextSingerSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlpCallNextSingerSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        tlpCallNextSingerSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        tlpCallNextSingerSettings.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        tlpCallNextSingerSettings.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblCallNextSingerIntro As New Label()

        lblCallNextSingerIntro.Dock = DockStyle.Fill
        lblCallNextSingerIntro.AutoSize = False
        lblCallNextSingerIntro.Text = "Choose how KaraPlayer handles the next singer and when the delayed prompt is triggered during karaoke playback."
        lblCallNextSingerIntro.TextAlign = ContentAlignment.MiddleLeft
        lblCallNextSingerIntro.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        lblCallNextSingerIntro.Padding = New Padding(0, 2, 0, 2)
        lblCallNextSingerIntro.Margin = New Padding(0)

        Dim tlpCallNextSingerModeLayout As New TableLayoutPanel()

        tlpCallNextSingerModeLayout.Dock = DockStyle.Fill
        tlpCallNextSingerModeLayout.ColumnCount = 3
        tlpCallNextSingerModeLayout.RowCount = 1
        tlpCallNextSingerModeLayout.Padding = New Padding(0)
        tlpCallNextSingerModeLayout.Margin = New Padding(0)
        ' The mode row uses a 105-pixel label column, a stretching combo column and a 165-pixel
        ' button column; the trigger row below uses the same outer widths, so the labels and
        ' buttons line up.
        tlpCallNextSingerModeLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105))
        tlpCallNextSingerModeLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlpCallNextSingerModeLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165))

        Dim lblCallNextSingerMode As New Label()

        lblCallNextSingerMode.Dock = DockStyle.Fill
        lblCallNextSingerMode.AutoSize = False
        lblCallNextSingerMode.Text = "Mode:"
        lblCallNextSingerMode.TextAlign = ContentAlignment.MiddleLeft
        lblCallNextSingerMode.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        lblCallNextSingerMode.Margin = New Padding(0)

        cboCallNextSingerMode = New ComboBox()
        cboCallNextSingerMode.Dock = DockStyle.Fill
        cboCallNextSingerMode.DropDownStyle = ComboBoxStyle.DropDownList
        cboCallNextSingerMode.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        cboCallNextSingerMode.Margin = New Padding(0, 5, 12, 5)

        ' Each item pairs display text with the ModeValue string ("Auto", "Ask" or "Off"). That
        ' string is what gets saved and what SelectCurrentCallNextSingerModeInSettingsCombo
        ' matches against.
        cboCallNextSingerMode.Items.Add(New CallNextSingerModeListItem() With {.DisplayText = "Auto - call next singer automatically", .ModeValue = "Auto"})
        cboCallNextSingerMode.Items.Add(New CallNextSingerModeListItem() With {.DisplayText = "Ask - show confirmation dialog", .ModeValue = "Ask"})
        cboCallNextSingerMode.Items.Add(New CallNextSingerModeListItem() With {.DisplayText = "Off - leave next singer queued", .ModeValue = "Off"})

        cmdApplyCallNextSingerMode = New Button()
        cmdApplyCallNextSingerMode.Text = "Apply Mode"
        cmdApplyCallNextSingerMode.Dock = DockStyle.Fill
        cmdApplyCallNextSingerMode.Margin = New Padding(0, 5, 0, 5)
        cmdApplyCallNextSingerMode.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        AddHandler cmdApplyCallNextSingerMode.Click, AddressOf cmdApplyCallNextSingerMode_Click

        tlpCallNextSingerModeLayout.Controls.Add(lblCallNextSingerMode, 0, 0)
        tlpCallNextSingerModeLayout.Controls.Add(cboCallNextSingerMode, 1, 0)
        tlpCallNextSingerModeLayout.Controls.Add(cmdApplyCallNextSingerMode, 2, 0)

        lblCallNextSingerModeStatus = New Label()

        lblCallNextSingerModeStatus.Dock = DockStyle.Fill
        lblCallNextSingerModeStatus.AutoSize = False
        lblCallNextSingerModeStatus.Text = ""
        lblCallNextSingerModeStatus.TextAlign = ContentAlignment.MiddleLeft
        lblCallNextSingerModeStatus.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        lblCallNextSingerModeStatus.Padding = New Padding(0, 4, 0, 4)
        lblCallNextSingerModeStatus.Margin = New Padding(0)
        lblCallNextSingerModeStatus.Tag = "Status"

        Dim tlpCallNextSingerTriggerLayout As New TableLayoutPanel()

        tlpCallNextSingerTriggerLayout.Dock = DockStyle.Fill
        tlpCallNextSingerTriggerLayout.ColumnCount = 4
        tlpCallNextSingerTriggerLayout.RowCount = 1
        tlpCallNextSingerTriggerLayout.Padding = New Padding(0)
        tlpCallNextSingerTriggerLayout.Margin = New Padding(0)
        tlpCallNextSingerTriggerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105))
        tlpCallNextSingerTriggerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        tlpCallNextSingerTriggerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlpCallNextSingerTriggerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165))

        Dim lblCallNextSingerTriggerPercentage As New Label()

        lblCallNextSingerTriggerPercentage.Dock = DockStyle.Fill
        lblCallNextSingerTriggerPercentage.AutoSize = False
        lblCallNextSingerTriggerPercentage.Text = "Trigger:"
        lblCallNextSingerTriggerPercentage.TextAlign = ContentAlignment.MiddleLeft
        lblCallNextSingerTriggerPercentage.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        lblCallNextSingerTriggerPercentage.Margin = New Padding(0)

        ' The spinner allows only 25 to 90. Any value assigned to it, including the cached saved
        ' percentage, must fall in that range, or NumericUpDown throws
        ' ArgumentOutOfRangeException.
        nudCallNextSingerTriggerPercentage = New NumericUpDown()
        nudCallNextSingerTriggerPercentage.Dock = DockStyle.Fill
        nudCallNextSingerTriggerPercentage.Minimum = New Decimal(25)
        nudCallNextSingerTriggerPercentage.Maximum = New Decimal(90)
        ' The arrow buttons step by 5, but typing into the box can still produce any whole number
        ' within 25 to 90, for example 27.
        nudCallNextSingerTriggerPercentage.Increment = New Decimal(5)
        nudCallNextSingerTriggerPercentage.DecimalPlaces = 0
        nudCallNextSingerTriggerPercentage.TextAlign = HorizontalAlignment.Center
        nudCallNextSingerTriggerPercentage.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        nudCallNextSingerTriggerPercentage.Margin = New Padding(0, 5, 12, 5)

        Dim lblCallNextSingerTriggerPercentageText As New Label()

        lblCallNextSingerTriggerPercentageText.Dock = DockStyle.Fill
        lblCallNextSingerTriggerPercentageText.AutoSize = False
        lblCallNextSingerTriggerPercentageText.Text = "% through karaoke playback"
        lblCallNextSingerTriggerPercentageText.TextAlign = ContentAlignment.MiddleLeft
        lblCallNextSingerTriggerPercentageText.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        lblCallNextSingerTriggerPercentageText.Margin = New Padding(0)

        cmdApplyCallNextSingerTriggerPercentage = New Button()
        cmdApplyCallNextSingerTriggerPercentage.Text = "Apply Trigger"
        cmdApplyCallNextSingerTriggerPercentage.Dock = DockStyle.Fill
        cmdApplyCallNextSingerTriggerPercentage.Margin = New Padding(0, 5, 0, 5)
        cmdApplyCallNextSingerTriggerPercentage.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        AddHandler cmdApplyCallNextSingerTriggerPercentage.Click, AddressOf cmdApplyCallNextSingerTriggerPercentage_Click

        tlpCallNextSingerTriggerLayout.Controls.Add(lblCallNextSingerTriggerPercentage, 0, 0)
        tlpCallNextSingerTriggerLayout.Controls.Add(nudCallNextSingerTriggerPercentage, 1, 0)
        tlpCallNextSingerTriggerLayout.Controls.Add(lblCallNextSingerTriggerPercentageText, 2, 0)
        tlpCallNextSingerTriggerLayout.Controls.Add(cmdApplyCallNextSingerTriggerPercentage, 3, 0)

        lblCallNextSingerTriggerPercentageStatus = New Label()

        lblCallNextSingerTriggerPercentageStatus.Dock = DockStyle.Fill
        lblCallNextSingerTriggerPercentageStatus.AutoSize = False
        lblCallNextSingerTriggerPercentageStatus.Text = ""
        lblCallNextSingerTriggerPercentageStatus.TextAlign = ContentAlignment.MiddleLeft
        lblCallNextSingerTriggerPercentageStatus.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        lblCallNextSingerTriggerPercentageStatus.Padding = New Padding(0, 4, 0, 4)
        lblCallNextSingerTriggerPercentageStatus.Margin = New Padding(0)
        lblCallNextSingerTriggerPercentageStatus.Tag = "Status"

        Dim lblCallNextSingerInfo As New Label()

        lblCallNextSingerInfo.Dock = DockStyle.Fill
        lblCallNextSingerInfo.AutoSize = False
        lblCallNextSingerInfo.Text = "Auto sends You're up next. Ask prompts first at the saved trigger point. Off leaves the singer queued until you call them manually."
        lblCallNextSingerInfo.TextAlign = ContentAlignment.MiddleLeft
        lblCallNextSingerInfo.Font = New Font("Arial Narrow", 11, FontStyle.Regular)
        lblCallNextSingerInfo.Padding = New Padding(0, 2, 0, 2)
        lblCallNextSingerInfo.Margin = New Padding(0)

        tlpCallNextSingerSettings.Controls.Add(lblCallNextSingerIntro, 0, 0)
        tlpCallNextSingerSettings.Controls.Add(tlpCallNextSingerModeLayout, 0, 1)
        tlpCallNextSingerSettings.Controls.Add(lblCallNextSingerModeStatus, 0, 2)
        tlpCallNextSingerSettings.Controls.Add(tlpCallNextSingerTriggerLayout, 0, 3)
        tlpCallNextSingerSettings.Controls.Add(lblCallNextSingerTriggerPercentageStatus, 0, 4)
        tlpCallNextSingerSettings.Controls.Add(lblCallNextSingerInfo, 0, 5)

        grpCallNextSingerSettings.Controls.Add(tlpCallNextSingerSettings)

        tabSettings.Controls.Add(grpCallNextSingerSettings)

        ' Styling is applied only after the whole control tree has been assembled, so every nested
        ' label, combo and button inside the group receives the theme.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpCallNextSingerSettings, KaraPlayerThemeArea.Management)

        grpCallNextSingerSettings.BringToFront()
        EnsureSettingsTabResizeHandler()

        ' The tab-change handler is attached to the TabControl that hosts tabSettings. Because the
        ' build flag stops this method from running twice, the handler is attached only once.
        Dim ParentTabControl As TabControl = TryCast(tabSettings.Parent, TabControl)
        If ParentTabControl IsNot Nothing Then
            AddHandler ParentTabControl.SelectedIndexChanged, AddressOf Settings_CallNextSingerTabActivated
        End If

        ' These calls fill the new controls with the current values. The mode comes from the
        ' database; the trigger comes from the cache set above.
        SelectCurrentCallNextSingerModeInSettingsCombo()
        UpdateCallNextSingerModeStatus()
        SelectCurrentCallNextSingerTriggerPercentageInSettingsControl()
        UpdateCallNextSingerTriggerPercentageStatus()

        ShiftSettingsPanelsForAudioOutput()

    End Sub

    ''' <summary>
    ''' Reloads the call next singer controls from the saved settings whenever the main tab control
    ''' switches to tabSettings. Other tabs are ignored.
    ''' </summary>
    Private Sub Settings_CallNextSingerTabActivated(sender As Object, e As EventArgs)

        Dim ParentTabControl As TabControl = TryCast(sender, TabControl)
        If ParentTabControl Is Nothing OrElse tabSettings Is Nothing OrElse ParentTabControl.SelectedTab IsNot tabSettings Then
            Exit Sub
        End If

        ' On reactivation, only the mode status label is refreshed. The trigger status label keeps
        ' its last text, which matches the cached percentage because only the Apply Trigger
        ' handler changes that value here.
        SelectCurrentCallNextSingerModeInSettingsCombo()
        SelectCurrentCallNextSingerTriggerPercentageInSettingsControl()
        UpdateCallNextSingerModeStatus()

    End Sub

    ''' <summary>
    ''' Copies the cached percentage into the spinner. For example, a cached 75 shows as 75, while a
    ''' cached 20 would throw because it falls below the spinner's minimum of 25.
    ''' </summary>
    Private Sub SelectCurrentCallNextSingerTriggerPercentageInSettingsControl()

        If nudCallNextSingerTriggerPercentage Is Nothing Then
            Exit Sub
        End If

        nudCallNextSingerTriggerPercentage.Value = New Decimal(CurrentCallNextSingerTriggerPercentage)

    End Sub

    Private Sub UpdateCallNextSingerTriggerPercentageStatus()

        If lblCallNextSingerTriggerPercentageStatus Is Nothing Then
            Exit Sub
        End If

        lblCallNextSingerTriggerPercentageStatus.Text = "Current trigger point: " & CurrentCallNextSingerTriggerPercentage.ToString() & "% through karaoke playback."

    End Sub

    Private Sub cmdApplyCallNextSingerTriggerPercentage_Click(sender As Object, e As EventArgs)

        If nudCallNextSingerTriggerPercentage Is Nothing Then
            Exit Sub
        End If

        ' With DecimalPlaces set to 0, the value is already whole. Decimal.ToInt32 then converts
        ' it directly, so a value of 80 becomes 80.
        Dim NewTriggerPercentage As Integer = Decimal.ToInt32(nudCallNextSingerTriggerPercentage.Value)

        Try

            DatabaseHelper.SaveCallNextSingerTriggerPercentage(NewTriggerPercentage)

        Catch ex As Exception

            ' On a failed save, the spinner and the status label are rolled back to the cached
            ' value, so the UI never shows a percentage that was not stored.
            SelectCurrentCallNextSingerTriggerPercentageInSettingsControl()
            UpdateCallNextSingerTriggerPercentageStatus()
            frmKaraPlayerDialog.ShowError(Me, "Call Next Singer", "KaraPlayer could not save the call next singer trigger percentage." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            Exit Sub

        End Try

        ' The cache is updated only after the save succeeds. This keeps the cache, the spinner and
        ' the database in step.
        CurrentCallNextSingerTriggerPercentage = NewTriggerPercentage

        SelectCurrentCallNextSingerTriggerPercentageInSettingsControl()
        UpdateCallNextSingerTriggerPercentageStatus()

        Dim ConfirmationText As String = "Call next singer trigger percentage saved."
        ConfirmationText = ConfirmationText & Environment.NewLine & Environment.NewLine
        ConfirmationText = ConfirmationText & "Current trigger point: " & CurrentCallNextSingerTriggerPercentage.ToString() & "% through karaoke playback."

        frmKaraPlayerDialog.ShowInformation(Me, "Call Next Singer", ConfirmationText, "OK")

    End Sub

    ''' <summary>
    ''' Selects the combo item whose ModeValue matches the saved mode. The comparison ignores case
    ''' and trims surrounding spaces, so a stored "ask " selects the Ask item. When nothing matches,
    ''' the first item (Auto) is selected.
    ''' </summary>
    Private Sub SelectCurrentCallNextSingerModeInSettingsCombo()

        If cboCallNextSingerMode Is Nothing Then
            Exit Sub
        End If

        Dim CurrentCallNextSingerMode As String = DatabaseHelper.GetCallNextSingerMode().Trim()

        For Index As Integer = 0 To cboCallNextSingerMode.Items.Count - 1

            Dim CurrentItem As CallNextSingerModeListItem = TryCast(cboCallNextSingerMode.Items(Index), CallNextSingerModeListItem)

            If CurrentItem IsNot Nothing AndAlso String.Equals(CurrentItem.ModeValue, CurrentCallNextSingerMode, StringComparison.OrdinalIgnoreCase) Then
                cboCallNextSingerMode.SelectedIndex = Index
                Exit Sub
            End If

        Next

        If cboCallNextSingerMode.Items.Count > 0 Then
            cboCallNextSingerMode.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Falls back to "Auto" when the combo has not been built or has no selection. That keeps the
    ''' result consistent with the Auto default used by the combo and the display text.
    ''' </summary>
    Private Function GetSelectedCallNextSingerMode() As String

        If cboCallNextSingerMode Is Nothing Then
            Return "Auto"
        End If

        Dim SelectedItem As CallNextSingerModeListItem = TryCast(cboCallNextSingerMode.SelectedItem, CallNextSingerModeListItem)

        If SelectedItem Is Nothing Then
            Return "Auto"
        End If

        Return SelectedItem.ModeValue

    End Function

    ''' <summary>
    ''' Only "Ask" and "Off" (in any letter case) get their own text. Any other value, including
    ''' Nothing or an unknown string, is shown as Auto.
    ''' </summary>
    Private Function GetCallNextSingerModeDisplayText(CallNextSingerMode As String) As String

        If String.Equals(CallNextSingerMode, "Ask", StringComparison.OrdinalIgnoreCase) Then
            Return "Ask - show confirmation dialog"
        ElseIf String.Equals(CallNextSingerMode, "Off", StringComparison.OrdinalIgnoreCase) Then
            Return "Off - leave next singer queued"
        End If

        Return "Auto - call next singer automatically"

    End Function

    Private Sub UpdateCallNextSingerModeStatus()

        If lblCallNextSingerModeStatus Is Nothing Then
            Exit Sub
        End If

        ' The mode is re-read from the database on every update, so the label shows what is stored
        ' rather than what is currently selected in the combo.
        Dim CurrentCallNextSingerMode As String = DatabaseHelper.GetCallNextSingerMode()

        lblCallNextSingerModeStatus.Text = "Current mode: " & GetCallNextSingerModeDisplayText(CurrentCallNextSingerMode) & "."

    End Sub

    Private Sub cmdApplyCallNextSingerMode_Click(sender As Object, e As EventArgs)

        Try

            Dim SelectedCallNextSingerMode As String = GetSelectedCallNextSingerMode()

            DatabaseHelper.SaveCallNextSingerMode(SelectedCallNextSingerMode)

            ' After saving, the combo is re-selected from the database, so it reflects the stored
            ' value. The confirmation text below, however, is built from the value that was
            ' selected before the save.
            SelectCurrentCallNextSingerModeInSettingsCombo()
            UpdateCallNextSingerModeStatus()

            Dim ConfirmationText As String = "Call next singer mode saved."
            ConfirmationText = ConfirmationText & Environment.NewLine & Environment.NewLine
            ConfirmationText = ConfirmationText & "Current mode: " & GetCallNextSingerModeDisplayText(SelectedCallNextSingerMode)

            frmKaraPlayerDialog.ShowInformation(Me, "Call Next Singer", ConfirmationText, "OK")

        Catch ex As Exception

            frmKaraPlayerDialog.ShowError(Me, "Call Next Singer", "KaraPlayer could not save the call next singer mode." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")

        End Try

    End Sub

    ''' <summary>
    ''' Creates the coordinator lazily on first use. At creation it registers a FormClosed handler
    ''' that disposes both the coordinator and the subscription timer and clears their fields.
    ''' </summary>
    Private Function GetCommercialOnlineV4Coordinator() As CommercialOnlineV4ServiceCoordinator

        If _commercialOnlineV4Coordinator Is Nothing Then

            _commercialOnlineV4Coordinator = New CommercialOnlineV4ServiceCoordinator()

            AddHandler Me.FormClosed, Sub(sender, e)

                          If _commercialOnlineV4Coordinator IsNot Nothing Then
                              _commercialOnlineV4Coordinator.Dispose()
                              _commercialOnlineV4Coordinator = Nothing
                          End If

                          If _commercialOnlineV4SubscriptionTimer IsNot Nothing Then
                              _commercialOnlineV4SubscriptionTimer.Stop()
                              _commercialOnlineV4SubscriptionTimer.Dispose()
                              _commercialOnlineV4SubscriptionTimer = Nothing
                          End If

                      End Sub

        End If

        Return _commercialOnlineV4Coordinator

    End Function

    Private Function CommercialOnlineV4IsActivated() As Boolean
        ' Counts as activated only when the desktop online feature is switched on and the
        ' coordinator reports a local activation.
        Return CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso GetCommercialOnlineV4Coordinator().IsLocallyActivated
    End Function

    Private Function CommercialOnlineV4HostedFeaturesAvailable() As Boolean
        ' When the desktop online feature is switched off, hosted features are not gated at all.
        ' Otherwise they are available only in the Active state, so Checking and Unavailable also
        ' block them.
        If Not CommercialOnlineV4Configuration.IsDesktopEnabled Then Return True
        Return _commercialOnlineV4EntitlementState = CommercialOnlineV4EntitlementState.Active
    End Function

    Private Function CommercialOnlineV4AccountActionRequired() As Boolean
        Return CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso Not CommercialOnlineV4HostedFeaturesAvailable()
    End Function

    ''' <summary>
    ''' Separates a definite loss of access from a transient one. Inactive and
    ''' AuthenticationRequired always count. NotActivated counts only while the coordinator has no
    ''' local activation. Checking, Unavailable and Active never count, so a network failure does
    ''' not close requests.
    ''' </summary>
    Private Function CommercialOnlineV4AccessIsConfirmedUnavailable() As Boolean
        If Not CommercialOnlineV4Configuration.IsDesktopEnabled Then Return False
        Select Case _commercialOnlineV4EntitlementState
            Case CommercialOnlineV4EntitlementState.NotActivated
                Return Not GetCommercialOnlineV4Coordinator().IsLocallyActivated
            Case CommercialOnlineV4EntitlementState.Inactive,
                 CommercialOnlineV4EntitlementState.AuthenticationRequired
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns True when the caller should stop because an offer was handled, and False when the
    ''' caller may go on. Each offer is shown at most once per form per feature. For example, a
    ''' second "songbook" call sets alreadyShown to True and returns True with no dialog.
    ''' </summary>
    Private Function ShowCommercialOnlineV4FeatureOffer(featureName As String) As Boolean
        If Not CommercialOnlineV4Configuration.IsDesktopEnabled OrElse CommercialOnlineV4HostedFeaturesAvailable() Then Return False
        ' Offers are made only for NotActivated, Inactive and AuthenticationRequired. Checking and
        ' Unavailable return False, so the caller is not blocked while access is still unknown.
        If _commercialOnlineV4EntitlementState <> CommercialOnlineV4EntitlementState.NotActivated AndAlso
           _commercialOnlineV4EntitlementState <> CommercialOnlineV4EntitlementState.Inactive AndAlso
           _commercialOnlineV4EntitlementState <> CommercialOnlineV4EntitlementState.AuthenticationRequired Then
            Return False
        End If

        Dim displayFeatureName = If(featureName, String.Empty).Trim()
        Dim benefit As String
        Dim alreadyShown As Boolean

        ' Only "Songbook" (in any letter case) selects the songbook offer. Any other name,
        ' including Nothing or an empty string, selects the online requests offer.
        If String.Equals(displayFeatureName, "Songbook", StringComparison.OrdinalIgnoreCase) Then
            displayFeatureName = "Online Songbooks"
            benefit = "publish your songbooks, assign a songbook to each venue, create venue QR codes and accept phone requests"
            alreadyShown = _commercialOnlineV4SongbookOfferShown
            ' The shown flag is set before the dialog opens, so choosing Not Now also suppresses
            ' the offer for the rest of the session.
            _commercialOnlineV4SongbookOfferShown = True
        Else
            displayFeatureName = "Online Requests"
            benefit = "let singers browse your songbook, send requests from their phones and use your venue QR codes"
            alreadyShown = _commercialOnlineV4OnlineRequestsOfferShown
            _commercialOnlineV4OnlineRequestsOfferShown = True
        End If

        If alreadyShown Then Return True

        Dim message = displayFeatureName & " are part of KaraPlayer Online." &
            Environment.NewLine & Environment.NewLine &
            "The full service lets you " & benefit & "." &
            Environment.NewLine & Environment.NewLine &
            "Plans start at £10. Karaoke playback remains free and works without an online subscription." &
            Environment.NewLine & Environment.NewLine &
            "Already purchased? Choose Activate / Manage."

        Select Case frmKaraPlayerDialog.ShowChoice(Me, "Get KaraPlayer Online", message,
               "View Plans", "Activate / Manage", "Not Now", KaraPlayerDialogIcon.Information)
            Case KaraPlayerDialogResult.PrimaryAction
                Try
                    ' UseShellExecute makes the operating system open the address with its default
                    ' handler, usually the browser. A failure is logged and reported, not
                    ' rethrown.
                    StartInShell(New ProcessStartInfo(CommercialOnlineV4BillingUrl) With {.UseShellExecute = True})
                Catch ex As Exception
                    KaraPlayerDiagnosticsHelper.LogHandledError(
                        "Open KaraPlayer Online plans",
                        ex.ToString())
                    frmKaraPlayerDialog.ShowWarning(
                        Me,
                        "KaraPlayer Online",
                        "The plans page could not be opened. Please try again.",
                        "OK")
                End Try
            Case KaraPlayerDialogResult.SecondaryAction
                ShowCommercialOnlineV4AccountDialog()
                ' The account dialog may change the entitlement state, so the dependent controls
                ' are refreshed straight after it closes.
                ApplyCommercialOnlineV4HostedFeatureStateToUi()
        End Select

        Return True
    End Function

    Private Function GetCommercialOnlineV4MarketingMessage() As String
        ' Active and NotActivated both fall through to Case Else, which gives the purchase and
        ' activation message.
        Select Case _commercialOnlineV4EntitlementState
            Case CommercialOnlineV4EntitlementState.Checking
                Return "Checking KaraPlayer Online access. Karaoke playback remains available."
            Case CommercialOnlineV4EntitlementState.Inactive
                Return "Your KaraPlayer Online subscription is not active. Renew it to use online songbooks, QR codes and phone requests."
            Case CommercialOnlineV4EntitlementState.AuthenticationRequired
                Return "This KaraPlayer Online activation needs attention. Reactivate this computer or contact support."
            Case CommercialOnlineV4EntitlementState.Unavailable
                Return "KaraPlayer could not confirm Online access. Check the internet connection and try again. Karaoke playback remains available."
            Case Else
                Return "KaraPlayer Online is required for online songbooks, QR codes and phone requests. Activate an existing subscription or buy access from GBP 10."
        End Select
    End Function

    ''' <summary>
    ''' Returns True only when the online feature is on and access is not Active. In that case it
    ''' has already shown the account dialog and refreshed the UI.
    ''' </summary>
    Private Function HandleCommercialOnlineV4AccountAction() As Boolean
        If Not CommercialOnlineV4AccountActionRequired() Then
            Return False
        End If

        ShowCommercialOnlineV4AccountDialog()
        ApplyCommercialOnlineV4HostedFeatureStateToUi()
        Return True
    End Function

    Private Sub SetCommercialOnlineV4EntitlementState(newState As CommercialOnlineV4EntitlementState)
        _commercialOnlineV4EntitlementState = newState
        If _commercialOnlineV4SubscriptionTimer IsNot Nothing Then
            ' Polls every 15000 ms while the service cannot be reached, so recovery is noticed
            ' quickly. Every other state polls every 900000 ms, which is 15 minutes.
            _commercialOnlineV4SubscriptionTimer.Interval =
                If(newState = CommercialOnlineV4EntitlementState.Unavailable, 15000, 900000)
        End If
        ' Public requests are closed only when loss of access is confirmed and a venue is selected
        ' (an ID above 0).
        If CommercialOnlineV4AccessIsConfirmedUnavailable() AndAlso CurrentVenueID > 0 Then
            SetCurrentVenuePublicRequestsOpen(False)
        End If
        ApplyCommercialOnlineV4HostedFeatureStateToUi()
    End Sub

    ''' <summary>
    ''' Maps a reply to a state in a fixed order. A success status always means Active. Next, the
    ''' SUBSCRIPTION_INACTIVE error code is checked, so it wins over any status. Then a 401 status
    ''' maps to AuthenticationRequired. Anything else maps to Unavailable.
    ''' </summary>
    Private Sub UpdateCommercialOnlineV4EntitlementStateFromResponse(response As CommercialOnlineV4Response)
        If response IsNot Nothing AndAlso response.IsSuccessStatusCode Then
            SetCommercialOnlineV4EntitlementState(CommercialOnlineV4EntitlementState.Active)
        ElseIf String.Equals(CommercialOnlineV4Runtime.ReadString(response, "error_code"),
                             "SUBSCRIPTION_INACTIVE",
                             StringComparison.OrdinalIgnoreCase) Then
            SetCommercialOnlineV4EntitlementState(CommercialOnlineV4EntitlementState.Inactive)
        ElseIf response IsNot Nothing AndAlso response.StatusCode = HttpStatusCode.Unauthorized Then
            SetCommercialOnlineV4EntitlementState(CommercialOnlineV4EntitlementState.AuthenticationRequired)
        Else
            SetCommercialOnlineV4EntitlementState(CommercialOnlineV4EntitlementState.Unavailable)
        End If
    End Sub

    Private Sub ApplyCommercialOnlineV4HostedFeatureStateToUi()
        ' Returns early on a disposed or disposing form, since BeginInvoke needs a live window
        ' handle.
        If IsDisposed OrElse Disposing Then
            Return
        End If

        ' State changes can arrive from async continuations off the UI thread, so the refresh is
        ' re-posted onto the UI thread before any control is touched.
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf ApplyCommercialOnlineV4HostedFeatureStateToUi))
            Return
        End If
        UpdateSettingsOnlineRequestsVenueCodeLabel()
        UpdateOnlineRequestsButtonStates()
        UpdateSongbookVenueDisplay()
        UpdateLiveOnlineRequestsStateIndicator()
    End Sub

    Private Function EnsureCommercialOnlineV4SessionForCurrentVenueAsync(Optional statusUpdate As Action(Of String) = Nothing,
                                                                         Optional cancellationToken As CancellationToken = Nothing) As Task(Of String)
        ' Thin wrapper kept so callers can ask for a session. The real work is done by the
        ' venue-context method, which receives the same progress callback and cancellation token.
        Return EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync(statusUpdate, cancellationToken)
    End Function

    Private Sub AddCommercialOnlineV4StagingButton(buttonPanel As FlowLayoutPanel)
        AddCommercialOnlineV4Button(buttonPanel)
    End Sub

    Private Sub AddCommercialOnlineV4Button(buttonPanel As FlowLayoutPanel)

        ' With no panel or with the online feature switched off, neither the button nor
        ' subscription monitoring is set up.
        If buttonPanel Is Nothing OrElse Not CommercialOnlineV4Configuration.IsDesktopEnabled Then
            Return
        End If

        Dim accountButton As New Button() With {
            .Name = "cmdCommercialOnlineV4Account",
            .Text = "KaraPlayer Online",
            .Width = 255,
            .Height = 48,
            .MinimumSize = New Size(255, 48),
            .Margin = New Padding(0, 0, 12, 0),
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        }
        AddHandler accountButton.Click, Sub(sender, e) ShowCommercialOnlineV4AccountDialog()
        buttonPanel.Controls.Add(accountButton)

        ' Adding the button is what starts subscription monitoring, so monitoring runs only on
        ' forms that received this button.
        BeginCommercialOnlineV4SubscriptionMonitoring()

    End Sub

    Private Sub BeginCommercialOnlineV4SubscriptionMonitoring()

        If Not CommercialOnlineV4Configuration.IsDesktopEnabled Then
            Return
        End If

        ' With no local activation, no server check is made. The connection alert is cleared, the
        ' state becomes NotActivated (which closes public requests for a selected venue), and any
        ' running timer is stopped.
        If Not GetCommercialOnlineV4Coordinator().IsLocallyActivated Then

            OnlineConnectionAlert.Connected()
            If OnlineConnectionWarning IsNot Nothing Then
                OnlineConnectionWarning.Close()
            End If

            SetCommercialOnlineV4EntitlementState(CommercialOnlineV4EntitlementState.NotActivated)

            If _commercialOnlineV4SubscriptionTimer IsNot Nothing Then
                _commercialOnlineV4SubscriptionTimer.Stop()
            End If

            Return

        End If

        ' Checking is set before the first reply arrives. Hosted features read as unavailable
        ' meanwhile, but public requests are not closed, because Checking is not a confirmed loss
        ' of access.
        SetCommercialOnlineV4EntitlementState(CommercialOnlineV4EntitlementState.Checking)

        ' The timer is created only once and then reused, so repeated calls do not stack Tick
        ' handlers.
        If _commercialOnlineV4SubscriptionTimer Is Nothing Then
            _commercialOnlineV4SubscriptionTimer = New System.Windows.Forms.Timer()
            _commercialOnlineV4SubscriptionTimer.Interval = 900000
            AddHandler _commercialOnlineV4SubscriptionTimer.Tick,
                Async Sub(sender, e)
                    ' The periodic check updates the state from the reply, or marks access
                    ' Unavailable when no reply comes.
                    Await CheckCommercialOnlineV4SubscriptionAsync()
                End Sub
        End If

        _commercialOnlineV4SubscriptionTimer.Start()

        ' Queues one immediate check on the UI thread, so the first result does not have to wait
        ' 15 minutes for the first timer tick.
        BeginInvoke(Async Sub() Await CheckCommercialOnlineV4SubscriptionAsync())

    End Sub

    End Class

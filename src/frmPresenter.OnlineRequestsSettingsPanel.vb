' Builds and refreshes the Online Requests group on the settings tab, and supports the
' online-requests grid with row selection, a context menu and search-text cleanup.
' BuildOnlineRequestsSettingsPanelOnSettingsTab creates the controls, stores the venue-code box,
' status label and two buttons in form fields, and then calls
' UpdateSettingsOnlineRequestsVenueCodeLabel. That refresh reads the current venue's stored code,
' status and private-key flag to set the text and enabled state of those controls. Whether a venue
' counts as active is decided only by VenueOnlineRequestsAreActive, which the refresh reaches
' through CurrentVenueOnlineRequestsAreActive. Both grid handlers select the clicked row before
' acting, so the request lookups they trigger read that row.
Option Strict On

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Windows.Forms.MonthCalendar

Imports AxWMPLib
Imports WMPLib

Imports NAudio
Imports NAudio.Dsp
Imports NAudio.Extras
Imports NAudio.Wave
Imports SoundTouch

Imports Microsoft.Data.Sqlite
Imports KaraPlayer.KaraPlayer
Imports System.Diagnostics.Metrics
Imports System.ComponentModel.Design.ObjectSelectorEditor

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Selects the combo entry whose TimezoneId matches the given ID, ignoring case, and adds an
    ''' entry for an unknown ID so the saved value can still be shown and selected.
    ''' </summary>
    Private Sub SetOnlineRequestsScheduleTimezoneSelection(ByVal TimezoneId As String)
        If cboOnlineRequestsScheduleTimezone Is Nothing Then Exit Sub

        Dim CleanTimezoneId As String = (If(TimezoneId, "")).Trim
        ' A null, empty or all-blank ID falls back to the Europe/London ID, so the combo always
        ' ends with a selection.
        If String.IsNullOrWhiteSpace(CleanTimezoneId) Then CleanTimezoneId = "Europe/London"

        For Each Item As Object In cboOnlineRequestsScheduleTimezone.Items
            Dim TimezoneItem As OnlineRequestsTimezoneListItem = TryCast(Item, OnlineRequestsTimezoneListItem)
            ' Items that are not OnlineRequestsTimezoneListItem are skipped. The case-insensitive
            ' compare makes "europe/london" match a stored "Europe/London" entry.
            If TimezoneItem IsNot Nothing AndAlso String.Equals(TimezoneItem.TimezoneId, CleanTimezoneId, StringComparison.OrdinalIgnoreCase) Then
                cboOnlineRequestsScheduleTimezone.SelectedItem = TimezoneItem
                Exit Sub
            End If
        Next

        ' An unmatched ID becomes its own item, with the ID as its display text. A second call
        ' with the same ID finds this item in the loop above, so repeated calls do not add
        ' duplicates.
        Dim CustomTimezoneItem As New OnlineRequestsTimezoneListItem With {
            .DisplayText = CleanTimezoneId,
            .TimezoneId = CleanTimezoneId
        }
        cboOnlineRequestsScheduleTimezone.Items.Add(CustomTimezoneItem)
        cboOnlineRequestsScheduleTimezone.SelectedItem = CustomTimezoneItem
    End Sub

    ''' <summary>
    ''' Creates the Online Requests group box, its layout and its buttons, wires their events, and
    ''' then fills in the venue state through UpdateSettingsOnlineRequestsVenueCodeLabel.
    ''' </summary>
    Private Sub BuildOnlineRequestsSettingsPanelOnSettingsTab()
        ' The flag is set before anything else, so the panel is built at most once per form. A
        ' call made while tabSettings is Nothing also sets the flag.
        If OnlineRequestsSettingsPanelBuilt Then Exit Sub
        OnlineRequestsSettingsPanelBuilt = True

        If tabSettings Is Nothing Then Exit Sub

        ' Scrolling lets the group, which is placed at a fixed vertical offset of 405, stay
        ' reachable when the tab is shorter than its contents.
        tabSettings.AutoScroll = True

        Dim GroupFont As Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        Dim RowLabelFont As Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        Dim InputFont As Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        Dim ButtonFont As Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        Dim ButtonHeight As Integer = 42

        Dim OnlineRequestsGroupBox As New GroupBox With {
            .Name = "grpOnlineRequestsSettings",
            .Text = "Online Requests",
            .Location = New Point(8, 405),
            .Size = New Size(GetSettingsPanelPreferredWidth, 285),
            .Anchor = (AnchorStyles.Top Or AnchorStyles.Left),
            .Padding = New Padding(14, 18, 14, 14),
            .Margin = New Padding(8),
            .Font = GroupFont
        }

        Dim MainLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The four fixed rows take 38 + 44 + 44 + 58 = 184 pixels. The last, percent-sized row
        ' gives the status label whatever height remains inside the 285-pixel group box.
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim IntroLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Configure the online request API address and activate online requests for the current venue.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = RowLabelFont,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 2, 0, 2)
        }

        Dim ApiBaseUrlLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        ApiBaseUrlLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        ApiBaseUrlLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim ApiBaseUrlLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "API URL:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = GroupFont,
            .Margin = New Padding(0)
        }

        ' The API URL box starts from the stored setting. When nothing is stored, the fixed
        ' default below is used instead.
        txtSettingsOnlineRequestsApiBaseUrl = New TextBox With {
            .Dock = DockStyle.Fill,
            .Font = RowLabelFont,
            .Margin = New Padding(0, 4, 0, 4),
            .Text = DatabaseHelper.GetOnlineRequestsApiBaseUrl
        }
        If String.IsNullOrWhiteSpace(txtSettingsOnlineRequestsApiBaseUrl.Text) Then
            txtSettingsOnlineRequestsApiBaseUrl.Text = "https://www.requests-host.example/karaplayer/api"
        End If

        ApiBaseUrlLayout.Controls.Add(ApiBaseUrlLabel, 0, 0)
        ApiBaseUrlLayout.Controls.Add(txtSettingsOnlineRequestsApiBaseUrl, 1, 0)

        ' Only the first two of the three columns hold controls. The third, percent-sized column
        ' takes the spare width, which keeps the read-only code box at 135 pixels wide.
        Dim InfoLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        InfoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        InfoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        InfoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim VenueCodeLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Venue code:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = GroupFont,
            .Margin = New Padding(0)
        }

        ' Read-only because the venue code is only ever written by
        ' UpdateSettingsOnlineRequestsVenueCodeLabel.
        txtSettingsOnlineRequestsVenueCode = New TextBox With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .Font = New Font("Arial Narrow", 13, FontStyle.Bold),
            .Margin = New Padding(0, 4, 12, 4),
            .TextAlign = HorizontalAlignment.Center
        }

        InfoLayout.Controls.Add(VenueCodeLabel, 0, 0)
        InfoLayout.Controls.Add(txtSettingsOnlineRequestsVenueCode, 1, 0)

        Dim ButtonLayout As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 8, 0, 0),
            .Margin = New Padding(0)
        }

        Dim cmdOnlineRequestsSettings As New Button With {
            .Text = "Activate Online Requests",
            .Width = 210,
            .Height = ButtonHeight,
            .Margin = New Padding(0, 0, 12, 0),
            .Font = ButtonFont
        }
        AddHandler cmdOnlineRequestsSettings.Click, AddressOf cmdOnlineRequestsSettings_Click
        ' The local button is kept in a form field so the refresh method can later change its
        ' caption and enabled state.
        cmdSettingsOnlineRequestsSettings = cmdOnlineRequestsSettings
        ButtonLayout.Controls.Add(cmdSettingsOnlineRequestsSettings)

        Dim cmdSoftReset As New Button With {
            .Text = "Soft Reset Online Setup",
            .Width = 220,
            .Height = ButtonHeight,
            .Margin = New Padding(0, 0, 12, 0),
            .Font = GroupFont
        }
        AddHandler cmdSoftReset.Click, AddressOf cmdSoftResetOnlineSetup_Click
        ' Stored in a field for the same reason. The refresh enables it only when the venue has
        ' something to reset.
        cmdSoftResetOnlineSetup = cmdSoftReset
        ButtonLayout.Controls.Add(cmdSoftResetOnlineSetup)
        ' The extra staging button is appended to the same flow panel, after the two buttons
        ' above.
        AddCommercialOnlineV4StagingButton(ButtonLayout)

        ' This label is created empty. UpdateSettingsOnlineRequestsVenueCodeLabel fills it with
        ' the venue status or with a message about the account.
        lblSettingsOnlineRequestsVenueCode = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = RowLabelFont,
            .Padding = New Padding(0, 4, 0, 4),
            .Margin = New Padding(0)
        }

        MainLayout.Controls.Add(IntroLabel, 0, 0)
        MainLayout.Controls.Add(ApiBaseUrlLayout, 0, 1)
        MainLayout.Controls.Add(InfoLayout, 0, 2)
        MainLayout.Controls.Add(ButtonLayout, 0, 3)

        MainLayout.Controls.Add(lblSettingsOnlineRequestsVenueCode, 0, 4)

        OnlineRequestsGroupBox.Controls.Add(MainLayout)
        tabSettings.Controls.Add(OnlineRequestsGroupBox)
        ' Styling is applied after all children are added, so the whole control tree gets the
        ' Management theme.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(OnlineRequestsGroupBox, KaraPlayerThemeArea.Management)
        ' BringToFront keeps the group above any other settings controls that overlap its fixed
        ' location.
        OnlineRequestsGroupBox.BringToFront()

        EnsureSettingsTabResizeHandler()

        ' The handler is attached only when the tab page sits directly in a TabControl. Because
        ' the build runs once, the handler is also attached only once.
        Dim SettingsTabControl As TabControl = TryCast(tabSettings.Parent, TabControl)
        If SettingsTabControl IsNot Nothing Then
            AddHandler SettingsTabControl.SelectedIndexChanged, AddressOf SettingsTabControl_SelectedIndexChanged
        End If

        ' The controls must exist before this refresh, because it only updates fields that are not
        ' Nothing.
        UpdateSettingsOnlineRequestsVenueCodeLabel()
        ShiftSettingsPanelsForAudioOutput()
    End Sub

    ''' <summary>
    ''' Each tab switch creates a new SettingsTabScope with the sending TabControl and this form,
    ''' then forwards the event to it.
    ''' </summary>
    Private Sub SettingsTabControl_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim Scope As New SettingsTabScope With {.MainTabs = DirectCast(sender, TabControl), .Presenter = Me}
        Scope.MainTabs_SelectedIndexChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Sets the code box, status label and both buttons from one of three states: account action
    ''' required, no venue selected, or a selected venue that is either active or not.
    ''' </summary>
    Private Sub UpdateSettingsOnlineRequestsVenueCodeLabel()
        ' Stops only when both the label and the code box are missing. Each later step checks its
        ' own control for Nothing.
        If lblSettingsOnlineRequestsVenueCode Is Nothing AndAlso txtSettingsOnlineRequestsVenueCode Is Nothing Then Exit Sub

        ' The account check comes before the venue checks. Whatever the venue state, the main
        ' button then offers the account action, and soft reset stays disabled.
        If CommercialOnlineV4AccountActionRequired() Then
            If txtSettingsOnlineRequestsVenueCode IsNot Nothing Then
                txtSettingsOnlineRequestsVenueCode.Text = ""
            End If

            If lblSettingsOnlineRequestsVenueCode IsNot Nothing Then
                lblSettingsOnlineRequestsVenueCode.Text = GetCommercialOnlineV4MarketingMessage()
            End If

            If cmdSettingsOnlineRequestsSettings IsNot Nothing Then
                cmdSettingsOnlineRequestsSettings.Text = "Get KaraPlayer Online"
                cmdSettingsOnlineRequestsSettings.Enabled = True
            End If

            If cmdSoftResetOnlineSetup IsNot Nothing Then
                cmdSoftResetOnlineSetup.Enabled = False
            End If

            UpdateOnlineRequestsOpenCloseButtonText()
            Exit Sub
        End If

        ' A venue ID of zero or less means no venue. The activate button is disabled, because
        ' there is no venue to activate.
        If CurrentVenueID <= 0 Then
            If txtSettingsOnlineRequestsVenueCode IsNot Nothing Then
                txtSettingsOnlineRequestsVenueCode.Text = ""
            End If

            If lblSettingsOnlineRequestsVenueCode IsNot Nothing Then
                lblSettingsOnlineRequestsVenueCode.Text = "Current venue: no venue selected."
            End If

            If cmdSettingsOnlineRequestsSettings IsNot Nothing Then
                cmdSettingsOnlineRequestsSettings.Text = "Activate Online Requests"
                cmdSettingsOnlineRequestsSettings.Enabled = False
            End If

            If cmdSoftResetOnlineSetup IsNot Nothing Then
                cmdSoftResetOnlineSetup.Enabled = False
            End If

            UpdateOnlineRequestsOpenCloseButtonText()
            Exit Sub
        End If

        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(CurrentVenueID).Trim
        Dim VenueStatus As String = DatabaseHelper.GetVenueOnlineRequestStatus(CurrentVenueID).Trim
        ' Active means a non-blank code plus the status "Active online". For example, code "AB12"
        ' with status "active ONLINE" counts as active.
        Dim IsActive As Boolean = CurrentVenueOnlineRequestsAreActive()
        Dim PublicRequestState As String = GetCurrentVenuePublicRequestStateText()

        If txtSettingsOnlineRequestsVenueCode IsNot Nothing Then
            txtSettingsOnlineRequestsVenueCode.Text = VenueCode
        End If

        ' When the venue is active, the activate button is disabled and its caption shows that
        ' requests are active. The status line adds the public request state in lower case.
        If IsActive Then
            If lblSettingsOnlineRequestsVenueCode IsNot Nothing Then
                lblSettingsOnlineRequestsVenueCode.Text = "Current venue: " & CurrentVenueName & " - Active online - Public song requests " & PublicRequestState.ToLowerInvariant
            End If

            If cmdSettingsOnlineRequestsSettings IsNot Nothing Then
                cmdSettingsOnlineRequestsSettings.Text = "Online Requests Active"
                cmdSettingsOnlineRequestsSettings.Enabled = False
            End If
        Else

            If lblSettingsOnlineRequestsVenueCode IsNot Nothing Then
                ' Inactive messages are checked in this order: no code, then code without status,
                ' then the stored status itself. A blank code with status "Active online" still
                ' shows "not activated".
                If String.IsNullOrWhiteSpace(VenueCode) Then
                    lblSettingsOnlineRequestsVenueCode.Text = "Current venue: " & CurrentVenueName & " - online requests not activated."
                ElseIf String.IsNullOrWhiteSpace(VenueStatus) Then
                    lblSettingsOnlineRequestsVenueCode.Text = "Current venue: " & CurrentVenueName & " - code exists but is not confirmed active online."
                Else
                    lblSettingsOnlineRequestsVenueCode.Text = "Current venue: " & CurrentVenueName & " - " & VenueStatus
                End If
            End If

            If cmdSettingsOnlineRequestsSettings IsNot Nothing Then
                cmdSettingsOnlineRequestsSettings.Text = "Activate Online Requests"
                cmdSettingsOnlineRequestsSettings.Enabled = True
            End If
        End If

        ' Soft reset is available when any trace of an online setup exists: a code, a status, or a
        ' stored private API key. A venue with none of these has nothing to reset.
        If cmdSoftResetOnlineSetup IsNot Nothing Then
            cmdSoftResetOnlineSetup.Enabled = (Not String.IsNullOrWhiteSpace(VenueCode) OrElse
                                               Not String.IsNullOrWhiteSpace(VenueStatus) OrElse
                                               DatabaseHelper.VenueHasOnlineRequestPrivateApiKey(CurrentVenueID))
        End If

        ' Every path through this method ends by refreshing the open/close button text, so it
        ' stays in step with the venue state just shown.
        UpdateOnlineRequestsOpenCloseButtonText()

    End Sub

    ''' <summary>
    ''' Shows a modal warning built in code and returns True only when the dialog closes with OK.
    ''' That happens through the Soft Reset button or the Enter key. Cancel, Esc or closing the
    ''' window returns False.
    ''' </summary>
    Private Function ShowSoftResetOnlineSetupConfirmation(ByVal WarningText As String) As Boolean
        Using ConfirmForm As New Form
            ConfirmForm.Text = "Soft Reset Online Setup"
            ConfirmForm.StartPosition = FormStartPosition.CenterParent
            ConfirmForm.FormBorderStyle = FormBorderStyle.FixedDialog
            ConfirmForm.MinimizeBox = False
            ConfirmForm.MaximizeBox = False
            ConfirmForm.ShowInTaskbar = False
            ConfirmForm.ClientSize = New Size(720, 560)

            Dim MainLayout As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .Padding = New Padding(18),
                .Margin = New Padding(0)
            }
            ' The message row takes all height except the 58-pixel button strip at the bottom.
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))

            Dim MessageLayout As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 1,
                .Padding = New Padding(0),
                .Margin = New Padding(0)
            }
            MessageLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 64))
            MessageLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            Dim WarningIcon As New Label With {
                .Dock = DockStyle.Top,
                .AutoSize = False,
                .Text = "!",
                .TextAlign = ContentAlignment.TopCenter,
                .Font = New Font("Segoe UI Symbol", 30, FontStyle.Regular),
                .Height = 58,
                .Margin = New Padding(0, 4, 10, 0)
            }

            Dim WarningPanel As New Panel With {
                .Dock = DockStyle.Fill,
                .AutoScroll = True,
                .Margin = New Padding(0)
            }

            ' A maximum width of 600 with height 0 makes the auto-sized label wrap at 600 pixels
            ' and grow downward. The auto-scrolling panel then scrolls long warnings.
            Dim WarningLabel As New Label With {
                .AutoSize = True,
                .MaximumSize = New Size(600, 0),
                .Text = WarningText,
                .Font = New Font("Arial Narrow", 14, FontStyle.Regular),
                .Margin = New Padding(0)
            }
            WarningPanel.Controls.Add(WarningLabel)

            MessageLayout.Controls.Add(WarningIcon, 0, 0)
            MessageLayout.Controls.Add(WarningPanel, 1, 0)

            ' With right-to-left flow, the first button added, Cancel, sits at the far right, and
            ' Soft Reset appears to its left.
            Dim ButtonLayout As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 8, 0, 0),
                .Margin = New Padding(0)
            }

            Dim cmdCancel As New Button With {
                .Text = "Cancel",
                .Width = 150,
                .Height = 42,
                .DialogResult = DialogResult.Cancel,
                .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
                .Margin = New Padding(12, 0, 0, 0)
            }

            Dim cmdSoftReset As New Button With {
                .Text = "Soft Reset",
                .Width = 160,
                .Height = 42,
                .DialogResult = DialogResult.OK,
                .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
                .Margin = New Padding(0)
            }

            ButtonLayout.Controls.Add(cmdCancel)
            ButtonLayout.Controls.Add(cmdSoftReset)
            MainLayout.Controls.Add(MessageLayout, 0, 0)
            MainLayout.Controls.Add(ButtonLayout, 0, 1)
            ConfirmForm.Controls.Add(MainLayout)

            ' These set the Enter and Esc keys to the buttons whose DialogResult values decide the
            ' return value.
            ConfirmForm.AcceptButton = cmdSoftReset
            ConfirmForm.CancelButton = cmdCancel

            ' A styling failure is ignored so the confirmation still appears. The icon colour is
            ' set after the theme so the theme does not replace it.
            Try
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(ConfirmForm, KaraPlayerThemeArea.Management)
                WarningIcon.ForeColor = Color.Goldenrod
            Catch
            End Try

            ' The Using block disposes the form and its child controls after ShowDialog returns.
            Return (ConfirmForm.ShowDialog(Me) = DialogResult.OK)
        End Using
    End Function

    ''' <summary>
    ''' A venue is active only when its ID is positive, its stored code is not blank, and its
    ''' trimmed status equals "Active online", ignoring case.
    ''' </summary>
    Private Function VenueOnlineRequestsAreActive(ByVal VenueID As Integer) As Boolean
        If VenueID <= 0 Then Return False
        If String.IsNullOrWhiteSpace(DatabaseHelper.GetVenueOnlineRequestCode(VenueID).Trim) Then Return False
        Return String.Equals(DatabaseHelper.GetVenueOnlineRequestStatus(VenueID).Trim, "Active online", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function CurrentVenueOnlineRequestsAreActive() As Boolean
        Return VenueOnlineRequestsAreActive(CurrentVenueID)
    End Function

    ''' <summary>
    ''' Returns a message for the first missing piece, checked in the same order as the status
    ''' label: venue, then code, then status. A non-blank status is quoted as it is stored.
    ''' </summary>
    Private Function GetVenueOnlineRequestInactiveReason(ByVal VenueID As Integer) As String
        If VenueID <= 0 Then Return "No venue is selected."

        Dim VenueCode As String = DatabaseHelper.GetVenueOnlineRequestCode(VenueID).Trim
        If String.IsNullOrWhiteSpace(VenueCode) Then Return "Online requests have not been activated for this venue."

        Dim VenueStatus As String = DatabaseHelper.GetVenueOnlineRequestStatus(VenueID).Trim
        If String.IsNullOrWhiteSpace(VenueStatus) Then Return "This venue has a stored code, but it has not been confirmed as active online."

        Return "This venue is not active online. Current status: " & VenueStatus
    End Function

    Private Sub grdOnlineRequests_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A RowIndex of -1 is the column header, so double-clicking a header does nothing.
        If e.RowIndex < 0 OrElse grdOnlineRequests Is Nothing OrElse e.RowIndex >= grdOnlineRequests.Rows.Count Then Exit Sub

        grdOnlineRequests.ClearSelection()
        grdOnlineRequests.Rows(e.RowIndex).Selected = True
        ' The current cell is moved to column 1 of the clicked row. This requires the grid to have
        ' at least two columns.
        grdOnlineRequests.CurrentCell = grdOnlineRequests.Rows(e.RowIndex).Cells(1)

        ' Passing Nothing for all three arguments lets the match lookup run from the row just
        ' selected, without a real button event.
        FindLocalMatchForSelectedOnlineRequest(Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A right-click selects the clicked row and shows a context menu. Its items are enabled based
    ''' on the state at the time of the click.
    ''' </summary>
    Private Sub grdOnlineRequests_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Only right-clicks on data rows go further. Header clicks and other mouse buttons are
        ' ignored.
        If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 OrElse grdOnlineRequests Is Nothing OrElse e.RowIndex >= grdOnlineRequests.Rows.Count Then Exit Sub

        grdOnlineRequests.ClearSelection()
        grdOnlineRequests.Rows(e.RowIndex).Selected = True
        ' A ColumnIndex of -1 is the row header. In that case the row is still selected, but the
        ' current cell stays where it was.
        If e.ColumnIndex >= 0 AndAlso e.ColumnIndex < grdOnlineRequests.Columns.Count Then
            grdOnlineRequests.CurrentCell = grdOnlineRequests.Rows(e.RowIndex).Cells(e.ColumnIndex)
        End If

        ' The menu is built once, on first use, and added to the components container, so it is
        ' disposed along with the form.
        If OnlineRequestsContextMenu Is Nothing Then
            OnlineRequestsContextMenu = New ContextMenuStrip(components)

            OnlineRequestsContextIgnoreItem = New ToolStripMenuItem("Ignore request")
            AddHandler OnlineRequestsContextIgnoreItem.Click, AddressOf cmdOnlineRequestsIgnore_Click
            OnlineRequestsContextMenu.Items.Add(OnlineRequestsContextIgnoreItem)

            OnlineRequestsContextMessageItem = New ToolStripMenuItem("Message singer...")
            AddHandler OnlineRequestsContextMessageItem.Click, AddressOf MessageOnlineSinger_Click
            OnlineRequestsContextMenu.Items.Add(OnlineRequestsContextMessageItem)
        End If

        ' The Ignore item mirrors the Ignore button, so both allow the same action at the same
        ' time.
        OnlineRequestsContextIgnoreItem.Enabled = (cmdOnlineRequestsIgnore IsNot Nothing) AndAlso cmdOnlineRequestsIgnore.Enabled

        ' Messaging needs no send in progress, desktop messaging enabled, and a selected request
        ' that can be messaged. The row selected above is the one checked.
        OnlineRequestsContextMessageItem.Enabled = (Not SingerMessageSending) AndAlso
                                                   CommercialOnlineV4Configuration.IsDesktopEnabled AndAlso
                                                   CanMessageOnlineSinger(GetSelectedOnlineRequest())

        ' Cursor.Position is in screen coordinates. It is converted to grid client coordinates
        ' because Show places the menu relative to the grid.
        OnlineRequestsContextMenu.Show(grdOnlineRequests, grdOnlineRequests.PointToClient(Cursor.Position))
    End Sub

    ''' <summary>
    ''' Joins the non-blank parts with single spaces and then normalises them. For example,
    ''' ("Queen", "", "Don't Stop Me Now") becomes "Queen Don't Stop Me Now" and then "queen don t
    ''' stop me now".
    ''' </summary>
    Private Function BuildOnlineRequestBestGuessSearchText(ParamArray SearchParts() As String) As String
        Dim CombinedText As New StringBuilder

        ' A null array, or one with only blank parts, leaves the builder empty, so the result is
        ' "".
        If SearchParts IsNot Nothing Then
            For SearchPartIndex As Integer = 0 To SearchParts.Length - 1
                If Not String.IsNullOrWhiteSpace(SearchParts(SearchPartIndex)) Then
                    If CombinedText.Length > 0 Then CombinedText.Append(" ")
                    CombinedText.Append(SearchParts(SearchPartIndex))
                End If
            Next
        End If

        Return SanitiseOnlineRequestSearchText(CombinedText.ToString)
    End Function

    ''' <summary>
    ''' Keeps letters and digits in lower case and turns each run of other characters into a single
    ''' space. For example, "  AC/DC -- Thunderstruck!" becomes "ac dc thunderstruck".
    ''' </summary>
    Private Function SanitiseOnlineRequestSearchText(ByVal InputText As String) As String
        If String.IsNullOrWhiteSpace(InputText) Then Return ""

        Dim CleanText As New StringBuilder
        ' Starting as True drops any leading punctuation or spaces, because a separator is written
        ' only after a letter or digit.
        Dim PreviousWasSpace As Boolean = True

        For CharIndex As Integer = 0 To InputText.Length - 1
            Dim CurrentChar As Char = InputText(CharIndex)
            ' Char.IsLetterOrDigit is Unicode-aware, so accented letters and non-Latin digits are
            ' kept. ToLowerInvariant lowercases them the same way under every culture.
            If Char.IsLetterOrDigit(CurrentChar) Then
                CleanText.Append(Char.ToLowerInvariant(CurrentChar))
                PreviousWasSpace = False
            ElseIf Not PreviousWasSpace Then
                CleanText.Append(" ")
                PreviousWasSpace = True
            End If
        Next

        ' Trim removes the one trailing space left by closing punctuation, such as the "!" in the
        ' example above.
        Return CleanText.ToString.Trim
    End Function
End Class

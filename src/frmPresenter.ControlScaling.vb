' Builds the online account dialog and runs its activation and access-check flow, then supplies
' the size, padding and font scaling used by the live queue tools panel and the online request
' match dialog. The dialog's Activate button calls TryActivateCommercialOnlineV4Coordinator, which
' on success starts subscription monitoring and then calls
' TryConfirmCommercialOnlineV4CoordinatorEntitlement. That check updates the entitlement state and
' stores the reply, formatted by DescribeCommercialOnlineV4Entitlement, in the coordinator's
' LastStatusMessage for the dialog to show. Scaling divides a host control's current client size
' by a fixed baseline size: the live queue helpers measure tabQueue and the match dialog helpers
' measure the form itself. Heights are clipped to the screen's working area below the control, and
' fonts grow or shrink more gently than sizes.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Diagnostics
Imports System.Net.Http
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports NAudio.Dsp
Imports NAudio.Wave
Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

#Region "Commercial Online v4"

    ''' <summary>
    ''' Shows a modal account dialog built in code around the shared coordinator, and reapplies the
    ''' hosted feature state to the main form once it closes.
    ''' </summary>
    Private Sub ShowCommercialOnlineV4AccountDialog()
        Dim Coordinator As CommercialOnlineV4ServiceCoordinator = Me.GetCommercialOnlineV4Coordinator()
        Dim CurrentVenueCode As String = String.Empty
        ' A venue code is looked up only when a venue is selected (ID above zero); otherwise the
        ' venue code box stays empty. The code is trimmed and upper-cased before display.
        If Me.CurrentVenueID > 0 Then CurrentVenueCode = DatabaseHelper.GetVenueOnlineRequestCode(Me.CurrentVenueID).Trim.ToUpperInvariant
        ' The Using block disposes the dialog and all the controls built below once ShowDialog
        ' returns.
        Using Dialog As New Form()
            Dialog.Text = "KaraPlayer Online"
            Dialog.StartPosition = FormStartPosition.CenterParent
            Dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            Dialog.MinimizeBox = False
            Dialog.MaximizeBox = False
            Dialog.ShowInTaskbar = False
            Dialog.ClientSize = New Size(820, 660)
            Dialog.AutoScaleMode = AutoScaleMode.Dpi
            Dialog.Font = New Drawing.Font("Arial Narrow", 12.0!, FontStyle.Regular)

            ' Two columns: a fixed 170-pixel label column and an input column that takes the rest
            ' of the width. The eight rows are styled in order below, one style per row index.
            Dim MainTable As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 8, .Padding = New Padding(18)}
            MainTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0!))
            MainTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 76.0!))
            MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0!))
            MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0!))
            MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 64.0!))
            MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 64.0!))
            MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0!))
            ' Row 6, the status box, is the only percentage row, so it is the one that absorbs any
            ' extra height.
            MainTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 64.0!))

            Dim IntroLabel As New Label() With {.Dock = DockStyle.Fill, .Text = "KaraPlayer playback works without Online.", .TextAlign = ContentAlignment.MiddleLeft}
            MainTable.Controls.Add(IntroLabel, 0, 0)
            MainTable.SetColumnSpan(IntroLabel, 2)

            Dim EmailLabel As New Label() With {.Dock = DockStyle.Fill, .Text = "Account email:", .TextAlign = ContentAlignment.MiddleLeft}
            ' The email box starts with the coordinator's stored account email, so a known account
            ' is prefilled.
            Dim EmailTextBox As New TextBox() With {.Dock = DockStyle.Fill, .AutoSize = False, .MinimumSize = New Size(0, 40), .Text = Coordinator.AccountEmail, .Margin = New Padding(0, 8, 0, 8)}
            MainTable.Controls.Add(EmailLabel, 0, 1)
            MainTable.Controls.Add(EmailTextBox, 1, 1)

            Dim CodeLabel As New Label() With {.Dock = DockStyle.Fill, .Text = "One-use code:", .TextAlign = ContentAlignment.MiddleLeft}
            ' The one-use code is masked as it is typed.
            Dim AccountAuthorisationCodeTextBox As New TextBox() With {.Dock = DockStyle.Fill, .AutoSize = False, .MinimumSize = New Size(0, 40), .UseSystemPasswordChar = True, .Margin = New Padding(0, 8, 0, 8)}
            MainTable.Controls.Add(CodeLabel, 0, 2)
            MainTable.Controls.Add(AccountAuthorisationCodeTextBox, 1, 2)

            Dim OnlineActionsPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = New Padding(0)}
            Dim ActivateButton As New Button() With {.Text = "Activate This Computer", .Width = 220, .Height = 50, .MinimumSize = New Size(220, 50)}
            Dim AccessButton As New Button() With {.Text = "Check Online Access", .Width = 190, .Height = 50, .MinimumSize = New Size(190, 50)}
            Dim AddOnlineButton As New Button() With {.Text = "Buy / Manage Online", .Width = 185, .Height = 50, .MinimumSize = New Size(185, 50)}
            OnlineActionsPanel.Controls.Add(ActivateButton)
            OnlineActionsPanel.Controls.Add(AccessButton)
            OnlineActionsPanel.Controls.Add(AddOnlineButton)
            MainTable.Controls.Add(OnlineActionsPanel, 1, 3)

            Dim VenueCodeLabel As New Label() With {.Dock = DockStyle.Fill, .Text = "Active venue code:", .TextAlign = ContentAlignment.MiddleLeft}
            Dim VenueCodePanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = New Padding(0)}
            ' The venue code box is read-only and only displays the code looked up above.
            Dim VenueCodeTextBox As New TextBox() With {.Width = 145, .Height = 40, .AutoSize = False, .MinimumSize = New Size(145, 40), .ReadOnly = True, .CharacterCasing = CharacterCasing.Upper, .MaxLength = 80, .Text = CurrentVenueCode, .Margin = New Padding(0, 8, 8, 8)}
            Dim VenueCodeHelpLabel As New Label() With {.AutoSize = False, .Width = 430, .Height = 48, .TextAlign = ContentAlignment.MiddleLeft, .Text = "Requests can stay open while KaraPlayer is closed."}
            VenueCodePanel.Controls.Add(VenueCodeTextBox)
            VenueCodePanel.Controls.Add(VenueCodeHelpLabel)
            MainTable.Controls.Add(VenueCodeLabel, 0, 4)
            MainTable.Controls.Add(VenueCodePanel, 1, 4)

            ' The "D" format prints the installation GUID as 32 hex digits in hyphen-separated
            ' groups.
            Dim InstallationLabel As New Label() With {.Dock = DockStyle.Fill, .Text = "Installation identity:" & Environment.NewLine & Coordinator.InstallationGuid.ToString("D"), .TextAlign = ContentAlignment.MiddleLeft}
            MainTable.Controls.Add(InstallationLabel, 0, 5)
            MainTable.SetColumnSpan(InstallationLabel, 2)

            Dim StatusTextBox As New TextBox() With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .WordWrap = True, .TabStop = False, .Margin = New Padding(0, 4, 0, 4)}
            ' Entitlement states are tested before the local activation flag, so an activated
            ' computer whose access needs a new sign-in or has lapsed sees the renewal text rather
            ' than the "activated" text.
            If Me._commercialOnlineV4EntitlementState = CommercialOnlineV4EntitlementState.AuthenticationRequired Then
                StatusTextBox.Text = "This activation is no longer recognised. Enter the account email and a new one-use code."
            ElseIf Me._commercialOnlineV4EntitlementState = CommercialOnlineV4EntitlementState.Inactive Then
                StatusTextBox.Text = "Online access is not active. Renew access or enter a new one-use code."
            ElseIf Coordinator.IsLocallyActivated Then
                StatusTextBox.Text = "This computer is activated. Check Online Access to refresh."
            Else
                StatusTextBox.Text = "This computer is not activated."
            End If
            MainTable.Controls.Add(StatusTextBox, 0, 6)
            MainTable.SetColumnSpan(StatusTextBox, 2)

            Dim CloseButton As New Button() With {.Text = "Close", .Width = 110, .Height = 50, .MinimumSize = New Size(110, 50)}
            Dim ButtonPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Margin = New Padding(0)}
            ButtonPanel.Controls.Add(CloseButton)
            MainTable.Controls.Add(ButtonPanel, 0, 7)
            MainTable.SetColumnSpan(ButtonPanel, 2)

            Dim IsCoordinatorLocallyActivated As Func(Of Boolean) = Function() Coordinator.IsLocallyActivated

            ' When activated, the email, code and Activate controls are disabled so the account
            ' inputs cannot be resubmitted; the access check and billing buttons stay enabled in
            ' every state.
            Dim UpdateActivatedDisplayState =
                Sub(IsActivated As Boolean)
                    AccountAuthorisationCodeTextBox.Enabled = Not IsActivated
                    EmailTextBox.Enabled = Not IsActivated
                    ActivateButton.Enabled = Not IsActivated
                    AccessButton.Enabled = True
                    AddOnlineButton.Enabled = True
                End Sub

            AddHandler CloseButton.Click,
                Sub(Sender As Object, e As EventArgs)
                    Dialog.Close()
                End Sub
            AddHandler AddOnlineButton.Click,
                Sub(Sender As Object, e As EventArgs)
                    ' Buying and managing share the one billing page of this build.
                    Dim BuyUrl As String = CommercialOnlineV4BillingUrl
                    Dim ManageUrl As String = CommercialOnlineV4BillingUrl
                    ' An activated computer prefers the manage address and an unactivated one
                    ' prefers the buy address, each falling back to the other when empty. Both
                    ' variables hold the same billing address here, so either branch yields it.
                    Dim TargetUrl As String = If(Coordinator.IsLocallyActivated, If(String.IsNullOrWhiteSpace(ManageUrl), BuyUrl, ManageUrl), If(String.IsNullOrWhiteSpace(BuyUrl), ManageUrl, BuyUrl))
                    ' With no address at all the click does nothing.
                    If String.IsNullOrWhiteSpace(TargetUrl) Then Return
                    Try
                        ' UseShellExecute lets the shell open the address in the default browser
                        ' or URL handler.
                        StartInShell(New ProcessStartInfo(TargetUrl) With {.UseShellExecute = True})
                    Catch ex As Exception
                        ' No browser or URL handler: the failure is logged and reported instead of
                        ' ending the program.
                        KaraPlayerDiagnosticsHelper.LogHandledError(
                            "Open KaraPlayer Online billing page",
                            ex.ToString())
                        ' The warning is owned by the account dialog, so it appears over it rather
                        ' than over the main form.
                        frmKaraPlayerDialog.ShowWarning(
                            Dialog,
                            "KaraPlayer Online",
                            "The billing page could not be opened. Please try again.",
                            "OK")
                    End Try
                End Sub
            ' The dialog closes only when both activation and the following access check succeed;
            ' on any failure it stays open and the called function shows the reason.
            AddHandler ActivateButton.Click,
                Async Sub(Sender As Object, e As EventArgs)
                    Dim ActivatedSuccessfully As Boolean = Await Me.TryActivateCommercialOnlineV4Coordinator(Coordinator, EmailTextBox, AccountAuthorisationCodeTextBox, True)
                    If ActivatedSuccessfully Then Dialog.Close()
                End Sub
            AddHandler AccessButton.Click,
                Async Sub(Sender As Object, e As EventArgs)
                    ' Messages are shown by the check itself on failure; on success the status box
                    ' shows the formatted entitlement text kept in LastStatusMessage, or a fixed
                    ' line when that is blank.
                    Dim EntitlementConfirmed As Boolean = Await Me.TryConfirmCommercialOnlineV4CoordinatorEntitlement(Coordinator, EmailTextBox, True)
                    If EntitlementConfirmed Then
                        Dim StatusMessage As String = Coordinator.LastStatusMessage
                        If String.IsNullOrWhiteSpace(StatusMessage) Then StatusMessage = "KaraPlayer Online access is active on this computer."
                        ' The status box style is switched between normal and warning styling to
                        ' match the outcome of the check.
                        Global.KaraPlayer.KaraPlayerStyleHelper.ApplyStatusBox(StatusTextBox)
                        StatusTextBox.Text = StatusMessage
                    Else
                        Dim FailureMessage As String = "KaraPlayer Online access could not be confirmed."
                        Global.KaraPlayer.KaraPlayerStyleHelper.ApplyWarningBox(StatusTextBox)
                        StatusTextBox.Text = FailureMessage
                    End If
                    ' Inputs are locked only when the computer is locally activated and the check
                    ' just succeeded; a failed check unlocks them so a new code can be entered.
                    UpdateActivatedDisplayState(Coordinator.IsLocallyActivated AndAlso EntitlementConfirmed)
                End Sub

            ' The dialog opens with every input enabled; the fields are locked only after a
            ' successful access check made from this dialog.
            UpdateActivatedDisplayState(False)

            ' Esc triggers the Close button.
            Dialog.CancelButton = CloseButton
            Dialog.Controls.Add(MainTable)

            ' Styling runs after all controls are added, so it reaches the whole control tree.
            Global.KaraPlayer.KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(Dialog, KaraPlayerThemeArea.Management)
            Dialog.ShowDialog(Me)
        End Using
        ' Runs after the dialog closes whatever was done in it, so the main form reflects any
        ' activation or entitlement change.
        Me.ApplyCommercialOnlineV4HostedFeatureStateToUi()
    End Sub

    ''' <summary>
    ''' A failed reply returns only the server's message (or the default text). A successful one
    ''' builds a summary. For example, plan "Pro", 2 installations, 0 venues and interval "oneyear"
    ''' give the lines "KaraPlayer Online is active.", "Plan: Pro", "2 PCs; unlimited venues." and
    ''' "Billing: One year.".
    ''' </summary>
    Private Shared Function DescribeCommercialOnlineV4Entitlement(ByVal Response As CommercialOnlineV4Response) As String
        Dim AccountStatusMessage As String = Response.GetMessage("The online access check completed.")
        If Not Response.IsSuccessStatusCode Then Return AccountStatusMessage
        Dim PlanName As String = CommercialOnlineV4Runtime.ReadString(Response, "plan_name")
        Dim MaximumInstallations As Integer = CommercialOnlineV4Runtime.ReadInteger(Response, "maximum_installations", 0)
        Dim MaximumActiveVenues As Integer = CommercialOnlineV4Runtime.ReadInteger(Response, "maximum_active_venues", 0)
        Dim BillingInterval As String = CommercialOnlineV4Runtime.ReadString(Response, "billing_interval")
        Dim BillingIntervalDisplay As String
        ' The interval is matched case-insensitively after trimming; an unknown value is displayed
        ' exactly as received.
        Select Case BillingInterval.Trim.ToUpperInvariant
            Case "ONEMONTH"
                BillingIntervalDisplay = "One month"
            Case "ONEYEAR"
                BillingIntervalDisplay = "One year"
            Case "MONTHLY"
                BillingIntervalDisplay = "Monthly renewal"
            Case Else
                BillingIntervalDisplay = BillingInterval
        End Select
        ' Zero means no limit, and a missing field also reads as zero through the default, so it
        ' too is shown as "unlimited".
        Dim InstallationLimit As String = If(MaximumInstallations = 0, "unlimited", MaximumInstallations.ToString)
        Dim VenueLimit As String = If(MaximumActiveVenues = 0, "unlimited", MaximumActiveVenues.ToString)
        Dim EntitlementLines As New List(Of String) From {"KaraPlayer Online is active."}
        ' The plan line is left out when the plan name is empty.
        If PlanName.Length > 0 Then
            EntitlementLines.Add("Plan: " & PlanName)
        End If
        EntitlementLines.Add(InstallationLimit & " PCs; " & VenueLimit & " venues.")
        ' The billing line is left out when the server sends no interval.
        If BillingIntervalDisplay.Length > 0 Then
            EntitlementLines.Add("Billing: " & BillingIntervalDisplay & ".")
        End If
        Return String.Join(Environment.NewLine, EntitlementLines)
    End Function

    ''' <summary>
    ''' Activates this computer with the email and one-use code from the account dialog, starts the
    ''' subscription monitoring that start-up skipped, and confirms online access. Returns True only
    ''' when activation and the access check both succeed. Messages are shown only when
    ''' ShowMessages is True.
    ''' </summary>
    Private Async Function TryActivateCommercialOnlineV4Coordinator(ByVal Coordinator As CommercialOnlineV4ServiceCoordinator, ByVal EmailTextBox As TextBox, ByVal CodeTextBox As TextBox, ByVal ShowMessages As Boolean) As Task(Of Boolean)
        ' Messages are owned by the form holding the email box (the account dialog), or by the
        ' main form when the box is not on a form.
        Dim MessageOwner As Form = If(EmailTextBox.FindForm(), Me)
        Dim EmailAddress As String = EmailTextBox.Text.Trim
        Dim ActivationCode As String = CodeTextBox.Text.Trim
        ' Blank input after trimming fails at once without any server call.
        If EmailAddress.Length = 0 OrElse ActivationCode.Length = 0 Then
            If ShowMessages Then frmKaraPlayerDialog.ShowWarning(MessageOwner, "KaraPlayer Online", "Enter the account email and the one-use code.", "OK")
            Return False
        End If

        Try
            ' The legacy instance GUID is the one the older online requests service knows this
            ' installation by.
            Using Response As CommercialOnlineV4Response = Await Coordinator.ActivateAsync(EmailAddress, ActivationCode, DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid(), Threading.CancellationToken.None)
                ' A success reply without an installation ID leaves the computer not activated.
                If Not Response.IsSuccessStatusCode OrElse Not Coordinator.IsLocallyActivated Then
                    ' The server's own message is preferred; the fixed text is used only when the
                    ' reply carries none.
                    If ShowMessages Then frmKaraPlayerDialog.ShowWarning(MessageOwner, "KaraPlayer Online", Response.GetMessage("This computer could not be activated for KaraPlayer Online."), "OK")
                    Return False
                End If
            End Using
        Catch ex As Exception
            ' Any exception, including a network failure, is logged in full and reported by its
            ' message only; the computer stays unactivated.
            KaraPlayerDiagnosticsHelper.LogHandledError("Activate KaraPlayer Online", ex.ToString())
            If ShowMessages Then frmKaraPlayerDialog.ShowError(MessageOwner, "KaraPlayer Online", "KaraPlayer could not activate this computer." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            Return False
        End Try

        ' The one-use code is spent, so it is not left in the box.
        CodeTextBox.Clear()
        ' Monitoring starts before the access check, so it runs even if the check below then
        ' fails.
        BeginCommercialOnlineV4SubscriptionMonitoring()

        ' Activation alone does not grant hosted features; the status check sets the entitlement
        ' state.
        Dim AccessConfirmed As Boolean = Await TryConfirmCommercialOnlineV4CoordinatorEntitlement(Coordinator, EmailTextBox, ShowMessages)
        ' Only the success message is shown here; a failed check has already shown its own warning
        ' or error.
        If AccessConfirmed AndAlso ShowMessages Then
            frmKaraPlayerDialog.ShowInformation(MessageOwner, "KaraPlayer Online", "This computer is now activated." & Environment.NewLine & Environment.NewLine & Coordinator.LastStatusMessage, "OK")
        End If
        Return AccessConfirmed
    End Function

    ''' <summary>
    ''' Checks this computer's online access with the server and updates the entitlement state from
    ''' the reply, whatever its outcome. The described reply is kept in the coordinator's
    ''' LastStatusMessage. Returns True only for a successful reply.
    ''' </summary>
    Private Async Function TryConfirmCommercialOnlineV4CoordinatorEntitlement(ByVal Coordinator As CommercialOnlineV4ServiceCoordinator, ByVal EmailTextBox As TextBox, ByVal ShowMessages As Boolean) As Task(Of Boolean)
        ' Same owner choice as in activation, so messages sit over the dialog that asked for the
        ' check.
        Dim MessageOwner As Form = If(EmailTextBox.FindForm(), Me)
        ' The status call throws without a local activation, so nothing is sent.
        If Not Coordinator.IsLocallyActivated Then
            If ShowMessages Then frmKaraPlayerDialog.ShowWarning(MessageOwner, "KaraPlayer Online", "This computer is not activated. Enter the account email and a one-use code, then choose Activate This Computer.", "OK")
            Return False
        End If

        Try
            ' No cancellation token is passed, so the await lasts until the coordinator call
            ' finishes or throws.
            Using Response As CommercialOnlineV4Response = Await Coordinator.CheckStatusAsync(Threading.CancellationToken.None)
                UpdateCommercialOnlineV4EntitlementStateFromResponse(Response)
                ' LastStatusMessage is replaced on failure too, where it holds the server's
                ' message, which the warning below then shows.
                Coordinator.LastStatusMessage = DescribeCommercialOnlineV4Entitlement(Response)
                If Not Response.IsSuccessStatusCode Then
                    If ShowMessages Then frmKaraPlayerDialog.ShowWarning(MessageOwner, "KaraPlayer Online", Coordinator.LastStatusMessage, "OK")
                    Return False
                End If
            End Using
        Catch ex As Exception
            ' No reply at all (for example no connection) makes access Unavailable, as in the
            ' periodic check.
            KaraPlayerDiagnosticsHelper.LogHandledError("Check KaraPlayer Online access", ex.ToString())
            SetCommercialOnlineV4EntitlementState(CommercialOnlineV4EntitlementState.Unavailable)
            If ShowMessages Then frmKaraPlayerDialog.ShowError(MessageOwner, "KaraPlayer Online", "KaraPlayer could not check online access." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            Return False
        End Try

        ' Shows the account email this computer is activated under.
        EmailTextBox.Text = Coordinator.AccountEmail
        ' True here means the server replied with a success status; local activation was already
        ' checked above.
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Known buttons are matched by identity first; other buttons are matched by substrings of
    ''' their Tag text, ignoring case. "Edit Singer" is tested before "Remove", so a tag containing
    ''' both gets 60. For example, a tag "Move Down Singer" gives 46 and "Remove Song" gives 50; a
    ''' missing button also gets 56.
    ''' </summary>
    Private Function GetQueueToolButtonBaselineHeight(ByVal ButtonControl As Button) As Integer
        If ButtonControl Is Nothing Then Return 56
        If ButtonControl Is Me.cmdQueueMoveUp OrElse ButtonControl Is Me.cmdQueueMoveDown Then Return 46
        If ButtonControl Is Me.cmdQueueEditSinger Then Return 60
        If ButtonControl Is Me.cmdQueueRemoveSinger Then Return 50
        Dim TagText As String = TryCast(ButtonControl.Tag, String)
        If TagText Is Nothing Then TagText = String.Empty
        If TagText.IndexOf("Move Up", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
            TagText.IndexOf("Move Down", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return 46
        End If
        If TagText.IndexOf("Edit Singer", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 60
        If TagText.IndexOf("Remove", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 50
        ' Untagged or unrecognised buttons get 56.
        Return 56
    End Function

    ''' <summary>
    ''' Finds the queue tools panel through cmdQueueMoveUp's parent and does nothing if the button,
    ''' the panel or the button's FlowLayoutPanel parent is missing or disposed. Every button and
    ''' help label in the panel is sized to one shared width and a scaled height, then the panel's
    ''' contents are centred.
    ''' </summary>
    Private Sub ApplySimpleLiveQueueToolsPanelScaling()
        If Me.cmdQueueMoveUp Is Nothing OrElse Me.cmdQueueMoveUp.IsDisposed Then Return

        Dim ButtonPanel As FlowLayoutPanel = TryCast(Me.cmdQueueMoveUp.Parent, FlowLayoutPanel)
        If ButtonPanel Is Nothing OrElse ButtonPanel.IsDisposed Then Return

        Dim ToolsGroup As GroupBox = TryCast(ButtonPanel.Parent, GroupBox)
        If ToolsGroup IsNot Nothing AndAlso Not ToolsGroup.IsDisposed Then
            ' Group padding shrinks and grows with the tighter of the two tabQueue scale factors.
            ToolsGroup.Padding = New Padding(ScaleLiveButtonPadding(8))
        End If

        ' Width fits the panel less 2 pixels, kept between 80 and 138. For example, a panel 120
        ' wide gives 118, one 300 wide gives 138 and one 50 wide gives 80. A panel 20 pixels or
        ' narrower, such as before layout, keeps 138.
        Dim TargetButtonWidth As Integer = 138
        If ButtonPanel.ClientSize.Width > 20 Then
            TargetButtonWidth = Math.Min(138, Math.Max(80, ButtonPanel.ClientSize.Width - 2))
        End If

        ' Layout is suspended so the many size and margin changes cause one layout pass; the
        ' Finally block resumes it even if a step throws.
        ButtonPanel.SuspendLayout()
        Try
            ButtonPanel.Dock = DockStyle.Fill
            ButtonPanel.FlowDirection = FlowDirection.TopDown
            ButtonPanel.WrapContents = False
            ButtonPanel.AutoScroll = False
            ButtonPanel.Margin = New Padding(0)

            For Each ChildControl As Control In ButtonPanel.Controls
                If ChildControl Is Nothing OrElse ChildControl.IsDisposed Then Continue For

                Dim ToolButton As Button = TryCast(ChildControl, Button)
                If ToolButton IsNot Nothing Then
                    ToolButton.Width = TargetButtonWidth
                    ' Each button's height is its own baseline from
                    ' GetQueueToolButtonBaselineHeight scaled by tabQueue's vertical factor, so
                    ' different buttons keep their relative heights.
                    ToolButton.Height = ScaleLiveButtonHeight(GetQueueToolButtonBaselineHeight(ToolButton))
                    ToolButton.Margin = New Padding(0, 0, 0, ScaleLiveButtonPadding(4))
                    ' A new font is built on every pass from the scaled size, so repeated calls
                    ' follow the current tabQueue size rather than compounding.
                    ToolButton.Font = New Drawing.Font("Arial Narrow", ScaleLiveButtonFontSize(12.0!), FontStyle.Regular)
                    ToolButton.Padding = New Padding(0)
                    ToolButton.Invalidate()
                    Continue For
                End If

                Dim HelpLabel As Label = TryCast(ChildControl, Label)
                If HelpLabel IsNot Nothing Then
                    ' AutoSize is turned off so the label wraps inside the fixed button width
                    ' instead of growing to fit its text.
                    HelpLabel.AutoSize = False
                    HelpLabel.Width = TargetButtonWidth
                    HelpLabel.Height = ScaleLiveButtonHeight(LiveQueueToolsHelpLabelHeight)
                    HelpLabel.Margin = New Padding(0, ScaleLiveButtonPadding(4), 0, ScaleLiveButtonPadding(4))
                    HelpLabel.Font = New Drawing.Font("Arial Narrow", ScaleLiveButtonFontSize(10.5!), FontStyle.Regular)
                    HelpLabel.TextAlign = ContentAlignment.TopLeft
                End If
            Next
        Finally
            ButtonPanel.ResumeLayout(True)
        End Try

        ' Centring runs after layout resumes so it works from the final sizes.
        CentreQueueToolsLayoutControls(ButtonPanel)
    End Sub

    ''' <summary>
    ''' Ratio of the host's current client width to the baseline width. A missing, disposed or
    ''' zero-width host, or a non-positive baseline, gives 1.0. For example, a 1434-pixel-wide
    ''' tabQueue against a 1912 baseline gives 0.75.
    ''' </summary>
    Private Function GetControlScaleX(ByVal HostControl As Control, ByVal BaselineWidth As Integer) As Double
        If BaselineWidth <= 0 Then Return 1.0
        Dim ReferenceWidth As Integer = BaselineWidth
        If HostControl IsNot Nothing AndAlso Not HostControl.IsDisposed AndAlso HostControl.ClientSize.Width > 0 Then ReferenceWidth = HostControl.ClientSize.Width
        Return ReferenceWidth / BaselineWidth
    End Function

    ''' <summary>
    ''' Same ratio as the width version, but the height is first clipped to the visible screen area
    ''' so controls hidden behind the taskbar do not count.
    ''' </summary>
    Private Function GetControlScaleY(ByVal HostControl As Control, ByVal BaselineHeight As Integer) As Double
        If BaselineHeight <= 0 Then Return 1.0
        Dim ReferenceHeight As Integer = BaselineHeight
        If HostControl IsNot Nothing AndAlso Not HostControl.IsDisposed AndAlso HostControl.ClientSize.Height > 0 Then
            ReferenceHeight = GetTaskbarAwareControlClientHeight(HostControl)
        End If
        Return ReferenceHeight / BaselineHeight
    End Function

    ''' <summary>
    ''' Returns the client height, cut down to the space left between the control's top and the
    ''' working area's bottom less 4 pixels. For example, a working area ending at 1040 with the
    ''' control's top at 100 leaves 936, so a 980-pixel client height becomes 936. Returns 0 for a
    ''' missing, disposed or zero-height control.
    ''' </summary>
    Private Function GetTaskbarAwareControlClientHeight(ByVal HostControl As Control) As Integer
        If HostControl Is Nothing OrElse HostControl.IsDisposed OrElse HostControl.ClientSize.Height <= 0 Then Return 0

        Dim ClientHeight As Integer = HostControl.ClientSize.Height
        ' No screen position is read until the window handle exists; until then the plain client
        ' height is used.
        If Not HostControl.IsHandleCreated Then Return ClientHeight

        Try
            Dim WorkingArea = Screen.FromControl(HostControl).WorkingArea
            Dim ControlTopOnScreen As Integer = HostControl.PointToScreen(Point.Empty).Y
            ' Math.Max measures from the working area's top when the control starts above it.
            Dim AvailableScreenHeight As Integer = WorkingArea.Bottom - Math.Max(WorkingArea.Top, ControlTopOnScreen) - 4
            ' A non-positive space, such as a control below the working area, leaves the height
            ' unclipped.
            If AvailableScreenHeight > 0 Then ClientHeight = Math.Min(ClientHeight, AvailableScreenHeight)
        Catch ex As Exception
        End Try

        Return ClientHeight
    End Function

    Private Function ScaleControlWidth(ByVal HostControl As Control, ByVal BaselineWidth As Integer, ByVal OriginalWidth As Integer) As Integer
        ' CInt rounds to the nearest integer, with halves going to the even number, and the result
        ' is never below 1. For example, 138 × 0.75 = 103.5 becomes 104.
        Return Math.Max(1, CInt(CDbl(OriginalWidth) * GetControlScaleX(HostControl, BaselineWidth)))
    End Function

    Private Function ScaleControlHeight(ByVal HostControl As Control, ByVal BaselineHeight As Integer, ByVal OriginalHeight As Integer) As Integer
        Return Math.Max(1, CInt(CDbl(OriginalHeight) * GetControlScaleY(HostControl, BaselineHeight)))
    End Function

    Private Function ScaleControlPadding(ByVal HostControl As Control, ByVal BaselineWidth As Integer, ByVal BaselineHeight As Integer, ByVal OriginalPadding As Integer) As Integer
        ' Padding follows the smaller of the two factors, so it shrinks with whichever direction
        ' is tighter. Unlike widths and heights it may round down to zero.
        Dim ScaleFactor As Double = Math.Min(GetControlScaleX(HostControl, BaselineWidth), GetControlScaleY(HostControl, BaselineHeight))
        Return Math.Max(0, CInt(CDbl(OriginalPadding) * ScaleFactor))
    End Function

    ''' <summary>
    ''' Fonts move less than sizes: shrinking uses the factor to the power 0.4, and growing adds
    ''' half the excess. For example, a factor of 0.5 gives about 0.758, so 12 pt becomes about 9.1
    ''' pt; a factor of 1.5 gives 1.25, so 12 pt becomes 15 pt. The result never goes below
    ''' MinimumFontSize.
    ''' </summary>
    Private Function ScaleControlFontSize(ByVal HostControl As Control, ByVal BaselineHeight As Integer, ByVal OriginalFontSize As Single, Optional ByVal MinimumFontSize As Single = 8.5!) As Single
        Dim ScaleFactor As Double = GetControlScaleY(HostControl, BaselineHeight)
        ' A non-positive factor returns the font size unchanged.
        If ScaleFactor <= 0 Then Return OriginalFontSize

        If ScaleFactor < 1.0 Then
            ScaleFactor = Math.Pow(ScaleFactor, 0.4)
        Else
            ScaleFactor = 1.0 + ((ScaleFactor - 1.0) * 0.5)
        End If

        Return CSng(Math.Max(CDbl(MinimumFontSize), OriginalFontSize * ScaleFactor))
    End Function

    ''' <summary>
    ''' Live queue sizes are relative to a 1912 × 942 baseline measured on tabQueue.
    ''' </summary>
    Private Function GetCurrentLiveButtonScaleX() As Double
        Return GetControlScaleX(Me.tabQueue, LiveButtonScaleBaselineAvailableWidth)
    End Function

    Private Function GetCurrentLiveButtonScaleY() As Double
        Return GetControlScaleY(Me.tabQueue, LiveButtonScaleBaselineAvailableHeight)
    End Function

    Private Function ScaleLiveButtonWidth(ByVal OriginalWidth As Integer) As Integer
        Return ScaleControlWidth(Me.tabQueue, LiveButtonScaleBaselineAvailableWidth, OriginalWidth)
    End Function

    Private Function ScaleLiveButtonHeight(ByVal OriginalHeight As Integer) As Integer
        Return ScaleControlHeight(Me.tabQueue, LiveButtonScaleBaselineAvailableHeight, OriginalHeight)
    End Function

    ''' <summary>
    ''' Live padding uses both tabQueue baselines and takes the smaller factor, as in
    ''' ScaleControlPadding.
    ''' </summary>
    Private Function ScaleLiveButtonPadding(ByVal OriginalPadding As Integer) As Integer
        Return ScaleControlPadding(Me.tabQueue, LiveButtonScaleBaselineAvailableWidth, LiveButtonScaleBaselineAvailableHeight, OriginalPadding)
    End Function

    Private Function ScaleLiveButtonFontSize(ByVal OriginalFontSize As Single) As Single
        ' Live button fonts never drop below 8.5 pt however small tabQueue gets.
        Return ScaleControlFontSize(Me.tabQueue, LiveButtonScaleBaselineAvailableHeight, OriginalFontSize, 8.5!)
    End Function

    ''' <summary>
    ''' Match dialog sizes are scaled against the main form's own client size, not tabQueue, and the
    ''' optional minimum is applied after scaling.
    ''' </summary>
    Private Function ScaleOnlineRequestMatchDialogWidth(ByVal OriginalWidth As Integer, Optional ByVal MinimumWidth As Integer = 1) As Integer
        Return Math.Max(MinimumWidth, ScaleControlWidth(Me, OnlineRequestMatchDialogScaleBaselineAvailableWidth, OriginalWidth))
    End Function

    Private Function ScaleOnlineRequestMatchDialogHeight(ByVal OriginalHeight As Integer, Optional ByVal MinimumHeight As Integer = 1) As Integer
        Return Math.Max(MinimumHeight, ScaleControlHeight(Me, OnlineRequestMatchDialogScaleBaselineAvailableHeight, OriginalHeight))
    End Function

    Private Function ScaleOnlineRequestMatchDialogPadding(ByVal OriginalPadding As Integer) As Integer
        Return ScaleControlPadding(Me, OnlineRequestMatchDialogScaleBaselineAvailableWidth, OnlineRequestMatchDialogScaleBaselineAvailableHeight, OriginalPadding)
    End Function

    Private Function ScaleOnlineRequestMatchDialogFontSize(ByVal OriginalFontSize As Single) As Single
        Return ScaleControlFontSize(Me, OnlineRequestMatchDialogScaleBaselineAvailableHeight, OriginalFontSize, 8.5!)
    End Function

    ''' <summary>
    ''' Scales the design client size with the minimums applied, then caps it to the working area
    ''' less 80 pixels of width and 100 of height. The cap itself never drops below 760 × 520, so on
    ''' a small screen the dialog can exceed the working area. For example, a working area 1280 wide
    ''' caps the width at 1200.
    ''' </summary>
    Private Function GetScaledOnlineRequestMatchDialogClientSize() As Size
        Dim WorkingArea = Screen.FromControl(Me).WorkingArea
        Dim ClientWidth As Integer = ScaleOnlineRequestMatchDialogWidth(OnlineRequestMatchDialogClientWidth, OnlineRequestMatchDialogMinimumWidth)
        Dim ClientHeight As Integer = ScaleOnlineRequestMatchDialogHeight(OnlineRequestMatchDialogClientHeight, OnlineRequestMatchDialogMinimumHeight)
        ClientWidth = Math.Min(ClientWidth, Math.Max(760, WorkingArea.Width - 80))
        ClientHeight = Math.Min(ClientHeight, Math.Max(520, WorkingArea.Height - 100))
        Return New Size(ClientWidth, ClientHeight)
    End Function

    Private Sub ApplyOnlineRequestMatchGridScaling(ByVal TargetGrid As DataGridView)
        If TargetGrid Is Nothing OrElse TargetGrid.IsDisposed Then Return
        ' Header and row heights are floored at 30 and 24 pixels so text stays readable on small
        ' forms.
        TargetGrid.ColumnHeadersHeight = ScaleOnlineRequestMatchDialogHeight(OnlineRequestMatchDialogGridHeaderHeight, 30)
        TargetGrid.RowTemplate.Height = ScaleOnlineRequestMatchDialogHeight(OnlineRequestMatchDialogGridRowHeight, 24)
        TargetGrid.DefaultCellStyle.Font = New Drawing.Font("Arial Narrow", ScaleOnlineRequestMatchDialogFontSize(11.5!), FontStyle.Regular)
        TargetGrid.ColumnHeadersDefaultCellStyle.Font = New Drawing.Font("Arial Narrow", ScaleOnlineRequestMatchDialogFontSize(11.5!), FontStyle.Bold)
        ' Column widths are scaled only for the two named match grids. They are scaled at once
        ' when the grid and its parent already have a width, deferred through BeginInvoke when
        ' only the handle exists, and skipped on this pass otherwise.
        If TargetGrid.Name.Equals("grdOnlineRequestSingerMatches", StringComparison.OrdinalIgnoreCase) Then
            If TargetGrid.Parent IsNot Nothing AndAlso Not TargetGrid.Parent.IsDisposed AndAlso TargetGrid.ClientSize.Width > 0 AndAlso TargetGrid.Parent.ClientSize.Width > 0 Then
                ApplyOnlineRequestSingerMatchGridColumnScaling(TargetGrid)
            ElseIf TargetGrid.IsHandleCreated Then
                TargetGrid.BeginInvoke(CType(Sub()
                                                 ' The grid may be disposed before the queued call
                                                 ' runs, so this is checked again before scaling.
                                                 If TargetGrid Is Nothing OrElse TargetGrid.IsDisposed Then Return
                                                 ApplyOnlineRequestSingerMatchGridColumnScaling(TargetGrid)
                                             End Sub, MethodInvoker))
            End If
        End If
        If TargetGrid.Name.Equals("grdOnlineRequestTrackMatches", StringComparison.OrdinalIgnoreCase) Then
            If TargetGrid.Parent IsNot Nothing AndAlso Not TargetGrid.Parent.IsDisposed AndAlso TargetGrid.ClientSize.Width > 0 AndAlso TargetGrid.Parent.ClientSize.Width > 0 Then
                ApplyOnlineRequestTrackMatchGridColumnScaling(TargetGrid)
            ElseIf TargetGrid.IsHandleCreated Then
                TargetGrid.BeginInvoke(CType(Sub()
                                                If TargetGrid Is Nothing OrElse TargetGrid.IsDisposed Then Return
                                                ApplyOnlineRequestTrackMatchGridColumnScaling(TargetGrid)
                                            End Sub, MethodInvoker))
            End If
        End If
        ' Rows that already exist keep the height they were created with; RowTemplate applies only
        ' to rows added later, so each row is reset to the new height.
        For Each MatchGridRow As DataGridViewRow In TargetGrid.Rows
            MatchGridRow.Height = TargetGrid.RowTemplate.Height
        Next
    End Sub

End Class

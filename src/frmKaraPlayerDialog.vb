' Builds the application's themed modal dialogs: a message box with one to three stacked action
' buttons, a single-line text prompt, and a scrollable read-only report viewer. The message box is
' a private instance of this form, created only through the shared Show methods, which all route
' through ShowDialogMessage. The constructor sizes the window from the measured message text, then
' builds the icon, label and button rows. Each action button is registered in an ordered list and
' a button-to-result map, and the keyboard moves a highlighted index through that list. Confirming
' stores a result in SelectedResult and closes the form, and ShowDialogMessage reads it before the
' Using block disposes the window.
Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms

Public Class frmKaraPlayerDialog
    Inherits Form

    ''' <summary>
    ''' Starts as CancelAction, so closing the window without choosing an action (for example with
    ''' the title-bar close button) reports a cancel, even when no cancel button was shown.
    ''' </summary>
    Private SelectedResult As KaraPlayerDialogResult = KaraPlayerDialogResult.CancelAction

    ''' <summary>
    ''' Only the primary button always exists. The secondary and cancel fields stay Nothing when
    ''' their text is blank, and HandleDialogNavigationKey tests cmdCancelAction for that reason.
    ''' </summary>
    Private cmdPrimaryAction As Button
    Private cmdSecondaryAction As Button
    Private cmdCancelAction As Button

    ''' <summary>
    ''' Buttons are registered in creation order (primary, secondary, cancel), which matches their
    ''' top-to-bottom layout, so Up and Down through the list follow what the user sees.
    ''' </summary>
    Private ReadOnly DialogActionButtons As New List(Of Button)
    ''' <summary>
    ''' Maps each registered button to the result it reports, so Enter and Space can finish with the
    ''' highlighted button's result without raising its Click.
    ''' </summary>
    Private ReadOnly DialogActionButtonResults As New Dictionary(Of Button, KaraPlayerDialogResult)
    ''' <summary>
    ''' Position in DialogActionButtons of the highlighted button. SelectDialogActionButton keeps it
    ''' in range by wrapping.
    ''' </summary>
    Private DialogActionButtonIndex As Integer = 0

    ''' <summary>
    ''' Private, so callers must use the shared Show methods. ConfigureForm runs first so the form's
    ''' font, size and KeyDown hook exist before BuildInterface adds controls.
    ''' </summary>
    Private Sub New(DialogTitle As String,
                    MessageText As String,
                    PrimaryButtonText As String,
                    SecondaryButtonText As String,
                    CancelButtonText As String,
                    DialogIcon As KaraPlayerDialogIcon)
        ConfigureForm(DialogTitle, MessageText, SecondaryButtonText, CancelButtonText)
        BuildInterface(MessageText, PrimaryButtonText, SecondaryButtonText, CancelButtonText, DialogIcon)
    End Sub

    ''' <summary>
    ''' Shared entry point behind ShowInformation, ShowWarning, ShowError, ShowConfirmation and
    ''' ShowChoice. Blank secondary or cancel text leaves that button out.
    ''' </summary>
    Public Shared Function ShowDialogMessage(Owner As IWin32Window,
                                             DialogTitle As String,
                                             MessageText As String,
                                             PrimaryButtonText As String,
                                             Optional SecondaryButtonText As String = "",
                                             Optional CancelButtonText As String = "",
                                             Optional DialogIcon As KaraPlayerDialogIcon = KaraPlayerDialogIcon.Information) As KaraPlayerDialogResult
        Using DialogWindow As New frmKaraPlayerDialog(DialogTitle,
                                                      MessageText,
                                                      PrimaryButtonText,
                                                      SecondaryButtonText,
                                                      CancelButtonText,
                                                      DialogIcon)
            ' Reading Handle below forces the native window to be created before ShowDialog, so
            ' the icon handles and taskbar identity can be applied to it up front.
            ApplyOwnerIcon(DialogWindow, Owner)
            If DialogWindow.Icon IsNot Nothing Then
                KaraPlayerTaskbarIdentityHelper.ApplyWindowIconHandles(DialogWindow.Handle, DialogWindow.Icon.Handle)
            End If
            KaraPlayerTaskbarIdentityHelper.ApplyWindowTaskbarIdentity(DialogWindow.Handle)

            ' Blocks until CompleteDialog or the user closes the window. The form's own
            ' DialogResult is not used, and the outcome comes from SelectedResult.
            DialogWindow.ShowDialog(Owner)
            Return DialogWindow.SelectedResult
        End Using
    End Function

    ''' <summary>
    ''' Copies the owner's icon only when the owner is a Form that has one. Otherwise the dialog
    ''' keeps its default icon settings.
    ''' </summary>
    Private Shared Sub ApplyOwnerIcon(DialogWindow As Form, Owner As IWin32Window)
        Dim OwnerForm As Form = TryCast(Owner, Form)
        If OwnerForm IsNot Nothing AndAlso OwnerForm.Icon IsNot Nothing Then
            ' A clone gives the dialog its own Icon object, separate from the owner's.
            DialogWindow.Icon = CType(OwnerForm.Icon.Clone, Icon)
            DialogWindow.ShowIcon = True
        End If
    End Sub

    Public Shared Sub ShowInformation(Owner As IWin32Window,
                                      DialogTitle As String,
                                      MessageText As String,
                                      Optional CloseButtonText As String = "OK")
        ShowDialogMessage(Owner, DialogTitle, MessageText, CloseButtonText, "", "", KaraPlayerDialogIcon.Information)
    End Sub

    Public Shared Sub ShowWarning(Owner As IWin32Window,
                                  DialogTitle As String,
                                  MessageText As String,
                                  Optional CloseButtonText As String = "OK")
        ShowDialogMessage(Owner, DialogTitle, MessageText, CloseButtonText, "", "", KaraPlayerDialogIcon.Warning)
    End Sub

    Public Shared Sub ShowError(Owner As IWin32Window,
                                DialogTitle As String,
                                MessageText As String,
                                Optional CloseButtonText As String = "OK")
        ' Logs the original title and message before the friendlier versions replace them, so the
        ' log keeps the raw text.
        KaraPlayerDiagnosticsHelper.LogHandledError(DialogTitle, MessageText)

        Dim FriendlyTitle As String = KaraPlayerDiagnosticsHelper.GetFriendlyErrorTitle(DialogTitle)
        ' The second argument is the fallback text passed to the helper for when it has no usable
        ' friendly message.
        Dim FriendlyMessage As String = KaraPlayerDiagnosticsHelper.GetFriendlyErrorMessage(MessageText, "KaraPlayer could not complete this action. Please try again.")
        ShowDialogMessage(Owner, FriendlyTitle, FriendlyMessage, CloseButtonText, "", "", KaraPlayerDialogIcon.Error)
    End Sub

    Public Shared Function ShowConfirmation(Owner As IWin32Window,
                                            DialogTitle As String,
                                            MessageText As String,
                                            ConfirmButtonText As String,
                                            Optional CancelButtonText As String = "Return to KaraPlayer",
                                            Optional DialogIcon As KaraPlayerDialogIcon = KaraPlayerDialogIcon.Question) As Boolean
        ' The secondary button is left blank, so the choice is only primary or cancel.
        Dim Result As KaraPlayerDialogResult = ShowDialogMessage(Owner, DialogTitle, MessageText, ConfirmButtonText, "", CancelButtonText, DialogIcon)
        ' Only the confirm button gives True. Pressing cancel or Escape, or closing the window,
        ' all give False.
        Return Result = KaraPlayerDialogResult.PrimaryAction
    End Function

    Public Shared Function ShowChoice(Owner As IWin32Window,
                                      DialogTitle As String,
                                      MessageText As String,
                                      PrimaryButtonText As String,
                                      SecondaryButtonText As String,
                                      CancelButtonText As String,
                                      Optional DialogIcon As KaraPlayerDialogIcon = KaraPlayerDialogIcon.Question) As KaraPlayerDialogResult
        Return ShowDialogMessage(Owner,
                                 DialogTitle,
                                 MessageText,
                                 PrimaryButtonText,
                                 SecondaryButtonText,
                                 CancelButtonText,
                                 DialogIcon)
    End Function

    ''' <summary>
    ''' Returns the entered text on OK, or Nothing (not an empty string) on cancel or close, so
    ''' callers can tell a cancel from a blank entry.
    ''' </summary>
    Public Shared Function ShowInput(Owner As IWin32Window,
                                     DialogTitle As String,
                                     PromptText As String,
                                     Optional InitialText As String = "",
                                     Optional ConfirmButtonText As String = "OK",
                                     Optional CancelButtonText As String = "Cancel") As String

        Using InputDialog As New Form
            Dim InputBox As TextBox

            Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Dialog)

            InputDialog.Text = DialogTitle
            InputDialog.StartPosition = FormStartPosition.CenterParent
            InputDialog.FormBorderStyle = FormBorderStyle.FixedDialog
            InputDialog.MaximizeBox = False
            InputDialog.MinimizeBox = False
            InputDialog.ShowInTaskbar = False
            InputDialog.AutoScaleMode = AutoScaleMode.Dpi
            InputDialog.ClientSize = New Size(660, 250)
            ' Setting the minimum and maximum to the outer size that results from the client size
            ' locks the window at that size.
            InputDialog.MinimumSize = InputDialog.Size
            InputDialog.MaximumSize = InputDialog.Size
            ' The form previews keys, but it has no key handler here. Enter and Escape reach OK
            ' and Cancel through AcceptButton and CancelButton.
            InputDialog.KeyPreview = True
            KaraPlayerStyleHelper.ApplyFormStyle(InputDialog, KaraPlayerThemeArea.Dialog)

            Dim MainLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3,
                .Padding = New Padding(18),
                .Margin = New Padding(0),
                .BackColor = Palette.WindowBackColour
            }
            ' Fixed rows of 70 for the prompt and 54 for the text box. The button row takes what
            ' remains of the 250-pixel client height.
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 70))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim PromptLabel As New Label() With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .UseMnemonic = False,
                .Text = PromptText,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Arial Narrow", 15, FontStyle.Regular, GraphicsUnit.Point),
                .ForeColor = Palette.BodyTextColour,
                .BackColor = Color.Transparent
            }

            InputBox = New TextBox() With {
                .Dock = DockStyle.Fill,
                .Text = If(InitialText, ""),
                .Font = New Font("Arial Narrow", 14, FontStyle.Regular, GraphicsUnit.Point),
                .Margin = New Padding(0, 6, 0, 8)
            }
            KaraPlayerStyleHelper.ApplyTextBoxStyle(InputBox, KaraPlayerThemeArea.Dialog)

            ' Right-to-left flow puts the first button added (OK) at the far right, with Cancel to
            ' its left.
            Dim ButtonLayout As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 12, 0, 0),
                .Margin = New Padding(0),
                .BackColor = Palette.WindowBackColour
            }

            Dim OKButton As New Button() With {
                .Text = ConfirmButtonText,
                .Width = 150,
                .Height = 42,
                .DialogResult = Windows.Forms.DialogResult.OK,
                .Margin = New Padding(8, 0, 0, 0)
            }

            Dim CancelButton As New Button() With {
                .Text = CancelButtonText,
                .Width = 150,
                .Height = 42,
                .DialogResult = Windows.Forms.DialogResult.Cancel,
                .Margin = New Padding(8, 0, 0, 0)
            }
            KaraPlayerStyleHelper.ApplyPrimaryButtonStyle(OKButton, KaraPlayerThemeArea.Dialog)
            KaraPlayerStyleHelper.ApplySecondaryButtonStyle(CancelButton, KaraPlayerThemeArea.Dialog)

            ButtonLayout.Controls.Add(OKButton)
            ButtonLayout.Controls.Add(CancelButton)

            MainLayout.Controls.Add(PromptLabel, 0, 0)
            MainLayout.Controls.Add(InputBox, 0, 1)
            MainLayout.Controls.Add(ButtonLayout, 0, 2)
            InputDialog.Controls.Add(MainLayout)

            InputDialog.AcceptButton = OKButton
            InputDialog.CancelButton = CancelButton

            ' Select all text when shown
            AddHandler InputDialog.Shown, Sub(s, ev)
                                              ' Focusing and selecting all once the window is
                                              ' visible means typing replaces the initial text
                                              ' instead of appending to it.
                                              InputBox.Focus()
                                              InputBox.SelectAll()
                                          End Sub

            ' Show and return
            If InputDialog.ShowDialog(Owner) = Windows.Forms.DialogResult.OK Then
                Return InputBox.Text
            Else
                Return Nothing
            End If
        End Using
    End Function

    Public Shared Sub ShowReport(Owner As IWin32Window,
                                 DialogTitle As String,
                                 ReportText As String,
                                 Optional CloseButtonText As String = "Close")
        ' Resizable and maximizable, unlike the other dialogs, because report text can be long and
        ' wide.
        Using ReportDialog As New Form()
            Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Dialog)

            ReportDialog.Text = DialogTitle
            ReportDialog.StartPosition = FormStartPosition.CenterParent
            ReportDialog.FormBorderStyle = FormBorderStyle.Sizable
            ReportDialog.MinimizeBox = False
            ReportDialog.MaximizeBox = True
            ReportDialog.ShowInTaskbar = False
            ReportDialog.AutoScaleMode = AutoScaleMode.Dpi
            ReportDialog.MinimumSize = New Size(760, 520)
            ReportDialog.Size = New Size(980, 700)
            KaraPlayerStyleHelper.ApplyFormStyle(ReportDialog, KaraPlayerThemeArea.Dialog)

            Dim MainLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .Padding = New Padding(14),
                .BackColor = Palette.WindowBackColour
            }
            ' The report box takes all the height left after a fixed 58-pixel button row.
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))

            Dim ReportBox As New TextBox() With {
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ReadOnly = True,
                .ScrollBars = ScrollBars.Both,
                .WordWrap = False,
                .Text = If(ReportText, ""),
                .Font = New Font("Consolas", 11, FontStyle.Regular, GraphicsUnit.Point),
                .Margin = New Padding(0, 0, 0, 8)
            }
            KaraPlayerStyleHelper.ApplyTextBoxStyle(ReportBox, KaraPlayerThemeArea.Dialog)

            Dim ButtonLayout As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 8, 0, 0),
                .BackColor = Palette.WindowBackColour
            }

            Dim CloseButton As New Button() With {
                .Text = CloseButtonText,
                .Width = 145,
                .Height = 44,
                .DialogResult = Windows.Forms.DialogResult.OK,
                .Font = New Font("Arial Narrow", 13, FontStyle.Regular, GraphicsUnit.Point)
            }
            KaraPlayerStyleHelper.ApplyPrimaryButtonStyle(CloseButton, KaraPlayerThemeArea.Dialog)

            ButtonLayout.Controls.Add(CloseButton)

            MainLayout.Controls.Add(ReportBox, 0, 0)
            MainLayout.Controls.Add(ButtonLayout, 0, 1)
            ReportDialog.Controls.Add(MainLayout)

            ' Using the close button as both AcceptButton and CancelButton lets either Enter or
            ' Escape dismiss the report.
            ReportDialog.AcceptButton = CloseButton
            ReportDialog.CancelButton = CloseButton
            ReportDialog.ShowDialog(Owner)
        End Using
    End Sub

    Private Sub ConfigureForm(DialogTitle As String,
                              MessageText As String,
                              SecondaryButtonText As String,
                              CancelButtonText As String)
        Text = DialogTitle
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Dpi

        Dim DialogWidth As Integer = 700
        ' The height is computed from the message and the button count. The width stays fixed at
        ' 700.
        Dim DialogHeight As Integer = CalculateDialogClientHeight(MessageText, SecondaryButtonText, CancelButtonText)
        ClientSize = New Size(DialogWidth, DialogHeight)
        ' Min and max are set to the outer Size that results from the client size above, which
        ' fixes the window at that size.
        MinimumSize = Size
        MaximumSize = Size

        Font = New Font("Arial Narrow", 14, FontStyle.Regular, GraphicsUnit.Point)
        ' KeyPreview lets the form's KeyDown handler see keys before the focused control does.
        KeyPreview = True
        KaraPlayerStyleHelper.ApplyFormStyle(Me, KaraPlayerThemeArea.Dialog)

        AddHandler KeyDown, AddressOf frmKaraPlayerDialog_KeyDown
    End Sub

    ''' <summary>
    ''' Sums top margin 28, message height, gap 12 and the button area, capped by the screen.
    ''' Example: text measuring 60 high gives max(125, 86) = 125, and one button gives 58, so 28 +
    ''' 125 + 12 + 58 = 223. If the working area is 1040 high the cap is max(360, 920) = 920, so 223
    ''' is used.
    ''' </summary>
    Private Shared Function CalculateDialogClientHeight(MessageText As String,
                                                        SecondaryButtonText As String,
                                                        CancelButtonText As String) As Integer
        ' The wrap width used for measuring. It uses the same 15-point font as the message label,
        ' so the line breaks counted here follow the label's.
        Dim DialogWidth As Integer = 592
        Dim MeasureFont As New Font("Arial Narrow", 15, FontStyle.Regular, GraphicsUnit.Point)
        Dim MeasureArea As New Size(DialogWidth, Integer.MaxValue)
        ' Integer.MaxValue height lets the measurement grow freely, so only the width forces
        ' wrapping. A null message is measured as empty.
        Dim MeasuredTextSize As Size = TextRenderer.MeasureText(If(MessageText, ""), MeasureFont, MeasureArea, TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl)
        MeasureFont.Dispose()

        ' The message area is at least 125 pixels high even for short text, and 26 pixels are
        ' added for padding.
        Dim MessageHeight As Integer = Math.Max(125, MeasuredTextSize.Height + 26)
        Dim ButtonAreaHeight As Integer = GetButtonsAreaHeight(SecondaryButtonText, CancelButtonText)
        Dim RequiredClientHeight As Integer = 28 + MessageHeight + 12 + ButtonAreaHeight
        ' The cap is the primary screen's working height minus 120, but never below 360. Very long
        ' messages are clipped to the dialog rather than growing it off screen.
        Dim MaximumClientHeight As Integer = Math.Max(360, Screen.PrimaryScreen.WorkingArea.Height - 120)

        Return Math.Min(RequiredClientHeight, MaximumClientHeight)
    End Function

    Private Sub BuildInterface(MessageText As String,
                               PrimaryButtonText As String,
                               SecondaryButtonText As String,
                               CancelButtonText As String,
                               DialogIcon As KaraPlayerDialogIcon)
        ' Resets registration state so button indices start at 0 and match the order in which
        ' buttons are created below.
        DialogActionButtons.Clear()
        DialogActionButtonResults.Clear()
        DialogActionButtonIndex = 0

        Dim Palette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Dialog)

        Dim MainLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(14),
            .Margin = New Padding(0),
            .BackColor = Palette.WindowBackColour
        }
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' Uses the same button-count formula as CalculateDialogClientHeight, so the row height
        ' matches the space set aside in the window height.
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, GetButtonsAreaHeight(SecondaryButtonText, CancelButtonText)))

        Dim MessageLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0, 0, 0, 12),
            .BackColor = Palette.WindowBackColour
        }
        ' A fixed 68-pixel column holds the icon, and the message label fills the rest.
        MessageLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 68))
        MessageLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        MessageLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim DialogIconImage As Image = GetDialogIconImage(DialogIcon)
        Dim IconCell As New PictureBox() With {
            .Dock = DockStyle.Top,
            .Height = 48,
            .Width = 48,
            .Margin = New Padding(4, 6, 12, 0),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .Image = DialogIconImage,
            .BackColor = Color.Transparent
        }
        ' GetDialogIconImage returns a new bitmap each time, so the form disposes it with itself.
        ' A Nothing image (unknown icon value) is skipped.
        AddHandler Disposed, Sub()
                                 If DialogIconImage IsNot Nothing Then
                                     DialogIconImage.Dispose()
                                 End If
                             End Sub

        Dim MessageBody As New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .UseMnemonic = False,
            .Text = MessageText,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 15, FontStyle.Regular, GraphicsUnit.Point),
            .Padding = New Padding(4),
            .ForeColor = Palette.BodyTextColour,
            .BackColor = Color.Transparent
        }

        MessageLayout.Controls.Add(IconCell, 0, 0)
        MessageLayout.Controls.Add(MessageBody, 1, 0)

        Dim ButtonLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(68, 2, 0, 0),
            .Margin = New Padding(0),
            .BackColor = Palette.WindowBackColour
        }
        ' Three fixed 50-pixel rows match GetButtonsAreaHeight's 50 per button. Rows without a
        ' button stay empty, and the outer row is sized only for the buttons present.
        ButtonLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        ButtonLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        ButtonLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))

        cmdPrimaryAction = CreateActionButton(PrimaryButtonText, KaraPlayerDialogResult.PrimaryAction, True)
        ButtonLayout.Controls.Add(cmdPrimaryAction, 0, 0)
        ' This is a first default only. SelectDialogActionButton reassigns AcceptButton to
        ' whichever button is highlighted.
        AcceptButton = cmdPrimaryAction

        If Not String.IsNullOrWhiteSpace(SecondaryButtonText) Then
            cmdSecondaryAction = CreateActionButton(SecondaryButtonText, KaraPlayerDialogResult.SecondaryAction, False)
            ButtonLayout.Controls.Add(cmdSecondaryAction, 0, 1)
        End If

        If Not String.IsNullOrWhiteSpace(CancelButtonText) Then
            cmdCancelAction = CreateActionButton(CancelButtonText, KaraPlayerDialogResult.CancelAction, False)
            ' The cancel button goes in row 1 when there is no secondary button, so the buttons
            ' stay together with no gap.
            ButtonLayout.Controls.Add(cmdCancelAction, 0, If(String.IsNullOrWhiteSpace(SecondaryButtonText), 1, 2))
            ' Setting CancelButton only when a cancel button exists leaves Escape without a
            ' default target otherwise. HandleDialogNavigationKey covers that case.
            CancelButton = cmdCancelAction
        End If

        MainLayout.Controls.Add(MessageLayout, 0, 0)
        MainLayout.Controls.Add(ButtonLayout, 0, 1)
        Controls.Add(MainLayout)

        ' When the window first appears, the primary button (index 0) gets the highlight style and
        ' focus.
        AddHandler Shown, Sub() SelectDialogActionButton(0)
    End Sub

    ''' <summary>
    ''' Creates a full-width button in the secondary style and registers it. The highlight style is
    ''' applied later by ApplyDialogActionButtonHighlight.
    ''' </summary>
    Private Function CreateActionButton(ButtonText As String,
                                        ButtonResult As KaraPlayerDialogResult,
                                        IsPrimaryButton As Boolean) As Button
        Dim ActionButton As New Button() With {
            .Dock = DockStyle.Fill,
            .Text = ButtonText,
            .Margin = New Padding(0, 4, 0, 4),
            .Font = New Font("Arial Narrow", 14, FontStyle.Regular, GraphicsUnit.Point),
            .AutoSize = False,
            .TabStop = True
        }

        KaraPlayerStyleHelper.ApplySecondaryButtonStyle(ActionButton, KaraPlayerThemeArea.Dialog)
        RegisterDialogActionButton(ActionButton, ButtonResult)

        AddHandler ActionButton.Click, Sub() CompleteDialog(ButtonResult)
        ' Keeps the highlight in step when focus moves by Tab or mouse, by looking up this
        ' button's position in the ordered list.
        AddHandler ActionButton.GotFocus, Sub() SelectDialogActionButton(DialogActionButtons.IndexOf(ActionButton))
        AddHandler ActionButton.PreviewKeyDown, Sub(sender, e)
                                                    If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
                                                        ' Marking Up and Down as input keys lets them reach
                                                        ' the button's KeyDown handler as ordinary keys.
                                                        e.IsInputKey = True
                                                    End If
                                                End Sub
        ' The same key handling is wired into ProcessCmdKey, ProcessDialogKey, the form's KeyDown
        ' and this handler. Whichever stage sees the key first acts and marks it handled, so a
        ' single press acts once.
        AddHandler ActionButton.KeyDown, Sub(sender, e)
                                             If HandleDialogNavigationKey(e.KeyCode) Then
                                                 e.Handled = True
                                                 e.SuppressKeyPress = True
                                             End If
                                         End Sub

        Return ActionButton
    End Function

    ''' <summary>
    ''' Ignores Nothing. A button registered again keeps its list position and has its result
    ''' overwritten, so the list holds no duplicates.
    ''' </summary>
    Private Sub RegisterDialogActionButton(ActionButton As Button,
                                           ButtonResult As KaraPlayerDialogResult)
        If ActionButton Is Nothing Then Exit Sub

        If Not DialogActionButtons.Contains(ActionButton) Then
            DialogActionButtons.Add(ActionButton)
        End If

        If DialogActionButtonResults.ContainsKey(ActionButton) Then
            DialogActionButtonResults(ActionButton) = ButtonResult
        Else
            DialogActionButtonResults.Add(ActionButton, ButtonResult)
        End If
    End Sub

    ''' <summary>
    ''' Wraps out-of-range indices. With three buttons, -1 becomes 2 (Up from the first goes to the
    ''' last), and 3 becomes 0. It does nothing when no buttons are registered.
    ''' </summary>
    Private Sub SelectDialogActionButton(ButtonIndex As Integer)
        If DialogActionButtons.Count = 0 Then Exit Sub

        Dim SafeButtonIndex As Integer = ButtonIndex

        If SafeButtonIndex < 0 Then
            SafeButtonIndex = DialogActionButtons.Count - 1
        End If

        If SafeButtonIndex >= DialogActionButtons.Count Then
            SafeButtonIndex = 0
        End If

        DialogActionButtonIndex = SafeButtonIndex
        ' Restyles every button before focusing, so exactly the chosen index shows the primary
        ' style.
        ApplyDialogActionButtonHighlight()

        Dim SelectedButton As Button = DialogActionButtons(DialogActionButtonIndex)
        If SelectedButton Is Nothing OrElse SelectedButton.IsDisposed Then Exit Sub

        ' Pointing AcceptButton at the highlighted button makes the form's default action follow
        ' the keyboard selection.
        AcceptButton = SelectedButton
        SelectedButton.Select()
        SelectedButton.Focus()
    End Sub

    ''' <summary>
    ''' Gives the primary style to the button at DialogActionButtonIndex and the secondary style to
    ''' all others. Disposed or Nothing entries are skipped.
    ''' </summary>
    Private Sub ApplyDialogActionButtonHighlight()
        For Index As Integer = 0 To DialogActionButtons.Count - 1
            Dim ActionButton As Button = DialogActionButtons(Index)
            If ActionButton Is Nothing OrElse ActionButton.IsDisposed Then Continue For

            If Index = DialogActionButtonIndex Then
                KaraPlayerStyleHelper.ApplyPrimaryButtonStyle(ActionButton, KaraPlayerThemeArea.Dialog)
            Else
                KaraPlayerStyleHelper.ApplySecondaryButtonStyle(ActionButton, KaraPlayerThemeArea.Dialog)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True when the key was consumed. Callers use that to stop further processing, and any
    ''' other key falls through to normal WinForms handling.
    ''' </summary>
    Private Function HandleDialogNavigationKey(KeyCode As Keys) As Boolean
        Select Case KeyCode
            Case Keys.Up
                MoveDialogActionSelection(-1)
                Return True

            Case Keys.Down
                MoveDialogActionSelection(1)
                Return True

            ' Enter and Space finish with the highlighted button's result rather than relying on
            ' the focused button's Click.
            Case Keys.Enter, Keys.Space
                CompleteDialog(GetSelectedDialogActionResult())
                Return True

            Case Keys.Escape
                ' Escape means cancel only when a cancel button exists. In a one-button dialog
                ' such as ShowInformation it finishes with the highlighted button's result, which
                ' is the primary action.
                If cmdCancelAction IsNot Nothing Then
                    CompleteDialog(KaraPlayerDialogResult.CancelAction)
                Else
                    CompleteDialog(GetSelectedDialogActionResult())
                End If
                Return True

            Case Else
                Return False
        End Select
    End Function

    Private Sub MoveDialogActionSelection(Direction As Integer)
        ' With zero or one button there is nothing to move to, so the key is still consumed but
        ' the selection is unchanged.
        If DialogActionButtons.Count <= 1 Then Exit Sub
        SelectDialogActionButton(DialogActionButtonIndex + Direction)
    End Sub

    ''' <summary>
    ''' Falls back to CancelAction whenever the list is empty, the index is out of range, or the
    ''' button has no mapped result.
    ''' </summary>
    Private Function GetSelectedDialogActionResult() As KaraPlayerDialogResult
        If DialogActionButtons.Count = 0 Then
            Return KaraPlayerDialogResult.CancelAction
        End If

        If DialogActionButtonIndex < 0 OrElse DialogActionButtonIndex >= DialogActionButtons.Count Then
            Return KaraPlayerDialogResult.CancelAction
        End If

        Dim SelectedButton As Button = DialogActionButtons(DialogActionButtonIndex)
        If SelectedButton Is Nothing Then
            Return KaraPlayerDialogResult.CancelAction
        ElseIf DialogActionButtonResults.ContainsKey(SelectedButton) Then
            Return DialogActionButtonResults(SelectedButton)
        Else
            Return KaraPlayerDialogResult.CancelAction
        End If
    End Function

    ''' <summary>
    ''' Runs before the focused control's own key handling, so Enter, Space, Escape and the arrows
    ''' are handled even when a button would otherwise use them. Keys are compared with any
    ''' modifiers included, so for example Shift+Up is not handled.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If HandleDialogNavigationKey(keyData) Then Return True
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If HandleDialogNavigationKey(keyData) Then Return True
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' Records the result before Close so that ShowDialogMessage can read it after ShowDialog
    ''' returns.
    ''' </summary>
    Private Sub CompleteDialog(DialogResultValue As KaraPlayerDialogResult)
        SelectedResult = DialogResultValue
        Close()
    End Sub

    Private Sub frmKaraPlayerDialog_KeyDown(sender As Object,
                                            e As KeyEventArgs)

        If HandleDialogNavigationKey(e.KeyCode) Then
            e.Handled = True
            e.SuppressKeyPress = True
        End If

    End Sub

    ''' <summary>
    ''' One button is always counted for the primary action, plus one for each non-blank optional
    ''' text, at 50 pixels each plus 8. This gives 58, 108 or 158.
    ''' </summary>
    Private Shared Function GetButtonsAreaHeight(SecondaryButtonText As String,
                                                 CancelButtonText As String) As Integer
        Dim ButtonCount As Integer = 1

        If Not String.IsNullOrWhiteSpace(SecondaryButtonText) Then
            ButtonCount += 1
        End If

        If Not String.IsNullOrWhiteSpace(CancelButtonText) Then
            ButtonCount += 1
        End If

        Return 8 + (ButtonCount * 50)
    End Function

    ''' <summary>
    ''' Converts the matching system icon to a new bitmap that the caller owns and must dispose. Any
    ''' other enum value gives Nothing, which leaves the icon cell blank.
    ''' </summary>
    Private Shared Function GetDialogIconImage(DialogIcon As KaraPlayerDialogIcon) As Image
        Select Case DialogIcon
            Case KaraPlayerDialogIcon.Information
                Return SystemIcons.Information.ToBitmap
            Case KaraPlayerDialogIcon.Question
                Return SystemIcons.Question.ToBitmap
            Case KaraPlayerDialogIcon.Warning
                Return SystemIcons.Warning.ToBitmap
            Case KaraPlayerDialogIcon.Error
                Return SystemIcons.Error.ToBitmap
            Case Else
                Return Nothing
        End Select
    End Function

End Class

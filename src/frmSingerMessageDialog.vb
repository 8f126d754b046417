''' <summary>
''' Builds and shows a modal dialog for writing a short message to a singer about a requested song.
''' It returns the trimmed text when the user sends it, or Nothing otherwise. Compose creates every
''' control in code, lays them out in a one-column table, and colours them from the dialog theme
''' palette. One shared closure keeps the character-count label and the send button in step with the
''' message box after each edit.
''' </summary>
Friend NotInheritable Class frmSingerMessageDialog

    Public Shared Function Compose(owner As IWin32Window,
                                  singer As String,
                                  song As String) As String
        Using dlg As New Form()
            With dlg
                .Text = "Message singer"
                .StartPosition = FormStartPosition.CenterParent
                .AutoScaleMode = AutoScaleMode.Dpi
                .ClientSize = New Size(580, 360)
                .MinimumSize = New Size(400, 320)
                .MaximizeBox = False
                .MinimizeBox = False
                .ShowInTaskbar = False
                .Font = New Font("Segoe UI", 10)
            End With
            Dim theme As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Dialog)
            dlg.BackColor = theme.WindowBackColour
            dlg.ForeColor = theme.BodyTextColour
            Dim table As New TableLayoutPanel()
            table.Dock = DockStyle.Fill
            table.ColumnCount = 1
            table.RowCount = 4
            table.Padding = New Padding(16)
            ' Fixed rows of 80, 44 and 48 leave the message row the rest of the height. At the
            ' base 360 client height minus 32 padding, that is 328 - 172 = 156 pixels before DPI
            ' scaling.
            table.RowStyles.Add(New RowStyle(SizeType.Absolute, 80.0F))
            table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            table.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
            table.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
            Dim txtRecipient As New TextBox()
            Dim txtMessage As New TextBox()
            Dim lblStatus As New Label()
            Dim buttons As New FlowLayoutPanel()
            Dim btnCancel As New Button()
            Dim btnSend As New Button()
            With txtRecipient
                .Dock = DockStyle.Fill
                .Multiline = True
                .ReadOnly = True
                .BorderStyle = BorderStyle.None
                .ScrollBars = ScrollBars.Vertical
                .TabStop = False
                ' A read-only multiline box lets long singer or song names wrap and scroll instead
                ' of being cut off. TabStop off keeps it out of keyboard navigation.
                .Text = "To: " & singer & Environment.NewLine & "Song: " & song
                .BackColor = theme.WindowBackColour
                .ForeColor = theme.BodyTextColour
            End With
            With txtMessage
                .Dock = DockStyle.Fill
                .Multiline = True
                .MaxLength = 300
                .ScrollBars = ScrollBars.Vertical
                .AcceptsReturn = True
                .Text = "I'm unable to play your requested song. Please come and see me so we can choose another one."
            End With
            KaraPlayerStyleHelper.ApplyTextBoxStyle(txtMessage, KaraPlayerThemeArea.Dialog)
            With lblStatus
                .Dock = DockStyle.Fill
                .UseMnemonic = False
            End With
            With buttons
                .Dock = DockStyle.Fill
                ' With right-to-left flow, Cancel is added first and sits at the far right, with
                ' Send to its left.
                .FlowDirection = FlowDirection.RightToLeft
            End With
            With btnCancel
                .Text = "Cancel"
                ' Setting DialogResult on the buttons closes the modal dialog with that result, so
                ' no click handlers are needed.
                .DialogResult = DialogResult.Cancel
                .AutoSize = True
                .Height = 36
            End With
            With btnSend
                .Text = "Send message"
                .DialogResult = DialogResult.OK
                .AutoSize = True
                .Height = 36
            End With
            Dim updateStatus As Action =
                Sub()
                    lblStatus.Text =
                        txtMessage.TextLength.ToString() & "/300 characters. Private phone-page message." &
                        Environment.NewLine &
                        "The request stays pending."
                    ' Send is disabled for empty or whitespace-only text, so an OK result always
                    ' carries non-blank text after trimming.
                    btnSend.Enabled = Not String.IsNullOrWhiteSpace(txtMessage.Text)
                End Sub
            AddHandler txtMessage.TextChanged,
                Sub(sender, e) updateStatus()
            ' This runs once before showing so the label and button are correct for the default
            ' message, since TextChanged only covers later edits.
            updateStatus()
            buttons.Controls.Add(btnCancel)
            buttons.Controls.Add(btnSend)
            table.Controls.Add(txtRecipient, 0, 0)
            table.Controls.Add(txtMessage, 0, 1)
            table.Controls.Add(lblStatus, 0, 2)
            table.Controls.Add(buttons, 0, 3)
            dlg.Controls.Add(table)
            ' Escape maps to Cancel. There is no AcceptButton, so with AcceptsReturn on, Enter
            ' adds a line break to the message.
            dlg.CancelButton = btnCancel
            AddHandler dlg.Shown,
                Sub(sender, e) txtMessage.Focus()
            ' Any result other than OK, including closing from the title bar, returns Nothing.
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
            Return txtMessage.Text.Trim()
        End Using
    End Function

End Class

' Builds and runs the presenter's singer-queue area: a queue grid on the left and a fixed-width
' column of tool buttons on the right, whose enabled states follow the grid's current row. Grid
' rows are bound to DatabaseHelper.QueueEntrySummary items, which are active entries, held entries
' or a holding separator. Helper functions count and index the active and held rows, so a display
' position can be turned into a position inside either section. Button clicks lead to queue moves,
' edits, removals, fair rotation and an Add a Singer dialog, each followed by a queue refresh. A
' timer tick separately switches the audience main screen between next-singer text and a custom
' message while both exist.
Imports NAudio.Wave

Partial Public Class frmPresenter
    Inherits Form



    ''' <summary>
    ''' Every tick re-checks its conditions before switching anything. Alternation ends when the
    ''' flag is cleared, when karaoke playback is running, or when either text is blank. Only when
    ''' the next-singer text and the custom message are both non-blank does the display mode flip.
    ''' Starting with the flag False, the first tick shows NextSinger, the second CustomMessage, and
    ''' so on.
    ''' </summary>
    Private Sub tmrAudienceMainScreenAlternate_Tick(sender As Object, e As EventArgs) Handles tmrAudienceMainScreenAlternate.Tick
        If Not AudienceMainScreenAlternatingActive Then
            StopAudienceMainScreenNextSingerMessageAlternation(False)
            Return
        End If

        ' Playback takes over the main screen, so alternation ends here, and the output and
        ' buttons are refreshed without this tick choosing a mode.
        If IsKaraokePlaybackActive() Then
            StopAudienceMainScreenNextSingerMessageAlternation(False)
            RefreshAudienceOutputState()
            UpdateAudienceMainScreenButtonStates()
            Return
        End If

        Dim NextSingerText As String = GetNextSingerMainScreenText()

        ' With no next singer to show, the screen falls back to the custom message if one is set,
        ' and otherwise to Normal.
        If String.IsNullOrWhiteSpace(NextSingerText) Then
            StopAudienceMainScreenNextSingerMessageAlternation(False)

            If String.IsNullOrWhiteSpace(CurrentAudienceMessage) Then
                CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.Normal
            Else
                CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage
            End If

            RefreshAudienceOutputState()
            UpdateAudienceMainScreenButtonStates()
            Return
        End If

        ' Only the next-singer text exists, so it is shown steadily instead of alternating with a
        ' blank message.
        If String.IsNullOrWhiteSpace(CurrentAudienceMessage) Then
            StopAudienceMainScreenNextSingerMessageAlternation(False)
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.NextSinger
            RefreshAudienceOutputState()
            UpdateAudienceMainScreenButtonStates()
            Return
        End If

        ' Both texts exist, so flipping this shared flag on each tick makes consecutive ticks
        ' alternate; the timer's interval sets how long each text stays up.
        AudienceMainScreenAlternateNextSingerVisible = Not AudienceMainScreenAlternateNextSingerVisible

        If AudienceMainScreenAlternateNextSingerVisible Then
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.NextSinger
        Else
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.CustomMessage
        End If

        ' Refreshing after every flip keeps the audience output and the button states in step with
        ' the mode just chosen.
        RefreshAudienceOutputState()
        UpdateAudienceMainScreenButtonStates()
    End Sub
    ''' <summary>
    ''' Column 0 takes all width left over after column 1's fixed 175 px, so a 900 px host gives the
    ''' queue 725 px. The 6 px inner paddings on each panel leave a 12 px gap between queue and
    ''' tools.
    ''' </summary>
    Private Sub BuildSingerQueueAndToolsPanel(HostPanel As Control)
        Dim MainLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0)
        }

        MainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        MainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 175.0F))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim QueueHost As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(0, 0, 6, 0)
        }

        Dim QueueToolsHost As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6, 0, 0, 0)
        }

        ' The queue is built first so that grdSingerQueue exists when the tools panel ends by
        ' computing the first button states.
        BuildSingerQueuePanel(QueueHost)
        BuildQueueToolsPlaceholderPanel(QueueToolsHost)

        MainLayout.Controls.Add(QueueHost, 0, 0)
        MainLayout.Controls.Add(QueueToolsHost, 1, 0)

        HostPanel.Controls.Add(MainLayout)
    End Sub
    ''' <summary>
    ''' Creates the tool buttons into form fields, wires their clicks, and stacks them top-down with
    ''' a shortcut hint label, then keeps the stack centred in the group box.
    ''' </summary>
    Private Sub BuildQueueToolsPlaceholderPanel(HostPanel As Control)
        Dim QueueToolsGroup As New GroupBox With {
            .Text = "Queue Tools",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8)
        }

        Dim QueueToolsLayout As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The embedded newlines force two-line labels, because PrepareQueueToolButton later paints
        ' the text itself with word-breaking.
        cmdQueueMoveUp = New Button With {.Text = "Move Up"}
        cmdQueueMoveDown = New Button With {.Text = "Move Down"}
        cmdQueueEditSinger = New Button With {.Text = "Edit Singer /" & Environment.NewLine & "Audio"}
        cmdQueueRemoveSinger = New Button With {.Text = "Remove"}
        cmdQueueFairRotation = New Button With {.Text = "Fair" & Environment.NewLine & "Rotation"}
        cmdSingerRepertoire = New Button With {.Text = "Add a" & Environment.NewLine & "Singer"}
        cmdLiveVolumes = New Button With {.Text = "Volumes"}

        ' Two-line labels get taller buttons (56–60 px) than one-line labels (46–50 px).
        PrepareQueueToolButton(cmdQueueMoveUp, 46)
        PrepareQueueToolButton(cmdQueueMoveDown, 46)
        PrepareQueueToolButton(cmdQueueEditSinger, 60)
        PrepareQueueToolButton(cmdQueueRemoveSinger, 50)
        PrepareQueueToolButton(cmdQueueFairRotation, 56)
        PrepareQueueToolButton(cmdSingerRepertoire, 56)
        PrepareQueueToolButton(cmdLiveVolumes, 46)

        AddHandler cmdQueueMoveUp.Click, AddressOf cmdQueueMoveUp_Click
        AddHandler cmdQueueMoveDown.Click, AddressOf cmdQueueMoveDown_Click
        AddHandler cmdQueueEditSinger.Click, AddressOf cmdQueueEditSinger_Click
        AddHandler cmdQueueRemoveSinger.Click, AddressOf cmdQueueRemoveSinger_Click
        AddHandler cmdQueueFairRotation.Click, AddressOf cmdQueueFairRotation_Click
        AddHandler cmdSingerRepertoire.Click, AddressOf cmdSingerRepertoire_Click
        AddHandler cmdLiveVolumes.Click, AddressOf cmdLiveVolumes_Click

        Dim ShortcutHelpLabel As Label = New Label With {
            .AutoSize = False,
            .Width = 138,
            .Height = 86,
            .Margin = New Padding(0, 8, 0, 8),
            .Text = "Shortcuts:" & Environment.NewLine &
                "Drag rows" & Environment.NewLine &
                "Del = remove" & Environment.NewLine &
                "Double-click = edit",
            .TextAlign = ContentAlignment.TopLeft,
            .Font = New Font("Arial Narrow", 10.5F, FontStyle.Regular)
        }

        ' The order of these Add calls, not the creation order above, sets the top-to-bottom
        ' order, so Edit and Volumes sit below the Add a Singer button.
        QueueToolsLayout.Controls.Add(cmdQueueMoveUp)
        QueueToolsLayout.Controls.Add(cmdQueueMoveDown)
        QueueToolsLayout.Controls.Add(cmdQueueRemoveSinger)
        QueueToolsLayout.Controls.Add(cmdQueueFairRotation)
        QueueToolsLayout.Controls.Add(ShortcutHelpLabel)
        QueueToolsLayout.Controls.Add(cmdSingerRepertoire)
        QueueToolsLayout.Controls.Add(cmdQueueEditSinger)
        QueueToolsLayout.Controls.Add(cmdLiveVolumes)

        ' Centring depends on the panel's client size, so it is redone whenever either the flow
        ' panel or its group box is resized.
        AddHandler QueueToolsLayout.SizeChanged, Sub(sender As Object, e As EventArgs)
                                                     CentreQueueToolsLayoutControls(QueueToolsLayout)
                                                 End Sub
        AddHandler QueueToolsGroup.SizeChanged, Sub(sender As Object, e As EventArgs)
                                                    CentreQueueToolsLayoutControls(QueueToolsLayout)
                                                End Sub

        QueueToolsGroup.Controls.Add(QueueToolsLayout)
        HostPanel.Controls.Add(QueueToolsGroup)

        ' This pass uses the sizes known right now. The queued BeginInvoke pass runs again after
        ' pending layout messages. It is only queued when a handle exists, because BeginInvoke
        ' needs one.
        CentreQueueToolsLayoutControls(QueueToolsLayout)

        If Not IsDisposed AndAlso QueueToolsLayout.IsHandleCreated Then
            QueueToolsLayout.BeginInvoke(New Action(Sub()
                                                        CentreQueueToolsLayoutControls(QueueToolsLayout)
                                                    End Sub))
        End If

        UpdateQueueToolButtonStates()
    End Sub

    ''' <summary>
    ''' Sums the heights of the visible children and takes their widest width, margins included,
    ''' then sets the left and top padding to half the spare space. Zero is the lower clamp, so an
    ''' oversized stack starts at the top-left and AutoScroll takes over. With a 600 px tall client
    ''' and 518 px of content (360 px of buttons, 56 px of button margins, 102 px for the label),
    ''' the top padding is 41. CInt rounds halves to even, so a 23 px width gap gives 12 px.
    ''' </summary>
    Private Sub CentreQueueToolsLayoutControls(QueueToolsLayout As FlowLayoutPanel)
        If QueueToolsLayout Is Nothing OrElse QueueToolsLayout.IsDisposed Then Exit Sub

        Dim MaxVisibleControlWidth As Integer = 0
        Dim TotalVisibleControlHeight As Integer = 0

        For Each ChildControl As Control In QueueToolsLayout.Controls
            ' Hidden controls are left out, so hiding a button re-centres the rest on the next
            ' resize.
            If ChildControl Is Nothing OrElse Not ChildControl.Visible Then Continue For

            MaxVisibleControlWidth = Math.Max(MaxVisibleControlWidth, ChildControl.Width + ChildControl.Margin.Left + ChildControl.Margin.Right)
            TotalVisibleControlHeight += ChildControl.Height + ChildControl.Margin.Top + ChildControl.Margin.Bottom
        Next

        Dim HorizontalPadding As Integer = Math.Max(0, CInt((QueueToolsLayout.ClientSize.Width - MaxVisibleControlWidth) / 2))
        Dim VerticalPadding As Integer = Math.Max(0, CInt((QueueToolsLayout.ClientSize.Height - TotalVisibleControlHeight) / 2))

        QueueToolsLayout.Padding = New Padding(HorizontalPadding, VerticalPadding, 0, 0)
    End Sub

    ''' <summary>
    ''' Moves the caption into Tag and blanks Text, so the button's own rendering draws no text. The
    ''' Paint handler then draws the Tag text centred and word-wrapped. To relabel a prepared button
    ''' later, set Tag, not Text.
    ''' </summary>
    Private Sub PrepareQueueToolButton(ButtonControl As Button, ButtonHeight As Integer)
        Dim ButtonLabel As String = ButtonControl.Text

        ButtonControl.Width = 138
        ButtonControl.Height = ButtonHeight
        ButtonControl.Margin = New Padding(0, 0, 0, 8)
        ButtonControl.Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.ImageAlign = ContentAlignment.MiddleCenter
        ButtonControl.TextImageRelation = TextImageRelation.Overlay
        ButtonControl.Padding = New Padding(0)
        ButtonControl.AutoSize = False
        ButtonControl.UseVisualStyleBackColor = True
        ButtonControl.UseCompatibleTextRendering = False

        ButtonControl.Tag = ButtonLabel
        ButtonControl.Text = ""

        AddHandler ButtonControl.Paint, Sub(sender As Object, e As PaintEventArgs)
                                            Dim CurrentButton As Button = CType(sender, Button)
                                            ' Because Text is blank, the normal greyed-out look of
                                            ' a disabled button never applies, so disabled buttons
                                            ' get GrayText here instead.
                                            Dim ButtonText As String = Convert.ToString(CurrentButton.Tag)
                                            Dim TextColor As Color = If(CurrentButton.Enabled, CurrentButton.ForeColor, SystemColors.GrayText)
                                            ' The text area is inset by 2 px on each side
                                            ' horizontally and 1 px vertically from the client
                                            ' area.
                                            Dim TextBounds As Rectangle = New Rectangle(
                                                2,
                                                1,
                                                CurrentButton.ClientSize.Width - 4,
                                                CurrentButton.ClientSize.Height - 2)

                                            TextRenderer.DrawText(
                                                e.Graphics,
                                                ButtonText,
                                                CurrentButton.Font,
                                                TextBounds,
                                                TextColor,
                                                TextFormatFlags.HorizontalCenter Or
                                                TextFormatFlags.VerticalCenter Or
                                                TextFormatFlags.WordBreak Or
                                                TextFormatFlags.NoPadding)
                                        End Sub
    End Sub

    ''' <summary>
    ''' Selection changes that fire while the grid is being rebound are ignored, so button states
    ''' are not computed against half-loaded rows.
    ''' </summary>
    Private Sub grdSingerQueue_SelectionChanged(sender As Object, e As EventArgs)
        If grdSingerQueue.BindingUpdateInProgress Then
            Exit Sub
        End If

        UpdateQueueToolButtonStates()
    End Sub

    Private Sub cmdQueueMoveUp_Click(sender As Object, e As EventArgs)
        MoveSelectedQueueEntry(-1)
    End Sub

    Private Sub cmdQueueMoveDown_Click(sender As Object, e As EventArgs)
        MoveSelectedQueueEntry(1)
    End Sub

    Private Sub cmdQueueEditSinger_Click(sender As Object, e As EventArgs)
        EditSelectedQueueEntry()
    End Sub

    Private Sub cmdQueueRemoveSinger_Click(sender As Object, e As EventArgs)
        RemoveSelectedQueueEntry()
    End Sub

    ''' <summary>
    ''' The QueueChanged handler refreshes the presenter while the dialog is still open. Closing
    ''' with OK triggers one more refresh. The handlers are attached to a form that the Using block
    ''' disposes.
    ''' </summary>
    Private Sub cmdSingerRepertoire_Click(sender As Object, e As EventArgs)
        Using SingerRepertoireForm As New frmSingerRepertoire(CurrentShowID, CurrentVenueID)
            Dim DialogResult As DialogResult

            AddHandler SingerRepertoireForm.QueueChanged, AddressOf SingerRepertoire_QueueChanged
            AddHandler SingerRepertoireForm.OnlineRequestStatusChangeRequested, AddressOf SingerRepertoire_OnlineRequestStatusChangeRequested

            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer dialog opening. ShowID=" & CurrentShowID.ToString() & "; VenueID=" & CurrentVenueID.ToString())
            DialogResult = SingerRepertoireForm.ShowDialog(Me)
            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer dialog closed. DialogResult=" & DialogResult.ToString() & "; ShowID=" & CurrentShowID.ToString())

            If DialogResult = DialogResult.OK Then
                SingerRepertoire_QueueChanged()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The singer lists on the management tabs are refreshed only if those tabs have been built.
    ''' </summary>
    Private Sub SingerRepertoire_QueueChanged()
        KaraPlayerDiagnosticsHelper.LogEvent("Presenter queue refresh requested after Add a Singer save. ShowID=" & CurrentShowID.ToString())
        RefreshSingerQueue(0, "Add a Singer save", 0)
        If SingerManagementTabBuilt Then RefreshSingerManagementSingerList(0)
        If RepertoireManagementTabBuilt Then RefreshRepertoireManagementSingerList(0)
        KaraPlayerDiagnosticsHelper.LogEvent("Presenter queue refresh completed after Add a Singer save. ShowID=" & CurrentShowID.ToString())
    End Sub

    Private Sub SingerRepertoire_OnlineRequestStatusChangeRequested(RemoteRequestID As Integer, RequestStatus As String)
        QueueOnlineRequestServerStatusUpdate(RemoteRequestID, RequestStatus, False)
    End Sub

    ''' <summary>
    ''' Prefers the grid's CurrentRow and falls back to the first selected row. A separator row, or
    ''' no row at all, counts as not movable. Move buttons are enabled only for active entries, by
    ''' their position among active rows: with 5 active rows, index 0 disables Move Up and index 4
    ''' disables Move Down. Held entries can be edited and removed but not moved.
    ''' </summary>
    Private Sub UpdateQueueToolButtonStates()
        Dim CurrentGridRow As DataGridViewRow = Nothing
        Dim SelectedQueueEntry As DatabaseHelper.QueueEntrySummary = Nothing
        Dim SelectedRowIsMovable As Boolean = False
        Dim SelectedRowIsActiveQueueEntry As Boolean = False

        If grdSingerQueue IsNot Nothing Then
            If grdSingerQueue.CurrentRow IsNot Nothing Then
                CurrentGridRow = grdSingerQueue.CurrentRow
            ElseIf grdSingerQueue.SelectedRows.Count > 0 Then
                CurrentGridRow = grdSingerQueue.SelectedRows(0)
            End If
        End If

        If CurrentGridRow IsNot Nothing Then
            SelectedQueueEntry = TryCast(CurrentGridRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)
        End If

        SelectedRowIsMovable = SelectedQueueEntry IsNot Nothing AndAlso Not SelectedQueueEntry.IsHoldingSeparator
        SelectedRowIsActiveQueueEntry = SelectedRowIsMovable AndAlso SelectedQueueEntry.IsActiveQueueEntry

        If cmdQueueMoveUp IsNot Nothing Then
            cmdQueueMoveUp.Enabled = SelectedRowIsActiveQueueEntry AndAlso GetActiveQueueGridRowIndex(SelectedQueueEntry.QueueEntryID) > 0
        End If
        If cmdQueueMoveDown IsNot Nothing Then
            cmdQueueMoveDown.Enabled = SelectedRowIsActiveQueueEntry AndAlso GetActiveQueueGridRowIndex(SelectedQueueEntry.QueueEntryID) < GetActiveQueueGridRowCount() - 1
        End If
        If cmdQueueEditSinger IsNot Nothing Then
            cmdQueueEditSinger.Enabled = SelectedRowIsMovable
        End If
        If cmdQueueRemoveSinger IsNot Nothing Then
            cmdQueueRemoveSinger.Enabled = SelectedRowIsMovable
        End If
        ' The first 3 queue entries are protected, so fair rotation needs a show and at least 4
        ' active rows.
        If cmdQueueFairRotation IsNot Nothing Then
            cmdQueueFairRotation.Enabled = CurrentShowID > 0 AndAlso GetActiveQueueGridRowCount() > 3
        End If

        ' Play is enabled whenever a movable row is selected and no fade timer is running. When
        ' nothing movable is selected, no queue entry is current and no karaoke is playing, Play
        ' is disabled only if the loaded video or audio has no player or reader. In every other
        ' case Play keeps its previous state.
        If cmdPlay IsNot Nothing Then
            Dim FadeInProgress As Boolean = tmrFade IsNot Nothing AndAlso tmrFade.Enabled
            Dim KaraokeSwitchFadeInProgress As Boolean = tmrKaraokeSwitchFade IsNot Nothing AndAlso tmrKaraokeSwitchFade.Enabled

            If SelectedRowIsMovable AndAlso
                    Not FadeInProgress AndAlso
                    Not KaraokeSwitchFadeInProgress Then

                cmdPlay.Enabled = True
            ElseIf Not SelectedRowIsMovable AndAlso CurrentQueueEntryID <= 0 AndAlso Not IsKaraokePlaybackActive() Then
                If IsCurrentLoadedVideo() Then
                    If PresenterVideoPlayer Is Nothing OrElse String.IsNullOrWhiteSpace(SelectedVideoPath) Then cmdPlay.Enabled = False
                Else
                    If AudioOutput Is Nothing OrElse AudioReader Is Nothing Then
                        cmdPlay.Enabled = False
                    End If
                End If
            End If
        End If

        UpdateFillMusicButtonState()
    End Sub

    ''' <summary>
    ''' Counts only bound rows marked active; held rows, the separator and unbound rows are skipped.
    ''' </summary>
    Private Function GetActiveQueueGridRowCount() As Integer
        If grdSingerQueue Is Nothing Then Return 0

        Dim ActiveRowCount As Integer = 0

        For Each ExistingRow As DataGridViewRow In grdSingerQueue.Rows
            Dim ExistingQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(ExistingRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)

            If ExistingQueueEntry IsNot Nothing AndAlso ExistingQueueEntry.IsActiveQueueEntry Then
                ActiveRowCount += 1
            End If
        Next

        Return ActiveRowCount
    End Function

    ''' <summary>
    ''' Gives the zero-based position among active rows only, or -1 if the entry is not found or
    ''' there is no grid. With rows [A1, A2, separator, H1], A2 gives 1.
    ''' </summary>
    Private Function GetActiveQueueGridRowIndex(QueueEntryID As Integer) As Integer
        If grdSingerQueue Is Nothing Then Return -1

        Dim ActiveRowIndex As Integer = 0

        For Each ExistingRow As DataGridViewRow In grdSingerQueue.Rows
            Dim ExistingQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(ExistingRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)

            If ExistingQueueEntry IsNot Nothing AndAlso ExistingQueueEntry.IsActiveQueueEntry Then
                If ExistingQueueEntry.QueueEntryID = QueueEntryID Then
                    Return ActiveRowIndex
                End If

                ActiveRowIndex += 1
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Counts the active rows that appear above DisplayIndex, which gives the insert position
    ''' inside the active section. With rows [A1, A2, separator, H1], DisplayIndex 3 gives 2. A
    ''' negative index means append after the last active row.
    ''' </summary>
    Private Function GetActiveInsertIndexFromDisplayIndex(DisplayIndex As Integer) As Integer
        If grdSingerQueue Is Nothing Then Return 0
        If DisplayIndex < 0 Then Return GetActiveQueueGridRowCount()

        Dim ActiveInsertIndex As Integer = 0

        For RowIndex As Integer = 0 To grdSingerQueue.Rows.Count - 1
            If RowIndex >= DisplayIndex Then Exit For

            Dim ExistingQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(grdSingerQueue.Rows(RowIndex).DataBoundItem, DatabaseHelper.QueueEntrySummary)
            If ExistingQueueEntry IsNot Nothing AndAlso ExistingQueueEntry.IsActiveQueueEntry Then
                ActiveInsertIndex += 1
            End If
        Next

        Return ActiveInsertIndex
    End Function

    ''' <summary>
    ''' Mirrors the active version for held rows. With rows [A1, A2, separator, H1], DisplayIndex 4
    ''' gives 1, and a negative index appends after the last held row.
    ''' </summary>
    Private Function GetHeldInsertIndexFromDisplayIndex(DisplayIndex As Integer) As Integer
        If grdSingerQueue Is Nothing Then Return 0
        If DisplayIndex < 0 Then Return GetHeldQueueGridRowCount()

        Dim HeldInsertIndex As Integer = 0

        For RowIndex As Integer = 0 To grdSingerQueue.Rows.Count - 1
            If RowIndex >= DisplayIndex Then Exit For

            Dim ExistingQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(grdSingerQueue.Rows(RowIndex).DataBoundItem, DatabaseHelper.QueueEntrySummary)
            If ExistingQueueEntry IsNot Nothing AndAlso ExistingQueueEntry.IsHeldQueueEntry Then
                HeldInsertIndex += 1
            End If
        Next

        Return HeldInsertIndex
    End Function

    Private Function GetHeldQueueGridRowCount() As Integer
        If grdSingerQueue Is Nothing Then Return 0

        Dim HeldRowCount As Integer = 0

        For Each ExistingRow As DataGridViewRow In grdSingerQueue.Rows
            Dim ExistingQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(ExistingRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)

            If ExistingQueueEntry IsNot Nothing AndAlso ExistingQueueEntry.IsHeldQueueEntry Then
                HeldRowCount += 1
            End If
        Next

        Return HeldRowCount
    End Function

    ''' <summary>
    ''' Drags of held entries pass through unchanged. A drag of an active entry is capped at the
    ''' active row count, so with 3 active rows a drop at display index 5 becomes 3.
    ''' </summary>
    Private Function GetAdjustedQueueDragDisplayIndex(DisplayIndex As Integer) As Integer
        If grdSingerQueue Is Nothing Then Return DisplayIndex

        If DraggedQueueEntryWasHeld Then
            Return DisplayIndex
        End If

        Dim ActiveRowCount As Integer = GetActiveQueueGridRowCount()

        ' Normal queue entries may not be dragged into, or below, the held section.
        If DisplayIndex > ActiveRowCount Then
            Return ActiveRowCount
        End If

        Return DisplayIndex
    End Function

    Private Sub cmdQueueFairRotation_Click(sender As Object, e As EventArgs)
        ApplyFairRotationToQueue()
    End Sub

    ''' <summary>
    ''' Checks for an active show and more than 3 grid rows (all rows, held and separator included),
    ''' then asks for confirmation before anything is changed.
    ''' </summary>
    Private Sub ApplyFairRotationToQueue()
        Dim FairRotationResult As DatabaseHelper.FairRotationResult

        If CurrentShowID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Active Show", "Start or resume a show before using fair rotation.", "OK")
            Exit Sub
        End If

        If grdSingerQueue Is Nothing OrElse grdSingerQueue.Rows.Count <= 3 Then
            frmKaraPlayerDialog.ShowInformation(Me, "Fair Rotation", "There are not enough waiting singers after the protected first 3 queue entries to rotate.", "OK")
            Exit Sub
        End If

        If frmKaraPlayerDialog.ShowConfirmation(
                Me,
                "Fair Rotation",
                "Apply fair rotation to the uncommitted part of the queue?" & Environment.NewLine & Environment.NewLine &
                "The first 3 queue entries will stay exactly where they are." & Environment.NewLine &
                "Interrupted entries will not be moved." & Environment.NewLine &
                "The remaining waiting entries will be reordered to space repeat singers more fairly." & Environment.NewLine & Environment.NewLine &
                "You can still manually adjust the queue afterwards.",
                "Apply Fair Rotation",
                "Cancel",
                KaraPlayerDialogIcon.Question) Then

            Try
                ' The 3 passed here is the protected-entry count promised in the confirmation
                ' text. The queue is reloaded before the result message is shown. If any exception
                ' is thrown, only an error dialog appears and no refresh happens.
                FairRotationResult = DatabaseHelper.ApplyFairRotationToActiveQueue(CurrentShowID, 3)
                RefreshSingerQueue(0, "", 0)
                frmKaraPlayerDialog.ShowInformation(Me, "Fair Rotation", FairRotationResult.Message, "OK")
            Catch ex As Exception
                frmKaraPlayerDialog.ShowError(Me, "Fair Rotation Error", "The queue could not be reordered." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works from the first selected row, not CurrentRow, and shifts its display index by
    ''' ChangeAmount. For example, row 2 moved by -1 targets display index 1. A target outside the
    ''' grid's rows is ignored, and the reorder itself is left to ExecuteActiveQueueReorderMutation.
    ''' </summary>
    Private Sub MoveSelectedQueueEntry(ChangeAmount As Integer)
        If CurrentShowID <= 0 Then Exit Sub
        If grdSingerQueue.SelectedRows.Count = 0 Then Exit Sub

        Dim CurrentRow As DataGridViewRow = grdSingerQueue.SelectedRows(0)
        Dim CurrentQueueEntry As DatabaseHelper.QueueEntrySummary = TryCast(CurrentRow.DataBoundItem, DatabaseHelper.QueueEntrySummary)
        If CurrentQueueEntry Is Nothing Then Exit Sub

        Dim NewDisplayIndex As Integer = CurrentRow.Index + ChangeAmount
        If NewDisplayIndex < 0 Then Exit Sub
        If NewDisplayIndex >= grdSingerQueue.Rows.Count Then Exit Sub

        ExecuteActiveQueueReorderMutation("move selected queue entry", CurrentQueueEntry.QueueEntryID, NewDisplayIndex, "Queue Reordering Error", "The singer queue order could not be changed.")
    End Sub

    ''' <summary>
    ''' The heading starts at 0 songs until UpdateSingerQueueHeading is called with real counts.
    ''' </summary>
    Private Sub BuildSingerQueuePanel(HostPanel As Control)
        grpSingerQueue = New GroupBox With {
            .Text = "Singer Queue — 0 Songs",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10)
        }

        ConfigureSingerQueueGrid()
        grdSingerQueue.Dock = DockStyle.Fill

        ' Ensure the queue-tools handler is only attached once.
        Try
            RemoveHandler grdSingerQueue.SelectionChanged, AddressOf grdSingerQueue_SelectionChanged
        Catch
        End Try
        AddHandler grdSingerQueue.SelectionChanged, AddressOf grdSingerQueue_SelectionChanged
        grpSingerQueue.Controls.Add(grdSingerQueue)
        HostPanel.Controls.Add(grpSingerQueue)
        ' Scaling is applied after the grid is inside its group box and host.
        ApplySimpleLiveSingerQueueGridScaling()
    End Sub

    ''' <summary>
    ''' Uses "Song" for exactly one entry and "Songs" otherwise, including 0. Duration is appended
    ''' only when TotalDurationSeconds is positive. A trailing "+" marks the time as a lower bound
    ''' because some entries have no known length.
    ''' </summary>
    Private Sub UpdateSingerQueueHeading(QueueCount As Integer, Optional TotalDurationSeconds As Integer = 0, Optional UnknownDurationCount As Integer = 0)
        If grpSingerQueue Is Nothing Then Exit Sub

        Dim HeadingText As String

        HeadingText = ""
        If QueueCount = 1 Then
            HeadingText = "Singer Queue — 1 Song"
        Else
            HeadingText = "Singer Queue — " & QueueCount.ToString() & " Songs"
        End If

        If TotalDurationSeconds > 0 Then
            HeadingText = HeadingText & " — approx " & FormatQueueTotalDurationForHeading(TotalDurationSeconds)

            ' Show a visual indicator when some queue entries have unknown duration
            If UnknownDurationCount > 0 Then
                HeadingText &= "+"
            End If
        End If

        grpSingerQueue.Text = HeadingText
    End Sub

    ''' <summary>
    ''' Adds up durations that can be found, and counts entries whose duration cannot be found. Null
    ''' entries and singer placeholders are skipped without counting as unknown. The ByRef count is
    ''' reset to 0 even for an empty or null list. For entries of 200 s, 180 s and one unknown, the
    ''' result is 380 with UnknownDurationCount 1.
    ''' </summary>
    Private Function CalculateKnownSingerQueueDurationSeconds(QueueEntries As List(Of DatabaseHelper.QueueEntrySummary), ByRef UnknownDurationCount As Integer) As Integer
        Dim TotalKnownDurationSeconds As Integer

        UnknownDurationCount = 0
        TotalKnownDurationSeconds = 0

        If QueueEntries Is Nothing OrElse QueueEntries.Count = 0 Then
            Return 0
        End If

        For Each QueueEntry As DatabaseHelper.QueueEntrySummary In QueueEntries
            Dim QueueEntryDurationSeconds As Integer

            If QueueEntry Is Nothing Then Continue For
            If QueueEntry.IsSingerPlaceholder Then Continue For

            ' A Dim inside a VB loop keeps its value across iterations, so this reset stops the
            ' previous entry's duration from carrying over.
            QueueEntryDurationSeconds = 0
            If TryGetQueueEntryDurationSeconds(QueueEntry, QueueEntryDurationSeconds) Then
                TotalKnownDurationSeconds += QueueEntryDurationSeconds
            Else
                UnknownDurationCount += 1
            End If
        Next

        Return TotalKnownDurationSeconds
    End Function

End Class

' Provides the presenter form's "Hold Fill" control and two pieces of audience-screen layout.
' PrepareAcapellaEnding loads the a cappella ending record for the current performance track
' through DatabaseHelper and reconciles its Detected flag with cached timing or audio analysis.
' The button click and the context menu both go through ChangeHoldFill, which saves a modified
' copy and then recomputes the karaoke audio end time. currentAcapella and acapellaTrackID are
' shared state, and every check compares acapellaTrackID with CurrentPerformanceTrackID, so a
' record left over from an earlier track counts as absent. The audience tab is built once, behind
' AudienceMessageEditorBuilt, and the idle-graphic option is inserted into an existing options
' layout by shifting its rows down.
Partial Class frmPresenter
    Inherits System.Windows.Forms.Form

    Private WithEvents tmrAudienceMainScreenAlternate As System.Windows.Forms.Timer

    ''' <summary>
    ''' Call this when the performance track changes. It leaves either a record tied to the current
    ''' track or no record, and it always finishes by refreshing the button.
    ''' </summary>
    Private Sub PrepareAcapellaEnding()
        ' The state is reset before any check, so an early return or a failed read never leaves
        ' the previous track's hold in effect.
        currentAcapella = Nothing
        acapellaTrackID = 0
        ' There is no track, a video is loaded, or there is no audio reader, so no record is
        ' loaded and the button refreshes as unavailable.
        If CurrentPerformanceTrackID <= 0 OrElse IsCurrentLoadedVideo() OrElse AudioReader Is Nothing Then
            UpdateHoldFillButton()
            Return
        End If
        Try
            acapellaTrackID = CurrentPerformanceTrackID
            currentAcapella = DatabaseHelper.ReadAcapellaEnding(acapellaTrackID)
            ' Cached timing takes the place of running Detect on the MP3. When that timing's
            ' graphics status is "Estimated", detection is forced off in memory only; nothing is
            ' saved on this path.
            If HasCachedCurrentTiming() Then
                If activeTrackTiming.GraphicsStatus = "Estimated" Then
                    currentAcapella.Detected = False
                End If
            ElseIf Not currentAcapella.Overridden Then
                Dim detected As Boolean? = AcapellaEnding.Detect(SelectedMp3Path)
                ' Detect returns no value when it cannot decide. The record is saved only when a
                ' definite result differs from the stored one, which avoids a database write on
                ' every load.
                If detected.HasValue AndAlso detected.Value <> currentAcapella.Detected Then
                    currentAcapella.Detected = detected.Value
                    DatabaseHelper.SaveAcapellaEnding(acapellaTrackID, currentAcapella)
                End If
            End If
            KaraPlayerDiagnosticsHelper.LogEvent("A cappella state loaded. TrackID=" & CStr(acapellaTrackID) & "; Marked=" & CStr(currentAcapella.Marked) & "; Detected=" & CStr(currentAcapella.Detected) & "; Overridden=" & CStr(currentAcapella.Overridden))
        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent("A cappella settings unavailable: " & ex.Message)
        End Try
        UpdateHoldFillButton()
    End Sub

    Private Function IsCurrentFillHeld() As Boolean
        ' A hold counts only when the record belongs to the current track, the loaded item is not
        ' a video, and fill music is enabled. A held flag left over from another track or mode is
        ' therefore ignored.
        Return currentAcapella IsNot Nothing AndAlso acapellaTrackID = CurrentPerformanceTrackID AndAlso Not IsCurrentLoadedVideo() AndAlso IsFillMusicIntroFillEnabled() AndAlso currentAcapella.Held
    End Function

    Private Sub UpdateHoldFillButton()
        If cmdHoldFill IsNot Nothing AndAlso Not cmdHoldFill.IsDisposed Then
            ' canHold decides the colours, while Enabled also needs the boundary end fill not
            ' started and completion not requested. A holdable track can therefore show gold or
            ' red but be disabled once the ending begins.
            Dim canHold As Boolean = currentAcapella IsNot Nothing AndAlso acapellaTrackID = CurrentPerformanceTrackID AndAlso CurrentPerformanceTrackID > 0 AndAlso Not IsCurrentLoadedVideo() AndAlso AudioReader IsNot Nothing AndAlso IsFillMusicIntroFillEnabled()
            cmdHoldFill.Enabled = canHold AndAlso Not KaraokeBoundaryEndFillStarted AndAlso Not KaraokeBoundaryCompletionRequested
            Dim held As Boolean = IsCurrentFillHeld()
            cmdHoldFill.Text = If(held, "✓ Fill Held", "Hold Fill")
            cmdHoldFill.UseVisualStyleBackColor = False
            ' Worked cases: canHold false gives DimGray with white text; canHold true and not held
            ' gives Goldenrod with black text; canHold true and held gives Firebrick with white
            ' text.
            cmdHoldFill.BackColor = If(Not canHold, Color.DimGray, If(held, Color.Firebrick, Color.Goldenrod))
            cmdHoldFill.ForeColor = If(canHold AndAlso Not held, Color.Black, Color.White)
        End If
    End Sub

    Private Sub HoldFillButtonClicked(sender As Object, e As EventArgs)
        ' A plain click toggles the hold, which the rest of the code treats as a manual override.
        ChangeHoldFill(False)
    End Sub

    Private Sub RestoreHoldFillDetectionClicked(sender As Object, e As EventArgs)
        ' The context-menu entry clears the override so automatic detection decides again.
        ChangeHoldFill(True)
    End Sub

    Private Sub ChangeHoldFill(restore As Boolean)
        ' Both paths are gated by the button's Enabled state. The menu entry therefore does
        ' nothing once the ending has started, even though the Opening handler may have enabled
        ' it.
        If cmdHoldFill IsNot Nothing AndAlso cmdHoldFill.Enabled AndAlso currentAcapella IsNot Nothing Then
            ' The change is made on a copy, so currentAcapella stays unchanged if the save below
            ' throws.
            Dim changed As New AcapellaEnding() With {.Marked = currentAcapella.Marked, .Detected = currentAcapella.Detected, .Overridden = currentAcapella.Overridden}
            If restore Then
                ' After RestoreAutomatic, detection is re-derived by the same rule
                ' PrepareAcapellaEnding uses. Cached "Estimated" timing forces it off; otherwise a
                ' definite Detect result replaces the copied value.
                changed.RestoreAutomatic()
                If HasCachedCurrentTiming() Then
                    If activeTrackTiming.GraphicsStatus = "Estimated" Then
                        changed.Detected = False
                    End If
                Else
                    Dim detected As Boolean? = AcapellaEnding.Detect(SelectedMp3Path)
                    If detected.HasValue Then
                        changed.Detected = detected.Value
                    End If
                End If
            Else
                changed.Toggle()
            End If
            Try
                ' The record is saved before it is swapped into currentAcapella, so memory never
                ' shows a hold that the database did not accept.
                DatabaseHelper.SaveAcapellaEnding(acapellaTrackID, changed)
                currentAcapella = changed
                If HasCachedCurrentTiming() Then
                    ' Bounds is recomputed with the new Marked value, and its second item is the
                    ' end in seconds. For example, an Item2 of 183.5 sets
                    ' CurrentKaraokeAudioEndTime to 3 minutes 3.5 seconds. Without cached timing
                    ' the end time is left as it was.
                    Dim audioBounds As (Double, Double) = activeTrackTiming.Bounds(KaraokeAudioBoundaryThreshold, changed.Marked)
                    CurrentKaraokeAudioEndTime = TimeSpan.FromSeconds(audioBounds.Item2)
                End If
                UpdateHoldFillButton()
                KaraPlayerDiagnosticsHelper.LogEvent("Hold Fill changed. TrackID=" & CStr(acapellaTrackID) & "; Held=" & CStr(changed.Held) & "; Overridden=" & CStr(changed.Overridden))
            Catch ex As Exception
                ' On failure the record and the button keep their previous state; only the error
                ' dialog is shown.
                frmKaraPlayerDialog.ShowError(Me, "Hold Fill", "The track setting could not be saved." & Environment.NewLine & ex.Message, "OK")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Widens the given layout to three columns and places the button at column 2, row 0 in a new
    ''' 155-pixel column, so that cell is expected to be free.
    ''' </summary>
    Private Sub AddHoldFillButton(layout As TableLayoutPanel)
        layout.ColumnCount = 3
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 155.0F))
        Me.cmdHoldFill = New Button() With {.Name = "cmdHoldFill", .Text = "Hold Fill", .Dock = DockStyle.Fill, .Margin = New Padding(14, 0, 0, 0), .Font = New Font("Arial Narrow", 12.0F, FontStyle.Bold)}
        layout.Controls.Add(cmdHoldFill, 2, 0)
        AddHandler cmdHoldFill.Click, AddressOf HoldFillButtonClicked
        Dim holdFillMenu As New ContextMenuStrip(components)
        holdFillMenu.Items.Add("Restore automatic detection", Nothing, AddressOf RestoreHoldFillDetectionClicked)
        ' The menu is re-evaluated each time it opens. "Restore automatic detection" is available
        ' only while the current record is overridden.
        AddHandler holdFillMenu.Opening, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs)
                                             holdFillMenu.Items(0).Enabled = currentAcapella IsNot Nothing AndAlso currentAcapella.Overridden
                                         End Sub
        cmdHoldFill.ContextMenuStrip = holdFillMenu
        UpdateHoldFillButton()
    End Sub

    ''' <summary>
    ''' Adds the checkbox only if it does not already exist, so repeated calls are harmless. The
    ''' target table is reached by going up two parents from the idle-background checkbox; if any
    ''' link is missing or disposed, nothing changes.
    ''' </summary>
    Private Sub EnsureAudienceHideIdleGraphicWhenTextVisibleOption()
        If chkAudienceHideIdleGraphicWhenTextVisible Is Nothing OrElse chkAudienceHideIdleGraphicWhenTextVisible.IsDisposed Then
            If chkAudienceIdleBackgroundImageEnabled IsNot Nothing AndAlso Not chkAudienceIdleBackgroundImageEnabled.IsDisposed Then
                Dim optionLayout As TableLayoutPanel = TryCast(chkAudienceIdleBackgroundImageEnabled.Parent, TableLayoutPanel)
                If optionLayout IsNot Nothing AndAlso Not optionLayout.IsDisposed Then
                    Dim outerLayout As TableLayoutPanel = TryCast(optionLayout.Parent, TableLayoutPanel)
                    If outerLayout IsNot Nothing AndAlso Not outerLayout.IsDisposed Then
                        ' Both controls are captured before any rows move, because their positions
                        ' change once SetRow runs.
                        Dim rowFourControl As Control = outerLayout.GetControlFromPosition(0, 4)
                        Dim rowFiveControl As Control = outerLayout.GetControlFromPosition(0, 5)
                        outerLayout.SuspendLayout()
                        Try
                            outerLayout.RowCount = 8
                            ' Row styles are added only up to eight. Rows 4 to 7 are then set
                            ' explicitly whatever existed before, and rows 0 to 3 keep their
                            ' styles.
                            While outerLayout.RowStyles.Count < 8
                                outerLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                            End While
                            outerLayout.RowStyles(4).SizeType = SizeType.Absolute
                            outerLayout.RowStyles(4).Height = 42.0F
                            outerLayout.RowStyles(5).SizeType = SizeType.Absolute
                            outerLayout.RowStyles(5).Height = 48.0F
                            outerLayout.RowStyles(6).SizeType = SizeType.Absolute
                            outerLayout.RowStyles(6).Height = 34.0F
                            outerLayout.RowStyles(7).SizeType = SizeType.Percent
                            outerLayout.RowStyles(7).Height = 100.0F
                            If rowFiveControl IsNot Nothing Then
                                ' The control in row 5 moves to row 6 before the row 4 control
                                ' moves to row 5, so each target cell is vacant when it is
                                ' assigned. Row 4 is then free for the new checkbox.
                                outerLayout.SetColumn(rowFiveControl, 0)
                                outerLayout.SetRow(rowFiveControl, 6)
                            End If
                            If rowFourControl IsNot Nothing Then
                                outerLayout.SetColumn(rowFourControl, 0)
                                outerLayout.SetRow(rowFourControl, 5)
                            End If
                            Me.chkAudienceHideIdleGraphicWhenTextVisible = New CheckBox() With {.Name = "chkAudienceHideIdleGraphicWhenTextVisible", .Dock = DockStyle.Fill, .Text = "Hide idle graphic when main-screen text is shown", .Checked = False, .Font = New Font("Arial Narrow", 12.0F, FontStyle.Regular), .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0, 6, 0, 6)}
                            AddHandler chkAudienceHideIdleGraphicWhenTextVisible.CheckedChanged, AddressOf chkAudienceHideIdleGraphicWhenTextVisible_CheckedChanged
                            outerLayout.Controls.Add(chkAudienceHideIdleGraphicWhenTextVisible, 0, 4)
                        Finally
                            outerLayout.ResumeLayout(True)
                        End Try
                        ' Styling runs after ResumeLayout so that the new checkbox picks up the
                        ' management theme together with its siblings.
                        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(chkAudienceHideIdleGraphicWhenTextVisible, KaraPlayerThemeArea.Management)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The flag is set before building, so later calls return at once. If an exception occurs
    ''' partway through, the tab is not rebuilt on a later call.
    ''' </summary>
    Private Sub BuildAudienceScreenMessageEditor()
        If Not AudienceMessageEditorBuilt Then
            AudienceMessageEditorBuilt = True
            tabAudience.SuspendLayout()
            ' Replaces the tab's existing content and clears the stored scaling baselines that
            ' referred to the old controls.
            tabAudience.Controls.Clear()
            ClearAudienceScreenTabScalingBaselines()
            tabAudience.Padding = New Padding(10)

            Dim mainLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(0), .Margin = New Padding(0)}
            ' The top row holds the message list and editor at a fixed 365 pixels; the settings
            ' panels below take the remaining height.
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 365.0F))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

            Dim messageLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(0), .Margin = New Padding(0)}
            messageLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38.0F))
            messageLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62.0F))
            messageLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

            Dim savedGroup As New GroupBox() With {.Text = "Saved Audience-Screen Messages", .Dock = DockStyle.Fill, .Padding = New Padding(10), .Margin = New Padding(0, 0, 8, 8)}
            lstAudienceMessages = New ListBox() With {.Dock = DockStyle.Fill, .Font = New Font("Arial Narrow", 14.0F, FontStyle.Regular), .IntegralHeight = False}
            AddHandler lstAudienceMessages.SelectedIndexChanged, AddressOf lstAudienceMessages_SelectedIndexChanged
            savedGroup.Controls.Add(lstAudienceMessages)

            Dim editorGroup As New GroupBox() With {.Text = "Current Live Message / Message Editor", .Dock = DockStyle.Fill, .Padding = New Padding(6), .Margin = New Padding(8, 0, 0, 8)}
            Dim editorLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(0), .Margin = New Padding(0)}
            editorLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 120.0F))
            editorLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
            editorLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            editorLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))

            lblCurrentAudienceMessageStatus = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .AutoEllipsis = True, .BorderStyle = BorderStyle.FixedSingle, .TextAlign = ContentAlignment.TopLeft, .Font = New Font("Arial Narrow", 13.0F, FontStyle.Bold), .Padding = New Padding(6, 2, 6, 2), .Margin = New Padding(0, 0, 0, 3)}
            Dim editorHintLabel As New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .AutoEllipsis = True, .Text = "Editor: Click a saved message to make it live; edit controls maintain the saved list.", .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial Narrow", 11.5F, FontStyle.Regular), .Padding = New Padding(0, 0, 0, 0), .Margin = New Padding(0)}

            ' MaxLength caps a typed message at 90 characters.
            Me.txtAudienceMessageEditor = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .MaxLength = 90, .ScrollBars = ScrollBars.None, .Font = New Font("Arial Narrow", 15.0F, FontStyle.Regular), .Margin = New Padding(0, 2, 0, 4)}
            AddHandler txtAudienceMessageEditor.TextChanged, AddressOf txtAudienceMessageEditor_TextChanged

            Dim buttonPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .AutoScroll = False, .Padding = New Padding(0, 2, 0, 0), .Margin = New Padding(0)}
            Me.cmdSaveNewAudienceMessage = New Button() With {.Text = "Save as New"}
            Me.cmdUpdateAudienceMessage = New Button() With {.Text = "Update Selected"}
            Me.cmdDeleteAudienceMessage = New Button() With {.Text = "Delete Selected"}
            Me.cmdClearAudienceMessageEditor = New Button() With {.Text = "Clear Editor"}
            PrepareAudienceMessageEditorButton(cmdSaveNewAudienceMessage)
            PrepareAudienceMessageEditorButton(cmdUpdateAudienceMessage)
            PrepareAudienceMessageEditorButton(cmdDeleteAudienceMessage)
            PrepareAudienceMessageEditorButton(cmdClearAudienceMessageEditor)
            AddHandler cmdSaveNewAudienceMessage.Click, AddressOf cmdSaveNewAudienceMessage_Click
            AddHandler cmdUpdateAudienceMessage.Click, AddressOf cmdUpdateAudienceMessage_Click
            AddHandler cmdDeleteAudienceMessage.Click, AddressOf cmdDeleteAudienceMessage_Click
            AddHandler cmdClearAudienceMessageEditor.Click, AddressOf cmdClearAudienceMessageEditor_Click
            buttonPanel.Controls.Add(cmdSaveNewAudienceMessage)
            buttonPanel.Controls.Add(cmdUpdateAudienceMessage)
            buttonPanel.Controls.Add(cmdDeleteAudienceMessage)
            buttonPanel.Controls.Add(cmdClearAudienceMessageEditor)

            editorLayout.Controls.Add(lblCurrentAudienceMessageStatus, 0, 0)
            editorLayout.Controls.Add(editorHintLabel, 0, 1)
            editorLayout.Controls.Add(txtAudienceMessageEditor, 0, 2)
            editorLayout.Controls.Add(buttonPanel, 0, 3)
            editorGroup.Controls.Add(editorLayout)
            messageLayout.Controls.Add(savedGroup, 0, 0)
            messageLayout.Controls.Add(editorGroup, 1, 0)

            Dim settingsLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Padding = New Padding(0), .Margin = New Padding(0)}
            settingsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44.0F))
            settingsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 24.0F))
            settingsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32.0F))
            settingsLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            settingsLayout.Controls.Add(BuildAudienceScreenMainSettingsPanel(), 0, 0)
            settingsLayout.Controls.Add(BuildAudienceQrCodeSettingsPanel(), 1, 0)
            settingsLayout.Controls.Add(BuildAudienceTickerSettingsPanel(), 2, 0)

            mainLayout.Controls.Add(messageLayout, 0, 0)
            mainLayout.Controls.Add(settingsLayout, 0, 1)
            tabAudience.Controls.Add(mainLayout)
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabAudience, KaraPlayerThemeArea.Management)
            ' Removing the handler before adding it keeps a single SizeChanged subscription.
            RemoveHandler tabAudience.SizeChanged, AddressOf tabAudience_SizeChanged
            AddHandler tabAudience.SizeChanged, AddressOf tabAudience_SizeChanged
            tabAudience.ResumeLayout(True)

            ' These calls run after the controls are attached and layout has resumed, so the
            ' settings, list and editor state are loaded into live controls.
            LoadAudienceTickerSettings()
            ApplyAudienceTickerSettingsToAudienceDisplay()
            RefreshAudienceMessageList(0)
            UpdateAudienceMessageEditorState()
            ApplyAudienceScreenTabScaling()
            ' Scaling is applied again after pending layout work has been processed. BeginInvoke
            ' needs a window handle, so this is skipped until one exists.
            If IsHandleCreated Then
                BeginInvoke(New MethodInvoker(Sub() ApplyAudienceScreenTabScaling()))
            End If
        End If
    End Sub
End Class

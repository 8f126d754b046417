' Builds the song half of the singer repertoire screen and carries out what a presenter can do
' with one highlighted karaoke version for the selected singer. The panel builder creates the
' form-level grid, filter box, buttons and labels and wires their events. Every action then reads
' the singer from GetSelectedRepertoireManagementSinger and the track from the grid's selected
' row. Button enablement is recomputed from those two selections and CurrentShowID, once after the
' panel is built and again on every grid selection change. Queueing, editing details and removing
' a version each re-check the selections, call DatabaseHelper and then update the status label and
' reload data; an exception raised inside those steps is shown in an error dialog rather than
' passed to the caller.
Partial Public Class frmPresenter
    Inherits Form


    ''' <summary>
    ''' Assigns the shared fields (selected-singer label, filter box, grid, five buttons, count and
    ''' status labels) that the other methods here read. It must therefore run before any handler or
    ''' helper expects those controls, although each helper guards with IsNot Nothing checks.
    ''' </summary>
    Private Function BuildRepertoireManagementSongsPanel() As Control
        Dim SongsGroupBox As New GroupBox With {
        .Text = "Singer Repertoire",
        .Dock = DockStyle.Fill,
        .Padding = New Padding(10),
        .Margin = New Padding(6, 0, 0, 0)
    }

        ' The seven rows have fixed heights except row 3, whose 100 percent share gives the grid
        ' all the height left over by the other rows.
        Dim Workspace As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 1,
        .RowCount = 7,
        .Padding = New Padding(0),
        .Margin = New Padding(0)
    }
        Workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 48)) ' 0: Selected singer
        Workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 52)) ' 1: Repertoire updates label (hidden, height 0 set below)
        Workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 42)) ' 2: Song filter row
        Workspace.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) ' 3: Song grid
        Workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 58)) ' 4: Button row
        Workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 34)) ' 5: Song count
        Workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 34)) ' 6: Status

        ' Goes into row 0; nothing is ever added to row 1, so setting that row's height to zero
        ' below leaves no gap.
        lblRepertoireManagementSelectedSinger = New Label With {
        .Dock = DockStyle.Fill,
        .AutoSize = False,
        .Text = "Select a singer to view repertoire.",
        .TextAlign = ContentAlignment.MiddleLeft,
        .Font = New Font("Arial Narrow", 15, FontStyle.Bold)
    }
        ' Repertoire Updates label removed from workflow — hide it.
        Workspace.RowStyles(1).Height = 0

        ' The prompt gets a fixed 135 px column, and the text box stretches across the rest of the
        ' row.
        Dim FilterLayout As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 2,
        .RowCount = 1,
        .Padding = New Padding(0, 4, 0, 4),
        .Margin = New Padding(0)
    }
        FilterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        FilterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim lblSongFilter As New Label With {
        .Dock = DockStyle.Fill,
        .AutoSize = False,
        .Text = "Filter repertoire:",
        .TextAlign = ContentAlignment.MiddleLeft,
        .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
    }
        ' Created disabled, so it cannot be typed into until something enables it.
        txtRepertoireManagementSongFilter = New TextBox With {
        .Dock = DockStyle.Fill,
        .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
        .Margin = New Padding(0, 0, 0, 0),
        .Enabled = False
    }
        AddHandler txtRepertoireManagementSongFilter.TextChanged, AddressOf txtRepertoireManagementSongFilter_TextChanged
        FilterLayout.Controls.Add(lblSongFilter, 0, 0)
        FilterLayout.Controls.Add(txtRepertoireManagementSongFilter, 1, 0)

        ' Read-only grid with a single full-row selection, so SelectedRows(0) is always the one
        ' highlighted track. AutoGenerateColumns is False, so the columns shown are only those set
        ' up by ConfigureRepertoireManagementSongsGrid.
        grdRepertoireManagementSongs = New DataGridView With {
        .Dock = DockStyle.Fill,
        .ReadOnly = True,
        .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False,
        .AllowUserToResizeRows = False,
        .MultiSelect = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .RowHeadersVisible = False,
        .AutoGenerateColumns = False,
        .BackgroundColor = Color.White,
        .RowTemplate = New DataGridViewRow With {.Height = 30}
    }
        ' Columns are configured before the event handlers are attached.
        ConfigureRepertoireManagementSongsGrid()
        AddHandler grdRepertoireManagementSongs.SelectionChanged, AddressOf grdRepertoireManagementSongs_SelectionChanged
        AddHandler grdRepertoireManagementSongs.ColumnHeaderMouseClick, AddressOf grdRepertoireManagementSongs_ColumnHeaderMouseClick
        ' Double-clicking a row runs the same queueing path as the Add to Queue button.
        AddHandler grdRepertoireManagementSongs.CellDoubleClick, AddressOf grdRepertoireManagementSongs_CellDoubleClick

        ' With wrapping off and AutoScroll on, the buttons stay on one line and the row scrolls
        ' sideways when it is narrow. Their total width is 140+145+145+120+90 = 640 px plus 5 × 10
        ' px right margins, 690 px in all.
        Dim SongActionsPanel As New FlowLayoutPanel With {
        .Dock = DockStyle.Fill,
        .FlowDirection = FlowDirection.LeftToRight,
        .WrapContents = False,
        .AutoScroll = True,
        .Padding = New Padding(0, 7, 0, 0),
        .Margin = New Padding(0)
    }
        cmdRepertoireManagementAddToQueue = New Button With {.Text = "Add to Queue"}
        cmdRepertoireManagementEditPreference = New Button With {.Text = "Edit Details"}
        cmdRepertoireManagementRemove = New Button With {.Text = "Remove Version"}
        cmdRepertoireManagementViewHistory = New Button With {.Text = "View History"}
        cmdRepertoireManagementRefresh = New Button With {.Text = "Refresh"}
        ' Each call also disables its button, so all five start off until
        ' UpdateRepertoireManagementActionButtonStates enables them.
        PrepareRepertoireManagementActionButton(cmdRepertoireManagementAddToQueue, 140)
        PrepareRepertoireManagementActionButton(cmdRepertoireManagementEditPreference, 145)
        PrepareRepertoireManagementActionButton(cmdRepertoireManagementRemove, 145)
        PrepareRepertoireManagementActionButton(cmdRepertoireManagementViewHistory, 120)
        PrepareRepertoireManagementActionButton(cmdRepertoireManagementRefresh, 90)
        AddHandler cmdRepertoireManagementAddToQueue.Click, AddressOf cmdRepertoireManagementAddToQueue_Click
        AddHandler cmdRepertoireManagementEditPreference.Click, AddressOf cmdRepertoireManagementEditPreference_Click
        AddHandler cmdRepertoireManagementRemove.Click, AddressOf cmdRepertoireManagementRemove_Click
        AddHandler cmdRepertoireManagementViewHistory.Click, AddressOf cmdRepertoireManagementViewHistory_Click
        AddHandler cmdRepertoireManagementRefresh.Click, AddressOf cmdRepertoireManagementRefresh_Click
        ' The order of adding sets the left-to-right order of the buttons.
        SongActionsPanel.Controls.Add(cmdRepertoireManagementAddToQueue)
        SongActionsPanel.Controls.Add(cmdRepertoireManagementEditPreference)
        SongActionsPanel.Controls.Add(cmdRepertoireManagementRemove)
        SongActionsPanel.Controls.Add(cmdRepertoireManagementViewHistory)
        SongActionsPanel.Controls.Add(cmdRepertoireManagementRefresh)

        lblRepertoireManagementSongCount = New Label With {
        .Dock = DockStyle.Fill,
        .AutoSize = False,
        .Text = "0 songs",
        .TextAlign = ContentAlignment.MiddleLeft
    }

        lblRepertoireManagementStatus = New Label With {
        .Dock = DockStyle.Fill,
        .AutoSize = False,
        .Text = "",
        .TextAlign = ContentAlignment.MiddleLeft
    }

        ' Row 1 is left empty on purpose, matching its zero height.
        Workspace.Controls.Add(lblRepertoireManagementSelectedSinger, 0, 0)
        Workspace.Controls.Add(FilterLayout, 0, 2)
        Workspace.Controls.Add(grdRepertoireManagementSongs, 0, 3)
        Workspace.Controls.Add(SongActionsPanel, 0, 4)
        Workspace.Controls.Add(lblRepertoireManagementSongCount, 0, 5)
        Workspace.Controls.Add(lblRepertoireManagementStatus, 0, 6)
        SongsGroupBox.Controls.Add(Workspace)
        ' Runs once now that all the buttons exist, so their starting state already matches
        ' whatever singer and track are selected.
        UpdateRepertoireManagementActionButtonStates()
        Return SongsGroupBox
    End Function


    ''' <summary>
    ''' Shared styling for the action buttons: 42 px high with a fixed width and a 10 px right gap.
    ''' It disables every button it prepares.
    ''' </summary>
    Private Sub PrepareRepertoireManagementActionButton(ButtonControl As Button, ButtonWidth As Integer)
        ButtonControl.Width = ButtonWidth
        ButtonControl.Height = 42
        ButtonControl.Margin = New Padding(0, 0, 10, 0)
        ButtonControl.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.AutoSize = False
        ButtonControl.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns Nothing when the grid has not been built, when no row is selected, or when the row's
    ''' bound item is not a track summary (TryCast gives Nothing instead of throwing).
    ''' </summary>
    Private Function GetSelectedRepertoireManagementTrack() As DatabaseHelper.SingerRepertoireTrackSummary
        If grdRepertoireManagementSongs Is Nothing OrElse grdRepertoireManagementSongs.SelectedRows.Count = 0 Then
            Return Nothing
        End If
        Return TryCast(grdRepertoireManagementSongs.SelectedRows(0).DataBoundItem, DatabaseHelper.SingerRepertoireTrackSummary)
    End Function

    ''' <summary>
    ''' Rules kept: Add to Queue needs a singer, a track and CurrentShowID &gt; 0. Edit, Remove and
    ''' View History need a singer and a track. Refresh needs only a singer. Example: singer
    ''' selected, no row highlighted, show 5 active gives only Refresh enabled. The null checks let
    ''' this run before or during panel construction.
    ''' </summary>
    Private Sub UpdateRepertoireManagementActionButtonStates()
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        Dim SelectedTrack As DatabaseHelper.SingerRepertoireTrackSummary = GetSelectedRepertoireManagementTrack()
        Dim HasSelectedSinger As Boolean = SelectedSinger IsNot Nothing
        Dim HasSelectedTrack As Boolean = SelectedTrack IsNot Nothing

        If cmdRepertoireManagementAddToQueue IsNot Nothing Then
            cmdRepertoireManagementAddToQueue.Enabled = HasSelectedSinger AndAlso HasSelectedTrack AndAlso CurrentShowID > 0
        End If

        If cmdRepertoireManagementEditPreference IsNot Nothing Then
            cmdRepertoireManagementEditPreference.Enabled = HasSelectedSinger AndAlso HasSelectedTrack
        End If

        If cmdRepertoireManagementRemove IsNot Nothing Then
            cmdRepertoireManagementRemove.Enabled = HasSelectedSinger AndAlso HasSelectedTrack
        End If

        If cmdRepertoireManagementViewHistory IsNot Nothing Then
            cmdRepertoireManagementViewHistory.Enabled = HasSelectedSinger AndAlso HasSelectedTrack
        End If

        If cmdRepertoireManagementRefresh IsNot Nothing Then
            cmdRepertoireManagementRefresh.Enabled = HasSelectedSinger
        End If
    End Sub


    Private Sub cmdRepertoireManagementRemove_Click(sender As Object, e As EventArgs)
        RemoveSelectedRepertoireSongVersion()
    End Sub

    ''' <summary>
    ''' Checks the singer and track again at click time instead of relying on button enablement,
    ''' then asks for confirmation before any database change.
    ''' </summary>
    Private Sub RemoveSelectedRepertoireSongVersion()
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        If SelectedSinger Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected", "Select a singer before removing a repertoire song.", "OK")
            Return
        End If

        Dim SelectedTrack As DatabaseHelper.SingerRepertoireTrackSummary = GetSelectedRepertoireManagementTrack()
        If SelectedTrack Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Song Selected", "Select the song version to remove from the singer's repertoire.", "OK")
            Return
        End If

        ' Choosing "Keep Version" returns at once, so nothing is deleted and the status label is
        ' left as it was.
        If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Remove from Repertoire", "Remove this highlighted karaoke version from this singer's repertoire?" & Environment.NewLine & Environment.NewLine & "Singer: " & SelectedSinger.SingerNameForPresenter & Environment.NewLine & "Song: " & SelectedTrack.Title & Environment.NewLine & "Artist: " & SelectedTrack.Artist & Environment.NewLine & "Disc: " & SelectedTrack.DiscCode & Environment.NewLine & Environment.NewLine & "This deletes this singer's stored performance history for this exact version only." & Environment.NewLine & "Other versions of the same song will remain in the repertoire." & Environment.NewLine & Environment.NewLine & "This cannot be undone.", "Remove Version", "Keep Version", KaraPlayerDialogIcon.Question) Then
            Return
        End If

        Try
            ' Deletes by singer ID and track ID together, so only this exact version for this
            ' singer is affected. The returned row count is reported in the information dialog
            ' below.
            Dim DeletedPlayHistoryRows As Integer = DatabaseHelper.RemoveSingerRepertoireTrackVersion(SelectedSinger.SingerID, SelectedTrack.TrackID)
            If lblRepertoireManagementStatus IsNot Nothing Then
                lblRepertoireManagementStatus.Text = "Removed from repertoire: " & SelectedSinger.SingerNameForPresenter & " — " & SelectedTrack.Title & " [" & SelectedTrack.DiscCode & "]"
            End If

            ' Reloads via the singer list, passing the singer ID, after the status text is set and
            ' before the success dialog is shown.
            RefreshRepertoireManagementSingerList(SelectedSinger.SingerID)
            frmKaraPlayerDialog.ShowInformation(Me, "Removed from Repertoire", "Removed this karaoke version from the singer's repertoire." & Environment.NewLine & Environment.NewLine & "Singer: " & SelectedSinger.SingerNameForPresenter & Environment.NewLine & "Song: " & SelectedTrack.Title & Environment.NewLine & "Artist: " & SelectedTrack.Artist & Environment.NewLine & "Disc: " & SelectedTrack.DiscCode & Environment.NewLine & Environment.NewLine & "Performance history rows deleted: " & DeletedPlayHistoryRows.ToString(), "OK")
        Catch UpdateRepertoireManagementRepertoireException As Exception
            frmKaraPlayerDialog.ShowError(Me, "Remove from Repertoire Error", "The selected song version could not be removed from the singer's repertoire." & Environment.NewLine & Environment.NewLine & UpdateRepertoireManagementRepertoireException.Message, "OK")
        End Try
    End Sub

    Private Sub grdRepertoireManagementSongs_SelectionChanged(sender As Object, e As EventArgs)
        UpdateRepertoireManagementActionButtonStates()
    End Sub

    Private Sub grdRepertoireManagementSongs_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 for a header double-click, which is ignored. A data row goes through
        ' every check in AddSelectedRepertoireSongToQueue whatever the button state is.
        If e.RowIndex >= 0 Then AddSelectedRepertoireSongToQueue()
    End Sub

    Private Sub cmdRepertoireManagementAddToQueue_Click(sender As Object, e As EventArgs)
        AddSelectedRepertoireSongToQueue()
    End Sub

    Private Sub cmdRepertoireManagementViewHistory_Click(sender As Object, e As EventArgs)
        ShowSelectedRepertoireSongHistory()
    End Sub

    Private Sub cmdRepertoireManagementRefresh_Click(sender As Object, e As EventArgs)
        ' With no singer selected, the song list is cleared instead of reloaded.
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        If SelectedSinger Is Nothing Then
            ClearRepertoireManagementSongs()
            Return
        End If
        RefreshRepertoireManagementSingerList(SelectedSinger.SingerID)
    End Sub

    ''' <summary>
    ''' Checks in order: active show, then singer, then track; the first one missing shows its own
    ''' warning and stops.
    ''' </summary>
    Private Sub AddSelectedRepertoireSongToQueue()
        If CurrentShowID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Active Show", "Start or resume a show before adding songs to the queue.", "OK")
            Return
        End If

        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        If SelectedSinger Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected", "Select a singer before adding a repertoire song to the queue.", "OK")
            Return
        End If

        Dim SelectedTrack As DatabaseHelper.SingerRepertoireTrackSummary = GetSelectedRepertoireManagementTrack()
        If SelectedTrack Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Song Selected", "Select a song from the singer's repertoire before adding it to the queue.", "OK")
            Return
        End If

        Try
            Dim TrackIDToAdd As Integer = SelectedTrack.TrackID
            ' Starts from the key and tempo last used for this track, then lets a stored singer
            ' preference override both. Example: last key -2 and tempo 0, preference found with
            ' key +1 and tempo 5, queues at +1 / +5; with no preference it queues at -2 / 0.
            Dim PreferredKeyChange As Integer = SelectedTrack.LastKeyChange
            Dim PreferredTempoChange As Integer = SelectedTrack.LastTempoChange
            Dim SingerSongPreference As DatabaseHelper.SingerSongPreferenceSummary = DatabaseHelper.GetSingerSongPreference(SelectedSinger.SingerID, SelectedTrack.TrackID)
            If SingerSongPreference IsNot Nothing AndAlso SingerSongPreference.PreferenceFound Then
                PreferredKeyChange = SingerSongPreference.PreferredKeyChange
                PreferredTempoChange = SingerSongPreference.PreferredTempoChange
            End If

            ' Returns the new performance's ID, which is handed straight to RefreshSingerQueue.
            Dim NewPerformanceId As Integer = DatabaseHelper.AddExistingSingerToQueue(CurrentShowID, CurrentVenueID, TrackIDToAdd, SelectedSinger.SingerID, PreferredKeyChange, PreferredTempoChange, False)
            RefreshSingerQueue(NewPerformanceId, "", 0)
            If lblRepertoireManagementStatus IsNot Nothing Then
                lblRepertoireManagementStatus.Text = "Added to queue: " & SelectedSinger.SingerNameForPresenter & " — " & SelectedTrack.Title & " [" & SelectedTrack.MediaTypeForPresenter & "]"
            End If
            ' The audio line in the dialog is built from the same key and tempo values that were
            ' queued, not from the track's last-used values.
            ShowRepertoireSongAddedToQueueDialog(SelectedSinger.SingerNameForPresenter, SelectedTrack.Title, SelectedTrack.Artist, SelectedTrack.MediaTypeForPresenter, SelectedTrack.DiscCode, FormatRepertoireManagementAudioText(PreferredKeyChange, PreferredTempoChange))
        Catch UpdateRepertoireManagementQueueException As Exception
            frmKaraPlayerDialog.ShowError(Me, "Add to Queue Error", "The repertoire song could not be added to the queue." & Environment.NewLine & Environment.NewLine & UpdateRepertoireManagementQueueException.Message, "OK")
        End Try
    End Sub

    Private Sub cmdRepertoireManagementEditPreference_Click(sender As Object, e As EventArgs)
        EditSelectedRepertoireSongPreference()
    End Sub

    ''' <summary>
    ''' Opens a modal dialog that edits the singer's stored key, tempo and notes for this track and
    ''' saves them only when the user confirms.
    ''' </summary>
    Private Sub EditSelectedRepertoireSongPreference()
        Dim SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary = GetSelectedRepertoireManagementSinger()
        If SelectedSinger Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected", "Select a singer before editing song details.", "OK")
            Return
        End If

        Dim SelectedTrack As DatabaseHelper.SingerRepertoireTrackSummary = GetSelectedRepertoireManagementTrack()
        If SelectedTrack Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Song Selected", "Select a song before editing song details.", "OK")
            Return
        End If

        Try
            ' Starting values follow the same order as queueing: last-used key and tempo, replaced
            ' by the stored preference when one is found. Notes stay empty unless a preference
            ' exists.
            Dim ExistingPreference As DatabaseHelper.SingerSongPreferenceSummary = DatabaseHelper.GetSingerSongPreference(SelectedSinger.SingerID, SelectedTrack.TrackID)
            Dim EditKeyChange As Integer = SelectedTrack.LastKeyChange
            Dim EditTempoChange As Integer = SelectedTrack.LastTempoChange
            Dim EditNotes As String = ""

            If ExistingPreference IsNot Nothing AndAlso ExistingPreference.PreferenceFound Then
                EditKeyChange = ExistingPreference.PreferredKeyChange
                EditTempoChange = ExistingPreference.PreferredTempoChange
                EditNotes = ExistingPreference.Notes
            End If

            ' Using disposes the dialog and its child controls when the block ends, including
            ' through the early Return when the user cancels.
            Using EditPreferenceForm As New Form()
                EditPreferenceForm.Text = "Edit Song Details"
                EditPreferenceForm.StartPosition = FormStartPosition.CenterParent
                EditPreferenceForm.FormBorderStyle = FormBorderStyle.FixedDialog
                EditPreferenceForm.MinimizeBox = False
                EditPreferenceForm.MaximizeBox = False
                EditPreferenceForm.ShowInTaskbar = False
                EditPreferenceForm.ClientSize = New Size(620, 470)

                Dim EditLayout As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 8,
                .Padding = New Padding(18),
                .Margin = New Padding(0)
            }
                EditLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
                EditLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                EditLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
                EditLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
                EditLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
                EditLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
                EditLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
                EditLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 105))
                EditLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
                EditLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))

                Dim SingerNameLabel As New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = SelectedSinger.SingerNameForPresenter,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Arial Narrow", 13, FontStyle.Bold)
            }
                Dim SongTitleLabel As New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = SelectedTrack.Title,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Arial Narrow", 13, FontStyle.Bold)
            }
                Dim ArtistDiscLabel As New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = SelectedTrack.Artist & "  [" & SelectedTrack.DiscCode & "]",
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Arial Narrow", 13, FontStyle.Regular)
            }
                ' Object initializers assign in the order written, so Minimum and Maximum are set
                ' before Value. The stored key is clamped into that range because NumericUpDown
                ' rejects an out-of-range Value with an exception. Example: a stored key below
                ' MinimumKeyChange opens as MinimumKeyChange.
                Dim KeyChangeNumeric As New NumericUpDown With {
                .Dock = DockStyle.Left,
                .Width = 95,
                .Minimum = MinimumKeyChange,
                .Maximum = MaximumKeyChange,
                .Value = Math.Max(MinimumKeyChange, Math.Min(MaximumKeyChange, EditKeyChange)),
                .Font = New Font("Arial Narrow", 13, FontStyle.Regular)
            }
                ' Clamped the same way as the key. Increment changes only how far the arrows step;
                ' it does not restrict which values can be typed in.
                Dim TempoChangeNumeric As New NumericUpDown With {
                .Dock = DockStyle.Left,
                .Width = 95,
                .Minimum = MinimumTempoChange,
                .Maximum = MaximumTempoChange,
                .Increment = TempoChangeStep,
                .Value = Math.Max(MinimumTempoChange, Math.Min(MaximumTempoChange, EditTempoChange)),
                .Font = New Font("Arial Narrow", 13, FontStyle.Regular)
            }
                Dim NotesTextBox As New TextBox With {
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ScrollBars = ScrollBars.Vertical,
                .Text = EditNotes,
                .Font = New Font("Arial Narrow", 12, FontStyle.Regular)
            }
                Dim PreferenceInfoLabel As New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = "These details store the usual audio settings and notes for this singer/song. The presenter still chooses which karaoke version to queue.",
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Arial Narrow", 11.5F, FontStyle.Italic)
            }
                ' Right-to-left flow puts the first control added, Save, at the far right with
                ' Cancel to its left.
                Dim PreferenceButtonsPanel As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .AutoScroll = False,
                .Padding = New Padding(0, 8, 0, 0),
                .Margin = New Padding(0)
            }
                ' Clicking a button whose DialogResult is set closes the modal dialog with that
                ' result; ShowDialog below checks for OK.
                Dim SavePreferenceButton As New Button With {
                .Text = "Save Details",
                .Width = 160,
                .Height = 42,
                .DialogResult = DialogResult.OK,
                .Margin = New Padding(8, 0, 0, 0)
            }
                Dim CancelPreferenceButton As New Button With {
                .Text = "Cancel",
                .Width = 110,
                .Height = 42,
                .DialogResult = DialogResult.Cancel,
                .Margin = New Padding(8, 0, 0, 0)
            }
                PreferenceButtonsPanel.Controls.Add(SavePreferenceButton)
                PreferenceButtonsPanel.Controls.Add(CancelPreferenceButton)
                ' Enter activates Save and Escape activates Cancel. The notes box keeps
                ' AcceptsReturn at its default of False, so Enter there also triggers Save.
                EditPreferenceForm.AcceptButton = SavePreferenceButton
                EditPreferenceForm.CancelButton = CancelPreferenceButton

                ' Prompts fill column 0 of rows 0 to 5 and their values fill column 1. Rows 6 and
                ' 7 span both columns for the explanation text and the buttons.
                AddRepertoireManagementPreferenceLabel(EditLayout, "Singer:", 0)
                EditLayout.Controls.Add(SingerNameLabel, 1, 0)
                AddRepertoireManagementPreferenceLabel(EditLayout, "Song:", 1)
                EditLayout.Controls.Add(SongTitleLabel, 1, 1)
                AddRepertoireManagementPreferenceLabel(EditLayout, "Artist / Disc:", 2)
                EditLayout.Controls.Add(ArtistDiscLabel, 1, 2)
                AddRepertoireManagementPreferenceLabel(EditLayout, "Key setting:", 3)
                EditLayout.Controls.Add(KeyChangeNumeric, 1, 3)
                AddRepertoireManagementPreferenceLabel(EditLayout, "Tempo setting:", 4)
                EditLayout.Controls.Add(TempoChangeNumeric, 1, 4)
                AddRepertoireManagementPreferenceLabel(EditLayout, "Notes:", 5)
                EditLayout.Controls.Add(NotesTextBox, 1, 5)
                EditLayout.Controls.Add(PreferenceInfoLabel, 0, 6)
                EditLayout.SetColumnSpan(PreferenceInfoLabel, 2)
                EditLayout.Controls.Add(PreferenceButtonsPanel, 0, 7)
                EditLayout.SetColumnSpan(PreferenceButtonsPanel, 2)
                EditPreferenceForm.Controls.Add(EditLayout)

                ' Any result other than OK, including closing the window, returns without saving,
                ' refreshing or changing the status label.
                If EditPreferenceForm.ShowDialog(Me) <> DialogResult.OK Then Return
                ' DecimalPlaces stays at its default of 0, so both values are whole numbers and
                ' Convert.ToInt32 does not change them.
                DatabaseHelper.SaveSingerSongPreference(SelectedSinger.SingerID, SelectedTrack.TrackID, Convert.ToInt32(KeyChangeNumeric.Value), Convert.ToInt32(TempoChangeNumeric.Value), NotesTextBox.Text)
            End Using

            If lblRepertoireManagementStatus IsNot Nothing Then
                lblRepertoireManagementStatus.Text = "Details saved for " & SelectedSinger.SingerNameForPresenter & " — " & SelectedTrack.Title
            End If
            ' Reloads only this singer's songs rather than the singer list, so the grid picks up
            ' the saved values.
            RefreshRepertoireManagementSongs(SelectedSinger.SingerID)
        Catch UpdateRepertoireManagementPreferenceException As Exception
            frmKaraPlayerDialog.ShowError(Me, "Edit Details Error", "The song details could not be saved." & Environment.NewLine & Environment.NewLine & UpdateRepertoireManagementPreferenceException.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a bold, right-padded prompt label to column 0 of the given row of the dialog's layout.
    ''' </summary>
    Private Sub AddRepertoireManagementPreferenceLabel(HostLayout As TableLayoutPanel, LabelText As String, RowNumber As Integer)
        Dim PromptLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = LabelText,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(0, 0, 8, 0),
            .Font = New Font("Arial Narrow", 12.5F, FontStyle.Bold)
        }
        HostLayout.Controls.Add(PromptLabel, 0, RowNumber)
    End Sub

    ''' <summary>
    ''' Builds the short audio summary shown after queueing. Zero values are left out, and positive
    ''' values get an explicit "+" while negatives keep their own minus sign. Examples: (2, -10)
    ''' gives "Key +2, Tempo -10%"; (0, 5) gives "Tempo +5%"; (0, 0) gives "Normal".
    ''' </summary>
    Private Function FormatRepertoireManagementAudioText(KeyChange As Integer, TempoChange As Integer) As String
        Dim AudioParts As New List(Of String)
        If KeyChange <> 0 Then
            AudioParts.Add("Key " & If(KeyChange > 0, "+" & KeyChange.ToString(), KeyChange.ToString()))
        End If
        If TempoChange <> 0 Then
            AudioParts.Add("Tempo " & If(TempoChange > 0, "+" & TempoChange.ToString(), TempoChange.ToString()) & "%")
        End If

        If AudioParts.Count = 0 Then Return "Normal"
        Return String.Join(", ", AudioParts)
    End Function

End Class

' Builds the Fill Music tab and handles its saved fill playlists: a name prompt built at runtime,
' create, rename and delete against DatabaseHelper, and thin event handlers that pass button
' clicks, filter typing and grid selection on to the queue-editing routines. Create, rename and
' delete each update CurrentFillMusicPlaylistID and CurrentFillMusicPlaylistName when the live
' queue is affected, call PersistCurrentFillMusicQueue, and then refresh the saved-playlist list
' before the live queue view. BuildFillMusicTab runs once, adds the tab next to tabSettings,
' builds the folder panel and playlist editor, wires events, then loads data and scales. Typing in
' the folder-track filter restarts a debounce timer, and the folder list is refreshed from its
' Tick.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports NAudio.Utils
Imports NAudio.Wave

Partial Public Class frmPresenter
    Inherits Form


    ''' <summary>
    ''' WithEvents lets the Handles clause on tmrFillMusicFolderTrackSearchDebounce_Tick attach to
    ''' whatever timer is assigned here. While this field is Nothing, the folder filter refreshes on
    ''' every keystroke instead of waiting.
    ''' </summary>
    Private WithEvents tmrFillMusicFolderTrackSearchDebounce As System.Windows.Forms.Timer

    ''' <summary>
    ''' Builds a modal dialog in code and returns the trimmed text when the user accepts it. It
    ''' returns "" when the dialog is closed any other way. With ShowSavedPlaylists set, a grid of
    ''' stored playlists is added: picking a row copies its name into the box, and double-clicking a
    ''' row accepts it. A blank accepted entry also comes back as "", so callers treat any
    ''' whitespace result as a cancel.
    ''' </summary>
    Private Function AskForFillMusicPlaylistName(
        ByVal DialogTitle As String,
        ByVal PromptText As String,
        ByVal InitialValue As String,
        Optional ByVal ShowSavedPlaylists As Boolean = False) As String

        Using AskForm As New Form

            AskForm.Text = DialogTitle
            AskForm.StartPosition = FormStartPosition.CenterParent
            AskForm.FormBorderStyle = FormBorderStyle.FixedDialog
            AskForm.MinimizeBox = False
            AskForm.MaximizeBox = False
            AskForm.ShowInTaskbar = False

            ' The saved-playlist mode needs the taller client area because the grid row takes all
            ' the height left over from the fixed rows.
            If ShowSavedPlaylists Then
                AskForm.ClientSize = New Drawing.Size(720, 430)
            Else
                AskForm.ClientSize = New Drawing.Size(620, 190)
            End If

            Dim MainTable As New TableLayoutPanel

            MainTable.Dock = DockStyle.Fill
            MainTable.ColumnCount = 1
            MainTable.Padding = New Padding(16)
            MainTable.Margin = New Padding(0)

            ' Fixed heights are 54 for the prompt, 46 for the text box and 58 for the buttons,
            ' which is 158. With 16 padding on each side, the plain dialog uses 158 + 32 = 190,
            ' exactly its client height. In grid mode the Percent row gets 430 − 190 = 240 pixels
            ' for the list.
            If ShowSavedPlaylists Then
                MainTable.RowCount = 4
                MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
                MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
                MainTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
            Else
                MainTable.RowCount = 3
                MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
                MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
                MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
            End If

            Dim PromptLabel As New Label

            PromptLabel.Dock = DockStyle.Fill
            PromptLabel.AutoSize = False
            PromptLabel.Text = PromptText
            PromptLabel.TextAlign = ContentAlignment.MiddleLeft
            PromptLabel.Font = New Drawing.Font("Arial Narrow", 13, FontStyle.Regular)

            Dim TitleTextBox As New TextBox

            TitleTextBox.Dock = DockStyle.Fill
            ' Uses a null-coalescing If, so a Nothing initial value shows an empty box instead of
            ' failing.
            TitleTextBox.Text = If(InitialValue, "")
            TitleTextBox.Font = New Drawing.Font("Arial Narrow", 14, FontStyle.Regular)
            TitleTextBox.Margin = New Padding(0, 4, 0, 4)

            Dim SavedPlaylistGrid As DataGridView = Nothing

            If ShowSavedPlaylists Then

                SavedPlaylistGrid = New DataGridView

                SavedPlaylistGrid.Dock = DockStyle.Fill
                SavedPlaylistGrid.ReadOnly = True
                SavedPlaylistGrid.AllowUserToAddRows = False
                SavedPlaylistGrid.AllowUserToDeleteRows = False
                SavedPlaylistGrid.AllowUserToResizeRows = False
                SavedPlaylistGrid.MultiSelect = False
                SavedPlaylistGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
                SavedPlaylistGrid.RowHeadersVisible = False
                ' With auto-generation off, only the two columns below appear, and each is bound
                ' through its DataPropertyName to the summary's property.
                SavedPlaylistGrid.AutoGenerateColumns = False
                SavedPlaylistGrid.BackgroundColor = Drawing.Color.White
                SavedPlaylistGrid.Margin = New Padding(0, 8, 0, 8)
                SavedPlaylistGrid.RowTemplate = New DataGridViewRow With {
                    .Height = 30
                }

                SavedPlaylistGrid.Columns.Add(New DataGridViewTextBoxColumn With {
                    .Name = "PlaylistName",
                    .HeaderText = "Saved Fill Playlist",
                    .DataPropertyName = "PlaylistName",
                    .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                })

                SavedPlaylistGrid.Columns.Add(New DataGridViewTextBoxColumn With {
                    .Name = "TrackCount",
                    .HeaderText = "Tracks",
                    .DataPropertyName = "TrackCount",
                    .Width = 90,
                    .DefaultCellStyle = New DataGridViewCellStyle With {
                        .Alignment = DataGridViewContentAlignment.MiddleRight
                    }
                })

                ' The list is read once while the dialog is built. Playlists saved elsewhere while
                ' it is open do not appear.
                Dim SavedPlaylists As List(Of DatabaseHelper.FillMusicPlaylistSummary) = DatabaseHelper.GetFillMusicPlaylists()
                SavedPlaylistGrid.DataSource = SavedPlaylists

                ' Any change of current row, including one the grid makes itself, replaces
                ' whatever the user typed with that row's saved name.
                AddHandler SavedPlaylistGrid.SelectionChanged,
                    Sub(gridSender As Object, gridArgs As EventArgs)
                        Dim SelectedSummary As DatabaseHelper.FillMusicPlaylistSummary = Nothing

                        If SavedPlaylistGrid.CurrentRow IsNot Nothing Then
                            SelectedSummary = TryCast(SavedPlaylistGrid.CurrentRow.DataBoundItem, DatabaseHelper.FillMusicPlaylistSummary)
                        End If

                        If SelectedSummary IsNot Nothing Then
                            TitleTextBox.Text = SelectedSummary.PlaylistName
                        End If
                    End Sub

                AddHandler SavedPlaylistGrid.CellDoubleClick,
                    Sub(gridSender As Object, gridArgs As DataGridViewCellEventArgs)
                        ' A RowIndex below zero is the column header, so double-clicking a header
                        ' does not accept the dialog.
                        If gridArgs.RowIndex < 0 Then Exit Sub

                        ' Setting DialogResult on a modal form closes it. ShowDialog then returns
                        ' OK, and the name already copied by the selection handler is returned.
                        AskForm.DialogResult = DialogResult.OK
                    End Sub

                ' The bound grid has its rows only once the dialog is shown, so the row matching the
                ' initial value is made current then. Matching against saved names ignores case.
                AddHandler AskForm.Shown,
                    Sub(formSender As Object, formArgs As EventArgs)
                        If Not String.IsNullOrWhiteSpace(InitialValue) Then
                            For Each RowItem As DataGridViewRow In SavedPlaylistGrid.Rows
                                Dim PlaylistSummary As DatabaseHelper.FillMusicPlaylistSummary = TryCast(RowItem.DataBoundItem, DatabaseHelper.FillMusicPlaylistSummary)

                                If PlaylistSummary IsNot Nothing AndAlso String.Equals(PlaylistSummary.PlaylistName, InitialValue, StringComparison.OrdinalIgnoreCase) Then
                                    RowItem.Selected = True
                                    ' Making the matched row current means a stored name such as
                                    ' "Party Mix" is highlighted when the initial value was "party
                                    ' mix". The loop stops at the first match.
                                    SavedPlaylistGrid.CurrentCell = RowItem.Cells("PlaylistName")
                                    Exit For
                                End If
                            Next
                        End If
                    End Sub

            End If

            Dim ButtonPanel As New FlowLayoutPanel

            ButtonPanel.Dock = DockStyle.Fill
            ' Right-to-left flow puts the first control added, the OK button, at the far right,
            ' with Cancel to its left.
            ButtonPanel.FlowDirection = FlowDirection.RightToLeft
            ButtonPanel.WrapContents = False
            ButtonPanel.Padding = New Padding(0, 8, 0, 0)
            ButtonPanel.Margin = New Padding(0)

            ' In grid mode the accept button reads Save. Its DialogResult closes the dialog
            ' without any click handler.
            Dim OkButton As New Button With {
                .Text = If(ShowSavedPlaylists, "Save", "OK"),
                .Width = 110,
                .Height = 40,
                .Font = New Drawing.Font("Arial Narrow", 12, FontStyle.Bold),
                .DialogResult = DialogResult.OK
            }

            Dim CancelButton As New Button With {
                .Text = "Cancel",
                .Width = 110,
                .Height = 40,
                .Font = New Drawing.Font("Arial Narrow", 12, FontStyle.Regular),
                .DialogResult = DialogResult.Cancel
            }

            ButtonPanel.Controls.Add(OkButton)
            ButtonPanel.Controls.Add(CancelButton)

            MainTable.Controls.Add(PromptLabel, 0, 0)
            MainTable.Controls.Add(TitleTextBox, 0, 1)

            If ShowSavedPlaylists Then
                MainTable.Controls.Add(SavedPlaylistGrid, 0, 2)
                MainTable.Controls.Add(ButtonPanel, 0, 3)
            Else
                MainTable.Controls.Add(ButtonPanel, 0, 2)
            End If

            AskForm.Controls.Add(MainTable)

            ' These two assignments make Enter act as the accept button and Escape as Cancel.
            AskForm.AcceptButton = OkButton
            AskForm.CancelButton = CancelButton

            ' Selecting the initial text means the first keystroke replaces it instead of
            ' appending to it.
            TitleTextBox.SelectAll()

            ' Cancel, Escape and the window's close box all produce a result other than OK, so
            ' each of them returns "".
            If AskForm.ShowDialog(Me) <> DialogResult.OK Then
                Return ""
            End If

            ' Trimming means "  Party  " is stored and compared as "Party".
            Return TitleTextBox.Text.Trim()

        End Using

    End Function

    ''' <summary>
    ''' Creates an empty saved playlist and makes it the live queue's playlist, which empties the
    ''' live queue. The user is asked to confirm first only when the queue holds tracks.
    ''' </summary>
    Private Sub CreateNewSavedFillPlaylistFromLiveQueue()

        Dim NewPlaylistName As String

        If CurrentFillMusicQueue.Count > 0 Then
            If Not frmKaraPlayerDialog.ShowConfirmation(
                Me,
                "New Blank Saved Fill Playlist",
                "This will create a new empty saved Fill Playlist and clear the current Live Fill Queue." & Environment.NewLine & Environment.NewLine &
                "The current Live Fill Queue may not be saved." & Environment.NewLine & Environment.NewLine &
                "Do you want to continue?",
                "Continue",
                "Cancel",
                KaraPlayerDialogIcon.Question) Then
                Exit Sub
            End If
        End If

        NewPlaylistName = AskForFillMusicPlaylistName(
            "New Saved Fill Playlist",
            "Enter the new saved Fill Playlist title:",
            "",
            False)

        ' An empty result covers both a cancelled dialog and a blank title.
        If String.IsNullOrWhiteSpace(NewPlaylistName) Then
            Exit Sub
        End If

        ' A positive ID means the title is already taken. In that case nothing is created and the
        ' user is pointed to Save instead.
        If DatabaseHelper.GetFillMusicPlaylistIDByName(NewPlaylistName) > 0 Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "Saved Fill Playlist Already Exists",
                "A saved Fill Playlist already exists with this title." & Environment.NewLine & Environment.NewLine &
                "Use Save if you want to overwrite it.",
                "OK")
            Exit Sub
        End If

        Try

            Dim EmptyTrackIDs As New List(Of Integer)
            Dim NewPlaylistID As Integer

            ' The returned ID is what the live queue is attached to below.
            NewPlaylistID = DatabaseHelper.SaveFillMusicPlaylistFromTrackIDs(NewPlaylistName, EmptyTrackIDs, False)

            ' The queue is cleared only after the save call returns, so a failing save leaves the
            ' live queue as it was. Persisting after the ID and name are set stores the empty
            ' queue together with its new playlist.
            CurrentFillMusicQueue.Clear()
            CurrentFillMusicPlaylistID = NewPlaylistID
            CurrentFillMusicPlaylistName = NewPlaylistName

            PersistCurrentFillMusicQueue()

            ' The saved list is refreshed with the new ID so that playlist can be selected, and
            ' then the live queue view is redrawn empty.
            RefreshFillMusicSavedPlaylists(NewPlaylistID)
            RefreshFillMusicCurrentPlaylist()

            frmKaraPlayerDialog.ShowInformation(
                Me,
                "New Saved Fill Playlist Created",
                "A new blank saved Fill Playlist has been created." & Environment.NewLine & Environment.NewLine &
                "Playlist: " & NewPlaylistName,
                "OK")

        Catch ex As Exception

            frmKaraPlayerDialog.ShowError(
                Me,
                "New Saved Fill Playlist Error",
                "The new blank saved Fill Playlist could not be created." & Environment.NewLine & Environment.NewLine &
                ex.Message,
                "OK")

        End Try

    End Sub

    ''' <summary>
    ''' Renames the playlist selected in the saved list. The live queue's stored name is changed
    ''' only when the queue belongs to that playlist.
    ''' </summary>
    Private Sub RenameSelectedSavedFillPlaylist()

        Dim SelectedPlaylist As DatabaseHelper.FillMusicPlaylistSummary
        Dim NewPlaylistName As String

        SelectedPlaylist = GetSelectedFillMusicSavedPlaylist()

        If SelectedPlaylist Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "No Saved Fill Playlist Selected",
                "Select a saved Fill Playlist before renaming it.",
                "OK")
            Exit Sub
        End If

        NewPlaylistName = AskForFillMusicPlaylistName(
            "Rename Saved Fill Playlist",
            "Enter the new saved Fill Playlist title:",
            SelectedPlaylist.PlaylistName,
            False)

        If String.IsNullOrWhiteSpace(NewPlaylistName) Then
            Exit Sub
        End If

        ' The comparison ignores case, so a change only in capitalisation, for example "party" to
        ' "Party", is dropped and nothing is written.
        If String.Equals(SelectedPlaylist.PlaylistName, NewPlaylistName, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        Try

            DatabaseHelper.RenameFillMusicPlaylist(SelectedPlaylist.FillMusicPlaylistID, NewPlaylistName)

            ' Renaming a playlist the live queue does not belong to leaves the queue's stored
            ' state alone.
            If CurrentFillMusicPlaylistID = SelectedPlaylist.FillMusicPlaylistID Then
                CurrentFillMusicPlaylistName = NewPlaylistName
                PersistCurrentFillMusicQueue()
            End If

            ' Passing the same ID keeps the renamed playlist selected after the refresh.
            RefreshFillMusicSavedPlaylists(SelectedPlaylist.FillMusicPlaylistID)
            RefreshFillMusicCurrentPlaylist()

        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(
                Me,
                "Rename Saved Fill Playlist Error",
                "The saved Fill Playlist could not be renamed." & Environment.NewLine & Environment.NewLine &
                ex.Message,
                "OK")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the selected saved playlist after confirmation. If the live queue belonged to it,
    ''' the queue keeps its tracks but is detached.
    ''' </summary>
    Private Sub DeleteSelectedSavedFillPlaylist()

        Dim SelectedPlaylist As DatabaseHelper.FillMusicPlaylistSummary

        SelectedPlaylist = GetSelectedFillMusicSavedPlaylist()

        If SelectedPlaylist Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "No Saved Fill Playlist Selected",
                "Select a saved Fill Playlist before deleting it.",
                "OK")
            Exit Sub
        End If

        If Not frmKaraPlayerDialog.ShowConfirmation(
            Me,
            "Delete Saved Fill Playlist",
            "Delete this saved Fill Playlist?" & Environment.NewLine & Environment.NewLine &
            "Playlist: " & SelectedPlaylist.PlaylistName & Environment.NewLine & Environment.NewLine &
            "This will not remove songs from the Live Fill Queue." & Environment.NewLine &
            "This will not delete the audio files.",
            "Delete",
            "Cancel",
            KaraPlayerDialogIcon.Question) Then
            Exit Sub
        End If

        Try

            DatabaseHelper.DeleteFillMusicPlaylist(SelectedPlaylist.FillMusicPlaylistID)

            ' ID 0 with an empty name marks the live queue as having no saved playlist, and that
            ' state is persisted.
            If CurrentFillMusicPlaylistID = SelectedPlaylist.FillMusicPlaylistID Then
                CurrentFillMusicPlaylistID = 0
                CurrentFillMusicPlaylistName = ""
                PersistCurrentFillMusicQueue()
            End If

            ' The deleted playlist no longer exists, so 0 is passed and no row is reselected.
            RefreshFillMusicSavedPlaylists(0)
            RefreshFillMusicCurrentPlaylist()

        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(
                Me,
                "Delete Saved Fill Playlist Error",
                "The saved Fill Playlist could not be deleted." & Environment.NewLine & Environment.NewLine &
                ex.Message,
                "OK")
        End Try

    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it runs only where it is attached with AddHandler, as
    ''' is true for the click and selection handlers below.
    ''' </summary>
    Private Sub cmdFillMusicNewPlaylist_Click(sender As Object, e As EventArgs)
        CreateNewSavedFillPlaylistFromLiveQueue()
    End Sub

    Private Sub cmdFillMusicRenamePlaylist_Click(sender As Object, e As EventArgs)
        RenameSelectedSavedFillPlaylist()
    End Sub

    Private Sub cmdFillMusicDeletePlaylist_Click(sender As Object, e As EventArgs)
        DeleteSelectedSavedFillPlaylist()
    End Sub

    Private Sub grdFillMusicCurrentPlaylist_SelectionChanged(sender As Object, e As EventArgs)
        UpdateFillMusicPlaylistEditorButtonStates()
    End Sub

    Private Sub grdFillMusicFolderTracks_SelectionChanged(sender As Object, e As EventArgs)
        ' A copy of the folder-track selection is taken on every selection change and kept in
        ' LastStableFillMusicFolderTrackSelectionForDrag for drag operations.
        LastStableFillMusicFolderTrackSelectionForDrag = GetSelectedFillMusicFolderTrackItemsForDrag()
        UpdateFillMusicPlaylistEditorButtonStates()
    End Sub

    Private Sub cmdFillMusicAddToPlaylist_Click(sender As Object, e As EventArgs)
        AddSelectedFillMusicFolderTracksToCurrentQueue()
    End Sub

    Private Sub cmdFillMusicRemoveFromPlaylist_Click(sender As Object, e As EventArgs)
        RemoveSelectedCurrentFillMusicQueueTrack()
    End Sub

    ''' <summary>
    ''' −1 moves the selected track one place toward the top, and the Down handler passes +1.
    ''' </summary>
    Private Sub cmdFillMusicMovePlaylistTrackUp_Click(sender As Object, e As EventArgs)
        MoveSelectedCurrentFillMusicQueueTrack(-1)
    End Sub

    Private Sub cmdFillMusicMovePlaylistTrackDown_Click(sender As Object, e As EventArgs)
        MoveSelectedCurrentFillMusicQueueTrack(1)
    End Sub

    Private Sub cmdFillMusicSavePlaylistOrder_Click(sender As Object, e As EventArgs)
        SaveCurrentFillMusicQueueToSelectedPlaylist()
    End Sub

    ''' <summary>
    ''' Each keystroke stops the timer and starts it again. The folder list is therefore refreshed
    ''' once, after typing pauses for FillMusicFolderTrackSearchDebounceMilliseconds, instead of
    ''' once per character.
    ''' </summary>
    Private Sub txtFillMusicFolderTrackFilter_TextChanged(sender As Object, e As EventArgs)

        If tmrFillMusicFolderTrackSearchDebounce Is Nothing Then
            RefreshFillMusicFolderTracks()
            Exit Sub
        End If

        ' Stop followed by Start restarts the countdown from the full interval.
        tmrFillMusicFolderTrackSearchDebounce.Stop()
        tmrFillMusicFolderTrackSearchDebounce.Interval = FillMusicFolderTrackSearchDebounceMilliseconds
        tmrFillMusicFolderTrackSearchDebounce.Start()

    End Sub

    Private Sub tmrFillMusicFolderTrackSearchDebounce_Tick(sender As Object, e As EventArgs) Handles tmrFillMusicFolderTrackSearchDebounce.Tick

        ' Stopping first turns the repeating timer into a single refresh per pause.
        tmrFillMusicFolderTrackSearchDebounce.Stop()
        RefreshFillMusicFolderTracks()

    End Sub

    ''' <summary>
    ''' Unlike the folder filter, the live queue filter refreshes on every keystroke with no
    ''' debounce.
    ''' </summary>
    Private Sub txtFillMusicCurrentPlaylistFilter_TextChanged(sender As Object, e As EventArgs)
        RefreshFillMusicCurrentPlaylist()
    End Sub

    Private Sub grdFillMusicSavedPlaylists_SelectionChanged(sender As Object, e As EventArgs)

        ' While this flag is True, selection changes are ignored, and the heading and button
        ' states are not updated.
        If IgnoreFillMusicSavedPlaylistSelectionChanged Then Exit Sub

        UpdateFillMusicSavedPlaylistHeading()
        UpdateFillMusicPlaylistEditorButtonStates()

    End Sub

    ''' <summary>
    ''' The header row is ignored. The playlist is then taken from the grid's selection, not from
    ''' e.RowIndex.
    ''' </summary>
    Private Sub grdFillMusicSavedPlaylists_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)

        If e.RowIndex < 0 Then Exit Sub

        Dim SelectedPlaylist As DatabaseHelper.FillMusicPlaylistSummary
        Dim LoadMode As FillMusicSavedPlaylistLoadMode

        SelectedPlaylist = GetSelectedFillMusicSavedPlaylist()

        If SelectedPlaylist Is Nothing Then
            Exit Sub
        End If

        ' The user chooses how the playlist is loaded.
        LoadMode = AskFillMusicSavedPlaylistLoadMode(SelectedPlaylist)

        ' The Cancel mode means no load happens.
        If LoadMode = FillMusicSavedPlaylistLoadMode.Cancel Then
            Exit Sub
        End If

        LoadFillMusicPlaylist(SelectedPlaylist.FillMusicPlaylistID, LoadMode)

    End Sub

    ''' <summary>
    ''' Does the same as a double-click on a saved playlist, but warns when no playlist is selected.
    ''' </summary>
    Private Sub cmdFillMusicLoadPlaylist_Click(sender As Object, e As EventArgs)

        Dim SelectedPlaylist As DatabaseHelper.FillMusicPlaylistSummary
        Dim LoadMode As FillMusicSavedPlaylistLoadMode

        SelectedPlaylist = GetSelectedFillMusicSavedPlaylist()

        If SelectedPlaylist Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "No Saved Fill Playlist Selected",
                "Select a saved Fill Music playlist before loading it.",
                "OK")
            Exit Sub
        End If

        LoadMode = AskFillMusicSavedPlaylistLoadMode(SelectedPlaylist)

        If LoadMode = FillMusicSavedPlaylistLoadMode.Cancel Then
            Exit Sub
        End If

        LoadFillMusicPlaylist(SelectedPlaylist.FillMusicPlaylistID, LoadMode)

    End Sub

    ''' <summary>
    ''' The flag is set before anything can fail. If the parent tab control is missing, the error is
    ''' shown once and later calls return silently.
    ''' </summary>
    Private Sub BuildFillMusicTab()

        If FillMusicTabBuilt Then Exit Sub

        FillMusicTabBuilt = True

        ' The new tab is appended to the same TabControl that holds tabSettings.
        Dim MainTabs As TabControl = TryCast(tabSettings.Parent, TabControl)

        If MainTabs Is Nothing Then
            frmKaraPlayerDialog.ShowError(
                Me,
                "Fill Music Error",
                "The main tab control could not be found.",
                "OK")
            Exit Sub
        End If

        tabFillMusic = New TabPage With {
            .Name = "tabFillMusic",
            .Text = "Fill Music",
            .Padding = New Padding(3)
        }

        MainTabs.TabPages.Add(tabFillMusic)

        Dim SettingsTable As New TableLayoutPanel

        SettingsTable.Dock = DockStyle.Fill
        SettingsTable.ColumnCount = 1
        SettingsTable.RowCount = 2
        SettingsTable.Padding = New Padding(0)
        SettingsTable.Margin = New Padding(0)
        ' The folder panel gets a fixed 135-pixel row, and the playlist editor takes all remaining
        ' height.
        SettingsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 135.0F))
        SettingsTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim FolderPanel As GroupBox
        Dim PlaylistEditorPlaceholderPanel As GroupBox

        FolderPanel = BuildFillMusicFolderPanel()
        PlaylistEditorPlaceholderPanel = BuildFillMusicPlaylistPlaceholderPanel()

        SettingsTable.Controls.Add(FolderPanel, 0, 0)
        SettingsTable.Controls.Add(PlaylistEditorPlaceholderPanel, 0, 1)

        tabFillMusic.Controls.Add(SettingsTable)
        ' Styling is applied after the whole tree is built so that it reaches every nested
        ' control.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabFillMusic, KaraPlayerThemeArea.Management)

        ' Events are wired before the first refresh, so the refresh runs with the handlers already
        ' attached.
        WireFillMusicPlaylistEditorEvents()
        RefreshFillMusicPlaylistEditor()

        AddHandler tabFillMusic.SizeChanged,
            Sub(fillMusicSender As Object, fillMusicArgs As EventArgs)
                ' Scaling is repeated whenever the tab is resized.
                ApplySimpleFillMusicTabScaling()
            End Sub

        ApplySimpleFillMusicTabScaling()

        ' BeginInvoke needs a window handle, hence the check. It queues one more scaling pass to
        ' run after the current message is processed.
        If Me.IsHandleCreated Then
            Me.BeginInvoke(
                New MethodInvoker(
                    Sub()
                        ApplySimpleFillMusicTabScaling()
                    End Sub))
        End If

    End Sub

    ''' <summary>
    ''' Splits the editor into two equal 50% columns, with the live queue on the left and the
    ''' right-hand panel beside it.
    ''' </summary>
    Private Function BuildFillMusicPlaylistPlaceholderPanel() As GroupBox

        Dim PlaylistEditorPanel As New GroupBox With {
            .Text = "Fill Music"
        }

        PlaylistEditorPanel.Dock = DockStyle.Fill
        PlaylistEditorPanel.Padding = New Padding(3)
        PlaylistEditorPanel.Margin = New Padding(0)

        Dim PlaylistTopTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        PlaylistTopTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        PlaylistTopTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))

        PlaylistTopTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim CurrentPlaylistPanel As Control
        Dim RightPanel As Control

        CurrentPlaylistPanel = BuildFillMusicCurrentPlaylistPanel()
        RightPanel = BuildFillMusicPlaylistRightPanel()

        PlaylistTopTable.Controls.Add(CurrentPlaylistPanel, 0, 0)
        PlaylistTopTable.Controls.Add(RightPanel, 1, 0)

        PlaylistEditorPanel.Controls.Add(PlaylistTopTable)

        Return PlaylistEditorPanel

    End Function

    ''' <summary>
    ''' Builds the live queue group and assigns the form fields it creates: the filter box, the
    ''' grid, the eight action buttons and the status label. It returns the group for the left
    ''' column.
    ''' </summary>
    Private Function BuildFillMusicCurrentPlaylistPanel() As Control

        grpFillMusicCurrentPlaylist = New GroupBox With {
            .Text = "Live Fill Queue — Empty"
        }

        grpFillMusicCurrentPlaylist.Dock = DockStyle.Fill
        grpFillMusicCurrentPlaylist.Padding = New Padding(10)
        grpFillMusicCurrentPlaylist.Margin = New Padding(0, 0, 6, 0)

        Dim CurrentPlaylistTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' A 42-pixel row holds the filter box, the grid takes the remaining height, and a 58-pixel
        ' row holds the buttons.
        CurrentPlaylistTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        CurrentPlaylistTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        CurrentPlaylistTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))

        txtFillMusicCurrentPlaylistFilter = New TextBox With {
            .Dock = DockStyle.Fill,
            .Font = New Drawing.Font("Arial Narrow", 12, FontStyle.Regular),
            .Margin = New Padding(0, 4, 0, 6)
        }

        ' Mono's TextBox has no PlaceholderText (a .NET Core 3 addition), so the box shows no hint.
        ' txtFillMusicCurrentPlaylistFilter.PlaceholderText = "Search/filter live fill queue"

        grdFillMusicCurrentPlaylist = New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False,
            .BackgroundColor = Drawing.Color.White,
            .AllowDrop = True,
            .RowTemplate = New DataGridViewRow With {
                .Height = 30
            }
        }

        ' Runs after the grid has been assigned to its field, which this routine configures. The
        ' grid allows multi-row selection and accepts drops.
        ConfigureFillMusicCurrentPlaylistGrid()

        Dim ActionButtonsTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 8,
            .RowCount = 1,
            .Padding = New Padding(0, 8, 0, 0),
            .Margin = New Padding(0)
        }

        ' Eight columns of 12.5% each add up to 100%, so the buttons share the row equally.
        For ColumnIndex As Integer = 0 To 7
            ActionButtonsTable.ColumnStyles.Add(
                New ColumnStyle(SizeType.Percent, 12.5F))
        Next

        ActionButtonsTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        cmdFillMusicRemoveFromPlaylist = New Button With {.Text = "Remove"}
        cmdFillMusicEditPlaylistTrack = New Button With {.Text = "Edit"}
        cmdFillMusicMovePlaylistTrackToTop = New Button With {.Text = "To Top"}
        cmdFillMusicMovePlaylistTrackUp = New Button With {.Text = "Up"}
        cmdFillMusicMovePlaylistTrackDown = New Button With {.Text = "Down"}
        cmdFillMusicClearPlaylist = New Button With {.Text = "Clear"}
        cmdFillMusicShufflePlaylist = New Button With {.Text = "Shuffle"}
        cmdFillMusicSavePlaylistOrder = New Button With {.Text = "Save"}

        PrepareFillMusicPlaylistTableButton(cmdFillMusicRemoveFromPlaylist)
        PrepareFillMusicPlaylistTableButton(cmdFillMusicEditPlaylistTrack)
        PrepareFillMusicPlaylistTableButton(cmdFillMusicMovePlaylistTrackToTop)
        PrepareFillMusicPlaylistTableButton(cmdFillMusicMovePlaylistTrackUp)
        PrepareFillMusicPlaylistTableButton(cmdFillMusicMovePlaylistTrackDown)
        PrepareFillMusicPlaylistTableButton(cmdFillMusicClearPlaylist)
        PrepareFillMusicPlaylistTableButton(cmdFillMusicShufflePlaylist)
        PrepareFillMusicPlaylistTableButton(cmdFillMusicSavePlaylistOrder)

        ' The column index sets the order of the buttons from left to right.
        ActionButtonsTable.Controls.Add(cmdFillMusicRemoveFromPlaylist, 0, 0)
        ActionButtonsTable.Controls.Add(cmdFillMusicEditPlaylistTrack, 1, 0)
        ActionButtonsTable.Controls.Add(cmdFillMusicMovePlaylistTrackToTop, 2, 0)
        ActionButtonsTable.Controls.Add(cmdFillMusicMovePlaylistTrackUp, 3, 0)
        ActionButtonsTable.Controls.Add(cmdFillMusicMovePlaylistTrackDown, 4, 0)
        ActionButtonsTable.Controls.Add(cmdFillMusicClearPlaylist, 5, 0)
        ActionButtonsTable.Controls.Add(cmdFillMusicShufflePlaylist, 6, 0)
        ActionButtonsTable.Controls.Add(cmdFillMusicSavePlaylistOrder, 7, 0)

        lblFillMusicCurrentPlaylistStatus = New Label With {
            .Visible = False,
            .Text = "Live Fill Queue empty."
        }

        CurrentPlaylistTable.Controls.Add(txtFillMusicCurrentPlaylistFilter, 0, 0)
        CurrentPlaylistTable.Controls.Add(grdFillMusicCurrentPlaylist, 0, 1)
        CurrentPlaylistTable.Controls.Add(ActionButtonsTable, 0, 2)

        grpFillMusicCurrentPlaylist.Controls.Add(CurrentPlaylistTable)

        Return grpFillMusicCurrentPlaylist

    End Function

End Class

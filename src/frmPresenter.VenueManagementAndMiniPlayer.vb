' Handles the venue management tab, the start-of-show flow, the mini player panel and MP4 playback
' preparation for the presenter form. The venue handlers and the show start and resume paths share
' CurrentShowID, CurrentVenueID and CurrentVenueName. Each path sets these first and then calls
' the tab, title, audience and online-request refreshes that read them. BuildMiniPlayerPanel
' creates the controls that ShowPresenterVideo, HidePresenterVideo and StopPresenterVideoPlayer
' later show, stack and reset. ResolveMp4PlaybackPathForKaraPlayer returns either the source file
' or a remuxed copy from a local cache, and that cache is pruned before and after each new copy is
' written.
Imports System.IO
Imports WMPLib
Imports Microsoft.Data.Sqlite
Imports NAudio.Wave
Imports NAudio.WinForms
Imports SoundTouch
Imports System.Threading
Imports System.Text.Json

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a modal notes editor in code. It returns Nothing for any result other than OK,
    ''' including Escape or closing the window. Otherwise it returns the trimmed text, so a caller
    ''' can tell a cancel (Nothing) from cleared notes (""). A null CurrentNotes is shown as an
    ''' empty box.
    ''' </summary>
    Private Function ShowVenueManagementNotesDialog(VenueName As String, CurrentNotes As String) As String
        Using dlg As New Form()
            Dim txtNotes As TextBox

            dlg.Text = "Edit Venue Notes"
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.FormBorderStyle = FormBorderStyle.Sizable
            dlg.MinimizeBox = False
            dlg.MaximizeBox = True
            dlg.ShowInTaskbar = False
            dlg.MinimumSize = New Size(700, 420)
            dlg.ClientSize = New Size(850, 520)

            Dim tblMain As New TableLayoutPanel()
            tblMain.Dock = DockStyle.Fill
            tblMain.ColumnCount = 1
            tblMain.RowCount = 3
            tblMain.Padding = New Padding(16)
            tblMain.Margin = New Padding(0)
            ' The title and button rows have a fixed height of 58 pixels each, and the notes box
            ' in the middle row takes all remaining height as the dialog is resized.
            tblMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
            tblMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            tblMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))

            Dim lblTitle As New Label()
            lblTitle.Dock = DockStyle.Fill
            lblTitle.AutoSize = False
            lblTitle.Text = "Venue notes for: " & VenueName
            lblTitle.TextAlign = ContentAlignment.MiddleLeft
            lblTitle.Font = New Font("Arial Narrow", 15, FontStyle.Bold)
            lblTitle.Margin = New Padding(0, 0, 0, 8)

            txtNotes = New TextBox()
            txtNotes.Dock = DockStyle.Fill
            txtNotes.Multiline = True
            txtNotes.AcceptsReturn = True
            txtNotes.AcceptsTab = True
            txtNotes.ScrollBars = ScrollBars.Vertical
            txtNotes.Text = If(CurrentNotes, "")
            txtNotes.Font = New Font("Arial Narrow", 14, FontStyle.Regular)
            txtNotes.Margin = New Padding(0, 0, 0, 8)

            Dim pnlButtons As New FlowLayoutPanel()
            pnlButtons.Dock = DockStyle.Fill
            ' With right-to-left flow, Save is added first and sits at the far right, with Cancel
            ' to its left.
            pnlButtons.FlowDirection = FlowDirection.RightToLeft
            pnlButtons.WrapContents = False
            pnlButtons.Padding = New Padding(0, 8, 0, 0)
            pnlButtons.Margin = New Padding(0)

            Dim btnSave As New Button()
            btnSave.Text = "Save"
            btnSave.Width = 120
            btnSave.Height = 42
            btnSave.DialogResult = DialogResult.OK
            btnSave.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
            btnSave.Margin = New Padding(8, 0, 0, 0)

            Dim btnCancel As New Button()
            btnCancel.Text = "Cancel"
            btnCancel.Width = 120
            btnCancel.Height = 42
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
            btnCancel.Margin = New Padding(8, 0, 0, 0)

            pnlButtons.Controls.Add(btnSave)
            pnlButtons.Controls.Add(btnCancel)

            tblMain.Controls.Add(lblTitle, 0, 0)
            tblMain.Controls.Add(txtNotes, 0, 1)
            tblMain.Controls.Add(pnlButtons, 0, 2)

            dlg.Controls.Add(tblMain)
            ' Because txtNotes accepts Return, Enter inside the box adds a new line instead of
            ' pressing Save. Escape still triggers Cancel.
            dlg.AcceptButton = btnSave
            dlg.CancelButton = btnCancel

            ' Runs once the dialog is visible and puts the caret after the existing notes, so
            ' typing adds to them instead of replacing a selection.
            AddHandler dlg.Shown, Sub(sender, e)
                                      txtNotes.SelectionStart = txtNotes.TextLength
                                      txtNotes.SelectionLength = 0
                                      txtNotes.Focus()
                                  End Sub

            ' The Return statements run inside the Using block, so txtNotes.Text is read before
            ' the form is disposed.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If

            Return txtNotes.Text.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Every change to the search text reloads the venue list.
    ''' </summary>
    Private Sub txtVenueManagementSearch_TextChanged(sender As Object, e As EventArgs)
        RefreshVenueManagementTab(0)
    End Sub

    Private Sub chkVenueManagementShowArchived_CheckedChanged(sender As Object, e As EventArgs)
        ' The archived filter is saved as "1" or "0" before the refresh. The null check skips the
        ' save when the checkbox does not exist.
        If chkVenueManagementShowArchived IsNot Nothing Then
            DatabaseHelper.SaveSettingValue(VenueManagementShowArchivedSettingName, If(chkVenueManagementShowArchived.Checked, "1", "0"))
        End If

        RefreshVenueManagementTab(0)
    End Sub

    Private Sub grdVenueManagementVenues_SelectionChanged(sender As Object, e As EventArgs)
        ' While IgnoreVenueManagementSelectionChanged is set, selection changes leave the details
        ' panel and the button states untouched.
        If IgnoreVenueManagementSelectionChanged Then Exit Sub

        UpdateVenueManagementDetails()
        UpdateVenueManagementButtonStates()
    End Sub

    Private Sub grdVenueManagementVenues_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A double-click on the column header arrives with RowIndex -1 and is ignored.
        If e.RowIndex < 0 Then Exit Sub
        EditSelectedVenueManagementVenueName()
    End Sub

    Private Sub cmdVenueManagementRefresh_Click(sender As Object, e As EventArgs)
        RefreshVenueManagementTab(0)
    End Sub

    Private Sub cmdVenueManagementEditName_Click(sender As Object, e As EventArgs)
        EditSelectedVenueManagementVenueName()
    End Sub

    ''' <summary>
    ''' Renames the selected venue after a confirmation. If it is the venue of the running show, the
    ''' cached name and every display showing it are updated as well.
    ''' </summary>
    Private Sub EditSelectedVenueManagementVenueName()
        Dim Venue As DatabaseHelper.VenueManagementSummary
        Dim NewVenueName As String

        Venue = GetSelectedVenueManagementVenue()

        If Venue Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "Edit Venue Name", "Select a venue first.", "OK")
            Exit Sub
        End If

        NewVenueName = ShowVenueManagementRenameDialog(Venue.VenueName)

        ' A blank result covers both Cancel and an empty entry, because the rename dialog turns
        ' Nothing into "".
        If String.IsNullOrWhiteSpace(NewVenueName) Then Exit Sub
        ' The comparison is case-sensitive, so a change of case only (for example "the pub" to
        ' "The Pub") still counts as a rename.
        If String.Equals(NewVenueName, Venue.VenueName, StringComparison.Ordinal) Then Exit Sub

        If Not frmKaraPlayerDialog.ShowConfirmation(Me, "Rename Venue", "This will rename the local venue record." & Environment.NewLine & Environment.NewLine & "Old name: " & Venue.VenueName & Environment.NewLine & "New name: " & NewVenueName & Environment.NewLine & Environment.NewLine & "Existing show/history records are kept.", "Rename", "Cancel", KaraPlayerDialogIcon.Warning) Then
            Exit Sub
        End If

        Try
            ' If RenameVenue throws, control goes straight to Catch. None of the cached state or
            ' the lists change, and the error message is shown.
            DatabaseHelper.RenameVenue(Venue.VenueID, NewVenueName)

            ' Only the running show's venue needs its cached name and dependent labels updated.
            ' The drop-down and the tab below are reloaded for any venue.
            If CurrentVenueID = Venue.VenueID Then
                CurrentVenueName = NewVenueName
                UpdatePresenterWindowTitle()
                UpdateSettingsOnlineRequestsVenueCodeLabel()
                UpdateSongbookVenueDisplay()
                RefreshOnlineRequestsTab(True)
            End If

            LoadSongbookVenueDropDown()
            RefreshVenueManagementTab(0)
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Rename Venue Error", "KaraPlayer could not rename the venue." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the input prompt is cancelled, and the trimmed entry otherwise.
    ''' </summary>
    Private Function ShowVenueManagementRenameDialog(CurrentVenueName As String) As String
        Dim VenueName As String

        VenueName = frmKaraPlayerDialog.ShowInput(Me, "Edit Venue Name", "Enter the new venue name:", If(CurrentVenueName, ""), "OK", "Cancel")

        If VenueName Is Nothing Then
            Return ""
        End If

        Return VenueName.Trim()
    End Function

    Private Sub cmdVenueManagementRestore_Click(sender As Object, e As EventArgs)
        Dim Venue As DatabaseHelper.VenueManagementSummary

        Venue = GetSelectedVenueManagementVenue()

        If Venue Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "Restore Venue", "Select a venue first.", "OK")
            Exit Sub
        End If

        ' A venue that is already active is left alone without any message.
        If Venue.IsActive = True Then Exit Sub

        Try
            ' Unarchives the venue locally and stores a status text saying online requests were
            ' not reactivated. The message below tells the user where to turn them back on.
            DatabaseHelper.SetVenueArchived(Venue.VenueID, False)
            DatabaseHelper.SaveVenueOnlineRequestStatus(Venue.VenueID, "Restored locally - activate online requests if needed")

            LoadSongbookVenueDropDown()
            RefreshVenueManagementTab(0)

            frmKaraPlayerDialog.ShowInformation(Me, "Venue Restored", "The venue has been restored locally." & Environment.NewLine & Environment.NewLine & "Its online venue code has not been reactivated automatically." & Environment.NewLine & Environment.NewLine & "If you want singers to use online requests, the public QR code, or the online songbook for this venue, go to:" & Environment.NewLine & Environment.NewLine & "Settings → Online Requests" & Environment.NewLine & Environment.NewLine & "Then activate online requests for this venue.", "OK")
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Restore Venue Error", "KaraPlayer could not restore the venue." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        End Try
    End Sub

    ''' <summary>
    ''' With no venue name (null or whitespace) the title is "KaraPlayer v" plus the version. With a
    ''' name, the second check overwrites the first assignment, so the final title is version, " -
    ''' ", then the name.
    ''' </summary>
    Private Sub UpdatePresenterWindowTitle()
        Dim CleanVenueName As String

        CleanVenueName = (If(CurrentVenueName, "")).Trim()

        If String.IsNullOrWhiteSpace(CleanVenueName) Then
            Me.Text = "KaraPlayer v" & KaraPlayerDiagnosticsHelper.DisplayVersion
        Else
            Me.Text = "KaraPlayer — " & CleanVenueName
        End If

        If Not String.IsNullOrWhiteSpace(CleanVenueName) Then
            Me.Text = "KaraPlayer v" & KaraPlayerDiagnosticsHelper.DisplayVersion & " - " & CleanVenueName
        End If
    End Sub

    ''' <summary>
    ''' On startup, offers to resume a recoverable show or start a new one. If no show can be
    ''' recovered, it goes straight to venue selection. The Finally block hides the startup overlay
    ''' on every path, including errors and the early Exit Sub lines.
    ''' </summary>
    Private Sub InitialiseShowAtStartup()
        Try
            UpdatePresenterStartupOverlay("Preparing show.")
            Dim RecoverableShow As DatabaseHelper.CurrentShowSummary = DatabaseHelper.GetRecoverableShowSummary()

            If RecoverableShow IsNot Nothing AndAlso RecoverableShow.ShowFound Then
                UpdatePresenterStartupOverlay("Previous show found.")
                ' A saved fill-music queue only adds a line to the prompt. Restoring it happens
                ' later, inside ApplyCurrentShow.
                Dim HasSavedQueue As Boolean = RecoverableShowHasLiveFillQueue(RecoverableShow.ShowID)
                Dim ResumeMessage As String = "A previous active karaoke show was found." & Environment.NewLine & Environment.NewLine & "Venue: " & RecoverableShow.VenueName & Environment.NewLine & "Started: " & RecoverableShow.ShowDate & Environment.NewLine & "Active singers in queue: " & RecoverableShow.ActiveQueueCount.ToString()

                If HasSavedQueue Then
                    ResumeMessage = ResumeMessage & Environment.NewLine & "Live fill music queue found."
                End If

                Select Case frmKaraPlayerDialog.ShowDialogMessage(Me, "Previous Show Found", ResumeMessage, "Resume Previous Show", "Start a New Show", "Close KaraPlayer", KaraPlayerDialogIcon.Question)
                    Case KaraPlayerDialogResult.PrimaryAction
                        UpdatePresenterStartupOverlay("Restoring previous show.")
                        DatabaseHelper.ResumeShow(RecoverableShow.ShowID)
                        ApplyCurrentShow(RecoverableShow)
                    Case KaraPlayerDialogResult.SecondaryAction
                        UpdatePresenterStartupOverlay("Select venue.")
                        ' If the venue picker is cancelled, the previous show is resumed instead.
                        ' This way, choosing "Start a New Show" never leaves the form without a
                        ' show.
                        Dim ShownNewShow As Boolean = StartNewShowFromVenueSelection()
                        If ShownNewShow = False Then
                            UpdatePresenterStartupOverlay("Restoring previous show.")
                            DatabaseHelper.ResumeShow(RecoverableShow.ShowID)
                            ApplyCurrentShow(RecoverableShow)
                        End If
                    Case Else
                        ' The flag lets Close skip the show prompt. BeginInvoke queues the close
                        ' on the message loop, so this method first finishes and runs its Finally.
                        AllowApplicationCloseWithoutShowPrompt = True
                        Me.BeginInvoke(New System.Action(Sub() Me.Close()))
                        Exit Sub
                End Select

                Exit Sub
            End If

            UpdatePresenterStartupOverlay("Select venue.")
            ' The return value is ignored here, so cancelling the picker when no show can be
            ' recovered leaves no show started.
            StartNewShowFromVenueSelection()
        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Show Initialisation Error", "KaraPlayer could not initialise the show." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")
        Finally
            HidePresenterStartupOverlay()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False on cancel and changes no state in that case. On OK, the show is created in the
    ''' database before any field is assigned. If StartNewShow throws, the fields keep their old
    ''' values and the exception goes to the caller.
    ''' </summary>
    Private Function StartNewShowFromVenueSelection() As Boolean
        Using VenueSelectionForm As New frmSelectVenue()
            If VenueSelectionForm.ShowDialog(Me) <> DialogResult.OK Then Return False

            CurrentShowID = DatabaseHelper.StartNewShow(VenueSelectionForm.SelectedVenueID)
            CurrentVenueID = VenueSelectionForm.SelectedVenueID
            CurrentVenueName = VenueSelectionForm.SelectedVenueName
            RestoreInstallationLibraryStateAfterVenueChange()
            ' A new show begins with an empty fill-music queue and no playlist. ApplyCurrentShow
            ' restores the queue instead.
            CurrentFillMusicQueue.Clear()
            CurrentFillMusicPlaylistID = 0
            CurrentFillMusicPlaylistName = ""
            UpdatePresenterWindowTitle()
            ' The audience screen goes back to normal mode with no message, so nothing from the
            ' previous show is left on screen.
            CurrentAudienceMainDisplayMode = AudienceMainDisplayMode.Normal
            SetCurrentAudienceMessage("")
            RefreshAudienceMessageList(0)
            RefreshAudienceOutputState()
            RefreshFillMusicCurrentPlaylist()
            RefreshOnlineRequestsTab(True)
            UpdateOnlineRequestsAutoCheckState()
            UpdateSettingsOnlineRequestsVenueCodeLabel()
            UpdateSongbookVenueDisplay()
            LoadSongbookVenueDropDown()
            RefreshVenueManagementTab(CurrentVenueID)
            RefreshSingerQueue(0, "", 0)
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Resumes an existing show. The IDs and venue name are assigned first because the refresh
    ''' calls that follow read them. Unlike a new show, the saved fill queue and the audience
    ''' messages are loaded rather than cleared.
    ''' </summary>
    Private Sub ApplyCurrentShow(ShowSummary As DatabaseHelper.CurrentShowSummary)
        CurrentShowID = ShowSummary.ShowID
        CurrentVenueID = ShowSummary.VenueID
        CurrentVenueName = ShowSummary.VenueName
        RestoreInstallationLibraryStateAfterVenueChange()
        UpdatePresenterWindowTitle()
        RestoreLiveFillQueueForCurrentShow()
        RefreshSingerQueue(0, "", 0)
        RefreshAudienceMessageList(0)
        UpdateLiveAudienceMessagePreview()
        UpdateAudienceMainScreenButtonStates()
        RefreshAudienceOutputState()
        RefreshOnlineRequestsTab(True)
        UpdateOnlineRequestsAutoCheckState()
        UpdateSettingsOnlineRequestsVenueCodeLabel()
        UpdateSongbookVenueDisplay()
        LoadSongbookVenueDropDown()
        RefreshVenueManagementTab(CurrentVenueID)
    End Sub

    ''' <summary>
    ''' Opens the venue picker directly. The result is ignored, so cancelling changes nothing.
    ''' </summary>
    Private Sub cmdTestVenueSelection_Click(sender As Object, e As EventArgs) Handles cmdTestVenueSelection.Click
        StartNewShowFromVenueSelection()
    End Sub

    ''' <summary>
    ''' Splits the host area into an upper part for the audience-screen controls and a lower part
    ''' for the mini player. The mini player's display panel stacks the video player, the lyrics
    ''' image, a text overlay and a QR code, with a ticker in its own table row.
    ''' </summary>
    Private Sub BuildMiniPlayerPanel(HostPanel As Control)
        splLiveRight = New SplitContainer()
        splLiveRight.Name = "splLiveRight"
        splLiveRight.Dock = DockStyle.Fill
        splLiveRight.Orientation = Orientation.Horizontal
        splLiveRight.SplitterWidth = 6
        splLiveRight.IsSplitterFixed = False
        Me.BuildAudienceScreenControlsPanel(splLiveRight.Panel1)

        Dim grpMiniPlayer As New GroupBox With {
            .Text = "Mini Player",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10)
        }

        pnlMiniPlayerDisplay = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Black,
            .Padding = New Padding(0)
        }

        tblMiniPlayerLayout = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .BackColor = Color.Black,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        tblMiniPlayerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        tblMiniPlayerLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        tblMiniPlayerLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))

        picLyrics.Dock = DockStyle.Fill
        picLyrics.SizeMode = PictureBoxSizeMode.Zoom
        picLyrics.BackColor = Color.Black

        ' The player control is added to its parent between BeginInit and EndInit. Its own player
        ' settings are applied only after EndInit.
        PresenterVideoPlayer = New AxWMPLib.AxWindowsMediaPlayer()
        DirectCast(PresenterVideoPlayer, System.ComponentModel.ISupportInitialize).BeginInit()
        PresenterVideoPlayer.Dock = DockStyle.Fill
        PresenterVideoPlayer.Enabled = True
        ' The player starts hidden. ShowPresenterVideo makes it visible when a video is loaded.
        PresenterVideoPlayer.Visible = False
        pnlMiniPlayerDisplay.Controls.Add(PresenterVideoPlayer)
        DirectCast(PresenterVideoPlayer, System.ComponentModel.ISupportInitialize).EndInit()

        PresenterVideoPlayer.uiMode = "none"
        PresenterVideoPlayer.stretchToFit = True
        ' With autoStart off, assigning a URL loads the media but does not play it until play is
        ' called.
        PresenterVideoPlayer.settings.autoStart = False

        ParkPresenterVideoPlayer()

        ' The presenter's play-state handler is attached once, here, when the panel is built.
        AddHandler PresenterVideoPlayer.PlayStateChange, AddressOf PresenterVideoPlayer_PlayStateChange

        lblMiniPlayerOverlay = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .BackColor = Color.Black,
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleCenter,
            .UseMnemonic = False,
            .Font = New Font("Arial Narrow", 18, FontStyle.Bold),
            .Padding = New Padding(14),
            .Text = "",
            .Visible = False
        }

        ' Unlike the other display children, the QR picture box has no Dock setting, so it does
        ' not fill the panel.
        picMiniPlayerQrCode = New PictureBox() With {
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Visible = False,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }

        pnlMiniPlayerTicker = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Black,
            .Visible = False,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }

        lblMiniPlayerTicker = New Label() With {
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .ForeColor = Color.White,
            .UseMnemonic = False,
            .Text = "",
            .TextAlign = ContentAlignment.MiddleLeft
        }

        pnlMiniPlayerTicker.Controls.Add(lblMiniPlayerTicker)

        ' A 20 ms interval gives about 50 ticks per second once the ticker is enabled. It starts
        ' disabled.
        tmrMiniPlayerTicker = New System.Windows.Forms.Timer() With {
            .Interval = 20,
            .Enabled = False
        }
        AddHandler tmrMiniPlayerTicker.Tick, AddressOf tmrMiniPlayerTicker_Tick

        AddHandler pnlMiniPlayerDisplay.Resize, AddressOf pnlMiniPlayerDisplay_Resize
        AddHandler pnlMiniPlayerTicker.Resize, AddressOf pnlMiniPlayerTicker_Resize

        ' The video player was added to this panel earlier. The BringToFront calls that follow
        ' leave the QR code on top, then the overlay, then the lyrics, with the video underneath.
        pnlMiniPlayerDisplay.Controls.Add(picLyrics)
        pnlMiniPlayerDisplay.Controls.Add(lblMiniPlayerOverlay)
        pnlMiniPlayerDisplay.Controls.Add(picMiniPlayerQrCode)

        picLyrics.BringToFront()
        lblMiniPlayerOverlay.BringToFront()
        picMiniPlayerQrCode.BringToFront()

        ' The ticker goes in row 0 and the display panel in row 1 of the single-column table.
        tblMiniPlayerLayout.Controls.Add(pnlMiniPlayerTicker, 0, 0)
        tblMiniPlayerLayout.Controls.Add(pnlMiniPlayerDisplay, 0, 1)

        grpMiniPlayer.Controls.Add(tblMiniPlayerLayout)
        splLiveRight.Panel2.Controls.Add(grpMiniPlayer)
        HostPanel.Controls.Add(splLiveRight)
        ' The group box style is applied only after the group box is in the form's control tree.
        KaraPlayerStyleHelper.ApplyGroupBoxStyle(grpMiniPlayer, KaraPlayerThemeArea.Management)

        ' Sets the initial display state: no overlay text, the ticker settings applied, and the QR
        ' code shown or hidden to match the audience idle background.
        ApplyMiniPlayerAudienceVisualState("", False, False)
        ApplyMiniPlayerTickerSettings()
        ApplyMiniPlayerQrCodeState(GetAudienceIdleBackgroundShouldBeVisible())
    End Sub

    ''' <summary>
    ''' Matches "MP4" after trimming, ignoring case, so " mp4 " is true. Null and values such as
    ''' "MPEG4" give False.
    ''' </summary>
    Private Function IsMp4MediaType(MediaTypeText As String) As Boolean
        Return String.Equals((If(MediaTypeText, "")).Trim(), "MP4", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsCurrentLoadedVideo() As Boolean
        Return IsMp4MediaType(CurrentLoadedMediaType)
    End Function

    ''' <summary>
    ''' Puts the video in front and hides the lyrics image. If the overlay is showing, it is raised
    ''' again so its text stays above the video.
    ''' </summary>
    Private Sub ShowPresenterVideo()
        If PresenterVideoPlayer IsNot Nothing Then
            PresenterVideoPlayer.Dock = DockStyle.Fill
            PresenterVideoPlayer.Visible = True
            PresenterVideoPlayer.BringToFront()
        End If

        If picLyrics IsNot Nothing Then
            picLyrics.Visible = False
        End If

        If lblMiniPlayerOverlay IsNot Nothing AndAlso lblMiniPlayerOverlay.Visible Then
            lblMiniPlayerOverlay.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Parks the video player and brings the lyrics image back to the front. A visible overlay is
    ''' raised again so it stays above the lyrics.
    ''' </summary>
    Private Sub HidePresenterVideo()
        If PresenterVideoPlayer IsNot Nothing Then
            ParkPresenterVideoPlayer()
        End If

        If picLyrics IsNot Nothing Then
            picLyrics.Visible = True
            picLyrics.BringToFront()
        End If

        If lblMiniPlayerOverlay IsNot Nothing AndAlso lblMiniPlayerOverlay.Visible Then
            lblMiniPlayerOverlay.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Errors from the presenter player are swallowed so the audience display stop and the audio
    ''' disposal below still run. Clearing the URL also releases the loaded file.
    ''' </summary>
    Private Sub StopPresenterVideoPlayer()
        Try
            If PresenterVideoPlayer IsNot Nothing Then
                PresenterVideoPlayer.Ctlcontrols.stop()
                PresenterVideoPlayer.URL = ""
                ParkPresenterVideoPlayer()
                PresenterVideoPlayer.settings.mute = False
            End If
        Catch
        End Try

        If AudienceDisplay IsNot Nothing AndAlso (Not AudienceDisplay.IsDisposed) Then
            AudienceDisplay.StopAudienceVideo()
        End If

        DisposeVideoAudio()

        ' Clearing the path and the completion flag means the next video's end of playback is
        ' handled as new.
        SelectedVideoPath = ""
        VideoPlaybackCompletionHandled = False
    End Sub

    ''' <summary>
    ''' Chooses which file to play. A blank or missing path is returned trimmed but unchanged, and a
    ''' normal MP4 is returned as is. A fragmented MP4 is remuxed once by FFmpeg into a cache copy,
    ''' which is reused on later calls. CurrentMp4CompatibilityStatus records which branch was
    ''' taken.
    ''' </summary>
    Private Function ResolveMp4PlaybackPathForKaraPlayer(VideoPath As String) As String
        Dim SourcePath As String

        SourcePath = (If(VideoPath, "")).Trim()

        If String.IsNullOrWhiteSpace(SourcePath) OrElse
           Not File.Exists(SourcePath) Then
            CurrentMp4CompatibilityStatus = "MP4 compatibility: source file missing."
            Return SourcePath
        End If

        If Not Mp4UsesFragmentedContainer(SourcePath) Then
            CurrentMp4CompatibilityStatus = "MP4 compatibility: normal MP4; original file used."
            KaraPlayerDiagnosticsHelper.LogEvent("MP4 compatibility decision: normal MP4; original file used. Source=" & SourcePath)
            Return SourcePath
        End If

        Dim FfmpegPath As String
        Dim CacheFolder As String
        Dim CachedPath As String
        Dim TempPath As String
        Dim FfmpegOutput As String

        FfmpegPath = FindFfmpegExecutable()

        If String.IsNullOrWhiteSpace(FfmpegPath) Then
            CurrentMp4CompatibilityStatus = "MP4 compatibility: fragmented MP4 detected, but FFmpeg was not found."
            ' Without FFmpeg, a fragmented file is refused with an error and not played as is.
            Throw New InvalidOperationException("This MP4 uses fragmented MP4 timing. Windows Media Player can report the wrong duration for this type of file, which can make the graphics drift from the audio." & Environment.NewLine & Environment.NewLine &
                "Install FFmpeg, or place ffmpeg.exe beside KaraPlayer.exe, so KaraPlayer can create a compatible no-quality-loss playback copy.")
        End If

        CacheFolder = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "KaraPlayer",
            "Mp4CompatibilityCache")

        Directory.CreateDirectory(CacheFolder)
        ' Stale cache entries are removed before the lookup. Nothing is preserved at this point
        ' because no target has been chosen yet.
        CleanMp4CompatibilityCache(CacheFolder, "")

        CachedPath = BuildMp4CompatibilityCachePath(SourcePath, CacheFolder)

        KaraPlayerDiagnosticsHelper.LogEvent("MP4 compatibility decision: fragmented MP4 detected. FFmpeg=" & FfmpegPath & "; Source=" & SourcePath & "; Cache=" & CachedPath)

        ' A zero-length file does not count as a cache hit. It is regenerated.
        If File.Exists(CachedPath) AndAlso New FileInfo(CachedPath).Length > 0 Then
            Try
                ' Failing to update the access time does not stop the cached copy from being used.
                File.SetLastAccessTimeUtc(CachedPath, DateTime.UtcNow)
            Catch
            End Try

            CurrentMp4CompatibilityStatus = "MP4 compatibility: using cached remux copy."
            KaraPlayerDiagnosticsHelper.LogEvent("MP4 compatibility cache reused. Source=" & SourcePath & "; Cache=" & CachedPath)

            Return CachedPath
        End If

        ' FFmpeg writes to a temp file that is moved into place only after it is checked. A
        ' partial output therefore never appears at CachedPath as a valid cache entry. The
        ' ".tmp.mp4" ending is the pattern the temp-file cleanup looks for.
        TempPath = CachedPath & ".tmp.mp4"

        Try
            If File.Exists(TempPath) Then
                File.Delete(TempPath)
            End If
        Catch
        End Try

        KaraPlayerDiagnosticsHelper.LogEvent("MP4 compatibility remux starting. Source=" & SourcePath & "; Target=" & CachedPath)
        FfmpegOutput = RunFfmpegMp4Remux(FfmpegPath, SourcePath, TempPath)

        ' Success is judged by a non-empty output file, not by FFmpeg's exit code. FFmpeg's output
        ' text is put into the error message.
        If Not File.Exists(TempPath) OrElse New FileInfo(TempPath).Length = 0 Then
            Throw New InvalidOperationException("KaraPlayer could not create a compatible MP4 playback copy." & Environment.NewLine & Environment.NewLine & FfmpegOutput)
        End If

        ' File.Move fails if the target already exists, so any old copy is deleted first.
        If File.Exists(CachedPath) Then
            File.Delete(CachedPath)
        End If

        File.Move(TempPath, CachedPath)
        CurrentMp4CompatibilityStatus = "MP4 compatibility: created remux copy."
        KaraPlayerDiagnosticsHelper.LogEvent("MP4 compatibility remux complete. Source=" & SourcePath & "; Target=" & CachedPath)
        ' Runs the cleanup again after the new copy exists, passing its path so the copy just made
        ' is preserved.
        CleanMp4CompatibilityCache(CacheFolder, CachedPath)

        Return CachedPath
    End Function

    ''' <summary>
    ''' Runs the three cleanup passes in order: old temp files, old remux copies, then the size
    ''' trim. The path to preserve is made absolute so it can be compared with enumerated file
    ''' names. If it cannot be resolved, it becomes "" and no file is preserved.
    ''' </summary>
    Private Sub CleanMp4CompatibilityCache(CacheFolder As String, PreservePath As String)
        Dim SafePreservePath As String
        Dim NowUtc As Date

        If String.IsNullOrWhiteSpace(CacheFolder) OrElse
           Not Directory.Exists(CacheFolder) Then
            Exit Sub
        End If

        SafePreservePath = (If(PreservePath, "")).Trim()

        Try
            If Not String.IsNullOrWhiteSpace(SafePreservePath) Then
                SafePreservePath = Path.GetFullPath(SafePreservePath)
            End If
        Catch
            SafePreservePath = ""
        End Try

        NowUtc = DateTime.UtcNow

        DeleteOldMp4CompatibilityTempFiles(CacheFolder, SafePreservePath, NowUtc)
        DeleteOldMp4CompatibilityRemuxFiles(CacheFolder, SafePreservePath, NowUtc)
        TrimMp4CompatibilityCacheSize(CacheFolder, SafePreservePath)
    End Sub

    ''' <summary>
    ''' Deletes leftover temp files whose last write is at least Mp4CompatibilityCacheTempMaxAgeDays
    ''' old. For example, with a 1-day limit, a file written 30 hours ago is 1.25 days old and is
    ''' deleted. A failure on one file, such as a lock, skips only that file.
    ''' </summary>
    Private Sub DeleteOldMp4CompatibilityTempFiles(CacheFolder As String, PreserveFullPath As String, NowUtc As Date)
        Dim DeletedCount As Integer
        DeletedCount = 0

        For Each TempFile In Directory.EnumerateFiles(CacheFolder, "*.tmp.mp4", SearchOption.TopDirectoryOnly)
            If PathsMatch(TempFile, PreserveFullPath) Then
                Continue For
            End If

            Try
                Dim Info As New FileInfo(TempFile)

                If (NowUtc - Info.LastWriteTimeUtc).TotalDays < Mp4CompatibilityCacheTempMaxAgeDays Then
                    Continue For
                End If

                Info.Delete()
                DeletedCount = DeletedCount + 1
            Catch
            End Try
        Next

        ' A log entry is written only when at least one file was removed.
        If DeletedCount > 0 Then
            KaraPlayerDiagnosticsHelper.LogEvent("MP4 compatibility cache cleanup removed " & DeletedCount.ToString() & " stale temporary file(s).")
        End If
    End Sub

End Class

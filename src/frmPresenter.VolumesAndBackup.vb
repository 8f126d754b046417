' Builds and drives two settings surfaces of the presenter form: a modal dialog for the karaoke
' and fill-music volume levels, and a Backup / Restore group added to the settings tab. Each
' volume row comes from BuildVolumeDialogRow, whose slider callback writes the shared volume
' field, mirrors it onto the main form's slider and reapplies audio at once; saving happens only
' after the dialog closes. The backup group's buttons are form fields wired to the click handlers,
' which refuse to run during playback, disable buttons while working, report progress through the
' shared status label and read the backup folder from DatabaseHelper. A successful restore ends
' the application.
Imports System.IO

Partial Public Class frmPresenter

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows the volume dialog modally over this form. Slider moves take effect immediately through
    ''' the row callbacks, so closing the dialog undoes nothing; the values are persisted once,
    ''' after the dialog is disposed.
    ''' </summary>
    Private Sub ShowPlaybackVolumesDialog()

        ' The Using disposes the dialog and all its child controls when ShowDialog returns, which
        ' is why the save call sits after End Using and touches no dialog control.
        Using VolumeDialog As New Form With {.Text = "KaraPlayer Volumes", .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}

            VolumeDialog.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
            ' ClientSize sets the inner area, while MinimumSize measures the whole window
            ' including border and caption, so the two pairs differ.
            VolumeDialog.ClientSize = New Size(610, 245)
            VolumeDialog.MinimumSize = New Size(626, 284)
            VolumeDialog.Font = New Font("Arial Narrow", 12, FontStyle.Regular)

            ' Four rows: two fixed 58-pixel slider rows, a hint label taking the remaining height,
            ' and a fixed 48-pixel row for the Close button.
            Dim TableLayoutPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(18), .Margin = New Padding(0)}

            TableLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
            TableLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
            TableLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            TableLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))

            ' The lambda runs on every slider change, not only on close: it updates the stored
            ' percentage, keeps the main form's karaoke slider in step if that slider exists, and
            ' pushes the level to whatever audio is active. The field is read here once, as the
            ' row's starting value.
            Dim KaraokeTableLayoutPanel As TableLayoutPanel = BuildVolumeDialogRow("Karaoke volume:", KaraokePlaybackVolumePercent, Sub(NewValue)
                                                                                                                                          KaraokePlaybackVolumePercent = NewValue

                                                                                                                                          If trkKaraokePlaybackVolume IsNot Nothing Then

                                                                                                                                              ' Guarded because the main-form slider may not have
                                                                                                                                              ' been created yet.
                                                                                                                                              trkKaraokePlaybackVolume.Value = NewValue

                                                                                                                                          End If

                                                                                                                                          ApplyPlaybackVolumeSettingsToActiveAudio()
                                                                                                                                      End Sub)

            ' Same pattern as the karaoke row, writing the fill-music field and slider instead.
            Dim FillMusicTableLayoutPanel As TableLayoutPanel = BuildVolumeDialogRow("Fill music volume:", FillMusicPlaybackVolumePercent, Sub(NewValue)
                                                                                                                                                FillMusicPlaybackVolumePercent = NewValue

                                                                                                                                                If trkFillMusicPlaybackVolume IsNot Nothing Then

                                                                                                                                                    trkFillMusicPlaybackVolume.Value = NewValue

                                                                                                                                                End If

                                                                                                                                                ApplyPlaybackVolumeSettingsToActiveAudio()
                                                                                                                                            End Sub)

            Dim lblVolumeHints As New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = "Saved for future shows. 0% mutes the source.", .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial Narrow", 11, FontStyle.Regular), .Margin = New Padding(0)}

            Dim cmdClose As New Button()
            cmdClose.Text = "Close"
            cmdClose.Dock = DockStyle.Right
            cmdClose.Width = 125
            cmdClose.Height = 40
            ' DialogResult OK makes a click close the modal dialog without any Click handler.
            cmdClose.DialogResult = DialogResult.OK
            cmdClose.Margin = New Padding(0, 4, 0, 0)

            TableLayoutPanel.Controls.Add(KaraokeTableLayoutPanel, 0, 0)
            TableLayoutPanel.Controls.Add(FillMusicTableLayoutPanel, 0, 1)

            TableLayoutPanel.Controls.Add(lblVolumeHints, 0, 2)
            TableLayoutPanel.Controls.Add(cmdClose, 0, 3)

            VolumeDialog.Controls.Add(TableLayoutPanel)

            ' Pointing both AcceptButton and CancelButton at the same button makes Enter and Esc
            ' both close the dialog; the result is ignored either way.
            VolumeDialog.AcceptButton = cmdClose
            VolumeDialog.CancelButton = cmdClose

            ' Styling is applied only after every control has been added, so the finished tree is
            ' in place when it runs.
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(VolumeDialog, KaraPlayerThemeArea.Management)

            ' Passing Me makes this form the owner, so CenterParent centres the dialog over it and
            ' this form is blocked until the dialog closes.
            VolumeDialog.ShowDialog(Me)

        End Using

        ' Runs however the dialog was closed, including the window's close box, so whatever level
        ' the sliders reached is what gets saved.
        SavePlaybackVolumeSettings()

    End Sub

    ''' <summary>
    ''' Builds one description, slider and percentage row and returns it unattached. InitialValue
    ''' must lie between 0 and 100, since a TrackBar rejects a Value outside its Minimum and Maximum
    ''' with an exception. ValueChangedAction may be Nothing, in which case the row only updates its
    ''' own percentage label.
    ''' </summary>
    Private Function BuildVolumeDialogRow(Description As String, InitialValue As Integer, ValueChangedAction As Action(Of Integer)) As TableLayoutPanel

        Dim volumeTrackBar As TrackBar
        Dim lblVolumeValue As Label

        Dim VolumeDialogRowTableLayoutPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Margin = New Padding(0)}

        ' Columns: a fixed 155 pixels for the description, the slider takes the rest, and a fixed
        ' 70 pixels for the right-aligned percentage text.
        VolumeDialogRowTableLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 155))
        VolumeDialogRowTableLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        VolumeDialogRowTableLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))

        ' Volume label 
        Dim lblVolumeDescription As Label = New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = Description, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0)}
        ' Volume track bar 
        volumeTrackBar = New TrackBar With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 100, .SmallChange = 1, .LargeChange = 5, .TickFrequency = 10, .Value = InitialValue, .Margin = New Padding(0, 2, 8, 2)}
        ' Volume value label
        lblVolumeValue = New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = InitialValue.ToString() & "%", .TextAlign = ContentAlignment.MiddleRight, .Margin = New Padding(0)}

        ' The handler is attached after Value was set in the initializer, so building the row does
        ' not fire the callback; only later changes do. Example: dragging to 35 shows "35%" and
        ' passes 35 to the callback.
        AddHandler volumeTrackBar.ValueChanged, Sub(sender, e)

                                                    Dim TrackBarValue As Integer

                                                    TrackBarValue = CType(sender, TrackBar).Value

                                                    ' The captured label belongs to this row only, since
                                                    ' each call builds its own locals.
                                                    lblVolumeValue.Text = TrackBarValue.ToString & "%"

                                                    If ValueChangedAction IsNot Nothing Then

                                                        ValueChangedAction(TrackBarValue)

                                                    End If

                                                End Sub

        VolumeDialogRowTableLayoutPanel.Controls.Add(lblVolumeDescription, 0, 0)
        VolumeDialogRowTableLayoutPanel.Controls.Add(volumeTrackBar, 1, 0)
        VolumeDialogRowTableLayoutPanel.Controls.Add(lblVolumeValue, 2, 0)

        Return VolumeDialogRowTableLayoutPanel

    End Function

    ''' <summary>
    ''' Adds the Backup / Restore group to the settings tab, guarded by
    ''' BackupRestoreSettingsPanelBuilt so the body runs at most once per form. The buttons and
    ''' status label are kept in form fields because the click handlers and
    ''' SetBackupRestoreResetButtonsEnabled reach them later.
    ''' </summary>
    Private Sub BuildBackupRestoreSettingsPanel()

        Dim BackupRestoreSettingsGroupBox As GroupBox

        If BackupRestoreSettingsPanelBuilt = True Then

            Return

        End If

        BackupRestoreSettingsPanelBuilt = True

        If tabSettings Is Nothing = True Then

            Return

        End If

        ' AutoScroll lets the tab scroll to panels placed below its visible height, such as this
        ' group with its fixed top of 350.
        tabSettings.AutoScroll = True

        BackupRestoreSettingsGroupBox = New GroupBox()

        With BackupRestoreSettingsGroupBox

            .Name = "grpBackupRestoreSettings"
            .Text = "Backup / Restore"
            ' Fixed position with top/left anchoring: the group neither moves nor stretches with
            ' the tab on its own; its width comes from GetSettingsPanelPreferredWidth at build
            ' time.
            .Location = New Point(8, 350)
            .Size = New Size(GetSettingsPanelPreferredWidth(), 185)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
            .Padding = New Padding(14, 18, 14, 14)
            .Margin = New Padding(8)
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)

        End With

        With BackupRestoreSettingsGroupBox

            ' Three rows: 38 pixels for the description, 54 for the button strip, and the rest for
            ' the status text.
            Dim BackupRestoreSettingsTableLayoutPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(0), .Margin = New Padding(0)}

            BackupRestoreSettingsTableLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
            BackupRestoreSettingsTableLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
            BackupRestoreSettingsTableLayoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim lblBackupRestoreSettings As New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = "Create backups or restore a previous KaraPlayer database.", .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial Narrow", 12, FontStyle.Regular), .Padding = New Padding(0, 2, 0, 2), .Margin = New Padding(0)}

            ' WrapContents False keeps the four buttons on one line; with AutoScroll off, buttons
            ' beyond the panel's width are cut off rather than wrapping or scrolling.
            Dim ButtonsFlowLayoutPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .AutoScroll = False, .Padding = New Padding(0, 8, 0, 0), .Margin = New Padding(0)}

            cmdBackupKaraPlayer = New Button With {.Text = "Backup", .Width = 175, .Height = 42, .Margin = New Padding(0, 0, 12, 0), .Font = New Font("Arial Narrow", 12, FontStyle.Regular), .Padding = New Padding(0), .TextAlign = ContentAlignment.MiddleCenter, .AutoSize = False}
            cmdRestoreKaraPlayer = New Button With {.Text = "Restore KaraPlayer", .Width = 180, .Height = 42, .Margin = New Padding(0, 0, 12, 0), .Font = New Font("Arial Narrow", 12, FontStyle.Regular), .Padding = New Padding(0), .TextAlign = ContentAlignment.MiddleCenter, .AutoSize = False}
            cmdChooseKaraPlayerBackupFolder = New Button With {.Text = "Choose Folder", .Width = 200, .Height = 42, .Margin = New Padding(0, 0, 12, 0), .Font = New Font("Arial Narrow", 12, FontStyle.Regular), .Padding = New Padding(0), .TextAlign = ContentAlignment.MiddleCenter, .AutoSize = False}
            cmdOpenKaraPlayerBackupFolder = New Button With {.Text = "Open Folder", .Width = 185, .Height = 42, .Margin = New Padding(0, 0, 12, 0), .Font = New Font("Arial Narrow", 12, FontStyle.Regular), .Padding = New Padding(0), .TextAlign = ContentAlignment.MiddleCenter, .AutoSize = False}

            AddHandler cmdBackupKaraPlayer.Click, AddressOf cmdBackupKaraPlayer_Click
            AddHandler cmdRestoreKaraPlayer.Click, AddressOf cmdRestoreKaraPlayer_Click
            AddHandler cmdChooseKaraPlayerBackupFolder.Click, AddressOf cmdChooseKaraPlayerBackupFolder_Click
            AddHandler cmdOpenKaraPlayerBackupFolder.Click, AddressOf cmdOpenKaraPlayerBackupFolder_Click

            ButtonsFlowLayoutPanel.Controls.Add(cmdBackupKaraPlayer)
            ButtonsFlowLayoutPanel.Controls.Add(cmdRestoreKaraPlayer)
            ButtonsFlowLayoutPanel.Controls.Add(cmdChooseKaraPlayerBackupFolder)
            ButtonsFlowLayoutPanel.Controls.Add(cmdOpenKaraPlayerBackupFolder)

            ' The status label starts by showing the backup folder read from DatabaseHelper; the
            ' click handlers later overwrite it with progress and results.
            lblKaraPlayerBackupStatus = New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = "Backup folder: " & DatabaseHelper.GetDefaultBackupFolder(), .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Arial Narrow", 12, FontStyle.Regular), .Padding = New Padding(0, 6, 0, 6), .Margin = New Padding(0), .Tag = "Status"}

            BackupRestoreSettingsTableLayoutPanel.Controls.Add(lblBackupRestoreSettings, 0, 0)
            BackupRestoreSettingsTableLayoutPanel.Controls.Add(ButtonsFlowLayoutPanel, 0, 1)
            BackupRestoreSettingsTableLayoutPanel.Controls.Add(lblKaraPlayerBackupStatus, 0, 2)

            .Controls.Add(BackupRestoreSettingsTableLayoutPanel)
            ' The group is placed on the tab before styling, so the styling pass sees it inside
            ' its final parent.
            tabSettings.Controls.Add(BackupRestoreSettingsGroupBox)

            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(BackupRestoreSettingsGroupBox, KaraPlayerThemeArea.Management)

            ' BringToFront puts the group at the top of the tab's z-order, so it draws over any
            ' other control overlapping its rectangle.
            BackupRestoreSettingsGroupBox.BringToFront()

        End With

        ' Both calls come after the group is on the tab, so they run with it already in place.
        EnsureSettingsTabResizeHandler()

        ShiftSettingsPanelsForAudioOutput()

    End Sub

    ''' <summary>
    ''' Sets Enabled on all five backup, restore, folder and factory-reset buttons together; each is
    ''' null-checked because any of them may not have been created yet.
    ''' </summary>
    Private Sub SetBackupRestoreResetButtonsEnabled(ButtonsEnabled As Boolean)

        If cmdBackupKaraPlayer IsNot Nothing Then cmdBackupKaraPlayer.Enabled = ButtonsEnabled

        If cmdRestoreKaraPlayer IsNot Nothing Then cmdRestoreKaraPlayer.Enabled = ButtonsEnabled

        If cmdChooseKaraPlayerBackupFolder IsNot Nothing Then cmdChooseKaraPlayerBackupFolder.Enabled = ButtonsEnabled

        If cmdOpenKaraPlayerBackupFolder IsNot Nothing Then cmdOpenKaraPlayerBackupFolder.Enabled = ButtonsEnabled

        If cmdFactoryResetKaraPlayer IsNot Nothing Then cmdFactoryResetKaraPlayer.Enabled = ButtonsEnabled

    End Sub

    ''' <summary>
    ''' Lets the user pick a new backup folder, stores it through DatabaseHelper and refreshes the
    ''' status label. Cancelling the picker changes nothing.
    ''' </summary>
    Private Sub cmdChooseKaraPlayerBackupFolder_Click(sender As Object, e As EventArgs)

        Using FolderPicker As New FolderBrowserDialog

            FolderPicker.Description = "Choose the folder where KaraPlayer backups will be saved."
            FolderPicker.ShowNewFolderButton = True

            Dim CurrentBackupFolder As String = DatabaseHelper.GetDefaultBackupFolder()

            ' The current folder is preselected only when it still exists on disk; otherwise the
            ' picker opens at its own default.
            If Directory.Exists(CurrentBackupFolder) = True Then

                FolderPicker.SelectedPath = CurrentBackupFolder

            End If

            If FolderPicker.ShowDialog(Me) <> DialogResult.OK Then

                Return

            End If

            Dim ChosenBackupFolder As String

            ' GetFullPath turns the picked path into an absolute, normalised form before it is
            ' stored.
            ChosenBackupFolder = Path.GetFullPath(FolderPicker.SelectedPath)

            DatabaseHelper.SaveDefaultBackupFolder(ChosenBackupFolder)

            If lblKaraPlayerBackupStatus IsNot Nothing Then

                ' The label re-reads the folder from DatabaseHelper instead of using
                ' ChosenBackupFolder, so it shows the value as stored.
                lblKaraPlayerBackupStatus.Text = "Backup folder: " & DatabaseHelper.GetDefaultBackupFolder()

            End If

            frmKaraPlayerDialog.ShowInformation(Me, "Backup Folder Updated", "KaraPlayer backups will now be saved here:" & Environment.NewLine & Environment.NewLine & ChosenBackupFolder, "OK")

        End Using

    End Sub

    ''' <summary>
    ''' Replaces the current database with a chosen backup file. The steps run in a fixed order:
    ''' refuse while any audio plays, pick a file, validate it, confirm, make a safety backup,
    ''' restore, then exit the application. Any failure up to and including the safety backup stops
    ''' before RestoreKaraPlayerBackup is called.
    ''' </summary>
    Private Sub cmdRestoreKaraPlayer_Click(sender As Object, e As EventArgs)

        If IsKaraokePlaybackActive() = True OrElse IsFillMusicPlaying() = True Then

            frmKaraPlayerDialog.ShowWarning(Me, "Restore Not Available", "Stop karaoke playback and fill music before restoring a backup.", "OK")

            Return

        End If

        Dim BackupFilePath As String = ""
        Dim ValidationError As String

        ' The file dialog is disposed as soon as the path is read, before the slower validation
        ' and restore work begins.
        Using RestoreFileDialog As New OpenFileDialog

            RestoreFileDialog.Title = "Restore KaraPlayer Backup"
            RestoreFileDialog.Filter = "KaraPlayer Backup Files (*.karabackup)|*.karabackup|All Files (*.*)|*.*"
            RestoreFileDialog.InitialDirectory = DatabaseHelper.GetDefaultBackupFolder()
            RestoreFileDialog.CheckFileExists = True
            RestoreFileDialog.CheckPathExists = True

            If RestoreFileDialog.ShowDialog(Me) <> DialogResult.OK Then

                Return

            End If

            BackupFilePath = RestoreFileDialog.FileName

        End Using

        ' An empty result means the file passed validation; any other text is the message shown to
        ' the user. In VB a Nothing string also compares equal to "", so Nothing counts as valid
        ' too.
        ValidationError = DatabaseHelper.ValidateKaraPlayerBackup(BackupFilePath)

        If ValidationError <> "" Then

            frmKaraPlayerDialog.ShowError(Me, "Invalid Backup", ValidationError, "OK")

            Return

        End If

        Dim Confirmed As Boolean

        Confirmed = frmKaraPlayerDialog.ShowConfirmation(Me, "Restore KaraPlayer Backup", "Restoring a backup will replace the current KaraPlayer database." & Environment.NewLine & Environment.NewLine & "This affects singers, venues, queues, history, settings, song catalogue, online request records and fill music playlists." & Environment.NewLine & Environment.NewLine & "KaraPlayer will first make a safety backup of the current database." & Environment.NewLine & Environment.NewLine & "Continue?", "Restore Backup", "Cancel", KaraPlayerDialogIcon.Warning)

        If Confirmed = False Then

            Return

        End If

        ' Inside the Try, each Return still runs the Finally block, so the four buttons are
        ' re-enabled on every exit path, including after a failed safety backup or restore.
        Try

            If cmdBackupKaraPlayer IsNot Nothing Then cmdBackupKaraPlayer.Enabled = False
            If cmdRestoreKaraPlayer IsNot Nothing Then cmdRestoreKaraPlayer.Enabled = False
            If cmdChooseKaraPlayerBackupFolder IsNot Nothing Then cmdChooseKaraPlayerBackupFolder.Enabled = False
            If cmdOpenKaraPlayerBackupFolder IsNot Nothing Then cmdOpenKaraPlayerBackupFolder.Enabled = False

            If lblKaraPlayerBackupStatus IsNot Nothing Then

                lblKaraPlayerBackupStatus.Text = "Creating safety backup before restore..."
                ' Refresh forces an immediate repaint, since the backup runs on the UI thread and
                ' the label would otherwise not redraw until the handler returns.
                lblKaraPlayerBackupStatus.Refresh()

            End If

            Dim SafetyBackupResult As DatabaseHelper.KaraPlayerBackupResult

            ' The safety backup is written to the path built by BuildDefaultBackupFilePath. If it
            ' fails, the restore is abandoned before the selected file is applied.
            SafetyBackupResult = DatabaseHelper.CreateKaraPlayerBackup(DatabaseHelper.BuildDefaultBackupFilePath())

            If SafetyBackupResult.Success = False Then

                frmKaraPlayerDialog.ShowError(Me, "Restore Cancelled", "KaraPlayer could not create a safety backup, so the restore has been cancelled." & Environment.NewLine & Environment.NewLine & SafetyBackupResult.Message, "OK")

                If lblKaraPlayerBackupStatus IsNot Nothing Then

                    lblKaraPlayerBackupStatus.Text = "Restore cancelled. Safety backup failed."

                End If

                Return

            End If

            If lblKaraPlayerBackupStatus IsNot Nothing Then

                lblKaraPlayerBackupStatus.Text = "Restoring selected backup..."
                lblKaraPlayerBackupStatus.Refresh()

            End If

            Dim RestoreResult As DatabaseHelper.KaraPlayerBackupResult

            RestoreResult = DatabaseHelper.RestoreKaraPlayerBackup(BackupFilePath)

            If RestoreResult.Success = False Then

                ' The safety backup is known to have succeeded by this point, so its path is
                ' reported to let the user get back to the previous state.
                frmKaraPlayerDialog.ShowError(Me, "Restore Error", RestoreResult.Message & Environment.NewLine & Environment.NewLine & "A safety backup was created here:" & Environment.NewLine & SafetyBackupResult.BackupFilePath, "OK")

                If lblKaraPlayerBackupStatus IsNot Nothing Then

                    lblKaraPlayerBackupStatus.Text = "Restore failed. Safety backup created: " & SafetyBackupResult.BackupFilePath

                End If

                Return

            End If

            If lblKaraPlayerBackupStatus IsNot Nothing Then

                lblKaraPlayerBackupStatus.Text = "Restore complete. KaraPlayer will now close."
                lblKaraPlayerBackupStatus.Refresh()

            End If

            frmKaraPlayerDialog.ShowInformation(Me, "Restore Complete", "The backup has been restored." & Environment.NewLine & Environment.NewLine & "A safety backup of the previous database was created here:" & Environment.NewLine & SafetyBackupResult.BackupFilePath & Environment.NewLine & Environment.NewLine & "KaraPlayer will now close. Please reopen it before continuing.", "OK")

            ' The flag is set before Application.Exit so it is already in place when closing
            ' begins; the message above tells the user the application must be reopened after a
            ' restore.
            AllowApplicationCloseWithoutShowPrompt = True

            ' Application.Exit closes the forms and then returns, so the Finally block still runs
            ' afterwards and re-enables the buttons.
            Application.Exit()

        Catch ex As Exception

            If lblKaraPlayerBackupStatus IsNot Nothing Then

                lblKaraPlayerBackupStatus.Text = "Restore failed."

            End If

            frmKaraPlayerDialog.ShowError(Me, "Restore Error", "KaraPlayer could not restore the backup." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")

        Finally

            If cmdBackupKaraPlayer IsNot Nothing Then cmdBackupKaraPlayer.Enabled = True
            If cmdRestoreKaraPlayer IsNot Nothing Then cmdRestoreKaraPlayer.Enabled = True
            If cmdChooseKaraPlayerBackupFolder IsNot Nothing Then cmdChooseKaraPlayerBackupFolder.Enabled = True
            If cmdOpenKaraPlayerBackupFolder IsNot Nothing Then cmdOpenKaraPlayerBackupFolder.Enabled = True

        End Try

    End Sub

    ''' <summary>
    ''' Writes a backup of the current database to the path from BuildDefaultBackupFilePath. Like
    ''' restore, it refuses during playback, and when a show is active it asks first because the
    ''' backup captures that show's live state. Only the Backup button is disabled while it runs.
    ''' </summary>
    Private Sub cmdBackupKaraPlayer_Click(sender As Object, e As EventArgs)

        If IsKaraokePlaybackActive() = True OrElse IsFillMusicPlaying() = True Then

            frmKaraPlayerDialog.ShowWarning(Me, "Backup Not Available", "Stop karaoke playback and fill music before creating a backup.", "OK")

            Return

        End If

        ' A CurrentShowID above zero is treated as an active show; zero or negative skips the
        ' confirmation.
        If CurrentShowID > 0 Then

            Dim ContinueWithBackup As Boolean

            ContinueWithBackup = frmKaraPlayerDialog.ShowConfirmation(Me, "Backup Active Show", "A show is currently active." & Environment.NewLine & Environment.NewLine & "This backup will include the current show, singer queue, online requests, settings, singers, history and song catalogue." & Environment.NewLine & Environment.NewLine & "It will not back up your actual karaoke MP3/CDG files." & Environment.NewLine & Environment.NewLine & "Continue?", "Create Backup", "Cancel", KaraPlayerDialogIcon.Question)

            If ContinueWithBackup = False Then

                Return

            End If

        End If

        Try

            If cmdBackupKaraPlayer IsNot Nothing Then cmdBackupKaraPlayer.Enabled = False
            If lblKaraPlayerBackupStatus IsNot Nothing Then

                lblKaraPlayerBackupStatus.Text = "Creating backup..."
                lblKaraPlayerBackupStatus.Refresh()

            End If

            Dim BackupResult As DatabaseHelper.KaraPlayerBackupResult

            BackupResult = DatabaseHelper.CreateKaraPlayerBackup(DatabaseHelper.BuildDefaultBackupFilePath())

            ' Failure can arrive two ways: a result with Success False, handled here with its own
            ' message, or an exception, handled by the Catch with the exception's message.
            If BackupResult.Success = False Then

                If lblKaraPlayerBackupStatus IsNot Nothing Then

                    lblKaraPlayerBackupStatus.Text = "Backup failed."

                End If

                frmKaraPlayerDialog.ShowError(Me, "Backup Error", BackupResult.Message, "OK")

                Return

            End If

            If lblKaraPlayerBackupStatus IsNot Nothing Then

                ' On success the status label switches from the folder to the path of the file
                ' just written.
                lblKaraPlayerBackupStatus.Text = "Last backup: " & BackupResult.BackupFilePath

            End If

            frmKaraPlayerDialog.ShowInformation(Me, "Backup Complete", "KaraPlayer backup created successfully." & Environment.NewLine & Environment.NewLine & BackupResult.BackupFilePath, "OK")

        Catch ex As Exception

            If lblKaraPlayerBackupStatus IsNot Nothing Then

                lblKaraPlayerBackupStatus.Text = "Backup failed."

            End If

            frmKaraPlayerDialog.ShowError(Me, "Backup Error", "KaraPlayer could not create the backup." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")

        Finally

            ' Runs after any exit from the Try, including the early Return on failure.
            If cmdBackupKaraPlayer IsNot Nothing Then cmdBackupKaraPlayer.Enabled = True

        End Try

    End Sub

    ''' <summary>
    ''' Opens the backup folder in the desktop's file browser, creating it first if missing so the
    ''' shell has a real folder to open. Errors from either step are shown in a dialog instead of
    ''' propagating.
    ''' </summary>
    Private Sub cmdOpenKaraPlayerBackupFolder_Click(sender As Object, e As EventArgs)

        Try

            Dim BackupFolder As String

            BackupFolder = DatabaseHelper.GetDefaultBackupFolder()

            If Directory.Exists(BackupFolder) = False Then

                Directory.CreateDirectory(BackupFolder)

            End If

            ' UseShellExecute True makes the shell open a directory path with its default handler
            ' rather than trying to run it as a program.
            StartInShell(New ProcessStartInfo With {.FileName = BackupFolder, .UseShellExecute = True})

        Catch ex As Exception

            frmKaraPlayerDialog.ShowError(Me, "Backup Folder Error", "KaraPlayer could not open the backup folder." & Environment.NewLine & Environment.NewLine & ex.Message, "OK")

        End Try

    End Sub

    ''' <summary>
    ''' Opens a folder or URL in the desktop's default handler. Mono's shell execution never reaches
    ''' the Linux desktop, so under Mono the folder or URL is handed to xdg-open instead.
    ''' </summary>
    Private Shared Sub StartInShell(Info As ProcessStartInfo)

        ' The path is wrapped in double quotes so a folder containing spaces reaches xdg-open as
        ' one argument; UseShellExecute False starts xdg-open directly as a process.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Info = New ProcessStartInfo("xdg-open", """" & Info.FileName & """") With {.UseShellExecute = False}
        ' The started Process is neither kept nor waited on; the call returns once the launch
        ' succeeds or throws.
        Process.Start(Info)

    End Sub

End Class

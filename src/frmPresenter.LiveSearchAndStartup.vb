' Part of the presenter form that drives the live song search grid, loads MP3+CDG karaoke tracks,
' and builds the whole presenter at startup. The search grid's current sort column name and
' direction are shared state: the comparer uses them to order rows and the glyph routine uses them
' to show which header is active. Enter, double-click and the right-click menu all reach the same
' add-to-queue path, which needs an active show and a bound TrackSearchResult row. A loaded MP3
' flows from a file reader through a SoundTouch processing stream and a monitor provider into the
' wave output device. The Load handler initialises the database before any setting is read, then
' builds each tab in a fixed order behind a startup overlay while layout is suspended.
Option Strict On
Option Explicit On

#Region "Imports"

Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Diagnostics.Process
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports NAudio.Dsp
Imports NAudio.Wave
Imports QRCoder
Imports SoundTouch.Net.NAudioSupport

Imports WMPLib

#End Region

Partial Public Class frmPresenter
    Inherits Form

#Region "Live singer queue performance helpers"

    ''' <summary>
    ''' The primary key comes from CurrentLiveSearchSortColumnName, and any name not listed below
    ''' sorts by Artist. Ties then fall through Artist, Title, DiscCode and media type in that fixed
    ''' order. For example, sorting by Title with two "Crazy" rows by "Cline" and "Aerosmith" gives
    ''' a Title result of 0, so the Artist step puts Aerosmith first.
    ''' </summary>
    Private Function CompareLiveSearchTracks(FirstTrack As TrackSearchResult, SecondTrack As TrackSearchResult) As Integer
        Dim Result As Integer

        Select Case CurrentLiveSearchSortColumnName
            Case "DiscCode"
                Result = CompareLiveSearchText(FirstTrack.DiscCode, SecondTrack.DiscCode)

            Case "MediaTypeForPresenter"
                Result = CompareLiveSearchText(FirstTrack.MediaTypeForPresenter, SecondTrack.MediaTypeForPresenter)

            Case "Title"
                Result = CompareLiveSearchText(FirstTrack.Title, SecondTrack.Title)

            Case Else
                Result = CompareLiveSearchText(FirstTrack.Artist, SecondTrack.Artist)
        End Select

        ' When the primary key is already Artist, this repeat comparison returns 0 again and
        ' passes straight to the Title step.
        If Result = 0 Then
            Result = CompareLiveSearchText(FirstTrack.Artist, SecondTrack.Artist)
        End If

        If Result = 0 Then
            Result = CompareLiveSearchText(FirstTrack.Title, SecondTrack.Title)
        End If

        If Result = 0 Then
            Result = CompareLiveSearchText(FirstTrack.DiscCode, SecondTrack.DiscCode)
        End If

        If Result = 0 Then
            Result = CompareLiveSearchText(FirstTrack.MediaTypeForPresenter, SecondTrack.MediaTypeForPresenter)
        End If

        ' The negation comes after every tie-breaker, so descending order reverses the whole
        ' ordering, ties included. In the example above, descending puts Cline first.
        If Not CurrentLiveSearchSortAscending Then
            Result = -Result
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Nothing is treated as an empty string, so a missing field sorts before any text when
    ''' ascending. The comparison is culture-aware and ignores case, so "abba" and "ABBA" compare
    ''' equal and the next tie-breaker decides.
    ''' </summary>
    Private Function CompareLiveSearchText(FirstText As String, SecondText As String) As Integer
        Return StringComparer.CurrentCultureIgnoreCase.Compare(If(FirstText, ""), If(SecondText, ""))
    End Function

    ''' <summary>
    ''' Every header glyph is cleared first, so at most one column shows an arrow. No arrow appears
    ''' if the sort name is not a grid column, or if that column is NotSortable, as TrackID is.
    ''' </summary>
    Private Sub UpdateLiveSearchSortGlyph()

        For Each Column As DataGridViewColumn In grdLiveSearchResults.Columns
            Column.HeaderCell.SortGlyphDirection = SortOrder.None
        Next

        If grdLiveSearchResults.Columns.Contains(CurrentLiveSearchSortColumnName) Then

            Dim SortedColumn As DataGridViewColumn = grdLiveSearchResults.Columns(CurrentLiveSearchSortColumnName)

            If SortedColumn.SortMode <> DataGridViewColumnSortMode.NotSortable Then
                If CurrentLiveSearchSortAscending Then
                    SortedColumn.HeaderCell.SortGlyphDirection = SortOrder.Ascending
                Else
                    SortedColumn.HeaderCell.SortGlyphDirection = SortOrder.Descending
                End If
            End If

        End If

    End Sub

#End Region

#Region "Karaoke playback helpers"

    ''' <summary>
    ''' If the dialog is cancelled, the currently loaded track is left untouched. The chosen file is
    ''' always passed as "MP3G".
    ''' </summary>
    Private Sub cmdSelectTrack_Click(sender As Object, e As EventArgs) Handles cmdSelectTrack.Click

        Using OpenFileDialog As New OpenFileDialog

            OpenFileDialog.Title = "Select Karaoke MP3 Track"
            OpenFileDialog.Filter = "MP3 Audio Files (*.mp3)|*.mp3"
            OpenFileDialog.Multiselect = False

            If OpenFileDialog.ShowDialog <> DialogResult.OK Then
                Exit Sub
            End If

            LoadTrack(OpenFileDialog.FileName, "MP3G")

        End Using

    End Sub

    ''' <summary>
    ''' An MP4 media type or a ".mp4" extension sends the file to the video loader before any audio
    ''' is torn down. Otherwise the previous audio is disposed, and the CDG path is the MP3 path
    ''' with its extension swapped, so "D:\Songs\ABC01.mp3" pairs with "D:\Songs\ABC01.cdg".
    ''' </summary>
    Private Sub LoadTrack(Mp3Path As String, Optional MediaType As String = "MP3G")

        If IsMp4MediaType(MediaType) OrElse String.Equals(Path.GetExtension(Mp3Path), ".mp4", StringComparison.OrdinalIgnoreCase) Then
            LoadVideoTrack(Mp3Path)
            Exit Sub
        End If

        Try
            DisposeAudio()
            PrepareTimingBeforeLoad(Mp3Path, Nothing)
            CurrentLoadedMediaType = "MP3G"
            SelectedVideoPath = ""
            HidePresenterVideo()
            SelectedMp3Path = Mp3Path
            SelectedCdgPath = Path.ChangeExtension(SelectedMp3Path, ".cdg")

            ' Each stage wraps the one before it: the file reader, then the SoundTouch stream,
            ' then the monitor provider. The output device is initialised with the outermost
            ' stage, so every sample it plays passes through all three. Volume is set directly on
            ' the reader.
            AudioReader = New AudioFileReader(SelectedMp3Path)
            AudioReader.Volume = GetKaraokePlaybackVolumeScalar()
            ApplyKaraokeAudioBoundaryInfo(SelectedMp3Path)
            AudioProcessingStream = New SoundTouchWaveStream(AudioReader)
            ApplyCurrentAudioAdjustments()

            KaraokeAudioMonitor = New KaraokeAudioMonitorWaveProvider(AudioProcessingStream)
            AudioOutput = CreateKaraokeWaveOutEvent()
            ' A new output device is created on each load, so the PlaybackStopped handler is
            ' attached to a fresh object, and before Init.
            AddHandler AudioOutput.PlaybackStopped, AddressOf AudioOutput_PlaybackStopped
            AudioOutput.Init(KaraokeAudioMonitor)
            ' The lyrics clock starts at zero so CDG graphics line up with audio played from the
            ' beginning.
            ResetKaraokeLyricsPlaybackClock(TimeSpan.Zero)

            ' A missing CDG does not fail the load and the audio still plays. The renderer is
            ' cleared instead, so the previous song's graphics are not shown.
            If File.Exists(SelectedCdgPath) Then
                LyricsRenderer.LoadFile(SelectedCdgPath)
                lblTrack.Text = "MP3 selected: " & Path.GetFileName(SelectedMp3Path) & Environment.NewLine & _
                                "Matching CDG found: " & Path.GetFileName(SelectedCdgPath)
            Else
                LyricsRenderer.ClearTrack()
                lblTrack.Text = "MP3 selected: " & Path.GetFileName(SelectedMp3Path) & Environment.NewLine & _
                                "WARNING: No matching CDG file was found."
            End If

            RefreshLyricsImage()
            UpdatePositionLabel()
            UpdateAudioAdjustmentDisplay()
            ' Pause stays disabled until playback actually starts.
            cmdPlay.Enabled = True
            cmdPause.Enabled = False
            cmdRestart.Enabled = True
            cmdStop.Enabled = True

        Catch ex As Exception
            ' Any failure while building the chain, such as an unreadable file, resets everything
            ' to the empty-track state. DisposeAudio runs again to release whatever was partly
            ' built, all transport buttons are disabled, and the exception message is shown to the
            ' user.
            DisposeAudio()
            CurrentLoadedMediaType = "MP3G"
            SelectedMp3Path = ""
            SelectedCdgPath = ""
            SelectedVideoPath = ""
            ResetKaraokeAudioBoundaryState()
            LyricsRenderer.ClearTrack()
            RefreshLyricsImage()
            lblTrack.Text = "The selected karaoke track could not be loaded."
            lblPosition.Text = "00:00 / 00:00"
            cmdPlay.Enabled = False
            cmdPause.Enabled = False
            cmdRestart.Enabled = False
            cmdStop.Enabled = False
            UpdateAudioAdjustmentDisplay()
            frmKaraPlayerDialog.ShowError(Me, "Track Load Error",
                                         "The selected karaoke track could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message,  "OK")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Setting Handled and SuppressKeyPress stops the grid's own Enter handling, which would move
    ''' the current row down, so the highlighted row is the one that gets queued.
    ''' </summary>
    Private Sub grdLiveSearchResults_KeyDown(sender As Object, e As KeyEventArgs) Handles grdLiveSearchResults.KeyDown

        ' Keyboard input is ignored while the grid's binding is being updated, because its rows
        ' may not match the data at that moment.
        If grdLiveSearchResults.BindingUpdateInProgress Then Exit Sub

        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True
            AddSelectedSearchTrackToQueue()
        End If

    End Sub

    ''' <summary>
    ''' The handler responds only to right-clicks on data rows, not the header row (index -1). The
    ''' menu is built once, on first use, and added to components so it is disposed with the form.
    ''' </summary>
    Private Sub grdLiveSearchResults_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdLiveSearchResults.CellMouseDown

        If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 OrElse grdLiveSearchResults.BindingUpdateInProgress Then
            Exit Sub
        End If

        If LiveSearchMenu Is Nothing Then
            LiveSearchMenu = New ContextMenuStrip()

            If components IsNot Nothing Then
                components.Add(LiveSearchMenu)
            End If

            Dim AddSongToQueueMenuItem As New ToolStripMenuItem("Add song to queue…")
            AddHandler AddSongToQueueMenuItem.Click, Sub(menuSender As Object, menuArgs As EventArgs) AddSelectedSearchTrackToQueue()
            LiveSearchMenu.Items.Add(AddSongToQueueMenuItem)
        End If

        ' The clicked row is made current before the menu opens, because the menu action reads
        ' CurrentRow. Math.Max maps a row-header click (column -1) to the first cell.
        grdLiveSearchResults.CurrentCell = grdLiveSearchResults.Rows(e.RowIndex).Cells(Math.Max(0, e.ColumnIndex))
        grdLiveSearchResults.ClearSelection()
        grdLiveSearchResults.Rows(e.RowIndex).Selected = True

        ' The data source and the bound track are recorded as they were at the moment of the
        ' click. The menu opens only when the row binds to a TrackSearchResult.
        LiveSearchMenuSource = grdLiveSearchResults.DataSource
        LiveSearchMenuTrack = TryCast(grdLiveSearchResults.Rows(e.RowIndex).DataBoundItem, TrackSearchResult)

        If LiveSearchMenuTrack IsNot Nothing Then
            LiveSearchMenu.Show(Cursor.Position)
        End If

    End Sub

#Region "Live song search grid"

    Private Sub grdLiveSearchResults_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdLiveSearchResults.CellDoubleClick

        ' Double-clicks on the header row are ignored, so they cannot queue a song.
        If grdLiveSearchResults.BindingUpdateInProgress OrElse e.RowIndex < 0 Then
            Exit Sub
        End If

        AddSelectedSearchTrackToQueue()

    End Sub

    ''' <summary>
    ''' A song can be queued only when there is an active show (ID above 0) and the current row
    ''' binds to a TrackSearchResult. Saving is done by the dialog. Here, cancelling leaves the
    ''' search text intact, while OK refreshes the live queue.
    ''' </summary>
    Private Sub AddSelectedSearchTrackToQueue()

        If grdLiveSearchResults.BindingUpdateInProgress Then Exit Sub

        If CurrentShowID <= 0 Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Active Show",
                                           "Start or resume a show before adding singers to the queue.", "OK")
            Exit Sub
        End If

        If grdLiveSearchResults.CurrentRow Is Nothing Then Exit Sub

        Dim SelectedTrack As TrackSearchResult = TryCast(grdLiveSearchResults.CurrentRow.DataBoundItem, TrackSearchResult)

        If SelectedTrack Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "Song Selection Error",  "The selected song could not be read.", "OK")
            Exit Sub
        End If

        ' The Using block disposes the dialog even when Exit Sub leaves on cancel.
        Using AddSingerForm As New frmAddSingerToQueue(SelectedTrack, CurrentShowID, CurrentVenueID, CurrentVenueName)

            If AddSingerForm.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

        End Using

        'The requester form already saves the queue item and the singer if needed.
        'Only the live queue needs to be refreshed here.
        RefreshSingerQueue(0, "", 0)
        ' Clearing and refocusing the search box readies it for the next singer's request.
        txtLiveSearch.Clear()
        txtLiveSearch.Focus()

    End Sub

    ''' <summary>
    ''' Columns are cleared and rebuilt, so this routine can run more than once. Because
    ''' AutoGenerateColumns is False, only these six columns appear. Each column's Name matches its
    ''' DataPropertyName and the keys used by CompareLiveSearchTracks. Programmatic sort mode means
    ''' the grid never sorts itself: code must order the rows and set the glyph.
    ''' </summary>
    Private Sub ConfigureLiveSearchGrid()

        grdLiveSearchResults.AutoGenerateColumns = False
        grdLiveSearchResults.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdLiveSearchResults.Columns.Clear()
        grdLiveSearchResults.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdLiveSearchResults.MultiSelect = False
        grdLiveSearchResults.ReadOnly = True
        grdLiveSearchResults.AllowUserToAddRows = False
        grdLiveSearchResults.AllowUserToDeleteRows = False
        grdLiveSearchResults.AllowUserToResizeRows = False
        grdLiveSearchResults.RowHeadersVisible = False

        ' TrackID is hidden and NotSortable, so it is bound but never shown and never receives a
        ' sort arrow.
        Dim ColumnTrackID As New DataGridViewTextBoxColumn
        With ColumnTrackID
            .Name = "TrackID"
            .DataPropertyName = "TrackID"
            .Visible = False
            ' MinimumWidth goes first: Mono refuses a Width below the current minimum of 5.
            .MinimumWidth = 2
            .Width = 2
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            .SortMode = DataGridViewColumnSortMode.NotSortable
        End With

        Dim ColumnDiscCode As New DataGridViewTextBoxColumn
        With ColumnDiscCode
            .Name = "DiscCode"
            .HeaderText = "Disc ID"
            .DataPropertyName = "DiscCode"
            .Width = LiveSongSearchDiscCodeColumnWidth
            .MinimumWidth = 55
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            .SortMode = DataGridViewColumnSortMode.Programmatic
        End With

        Dim ColumnMediaType As New DataGridViewTextBoxColumn
        With ColumnMediaType
            .Name = "MediaTypeForPresenter"
            .HeaderText = "Type"
            .DataPropertyName = "MediaTypeForPresenter"
            .Width = 80
            .MinimumWidth = 45
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            .SortMode = DataGridViewColumnSortMode.Programmatic
        End With

        Dim ColumnArtist As New DataGridViewTextBoxColumn
        With ColumnArtist
            .Name = "Artist"
            .HeaderText = "Artist"
            .DataPropertyName = "Artist"
            .Width = 400
            .MinimumWidth = LiveSongSearchArtistColumnMinimumWidth
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            .SortMode = DataGridViewColumnSortMode.Programmatic
        End With

        Dim ColumnTitle As New DataGridViewTextBoxColumn
        With ColumnTitle
            .Name = "Title"
            .HeaderText = "Title"
            .DataPropertyName = "Title"
            .Width = LiveSongSearchTitleColumnWidth
            .MinimumWidth = LiveSongSearchTitleColumnMinimumWidth
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            .SortMode = DataGridViewColumnSortMode.Programmatic
        End With

        Dim ColumnLength As New DataGridViewTextBoxColumn
        With ColumnLength
            .Name = "LengthForPresenter"
            .HeaderText = "Length"
            .DataPropertyName = "LengthForPresenter"
            .Width = 80
            .MinimumWidth = LiveSongSearchLengthColumnMinimumWidth
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            .SortMode = DataGridViewColumnSortMode.Programmatic
        End With

        grdLiveSearchResults.Columns.Add(ColumnTrackID)
        grdLiveSearchResults.Columns.Add(ColumnDiscCode)
        grdLiveSearchResults.Columns.Add(ColumnMediaType)
        grdLiveSearchResults.Columns.Add(ColumnArtist)
        grdLiveSearchResults.Columns.Add(ColumnTitle)
        grdLiveSearchResults.Columns.Add(ColumnLength)

        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdLiveSearchResults, KaraPlayerThemeArea.Management)

        ' The data source is set to Nothing only after the new columns exist, so the grid starts
        ' empty with the final column set.
        SetLiveSearchGridDataSourceSafely(Nothing)

        'Detach then attach the grid column-header sort handler so this
        'class has exactly one direct subscription, even when form layout routines
        'reconfigure the grid more than once.
        Try
            RemoveHandler grdLiveSearchResults.ColumnHeaderMouseClick, AddressOf grdLiveSearchResults_ColumnHeaderMouseClick
        Catch

        End Try

        AddHandler grdLiveSearchResults.ColumnHeaderMouseClick, AddressOf grdLiveSearchResults_ColumnHeaderMouseClick

        Try
            ' The Scroll handler gets the same detach-then-attach treatment as the header click
            ' handler, leaving one subscription however many times the grid is configured.
            RemoveHandler grdLiveSearchResults.Scroll, AddressOf grdLiveSearchResults_Scroll
        Catch

        End Try

        AddHandler grdLiveSearchResults.Scroll, AddressOf grdLiveSearchResults_Scroll

        ' Scaling runs last, once every column exists, so it has all the column widths to work on.
        ApplySimpleLiveSongSearchPanelScaling()

    End Sub

#End Region

#Region "Presenter startup"

    ''' <summary>
    ''' Layout is suspended, and PresenterStartupLayoutInProgress is True, while every tab is built
    ''' in a fixed order. The database is initialised before the theme or any setting is read.
    ''' Overlay text is updated between steps.
    ''' </summary>
    Private Sub frmPresenter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        KaraPlayerDiagnosticsHelper.LogEvent("Presenter load starting.")
        PresenterStartupLayoutInProgress = True
        SuspendLayout()

        Try
            HidePresenterMenuBars()
            ShowPresenterStartupOverlay("Starting KaraPlayer...")
            UpdatePresenterWindowTitle()

            DatabaseHelper.InitialiseDatabase()
            LoadKaraPlayerThemeModeSetting()

            ' The stored audience message is kept with its surrounding whitespace trimmed.
            CurrentAudienceMessage = DatabaseHelper.GetSettingValue("CurrentAudienceMessage").Trim()
            ApplyPresenterWorkingAreaBounds()
            WindowState = FormWindowState.Maximized

            ' The main tab control stays hidden while its pages are built, and is shown again only
            ' after the flag is cleared below.
            SetMainTabControlVisibleForStartup(False)
            UpdatePresenterStartupOverlay("Building live screen...")
            ConfigureLiveSearchGrid()
            BuildLiveLayout()
            UpdatePresenterStartupOverlay("Loading library tools...")
            BuildLibraryTabLayout()
            UpdatePresenterStartupOverlay("Loading fill music tools...")
            BuildFillMusicTab()
            UpdatePresenterStartupOverlay("Loading singer tools...")
            BuildSingerManagementTab()
            UpdatePresenterStartupOverlay("Loading repertoire tools...")
            BuildRepertoireManagementTab()
            UpdatePresenterStartupOverlay("Loading online requests tools...")
            BuildOnlineRequestsTab()
            UpdatePresenterStartupOverlay("Loading songbook tools...")
            BuildSongbookTab()
            UpdatePresenterStartupOverlay("Loading venue management tools...")
            BuildVenueManagementTab(True)
            UpdatePresenterStartupOverlay("Loading theme settings...")
            BuildThemeSettingsPanelOnSettingsTab()
            UpdatePresenterStartupOverlay("Loading backup and restore settings...")
            BuildBackupRestoreSettingsPanel()
            UpdatePresenterStartupOverlay("Loading online request settings...")
            BuildOnlineRequestsSettingsPanelOnSettingsTab()
            UpdatePresenterStartupOverlay("Loading call next singer settings...")
            BuildCallNextSingerSettingsPanelOnSettingsTab()
            UpdatePresenterStartupOverlay("Loading live layout settings...")
            BuildLiveLayoutSettingsPanelOnSettingsTab()
            UpdatePresenterStartupOverlay("Loading factory reset settings...")
            BuildFactoryResetSettingsPanelOnSettingsTab()
            UpdatePresenterStartupOverlay("Loading audio output settings...")
            BuildAudioOutputSettingsPanelOnSettingsTab()
            UpdatePresenterStartupOverlay("Loading downloaded song settings...")
            LoadDownloadedSongsFolderSetting()
            UpdatePresenterStartupOverlay("Loading fill music settings...")
            LoadFillMusicSettings()

            UpdatePresenterStartupOverlay("Loading audience message tools...")
            BuildAudienceScreenMessageEditor()

            UpdatePresenterStartupOverlay("Finalising presenter tabs...")
            ConfigureMainTabHighlighting()
            ReorderMainTabs()

            ' Each timer gets its interval here but stays disabled; starting them is left to later
            ' actions. The position timer ticks every 10 ms and the fade timers every 50 ms.
            tmrPosition.Interval = 10
            tmrPosition.Enabled = False
            tmrFade.Interval = 50
            tmrFade.Enabled = False
            tmrKaraokeSwitchFade.Interval = KaraokeSwitchFadeTimerIntervalMilliseconds
            tmrKaraokeSwitchFade.Enabled = False
            tmrFillMusicFade.Interval = 50
            tmrFillMusicFade.Enabled = False
            tmrDelayedKaraokeStartForFill.Enabled = False
            tmrKaraokeAudioDetection.Interval = KaraokeAudioDetectionTimerIntervalMilliseconds
            tmrKaraokeAudioDetection.Enabled = False
            tmrOnlineRequestsAutoCheck.Interval = OnlineRequestsAutoCheckIntervalMilliseconds
            tmrOnlineRequestsAutoCheck.Enabled = False

            lblTrack.Text = "No track selected"
            lblPosition.Text = "00:00 / 00:00"
            cmdPlay.Enabled = False
            cmdPause.Enabled = False
            cmdStop.Enabled = False

            txtLibraryFolder.Text = ""
            lblScanStatus.Text = "Looking for a KaraPlayer library drive."
            lblTrackCount.Text = "Tracks in stored catalogue: 0"
            cmdScanLibrary.Enabled = False
            cmdValidateLibrary.Enabled = False
            tmrOnlineRequestsTabFlash.Interval = OnlineRequestsTabFlashIntervalMilliseconds
            tmrOnlineRequestsTabFlash.Enabled = False
            ' The startup flag is cleared before the final settings-panel shift and before the tab
            ' control becomes visible again.
            PresenterStartupLayoutInProgress = False

            UpdatePresenterStartupOverlay("Arranging settings panels...")
            ShiftSettingsPanelsForAudioOutput()
            ShowPresenterStartupOverlay("Looking for KaraPlayer library...")
            SetMainTabControlVisibleForStartup(True)

            ' The overlay is brought to front both before and after ResumeLayout, so it stays
            ' above the newly visible tab control. Refresh paints it at once, before the library
            ' drive search runs in this same call.
            If pnlPresenterStartupOverlay IsNot Nothing Then
                pnlPresenterStartupOverlay.BringToFront()
            End If

            ResumeLayout(True)

            If pnlPresenterStartupOverlay IsNot Nothing Then
                pnlPresenterStartupOverlay.BringToFront()
                pnlPresenterStartupOverlay.Refresh()
            End If

            InitialiseLibraryDriveAtStartup()
            UpdatePresenterStartupOverlay("Preparing show...")
        Catch
            ' On any failure, the flag is cleared, the tabs are shown, layout is resumed and the
            ' overlay is hidden. The bare Throw then rethrows the original exception with its
            ' stack, so the load still fails.
            KaraPlayerDiagnosticsHelper.LogEvent("Presenter load failed.")
            PresenterStartupLayoutInProgress = False
            SetMainTabControlVisibleForStartup(True)
            ResumeLayout(True)
            HidePresenterStartupOverlay()
            Throw
        End Try

    End Sub

#End Region

#Region "Fill music settings"

    ''' <summary>
    ''' The checkbox state is saved as "1" or "0", then the visibility routine runs, which forces
    ''' the in-memory flag back to False whatever was saved.
    ''' </summary>
    Private Sub chkSettingsShowFillMusic30SecondButton_CheckedChanged(sender As Object, e As EventArgs)
        If chkSettingsShowFillMusic30SecondButton IsNot Nothing Then
            ShowFillMusic30SecondButton = chkSettingsShowFillMusic30SecondButton.Checked
            DatabaseHelper.SaveSettingValue(ShowFillMusic30SecondButtonSettingName, If(ShowFillMusic30SecondButton, "1", "0"))
            ApplyFillMusic30SecondButtonVisibility()
        End If
    End Sub

    'The 30 second fill music quick button is removed from the interface but kept
    'in the backend so its existing settings and code, are not changed.
    Private Sub ApplyFillMusic30SecondButtonVisibility()
        ' The flag is forced to False on every call, so the saved setting never makes the button
        ' visible.
        ShowFillMusic30SecondButton = False

        If chkSettingsShowFillMusic30SecondButton IsNot Nothing Then
            chkSettingsShowFillMusic30SecondButton.Visible = False
            chkSettingsShowFillMusic30SecondButton.Enabled = False

            ' Checked is set only when it is currently True. So if a CheckedChanged handler is
            ' reached from here, it runs at most once more, and its second pass finds Checked
            ' already False and stops.
            If chkSettingsShowFillMusic30SecondButton.Checked Then
                chkSettingsShowFillMusic30SecondButton.Checked = False
            End If
        End If

        If cmdFillMusicJumpNearEnd IsNot Nothing Then
            cmdFillMusicJumpNearEnd.Visible = False
            cmdFillMusicJumpNearEnd.Enabled = False
        End If
    End Sub

#End Region

#Region "Fill music queue helpers"

    ''' <summary>
    ''' The queue counts as recoverable when at least one non-null entry has a FillMusicTrackID
    ''' above 0. A null or empty queue returns False.
    ''' </summary>
    Private Function CurrentFillMusicQueueHasRecoverableTracks() As Boolean
        If CurrentFillMusicQueue Is Nothing Then
            Return False
        End If

        For QueueIndex As Integer = 0 To CurrentFillMusicQueue.Count - 1
            If CurrentFillMusicQueue(QueueIndex) IsNot Nothing AndAlso CurrentFillMusicQueue(QueueIndex).FillMusicTrackID > 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Function RecoverableShowHasLiveFillQueue(ShowID As Integer) As Boolean
        ' A show ID of 0 or below returns False without querying the database. A null or empty
        ' saved queue also returns False.
        If ShowID <= 0 Then
            Return False
        End If

        Dim SavedQueue As List(Of DatabaseHelper.FillMusicPlaylistTrackSummary) = DatabaseHelper.GetFillMusicLiveQueue(ShowID)

        If SavedQueue Is Nothing Then
            Return False
        End If

        Return SavedQueue.Count > 0
    End Function

#End Region

    ''' <summary>
    ''' The parent of tabQueue is taken to be the main tab control. Pages are re-added in the
    ''' desired order, but only those already present, so a removed tab stays removed. Remaining
    ''' pages are appended in their previous relative order. For example, Library, Queue, Extra
    ''' becomes Queue, Library, Extra.
    ''' </summary>
    Private Sub ReorderMainTabs()
        Dim MainTabControl As TabControl = TryCast(tabQueue.Parent, TabControl)

        If MainTabControl Is Nothing Then
            Exit Sub
        End If

        Dim SelectedPage As TabPage = MainTabControl.SelectedTab
        Dim DesiredOrder As New List(Of TabPage) From {
            tabQueue,
            tabFillMusic,
            tabOnlineRequests,
            tabAudience,
            tabRepertoireManagement,
            tabSingerManagement,
            tabSongbook,
            tabVenueManagement,
            tabLibrary,
            tabSettings
        }
        Dim CurrentPages As New List(Of TabPage)

        For Each Page As TabPage In MainTabControl.TabPages
            CurrentPages.Add(Page)
        Next

        MainTabControl.SuspendLayout()

        Try
            MainTabControl.TabPages.Clear()

            For Each Page As TabPage In DesiredOrder
                ' The Contains check on TabPages stops a page from being added twice.
                If Page IsNot Nothing AndAlso CurrentPages.Contains(Page) AndAlso Not MainTabControl.TabPages.Contains(Page) Then
                    MainTabControl.TabPages.Add(Page)
                End If
            Next

            For Each Page As TabPage In CurrentPages
                If Page IsNot Nothing AndAlso Not MainTabControl.TabPages.Contains(Page) Then
                    MainTabControl.TabPages.Add(Page)
                End If
            Next

            ' The previously selected page is restored if it is still present; otherwise the Queue
            ' tab is selected.
            If SelectedPage IsNot Nothing AndAlso MainTabControl.TabPages.Contains(SelectedPage) Then
                MainTabControl.SelectedTab = SelectedPage
            ElseIf MainTabControl.TabPages.Contains(tabQueue) Then
                MainTabControl.SelectedTab = tabQueue
            End If
        Finally
            ' Because this is in Finally, layout resumes and the headers are refitted even if
            ' re-adding the pages throws.
            MainTabControl.ResumeLayout(True)
            FitMainTabHeadersToAvailableWidth(MainTabControl)
            MainTabControl.Invalidate()
        End Try
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' The search is depth-first: each child is tested before its descendants, and the first match
    ''' in Controls order wins. The name match ignores case and the type must be T. The parent
    ''' itself is never tested. A Nothing parent, or no match, returns Nothing.
    ''' </summary>
    Private Function FindControlByName(Of T As Control)(ParentControl As Control, ControlName As String) As T

        If ParentControl Is Nothing Then
            Return Nothing
        End If

        For Each ChildControl As Control In ParentControl.Controls
            If TypeOf ChildControl Is T AndAlso String.Equals(ChildControl.Name, ControlName, StringComparison.OrdinalIgnoreCase) Then
                Return CType(CType(ChildControl, Object), T)
            End If

            ' The recursion goes into every child, including one that matched by name but not by
            ' type.
            Dim FoundControl As T = FindControlByName(Of T)(ChildControl, ControlName)

            If FoundControl IsNot Nothing Then
                Return FoundControl
            End If
        Next

        Return Nothing

    End Function

    Private Sub HidePresenterMenuBars()
        ' Only NullReferenceException is caught here; any other exception from the setter
        ' propagates to the Load handler.
        Try
            MainMenuStrip = Nothing
        Catch ex As NullReferenceException
            ' Mono's setter does not accept Nothing; the menu bars are still hidden below.
        End Try
        HideMenuBarsInControlTree(Me)
    End Sub

#End Region

End Class

Partial Class frmPresenter
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmPresenter))
        tmrPosition = New Timer(components)
        tmrCdg = New Timer(components)
        tmrFade = New Timer(components)
        tmrKaraokeSwitchFade = New Timer(components)
        tmrFillMusicFade = New Timer(components)
        tmrFillMusicFadeIn = New Timer(components)
        tmrFillMusicEndDetection = New Timer(components)
        tmrFillMusicCrossfade = New Timer(components)
        tmrFillMusicStatus = New Timer(components)
        tmrKaraokeAudioDetection = New Timer(components)
        tmrDelayedKaraokeStartForFill = New Timer(components)
        tmrDelayedCallNextSinger = New Timer(components)
        tmrLiveSongSearchDebounce = New Timer(components)
        tmrFillMusicFolderTrackSearchDebounce = New Timer(components)
        tmrKaraokeBoundaryThresholdRefresh = New Timer(components)
        tmrOnlineRequestsAutoCheck = New Timer(components)
        tmrOnlineRequestsTabFlash = New Timer(components)
        tmrAudienceMainScreenAlternate = New Timer(components)
        mnuMain = New MenuStrip()
        FileToolStripMenuItem = New ToolStripMenuItem()
        LibraryToolStripMenuItem = New ToolStripMenuItem()
        ToolsToolStripMenuItem = New ToolStripMenuItem()
        HelpToolStripMenuItem = New ToolStripMenuItem()
        tabPresenter = New TabControl()
        tabQueue = New TabPage()
        grdSingerQueue = New KaraPlayerSafeDataGridView()
        cmdTestVenueSelection = New Button()
        grdLiveSearchResults = New KaraPlayerSafeDataGridView()
        txtLiveSearch = New TextBox()
        lblLiveSearch = New Label()
        cmdTestCdg = New Button()
        cmdStop = New Button()
        cmdPause = New Button()
        cmdPlay = New Button()
        cmdRestart = New Button()
        cmdSelectTrack = New Button()
        lblPosition = New Label()
        lblTrack = New Label()
        picLyrics = New PictureBox()
        tabLibrary = New TabPage()
        cmdAuditMergedTracks = New Button()
        cmdValidateLibrary = New Button()
        cmdTestLibraryDetection = New Button()
        cmdImportLibrary = New Button()
        grdTracks = New DataGridView()
        lblTrackCount = New Label()
        lblScanStatus = New Label()
        prgLibraryScan = New ProgressBar()
        cmdScanLibrary = New Button()
        cmdBrowseLibraryFolder = New Button()
        txtLibraryFolder = New TextBox()
        cmdTestDatabase = New Button()
        tabAudience = New TabPage()
        cmdShowAudience = New Button()
        tabSettings = New TabPage()
        mnuMain.SuspendLayout()
        tabPresenter.SuspendLayout()
        tabQueue.SuspendLayout()
        CType(grdSingerQueue, ComponentModel.ISupportInitialize).BeginInit()
        CType(grdLiveSearchResults, ComponentModel.ISupportInitialize).BeginInit()
        CType(picLyrics, ComponentModel.ISupportInitialize).BeginInit()
        tabLibrary.SuspendLayout()
        CType(grdTracks, ComponentModel.ISupportInitialize).BeginInit()
        tabAudience.SuspendLayout()
        SuspendLayout()
        ' 
        ' tmrPosition
        ' 
        tmrPosition.Interval = 20
        ' 
        ' tmrCdg
        ' 
        tmrCdg.Interval = 20
        ' 
        ' mnuMain
        ' 
        mnuMain.ImageScalingSize = New Size(20, 20)
        mnuMain.Items.AddRange(New ToolStripItem() {FileToolStripMenuItem, LibraryToolStripMenuItem, ToolsToolStripMenuItem, HelpToolStripMenuItem})
        mnuMain.Location = New Point(0, 0)
        mnuMain.Name = "mnuMain"
        mnuMain.Size = New Size(1582, 28)
        mnuMain.TabIndex = 9
        mnuMain.Text = "MenuStrip1"
        ' 
        ' FileToolStripMenuItem
        ' 
        FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        FileToolStripMenuItem.Size = New Size(46, 24)
        FileToolStripMenuItem.Text = "File"
        ' 
        ' LibraryToolStripMenuItem
        ' 
        LibraryToolStripMenuItem.Name = "LibraryToolStripMenuItem"
        LibraryToolStripMenuItem.Size = New Size(68, 24)
        LibraryToolStripMenuItem.Text = "Library"
        ' 
        ' ToolsToolStripMenuItem
        ' 
        ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        ToolsToolStripMenuItem.Size = New Size(58, 24)
        ToolsToolStripMenuItem.Text = "Tools"
        ' 
        ' HelpToolStripMenuItem
        ' 
        HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        HelpToolStripMenuItem.Size = New Size(55, 24)
        HelpToolStripMenuItem.Text = "Help"
        ' 
        ' tabPresenter
        ' 
        tabPresenter.Appearance = TabAppearance.Buttons
        tabPresenter.Controls.Add(tabQueue)
        tabPresenter.Controls.Add(tabLibrary)
        tabPresenter.Controls.Add(tabAudience)
        tabPresenter.Controls.Add(tabSettings)
        tabPresenter.Dock = DockStyle.Fill
        tabPresenter.Font = New Font("Arial Narrow", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tabPresenter.Location = New Point(0, 28)
        tabPresenter.Name = "tabPresenter"
        tabPresenter.SelectedIndex = 0
        tabPresenter.Size = New Size(1582, 825)
        tabPresenter.TabIndex = 10
        ' 
        ' tabQueue
        ' 
        tabQueue.Controls.Add(grdSingerQueue)
        tabQueue.Controls.Add(cmdTestVenueSelection)
        tabQueue.Controls.Add(grdLiveSearchResults)
        tabQueue.Controls.Add(txtLiveSearch)
        tabQueue.Controls.Add(lblLiveSearch)
        tabQueue.Controls.Add(cmdTestCdg)
        tabQueue.Controls.Add(cmdStop)
        tabQueue.Controls.Add(cmdPause)
        tabQueue.Controls.Add(cmdPlay)
        tabQueue.Controls.Add(cmdSelectTrack)
        tabQueue.Controls.Add(lblPosition)
        tabQueue.Controls.Add(lblTrack)
        tabQueue.Controls.Add(picLyrics)
        tabQueue.Location = New Point(4, 39)
        tabQueue.Name = "tabQueue"
        tabQueue.Padding = New Padding(3)
        tabQueue.Size = New Size(1574, 782)
        tabQueue.TabIndex = 0
        tabQueue.Text = "Live"
        tabQueue.UseVisualStyleBackColor = True
        ' 
        ' grdSingerQueue
        ' 
        grdSingerQueue.AllowUserToAddRows = False
        grdSingerQueue.AllowUserToDeleteRows = False
        grdSingerQueue.AllowUserToResizeRows = False
        grdSingerQueue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grdSingerQueue.BackgroundColor = Color.White
        grdSingerQueue.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grdSingerQueue.Location = New Point(6, 229)
        grdSingerQueue.MultiSelect = False
        grdSingerQueue.Name = "grdSingerQueue"
        grdSingerQueue.ReadOnly = True
        grdSingerQueue.RowHeadersWidth = 51
        grdSingerQueue.Size = New Size(729, 536)
        grdSingerQueue.TabIndex = 19
        ' 
        ' cmdTestVenueSelection
        ' 
        cmdTestVenueSelection.Location = New Point(1023, 584)
        cmdTestVenueSelection.Name = "cmdTestVenueSelection"
        cmdTestVenueSelection.Size = New Size(119, 65)
        cmdTestVenueSelection.TabIndex = 18
        cmdTestVenueSelection.Text = "Start New Show"
        cmdTestVenueSelection.UseVisualStyleBackColor = True
        ' 
        ' grdLiveSearchResults
        ' 
        grdLiveSearchResults.AllowUserToAddRows = False
        grdLiveSearchResults.AllowUserToDeleteRows = False
        grdLiveSearchResults.AllowUserToResizeRows = False
        grdLiveSearchResults.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grdLiveSearchResults.BackgroundColor = Color.White
        grdLiveSearchResults.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grdLiveSearchResults.Location = New Point(839, 40)
        grdLiveSearchResults.MultiSelect = False
        grdLiveSearchResults.Name = "grdLiveSearchResults"
        grdLiveSearchResults.ReadOnly = True
        grdLiveSearchResults.RowHeadersWidth = 51
        grdLiveSearchResults.Size = New Size(730, 331)
        grdLiveSearchResults.TabIndex = 17
        ' 
        ' txtLiveSearch
        ' 
        txtLiveSearch.Location = New Point(929, 0)
        txtLiveSearch.Name = "txtLiveSearch"
        txtLiveSearch.Size = New Size(640, 34)
        txtLiveSearch.TabIndex = 16
        ' 
        ' lblLiveSearch
        ' 
        lblLiveSearch.Location = New Point(839, 3)
        lblLiveSearch.Name = "lblLiveSearch"
        lblLiveSearch.Size = New Size(80, 31)
        lblLiveSearch.TabIndex = 15
        lblLiveSearch.Text = "Search:"
        ' 
        ' cmdTestCdg
        ' 
        cmdTestCdg.Location = New Point(898, 584)
        cmdTestCdg.Name = "cmdTestCdg"
        cmdTestCdg.Size = New Size(119, 65)
        cmdTestCdg.TabIndex = 14
        cmdTestCdg.Text = "Test CDG at 30 Seconds"
        cmdTestCdg.UseVisualStyleBackColor = True
        ' 
        ' cmdStop
        ' 
        cmdStop.Location = New Point(773, 584)
        cmdStop.Name = "cmdStop"
        cmdStop.Size = New Size(119, 65)
        cmdStop.TabIndex = 13
        cmdStop.Text = "Stop"
        cmdStop.UseVisualStyleBackColor = True
        ' 
        ' cmdPause
        ' 
        cmdPause.Location = New Point(1023, 513)
        cmdPause.Name = "cmdPause"
        cmdPause.Size = New Size(119, 65)
        cmdPause.TabIndex = 12
        cmdPause.Text = "Pause"
        cmdPause.UseVisualStyleBackColor = True
        ' 
        ' cmdPlay
        ' 
        cmdPlay.Location = New Point(898, 513)
        cmdPlay.Name = "cmdPlay"
        cmdPlay.Size = New Size(119, 65)
        cmdPlay.TabIndex = 11
        cmdPlay.Text = "Play"
        cmdPlay.UseVisualStyleBackColor = True
        ' 
        ' cmdSelectTrack
        ' 
        cmdSelectTrack.Location = New Point(773, 513)
        cmdSelectTrack.Name = "cmdSelectTrack"
        cmdSelectTrack.Size = New Size(119, 65)
        cmdSelectTrack.TabIndex = 10
        cmdSelectTrack.Text = "Select Track"
        cmdSelectTrack.UseVisualStyleBackColor = True
        ' 
        ' lblPosition
        ' 
        lblPosition.Location = New Point(8, 22)
        lblPosition.Name = "lblPosition"
        lblPosition.Size = New Size(151, 31)
        lblPosition.TabIndex = 9
        lblPosition.Text = "00:00 / 00:00"
        ' 
        ' lblTrack
        ' 
        lblTrack.Location = New Point(152, 23)
        lblTrack.Name = "lblTrack"
        lblTrack.Size = New Size(227, 136)
        lblTrack.TabIndex = 8
        lblTrack.Text = "No track selected"
        ' 
        ' picLyrics
        ' 
        picLyrics.BackColor = Color.Black
        picLyrics.BorderStyle = BorderStyle.FixedSingle
        picLyrics.Location = New Point(1205, 513)
        picLyrics.Name = "picLyrics"
        picLyrics.Size = New Size(361, 269)
        picLyrics.SizeMode = PictureBoxSizeMode.Zoom
        picLyrics.TabIndex = 7
        picLyrics.TabStop = False
        ' 
        ' tabLibrary
        ' 
        tabLibrary.Controls.Add(cmdAuditMergedTracks)
        tabLibrary.Controls.Add(cmdValidateLibrary)
        tabLibrary.Controls.Add(cmdTestLibraryDetection)
        tabLibrary.Controls.Add(cmdImportLibrary)
        tabLibrary.Controls.Add(grdTracks)
        tabLibrary.Controls.Add(lblTrackCount)
        tabLibrary.Controls.Add(lblScanStatus)
        tabLibrary.Controls.Add(prgLibraryScan)
        tabLibrary.Controls.Add(cmdScanLibrary)
        tabLibrary.Controls.Add(cmdBrowseLibraryFolder)
        tabLibrary.Controls.Add(txtLibraryFolder)
        tabLibrary.Controls.Add(cmdTestDatabase)
        tabLibrary.Location = New Point(4, 39)
        tabLibrary.Name = "tabLibrary"
        tabLibrary.Padding = New Padding(3)
        tabLibrary.Size = New Size(1574, 782)
        tabLibrary.TabIndex = 1
        tabLibrary.Text = "Library"
        tabLibrary.UseVisualStyleBackColor = True
        ' 
        ' cmdAuditMergedTracks
        ' 
        cmdAuditMergedTracks.Location = New Point(687, 230)
        cmdAuditMergedTracks.Name = "cmdAuditMergedTracks"
        cmdAuditMergedTracks.Size = New Size(119, 95)
        cmdAuditMergedTracks.TabIndex = 21
        cmdAuditMergedTracks.Text = "Audit Merged Tracks"
        cmdAuditMergedTracks.UseVisualStyleBackColor = True
        ' 
        ' cmdValidateLibrary
        ' 
        cmdValidateLibrary.Location = New Point(821, 230)
        cmdValidateLibrary.Name = "cmdValidateLibrary"
        cmdValidateLibrary.Size = New Size(119, 95)
        cmdValidateLibrary.TabIndex = 20
        cmdValidateLibrary.Text = "Validate Active Drive"
        cmdValidateLibrary.UseVisualStyleBackColor = True
        ' 
        ' cmdTestLibraryDetection
        ' 
        cmdTestLibraryDetection.Location = New Point(958, 230)
        cmdTestLibraryDetection.Name = "cmdTestLibraryDetection"
        cmdTestLibraryDetection.Size = New Size(119, 95)
        cmdTestLibraryDetection.TabIndex = 19
        cmdTestLibraryDetection.Text = "Detect Library Drives"
        cmdTestLibraryDetection.UseVisualStyleBackColor = True
        ' 
        ' cmdImportLibrary
        ' 
        cmdImportLibrary.Enabled = False
        cmdImportLibrary.Location = New Point(567, 366)
        cmdImportLibrary.Name = "cmdImportLibrary"
        cmdImportLibrary.Size = New Size(147, 73)
        cmdImportLibrary.TabIndex = 18
        cmdImportLibrary.Text = "Import Valid Tracks"
        cmdImportLibrary.UseVisualStyleBackColor = True
        ' 
        ' grdTracks
        ' 
        grdTracks.AllowUserToAddRows = False
        grdTracks.AllowUserToDeleteRows = False
        grdTracks.AllowUserToOrderColumns = True
        grdTracks.AllowUserToResizeColumns = False
        grdTracks.BackgroundColor = Color.White
        grdTracks.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grdTracks.Location = New Point(28, 230)
        grdTracks.MultiSelect = False
        grdTracks.Name = "grdTracks"
        grdTracks.ReadOnly = True
        grdTracks.RowHeadersWidth = 51
        grdTracks.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdTracks.Size = New Size(300, 188)
        grdTracks.TabIndex = 17
        ' 
        ' lblTrackCount
        ' 
        lblTrackCount.AutoSize = True
        lblTrackCount.Location = New Point(468, 189)
        lblTrackCount.Name = "lblTrackCount"
        lblTrackCount.Size = New Size(185, 27)
        lblTrackCount.TabIndex = 16
        lblTrackCount.Text = "Tracks in database: 0"
        ' 
        ' lblScanStatus
        ' 
        lblScanStatus.AutoSize = True
        lblScanStatus.Location = New Point(468, 121)
        lblScanStatus.Name = "lblScanStatus"
        lblScanStatus.Size = New Size(158, 27)
        lblScanStatus.TabIndex = 15
        lblScanStatus.Text = "No folder selected"
        ' 
        ' prgLibraryScan
        ' 
        prgLibraryScan.Location = New Point(56, 142)
        prgLibraryScan.Name = "prgLibraryScan"
        prgLibraryScan.Size = New Size(381, 29)
        prgLibraryScan.TabIndex = 14
        ' 
        ' cmdScanLibrary
        ' 
        cmdScanLibrary.Enabled = False
        cmdScanLibrary.Location = New Point(402, 26)
        cmdScanLibrary.Name = "cmdScanLibrary"
        cmdScanLibrary.Size = New Size(147, 73)
        cmdScanLibrary.TabIndex = 13
        cmdScanLibrary.Text = "Scan Selected Folder"
        cmdScanLibrary.UseVisualStyleBackColor = True
        ' 
        ' cmdBrowseLibraryFolder
        ' 
        cmdBrowseLibraryFolder.Location = New Point(234, 26)
        cmdBrowseLibraryFolder.Name = "cmdBrowseLibraryFolder"
        cmdBrowseLibraryFolder.Size = New Size(147, 73)
        cmdBrowseLibraryFolder.TabIndex = 12
        cmdBrowseLibraryFolder.Text = "Choose Karaoke Folder"
        cmdBrowseLibraryFolder.UseVisualStyleBackColor = True
        ' 
        ' txtLibraryFolder
        ' 
        txtLibraryFolder.Location = New Point(56, 57)
        txtLibraryFolder.Name = "txtLibraryFolder"
        txtLibraryFolder.ReadOnly = True
        txtLibraryFolder.Size = New Size(125, 34)
        txtLibraryFolder.TabIndex = 11
        ' 
        ' cmdTestDatabase
        ' 
        cmdTestDatabase.Location = New Point(1093, 230)
        cmdTestDatabase.Name = "cmdTestDatabase"
        cmdTestDatabase.Size = New Size(119, 95)
        cmdTestDatabase.TabIndex = 10
        cmdTestDatabase.Text = "Test Database"
        cmdTestDatabase.UseVisualStyleBackColor = True
        ' 
        ' tabAudience
        ' 
        tabAudience.Controls.Add(cmdShowAudience)
        tabAudience.Location = New Point(4, 39)
        tabAudience.Name = "tabAudience"
        tabAudience.Padding = New Padding(3)
        tabAudience.Size = New Size(1574, 782)
        tabAudience.TabIndex = 2
        tabAudience.Text = "Audience Screen"
        tabAudience.UseVisualStyleBackColor = True
        ' 
        ' cmdShowAudience
        ' 
        cmdShowAudience.Location = New Point(343, 104)
        cmdShowAudience.Name = "cmdShowAudience"
        cmdShowAudience.Size = New Size(119, 95)
        cmdShowAudience.TabIndex = 9
        cmdShowAudience.Text = "Show Audience Screen"
        cmdShowAudience.UseVisualStyleBackColor = True
        ' 
        ' tabSettings
        ' 
        tabSettings.Location = New Point(4, 39)
        tabSettings.Name = "tabSettings"
        tabSettings.Padding = New Padding(3)
        tabSettings.Size = New Size(1574, 782)
        tabSettings.TabIndex = 3
        tabSettings.Text = "Settings"
        tabSettings.UseVisualStyleBackColor = True
        ' 
        ' frmPresenter
        ' 
        AutoScaleDimensions = New SizeF(120F, 120F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(1582, 853)
        Controls.Add(tabPresenter)
        Controls.Add(mnuMain)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MainMenuStrip = mnuMain
        Name = "frmPresenter"
        StartPosition = FormStartPosition.CenterScreen
        Text = "KaraPlayer Presenter"
        WindowState = FormWindowState.Maximized
        mnuMain.ResumeLayout(False)
        mnuMain.PerformLayout()
        tabPresenter.ResumeLayout(False)
        tabQueue.ResumeLayout(False)
        tabQueue.PerformLayout()
        CType(grdSingerQueue, ComponentModel.ISupportInitialize).EndInit()
        CType(grdLiveSearchResults, ComponentModel.ISupportInitialize).EndInit()
        CType(picLyrics, ComponentModel.ISupportInitialize).EndInit()
        tabLibrary.ResumeLayout(False)
        tabLibrary.PerformLayout()
        CType(grdTracks, ComponentModel.ISupportInitialize).EndInit()
        tabAudience.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()

    End Sub

End Class

''' <summary>
''' Dialog that attaches a chosen track to a singer for one show and venue. In add mode it queues
''' either an existing singer or a newly created singer. In edit mode it points an existing queue
''' entry at a different singer, or renames the singer already on it. Each keystroke in the name box
''' reruns a venue-aware database search, rebinds the suggestion grid and recomputes which buttons
''' are enabled. Picking a row in add mode recalls that singer's last key and tempo for this track.
''' Key and tempo live in two shared fields that the step buttons, the loaders and every save call
''' read.
''' </summary>
Public Class frmAddSingerToQueue

    ''' <summary>
    ''' The track being queued. The constructor throws when it is missing, so later code reads its
    ''' fields without checking for Nothing.
    ''' </summary>
    Private ReadOnly SelectedTrack As TrackSearchResult
    ''' <summary>
    ''' Show and venue IDs scope every database call. A show ID of zero or less makes
    ''' SingerSongAlreadyQueued skip the duplicate check. A venue ID of zero or less makes
    ''' ApplyPresenterSingerNamesToSingerSuggestions skip name disambiguation.
    ''' </summary>
    Private ReadOnly CurrentShowID As Integer
    Private ReadOnly CurrentVenueID As Integer
    ''' <summary>
    ''' Never Nothing after construction. It appears in the Selected Song label and is one of the
    ''' text tests in SingerSuggestionRowLooksCurrentVenue.
    ''' </summary>
    Private ReadOnly CurrentVenueName As String

    ''' <summary>
    ''' The queue entry being edited. Whether it is present is the only thing that sets IsEditMode.
    ''' Its singer, key, tempo and keep-in-queue values seed the form in LoadQueueEntryForEditing.
    ''' </summary>
    Private ReadOnly QueueEntryToEdit As DatabaseHelper.QueueEntrySummary
    ''' <summary>
    ''' Read by the song-update messages and branches, each of which checks it for Nothing before
    ''' using its fields.
    ''' </summary>
    Private ReadOnly QueueEntryForSongUpdate As DatabaseHelper.QueueEntrySummary
    Private ReadOnly IsEditMode As Boolean

    Private lblSelectedSong As Label
    Private lblSingerSearch As Label
    ''' <summary>
    ''' Created only when the queue options panel is built, which happens only in edit mode.
    ''' IsKeepingSingerInQueue and LoadQueueEntryForEditing therefore guard against it being
    ''' Nothing.
    ''' </summary>
    Private chkAssignSongToSelectedQueueEntry As CheckBox
    Private lblQueueAssignmentMessage As Label
    Private txtSingerSearch As TextBox
    Private grdSingerSuggestions As DataGridView
    ''' <summary>
    ''' Notes editor bound to the suggestion grid. Its NewSingerDraft text is handed to the database
    ''' when a new singer record is created.
    ''' </summary>
    Private singerNotes As SingerNotesEditor
    ''' <summary>
    ''' When True, RefreshSingerSuggestions returns at once, so the form can be laid out without any
    ''' database access.
    ''' </summary>
    Private ReadOnly layoutPreview As Boolean
    Private cmdUseSelectedSinger As Button
    Private cmdAddNewSinger As Button
    ''' <summary>
    ''' Created only in edit mode, so UpdateSingerActionButtonStates checks it for Nothing before
    ''' enabling it.
    ''' </summary>
    Private cmdRenameCurrentSinger As Button
    Private cmdCancel As Button

    Private lblStartingKeyChangeValue As Label
    Private lblStartingTempoChangeValue As Label
    Private cmdStartingKeyLower As Button
    Private cmdStartingKeyReset As Button
    Private cmdStartingKeyHigher As Button
    Private cmdStartingTempoSlower As Button
    Private cmdStartingTempoReset As Button
    Private cmdStartingTempoFaster As Button

    ''' <summary>
    ''' Starting key and tempo offsets shared by the step buttons, the loaders and every save call.
    ''' Key moves in steps of 1. Tempo is a percentage that moves in steps of TempoChangeStep. Each
    ''' stays within its own limits.
    ''' </summary>
    Private StartingKeyChange As Integer = 0
    Private StartingTempoChange As Integer = 0
    ''' <summary>
    ''' Set True while code rebinds or reselects the grid, so grdSingerSuggestions_SelectionChanged
    ''' does not reload audio settings for every intermediate selection. Each place that sets it
    ''' resets it to False afterwards, including the error path of RefreshSingerSuggestions.
    ''' </summary>
    Private IgnoreSingerSelectionChanged As Boolean = False

    ''' <summary>
    ''' Key range used by the Lower and Higher buttons and by the display, which disables each
    ''' button once its limit is reached.
    ''' </summary>
    Private Const MinimumKeyChange As Integer = -12
    Private Const MaximumKeyChange As Integer = 12
    ''' <summary>
    ''' The tempo limits are multiples of the 5-point step, so stepping from 0 lands exactly on -30
    ''' or +30. A value loaded from history that is not a multiple is still clamped: 27 plus 5 gives
    ''' Min(30, 32) = 30.
    ''' </summary>
    Private Const MinimumTempoChange As Integer = -30
    Private Const MaximumTempoChange As Integer = 30
    Private Const TempoChangeStep As Integer = 5

    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Public Sub New(Track As TrackSearchResult, ShowID As Integer, VenueID As Integer, VenueName As String)
        ' Add mode: no queue entry is passed, so IsEditMode ends up False and the form creates or
        ' reuses a singer for a new queue row.
        Me.New(Track, ShowID, VenueID, VenueName, Nothing, Nothing, False)
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Public Sub New(Track As TrackSearchResult, ShowID As Integer, VenueID As Integer, VenueName As String, QueueEntry As DatabaseHelper.QueueEntrySummary)
        ' Edit mode: passing a queue entry switches the title, buttons and save paths to updating
        ' that entry instead of adding a row.
        Me.New(Track, ShowID, VenueID, VenueName, QueueEntry, Nothing, False)
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Public Sub New(Track As TrackSearchResult, ShowID As Integer, VenueID As Integer, VenueName As String, QueueEntry As DatabaseHelper.QueueEntrySummary, SelectedQueueEntryForSongUpdate As DatabaseHelper.QueueEntrySummary, Optional PreviewOnly As Boolean = False)
        MyBase.New()

        InitializeComponent()

        ' PreviewOnly lets the normal Designer layout be checked from the Visual Studio preview pane.
        ' The real program still calls this form with PreviewOnly = False and shows it normally.
        Me.layoutPreview = PreviewOnly

        ' The track is checked before any field is set. BuildInterface reads its disc code, artist
        ' and title for the Selected Song label, and its track ID for the first search.
        If Track Is Nothing Then
            Throw New ArgumentNullException(NameOf(Track))
        End If

        SelectedTrack = Track
        Me.CurrentShowID = ShowID
        Me.CurrentVenueID = VenueID
        ' A missing venue name becomes an empty string. The label concatenation and the venue-name
        ' test in SingerSuggestionRowLooksCurrentVenue then never meet Nothing.
        Me.CurrentVenueName = If(VenueName, "")
        Me.QueueEntryToEdit = QueueEntry
        Me.QueueEntryForSongUpdate = Nothing
        ' Edit mode depends only on whether a queue entry was supplied. Every control built
        ' afterwards branches on this flag.
        Me.IsEditMode = (QueueEntryToEdit IsNot Nothing)

        ' Must come last. It reads IsEditMode, the venue and the track, runs the first singer
        ' search and, in edit mode, loads the entry's values.
        BuildInterface()

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub BuildInterface()

        ' The title reflects the mode. SaveExistingSingerToQueue and SaveNewSingerToQueue
        ' temporarily replace it while a save is waiting, then restore the saved text if the save
        ' fails.
        If IsEditMode Then
            Me.Text = "Edit Queued Singer"
        Else
            Me.Text = "Add Singer to Queue"
        End If

        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable

        ' Give the form a stable floor. Real window sizing and screen fitting happen
        ' when the form is shown, so development preview cannot be used to resize the form.
        Me.MinimumSize = New Size(960, 740)
        ' Starts larger than the 960 x 740 floor. OnShown later limits this size to the owner's
        ' screen.
        Me.Size = New Size(1160, 780)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi

        Dim mainLayout As New TableLayoutPanel()
        mainLayout.Dock = DockStyle.Fill
        mainLayout.Padding = New Padding(14)
        mainLayout.ColumnCount = 1
        ' Six rows, top to bottom: song, audio and queue options; the name box; a spare row whose
        ' height is set to zero below; the suggestions heading; the grid with notes, which takes
        ' all remaining height; and the action buttons.
        mainLayout.RowCount = 6

        ' Top area stays smaller. The suggestions Data grid view gets
        ' the spare height below with the singer notes.
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 220.0))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0))

        Dim topLayout As New TableLayoutPanel()
        topLayout.Dock = DockStyle.Fill
        ' ShouldShowQueueOptionsPanel returns IsEditMode, so edit mode gets a third column for
        ' Queue Options and add mode keeps two columns.
        topLayout.ColumnCount = If(ShouldShowQueueOptionsPanel(), 3, 2)
        topLayout.RowCount = 1
        topLayout.Padding = New Padding(0)
        topLayout.Margin = New Padding(0)
        If ShouldShowQueueOptionsPanel() Then
            ' Equal thirds with Selected Song slightly narrower. The queue panel
            ' is mainly a short explanation/checkbox, while Selected Song often
            ' needs room for longer song and artist names.
            topLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34.0))
            topLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38.0))
            topLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28.0))
        Else
            ' Narrower Selected Song box, with extra room for Starting Audio Settings.
            topLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0))
            topLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0))
        End If
        topLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0))

        Dim selectedSongGroup As New GroupBox()
        selectedSongGroup.Text = "Selected Song"
        selectedSongGroup.Dock = DockStyle.Fill
        selectedSongGroup.Padding = New Padding(10)
        selectedSongGroup.Margin = New Padding(0, 0, 6, 0)

        lblSelectedSong = New Label()
        lblSelectedSong.Dock = DockStyle.Fill
        lblSelectedSong.AutoSize = False
        lblSelectedSong.TextAlign = Drawing.ContentAlignment.MiddleLeft
        ' Built once at construction. The label does not change when a different singer is picked.
        lblSelectedSong.Text =
            "Venue: " & CurrentVenueName & Environment.NewLine &
            "Disc ID: " & SelectedTrack.DiscCode & Environment.NewLine &
            "Artist: " & SelectedTrack.Artist & Environment.NewLine &
            "Song: " & SelectedTrack.Title

        selectedSongGroup.Controls.Add(lblSelectedSong)

        Dim audioSettingsGroup = BuildStartingAudioSettingsGroup()

        topLayout.Controls.Add(selectedSongGroup, 0, 0)
        topLayout.Controls.Add(audioSettingsGroup, 1, 0)

        If ShouldShowQueueOptionsPanel() Then
            Dim queueAssignmentGroup As GroupBox = BuildQueueAssignmentGroup()
            topLayout.Controls.Add(queueAssignmentGroup, 2, 0)
        End If

        Dim searchLayout As New TableLayoutPanel()
        searchLayout.Dock = DockStyle.Fill
        ' The third column holds Rename Current Singer, which exists only in edit mode.
        searchLayout.ColumnCount = If(IsEditMode, 3, 2)
        searchLayout.RowCount = 1
        searchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 160.0))
        searchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0))
        If IsEditMode Then
            searchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230.0))
        End If

        lblSingerSearch = New Label()
        lblSingerSearch.Dock = DockStyle.Fill
        ' The caption follows the mode: in add mode the box is where a new singer's name is typed,
        ' and in edit mode it is mainly a search.
        lblSingerSearch.Text = If(IsEditMode, "Search for singer:", "Singer name:")
        lblSingerSearch.TextAlign = Drawing.ContentAlignment.MiddleLeft

        txtSingerSearch = New TextBox()
        txtSingerSearch.Dock = DockStyle.Fill
        AddHandler txtSingerSearch.TextChanged, AddressOf txtSingerSearch_TextChanged

        searchLayout.Controls.Add(lblSingerSearch, 0, 0)
        searchLayout.Controls.Add(txtSingerSearch, 1, 0)

        If IsEditMode Then
            Me.cmdRenameCurrentSinger = New Button()
            Me.cmdRenameCurrentSinger.Text = "Rename Current Singer"
            Me.cmdRenameCurrentSinger.Dock = DockStyle.Fill
            Me.cmdRenameCurrentSinger.Margin = New Padding(8, 0, 0, 0)
            KaraPlayerStyleHelper.AddThemeTag(cmdRenameCurrentSinger, "Secondary")
            AddHandler cmdRenameCurrentSinger.Click, AddressOf cmdRenameCurrentSinger_Click
            searchLayout.Controls.Add(cmdRenameCurrentSinger, 2, 0)
        End If

        ' Keep the main table rows in agreement with the actual changeable sections.
        ' The old separate help strip has been folded into the singer name area.
        mainLayout.RowStyles(2).Height = 0.0F

        Dim suggestionLabel As New Label()
        suggestionLabel.Dock = DockStyle.Fill
        suggestionLabel.Text = "Existing singers — current venue matches appear first:"
        suggestionLabel.TextAlign = Drawing.ContentAlignment.BottomLeft
        KaraPlayerStyleHelper.AddThemeTag(suggestionLabel, "Muted")

        grdSingerSuggestions = New DataGridView()
        grdSingerSuggestions.Dock = DockStyle.Fill
        ' Read-only, single full-row selection. The current row is the singer every action uses,
        ' through GetSelectedSinger.
        grdSingerSuggestions.ReadOnly = True
        grdSingerSuggestions.AllowUserToAddRows = False
        grdSingerSuggestions.AllowUserToDeleteRows = False
        grdSingerSuggestions.AllowUserToResizeRows = False
        grdSingerSuggestions.MultiSelect = False
        grdSingerSuggestions.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdSingerSuggestions.RowHeadersVisible = False
        ' Columns are defined by hand in ConfigureSingerSuggestionGrid and bound by property name,
        ' so rebinding the data source never adds or reorders columns.
        grdSingerSuggestions.AutoGenerateColumns = False
        ' ConfigureSingerSuggestionGrid resets this template's height to 34 straight afterwards.
        grdSingerSuggestions.RowTemplate = New DataGridViewRow() With {.Height = 32}
        ConfigureSingerSuggestionGrid()
        ' KeyDown swallows Enter so it cannot act on the grid. Double-click and the button share
        ' UseSelectedSinger. Selection changes drive audio recall and button states.
        AddHandler grdSingerSuggestions.KeyDown, AddressOf grdSingerSuggestions_KeyDown
        AddHandler grdSingerSuggestions.CellDoubleClick, AddressOf grdSingerSuggestions_CellDoubleClick
        AddHandler grdSingerSuggestions.SelectionChanged, AddressOf grdSingerSuggestions_SelectionChanged

        Dim bottomPanel As New FlowLayoutPanel()
        bottomPanel.Dock = DockStyle.Fill
        ' A right-to-left flow puts the first added control at the right edge: Cancel is
        ' rightmost, then Create New Singer in add mode, then the primary action.
        bottomPanel.FlowDirection = FlowDirection.RightToLeft
        bottomPanel.WrapContents = False
        bottomPanel.Padding = New Padding(0, 10, 0, 0)

        cmdCancel = New Button()
        cmdCancel.Text = "Cancel"

        cmdAddNewSinger = New Button()
        cmdAddNewSinger.Text = "Create New Singer"

        cmdUseSelectedSinger = New Button()
        cmdUseSelectedSinger.Text = If(IsEditMode, "Apply Changes", "Use Selected Singer")

        KaraPlayerStyleHelper.AddThemeTag(cmdUseSelectedSinger, "Primary")
        KaraPlayerStyleHelper.AddThemeTag(cmdAddNewSinger, "Secondary")
        KaraPlayerStyleHelper.AddThemeTag(cmdCancel, "Secondary")
        PrepareBottomActionButton(cmdCancel)
        PrepareBottomActionButton(cmdAddNewSinger)
        PrepareBottomActionButton(cmdUseSelectedSinger)

        AddHandler cmdCancel.Click, AddressOf cmdCancel_Click
        AddHandler cmdAddNewSinger.Click, AddressOf cmdAddNewSinger_Click
        AddHandler cmdUseSelectedSinger.Click, AddressOf cmdUseSelectedSinger_Click

        bottomPanel.Controls.Add(cmdCancel)
        ' Edit mode never shows Create New Singer, and UpdateSingerActionButtonStates keeps it
        ' disabled there as well.
        If Not IsEditMode Then
            bottomPanel.Controls.Add(cmdAddNewSinger)
        End If
        bottomPanel.Controls.Add(cmdUseSelectedSinger)

        mainLayout.Controls.Add(topLayout, 0, 0)
        mainLayout.Controls.Add(searchLayout, 0, 1)
        mainLayout.Controls.Add(suggestionLabel, 0, 3)

        ' Keep the suggestions grid and singer notes together in the one row
        ' that grows when the window grows. This is more stable than using
        ' row percentages for panels with mixed fixed and fill children.
        Dim suggestionsAndNotesLayout As New TableLayoutPanel()
        suggestionsAndNotesLayout.Dock = DockStyle.Fill
        suggestionsAndNotesLayout.ColumnCount = 1
        suggestionsAndNotesLayout.RowCount = 2
        suggestionsAndNotesLayout.Margin = New Padding(0)
        suggestionsAndNotesLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0))
        suggestionsAndNotesLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 96.0))

        suggestionsAndNotesLayout.Controls.Add(grdSingerSuggestions, 0, 0)
        singerNotes = New SingerNotesEditor(True)
        suggestionsAndNotesLayout.Controls.Add(singerNotes, 0, 1)
        singerNotes.BindTo(Me, grdSingerSuggestions)

        mainLayout.Controls.Add(suggestionsAndNotesLayout, 0, 4)
        mainLayout.Controls.Add(bottomPanel, 0, 5)

        Controls.Add(mainLayout)
        KaraPlayerStyleHelper.ApplyDialogFormStyle(Me)

        KaraPlayerStyleHelper.ApplyGridStyle(grdSingerSuggestions, KaraPlayerThemeArea.Dialog)

        ' No accept button. Enter is handled in ProcessCmdKey so it cannot submit by accident,
        ' while Esc still reaches Cancel through CancelButton.
        Me.AcceptButton = Nothing
        Me.CancelButton = cmdCancel

        ' Order matters here. The audio labels get their first text, then the first search fills
        ' the grid, and only then does edit mode load the entry. The entry's key and tempo survive
        ' the refreshes its loading triggers, because edit-mode refreshes only redraw the audio
        ' display.
        ResetStartingAudioSettings()
        RefreshSingerSuggestions()

        If IsEditMode Then
            ' Setting the checkbox and the search text inside this call each trigger another
            ' suggestion refresh through their change handlers.
            LoadQueueEntryForEditing()
        End If

        If IsEditMode Then
            ' Edit mode starts focused on Cancel, where Enter closes without changes. Add mode
            ' starts in the name box with its text selected, so typing replaces it.
            cmdCancel.Focus()
        Else
            txtSingerSearch.Focus()
            txtSingerSearch.SelectAll()
        End If

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        ' Sizing waits until the form is shown, so Owner and the monitor it is on are known.
        FitAddSingerWindowToWorkingArea()

        ' The DataGridView and its hidden singer identity notes can win focus while
        ' the form is being built. Put keyboard focus back on the primary input
        ' after the window has actually been shown so Enter/Tab work immediately.
        If IsEditMode Then
            If cmdCancel IsNot Nothing Then
                cmdCancel.Select()
                cmdCancel.Focus()
            End If
        ElseIf txtSingerSearch IsNot Nothing Then
            txtSingerSearch.Select()
            txtSingerSearch.Focus()
            txtSingerSearch.SelectAll()
        End If

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub FitAddSingerWindowToWorkingArea()

        ' Code-built forms do not always inherit the desired responsive layout
        ' from the Designer when a parent form is maximised. Calculate the final
        ' sensible form size here, using the same monitor as the owner, then centre it.

        Dim ownerScreen As Screen
        ' Uses the owner's monitor when there is a live owner, and otherwise the monitor the form
        ' is on.
        If Owner IsNot Nothing AndAlso Not Owner.IsDisposed Then
            ownerScreen = Screen.FromControl(Owner)
        Else
            ownerScreen = Screen.FromControl(Me)
        End If

        Dim workingArea As Rectangle = ownerScreen.WorkingArea
        ' Leaves a 24 px margin inside the working area but never plans for less than 640 x 600.
        ' For example, a 1920 x 1040 working area gives a 1896 x 1016 limit, so the 1160 x 780
        ' starting size is kept.
        Dim availableWidth As Integer = Math.Max(640, workingArea.Width - 24)
        Dim availableHeight As Integer = Math.Max(600, workingArea.Height - 24)
        Me.MaximumSize = New Size(availableWidth, availableHeight)
        Me.Size = New Size(Math.Min(Me.Width, availableWidth), Math.Min(Me.Height, availableHeight))

        ' Centres the form in the working area, keeping it at least 12 px from the left and top
        ' edges. For a 1920 x 1040 area and a 1160 x 780 form this gives left + 760 \ 2 = left +
        ' 380 and top + 260 \ 2 = top + 130.
        Me.Location = New Point(
            workingArea.Left + Math.Max(12, (workingArea.Width - Me.Width) \ 2),
            workingArea.Top + Math.Max(12, (workingArea.Height - Me.Height) \ 2))

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function BuildQueueAssignmentGroup() As GroupBox
        ' Built only when ShouldShowQueueOptionsPanel is True. The checkbox holds the
        ' keep-in-queue flag that IsKeepingSingerInQueue reads and the edit saves pass to the
        ' database.
        Dim queueAssignmentGroup As New GroupBox()
        queueAssignmentGroup.Text = If(IsEditMode, "Queue Options", "Selected Queue Singer")
        queueAssignmentGroup.Dock = DockStyle.Fill
        queueAssignmentGroup.Padding = New Padding(10)
        queueAssignmentGroup.Margin = New Padding(6, 0, 0, 0)

        Dim queueAssignmentLayout As New TableLayoutPanel()
        queueAssignmentLayout.Dock = DockStyle.Fill
        queueAssignmentLayout.ColumnCount = 1
        queueAssignmentLayout.RowCount = 2
        queueAssignmentLayout.Margin = New Padding(0)
        queueAssignmentLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0))
        queueAssignmentLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0))

        chkAssignSongToSelectedQueueEntry = New CheckBox()
        chkAssignSongToSelectedQueueEntry.Text = If(IsEditMode, "Keep singer in queue", "Keep singer in queue")
        chkAssignSongToSelectedQueueEntry.Dock = DockStyle.Fill
        chkAssignSongToSelectedQueueEntry.AutoSize = False
        chkAssignSongToSelectedQueueEntry.TextAlign = ContentAlignment.MiddleLeft

        lblQueueAssignmentMessage = New Label()
        lblQueueAssignmentMessage.Dock = DockStyle.Fill
        lblQueueAssignmentMessage.AutoSize = False
        lblQueueAssignmentMessage.TextAlign = ContentAlignment.TopLeft
        ' Edit mode shows a fixed prompt here. The other branch takes its text from
        ' GetSongUpdateMessageText.
        lblQueueAssignmentMessage.Text =
            If(IsEditMode,
               "Tick to keep this singer in the queue after they sing.",
               GetSongUpdateMessageText(False))
        lblQueueAssignmentMessage.Font = New Font("Arial Narrow", 11.0!, FontStyle.Regular)
        KaraPlayerStyleHelper.AddThemeTag(lblQueueAssignmentMessage, "Muted")

        ' CheckedChanged fires only when Checked actually changes. When LoadQueueEntryForEditing
        ' sets it to False, this handler does not fire; when it sets True, the label and the
        ' suggestions refresh.
        AddHandler chkAssignSongToSelectedQueueEntry.CheckedChanged, AddressOf chkAssignSongToSelectedQueueEntry_CheckedChanged

        queueAssignmentLayout.Controls.Add(chkAssignSongToSelectedQueueEntry, 0, 0)
        queueAssignmentLayout.Controls.Add(lblQueueAssignmentMessage, 0, 1)
        queueAssignmentGroup.Controls.Add(queueAssignmentLayout)

        Return queueAssignmentGroup
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function ShouldShowQueueOptionsPanel() As Boolean
        ' Only edit mode needs queue options. If a singer has no song yet, KaraPlayer
        ' is adding a queue entry. If they have a song, the rename button handles name changes.
        Return IsEditMode
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function GetSongUpdateMessageText(IsChecked As Boolean) As String
        ' Three outcomes: a prompt to pick a queued singer first when there is no entry, a
        ' confirmation naming the singer when ticked, or an invitation naming the singer when
        ' unticked.
        If QueueEntryForSongUpdate Is Nothing Then
            Return "Select a queued singer before opening this form to update their song."
        End If

        If IsChecked Then
            Return "This will change the selected queued singer to this song: " & QueueEntryForSongUpdate.SingerForPresenter
        End If

        Return "Tick to add or change the song for the selected singer already in the queue: " & QueueEntryForSongUpdate.SingerForPresenter
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function BuildStartingAudioSettingsGroup() As GroupBox
        ' The six step buttons and two value labels are created before the rows are built. The
        ' fields, the row layouts and the click handlers then all refer to the same instances.
        Dim audioSettingsGroup As New GroupBox()
        audioSettingsGroup.Text = "Starting Audio Settings"
        audioSettingsGroup.Dock = DockStyle.Fill
        audioSettingsGroup.Padding = New Padding(10)
        audioSettingsGroup.Margin = New Padding(6, 0, 0, 0)

        Dim audioLayout As New TableLayoutPanel()
        audioLayout.Dock = DockStyle.Fill
        audioLayout.ColumnCount = 1
        audioLayout.RowCount = 3
        audioLayout.Padding = New Padding(0)
        audioLayout.Margin = New Padding(0)
        audioLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 82.0))
        audioLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50.0))
        audioLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50.0))

        Dim introLabel As New Label()
        introLabel.Dock = DockStyle.Fill
        introLabel.AutoSize = False
        introLabel.TextAlign = ContentAlignment.MiddleLeft
        introLabel.Text = "Settings are recalled automatically when an existing singer has previously performed this song."
        introLabel.Font = New Font("Arial Narrow", 12.0!, FontStyle.Regular)

        lblStartingKeyChangeValue = New Label()
        lblStartingTempoChangeValue = New Label()

        cmdStartingKeyLower = New Button()
        cmdStartingKeyReset = New Button()
        cmdStartingKeyHigher = New Button()
        cmdStartingTempoSlower = New Button()
        cmdStartingTempoReset = New Button()
        cmdStartingTempoFaster = New Button()

        ' The button captions state the step sizes the click handlers apply: key by 1, tempo by
        ' TempoChangeStep percent.
        Dim keyRow = BuildAudioAdjustmentRow("Key:", lblStartingKeyChangeValue, cmdStartingKeyLower, "-1", cmdStartingKeyReset, "0", cmdStartingKeyHigher, "+1")
        Dim tempoRow = BuildAudioAdjustmentRow("Tempo:", lblStartingTempoChangeValue, cmdStartingTempoSlower, "-5%", cmdStartingTempoReset, "0", cmdStartingTempoFaster, "+5%")

        AddHandler cmdStartingKeyLower.Click, AddressOf cmdStartingKeyLower_Click
        AddHandler cmdStartingKeyReset.Click, AddressOf cmdStartingKeyReset_Click
        AddHandler cmdStartingKeyHigher.Click, AddressOf cmdStartingKeyHigher_Click
        AddHandler cmdStartingTempoSlower.Click, AddressOf cmdStartingTempoSlower_Click
        AddHandler cmdStartingTempoReset.Click, AddressOf cmdStartingTempoReset_Click
        AddHandler cmdStartingTempoFaster.Click, AddressOf cmdStartingTempoFaster_Click

        audioLayout.Controls.Add(introLabel, 0, 0)
        audioLayout.Controls.Add(keyRow, 0, 1)
        audioLayout.Controls.Add(tempoRow, 0, 2)

        audioSettingsGroup.Controls.Add(audioLayout)
        Return audioSettingsGroup

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function BuildAudioAdjustmentRow(DescriptionText As String, ValueLabel As Label, DecreaseButton As Button, DecreaseButtonText As String, ResetButton As Button, ResetButtonText As String, IncreaseButton As Button, IncreaseButtonText As String) As TableLayoutPanel
        ' Six columns: caption, current value, decrease, reset, increase, and a fill column that
        ' absorbs spare width so the three buttons stay 76 px wide.
        Dim audioRowLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        audioRowLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 64.0))
        audioRowLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58.0))
        audioRowLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 76.0))
        audioRowLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 76.0))
        audioRowLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 76.0))
        audioRowLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0))
        audioRowLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0))

        Dim labelControl As New Label
        labelControl.Dock = DockStyle.Fill
        labelControl.AutoSize = False
        labelControl.Text = DescriptionText
        labelControl.TextAlign = ContentAlignment.MiddleLeft
        labelControl.Font = New Font("Arial Narrow", 12.0!, FontStyle.Bold)

        ' The caller's value label is styled in place, so the caller keeps its own reference for
        ' updating the text later.
        ValueLabel.Dock = DockStyle.Fill
        ValueLabel.AutoSize = False
        ValueLabel.TextAlign = ContentAlignment.MiddleCenter
        ValueLabel.Font = New Font("Arial Narrow", 12.0!, FontStyle.Bold)
        ValueLabel.Margin = New Padding(0, 0, 6, 0)

        PrepareAudioAdjustmentButton(DecreaseButton, DecreaseButtonText)
        PrepareAudioAdjustmentButton(ResetButton, ResetButtonText)
        PrepareAudioAdjustmentButton(IncreaseButton, IncreaseButtonText)

        audioRowLayout.Controls.Add(labelControl, 0, 0)
        audioRowLayout.Controls.Add(ValueLabel, 1, 0)
        audioRowLayout.Controls.Add(DecreaseButton, 2, 0)
        audioRowLayout.Controls.Add(ResetButton, 3, 0)
        audioRowLayout.Controls.Add(IncreaseButton, 4, 0)

        Return audioRowLayout
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub PrepareBottomActionButton(ButtonControl As Button)
        ' Fixed 175 x 60 buttons with AutoSize off, so the right-to-left bottom panel keeps the
        ' same spacing in both modes.
        ButtonControl.Width = 175
        ButtonControl.Height = 60
        ButtonControl.Margin = New Padding(4, 0, 4, 0)
        ButtonControl.TextAlign = ContentAlignment.MiddleCenter
        ButtonControl.ImageAlign = ContentAlignment.MiddleCenter
        ButtonControl.TextImageRelation = TextImageRelation.Overlay
        ButtonControl.Padding = New Padding(0)
        ButtonControl.AutoSize = False
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub PrepareAudioAdjustmentButton(ButtonControl As Button, ButtonText As String)
        ' Each step button fills its table cell, so the row's fixed column widths decide the
        ' button size.
        ButtonControl.Dock = DockStyle.Fill
        ButtonControl.Text = ButtonText
        ButtonControl.Margin = New Padding(2)
        ButtonControl.AutoSize = False
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub ConfigureSingerSuggestionGrid()
        ' Clears first so that calling this again rebuilds the columns instead of duplicating
        ' them.
        grdSingerSuggestions.Columns.Clear()

        ' Give the header extra height so multi-word headings
        ' are not cut off.
        grdSingerSuggestions.ColumnHeadersHeight = 42
        grdSingerSuggestions.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdSingerSuggestions.RowTemplate.Height = 34

        ' Hidden, but bound, so each row still carries its singer ID. SelectSingerSuggestionByID
        ' reads the ID from DataBoundItem rather than from this cell.
        Dim singerIDColumn As New DataGridViewTextBoxColumn()
        singerIDColumn.Name = "SingerID"
        singerIDColumn.DataPropertyName = "SingerID"
        singerIDColumn.Visible = False

        ' Named DisplayName because several methods set CurrentCell through Cells("DisplayName").
        ' The text shown comes from the bound SingerNameForPresenter property.
        Dim nameColumn As New DataGridViewTextBoxColumn()
        nameColumn.Name = "DisplayName"
        nameColumn.HeaderText = "Singer Name"
        nameColumn.DataPropertyName = "SingerNameForPresenter"
        nameColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        nameColumn.MinimumWidth = 250

        ' SingerSuggestionRowLooksCurrentVenue reads VenueMatch and TimesUsedAtVenue back as cell
        ' text. Renaming these columns would change which rows count as belonging to this venue.
        Dim venueColumn As New DataGridViewTextBoxColumn()
        venueColumn.Name = "VenueMatch"
        venueColumn.HeaderText = "Venue"
        venueColumn.DataPropertyName = "VenueMatch"
        venueColumn.Width = 150

        Dim sangThisSongColumn As New DataGridViewTextBoxColumn()
        sangThisSongColumn.Name = "SangThisSong"
        sangThisSongColumn.HeaderText = "Sang Song"
        sangThisSongColumn.DataPropertyName = "SangThisSong"
        sangThisSongColumn.Width = 135

        Dim timesUsedColumn As New DataGridViewTextBoxColumn()
        timesUsedColumn.Name = "TimesUsedAtVenue"
        timesUsedColumn.HeaderText = "Times Here"
        timesUsedColumn.DataPropertyName = "TimesUsedAtVenue"
        timesUsedColumn.Width = 125

        Dim lastUsedColumn As New DataGridViewTextBoxColumn()
        lastUsedColumn.Name = "LastUsed"
        lastUsedColumn.HeaderText = "Last Used"
        lastUsedColumn.DataPropertyName = "LastUsed"
        lastUsedColumn.Width = 220

        grdSingerSuggestions.Columns.Add(singerIDColumn)
        grdSingerSuggestions.Columns.Add(nameColumn)
        grdSingerSuggestions.Columns.Add(venueColumn)
        grdSingerSuggestions.Columns.Add(sangThisSongColumn)
        grdSingerSuggestions.Columns.Add(timesUsedColumn)
        grdSingerSuggestions.Columns.Add(lastUsedColumn)

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub ApplyPresenterSingerNamesToSingerSuggestions(SingerSuggestions As List(Of DatabaseHelper.SingerSearchResult))

        ' Gives singers who share a name at this venue distinguishable labels by appending their
        ' ID. With no list or no venue it returns at once, and PresenterDisplayName keeps whatever
        ' the search supplied.
        If SingerSuggestions Is Nothing Then
            Exit Sub
        End If

        If CurrentVenueID <= 0 Then
            Exit Sub
        End If

        ' Caches one database lookup per distinct name, keyed on the trimmed upper-case name. A
        ' list with many rows of the same name therefore queries only once.
        Dim exactVenueMatchSummaries As New Dictionary(Of String, List(Of DatabaseHelper.VenueSingerNameMatchSummary))(StringComparer.OrdinalIgnoreCase)

        For i As Integer = 0 To SingerSuggestions.Count - 1
            Dim SingerSuggestion As DatabaseHelper.SingerSearchResult = SingerSuggestions(i)
            ' Every row defaults to its plain name. Rows without a positive ID or without a name
            ' keep it; only ambiguous names get the ID suffix below.
            SingerSuggestion.PresenterDisplayName = SingerSuggestion.DisplayName

            If SingerSuggestion.SingerID <= 0 Then
                Continue For
            End If

            Dim SingerNameKey As String = If(SingerSuggestion.DisplayName, "").Trim().ToUpperInvariant()
            If String.IsNullOrWhiteSpace(SingerNameKey) Then
                Continue For
            End If

            If Not exactVenueMatchSummaries.ContainsKey(SingerNameKey) Then
                exactVenueMatchSummaries.Add(
                    SingerNameKey,
                    DatabaseHelper.GetExactVenueSingerNameMatches(CurrentVenueID, SingerSuggestion.DisplayName, 0))
            End If

            ' More than one singer has exactly this name at the venue. For example, two "Sam"
            ' records with IDs 14 and 27 are shown as "Sam (#14)" and "Sam (#27)".
            If exactVenueMatchSummaries(SingerNameKey).Count > 1 Then
                SingerSuggestion.PresenterDisplayName = SingerSuggestion.DisplayName & " (#" & SingerSuggestion.SingerID.ToString() & ")"
            End If
        Next

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean

        ' Catches Enter before any control sees it. Enter is always consumed here, so it never
        ' reaches the grid or a focused button's click. The two cases below are the only ones that
        ' act on it.
        If keyData = Keys.Enter Then

            ' In edit mode Enter acts only when Cancel has focus, which is where BuildInterface
            ' and OnShown place it.
            If IsEditMode AndAlso cmdCancel IsNot Nothing AndAlso cmdCancel.Focused Then
                cmdCancel.PerformClick()
                Return True
            End If

            ' Enter never changes data. If KaraPlayer cannot logically submit from the
            ' current focus, swallow it so the user cannot trigger the *Default* button by accident.
            If Not IsEditMode Then
                Dim TypedSingerName As String = ""

                If txtSingerSearch IsNot Nothing Then
                    TypedSingerName = txtSingerSearch.Text.Trim()
                End If

                Dim SingerNameHasBeenTyped As Boolean = Not String.IsNullOrWhiteSpace(TypedSingerName)
                Dim SuggestionListHasRows As Boolean = (grdSingerSuggestions IsNot Nothing AndAlso grdSingerSuggestions.Rows.Count > 0)

                ' In add mode Enter creates a new singer only when a name is typed and the search
                ' found no rows, so there is nobody to pick. With rows present it does nothing,
                ' and the user must choose a row or click a button.
                If SingerNameHasBeenTyped AndAlso Not SuggestionListHasRows Then
                    If cmdAddNewSinger IsNot Nothing AndAlso cmdAddNewSinger.Enabled Then
                        cmdAddNewSinger.PerformClick()
                    End If

                End If

            End If

            ' Returning True marks Enter as handled in every branch, including the ones that did
            ' nothing.
            Return True

        End If

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub txtSingerSearch_TextChanged(sender As Object, e As EventArgs)
        ' Each keystroke reruns the database search. The button refresh after it repeats the state
        ' update for cases where the search returned early.
        RefreshSingerSuggestions()
        UpdateSingerActionButtonStates()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub RefreshSingerSuggestions()

        ' Preview layout shows an empty grid and makes no database calls.
        If layoutPreview Then
            Exit Sub
        End If

        Try

            If IsUpdatingSongForSelectedQueuedSinger() Then
                LoadSelectedQueueEntrySingerSuggestion()
                Exit Sub
            End If

            ' Searches the typed text at this venue for this track, limited to 100 rows. The
            ' results fill the venue, Sang Song, times-here and last-used columns.
            Dim MatchingSingers = DatabaseHelper.SearchSingersForVenue(txtSingerSearch.Text, CurrentVenueID, SelectedTrack.TrackID, 100)

            ' Labels must be set before binding so the grid shows the disambiguated names.
            ApplyPresenterSingerNamesToSingerSuggestions(MatchingSingers)

            ' Suppresses SelectionChanged during rebinding. Otherwise both the binding and the row
            ' 0 selection would each load audio settings from the database.
            IgnoreSingerSelectionChanged = True

            ' Setting the source to Nothing first forces a full rebind to the new list.
            grdSingerSuggestions.DataSource = Nothing
            grdSingerSuggestions.DataSource = MatchingSingers

            ' The first row always becomes current when rows exist, so Use Selected Singer has a
            ' target. With no rows nothing is current, and GetSelectedSinger returns Nothing.
            If grdSingerSuggestions.Rows.Count > 0 Then
                grdSingerSuggestions.Rows(0).Selected = True
                grdSingerSuggestions.CurrentCell = grdSingerSuggestions.Rows(0).Cells("DisplayName")
            Else
                grdSingerSuggestions.ClearSelection()
                grdSingerSuggestions.CurrentCell = Nothing
            End If

            IgnoreSingerSelectionChanged = False

            ' Edit mode keeps the entry's own key and tempo and only redraws. Add mode recalls the
            ' first row's last settings for this track, or resets both to 0 when the list is
            ' empty.
            If IsEditMode Then
                UpdateStartingAudioAdjustmentDisplay()
            ElseIf grdSingerSuggestions.Rows.Count > 0 Then
                LoadAudioSettingsForSelectedSinger()
            Else
                ResetStartingAudioSettings()
            End If

            UpdateSingerActionButtonStates()

        Catch ex As Exception
            ' On failure the flag is cleared and the grid emptied. The audio settings then follow
            ' the same per-mode rule as above before the error dialog is shown.
            IgnoreSingerSelectionChanged = False
            grdSingerSuggestions.DataSource = Nothing
            If Not IsEditMode Then
                ResetStartingAudioSettings()
            Else
                UpdateStartingAudioAdjustmentDisplay()
            End If
            UpdateSingerActionButtonStates()
            frmKaraPlayerDialog.ShowError(Me, "Singer Search Error", "The singer suggestions could not be loaded." + Environment.NewLine + Environment.NewLine + ex.Message, "OK")
        End Try

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function IsAssigningSongToSelectedQueueEntry() As Boolean

        ' Earlier versions tried writing a song into an existing queue row.
        ' KaraPlayer should not do that from this dialog any more.
        ' New singers are added as new queue rows. Existing singer/song
        ' additions use the Add Existing Singer menu. So this should now
        ' always tell the rest of the form not to use the update-song path.
        Return IsUpdatingSongForSelectedQueuedSinger()

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function IsUpdatingSongForSelectedQueuedSinger() As Boolean

        ' Ignore any older setting or half-made state. This form is singer-only
        ' now, so "update selected queue entry song" should always be turned off.
        Return False

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function IsKeepingSingerInQueue() As Boolean
        ' AndAlso stops at IsEditMode, so in add mode the checkbox is never read. That matters
        ' because the add saves evaluate this inside Task.Run on a worker thread. In edit mode a
        ' missing checkbox counts as not keeping the singer.
        Return IsEditMode AndAlso chkAssignSongToSelectedQueueEntry IsNot Nothing AndAlso chkAssignSongToSelectedQueueEntry.Checked
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub LoadSelectedQueueEntrySingerSuggestion()

        ' Shows only the queued entry's singer as a single row instead of search results. Does
        ' nothing when no such entry exists.
        If QueueEntryForSongUpdate Is Nothing Then
            Exit Sub
        End If

        Dim ExistingSinger As New List(Of DatabaseHelper.SingerSearchResult)
        ExistingSinger.Add(
            New DatabaseHelper.SingerSearchResult() With {
                .SingerID = QueueEntryForSongUpdate.SingerID,
                .DisplayName = QueueEntryForSongUpdate.Singer,
                .PresenterDisplayName = QueueEntryForSongUpdate.SingerForPresenter,
                .VenueMatch = "Queued singer",
                .TimesUsedAtVenue = 0,
                .LastUsed = "",
                .SangThisSong = "No"})

        ' Suppressed for the same reason as in RefreshSingerSuggestions: the rebinding and the row
        ' 0 selection should not each reload audio settings.
        IgnoreSingerSelectionChanged = True

        grdSingerSuggestions.DataSource = Nothing
        grdSingerSuggestions.DataSource = ExistingSinger

        If grdSingerSuggestions.Rows.Count > 0 Then
            grdSingerSuggestions.Rows(0).Selected = True
            grdSingerSuggestions.CurrentCell = grdSingerSuggestions.Rows(0).Cells("DisplayName")
        End If

        IgnoreSingerSelectionChanged = False
        ' Only redraws, so the key and tempo already chosen stay as they are.
        UpdateStartingAudioAdjustmentDisplay()

        UpdateSingerActionButtonStates()

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub chkAssignSongToSelectedQueueEntry_CheckedChanged(sender As Object, e As EventArgs)

        ' The name box stays usable exactly when IsAssigningSongToSelectedQueueEntry returns
        ' False.
        If txtSingerSearch IsNot Nothing Then
            txtSingerSearch.Enabled = Not IsAssigningSongToSelectedQueueEntry()
        End If

        If lblQueueAssignmentMessage IsNot Nothing Then
            ' Edit mode toggles between two keep-in-queue sentences. The other mode reuses
            ' GetSongUpdateMessageText.
            If IsEditMode Then
                lblQueueAssignmentMessage.Text = If(IsKeepingSingerInQueue(), "This singer will remain in the queue after this song is started.", "Tick to keep this singer in the queue after they sing.")
            Else
                lblQueueAssignmentMessage.Text = GetSongUpdateMessageText(IsUpdatingSongForSelectedQueuedSinger())
            End If
        End If

        ' Refreshes so the grid and buttons follow the new checkbox state. In edit mode this
        ' leaves key and tempo untouched.
        RefreshSingerSuggestions()

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub grdSingerSuggestions_SelectionChanged(sender As Object, e As EventArgs)

        ' Ignores selections made by code while the grid is rebound. Those callers load or redraw
        ' the settings themselves.
        If IgnoreSingerSelectionChanged Then
            Exit Sub
        End If

        ' A row picked in edit mode does not recall history, so the entry's current key and tempo
        ' stay. In add mode the picked singer's last settings for this track are loaded.
        If IsEditMode Then
            UpdateStartingAudioAdjustmentDisplay()
        Else
            LoadAudioSettingsForSelectedSinger()
        End If

        UpdateSingerActionButtonStates()

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub LoadAudioSettingsForSelectedSinger()
        Dim SelectedSinger = GetSelectedSinger()

        ' With no selected singer, both settings fall back to 0.
        If SelectedSinger Is Nothing Then
            ResetStartingAudioSettings()
            Exit Sub

        End If

        Try
            Dim recentSettings = DatabaseHelper.GetMostRecentSingerSongAudioSettings(SelectedSinger.SingerID, SelectedTrack.TrackID)
            ' When the singer has a previous record for this track, its key and tempo are used as
            ' stored, without clamping. Otherwise both start at 0.
            If recentSettings.SettingsFound Then
                StartingKeyChange = recentSettings.KeyChange
                StartingTempoChange = recentSettings.TempoChange
            Else
                StartingKeyChange = 0
                StartingTempoChange = 0
            End If
            UpdateStartingAudioAdjustmentDisplay()
        Catch ex As Exception
            ' A failed lookup falls back to 0 and 0 before the error dialog, so a save made
            ' afterwards uses neutral settings.
            ResetStartingAudioSettings()
            frmKaraPlayerDialog.ShowError(Me, "Audio Settings Error", "The singer's previous audio settings could not be loaded." + Environment.NewLine + Environment.NewLine + ex.Message, "OK")
        End Try
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub LoadQueueEntryForEditing()
        ' Key, tempo and keep-in-queue come from the entry before the search text is set. The
        ' edit-mode refreshes that follow only redraw, so they do not overwrite these values.
        If QueueEntryToEdit Is Nothing Then
            Exit Sub
        End If

        StartingKeyChange = QueueEntryToEdit.KeyChange
        StartingTempoChange = QueueEntryToEdit.TempoChange

        If chkAssignSongToSelectedQueueEntry IsNot Nothing Then
            chkAssignSongToSelectedQueueEntry.Checked = QueueEntryToEdit.KeepSingerInQueue
        End If

        If txtSingerSearch IsNot Nothing Then
            txtSingerSearch.Enabled = True
        End If

        ' Pre-load the textbox with the current singer's name, then the
        ' normal suggestion logic will show them plus similar matches.

        txtSingerSearch.Text = QueueEntryToEdit.Singer

        ' The refresh triggered by the text change selected row 0. This moves the selection to the
        ' entry's own singer when that ID is among the results, and leaves row 0 selected
        ' otherwise.
        SelectSingerSuggestionByID(QueueEntryToEdit.SingerID)
        UpdateStartingAudioAdjustmentDisplay()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub SelectSingerSuggestionByID(SingerID As Integer)
        ' IDs of zero or less are never looked up. The first row bound to a singer with this ID
        ' becomes the only selected row and the current row. SelectionChanged is not suppressed
        ' here, so it redraws audio and refreshes the buttons.
        If SingerID <= 0 Then
            Exit Sub
        End If

        For i As Integer = 0 To grdSingerSuggestions.Rows.Count - 1
            Dim SuggestionRowSingerResult = TryCast(grdSingerSuggestions.Rows(i).DataBoundItem, DatabaseHelper.SingerSearchResult)
            If SuggestionRowSingerResult IsNot Nothing AndAlso SuggestionRowSingerResult.SingerID = SingerID Then
                grdSingerSuggestions.ClearSelection()
                grdSingerSuggestions.Rows(i).Selected = True
                grdSingerSuggestions.CurrentCell = grdSingerSuggestions.Rows(i).Cells("DisplayName")
                Exit Sub
            End If
        Next

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function GetSelectedSinger() As DatabaseHelper.SingerSearchResult

        ' Relies on the current row rather than the Selected collection. Returns Nothing when
        ' there is no grid, the grid is empty, there is no current row, or the row is not bound to
        ' a SingerSearchResult.
        If grdSingerSuggestions Is Nothing Then
            Return Nothing
        End If

        If grdSingerSuggestions.Rows.Count = 0 Then
            Return Nothing
        End If

        If grdSingerSuggestions.CurrentRow Is Nothing Then
            Return Nothing
        End If

        Return TryCast(grdSingerSuggestions.CurrentRow.DataBoundItem, DatabaseHelper.SingerSearchResult)

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function GetExactCurrentVenueSingerMatches(SingerNameToMatch As String, Optional ExcludeSingerID As Integer = 0) As List(Of DatabaseHelper.SingerSearchResult)

        ' A blank name returns an empty list without touching the database. Otherwise each exact
        ' venue match, apart from ExcludeSingerID, is wrapped as a suggestion marked "This venue",
        ' so callers can pass it straight to SaveExistingSingerToQueue.
        Dim MatchingSingers As New List(Of DatabaseHelper.SingerSearchResult)

        If String.IsNullOrWhiteSpace(SingerNameToMatch) Then
            Return MatchingSingers
        End If

        Dim ExactSingerNameMatches As List(Of DatabaseHelper.VenueSingerNameMatchSummary) = DatabaseHelper.GetExactVenueSingerNameMatches(CurrentVenueID, SingerNameToMatch, ExcludeSingerID)
        For i As Integer = 0 To ExactSingerNameMatches.Count - 1
            Dim ExactSingerNameMatch As DatabaseHelper.VenueSingerNameMatchSummary = ExactSingerNameMatches(i)
            MatchingSingers.Add(
                New DatabaseHelper.SingerSearchResult() With {
                    .SingerID = ExactSingerNameMatch.SingerID,
                    .DisplayName = ExactSingerNameMatch.DisplayName,
                    .PresenterDisplayName = ExactSingerNameMatch.PresenterDisplayName,
                    .VenueMatch = "This venue",
                    .TimesUsedAtVenue = ExactSingerNameMatch.TimesUsedAtVenue,
                    .LastUsed = ExactSingerNameMatch.LastUsed,
                    .SangThisSong = "No"
                })
        Next

        Return MatchingSingers

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function SingerSuggestionRowLooksCurrentVenue(SuggestionRow As DataGridViewRow) As Boolean

        ' Decides from the row's cell text alone whether it belongs to this venue. Any of these
        ' counts: the venue cell contains "current" or "this", it contains the venue name, or the
        ' times-here cell parses as a number above 0. So "This venue" is true, "Other" with "0" is
        ' false, and an empty venue cell with "3" is true.
        If SuggestionRow Is Nothing Then
            Return False
        End If

        Dim SuggestionRowNameMatched As String = ""
        If grdSingerSuggestions IsNot Nothing AndAlso grdSingerSuggestions.Columns.Contains("VenueMatch") Then
            ' Convert.ToString turns a missing cell value into an empty string, so the Contains
            ' tests below always have text.
            SuggestionRowNameMatched = Convert.ToString(SuggestionRow.Cells("VenueMatch").Value).Trim().ToLowerInvariant()
        End If

        If SuggestionRowNameMatched.Contains("current") OrElse SuggestionRowNameMatched.Contains("this") Then
            Return True
        End If

        ' Both sides are trimmed and lower-cased, so the venue-name test ignores case.
        If Not String.IsNullOrWhiteSpace(CurrentVenueName) AndAlso SuggestionRowNameMatched.Contains(CurrentVenueName.Trim().ToLowerInvariant()) Then
            Return True
        End If

        ' Fallback for rows from older data or helper paths. If this singer has been
        ' used at the current venue, the row still represents the current-venue name.
        Dim SuggestionRowTimes As String = ""
        If grdSingerSuggestions IsNot Nothing AndAlso grdSingerSuggestions.Columns.Contains("TimesUsedAtVenue") Then
            SuggestionRowTimes = Convert.ToString(SuggestionRow.Cells("TimesUsedAtVenue").Value).Trim()
        End If

        Dim SuggestionRowUsageCount As Integer = 0
        ' A times-here value that is blank or not a number fails TryParse and does not count.
        If Integer.TryParse(SuggestionRowTimes, SuggestionRowUsageCount) AndAlso SuggestionRowUsageCount > 0 Then
            Return True
        End If

        Return False

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function GetSelectedExactCurrentVenueSingerForTypedName() As DatabaseHelper.SingerSearchResult

        ' Returns the highlighted singer only when it is the one the typed name refers to: the
        ' same name ignoring case and outer spaces, on a row that looks like this venue. Otherwise
        ' it returns Nothing, and callers fall back to the exact-match list.
        Dim TypedSingerName As String = txtSingerSearch.Text.Trim()

        If String.IsNullOrWhiteSpace(TypedSingerName) Then
            Return Nothing
        End If

        Dim SelectedSingerForName As DatabaseHelper.SingerSearchResult = GetSelectedSinger()

        If SelectedSingerForName Is Nothing Then
            Return Nothing
        End If

        If Not String.Equals(SelectedSingerForName.DisplayName.Trim(), TypedSingerName, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        If grdSingerSuggestions.CurrentRow Is Nothing Then
            Return Nothing
        End If

        If Not SingerSuggestionRowLooksCurrentVenue(grdSingerSuggestions.CurrentRow) Then
            Return Nothing
        End If

        Return SelectedSingerForName

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function NormaliseSingerSongText(TextToNormalise As String) As String

        ' Makes artist and title text comparable: trimmed, upper-cased, with runs of spaces
        ' collapsed. For example, "  the   Beatles " becomes "THE BEATLES". Each pass of the loop
        ' shortens longer runs until no double space remains.
        If TextToNormalise Is Nothing Then
            Return ""
        End If

        Dim NormalisedText As String = TextToNormalise.Trim().ToUpperInvariant()

        While NormalisedText.Contains("  ")
            NormalisedText = NormalisedText.Replace("  ", " ")
        End While

        Return NormalisedText

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function SingerSongAlreadyQueued(SingerID As Integer) As Boolean

        ' Without a positive singer ID and show ID there is nothing to compare, so it reports no
        ' duplicate.
        If SingerID <= 0 Then
            Return False
        End If

        If CurrentShowID <= 0 Then
            Return False
        End If

        Try
            ' Reads the show's whole active queue on every check. Any failure here jumps to the
            ' catch below.
            Dim ActiveQueue As List(Of DatabaseHelper.QueueEntrySummary) = DatabaseHelper.GetActiveQueueEntries(CurrentShowID)
            ' The comparison uses normalised artist and title, not track ID, so the same song from
            ' a different disc still counts as already queued.
            Dim SongArtist As String = NormaliseSingerSongText(SelectedTrack.Artist)
            Dim SongTitle As String = NormaliseSingerSongText(SelectedTrack.Title)

            For i As Integer = 0 To ActiveQueue.Count - 1
                Dim Entry As DatabaseHelper.QueueEntrySummary = ActiveQueue(i)

                ' The entry being edited is skipped, so it is not reported as a duplicate of
                ' itself.
                If IsEditMode AndAlso QueueEntryToEdit IsNot Nothing AndAlso Entry.QueueEntryID = QueueEntryToEdit.QueueEntryID Then
                    Continue For
                End If

                If Entry.SingerID = SingerID AndAlso
                   NormaliseSingerSongText(Entry.Artist) = SongArtist AndAlso
                   NormaliseSingerSongText(Entry.Song) = SongTitle Then
                    Return True
                End If
            Next

            Return False
        Catch ex As Exception
            ' A failed check shows the error and then reports a duplicate, so the caller asks for
            ' confirmation instead of adding without warning.
            frmKaraPlayerDialog.ShowError(Me, "Queue Check Error", "KaraPlayer could not check whether this singer already has this song waiting in the queue." + Environment.NewLine + Environment.NewLine + ex.Message, "OK")
            Return True
        End Try

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function ConfirmDuplicateSingerSongIfNeeded(SingerID As Integer, SingerName As String) As Boolean

        ' Returns True to continue: at once when no duplicate is found, otherwise only if the user
        ' chooses the continue button, whose caption depends on the mode.
        If Not SingerSongAlreadyQueued(SingerID) Then
            Return True
        End If

        Dim ContinueButtonText As String = If(IsEditMode, "Update Anyway", "Add Anyway")

        Return frmKaraPlayerDialog.ShowConfirmation(Me,
                                                    "Singer/Song Already in Queue",
                                                    "This singer already has this song waiting in the queue." + Environment.NewLine + Environment.NewLine +
                                                    "Singer: " & SingerName + Environment.NewLine +
                                                    "Song: " & SelectedTrack.Title + Environment.NewLine + Environment.NewLine +
                                                    "This may be intentional if they want a different karaoke version." + Environment.NewLine + Environment.NewLine +
                                                    "Do you want to continue?",
                                                    ContinueButtonText,
                                                    "Return to Editor",
                                                    KaraPlayerDialogIcon.Warning)

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub SubmitSingerFromTypedName()

        ' Refuses blank text here, before handing off to the edit path or the add path.
        Dim TypedSingerName As String = txtSingerSearch.Text.Trim()

        If String.IsNullOrWhiteSpace(TypedSingerName) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Singer Name Required", "Enter the singer name before adding a singer.", "OK")
            txtSingerSearch.Focus()
            Exit Sub
        End If

        If IsEditMode Then
            SubmitEditedSingerFromTypedName(TypedSingerName)
        Else
            SubmitNewQueueSingerFromTypedName(TypedSingerName)
        End If

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub SubmitEditedSingerFromTypedName(TypedSingerName As String)
        ' Renames the entry's current singer record to the typed name, then rewrites the entry
        ' with the same singer and the current key, tempo and keep flag. An entry to edit is
        ' required.
        If QueueEntryToEdit Is Nothing Then
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(TypedSingerName) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Singer Name Required", "Enter the singer name before updating the queued singer.", "OK")
            txtSingerSearch.Focus()
            Exit Sub

        End If

        Dim ChangedSingerName As String = TypedSingerName.Trim()
        ' A missing stored name counts as empty, so any typed name then differs from it.
        Dim CurrentSingerName As String = If(QueueEntryToEdit.Singer, "").Trim()

        ' Allow changing a singer back to their current/original name.
        ' Prevent changing the current singer into a name that is already used
        ' by another singer at this venue, because that would merge two
        ' separate singer records together accidentally.
        Dim SameAsOriginalName As Boolean = String.Equals(CurrentSingerName, ChangedSingerName, StringComparison.Ordinal)
        ' The matches exclude the singer being renamed, so their own record never blocks the
        ' rename. The name comparison is ordinal, so "sam" to "Sam" counts as a change and is
        ' blocked only if the lookup finds another singer.
        Dim ExactSingerNameMatches As List(Of DatabaseHelper.SingerSearchResult) = Me.GetExactCurrentVenueSingerMatches(ChangedSingerName, QueueEntryToEdit.SingerID)

        If Not SameAsOriginalName AndAlso ExactSingerNameMatches.Count > 0 Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "Singer Name Already Exists",
                "A singer called """ & ChangedSingerName & """ already exists at this venue." + Environment.NewLine + Environment.NewLine +
                "This form will not rename a singer to a name that already exists." + Environment.NewLine + Environment.NewLine +
                "To move this one song to the existing singer, select the correct singer from the list instead.",
                "OK")
            txtSingerSearch.Focus()
            txtSingerSearch.SelectAll()
            Exit Sub

        End If

        ' The rename runs first, then the queue row is updated. If the rename throws, the row is
        ' left as it was and the error appears with the dialog still open.
        Try
            ' Update the existing singer record first.
            DatabaseHelper.UpdateSingerDisplayName(QueueEntryToEdit.SingerID, CurrentShowID, ChangedSingerName)

            ' Then update the existing queue row. If this dialog is running against
            ' a saved song version, this links the edited singer to that version.
            DatabaseHelper.UpdateQueueEntryWithExistingSinger(
                CurrentShowID,
                CurrentVenueID,
                QueueEntryToEdit.QueueEntryID,
                QueueEntryToEdit.SingerID,
                StartingKeyChange,
                StartingTempoChange,
                If(IsUpdatingSongForSelectedQueuedSinger(), SelectedTrack.TrackID, 0),
                True, IsKeepingSingerInQueue())

            ' Closes with OK only after both database calls have succeeded.
            Me.DialogResult = DialogResult.OK
            Me.Close()

        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Queue Error", "The queued singer could not be updated." + Environment.NewLine + Environment.NewLine + ex.Message, "OK")
        End Try
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub UpdateSingerActionButtonStates()

        ' Recomputed after every search, selection change and failed save, so the enabled buttons
        ' always match the current text and row.
        Dim TypedSingerNameHasText As Boolean = (txtSingerSearch IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtSingerSearch.Text))
        Dim SelectedSingerForActions As Boolean = (GetSelectedSinger() IsNot Nothing)

        ' Add mode: the typed text decides whether we are creating a singer.
        ' Song update mode: we are updating the selected existing singer, not
        ' creating or using a typed singer record.
        ' Edit mode: never expose the add/create button.
        Dim CanCreateNewSinger As Boolean = False
        If Not IsEditMode AndAlso Not IsUpdatingSongForSelectedQueuedSinger() Then
            CanCreateNewSinger = TypedSingerNameHasText
        End If

        ' Keep the key action button tied to the visible selected highlighted singer row.
        If cmdUseSelectedSinger IsNot Nothing Then
            cmdUseSelectedSinger.Enabled = SelectedSingerForActions
        End If

        ' Create is only for truly new singers. In song-update mode this button is disabled.
        If cmdAddNewSinger IsNot Nothing Then
            cmdAddNewSinger.Enabled = CanCreateNewSinger
        End If

        ' Rename is for editing the current singer record from an edit/update panel.
        If cmdRenameCurrentSinger IsNot Nothing Then
            cmdRenameCurrentSinger.Enabled = IsEditMode AndAlso TypedSingerNameHasText
        End If
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub SubmitNewQueueSingerFromTypedName(TypedSingerName As String)

        ' No singer at this venue has exactly this name, so a new record is created directly,
        ' subject to its own confirmation.
        Dim ExactSingerNameMatches As List(Of DatabaseHelper.SingerSearchResult) = GetExactCurrentVenueSingerMatches(TypedSingerName)

        If ExactSingerNameMatches.Count = 0 Then
            SaveNewSingerToQueue(TypedSingerName)
            Exit Sub
        End If

        Dim ExistingSingerForQueue As DatabaseHelper.SingerSearchResult = GetSelectedExactCurrentVenueSingerForTypedName()

        ' If they typed the exact name but clicked a blank/different row, treat the
        ' typed exact name as the selected singer if there is only one candidate.
        If ExistingSingerForQueue Is Nothing AndAlso ExactSingerNameMatches.Count = 1 Then
            ExistingSingerForQueue = ExactSingerNameMatches(0)
        End If

        ' Several exact matches and none of them highlighted: the user has to pick a row or create
        ' a new record on purpose.
        If ExistingSingerForQueue Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(
                Me,
                "Multiple Singers Found",
                "More than one singer called """ & TypedSingerName & """ exists at this venue." + Environment.NewLine + Environment.NewLine +
                "Select the correct singer from the list, or use Create New Singer to create a separate singer record.",
                "OK")
            Exit Sub

        End If

        Dim Question As KaraPlayerDialogResult = frmKaraPlayerDialog.ShowDialogMessage(
            Me,
            "Singer Name Already Exists",
            "A singer called """ & TypedSingerName & """ already exists at this venue." + Environment.NewLine + Environment.NewLine +
            "Use the existing singer if this is the same person." + Environment.NewLine +
            "Create a separate singer if this is a different person with the same name.",
            "Use Current Singer name",
            "Create New Singer",
            "Return to Editor",
            KaraPlayerDialogIcon.Question)

        ' The primary action reuses the found singer, and the secondary action creates a separate
        ' record with the same name. Any other answer leaves the form open unchanged.
        If Question = KaraPlayerDialogResult.PrimaryAction Then
            SaveExistingSingerToQueue(ExistingSingerForQueue)
        ElseIf Question = KaraPlayerDialogResult.SecondaryAction Then
            SaveNewSingerToQueue(TypedSingerName)
        End If

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub ShowSingerQueueAppendNotice(QueueAddResult As DatabaseHelper.QueueAddResult, SingerName As String, SongTitle As String)

        ' Shows a message only when the add result says the song went to the end of the singer's
        ' own queue. A missing result or a normal add shows nothing.
        If QueueAddResult Is Nothing OrElse Not QueueAddResult.AppendedToSingerQueue Then
            Exit Sub
        End If

        frmKaraPlayerDialog.ShowInformation(
            Me,
            "Singer Queue",
            SongTitle & " has been added to the end of " & SingerName & "'s song queue.",
            "OK")

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub RenameCurrentSingerIfNeeded(SingerID As Integer)
        ' Renames only in edit mode, and only when the chosen singer is the entry's existing
        ' singer. Picking a different singer never renames anyone.
        If Not IsEditMode Then
            Exit Sub
        End If

        If QueueEntryToEdit Is Nothing Then
            Exit Sub
        End If

        If SingerID <> QueueEntryToEdit.SingerID Then
            Exit Sub
        End If

        ' If the user has typed a different name while editing this existing
        ' queued singer, update that singer record's display name before
        ' changing the queue row to point at this singer.
        Dim TypedSingerName As String = txtSingerSearch.Text.Trim()
        ' A blank or unchanged name leaves the record alone. The comparison is ordinal, so a
        ' change of case alone still renames.
        If String.IsNullOrWhiteSpace(TypedSingerName) Then
            Exit Sub
        End If

        If String.Equals(TypedSingerName, QueueEntryToEdit.Singer.Trim(), StringComparison.Ordinal) Then
            Exit Sub
        End If

        DatabaseHelper.UpdateSingerDisplayName(SingerID, CurrentShowID, TypedSingerName)
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub ResetStartingAudioSettings()
        ' Both offsets return to 0, and the display disables both reset buttons.
        StartingKeyChange = 0
        StartingTempoChange = 0
        UpdateStartingAudioAdjustmentDisplay()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdStartingKeyLower_Click(sender As Object, e As EventArgs)
        ' Each step is clamped at the limit, so key -12 stays -12. The display update then
        ' disables the Lower button.
        StartingKeyChange = Math.Max(MinimumKeyChange, StartingKeyChange - 1)
        UpdateStartingAudioAdjustmentDisplay()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdStartingKeyReset_Click(sender As Object, e As EventArgs)
        StartingKeyChange = 0
        UpdateStartingAudioAdjustmentDisplay()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdStartingKeyHigher_Click(sender As Object, e As EventArgs)
        ' Clamped at +12, after which the display disables the Higher button.
        StartingKeyChange = Math.Min(MaximumKeyChange, StartingKeyChange + 1)
        UpdateStartingAudioAdjustmentDisplay()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdStartingTempoSlower_Click(sender As Object, e As EventArgs)
        ' Moves 5 points per click within -30 to +30. For example, -25 goes to -30 and the Slower
        ' button is then disabled.
        StartingTempoChange = Math.Max(MinimumTempoChange, StartingTempoChange - TempoChangeStep)
        UpdateStartingAudioAdjustmentDisplay()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdStartingTempoReset_Click(sender As Object, e As EventArgs)
        StartingTempoChange = 0
        UpdateStartingAudioAdjustmentDisplay()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdStartingTempoFaster_Click(sender As Object, e As EventArgs)
        ' For example, 25 plus 5 reaches 30 and disables the Faster button, and a loaded 27 is
        ' clamped to 30.
        StartingTempoChange = Math.Min(MaximumTempoChange, StartingTempoChange + TempoChangeStep)
        UpdateStartingAudioAdjustmentDisplay()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub UpdateStartingAudioAdjustmentDisplay()
        ' Every change to key or tempo passes through here, so the label text and button states
        ' always match the two fields.
        If lblStartingKeyChangeValue IsNot Nothing Then
            lblStartingKeyChangeValue.Text = FormatSignedInteger(StartingKeyChange)
        End If

        If lblStartingTempoChangeValue IsNot Nothing Then
            lblStartingTempoChangeValue.Text = FormatSignedInteger(StartingTempoChange) & "%"
        End If

        If cmdStartingKeyLower IsNot Nothing Then
            ' Lower is disabled at the minimum, Higher at the maximum, and Reset whenever the
            ' value is already 0. For example, key +12 shows "+12" with Higher disabled, and tempo
            ' -5 shows "-5%".
            cmdStartingKeyLower.Enabled = (StartingKeyChange > MinimumKeyChange)
        End If

        If cmdStartingKeyReset IsNot Nothing Then
            cmdStartingKeyReset.Enabled = (StartingKeyChange <> 0)
        End If

        If cmdStartingKeyHigher IsNot Nothing Then
            cmdStartingKeyHigher.Enabled = (StartingKeyChange < MaximumKeyChange)
        End If

        If cmdStartingTempoSlower IsNot Nothing Then
            cmdStartingTempoSlower.Enabled = (StartingTempoChange > MinimumTempoChange)
        End If

        If cmdStartingTempoReset IsNot Nothing Then
            cmdStartingTempoReset.Enabled = (StartingTempoChange <> 0)
        End If

        If cmdStartingTempoFaster IsNot Nothing Then
            cmdStartingTempoFaster.Enabled = (StartingTempoChange < MaximumTempoChange)
        End If
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function FormatSignedInteger(NumericValue As Integer) As String
        ' Positive numbers get an explicit plus sign. Zero and negative numbers use plain
        ' ToString, so 0 shows "0" and -3 shows "-3".
        If NumericValue > 0 Then
            Return "+" & NumericValue.ToString()
        End If

        Return NumericValue.ToString()
    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Function GetStartingAudioDescription() As String
        ' Both at 0 reads "Normal". Otherwise only the non-zero parts are joined: key +2 with
        ' tempo -10 gives "Key +2 | Tempo -10%", and key 0 with tempo 5 gives "Tempo +5%".
        If StartingKeyChange = 0 AndAlso StartingTempoChange = 0 Then
            Return "Normal"
        End If

        Dim SettingsList As New List(Of String)

        If StartingKeyChange <> 0 Then
            SettingsList.Add("Key " & FormatSignedInteger(StartingKeyChange))
        End If

        If StartingTempoChange <> 0 Then
            SettingsList.Add("Tempo " & FormatSignedInteger(StartingTempoChange) & "%")
        End If

        Return String.Join(" | ", SettingsList)

    End Function
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub grdSingerSuggestions_KeyDown(sender As Object, e As KeyEventArgs)

        ' Do not let the grid swallow Enter while this dialog is open.
        ' Otherwise the DataGridView can receive keyboard focus
        ' and then trigger grdSingerSuggestions_CellDoubleClick when not intended.
        If e.KeyCode = Keys.Enter Then
            ' Marks Enter as handled and suppresses its key press, so the grid itself takes no
            ' action on it.
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub grdSingerSuggestions_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)

        ' A row index below 0 is the header row, so double-clicking a heading does nothing.
        If e.RowIndex < 0 Then
            Exit Sub
        End If

        UseSelectedSinger()

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdUseSelectedSinger_Click(sender As Object, e As EventArgs)
        ' Same path as double-clicking a row: the highlighted singer is used as is.
        UseSelectedSinger()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdRenameCurrentSinger_Click(sender As Object, e As EventArgs)
        ' Shares SubmitEditedSingerFromTypedName, which refuses blank names and names already used
        ' by another singer at the venue.
        Dim TypedSingerName As String = txtSingerSearch.Text.Trim()
        SubmitEditedSingerFromTypedName(TypedSingerName)
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub UseSelectedSinger()

        ' Uses the highlighted row's singer without comparing it to the typed text.
        Dim SingerToUse As DatabaseHelper.SingerSearchResult = GetSelectedSinger()

        If SingerToUse Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected", "Select an existing singer or enter a new singer name.", "OK")
            Exit Sub
        End If

        SaveExistingSingerToQueue(SingerToUse)

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdAddNewSinger_Click(sender As Object, e As EventArgs)

        ' An explicit create request. In add mode an exact match still triggers the same use,
        ' create or return question as a typed submission, so a duplicate record is only made on
        ' purpose.
        Dim NewSingerName As String = txtSingerSearch.Text.Trim()

        If String.IsNullOrWhiteSpace(NewSingerName) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Singer Name Required", "Enter the singer name before adding a new singer.", "OK")
            txtSingerSearch.Focus()
            Exit Sub
        End If

        Dim ExactSingerNameMatches As List(Of DatabaseHelper.SingerSearchResult) = GetExactCurrentVenueSingerMatches(NewSingerName)

        ' With several matches and none highlighted there is no single singer to offer, so control
        ' falls through to creating a new record.
        If Not IsEditMode AndAlso ExactSingerNameMatches.Count > 0 Then
            Dim SelectedExactSingerMatch As DatabaseHelper.SingerSearchResult = GetSelectedExactCurrentVenueSingerForTypedName()

            If SelectedExactSingerMatch Is Nothing AndAlso ExactSingerNameMatches.Count = 1 Then
                SelectedExactSingerMatch = ExactSingerNameMatches(0)
            End If

            If SelectedExactSingerMatch IsNot Nothing Then
                Dim Question As KaraPlayerDialogResult = frmKaraPlayerDialog.ShowDialogMessage(
                    Me,
                    "Singer Name Already Exists",
                    "A singer called """ & NewSingerName & """ already exists at this venue." + Environment.NewLine + Environment.NewLine +
                    "Use the existing singer if this is the same person." + Environment.NewLine +
                    "Create a separate singer if this is a different person with the same name.",
                    "Use Current Singer Name",
                    "Create New Singer",
                    "Return to Editor",
                    KaraPlayerDialogIcon.Question)

                If Question = KaraPlayerDialogResult.PrimaryAction Then
                    SaveExistingSingerToQueue(SelectedExactSingerMatch)
                    Exit Sub
                ElseIf Question <> KaraPlayerDialogResult.SecondaryAction Then
                    Exit Sub
                End If
            End If
        End If

        SaveNewSingerToQueue(NewSingerName)

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs)
        ' Closes with Cancel so the caller sees that nothing was saved.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Sub frmAddSingerToQueue_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Async Sub SaveExistingSingerToQueue(SingerToUse As DatabaseHelper.SingerSearchResult)

        ' This is an Async Sub, so callers carry on without waiting. Failures inside the Try below
        ' are caught and shown here.
        If SingerToUse Is Nothing Then
            frmKaraPlayerDialog.ShowWarning(Me, "No Singer Selected", "Select an existing singer or enter a new singer name.", "OK")
            Exit Sub
        End If

        ' The duplicate check runs before any of the form is locked.
        If Not ConfirmDuplicateSingerSongIfNeeded(SingerToUse.SingerID, SingerToUse.DisplayName) Then
            Exit Sub
        End If

        Dim MainContainerControl As Control = Nothing
        Dim OriginalFormText As String = Me.Text
        Dim OriginalControlBox As Boolean = Me.ControlBox
        Dim DatabaseUpdateStarted As Boolean = False
        Dim DatabaseUpdateFinished As Boolean = False
        Dim QueueAddResult As DatabaseHelper.QueueAddResult = Nothing

        Try

            ' The edit path runs on the UI thread. It renames the entry's own singer if needed,
            ' then points the entry at the chosen singer with the current key, tempo and keep
            ' flag.
            If IsEditMode Then
                RenameCurrentSingerIfNeeded(SingerToUse.SingerID)


                DatabaseHelper.UpdateQueueEntryWithExistingSinger(
                     CurrentShowID,
                     CurrentVenueID,
                     QueueEntryToEdit.QueueEntryID,
                     SingerToUse.SingerID,
                     StartingKeyChange,
                     StartingTempoChange,
                     If(IsUpdatingSongForSelectedQueuedSinger(), SelectedTrack.TrackID, 0),
                     True, If(IsEditMode, IsKeepingSingerInQueue(), (QueueEntryForSongUpdate IsNot Nothing AndAlso QueueEntryForSongUpdate.KeepSingerInQueue)))

            Else

                If IsUpdatingSongForSelectedQueuedSinger() Then
                    If QueueEntryForSongUpdate Is Nothing Then
                        Exit Sub
                    End If

                    Dim UpdateSelectedEntry As Boolean = frmKaraPlayerDialog.ShowConfirmation(
                        Me,
                        "Update Queued Singer Song",
                        "Change the selected queued singer to this song?" + Environment.NewLine + Environment.NewLine +
                        "Singer: " & QueueEntryForSongUpdate.SingerForPresenter + Environment.NewLine +
                        "Current song: " & QueueEntryForSongUpdate.Song + Environment.NewLine +
                        "New song: " & SelectedTrack.Title + Environment.NewLine +
                        "Audio: " & GetStartingAudioDescription(),
                        "Update Song",
                        "Return to Editor",
                        KaraPlayerDialogIcon.Question)

                    If Not UpdateSelectedEntry Then
                        Exit Sub
                    End If

                    DatabaseHelper.UpdateQueueEntryWithExistingSinger(
                        CurrentShowID,
                        CurrentVenueID,
                        QueueEntryForSongUpdate.QueueEntryID,
                        QueueEntryForSongUpdate.SingerID,
                        StartingKeyChange,
                        StartingTempoChange,
                        SelectedTrack.TrackID,
                        True, QueueEntryForSongUpdate.KeepSingerInQueue)

                Else

                    ' The add path disables the form's first child control, hides the control box
                    ' and shows a wait cursor, so the dialog cannot be changed or closed while the
                    ' insert runs.
                    If Me.Controls.Count > 0 Then
                        MainContainerControl = Me.Controls(0)
                    End If

                    If MainContainerControl IsNot Nothing Then
                        MainContainerControl.Enabled = False
                    End If

                    Me.ControlBox = False
                    Me.UseWaitCursor = True
                    Me.Text = "Add Singer to Queue — Waiting for database update"
                    ' Records that the form is locked, so Finally knows to unlock it if the save
                    ' does not complete.
                    DatabaseUpdateStarted = True

                    ' Push the database update on to a background thread so
                    ' the UI stays responsive and the user gets clear feedback if it takes a moment.
                    QueueAddResult = Await Task.Run(
                    Function()
                        ' The lambda reads the key, tempo, track and singer on the worker thread.
                        ' These cannot change meanwhile because input is disabled. In add mode
                        ' IsKeepingSingerInQueue returns False without touching the checkbox.
                        Return DatabaseHelper.AddExistingSingerToQueueWithResult(CurrentShowID, CurrentVenueID, SelectedTrack.TrackID, SingerToUse.SingerID, StartingKeyChange, StartingTempoChange, IsKeepingSingerInQueue())

                    End Function)

                End If
            End If

            ' Only the add path produces a result, so this message appears only after an add that
            ' placed the song at the end of the singer's queue. The wait cursor is cleared first.
            If QueueAddResult IsNot Nothing AndAlso QueueAddResult.AppendedToSingerQueue Then

                Me.UseWaitCursor = False
                ShowSingerQueueAppendNotice(QueueAddResult, SingerToUse.DisplayName, SelectedTrack.Title)

            End If

            ' Set before Close so that Finally does not unlock a form that is closing.
            DatabaseUpdateFinished = True
            Me.DialogResult = DialogResult.OK
            Me.Close()

        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Queue Error", "The singer could not be saved in the queue." + Environment.NewLine + Environment.NewLine + ex.Message, "OK")
        Finally
            ' Restores the form only after a locked save that failed, and only if the form still
            ' exists. A successful save closes the form instead.
            If DatabaseUpdateStarted AndAlso Not DatabaseUpdateFinished AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
                If MainContainerControl IsNot Nothing Then
                    MainContainerControl.Enabled = True
                End If

                Me.ControlBox = OriginalControlBox
                Me.UseWaitCursor = False
                Me.Text = OriginalFormText

                UpdateSingerActionButtonStates()
            End If

        End Try

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------'
    Private Async Sub SaveNewSingerToQueue(NewSingerName As String)
        If IsUpdatingSongForSelectedQueuedSinger() Then
            SaveExistingSingerToQueue(GetSelectedSinger())
            Exit Sub
        End If

        ' Refuses a blank name before showing any confirmation.
        If String.IsNullOrWhiteSpace(NewSingerName) Then
            frmKaraPlayerDialog.ShowWarning(Me, "Singer Name Required", "Enter the singer name before adding a new singer.", "OK")
            txtSingerSearch.Focus()
            Exit Sub
        End If

        Dim ConfirmChoice As Boolean

        ' Both modes ask for confirmation with the singer, song and audio summary; only the
        ' wording differs.
        If IsEditMode Then
            ConfirmChoice = frmKaraPlayerDialog.ShowConfirmation(
                           Me,
                           "Create New Singer",
                           "Create this new singer and update the queued entry?" + Environment.NewLine + Environment.NewLine +
                           "Singer: " & NewSingerName + Environment.NewLine +
                           "Song: " & SelectedTrack.Title + Environment.NewLine +
                           "Audio: " & GetStartingAudioDescription(),
                           "Create Singer",
                           "Return to Editor",
                           KaraPlayerDialogIcon.Question)
        Else
            ConfirmChoice = frmKaraPlayerDialog.ShowConfirmation(
                           Me,
                           "Create New Singer",
                           "Create this new singer and add the song to the queue?" + Environment.NewLine + Environment.NewLine +
                           "Singer: " & NewSingerName + Environment.NewLine +
                           "Song: " & SelectedTrack.Title + Environment.NewLine +
                           "Audio: " & GetStartingAudioDescription(),
                           "Create Singer",
                           "Return to Editor",
                           KaraPlayerDialogIcon.Question)
        End If

        If Not ConfirmChoice Then
            Exit Sub
        End If

        ' The notes are read on the UI thread before the worker starts, so the add path passes a
        ' plain string and never touches the notes editor from Task.Run.
        Dim NewSingerNotesText As String = singerNotes.NewSingerDraft()

        Dim MainContainerControl As Control = Nothing
        Dim OriginalFormText As String = Me.Text
        Dim OriginalControlBox As Boolean = Me.ControlBox
        Dim DatabaseUpdateStarted As Boolean = False
        Dim DatabaseUpdateFinished As Boolean = False
        Dim QueueAddResult As DatabaseHelper.QueueAddResult = Nothing

        Try

            ' The edit path replaces the entry's singer with a newly created one and passes the
            ' notes draft. It runs synchronously and returns no add result, so no queue message
            ' follows.
            If IsEditMode Then
                DatabaseHelper.UpdateQueueEntryWithNewSinger(
                     CurrentShowID,
                     CurrentVenueID,
                     QueueEntryToEdit.QueueEntryID,
                     NewSingerName,
                     StartingKeyChange,
                     StartingTempoChange,
                     If(IsUpdatingSongForSelectedQueuedSinger(), SelectedTrack.TrackID, 0),
                     True, If(IsEditMode, IsKeepingSingerInQueue(), (QueueEntryForSongUpdate IsNot Nothing AndAlso QueueEntryForSongUpdate.KeepSingerInQueue)), singerNotes.NewSingerDraft())

            Else

                ' Locks the form the same way SaveExistingSingerToQueue does for its add path.
                If Me.Controls.Count > 0 Then
                    MainContainerControl = Me.Controls(0)
                End If

                If MainContainerControl IsNot Nothing Then
                    MainContainerControl.Enabled = False
                End If

                Me.ControlBox = False
                Me.UseWaitCursor = True
                Me.Text = "Create New Singer — Waiting for database update"
                DatabaseUpdateStarted = True

                ' Push the database update on to a background thread so
                ' the UI stays responsive and the user gets clear feedback if it takes a moment.
                QueueAddResult = Await Task.Run(
                Function()
                    ' Uses the captured NewSingerNotesText rather than reading the notes editor on
                    ' the worker thread.
                    Return DatabaseHelper.AddNewSingerToQueueWithResult(CurrentShowID, CurrentVenueID, SelectedTrack.TrackID, NewSingerName, StartingKeyChange, StartingTempoChange, IsKeepingSingerInQueue(), False, NewSingerNotesText)

                End Function)

            End If

            ' Only the add path sets a result. The message appears only when the song went to the
            ' end of the new singer's queue.
            If QueueAddResult IsNot Nothing AndAlso QueueAddResult.AppendedToSingerQueue Then

                Me.UseWaitCursor = False
                ShowSingerQueueAppendNotice(QueueAddResult, NewSingerName, SelectedTrack.Title)

            End If

            ' Set before Close so that Finally does not unlock a form that is closing.
            DatabaseUpdateFinished = True
            Me.DialogResult = DialogResult.OK
            Me.Close()

        Catch ex As Exception
            frmKaraPlayerDialog.ShowError(Me, "Queue Error", "The new singer could not be saved in the queue." + Environment.NewLine + Environment.NewLine + ex.Message, "OK")
        Finally

            ' Restores the locked form only after a failed save, and only if it has not been
            ' disposed.
            If DatabaseUpdateStarted AndAlso Not DatabaseUpdateFinished AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
                If MainContainerControl IsNot Nothing Then
                    MainContainerControl.Enabled = True
                End If

                Me.ControlBox = OriginalControlBox
                Me.UseWaitCursor = False
                Me.Text = OriginalFormText

                UpdateSingerActionButtonStates()
            End If

        End Try

    End Sub

End Class

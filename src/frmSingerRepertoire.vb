' Dialog that puts one singer into the show queue, or changes an existing queue row, choosing from
' a singer grid, a Songbook search, the selected singer's repertoire and, when editing a kept
' singer, that singer's own song queue. The constructor stores the show, venue and edited row,
' then BuildInterface creates every control, wires the handlers and loads the grids. After that,
' selection and text events refresh the grids that depend on them and end in
' UpdateAddToQueueButtonState, which sets button states and the status line. The Starting Audio
' key and tempo are shared state: selecting a row loads them, the step buttons change them within
' fixed ranges, and every song choice copies them. SaveQueueEntry validates, prompts, runs one
' DatabaseHelper path on a background task, then either closes with OK or stays open and raises
' QueueChanged.
Partial Public Class frmSingerRepertoire

    ' ================================================================
    ''  Add a Singer
    ''
    ''  Queue-entry dialog for choosing either an existing singer's
    ''  repertoire song or assigning a typed singer-only placeholder.
    ''
    ''  ENTRY POINTS
    ''  Called from the Add a Singer screen and the Edit Queued Singer
    ''  flow before building queue rows.
    ''
    ''  INPUTS
    ''  ActiveShowID
    ''  Current show receiving queue rows.
    ''  ActiveVenueID
    ''  Current venue used to keep presenter-facing singer identity checks correct.
    ''  QueueEntryToEdit
    ''  Existing queue row when editing; Nothing means creating a new queue entry.
    ''
    ''  OUTPUTS
    ''  Inserts/updates queue rows through DatabaseHelper, and raises
    ''  QueueChanged when the dialog stays open after a singer queue change.
    ''
    ''  FLOW
    ''  Build existing singer/repertoire controls
    ''    -> preload singer if editing a queue row
    ''    -> use selected singer or typed placeholder
    ''    -> selected song or singer-only placeholder
    ''    -> keep-in-queue/starting-audio/confirmation prompts
    ''    -> save queue row through DatabaseHelper
    ''
    ''  MAIN ROUTINES
    ''  BuildInterface, RefreshSingerList, RefreshSongbookList,
    ''  RefreshRepertoireList, SaveQueueEntry, UpdateAddToQueueButtonState,
    ''  ConfirmAddSongToExistingPlaceholder.
    '' ================================================================

#Region "Nested Types"

    ''' <summary>
    ''' Snapshot of one song choice, built fresh each time it is read by GetSelectedSongbookChoice
    ''' or GetSelectedRepertoireChoice. Both builders copy key and tempo from the Starting Audio
    ''' panel rather than from the grid row, so the values reflect any step-button changes made
    ''' after the row was selected. SaveQueueEntry, the status line and the confirmation text all
    ''' read this object.
    ''' </summary>
    Private Class SelectedSongChoice
        Public Property TrackID As Integer
        Public Property DiscCode As String = ""
        ''' <summary>
        ''' Defaults to MP3G, which MediaTypeForPresenter shows as MP3+G, so a choice built without
        ''' a media type still displays a label.
        ''' </summary>
        Public Property MediaType As String = "MP3G"
        Public Property Artist As String = ""
        Public Property Title As String = ""
        Public Property KeyChange As Integer
        Public Property TempoChange As Integer
        Public Property SourceName As String = ""

        ''' <summary>
        ''' Maps the stored media type to the label shown in grids and prompts, ignoring case. MP4
        ''' gives MP4; Zip, ZIP or ZIPMP3G give Zip; anything else, including MP3G, an empty string
        ''' or an unknown code, falls through to MP3+G. For example zipmp3g gives Zip, and mp4 gives
        ''' MP4.
        ''' </summary>
        Public ReadOnly Property MediaTypeForPresenter As String
            Get
                If String.Equals(MediaType, "MP4", StringComparison.OrdinalIgnoreCase) Then Return "MP4"
                If String.Equals(MediaType, "Zip", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(MediaType, "ZIP", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(MediaType, "ZIPMP3G", StringComparison.OrdinalIgnoreCase) Then Return "Zip"
                Return "MP3+G"
            End Get
        End Property

        ''' <summary>
        ''' Text shown on the confirmation dialog's Audio line. Key and tempo both 0 give Normal;
        ''' otherwise only the non-zero parts are listed, joined with a comma. Key 2 with tempo -10
        ''' gives "Key +2, Tempo -10%", and key 0 with tempo 15 gives "Tempo +15%".
        ''' </summary>
        Public ReadOnly Property Audio As String
            Get
                If KeyChange = 0 AndAlso TempoChange = 0 Then Return "Normal"
                Dim AudioParts = New List(Of String)
                If KeyChange <> 0 Then AudioParts.Add("Key " & FormatSignedValue(KeyChange))
                If TempoChange <> 0 Then AudioParts.Add("Tempo " & FormatSignedValue(TempoChange) & "%")
                Return String.Join(", ", AudioParts)
            End Get
        End Property

        ''' <summary>
        ''' Adds a plus sign to positive values only; zero and negative values use the plain integer
        ''' text, so 3 gives +3, 0 gives 0 and -4 gives -4.
        ''' </summary>
        Private Shared Function FormatSignedValue(Value As Integer) As String
            If Value > 0 Then Return "+" & Value.ToString()
            Return Value.ToString()
        End Function

    End Class

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised while the dialog stays open after a kept singer's song queue changes, whether by
    ''' remove, move, add or queued-song audio edit, so the owner can refresh its main queue view. A
    ''' save that closes the dialog reports through DialogResult OK instead of this event.
    ''' </summary>
    Public Event QueueChanged()
    ''' <summary>
    ''' Raised once for each linked online request whose song has left a singer queue, always with
    ''' the status text Removed. It fires when a queued song is removed from the Singer Queue tab,
    ''' and after a save that turned Keep Singer off and collapsed the queue.
    ''' </summary>
    Public Event OnlineRequestStatusChangeRequested(RemoteRequestID As Integer, RequestStatus As String)

#End Region

#Region "Constants, Fields, And Starting Audio Settings"

    ''' <summary>
    ''' Singer grid sort state, applied in memory by SortSingerRepertoireSingers after each search.
    ''' The name matches a grid column Name, and clicking the same header again flips the direction.
    ''' </summary>
    Private SingerSortColumnName As String = "DisplayName"
    Private SingerSortAscending As Boolean = True

    ''' <summary>
    ''' Songbook sort state is passed to SearchAvailableTracksPage with each query, so this ordering
    ''' comes from the search call rather than from an in-memory sort.
    ''' </summary>
    Private SongbookSortColumnName As String = "Artist"
    Private SongbookSortAscending As Boolean = True

    ''' <summary>
    ''' Repertoire sort state, applied in memory by SortSingerRepertoireSongs after each fetch and
    ''' before the grid is bound.
    ''' </summary>
    Private RepertoireSortColumnName As String = "Artist"
    Private RepertoireSortAscending As Boolean = True

    ''' <summary>
    ''' Delay after the last keystroke before the Songbook query runs; each new keystroke stops and
    ''' restarts the timer, so fast typing produces one query.
    ''' </summary>
    Private Const SongbookSearchDebounceMilliseconds As Integer = 350
    ''' <summary>
    ''' Clamp ranges for Starting Audio, enforced by SetStartingAudioSettings and mirrored by the
    ''' step buttons' enabled states: key from -12 to +12 in steps of 1, tempo from -50 to +50
    ''' percent in steps of StartingTempoChangeStep.
    ''' </summary>
    Private Const MinimumStartingKeyChange As Integer = -12
    Private Const MaximumStartingKeyChange As Integer = 12
    Private Const MinimumStartingTempoChange As Integer = -50
    Private Const MaximumStartingTempoChange As Integer = 50
    Private Const StartingTempoChangeStep As Integer = 5
    ''' <summary>
    ''' Current Starting Audio values, the single store read by both choice builders, the
    ''' confirmation texts, the queue details label and the saves. Only SetStartingAudioSettings
    ''' writes them, so they always lie within the clamp ranges.
    ''' </summary>
    Private StartingAudioKeyChange As Integer = 0
    Private StartingAudioTempoChange As Integer = 0
    ''' <summary>
    ''' Set True only by Clear Song and set back to False whenever a Songbook or Repertoire row is
    ''' selected. In edit mode it makes a save with no song choice store a singer-only placeholder
    ''' instead of keeping the row's current song.
    ''' </summary>
    Private SongSelectionExplicitlyCleared As Boolean = False
    ''' <summary>
    ''' Drag state for reordering the singer queue: the row index where the drop line is painted,
    ''' with -1 meaning no line; the SingerQueueSongID being dragged, with 0 meaning none; and the
    ''' mouse-down point used for the drag threshold.
    ''' </summary>
    Private SingerQueueSongDragInsertIndex As Integer = -1
    Private SingerQueueSongDragSourceID As Integer = 0
    Private SingerQueueSongDragStartPoint As Point = Point.Empty

    ''' <summary>
    ''' Fixed for the dialog's lifetime. A show ID of 0 or less disables both action buttons and
    ''' stops every save at its first check.
    ''' </summary>
    Private ReadOnly ActiveShowID As Integer
    Private ReadOnly ActiveVenueID As Integer
    ''' <summary>
    ''' The edited queue row, or Nothing when adding. Its KeepSingerInQueue, KeyChange and
    ''' TempoChange are written back while the dialog is open, so later reads in this form follow
    ''' what has been saved.
    ''' </summary>
    Private ReadOnly QueueEntryToEdit As DatabaseHelper.QueueEntrySummary
    ''' <summary>
    ''' Set once from QueueEntryToEdit in the constructor; both are read-only, so IsEditMode True
    ''' always means an edited row is present.
    ''' </summary>
    Private ReadOnly IsEditMode As Boolean
    ''' <summary>
    ''' While True, txtSongbookSearch_TextChanged stops the timer but skips the refresh, so code can
    ''' set the search text without starting a query that would replace the grid.
    ''' </summary>
    Private SuppressSongbookSearchRefresh As Boolean = False
    ''' <summary>
    ''' Re-entrancy guard for the Async SaveQueueEntry. UpdateAddToQueueButtonState also reads it so
    ''' the action buttons stay disabled while a save is being awaited.
    ''' </summary>
    Private SaveQueueEntryInProgress As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so tmrSongbookSearchDebounce_Tick can use a Handles clause. It starts
    ''' disabled, and only txtSongbookSearch_TextChanged starts it.
    ''' </summary>
    Private WithEvents tmrSongbookSearchDebounce As System.Windows.Forms.Timer = New System.Windows.Forms.Timer() With {.Interval = SongbookSearchDebounceMilliseconds, .Enabled = False}

#End Region

#Region "Construction"

    ''' <summary>
    ''' Parameterless form with show and venue 0 and no edited row, so both action buttons stay
    ''' disabled and every save stops at the no-active-show check.
    ''' </summary>
    Public Sub New()
        Me.New(0, 0, Nothing, False)
    End Sub

    Public Sub New(ShowID As Integer, VenueID As Integer)
        Me.New(ShowID, VenueID, Nothing, False)
    End Sub

    ''' <summary>
    ''' All constructors end here. InitializeComponent runs first because BuildInterface and the
    ''' refresh methods read layoutPreview and the fields set below. PreviewOnly makes the list
    ''' refreshes and OnShown return early, so only the layout is built and no queries run.
    ''' </summary>
    Public Sub New(ShowID As Integer, VenueID As Integer, QueueEntry As DatabaseHelper.QueueEntrySummary, Optional PreviewOnly As Boolean = False)

        InitializeComponent()
        layoutPreview = PreviewOnly
        ActiveShowID = ShowID
        ActiveVenueID = VenueID
        QueueEntryToEdit = QueueEntry
        IsEditMode = QueueEntryToEdit IsNot Nothing
        BuildInterface()

    End Sub

    ''' <summary>
    ''' Mono's DataGridView binds again when its handle is created at the first show and selects
    ''' its first row, which would pick a singer and a song and reset Starting Audio. The
    ''' selections and audio that BuildInterface left are put back.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' In a preview nothing was loaded, so there is nothing to restore.
        If layoutPreview Then Return
        ' Rebinding the singers re-applies the selection that matches the typed name, then both
        ' song grids lose whatever row the first show selected.
        RefreshSingerList()
        ClearGridSelection(grdSongbook)
        ClearGridSelection(grdRepertoire)
        ' Only an edit of a row with a real song gets its saved key and tempo back. Clearing the
        ' Songbook selection above has reset Starting Audio through the Songbook selection
        ' handler, because edit mode opens on the Songbook tab.
        If IsEditMode AndAlso QueueEntryToEdit.TrackID > 0 AndAlso Not QueueEntryToEdit.IsSingerPlaceholder Then
            SetStartingAudioSettings(QueueEntryToEdit.KeyChange, QueueEntryToEdit.TempoChange)
        End If
    End Sub

#End Region

#Region "Initialization And Shared Layout"

    ''' <summary>
    ''' Builds the three-row layout, styles it, preloads edit-mode values and then loads every grid.
    ''' The order matters: controls must exist before the style pass and before the refreshes, and
    ''' the edited row's audio is applied last because the refreshes clear the Songbook selection,
    ''' whose handler resets Starting Audio to Normal.
    ''' </summary>
    Private Sub BuildInterface()

        '' The previous tabbed layout made the main singer-picking flow hard to scan:
        '' users had to switch tabs to compare song choices or singer repertoire. This
        '' version keeps the singer picker always visible and uses fixed source tabs for
        '' the song decision, then keeps confirmations, keep-in-queue behavior, and
        '' starting audio settings in predictable parts of the decision flow.
        Text = If(IsEditMode, "Edit Queued Singer", "Add a Singer")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        ' The minimum size keeps the fixed-width header, Starting Audio and button columns on
        ' screen; the body layout narrows the singer column as the width falls.
        MinimumSize = New Size(1280, 700)
        Size = New Size(1760, 820)
        MaximizeBox = True
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Dpi

        Dim MainLayout As TableLayoutPanel = New TableLayoutPanel()
        MainLayout.Dock = DockStyle.Fill
        MainLayout.ColumnCount = 1
        MainLayout.RowCount = 3
        MainLayout.Padding = New Padding(12)
        ' The header row is 10 pixels taller in edit mode to fit the wrapping queue details label
        ' beside the name box.
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, If(IsEditMode, 76.0F, 66.0F)))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 82))

        ' UpdateAddToQueueButtonState returns early until the bottom row has created cmdAddToQueue
        ' and lblQueueActionStatus, so events raised while the header and body are built change no
        ' status.
        MainLayout.Controls.Add(BuildSingerSearchHeader(), 0, 0)
        MainLayout.Controls.Add(BuildBodyLayout(), 0, 1)
        MainLayout.Controls.Add(BuildBottomLayout(), 0, 2)
        Controls.Add(MainLayout)

        KaraPlayerStyleHelper.ApplyDialogFormStyle(Me)
        '' Dialog theme pass: apply the shared dialog style, then the dialog-specific
        '' fonts, source tab colours and grid styling.
        ApplyAddSingerTextEmphasis()
        ApplySongSourceTabTheme()
        ' Any grid still Nothing is skipped, so the loop styles whichever of the four grids were
        ' created.
        For Each SingerGrid In New DataGridView() {grdSingers, grdSongbook, grdRepertoire, grdSingerQueueSongs}
            If SingerGrid Is Nothing Then Continue For
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(SingerGrid, KaraPlayerThemeArea.Dialog)
        Next

        ' Pressing Escape clicks Close, whose DialogResult of Cancel closes the dialog without
        ' saving anything.
        CancelButton = cmdClose

        If IsEditMode Then
            ' Setting the name raises TextChanged, so the singer grid is searched for the queued
            ' name before the explicit refresh below. Setting the check box likewise runs its
            ' handler, which updates the Singer Queue tab state and the details label.
            txtSingerSearch.Text = QueueEntryToEdit.Singer
            chkKeepSingerInQueue.Checked = QueueEntryToEdit.KeepSingerInQueue
            UpdateCurrentQueueDetails()
            ' Only a real song is put into the Songbook search, so editing a singer-only entry
            ' opens with an empty Songbook list. The search is not debounced: RefreshSongbookList
            ' below runs it at once, and a later timer tick would reset the entry's key and tempo.
            If QueueEntryToEdit.TrackID > 0 AndAlso Not QueueEntryToEdit.IsSingerPlaceholder Then
                SuppressSongbookSearchRefresh = True
                txtSongbookSearch.Text = QueueEntryToEdit.Song
                SuppressSongbookSearchRefresh = False
            End If
        End If
        ' Each refresh can change selections and so the Starting Audio values, which is why the
        ' edited row's audio is applied again after all of them.
        RefreshSingerList()
        RefreshSongbookList()
        RefreshRepertoireList()
        RefreshSingerQueueSongsList()
        UpdateSingerQueueTabState()
        UpdateAddToQueueButtonState()
        If IsEditMode AndAlso QueueEntryToEdit.TrackID > 0 AndAlso Not QueueEntryToEdit.IsSingerPlaceholder Then
            SetStartingAudioSettings(QueueEntryToEdit.KeyChange, QueueEntryToEdit.TempoChange)
        End If

        ' Focus with the whole name selected lets the presenter type over it at once.
        txtSingerSearch.Focus()
        txtSingerSearch.SelectAll()

    End Sub

    ''' <summary>
    ''' Returns the header row: the Singer Name label, the name box that also drives the singer
    ''' search, and, in edit mode only, a wrapping label with the current queue details.
    ''' </summary>
    Private Function BuildSingerSearchHeader() As Control

        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildSingerSearchHeader
        ''   -> singer list refresh binds to txtSingerSearch.TextChanged

        Dim HeaderLayout As TableLayoutPanel = New TableLayoutPanel()
        HeaderLayout.Dock = DockStyle.Fill
        ' Add mode uses two columns: the second column style is first added as zero-width absolute
        ' and then replaced with a 100 percent column, so the name box takes the rest of the row.
        ' Edit mode fixes the name box at 430 pixels and gives the remainder to the details label.
        HeaderLayout.ColumnCount = If(IsEditMode, 3, 2)
        HeaderLayout.RowCount = 1
        HeaderLayout.Margin = New Padding(0)
        HeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        HeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(IsEditMode, 430.0F, 0.0F)))
        If IsEditMode Then
            HeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Else
            HeaderLayout.ColumnStyles(1) = New ColumnStyle(SizeType.Percent, 100.0F)
        End If

        '' The singer-name field doubles as the primary search box and the visible
        '' target for creating a brand-new singer from the current entry.
        lblSingerNameTitle = New Label With {
            .Dock = DockStyle.Fill,
            .Text = "Singer Name",
            .TextAlign = ContentAlignment.MiddleLeft
        }
        txtSingerSearch = New TextBox With {
            .Anchor = AnchorStyles.Left Or AnchorStyles.Right,
            .Margin = New Padding(0, 0, 16, 0)
        }
        AddHandler txtSingerSearch.TextChanged, AddressOf txtSingerSearch_TextChanged
        HeaderLayout.Controls.Add(lblSingerNameTitle, 0, 0)
        HeaderLayout.Controls.Add(txtSingerSearch, 1, 0)

        If IsEditMode Then
            '' Edit mode previously used a separate current-singer panel above the
            '' search layout. Keeping this summary in the header gives the presenter
            '' the existing queue details while making the singer name field visibly
            '' editable again. The text is rendered separately so it can wrap without
            '' affecting the search textbox or button enabled state.
            lblCurrentQueueDetails = New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Padding = New Padding(8, 0, 4, 0),
                .Margin = New Padding(12, 0, 0, 0),
                .UseMnemonic = False,
                .Text = ""
            }
            KaraPlayerStyleHelper.AddThemeTag(lblCurrentQueueDetails, "Status")
            HeaderLayout.Controls.Add(lblCurrentQueueDetails, 2, 0)
        End If

        Return HeaderLayout

    End Function

    ''' <summary>
    ''' Applies the larger fonts to the name title, details label, name box, Keep Singer check box
    ''' and status label. Each is checked for Nothing because the details label exists only in edit
    ''' mode and the method would otherwise fail when adding.
    ''' </summary>
    Private Sub ApplyAddSingerTextEmphasis()

        '' Keep this dialog readable on large stage displays without changing the
        '' shared theme font. Only the major Add a Singer headings and input boxes
        '' get the larger Arial Narrow treatment.
        Dim HeadingFont = New Font("Arial Narrow", 16.5F, FontStyle.Bold, GraphicsUnit.Point)
        Dim BodyFont = New Font("Arial Narrow", 16.0F, FontStyle.Regular, GraphicsUnit.Point)
        Dim StatusFont = New Font("Arial Narrow", 15.0F, FontStyle.Bold, GraphicsUnit.Point)

        If lblSingerNameTitle IsNot Nothing Then lblSingerNameTitle.Font = HeadingFont
        If lblCurrentQueueDetails IsNot Nothing Then lblCurrentQueueDetails.Font = New Font("Arial Narrow", 13.5F, FontStyle.Bold, GraphicsUnit.Point)
        If txtSingerSearch IsNot Nothing Then txtSingerSearch.Font = BodyFont
        If chkKeepSingerInQueue IsNot Nothing Then chkKeepSingerInQueue.Font = BodyFont
        If lblQueueActionStatus IsNot Nothing Then lblQueueActionStatus.Font = StatusFont

    End Sub

    ''' <summary>
    ''' Owner-draws the source tab headers at a fixed 150 by 34 pixels using the dialog palette, and
    ''' returns early if the tabs were not built. The DrawItem handler is attached here, and this
    ''' method is called only from BuildInterface, so it is attached once.
    ''' </summary>
    Private Sub ApplySongSourceTabTheme()

        '' The fixed source strip kept the same colours in every theme because the
        '' TabControl is mostly an OS-owned header with manually supplied tab pages.
        '' Owner-draw the tab headers and explicitly set tab page paint colours so the
        '' header strip follows the active dialog theme like the rest of the screen.
        If tabSongSource Is Nothing Then Return

        Dim DialogPalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Dialog)
        tabSongSource.DrawMode = TabDrawMode.OwnerDrawFixed
        tabSongSource.SizeMode = TabSizeMode.Fixed
        tabSongSource.ItemSize = New Size(150, 34)
        tabSongSource.Font = New Font("Arial Narrow", 13.5F, FontStyle.Bold, GraphicsUnit.Point)
        tabSongSource.BackColor = DialogPalette.PanelBackColour
        For Each TabPageRow As TabPage In tabSongSource.TabPages
            TabPageRow.BackColor = DialogPalette.PanelBackColour
            TabPageRow.ForeColor = DialogPalette.BodyTextColour
        Next
        AddHandler tabSongSource.DrawItem, AddressOf tabSongSource_DrawItem

    End Sub

    ''' <summary>
    ''' Paints one tab header. The Singer Queue tab is drawn with muted text whenever
    ''' CanUseSingerQueueTab is False; otherwise the selected tab uses the primary button colours
    ''' and the others the secondary ones. Indexes outside the tab collection are ignored.
    ''' </summary>
    Private Sub tabSongSource_DrawItem(sender As Object, e As DrawItemEventArgs)

        If tabSongSource Is Nothing OrElse e.Index < 0 OrElse e.Index >= tabSongSource.TabPages.Count Then Return

        Dim DialogPalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Dialog)
        Dim IsSelectedTab = e.Index = tabSongSource.SelectedIndex
        ' The Singer Queue tab is identified by reference, so its muted look follows the tab even
        ' if the order of pages changes.
        Dim IsDisabledTab = tabSingerQueuePage IsNot Nothing AndAlso tabSongSource.TabPages(e.Index) Is tabSingerQueuePage AndAlso Not CanUseSingerQueueTab()
        Dim BackColour As Color
        Dim TextColour As Color
        If IsDisabledTab Then
            BackColour = DialogPalette.PanelBackColour
            TextColour = DialogPalette.MutedTextColour
        Else
            BackColour = If(IsSelectedTab, DialogPalette.ButtonBackColour, DialogPalette.SecondaryButtonBackColour)
            TextColour = If(IsSelectedTab, DialogPalette.ButtonTextColour, DialogPalette.SecondaryButtonTextColour)
        End If

        Using BackgroundBrush = New SolidBrush(BackColour)
            e.Graphics.FillRectangle(BackgroundBrush, e.Bounds)
        End Using
        Using BorderPen = New Pen(DialogPalette.PanelBorderColour)
            ' The border is inset by one pixel so its right and bottom edges fall inside the
            ' header bounds instead of being clipped.
            e.Graphics.DrawRectangle(BorderPen, Rectangle.Inflate(e.Bounds, -1, -1))
        End Using
        ' Text is centred in the header bounds with no extra padding, using the bold font set in
        ' ApplySongSourceTabTheme.
        TextRenderer.DrawText(
            e.Graphics,
            tabSongSource.TabPages(e.Index).Text,
            tabSongSource.Font,
            e.Bounds,
            TextColour,
            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)

    End Sub

    ''' <summary>
    ''' Two columns: singers on the left at a width that follows the dialog, and the song chooser on
    ''' the right taking the rest.
    ''' </summary>
    Private Function BuildBodyLayout() As Control

        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildBodyLayout
        ''   -> BuildSingerListPanel
        ''   -> BuildSongSourceTabs keeps Songbook and Repertoire in the same
        ''      column under Starting Audio.

        Dim BodyLayout As TableLayoutPanel = New TableLayoutPanel()
        BodyLayout.Dock = DockStyle.Fill
        BodyLayout.ColumnCount = 2
        BodyLayout.RowCount = 1
        BodyLayout.Margin = New Padding(0, 8, 0, 8)
        BodyLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 570.0F))
        BodyLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        BodyLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim SingerPanel As Panel = New Panel()
        SingerPanel.Dock = DockStyle.Fill
        SingerPanel.Margin = New Padding(0, 0, 6, 0)

        Dim SongPanel As Panel = New Panel()
        SongPanel.Dock = DockStyle.Fill
        SongPanel.Margin = New Padding(6, 0, 0, 0)

        BuildSingerListPanel(SingerPanel)
        BuildSongSourceTabs(SongPanel)
        BodyLayout.Controls.Add(SingerPanel, 0, 0)
        BodyLayout.Controls.Add(SongPanel, 1, 0)
        AddHandler BodyLayout.SizeChanged,
            Sub()
                ' Keeps the singer column at 32 percent of the body width, held between 340 and
                ' 570 pixels. A 1200-pixel body gives 384; a 2000-pixel body gives 640, capped at
                ' 570; a 900-pixel body gives 288, raised to 340.
                BodyLayout.ColumnStyles(0).Width = Math.Min(570.0F, Math.Max(340.0F, BodyLayout.ClientSize.Width * 0.32F))
            End Sub

        Return BodyLayout

    End Function

    ''' <summary>
    ''' Builds the singer group: the read-only singer grid, a footer with the count label and Clear
    ''' Singer button, and the notes editor bound to the grid.
    ''' </summary>
    Private Sub BuildSingerListPanel(HostPanel As Control)

        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildBodyLayout
        ''   -> BuildSingerListPanel
        ''   -> grdSingers selection drives RefreshRepertoireList and singer-only
        ''      assignment behavior in SaveQueueEntry.

        Dim SingerGroup As GroupBox = New GroupBox() With {.Text = "Singers", .Dock = DockStyle.Fill, .Padding = New Padding(10), .Margin = New Padding(0, 0, 6, 0)}
        Dim SingerLayout As TableLayoutPanel = New TableLayoutPanel()
        SingerLayout.Dock = DockStyle.Fill
        SingerLayout.ColumnCount = 1
        SingerLayout.RowCount = 2
        SingerLayout.Margin = New Padding(0)
        SingerLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        SingerLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))

        '' The singer grid is read-only in this dialog. A single click selects a
        '' singer and updates the repertoire/status; editing singer data is left
        '' to the dedicated singer repertoire maintenance workflows.
        grdSingers = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False,
            .RowTemplate = New DataGridViewRow() With {.Height = 32}
        }
        ' Columns are defined before the SelectionChanged handler is attached, so configuring the
        ' grid raises no selection work.
        ConfigureSingerGrid()
        AddHandler grdSingers.SelectionChanged, AddressOf grdSingers_SelectionChanged
        lblSingerCount = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .Text = "0 singers"}
        KaraPlayerStyleHelper.AddThemeTag(lblSingerCount, "Muted")

        SingerLayout.Controls.Add(grdSingers, 0, 0)
        Dim SingerFooterLayout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0)}
        SingerFooterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        SingerFooterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
        ' Starts disabled because no singer is selected when the grid is first built.
        Dim ClearSingerButton As Button = New Button() With {.Name = "cmdClearSingerSelection", .Text = "Clear Singer", .Dock = DockStyle.Fill, .Margin = New Padding(0), .Enabled = False}
        KaraPlayerStyleHelper.AddThemeTag(ClearSingerButton, "Secondary")
        ' A second SelectionChanged handler keeps Clear Singer enabled only while a singer row is
        ' selected.
        AddHandler grdSingers.SelectionChanged, Sub() ClearSingerButton.Enabled = GetSelectedSinger() IsNot Nothing
        ' Clearing the singer leaves the typed name in place, so the dialog falls back to the
        ' typed-name paths, and focus returns to the name box.
        AddHandler ClearSingerButton.Click, Sub()
                                                grdSingers.ClearSelection()
                                                ' Selection is cleared both before and after the
                                                ' current cell is reset, so no row is left selected
                                                ' once there is no current cell.
                                                grdSingers.CurrentCell = Nothing
                                                grdSingers.ClearSelection()
                                                txtSingerSearch.Focus()
                                            End Sub
        SingerFooterLayout.Controls.Add(lblSingerCount, 0, 0)
        SingerFooterLayout.Controls.Add(ClearSingerButton, 1, 0)
        SingerLayout.Controls.Add(SingerFooterLayout, 0, 1)
        ' The layout was declared with two rows; it is raised to three here, and the added
        ' 96-pixel row holds the singer notes editor below the footer.
        SingerLayout.RowCount = 3
        SingerLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 96.0F))
        singerNotes = New SingerNotesEditor(True)
        SingerLayout.Controls.Add(singerNotes, 0, 2)
        ' The editor is given this form and the singer grid. SaveQueueEntry later reads its
        ' NewSingerDraft and passes it only to the new-singer database calls.
        singerNotes.BindTo(Me, grdSingers)
        SingerGroup.Controls.Add(SingerLayout)

        HostPanel.Controls.Add(SingerGroup)

    End Sub

    ''' <summary>
    ''' Builds the song chooser: the selected-singer heading beside Starting Audio, the Songbook,
    ''' Repertoire and Singer Queue tabs, and the action row holding Keep Singer, Clear Song and the
    ''' two random buttons.
    ''' </summary>
    Private Sub BuildSongSourceTabs(HostPanel As Control)

        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildBodyLayout
        ''   -> BuildSongSourceTabs
        ''   -> GetSelectedSongChoice reads the active tab selection during save.

        Dim ChooseSongGroup As GroupBox = New GroupBox() With {.Text = "Choose Song", .Dock = DockStyle.Fill, .Padding = New Padding(10), .Margin = New Padding(6, 0, 0, 0)}
        Dim ChooseSongLayout As TableLayoutPanel = New TableLayoutPanel()
        ChooseSongLayout.Dock = DockStyle.Fill
        ChooseSongLayout.ColumnCount = 1
        ChooseSongLayout.RowCount = 3
        ChooseSongLayout.Margin = New Padding(0)
        ' Row 0 is the 112-pixel header with Starting Audio, row 1 holds the tabs, and row 2 holds
        ' the action buttons, whose height changes with the width below.
        ChooseSongLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 112))
        ChooseSongLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ChooseSongLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ChooseSongLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))

        '' Starting audio is deliberately outside the tab strip. It is a global
        '' decision parameter for the selected singer and selected song, not a
        '' preference owned by the Songbook or Repertoire tab.
        lblSelectedSinger = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .Text = "Select a singer, or type a new singer name."}
        KaraPlayerStyleHelper.AddThemeTag(lblSelectedSinger, "Heading")
        Dim ChooseHeaderLayout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0)}
        ChooseHeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ChooseHeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 430.0F))
        ChooseHeaderLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ChooseHeaderLayout.Controls.Add(lblSelectedSinger, 0, 0)
        ChooseHeaderLayout.Controls.Add(BuildStartingAudioPanel(), 1, 0)

        ' Songbook is tab index 0, Repertoire index 1 and Singer Queue index 2;
        ' GetSelectedSongChoice and the selection handlers rely on this order.
        tabSongSource = New TabControl() With {.Dock = DockStyle.Fill}
        Dim SongbookTabPage As TabPage = New TabPage() With {.Text = "Songbook", .Padding = New Padding(8)}
        Dim RepertoireTabPage As TabPage = New TabPage() With {.Text = "Repertoire", .Padding = New Padding(8)}
        ' Kept in a field because the tab guards, the tab painter and the save path identify the
        ' Singer Queue tab by reference.
        tabSingerQueuePage = New TabPage() With {.Text = "Singer Queue", .Padding = New Padding(8)}
        SongbookTabPage.Controls.Add(BuildSongbookPanel())
        RepertoireTabPage.Controls.Add(BuildRepertoirePanel())
        tabSingerQueuePage.Controls.Add(BuildSingerQueuePanel())
        tabSongSource.TabPages.Add(SongbookTabPage)
        tabSongSource.TabPages.Add(RepertoireTabPage)
        tabSongSource.TabPages.Add(tabSingerQueuePage)
        ' Add mode opens on Repertoire and edit mode stays on Songbook. The index is set before
        ' the Selecting and SelectedIndexChanged handlers are attached, so this first switch does
        ' not run them.
        If Not IsEditMode AndAlso tabSongSource.TabPages.Count > 1 Then tabSongSource.SelectedIndex = 1
        AddHandler tabSongSource.Selecting, AddressOf tabSongSource_Selecting
        AddHandler tabSongSource.SelectedIndexChanged, AddressOf tabSongSource_SelectedIndexChanged

        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildSongSourceTabs
        ''   -> chkKeepSingerInQueue/clear/random buttons mutate this song/singer choice
        ''      state before UpdateAddToQueueButtonState enables SaveQueueEntry.
        Dim SongActionLayout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(0)}
        SongActionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        SongActionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        SongActionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 205.0F))
        SongActionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 220.0F))
        ' Its CheckedChanged handler refreshes the buttons and the Singer Queue tab state; the
        ' save reads its value directly.
        chkKeepSingerInQueue = New CheckBox() With {.Text = "Keep singer in queue after singing", .Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
        cmdClearSongSelection = New Button() With {.Text = "Clear Song", .Dock = DockStyle.Fill}
        cmdRandomSongSelection = New Button() With {.Text = "Random Songbook Song", .Dock = DockStyle.Fill, .Margin = New Padding(8, 0, 0, 0)}
        cmdRandomRepertoireSongSelection = New Button() With {.Text = "Random Repertoire Song", .Dock = DockStyle.Fill, .Margin = New Padding(8, 0, 0, 0)}
        KaraPlayerStyleHelper.AddThemeTag(cmdClearSongSelection, "Secondary")
        KaraPlayerStyleHelper.AddThemeTag(cmdRandomSongSelection, "Secondary")
        KaraPlayerStyleHelper.AddThemeTag(cmdRandomRepertoireSongSelection, "Secondary")
        AddHandler chkKeepSingerInQueue.CheckedChanged, AddressOf chkKeepSingerInQueue_CheckedChanged
        AddHandler cmdClearSongSelection.Click, AddressOf cmdClearSongSelection_Click
        AddHandler cmdRandomSongSelection.Click, AddressOf cmdRandomSongSelection_Click
        AddHandler cmdRandomRepertoireSongSelection.Click, AddressOf cmdRandomRepertoireSongSelection_Click
        SongActionLayout.Controls.Add(chkKeepSingerInQueue, 0, 0)
        SongActionLayout.Controls.Add(cmdClearSongSelection, 1, 0)
        SongActionLayout.Controls.Add(cmdRandomSongSelection, 2, 0)
        SongActionLayout.Controls.Add(cmdRandomRepertoireSongSelection, 3, 0)
        AddHandler ChooseSongLayout.SizeChanged,
            Sub()
                ' Below 1050 pixels the action row stacks: the check box spans all four columns of
                ' a 36-pixel first row and the three buttons move to a 46-pixel second row, while
                ' the outer row grows from 42 to 82 pixels. Layout is suspended so these moves
                ' apply in one pass.
                Dim StackSongActionRows = ChooseSongLayout.ClientSize.Width < 1050
                ChooseSongLayout.RowStyles(2).Height = If(StackSongActionRows, 82, 42)
                SongActionLayout.SuspendLayout()
                SongActionLayout.RowCount = If(StackSongActionRows, 2, 1)
                SongActionLayout.RowStyles.Clear()
                SongActionLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, If(StackSongActionRows, 36, 42)))
                If StackSongActionRows Then SongActionLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
                SongActionLayout.SetColumnSpan(chkKeepSingerInQueue, If(StackSongActionRows, 4, 1))
                SongActionLayout.SetCellPosition(cmdClearSongSelection, New TableLayoutPanelCellPosition(1, If(StackSongActionRows, 1, 0)))
                SongActionLayout.SetCellPosition(cmdRandomSongSelection, New TableLayoutPanelCellPosition(2, If(StackSongActionRows, 1, 0)))
                SongActionLayout.SetCellPosition(cmdRandomRepertoireSongSelection, New TableLayoutPanelCellPosition(3, If(StackSongActionRows, 1, 0)))
                SongActionLayout.ResumeLayout()
            End Sub
        ChooseSongLayout.Controls.Add(ChooseHeaderLayout, 0, 0)
        ChooseSongLayout.Controls.Add(tabSongSource, 0, 1)
        ChooseSongLayout.Controls.Add(SongActionLayout, 0, 2)
        ChooseSongGroup.Controls.Add(ChooseSongLayout)

        HostPanel.Controls.Add(ChooseSongGroup)

    End Sub

    ''' <summary>
    ''' Builds the Starting Audio box: key and tempo each get a value label and down, reset and up
    ''' buttons in a grid of five columns and two rows.
    ''' </summary>
    Private Function BuildStartingAudioPanel() As Control

        Dim StartingAudioGroup As GroupBox = New GroupBox() With {
            .Text = "Starting Audio",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10, 12, 10, 8),
            .Margin = New Padding(8, 0, 0, 0)
        }
        Dim AudioLayout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        AudioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 76.0F))
        AudioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        AudioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50.0F))
        AudioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50.0F))
        AudioLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50.0F))
        AudioLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        AudioLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        Dim KeyLabel As Label = New Label() With {.Text = "Key:", .Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
        Dim TempoLabel As Label = New Label() With {.Text = "Tempo:", .Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
        lblStartingAudioKeyValue = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter}
        lblStartingAudioTempoValue = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter}
        ' The captions are fixed text; the steps actually applied are 1 for key and
        ' StartingTempoChangeStep for tempo, inside the click handlers.
        cmdStartingAudioKeyDown = BuildStartingAudioButton("-1")
        cmdStartingAudioKeyReset = BuildStartingAudioButton("0")
        cmdStartingAudioKeyUp = BuildStartingAudioButton("+1")
        cmdStartingAudioTempoDown = BuildStartingAudioButton("-5")
        cmdStartingAudioTempoReset = BuildStartingAudioButton("0")
        cmdStartingAudioTempoUp = BuildStartingAudioButton("+5")

        AddHandler cmdStartingAudioKeyDown.Click, AddressOf cmdStartingAudioKeyDown_Click
        AddHandler cmdStartingAudioKeyReset.Click, AddressOf cmdStartingAudioKeyReset_Click
        AddHandler cmdStartingAudioKeyUp.Click, AddressOf cmdStartingAudioKeyUp_Click
        AddHandler cmdStartingAudioTempoDown.Click, AddressOf cmdStartingAudioTempoDown_Click
        AddHandler cmdStartingAudioTempoReset.Click, AddressOf cmdStartingAudioTempoReset_Click
        AddHandler cmdStartingAudioTempoUp.Click, AddressOf cmdStartingAudioTempoUp_Click

        AudioLayout.Controls.Add(KeyLabel, 0, 0)
        AudioLayout.Controls.Add(lblStartingAudioKeyValue, 1, 0)
        AudioLayout.Controls.Add(cmdStartingAudioKeyDown, 2, 0)
        AudioLayout.Controls.Add(cmdStartingAudioKeyReset, 3, 0)
        AudioLayout.Controls.Add(cmdStartingAudioKeyUp, 4, 0)

        AudioLayout.Controls.Add(TempoLabel, 0, 1)
        AudioLayout.Controls.Add(lblStartingAudioTempoValue, 1, 1)
        AudioLayout.Controls.Add(cmdStartingAudioTempoDown, 2, 1)
        AudioLayout.Controls.Add(cmdStartingAudioTempoReset, 3, 1)
        AudioLayout.Controls.Add(cmdStartingAudioTempoUp, 4, 1)
        StartingAudioGroup.Controls.Add(AudioLayout)
        ' Every control in the box gets the Secondary tag, so the shared style pass colours the
        ' whole panel alike.
        For Each StartingAudioControl In New Control() {StartingAudioGroup, AudioLayout, KeyLabel, TempoLabel, lblStartingAudioKeyValue, lblStartingAudioTempoValue, cmdStartingAudioKeyDown, cmdStartingAudioKeyReset, cmdStartingAudioKeyUp, cmdStartingAudioTempoDown, cmdStartingAudioTempoReset, cmdStartingAudioTempoUp}
            KaraPlayerStyleHelper.AddThemeTag(StartingAudioControl, "Secondary")
        Next

        ' Shows the initial 0 values and sets the buttons' enabled states before the panel is
        ' returned.
        UpdateStartingAudioDisplay()

        Return StartingAudioGroup

    End Function

    ''' <summary>
    ''' Creates one themed Starting Audio button; its Click handler is attached by
    ''' BuildStartingAudioPanel.
    ''' </summary>
    Private Function BuildStartingAudioButton(ButtonText As String) As Button

        Dim AudioButton As Button = New Button() With {.Text = ButtonText, .Dock = DockStyle.Fill, .Margin = New Padding(4, 1, 0, 1)}
        KaraPlayerStyleHelper.AddThemeTag(AudioButton, "Secondary")
        Return AudioButton

    End Function

    ''' <summary>
    ''' Builds the Songbook tab: search box, result grid and count label, in rows of 48 pixels, the
    ''' remaining height and 34 pixels.
    ''' </summary>
    Private Function BuildSongbookPanel() As Control

        '' FLOW CONTEXT
        '' BuildSongSourceTabs
        ''   -> BuildSongbookPanel
        ''   -> grdSongbook selection/double-click can invoke SaveQueueEntry when a
        ''      song choice is ready.

        Dim SongbookLayout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0)
        }
        SongbookLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        SongbookLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        SongbookLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Dim SearchLayout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0)}
        SearchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130.0F))
        SearchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Dim SearchPrompt As Label = New Label() With {.Dock = DockStyle.Fill, .Text = "Search songs:", .TextAlign = ContentAlignment.MiddleLeft}

        txtSongbookSearch = New TextBox() With {.Dock = DockStyle.Fill}
        ' Typing here goes through the debounce timer; see txtSongbookSearch_TextChanged.
        AddHandler txtSongbookSearch.TextChanged, AddressOf txtSongbookSearch_TextChanged

        SearchLayout.Controls.Add(SearchPrompt, 0, 0)
        SearchLayout.Controls.Add(txtSongbookSearch, 1, 0)

        grdSongbook = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False,
            .RowTemplate = New DataGridViewRow() With {.Height = 32}
        }
        ConfigureSongbookGrid()
        AddHandler grdSongbook.SelectionChanged, AddressOf grdSongbook_SelectionChanged
        ' Double-click saves through the add path when the active tab has a selected row.
        AddHandler grdSongbook.DoubleClick, AddressOf grdSongbook_DoubleClick
        lblSongbookCount = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .Text = "0 songs"}
        KaraPlayerStyleHelper.AddThemeTag(lblSongbookCount, "Muted")
        SongbookLayout.Controls.Add(SearchLayout, 0, 0)
        SongbookLayout.Controls.Add(grdSongbook, 0, 1)
        SongbookLayout.Controls.Add(lblSongbookCount, 0, 2)

        Return SongbookLayout

    End Function

    ''' <summary>
    ''' Builds the Repertoire tab: filter box, the selected singer's repertoire grid and the count
    ''' label, in the same row layout as the Songbook tab.
    ''' </summary>
    Private Function BuildRepertoirePanel() As Control

        '' FLOW CONTEXT
        '' BuildSongSourceTabs
        ''   -> BuildRepertoirePanel
        ''   -> grdRepertoire selection/double-click can invoke SaveQueueEntry when a
        ''      repertoire song is selected.

        Dim RepertoireLayout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0)
        }
        RepertoireLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        RepertoireLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        RepertoireLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Dim FilterLayout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0)}
        FilterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130.0F))
        FilterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Dim FilterPrompt As Label = New Label() With {.Dock = DockStyle.Fill, .Text = "Filter songs:", .TextAlign = ContentAlignment.MiddleLeft}

        txtRepertoireFilter = New TextBox() With {.Dock = DockStyle.Fill}
        ' Filter changes refresh the repertoire on every keystroke, without a delay.
        AddHandler txtRepertoireFilter.TextChanged, AddressOf txtRepertoireFilter_TextChanged

        FilterLayout.Controls.Add(FilterPrompt, 0, 0)
        FilterLayout.Controls.Add(txtRepertoireFilter, 1, 0)

        grdRepertoire = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False,
            .RowTemplate = New DataGridViewRow() With {.Height = 32}
        }
        ConfigureRepertoireGrid()
        AddHandler grdRepertoire.SelectionChanged, AddressOf grdRepertoire_SelectionChanged
        AddHandler grdRepertoire.DoubleClick, AddressOf grdRepertoire_DoubleClick
        lblRepertoireCount = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .Text = "0 songs"}
        KaraPlayerStyleHelper.AddThemeTag(lblRepertoireCount, "Muted")
        RepertoireLayout.Controls.Add(FilterLayout, 0, 0)
        RepertoireLayout.Controls.Add(grdRepertoire, 0, 1)
        RepertoireLayout.Controls.Add(lblRepertoireCount, 0, 2)

        Return RepertoireLayout

    End Function

    Private Function BuildSingerQueuePanel() As Control

        '' The Singer Queue tab lists the singer's queued songs and allows
        '' reordering and removal. The top song is the one shown in the main queue.

        Dim QueueLayout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0)
        }
        QueueLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        QueueLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        QueueLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Dim HeaderLayout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(0)}
        HeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        HeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 48.0F))
        HeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 48.0F))
        HeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 48.0F))

        ' The header row holds a hint label and three 48-pixel buttons for up, down and remove.
        Dim QueueLabel As Label = New Label() With {.Dock = DockStyle.Fill, .Text = "Top song is shown in the main queue. Drag songs to reorder.", .TextAlign = ContentAlignment.MiddleLeft}
        KaraPlayerStyleHelper.AddThemeTag(QueueLabel, "Muted")
        cmdSingerQueueSongUp = New Button() With {.Text = "▲", .Dock = DockStyle.Fill, .Font = New Font("Arial Narrow", 15.0F, FontStyle.Bold), .Margin = New Padding(4, 0, 0, 0)}
        cmdSingerQueueSongDown = New Button() With {.Text = "▼", .Dock = DockStyle.Fill, .Font = New Font("Arial Narrow", 15.0F, FontStyle.Bold), .Margin = New Padding(4, 0, 0, 0)}
        cmdSingerQueueSongRemove = New Button() With {.Text = "✕", .Dock = DockStyle.Fill, .Font = New Font("Arial Narrow", 15.0F, FontStyle.Bold), .Margin = New Padding(4, 0, 0, 0)}
        KaraPlayerStyleHelper.AddThemeTag(cmdSingerQueueSongUp, "Secondary")
        KaraPlayerStyleHelper.AddThemeTag(cmdSingerQueueSongDown, "Secondary")
        KaraPlayerStyleHelper.AddThemeTag(cmdSingerQueueSongRemove, "Secondary")
        AddHandler cmdSingerQueueSongUp.Click, AddressOf cmdSingerQueueSongUp_Click
        AddHandler cmdSingerQueueSongDown.Click, AddressOf cmdSingerQueueSongDown_Click
        AddHandler cmdSingerQueueSongRemove.Click, AddressOf cmdSingerQueueSongRemove_Click
        HeaderLayout.Controls.Add(QueueLabel, 0, 0)
        HeaderLayout.Controls.Add(cmdSingerQueueSongUp, 1, 0)
        HeaderLayout.Controls.Add(cmdSingerQueueSongDown, 2, 0)
        HeaderLayout.Controls.Add(cmdSingerQueueSongRemove, 3, 0)

        ' AllowDrop lets this grid accept the text payload that its own MouseMove starts with
        ' DoDragDrop; the drag handlers below turn a drop into a queue move.
        grdSingerQueueSongs = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False,
            .AllowDrop = True,
            .RowTemplate = New DataGridViewRow() With {.Height = 32}
        }
        ConfigureSingerQueueSongsGrid()
        AddHandler grdSingerQueueSongs.SelectionChanged, AddressOf grdSingerQueueSongs_SelectionChanged
        AddHandler grdSingerQueueSongs.MouseDown, AddressOf grdSingerQueueSongs_MouseDown
        AddHandler grdSingerQueueSongs.MouseMove, AddressOf grdSingerQueueSongs_MouseMove
        AddHandler grdSingerQueueSongs.DragEnter, AddressOf grdSingerQueueSongs_DragEnter
        AddHandler grdSingerQueueSongs.DragOver, AddressOf grdSingerQueueSongs_DragOver
        AddHandler grdSingerQueueSongs.DragLeave, AddressOf grdSingerQueueSongs_DragLeave
        AddHandler grdSingerQueueSongs.DragDrop, AddressOf grdSingerQueueSongs_DragDrop
        AddHandler grdSingerQueueSongs.Paint, AddressOf grdSingerQueueSongs_Paint

        ' Shows how many songs the singer queue holds after each reload.
        lblSingerQueueSongCount = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .Text = "0 songs"}
        KaraPlayerStyleHelper.AddThemeTag(lblSingerQueueSongCount, "Muted")
        QueueLayout.Controls.Add(HeaderLayout, 0, 0)
        QueueLayout.Controls.Add(grdSingerQueueSongs, 0, 1)
        QueueLayout.Controls.Add(lblSingerQueueSongCount, 0, 2)

        Return QueueLayout

    End Function

    ''' <summary>
    ''' Builds the bottom row: the status label, then the main action, Create New Singer and Close
    ''' buttons at fixed widths on the right.
    ''' </summary>
    Private Function BuildBottomLayout() As Control

        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildBottomLayout
        ''   -> cmdAddToQueue/cmdAddNewSinger/cmdClose click handlers stay anchored
        ''      away from the middle decision columns.

        Dim ButtonLayout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .Padding = New Padding(0, 4, 0, 0),
            .Margin = New Padding(0)
        }
        ButtonLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ButtonLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 225.0F))
        ButtonLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 205.0F))
        ButtonLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145.0F))
        lblQueueActionStatus = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = "", .TextAlign = ContentAlignment.MiddleLeft}
        KaraPlayerStyleHelper.AddThemeTag(lblQueueActionStatus, "Status")
        ' Both action buttons start disabled; UpdateAddToQueueButtonState enables them once a show
        ' is active and a singer is selected or a name is typed.
        cmdAddToQueue = New Button() With {.Text = If(IsEditMode, "Apply Changes", "Use Selected Singer"), .Dock = DockStyle.Fill, .Enabled = False, .Margin = New Padding(0, 0, 10, 0)}
        cmdAddNewSinger = New Button() With {.Text = "Create New Singer", .Dock = DockStyle.Fill, .Enabled = False, .Margin = New Padding(0, 0, 10, 0)}
        ' Its Cancel DialogResult closes the dialog when clicked, without any handler.
        cmdClose = New Button() With {.Text = "Close", .Dock = DockStyle.Fill, .DialogResult = DialogResult.Cancel}
        KaraPlayerStyleHelper.AddThemeTag(cmdAddToQueue, "Primary")
        KaraPlayerStyleHelper.AddThemeTag(cmdAddNewSinger, "Secondary")
        KaraPlayerStyleHelper.AddThemeTag(cmdClose, "Secondary")
        AddHandler cmdAddToQueue.Click, AddressOf cmdAddToQueue_Click
        AddHandler cmdAddNewSinger.Click, AddressOf cmdAddNewSinger_Click
        ButtonLayout.Controls.Add(lblQueueActionStatus, 0, 0)
        ButtonLayout.Controls.Add(cmdAddToQueue, 1, 0)
        ButtonLayout.Controls.Add(cmdAddNewSinger, 2, 0)
        ButtonLayout.Controls.Add(cmdClose, 3, 0)

        Return ButtonLayout

    End Function

    ''' <summary>
    ''' Defines the singer columns by hand. Column Names are the sort keys: SingerID is hidden and
    ''' ignored for sorting, DisplayName binds to SingerNameForPresenter, and every visible column
    ''' uses programmatic sorting so header clicks go to grdSingers_ColumnHeaderMouseClick.
    ''' </summary>
    Private Sub ConfigureSingerGrid()

        grdSingers.Columns.Clear()
        grdSingers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdSingers.ColumnHeadersHeight = 52
        grdSingers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdSingers.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdSingers.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdSingers.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "SingerID", .DataPropertyName = "SingerID", .Visible = False, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdSingers.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "DisplayName", .HeaderText = "Singer", .DataPropertyName = "SingerNameForPresenter", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 185, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdSingers.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "RepertoireVersionCount", .HeaderText = "Songs", .DataPropertyName = "RepertoireVersionCount", .Width = 100, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdSingers.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "TotalPerformances", .HeaderText = "Sung", .DataPropertyName = "TotalPerformances", .Width = 72, .SortMode = DataGridViewColumnSortMode.Programmatic})
        AddHandler grdSingers.ColumnHeaderMouseClick, AddressOf grdSingers_ColumnHeaderMouseClick
        ApplySortGlyphToGrid(grdSingers, SingerSortColumnName, SingerSortAscending)

    End Sub

    ''' <summary>
    ''' Songbook columns. The Name of a clicked visible column is passed to
    ''' SearchAvailableTracksPage as the sort column, and the hidden TrackID column is ignored for
    ''' sorting.
    ''' </summary>
    Private Sub ConfigureSongbookGrid()

        grdSongbook.Columns.Clear()
        grdSongbook.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdSongbook.AllowUserToResizeColumns = True
        grdSongbook.ColumnHeadersHeight = 58
        grdSongbook.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdSongbook.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        grdSongbook.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdSongbook.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "TrackID", .DataPropertyName = "TrackID", .Visible = False, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdSongbook.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "DiscCode", .HeaderText = "Disc ID", .DataPropertyName = "DiscCode", .Width = 130, .MinimumWidth = 80, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdSongbook.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "MediaTypeForPresenter", .HeaderText = "Type", .DataPropertyName = "MediaTypeForPresenter", .Width = 70, .MinimumWidth = 60, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdSongbook.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Artist", .HeaderText = "Artist", .DataPropertyName = "Artist", .Width = 280, .MinimumWidth = 150, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdSongbook.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Title", .HeaderText = "Song", .DataPropertyName = "Title", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 300, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdSongbook.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "LengthForPresenter", .HeaderText = "Length", .DataPropertyName = "LengthForPresenter", .Width = 86, .MinimumWidth = 70, .SortMode = DataGridViewColumnSortMode.Programmatic})
        AddHandler grdSongbook.ColumnHeaderMouseClick, AddressOf grdSongbook_ColumnHeaderMouseClick
        ApplySortGlyphToGrid(grdSongbook, SongbookSortColumnName, SongbookSortAscending)

    End Sub

    ''' <summary>
    ''' Repertoire columns. Their Names match the cases in SortSingerRepertoireSongs; Artist and any
    ''' unmatched name sort by artist.
    ''' </summary>
    Private Sub ConfigureRepertoireGrid()

        grdRepertoire.Columns.Clear()
        grdRepertoire.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdRepertoire.AllowUserToResizeColumns = True
        grdRepertoire.ColumnHeadersHeight = 58
        grdRepertoire.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdRepertoire.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        grdRepertoire.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdRepertoire.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "TrackID", .DataPropertyName = "TrackID", .Visible = False, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdRepertoire.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "DiscCode", .HeaderText = "Disc ID", .DataPropertyName = "DiscCode", .Width = 130, .MinimumWidth = 80, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdRepertoire.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "MediaTypeForPresenter", .HeaderText = "Type", .DataPropertyName = "MediaTypeForPresenter", .Width = 70, .MinimumWidth = 60, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdRepertoire.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Artist", .HeaderText = "Artist", .DataPropertyName = "Artist", .Width = 280, .MinimumWidth = 150, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdRepertoire.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Title", .HeaderText = "Song", .DataPropertyName = "Title", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 300, .SortMode = DataGridViewColumnSortMode.Programmatic})
        ' The header text is split over two lines; the header style wraps, so the narrow column
        ' still shows it.
        grdRepertoire.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "TimesSung", .HeaderText = "Times" & Environment.NewLine & "Sung", .DataPropertyName = "TimesSung", .Width = 70, .MinimumWidth = 60, .SortMode = DataGridViewColumnSortMode.Programmatic})
        grdRepertoire.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Audio", .HeaderText = "Audio Settings", .DataPropertyName = "Audio", .Width = 150, .MinimumWidth = 150, .SortMode = DataGridViewColumnSortMode.Programmatic})
        AddHandler grdRepertoire.ColumnHeaderMouseClick, AddressOf grdRepertoire_ColumnHeaderMouseClick
        ApplySortGlyphToGrid(grdRepertoire, RepertoireSortColumnName, RepertoireSortAscending)

    End Sub

    ''' <summary>
    ''' Singer queue columns are never sortable, so rows always appear in the order returned, with
    ''' the # column showing each song's QueuePosition.
    ''' </summary>
    Private Sub ConfigureSingerQueueSongsGrid()

        grdSingerQueueSongs.Columns.Clear()
        grdSingerQueueSongs.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdSingerQueueSongs.AllowUserToResizeColumns = True
        grdSingerQueueSongs.ColumnHeadersHeight = 58
        grdSingerQueueSongs.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdSingerQueueSongs.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        grdSingerQueueSongs.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdSingerQueueSongs.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "SingerQueueSongID", .DataPropertyName = "SingerQueueSongID", .Visible = False, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdSingerQueueSongs.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "QueuePosition", .HeaderText = "#", .DataPropertyName = "QueuePosition", .Width = 48, .MinimumWidth = 44, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdSingerQueueSongs.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "DiscCode", .HeaderText = "Disc ID", .DataPropertyName = "DiscCode", .Width = 120, .MinimumWidth = 80, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdSingerQueueSongs.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "MediaTypeForPresenter", .HeaderText = "Type", .DataPropertyName = "MediaTypeForPresenter", .Width = 70, .MinimumWidth = 60, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdSingerQueueSongs.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Artist", .HeaderText = "Artist", .DataPropertyName = "Artist", .Width = 230, .MinimumWidth = 150, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdSingerQueueSongs.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Title", .HeaderText = "Song", .DataPropertyName = "Title", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 260, .SortMode = DataGridViewColumnSortMode.NotSortable})
        grdSingerQueueSongs.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Audio", .HeaderText = "Audio Settings", .DataPropertyName = "Audio", .Width = 150, .MinimumWidth = 130, .SortMode = DataGridViewColumnSortMode.NotSortable})

    End Sub

#End Region

#Region "Selection Refresh Workflow"

    ''' <summary>
    ''' Each keystroke re-runs the singer search at once, without a delay, and then refreshes the
    ''' buttons because a typed name alone can enable Create New Singer.
    ''' </summary>
    Private Sub txtSingerSearch_TextChanged(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildSingerSearchHeader
        ''   -> txtSingerSearch_TextChanged
        ''   -> RefreshSingerList lets the singer grid search on the typed text.
        RefreshSingerList()
        UpdateAddToQueueButtonState()
    End Sub

    ''' <summary>
    ''' Example: typing three characters 100 ms apart restarts the timer twice, and one query runs
    ''' 350 ms after the last key. Clearing the box instead runs RefreshSongbookList at once, which
    ''' binds an empty list without a query.
    ''' </summary>
    Private Sub txtSongbookSearch_TextChanged(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildSongbookPanel
        ''   -> txtSongbookSearch_TextChanged
        ''   -> the debounce timer delays RefreshSongbookList while the user types;
        ''      an empty search refreshes immediately.
        If tmrSongbookSearchDebounce IsNot Nothing Then tmrSongbookSearchDebounce.Stop()
        ' The timer is stopped before this check, so a suppressed change also cancels any pending
        ' search.
        If SuppressSongbookSearchRefresh Then Return
        If txtSongbookSearch Is Nothing OrElse String.IsNullOrWhiteSpace(txtSongbookSearch.Text) Then
            RefreshSongbookList()
            Return
        End If

        tmrSongbookSearchDebounce.Interval = SongbookSearchDebounceMilliseconds
        tmrSongbookSearchDebounce.Start()
    End Sub

    ''' <summary>
    ''' Stopping first makes the timer fire once per burst of typing.
    ''' </summary>
    Private Sub tmrSongbookSearchDebounce_Tick(sender As Object, e As EventArgs) Handles tmrSongbookSearchDebounce.Tick
        tmrSongbookSearchDebounce.Stop()
        RefreshSongbookList()
    End Sub

    ''' <summary>
    ''' Runs on every keystroke, unlike the Songbook search.
    ''' </summary>
    Private Sub txtRepertoireFilter_TextChanged(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> BuildRepertoirePanel
        ''   -> txtRepertoireFilter_TextChanged
        ''   -> RefreshRepertoireList filters only the selected singer's repertoire.
        RefreshRepertoireList()
    End Sub

    ''' <summary>
    ''' The repertoire is reloaded for the new singer before the heading and buttons are updated,
    ''' and any earlier result message is cleared first.
    ''' </summary>
    Private Sub grdSingers_SelectionChanged(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> grdSingers.SelectionChanged
        ''   -> grdSingers_SelectionChanged
        ''   -> repertoire grid and status text reflect the newly selected singer.
        lblQueueActionStatus.Text = ""
        RefreshRepertoireList()
        UpdateSelectedSingerDisplay()
        UpdateAddToQueueButtonState()
    End Sub

    Private Sub grdSongbook_SelectionChanged(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> grdSongbook.SelectionChanged
        ''   -> grdSongbook_SelectionChanged
        ''   -> UpdateAddToQueueButtonState decides whether SaveQueueEntry is enabled.
        lblQueueActionStatus.Text = ""
        ' Starting Audio is touched only while the Songbook tab is showing, or before the tabs
        ' exist. A newly selected row starts at Normal (0, 0) and cancels an earlier Clear Song;
        ' losing the selection also resets to Normal.
        If tabSongSource Is Nothing OrElse tabSongSource.SelectedIndex = 0 Then
            If GetSelectedSongbookTrack() Is Nothing Then
                ResetStartingAudioSettings()
            Else
                SongSelectionExplicitlyCleared = False
                SetStartingAudioSettings(0, 0)
            End If
        End If
        UpdateAddToQueueButtonState()
    End Sub

    Private Sub grdRepertoire_SelectionChanged(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildInterface
        ''   -> grdRepertoire.SelectionChanged
        ''   -> grdRepertoire_SelectionChanged
        ''   -> UpdateAddToQueueButtonState decides whether SaveQueueEntry is enabled.
        lblQueueActionStatus.Text = ""
        ' Repertoire rows carry the singer's saved key and tempo, so selecting one loads them into
        ' Starting Audio: a row saved at key -2 and tempo +10 shows -2 and +10%. A selection
        ' change on this grid while another tab is showing leaves the audio alone.
        If tabSongSource IsNot Nothing AndAlso tabSongSource.SelectedIndex = 1 Then
            Dim RepertoireSong = GetSelectedRepertoireSong()
            If RepertoireSong Is Nothing Then
                ResetStartingAudioSettings()
            Else
                SongSelectionExplicitlyCleared = False
                SetStartingAudioSettings(RepertoireSong.KeyChange, RepertoireSong.TempoChange)
            End If
        End If
        UpdateAddToQueueButtonState()
    End Sub

    ''' <summary>
    ''' Saves only when the active tab has a selected row; double-click always uses the add path,
    ''' never Create New Singer.
    ''' </summary>
    Private Sub grdSongbook_DoubleClick(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildSongbookPanel
        ''   -> grdSongbook.DoubleClick
        ''   -> grdSongbook_DoubleClick
        ''   -> SaveQueueEntry(False)
        If GetSelectedSongChoice() IsNot Nothing Then SaveQueueEntry(False)
    End Sub

    Private Sub grdRepertoire_DoubleClick(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildRepertoirePanel
        ''   -> grdRepertoire.DoubleClick
        ''   -> grdRepertoire_DoubleClick
        ''   -> SaveQueueEntry(False)
        If GetSelectedSongChoice() IsNot Nothing Then SaveQueueEntry(False)
    End Sub

    Private Sub tabSongSource_SelectedIndexChanged(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildSongSourceTabs
        ''   -> tabSongSource.SelectedIndexChanged
        ''   -> clear only the inactive grid highlight
        ''   -> UpdateAddToQueueButtonState lets GetSelectedSongChoice() read the
        ''      active tab.
        If tabSongSource IsNot Nothing AndAlso tabSingerQueuePage IsNot Nothing AndAlso tabSongSource.SelectedTab Is tabSingerQueuePage AndAlso Not CanUseSingerQueueTab() Then
            tabSongSource.SelectedIndex = If(tabSongSource.TabPages.Count > 1, 1, 0)
            Return
        End If
        ' Only the grid outside the active tab is cleared, so returning to a tab keeps its
        ' highlighted row, which then supplies the audio values.
        ClearInactiveSongGridSelection()
        '' Switching between Songbook and Repertoire is treated as choosing which
        '' source row should be used. The selected row's saved audio values populate
        '' the global Starting Audio panel before UpdateAddToQueueButtonState() runs.
        UpdateStartingAudioFromSelectedSong()
        UpdateAddToQueueButtonState()
    End Sub

    ''' <summary>
    ''' Cancels moving to the Singer Queue tab unless CanUseSingerQueueTab is True; other tabs
    ''' always pass.
    ''' </summary>
    Private Sub tabSongSource_Selecting(sender As Object, e As TabControlCancelEventArgs)
        If e Is Nothing OrElse tabSingerQueuePage Is Nothing OrElse Not Object.ReferenceEquals(e.TabPage, tabSingerQueuePage) Then Return
        If Not CanUseSingerQueueTab() Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Turning Keep Singer on or off changes Clear Song and Create New Singer availability and
    ''' whether the Singer Queue tab may be used; the details label is rebuilt as well.
    ''' </summary>
    Private Sub chkKeepSingerInQueue_CheckedChanged(sender As Object, e As EventArgs)
        UpdateAddToQueueButtonState()
        UpdateSingerQueueTabState()
        UpdateCurrentQueueDetails()
    End Sub

    Private Sub cmdClearSongSelection_Click(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildSongSourceTabs
        ''   -> cmdClearSongSelection.Click
        ''   -> on the Singer Queue tab the same button removes the selected
        ''      singer-queue song; otherwise it removes any current song choice while
        ''      preserving the selected singer.
        If IsSingerQueueTabSelected() Then
            cmdSingerQueueSongRemove_Click(sender, e)
            Return
        End If

        ' With this set, an edit save turns the entry into a singer-only placeholder. The audio
        ' reset in ClearSongSelection also means key and tempo 0 are saved with it.
        SongSelectionExplicitlyCleared = True
        ClearSongSelection()
        UpdateAddToQueueButtonState()
    End Sub

    Private Sub cmdRandomSongSelection_Click(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildSongSourceTabs
        ''   -> cmdRandomSongSelection.Click
        ''   -> SelectRandomSongbookSong
        ''   -> Songbook grid selection becomes the active song choice.
        SelectRandomSongbookSong()
    End Sub

    ''' <summary>
    ''' Enabled only when the selected singer has more than one repertoire song.
    ''' </summary>
    Private Sub cmdRandomRepertoireSongSelection_Click(sender As Object, e As EventArgs)
        SelectRandomRepertoireSong()
    End Sub

    Private Sub cmdAddToQueue_Click(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildBottomLayout
        ''   -> cmdAddToQueue.Click
        ''   -> SaveQueueEntry(False)
        '' Uses the presenter's choice for this entry: selected singer, selected song.
        SaveQueueEntry(False)
    End Sub

    Private Sub cmdAddNewSinger_Click(sender As Object, e As EventArgs)
        '' FLOW CONTEXT
        '' BuildBottomLayout
        ''   -> cmdAddNewSinger.Click
        ''   -> SaveQueueEntry(True)
        '' Forces a new singer from the typed name even when a grid row is selected.
        SaveQueueEntry(True)
    End Sub

#End Region

#Region "Get Selected Data Helpers"

    ''' <summary>
    ''' Reads the bound item of the first selected row; MultiSelect is off, so there is at most one.
    ''' Returns Nothing when no row is selected or the item is not a singer summary.
    ''' </summary>
    Private Function GetSelectedSinger() As DatabaseHelper.SingerRepertoireSingerSummary

        If grdSingers Is Nothing OrElse grdSingers.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(grdSingers.SelectedRows(0).DataBoundItem, DatabaseHelper.SingerRepertoireSingerSummary)

    End Function

    ''' <summary>
    ''' The trimmed typed name, or an empty string before the box exists. Every singer-name check
    ''' uses this value, so leading and trailing spaces never matter.
    ''' </summary>
    Private Function GetTypedSingerName() As String

        If txtSingerSearch Is Nothing Then Return ""
        Return txtSingerSearch.Text.Trim()

    End Function

    ''' <summary>
    ''' Same pattern as GetSelectedSinger, for the Songbook grid.
    ''' </summary>
    Private Function GetSelectedSongbookTrack() As TrackSearchResult

        If grdSongbook Is Nothing OrElse grdSongbook.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(grdSongbook.SelectedRows(0).DataBoundItem, TrackSearchResult)

    End Function

    ''' <summary>
    ''' Same pattern, for the repertoire grid.
    ''' </summary>
    Private Function GetSelectedRepertoireSong() As DatabaseHelper.SingerRepertoireSongSummary

        If grdRepertoire Is Nothing OrElse grdRepertoire.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(grdRepertoire.SelectedRows(0).DataBoundItem, DatabaseHelper.SingerRepertoireSongSummary)

    End Function

    Private Function GetSelectedSongChoice() As SelectedSongChoice

        '' The selected tab decides whether this entry uses a Songbook row or a
        '' singer Repertoire row. Starting Audio comes from the Starting Audio panel,
        '' which selecting a row fills from that row.
        If tabSongSource Is Nothing Then Return Nothing
        If tabSongSource.SelectedIndex = 0 Then Return GetSelectedSongbookChoice()
        If tabSongSource.SelectedIndex = 1 Then Return GetSelectedRepertoireChoice()
        ' The Singer Queue tab yields no choice, so a save from there carries no new song unless
        ' it is the queued-song audio edit handled in SaveQueueEntry.
        Return Nothing

    End Function

    Private Function IsSingerQueueTabSelected() As Boolean

        ' Compares by reference, so it stays correct whatever index the tab has.
        Return tabSongSource IsNot Nothing AndAlso tabSingerQueuePage IsNot Nothing AndAlso Object.ReferenceEquals(tabSongSource.SelectedTab, tabSingerQueuePage)

    End Function

    ''' <summary>
    ''' Key stored on the queue row. Add mode: the choice's key, or 0 with no song. Edit mode: with
    ''' Keep Singer on and a new choice, the row keeps its own key, because the choice goes into the
    ''' singer queue with its own key; with a choice and Keep off, the choice's key; with no choice
    ''' on a row with a real song, the live Starting Audio key; otherwise the row's stored key.
    ''' Example: editing a +2 entry, stepping to +3 and saving without a new song stores +3.
    ''' </summary>
    Private Function GetQueueEntrySaveKeyChange(SongChoice As SelectedSongChoice, KeepSinger As Boolean) As Integer

        If Not IsEditMode OrElse QueueEntryToEdit Is Nothing Then Return If(SongChoice Is Nothing, 0, SongChoice.KeyChange)
        If KeepSinger AndAlso SongChoice IsNot Nothing Then Return QueueEntryToEdit.KeyChange
        If SongChoice IsNot Nothing Then Return SongChoice.KeyChange
        If QueueEntryToEdit.TrackID > 0 AndAlso Not QueueEntryToEdit.IsSingerPlaceholder Then Return StartingAudioKeyChange
        Return QueueEntryToEdit.KeyChange

    End Function

    ''' <summary>
    ''' Mirrors GetQueueEntrySaveKeyChange branch for branch for tempo: a kept row given a new
    ''' choice keeps its own tempo, and a row keeping its real song takes the Starting Audio tempo.
    ''' </summary>
    Private Function GetQueueEntrySaveTempoChange(SongChoice As SelectedSongChoice, KeepSinger As Boolean) As Integer

        If Not IsEditMode OrElse QueueEntryToEdit Is Nothing Then Return If(SongChoice Is Nothing, 0, SongChoice.TempoChange)
        If KeepSinger AndAlso SongChoice IsNot Nothing Then Return QueueEntryToEdit.TempoChange
        If SongChoice IsNot Nothing Then Return SongChoice.TempoChange
        If QueueEntryToEdit.TrackID > 0 AndAlso Not QueueEntryToEdit.IsSingerPlaceholder Then Return StartingAudioTempoChange
        Return QueueEntryToEdit.TempoChange

    End Function

    ''' <summary>
    ''' Example: editing an entry on TrackID 310 with no new choice gives 310. After Clear Song it
    ''' gives -1, which the save stores as a singer-only placeholder. With Keep Singer on it is
    ''' always 0. With a new choice of 512 and Keep off it is 512. A singer-only add gives 0.
    ''' </summary>
    Private Function GetQueueEntrySaveTrackID(SongChoice As SelectedSongChoice, KeepSinger As Boolean) As Integer

        ' A new choice becomes the row's track unless Keep Singer is on; then the row gets 0 and
        ' SaveQueueEntry adds the choice to the singer queue instead.
        If SongChoice IsNot Nothing Then Return If(KeepSinger, 0, SongChoice.TrackID)
        ' The current track is kept only when nothing was cleared and the row holds a real track
        ' that is not a placeholder.
        If IsEditMode AndAlso QueueEntryToEdit IsNot Nothing AndAlso Not KeepSinger AndAlso Not SongSelectionExplicitlyCleared AndAlso QueueEntryToEdit.TrackID > 0 AndAlso Not QueueEntryToEdit.IsSingerPlaceholder Then Return QueueEntryToEdit.TrackID
        If IsEditMode AndAlso Not KeepSinger AndAlso SongSelectionExplicitlyCleared Then Return -1
        Return 0

    End Function

    ''' <summary>
    ''' True when an edit save leaves the row's current song in place: no new choice, no Clear Song,
    ''' and a real track that is not a placeholder. The status line, confirmation and saved message
    ''' then name QueueEntryToEdit.Song.
    ''' </summary>
    Private Function IsRetainingCurrentQueueEntrySong(SongChoice As SelectedSongChoice) As Boolean

        Return IsEditMode AndAlso QueueEntryToEdit IsNot Nothing AndAlso SongChoice Is Nothing AndAlso
               Not SongSelectionExplicitlyCleared AndAlso QueueEntryToEdit.TrackID > 0 AndAlso
               Not QueueEntryToEdit.IsSingerPlaceholder

    End Function

    ''' <summary>
    ''' The presenter name of the selected singer when it is being used; otherwise the trimmed typed
    ''' name, with Nothing read as empty.
    ''' </summary>
    Private Function GetPlaceholderSingerName(SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary, TypedSingerName As String, UseSelectedSinger As Boolean) As String

        If UseSelectedSinger AndAlso SelectedSinger IsNot Nothing Then Return SelectedSinger.SingerNameForPresenter

        Return If(TypedSingerName, "").Trim()

    End Function

    Private Function FindExistingPlaceholderForSave(SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary, TypedSingerName As String, UseSelectedSinger As Boolean) As DatabaseHelper.QueueEntrySummary

        '' FLOW CONTEXT
        '' SaveQueueEntry
        ''   -> GetPlaceholderSingerName
        ''   -> FindExistingPlaceholderForSave
        ''   -> DatabaseHelper.FindActiveSingerPlaceholderQueueEntry
        ''   -> ConfirmAddSongToExistingPlaceholder when a song should be added to
        ''      an existing singer-only queue row.

        If IsEditMode Then Return Nothing
        ' Edits return Nothing above, so only adds can merge into a placeholder. For a typed new
        ' singer the ID passed is 0, leaving the presenter name as the only thing to match.
        Dim SelectedSingerID = If(UseSelectedSinger AndAlso SelectedSinger IsNot Nothing, SelectedSinger.SingerID, 0)
        Dim PresenterSingerName = GetPlaceholderSingerName(SelectedSinger, TypedSingerName, UseSelectedSinger)
        Return DatabaseHelper.FindActiveSingerPlaceholderQueueEntry(ActiveShowID, SelectedSingerID, PresenterSingerName)

    End Function

    ''' <summary>
    ''' Returns True only when the presenter picks Add Song. SongChoice must not be Nothing because
    ''' its Title is read; SaveQueueEntry calls this only after handling the no-song case with a
    ''' warning.
    ''' </summary>
    Private Function ConfirmAddSongToExistingPlaceholder(PresenterSingerName As String, SongChoice As SelectedSongChoice, ExistingPlaceholder As DatabaseHelper.QueueEntrySummary) As Boolean

        Return frmKaraPlayerDialog.ShowConfirmation(
            Me,
            "Singer Already In Queue",
            PresenterSingerName & " already has a singer-only place holder in the queue." & Environment.NewLine & Environment.NewLine &
            "Add " & SongChoice.Title & " to that existing queue entry instead?",
            "Add Song",
            "Cancel",
            KaraPlayerDialogIcon.Question)

    End Function

    ''' <summary>
    ''' Shown when a singer-only add finds the singer already holding a placeholder; the save then
    ''' stops without writing anything.
    ''' </summary>
    Private Sub ShowExistingPlaceholderWarning(PresenterSingerName As String, ExistingPlaceholder As DatabaseHelper.QueueEntrySummary)

        ShowSingerRepertoireWarning(
            "Singer Already In Queue",
            "Singer already in queue",
            PresenterSingerName & " already has a singer-only place holder in the queue." & Environment.NewLine & Environment.NewLine &
            "Add a song to the existing queue entry instead of adding another place holder.")

    End Sub

    ''' <summary>
    ''' Runs inside SaveQueueEntry's background task. Passes the selected singer's ID, or 0 when
    ''' none is selected, with UseSelectedSinger and the typed name, plus the choice's track and the
    ''' key and tempo that came from Starting Audio.
    ''' </summary>
    Private Function AddSongToExistingPlaceholder(SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary, NewSingerName As String, UseSelectedSinger As Boolean, SongChoice As SelectedSongChoice, KeepSinger As Boolean, ExistingPlaceholder As DatabaseHelper.QueueEntrySummary) As DatabaseHelper.SingerQueueSongAddResult

        '' FLOW CONTEXT
        '' SaveQueueEntry
        ''   -> AddSongToExistingPlaceholder
        ''   -> DatabaseHelper.AssignSongToExistingPlaceholder
        ''   -> UI prompts for duplicate singer-only rows before calling this path.
        Return DatabaseHelper.AssignSongToExistingPlaceholder(
            ActiveShowID,
            ActiveVenueID,
            ExistingPlaceholder,
            If(SelectedSinger Is Nothing, 0, SelectedSinger.SingerID),
            NewSingerName,
            UseSelectedSinger,
            SongChoice.TrackID,
            SongChoice.KeyChange,
            SongChoice.TempoChange,
            KeepSinger)

    End Function

    ''' <summary>
    ''' Builds a choice from the selected Songbook row. Key and tempo come from the Starting Audio
    ''' panel, not from the row, so step-button changes made after selecting are included.
    ''' </summary>
    Private Function GetSelectedSongbookChoice() As SelectedSongChoice

        Dim Track = GetSelectedSongbookTrack()
        If Track Is Nothing Then Return Nothing
        Return New SelectedSongChoice() With {
            .TrackID = Track.TrackID,
            .DiscCode = Track.DiscCode,
            .MediaType = Track.MediaType,
            .Artist = Track.Artist,
            .Title = Track.Title,
            .KeyChange = StartingAudioKeyChange,
            .TempoChange = StartingAudioTempoChange,
            .SourceName = "Songbook"
        }

    End Function

    ''' <summary>
    ''' Same as the Songbook builder, for the repertoire row: the row's saved audio was copied into
    ''' Starting Audio on selection, and the panel's current values are what this choice carries.
    ''' </summary>
    Private Function GetSelectedRepertoireChoice() As SelectedSongChoice

        Dim RepertoireSong = GetSelectedRepertoireSong()
        If RepertoireSong Is Nothing Then Return Nothing
        Return New SelectedSongChoice() With {
            .TrackID = RepertoireSong.TrackID,
            .DiscCode = RepertoireSong.DiscCode,
            .MediaType = RepertoireSong.MediaType,
            .Artist = RepertoireSong.Artist,
            .Title = RepertoireSong.Title,
            .KeyChange = StartingAudioKeyChange,
            .TempoChange = StartingAudioTempoChange,
            .SourceName = "Repertoire"
        }

    End Function

#End Region

#Region "Data Search And Grid Refresh Helpers"

    Private Sub RefreshSingerList()

        '' FLOW CONTEXT
        '' BuildSingerSearchHeader / txtSingerSearch_TextChanged
        ''   -> RefreshSingerList
        ''   -> DatabaseHelper.SearchSingersForRepertoire
        ''   -> ApplyPresenterSingerNamesToRepertoireSingers
        ''   -> grdSingers DataSource selects the singer row matching the typed name
        ''   -> RefreshRepertoireList

        '' The singer search is a partial-match search across the full database,
        '' limited to 250 results and sorted by the user's chosen sort column. The
        '' list is intentionally not limited to singers with songs in their
        '' repertoire, because a new singer name can be typed before any repertoire
        '' has been built.

        If layoutPreview OrElse grdSingers Is Nothing Then Return

        ' Times the whole refresh, including failures, so slow loads can be logged in Finally.
        Dim ListRefreshStopwatch = Stopwatch.StartNew()
        Try
            Dim CurrentlySelectedSingerID As Integer = 0
            Dim SelectedSingerRow = GetSelectedSinger()
            ' The current selection is remembered only while the typed name still matches it;
            ' otherwise, in edit mode, the queued singer's ID is used. This ID only decides
            ' whether the fallback search below is needed.
            If SelectedSingerRow IsNot Nothing AndAlso DoesTypedSingerNameMatchSelectedSinger(SelectedSingerRow) Then
                CurrentlySelectedSingerID = SelectedSingerRow.SingerID
            ElseIf IsEditMode AndAlso QueueEntryToEdit.SingerID > 0 Then
                CurrentlySelectedSingerID = QueueEntryToEdit.SingerID
            End If
            ' The box text is passed as typed, with a limit of 250 rows.
            Dim SingerResults = DatabaseHelper.SearchSingersForRepertoire(txtSingerSearch.Text, 250)

            '' If the originally-edited singer is absent from the filtered results,
            '' fall back to the unfiltered search so that singer can still be found.
            If IsEditMode AndAlso CurrentlySelectedSingerID > 0 AndAlso
               DoesTypedSingerNameMatchQueuedSinger() AndAlso
               Not SingerResultsContainSingerID(SingerResults, CurrentlySelectedSingerID) Then
                SingerResults = DatabaseHelper.SearchSingersForRepertoire("", 250)
            End If

            '' The singer name shown by this dialog follows presenter rules. In
            '' particular, a duplicate singer name at the venue must show its SingerID
            '' so the presenter can tell apart two different singers who happen to share
            '' a name.
            ApplyPresenterSingerNamesToRepertoireSingers(SingerResults)

            '' The SQL search supplies candidate singers. The UI-owned sort supplies the
            '' final ordering requested by the user.
            SortSingerRepertoireSingers(SingerResults)
            ' Unbinding first drops the old rows before the new list is bound.
            grdSingers.DataSource = Nothing
            grdSingers.DataSource = SingerResults
            ApplySortGlyphToGrid(grdSingers, SingerSortColumnName, SingerSortAscending)

            '' Select the singer whose name exactly matches the typed text; otherwise
            '' leave the singer grid without a selection.
            Dim ExactTypedSingerID = GetSingerIDMatchingTypedName(SingerResults)
            ' In edit mode the queued singer wins over another singer of the same name.
            If IsEditMode AndAlso DoesTypedSingerNameMatchQueuedSinger() AndAlso SingerResultsContainSingerID(SingerResults, QueueEntryToEdit.SingerID) Then ExactTypedSingerID = QueueEntryToEdit.SingerID
            ' When no name matches exactly the grid is left without a selection, so a partial name
            ' never picks a singer; the repertoire then empties and only the typed-name path stays
            ' available.
            If ExactTypedSingerID > 0 Then
                SelectSingerRowBySingerID(ExactTypedSingerID)
            Else
                grdSingers.ClearSelection()
                grdSingers.CurrentCell = Nothing
            End If

            ' Example: one result shows "1 singer"; zero or several show the plural.
            lblSingerCount.Text = SingerResults.Count.ToString() & If(SingerResults.Count = 1, " singer", " singers")
            UpdateSelectedSingerDisplay()
            ' Reloaded here as well as by SelectionChanged, so the repertoire is right even when
            ' rebinding left the same row selected.
            RefreshRepertoireList()
        Catch ex As Exception
            ' Any failure in the search, naming, sort or binding is shown in an error dialog and
            ' the method returns normally.
            ShowSingerRepertoireError("Add a Singer Error", "Singer list error", "The singer list could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message)
        Finally
            ListRefreshStopwatch.Stop()
            ' Only refreshes taking a second or longer are logged, with their elapsed
            ' milliseconds.
            If ListRefreshStopwatch.ElapsedMilliseconds >= 1000 Then
                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer singer list refresh took " & ListRefreshStopwatch.ElapsedMilliseconds.ToString() & " ms.")
            End If
        End Try

    End Sub

    Private Function SingerResultsContainSingerID(SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary), SingerID As Integer) As Boolean

        '' FLOW CONTEXT
        '' RefreshSingerList
        ''   -> SingerResultsContainSingerID
        ''   -> keeps the originally queued singer findable in Edit Queued Singer mode
        ''      even if the current singer search would otherwise hide that person.
        If SingerResults Is Nothing OrElse SingerID <= 0 Then Return False

        ' Linear scan; Nothing rows are skipped, and a Nothing list or an ID of 0 or less returns
        ' False before the loop.
        For Each SingerRow In SingerResults
            If SingerRow IsNot Nothing AndAlso SingerRow.SingerID = SingerID Then Return True
        Next

        Return False

    End Function

    Private Function GetSingerIDMatchingTypedName(SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary)) As Integer

        '' FLOW CONTEXT
        '' RefreshSingerList
        ''   -> GetSingerIDMatchingTypedName
        ''   -> restores a visible singer selection when the typed name exactly matches
        ''      a stored or presenter-safe name returned by SearchSingersForRepertoire.
        If SingerResults Is Nothing Then Return 0

        Dim TypedSingerName As String = GetTypedSingerName()
        ' Returns the first singer whose stored or presenter name equals the typed text; with two
        ' singers of the same name the first in the current sort order wins, unless the edit-mode
        ' rule in RefreshSingerList overrides it.
        For Each SingerRow In SingerResults
            If SingerRow IsNot Nothing AndAlso
                TextMatchesSingerName(TypedSingerName, SingerRow.DisplayName, SingerRow.SingerNameForPresenter) Then
                Return SingerRow.SingerID
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Compares the typed name with the edited row's stored and presenter singer names; always
    ''' False when adding.
    ''' </summary>
    Private Function DoesTypedSingerNameMatchQueuedSinger() As Boolean

        If Not IsEditMode OrElse QueueEntryToEdit Is Nothing Then Return False
        Return TextMatchesSingerName(GetTypedSingerName(), QueueEntryToEdit.Singer, QueueEntryToEdit.SingerForPresenter)

    End Function

    Private Function DoesTypedSingerNameMatchSelectedSinger(SelectedSinger As DatabaseHelper.SingerRepertoireSingerSummary) As Boolean

        If SelectedSinger Is Nothing Then Return False
        Return TextMatchesSingerName(GetTypedSingerName(), SelectedSinger.DisplayName, SelectedSinger.SingerNameForPresenter)

    End Function

    ''' <summary>
    ''' Trims all three values, reads Nothing as empty and ignores case under the current culture; a
    ''' blank typed name never matches. A typed name with extra spaces or different case still
    ''' matches, and the presenter form with its (#ID) suffix matches through PresenterName.
    ''' </summary>
    Private Function TextMatchesSingerName(TypedName As String, StoredName As String, PresenterName As String) As Boolean

        Dim NormalisedTypedName = If(TypedName, "").Trim()
        If String.IsNullOrWhiteSpace(NormalisedTypedName) Then Return False

        Return String.Equals(NormalisedTypedName, If(StoredName, "").Trim(), StringComparison.CurrentCultureIgnoreCase) OrElse
                String.Equals(NormalisedTypedName, If(PresenterName, "").Trim(), StringComparison.CurrentCultureIgnoreCase)

    End Function

    Private Sub RefreshSongbookList()

        '' FLOW CONTEXT
        '' txtSongbookSearch_TextChanged
        ''   -> RefreshSongbookList
        ''   -> DatabaseHelper.SearchAvailableTracksPage
        ''   -> grdSongbook DataSource then SelectionChanged/DoubleClick can prepare
        ''      a possible queue save path.

        If layoutPreview OrElse grdSongbook Is Nothing Then Return

        Try
            Dim SearchText As String = ""
            ' Trimmed, so a search of spaces alone counts as empty.
            If txtSongbookSearch IsNot Nothing Then SearchText = txtSongbookSearch.Text.Trim()
            '' Empty available-song searches are deliberately shown as an empty list
            '' without querying the database.
            Dim TrackResults As List(Of TrackSearchResult)
            If String.IsNullOrWhiteSpace(SearchText) Then
                TrackResults = New List(Of TrackSearchResult)
            Else
                ' The sort column and direction go to the query along with a page size of 250 and
                ' offset 0, so only the first 250 matches are shown.
                TrackResults = DatabaseHelper.SearchAvailableTracksPage(SearchText, SongbookSortColumnName, SongbookSortAscending, 250, 0)
            End If
            '' Results are limited to the first 250 matching available songs.
            grdSongbook.DataSource = Nothing
            grdSongbook.DataSource = TrackResults
            ApplySortGlyphToGrid(grdSongbook, SongbookSortColumnName, SongbookSortAscending)
            '' Applying a fresh DataSource on every search leaves the highlight on
            '' a row whose data may have just been replaced — clear it so there is
            '' no selection until the user picks a song.
            ClearGridSelection(grdSongbook)

            lblSongbookCount.Text = TrackResults.Count.ToString() & If(TrackResults.Count = 1, " song", " songs")
            ' Called because the rebind and cleared selection may have removed the song the
            ' buttons were describing.
            UpdateAddToQueueButtonState()
        Catch ex As Exception
            ShowSingerRepertoireError("Songbook Search Error", "Songbook search error", "The songbook search could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

    End Sub

    Private Sub RefreshRepertoireList()

        '' Changing a singer changes both counts and repertoire rows, so any standing
        '' repertoire selection is stale by definition.
        If layoutPreview OrElse grdRepertoire Is Nothing Then Return

        '' FLOW CONTEXT
        '' grdSingers_SelectionChanged / txtRepertoireFilter_TextChanged /
        '' RefreshSingerList / grdRepertoire_ColumnHeaderMouseClick
        ''   -> RefreshRepertoireList
        ''   -> DatabaseHelper.GetSingerRepertoireSongs lists repertoire rows
        ''      for the selected singer.
        Dim selectedSinger = GetSelectedSinger()

        ' With no singer selected the grid is emptied without a query and the buttons updated.
        If selectedSinger Is Nothing Then
            grdRepertoire.DataSource = Nothing
            lblRepertoireCount.Text = "0 songs"
            UpdateAddToQueueButtonState()
            Return
        End If

        Try
            Dim RepertoireSearchText As String = ""
            ' The filter text is passed untrimmed, unlike the Songbook search.
            If txtRepertoireFilter IsNot Nothing Then RepertoireSearchText = txtRepertoireFilter.Text

            Dim RepertoireSongs = DatabaseHelper.GetSingerRepertoireSongs(selectedSinger.SingerID, RepertoireSearchText)
            ' Sorted in memory before binding so the row order agrees with the header glyph.
            SortSingerRepertoireSongs(RepertoireSongs)

            grdRepertoire.DataSource = Nothing
            grdRepertoire.DataSource = RepertoireSongs
            ApplySortGlyphToGrid(grdRepertoire, RepertoireSortColumnName, RepertoireSortAscending)
            '' Re-binding resets selection state in the grid, so drop any prior highlight.
            ClearGridSelection(grdRepertoire)

            lblRepertoireCount.Text = RepertoireSongs.Count.ToString() & If(RepertoireSongs.Count = 1, " song", " songs")
            UpdateAddToQueueButtonState()
        Catch ex As Exception
            ShowSingerRepertoireError("Singer Repertoire Error", "Singer repertoire error", "The singer repertoire could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' True only while editing a row with Keep Singer ticked. It reads the check box, not the row's
    ''' saved flag, so ticking it enables the tab before any save.
    ''' </summary>
    Private Function CanUseSingerQueueTab() As Boolean

        Return IsEditMode AndAlso QueueEntryToEdit IsNot Nothing AndAlso chkKeepSingerInQueue IsNot Nothing AndAlso chkKeepSingerInQueue.Checked

    End Function

    Private Sub UpdateSingerQueueTabState()

        '' The Singer Queue tab is only a live editing surface when the current row is
        '' an edit of a singer who will remain in the queue. Otherwise the Singer
        '' Queue tab is disabled.
        If tabSingerQueuePage IsNot Nothing Then tabSingerQueuePage.Enabled = CanUseSingerQueueTab()
        ' Invalidate repaints the owner-drawn headers so the tab's muted look follows the new
        ' state.
        If tabSongSource IsNot Nothing Then tabSongSource.Invalidate()
        ' If the tab is showing but no longer usable, the view moves to Repertoire, or to Songbook
        ' when only one tab exists.
        If tabSongSource IsNot Nothing AndAlso tabSingerQueuePage IsNot Nothing AndAlso Object.ReferenceEquals(tabSongSource.SelectedTab, tabSingerQueuePage) AndAlso Not CanUseSingerQueueTab() Then
            tabSongSource.SelectedIndex = If(tabSongSource.TabPages.Count > 1, 1, 0)
        End If
        UpdateSingerQueueSongButtonState()

    End Sub

    ''' <summary>
    ''' Loads the edited row's singer queue. In add mode the grid is emptied; in edit mode the queue
    ''' is seeded when the tab is usable, then read, bound, and its top row selected.
    ''' </summary>
    Private Sub RefreshSingerQueueSongsList()

        If layoutPreview OrElse grdSingerQueueSongs Is Nothing OrElse lblSingerQueueSongCount Is Nothing Then Return

        If Not IsEditMode OrElse QueueEntryToEdit Is Nothing Then
            grdSingerQueueSongs.DataSource = Nothing
            lblSingerQueueSongCount.Text = "0 songs"
            UpdateSingerQueueSongButtonState()
            Return
        End If

        Try
            ' Seeding runs only while Keep Singer is ticked; the songs are read for the row either
            ' way.
            If CanUseSingerQueueTab() Then DatabaseHelper.EnsureSingerQueueSeededForQueueEntry(ActiveShowID, QueueEntryToEdit.QueueEntryID)
            Dim SingerQueueSongs = DatabaseHelper.GetSingerQueueSongs(QueueEntryToEdit.QueueEntryID)
            ' A kept entry takes its top song's key and tempo, so the ones held here follow every
            ' change made to the song queue while the dialog is open.
            If QueueEntryToEdit.KeepSingerInQueue AndAlso SingerQueueSongs.Count > 0 Then
                QueueEntryToEdit.KeyChange = SingerQueueSongs(0).KeyChange
                QueueEntryToEdit.TempoChange = SingerQueueSongs(0).TempoChange
            End If
            grdSingerQueueSongs.DataSource = Nothing
            grdSingerQueueSongs.DataSource = SingerQueueSongs
            ' The top row is selected so the buttons, and on the Singer Queue tab the Starting
            ' Audio panel, describe the song shown in the main queue.
            If SingerQueueSongs.Count > 0 AndAlso grdSingerQueueSongs.Rows.Count > 0 AndAlso grdSingerQueueSongs.Columns.Contains("Title") Then
                grdSingerQueueSongs.ClearSelection()
                grdSingerQueueSongs.Rows(0).Selected = True
                grdSingerQueueSongs.CurrentCell = grdSingerQueueSongs.Rows(0).Cells("Title")
            End If
            lblSingerQueueSongCount.Text = SingerQueueSongs.Count.ToString() & If(SingerQueueSongs.Count = 1, " song", " songs")
            UpdateSingerQueueSongButtonState()
        Catch ex As Exception
            ' A failure is shown in an error dialog; the grid keeps whatever it last bound.
            ShowSingerRepertoireError("Singer Queue Error", "Singer queue error", "The singer song queue could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

    End Sub

    Private Function GetSelectedSingerQueueSong() As DatabaseHelper.SingerQueueSongSummary

        If grdSingerQueueSongs Is Nothing OrElse grdSingerQueueSongs.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(grdSingerQueueSongs.SelectedRows(0).DataBoundItem, DatabaseHelper.SingerQueueSongSummary)

    End Function

    ''' <summary>
    ''' Up is enabled above position 1 and Down below the last position, counted by grid rows: with
    ''' three songs, position 2 enables both and position 3 only Up. Nothing is enabled unless the
    ''' tab is usable and a song is selected, which also keeps QueuePosition from being read on
    ''' Nothing.
    ''' </summary>
    Private Sub UpdateSingerQueueSongButtonState()

        Dim selectedSingerQueueSong = GetSelectedSingerQueueSong()
        Dim CanEditSingerQueue = CanUseSingerQueueTab() AndAlso selectedSingerQueueSong IsNot Nothing
        If cmdSingerQueueSongUp IsNot Nothing Then cmdSingerQueueSongUp.Enabled = CanEditSingerQueue AndAlso selectedSingerQueueSong.QueuePosition > 1
        If cmdSingerQueueSongDown IsNot Nothing Then cmdSingerQueueSongDown.Enabled = CanEditSingerQueue AndAlso grdSingerQueueSongs IsNot Nothing AndAlso selectedSingerQueueSong.QueuePosition < grdSingerQueueSongs.Rows.Count
        If cmdSingerQueueSongRemove IsNot Nothing Then cmdSingerQueueSongRemove.Enabled = CanEditSingerQueue

    End Sub

    ''' <summary>
    ''' On the Singer Queue tab a newly selected song loads its own key and tempo into Starting
    ''' Audio, ready for the queued-song audio edit in SaveQueueEntry.
    ''' </summary>
    Private Sub grdSingerQueueSongs_SelectionChanged(sender As Object, e As EventArgs)
        UpdateSingerQueueSongButtonState()
        UpdateAddToQueueButtonState()
        If IsSingerQueueTabSelected() Then UpdateStartingAudioFromSelectedSong()
    End Sub

    Private Sub SelectSingerQueueSongByID(SingerQueueSongID As Integer)

        '' FLOW CONTEXT
        '' SaveQueueEntry
        ''   -> SelectSingerQueueSongByID
        ''   -> restores the edited singer-queue row selection after saving singer
        ''      queue audio changes.
        If grdSingerQueueSongs Is Nothing OrElse SingerQueueSongID <= 0 Then Return

        ' Searched by ID because the reload may have moved the song to another row index.
        For Each Row As DataGridViewRow In grdSingerQueueSongs.Rows
            Dim RowSong = TryCast(Row.DataBoundItem, DatabaseHelper.SingerQueueSongSummary)
            If RowSong IsNot Nothing AndAlso RowSong.SingerQueueSongID = SingerQueueSongID Then
                grdSingerQueueSongs.ClearSelection()
                Row.Selected = True
                If grdSingerQueueSongs.Columns.Contains("Title") Then grdSingerQueueSongs.CurrentCell = Row.Cells("Title")
                Return
            End If
        Next

    End Sub

    ''' <summary>
    ''' Repaints only when the index changes, so repeated DragOver events over the same row do not
    ''' redraw the grid.
    ''' </summary>
    Private Sub SetSingerQueueSongDragInsertIndex(NewInsertIndex As Integer)

        If SingerQueueSongDragInsertIndex = NewInsertIndex Then Return
        SingerQueueSongDragInsertIndex = NewInsertIndex
        If grdSingerQueueSongs IsNot Nothing Then grdSingerQueueSongs.Invalidate()

    End Sub

    ''' <summary>
    ''' The index of the row under a grid-client point, or -1 over the headers, empty space or
    ''' outside the rows.
    ''' </summary>
    Private Function GetSingerQueueSongDragInsertIndexFromClientPoint(ClientPoint As Point) As Integer

        If grdSingerQueueSongs Is Nothing Then Return -1

        Dim HitResult = grdSingerQueueSongs.HitTest(ClientPoint.X, ClientPoint.Y)
        If HitResult.RowIndex >= 0 AndAlso HitResult.RowIndex < grdSingerQueueSongs.Rows.Count Then Return HitResult.RowIndex

        Return -1

    End Function

    ''' <summary>
    ''' Every press first clears any old drag state. A left press on a row while the tab is usable
    ''' selects that row and records its SingerQueueSongID and the press point, which MouseMove uses
    ''' to start a drag.
    ''' </summary>
    Private Sub grdSingerQueueSongs_MouseDown(sender As Object, e As MouseEventArgs)

        SingerQueueSongDragSourceID = 0
        SingerQueueSongDragStartPoint = Point.Empty
        SetSingerQueueSongDragInsertIndex(-1)

        If e.Button <> MouseButtons.Left OrElse grdSingerQueueSongs Is Nothing OrElse
           Not CanUseSingerQueueTab() Then
            Return
        End If

        Dim HitResult = grdSingerQueueSongs.HitTest(e.X, e.Y)
        If HitResult.RowIndex < 0 OrElse HitResult.RowIndex >= grdSingerQueueSongs.Rows.Count Then Return

        grdSingerQueueSongs.ClearSelection()
        grdSingerQueueSongs.Rows(HitResult.RowIndex).Selected = True
        If HitResult.ColumnIndex >= 0 Then grdSingerQueueSongs.CurrentCell = grdSingerQueueSongs.Rows(HitResult.RowIndex).Cells(HitResult.ColumnIndex)

        Dim SelectedSong = GetSelectedSingerQueueSong()
        If SelectedSong IsNot Nothing Then
            SingerQueueSongDragSourceID = SelectedSong.SingerQueueSongID
            SingerQueueSongDragStartPoint = e.Location
        End If

    End Sub

    Private Sub grdSingerQueueSongs_MouseMove(sender As Object, e As MouseEventArgs)

        ' Only a left-button move after a recorded press, while the tab is still usable, can start
        ' a drag.
        If e.Button <> MouseButtons.Left OrElse SingerQueueSongDragSourceID <= 0 OrElse
           grdSingerQueueSongs Is Nothing OrElse Not CanUseSingerQueueTab() Then Return

        Dim DragSize = SystemInformation.DragSize
        ' A rectangle the system drag size wide and high, centred on the press point. For a 4 by 4
        ' drag size, a press at (100, 50) covers x 98 to 102 and y 48 to 52, and the drag begins
        ' once the pointer leaves it.
        Dim DragBounds = New Rectangle(SingerQueueSongDragStartPoint.X - CInt(DragSize.Width / 2), SingerQueueSongDragStartPoint.Y - CInt(DragSize.Height / 2), DragSize.Width, DragSize.Height)
        If DragBounds.Contains(e.Location) Then Return

        ' The payload is the ID as invariant-culture text, which DragDrop parses back. DoDragDrop
        ' returns when the drag ends, so the state is cleared after it.
        grdSingerQueueSongs.DoDragDrop(SingerQueueSongDragSourceID.ToString(Globalization.CultureInfo.InvariantCulture), DragDropEffects.Move)
        SingerQueueSongDragSourceID = 0
        SingerQueueSongDragStartPoint = Point.Empty
        SetSingerQueueSongDragInsertIndex(-1)

    End Sub

    Private Sub grdSingerQueueSongs_DragOver(sender As Object, e As DragEventArgs)

        SetSingerQueueSongDragEffect(e)
        ' Without a Move effect no line is drawn; otherwise the line marks the row under the
        ' pointer, after the screen point is converted to grid coordinates.
        If e Is Nothing OrElse e.Effect <> DragDropEffects.Move OrElse grdSingerQueueSongs Is Nothing Then
            SetSingerQueueSongDragInsertIndex(-1)
            Return
        End If

        Dim ClientPoint = grdSingerQueueSongs.PointToClient(New Point(e.X, e.Y))
        SetSingerQueueSongDragInsertIndex(GetSingerQueueSongDragInsertIndexFromClientPoint(ClientPoint))

    End Sub

    Private Sub grdSingerQueueSongs_DragEnter(sender As Object, e As DragEventArgs)

        SetSingerQueueSongDragEffect(e)

    End Sub

    Private Sub grdSingerQueueSongs_DragLeave(sender As Object, e As EventArgs)

        SetSingerQueueSongDragInsertIndex(-1)

    End Sub

    ''' <summary>
    ''' Move is allowed only for text data while the tab is usable; anything else shows the no-drop
    ''' effect.
    ''' </summary>
    Private Sub SetSingerQueueSongDragEffect(e As DragEventArgs)

        If e IsNot Nothing AndAlso e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.Text) AndAlso CanUseSingerQueueTab() Then
            e.Effect = DragDropEffects.Move
        ElseIf e IsNot Nothing Then
            e.Effect = DragDropEffects.None
        End If

    End Sub

    Private Sub grdSingerQueueSongs_DragDrop(sender As Object, e As DragEventArgs)

        ' Everything is checked again at drop time, and the drop line is cleared on every exit.
        If e Is Nothing OrElse e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.Text) OrElse grdSingerQueueSongs Is Nothing OrElse Not CanUseSingerQueueTab() Then
            SetSingerQueueSongDragInsertIndex(-1)
            Return
        End If

        Dim DraggedText As String = Convert.ToString(e.Data.GetData(DataFormats.Text))
        Dim DraggedSingerQueueSongID As Integer = 0
        ' Text that is not an integer ID, such as text dragged in from elsewhere, is ignored.
        If Not Integer.TryParse(DraggedText, DraggedSingerQueueSongID) Then
            SetSingerQueueSongDragInsertIndex(-1)
            Return
        End If

        Dim DropClientPoint = grdSingerQueueSongs.PointToClient(New Point(e.X, e.Y))
        Dim hit = grdSingerQueueSongs.HitTest(DropClientPoint.X, DropClientPoint.Y)
        If hit.RowIndex < 0 OrElse hit.RowIndex >= grdSingerQueueSongs.Rows.Count Then
            SetSingerQueueSongDragInsertIndex(-1)
            Return
        End If

        Dim draggedSong As DatabaseHelper.SingerQueueSongSummary = Nothing
        Dim targetSong = TryCast(grdSingerQueueSongs.Rows(hit.RowIndex).DataBoundItem, DatabaseHelper.SingerQueueSongSummary)
        ' The dragged song is found by ID among the current rows; a drop onto itself, or where
        ' either song cannot be found, does nothing.
        For Each Row As DataGridViewRow In grdSingerQueueSongs.Rows
            Dim RowSong = TryCast(Row.DataBoundItem, DatabaseHelper.SingerQueueSongSummary)
            If RowSong IsNot Nothing AndAlso RowSong.SingerQueueSongID = DraggedSingerQueueSongID Then
                draggedSong = RowSong
                Exit For
            End If
        Next
        If draggedSong Is Nothing OrElse targetSong Is Nothing OrElse draggedSong.SingerQueueSongID = targetSong.SingerQueueSongID Then
            SetSingerQueueSongDragInsertIndex(-1)
            Return
        End If

        '' Dropping onto a row moves the dragged song by the number of rows
        '' between source and target.
        SetSingerQueueSongDragInsertIndex(-1)
        ' Example: dragging the song at position 4 onto position 2 gives an offset of -2, so it is
        ' moved up one place twice.
        MoveSingerQueueSongByOffset(draggedSong.SingerQueueSongID, targetSong.QueuePosition - draggedSong.QueuePosition)

    End Sub

    ''' <summary>
    ''' Draws a 3-pixel line across the grid at the top of the target row, or at the bottom of the
    ''' last row when the index is past the end.
    ''' </summary>
    Private Sub grdSingerQueueSongs_Paint(sender As Object, e As PaintEventArgs)

        If SingerQueueSongDragInsertIndex < 0 OrElse grdSingerQueueSongs Is Nothing OrElse grdSingerQueueSongs.Rows.Count = 0 Then Return

        Dim LineY As Integer
        If SingerQueueSongDragInsertIndex >= grdSingerQueueSongs.Rows.Count Then
            Dim LastRowRect = grdSingerQueueSongs.GetRowDisplayRectangle(grdSingerQueueSongs.Rows.Count - 1, True)
            LineY = LastRowRect.Bottom - 1
        Else
            LineY = grdSingerQueueSongs.GetRowDisplayRectangle(SingerQueueSongDragInsertIndex, True).Top
        End If
        ' Clamped so the line never crosses the column headers; a top of 40 with a 58-pixel header
        ' band is drawn at 58.
        If LineY < grdSingerQueueSongs.ColumnHeadersHeight Then LineY = grdSingerQueueSongs.ColumnHeadersHeight

        Using DragLinePen = New Pen(Color.Black, 3.0F)
            e.Graphics.DrawLine(DragLinePen, 0, LineY, grdSingerQueueSongs.ClientSize.Width, LineY)
        End Using

    End Sub

    Private Sub cmdSingerQueueSongUp_Click(sender As Object, e As EventArgs)
        MoveSelectedSingerQueueSong(-1)
    End Sub

    Private Sub cmdSingerQueueSongDown_Click(sender As Object, e As EventArgs)
        MoveSelectedSingerQueueSong(1)
    End Sub

    ''' <summary>
    ''' After confirmation, the linked online request IDs are read before the song is removed; each
    ''' is then reported as Removed, the grid is reloaded, and QueueChanged is raised.
    ''' </summary>
    Private Sub cmdSingerQueueSongRemove_Click(sender As Object, e As EventArgs)

        Dim selectedSingerQueueSong = GetSelectedSingerQueueSong()
        If selectedSingerQueueSong Is Nothing Then Return
        If Not frmKaraPlayerDialog.ShowConfirmation(
            Me,
            "Remove Singer Queue Song",
            "Remove this song from the singer's queue?" & Environment.NewLine & Environment.NewLine & selectedSingerQueueSong.Title,
            "Remove",
            "Cancel",
            KaraPlayerDialogIcon.Warning) Then Return

        Dim LinkedRemoteRequestIDs = DatabaseHelper.GetActiveOnlineRequestRemoteIDsForSingerQueueSong(selectedSingerQueueSong.SingerQueueSongID, QueueEntryToEdit.QueueEntryID, selectedSingerQueueSong.TrackID)
        DatabaseHelper.RemoveSingerQueueSong(ActiveShowID, QueueEntryToEdit.QueueEntryID, selectedSingerQueueSong.SingerQueueSongID)
        For Each RemoteRequestID In LinkedRemoteRequestIDs
            RaiseEvent OnlineRequestStatusChangeRequested(RemoteRequestID, "Removed")
        Next
        RefreshSingerQueueSongsList()
        ' The top song is the one shown in the main queue, so the presenter refreshes it.
        RaiseEvent QueueChanged()

    End Sub

    ''' <summary>
    ''' Up passes -1 and Down passes 1; nothing happens without a selected queued song.
    ''' </summary>
    Private Sub MoveSelectedSingerQueueSong(MoveOffset As Integer)

        Dim selectedSingerQueueSong = GetSelectedSingerQueueSong()
        If selectedSingerQueueSong Is Nothing Then Return

        MoveSingerQueueSongByOffset(selectedSingerQueueSong.SingerQueueSongID, MoveOffset)

    End Sub

    ''' <summary>
    ''' Moves one place per database call, so an offset of 3 makes three calls with direction 1 and
    ''' -2 makes two with -1. The list is then reloaded, the moved song is selected again by ID, and
    ''' QueueChanged is raised.
    ''' </summary>
    Private Sub MoveSingerQueueSongByOffset(SingerQueueSongID As Integer, MoveOffset As Integer)

        If SingerQueueSongID <= 0 OrElse MoveOffset = 0 Then Return

        Dim Direction = If(MoveOffset < 0, -1, 1)
        For Step_ = 1 To Math.Abs(MoveOffset)
            DatabaseHelper.MoveSingerQueueSong(ActiveShowID, QueueEntryToEdit.QueueEntryID, SingerQueueSongID, Direction)
        Next
        RefreshSingerQueueSongsList()
        For Each Row As DataGridViewRow In grdSingerQueueSongs.Rows
            Dim RowSong = TryCast(Row.DataBoundItem, DatabaseHelper.SingerQueueSongSummary)
            If RowSong IsNot Nothing AndAlso RowSong.SingerQueueSongID = SingerQueueSongID Then
                Row.Selected = True
                grdSingerQueueSongs.CurrentCell = Row.Cells("Title")
                Exit For
            End If
        Next
        RaiseEvent QueueChanged()

    End Sub

    ''' <summary>
    ''' Sets each row's PresenterDisplayName: the plain name, or the name followed by (#SingerID)
    ''' when the venue has more than one singer with that name. A name shared by singers 12 and 41
    ''' shows as that name with (#12) and with (#41). With no venue the method returns before
    ''' setting anything.
    ''' </summary>
    Private Sub ApplyPresenterSingerNamesToRepertoireSingers(SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary))

        '' Repertoire is repeated singer entry, not duplicate detection by name.
        '' Two singers with the same name can be genuinely different people; the
        '' presenter and repertoire screens expose SingerID as “#...” so they can be
        '' kept apart without trying to merge them for the user.
        If SingerResults Is Nothing OrElse ActiveVenueID <= 0 Then Return

        '' FLOW CONTEXT
        '' RefreshSingerList
        ''   -> ApplyPresenterSingerNamesToRepertoireSingers
        ''   -> uses the venue's singer name counts to display same-name singers
        ''      distinctly, while never merging singers by name.

        Dim displayedSingerNames = New List(Of String)()
        For Each SingerResult In SingerResults
            If SingerResult IsNot Nothing Then displayedSingerNames.Add(SingerResult.DisplayName)
        Next

        ' One call fetches counts for all the names shown, rather than one query per singer.
        Dim presenterNameCounts = DatabaseHelper.GetVenueSingerNameMatchCounts(ActiveVenueID, displayedSingerNames)

        For SingerIndex = 0 To SingerResults.Count - 1
            Dim SingerResult = SingerResults(SingerIndex)
            SingerResult.PresenterDisplayName = SingerResult.DisplayName

            If SingerResult.SingerID > 0 Then
                ' Counts are looked up by the trimmed, upper-invariant name; a name absent from
                ' the result counts as 0 and stays plain. Rows with SingerID 0 or a blank name
                ' also stay plain.
                Dim normalisedName = (If(SingerResult.DisplayName, "")).Trim().ToUpperInvariant()
                If Not String.IsNullOrWhiteSpace(normalisedName) Then
                    Dim nameMatchCount As Integer = 0
                    If presenterNameCounts.ContainsKey(normalisedName) Then nameMatchCount = presenterNameCounts(normalisedName)

                    If nameMatchCount > 1 Then
                        SingerResult.PresenterDisplayName = SingerResult.DisplayName & " (#" & SingerResult.SingerID.ToString() & ")"
                    End If
                End If
            End If
        Next

    End Sub

#End Region

#Region "Button Enabled State And Confirmation"

    ''' <summary>
    ''' Heading priority: the selected singer's presenter name, then "New singer:" with the typed
    ''' name, then the prompt.
    ''' </summary>
    Private Sub UpdateSelectedSingerDisplay()
        '' FLOW CONTEXT
        '' RefreshSingerList / grdSingers_SelectionChanged
        ''   -> UpdateSelectedSingerDisplay
        ''   -> lblSelectedSinger mirrors selected singer or typed new-singer name.
        If lblSelectedSinger IsNot Nothing Then
            Dim selectedSinger = GetSelectedSinger()
            Dim typedSingerName As String = GetTypedSingerName()
            If selectedSinger IsNot Nothing Then
                lblSelectedSinger.Text = selectedSinger.SingerNameForPresenter
            ElseIf Not String.IsNullOrWhiteSpace(typedSingerName) Then
                lblSelectedSinger.Text = "New singer: " & typedSingerName
            Else
                lblSelectedSinger.Text = "Select a singer, or type a new singer name."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the edit-mode summary joined with spaced bars, for example "Type: MP3+G  |  Song: a
    ''' title  |  Audio: Key +2  |  Queue: single entry". The Audio part uses the live Starting
    ''' Audio values, and UpdateStartingAudioDisplay calls this method, so it changes as the step
    ''' buttons are used.
    ''' </summary>
    Private Sub UpdateCurrentQueueDetails()

        If lblCurrentQueueDetails Is Nothing Then Return
        If Not IsEditMode OrElse QueueEntryToEdit Is Nothing Then
            lblCurrentQueueDetails.Text = ""
            Return
        End If

        Dim details As New List(Of String)
        If QueueEntryToEdit.TrackID > 0 AndAlso Not QueueEntryToEdit.IsSingerPlaceholder Then
            If Not String.IsNullOrWhiteSpace(QueueEntryToEdit.DiscCode) Then details.Add("Disc: " & QueueEntryToEdit.DiscCode)
            details.Add("Type: " & QueueEntryToEdit.MediaTypeForPresenter)
            If Not String.IsNullOrWhiteSpace(QueueEntryToEdit.Artist) Then details.Add("Artist: " & QueueEntryToEdit.Artist)
            If Not String.IsNullOrWhiteSpace(QueueEntryToEdit.Song) Then details.Add("Song: " & QueueEntryToEdit.Song)
            details.Add("Audio: " & FormatStartingAudioDescription(StartingAudioKeyChange, StartingAudioTempoChange))
        Else
            details.Add("Song: no song assigned")
        End If
        ' The Queue part follows the row's saved flag, not the check box, so it changes only after
        ' a save updates QueueEntryToEdit.
        details.Add("Queue: " & If(QueueEntryToEdit.KeepSingerInQueue, "keep singer in queue", "single entry"))
        lblCurrentQueueDetails.Text = String.Join("  |  ", details)

    End Sub

    Private Sub UpdateAddToQueueButtonState()

        '' FLOW CONTEXT
        '' BuildInterface / singer/song selection / queue save events
        ''   -> UpdateAddToQueueButtonState
        ''   -> clear button toggles selected-song or queued-song removal
        ''   -> explains whether this entry adds singer-only, a selected song, or
        ''      keeps the current song.
        If cmdAddToQueue Is Nothing OrElse lblQueueActionStatus Is Nothing Then Return

        Dim KeepSingerInQueue As Boolean = chkKeepSingerInQueue IsNot Nothing AndAlso chkKeepSingerInQueue.Checked

        '' While a save is running on a background thread the action buttons stay
        '' disabled.
        If cmdClearSongSelection IsNot Nothing Then
            ' On the Singer Queue tab the button becomes Remove Song and needs a selected queued
            ' song; elsewhere Clear Song is disabled while Keep Singer is ticked. Both are
            ' disabled during a save.
            cmdClearSongSelection.Text = If(IsSingerQueueTabSelected(), "Remove Song", "Clear Song")
            cmdClearSongSelection.Enabled = If(IsSingerQueueTabSelected(), GetSelectedSingerQueueSong() IsNot Nothing, Not KeepSingerInQueue) AndAlso Not SaveQueueEntryInProgress
        End If
        ' Disabled first so it stays off if the method returns early during a save; it is enabled
        ' again below only for a selected singer with more than one repertoire song.
        If cmdRandomRepertoireSongSelection IsNot Nothing Then cmdRandomRepertoireSongSelection.Enabled = False
        If SaveQueueEntryInProgress Then
            cmdAddToQueue.Enabled = False
            If cmdAddNewSinger IsNot Nothing Then cmdAddNewSinger.Enabled = False
            lblQueueActionStatus.Text = "Saving singer queue change..."
            Return
        End If

        Dim selectedSinger = GetSelectedSinger()
        Dim typedSingerName As String = GetTypedSingerName()
        Dim choice = GetSelectedSongChoice()

        Dim hasSelectedSinger As Boolean = selectedSinger IsNot Nothing
        Dim hasSingerAction As Boolean = hasSelectedSinger OrElse Not String.IsNullOrWhiteSpace(typedSingerName)
        If cmdRandomRepertoireSongSelection IsNot Nothing Then cmdRandomRepertoireSongSelection.Enabled = selectedSinger IsNot Nothing AndAlso selectedSinger.RepertoireVersionCount > 1
        ' The main action needs an active show and a selected singer; a typed name alone only
        ' enables Create New Singer.
        cmdAddToQueue.Enabled = If(ActiveShowID <= 0, False, hasSelectedSinger)
        cmdAddToQueue.Text = If(IsEditMode, "Apply Changes", "Use Selected Singer")

        '' Create New Singer needs an active show and a typed name, and is not
        '' offered while editing a singer who is kept in the queue.
        Dim EnableCreateNewSinger As Boolean
        If cmdAddNewSinger IsNot Nothing Then
            EnableCreateNewSinger = ActiveShowID > 0 AndAlso
                                    Not String.IsNullOrWhiteSpace(typedSingerName) AndAlso
                                    (Not IsEditMode OrElse Not KeepSingerInQueue)
            cmdAddNewSinger.Enabled = EnableCreateNewSinger
            cmdAddNewSinger.Text = "Create New Singer"
        End If

        ' Status messages are checked in order: no show, then no singer, then the Ready line for
        ' the chosen action.
        If ActiveShowID <= 0 Then
            lblQueueActionStatus.Text = "Start or resume a show before adding singers."
            Exit Sub
        End If

        If Not hasSingerAction Then
            lblQueueActionStatus.Text = "Ready: select a singer, or type a new singer name."
            Exit Sub
        End If

        ' Example: in add mode with a singer and a song selected, the line reads "Ready: add" with
        ' the singer and song title, gains " (keep in queue)" when ticked, and " - or create a
        ' separate new singer" when Create New Singer is also enabled.
        Dim singerStatus As String
        If hasSelectedSinger Then
            singerStatus = If(IsEditMode, "save ", "add ") & selectedSinger.SingerNameForPresenter
        ElseIf IsEditMode Then
            singerStatus = "create new singer " & typedSingerName
        Else
            singerStatus = "create and add " & typedSingerName
        End If

        If choice Is Nothing Then
            If IsRetainingCurrentQueueEntrySong(choice) Then
                lblQueueActionStatus.Text = "Ready: " & singerStatus & " with current song: " & QueueEntryToEdit.Song
            Else
                lblQueueActionStatus.Text = "Ready: " & singerStatus & " as singer-only"
            End If
        Else
            lblQueueActionStatus.Text = "Ready: " & singerStatus & " - " & choice.Title
        End If

        If chkKeepSingerInQueue IsNot Nothing AndAlso chkKeepSingerInQueue.Checked Then
            lblQueueActionStatus.Text &= " (keep in queue)"
        End If

        If hasSelectedSinger AndAlso cmdAddNewSinger IsNot Nothing AndAlso cmdAddNewSinger.Enabled Then
            lblQueueActionStatus.Text &= " - or create a separate new singer"
        End If

    End Sub

    ''' <summary>
    ''' Confirmation text for the queued-song audio edit. The audio line is the current Starting
    ''' Audio, and the keep line is always Yes because this path requires Keep Singer to be ticked.
    ''' </summary>
    Private Function GetSingerQueueSongAudioConfirmationText(PresenterSingerName As String, SelectedSingerQueueSong As DatabaseHelper.SingerQueueSongSummary) As String

        '' FLOW CONTEXT
        '' SaveQueueEntry
        ''   -> GetSingerQueueSongAudioConfirmationText
        ''   -> ShowSingerRepertoireYesNo before UpdateSingerQueueSongAudioSettings.
        ''   -> is used when the presenter is editing the selected queued song's
        ''      starting audio rather than adding another song.
        Dim details As New List(Of String)
        details.Add("Save these changes to the singer queue song?")
        details.Add("")
        details.Add("Singer: " & PresenterSingerName)
        If SelectedSingerQueueSong Is Nothing Then
            details.Add("Song: no singer queue song selected")
        Else
            details.Add("Disc ID: " & SelectedSingerQueueSong.DiscCode)
            details.Add("Type: " & SelectedSingerQueueSong.MediaTypeForPresenter)
            details.Add("Artist: " & SelectedSingerQueueSong.Artist)
            details.Add("Song: " & SelectedSingerQueueSong.Title)
        End If
        details.Add("Audio: " & FormatStartingAudioDescription(StartingAudioKeyChange, StartingAudioTempoChange))
        details.Add("Keep singer in queue after singing: Yes")
        Return String.Join(Environment.NewLine, details)
    End Function

    ''' <summary>
    ''' Confirmation text for the other saves: an intro by mode, the singer, then the new song's
    ''' source, disc, type, artist, title and audio; or the kept current song with the panel audio;
    ''' or no song assigned. A Keep Singer line is added only when ticked.
    ''' </summary>
    Private Function GetConfirmationText(PresenterSingerName As String, SongChoice As SelectedSongChoice, KeepSinger As Boolean) As String

        '' FLOW CONTEXT
        '' SaveQueueEntry
        ''   -> GetConfirmationText
        ''   -> ShowSingerRepertoireYesNo before the add/edit database path is called.

        Dim details As New List(Of String)
        If IsEditMode Then
            details.Add("Save these changes to the queued singer?")
        Else
            details.Add("Add this singer to the queue?")
        End If
        details.Add("")
        details.Add("Singer: " & PresenterSingerName)

        If SongChoice Is Nothing Then
            If IsRetainingCurrentQueueEntrySong(SongChoice) Then
                details.Add("Song: " & QueueEntryToEdit.Song)
                details.Add("Audio: " & FormatStartingAudioDescription(StartingAudioKeyChange, StartingAudioTempoChange))
            Else
                details.Add("Song: no song assigned")
            End If
        Else
            details.Add("Source: " & SongChoice.SourceName)
            details.Add("Disc ID: " & SongChoice.DiscCode)
            details.Add("Type: " & SongChoice.MediaTypeForPresenter)
            details.Add("Artist: " & SongChoice.Artist)
            details.Add("Song: " & SongChoice.Title)
            details.Add("Audio: " & SongChoice.Audio)
        End If

        If KeepSinger Then details.Add("Keep singer in queue after singing: Yes")

        Return String.Join(Environment.NewLine, details)

    End Function

#End Region

#Region "Starting Audio"

    Private Sub ClearSongSelection()
        '' FLOW CONTEXT
        '' BuildSongSourceTabs
        ''   -> cmdClearSongSelection.Click
        ''   -> clear both source selections and audio offsets while leaving the
        ''      selected singer intact.
        ClearGridSelection(grdSongbook)
        ClearGridSelection(grdRepertoire)
        ' The reset also refreshes the button states and the edit details through
        ' SetStartingAudioSettings.
        ResetStartingAudioSettings()
    End Sub

    Private Sub UpdateStartingAudioFromSelectedSong()

        '' FLOW CONTEXT
        '' BuildSongSourceTabs / tabSongSource_SelectedIndexChanged
        ''   -> UpdateStartingAudioFromSelectedSong
        ''   -> Songbook rows reset audio to Normal.
        ''   -> Repertoire and Singer Queue rows display their own stored audio values.
        If tabSongSource Is Nothing Then
            ResetStartingAudioSettings()
            Return
        End If

        If tabSongSource.SelectedIndex = 0 Then
            If GetSelectedSongbookTrack() Is Nothing Then
                ResetStartingAudioSettings()
            Else
                '' Songbook rows start as Normal, so any current-entry override is
                '' removed while switching sources.
                SetStartingAudioSettings(0, 0)
            End If
        ElseIf tabSongSource.SelectedIndex = 1 Then
            Dim choice = GetSelectedRepertoireSong()
            If choice Is Nothing Then
                ResetStartingAudioSettings()
            Else
                SetStartingAudioSettings(choice.KeyChange, choice.TempoChange)
            End If
        ElseIf IsSingerQueueTabSelected() Then
            Dim selectedSingerQueueSong = GetSelectedSingerQueueSong()
            If selectedSingerQueueSong Is Nothing Then
                ResetStartingAudioSettings()
            Else
                SetStartingAudioSettings(selectedSingerQueueSong.KeyChange, selectedSingerQueueSong.TempoChange)
            End If
        Else
            ResetStartingAudioSettings()
        End If

    End Sub

    Private Sub ResetStartingAudioSettings()

        SetStartingAudioSettings(0, 0)

    End Sub

    ''' <summary>
    ''' The only writer of the Starting Audio fields: clamps both values, then refreshes labels,
    ''' buttons and edit details. Key 13 becomes 12 and tempo -55 becomes -50.
    ''' </summary>
    Private Sub SetStartingAudioSettings(KeyChange As Integer, TempoChange As Integer)

        '' FLOW CONTEXT
        '' BuildSongSourceTabs / starting-audio buttons / row selection changes
        ''   -> SetStartingAudioSettings
        ''   -> UpdateStartingAudioDisplay
        ''   -> SaveQueueEntry passes these values to the database add/edit functions.
        StartingAudioKeyChange = Math.Max(MinimumStartingKeyChange, Math.Min(MaximumStartingKeyChange, KeyChange))
        StartingAudioTempoChange = Math.Max(MinimumStartingTempoChange, Math.Min(MaximumStartingTempoChange, TempoChange))
        UpdateStartingAudioDisplay()

    End Sub

    Private Sub cmdStartingAudioKeyDown_Click(sender As Object, e As EventArgs)
        ' Steps of 1 for key; the clamp keeps -12 and +12 as limits even if called at the edge.
        SetStartingAudioSettings(StartingAudioKeyChange - 1, StartingAudioTempoChange)
    End Sub

    Private Sub cmdStartingAudioKeyReset_Click(sender As Object, e As EventArgs)
        SetStartingAudioSettings(0, StartingAudioTempoChange)
    End Sub

    Private Sub cmdStartingAudioKeyUp_Click(sender As Object, e As EventArgs)
        SetStartingAudioSettings(StartingAudioKeyChange + 1, StartingAudioTempoChange)
    End Sub

    Private Sub cmdStartingAudioTempoDown_Click(sender As Object, e As EventArgs)
        ' Tempo steps by 5 and is clamped, so a stored tempo of -48 stepped down gives -53,
        ' clamped to -50.
        SetStartingAudioSettings(StartingAudioKeyChange, StartingAudioTempoChange - StartingTempoChangeStep)
    End Sub

    Private Sub cmdStartingAudioTempoReset_Click(sender As Object, e As EventArgs)
        SetStartingAudioSettings(StartingAudioKeyChange, 0)
    End Sub

    Private Sub cmdStartingAudioTempoUp_Click(sender As Object, e As EventArgs)
        SetStartingAudioSettings(StartingAudioKeyChange, StartingAudioTempoChange + StartingTempoChangeStep)
    End Sub

    Private Sub UpdateStartingAudioDisplay()

        ' Labels show signed values, such as +3 for key and -10% for tempo.
        If lblStartingAudioKeyValue IsNot Nothing Then lblStartingAudioKeyValue.Text = FormatSignedInteger(StartingAudioKeyChange)
        If lblStartingAudioTempoValue IsNot Nothing Then lblStartingAudioTempoValue.Text = FormatSignedInteger(StartingAudioTempoChange) & "%"

        '' FLOW CONTEXT
        '' BuildSongSourceTabs / starting-audio buttons
        ''   -> UpdateStartingAudioDisplay
        ''   -> button enabled states prevent presenter clicks outside supported ranges.
        If cmdStartingAudioKeyDown IsNot Nothing Then cmdStartingAudioKeyDown.Enabled = StartingAudioKeyChange > MinimumStartingKeyChange
        ' Reset is enabled whenever its value is not 0; at key +12 Up is disabled and at tempo -50
        ' Down is disabled.
        If cmdStartingAudioKeyReset IsNot Nothing Then cmdStartingAudioKeyReset.Enabled = StartingAudioKeyChange <> 0
        If cmdStartingAudioKeyUp IsNot Nothing Then cmdStartingAudioKeyUp.Enabled = StartingAudioKeyChange < MaximumStartingKeyChange
        If cmdStartingAudioTempoDown IsNot Nothing Then cmdStartingAudioTempoDown.Enabled = StartingAudioTempoChange > MinimumStartingTempoChange
        If cmdStartingAudioTempoReset IsNot Nothing Then cmdStartingAudioTempoReset.Enabled = StartingAudioTempoChange <> 0
        If cmdStartingAudioTempoUp IsNot Nothing Then cmdStartingAudioTempoUp.Enabled = StartingAudioTempoChange < MaximumStartingTempoChange

        UpdateCurrentQueueDetails()

    End Sub

    ''' <summary>
    ''' Same rule as the nested FormatSignedValue: a plus sign only for positive values.
    ''' </summary>
    Private Function FormatSignedInteger(NumericValue As Integer) As String

        If NumericValue > 0 Then Return "+" & NumericValue.ToString()
        Return NumericValue.ToString()

    End Function

    ''' <summary>
    ''' Same wording as SelectedSongChoice.Audio but joined with a bar: key -1 and tempo +5 give
    ''' "Key -1 | Tempo +5%".
    ''' </summary>
    Private Function FormatStartingAudioDescription(KeyChange As Integer, TempoChange As Integer) As String

        If KeyChange = 0 AndAlso TempoChange = 0 Then Return "Normal"

        Dim AudioParts = New List(Of String)
        If KeyChange <> 0 Then AudioParts.Add("Key " & FormatSignedInteger(KeyChange))
        If TempoChange <> 0 Then AudioParts.Add("Tempo " & FormatSignedInteger(TempoChange) & "%")
        Return String.Join(" | ", AudioParts)

    End Function

#End Region

#Region "Grid Selection Helpers"

    ''' <summary>
    ''' Shows one random available track as the only Songbook row and selects it; when no track is
    ''' found a warning is shown and the grids are left unchanged.
    ''' </summary>
    Private Sub SelectRandomSongbookSong()

        If grdSongbook Is Nothing Then Return

        Try
            Dim randomTrack = DatabaseHelper.GetRandomAvailableTrack()
            If randomTrack Is Nothing Then
                ShowSingerRepertoireWarning("Random Song", "No song found", "No available songs were found in the current library.")
                Return
            End If

            ' Switching to Songbook first runs the tab handler, which clears the repertoire
            ' highlight and reloads Starting Audio.
            If tabSongSource IsNot Nothing Then tabSongSource.SelectedIndex = 0
            If txtSongbookSearch IsNot Nothing Then
                ' The search box is emptied with the refresh suppressed, so the text change does
                ' not rebind the grid and replace the single random row.
                SuppressSongbookSearchRefresh = True
                Try
                    txtSongbookSearch.Text = ""
                Finally
                    SuppressSongbookSearchRefresh = False
                End Try
            End If
            ClearGridSelection(grdRepertoire)

            Dim randomSongList = New List(Of TrackSearchResult)()
            randomSongList.Add(randomTrack)
            grdSongbook.DataSource = Nothing
            grdSongbook.DataSource = randomSongList
            ApplySortGlyphToGrid(grdSongbook, SongbookSortColumnName, SongbookSortAscending)

            If grdSongbook.Rows.Count > 0 Then
                ' Selecting the row raises the Songbook selection handler, which sets Starting
                ' Audio to Normal for the new song.
                grdSongbook.Rows(0).Selected = True
                If grdSongbook.Columns.Contains("Title") Then grdSongbook.CurrentCell = grdSongbook.Rows(0).Cells("Title")
            End If

            lblSongbookCount.Text = "1 random song"
            lblQueueActionStatus.Text = "Random song selected: " & randomTrack.Title
            UpdateAddToQueueButtonState()
        Catch ex As Exception
            ShowSingerRepertoireError("Random Song Error", "Random song error", "A random song could not be selected." & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Picks one of the selected singer's repertoire songs at random and shows it as the only
    ''' Repertoire row, selected.
    ''' </summary>
    Private Sub SelectRandomRepertoireSong()

        '' FLOW CONTEXT
        '' BuildSongSourceTabs
        ''   -> cmdRandomRepertoireSongSelection.Click
        ''   -> SelectRandomRepertoireSong
        ''   -> Repertoire source becomes the active selected-song path.
        Dim selectedSinger = GetSelectedSinger()
        ' Needs a selected singer with more than one repertoire song; the fetched list is checked
        ' again below.
        If selectedSinger Is Nothing OrElse selectedSinger.RepertoireVersionCount <= 1 OrElse grdRepertoire Is Nothing Then Return

        Try
            Dim repertoireSongs = DatabaseHelper.GetSingerRepertoireSongs(selectedSinger.SingerID, "")
            If repertoireSongs Is Nothing OrElse repertoireSongs.Count <= 1 Then
                ShowSingerRepertoireWarning("Random Repertoire Song", "Not enough repertoire", "This singer needs at least two repertoire songs before KaraPlayer can pick one at random.")
                UpdateAddToQueueButtonState()
                Return
            End If

            ' Random.Next with the count gives an index from 0 to count - 1, so every song can be
            ' picked.
            Dim randomSong = repertoireSongs(New Random().Next(repertoireSongs.Count))
            If tabSongSource IsNot Nothing Then tabSongSource.SelectedIndex = 1
            ' Clearing the filter is not suppressed, so RefreshRepertoireList binds the full list
            ' before the single random row replaces it below.
            If txtRepertoireFilter IsNot Nothing Then txtRepertoireFilter.Text = ""
            ClearGridSelection(grdSongbook)

            Dim randomSongList = New List(Of DatabaseHelper.SingerRepertoireSongSummary)()
            randomSongList.Add(randomSong)
            grdRepertoire.DataSource = Nothing
            grdRepertoire.DataSource = randomSongList
            ApplySortGlyphToGrid(grdRepertoire, RepertoireSortColumnName, RepertoireSortAscending)

            If grdRepertoire.Rows.Count > 0 Then
                ' Selecting the row loads its saved key and tempo through the repertoire selection
                ' handler, because the Repertoire tab is now active.
                grdRepertoire.Rows(0).Selected = True
                If grdRepertoire.Columns.Contains("Title") Then grdRepertoire.CurrentCell = grdRepertoire.Rows(0).Cells("Title")
            End If

            lblRepertoireCount.Text = "1 random repertoire song"
            lblQueueActionStatus.Text = "Random repertoire song selected: " & randomSong.Title
            UpdateAddToQueueButtonState()
        Catch ex As Exception
            ShowSingerRepertoireError("Random Repertoire Song Error", "Random repertoire song error", "A random repertoire song could not be selected." & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

    End Sub

    Private Sub ClearInactiveSongGridSelection()

        '' FLOW CONTEXT
        '' BuildSongSourceTabs / tabSongSource_SelectedIndexChanged
        ''   -> ClearInactiveSongGridSelection
        ''   -> only the grid outside the selected source tab is cleared.
        If tabSongSource Is Nothing Then Return

        If tabSongSource.SelectedIndex = 0 Then
            ClearGridSelection(grdRepertoire)
        ElseIf tabSongSource.SelectedIndex = 1 Then
            ClearGridSelection(grdSongbook)
        Else
            ' The Singer Queue tab clears both source grids, so neither can supply a song choice
            ' from there.
            ClearGridSelection(grdSongbook)
            ClearGridSelection(grdRepertoire)
        End If

    End Sub

    Private Sub ClearGridSelection(TargetGrid As DataGridView)
        '' FLOW CONTEXT
        '' RefreshSongbookList / RefreshRepertoireList / ClearSongSelection /
        '' tabSongSource_SelectedIndexChanged
        ''   -> ClearGridSelection
        ''   -> resets native DataGridView selection and current cell after data changes.
        '' Both the Songbook and Repertoire grids are rebuilt from DataSource whenever
        '' their search text changes, which leaves the native DataGridView highlighting
        '' on the last clicked row. Clear it so there is no inadvertent highlight
        '' until the user actually picks a song.
        If TargetGrid Is Nothing Then Return
        TargetGrid.ClearSelection()
        TargetGrid.CurrentCell = Nothing
    End Sub

    ''' <summary>
    ''' Clicking the current sort column flips its direction; any other column sorts ascending. The
    ''' singer list is then searched and sorted again.
    ''' </summary>
    Private Sub grdSingers_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)

        If grdSingers Is Nothing OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= grdSingers.Columns.Count Then Return

        Dim SortColumnName = grdSingers.Columns(e.ColumnIndex).Name
        '' The singer grid has a hidden SingerID identity column at index 0, so the
        '' user-facing columns begin at 1. Clicking that identity column must have
        '' no visible effect and must not change the singer sort order.
        If String.Equals(SortColumnName, "SingerID", StringComparison.OrdinalIgnoreCase) Then Return

        If String.Equals(SingerSortColumnName, SortColumnName, StringComparison.OrdinalIgnoreCase) Then
            SingerSortAscending = Not SingerSortAscending
        Else
            SingerSortColumnName = SortColumnName
            SingerSortAscending = True
        End If

        RefreshSingerList()

    End Sub

    Private Sub grdSongbook_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)

        If grdSongbook Is Nothing OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= grdSongbook.Columns.Count Then Return

        Dim SortColumnName = grdSongbook.Columns(e.ColumnIndex).Name
        '' The song grids use a hidden TrackID column for reliable row identity, so
        '' ignore clicks on that internal column and only allow visible fields to drive
        '' the UI-owned sort.
        If String.Equals(SortColumnName, "TrackID", StringComparison.OrdinalIgnoreCase) Then Return

        If String.Equals(SongbookSortColumnName, SortColumnName, StringComparison.OrdinalIgnoreCase) Then
            SongbookSortAscending = Not SongbookSortAscending
        Else
            SongbookSortColumnName = SortColumnName
            SongbookSortAscending = True
        End If

        ' The Songbook re-queries with the new order, which also clears its selection.
        RefreshSongbookList()

    End Sub

    Private Sub grdRepertoire_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)

        If grdRepertoire Is Nothing OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= grdRepertoire.Columns.Count Then Return

        Dim SortColumnName = grdRepertoire.Columns(e.ColumnIndex).Name
        If String.Equals(SortColumnName, "TrackID", StringComparison.OrdinalIgnoreCase) Then Return

        If String.Equals(RepertoireSortColumnName, SortColumnName, StringComparison.OrdinalIgnoreCase) Then
            RepertoireSortAscending = Not RepertoireSortAscending
        Else
            RepertoireSortColumnName = SortColumnName
            RepertoireSortAscending = True
        End If

        ' The repertoire is fetched again and sorted in memory; the rebind clears its selection.
        RefreshRepertoireList()

    End Sub

    Private Sub SortSingerRepertoireSingers(SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary))

        '' The search function returns singers in its own order, but the
        '' Add-a-Singer screen owns the final displayed order. Sort these rows in
        '' memory after SearchSingersForRepertoire() is called so the list matches
        '' the user's sort request.
        If SingerResults Is Nothing Then Return

        SingerResults.Sort(Function(LeftSinger As DatabaseHelper.SingerRepertoireSingerSummary, RightSinger As DatabaseHelper.SingerRepertoireSingerSummary) As Integer

                                '' FLOW CONTEXT
                                '' RefreshSingerList
                                ''   -> SortSingerRepertoireSingers
                                ''   -> applies the UI-owned singer sort after SearchSingersForRepertoire
                                ''      and before the singer grid DataSource is bound.
                                Dim CompareResult As Integer

                                Select Case SingerSortColumnName
                                    Case "RepertoireVersionCount"
                                        CompareResult = LeftSinger.RepertoireVersionCount.CompareTo(RightSinger.RepertoireVersionCount)
                                    Case "TotalPerformances"
                                        CompareResult = LeftSinger.TotalPerformances.CompareTo(RightSinger.TotalPerformances)
                                    Case Else
                                        CompareResult = CompareTextValues(LeftSinger.SingerNameForPresenter, RightSinger.SingerNameForPresenter)
                                End Select

                                ' Ties fall back to presenter name, then SingerID, so equal rows
                                ' keep a fixed order. Descending negates the final result, which
                                ' also reverses the tie-breakers.
                                If CompareResult = 0 Then CompareResult = CompareTextValues(LeftSinger.SingerNameForPresenter, RightSinger.SingerNameForPresenter)
                                If CompareResult = 0 Then CompareResult = LeftSinger.SingerID.CompareTo(RightSinger.SingerID)
                                If Not SingerSortAscending Then Return -CompareResult

                                Return CompareResult

                            End Function)

    End Sub

    Private Sub SortSingerRepertoireSongs(SongResults As List(Of DatabaseHelper.SingerRepertoireSongSummary))

        '' FLOW CONTEXT
        '' RefreshRepertoireList
        ''   -> SortSingerRepertoireSongs
        ''   -> applies the UI-owned singer repertoire sort before binding
        ''      grdRepertoire.DataSource.
        If SongResults Is Nothing Then Return

        SongResults.Sort(Function(LeftSong As DatabaseHelper.SingerRepertoireSongSummary, RightSong As DatabaseHelper.SingerRepertoireSongSummary) As Integer

                             Dim CompareResult As Integer
                             Select Case RepertoireSortColumnName
                                 Case "DiscCode"
                                     CompareResult = CompareTextValues(LeftSong.DiscCode, RightSong.DiscCode)
                                 Case "MediaTypeForPresenter"
                                     CompareResult = CompareTextValues(LeftSong.MediaTypeForPresenter, RightSong.MediaTypeForPresenter)
                                 Case "Title"
                                     CompareResult = CompareTextValues(LeftSong.Title, RightSong.Title)
                                 Case "TimesSung"
                                     CompareResult = LeftSong.TimesSung.CompareTo(RightSong.TimesSung)
                                 Case "Audio"
                                     CompareResult = CompareTextValues(LeftSong.Audio, RightSong.Audio)
                                 Case Else
                                     CompareResult = CompareTextValues(LeftSong.Artist, RightSong.Artist)
                             End Select

                             ' Ties fall back to title, artist and TrackID; descending negates the
                             ' whole result. Sorting by TimesSung, two songs each sung 3 times are
                             ' ordered by title.
                             If CompareResult = 0 Then CompareResult = CompareTextValues(LeftSong.Title, RightSong.Title)
                             If CompareResult = 0 Then CompareResult = CompareTextValues(LeftSong.Artist, RightSong.Artist)
                             If CompareResult = 0 Then CompareResult = LeftSong.TrackID.CompareTo(RightSong.TrackID)
                             If Not RepertoireSortAscending Then Return -CompareResult

                             Return CompareResult

                         End Function)

    End Sub

    ''' <summary>
    ''' Nothing counts as empty and both values are trimmed before a current-culture,
    ''' case-insensitive compare, so "abba" and " ABBA" compare equal.
    ''' </summary>
    Private Function CompareTextValues(LeftValue As String, RightValue As String) As Integer

        Return String.Compare((If(LeftValue, "")).Trim(), (If(RightValue, "")).Trim(), StringComparison.CurrentCultureIgnoreCase)

    End Function

    ''' <summary>
    ''' Clears every glyph, then marks only the named column; an empty or unknown name leaves all
    ''' headers plain.
    ''' </summary>
    Private Sub ApplySortGlyphToGrid(TargetGrid As DataGridView, SortColumnName As String, SortAscending As Boolean)

        If TargetGrid Is Nothing Then Return

        For Each ColumnItem As DataGridViewColumn In TargetGrid.Columns
            ColumnItem.HeaderCell.SortGlyphDirection = SortOrder.None
        Next

        If String.IsNullOrWhiteSpace(SortColumnName) OrElse Not TargetGrid.Columns.Contains(SortColumnName) Then Return

        TargetGrid.Columns(SortColumnName).HeaderCell.SortGlyphDirection = If(SortAscending, SortOrder.Ascending, SortOrder.Descending)

    End Sub

    ''' <summary>
    ''' Clears the selection and selects the first row with the ID, making its name cell current; an
    ''' ID not in the list leaves nothing selected.
    ''' </summary>
    Private Sub SelectSingerRowBySingerID(SingerID As Integer)

        '' FLOW CONTEXT
        '' RefreshSingerList
        ''   -> SelectSingerRowBySingerID
        ''   -> reselect a singer row after the singer grid is rebound.
        If grdSingers Is Nothing OrElse SingerID <= 0 Then Return

        grdSingers.ClearSelection()
        For Each Row As DataGridViewRow In grdSingers.Rows
            Dim RowSinger = TryCast(Row.DataBoundItem, DatabaseHelper.SingerRepertoireSingerSummary)
            If RowSinger IsNot Nothing AndAlso RowSinger.SingerID = SingerID Then
                Row.Selected = True
                If grdSingers.Columns.Contains("DisplayName") Then grdSingers.CurrentCell = Row.Cells("DisplayName")
                Return
            End If
        Next

    End Sub

#End Region

#Region "Dialog Messages"

    ''' <summary>
    ''' Heading and message are joined with a blank line into one body for the themed warning box.
    ''' </summary>
    Private Sub ShowSingerRepertoireWarning(DialogTitle As String, HeadingText As String, MessageText As String)

        '' FLOW CONTEXT
        '' Add a Singer validation/search/save paths
        ''   -> ShowSingerRepertoireWarning
        ''   -> centralises themed user/operator warning messages.
        frmKaraPlayerDialog.ShowWarning(Me, DialogTitle, HeadingText & Environment.NewLine & Environment.NewLine & MessageText, "OK")

    End Sub

    ''' <summary>
    ''' Same joining as the warning helper, shown with the error style.
    ''' </summary>
    Private Sub ShowSingerRepertoireError(DialogTitle As String, HeadingText As String, MessageText As String)

        '' FLOW CONTEXT
        '' Add a Singer load/save/error paths
        ''   -> ShowSingerRepertoireError
        ''   -> centralises themed visible error reporting.
        frmKaraPlayerDialog.ShowError(Me, DialogTitle, HeadingText & Environment.NewLine & Environment.NewLine & MessageText, "OK")

    End Sub

    ''' <summary>
    ''' Converts the confirmation's Boolean into DialogResult Yes or No, so callers compare against
    ''' Yes.
    ''' </summary>
    Private Function ShowSingerRepertoireYesNo(DialogTitle As String, HeadingText As String, MessageText As String, YesButtonText As String, NoButtonText As String) As DialogResult

        '' FLOW CONTEXT
        '' SaveQueueEntry
        ''   -> ShowSingerRepertoireYesNo
        ''   -> confirms new singer creation, queue additions, or saving queued
        ''      singer song settings before database changes execute.
        Return If(frmKaraPlayerDialog.ShowConfirmation(Me, DialogTitle, HeadingText & Environment.NewLine & Environment.NewLine & MessageText, YesButtonText, NoButtonText, KaraPlayerDialogIcon.Question), DialogResult.Yes, DialogResult.No)

    End Function

#End Region

#Region "Queue Save Workflow"

    ''' <summary>
    ''' This is an Async Sub, so callers do not wait for the save to finish.
    ''' SaveQueueEntryInProgress is the only thing that stops a second save from starting while the
    ''' first is still awaited. The Finally clears it on every exit, whether the save succeeds, fails
    ''' or is stopped by a check or prompt before the database work.
    ''' </summary>
    Private Async Sub SaveQueueEntry(ForceNewSinger As Boolean)

        '' HIGH-LEVEL FLOW CONTEXT
        '' Validate one save request from this dialog, ask for confirmation, then run
        '' the database changes on a background task while the dialog waits, so the
        '' UI does not freeze.

        '' FLOW CONTEXT
        '' cmdAddToQueue_Click / cmdAddNewSinger_Click / grdSongbook DoubleClick /
        '' grdRepertoire DoubleClick
        ''   -> SaveQueueEntry
        ''   -> singer queue audio edit: UpdateSingerQueueSongAudioSettings
        ''   -> existing singer-only placeholder: AddSongToExistingPlaceholder
        ''   -> edit mode: UpdateQueueEntryWithExistingSinger / UpdateQueueEntryWithNewSinger
        ''        (plus AddSongToSingerQueue when the singer is kept in the queue)
        ''   -> add mode: AddExistingSingerPlaceholderToQueue / AddExistingSingerToQueueWithResult /
        ''                AddNewSingerPlaceholderToQueue / AddNewSingerToQueueWithResult
        ''   -> DatabaseHelper.PromoteQueueEntryKeepSingerInQueueAndSeed when Keep
        ''      Singer in queue is newly enabled during edit
        ''   -> CollapseSingerQueueToSingleMainSong when Keep Singer is turned off
        ''      for a singer with several queued songs
        If SaveQueueEntryInProgress Then
            ' A second call while one is awaited is logged and dropped, for example a double-click
            ' on a grid row during the background work.
            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save ignored because another save is already in progress.")
            Exit Sub
        End If

        ' Set before any check, so even a prompt shown during validation blocks another save from
        ' starting.
        SaveQueueEntryInProgress = True

        ' The window state is read here, before the Try, so its Finally can restore it after any exit.
        Dim singerPane As Control = Nothing
        ' The title and control box are captured now so both the keep-open branch and the Finally
        ' can restore them.
        Dim OriginalWindowText As String = Text
        Dim OriginalControlBox As Boolean = ControlBox
        Dim suppressWaitSpellRestore As Boolean = False
        Try
            If ActiveShowID <= 0 Then
                SaveQueueEntryInProgress = False
                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save validation stopped: no active show.")
                ShowSingerRepertoireWarning("No Active Show", "No active show", "Start or resume a show before adding singers to the queue.")
                Exit Sub
            End If

            Dim selectedSinger = GetSelectedSinger()
            Dim TypedSingerName As String = GetTypedSingerName()
            Dim choice = GetSelectedSongChoice()

            Dim KeepSingerInQueue As Boolean = chkKeepSingerInQueue IsNot Nothing AndAlso chkKeepSingerInQueue.Checked
            Dim SelectedSingerQueueSong As DatabaseHelper.SingerQueueSongSummary = GetSelectedSingerQueueSong()
            ' The queued-song audio edit applies only in edit mode with Keep Singer ticked, the
            ' Singer Queue tab showing and a queued song selected; Create New Singer never takes
            ' this path.
            Dim ApplyingSingerQueueSongAudio As Boolean = IsEditMode AndAlso Not ForceNewSinger AndAlso KeepSingerInQueue AndAlso IsSingerQueueTabSelected() AndAlso SelectedSingerQueueSong IsNot Nothing
            ' Create New Singer ignores any selected row and uses the typed name.
            Dim UseSelectedSinger As Boolean = Not ForceNewSinger AndAlso selectedSinger IsNot Nothing

            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save command received. EditMode=" & IsEditMode.ToString() & "; ForceNewSinger=" & ForceNewSinger.ToString() & "; UseSelectedSinger=" & UseSelectedSinger.ToString() & "; SelectedSingerID=" & If(selectedSinger Is Nothing, "0", selectedSinger.SingerID.ToString()) & "; TypedSingerNameLength=" & TypedSingerName.Length.ToString() & "; SongTrackID=" & If(choice Is Nothing, "0", choice.TrackID.ToString()) & "; KeepSingerInQueue=" & KeepSingerInQueue.ToString() & "; ApplyingSingerQueueSongAudio=" & ApplyingSingerQueueSongAudio.ToString())

            '' no singer selected and no typed singer name
            If Not UseSelectedSinger AndAlso String.IsNullOrWhiteSpace(TypedSingerName) Then
                SaveQueueEntryInProgress = False
                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save validation stopped: no selected singer and no typed singer name.")
                ShowSingerRepertoireWarning("No Singer Selected", "No singer selected", "Select a singer, or type a new singer name.")
                Exit Sub
            End If

            '' a typed name without a selected singer must go through Create New Singer
            If Not ForceNewSinger AndAlso Not UseSelectedSinger Then
                SaveQueueEntryInProgress = False
                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save validation stopped: no matching selected singer and Create New Singer was not used. TypedSingerName=" & TypedSingerName)
                ShowSingerRepertoireWarning("No Matching Singer Selected", "No matching singer selected", "Select a matching singer from the list, or use Create New Singer.")
                Exit Sub
            End If

            '' The selected song requires at least one available location so the
            '' presenter is not handed a song that cannot be played.
            If choice IsNot Nothing Then
                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer checking available track locations. TrackID=" & choice.TrackID.ToString())
                ' This query runs on the UI thread before any prompt; a track with no locations
                ' stops the save with nothing written.
                Dim availableLocations = DatabaseHelper.GetAvailableTrackLocations(choice.TrackID)
                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer available track location check completed. TrackID=" & choice.TrackID.ToString() & "; LocationCount=" & availableLocations.Count.ToString())
                If availableLocations.Count = 0 Then
                    SaveQueueEntryInProgress = False
                    KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save validation stopped: selected track has no available locations. TrackID=" & choice.TrackID.ToString())
                    ShowSingerRepertoireWarning("Track Version Unavailable", "Track version unavailable", "The selected karaoke version is no longer available on the active library drive." & Environment.NewLine & Environment.NewLine & "Choose another version of the song.")
                    Exit Sub
                End If
            End If

            '' Turning Keep Singer off for a singer with several queued songs drops
            '' the rest of that singer's song queue after confirmation.
            Dim DropSingerQueueBackupsToSingleSong As Boolean = False
            Dim SingerQueueSongIDsToRemove As New List(Of Integer)
            ' The singer queue count is read only for an edit with Keep Singer now off.
            If IsEditMode AndAlso QueueEntryToEdit IsNot Nothing AndAlso Not KeepSingerInQueue AndAlso
               DatabaseHelper.GetSingerQueueSongCount(QueueEntryToEdit.QueueEntryID) > 1 Then
                If Not frmKaraPlayerDialog.ShowConfirmation(
                    Me,
                    "Singer Queue Will Be Dropped",
                    "This singer has multiple queued songs. Turning this off will keep only the current song and remove the rest of this singer's song queue." & Environment.NewLine & Environment.NewLine &
                    "Continue?",
                    "Continue",
                    "Cancel",
                    KaraPlayerDialogIcon.Warning) Then
                    SaveQueueEntryInProgress = False
                    Exit Sub
                End If
                DropSingerQueueBackupsToSingleSong = True
                ' The IDs returned for requests discarded by the collapse are read before it runs;
                ' they are raised as Removed after the save succeeds.
                SingerQueueSongIDsToRemove = DatabaseHelper.GetOnlineRequestRemoteIDsDiscardedBySingerQueueCollapse(QueueEntryToEdit.QueueEntryID)
            End If

            Dim PresenterSingerName As String = If(UseSelectedSinger, selectedSinger.SingerNameForPresenter, TypedSingerName)
            ' Key and tempo for the queue row itself; songs added to a singer queue use the
            ' choice's own values instead.
            Dim KeyChange As Integer = GetQueueEntrySaveKeyChange(choice, KeepSingerInQueue)
            Dim TempoChange As Integer = GetQueueEntrySaveTempoChange(choice, KeepSingerInQueue)

            '' An existing singer-only placeholder for this singer either receives the
            '' selected song or blocks adding a second placeholder.
            Dim ExistingPlaceholder As DatabaseHelper.QueueEntrySummary = FindExistingPlaceholderForSave(selectedSinger, TypedSingerName, UseSelectedSinger)
            If ExistingPlaceholder IsNot Nothing Then
                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer active placeholder found. QueueEntryID=" & ExistingPlaceholder.QueueEntryID.ToString() & "; PresenterSingerName=" & PresenterSingerName & "; SongTrackID=" & If(choice Is Nothing, "0", choice.TrackID.ToString()))
                If choice Is Nothing Then
                    SaveQueueEntryInProgress = False
                    ShowExistingPlaceholderWarning(PresenterSingerName, ExistingPlaceholder)
                    Exit Sub
                End If

                ' With a song, the presenter may put it onto the existing placeholder; Cancel
                ' stops the save.
                If Not ConfirmAddSongToExistingPlaceholder(PresenterSingerName, choice, ExistingPlaceholder) Then
                    SaveQueueEntryInProgress = False
                    KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer existing placeholder song assignment cancelled by presenter. QueueEntryID=" & ExistingPlaceholder.QueueEntryID.ToString())
                    Exit Sub
                End If
            End If

            '' FLOW CONTEXT
            '' SaveQueueEntry
            ''   -> confirmation text from GetConfirmationText or
            ''      GetSingerQueueSongAudioConfirmationText
            ''   -> database save functions are called only after a positive prompt.
            Dim Result As DialogResult = DialogResult.Yes
            ' When the placeholder prompt has already run, the general confirmation is skipped and
            ' Result stays Yes.
            If ExistingPlaceholder Is Nothing Then
                Dim ConfirmationText = If(ApplyingSingerQueueSongAudio, GetSingerQueueSongAudioConfirmationText(PresenterSingerName, SelectedSingerQueueSong), GetConfirmationText(PresenterSingerName, choice, KeepSingerInQueue))
                ' Create New Singer wording takes precedence over the edit and add wording.
                Dim ConfirmationTitle = If(ForceNewSinger, "Create New Singer", If(IsEditMode, "Save Queued Singer", "Add Singer to Queue"))
                Dim ConfirmationHeading = If(ForceNewSinger, "Create new singer", If(IsEditMode, "Save queued singer", "Add singer to queue"))
                Dim ConfirmationButton = If(ForceNewSinger, "Create Singer", If(IsEditMode, "Save", "Add to Queue"))
                Result = ShowSingerRepertoireYesNo(ConfirmationTitle, ConfirmationHeading, ConfirmationText, ConfirmationButton, "Cancel")
            End If
            If Result <> DialogResult.Yes Then
                SaveQueueEntryInProgress = False
                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save cancelled by presenter at confirmation dialog.")
                Exit Sub
            End If

            '' Notes typed for a new singer are saved with that singer.
            Dim SingerNotesToSave As String = singerNotes.NewSingerDraft()

            '' Disable the dialog while the background database work runs.
            Dim AddedSingerQueueSongResult As DatabaseHelper.SingerQueueSongAddResult = Nothing
            ' Controls(0) is the form's first child; disabling it and hiding the control box
            ' leaves the dialog's controls and title-bar close box unavailable during the save.
            If Controls.Count > 0 Then singerPane = Controls(0)
            If singerPane IsNot Nothing Then singerPane.Enabled = False
            ControlBox = False
            UseWaitCursor = True
            Text = If(IsEditMode, "Edit Queued Singer - Waiting for database update", "Add a Singer - Waiting for database update")

            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save starting. EditMode=" & IsEditMode.ToString() & "; ForceNewSinger=" & ForceNewSinger.ToString() & "; UseSelectedSinger=" & UseSelectedSinger.ToString() & "; SelectedSingerID=" & If(selectedSinger Is Nothing, "0", selectedSinger.SingerID.ToString()) & "; SongTrackID=" & If(choice Is Nothing, "0", choice.TrackID.ToString()) & "; KeepSingerInQueue=" & KeepSingerInQueue.ToString())

            ' The database work runs on a thread-pool task; after Await the method continues on
            ' the UI thread, so the controls below can be touched. An exception thrown in the task
            ' reaches the Catch.
            Await Task.Run(
                Sub()
                    ' Ticking Keep Singer during an edit promotes and seeds the row first, so the
                    ' steps below act on a singer queue.
                    If IsEditMode AndAlso QueueEntryToEdit IsNot Nothing AndAlso KeepSingerInQueue AndAlso Not QueueEntryToEdit.KeepSingerInQueue Then
                        DatabaseHelper.PromoteQueueEntryKeepSingerInQueueAndSeed(ActiveShowID, QueueEntryToEdit.QueueEntryID)
                    End If
                    ' The collapse follows the promotion and comes before any row update.
                    If DropSingerQueueBackupsToSingleSong Then
                        DatabaseHelper.CollapseSingerQueueToSingleMainSong(ActiveShowID, QueueEntryToEdit.QueueEntryID)
                    End If
                    ' Exactly one branch runs, in this priority: queued-song audio edit, existing
                    ' placeholder, edit, add.
                    If ApplyingSingerQueueSongAudio Then
                        KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step starting: UpdateSingerQueueSongAudioSettings. QueueEntryID=" & QueueEntryToEdit.QueueEntryID.ToString() & "; SingerQueueSongID=" & SelectedSingerQueueSong.SingerQueueSongID.ToString() & "; KeyChange=" & StartingAudioKeyChange.ToString() & "; TempoChange=" & StartingAudioTempoChange.ToString())
                        DatabaseHelper.UpdateSingerQueueSongAudioSettings(ActiveShowID, QueueEntryToEdit.QueueEntryID, SelectedSingerQueueSong.SingerQueueSongID, StartingAudioKeyChange, StartingAudioTempoChange)
                        KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step completed: UpdateSingerQueueSongAudioSettings. QueueEntryID=" & QueueEntryToEdit.QueueEntryID.ToString() & "; SingerQueueSongID=" & SelectedSingerQueueSong.SingerQueueSongID.ToString())
                    ElseIf ExistingPlaceholder IsNot Nothing Then
                        KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step starting: AddSongToExistingPlaceholder. QueueEntryID=" & ExistingPlaceholder.QueueEntryID.ToString() & "; TrackID=" & choice.TrackID.ToString())
                        AddedSingerQueueSongResult = AddSongToExistingPlaceholder(selectedSinger, TypedSingerName, UseSelectedSinger, choice, KeepSingerInQueue, ExistingPlaceholder)
                        KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step completed: AddSongToExistingPlaceholder. QueueEntryID=" & ExistingPlaceholder.QueueEntryID.ToString() & "; TrackID=" & choice.TrackID.ToString())
                    ElseIf IsEditMode Then
                        If UseSelectedSinger Then
                            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step starting: UpdateQueueEntryWithExistingSinger. QueueEntryID=" & QueueEntryToEdit.QueueEntryID.ToString())
                            ' The row update takes its track from GetQueueEntrySaveTrackID; with
                            ' Keep Singer on, a new choice is then added to the singer queue with
                            ' its own audio.
                            DatabaseHelper.UpdateQueueEntryWithExistingSinger(ActiveShowID, ActiveVenueID, QueueEntryToEdit.QueueEntryID, selectedSinger.SingerID, KeyChange, TempoChange, GetQueueEntrySaveTrackID(choice, KeepSingerInQueue), True, KeepSingerInQueue)
                            If KeepSingerInQueue AndAlso choice IsNot Nothing Then AddedSingerQueueSongResult = DatabaseHelper.AddSongToSingerQueue(ActiveShowID, QueueEntryToEdit.QueueEntryID, choice.TrackID, choice.KeyChange, choice.TempoChange)

                            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step completed: UpdateQueueEntryWithExistingSinger. QueueEntryID=" & QueueEntryToEdit.QueueEntryID.ToString())
                        Else
                            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step starting: UpdateQueueEntryWithNewSinger. QueueEntryID=" & QueueEntryToEdit.QueueEntryID.ToString() & "; NewSingerName=" & TypedSingerName)
                            DatabaseHelper.UpdateQueueEntryWithNewSinger(ActiveShowID, ActiveVenueID, QueueEntryToEdit.QueueEntryID, TypedSingerName, KeyChange, TempoChange, GetQueueEntrySaveTrackID(choice, KeepSingerInQueue), True, KeepSingerInQueue, SingerNotesToSave)
                            If KeepSingerInQueue AndAlso choice IsNot Nothing Then AddedSingerQueueSongResult = DatabaseHelper.AddSongToSingerQueue(ActiveShowID, QueueEntryToEdit.QueueEntryID, choice.TrackID, choice.KeyChange, choice.TempoChange)
                            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step completed: UpdateQueueEntryWithNewSinger. QueueEntryID=" & QueueEntryToEdit.QueueEntryID.ToString())
                        End If
                    Else
                        If UseSelectedSinger Then
                            If choice Is Nothing Then
                                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step starting: AddExistingSingerPlaceholderToQueue. SingerID=" & selectedSinger.SingerID.ToString())
                                DatabaseHelper.AddExistingSingerPlaceholderToQueue(ActiveShowID, ActiveVenueID, selectedSinger.SingerID, KeepSingerInQueue)
                                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step completed: AddExistingSingerPlaceholderToQueue. SingerID=" & selectedSinger.SingerID.ToString())
                            Else
                                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step starting: AddExistingSingerToQueue. SingerID=" & selectedSinger.SingerID.ToString() & "; TrackID=" & choice.TrackID.ToString())
                                ' The add result reports whether the song went into the singer
                                ' queue; only then is its result kept for the appended-song
                                ' message and the keep-open decision.
                                Dim AddResult = DatabaseHelper.AddExistingSingerToQueueWithResult(ActiveShowID, ActiveVenueID, choice.TrackID, selectedSinger.SingerID, choice.KeyChange, choice.TempoChange, KeepSingerInQueue)
                                If AddResult IsNot Nothing AndAlso AddResult.AddedToSingerQueue Then
                                    AddedSingerQueueSongResult = AddResult.SingerQueueSongAddResult
                                End If
                                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step completed: AddExistingSingerToQueue. SingerID=" & selectedSinger.SingerID.ToString() & "; TrackID=" & choice.TrackID.ToString())
                            End If
                        Else
                            If choice Is Nothing Then
                                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step starting: AddNewSingerPlaceholderToQueue. NewSingerName=" & TypedSingerName)
                                DatabaseHelper.AddNewSingerPlaceholderToQueue(ActiveShowID, ActiveVenueID, TypedSingerName, KeepSingerInQueue, SingerNotesToSave)
                                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step completed: AddNewSingerPlaceholderToQueue. NewSingerName=" & TypedSingerName)
                            Else
                                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step starting: AddNewSingerToQueue. NewSingerName=" & TypedSingerName & "; TrackID=" & choice.TrackID.ToString())
                                ' Same handling as the selected-singer add, for a singer created
                                ' from the typed name with the notes draft.
                                Dim AddResult = DatabaseHelper.AddNewSingerToQueueWithResult(ActiveShowID, ActiveVenueID, choice.TrackID, TypedSingerName, choice.KeyChange, choice.TempoChange, KeepSingerInQueue, False, SingerNotesToSave)
                                If AddResult IsNot Nothing AndAlso AddResult.AddedToSingerQueue Then
                                    AddedSingerQueueSongResult = AddResult.SingerQueueSongAddResult
                                End If
                                KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer database step completed: AddNewSingerToQueue. NewSingerName=" & TypedSingerName & "; TrackID=" & choice.TrackID.ToString())
                            End If
                        End If
                    End If
                End Sub)

            Dim RetainingCurrentQueueEntrySong As Boolean = IsRetainingCurrentQueueEntrySong(choice)
            ' The dialog stays open only after an edit that added a song to a kept singer's queue,
            ' or after a queued-song audio edit; every other successful save closes with OK.
            Dim KeepFormOpenAfterSingerQueueSongAdd As Boolean = IsEditMode AndAlso KeepSingerInQueue AndAlso choice IsNot Nothing AndAlso AddedSingerQueueSongResult IsNot Nothing
            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save completed. KeepFormOpenAfterSingerQueueSongAdd=" & KeepFormOpenAfterSingerQueueSongAdd.ToString())
            lblQueueActionStatus.Text = If(IsEditMode, "Saved: ", "Added: ") & PresenterSingerName & If(RetainingCurrentQueueEntrySong, " - " & QueueEntryToEdit.Song, If(choice Is Nothing, " as singer-only", " - " & choice.Title))
            ' The information box appears only when the database reports the song was appended to
            ' the end of the singer queue.
            If AddedSingerQueueSongResult IsNot Nothing AndAlso choice IsNot Nothing AndAlso AddedSingerQueueSongResult.AppendedToQueue Then
                frmKaraPlayerDialog.ShowInformation(Me, "Singer Queue", choice.Title & " has been added to the end of " & PresenterSingerName & "'s song queue.", "OK")
            End If
            ' From here the Finally no longer restores the window, because each remaining path
            ' either restores it itself or closes the form.
            suppressWaitSpellRestore = True
            For Each RemoteRequestID In SingerQueueSongIDsToRemove
                '' Online requests whose songs were dropped from the singer queue are
                '' reported as removed.
                RaiseEvent OnlineRequestStatusChangeRequested(RemoteRequestID, "Removed")
            Next
            ' The keep-open branch restores the window and clears the guard itself, then refreshes
            ' the singer queue view.
            If KeepFormOpenAfterSingerQueueSongAdd OrElse ApplyingSingerQueueSongAudio Then
                If singerPane IsNot Nothing Then singerPane.Enabled = True
                ControlBox = OriginalControlBox
                UseWaitCursor = False
                Text = OriginalWindowText
                SaveQueueEntryInProgress = False
                ClearGridSelection(grdSongbook)
                ClearGridSelection(grdRepertoire)
                ' The source grids are cleared first so the row just added is not left selected
                ' for another add. Reloading the singer queue selects its top row; after an audio
                ' edit, the edited queue song is selected again. Both ways the entry is now kept.
                QueueEntryToEdit.KeepSingerInQueue = True
                RefreshSingerQueueSongsList()
                If ApplyingSingerQueueSongAudio Then SelectSingerQueueSongByID(SelectedSingerQueueSong.SingerQueueSongID)
                UpdateSingerQueueTabState()
                ' Shows the Singer Queue tab so the presenter sees the added or edited song.
                If tabSongSource IsNot Nothing AndAlso tabSingerQueuePage IsNot Nothing AndAlso CanUseSingerQueueTab() Then tabSongSource.SelectedTab = tabSingerQueuePage
                If ApplyingSingerQueueSongAudio Then
                    lblQueueActionStatus.Text = "Updated audio for " & PresenterSingerName & "'s queued song: " & SelectedSingerQueueSong.Title
                Else
                    lblQueueActionStatus.Text = "Added to " & PresenterSingerName & "'s song queue: " & choice.Title
                End If
                UpdateAddToQueueButtonState()
                ' Tells the owner the main queue changed while the dialog stays open.
                RaiseEvent QueueChanged()
                Exit Sub
            End If

            ' Closing with OK lets the caller refresh; the Finally then skips restoring a disposed
            ' form.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' Any failure in the validation queries, prompts or background task is logged with its
            ' full text and shown; the window state is restored in the Finally.
            KaraPlayerDiagnosticsHelper.LogEvent("Add a Singer save failed: " & ex.ToString())
            ShowSingerRepertoireError("Singer Queue Error", "Singer queue error", "The singer could not be saved in the queue." & Environment.NewLine & Environment.NewLine & ex.Message)
        Finally
            SaveQueueEntryInProgress = False

            ' Restored only when the save did not reach the success paths and the form is still
            ' alive.
            If Not suppressWaitSpellRestore AndAlso Not IsDisposed AndAlso Not Disposing Then
                If singerPane IsNot Nothing Then singerPane.Enabled = True
                ControlBox = OriginalControlBox
                UseWaitCursor = False
                Text = OriginalWindowText
                UpdateAddToQueueButtonState()
            End If
        End Try

    End Sub

#End Region

End Class

Imports System.Windows.Forms
Imports KaraPlayer

''' <summary>
''' A show at a venue, with a small catalogue of MP3+CDG pairs in a library folder, as a Quick Scan
''' leaves it; the presenter loaded on that show; and answers for the dialogs it opens.
''' </summary>
Friend Module QueueTestKit

    ''' <summary>"Disc - Artist - Title", the names the Quick Scan reads.</summary>
    Friend ReadOnly Catalogue As String() = {"SF001 - ABBA - Dancing Queen", "SF002 - Queen - Bohemian Rhapsody", "SF003 - Adele - Hello", "SF004 - ABBA - Waterloo"}
    ''' <summary>
    ''' Venue of the show most recently made by NewShowWithCatalogue; shared by every test in the
    ''' process, so it is only valid after that call on the same test.
    ''' </summary>
    Friend VenueID As Integer

    ''' <summary>Returns the ShowID.</summary>
    Friend Function NewShowWithCatalogue() As Integer
        ' The literal 1 used for LibraryID and LibraryFolderID below depends on these being the
        ' first library and folder rows in the fresh database.
        FreshDatabase()
        Dim LibraryFolder = NewFolder("library")
        ' Each run gets a new random library key.
        Execute("INSERT INTO Libraries (LibraryKey) VALUES ($Key);", "$Key", Guid.NewGuid().ToString())
        ' Only the relative name "library" is stored here, matching the folder just made; the
        ' absolute path is saved as a setting once the files exist.
        Execute("INSERT INTO LibraryFolders (LibraryID, RelativeFolderPath) VALUES (1, $Path);", "$Path", "library")
        For Each Name In Catalogue
            ' Splitting on " - " gives disc, artist and title, e.g. "SF002 - Queen - Bohemian
            ' Rhapsody" becomes {"SF002", "Queen", "Bohemian Rhapsody"}; a part that itself held "
            ' - " would spill into a fourth element and be lost.
            Dim Parts = Name.Split(New String() {" - "}, StringSplitOptions.None)
            ' Each MP3 is four seconds long, the same length recorded as DurationSeconds below.
            MakeAudio(Path.Combine(LibraryFolder, Name & ".mp3"), 4)
            ' CD+G graphics come as 24-byte packets at 300 per second, so 24 * 300 * 4 = 28,800
            ' zero bytes is four seconds of empty graphics, matching the audio length.
            File.WriteAllBytes(Path.Combine(LibraryFolder, Name & ".cdg"), New Byte(24 * 300 * 4 - 1) {})
            ' The normalised columns are filled with the upper-case forms of the same values, e.g.
            ' "ABBA" for the artist and "DANCING QUEEN" for the title.
            Execute("INSERT INTO Tracks (DiscCode, Artist, Title, NormalisedDiscCode, NormalisedArtist, NormalisedTitle) VALUES ($Disc, $Artist, $Title, UPPER($Disc), UPPER($Artist), UPPER($Title));",
                    "$Disc", Parts(0), "$Artist", Parts(1), "$Title", Parts(2))
            ' The location's TrackID comes from last_insert_rowid(); the path columns hold bare
            ' file names relative to library folder 1.
            Execute("INSERT INTO TrackLocations (TrackID, LibraryFolderID, RelativeMp3Path, RelativeCdgPath, DurationSeconds) VALUES (last_insert_rowid(), 1, $Mp3, $Cdg, 4);",
                    "$Mp3", Name & ".mp3", "$Cdg", Name & ".cdg")
        Next
        ' The absolute folder is saved as a setting, while the database rows above keep only
        ' relative names.
        DatabaseHelper.SaveSettingValue("ActiveLibraryFolderPath", LibraryFolder)
        ' The venue ID is kept in the module so tests can pass it to the queue calls after this
        ' function returns.
        VenueID = DatabaseHelper.GetOrCreateVenue("Test Bar")
        Return DatabaseHelper.StartNewShow(VenueID)
    End Function

    ''' <summary>
    ''' Needs an ffmpeg executable on the PATH; the output format follows from the ".mp3" extension
    ''' of FilePath.
    ''' </summary>
    Private Sub MakeAudio(FilePath As String, Seconds As Integer)
        ' A lavfi sine source writes a 440 Hz tone for the given seconds; -y overwrites an
        ' existing file, and the path is quoted so folders with spaces still work.
        Using Encoder = Process.Start(New ProcessStartInfo("ffmpeg", "-loglevel error -y -f lavfi -i sine=frequency=440:duration=" & Seconds & " """ & FilePath & """") With {.UseShellExecute = False})
            ' Waiting for the encoder means the file is complete before its track rows are written
            ' and any test reads it.
            Encoder.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' NamesAndValues alternates parameter name and value; an odd count makes the last pair read
    ''' past the end and throw. Every call opens and closes its own connection and returns the first
    ''' column of the first row, or Nothing for a statement with no result.
    ''' </summary>
    Friend Function Execute(Sql As String, ParamArray NamesAndValues As Object()) As Object
        Using Connection = DatabaseHelper.GetConnection()
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = Sql
                ' Stepping by two walks the pairs, e.g. ("$Disc", "SF001", "$Artist", "ABBA") adds
                ' $Disc from indices 0 and 1, then $Artist from 2 and 3.
                For Index = 0 To NamesAndValues.Length - 1 Step 2
                    Command.Parameters.AddWithValue(CStr(NamesAndValues(Index)), NamesAndValues(Index + 1))
                Next
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Searches for the title, then keeps only an exact title match, so "Hello" cannot pick up a
    ''' longer title that merely contains it; First throws if no such track is in the first 250
    ''' results.
    ''' </summary>
    Friend Function TrackID(Title As String) As Integer
        Return DatabaseHelper.SearchAvailableTracksPage(Title, "Title", True, 250, 0).First(Function(t) t.Title = Title).TrackID
    End Function

    ''' <summary>The presenter after a resumed show, as the start-up dialog leaves it.</summary>
    Friend Function PresenterOnShow() As frmPresenter
        ' The show must already exist, because the presenter is handed the recoverable show
        ' summary read from the database at this point.
        Dim Presenter = LoadPresenter()
        CallPrivate(Presenter, "ApplyCurrentShow", DatabaseHelper.GetRecoverableShowSummary())
        Return Presenter
    End Function

    ''' <summary>Singer and song of each row of the live queue grid, "-" for the holding separator.</summary>
    Friend Function QueueGrid(Presenter As frmPresenter) As List(Of String)
        ' Reads what the grid is bound to, in display order, rather than the cell text.
        Dim Grid As DataGridView = GetPrivate(Presenter, "grdSingerQueue")
        Return Grid.Rows.Cast(Of DataGridViewRow)().Select(Function(Row)
                                                               ' Every row is expected to be bound to a
                                                               ' QueueEntrySummary, separator rows included.
                                                               Dim Entry As DatabaseHelper.QueueEntrySummary = Row.DataBoundItem
                                                               Return If(Entry.IsHoldingSeparator, "-", Entry.Singer & ":" & Entry.Song)
                                                           End Function).ToList()
    End Function

    ''' <summary>Active entries in queue order, as stored, "Singer:Title".</summary>
    Friend Function StoredQueue(ShowID As Integer) As List(Of String)
        ' Reads the database, not the grid, so it can be called after the UI thread has finished;
        ' rows that are not active queue entries, such as the separator and entries below it, are
        ' left out.
        Return DatabaseHelper.GetActiveQueueEntries(ShowID).Where(Function(e) e.IsActiveQueueEntry).Select(Function(e) e.Singer & ":" & e.Song).ToList()
    End Function

    Friend Function Stored(Column As String, QueueEntryID As Integer) As String
        ' The column name is joined into the SQL text, so it must be a literal column name. The
        ' value comes back as a string, e.g. an integer 3 becomes "3", which is why the tests
        ' compare against strings.
        Return CStr(Execute("SELECT " & Column & " FROM QueueEntries WHERE QueueEntryID = $ID;", "$ID", QueueEntryID))
    End Function

    Friend Function AllControls(Parent As Control) As IEnumerable(Of Control)
        ' Depth first: each control comes before its own children, and Parent itself is not
        ' included.
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Text must match the button's Text exactly. Only an enabled and visible button counts, both
    ''' for readiness and for the click, so a greyed-out button holds the step back instead of being
    ''' pressed.
    ''' </summary>
    Friend Function Press(ButtonText As String) As DialogStep
        Return New DialogStep With {
            .Ready = Function(Dialog) AllControls(Dialog).OfType(Of Button)().Any(Function(b) b.Text = ButtonText AndAlso b.Enabled AndAlso b.Visible),
            .Act = Sub(Dialog) AllControls(Dialog).OfType(Of Button)().First(Function(b) b.Text = ButtonText AndAlso b.Enabled AndAlso b.Visible).PerformClick()}
    End Function

    ''' <summary>Acts on a dialog of type T once it has been open for the given time and the condition holds.</summary>
    Friend Function OnDialog(Of T As Form)(Act As Action(Of T), Optional ReadyWhen As Func(Of T, Boolean) = Nothing, Optional AfterMilliseconds As Integer = 0) As DialogStep
        ' FirstSeen lives in this step's closure: Date.MaxValue means no matching dialog seen yet.
        ' It is set once and never reset, so the delay counts from the first poll that finds a T.
        Dim FirstSeen As Date = Date.MaxValue
        Return New DialogStep With {
            .Ready = Function(Dialog)
                         ' Another dialog type is never ready and does not start the delay clock.
                         If Not TypeOf Dialog Is T Then Return False
                         ' Ready is only polled while this step is at the head of the queue, so
                         ' the delay starts when both this step is next and a T is on top.
                         If FirstSeen = Date.MaxValue Then FirstSeen = Date.Now
                         ' With AfterMilliseconds 800 and the 100 ms ticker, the step becomes
                         ' ready about eight ticks after the dialog is first seen, and only then
                         ' if ReadyWhen also holds.
                         Return (Date.Now - FirstSeen).TotalMilliseconds >= AfterMilliseconds AndAlso (ReadyWhen Is Nothing OrElse ReadyWhen(DirectCast(Dialog, T)))
                     End Function,
            .Act = Sub(Dialog) Act(DirectCast(Dialog, T))}
    End Function

    Friend Function TypeSinger(Name As String) As DialogStep
        ' Typed as Form so one step serves both dialogs that have a singer search box; the
        ' ReadyWhen check stops it firing on any other modal form.
        Return OnDialog(Of Form)(Sub(Dialog) DirectCast(GetPrivate(Dialog, "txtSingerSearch"), TextBox).Text = Name,
                                 Function(Dialog) TypeOf Dialog Is frmAddSingerToQueue OrElse TypeOf Dialog Is frmSingerRepertoire)
    End Function

    Friend Sub SelectQueueRow(Presenter As frmPresenter, QueueEntryID As Integer)
        ' Goes through the presenter's own selection routine, so the following edit, remove or
        ' move calls act on this entry.
        CallPrivate(Presenter, "SelectQueueEntryByID", QueueEntryID)
    End Sub

    ''' <summary>
    ''' Mono's WindowsFormsSynchronizationContext posts every await continuation to one control
    ''' made on the first UI thread of the process. Each test runs on a thread of its own, so that
    ''' control is first replaced by one made on this thread.
    ''' </summary>
    Friend Sub RunOnUiThread(Work As Action)
        ' The work must run inside RunOnSta so the control below and every form the test opens
        ' belong to the same thread.
        RunOnSta(Sub()
                     Dim Target As New Control()
                     ' CreateControl gives the control its window on this thread, which it needs
                     ' before posted continuations can be marshalled to it.
                     Target.CreateControl()
                     ' Redirecting before Work runs means any await inside the test resumes on
                     ' this thread instead of on a control owned by an earlier test's thread.
                     PostAwaitsTo(Target)
                     Work()
                 End Sub)
    End Sub

    ''' <summary>Runs the message loop until the condition holds or ten seconds pass.</summary>
    Friend Function PumpMessagesUntil(Condition As Func(Of Boolean)) As Boolean
        ' The ten-second limit is measured from here, e.g. about 500 passes of 20 ms sleeps when
        ' each pump is quick.
        Dim Clock = Stopwatch.StartNew()
        ' The condition is checked before each pump, so a condition that already holds returns at
        ' once without running any messages.
        Do Until Condition() OrElse Clock.Elapsed.TotalSeconds > 10
            ' Pumping lets window timers tick and posted continuations run, e.g. the search
            ' debounce and the awaited search that fills the results grid.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        ' Evaluated once more so that a condition met on the last pass still returns True.
        Return Condition()
    End Function

End Module

''' <summary>
''' One answer to a modal dialog: Ready is polled with the top modal form, and Act is run on it once
''' Ready returns True.
''' </summary>
Friend Class DialogStep
    Public Ready As Func(Of Form, Boolean)
    Public Act As Action(Of Form)
End Class

''' <summary>
''' Answers the modal dialogs the program opens, in order, from a timer on the UI thread (timers
''' tick inside a modal loop). A dialog that no step answers within five seconds is closed and
''' kept in Unexpected, so a test cannot hang on it.
''' </summary>
Friend Class DialogAnswers
    Implements IDisposable

    ''' <summary>
    ''' Steps are tried strictly in the order given, and only the head step is ever asked whether it
    ''' is ready.
    ''' </summary>
    Private ReadOnly Steps As Queue(Of DialogStep)
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that made it, so DialogAnswers must be built on
    ''' the test's UI thread; 100 ms is the polling period for both readiness and the five-second
    ''' limit.
    ''' </summary>
    Private ReadOnly Ticker As New Timer With {.Interval = 100}
    ''' <summary>
    ''' Date.MaxValue means no wait is being timed; otherwise it holds when the current top dialog
    ''' was first found unanswerable.
    ''' </summary>
    Private WaitingSince As Date = Date.MaxValue
    ''' <summary>
    ''' Each entry reads "Title: label text | label text", so a failing assertion shows what the
    ''' stray dialog said.
    ''' </summary>
    Public ReadOnly Unexpected As New List(Of String)

    Public Sub New(ParamArray Answers As DialogStep())
        ' The queue holds the answers in the order the dialogs are expected to appear.
        Steps = New Queue(Of DialogStep)(Answers)
        AddHandler Ticker.Tick, AddressOf Answer
        ' Starting at once lets the first tick fire inside the modal loop of a dialog opened by
        ' the very next call.
        Ticker.Start()
    End Sub

    ''' <summary>
    ''' Becomes True when the last step is dequeued, which is when its action is posted, not when
    ''' the action has finished.
    ''' </summary>
    Public ReadOnly Property AllAnswered As Boolean
        Get
            ' A step counts as answered from the moment it is taken off the queue.
            Return Steps.Count = 0
        End Get
    End Property

    Private Sub Answer(sender As Object, e As EventArgs)
        ' OpenForms keeps the order in which forms were opened, so the last visible modal form is
        ' the innermost one, e.g. a message box over its parent dialog.
        Dim Dialog = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
        ' With no modal dialog up there is nothing to wait for, so any running wait is dropped.
        If Dialog Is Nothing Then
            WaitingSince = Date.MaxValue
            Return
        End If
        ' Short-circuiting on Count keeps Peek from throwing once every step has been used.
        If Steps.Count > 0 AndAlso Steps.Peek().Ready(Dialog) Then
            WaitingSince = Date.MaxValue
            ' Posted rather than run here: the action may open a nested dialog, and its loop must
            ' not run inside this tick, which would stop the timer from ticking.
            Dim NextStep = Steps.Dequeue()
            ' Dialog is captured, so the action runs on the form that was ready even if another
            ' form is on top by the time it runs.
            Dialog.BeginInvoke(Sub() NextStep.Act(Dialog))
        ElseIf WaitingSince = Date.MaxValue Then
            ' The first tick that cannot answer only starts the clock; the time is checked on
            ' later ticks.
            WaitingSince = Date.Now
        ElseIf (Date.Now - WaitingSince).TotalSeconds > 5 Then
            ' About five seconds after the wait began, the dialog is recorded before it is closed.
            Unexpected.Add(Dialog.Text & ": " & String.Join(" | ", AllControls(Dialog).OfType(Of Label)().Select(Function(l) l.Text)))
            ' The reset means the dialog beneath, if any, gets its own full five seconds.
            WaitingSince = Date.MaxValue
            ' Closing ends the dialog's modal loop, so the call under test can return and the test
            ' fails on Unexpected instead of hanging.
            Dialog.Close()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the timer ends all answering; steps still queued are simply dropped, and
        ' AllAnswered then stays False.
        Ticker.Dispose()
    End Sub

End Class

Public Class QueueJobTests

    <Fact>
    Public Sub C1_SearchWaitsForTypingToPauseThenListsPlayableMatches()
        ' Builds the show and catalogue before the UI thread starts, so the presenter opens on it.
        NewShowWithCatalogue()
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         Dim SearchBox As TextBox = GetPrivate(Presenter, "txtLiveSearch")
                         Dim Results As DataGridView = GetPrivate(Presenter, "grdLiveSearchResults")
                         Dim Debounce As Timer = GetPrivate(Presenter, "tmrLiveSongSearchDebounce")
                         ' Setting the text only starts the debounce timer; the search itself
                         ' waits for that timer to tick.
                         SearchBox.Text = "abba"
                         Assert.True(Debounce.Enabled)
                         ' No results yet, because the timer cannot tick until messages are
                         ' pumped.
                         Assert.Equal(0, Results.Rows.Count)
                         ' "abba" matches the artist of two catalogue songs, Dancing Queen and
                         ' Waterloo.
                         Assert.True(PumpMessagesUntil(Function() Results.Rows.Count = 2))
                         ' The titles are sorted before comparing, so the test does not depend on
                         ' the order the search returns them in.
                         Assert.Equal({"Dancing Queen", "Waterloo"}, Results.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.DataBoundItem, TrackSearchResult).Title).OrderBy(Function(t) t))
                         SearchBox.Text = "a"
                         ' The check runs straight after the text change, with no pump, so a
                         ' one-letter text must empty the results at once.
                         Assert.Equal(0, Results.Rows.Count)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub C1_SearchFindsAnAccentedSongTypedAsItIsShown()
        ' Only the accented song is in this fresh database, so Assert.Single cannot be met by any
        ' other track.
        FreshDatabase()
        AddLibrarySong("SF005", "Beyoncé", "Café")
        ' The query mixes an artist word and a title word in mixed case, both with accents as
        ' displayed, and must still find the single song.
        Assert.Single(DatabaseHelper.SearchAvailableTracks("beyoncé Café", 10))
        Assert.Single(DatabaseHelper.SearchAvailableTracksPage("café", "Title", True, 250, 0))
    End Sub

    <Fact>
    Public Sub C1_ShowAllSortsByTheClickedColumn()
        NewShowWithCatalogue()
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         Dim Results As DataGridView = GetPrivate(Presenter, "grdLiveSearchResults")
                         ' With no search text, Show All lists the whole catalogue, starting at
                         ' disc SF001.
                         CallPrivate(Presenter, "RunLiveSongShowAll")
                         Assert.Equal("SF001", DirectCast(Results.Rows(0).DataBoundItem, TrackSearchResult).DiscCode)
                         ' Row index -1 is the column header row, so this stands in for a left
                         ' click on the Title header.
                         CallPrivate(Presenter, "grdLiveSearchResults_ColumnHeaderMouseClick", Results, New DataGridViewCellMouseEventArgs(Results.Columns("Title").Index, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
                         ' After the click the four titles read in ascending alphabetical order
                         ' instead of disc order.
                         Assert.Equal({"Bohemian Rhapsody", "Dancing Queen", "Hello", "Waterloo"}, Results.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.DataBoundItem, TrackSearchResult).Title))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub C2_RightClickAndDoubleClickAddTheSongForASinger()
        Dim ShowID = NewShowWithCatalogue()
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         Dim SearchBox As TextBox = GetPrivate(Presenter, "txtLiveSearch")
                         Dim Results As DataGridView = GetPrivate(Presenter, "grdLiveSearchResults")
                         SearchBox.Text = "hello"
                         Assert.True(PumpMessagesUntil(Function() Results.Rows.Count = 1))
                         ' A right button press on column 1 of row 0 selects the single result for
                         ' the context menu.
                         CallPrivate(Presenter, "grdLiveSearchResults_CellMouseDown", Results, New DataGridViewCellMouseEventArgs(1, 0, 5, 5, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)))
                         Dim Menu As ContextMenuStrip = GetPrivate(Presenter, "LiveSearchMenu")
                         ' The first step types the singer's name, then "Create New Singer" and
                         ' "Create Singer" are pressed in turn on whichever dialog shows each
                         ' button.
                         Using Answers As New DialogAnswers(TypeSinger("Alice"), Press("Create New Singer"), Press("Create Singer"))
                             ' The checks right after the click rely on it returning only once the
                             ' modal dialogs it opens have been answered and closed.
                             Menu.Items(0).PerformClick()
                             Menu.Close()
                             Assert.Empty(Answers.Unexpected)
                         End Using
                         ' The search box is expected to be empty once the song has been added.
                         Assert.Equal("", SearchBox.Text)

                         SearchBox.Text = "waterloo"
                         Assert.True(PumpMessagesUntil(Function() Results.Rows.Count = 1))
                         Using Answers As New DialogAnswers(TypeSinger("Bob"), Press("Create New Singer"), Press("Create Singer"))
                             ' Column 1 of row 0 is double-clicked, the second way of adding a
                             ' song, with the same three answers.
                             CallPrivate(Presenter, "grdLiveSearchResults_CellDoubleClick", Results, New DataGridViewCellEventArgs(1, 0))
                             Assert.Empty(Answers.Unexpected)
                         End Using
                         ' Bob's entry follows Alice's in the grid, in the order the songs were
                         ' added.
                         Assert.Equal({"Alice:Hello", "Bob:Waterloo"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        ' Read after the UI thread ends, to show the same order was stored and not only displayed.
        Assert.Equal({"Alice:Hello", "Bob:Waterloo"}, StoredQueue(ShowID))
    End Sub

    <Fact>
    Public Sub C3_AddASingerDialogCreatesTheSingerWithASongbookSong()
        Dim ShowID = NewShowWithCatalogue()
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         Using Answers As New DialogAnswers(
                             TypeSinger("Carol"),
                             OnDialog(Of frmSingerRepertoire)(Sub(Dialog)
                                                                  ' Index 0 is the songbook tab, where the song is
                                                                  ' searched for.
                                                                  DirectCast(GetPrivate(Dialog, "tabSongSource"), TabControl).SelectedIndex = 0
                                                                  ' The songbook search runs on its own after the text
                                                                  ' changes, so selecting a row is left to the next
                                                                  ' step.
                                                                  DirectCast(GetPrivate(Dialog, "txtSongbookSearch"), TextBox).Text = "rhapsody"
                                                              End Sub),
                             OnDialog(Of frmSingerRepertoire)(Sub(Dialog) DirectCast(GetPrivate(Dialog, "grdSongbook"), DataGridView).Rows(0).Selected = True,
                                                              Function(Dialog) DirectCast(GetPrivate(Dialog, "grdSongbook"), DataGridView).Rows.Count = 1),
                             Press("Create New Singer"), Press("Create Singer"))
                             ' Calling the button's handler directly opens the add-singer dialog
                             ' with no song chosen, so the song comes from the songbook.
                             CallPrivate(Presenter, "cmdSingerRepertoire_Click", Presenter, EventArgs.Empty)
                             Assert.Empty(Answers.Unexpected)
                             ' AllAnswered shows that every dialog in the chain appeared, not just
                             ' that none went unanswered.
                             Assert.True(Answers.AllAnswered)
                         End Using
                         Assert.Equal({"Carol:Bohemian Rhapsody"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        Assert.Equal({"Carol:Bohemian Rhapsody"}, StoredQueue(ShowID))
    End Sub

    <Fact>
    Public Sub C3_ASaveStoppedByADatabaseErrorInItsChecksCanBeMadeAgain()
        Dim ShowID = NewShowWithCatalogue()
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         Using Answers As New DialogAnswers(
                             TypeSinger("Carol"),
                             OnDialog(Of frmSingerRepertoire)(Sub(Dialog)
                                                                  DirectCast(GetPrivate(Dialog, "tabSongSource"), TabControl).SelectedIndex = 0
                                                                  DirectCast(GetPrivate(Dialog, "txtSongbookSearch"), TextBox).Text = "rhapsody"
                                                              End Sub),
                             OnDialog(Of frmSingerRepertoire)(Sub(Dialog)
                                                                  ' The song is selected before the table is taken
                                                                  ' away, so the error comes from the save's checks
                                                                  ' and not from the songbook search.
                                                                  DirectCast(GetPrivate(Dialog, "grdSongbook"), DataGridView).Rows(0).Selected = True
                                                                  ' The track location check that runs before the save fails while the table is away.
                                                                  Execute("ALTER TABLE TrackLocations RENAME TO TrackLocationsAway;")
                                                                  ' Act is called directly here, not posted, so the
                                                                  ' click runs with the table renamed; the error
                                                                  ' dialog it opens is answered by the following "OK"
                                                                  ' step inside this call, before the rename back.
                                                                  Press("Create New Singer").Act(Dialog)
                                                                  ' Restoring the table before the next "Create New
                                                                  ' Singer" press lets the second save succeed with
                                                                  ' the same selection.
                                                                  Execute("ALTER TABLE TrackLocationsAway RENAME TO TrackLocations;")
                                                              End Sub,
                                                              Function(Dialog) DirectCast(GetPrivate(Dialog, "grdSongbook"), DataGridView).Rows.Count = 1),
                             Press("OK"), Press("Create New Singer"), Press("Create Singer"))
                             ' The step order is songbook search, select and failed save, "OK" on
                             ' the error, then the save made again.
                             CallPrivate(Presenter, "cmdSingerRepertoire_Click", Presenter, EventArgs.Empty)
                             Assert.Empty(Answers.Unexpected)
                             Assert.True(Answers.AllAnswered)
                         End Using
                         ' One entry in the grid shows the failed attempt left nothing behind.
                         Assert.Equal({"Carol:Bohemian Rhapsody"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        Assert.Equal({"Carol:Bohemian Rhapsody"}, StoredQueue(ShowID))
    End Sub

    <Fact>
    Public Sub C4_ReorderingASingersOwnSongsChangesTheSongInTheLiveQueue()
        Dim ShowID = NewShowWithCatalogue()
        ' Alice starts with Hello as her queued song, with key and tempo 0.
        Dim Alice = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Alice", 0, 0, True)
        ' Waterloo goes into Alice's own song list, not into the live queue as a new row.
        DatabaseHelper.AddSongToSingerQueue(ShowID, Alice, TrackID("Waterloo"), 0, 0)
        ' The ID of Waterloo's row in Alice's list is what the move below takes.
        Dim Waterloo = DatabaseHelper.GetSingerQueueSongs(Alice).Single(Function(s) s.Title = "Waterloo").SingerQueueSongID
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         ' Only Hello shows: Alice's second song waits in her list.
                         Assert.Equal({"Alice:Hello"}, QueueGrid(Presenter))
                         SelectQueueRow(Presenter, Alice)
                         Using Answers As New DialogAnswers(
                             OnDialog(Of frmSingerRepertoire)(Sub(Dialog)
                                                                  ' The singer queue tab is chosen first, so the move
                                                                  ' acts on Alice's own list.
                                                                  DirectCast(GetPrivate(Dialog, "tabSongSource"), TabControl).SelectedTab = GetPrivate(Dialog, "tabSingerQueuePage")
                                                                  ' An offset of -1 moves Waterloo up one place, above
                                                                  ' Hello.
                                                                  CallPrivate(Dialog, "MoveSingerQueueSongByOffset", Waterloo, -1)
                                                              End Sub),
                             Press("Close"))
                             CallPrivate(Presenter, "EditSelectedQueueEntry")
                             Assert.Empty(Answers.Unexpected)
                         End Using
                         ' The live row now shows Waterloo, the song at the top of Alice's list.
                         Assert.Equal({"Alice:Waterloo"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        ' The stored list order is Waterloo, then Hello.
        Assert.Equal({"Waterloo", "Hello"}, DatabaseHelper.GetSingerQueueSongs(Alice).Select(Function(s) s.Title))
    End Sub

    <Fact>
    Public Sub C5_EditingAnEntryKeepsItsKeyUntilChanged()
        Dim ShowID = NewShowWithCatalogue()
        ' Bob starts with a key change of 2 and a tempo change of 5.
        Dim Bob = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), "Bob", 2, 5)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         SelectQueueRow(Presenter, Bob)
                         ' The key is raised only after the songbook search delay has passed.
                         Using Answers As New DialogAnswers(OnDialog(Of frmSingerRepertoire)(Sub(Dialog) DirectCast(GetPrivate(Dialog, "cmdStartingAudioKeyUp"), Button).PerformClick(), AfterMilliseconds:=800),
                                                            Press("Apply Changes"), Press("Save"))
                             CallPrivate(Presenter, "EditSelectedQueueEntry")
                             Assert.Empty(Answers.Unexpected)
                         End Using
                         Assert.Equal({"Bob:Waterloo"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        ' One key step raised the stored key from 2 to 3.
        Assert.Equal("3", Stored("KeyChange", Bob))
        ' The tempo was not touched, so it stays at 5.
        Assert.Equal("5", Stored("TempoChange", Bob))
    End Sub

    <Fact>
    Public Sub C5_AnEditKeepsTheQueuedSingerOfTwoWithTheSameNameAndClearSongLeavesNoSong()
        Dim ShowID = NewShowWithCatalogue()
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Sam")
        ' The second Sam's singer ID is kept so the edit can be checked against it.
        Dim SecondSam = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), "Sam")
        Dim SecondSamID = Stored("SingerID", SecondSam)
        Dim Bob = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), "Bob", 2, 5)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         ' Each pair is a queue entry and the button pressed in its edit dialog:
                         ' key up for the second Sam, clear song for Bob.
                         For Each Edit In {(SecondSam, "cmdStartingAudioKeyUp"), (Bob, "cmdClearSongSelection")}
                             SelectQueueRow(Presenter, Edit.Item1)
                             Using Answers As New DialogAnswers(OnDialog(Of frmSingerRepertoire)(Sub(Dialog) DirectCast(GetPrivate(Dialog, Edit.Item2), Button).PerformClick(), AfterMilliseconds:=800),
                                                                Press("Apply Changes"), Press("Save"))
                                 CallPrivate(Presenter, "EditSelectedQueueEntry")
                                 Assert.Empty(Answers.Unexpected)
                             End Using
                         Next
                     End Using
                 End Sub)
        ' The edit kept the second Sam's own singer and did not move the entry to the first Sam of
        ' the same name.
        Assert.Equal(SecondSamID, Stored("SingerID", SecondSam))
        ' A key of 0 raised once is stored as 1.
        Assert.Equal("1", Stored("KeyChange", SecondSam))
        ' Clearing Bob's song leaves the entry as a singer without a song.
        Assert.Equal("1", Stored("IsSingerPlaceholder", Bob))
    End Sub

    <Fact>
    Public Sub C4_AddingASongKeepsTheKeyJustGivenToTheSingersFirstSong()
        Dim ShowID = NewShowWithCatalogue()
        ' Alice starts with Hello at key 0, and the singer queue tab shows her own list.
        Dim Alice = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Alice", 0, 0, True)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         SelectQueueRow(Presenter, Alice)
                         Using Answers As New DialogAnswers(
                             OnDialog(Of frmSingerRepertoire)(Sub(Dialog)
                                                                  DirectCast(GetPrivate(Dialog, "tabSongSource"), TabControl).SelectedTab = GetPrivate(Dialog, "tabSingerQueuePage")
                                                                  ' After the 800 ms wait, one key step takes Hello's
                                                                  ' key from 0 to 1.
                                                                  DirectCast(GetPrivate(Dialog, "cmdStartingAudioKeyUp"), Button).PerformClick()
                                                              End Sub, AfterMilliseconds:=800),
                             Press("Apply Changes"), Press("Save"),
                             OnDialog(Of frmSingerRepertoire)(Sub(Dialog)
                                                                  DirectCast(GetPrivate(Dialog, "tabSongSource"), TabControl).SelectedIndex = 0
                                                                  DirectCast(GetPrivate(Dialog, "txtSongbookSearch"), TextBox).Text = "waterloo"
                                                              End Sub),
                             OnDialog(Of frmSingerRepertoire)(Sub(Dialog) DirectCast(GetPrivate(Dialog, "grdSongbook"), DataGridView).Rows(0).Selected = True,
                                                              Function(Dialog) DirectCast(GetPrivate(Dialog, "grdSongbook"), DataGridView).Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.DataBoundItem, TrackSearchResult).Title).SequenceEqual({"Waterloo"})),
                             Press("Apply Changes"), Press("Save"), Press("OK"), Press("Close"))
                             CallPrivate(Presenter, "EditSelectedQueueEntry")
                             Assert.Empty(Answers.Unexpected)
                             Assert.True(Answers.AllAnswered)
                         End Using
                     End Using
                 End Sub)
        ' Hello keeps the key of 1 just given, and the added Waterloo starts at key 0.
        Assert.Equal({"Hello:1", "Waterloo:0"}, DatabaseHelper.GetSingerQueueSongs(Alice).Select(Function(s) s.Title & ":" & s.KeyChange))
    End Sub

    ''' <summary>
    ''' Makes a fresh show and returns the queue entry IDs of Alice, Bob and Carol in the order they
    ''' were added; ShowID is passed back through ByRef.
    ''' </summary>
    Private Shared Function ThreeSingers(ByRef ShowID As Integer) As Integer()
        ShowID = NewShowWithCatalogue()
        Return {DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Alice"),
                DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), "Bob"),
                DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Dancing Queen"), "Carol")}
    End Function

    <Fact>
    Public Sub C1_LiveGridRowsAreTallEnoughForTheirText()
        Dim ShowID As Integer
        ThreeSingers(ShowID)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         ' Show All fills the results grid, so both grids have a first row to
                         ' measure.
                         CallPrivate(Presenter, "RunLiveSongShowAll")
                         For Each GridName In {"grdLiveSearchResults", "grdSingerQueue"}
                             Dim Grid As DataGridView = GetPrivate(Presenter, GridName)
                             ' Mono draws a cell's text only where a whole line fits in the row less 4 pixels.
                             Assert.True(Grid.Rows(0).Height - 4 >= TextRenderer.MeasureText("Ag", Grid.DefaultCellStyle.Font).Height, GridName & ": " & Grid.Rows(0).Height)
                         Next
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub C6_RemovingASingerClosesTheGapInTheQueue()
        Dim ShowID As Integer
        Dim IDs = ThreeSingers(ShowID)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         SelectQueueRow(Presenter, IDs(0))
                         ' The only answer confirms the removal.
                         Using Answers As New DialogAnswers(Press("Remove Singer"))
                             CallPrivate(Presenter, "RemoveSelectedQueueEntry")
                         End Using
                         ' Alice's row has gone and the other two close up.
                         Assert.Equal({"Bob:Waterloo", "Carol:Dancing Queen"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        ' The removed entry remains stored, with its status set to Removed.
        Assert.Equal("Removed", Stored("Status", IDs(0)))
        ' The two remaining entries take positions 1 and 2 instead of 2 and 3.
        Assert.Equal({"1", "2"}, {Stored("QueuePosition", IDs(1)), Stored("QueuePosition", IDs(2))})
    End Sub

    <Fact>
    Public Sub C7_MoveDragAndMakeNextReorderTheQueue()
        Dim ShowID As Integer
        Dim IDs = ThreeSingers(ShowID)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         SelectQueueRow(Presenter, IDs(0))
                         ' An offset of 1 moves Alice down one place, below Bob.
                         CallPrivate(Presenter, "MoveSelectedQueueEntry", 1)
                         Assert.Equal({"Bob:Waterloo", "Alice:Hello", "Carol:Dancing Queen"}, QueueGrid(Presenter))
                         ' Before this call the order is Bob, Alice, Carol; asking to drag Bob to
                         ' 2 leaves him at zero-based index 2, the last row.
                         CallPrivate(Presenter, "ExecuteActiveQueueReorderMutation", "drag active queue entry", IDs(1), 2, "", "")
                         Assert.Equal({"Alice:Hello", "Carol:Dancing Queen", "Bob:Waterloo"}, QueueGrid(Presenter))
                         ' Carol moves to the top while Alice and Bob keep their order below her.
                         CallPrivate(Presenter, "MakeQueueEntryNextSinger", IDs(2))
                         Assert.Equal({"Carol:Dancing Queen", "Alice:Hello", "Bob:Waterloo"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        Assert.Equal({"Carol:Dancing Queen", "Alice:Hello", "Bob:Waterloo"}, StoredQueue(ShowID))
        ' The stored positions run 1, 2, 3 in the new order: Carol, Alice, Bob.
        Assert.Equal({"1", "2", "3"}, {Stored("QueuePosition", IDs(2)), Stored("QueuePosition", IDs(0)), Stored("QueuePosition", IDs(1))})
    End Sub

    <Fact>
    Public Sub C8_FairRotationPutsANewSingerBeforeARepeatSinger()
        Dim ShowID As Integer
        ' The singer ID of Alice's first entry, so the next two songs belong to the same singer.
        Dim AliceSinger = CInt(Stored("SingerID", ThreeSingers(ShowID)(0)))
        DatabaseHelper.AddExistingSingerToQueue(ShowID, VenueID, TrackID("Bohemian Rhapsody"), AliceSinger)
        DatabaseHelper.AddExistingSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), AliceSinger)
        ' Before the rotation the order is Alice, Bob, Carol, Alice, Alice, Dave.
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Dave")
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         ' The rotation is confirmed, then the result message is acknowledged.
                         Using Answers As New DialogAnswers(Press("Apply Fair Rotation"), Press("OK"))
                             CallPrivate(Presenter, "ApplyFairRotationToQueue")
                             Assert.True(Answers.AllAnswered)
                         End Using
                         ' Dave, who has no turn yet, moves ahead of Alice's second and third
                         ' songs.
                         Assert.Equal({"Alice:Hello", "Bob:Waterloo", "Carol:Dancing Queen", "Dave:Hello", "Alice:Bohemian Rhapsody", "Alice:Waterloo"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        Assert.Equal({"Alice:Hello", "Bob:Waterloo", "Carol:Dancing Queen", "Dave:Hello", "Alice:Bohemian Rhapsody", "Alice:Waterloo"}, StoredQueue(ShowID))
    End Sub

    <Fact>
    Public Sub C9_MissedAndReserveSingersWaitBelowTheQueueUntilMovedBack()
        Dim ShowID As Integer
        Dim IDs = ThreeSingers(ShowID)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         ' Alice is marked missed and Bob reserve; both go below the separator and
                         ' Carol stays above it.
                         CallPrivate(Presenter, "MarkQueueEntryAsMissed", IDs(0))
                         CallPrivate(Presenter, "MarkQueueEntryAsReserve", IDs(1))
                         Assert.Equal({"Carol:Dancing Queen", "-", "Alice:Hello", "Bob:Waterloo"}, QueueGrid(Presenter))
                         ' Alice moves back to the end of the active queue, above the separator;
                         ' Bob stays below it.
                         CallPrivate(Presenter, "MoveQueueEntryToEndOfQueue", IDs(0))
                         Assert.Equal({"Carol:Dancing Queen", "Alice:Hello", "-", "Bob:Waterloo"}, QueueGrid(Presenter))
                     End Using
                 End Sub)
        ' The moved-back missed entry is stored as Waiting, while Bob is still Reserve.
        Assert.Equal({"Waiting", "Reserve"}, {Stored("Status", IDs(0)), Stored("Status", IDs(1))})
        ' Only the entries above the separator are active.
        Assert.Equal({"Carol:Dancing Queen", "Alice:Hello"}, StoredQueue(ShowID))
    End Sub

    <Fact>
    Public Sub C10_CallNowAgainAndBackToQueuedForTheTopSinger()
        Dim ShowID As Integer
        Dim IDs = ThreeSingers(ShowID)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         ' Alice, at the top of the queue, is called.
                         CallPrivate(Presenter, "CallQueueEntryNowFromPresenter", IDs(0))
                         Assert.Equal("Called", Stored("CallStatus", IDs(0)))
                         ' Calling again leaves the status at Called.
                         CallPrivate(Presenter, "CallQueueEntryAgainFromPresenter", IDs(0))
                         Assert.Equal("Called", Stored("CallStatus", IDs(0)))
                         ' Going back to queued stores Suppressed, not Waiting.
                         CallPrivate(Presenter, "ChangeQueueEntryBackToQueuedFromPresenter", IDs(0))
                         Assert.Equal("Suppressed", Stored("CallStatus", IDs(0)))
                         ' Only the first active singer can be called.
                         Using Answers As New DialogAnswers(Press("OK"))
                             CallPrivate(Presenter, "CallQueueEntryNowFromPresenter", IDs(1))
                             Assert.True(Answers.AllAnswered)
                         End Using
                     End Using
                 End Sub)
        ' The refused call left Bob waiting.
        Assert.Equal("Waiting", Stored("CallStatus", IDs(1)))
    End Sub

    <Fact>
    Public Sub C11_TheNextSingerIsCalledPartWayThroughTheCurrentSong()
        Dim ShowID As Integer
        Dim IDs = ThreeSingers(ShowID)
        ' In Auto mode the next singer is called once the current song has played the given
        ' percentage.
        DatabaseHelper.SaveCallNextSingerMode("Auto")
        ' With the four-second catalogue tracks, 25 per cent is about one second of playback, well
        ' inside the pump's ten-second limit.
        DatabaseHelper.SaveCallNextSingerTriggerPercentage(25)
        RunOnUiThread(Sub()
                     Using Presenter = PresenterOnShow()
                         SelectQueueRow(Presenter, IDs(0))
                         CallPrivate(Presenter, "StartSelectedQueuedPerformance")
                         ' Starting plays Alice's song and stores her entry as Playing.
                         Assert.Equal("Playing", Stored("Status", IDs(0)))
                         ' Bob is not called at once; the call waits for playback to reach the
                         ' trigger.
                         Assert.Equal("Waiting", Stored("CallStatus", IDs(1)))
                         ' Pumping lets playback progress until Bob's stored call status becomes
                         ' Called.
                         Assert.True(PumpMessagesUntil(Function() Stored("CallStatus", IDs(1)) = "Called"))
                         ' Audio is released before the presenter is disposed.
                         CallPrivate(Presenter, "DisposeAudio")
                     End Using
                 End Sub)
        ' Only the next singer is called: Carol stays Waiting.
        Assert.Equal("Waiting", Stored("CallStatus", IDs(2)))
    End Sub

End Class

Public Class QueueRuleTests

    <Fact>
    Public Sub FairRotationSplitsARunOfOneSingersSongs()
        Dim ShowID = NewShowWithCatalogue()
        Dim Alice = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Alice")
        Dim AliceSinger = CInt(Stored("SingerID", Alice))
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), "Bob")
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Carol")
        ' Alice's next two songs are added as separate entries for her existing singer.
        DatabaseHelper.AddExistingSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), AliceSinger)
        DatabaseHelper.AddExistingSingerToQueue(ShowID, VenueID, TrackID("Dancing Queen"), AliceSinger)
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Dave")
        ' Before rotation the order is Alice, Bob, Carol, Alice, Alice, Dave, Erin.
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), "Erin")

        ' Applied straight to the database, with no presenter or dialogs.
        Dim Result = DatabaseHelper.ApplyFairRotationToActiveQueue(ShowID, 3)

        Assert.True(Result.Success)
        ' Dave moves ahead of Alice's repeats, and Erin splits Alice's run of two songs.
        Assert.Equal({"Alice:Hello", "Bob:Waterloo", "Carol:Hello", "Dave:Hello", "Alice:Waterloo", "Erin:Waterloo", "Alice:Dancing Queen"}, StoredQueue(ShowID))
    End Sub

    <Fact>
    Public Sub ACalledSingerMovedOffTheTopIsNoLongerCalled()
        Dim ShowID = NewShowWithCatalogue()
        Dim Alice = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Hello"), "Alice")
        Dim Bob = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID("Waterloo"), "Bob")
        RunOnUiThread(Sub()
                          Using Presenter = PresenterOnShow()
                              ' Alice, at the top, is called.
                              CallPrivate(Presenter, "CallQueueEntryNowFromPresenter", Alice)
                              Assert.Equal("Called", Stored("CallStatus", Alice))
                              ' Making Bob next moves Alice off the top.
                              CallPrivate(Presenter, "MakeQueueEntryNextSinger", Bob)
                          End Using
                      End Sub)
        ' Alice's call has been withdrawn back to Waiting.
        Assert.Equal("Waiting", Stored("CallStatus", Alice))
        ' Bob becomes first but is not called by the move.
        Assert.Equal("Waiting", Stored("CallStatus", Bob))
    End Sub

    <Fact>
    Public Sub AnotherSongForAQueuedSingerMakesNoSecondSingerOrRow()
        Dim ShowID = NewShowWithCatalogue()
        RunOnUiThread(Sub()
                          Using Presenter = PresenterOnShow()
                              Dim SearchBox As TextBox = GetPrivate(Presenter, "txtLiveSearch")
                              Dim Results As DataGridView = GetPrivate(Presenter, "grdLiveSearchResults")
                              ' Both songs are added for the same name, one search at a time.
                              For Each Title In {"hello", "waterloo"}
                                  SearchBox.Text = Title
                                  ' Each title matches exactly one catalogue song.
                                  Assert.True(PumpMessagesUntil(Function() Results.Rows.Count = 1))
                                  ' The second time the name is known and the existing singer is offered.
                                  Using Answers As New DialogAnswers(TypeSinger("Alice"), Press("Create New Singer"), Press(If(Title = "hello", "Create Singer", "Use Current Singer Name")))
                                      CallPrivate(Presenter, "AddSelectedSearchTrackToQueue")
                                      Assert.Empty(Answers.Unexpected)
                                  End Using
                              Next
                          End Using
                      End Sub)
        ' Both adds used one singer row.
        Assert.Equal(1L, CLng(QueryScalar("SELECT COUNT(*) FROM Singers")))
        ' Without the kept flag, the second song became a second live queue row for Alice.
        Assert.Equal({"Alice:Hello", "Alice:Waterloo"}, StoredQueue(ShowID))

        ' A singer kept in the queue gets the song in their own list, and a singer-only entry is
        ' not added twice.
        Dim Kept = DatabaseHelper.AddNewSingerToQueueWithResult(ShowID, VenueID, TrackID("Hello"), "Bob", 0, 0, True)
        Dim BobSinger = CInt(Stored("SingerID", Kept.QueueEntryID))
        Dim Again = DatabaseHelper.AddExistingSingerToQueueWithResult(ShowID, VenueID, TrackID("Waterloo"), BobSinger)
        ' The second song went into Bob's own list and not into a new queue row.
        Assert.True(Again.AddedToSingerQueue)
        ' The same queue entry is returned for both songs.
        Assert.Equal(Kept.QueueEntryID, Again.QueueEntryID)
        Dim Placeholder = DatabaseHelper.AddNewSingerPlaceholderToQueue(ShowID, VenueID, "Carol")
        ' Adding Carol's placeholder again returns the entry already queued.
        Assert.Equal(Placeholder, DatabaseHelper.AddExistingSingerPlaceholderToQueue(ShowID, VenueID, CInt(Stored("SingerID", Placeholder))))
        ' Four active entries: Alice twice, Bob once and Carol once.
        Assert.Equal(4, DatabaseHelper.CountActiveQueueEntries(ShowID))
    End Sub

    <Fact>
    Public Sub ABlankSingerNameIsRefused()
        Dim ShowID = NewShowWithCatalogue()
        ' Starts True so that the assertion fails if the step that reads the button never runs.
        Dim CreateEnabled As Boolean = True
        RunOnUiThread(Sub()
                          Using Presenter = PresenterOnShow()
                              Dim SearchBox As TextBox = GetPrivate(Presenter, "txtLiveSearch")
                              Dim Results As DataGridView = GetPrivate(Presenter, "grdLiveSearchResults")
                              SearchBox.Text = "hello"
                              Assert.True(PumpMessagesUntil(Function() Results.Rows.Count = 1))
                              ' The name is only spaces, which the dialog must treat as blank.
                              Using Answers As New DialogAnswers(TypeSinger("   "),
                                                                 OnDialog(Of frmAddSingerToQueue)(Sub(Dialog) CreateEnabled = DirectCast(GetPrivate(Dialog, "cmdAddNewSinger"), Button).Enabled),
                                                                 Press("Cancel"))
                                  CallPrivate(Presenter, "AddSelectedSearchTrackToQueue")
                                  Assert.True(Answers.AllAnswered)
                              End Using
                          End Using
                      End Sub)
        ' The create button was disabled for the blank name.
        Assert.False(CreateEnabled)
        ' The database call refuses a blank name on its own, not only through the dialog.
        Assert.Throws(Of ArgumentException)(Sub() DatabaseHelper.AddNewSingerToQueueWithResult(ShowID, VenueID, TrackID("Hello"), "  "))
        ' Neither path stored a queue entry.
        Assert.Equal(0L, CLng(QueryScalar("SELECT COUNT(*) FROM QueueEntries")))
    End Sub

End Class

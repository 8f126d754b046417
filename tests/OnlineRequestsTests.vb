Imports System.Windows.Forms
Imports KaraPlayer
Imports KaraPlayerOnlineStandIn

''' <summary>
''' Helpers for the online request and songbook tests: a show at a venue whose online requests are
''' active, requests stored as the fetch stores them, and a driver that answers the program's
''' modal windows from a timer on the UI thread while the program waits in ShowDialog.
''' </summary>
Friend Module OnlineTestKit

    ''' <summary>
    ''' Every request built by PhoneRequest and stored by StoreRequests carries this code, and
    ''' SeedOnlineShow saves it as The Crown's online code, so stored requests and the venue agree
    ''' on which venue they belong to.
    ''' </summary>
    Friend Const SeededVenueCode As String = "CROWN42"

    ''' <summary>
    ''' Runs one statement on its own connection, which is opened and disposed here. Values are
    ''' bound by position as $p0, $p1 and so on, so two values fill $p0 and $p1, and the SQL must
    ''' use those names. With no values, the statement runs unparameterised.
    ''' </summary>
    Friend Sub SqlExecute(Sql As String, ParamArray Values As Object())
        Using Connection = DatabaseHelper.GetConnection()
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = Sql
                For Index = 0 To Values.Length - 1
                    ' The parameter name is built from the index, so the order of Values must
                    ' match the $p numbers used in the SQL.
                    Command.Parameters.AddWithValue("$p" & Index.ToString(), Values(Index))
                Next
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Adds an active library song with one available location.</summary>
    Friend Sub AddLibrarySong(Disc As String, Artist As String, Title As String)
        ' INSERT OR IGNORE lets AddLibrarySong be called once per song: the library and folder
        ' rows are written on the first call and skipped on later ones.
        SqlExecute("INSERT OR IGNORE INTO Libraries(LibraryKey, LibraryName) VALUES ('tests', 'Tests');")
        ' The folder is tied to LibraryID 1, and TrackLocations below points at folder 1. Both
        ' rely on these being the first rows in the database that FreshDatabase leaves.
        SqlExecute("INSERT OR IGNORE INTO LibraryFolders(LibraryID, RelativeFolderPath) VALUES (1, '');")
        ' The normalised columns are the upper-cased inputs, so "Queen" is stored as "QUEEN", in
        ' the same form the Singers row below is written by hand.
        SqlExecute("INSERT INTO Tracks(DiscCode, Artist, Title, NormalisedDiscCode, NormalisedArtist, NormalisedTitle) VALUES ($p0, $p1, $p2, UPPER($p0), UPPER($p1), UPPER($p2));", Disc, Artist, Title)
        ' The media paths are taken from the disc code, so "SF001" gets SF001.mp3 and SF001.cdg.
        SqlExecute("INSERT INTO TrackLocations(TrackID, LibraryFolderID, RelativeMp3Path, RelativeCdgPath) VALUES (last_insert_rowid(), 1, $p0, $p1);", Disc & ".mp3", Disc & ".cdg")
    End Sub

    ''' <summary>
    ''' A fresh database with a running show at "The Crown", whose online requests are active under
    ''' SeededVenueCode, three songs and one singer known at the venue. Returns the venue ID.
    ''' </summary>
    Friend Function SeedOnlineShow() As Integer
        ' FreshDatabase runs before anything is written, and FreshIdentity follows, so each test
        ' starts from an empty database and a new identity.
        FreshDatabase()
        FreshIdentity()
        Dim VenueID As Integer = DatabaseHelper.GetOrCreateVenue("The Crown")
        ' The show is started before the code and status are saved, and those saves take the venue
        ' ID returned above.
        DatabaseHelper.StartNewShow(VenueID)
        DatabaseHelper.SaveVenueOnlineRequestCode(VenueID, SeededVenueCode)
        DatabaseHelper.SaveVenueOnlineRequestStatus(VenueID, "Active online")
        ' The three titles differ, so QueueOnlineRequest's single-result title search finds
        ' exactly one track for each of them.
        AddLibrarySong("SF001", "Queen", "Bohemian Rhapsody")
        AddLibrarySong("SF002", "ABBA", "Dancing Queen")
        AddLibrarySong("SF003", "Oasis", "Wonderwall")
        ' The singer row is written directly, with its normalised name upper-cased by hand. The
        ' SingerVenues row links that singer to the venue with a usage count of 2, which lets the
        ' match dialog offer an existing singer for "Alice Smith".
        SqlExecute("INSERT INTO Singers(DisplayName, NormalisedDisplayName) VALUES ('Alice Smith', 'ALICE SMITH');")
        SqlExecute("INSERT INTO SingerVenues(SingerID, VenueID, TimesUsed) VALUES (last_insert_rowid(), $p0, 2);", VenueID)
        Return VenueID
    End Function

    ''' <summary>
    ''' Builds a request as if it had come from a phone. RemoteID is the key that SelectRequest and
    ''' the assertions look up later, and Token identifies the requester.
    ''' </summary>
    Friend Function PhoneRequest(RemoteID As Integer, Singer As String, Artist As String, Title As String, Token As String) As DatabaseHelper.OnlineRequestSummary
        Return New DatabaseHelper.OnlineRequestSummary With {.RemoteRequestID = RemoteID, .VenueCode = SeededVenueCode, .SingerName = Singer, .Artist = Artist, .Title = Title, .RequesterToken = Token}
    End Function

    ''' <summary>Stores requests for the running show as a fetch does.</summary>
    Friend Sub StoreRequests(ParamArray Requests As DatabaseHelper.OnlineRequestSummary())
        ' Takes the show and venue IDs from the recoverable show, so SeedOnlineShow must have
        ' started one first.
        Dim Show = DatabaseHelper.GetRecoverableShowSummary()
        DatabaseHelper.SaveFetchedOnlineRequests(Show.ShowID, Show.VenueID, SeededVenueCode, Requests.ToList())
    End Sub

    ''' <summary>
    ''' Creates the main window and resumes the running show in it, as start-up does. Mono's
    ''' WinForms context posts every await's continuation through one control made on the first UI
    ''' thread of the process, an earlier test's thread; it is pointed at this test's window.
    ''' </summary>
    Friend Function LoadOnlineShow() As frmPresenter
        ' The await redirection comes before ApplyCurrentShow, so any continuation that resuming
        ' the show starts is posted to this window.
        Dim Presenter As frmPresenter = LoadPresenter()
        PostAwaitsTo(Presenter)
        CallPrivate(Presenter, "ApplyCurrentShow", DatabaseHelper.GetRecoverableShowSummary())
        Return Presenter
    End Function

    Friend Sub SelectRequest(Presenter As frmPresenter, RemoteID As Integer)
        ' The grid is read by name through GetPrivate, so renaming the control in the program
        ' breaks every test that uses SelectRequest.
        Dim Grid = DirectCast(GetPrivate(Presenter, "grdOnlineRequests"), DataGridView)
        ' Clearing first leaves only the requested row selected, whatever the grid selected when
        ' it loaded.
        Grid.ClearSelection()
        For Each Row As DataGridViewRow In Grid.Rows
            ' Each row is assumed to be bound to an OnlineRequestSummary; a row bound to anything
            ' else makes DirectCast throw. An ID that matches no row leaves nothing selected.
            If DirectCast(Row.DataBoundItem, DatabaseHelper.OnlineRequestSummary).RemoteRequestID = RemoteID Then Row.Selected = True
        Next
    End Sub

    Friend Function FindNamed(Of T As Control)(Parent As Control, Name As String) As T
        ' Searches the whole control tree. It returns Nothing when no control has the name or when
        ' none of the matches is of type T.
        Return Parent.Controls.Find(Name, True).OfType(Of T)().FirstOrDefault()
    End Function

    Friend Function ControlsWithin(Parent As Control) As IEnumerable(Of Control)
        ' A depth-first walk that yields each control and then all of its descendants, so a button
        ' inside a panel inside a form is found too.
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(ControlsWithin(c)))
    End Function

    Friend Function FindButtonByText(Parent As Control, Text As String) As Button
        ' Matches the button text exactly, including any ampersand, and returns the first match in
        ' tree order, or Nothing.
        Return ControlsWithin(Parent).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = Text)
    End Function

    ''' <summary>
    ''' A step that clicks a button in the window with the given title, once it is enabled. The
    ''' click is posted, so a window it opens does not stop the driver's timer.
    ''' </summary>
    Friend Function ClickOn(Title As String, ButtonText As String) As Func(Of Form, Boolean)
        Return Function(Window)
                   ' Returning False leaves the step at the head of the driver's queue, so it is
                   ' tried again on the next tick against whatever window is then on top.
                   If Window.Text <> Title Then Return False
                   Dim Target = FindButtonByText(Window, ButtonText)
                   ' A button that is missing or still disabled is waited for rather than treated
                   ' as a failure. Dialogs that fill in before enabling their buttons are answered
                   ' once they are ready.
                   If Target Is Nothing OrElse Not Target.Enabled Then Return False
                   ' The driver dequeues a step only after it returns True. If the click ran here
                   ' and opened another modal window, this step would still be at the head of the
                   ' queue while that window's loop ran.
                   Window.BeginInvoke(New Action(AddressOf Target.PerformClick))
                   Return True
               End Function
    End Function

    ''' <summary>Clicks a row of a grid as a user would, so the grid's click handlers run.</summary>
    Friend Sub ClickGridRow(Grid As DataGridView, RowIndex As Integer)
        ' Raises the cell-click path for column 0 of the row, so the grid's CellClick handlers run
        ' as they do for a mouse click.
        CallPrivate(Grid, "OnCellClick", New DataGridViewCellEventArgs(0, RowIndex))
    End Sub

    ''' <summary>
    ''' Answers the modal windows the program opens next, one step at a time: each step gets the
    ''' topmost open window and returns True once it has acted. A window no step answers within
    ''' five seconds is closed and listed in Unanswered, so a failing test ends. The titles of every
    ''' window seen are collected in Seen.
    ''' </summary>
    Friend Class ModalDriver
        Implements IDisposable

        ''' <summary>
        ''' Steps are answered strictly in order: only the head step is offered each window, so a
        ''' later step never runs before an earlier one has acted.
        ''' </summary>
        Private ReadOnly Steps As New Queue(Of Func(Of Form, Boolean))
        ''' <summary>
        ''' A WinForms timer ticks on the UI thread, and it keeps ticking inside a ShowDialog loop,
        ''' which lets it answer windows while the program is blocked in one. 50 ms per tick.
        ''' </summary>
        Private ReadOnly Ticker As New Timer With {.Interval = 50}
        ''' <summary>
        ''' Counts the ticks since a step last acted. 100 ticks of 50 ms give the five-second limit.
        ''' </summary>
        Private Waited As Integer
        Friend ReadOnly Seen As New List(Of String)
        Friend ReadOnly Unanswered As New List(Of String)
        ''' <summary>
        ''' The most recently constructed driver, so PumpFor can list the windows it saw when it
        ''' times out.
        ''' </summary>
        Friend Shared Latest As ModalDriver

        Friend Sub New(ParamArray Answers As Func(Of Form, Boolean)())
            ' Latest is set before the timer starts, so a timeout in any later PumpFor call
            ' reports this driver's windows.
            Latest = Me
            For Each Answer In Answers
                Steps.Enqueue(Answer)
            Next
            AddHandler Ticker.Tick, AddressOf Tick
            Ticker.Start()
        End Sub

        Private Sub Tick(sender As Object, e As EventArgs)
            ' OpenForms lists forms in the order they were opened, so the last visible modal one
            ' is the most recently shown dialog. Non-modal windows, the main window among them,
            ' are ignored.
            Dim Window = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
            ' With no modal window open, the tick neither advances nor counts toward the time
            ' limit, so waiting for the program to open a window is not limited.
            If Window Is Nothing Then Return
            ' A title is recorded only when it differs from the previous entry. One window seen
            ' over many ticks appears once, while two separate windows with the same title, one
            ' after another, also appear only once.
            If Seen.Count = 0 OrElse Seen(Seen.Count - 1) <> Window.Text Then Seen.Add(Window.Text)
            ' Only the head step is asked. A step that returns False for this window, for example
            ' because its title differs, leaves the queue unchanged.
            If Steps.Count > 0 AndAlso Steps.Peek()(Window) Then
                Steps.Dequeue()
                Waited = 0
                Return
            End If
            Waited += 1
            ' Until 100 ticks pass without an answer, the driver keeps waiting. After that the
            ' count resets, so a further stuck window gets its own five seconds.
            If Waited < 100 Then Return
            Waited = 0
            ' The window's title is recorded before it is closed, so AssertDone can report which
            ' window went unanswered.
            Unanswered.Add(Window.Text)
            ' Closing is posted rather than done here, so the window's ShowDialog returns from its
            ' own message loop and the code that opened it runs on with a cancelled result.
            Window.BeginInvoke(New Action(AddressOf Window.Close))
        End Sub

        ''' <summary>
        ''' Every step taken. Checked from PumpFor, it holds only once the last window answered
        ''' has closed and the code that opened it has run on.
        ''' </summary>
        Friend Function Finished() As Boolean
            ' Only the step queue is checked. A test that must also see no unanswered windows uses
            ' AssertDone.
            Return Steps.Count = 0
        End Function

        ''' <summary>Every step taken and no window left unanswered; the message lists what was seen.</summary>
        Friend Sub AssertDone()
            ' Fails if a step was never used or if any window had to be closed. The message joins
            ' the seen and unanswered titles with slashes to show where the run diverged.
            Assert.True(Steps.Count = 0 AndAlso Unanswered.Count = 0, "Seen: " & String.Join(" / ", Seen) & "; unanswered: " & String.Join(" / ", Unanswered))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the timer here means a driver from one test does not keep answering windows
            ' after its Using block ends.
            Ticker.Dispose()
        End Sub
    End Class

    ''' <summary>Runs the UI thread's messages until the condition holds, as the program's loop would.</summary>
    Friend Sub PumpFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 20)
        ' The deadline is in UTC, so a clock change during the wait does not stretch or cut it.
        Dim Deadline = DateTime.UtcNow.AddSeconds(Seconds)
        ' The condition is checked before any pumping, so one that already holds returns at once
        ' without processing messages.
        While Not Condition()
            ' The message names the windows the latest driver saw, which shows what the program
            ' was stuck on. With no driver yet, Latest is Nothing.
            If DateTime.UtcNow > Deadline Then Throw New TimeoutException("The program did not finish in time. Windows: " & String.Join(" / ", ModalDriver.Latest?.Seen))
            Application.DoEvents()
            ' A short sleep between pumps keeps the loop from spinning while timers and posted
            ' continuations come due.
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Chooses the first singer and first track rows of the open match dialog.</summary>
    Friend Function ChooseMatches(Optional ChooseSinger As Boolean = True, Optional KeyUps As Integer = 0) As Func(Of Form, Boolean)
        Return Function(Window)
                   ' The step waits until the match dialog is on top; any other window leaves it
                   ' queued.
                   If Window.Text <> "Add Online Request to Queue" Then Return False
                   Dim Tracks = FindNamed(Of DataGridView)(Window, "grdOnlineRequestTrackMatches")
                   Dim Singers = FindNamed(Of DataGridView)(Window, "grdOnlineRequestSingerMatches")
                   ' The step waits until the dialog has filled the grids: a track row, and a
                   ' singer row when one is to be chosen. When ChooseSinger is False, an empty
                   ' singer list is accepted.
                   If Tracks.Rows.Count = 0 OrElse (ChooseSinger AndAlso Singers.Rows.Count = 0) Then Return False
                   ClickGridRow(Tracks, 0)
                   If ChooseSinger Then ClickGridRow(Singers, 0)
                   For Index = 1 To KeyUps
                       ' Each click raises the key by one step. KeyUps:=2 gives the queue entry a
                       ' KeyChange of 2, which the first match test asserts.
                       FindButtonByText(Window, "+1").PerformClick()
                   Next
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' Awaits one of the program's async methods, running this thread's messages meanwhile. Its
    ''' continuations, and those of work it leaves running, come back through the WinForms context
    ''' to this window (see LoadOnlineShow).
    ''' </summary>
    Friend Function AwaitProgram(Of T)(Presenter As frmPresenter, Name As String, ParamArray Arguments As Object()) As T
        ' The context is installed on this thread before the method is called, so awaits inside it
        ' capture it and post their continuations back here instead of to the thread pool.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' The named method must return a Task; anything else fails the DirectCast.
        Dim Pending = DirectCast(CallPrivate(Presenter, Name, Arguments), Task)
        ' The loop pumps messages until the task finishes, so continuations posted to this thread
        ' can run. Blocking on the task without pumping would stop them from running.
        PumpFor(Function() Pending.IsCompleted)
        ' GetResult rethrows the method's own exception instead of wrapping it in an
        ' AggregateException, so a failure inside the program surfaces as itself.
        Pending.GetAwaiter().GetResult()
        ' The result is read by reflection because the call's return type is only known to be
        ' Task.
        Dim Result = Pending.GetType().GetProperty("Result")
        ' A task type without a Result property gives Nothing, so callers that only need
        ' completion pass Object as T.
        Return If(Result Is Nothing, Nothing, DirectCast(Result.GetValue(Pending), T))
    End Function

    ''' <summary>
    ''' Behind the gate: a paid account on the stand-in, this computer activated for it through the
    ''' account dialog's own method, and the show's venue registered, until the window is disposed.
    ''' Returns the venue's online code.
    ''' </summary>
    Friend Function GoPaid(Presenter As frmPresenter, Optional ByRef Email As String = Nothing) As String
        ' Later tests start on an unactivated computer again.
        AddHandler Presenter.Disposed, Sub() FreshIdentity()
        Dim Code As String = Nothing
        ' NewAccount returns the email and hands back the matching code through Code. These two
        ' values then fill the dialog's boxes.
        Email = NewAccount(True, Code)
        ' The activation method takes text boxes rather than strings, so throwaway boxes carry the
        ' email and code. They are disposed when the call returns.
        Using EmailBox As New TextBox() With {.Text = Email}, CodeBox As New TextBox() With {.Text = Code}
            ' The test stops here unless activation reports success, so every later step runs with
            ' the computer activated.
            Assert.True(AwaitProgram(Of Boolean)(Presenter, "TryActivateCommercialOnlineV4Coordinator", TrustStandIn(Presenter), EmailBox, CodeBox, False))
        End Using
        ' Turning online requests on from the Settings tab saves the service address shown there.
        DatabaseHelper.SaveOnlineRequestsApiBaseUrl(DirectCast(GetPrivate(Presenter, "txtSettingsOnlineRequestsApiBaseUrl"), TextBox).Text)
        ' The venue context is set up after the address is saved, so it uses that address. The
        ' venue's online code it returns becomes GoPaid's result.
        Return AwaitProgram(Of String)(Presenter, "EnsureCommercialOnlineV4VenueContextForCurrentVenueAsync", Nothing, Threading.CancellationToken.None)
    End Function

    ''' <summary>Public requests open at the service and in the program, as after Open Requests.</summary>
    Friend Function OpenForPhones(Presenter As frmPresenter, Code As String) As StandInVenue
        ' The venue is looked up by the code GoPaid returned, so GoPaid must run first.
        Dim Venue = Server.Service.FindVenue(Code)
        ' The flag is set at the service and in the program. Either one alone would leave the two
        ' sides disagreeing about whether phones may send requests.
        Venue.Settings("PublicRequestsOpen") = 1
        CallPrivate(Presenter, "SetCurrentVenuePublicRequestsOpen", True)
        Return Venue
    End Function

    Friend Function StoredRequests(Optional Condition As String = "1 = 1") As Long
        ' The condition is appended to the SQL as written. The default "1 = 1" counts every stored
        ' request, while a condition such as "RequesterToken = 'tok-dave'" narrows the count.
        Return CLng(QueryScalar("SELECT COUNT(*) FROM OnlineRequests WHERE " & Condition))
    End Function

    Friend Function WaitingStatuses() As Long
        ' Counts every waiting status update for all venues, so zero means the outbox is fully
        ' delivered.
        Return CLng(QueryScalar("SELECT COUNT(*) FROM OnlineRequestStatusOutbox"))
    End Function

    Friend Function GridRows(Presenter As frmPresenter, GridName As String) As Integer
        ' Counts rows as the grid shows them, which can differ from the database count when the
        ' program filters rows out, for example those of blocked requesters.
        Return DirectCast(GetPrivate(Presenter, GridName), DataGridView).Rows.Count
    End Function

    ''' <summary>Queues a stored request for a new singer through the match dialog's kernel.</summary>
    Friend Function QueueOnlineRequest(Presenter As frmPresenter, RemoteID As Integer) As DatabaseHelper.QueueEntrySummary
        Dim Show = DatabaseHelper.GetRecoverableShowSummary()
        ' Single throws unless exactly one new local request has this remote ID, so the request
        ' must have been fetched and not yet queued or ignored.
        Dim Request = DatabaseHelper.GetNewLocalOnlineRequests(Show.ShowID, Show.VenueID).Single(Function(r) r.RemoteRequestID = RemoteID)
        ' Takes the top single title match. This works because the seeded titles are all
        ' different.
        Dim Track = DatabaseHelper.SearchAvailableTracks(Request.Title, 1).Single()
        ' Calls the dialog's queueing step directly with the request's own singer name, so no
        ' dialog opens and no driver step is needed.
        CallPrivate(Presenter, "QueueMatchedOnlineRequestInKernel", Presenter, Request, Track, Request.SingerName, Nothing, 0, 0, False, True, "")
        ' The newly queued entry is taken as the last active entry of the show.
        Return DatabaseHelper.GetActiveQueueEntries(Show.ShowID).Last()
    End Function

    ''' <summary>A step that writes a message in the singer message window and sends it.</summary>
    Friend Function ComposeMessage(Message As String) As Func(Of Form, Boolean)
        Return Function(Window)
                   If Window.Text <> "Message singer" Then Return False
                   ControlsWithin(Window).OfType(Of TextBox)().First(Function(t) t.MaxLength = 300).Text = Message
                   Return ClickOn("Message singer", "Send message")(Window)
               End Function
    End Function

End Module

Public Class OnlineRequestMatchTests

    <Fact>
    Public Sub RequestIsQueuedForAnExistingSingerThroughTheMatchDialog()
        ' The venue ID is kept for the outbox lookup at the end, which is made per venue.
        Dim VenueID = SeedOnlineShow()
        StoreRequests(PhoneRequest(101, "Alice Smith", "Queen", "Bohemian Rhapsody", "tok-alice"))
        RunOnSta(Sub()
                     ' The three steps answer the match dialog, press its Add to Queue button, and
                     ' then confirm in the window titled "Add to Queue", in that order.
                     Using Presenter = LoadOnlineShow(),
                           Driver As New ModalDriver(ChooseMatches(KeyUps:=2),
                                                     ClickOn("Add Online Request to Queue", "Add to Queue"),
                                                     ClickOn("Add to Queue", "Confirm"))
                         SelectRequest(Presenter, 101)
                         ' The handler is called directly, and the program blocks in its dialogs
                         ' while the driver's timer answers them. By the time the call returns,
                         ' every window has closed.
                         CallPrivate(Presenter, "cmdOnlineRequestsAddToQueue_Click", Presenter, EventArgs.Empty)
                         ' AssertDone is checked inside the Using block, before the driver is
                         ' disposed.
                         Driver.AssertDone()
                     End Using
                 End Sub)

        Dim Entry = DatabaseHelper.GetActiveQueueEntries(DatabaseHelper.GetRecoverableShowSummary().ShowID).Single()
        Assert.Equal("Alice Smith", Entry.Singer)
        Assert.Equal("Bohemian Rhapsody", Entry.Song)
        Assert.Equal(2, Entry.KeyChange)
        ' One singer row, the seeded one, shows that the request was linked to the existing singer
        ' rather than creating a new one.
        Assert.Equal(1L, CLng(QueryScalar("SELECT COUNT(*) FROM Singers")))
        Assert.Equal("Queued", QueryScalar("SELECT LocalStatus FROM OnlineRequests WHERE RemoteRequestID = 101"))
        ' Not paid: the phone's status waits in the outbox, untried.
        Dim Waiting = DatabaseHelper.GetPendingOnlineRequestStatusUpdates(VenueID).Single()
        Assert.Equal("Queued", Waiting.RequestStatus)
        ' No paid account is set up in this test, so the update is queued without ever being
        ' tried. An attempt count of 0 shows that.
        Assert.Equal(0L, CLng(QueryScalar("SELECT AttemptCount FROM OnlineRequestStatusOutbox")))
    End Sub

    <Fact>
    Public Sub RequestIsQueuedForANewSingerWithNotesThroughTheMatchDialog()
        ' The seeded singer is Alice, so "Bob Jones" has no existing match and the dialog must
        ' create a singer.
        SeedOnlineShow()
        StoreRequests(PhoneRequest(102, "Bob Jones", "ABBA", "Dancing Queen", "tok-bob"))
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(),
                           Driver As New ModalDriver(ChooseMatches(ChooseSinger:=False),
                                                     Function(Window)
                                                         ' This step acts on whatever window is on top when
                                                         ' it runs, which is still the match dialog, and
                                                         ' fills the box found by this name. The text typed
                                                         ' there is what ends up in the new singer's Notes.
                                                         FindNamed(Of TextBox)(Window, "lblOnlineRequestSingerStatus").Text = "First time here"
                                                         Return True
                                                     End Function,
                                                     ClickOn("Add Online Request to Queue", "Create New Singer"),
                                                     ClickOn("Create New Singer", "Confirm"))
                         SelectRequest(Presenter, 102)
                         CallPrivate(Presenter, "cmdOnlineRequestsAddToQueue_Click", Presenter, EventArgs.Empty)
                         Driver.AssertDone()
                     End Using
                 End Sub)

        Dim Entry = DatabaseHelper.GetActiveQueueEntries(DatabaseHelper.GetRecoverableShowSummary().ShowID).Single()
        Assert.Equal("Bob Jones", Entry.Singer)
        Assert.Equal("Dancing Queen", Entry.Song)
        ' The notes typed in the dialog are stored on the new singer's row.
        Assert.Equal("First time here", QueryScalar("SELECT Notes FROM Singers WHERE DisplayName = 'Bob Jones'"))
        Assert.Equal("Queued", QueryScalar("SELECT LocalStatus FROM OnlineRequests WHERE RemoteRequestID = 102"))
    End Sub

End Class

''' <summary>The online request jobs against the stand-in, behind the gate with a paid account.</summary>
Public Class OnlineRequestServiceTests

    <Fact>
    Public Sub CheckingOnlineStoresEachRequestOnceAndMarksThemFetchedAHundredAtATime()
        ' No StoreRequests here: every request arrives through the program's own fetch from the
        ' service.
        SeedOnlineShow()
        RunOnSta(Sub()
                     ' A driver with no steps closes any modal window that appears and records it
                     ' as unanswered, so an unexpected dialog fails AssertDone.
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver()
                         Dim Venue = OpenForPhones(Presenter, GoPaid(Presenter))
                         ' The 150 requests have distinct tokens and singer names, so none is
                         ' refused or merged at the service.
                         For Index = 1 To 150
                             Server.Service.SubmitRequest(Venue.VenueCode, "Singer " & Index, "Oasis", "Wonderwall", "tok-" & Index)
                         Next

                         AwaitProgram(Of Object)(Presenter, "CheckOnlineRequestsNowAsync", False)
                         ' All 150 are stored after one check, but only 100 are marked fetched at
                         ' the service. The other 50 stay unmarked.
                         Assert.Equal(150L, StoredRequests())
                         Assert.Equal(100, Venue.Requests.Where(Function(r) r.Fetched).Count())
                         ' The next check gets the other fifty again: they are stored once and marked now.
                         AwaitProgram(Of Object)(Presenter, "CheckOnlineRequestsNowAsync", False)
                         ' The count staying at 150 after the second check shows that the 50
                         ' fetched again were not stored twice.
                         Assert.Equal(150L, StoredRequests())
                         Assert.True(Venue.Requests.All(Function(r) r.Fetched))
                         ' Every stored request appears in the grid, so the list shows all 150
                         ' rows.
                         Assert.Equal(150, GridRows(Presenter, "grdOnlineRequests"))
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub PollingFetchesNewRequestsFlashesTheTabAndWarnsOnceWhenTheServiceCannotBeReached()
        SeedOnlineShow()
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver()
                         Dim Venue = OpenForPhones(Presenter, GoPaid(Presenter))
                         Server.Service.SubmitRequest(Venue.VenueCode, "Carol", "Oasis", "Wonderwall", "tok-carol")
                         ' Each poll runs the timer's handler and then pumps until the in-progress
                         ' flag clears, so the next assertion sees a finished check.
                         Dim Poll = Sub()
                                        CallPrivate(Presenter, "tmrOnlineRequestsAutoCheck_Tick", Presenter, EventArgs.Empty)
                                        PumpFor(Function() Not CBool(GetPrivate(Presenter, "OnlineRequestsAutoCheckInProgress")))
                                    End Sub

                         Poll()
                         Assert.Equal(1L, StoredRequests())
                         ' A successful poll that found a new request starts the tab's flash
                         ' timer.
                         Assert.True(DirectCast(GetPrivate(Presenter, "tmrOnlineRequestsTabFlash"), Timer).Enabled)

                         ' Nothing answers (the client's way to the service leads nowhere): one
                         ' warning, however many polls fail.
                         Dim Coordinator = CallPrivate(Presenter, "GetCommercialOnlineV4Coordinator")
                         ' A second client is built with the same key ID and public key as the
                         ' working one, so it differs only in its HTTP transport.
                         Dim Outage = NewClient(Coordinator, OnlineServer.KeyID, Server.PublicKeyPem)
                         ' The HTTP client is replaced through its private field, so the requests
                         ' go through a proxy on this machine that the test treats as unreachable,
                         ' and every call fails.
                         Outage.GetType().GetField("_httpClient", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Outage,
                             New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.Proxy = New Net.WebProxy("http://127.0.0.1:9"), .UseProxy = True}))
                         ' SwapClient returns the client it replaces, which the Finally block puts
                         ' back.
                         Dim Working = SwapClient(Coordinator, Outage)
                         Dim Warning As Form
                         Try
                             ' The warning is read after the first failing poll. The second poll
                             ' then shows whether another window was opened.
                             Poll()
                             Warning = DirectCast(GetPrivate(Presenter, "OnlineConnectionWarning"), Form)
                             Poll()
                         Finally
                             ' The working client is restored even if a poll throws, so the later
                             ' poll and the next tests are not left with the failing one.
                             SwapClient(Coordinator, Working)
                         End Try
                         Assert.Equal("Online server connection unavailable", Warning.Text)
                         ' The warning field still holds the same form after the second failure,
                         ' so repeated failures did not open a second warning.
                         Assert.Same(Warning, GetPrivate(Presenter, "OnlineConnectionWarning"))
                         ' Back again: the warning closes.
                         Poll()
                         ' The first successful poll after the outage disposes the warning.
                         Assert.True(Warning.IsDisposed)
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub ChecksStopAtTheGateOnceTheSubscriptionLapses()
        SeedOnlineShow()
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver()
                         Dim Email As String = Nothing
                         Dim Venue = OpenForPhones(Presenter, GoPaid(Presenter, Email))
                         Server.Service.SubmitRequest(Venue.VenueCode, "Carol", "Oasis", "Wonderwall", "tok-carol")
                         ' Payment is dropped at the service, and the program sees it only after
                         ' the subscription check on the next line. Checks before that would still
                         ' pass the gate.
                         Server.Service.SetAccountPaid(Email, False)
                         AwaitProgram(Of Object)(Presenter, "CheckCommercialOnlineV4SubscriptionAsync")

                         AwaitProgram(Of Object)(Presenter, "CheckOnlineRequestsNowAsync", True)
                         ' Nothing is stored and the request stays unfetched at the service, so
                         ' the check stopped before contacting it for requests.
                         Assert.Equal(0L, StoredRequests())
                         Assert.False(Venue.Requests.Single().Fetched)
                         ' The lapse also disables the open/close button and reports public
                         ' requests as closed in the program.
                         Assert.False(DirectCast(GetPrivate(Presenter, "cmdOnlineRequestsOpenClose"), Button).Enabled)
                         Assert.False(CBool(CallPrivate(Presenter, "IsCurrentVenuePublicRequestsOpen")))
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub OpeningAndClosingPublicRequestsChangesThemAtTheService()
        SeedOnlineShow()
        RunOnSta(Sub()
                     ' The one step answers the confirmation shown when requests are closed.
                     ' Opening needs no confirmation here.
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ClickOn("Close Song Requests", "Close Requests"))
                         ' OpenForPhones is not called, so the venue starts closed and the refresh
                         ' below must read that state from the service.
                         Dim Venue = Server.Service.FindVenue(GoPaid(Presenter))
                         ' The schedule's Refresh reads the state from the service: closed.
                         AwaitProgram(Of Object)(Presenter, "RefreshOnlineRequestOpeningScheduleStatusAsync")
                         Assert.False(CBool(CallPrivate(Presenter, "IsCurrentVenuePublicRequestsOpen")))
                         ' Opening needs an assigned songbook, as the service has it after Assign.
                         Dim Songbook As New StandInSongbook With {.SongbookID = 9001, .OwnerEmail = Venue.OwnerEmail, .SongbookName = "Master Songbook"}
                         Server.Service.Songbooks.Add(Songbook)
                         Venue.AssignedSongbookID = Songbook.SongbookID
                         ' The program loads the songbooks after the assignment, so it knows one
                         ' is assigned before Open is pressed.
                         AwaitProgram(Of Object)(Presenter, "LoadOnlineSongbooksForSongbookTabAsync", False)

                         CallPrivate(Presenter, "cmdOnlineRequestsOpenClose_Click", Presenter, EventArgs.Empty)
                         ' The wait requires both the service setting and the program's own state
                         ' to show open, because the click's work finishes asynchronously.
                         PumpFor(Function() CInt(Venue.Settings("PublicRequestsOpen")) = 1 AndAlso CBool(CallPrivate(Presenter, "IsCurrentVenuePublicRequestsOpen")))
                         CallPrivate(Presenter, "cmdOnlineRequestsOpenClose_Click", Presenter, EventArgs.Empty)
                         ' The second click closes. It opens the confirmation the driver answers,
                         ' and the wait again requires both sides to agree.
                         PumpFor(Function() CInt(Venue.Settings("PublicRequestsOpen")) = 0 AndAlso Not CBool(CallPrivate(Presenter, "IsCurrentVenuePublicRequestsOpen")))
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub RequestLimitPerPhoneIsSentToTheService()
        SeedOnlineShow()
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver()
                         Dim Venue = Server.Service.FindVenue(GoPaid(Presenter))
                         ' Each change is saved at once, so each is waited for in turn.
                         DirectCast(GetPrivate(Presenter, "cboOnlineRequestsLimit"), ComboBox).SelectedItem = "4"
                         PumpFor(Function() Venue.RequestLimitPerSession = 4)
                         DirectCast(GetPrivate(Presenter, "chkOnlineRequestsLimitUnlimited"), CheckBox).Checked = False
                         ' Unticking Unlimited turns the limit on while keeping the value already
                         ' sent.
                         PumpFor(Function() Venue.RequestLimitEnabled AndAlso Venue.RequestLimitPerSession = 4)

                         DirectCast(GetPrivate(Presenter, "chkOnlineRequestsLimitUnlimited"), CheckBox).Checked = True
                         ' Ticking Unlimited again turns the limit off at the service.
                         PumpFor(Function() Not Venue.RequestLimitEnabled)
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub OpeningScheduleIsSavedAtTheServiceInItsFormat()
        SeedOnlineShow()
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver()
                         Dim Settings = Server.Service.FindVenue(GoPaid(Presenter)).Settings
                         ' Save clicks the schedule's Save button and waits until the program's
                         ' current mode matches the expected one, so the service settings are read
                         ' only after the save has finished.
                         Dim Save = Sub(Mode As String)
                                        CallPrivate(Presenter, "cmdOnlineRequestsSaveSchedule_Click", Presenter, EventArgs.Empty)
                                        PumpFor(Function() CStr(GetPrivate(Presenter, "CurrentOnlineRequestsScheduleMode")) = Mode)
                                    End Sub
                         DirectCast(GetPrivate(Presenter, "radOnlineRequestsScheduleWeekly"), RadioButton).Checked = True
                         Dim Days = DirectCast(GetPrivate(Presenter, "cboOnlineRequestsWeeklyDay"), ComboBox)
                         ' The day is chosen by the item's DayNumber field rather than by its
                         ' text, so the assertion below compares the same number the service
                         ' receives.
                         Days.SelectedItem = Days.Items.Cast(Of Object)().Single(Function(d) CInt(GetPrivate(d, "DayNumber")) = 5)
                         ' 19.5 hours after midnight is 19:30, which the service stores as
                         ' "19:30:00".
                         DirectCast(GetPrivate(Presenter, "dtpOnlineRequestsWeeklyTime"), DateTimePicker).Value = DateTime.Today.AddHours(19.5)
                         Save("Weekly")
                         Assert.Equal(5, CInt(Settings("PublicRequestsWeeklyDay")))
                         Assert.Equal("19:30:00", Settings("PublicRequestsWeeklyTime"))
                         ' The timezone is stored with the weekly schedule as an IANA name.
                         Assert.Equal("Europe/London", Settings("PublicRequestsScheduleTimezone"))

                         DirectCast(GetPrivate(Presenter, "radOnlineRequestsScheduleOneOff"), RadioButton).Checked = True
                         DirectCast(GetPrivate(Presenter, "dtpOnlineRequestsOneOffDate"), DateTimePicker).Value = New DateTime(2031, 3, 9)
                         DirectCast(GetPrivate(Presenter, "dtpOnlineRequestsOneOffTime"), DateTimePicker).Value = New DateTime(2031, 3, 9, 20, 15, 0)
                         Save("OneOff")
                         ' The one-off date and time are sent as a single value in "yyyy-MM-dd
                         ' HH:mm:ss" form.
                         Assert.Equal("2031-03-09 20:15:00", Settings("PublicRequestsOneOffDateTime"))
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub StatusUpdatesThatFailOrWaitBehindTheGateAreDeliveredLater()
        SeedOnlineShow()
        RunOnSta(Sub()
                     ' The one step answers the confirmation shown for Ignore. Queueing Carol
                     ' later goes through QueueOnlineRequest, which opens no dialog.
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ClickOn("Ignore Online Request", "Ignore Request"))
                         Dim Email As String = Nothing
                         Dim Venue = OpenForPhones(Presenter, GoPaid(Presenter, Email))
                         Dim Dave = Server.Service.SubmitRequest(Venue.VenueCode, "Dave", "Oasis", "Wonderwall", "tok-dave")
                         Dim Carol = Server.Service.SubmitRequest(Venue.VenueCode, "Carol", "ABBA", "Dancing Queen", "tok-carol")
                         AwaitProgram(Of Object)(Presenter, "CheckOnlineRequestsNowAsync", True)
                         ' Each wait for delivery also requires this flag to be false, so the
                         ' outbox counts are read only after a delivery run has finished.
                         Dim Delivering = Function() CBool(GetPrivate(Presenter, "OnlineRequestStatusOutboxDeliveryInProgress"))

                         ' The service has lost the request: the update fails and stays in the outbox.
                         Venue.Requests.Remove(Dave)
                         SelectRequest(Presenter, Dave.RequestID)
                         CallPrivate(Presenter, "cmdOnlineRequestsIgnore_Click", Presenter, EventArgs.Empty)
                         ' The wait is for one attempt, so the failure is recorded once and the
                         ' row stays in the outbox.
                         PumpFor(Function() Not Delivering() AndAlso CLng(QueryScalar("SELECT AttemptCount FROM OnlineRequestStatusOutbox")) = 1)
                         Assert.Contains("not at this venue", CStr(QueryScalar("SELECT LastError FROM OnlineRequestStatusOutbox")))
                         Assert.Equal("Ignored", QueryScalar("SELECT LocalStatus FROM OnlineRequests WHERE RemoteRequestID = " & Dave.RequestID))
                         ' The ignored request leaves the list even though its update failed, so
                         ' only Carol's row remains.
                         Assert.Equal(1, GridRows(Presenter, "grdOnlineRequests"))

                         ' Found again: the next refresh delivers it.
                         Venue.Requests.Add(Dave)
                         ' Refreshing the tab retries the outbox, so the update that failed is
                         ' delivered once the service has the request again.
                         CallPrivate(Presenter, "RefreshOnlineRequestsTab", True)
                         PumpFor(Function() Not Delivering() AndAlso WaitingStatuses() = 0)
                         Assert.Equal("Ignored", Dave.Status)

                         ' Lapsed: the queued status waits untried until access is confirmed again.
                         Server.Service.SetAccountPaid(Email, False)
                         AwaitProgram(Of Object)(Presenter, "CheckCommercialOnlineV4SubscriptionAsync")
                         QueueOnlineRequest(Presenter, Carol.RequestID)
                         ' After the lapse, queueing writes Carol's update to the outbox, but it
                         ' is never tried: no attempt is counted and the service still shows her
                         ' as pending.
                         Assert.Equal(0L, CLng(QueryScalar("SELECT AttemptCount FROM OnlineRequestStatusOutbox")))
                         Assert.Equal("Pending", Carol.Status)
                         Server.Service.SetAccountPaid(Email, True)
                         AwaitProgram(Of Object)(Presenter, "CheckCommercialOnlineV4SubscriptionAsync")
                         ' After access is confirmed again, a refresh delivers the waiting update.
                         CallPrivate(Presenter, "RefreshOnlineRequestsTab", True)
                         PumpFor(Function() Not Delivering() AndAlso WaitingStatuses() = 0)
                         Assert.Equal("Queued", Carol.Status)
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub BlockingHidesTheRequestersRequestsAtTheServiceAndUnblockingRestoresThem()
        SeedOnlineShow()
        RunOnSta(Sub()
                     ' One step answers each confirmation: the first for blocking, the second for
                     ' unblocking.
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ClickOn("Block Online Requester", "Block Requester"), ClickOn("Unblock Online Requester", "Unblock"))
                         Dim Venue = OpenForPhones(Presenter, GoPaid(Presenter))
                         Dim Dave = Server.Service.SubmitRequest(Venue.VenueCode, "Dave", "Oasis", "Wonderwall", "tok-dave")
                         ' A second request with Dave's token but another singer name, so blocking
                         ' is shown to act on the token and not on the name.
                         Server.Service.SubmitRequest(Venue.VenueCode, "Dave again", "Queen", "Bohemian Rhapsody", "tok-dave")
                         Server.Service.SubmitRequest(Venue.VenueCode, "Carol", "ABBA", "Dancing Queen", "tok-carol")
                         AwaitProgram(Of Object)(Presenter, "CheckOnlineRequestsNowAsync", True)

                         SelectRequest(Presenter, Dave.RequestID)
                         CallPrivate(Presenter, "cmdOnlineRequestsBlockRequester_Click", Presenter, EventArgs.Empty)
                         ' The wait ends once the selected request is ignored at the service,
                         ' which the blocking has done by then.
                         PumpFor(Function() Dave.Status = "Ignored")
                         Assert.Contains("tok-dave", Venue.BlockedRequesters)
                         ' Once blocked, the token cannot submit again; the service throws
                         ' InvalidOperationException.
                         Assert.Throws(Of InvalidOperationException)(Sub() Server.Service.SubmitRequest(Venue.VenueCode, "Dave", "Oasis", "Wonderwall", "tok-dave"))
                         ' Both of Dave's requests leave the list, and only Carol's remains.
                         Assert.Equal(1, GridRows(Presenter, "grdOnlineRequests"))
                         Assert.Equal(1, GridRows(Presenter, "grdBlockedOnlineRequesters"))

                         ' Unblocking acts on the selected row of the blocked list, so that row is
                         ' selected first.
                         DirectCast(GetPrivate(Presenter, "grdBlockedOnlineRequesters"), DataGridView).Rows(0).Selected = True
                         ' No wait follows the click, so the assertions expect unblocking to be
                         ' done when the handler returns.
                         CallPrivate(Presenter, "cmdOnlineRequestsUnblockRequester_Click", Presenter, EventArgs.Empty)
                         Assert.DoesNotContain("tok-dave", Venue.BlockedRequesters)
                         ' Unblocking brings all three requests back, Dave's two among them.
                         Assert.Equal(3, GridRows(Presenter, "grdOnlineRequests"))
                         Assert.Equal(0, GridRows(Presenter, "grdBlockedOnlineRequesters"))
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub BlockingAQueuedSingerBlocksTheRequesterOfTheLinkedRequest()
        SeedOnlineShow()
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ClickOn("Block Online Singer", "Block Singer"))
                         Dim Venue = OpenForPhones(Presenter, GoPaid(Presenter))
                         Dim Dave = Server.Service.SubmitRequest(Venue.VenueCode, "Dave", "Oasis", "Wonderwall", "tok-dave")
                         AwaitProgram(Of Object)(Presenter, "CheckOnlineRequestsNowAsync", True)
                         ' The queue entry keeps its link to the online request, which is what the
                         ' block from the queue looks up.
                         Dim Entry = QueueOnlineRequest(Presenter, Dave.RequestID)

                         ' Blocking from a queue entry finds the requester through the entry's
                         ' linked request, so the service blocks Dave's token.
                         CallPrivate(Presenter, "BlockLinkedOnlineRequesterFromQueue", Entry)
                         Assert.Contains("tok-dave", Venue.BlockedRequesters)
                         ' The blocked requester's request stays stored, exactly one for that
                         ' token.
                         Assert.Equal(1L, StoredRequests("RequesterToken = 'tok-dave'"))
                         Assert.Equal(1, GridRows(Presenter, "grdBlockedOnlineRequesters"))
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub MessagesReachTheSingersPhoneFromTheRequestListAndFromTheQueue()
        SeedOnlineShow()
        RunOnSta(Sub()
                     ' Two rounds of steps: write and send a message, then dismiss the "Message
                     ' sent" window, once for each of the two messages.
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ComposeMessage("Carol, you are on after Bob."), ClickOn("Message sent", "OK"),
                                                                            ComposeMessage("Please come to the stage."), ClickOn("Message sent", "OK"))
                         Dim Venue = OpenForPhones(Presenter, GoPaid(Presenter))
                         Dim Carol = Server.Service.SubmitRequest(Venue.VenueCode, "Carol", "Oasis", "Wonderwall", "tok-carol")
                         AwaitProgram(Of Object)(Presenter, "CheckOnlineRequestsNowAsync", True)

                         SelectRequest(Presenter, Carol.RequestID)
                         CallPrivate(Presenter, "MessageOnlineSinger_Click", Presenter, EventArgs.Empty)
                         ' The wait needs both the sending flag to clear and the message to reach
                         ' the service, so the second send does not begin while the first is in
                         ' flight.
                         PumpFor(Function() Not CBool(GetPrivate(Presenter, "SingerMessageSending")) AndAlso Carol.Messages.Count = 1)

                         Dim Entry = QueueOnlineRequest(Presenter, Carol.RequestID)
                         ' The second message goes through the queue path: the linked request is
                         ' looked up from the queue entry and passed with it.
                         AwaitProgram(Of Object)(Presenter, "SendSingerMessageAsync", CallPrivate(Presenter, "GetLinkedOnlineRequestForQueueEntry", Entry), Entry)
                         ' Both messages arrive in the order sent, one from the request list and
                         ' one from the queue.
                         Assert.Equal({"Carol, you are on after Bob.", "Please come to the stage."}, Carol.Messages)
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SoftResetRetiresTheVenueOnlineAndClearsItsLocalSetup()
        Dim VenueID = SeedOnlineShow()
        StoreRequests(PhoneRequest(101, "Alice Smith", "Queen", "Bohemian Rhapsody", "tok-alice"))
        RunOnSta(Sub()
                     ' The first step confirms the reset and the second dismisses its completion
                     ' window, both titled "Soft Reset Online Setup".
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ClickOn("Soft Reset Online Setup", "Soft Reset"), ClickOn("Soft Reset Online Setup", "OK"))
                         ' A venue activated by an earlier version, through the legacy service.
                         DatabaseHelper.SaveOnlineRequestsApiBaseUrl(LegacyApiBaseUrl)
                         ' Registration goes through the older service at LegacyApiBaseUrl, with
                         ' this installation's GUID and the venue's GUID, as an older activation
                         ' would.
                         Dim Registered = AwaitProgram(Of Object)(Presenter, "RegisterVenueCodeOnlineAsync", LegacyApiBaseUrl, Server.Service.RegistrationKey,
                                                         DatabaseHelper.GetOrCreateKaraPlayerAppInstanceGuid(), DatabaseHelper.GetOrCreateVenueOnlineRequestGuid(VenueID), "The Crown")
                         ' The result is read by field name because its type is only known at run
                         ' time.
                         Dim Code = CStr(GetPrivate(Registered, "VenueCode"))
                         ' The code, online venue ID, private key and status returned by
                         ' registration are saved as the program saves a server-issued code, so
                         ' the reset has a real venue to retire.
                         DatabaseHelper.SaveServerIssuedVenueOnlineRequestCode(VenueID, Code, CInt(GetPrivate(Registered, "OnlineVenueID")), "Active online", CStr(GetPrivate(Registered, "PrivateApiKey")), 1)

                         CallPrivate(Presenter, "cmdSoftResetOnlineSetup_Click", Presenter, EventArgs.Empty)
                         ' The wait ends only when the service has retired the venue and its code
                         ' has been cleared locally.
                         PumpFor(Function() Server.Service.FindVenue(Code).Status = "Retired" AndAlso DatabaseHelper.GetVenueOnlineRequestCode(VenueID) = "")
                         ' The stored request is removed with the setup, and the venue's private
                         ' key is cleared as well.
                         Assert.Equal(0L, StoredRequests())
                         Assert.Equal("", DatabaseHelper.GetVenueOnlineRequestPrivateApiKey(VenueID))
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SoftResetOfAVenueWithoutACodeKeepsAnotherVenuesRequests()
        Dim VenueID = SeedOnlineShow()
        ' A request stored before requests carried their venue code.
        SqlExecute("INSERT INTO OnlineRequests(ShowID, VenueID, RemoteRequestID) VALUES ($p0, $p1, 101);", DatabaseHelper.GetRecoverableShowSummary().ShowID, VenueID)
        ' The reset targets a different venue, created here, so The Crown's request must survive
        ' it.
        DatabaseHelper.SoftResetVenueOnlineRequestSetup(DatabaseHelper.GetOrCreateVenue("The Bell"), "")
        Assert.Equal(1L, StoredRequests())
    End Sub

End Class

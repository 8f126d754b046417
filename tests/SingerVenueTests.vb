Imports System.Windows.Forms
Imports KaraPlayer

''' <summary>
''' Answers the program's modal dialogs in turn, as the host would: each answer is the caption of
''' the button to press, or an action run on the open dialog. The text of each dialog answered is
''' kept. A dialog nobody expects is closed after a few seconds and noted, so a test fails rather
''' than waiting for ever.
''' </summary>
Friend NotInheritable Class HostAnswers
    Implements IDisposable

    ''' <summary>
    ''' Answers still to give, in order: each is either a String, the caption of a button to press,
    ''' or an Action(Of Form) run on the dialog.
    ''' </summary>
    Private ReadOnly Pending As New Queue(Of Object)
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that created it, and only while that thread pumps
    ''' messages, as it does inside a modal dialog's own loop. The answerer must therefore be made
    ''' on the test's UI thread.
    ''' </summary>
    Private ReadOnly Ticker As New Timer With {.Interval = 50}
    ''' <summary>
    ''' Ticks seen with a dialog open but no answer given. Past 60 ticks, about three seconds at 50
    ''' ms, the dialog is closed as unexpected.
    ''' </summary>
    Private WaitingTicks As Integer
    ''' <summary>
    ''' True from posting an answer until it runs, so that a tick in between does not answer the
    ''' same dialog with the next pending item.
    ''' </summary>
    Private Answering As Boolean
    Friend ReadOnly Seen As New List(Of String)

    ''' <summary>
    ''' The timer starts at once, so a dialog opened by the very next call is answered.
    ''' </summary>
    Friend Sub New(ParamArray Answers As Object())
        For Each Answer As Object In Answers
            Pending.Enqueue(Answer)
        Next
        AddHandler Ticker.Tick, AddressOf AnswerOpenDialog
        Ticker.Start()
    End Sub

    ''' <summary>
    ''' True only when every answer was used. A dialog closed by timeout does not count as answered.
    ''' </summary>
    Friend ReadOnly Property AllAnswered As Boolean
        Get
            Return Pending.Count = 0
        End Get
    End Property

    Friend ReadOnly Property AllText As String
        Get
            Return String.Join(Environment.NewLine, Seen)
        End Get
    End Property

    ''' <summary>
    ''' Runs an Async handler and the message loop until every answer is given. Mono posts awaited
    ''' UI work to a control made by the first thread that used Windows Forms, here another test's
    ''' finished thread, so that control is first replaced by one made on this thread.
    ''' </summary>
    Friend Sub WaitUntilAnswered(Work As Action, Optional Seconds As Integer = 20)
        ' CreateControl gives the target a window handle on this thread before awaits are routed
        ' to it.
        Dim Target As New Control()
        Target.CreateControl()
        PostAwaitsTo(Target)
        Work()
        ' Pumps messages so timer ticks and posted continuations run. It returns when the queue
        ' empties or time runs out, without failing, so callers check AllAnswered or AllText.
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do While Pending.Count > 0 AndAlso DateTime.Now < Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' The answer is given after the tick returns: a timer does not tick again while its handler
    ''' runs, and an answer may open the next dialog.
    ''' </summary>
    Private Sub AnswerOpenDialog(sender As Object, e As EventArgs)
        ' OpenForms lists forms in the order they opened, so the last modal visible one is the
        ' innermost dialog rather than the window that owns it.
        Dim Dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        ' While an answer is posted but has not yet run, the dialog is left alone and the wait is
        ' not counted.
        If Dialog Is Nothing OrElse Answering Then Return
        WaitingTicks += 1
        Dim Answer As Action = Nothing
        If Pending.Count > 0 Then
            ' TryCast gives Nothing for a String, which then falls through to the caption search.
            Dim DialogAction = TryCast(Pending.Peek(), Action(Of Form))
            If DialogAction IsNot Nothing Then
                Answer = Sub() DialogAction(Dialog)
            Else
                Dim Caption As String = CStr(Pending.Peek())
                ' Searches every nested control for an enabled button with exactly this caption. A
                ' button still missing or disabled leaves the answer pending, and the tick counts
                ' toward the timeout.
                Dim Target As Button = Controls(Dialog).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = Caption AndAlso b.Enabled)
                If Target IsNot Nothing Then Answer = AddressOf Target.PerformClick
            End If
        End If
        If Answer IsNot Nothing Then
            ' The answer is taken and the dialog's text recorded before the click runs, because
            ' the click may close this dialog or open another.
            Pending.Dequeue()
            WaitingTicks = 0
            Seen.Add(TextOf(Dialog))
            Answering = True
            ' Posted to the dialog's thread so it runs after this tick returns. Answering is
            ' cleared before Answer runs because Answer may open a nested modal dialog whose loop
            ' blocks the call, and the ticker must then be free to answer that one.
            Dialog.BeginInvoke(New MethodInvoker(Sub()
                                                     Answering = False
                                                     Answer()
                                                 End Sub))
        ElseIf WaitingTicks > 60 Then
            WaitingTicks = 0
            Seen.Add("UNEXPECTED: " & TextOf(Dialog))
            Dialog.Close()
        End If
    End Sub

    ''' <summary>
    ''' Depth first: each child is followed by all its descendants, so tests can take the first or
    ''' last control of a kind in layout order.
    ''' </summary>
    Friend Shared Function Controls(Parent As Control) As IEnumerable(Of Control)
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    Private Shared Function TextOf(Dialog As Form) As String
        ' The caption, a colon, then the text of each label and text box in that order, joined by
        ' spaces; tests search this text with Contains.
        Return Dialog.Text & ": " & String.Join(" ", Controls(Dialog).Where(Function(c) TypeOf c Is Label OrElse TypeOf c Is TextBoxBase).Select(Function(c) c.Text))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops ticking; any unused answers stay pending.
        Ticker.Dispose()
    End Sub

End Class

''' <summary>Builds the catalogue, shows and history a test needs through the program's own calls.</summary>
Friend Module ShowData

    ''' <summary>
    ''' Opens a new connection per call and returns ExecuteScalar's result: Nothing when there is no
    ''' row, and DBNull.Value for a NULL. Values are bound in order as $p0, $p1 and so on.
    ''' </summary>
    Friend Function Sql(Text As String, ParamArray Values As Object()) As Object
        Using Connection = DatabaseHelper.GetConnection()
            Using Command = Connection.CreateCommand()
                ' A text may hold several statements. For an INSERT followed by SELECT
                ' last_insert_rowid(), the value comes from the SELECT, and both must run in this
                ' one call because the row ID is kept per connection.
                Command.CommandText = Text
                For Index As Integer = 0 To Values.Length - 1
                    Command.Parameters.AddWithValue("$p" & Index, Values(Index))
                Next
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Adds a track with one available MP3+G location, as a library scan leaves it.</summary>
    Friend Function AddTrack(Disc As String, Artist As String, Title As String) As Integer
        ' Every track shares the first library folder; the first call on an empty database creates
        ' a test library and its Karaoke folder.
        Dim FolderID As Object = Sql("SELECT LibraryFolderID FROM LibraryFolders LIMIT 1;")
        If FolderID Is Nothing Then
            Dim LibraryID As Object = Sql("INSERT INTO Libraries (LibraryKey, LibraryName) VALUES ('TEST', 'Test'); SELECT last_insert_rowid();")
            FolderID = Sql("INSERT INTO LibraryFolders (LibraryID, RelativeFolderPath) VALUES ($p0, 'Karaoke'); SELECT last_insert_rowid();", LibraryID)
        End If
        ' The disc code is stored unchanged as its normalised form, while artist and title are
        ' upper-cased. The original filename joins all three, so AddTrack("SF001", "Abba",
        ' "Waterloo") gives "SF001 - Abba - Waterloo".
        Dim TrackID As Integer = CInt(Sql("INSERT INTO Tracks (DiscCode, Artist, Title, OriginalFilename, NormalisedDiscCode, NormalisedArtist, NormalisedTitle) " &
                                          "VALUES ($p0, $p1, $p2, $p3, $p0, $p4, $p5); SELECT last_insert_rowid();",
                                          Disc, Artist, Title, Disc & " - " & Artist & " - " & Title, Artist.ToUpperInvariant(), Title.ToUpperInvariant()))
        ' The MP3 and CDG paths are named from the disc code, for example SF001.mp3 and SF001.cdg.
        Sql("INSERT INTO TrackLocations (TrackID, LibraryFolderID, RelativeMp3Path, RelativeCdgPath) VALUES ($p0, $p1, $p2, $p3);", TrackID, FolderID, Disc & ".mp3", Disc & ".cdg")
        Return TrackID
    End Function

    ''' <summary>Queues a new singer with the song and sings it through. Returns the singer.</summary>
    Friend Function SingNew(ShowID As Integer, VenueID As Integer, TrackID As Integer, SingerName As String, Optional KeyChange As Integer = 0, Optional TempoChange As Integer = 0) As Integer
        ' AddNewSingerToQueue returns the queue entry rather than the singer, so the singer's ID
        ' is read back from that entry after the song is sung.
        Dim QueueEntryID As Integer = DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID, SingerName, KeyChange, TempoChange)
        SingQueued(ShowID, QueueEntryID)
        Return CInt(Sql("SELECT SingerID FROM QueueEntries WHERE QueueEntryID = $p0;", QueueEntryID))
    End Function

    Friend Sub SingAgain(ShowID As Integer, VenueID As Integer, TrackID As Integer, SingerID As Integer, Optional KeyChange As Integer = 0, Optional TempoChange As Integer = 0)
        ' Queues an existing singer by ID, then sings the entry that call returns.
        SingQueued(ShowID, DatabaseHelper.AddExistingSingerToQueue(ShowID, VenueID, TrackID, SingerID, KeyChange, TempoChange))
    End Sub

    Private Sub SingQueued(ShowID As Integer, QueueEntryID As Integer)
        ' Playing comes before completing, in the order a live performance goes.
        DatabaseHelper.MarkQueueEntryAsPlaying(ShowID, QueueEntryID)
        DatabaseHelper.CompleteQueueEntryPerformance(ShowID, QueueEntryID)
    End Sub

    ''' <summary>Loads the main window and makes the database's active show its current show.</summary>
    Friend Function LoadPresenterWithShow() As frmPresenter
        Dim Presenter As frmPresenter = LoadPresenter()
        ' The recoverable show summary is handed to the presenter's private ApplyCurrentShow.
        CallPrivate(Presenter, "ApplyCurrentShow", DatabaseHelper.GetRecoverableShowSummary())
        Return Presenter
    End Function

    Friend Sub ShowTab(Presenter As frmPresenter, TabName As String)
        ' Every tab named here is taken to share the TabControl that holds tabQueue.
        Dim Tabs As TabControl = DirectCast(DirectCast(GetPrivate(Presenter, "tabQueue"), TabPage).Parent, TabControl)
        ' The window is never shown here; a tab control changes tab, with its events, only once
        ' it has a window handle.
        Dim Handle As IntPtr = Tabs.Handle
        Tabs.SelectedTab = DirectCast(GetPrivate(Presenter, TabName), TabPage)
    End Sub

    Friend Function Grid(Presenter As frmPresenter, Name As String) As DataGridView
        Return DirectCast(GetPrivate(Presenter, Name), DataGridView)
    End Function

    Friend Sub PickRow(Rows As DataGridView, Matches As Func(Of Object, Boolean))
        ' Rows are matched on the object each row is bound to, not on cell text.
        For Each Row As DataGridViewRow In Rows.Rows
            If Matches(Row.DataBoundItem) Then
                ' The current cell must be a visible one, because making a hidden cell current
                ' throws. Moving it changes the current row, which raises the grid's current-cell
                ' and selection events.
                Rows.CurrentCell = Row.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                Row.Selected = True
                Return
            End If
        Next
        ' No match fails the test at the pick.
        Throw New InvalidOperationException("No matching row.")
    End Sub

    Friend Function Value(Item As Object, PropertyName As String) As Object
        ' Reads a public property by reflection, for row objects whose types the tests do not
        ' name. A missing property gives a NullReferenceException.
        Return Item.GetType().GetProperty(PropertyName).GetValue(Item)
    End Function

    Friend Sub Click(Presenter As frmPresenter, Handler As String)
        ' Event handlers are called directly, with the presenter as sender and empty event
        ' arguments.
        CallPrivate(Presenter, Handler, Presenter, EventArgs.Empty)
    End Sub

End Module

Public Class SingerTests

    ''' <summary>
    ''' Track IDs from TwoShows. Rhapsody and RhapsodyOther share artist and title but have
    ''' different disc codes.
    ''' </summary>
    Private VenueID, ShowID, Waterloo, Hello, Rhapsody, RhapsodyOther As Integer

    ''' <summary>A closed show at the Red Lion and an active one at the Crown.</summary>
    Private Sub TwoShows()
        ' Afterwards Alice has three performances: Waterloo at key +2 and SF002 at the Red Lion,
        ' and ZZ005 at the Crown. Alicia and Carol have one each, and Dave has none but a waiting
        ' entry in the active Crown queue, making four singers.
        FreshDatabase()
        Waterloo = AddTrack("SF001", "Abba", "Waterloo")
        Hello = AddTrack("SF003", "Adele", "Hello")
        Rhapsody = AddTrack("SF002", "Queen", "Bohemian Rhapsody")
        RhapsodyOther = AddTrack("ZZ005", "Queen", "Bohemian Rhapsody")
        Dim Lion As Integer = DatabaseHelper.GetOrCreateVenue("Red Lion")
        Dim OldShow As Integer = DatabaseHelper.StartNewShow(Lion)
        Dim Alice As Integer = SingNew(OldShow, Lion, Waterloo, "Alice", 2, 0)
        SingAgain(OldShow, Lion, Rhapsody, Alice)
        SingNew(OldShow, Lion, Hello, "Alicia", -1, 5)
        SingNew(OldShow, Lion, Rhapsody, "Carol")
        DatabaseHelper.CloseShow(OldShow)
        VenueID = DatabaseHelper.GetOrCreateVenue("The Crown")
        ShowID = DatabaseHelper.StartNewShow(VenueID)
        SingAgain(ShowID, VenueID, RhapsodyOther, Alice)
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, Hello, "Dave")
    End Sub

    ''' <summary>
    ''' Returns the first singer with that display name.
    ''' </summary>
    Private Function SingerID(Name As String) As Integer
        Return CInt(Sql("SELECT SingerID FROM Singers WHERE DisplayName = $p0;", Name))
    End Function

    <Fact>
    Public Sub SingerManagementFindsASingerAndSavesTheirNameAndNotes()
        TwoShows()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ' Added after load, so the list holds five singers once the tab is shown.
                         DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, Waterloo, "Alison")
                         ShowTab(Presenter, "tabSingerManagement")
                         Dim Singers As DataGridView = Grid(Presenter, "grdSingerManagementSingers")
                         Assert.Equal(5, Singers.Rows.Count)

                         ' "alic" matches Alice and Alicia but not Alison, and the search is
                         ' expected to ignore case.
                         DirectCast(GetPrivate(Presenter, "txtSingerManagementSearch"), TextBox).Text = "alic"
                         Assert.Equal({"Alice", "Alicia"}, Singers.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(Value(r.DataBoundItem, "DisplayName"))).OrderBy(Function(n) n).ToArray())
                         PickRow(Singers, Function(s) CStr(Value(s, "DisplayName")) = "Alice")
                         DirectCast(GetPrivate(Presenter, "txtSingerManagementDisplayName"), TextBox).Text = "Alice B"
                         DirectCast(GetPrivate(Presenter, "txtSingerManagementNotes"), TextBox).Text = "Sings alto"
                         ' A name change asks for confirmation, and its text must show the old
                         ' name.
                         Using Answers As New HostAnswers("Save Name Change")
                             Click(Presenter, "cmdSingerManagementSavePreferences_Click")
                             Assert.Contains("From: Alice", Answers.AllText)
                         End Using
                     End Using
                 End Sub)
        Assert.Equal("Sings alto", CStr(Sql("SELECT Notes FROM Singers WHERE DisplayName = 'Alice B';")))
        ' The history row for the current show's performance must take the new name.
        Assert.Equal("Alice B", CStr(Sql("SELECT SingerName FROM PerformanceHistory WHERE ShowID = $p0 AND TrackID = $p1;", ShowID, RhapsodyOther)))
    End Sub

    <Fact>
    Public Sub ARenameToAnotherSingersNameAtTheVenueIsRefused()
        TwoShows()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ShowTab(Presenter, "tabSingerManagement")
                         PickRow(Grid(Presenter, "grdSingerManagementSingers"), Function(s) CStr(Value(s, "DisplayName")) = "Dave")
                         DirectCast(GetPrivate(Presenter, "txtSingerManagementDisplayName"), TextBox).Text = "Alice"
                         Using Answers As New HostAnswers("OK")
                             Click(Presenter, "cmdSingerManagementSavePreferences_Click")
                             ' The refusal is a message only, and Dave keeps his name.
                             Assert.Contains("already exists at this venue", Answers.AllText)
                         End Using
                     End Using
                 End Sub)
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM Singers WHERE DisplayName = 'Dave';")))
    End Sub

    <Fact>
    Public Sub DeletingASingerKeepsTheirHistoryUnderTheirNameButNotWhileTheyAreQueued()
        TwoShows()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ShowTab(Presenter, "tabSingerManagement")
                         Dim Singers As DataGridView = Grid(Presenter, "grdSingerManagementSingers")
                         PickRow(Singers, Function(s) CStr(Value(s, "DisplayName")) = "Carol")
                         ' Deletion is confirmed in two steps, and the first step shows Carol's
                         ' one history row.
                         Using Answers As New HostAnswers("Continue", "Delete Singer")
                             Click(Presenter, "cmdSingerManagementDeleteSinger_Click")
                             Assert.Contains("PerformanceHistory: 1", Answers.AllText)
                         End Using
                         PickRow(Singers, Function(s) CStr(Value(s, "DisplayName")) = "Dave")
                         ' Dave has a waiting entry in the active show, so the delete is refused
                         ' with a single message.
                         Using Answers As New HostAnswers("OK")
                             Click(Presenter, "cmdSingerManagementDeleteSinger_Click")
                             Assert.Contains("active queue", Answers.AllText)
                         End Using
                     End Using
                 End Sub)
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM Singers WHERE DisplayName = 'Carol';")))
        ' The history row keeps Carol's name but loses its singer ID.
        Assert.True(Sql("SELECT SingerID FROM PerformanceHistory WHERE SingerName = 'Carol';") Is DBNull.Value)
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM Singers WHERE DisplayName = 'Dave';")))
    End Sub

    <Fact>
    Public Sub MergingMovesTheSourceSingersRowsToTheTarget()
        TwoShows()
        Dim Alice As Integer = SingerID("Alice")
        Dim Alicia As Integer = SingerID("Alicia")
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ShowTab(Presenter, "tabSingerManagement")
                         Dim Singers As DataGridView = Grid(Presenter, "grdSingerManagementSingers")
                         ' Alicia is picked as the source before the merge starts; Alice is then
                         ' picked and set as the target.
                         PickRow(Singers, Function(s) CInt(Value(s, "SingerID")) = Alicia)
                         Click(Presenter, "cmdSingerManagementStartMerge_Click")
                         PickRow(Singers, Function(s) CInt(Value(s, "SingerID")) = Alice)
                         Click(Presenter, "cmdSingerManagementUseSelectedAsTarget_Click")
                         Using Answers As New HostAnswers("Merge Singer", "Yes, Merge Now", "OK")
                             Click(Presenter, "cmdSingerManagementMerge_Click")
                             ' The preview counts Alicia's one history row and Alice's three, so
                             ' Alice must end with four and Alicia's singer row must be gone.
                             Assert.Contains("PerformanceHistory: source rows 1, target rows 3", Answers.AllText)
                         End Using
                     End Using
                 End Sub)
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM Singers WHERE SingerID = $p0;", Alicia)))
        Assert.Equal(4L, CLng(Sql("SELECT COUNT(*) FROM PerformanceHistory WHERE SingerID = $p0;", Alice)))
    End Sub

    <Fact>
    Public Sub AMergeIsRefusedForOneSingerOrASourceStillQueued()
        TwoShows()
        Dim Alice As Integer = SingerID("Alice")
        Dim Dave As Integer = SingerID("Dave")
        ' A singer cannot be merged into itself, and Dave cannot be merged while queued in the
        ' active show; the failed merge must leave his row in place.
        Assert.False(DatabaseHelper.GetSingerMergePreview(Alice, Alice, ShowID).CanMerge)
        Dim Preview = DatabaseHelper.GetSingerMergePreview(Dave, Alice, ShowID)
        Assert.False(Preview.CanMerge)
        Assert.Contains("still in the active queue", Preview.WarningText)
        Assert.False(DatabaseHelper.MergeSingerIntoTarget(Dave, Alice, ShowID).Success)
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM Singers WHERE SingerID = $p0;", Dave)))
    End Sub

    Private Function WriteCsv(Text As String) As String
        ' Each call writes singer.csv into a new folder.
        Dim CsvPath As String = Path.Combine(NewFolder("csv"), "singer.csv")
        File.WriteAllText(CsvPath, Text)
        Return CsvPath
    End Function

    Private Function PreviewRows(Presenter As frmPresenter, CsvPath As String, Singer As Integer) As IList
        ' Reads the CSV into dry-run rows, then builds the preview rows for the given singer from
        ' them.
        Return DirectCast(CallPrivate(Presenter, "BuildLegacySingerCsvPreviewRows", CallPrivate(Presenter, "ReadLegacySingerCsvDryRunRows", CsvPath), Singer), IList)
    End Function

    <Fact>
    Public Sub SingerCsvImportPreviewImportsTheMatchedRowsButNotASkippedOne()
        TwoShows()
        ' Three rows for Dave: Waterloo and Hello both match by disc, and the third matches
        ' nothing.
        Dim CsvPath As String = WriteCsv("Singer,Artist Name,Track Name,Disc,Key" & vbLf &
                                         "Dave,Abba,Waterloo,SF001,+1" & vbLf &
                                         "Dave,Adele,Hello,SF003,-2" & vbLf &
                                         "Dave,Nobody,Nothing Here,NO1,0" & vbLf)
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         Dim DryRunRows As Object = CallPrivate(Presenter, "ReadLegacySingerCsvDryRunRows", CsvPath)
                         ' Analysis runs before the singer choice, in the order the import itself
                         ' goes.
                         CallPrivate(Presenter, "AnalyseLegacySingerCsvDryRunRows", DryRunRows)
                         Dim Choice As Object
                         ' The singer choice dialog is answered with "Continue", and the choice
                         ' must be Dave from the CSV.
                         Using Answers As New HostAnswers("Continue")
                             Choice = CallPrivate(Presenter, "ChooseLegacySingerCsvImportSinger", DryRunRows, CsvPath)
                         End Using
                         Assert.Equal(SingerID("Dave"), CInt(Value(Choice, "SingerID")))
                         Dim Rows As Object = CallPrivate(Presenter, "BuildLegacySingerCsvPreviewRows", DryRunRows, CInt(Value(Choice, "SingerID")))
                         ' Selects the Adele row in the preview grid and presses Skip Row, leaving
                         ' the preview open, so the next tick presses "Import Matched Rows" on it.
                         Dim SkipAdele As Action(Of Form) = Sub(Preview)
                                                                Dim PreviewGrid = HostAnswers.Controls(Preview).OfType(Of DataGridView)().First()
                                                                PickRow(PreviewGrid, Function(r) CStr(Value(r, "CsvArtist")) = "Adele")
                                                                HostAnswers.Controls(Preview).OfType(Of Button)().First(Function(b) b.Text = "Skip Row").PerformClick()
                                                            End Sub
                         Using Answers As New HostAnswers(SkipAdele, "Import Matched Rows")
                             CallPrivate(Presenter, "ShowLegacySingerCsvImportPreview", CsvPath, Choice, Rows)
                             Assert.True(Answers.AllAnswered, Answers.AllText)
                         End Using
                     End Using
                 End Sub)
        ' Only Waterloo is imported, because Hello was skipped and the third row did not match.
        ' Its key "+1" is stored as 1.
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM PerformanceHistory WHERE SingerID = $p0;", SingerID("Dave"))))
        Assert.Equal(1L, CLng(Sql("SELECT KeyChange FROM PerformanceHistory WHERE SingerID = $p0 AND TrackID = $p1;", SingerID("Dave"), Waterloo)))
    End Sub

    <Fact>
    Public Sub EnterInTheTrackChoiceSearchBoxSearchesRatherThanUsingTheFirstResult()
        TwoShows()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ' The preview row for Dave's Waterloo line, whose track choice dialog is
                         ' opened below.
                         Dim Row As Object = PreviewRows(Presenter, WriteCsv("Singer,Artist Name,Track Name,Disc,Key" & vbLf & "Dave,Abba,Waterloo,SF001,0" & vbLf), SingerID("Dave"))(0)
                         Dim SearchHelloWithEnter As Action(Of Form) = Sub(Dialog)
                                                                           Dim SearchBox = HostAnswers.Controls(Dialog).OfType(Of TextBox)().First()
                                                                           SearchBox.Text = "Hello"
                                                                           ' The key goes the way the message loop sends it: dialog keys first, then the box.
                                                                           Dim EnterKey = Message.Create(SearchBox.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero)
                                                                           If SearchBox.PreProcessControlMessage(EnterKey) <> PreProcessControlState.MessageProcessed Then CallPrivate(SearchBox, "WndProc", EnterKey)
                                                                       End Sub
                         ' After Enter, the dialog must still be open with Hello's results, so
                         ' "Use Selected" takes Hello rather than an earlier first result.
                         Using Answers As New HostAnswers(SearchHelloWithEnter, "Use Selected")
                             Dim Chosen As Object = CallPrivate(Presenter, "ShowLegacySingerCsvTrackChoiceDialog", Row)
                             Assert.Equal(Hello, CInt(Value(Chosen, "TrackID")))
                         End Using
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SingerCsvNeedsItsColumnsAndMatchesByDiscThenByArtistAndTitle()
        TwoShows()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ' A file with no Key column is refused with InvalidOperationException.
                         Assert.Throws(Of InvalidOperationException)(Sub() CallPrivate(Presenter, "ReadLegacySingerCsvDryRunRows", WriteCsv("Singer,Artist Name,Track Name,Disc" & vbLf & "Dave,Abba,Waterloo,SF001" & vbLf)))

                         ' Tab-separated rows for Alice, expected as follows. Waterloo by disc
                         ' duplicates a song she has sung, and its unreadable key "x" becomes 0.
                         ' Disc XX9 matches nothing, so artist and title find two Rhapsody
                         ' versions to choose from. Hello by disc is imported with key +2. A row
                         ' with a known disc but no artist or title is skipped.
                         Dim Rows As IList = PreviewRows(Presenter, WriteCsv("Singer" & vbTab & "Artist Name" & vbTab & "Track Name" & vbTab & "Disc" & vbTab & "Key" & vbLf &
                                                                             "Alice" & vbTab & "Abba" & vbTab & "Waterloo" & vbTab & "SF001" & vbTab & "x" & vbLf &
                                                                             "Alice" & vbTab & "Queen" & vbTab & "Bohemian Rhapsody" & vbTab & "XX9" & vbTab & "-3" & vbLf &
                                                                             "Alice" & vbTab & "Adele" & vbTab & "Hello" & vbTab & "SF003" & vbTab & "+2" & vbLf &
                                                                             "Alice" & vbTab & "" & vbTab & "" & vbTab & "SF003" & vbTab & "" & vbLf), SingerID("Alice"))
                         Assert.Equal({"Skip duplicate", "Needs choice", "Import", "Skip"}, Rows.Cast(Of Object)().Select(Function(r) CStr(Value(r, "ActionText"))).ToArray())
                         Assert.Equal({0, -3, 2, 0}, Rows.Cast(Of Object)().Select(Function(r) CInt(Value(r, "KeyChange"))).ToArray())
                         Assert.Equal(2, CInt(Value(Rows(1), "SuggestionCount")))
                         Assert.Equal(Hello, CInt(Value(Rows(2), "SelectedTrackID")))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub RepertoireTabListsSingersWhenShownAndShowsASongsHistory()
        TwoShows()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ' Erin sings Waterloo at key +3 at the Crown after the presenter has
                         ' loaded, and the Repertoire tab must list her when shown.
                         SingNew(ShowID, VenueID, Waterloo, "Erin", 3, 0)
                         ShowTab(Presenter, "tabRepertoireManagement")
                         Dim Singers As DataGridView = Grid(Presenter, "grdRepertoireManagementSingers")
                         PickRow(Singers, Function(s) CStr(Value(s, "DisplayName")) = "Erin")
                         Dim Songs As DataGridView = Grid(Presenter, "grdRepertoireManagementSongs")
                         Assert.Equal(1, Songs.Rows.Count)
                         PickRow(Songs, Function(s) CInt(Value(s, "TrackID")) = Waterloo)
                         Using Answers As New HostAnswers("OK")
                             ' The history message must name the venue and the key change.
                             Click(Presenter, "cmdRepertoireManagementViewHistory_Click")
                             Assert.Contains("Venue: The Crown", Answers.AllText)
                             Assert.Contains("Audio: Key +3", Answers.AllText)
                         End Using
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub QueueingFromTheRepertoireUsesTheStoredPreferenceOverTheLastPerformance()
        TwoShows()
        Dim Alice As Integer = SingerID("Alice")
        ' Alice's stored preference for Waterloo (key -1, tempo 10) differs from her last Waterloo
        ' performance (key +2), and she has no preference for SF002.
        DatabaseHelper.SaveSingerSongPreference(Alice, Waterloo, -1, 10, "")
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ShowTab(Presenter, "tabRepertoireManagement")
                         PickRow(Grid(Presenter, "grdRepertoireManagementSingers"), Function(s) CInt(Value(s, "SingerID")) = Alice)
                         ' Each song is queued for Alice in turn, each with one message.
                         For Each Track In {Waterloo, Rhapsody}
                             PickRow(Grid(Presenter, "grdRepertoireManagementSongs"), Function(s) CInt(Value(s, "TrackID")) = Track)
                             Using Answers As New HostAnswers("OK")
                                 Click(Presenter, "cmdRepertoireManagementAddToQueue_Click")
                                 Assert.True(Answers.AllAnswered)
                             End Using
                         Next
                     End Using
                 End Sub)
        ' Key and tempo are joined with a space, so "-1 10" is the stored preference and "0 0"
        ' matches her last SF002 performance.
        Assert.Equal("-1 10", CStr(Sql("SELECT KeyChange || ' ' || TempoChange FROM QueueEntries WHERE ShowID = $p0 AND TrackID = $p1 AND Status = 'Waiting';", ShowID, Waterloo)))
        Assert.Equal("0 0", CStr(Sql("SELECT KeyChange || ' ' || TempoChange FROM QueueEntries WHERE ShowID = $p0 AND TrackID = $p1 AND Status = 'Waiting';", ShowID, Rhapsody)))
    End Sub

    <Fact>
    Public Sub EditingSongDetailsSavesTheSingersKeyTempoAndNotes()
        TwoShows()
        Dim Alice As Integer = SingerID("Alice")
        Dim SetDetails As Action(Of Form) = Sub(Editor)
                                                ' The first two number boxes are taken as key and
                                                ' tempo, and the last multi-line text box as the
                                                ' notes.
                                                Dim Numbers = HostAnswers.Controls(Editor).OfType(Of NumericUpDown)().ToList()
                                                Numbers(0).Value = -2
                                                Numbers(1).Value = 5
                                                HostAnswers.Controls(Editor).OfType(Of TextBox)().Last(Function(t) t.Multiline).Text = "Lower please"
                                                HostAnswers.Controls(Editor).OfType(Of Button)().First(Function(b) b.Text = "Save Details").PerformClick()
                                            End Sub
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ShowTab(Presenter, "tabRepertoireManagement")
                         PickRow(Grid(Presenter, "grdRepertoireManagementSingers"), Function(s) CInt(Value(s, "SingerID")) = Alice)
                         PickRow(Grid(Presenter, "grdRepertoireManagementSongs"), Function(s) CInt(Value(s, "TrackID")) = Waterloo)
                         Using Answers As New HostAnswers(SetDetails)
                             Click(Presenter, "cmdRepertoireManagementEditPreference_Click")
                             Assert.True(Answers.AllAnswered)
                         End Using
                     End Using
                 End Sub)
        Dim Preference = DatabaseHelper.GetSingerSongPreference(Alice, Waterloo)
        Assert.Equal({-2, 5}, {Preference.PreferredKeyChange, Preference.PreferredTempoChange})
        Assert.Equal("Lower please", Preference.Notes)
    End Sub

    <Fact>
    Public Sub RepertoireNotesShowNotesSavedOnSingerManagementAndKeepWhatIsTyped()
        TwoShows()
        Dim Alice As Integer = SingerID("Alice"), Carol As Integer = SingerID("Carol")
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ' Finds the one notes box on the Repertoire singer-notes panel; Single
                         ' throws if there is not exactly one.
                         Dim Notes As TextBox = DirectCast(Presenter.Controls.Find("txtSingerNotes", True).Single(Function(t) t.Parent.Name = "RepertoireManagementSingerNotes"), TextBox)
                         ShowTab(Presenter, "tabRepertoireManagement")
                         PickRow(Grid(Presenter, "grdRepertoireManagementSingers"), Function(s) CInt(Value(s, "SingerID")) = Alice)
                         ShowTab(Presenter, "tabSingerManagement")
                         PickRow(Grid(Presenter, "grdSingerManagementSingers"), Function(s) CInt(Value(s, "SingerID")) = Alice)
                         DirectCast(GetPrivate(Presenter, "txtSingerManagementNotes"), TextBox).Text = "Alto now"
                         ' No answerer is active here, so saving notes alone must show no dialog.
                         Click(Presenter, "cmdSingerManagementSavePreferences_Click")
                         ShowTab(Presenter, "tabRepertoireManagement")
                         ' Picking Carol and then Alice again makes the tab reload Alice's notes.
                         Dim Reselect As Action = Sub()
                                                      PickRow(Grid(Presenter, "grdRepertoireManagementSingers"), Function(s) CInt(Value(s, "SingerID")) = Carol)
                                                      PickRow(Grid(Presenter, "grdRepertoireManagementSingers"), Function(s) CInt(Value(s, "SingerID")) = Alice)
                                                  End Sub
                         Reselect()
                         ' The notes saved on Singer Management must appear on the Repertoire tab.
                         Assert.Equal("Alto now", Notes.Text)
                         Notes.Text = "Bass now"
                         ' Text typed into the box must survive the reselect and end up saved for
                         ' Alice.
                         Reselect()
                         Assert.Equal("Bass now", Notes.Text)
                     End Using
                 End Sub)
        Assert.Equal("Bass now", CStr(Sql("SELECT Notes FROM Singers WHERE SingerID = $p0;", Alice)))
    End Sub

    <Fact>
    Public Sub RemovingAVersionLeavesTheSingersOtherVersionOfTheSong()
        TwoShows()
        Dim Alice As Integer = SingerID("Alice")
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ShowTab(Presenter, "tabRepertoireManagement")
                         PickRow(Grid(Presenter, "grdRepertoireManagementSingers"), Function(s) CInt(Value(s, "SingerID")) = Alice)
                         PickRow(Grid(Presenter, "grdRepertoireManagementSongs"), Function(s) CInt(Value(s, "TrackID")) = Rhapsody)
                         Using Answers As New HostAnswers("Remove Version", "OK")
                             ' Removing SF002 deletes its one history row and must leave Waterloo
                             ' and Alice's ZZ005 version, which shares SF002's artist and title.
                             Click(Presenter, "cmdRepertoireManagementRemove_Click")
                             Assert.Contains("Performance history rows deleted: 1", Answers.AllText)
                         End Using
                         Assert.Equal({Waterloo, RhapsodyOther}.OrderBy(Function(t) t), Grid(Presenter, "grdRepertoireManagementSongs").Rows.Cast(Of DataGridViewRow)().Select(Function(r) CInt(Value(r.DataBoundItem, "TrackID"))).OrderBy(Function(t) t))
                     End Using
                 End Sub)
    End Sub

End Class

Public Class VenueTests

    ''' <summary>
    ''' IDs from TwoVenues: a closed show at the Red Lion where Alice and Bob sang Waterloo, and an
    ''' active show at the Crown.
    ''' </summary>
    Private LionID, CrownID, OldShowID As Integer

    Private Sub TwoVenues()
        FreshDatabase()
        Dim Track As Integer = AddTrack("SF001", "Abba", "Waterloo")
        LionID = DatabaseHelper.GetOrCreateVenue("Red Lion")
        OldShowID = DatabaseHelper.StartNewShow(LionID)
        SingNew(OldShowID, LionID, Track, "Alice")
        SingNew(OldShowID, LionID, Track, "Bob")
        DatabaseHelper.CloseShow(OldShowID)
        CrownID = DatabaseHelper.GetOrCreateVenue("The Crown")
        DatabaseHelper.StartNewShow(CrownID)
    End Sub

    Private Sub SelectVenue(Presenter As frmPresenter, Venue As Integer)
        ShowTab(Presenter, "tabVenueManagement")
        ' The tab is shown first, then refreshed with the venue to select.
        CallPrivate(Presenter, "RefreshVenueManagementTab", Venue)
    End Sub

    <Fact>
    Public Sub VenueManagementFindsAVenueAndSavesItsNameAndNotes()
        TwoVenues()
        Dim TypeName As Action(Of Form) = Sub(Input)
                                              HostAnswers.Controls(Input).OfType(Of TextBox)().First().Text = "The Red Lion"
                                              HostAnswers.Controls(Input).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                                          End Sub
        Dim TypeNotes As Action(Of Form) = Sub(Editor)
                                               HostAnswers.Controls(Editor).OfType(Of TextBox)().First().Text = "Thursdays, small stage"
                                               HostAnswers.Controls(Editor).OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                                           End Sub
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ShowTab(Presenter, "tabVenueManagement")
                         ' "lion" matches only the Red Lion.
                         DirectCast(GetPrivate(Presenter, "txtVenueManagementSearch"), TextBox).Text = "lion"
                         Dim Venues As DataGridView = Grid(Presenter, "grdVenueManagementVenues")
                         Assert.Equal(1, Venues.Rows.Count)
                         PickRow(Venues, Function(v) CInt(Value(v, "VenueID")) = LionID)
                         ' Three dialogs in turn: type and accept the new name, confirm with
                         ' "Rename", then type and save the notes.
                         Using Answers As New HostAnswers(TypeName, "Rename", TypeNotes)
                             Click(Presenter, "cmdVenueManagementEditName_Click")
                             Click(Presenter, "cmdVenueManagementEditNotes_Click")
                             Assert.True(Answers.AllAnswered, Answers.AllText)
                         End Using
                     End Using
                 End Sub)
        Assert.Equal("The Red Lion|Thursdays, small stage", CStr(Sql("SELECT VenueName || '|' || Notes FROM Venues WHERE VenueID = $p0;", LionID)))
        ' The closed show keeps the venue name it was recorded with.
        Assert.Equal("Red Lion", CStr(Sql("SELECT Venue FROM Shows WHERE ShowID = $p0;", OldShowID)))
    End Sub

    <Fact>
    Public Sub ArchivedVenuesLeaveTheVenueListsUntilRestored()
        TwoVenues()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         SelectVenue(Presenter, LionID)
                         Using Answers As New HostAnswers("Archive", "OK")
                             ' The archive handler does awaited work, so the message loop is
                             ' pumped until both answers are given.
                             Answers.WaitUntilAnswered(Sub() Click(Presenter, "cmdVenueManagementArchive_Click"))
                             Assert.Contains("only the local archive flag", Answers.AllText)
                         End Using
                         ' An archived venue must drop out of venue search and the management
                         ' list, and no new show may start there.
                         Assert.DoesNotContain(DatabaseHelper.SearchVenues("", 50), Function(v) v.VenueID = LionID)
                         Assert.DoesNotContain(DatabaseHelper.GetVenueManagementSummaries("", False, 50), Function(v) v.VenueID = LionID)
                         Assert.Throws(Of InvalidOperationException)(Sub() DatabaseHelper.StartNewShow(LionID))

                         Using Answers As New HostAnswers("OK")
                             Click(Presenter, "cmdVenueManagementRestore_Click")
                             Assert.True(Answers.AllAnswered)
                         End Using
                     End Using
                 End Sub)
        Assert.Contains(DatabaseHelper.SearchVenues("", 50), Function(v) v.VenueID = LionID)
        ' Restoring must bring the venue back, with an online status showing it was restored only
        ' locally.
        Assert.StartsWith("Restored locally", DatabaseHelper.GetVenueOnlineRequestStatus(LionID))
    End Sub

    <Fact>
    Public Sub AVenueInUseOrOneWhoseOnlineRetirementFailsIsNotArchived()
        TwoVenues()
        ' The venue is active online; the request service setting points at a closed port here.
        DatabaseHelper.SaveVenueOnlineRequestStatus(LionID, "Active online")
        ' With a private key set, archiving this venue is expected to try retiring it online.
        Sql("UPDATE Venues SET OnlineRequestVenuePrivateApiKey = 'key' WHERE VenueID = $p0;", LionID)
        DatabaseHelper.SaveSettingValue("OnlineRequestsApiBaseUrl", "http://127.0.0.1:1/api")
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ' The Crown holds the active show, so archiving it is refused with one
                         ' message.
                         SelectVenue(Presenter, CrownID)
                         Using Answers As New HostAnswers("OK")
                             Click(Presenter, "cmdVenueManagementArchive_Click")
                             Assert.Contains("currently being used by the active show", Answers.AllText)
                         End Using
                         SelectVenue(Presenter, LionID)
                         Using Answers As New HostAnswers("Archive", "OK")
                             ' The online call fails, so after the confirmation the archive must
                             ' be refused.
                             Answers.WaitUntilAnswered(Sub() Click(Presenter, "cmdVenueManagementArchive_Click"))
                             Assert.Contains("could not archive the venue", Answers.AllText)
                         End Using
                     End Using
                 End Sub)
        ' Both venues must still be active, and the online status must be unchanged.
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM Venues WHERE IsActive = 1;")))
        Assert.Equal("Active online", DatabaseHelper.GetVenueOnlineRequestStatus(LionID))
    End Sub

    <Fact>
    Public Sub VenueHistoryListsPastEventsButNotTheCurrentShow()
        TwoVenues()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         SelectVenue(Presenter, CrownID)
                         ' The Crown's only show is the current one, so its history has no events;
                         ' the Red Lion's history has one event with two songs.
                         Assert.Equal(0, DirectCast(GetPrivate(Presenter, "VenueHistoryEvents"), DataTable).Rows.Count)
                         SelectVenue(Presenter, LionID)
                         Dim Events As DataTable = DirectCast(GetPrivate(Presenter, "VenueHistoryEvents"), DataTable)
                         Assert.Equal(2L, CLng(Events.Rows.Cast(Of DataRow)().Single()("Songs")))
                         ' The venue history dialog is answered with its "View event" button,
                         ' which must fill the history grid with the event's two singers.
                         Using Answers As New HostAnswers("View event")
                             Click(Presenter, "ShowVenueHistory_Click")
                             Assert.True(Answers.AllAnswered)
                         End Using
                         Dim Performances As DataGridView = Grid(Presenter, "grdVenueShowHistory")
                         Assert.Equal({"Alice", "Bob"}, Performances.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Singer").Value)).OrderBy(Function(n) n).ToArray())
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub DoubleClickingAPastEventShowsItsHistory()
        TwoVenues()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         SelectVenue(Presenter, LionID)
                         ' Double-clicks the first cell of the first grid in the history dialog,
                         ' which must open the event as View event does and fill the grid with its
                         ' two performances.
                         Dim DoubleClickEvent As Action(Of Form) = Sub(Dialog) CallPrivate(HostAnswers.Controls(Dialog).OfType(Of DataGridView)().First(), "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 0))
                         Using Answers As New HostAnswers(DoubleClickEvent)
                             Click(Presenter, "ShowVenueHistory_Click")
                             Assert.True(Answers.AllAnswered)
                         End Using
                         Assert.Equal(2, Grid(Presenter, "grdVenueShowHistory").Rows.Count)
                     End Using
                 End Sub)
    End Sub

End Class

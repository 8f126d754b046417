Imports System.Windows.Forms
Imports KaraPlayer

''' <summary>
''' Helpers for the online request and songbook tests: a show at a venue whose online requests are
''' active, requests stored as the fetch stores them, and a driver that answers the program's
''' modal windows from a timer on the UI thread while the program waits in ShowDialog.
''' </summary>
Friend Module OnlineTestKit

    Friend Const VenueCode As String = "CROWN42"

    Friend Sub Execute(Sql As String, ParamArray Values As Object())
        Using Connection = DatabaseHelper.GetConnection()
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = Sql
                For Index = 0 To Values.Length - 1
                    Command.Parameters.AddWithValue("$p" & Index.ToString(), Values(Index))
                Next
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Adds an active library song with one available location.</summary>
    Friend Sub AddSong(Disc As String, Artist As String, Title As String)
        Execute("INSERT OR IGNORE INTO Libraries(LibraryKey, LibraryName) VALUES ('tests', 'Tests');")
        Execute("INSERT OR IGNORE INTO LibraryFolders(LibraryID, RelativeFolderPath) VALUES (1, '');")
        Execute("INSERT INTO Tracks(DiscCode, Artist, Title, NormalisedDiscCode, NormalisedArtist, NormalisedTitle) VALUES ($p0, $p1, $p2, UPPER($p0), UPPER($p1), UPPER($p2));", Disc, Artist, Title)
        Execute("INSERT INTO TrackLocations(TrackID, LibraryFolderID, RelativeMp3Path, RelativeCdgPath) VALUES (last_insert_rowid(), 1, $p0, $p1);", Disc & ".mp3", Disc & ".cdg")
    End Sub

    ''' <summary>
    ''' A fresh database with a running show at "The Crown", whose online requests are active under
    ''' VenueCode, three songs and one singer known at the venue. Returns the venue ID.
    ''' </summary>
    Friend Function SeedShow() As Integer
        FreshDatabase()
        Dim VenueID As Integer = DatabaseHelper.GetOrCreateVenue("The Crown")
        DatabaseHelper.StartNewShow(VenueID)
        DatabaseHelper.SaveVenueOnlineRequestCode(VenueID, VenueCode)
        DatabaseHelper.SaveVenueOnlineRequestStatus(VenueID, "Active online")
        AddSong("SF001", "Queen", "Bohemian Rhapsody")
        AddSong("SF002", "ABBA", "Dancing Queen")
        AddSong("SF003", "Oasis", "Wonderwall")
        Execute("INSERT INTO Singers(DisplayName, NormalisedDisplayName) VALUES ('Alice Smith', 'ALICE SMITH');")
        Execute("INSERT INTO SingerVenues(SingerID, VenueID, TimesUsed) VALUES (last_insert_rowid(), $p0, 2);", VenueID)
        Return VenueID
    End Function

    Friend Function Request(RemoteID As Integer, Singer As String, Artist As String, Title As String, Token As String) As DatabaseHelper.OnlineRequestSummary
        Return New DatabaseHelper.OnlineRequestSummary With {.RemoteRequestID = RemoteID, .VenueCode = VenueCode, .SingerName = Singer, .Artist = Artist, .Title = Title, .RequesterToken = Token}
    End Function

    ''' <summary>Stores requests for the running show as a fetch does.</summary>
    Friend Sub StoreRequests(ParamArray Requests As DatabaseHelper.OnlineRequestSummary())
        Dim Show = DatabaseHelper.GetRecoverableShowSummary()
        DatabaseHelper.SaveFetchedOnlineRequests(Show.ShowID, Show.VenueID, VenueCode, Requests.ToList())
    End Sub

    ''' <summary>
    ''' Creates the main window and resumes the running show in it, as start-up does. Mono's
    ''' WinForms context posts every await's continuation through one control made on the first UI
    ''' thread of the process, an earlier test's thread; it is pointed at this test's window.
    ''' </summary>
    Friend Function LoadShow() As frmPresenter
        Dim Presenter As frmPresenter = LoadPresenter()
        GetType(WindowsFormsSynchronizationContext).GetField("invoke_control", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Presenter)
        CallPrivate(Presenter, "ApplyCurrentShow", DatabaseHelper.GetRecoverableShowSummary())
        Return Presenter
    End Function

    Friend Sub SelectRequest(Presenter As frmPresenter, RemoteID As Integer)
        Dim Grid = DirectCast(GetPrivate(Presenter, "grdOnlineRequests"), DataGridView)
        Grid.ClearSelection()
        For Each Row As DataGridViewRow In Grid.Rows
            If DirectCast(Row.DataBoundItem, DatabaseHelper.OnlineRequestSummary).RemoteRequestID = RemoteID Then Row.Selected = True
        Next
    End Sub

    Friend Function Find(Of T As Control)(Parent As Control, Name As String) As T
        Return Parent.Controls.Find(Name, True).OfType(Of T)().FirstOrDefault()
    End Function

    Friend Function FindButton(Parent As Control, Text As String) As Button
        For Each Child As Control In Parent.Controls
            If TypeOf Child Is Button AndAlso Child.Text = Text Then Return DirectCast(Child, Button)
            Dim Found = FindButton(Child, Text)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A step that clicks a button in the window with the given title, once it is enabled. The
    ''' click is posted, so a window it opens does not stop the driver's timer.
    ''' </summary>
    Friend Function Click(Title As String, ButtonText As String) As Func(Of Form, Boolean)
        Return Function(Window)
                   If Window.Text <> Title Then Return False
                   Dim Target = FindButton(Window, ButtonText)
                   If Target Is Nothing OrElse Not Target.Enabled Then Return False
                   Window.BeginInvoke(New Action(AddressOf Target.PerformClick))
                   Return True
               End Function
    End Function

    ''' <summary>Clicks a row of a grid as a user would, so the grid's click handlers run.</summary>
    Friend Sub ClickRow(Grid As DataGridView, RowIndex As Integer)
        CallPrivate(Grid, "OnCellClick", New DataGridViewCellEventArgs(0, RowIndex))
    End Sub

    ''' <summary>
    ''' Answers the modal windows the program opens next, one step at a time: each step gets the
    ''' topmost open window and returns True once it has acted. The titles of every window seen
    ''' are collected in Seen.
    ''' </summary>
    Friend Class ModalDriver
        Implements IDisposable

        Private ReadOnly Steps As New Queue(Of Func(Of Form, Boolean))
        Private ReadOnly Ticker As New Timer With {.Interval = 50}
        Friend ReadOnly Seen As New List(Of String)

        Friend Sub New(ParamArray Answers As Func(Of Form, Boolean)())
            For Each Answer In Answers
                Steps.Enqueue(Answer)
            Next
            AddHandler Ticker.Tick, AddressOf Tick
            Ticker.Start()
        End Sub

        Private Sub Tick(sender As Object, e As EventArgs)
            Dim Window = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
            If Window Is Nothing Then Return
            If Seen.Count = 0 OrElse Seen(Seen.Count - 1) <> Window.Text Then Seen.Add(Window.Text)
            If Steps.Count > 0 AndAlso Steps.Peek()(Window) Then Steps.Dequeue()
        End Sub

        Friend ReadOnly Property Done As Boolean
            Get
                Return Steps.Count = 0
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Ticker.Dispose()
        End Sub
    End Class

    ''' <summary>Runs the UI thread's messages until the condition holds, as the program's loop would.</summary>
    Friend Sub PumpUntil(Condition As Func(Of Boolean), Optional Seconds As Integer = 20)
        Dim Deadline = DateTime.UtcNow.AddSeconds(Seconds)
        While Not Condition()
            If DateTime.UtcNow > Deadline Then Throw New TimeoutException("The program did not finish in time.")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Chooses the first singer and first track rows of the open match dialog.</summary>
    Friend Function ChooseMatches(Optional ChooseSinger As Boolean = True, Optional KeyUps As Integer = 0) As Func(Of Form, Boolean)
        Return Function(Window)
                   If Window.Text <> "Add Online Request to Queue" Then Return False
                   Dim Tracks = Find(Of DataGridView)(Window, "grdOnlineRequestTrackMatches")
                   Dim Singers = Find(Of DataGridView)(Window, "grdOnlineRequestSingerMatches")
                   If Tracks.Rows.Count = 0 OrElse (ChooseSinger AndAlso Singers.Rows.Count = 0) Then Return False
                   ClickRow(Tracks, 0)
                   If ChooseSinger Then ClickRow(Singers, 0)
                   For Index = 1 To KeyUps
                       FindButton(Window, "+1").PerformClick()
                   Next
                   Return True
               End Function
    End Function

End Module

Public Class OnlineRequestMatchTests

    <Fact>
    Public Sub RequestIsQueuedForAnExistingSingerThroughTheMatchDialog()
        Dim VenueID = SeedShow()
        StoreRequests(Request(101, "Alice Smith", "Queen", "Bohemian Rhapsody", "tok-alice"))
        RunOnSta(Sub()
                     Using Presenter = LoadShow(),
                           Driver As New ModalDriver(ChooseMatches(KeyUps:=2),
                                                     Click("Add Online Request to Queue", "Add to Queue"),
                                                     Click("Add to Queue", "Confirm"))
                         SelectRequest(Presenter, 101)
                         CallPrivate(Presenter, "cmdOnlineRequestsAddToQueue_Click", Presenter, EventArgs.Empty)
                         Assert.True(Driver.Done, String.Join(" / ", Driver.Seen))
                     End Using
                 End Sub)

        Dim Entry = DatabaseHelper.GetActiveQueueEntries(DatabaseHelper.GetRecoverableShowSummary().ShowID).Single()
        Assert.Equal("Alice Smith", Entry.Singer)
        Assert.Equal("Bohemian Rhapsody", Entry.Song)
        Assert.Equal(2, Entry.KeyChange)
        Assert.Equal(1L, CLng(QueryScalar("SELECT COUNT(*) FROM Singers")))
        Assert.Equal("Queued", QueryScalar("SELECT LocalStatus FROM OnlineRequests WHERE RemoteRequestID = 101"))
        ' Not paid: the phone's status waits in the outbox, untried.
        Dim Waiting = DatabaseHelper.GetPendingOnlineRequestStatusUpdates(VenueID).Single()
        Assert.Equal("Queued", Waiting.RequestStatus)
        Assert.Equal(0L, CLng(QueryScalar("SELECT AttemptCount FROM OnlineRequestStatusOutbox")))
    End Sub

    <Fact>
    Public Sub RequestIsQueuedForANewSingerWithNotesThroughTheMatchDialog()
        SeedShow()
        StoreRequests(Request(102, "Bob Jones", "ABBA", "Dancing Queen", "tok-bob"))
        RunOnSta(Sub()
                     Using Presenter = LoadShow(),
                           Driver As New ModalDriver(ChooseMatches(ChooseSinger:=False),
                                                     Function(Window)
                                                         Find(Of TextBox)(Window, "lblOnlineRequestSingerStatus").Text = "First time here"
                                                         Return True
                                                     End Function,
                                                     Click("Add Online Request to Queue", "Create New Singer"),
                                                     Click("Create New Singer", "Confirm"))
                         SelectRequest(Presenter, 102)
                         CallPrivate(Presenter, "cmdOnlineRequestsAddToQueue_Click", Presenter, EventArgs.Empty)
                         Assert.True(Driver.Done, String.Join(" / ", Driver.Seen))
                     End Using
                 End Sub)

        Dim Entry = DatabaseHelper.GetActiveQueueEntries(DatabaseHelper.GetRecoverableShowSummary().ShowID).Single()
        Assert.Equal("Bob Jones", Entry.Singer)
        Assert.Equal("Dancing Queen", Entry.Song)
        Assert.Equal("First time here", QueryScalar("SELECT Notes FROM Singers WHERE DisplayName = 'Bob Jones'"))
        Assert.Equal("Queued", QueryScalar("SELECT LocalStatus FROM OnlineRequests WHERE RemoteRequestID = 102"))
    End Sub

End Class

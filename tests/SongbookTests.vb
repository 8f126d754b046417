Imports System.Drawing
Imports System.Windows.Forms
Imports KaraPlayer
Imports KaraPlayerOnlineStandIn

''' <summary>Helpers for the songbook tests (the shared ones are in OnlineRequestsTests.vb).</summary>
Friend Module SongbookTestKit

    ''' <summary>A step that types a full path into the program's open or save file window and accepts it.</summary>
    Friend Function ChooseFile(Title As String, FilePath As String) As Func(Of Form, Boolean)
        Return Function(Window)
                   If Window.Text <> Title Then Return False
                   ControlsWithin(Window).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = FilePath
                   Dim Accept = ControlsWithin(Window).OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open")
                   Window.BeginInvoke(New Action(AddressOf Accept.PerformClick))
                   Return True
               End Function
    End Function

    ''' <summary>A songbook the paid account already has at the service.</summary>
    Friend Function PublishedSongbook(Venue As StandInVenue, Name As String, ParamArray Songs As String()) As StandInSongbook
        Dim Songbook As New StandInSongbook With {.SongbookID = 9000 + Server.Service.Songbooks.Count, .OwnerEmail = Venue.OwnerEmail, .SongbookName = Name}
        For Each Song In Songs
            Songbook.Songs.Add(New KeyValuePair(Of String, String)(Song.Split("|"c)(0), Song.Split("|"c)(1)))
        Next
        Server.Service.Songbooks.Add(Songbook)
        Return Songbook
    End Function

End Module

Public Class SongbookTests

    ''' <summary>
    ''' The artist with a comma and the title with quotes test CSV quoting, and the two rows set up
    ''' below test that each available song appears only once. In the expected output the rows run
    ''' in artist order: ABBA, Queen, Simon &amp; Garfunkel.
    ''' </summary>
    <Fact>
    Public Sub CsvExportWritesEachAvailableSongOnceWithItsFieldsQuoted()
        SeedOnlineShow()
        AddLibrarySong("SF004", "Simon & Garfunkel, The", "Say ""Hello""")
        ' Track 1 gets a second location. The export must still write that song once, not once per
        ' location.
        SqlExecute("INSERT INTO TrackLocations(TrackID, LibraryFolderID, RelativeMp3Path, RelativeCdgPath) VALUES (1, 1, 'copy/SF001.mp3', 'copy/SF001.cdg');")
        ' SF003 is marked unavailable, so it must be absent from the export.
        SqlExecute("UPDATE TrackLocations SET IsAvailable = 0 WHERE TrackID = (SELECT TrackID FROM Tracks WHERE DiscCode = 'SF003');")
        Dim Target = Path.Combine(NewFolder("export"), "songbook.csv")
        ' Not paid: the export is local and not behind the gate.
        RunOnSta(Sub()
                     ' The driver handles two windows in turn: it types the path into the save
                     ' window, then clicks OK on the box titled "Export Full Songbook CSV".
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ChooseFile("Export Full Songbook CSV", Target), ClickOn("Export Full Songbook CSV", "OK"))
                         CallPrivate(Presenter, "cmdSongbookExportCsv_Click", Presenter, EventArgs.Empty)
                         Driver.AssertDone()
                     End Using
                 End Sub)

        ' A field containing a comma or a quote is wrapped in quotes, and each inner quote is
        ' doubled. For example, the title Say "Hello" is written as "Say ""Hello""", and VB
        ' doubles every quote again in this literal.
        Assert.Equal({"DiscID,Artist,Title", "SF002,ABBA,Dancing Queen", "SF001,Queen,Bohemian Rhapsody", "SF004,""Simon & Garfunkel, The"",""Say """"Hello"""""""},
                     File.ReadAllLines(Target))
    End Sub

    ''' <summary>
    ''' The link and QR code must stay empty or disabled until the account is paid, and the link
    ''' must stay empty until a songbook is assigned.
    ''' </summary>
    <Fact>
    Public Sub PublicLinkAndQrCodeAreBuiltOnlyBehindTheGate()
        SeedOnlineShow()
        Dim Target = Path.Combine(NewFolder("qr"), "crown.png")
        Dim Link As String = Nothing
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ChooseFile("Save Venue QR Code", Target), ClickOn("Save QR Code", "OK"))
                         ' Before the account goes paid, the public URL is an empty string and the
                         ' QR button is disabled.
                         Assert.Equal("", CallPrivate(Presenter, "GetSongbookPublicLandingPageUrl"))
                         Assert.False(DirectCast(GetPrivate(Presenter, "cmdSongbookSaveQrCode"), Button).Enabled)

                         Dim Venue = Server.Service.FindVenue(GoPaid(Presenter))
                         ' Still none until a songbook is assigned to the venue.
                         Assert.Equal("", CallPrivate(Presenter, "GetSongbookPublicLandingPageUrl"))
                         ' Assigning a published songbook is the last condition the link needs;
                         ' the list is then reloaded so the program sees the assignment.
                         Venue.AssignedSongbookID = PublishedSongbook(Venue, "Master Songbook", "Queen|Bohemian Rhapsody").SongbookID
                         AwaitProgram(Of Object)(Presenter, "LoadOnlineSongbooksForSongbookTabAsync", False)

                         ' The expected link is the fixed landing page, with the venue's code as
                         ' the v query value.
                         Link = "https://songbook-links.example/karaplayer-v4/venue.php?v=" & Venue.VenueCode
                         CallPrivate(Presenter, "cmdSongbookCopyPublicLink_Click", Presenter, EventArgs.Empty)
                         Assert.Equal(Link, Clipboard.GetText())
                         CallPrivate(Presenter, "cmdSongbookSaveQrCode_Click", Presenter, EventArgs.Empty)
                         Driver.AssertDone()
                     End Using
                 End Sub)

        ' The PNG is the link's QR code: every module is dark exactly where QRCoder's code has one.
        Dim Modules = New QRCoder.QRCodeGenerator().CreateQrCode(Link, QRCoder.QRCodeGenerator.ECCLevel.Q).ModuleMatrix
        Using Image As New Bitmap(Target)
            ' The pixel size of one module is the width divided by the module count, using integer
            ' division. For example, 29 modules in a 290-pixel width gives 10 pixels, and the
            ' height must then be exactly 290.
            Dim Size = Image.Width \ Modules.Count
            Assert.Equal(Modules.Count * Size, Image.Height)
            For Y = 0 To Modules.Count - 1
                For X = 0 To Modules.Count - 1
                    ' The centre pixel of each module is sampled. It counts as dark when its
                    ' brightness is below 0.5, and that must match the module being set.
                    Assert.Equal(Modules(Y)(X), Image.GetPixel(X * Size + Size \ 2, Y * Size + Size \ 2).GetBrightness() < 0.5F)
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SongbooksAreListedAndTheChosenOneIsAssignedToTheVenue()
        Dim VenueID = SeedOnlineShow()
        RunOnSta(Sub()
                     ' Two dialogs are expected: the Assign confirmation, then the OK box.
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ClickOn("Assign Songbook To Venue", "Assign"), ClickOn("Assign Songbook", "OK"))
                         Dim Venue = Server.Service.FindVenue(GoPaid(Presenter))
                         Venue.AssignedSongbookID = PublishedSongbook(Venue, "Master Songbook", "Queen|Bohemian Rhapsody", "ABBA|Dancing Queen").SongbookID
                         Dim PubClassics = PublishedSongbook(Venue, "Pub Classics", "Oasis|Wonderwall")

                         AwaitProgram(Of Object)(Presenter, "LoadOnlineSongbooksForSongbookTabAsync", True)
                         Dim Songbooks = DirectCast(GetPrivate(Presenter, "cboSongbookOnlineSongbooks"), ComboBox)
                         Assert.Equal(2, Songbooks.Items.Count)
                         ' After loading, the combo box preselects the songbook already assigned
                         ' to the venue.
                         Assert.Equal(Venue.AssignedSongbookID, CInt(Songbooks.SelectedValue))
                         ' Pub Classics is chosen by setting SelectedValue to its ID, which the
                         ' assign handler then acts on.
                         Songbooks.SelectedValue = PubClassics.SongbookID

                         CallPrivate(Presenter, "cmdSongbookAssignSelectedToVenue_Click", Presenter, EventArgs.Empty)
                         ' The assignment finishes through the driver's dialogs; PumpFor is given
                         ' Driver.Finished as its condition.
                         PumpFor(AddressOf Driver.Finished)
                         Assert.Equal(PubClassics.SongbookID, Venue.AssignedSongbookID)
                         ' Both the service and the presenter's per-venue cache must now hold the
                         ' Pub Classics ID.
                         Assert.Equal(PubClassics.SongbookID, CInt(CallPrivate(Presenter, "GetCachedVenueSongbookAssignmentID", VenueID)))
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

    ''' <summary>
    ''' A songbook list in which none is assigned must reset the cached assignment for the venue
    ''' from 9000 to 0.
    ''' </summary>
    <Fact>
    Public Sub AListWithNoAssignedSongbookClearsTheVenuesCachedAssignment()
        Dim VenueID = SeedOnlineShow()
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow()
                         CallPrivate(Presenter, "CacheVenueSongbookAssignment", VenueID, 9000)
                         ' The response reports success with an empty songbooks array under data.
                         CallPrivate(Presenter, "ReadAssignedSongbookFromApiResponse", "{""success"":true,""data"":{""songbooks"":[]}}")
                         Assert.Equal(0, CInt(CallPrivate(Presenter, "GetCachedVenueSongbookAssignmentID", VenueID)))
                     End Using
                 End Sub)
    End Sub

    ''' <summary>
    ''' There are 2497 generated songs plus three from the seeded show, making 2500. Uploaded in
    ''' chunks of at most 1000, they go as 1000, 1000 and 500.
    ''' </summary>
    <Fact>
    Public Sub MasterSongbookUploadSendsTheLibraryInBatchesOfAtMostAThousand()
        SeedOnlineShow()
        ' The recursive CTE yields N from 1 to 2497. Each row becomes disc BK<N>, Band N and Song
        ' N, with upper-case normalised artist and title.
        SqlExecute("INSERT INTO Tracks(DiscCode, Artist, Title, NormalisedDiscCode, NormalisedArtist, NormalisedTitle) " &
                "WITH RECURSIVE Numbers(N) AS (SELECT 1 UNION ALL SELECT N + 1 FROM Numbers WHERE N < 2497) " &
                "SELECT 'BK' || N, 'Band ' || N, 'Song ' || N, 'BK' || N, 'BAND ' || N, 'SONG ' || N FROM Numbers;")
        ' Each BK track gets a location in library folder 1, which makes it count as available.
        SqlExecute("INSERT INTO TrackLocations(TrackID, LibraryFolderID, RelativeMp3Path, RelativeCdgPath) SELECT TrackID, 1, DiscCode || '.mp3', DiscCode || '.cdg' FROM Tracks WHERE DiscCode LIKE 'BK%';")
        ' Left out: a second copy of a song, one without an artist, one not available.
        AddLibrarySong("SF901", "queen", "Bohemian Rhapsody!")
        AddLibrarySong("SF902", "", "No Artist")
        AddLibrarySong("SF903", "Gone", "Missing Disc")
        SqlExecute("UPDATE TrackLocations SET IsAvailable = 0 WHERE RelativeMp3Path = 'SF903.mp3';")
        DatabaseHelper.SaveSettingValue("ActiveLibraryFolderPath", NewFolder("library"))
        Dim Calls As New List(Of String)
        Dim Owner As String = Nothing
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ClickOn("Upload Master Songbook", "Upload"), ClickOn("Upload Master Songbook", "OK"))
                         Owner = Server.Service.FindVenue(GoPaid(Presenter)).OwnerEmail
                         Server.Log = Sub(Line)
                                          SyncLock Calls
                                              Calls.Add(Line)
                                          End SyncLock
                                      End Sub
                         Try
                             CallPrivate(Presenter, "cmdSongbookUploadFromLibrary_Click", Presenter, EventArgs.Empty)
                             PumpFor(AddressOf Driver.Finished)
                         Finally
                             ' Log is cleared in Finally, so later tests cannot append to this
                             ' list even if the upload throws.
                             Server.Log = Nothing
                         End Try
                         Driver.AssertDone()
                     End Using
                 End Sub)

        ' Single fails unless exactly one master songbook exists for this owner.
        Dim Master = Server.Service.Songbooks.Single(Function(s) s.IsMaster AndAlso s.OwnerEmail = Owner)
        ' The count of 2500 proves that the three left-out songs were skipped and nothing else
        ' was.
        Assert.Equal(2500, Master.Songs.Count)
        Assert.DoesNotContain(Master.Songs, Function(s) s.Value = "No Artist" OrElse s.Value = "Missing Disc" OrElse s.Value = "Bohemian Rhapsody!")
        ' Start, three batches (the service refuses more than 1000 songs in one), finish.
        Assert.Equal(5, Calls.Where(Function(c) c.Contains("/songbook_upload.php -> 200")).Count())
    End Sub

    ''' <summary>
    ''' SF005 repeats Oasis Wonderwall in lower case and SF006 has no artist, so only two songs
    ''' should survive.
    ''' </summary>
    <Fact>
    Public Sub NamedSongbookIsUploadedFromACsvFileUnderItsName()
        SeedOnlineShow()
        Dim Source = Path.Combine(NewFolder("named"), "Pub Classics.csv")
        File.WriteAllLines(Source, {"DiscID,Artist,Title", "SF003,Oasis,Wonderwall", "SF004,""Simon & Garfunkel, The"",""Say """"Hello""""""", "SF005,oasis,wonderwall", "SF006,,No Artist"})
        RunOnSta(Sub()
                     ' Four steps in order: pick the CSV file, OK on the Named Songbook box,
                     ' confirm the upload, then OK.
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ChooseFile("Select Edited Songbook CSV", Source), ClickOn("Named Songbook", "OK"),
                                                                            ClickOn("Upload Songbook From CSV", "Upload"), ClickOn("Upload Songbook From CSV", "OK"))
                         GoPaid(Presenter)
                         CallPrivate(Presenter, "cmdSongbookUploadCsv_Click", Presenter, EventArgs.Empty)
                         PumpFor(AddressOf Driver.Finished)
                         Driver.AssertDone()
                     End Using
                 End Sub)

        ' The last songbook in the service's list is taken as the one just uploaded.
        Dim Songbook = Server.Service.Songbooks.Last()
        Assert.Equal("Pub Classics", Songbook.SongbookName)
        ' The name comes from the file name without its extension. Quoting is undone, so the comma
        ' stays in the artist and the doubled quotes become single ones.
        Assert.Equal({"Oasis|Wonderwall", "Simon & Garfunkel, The|Say ""Hello"""}, Songbook.Songs.Select(Function(s) s.Key & "|" & s.Value))
    End Sub

    <Fact>
    Public Sub DeletingANamedSongbookRemovesItAtTheService()
        SeedOnlineShow()
        RunOnSta(Sub()
                     Using Presenter = LoadOnlineShow(), Driver As New ModalDriver(ClickOn("Delete Online Songbook", "Delete"), ClickOn("Delete Online Songbook", "OK"))
                         Dim Venue = Server.Service.FindVenue(GoPaid(Presenter))
                         ' The master is published first so the test can check that it survives
                         ' and is never offered for deletion.
                         Dim Master = PublishedSongbook(Venue, "Master Songbook", "Queen|Bohemian Rhapsody")
                         Dim QuizNight = PublishedSongbook(Venue, "Quiz Night", "ABBA|Dancing Queen")
                         AwaitProgram(Of Object)(Presenter, "LoadOnlineSongbooksForSongbookTabAsync", True)
                         Dim Deletable = DirectCast(GetPrivate(Presenter, "cboSongbookDeleteOnlineSongbooks"), ComboBox)
                         ' The master is never offered for deletion.
                         Assert.Equal(QuizNight.SongbookID, CInt(Deletable.SelectedValue))
                         ' With one master and one named songbook, the delete list holds only Quiz
                         ' Night.
                         Assert.Equal(1, Deletable.Items.Count)

                         CallPrivate(Presenter, "cmdSongbookDeleteSelectedSongbook_Click", Presenter, EventArgs.Empty)
                         PumpFor(AddressOf Driver.Finished)
                         Assert.DoesNotContain(QuizNight, Server.Service.Songbooks)
                         ' After deletion, both combo boxes are refreshed: the delete list is
                         ' empty and the main list shows only the master.
                         Assert.Equal(0, Deletable.Items.Count)
                         Assert.Contains(Master, Server.Service.Songbooks)
                         Assert.Equal(1, DirectCast(GetPrivate(Presenter, "cboSongbookOnlineSongbooks"), ComboBox).Items.Count)
                         Driver.AssertDone()
                     End Using
                 End Sub)
    End Sub

End Class

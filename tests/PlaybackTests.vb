Imports System.IO.Compression
Imports System.Windows.Forms
Imports KaraPlayer
Imports NAudio.Wave

''' <summary>
''' Live playback of queued songs (jobs B1-B10) and MP4 videos through the presenter's own
''' handlers, with media the tests make: MP3 and MP4 by ffmpeg, CDG graphics written packet by
''' packet. The catalogue rows are written as a scan leaves them, because the scan itself reads the
''' library marker at the drive root, which every test run on this machine shares.
''' </summary>
Public Class PlaybackTests

    ''' <summary>Colour 1 of the test graphics, drawn as a lyric line at each second.</summary>
    Private Shared ReadOnly LyricColour As Drawing.Color = Drawing.Color.FromArgb(255, 255, 255)

    ''' <summary>
    ''' Folder made by NewShow for this test; every song file and zip below is written beneath it,
    ''' and its path relative to the drive root identifies the registered library folder.
    ''' </summary>
    Private Library As String
    ''' <summary>
    ''' Fresh GUID per show, so the library marker and folder rows of one test never match those of
    ''' another that shares the drive root.
    ''' </summary>
    Private LibraryKey As String
    ''' <summary>
    ''' Venue and show created by NewShow; QueueSong queues every singer into this show.
    ''' </summary>
    Private VenueID As Integer
    Private ShowID As Integer

    ''' <summary>A fresh database with a registered library folder and a running show.</summary>
    Private Sub NewShow()
        ' The database is reset first, so the marker, setting, venue and show below are the only
        ' ones the presenter finds when it resumes.
        FreshDatabase()
        Library = NewFolder("library")
        LibraryKey = Guid.NewGuid().ToString()
        Dim Marker As New LibraryMarkerHelper.LibraryMarkerInfo With {.LibraryKey = LibraryKey, .DriveRoot = LibraryMarkerHelper.GetDriveRoot(Library)}
        ' The relative folder is stored with backslashes whatever the platform separator;
        ' QueueSong rebuilds the same string to look the folder row up, so the two expressions
        ' must stay identical.
        Marker.RelativeFolders.Add(Path.GetRelativePath(Marker.DriveRoot, Library).Replace("/"c, "\"c))
        DatabaseHelper.SaveLibraryScanSummary(Marker)
        ' The presenter resolves a location's relative paths against this folder, so files must
        ' live under Library for playback to find them.
        DatabaseHelper.SaveSettingValue("ActiveLibraryFolderPath", Library)
        VenueID = DatabaseHelper.GetOrCreateVenue("The Crown")
        ShowID = DatabaseHelper.StartNewShow(VenueID)
    End Sub

    ''' <summary>Catalogues one song as Quick Scan stores it and queues a singer for it.</summary>
    Private Function QueueSong(Singer As String, MediaType As String, RelativeMedia As String, RelativeCdg As String, Optional KeyChange As Integer = 0, Optional TempoChange As Integer = 0) As Integer
        ' Looks up the folder row saved by NewShow, using the key and the backslash-normalised
        ' relative path exactly as NewShow stored them.
        Dim FolderID As Integer = DatabaseHelper.GetRegisteredLibraryFolderID(LibraryKey, Path.GetRelativePath(LibraryMarkerHelper.GetDriveRoot(Library), Library).Replace("/"c, "\"c))
        Dim TrackID As Integer
        Using Connection = DatabaseHelper.GetConnection()
            Using Command = Connection.CreateCommand()
                ' The track row and last_insert_rowid() run in one command on one connection,
                ' because SQLite reports the last rowid per connection. The disc code is "SF" plus
                ' the upper-cased singer name, so "Alice" gives "SFALICE".
                Command.CommandText = "INSERT INTO Tracks(DiscCode, Artist, Title, MediaType, NormalisedDiscCode, NormalisedArtist, NormalisedTitle) VALUES ($Disc, 'Test Band', $Title, $Type, $Disc, 'TEST BAND', $Title); SELECT last_insert_rowid();"
                Command.Parameters.AddWithValue("$Disc", "SF" & Singer.ToUpperInvariant())
                Command.Parameters.AddWithValue("$Title", Singer & " Song")
                Command.Parameters.AddWithValue("$Type", MediaType)
                TrackID = Convert.ToInt32(Command.ExecuteScalar())
            End Using
            Using Command = Connection.CreateCommand()
                ' IsAvailable is 1 so the location counts as present. For a zip, RelativeMedia
                ' holds the archive name and RelativeCdg holds the entry names joined by "|".
                Command.CommandText = "INSERT INTO TrackLocations(TrackID, LibraryFolderID, MediaType, RelativeMp3Path, RelativeCdgPath, IsAvailable) VALUES ($Track, $Folder, $Type, $Media, $Cdg, 1);"
                Command.Parameters.AddWithValue("$Track", TrackID)
                Command.Parameters.AddWithValue("$Folder", FolderID)
                Command.Parameters.AddWithValue("$Type", MediaType)
                Command.Parameters.AddWithValue("$Media", RelativeMedia)
                Command.Parameters.AddWithValue("$Cdg", RelativeCdg)
                Command.ExecuteNonQuery()
            End Using
        End Using
        ' Key and tempo start at the given offsets; the caller receives the new queue entry's ID,
        ' which the tests use to select rows and query status.
        Return DatabaseHelper.AddNewSingerToQueueWithResult(ShowID, VenueID, TrackID, Singer, KeyChange, TempoChange).QueueEntryID
    End Function

    ''' <summary>An MP3 and its CDG graphics in the library's Pop folder, as "Pop\Name.mp3".</summary>
    Private Function MakeCdgSong(Name As String, Seconds As Integer) As String
        ' Songs live in a Pop subfolder, so lookups are exercised below the library root as well
        ' as at it.
        Dim Folder As String = Path.Combine(Library, "Pop")
        Directory.CreateDirectory(Folder)
        ' The lavfi sine source writes a pure tone of the given length at 44.1 kHz stereo. The
        ' path is quoted because names may contain spaces.
        Ffmpeg("-f lavfi -i sine=frequency=440:duration=" & Seconds & " -ar 44100 -ac 2 """ & Path.Combine(Folder, Name & ".mp3") & """")
        MakeCdg(Path.Combine(Folder, Name & ".cdg"), Seconds)
        ' The return value has no extension; callers append ".mp3" for the media path and pass
        ' "Pop\Name.cdg" separately.
        Return "Pop\" & Name
    End Function

    Private Shared Sub Ffmpeg(Arguments As String)
        ' -nostdin keeps ffmpeg from waiting on console input, -y overwrites an existing file, and
        ' only errors are logged. UseShellExecute is False so the executable is found on the path
        ' and started directly.
        Using Encoder = Process.Start(New ProcessStartInfo("ffmpeg", "-nostdin -loglevel error -y " & Arguments) With {.UseShellExecute = False})
            Encoder.WaitForExit()
            ' A non-zero exit fails the test at once, before any test body uses missing or partial
            ' media.
            Assert.Equal(0, Encoder.ExitCode)
        End Using
    End Sub

    ''' <summary>
    ''' CDG packets of 24 bytes, 300 a second: a palette (0 blue, 1 white, 2 red), a blue screen,
    ''' and at each whole second a white lyric line of tiles on tile row 2 + second.
    ''' </summary>
    Private Shared Sub MakeCdg(FilePath As String, Seconds As Integer)
        ' One 24-byte packet per 1/300 s, so a 6 s song has 1800 packets and 43,200 bytes. Packets
        ' never written stay all zero and so carry no command byte 9.
        Dim Data(Seconds * 300 * 24 - 1) As Byte
        Put(Data, 0, 30, {0, 15, 63, 63, 60, 0})
        ' Packets 0 and 1 set the colours and clear the screen before any lyric tile, so every
        ' later tile is drawn on blue.
        Put(Data, 1, 1, {0, 0})
        ' Second 0 has no line; the first line is drawn at 1 s, which lets a test see the lyrics
        ' change once the clock passes one second.
        For At As Integer = 1 To Seconds - 1
            For Column = 2 To 40
                ' Packet At × 300 + Column puts each tile in its own slot just after the whole
                ' second: for At = 1 the tiles fill packets 302 to 340, about 1.007 to 1.133 s.
                ' The row is 2 + (At Mod 15), because Mod binds tighter than +, so second 1 draws
                ' on tile row 3 and rows wrap after 15 seconds. Bits 63 sets all six pixels of
                ' each row to colour 1, white.
                Put(Data, At * 300 + Column, 6, Tile(0, 1, 2 + At Mod 15, Column, 63))
            Next
        Next
        File.WriteAllBytes(FilePath, Data)
    End Sub

    Private Shared Sub Put(Data As Byte(), Packet As Integer, Instruction As Byte, Bytes As Byte())
        ' Byte 0 is the CD+G graphics command and byte 1 the instruction. Bytes 2 and 3 stay zero,
        ' and data starts at byte 4.
        Data(Packet * 24) = 9
        Data(Packet * 24 + 1) = Instruction
        ' A data array longer than the packet's data area would run into the next packet, so
        ' callers keep to the bytes each instruction uses.
        Array.Copy(Bytes, 0, Data, Packet * 24 + 4, Bytes.Length)
    End Sub

    Private Shared Function Tile(Colour0 As Byte, Colour1 As Byte, Row As Integer, Column As Integer, Bits As Byte) As Byte()
        ' Tile data is the two colours, the tile row and column, then 12 pixel rows; the same bit
        ' pattern is repeated for all 12, so each tile is a solid block or a set of vertical
        ' stripes.
        Return New Byte() {Colour0, Colour1, CByte(Row), CByte(Column)}.Concat(Enumerable.Repeat(Bits, 12)).ToArray()
    End Function

    ''' <summary>Loads the main window, resumes the show and selects the queue entry, as the host does before pressing Play.</summary>
    Private Shared Function PresenterWithSelection(QueueEntryID As Integer) As frmPresenter
        ' The context is installed only after the window exists, because posting needs the
        ' presenter's control. It is installed before the show is applied, so any await started
        ' there resumes on this thread.
        Dim Presenter As frmPresenter = LoadPresenter()
        Threading.SynchronizationContext.SetSynchronizationContext(New PresenterContext(Presenter))
        ' Resumes the show NewShow started, as the host does; the queue grid is filled before the
        ' entry is selected.
        CallPrivate(Presenter, "ApplyCurrentShow", DatabaseHelper.GetRecoverableShowSummary())
        SelectQueueEntry(Presenter, QueueEntryID)
        Return Presenter
    End Function

    ''' <summary>
    ''' Posts to the presenter's thread, as the program's one UI thread does. Mono's WinForms context
    ''' posts to the first UI thread of the process, which in a test run is an earlier test's.
    ''' </summary>
    Private NotInheritable Class PresenterContext
        Inherits Threading.SynchronizationContext

        ''' <summary>
        ''' Control whose thread every posted callback runs on; its handle must exist for
        ''' BeginInvoke to work.
        ''' </summary>
        Private ReadOnly Target As Control

        Public Sub New(Target As Control)
            Me.Target = Target
        End Sub

        ''' <summary>
        ''' Only Post is redirected. Send keeps the base behaviour and runs the callback on the
        ''' calling thread.
        ''' </summary>
        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            ' BeginInvoke queues the callback, so it runs only when this thread pumps messages, as
            ' in PumpUntil or a modal dialog loop.
            Target.BeginInvoke(d, state)
        End Sub
    End Class

    Private Shared Sub SelectQueueEntry(Presenter As frmPresenter, QueueEntryID As Integer)
        Dim Grid = DirectCast(GetPrivate(Presenter, "grdSingerQueue"), DataGridView)
        ' Rows are matched by their bound QueueEntrySummary. First throws if the entry is not
        ' shown, which fails the test before Play is pressed.
        Dim Row = Grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) DirectCast(r.DataBoundItem, DatabaseHelper.QueueEntrySummary).QueueEntryID = QueueEntryID)
        ' Setting the current cell is what moves the grid's selection to the row that the Play
        ' handler reads.
        Grid.CurrentCell = Row.Cells(0)
    End Sub

    Private Shared Sub Click(Presenter As frmPresenter, Handler As String)
        ' Handlers are called directly with the presenter as sender and empty event args, so no
        ' button needs to be visible or enabled.
        CallPrivate(Presenter, Handler, Presenter, EventArgs.Empty)
    End Sub

    ''' <summary>Runs this thread's messages and timers until the condition holds or the time is up.</summary>
    Private Shared Function PumpUntil(Condition As Func(Of Boolean), Milliseconds As Integer) As Boolean
        ' Polling every 10 ms lets messages, BeginInvoke callbacks and Forms timers run on this
        ' thread between checks.
        Dim Clock = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If Condition() Then Return True
            ' The condition is checked once more after the time is up, so a state reached during
            ' the last sleep still counts. Even with zero milliseconds the loop body runs once.
            Threading.Thread.Sleep(10)
        Loop While Clock.ElapsedMilliseconds < Milliseconds
        Return Condition()
    End Function

    Private Shared Sub Pump(Milliseconds As Integer)
        ' With a condition that never holds, this always pumps for the full time.
        PumpUntil(Function() False, Milliseconds)
    End Sub

    ''' <summary>Answers the program's message boxes as the host would, with their first button.</summary>
    Private Shared Function AnswerDialogs() As Timer
        ' A Forms timer ticks on this thread while messages are pumped, including inside a modal
        ' dialog's own loop, so it can close a box that a handler is blocked on.
        Dim Answerer As New Timer With {.Interval = 50}
        ' Each tick closes every open program dialog; the list is copied first because closing
        ' changes OpenForms. Callers dispose the timer when the step that may show a dialog is
        ' done.
        AddHandler Answerer.Tick, Sub()
                                      For Each Dialog In Application.OpenForms.OfType(Of frmKaraPlayerDialog)().ToList()
                                          Dialog.Close()
                                      Next
                                  End Sub
        Answerer.Start()
        Return Answerer
    End Function

    Private Shared Function Status(QueueEntryID As Integer) As String
        ' The ID is an Integer, so joining it into the SQL text gives a plain number.
        Return CStr(QueryScalar("SELECT Status FROM QueueEntries WHERE QueueEntryID = " & QueueEntryID))
    End Function

    Private Shared Function Reader(Presenter As frmPresenter) As AudioFileReader
        ' The presenter's current audio reader; its CurrentTime is the song position the tests
        ' measure.
        Return DirectCast(GetPrivate(Presenter, "AudioReader"), AudioFileReader)
    End Function

    Private Shared Function LyricsPixel(Presenter As frmPresenter, Second As Integer) As Drawing.Color
        ' Reads the lyrics box's image in CDG screen coordinates, so the pixel positions below
        ' match the tiles MakeCdg writes.
        Dim Image = DirectCast(DirectCast(GetPrivate(Presenter, "picLyrics"), PictureBox).Image, Drawing.Bitmap)
        ' x = 20 × 6 = 120 is the first pixel of tile column 20, inside every line's columns 2 to
        ' 40. y picks the middle of the line's tile row: second 1 gives (2 + 1) × 12 + 5 = 41.
        Return Image.GetPixel(20 * 6, (2 + Second Mod 15) * 12 + 5)
    End Function

    <Fact>
    Public Sub QueuedCdgSongPlaysWithItsLyricsAndIsMarkedPlaying()
        NewShow()
        Dim Entry As Integer = QueueSong("Alice", "MP3G", MakeCdgSong("Alice", 6) & ".mp3", "Pop\Alice.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         Assert.Equal("Playing", Status(Entry))
                         Assert.Equal(PlaybackState.Playing, GetPrivate(GetPrivate(Presenter, "AudioOutput"), "PlaybackState"))
                         ' Straight after Play the 1 s line, drawn at about 1.007 s, must not show
                         ' yet.
                         Assert.NotEqual(LyricColour.ToArgb(), LyricsPixel(Presenter, 1).ToArgb())

                         ' The lyrics image follows the output clock: the line drawn at 1 s shows.
                         Assert.True(PumpUntil(Function() LyricsPixel(Presenter, 1).ToArgb() = LyricColour.ToArgb(), 3000))
                         ' The line showing while the reader is between 1 and 3 s means the lyrics
                         ' follow playback rather than running ahead of it.
                         Assert.InRange(Reader(Presenter).CurrentTime.TotalSeconds, 1.0, 3.0)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub PauseHoldsTheSongPlayResumesAndRestartGoesBackToTheStart()
        NewShow()
        Dim Entry As Integer = QueueSong("Bea", "MP3G", MakeCdgSong("Bea", 8) & ".mp3", "Pop\Bea.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         Pump(1000)
                         Click(Presenter, "cmdPause_Click")
                         ' Taken right after Pause; the next check allows up to 200 ms of drift
                         ' for audio still in the output buffer.
                         Dim Held As TimeSpan = Reader(Presenter).CurrentTime
                         Pump(700)
                         Assert.InRange((Reader(Presenter).CurrentTime - Held).TotalMilliseconds, 0, 200)

                         Click(Presenter, "cmdPlay_Click")
                         ' Resuming must move past the held point by half a second within two
                         ' seconds, so play continues rather than restarting.
                         Assert.True(PumpUntil(Function() Reader(Presenter).CurrentTime > Held.Add(TimeSpan.FromMilliseconds(500)), 2000))

                         Click(Presenter, "cmdRestart_Click")
                         ' Restart must return the reader below one second while the entry stays
                         ' Playing, so the performance is not ended.
                         Assert.True(PumpUntil(Function() Reader(Presenter).CurrentTime < TimeSpan.FromSeconds(1), 3000))
                         Assert.Equal("Playing", Status(Entry))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub StopFadesOutAndCompletesThePerformance()
        NewShow()
        Dim Entry As Integer = QueueSong("Cal", "MP3G", MakeCdgSong("Cal", 8) & ".mp3", "Pop\Cal.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         Pump(500)
                         Click(Presenter, "cmdStop_Click")
                         ' Stop fades before it completes, so the status is polled for up to four
                         ' seconds instead of checked at once.
                         Assert.True(PumpUntil(Function() Status(Entry) = "Completed", 4000))
                         ' After completion the presenter has released its output, and exactly one
                         ' history row was written for the entry.
                         Assert.Null(GetPrivate(Presenter, "AudioOutput"))
                         Assert.Equal(1L, CLng(QueryScalar("SELECT COUNT(*) FROM PerformanceHistory WHERE QueueEntryID = " & Entry)))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SeekMovesTheSongAndItsLyricsAndTheSongPlaysOn()
        NewShow()
        Dim Entry As Integer = QueueSong("Dee", "MP3G", MakeCdgSong("Dee", 10) & ".mp3", "Pop\Dee.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         Pump(300)
                         ' The asserts expect a slider value of 600 to mean about 6.0 s.
                         DirectCast(GetPrivate(Presenter, "trkPlaybackPosition"), TrackBar).Value = 600
                         CallPrivate(Presenter, "SeekLoadedTrackToSliderPosition")
                         ' The seek is checked without pumping, so the reader and lyrics must both
                         ' be moved inside the call itself.
                         Assert.InRange(Reader(Presenter).CurrentTime.TotalSeconds, 5.9, 6.2)
                         ' The 5 s line, on tile row 7 and drawn at about 5.007 s, is already on
                         ' screen after seeking to 6 s, so seeking replays the graphics up to the
                         ' new time.
                         Assert.Equal(LyricColour.ToArgb(), LyricsPixel(Presenter, 5).ToArgb())

                         ' Decoding goes on from the new place rather than ending the song there.
                         Pump(1200)
                         ' 1.2 s after the seek the position must have moved on from 6 s to
                         ' between 6.8 and 8.0 s, with the entry still Playing.
                         Assert.InRange(Reader(Presenter).CurrentTime.TotalSeconds, 6.8, 8.0)
                         Assert.Equal("Playing", Status(Entry))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub KeyAndTempoReachTheStreamTheClockAndThePerformance()
        NewShow()
        Dim Entry As Integer = QueueSong("Eve", "MP3G", MakeCdgSong("Eve", 10) & ".mp3", "Pop\Eve.cdg", KeyChange:=-1)
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         Dim Stream = GetPrivate(Presenter, "AudioProcessingStream")
                         ' The queued key offset of −1 reaches the stream as soon as playback
                         ' starts.
                         Assert.Equal(-1.0, CDbl(Stream.PitchSemiTones))

                         Click(Presenter, "cmdKeyHigher_Click")
                         Click(Presenter, "cmdKeyHigher_Click")
                         For Step_ = 1 To 4
                             Click(Presenter, "cmdTempoFaster_Click")
                         Next
                         ' Two key-up clicks take −1 to +1, and four tempo clicks give 20, so each
                         ' tempo click adds 5.
                         Assert.Equal(1.0, CDbl(Stream.PitchSemiTones))
                         Assert.Equal(20.0, CDbl(Stream.TempoChange))
                         ' The new key and tempo are saved on the queue entry, not only applied to
                         ' the stream.
                         Assert.Equal(1L, CLng(QueryScalar("SELECT KeyChange FROM QueueEntries WHERE QueueEntryID = " & Entry)))
                         Assert.Equal(20L, CLng(QueryScalar("SELECT TempoChange FROM QueueEntries WHERE QueueEntryID = " & Entry)))

                         ' At +20% two seconds heard are 2.4 s of the song, for the audio and the lyrics clock alike.
                         Dim StartedAt As TimeSpan = Reader(Presenter).CurrentTime
                         Dim ClockAt As TimeSpan = DirectCast(CallPrivate(Presenter, "GetCurrentKaraokeLyricsPlaybackTime"), TimeSpan)
                         Pump(2000)
                         Assert.InRange((Reader(Presenter).CurrentTime - StartedAt).TotalSeconds, 2.1, 2.7)
                         ' The lyrics clock must scale by the same tempo factor as the audio, so
                         ' lyrics stay in step with faster playback.
                         Assert.InRange((DirectCast(CallPrivate(Presenter, "GetCurrentKaraokeLyricsPlaybackTime"), TimeSpan) - ClockAt).TotalSeconds, 2.1, 2.7)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SongEndCompletesThePerformanceAndLeavesTheNextSingerUp()
        NewShow()
        ' Two-second songs keep the wait for the natural end short; both entries are Waiting until
        ' Play.
        Dim First As Integer = QueueSong("Fay", "MP3G", MakeCdgSong("Fay", 2) & ".mp3", "Pop\Fay.cdg")
        Dim Second As Integer = QueueSong("Gus", "MP3G", MakeCdgSong("Gus", 2) & ".mp3", "Pop\Gus.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(First)
                         Click(Presenter, "cmdPlay_Click")
                         Assert.True(PumpUntil(Function() Status(First) = "Completed", 6000))
                         Assert.Null(GetPrivate(Presenter, "AudioOutput"))
                         ' A current entry ID of zero means no song is loaded after the end.
                         Assert.Equal(0, CInt(GetPrivate(Presenter, "CurrentQueueEntryID")))
                         Assert.Equal(1L, CLng(QueryScalar("SELECT COUNT(*) FROM PerformanceHistory WHERE QueueEntryID = " & First)))
                         ' The next singer is left Waiting and shown first in the queue, not
                         ' started automatically.
                         Assert.Equal("Waiting", Status(Second))
                         Assert.Equal(Second, DirectCast(CallPrivate(Presenter, "GetFirstActiveDisplayedQueueEntry"), DatabaseHelper.QueueEntrySummary).QueueEntryID)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SongEndHandsOverToTheQueuedFillMusic()
        NewShow()
        Dim Entry As Integer = QueueSong("Ian", "MP3G", MakeCdgSong("Ian", 3) & ".mp3", "Pop\Ian.cdg")
        ' The file name has spaces and an "Artist - Title" form, and the Ffmpeg helper quotes the
        ' path.
        Dim Fill As String = Path.Combine(NewFolder("fill"), "Fill Band - Between Songs.mp3")
        Ffmpeg("-f lavfi -i sine=frequency=660:duration=20 -ar 44100 -ac 2 """ & Fill & """")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         ' The fill track is put straight into the presenter's fill queue, so no
                         ' playlist needs loading.
                         DirectCast(GetPrivate(Presenter, "CurrentFillMusicQueue"), List(Of DatabaseHelper.FillMusicPlaylistTrackSummary)).Add(
                             New DatabaseHelper.FillMusicPlaylistTrackSummary With {.FilePath = Fill, .FileName = Path.GetFileName(Fill), .Artist = "Fill Band", .Title = "Between Songs", .DurationSeconds = 20})
                         ' With auto-start on, the karaoke song's end hands over to fill music;
                         ' without it the second wait would fail.
                         DirectCast(GetPrivate(Presenter, "chkFillMusicAutoStart"), CheckBox).Checked = True
                         Click(Presenter, "cmdPlay_Click")
                         Assert.True(PumpUntil(Function() Status(Entry) = "Completed", 8000))
                         ' Fill is checked only after completion, so the handover happens after
                         ' the song's end has been recorded.
                         Assert.True(PumpUntil(Function() CBool(CallPrivate(Presenter, "IsFillMusicPlaying")), 3000))
                         Assert.Equal(Fill, CStr(GetPrivate(Presenter, "CurrentFillMusicPath")))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub ZippedSongPlaysFromTheZipCache()
        NewShow()
        ' Source files are made outside the library, so the only playable copy is inside the zip.
        Dim Source As String = NewFolder("zipsource")
        Ffmpeg("-f lavfi -i sine=frequency=330:duration=4 -ar 44100 -ac 2 """ & Path.Combine(Source, "Hal.mp3") & """")
        MakeCdg(Path.Combine(Source, "Hal.cdg"), 4)
        ' The archive name follows "Disc - Artist - Title" and holds the MP3 and CDG under the
        ' entry names QueueSong joins with "|".
        Using Archive = ZipFile.Open(Path.Combine(Library, "SFHAL - Test Band - Hal Song.zip"), ZipArchiveMode.Create)
            Archive.CreateEntryFromFile(Path.Combine(Source, "Hal.mp3"), "Hal.mp3")
            Archive.CreateEntryFromFile(Path.Combine(Source, "Hal.cdg"), "Hal.cdg")
        End Using
        Dim Entry As Integer = QueueSong("Hal", "Zip", "SFHAL - Test Band - Hal Song.zip", "Hal.mp3|Hal.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         Assert.Equal("Playing", Status(Entry))
                         ' The reader's file is not in the library folder, so playback uses an
                         ' extracted copy rather than the zip's location.
                         Assert.NotEqual(Library, Path.GetDirectoryName(Reader(Presenter).FileName))
                         Assert.True(PumpUntil(Function() LyricsPixel(Presenter, 1).ToArgb() = LyricColour.ToArgb(), 3000))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub HoldFillMarksTheSongAndRestoreGoesBackToDetection()
        NewShow()
        Dim Entry As Integer = QueueSong("Ida", "MP3G", MakeCdgSong("Ida", 8) & ".mp3", "Pop\Ida.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         ' Holding is offered while fill music starts by itself with intro fill on.
                         DirectCast(GetPrivate(Presenter, "chkFillMusicAutoStart"), CheckBox).Checked = True
                         DirectCast(GetPrivate(Presenter, "chkFillMusicIntroFill"), CheckBox).Checked = True
                         Click(Presenter, "cmdPlay_Click")
                         Dim HoldFill = DirectCast(GetPrivate(Presenter, "cmdHoldFill"), Button)
                         ' Reads one column of the acapella-ending row for the track behind this
                         ' queue entry, looked up through a subquery on the entry.
                         Dim Ending = Function(Column As String) CLng(QueryScalar("SELECT " & Column & " FROM TrackAcapellaEndings WHERE TrackID = (SELECT TrackID FROM QueueEntries WHERE QueueEntryID = " & Entry & ")"))
                         Assert.Equal(Drawing.Color.Goldenrod, HoldFill.BackColor)

                         ' First click marks the ending and turns the button Firebrick.
                         Click(Presenter, "HoldFillButtonClicked")
                         Assert.Equal(1L, Ending("Marked"))
                         Assert.Equal(Drawing.Color.Firebrick, HoldFill.BackColor)

                         ' A second click unmarks it and records an override; Restore then clears
                         ' the override and the colour returns to Goldenrod.
                         Click(Presenter, "HoldFillButtonClicked")
                         Assert.Equal(0L, Ending("Marked"))
                         Assert.Equal(1L, Ending("Overridden"))

                         Click(Presenter, "RestoreHoldFillDetectionClicked")
                         Assert.Equal(0L, Ending("Overridden"))
                         Assert.Equal(Drawing.Color.Goldenrod, HoldFill.BackColor)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub VolumesDialogSetsThePlayingSongsLevelAndKeepsIt()
        NewShow()
        Dim Entry As Integer = QueueSong("Jon", "MP3G", MakeCdgSong("Jon", 8) & ".mp3", "Pop\Jon.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         ' The Volumes dialog is modal, so this timer, started before the click,
                         ' is what works it while cmdLiveVolumes_Click is blocked.
                         Dim Mover As New Timer With {.Interval = 100}
                         AddHandler Mover.Tick, Sub()
                                                    Dim Dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "KaraPlayer Volumes")
                                                    If Dialog Is Nothing Then Return
                                                    ' Stopped first, so a tick during the close below
                                                    ' cannot find the dialog again and set it twice.
                                                    Mover.Stop()
                                                    ' Sliders come in the dialog's control order, depth
                                                    ' first; the asserts take the first as karaoke
                                                    ' volume and the second as fill volume.
                                                    Dim Sliders = Descendants(Dialog).OfType(Of TrackBar)().ToList()
                                                    Sliders(0).Value = 40
                                                    Sliders(1).Value = 70
                                                    Dialog.Close()
                                                End Sub
                         Mover.Start()
                         Click(Presenter, "cmdLiveVolumes_Click")
                         ' Karaoke 40% must reach the playing reader as 0.4 and both percentages
                         ' must be saved as settings.
                         Assert.Equal(0.4F, Reader(Presenter).Volume, 3)
                         Assert.Equal("40", DatabaseHelper.GetSettingValue("KaraokePlaybackVolumePercent"))
                         Assert.Equal("70", DatabaseHelper.GetSettingValue("FillMusicPlaybackVolumePercent"))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub VideoKeepsTheKaraokeVolumeWhenItsTempoChanges()
        NewShow()
        ' The karaoke volume is saved before the presenter loads, so playback starts at 40%.
        DatabaseHelper.SaveSettingValue("KaraokePlaybackVolumePercent", "40")
        Dim Entry As Integer = QueueSong("Liv", "MP4", MakeVideo("Liv", False), "")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         ' Dialogs are answered only while Play runs; the Using disposes the timer
                         ' once the click returns.
                         Using Answerer = AnswerDialogs()
                             Click(Presenter, "cmdPlay_Click")
                         End Using
                         Click(Presenter, "cmdTempoFaster_Click")
                         ' After a tempo change the video's audio output must still be at 0.4,
                         ' matching the saved 40%.
                         Assert.Equal(0.4F, CSng(GetPrivate(GetPrivate(Presenter, "VideoAudioOutput"), "Volume")), 3)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub ASwitchThatCannotRemoveThePlayingSongLeavesItStoppable()
        NewShow()
        Dim Entry As Integer = QueueSong("Ola", "MP3G", MakeCdgSong("Ola", 8) & ".mp3", "Pop\Ola.cdg")
        Dim NextEntry As Integer = QueueSong("Pam", "MP3G", MakeCdgSong("Pam", 8) & ".mp3", "Pop\Pam.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         ' The playing entry is no longer marked Playing, so the switch cannot remove it.
                         QueryScalar("UPDATE QueueEntries SET Status = 'Completed' WHERE QueueEntryID = " & Entry)
                         Using Answerer = AnswerDialogs()
                             ' Arguments are the entry to switch to and the one playing; dialogs
                             ' are answered while the fade runs.
                             CallPrivate(Presenter, "BeginKaraokeSwitchFade", NextEntry, Entry)
                             ' The switch has ended once its flag is false; the old song must then
                             ' still be playing and Stop still enabled.
                             Assert.True(PumpUntil(Function() Not CBool(GetPrivate(Presenter, "KaraokeSwitchFadeActive")), 4000))
                         End Using
                         Assert.Equal(PlaybackState.Playing, GetPrivate(GetPrivate(Presenter, "AudioOutput"), "PlaybackState"))
                         Assert.True(DirectCast(GetPrivate(Presenter, "cmdStop"), Button).Enabled)
                     End Using
                 End Sub)
    End Sub

    Private Shared Iterator Function Descendants(Parent As Control) As IEnumerable(Of Control)
        ' Pre-order, depth first: each control is yielded before its children, so nested sliders
        ' keep their on-screen order.
        For Each Child As Control In Parent.Controls
            Yield Child
            For Each Grandchild In Descendants(Child)
                Yield Grandchild
            Next
        Next
    End Function

    <Fact>
    Public Sub QueuedSongsHaveTheirTimingPreparedAhead()
        NewShow()
        QueueSong("Kim", "MP3G", MakeCdgSong("Kim", 6) & ".mp3", "Pop\Kim.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(CInt(QueryScalar("SELECT MAX(QueueEntryID) FROM QueueEntries")))
                         ' The table's existence is checked first; AndAlso skips the row count
                         ' until it exists, so the second query never meets a missing table.
                         Assert.True(PumpUntil(Function() CLng(QueryScalar("SELECT COUNT(*) FROM sqlite_master WHERE name = 'TrackTimingMarkers'")) = 1 AndAlso
                                                          CLng(QueryScalar("SELECT COUNT(*) FROM TrackTimingMarkers")) = 1, 8000))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub TimingPreparedBeforeLoadIsFoundForPlaybackInTheRootAndASubfolder()
        NewShow()
        ' Set here because the preparation call below works from the library key rather than a
        ' resumed show.
        DatabaseHelper.SaveSettingValue("ActiveLibraryKey", LibraryKey)
        ' Ann sits at the library root and Kim in Pop, so timing lookup is checked at both depths.
        Ffmpeg("-f lavfi -i sine=frequency=440:duration=4 -ar 44100 -ac 2 """ & Path.Combine(Library, "Ann.mp3") & """")
        MakeCdg(Path.Combine(Library, "Ann.cdg"), 4)
        QueueSong("Ann", "MP3G", "Ann.mp3", "Ann.cdg")
        QueueSong("Kim", "MP3G", MakeCdgSong("Kim", 4) & ".mp3", "Pop\Kim.cdg")
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         For Each Audio In {Path.Combine(Library, "Ann.mp3"), Path.Combine(Library, "Pop", "Kim.mp3")}
                             ' The preparation task is waited on, so the timing row exists before
                             ' the lookup. The relative path is taken from the library folder,
                             ' giving a different form for the root file and the subfolder file.
                             DirectCast(CallPrivate(Presenter, "PreparePresenterTrackTimingAsync", LibraryKey, Path.GetRelativePath(Library, Audio), Library, Nothing, 20000, Threading.CancellationToken.None), Task).Wait()
                             ' The lookup is made by the absolute audio path only, with the two
                             ' other arguments Nothing.
                             Assert.NotNull(CallPrivate(GetType(DatabaseHelper), "TimingForPlayback", Audio, Nothing, Nothing))
                         Next
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub PlaybackBeforeAnyTimingAnalysisFindsNoStoredTiming()
        NewShow()
        ' No file and no timing exist here, so the lookup must give Nothing rather than throw.
        Assert.Null(CallPrivate(GetType(DatabaseHelper), "TimingForPlayback", Path.Combine(Library, "Ann.mp3"), Nothing, Nothing))
    End Sub

    ''' <summary>A 4 s test-card MP4 with a tone, plain or fragmented.</summary>
    Private Function MakeVideo(Name As String, Fragmented As Boolean) As String
        ' Test pattern and tone together, 160×120 at 25 frames a second; -shortest ends at the
        ' shorter stream, H.264 in yuv420p with AAC audio.
        Ffmpeg("-f lavfi -i testsrc=duration=4:size=160x120:rate=25 -f lavfi -i sine=frequency=550:duration=4 -shortest -c:v libx264 -pix_fmt yuv420p -c:a aac " &
               If(Fragmented, "-movflags frag_keyframe+empty_moov ", "") & """" & Path.Combine(Library, Name & ".mp4") & """")
        Return Name & ".mp4"
    End Function

    <Fact>
    Public Sub VideoPlaysOnItsAudioClockPausesAndCompletesAtTheEndOfTheMedia()
        NewShow()
        Dim Entry As Integer = QueueSong("Lou", "MP4", MakeVideo("Lou", False), "")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Using Answerer = AnswerDialogs()
                             Click(Presenter, "cmdPlay_Click")
                         End Using
                         Assert.Equal("Playing", Status(Entry))
                         Dim Player = DirectCast(GetPrivate(Presenter, "PresenterVideoPlayer"), AxWMPLib.AxWindowsMediaPlayer)
                         Assert.Equal(WMPLib.WMPPlayState.wmppsPlaying, Player.playState)
                         ' The player is muted because the video's sound is played through the
                         ' separate audio path, whose tempo and volume the tests check.
                         Assert.True(Player.settings.mute)

                         ' Tempo reaches the separate audio path and the picture's rate alike.
                         Click(Presenter, "cmdTempoFaster_Click")
                         Click(Presenter, "cmdTempoFaster_Click")
                         Assert.Equal(10.0, CDbl(GetPrivate(Presenter, "VideoAudioProcessingStream").TempoChange))
                         ' Two clicks give 10 on the audio stream and a player rate of 1.1, so
                         ' picture and sound speed up together.
                         Assert.Equal(1.1, Player.settings.rate, 3)

                         Pump(1000)
                         Dim AudioClock As TimeSpan = DirectCast(CallPrivate(Presenter, "GetCurrentVideoPosition"), TimeSpan)
                         Assert.InRange(AudioClock.TotalSeconds, 0.9, 1.8)
                         ' The picture's position must stay within 0.3 s of the audio clock.
                         Assert.InRange(Player.Ctlcontrols.currentPosition, AudioClock.TotalSeconds - 0.3, AudioClock.TotalSeconds + 0.3)

                         Click(Presenter, "cmdPause_Click")
                         Assert.Equal(WMPLib.WMPPlayState.wmppsPaused, Player.playState)
                         Pump(600)
                         ' While paused, the audio clock may move no more than 0.5 s in 600 ms.
                         Assert.InRange((DirectCast(CallPrivate(Presenter, "GetCurrentVideoPosition"), TimeSpan) - AudioClock).TotalSeconds, 0, 0.5)

                         Click(Presenter, "cmdPlay_Click")
                         ' Resuming lets the 4 s video reach its end; completion is by the end of
                         ' the media, and the audio output is then released.
                         Assert.True(PumpUntil(Function() Status(Entry) = "Completed", 6000))
                         Assert.Null(GetPrivate(Presenter, "VideoAudioOutput"))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub FragmentedVideoIsRemuxedIntoTheCacheAndPlays()
        NewShow()
        ' The plain video is made only to show that detection tells the two kinds apart.
        Dim Plain As String = MakeVideo("Plain", False)
        Dim Entry As Integer = QueueSong("Max", "MP4", MakeVideo("Max", True), "")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Assert.True(CBool(CallPrivate(Presenter, "Mp4UsesFragmentedContainer", Path.Combine(Library, "Max.mp4"))))
                         Assert.False(CBool(CallPrivate(Presenter, "Mp4UsesFragmentedContainer", Path.Combine(Library, Plain))))

                         Using Answerer = AnswerDialogs()
                             Click(Presenter, "cmdPlay_Click")
                         End Using
                         Dim Playing As String = CStr(GetPrivate(Presenter, "SelectedVideoPath"))
                         ' The remuxed copy lives in the compatibility cache under a
                         ' "_karaplayer.mp4" name and is itself no longer fragmented.
                         Assert.EndsWith("_karaplayer.mp4", Playing)
                         Assert.Contains("Mp4CompatibilityCache", Playing)
                         Assert.False(CBool(CallPrivate(Presenter, "Mp4UsesFragmentedContainer", Playing)))
                         Assert.Equal("Playing", Status(Entry))
                         ' Playback from the cached copy advances past half a second within two
                         ' seconds.
                         Assert.True(PumpUntil(Function() DirectCast(CallPrivate(Presenter, "GetCurrentVideoPosition"), TimeSpan).TotalSeconds > 0.5, 2000))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub CdgGraphicsDrawPresetsTilesXorColoursTransparencyAndScrolls()
        ' Twenty packets cover the steps below, one per 1/300 s.
        Dim Data(20 * 24 - 1) As Byte
        Put(Data, 0, 30, {0, 15, 63, 63, 60, 0, 63, 48})  ' colours 0 blue, 1 white, 2 red, 3 yellow
        Put(Data, 1, 1, {0, 0})                           ' clear to blue
        Put(Data, 2, 1, {2, 1})                           ' a repeat of a preset clears nothing
        Put(Data, 3, 6, Tile(2, 1, 1, 2, &H30))           ' row 1, column 2: two white pixels, four red
        Put(Data, 4, 38, Tile(0, 1, 1, 2, &H3F))          ' XOR 1: white becomes blue, red becomes yellow
        Put(Data, 5, 2, {3})                              ' yellow border
        Put(Data, 6, 28, {63})                            ' colour 0 fully transparent
        Put(Data, 7, 20, {0, &H20, 0})                    ' scroll left one tile, filling with blue
        ' Colours compared as ARGB, so alpha must be 255 for a match.
        Dim Blue = Drawing.Color.FromArgb(0, 0, 255).ToArgb(), Yellow = Drawing.Color.FromArgb(255, 255, 0).ToArgb()
        Using Renderer As New CdgRenderer()
            Dim CdgPath As String = Path.Combine(NewFolder("cdg"), "Rules.cdg")
            File.WriteAllBytes(CdgPath, Data)
            Renderer.LoadFile(CdgPath)
            ' At 6.5/300 the asserts expect packets 0 to 5 applied and packet 6, the transparency,
            ' not yet, so the render covers the number of whole packets the time spans.
            Assert.True(Renderer.RenderToTime(TimeSpan.FromSeconds(6.5 / 300)))
            Dim Image = Renderer.CreateBitmap()
            ' Tile column 2 spans x 12 to 17 and row 1 spans y 12 to 23. After the XOR, pixel 12
            ' of the first two becomes blue and pixel 15 of the last four becomes yellow.
            Assert.Equal(Blue, Image.GetPixel(12, 12).ToArgb())
            Assert.Equal(Yellow, Image.GetPixel(15, 12).ToArgb())
            ' (0, 100) lies in the border, which is yellow; (150, 100) is the blue background.
            Assert.Equal(Yellow, Image.GetPixel(0, 100).ToArgb())
            Assert.Equal(Blue, Image.GetPixel(150, 100).ToArgb())

            Renderer.RenderToTime(TimeSpan.FromSeconds(7.5 / 300))
            ' Once packet 6 applies, colour 0 has alpha 0, so pixel 12, now blue index 0, becomes
            ' see-through.
            Assert.Equal(CByte(0), Renderer.CreateBitmap().GetPixel(12, 12).A)

            Renderer.RenderToTime(TimeSpan.FromSeconds(8.5 / 300))
            ' After the scroll left by one tile, the block moves from x 12–17 to x 6–11; pixel 9
            ' is a yellow pixel and stays opaque.
            Assert.Equal(CByte(255), Renderer.CreateBitmap().GetPixel(9, 12).A)
            Assert.Equal(Yellow, Renderer.CreateBitmap().GetPixel(9, 12).ToArgb())

            ' Going back replays from the first packet.
            Renderer.RenderToTime(TimeSpan.FromSeconds(4.5 / 300))
            ' At 4.5/300 only packets 0 to 3 apply, before the XOR, so pixel 15 must be red again,
            ' showing that earlier times are replayed from the start.
            Assert.Equal(Drawing.Color.FromArgb(255, 0, 0).ToArgb(), Renderer.CreateBitmap().GetPixel(15, 12).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub CdgSeekBackToTheStartReportsTheClearedCanvas()
        Dim Data(2 * 24 - 1) As Byte
        Put(Data, 0, 30, {0, 15})                         ' colour 0 blue
        Put(Data, 1, 1, {0, 0})                           ' clear to blue
        Using Renderer As New CdgRenderer()
            Dim CdgPath As String = Path.Combine(NewFolder("cdg"), "Seek.cdg")
            File.WriteAllBytes(CdgPath, Data)
            Renderer.LoadFile(CdgPath)
            ' Two packets, the palette and the clear, are rendered first, so the canvas already
            ' holds the cleared screen.
            Renderer.RenderToTime(TimeSpan.FromSeconds(2.5 / 300))
            ' Rendering back to zero must still return True after a replay from the first packet.
            Assert.True(Renderer.RenderToTime(TimeSpan.Zero))
        End Using
    End Sub

    <Fact>
    Public Sub OutputStopsHandOverOnlyForTheCurrentOutputAndNotWhenMeantOrMidSwitch()
        NewShow()
        Dim Entry As Integer = QueueSong("Ned", "MP3G", MakeCdgSong("Ned", 8) & ".mp3", "Pop\Ned.cdg")
        RunOnSta(Sub()
                     Using Presenter = PresenterWithSelection(Entry)
                         Click(Presenter, "cmdPlay_Click")
                         Dim Output = GetPrivate(Presenter, "AudioOutput")
                         ' Calls the stop handler directly with a chosen sender, so each guard can
                         ' be tried without ending the real output.
                         Dim Stopped = Sub(Sender As Object) CallPrivate(Presenter, "AudioOutput_PlaybackStopped", Sender, New StoppedEventArgs())

                         ' A sender that is not the current output must be ignored.
                         Stopped(New Object())
                         Presenter.GetType().GetField("IgnoreNextPlaybackStoppedEvent", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Presenter, True)
                         ' With the ignore flag set, a stop from the current output must be
                         ' ignored. The final stop below completes only if this call also used up
                         ' that flag.
                         Stopped(Output)
                         Presenter.GetType().GetField("KaraokeSwitchFadeActive", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Presenter, True)
                         ' During a switch fade, a stop from the current output must not complete
                         ' the entry.
                         Stopped(Output)
                         Pump(300)
                         ' After all three ignored stops and a short pump, the entry is still
                         ' Playing.
                         Assert.Equal("Playing", Status(Entry))

                         Presenter.GetType().GetField("KaraokeSwitchFadeActive", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Presenter, False)
                         ' With no guard left, a stop from the current output hands over and
                         ' completes the performance.
                         Stopped(Output)
                         Assert.True(PumpUntil(Function() Status(Entry) = "Completed", 2000))
                     End Using
                 End Sub)
    End Sub

End Class

Imports System.Windows.Forms
Imports KaraPlayer

''' <summary>
''' Fill music (jobs E1-E9) through the main window's own methods, on tone files the tests write.
''' </summary>
Public Class FillMusicTests

    ''' <summary>
    ''' Two tracks exercise both ways of getting artist and title. The WAV has no tags, so its name
    ''' "Wave Band - First Tone.wav" must be split at " - ". The MP3 is named "untitled", so its
    ''' tags must supply both. The text file is there to be left out.
    ''' </summary>
    <Fact>
    Public Sub ScanStoresEachFillTrackWithTagsAndLengthAndRescanDropsRemovedFiles()
        FreshDatabase()
        Dim Folder = NewFolder("fill")
        WriteTone(Path.Combine(Folder, "Wave Band - First Tone.wav"), 3)
        WriteTaggedMp3(Path.Combine(Folder, "untitled.mp3"), "Mp3 Band", "Tagged Tone", 2)
        File.WriteAllText(Path.Combine(Folder, "notes.txt"), "not audio")
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         ' Two rows, not three: notes.txt is not listed in the library grid.
                         Assert.Equal(2, DirectCast(GetPrivate(Presenter, "grdFillMusicFolderTracks"), DataGridView).Rows.Count)
                         ' The query joins three columns with "|", so the WAV row must read "Wave
                         ' Band|First Tone|3". That is the name split at " - ", and 66150 samples
                         ' at 22050 Hz, which is 3 seconds.
                         Assert.Equal("Wave Band|First Tone|3", QueryScalar("SELECT Artist || '|' || Title || '|' || DurationSeconds FROM FillMusicTracks WHERE FileName LIKE '%.wav'"))
                         Assert.Equal("Mp3 Band|Tagged Tone|2", QueryScalar("SELECT Artist || '|' || Title || '|' || DurationSeconds FROM FillMusicTracks WHERE FileName = 'untitled.mp3'"))

                         ' Once the file is gone, the rescan keeps its row with IsActive set to 0
                         ' instead of deleting it. The grid, down to one row, lists only active
                         ' tracks.
                         File.Delete(Path.Combine(Folder, "untitled.mp3"))
                         Scan(Presenter)
                         Assert.Equal(0L, CLng(QueryScalar("SELECT IsActive FROM FillMusicTracks WHERE FileName = 'untitled.mp3'")))
                         Assert.Equal(1, DirectCast(GetPrivate(Presenter, "grdFillMusicFolderTracks"), DataGridView).Rows.Count)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub FillFolderAndAutoStartAreKeptForTheNextStart()
        FreshDatabase()
        Dim Folder = NewFolder("fill")
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         ' Ticking the box is enough to save the setting. The wait pumps messages
                         ' for up to 5 s until the Settings row reads "1", instead of expecting
                         ' the row to be there at once.
                         DirectCast(GetPrivate(Presenter, "chkFillMusicAutoStart"), CheckBox).Checked = True
                         PumpUntil(Function() CStr(QueryScalar("SELECT SettingValue FROM Settings WHERE SettingName = 'FillMusicAutoStart'")) = "1", 5000)
                     End Using
                     ' LoadFillPresenter, unlike OpenFillPresenter, sets no folder and runs no
                     ' scan. The folder text and the ticked box can therefore come only from what
                     ' the first window saved.
                     Using Presenter = LoadFillPresenter()
                         Assert.Equal(Folder, DirectCast(GetPrivate(Presenter, "txtFillMusicFolder"), TextBox).Text)
                         Assert.True(DirectCast(GetPrivate(Presenter, "chkFillMusicAutoStart"), CheckBox).Checked)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub LibraryTracksAddedToTheLiveQueueAreKeptForTheShow()
        FreshDatabase()
        Dim Folder = FolderOfTones(3, 1)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         Dim Library = DirectCast(GetPrivate(Presenter, "grdFillMusicFolderTracks"), DataGridView)
                         Library.ClearSelection()
                         Library.Rows(0).Selected = True
                         Library.Rows(2).Selected = True
                         ' The handler is called directly with no sender, as a click would call
                         ' it; only the selected rows 0 and 2 are added.
                         CallPrivate(Presenter, "cmdFillMusicAddToPlaylist_Click", Nothing, EventArgs.Empty)

                         Assert.Equal(2, Queue(Presenter).Count)
                         ' The queue is stored as it changes: two active rows in
                         ' FillMusicLiveQueue, matching the two entries in memory.
                         Assert.Equal(2L, CLng(QueryScalar("SELECT COUNT(*) FROM FillMusicLiveQueue WHERE IsActive = 1")))
                     End Using
                     ' Applying the same recoverable show to a new window must rebuild the queue
                     ' from the stored rows.
                     Using Presenter = LoadFillPresenter()
                         CallPrivate(Presenter, "ApplyCurrentShow", DatabaseHelper.GetRecoverableShowSummary())
                         Assert.Equal(2, Queue(Presenter).Count)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub LiveQueueEditsAreSavedInTheirNewOrder()
        FreshDatabase()
        Dim Folder = FolderOfTones(3, 1)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         ' IDs come back in file name order, so the queue starts as IDs 0, 1, 2.
                         Dim IDs = QueueAllTracks(Presenter)
                         Dim Grid = DirectCast(GetPrivate(Presenter, "grdFillMusicCurrentPlaylist"), DataGridView)
                         ' Moving row 2 up swaps it with row 1, so 0,1,2 becomes 0,2,1.
                         ' SavedLiveQueue reads that order back from the database, not from the
                         ' grid.
                         SelectRow(Grid, 2)
                         CallPrivate(Presenter, "cmdFillMusicMovePlaylistTrackUp_Click", Nothing, EventArgs.Empty)
                         Assert.Equal({IDs(0), IDs(2), IDs(1)}, SavedLiveQueue())

                         ' Removing row 0 from 0,2,1 leaves 2,1, again as saved.
                         SelectRow(Grid, 0)
                         CallPrivate(Presenter, "cmdFillMusicRemoveFromPlaylist_Click", Nothing, EventArgs.Empty)
                         Assert.Equal({IDs(2), IDs(1)}, SavedLiveQueue())
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SavedPlaylistLoadsIntoTheLiveQueueInItsOrder()
        FreshDatabase()
        Dim Folder = FolderOfTones(3, 1)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         Dim IDs = LibraryTrackIDs()
                         ' The playlist order 2,0,1 differs from file name order, so a load that
                         ' sorted by name would not match.
                         Dim Order = {IDs(2), IDs(0), IDs(1)}
                         Dim PlaylistID = DatabaseHelper.SaveFillMusicPlaylistFromTrackIDs("Evening", Order.ToList(), False)
                         ' Refreshing with the new ID makes it the playlist the Load button then
                         ' acts on.
                         CallPrivate(Presenter, "RefreshFillMusicSavedPlaylists", PlaylistID)

                         ' With an empty live queue, Load replaces it without asking.
                         CallPrivate(Presenter, "cmdFillMusicLoadPlaylist_Click", Nothing, EventArgs.Empty)
                         Assert.Equal(Order, SavedLiveQueue())

                         ' Mode 2 appends to what is queued, giving 2,0,1 followed by 2,0,1 again.
                         CallPrivate(Presenter, "LoadFillMusicPlaylist", PlaylistID, 2)
                         Assert.Equal(Order.Concat(Order).ToArray(), SavedLiveQueue())
                         ' Mode 0 leaves the six queued entries as they are.
                         CallPrivate(Presenter, "LoadFillMusicPlaylist", PlaylistID, 0)
                         Assert.Equal(6, SavedLiveQueue().Length)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub SavedPlaylistsAreCreatedOverwrittenRenamedAndDeleted()
        FreshDatabase()
        ' No window is involved here. The library is filled straight from the three file paths,
        ' and the playlist calls work on the database alone.
        DatabaseHelper.SyncFillMusicTracksFromFiles(Directory.GetFiles(FolderOfTones(3, 1)).ToList())
        Dim IDs = LibraryTrackIDs()
        Dim PlaylistID = DatabaseHelper.SaveFillMusicPlaylistFromTrackIDs("Early", New List(Of Integer) From {IDs(0), IDs(1)}, False)
        ' Names clash regardless of case. With overwrite off, "early" is refused because "Early"
        ' already exists.
        Assert.Throws(Of InvalidOperationException)(Sub() DatabaseHelper.SaveFillMusicPlaylistFromTrackIDs("early", New List(Of Integer) From {IDs(2)}, False))

        ' With overwrite on, the same name keeps its ID, and its tracks are replaced in the new
        ' order 2,0.
        Assert.Equal(PlaylistID, DatabaseHelper.SaveFillMusicPlaylistFromTrackIDs("Early", New List(Of Integer) From {IDs(2), IDs(0)}, True))
        Assert.Equal({IDs(2), IDs(0)}, DatabaseHelper.GetFillMusicPlaylistTracks(PlaylistID, "").Select(Function(t) t.FillMusicTrackID).ToArray())

        ' Renaming keeps the ID, so Delete on the same ID removes the renamed playlist.
        DatabaseHelper.RenameFillMusicPlaylist(PlaylistID, "Late")
        Assert.Contains("Late", DatabaseHelper.GetFillMusicPlaylists().Select(Function(p) p.PlaylistName))
        DatabaseHelper.DeleteFillMusicPlaylist(PlaylistID)
        Assert.DoesNotContain("Late", DatabaseHelper.GetFillMusicPlaylists().Select(Function(p) p.PlaylistName))
    End Sub

    <Fact>
    Public Sub SaveDialogOpensOnTheInitialPlaylistNotTheFirst()
        FreshDatabase()
        ' A playlist with no tracks is enough for its name to be offered by the save dialog.
        DatabaseHelper.SaveFillMusicPlaylistFromTrackIDs("Party Mix", New List(Of Integer), False)
        RunOnSta(Sub()
                     ' The name dialog is modal, so this Timer, made on the same STA thread, ticks
                     ' inside the dialog's message loop. Once a form with the dialog's caption is
                     ' open, the timer stops itself and clicks the accept button, leaving the name
                     ' unedited.
                     Using Presenter = LoadFillPresenter(), Confirm As New Timer With {.Interval = 100}
                         AddHandler Confirm.Tick, Sub()
                                                      Dim Dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Save Live Fill Queue")
                                                      If Dialog Is Nothing Then Return
                                                      Confirm.Stop()
                                                      DirectCast(Dialog.AcceptButton, Button).PerformClick()
                                                  End Sub
                         Confirm.Start()
                         ' Accepting without edits must return the initial name passed in, "Party
                         ' Mix", rather than whichever saved playlist is listed first.
                         Assert.Equal("Party Mix", CallPrivate(Presenter, "AskForFillMusicPlaylistName", "Save Live Fill Queue", "", "Party Mix", True))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub FillPlaysPausesSkipsAndStopsByHand()
        FreshDatabase()
        ' Three tones of 3 s each, long enough that none ends during the clicks.
        Dim Folder = FolderOfTones(3, 3)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         ' Paths follows queue order, so Paths(0) is the first track to play.
                         Dim Paths = QueueAllTracks(Presenter).Select(Function(id) CStr(QueryScalar("SELECT FilePath FROM FillMusicTracks WHERE FillMusicTrackID = " & id))).ToList()
                         ' The first click plays the head of the queue. That track leaves the
                         ' queue and becomes CurrentFillMusicPath.
                         CallPrivate(Presenter, "cmdPlayFillMusic_Click", Nothing, EventArgs.Empty)
                         Assert.True(CBool(CallPrivate(Presenter, "IsFillMusicPlaying")))
                         Assert.Equal(Paths(0), GetPrivate(Presenter, "CurrentFillMusicPath"))

                         ' The same Play button pauses a playing track.
                         CallPrivate(Presenter, "cmdPlayFillMusic_Click", Nothing, EventArgs.Empty)
                         Assert.True(CBool(CallPrivate(Presenter, "IsFillMusicPaused")))

                         ' Skipping while paused loads the next track paused and takes it off the queue.
                         CallPrivate(Presenter, "cmdSkipFillMusic_Click", Nothing, EventArgs.Empty)
                         Assert.Equal(Paths(1), GetPrivate(Presenter, "CurrentFillMusicPath"))
                         Assert.True(CBool(CallPrivate(Presenter, "IsFillMusicLoaded")))
                         Assert.False(CBool(CallPrivate(Presenter, "IsFillMusicPlaying")))
                         Assert.Equal(Paths(2), GetPrivate(Presenter, "NextFillMusicPath"))
                         ' Only Paths(2) stays queued. The current track has left the queue, while
                         ' the one waiting as NextFillMusicPath is still listed.
                         Assert.Single(Queue(Presenter))

                         ' A second skip keeps it paused as well.
                         CallPrivate(Presenter, "cmdSkipFillMusic_Click", Nothing, EventArgs.Empty)
                         Assert.Equal(Paths(2), GetPrivate(Presenter, "CurrentFillMusicPath"))
                         Assert.False(CBool(CallPrivate(Presenter, "IsFillMusicPlaying")))

                         ' Stop unloads the track rather than pausing it.
                         CallPrivate(Presenter, "cmdStopFillMusic_Click", Nothing, EventArgs.Empty)
                         Assert.False(CBool(CallPrivate(Presenter, "IsFillMusicLoaded")))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub ASongMovedToTheFrontOfTheQueueIsTheOneSkippedTo()
        FreshDatabase()
        Dim Folder = FolderOfTones(3, 3)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         Dim Paths = QueueAllTracks(Presenter).Select(Function(id) CStr(QueryScalar("SELECT FilePath FROM FillMusicTracks WHERE FillMusicTrackID = " & id))).ToList()
                         CallPrivate(Presenter, "cmdPlayFillMusic_Click", Nothing, EventArgs.Empty)
                         ' The second click pauses, so the skip below runs on a paused player.
                         CallPrivate(Presenter, "cmdPlayFillMusic_Click", Nothing, EventArgs.Empty)

                         ' With Paths(0) loaded, the queue holds Paths(1) and Paths(2). Row 1 is
                         ' Paths(2), and moving it up puts it at the front.
                         SelectRow(DirectCast(GetPrivate(Presenter, "grdFillMusicCurrentPlaylist"), DataGridView), 1)
                         CallPrivate(Presenter, "cmdFillMusicMovePlaylistTrackUp_Click", Nothing, EventArgs.Empty)
                         ' The skip follows the edited queue, not the track that was waiting as
                         ' next before the move.
                         CallPrivate(Presenter, "cmdSkipFillMusic_Click", Nothing, EventArgs.Empty)
                         Assert.Equal(Paths(2), GetPrivate(Presenter, "CurrentFillMusicPath"))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub AFillTrackThatEndsStartsTheNextQueuedTrack()
        FreshDatabase()
        ' Two 1-s tones, so the first ends well inside the 4-s wait.
        Dim Folder = FolderOfTones(2, 1)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         QueueAllTracks(Presenter)
                         ' Starting directly takes the first queued track. The wait below needs a
                         ' different path that is also playing, so a player that only stopped does
                         ' not pass.
                         CallPrivate(Presenter, "StartNextRandomFillMusicTrack", False, False)
                         Dim First = CStr(GetPrivate(Presenter, "CurrentFillMusicPath"))

                         Assert.True(PumpUntil(Function() CStr(GetPrivate(Presenter, "CurrentFillMusicPath")) <> First AndAlso CBool(CallPrivate(Presenter, "IsFillMusicPlaying")), 4000))
                         ' By then both tracks have been taken from the queue.
                         Assert.Empty(Queue(Presenter))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub AFillTrackThatGoesQuietCrossfadesIntoTheNextWithoutStallingTheWindow()
        FreshDatabase()
        Dim Folder = NewFolder("fill")
        ' Track A is 1 s of tone followed by 6 s of silence, so it goes quiet long before its end;
        ' B is 4 s of tone.
        WriteTone(Path.Combine(Folder, "A - Quiet End.wav"), 1, 6)
        WriteTone(Path.Combine(Folder, "B - Next.wav"), 4)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         QueueAllTracks(Presenter)
                         CallPrivate(Presenter, "StartNextRandomFillMusicTrack", False, False)
                         ' The crossfade must begin within 3 s, well before A's 7 s are over.
                         Assert.True(PumpUntil(Function() CBool(GetPrivate(Presenter, "FillMusicCrossfadeActive")), 3000))

                         Dim Longest As Long = 0
                         ' Each pass times a single DoEvents call, and Longest keeps the slowest
                         ' one. A crossfade doing its work in one long block on this thread would
                         ' therefore show up as a stall of 1 s or more.
                         Assert.True(PumpUntil(Function()
                                                   Dim Tick = Stopwatch.StartNew()
                                                   Application.DoEvents()
                                                   Longest = Math.Max(Longest, Tick.ElapsedMilliseconds)
                                                   Return Not CBool(GetPrivate(Presenter, "FillMusicCrossfadeActive"))
                                               End Function, 6000))
                         ' When the crossfade flag clears, B must be the current track and
                         ' playing.
                         Assert.EndsWith("B - Next.wav", CStr(GetPrivate(Presenter, "CurrentFillMusicPath")))
                         Assert.True(CBool(CallPrivate(Presenter, "IsFillMusicPlaying")))
                         Assert.True(Longest < 1000, "The window stalled for " & Longest & " ms.")
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub ACrossfadeLeavesTheNextTrackAtTheFillVolume()
        FreshDatabase()
        ' The 50 percent setting is read when the window loads, so it has to be saved before the
        ' window opens.
        DatabaseHelper.SaveSettingValue("FillMusicPlaybackVolumePercent", "50")
        Dim Folder = NewFolder("fill")
        WriteTone(Path.Combine(Folder, "A - Quiet End.wav"), 1, 6)
        WriteTone(Path.Combine(Folder, "B - Next.wav"), 4)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         QueueAllTracks(Presenter)
                         CallPrivate(Presenter, "StartNextRandomFillMusicTrack", False, False)
                         Assert.True(PumpUntil(Function() CBool(GetPrivate(Presenter, "FillMusicCrossfadeActive")), 3000))
                         Assert.True(PumpUntil(Function() Not CBool(GetPrivate(Presenter, "FillMusicCrossfadeActive")), 6000))
                         Assert.EndsWith("B - Next.wav", CStr(GetPrivate(Presenter, "CurrentFillMusicPath")))
                         ' After the crossfade, B's reader sits at the fill volume: 50 percent as
                         ' 0.5, checked to three decimals.
                         Assert.Equal(0.5F, CSng(GetPrivate(Presenter, "FillMusicReader").Volume), 3)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub FillFadesOutForASongAndFadesBackInWhenTheSongEnds()
        FreshDatabase()
        ' Two 4-s tones. The autostart setting is saved before the window opens, so the window
        ' loads with it on.
        Dim Folder = FolderOfTones(2, 4)
        DatabaseHelper.SaveSettingValue("FillMusicAutoStart", "1")
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         QueueAllTracks(Presenter)
                         CallPrivate(Presenter, "cmdPlayFillMusic_Click", Nothing, EventArgs.Empty)

                         ' A karaoke start fades the fill out and stops it.
                         CallPrivate(Presenter, "BeginFillMusicFadeOutForKaraokeStart", 500)
                         ' The wait ends once the fade has stopped playback, and allows up to 3 s.
                         Assert.True(PumpUntil(Function() Not CBool(CallPrivate(Presenter, "IsFillMusicPlaying")), 3000))

                         ' The song's end starts the next queued track from silence and raises it
                         ' to the fill volume.
                         CallPrivate(Presenter, "StartAutoFillMusicIfRequired")
                         Assert.True(PumpUntil(Function() CBool(CallPrivate(Presenter, "IsFillMusicPlaying")), 5000))
                         ' The reader is fetched once and then polled, so both checks look at the
                         ' same track's volume.
                         Dim Reader = GetPrivate(Presenter, "FillMusicReader")
                         Dim Target = CSng(CallPrivate(Presenter, "GetFillMusicPlaybackVolumeScalar"))
                         ' Just after playback begins, the volume is still below the target
                         ' scalar, showing the track started low rather than at full level.
                         Assert.True(CSng(Reader.Volume) < Target)
                         ' It then rises to at least the target within 3 s.
                         Assert.True(PumpUntil(Function() CSng(Reader.Volume) >= Target, 3000))
                         ' One track played before the song and the other after it, so none is
                         ' left queued.
                         Assert.Empty(Queue(Presenter))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub IntakeImportCopiesNewFilesIntoTheLibraryAndAFailedImportCanBeClosed()
        FreshDatabase()
        ' The fill folder and the intake are separate, and the fill folder starts empty.
        Dim Folder = NewFolder("fill")
        Dim Intake = NewFolder("intake")
        WriteTone(Path.Combine(Intake, "Intake Band - New Tone.wav"), 1)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         Dim IntakeBox = DirectCast(GetPrivate(Presenter, "fillIntakePath"), TextBox)
                         ' The intake is chosen through this text box, which ImportFillIntake
                         ' reads.
                         IntakeBox.Text = Intake
                         Assert.Contains("Imported: 1", RunImportDialog(Presenter))
                         ' The copy goes into an "Imported Fill Music" folder inside the fill
                         ' folder, keeping the file name.
                         Assert.True(File.Exists(Path.Combine(Folder, "Imported Fill Music", "Intake Band - New Tone.wav")))
                         ' The copied file is also added to the library table, with artist and
                         ' title taken from its name, and the grid shows it as the only row.
                         Assert.Equal("Intake Band|New Tone", QueryScalar("SELECT Artist || '|' || Title FROM FillMusicTracks"))
                         Assert.Equal(1, DirectCast(GetPrivate(Presenter, "grdFillMusicFolderTracks"), DataGridView).Rows.Count)

                         ' An intake inside the import folder is refused; the dialog still closes.
                         IntakeBox.Text = Path.Combine(Folder, "Imported Fill Music")
                         Assert.Contains("Import could not finish", RunImportDialog(Presenter))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub FadeEnvelopeFollowsTheKaraokeClockAndNeverRisesAgain()
        ' The envelope type is not public. It is looked up by name and built with the True
        ' argument, which allows a non-public constructor.
        Dim EnvelopeType = GetType(frmPresenter).Assembly.GetType("KaraPlayer.FillTransitionEnvelope")
        Dim Envelope = Activator.CreateInstance(EnvelopeType, True)
        ' The clock counts down the seconds until karaoke audio starts: a 1 s fade that ends
        ' 0.5 s before it. The source holds one constant level, so each sample shows the gain.
        Dim Clock As Double? = 1.5
        ' Schedule takes a function, so the envelope reads Clock afresh on each Read, and the test
        ' can move the clock between reads.
        CallPrivate(Envelope, "Schedule", New Func(Of Double?)(Function() Clock), 1000, 500)
        Dim Source = NewFolder("envelope")
        ' A constant level of 16384, half of full scale, reads back as 0.5 in float samples. That
        ' is why LastGain doubles the sample.
        WriteTone(Path.Combine(Source, "level.wav"), 2, Level:=16384)
        ' Wrap puts the envelope between the file reader and the caller, so reading Output pulls
        ' samples through it.
        Dim Output = CallPrivate(Envelope, "Wrap", Activator.CreateInstance(GetType(frmPresenter).Assembly.GetType("NAudio.Wave.AudioFileReader"), Path.Combine(Source, "level.wav")))
        Dim LastGain = Function()
                           ' 400 bytes are 100 float samples. Only the last one is used, so it
                           ' shows the gain at the end of each read.
                           Dim Buffer(399) As Byte
                           Output.Read(Buffer, 0, Buffer.Length)
                           Return BitConverter.ToSingle(Buffer, Buffer.Length - 4) * 2
                       End Function

        ' At 1.5 s to go the fade has not begun, so the gain is 1.
        Assert.Equal(1.0F, LastGain(), 3)
        Clock = 1.0
        ' At 1.0 the fade is 0.5 s into its 1 s, so the gain is 0.5.
        Assert.Equal(0.5F, LastGain(), 3)
        Clock = 1.5
        ' Moving the clock back to 1.5 keeps the gain at 0.5: the envelope holds its lowest level
        ' instead of rising again.
        Assert.Equal(0.5F, LastGain(), 3)
        Clock = 0.5
        ' At 0.5 the fade has reached its end, so the output is silent.
        Assert.Equal(0.0F, LastGain(), 3)
        ' Reaching zero gain does not by itself mark the envelope complete. After one more read
        ' and a 400 ms pause, it is.
        Assert.False(CBool(GetPrivate(Envelope, "IsComplete")))
        LastGain()
        Threading.Thread.Sleep(400)
        Assert.True(CBool(GetPrivate(Envelope, "IsComplete")))
    End Sub

    <Fact>
    Public Sub NextTrackSkipsMissingFilesAndAStopAdvancesOnlyNearTheTrackEnd()
        FreshDatabase()
        ' Four 3-s tones. The stop handler below is given positions and lengths directly, 165 or
        ' 100 of 180 s, so the tones' real length does not decide the outcome.
        Dim Folder = FolderOfTones(4, 3)
        RunOnSta(Sub()
                     Using Presenter = OpenFillPresenter(Folder)
                         Dim IDs = QueueAllTracks(Presenter)
                         Dim Paths = IDs.Select(Function(id) CStr(QueryScalar("SELECT FilePath FROM FillMusicTracks WHERE FillMusicTrackID = " & id))).ToList()
                         ' Deleting the second queued file makes the next pick pass it over.
                         File.Delete(Paths(1))
                         CallPrivate(Presenter, "StartNextRandomFillMusicTrack", False, False)
                         ' After Paths(0) starts, the next track is Paths(2), because the missing
                         ' Paths(1) is skipped.
                         Assert.Equal(Paths(2), GetPrivate(Presenter, "NextFillMusicPath"))

                         ' A stop from an output that has been replaced is ignored.
                         CallPrivate(Presenter, "HandleFillMusicOutputPlaybackStopped", Nothing, Paths(0), TimeSpan.FromSeconds(170), TimeSpan.FromSeconds(180), New Object())
                         Assert.True(CBool(CallPrivate(Presenter, "IsFillMusicPlaying")))

                         ' Within 20 s of the end, a stop starts the next playable track.
                         CallPrivate(Presenter, "HandleFillMusicOutputPlaybackStopped", Nothing, Paths(0), TimeSpan.FromSeconds(165), TimeSpan.FromSeconds(180), GetPrivate(Presenter, "FillMusicOutput"))
                         Assert.Equal(Paths(2), GetPrivate(Presenter, "CurrentFillMusicPath"))
                         Assert.Single(Queue(Presenter))

                         ' Earlier, it only stops.
                         CallPrivate(Presenter, "HandleFillMusicOutputPlaybackStopped", Nothing, Paths(2), TimeSpan.FromSeconds(100), TimeSpan.FromSeconds(180), GetPrivate(Presenter, "FillMusicOutput"))
                         Assert.False(CBool(CallPrivate(Presenter, "IsFillMusicLoaded")))
                         Assert.Single(Queue(Presenter))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub IntakeKeepsIdenticalFilesAndNeverOverwritesADifferentOne()
        ' No database is needed, because the helper works on folders alone.
        Dim Library = NewFolder("fill")
        Dim Intake = NewFolder("intake")
        ' The subfolder checks that the intake's relative layout is kept below "Imported Fill
        ' Music".
        Directory.CreateDirectory(Path.Combine(Intake, "Sub"))
        WriteTone(Path.Combine(Intake, "Sub", "Same.wav"), 1)
        WriteTone(Path.Combine(Intake, "Clash.wav"), 1)
        Dim Helper = GetType(frmPresenter).Assembly.GetType("KaraPlayer.FillMusicIntakeHelper")

        ' Import is a shared member, so it is called on the type, and the result's counters are
        ' read by name.
        Dim First = CallPrivate(Helper, "Import", Intake, Library, Nothing)
        ' Both files are new on the first run.
        Assert.Equal(2, CInt(GetPrivate(First, "Added")))
        Assert.True(File.Exists(Path.Combine(Library, "Imported Fill Music", "Sub", "Same.wav")))

        ' Clash.wav is rewritten with 2 s of tone, so it now differs from its 1-s copy, while
        ' Sub/Same.wav is unchanged.
        WriteTone(Path.Combine(Intake, "Clash.wav"), 2)
        Dim Second = CallPrivate(Helper, "Import", Intake, Library, Nothing)
        ' The second run adds nothing. The identical file counts as existing, and the changed one
        ' gives one issue instead of a copy.
        Assert.Equal(0, CInt(GetPrivate(Second, "Added")))
        Assert.Equal(1, CInt(GetPrivate(Second, "Existing")))
        Assert.Single(DirectCast(GetPrivate(Second, "Issues"), List(Of String)))
        Assert.Single(DirectCast(GetPrivate(Second, "Paths"), List(Of String)))
        ' The sizes still differ, so the 1-s library copy was not replaced by the 2-s intake file.
        Assert.NotEqual(New FileInfo(Path.Combine(Intake, "Clash.wav")).Length, New FileInfo(Path.Combine(Library, "Imported Fill Music", "Clash.wav")).Length)
    End Sub

End Class

Friend Module FillMusicTestHelpers

    ''' <summary>A 16-bit mono WAV: a 440 Hz tone (or one constant level), then optional silence.</summary>
    Friend Sub WriteTone(FilePath As String, Seconds As Double, Optional QuietSeconds As Double = 0, Optional Level As Short = 0)
        ' At 22050 samples a second and 2 bytes a sample, 3 s of tone is 66150 samples and 132300
        ' data bytes.
        Const Rate As Integer = 22050
        Dim Loud = CInt(Seconds * Rate), Total = Loud + CInt(QuietSeconds * Rate)
        Using Writer As New BinaryWriter(File.Create(FilePath))
            ' The RIFF size counts the 36 header bytes after it plus the data bytes.
            Writer.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : Writer.Write(36 + Total * 2) : Writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            ' The fmt chunk is 16 bytes long: PCM format 1, one channel, the rate, Rate * 2 bytes
            ' a second, 2-byte blocks and 16 bits a sample. The 1S, 2S and 16S literals write
            ' two-byte fields, while plain Integers write four.
            Writer.Write(16) : Writer.Write(1S) : Writer.Write(1S) : Writer.Write(Rate) : Writer.Write(Rate * 2) : Writer.Write(2S) : Writer.Write(16S)
            Writer.Write(Text.Encoding.ASCII.GetBytes("data")) : Writer.Write(Total * 2)
            For I = 0 To Total - 1
                ' Samples at or past Loud are silent. Before that, each sample is either the
                ' constant Level or a 440 Hz sine peaking at 24000, inside the 32767 limit of a
                ' Short.
                Writer.Write(If(I >= Loud, 0S, If(Level <> 0, Level, CShort(Math.Sin(2 * Math.PI * 440 * I / Rate) * 24000))))
            Next
        End Using
    End Sub

    Friend Sub WriteTaggedMp3(FilePath As String, Artist As String, Title As String, Seconds As Integer)
        ' ffmpeg generates the sine and writes the artist and title tags into the MP3; volume=6
        ' raises its level. The quotes around the tag values let names with spaces through.
        Dim Info As New ProcessStartInfo("ffmpeg", $"-nostdin -loglevel error -y -f lavfi -i sine=frequency=440:duration={Seconds} -af volume=6 -metadata artist=""{Artist}"" -metadata title=""{Title}"" ""{FilePath}""") With {.UseShellExecute = False}
        Using Encoder = Process.Start(Info)
            ' The call blocks until the encoder exits, so the file is written before the caller
            ' scans it.
            Encoder.WaitForExit()
        End Using
    End Sub

    Friend Function FolderOfTones(Count As Integer, Seconds As Double) As String
        Dim Folder = NewFolder("fill")
        ' Names such as "Band 1 - Tone 1.wav" sort in the order they were numbered for
        ' single-digit counts, which LibraryTrackIDs relies on.
        For I = 1 To Count
            WriteTone(Path.Combine(Folder, $"Band {I} - Tone {I}.wav"), Seconds)
        Next
        Return Folder
    End Function

    ''' <summary>
    ''' Mono's WindowsFormsSynchronizationContext posts through one static control made on the
    ''' first UI thread of the process, so awaits and audio stop events of a later test's window
    ''' would go to a thread that has ended. While the window lives, they go to it.
    ''' </summary>
    Friend Function LoadFillPresenter() As frmPresenter
        Dim Presenter = LoadPresenter()
        ' The value PostAwaitsTo returns is kept and handed back to it when this window is
        ' disposed, so later windows do not post to a disposed one.
        Dim Previous = PostAwaitsTo(Presenter)
        AddHandler Presenter.Disposed, Sub() PostAwaitsTo(TryCast(Previous, Control))
        Return Presenter
    End Function

    ''' <summary>Opens the main window on a new show, with the fill folder chosen and scanned.</summary>
    Friend Function OpenFillPresenter(FillFolder As String) As frmPresenter
        Dim Presenter = LoadFillPresenter()
        ' A new show is started because the live queue is stored per show; ApplyCurrentShow then
        ' binds the window to it.
        DatabaseHelper.StartNewShow(DatabaseHelper.GetOrCreateVenue("Fill Test Venue"))
        CallPrivate(Presenter, "ApplyCurrentShow", DatabaseHelper.GetRecoverableShowSummary())
        ' As Browse does once a folder is picked.
        DirectCast(GetPrivate(Presenter, "txtFillMusicFolder"), TextBox).Text = FillFolder
        ' The folder is saved before the state update and the scan, because the scan reads the
        ' configured folder rather than the text box.
        CallPrivate(Presenter, "SaveFillMusicFolderReference", FillFolder)
        CallPrivate(Presenter, "UpdateFillMusicFolderState")
        Scan(Presenter)
        Return Presenter
    End Function

    Friend Sub Scan(Presenter As frmPresenter)
        ' The scan is asynchronous and its awaits come back to this thread, so messages are pumped
        ' until the task completes, for up to 20 s.
        Dim Scanning = DirectCast(CallPrivate(Presenter, "ScanConfiguredFillMusicFolderAsync"), Task)
        Assert.True(PumpUntil(Function() Scanning.IsCompleted, 20000))
    End Sub

    Friend Function PumpUntil(Condition As Func(Of Boolean), TimeoutMilliseconds As Integer) As Boolean
        Dim Clock = Stopwatch.StartNew()
        ' The condition is checked before the clock, so a condition that is already true returns
        ' at once, even with a timeout of 0.
        Do Until Condition()
            If Clock.ElapsedMilliseconds > TimeoutMilliseconds Then Return False
            ' DoEvents runs queued messages, timer ticks and posted continuations on this thread.
            Application.DoEvents()
            ' The 10 ms sleep keeps the loop from spinning between message batches.
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Friend Function Queue(Presenter As frmPresenter) As IList
        Return DirectCast(GetPrivate(Presenter, "CurrentFillMusicQueue"), IList)
    End Function

    Friend Function LibraryTrackIDs() As List(Of Integer)
        ' Sorting by FileName makes IDs(0), IDs(1) and so on follow the files' names, whatever
        ' order the database returns them in.
        Return DatabaseHelper.GetFillMusicTracks("", 100).OrderBy(Function(t) t.FileName).Select(Function(t) t.FillMusicTrackID).ToList()
    End Function

    ''' <summary>Loads every library track into the live queue, in file name order.</summary>
    Friend Function QueueAllTracks(Presenter As frmPresenter) As List(Of Integer)
        Dim IDs = LibraryTrackIDs()
        ' Each call saves a new playlist under a GUID name, because names must be unique
        ' regardless of case. It then loads that playlist with 1, the choice the tests use to fill
        ' an empty queue.
        CallPrivate(Presenter, "LoadFillMusicPlaylist", DatabaseHelper.SaveFillMusicPlaylistFromTrackIDs("All " & Guid.NewGuid().ToString("N"), IDs, False), 1)
        Return IDs
    End Function

    Friend Function SavedLiveQueue() As Integer()
        ' The queue is read from the database for the current recoverable show, so assertions see
        ' what was saved, in stored order.
        Dim ShowID = DatabaseHelper.GetRecoverableShowSummary().ShowID
        Return DatabaseHelper.GetFillMusicLiveQueue(ShowID).Select(Function(t) t.FillMusicTrackID).ToArray()
    End Function

    Friend Sub SelectRow(Grid As DataGridView, Index As Integer)
        ' Clearing first leaves exactly one selected row for the move and remove handlers to act
        ' on.
        Grid.ClearSelection()
        Grid.Rows(Index).Selected = True
    End Sub

    ''' <summary>
    ''' Runs the intake import and its modal dialog, closing the dialog once its Close button is
    ''' enabled; returns the dialog's text, or fails if the dialog never lets itself be closed.
    ''' </summary>
    Friend Function RunImportDialog(Presenter As frmPresenter) As String
        Dim Status As String = Nothing
        Dim Clock = Stopwatch.StartNew()
        ' The import dialog is modal, so this Timer, ticking inside its loop on the same thread,
        ' does the closing.
        Using Watcher As New Timer With {.Interval = 100}
            AddHandler Watcher.Tick, Sub()
                                         Dim Dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Import fill music")
                                         If Dialog Is Nothing Then Return
                                         ' The dialog's first Button is its Close button, which
                                         ' stays disabled while the import runs.
                                         Dim CloseButton = Dialog.Controls.OfType(Of Button)().First()
                                         If CloseButton.Enabled Then
                                             ' The status text is taken from the first TextBox
                                             ' before the click closes the dialog.
                                             Status = Dialog.Controls.OfType(Of TextBox)().First().Text
                                             CloseButton.PerformClick()
                                         ElseIf Clock.ElapsedMilliseconds > 15000 Then
                                             Watcher.Stop()
                                             Dialog.Hide()
                                         End If
                                     End Sub
            Watcher.Start()
            CallPrivate(Presenter, "ImportFillIntake", Nothing, EventArgs.Empty)
        End Using
        Assert.True(Status IsNot Nothing, "The import dialog could not be closed.")
        Return Status
    End Function

End Module

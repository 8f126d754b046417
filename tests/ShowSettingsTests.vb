Imports System.Windows.Forms
Imports KaraPlayer

Public Class ShowTests

    ''' <summary>
    ''' Set by ActiveShow, which each test in this class calls first, so values left by an earlier
    ''' test are replaced.
    ''' </summary>
    Private VenueID, ShowID, Track As Integer

    ''' <summary>An active show at the Crown with Alice singing and Bob waiting.</summary>
    Private Sub ActiveShow()
        FreshDatabase()
        Track = AddTrack("SF001", "Abba", "Waterloo")
        VenueID = DatabaseHelper.GetOrCreateVenue("The Crown")
        ShowID = DatabaseHelper.StartNewShow(VenueID)
        ' AddNewSingerToQueue returns the new queue entry's ID, which goes straight to
        ' MarkQueueEntryAsPlaying, so Alice's entry is playing. Bob's entry, added next and not
        ' marked, stays as added, and both count toward the two active singers the start-up test
        ' expects.
        DatabaseHelper.MarkQueueEntryAsPlaying(ShowID, DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, Track, "Alice"))
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, Track, "Bob")
    End Sub

    ''' <summary>
    ''' The show ID is bound as $p0, the name Sql gives its first extra value.
    ''' </summary>
    Private Function ShowStatus(Show As Integer) As String
        Return CStr(Sql("SELECT Status FROM Shows WHERE ShowID = $p0;", Show))
    End Function

    <Fact>
    Public Sub StartUpResumesTheActiveShowWithItsQueue()
        ActiveShow()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' The first start-up dialog is answered with its "Resume Previous Show"
                         ' button, and its text, kept in AllText, must report both queue entries.
                         Using Answers As New HostAnswers("Resume Previous Show")
                             CallPrivate(Presenter, "InitialiseShowAtStartup")
                             Assert.Contains("Active singers in queue: 2", Answers.AllText)
                         End Using
                         ' Resuming must make the database's show the presenter's current show and
                         ' load its two entries into the queue grid.
                         Assert.Equal(ShowID, CInt(GetPrivate(Presenter, "CurrentShowID")))
                         Assert.Equal(2, Grid(Presenter, "grdSingerQueue").Rows.Count)
                     End Using
                 End Sub)
        ' Checked after RunOnSta returns and the presenter is disposed: resuming must leave the
        ' show's status as it was.
        Assert.Equal("Active", ShowStatus(ShowID))
    End Sub

    <Fact>
    Public Sub AStartUpNewShowIsForTheVenueChosenAndAVenuePickerCancelResumesTheOldShow()
        ActiveShow()
        ' Fills the venue picker's search box and presses nothing, so the picker stays open and
        ' the answerer's next tick presses "Add New Venue" on it. "Create Venue" then goes to
        ' whichever dialog is open after that.
        Dim TypeVenue As Action(Of Form) = Sub(Picker) HostAnswers.Controls(Picker).OfType(Of TextBox)().First(Function(t) t.Name = "txtVenueSearch").Text = "The Anchor"
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' Choosing a new show and then cancelling the next dialog must fall back
                         ' to the old show, so CurrentShowID stays ShowID.
                         Using Answers As New HostAnswers("Start a New Show", "Cancel")
                             CallPrivate(Presenter, "InitialiseShowAtStartup")
                             Assert.True(Answers.AllAnswered)
                         End Using
                         Assert.Equal(ShowID, CInt(GetPrivate(Presenter, "CurrentShowID")))
                     End Using
                     ' A second presenter on the same database repeats start-up, and this time the
                     ' new venue is typed, added and created, so it must become the presenter's
                     ' current venue.
                     Using Presenter = LoadPresenter()
                         Using Answers As New HostAnswers("Start a New Show", TypeVenue, "Add New Venue", "Create Venue")
                             CallPrivate(Presenter, "InitialiseShowAtStartup")
                             Assert.True(Answers.AllAnswered, Answers.AllText)
                         End Using
                         Assert.Equal("The Anchor", CStr(GetPrivate(Presenter, "CurrentVenueName")))
                     End Using
                 End Sub)
        ' Only the completed second run closes the old show. The recoverable show is then the new
        ' one at The Anchor, whose queue starts empty rather than taking over Alice and Bob.
        Assert.Equal("Closed", ShowStatus(ShowID))
        Dim Recovered = DatabaseHelper.GetRecoverableShowSummary()
        Assert.Equal("The Anchor", Recovered.VenueName)
        Assert.Equal(0, Recovered.ActiveQueueCount)
    End Sub

    ''' <summary>
    ''' Raises the window's private FormClosing handler as a user close, pressing Answer on the
    ''' dialog it opens. Returns True when the handler left Cancel at False, meaning the window
    ''' would close. Each call loads a new presenter on the current show, so successive calls see
    ''' the database state the previous call left.
    ''' </summary>
    Private Function CloseWindow(Answer As String) As Boolean
        Dim Closing As New FormClosingEventArgs(CloseReason.UserClosing, False)
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         Using Answers As New HostAnswers(Answer)
                             CallPrivate(Presenter, "frmPresenter_FormClosing", Presenter, Closing)
                             Assert.True(Answers.AllAnswered)
                         End Using
                     End Using
                 End Sub)
        ' Closing was captured by the lambda, so the handler's change to Cancel can be read here
        ' after RunOnSta returns.
        Return Not Closing.Cancel
    End Function

    <Fact>
    Public Sub ClosingLeavesTheShowToResumeOrEndsIt()
        ActiveShow()
        ' Returning to the program cancels the close and must leave Alice's entry playing.
        Assert.False(CloseWindow("Return to KaraPlayer"))
        Assert.Equal("Playing", CStr(Sql("SELECT Status FROM QueueEntries WHERE SingerName = 'Alice';")))

        ' Leaving the show active lets the window close, marks the playing entry Interrupted and
        ' keeps the show recoverable.
        Assert.True(CloseWindow("Leave Show Active and Close KaraPlayer"))
        Assert.Equal("Interrupted", CStr(Sql("SELECT Status FROM QueueEntries WHERE SingerName = 'Alice';")))
        Assert.Equal(ShowID, DatabaseHelper.GetRecoverableShowSummary().ShowID)

        ' Ending the show closes it, after which no recoverable show is found.
        Assert.True(CloseWindow("End Show and Close KaraPlayer"))
        Assert.Equal("Closed", ShowStatus(ShowID))
        Assert.False(DatabaseHelper.GetRecoverableShowSummary().ShowFound)
    End Sub

End Class

Public Class SettingsTests

    ''' <summary>
    ''' The indexer by name looks only at the Settings tab's direct child controls, not at nested
    ''' ones.
    ''' </summary>
    Private Function Panel(Presenter As frmPresenter, Name As String) As Control
        Return DirectCast(GetPrivate(Presenter, "tabSettings"), TabPage).Controls(Name)
    End Function

    Private Sub Choose(Presenter As frmPresenter, ComboName As String, ItemText As String)
        Dim Combo As ComboBox = DirectCast(GetPrivate(Presenter, ComboName), ComboBox)
        ' Selects the first item whose text starts with ItemText. First throws if no item does, so
        ' a renamed item fails the test here rather than at a later assertion.
        Combo.SelectedItem = Combo.Items.Cast(Of Object)().First(Function(i) i.ToString().StartsWith(ItemText))
    End Sub

    <Fact>
    Public Sub TheDarkThemeIsSavedAndRepaintsTheSettings()
        FreshDatabase()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Choose(Presenter, "cboKaraPlayerThemeMode", "Dark")
                         ' The apply handler is expected to repaint the Settings tab with the
                         ' Management palette of the newly chosen mode.
                         Click(Presenter, "cmdApplyKaraPlayerThemeMode_Click")
                         Assert.Equal(KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management).WindowBackColour, DirectCast(GetPrivate(Presenter, "tabSettings"), TabPage).BackColor)
                     End Using
                 End Sub)
        ' The mode is stored under its enumeration name, and the shared theme manager must switch
        ' to it.
        Assert.Equal("DarkPresenter", DatabaseHelper.GetSettingValue("KaraPlayerThemeMode"))
        Assert.Equal(KaraPlayerThemeMode.DarkPresenter, KaraPlayerThemeManager.CurrentThemeMode)
        ' CurrentThemeMode is set through the type and outlives this test, so it is put back to
        ' light for the tests that follow.
        KaraPlayerThemeManager.CurrentThemeMode = KaraPlayerThemeMode.ModernLight
    End Sub

    <Fact>
    Public Sub EachThemeModeHasItsOwnPaletteAndAnUnknownSavedModeLoadsLight()
        Dim Colours As New Dictionary(Of KaraPlayerThemeMode, Drawing.Color)
        ' Each mode is made current in turn and its Management window colour recorded. For Hybrid,
        ' the Live area must also take the dark colour, while its Management area must match
        ' light, as checked below.
        For Each Mode In {KaraPlayerThemeMode.ModernLight, KaraPlayerThemeMode.DarkPresenter, KaraPlayerThemeMode.Hybrid}
            KaraPlayerThemeManager.CurrentThemeMode = Mode
            Colours(Mode) = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management).WindowBackColour
            If Mode = KaraPlayerThemeMode.Hybrid Then Assert.Equal(Colours(KaraPlayerThemeMode.DarkPresenter), KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Live).WindowBackColour)
        Next
        Assert.NotEqual(Colours(KaraPlayerThemeMode.ModernLight), Colours(KaraPlayerThemeMode.DarkPresenter))
        Assert.Equal(Colours(KaraPlayerThemeMode.ModernLight), Colours(KaraPlayerThemeMode.Hybrid))

        FreshDatabase()
        ' Stored in lower case, which the test expects not to match DarkPresenter: loading falls
        ' back to ModernLight and rewrites the setting with the exact name.
        DatabaseHelper.SaveSettingValue("KaraPlayerThemeMode", "darkpresenter")
        RunOnSta(Sub()
                     ' Loading the presenter is all that is needed, and it is disposed at once.
                     Using Presenter = LoadPresenter()
                     End Using
                 End Sub)
        Assert.Equal(KaraPlayerThemeMode.ModernLight, KaraPlayerThemeManager.CurrentThemeMode)
        Assert.Equal("ModernLight", DatabaseHelper.GetSettingValue("KaraPlayerThemeMode"))
    End Sub

    <Fact>
    Public Sub ABackupHoldsTheDatabaseAndARestoreBringsItBack()
        FreshDatabase()
        Dim Folder As String = NewFolder("backups")
        ' The backup is written to this folder, where the test finds it by its .karabackup
        ' extension.
        DatabaseHelper.SaveDefaultBackupFolder(Folder)
        Dim Venue As Integer = DatabaseHelper.GetOrCreateVenue("The Crown")
        Dim Show As Integer = DatabaseHelper.StartNewShow(Venue)
        DatabaseHelper.AddNewSingerToQueue(Show, Venue, AddTrack("SF001", "Abba", "Waterloo"), "Alice")
        RunOnSta(Sub()
                     Using Presenter = LoadPresenterWithShow()
                         ' Presses "Create Backup" on the confirmation and then "OK" on the
                         ' success message.
                         Using Answers As New HostAnswers("Create Backup", "OK")
                             Click(Presenter, "cmdBackupKaraPlayer_Click")
                             Assert.Contains("backup created successfully", Answers.AllText)
                         End Using
                     End Using
                 End Sub)
        ' Single throws unless exactly one backup file was written.
        Dim Backup As String = Directory.GetFiles(Folder, "*.karabackup").Single()
        ' ValidateKaraPlayerBackup returns an empty string for a valid file and the reason text
        ' otherwise.
        Assert.Equal("", DatabaseHelper.ValidateKaraPlayerBackup(Backup))

        ' Both changes come after the backup, so the restore must undo them: Alice's name comes
        ' back and the closed show is recoverable again.
        Sql("UPDATE Singers SET DisplayName = 'Changed';")
        DatabaseHelper.CloseShow(Show)
        Assert.True(DatabaseHelper.RestoreKaraPlayerBackup(Backup).Success)
        Assert.Equal("Alice", CStr(Sql("SELECT DisplayName FROM Singers;")))
        Assert.Equal(Show, DatabaseHelper.GetRecoverableShowSummary().ShowID)
    End Sub

    <Fact>
    Public Sub OnlyAKaraPlayerDatabaseIsAcceptedAsABackup()
        FreshDatabase()
        Dim Folder As String = NewFolder("notbackups")
        ' Two files with the backup extension that must both be refused: plain text, and an SQLite
        ' database holding only a Settings table.
        Dim Text As String = Path.Combine(Folder, "notes.karabackup")
        File.WriteAllText(Text, "not a database")
        Dim OtherDatabase As String = Path.Combine(Folder, "other.karabackup")
        Using Connection As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & OtherDatabase)
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "CREATE TABLE Settings (SettingName TEXT);"
                Command.ExecuteNonQuery()
            End Using
        End Using
        ' Microsoft.Data.Sqlite keeps pooled connections open after disposal, so clearing the
        ' pools releases the file before the program opens it.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        Assert.NotEqual("", DatabaseHelper.ValidateKaraPlayerBackup(Text))
        Assert.Contains("not recognised", DatabaseHelper.ValidateKaraPlayerBackup(OtherDatabase))
        Assert.False(DatabaseHelper.RestoreKaraPlayerBackup(OtherDatabase).Success)
        ' The refused restore must leave the live database with its Singers table.
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM sqlite_master WHERE name = 'Singers';")))
    End Sub

    <Fact>
    Public Sub TheNextSingerModeIsSavedAndShownWhenSettingsOpens()
        FreshDatabase()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Choose(Presenter, "cboCallNextSingerMode", "Ask")
                         Using Answers As New HostAnswers("OK")
                             Click(Presenter, "cmdApplyCallNextSingerMode_Click")
                             Assert.True(Answers.AllAnswered)
                         End Using
                         ' The apply handler shows one message, answered with "OK", and must store
                         ' the mode.
                         Assert.Equal("Ask", DatabaseHelper.GetCallNextSingerMode())

                         ' Saved straight to the database, so the combo box and status label can
                         ' show Off only if opening the Settings tab reloads them.
                         DatabaseHelper.SaveCallNextSingerMode("Off")
                         ShowTab(Presenter, "tabSettings")
                         Assert.StartsWith("Off", DirectCast(GetPrivate(Presenter, "cboCallNextSingerMode"), ComboBox).SelectedItem.ToString())
                         Assert.Contains("Off", DirectCast(GetPrivate(Presenter, "lblCallNextSingerModeStatus"), Label).Text)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub ResettingTheLiveLayoutSavesTheDefaultSplitterPositions()
        FreshDatabase()
        ' A non-default bottom ratio, written with a full stop as the invariant culture writes it.
        DatabaseHelper.SaveSettingValue("LiveLayout_Bottom", "0.2000")
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' Applied first so the reset has stored positions to replace.
                         CallPrivate(Presenter, "ApplyInitialLiveSplitterPositions")
                         Using Answers As New HostAnswers("OK")
                             Click(Presenter, "cmdResetLiveLayout_Click")
                             Assert.True(Answers.AllAnswered)
                         End Using
                     End Using
                 End Sub)
        ' Parsed with the invariant culture to match how the value is stored. The reset must leave
        ' a default between 0.66 and 0.7 in place of 0.2.
        Assert.InRange(Double.Parse(DatabaseHelper.GetSettingValue("LiveLayout_Bottom"), Globalization.CultureInfo.InvariantCulture), 0.66, 0.7)
    End Sub

    <Fact>
    Public Sub AudioOutputsAreSavedAndTheTestToneEndsCleanly()
        FreshDatabase()
        Dim Faults As New List(Of Exception)
        ' Collects faults from tasks whose exceptions were not observed; the event is raised when
        ' such a task is finalised.
        Dim Unobserved As EventHandler(Of UnobservedTaskExceptionEventArgs) = Sub(s, e) Faults.Add(e.Exception)
        AddHandler TaskScheduler.UnobservedTaskException, Unobserved
        Try
            RunOnSta(Sub()
                         Using Presenter = LoadPresenter()
                             Click(Presenter, "cmdApplyAudioOutputSettings_Click")
                             Click(Presenter, "cmdTestKaraokeAudioOutput_Click")
                             ' The test tone runs in the background, and this flag is set while it
                             ' plays.
                             Assert.True(CBool(GetPrivate(Presenter, "AudioOutputTestInProgress")))
                             Dim Deadline As DateTime = DateTime.Now.AddSeconds(10)
                             ' Pumps messages for up to ten seconds so that work posted back to
                             ' this thread can run and clear the flag.
                             Do While CBool(GetPrivate(Presenter, "AudioOutputTestInProgress")) AndAlso DateTime.Now < Deadline
                                 Application.DoEvents()
                                 Threading.Thread.Sleep(20)
                             Loop
                             Assert.False(CBool(GetPrivate(Presenter, "AudioOutputTestInProgress")))
                             Assert.Equal("", DirectCast(GetPrivate(Presenter, "lblAudioOutputSettingsStatus"), Label).Text)
                         End Using
                     End Sub)
            ' The pause lets remaining background work end. Collecting, waiting for finalisers and
            ' collecting again finalises any dropped task, so an unobserved fault raises the event
            ' before Faults is checked.
            Threading.Thread.Sleep(500)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            Assert.Empty(Faults)
        Finally
            ' The event is static, so the handler is removed even when an assertion fails, keeping
            ' later tests' faults out of this list.
            RemoveHandler TaskScheduler.UnobservedTaskException, Unobserved
        End Try
        ' With the controls left untouched, applying must save the default device choices under
        ' these names.
        Assert.Equal("DEFAULT", DatabaseHelper.GetSettingValue("KaraokeAudioOutputDevice"))
        Assert.Equal("SAME_AS_KARAOKE", DatabaseHelper.GetSettingValue("FillMusicAudioOutputDevice"))
    End Sub

    <Fact>
    Public Sub FactoryResetNeedsTheExactPhraseAndMovesTheDatabaseAside()
        FreshDatabase()
        DatabaseHelper.GetOrCreateVenue("The Crown")
        Dim Confirmed As New List(Of Boolean)
        ' For each phrase, builds a dialog action that types the phrase into the dialog's only
        ' text box. It then presses Factory Reset if that button is enabled, and otherwise closes
        ' the dialog, which counts as not confirmed.
        Dim TypePhrase As Func(Of String, Action(Of Form)) =
            Function(Phrase) Sub(Dialog)
                                 HostAnswers.Controls(Dialog).OfType(Of TextBox)().Single().Text = Phrase
                                 Dim Reset As Button = HostAnswers.Controls(Dialog).OfType(Of Button)().First(Function(b) b.Text = "Factory Reset")
                                 If Reset.Enabled Then Reset.PerformClick() Else Dialog.Close()
                             End Sub
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' The lower-case phrase is expected to leave the button disabled, and the
                         ' upper-case one with surrounding spaces to enable it.
                         For Each Phrase In {"factory reset", " FACTORY RESET "}
                             Using Answers As New HostAnswers(TypePhrase(Phrase))
                                 Confirmed.Add(CBool(CallPrivate(Presenter, "ShowFactoryResetKaraPlayerConfirmation")))
                             End Using
                         Next
                     End Using
                 End Sub)
        ' Compared item by item: only the second phrase confirms.
        Assert.Equal({False, True}, Confirmed)

        ' Returns the moved file's path inside a Factory Reset Backups folder. The live database
        ' is then expected to hold no venues, while the moved file still holds The Crown.
        Dim MovedAside As String = DatabaseHelper.MoveDatabaseAsideForFactoryReset()
        Assert.Equal("Factory Reset Backups", Path.GetFileName(Path.GetDirectoryName(MovedAside)))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM Venues;")))
        Using Connection As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & MovedAside)
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT VenueName FROM Venues;"
                Assert.Equal("The Crown", CStr(Command.ExecuteScalar()))
            End Using
        End Using
        ' Releases the pooled connection to the moved file.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
    End Sub

    <Fact>
    Public Sub SettingsPanelsFollowTheTabWidthWithoutBeingScaledTwice()
        FreshDatabase()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' At both widths, each panel must equal the preferred width the presenter
                         ' computes for that size, and the theme panel must end left of the backup
                         ' panel so the two do not overlap.
                         For Each Width In {1280, 1920}
                             Presenter.Size = New Drawing.Size(Width, 1000)
                             Dim Preferred As Integer = CInt(CallPrivate(Presenter, "GetSettingsPanelPreferredWidth"))
                             For Each Name In {"grpThemeSettings", "grpBackupRestoreSettings"}
                                 Assert.Equal(Preferred, Panel(Presenter, Name).Width)
                             Next
                             Assert.True(Panel(Presenter, "grpThemeSettings").Right < Panel(Presenter, "grpBackupRestoreSettings").Left)
                         Next
                     End Using
                 End Sub)
    End Sub

End Class

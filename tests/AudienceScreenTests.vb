Imports System.Drawing
Imports System.Windows.Forms
Imports KaraPlayer

''' <summary>
''' The audience screen jobs (D1-D6) through the presenter's own handlers. The audience form runs
''' on the presenter's thread under Mono, so each test pumps that thread's messages while the
''' audience host applies what it was posted.
''' </summary>
Public Class AudienceScreenTests

    ''' <summary>
    ''' Heading, blank line, singer, blank line, song title, joined with the platform newline; this
    ''' is the exact main-screen text expected for the show SeedShow creates, so it must change
    ''' together with that singer and track.
    ''' </summary>
    Private Shared ReadOnly NextSingerText As String = String.Join(Environment.NewLine, "NEXT SINGER", "", "Alex", "", "Bohemian Rhapsody")

    ''' <summary>A fresh database with a running show at "The Crown" and Alex waiting to sing one song.</summary>
    Private Shared Function SeedShow() As Integer
        FreshDatabase()
        Dim VenueID As Integer = DatabaseHelper.GetOrCreateVenue("The Crown")
        Dim ShowID As Integer = DatabaseHelper.StartNewShow(VenueID)
        Dim TrackID As Integer
        Using Connection = DatabaseHelper.GetConnection()
            Using Command = Connection.CreateCommand()
                ' The normalised columns are written as upper-case literals beside the
                ' parameterised display values, and last_insert_rowid in the same command returns
                ' the new track's ID for the queue entry below.
                Command.CommandText = "INSERT INTO Tracks(DiscCode, Artist, Title, NormalisedDiscCode, NormalisedArtist, NormalisedTitle) VALUES ($Disc, $Artist, $Title, 'SF001', 'QUEEN', 'BOHEMIAN RHAPSODY'); SELECT last_insert_rowid();"
                Command.Parameters.AddWithValue("$Disc", "SF001")
                Command.Parameters.AddWithValue("$Artist", "Queen")
                Command.Parameters.AddWithValue("$Title", "Bohemian Rhapsody")
                TrackID = Convert.ToInt32(Command.ExecuteScalar())
            End Using
        End Using
        DatabaseHelper.AddNewSingerToQueue(ShowID, VenueID, TrackID, "Alex")
        ' Only the venue-online QR test uses the returned venue ID, for its venue-keyed settings;
        ' the other callers ignore it.
        Return VenueID
    End Function

    ''' <summary>Creates the main window and resumes the running show in it, as start-up does.</summary>
    Private Shared Function LoadRunningShow() As frmPresenter
        Dim Presenter As frmPresenter = LoadPresenter()
        ' The running show is taken from GetRecoverableShowSummary, so the presenter opens with
        ' the seeded queue and Alex as the next singer.
        CallPrivate(Presenter, "ApplyCurrentShow", DatabaseHelper.GetRecoverableShowSummary())
        Return Presenter
    End Function

    ''' <summary>Runs this thread's messages and timers for a while, as its message loop would.</summary>
    Private Shared Sub Pump(Optional Milliseconds As Integer = 300)
        ' The loop runs at least once and sleeps 5 ms between DoEvents calls, so Windows Forms
        ' timers and posted calls on this thread get to run; the 300 ms default leaves time for
        ' the audience host to apply what it was posted.
        Dim Clock = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop While Clock.ElapsedMilliseconds < Milliseconds
    End Sub

    Private Shared Function FindAudienceForm() As frmAudienceDisplay
        ' Hidden and disposed audience forms are skipped and the newest match wins, so Nothing
        ' comes back when no audience screen is showing, which OpenAudienceScreen then asserts
        ' against.
        Return Application.OpenForms.OfType(Of frmAudienceDisplay)().LastOrDefault(Function(f) Not f.IsDisposed AndAlso f.Visible)
    End Function

    ''' <summary>Clicks Open Audience Screen and returns the audience window once it is shown.</summary>
    Private Shared Function OpenAudienceScreen(Presenter As frmPresenter) As frmAudienceDisplay
        ' The handler is invoked by name with the presenter as sender, as the button's Click event
        ' would call it.
        CallPrivate(Presenter, "cmdShowAudience_Click", Presenter, EventArgs.Empty)
        Pump()
        Dim Audience = FindAudienceForm()
        Assert.NotNull(Audience)
        Return Audience
    End Function

    Private Shared Sub Click(Presenter As frmPresenter, Handler As String)
        ' Every Click pumps afterwards, so the assertions that follow see what the audience form
        ' applied, not only the presenter's own state.
        CallPrivate(Presenter, Handler, Presenter, EventArgs.Empty)
        Pump()
    End Sub

    Private Shared Function MainScreenLabel(Audience As frmAudienceDisplay) As Label
        Return DirectCast(GetPrivate(Audience, "lblDynamicIdleMessage"), Label)
    End Function

    Private Shared Function TickerText(Audience As frmAudienceDisplay) As String
        Return DirectCast(GetPrivate(Audience, "lblDynamicTicker"), Label).Text
    End Function

    Private Shared Function ShownMainScreenText(Audience As frmAudienceDisplay) As String
        Dim Label = MainScreenLabel(Audience)
        ' A hidden label counts as an empty string, so "" covers both cleared text and a main
        ' screen that shows nothing.
        Return If(Label.Visible, Label.Text, "")
    End Function

    Private Shared Sub CloseAudienceScreen(Presenter As frmPresenter)
        ' The host is read from the presenter's AudienceDisplay field and may already be Nothing,
        ' for example after Escape has closed it; pumping lets the close finish before the
        ' presenter is disposed.
        Dim Host = GetPrivate(Presenter, "AudienceDisplay")
        If Host IsNot Nothing Then CallPrivate(Host, "Close")
        Pump()
    End Sub

    ' D1 -----------------------------------------------------------------------------------------

    <Fact>
    Public Sub AudienceScreenOpensOnTheScreenAndClosesWithEscape()
        ' The database is seeded on the test thread before RunOnSta; the forms themselves are
        ' built and used only inside the STA callback.
        SeedShow()
        RunOnSta(Sub()
                     Using Presenter = LoadRunningShow()
                         Dim Audience = OpenAudienceScreen(Presenter)

                         ' One screen under Xvfb: the audience window falls back to the primary one.
                         Assert.Equal(Screen.PrimaryScreen.Bounds, Audience.Bounds)
                         ' While the audience screen is open, the toggle button offers to close
                         ' it.
                         Assert.Equal("Close Audience Screen", DirectCast(GetPrivate(Presenter, "cmdShowAudience"), Button).Text)
                         ' The ticker line is built as singer, dash, song title, "by" and artist
                         ' from the seeded queue entry and track.
                         Assert.Equal("NEXT: Alex - Bohemian Rhapsody by Queen", TickerText(Audience))

                         ' ProcessCmdKey is called directly with an empty Message and the Escape
                         ' key, as a key press would reach it; the pump that follows lets the
                         ' close run through.
                         CallPrivate(Audience, "ProcessCmdKey", New Message(), Keys.Escape)
                         Pump()

                         ' After Escape the form is disposed, the presenter has dropped its
                         ' reference to the host, and the button caption is back to open.
                         Assert.True(Audience.IsDisposed)
                         Assert.Null(GetPrivate(Presenter, "AudienceDisplay"))
                         Assert.Equal("Open Audience Screen", DirectCast(GetPrivate(Presenter, "cmdShowAudience"), Button).Text)
                     End Using
                 End Sub)
    End Sub

    ' D2 -----------------------------------------------------------------------------------------

    <Fact>
    Public Sub MainScreenShowsNextSingerThenMessageThenClears()
        SeedShow()
        RunOnSta(Sub()
                     Using Presenter = LoadRunningShow()
                         Dim Audience = OpenAudienceScreen(Presenter)
                         ' A newly opened screen shows nothing on the main label until the
                         ' operator chooses something.
                         Assert.Equal("", ShownMainScreenText(Audience))

                         Click(Presenter, "cmdShowNextSinger_Click")
                         Assert.Equal(NextSingerText, ShownMainScreenText(Audience))

                         ' The message is made live first, because Show Message displays the
                         ' current live message; after the click the same button reads Hide
                         ' Message.
                         CallPrivate(Presenter, "SetCurrentAudienceMessage", "Happy hour until 9pm")
                         Click(Presenter, "cmdShowAudienceMessage_Click")
                         Assert.Equal("Happy hour until 9pm", ShownMainScreenText(Audience))
                         Assert.Equal("Hide Message", DirectCast(GetPrivate(Presenter, "cmdShowAudienceMessage"), Button).Text)

                         ' Clear empties both the main screen and the ticker, not only the main
                         ' screen.
                         Click(Presenter, "cmdClearAudienceMainScreen_Click")
                         Assert.Equal("", ShownMainScreenText(Audience))
                         Assert.Equal("", TickerText(Audience))

                         ' The cleared ticker stays empty on later refreshes until a next singer is shown.
                         CallPrivate(Presenter, "RefreshAudienceOutputState")
                         Pump()
                         Assert.Equal("", TickerText(Audience))
                         Click(Presenter, "cmdShowNextSinger_Click")
                         Assert.Equal("NEXT: Alex - Bohemian Rhapsody by Queen", TickerText(Audience))
                         CloseAudienceScreen(Presenter)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub NextSingerAlternatesWithTheLiveMessageUntilTheMessageGoes()
        SeedShow()
        RunOnSta(Sub()
                     Using Presenter = LoadRunningShow()
                         Dim Audience = OpenAudienceScreen(Presenter)
                         ' The alternation timer is read from the presenter so the test can check
                         ' that it is running and its interval.
                         Dim Timer = DirectCast(GetPrivate(Presenter, "tmrAudienceMainScreenAlternate"), Timer)
                         CallPrivate(Presenter, "SetCurrentAudienceMessage", "Happy hour until 9pm")

                         ' With a live message, Show Next Singer starts on the singer and flips every 5 s.
                         Click(Presenter, "cmdShowNextSinger_Click")
                         Assert.True(Timer.Enabled)
                         Assert.Equal(5000, Timer.Interval)
                         Assert.Equal(NextSingerText, ShownMainScreenText(Audience))
                         ' Each direct call to the Tick handler stands in for one 5 s interval:
                         ' the first call swaps to the message, the second swaps back to the
                         ' singer.
                         Click(Presenter, "tmrAudienceMainScreenAlternate_Tick")
                         Assert.Equal("Happy hour until 9pm", ShownMainScreenText(Audience))
                         Click(Presenter, "tmrAudienceMainScreenAlternate_Tick")
                         Assert.Equal(NextSingerText, ShownMainScreenText(Audience))

                         ' Without a message the next singer stays up and the alternation stops.
                         CallPrivate(Presenter, "SetCurrentAudienceMessage", "")
                         Click(Presenter, "tmrAudienceMainScreenAlternate_Tick")
                         Assert.False(Timer.Enabled)
                         Assert.Equal(NextSingerText, ShownMainScreenText(Audience))
                         CloseAudienceScreen(Presenter)
                     End Using
                 End Sub)
    End Sub

    ' D3 -----------------------------------------------------------------------------------------

    <Fact>
    Public Sub SavedMessageIsKeptAndClickingOneMakesItLive()
        SeedShow()
        RunOnSta(Sub()
                     Using Presenter = LoadRunningShow()
                         Dim Editor = DirectCast(GetPrivate(Presenter, "txtAudienceMessageEditor"), TextBox)
                         Dim List = DirectCast(GetPrivate(Presenter, "lstAudienceMessages"), ListBox)
                         ' The second message carries leading and trailing spaces to show that
                         ' saving trims them.
                         For Each Message In {"Happy hour until 9pm", "  Welcome to The Crown  "}
                             Editor.Text = Message
                             Click(Presenter, "cmdSaveNewAudienceMessage_Click")
                         Next
                         ' The last saved message is live, trimmed, and kept as the current setting.
                         Assert.Equal("Welcome to The Crown", DatabaseHelper.GetSettingValue("CurrentAudienceMessage"))
                         ' The newest saved message is selected at index 1, after the first one,
                         ' following save order.
                         Assert.Equal(1, List.SelectedIndex)

                         ' Only the selection is changed here, with no click and no pump, and the
                         ' live setting follows at once.
                         List.SelectedIndex = 0
                         Assert.Equal("Happy hour until 9pm", DatabaseHelper.GetSettingValue("CurrentAudienceMessage"))

                         ' Update replaces the selected message where it stands, so it stays first
                         ' in the list, and the live setting takes the new text.
                         Editor.Text = "Happy hour until 10pm"
                         Click(Presenter, "cmdUpdateAudienceMessage_Click")
                         Assert.Equal({"Happy hour until 10pm", "Welcome to The Crown"}, DatabaseHelper.GetAudienceMessages().Select(Function(m) m.MessageText).ToArray())
                         Assert.Equal("Happy hour until 10pm", DatabaseHelper.GetSettingValue("CurrentAudienceMessage"))
                     End Using

                     ' A later start selects the stored message that matches the live one.
                     Using Presenter = LoadRunningShow()
                         Dim List = DirectCast(GetPrivate(Presenter, "lstAudienceMessages"), ListBox)
                         Assert.Equal(0, List.SelectedIndex)
                         Assert.Equal("Happy hour until 10pm", DirectCast(GetPrivate(Presenter, "txtAudienceMessageEditor"), TextBox).Text)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub MessageListKeepsSaveOrderAndDeletedMessagesLeaveNoGap()
        FreshDatabase()
        ' The IDs returned by AddAudienceMessage are kept so the test can delete and update those
        ' same rows later.
        Dim First = DatabaseHelper.AddAudienceMessage("One")
        Dim Second = DatabaseHelper.AddAudienceMessage("Two")
        DatabaseHelper.AddAudienceMessage("Three")
        DatabaseHelper.DeleteAudienceMessage(Second)
        ' Four goes after Three despite Two's deleted slot, and updating One keeps its place,
        ' giving One again, Three, Four.
        DatabaseHelper.AddAudienceMessage("Four")
        DatabaseHelper.UpdateAudienceMessage(First, "One again")

        Assert.Equal({"One again", "Three", "Four"}, DatabaseHelper.GetAudienceMessages().Select(Function(m) m.MessageText).ToArray())
        ' A message of only whitespace is refused with ArgumentException, and deleting an ID that
        ' was already deleted throws InvalidOperationException.
        Assert.Throws(Of ArgumentException)(Function() DatabaseHelper.AddAudienceMessage("   "))
        Assert.Throws(Of InvalidOperationException)(Sub() DatabaseHelper.DeleteAudienceMessage(Second))
    End Sub

    ' D4 -----------------------------------------------------------------------------------------

    <Fact>
    Public Sub ScreenSettingsAreSavedAndShownOnTheIdleScreen()
        SeedShow()
        ' A real 64 by 36 PNG is written to a fresh folder so the image setting points at a file
        ' that exists.
        Dim Graphic = Path.Combine(NewFolder("idle"), "idle.png")
        Using Picture As New Bitmap(64, 36)
            Picture.Save(Graphic, Imaging.ImageFormat.Png)
        End Using
        RunOnSta(Sub()
                     Using Presenter = LoadRunningShow()
                         Dim Audience = OpenAudienceScreen(Presenter)
                         Dim MainDisplay = DirectCast(GetPrivate(Audience, "pnlMainDisplay"), Panel)

                         ' The colour picker sets the colour; Apply saves and shows it.
                         SetPrivate(Presenter, "CurrentAudienceIdleBackgroundColour", Color.FromArgb(255, 255, 0))
                         Click(Presenter, "cmdApplyAudienceScreenSettings_Click")
                         ' The colour is saved as #RRGGBB hex; yellow, red 255, green 255, blue 0,
                         ' becomes #FFFF00.
                         Assert.Equal("#FFFF00", DatabaseHelper.GetSettingValue("AudienceIdleBackgroundColour"))
                         Assert.Equal(Color.FromArgb(255, 255, 0).ToArgb(), MainDisplay.BackColor.ToArgb())
                         ' Auto contrast picks black text on yellow.
                         Assert.Equal(Color.Black.ToArgb(), MainScreenLabel(Audience).ForeColor.ToArgb())

                         ' A chosen graphic fills the idle screen and turns auto contrast off.
                         SetPrivate(Presenter, "CurrentAudienceIdleBackgroundImagePath", Graphic)
                         ' The image path and the enabling checkbox are both set before Apply.
                         DirectCast(GetPrivate(Presenter, "chkAudienceIdleBackgroundImageEnabled"), CheckBox).Checked = True
                         Click(Presenter, "cmdApplyAudienceScreenSettings_Click")
                         Assert.NotNull(MainDisplay.BackgroundImage)
                         ' With a graphic applied, auto contrast is saved as "0", and the path is
                         ' stored exactly as given.
                         Assert.Equal("0", DatabaseHelper.GetSettingValue("AudienceIdleTextAutoContrast"))
                         Assert.Equal(Graphic, DatabaseHelper.GetSettingValue("AudienceIdleBackgroundImagePath"))

                         ' Reset removes the graphic, returns the background to black and saves
                         ' auto contrast as "1" again.
                         Click(Presenter, "cmdResetAudienceScreenSettings_Click")
                         Assert.Null(MainDisplay.BackgroundImage)
                         Assert.Equal(Color.Black.ToArgb(), MainDisplay.BackColor.ToArgb())
                         Assert.Equal("1", DatabaseHelper.GetSettingValue("AudienceIdleTextAutoContrast"))
                         CloseAudienceScreen(Presenter)
                     End Using
                 End Sub)
    End Sub

    ' D5 -----------------------------------------------------------------------------------------

    <Fact>
    Public Sub IdleQrCodeShowsTheVenueLinkOnlyWhileHostedFeaturesAreAvailable()
        ' The venue receives an online request code, an active status, an API base address and a
        ' songbook assignment setting whose key is the prefix followed by the venue ID.
        Dim VenueID = SeedShow()
        DatabaseHelper.SaveVenueOnlineRequestCode(VenueID, "CROWN42")
        DatabaseHelper.SaveVenueOnlineRequestStatus(VenueID, "Active online")
        DatabaseHelper.SaveOnlineRequestsApiBaseUrl("https://requests.test/karaplayer/api")
        DatabaseHelper.SaveSettingValue("VenueSongbookAssignmentID:" & VenueID.ToString(), "7")
        RunOnSta(Sub()
                     Using Presenter = LoadRunningShow()
                         Dim Audience = OpenAudienceScreen(Presenter)
                         Dim QrCode = DirectCast(GetPrivate(Audience, "picDynamicQrCode"), PictureBox)
                         DirectCast(GetPrivate(Presenter, "chkAudienceShowQrCodeWhenIdle"), CheckBox).Checked = True

                         ' Without KaraPlayer Online the setting is saved but no code is shown.
                         Click(Presenter, "cmdApplyAudienceQrCodeSettings_Click")
                         ' The checkbox choice is saved as "1" even though no code can be shown
                         ' yet.
                         Assert.Equal("1", DatabaseHelper.GetSettingValue("AudienceShowQrCodeWhenIdle"))
                         Assert.False(QrCode.Visible)
                         Assert.Null(QrCode.Image)

                         ' The test's own call stands for a confirmed subscription.
                         Dim States = GetType(frmPresenter).GetNestedType("CommercialOnlineV4EntitlementState", Reflection.BindingFlags.NonPublic)
                         CallPrivate(Presenter, "SetCommercialOnlineV4EntitlementState", [Enum].Parse(States, "Active"))
                         Click(Presenter, "cmdApplyAudienceQrCodeSettings_Click")
                         Assert.True(QrCode.Visible)
                         ' The expected link replaces the trailing api segment of the saved base
                         ' address with venue.php and passes the venue code as v; the presenter's
                         ' own generator renders it, so only the shown picture is checked, not the
                         ' QR encoding.
                         Using Expected As Bitmap = CallPrivate(Presenter, "GenerateSongbookQrCodeBitmap", "https://requests.test/karaplayer/venue.php?v=CROWN42", 10)
                             AssertSameImage(Expected, DirectCast(QrCode.Image, Bitmap))
                         End Using

                         ' Switching the setting off takes it away again.
                         DirectCast(GetPrivate(Presenter, "chkAudienceShowQrCodeWhenIdle"), CheckBox).Checked = False
                         Click(Presenter, "cmdApplyAudienceQrCodeSettings_Click")
                         Assert.False(QrCode.Visible)
                         CloseAudienceScreen(Presenter)
                     End Using
                 End Sub)
    End Sub

    ' D6 -----------------------------------------------------------------------------------------

    <Fact>
    Public Sub TickerSettingsAreSavedAndApplied()
        SeedShow()
        RunOnSta(Sub()
                     Using Presenter = LoadRunningShow()
                         Dim Audience = OpenAudienceScreen(Presenter)
                         ' Bottom, Fast and Large are expected to be saved as "Bottom", "10" and
                         ' "16", the last being a percentage of the screen height.
                         DirectCast(GetPrivate(Presenter, "cboAudienceTickerPosition"), ComboBox).SelectedItem = "Bottom"
                         DirectCast(GetPrivate(Presenter, "cboAudienceTickerSpeed"), ComboBox).SelectedItem = "Fast"
                         DirectCast(GetPrivate(Presenter, "cboAudienceTickerSize"), ComboBox).SelectedItem = "Large"
                         SetPrivate(Presenter, "CurrentAudienceTickerBackgroundColour", Color.FromArgb(128, 0, 0))
                         Click(Presenter, "cmdApplyAudienceTickerSettings_Click")

                         Assert.Equal("Bottom", DatabaseHelper.GetSettingValue("AudienceTickerPosition"))
                         Assert.Equal("10", DatabaseHelper.GetSettingValue("AudienceTickerSpeed"))
                         Assert.Equal("16", DatabaseHelper.GetSettingValue("AudienceTickerHeightPercent"))
                         Assert.Equal("#800000", DatabaseHelper.GetSettingValue("AudienceTickerBackgroundColour"))

                         Dim Ticker = DirectCast(GetPrivate(Audience, "pnlDynamicTicker"), Panel)
                         Dim Layout = DirectCast(GetPrivate(Audience, "AudienceLayout"), TableLayoutPanel)
                         ' A bottom ticker sits in row 1 of the layout; its height is 16 % of the
                         ' client height, so 1000 px would give 160.
                         Assert.Equal(1, Layout.GetRow(Ticker))
                         Assert.Equal(CInt(Audience.ClientSize.Height * 0.16F), CInt(Layout.RowStyles(1).Height))
                         Assert.Equal(Color.FromArgb(128, 0, 0).ToArgb(), Ticker.BackColor.ToArgb())
                         ' Fast (10) moves twice the base step of width / 650, at least 3 px, each tick.
                         Assert.Equal(Math.Max(3.0F, Audience.ClientSize.Width / 650.0F) * 2.0F, CSng(GetPrivate(Audience, "TickerPixelsPerTick")), 3)

                         ' Hiding the ticker gives the main screen the full height.
                         DirectCast(GetPrivate(Presenter, "chkAudienceTickerVisible"), CheckBox).Checked = False
                         Click(Presenter, "cmdApplyAudienceTickerSettings_Click")
                         Assert.False(Ticker.Visible)
                         ' Hiding the ticker sets its row to zero height.
                         Assert.Equal(0.0F, Layout.RowStyles(1).Height)
                         CloseAudienceScreen(Presenter)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub TickerSpeedAndSizeChoicesMapToTheirValuesAndTheScreenClampsThem()
        FreshDatabase()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' Each pair is a display choice and its expected value; an unknown speed
                         ' falls back to Medium's 7, and an empty size falls back to Medium's 13.
                         For Each Choice In {({"Slow", "4"}), ({"Medium", "7"}), ({"Fast", "10"}), ({"nonsense", "7"})}
                             Assert.Equal(CInt(Choice(1)), CInt(CallPrivate(Presenter, "GetAudienceTickerSpeedValueFromDisplayText", Choice(0))))
                         Next
                         For Each Choice In {({"Small", "10"}), ({"Medium", "13"}), ({"Large", "16"}), ({"", "13"})}
                             Assert.Equal(CInt(Choice(1)), CInt(CallPrivate(Presenter, "GetAudienceTickerSizeValueFromDisplayText", Choice(0))))
                         Next

                     End Using

                     ' The audience form keeps height within 6-22 % and speed within 1-10.
                     Using Audience As New frmAudienceDisplay()
                         ' SetTickerSettings takes the height percent first and the speed second.
                         ' 40 % is clamped to 22 % of 1000 px, giving 220 in row 0, where the
                         ' ticker sits on a new form; speed 0 is clamped to 1.
                         Audience.ClientSize = New Size(1300, 1000)
                         Audience.SetTickerSettings(40, 0)
                         Dim Layout = DirectCast(GetPrivate(Audience, "AudienceLayout"), TableLayoutPanel)
                         Assert.Equal(220, CInt(Layout.RowStyles(0).Height))
                         ' The base step is the larger of 3 and 1300 / 650 = 2, so 3; speed 1
                         ' gives a factor of 0.2, i.e. 0.6 px per tick.
                         Assert.Equal(3.0F * 0.2F, CSng(GetPrivate(Audience, "TickerPixelsPerTick")), 3)
                         ' Height 1 is raised to 6 %, or 60 px, and speed 99 is lowered to 10,
                         ' which doubles the 3 px base to 6.
                         Audience.SetTickerSettings(1, 99)
                         Assert.Equal(60, CInt(Layout.RowStyles(0).Height))
                         Assert.Equal(3.0F * 2.0F, CSng(GetPrivate(Audience, "TickerPixelsPerTick")), 3)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub AudienceTabButtonsShrinkBackWhenTheWindowIsMadeSmallerAgain()
        FreshDatabase()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         Dim SaveButton = DirectCast(GetPrivate(Presenter, "cmdSaveNewAudienceMessage"), Button)
                         Dim Tab = DirectCast(GetPrivate(Presenter, "tabAudience"), TabPage)
                         Dim Heights As New List(Of Integer)
                         ' The tab is taken small, then large, then small again; the minimum
                         ' height of the save button after shrinking must equal the first one, so
                         ' the scaling may not only grow.
                         For Each TabSize In {New Size(900, 450), New Size(1900, 940), New Size(900, 450)}
                             Tab.ClientSize = TabSize
                             CallPrivate(Presenter, "ApplyAudienceScreenTabScaling")
                             Heights.Add(SaveButton.MinimumSize.Height)
                         Next
                         Assert.Equal(Heights(0), Heights(2))
                     End Using
                 End Sub)
    End Sub

    Private Shared Sub SetPrivate(Target As Object, Name As String, Value As Object)
        ' Only non-public instance fields are found; GetField returns Nothing for any other name,
        ' so the call then fails with a NullReferenceException instead of setting anything.
        Target.GetType().GetField(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Target, Value)
    End Sub

    ''' <summary>
    ''' Sizes must match first; then one pixel in each 10 by 10 cell is compared, at 5, 15, 25 and
    ''' so on along both axes, by ARGB value.
    ''' </summary>
    Private Shared Sub AssertSameImage(Expected As Bitmap, Actual As Bitmap)
        Assert.NotNull(Actual)
        Assert.Equal(Expected.Size, Actual.Size)
        For Y = 5 To Expected.Height - 1 Step 10
            For X = 5 To Expected.Width - 1 Step 10
                Assert.Equal(Expected.GetPixel(X, Y).ToArgb(), Actual.GetPixel(X, Y).ToArgb())
            Next
        Next
    End Sub

End Class

Imports System.IO.Compression
Imports System.Threading
Imports System.Windows.Forms
Imports KaraPlayer

''' <summary>
''' The karaoke library: choose (F1), attach at start (A2), Quick Scan (F2), Validate (F3),
''' Intensive Scan (F4) and downloaded songs (F5). The catalogue steps read the library marker at
''' Path.GetPathRoot of the folder, which under Mono is "/" for every path, so these tests leave
''' them out and drive the program's pieces that take a folder or a drive root; temporary folders
''' stand in for drives.
''' </summary>
Public Class LibraryTests

    ''' <summary>
    ''' The program's assembly, used to reach its Friend types by name.
    ''' </summary>
    Private Shared ReadOnly Program As Reflection.Assembly = GetType(DatabaseHelper).Assembly

    <Fact>
    Public Sub ChosenFolderBecomesTheActiveLibraryAndIsRestoredAtTheNextStart()
        FreshDatabase()
        Dim Library As String = NewFolder("library")

        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' Choosing a folder by hand enables Quick Scan at once and stores the
                         ' folder as the active library.
                         CallPrivate(Presenter, "ApplyManuallySelectedLibraryFolder", Library)
                         Assert.True(DirectCast(GetPrivate(Presenter, "cmdScanLibrary"), Button).Enabled)
                     End Using
                     ' This is read after the window is disposed, so the setting must already be
                     ' stored rather than only held by the form.
                     Assert.Equal(Library, DatabaseHelper.GetSettingValue("ActiveLibraryFolderPath"))

                     ' Load runs the start-up library check; with no registered key the stored folder
                     ' is taken as it is.
                     Using Presenter = LoadPresenter()
                         Assert.Equal(Library, DirectCast(GetPrivate(Presenter, "txtLibraryFolder"), TextBox).Text)
                         Assert.Equal("Active library folder: " & Library, DirectCast(GetPrivate(Presenter, "lblScanStatus"), Label).Text)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub StoredFolderWhoseDriveCarriesNoMarkerForTheKeyIsNotMadeActiveAtStart()
        FreshDatabase()
        Dim Library As String = NewFolder("library")
        ' The key and the folder are stored together, as after an earlier selection, so start-up
        ' must find that key's marker before it accepts the folder.
        DatabaseHelper.SaveSettingValue("ActiveLibraryKey", "library-key")
        DatabaseHelper.SaveSettingValue("ActiveLibraryFolderPath", Library)

        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' No marker at that drive root carries "library-key", so the folder is
                         ' not shown and Quick Scan stays disabled.
                         Assert.Equal("", DirectCast(GetPrivate(Presenter, "txtLibraryFolder"), TextBox).Text)
                         Assert.False(DirectCast(GetPrivate(Presenter, "cmdScanLibrary"), Button).Enabled)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub PickedMarkedDriveIsAttachedWithTheLibraryAndDownloadFoldersMovedOntoIt()
        FreshDatabase()
        ' The old folders lie under "unplugged" and are never created; only their place below the
        ' drive root matters.
        Dim OldLibrary As String = Path.Combine(Root, "unplugged", "Karaoke")
        Dim OldDownloads As String = Path.Combine(Root, "unplugged", "Downloads")
        DatabaseHelper.SaveSettingValue("ActiveLibraryFolderPath", OldLibrary)
        DatabaseHelper.SaveSettingValue("DownloadedSongsFolder", OldDownloads)
        Dim Drives As New List(Of LibraryMarkerHelper.DetectedLibraryDriveInfo)()
        For Each Name In {"driveA", "driveB"}
            Dim DriveRoot As String = NewFolder(Name)
            ' Each drive holds the folders at the same place below its root.
            Directory.CreateDirectory(BelowRoot(DriveRoot, OldLibrary))
            Directory.CreateDirectory(BelowRoot(DriveRoot, OldDownloads))
            ' Both drives carry the same key and are usable.
            Drives.Add(New LibraryMarkerHelper.DetectedLibraryDriveInfo With {.DriveRoot = DriveRoot, .LibraryKey = "library-key", .IsUsable = True})
        Next

        RunOnSta(Sub()
                     Using Picker As New frmLibraryDriveSelection(Drives), Presenter = LoadPresenter()
                         ' Index 1 is driveB.
                         DirectCast(GetPrivate(Picker, "lstDrives"), ListBox).SelectedIndex = 1
                         ' Confirming sets the dialog's result to OK and exposes the chosen drive
                         ' as SelectedDrive.
                         CallPrivate(Picker, "ConfirmSelectedDrive")
                         Assert.Equal(DialogResult.OK, Picker.DialogResult)

                         ' Applying the drive puts the library at its place below driveB's root
                         ' and enables Validate.
                         CallPrivate(Presenter, "ApplyDetectedLibraryDrive", Picker.SelectedDrive)
                         Assert.Equal(BelowRoot(Drives(1).DriveRoot, OldLibrary), DirectCast(GetPrivate(Presenter, "txtLibraryFolder"), TextBox).Text)
                         Assert.True(DirectCast(GetPrivate(Presenter, "cmdValidateLibrary"), Button).Enabled)
                     End Using
                 End Sub)
        ' After disposal, the settings hold the key, the new drive root, and both folders remapped
        ' onto driveB.
        Assert.Equal("library-key", DatabaseHelper.GetSettingValue("ActiveLibraryKey"))
        Assert.Equal(Drives(1).DriveRoot, DatabaseHelper.GetSettingValue("ActiveDriveRoot"))
        Assert.Equal(BelowRoot(Drives(1).DriveRoot, OldLibrary), DatabaseHelper.GetSettingValue("ActiveLibraryFolderPath"))
        Assert.Equal(BelowRoot(Drives(1).DriveRoot, OldDownloads), DatabaseHelper.GetSettingValue("DownloadedSongsFolder"))
    End Sub

    <Fact>
    Public Sub LibraryOnAMovedDriveKeepsItsPlaceBelowTheStoredDriveRoot()
        FreshDatabase()
        Dim OldRoot As String = Path.Combine(Root, "media-old", "drive")
        ' The selection stores the old drive root with the folder, so "Karaoke" is known as the
        ' library's place below that root.
        DatabaseHelper.SaveActiveLibrarySelection("library-key", OldRoot, Path.Combine(OldRoot, "Karaoke"))
        DatabaseHelper.SaveSettingValue("DownloadedSongsFolder", Path.Combine(OldRoot, "Downloads"))
        Dim NewRoot As String = NewFolder("moved")
        ' Only the new root's folders exist; the old root was never made.
        Directory.CreateDirectory(Path.Combine(NewRoot, "Karaoke"))
        Directory.CreateDirectory(Path.Combine(NewRoot, "Downloads"))

        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         CallPrivate(Presenter, "ApplyDetectedLibraryDrive", New LibraryMarkerHelper.DetectedLibraryDriveInfo With {.DriveRoot = NewRoot, .LibraryKey = "library-key", .IsUsable = True})
                     End Using
                 End Sub)
        ' The library keeps its place, "Karaoke", below the new root. The download folder, which
        ' lay below the same old root, follows it to "Downloads".
        Assert.Equal(Path.Combine(NewRoot, "Karaoke"), DatabaseHelper.GetSettingValue("ActiveLibraryFolderPath"))
        Assert.Equal(Path.Combine(NewRoot, "Downloads"), DatabaseHelper.GetSettingValue("DownloadedSongsFolder"))
    End Sub

    <Fact>
    Public Sub BlankPathsAreLeftUnmapped()
        Dim Remapping As Type = Program.GetType("KaraPlayer.LibraryPathRemapping")
        Dim NewRoot As String = NewFolder("drive")

        ' An empty path stays empty rather than becoming the new drive root.
        Assert.Equal("", CallPrivate(Remapping, "MapToDrive", "", NewRoot))
        ' Without a previous library folder the download folder keeps its setting.
        Assert.Equal("", CallPrivate(Remapping, "MapCompanion", Path.Combine(Root, "Downloads"), "", NewRoot))
    End Sub

    <Fact>
    Public Sub MarkerFileRoundTripsItsKeyFoldersAndScanSummary()
        Dim DriveRoot As String = NewFolder("drive")
        ' The two folder spellings differ in slash direction, trailing separator and case.
        Dim Info = WriteMarker(DriveRoot, "key-1", "Karaoke/Pop\", "KARAOKE\pop")
        LibraryMarkerHelper.UpdateMarkerScanSummary(Info, 12, "ABC123")

        Dim Read = LibraryMarkerHelper.ReadMarkerFromDriveRoot(DriveRoot)
        Assert.Equal("key-1", Read.LibraryKey)
        ' Read back, they are one entry, "Karaoke\Pop". Forward slashes become backslashes, the
        ' trailing separator goes, and the case-insensitive duplicate is dropped, keeping the
        ' first spelling.
        Assert.Equal({"Karaoke\Pop"}, Read.RelativeFolders.ToArray())
        Assert.Equal(12, Read.TrackCount)
        Assert.Equal("ABC123", Read.ContentFingerprint)
        ' The summary update also stamps the scan time.
        Assert.NotEqual("", Read.LastScannedUtc)

        ' A count of 0 is left out of the file and reads back as no count.
        LibraryMarkerHelper.UpdateMarkerScanSummary(Read, 0, "")
        ' The file written with a count of 0 reads back with TrackCount 0.
        Assert.Equal(0, LibraryMarkerHelper.ReadMarkerFromDriveRoot(DriveRoot).TrackCount)

        ' A marker with a version line and a folder line but no key is refused as invalid data.
        File.WriteAllText(Read.MarkerPath, "MarkerVersion=1" & vbLf & "Folder=Karaoke" & vbLf)
        Assert.Throws(Of InvalidDataException)(Function() LibraryMarkerHelper.ReadMarkerFromDriveRoot(DriveRoot))
    End Sub

    <Fact>
    Public Sub ChosenFolderIsListedInTheMarkerWhetherWiderOrNarrowerThanAListedOne()
        Dim Info As New LibraryMarkerHelper.LibraryMarkerInfo()
        ' The list starts with only the narrower folder.
        Info.RelativeFolders.Add("Karaoke\Pop")
        CallPrivate(GetType(LibraryMarkerHelper), "AddRelativeFolder", Info, "Karaoke")
        ' Adding the wider "Karaoke" replaces the narrower entry rather than sitting beside it.
        Assert.Equal({"Karaoke"}, Info.RelativeFolders.ToArray())
        CallPrivate(GetType(LibraryMarkerHelper), "AddRelativeFolder", Info, "Karaoke\Pop")
        ' Adding "Karaoke\Pop" afterwards appends it, so the wider folder stays first.
        Assert.Equal({"Karaoke", "Karaoke\Pop"}, Info.RelativeFolders.ToArray())
    End Sub

    <Fact>
    Public Sub DetectedDriveUsesItsFirstListedFolderThatExists()
        Dim DriveRoot As String = NewFolder("drive")
        Directory.CreateDirectory(Path.Combine(DriveRoot, "Karaoke"))
        Directory.CreateDirectory(Path.Combine(DriveRoot, "Karaoke2"))
        Dim Detected As New LibraryMarkerHelper.DetectedLibraryDriveInfo With {.DriveRoot = DriveRoot}
        ' "Missing" does not exist and is skipped. Of the two that do exist, list order picks
        ' "Karaoke2" over the alphabetically earlier "Karaoke".
        Detected.RelativeFolders.AddRange({"Missing", "Karaoke2", "Karaoke"})
        Assert.Equal(Path.Combine(DriveRoot, "Karaoke2"), LibraryMarkerHelper.GetFirstExistingLibraryFolderPath(Detected))

        Detected.RelativeFolders.Clear()
        ' With no listed folders there is nothing to find, and the call throws rather than
        ' returning the drive root.
        Assert.Throws(Of DirectoryNotFoundException)(Function() LibraryMarkerHelper.GetFirstExistingLibraryFolderPath(Detected))
    End Sub

    <Fact>
    Public Sub QuickScanCountsCompletePairsVideosAndZippedPairsOnly()
        Dim Library As String = NewFolder("scan")
        ' The pair in the "Pop" subfolder is counted too, which gives 2 MP3+CDG tracks.
        MakePair(Library, "SC1001 - Alpha Band - First Song", 1)
        MakePair(Path.Combine(Library, "Pop"), "SC1002 - Beta Group - Second Song", 1)
        ' An MP3 with no CDG is not a track; it is counted under MissingCdgFiles.
        MakeMp3(Path.Combine(Library, "SC1003 - Lonely - No Graphics.mp3"), 1)
        ' The MP4 is 100 zero bytes and still counts as a video track.
        File.WriteAllBytes(Path.Combine(Library, "SC3001 - Video Star - Video Song.mp4"), New Byte(99) {})
        MakeZip(Path.Combine(Library, "SC2001 - Zip Artist - Zipped Song.zip"), "SC2001 - Zip Artist - Zipped Song")
        ' A file named .zip that is not an archive is counted as invalid, not as a track.
        File.WriteAllText(Path.Combine(Library, "Broken.zip"), "not a zip")

        Dim WithZips = TrackLibraryHelper.CountValidTrackPairs(Library, Nothing, True)
        Assert.Equal(2, WithZips.ValidMp3GTracks)
        Assert.Equal(1, WithZips.ValidMp4Tracks)
        Assert.Equal(1, WithZips.ValidZipMp3GTracks)
        ' The total adds the three kinds: 2 pairs + 1 video + 1 zipped pair = 4.
        Assert.Equal(4, WithZips.ValidTrackPairs)
        Assert.Equal(1, WithZips.MissingCdgFiles)
        Assert.Equal(1, WithZips.InvalidZipFiles)

        Dim WithoutZips = TrackLibraryHelper.CountValidTrackPairs(Library, Nothing, False)
        ' Without zips the zipped pair is left out, giving 3, and the fingerprint changes with it.
        Assert.Equal(3, WithoutZips.ValidTrackPairs)
        Assert.NotEqual(WithZips.ContentFingerprint, WithoutZips.ContentFingerprint)
    End Sub

    <Fact>
    Public Sub ValidationComparesAgainstTheStoredScanAndNoticesARenamedSong()
        FreshDatabase()
        Dim DriveRoot As String = NewFolder("drive")
        Dim Library As String = Path.Combine(DriveRoot, "Karaoke")
        MakePair(Library, "SC1001 - Alpha Band - First Song", 1)
        MakePair(Library, "SC1002 - Beta Group - Second Song", 1)

        ' What Quick Scan stores after counting, on this drive's marker.
        Dim Scan = TrackLibraryHelper.CountValidTrackPairs(Library, Nothing)
        ' The two-argument count is what gets stored: 2 pairs and their fingerprint, written to a
        ' new marker under a fresh key.
        Dim Info = WriteMarker(DriveRoot, Guid.NewGuid().ToString(), "Karaoke")
        ' The marker gets the count and fingerprint. SaveLibraryScanSummary then copies what is
        ' read back from the marker into the database under the key.
        LibraryMarkerHelper.UpdateMarkerScanSummary(Info, Scan.ValidTrackPairs, Scan.ContentFingerprint)
        DatabaseHelper.SaveLibraryScanSummary(LibraryMarkerHelper.ReadMarkerFromDriveRoot(DriveRoot))

        Dim Stored = DatabaseHelper.GetStoredLibrarySummary(Info.LibraryKey)
        Assert.True(Stored.LibraryFound)
        Assert.Equal(2, Stored.ExpectedTrackCount)
        Assert.Equal(Scan.ContentFingerprint, Stored.ExpectedFingerprint)
        ' Saving the summary also registers the marker's "Karaoke" folder for that key.
        Assert.True(DatabaseHelper.GetRegisteredLibraryFolderID(Info.LibraryKey, "Karaoke") > 0)

        ' Same count, other content: validation warns on the fingerprint.
        For Each Extension In {".mp3", ".cdg"}
            ' Renaming both halves of one pair keeps it a complete pair, so only the names change.
            File.Move(Path.Combine(Library, "SC1002 - Beta Group - Second Song" & Extension), Path.Combine(Library, "SC1002 - Beta Group - Renamed" & Extension))
        Next
        Dim Current = TrackLibraryHelper.CountValidTrackPairs(Library, Nothing)
        Assert.Equal(Stored.ExpectedTrackCount, Current.ValidTrackPairs)
        ' The fingerprint depends on the names, so it differs while the count of 2 still matches.
        Assert.NotEqual(Stored.ExpectedFingerprint, Current.ContentFingerprint)
    End Sub

    <Fact>
    Public Sub ValidationCountsZippedTracksAsTheQuickScanThatIncludedThem()
        FreshDatabase()
        Dim Library As String = NewFolder("zipped")
        MakePair(Library, "SC1001 - Alpha Band - First Song", 1)
        MakeZip(Path.Combine(Library, "SC2001 - Zip Artist - Zipped Song.zip"), "SC2001 - Zip Artist - Zipped Song")

        ' Quick Scan with "Include zipped" ticked: the box stores its setting, the scan counts the zip.
        DatabaseHelper.SaveSettingValue("LibraryIncludeZipMp3GFiles", "1")
        ' With zips included the count is 2: the loose pair and the zipped one.
        Dim Stored = TrackLibraryHelper.CountValidTrackPairs(Library, Nothing, True)
        ' The zip choice Validate and the downloads import's marker refresh count with.
        Dim Validate = Function() TrackLibraryHelper.CountValidTrackPairs(Library, Nothing, CBool(CallPrivate(Program.GetType("KaraPlayer.LibraryScanSettings"), "DefaultIncludeZipMp3GFiles")))
        Dim Current = Validate()
        Assert.Equal(Stored.ValidTrackPairs, Current.ValidTrackPairs)
        Assert.Equal(Stored.ContentFingerprint, Current.ContentFingerprint)

        File.Delete(Path.Combine(Library, "SC1001 - Alpha Band - First Song.cdg"))
        ' Deleting one CDG breaks the loose pair, taking the count from 2 to 1.
        Assert.Equal(Stored.ValidTrackPairs - 1, Validate().ValidTrackPairs)
    End Sub

    <Fact>
    Public Sub FileNamesGiveDiscArtistAndTitleInTheChosenFormat()
        ' The default format is disc, artist, title, with further " - " parts kept in the title.
        ' Two parts give artist and title, and one part gives only a title. An empty title falls
        ' back to the whole name without its extension.
        AssertParsed("SF001 - Abba - Waterloo - Live.mp3", "", "SF001", "Abba", "Waterloo - Live")
        AssertParsed("Abba - Waterloo.mp3", "", "", "Abba", "Waterloo")
        AssertParsed("Waterloo.mp4", "", "", "", "Waterloo")
        AssertParsed("SF001 - Abba - .mp3", "", "SF001", "Abba", "SF001 - Abba - ")
        ' The disc-and-track format joins the two numbers with "-" as the disc. The
        ' artist-title-disc format takes the disc from the end, and the title-artist format
        ' reverses the pair.
        AssertParsed("SF001 - 05 - Abba - Waterloo.mp3", TrackLibraryHelper.LibraryFilenameFormatDiscTrackSeparateArtistTitle, "SF001-05", "Abba", "Waterloo")
        AssertParsed("Abba - Waterloo - Live - SF001.mp3", TrackLibraryHelper.LibraryFilenameFormatArtistTitleDisc, "SF001", "Abba", "Waterloo - Live")
        AssertParsed("Waterloo - Abba.mp3", TrackLibraryHelper.LibraryFilenameFormatTitleArtist, "", "Abba", "Waterloo")
    End Sub

    <Fact>
    Public Sub IntensiveScanStoresLyricWipeMarkersThatGoStaleWhenTheGraphicsChange()
        FreshDatabase()
        Dim Folder As String = NewFolder("timing")
        MakePair(Folder, "SC1001 - Alpha Band - First Song", 30)
        ' The job type is not public, and the True argument allows its non-public constructor. The
        ' property sets below are late-bound.
        Dim Job As Object = Activator.CreateInstance(Program.GetType("KaraPlayer.TrackTimingJob"), True)
        ' LocationID 7 is the key that SaveTiming and ReadTiming use for this track.
        Job.LocationID = 7
        Job.Audio = Path.Combine(Folder, "SC1001 - Alpha Band - First Song.mp3")
        Job.Graphics = Path.Combine(Folder, "SC1001 - Alpha Band - First Song.cdg")
        Job.Supported = True

        ' As the Start button does for each track.
        Dim Markers As Object = Job.Analyse(CancellationToken.None)
        CallPrivate(GetType(DatabaseHelper), "SaveTiming", 7, Markers)

        Dim Saved As Object = CallPrivate(GetType(DatabaseHelper), "ReadTiming", 7)
        ' Markers taken from the graphics are stored as estimated.
        Assert.Equal("Estimated", Saved.GraphicsStatus)
        ' The CDG's first wipe begins at packet 300, which is 1.0 s, so the lyric start is
        ' measured near 1 s.
        Assert.InRange(CDbl(Saved.LyricStart), 0.9, 1.1)
        ' The last line starts at 25.5 s and its wipe takes about 2.9 s, ending near 28.4 s,
        ' inside 25 to 30.
        Assert.InRange(CDbl(Saved.LyricEnd), 25.0, 30.0)
        Assert.InRange(CDbl(Saved.Duration), 29.5, 30.5)
        ' A freshly stored row matches the files it was measured from.
        Assert.True(Job.Matches(Saved))

        ' A changed CDG no longer matches, so the next scan measures the track again.
        Using Graphics As New FileStream(Job.Graphics, FileMode.Append)
            ' 24 bytes is exactly one packet, so the file stays whole packets but no longer
            ' matches the stored row.
            Graphics.Write(New Byte(23) {}, 0, 24)
        End Using
        Assert.False(Job.Matches(CallPrivate(GetType(DatabaseHelper), "ReadTiming", 7)))
    End Sub

    <Fact>
    Public Sub DownloadedPairsAreCopiedOnceAndAChangedSongIsNotOverwritten()
        Dim Intake As String = NewFolder("downloads")
        Dim Library As String = NewFolder("library")
        ' The permanent folder sits inside the library folder under the helper's fixed name.
        Dim Permanent As String = Path.Combine(Library, DownloadedSongsImportHelper.PermanentFolderName)
        MakePair(Intake, "Delta Singer - Downloaded Song", 1)
        MakeMp3(Path.Combine(Intake, "Echo Artist - No Graphics.mp3"), 1)

        Dim First = CopyDownloadedPairs(Intake, Permanent)
        Assert.Equal(1, First.PairsCopied)
        Assert.Equal(1, First.MissingCdgFiles)
        Assert.True(File.Exists(Path.Combine(Permanent, "Delta Singer - Downloaded Song.cdg")))
        ' The lone MP3 is counted as missing its CDG and is not copied.
        Assert.False(File.Exists(Path.Combine(Permanent, "Echo Artist - No Graphics.mp3")))

        ' A second run over the unchanged intake finds the pair already present.
        Assert.Equal(1, CopyDownloadedPairs(Intake, Permanent).ExistingDestinationPairs)

        Dim Original As Long = New FileInfo(Path.Combine(Permanent, "Delta Singer - Downloaded Song.cdg")).Length
        Using Graphics As New FileStream(Path.Combine(Intake, "Delta Singer - Downloaded Song.cdg"), FileMode.Append)
            Graphics.Write(New Byte(23) {}, 0, 24)
        End Using
        ' Once the intake CDG grows by one packet, it clashes with the stored copy, so the pair is
        ' skipped and the copy keeps its length.
        Assert.Equal(1, CopyDownloadedPairs(Intake, Permanent).CollisionPairsSkipped)
        Assert.Equal(Original, New FileInfo(Path.Combine(Permanent, "Delta Singer - Downloaded Song.cdg")).Length)

        ' An intake folder inside the permanent folder is refused before anything is read.
        Dim Nested As String = Directory.CreateDirectory(Path.Combine(Permanent, "New")).FullName
        ' The nested intake is refused with an exception before any file is read.
        Assert.Throws(Of InvalidOperationException)(Function() DownloadedSongsImportHelper.ImportDownloadedSongs(Nested, Library, Nothing))
    End Sub

    <Fact>
    Public Sub CataloguedZipMissingFromThePermanentFolderIsCopiedAgain()
        Dim Intake As String = NewFolder("downloads")
        Dim Permanent As String = Path.Combine(NewFolder("library"), DownloadedSongsImportHelper.PermanentFolderName)
        ' The archive's name, Pack.zip, differs from the song inside it.
        MakeZip(Path.Combine(Intake, "Pack.zip"), "Foxtrot Band - Zipped Song")
        Dim TrackType As Type = GetType(DownloadedSongsImportHelper).GetNestedType("ImportedDownloadedTrack", Reflection.BindingFlags.NonPublic)
        ' The catalogue already lists Pack.zip in the permanent folder, but the file is not there.
        Dim Catalogued As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {Path.GetFullPath(Path.Combine(Permanent, "Pack.zip"))}
        Dim Result As New DownloadedSongsImportHelper.DownloadedSongsImportResult()
        ' The trailing numbers follow CopyDownloadedPairs: the file count, then 0.
        CallPrivate(GetType(DownloadedSongsImportHelper), "ProcessDownloadedZipFiles", Intake, Permanent, New List(Of String) From {Path.Combine(Intake, "Pack.zip")},
                    Catalogued, Activator.CreateInstance(GetType(List(Of )).MakeGenericType(TrackType)),
                    New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), Result, Nothing, 1, 0)
        ' Being catalogued is not enough; the missing copy is made again.
        Assert.Equal(1, Result.ZipTracksCopied)
        Assert.True(File.Exists(Path.Combine(Permanent, "Pack.zip")))
    End Sub

    ''' <summary>Runs the MP3+CDG stage of the downloaded-songs import over every MP3 in the intake.</summary>
    Private Shared Function CopyDownloadedPairs(Intake As String, Permanent As String) As DownloadedSongsImportHelper.DownloadedSongsImportResult
        ' The track list's element type is nested and not public, so the list is built at run time
        ' with MakeGenericType.
        Dim TrackType As Type = GetType(DownloadedSongsImportHelper).GetNestedType("ImportedDownloadedTrack", Reflection.BindingFlags.NonPublic)
        Dim Result As New DownloadedSongsImportHelper.DownloadedSongsImportResult()
        ' Only MP3s directly in the intake are passed; subfolders are not searched.
        Dim Mp3Files = Directory.GetFiles(Intake, "*.mp3").ToList()
        ' New empty sets and a new empty list are passed on every call, so nothing carries over
        ' between runs except the files on disk.
        CallPrivate(GetType(DownloadedSongsImportHelper), "ProcessDownloadedMp3GFiles", Intake, Permanent, Mp3Files,
                    New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), Activator.CreateInstance(GetType(List(Of )).MakeGenericType(TrackType)),
                    New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), Result, Nothing, Mp3Files.Count, 0)
        Return Result
    End Function

    Private Shared Sub AssertParsed(FileName As String, Format As String, Disc As String, Artist As String, Title As String)
        ' Slots 1 to 3 receive the disc, artist and title. Reflection writes ByRef results back
        ' into the argument array, so the same array is read after the call.
        Dim Arguments As Object() = {FileName, "", "", "", Format}
        CallPrivate(GetType(TrackLibraryHelper), "ParseTrackFilename", Arguments)
        Assert.Equal({Disc, Artist, Title}, {Arguments(1), Arguments(2), Arguments(3)})
    End Sub

    Private Shared Function BelowRoot(NewRoot As String, OldPath As String) As String
        ' The old path's part below its drive root is joined to the new root. For example, an old
        ' path R/unplugged/Karaoke on root R becomes NewRoot/unplugged/Karaoke.
        Return Path.Combine(NewRoot, Path.GetRelativePath(LibraryMarkerHelper.GetDriveRoot(OldPath), OldPath))
    End Function

    Private Shared Function WriteMarker(DriveRoot As String, Key As String, ParamArray Folders As String()) As LibraryMarkerHelper.LibraryMarkerInfo
        Dim Info As New LibraryMarkerHelper.LibraryMarkerInfo With {
            .LibraryKey = Key, .DriveRoot = DriveRoot, .MarkerPath = Path.Combine(DriveRoot, LibraryMarkerHelper.MarkerFilename)}
        Info.RelativeFolders.AddRange(Folders)
        ' An update with a count of 0 and no fingerprint is what writes the marker file here.
        LibraryMarkerHelper.UpdateMarkerScanSummary(Info, 0, "")
        Return Info
    End Function

    Private Shared Sub MakePair(Folder As String, Name As String, Seconds As Integer)
        ' Creating the folder first lets callers pass a subfolder, as the "Pop" pair does.
        Directory.CreateDirectory(Folder)
        MakeMp3(Path.Combine(Folder, Name & ".mp3"), Seconds)
        MakeCdg(Path.Combine(Folder, Name & ".cdg"), Seconds)
    End Sub

    Private Shared Sub MakeZip(ZipPath As String, Name As String)
        ' The pair is made in its own folder, so the intake holds only the archive.
        Dim Folder As String = NewFolder("zip")
        MakePair(Folder, Name, 1)
        Using Archive = ZipFile.Open(ZipPath, ZipArchiveMode.Create)
            For Each Extension In {".mp3", ".cdg"}
                ' Entries go at the archive's root under the song's name, whatever the archive
                ' itself is called.
                Archive.CreateEntryFromFile(Path.Combine(Folder, Name & Extension), Name & Extension)
            Next
        End Using
    End Sub

    Private Shared Sub MakeMp3(FilePath As String, Seconds As Integer)
        ' The encoder produces a 44.1 kHz stereo sine of the given length. The exit code is
        ' checked, so a failed encode stops the test here.
        Dim Info As New ProcessStartInfo("ffmpeg", "-nostdin -loglevel error -y -f lavfi -i sine=frequency=440:duration=" & Seconds & " -ar 44100 -ac 2 """ & FilePath & """") With {.UseShellExecute = False}
        Using Encoder = Process.Start(Info)
            Encoder.WaitForExit()
            Assert.Equal(0, Encoder.ExitCode)
        End Using
    End Sub

    ''' <summary>
    ''' CDG graphics of 300 packets of 24 bytes a second: every 3.5 s a lyric line is drawn in white
    ''' and then wiped to blue one 6x12 tile at a time over about 3 s.
    ''' </summary>
    Private Shared Sub MakeCdg(FilePath As String, Seconds As Integer)
        ' One second is 300 packets of 24 bytes, which is 7200 bytes; bytes not set stay zero.
        Dim Data(Seconds * 300 * 24 - 1) As Byte
        ' Put fills one packet: the first byte is set to 9, the second to the instruction, and the
        ' data is copied from byte 4 on, leaving bytes 2 and 3 zero.
        Dim Put = Sub(Packet As Integer, Instruction As Byte, Bytes As Byte())
                      Data(Packet * 24) = 9
                      Data(Packet * 24 + 1) = Instruction
                      Array.Copy(Bytes, 0, Data, Packet * 24 + 4, Bytes.Length)
                  End Sub
        ' A tile's data is a 0, the colour, the row and the column, then 12 identical pattern
        ' bytes, 16 bytes in all.
        Dim Tile = Function(Colour As Byte, Row As Integer, Column As Integer) (New Byte() {0, Colour, CByte(Row), CByte(Column)}).Concat(Enumerable.Repeat(CByte(&H2D), 12)).ToArray()
        ' These two packets at the very start come before any line is drawn.
        Put(0, 1, {0, 0})
        Put(1, 30, {0, 0, 63, 63, 0, 15})
        Dim Line As Integer = 0
        Dim Start As Double = 1.0
        ' Lines start 3.5 s apart from 1.0 s, but only while Start + 4 is below the length. For 30
        ' s that gives starts at 1.0, 4.5 and so on up to 25.5, eight lines; for 1 s no line is
        ' drawn.
        Do While Start + 4 < Seconds
            ' First is the packet where the wipe begins, 300 for a start of 1.0 s.
            Dim First As Integer = CInt(Start * 300)
            For Column = 8 To 39
                ' A line's 32 tiles in colour 1 go one per packet, starting 60 packets (0.2 s)
                ' before the wipe. The row steps by 2 from 4 to 14 and then repeats.
                Put(First - 60 + Column - 8, 6, Tile(1, 4 + (Line Mod 6) * 2, Column))
                ' The wipe repaints one column in colour 2 every 28 packets. The 31 steps of 28
                ' make 868 packets, about 2.9 s.
                Put(First + (Column - 8) * 28, 6, Tile(2, 4 + (Line Mod 6) * 2, Column))
            Next
            Start += 3.5
            Line += 1
        Loop
        File.WriteAllBytes(FilePath, Data)
    End Sub

End Class

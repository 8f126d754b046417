' Keeps a plain-text marker file at the root of a drive so a karaoke library can be found again
' after its drive letter or mount point changes. EnsureMarkerForSelectedFolder creates or extends
' the marker with a random library key and the drive-relative folders chosen by the user.
' DetectMarkedLibraryDrives and the TryResolve functions scan every ready drive for markers.
' TryCreateMarkedPathReference turns a full path into a key plus a relative path, and
' TryResolveMarkedPath turns that pair back into a full path. ReadMarkerFile and WriteMarkerFile
' hold the only knowledge of the key=value line format. Every folder entry passes through
' NormaliseRelativeFolder so that comparisons see one backslash form.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class LibraryMarkerHelper
    ''' <summary>
    ''' Looked for only at the drive root, never in subfolders; every marker path here is
    ''' Path.Combine(root, MarkerFilename).
    ''' </summary>
    Public Const MarkerFilename As String = "KaraPlayerLibrary.id"

    ''' <summary>
    ''' Written as the first line of every marker; ReadMarkerFile does not parse it, so it has no
    ''' effect on reading.
    ''' </summary>
    Private Const MarkerVersion As String = "1"

    ''' <summary>
    ''' In-memory copy of one marker file. WriteMarkerFile rebuilds the whole file from these
    ''' properties, so any field not held here is lost on the next write.
    ''' </summary>
    Public Class LibraryMarkerInfo
        Public Property LibraryKey As String = ""
        Public Property DriveRoot As String = ""
        Public Property MarkerPath As String = ""
        ''' <summary>
        ''' Normalised drive-relative folders in backslash form, where "." means the drive root.
        ''' List order matters, because GetFirstExistingLibraryFolderPath returns the first one that
        ''' exists.
        ''' </summary>
        Public Property RelativeFolders As New List(Of String)()

        ''' <summary>
        ''' Zero means unknown: WriteMarkerFile leaves out a count that is zero or less, and reading
        ''' back then yields zero.
        ''' </summary>
        Public Property TrackCount As Integer
        Public Property ContentFingerprint As String = ""
        Public Property LastScannedUtc As String = ""
    End Class

    ''' <summary>
    ''' MarkerInfo must already carry a valid MarkerPath and LibraryKey, as an object from
    ''' EnsureMarkerForSelectedFolder or ReadMarkerFromDriveRoot does. The file is rewritten from
    ''' the object, so its folder list replaces whatever the file currently holds.
    ''' </summary>
    Public Shared Sub UpdateMarkerScanSummary(MarkerInfo As LibraryMarkerInfo, TrackCount As Integer, ContentFingerprint As String)
        If MarkerInfo Is Nothing Then
            Throw New ArgumentNullException("MarkerInfo")
        End If

        MarkerInfo.TrackCount = TrackCount
        MarkerInfo.ContentFingerprint = ContentFingerprint
        ' The "O" round-trip format keeps the UTC time exact and culture-independent when it is
        ' stored as text.
        MarkerInfo.LastScannedUtc = DateTime.UtcNow.ToString("O", CultureInfo.InvariantCulture)

        WriteMarkerFile(MarkerInfo)
    End Sub

    Public Class DetectedLibraryDriveInfo
        Public Property DriveRoot As String = ""
        Public Property VolumeLabel As String = ""
        Public Property MarkerPath As String = ""
        Public Property LibraryKey As String = ""
        Public Property RelativeFolders As New List(Of String)()
        ''' <summary>
        ''' ExistingFolderCount plus MissingFolderCount equals the number of listed folders when the
        ''' marker was read; both stay zero when reading failed.
        ''' </summary>
        Public Property ExistingFolderCount As Integer
        Public Property MissingFolderCount As Integer
        Public Property IsUsable As Boolean
        Public Property ErrorMessage As String = ""
    End Class

    ''' <summary>
    ''' Returns one entry per ready drive whose root holds a marker. Drives whose marker cannot be
    ''' parsed are still returned, marked unusable with the exception message, so a caller can show
    ''' why.
    ''' </summary>
    Public Shared Function DetectMarkedLibraryDrives() As List(Of DetectedLibraryDriveInfo)
        Dim DetectedDrives As New List(Of DetectedLibraryDriveInfo)()
        Dim Drives() As DriveInfo = DriveInfo.GetDrives()

        For DriveIndex As Integer = 0 To Drives.Length - 1
            Dim CurrentDrive As DriveInfo = Drives(DriveIndex)

            Try
                ' IsReady is false for card readers and optical drives with no media; touching
                ' RootDirectory on such a drive can throw.
                If Not CurrentDrive.IsReady Then
                    Continue For
                End If

                Dim DriveRoot As String = CurrentDrive.RootDirectory.FullName
                Dim MarkerPath As String = Path.Combine(DriveRoot, MarkerFilename)

                If Not File.Exists(MarkerPath) Then
                    Continue For
                End If

                Dim DetectedInfo As New DetectedLibraryDriveInfo() With {
                    .DriveRoot = DriveRoot,
                    .MarkerPath = MarkerPath,
                    .VolumeLabel = GetSafeVolumeLabel(CurrentDrive)
                }

                ' A second Try separates marker problems, such as a missing LibraryKey or an
                ' unreadable file, from drive problems. The outer Catch drops the drive entirely,
                ' while this one keeps it with an error.
                Try
                    Dim MarkerInfo As LibraryMarkerInfo = ReadMarkerFromDriveRoot(DriveRoot)
                    DetectedInfo.LibraryKey = MarkerInfo.LibraryKey

                    For FolderIndex As Integer = 0 To MarkerInfo.RelativeFolders.Count - 1
                        Dim RelativeFolder As String = MarkerInfo.RelativeFolders(FolderIndex)
                        DetectedInfo.RelativeFolders.Add(RelativeFolder)

                        Dim FullFolderPath As String
                        ' "." is the normalised form of the root itself, so it is used directly
                        ' rather than combined.
                        If RelativeFolder = "." Then
                            FullFolderPath = DriveRoot
                        Else
                            FullFolderPath = Path.Combine(DriveRoot, RelativeFolder)
                        End If

                        If Directory.Exists(FullFolderPath) Then
                            DetectedInfo.ExistingFolderCount += 1
                        Else
                            DetectedInfo.MissingFolderCount += 1
                        End If
                    Next

                    ' One existing folder is enough. A marker with an empty folder list also ends
                    ' up not usable and gets the same message.
                    DetectedInfo.IsUsable = DetectedInfo.ExistingFolderCount > 0

                    If Not DetectedInfo.IsUsable Then
                        DetectedInfo.ErrorMessage = "The marker file was found, but none of its listed folders exist."
                    End If
                Catch ex As Exception
                    DetectedInfo.IsUsable = False
                    DetectedInfo.ErrorMessage = ex.Message
                End Try

                ' Reached for both usable and unusable markers; only drive-level failures skip
                ' this.
                DetectedDrives.Add(DetectedInfo)
            Catch
                ' Ignore drives that cannot be queried cleanly, such as empty optical drives or some
                ' network/virtual drives. Library-drive detection should not crash the player.
            End Try
        Next

        Return DetectedDrives
    End Function

    ''' <summary>
    ''' Volume labels can throw on some drive types even after IsReady, so any failure gives an
    ''' empty label rather than dropping the drive.
    ''' </summary>
    Private Shared Function GetSafeVolumeLabel(Drive As DriveInfo) As String
        Try
            If Drive Is Nothing OrElse Not Drive.IsReady Then Return ""
            Return Drive.VolumeLabel
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Walks RelativeFolders in stored order and returns the first that exists. Because
    ''' AddRelativeFolder appends, the oldest surviving selection wins. For example, with ["Video",
    ''' "Music"] where only Music exists on E:\, the result is E:\Music.
    ''' </summary>
    Public Shared Function GetFirstExistingLibraryFolderPath(DetectedDrive As DetectedLibraryDriveInfo) As String
        If DetectedDrive Is Nothing Then
            Throw New ArgumentNullException("DetectedDrive")
        End If

        If String.IsNullOrWhiteSpace(DetectedDrive.DriveRoot) Then
            Throw New InvalidOperationException("The detected library drive does not contain a valid drive root.")
        End If

        For FolderIndex As Integer = 0 To DetectedDrive.RelativeFolders.Count - 1
            Dim RelativeFolder As String = DetectedDrive.RelativeFolders(FolderIndex)
            Dim FullFolderPath As String

            If RelativeFolder = "." Then
                FullFolderPath = DetectedDrive.DriveRoot
            Else
                FullFolderPath = Path.Combine(DetectedDrive.DriveRoot, RelativeFolder)
            End If

            If Directory.Exists(FullFolderPath) Then
                Return FullFolderPath
            End If
        Next

        ' Also reached when the folder list is empty.
        Throw New DirectoryNotFoundException("The KaraPlayer marker file was found, but none of its listed karaoke folders exist.")
    End Function

    ''' <summary>
    ''' Runs a fresh detection and formats it as plain text for display. The reason line appears
    ''' only for unusable drives, and folders are shown exactly as stored in the marker.
    ''' </summary>
    Public Shared Function GetDriveDetectionTestReport() As String
        Dim DetectedDrives As List(Of DetectedLibraryDriveInfo) = DetectMarkedLibraryDrives()
        Dim Report As New StringBuilder()

        Report.AppendLine("KaraPlayer library-drive detection test")
        Report.AppendLine()

        If DetectedDrives.Count = 0 Then
            Report.AppendLine("No KaraPlayer marker files were found on connected drives.")
            Return Report.ToString()
        End If

        Report.AppendLine("Marked drives found: " & DetectedDrives.Count.ToString())
        Report.AppendLine()

        For DriveIndex As Integer = 0 To DetectedDrives.Count - 1
            Dim DetectedDrive As DetectedLibraryDriveInfo = DetectedDrives(DriveIndex)

            Report.AppendLine("Drive: " & DetectedDrive.DriveRoot)

            If String.IsNullOrWhiteSpace(DetectedDrive.VolumeLabel) Then
                Report.AppendLine("Volume label: [none]")
            Else
                Report.AppendLine("Volume label: " & DetectedDrive.VolumeLabel)
            End If

            Report.AppendLine("Library key: " & DetectedDrive.LibraryKey)
            Report.AppendLine("Usable folders found: " & DetectedDrive.ExistingFolderCount.ToString())
            Report.AppendLine("Missing folders: " & DetectedDrive.MissingFolderCount.ToString())

            If DetectedDrive.IsUsable Then
                Report.AppendLine("Status: Usable")
            Else
                Report.AppendLine("Status: Not usable")
                Report.AppendLine("Reason: " & DetectedDrive.ErrorMessage)
            End If

            If DetectedDrive.RelativeFolders.Count > 0 Then
                Report.AppendLine("Folders:")

                For FolderIndex As Integer = 0 To DetectedDrive.RelativeFolders.Count - 1
                    Report.AppendLine("  " & DetectedDrive.RelativeFolders(FolderIndex))
                Next
            End If

            Report.AppendLine()
        Next

        Return Report.ToString()
    End Function

    ''' <summary>
    ''' Creates the marker on first use, or reads the existing one, then adds the selected folder
    ''' and writes the file. A marker that exists but has no LibraryKey throws from ReadMarkerFile
    ''' and is not overwritten, so the key of an existing library is never replaced.
    ''' </summary>
    Public Shared Function EnsureMarkerForSelectedFolder(SelectedFolder As String) As LibraryMarkerInfo
        If String.IsNullOrWhiteSpace(SelectedFolder) Then
            Throw New ArgumentException("No karaoke folder has been selected.")
        End If

        If Not Directory.Exists(SelectedFolder) Then
            Throw New DirectoryNotFoundException("The selected karaoke folder cannot be found.")
        End If

        ' A relative SelectedFolder is resolved against the current directory.
        Dim FullSelectedFolder As String = Path.GetFullPath(SelectedFolder)
        Dim DriveRoot As String = GetDriveRoot(FullSelectedFolder)

        If String.IsNullOrWhiteSpace(DriveRoot) Then
            Throw New InvalidOperationException("The drive root could not be identified.")
        End If

        Dim MarkerPath As String = Path.Combine(DriveRoot, MarkerFilename)
        Dim MarkerInfo As LibraryMarkerInfo

        If File.Exists(MarkerPath) Then
            MarkerInfo = ReadMarkerFile(MarkerPath)
        Else
            ' A new GUID gives each newly marked drive its own key. Two drives get the same key
            ' only if a marker file is copied between them.
            MarkerInfo = New LibraryMarkerInfo() With {
                .LibraryKey = Guid.NewGuid().ToString(),
                .DriveRoot = DriveRoot,
                .MarkerPath = MarkerPath
            }
        End If

        ' Overwrites what ReadMarkerFile derived, so both branches carry the root computed from
        ' the selected folder. WriteMarkerFile writes to this MarkerPath.
        MarkerInfo.DriveRoot = DriveRoot
        MarkerInfo.MarkerPath = MarkerPath

        ' Selecting the drive root itself gives ".", which AddRelativeFolder treats as the parent
        ' of every folder.
        Dim RelativeFolder As String = GetRelativeFolderPath(DriveRoot, FullSelectedFolder)
        AddRelativeFolder(MarkerInfo, RelativeFolder)
        WriteMarkerFile(MarkerInfo)

        Return MarkerInfo
    End Function

    ''' <summary>
    ''' The root of the drive that holds the path, as DriveInfo lists drives. Under Mono on Linux
    ''' Path.GetPathRoot gives "/" for every path, while a drive is a mount point, so the deepest
    ''' listed mount point holding the path is taken there.
    ''' </summary>
    Public Shared Function GetDriveRoot(FullPath As String) As String
        Dim DriveRoot As String = Path.GetPathRoot(FullPath)
        ' Windows and any empty root skip the mount search. On Unix GetPathRoot gives "/", which
        ' starts the search as the shallowest candidate.
        If Path.DirectorySeparatorChar <> "/"c OrElse String.IsNullOrEmpty(DriveRoot) Then Return DriveRoot
        ' A trailing slash on both sides makes the prefix test match whole path segments, so
        ' "/media/usb2/x" does not match mount "/media/usb".
        Dim FullTargetPath As String = Path.GetFullPath(FullPath).TrimEnd("/"c) & "/"
        For Each Drive As DriveInfo In DriveInfo.GetDrives()
            Dim MountPoint As String = Drive.RootDirectory.FullName.TrimEnd("/"c) & "/"
            ' The mount point carries a trailing slash but DriveRoot does not, hence the +1. Each
            ' match must be longer than the current best, so the deepest mount wins in any listing
            ' order. For "/media/usb/Karaoke" with mounts "/" and "/media/usb", "/" fails (1 > 2
            ' is false) and "/media/usb/" passes (11 > 2).
            If MountPoint.Length > DriveRoot.Length + 1 AndAlso FullTargetPath.StartsWith(MountPoint, StringComparison.Ordinal) Then
                DriveRoot = Drive.RootDirectory.FullName
            End If
        Next
        Return DriveRoot
    End Function

    ''' <summary>
    ''' Unlike MarkerExistsOnDrive, this throws for a missing marker and passes on ReadMarkerFile's
    ''' errors, such as InvalidDataException when there is no key.
    ''' </summary>
    Public Shared Function ReadMarkerFromDriveRoot(DriveRoot As String) As LibraryMarkerInfo
        If String.IsNullOrWhiteSpace(DriveRoot) Then
            Throw New ArgumentException("The drive root is missing.")
        End If

        Dim MarkerPath As String = Path.Combine(Path.GetFullPath(DriveRoot), MarkerFilename)

        If Not File.Exists(MarkerPath) Then
            Throw New FileNotFoundException("The KaraPlayer marker file could not be found.", MarkerPath)
        End If

        Return ReadMarkerFile(MarkerPath)
    End Function

    ''' <summary>
    ''' Any failure, such as invalid path characters in DriveRoot, reports False instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function MarkerExistsOnDrive(DriveRoot As String) As Boolean
        If String.IsNullOrWhiteSpace(DriveRoot) Then
            Return False
        End If

        Try
            Return File.Exists(Path.Combine(Path.GetFullPath(DriveRoot), MarkerFilename))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs no marker; works for files as well as folders. For D:\Karaoke\Pop\song.mp3 it gives
    ''' Karaoke\Pop\song.mp3, and for D:\ itself it gives ".". The out value is cleared first, so it
    ''' is empty on every False return.
    ''' </summary>
    Public Shared Function TryGetDriveRelativePath(FullPath As String, ByRef DriveRelativePath As String) As Boolean
        DriveRelativePath = ""

        If String.IsNullOrWhiteSpace(FullPath) Then
            Return False
        End If

        Try
            Dim FullTargetPath As String = Path.GetFullPath(FullPath)
            Dim DriveRoot As String = GetDriveRoot(FullTargetPath)

            If String.IsNullOrWhiteSpace(DriveRoot) Then
                Return False
            End If

            ' When the target is on another root, GetRelativePath returns the absolute target,
            ' which the rooted check below rejects.
            Dim Relative As String = Path.GetRelativePath(DriveRoot, FullTargetPath)
            Relative = NormaliseRelativeFolder(Relative)

            ' Anything beginning with two dots, or rooted, would point outside the drive root.
            If Relative.StartsWith("..", StringComparison.Ordinal) OrElse Path.IsPathRooted(Relative) Then
                Return False
            End If

            DriveRelativePath = Relative
            Return True
        Catch
            DriveRelativePath = ""
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the portable reference that TryResolveMarkedPath consumes. It succeeds only when the
    ''' path's drive holds a marker with a key; every failure, including exceptions, leaves both
    ''' outputs empty.
    ''' </summary>
    Public Shared Function TryCreateMarkedPathReference(FullPath As String, ByRef LibraryKey As String, ByRef DriveRelativePath As String) As Boolean
        LibraryKey = ""
        DriveRelativePath = ""

        If String.IsNullOrWhiteSpace(FullPath) Then
            Return False
        End If

        Try
            Dim FullTargetPath As String = Path.GetFullPath(FullPath)
            Dim DriveRoot As String = GetDriveRoot(FullTargetPath)

            If String.IsNullOrWhiteSpace(DriveRoot) Then
                Return False
            End If

            ' Checking first avoids the exception ReadMarkerFromDriveRoot throws for a missing
            ' marker on the common unmarked path.
            If Not MarkerExistsOnDrive(DriveRoot) Then
                Return False
            End If

            Dim MarkerInfo As LibraryMarkerInfo = ReadMarkerFromDriveRoot(DriveRoot)

            If MarkerInfo Is Nothing OrElse String.IsNullOrWhiteSpace(MarkerInfo.LibraryKey) Then
                Return False
            End If

            Dim Relative As String = ""

            If Not TryGetDriveRelativePath(FullTargetPath, Relative) Then
                Return False
            End If

            LibraryKey = MarkerInfo.LibraryKey.Trim()
            DriveRelativePath = Relative
            Return True
        Catch
            LibraryKey = ""
            DriveRelativePath = ""
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans every ready drive whose marker key equals LibraryKey, ignoring case, and where the
    ''' relative path exists as a file or folder. It succeeds only when exactly one distinct full
    ''' path is found. For example, key K on both E:\ and F:\ with Karaoke\a.mp3 present on both
    ''' gives two matches, so it returns False.
    ''' </summary>
    Public Shared Function TryResolveMarkedPath(LibraryKey As String, DriveRelativePath As String, ByRef ResolvedFullPath As String) As Boolean
        ResolvedFullPath = ""

        ' Concatenating with "" turns Nothing into an empty string before Trim.
        Dim WantedLibraryKey As String = (LibraryKey & "").Trim()

        If String.IsNullOrWhiteSpace(WantedLibraryKey) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(DriveRelativePath) Then
            Return False
        End If

        Dim Relative As String = ""

        Try
            Relative = NormaliseRelativeFolder(DriveRelativePath)
        Catch
            Return False
        End Try

        ' The same escape check as on the way out, so a stored reference cannot reach outside the
        ' matched drive.
        If Relative.StartsWith("..", StringComparison.Ordinal) OrElse Path.IsPathRooted(Relative) Then
            Return False
        End If

        Dim Matches As New List(Of String)()
        Dim Drives() As DriveInfo = DriveInfo.GetDrives()

        For DriveIndex As Integer = 0 To Drives.Length - 1
            Dim CurrentDrive As DriveInfo = Drives(DriveIndex)

            Try
                If CurrentDrive Is Nothing OrElse Not CurrentDrive.IsReady Then
                    Continue For
                End If

                Dim DriveRoot As String = CurrentDrive.RootDirectory.FullName

                If Not MarkerExistsOnDrive(DriveRoot) Then
                    Continue For
                End If

                Dim MarkerInfo As LibraryMarkerInfo = ReadMarkerFromDriveRoot(DriveRoot)

                ' ReadMarkerFile already trims the stored key, so only the wanted key needed
                ' trimming.
                If MarkerInfo Is Nothing OrElse Not String.Equals(MarkerInfo.LibraryKey, WantedLibraryKey, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim FullTargetPath As String

                If Relative = "." Then
                    FullTargetPath = DriveRoot
                Else
                    FullTargetPath = Path.Combine(DriveRoot, Relative)
                End If

                ' Normalises the combined path so the duplicate check below compares like with
                ' like.
                FullTargetPath = Path.GetFullPath(FullTargetPath)

                If Not Directory.Exists(FullTargetPath) AndAlso Not File.Exists(FullTargetPath) Then
                    Continue For
                End If

                ' One volume can be listed twice under the same root; such a duplicate counts once
                ' and does not cause an ambiguity failure.
                Dim AlreadyAdded As Boolean = False

                For MatchIndex As Integer = 0 To Matches.Count - 1
                    If String.Equals(Matches(MatchIndex), FullTargetPath, StringComparison.OrdinalIgnoreCase) Then
                        AlreadyAdded = True
                        Exit For
                    End If
                Next

                If Not AlreadyAdded Then
                    Matches.Add(FullTargetPath)
                End If
            Catch
                ' Ignore unavailable drives.
            End Try
        Next

        ' Zero matches means not found; more than one means the reference is ambiguous, and no
        ' drive is guessed.
        If Matches.Count <> 1 Then
            Return False
        End If

        ResolvedFullPath = Matches(0)
        Return True
    End Function

    ''' <summary>
    ''' Like TryResolveMarkedPath but accepts any marker key. It reports the key of the single drive
    ''' where the relative path exists, failing on zero or several distinct matches.
    ''' </summary>
    Public Shared Function TryResolveUniqueMarkedPath(DriveRelativePath As String, ByRef LibraryKey As String, ByRef ResolvedFullPath As String) As Boolean
        LibraryKey = ""
        ResolvedFullPath = ""

        If String.IsNullOrWhiteSpace(DriveRelativePath) Then
            Return False
        End If

        Dim Relative As String = ""

        Try
            Relative = NormaliseRelativeFolder(DriveRelativePath)
        Catch
            Return False
        End Try

        If Relative.StartsWith("..", StringComparison.Ordinal) OrElse Path.IsPathRooted(Relative) Then
            Return False
        End If

        Dim Matches As New List(Of String)()
        Dim MatchKeys As New List(Of String)()

        Dim Drives() As DriveInfo = DriveInfo.GetDrives()

        For DriveIndex As Integer = 0 To Drives.Length - 1
            Dim CurrentDrive As DriveInfo = Drives(DriveIndex)

            Try
                If CurrentDrive Is Nothing OrElse Not CurrentDrive.IsReady Then
                    Continue For
                End If

                Dim DriveRoot As String = CurrentDrive.RootDirectory.FullName

                If Not MarkerExistsOnDrive(DriveRoot) Then
                    Continue For
                End If

                Dim MarkerInfo As LibraryMarkerInfo = ReadMarkerFromDriveRoot(DriveRoot)

                If MarkerInfo Is Nothing OrElse String.IsNullOrWhiteSpace(MarkerInfo.LibraryKey) Then
                    Continue For
                End If

                Dim FullTargetPath As String

                If Relative = "." Then
                    FullTargetPath = DriveRoot
                Else
                    FullTargetPath = Path.Combine(DriveRoot, Relative)
                End If

                FullTargetPath = Path.GetFullPath(FullTargetPath)

                If Not Directory.Exists(FullTargetPath) AndAlso Not File.Exists(FullTargetPath) Then
                    Continue For
                End If

                ' Duplicates are skipped before either list grows, so MatchKeys(i) always belongs
                ' to Matches(i).
                Dim AlreadyAdded As Boolean = False

                For MatchIndex As Integer = 0 To Matches.Count - 1
                    If String.Equals(Matches(MatchIndex), FullTargetPath, StringComparison.OrdinalIgnoreCase) Then
                        AlreadyAdded = True
                        Exit For
                    End If
                Next

                If AlreadyAdded Then
                    Continue For
                End If

                MatchKeys.Add(MarkerInfo.LibraryKey.Trim())
                Matches.Add(FullTargetPath)
            Catch
                ' Ignore unavailable drives.
            End Try
        Next

        If Matches.Count <> 1 Then
            Return False
        End If

        LibraryKey = MatchKeys(0)
        ResolvedFullPath = Matches(0)
        Return True
    End Function

    ''' <summary>
    ''' Only lines starting with a known prefix, compared without regard to case, are used; blank,
    ''' unknown and MarkerVersion lines are skipped. When a key repeats, the last value wins, except
    ''' for folders, which accumulate.
    ''' </summary>
    Private Shared Function ReadMarkerFile(MarkerPath As String) As LibraryMarkerInfo
        ' For a marker at a drive root, GetDriveRoot of the marker path gives that root.
        Dim MarkerInfo As New LibraryMarkerInfo() With {
            .MarkerPath = MarkerPath,
            .DriveRoot = GetDriveRoot(MarkerPath)
        }

        Dim MarkerLines() As String = File.ReadAllLines(MarkerPath)

        For LineIndex As Integer = 0 To MarkerLines.Length - 1
            ' Trimming first lets indented lines and trailing spaces still match their prefixes.
            Dim CurrentLine As String = MarkerLines(LineIndex).Trim()

            If CurrentLine.StartsWith("LibraryKey=", StringComparison.OrdinalIgnoreCase) Then
                MarkerInfo.LibraryKey = CurrentLine.Substring("LibraryKey=".Length).Trim()

            ElseIf CurrentLine.StartsWith("TrackCount=", StringComparison.OrdinalIgnoreCase) Then
                Dim TrackCountText As String = CurrentLine.Substring("TrackCount=".Length).Trim()
                ' TryParse writes 0 on failure, and VB copies that back into the property, so
                ' unparseable text reads as zero.
                Integer.TryParse(TrackCountText, MarkerInfo.TrackCount)

            ElseIf CurrentLine.StartsWith("ContentFingerprint=", StringComparison.OrdinalIgnoreCase) Then
                MarkerInfo.ContentFingerprint = CurrentLine.Substring("ContentFingerprint=".Length).Trim()

            ElseIf CurrentLine.StartsWith("LastScannedUtc=", StringComparison.OrdinalIgnoreCase) Then
                MarkerInfo.LastScannedUtc = CurrentLine.Substring("LastScannedUtc=".Length).Trim()

            ElseIf CurrentLine.StartsWith("Folder=", StringComparison.OrdinalIgnoreCase) Then
                Dim RelativeFolder As String = CurrentLine.Substring("Folder=".Length).Trim()
                ' Normalising before the duplicate check makes "Music/Pop/" and "music\pop" one
                ' entry.
                RelativeFolder = NormaliseRelativeFolder(RelativeFolder)

                If Not MarkerInfo.RelativeFolders.Contains(RelativeFolder, StringComparer.OrdinalIgnoreCase) Then
                    MarkerInfo.RelativeFolders.Add(RelativeFolder)
                End If
            End If
        Next

        ' A marker with no key cannot be matched by any resolver, so it is refused as invalid data
        ' rather than returned.
        If String.IsNullOrWhiteSpace(MarkerInfo.LibraryKey) Then
            Throw New InvalidDataException("The KaraPlayer marker file does not contain a valid LibraryKey.")
        End If

        Return MarkerInfo
    End Function

    ''' <summary>
    ''' Overwrites the whole file from the object. Fixed order: version, key, folders, then the
    ''' optional scan fields.
    ''' </summary>
    Private Shared Sub WriteMarkerFile(MarkerInfo As LibraryMarkerInfo)
        If MarkerInfo Is Nothing Then
            Throw New ArgumentNullException("MarkerInfo")
        End If

        If String.IsNullOrWhiteSpace(MarkerInfo.LibraryKey) Then
            Throw New InvalidOperationException("The library marker does not contain a LibraryKey.")
        End If

        Dim Builder As New StringBuilder()
        Builder.AppendLine("MarkerVersion=" & MarkerVersion)
        Builder.AppendLine("LibraryKey=" & MarkerInfo.LibraryKey)

        For FolderIndex As Integer = 0 To MarkerInfo.RelativeFolders.Count - 1
            Builder.AppendLine("Folder=" & MarkerInfo.RelativeFolders(FolderIndex))
        Next

        ' Zero and negative counts are left out; reading back treats a missing line as zero.
        If MarkerInfo.TrackCount > 0 Then
            Builder.AppendLine("TrackCount=" & MarkerInfo.TrackCount.ToString())
        End If

        If Not String.IsNullOrWhiteSpace(MarkerInfo.ContentFingerprint) Then
            Builder.AppendLine("ContentFingerprint=" & MarkerInfo.ContentFingerprint)
        End If

        If Not String.IsNullOrWhiteSpace(MarkerInfo.LastScannedUtc) Then
            Builder.AppendLine("LastScannedUtc=" & MarkerInfo.LastScannedUtc)
        End If

        ' UTF-8 without a byte-order mark, so the file holds only the text lines.
        File.WriteAllText(MarkerInfo.MarkerPath, Builder.ToString(), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Adds one folder while keeping the list free of entries nested inside another listed entry on
    ''' the selected side. For example, ["Music\Pop", "Video"] plus "Music" becomes ["Video",
    ''' "Music"], while ["Music"] plus "Music\Pop" becomes ["Music", "Music\Pop"].
    ''' </summary>
    Private Shared Sub AddRelativeFolder(MarkerInfo As LibraryMarkerInfo, RelativeFolder As String)
        Dim CleanRelativeFolder As String = NormaliseRelativeFolder(RelativeFolder)

        ' The selected folder is always listed, since the scan registers only listed folders. A
        ' listed folder inside it is replaced by it; a listed folder around it stays.
        ' Walks backwards so RemoveAt cannot shift an entry that has not been checked yet.
        For FolderIndex As Integer = MarkerInfo.RelativeFolders.Count - 1 To 0 Step -1
            ' Entries are normalised again here because a caller may have put un-normalised text
            ' into RelativeFolders.
            Dim ExistingFolder As String = NormaliseRelativeFolder(MarkerInfo.RelativeFolders(FolderIndex))

            ' An exact match, ignoring case, means the folder is already listed, so nothing is
            ' added or written differently.
            If PathsMatch(ExistingFolder, CleanRelativeFolder) Then
                Return
            End If

            If IsSameFolderOrChild(CleanRelativeFolder, ExistingFolder) Then
                MarkerInfo.RelativeFolders.RemoveAt(FolderIndex)
            End If
        Next

        ' Appended last, so existing folders keep their priority in
        ' GetFirstExistingLibraryFolderPath.
        MarkerInfo.RelativeFolders.Add(CleanRelativeFolder)
    End Sub

    ''' <summary>
    ''' Throws instead of returning False, because EnsureMarkerForSelectedFolder must not write a
    ''' marker entry that points off the drive.
    ''' </summary>
    Private Shared Function GetRelativeFolderPath(DriveRoot As String, SelectedFolder As String) As String
        Dim RelativeFolder As String = Path.GetRelativePath(DriveRoot, SelectedFolder)
        RelativeFolder = NormaliseRelativeFolder(RelativeFolder)

        If RelativeFolder.StartsWith("..", StringComparison.Ordinal) OrElse Path.IsPathRooted(RelativeFolder) Then
            Throw New InvalidOperationException("The selected karaoke folder is not located on the expected drive.")
        End If

        Return RelativeFolder
    End Function

    ''' <summary>
    ''' Produces the single stored form: trimmed, backslash-separated, no trailing separator, and
    ''' "." for the root. For example, " Music/Pop/ " gives Music\Pop, and "\" or "" gives ".".
    ''' </summary>
    Friend Shared Function NormaliseRelativeFolder(RelativeFolder As String) As String
        ' Trim runs on the input directly, so RelativeFolder must not be Nothing; callers check
        ' for blank input first.
        Dim CleanRelativeFolder As String = RelativeFolder.Trim().Replace("/"c, "\"c)

        If CleanRelativeFolder = "" Then
            Return "."
        End If

        ' A second empty check is needed because input made only of separators is not empty until
        ' this trim.
        CleanRelativeFolder = CleanRelativeFolder.TrimEnd("\"c)

        If CleanRelativeFolder = "" Then
            Return "."
        End If

        Return CleanRelativeFolder
    End Function

    ''' <summary>
    ''' Paths are compared without regard to case, matching Windows file-name rules, on every
    ''' platform.
    ''' </summary>
    Private Shared Function PathsMatch(FirstPath As String, SecondPath As String) As Boolean
        Return String.Equals(FirstPath, SecondPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Both arguments are expected in normalised form from NormaliseRelativeFolder.
    ''' </summary>
    Private Shared Function IsSameFolderOrChild(PossibleParent As String, PossibleChild As String) As Boolean
        If PathsMatch(PossibleParent, PossibleChild) Then
            Return True
        End If

        ' The root contains every folder, so selecting "." removes every listed folder in
        ' AddRelativeFolder.
        If PossibleParent = "." Then
            Return True
        End If

        ' Appending the separator stops a sibling with a longer name from matching. "Music" is a
        ' parent of "Music\Pop" but not of "Musical".
        Return PossibleChild.StartsWith(PossibleParent & "\", StringComparison.OrdinalIgnoreCase)
    End Function
End Class

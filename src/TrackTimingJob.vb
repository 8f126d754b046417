' Decides whether stored timing markers for one location can be reused, and builds new ones when
' they cannot. A location is either an audio file plus a graphics file, or one ZIP archive whose
' two named members are extracted to a temporary folder for analysis. ReuseCached tries a direct
' match first. For version 1 markers it then re-hashes the content and, when only timestamps
' moved, stamps the new ticks and saves the marker. Analyse runs under a process-wide gate, so one
' job analyses at a time.
Imports System.Threading

Friend Class TrackTimingJob
    ''' <summary>
    ''' Shared by every instance with a count of one, so concurrent Analyse calls queue here.
    ''' </summary>
    Private Shared ReadOnly analysisGate As New SemaphoreSlim(1, 1)

    Public Property LocationID As Integer
    Public Property Audio As String
    Public Property Graphics As String
    Public Property Supported As Boolean
    Public Property AudioEntry As String
    Public Property GraphicsEntry As String

    ''' <summary>
    ''' Decided only by the Audio extension, ignoring case, so "Song.ZIP" is an archive; Graphics is
    ''' then unused and the entry names pick the members.
    ''' </summary>
    Public ReadOnly Property IsZip As Boolean
        Get
            Return String.Equals(IO.Path.GetExtension(Audio), ".zip", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Function Matches(marker As TrackTimingMarkers) As Boolean
        If marker Is Nothing Then Return False
        ' Archive jobs are compared by archive path plus the two member names rather than by two
        ' file paths.
        If Not IsZip Then Return marker.Matches(Audio, Graphics)
        Return marker.MatchesArchive(Audio, AudioEntry, GraphicsEntry)
    End Function

    Public Function ReuseCached(marker As TrackTimingMarkers, cancel As CancellationToken) As Boolean
        cancel.ThrowIfCancellationRequested()
        If Matches(marker) Then Return True

        ' Entries from the prior schema are recomputed instead of migrated.
        If marker Is Nothing OrElse marker.Version <> 1 Then Return False

        ' A missing audio file or archive means no reuse.
        Dim audioInfo As New IO.FileInfo(Audio)
        If Not audioInfo.Exists Then Return False

        ' Size and ticks are captured before hashing so a change made while hashing can be
        ' detected afterwards.
        Dim audioSize As Long = audioInfo.Length
        Dim audioTicks As Long = audioInfo.LastWriteTimeUtc.Ticks

        If IsZip Then
            ' Cheap size and name checks come first, so a mismatch is rejected without reading the
            ' whole archive.
            If audioSize <> marker.ArchiveSize OrElse String.IsNullOrEmpty(marker.ArchiveHash) _
               OrElse Not String.Equals(AudioEntry, marker.AudioEntry, StringComparison.OrdinalIgnoreCase) _
               OrElse Not String.Equals(GraphicsEntry, marker.GraphicsEntry, StringComparison.OrdinalIgnoreCase) Then Return False

            If Not String.Equals(TrackTimingAnalysis.Fingerprint(Audio, cancel), marker.ArchiveHash, StringComparison.OrdinalIgnoreCase) Then Return False
            ' The file is re-read after hashing; if it changed meanwhile, the hash may not
            ' describe the current bytes, so reuse is refused.
            audioInfo.Refresh()
            If Not audioInfo.Exists OrElse audioInfo.Length <> audioSize OrElse audioInfo.LastWriteTimeUtc.Ticks <> audioTicks Then Return False

            ' Content is proven equal, so only the timestamp is refreshed before saving.
            marker.ArchiveTicks = audioTicks
        Else
            Dim graphicsInfo As New IO.FileInfo(Graphics)
            If Not graphicsInfo.Exists OrElse audioSize <> marker.AudioSize OrElse graphicsInfo.Length <> marker.GraphicsSize _
               OrElse String.IsNullOrEmpty(marker.AudioHash) OrElse String.IsNullOrEmpty(marker.GraphicsHash) Then Return False

            Dim graphicsSize As Long = graphicsInfo.Length
            Dim graphicsTicks As Long = graphicsInfo.LastWriteTimeUtc.Ticks
            If Not String.Equals(TrackTimingAnalysis.Fingerprint(Audio, cancel), marker.AudioHash, StringComparison.OrdinalIgnoreCase) _
               OrElse Not String.Equals(TrackTimingAnalysis.Fingerprint(Graphics, cancel), marker.GraphicsHash, StringComparison.OrdinalIgnoreCase) Then Return False

            audioInfo.Refresh()
            graphicsInfo.Refresh()
            If Not audioInfo.Exists OrElse Not graphicsInfo.Exists OrElse audioInfo.Length <> audioSize OrElse graphicsInfo.Length <> graphicsSize _
               OrElse audioInfo.LastWriteTimeUtc.Ticks <> audioTicks OrElse graphicsInfo.LastWriteTimeUtc.Ticks <> graphicsTicks Then Return False

            marker.AudioTicks = audioTicks
            marker.GraphicsTicks = graphicsTicks
        End If

        ' Checked again so a job cancelled during hashing saves nothing.
        cancel.ThrowIfCancellationRequested()
        DatabaseHelper.SaveTiming(LocationID, marker)
        Return True
    End Function

    Public Function Analyse(cancel As CancellationToken) As TrackTimingMarkers
        ' Wait sits outside the Try because a cancelled Wait never acquires the gate and must not
        ' reach Release.
        analysisGate.Wait(cancel)
        Try
            cancel.ThrowIfCancellationRequested()
            Return AnalyseCore(cancel)
        Finally
            analysisGate.Release()
        End Try
    End Function

    Private Function AnalyseCore(cancel As CancellationToken) As TrackTimingMarkers
        If Not IsZip Then Return TrackTimingAnalysis.Analyse(Audio, Graphics, cancel)

        ' ZIP locations reference members inside one archive.
        Dim audioInfo As New IO.FileInfo(Audio)
        ' Recorded before extraction, so the marker describes the archive as it was when reading
        ' began.
        Dim audioSize As Long = audioInfo.Length
        Dim audioTicks As Long = audioInfo.LastWriteTimeUtc.Ticks
        Dim archiveHash As String = TrackTimingAnalysis.Fingerprint(Audio, cancel)

        ' The "N" format gives 32 hex digits without hyphens, making a folder name unique to this
        ' call; the member files get fixed names whatever the entries are called.
        Dim tempFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "KaraPlayerTimingZip-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(tempFolder)
        Dim tempAudio As String = IO.Path.Combine(tempFolder, "track.mp3")
        Dim tempGraphics As String = IO.Path.Combine(tempFolder, "track.cdg")

        Try
            Dim marker As TrackTimingMarkers
            Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(Audio)
                ExtractEntry(archive, AudioEntry, tempAudio, cancel)
                ExtractEntry(archive, GraphicsEntry, tempGraphics, cancel)
            End Using

            ' The archive is already closed here, so its handle is not held during analysis.
            marker = TrackTimingAnalysis.Analyse(tempAudio, tempGraphics, cancel)
            marker.ArchiveSize = audioSize
            marker.ArchiveTicks = audioTicks
            marker.ArchiveHash = archiveHash
            marker.AudioEntry = AudioEntry
            marker.GraphicsEntry = GraphicsEntry

            ' An IOException is thrown instead of returning a marker that may describe older
            ' bytes.
            If Not Matches(marker) Then Throw New IO.IOException("Archive changed during analysis.")
            Return marker
        Finally
            ' Files are removed before the folder because a non-recursive Directory.Delete needs
            ' an empty folder.
            IO.File.Delete(tempAudio)
            IO.File.Delete(tempGraphics)
            IO.Directory.Delete(tempFolder)
        End Try
    End Function

    Private Shared Sub ExtractEntry(archive As IO.Compression.ZipArchive, name As String, target As String, cancel As CancellationToken)
        ' Full paths are compared ignoring case, so two members differing only in case count as
        ' ambiguous.
        Dim found As IO.Compression.ZipArchiveEntry() = archive.Entries.Where(Function(e) String.Equals(e.FullName, name, StringComparison.OrdinalIgnoreCase)).ToArray()
        If found.Length <> 1 Then Throw New IO.InvalidDataException("Missing or ambiguous ZIP member: " & name)
        ' The declared size is checked up front; it comes from the archive itself, so the copy
        ' loop counts real bytes too.
        If found(0).Length > 1073741824L Then Throw New IO.InvalidDataException("ZIP member exceeds the 1 GB analysis limit.")

        Using input As IO.Stream = found(0).Open(), output As IO.FileStream = IO.File.Create(target)
            ' Upper bound 65535 gives a 64 KiB buffer.
            Dim buffer(65535) As Byte
            Dim expanded As Long
            Do
                cancel.ThrowIfCancellationRequested()
                Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                expanded += count
                ' Checked before writing, so no more than 1 GiB ever reaches the disk.
                If expanded > 1073741824L Then Throw New IO.InvalidDataException("Expanded ZIP member is too large.")
                output.Write(buffer, 0, count)
            Loop
        End Using
    End Sub
End Class

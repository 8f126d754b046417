' Copies karaoke songs from an intake folder into a fixed folder under the active library and
' records them in the SQLite catalogue. ImportDownloadedSongs scans the intake tree once, then
' handles MP3+CDG pairs, standalone MP4s and ZIP archives in that order. Each stage decides per
' file whether to copy, reuse an identical destination or skip a differing one, and appends
' accepted destinations to a shared ImportedTracks list guarded by a shared path set.
' ImportTracksIntoCatalogue then writes that list in one transaction. One result object
' accumulates every counter, and ReportProgress snapshots it after each work item.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports Microsoft.Data.Sqlite

''' <summary>
''' All members are Shared and the class keeps no state between calls, so everything an import needs
''' travels through parameters and the Result object.
''' </summary>
Public Class DownloadedSongsImportHelper
    ' Downloaded-songs intake is a user-selected folder.
    ' KaraPlayer's fixed permanent folder under the active library remains "Downloaded Songs".

    Public Const PermanentFolderName As String = "Downloaded Songs"

    ''' <summary>
    ''' Outcome of comparing one source with its intended destination: AddFile when nothing is there
    ''' yet, ReuseExistingFile when the destination is the same path or has identical content, and
    ''' Collision when a different file already holds the name. Callers never write over a
    ''' destination on Collision.
    ''' </summary>
    Private Enum FileCopyDecision
        AddFile
        ReuseExistingFile
        Collision
    End Enum

    ''' <summary>
    ''' One accepted destination waiting to be catalogued. MediaType is "MP3G", "MP4" or "ZIP"; for
    ''' ZIP the primary path is the copied archive and the two entry names identify the pair inside
    ''' it. The content sizes use -1 to mean that the length is read from disk during cataloguing,
    ''' and only ZIP tracks set them.
    ''' </summary>
    Private Class ImportedDownloadedTrack
        Public Property MediaType As String = "MP3G"
        Public Property PrimaryPath As String = ""
        Public Property CdgPath As String = ""

        Public Property ZipMp3EntryName As String = ""
        Public Property ZipCdgEntryName As String = ""
        Public Property PrimaryContentSize As Long = -1
        Public Property CdgContentSize As Long = -1
    End Class

    ''' <summary>
    ''' A pair or MP4 found inside an archive, together with the flattened destination paths it
    ''' would be extracted to. For MP4 candidates CdgEntry stays Nothing and DestinationCdgPath is
    ''' empty.
    ''' </summary>
    Private Class DownloadedZipTrackCandidate
        Public Property MediaType As String = "MP3G"
        Public Property PrimaryEntry As ZipArchiveEntry
        Public Property CdgEntry As ZipArchiveEntry
        Public Property DestinationPrimaryPath As String = ""
        Public Property DestinationCdgPath As String = ""
    End Class

    ''' <summary>
    ''' Per-extension results of one recursive scan; each list keeps the order the scan met the
    ''' files in, which is also the order they are processed.
    ''' </summary>
    Private Class DownloadedSongIntakeFileLists
        Public ReadOnly Mp3Files As New List(Of String)()
        Public ReadOnly CdgFiles As New List(Of String)()
        Public ReadOnly Mp4Files As New List(Of String)()
        Public ReadOnly ZipFiles As New List(Of String)()
    End Class


    ''' <summary>
    ''' Snapshot sent to the progress reporter. A new instance is built for every report, so a
    ''' receiver on another thread never sees its counters change. It carries no FoldersSkipped,
    ''' MarkerSummaryRefreshed or StoredTrackCount; those appear only in the final result.
    ''' </summary>
    Public Class DownloadedSongsImportProgress
        Public Property Stage As String = ""
        Public Property CompletedWorkItems As Integer
        Public Property TotalWorkItems As Integer
        Public Property ProgressPercent As Integer

        Public Property Mp3FilesChecked As Integer
        Public Property Mp4FilesChecked As Integer
        Public Property ZipFilesChecked As Integer
        Public Property ValidPairsFound As Integer
        Public Property ValidMp4FilesFound As Integer
        Public Property ValidZipPairsFound As Integer
        Public Property ValidZipMp4FilesFound As Integer
        Public Property PairsCopied As Integer
        Public Property Mp4FilesCopied As Integer
        Public Property ZipTracksCopied As Integer
        Public Property ExistingDestinationPairs As Integer
        Public Property ExistingDestinationMp4Files As Integer
        Public Property ExistingDestinationZipTracks As Integer
        Public Property MissingCdgFiles As Integer
        Public Property MissingMp3Files As Integer
        Public Property CollisionPairsSkipped As Integer
        Public Property ZipArchivesSkipped As Integer
        Public Property TracksInserted As Integer
        Public Property ExistingTracksRecognised As Integer
        Public Property NewLocationsAdded As Integer
        Public Property ExistingLocationsRefreshed As Integer
    End Class

    ''' <summary>
    ''' Running totals for one import, changed in place by every stage and returned to the caller.
    ''' Some counters are shared between stages: CollisionPairsSkipped rises for MP3+CDG pairs, MP4
    ''' files and ZIP tracks alike.
    ''' </summary>
    Public Class DownloadedSongsImportResult
        Public Property IntakeFolder As String = ""
        Public Property PermanentFolder As String = ""

        Public Property Mp3FilesChecked As Integer
        Public Property Mp4FilesChecked As Integer
        Public Property ZipFilesChecked As Integer
        Public Property ValidPairsFound As Integer
        Public Property ValidMp4FilesFound As Integer
        Public Property ValidZipPairsFound As Integer
        Public Property ValidZipMp4FilesFound As Integer
        Public Property PairsCopied As Integer
        Public Property Mp4FilesCopied As Integer
        Public Property ZipTracksCopied As Integer
        Public Property ExistingDestinationPairs As Integer
        Public Property ExistingDestinationMp4Files As Integer
        Public Property ExistingDestinationZipTracks As Integer
        Public Property MissingCdgFiles As Integer
        Public Property MissingMp3Files As Integer
        Public Property CollisionPairsSkipped As Integer
        Public Property ZipArchivesSkipped As Integer
        Public Property FoldersSkipped As Integer

        Public Property TracksInserted As Integer
        Public Property ExistingTracksRecognised As Integer
        Public Property NewLocationsAdded As Integer
        Public Property ExistingLocationsRefreshed As Integer

        Public Property MarkerSummaryRefreshed As Boolean
        Public Property StoredTrackCount As Integer
    End Class

    ''' <summary>
    ''' Inputs are validated and made absolute before anything is written, the catalogue lookup for
    ''' the library runs before any copy so an unregistered library fails with nothing copied, and
    ''' the three stages share one work-item counter passed ByRef so the percentage runs on
    ''' continuously from one stage to the next.
    ''' </summary>
    Public Shared Function ImportDownloadedSongs(
            IntakeFolder As String,
            ActiveLibraryFolder As String,
            ProgressReporter As IProgress(Of DownloadedSongsImportProgress)) As DownloadedSongsImportResult

        ' The checks run in this order so a missing intake folder is reported before any library
        ' problem; none of them creates a folder.
        If String.IsNullOrWhiteSpace(IntakeFolder) Then Throw New ArgumentException("The downloaded-songs intake folder has not been configured.")
        If Not Directory.Exists(IntakeFolder) Then Throw New DirectoryNotFoundException("The downloaded-songs intake folder cannot be found.")
        If String.IsNullOrWhiteSpace(ActiveLibraryFolder) Then Throw New ArgumentException("The active karaoke library folder is missing.")
        If Not Directory.Exists(ActiveLibraryFolder) Then Throw New DirectoryNotFoundException("The active karaoke library folder cannot be found.")

        Dim FullIntakeFolder = Path.GetFullPath(IntakeFolder)
        Dim FullActiveLibraryFolder = Path.GetFullPath(ActiveLibraryFolder)
        Dim FullPermanentFolder = Path.GetFullPath(Path.Combine(FullActiveLibraryFolder, PermanentFolderName))
        ' Runs before CreateDirectory, so a rejected layout does not leave a new permanent folder
        ' behind. An intake folder equal to the permanent folder is allowed; then every source is
        ' its own destination and is reused rather than copied.
        ValidateFolderRelationship(FullIntakeFolder, FullPermanentFolder)
        Directory.CreateDirectory(FullPermanentFolder)

        Dim Result As New DownloadedSongsImportResult() With {
            .IntakeFolder = FullIntakeFolder,
            .PermanentFolder = FullPermanentFolder
        }

        ' Build all file lists before copying.
        ' MP3+CDG files are processed as pairs, MP4 files individually, and ZIP archives last.
        ReportProgress(Result, ProgressReporter, "Scanning downloaded songs.")
        ' The scan happens once, before anything is copied, so files this run writes into the
        ' permanent folder are never picked up by it, even when that folder is the intake folder.
        Dim IntakeFileLists = GetImportFilesRecursively(FullIntakeFolder, Result)

        Dim Mp3Files = IntakeFileLists.Mp3Files
        Dim CdgFiles = IntakeFileLists.CdgFiles
        Dim Mp4Files = IntakeFileLists.Mp4Files
        Dim ZipFiles = IntakeFileLists.ZipFiles

        ' Counts CDG files with no MP3 beside them, for reporting only: the MP3 stage is driven by
        ' MP3 files, so such CDGs are never copied. For Song.cdg the check looks for Song.mp3 in
        ' the same folder.
        For I = 0 To CdgFiles.Count - 1
            Dim Mp3Path = Path.ChangeExtension(CdgFiles(I), ".mp3")
            If Not File.Exists(Mp3Path) Then
                Result.MissingMp3Files += 1
            End If
        Next

        ' Absolute paths of every available location already catalogued for this library folder,
        ' not only downloaded ones; the stages use it to recognise re-imports. This call also
        ' resolves the library folder ID and throws if it is unregistered, before any file is
        ' copied.
        Dim CataloguedDestinationPrimaryPaths = GetCataloguedDownloadedPrimaryPaths(FullActiveLibraryFolder)
        Dim ImportedTracks As New List(Of ImportedDownloadedTrack)()
        ' Keeps any destination from being queued twice for cataloguing across all three stages,
        ' compared without regard to case.
        Dim ImportedDestinationPrimaryPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Each MP3 file, MP4 file and ZIP archive is one work item; CDGs add none and ZIP entries
        ' add none. Example: 10 MP3s, 4 MP4s and 2 ZIPs give 16 items; after the MP3 stage
        ' 10/16*100 is 62.5, which CInt rounds to even, reporting 62 percent.
        Dim TotalImportWorkItems = Mp3Files.Count + Mp4Files.Count + ZipFiles.Count
        Dim CompletedWorkItems = 0

        ' Download-stage order:
        '   1. valid MP3+CDG pairs
        '   2. valid MP4-only files
        '   3. ZIP archives containing MP3+CDG pairs or MP4 files
        ProcessDownloadedMp3GFiles(
            FullIntakeFolder,
            FullPermanentFolder,
            Mp3Files,
            CataloguedDestinationPrimaryPaths,
            ImportedTracks,
            ImportedDestinationPrimaryPaths,
            Result,
            ProgressReporter,
            TotalImportWorkItems,
            CompletedWorkItems)

        ProcessDownloadedMp4Files(
            FullIntakeFolder,
            FullPermanentFolder,
            Mp4Files,
            CataloguedDestinationPrimaryPaths,
            ImportedTracks,
            ImportedDestinationPrimaryPaths,
            Result,
            ProgressReporter,
            TotalImportWorkItems,
            CompletedWorkItems)

        ProcessDownloadedZipFiles(
            FullIntakeFolder,
            FullPermanentFolder,
            ZipFiles,
            CataloguedDestinationPrimaryPaths,
            ImportedTracks,
            ImportedDestinationPrimaryPaths,
            Result,
            ProgressReporter,
            TotalImportWorkItems,
            CompletedWorkItems)

        ' Completed equals total here, so the bar shows 100 percent while the database work, which
        ' has no work items of its own, runs.
        ReportProgress(Result, ProgressReporter, "Updating track catalogue.", TotalImportWorkItems, TotalImportWorkItems)
        ImportTracksIntoCatalogue(FullActiveLibraryFolder, ImportedTracks, Result)

        ' The summary recount walks the whole library, so it is skipped when the run copied
        ' nothing and added no catalogue location; recognised or refreshed locations alone do not
        ' trigger it.
        If Result.PairsCopied > 0 OrElse Result.Mp4FilesCopied > 0 OrElse Result.ZipTracksCopied > 0 OrElse Result.NewLocationsAdded > 0 Then
            ReportProgress(Result, ProgressReporter, "Refreshing library validation summary.", TotalImportWorkItems, TotalImportWorkItems)
            RefreshLibraryMarkerSummary(FullActiveLibraryFolder)
            Result.MarkerSummaryRefreshed = True
        End If

        ' Read after the catalogue transaction has committed, so the count includes tracks
        ' inserted by this run.
        Result.StoredTrackCount = TrackLibraryHelper.GetStoredTrackCount()
        ' 1 of 1 forces the final report to 100 percent whatever the work-item total was,
        ' including a run that found no files.
        ReportProgress(Result, ProgressReporter, "Downloaded-song import complete.", 1, 1)
        Return Result
    End Function


    ''' <summary>
    ''' Treats each .mp3 as the anchor of a pair whose CDG must share its folder and base name.
    ''' Every path through the loop body advances CompletedWorkItems once and reports, so the
    ''' counter has grown by the MP3 count when the stage ends. Pairs recognised by the catalogued
    ''' shortcut are not queued, so their location rows are not refreshed by this run.
    ''' </summary>
    Private Shared Sub ProcessDownloadedMp3GFiles(
        FullIntakeFolder As String,
        FullPermanentFolder As String,
        Mp3Files As List(Of String),
        CataloguedDestinationPrimaryPaths As HashSet(Of String),
        ImportedTracks As List(Of ImportedDownloadedTrack),
        ImportedDestinationPaths As HashSet(Of String),
        Result As DownloadedSongsImportResult,
        ProgressReporter As IProgress(Of DownloadedSongsImportProgress),
        TotalWorkItems As Integer,
        ByRef CompletedWorkItems As Integer)

        For I = 0 To Mp3Files.Count - 1
            ' The relative path is taken from the absolute source, so the intake subfolder layout
            ' is mirrored under the permanent folder: intake\Pop\A.mp3 becomes Downloaded
            ' Songs\Pop\A.mp3, with A.cdg beside it.
            Dim SourceMp3Path = Path.GetFullPath(Mp3Files(I))
            Dim SourceCdgPath = Path.ChangeExtension(SourceMp3Path, ".cdg")
            Result.Mp3FilesChecked += 1

            ' An MP3 without its CDG is counted and dropped; it is neither copied nor queued.
            If Not File.Exists(SourceCdgPath) Then
                Result.MissingCdgFiles += 1
                CompletedWorkItems += 1
                ReportProgress(Result, ProgressReporter, "Scanning and copying downloaded MP3+CDG songs.", CompletedWorkItems, TotalWorkItems)
                Continue For
            End If

            Result.ValidPairsFound += 1

            Dim RelativeMp3Path = Path.GetRelativePath(FullIntakeFolder, SourceMp3Path)
            Dim DestinationMp3Path = Path.Combine(FullPermanentFolder, RelativeMp3Path)
            Dim DestinationCdgPath = Path.ChangeExtension(DestinationMp3Path, ".cdg")
            Dim FullDestinationMp3Path = Path.GetFullPath(DestinationMp3Path)

            ' Re-imports are expected to be common (weekly downloader ZIPs, overlapping
            ' packs). A destination file already recorded as an available catalogued
            ' location is recognised directly by exact filename and identical file size -
            ' even when its modified date or byte content has changed. Otherwise, through
            ' the existing duplicate/collision rules, an identical destination file is a
            ' straightforward re-import and a clearly different one is skipped safely
            ' rather than overwritten.
            If CataloguedDestinationPrimaryPaths IsNot Nothing AndAlso
               CataloguedDestinationPrimaryPaths.Contains(FullDestinationMp3Path) AndAlso
               File.Exists(DestinationMp3Path) AndAlso
               File.Exists(DestinationCdgPath) Then

                ' Only lengths are compared in this branch, not hashes, so a catalogued pair whose
                ' files changed but kept both sizes is still recognised. A length difference in
                ' either file counts the pair as a collision and leaves the destination untouched.
                If FilesHaveSameLength(SourceMp3Path, DestinationMp3Path) AndAlso
                    FilesHaveSameLength(SourceCdgPath, DestinationCdgPath) Then

                    Result.ExistingDestinationPairs += 1
                    CompletedWorkItems += 1
                    ReportProgress(Result, ProgressReporter, "Recognising already-imported MP3+CDG songs.", CompletedWorkItems, TotalWorkItems)
                    Continue For
                End If

                Result.CollisionPairsSkipped += 1
                CompletedWorkItems += 1
                ReportProgress(Result, ProgressReporter, "Skipping changed filename collisions safely.", CompletedWorkItems, TotalWorkItems)
                Continue For
            End If

            ' Each half of the pair gets its own decision, but a collision in either one skips the
            ' whole pair, so a destination never ends up holding an MP3 from one download next to
            ' a CDG from another.
            Dim Mp3CopyDecision = GetFileCopyDecision(SourceMp3Path, DestinationMp3Path)
            Dim CdgCopyDecision = GetFileCopyDecision(SourceCdgPath, DestinationCdgPath)

            If Mp3CopyDecision = FileCopyDecision.Collision OrElse CdgCopyDecision = FileCopyDecision.Collision Then
                Result.CollisionPairsSkipped += 1
                CompletedWorkItems += 1
                ReportProgress(Result, ProgressReporter, "Skipping changed filename collisions safely.", CompletedWorkItems, TotalWorkItems)
                Continue For
            End If

            Dim PairCopied = False

            If Mp3CopyDecision = FileCopyDecision.AddFile Then
                CopyFileSafely(SourceMp3Path, DestinationMp3Path)
                PairCopied = True
            End If

            If CdgCopyDecision = FileCopyDecision.AddFile Then
                CopyFileSafely(SourceCdgPath, DestinationCdgPath)
                PairCopied = True
            End If

            ' A pair counts as copied if either half was written. Example: a missing destination
            ' MP3 with an identical CDG gives AddFile and ReuseExistingFile, so only the MP3 is
            ' copied and PairsCopied rises by one; if both are reused the pair counts as existing
            ' but is still queued.
            If PairCopied Then
                Result.PairsCopied += 1
            Else
                Result.ExistingDestinationPairs += 1
            End If

            ' A second source that reaches the same destination is copied or reused as decided
            ' above but is not queued for cataloguing a second time.
            If ImportedDestinationPaths.Add(FullDestinationMp3Path) Then
                ImportedTracks.Add(New ImportedDownloadedTrack() With {
                    .MediaType = "MP3G",
                    .PrimaryPath = DestinationMp3Path,
                    .CdgPath = DestinationCdgPath
                })
            End If

            CompletedWorkItems += 1
            ReportProgress(Result, ProgressReporter, "Scanning and copying downloaded MP3+CDG songs.", CompletedWorkItems, TotalWorkItems)
        Next
    End Sub

    ''' <summary>
    ''' Same shape as the MP3 stage for single files: every MP4 found counts as valid since it needs
    ''' no partner, and each one advances the work-item counter once. MP4s recognised by the
    ''' catalogued name-and-size shortcut are not queued, and catalogued ones with a different size
    ''' count toward CollisionPairsSkipped.
    ''' </summary>
    Private Shared Sub ProcessDownloadedMp4Files(
        FullIntakeFolder As String,
        FullPermanentFolder As String,
        Mp4Files As List(Of String),
        CataloguedDestinationPrimaryPaths As HashSet(Of String),
        ImportedTracks As List(Of ImportedDownloadedTrack),
        ImportedDestinationPaths As HashSet(Of String),
        Result As DownloadedSongsImportResult,
        ProgressReporter As IProgress(Of DownloadedSongsImportProgress),
        TotalWorkItems As Integer,
        ByRef CompletedWorkItems As Integer)

        For I = 0 To Mp4Files.Count - 1
            Dim SourceMp4Path = Path.GetFullPath(Mp4Files(I))
            Result.Mp4FilesChecked += 1
            Result.ValidMp4FilesFound += 1

            Dim RelativeMp4Path = Path.GetRelativePath(FullIntakeFolder, SourceMp4Path)
            Dim DestinationMp4Path = Path.Combine(FullPermanentFolder, RelativeMp4Path)
            Dim FullDestinationMp4Path = Path.GetFullPath(DestinationMp4Path)

            ' A standalone MP4 already recorded as an available catalogued location is
            ' recognised directly by exact filename and identical file size - even when its
            ' modified date or byte content has changed. Otherwise, through the existing
            ' duplicate/collision rules, an identical destination file is a straightforward
            ' re-import and a clearly different one is skipped safely rather than overwritten.
            If CataloguedDestinationPrimaryPaths IsNot Nothing AndAlso
               CataloguedDestinationPrimaryPaths.Contains(FullDestinationMp4Path) AndAlso
               File.Exists(DestinationMp4Path) Then

                If FilesHaveSameLength(SourceMp4Path, DestinationMp4Path) Then
                    Result.ExistingDestinationMp4Files += 1
                    CompletedWorkItems += 1
                    ReportProgress(Result, ProgressReporter, "Recognising already-imported MP4 songs.", CompletedWorkItems, TotalWorkItems)
                    Continue For
                End If

                Result.CollisionPairsSkipped += 1
                CompletedWorkItems += 1
                ReportProgress(Result, ProgressReporter, "Skipping changed filename collisions safely.", CompletedWorkItems, TotalWorkItems)
                Continue For
            End If

            ' Files not yet catalogued get a full comparison: a missing destination is copied, an
            ' identical one of equal length and SHA-256 is reused and still queued, and anything
            ' else is left as it is.
            Dim CopyDecision = GetFileCopyDecision(SourceMp4Path, DestinationMp4Path)

            If CopyDecision = FileCopyDecision.Collision Then
                Result.CollisionPairsSkipped += 1
                CompletedWorkItems += 1
                ReportProgress(Result, ProgressReporter, "Skipping changed filename collisions safely.", CompletedWorkItems, TotalWorkItems)
                Continue For
            End If

            If CopyDecision = FileCopyDecision.AddFile Then
                CopyFileSafely(SourceMp4Path, DestinationMp4Path)
                Result.Mp4FilesCopied += 1
            Else
                Result.ExistingDestinationMp4Files += 1
            End If

            If ImportedDestinationPaths.Add(FullDestinationMp4Path) Then
                ImportedTracks.Add(New ImportedDownloadedTrack() With {
                    .MediaType = "MP4",
                    .PrimaryPath = DestinationMp4Path,
                    .CdgPath = ""
                })
            End If

            CompletedWorkItems += 1
            ReportProgress(Result, ProgressReporter, "Scanning and copying downloaded MP4 songs.", CompletedWorkItems, TotalWorkItems)
        Next
    End Sub

    ''' <summary>
    ''' Each archive is one work item whatever it contains. An archive yielding exactly one
    ''' candidate that is an MP3+CDG pair is copied whole and catalogued as a ZIP track; any other
    ''' mix is extracted entry by entry into a folder named after the archive. Read errors count the
    ''' archive as skipped, and anything copied or queued from it before the error stays copied and
    ''' queued.
    ''' </summary>
    Private Shared Sub ProcessDownloadedZipFiles(
        FullIntakeFolder As String,
        FullPermanentFolder As String,
        ZipFiles As List(Of String),
        CataloguedDestinationPrimaryPaths As HashSet(Of String),
        ImportedTracks As List(Of ImportedDownloadedTrack),
        ImportedDestinationPaths As HashSet(Of String),
        Result As DownloadedSongsImportResult,
        ProgressReporter As IProgress(Of DownloadedSongsImportProgress),
        TotalWorkItems As Integer,
        ByRef CompletedWorkItems As Integer)

        For I = 0 To ZipFiles.Count - 1
            Dim SourceZipPath = Path.GetFullPath(ZipFiles(I))
            Result.ZipFilesChecked += 1

            Try
                ' The archive stays open for the whole block because the candidates hold live
                ' entries that are read later for hashing and extraction.
                Using Archive = ZipFile.OpenRead(SourceZipPath)
                    Dim TrackCandidates = GetDownloadedZipTrackCandidates(Archive, FullIntakeFolder, FullPermanentFolder, SourceZipPath)

                    ' An archive with no pairable MP3 and no MP4 counts as skipped, and the loop
                    ' in the Else branch then has nothing to do.
                    If TrackCandidates.Count = 0 Then
                        Result.ZipArchivesSkipped += 1
                    End If

                    If TrackCandidates.Count = 1 AndAlso
                       TrackCandidates(0) IsNot Nothing AndAlso
                       String.Equals(TrackCandidates(0).MediaType, "MP3G", StringComparison.OrdinalIgnoreCase) AndAlso
                       TrackCandidates(0).PrimaryEntry IsNot Nothing AndAlso
                       TrackCandidates(0).CdgEntry IsNot Nothing Then

                        ' ZIP archives commonly contain only one MP3+CDG pair. In that common
                        ' case the ZIP itself is kept: it is copied whole into the permanent
                        ' folder and catalogued as a ZIP track that names both entries.
                        Dim ZipCandidate = TrackCandidates(0)
                        Result.ValidZipPairsFound += 1

                        ' The destination is the archive's own relative path, not the per-archive
                        ' folder used for extraction: intake\Packs\Week1.zip is copied to
                        ' Downloaded Songs\Packs\Week1.zip, and the comparison is against the
                        ' archive file as a whole.
                        Dim RelativeZipMp3Path = Path.GetRelativePath(FullIntakeFolder, SourceZipPath)
                        Dim DestinationZipMp3Path = Path.GetFullPath(Path.Combine(FullPermanentFolder, RelativeZipMp3Path))
                        Dim FullDestinationZipMp3Path = Path.GetFullPath(DestinationZipMp3Path)
                        Dim DestinationMp3CopyDecision = GetFileCopyDecision(SourceZipPath, DestinationZipMp3Path)

                        ' A catalogued destination is recognised here only when its bytes match
                        ' the source archive; AddFile means nothing is there yet, so it goes
                        ' straight to copying. A reused archive that is not yet catalogued falls
                        ' through to be queued.
                        If DestinationMp3CopyDecision = FileCopyDecision.Collision Then
                            Result.CollisionPairsSkipped += 1
                        ElseIf DestinationMp3CopyDecision <> FileCopyDecision.AddFile AndAlso CataloguedDestinationPrimaryPaths.Contains(FullDestinationZipMp3Path) Then
                            ' Re-import: this ZIP is already catalogued at its destination.
                            Result.ExistingDestinationZipTracks += 1
                        Else
                            If DestinationMp3CopyDecision = FileCopyDecision.AddFile Then
                                CopyFileSafely(SourceZipPath, DestinationZipMp3Path)
                                Result.ZipTracksCopied += 1
                            Else
                                Result.ExistingDestinationZipTracks += 1
                            End If

                            If ImportedDestinationPaths.Add(FullDestinationZipMp3Path) Then
                                ' The entry lengths become the content sizes, so cataloguing
                                ' records the unpacked MP3 and CDG sizes rather than the size of
                                ' the archive.
                                ImportedTracks.Add(New ImportedDownloadedTrack() With {
                                    .MediaType = "ZIP",
                                    .PrimaryPath = DestinationZipMp3Path,
                                    .CdgPath = "",
                                    .ZipMp3EntryName = ZipCandidate.PrimaryEntry.FullName,
                                    .ZipCdgEntryName = ZipCandidate.CdgEntry.FullName,
                                    .PrimaryContentSize = ZipCandidate.PrimaryEntry.Length,
                                    .CdgContentSize = ZipCandidate.CdgEntry.Length
                                })
                            End If
                        End If
                    Else
                        ' Extraction stage for usable MP4 entries and any remaining paired candidates.
                        For CandidateIndex = 0 To TrackCandidates.Count - 1
                            ' Candidates arrive as MP3G pairs first, then MP4s. Each one adds to
                            ' ValidZipPairsFound or ValidZipMp4FilesFound before any destination
                            ' check, so those totals include entries later recognised or skipped.
                            Dim ZipCandidate = TrackCandidates(CandidateIndex)
                            If ZipCandidate Is Nothing OrElse ZipCandidate.PrimaryEntry Is Nothing Then
                                Continue For
                            End If

                            If String.Equals(ZipCandidate.MediaType, "MP4", StringComparison.OrdinalIgnoreCase) Then
                                Result.ValidZipMp4FilesFound += 1
                            Else
                                Result.ValidZipPairsFound += 1
                            End If

                            ' A ZIP entry whose destination is already catalogued, and whose
                            ' destination files match the entries, is recognised directly.
                            ' Otherwise the ordinary copy decision applies.

                            Dim CandidatePrimaryPath = Path.GetFullPath(ZipCandidate.DestinationPrimaryPath)
                            ' Unlike the loose MP3 and MP4 shortcut, this one also needs the
                            ' destination contents to hash equal to the entries, and recognised
                            ' candidates are not queued for cataloguing.
                            If ZipCandidateAlreadyCatalogued(ZipCandidate, CataloguedDestinationPrimaryPaths) Then
                                Result.ExistingDestinationZipTracks += 1
                                Continue For
                            End If

                            Dim PrimaryCopyDecision = GetZipEntryCopyDecision(ZipCandidate.PrimaryEntry, ZipCandidate.DestinationPrimaryPath)
                            ' MP4 candidates have no CDG, so starting at ReuseExistingFile keeps
                            ' the collision test and the CDG copy step below from acting on them.
                            Dim CdgCopyDecision = FileCopyDecision.ReuseExistingFile

                            If Not String.Equals(ZipCandidate.MediaType, "MP4", StringComparison.OrdinalIgnoreCase) Then
                                If ZipCandidate.CdgEntry Is Nothing OrElse String.IsNullOrWhiteSpace(ZipCandidate.DestinationCdgPath) Then
                                    ' Defensive no-orphan rule for any future single-file ZIP pair type.
                                    Result.CollisionPairsSkipped += 1
                                    Continue For
                                End If

                                CdgCopyDecision = GetZipEntryCopyDecision(ZipCandidate.CdgEntry, ZipCandidate.DestinationCdgPath)
                            End If

                            ' A collision in either half leaves both destinations untouched, the
                            ' same rule as for loose pairs.
                            If PrimaryCopyDecision = FileCopyDecision.Collision OrElse CdgCopyDecision = FileCopyDecision.Collision Then
                                Result.CollisionPairsSkipped += 1
                                Continue For
                            End If

                            Dim AnyZipTrackCopied = False

                            ' Each half is written on its own; as with loose pairs, writing either
                            ' one counts the candidate as copied.
                            If PrimaryCopyDecision = FileCopyDecision.AddFile Then
                                CopyZipEntrySafely(ZipCandidate.PrimaryEntry, ZipCandidate.DestinationPrimaryPath)
                                AnyZipTrackCopied = True
                            End If

                            If CdgCopyDecision = FileCopyDecision.AddFile Then
                                CopyZipEntrySafely(ZipCandidate.CdgEntry, ZipCandidate.DestinationCdgPath)
                                AnyZipTrackCopied = True
                            End If

                            If AnyZipTrackCopied Then
                                Result.ZipTracksCopied += 1
                            Else
                                Result.ExistingDestinationZipTracks += 1
                            End If

                            ' Extracted entries are catalogued as ordinary MP3G or MP4 files at
                            ' their extracted paths, never as ZIP tracks.
                            If ImportedDestinationPaths.Add(CandidatePrimaryPath) Then
                                ImportedTracks.Add(New ImportedDownloadedTrack() With {
                                    .MediaType = If(String.Equals(ZipCandidate.MediaType, "MP4", StringComparison.OrdinalIgnoreCase), "MP4", "MP3G"),
                                    .PrimaryPath = ZipCandidate.DestinationPrimaryPath,
                                    .CdgPath = If(String.Equals(ZipCandidate.MediaType, "MP4", StringComparison.OrdinalIgnoreCase), "", ZipCandidate.DestinationCdgPath)
                                })
                            End If
                        Next
                    End If
                End Using
            Catch ex As InvalidDataException
                ' InvalidDataException covers an archive that cannot be read as a ZIP; IOException
                ' and UnauthorizedAccessException cover locked or unreadable files. Exceptions of
                ' any other type are not caught here and end the whole import.
                Result.ZipArchivesSkipped += 1
            Catch ex As IOException
                Result.ZipArchivesSkipped += 1
            Catch ex As UnauthorizedAccessException
                Result.ZipArchivesSkipped += 1
            End Try

            ' Advanced once per archive after the Try, so skipped archives still move the progress
            ' bar.
            CompletedWorkItems += 1
            ReportProgress(Result, ProgressReporter, "Scanning and extracting downloaded ZIP songs.", CompletedWorkItems, TotalWorkItems)
        Next
    End Sub

    ''' <summary>
    ''' Equal folders are accepted; a folder inside the other, in either direction, throws. Example:
    ''' intake D:\Lib with permanent D:\Lib\Downloaded Songs throws, while intake D:\Incoming with
    ''' the same permanent folder passes.
    ''' </summary>
    Private Shared Sub ValidateFolderRelationship(IntakeFolder As String, PermanentFolder As String)
        If PathsEqual(IntakeFolder, PermanentFolder) Then Return
        If IsNestedFolder(IntakeFolder, PermanentFolder) OrElse IsNestedFolder(PermanentFolder, IntakeFolder) Then
            Throw New InvalidOperationException("The downloaded-songs intake folder cannot contain the permanent Downloaded Songs folder, and it cannot be located inside that permanent folder." & Environment.NewLine & Environment.NewLine & "Choose a separate supplier-download folder on the Library tab.")
        End If
    End Sub

    ''' <summary>
    ''' The trailing separator on both sides keeps a sibling with a longer name from matching:
    ''' D:\Lib\ is not a prefix of D:\Library\, but it is a prefix of D:\Lib\Downloaded Songs\. The
    ''' comparison ignores case.
    ''' </summary>
    Private Shared Function IsNestedFolder(PossibleParentFolder As String, PossibleChildFolder As String) As Boolean
        Dim ParentFolder = AddTrailingSeparator(Path.GetFullPath(PossibleParentFolder))
        Dim ChildFolder = AddTrailingSeparator(Path.GetFullPath(PossibleChildFolder))
        Return ChildFolder.StartsWith(ParentFolder, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Trims any run of trailing slashes or backslashes and appends exactly one platform separator,
    ''' so D:\Lib and D:\Lib\\ both become D:\Lib\.
    ''' </summary>
    Private Shared Function AddTrailingSeparator(FolderPath As String) As String
        Return FolderPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Compares absolute paths without case and without trailing separators; used for folder
    ''' validation and to detect a source that is its own destination.
    ''' </summary>
    Private Shared Function PathsEqual(FirstPath As String, SecondPath As String) As Boolean
        Return String.Equals(
            Path.GetFullPath(FirstPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
            Path.GetFullPath(SecondPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
            StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Depth-first walk collecting files of one extension, with the same folder handling as
    ''' GetImportFilesRecursively. A folder that throws while being listed is counted in
    ''' FoldersSkipped and the walk goes on with the rest.
    ''' </summary>
    Private Shared Function GetFilesRecursively(
        RootFolder As String,
        RequiredExtension As String,
        Result As DownloadedSongsImportResult) As List(Of String)

        Dim Files As New List(Of String)()
        Dim FoldersToScan As New Stack(Of String)()
        Dim VisitedFolders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        FoldersToScan.Push(RootFolder)

        While FoldersToScan.Count > 0
            Dim CurrentFolder = FoldersToScan.Pop()

            Try
                CurrentFolder = Path.GetFullPath(CurrentFolder)
                If Not VisitedFolders.Add(CurrentFolder) Then
                    Continue While
                End If

                For Each SubFolder In Directory.GetDirectories(CurrentFolder)
                    Dim Attributes = File.GetAttributes(SubFolder)
                    If (Attributes And FileAttributes.ReparsePoint) <> 0 Then
                        ' Junction/symlink folders can create loops. Do not follow them here.
                        Continue For
                    End If
                    FoldersToScan.Push(SubFolder)
                Next

                For Each FilePath In Directory.GetFiles(CurrentFolder, "*", SearchOption.TopDirectoryOnly)
                    If String.Equals(Path.GetExtension(FilePath), RequiredExtension, StringComparison.OrdinalIgnoreCase) Then
                        Files.Add(FilePath)
                    End If
                Next
            Catch ex As UnauthorizedAccessException
                Result.FoldersSkipped += 1
            Catch ex As IOException
                Result.FoldersSkipped += 1
            Catch ex As Security.SecurityException
                Result.FoldersSkipped += 1
            End Try
        End While

        Return Files
    End Function

    ''' <summary>
    ''' Depth-first walk on an explicit stack, so deep trees do not grow the call stack. Subfolders
    ''' are pushed before the current folder's files are read, the visited set skips a folder
    ''' reached twice, and reparse-point subfolders are never entered. An error while listing a
    ''' folder adds one to FoldersSkipped and the walk carries on with what is already on the stack.
    ''' </summary>
    Private Shared Function GetImportFilesRecursively(
        RootFolder As String,
        Result As DownloadedSongsImportResult) As DownloadedSongIntakeFileLists

        Dim FileLists As New DownloadedSongIntakeFileLists()
        Dim FoldersToScan As New Stack(Of String)()
        Dim VisitedFolders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        FoldersToScan.Push(RootFolder)

        While FoldersToScan.Count > 0
            Dim CurrentFolder = FoldersToScan.Pop()

            Try
                CurrentFolder = Path.GetFullPath(CurrentFolder)
                If Not VisitedFolders.Add(CurrentFolder) Then
                    Continue While
                End If

                For Each SubFolder In Directory.GetDirectories(CurrentFolder)
                    Dim Attributes = File.GetAttributes(SubFolder)

                    If (Attributes And FileAttributes.ReparsePoint) <> 0 Then
                        ' Junction/symlink folders can create loops. Do not follow them here.
                        Continue For
                    End If

                    FoldersToScan.Push(SubFolder)
                Next

                For Each FilePath In Directory.GetFiles(CurrentFolder, "*", SearchOption.TopDirectoryOnly)
                    Dim Extension = Path.GetExtension(FilePath)

                    ' Extensions are matched without regard to case, so Song.MP3 is treated like
                    ' song.mp3; every other extension is ignored.
                    If String.Equals(Extension, ".mp3", StringComparison.OrdinalIgnoreCase) Then
                        FileLists.Mp3Files.Add(FilePath)
                    ElseIf String.Equals(Extension, ".cdg", StringComparison.OrdinalIgnoreCase) Then
                        FileLists.CdgFiles.Add(FilePath)
                    ElseIf String.Equals(Extension, ".mp4", StringComparison.OrdinalIgnoreCase) Then
                        FileLists.Mp4Files.Add(FilePath)
                    ElseIf String.Equals(Extension, ".zip", StringComparison.OrdinalIgnoreCase) Then
                        FileLists.ZipFiles.Add(FilePath)
                    End If
                Next
            Catch ex As UnauthorizedAccessException
                Result.FoldersSkipped += 1
            Catch ex As IOException
                Result.FoldersSkipped += 1
            Catch ex As Security.SecurityException
                Result.FoldersSkipped += 1
            End Try
        End While

        Return FileLists
    End Function

    ''' <summary>
    ''' The same-path test comes first so a file is never compared with itself, and the existence
    ''' test comes before FilesMatch, which needs both files present.
    ''' </summary>
    Private Shared Function GetFileCopyDecision(SourcePath As String, DestinationPath As String) As FileCopyDecision
        If PathsEqual(SourcePath, DestinationPath) Then Return FileCopyDecision.ReuseExistingFile
        If Not File.Exists(DestinationPath) Then Return FileCopyDecision.AddFile
        If FilesMatch(SourcePath, DestinationPath) Then Return FileCopyDecision.ReuseExistingFile
        Return FileCopyDecision.Collision
    End Function

    ''' <summary>
    ''' Different lengths decide the answer without reading either file; equal lengths fall back to
    ''' a SHA-256 of each whole stream, so a match costs a full read of both files.
    ''' </summary>
    Private Shared Function FilesMatch(FirstPath As String, SecondPath As String) As Boolean
        Dim FirstInfo = New FileInfo(FirstPath)
        Dim SecondInfo = New FileInfo(SecondPath)
        If FirstInfo.Length <> SecondInfo.Length Then Return False

        Using FirstStream = File.OpenRead(FirstPath)
        Using SecondStream = File.OpenRead(SecondPath)
        Using Sha = SHA256.Create()

            Dim FirstHash = Sha.ComputeHash(FirstStream)
            Dim SecondHash = Sha.ComputeHash(SecondStream)
            Return FirstHash.SequenceEqual(SecondHash)
        End Using
        End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes to a sibling named after the destination with .karaplayer.tmp appended and only then
    ''' moves or replaces it into place, so the destination name never holds a partly written copy.
    ''' The Finally block removes the temporary file whether the copy failed or succeeded. Throws
    ''' when the destination has no folder part.
    ''' </summary>
    Private Shared Sub CopyFileSafely(SourcePath As String, DestinationPath As String)
        Dim DestinationFolder = Path.GetDirectoryName(DestinationPath)
        If String.IsNullOrWhiteSpace(DestinationFolder) Then
            Throw New InvalidOperationException("A destination folder could not be identified.")
        End If

        Directory.CreateDirectory(DestinationFolder)
        Dim TemporaryPath = DestinationPath & ".karaplayer.tmp"

        ' A leftover temporary file with this name is removed before the copy starts.
        If File.Exists(TemporaryPath) Then
            File.Delete(TemporaryPath)
        End If

        Try
            File.Copy(SourcePath, TemporaryPath, True)
            ' Overwrite is enabled only for this final move, and callers reach it only with an
            ' AddFile decision. Mono's File.Move cannot overwrite, so an existing file is replaced.
            If File.Exists(DestinationPath) Then
                File.Replace(TemporaryPath, DestinationPath, Nothing)
            Else
                File.Move(TemporaryPath, DestinationPath)
            End If
        Finally
            If File.Exists(TemporaryPath) Then
                File.Delete(TemporaryPath)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Groups usable entries by extension, pairs each MP3 with a CDG of the same base name, and
    ''' gives every candidate a destination in one flat folder per archive. Pairs are added before
    ''' MP4s and only the first candidate for each destination is kept, so two entries with the same
    ''' file name in different archive folders yield one candidate. MP3s without a CDG are dropped.
    ''' </summary>
    Private Shared Function GetDownloadedZipTrackCandidates(
        Archive As ZipArchive,
        FullIntakeFolder As String,
        FullPermanentFolder As String,
        SourceZipPath As String) As List(Of DownloadedZipTrackCandidate)

        Dim TrackCandidates As New List(Of DownloadedZipTrackCandidate)()
        If Archive Is Nothing Then Return TrackCandidates

        Dim DestinationFolder = GetDownloadedZipDestinationFolder(FullIntakeFolder, FullPermanentFolder, SourceZipPath)
        Dim Mp3Entries As New List(Of ZipArchiveEntry)()
        Dim CdgEntries As New List(Of ZipArchiveEntry)()
        Dim Mp4Entries As New List(Of ZipArchiveEntry)()

        For Each Entry In Archive.Entries
            If Not IsUsableZipFileEntry(Entry) Then Continue For

            Dim Extension = Path.GetExtension(GetSafeZipEntryFileName(Entry))
            If String.Equals(Extension, ".mp3", StringComparison.OrdinalIgnoreCase) Then
                Mp3Entries.Add(Entry)
            ElseIf String.Equals(Extension, ".cdg", StringComparison.OrdinalIgnoreCase) Then
                CdgEntries.Add(Entry)
            ElseIf String.Equals(Extension, ".mp4", StringComparison.OrdinalIgnoreCase) Then
                Mp4Entries.Add(Entry)
            End If
        Next

        Dim SeenDestinationPrimaryPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each Mp3Entry In Mp3Entries
            Dim CdgEntry = FindMatchingZipCdgEntry(Mp3Entry, CdgEntries)
            If CdgEntry Is Nothing Then Continue For

            ' Example: entry Disc1/Song.mp3 in intake\Packs\Week1.zip pairs with any Song.cdg in
            ' the archive and is extracted to Downloaded Songs\Packs\Week1\Song.mp3.
            Dim DestinationPrimaryPath = Path.Combine(DestinationFolder, GetSafeZipEntryFileName(Mp3Entry))
            If SeenDestinationPrimaryPaths.Add(Path.GetFullPath(DestinationPrimaryPath)) Then
                TrackCandidates.Add(New DownloadedZipTrackCandidate() With {
                    .MediaType = "MP3G",
                    .PrimaryEntry = Mp3Entry,
                    .CdgEntry = CdgEntry,
                    .DestinationPrimaryPath = DestinationPrimaryPath,
                    .DestinationCdgPath = Path.Combine(DestinationFolder, GetSafeZipEntryFileName(CdgEntry))
                })
            End If
        Next

        For Each Mp4Entry In Mp4Entries
            Dim DestinationPrimaryPath = Path.Combine(DestinationFolder, GetSafeZipEntryFileName(Mp4Entry))
            If SeenDestinationPrimaryPaths.Add(Path.GetFullPath(DestinationPrimaryPath)) Then
                TrackCandidates.Add(New DownloadedZipTrackCandidate() With {
                    .MediaType = "MP4",
                    .PrimaryEntry = Mp4Entry,
                    .DestinationPrimaryPath = DestinationPrimaryPath,
                    .DestinationCdgPath = ""
                })
            End If
        Next

        Return TrackCandidates
    End Function

    Private Shared Function GetDownloadedZipDestinationFolder(
        FullIntakeFolder As String,
        FullPermanentFolder As String,
        SourceZipPath As String) As String

        ' For an archive at the intake root the relative folder is empty, which selects the
        ' shorter form: Week1.zip maps to Downloaded Songs\Week1. A name that sanitises to nothing
        ' uses Archive instead.
        Dim RelativeZipFolder = Path.GetDirectoryName(Path.GetRelativePath(FullIntakeFolder, SourceZipPath))
        Dim ZipFolderName = SanitiseFileName(Path.GetFileNameWithoutExtension(SourceZipPath))
        If String.IsNullOrWhiteSpace(ZipFolderName) Then ZipFolderName = "Archive"

        If String.IsNullOrWhiteSpace(RelativeZipFolder) Then
            Return Path.Combine(FullPermanentFolder, ZipFolderName)
        End If

        Return Path.Combine(FullPermanentFolder, RelativeZipFolder, ZipFolderName)
    End Function

    Private Shared Function IsUsableZipFileEntry(Entry As ZipArchiveEntry) As Boolean
        ' Zero-length entries are rejected, which also drops folder entries; names ending in a
        ' separator or leaving no usable file name are rejected as well.
        If Entry Is Nothing OrElse Entry.Length <= 0 Then Return False
        Dim FullName = If(Entry.FullName, "")
        If String.IsNullOrWhiteSpace(FullName) Then Return False
        If FullName.EndsWith("/", StringComparison.OrdinalIgnoreCase) OrElse FullName.EndsWith("\", StringComparison.OrdinalIgnoreCase) Then Return False
        Return Not String.IsNullOrWhiteSpace(GetSafeZipEntryFileName(Entry))
    End Function

    Private Shared Function FindMatchingZipCdgEntry(
        Mp3Entry As ZipArchiveEntry,
        CdgEntries As List(Of ZipArchiveEntry)) As ZipArchiveEntry

        ' Matching ignores the entry's folder inside the archive and letter case, and returns the
        ' first CDG in archive order with that base name, so one CDG can be matched by several
        ' MP3s.
        If Mp3Entry Is Nothing OrElse CdgEntries Is Nothing Then Return Nothing
        Dim Mp3BaseName = Path.GetFileNameWithoutExtension(GetSafeZipEntryFileName(Mp3Entry))

        For Each CdgEntry In CdgEntries
            Dim CdgBaseName = Path.GetFileNameWithoutExtension(GetSafeZipEntryFileName(CdgEntry))
            If String.Equals(Mp3BaseName, CdgBaseName, StringComparison.OrdinalIgnoreCase) Then
                Return CdgEntry
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function GetSafeZipEntryFileName(Entry As ZipArchiveEntry) As String
        If Entry Is Nothing Then Return ""
        ' Forward slashes become backslashes before the last segment is taken, so on Windows,
        ' where both are separators, an entry from any archive folder reduces to its bare file
        ' name.
        Return SanitiseFileName(Path.GetFileName((If(Entry.FullName, "")).Replace("/"c, "\"c)))
    End Function

    ''' <summary>
    ''' Null or blank input gives an empty string; otherwise every character the platform forbids in
    ''' file names becomes an underscore, and outer spaces are trimmed before and after the
    ''' replacement.
    ''' </summary>
    Private Shared Function SanitiseFileName(FileName As String) As String
        Dim Cleaned = If(FileName, "").Trim()
        If String.IsNullOrWhiteSpace(Cleaned) Then Return ""

        For Each InvalidCharacter In Path.GetInvalidFileNameChars()
            Cleaned = Cleaned.Replace(InvalidCharacter, "_"c)
        Next

        Return Cleaned.Trim()
    End Function

    ''' <summary>
    ''' True only when the primary destination is catalogued and both entries, or the single MP4
    ''' entry, match their destination files by length and SHA-256.
    ''' </summary>
    Private Shared Function ZipCandidateAlreadyCatalogued(Candidate As DownloadedZipTrackCandidate, CataloguedDestinationPrimaryPaths As HashSet(Of String)) As Boolean
        If Candidate Is Nothing OrElse CataloguedDestinationPrimaryPaths Is Nothing Then Return False

        Dim PrimaryPath = Path.GetFullPath(Candidate.DestinationPrimaryPath)
        If Not CataloguedDestinationPrimaryPaths.Contains(PrimaryPath) Then Return False
        If Not ZipEntryMatchesFile(Candidate.PrimaryEntry, Candidate.DestinationPrimaryPath) Then Return False
        If String.Equals(Candidate.MediaType, "MP4", StringComparison.OrdinalIgnoreCase) Then Return True

        Return ZipEntryMatchesFile(Candidate.CdgEntry, Candidate.DestinationCdgPath)
    End Function

    ''' <summary>
    ''' Counterpart of GetFileCopyDecision for archive entries, without the same-path test since an
    ''' entry is never itself a file on disk.
    ''' </summary>
    Private Shared Function GetZipEntryCopyDecision(Entry As ZipArchiveEntry, DestinationPath As String) As FileCopyDecision
        If Not File.Exists(DestinationPath) Then Return FileCopyDecision.AddFile
        If ZipEntryMatchesFile(Entry, DestinationPath) Then Return FileCopyDecision.ReuseExistingFile
        Return FileCopyDecision.Collision
    End Function

    Private Shared Function ZipEntryMatchesFile(Entry As ZipArchiveEntry, DestinationPath As String) As Boolean
        ' A null entry or missing destination counts as a mismatch. The entry's uncompressed
        ' length is compared first, and only equal sizes lead to decompressing and hashing it.
        If Entry Is Nothing OrElse Not File.Exists(DestinationPath) Then Return False
        Dim DestinationInfo = New FileInfo(DestinationPath)
        If Entry.Length <> DestinationInfo.Length Then Return False

        Using Sha = SHA256.Create()
            Dim EntryHash As Byte()
            Using EntryStream = Entry.Open()
                EntryHash = Sha.ComputeHash(EntryStream)
            End Using

            Dim DestinationHash As Byte()
            Using DestinationStream = File.OpenRead(DestinationPath)
                DestinationHash = Sha.ComputeHash(DestinationStream)
            End Using

            Return EntryHash.SequenceEqual(DestinationHash)
        End Using
    End Function

    ''' <summary>
    ''' Same temporary-file-then-move pattern as CopyFileSafely, with the entry decompressed into
    ''' the temporary file. The nested Using blocks close both streams before the move, so the
    ''' temporary file is no longer open when it is moved.
    ''' </summary>
    Private Shared Sub CopyZipEntrySafely(Entry As ZipArchiveEntry, DestinationPath As String)
        If Entry Is Nothing Then Throw New InvalidOperationException("The ZIP entry could not be read.")

        Dim DestinationFolder = Path.GetDirectoryName(DestinationPath)
        If String.IsNullOrWhiteSpace(DestinationFolder) Then Throw New InvalidOperationException("A ZIP destination folder could not be identified.")
        Directory.CreateDirectory(DestinationFolder)

        Dim TemporaryPath = DestinationPath & ".karaplayer.tmp"
        If File.Exists(TemporaryPath) Then File.Delete(TemporaryPath)

        Try
            Using EntryStream = Entry.Open()
            Using TemporaryStream = File.Create(TemporaryPath)
                EntryStream.CopyTo(TemporaryStream)
            End Using
            End Using

            ' Mono's File.Move cannot overwrite, so an existing file is replaced.
            If File.Exists(DestinationPath) Then
                File.Replace(TemporaryPath, DestinationPath, Nothing)
            Else
                File.Move(TemporaryPath, DestinationPath)
            End If
        Finally
            If File.Exists(TemporaryPath) Then File.Delete(TemporaryPath)
        End Try
    End Sub

    ''' <summary>
    ''' Writes every queued track in one transaction while holding the database write gate, which
    ''' Finally releases even when a write throws; an exception leaves the transaction uncommitted,
    ''' so none of this run's rows are kept. The four commands are prepared once and only their
    ''' parameter values change per track.
    ''' </summary>
    Private Shared Sub ImportTracksIntoCatalogue(
        ActiveLibraryFolder As String,
        ImportedTracks As List(Of ImportedDownloadedTrack),
        Result As DownloadedSongsImportResult)

        ' Returning before the gate is taken avoids locking the database when the run queued
        ' nothing.
        If ImportedTracks.Count = 0 Then Return

        Dim LibraryFolderID = GetRegisteredLibraryFolderIDForActiveFolder(ActiveLibraryFolder)
        DatabaseHelper.EnterDatabaseWriteGate("")
        Try
            Using con = DatabaseHelper.GetConnection()
            Using transaction = con.BeginTransaction()

                Using SelectTrackCommand = con.CreateCommand(), InsertTrackCommand = con.CreateCommand(), SelectLocationCommand = con.CreateCommand(), InsertLocationCommand = con.CreateCommand()
                    SelectTrackCommand.Transaction = transaction
                    SelectTrackCommand.CommandText = "SELECT TrackID FROM Tracks WHERE NormalisedDiscCode = $NormalisedDiscCode AND NormalisedArtist = $NormalisedArtist AND NormalisedTitle = $NormalisedTitle AND MediaType = $MediaType LIMIT 1;"
                    SelectTrackCommand.Parameters.Add("$NormalisedDiscCode", SqliteType.Text)
                    SelectTrackCommand.Parameters.Add("$NormalisedArtist", SqliteType.Text)
                    SelectTrackCommand.Parameters.Add("$NormalisedTitle", SqliteType.Text)
                    SelectTrackCommand.Parameters.Add("$MediaType", SqliteType.Text)
                    SelectTrackCommand.Prepare()

                    InsertTrackCommand.Transaction = transaction
                    InsertTrackCommand.CommandText = "INSERT INTO Tracks (DiscCode, Artist, Title, MediaType, OriginalFilename, NormalisedDiscCode, NormalisedArtist, NormalisedTitle) VALUES ($DiscCode, $Artist, $Title, $MediaType, $OriginalFilename, $NormalisedDiscCode, $NormalisedArtist, $NormalisedTitle); SELECT last_insert_rowid();"
                    InsertTrackCommand.Parameters.Add("$DiscCode", SqliteType.Text)
                    InsertTrackCommand.Parameters.Add("$Artist", SqliteType.Text)
                    InsertTrackCommand.Parameters.Add("$Title", SqliteType.Text)
                    InsertTrackCommand.Parameters.Add("$MediaType", SqliteType.Text)
                    InsertTrackCommand.Parameters.Add("$OriginalFilename", SqliteType.Text)
                    InsertTrackCommand.Parameters.Add("$NormalisedDiscCode", SqliteType.Text)
                    InsertTrackCommand.Parameters.Add("$NormalisedArtist", SqliteType.Text)
                    InsertTrackCommand.Parameters.Add("$NormalisedTitle", SqliteType.Text)
                    InsertTrackCommand.Prepare()

                    SelectLocationCommand.Transaction = transaction
                    SelectLocationCommand.CommandText = "SELECT TrackID FROM TrackLocations WHERE LibraryFolderID = $LibraryFolderID AND RelativeMp3Path = $RelativeMp3Path LIMIT 1;"
                    SelectLocationCommand.Parameters.Add("$LibraryFolderID", SqliteType.Integer)
                    SelectLocationCommand.Parameters.Add("$RelativeMp3Path", SqliteType.Text)
                    SelectLocationCommand.Prepare()

                    InsertLocationCommand.Transaction = transaction
                    InsertLocationCommand.CommandText =
                        "INSERT INTO TrackLocations (TrackID, LibraryFolderID, MediaType, RelativeMp3Path, RelativeCdgPath, Mp3FileSize, CdgFileSize, IsAvailable, LastSeen) VALUES ($TrackID, $LibraryFolderID, $MediaType, $RelativeMp3Path, $RelativeCdgPath, $Mp3FileSize, $CdgFileSize, 1, CURRENT_TIMESTAMP) ON CONFLICT(LibraryFolderID, RelativeMp3Path) DO UPDATE SET TrackID = excluded.TrackID, MediaType = excluded.MediaType, RelativeCdgPath = excluded.RelativeCdgPath, Mp3FileSize = excluded.Mp3FileSize, CdgFileSize = excluded.CdgFileSize, IsAvailable = 1, LastSeen = CURRENT_TIMESTAMP;"
                    InsertLocationCommand.Parameters.Add("$TrackID", SqliteType.Integer)
                    InsertLocationCommand.Parameters.Add("$LibraryFolderID", SqliteType.Integer)
                    InsertLocationCommand.Parameters.Add("$MediaType", SqliteType.Text)
                    InsertLocationCommand.Parameters.Add("$RelativeMp3Path", SqliteType.Text)
                    InsertLocationCommand.Parameters.Add("$RelativeCdgPath", SqliteType.Text)
                    InsertLocationCommand.Parameters.Add("$Mp3FileSize", SqliteType.Integer)
                    InsertLocationCommand.Parameters.Add("$CdgFileSize", SqliteType.Integer)
                    InsertLocationCommand.Prepare()

                    For Each ImportedTrack In ImportedTracks
                        ' Locations are keyed by library folder and this relative path, always
                        ' written with backslashes. Example: D:\Lib\Downloaded Songs\Pop\A.mp3
                        ' under D:\Lib is stored as Downloaded Songs\Pop\A.mp3.
                        Dim RelativeMp3Path = Path.GetRelativePath(ActiveLibraryFolder, ImportedTrack.PrimaryPath).Replace("/"c, "\"c)
                        Dim RelativeCdgPath = ""

                        If String.Equals(ImportedTrack.MediaType, "ZIP", StringComparison.OrdinalIgnoreCase) AndAlso
                           Not String.IsNullOrWhiteSpace(ImportedTrack.ZipMp3EntryName) AndAlso
                           Not String.IsNullOrWhiteSpace(ImportedTrack.ZipCdgEntryName) Then

                            ' ZIP tracks store the destination ZIP path as the primary path and the
                            ' MP3/CDG entry names inside it as the CDG path. The entry sizes are
                            ' stored separately as the file sizes.
                            RelativeCdgPath = ImportedTrack.ZipMp3EntryName & "|" & ImportedTrack.ZipCdgEntryName
                        ElseIf Not String.IsNullOrWhiteSpace(ImportedTrack.CdgPath) Then

                            RelativeCdgPath = Path.GetRelativePath(ActiveLibraryFolder, ImportedTrack.CdgPath).Replace("/"c, "\"c)
                        End If

                        SelectLocationCommand.Parameters("$LibraryFolderID").Value = LibraryFolderID
                        SelectLocationCommand.Parameters("$RelativeMp3Path").Value = RelativeMp3Path

                        ' A location already recorded at this path keeps its TrackID, so a
                        ' re-import neither parses the file name again nor creates a second track.
                        Dim ExistingTrackIDObject = SelectLocationCommand.ExecuteScalar()
                        Dim ExistingTrackID As Integer = 0

                        If ExistingTrackIDObject IsNot Nothing AndAlso
                           ExistingTrackIDObject IsNot DBNull.Value Then
                            ExistingTrackID = Convert.ToInt32(ExistingTrackIDObject)
                        End If

                        Dim TrackID As Integer = 0

                        If ExistingTrackID > 0 Then
                            TrackID = ExistingTrackID
                            Result.ExistingTracksRecognised += 1
                        Else
                            Dim DiscCode As String
                            Dim Artist As String
                            Dim Title As String

                            ' Only locations not yet recorded derive a track identity from the
                            ' file name; for a ZIP track that is the archive's own name.
                            TrackLibraryHelper.ParseTrackFilename(ImportedTrack.PrimaryPath, DiscCode, Artist, Title, "")
                            Dim NormalisedDiscCode = TrackLibraryHelper.NormaliseSearchText(DiscCode)
                            Dim NormalisedArtist = TrackLibraryHelper.NormaliseSearchText(Artist)
                            Dim NormalisedTitle = TrackLibraryHelper.NormaliseSearchText(Title)
                            TrackID = GetOrCreateTrackID(
                                ImportedTrack.PrimaryPath,
                                ImportedTrack.MediaType,
                                DiscCode,
                                Artist,
                                Title,
                                NormalisedDiscCode,
                                NormalisedArtist,
                                NormalisedTitle,
                                SelectTrackCommand,
                                InsertTrackCommand,
                                Result)
                        End If

                        ' Loose files carry content sizes of -1, so their sizes are read from disk
                        ' here, while ZIP tracks carry the entry sizes. Max(0, -1) gives 0 for
                        ' tracks without a CDG, and a CDG file that exists on disk overrides that
                        ' value.
                        Dim Mp3FileSize As Long = ImportedTrack.PrimaryContentSize
                        If Mp3FileSize < 0 Then
                            Mp3FileSize = New FileInfo(ImportedTrack.PrimaryPath).Length
                        End If

                        Dim CdgFileSize As Long = Math.Max(0, ImportedTrack.CdgContentSize)
                        If Not String.IsNullOrWhiteSpace(ImportedTrack.CdgPath) AndAlso File.Exists(ImportedTrack.CdgPath) Then
                            CdgFileSize = New FileInfo(ImportedTrack.CdgPath).Length
                        End If

                        ' The insert is an upsert on (LibraryFolderID, RelativeMp3Path): an
                        ' existing row is pointed at this TrackID, marked available and given a
                        ' new LastSeen instead of being duplicated.
                        InsertLocationCommand.Parameters("$TrackID").Value = TrackID
                        InsertLocationCommand.Parameters("$LibraryFolderID").Value = LibraryFolderID
                        InsertLocationCommand.Parameters("$MediaType").Value = ImportedTrack.MediaType
                        InsertLocationCommand.Parameters("$RelativeMp3Path").Value = RelativeMp3Path
                        InsertLocationCommand.Parameters("$RelativeCdgPath").Value = RelativeCdgPath
                        InsertLocationCommand.Parameters("$Mp3FileSize").Value = Mp3FileSize
                        InsertLocationCommand.Parameters("$CdgFileSize").Value = CdgFileSize
                        InsertLocationCommand.ExecuteNonQuery()

                        ' These counters follow the location lookup, not the upsert: a location
                        ' that was absent counts as new even when GetOrCreateTrackID matched an
                        ' existing track, so ExistingTracksRecognised and NewLocationsAdded can
                        ' both rise for one file.
                        If ExistingTrackID = 0 Then
                            Result.NewLocationsAdded += 1
                        Else
                            Result.ExistingLocationsRefreshed += 1
                        End If
                    Next
                End Using

                ' Commit runs only after every track's writes succeeded, so the catalogue changes
                ' from one run land together.
                transaction.Commit()
            End Using
            End Using
        Finally
            DatabaseHelper.ExitDatabaseWriteGate()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the catalogue ID from the drive marker's key plus the library's path relative to
    ''' the drive root, with backslashes and no trailing one; a library at the root itself becomes
    ''' ".". Example: D:\Karaoke gives Karaoke. An ID of 0 means unregistered and stops the import.
    ''' </summary>
    Private Shared Function GetRegisteredLibraryFolderIDForActiveFolder(ActiveLibraryFolder As String) As Integer
        Dim DriveRoot = LibraryMarkerHelper.GetDriveRoot(ActiveLibraryFolder)
        If String.IsNullOrWhiteSpace(DriveRoot) Then
            Throw New InvalidOperationException("The active library drive root could not be identified.")
        End If

        Dim DriveLibraryMarkerInformation = LibraryMarkerHelper.ReadMarkerFromDriveRoot(DriveRoot)
        Dim LibraryRelativeFolderPath = Path.GetRelativePath(DriveRoot, ActiveLibraryFolder).Replace("/"c, "\"c).TrimEnd("\"c)
        If String.IsNullOrWhiteSpace(LibraryRelativeFolderPath) Then
            LibraryRelativeFolderPath = "."
        End If

        Dim LibraryFolderID = DatabaseHelper.GetRegisteredLibraryFolderID(DriveLibraryMarkerInformation.LibraryKey, LibraryRelativeFolderPath)
        If LibraryFolderID = 0 Then
            Throw New InvalidOperationException("The active karaoke folder has not been registered in the local catalogue." & Environment.NewLine & Environment.NewLine & "Run Scan Selected Folder on the Library tab before importing downloaded songs.")
        End If

        Return LibraryFolderID
    End Function


    ''' <summary>
    ''' Rebuilds absolute paths from every available location row of this library folder. Stored
    ''' paths may use either slash, so both are turned into the platform separator before combining,
    ''' and blank rows are ignored. The set compares without case, as the stage lookups expect.
    ''' </summary>
    Private Shared Function GetCataloguedDownloadedPrimaryPaths(ActiveLibraryFolder As String) As HashSet(Of String)
        Dim destinationPrimaryPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim libraryFolderID = GetRegisteredLibraryFolderIDForActiveFolder(ActiveLibraryFolder)

        Using connection = DatabaseHelper.GetConnection()
        Using command = connection.CreateCommand()

            command.CommandText = "SELECT RelativeMp3Path FROM TrackLocations WHERE LibraryFolderID = $LibraryFolderID AND IsAvailable = 1;"
            command.Parameters.AddWithValue("$LibraryFolderID", libraryFolderID)

            Using reader = command.ExecuteReader()

                While reader.Read()
                    Dim relativePrimaryPath = reader("RelativeMp3Path").ToString()
                    If String.IsNullOrWhiteSpace(relativePrimaryPath) Then
                        Continue While
                    End If

                    Dim normalisedRelativePath = relativePrimaryPath.Replace("/"c, IO.Path.DirectorySeparatorChar).Replace("\"c, IO.Path.DirectorySeparatorChar)

                    Dim fullPrimaryPath = IO.Path.GetFullPath(IO.Path.Combine(ActiveLibraryFolder, normalisedRelativePath))
                    destinationPrimaryPaths.Add(fullPrimaryPath)
                End While
            End Using
        End Using
        End Using

        Return destinationPrimaryPaths
    End Function

    ''' <summary>
    ''' False when either file is missing, so a vanished destination is never treated as recognised.
    ''' </summary>
    Private Shared Function FilesHaveSameLength(FirstPath As String, SecondPath As String) As Boolean
        If Not IO.File.Exists(FirstPath) Then Return False
        If Not IO.File.Exists(SecondPath) Then Return False

        Dim firstInfo = New IO.FileInfo(FirstPath)
        Dim secondInfo = New IO.FileInfo(SecondPath)

        Return firstInfo.Length = secondInfo.Length
    End Function


    ''' <summary>
    ''' Finds a track by normalised disc code, artist, title and media type, inserting one when none
    ''' matches. Any media type other than MP4 is stored as MP3G, so a ZIP track shares a track row
    ''' with a loose MP3+CDG of the same name and only its location row says ZIP. The insert and the
    ''' id read run as one command through last_insert_rowid.
    ''' </summary>
    Private Shared Function GetOrCreateTrackID(
        FilePath As String,
        MediaType As String,
        DiscCode As String,
        Artist As String,
        Title As String,
        NormalisedDiscCode As String,
        NormalisedArtist As String,
        NormalisedTitle As String,
        SelectTrackCommand As SqliteCommand,
        InsertTrackCommand As SqliteCommand,
        Result As DownloadedSongsImportResult) As Integer

        Dim NormalisedMediaType = (If(MediaType, "")).Trim().ToUpperInvariant()
        If NormalisedMediaType <> "MP4" Then NormalisedMediaType = "MP3G"

        SelectTrackCommand.Parameters("$NormalisedDiscCode").Value = NormalisedDiscCode
        SelectTrackCommand.Parameters("$NormalisedArtist").Value = NormalisedArtist
        SelectTrackCommand.Parameters("$NormalisedTitle").Value = NormalisedTitle
        SelectTrackCommand.Parameters("$MediaType").Value = NormalisedMediaType

        Dim ExistingTrackIdObj = SelectTrackCommand.ExecuteScalar()

        If ExistingTrackIdObj IsNot Nothing AndAlso ExistingTrackIdObj IsNot DBNull.Value Then
            Result.ExistingTracksRecognised += 1
            Return Convert.ToInt32(ExistingTrackIdObj)
        End If

        InsertTrackCommand.Parameters("$DiscCode").Value = DiscCode
        InsertTrackCommand.Parameters("$Artist").Value = Artist
        InsertTrackCommand.Parameters("$Title").Value = Title
        InsertTrackCommand.Parameters("$MediaType").Value = NormalisedMediaType
        InsertTrackCommand.Parameters("$OriginalFilename").Value = IO.Path.GetFileName(FilePath)
        InsertTrackCommand.Parameters("$NormalisedDiscCode").Value = NormalisedDiscCode
        InsertTrackCommand.Parameters("$NormalisedArtist").Value = NormalisedArtist
        InsertTrackCommand.Parameters("$NormalisedTitle").Value = NormalisedTitle

        Result.TracksInserted += 1
        Return Convert.ToInt32(InsertTrackCommand.ExecuteScalar())
    End Function


    Private Shared Sub RefreshLibraryMarkerSummary(ActiveLibraryFolder As String)
        ' Recounts the whole library, including ZIP MP3G files when the default scan setting says
        ' so, writes the count and fingerprint into the marker for the selected folder, and saves
        ' the same summary to the catalogue.
        Dim LibraryScanResult = TrackLibraryHelper.CountValidTrackPairs(ActiveLibraryFolder, Nothing, LibraryScanSettings.DefaultIncludeZipMp3GFiles)
        Dim MarkerInformation = LibraryMarkerHelper.EnsureMarkerForSelectedFolder(ActiveLibraryFolder)
        LibraryMarkerHelper.UpdateMarkerScanSummary(MarkerInformation, LibraryScanResult.ValidTrackPairs, LibraryScanResult.ContentFingerprint)
        DatabaseHelper.SaveLibraryScanSummary(MarkerInformation)
    End Sub

    Private Shared Sub ReportProgress(
        Result As DownloadedSongsImportResult,
        ProgressReporter As IProgress(Of DownloadedSongsImportProgress),
        Stage As String,
        Optional CompletedWorkItems As Integer = 0,
        Optional TotalWorkItems As Integer = 0)

        ' Progress is optional; with a null reporter every report does nothing while the counters
        ' still update.
        If ProgressReporter Is Nothing Then Return

        ' Negative inputs become 0 and completed is capped at total, so the percentage stays
        ' between 0 and 100, and a total of 0 reports 0 percent. Example: 17 of 16 is reported as
        ' 16 of 16 and 100 percent.
        Dim safeTotalWorkItems = Math.Max(0, TotalWorkItems)
        Dim safeCompletedWorkItems = Math.Max(0, CompletedWorkItems)

        If safeTotalWorkItems > 0 Then
            safeCompletedWorkItems = Math.Min(safeCompletedWorkItems, safeTotalWorkItems)
        End If

        Dim progressPercent As Integer = 0

        If safeTotalWorkItems > 0 Then
            progressPercent = CInt((safeCompletedWorkItems / safeTotalWorkItems) * 100)
        End If

        ProgressReporter.Report(New DownloadedSongsImportProgress() With {
            .Stage = Stage,
            .CompletedWorkItems = safeCompletedWorkItems,
            .TotalWorkItems = safeTotalWorkItems,
            .ProgressPercent = progressPercent,
            .Mp3FilesChecked = Result.Mp3FilesChecked,
            .Mp4FilesChecked = Result.Mp4FilesChecked,
            .ZipFilesChecked = Result.ZipFilesChecked,
            .ValidPairsFound = Result.ValidPairsFound,
            .ValidMp4FilesFound = Result.ValidMp4FilesFound,
            .ValidZipPairsFound = Result.ValidZipPairsFound,
            .ValidZipMp4FilesFound = Result.ValidZipMp4FilesFound,
            .PairsCopied = Result.PairsCopied,
            .Mp4FilesCopied = Result.Mp4FilesCopied,
            .ZipTracksCopied = Result.ZipTracksCopied,
            .ExistingDestinationPairs = Result.ExistingDestinationPairs,
            .ExistingDestinationMp4Files = Result.ExistingDestinationMp4Files,
            .ExistingDestinationZipTracks = Result.ExistingDestinationZipTracks,
            .MissingCdgFiles = Result.MissingCdgFiles,
            .MissingMp3Files = Result.MissingMp3Files,
            .CollisionPairsSkipped = Result.CollisionPairsSkipped,
            .ZipArchivesSkipped = Result.ZipArchivesSkipped,
            .TracksInserted = Result.TracksInserted,
            .ExistingTracksRecognised = Result.ExistingTracksRecognised,
            .NewLocationsAdded = Result.NewLocationsAdded,
            .ExistingLocationsRefreshed = Result.ExistingLocationsRefreshed
        })
    End Sub
End Class

' Copies supported audio files from an intake folder tree into an "Imported Fill Music" folder
' under the library, keeping each file's path relative to the intake root. Import walks the tree
' depth-first with an explicit stack and reports progress per file. Before any copy it requires
' both roots to exist, requires the two trees not to nest, and rejects linked (reparse-point)
' paths. A target that already holds an identical file is counted, not copied. Per-file and
' per-folder failures go into Result.Issues instead of stopping the walk.
Imports System.Security.Cryptography

Friend Class FillMusicIntakeHelper
    Friend Class Result
        Public Paths As New List(Of String)
        Public Added As Integer
        Public Existing As Integer
        Public Issues As New List(Of String)
    End Class

    Friend Shared Function Import(intake As String, library As String,
                                  progress As IProgress(Of String)) As Result
        ' Trailing separators are trimmed so Within can append exactly one separator when testing
        ' whether one root lies inside the other.
        Dim intakeRoot = IO.Path.GetFullPath(intake).TrimEnd(IO.Path.DirectorySeparatorChar)
        Dim libraryRoot = IO.Path.GetFullPath(library).TrimEnd(IO.Path.DirectorySeparatorChar)
        If Not IO.Directory.Exists(intakeRoot) OrElse Not IO.Directory.Exists(libraryRoot) Then
            Throw New IO.DirectoryNotFoundException("Connect the intake and fill library folders first.")
        End If
        Dim imported = IO.Path.Combine(libraryRoot, "Imported Fill Music")
        ' Nesting either way is refused, so copies can never land inside the tree still being
        ' walked, and intake files are never mirrored onto themselves.
        If Within(intakeRoot, imported) OrElse Within(imported, intakeRoot) Then
            Throw New IO.IOException("The intake and Imported Fill Music folders must be separate, not inside one another.")
        End If
        RejectReparseAncestors(intakeRoot)
        RejectReparseAncestors(imported)
        ' The stack replaces recursion, so deep trees cannot overflow the call stack. Folders are
        ' processed last-pushed first, so the order is not alphabetical.
        Dim outcome As New Result, folders As New Stack(Of String)
        folders.Push(intakeRoot)
        Do While folders.Count > 0
            Dim folder = folders.Pop()
            Try
                ' Each popped folder is rechecked, since its ancestors could have become links
                ' after it was pushed.
                RejectReparseAncestors(folder)
                For Each child In IO.Directory.GetDirectories(folder)
                    ' Linked subfolders are reported and not followed, which keeps the walk inside
                    ' the real intake tree.
                    If (IO.File.GetAttributes(child) And IO.FileAttributes.ReparsePoint) <> 0 Then
                        outcome.Issues.Add("Skipped linked folder: " & child)
                    Else
                        folders.Push(child)
                    End If
                Next
                For Each file In IO.Directory.GetFiles(folder)
                    If {".mp3", ".wav", ".wma", ".m4a", ".aac"}.Contains(IO.Path.GetExtension(file).ToLowerInvariant()) Then
                        progress?.Report("Importing " & IO.Path.GetFileName(file))
                        Try
                            RejectReparseAncestors(file)
                            ' Mirrors the intake layout, e.g. intake\Set A\x.mp3 becomes
                            ' library\Imported Fill Music\Set A\x.mp3.
                            Dim target = IO.Path.Combine(imported, IO.Path.GetRelativePath(intakeRoot, file))
                            RejectReparseAncestors(target)
                            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                            Using source As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                                If IO.File.Exists(target) Then
                                    Using existingStream As New IO.FileStream(
                                        target, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), sha As SHA256 = SHA256.Create()
                                        ' Length is compared first so different-sized files skip
                                        ' hashing. On a mismatch, Continue For disposes both
                                        ' streams and leaves the file out of Existing and Paths.
                                        If source.Length <> existingStream.Length OrElse
                                           Not sha.ComputeHash(source).SequenceEqual(sha.ComputeHash(existingStream)) Then _
                                            outcome.Issues.Add("Different file already exists; not overwritten: " & target) : Continue For
                                    End Using
                                    outcome.Existing += 1
                                Else
                                    ' A GUID-suffixed temporary name means a half-copied file is
                                    ' never visible under the final name, and concurrent imports
                                    ' cannot collide on it.
                                    Dim [partial] = target & "." & Guid.NewGuid().ToString("N") & ".importing"
                                    Try
                                        Using destination As New IO.FileStream(
                                            [partial], IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                                            source.CopyTo(destination)
                                        End Using
                                        ' Move never overwrites, so a target created meanwhile makes
                                        ' this throw and the file lands in Issues.
                                        IO.File.Move([partial], target)
                                        outcome.Added += 1
                                    Finally
                                        ' This only removes the temporary file after a failed copy
                                        ' or move, because a successful Move has already renamed
                                        ' it away.
                                        If IO.File.Exists([partial]) Then IO.File.Delete([partial])
                                    End Try
                                End If
                            End Using
                            ' Paths gets both newly added files and identical ones already
                            ' present, but not conflicting or failed ones.
                            outcome.Paths.Add(target)
                        Catch ex As Exception
                            outcome.Issues.Add(file & ": " & ex.Message)
                        End Try
                    End If
                Next
            Catch ex As Exception
                outcome.Issues.Add(folder & ": " & ex.Message)
            End Try
        Loop
        Return outcome
    End Function

    Private Shared Function Within(child As String, parent As String) As Boolean
        ' Case-insensitive prefix plus separator, so C:\Music\In counts as within C:\Music but not
        ' within C:\Music\Intake.
        Return String.Equals(child, parent, StringComparison.OrdinalIgnoreCase) OrElse
            child.StartsWith(parent & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Walks from the path up to its root via GetDirectoryName and throws at the first existing
    ''' link. Parts that do not exist yet are skipped, so targets can be checked before they are
    ''' created.
    ''' </summary>
    Private Shared Sub RejectReparseAncestors(pathValue As String)
        Dim current = pathValue
        While Not String.IsNullOrEmpty(current)
            If (IO.File.Exists(current) OrElse IO.Directory.Exists(current)) AndAlso
               (IO.File.GetAttributes(current) And IO.FileAttributes.ReparsePoint) <> 0 Then _
                Throw New IO.IOException("Linked folders/files are not supported for intake: " & current)
            current = IO.Path.GetDirectoryName(current)
        End While
    End Sub
End Class

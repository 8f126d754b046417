' Lists stored paths that lie under a root folder but have no file there, by collecting every file
' in the tree into a case-insensitive set of full paths and checking each stored path against it.
Imports System.IO

' Compares the stored library paths below a root folder with the files that
' are actually on disk.
Public NotInheritable Class LibraryScanReconciliation

    Public Shared Function FindMissingFiles(root As String, storedPaths As IEnumerable(Of String)) As List(Of String)
        ' The trailing separator stops a sibling folder from counting as inside: for root C:\Music
        ' the prefix is C:\Music\, so C:\Music2\a.mp3 is never reported.
        Dim prefix As String = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim present As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim missing As List(Of String)
        For Each found As String In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
            present.Add(Path.GetFullPath(found))
        Next
        missing = New List(Of String)
        For Each stored As String In storedPaths
            If Not String.IsNullOrWhiteSpace(stored) Then
                Dim fullPath As String = Path.GetFullPath(stored)
                If fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso Not present.Contains(fullPath) Then
                    ' The stored text is returned as given, not its normalised form.
                    missing.Add(stored)
                End If
            End If
        Next
        If Not Directory.Exists(root) Then
            Throw New DirectoryNotFoundException(root)
        End If
        Return missing
    End Function
End Class

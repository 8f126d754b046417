Imports System.IO

' Moves stored library paths onto a new drive or root while keeping their
' position below the original drive root.
Friend NotInheritable Class LibraryPathRemapping

    Friend Shared Function MapToDrive(oldPath As String, newRoot As String) As String
        If String.IsNullOrWhiteSpace(oldPath) Then Return ""
        Dim fullPath As String = Path.GetFullPath(oldPath)
        ' Path below the drive root; for example "D:\Karaoke\Pop\a.cdg" with new root "E:\"
        ' becomes "E:\Karaoke\Pop\a.cdg".
        Dim relative As String = Path.GetRelativePath(OldDriveRoot(fullPath), fullPath)
        ' A rooted or ".."-led result means the path could not be expressed below its root, so
        ' it is reported as unmapped with "", the same as blank input.
        If Path.IsPathRooted(relative) OrElse relative = ".." OrElse relative.StartsWith("..\", StringComparison.Ordinal) Then Return ""
        Return Path.GetFullPath(Path.Combine(newRoot, relative))
    End Function

    ' A companion file is only moved when it sits on the same drive as the
    ' library it belongs to.
    Friend Shared Function MapCompanion(oldPath As String, oldLibrary As String, newRoot As String) As String
        If String.IsNullOrWhiteSpace(oldPath) OrElse String.IsNullOrWhiteSpace(oldLibrary) Then Return ""
        ' Roots are compared case-insensitively so "d:\" and "D:\" count as the same drive.
        If Not String.Equals(OldDriveRoot(Path.GetFullPath(oldPath)), OldDriveRoot(Path.GetFullPath(oldLibrary)), StringComparison.OrdinalIgnoreCase) Then Return ""
        Return MapToDrive(oldPath, newRoot)
    End Function

    ' The drive root stored for the active library, when the path lies below it: a drive that has
    ' moved is no longer mounted there, so under Linux GetDriveRoot would give "/" for it.
    Private Shared Function OldDriveRoot(fullPath As String) As String
        Dim storedRoot As String = DatabaseHelper.GetSettingValue("ActiveDriveRoot").Trim()
        Dim relative As String = If(storedRoot = "", "..", Path.GetRelativePath(storedRoot, fullPath))
        Return If(Path.IsPathRooted(relative) OrElse relative.StartsWith("..", StringComparison.Ordinal), LibraryMarkerHelper.GetDriveRoot(fullPath), storedRoot)
    End Function
End Class

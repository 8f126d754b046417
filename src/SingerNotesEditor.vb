''' <summary>
''' Shows and edits notes for the singer selected in a bound grid, saving through the ReadNotes and
''' WriteNotes delegates when the text box loses focus, the selection changes or the form closes.
''' Text that was not saved is kept per singer ID in drafts, so reselecting that singer restores it.
''' ID 0 stands for a singer not yet created: its text is never written, only kept as a draft and
''' returned by NewSingerDraft, or shown read-only when new-singer notes are disallowed.
''' </summary>
Friend Class SingerNotesEditor
    Inherits UserControl

    Private ReadOnly heading As New Label() With {.Dock = DockStyle.Top, .Height = 24, .Text = "Notes for new singer"}
    Private ReadOnly editor As New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Name = "txtSingerNotes"}
    Private ReadOnly drafts As New Dictionary(Of Integer, String)()
    Private ownerID As Integer
    Private ownerName As String = "new singer"
    Private loaded As String = ""
    Private ReadOnly allowNewSingerNotes As Boolean

    Friend Property ReadNotes As Func(Of Integer, String)
    Friend Property WriteNotes As Action(Of Integer, String)

    Public Sub New(Optional allowNewSingerNotes As Boolean = True)
        ' Defaults go to the database; both delegates can be replaced.
        ReadNotes = Function(id) DatabaseHelper.GetSingerPreferenceSummary(id).Notes
        WriteNotes = AddressOf DatabaseHelper.SaveSingerNotes
        Me.allowNewSingerNotes = allowNewSingerNotes
        If Not allowNewSingerNotes Then
            heading.Text = "Select a singer to view notes"
            editor.ReadOnly = True
        End If
        Me.Dock = DockStyle.Fill
        Margin = New Padding(3)
        ' The heading is added last so it docks to the top first and the filled editor takes the
        ' remaining space.
        Controls.Add(editor)
        Controls.Add(heading)
        AddHandler editor.Leave, Sub() SaveCurrent()
    End Sub

    Friend Sub SaveCurrent()
        ' A write happens only for a non-zero ID with editable, changed text.
        If ownerID <> 0 AndAlso Not editor.ReadOnly AndAlso editor.Text <> loaded Then
            Try
                WriteNotes.Invoke(ownerID, editor.Text)
                loaded = editor.Text
                heading.Text = "Notes for " & ownerName
            Catch ex As Exception
                heading.Text = "Notes not saved — " & ownerName
                KaraPlayerDiagnosticsHelper.LogEvent("Singer notes save failed: " & ex.Message)
            End Try
        End If
        ' Only text that differs from what was last read or saved is kept as a draft, so a skipped
        ' or failed write still shows what was typed when the singer is reselected.
        If editor.Text <> loaded Then drafts(ownerID) = editor.Text Else drafts.Remove(ownerID)
    End Sub

    Friend Function NewSingerDraft() As String
        ' While ID 0 is showing, the live text is captured first so the draft is current.
        If ownerID = 0 Then drafts(0) = editor.Text
        If Not drafts.ContainsKey(0) Then Return ""
        Return drafts(0)
    End Function

    Friend Sub SelectSinger(id As Integer, displayName As String)
        ' Reselecting the same singer does nothing, so unsaved typing is not reloaded over.
        If id <> ownerID Then
            SaveCurrent()
            ownerID = id
            ownerName = If(id > 0, displayName, "new singer")
            heading.Text = If(id = 0 AndAlso Not allowNewSingerNotes, "Select a singer to view notes", "Notes for " & ownerName)
            editor.ReadOnly = id = 0 AndAlso Not allowNewSingerNotes
            Try
                ' IDs of 0 or below have no stored notes, and a null read is treated as empty.
                loaded = If(id <= 0, "", If(ReadNotes.Invoke(id), ""))
                editor.Text = If(drafts.ContainsKey(id), drafts(id), loaded)
            Catch ex As Exception
                loaded = ""
                editor.Text = ""
                editor.ReadOnly = True
                heading.Text = "Notes unavailable — " & ownerName
                KaraPlayerDiagnosticsHelper.LogEvent("Singer notes read failed: " & ex.Message)
            End Try
        End If
    End Sub

    Friend Sub BindTo(form As Form, grid As DataGridView)
        AddHandler grid.SelectionChanged,
            Sub()
                Dim item As Object = If(grid.SelectedRows.Count > 0, grid.SelectedRows(0).DataBoundItem, Nothing)
                ' Bound row items must expose SingerID and DisplayName properties. With no
                ' selected row, the ID is 0.
                Dim id As Integer = If(item Is Nothing, 0, CInt(item.GetType().GetProperty("SingerID").GetValue(item)))
                Dim displayName As String = If(item Is Nothing, "", CStr(item.GetType().GetProperty("DisplayName").GetValue(item)))
                SelectSinger(id, displayName)
            End Sub
        AddHandler form.FormClosing, Sub() SaveCurrent()
    End Sub
End Class

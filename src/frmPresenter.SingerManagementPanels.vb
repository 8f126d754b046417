' Builds the singer management screen's details area in code and sets up its singer grid, with
' sorting handled by this form rather than by the grid. The two builder functions create the
' controls and assign them to form-level fields, so those fields stay Nothing until
' BuildSingerManagementDetailsPanel has run, and it calls BuildSingerManagementMergePanel itself.
' Sorting state lives in SingerManagementSortColumnName and SingerManagementSortDirection. The
' header-click handler changes that state, ApplySingerManagementSort orders a result list by it,
' and UpdateSingerManagementSortGlyph shows it in the headers. Header clicks and search edits both
' end in RefreshSingerManagementSingerList. Grid selection changes lead to
' LoadSelectedSingerManagementDetails unless IgnoreSingerManagementSelectionChanged is set.
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Runtime.Versioning
Imports System.ComponentModel

Imports System.Net.Http
Imports System.Text.Json
Imports System.Net.Http.Json

Imports NAudio
Imports NAudio.Wave
Imports NAudio.Dsp
Imports NAudio.CoreAudioApi
Imports NAudio.CoreAudioApi.Interfaces
Imports SoundTouch
Imports System.Windows.Forms

Imports AxWMPLib

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

#Region "Singer management UI construction"

    ''' <summary>
    ''' Returns a GroupBox holding a 2-column, 10-row table. Along the way it assigns
    ''' lblSingerManagementSelectedSinger, txtSingerManagementSummary,
    ''' txtSingerManagementDisplayName, txtSingerManagementNotes, the Save, Delete and Import
    ''' buttons, lblSingerManagementStatus and, through BuildSingerManagementMergePanel, all the
    ''' merge controls. Any code that touches those fields must run after this.
    ''' </summary>
    Private Function BuildSingerManagementDetailsPanel() As Control
        Dim MainGroup As New GroupBox With {
            .Text = "Selected Singer Details",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10),
            .Margin = New Padding(6, 0, 0, 0)
        }

        Dim ContentTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 10,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        With ContentTable
            ' Column 0 is a fixed 190 px caption column, and column 1 takes all remaining width
            ' for the editors.
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190.0!))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            ' Row heights by index: 0 header (48), 1 summary (225), 2 display name (48), 3 and 4
            ' (48 each, collapsed to zero further down), 5 and 6 notes (38 + 85), 7 buttons (58),
            ' 8 merge panel (220), 9 status, which takes whatever height is left.
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 225.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 85.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 220.0!))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        End With

        lblSingerManagementSelectedSinger = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Select a singer to manage.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 15, FontStyle.Bold)
        }
        ' The header spans both columns so a long singer name can use the full width instead of
        ' the 190 px caption column.
        ContentTable.Controls.Add(lblSingerManagementSelectedSinger, 0, 0)
        ContentTable.SetColumnSpan(lblSingerManagementSelectedSinger, 2)

        Dim SummaryGroup As New GroupBox With {
            .Text = "Singer Summary",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8),
            .Margin = New Padding(0, 0, 0, 8)
        }
        With SummaryGroup
            ' The summary box is read-only and starts empty, so it is display-only and its text
            ' must be set in code.
            txtSingerManagementSummary = New TextBox With {.Dock = DockStyle.Fill}
            txtSingerManagementSummary.ReadOnly = True
            txtSingerManagementSummary.Multiline = True
            txtSingerManagementSummary.ScrollBars = ScrollBars.Vertical
            txtSingerManagementSummary.BorderStyle = BorderStyle.FixedSingle
            txtSingerManagementSummary.Font = New Font("Arial Narrow", 14, FontStyle.Regular)
            txtSingerManagementSummary.BackColor = Color.White
            txtSingerManagementSummary.Text = ""
            .Controls.Add(txtSingerManagementSummary)
        End With
        ContentTable.Controls.Add(SummaryGroup, 0, 1)
        ContentTable.SetColumnSpan(SummaryGroup, 2)

        txtSingerManagementDisplayName = New TextBox With {.Dock = DockStyle.Fill, .ReadOnly = False}
        txtSingerManagementDisplayName.Margin = New Padding(0, 5, 0, 5)

        ' Multiline with a vertical scrollbar, so long notes scroll inside the 123 px the two
        ' notes rows give it instead of growing the layout.
        txtSingerManagementNotes = New TextBox With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .Margin = New Padding(0, 3, 0, 5)
        }

        Dim PreferencesButtonFlowPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 6, 0, 6),
            .Margin = New Padding(0)
        }
        With PreferencesButtonFlowPanel
            ' Save and Delete start disabled while Import starts enabled, so only Import can be
            ' used before these buttons are enabled.
            cmdSingerManagementSavePreferences = New Button With {
                .Text = "Save Singer Details",
                .Width = 230,
                .Height = 44,
                .Enabled = False,
                .Margin = New Padding(0, 0, 10, 0)
            }
            cmdSingerManagementDeleteSinger = New Button With {
                .Text = "Delete Singer",
                .Width = 145,
                .Height = 44,
                .Enabled = False,
                .Margin = New Padding(0, 0, 10, 0)
            }
            cmdSingerManagementImportSingerCsv = New Button With {
                .Text = "Import Singer CSV",
                .Width = 180,
                .Height = 44,
                .Enabled = True,
                .Margin = New Padding(0, 0, 0, 0)
            }
            AddHandler cmdSingerManagementSavePreferences.Click, AddressOf cmdSingerManagementSavePreferences_Click
            AddHandler cmdSingerManagementDeleteSinger.Click, AddressOf cmdSingerManagementDeleteSinger_Click
            AddHandler cmdSingerManagementImportSingerCsv.Click, AddressOf cmdRepertoireManagementImportSingerCsv_Click
            .Controls.Add(cmdSingerManagementSavePreferences)
            .Controls.Add(cmdSingerManagementDeleteSinger)
            .Controls.Add(cmdSingerManagementImportSingerCsv)
        End With

        lblSingerManagementStatus = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "",
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' Places the display name in row 2, with its caption in column 0 and the text box in
        ' column 1.
        AddSingerManagementLabelAndControl(ContentTable, "Display name:", txtSingerManagementDisplayName, 2)
        ' RowStyles indexes match row numbers because the ten styles were added in order, so this
        ' zeroes rows 3 and 4. Anything placed there would get no height.
        ContentTable.RowStyles(3).Height = 0
        ContentTable.RowStyles(4).Height = 0

        Dim NotesLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Notes:",
            .TextAlign = ContentAlignment.TopLeft,
            .Padding = New Padding(0, 8, 8, 0)
        }
        ' Both the caption and the notes box span rows 5 and 6, giving 38 + 85 = 123 px. TopLeft
        ' alignment keeps the caption level with the first text line rather than centred on the
        ' tall box.
        ContentTable.Controls.Add(NotesLabel, 0, 5)
        ContentTable.SetRowSpan(NotesLabel, 2)
        ContentTable.Controls.Add(txtSingerManagementNotes, 1, 5)
        ContentTable.SetRowSpan(txtSingerManagementNotes, 2)
        ' The buttons go in column 1 with column 0 left empty, so they line up under the editors.
        ' WrapContents is off and AutoScroll is off, so the 230 + 145 + 180 px of buttons plus 20
        ' px of margins, 575 px in all, are clipped on a narrower panel rather than wrapped.
        ContentTable.Controls.Add(PreferencesButtonFlowPanel, 1, 7)

        ' The merge group fills the 220 px row 8 across both columns. Its own table needs 34 × 3 +
        ' 66 = 168 px plus the group's 8 px padding and caption.
        Dim MergePanel As Control = BuildSingerManagementMergePanel()
        ContentTable.Controls.Add(MergePanel, 0, 8)
        ContentTable.SetColumnSpan(MergePanel, 2)
        ' The status label sits in the last row, whose 100 percent style absorbs any height the
        ' fixed rows leave over.
        ContentTable.Controls.Add(lblSingerManagementStatus, 0, 9)
        ContentTable.SetColumnSpan(lblSingerManagementStatus, 2)
        MainGroup.Controls.Add(ContentTable)

        Return MainGroup
    End Function

    ''' <summary>
    ''' Returns a GroupBox with a 2-column, 4-row table. It assigns lblSingerManagementMergeSource,
    ''' lblSingerManagementMergeTarget and the five merge buttons. All five buttons start disabled,
    ''' so the merge flow cannot be started from here until something enables them.
    ''' </summary>
    Private Function BuildSingerManagementMergePanel() As Control
        Dim MergeGroup As New GroupBox With {
            .Text = "Merge Singers",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8),
            .Margin = New Padding(0, 4, 0, 8)
        }

        Dim MergeTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        With MergeTable
            ' A 120 px caption column for "Source:" and "Target:", with the value labels taking
            ' the remaining width.
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0!))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            ' Rows: instruction text, source, target (34 px each), then a taller 66 px row for the
            ' 46 px buttons plus the flow panel's 8 px top padding.
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 66.0!))
        End With

        Dim MergeInstructionLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Select the singer to remove as Source, then select the singer to keep as Target.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        }
        MergeTable.Controls.Add(MergeInstructionLabel, 0, 0)
        MergeTable.SetColumnSpan(MergeInstructionLabel, 2)

        Dim SourceCaptionLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Source:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(0, 0, 8, 0)
        }
        ' The bordered source and target labels display the chosen singers and start with
        ' placeholder text. Nothing here changes them.
        lblSingerManagementMergeSource = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "No source selected",
            .TextAlign = ContentAlignment.MiddleLeft,
            .BorderStyle = BorderStyle.FixedSingle,
            .Padding = New Padding(6, 0, 6, 0)
        }
        Dim TargetCaptionLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Target:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(0, 0, 8, 0)
        }
        lblSingerManagementMergeTarget = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "No target selected",
            .TextAlign = ContentAlignment.MiddleLeft,
            .BorderStyle = BorderStyle.FixedSingle,
            .Padding = New Padding(6, 0, 6, 0)
        }
        MergeTable.Controls.Add(SourceCaptionLabel, 0, 1)
        MergeTable.Controls.Add(lblSingerManagementMergeSource, 1, 1)
        MergeTable.Controls.Add(TargetCaptionLabel, 0, 2)
        MergeTable.Controls.Add(lblSingerManagementMergeTarget, 1, 2)

        ' WrapContents is off but AutoScroll is on, so when column 1 is narrower than 145 + 145 +
        ' 165 + 115 + 115 = 685 px of buttons plus 50 px of right margins (735 px), a horizontal
        ' scrollbar appears instead of the buttons wrapping or being cut off.
        Dim MergeButtonFlowPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(0, 8, 0, 0),
            .Margin = New Padding(0)
        }
        With MergeButtonFlowPanel
            cmdSingerManagementStartMerge = New Button With {
                .Text = "Select Source",
                .Width = 145,
                .Height = 46,
                .Enabled = False,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
                .Margin = New Padding(0, 0, 10, 0)
            }
            cmdSingerManagementUseSelectedAsTarget = New Button With {
                .Text = "Select Target",
                .Width = 145,
                .Height = 46,
                .Enabled = False,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
                .Margin = New Padding(0, 0, 10, 0)
            }
            cmdSingerManagementPreviewMerge = New Button With {
                .Text = "Preview Merge",
                .Width = 165,
                .Height = 46,
                .Enabled = False,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
                .Margin = New Padding(0, 0, 10, 0)
            }
            cmdSingerManagementMerge = New Button With {
                .Text = "Merge",
                .Width = 115,
                .Height = 46,
                .Enabled = False,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
                .Margin = New Padding(0, 0, 10, 0)
            }
            cmdSingerManagementCancelMerge = New Button With {
                .Text = "Cancel",
                .Width = 115,
                .Height = 46,
                .Enabled = False,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
                .Margin = New Padding(0, 0, 10, 0)
            }
            ' Each merge button gets its own handler, and the visual left-to-right order (Source,
            ' Target, Preview, Merge, Cancel) comes from the Controls.Add order below, not from
            ' these lines.
            AddHandler cmdSingerManagementStartMerge.Click, AddressOf cmdSingerManagementStartMerge_Click
            AddHandler cmdSingerManagementUseSelectedAsTarget.Click, AddressOf cmdSingerManagementUseSelectedAsTarget_Click
            AddHandler cmdSingerManagementPreviewMerge.Click, AddressOf cmdSingerManagementPreviewMerge_Click
            AddHandler cmdSingerManagementMerge.Click, AddressOf cmdSingerManagementMerge_Click
            AddHandler cmdSingerManagementCancelMerge.Click, AddressOf cmdSingerManagementCancelMerge_Click
            .Controls.Add(cmdSingerManagementStartMerge)
            .Controls.Add(cmdSingerManagementUseSelectedAsTarget)
            .Controls.Add(cmdSingerManagementPreviewMerge)
            .Controls.Add(cmdSingerManagementMerge)
            .Controls.Add(cmdSingerManagementCancelMerge)
        End With
        ' The buttons go in column 1 of the last row, so they line up under the source and target
        ' value labels.
        MergeTable.Controls.Add(MergeButtonFlowPanel, 1, 3)
        MergeGroup.Controls.Add(MergeTable)

        Return MergeGroup
    End Function

    ''' <summary>
    ''' Adds a MiddleLeft caption in column 0 and the given control in column 1 of RowNumber. It
    ''' sets no spans or row styles, so the row's height comes from whatever RowStyle the caller
    ''' already added at that index.
    ''' </summary>
    Private Sub AddSingerManagementLabelAndControl(HostLayout As TableLayoutPanel, LabelText As String, ChildControl As Control, RowNumber As Integer)
        Dim FieldLabel As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = LabelText,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(0, 0, 8, 0)
        }
        HostLayout.Controls.Add(FieldLabel, 0, RowNumber)
        HostLayout.Controls.Add(ChildControl, 1, RowNumber)
    End Sub

#End Region

#Region "Singer management grid"

    ''' <summary>
    ''' Clears the columns first, so calling this again rebuilds the four columns instead of adding
    ''' duplicates. Autosizing is off, each column has a fixed width, the header height is locked at
    ''' 42 and wrapping is disabled, so text that does not fit is cut off rather than reflowed.
    ''' </summary>
    Private Sub ConfigureSingerManagementSingerGrid()
        grdSingerManagementSingers.Columns.Clear()
        grdSingerManagementSingers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grdSingerManagementSingers.ColumnHeadersHeight = 42
        grdSingerManagementSingers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdSingerManagementSingers.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grdSingerManagementSingers.DefaultCellStyle.WrapMode = DataGridViewTriState.False

        ' Programmatic sort mode means the grid never reorders rows itself. A header click only
        ' raises ColumnHeaderMouseClick, and the glyph appears only when
        ' UpdateSingerManagementSortGlyph sets it. Each column's Name is the key that
        ' ApplySingerManagementSort matches on.
        Dim IDColumn As New DataGridViewTextBoxColumn With {
            .Name = "SingerID",
            .DataPropertyName = "SingerID",
            .HeaderText = "ID",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Width = 68
        }
        ' The sort key for this column is its Name "DisplayName", while its data comes from
        ' SingerNameForPresenter. The Select Case in ApplySingerManagementSort relies on the Name.
        Dim DisplayNameColumn As New DataGridViewTextBoxColumn With {
            .Name = "DisplayName",
            .HeaderText = "Singer",
            .DataPropertyName = "SingerNameForPresenter",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Width = 335
        }
        Dim RepertoireVersionCountColumn As New DataGridViewTextBoxColumn With {
            .Name = "RepertoireVersionCount",
            .HeaderText = "Songs",
            .DataPropertyName = "RepertoireVersionCount",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Width = 84
        }
        Dim TotalPerformancesColumn As New DataGridViewTextBoxColumn With {
            .Name = "TotalPerformances",
            .HeaderText = "Sung",
            .DataPropertyName = "TotalPerformances",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .SortMode = DataGridViewColumnSortMode.Programmatic,
            .Width = 78
        }

        grdSingerManagementSingers.Columns.Add(IDColumn)
        grdSingerManagementSingers.Columns.Add(DisplayNameColumn)
        grdSingerManagementSingers.Columns.Add(RepertoireVersionCountColumn)
        grdSingerManagementSingers.Columns.Add(TotalPerformancesColumn)

        ' Styling is applied after the columns are added, so it can reach the finished column set.
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdSingerManagementSingers, KaraPlayerThemeArea.Management)
    End Sub

    ''' <summary>
    ''' Ignores clicks whose column index falls outside the grid's columns and clicks on columns
    ''' marked NotSortable. All four columns built here are Programmatic, so each of them passes the
    ''' second check.
    ''' </summary>
    Private Sub grdSingerManagementSingers_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.ColumnIndex < 0 OrElse e.ColumnIndex >= grdSingerManagementSingers.Columns.Count Then Return

        Dim ClickedColumn = grdSingerManagementSingers.Columns(e.ColumnIndex)
        If ClickedColumn.SortMode = DataGridViewColumnSortMode.NotSortable Then Return

        ' Records the current singer's ID before the sort state changes and passes it to
        ' RefreshSingerManagementSingerList. When nothing is selected it passes 0, the same value
        ' the search handler uses.
        Dim SelectedSinger = GetSelectedSingerManagementSinger()
        Dim SelectedSingerID As Integer
        If SelectedSinger Is Nothing Then
            SelectedSingerID = 0
        Else
            SelectedSingerID = SelectedSinger.SingerID
        End If

        ' Clicking the current sort column flips the direction, and clicking any other column
        ' sorts it ascending. For example, clicking Songs twice gives ascending, then descending,
        ' and clicking ID afterwards gives ID ascending.
        If String.Equals(SingerManagementSortColumnName, ClickedColumn.Name, StringComparison.OrdinalIgnoreCase) Then
            SingerManagementSortDirection = If(SingerManagementSortDirection = ListSortDirection.Ascending, ListSortDirection.Descending, ListSortDirection.Ascending)
        Else
            SingerManagementSortColumnName = ClickedColumn.Name
            SingerManagementSortDirection = ListSortDirection.Ascending
        End If

        RefreshSingerManagementSingerList(SelectedSingerID)
    End Sub

    ''' <summary>
    ''' Sorts the given list in place. It does nothing for Nothing, for lists of zero or one item,
    ''' or when no sort column is set. Names are compared ignoring case in the current culture, with
    ''' a null name treated as an empty string. An unrecognised column name compares every pair as
    ''' equal, which leaves only the ID tie-break.
    ''' </summary>
    Private Sub ApplySingerManagementSort(SingerResults As List(Of DatabaseHelper.SingerRepertoireSingerSummary))
        If SingerResults Is Nothing OrElse SingerResults.Count <= 1 OrElse String.IsNullOrWhiteSpace(SingerManagementSortColumnName) Then Return

        SingerResults.Sort(Function(LeftSinger, RightSinger)
                               Dim Result As Integer
                               Select Case SingerManagementSortColumnName
                                   Case "SingerID"
                                       Result = LeftSinger.SingerID.CompareTo(RightSinger.SingerID)
                                   Case "DisplayName"
                                       Result = StringComparer.CurrentCultureIgnoreCase.Compare(If(LeftSinger.SingerNameForPresenter, ""), If(RightSinger.SingerNameForPresenter, ""))
                                   Case "RepertoireVersionCount"
                                       Result = LeftSinger.RepertoireVersionCount.CompareTo(RightSinger.RepertoireVersionCount)
                                   Case "TotalPerformances"
                                       Result = LeftSinger.TotalPerformances.CompareTo(RightSinger.TotalPerformances)
                                   Case Else
                                       Result = 0
                               End Select

                               ' The direction is applied before the tie-break, so ties always
                               ' fall back to SingerID ascending. For example, singers 7 and 3
                               ' both with 5 songs, sorted by Songs descending, come out 3 then 7.
                               ' Without this tie-break, the unstable List.Sort could order equal
                               ' rows differently from one refresh to the next.
                               If SingerManagementSortDirection = ListSortDirection.Descending Then Result = -Result
                               If Result = 0 Then Result = LeftSinger.SingerID.CompareTo(RightSinger.SingerID)
                               Return Result
                           End Function)
    End Sub

    ''' <summary>
    ''' Clears every header's glyph first, so only one column ever shows an arrow. Columns.Contains
    ''' skips the arrow when the stored name matches no column, instead of throwing.
    ''' </summary>
    Private Sub UpdateSingerManagementSortGlyph()
        For Each CurrentColumn As DataGridViewColumn In grdSingerManagementSingers.Columns
            CurrentColumn.HeaderCell.SortGlyphDirection = SortOrder.None
        Next

        If Not String.IsNullOrWhiteSpace(SingerManagementSortColumnName) AndAlso grdSingerManagementSingers.Columns.Contains(SingerManagementSortColumnName) Then
            grdSingerManagementSingers.Columns(SingerManagementSortColumnName).HeaderCell.SortGlyphDirection = If(SingerManagementSortDirection = ListSortDirection.Ascending, SortOrder.Ascending, SortOrder.Descending)
        End If
    End Sub

    ''' <summary>
    ''' Any edit to the search text refreshes with 0, so no particular singer's ID is passed on.
    ''' </summary>
    Private Sub txtSingerManagementSearch_TextChanged(sender As Object, e As EventArgs)
        RefreshSingerManagementSingerList(0)
    End Sub

    ''' <summary>
    ''' Returns early while IgnoreSingerManagementSelectionChanged is True. Otherwise it clears the
    ''' status text before loading the details, so a message about the previous singer does not
    ''' remain beside the new one.
    ''' </summary>
    Private Sub grdSingerManagementSingers_SelectionChanged(sender As Object, e As EventArgs)
        If IgnoreSingerManagementSelectionChanged Then Return

        lblSingerManagementStatus.Text = ""
        LoadSelectedSingerManagementDetails()
    End Sub

    ''' <summary>
    ''' Returns the bound item of the first selected row. It returns Nothing when the grid has not
    ''' been created, when no whole row is selected (SelectedRows counts only fully selected rows),
    ''' or when the bound item is not a SingerRepertoireSingerSummary, because TryCast yields
    ''' Nothing rather than throwing.
    ''' </summary>
    Private Function GetSelectedSingerManagementSinger() As DatabaseHelper.SingerRepertoireSingerSummary
        If grdSingerManagementSingers Is Nothing OrElse grdSingerManagementSingers.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(grdSingerManagementSingers.SelectedRows(0).DataBoundItem, DatabaseHelper.SingerRepertoireSingerSummary)
    End Function

#End Region

End Class

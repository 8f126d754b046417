' Reads a legacy singer CSV export into dry-run rows, checks each row against the available track
' catalogue, summarises the outcome and lets the user pick or create the singer at the current
' venue that the rows belong to. ReadLegacySingerCsvDryRunRows parses the file using
' BuildLegacySingerCsvHeaderMap, RequireLegacySingerCsvColumn and GetLegacySingerCsvField.
' AnalyseLegacySingerCsvDryRunRows then writes DiscMatchCount, SuggestionCount and StatusText into
' those same row objects, and ShowLegacySingerCsvDryRunReport only reads those fields, so the
' report reflects whatever analysis last ran on the list. The singer chooser and the report both
' rely on the form's CurrentVenueID and CurrentVenueName, and
' ApplyLegacySingerCsvPreviewRowStyling colours a bound preview grid by each row's action text.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text
Imports WMPLib
Imports System.Net.Sockets
Imports NAudio
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Dsp
Imports System.Reflection.Metadata.Ecma335
Imports AxWMPLib

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ' ---------------------------------------------------------------------------------
    ' Kara Audience Ticker - Larger Display Size Value.
    ' The reduced display size setting uses the normal default ticker size.
    ' ---------------------------------------------------------------------------------

    Private Sub ApplyLegacySingerCsvPreviewRowStyling(ByVal TargetGrid As DataGridView)
        ' A missing grid is ignored rather than raising an error.
        If TargetGrid Is Nothing Then
            Exit Sub
        End If

        ' Header visual styles must be turned off, or the system theme draws the headers and the
        ' header colours below have no effect.
        TargetGrid.EnableHeadersVisualStyles = False

        ' The header selection colours match the normal header colours, so headers do not change
        ' colour when a column or cell is selected.
        TargetGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(45, 52, 60)
        TargetGrid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        TargetGrid.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(45, 52, 60)
        TargetGrid.ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.White
        TargetGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 10.5, FontStyle.Bold)

        ' Prevent selected rows/cells turning dark blue.
        TargetGrid.DefaultCellStyle.ForeColor = Color.Black
        ' The normal and alternating row styles share one selection colour, so a selected row
        ' looks the same whichever style it would otherwise use.
        TargetGrid.DefaultCellStyle.BackColor = Color.White
        TargetGrid.DefaultCellStyle.SelectionForeColor = Color.White
        TargetGrid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(0, 120, 215)

        TargetGrid.AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
        TargetGrid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 248, 252)
        TargetGrid.AlternatingRowsDefaultCellStyle.SelectionForeColor = Color.White
        TargetGrid.AlternatingRowsDefaultCellStyle.SelectionBackColor = Color.FromArgb(0, 120, 215)

        ' Each row's colour comes from its bound LegacySingerCsvPreviewRow; a row bound to
        ' anything else falls back to plain black on white.
        For Each GridRow As DataGridViewRow In TargetGrid.Rows
            Dim PreviewRow As LegacySingerCsvPreviewRow = TryCast(GridRow.DataBoundItem, LegacySingerCsvPreviewRow)

            ' The per-row style sets no selection back colour here or below, so the grid-level
            ' selection blue from above still applies to selected rows.
            If PreviewRow Is Nothing Then
                GridRow.DefaultCellStyle.ForeColor = Color.Black
                GridRow.DefaultCellStyle.BackColor = Color.White
                GridRow.DefaultCellStyle.SelectionForeColor = Color.White
                Continue For
            End If

            GridRow.DefaultCellStyle.ForeColor = Color.Black
            GridRow.DefaultCellStyle.SelectionForeColor = Color.White

            ' ActionText is compared without regard to case, so "import" and "IMPORT" both get the
            ' green background; any text outside the four known actions leaves the row white.
            If String.Equals(PreviewRow.ActionText, "Import", StringComparison.OrdinalIgnoreCase) Then
                ' Light green.
                GridRow.DefaultCellStyle.BackColor = Color.Honeydew
            ElseIf String.Equals(PreviewRow.ActionText, "Skip duplicate", StringComparison.OrdinalIgnoreCase) Then
                ' Light amber.
                GridRow.DefaultCellStyle.BackColor = Color.LemonChiffon
            ElseIf String.Equals(PreviewRow.ActionText, "Needs choice", StringComparison.OrdinalIgnoreCase) Then
                ' Light red.
                GridRow.DefaultCellStyle.BackColor = Color.MistyRose
            ElseIf String.Equals(PreviewRow.ActionText, "Skip", StringComparison.OrdinalIgnoreCase) Then
                ' Light grey.
                GridRow.DefaultCellStyle.BackColor = Color.Gainsboro
            Else
                ' White is set explicitly so a row whose action changed since the last call does
                ' not keep its old colour.
                GridRow.DefaultCellStyle.BackColor = Color.White
            End If
        Next

        ' Forces a repaint so the new row colours show straight away.
        TargetGrid.Invalidate()
    End Sub

    ''' <summary>
    ''' Asks which singer record at the current venue the CSV should be imported under. Only the two
    ''' successful paths set Cancelled to False and fill SingerID, SingerName and CreatedNewSinger;
    ''' every other return hands back the result exactly as newly constructed.
    ''' </summary>
    Private Function ChooseLegacySingerCsvImportSinger(ByVal DryRunRows As List(Of LegacySingerCsvDryRunRow), ByVal CsvFilePath As String) As LegacySingerCsvSingerChoiceResult
        Dim Result As New LegacySingerCsvSingerChoiceResult()

        ' A missing or empty row list returns without any warning to the user.
        If DryRunRows Is Nothing OrElse DryRunRows.Count = 0 Then
            Return Result
        End If

        ' Collects distinct singer names without regard to case, keeping the first spelling seen;
        ' trimmed names "Anna", "ANNA " and "anna" give one entry, "Anna".
        Dim UniqueSingerNames As New List(Of String)()

        For RowIndex As Integer = 0 To DryRunRows.Count - 1
            If DryRunRows(RowIndex) Is Nothing Then
                Continue For
            End If

            ' A null singer name is treated as empty before trimming, so blank or null names are
            ' skipped.
            Dim SingerName As String = If(DryRunRows(RowIndex).SingerName, "").Trim()

            If String.IsNullOrWhiteSpace(SingerName) Then
                Continue For
            End If

            Dim AlreadyAdded As Boolean = False

            ' A linear scan is used instead of a set so the first-seen casing and order are kept.
            For SingerIndex As Integer = 0 To UniqueSingerNames.Count - 1
                If String.Equals(UniqueSingerNames(SingerIndex), SingerName, StringComparison.OrdinalIgnoreCase) Then
                    AlreadyAdded = True
                    Exit For
                End If
            Next

            If AlreadyAdded = False Then
                UniqueSingerNames.Add(SingerName)
            End If
        Next

        ' A CSV with no usable singer name cancels the import with a warning.
        If UniqueSingerNames.Count = 0 Then
            frmKaraPlayerDialog.ShowWarning(Me,
                                            "Singer CSV Import",
                                            "The selected CSV does not contain a singer name." & Environment.NewLine & Environment.NewLine &
                                            "The import has been cancelled.",
                                            "OK")
            Return Result
        End If

        ' The importer only accepts one singer per file; each distinct name is listed on its own
        ' line in the warning.
        If UniqueSingerNames.Count > 1 Then
            Dim NameList As String = String.Join(Environment.NewLine, UniqueSingerNames)

            frmKaraPlayerDialog.ShowWarning(Me,
                                            "Singer CSV Import",
                                            "This CSV contains more than one singer name." & Environment.NewLine & Environment.NewLine &
                                            NameList & Environment.NewLine & Environment.NewLine &
                                            "This importer currently expects a single-singer CSV export. The import has been cancelled.",
                                            "OK")
            Return Result
        End If

        Dim CsvSingerName As String = UniqueSingerNames(0)
        ' Looks up existing singers at the current venue whose names exactly match the CSV name;
        ' the result fills the grid and decides which radio option starts checked.
        Dim ExistingSingers As List(Of DatabaseHelper.VenueSingerNameMatchSummary) = DatabaseHelper.GetExactVenueSingerNameMatches(CurrentVenueID,
                                                                                                                                  CsvSingerName,
                                                                                                                                  0)

        ' The Using block disposes the dialog at End Using, which comes after ShowDialog returns,
        ' so the radio buttons and grid can still be read to build the result.
        Using ChoiceForm As New Form()
            ChoiceForm.Text = "Singer CSV Import - Choose Singer"
            ChoiceForm.StartPosition = FormStartPosition.CenterParent
            ChoiceForm.FormBorderStyle = FormBorderStyle.FixedDialog
            ChoiceForm.MinimizeBox = False
            ChoiceForm.MaximizeBox = False
            ChoiceForm.ShowInTaskbar = False
            ChoiceForm.ClientSize = New Size(760, 520)

            Dim MainLayout As TableLayoutPanel = New TableLayoutPanel()
            MainLayout.Dock = DockStyle.Fill
            MainLayout.ColumnCount = 1
            MainLayout.RowCount = 5
            MainLayout.Padding = New Padding(14)
            MainLayout.Margin = New Padding(0)
            ' Layout rows from top to bottom: info text, existing-singer option, singer grid
            ' (takes the remaining height), create-new option and the button bar.
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 118))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
            MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))

            Dim InfoLabel As Label = New Label()
            InfoLabel.Dock = DockStyle.Fill
            InfoLabel.AutoSize = False
            InfoLabel.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
            InfoLabel.TextAlign = ContentAlignment.MiddleLeft
            InfoLabel.Text = "This import is for the current venue only." & Environment.NewLine & Environment.NewLine &
                             "Current venue: " & CurrentVenueName & Environment.NewLine &
                             "CSV singer name: " & CsvSingerName & Environment.NewLine &
                             "CSV file: " & CsvFilePath

            Dim ExistingSingerRadioButton As RadioButton = New RadioButton()
            ExistingSingerRadioButton.Dock = DockStyle.Fill
            ExistingSingerRadioButton.AutoSize = False
            ExistingSingerRadioButton.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
            ExistingSingerRadioButton.Text = "Use selected existing singer at this venue"
            ' The existing-singer option is enabled and checked only when matches exist; otherwise
            ' the create-new option starts checked. Both radio buttons share one parent, so
            ' checking one clears the other.
            ExistingSingerRadioButton.Enabled = ExistingSingers.Count > 0
            ExistingSingerRadioButton.Checked = ExistingSingers.Count > 0

            Dim ExistingSingersGrid As DataGridView = New DataGridView()
            ExistingSingersGrid.Dock = DockStyle.Fill
            ExistingSingersGrid.ReadOnly = True
            ExistingSingersGrid.AllowUserToAddRows = False
            ExistingSingersGrid.AllowUserToDeleteRows = False
            ExistingSingersGrid.AllowUserToResizeRows = False
            ExistingSingersGrid.MultiSelect = False
            ExistingSingersGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            ExistingSingersGrid.RowHeadersVisible = False
            ExistingSingersGrid.AutoGenerateColumns = False
            ExistingSingersGrid.BackgroundColor = Color.White
            ExistingSingersGrid.Enabled = ExistingSingers.Count > 0
            ' The row template fixes each grid row at 30 pixels high.
            ExistingSingersGrid.RowTemplate = New DataGridViewRow() With {.Height = 30}
            ' Columns are built before the data source is set because AutoGenerateColumns is off;
            ' the grid binds only through each column's DataPropertyName.
            ConfigureLegacySingerCsvExistingSingerChoiceGrid(ExistingSingersGrid)
            ExistingSingersGrid.DataSource = ExistingSingers

            If ExistingSingers.Count > 0 Then
                ' Selects the first match by default; CurrentCell uses the column name
                ' "DisplayName" given in ConfigureLegacySingerCsvExistingSingerChoiceGrid, so
                ' renaming that column would break this line.
                ExistingSingersGrid.ClearSelection()

                If ExistingSingersGrid.Rows.Count > 0 Then
                    ExistingSingersGrid.Rows(0).Selected = True
                    ExistingSingersGrid.CurrentCell = ExistingSingersGrid.Rows(0).Cells("DisplayName")
                End If
            End If

            Dim CreateSeparateSingerRadioButton As RadioButton = New RadioButton()
            CreateSeparateSingerRadioButton.Dock = DockStyle.Fill
            CreateSeparateSingerRadioButton.AutoSize = False
            CreateSeparateSingerRadioButton.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
            CreateSeparateSingerRadioButton.Text = "Create a new separate singer at this venue: " & CsvSingerName
            CreateSeparateSingerRadioButton.Checked = ExistingSingers.Count = 0

            Dim ButtonPanel As FlowLayoutPanel = New FlowLayoutPanel()
            ButtonPanel.Dock = DockStyle.Fill
            ' With right-to-left flow the first button added sits rightmost, so Cancel appears at
            ' the far right and Continue to its left.
            ButtonPanel.FlowDirection = FlowDirection.RightToLeft
            ButtonPanel.WrapContents = False
            ButtonPanel.Padding = New Padding(0, 6, 0, 0)
            ButtonPanel.Margin = New Padding(0)

            Dim CancelButton As Button = New Button()
            CancelButton.Text = "Cancel"
            CancelButton.Width = 120
            CancelButton.Height = 38
            ' Setting DialogResult on the buttons makes either click close the modal dialog with
            ' that result.
            CancelButton.DialogResult = DialogResult.Cancel
            CancelButton.Font = New Font("Arial Narrow", 12, FontStyle.Regular)
            CancelButton.Margin = New Padding(8, 0, 0, 0)

            Dim ContinueButton As Button = New Button()
            ContinueButton.Text = "Continue"
            ContinueButton.Width = 120
            ContinueButton.Height = 38
            ContinueButton.DialogResult = DialogResult.OK
            ContinueButton.Font = New Font("Arial Narrow", 12, FontStyle.Bold)
            ContinueButton.Margin = New Padding(8, 0, 0, 0)

            ButtonPanel.Controls.Add(CancelButton)
            ButtonPanel.Controls.Add(ContinueButton)

            ' Picking a row in the grid switches to the existing-singer option. The handler is
            ' attached after the first row is selected, so that default selection does not trigger
            ' it.
            AddHandler ExistingSingersGrid.SelectionChanged,
                Sub(sender As Object, e As EventArgs)
                    If ExistingSingersGrid.SelectedRows.Count > 0 Then
                        ExistingSingerRadioButton.Checked = True
                    End If
                End Sub

            ' A double-click closes the dialog with OK, the same as pressing Continue.
            AddHandler ExistingSingersGrid.CellDoubleClick,
                Sub(sender As Object, e As DataGridViewCellEventArgs)
                    ChoiceForm.DialogResult = DialogResult.OK
                End Sub

            MainLayout.Controls.Add(InfoLabel, 0, 0)
            MainLayout.Controls.Add(ExistingSingerRadioButton, 0, 1)
            MainLayout.Controls.Add(ExistingSingersGrid, 0, 2)
            MainLayout.Controls.Add(CreateSeparateSingerRadioButton, 0, 3)
            MainLayout.Controls.Add(ButtonPanel, 0, 4)

            ChoiceForm.Controls.Add(MainLayout)
            ' Enter triggers Continue and Escape triggers Cancel.
            ChoiceForm.AcceptButton = ContinueButton
            ChoiceForm.CancelButton = CancelButton

            ' Theme styling is applied after all controls are added, so it covers the whole
            ' control tree.
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(ChoiceForm, KaraPlayerThemeArea.Management)

            If ExistingSingers.Count = 0 Then
                ExistingSingersGrid.DataSource = New List(Of DatabaseHelper.VenueSingerNameMatchSummary)()
            End If

            Dim ChoiceResult As DialogResult = ChoiceForm.ShowDialog(Me)

            ' Cancel, Escape or the window close button all return the result unchanged.
            If ChoiceResult <> DialogResult.OK Then
                Return Result
            End If

            ' With the existing-singer option, a selected row with a positive SingerID is
            ' required; otherwise a warning is shown and the import is cancelled instead of
            ' reopening the dialog.
            If ExistingSingerRadioButton.Checked Then
                If ExistingSingersGrid.SelectedRows.Count = 0 Then
                    frmKaraPlayerDialog.ShowWarning(Me,
                                                    "Singer CSV Import",
                                                    "Select the existing singer to use, or choose to create a new separate singer.",
                                                    "OK")

                    Return Result
                End If

                ' Reads the bound match summary behind the selected row.
                Dim SelectedSinger As DatabaseHelper.VenueSingerNameMatchSummary = TryCast(ExistingSingersGrid.SelectedRows(0).DataBoundItem, DatabaseHelper.VenueSingerNameMatchSummary)

                If SelectedSinger Is Nothing OrElse SelectedSinger.SingerID <= 0 Then
                    frmKaraPlayerDialog.ShowWarning(Me,
                                                    "Singer CSV Import",
                                                    "The selected existing singer could not be read.",
                                                    "OK")

                    Return Result
                End If

                Result.Cancelled = False
                Result.SingerID = SelectedSinger.SingerID
                Result.SingerName = SelectedSinger.DisplayName
                Result.CreatedNewSinger = False

                Return Result
            End If

            ' Creating a new singer needs a second confirmation; declining returns the result
            ' unchanged.
            If frmKaraPlayerDialog.ShowConfirmation(Me,
                                                    "Create Singer For CSV Import",
                                                    "This will create a new separate singer at the current venue." & Environment.NewLine & Environment.NewLine &
                                                    "Current venue: " & CurrentVenueName & Environment.NewLine &
                                                    "New singer: " & CsvSingerName & Environment.NewLine & Environment.NewLine &
                                                    "Continue?",
                                                    "Create Singer",
                                                    "Cancel",
                                                    KaraPlayerDialogIcon.Question) = False Then
                Return Result
            End If

            ' The singer is created in the database at this point, before any rows are imported,
            ' and the returned ID is stored as-is.
            Dim NewSingerID As Integer = DatabaseHelper.CreateSingerForVenueWithoutQueue(CurrentVenueID, CsvSingerName)
            Result.Cancelled = False
            Result.SingerID = NewSingerID
            Result.SingerName = CsvSingerName
            Result.CreatedNewSinger = True

            Return Result
        End Using
    End Function

    ''' <summary>
    ''' Rebuilds the grid's columns from scratch, so calling it again does not duplicate them. Each
    ''' column name equals its DataPropertyName on the match summary.
    ''' </summary>
    Private Sub ConfigureLegacySingerCsvExistingSingerChoiceGrid(ByVal TargetGrid As DataGridView)
        TargetGrid.Columns.Clear()
        TargetGrid.ColumnHeadersHeight = 36
        TargetGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        TargetGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        TargetGrid.DefaultCellStyle.Font = New Font("Arial Narrow", 11.5, FontStyle.Regular)
        TargetGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 11.5, FontStyle.Bold)
        TargetGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        TargetGrid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False

        Dim SingerIDColumn As New DataGridViewTextBoxColumn()
        SingerIDColumn.Name = "SingerID"
        SingerIDColumn.HeaderText = "ID"
        SingerIDColumn.DataPropertyName = "SingerID"
        SingerIDColumn.Width = 70

        Dim SingerNameColumn As New DataGridViewTextBoxColumn()
        SingerNameColumn.Name = "DisplayName"
        SingerNameColumn.HeaderText = "Singer"
        SingerNameColumn.DataPropertyName = "DisplayName"
        ' The name column fills the width left over after the fixed ID, Times and Last used
        ' columns (70 + 80 + 160 pixels), but never shrinks below 220.
        SingerNameColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        SingerNameColumn.MinimumWidth = 220

        Dim TimesUsedColumn As New DataGridViewTextBoxColumn()
        TimesUsedColumn.Name = "TimesUsedAtVenue"
        TimesUsedColumn.HeaderText = "Times"
        TimesUsedColumn.DataPropertyName = "TimesUsedAtVenue"
        TimesUsedColumn.Width = 80

        Dim LastUsedColumn As New DataGridViewTextBoxColumn()
        LastUsedColumn.Name = "LastUsed"
        LastUsedColumn.HeaderText = "Last used"
        LastUsedColumn.DataPropertyName = "LastUsed"
        LastUsedColumn.Width = 160

        TargetGrid.Columns.Add(SingerIDColumn)
        TargetGrid.Columns.Add(SingerNameColumn)
        TargetGrid.Columns.Add(TimesUsedColumn)
        TargetGrid.Columns.Add(LastUsedColumn)

        ' The theme is applied after the columns exist so it can style them.
        KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(TargetGrid, KaraPlayerThemeArea.Management)
    End Sub

    ''' <summary>
    ''' Parses the CSV into one dry-run row per usable record. A missing file, an empty file, a
    ''' missing header or a missing required column throws instead of returning a partial list.
    ''' </summary>
    Private Function ReadLegacySingerCsvDryRunRows(ByVal CsvFilePath As String) As List(Of LegacySingerCsvDryRunRow)
        Dim DryRunRows As New List(Of LegacySingerCsvDryRunRow)()

        If String.IsNullOrWhiteSpace(CsvFilePath) OrElse File.Exists(CsvFilePath) = False Then
            Throw New FileNotFoundException("The selected CSV file could not be found.")
        End If

        ' ReadLines reads lazily, so only the first line is loaded to choose the delimiter;
        ' FirstOrDefault gives Nothing for an empty file, which the blank check also catches.
        Dim HeaderLine As String = File.ReadLines(CsvFilePath).FirstOrDefault()

        If String.IsNullOrWhiteSpace(HeaderLine) Then
            Throw New InvalidOperationException("The selected CSV file is empty.")
        End If

        Dim DelimiterText As String = ","

        ' A tab anywhere in the header switches the whole file to tab-delimited; for example
        ' "Singer<tab>Artist Name" is read as tab-separated, and anything else as comma-separated.
        If HeaderLine.Contains(ControlChars.Tab) Then
            DelimiterText = ControlChars.Tab
        End If

        Using Parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(CsvFilePath)
            Parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            Parser.SetDelimiters(DelimiterText)
            ' Quoted fields are supported, so a comma inside a quoted track name stays part of
            ' that field.
            Parser.HasFieldsEnclosedInQuotes = True

            ' If the parser finds no data at all, an empty list is returned rather than an error.
            If Parser.EndOfData Then
                Return DryRunRows
            End If

            Dim Headers As String() = Parser.ReadFields()

            If Headers Is Nothing OrElse Headers.Length = 0 Then
                Throw New InvalidOperationException("The selected CSV file does not contain a header row.")
            End If

            ' Required columns are checked by header name, so column order in the file does not
            ' matter.
            Dim HeaderMap As Dictionary(Of String, Integer) = BuildLegacySingerCsvHeaderMap(Headers)

            ' Only these five headers are required; "Column1", read below, is optional and gives
            ' an empty FilePath when absent.
            RequireLegacySingerCsvColumn(HeaderMap, "Singer")
            RequireLegacySingerCsvColumn(HeaderMap, "Artist Name")
            RequireLegacySingerCsvColumn(HeaderMap, "Track Name")
            RequireLegacySingerCsvColumn(HeaderMap, "Disc")
            RequireLegacySingerCsvColumn(HeaderMap, "Key")

            ' Starts at 1 for the header, so the first data record is numbered 2. The count goes
            ' up once per record read, so it can differ from physical line numbers when the parser
            ' skips blank lines or a quoted field spans several lines.
            Dim RowNumber As Integer = 1

            While Parser.EndOfData = False
                RowNumber = RowNumber + 1

                Dim RowFields As String() = Parser.ReadFields()

                ' A record the parser returns as Nothing is skipped, but its number has already
                ' been used.
                If RowFields Is Nothing Then
                    Continue While
                End If

                Dim DryRunRow As New LegacySingerCsvDryRunRow()
                DryRunRow.CsvRowNumber = RowNumber
                DryRunRow.FilePath = GetLegacySingerCsvField(RowFields, HeaderMap, "Column1")
                DryRunRow.SingerName = GetLegacySingerCsvField(RowFields, HeaderMap, "Singer")
                DryRunRow.ArtistName = GetLegacySingerCsvField(RowFields, HeaderMap, "Artist Name")
                DryRunRow.TrackName = GetLegacySingerCsvField(RowFields, HeaderMap, "Track Name")
                DryRunRow.DiscCode = GetLegacySingerCsvField(RowFields, HeaderMap, "Disc")
                DryRunRow.KeyText = GetLegacySingerCsvField(RowFields, HeaderMap, "Key")

                Dim KeyChange As Integer = 0
                ' KeyText is never Nothing here because GetLegacySingerCsvField always returns a
                ' string. A value such as "+2" or "-1" parses to 2 or -1; blank or non-numeric
                ' text such as "2b" gives 0.
                If Integer.TryParse(DryRunRow.KeyText.Trim(), KeyChange) Then
                    DryRunRow.KeyChange = KeyChange
                Else
                    DryRunRow.KeyChange = 0
                End If

                ' A record with no singer, artist, track or disc is dropped, even if it has a Key
                ' or Column1 value.
                If String.IsNullOrWhiteSpace(DryRunRow.SingerName) AndAlso
                   String.IsNullOrWhiteSpace(DryRunRow.ArtistName) AndAlso
                   String.IsNullOrWhiteSpace(DryRunRow.TrackName) AndAlso
                   String.IsNullOrWhiteSpace(DryRunRow.DiscCode) Then
                    Continue While
                End If

                DryRunRows.Add(DryRunRow)
            End While
        End Using

        Return DryRunRows
    End Function

    ''' <summary>
    ''' Maps each trimmed header name to its column index, ignoring case. Blank headers are skipped
    ''' and the first of any duplicates wins; for example, headers "Singer", " singer " and "Key"
    ''' give Singer to 0 and Key to 2.
    ''' </summary>
    Private Function BuildLegacySingerCsvHeaderMap(ByVal Headers As String()) As Dictionary(Of String, Integer)
        Dim HeaderMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        For HeaderIndex As Integer = 0 To Headers.Length - 1
            Dim HeaderName As String = If(Headers(HeaderIndex), "").Trim()

            If String.IsNullOrWhiteSpace(HeaderName) Then
                Continue For
            End If

            If HeaderMap.ContainsKey(HeaderName) = False Then
                HeaderMap.Add(HeaderName, HeaderIndex)
            End If
        Next

        Return HeaderMap
    End Function

    ''' <summary>
    ''' Throws with the missing column's name so the user sees which header the file lacks.
    ''' </summary>
    Private Sub RequireLegacySingerCsvColumn(ByVal HeaderMap As Dictionary(Of String, Integer), ByVal ColumnName As String)
        If HeaderMap Is Nothing OrElse HeaderMap.ContainsKey(ColumnName) = False Then
            Throw New InvalidOperationException("The CSV file is missing the required column: " & ColumnName)
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed field for a named column, or an empty string when the column is unknown
    ''' or the record is shorter than the header; for example, a 3-field record asked for a column
    ''' at index 4 gives "".
    ''' </summary>
    Private Function GetLegacySingerCsvField(ByVal Fields As String(),
                                            ByVal HeaderMap As Dictionary(Of String, Integer),
                                            ByVal ColumnName As String) As String
        If Fields Is Nothing OrElse HeaderMap Is Nothing OrElse HeaderMap.ContainsKey(ColumnName) = False Then
            Return ""
        End If

        Dim FieldIndex As Integer = HeaderMap(ColumnName)

        If FieldIndex < 0 OrElse FieldIndex >= Fields.Length Then
            Return ""
        End If

        Return If(Fields(FieldIndex), "").Trim()
    End Function

    ''' <summary>
    ''' Sets each row's match counts and status by searching the catalogue, first on artist, title
    ''' and disc, then on artist and title alone. The counters are reset first, so running it again
    ''' on the same rows does not keep stale results.
    ''' </summary>
    Private Sub AnalyseLegacySingerCsvDryRunRows(ByVal DryRunRows As List(Of LegacySingerCsvDryRunRow))
        If DryRunRows Is Nothing Then
            Exit Sub
        End If

        For RowIndex As Integer = 0 To DryRunRows.Count - 1
            Dim DryRunRow As LegacySingerCsvDryRunRow = DryRunRows(RowIndex)

            If DryRunRow Is Nothing Then
                Continue For
            End If

            DryRunRow.DiscMatchCount = 0
            DryRunRow.SuggestionCount = 0
            DryRunRow.StatusText = ""

            Dim DiscSearchText As String = BuildLegacySingerCsvSearchText(DryRunRow.ArtistName, DryRunRow.TrackName, DryRunRow.DiscCode)
            ' The artist/title text is built with an empty disc, so it serves as the fallback
            ' search when the disc search finds nothing.
            Dim ArtistTitleSearchText As String = BuildLegacySingerCsvSearchText(DryRunRow.ArtistName, DryRunRow.TrackName, "")

            ' Without artist/title search text, the row is marked "No match" and no search runs.
            If String.IsNullOrWhiteSpace(ArtistTitleSearchText) Then
                DryRunRow.StatusText = "No match"
                Continue For
            End If

            Dim DiscMatches As List(Of TrackSearchResult) = New List(Of TrackSearchResult)()

            ' The disc search runs only when its text is not blank, with 51 passed as the second
            ' argument; a Nothing result is treated as no matches.
            If String.IsNullOrWhiteSpace(DiscSearchText) = False Then
                DiscMatches = DatabaseHelper.SearchAvailableTracks(DiscSearchText, 51)

                If DiscMatches Is Nothing Then
                    DiscMatches = New List(Of TrackSearchResult)()
                End If
            End If

            ' Exactly one disc match counts as matched; more than one stores the count and flags
            ' the row as ambiguous. Either way the fallback search is skipped.
            If DiscMatches.Count = 1 Then
                DryRunRow.DiscMatchCount = 1
                DryRunRow.StatusText = "Matched by Artist/Title/Disc search"
                Continue For
            End If

            If DiscMatches.Count > 1 Then
                DryRunRow.DiscMatchCount = DiscMatches.Count
                DryRunRow.StatusText = "Multiple Artist/Title/Disc matches"
                Continue For
            End If

            ' When the disc search found nothing, the artist/title search decides between
            ' suggestions and no match; its count goes into SuggestionCount while DiscMatchCount
            ' stays 0.
            Dim AlternativeMatches As List(Of TrackSearchResult) = DatabaseHelper.SearchAvailableTracks(ArtistTitleSearchText, 51)

            If AlternativeMatches Is Nothing Then
                AlternativeMatches = New List(Of TrackSearchResult)()
            End If

            If AlternativeMatches.Count > 0 Then
                DryRunRow.SuggestionCount = AlternativeMatches.Count
                DryRunRow.StatusText = "Artist/Title found - Disc differs or missing"
            Else
                DryRunRow.StatusText = "No match"
            End If
        Next
    End Sub

    ''' <summary>
    ''' Summarises the analysed rows in an information dialog and changes nothing. Each non-null row
    ''' falls into exactly one of four buckets, in the same order the analysis uses: one disc match,
    ''' several disc matches, suggestions, or none.
    ''' </summary>
    Private Sub ShowLegacySingerCsvDryRunReport(ByVal CsvFilePath As String, ByVal DryRunRows As List(Of LegacySingerCsvDryRunRow))
        Dim SingerNames As New List(Of String)()
        Dim DiscMatchedCount As Integer = 0
        Dim MultipleDiscMatchedCount As Integer = 0
        Dim AlternativeMatchedCount As Integer = 0
        Dim NoMatchedCount As Integer = 0
        Dim MissingDiscCount As Integer = 0

        ' Null rows are left out of every bucket but still counted in "Rows read", which uses the
        ' list's full Count.
        If DryRunRows IsNot Nothing Then
            For RowIndex As Integer = 0 To DryRunRows.Count - 1
                Dim DryRunRow As LegacySingerCsvDryRunRow = DryRunRows(RowIndex)

                If DryRunRow Is Nothing Then
                    Continue For
                End If

                Dim SingerName As String = If(DryRunRow.SingerName, "").Trim()

                ' Distinct singer names are gathered without regard to case, the same way the
                ' singer chooser does it.
                If String.IsNullOrWhiteSpace(SingerName) = False AndAlso SingerNames.Any(Function(Item As String) String.Equals(Item, SingerName, StringComparison.OrdinalIgnoreCase)) = False Then
                    SingerNames.Add(SingerName)
                End If

                ' Missing Disc is counted separately from the match buckets, so a row with no disc
                ' that has suggestions appears in both totals.
                If String.IsNullOrWhiteSpace(DryRunRow.DiscCode) Then
                    MissingDiscCount = MissingDiscCount + 1
                End If

                If DryRunRow.DiscMatchCount = 1 Then
                    DiscMatchedCount = DiscMatchedCount + 1
                ElseIf DryRunRow.DiscMatchCount > 1 Then
                    MultipleDiscMatchedCount = MultipleDiscMatchedCount + 1
                ElseIf DryRunRow.SuggestionCount > 0 Then
                    AlternativeMatchedCount = AlternativeMatchedCount + 1
                Else
                    NoMatchedCount = NoMatchedCount + 1
                End If
            Next
        End If

        ' Names are sorted without regard to case so the report lists them in a stable order.
        SingerNames.Sort(StringComparer.OrdinalIgnoreCase)

        Dim ReportText As New StringBuilder()
        ReportText.AppendLine("Singer CSV dry run complete.")
        ReportText.AppendLine()
        ReportText.AppendLine("Current venue:")
        ' A null venue name prints as an empty line rather than failing.
        ReportText.AppendLine(If(CurrentVenueName, "").Trim())
        ReportText.AppendLine()
        ReportText.AppendLine("CSV file:")
        ReportText.AppendLine(CsvFilePath)
        ReportText.AppendLine()
        ReportText.AppendLine("Singer name(s) found:")

        If SingerNames.Count = 0 Then
            ReportText.AppendLine("(none)")
        Else
            For SingerIndex As Integer = 0 To SingerNames.Count - 1
                ReportText.AppendLine("- " & SingerNames(SingerIndex))
            Next
        End If

        ReportText.AppendLine()
        Dim RowsReadText As String = "0"

        If DryRunRows IsNot Nothing Then
            ' "N0" formats with the current culture's thousands separator and no decimals; in an
            ' English culture, 1234 rows shows as "1,234".
            RowsReadText = DryRunRows.Count.ToString("N0")
        End If

        ReportText.AppendLine("Rows read: " & RowsReadText)
        ReportText.AppendLine("Matched by Disc: " & DiscMatchedCount.ToString("N0"))
        ReportText.AppendLine("Multiple Disc matches: " & MultipleDiscMatchedCount.ToString("N0"))
        ReportText.AppendLine("No Disc match but suggestions available: " & AlternativeMatchedCount.ToString("N0"))
        ReportText.AppendLine("No match: " & NoMatchedCount.ToString("N0"))
        ReportText.AppendLine("Missing Disc: " & MissingDiscCount.ToString("N0"))
        ReportText.AppendLine()
        ReportText.AppendLine("No rows have been imported yet.")
        ReportText.AppendLine("The next stage will add the singer choice and import preview.")

        ' The report is shown for information only; no rows are imported by the dry run.
        frmKaraPlayerDialog.ShowInformation(Me,
                                            "Singer CSV Dry Run",
                                            ReportText.ToString(),
                                            "OK")
    End Sub
End Class

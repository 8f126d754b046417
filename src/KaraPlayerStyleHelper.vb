''' <summary>
''' Applies the program's palette colours and fonts to Windows Forms controls, either one control at
''' a time or by walking a control tree. A tree walk sends each control through
''' ApplySingleControlStyle. That method picks a style method by the control's runtime type and, for
''' buttons and labels, by role words read from the control's Tag text. Every style method takes its
''' colours from KaraPlayerThemeManager.GetPalette for the chosen theme area. A NoTheme tag stops a
''' control and its whole subtree. The safe-presenter walk is a narrower variant that also passes
''' over media, preview and layout-heavy controls, and ApplyGridVisualStyleOnly restyles a grid
''' while putting its layout back.
''' </summary>
Public Module KaraPlayerStyleHelper

    ''' <summary>
    ''' Tag words matched by HasThemeTag. A control's Tag may hold several words separated by a
    ''' comma, semicolon or bar, and case is ignored. NoTheme makes ShouldSkipTheme true, so the
    ''' control, and in tree walks all its children, is left alone.
    ''' </summary>
    Public Const ThemeTagNoTheme As String = "NoTheme"
    Public Const ThemeTagPrimary As String = "Primary"
    Public Const ThemeTagSecondary As String = "Secondary"
    ''' <summary>
    ''' Danger is tested before Primary in ApplyButtonStyleByRole, so a button tagged with both gets
    ''' the danger style.
    ''' </summary>
    Public Const ThemeTagDanger As String = "Danger"
    ''' <summary>
    ''' Heading, Muted and Status are tried in that order by ApplyLabelStyleByRole. A label with
    ''' none of them gets the body style.
    ''' </summary>
    Public Const ThemeTagHeading As String = "Heading"
    Public Const ThemeTagMuted As String = "Muted"
    ''' <summary>
    ''' ColourPreview keeps a panel's or check box's own BackColor, so the control can show a chosen
    ''' colour instead of the theme.
    ''' </summary>
    Public Const ThemeTagColourPreview As String = "ColourPreview"
    Public Const ThemeTagStatus As String = "Status"

    ''' <summary>
    ''' Layout values of one grid column, captured before restyling and written back afterwards.
    ''' Columns are matched by Name, so a column removed or renamed in between is not restored.
    ''' </summary>
    Private Class GridColumnLayoutSnapshot
        Public Property ColumnName As String
        Public Property Width As Integer
        Public Property MinimumWidth As Integer
        Public Property AutoSizeMode As DataGridViewAutoSizeColumnMode
        Public Property FillWeight As Single
        Public Property DisplayIndex As Integer
        Public Property Frozen As Boolean
        Public Property Visible As Boolean
        Public Property Resizable As DataGridViewTriState
        Public Property DividerWidth As Integer
        Public Property SortMode As DataGridViewColumnSortMode
    End Class

    ''' <summary>
    ''' Disposes a font that a caller has just replaced on OwnerControl, unless that font object may
    ''' still be in use. OwnerControl must not be Nothing whenever ReplacedFont is a real font other
    ''' than the default, because its Font is read.
    ''' </summary>
    Public Sub DisposeReplacedFont(ByVal ReplacedFont As Font, ByVal OwnerControl As Control)

        ' A font still inherited from the parent, or the default font, is shared and stays alive.
        ' So is one the control kept because the new font was equal to it.
        If ReplacedFont Is Nothing OrElse ReplacedFont Is Control.DefaultFont OrElse ReplacedFont Is OwnerControl.Font Then
            Return
        End If

        ' Checked separately because a control with no parent has no inherited font to compare
        ' with. Without this test, a font still used by the parent would be disposed under it.
        If OwnerControl.Parent IsNot Nothing AndAlso ReplacedFont Is OwnerControl.Parent.Font Then
            Return
        End If

        ' Releases the font's GDI handle now instead of leaving it to finalisation.
        ReplacedFont.Dispose()

    End Sub

    ''' <summary>
    ''' The form is styled first, then the tree from the form down. The tree walk visits the form
    ''' again and sets the same form style once more.
    ''' </summary>
    Public Sub ApplyManagementFormStyle(ByVal TargetForm As Form)

        ApplyFormStyle(TargetForm, KaraPlayerThemeArea.Management)
        ApplyControlTreeStyle(TargetForm, KaraPlayerThemeArea.Management)

    End Sub

    ''' <summary>
    ''' Same two steps as the management style, using the Live palette.
    ''' </summary>
    Public Sub ApplyLiveFormStyle(ByVal TargetForm As Form)

        ApplyFormStyle(TargetForm, KaraPlayerThemeArea.Live)
        ApplyControlTreeStyle(TargetForm, KaraPlayerThemeArea.Live)

    End Sub

    ''' <summary>
    ''' Same two steps, using the Dialog palette.
    ''' </summary>
    Public Sub ApplyDialogFormStyle(ByVal TargetForm As Form)

        ApplyFormStyle(TargetForm, KaraPlayerThemeArea.Dialog)
        ApplyControlTreeStyle(TargetForm, KaraPlayerThemeArea.Dialog)

    End Sub

    ''' <summary>
    ''' Gives a grid the theme's colours and fonts without keeping any sizing changes: each sizing
    ''' and layout value is read first, ApplyGridStyle runs, and the values are written back. Only
    ''' the colour, font, border and hidden row-header settings from ApplyGridStyle remain.
    ''' </summary>
    Public Sub ApplyGridVisualStyleOnly(ByVal GridControl As DataGridView, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If GridControl Is Nothing Then Return

        ' Sizing modes and header sizes are read before anything changes, because new fonts can
        ' make an auto-sizing grid recalculate them.
        Dim OriginalAutoSizeColumnsMode As DataGridViewAutoSizeColumnsMode = GridControl.AutoSizeColumnsMode
        Dim OriginalAutoSizeRowsMode As DataGridViewAutoSizeRowsMode = GridControl.AutoSizeRowsMode
        Dim OriginalColumnHeadersHeight As Integer = GridControl.ColumnHeadersHeight
        Dim OriginalColumnHeadersHeightSizeMode As DataGridViewColumnHeadersHeightSizeMode = GridControl.ColumnHeadersHeightSizeMode
        Dim OriginalRowHeadersWidth As Integer = GridControl.RowHeadersWidth
        Dim OriginalRowHeadersWidthSizeMode As DataGridViewRowHeadersWidthSizeMode = GridControl.RowHeadersWidthSizeMode
        ' RowTemplate.Height governs rows the grid adds later; existing rows keep their own
        ' height.
        Dim OriginalRowHeight As Integer = GridControl.RowTemplate.Height

        Dim OriginalAllowUserToResizeColumns As Boolean = GridControl.AllowUserToResizeColumns
        Dim OriginalAllowUserToResizeRows As Boolean = GridControl.AllowUserToResizeRows

        ' One snapshot per column, in the grid's collection order, which can differ from display
        ' order.
        Dim OriginalColumnLayout As New List(Of GridColumnLayoutSnapshot)
        For Each GridColumn As DataGridViewColumn In GridControl.Columns
            OriginalColumnLayout.Add(New GridColumnLayoutSnapshot With {
                .ColumnName = GridColumn.Name,
                .Width = GridColumn.Width,
                .MinimumWidth = GridColumn.MinimumWidth,
                .AutoSizeMode = GridColumn.AutoSizeMode,
                .FillWeight = GridColumn.FillWeight,
                .DisplayIndex = GridColumn.DisplayIndex,
                .Frozen = GridColumn.Frozen,
                .Visible = GridColumn.Visible,
                .Resizable = GridColumn.Resizable,
                .DividerWidth = GridColumn.DividerWidth,
                .SortMode = GridColumn.SortMode
            })
        Next

        ' The restyle happens here; everything after this line only puts captured values back.
        ApplyGridStyle(GridControl, ThemeArea)

        ' Grid-wide settings go back before the columns, so each column's own values are the last
        ' ones written.
        GridControl.AutoSizeColumnsMode = OriginalAutoSizeColumnsMode
        GridControl.AutoSizeRowsMode = OriginalAutoSizeRowsMode
        GridControl.ColumnHeadersHeight = OriginalColumnHeadersHeight
        GridControl.ColumnHeadersHeightSizeMode = OriginalColumnHeadersHeightSizeMode
        GridControl.RowHeadersWidth = OriginalRowHeadersWidth
        GridControl.RowHeadersWidthSizeMode = OriginalRowHeadersWidthSizeMode
        GridControl.RowTemplate.Height = OriginalRowHeight

        GridControl.AllowUserToResizeColumns = OriginalAllowUserToResizeColumns
        GridControl.AllowUserToResizeRows = OriginalAllowUserToResizeRows

        ' AutoSizeMode is set before Width because a column still in a fill or auto-size mode
        ' would not keep an explicit width. MinimumWidth is set before Width so the width is never
        ' below the minimum when written: with a saved minimum of 40 and width of 60, the minimum
        ' becomes 40 first, and 60 is then accepted.
        For Each GridColumnLayout In OriginalColumnLayout
            If GridControl.Columns.Contains(GridColumnLayout.ColumnName) Then
                Dim GridColumn As DataGridViewColumn = GridControl.Columns(GridColumnLayout.ColumnName)
                GridColumn.AutoSizeMode = GridColumnLayout.AutoSizeMode
                GridColumn.MinimumWidth = GridColumnLayout.MinimumWidth
                GridColumn.Width = GridColumnLayout.Width
                GridColumn.FillWeight = GridColumnLayout.FillWeight
                GridColumn.Frozen = GridColumnLayout.Frozen
                GridColumn.Visible = GridColumnLayout.Visible
                GridColumn.Resizable = GridColumnLayout.Resizable
                GridColumn.DividerWidth = GridColumnLayout.DividerWidth
                GridColumn.SortMode = GridColumnLayout.SortMode
            End If
        Next

        ' Display order is restored in its own pass after every other property, because changing
        ' one column's DisplayIndex shifts other columns. Walking the saved list in order places
        ' each column at its saved index in turn.
        For Each GridColumnLayout In OriginalColumnLayout
            If GridControl.Columns.Contains(GridColumnLayout.ColumnName) Then
                Dim GridColumn As DataGridViewColumn = GridControl.Columns(GridColumnLayout.ColumnName)
                ' An index the grid refuses, such as one past the current column count, is
                ' ignored, and that column keeps the position the grid gave it.
                Try
                    GridColumn.DisplayIndex = GridColumnLayout.DisplayIndex
                Catch
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Styles a tab page's surface and then every control on it, the page included, unless the page
    ''' is tagged NoTheme.
    ''' </summary>
    Public Sub ApplyTabPageStyle(ByVal TargetTabPage As TabPage, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetTabPage Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetTabPage) Then Exit Sub

        ApplyTabPageSurfaceStyle(TargetTabPage, ThemeArea)
        ApplyControlTreeStyle(TargetTabPage, ThemeArea)

    End Sub

    ''' <summary>
    ''' Sets only the page's own colours; children are left to the tree walk.
    ''' </summary>
    Private Sub ApplyTabPageSurfaceStyle(ByVal TargetTabPage As TabPage, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetTabPage Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetTabPage) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetTabPage.BackColor = ThemePalette.WindowBackColour
        TargetTabPage.ForeColor = ThemePalette.BodyTextColour

    End Sub

    ''' <summary>
    ''' Sets the form's colours and a 12-point regular font. Child controls with no font of their
    ''' own inherit this font, while controls styled afterwards receive a new font object of their
    ''' own.
    ''' </summary>
    Public Sub ApplyFormStyle(ByVal TargetForm As Form, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetForm Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetForm) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetForm.BackColor = ThemePalette.WindowBackColour
        TargetForm.ForeColor = ThemePalette.BodyTextColour
        TargetForm.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' Takes any Control, so plain panels and layout panels share one style. A ColourPreview-tagged
    ''' panel keeps all its colours, not only BackColor.
    ''' </summary>
    Public Sub ApplyPanelStyle(ByVal TargetPanel As Control, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetPanel Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetPanel) Then Exit Sub
        If HasThemeTag(TargetPanel, ThemeTagColourPreview) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetPanel.BackColor = ThemePalette.PanelBackColour
        TargetPanel.ForeColor = ThemePalette.BodyTextColour

    End Sub

    ''' <summary>
    ''' Group boxes get the panel background with bold, heading-coloured caption text. Children
    ''' without their own font would inherit the bold 12.5-point font, and the tree walk gives most
    ''' child types their own font afterwards.
    ''' </summary>
    Public Sub ApplyGroupBoxStyle(ByVal TargetGroupBox As GroupBox, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetGroupBox Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetGroupBox) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetGroupBox.BackColor = ThemePalette.PanelBackColour
        TargetGroupBox.ForeColor = ThemePalette.HeadingTextColour
        TargetGroupBox.Font = New Font("Arial Narrow", 12.5F, FontStyle.Bold, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' Heading labels are 16-point bold in the heading colour. A Transparent BackColor lets the
    ''' containing panel or group box colour show behind the text.
    ''' </summary>
    Public Sub ApplyHeadingLabelStyle(ByVal TargetLabel As Label, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetLabel Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetLabel) Then Exit Sub

        ' With UseMnemonic off, an ampersand is drawn as itself, so a caption such as "Rock &
        ' Roll" shows the ampersand instead of underlining the next letter.
        TargetLabel.UseMnemonic = False

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetLabel.BackColor = Color.Transparent
        TargetLabel.ForeColor = ThemePalette.HeadingTextColour
        TargetLabel.Font = New Font("Arial Narrow", 16, FontStyle.Bold, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' Default label style, used for any label without a role tag.
    ''' </summary>
    Public Sub ApplyBodyLabelStyle(ByVal TargetLabel As Label, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetLabel Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetLabel) Then Exit Sub

        TargetLabel.UseMnemonic = False

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetLabel.BackColor = Color.Transparent
        TargetLabel.ForeColor = ThemePalette.BodyTextColour
        TargetLabel.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' Muted and status labels share the muted colour and the 11.5-point size; only the weight
    ''' differs, regular here and bold for status.
    ''' </summary>
    Public Sub ApplyMutedLabelStyle(ByVal TargetLabel As Label, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetLabel Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetLabel) Then Exit Sub

        TargetLabel.UseMnemonic = False

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetLabel.BackColor = Color.Transparent
        TargetLabel.ForeColor = ThemePalette.MutedTextColour
        TargetLabel.Font = New Font("Arial Narrow", 11.5F, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' Differs from the muted style only in its bold weight.
    ''' </summary>
    Public Sub ApplyStatusLabelStyle(ByVal TargetLabel As Label, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetLabel Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetLabel) Then Exit Sub

        TargetLabel.UseMnemonic = False

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetLabel.BackColor = Color.Transparent
        TargetLabel.ForeColor = ThemePalette.MutedTextColour
        TargetLabel.Font = New Font("Arial Narrow", 11.5F, FontStyle.Bold, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' Primary buttons use the palette's button colours, a bold font and a one-pixel border in the
    ''' button border colour.
    ''' </summary>
    Public Sub ApplyPrimaryButtonStyle(ByVal TargetButton As Button, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetButton Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetButton) Then Exit Sub

        TargetButton.UseMnemonic = False

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        ' A flat style together with UseVisualStyleBackColor off lets BackColor and the border
        ' colour show instead of the system button look.
        TargetButton.FlatStyle = FlatStyle.Flat
        TargetButton.FlatAppearance.BorderSize = 1
        TargetButton.FlatAppearance.BorderColor = ThemePalette.ButtonBorderColour
        TargetButton.BackColor = ThemePalette.ButtonBackColour
        TargetButton.ForeColor = ThemePalette.ButtonTextColour
        TargetButton.Font = New Font("Arial Narrow", 12, FontStyle.Bold, GraphicsUnit.Point)
        TargetButton.UseVisualStyleBackColor = False

    End Sub

    ''' <summary>
    ''' Default style for buttons with neither a Danger nor a Primary tag. The border uses the panel
    ''' border colour and the font is regular weight.
    ''' </summary>
    Public Sub ApplySecondaryButtonStyle(ByVal TargetButton As Button, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetButton Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetButton) Then Exit Sub

        TargetButton.UseMnemonic = False

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetButton.FlatStyle = FlatStyle.Flat
        TargetButton.FlatAppearance.BorderSize = 1
        TargetButton.FlatAppearance.BorderColor = ThemePalette.PanelBorderColour
        TargetButton.BackColor = ThemePalette.SecondaryButtonBackColour
        TargetButton.ForeColor = ThemePalette.SecondaryButtonTextColour
        TargetButton.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)
        TargetButton.UseVisualStyleBackColor = False

    End Sub

    ''' <summary>
    ''' Danger buttons are filled and bordered with the palette's error colour and always use white
    ''' text, whatever the palette's text colours are.
    ''' </summary>
    Public Sub ApplyDangerButtonStyle(ByVal TargetButton As Button, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetButton Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetButton) Then Exit Sub

        TargetButton.UseMnemonic = False

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetButton.FlatStyle = FlatStyle.Flat
        TargetButton.FlatAppearance.BorderSize = 1
        TargetButton.FlatAppearance.BorderColor = ThemePalette.ErrorColour
        TargetButton.BackColor = ThemePalette.ErrorColour
        TargetButton.ForeColor = Color.White
        TargetButton.Font = New Font("Arial Narrow", 12, FontStyle.Bold, GraphicsUnit.Point)
        TargetButton.UseVisualStyleBackColor = False

    End Sub

    ''' <summary>
    ''' Text boxes share the grid background colour, so inputs and grids look alike on one surface.
    ''' </summary>
    Public Sub ApplyTextBoxStyle(ByVal TargetTextBox As TextBox, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetTextBox Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetTextBox) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetTextBox.BackColor = ThemePalette.GridBackColour
        TargetTextBox.ForeColor = ThemePalette.BodyTextColour
        TargetTextBox.BorderStyle = BorderStyle.FixedSingle
        TargetTextBox.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' This shows a read-only status box in the normal text colours. It sets colours only, so it
    ''' also undoes ApplyWarningBox.
    ''' </summary>
    Public Sub ApplyStatusBox(ByVal TargetTextBox As TextBox, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetTextBox Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetTextBox) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        ' A read-only TextBox shows its ForeColor only once BackColor has been set.
        TargetTextBox.BackColor = ThemePalette.GridBackColour
        TargetTextBox.ForeColor = ThemePalette.BodyTextColour

    End Sub

    ''' <summary>
    ''' This shows a status box in the warning colour. It sets colours only.
    ''' </summary>
    Public Sub ApplyWarningBox(ByVal TargetTextBox As TextBox, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetTextBox Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetTextBox) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        ' The background matches ApplyStatusBox, so switching between the two changes only the
        ' text colour.
        TargetTextBox.BackColor = ThemePalette.GridBackColour
        TargetTextBox.ForeColor = ThemePalette.WarningColour

    End Sub

    ''' <summary>
    ''' Combo boxes match text boxes in colours and font and are drawn flat.
    ''' </summary>
    Public Sub ApplyComboBoxStyle(ByVal TargetComboBox As ComboBox, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetComboBox Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetComboBox) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetComboBox.BackColor = ThemePalette.GridBackColour
        TargetComboBox.ForeColor = ThemePalette.BodyTextColour
        TargetComboBox.FlatStyle = FlatStyle.Flat
        TargetComboBox.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' List boxes get the same input colours and font as text boxes, with no border change.
    ''' </summary>
    Public Sub ApplyListBoxStyle(ByVal TargetListBox As ListBox, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetListBox Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetListBox) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetListBox.BackColor = ThemePalette.GridBackColour
        TargetListBox.ForeColor = ThemePalette.BodyTextColour
        TargetListBox.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' Check boxes take the body text colour and font. BackColor becomes Transparent so the
    ''' container shows through, except on a ColourPreview-tagged check box, which keeps its own.
    ''' </summary>
    Public Sub ApplyCheckBoxStyle(ByVal TargetCheckBox As CheckBox, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetCheckBox Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetCheckBox) Then Exit Sub

        TargetCheckBox.UseMnemonic = False

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetCheckBox.ForeColor = ThemePalette.BodyTextColour
        If HasThemeTag(TargetCheckBox, ThemeTagColourPreview) = False Then
            TargetCheckBox.BackColor = Color.Transparent
        End If
        TargetCheckBox.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    Public Sub ApplyNumericUpDownStyle(ByVal TargetNumericUpDown As NumericUpDown, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetNumericUpDown Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetNumericUpDown) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetNumericUpDown.BackColor = ThemePalette.GridBackColour
        TargetNumericUpDown.ForeColor = ThemePalette.BodyTextColour
        TargetNumericUpDown.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' Restyles a grid's colours, fonts, border and row headers. Cell sizes can change with the new
    ''' fonts; ApplyGridVisualStyleOnly wraps this call when the layout must stay as it was.
    ''' </summary>
    Public Sub ApplyGridStyle(ByVal TargetGrid As DataGridView, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetGrid Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetGrid) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        ' With this left on, the grid draws headers in the system visual style and ignores the
        ' header colours set below.
        TargetGrid.EnableHeadersVisualStyles = False
        TargetGrid.BackgroundColor = ThemePalette.GridBackColour
        TargetGrid.BorderStyle = BorderStyle.FixedSingle
        TargetGrid.GridColor = ThemePalette.GridLineColour
        ' Row headers are hidden on every grid this method styles.
        TargetGrid.RowHeadersVisible = False

        TargetGrid.ColumnHeadersDefaultCellStyle.BackColor = ThemePalette.GridHeaderBackColour
        TargetGrid.ColumnHeadersDefaultCellStyle.ForeColor = ThemePalette.GridHeaderTextColour
        ' The selection colours equal the normal header colours, so a header does not change
        ' colour when its column is selected.
        TargetGrid.ColumnHeadersDefaultCellStyle.SelectionBackColor = ThemePalette.GridHeaderBackColour
        TargetGrid.ColumnHeadersDefaultCellStyle.SelectionForeColor = ThemePalette.GridHeaderTextColour
        TargetGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Bold, GraphicsUnit.Point)

        TargetGrid.DefaultCellStyle.BackColor = ThemePalette.GridBackColour
        TargetGrid.DefaultCellStyle.ForeColor = ThemePalette.BodyTextColour
        TargetGrid.DefaultCellStyle.SelectionBackColor = ThemePalette.GridSelectionBackColour
        TargetGrid.DefaultCellStyle.SelectionForeColor = ThemePalette.GridSelectionTextColour
        TargetGrid.DefaultCellStyle.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)
        ' Called after the cell font is set, because it measures that font.
        FitGridRowsToCellFont(TargetGrid)

        ' No font is set for alternating rows, so they use DefaultCellStyle's font.
        TargetGrid.AlternatingRowsDefaultCellStyle.BackColor = ThemePalette.GridAlternateBackColour
        TargetGrid.AlternatingRowsDefaultCellStyle.ForeColor = ThemePalette.BodyTextColour
        TargetGrid.AlternatingRowsDefaultCellStyle.SelectionBackColor = ThemePalette.GridSelectionBackColour
        TargetGrid.AlternatingRowsDefaultCellStyle.SelectionForeColor = ThemePalette.GridSelectionTextColour

    End Sub

    ''' <summary>
    ''' Mono draws a cell's text only where one whole line of it fits in the row less 4 pixels, so a
    ''' lower row shows none. Under Mono the rows the grid adds are kept that high for its cell font;
    ''' elsewhere nothing changes.
    ''' </summary>
    Public Sub FitGridRowsToCellFont(ByVal TargetGrid As DataGridView)

        ' Type.GetType returns Nothing for this name when the program is not running on Mono, so
        ' other runtimes return here.
        If Type.GetType("Mono.Runtime") Is Nothing Then Exit Sub

        ' "Ag" covers a tall capital and a descender. If it measures 19 pixels high, new rows
        ' become at least 23 pixels high, which adds back the 4 pixels Mono subtracts.
        TargetGrid.RowTemplate.MinimumHeight = TextRenderer.MeasureText("Ag", TargetGrid.DefaultCellStyle.Font).Height + 4

    End Sub

    ''' <summary>
    ''' Depth-first walk that styles each control before its children, visiting children in Controls
    ''' order. A NoTheme control stops the walk for its whole subtree.
    ''' </summary>
    Public Sub ApplyControlTreeStyle(ByVal ParentControl As Control, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If ParentControl Is Nothing Then Exit Sub
        If ShouldSkipTheme(ParentControl) Then Exit Sub

        ApplySingleControlStyle(ParentControl, ThemeArea)

        For Each ChildControl As Control In ParentControl.Controls
            ApplyControlTreeStyle(ChildControl, ThemeArea)
        Next

    End Sub

    ''' <summary>
    ''' Styles one control by its runtime type and leaves its children alone. Types in no branch,
    ''' such as TrackBar or TabControl, get no colours or fonts here.
    ''' </summary>
    Public Sub ApplySingleControlStyle(ByVal TargetControl As Control, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetControl Is Nothing Then Exit Sub
        If ShouldSkipTheme(TargetControl) Then Exit Sub

        ' Mnemonics are turned off for every Label and ButtonBase before the type dispatch. This
        ' includes radio buttons, which have no style branch below, so they still show ampersands
        ' literally.
        If TypeOf TargetControl Is Label Then
            CType(TargetControl, Label).UseMnemonic = False
        ElseIf TypeOf TargetControl Is ButtonBase Then
            CType(TargetControl, ButtonBase).UseMnemonic = False
        End If

        ' Only the first matching branch runs. LinkLabel derives from Label and so takes a label
        ' role style, and TableLayoutPanel and FlowLayoutPanel derive from Panel and take the
        ' panel style.
        If TypeOf TargetControl Is Form Then
            ApplyFormStyle(CType(TargetControl, Form), ThemeArea)
        ElseIf TypeOf TargetControl Is TabPage Then
            ApplyTabPageSurfaceStyle(CType(TargetControl, TabPage), ThemeArea)
        ElseIf TypeOf TargetControl Is GroupBox Then
            ApplyGroupBoxStyle(CType(TargetControl, GroupBox), ThemeArea)
        ElseIf TypeOf TargetControl Is DataGridView Then
            ApplyGridStyle(CType(TargetControl, DataGridView), ThemeArea)
        ElseIf TypeOf TargetControl Is Button Then
            ApplyButtonStyleByRole(CType(TargetControl, Button), ThemeArea)
        ElseIf TypeOf TargetControl Is TextBox Then
            ApplyTextBoxStyle(CType(TargetControl, TextBox), ThemeArea)
        ElseIf TypeOf TargetControl Is ComboBox Then
            ApplyComboBoxStyle(CType(TargetControl, ComboBox), ThemeArea)
        ElseIf TypeOf TargetControl Is ListBox Then
            ApplyListBoxStyle(CType(TargetControl, ListBox), ThemeArea)
        ElseIf TypeOf TargetControl Is CheckBox Then
            ApplyCheckBoxStyle(CType(TargetControl, CheckBox), ThemeArea)
        ElseIf TypeOf TargetControl Is NumericUpDown Then
            ApplyNumericUpDownStyle(CType(TargetControl, NumericUpDown), ThemeArea)
        ElseIf TypeOf TargetControl Is Label Then
            ApplyLabelStyleByRole(CType(TargetControl, Label), ThemeArea)
        ElseIf TypeOf TargetControl Is Panel OrElse TypeOf TargetControl Is TableLayoutPanel OrElse TypeOf TargetControl Is FlowLayoutPanel Then
            ApplyPanelStyle(TargetControl, ThemeArea)
        End If

    End Sub

    ''' <summary>
    ''' Chooses a button style from the button's role tags. Danger wins over Primary, so Tag
    ''' "Primary|Danger" gives the danger style. NoTheme is not checked here, but each style method
    ''' called here checks it.
    ''' </summary>
    Public Sub ApplyButtonStyleByRole(ByVal TargetButton As Button, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetButton Is Nothing Then Exit Sub

        If HasThemeTag(TargetButton, ThemeTagDanger) Then
            ApplyDangerButtonStyle(TargetButton, ThemeArea)
            Exit Sub
        End If

        If HasThemeTag(TargetButton, ThemeTagPrimary) Then
            ApplyPrimaryButtonStyle(TargetButton, ThemeArea)
            Exit Sub
        End If

        ApplySecondaryButtonStyle(TargetButton, ThemeArea)

    End Sub

    ''' <summary>
    ''' Role order is Heading, Muted, Status, then body, so Tag "Muted,Heading" gives the heading
    ''' style.
    ''' </summary>
    Public Sub ApplyLabelStyleByRole(ByVal TargetLabel As Label, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetLabel Is Nothing Then Exit Sub

        If HasThemeTag(TargetLabel, ThemeTagHeading) Then
            ApplyHeadingLabelStyle(TargetLabel, ThemeArea)
            Exit Sub
        End If

        If HasThemeTag(TargetLabel, ThemeTagMuted) Then
            ApplyMutedLabelStyle(TargetLabel, ThemeArea)
            Exit Sub
        End If

        If HasThemeTag(TargetLabel, ThemeTagStatus) Then
            ApplyStatusLabelStyle(TargetLabel, ThemeArea)
            Exit Sub
        End If

        ApplyBodyLabelStyle(TargetLabel, ThemeArea)

    End Sub

    ''' <summary>
    ''' Nothing counts as skipped, so callers can pass a missing control without a separate test.
    ''' </summary>
    Public Function ShouldSkipTheme(ByVal TargetControl As Control) As Boolean

        If TargetControl Is Nothing Then Return True

        Return HasThemeTag(TargetControl, ThemeTagNoTheme)

    End Function

    ''' <summary>
    ''' True when WantedTag equals one of the words in the control's Tag text, ignoring case and
    ''' surrounding spaces. Tag "Primary; NoTheme" splits into "Primary" and " NoTheme", and the
    ''' trimmed second part matches "notheme". Matching is by whole word, so "Head" does not match
    ''' "Heading".
    ''' </summary>
    Public Function HasThemeTag(ByVal TargetControl As Control, ByVal WantedTag As String) As Boolean

        If TargetControl Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(WantedTag) Then Return False

        ' Convert.ToString turns a Nothing Tag into an empty string and any other Tag object into
        ' its ToString text, which is then searched the same way.
        Dim ControlTagText As String = Convert.ToString(TargetControl.Tag)
        If String.IsNullOrWhiteSpace(ControlTagText) Then Return False

        ' Empty entries from doubled separators such as ";;" are dropped. Parts made only of
        ' spaces remain but never match after trimming, because WantedTag is not blank.
        Dim TagParts() As String = ControlTagText.Split(New Char() {","c, ";"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)

        For Each TagPart As String In TagParts
            If String.Equals(TagPart.Trim(), WantedTag, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Appends a tag word to the control's Tag text with a semicolon, and leaves the Tag unchanged
    ''' if the word is already present in any case. For example, Tag "Primary" plus "Muted" becomes
    ''' "Primary;Muted". A non-string Tag object is replaced by its text form once a word is added.
    ''' </summary>
    Public Sub AddThemeTag(ByVal TargetControl As Control, ByVal TagToAdd As String)

        If TargetControl Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(TagToAdd) Then Exit Sub
        If HasThemeTag(TargetControl, TagToAdd) Then Exit Sub

        Dim ExistingTag As String = Convert.ToString(TargetControl.Tag)

        If String.IsNullOrWhiteSpace(ExistingTag) Then
            TargetControl.Tag = TagToAdd.Trim()
        Else
            TargetControl.Tag = ExistingTag.Trim() & ";" & TagToAdd.Trim()
        End If

    End Sub

    ''' <summary>
    ''' Works like ApplyControlTreeStyle for screens that hold live or preview content.
    ''' ShouldSkipSafePresenterTheme stops the walk at grids, split containers, tab controls, track
    ''' bars, picture boxes, media player wrappers and controls with certain name fragments, and
    ''' everything inside them is left untouched as well.
    ''' </summary>
    Public Sub ApplySafePresenterControlTreeStyle(ByVal RootControl As Control, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If RootControl Is Nothing Then Exit Sub
        If ShouldSkipSafePresenterTheme(RootControl) Then Exit Sub

        ApplySafePresenterSingleControlStyle(RootControl, ThemeArea)

        For Each ChildControl As Control In RootControl.Controls
            ApplySafePresenterControlTreeStyle(ChildControl, ThemeArea)
        Next

    End Sub

    ''' <summary>
    ''' Dispatches by type and returns after the first match. There is no Form branch, so a form
    ''' passed as the root keeps its own colours while its children are styled. Radio buttons get a
    ''' style here, unlike in ApplySingleControlStyle.
    ''' </summary>
    Private Sub ApplySafePresenterSingleControlStyle(ByVal TargetControl As Control, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetControl Is Nothing Then Exit Sub
        If ShouldSkipSafePresenterTheme(TargetControl) Then Exit Sub

        ' A TabPage is reached only when it is itself the root, because a TabControl is skipped
        ' together with all its pages. It gets the same window colours as
        ' ApplyTabPageSurfaceStyle.
        If TypeOf TargetControl Is TabPage Then
            Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

            TargetControl.BackColor = ThemePalette.WindowBackColour
            TargetControl.ForeColor = ThemePalette.BodyTextColour
            Exit Sub
        End If

        If TypeOf TargetControl Is GroupBox Then
            ApplyGroupBoxStyle(CType(TargetControl, GroupBox), ThemeArea)
            Exit Sub
        End If

        If TypeOf TargetControl Is Button Then
            ApplyButtonStyleByRole(CType(TargetControl, Button), ThemeArea)
            Exit Sub
        End If

        If TypeOf TargetControl Is TextBox Then
            ApplyTextBoxStyle(CType(TargetControl, TextBox), ThemeArea)
            Exit Sub
        End If

        If TypeOf TargetControl Is ComboBox Then
            ApplyComboBoxStyle(CType(TargetControl, ComboBox), ThemeArea)
            Exit Sub
        End If

        If TypeOf TargetControl Is ListBox Then
            ApplyListBoxStyle(CType(TargetControl, ListBox), ThemeArea)
            Exit Sub
        End If

        If TypeOf TargetControl Is CheckBox Then
            ApplyCheckBoxStyle(CType(TargetControl, CheckBox), ThemeArea)
            Exit Sub
        End If

        ' RadioButton and CheckBox are separate types, so the order of these two tests does not
        ' change the result.
        If TypeOf TargetControl Is RadioButton Then
            ApplyRadioButtonSafePresenterStyle(CType(TargetControl, RadioButton), ThemeArea)
            Exit Sub
        End If

        If TypeOf TargetControl Is NumericUpDown Then
            ApplyNumericUpDownStyle(CType(TargetControl, NumericUpDown), ThemeArea)
            Exit Sub
        End If

        If TypeOf TargetControl Is Label Then
            ApplyLabelStyleByRole(CType(TargetControl, Label), ThemeArea)
            Exit Sub
        End If

        If TypeOf TargetControl Is Panel OrElse TypeOf TargetControl Is TableLayoutPanel OrElse TypeOf TargetControl Is FlowLayoutPanel Then
            ApplyPanelStyle(TargetControl, ThemeArea)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Radio buttons get the panel background instead of Transparent, with the body text colour and
    ''' the common 12-point font. Mnemonic handling is left as it is.
    ''' </summary>
    Private Sub ApplyRadioButtonSafePresenterStyle(ByVal TargetRadioButton As RadioButton, Optional ByVal ThemeArea As KaraPlayerThemeArea = KaraPlayerThemeArea.Management)

        If TargetRadioButton Is Nothing Then Exit Sub
        If ShouldSkipSafePresenterTheme(TargetRadioButton) Then Exit Sub

        Dim ThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(ThemeArea)

        TargetRadioButton.ForeColor = ThemePalette.BodyTextColour
        TargetRadioButton.BackColor = ThemePalette.PanelBackColour
        TargetRadioButton.Font = New Font("Arial Narrow", 12, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    ''' <summary>
    ''' True for Nothing, NoTheme-tagged controls, several control types, and any control whose type
    ''' name or Name contains one of the listed fragments. The name tests are substring tests that
    ''' ignore case, so a label named lblPlayerCount is skipped because it contains "Player".
    ''' </summary>
    Private Function ShouldSkipSafePresenterTheme(ByVal TargetControl As Control) As Boolean

        If TargetControl Is Nothing Then Return True

        If ShouldSkipTheme(TargetControl) Then Return True

        If TypeOf TargetControl Is DataGridView Then Return True
        If TypeOf TargetControl Is SplitContainer Then Return True
        If TypeOf TargetControl Is TabControl Then Return True
        If TypeOf TargetControl Is TrackBar Then Return True
        If TypeOf TargetControl Is PictureBox Then Return True

        ' A test on the type's full name needs no reference to the wrapper's assembly.
        Dim ControlTypeName As String = TargetControl.GetType().FullName
        If ControlTypeName IsNot Nothing Then
            If ControlTypeName.IndexOf("AxWMPLib", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        End If

        ' A control whose Name is Nothing is treated as having an empty name.
        Dim ControlNameText As String = If(TargetControl.Name, "")
        If ControlNameText.IndexOf("Preview", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("Player", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("AudienceDisplay", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("MiniPlayer", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("Video", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("Qr", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("QR", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True

        ' Both spellings of the colour preview fragment are matched here by Name; the
        ' ColourPreview tag is checked separately by the style methods.
        If ControlNameText.IndexOf(ThemeTagColourPreview, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("ColorPreview", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("IdleBackground", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If ControlNameText.IndexOf("MessagePreview", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True

        Return False

    End Function

End Module

' Resizes the audience tab's controls and two data grids to fit the room they currently have. For
' the audience tab, each control's margin, padding, size, size limits, dock, auto-size flag, font
' and any absolute table-layout row and column sizes are recorded once into two dictionaries keyed
' by control. Every later pass recomputes those values from the recorded originals through shared
' scale helpers, so repeated resizes don't compound. A size change posts a pass with BeginInvoke.
' The pass records baselines when the control dictionary is empty, suspends layout, walks the
' control tree, and uses a flag to keep passes from overlapping. The two grid methods work
' independently: each fits a fixed list of columns into the grid's client width by shrinking
' preferred widths proportionally, then lowering per-column minimums in 5% steps, and the
' repertoire grid also trims single pixels in a fixed priority order.
Partial Public Class frmPresenter
    Inherits Form

    ''' <summary>
    ''' Walks the subtree depth first and records each control's layout values, so later scaling
    ''' passes always start from these originals rather than from values an earlier pass already
    ''' scaled.
    ''' </summary>
    Private Sub CaptureAudienceScreenControlScalingBaselineRecursive(ByVal TargetControl As Control)

        If TargetControl Is Nothing OrElse TargetControl.IsDisposed Then
            Return
        End If

        ' A control already in the dictionary keeps its first baseline; calling this again after a
        ' pass does not overwrite it with scaled values. Its children are still visited, so
        ' controls added beneath it get recorded.
        If Not AudienceScreenControlScalingBaselines.ContainsKey(TargetControl) Then

            Dim ControlBaseline As New AudienceScreenControlScalingBaseline With {
                .MarginValue = TargetControl.Margin,
                .PaddingValue = TargetControl.Padding,
                .ControlWidth = TargetControl.Width,
                .ControlHeight = TargetControl.Height,
                .MinimumSizeValue = TargetControl.MinimumSize,
                .MaximumSizeValue = TargetControl.MaximumSize,
                .DockStyleValue = TargetControl.Dock,
                .AutoSizeValue = TargetControl.AutoSize,
                .HasFont = (TargetControl.Font IsNot Nothing)
            }
            ' The family name, size and style are stored only when a font exists. The apply pass
            ' rebuilds the font from these three values, and only when HasFont is set.
            If ControlBaseline.HasFont Then
                ControlBaseline.FontFamilyName = TargetControl.Font.FontFamily.Name
                ControlBaseline.FontSizeValue = TargetControl.Font.Size
                ControlBaseline.FontStyleValue = TargetControl.Font.Style
            End If

            AudienceScreenControlScalingBaselines.Add(TargetControl, ControlBaseline)

        End If

        ' Size types and values go into parallel lists in style order, so index i in each list
        ' describes the same row or column. The apply pass relies on that alignment.
        Dim TargetLayout As TableLayoutPanel = TryCast(TargetControl, TableLayoutPanel)
        If TargetLayout IsNot Nothing AndAlso Not AudienceScreenTableLayoutScalingBaselines.ContainsKey(TargetLayout) Then

            Dim LayoutBaseline As New AudienceScreenTableLayoutScalingBaseline()
            For Each RowStyle As RowStyle In TargetLayout.RowStyles
                LayoutBaseline.RowSizeTypes.Add(RowStyle.SizeType)
                LayoutBaseline.RowValues.Add(RowStyle.Height)
            Next

            For Each ColumnStyle As ColumnStyle In TargetLayout.ColumnStyles
                LayoutBaseline.ColumnSizeTypes.Add(ColumnStyle.SizeType)
                LayoutBaseline.ColumnValues.Add(ColumnStyle.Width)
            Next

            AudienceScreenTableLayoutScalingBaselines.Add(TargetLayout, LayoutBaseline)

        End If

        ' The recursion reaches every descendant, so one call on the tab records the whole tree.
        For Each ChildControl As Control In TargetControl.Controls
            CaptureAudienceScreenControlScalingBaselineRecursive(ChildControl)
        Next

    End Sub

    Private Sub CaptureAudienceScreenTabScalingBaselines()
        ' The tab itself is the root, so its own margin, padding and font get baselines too.
        CaptureAudienceScreenControlScalingBaselineRecursive(tabAudience)
    End Sub

    ''' <summary>
    ''' Called when the tab's controls are rebuilt, so the next pass captures the new controls.
    ''' </summary>
    Private Sub ClearAudienceScreenTabScalingBaselines()
        ' Emptying the control dictionary is what triggers a fresh capture, because
        ' ApplyAudienceScreenTabScaling records baselines only when that Count is 0.
        AudienceScreenControlScalingBaselines.Clear()
        AudienceScreenTableLayoutScalingBaselines.Clear()
    End Sub

    Private Function ScaleAudienceScreenTabWidth(OriginalWidth As Integer, MinimumWidth As Integer) As Integer
        ' The result is never below MinimumWidth. Callers pass 1, so a positive baseline can never
        ' scale down to zero or a negative width.
        Return Math.Max(MinimumWidth, ScaleControlWidth(tabAudience, AudienceScreenTabScaleBaselineAvailableWidth, OriginalWidth))
    End Function

    Private Function ScaleAudienceScreenTabHeight(OriginalHeight As Integer, MinimumHeight As Integer) As Integer
        Return Math.Max(MinimumHeight, ScaleControlHeight(tabAudience, AudienceScreenTabScaleBaselineAvailableHeight, OriginalHeight))
    End Function

    Private Function ScaleAudienceScreenTabSpacing(OriginalSpacing As Integer) As Integer
        ' A single spacing value is scaled against both the available width and the available
        ' height. The Padding overload below applies it to each of the four sides separately.
        Return ScaleControlPadding(tabAudience, AudienceScreenTabScaleBaselineAvailableWidth, AudienceScreenTabScaleBaselineAvailableHeight, OriginalSpacing)
    End Function

    Private Function ScaleAudienceScreenTabPadding(OriginalPadding As Padding) As Padding
        Return New Padding(ScaleAudienceScreenTabSpacing(OriginalPadding.Left), ScaleAudienceScreenTabSpacing(OriginalPadding.Top),
                           ScaleAudienceScreenTabSpacing(OriginalPadding.Right), ScaleAudienceScreenTabSpacing(OriginalPadding.Bottom))
    End Function

    Private Function ScaleAudienceScreenTabFontSize(OriginalFontSize As Single) As Single
        Return ScaleControlFontSize(tabAudience, AudienceScreenTabScaleBaselineAvailableHeight, OriginalFontSize, AudienceScreenTabMinimumFontSize)
    End Function

    ''' <summary>
    ''' Entry point for one scaling pass over the whole tab. It returns without work when a pass is
    ''' already running or the tab is gone.
    ''' </summary>
    Private Sub ApplyAudienceScreenTabScaling()

        If AudienceScreenTabScalingInProgress OrElse tabAudience Is Nothing OrElse tabAudience.IsDisposed Then
            Return
        End If

        ' A zero-sized client area gives no usable scale, so the pass is skipped and the controls
        ' keep their current values until a real size arrives.
        If tabAudience.ClientSize.Width <= 0 OrElse tabAudience.ClientSize.Height <= 0 Then
            Return
        End If

        ' Baselines are taken lazily on the first pass, or on the first pass after
        ' ClearAudienceScreenTabScalingBaselines.
        If AudienceScreenControlScalingBaselines.Count = 0 Then
            CaptureAudienceScreenTabScalingBaselines()
        End If

        ' The flag stays set for the whole walk, so a SizeChanged raised by these changes is
        ' ignored instead of queuing another pass. Finally clears it even when the walk throws.
        AudienceScreenTabScalingInProgress = True
        Try
            tabAudience.SuspendLayout()
            ApplyAudienceScreenControlScalingRecursive(tabAudience)
            tabAudience.ResumeLayout(True)
        Finally
            AudienceScreenTabScalingInProgress = False
        End Try

    End Sub

    ''' <summary>
    ''' Order per control is table-layout styles, then margin and padding, then font, then size,
    ''' then size limits, and last the text-fit height for buttons. Children are handled after their
    ''' parent.
    ''' </summary>
    Private Sub ApplyAudienceScreenControlScalingRecursive(ByVal TargetControl As Control)

        ' A control with no baseline is skipped together with its whole subtree. Controls created
        ' after capture stay unscaled until the baselines are cleared and recaptured.
        If TargetControl Is Nothing OrElse TargetControl.IsDisposed OrElse Not AudienceScreenControlScalingBaselines.ContainsKey(TargetControl) Then
            Return
        End If

        Dim ControlBaseline As AudienceScreenControlScalingBaseline = AudienceScreenControlScalingBaselines(TargetControl)

        Dim TargetLayout As TableLayoutPanel = TryCast(TargetControl, TableLayoutPanel)

        If TargetLayout IsNot Nothing Then
            ApplyAudienceScreenTableLayoutScaling(TargetLayout)
        End If

        TargetControl.Margin = ScaleAudienceScreenTabPadding(ControlBaseline.MarginValue)
        TargetControl.Padding = ScaleAudienceScreenTabPadding(ControlBaseline.PaddingValue)

        Dim TargetButton As Button = TryCast(TargetControl, Button)
        ' GroupBox and TabPage keep their current font. Their children still get fonts rebuilt
        ' from their own baselines.
        If ControlBaseline.HasFont AndAlso TypeOf TargetControl IsNot GroupBox AndAlso TypeOf TargetControl IsNot TabPage Then
            Dim FontSize As Single = ScaleAudienceScreenTabFontSize(ControlBaseline.FontSizeValue)
            If TargetButton IsNot Nothing Then
                ' Buttons lose up to one extra point on small tabs. With a 1434x800 client, the
                ' width scale is 0.75 and the height scale is 0.849, so ButtonScale is 0.75. The
                ' text scale is then (0.95-0.75)/0.30 = 0.667, and a 12 pt font drops to about
                ' 11.33 pt. At 0.65 or below, the full point is removed. Nothing is removed at
                ' 0.95 or above, and the result never goes under 7 pt.
                Dim ButtonWidthScale As Double = Math.Min(1.0R, tabAudience.ClientSize.Width / 1912.0R)
                Dim ButtonHeightScale As Double = Math.Min(1.0R, tabAudience.ClientSize.Height / 942.0R)
                Dim ButtonScale As Double = Math.Min(ButtonWidthScale, ButtonHeightScale)

                If ButtonScale < 0.95R Then
                    Dim ButtonTextScale As Double = (0.95R - ButtonScale) / (0.95R - 0.65R)
                    ButtonTextScale = Math.Max(0.0R, Math.Min(1.0R, ButtonTextScale))

                    Dim ButtonFontReduction As Single = CSng(1 * ButtonTextScale)
                    FontSize = Math.Max(7.0F, FontSize - ButtonFontReduction)
                End If
            End If

            ' The old font is read before the new one is assigned and is handed to
            ' DisposeReplacedFont only after the control already holds the replacement.
            Dim ReplacedFont As Font = TargetControl.Font
            TargetControl.Font = New Font(ControlBaseline.FontFamilyName, FontSize, ControlBaseline.FontStyleValue, GraphicsUnit.Point)
            DisposeReplacedFont(ReplacedFont, TargetControl)
        End If


        ' Buttons start again from their baseline MinimumSize, so a height raised on an earlier
        ' pass does not carry over.
        If TargetButton IsNot Nothing Then
            TargetButton.MinimumSize = ControlBaseline.MinimumSizeValue
        End If

        ' Only undocked, non-auto-size controls get explicit sizes. Docked and auto-size controls
        ' are left to their container's layout. A zero baseline dimension is left untouched.
        If ControlBaseline.DockStyleValue = DockStyle.None AndAlso Not ControlBaseline.AutoSizeValue Then

            If ControlBaseline.ControlWidth > 0 Then
                TargetControl.Width = ScaleAudienceScreenTabWidth(ControlBaseline.ControlWidth, 1)
            End If

            If ControlBaseline.ControlHeight > 0 Then
                TargetControl.Height = ScaleAudienceScreenTabHeight(ControlBaseline.ControlHeight, 1)
            End If

        End If

        ' In WinForms a 0 component in MinimumSize or MaximumSize means no limit. Zero parts
        ' therefore stay 0 instead of going through the scaler, which would raise them to 1.
        If ControlBaseline.MinimumSizeValue.Width > 0 OrElse ControlBaseline.MinimumSizeValue.Height > 0 Then

            TargetControl.MinimumSize = New Size(If(ControlBaseline.MinimumSizeValue.Width > 0, ScaleAudienceScreenTabWidth(ControlBaseline.MinimumSizeValue.Width, 1), 0),
                                                 If(ControlBaseline.MinimumSizeValue.Height > 0, ScaleAudienceScreenTabHeight(ControlBaseline.MinimumSizeValue.Height, 1), 0))

        End If

        If ControlBaseline.MaximumSizeValue.Width > 0 OrElse ControlBaseline.MaximumSizeValue.Height > 0 Then

            TargetControl.MaximumSize = New Size(If(ControlBaseline.MaximumSizeValue.Width > 0, ScaleAudienceScreenTabWidth(ControlBaseline.MaximumSizeValue.Width, 1), 0),
                                                 If(ControlBaseline.MaximumSizeValue.Height > 0, ScaleAudienceScreenTabHeight(ControlBaseline.MaximumSizeValue.Height, 1), 0))

        End If

        ' This runs after the font and MinimumSize are set, so the text is measured with the new
        ' font and the text-fit height is added on top of the freshly reset baseline.
        If TargetButton IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(TargetButton.Text) Then
            Dim TextSize As Size = TextRenderer.MeasureText(TargetButton.Text, TargetButton.Font)
            ' For example, text measuring 20 px tall plus the scaled 12 px of spacing gives the
            ' minimum height. Height itself only grows, and only for undocked buttons, while
            ' MinimumSize.Height is raised for docked and undocked buttons alike.
            Dim ButtonMinimumHeight As Integer = TextSize.Height + ScaleAudienceScreenTabSpacing(12)

            If TargetButton.Dock = DockStyle.None Then
                TargetButton.Height = Math.Max(TargetButton.Height, ButtonMinimumHeight)
            End If

            If TargetButton.MinimumSize.Height < ButtonMinimumHeight Then
                TargetButton.MinimumSize = New Size(TargetButton.MinimumSize.Width, ButtonMinimumHeight)
            End If

        End If

        For Each ChildControl As Control In TargetControl.Controls
            ApplyAudienceScreenControlScalingRecursive(ChildControl)
        Next

    End Sub

    ''' <summary>
    ''' The singers grid is scaled independently of the audience baselines. Heights and fonts come
    ''' from fixed constants on every call, and the four named columns are sized to fit the client
    ''' width without horizontal scrolling.
    ''' </summary>
    Private Sub ApplySingerManagementSingersGridScaling()

        If grdSingerManagementSingers Is Nothing OrElse grdSingerManagementSingers.IsDisposed OrElse grdSingerManagementSingers.Parent Is Nothing OrElse grdSingerManagementSingers.Parent.IsDisposed Then
            Return
        End If

        If grdSingerManagementSingers.ClientSize.Width <= 0 OrElse grdSingerManagementSingers.Parent.ClientSize.Width <= 0 Then
            Return
        End If

        ' The singer-management tab is the scale reference. When it is missing, disposed or has no
        ' height, the form itself is used instead.
        Dim ScaleControl As Control
        ScaleControl = tabSingerManagement
        If ScaleControl Is Nothing OrElse ScaleControl.IsDisposed OrElse ScaleControl.ClientSize.Height <= 0 Then
            ScaleControl = Me
        End If

        ' Header and row heights have floors of 30 and 24 px, whatever the scale helper returns.
        grdSingerManagementSingers.ColumnHeadersHeight = Math.Max(30, ScaleControlHeight(ScaleControl, 942, 42))
        grdSingerManagementSingers.RowTemplate.Height = Math.Max(24, ScaleControlHeight(ScaleControl, 942, 32))
        Dim ReplacedGridFont As Font = grdSingerManagementSingers.Font
        Dim ReplacedCellFont As Font = grdSingerManagementSingers.DefaultCellStyle.Font
        Dim ReplacedHeaderFont As Font = grdSingerManagementSingers.ColumnHeadersDefaultCellStyle.Font
        grdSingerManagementSingers.Font = New Font("Arial Narrow", ScaleControlFontSize(ScaleControl, 942, 12.0F, 8.5F), FontStyle.Regular)
        grdSingerManagementSingers.DefaultCellStyle.Font = New Font("Arial Narrow", ScaleControlFontSize(ScaleControl, 942, 12.0F, 8.5F), FontStyle.Regular)
        grdSingerManagementSingers.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", ScaleControlFontSize(ScaleControl, 942, 12.0F, 8.5F), FontStyle.Bold)
        DisposeReplacedFont(ReplacedGridFont, grdSingerManagementSingers)
        DisposeReplacedFont(ReplacedCellFont, grdSingerManagementSingers)
        DisposeReplacedFont(ReplacedHeaderFont, grdSingerManagementSingers)

        ' RowTemplate only shapes rows added later, so rows already in the grid are set to the new
        ' height one by one.
        Dim GridRow As DataGridViewRow
        For Each GridRow In grdSingerManagementSingers.Rows
            GridRow.Height = grdSingerManagementSingers.RowTemplate.Height
        Next

        ' The three arrays are index-aligned by column. Missing columns are skipped later by name,
        ' but their width still counts in the totals.
        Dim ColumnOrder() As String = {"SingerID", "DisplayName", "RepertoireVersionCount", "TotalPerformances"}
        Dim PreferredColumnWidths() As Integer = {68, 335, 84, 78}
        Dim MinimumColumnWidths() As Integer = {48, 190, 52, 50}
        Dim AvailableWidth As Integer = grdSingerManagementSingers.ClientSize.Width
        Dim GridControl As Control

        ' The grid's visible vertical scrollbar is a child control. Its system width is taken off
        ' so the columns fit beside it.
        For Each GridControl In grdSingerManagementSingers.Controls
            Dim VerticalScrollBar As VScrollBar = TryCast(GridControl, VScrollBar)
            If VerticalScrollBar IsNot Nothing AndAlso VerticalScrollBar.Visible Then
                AvailableWidth -= SystemInformation.VerticalScrollBarWidth
                Exit For
            End If
        Next

        ' Two further pixels are reserved, and the width never drops below 1.
        AvailableWidth = Math.Max(1, AvailableWidth - 2)

        Dim TotalPreferredWidth As Integer = 0
        Dim PreferredWidth As Integer
        For Each PreferredWidth In PreferredColumnWidths
            TotalPreferredWidth += PreferredWidth
        Next

        ' Preferred widths total 565. With AvailableWidth 498, the scale is 0.881 and the targets
        ' come to 60, 295, 74 and 69, which sum to 498. The scale is capped at 1, so columns never
        ' grow past their preferred width.
        Dim PreferredScale As Double = 1.0R
        If TotalPreferredWidth > 0 Then
            PreferredScale = Math.Min(1.0R, CDbl(AvailableWidth) / TotalPreferredWidth)
        End If

        Dim TargetWidths(PreferredColumnWidths.Length - 1) As Integer
        Dim Index As Integer
        For Index = 0 To PreferredColumnWidths.Length - 1
            TargetWidths(Index) = Math.Max(1, CInt(PreferredColumnWidths(Index) * PreferredScale))
        Next

        Dim ScaledWidths(PreferredColumnWidths.Length - 1) As Integer
        Dim PreferredScaleFactor As Double = 1.0R
        Dim TotalScaledWidth As Integer = 0

        ' Each column gets the larger of its target and its scaled minimum. With AvailableWidth
        ' 300 and targets 36, 178, 45 and 41, the minimums at factor 1.0 sum to 340. The factor
        ' drops by 0.05 per round and first fits at 0.75, giving 36, 178, 45 and 41. Because the
        ' targets alone sum to about AvailableWidth, rounding can leave the total a few pixels
        ' over once the factor reaches 0.
        Do
            TotalScaledWidth = 0
            For Index = 0 To ScaledWidths.Length - 1
                ScaledWidths(Index) = Math.Max(TargetWidths(Index), CInt(MinimumColumnWidths(Index) * PreferredScaleFactor))
                TotalScaledWidth += ScaledWidths(Index)
            Next

            If TotalScaledWidth <= AvailableWidth Then
                Exit Do
            End If

            PreferredScaleFactor -= 0.05R
        Loop While PreferredScaleFactor > 0

        If TotalScaledWidth > AvailableWidth Then
            PreferredScaleFactor = 0
        End If

        ' The width can't be set below the column's current MinimumWidth, so that is first lowered
        ' to 2, the smallest DataGridViewColumn accepts. The width is then set and the minimum
        ' pinned to it, so the user can't drag the column narrower. AutoSizeMode None keeps the
        ' grid from overriding the width.
        Dim SetColumnWidth As Action(Of String, Integer) =
            Sub(ColumnName, ColumnWidth)
                If grdSingerManagementSingers.Columns.Contains(ColumnName) Then
                    Dim GridColumn As DataGridViewColumn = grdSingerManagementSingers.Columns(ColumnName)
                    Dim TargetWidth As Integer = Math.Max(2, ColumnWidth)
                    GridColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    GridColumn.MinimumWidth = 2
                    GridColumn.Width = TargetWidth
                    GridColumn.MinimumWidth = TargetWidth
                End If
            End Sub

        For Index = 0 To ColumnOrder.Length - 1
            SetColumnWidth(ColumnOrder(Index), ScaledWidths(Index))
        Next

        ' Only the vertical scrollbar is kept, and any horizontal scroll is reset to the left
        ' edge. An exception from setting the offset is ignored.
        grdSingerManagementSingers.ScrollBars = ScrollBars.Vertical
        Try
            grdSingerManagementSingers.HorizontalScrollingOffset = 0
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Only rows and columns recorded as Absolute are rescaled from their baseline values. Percent
    ''' and AutoSize styles are left as they are.
    ''' </summary>
    Private Sub ApplyAudienceScreenTableLayoutScaling(ByVal TargetLayout As TableLayoutPanel)

        If TargetLayout Is Nothing OrElse TargetLayout.IsDisposed OrElse Not AudienceScreenTableLayoutScalingBaselines.ContainsKey(TargetLayout) Then
            Return
        End If

        Dim LayoutBaseline As AudienceScreenTableLayoutScalingBaseline = AudienceScreenTableLayoutScalingBaselines(TargetLayout)

        ' The loop runs to the smaller of the current style count and the recorded count, so
        ' styles added or removed since capture can't index past either list.
        For Index As Integer = 0 To Math.Min(TargetLayout.RowStyles.Count, LayoutBaseline.RowValues.Count) - 1
            If LayoutBaseline.RowSizeTypes(Index) = SizeType.Absolute Then
                TargetLayout.RowStyles(Index).SizeType = SizeType.Absolute
                TargetLayout.RowStyles(Index).Height = ScaleAudienceScreenTabHeight(CInt(LayoutBaseline.RowValues(Index)), 1)
            End If
        Next

        For Index As Integer = 0 To Math.Min(TargetLayout.ColumnStyles.Count, LayoutBaseline.ColumnValues.Count) - 1
            If LayoutBaseline.ColumnSizeTypes(Index) = SizeType.Absolute Then
                TargetLayout.ColumnStyles(Index).SizeType = SizeType.Absolute
                TargetLayout.ColumnStyles(Index).Width = ScaleAudienceScreenTabWidth(CInt(LayoutBaseline.ColumnValues(Index)), 1)
            End If
        Next

    End Sub

    ''' <summary>
    ''' BeginInvoke defers the pass until the current message finishes, so it reads the settled
    ''' size. The handle check is needed because BeginInvoke requires a created handle.
    ''' </summary>
    Private Sub tabAudience_SizeChanged(sender As Object, e As EventArgs)

        If AudienceScreenTabScalingInProgress OrElse tabAudience Is Nothing OrElse tabAudience.IsDisposed OrElse Not tabAudience.IsHandleCreated Then
            Return
        End If

        tabAudience.BeginInvoke(New MethodInvoker(AddressOf ApplyAudienceScreenTabScaling))

    End Sub

    ''' <summary>
    ''' Works like the singers grid, on seven columns with a 30 px row base. It adds a final
    ''' trimming stage that can push columns below their normal minimums down to hard floors.
    ''' </summary>
    Private Sub ApplyRepertoireManagementSongsGridScaling()

        If grdRepertoireManagementSongs Is Nothing OrElse grdRepertoireManagementSongs.IsDisposed OrElse grdRepertoireManagementSongs.Parent Is Nothing OrElse grdRepertoireManagementSongs.Parent.IsDisposed Then
            Return
        End If

        If grdRepertoireManagementSongs.ClientSize.Width <= 0 OrElse grdRepertoireManagementSongs.Parent.ClientSize.Width <= 0 Then
            Return
        End If

        Dim ScaleControl As Control
        ScaleControl = tabRepertoireManagement
        If ScaleControl Is Nothing OrElse ScaleControl.IsDisposed OrElse ScaleControl.ClientSize.Height <= 0 Then
            ScaleControl = Me
        End If

        grdRepertoireManagementSongs.ColumnHeadersHeight = Math.Max(30, ScaleControlHeight(ScaleControl, 942, 42))
        grdRepertoireManagementSongs.RowTemplate.Height = Math.Max(24, ScaleControlHeight(ScaleControl, 942, 30))
        grdRepertoireManagementSongs.Font = New Font("Arial Narrow", ScaleControlFontSize(ScaleControl, 942, 12.0F, 8.5F), FontStyle.Regular)
        grdRepertoireManagementSongs.DefaultCellStyle.Font = New Font("Arial Narrow", ScaleControlFontSize(ScaleControl, 942, 12.0F, 8.5F), FontStyle.Regular)
        grdRepertoireManagementSongs.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", ScaleControlFontSize(ScaleControl, 942, 12.0F, 8.5F), FontStyle.Bold)

        Dim GridRow As DataGridViewRow
        For Each GridRow In grdRepertoireManagementSongs.Rows
            GridRow.Height = grdRepertoireManagementSongs.RowTemplate.Height
        Next

        ' ShrinkOrderLowestPriorityFirst holds column indexes: Title first, then Artist, Audio,
        ' LastSungForPresenter, DiscCode, MediaTypeForPresenter and TimesSung last.
        ' HardMinimumColumnWidths are the floors for that trimming. Preferred widths total 1130.
        Dim ColumnOrder() As String = {"DiscCode", "MediaTypeForPresenter", "Title", "Artist", "TimesSung", "LastSungForPresenter", "Audio"}
        Dim PreferredColumnWidths() As Integer = {130, 80, 300, 220, 70, 150, 180}
        Dim MinimumColumnWidths() As Integer = {95, 60, 180, 145, 52, 105, 110}
        Dim ShrinkOrderLowestPriorityFirst() As Integer = {2, 3, 6, 5, 0, 1, 4}
        Dim HardMinimumColumnWidths() As Integer = {60, 42, 115, 95, 40, 78, 82}
        Dim AvailableWidth As Integer = grdRepertoireManagementSongs.ClientSize.Width
        Dim GridControl As Control

        For Each GridControl In grdRepertoireManagementSongs.Controls
            Dim VerticalScrollBar As VScrollBar = TryCast(GridControl, VScrollBar)
            If VerticalScrollBar IsNot Nothing AndAlso VerticalScrollBar.Visible Then
                AvailableWidth -= SystemInformation.VerticalScrollBarWidth
                Exit For
            End If
        Next

        AvailableWidth = Math.Max(1, AvailableWidth - 2)

        Dim TotalPreferredWidth As Integer = 0
        Dim PreferredWidth As Integer
        For Each PreferredWidth In PreferredColumnWidths
            TotalPreferredWidth += PreferredWidth
        Next

        Dim PreferredScale As Double = 1.0R
        If TotalPreferredWidth > 0 Then
            PreferredScale = Math.Min(1.0R, CDbl(AvailableWidth) / TotalPreferredWidth)
        End If

        Dim TargetWidths(PreferredColumnWidths.Length - 1) As Integer
        Dim Index As Integer
        For Index = 0 To PreferredColumnWidths.Length - 1
            TargetWidths(Index) = Math.Max(1, CInt(PreferredColumnWidths(Index) * PreferredScale))
        Next

        Dim ScaledWidths(PreferredColumnWidths.Length - 1) As Integer
        Dim PreferredScaleFactor As Double = 1.0R
        Dim TotalScaledWidth As Integer = 0

        Do
            TotalScaledWidth = 0
            For Index = 0 To ScaledWidths.Length - 1
                ScaledWidths(Index) = Math.Max(TargetWidths(Index), CInt(MinimumColumnWidths(Index) * PreferredScaleFactor))
                TotalScaledWidth += ScaledWidths(Index)
            Next

            If TotalScaledWidth <= AvailableWidth Then
                Exit Do
            End If

            PreferredScaleFactor -= 0.05R
        Loop While PreferredScaleFactor > 0

        If TotalScaledWidth > AvailableWidth Then
            PreferredScaleFactor = 0
        End If

        ' The total is summed again from ScaledWidths before trimming starts.
        TotalScaledWidth = 0
        Dim ScaledWidth As Integer
        For Each ScaledWidth In ScaledWidths
            TotalScaledWidth += ScaledWidth
        Next

        Dim ShrinkIndex As Integer
        ' Each round takes one pixel from every column still above its hard minimum, in priority
        ' order, and stops partway through as soon as the total fits. Three pixels over costs
        ' Title, Artist and Audio one pixel each. When every column sits at its floor, the loop
        ' ends even if the total is still too wide.
        Do While TotalScaledWidth > AvailableWidth
            Dim AnyShrink As Boolean = False
            For Each ShrinkIndex In ShrinkOrderLowestPriorityFirst
                If TotalScaledWidth <= AvailableWidth Then
                    Exit For
                End If

                If ScaledWidths(ShrinkIndex) > HardMinimumColumnWidths(ShrinkIndex) Then
                    ScaledWidths(ShrinkIndex) -= 1
                    TotalScaledWidth -= 1
                    AnyShrink = True
                End If
            Next

            If Not AnyShrink Then
                Exit Do
            End If
        Loop

        ' Applies the widths the same way as the singers grid: it drops MinimumWidth to 2 first so
        ' narrowing is accepted, then pins the minimum to the new width.
        Dim SetColumnWidth As Action(Of String, Integer) =
            Sub(ColumnName, ColumnWidth)
                If grdRepertoireManagementSongs.Columns.Contains(ColumnName) Then
                    Dim GridColumn As DataGridViewColumn = grdRepertoireManagementSongs.Columns(ColumnName)
                    Dim TargetWidth As Integer = Math.Max(2, ColumnWidth)
                    GridColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    GridColumn.MinimumWidth = 2
                    GridColumn.Width = TargetWidth
                    GridColumn.MinimumWidth = TargetWidth
                End If
            End Sub

        For Index = 0 To ColumnOrder.Length - 1
            SetColumnWidth(ColumnOrder(Index), ScaledWidths(Index))
        Next

        ' Only the vertical scrollbar is kept, and an exception from resetting the horizontal
        ' offset to 0 is ignored.
        grdRepertoireManagementSongs.ScrollBars = ScrollBars.Vertical

        Try
            grdRepertoireManagementSongs.HorizontalScrollingOffset = 0
        Catch
        End Try

    End Sub

End Class

' Resizes and restyles the presenter's Live panels (the Current Performance audio row, Fill Music,
' Song Search and the singer queue grid) by walking each panel's parent chain from a known control
' and rewriting its table rows, columns, docking, margins and fonts from the ScaleLive helper
' values. Every scaling routine first checks that its anchor control exists and is not disposed,
' so a missing panel is skipped rather than raising. The Shown handler drives the order: it
' applies the saved splitter proportions at once, then queues the panel scaling and, on the first
' Shown only, the startup work. Splitter proportions come from saved settings, checked to lie
' between 0.1 and 0.9, or else from defaults.
Imports Microsoft.Data.Sqlite
Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Text.Json
Imports System.Globalization
Imports System.IO.Compression
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    ' Fill Music controls

    ' Online requests state/control

    ' Startup initialisation (UI-safe)


    Private Sub ApplySimpleCurrentPerformanceAudioAdjustmentRowScaling(AdjustmentLayout As TableLayoutPanel)
        ' The Current Performance audio row spreads the existing labels and controls
        ' from the left of the panel to the Disable All Effects button at the right.
        If AdjustmentLayout Is Nothing OrElse AdjustmentLayout.IsDisposed Then Exit Sub
        ' Column sizes are rewritten only when the designer row already has at least six column
        ' styles; with fewer, the columns keep their sizes, but the labels and buttons below are
        ' still restyled.
        If AdjustmentLayout.ColumnStyles.Count >= 6 Then
            AdjustmentLayout.ColumnStyles(0).SizeType = SizeType.Absolute
            ' Columns 0 to 4 get fixed scaled widths. Column 5 takes 100 percent of whatever width
            ' is left, which pushes the last control to the right edge.
            AdjustmentLayout.ColumnStyles(0).Width = ScaleLiveButtonWidth(CurrentPerformanceAudioDescriptionColumnWidth)
            ' Column 1 holds the Tempo slider.
            AdjustmentLayout.ColumnStyles(1).SizeType = SizeType.Absolute
            AdjustmentLayout.ColumnStyles(1).Width = ScaleLiveButtonWidth(58)
            AdjustmentLayout.ColumnStyles(2).SizeType = SizeType.Absolute
            AdjustmentLayout.ColumnStyles(2).Width = ScaleLiveButtonWidth(CurrentPerformanceAudioButtonColumnWidth)
            AdjustmentLayout.ColumnStyles(3).SizeType = SizeType.Absolute
            AdjustmentLayout.ColumnStyles(3).Width = ScaleLiveButtonWidth(CurrentPerformanceAudioButtonColumnWidth)
            AdjustmentLayout.ColumnStyles(4).SizeType = SizeType.Absolute
            AdjustmentLayout.ColumnStyles(4).Width = ScaleLiveButtonWidth(CurrentPerformanceAudioButtonColumnWidth)
            ' Column 5 is the only percent column, so all spare width goes there and not into the
            ' fixed button columns 2 to 4.
            AdjustmentLayout.ColumnStyles(5).SizeType = SizeType.Percent
            AdjustmentLayout.ColumnStyles(5).Width = 100
        End If

        ' Each existing label and button is docked to fill its current column.
        For Each Item As Control In AdjustmentLayout.Controls
            ' GetColumn reads the control's current cell, so the alignment choice below follows
            ' the designer's placement rather than the order of the Controls collection.
            Dim Column As Integer = AdjustmentLayout.GetColumn(Item)
            Dim TickerLabel As Label = TryCast(Item, Label)
            If Not TickerLabel Is Nothing Then
                TickerLabel.Dock = DockStyle.Fill
                TickerLabel.AutoSize = False
                ' The description label in column 0 reads left-aligned, and labels in any other
                ' column are centred over their control.
                If Column = 0 Then
                    TickerLabel.TextAlign = ContentAlignment.MiddleLeft
                Else
                    TickerLabel.TextAlign = ContentAlignment.MiddleCenter
                End If
                TickerLabel.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(12.0F), FontStyle.Bold)
                TickerLabel.Margin = New Padding(0)
                TickerLabel.Padding = New Padding(0)
            Else
                ' Controls that are neither a Label nor a Button, such as the Tempo slider, keep
                ' their own dock, margin and font.
                Dim AdjustmentButton As Button = TryCast(Item, Button)
                If Not AdjustmentButton Is Nothing Then
                    AdjustmentButton.Dock = DockStyle.Fill
                    AdjustmentButton.Margin = New Padding(ScaleLiveButtonPadding(2))
                    AdjustmentButton.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.0F), FontStyle.Regular)
                End If
            End If
        Next Item

        ' PerformLayout makes the new column widths and docking take effect at once instead of
        ' waiting for the next layout pass.
        AdjustmentLayout.PerformLayout()
    End Sub


    Private Sub ApplySimpleLiveFillMusicPanelScaling()
        ' The Fill Music panel keeps explicit row heights so
        ' button borders are not clipped by same-size rows.
        If lblLiveFillMusicNow Is Nothing OrElse lblLiveFillMusicNow.IsDisposed Then Exit Sub

        ' The status table is found through the label's parent, so this routine does nothing if
        ' the label has been moved out of a TableLayoutPanel.
        Dim StatusLayout As TableLayoutPanel = TryCast(lblLiveFillMusicNow.Parent, TableLayoutPanel)
        If StatusLayout Is Nothing OrElse StatusLayout.IsDisposed Then Exit Sub

        ' The status table is forced to a single full-width column, so every status row spans the
        ' panel's width.
        StatusLayout.ColumnCount = 1
        StatusLayout.ColumnStyles.Clear()
        StatusLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' The seven row heights are set by index in this fixed order: now, next, time, mode,
        ' transport buttons, request status, request button. A table with fewer than seven row
        ' styles keeps its designer heights.
        If StatusLayout.RowStyles.Count >= 7 Then
            StatusLayout.RowStyles(0).SizeType = SizeType.Absolute
            StatusLayout.RowStyles(0).Height = ScaleLiveButtonHeight(LiveFillMusicNowRowHeight)
            StatusLayout.RowStyles(1).SizeType = SizeType.Absolute
            StatusLayout.RowStyles(1).Height = ScaleLiveButtonHeight(LiveFillMusicNextRowHeight)
            StatusLayout.RowStyles(2).SizeType = SizeType.Absolute
            StatusLayout.RowStyles(2).Height = ScaleLiveButtonHeight(LiveFillMusicTimeRowHeight)
            StatusLayout.RowStyles(3).SizeType = SizeType.Absolute
            StatusLayout.RowStyles(3).Height = ScaleLiveButtonHeight(LiveFillMusicModeRowHeight)
            StatusLayout.RowStyles(4).SizeType = SizeType.Absolute
            StatusLayout.RowStyles(4).Height = ScaleLiveButtonHeight(LiveFillMusicButtonRowHeight)
            StatusLayout.RowStyles(5).SizeType = SizeType.Absolute
            StatusLayout.RowStyles(5).Height = ScaleLiveButtonHeight(LiveFillMusicRequestStatusRowHeight)
            StatusLayout.RowStyles(6).SizeType = SizeType.Absolute
            StatusLayout.RowStyles(6).Height = ScaleLiveButtonHeight(LiveFillMusicRequestButtonRowHeight)
        End If

        StatusLayout.Padding = New Padding(0)
        StatusLayout.Margin = New Padding(0)
        StatusLayout.CellBorderStyle = TableLayoutPanelCellBorderStyle.None

        ' The chain runs label, then table, then Panel, then GroupBox. If either link is a
        ' different control type, the group box sizing below is skipped.
        Dim StatusPanel As Panel = TryCast(StatusLayout.Parent, Panel)
        Dim FillMusicGroupBox As GroupBox = Nothing
        If Not StatusPanel Is Nothing Then FillMusicGroupBox = TryCast(StatusPanel.Parent, GroupBox)

        If Not FillMusicGroupBox Is Nothing AndAlso Not FillMusicGroupBox.IsDisposed Then
            ' The scaled 325 sets the group box's minimum height, so the seven fixed rows are not
            ' squeezed below their scaled sizes.
            Dim FillMusicHeight As Integer = ScaleLiveButtonHeight(325)
            FillMusicGroupBox.Padding = New Padding(0)
            FillMusicGroupBox.MinimumSize = New Size(ScaleLiveButtonWidth(0), FillMusicHeight)
            If Not StatusPanel Is Nothing AndAlso Not StatusPanel.IsDisposed Then
                ' The title band is the font height plus 2, and never less than 18. For example, a
                ' font height of 15 gives 18, and a height of 21 gives 23.
                Dim TitleBarHeight As Integer = Math.Max(18, FillMusicGroupBox.Font.Height + 2)
                ' The panel is placed by hand just below the title band and fills the rest of the
                ' client area. Width and height are kept at least 1, so a tiny or collapsed group
                ' box never produces a zero or negative size.
                StatusPanel.Bounds = New Rectangle(0, TitleBarHeight, Math.Max(1, FillMusicGroupBox.ClientSize.Width), Math.Max(1, FillMusicGroupBox.ClientSize.Height - TitleBarHeight))
                StatusPanel.Padding = New Padding(0)
                StatusPanel.Margin = New Padding(0)
            End If
        End If

        lblLiveFillMusicNow.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(12.0F), FontStyle.Bold)
        lblLiveFillMusicNow.Margin = New Padding(0)
        lblLiveFillMusicNow.Padding = New Padding(0)
        If Not lblLiveFillMusicNext Is Nothing Then
            lblLiveFillMusicNext.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(12.0F), FontStyle.Bold)
            lblLiveFillMusicNext.Margin = New Padding(0)
            lblLiveFillMusicNext.Padding = New Padding(0)
        End If
        If Not lblLiveFillMusicTime Is Nothing Then
            lblLiveFillMusicTime.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.0F), FontStyle.Bold)
            lblLiveFillMusicTime.Margin = New Padding(0)
            lblLiveFillMusicTime.Padding = New Padding(0)
        End If

        If Not lblLiveFillMusicMode Is Nothing Then
            lblLiveFillMusicMode.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.0F), FontStyle.Regular)
            lblLiveFillMusicMode.Margin = New Padding(0)
            lblLiveFillMusicMode.Padding = New Padding(0)
        End If

        ' The transport table is found as the parent of the Play button, so it is restyled only
        ' when Play sits directly inside a TableLayoutPanel.
        Dim FillMusicTransportLayout As TableLayoutPanel = Nothing
        If Not cmdPlayFillMusic Is Nothing Then FillMusicTransportLayout = TryCast(cmdPlayFillMusic.Parent, TableLayoutPanel)
        If Not FillMusicTransportLayout Is Nothing AndAlso Not FillMusicTransportLayout.IsDisposed Then
            FillMusicTransportLayout.Dock = DockStyle.Fill
            FillMusicTransportLayout.Padding = New Padding(0)
            FillMusicTransportLayout.Margin = New Padding(0)
            FillMusicTransportLayout.CellBorderStyle = TableLayoutPanelCellBorderStyle.None
            FillMusicTransportLayout.ColumnCount = 3
            FillMusicTransportLayout.ColumnStyles.Clear()
            ' The three percent columns add up to exactly 100 (33.3333 + 33.3334 + 33.3333), and
            ' the middle column takes the extra fraction.
            FillMusicTransportLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333))
            FillMusicTransportLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3334))
            FillMusicTransportLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333))
            FillMusicTransportLayout.RowCount = 1
            FillMusicTransportLayout.RowStyles.Clear()
            FillMusicTransportLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        End If

        ' The same scaled gap is used as the left and right margin of each of the three symbol
        ' buttons, so neighbouring buttons are separated by twice this value.
        Dim CompactSymbolButtonGap As Integer = ScaleLiveButtonPadding(5)

        If Not cmdPlayFillMusic Is Nothing Then
            cmdPlayFillMusic.Dock = DockStyle.Fill
            cmdPlayFillMusic.Font = New Font("Segoe UI Symbol", ScaleLiveButtonFontSize(LiveFillMusicSymbolButtonFontSize), FontStyle.Regular)
            cmdPlayFillMusic.Margin = New Padding(CompactSymbolButtonGap, 0, CompactSymbolButtonGap, 0)
        End If
        If Not cmdSkipFillMusic Is Nothing Then
            cmdSkipFillMusic.Dock = DockStyle.Fill
            cmdSkipFillMusic.Font = New Font("Segoe UI Symbol", ScaleLiveButtonFontSize(LiveFillMusicSymbolButtonFontSize), FontStyle.Regular)
            cmdSkipFillMusic.Margin = New Padding(CompactSymbolButtonGap, 0, CompactSymbolButtonGap, 0)
        End If
        If Not cmdStopFillMusic Is Nothing Then
            cmdStopFillMusic.Dock = DockStyle.Fill
            cmdStopFillMusic.Font = New Font("Segoe UI Symbol", ScaleLiveButtonFontSize(LiveFillMusicSymbolButtonFontSize), FontStyle.Regular)
            cmdStopFillMusic.Margin = New Padding(CompactSymbolButtonGap, 0, CompactSymbolButtonGap, 0)
        End If

        ' The jump-near-end button gets a fixed scaled size and is not docked, unlike the
        ' transport buttons.
        If Not cmdFillMusicJumpNearEnd Is Nothing Then
            cmdFillMusicJumpNearEnd.Width = ScaleLiveButtonWidth(64)
            cmdFillMusicJumpNearEnd.Height = ScaleLiveButtonHeight(46)
            cmdFillMusicJumpNearEnd.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(13.0F), FontStyle.Bold)
            cmdFillMusicJumpNearEnd.Margin = New Padding(0)
        End If

        If Not lblLiveOnlineRequestsState Is Nothing Then
            lblLiveOnlineRequestsState.Margin = New Padding(0)
            lblLiveOnlineRequestsState.Padding = New Padding(0)
        End If
        If Not cmdLiveOnlineRequestsOpenClose Is Nothing Then
            cmdLiveOnlineRequestsOpenClose.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.5F), FontStyle.Bold)
            cmdLiveOnlineRequestsOpenClose.Margin = New Padding(0)
            cmdLiveOnlineRequestsOpenClose.Padding = New Padding(0)
        End If

        ' Layout is performed from the outer panel inward, so each inner table lays out within
        ' bounds its parent has already settled.
        If Not StatusPanel Is Nothing AndAlso Not StatusPanel.IsDisposed Then StatusPanel.PerformLayout()
        StatusLayout.PerformLayout()
        If Not FillMusicTransportLayout Is Nothing AndAlso Not FillMusicTransportLayout.IsDisposed Then FillMusicTransportLayout.PerformLayout()
    End Sub


    ' The Live singer queue grid shrinks its visible columns in proportion to their
    ' current widths so they fit the actual grid width. The columns are not reordered
    ' by this code; they retain their current layout-order positions.
    Private Sub FitSingerQueueColumnsToActualGridWidth()
        If grdSingerQueue Is Nothing OrElse grdSingerQueue.IsDisposed Then Exit Sub
        ' Grids narrower than 400 pixels are left as they are rather than squeezed.
        If grdSingerQueue.ClientSize.Width < 400 Then Exit Sub

        Dim VisibleColumns As New Collections.Generic.List(Of DataGridViewColumn)
        For Each Column As DataGridViewColumn In grdSingerQueue.Columns
            If Column.Visible Then VisibleColumns.Add(Column)
        Next Column
        ' With no visible columns there is nothing to share out, and the early exit also keeps the
        ' total width below from being zero.
        If VisibleColumns.Count = 0 Then Exit Sub

        Dim DefaultWidth As Integer = 0
        For Each Column As DataGridViewColumn In VisibleColumns
            DefaultWidth += Column.Width
        Next Column
        If DefaultWidth <= 0 Then Exit Sub

        ' The scrollbar allowance is subtracted first. If the visible columns already fit within
        ' what remains, nothing changes, because this routine only shrinks and never widens.
        Dim TargetWidth As Integer = grdSingerQueue.ClientSize.Width - LiveSingerQueueGridFitScrollbarAllowance
        If TargetWidth <= 0 OrElse DefaultWidth <= TargetWidth Then Exit Sub

        ' Example: with a target of 800 and visible columns of 300, 300 and 400 (total 1000), the
        ' factor is 0.8.
        Dim ScaleFactor As Double = CDbl(TargetWidth) / CDbl(DefaultWidth)
        Dim RemainingWidth As Integer = TargetWidth
        ' Continuing the example, the first two columns become floor(240) each, leaving 320 of the
        ' 800 for the last column.
        For ColumnIndex As Integer = 0 To VisibleColumns.Count - 1
            Dim Column As DataGridViewColumn = VisibleColumns(ColumnIndex)
            Dim NewWidth As Integer
            ' The last visible column takes whatever width remains, which absorbs the rounding
            ' lost by flooring the earlier columns, so the total lands on the target.
            If ColumnIndex = VisibleColumns.Count - 1 Then
                NewWidth = RemainingWidth
            Else
                NewWidth = CInt(Math.Floor(Column.Width * ScaleFactor))
            End If
            ' MinimumWidth overrides the scaled width. When earlier columns are held at their
            ' minimums, the remaining width shrinks, and the last column can end up at its own
            ' minimum, so the total then exceeds the target.
            NewWidth = Math.Max(Column.MinimumWidth, NewWidth)
            Column.Width = NewWidth
            RemainingWidth -= NewWidth
        Next ColumnIndex
    End Sub

    Private Sub ApplySimpleLiveSongSearchPanelScaling()
        ' The Song Search panel owns its search-results grid from the action line
        ' through the bottom of the parent table cell.
        If grdLiveSearchResults Is Nothing OrElse grdLiveSearchResults.IsDisposed Then Exit Sub

        ' The search table is the grid's parent. When it is missing, the table and group box steps
        ' are skipped, but the grid and its columns are still styled below.
        Dim SearchLayout As TableLayoutPanel = TryCast(grdLiveSearchResults.Parent, TableLayoutPanel)

        If Not SearchLayout Is Nothing AndAlso Not SearchLayout.IsDisposed Then
            ' This gives a 2 by 2 table: a fixed scaled 85 label column, a fill column, a fixed
            ' scaled 42 action row, and a fill row for the results grid.
            SearchLayout.ColumnCount = 2
            SearchLayout.ColumnStyles.Clear()
            SearchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, ScaleLiveButtonWidth(85)))
            SearchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            SearchLayout.RowCount = 2
            SearchLayout.RowStyles.Clear()
            SearchLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleLiveButtonHeight(42)))
            SearchLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            SearchLayout.Padding = New Padding(0)
            SearchLayout.Margin = New Padding(0)
            Dim SearchParentGroup As GroupBox = TryCast(SearchLayout.Parent, GroupBox)
            If Not SearchParentGroup Is Nothing AndAlso Not SearchParentGroup.IsDisposed Then
                SearchParentGroup.Padding = New Padding(ScaleLiveButtonPadding(10))
            End If
        End If

        ' The search label fills its cell in the top search-action row.
        If Not lblLiveSearch Is Nothing AndAlso Not lblLiveSearch.IsDisposed Then
            lblLiveSearch.Dock = DockStyle.Fill
            lblLiveSearch.AutoSize = False
            lblLiveSearch.TextAlign = ContentAlignment.MiddleLeft
            lblLiveSearch.Margin = New Padding(0)
            lblLiveSearch.Padding = New Padding(0)
        End If

        If Not txtLiveSearch Is Nothing AndAlso Not txtLiveSearch.IsDisposed Then
            txtLiveSearch.Dock = DockStyle.Fill
            txtLiveSearch.Margin = New Padding(0)
        End If

        If Not cmdLiveSearchShowAll Is Nothing AndAlso Not cmdLiveSearchShowAll.IsDisposed Then
            cmdLiveSearchShowAll.Dock = DockStyle.None
            ' The Show All button is anchored top-right rather than docked, so it keeps its fixed
            ' scaled size within its auto-size column.
            cmdLiveSearchShowAll.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            cmdLiveSearchShowAll.AutoSize = False
            cmdLiveSearchShowAll.Width = ScaleLiveButtonWidth(110)
            cmdLiveSearchShowAll.Height = ScaleLiveButtonHeight(32)
            cmdLiveSearchShowAll.Margin = New Padding(ScaleLiveButtonPadding(6), ScaleLiveButtonPadding(2), 0, 0)
            cmdLiveSearchShowAll.TextAlign = ContentAlignment.MiddleCenter
            Dim ShowAllLayout As TableLayoutPanel = TryCast(cmdLiveSearchShowAll.Parent, TableLayoutPanel)
            If Not ShowAllLayout Is Nothing AndAlso Not ShowAllLayout.IsDisposed Then
                ' The column count and the number of column styles added below always match: two
                ' without the Hold Fill button, three with it.
                ShowAllLayout.ColumnCount = If(cmdHoldFill Is Nothing, 2, 3)
                ShowAllLayout.ColumnStyles.Clear()
                ShowAllLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                ShowAllLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
                If Not cmdHoldFill Is Nothing Then
                    ' The Hold Fill column is sized for the checked caption plus 32 pixels of
                    ' room, and never less than 155. For example, a measured text width of 110
                    ' gives 155, and 140 gives 172.
                    Dim HoldFillWidth As Integer = Math.Max(155, TextRenderer.MeasureText("✓ Fill Held", cmdHoldFill.Font).Width + 32)
                    ShowAllLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, HoldFillWidth))
                    ' The Hold Fill button is refreshed only after its column exists.
                    UpdateHoldFillButton()
                End If
                ShowAllLayout.PerformLayout()
            End If
        End If

        ' The grid fills the table's second, percent-height row, with a scaled top gap below the
        ' action row.
        grdLiveSearchResults.Dock = DockStyle.Fill
        grdLiveSearchResults.Margin = New Padding(0, ScaleLiveButtonPadding(5), 0, 0)
        ' The Live search grid does not use automatic width sizing;
        ' each column is fixed to its scaled pixel width.
        grdLiveSearchResults.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        ' The TrackID column is hidden at a minimal width.
        If grdLiveSearchResults.Columns.Contains("TrackID") Then
            ' TrackID stays in the grid but hidden, so its value remains readable from rows while
            ' taking no visible width.
            Dim TrackIDColumn As DataGridViewColumn = grdLiveSearchResults.Columns("TrackID")
            TrackIDColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            TrackIDColumn.MinimumWidth = 2
            TrackIDColumn.Width = 2
            TrackIDColumn.Visible = False
        End If

        ' Each call is skipped quietly if the named column is absent, so the grid's data source
        ' decides which of these five columns are sized.
        ApplyLiveSearchGridColumnScaling("DiscCode", LiveSongSearchDiscCodeColumnWidth, 55)
        ApplyLiveSearchGridColumnScaling("MediaTypeForPresenter", 80, 45)
        ApplyLiveSearchGridColumnScaling("Artist", 400, LiveSongSearchArtistColumnMinimumWidth)
        ApplyLiveSearchGridColumnScaling("Title", LiveSongSearchTitleColumnWidth, LiveSongSearchTitleColumnMinimumWidth)
        ApplyLiveSearchGridColumnScaling("LengthForPresenter", 80, LiveSongSearchLengthColumnMinimumWidth)

        grdLiveSearchResults.PerformLayout()
        If Not SearchLayout Is Nothing AndAlso Not SearchLayout.IsDisposed Then SearchLayout.PerformLayout()
    End Sub

    Private Sub ApplyLiveSearchGridColumnScaling(ColumnName As String, BaselineWidth As Integer, BaselineMinimumWidth As Integer)
        If grdLiveSearchResults Is Nothing OrElse grdLiveSearchResults.IsDisposed OrElse Not grdLiveSearchResults.Columns.Contains(ColumnName) Then Exit Sub

        Dim SearchColumn As DataGridViewColumn = grdLiveSearchResults.Columns(ColumnName)
        ' Both scaled values are held at 2 or more, which keeps every sized column at least 2
        ' pixels wide even for a zero baseline.
        Dim ScaledWidth As Integer = Math.Max(2, ScaleLiveButtonWidth(BaselineWidth))
        Dim ScaledMinimumWidth As Integer = Math.Max(2, ScaleLiveButtonWidth(BaselineMinimumWidth))
        ' The minimum is capped at the width. If a scaled minimum of 60 meets a scaled width of
        ' 50, the minimum becomes 50, so the width set below is never raised above the scaled
        ' baseline.
        ScaledMinimumWidth = Math.Min(ScaledMinimumWidth, ScaledWidth)
        SearchColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        SearchColumn.MinimumWidth = ScaledMinimumWidth
        ' AutoSizeMode is set to None first, so the grid does not recompute the width assigned
        ' here.
        SearchColumn.Width = Math.Max(ScaledMinimumWidth, ScaledWidth)
    End Sub


    Private Sub ApplySingerQueueGridFontAndRowScaling()
        If grdSingerQueue Is Nothing OrElse grdSingerQueue.IsDisposed Then Exit Sub
        Dim GridFontSize As Single = ScaleLiveButtonFontSize(12.0F)
        Dim GridHeaderFontSize As Single = ScaleLiveButtonFontSize(12.0F)
        ' The row height is never below 20 and the header height never below 22, whatever the
        ' scale.
        Dim GridRowHeight As Integer = Math.Max(20, ScaleLiveButtonHeight(LiveSingerQueueGridRowHeight))
        Dim GridHeaderHeight As Integer = Math.Max(22, ScaleLiveButtonHeight(30))

        grdSingerQueue.Font = New Font("Arial Narrow", GridFontSize, FontStyle.Regular)
        grdSingerQueue.DefaultCellStyle.Font = New Font("Arial Narrow", GridFontSize, FontStyle.Regular)
        grdSingerQueue.ColumnHeadersDefaultCellStyle.Font = New Font("Arial Narrow", GridHeaderFontSize, FontStyle.Bold)
        ' The style helper is called before automatic row sizing is switched off and explicit
        ' heights are set, so the fixed heights assigned afterwards take the last word.
        KaraPlayerStyleHelper.FitGridRowsToCellFont(grdSingerQueue)
        grdSingerQueue.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        grdSingerQueue.RowTemplate.Height = GridRowHeight

        ' RowTemplate affects only rows added later, so rows already in the queue are resized one
        ' by one.
        For Each GridRow As DataGridViewRow In grdSingerQueue.Rows
            GridRow.Height = GridRowHeight
        Next GridRow

        ' Header resizing is disabled so the assigned header height is not replaced by automatic
        ' sizing.
        grdSingerQueue.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grdSingerQueue.ColumnHeadersHeight = GridHeaderHeight
    End Sub

    ' Wait until every ordinary control has settled before applying the compact
    ' layout in its initial host-screen state.
    Private Sub frmPresenter_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Apply the persisted main-window layout before the show is visually disturbed
        ' by startup work such as the online-requests quick check.
        ApplyInitialLiveSplitterPositions()

        ' The scaling is queued with BeginInvoke, so it runs after the Shown handler returns, on
        ' the UI thread, in the order listed. The splitters have already moved by then.
        BeginInvoke(New Action(Sub()
                                   ApplySimpleCurrentPerformanceButtonScaling()
                                   ApplySimpleLiveFillMusicPanelScaling()
                                   ApplySimpleLiveSongSearchPanelScaling()
                                   ApplySimpleLiveSingerQueueGridScaling()
                                   ApplySimpleLiveQueueToolsPanelScaling()
                                   ApplySimpleLiveAudienceControlsPanelScaling()
                               End Sub))

        ' The flag stays set for the form's lifetime. Because the startup calls are queued after
        ' the scaling call, they run after the panels are resized.
        If ShowInitialisationStarted = False Then
            ShowInitialisationStarted = True

            ' Startup should not block the presenter UI. This only runs once because
            ' Form.Shown can occur again if the form is minimized and restored.
            BeginInvoke(New Action(Sub()
                                       InitialiseShowAtStartup()
                                   End Sub))

            BeginInvoke(New Action(Sub()
                                       StartOnlineVenueNameRepairFromLocalDatabase()
                                   End Sub))

            ' The update check is called directly within the first Shown pass, not queued, and,
            ' like the startup calls, it is started only once per form.
            KaraPlayerUpdateService.BeginAutomaticCheck(Me)
        End If

    End Sub

    ' Apply the general splitter percentages one time only. This avoids changing runtime
    ' behaviour once users have manually adjusted splitter positions during a session.
    Private Sub ApplyInitialLiveSplitterPositions()
        ' This needs both the Live layout to be built and the positions not yet applied. A call
        ' before the layout exists does nothing and leaves the one-time flag unset for a later
        ' call.
        If LiveLayoutBuilt = True AndAlso LiveSplitterPositionsApplied = False Then
            ' Apply splitter proportions after the designer layout exists,
            ' using the saved splitter ratios where present.
            SetSplitterProportion(splLiveMain, GetSavedSplitterProportionWithFallback(LiveLayoutMainAudioControlsSetting, "LiveLayout_Main", DefaultLiveMainProportion))
            SetSplitterProportion(splLiveTop, GetSavedSplitterProportionWithFallback(LiveLayoutTopAudioControlsSetting, "LiveLayout_Top", DefaultLiveTopProportion))
            SetSplitterProportion(splLiveBottom, GetSavedSplitterProportion("LiveLayout_Bottom", DefaultLiveBottomProportion))
            SetSplitterProportion(splLiveRight, GetSavedSplitterProportion("LiveLayout_Right", DefaultLiveRightProportion))

            ' The flag is set and the splitter events are attached only after all four proportions
            ' are applied, so these programmatic moves happen before the handlers are attached.
            LiveSplitterPositionsApplied = True
            AttachLiveSplitterEvents()
        End If
    End Sub

    ' Read a splitter proportion from the primary setting name, falling back to a
    ' historical name and then to the requested default.
    Private Function GetSavedSplitterProportionWithFallback(PrimarySettingName As String, FallbackSettingName As String, DefaultValue As Double) As Double
        Dim PrimaryValue As Double
        ' The value is parsed with the invariant culture and Float style, so "0.35" is accepted
        ' while "0,35" fails. A value that parses but lies outside 0.1 to 0.9, such as 0.95, also
        ' falls through to the next name.
        If Double.TryParse(DatabaseHelper.GetSettingValue(PrimarySettingName), NumberStyles.Float, CultureInfo.InvariantCulture, PrimaryValue) AndAlso PrimaryValue >= 0.1 AndAlso PrimaryValue <= 0.9 Then Return PrimaryValue

        Dim FallbackValue As Double
        ' The second setting is held to the same parse rules and the same inclusive 0.1 to 0.9
        ' range before the default is used.
        If Double.TryParse(DatabaseHelper.GetSettingValue(FallbackSettingName), NumberStyles.Float, CultureInfo.InvariantCulture, FallbackValue) AndAlso FallbackValue >= 0.1 AndAlso FallbackValue <= 0.9 Then Return FallbackValue

        Return DefaultValue
    End Function

End Class

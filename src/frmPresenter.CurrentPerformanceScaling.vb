' Rescales two areas of the presenter form: the fill-music tab and the current-performance panel.
' Each scaling helper reaches its containers through a known control's Parent chain and resets
' their row and column styles, paddings, margins and fonts. Every base size goes through the
' matching ScaleFillMusicTab* or ScaleLive* helper first. A control that is Nothing, disposed, or
' has an unexpected parent type is skipped, and the rest of the pass still runs. In the
' current-performance path, control sizes are set first and PerformLayout is called last, so the
' panels lay out with the new sizes.
Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Restyles the whole fill-music tab in one pass: the settings strip, the current-playlist
    ''' group, the folder-tracks group and the saved-playlists group. Every RowStyles or
    ''' ColumnStyles collection is cleared before new styles are added, so the method can run again
    ''' after a scale change without piling up extra rows or columns.
    ''' </summary>
    Private Sub ApplySimpleFillMusicTabScaling()
        Dim settingsPanel As TableLayoutPanel = Nothing
        Dim folderRowPanel As TableLayoutPanel
        Dim optionsPanel As FlowLayoutPanel
        Dim currentPlaylistPanel As TableLayoutPanel
        Dim currentPlaylistButtonsPanel As TableLayoutPanel
        Dim currentPlaylistButtons() As Button
        Dim scanFolderTracksPanel As TableLayoutPanel
        Dim addPreviewTracksPanel As TableLayoutPanel
        Dim savedPlaylistsPanel As TableLayoutPanel
        Dim playlistDropdownRowPanel As TableLayoutPanel
        Dim savedPlaylistActionButtons() As Button

        ' Nothing on the tab is touched once the tab itself is gone or disposed, so the whole
        ' method does nothing in that case.
        If tabFillMusic Is Nothing OrElse tabFillMusic.IsDisposed Then Return
        ' The single-argument Padding constructor applies the same scaled value to all four sides.
        tabFillMusic.Padding = New Padding(ScaleFillMusicTabPadding(FillMusicTabOuterPadding))

        ' The settings panel is taken to be the tab's first child. If that child is not a
        ' TableLayoutPanel, TryCast yields Nothing and the row styling below is skipped.
        If tabFillMusic.Controls.Count > 0 Then
            settingsPanel = TryCast(tabFillMusic.Controls(0), TableLayoutPanel)
        End If
        If settingsPanel IsNot Nothing AndAlso Not settingsPanel.IsDisposed Then
            ' Leaves exactly two rows: a fixed, scaled height for the settings strip, with
            ' everything else going to the second row.
            settingsPanel.RowStyles.Clear()
            settingsPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicTabSettingsPanelRowHeight)))
            settingsPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        End If
        If grpFillMusicSettings IsNot Nothing AndAlso Not grpFillMusicSettings.IsDisposed Then
            grpFillMusicSettings.Padding = New Padding(ScaleFillMusicTabPadding(FillMusicSettingsGroupPaddingLeft), ScaleFillMusicTabPadding(FillMusicSettingsGroupPaddingTop), ScaleFillMusicTabPadding(FillMusicSettingsGroupPaddingRight), ScaleFillMusicTabPadding(FillMusicSettingsGroupPaddingBottom))
        End If
        If txtFillMusicFolder IsNot Nothing AndAlso Not txtFillMusicFolder.IsDisposed Then
            ' The folder row is found through the text box's parent rather than by name, so it is
            ' only styled while the text box sits directly inside a TableLayoutPanel.
            folderRowPanel = TryCast(txtFillMusicFolder.Parent, TableLayoutPanel)
            If folderRowPanel IsNot Nothing AndAlso Not folderRowPanel.IsDisposed Then
                ' Five columns in order: the folder text box stretches to 100 percent, then fixed
                ' scaled widths for browse, open, scan and the options area. A fixed column is
                ' skipped only when the panel has fewer controls than columns.
                folderRowPanel.ColumnStyles.Clear()
                folderRowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                folderRowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, ScaleFillMusicTabWidth(FillMusicSettingsBrowseButtonWidth)))
                folderRowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, ScaleFillMusicTabWidth(FillMusicSettingsOpenButtonWidth)))
                folderRowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, ScaleFillMusicTabWidth(FillMusicSettingsScanButtonWidth)))
                folderRowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, ScaleFillMusicTabWidth(FillMusicSettingsOptionsAreaWidth)))
                folderRowPanel.RowStyles.Clear()
                folderRowPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicSettingsControlsRowHeight)))
                folderRowPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            End If
            ' Each call builds a new Font object from the base size run through
            ' ScaleFillMusicTabFontSize.
            txtFillMusicFolder.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(FillMusicSettingsTextBoxFontSize), FontStyle.Regular)
            ' The 1-pixel top margin is a literal and is not scaled; only the right-hand gap to
            ' the browse button grows with the scale.
            txtFillMusicFolder.Margin = New Padding(0, 1, ScaleFillMusicTabPadding(FillMusicSettingsTextboxRightGap), 0)
        End If
        If cmdBrowseFillMusicFolder IsNot Nothing AndAlso Not cmdBrowseFillMusicFolder.IsDisposed Then
            cmdBrowseFillMusicFolder.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(FillMusicSettingsButtonFontSize), FontStyle.Regular)
            cmdBrowseFillMusicFolder.Margin = New Padding(0, 0, ScaleFillMusicTabPadding(FillMusicSettingsButtonRightGap), 0)
        End If
        If cmdOpenFillMusicFolder IsNot Nothing AndAlso Not cmdOpenFillMusicFolder.IsDisposed Then
            cmdOpenFillMusicFolder.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(FillMusicSettingsButtonFontSize), FontStyle.Regular)
            cmdOpenFillMusicFolder.Margin = New Padding(0, 0, ScaleFillMusicTabPadding(FillMusicSettingsButtonRightGap), 0)
        End If
        If cmdFillMusicScanFolderSongs IsNot Nothing AndAlso Not cmdFillMusicScanFolderSongs.IsDisposed Then
            ' The scan button gets the same scaled size as the other two folder buttons, but in
            ' bold and with its own right gap.
            cmdFillMusicScanFolderSongs.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(FillMusicSettingsButtonFontSize), FontStyle.Bold)
            cmdFillMusicScanFolderSongs.Margin = New Padding(0, 0, ScaleFillMusicTabPadding(FillMusicSettingsScanButtonRightGap), 0)
        End If
        If chkPauseInterruptedFillMusic IsNot Nothing AndAlso Not chkPauseInterruptedFillMusic.IsDisposed Then
            chkPauseInterruptedFillMusic.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(FillMusicSettingsCheckBoxFontSize), FontStyle.Regular)
            chkPauseInterruptedFillMusic.Margin = New Padding(0, 0, 0, 0)
        End If
        If chkFillMusicAutoStart IsNot Nothing AndAlso Not chkFillMusicAutoStart.IsDisposed Then
            chkFillMusicAutoStart.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(FillMusicSettingsCheckBoxFontSize), FontStyle.Regular)
        End If
        If chkFillMusicIntroFill IsNot Nothing AndAlso Not chkFillMusicIntroFill.IsDisposed Then
            chkFillMusicIntroFill.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(FillMusicSettingsCheckBoxFontSize), FontStyle.Regular)
        End If
        ' The options FlowLayoutPanel is reached through the auto-start checkbox. Its scaled top
        ' padding shifts all of the option checkboxes down together.
        If chkFillMusicAutoStart IsNot Nothing AndAlso chkFillMusicAutoStart.Parent IsNot Nothing Then
            optionsPanel = TryCast(chkFillMusicAutoStart.Parent, FlowLayoutPanel)
            If optionsPanel IsNot Nothing AndAlso Not optionsPanel.IsDisposed Then
                optionsPanel.Padding = New Padding(0, ScaleFillMusicTabPadding(FillMusicSettingsOptionsTopPadding), 0, 0)
            End If
        End If
        If grpFillMusicCurrentPlaylist IsNot Nothing AndAlso Not grpFillMusicCurrentPlaylist.IsDisposed Then
            grpFillMusicCurrentPlaylist.Padding = New Padding(ScaleFillMusicTabPadding(FillMusicCurrentQueueGroupPadding))
            grpFillMusicCurrentPlaylist.Margin = New Padding(0, 0, ScaleFillMusicTabPadding(FillMusicCurrentQueueRightMargin), 0)
        End If
        If grdFillMusicCurrentPlaylist IsNot Nothing AndAlso Not grdFillMusicCurrentPlaylist.IsDisposed Then
            ' Three rows for the current playlist: a fixed filter row, the grid filling the rest,
            ' and a fixed button row at the bottom.
            currentPlaylistPanel = TryCast(grdFillMusicCurrentPlaylist.Parent, TableLayoutPanel)
            If currentPlaylistPanel IsNot Nothing AndAlso Not currentPlaylistPanel.IsDisposed Then
                currentPlaylistPanel.RowStyles.Clear()
                currentPlaylistPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicCurrentQueueFilterRowHeight)))
                currentPlaylistPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                currentPlaylistPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicCurrentQueueButtonRowHeight)))
            End If
            ' Header and row heights of the grid are handed to the shared grid helper, along with
            ' the base values for this grid.
            ApplyFillMusicGridRowHeights(grdFillMusicCurrentPlaylist, FillMusicCurrentQueueGridHeaderHeight, FillMusicCurrentQueueGridRowHeight)
        End If
        If txtFillMusicCurrentPlaylistFilter IsNot Nothing AndAlso Not txtFillMusicCurrentPlaylistFilter.IsDisposed Then
            txtFillMusicCurrentPlaylistFilter.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(12.0F), FontStyle.Regular)
        End If
        If cmdFillMusicRemoveFromPlaylist IsNot Nothing AndAlso cmdFillMusicRemoveFromPlaylist.Parent IsNot Nothing Then
            ' The button-row panel is found through the Remove button's parent, so the scaled top
            ' padding lands on whichever TableLayoutPanel holds that button.
            currentPlaylistButtonsPanel = TryCast(cmdFillMusicRemoveFromPlaylist.Parent, TableLayoutPanel)
            If currentPlaylistButtonsPanel IsNot Nothing AndAlso Not currentPlaylistButtonsPanel.IsDisposed Then
                currentPlaylistButtonsPanel.Padding = New Padding(0, ScaleFillMusicTabPadding(FillMusicCurrentQueueButtonTopPadding), 0, 0)
            End If
        End If
        ' The array can hold Nothing entries, for example when a button was never created; the
        ' loop below checks each one before styling it.
        currentPlaylistButtons = {
            cmdFillMusicRemoveFromPlaylist,
            cmdFillMusicEditPlaylistTrack,
            cmdFillMusicMovePlaylistTrackToTop,
            cmdFillMusicMovePlaylistTrackUp,
            cmdFillMusicMovePlaylistTrackDown,
            cmdFillMusicClearPlaylist,
            cmdFillMusicShufflePlaylist,
            cmdFillMusicSavePlaylistOrder
        }
        For Each playlistButton As Button In currentPlaylistButtons
            If playlistButton IsNot Nothing AndAlso Not playlistButton.IsDisposed Then
                playlistButton.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(12.0F), FontStyle.Regular)
                ' Each playlist button gets a scaled gap of 4 on its left and right and none on
                ' top or bottom.
                playlistButton.Margin = New Padding(ScaleFillMusicTabPadding(4), 0, ScaleFillMusicTabPadding(4), 0)
            End If
        Next
        If grpFillMusicFolderTracks IsNot Nothing AndAlso Not grpFillMusicFolderTracks.IsDisposed Then
            grpFillMusicFolderTracks.Padding = New Padding(ScaleFillMusicTabPadding(FillMusicFolderSongsGroupPaddingLeft), ScaleFillMusicTabPadding(FillMusicFolderSongsGroupPaddingTop), ScaleFillMusicTabPadding(FillMusicFolderSongsGroupPaddingRight), ScaleFillMusicTabPadding(FillMusicFolderSongsGroupPaddingBottom))
            grpFillMusicFolderTracks.Margin = New Padding(0, 0, 0, ScaleFillMusicTabPadding(FillMusicFolderSongsBottomMargin))
        End If
        If grdFillMusicFolderTracks IsNot Nothing AndAlso Not grdFillMusicFolderTracks.IsDisposed Then
            ' Same three-row pattern as the current playlist: a fixed search row, the grid filling
            ' the rest, and a fixed button row.
            scanFolderTracksPanel = TryCast(grdFillMusicFolderTracks.Parent, TableLayoutPanel)
            If scanFolderTracksPanel IsNot Nothing AndAlso Not scanFolderTracksPanel.IsDisposed Then
                scanFolderTracksPanel.RowStyles.Clear()
                scanFolderTracksPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicFolderSongsSearchRowHeight)))
                scanFolderTracksPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                scanFolderTracksPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicFolderSongsButtonRowHeight)))
            End If
            ApplyFillMusicGridRowHeights(grdFillMusicFolderTracks, FillMusicFolderSongsGridHeaderHeight, FillMusicFolderSongsGridRowHeight)
        End If
        If txtFillMusicFolderTrackFilter IsNot Nothing AndAlso Not txtFillMusicFolderTrackFilter.IsDisposed Then
            txtFillMusicFolderTrackFilter.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(11.5F), FontStyle.Regular)
        End If
        If cmdFillMusicAddToPlaylist IsNot Nothing AndAlso Not cmdFillMusicAddToPlaylist.IsDisposed Then
            ' The add button is sized directly, so its width and height come from the scaled base
            ' values and not from the table cell.
            cmdFillMusicAddToPlaylist.Width = ScaleFillMusicTabWidth(FillMusicFolderSongsAddButtonWidth)
            cmdFillMusicAddToPlaylist.Height = ScaleFillMusicTabHeight(FillMusicFolderSongsAddButtonHeight)
            cmdFillMusicAddToPlaylist.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(11.5F), FontStyle.Regular)
        End If
        If grpFillMusicFolderTracks IsNot Nothing AndAlso grpFillMusicFolderTracks.Parent IsNot Nothing Then
            ' The panel holding the folder-tracks group splits vertically: the folder tracks take
            ' all remaining height and the saved-playlists area gets a fixed, scaled row at the
            ' bottom.
            addPreviewTracksPanel = TryCast(grpFillMusicFolderTracks.Parent, TableLayoutPanel)
            If addPreviewTracksPanel IsNot Nothing AndAlso Not addPreviewTracksPanel.IsDisposed Then
                addPreviewTracksPanel.Margin = New Padding(ScaleFillMusicTabPadding(FillMusicRightPanelLeftMargin), 0, 0, 0)
                addPreviewTracksPanel.RowStyles.Clear()
                addPreviewTracksPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                addPreviewTracksPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicSavedPlaylistsPanelRowHeight)))
            End If
        End If
        If grpFillMusicSavedPlaylists IsNot Nothing AndAlso Not grpFillMusicSavedPlaylists.IsDisposed Then
            grpFillMusicSavedPlaylists.Padding = New Padding(ScaleFillMusicTabPadding(FillMusicSavedPlaylistsGroupPadding))
            grpFillMusicSavedPlaylists.Margin = New Padding(0, ScaleFillMusicTabPadding(FillMusicSavedPlaylistsTopMargin), 0, 0)
        End If
        If cboFillMusicSavedPlaylists IsNot Nothing AndAlso Not cboFillMusicSavedPlaylists.IsDisposed Then
            ' The dropdown row's parent holds a fixed-width label column and a combo box column
            ' that stretches.
            playlistDropdownRowPanel = TryCast(cboFillMusicSavedPlaylists.Parent, TableLayoutPanel)
            If playlistDropdownRowPanel IsNot Nothing AndAlso Not playlistDropdownRowPanel.IsDisposed Then
                playlistDropdownRowPanel.ColumnStyles.Clear()
                playlistDropdownRowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, ScaleFillMusicTabWidth(FillMusicSavedPlaylistsLabelWidth)))
                playlistDropdownRowPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                ' Every Label in the dropdown row is made bold, not only the one beside the combo
                ' box.
                For Each lbl As Label In playlistDropdownRowPanel.Controls.OfType(Of Label)()
                    lbl.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(11.5F), FontStyle.Bold)
                Next
                ' The saved-playlists panel is the dropdown row's own parent. It gets two fixed
                ' rows, the selector and then the action buttons, and any space left over goes to
                ' the third row.
                savedPlaylistsPanel = TryCast(playlistDropdownRowPanel.Parent, TableLayoutPanel)
                If savedPlaylistsPanel IsNot Nothing AndAlso Not savedPlaylistsPanel.IsDisposed Then
                    savedPlaylistsPanel.RowStyles.Clear()
                    savedPlaylistsPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicSavedPlaylistsSelectorRowHeight)))
                    savedPlaylistsPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleFillMusicTabHeight(FillMusicSavedPlaylistsButtonRowHeight)))
                    savedPlaylistsPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                End If
            End If
            ' The combo box font is set even when its row panel could not be found, because this
            ' line sits outside the inner check.
            cboFillMusicSavedPlaylists.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(11.5F), FontStyle.Regular)
        End If
        savedPlaylistActionButtons = {
            cmdFillMusicLoadPlaylist,
            cmdFillMusicNewPlaylist,
            cmdFillMusicRenamePlaylist,
            cmdFillMusicDeletePlaylist
        }
        For Each actionButton As Button In savedPlaylistActionButtons
            If actionButton IsNot Nothing AndAlso Not actionButton.IsDisposed Then
                ' Only the height is set here; the widths follow below, so the font is in place
                ' before the text is measured.
                actionButton.Height = ScaleFillMusicTabHeight(FillMusicSavedPlaylistButtonHeight)
                actionButton.Font = New System.Drawing.Font("Arial Narrow", ScaleFillMusicTabFontSize(11.5F), FontStyle.Regular)
            End If
        Next
        ' These widths are applied before the measuring pass below. Load and New share the scaled
        ' width of 72, Rename gets 112, and Delete gets 78.
        If cmdFillMusicLoadPlaylist IsNot Nothing Then cmdFillMusicLoadPlaylist.Width = ScaleFillMusicTabWidth(72)
        If cmdFillMusicNewPlaylist IsNot Nothing Then cmdFillMusicNewPlaylist.Width = ScaleFillMusicTabWidth(72)
        If cmdFillMusicRenamePlaylist IsNot Nothing Then cmdFillMusicRenamePlaylist.Width = ScaleFillMusicTabWidth(112)
        If cmdFillMusicDeletePlaylist IsNot Nothing Then cmdFillMusicDeletePlaylist.Width = ScaleFillMusicTabWidth(78)
        ' Widens a button when its label needs more room and never shrinks it: the width becomes
        ' the larger of the scaled width and the measured text width plus 24. For example, a
        ' scaled width of 72 with text that measures 60 stays 72, while text that measures 70
        ' gives 94.
        For Each actionButton As Button In savedPlaylistActionButtons
            If actionButton IsNot Nothing AndAlso Not actionButton.IsDisposed Then
                actionButton.Width = Math.Max(actionButton.Width, TextRenderer.MeasureText(actionButton.Text, actionButton.Font).Width + 24)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only passes through to the content-layout method, which also scales the playback and
    ''' adjustment buttons.
    ''' </summary>
    Private Sub ApplySimpleCurrentPerformanceButtonScaling()
        ApplySimpleCurrentPerformanceContentLayoutScaling()
    End Sub

    ''' <summary>
    ''' Resizes the six rows of the current-performance panel, docks the track, position and slider
    ''' controls to fill their rows, configures the playback button strip, then scales the buttons.
    ''' The panels lay out only after all sizes are set.
    ''' </summary>
    Private Sub ApplySimpleCurrentPerformanceContentLayoutScaling()
        Dim contentPanel As TableLayoutPanel
        Dim playbackButtonsPanel As FlowLayoutPanel

        ' Everything in this method depends on lblTrack. When it is missing or disposed, nothing
        ' else here is touched, including the playback buttons.
        If lblTrack IsNot Nothing AndAlso Not lblTrack.IsDisposed Then
            contentPanel = TryCast(lblTrack.Parent, TableLayoutPanel)
            ' Existing row styles are changed in place, not cleared, so the panel must already
            ' have at least six. With fewer, all row heights are left alone, but the label and
            ' button styling below still runs. Row order: track, position, slider, key, tempo,
            ' playback.
            If contentPanel IsNot Nothing AndAlso Not contentPanel.IsDisposed AndAlso contentPanel.RowStyles.Count >= 6 Then
                contentPanel.RowStyles(0).SizeType = SizeType.Absolute
                contentPanel.RowStyles(0).Height = ScaleLiveButtonHeight(CurrentPerformanceTrackRowHeight)
                contentPanel.RowStyles(1).SizeType = SizeType.Absolute
                contentPanel.RowStyles(1).Height = ScaleLiveButtonHeight(CurrentPerformancePositionRowHeight)
                contentPanel.RowStyles(2).SizeType = SizeType.Absolute
                contentPanel.RowStyles(2).Height = ScaleLiveButtonHeight(CurrentPerformanceSliderRowHeight)
                contentPanel.RowStyles(3).SizeType = SizeType.Absolute
                contentPanel.RowStyles(3).Height = ScaleLiveButtonHeight(CurrentPerformanceKeyRowHeight)
                contentPanel.RowStyles(4).SizeType = SizeType.Absolute
                contentPanel.RowStyles(4).Height = ScaleLiveButtonHeight(CurrentPerformanceTempoRowHeight)
                contentPanel.RowStyles(5).SizeType = SizeType.Absolute
                contentPanel.RowStyles(5).Height = ScaleLiveButtonHeight(CurrentPerformancePlaybackRowHeight)
                ' Padding is added only when the content panel sits directly inside a GroupBox;
                ' any other parent is left as it is.
                Dim contentGroupBox = TryCast(contentPanel.Parent, GroupBox)
                If contentGroupBox IsNot Nothing Then
                    contentGroupBox.Padding = New Padding(ScaleLiveButtonPadding(10))
                End If
            End If
            ' Filling the row with AutoSize off makes the label take the scaled row height set
            ' above, and MiddleLeft centres its text vertically within that height.
            lblTrack.Dock = DockStyle.Fill
            lblTrack.AutoSize = False
            lblTrack.TextAlign = ContentAlignment.MiddleLeft
            lblTrack.Font = New System.Drawing.Font("Arial Narrow", ScaleLiveButtonFontSize(11.5F), FontStyle.Regular)
            lblTrack.Padding = New Padding(0)
            lblTrack.Margin = New Padding(0)
            If lblPosition IsNot Nothing Then
                lblPosition.Dock = DockStyle.Fill
                lblPosition.AutoSize = False
                lblPosition.TextAlign = ContentAlignment.MiddleLeft
                lblPosition.Font = New System.Drawing.Font("Arial Narrow", ScaleLiveButtonFontSize(11.0F), FontStyle.Regular)
                lblPosition.Padding = New Padding(0)
                lblPosition.Margin = New Padding(0)
            End If
            If trkPlaybackPosition IsNot Nothing Then
                trkPlaybackPosition.Dock = DockStyle.Fill
                trkPlaybackPosition.Margin = New Padding(0)
            End If
            ' Reset on every call so that a missing cmdPlay leaves the strip Nothing and every
            ' later step that uses it is skipped.
            playbackButtonsPanel = Nothing
            If cmdPlay IsNot Nothing Then
                playbackButtonsPanel = TryCast(cmdPlay.Parent, FlowLayoutPanel)
            End If
            If playbackButtonsPanel IsNot Nothing Then
                playbackButtonsPanel.Dock = DockStyle.Fill
                ' Left to right with no wrapping and no scrolling keeps all four playback buttons
                ' on a single line.
                playbackButtonsPanel.FlowDirection = FlowDirection.LeftToRight
                playbackButtonsPanel.WrapContents = False
                playbackButtonsPanel.AutoScroll = False
                playbackButtonsPanel.Padding = New Padding(0, ScaleLiveButtonPadding(4), 0, 0)
                playbackButtonsPanel.Margin = New Padding(0)
            End If

            ' The buttons are resized before PerformLayout is called on both panels, so the layout
            ' pass uses the new button sizes.
            ApplySimpleCurrentPerformancePlaybackButtonScaling()
            ApplySimpleCurrentPerformanceAudioAdjustmentButtonsScaling()
            If contentPanel IsNot Nothing AndAlso Not contentPanel.IsDisposed Then
                contentPanel.PerformLayout()
            End If
            If playbackButtonsPanel IsNot Nothing AndAlso Not playbackButtonsPanel.IsDisposed Then
                playbackButtonsPanel.PerformLayout()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives each of the four transport buttons the same scaled size from a base of 100 by 46, with
    ''' scaled margins: 4 on top and bottom, 8 on the right, none on the left.
    ''' </summary>
    Private Sub ApplySimpleCurrentPerformancePlaybackButtonScaling()
        Dim playbackButtons As New List(Of Button) From {
            cmdPlay,
            cmdPause,
            cmdRestart,
            cmdStop
        }

        For Each playbackButton As Button In playbackButtons
            If playbackButton IsNot Nothing AndAlso Not playbackButton.IsDisposed Then
                playbackButton.Width = ScaleLiveButtonWidth(100)
                playbackButton.Height = ScaleLiveButtonHeight(46)
                playbackButton.Margin = New Padding(0, ScaleLiveButtonPadding(4), ScaleLiveButtonPadding(8), ScaleLiveButtonPadding(4))
                playbackButton.Font = New System.Drawing.Font("Arial Narrow", ScaleLiveButtonFontSize(12.0F), FontStyle.Regular)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scales the key and tempo controls by passing each button's parent TableLayoutPanel to the
    ''' row scaling helper. A panel that holds several of these buttons is passed once for each of
    ''' them.
    ''' </summary>
    Private Sub ApplySimpleCurrentPerformanceAudioAdjustmentButtonsScaling()
        Dim allButtons As New List(Of Button) From {
            cmdKeyLower,
            cmdKeyReset,
            cmdKeyHigher,
            cmdTempoSlower,
            cmdTempoReset,
            cmdTempoFaster
        }

        For Each adjustmentButton As Button In allButtons
            If adjustmentButton IsNot Nothing AndAlso Not adjustmentButton.IsDisposed Then
                ' A button whose parent is not a TableLayoutPanel is skipped, and nothing is
                ' scaled for it.
                Dim buttonCell = TryCast(adjustmentButton.Parent, TableLayoutPanel)
                If buttonCell IsNot Nothing Then
                    ApplySimpleCurrentPerformanceAudioAdjustmentRowScaling(buttonCell)
                End If
            End If
        Next
    End Sub
End Class

' Applies the Management theme area to the presenter form's existing controls. The form-wide style
' is applied first, then each named tab, split-panel subtree, group box and grid gets a narrower
' styling call. Each control is null-checked, so controls that do not exist yet are skipped rather
' than failing. Once styling is done, the method refreshes layout scaling, audio and fill-music
' displays, then invalidates the queue tab and its parent so the new colours are painted.
Partial Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so that methods of this class can bind to the timer's events with
    ''' Handles clauses; this method does not use the timers.
    ''' </summary>
    Private WithEvents tmrMiniPlayerTicker As Timer
    Private WithEvents tmrKaraokeAudioDetection As Timer
    Private WithEvents tmrFillMusicStatus As Timer
    Private WithEvents tmrDelayedKaraokeStartForFill As Timer

    ''' <summary>
    ''' Reads palette colours from KaraPlayerThemeManager each time it needs them rather than
    ''' caching them, so calling it again after the theme changes picks up the current palette.
    ''' </summary>
    Private Sub ApplyPresenterThemeToExistingControls()
        ' The whole form is styled first; the later calls then restyle specific subtrees on top of
        ' this form-wide pass.
        KaraPlayerStyleHelper.ApplyFormStyle(Me, KaraPlayerThemeArea.Management)

        ' The queue tab gets only its two colours set directly instead of a tree style, leaving
        ' its child controls to the split-panel passes below.
        If tabQueue IsNot Nothing Then
            tabQueue.BackColor = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management).WindowBackColour
            tabQueue.ForeColor = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management).BodyTextColour
        End If

        If splLiveTop IsNot Nothing Then
            If splLiveTop.Panel1 IsNot Nothing Then
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splLiveTop.Panel1, KaraPlayerThemeArea.Management)
            End If
            If splLiveTop.Panel2 IsNot Nothing Then
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splLiveTop.Panel2, KaraPlayerThemeArea.Management)
            End If
        End If

        If splLiveBottom IsNot Nothing Then
            If splLiveBottom.Panel1 IsNot Nothing Then
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splLiveBottom.Panel1, KaraPlayerThemeArea.Management)
            End If
            If splLiveBottom.Panel2 IsNot Nothing Then
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splLiveBottom.Panel2, KaraPlayerThemeArea.Management)
            End If
        End If

        ' This split container is looked up by name from the form's controls rather than through a
        ' field, and the block is skipped when no control with that name and type is found.
        Dim splPerformanceAndFill As SplitContainer = Me.FindControlByName(Of SplitContainer)(Me, "splLivePerformanceAndFill")
        If splPerformanceAndFill IsNot Nothing Then
            If splPerformanceAndFill.Panel1 IsNot Nothing Then
                ' The panel background is set before the tree style runs, so the panel has the
                ' palette window colour even if the tree style leaves it unchanged.
                splPerformanceAndFill.Panel1.BackColor = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management).WindowBackColour
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splPerformanceAndFill.Panel1, KaraPlayerThemeArea.Management)
                ' Only direct GroupBox children of the panel get the extra group-box styling and a
                ' repaint; group boxes nested deeper receive only the tree style applied to the
                ' panel.
                For Each childControl As Control In splPerformanceAndFill.Panel1.Controls
                    Dim grp As GroupBox = TryCast(childControl, GroupBox)
                    If grp IsNot Nothing Then
                        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grp, KaraPlayerThemeArea.Management)
                        KaraPlayerStyleHelper.ApplyGroupBoxStyle(grp, KaraPlayerThemeArea.Management)
                        grp.Invalidate()
                    End If
                Next
            End If
            ' Mirrors the Panel1 handling so both sides of the split end up with the same
            ' background and group-box treatment.
            If splPerformanceAndFill.Panel2 IsNot Nothing Then
                splPerformanceAndFill.Panel2.BackColor = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management).WindowBackColour
                KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splPerformanceAndFill.Panel2, KaraPlayerThemeArea.Management)
                For Each childControl As Control In splPerformanceAndFill.Panel2.Controls
                    Dim grp As GroupBox = TryCast(childControl, GroupBox)
                    If grp IsNot Nothing Then
                        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grp, KaraPlayerThemeArea.Management)
                        KaraPlayerStyleHelper.ApplyGroupBoxStyle(grp, KaraPlayerThemeArea.Management)
                        grp.Invalidate()
                    End If
                Next
            End If
            ' Any exception raised while setting the container's own colour is discarded, so the
            ' remaining controls are still styled.
            Try
                splPerformanceAndFill.BackColor = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management).WindowBackColour
            Catch ex As Exception
            End Try
            splPerformanceAndFill.Invalidate()
        End If

        If grdLiveSearchResults IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdLiveSearchResults, KaraPlayerThemeArea.Management)
        End If

        If grpSingerQueue IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpSingerQueue, KaraPlayerThemeArea.Management)
            KaraPlayerStyleHelper.ApplyGroupBoxStyle(grpSingerQueue, KaraPlayerThemeArea.Management)
            grpSingerQueue.Invalidate()
        End If

        If grdSingerQueue IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdSingerQueue, KaraPlayerThemeArea.Management)
            ' Header visual styles are turned off because WinForms otherwise draws column headers
            ' with the system style and ignores ColumnHeadersDefaultCellStyle colours.
            grdSingerQueue.EnableHeadersVisualStyles = False
            ' Header colours follow the grid's cell colours. Color.Empty means the cell style has
            ' no colour of its own, so the grid's BackgroundColor or ForeColor is used instead.
            ' For example, an unset cell back colour makes the headers take the grid background.
            Dim headerBackColour As Color = grdSingerQueue.DefaultCellStyle.BackColor
            If headerBackColour.IsEmpty Then
                headerBackColour = grdSingerQueue.BackgroundColor
            End If
            Dim headerForeColour As Color = grdSingerQueue.DefaultCellStyle.ForeColor
            If headerForeColour.IsEmpty Then
                headerForeColour = grdSingerQueue.ForeColor
            End If
            grdSingerQueue.ColumnHeadersDefaultCellStyle.BackColor = headerBackColour
            grdSingerQueue.ColumnHeadersDefaultCellStyle.ForeColor = headerForeColour
            ' Selection colours are set equal to the normal header colours so that a selected
            ' column's header does not change colour.
            grdSingerQueue.ColumnHeadersDefaultCellStyle.SelectionBackColor = headerBackColour
            grdSingerQueue.ColumnHeadersDefaultCellStyle.SelectionForeColor = headerForeColour
            ' Runs after the grid and header colours are set, so its row formatting is applied on
            ' top of them and is not overwritten by this method.
            ApplyMissingQueueFileRowFormatting()
            grdSingerQueue.Invalidate()
        End If

        If tabLibrary IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabLibrary, KaraPlayerThemeArea.Management)
        End If
        If tabAudience IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabAudience, KaraPlayerThemeArea.Management)
        End If
        If tabFillMusic IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabFillMusic, KaraPlayerThemeArea.Management)
        End If
        ' The fill-music group boxes each get both the tree style and the group-box style, the
        ' same pairing used for the singer queue group box.
        If grpFillMusicSettings IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpFillMusicSettings, KaraPlayerThemeArea.Management)
            KaraPlayerStyleHelper.ApplyGroupBoxStyle(grpFillMusicSettings, KaraPlayerThemeArea.Management)
        End If
        If grpFillMusicCurrentPlaylist IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpFillMusicCurrentPlaylist, KaraPlayerThemeArea.Management)
            KaraPlayerStyleHelper.ApplyGroupBoxStyle(grpFillMusicCurrentPlaylist, KaraPlayerThemeArea.Management)
        End If
        If grpFillMusicFolderTracks IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpFillMusicFolderTracks, KaraPlayerThemeArea.Management)
            KaraPlayerStyleHelper.ApplyGroupBoxStyle(grpFillMusicFolderTracks, KaraPlayerThemeArea.Management)
        End If
        If grpFillMusicSavedPlaylists IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpFillMusicSavedPlaylists, KaraPlayerThemeArea.Management)
            KaraPlayerStyleHelper.ApplyGroupBoxStyle(grpFillMusicSavedPlaylists, KaraPlayerThemeArea.Management)
        End If
        ' The grids get only ApplyGridVisualStyleOnly and none of the singer queue's header colour
        ' handling.
        If grdFillMusicCurrentPlaylist IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdFillMusicCurrentPlaylist, KaraPlayerThemeArea.Management)
        End If
        If grdFillMusicFolderTracks IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdFillMusicFolderTracks, KaraPlayerThemeArea.Management)
        End If
        If grdFillMusicSavedPlaylists IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdFillMusicSavedPlaylists, KaraPlayerThemeArea.Management)
        End If
        If tabSingerManagement IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabSingerManagement, KaraPlayerThemeArea.Management)
        End If
        If grdSingerManagementSingers IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdSingerManagementSingers, KaraPlayerThemeArea.Management)
        End If
        If tabRepertoireManagement IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabRepertoireManagement, KaraPlayerThemeArea.Management)
        End If
        If grdRepertoireManagementSingers IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdRepertoireManagementSingers, KaraPlayerThemeArea.Management)
        End If
        If grdRepertoireManagementSongs IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdRepertoireManagementSongs, KaraPlayerThemeArea.Management)
        End If
        If tabOnlineRequests IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabOnlineRequests, KaraPlayerThemeArea.Management)
            ' The open/close button text is refreshed together with the tab's styling.
            UpdateOnlineRequestsOpenCloseButtonText()
        End If
        If grdOnlineRequests IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdOnlineRequests, KaraPlayerThemeArea.Management)
        End If
        If tabSongbook IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabSongbook, KaraPlayerThemeArea.Management)
        End If
        If tabVenueManagement IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabVenueManagement, KaraPlayerThemeArea.Management)
        End If
        If grdVenueManagementVenues IsNot Nothing Then
            KaraPlayerStyleHelper.ApplyGridVisualStyleOnly(grdVenueManagementVenues, KaraPlayerThemeArea.Management)
        End If
        If tabSettings IsNot Nothing Then
            KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(tabSettings, KaraPlayerThemeArea.Management)
        End If

        ' Layout scaling and the audio and fill-music displays are refreshed after all colours are
        ' applied, so the text and sizes they set are shown against the themed controls.
        ApplySimpleCurrentPerformanceContentLayoutScaling()
        UpdateAudioAdjustmentDisplay()
        UpdateLiveFillMusicStatus()

        ' The queue tab is invalidated, and its parent as well when it has one, so areas around
        ' the tab are repainted in the new colours too.
        If tabQueue IsNot Nothing Then
            tabQueue.Invalidate()
        End If
        If tabQueue IsNot Nothing AndAlso tabQueue.Parent IsNot Nothing Then
            tabQueue.Parent.Invalidate()
        End If
    End Sub
End Class

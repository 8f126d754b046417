Imports System.Collections.Concurrent
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports System.Xml.Serialization

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

#Region "Main Tab Highlighting And Resize Fitting"

    Private Sub HideMenuBarsInControlTree(ParentControl As Control)

        If ParentControl Is Nothing Then Exit Sub

        ' -------------------------------------------------------------
        ' Hides any fixed menu bars that are sitting inside tab pages.
        ' The designer-defined tab controls are deliberately left
        ' chrome-free and content-led, so unwanted in-page menu bars
        ' must be suppressed at runtime rather than silently reappearing.
        ' -------------------------------------------------------------

        For Each ChildControl As Control In ParentControl.Controls
            If TypeOf ChildControl Is MenuStrip Then
                ChildControl.Visible = False
                ChildControl.Enabled = False
            End If
            ' Recursion reaches menu bars nested in containers at any depth.
            If ChildControl.HasChildren Then
                HideMenuBarsInControlTree(ChildControl)
            End If
        Next

    End Sub

    Private Sub ConfigureMainTabHighlighting()

        If MainTabHighlightingConfigured Then Exit Sub

        Dim MainTabControl As TabControl
        MainTabControl = TryCast(tabQueue.Parent, TabControl)

        If MainTabControl Is Nothing Then Exit Sub

        ' The flag is set only after the parent TabControl is found, so an early call can be
        ' retried later. Once set, the handlers below are never attached twice.
        MainTabHighlightingConfigured = True

        ' Existing fixed tabs configured in the visual designer.
        ' The Live tab is renamed at runtime for stage/presentation prominence.
        tabQueue.Text = "★    LIVE    ★"

        ' Normal tab sizing: each header takes the width of its caption.
        ' Multiline is disabled so the headers stay on a single row.
        MainTabControl.SizeMode = TabSizeMode.Normal
        MainTabControl.Multiline = False
        MainTabControl.ShowToolTips = True
        ' With OwnerDrawFixed, all header painting, including the Live and flash colours, happens
        ' in MainTabControl_DrawItem.
        MainTabControl.DrawMode = TabDrawMode.OwnerDrawFixed

        ' This Padding value provides room around the rectangles drawn in
        ' DrawItem, so adjacent tab rectangles stay visibly separate.
        MainTabControl.Padding = New Point(6, 3)

        AddHandler MainTabControl.DrawItem, AddressOf MainTabControl_DrawItem
        AddHandler MainTabControl.SelectedIndexChanged, AddressOf MainTabControl_SelectedIndexChangedForOnlineRequestsFlash
        AddHandler MainTabControl.Resize, AddressOf MainTabControl_ResizeFitHeaders

        ' The baseline is captured as family, size and style, before the first fit replaces
        ' MainTabControl.Font. Every later fit restarts from this size, so the headers can grow
        ' back when the window widens rather than only ever shrinking.
        MainTabHeaderBaselineFontFamily = MainTabControl.Font.FontFamily.Name
        MainTabHeaderBaselineFontSize = MainTabControl.Font.Size
        MainTabHeaderBaselineFontStyle = MainTabControl.Font.Style
        FitMainTabHeadersToAvailableWidth(MainTabControl)

        ' Force a clean redraw of the owner-drawn headers.
        MainTabControl.Invalidate()


    End Sub

    Private Sub ApplyPresenterWorkingAreaBounds()

        ' -------------------------------------------------------------------------
        ' Applies the current monitor's working-area bounds to MaximizedBounds.
        ' This avoids Windows' own temporary screen clip when the KaraPlayer
        ' window is maximised. In a multi-monitor setup, the value is recalculated
        ' each time the presenter screen is shown, so moving KaraPlayer to another
        ' screen and maximising it again will use that screen's working area.
        ' -------------------------------------------------------------------------

        Dim CurrentScreen As Screen
        CurrentScreen = Screen.FromControl(Me)

        If CurrentScreen IsNot Nothing Then
            MaximizedBounds = CurrentScreen.WorkingArea
        End If

    End Sub

    Private Sub MainTabControl_ResizeFitHeaders(sender As Object, e As EventArgs)

        FitMainTabHeadersToAvailableWidth(TryCast(sender, TabControl))

    End Sub

    Private Sub FitMainTabHeadersToAvailableWidth(MainTabControl As TabControl)

        ' Changing the control's Font or captions below can raise Resize again while fitting is
        ' under way; this flag turns that nested call into a no-op instead of recursion.
        If MainTabHeaderFitInProgress Then Exit Sub
        If MainTabControl Is Nothing Then Exit Sub
        If MainTabControl.IsDisposed Then Exit Sub
        If MainTabControl.TabPages.Count = 0 Then Exit Sub
        ' A zero client width, as when the window is minimised, would otherwise drive the font
        ' straight down to the 9 pt floor.
        If Not MainTabControl.ClientSize.Width > 0 Then Exit Sub

        MainTabHeaderFitInProgress = True

        Try

            Dim HeaderFontSize As Single
            HeaderFontSize = MainTabHeaderBaselineFontSize

            ' Temporarily show full captions while measuring. The baseline font
            ' is the ordinary window/tab font; it only steps down when the
            ' available width genuinely requires it.
            ApplyMainTabHeaderCaptions(MainTabControl, False)

            ' Steps down 0.5 pt at a time until the strip fits. A baseline of 12 tries 12, 11.5,
            ' 11 and so on; 9 is used whenever nothing above it fits, without being measured. A
            ' baseline at or below 9 is never measured and is used as it stands.
            Do While HeaderFontSize > 9.0F

                Using MeasuredFont As New Font(MainTabHeaderBaselineFontFamily,
                                               HeaderFontSize,
                                               MainTabHeaderBaselineFontStyle,
                                               GraphicsUnit.Point)

                    ' Required width is 24 plus, for each tab, its caption width plus 18. With ten
                    ' tabs that is 24 + 180 + the summed caption widths, compared against the
                    ' control's client width.
                    If MeasureMainTabStripWidth(MainTabControl, MeasuredFont, 24, 18) <= MainTabControl.ClientSize.Width Then
                        Exit Do
                    End If

                End Using

                HeaderFontSize = Math.Max(9.0F, HeaderFontSize - 0.5F)

            Loop

            Dim NewHeaderFont As Font
            NewHeaderFont = New Font(MainTabHeaderBaselineFontFamily,
                                     HeaderFontSize,
                                     MainTabHeaderBaselineFontStyle,
                                     GraphicsUnit.Point)

            ' Compact captions are used when the full captions still do not fit at the chosen size.
            If MeasureMainTabStripWidth(MainTabControl, NewHeaderFont, 24, 18) > MainTabControl.ClientSize.Width Then
                ApplyMainTabHeaderCaptions(MainTabControl, True)
            End If

            ' The new font is assigned before the previous fitted font is disposed, because the
            ' control still references the old one until the swap. The baseline font itself is
            ' never disposed here; only fonts this method created are.
            Dim PreviousHeaderFont As Font
            PreviousHeaderFont = MainTabHeaderFittedFont
            MainTabHeaderFittedFont = NewHeaderFont
            MainTabControl.Font = NewHeaderFont

            If PreviousHeaderFont IsNot Nothing Then
                PreviousHeaderFont.Dispose()
            End If

            MainTabControl.Invalidate()

        Finally

            MainTabHeaderFitInProgress = False

        End Try

    End Sub

    Private Function MeasureMainTabStripWidth(MainTabControl As TabControl, HeaderFont As Font, SafetyWidth As Integer, CellHorizontalInset As Integer) As Integer

        Dim RequiredWidth As Integer
        RequiredWidth = SafetyWidth

        For Each TabPage As TabPage In MainTabControl.TabPages

            RequiredWidth += TextRenderer.MeasureText(TabPage.Text, HeaderFont, Size.Empty, TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width + CellHorizontalInset

        Next

        Return RequiredWidth

    End Function

    Private Sub ApplyMainTabHeaderCaptions(MainTabControl As TabControl, UseCompactCaptions As Boolean)

        tabQueue.Text = If(UseCompactCaptions, "★ LIVE ★", "★    LIVE    ★")
        tabFillMusic.Text = "Fill Music"
        ' A pending count prefixes the caption, so 3 requests gives "(3) Online Requests" or "(3)
        ' Requests".
        tabOnlineRequests.Text = If(MainTabOnlineRequestCount > 0, "(" & MainTabOnlineRequestCount.ToString() & ") " & If(UseCompactCaptions, "Requests", "Online Requests"), If(UseCompactCaptions, "Requests", "Online Requests"))
        tabAudience.Text = If(UseCompactCaptions, "Audience", "Audience Screen")
        tabRepertoireManagement.Text = If(UseCompactCaptions, "Repertoire", "Repertoire Management")
        tabSingerManagement.Text = If(UseCompactCaptions, "Singers", "Singer Management")
        tabSongbook.Text = "Songbook"
        tabVenueManagement.Text = If(UseCompactCaptions, "Venues", "Venue Management")
        tabLibrary.Text = "Library"
        tabSettings.Text = "Settings"

        ' Tooltips always carry the full names, so compact captions can still be identified on
        ' hover.
        tabQueue.ToolTipText = "Live"
        tabFillMusic.ToolTipText = "Fill Music"
        tabOnlineRequests.ToolTipText = "Online Requests"
        tabAudience.ToolTipText = "Audience Screen"
        tabRepertoireManagement.ToolTipText = "Repertoire Management"
        tabSingerManagement.ToolTipText = "Singer Management"
        tabSongbook.ToolTipText = "Songbook"
        tabVenueManagement.ToolTipText = "Venue Management"
        tabLibrary.ToolTipText = "Library"
        tabSettings.ToolTipText = "Settings"

    End Sub

    Private Sub MainTabControl_DrawItem(sender As Object, e As DrawItemEventArgs)

        Dim MainTabControl As TabControl
        MainTabControl = TryCast(sender, TabControl)

        If MainTabControl Is Nothing Then Exit Sub
        ' DrawItem can be raised with an index that no longer matches the page collection, so
        ' out-of-range indexes are ignored.
        If e.Index < 0 Then Exit Sub
        If e.Index >= MainTabControl.TabPages.Count Then Exit Sub

        Dim CurrentTabPage As TabPage
        CurrentTabPage = MainTabControl.TabPages(e.Index)

        Dim IsLiveTab As Boolean
        IsLiveTab = CurrentTabPage Is tabQueue

        Dim IsOnlineRequestsTab As Boolean
        IsOnlineRequestsTab = CurrentTabPage Is tabOnlineRequests

        Dim IsSelectedTab As Boolean
        IsSelectedTab = MainTabControl.SelectedIndex = e.Index

        Dim TabRectangle As Rectangle
        TabRectangle = MainTabControl.GetTabRect(e.Index)
        ' DrawRectangle paints one pixel beyond the rectangle's width and height, so shrinking by
        ' one pixel keeps the border inside the tab cell.
        TabRectangle.Inflate(-1, -1)

        Dim FillColour As Color
        FillColour = SystemColors.Control

        Dim TextColour As Color
        TextColour = SystemColors.ControlText

        Dim BorderColour As Color
        BorderColour = SystemColors.ControlDark

        Dim TextFont As Font
        TextFont = MainTabControl.Font

        Dim OwnsTextFont As Boolean
        OwnsTextFont = False

        If IsLiveTab Then
            FillColour = Color.Gold
            TextColour = Color.Black
            BorderColour = Color.DarkGoldenrod
        End If

        ' The flash alternates red and gold on each phase, but only while the Requests tab is not
        ' selected. Opening the tab shows the plain selected style.
        If IsOnlineRequestsTab AndAlso OnlineRequestsTabFlashActive AndAlso Not IsSelectedTab Then
            If OnlineRequestsTabFlashPhase Then
                FillColour = Color.Red
                TextColour = Color.White
                BorderColour = Color.DarkRed
            Else
                FillColour = Color.Gold
                TextColour = Color.Black
                BorderColour = Color.DarkGoldenrod
            End If
        End If

        ' Selection overrides both the Live gold and the Requests flash: a selected Live tab turns
        ' orange, and any other selected tab turns white.
        If IsSelectedTab Then
            If IsLiveTab Then
                FillColour = Color.Orange
                TextColour = Color.Black
                BorderColour = Color.Black
            Else
                FillColour = Color.White
                TextColour = SystemColors.ControlText
                BorderColour = Color.Black
            End If
        End If

        Using TabBrush As New SolidBrush(FillColour)
            e.Graphics.FillRectangle(TabBrush, TabRectangle)
        End Using

        Using TabBorderPen As New Pen(BorderColour)
            e.Graphics.DrawRectangle(TabBorderPen, TabRectangle)
        End Using

        TextRenderer.DrawText(e.Graphics, CurrentTabPage.Text, TextFont, TabRectangle, TextColour, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)

        If OwnsTextFont Then
            TextFont.Dispose()
        End If

    End Sub

    Private Sub BuildLiveLayout()

        ' The flag is set before building, so a repeated call never clears and rebuilds tabQueue a
        ' second time.
        If LiveLayoutBuilt Then Exit Sub

        LiveLayoutBuilt = True

        tabQueue.SuspendLayout()
        ' Any controls placed on the Live tab in the designer are discarded here; the split layout
        ' replaces them entirely.
        tabQueue.Controls.Clear()
        tabQueue.Padding = New Padding(6)

        ' Layout: splLiveMain divides top and bottom. The top half holds the current performance
        ' and song search; the bottom half holds the singer queue and tools, and the mini player.
        splLiveMain = New SplitContainer() With {
            .Name = "splLiveMain",
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .SplitterWidth = 6,
            .IsSplitterFixed = False
        }

        splLiveTop = New SplitContainer() With {
            .Name = "splLiveTop",
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .SplitterWidth = 6,
            .IsSplitterFixed = False
        }

        splLiveBottom = New SplitContainer() With {
            .Name = "splLiveBottom",
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .SplitterWidth = 6,
            .IsSplitterFixed = False
        }

        ' NOTE:
        ' SplitterDistance, Panel1MinSize, Panel2MinSize and
        ' Panel1Collapsed are deliberately not assigned here, because
        ' the current control size may not yet permit the move.

        splLiveMain.Panel1.Controls.Add(splLiveTop)
        splLiveMain.Panel2.Controls.Add(splLiveBottom)

        tabQueue.Controls.Add(splLiveMain)

        BuildCurrentPerformancePanel(splLiveTop.Panel1)
        BuildSongSearchPanel(splLiveTop.Panel2)
        BuildSingerQueueAndToolsPanel(splLiveBottom.Panel1)
        BuildMiniPlayerPanel(splLiveBottom.Panel2)

        ' Styling runs after the panels are built so that every child control they add is styled
        ' too.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splLiveTop.Panel1, KaraPlayerThemeArea.Management)
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splLiveTop.Panel2, KaraPlayerThemeArea.Management)
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splLiveBottom.Panel1, KaraPlayerThemeArea.Management)
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(splLiveBottom.Panel2, KaraPlayerThemeArea.Management)

        tabQueue.ResumeLayout(True)

    End Sub

    Private Sub PrepareLiveButton(ButtonControl As Button,
                                  ButtonText As String)

        ButtonControl.Text = ButtonText
        ' Base sizes of 100 by 46, margins of 4 and 8, and a 12 pt font are passed through the
        ' scaling helpers rather than applied directly.
        ButtonControl.Width = ScaleLiveButtonWidth(100)
        ButtonControl.Height = ScaleLiveButtonHeight(46)
        ButtonControl.Margin = New Padding(0, ScaleLiveButtonPadding(4), ScaleLiveButtonPadding(8), ScaleLiveButtonPadding(4))
        ButtonControl.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(12.0F), FontStyle.Regular)

    End Sub

    Private Sub frmPresenter_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' The closing tidy-up still runs on this path; only the show prompt is skipped, and the
        ' show is left exactly as it is.
        If AllowApplicationCloseWithoutShowPrompt Then

            ' The user has already made the application-level decision
            ' to close KaraPlayer completely.
            ' Skip the current-show prompt entirely.

            CancelPreparedFillHandover(True)
            SaveLiveLayoutSettings()

            DisposeAudio()
            DisposeFillMusic()

            Exit Sub

        End If

        ' Any exception during closing cancels the close and reports it, so the window stays open
        ' rather than exiting halfway through the tidy-up.
        Try

            ' If there is an open show, ask the decisive handover
            ' question before anything else happens.

            If CurrentShowID > 0 Then

                Dim ActiveSingerCount As Integer

                ' The count is read before the prompt so the host sees how many singers would be
                ' affected.
                ActiveSingerCount = DatabaseHelper.CountActiveQueueEntries(CurrentShowID)

                Dim ClosePromptMessage As String

                ClosePromptMessage = "A karaoke show is currently open." & System.Environment.NewLine & System.Environment.NewLine & "Venue: " & CurrentVenueName & System.Environment.NewLine & "Active singers in queue: " & ActiveSingerCount.ToString() & System.Environment.NewLine & System.Environment.NewLine & "What would you like to do?"

                Dim CloseChoice As KaraPlayerDialogResult

                CloseChoice = frmKaraPlayerDialog.ShowDialogMessage(Me, "Close KaraPlayer", ClosePromptMessage, "Leave Show Active and Close KaraPlayer", "End Show and Close KaraPlayer", "Return to KaraPlayer", KaraPlayerDialogIcon.Question)

                Select Case CloseChoice

                    Case KaraPlayerDialogResult.PrimaryAction

                        ' Leave the database show active so the show can
                        ' be restored next time KaraPlayer opens.

                        ' Persist the automatic Fill Music remainder
                        ' before the show is left active; otherwise any
                        ' reshuffle would not survive reopening.

                        PersistCurrentFillMusicQueue()

                        ' Any singer still marked as playing must be
                        ' demoted to Interrupted while the show is left
                        ' active; otherwise the queue would wrongly show
                        ' a singer as playing when the show is reopened.

                        DatabaseHelper.InterruptPlayingQueueEntries(CurrentShowID)

                    Case KaraPlayerDialogResult.SecondaryAction

                        ' Preserve Fill Music remainder order for potential
                        ' restoration, then explicitly close the show in
                        ' SQLite so it can no longer be restored later.
                        ' Any online request phone connections remembered
                        ' for requests during this show are deleted too:
                        ' reusing a QR code must not reopen the next session.

                        PersistCurrentFillMusicQueue()
                        ' Phone statuses are removed while the show is still open, and the show is
                        ' closed last.
                        RemoveAllOnlineRequestPhoneStatusesForClosedShow(CurrentShowID)
                        DatabaseHelper.CloseShow(CurrentShowID)

                    ' Returning, or dismissing the dialog, cancels the close before anything else
                    ' runs: layout is not saved and audio stays active.
                    Case Else

                        e.Cancel = True
                        Exit Sub

                End Select

            End If

            ' Save the current live layout
            ' relationships for next time.

            CancelPreparedFillHandover(True)
            SaveLiveLayoutSettings()

            DisposeAudio()
            DisposeFillMusic()

        Catch ex As Exception

            e.Cancel = True

            frmKaraPlayerDialog.ShowError(Me, "Close Error", "KaraPlayer could not complete the closing procedure." & System.Environment.NewLine & System.Environment.NewLine & ex.Message, "OK")

        End Try

    End Sub

#End Region

#Region "Online Server Reachability Monitoring"

    ' Online request service reachability is monitored independently of the
    ' audience display. Internet access is not required for local karaoke
    ' performance.

    Private Sub OnlineServerConnected()

        If Not OnlineConnectionMonitoringEnabled() Then Exit Sub

        ' The offline state is read before Connected() resets it. Closing the warning and updating
        ' the status text then happen only on an offline-to-online transition, not on every
        ' successful check.
        Dim WasOffline As Boolean = OnlineConnectionAlert.IsOffline

        OnlineConnectionAlert.Connected()

        If WasOffline Then

            KaraPlayerDiagnosticsHelper.LogEvent("Online server connection restored; connection-loss warning re-armed.")

            If OnlineConnectionWarning IsNot Nothing AndAlso Not OnlineConnectionWarning.IsDisposed Then
                OnlineConnectionWarning.Close()
            End If

            If lblOnlineRequestsStatus IsNot Nothing Then
                lblOnlineRequestsStatus.Text = "Server connection restored. Request checks will continue automatically."
            End If

            UpdateOnlineRequestsOpenCloseButtonText()

        End If

    End Sub

    Private Function OnlineConnectionMonitoringEnabled() As Boolean

        If IsDisposed OrElse Disposing Then Return False

        If CommercialOnlineV4Configuration.IsDesktopEnabled Then
            Return GetCommercialOnlineV4Coordinator().IsLocallyActivated
        End If

        ' Without the commercial online configuration, monitoring requires a selected venue whose
        ' online requests are active.
        Return CurrentVenueID > 0 AndAlso CurrentVenueOnlineRequestsAreActive()

    End Function

    Private Sub OnlineServerConnectionFailed(ex As Exception)

        ' Only availability failures are treated as the networked request
        ' service being unreachable. Configuration or service-contract errors
        ' are not interpreted as connection loss.

        If TypeOf ex Is HttpRequestException OrElse
           TypeOf ex Is TaskCanceledException Then
            WarnOnlineServerUnavailable()
        End If

    End Sub

    Private Sub WarnOnlineServerUnavailable()

        If Not OnlineConnectionMonitoringEnabled() Then Exit Sub
        ' Show(Me) below needs this window's handle to act as the owner.
        If Not IsHandleCreated Then Exit Sub
        ' The warning is built only when Failed() returns True. The earlier checks come first so
        ' that Failed() is not consulted while monitoring is off or the window has no handle.
        If Not OnlineConnectionAlert.Failed() Then Exit Sub

        KaraPlayerDiagnosticsHelper.LogEvent("Online server unavailable; single connection warning displayed.")

        UpdateOnlineRequestsOpenCloseButtonText()

        If lblOnlineRequestsStatus IsNot Nothing Then
            lblOnlineRequestsStatus.Text = "Not Online — unable to reach the server. Retrying automatically."
        End If

        Dim WarningForm As New Form() With {
            .Text = "Online server connection unavailable",
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(560, 300),
            .MinimumSize = New Size(560, 340),
            .ShowInTaskbar = False,
            .MinimizeBox = False,
            .MaximizeBox = False
        }
        WarningForm.AutoScaleMode = AutoScaleMode.Dpi
        WarningForm.Font = New System.Drawing.Font("Segoe UI", 11.0F)
        WarningForm.Padding = New Padding(18)

        Dim MessageLabel As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "KaraPlayer cannot reach the online server." & System.Environment.NewLine & System.Environment.NewLine &
                    "New requests may be waiting online without appearing here. Check the laptop's Wi-Fi/router or internet connection." & System.Environment.NewLine & System.Environment.NewLine &
                    "Playback will continue. KaraPlayer will retry automatically."
        }

        Dim OkButton As New Button() With {
            .Text = "OK",
            .Dock = DockStyle.Bottom,
            .Height = 42
        }

        Dim PresenterThemePalette As KaraPlayerThemePalette = KaraPlayerThemeManager.GetPalette(KaraPlayerThemeArea.Management)
        WarningForm.BackColor = PresenterThemePalette.WindowBackColour
        MessageLabel.ForeColor = PresenterThemePalette.BodyTextColour
        OkButton.BackColor = PresenterThemePalette.ButtonBackColour
        OkButton.ForeColor = PresenterThemePalette.ButtonTextColour

        AddHandler OkButton.Click, Sub() WarningForm.Close()

        ' Docking is laid out in reverse z-order, so the button, added last, claims the bottom
        ' edge first and the Fill label takes the remaining space.
        WarningForm.Controls.Add(MessageLabel)
        WarningForm.Controls.Add(OkButton)
        WarningForm.AcceptButton = OkButton

        ' Kept so that a later restored connection can close this warning if it is still open.
        OnlineConnectionWarning = WarningForm

        AddHandler WarningForm.FormClosed, Sub()
                                               ' The one and only warning has
                                               ' been acknowledged/closed.
                                           End Sub

        ' Shown modeless so playback and the presenter window keep running while the warning is
        ' open.
        WarningForm.Show(Me)

    End Sub

#End Region

End Class

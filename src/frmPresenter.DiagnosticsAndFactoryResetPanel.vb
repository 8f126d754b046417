' Adds two features to the Presenter form: a text snapshot of show, venue, performance, tab and
' fill-music state for the diagnostics helper, and a Factory Reset group built on the Settings tab
' at runtime. RegisterPresenterDiagnosticsContext passes BuildPresenterDiagnosticsContext to the
' helper as a callback, so the snapshot is built whenever the helper calls it, not at
' registration. BuildFactoryResetSettingsPanelOnSettingsTab creates a group with a three-row
' layout holding an intro label, the reset button and a note. It wires the button to its click
' handler, then runs the settings layout routines so the new group joins them.
Option Explicit On
Option Infer On

Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form


    'KaraPlayer Presenter form.
    ' Main operator interface for singer queue, venues, shows,
    ' CDG playback, fill-music playback, and Audience/Live2 display.    

    'Factory Reset KaraPlayer is a Presenter-form safety tool.
    ' It is placed beside Technical settings

    Private Sub RegisterPresenterDiagnosticsContext()

        'Presenter diagnostics snapshot.
        ' Records safe runtime state for crash reports.
        KaraPlayerDiagnosticsHelper.RegisterContextProvider(AddressOf BuildPresenterDiagnosticsContext)

    End Sub

    ''' <summary>
    ''' Builds one Key=Value line per field, in a fixed order, each ending in a newline, and only
    ''' reads form state. String fields are joined with &amp;, so a Nothing name shows as nothing
    ''' after the equals sign instead of throwing.
    ''' </summary>
    Private Function BuildPresenterDiagnosticsContext() As String

        'Presenter diagnostics snapshot.
        ' No playback, queue, database, or Live2 state is changed.

        Dim sbContext As New StringBuilder()

        sbContext.AppendLine("FormVisible=" & Me.Visible.ToString())
        sbContext.AppendLine("WindowState=" & Me.WindowState.ToString())
        sbContext.AppendLine("CurrentShowID=" & CurrentShowID.ToString())
        sbContext.AppendLine("CurrentVenueID=" & CurrentVenueID.ToString())
        sbContext.AppendLine("CurrentVenueName=" & CurrentVenueName)
        sbContext.AppendLine("CurrentQueueEntryID=" & CurrentQueueEntryID.ToString())
        sbContext.AppendLine("CurrentPerformanceTrackID=" & CurrentPerformanceTrackID.ToString())
        sbContext.AppendLine("CurrentPerformanceSingerID=" & CurrentPerformanceSingerID.ToString())
        sbContext.AppendLine("CurrentPerformanceSinger=" & CurrentPerformanceSinger)
        sbContext.AppendLine("CurrentPerformanceSong=" & CurrentPerformanceSong)
        ' The tab name comes through the guarded helper, so a snapshot taken before the tab
        ' control exists still completes.
        sbContext.AppendLine("SelectedTab=" & GetPresenterDiagnosticsSelectedTabText())
        sbContext.AppendLine("OnlineRequestsTabBuilt=" & OnlineRequestsTabBuilt.ToString())
        sbContext.AppendLine("KaraokePlaybackActive=" & IsKaraokePlaybackActive().ToString())
        sbContext.AppendLine("CurrentFillMusicPath=" & CurrentFillMusicPath)
        sbContext.AppendLine("FillMusicInterruptedResumePending=" & FillMusicInterruptedResumePending.ToString())

        Return sbContext.ToString()

    End Function

    ''' <summary>
    ''' OrElse short-circuits, so SelectedTab is never read on a Nothing tab control, and an empty
    ''' string gives the line "SelectedTab=".
    ''' </summary>
    Private Function GetPresenterDiagnosticsSelectedTabText() As String

        'Diagnostics helper.
        ' This keeps the crash report readable even before tabs are fully built.

        If tabPresenter Is Nothing OrElse tabPresenter.SelectedTab Is Nothing Then
            Return ""
        End If

        Return tabPresenter.SelectedTab.Text

    End Function

    'Factory Reset KaraPlayer placement beside Technical settings.
    Private Sub BuildFactoryResetSettingsPanelOnSettingsTab()


        ' Without the Settings tab there is nowhere to place the group, so the method returns
        ' silently.
        If tabSettings Is Nothing Then Exit Sub

        ' The button field doubles as a built-once flag: after the first build every later call
        ' returns here, so no duplicate group or second Click handler is added.
        If cmdFactoryResetKaraPlayer IsNot Nothing Then Exit Sub

        ' Lets the tab scroll down to the group, which starts at y=700 and may lie below the
        ' visible area.
        tabSettings.AutoScroll = True

        ' The width follows GetSettingsPanelPreferredWidth and the height is fixed at 220. The
        ' font set here is inherited by child controls that set no font of their own.
        Dim grpFactoryReset As New GroupBox With {
            .Name = "grpFactoryResetSettings",
            .Text = "Factory Reset",
            .Location = New Point(8, 700),
            .Size = New Size(GetSettingsPanelPreferredWidth(), 220),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
            .Padding = New Padding(14, 18, 14, 14),
            .Margin = New Padding(8),
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        }

        Dim pnlFactoryReset As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' The first two rows are fixed at 48 and 54 pixels, 102 in all. The note row takes
        ' whatever height is left inside the group.
        pnlFactoryReset.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        pnlFactoryReset.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        pnlFactoryReset.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim lblFactoryResetIntro As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Return KaraPlayer to a blank first-run state. This does not delete karaoke files, music files, backup files, or server files.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Regular),
            .Padding = New Padding(0, 2, 0, 2),
            .Margin = New Padding(0)
        }

        Dim pnlFactoryResetButtons As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .Padding = New Padding(0, 8, 0, 0),
            .Margin = New Padding(0)
        }

        ' Stored in the form field rather than a local, which is what arms the early-exit guard on
        ' later calls.
        cmdFactoryResetKaraPlayer = New Button With {
            .Text = "Factory Reset KaraPlayer",
            .Width = 240,
            .Height = 42,
            .Margin = New Padding(0, 0, 12, 0),
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold)
        }
        AddHandler cmdFactoryResetKaraPlayer.Click, AddressOf cmdFactoryResetKaraPlayer_Click

        pnlFactoryResetButtons.Controls.Add(cmdFactoryResetKaraPlayer)

        Dim lblFactoryResetNote As New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = "Use only when you deliberately want to wipe KaraPlayer's local setup and start again.",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12, FontStyle.Bold),
            .Padding = New Padding(0, 6, 0, 6),
            .Margin = New Padding(0)
        }

        ' Each child goes in column 0, in the row whose style was added in the same position
        ' above.
        pnlFactoryReset.Controls.Add(lblFactoryResetIntro, 0, 0)
        pnlFactoryReset.Controls.Add(pnlFactoryResetButtons, 0, 1)
        pnlFactoryReset.Controls.Add(lblFactoryResetNote, 0, 2)

        grpFactoryReset.Controls.Add(pnlFactoryReset)

        tabSettings.Controls.Add(grpFactoryReset)

        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpFactoryReset,
                                                                 KaraPlayerThemeArea.Management)

        ' Puts the group at the top of the tab's z-order, so other settings panels that overlap it
        ' do not hide it.
        grpFactoryReset.BringToFront()

        ' Ensure the settings panel layout logic is active once the
        ' Factory Reset panel exists.

        EnsureSettingsTabResizeHandler()

        ' Both layout calls come last, so they run with the group already on the tab.
        ShiftSettingsPanelsForAudioOutput()

    End Sub




End Class

' Builds the live "Current Performance" area and keeps its key and tempo controls in step with the
' playing audio. BuildCurrentPerformancePanel places a horizontal SplitContainer in the host. Its
' top half holds the track, position, slider, key row, tempo row and playback buttons, and its
' bottom half holds the live fill music group. The key and tempo buttons change the shared fields
' CurrentPerformanceKeyChange and CurrentPerformanceTempoChange. ApplyCurrentAudioAdjustments then
' pushes those fields to a SoundTouch processing stream, saves them for the current queue entry
' and calls UpdateAudioAdjustmentDisplay, which refreshes the value labels and the enabled state
' of the buttons.
Imports NAudio.Wave
Imports SoundTouch.Net.NAudioSupport

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub BuildCurrentPerformancePanel(ByVal HostPanel As Control)
        ' Share of the usable height (height minus splitter width) given to Panel1, which holds
        ' the current performance group.
        Dim CurrentPerformancePanelSplitRatio As Double = 0.635
        ' Both minimum heights are 40, so the first split is placed only after the container grows
        ' past 40 + 40 + 6 = 86 pixels.
        Dim LiveFillMusicMinimumPanelHeight As Integer = 40
        Dim CurrentPerformanceMinimumPanelHeight As Integer = 40
        ' Captured by the SizeChanged lambda below, so the designed split is applied once for each
        ' build of this panel and never again.
        Dim InitialSplitterDistanceApplied As Boolean = False

        Dim spltMainContainer As SplitContainer = New SplitContainer()
        spltMainContainer.Name = "splLivePerformanceAndFill"
        spltMainContainer.Dock = DockStyle.Fill
        spltMainContainer.Orientation = Orientation.Horizontal
        spltMainContainer.SplitterWidth = 6
        spltMainContainer.IsSplitterFixed = False

        spltMainContainer.Panel1MinSize = LiveFillMusicMinimumPanelHeight
        spltMainContainer.Panel2MinSize = CurrentPerformanceMinimumPanelHeight

        spltMainContainer.Margin = New Padding(0)
        spltMainContainer.Padding = New Padding(0)
        spltMainContainer.BackColor = Color.White
        ' Keeps both panels white whenever the container's back color changes. The reassignment to
        ' White after theme styling raises this handler if styling had changed the color.
        AddHandler spltMainContainer.BackColorChanged,
            Sub()
                spltMainContainer.Panel1.BackColor = Color.White
                spltMainContainer.Panel2.BackColor = Color.White
            End Sub

        Dim grpCurrentPerformance As GroupBox = New GroupBox()
        grpCurrentPerformance.Text = "Current Performance"
        grpCurrentPerformance.Dock = DockStyle.Fill
        ' Inner padding goes through the same scaling helper as the live buttons, so spacing grows
        ' with them.
        grpCurrentPerformance.Padding = New Padding(ScaleLiveButtonPadding(10))
        grpCurrentPerformance.Margin = New Padding(0)

        Dim tlpCurrentPerformanceContent As TableLayoutPanel = New TableLayoutPanel()
        tlpCurrentPerformanceContent.Name = "tlpCurrentPerformanceContent"
        tlpCurrentPerformanceContent.Dock = DockStyle.Fill
        tlpCurrentPerformanceContent.ColumnCount = 1
        ' Six absolute-height rows, scaled like the live buttons. Their order matches the row
        ' indexes 0 to 5 used when the controls are added below.
        tlpCurrentPerformanceContent.RowCount = 6
        tlpCurrentPerformanceContent.Padding = New Padding(0)
        tlpCurrentPerformanceContent.Margin = New Padding(0)

        tlpCurrentPerformanceContent.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleLiveButtonHeight(CurrentPerformanceTrackRowHeight)))
        tlpCurrentPerformanceContent.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleLiveButtonHeight(CurrentPerformancePositionRowHeight)))
        tlpCurrentPerformanceContent.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleLiveButtonHeight(CurrentPerformanceSliderRowHeight)))
        tlpCurrentPerformanceContent.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleLiveButtonHeight(CurrentPerformanceKeyRowHeight)))
        tlpCurrentPerformanceContent.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleLiveButtonHeight(CurrentPerformanceTempoRowHeight)))
        tlpCurrentPerformanceContent.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleLiveButtonHeight(CurrentPerformancePlaybackRowHeight)))

        lblTrack.Dock = DockStyle.Fill
        lblTrack.AutoSize = False
        ' With UseMnemonic off, an ampersand in a track title is shown literally instead of being
        ' read as an accelerator marker.
        lblTrack.UseMnemonic = False
        lblTrack.TextAlign = ContentAlignment.MiddleLeft
        lblTrack.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.5F), FontStyle.Regular)
        lblTrack.Padding = New Padding(0)
        lblTrack.Margin = New Padding(0)

        lblPosition.Dock = DockStyle.Fill
        lblPosition.AutoSize = False
        lblPosition.UseMnemonic = False
        lblPosition.TextAlign = ContentAlignment.MiddleLeft
        lblPosition.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.0F), FontStyle.Regular)
        lblPosition.Padding = New Padding(0)
        lblPosition.Margin = New Padding(0)

        ' The slider runs from 0 to PlaybackPositionMaximum. It starts disabled and out of the tab
        ' order, and only the mouse and scroll handlers wired here react to it.
        trkPlaybackPosition = New TrackBar()
        trkPlaybackPosition.Dock = DockStyle.Fill
        trkPlaybackPosition.Minimum = 0
        trkPlaybackPosition.Maximum = PlaybackPositionMaximum
        trkPlaybackPosition.Value = 0
        trkPlaybackPosition.SmallChange = 1
        trkPlaybackPosition.LargeChange = 20
        trkPlaybackPosition.TickStyle = TickStyle.None
        trkPlaybackPosition.Enabled = False
        trkPlaybackPosition.TabStop = False
        trkPlaybackPosition.Margin = New Padding(0)
        AddHandler trkPlaybackPosition.MouseDown, AddressOf trkPlaybackPosition_MouseDown
        AddHandler trkPlaybackPosition.MouseUp, AddressOf trkPlaybackPosition_MouseUp
        AddHandler trkPlaybackPosition.Scroll, AddressOf trkPlaybackPosition_Scroll

        '---| Key and Tempo Adjustment Rows |--
        lblKeyChangeValue = New Label()
        ' The value labels and the six buttons are created here as form fields, before the rows
        ' are built. BuildAudioAdjustmentRow styles and places them, and
        ' UpdateAudioAdjustmentDisplay later reads them through these fields.
        lblTempoChangeValue = New Label()

        cmdKeyLower = New Button()
        cmdKeyReset = New Button()
        cmdKeyHigher = New Button()
        cmdTempoSlower = New Button()
        cmdTempoReset = New Button()
        cmdTempoFaster = New Button()

        ' The caption strings are display text only. The real step sizes come from the click
        ' handlers, for example TempoChangeStep for tempo.
        Dim tlpKeyAdjustmentRow As TableLayoutPanel = BuildAudioAdjustmentRow("Key:", lblKeyChangeValue, cmdKeyLower, "-1", cmdKeyReset, "0", cmdKeyHigher, "+1")
        Dim tlpTempoAdjustmentRow As TableLayoutPanel = BuildAudioAdjustmentRow("Tempo:", lblTempoChangeValue, cmdTempoSlower, "-5%", cmdTempoReset, "0", cmdTempoFaster, "+5%")

        ' Handlers are attached after the rows are built, so styling inside the builder cannot
        ' fire them.
        AddHandler cmdKeyLower.Click, AddressOf cmdKeyLower_Click
        AddHandler cmdKeyReset.Click, AddressOf cmdKeyReset_Click
        AddHandler cmdKeyHigher.Click, AddressOf cmdKeyHigher_Click

        AddHandler cmdTempoSlower.Click, AddressOf cmdTempoSlower_Click
        AddHandler cmdTempoReset.Click, AddressOf cmdTempoReset_Click
        AddHandler cmdTempoFaster.Click, AddressOf cmdTempoFaster_Click

        '---| Playback Control Buttons |--
        Dim flpPerformanceControls As FlowLayoutPanel = New FlowLayoutPanel()
        ' Wrapping is off, so the four playback buttons stay on one line and are clipped rather
        ' than wrapped when the panel is narrow.
        flpPerformanceControls.Dock = DockStyle.Fill
        flpPerformanceControls.FlowDirection = FlowDirection.LeftToRight
        flpPerformanceControls.WrapContents = False
        flpPerformanceControls.AutoSize = False
        flpPerformanceControls.AutoScroll = False
        flpPerformanceControls.Padding = New Padding(0, ScaleLiveButtonPadding(4), 0, 0)
        flpPerformanceControls.Margin = New Padding(0)

        ' The shared live-button helper styles the existing cmdPlay, cmdPause, cmdRestart and
        ' cmdStop fields with their captions.
        PrepareLiveButton(cmdPlay, "Play")
        PrepareLiveButton(cmdPause, "Pause")
        PrepareLiveButton(cmdRestart, "Restart")
        PrepareLiveButton(cmdStop, "Stop")

        ' Restart starts disabled while the other three keep whatever state PrepareLiveButton
        ' leaves them in.
        cmdRestart.Enabled = False

        flpPerformanceControls.Controls.Add(cmdPlay)
        flpPerformanceControls.Controls.Add(cmdPause)
        flpPerformanceControls.Controls.Add(cmdRestart)
        flpPerformanceControls.Controls.Add(cmdStop)

        '---| Current Performance Layout |--
        tlpCurrentPerformanceContent.Controls.Add(lblTrack, 0, 0)
        ' Each control's row index matches the row style with the same position in RowStyles.
        tlpCurrentPerformanceContent.Controls.Add(lblPosition, 0, 1)
        tlpCurrentPerformanceContent.Controls.Add(trkPlaybackPosition, 0, 2)
        tlpCurrentPerformanceContent.Controls.Add(tlpKeyAdjustmentRow, 0, 3)
        tlpCurrentPerformanceContent.Controls.Add(tlpTempoAdjustmentRow, 0, 4)
        tlpCurrentPerformanceContent.Controls.Add(flpPerformanceControls, 0, 5)

        grpCurrentPerformance.Controls.Add(tlpCurrentPerformanceContent)

        ' Content scaling is recomputed every time the group box is resized.
        AddHandler grpCurrentPerformance.SizeChanged,
        Sub(sender As Object, e As EventArgs)
            ApplySimpleCurrentPerformanceContentLayoutScaling()
        End Sub

        '---| Live Fill Music Panel |--
        Dim grpLiveFillMusic As GroupBox = BuildLiveFillMusicPanel()
        ' The fill music group is built by its own method and only docked and placed here.
        grpLiveFillMusic.Dock = DockStyle.Fill
        grpLiveFillMusic.Margin = New Padding(0)

        '---| Assemble Main Container |--
        spltMainContainer.Panel1.Controls.Add(grpCurrentPerformance)
        ' Controls go into the host before styling, so each tree-style call walks the fully
        ' assembled hierarchy.
        spltMainContainer.Panel2.Controls.Add(grpLiveFillMusic)
        HostPanel.Controls.Add(spltMainContainer)

        '---| Apply Live Panel Theme Styling |--
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(HostPanel, KaraPlayerThemeArea.Management)
        ' Each panel and group is also styled on its own, after the host-level pass.
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(spltMainContainer.Panel1, KaraPlayerThemeArea.Management)
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(spltMainContainer.Panel2, KaraPlayerThemeArea.Management)
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpCurrentPerformance, KaraPlayerThemeArea.Management)
        KaraPlayerStyleHelper.ApplySafePresenterControlTreeStyle(grpLiveFillMusic, KaraPlayerThemeArea.Management)

        ' Group box styling runs after the tree passes, so any group box property those passes
        ' also set ends up with the group box style.
        KaraPlayerStyleHelper.ApplyGroupBoxStyle(grpCurrentPerformance, KaraPlayerThemeArea.Management)
        KaraPlayerStyleHelper.ApplyGroupBoxStyle(grpLiveFillMusic, KaraPlayerThemeArea.Management)

        ' Reasserted after styling, so the container and, through the BackColorChanged handler,
        ' both panels end up white.
        spltMainContainer.BackColor = Color.White
        ' First scaling pass, at whatever size the controls have right now.
        ApplySimpleCurrentPerformanceContentLayoutScaling()

        AddHandler spltMainContainer.SizeChanged,
            Sub()
                ' The first usable size places the splitter at the designed share, once; later
                ' sizes keep what the host has dragged.
                If Not InitialSplitterDistanceApplied AndAlso spltMainContainer.Height > LiveFillMusicMinimumPanelHeight + CurrentPerformanceMinimumPanelHeight + spltMainContainer.SplitterWidth Then
                    InitialSplitterDistanceApplied = True
                    ' Example: a height of 406 with a 6-pixel splitter gives (406 - 6) * 0.635 =
                    ' 254 pixels for Panel1, leaving 146 for Panel2.
                    spltMainContainer.SplitterDistance = CInt((spltMainContainer.Height - spltMainContainer.SplitterWidth) * CurrentPerformancePanelSplitRatio)
                End If
                ApplySimpleCurrentPerformanceContentLayoutScaling()
            End Sub

        ' If the form already has a handle, one more scaling pass is queued so it runs after
        ' pending layout. Any exception from queuing is ignored, and the SizeChanged handlers
        ' still cover later sizes.
        Try
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(
                               Sub()
                                   ApplySimpleCurrentPerformanceContentLayoutScaling()
                               End Sub))
            End If
        Catch
        End Try

        ' Sets the initial value text and button states, which stay disabled until an MP3 reader
        ' or a complete MP4 pipeline exists.
        UpdateAudioAdjustmentDisplay()
        UpdateLiveFillMusicStatus()
    End Sub

    ''' <summary>
    ''' Returns a six-column row: description, value label, then decrease, reset and increase
    ''' buttons. The last, percent-sized column stays empty and absorbs the spare width. The caller
    ''' creates the value label and buttons so that it keeps references to them.
    ''' </summary>
    Private Function BuildAudioAdjustmentRow(ByVal DescriptionText As String, ByVal ValueLabel As Label, ByVal DecreaseButton As Button, ByVal DecreaseButtonText As String, ByVal ResetButton As Button, ByVal ResetButtonText As String, ByVal IncreaseButton As Button, ByVal IncreaseButtonText As String) As TableLayoutPanel
        Dim tlpAudioAdjustmentRow As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }

        ' These column widths are fixed pixel values and do not go through the scaling helpers,
        ' unlike the button margins and fonts.
        tlpAudioAdjustmentRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72.0F))
        tlpAudioAdjustmentRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58.0F))
        tlpAudioAdjustmentRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 99.0F))
        tlpAudioAdjustmentRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 99.0F))
        tlpAudioAdjustmentRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 99.0F))
        tlpAudioAdjustmentRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        tlpAudioAdjustmentRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim lblAudioAdjustmentDescription As Label = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .Text = DescriptionText,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Arial Narrow", 12.0F, FontStyle.Bold)
        }

        ' The value label's 12-point bold font is fixed and unscaled, matching the description
        ' label.
        ValueLabel.Dock = DockStyle.Fill
        ValueLabel.AutoSize = False
        ValueLabel.TextAlign = ContentAlignment.MiddleCenter
        ValueLabel.Font = New Font("Arial Narrow", 12.0F, FontStyle.Bold)

        PrepareAudioAdjustmentButton(DecreaseButton, DecreaseButtonText)
        PrepareAudioAdjustmentButton(ResetButton, ResetButtonText)
        PrepareAudioAdjustmentButton(IncreaseButton, IncreaseButtonText)

        tlpAudioAdjustmentRow.Controls.Add(lblAudioAdjustmentDescription, 0, 0)

        tlpAudioAdjustmentRow.Controls.Add(ValueLabel, 1, 0)
        tlpAudioAdjustmentRow.Controls.Add(DecreaseButton, 2, 0)
        tlpAudioAdjustmentRow.Controls.Add(ResetButton, 3, 0)
        tlpAudioAdjustmentRow.Controls.Add(IncreaseButton, 4, 0)

        Return tlpAudioAdjustmentRow
    End Function

    ''' <summary>
    ''' Each button fills its cell, with its margin and font scaled through the live-button helpers.
    ''' Every call assigns a new Font object.
    ''' </summary>
    Private Sub PrepareAudioAdjustmentButton(ByVal ButtonControl As Button, ByVal ButtonText As String)
        ButtonControl.Dock = DockStyle.Fill
        ButtonControl.Text = ButtonText
        ButtonControl.Margin = New Padding(ScaleLiveButtonPadding(2))
        ButtonControl.Font = New Font("Arial Narrow", ScaleLiveButtonFontSize(11.0F), FontStyle.Regular)
    End Sub

    Private Sub cmdKeyLower_Click(sender As Object, e As EventArgs)
        ChangeCurrentPerformanceKey(-1)
    End Sub

    ''' <summary>
    ''' Reset assigns zero directly instead of going through the clamp, then applies and saves like
    ''' the step buttons do.
    ''' </summary>
    Private Sub cmdKeyReset_Click(sender As Object, e As EventArgs)
        CurrentPerformanceKeyChange = 0
        ApplyCurrentAudioAdjustments()
    End Sub

    Private Sub cmdKeyHigher_Click(sender As Object, e As EventArgs)
        ChangeCurrentPerformanceKey(1)
    End Sub

    ''' <summary>
    ''' Slower passes the negated step, so the same clamp method handles both directions.
    ''' </summary>
    Private Sub cmdTempoSlower_Click(sender As Object, e As EventArgs)
        ChangeCurrentPerformanceTempo(-TempoChangeStep)
    End Sub

    Private Sub cmdTempoReset_Click(sender As Object, e As EventArgs)
        CurrentPerformanceTempoChange = 0
        ApplyCurrentAudioAdjustments()
    End Sub

    Private Sub cmdTempoFaster_Click(sender As Object, e As EventArgs)
        ChangeCurrentPerformanceTempo(TempoChangeStep)
    End Sub

    Private Sub ChangeCurrentPerformanceKey(ByVal ChangeAmount As Integer)
        ' The clamp below works on this sum, so a step that would pass a limit lands exactly on
        ' that limit.
        Dim ProposedKeyChange As Integer = CurrentPerformanceKeyChange + ChangeAmount

        ' Key is clamped to -12..+12 semitones, so pressing +1 at +12 leaves it at +12.
        CurrentPerformanceKeyChange = Math.Max(MinimumKeyChange, Math.Min(MaximumKeyChange, ProposedKeyChange))
        ' This runs even when the clamp leaves the value unchanged, so the settings are pushed and
        ' saved again.
        ApplyCurrentAudioAdjustments()
    End Sub

    Private Sub ChangeCurrentPerformanceTempo(ByVal ChangeAmount As Integer)
        Dim ProposedTempoChange As Integer = CurrentPerformanceTempoChange + ChangeAmount

        ' Tempo is clamped to -30..+30 percent in 5-point steps, so 25 + 5 gives 30 and a further
        ' +5 stays at 30.
        CurrentPerformanceTempoChange = Math.Max(MinimumTempoChange, Math.Min(MaximumTempoChange, ProposedTempoChange))
        ' As with key, this applies and saves even when clamping left the tempo unchanged.
        ApplyCurrentAudioAdjustments()
    End Sub

    ''' <summary>
    ''' A loaded video takes the video audio path; otherwise the MP3 processing stream is updated if
    ''' one exists. The values are then saved for the current show and queue entry, and the display
    ''' is refreshed last so the button states reflect the clamped values.
    ''' </summary>
    Private Sub ApplyCurrentAudioAdjustments()
        If IsCurrentLoadedVideo() Then
            ' Captured before any change, so both the choice between a rebuild and a direct
            ' property update and the decision to show an error follow the state at entry.
            Dim MP4WasPlayingBeforeAudioAdjustment As Boolean = GetVideoAudioIsPlaying()

            ' The video audio settings are touched only when the reader, processing stream and
            ' output all exist; otherwise only the video playback rate below is updated.
            If VideoAudioReader IsNot Nothing AndAlso VideoAudioProcessingStream IsNot Nothing AndAlso VideoAudioOutput IsNot Nothing Then
                Try
                    If MP4WasPlayingBeforeAudioAdjustment Then
                        ' Changing SoundTouch settings live can throw AudioBuffer errors while NAudio
                        ' is mid read/reposition. Rebuild the pipeline cleanly at the current MP4
                        ' position instead.
                        RebuildVideoAudioPipelineAtCurrentPosition(True)
                    Else
                        VideoAudioProcessingStream.PitchSemiTones = CurrentPerformanceKeyChange
                        VideoAudioProcessingStream.TempoChange = CurrentPerformanceTempoChange
                    End If
                Catch AudioAdjustmentException As Exception
                    ' A failure while the video audio is not playing is not reported, and the new
                    ' key and tempo values stay in the fields and the display.
                    If MP4WasPlayingBeforeAudioAdjustment Then
                        frmKaraPlayerDialog.ShowError(Me, "MP4 Audio Adjustment Error", "KaraPlayer could not apply the MP4 key/tempo change while the track was playing." & Environment.NewLine & Environment.NewLine & AudioAdjustmentException.Message, "OK")
                    End If
                End Try
            End If

            ' Runs for every loaded video, even when the audio pipeline check above skipped the
            ' audio update.
            ApplyCurrentMp4VideoPlaybackRate()
        ElseIf AudioProcessingStream IsNot Nothing Then
            ' In the MP3 path both properties are set directly, whether or not playback is
            ' running.
            AudioProcessingStream.PitchSemiTones = CurrentPerformanceKeyChange
            AudioProcessingStream.TempoChange = CurrentPerformanceTempoChange
        End If

        ' Saving needs positive show and queue entry IDs. If the save fails, only a dialog is
        ' shown, and the audio keeps the new values.
        If CurrentShowID > 0 AndAlso CurrentQueueEntryID > 0 Then
            Try
                DatabaseHelper.UpdateCurrentPerformanceAudioSettings(CurrentShowID, CurrentQueueEntryID, CurrentPerformanceKeyChange, CurrentPerformanceTempoChange)
            Catch SavedSettingsException As Exception
                frmKaraPlayerDialog.ShowError(Me, "Audio Settings Save Error", "The live key and tempo settings could not be saved." & Environment.NewLine & Environment.NewLine & SavedSettingsException.Message, "OK")
            End Try
        End If

        ' Refreshing last means the enabled states reflect the values just clamped and applied.
        UpdateAudioAdjustmentDisplay()
    End Sub

    ''' <summary>
    ''' Each control is null-checked, so controls that have not been created yet are skipped instead
    ''' of raising an error.
    ''' </summary>
    Private Sub UpdateAudioAdjustmentDisplay()
        If lblKeyChangeValue IsNot Nothing Then
            lblKeyChangeValue.Text = FormatSignedInteger(CurrentPerformanceKeyChange)
        End If

        If lblTempoChangeValue IsNot Nothing Then
            ' Examples: -5 shows as "-5%", 10 as "+10%" and 0 as "0%".
            lblTempoChangeValue.Text = FormatSignedInteger(CurrentPerformanceTempoChange) & "%"
        End If

        ' An MP3 track counts as ready when its reader exists. An MP4 counts as ready only when
        ' all five pipeline and player objects exist and the video path is not blank.
        Dim MP3CurrentTrackIsReady As Boolean = AudioReader IsNot Nothing
        Dim MP4CurrentVideoIsReady As Boolean = IsCurrentLoadedVideo() AndAlso
                                                VideoAudioReader IsNot Nothing AndAlso
                                                VideoAudioProcessingStream IsNot Nothing AndAlso
                                                VideoAudioOutput IsNot Nothing AndAlso
                                                PresenterVideoPlayer IsNot Nothing AndAlso
                                                Not String.IsNullOrWhiteSpace(SelectedVideoPath)

        Dim AudioAdjustmentsAreAvailable As Boolean = MP3CurrentTrackIsReady OrElse MP4CurrentVideoIsReady

        If cmdKeyLower IsNot Nothing Then
            ' A step button is disabled once its limit is reached, and a reset button is enabled
            ' only while its value is not zero.
            cmdKeyLower.Enabled = AudioAdjustmentsAreAvailable AndAlso CurrentPerformanceKeyChange > MinimumKeyChange
        End If

        If cmdKeyReset IsNot Nothing Then
            cmdKeyReset.Enabled = AudioAdjustmentsAreAvailable AndAlso CurrentPerformanceKeyChange <> 0
        End If

        If cmdKeyHigher IsNot Nothing Then
            cmdKeyHigher.Enabled = AudioAdjustmentsAreAvailable AndAlso CurrentPerformanceKeyChange < MaximumKeyChange
        End If

        If cmdTempoSlower IsNot Nothing Then
            cmdTempoSlower.Enabled = AudioAdjustmentsAreAvailable AndAlso CurrentPerformanceTempoChange > MinimumTempoChange
        End If

        If cmdTempoReset IsNot Nothing Then
            cmdTempoReset.Enabled = AudioAdjustmentsAreAvailable AndAlso CurrentPerformanceTempoChange <> 0
        End If

        If cmdTempoFaster IsNot Nothing Then
            cmdTempoFaster.Enabled = AudioAdjustmentsAreAvailable AndAlso CurrentPerformanceTempoChange < MaximumTempoChange
        End If
    End Sub

    ''' <summary>
    ''' Positive values get an explicit "+". Negative values already carry their sign from ToString,
    ''' and zero shows as "0".
    ''' </summary>
    Private Function FormatSignedInteger(ByVal NumericValue As Integer) As String
        If NumericValue > 0 Then
            Return "+" & NumericValue.ToString()
        End If
        Return NumericValue.ToString()
    End Function

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The designer components container is disposed first, and the Finally block makes sure
        ' the base Form's Dispose still runs if that throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class

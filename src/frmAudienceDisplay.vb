''' <summary>
''' A borderless, topmost, full-screen audience window whose controls are all created in code at
''' construction time and then driven by public setters. A two-row table holds a scrolling ticker
''' band and a main panel. The main panel stacks a hosted media player, the lyric picture box, a
''' centred idle message label and a freely positioned QR code picture box, and their z-order is
''' managed with BringToFront and SendToBack. Each setter stores its value in a field and then calls
''' a private Apply routine that recomputes colours, visibility and geometry from all the related
''' fields together. Showing lyrics or video clears the idle background and QR flags. A timer moves
''' the ticker label leftwards, and resizing or showing the form reruns the layout and restarts the
''' scroll.
''' </summary>
Public Class frmAudienceDisplay

    ' -------------------------------------------------------------------------
    ' Audience/dynamic display.
    '
    ' The dynamic interface is built in Visual Basic code so that we do not need
    ' to trust that the WinForms Designer has created or preserved the controls.
    ' This is deliberate: the lyric loader calls the named public setters, and the
    ' form constructor creates the visible layers immediately.
    '
    ' Dynamic layers:
    ' - black backing form
    ' - optional video layer underneath
    ' - ticker band;
    ' - lyric picture box below it.
    ' -------------------------------------------------------------------------
    Private InterfaceBuilt As Boolean = False
    ''' <summary>
    ''' Two rows, one for the ticker and one for the main display. ApplyResponsiveLayout swaps the
    ''' rows when the ticker is set to the bottom.
    ''' </summary>
    Private AudienceLayout As TableLayoutPanel
    Private pnlMainDisplay As Panel
    Private picDynamicAudienceLyrics As PictureBox
    Private lblDynamicIdleMessage As Label
    Private pnlDynamicTicker As Panel
    Private lblDynamicTicker As Label
    Private TickerTimer As Timer
    ''' <summary>
    ''' Kept as a Single so that fractional steps such as 0.6 pixels per tick add up over several
    ''' ticks, instead of being lost when the label's integer Left is set.
    ''' </summary>
    Private TickerLeftPosition As Single = 0
    ''' <summary>
    ''' Recomputed by ApplyResponsiveLayout from the window width and TickerSpeedLevel, so the value
    ''' set here only applies until the first layout pass.
    ''' </summary>
    Private TickerPixelsPerTick As Single = 2
    ''' <summary>
    ''' Percentage of the client height given to the ticker band. SetTickerSettings clamps it to
    ''' 6–22.
    ''' </summary>
    Private TickerHeightPercent As Single = 12
    ''' <summary>
    ''' Speed level from 1 to 10. Level 5 gives a speed multiplier of 1.0.
    ''' </summary>
    Private TickerSpeedLevel As Integer = 5
    Private Const AudienceTickerPositionTop As String = "Top"
    Private Const AudienceTickerPositionBottom As String = "Bottom"
    ''' <summary>
    ''' Holds only the Top or Bottom constant, because every assignment goes through
    ''' NormaliseTickerPosition.
    ''' </summary>
    Private AudienceTickerPosition As String = AudienceTickerPositionTop
    Private AudienceTickerTextColour As Color = Color.White
    Private AudienceTickerBackgroundColour As Color = Color.Black
    Private DraggedQueueEntryID As Integer = 0
    Private QueueDragStartPoint As Point
    Private AudienceVideoPlayer As AxWMPLib.AxWindowsMediaPlayer
    ''' <summary>
    ''' An empty string means no video is loaded. Play, Seek and SetVideoVisible test this field
    ''' rather than the player's URL.
    ''' </summary>
    Private AudienceVideoPath As String = ""
    Private AudienceIdleBackgroundColour As Color = Color.Black
    ''' <summary>
    ''' Cleared whenever lyrics or video are shown, so the idle colour and image appear only between
    ''' songs.
    ''' </summary>
    Private AudienceIdleBackgroundActive As Boolean = False
    Private AudienceTickerVisible As Boolean = True
    Private AudienceMediaStretchToFill As Boolean = False
    Private AudienceIdleTextAutoContrast As Boolean = True
    Private AudienceIdleManualTextColour As Color = Color.White
    Private picDynamicQrCode As PictureBox
    Private AudienceQrCodeShowWhenIdle As Boolean = False
    Private AudienceQrCodePosition As String = "BottomRight"
    Private AudienceQrCodeSize As String = "Medium"
    Private AudienceQrCodeActive As Boolean = False
    Private AudienceIdleBackgroundImageEnabled As Boolean = False
    Private AudienceIdleBackgroundImagePath As String = ""
    ''' <summary>
    ''' A Bitmap copy owned by this form. It is disposed when the settings are reloaded, and it is
    ''' detached from the panel first.
    ''' </summary>
    Private AudienceIdleBackgroundImage As Image
    Private AudienceHideIdleGraphicWhenTextVisible As Boolean = False
    ''' <summary>
    ''' True only when the caller asked for the idle message and the text is not blank.
    ''' ApplyAudienceBackgroundState reads it to decide whether to hide the idle image.
    ''' </summary>
    Private AudienceIdleMessageRequestedVisible As Boolean = False

    ''' <summary>
    ''' Switches all lyric and announcement images between stretching and letterboxing, and applies
    ''' the change at once.
    ''' </summary>
    Public Sub SetMediaStretchToFill(ByVal StretchToFill As Boolean)
        AudienceMediaStretchToFill = StretchToFill
        ApplyAudienceMediaFitMode()
    End Sub

    ''' <summary>
    ''' StretchImage fills the box and can distort the aspect ratio. Zoom keeps the aspect ratio and
    ''' leaves bars in the picture box's back colour.
    ''' </summary>
    Private Sub ApplyAudienceMediaFitMode()
        If picDynamicAudienceLyrics Is Nothing Then Exit Sub

        If AudienceMediaStretchToFill Then
            picDynamicAudienceLyrics.SizeMode = PictureBoxSizeMode.StretchImage
        Else
            picDynamicAudienceLyrics.SizeMode = PictureBoxSizeMode.Zoom
        End If
    End Sub

    ''' <summary>
    ''' BuildDynamicInterface must run before the Paint handler is attached, because the lyric
    ''' picture box is created there.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        BuildDynamicInterface()
        ' Raised on every repaint of the lyric box, including the ones forced by Invalidate in
        ' UpdateLyricsImage, so listeners can tell when a frame has actually been drawn.
        AddHandler picDynamicAudienceLyrics.Paint,
            Sub()
                RaiseEvent LyricsFramePainted(Me, EventArgs.Empty)
            End Sub
    End Sub
    ''' <summary>
    ''' Raised from the lyric picture box's Paint event with this form as the sender.
    ''' </summary>
    Friend Event LyricsFramePainted As EventHandler

    ''' <summary>
    ''' Stores the idle colour. It only becomes visible on screen while the idle background is
    ''' active.
    ''' </summary>
    Public Sub SetIdleBackgroundColour(ByVal BackgroundColour As Color)
        AudienceIdleBackgroundColour = BackgroundColour
        ApplyAudienceBackgroundState()
    End Sub

    ''' <summary>
    ''' Turning the idle background off returns every backing surface to black.
    ''' </summary>
    Public Sub SetIdleBackgroundActive(ByVal IsActive As Boolean)
        AudienceIdleBackgroundActive = IsActive
        ApplyAudienceBackgroundState()
    End Sub

    ''' <summary>
    ''' Recomputes the colour and image of every backing layer from the idle fields. For example,
    ''' with the idle background active, a background image loaded, hide-when-text set and a
    ''' non-blank idle message requested, UseIdleBackgroundImage is False, so the panel shows only
    ''' the plain idle colour behind the text.
    ''' </summary>
    Private Sub ApplyAudienceBackgroundState()
        Dim BackgroundColour As Color = Color.Black
        If AudienceIdleBackgroundActive Then
            BackgroundColour = AudienceIdleBackgroundColour
        End If

        Dim VisibleIdleText As Boolean = False
        If AudienceIdleMessageRequestedVisible AndAlso lblDynamicIdleMessage IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(lblDynamicIdleMessage.Text) Then
            VisibleIdleText = True
        End If
        Dim HideGraphicBecauseTextVisible As Boolean = AudienceHideIdleGraphicWhenTextVisible AndAlso VisibleIdleText
        Dim UseIdleBackgroundImage As Boolean = AudienceIdleBackgroundActive AndAlso AudienceIdleBackgroundImageEnabled AndAlso AudienceIdleBackgroundImage IsNot Nothing AndAlso Not HideGraphicBecauseTextVisible

        Me.BackColor = BackgroundColour

        If AudienceLayout IsNot Nothing Then
            AudienceLayout.BackColor = BackgroundColour
        End If
        If pnlMainDisplay IsNot Nothing Then
            pnlMainDisplay.BackColor = BackgroundColour
            If UseIdleBackgroundImage Then
                ' Reassigning the same image would make the panel redraw for nothing, so the image
                ' is set only when it is a different instance.
                If Not Object.ReferenceEquals(pnlMainDisplay.BackgroundImage, AudienceIdleBackgroundImage) Then
                    pnlMainDisplay.BackgroundImage = AudienceIdleBackgroundImage
                End If
                pnlMainDisplay.BackgroundImageLayout = ImageLayout.Zoom
            Else
                pnlMainDisplay.BackgroundImage = Nothing
            End If
        End If
        If lblDynamicIdleMessage IsNot Nothing Then
            ' A transparent label lets the background image show through around the idle text.
            ' Otherwise the label is painted in the solid colour.
            If UseIdleBackgroundImage Then
                lblDynamicIdleMessage.BackColor = Color.Transparent
            Else
                lblDynamicIdleMessage.BackColor = BackgroundColour
            End If
        End If
        If picDynamicAudienceLyrics IsNot Nothing Then
            ' The lyric box takes the idle colour only while idle is active. During songs it stays
            ' black, which gives letterbox bars in Zoom mode.
            picDynamicAudienceLyrics.BackColor = If(AudienceIdleBackgroundActive, BackgroundColour, Color.Black)
        End If

        ' The text colour depends on whether an image is loaded, so it is refreshed together with
        ' the background.
        ApplyAudienceIdleTextColourState()
    End Sub

    ''' <summary>
    ''' Runs only once per form, guarded by InterfaceBuilt. Controls.Clear removes anything
    ''' InitializeComponent added, so the code-built tree is the only control tree.
    ''' </summary>
    Private Sub BuildDynamicInterface()
        If InterfaceBuilt Then
            Return
        End If

        SuspendLayout()
        Controls.Clear()

        Text = "KaraPlayer Audience Display v" & KaraPlayerDiagnosticsHelper.DisplayVersion
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.Black
        TopMost = True
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.None
        DoubleBuffered = True

        ' The 60-pixel first row is only an initial value. ApplyResponsiveLayout overwrites both
        ' row styles from the window height.
        AudienceLayout = New TableLayoutPanel() With {
            .Name = "AudienceLayout",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Black
        }
        AudienceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        AudienceLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 60.0F))
        AudienceLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        pnlMainDisplay = New Panel() With {
            .Name = "pnlMainDisplay",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Black
        }

        ' The player is added to the panel between BeginInit and EndInit, and its settings are
        ' applied after EndInit. It starts hidden, muted and without auto-start, so loading a file
        ' does not play it.
        AudienceVideoPlayer = New AxWMPLib.AxWindowsMediaPlayer()
        CType(AudienceVideoPlayer, ComponentModel.ISupportInitialize).BeginInit()
        AudienceVideoPlayer.Name = "AudienceVideoPlayer"
        AudienceVideoPlayer.Dock = DockStyle.Fill
        AudienceVideoPlayer.Enabled = True
        AudienceVideoPlayer.Visible = False
        pnlMainDisplay.Controls.Add(AudienceVideoPlayer)
        CType(AudienceVideoPlayer, ComponentModel.ISupportInitialize).EndInit()
        ' Keep the announcement player quiet. With no UI mode the hosted
        ' Windows Media Player does not draw its own control surface on the
        ' audience screen.
        AudienceVideoPlayer.uiMode = "none"
        AudienceVideoPlayer.stretchToFit = True
        AudienceVideoPlayer.settings.autoStart = False
        AudienceVideoPlayer.settings.mute = True

        picDynamicAudienceLyrics = New PictureBox() With {
            .Name = "picDynamicAudienceLyrics",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Black,
            .SizeMode = PictureBoxSizeMode.Zoom
        }

        ' UseMnemonic is False so that an ampersand in a message is drawn literally instead of
        ' becoming an underline marker.
        lblDynamicIdleMessage = New Label() With {
            .Name = "lblDynamicIdleMessage",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .AutoSize = False,
            .BackColor = Color.Black,
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleCenter,
            .UseMnemonic = False,
            .Text = "",
            .Visible = False,
            .Padding = New Padding(30)
        }

        ' Not docked. ApplyAudienceQrCodeLayout sets its size and location from the panel's client
        ' size.
        picDynamicQrCode = New PictureBox() With {
            .Name = "picDynamicQrCode",
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Visible = False,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }

        pnlDynamicTicker = New Panel() With {
            .Name = "pnlDynamicTicker",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Black,
            .Visible = True
        }

        ' Not docked, so the timer can move its Left freely across the ticker panel.
        lblDynamicTicker = New Label() With {
            .Name = "lblDynamicTicker",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .ForeColor = Color.White,
            .UseMnemonic = False,
            .Text = ""
        }

        ' Added controls sit behind earlier ones, so the player added above starts in front. The
        ' two BringToFront calls leave the QR code on top, with the idle message directly beneath
        ' it.
        pnlDynamicTicker.Controls.Add(lblDynamicTicker)
        pnlMainDisplay.Controls.Add(picDynamicAudienceLyrics)
        pnlMainDisplay.Controls.Add(lblDynamicIdleMessage)
        pnlMainDisplay.Controls.Add(picDynamicQrCode)
        lblDynamicIdleMessage.BringToFront()
        picDynamicQrCode.BringToFront()

        AudienceLayout.Controls.Add(pnlDynamicTicker, 0, 0)
        AudienceLayout.Controls.Add(pnlMainDisplay, 0, 1)
        Controls.Add(AudienceLayout)

        ' Starts disabled. UpdateTickerTimerState enables it only when there is visible ticker
        ' text.
        TickerTimer = New Timer() With {
            .Interval = TickerTimerInterval,
            .Enabled = False
        }
        AddHandler TickerTimer.Tick, AddressOf TickerTimer_Tick

        ' Set before ApplyResponsiveLayout, which exits early while the interface is not yet
        ' built.
        InterfaceBuilt = True
        ResumeLayout(True)
        ApplyResponsiveLayout()
    End Sub

    ''' <summary>
    ''' Nothing falls back to the defaults. Any position or size string that is not recognised is
    ''' treated as bottom-right or medium by the layout code.
    ''' </summary>
    Public Sub SetIdleQrCodeSettings(ByVal ShowWhenIdle As Boolean, ByVal QrPosition As String, ByVal QrSize As String)
        AudienceQrCodeShowWhenIdle = ShowWhenIdle
        AudienceQrCodePosition = If(QrPosition Is Nothing, "BottomRight", QrPosition)
        AudienceQrCodeSize = If(QrSize Is Nothing, "Medium", QrSize)

        ApplyAudienceQrCodeLayout()
        ApplyAudienceQrCodeVisibility()
    End Sub

    ''' <summary>
    ''' The form takes ownership of the image. The previous image is detached and disposed before
    ''' the new one is assigned, so callers hand over a fresh Image each time and do not dispose it
    ''' themselves. Passing Nothing only clears the picture.
    ''' </summary>
    Public Sub SetIdleQrCodeImage(ByVal QrImage As Image)
        If picDynamicQrCode Is Nothing Then Exit Sub

        If picDynamicQrCode.Image IsNot Nothing Then
            Dim OldImage As Image = picDynamicQrCode.Image
            picDynamicQrCode.Image = Nothing
            OldImage.Dispose()
        End If

        If QrImage IsNot Nothing Then
            picDynamicQrCode.Image = QrImage
        End If

        ApplyAudienceQrCodeLayout()
        ApplyAudienceQrCodeVisibility()
    End Sub

    Public Sub SetIdleQrCodeActive(ByVal IsActive As Boolean)
        AudienceQrCodeActive = IsActive
        ApplyAudienceQrCodeVisibility()
    End Sub

    ''' <summary>
    ''' The QR code shows only when it is enabled in settings, currently active and has an image.
    ''' Its layout is redone when shown, because the panel may have resized while it was hidden.
    ''' </summary>
    Private Sub ApplyAudienceQrCodeVisibility()
        If picDynamicQrCode Is Nothing Then Exit Sub

        picDynamicQrCode.Visible = AudienceQrCodeShowWhenIdle AndAlso AudienceQrCodeActive AndAlso picDynamicQrCode.Image IsNot Nothing
        If picDynamicQrCode.Visible Then
            ApplyAudienceQrCodeLayout()
            picDynamicQrCode.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Places the QR code in a corner with a proportional margin. For a 1920x1020 panel the margin
    ''' is Max(20, CInt(1020*0.035)=36)=36 and the medium size is 224. For bottom-right this gives
    ''' Left=1920-224-36=1660 and Top=1020-224-36=760.
    ''' </summary>
    Private Sub ApplyAudienceQrCodeLayout()
        If picDynamicQrCode Is Nothing OrElse pnlMainDisplay Is Nothing Then Exit Sub
        ' While the panel has no size, for example before the first layout or when minimised, the
        ' previous geometry is kept.
        If pnlMainDisplay.ClientSize.Width <= 0 OrElse pnlMainDisplay.ClientSize.Height <= 0 Then Exit Sub

        Dim QrSize As Integer = GetAudienceQrCodePixelSize()
        Dim Margin As Integer = Math.Max(20, CInt(Math.Min(pnlMainDisplay.ClientSize.Width, pnlMainDisplay.ClientSize.Height) * 0.035))
        Dim Left As Integer = Margin
        Dim Top As Integer = Margin

        Select Case AudienceQrCodePosition
            Case "TopLeft"
                Left = Margin
                Top = Margin
            Case "TopRight"
                Left = pnlMainDisplay.ClientSize.Width - QrSize - Margin
                Top = Margin
            Case "BottomLeft"
                Left = Margin
                Top = pnlMainDisplay.ClientSize.Height - QrSize - Margin
            Case Else
                Left = pnlMainDisplay.ClientSize.Width - QrSize - Margin
                Top = pnlMainDisplay.ClientSize.Height - QrSize - Margin
        End Select

        ' On a panel smaller than the QR code plus its margin, the right and bottom positions
        ' would go negative. They are pinned to the top-left edge instead.
        Left = Math.Max(0, Left)
        Top = Math.Max(0, Top)

        picDynamicQrCode.Size = New Size(QrSize, QrSize)
        picDynamicQrCode.Location = New Point(Left, Top)
    End Sub

    ''' <summary>
    ''' Scales the QR code to the panel's shorter side, then clamps it to 120–460 pixels. For
    ''' example, a 1080 shorter side gives 237 for Medium and 324 for Large, while a 400 side gives
    ''' 64 for Small, which is raised to 120. The value 220 is used only before the panel exists.
    ''' </summary>
    Private Function GetAudienceQrCodePixelSize() As Integer
        If pnlMainDisplay Is Nothing Then Return 220

        Dim BaseSize As Integer = Math.Min(pnlMainDisplay.ClientSize.Width, pnlMainDisplay.ClientSize.Height)
        Dim SizeFraction As Double = 0.22

        Select Case AudienceQrCodeSize
            Case "Small"
                SizeFraction = 0.16
            Case "Large"
                SizeFraction = 0.3
            Case Else
                SizeFraction = 0.22
        End Select

        Dim PixelSize As Integer = CInt(BaseSize * SizeFraction)
        PixelSize = Math.Max(120, PixelSize)
        PixelSize = Math.Min(460, PixelSize)
        Return PixelSize
    End Function

    ''' <summary>
    ''' Prepares a video without starting it. A blank path or a missing file stops and parks the
    ''' player. The case-insensitive comparison means that repeating the current path does not
    ''' reassign URL, so the clip is not reloaded.
    ''' </summary>
    Public Sub LoadAudienceVideo(ByVal VideoPath As String)
        If AudienceVideoPlayer Is Nothing Then
            Exit Sub
        End If

        Dim SafeVideoPath As String = If(VideoPath, "").Trim()
        If String.IsNullOrWhiteSpace(SafeVideoPath) OrElse Not IO.File.Exists(SafeVideoPath) Then
            StopAudienceVideo()
            Exit Sub
        End If

        If Not String.Equals(AudienceVideoPath, SafeVideoPath, StringComparison.OrdinalIgnoreCase) Then
            AudienceVideoPath = SafeVideoPath
            AudienceVideoPlayer.URL = AudienceVideoPath
        End If

        ' Mute is reasserted on every load, so the audience video never carries sound even if a
        ' setting was changed elsewhere.
        AudienceVideoPlayer.settings.mute = True
        ShowAudienceVideoPlayer()

        ' A visible idle message stays in front of the video.
        If lblDynamicIdleMessage IsNot Nothing AndAlso lblDynamicIdleMessage.Visible Then
            lblDynamicIdleMessage.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Loads the video and then starts it. If loading failed, AudienceVideoPath is empty and the
    ''' method returns without touching the player. A StartSeconds of zero or less keeps the current
    ''' position.
    ''' </summary>
    Public Sub PlayAudienceVideo(ByVal VideoPath As String, Optional ByVal StartSeconds As Double = 0)
        If AudienceVideoPlayer Is Nothing Then
            Exit Sub
        End If

        LoadAudienceVideo(VideoPath)

        If String.IsNullOrWhiteSpace(AudienceVideoPath) Then
            Exit Sub
        End If

        ' Player errors during seek or play are swallowed, so a bad file leaves the window showing
        ' and does not raise an exception.
        Try
            If StartSeconds > 0 Then
                AudienceVideoPlayer.Ctlcontrols.currentPosition = StartSeconds
            End If
            AudienceVideoPlayer.Ctlcontrols.play()
        Catch
        End Try

        AudienceVideoPlayer.Visible = True
        AudienceVideoPlayer.BringToFront()

        If lblDynamicIdleMessage IsNot Nothing AndAlso lblDynamicIdleMessage.Visible Then
            lblDynamicIdleMessage.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Pausing keeps the path and the visibility, so PlayAudienceVideo with the same path resumes
    ''' without reloading.
    ''' </summary>
    Public Sub PauseAudienceVideo()
        If AudienceVideoPlayer Is Nothing Then
            Exit Sub
        End If

        Try
            AudienceVideoPlayer.Ctlcontrols.pause()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears the URL and the stored path, so later Seek or SetVideoVisible calls treat the player
    ''' as empty, and then moves it out of view.
    ''' </summary>
    Public Sub StopAudienceVideo()
        If AudienceVideoPlayer Is Nothing Then
            Exit Sub
        End If

        Try
            AudienceVideoPlayer.Ctlcontrols.stop()
            AudienceVideoPlayer.URL = ""
        Catch
        End Try

        AudienceVideoPath = ""
        ParkAudienceVideoPlayer()
    End Sub

    ''' <summary>
    ''' Ignored when no video is loaded. Negative targets are clamped to the start.
    ''' </summary>
    Public Sub SeekAudienceVideo(ByVal TargetSeconds As Double)
        If AudienceVideoPlayer Is Nothing OrElse String.IsNullOrWhiteSpace(AudienceVideoPath) Then
            Exit Sub
        End If

        Try
            If TargetSeconds < 0 Then TargetSeconds = 0
            AudienceVideoPlayer.Ctlcontrols.currentPosition = TargetSeconds
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stores both the mode and the manual colour, then recolours the idle text at once.
    ''' </summary>
    Public Sub SetIdleMessageTextColourSettings(ByVal AutoContrast As Boolean, ByVal ManualTextColour As Color)
        AudienceIdleTextAutoContrast = AutoContrast
        AudienceIdleManualTextColour = ManualTextColour
        ApplyAudienceIdleTextColourState()
    End Sub

    ''' <summary>
    ''' A loaded background image takes precedence: the manual colour is used, because one contrast
    ''' colour cannot be derived from an image. This holds even while the idle background is
    ''' inactive. Otherwise auto-contrast picks black or white against the idle colour.
    ''' </summary>
    Private Sub ApplyAudienceIdleTextColourState()
        If lblDynamicIdleMessage Is Nothing Then Exit Sub

        If AudienceIdleBackgroundImageEnabled AndAlso AudienceIdleBackgroundImage IsNot Nothing Then
            lblDynamicIdleMessage.ForeColor = AudienceIdleManualTextColour
        ElseIf AudienceIdleTextAutoContrast Then
            lblDynamicIdleMessage.ForeColor = GetContrastingTextColour(AudienceIdleBackgroundColour)
        Else
            lblDynamicIdleMessage.ForeColor = AudienceIdleManualTextColour
        End If
    End Sub
    ''' <summary>
    ''' Changing this rule can hide or show the idle image, so the full background state is
    ''' recomputed.
    ''' </summary>
    Public Sub SetHideIdleGraphicWhenTextVisible(ByVal HideWhenTextVisible As Boolean)
        AudienceHideIdleGraphicWhenTextVisible = HideWhenTextVisible
        ApplyAudienceBackgroundState()
    End Sub

    ''' <summary>
    ''' The path is trimmed and the file is read immediately. The image is not reloaded later if the
    ''' file changes.
    ''' </summary>
    Public Sub SetIdleBackgroundImageSettings(ByVal ImageEnabled As Boolean, ByVal ImagePath As String)
        AudienceIdleBackgroundImageEnabled = ImageEnabled
        AudienceIdleBackgroundImagePath = If(ImagePath, "").Trim()
        LoadAudienceIdleBackgroundImage()
        ApplyAudienceBackgroundState()
    End Sub

    ''' <summary>
    ''' Disposes any previous bitmap, detaching it from the panel first so the panel never holds a
    ''' disposed image. The new file is read only when enabled and present.
    ''' </summary>
    Private Sub LoadAudienceIdleBackgroundImage()
        If AudienceIdleBackgroundImage IsNot Nothing Then
            If pnlMainDisplay IsNot Nothing AndAlso Object.ReferenceEquals(pnlMainDisplay.BackgroundImage, AudienceIdleBackgroundImage) Then
                pnlMainDisplay.BackgroundImage = Nothing
            End If
            AudienceIdleBackgroundImage.Dispose()
            AudienceIdleBackgroundImage = Nothing
        End If

        If AudienceIdleBackgroundImageEnabled AndAlso Not String.IsNullOrWhiteSpace(AudienceIdleBackgroundImagePath) AndAlso IO.File.Exists(AudienceIdleBackgroundImagePath) Then
            Try
                ' FileShare.ReadWrite lets the file stay open in other programs. Copying into a
                ' new Bitmap removes the copy's dependence on the stream, so the file is released
                ' when the Using blocks end.
                Using ImageStream As New IO.FileStream(AudienceIdleBackgroundImagePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Using LoadedImage As Image = Image.FromStream(ImageStream)
                        AudienceIdleBackgroundImage = New Bitmap(LoadedImage)
                    End Using
                End Using
            Catch
                ' An unreadable or invalid file leaves no image, and the panel falls back to the
                ' plain idle colour.
                AudienceIdleBackgroundImage = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Weights the channels with the Rec. 709 luma coefficients. Yellow (255,255,0) gives
    ''' 0.2126+0.7152=0.928, which is above 0.5, so the text is black. Pure blue gives 0.0722, so
    ''' the text is white. Mid grey at 128 gives about 0.502, which selects black.
    ''' </summary>
    Private Function GetContrastingTextColour(ByVal BackgroundColour As Color) As Color
        Dim Red As Double = BackgroundColour.R / 255.0
        Dim Green As Double = BackgroundColour.G / 255.0
        Dim Blue As Double = BackgroundColour.B / 255.0
        Dim Luminance As Double = (0.2126 * Red) + (0.7152 * Green) + (0.0722 * Blue)

        If Luminance > 0.5 Then
            Return Color.Black
        End If
        Return Color.White
    End Function

    ''' <summary>
    ''' Shows the player only when a video path is loaded. Showing it clears the QR and
    ''' idle-background flags. Hiding it, or asking to show with nothing loaded, parks the player
    ''' off-screen.
    ''' </summary>
    Public Sub SetVideoVisible(ByVal IsVisible As Boolean)
        If AudienceVideoPlayer Is Nothing Then
            Exit Sub
        End If

        If IsVisible AndAlso Not String.IsNullOrWhiteSpace(AudienceVideoPath) Then
            SetIdleQrCodeActive(False)
            SetIdleBackgroundActive(False)
            ShowAudienceVideoPlayer()
        Else
            ParkAudienceVideoPlayer()
        End If

        If lblDynamicIdleMessage IsNot Nothing AndAlso lblDynamicIdleMessage.Visible Then
            lblDynamicIdleMessage.BringToFront()
        End If

        ApplyAudienceQrCodeVisibility()
    End Sub

    ''' <summary>
    ''' Hiding undocks the player and moves it to a 1x1 spot off-screen at the back, not only
    ''' setting Visible. The early return skips this when it is already parked exactly this way.
    ''' </summary>
    Private Sub ParkAudienceVideoPlayer()
        If AudienceVideoPlayer Is Nothing Then
            Exit Sub
        End If

        If Not AudienceVideoPlayer.Visible AndAlso AudienceVideoPlayer.Dock = DockStyle.None AndAlso AudienceVideoPlayer.Location = New Point(-500, -500) AndAlso AudienceVideoPlayer.Size = New Size(1, 1) Then
            Exit Sub
        End If

        Try
            AudienceVideoPlayer.Visible = False
            AudienceVideoPlayer.Dock = DockStyle.None
            AudienceVideoPlayer.Location = New Point(-500, -500)
            AudienceVideoPlayer.Size = New Size(1, 1)
            AudienceVideoPlayer.SendToBack()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reverses parking: docks the player to fill the main panel again, makes it visible and puts
    ''' it on top.
    ''' </summary>
    Private Sub ShowAudienceVideoPlayer()
        If AudienceVideoPlayer Is Nothing OrElse pnlMainDisplay Is Nothing Then
            Exit Sub
        End If

        Try
            AudienceVideoPlayer.Dock = DockStyle.Fill
            AudienceVideoPlayer.Visible = True
            AudienceVideoPlayer.BringToFront()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs the first real layout once the form has a size, then starts the ticker if there is
    ''' text.
    ''' </summary>
    Private Sub frmAudienceDisplay_Load(sender As Object, e As EventArgs) Handles Me.Load
        ApplyResponsiveLayout()
        ResetTickerPosition()
        UpdateTickerTimerState()
    End Sub


    ''' <summary>
    ''' Uses the first screen that is not the primary one when more than one screen exists, and
    ''' otherwise the primary screen.
    ''' </summary>
    Public Sub ShowOnAudienceScreen()
        ' In a single-monitor setup, use Screen.PrimaryScreen.
        ' If a second monitor is available, KaraPlayer prefers it as soon as the
        ' audience display is shown.
        Dim AudienceScreen As Screen = Screen.PrimaryScreen

        If Screen.AllScreens.Length > 1 Then
            Dim NonPrimaryScreen As Screen = Screen.AllScreens.FirstOrDefault(Function(DisplayScreen As Screen) Not DisplayScreen.Primary)
            If NonPrimaryScreen IsNot Nothing Then
                AudienceScreen = NonPrimaryScreen
            End If
        End If

        ' Manual start position and Normal window state make the Bounds assignment decide where
        ' the form appears, rather than the system defaults.
        StartPosition = FormStartPosition.Manual
        WindowState = FormWindowState.Normal
        Bounds = AudienceScreen.Bounds

        If Not Visible Then
            Show()
        End If

        ' Apply the bounds again after Show, because Windows can occasionally change
        ' the initial placement on the desired screen.
        Bounds = AudienceScreen.Bounds
        ' The bounds may have changed, so the band height, fonts, ticker step and QR position are
        ' recalculated and the scroll restarts from the right edge.
        ApplyResponsiveLayout()
        ResetTickerPosition()
        UpdateTickerTimerState()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Shows a lyric frame. The image is not disposed here, so the caller keeps ownership and must
    ''' keep it valid while it is displayed. Nothing clears the box. A real frame clears the QR and
    ''' idle-background flags and parks the video.
    ''' </summary>
    Public Sub UpdateLyricsImage(ByVal LyricsImage As Image)
        If picDynamicAudienceLyrics Is Nothing Then
            Exit Sub
        End If

        If LyricsImage Is Nothing Then
            picDynamicAudienceLyrics.Image = Nothing
            picDynamicAudienceLyrics.Invalidate()
            Exit Sub
        End If

        If AudienceQrCodeActive Then
            SetIdleQrCodeActive(False)
        End If

        If AudienceIdleBackgroundActive Then
            SetIdleBackgroundActive(False)
        End If

        ParkAudienceVideoPlayer()

        Dim DesiredSizeMode As PictureBoxSizeMode = If(AudienceMediaStretchToFill, PictureBoxSizeMode.StretchImage, PictureBoxSizeMode.Zoom)
        If picDynamicAudienceLyrics.SizeMode <> DesiredSizeMode Then
            picDynamicAudienceLyrics.SizeMode = DesiredSizeMode
        End If
        picDynamicAudienceLyrics.Visible = True

        ' Assigning the same instance again is skipped. A new frame drawn into the same bitmap is
        ' still repainted by the Invalidate below.
        If Not Object.ReferenceEquals(picDynamicAudienceLyrics.Image, LyricsImage) Then
            picDynamicAudienceLyrics.Image = LyricsImage
        End If

        ' Child index 0 is the topmost control, so BringToFront is called only when something else
        ' is above the lyrics.
        If picDynamicAudienceLyrics.Parent IsNot Nothing AndAlso picDynamicAudienceLyrics.Parent.Controls.GetChildIndex(picDynamicAudienceLyrics) <> 0 Then
            picDynamicAudienceLyrics.BringToFront()
        End If
        picDynamicAudienceLyrics.Invalidate()
    End Sub

    ''' <summary>
    ''' TickerWasEmpty is captured before the label changes. The scroll restarts only when text
    ''' appears on an empty ticker, so replacing text mid-scroll continues from the current
    ''' position.
    ''' </summary>
    Public Sub SetTickerText(ByVal MessageText As String)
        If lblDynamicTicker Is Nothing Then
            Exit Sub
        End If

        lblDynamicTicker.UseMnemonic = False
        ' Ticker announcements can arrive with reserved tokens such as "%26" and
        ' "_amp_" still present. Decode and clean those tokens here for the visual
        ' ticker, otherwise the live display can show raw file-name syntax.
        Dim DisplayText As String = NormaliseTickerDisplayText(MessageText)

        Dim TextChanged As Boolean = Not String.Equals(lblDynamicTicker.Text, DisplayText, StringComparison.Ordinal)
        Dim TickerWasEmpty As Boolean = String.IsNullOrWhiteSpace(lblDynamicTicker.Text)

        If TextChanged Then
            lblDynamicTicker.Text = DisplayText
        End If

        lblDynamicTicker.Visible = AudienceTickerVisible

        ' The layout is rerun on a change so that the label is remeasured and its width covers the
        ' new text.
        If TextChanged Then
            ApplyResponsiveLayout()
            If AudienceTickerVisible AndAlso TickerWasEmpty AndAlso Not String.IsNullOrWhiteSpace(DisplayText) Then
                ResetTickerPosition()
            End If
        End If

        UpdateTickerTimerState()
    End Sub

    ''' <summary>
    ''' Turns encoded announcement text into readable text. For example, "Rock_amp_Roll%2C  Live"
    ''' becomes "Rock_amp_Roll,  Live" after the percent pass, then "Rock &amp; Roll,  Live" after
    ''' the alias pass, and finally "Rock &amp; Roll, Live" once whitespace is collapsed.
    ''' </summary>
    Private Function NormaliseTickerDisplayText(ByVal MessageText As String) As String
        Dim CleanText As String = If(MessageText, "")

        If CleanText.Length = 0 Then
            Return ""
        End If

        ' Decode normal XML/HTML entities first, in case an older encoded file was
        ' produced by a different route or the sender decided to add &amp; encoding.
        CleanText = System.Net.WebUtility.HtmlDecode(CleanText)

        ' Replace the percent sequences and underscore aliases that are relevant
        ' for display.
        CleanText = ReplaceTickerDisplayToken(CleanText, "%26", "&")
        ' Replacement is case-insensitive, so "%2d" also becomes "-". HtmlDecode has already run,
        ' so "&amp;" is decoded before these tokens are handled.
        CleanText = ReplaceTickerDisplayToken(CleanText, "%2D", "-")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%2B", "+")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%2F", "/")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%27", "'")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%28", "(")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%29", ")")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%2C", ",")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%2E", ".")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%3A", ":")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%3B", ";")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%21", "!")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%3F", "?")
        CleanText = ReplaceTickerDisplayToken(CleanText, "%40", "@")

        ' Most aliases add surrounding spaces. Doubled spaces such as "A _dash_ B" becoming "A  -
        ' B" are collapsed to "A - B" by the loop below.
        CleanText = ReplaceTickerDisplayToken(CleanText, "_amp_", " & ")
        CleanText = ReplaceTickerDisplayToken(CleanText, "_dash_", " - ")
        CleanText = ReplaceTickerDisplayToken(CleanText, "_hyphen_", " - ")
        CleanText = ReplaceTickerDisplayToken(CleanText, "_plus_", " + ")
        CleanText = ReplaceTickerDisplayToken(CleanText, "_slash_", " / ")
        CleanText = ReplaceTickerDisplayToken(CleanText, "_comma_", ", ")
        CleanText = ReplaceTickerDisplayToken(CleanText, "_dot_", ".")
        CleanText = ReplaceTickerDisplayToken(CleanText, "_apostrophe_", "'")
        CleanText = ReplaceTickerDisplayToken(CleanText, "_quote_", """")

        ' Control characters such as tabs and line breaks become spaces, and each run of
        ' whitespace becomes one space, so the ticker stays on a single line. The final Trim
        ' removes any leading or trailing space.
        Dim CleanBuilder As New System.Text.StringBuilder(CleanText.Length)
        Dim PreviousWasWhiteSpace As Boolean = False

        For Each CurrentCharacter As Char In CleanText
            If Char.IsControl(CurrentCharacter) Then
                CurrentCharacter = " "c
            End If

            If Char.IsWhiteSpace(CurrentCharacter) Then
                If Not PreviousWasWhiteSpace Then
                    CleanBuilder.Append(" "c)
                    PreviousWasWhiteSpace = True
                End If
            Else
                CleanBuilder.Append(CurrentCharacter)
                PreviousWasWhiteSpace = False
            End If
        Next

        Return CleanBuilder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Uses the Visual Basic Replace with CompareMethod.Text, which is case-insensitive, so "_AMP_"
    ''' and "%2c" match as well.
    ''' </summary>
    Private Function ReplaceTickerDisplayToken(ByVal SourceText As String, ByVal Token As String, ByVal ReplacementText As String) As String
        Return Replace(SourceText, Token, ReplacementText, , , CompareMethod.Text)
    End Function

    ''' <summary>
    ''' Showing the ticker restarts the scroll from the right edge. The timer state follows the
    ''' visibility and the current text.
    ''' </summary>
    Public Sub SetTickerVisible(ByVal IsVisible As Boolean)
        AudienceTickerVisible = IsVisible

        If pnlDynamicTicker IsNot Nothing Then
            pnlDynamicTicker.Visible = AudienceTickerVisible
        End If

        If lblDynamicTicker IsNot Nothing Then
            lblDynamicTicker.Visible = AudienceTickerVisible
        End If

        ApplyResponsiveLayout()

        If AudienceTickerVisible Then
            ResetTickerPosition()
        End If

        UpdateTickerTimerState()
    End Sub

    ''' <summary>
    ''' The text is stored even when it is hidden. It is shown only when requested and not blank.
    ''' The background is recomputed because the hide-graphic rule depends on whether the text is
    ''' visible.
    ''' </summary>
    Public Sub SetIdleMessage(ByVal MessageText As String, ByVal IsVisible As Boolean)
        If lblDynamicIdleMessage Is Nothing Then
            Exit Sub
        End If

        lblDynamicIdleMessage.UseMnemonic = False
        ' The idle/congratulations text itself is tokenised in lyricsaudience.ini,
        ' e.g. _apos_s and _comma_. Display the resolved reading and allow wrapping
        ' inside the centre-screen message box.
        Dim DisplayMessageText As String = If(MessageText, "")
        AudienceIdleMessageRequestedVisible = IsVisible AndAlso Not String.IsNullOrWhiteSpace(DisplayMessageText)
        lblDynamicIdleMessage.Text = DisplayMessageText
        lblDynamicIdleMessage.Visible = AudienceIdleMessageRequestedVisible

        ApplyAudienceBackgroundState()

        If AudienceIdleMessageRequestedVisible Then
            lblDynamicIdleMessage.BringToFront()
        End If

        ApplyAudienceQrCodeVisibility()
    End Sub


    ''' <summary>
    ''' Hiding the lyrics does not bring back the idle background or the QR code. Those need their
    ''' own setters. Showing the lyrics clears them and parks the video.
    ''' </summary>
    Public Sub SetLyricsVisible(ByVal IsVisible As Boolean)
        If picDynamicAudienceLyrics Is Nothing Then
            Exit Sub
        End If

        picDynamicAudienceLyrics.Visible = IsVisible

        If IsVisible Then
            SetIdleQrCodeActive(False)
            SetIdleBackgroundActive(False)
            ParkAudienceVideoPlayer()
            picDynamicAudienceLyrics.BringToFront()
        End If

        If lblDynamicIdleMessage IsNot Nothing AndAlso lblDynamicIdleMessage.Visible Then
            lblDynamicIdleMessage.BringToFront()
        End If

        ApplyAudienceQrCodeVisibility()
    End Sub
    ''' <summary>
    ''' A trimmed, case-insensitive "Bottom" gives Bottom. Any other value, including Nothing, gives
    ''' Top.
    ''' </summary>
    Private Function NormaliseTickerPosition(ByVal PositionText As String) As String
        Dim SafePosition As String = If(PositionText, "").Trim()

        If String.Equals(SafePosition, AudienceTickerPositionBottom, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(SafePosition, AudienceTickerPositionBottom, StringComparison.OrdinalIgnoreCase) Then
            Return AudienceTickerPositionBottom
        End If
        Return AudienceTickerPositionTop
    End Function

    Private Function IsTickerAtBottom() As Boolean
        Return String.Equals(AudienceTickerPosition, AudienceTickerPositionBottom, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Sizes the ticker band, the fonts and the scroll speed from the client area, and exits while
    ''' the interface is unbuilt or has zero size. At 1920x1080 with 12% the band is
    ''' CInt(129.6)=130, within 52–260. The ticker font is 130*0.42=54.6 pt, within 20–92, and the
    ''' idle font is 1080*0.075=81 pt.
    ''' </summary>
    Private Sub ApplyResponsiveLayout()
        If Not InterfaceBuilt OrElse AudienceLayout Is Nothing OrElse pnlDynamicTicker Is Nothing OrElse lblDynamicTicker Is Nothing OrElse lblDynamicIdleMessage Is Nothing Then
            Exit Sub
        End If

        If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then
            Exit Sub
        End If

        ' Formula for the ticker band:
        '
        '     desired percentage of screen height / 100
        '
        ' Example: 0.12 * 1080 pixels = 129.6 pixels
        '
        ' The clamp below avoids a ridiculous layout.
        Dim TickerRow As Integer = 0
        Dim DisplayRow As Integer = 1
        If IsTickerAtBottom() Then
            TickerRow = 1
            DisplayRow = 0
        End If

        ' SetRow is called only when the row differs, which avoids an extra layout pass on every
        ' resize.
        If AudienceLayout.GetRow(pnlDynamicTicker) <> TickerRow Then
            AudienceLayout.SetRow(pnlDynamicTicker, TickerRow)
        End If

        If AudienceLayout.GetRow(pnlMainDisplay) <> DisplayRow Then
            AudienceLayout.SetRow(pnlMainDisplay, DisplayRow)
        End If

        ' A hidden ticker gets a zero-height absolute row, so the main display takes the full
        ' height.
        If Not AudienceTickerVisible Then
            AudienceLayout.RowStyles(DisplayRow).SizeType = SizeType.Percent
            AudienceLayout.RowStyles(DisplayRow).Height = 100.0F
            AudienceLayout.RowStyles(TickerRow).SizeType = SizeType.Absolute
            AudienceLayout.RowStyles(TickerRow).Height = 0.0F

            pnlDynamicTicker.Visible = False
            lblDynamicTicker.Visible = False
        Else
            ' Clamped again here to 0.06–0.22, so the range holds even if TickerHeightPercent was
            ' set by other means.
            Dim SafeTickerHeightPercent As Single = TickerHeightPercent / 100.0F
            If SafeTickerHeightPercent < 0.06F Then SafeTickerHeightPercent = 0.06F
            If SafeTickerHeightPercent > 0.22F Then SafeTickerHeightPercent = 0.22F

            Dim TickerHeight As Integer = CInt(ClientSize.Height * SafeTickerHeightPercent)
            TickerHeight = Math.Max(52, Math.Min(260, TickerHeight))

            AudienceLayout.RowStyles(DisplayRow).SizeType = SizeType.Percent
            AudienceLayout.RowStyles(DisplayRow).Height = 100.0F
            AudienceLayout.RowStyles(TickerRow).SizeType = SizeType.Absolute
            AudienceLayout.RowStyles(TickerRow).Height = TickerHeight

            pnlDynamicTicker.Visible = True
            lblDynamicTicker.Visible = True
            pnlDynamicTicker.BackColor = AudienceTickerBackgroundColour
            pnlDynamicTicker.Margin = New Padding(0)
            pnlDynamicTicker.Padding = New Padding(0)

            Dim TickerFontSize As Single = CSng(TickerHeight * 0.42)
            TickerFontSize = Math.Max(20.0F, Math.Min(92.0F, TickerFontSize))
            ApplyLabelFont(lblDynamicTicker, TickerFontSize, FontStyle.Bold)

            ' One line only. The label is made as wide as its measured text and
            ' the line is centred vertically in the ticker band.
            lblDynamicTicker.AutoSize = False
            lblDynamicTicker.BackColor = Color.Transparent
            lblDynamicTicker.ForeColor = AudienceTickerTextColour
            lblDynamicTicker.TextAlign = ContentAlignment.MiddleLeft
            lblDynamicTicker.Top = 0
            ' The label spans the band's full height, and MiddleLeft alignment centres the line
            ' vertically.
            lblDynamicTicker.Height = Math.Max(1, pnlDynamicTicker.ClientSize.Height)
            Dim MeasuredTickerSize As Size = TextRenderer.MeasureText(lblDynamicTicker.Text, lblDynamicTicker.Font, New Size(Integer.MaxValue, lblDynamicTicker.Height), TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix)
            ' The width is at least the band width, plus a 120-pixel tail after the text. The tick
            ' handler wraps only once the label's right edge has passed the left side.
            lblDynamicTicker.Width = Math.Max(pnlDynamicTicker.ClientSize.Width, MeasuredTickerSize.Width + 120)
        End If

        ' Large legible sans-serif text for the idle message.
        Dim IdleMessageFontSize As Single = CSng(ClientSize.Height * 0.075)
        IdleMessageFontSize = Math.Max(28.0F, Math.Min(120.0F, IdleMessageFontSize))
        ApplyLabelFont(lblDynamicIdleMessage, IdleMessageFontSize, FontStyle.Bold)

        ' The base step is at least 3 pixels and grows with width, with 1920/650 giving 2.95,
        ' raised to 3. Speed level 5 gives 3 pixels per tick, level 10 gives 6 and level 1 gives
        ' 0.6.
        Dim TickerStep As Single = Math.Max(3.0F, ClientSize.Width / 650.0F)
        Dim SpeedMultiplier As Single = TickerSpeedLevel / 5.0F
        If SpeedMultiplier < 0.2F Then SpeedMultiplier = 0.2F
        If SpeedMultiplier > 2.0F Then SpeedMultiplier = 2.0F
        TickerPixelsPerTick = TickerStep * SpeedMultiplier

        ApplyAudienceQrCodeLayout()
    End Sub

    ''' <summary>
    ''' Keeps the current position and colours and changes only height and speed.
    ''' </summary>
    Public Sub SetTickerSettings(ByVal HeightPercent As Integer, ByVal SpeedLevel As Integer)
        SetTickerSettings(HeightPercent, SpeedLevel, AudienceTickerPosition, AudienceTickerTextColour, AudienceTickerBackgroundColour)
    End Sub

    ''' <summary>
    ''' Height is clamped to 6–22 and speed to 1–10. Color.Empty keeps the existing ticker colour.
    ''' Applying the settings restarts the scroll from the right edge.
    ''' </summary>
    Public Sub SetTickerSettings(ByVal HeightPercent As Integer, ByVal SpeedLevel As Integer, ByVal TickerPosition As String, ByVal TickerTextColour As Color, ByVal TickerBackgroundColour As Color)
        If HeightPercent < 6 Then HeightPercent = 6
        If HeightPercent > 22 Then HeightPercent = 22
        If SpeedLevel < 1 Then SpeedLevel = 1
        If SpeedLevel > 10 Then SpeedLevel = 10

        TickerHeightPercent = HeightPercent
        TickerSpeedLevel = SpeedLevel
        AudienceTickerPosition = NormaliseTickerPosition(TickerPosition)
        If Not TickerTextColour.IsEmpty Then
            AudienceTickerTextColour = TickerTextColour
        End If
        If Not TickerBackgroundColour.IsEmpty Then
            AudienceTickerBackgroundColour = TickerBackgroundColour
        End If

        ApplyResponsiveLayout()
        ResetTickerPosition()
        UpdateTickerTimerState()
    End Sub

    ''' <summary>
    ''' A new font is created only when the size differs by at least 0.5 pt or the style differs, so
    ''' repeated layouts at the same size do not create new fonts. The replaced font is passed to
    ''' DisposeReplacedFont with the label.
    ''' </summary>
    Private Sub ApplyLabelFont(ByVal TargetLabel As Label, ByVal FontSize As Single, ByVal FontStyleValue As FontStyle)
        If TargetLabel Is Nothing Then
            Exit Sub
        End If

        If TargetLabel.Font Is Nothing OrElse Not (Math.Abs(TargetLabel.Font.Size - FontSize) < 0.5F) OrElse TargetLabel.Font.Style <> FontStyleValue Then
            Dim OldFont As Font = TargetLabel.Font
            TargetLabel.Font = New Font("Arial Narrow", FontSize, FontStyleValue, GraphicsUnit.Point)
            DisposeReplacedFont(OldFont, TargetLabel)
        End If
    End Sub


    ''' <summary>
    ''' Moves the label left by the accumulated float step. For a 1920-wide band and a 2500-wide
    ''' label at 3 pixels per tick, the label starts at Left 1920 and wraps after about
    ''' (1920+2500)/3 ≈ 1474 ticks.
    ''' </summary>
    Private Sub TickerTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If lblDynamicTicker Is Nothing OrElse pnlDynamicTicker Is Nothing Then
            Exit Sub
        End If

        TickerLeftPosition -= TickerPixelsPerTick
        lblDynamicTicker.Left = CInt(TickerLeftPosition)

        If lblDynamicTicker.Right < 0 Then
            ResetTickerPosition()
        End If
    End Sub

    ''' <summary>
    ''' Places the label just beyond the band's right edge, so the text scrolls in from off-screen.
    ''' It also resets the height to the band's current height.
    ''' </summary>
    Private Sub ResetTickerPosition()
        If lblDynamicTicker Is Nothing OrElse pnlDynamicTicker Is Nothing Then
            Exit Sub
        End If

        lblDynamicTicker.AutoSize = False
        lblDynamicTicker.Top = 0
        lblDynamicTicker.Height = Math.Max(1, pnlDynamicTicker.ClientSize.Height)
        lblDynamicTicker.BackColor = Color.Transparent
        TickerLeftPosition = pnlDynamicTicker.ClientSize.Width
        lblDynamicTicker.Left = CInt(TickerLeftPosition)
    End Sub

    ''' <summary>
    ''' Fits the label to the full band height with MiddleLeft alignment, which centres the single
    ''' line vertically without changing Left.
    ''' </summary>
    Private Sub CentreTickerVertically()
        If lblDynamicTicker Is Nothing OrElse pnlDynamicTicker Is Nothing Then
            Exit Sub
        End If

        lblDynamicTicker.AutoSize = False
        lblDynamicTicker.Top = 0
        lblDynamicTicker.Height = Math.Max(1, pnlDynamicTicker.ClientSize.Height)
        lblDynamicTicker.TextAlign = ContentAlignment.MiddleLeft
    End Sub

    ''' <summary>
    ''' The timer runs only while the ticker is enabled, its panel is visible and the label has
    ''' non-blank text. An empty ticker uses no timer ticks.
    ''' </summary>
    Private Sub UpdateTickerTimerState()
        If TickerTimer Is Nothing OrElse pnlDynamicTicker Is Nothing OrElse lblDynamicTicker Is Nothing Then
            Exit Sub
        End If

        TickerTimer.Enabled = AudienceTickerVisible AndAlso pnlDynamicTicker.Visible AndAlso Not String.IsNullOrWhiteSpace(lblDynamicTicker.Text)
    End Sub

    ''' <summary>
    ''' A resize changes the band width, so the scroll restarts from the new right edge after the
    ''' layout is recomputed.
    ''' </summary>
    Private Sub frmAudienceDisplay_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If InterfaceBuilt Then
            ApplyResponsiveLayout()
            ApplyAudienceQrCodeLayout()
            ResetTickerPosition()
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped and unhooked first, so no tick touches controls during teardown. Player
    ''' errors during release are ignored so that closing always completes.
    ''' </summary>
    Private Sub frmAudienceDisplay_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If TickerTimer IsNot Nothing Then
            TickerTimer.Stop()
            RemoveHandler TickerTimer.Tick, AddressOf TickerTimer_Tick
            TickerTimer.Dispose()
            TickerTimer = Nothing
        End If

        ' Release the video player before the display closes so the operating
        ' system regains the decoder.
        Try
            If AudienceVideoPlayer IsNot Nothing Then
                AudienceVideoPlayer.Ctlcontrols.stop()
                AudienceVideoPlayer.URL = ""
                AudienceVideoPlayer.Dispose()
                AudienceVideoPlayer = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The rate is clamped to 0.5–2.0. Mute is set before and after the rate change, so the player
    ''' stays muted.
    ''' </summary>
    Public Sub SetAudienceVideoPlaybackRate(ByVal PlaybackRate As Double)
        If AudienceVideoPlayer Is Nothing Then
            Exit Sub
        End If

        Try
            If PlaybackRate < 0.5 Then PlaybackRate = 0.5
            If PlaybackRate > 2.0 Then PlaybackRate = 2.0
            AudienceVideoPlayer.settings.mute = True
            AudienceVideoPlayer.settings.rate = PlaybackRate
            AudienceVideoPlayer.settings.mute = True
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Esc closes the form from any focused control. Returning True marks the key as handled, so it
    ''' is not passed on.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Emergency exit. The audience display is normally hidden from users,
        ' but when testing we need Esc to close the Windows form cleanly.
        If keyData = Keys.Escape Then
            Me.Close()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class

' Shows a fixed-size wait dialog with either one progress stage, or two stacked stages: a library
' scan drawn as an animated marquee and a catalogue update drawn as a counted bar. A five-row
' table holds the heading, the status, the main bar, and the catalogue label and bar. The last two
' rows have zero height until the dialog switches to two-stage. UpdateProgress always returns the
' dialog to one stage, and every library-scan and catalogue method switches to two stages if
' needed, so the layout follows whichever method the caller uses last. Each public method exits
' quietly once the form is disposed and ends with Refresh, which repaints at once instead of
' waiting for the message loop.
Imports System.Drawing
Imports System.Windows.Forms

Public Class frmKaraPlayerProgressDialog
    Inherits Form
#Region "Constructors / Destructors"
    ''' <summary>
    ''' Builds every control in code and starts in the single-stage layout at a client height of
    ''' 170.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Text = "Please Wait"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ' Without a control box the title bar has no close button, so the dialog stays up until
        ' the owning code closes it.
        ControlBox = False
        AutoScaleMode = AutoScaleMode.Dpi

        MainLayout = New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 5,
                .Padding = New Padding(18),
                .Margin = New Padding(0)
            }
        MainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The first three rows take 46, 42 and 36 pixels. Rows 3 and 4 start at zero and get 42
        ' and 36 in UseTwoStageLayout, which adds 78 pixels, exactly the gap between 248 and 170.
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))
        MainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))

        lblHeading = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = "Working", .TextAlign = ContentAlignment.MiddleLeft}
        lblStatus = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = "", .TextAlign = ContentAlignment.MiddleLeft}
        ' The marquee speed is set here but has no visible effect while the style is Continuous,
        ' so the bar shows as empty until a caller sets it.
        pgbProgress = New ProgressBar() With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 100, .Value = 0, .Style = ProgressBarStyle.Continuous, .MarqueeAnimationSpeed = 30}
        lblCatalogueStatus = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = "", .TextAlign = ContentAlignment.MiddleLeft, .Visible = False}
        pgbCatalogueProgress = New ProgressBar() With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 100, .Value = 0, .Style = ProgressBarStyle.Continuous, .Visible = False}

        KaraPlayerStyleHelper.AddThemeTag(lblHeading, "Heading")
        KaraPlayerStyleHelper.AddThemeTag(lblStatus, "Status")
        KaraPlayerStyleHelper.AddThemeTag(lblCatalogueStatus, "Status")

        MainLayout.Controls.Add(lblHeading, 0, 0)
        MainLayout.Controls.Add(lblStatus, 0, 1)
        MainLayout.Controls.Add(pgbProgress, 0, 2)
        MainLayout.Controls.Add(lblCatalogueStatus, 0, 3)
        MainLayout.Controls.Add(pgbCatalogueProgress, 0, 4)

        Controls.Add(MainLayout)
        KaraPlayerStyleHelper.ApplyDialogFormStyle(Me)
        ' Called after the style helper runs, so the size is pinned against the final form
        ' settings.
        SetFixedClientHeight(SingleStageClientHeight)
    End Sub
#End Region

#Region "Constants"
    Private Const SingleStageClientHeight As Integer = 170
    Private Const TwoStageClientHeight As Integer = 248
#End Region

#Region "Declarations"
    Private MainLayout As TableLayoutPanel

    Private lblHeading As Label

    Private lblStatus As Label

    Private pgbProgress As ProgressBar

    Private lblCatalogueStatus As Label

    Private pgbCatalogueProgress As ProgressBar

    ''' <summary>
    ''' Tracks the current layout so that methods switch layout and resize only when the state
    ''' actually changes, except BeginLibraryScanProgress, which always switches.
    ''' </summary>
    Private TwoStageProgressActive As Boolean = False

#End Region

#Region "Interface Methods"
    ''' <summary>
    ''' Single-stage update: if a two-stage sequence was showing, calling this collapses the
    ''' catalogue rows and shrinks the dialog first.
    ''' </summary>
    Public Sub UpdateProgress(HeadingText As String,
                              StatusText As String,
                              CurrentValue As Integer,
                              MaximumValue As Integer)
        'Make sure we are still available
        If Me.IsDisposed Then Exit Sub

        If TwoStageProgressActive Then UseSingleStageLayout()

        If lblHeading IsNot Nothing Then lblHeading.Text = HeadingText
        If lblStatus IsNot Nothing Then lblStatus.Text = StatusText

        If pgbProgress IsNot Nothing Then
            pgbProgress.Style = ProgressBarStyle.Continuous
            ' Stops any marquee animation left over from a library scan before the bar shows a
            ' counted value.
            pgbProgress.MarqueeAnimationSpeed = 0
            SetProgressBarValue(pgbProgress, CurrentValue, MaximumValue)
        End If

        Refresh()
    End Sub

    ''' <summary>
    ''' Starts the two-stage sequence: the scan bar becomes an animated marquee and the catalogue
    ''' bar is reset to zero with a waiting message.
    ''' </summary>
    Public Sub BeginLibraryScanProgress(HeadingText As String,
                                        ScanStatusText As String)
        'Make sure we are still available
        If Me.IsDisposed Then Exit Sub

        UseTwoStageLayout()

        lblHeading.Text = HeadingText
        lblStatus.Text = ScanStatusText
        ' Marquee style ignores Value, but resetting the range and value means a later switch back
        ' to Continuous starts from an empty bar.
        pgbProgress.Minimum = 0
        pgbProgress.Maximum = 100
        pgbProgress.Value = 0
        pgbProgress.Style = ProgressBarStyle.Marquee
        pgbProgress.MarqueeAnimationSpeed = 30
        lblCatalogueStatus.Text = "Waiting to update catalogue."

        pgbCatalogueProgress.Style = ProgressBarStyle.Continuous
        pgbCatalogueProgress.Minimum = 0
        pgbCatalogueProgress.Maximum = 100
        pgbCatalogueProgress.Value = 0

        Refresh()
    End Sub

    ''' <summary>
    ''' Changes only the scan status text and makes sure the scan bar is animating.
    ''' </summary>
    Public Sub UpdateLibraryScanProgress(StatusText As String)
        'Make sure we are still available
        If Me.IsDisposed Then Exit Sub

        If TwoStageProgressActive = False Then UseTwoStageLayout()

        lblStatus.Text = StatusText

        ' Repeated status updates leave a running marquee alone. The bar is only rebuilt as a
        ' marquee after a completion call or UpdateProgress has turned it into a continuous bar.
        If pgbProgress.Style <> ProgressBarStyle.Marquee Then
            pgbProgress.Minimum = 0
            pgbProgress.Maximum = 100
            pgbProgress.Value = 0
            pgbProgress.Style = ProgressBarStyle.Marquee
        End If

        pgbProgress.MarqueeAnimationSpeed = 30
        Refresh()
    End Sub

    ''' <summary>
    ''' Ends the scan stage by turning the marquee into a full continuous bar at 100 of 100.
    ''' </summary>
    Public Sub CompleteLibraryScanProgress(StatusText As String)
        'Make sure we are still available
        If Me.IsDisposed Then Exit Sub

        If TwoStageProgressActive = False Then UseTwoStageLayout()

        lblStatus.Text = StatusText
        pgbProgress.MarqueeAnimationSpeed = 0
        pgbProgress.Style = ProgressBarStyle.Continuous
        pgbProgress.Minimum = 0
        pgbProgress.Maximum = 100
        pgbProgress.Value = 100
        Refresh()
    End Sub

    ''' <summary>
    ''' Shows an empty catalogue bar sized to MaximumValue. A zero or negative maximum falls back to
    ''' an empty 0 to 100 bar inside SetProgressBarValue.
    ''' </summary>
    Public Sub BeginCatalogueProgress(StatusText As String,
                                      MaximumValue As Integer)
        'Make sure we are still available
        If Me.IsDisposed Then Exit Sub

        If TwoStageProgressActive = False Then UseTwoStageLayout()

        lblCatalogueStatus.Text = StatusText
        pgbCatalogueProgress.Style = ProgressBarStyle.Continuous
        SetProgressBarValue(pgbCatalogueProgress, 0, MaximumValue)
        Refresh()
    End Sub

    Public Sub UpdateCatalogueProgress(StatusText As String,
                                       CurrentValue As Integer,
                                       MaximumValue As Integer)
        'Make sure we are still available
        If Me.IsDisposed Then Exit Sub

        If TwoStageProgressActive = False Then UseTwoStageLayout()

        lblCatalogueStatus.Text = StatusText
        pgbCatalogueProgress.Style = ProgressBarStyle.Continuous
        SetProgressBarValue(pgbCatalogueProgress, CurrentValue, MaximumValue)
        Refresh()
    End Sub

    Public Sub CompleteCatalogueProgress(StatusText As String,
                                         MaximumValue As Integer)
        'Make sure we are still available
        If Me.IsDisposed Then Exit Sub

        If TwoStageProgressActive = False Then UseTwoStageLayout()

        ' Forcing a maximum of at least 1 lets a zero or negative count still show as complete.
        ' For example, MaximumValue 0 gives Maximum 1 and Value 1 rather than an empty bar.
        Dim FinalMaximum As Integer = Math.Max(1, MaximumValue)

        lblCatalogueStatus.Text = StatusText
        pgbCatalogueProgress.Style = ProgressBarStyle.Continuous
        pgbCatalogueProgress.Minimum = 0
        pgbCatalogueProgress.Maximum = FinalMaximum
        pgbCatalogueProgress.Value = FinalMaximum
        Refresh()
    End Sub
#End Region

#Region "Helper Methods"
    Private Sub UseSingleStageLayout()
        TwoStageProgressActive = False
        lblCatalogueStatus.Visible = False
        pgbCatalogueProgress.Visible = False
        ' Indices 3 and 4 are the catalogue rows added last in the constructor. Zero height hides
        ' them without removing their controls.
        MainLayout.RowStyles(3).Height = 0
        MainLayout.RowStyles(4).Height = 0
        SetFixedClientHeight(SingleStageClientHeight)
    End Sub

    ''' <summary>
    ''' Rows are given their height before the controls are made visible, and the form is then grown
    ''' to 248 so the new rows fit.
    ''' </summary>
    Private Sub UseTwoStageLayout()
        TwoStageProgressActive = True
        MainLayout.RowStyles(3).Height = 42
        MainLayout.RowStyles(4).Height = 36
        lblCatalogueStatus.Visible = True
        pgbCatalogueProgress.Visible = True
        SetFixedClientHeight(TwoStageClientHeight)
    End Sub

    ''' <summary>
    ''' ProgressBar throws if Value falls outside Minimum to Maximum, so the range is set first and
    ''' the value is clamped into it. For example, current 150 with maximum 100 shows 100, and
    ''' current -5 shows 0.
    ''' </summary>
    Private Shared Sub SetProgressBarValue(ProgressControl As ProgressBar,
                                           CurrentValue As Integer,
                                           MaximumValue As Integer)
        If ProgressControl Is Nothing Then Exit Sub

        ' A non-positive maximum cannot form a usable range, so the bar is shown empty on the
        ' default 0 to 100 scale.
        If MaximumValue <= 0 Then
            ProgressControl.Minimum = 0
            ProgressControl.Maximum = 100
            ProgressControl.Value = 0
            Exit Sub
        End If

        ProgressControl.Minimum = 0
        ProgressControl.Maximum = MaximumValue
        Dim SafeValue As Integer = Math.Max(0, Math.Min(CurrentValue, MaximumValue))
        ProgressControl.Value = SafeValue
    End Sub

    ''' <summary>
    ''' The old minimum and maximum sizes would clamp the new ClientSize, for instance blocking
    ''' growth from 170 to 248, so they are cleared first. Both are then pinned to the resulting
    ''' outer Size, which stops the user resizing the dialog. The width stays at 520 in every
    ''' layout.
    ''' </summary>
    Private Sub SetFixedClientHeight(RequiredClientHeight As Integer)
        MinimumSize = Size.Empty
        MaximumSize = Size.Empty
        ClientSize = New Size(520, RequiredClientHeight)
        MinimumSize = Size
        MaximumSize = Size
    End Sub
#End Region

End Class

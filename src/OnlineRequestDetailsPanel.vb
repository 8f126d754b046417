' Request-header singer panel. GroupBox supplies the border and caption;
' the labels are laid out in a scrolling panel and measured with
' TextRenderer so wrapped rows get enough height.
Friend Class OnlineRequestDetailsPanel
    Inherits GroupBox

    Private ReadOnly content As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}

    Private ReadOnly singer As New Label With {.AutoSize = False, .UseCompatibleTextRendering = False}
    Private ReadOnly song As New Label With {.AutoSize = False, .UseCompatibleTextRendering = False}
    Private ReadOnly detail As New Label With {.AutoSize = False, .UseCompatibleTextRendering = False}

    ''' <summary>
    ''' Builds the three rows once from the summary. The artist is appended only when it is not
    ''' blank. The detail row is hidden when there are no presenter notes.
    ''' </summary>
    Public Sub New(request As DatabaseHelper.OnlineRequestSummary)
        Text = "Request details"
        Dock = DockStyle.Fill
        Padding = New Padding(10, 5, 10, 8)
        Margin = New Padding(0, 0, 8, 0)
        singer.Text = request.SingerName
        song.Text = request.Title & If(String.IsNullOrWhiteSpace(request.Artist), "", " — " & request.Artist)
        detail.Text = If(String.IsNullOrWhiteSpace(request.NotesForPresenter), "", "Requested: " & request.NotesForPresenter)
        detail.Visible = detail.Text.Length > 0
        content.Controls.AddRange({singer, song, detail})
        Controls.Add(content)
        ' Every resize of the scrolling panel lays the rows out again at the new width.
        AddHandler content.SizeChanged, Sub() Arrange()
    End Sub

    ''' <summary>
    ''' Sets the row fonts and lays the rows out. Returns the height the group box needs to show all
    ''' rows without scrolling.
    ''' </summary>
    Friend Function FitHeader(baseFontSize As Single, availableWidth As Integer) As Integer
        singer.Font = New Font("Arial Narrow", baseFontSize + 2, FontStyle.Bold)
        song.Font = New Font("Arial Narrow", baseFontSize, FontStyle.Bold)
        detail.Font = New Font("Arial Narrow", baseFontSize)
        Arrange()
        ' Before the panel has a real size, width is estimated from availableWidth. For example,
        ' 300 gives 256, and the estimate is never below 160.
        Dim textWidth As Integer = If(content.ClientSize.Width > 100, Math.Max(100, content.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 2), Math.Max(160, availableWidth - 44))
        ' Space taken outside the panel: the caption plus padding, or the measured difference
        ' between box and panel, whichever is larger.
        Dim chrome As Integer = Math.Max(Font.Height + Padding.Vertical + 4, Height - content.ClientSize.Height)
        ' Sums row heights, chrome, margin and 6; for example, rows of 90 with chrome 30 and the
        ' constructor's zero vertical margin give 126.
        Return MeasureContent(textWidth) + chrome + Margin.Vertical + 6
    End Function

    Private Function MeasureContent(width As Integer) As Integer
        Dim total As Integer = 0
        For Each label In {singer, song, detail}
            If label Is detail AndAlso detail.Text.Length = 0 Then Continue For
            ' Width is fixed and height unbounded, so word wrapping shows up as extra height. Each
            ' row gets 5 pixels of spacing, matching Arrange.
            Dim labelHeight As Integer = TextRenderer.MeasureText(label.Text, label.Font, New Size(width, Integer.MaxValue), TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak).Height + 5
            total += labelHeight
        Next
        Return total
    End Function

    Private Sub Arrange()
        ' The content panel and the labels take the group box colours.
        content.BackColor = BackColor
        Dim textWidth As Integer = Math.Max(100, content.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 2)
        ' Starting at the scroll offset (zero or negative) keeps rows in place while the panel is
        ' scrolled.
        Dim top As Integer = content.AutoScrollPosition.Y
        For Each label In {singer, song, detail}
            label.ForeColor = ForeColor
            label.BackColor = BackColor
            ' The empty detail row is skipped, so it takes no space, as in MeasureContent.
            If label Is detail AndAlso detail.Text.Length = 0 Then Continue For
            Dim labelHeight As Integer = TextRenderer.MeasureText(label.Text, label.Font, New Size(textWidth, Integer.MaxValue), TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak).Height + 5
            label.SetBounds(0, top, textWidth, labelHeight)
            top += labelHeight
        Next
    End Sub
End Class

' Runs the audience form on its own display thread and feeds it from other threads through two
' channels: setter calls become closures in a queue, and lyrics arrive as the latest published
' snapshot. A 15 ms timer on the display thread drains up to eight queued closures per tick, then
' renders the CDG lyrics at the snapshot's current time and hands the bitmap to the form. Close
' only raises a flag; the next tick closes the form, and shutdown then disposes everything, runs
' discard actions for leftover commands and raises FormClosed. On Mono the same Run iterator is
' driven by the creating thread's message loop instead of a new STA thread.
Imports System.Collections.Concurrent
Imports System.Threading

Friend NotInheritable Class AudienceDisplayHost

    ''' <summary>
    ''' Each entry pairs the action to run against the form with an optional discard action, which
    ''' is called instead when the command is rejected after close, throws, or is still queued at
    ''' shutdown.
    ''' </summary>
    Private ReadOnly commands As New ConcurrentQueue(Of Tuple(Of Action(Of frmAudienceDisplay), Action))
    ''' <summary>
    ''' Held by both Close and Post, so a command can never be enqueued after the closed flag is
    ''' set; the shutdown drain in Run relies on this to catch every entry.
    ''' </summary>
    Private ReadOnly commandGate As New Object
    Private ReadOnly worker As Thread
    ''' <summary>
    ''' Latest lyrics state, replaced whole by PublishLyrics and read each tick; Nothing means there
    ''' is nothing to show, which clears the rendered image.
    ''' </summary>
    Private snapshot As AudienceLyricsSnapshot
    ''' <summary>
    ''' Kept as an Integer (0 or 1) so it can be set with Interlocked and read with Volatile across
    ''' threads.
    ''' </summary>
    Private closed As Integer
    ''' <summary>
    ''' Written on the display thread and read elsewhere through Interlocked.Read, which keeps
    ''' 64-bit reads whole in 32-bit processes.
    ''' </summary>
    Private frames As Long
    Private paints As Long
    Private renderedTicks As Long
    Private threadId As Integer
    ''' <summary>
    ''' Set to 1 only at the very end of Run, after leftover commands are discarded and just before
    ''' FormClosed is raised.
    ''' </summary>
    Private stopped As Integer
    Private ReadOnly previewOnly As Boolean
    ''' <summary>Mono only: continues Run after the shared message loop ends the context.</summary>
    Private ReadOnly resumeRun As IEnumerator(Of Boolean)

    Public Event FormClosed As FormClosedEventHandler

    Public Sub New(Optional previewOnly As Boolean = False)
        Me.previewOnly = previewOnly
        ' Mono: its X11 driver handles one thread's window events on whichever UI thread reads them
        ' and libgdiplus text drawing is not thread-safe, so a second UI thread corrupts the first.
        ' There the form runs on the creating thread's message loop instead.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            ' Running the iterator up to its Yield sets up the form, handlers and timer on this
            ' thread and then returns here; the creating thread's own message loop drives the
            ' timer from then on.
            resumeRun = Run().GetEnumerator()
            resumeRun.MoveNext()
            Return
        End If
        ' On the worker, MoveNext runs Run to completion: worker is already assigned when the
        ' thread starts, so Run takes the Application.Run branch.
        worker = New Thread(Sub() Run().GetEnumerator().MoveNext()) With {
            .IsBackground = True,
            .Name = "KaraPlayer audience graphics",
            .Priority = ThreadPriority.AboveNormal
        }
        ' Windows Forms needs a single-threaded apartment on the thread that owns the form.
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
    End Sub

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return Volatile.Read(closed) <> 0
        End Get
    End Property

    Friend ReadOnly Property RenderedFrames As Long
        Get
            Return Interlocked.Read(frames)
        End Get
    End Property

    Friend ReadOnly Property RenderedTimeTicks As Long
        Get
            Return Interlocked.Read(renderedTicks)
        End Get
    End Property

    Friend ReadOnly Property PaintedFrames As Long
        Get
            Return Interlocked.Read(paints)
        End Get
    End Property

    Friend ReadOnly Property DisplayThreadId As Integer
        Get
            Return Volatile.Read(threadId)
        End Get
    End Property

    Friend ReadOnly Property HasStopped As Boolean
        Get
            Return Volatile.Read(stopped) <> 0
        End Get
    End Property

    Public Sub PublishLyrics(value As AudienceLyricsSnapshot)
        ' Publishes after close are ignored; each tick reads only the newest reference, so
        ' snapshots replaced between ticks are never rendered.
        If IsDisposed Then Return
        Volatile.Write(snapshot, value)
    End Sub

    Public Sub Close()
        ' Can be called more than once and from any thread; it only marks the host closed and
        ' drops the snapshot, and the display thread notices on its next tick and closes the form.
        SyncLock commandGate
            Interlocked.Exchange(closed, 1)
            Volatile.Write(snapshot, Nothing)
        End SyncLock
    End Sub

    ''' <summary>
    ''' When the host is already closed, discard runs at once on the calling thread; otherwise it
    ''' runs later, either when the command throws or during the shutdown drain.
    ''' </summary>
    Private Sub Post(action As Action(Of frmAudienceDisplay), Optional discard As Action = Nothing)
        SyncLock commandGate
            If Not IsDisposed Then
                commands.Enqueue(Tuple.Create(action, discard))
                Return
            End If
        End SyncLock

        If discard IsNot Nothing Then discard()
    End Sub

    Private Iterator Function Run() As IEnumerable(Of Boolean)
        ' On Mono this is the creating thread's id, since Run starts there.
        Volatile.Write(threadId, Environment.CurrentManagedThreadId)
        Try
            Using form As New frmAudienceDisplay(), renderer As New CdgRenderer(),
                timer As New System.Windows.Forms.Timer() With {.Interval = 15}
                Using context As New ApplicationContext()
                    Dim sourceTicks As Long
                    Dim dedicatedDelayTicks As Long

                    ' Reading Handle creates the window now, binding it to this thread before any
                    ' queued command touches the form.
                    Dim handle = form.Handle
                    ' Reference to the track currently loaded in the renderer; Nothing when no
                    ' track is shown.
                    Dim trackBytes As Byte() = Nothing
                    AddHandler form.LyricsFramePainted, Sub(sender, e) Interlocked.Increment(paints)
                    ' Closing the form by any route marks the host closed and ends the context's
                    ' message loop.
                    AddHandler form.FormClosed, Sub(sender, e)
                                                    Close()
                                                    context.ExitThread()
                                                End Sub
                    AddHandler timer.Tick, Sub()
                                                Try
                                                    Dim now = Stopwatch.GetTimestamp()
                                                    Dim currentSnapshot = Volatile.Read(Me.snapshot)
                                                    ' Logs a stall when ticks arrive at least 150 ms
                                                    ' apart, at most once per 10 s; the first tick is
                                                    ' skipped because sourceTicks starts at 0. With a 10
                                                    ' MHz Stopwatch, a gap of 2,000,000 ticks is 200 ms
                                                    ' and is logged as TickGapMilliseconds=200.
                                                    If sourceTicks <> 0 AndAlso currentSnapshot IsNot Nothing AndAlso
                                                       (now - sourceTicks) * 1000.0 / Stopwatch.Frequency >= 150 AndAlso
                                                       (dedicatedDelayTicks = 0 OrElse
                                                        (now - dedicatedDelayTicks) / Stopwatch.Frequency >= 10) Then
                                                        Dim delayTickGap = (now - sourceTicks) * 1000.0 / Stopwatch.Frequency
                                                        dedicatedDelayTicks = now
                                                        ' The log write runs on the thread pool rather than
                                                        ' on the display thread.
                                                        ThreadPool.QueueUserWorkItem(
                                                            Sub(state) KaraPlayerDiagnosticsHelper.LogEvent(
                                                                String.Format("Dedicated audience delay: TickGapMilliseconds={0:F0}", delayTickGap)))
                                                    End If
                                                    sourceTicks = now
                                                    ' A Close from another thread takes effect here: the
                                                    ' form is closed and the loop ended, which moves Run
                                                    ' past its message loop into cleanup.
                                                    If Me.IsDisposed Then
                                                        form.Close()
                                                        context.ExitThread()
                                                        Return
                                                    End If

                                                    Dim command As Tuple(Of Action(Of frmAudienceDisplay), Action) = Nothing
                                                    ' At most eight commands run per tick, so a burst of
                                                    ' setters cannot hold up rendering; the rest wait
                                                    ' for later ticks. A failing command runs its
                                                    ' discard and is logged, and the loop goes on.
                                                    For index = 1 To 8
                                                        If Not commands.TryDequeue(command) Then Exit For
                                                        Try
                                                            command.Item1.Invoke(form)
                                                        Catch ex As Exception
                                                            If command.Item2 IsNot Nothing Then command.Item2.Invoke()
                                                            KaraPlayerDiagnosticsHelper.LogEvent(
                                                                "Audience command failed: " & ex.ToString())
                                                        End Try
                                                    Next

                                                    Dim lyricsSnapshot = Volatile.Read(Me.snapshot)
                                                    ' With no snapshot, the renderer and image are
                                                    ' cleared only once, on the change away from a
                                                    ' loaded track.
                                                    If lyricsSnapshot Is Nothing Then
                                                        If trackBytes IsNot Nothing Then
                                                            trackBytes = Nothing
                                                            renderer.ClearTrack()
                                                            form.UpdateLyricsImage(Nothing)
                                                        End If
                                                        Return
                                                    End If

                                                    ' Compared by reference: a new array reloads the
                                                    ' renderer even when its contents are identical, and
                                                    ' republishing the same array does not.
                                                    Dim trackChanged = Not Object.ReferenceEquals(trackBytes, lyricsSnapshot.Data)
                                                    If trackChanged Then
                                                        trackBytes = lyricsSnapshot.Data
                                                        renderer.LoadBytes(trackBytes)
                                                    End If

                                                    Dim time As TimeSpan
                                                    ' A new bitmap is made only when the snapshot yields
                                                    ' a time and either RenderToTime returns True or the
                                                    ' track was just loaded.
                                                    If lyricsSnapshot.TryGetTime(time) AndAlso
                                                       (renderer.RenderToTime(time) Or trackChanged) Then
                                                        form.UpdateLyricsImage(renderer.CreateBitmap())
                                                        Interlocked.Exchange(Me.renderedTicks, time.Ticks)
                                                        Interlocked.Increment(frames)
                                                    End If
                                                Catch ex As Exception
                                                    ' Any other error in a tick is logged and shuts the
                                                    ' whole display down.
                                                    KaraPlayerDiagnosticsHelper.LogEvent(
                                                        "Audience graphics worker failed: " & ex.ToString())
                                                    Me.Close()
                                                    form.Close()
                                                    context.ExitThread()
                                                End Try
                                            End Sub

                    timer.Start()
                    If worker Is Nothing Then
                        ' Mono: the creating thread's loop runs the form; the context's end resumes here.
                        AddHandler context.ThreadExit, Sub() resumeRun.MoveNext()
                        Yield True
                    Else
                        Application.Run(context)
                    End If
                    ' Reached once the message loop ends, or once the ThreadExit handler resumes
                    ' the Mono iterator; images are cleared on the form before the Using blocks
                    ' dispose it.
                    timer.Stop()
                    form.UpdateLyricsImage(Nothing)
                    form.SetIdleQrCodeImage(Nothing)
                End Using
            End Using
        Catch ex As Exception
            KaraPlayerDiagnosticsHelper.LogEvent(
                "Audience display thread failed: " & ex.ToString())
        Finally
            ' Closing first means Post can no longer enqueue, so the drain below sees every
            ' command that will ever be queued, and each gets its discard.
            Close()
            Dim discard As Tuple(Of Action(Of frmAudienceDisplay), Action) = Nothing
            While commands.TryDequeue(discard)
                If discard.Item2 IsNot Nothing Then discard.Item2.Invoke()
            End While
            Interlocked.Exchange(stopped, 1)
            Try
                ' Raised on the thread that ran Run, with UserClosing whatever ended the display;
                ' an exception from a handler is logged and does not escape.
                RaiseEvent FormClosed(Me, New FormClosedEventArgs(CloseReason.UserClosing))
            Catch ex As Exception
                KaraPlayerDiagnosticsHelper.LogEvent(
                    "Audience close notification failed: " & ex.ToString())
            End Try
        End Try
    End Function

    Public Sub SetIdleQrCodeImage(image As Image)
        ' If the command is rejected or throws, the image is disposed; once the form's method has
        ' run, this closure no longer disposes it.
        Post(Sub(form) form.SetIdleQrCodeImage(image), Sub() If image IsNot Nothing Then image.Dispose())
    End Sub

    Public Sub SetMediaStretchToFill(StretchToFill As Boolean)
        Post(Sub(form) form.SetMediaStretchToFill(StretchToFill))
    End Sub

    Public Sub SetIdleBackgroundColour(BackgroundColour As Color)
        Post(Sub(form) form.SetIdleBackgroundColour(BackgroundColour))
    End Sub

    Public Sub SetIdleBackgroundActive(IsActive As Boolean)
        Post(Sub(form) form.SetIdleBackgroundActive(IsActive))
    End Sub

    Public Sub SetIdleQrCodeSettings(ShowWhenIdle As Boolean, QrPosition As String, QrSize As String)
        Post(Sub(form) form.SetIdleQrCodeSettings(ShowWhenIdle, QrPosition, QrSize))
    End Sub

    Public Sub SetIdleQrCodeActive(IsActive As Boolean)
        Post(Sub(form) form.SetIdleQrCodeActive(IsActive))
    End Sub

    Public Sub LoadAudienceVideo(VideoPath As String)
        Post(Sub(form) form.LoadAudienceVideo(VideoPath))
    End Sub

    Public Sub PlayAudienceVideo(VideoPath As String, Optional StartSeconds As Double = 0)
        Post(Sub(form) form.PlayAudienceVideo(VideoPath, StartSeconds))
    End Sub

    Public Sub PauseAudienceVideo()
        Post(Sub(form) form.PauseAudienceVideo())
    End Sub

    Public Sub StopAudienceVideo()
        Post(Sub(form) form.StopAudienceVideo())
    End Sub

    Public Sub SeekAudienceVideo(TargetSeconds As Double)
        Post(Sub(form) form.SeekAudienceVideo(TargetSeconds))
    End Sub

    Public Sub SetIdleMessageTextColourSettings(AutoContrast As Boolean, ManualTextColour As Color)
        Post(Sub(form) form.SetIdleMessageTextColourSettings(AutoContrast, ManualTextColour))
    End Sub

    Public Sub SetHideIdleGraphicWhenTextVisible(HideWhenTextVisible As Boolean)
        Post(Sub(form) form.SetHideIdleGraphicWhenTextVisible(HideWhenTextVisible))
    End Sub

    Public Sub SetIdleBackgroundImageSettings(ImageEnabled As Boolean, ImagePath As String)
        Post(Sub(form) form.SetIdleBackgroundImageSettings(ImageEnabled, ImagePath))
    End Sub

    Public Sub SetVideoVisible(IsVisible As Boolean)
        Post(Sub(form) form.SetVideoVisible(IsVisible))
    End Sub

    Public Sub ShowOnAudienceScreen()
        Post(Sub(form)
                 ' Preview mode shows a small 320 by 240 window at (20, 20), kept out of the
                 ' taskbar, instead of moving the form to the audience screen.
                 If previewOnly Then
                     form.StartPosition = FormStartPosition.Manual
                     form.Location = New Point(20, 20)
                     form.Size = New Size(320, 240)
                     form.ShowInTaskbar = False
                     form.Show()
                 Else
                     form.ShowOnAudienceScreen()
                 End If
             End Sub)
    End Sub

    Public Sub SetTickerText(MessageText As String)
        Post(Sub(form) form.SetTickerText(MessageText))
    End Sub

    Public Sub SetTickerVisible(IsVisible As Boolean)
        Post(Sub(form) form.SetTickerVisible(IsVisible))
    End Sub

    Public Sub SetIdleMessage(MessageText As String, IsVisible As Boolean)
        Post(Sub(form) form.SetIdleMessage(MessageText, IsVisible))
    End Sub

    Public Sub SetLyricsVisible(IsVisible As Boolean)
        Post(Sub(form) form.SetLyricsVisible(IsVisible))
    End Sub

    Public Sub SetTickerSettings(HeightPercent As Integer, SpeedLevel As Integer)
        Post(Sub(form) form.SetTickerSettings(HeightPercent, SpeedLevel))
    End Sub

    Public Sub SetTickerSettings(HeightPercent As Integer, SpeedLevel As Integer,
                                 TickerPosition As String, TickerTextColour As Color,
                                 TickerBackgroundColour As Color)
        Post(Sub(form) form.SetTickerSettings(HeightPercent, SpeedLevel, TickerPosition,
                                              TickerTextColour, TickerBackgroundColour))
    End Sub

    Public Sub SetAudienceVideoPlaybackRate(PlaybackRate As Double)
        Post(Sub(form) form.SetAudienceVideoPlaybackRate(PlaybackRate))
    End Sub

End Class

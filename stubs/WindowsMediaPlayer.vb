' Stand-in for the Windows Media Player ActiveX control (AxWMPLib/WMPLib), a renderer that is not
' to be had here. It draws no video. It keeps URL, settings and Ctlcontrols, reads the media's
' duration with ffprobe, runs a clock scaled by settings.rate, and raises PlayStateChange for play,
' pause, stop and media end on its own UI thread.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Forms

Namespace Global.WMPLib

    Public Enum WMPPlayState
        wmppsUndefined = 0
        wmppsStopped = 1
        wmppsPaused = 2
        wmppsPlaying = 3
        wmppsScanForward = 4
        wmppsScanReverse = 5
        wmppsBuffering = 6
        wmppsWaiting = 7
        wmppsMediaEnded = 8
        wmppsTransitioning = 9
        wmppsReady = 10
        wmppsReconnecting = 11
    End Enum

    Public Class IWMPSettings
        Friend Owner As AxWMPLib.AxWindowsMediaPlayer
        Public Property mute As Boolean
        Public Property autoStart As Boolean = True
        Private RateValue As Double = 1.0

        Public Property rate As Double
            Get
                Return RateValue
            End Get
            Set(value As Double)
                Owner.Rebase()
                RateValue = value
            End Set
        End Property
    End Class

    Public Class IWMPControls
        Friend Owner As AxWMPLib.AxWindowsMediaPlayer

        Public Property currentPosition As Double
            Get
                Return Owner.CurrentSeconds()
            End Get
            Set(value As Double)
                Owner.SeekTo(value)
            End Set
        End Property

        Public Sub play()
            Owner.ChangeState(WMPPlayState.wmppsPlaying)
        End Sub

        Public Sub pause()
            Owner.ChangeState(WMPPlayState.wmppsPaused)
        End Sub

        Public Sub [stop]()
            Owner.SeekTo(0)
            Owner.ChangeState(WMPPlayState.wmppsStopped)
        End Sub
    End Class

    Public Class IWMPMedia
        Public ReadOnly Property duration As Double

        Friend Sub New(durationSeconds As Double)
            duration = durationSeconds
        End Sub
    End Class

End Namespace

Namespace Global.AxWMPLib

    Public Class _WMPOCXEvents_PlayStateChangeEvent
        Public newState As Integer

        Public Sub New(newState As Integer)
            Me.newState = newState
        End Sub
    End Class

    Public Delegate Sub _WMPOCXEvents_PlayStateChangeEventHandler(sender As Object, e As _WMPOCXEvents_PlayStateChangeEvent)

    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements ISupportInitialize

        Private UrlValue As String = String.Empty
        Private Media As WMPLib.IWMPMedia
        Private State As WMPLib.WMPPlayState = WMPLib.WMPPlayState.wmppsUndefined
        ''' <summary>Media seconds at the last start, seek or rate change.</summary>
        Private BaseSeconds As Double
        Private ReadOnly Clock As New Stopwatch()
        Private WithEvents EndTimer As New Timer() With {.Interval = 100}

        Public ReadOnly Property settings As New WMPLib.IWMPSettings()
        Public ReadOnly Property Ctlcontrols As New WMPLib.IWMPControls()
        ''' <summary>
        ''' uiMode and stretchToFit are only stored in this stub and change nothing, while the real
        ''' control uses them to switch its on-screen controls and to scale video to the window.
        ''' </summary>
        Public Property uiMode As String = "full"
        Public Property stretchToFit As Boolean

        Public Event PlayStateChange As _WMPOCXEvents_PlayStateChangeEventHandler

        Public Sub New()
            settings.Owner = Me
            Ctlcontrols.Owner = Me
            BackColor = Drawing.Color.Black
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public ReadOnly Property playState As WMPLib.WMPPlayState
            Get
                Return State
            End Get
        End Property

        Public ReadOnly Property currentMedia As WMPLib.IWMPMedia
            Get
                Return Media
            End Get
        End Property

        Public Property URL As String
            Get
                Return UrlValue
            End Get
            Set(value As String)
                UrlValue = If(value, String.Empty)
                Clock.Reset()
                BaseSeconds = 0
                If UrlValue.Length = 0 Then
                    Media = Nothing
                    ChangeState(WMPLib.WMPPlayState.wmppsStopped)
                    Return
                End If
                ' This stub reads the duration with ffprobe as soon as URL is set, so
                ' currentMedia.duration is known at once; the real control reports a duration only
                ' after it has opened the media.
                Media = New WMPLib.IWMPMedia(ProbeDurationSeconds(UrlValue))
                If settings.autoStart Then
                    ChangeState(WMPLib.WMPPlayState.wmppsPlaying)
                Else
                    ChangeState(WMPLib.WMPPlayState.wmppsReady)
                End If
            End Set
        End Property

        Private Shared Function ProbeDurationSeconds(mediaPath As String) As Double
            Try
                ' The library stores backslash paths, which Mono's IO maps but ffprobe does not.
                mediaPath = mediaPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
                Dim Info As New ProcessStartInfo("ffprobe", "-v error -show_entries format=duration -of default=noprint_wrappers=1:nokey=1 """ & mediaPath & """") With {
                    .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True}
                Using Probe As Process = Process.Start(Info)
                    Dim Text As String = Probe.StandardOutput.ReadToEnd()
                    Probe.WaitForExit()
                    Dim Seconds As Double
                    If Double.TryParse(Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, Seconds) Then Return Seconds
                End Using
            Catch
            End Try
            Return 0
        End Function

        Friend Function CurrentSeconds() As Double
            Dim Seconds As Double = BaseSeconds + Clock.Elapsed.TotalSeconds * settings.rate
            If Media IsNot Nothing AndAlso Media.duration > 0 Then Seconds = Math.Min(Seconds, Media.duration)
            Return Seconds
        End Function

        Friend Sub Rebase()
            BaseSeconds = CurrentSeconds()
            If Clock.IsRunning Then Clock.Restart() Else Clock.Reset()
        End Sub

        Friend Sub SeekTo(seconds As Double)
            BaseSeconds = Math.Max(0, seconds)
            If Clock.IsRunning Then Clock.Restart() Else Clock.Reset()
        End Sub

        ''' <summary>
        ''' Only the requested state is raised here, straight away; the real control also passes
        ''' through intermediate states such as transitioning or buffering before it reports
        ''' playing.
        ''' </summary>
        Friend Sub ChangeState(newState As WMPLib.WMPPlayState)
            If newState = WMPLib.WMPPlayState.wmppsPlaying Then
                If Media Is Nothing Then Return
                If Not Clock.IsRunning Then Clock.Restart()
                EndTimer.Start()
            Else
                Rebase()
                Clock.Stop()
                EndTimer.Stop()
            End If
            If State = newState Then Return
            State = newState
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(CInt(newState)))
        End Sub

        Private Sub EndTimer_Tick(sender As Object, e As EventArgs) Handles EndTimer.Tick
            If State = WMPLib.WMPPlayState.wmppsPlaying AndAlso Media IsNot Nothing AndAlso CurrentSeconds() >= Media.duration Then
                ChangeState(WMPLib.WMPPlayState.wmppsMediaEnded)
                ChangeState(WMPLib.WMPPlayState.wmppsStopped)
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then EndTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace

Imports System.IO.Compression
Imports System.Text
Imports System.Net.Http
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports WMPLib

Partial Public Class frmPresenter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Negative targets are clamped to zero first, so both players always receive the same
    ''' non-negative position.
    ''' </summary>
    Private Sub SeekPresenterAndAudienceVideoToAudioClock(targetSeconds As Double)
        If targetSeconds < 0 Then targetSeconds = 0

        Try
            If PresenterVideoPlayer IsNot Nothing Then
                PresenterVideoPlayer.Ctlcontrols.currentPosition = targetSeconds
                ApplyCurrentMp4VideoPlaybackRate()

                ' Playback resumes only while the NAudio output is playing, so a paused audio
                ' clock leaves the video paused at the new frame; the rate is applied again after
                ' play() as well as after the seek.
                If VideoAudioOutput IsNot Nothing AndAlso VideoAudioOutput.PlaybackState = NAudio.Wave.PlaybackState.Playing Then
                    PresenterVideoPlayer.Ctlcontrols.play()
                    ApplyCurrentMp4VideoPlaybackRate()
                End If

                ' The presenter player is muted after every seek, which leaves VideoAudioOutput as
                ' the sound source for this video.
                PresenterVideoPlayer.settings.mute = True
            End If
        Catch
        End Try

        ' This sits outside the Try, so the audience display is still seeked with the clamped
        ' target even if the presenter player threw; it is skipped once that form is disposed.
        If AudienceDisplay IsNot Nothing AndAlso Not AudienceDisplay.IsDisposed Then AudienceDisplay.SeekAudienceVideo(targetSeconds)
    End Sub

    ''' <summary>
    ''' Instead of disposing the player, this hides it, undocks it, shrinks it to 1x1 at (-500,-500)
    ''' and sends it behind other controls, so the same instance stays available. Any error is
    ''' ignored.
    ''' </summary>
    Private Sub ParkPresenterVideoPlayer()
        If PresenterVideoPlayer Is Nothing Then Exit Sub

        Try
            PresenterVideoPlayer.Visible = False
            PresenterVideoPlayer.Dock = DockStyle.None
            PresenterVideoPlayer.Location = New Point(-500, -500)
            PresenterVideoPlayer.Size = New Size(1, 1)
            PresenterVideoPlayer.SendToBack()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 both when there is no player and when reading the position throws, so callers
    ''' cannot tell either case from the start of the media.
    ''' </summary>
    Private Function GetPresenterVideoPlayerPositionSeconds() As Double
        If PresenterVideoPlayer Is Nothing Then Return 0

        Try
            Return PresenterVideoPlayer.Ctlcontrols.currentPosition
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The NAudio reader's CurrentTime is preferred as the clock. The WMP position is used only
    ''' when there is no reader or reading it throws, and Zero is returned if neither source
    ''' answers.
    ''' </summary>
    Private Function GetCurrentVideoPosition() As TimeSpan
        If VideoAudioReader IsNot Nothing Then
            Try
                Return VideoAudioReader.CurrentTime
            Catch
            End Try
        End If

        If PresenterVideoPlayer Is Nothing Then Return TimeSpan.Zero

        Try
            Return TimeSpan.FromSeconds(PresenterVideoPlayer.Ctlcontrols.currentPosition)
        Catch
            Return TimeSpan.Zero
        End Try
    End Function

    ''' <summary>
    ''' Reader TotalTime counts only when it is above zero. Otherwise the WMP media duration in
    ''' seconds is used, and Zero means no duration is known.
    ''' </summary>
    Private Function GetCurrentVideoDuration() As TimeSpan
        If VideoAudioReader IsNot Nothing AndAlso VideoAudioReader.TotalTime > TimeSpan.Zero Then Return VideoAudioReader.TotalTime
        If PresenterVideoPlayer Is Nothing OrElse PresenterVideoPlayer.currentMedia Is Nothing Then Return TimeSpan.Zero

        Try
            Return TimeSpan.FromSeconds(PresenterVideoPlayer.currentMedia.duration)
        Catch
            Return TimeSpan.Zero
        End Try
    End Function

    ''' <summary>
    ''' ToString returns DisplayText, so a list control shows that text while DeviceKey,
    ''' DeviceNumber and DeviceName travel with the selected item.
    ''' </summary>
    Private Class AudioOutputDeviceListItem
        Public Property DisplayText As String
        Public Property DeviceKey As String
        Public Property DeviceNumber As Integer
        Public Property DeviceName As String

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>
    ''' As with the device item, the list shows DisplayText and ModeValue carries the selected mode.
    ''' </summary>
    Private Class CallNextSingerModeListItem
        Public Property DisplayText As String
        Public Property ModeValue As String

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>
    ''' Plain field record of one settings-tab control's location, margin, padding, size, size
    ''' limits, dock, autosize and font values; HasFont tells whether the three font fields hold
    ''' data.
    ''' </summary>
    Private Class SettingsTabControlScalingBaseline
        Public LocationValue As Point
        Public MarginValue As Padding
        Public PaddingValue As Padding
        Public ControlWidth As Integer
        Public ControlHeight As Integer
        Public MinimumSizeValue As Size
        Public MaximumSizeValue As Size
        Public DockStyleValue As DockStyle
        Public AutoSizeValue As Boolean
        Public HasFont As Boolean
        Public FontFamilyName As String
        Public FontSizeValue As Single
        Public FontStyleValue As FontStyle
    End Class

    ''' <summary>
    ''' Row and column styles are kept as parallel lists: entry i of a SizeTypes list pairs with
    ''' entry i of the matching Values list.
    ''' </summary>
    Private Class SettingsTabTableLayoutScalingBaseline
        Public RowSizeTypes As New List(Of SizeType)
        Public RowValues As New List(Of Single)
        Public ColumnSizeTypes As New List(Of SizeType)
        Public ColumnValues As New List(Of Single)
    End Class

    ''' <summary>
    ''' Discards a fixed number of bytes from the start of the source before any audio reaches the
    ''' caller. The discarding happens lazily inside the first Read call rather than in the
    ''' constructor.
    ''' </summary>
    Private Class LeadingSilenceSkipWaveProvider
        Implements IWaveProvider

        Private ReadOnly SourceProvider As IWaveProvider
        Private ReadOnly SkipBuffer As Byte()
        Private BytesRemainingToSkip As Long

        Public Sub New(Source As IWaveProvider, BytesToSkip As Long)
            If Source Is Nothing Then Throw New ArgumentNullException("Source")

            SourceProvider = Source

            ' BlockAlign is floored at 1, negative requests become 0, and the skip is rounded down
            ' to whole frames. For example, 16-bit stereo (BlockAlign 4) with 10 bytes requested
            ' skips 8, so output stays frame aligned.
            Dim blockAlign As Integer = Math.Max(1, SourceProvider.WaveFormat.BlockAlign)
            BytesRemainingToSkip = Math.Max(0L, BytesToSkip)
            BytesRemainingToSkip -= BytesRemainingToSkip Mod blockAlign

            ' The scratch buffer is 32768 bytes rounded down to whole frames, e.g. 32766 for
            ' BlockAlign 6. If a frame is larger than 32768 bytes, the buffer holds exactly one
            ' frame.
            Dim bufferSize As Integer = 32768
            bufferSize -= bufferSize Mod blockAlign
            If bufferSize <= 0 Then bufferSize = blockAlign

            SkipBuffer = New Byte(bufferSize - 1) {}
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return SourceProvider.WaveFormat
            End Get
        End Property

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            Dim blockAlign As Integer = Math.Max(1, SourceProvider.WaveFormat.BlockAlign)

            ' The skip loop reads into SkipBuffer and throws the data away, at most one buffer per
            ' pass, until the remaining count is used up.
            While BytesRemainingToSkip > 0
                Dim bytesToRead As Integer = CInt(Math.Min(CLng(SkipBuffer.Length), BytesRemainingToSkip))
                ' A remainder smaller than one frame cannot be read aligned, so skipping ends
                ' there.
                bytesToRead -= bytesToRead Mod blockAlign

                If bytesToRead <= 0 Then
                    BytesRemainingToSkip = 0
                    Exit While
                End If

                Dim bytesRead As Integer = SourceProvider.Read(SkipBuffer, 0, bytesToRead)
                ' If the source runs out during the skip, 0 is returned to signal end of stream.
                ' The skip state is cleared so later reads go straight to the source.
                If bytesRead <= 0 Then
                    BytesRemainingToSkip = 0
                    Return 0
                End If

                ' The source may return fewer bytes than asked, so only the bytes actually read
                ' are counted and the loop continues.
                BytesRemainingToSkip -= bytesRead
            End While

            Return SourceProvider.Read(buffer, offset, count)
        End Function
    End Class

    ''' <summary>
    ''' Pass-through provider that records the highest absolute sample level, from 0 to 1, seen
    ''' since the last reset. Read updates the level on the playback side while other code polls it,
    ''' and PeakLock guards RecentPeakValue between them.
    ''' </summary>
    Private Class KaraokeAudioMonitorWaveProvider
        Implements IWaveProvider

        Private ReadOnly SourceProvider As IWaveProvider
        Private RecentPeakValue As Single = 0
        Private ReadOnly PeakLock As New Object()

        Public Sub New(Source As IWaveProvider)
            If Source Is Nothing Then Throw New ArgumentNullException("Source")

            SourceProvider = Source
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return SourceProvider.WaveFormat
            End Get
        End Property

        ''' <summary>
        ''' The audio bytes are returned unchanged, and only the bytesRead actually filled are
        ''' measured.
        ''' </summary>
        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            Dim bytesRead As Integer = SourceProvider.Read(buffer, offset, count)
            If bytesRead > 0 Then AnalyseBufferPeak(buffer, offset, bytesRead)
            Return bytesRead
        End Function

        Public Sub ResetPeak()
            SyncLock PeakLock
                RecentPeakValue = 0
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reads and clears the peak under one lock, so each poll reports the maximum since the
        ''' previous poll. For example, reads peaking at 0.3 then 0.7 make the poll return 0.7, and
        ''' the next poll returns 0 if nothing was read in between.
        ''' </summary>
        Public Function GetAndResetPeak() As Single
            SyncLock PeakLock
                Dim peak As Single = RecentPeakValue
                RecentPeakValue = 0
                Return peak
            End SyncLock
        End Function

        ''' <summary>
        ''' The sample layout is chosen from the format: 32-bit IEEE float, 16-bit PCM, or otherwise
        ''' each byte treated as an unsigned 8-bit sample.
        ''' </summary>
        Private Sub AnalyseBufferPeak(buffer As Byte(), offset As Integer, bytesRead As Integer)
            Dim peak As Single = 0

            If WaveFormat.Encoding = WaveFormatEncoding.IeeeFloat AndAlso WaveFormat.BitsPerSample = 32 Then
                peak = AnalyseFloat32Peak(buffer, offset, bytesRead)
            ElseIf WaveFormat.Encoding = WaveFormatEncoding.Pcm AndAlso WaveFormat.BitsPerSample = 16 Then
                peak = AnalysePcm16Peak(buffer, offset, bytesRead)
            Else
                peak = AnalyseFallbackPeak(buffer, offset, bytesRead)
            End If

            ' Only a positive peak takes the lock, and it can only raise the stored value, never
            ' lower it.
            If Not (peak <= 0) Then
                SyncLock PeakLock
                    If peak > RecentPeakValue Then RecentPeakValue = peak
                End SyncLock
            End If
        End Sub

        Private Function AnalyseFloat32Peak(buffer As Byte(), offset As Integer, bytesRead As Integer) As Single
            Dim peak As Single = 0

            ' Stepping by 4 up to offset+bytesRead-4 ignores a trailing partial sample. NaN
            ' samples are skipped, and float values above 1 are clipped to 1.
            For index As Integer = offset To offset + bytesRead - 4 Step 4
                Dim sampleValue As Single = Math.Abs(BitConverter.ToSingle(buffer, index))
                If Not Single.IsNaN(sampleValue) AndAlso sampleValue > peak Then peak = sampleValue
            Next

            Return Math.Min(peak, 1.0F)
        End Function

        Private Function AnalysePcm16Peak(buffer As Byte(), offset As Integer, bytesRead As Integer) As Single
            Dim peak As Single = 0

            For index As Integer = offset To offset + bytesRead - 2 Step 2
                ' Dividing by 32768 maps -32768 to 1.0 and 32767 to about 0.99997.
                Dim sampleValue As Single = Math.Abs(BitConverter.ToInt16(buffer, index) / 32768.0F)
                If sampleValue > peak Then peak = sampleValue
            Next

            Return Math.Min(peak, 1.0F)
        End Function

        Private Function AnalyseFallbackPeak(buffer As Byte(), offset As Integer, bytesRead As Integer) As Single
            Dim peak As Single = 0

            For index As Integer = offset To offset + bytesRead - 1
                ' Bytes are taken as centred on 128: byte 0 gives 1.0, 255 gives 0.9921875 and 128
                ' gives 0.
                Dim sampleValue As Single = Math.Abs(buffer(index) - 128) / 128.0F
                If sampleValue > peak Then peak = sampleValue
            Next

            Return Math.Min(peak, 1.0F)
        End Function
    End Class

    ''' <summary>
    ''' A new instance reports zero start and end times and AnalysisSucceeded False until something
    ''' sets them.
    ''' </summary>
    Private Class KaraokeAudioBoundaryInfo
        Public Property AudioStartTime As TimeSpan
        Public Property AudioEndTime As TimeSpan
        Public Property AnalysisSucceeded As Boolean

        Public Sub New()
            AudioStartTime = TimeSpan.Zero
            AudioEndTime = TimeSpan.Zero
            AnalysisSucceeded = False
        End Sub
    End Class

    ''' <summary>
    ''' ToString returns DisplayText for display, and FormatKey carries the chosen format; both
    ''' start as empty strings.
    ''' </summary>
    Private Class LibraryFilenameFormatListItem
        Public Property DisplayText As String
        Public Property FormatKey As String

        Public Sub New()
            DisplayText = ""
            FormatKey = ""
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    Private Class AudienceScreenControlScalingBaseline
        Public MarginValue As Padding
        Public PaddingValue As Padding
        Public ControlWidth As Integer
        Public ControlHeight As Integer
        Public MinimumSizeValue As Size
        Public MaximumSizeValue As Size
        Public DockStyleValue As DockStyle
        Public AutoSizeValue As Boolean
        Public HasFont As Boolean
        Public FontFamilyName As String
        Public FontSizeValue As Single
        Public FontStyleValue As FontStyle
    End Class

    Private Class AudienceScreenTableLayoutScalingBaseline
        Public RowSizeTypes As New List(Of SizeType)
        Public RowValues As New List(Of Single)
        Public ColumnSizeTypes As New List(Of SizeType)
        Public ColumnValues As New List(Of Single)
    End Class

    ''' <summary>
    ''' As with the other list items, the text is shown and TimezoneId carries the value; both start
    ''' empty.
    ''' </summary>
    Private Class OnlineRequestsTimezoneListItem
        Public Property DisplayText As String
        Public Property TimezoneId As String

        Public Sub New()
            DisplayText = ""
            TimezoneId = ""
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>
    ''' DayNumber starts at 0 alongside empty display text.
    ''' </summary>
    Private Class OnlineRequestsWeeklyDayListItem
        Public Property DisplayText As String
        Public Property DayNumber As Integer

        Public Sub New()
            DisplayText = ""
            DayNumber = 0
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    Private Class OnlineRequestOpeningScheduleInfo
        Public Property PublicRequestsOpen As Boolean
        Public Property ScheduleMode As String
        Public Property Timezone As String
        Public Property OneOffOpenAt As String
        Public Property OneOffFired As Integer
        Public Property WeeklyDay As Integer
        Public Property WeeklyDayName As String
        Public Property WeeklyTime As String
        Public Property WeeklyLastOpenedDate As String
        Public Property LastScheduledOpenAt As String
        Public Property Summary As String

        ''' <summary>
        ''' A new instance describes closed requests with schedule mode "None", timezone
        ''' "Europe/London", empty schedule strings, zero day and flag values, and a "No scheduled
        ''' opening." summary.
        ''' </summary>
        Public Sub New()
            PublicRequestsOpen = False
            ScheduleMode = "None"
            Timezone = "Europe/London"
            OneOffOpenAt = ""
            OneOffFired = 0
            WeeklyDay = 0
            WeeklyDayName = ""
            WeeklyTime = ""
            WeeklyLastOpenedDate = ""
            LastScheduledOpenAt = ""
            Summary = "No scheduled opening."
        End Sub
    End Class

    Partial Private Class OnlineVenueActivationResult
        ''' <summary>
        ''' Every result starts as unsuccessful and not already registered, with empty strings and
        ''' zero numeric values.
        ''' </summary>
        Public Sub New()
            Success = False
            Message = ""
            VenueCode = ""
            OnlineVenueID = 0
            AlreadyRegistered = False
            PrivateApiKey = ""
            PrivateApiKeyVersion = 0
        End Sub
    End Class

End Class

' Stand-in for NAudio's file readers that need Windows codecs (AudioFileReader, Mp3FileReader,
' MediaFoundationReader). They decode for real: WAV through NAudio.Core, MP3 through NLayer, and
' other formats (MP4, M4A, AAC, WMA audio) through the system's ffmpeg, into IEEE float samples.
Imports System.IO
Imports NAudio.Wave.SampleProviders
Imports NLayer

Namespace Global.NAudio.Wave

    Public Class AudioFileReader
        Inherits WaveStream
        Implements ISampleProvider

        Private ReadOnly Gate As New Object()
        Private Mpeg As MpegFile
        Private Pcm As WaveFileReader
        Private PcmSamples As ISampleProvider
        Private TemporaryWave As String
        Private ReadOnly FloatFormat As WaveFormat
        Private Disposed As Boolean

        Public ReadOnly Property FileName As String
        Public Property Volume As Single = 1.0F

        Public Sub New(fileName As String)
            Me.New(fileName, Nothing)
        End Sub

        Protected Sub New(fileName As String, mp3Stream As Stream)
            Me.FileName = fileName
            If mp3Stream IsNot Nothing Then
                Mpeg = New MpegFile(mp3Stream)
            ElseIf Not File.Exists(fileName) Then
                Throw New FileNotFoundException("Audio file not found.", fileName)
            Else
                Select Case Path.GetExtension(fileName).ToLowerInvariant()
                    Case ".mp3"
                        Mpeg = New MpegFile(fileName)
                    Case ".wav"
                        OpenWave(fileName)
                    ' Unlike NAudio's AudioFileReader, which opens .aiff and .aif files with its
                    ' own AIFF reader and sends every other extension to Media Foundation, this
                    ' stub decodes all of them with the system's ffmpeg into a temporary WAV file,
                    ' which Dispose deletes.
                    Case Else
                        TemporaryWave = DecodeWithFfmpeg(fileName)
                        OpenWave(TemporaryWave, True)
                End Select
            End If
            If Mpeg IsNot Nothing Then
                FloatFormat = WaveFormat.CreateIeeeFloatWaveFormat(Mpeg.SampleRate, Mpeg.Channels)
            Else
                FloatFormat = WaveFormat.CreateIeeeFloatWaveFormat(Pcm.WaveFormat.SampleRate, Pcm.WaveFormat.Channels)
            End If
        End Sub

        Private Sub OpenWave(wavePath As String, Optional decodedFloat As Boolean = False)
            Pcm = New WaveFileReader(wavePath)
            ' ffmpeg labels its 32-bit float output WAVE_FORMAT_EXTENSIBLE, which ToSampleProvider
            ' refuses; the samples are read as the plain float format they are.
            If decodedFloat Then
                PcmSamples = New RawSourceWaveStream(Pcm, WaveFormat.CreateIeeeFloatWaveFormat(Pcm.WaveFormat.SampleRate, Pcm.WaveFormat.Channels)).ToSampleProvider()
            Else
                PcmSamples = Pcm.ToSampleProvider()
            End If
        End Sub

        Private Shared Function DecodeWithFfmpeg(sourcePath As String) As String
            Dim Target As String = Path.Combine(Path.GetTempPath(), "KaraPlayerDecoded-" & Guid.NewGuid().ToString("N") & ".wav")
            ' MONO_IOMAP maps "\" in library paths for Mono's own file calls only, so ffmpeg is given
            ' the mapped full path.
            Dim Info As New ProcessStartInfo("ffmpeg", "-nostdin -hide_banner -loglevel error -y -i """ & Path.GetFullPath(sourcePath) & """ -vn -acodec pcm_f32le """ & Target & """") With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
            Using Decoder As Process = Process.Start(Info)
                Dim Errors As String = Decoder.StandardError.ReadToEnd()
                Decoder.WaitForExit()
                If Decoder.ExitCode <> 0 OrElse Not File.Exists(Target) Then
                    If File.Exists(Target) Then File.Delete(Target)
                    Throw New InvalidDataException("ffmpeg could not decode " & sourcePath & ": " & Errors.Trim())
                End If
            End Using
            Return Target
        End Function

        Public Overrides ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return FloatFormat
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                SyncLock Gate
                    If Mpeg IsNot Nothing Then Return Mpeg.Length
                    Return (Pcm.Length \ Pcm.WaveFormat.BlockAlign) * FloatFormat.BlockAlign
                End SyncLock
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                SyncLock Gate
                    If Mpeg IsNot Nothing Then Return Mpeg.Position
                    Return (Pcm.Position \ Pcm.WaveFormat.BlockAlign) * FloatFormat.BlockAlign
                End SyncLock
            End Get
            Set(value As Long)
                SyncLock Gate
                    value = Math.Max(0L, Math.Min(value, Length))
                    value -= value Mod FloatFormat.BlockAlign
                    If Mpeg IsNot Nothing Then
                        Mpeg.Position = value
                    Else
                        Pcm.Position = (value \ FloatFormat.BlockAlign) * Pcm.WaveFormat.BlockAlign
                    End If
                End SyncLock
            End Set
        End Property

        Public Overloads Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim Total As Integer
            SyncLock Gate
                If Disposed Then Return 0
                If Mpeg IsNot Nothing Then
                    Total = Mpeg.ReadSamples(buffer, offset, count)
                Else
                    Total = PcmSamples.Read(buffer, offset, count)
                End If
            End SyncLock
            If Volume <> 1.0F Then
                For I As Integer = offset To offset + Total - 1
                    buffer(I) *= Volume
                Next
            End If
            Return Total
        End Function

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Dim Samples(count \ 4 - 1) As Single
            Dim Total As Integer = Read(Samples, 0, Samples.Length)
            System.Buffer.BlockCopy(Samples, 0, buffer, offset, Total * 4)
            Return Total * 4
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            SyncLock Gate
                If Not Disposed AndAlso disposing Then
                    Disposed = True
                    If Mpeg IsNot Nothing Then Mpeg.Dispose()
                    If Pcm IsNot Nothing Then Pcm.Dispose()
                    If TemporaryWave IsNot Nothing Then
                        Try
                            File.Delete(TemporaryWave)
                        Catch
                        End Try
                    End If
                End If
            End SyncLock
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>MP3 from a stream, decoded by NLayer.</summary>
    Public Class Mp3FileReader
        Inherits AudioFileReader

        ''' <summary>
        ''' NAudio's Mp3FileReader gives 16-bit PCM and has no FileName; this stub is an
        ''' AudioFileReader, so it yields IEEE float samples and its FileName is empty.
        ''' </summary>
        Public Sub New(inputStream As Stream)
            MyBase.New(String.Empty, inputStream)
        End Sub
    End Class

    ''' <summary>Any other media file, decoded by ffmpeg.</summary>
    Public Class MediaFoundationReader
        Inherits AudioFileReader

        ''' <summary>
        ''' NAudio's MediaFoundationReader gives 16-bit PCM by default and decodes through Windows
        ''' Media Foundation; this stub gives IEEE float samples and needs ffmpeg on the path.
        ''' </summary>
        Public Sub New(file As String)
            MyBase.New(file)
        End Sub
    End Class

End Namespace

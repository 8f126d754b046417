' Turns a ZIP archive and its stored audio|graphics entry pair into an MP3 duration in seconds
' without blocking the caller. TryGet returns a finished result or starts a background decode
' through ReadDuration and returns False. The decodes run one at a time behind a single-slot
' semaphore. Each finished decode sets a flag that ConsumeChanges reads and clears, telling the
' display to poll again.
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports NAudio.Wave

''' <summary>
''' Reads ZIP audio duration for the Queue display. Results are cached by
''' archive path, size, write time and entry pair, so a changed archive
''' starts a fresh decode. Failed reads are retried after 30 seconds.
''' Disposal cancels pending reads.
''' </summary>
Friend NotInheritable Class ZipQueueDurationCache
    Implements IDisposable

    Private ReadOnly gate As New SemaphoreSlim(1, 1)
    Private ReadOnly cancellation As New CancellationTokenSource()
    Private ReadOnly entries As New Dictionary(Of String, Task(Of Integer))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly failedUntil As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set to 1 by every finished decode and atomically reset by ConsumeChanges, so several
    ''' completions between polls report once.
    ''' </summary>
    Private changed As Integer
    Private disposed As Boolean

    Friend Function ConsumeChanges() As Boolean
        Return Interlocked.Exchange(changed, 0) <> 0
    End Function

    ''' <summary>
    ''' Returns True only for a finished positive duration. Pending, failed, unsupported or missing
    ''' entries leave seconds at 0, and the empty Catch swallows every exception.
    ''' </summary>
    Friend Function TryGet(archivePath As String, storedPair As String, ByRef seconds As Integer) As Boolean
        seconds = 0
        If disposed Then Return False
        Try
            Dim fileInfo As New FileInfo(archivePath)
            If Not fileInfo.Exists Then Return False
            Dim names = storedPair.Split("|"c)
            If names.Length <> 2 OrElse Not String.Equals(Path.GetExtension(names(0)), ".mp3", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim key = fileInfo.FullName & "|" & fileInfo.Length.ToString() & "|" & fileInfo.LastWriteTimeUtc.Ticks.ToString() & "|" & storedPair
            Dim existing As Task(Of Integer) = Nothing
            If entries.TryGetValue(key, existing) Then
                ' A pending task stays in place, so repeated polls never start a duplicate decode.
                If Not existing.IsCompleted Then Return False
                seconds = existing.Result
                If seconds > 0 Then Return True
                ' The 30-second window starts the first time a zero result is seen. Once it
                ' passes, both records are dropped and control falls through to a fresh decode.
                If Not failedUntil.ContainsKey(key) Then failedUntil(key) = Date.UtcNow.AddSeconds(30)
                If Date.UtcNow < failedUntil(key) Then Return False
                entries.Remove(key)
                failedUntil.Remove(key)
            End If
            ' These are captured now so the task can return 0 if the archive is rewritten while it
            ' decodes.
            Dim length = fileInfo.Length
            Dim ticks = fileInfo.LastWriteTimeUtc.Ticks
            Dim token = cancellation.Token
            entries(key) = Task.Run(Async Function() As Task(Of Integer)
                Dim acquired As Boolean = False
                Try
                    ' The wait observes the token, so Dispose cancels reads still queued behind
                    ' the gate. The acquired flag pairs Release only with a wait that succeeded.
                    Await gate.WaitAsync(token).ConfigureAwait(False)
                    acquired = True
                    Dim parsed = ReadDuration(archivePath, names(0), names(1), token)
                    fileInfo.Refresh()
                    If Not fileInfo.Exists OrElse
                            fileInfo.Length <> length OrElse
                            fileInfo.LastWriteTimeUtc.Ticks <> ticks Then Return 0
                    Return parsed
                Catch
                    Return 0
                Finally
                    If acquired Then gate.Release()
                End Try
            End Function)
            DirectCast(entries(key), Task).ContinueWith(Sub(t) Interlocked.Exchange(changed, 1), TaskScheduler.Default)
        Catch
        End Try
        Return False
    End Function

    Friend Shared Function ReadDuration(archivePath As String, audioEntry As String, graphicsEntry As String, token As CancellationToken) As Integer
        token.ThrowIfCancellationRequested()
        Using archive = ZipFile.OpenRead(archivePath)
            Dim matches = archive.Entries.Where(Function(e) String.Equals(e.FullName, audioEntry, StringComparison.OrdinalIgnoreCase)).ToArray()
            Dim graphicsMatches = archive.Entries.Where(Function(e) String.Equals(e.FullName, graphicsEntry, StringComparison.OrdinalIgnoreCase)).ToArray()
            ' Each name must match exactly one entry, ignoring case. The graphics entry is checked
            ' only for presence.
            If matches.Length <> 1 OrElse graphicsMatches.Length <> 1 Then Throw New InvalidDataException("Missing or ambiguous ZIP pair.")
            If matches(0).Length > 1024L * 1024L * 1024L Then Throw New InvalidDataException("ZIP audio exceeds duration-read limit.")
            Dim tempPath = Path.Combine(Path.GetTempPath(), "KaraPlayerQueueDuration-" & Guid.NewGuid().ToString("N") & ".mp3")
            ' The audio is copied to a uniquely named temp file that is deleted when the stream
            ' closes. It is then read back from position 0.
            Using file As New FileStream(tempPath, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None, 65536, FileOptions.DeleteOnClose)
                Using input = matches(0).Open()
                    Dim buffer(65535) As Byte
                    Do
                        token.ThrowIfCancellationRequested()
                        Dim read = input.Read(buffer, 0, buffer.Length)
                        If read = 0 Then Exit Do
                        ' The 1 GiB cap is applied both to the declared entry length and to the
                        ' bytes actually expanded.
                        If file.Length + read > 1024L * 1024L * 1024L Then Throw New InvalidDataException("Expanded ZIP audio exceeds limit.")
                        file.Write(buffer, 0, read)
                    Loop
                    file.Position = 0
                    Using reader As New Mp3FileReader(file)
                        token.ThrowIfCancellationRequested()
                        ' The duration is floored at 1, so a successful read never yields the 0
                        ' that marks failure.
                        Return Math.Max(1, CInt(reader.TotalTime.TotalSeconds))
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Setting disposed first makes later TryGet calls return False at once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        disposed = True
        cancellation.Cancel()
        entries.Clear()
        failedUntil.Clear()
    End Sub
End Class

' Checks once per process for a newer application version, downloads its installer, verifies it
' and offers to run it. BeginAutomaticCheck starts CheckForUpdateAsync without awaiting it. That
' method waits 15 seconds, fetches and parses the JSON manifest, compares versions, validates the
' installer address and file name, then downloads into a per-version folder under local
' application data and checks the SHA-256 hash. ShowInstallPrompt is reached only after every step
' succeeds, and it moves to the form's UI thread to ask the user. The Shared CheckStarted flag is
' the only state kept between calls.
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

Friend NotInheritable Class KaraPlayerUpdateService
    Private Const ManifestAddress As String =
        "https://updates.example/karaplayer-v4/downloads/update.json"
    Private Const TrustedHost As String = "updates.example"
    Private Const TrustedDownloadPath As String = "/karaplayer-v4/downloads/"
    Private Const MaximumManifestBytes As Integer = 32 * 1024
    Private Const MaximumInstallerBytes As Long = 500L * 1024L * 1024L

    ''' <summary>
    ''' Starts at 0 and is set to 1 atomically by the first check. It is never reset, so later calls
    ''' in the same process do nothing.
    ''' </summary>
    Private Shared CheckStarted As Integer

    ''' <summary>
    ''' Target of the manifest JSON. Deserialization ignores property-name case, so "version" and
    ''' "Version" both bind.
    ''' </summary>
    Private NotInheritable Class UpdateManifest
        Public Property Version As String
        Public Property InstallerUrl As String
        Public Property Sha256 As String
        Public Property ReleaseNotesUrl As String
    End Class

    ''' <summary>
    ''' The private constructor leaves only the Shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Sub BeginAutomaticCheck(owner As Form)
        If owner Is Nothing Then
            Return
        End If

        ' Exchange returns the previous value, so only the first caller sees 0, even when calls
        ' race.
        If Interlocked.Exchange(CheckStarted, 1) <> 0 Then
            Return
        End If

        ' The returned task is not awaited. CheckForUpdateAsync catches its own exceptions, so
        ' failures end up in the log rather than reaching the caller.
        CheckForUpdateAsync(owner)
    End Sub

    Private Shared Sub ShowInstallPrompt(owner As Form, versionText As String, installerPath As String)
        ' BeginInvoke needs a window handle. If the form is closed or was never shown, the prompt
        ' is silently dropped.
        If owner.IsDisposed OrElse Not owner.IsHandleCreated Then
            Return
        End If

        ' Callers arrive on a thread-pool continuation because of ConfigureAwait(False).
        ' BeginInvoke queues the dialog onto the form's UI thread.
        owner.BeginInvoke(Sub()
            ' The form can close between queuing and running, so this is checked again here.
            If owner.IsDisposed Then
                Return
            End If

            ' Button2 (No) is the default, so pressing Enter keeps the current version.
            Dim answer = MessageBox.Show(
                owner,
                $"KaraPlayer {versionText} is ready to install." & Environment.NewLine & Environment.NewLine &
                "Install it now? KaraPlayer will close." & Environment.NewLine &
                "Choose No to continue using this version.",
                "KaraPlayer Update",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Information,
                MessageBoxDefaultButton.Button2)

            If answer <> DialogResult.Yes Then
                Return
            End If

            Try
                ' Shell execution launches the downloaded .exe by its path.
                Dim info = New ProcessStartInfo(installerPath) With {
                    .UseShellExecute = True
                }
                Process.Start(info)
                ' Exit is reached only if Process.Start did not throw. Otherwise the catch logs
                ' the error and the application keeps running.
                Application.Exit()
            Catch ex As Exception
                KaraPlayerDiagnosticsHelper.LogHandledError("LaunchDownloadedUpdate", ex.ToString())
                MessageBox.Show(
                    owner,
                    "The update could not be started. KaraPlayer will continue running.",
                    "KaraPlayer Update",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
            End Try
        End Sub)
    End Sub

    Private Shared Function TryParseVersion(value As String, ByRef parsedVersion As Version) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If

        Dim match = Regex.Match(value, "\A\s*(\d+)\.(\d+)\.(\d+)(?:\.(\d+))?")
        If Not match.Success Then
            Return False
        End If

        Return Version.TryParse(
            $"{match.Groups(1).Value}.{match.Groups(2).Value}.{match.Groups(3).Value}.{If(match.Groups(4).Success, match.Groups(4).Value, "0")}",
            parsedVersion)
    End Function

    ''' <summary>
    ''' Every failure throws InvalidDataException, which CheckForUpdateAsync logs. On success it
    ''' returns the parsed installer address.
    ''' </summary>
    Private Shared Function ValidateManifest(manifest As UpdateManifest, availableVersion As Version) As Uri
        If String.IsNullOrWhiteSpace(manifest.InstallerUrl) OrElse String.IsNullOrWhiteSpace(manifest.Sha256) Then
            Throw New InvalidDataException("The update manifest is incomplete.")
        End If

        ' Exactly 64 hex characters, which is the 32-byte SHA-256 length. \z also rejects a
        ' trailing newline.
        If Not Regex.IsMatch(manifest.Sha256, "\A[0-9a-fA-F]{64}\z") Then
            Throw New InvalidDataException("The update checksum is invalid.")
        End If

        Dim installerUri As Uri = Nothing
        ' The host is compared without regard to case, but the path prefix is compared ordinally
        ' and so is case-sensitive.
        If Not Uri.TryCreate(manifest.InstallerUrl, UriKind.Absolute, installerUri) OrElse
           installerUri.Scheme <> Uri.UriSchemeHttps OrElse
           Not String.Equals(installerUri.Host, TrustedHost, StringComparison.OrdinalIgnoreCase) OrElse
           Not installerUri.AbsolutePath.StartsWith(TrustedDownloadPath, StringComparison.Ordinal) Then
            Throw New InvalidDataException("The update download address is not trusted.")
        End If

        Dim expectedFileName =
            $"KaraPlayerSetup-{availableVersion.Major}.{availableVersion.Minor}.{availableVersion.Build}-Windows-x64.exe"
        If Not String.Equals(Path.GetFileName(installerUri.LocalPath),
                             expectedFileName,
                             StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("The update filename does not match its version.")
        End If

        Return installerUri
    End Function

    Private Shared Function ChecksumMatches(filePath As String, expectedChecksum As String) As Boolean
        ' Hashes the whole file from disk. Both the reuse check and the post-download check call
        ' this.
        Using stream = File.OpenRead(filePath)
            Using hash = SHA256.Create()
                ' BitConverter gives uppercase hex, so the comparison ignores case.
                Dim actualChecksum = BitConverter.ToString(hash.ComputeHash(stream)).Replace("-", "")
                Return String.Equals(actualChecksum, expectedChecksum, StringComparison.OrdinalIgnoreCase)
            End Using
        End Using
    End Function

    Private Shared Async Function DownloadAndVerifyInstallerAsync(manifest As UpdateManifest, installerUri As Uri) As Task(Of String)
        ' The folder is named with the raw manifest.Version string, not the parsed Version.
        Dim localDirectory = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "KaraPlayer",
            "Updates",
            manifest.Version)
        Directory.CreateDirectory(localDirectory)

        Dim localPath = Path.Combine(localDirectory, Path.GetFileName(installerUri.LocalPath))
        ' An earlier download whose hash already matches is returned without touching the network.
        If File.Exists(localPath) AndAlso ChecksumMatches(localPath, manifest.Sha256) Then
            Return localPath
        End If

        Dim temporaryPath = localPath & ".download"
        ' A leftover partial file has to go because FileMode.CreateNew below fails if the file
        ' already exists.
        If File.Exists(temporaryPath) Then
            File.Delete(temporaryPath)
        End If

        Try
            Using client As New HttpClient()
                ' Set to 10 minutes, compared with 15 seconds for the manifest request.
                client.Timeout = TimeSpan.FromMinutes(10)
                ' ResponseHeadersRead returns once the headers arrive, so the body streams to disk
                ' instead of being buffered in memory.
                Using response = Await client.GetAsync(installerUri,
                                                       HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(False)
                    response.EnsureSuccessStatusCode()

                    ' After automatic redirects, RequestUri holds the final address. It is
                    ' rechecked with the same scheme, host and path rules as ValidateManifest.
                    Dim finalUri = response.RequestMessage?.RequestUri
                    If finalUri Is Nothing OrElse
                       finalUri.Scheme <> Uri.UriSchemeHttps OrElse
                       Not String.Equals(finalUri.Host, TrustedHost, StringComparison.OrdinalIgnoreCase) OrElse
                       Not finalUri.AbsolutePath.StartsWith(TrustedDownloadPath, StringComparison.Ordinal) Then
                        Throw New InvalidDataException("The update download was redirected to an untrusted address.")
                    End If

                    ' Content-Length is optional, so this early rejection is backed by the running
                    ' count in the loop below.
                    If response.Content.Headers.ContentLength.HasValue AndAlso
                       response.Content.Headers.ContentLength.Value > MaximumInstallerBytes Then
                        Throw New InvalidDataException("The update installer is too large.")
                    End If

                    Using responseStream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                        Using fileStream = New FileStream(
                            temporaryPath,
                            FileMode.CreateNew,
                            FileAccess.Write,
                            FileShare.None,
                            81920,
                            useAsync:=True)
                            Dim buffer = New Byte(81919) {}
                            Dim totalBytes As Long = 0

                            Do
                                Dim readBytes = Await responseStream.ReadAsync(
                                    buffer, 0, buffer.Length).ConfigureAwait(False)
                                If readBytes = 0 Then
                                    Exit Do
                                End If

                                totalBytes += readBytes
                                ' The count is checked before each write, so no more than
                                ' MaximumInstallerBytes is written to disk.
                                If totalBytes > MaximumInstallerBytes Then
                                    Throw New InvalidDataException("The update installer is too large.")
                                End If

                                Await fileStream.WriteAsync(
                                    buffer, 0, readBytes).ConfigureAwait(False)
                            Loop
                        End Using
                    End Using
                End Using
            End Using

            ' The hash is checked while the file still has its temporary name, so localPath is
            ' only filled here with content that matched.
            If Not ChecksumMatches(temporaryPath, manifest.Sha256) Then
                Throw New InvalidDataException("The downloaded update failed its security check.")
            End If

            ' Replace overwrites a stale localPath that failed the reuse check; Mono's File.Move
            ' cannot overwrite.
            If File.Exists(localPath) Then
                ' Passing Nothing means no backup of the replaced file is kept.
                File.Replace(temporaryPath, localPath, Nothing)
            Else
                File.Move(temporaryPath, localPath)
            End If
            Return localPath
        Finally
            ' After success the temporary file has already been moved, so this deletes it only
            ' when an earlier step threw.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Function

    Private Shared Async Function CheckForUpdateAsync(owner As Form) As Task
        Try
            ' Waits 15 seconds before any network traffic.
            Await Task.Delay(TimeSpan.FromSeconds(15)).ConfigureAwait(False)

            Dim manifest = Await DownloadManifestAsync().ConfigureAwait(False)
            Dim availableVersion As Version = Nothing
            Dim currentVersion As Version = Nothing

            ' If either version cannot be parsed, or the available version is not newer, the
            ' method returns without logging. For example, 4.3.0 against 4.2.9 proceeds, while
            ' 4.2.9 against 4.2.9 stops.
            If Not TryParseVersion(manifest.Version, availableVersion) OrElse
               Not TryParseVersion(KaraPlayerDiagnosticsHelper.DisplayVersion, currentVersion) OrElse
               availableVersion.CompareTo(currentVersion) <= 0 Then
                Return
            End If

            Dim installerUri = ValidateManifest(manifest, availableVersion)
            Dim installerPath = Await DownloadAndVerifyInstallerAsync(manifest, installerUri).ConfigureAwait(False)

            KaraPlayerDiagnosticsHelper.LogEvent($"UpdateReady version={manifest.Version}")
            ' The dialog shows the raw manifest version text, not the parsed value.
            ShowInstallPrompt(owner, manifest.Version, installerPath)
        Catch ex As Exception
            ' Network, JSON, validation and file errors all end here, so the automatic check never
            ' surfaces an exception.
            KaraPlayerDiagnosticsHelper.LogHandledError("AutomaticUpdateCheck", ex.ToString())
        End Try
    End Function

    Private Shared Async Function DownloadManifestAsync() As Task(Of UpdateManifest)
        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(15)

            Using response = Await client.GetAsync(ManifestAddress).ConfigureAwait(False)
                response.EnsureSuccessStatusCode()

                ' A declared length over 32 KiB is rejected before the body is read.
                If response.Content.Headers.ContentLength.HasValue AndAlso
                   response.Content.Headers.ContentLength.Value > MaximumManifestBytes Then
                    Throw New InvalidDataException("The update manifest is too large.")
                End If

                Dim json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                ' Length counts characters, not bytes, so when no Content-Length was sent this
                ' limit applies only after the whole body has been read.
                If json.Length > MaximumManifestBytes Then
                    Throw New InvalidDataException("The update manifest is too large.")
                End If

                Dim jsonOptions = New JsonSerializerOptions() With {
                    .PropertyNameCaseInsensitive = True
                }
                ' Malformed JSON throws JsonException. A literal "null" body returns Nothing,
                ' which is handled below.
                Dim manifest = JsonSerializer.Deserialize(Of UpdateManifest)(json, jsonOptions)

                If manifest Is Nothing Then
                    Throw New InvalidDataException("The update manifest is empty.")
                End If

                Return manifest
            End Using
        End Using
    End Function
End Class

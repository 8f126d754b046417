' Records diagnostics for the app in two forms: timestamped event lines, kept in a 100-entry
' in-memory queue and appended to a rotating log file, and text crash reports written when an
' exception escapes. InstallGlobalHandlers hooks the WinForms thread-exception, AppDomain
' unhandled-exception and unobserved-task events. Each handler calls WriteCrashReport, which
' builds a report from environment details, an optional registered context callback, the exception
' chain and a snapshot of recent events, then shows a message box. SyncRoot guards the event
' queue, the callback, the install flag and the log file writes. Helpers also turn raw error text
' into a short user-facing title and message, falling back when the text looks technical.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks

Module KaraPlayerDiagnosticsHelper
    ''' <summary>
    ''' Set by RegisterContextProvider, read under SyncRoot, and invoked only while a crash report
    ''' is being built.
    ''' </summary>
    Private ContextProvider As Func(Of String)
    Private Const MaxRecentEvents As Integer = 100
    ''' <summary>
    ''' Checked before each append, so the file grows just past 1 MiB and is rotated on the next
    ''' write.
    ''' </summary>
    Private Const MaxLogBytes As Long = 1024 * 1024
    Friend ReadOnly DisplayVersion As String = GetDisplayVersionText()
    Private ReadOnly SyncRoot As New Object
    Private ReadOnly RecentEvents As New Queue(Of String)
    Private HandlersInstalled As Boolean = False

    Private Function GetDisplayVersionText() As String
        Dim AssemblyVersion As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version

        If AssemblyVersion Is Nothing Then
            Return Application.ProductVersion
        ElseIf AssemblyVersion.Revision = 0 Then
            Return AssemblyVersion.Major.ToString() & "." & AssemblyVersion.Minor.ToString() & "." & AssemblyVersion.Build.ToString()
        Else
            Return AssemblyVersion.ToString()
        End If
    End Function

    ''' <summary>
    ''' The flag is set under the lock, so only the first call attaches handlers and one exception
    ''' never produces duplicate reports.
    ''' </summary>
    Friend Sub InstallGlobalHandlers()
        SyncLock SyncRoot
            If HandlersInstalled Then
                Return
            End If

            HandlersInstalled = True
        End SyncLock

        ' CatchException routes UI-thread exceptions to ThreadException; the call throws once
        ' windows exist, so the empty catch lets installation continue under whatever mode is
        ' already set.
        Try
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        Catch
        End Try

        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf TaskScheduler_UnobservedTaskException
        LogEvent("Diagnostics handlers installed.")
    End Sub

    Friend Sub RegisterContextProvider(ByVal provider As Func(Of String))
        SyncLock SyncRoot
            ContextProvider = provider
        End SyncLock
        LogEvent("Diagnostics context provider registered.")
    End Sub

    ''' <summary>
    ''' Blank messages are skipped. Each line is stamped with local time to the millisecond, queued
    ''' in memory, then appended to the log file; file errors are swallowed, so I/O failures never
    ''' reach the caller.
    ''' </summary>
    Friend Sub LogEvent(ByVal message As String)
        If String.IsNullOrWhiteSpace(message) Then
            Return
        End If

        Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & message.Trim()
        SyncLock SyncRoot
            RecentEvents.Enqueue(line)
            ' With 100 entries held, the 101st enqueue drops the oldest.
            Do While RecentEvents.Count > MaxRecentEvents
                RecentEvents.Dequeue()
            Loop
        End SyncLock

        Try
            ' Rotation and append share the lock, so one thread cannot truncate the file while
            ' another is appending to it.
            SyncLock SyncRoot
                Dim logPath As String = GetDiagnosticsLogPath()
                RotateLogIfNeeded(logPath)
                File.AppendAllText(logPath, line & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A null or blank source becomes "KaraPlayer", and null or blank details get a placeholder, so
    ''' every call still logs one line.
    ''' </summary>
    Friend Sub LogHandledError(ByVal source As String, ByVal technicalDetails As String)
        Dim cleanSource As String = If(source, "").Trim()
        If cleanSource.Length = 0 Then cleanSource = "KaraPlayer"

        Dim cleanDetails As String = If(technicalDetails, "").Trim()
        If cleanDetails.Length = 0 Then cleanDetails = "No technical details were supplied."

        ' Collapses each run of line breaks and the whitespace around it into " | ", e.g.
        ' "Timeout\r\n   at X" becomes "Timeout | at X".
        cleanDetails = Regex.Replace(cleanDetails, "\s*[\r\n]+\s*", " | ")

        LogEvent("Handled error. Source=" & cleanSource & "; Details=" & cleanDetails)
    End Sub

    ''' <summary>
    ''' Removes one trailing " Error" regardless of case, so "Playback Error" becomes "Playback"; a
    ''' bare "Error" is kept because after trimming it has no leading space, and null or empty input
    ''' yields "KaraPlayer".
    ''' </summary>
    Friend Function GetFriendlyErrorTitle(ByVal dialogTitle As String) As String
        Dim cleanTitle As String = If(dialogTitle, "").Trim()
        If cleanTitle.EndsWith(" Error", StringComparison.OrdinalIgnoreCase) Then
            ' 6 is the length of " Error".
            cleanTitle = cleanTitle.Substring(0, cleanTitle.Length - 6).Trim()
        End If

        If cleanTitle.Length = 0 Then cleanTitle = "KaraPlayer"
        Return cleanTitle
    End Function

    ''' <summary>
    ''' Normalises line endings, takes the first non-blank line, removes a trailing " (Parameter
    ''' '...')", and returns the fallback for technical-looking text. For example, "Name is
    ''' required. (Parameter 'name')" becomes "Name is required."
    ''' </summary>
    Friend Function GetFriendlyErrorMessage(ByVal messageText As String, Optional ByVal fallbackMessage As String = "KaraPlayer could not complete this action. Please try again.") As String
        Dim cleanMessage As String = If(messageText, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
        If cleanMessage.Length = 0 Then Return fallbackMessage

        Dim firstLine As String = cleanMessage.Split(CChar(vbLf)) _
            .Select(Function(Line) Line.Trim()) _
            .FirstOrDefault(Function(Line) Line.Length > 0)

        If String.IsNullOrWhiteSpace(firstLine) Then Return fallbackMessage

        Dim parameterIndex As Integer = firstLine.IndexOf(" (Parameter '", StringComparison.OrdinalIgnoreCase)
        If parameterIndex > 0 Then
            firstLine = firstLine.Substring(0, parameterIndex).Trim()
        End If

        If LooksTechnicalForUser(firstLine) Then
            Return fallbackMessage
        End If

        ' A line over 220 characters is cut after its first ". ", keeping the period; if it has no
        ' ". ", the fallback is returned instead of a truncated line.
        If firstLine.Length > 220 Then
            Dim firstSentenceEnd As Integer = firstLine.IndexOf(". ", StringComparison.Ordinal)
            If firstSentenceEnd >= 0 Then
                firstLine = firstLine.Substring(0, firstSentenceEnd + 1).Trim()
            Else
                Return fallbackMessage
            End If
        End If

        Return firstLine
    End Function

    ''' <summary>
    ''' Uses a case-insensitive substring test. Blank text, or text containing any listed snippet
    ''' (exception names, stack-frame " at ", HTTP 4xx/5xx, JSON or HTML bodies), counts as
    ''' technical.
    ''' </summary>
    Private Function LooksTechnicalForUser(ByVal messageText As String) As Boolean
        If String.IsNullOrWhiteSpace(messageText) Then Return True

        Dim technicalSnippets As String() = {
            "SQLSTATE", "System.", "StackTrace", "Exception=", " at ",
            "HTTP 4", "HTTP 5", "SQLite Error", "Object reference not set",
            "AccessViolationException", "NullReferenceException",
            "InvalidOperationException", "ArgumentException",
            "CryptographicException", "{""success""", "<!DOCTYPE", "<html"
        }

        For Each Snippet In technicalSnippets
            If messageText.IndexOf(Snippet, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the full report path, or "" if any step fails. ShowCrashReportMessage uses that
    ''' empty string to leave out the "saved" line. The millisecond timestamp keeps reports written
    ''' in quick succession in separate files.
    ''' </summary>
    Friend Function WriteCrashReport(ByVal source As String, ByVal ex As Exception, Optional ByVal extraContext As String = "") As String
        Try
            Dim reportFolder As String = GetCrashReportFolder()
            Directory.CreateDirectory(reportFolder)

            Dim fileName As String = "KaraPlayer_crash_" & DateTime.Now.ToString("yyyy-MM-dd_HHmmss_fff") & ".txt"
            Dim reportPath As String = Path.Combine(reportFolder, fileName)
            Dim reportText As String = BuildCrashReportText(source, ex, extraContext)

            File.WriteAllText(reportPath, reportText)
            LogEvent("Crash report written: " & reportPath)
            Return reportPath
        Catch reportEx As Exception
            ' Guarded separately, because a failure here must not escape from inside an exception
            ' handler.
            Try
                LogEvent("Crash report write failed: " & reportEx.Message)
            Catch
            End Try
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Resolves to Documents\KaraPlayer\CrashReports, or to the app's base directory when the
    ''' Documents path is blank. The diagnostics log is stored in the same folder.
    ''' </summary>
    Friend Function GetCrashReportFolder() As String
        Dim documentsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        If String.IsNullOrWhiteSpace(documentsFolder) Then
            documentsFolder = AppDomain.CurrentDomain.BaseDirectory
        End If

        Return Path.Combine(documentsFolder, "KaraPlayer", "CrashReports")
    End Function

    ''' <summary>
    ''' Under CatchException the app keeps running after a UI-thread exception, so the message is
    ''' not marked fatal.
    ''' </summary>
    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        Dim reportPath As String = WriteCrashReport("Application.ThreadException", e.Exception)
        ShowCrashReportMessage(reportPath, False)
    End Sub

    ''' <summary>
    ''' ExceptionObject need not be an Exception, so other objects are wrapped and the report code
    ''' always gets one. The message always announces closing, and the real IsTerminating value is
    ''' recorded as extra context.
    ''' </summary>
    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        If ex Is Nothing Then
            ex = New Exception(If(e.ExceptionObject?.ToString(), "Unknown unhandled exception."))
        End If

        Dim reportPath As String = WriteCrashReport("AppDomain.CurrentDomain.UnhandledException", ex, "IsTerminating=" & e.IsTerminating.ToString())
        ShowCrashReportMessage(reportPath, True)
    End Sub

    Private Sub TaskScheduler_UnobservedTaskException(ByVal sender As Object, ByVal e As UnobservedTaskExceptionEventArgs)
        Dim reportPath As String = WriteCrashReport("TaskScheduler.UnobservedTaskException", e.Exception)
        ' The report is written first; SetObserved then marks the task exception as handled, so
        ' the runtime's unobserved-exception policy does not escalate it.
        e.SetObserved()
        ShowCrashReportMessage(reportPath, False)
    End Sub

    ''' <summary>
    ''' Sections appear in this order: header fields, optional extra context, presenter context, the
    ''' exception chain, then recent events.
    ''' </summary>
    Private Function BuildCrashReportText(ByVal source As String, ex As Exception, ByVal extraContext As String) As String
        Dim report As New StringBuilder()
        report.AppendLine("KaraPlayer Crash Report")
        report.AppendLine("======================")
        report.AppendLine("LocalTime=" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        report.AppendLine("UtcTime=" & DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        report.AppendLine("Source=" & source)
        report.AppendLine("DisplayVersion=" & DisplayVersion)
        report.AppendLine("AssemblyVersion=" & GetAssemblyVersionText())
        report.AppendLine("ProductVersion=" & Application.ProductVersion)
        report.AppendLine("ExecutablePath=" & Application.ExecutablePath)
        report.AppendLine("BaseDirectory=" & AppDomain.CurrentDomain.BaseDirectory)
        report.AppendLine("CurrentDirectory=" & Environment.CurrentDirectory)
        report.AppendLine("OSVersion=" & Environment.OSVersion.ToString())
        report.AppendLine("DotNetVersion=" & Environment.Version.ToString())
        report.AppendLine("Is64BitProcess=" & Environment.Is64BitProcess.ToString())
        report.AppendLine("MachineName=" & Environment.MachineName)
        report.AppendLine("UserName=" & Environment.UserName)
        report.AppendLine()

        If Not String.IsNullOrWhiteSpace(extraContext) Then
            report.AppendLine("Extra Context")
            report.AppendLine("-------------")
            report.AppendLine(extraContext.Trim())
            report.AppendLine()
        End If

        report.AppendLine("Presenter Context")
        report.AppendLine("-----------------")
        report.AppendLine(GetPresenterContextText())
        report.AppendLine()
        report.AppendLine("Exception")
        report.AppendLine("---------")
        AppendException(report, ex, 0)
        report.AppendLine()
        report.AppendLine("Recent Diagnostics Events")
        report.AppendLine("-------------------------")

        For Each EventLine As String In GetRecentEventSnapshot()
            report.AppendLine(EventLine)
        Next

        Return report.ToString()
    End Function

    ''' <summary>
    ''' The delegate is copied under the lock but invoked outside it, so the lock is not held while
    ''' provider code runs. A provider exception becomes text in the report.
    ''' </summary>
    Private Function GetPresenterContextText() As String
        Dim provider As Func(Of String) = Nothing
        SyncLock SyncRoot
            provider = ContextProvider
        End SyncLock

        If provider Is Nothing Then Return "No presenter context provider registered."

        Try
            Dim contextText As String = provider.Invoke()
            If String.IsNullOrWhiteSpace(contextText) Then Return "Presenter context provider returned no details."
            Return contextText.Trim()
        Catch ex As Exception
            Return "Presenter context failed: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns a copy, so the report can iterate it while other threads keep logging.
    ''' </summary>
    Private Function GetRecentEventSnapshot() As String()
        SyncLock SyncRoot
            Return RecentEvents.ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Prints depths 0 through 8 and replaces anything deeper with a marker line. An
    ''' AggregateException lists every entry of InnerExceptions with its index; any other exception
    ''' follows its single InnerException chain.
    ''' </summary>
    Private Sub AppendException(ByVal report As StringBuilder, ByVal ex As Exception, ByVal depth As Integer)
        If ex Is Nothing Then
            report.AppendLine("No exception details were supplied.")
            Return
        End If

        If depth > 8 Then
            report.AppendLine("Inner exception depth limit reached.")
            Return
        End If

        report.AppendLine("Depth=" & depth.ToString())
        report.AppendLine("Type=" & ex.GetType().FullName)
        report.AppendLine("Message=" & ex.Message)
        report.AppendLine("StackTrace=")
        report.AppendLine(If(ex.StackTrace, ""))

        Dim aggregate As AggregateException = TryCast(ex, AggregateException)
        If aggregate IsNot Nothing Then
            Dim innerIndex As Integer = 0
            For Each inner As Exception In aggregate.InnerExceptions
                report.AppendLine()
                report.AppendLine("AggregateInnerIndex=" & innerIndex.ToString())
                AppendException(report, inner, depth + 1)
                innerIndex += 1
            Next
        ElseIf ex.InnerException IsNot Nothing Then
            report.AppendLine()
            report.AppendLine("InnerException")
            AppendException(report, ex.InnerException, depth + 1)
        End If
    End Sub

    ''' <summary>
    ''' Unlike DisplayVersion, keeps all four version parts; returns "" when the version is
    ''' unavailable.
    ''' </summary>
    Private Function GetAssemblyVersionText() As String
        Try
            Dim versionInfo As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
            If versionInfo Is Nothing Then Return ""
            Return versionInfo.ToString()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Creates the folder on every call, so AppendAllText never fails because the directory is
    ''' missing.
    ''' </summary>
    Friend Function GetDiagnosticsLogPath() As String
        Dim folder As String = GetCrashReportFolder()
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, "KaraPlayer_diagnostics.log")
    End Function

    ''' <summary>
    ''' Once the file exceeds MaxLogBytes, copies it over any existing ".old" file and empties it,
    ''' so at most the current log and one older log exist. Errors are ignored so the append is
    ''' still attempted.
    ''' </summary>
    Private Sub RotateLogIfNeeded(ByVal logPath As String)
        Try
            If Not File.Exists(logPath) Then Return
            Dim info As New FileInfo(logPath)
            If info.Length <= MaxLogBytes Then Return

            Dim oldPath As String = logPath & ".old"
            File.Copy(logPath, oldPath, True)
            File.WriteAllText(logPath, "")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds the "saved" line only when reportPath is non-blank, and the closing notice only when
    ''' fatal. MessageBox failures are swallowed because this runs inside exception handling.
    ''' </summary>
    Private Sub ShowCrashReportMessage(ByVal reportPath As String, ByVal fatal As Boolean)
        Try
            Dim message As String = "KaraPlayer hit an unexpected problem."
            If Not String.IsNullOrWhiteSpace(reportPath) Then
                message &= Environment.NewLine & "A crash report was saved."
            End If
            If fatal Then
                message &= Environment.NewLine & Environment.NewLine & "KaraPlayer will now close."
            End If

            MessageBox.Show(message, "KaraPlayer Crash Report", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch
        End Try
    End Sub
End Module

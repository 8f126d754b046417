' Hooks application startup to install the global diagnostics handlers, log the start and set an
' explicit shell app ID through shell32. Any unhandled exception is written as a crash report, and
' then the application closes.
Imports System.Runtime.InteropServices

Namespace My

    Partial Friend Class MyApplication

        <DllImport("shell32.dll", EntryPoint:="SetCurrentProcessExplicitAppUserModelID", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function SetCurrentProcessExplicitAppUserModelID(<MarshalAs(UnmanagedType.LPWStr)> AppID As String) As Integer
        End Function

        Private Sub MyApplication_Startup(sender As Object, e As Global.Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try
                Global.KaraPlayer.KaraPlayerDiagnosticsHelper.InstallGlobalHandlers()
                Global.KaraPlayer.KaraPlayerDiagnosticsHelper.LogEvent("Application startup.")
                ' The returned HRESULT is ignored, and the empty Catch swallows any failure in
                ' these steps so startup continues.
                SetCurrentProcessExplicitAppUserModelID("JalvoVex.KaraPlayer.Desktop")
            Catch
            End Try
        End Sub

        Private Sub MyApplication_UnhandledException(sender As Object, e As Global.Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            Global.KaraPlayer.KaraPlayerDiagnosticsHelper.WriteCrashReport("MyApplication.UnhandledException", e.Exception, "")
            ' The crash report is written first, and then this setting makes the application exit
            ' instead of continuing.
            e.ExitApplication = True
        End Sub
    End Class
End Namespace

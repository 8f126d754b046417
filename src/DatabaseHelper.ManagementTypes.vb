Imports System.Diagnostics
Imports System.Runtime.Versioning
Imports Microsoft.Data.Sqlite

Partial Public Class DatabaseHelper
    Partial Private Class PreparedFillMusicTrackSyncItem
        Public Property FilePath As String
        Public Property FileName As String
        Public Property Artist As String
        Public Property Title As String
        Public Property DurationSeconds As Integer
    End Class

    Public Class KaraPlayerBackupResult
        Public Property Success As Boolean = False
        Public Property BackupFilePath As String = ""
        Public Property Message As String = ""
    End Class

    Public Class VenueManagementSummary
        Public Property VenueID As Integer
        Public Property VenueName As String = ""
        Public Property Notes As String = ""
        Public Property IsActive As Boolean = True
        Public Property LastUsed As String = ""
        Public Property OnlineRequestVenueCode As String = ""
        Public Property OnlineRequestVenueStatus As String = ""
        Public Property ShowCount As Integer

        Public ReadOnly Property StatusText As String
            Get
                Return If(IsActive, "Active", "Archived")
            End Get
        End Property

        Public ReadOnly Property OnlineText As String
            Get
                ' Without a venue code the text is "Not activated", even if a status is stored.
                If String.IsNullOrWhiteSpace(OnlineRequestVenueCode) Then Return "Not activated"
                If String.IsNullOrWhiteSpace(OnlineRequestVenueStatus) Then Return OnlineRequestVenueCode
                Return OnlineRequestVenueCode & " — " & OnlineRequestVenueStatus
            End Get
        End Property

        Public ReadOnly Property LastUsedText As String
            Get
                If String.IsNullOrWhiteSpace(LastUsed) Then Return "Never"
                Dim LastUsedDate As Date
                ' TryParse uses the current culture. Text it cannot parse is shown unchanged
                ' rather than hidden.
                If Date.TryParse(LastUsed, LastUsedDate) Then
                    Return LastUsedDate.ToString("dd/MM/yyyy HH:mm")
                End If
                Return LastUsed
            End Get
        End Property
    End Class

    Public Class SingerDeleteTablePreview
        Public Property TableName As String
        Public Property RowCount As Integer
    End Class

    Public Class SingerDeletePreview
        Public Property SingerID As Integer
        Public Property DisplayName As String
        Public Property ActiveQueueCount As Integer
        ''' <summary>
        ''' Starts as an empty list, so callers can add rows without a null check.
        ''' </summary>
        Public Property TableRows As List(Of SingerDeleteTablePreview) = New List(Of SingerDeleteTablePreview)()
        Public Property CanDelete As Boolean
        Public Property WarningText As String
    End Class

    Public Class SingerDeleteResult
        Public Property Success As Boolean
        Public Property Message As String
        Public Property DeletedRowCount As Integer
    End Class

    ''' <summary>
    ''' Takes the shared write gate for one setting and releases it in Finally, so a throwing save
    ''' still frees the gate. The wait sits before Try, so a release only follows a successful
    ''' entry.
    ''' </summary>
    Public Shared Async Function SaveSettingValueAsync(SettingName As String, SettingValue As String) As Task
        Await EnterDatabaseWriteGateAsync()
        Try
            SaveSettingValueCore(SettingName, SettingValue)
        Finally
            ExitDatabaseWriteGate()
        End Try
    End Function

    ''' <summary>
    ''' Times only the wait for the gate, not the work done while holding it. A wait at or over
    ''' DatabaseWriteGateSlowWaitMilliseconds is logged, for example "Database write gate waited 850
    ''' ms for Import." A blank OperationName ends the message after "ms".
    ''' </summary>
    Friend Shared Async Function EnterDatabaseWriteGateAsync(Optional OperationName As String = "") As Task
        Dim WaitStopwatch As Stopwatch = Stopwatch.StartNew()
        Await DatabaseWriteGate.WaitAsync()
        WaitStopwatch.Stop()

        If WaitStopwatch.ElapsedMilliseconds >= DatabaseWriteGateSlowWaitMilliseconds Then
            KaraPlayerDiagnosticsHelper.LogEvent("Database write gate waited " & WaitStopwatch.ElapsedMilliseconds.ToString() & " ms" & If(String.IsNullOrWhiteSpace(OperationName), ".", " for " & OperationName.Trim() & "."))
        End If
    End Function

    ''' <summary>
    ''' None is 0, the default value of an unset action.
    ''' </summary>
    Private Enum SingerQueueAddPolicyAction As Integer
        None = 0
        InsertMainQueueEntry = 1
        UpdateExistingPlaceholderWithSong = 2
        ReuseExistingPlaceholder = 3
        AddToSingerQueue = 4
    End Enum

End Class

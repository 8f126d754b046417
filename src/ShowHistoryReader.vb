' Reads performance history from a SQLite database for display: a venue's other shows with their
' song counts, and the performances within one show. Each query opens its own read-only, unpooled
' connection and loads the rows into a detached DataTable. It then adds a DateTime column holding
' the stored timestamp converted from UTC to local time.
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Friend NotInheritable Class ShowHistoryReader

    ''' <summary>
    ''' Both $id and $current are bound on every query. Performances passes 0 for $current, which
    ''' its SQL never references. The connection is closed once the table is loaded.
    ''' </summary>
    Private Shared Function ReadTable(databasePath As String, sql As String, id As Integer, currentShow As Integer) As DataTable
        Dim builder As New SqliteConnectionStringBuilder With {
            .DataSource = databasePath,
            .Mode = SqliteOpenMode.ReadOnly,
            .Pooling = False
        }
        Using connection As New SqliteConnection(builder.ToString())
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = sql
                command.Parameters.AddWithValue("$id", id)
                command.Parameters.AddWithValue("$current", currentShow)
                Using reader = command.ExecuteReader()
                    Dim table As New DataTable()
                    table.Load(reader)
                    Return table
                End Using
            End Using
        End Using
    End Function

    Friend Shared Function Events(databasePath As String, venueID As Integer, currentShow As Integer) As DataTable
        ' The LEFT JOIN keeps shows with no performances, and COUNT(p.HistoryID) ignores their
        ' null rows, giving 0. The current show is excluded, and the newest shows come first.
        Dim table = ReadTable(databasePath, "SELECT s.ShowID, s.ShowDate AS RecordedDate, s.Venue, COUNT(p.HistoryID) AS Songs FROM Shows s LEFT JOIN PerformanceHistory p ON p.ShowID=s.ShowID WHERE s.VenueID=$id AND s.ShowID<>$current GROUP BY s.ShowID ORDER BY s.ShowDate DESC,s.ShowID DESC", venueID, currentShow)
        table.Columns.Add("Event date", GetType(DateTime))
        For Each row As DataRow In table.Rows
            row("Event date") = LocalTimestamp(row("RecordedDate"))
        Next
        Return table
    End Function

    Friend Shared Function Performances(databasePath As String, showID As Integer) As DataTable
        ' Performances whose track row is missing still appear, with placeholder artist and title
        ' text.
        Dim table = ReadTable(databasePath, "SELECT p.HistoryID, p.PerformedDate, p.SingerName AS Singer, COALESCE(t.Artist,'[Track unavailable]') AS Artist, COALESCE(t.Title,'[Track unavailable]') AS Song FROM PerformanceHistory p LEFT JOIN Tracks t ON t.TrackID=p.TrackID WHERE p.ShowID=$id ORDER BY p.PerformedDate,p.HistoryID", showID, 0)
        table.Columns.Add("Time started", GetType(DateTime))
        For Each row As DataRow In table.Rows
            row("Time started") = LocalTimestamp(row("PerformedDate"))
        Next
        Return table
    End Function

    ''' <summary>
    ''' The stored text is parsed with the invariant culture and treated as UTC, then shifted to
    ''' local time. For example, 20:00 stored becomes 21:00 in a UTC+1 zone. Null or unparseable
    ''' values become DBNull, leaving the cell empty.
    ''' </summary>
    Private Shared Function LocalTimestamp(value As Object) As Object
        Dim parsed As DateTime
        If DateTime.TryParse(Convert.ToString(value), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, parsed) Then
            LocalTimestamp = parsed.ToLocalTime()
        Else
            LocalTimestamp = DBNull.Value
        End If
    End Function
End Class

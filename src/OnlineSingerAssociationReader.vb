Imports Microsoft.Data.Sqlite

' Reads venue-scoped singer-to-request associations from the local library.
' QueueEntries still knows who owns each local request, so the singers a
' requester was linked to at this venue can be recovered.
Friend NotInheritable Class OnlineSingerAssociationReader

    ' Reads requests from the given requester token joined to their singers.
    ' Queue membership is checked against the request show so reused entry
    ' IDs from later shows cannot produce a false match.
    Friend Shared Function Read(connection As SqliteConnection, venueID As Integer, token As String) As List(Of DatabaseHelper.SingerSearchResult)
        Dim found As New List(Of DatabaseHelper.SingerSearchResult)
        ' An unset venue or blank token returns an empty list without querying.
        If venueID <= 0 OrElse String.IsNullOrWhiteSpace(token) Then Return found
        Using command = connection.CreateCommand()
            ' Shows must belong to the request's venue, and r.ShowID = q.ShowID ties the queue
            ' entry to the request's own show. One row per singer, newest request first, then
            ' SingerID for a stable order. COALESCE keeps GetString from failing on null
            ' notes.
            command.CommandText = "SELECT s.SingerID, s.DisplayName, COALESCE(s.Notes, ''), MAX(r.LocalOnlineRequestID) AS LastMatch FROM OnlineRequests r INNER JOIN QueueEntries q ON q.QueueEntryID = r.QueueEntryID INNER JOIN Shows sh ON sh.ShowID = q.ShowID AND sh.VenueID = r.VenueID INNER JOIN Singers s ON s.SingerID = q.SingerID WHERE r.VenueID = $venue AND r.RequesterToken = $token AND r.QueueEntryID > 0 AND r.ShowID = q.ShowID GROUP BY s.SingerID, s.DisplayName, s.Notes ORDER BY LastMatch DESC, s.SingerID;"
            command.Parameters.AddWithValue("$venue", venueID)
            command.Parameters.AddWithValue("$token", token)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' Every row is flagged as previously matched and at this venue.
                    found.Add(New DatabaseHelper.SingerSearchResult With {
                        .SingerID = reader.GetInt32(0),
                        .DisplayName = reader.GetString(1),
                        .Notes = reader.GetString(2),
                        .PreviouslyMatchedPhone = True,
                        .VenueMatch = "This venue"
                    })
                End While
            End Using
        End Using
        Return found
    End Function

    ' Merges phone matches with token-linked singers, phone matches first,
    ' keeping each singer once and preserving order.
    Friend Shared Function Combine(phone As IEnumerable(Of DatabaseHelper.SingerSearchResult), search As IEnumerable(Of DatabaseHelper.SingerSearchResult)) As List(Of DatabaseHelper.SingerSearchResult)
        Dim combined As New List(Of DatabaseHelper.SingerSearchResult)
        Dim knownSingers As New HashSet(Of Integer)
        For Each source In {phone, search}
            For Each result In source
                ' Null results and IDs of zero or less are dropped.
                If result Is Nothing OrElse result.SingerID <= 0 Then Continue For
                ' Add returns False for a repeat, so the first occurrence wins and phone
                ' matches keep their place.
                If knownSingers.Add(result.SingerID) Then combined.Add(result)
            Next
        Next
        Return combined
    End Function
End Class

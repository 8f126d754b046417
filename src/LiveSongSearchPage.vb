''' <summary>
''' Paginates a source until it finds <paramref name="pageSize"/> usable
''' tracks or exhausts. The reader is asked for raw pages and the predicate
''' filters them; only source exhaustion ends the result short.
''' </summary>
Friend NotInheritable Class LiveSongSearchPage
    ''' <summary>
    ''' Only usable candidates are added here, and never more than pageSize.
    ''' </summary>
    Public ReadOnly Property Tracks As New List(Of TrackSearchResult)()
    Public Property NextOffset As Integer
    Public Property HasMore As Boolean

    Public Shared Function Load(pageSize As Integer,
                                offset As Integer,
                                readPage As Func(Of Integer, List(Of TrackSearchResult)),
                                usable As Func(Of TrackSearchResult, Boolean),
                                token As Threading.CancellationToken) As LiveSongSearchPage
        ' HasMore starts True so at least one page is read; a pageSize of zero or less returns
        ' at once with no read.
        Dim page As New LiveSongSearchPage() With {.NextOffset = offset, .HasMore = True}
        Dim largestRead As Integer = 0
        While page.Tracks.Count < pageSize AndAlso page.HasMore
            token.ThrowIfCancellationRequested()
            Dim raw = readPage(page.NextOffset)
            token.ThrowIfCancellationRequested()
            ' An empty or missing page ends paging even when fewer than pageSize tracks were
            ' found.
            If raw Is Nothing OrElse raw.Count = 0 Then
                page.HasMore = False
                Exit While
            End If
            Dim consumed As Integer = 0
            For Each candidate In raw
                token.ThrowIfCancellationRequested()
                ' The offset moves past every candidate examined, including rejected and null
                ' ones, so the next load resumes at the first unexamined candidate.
                page.NextOffset += 1
                consumed += 1
                If candidate IsNot Nothing AndAlso usable(candidate) Then
                    page.Tracks.Add(candidate)
                End If
                token.ThrowIfCancellationRequested()
                ' Stopping early leaves HasMore True, since the rest of this page is still
                ' unread.
                If page.Tracks.Count >= pageSize Then Exit For
            Next
            ' A read shorter than an earlier read of this source, consumed completely, means
            ' the source is exhausted.
            If consumed = raw.Count AndAlso raw.Count < largestRead Then
                page.HasMore = False
            End If
            largestRead = Math.Max(largestRead, raw.Count)
        End While
        Return page
    End Function
End Class

Public Class StartupTests

    <Fact>
    Public Sub FirstStartCreatesTheDatabaseWithItsTables()
        FreshDatabase()

        Assert.True(File.Exists(DatabasePath))
        For Each Table In {"Settings", "Singers", "Tracks", "Venues", "Shows", "QueueEntries", "FillMusicTracks", "OnlineRequests", "OnlineRequestStatusOutbox"}
            Assert.Equal(1L, CLng(QueryScalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = '" & Table & "'")))
        Next
        Assert.Equal(2L, CLng(QueryScalar("PRAGMA user_version")))
    End Sub

End Class

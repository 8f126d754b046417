Public Class StartupTests

    <Fact>
    Public Sub FirstStartCreatesTheDatabaseWithItsTables()
        FreshDatabase()

        Assert.True(File.Exists(DatabasePath))
        For Each Table In {"Settings", "Singers", "Tracks", "Venues", "Shows", "QueueEntries", "FillMusicTracks", "OnlineRequests", "OnlineRequestStatusOutbox"}
            Assert.Equal(1L, CLng(QueryScalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = '" & Table & "'")))
        Next
        ' A fresh database is expected to carry user_version 2.
        Assert.Equal(2L, CLng(QueryScalar("PRAGMA user_version")))
    End Sub

End Class

Public Class PresenterLoadTests

    <Fact>
    Public Sub MainWindowLoadsWithAllItsTabs()
        FreshDatabase()
        RunOnSta(Sub()
                     Using Presenter = LoadPresenter()
                         ' The private tabQueue field is read only to reach its parent TabControl,
                         ' so renaming that field breaks this test.
                         Dim Tabs As Windows.Forms.TabControl = DirectCast(DirectCast(GetPrivate(Presenter, "tabQueue"), Windows.Forms.TabPage).Parent, Windows.Forms.TabControl)
                         Dim Names = Tabs.TabPages.Cast(Of Windows.Forms.TabPage)().Select(Function(t) t.Text).ToList()
                         ' If the check fails, the message lists the tab names that were found.
                         Assert.True(Names.Count >= 10, String.Join(", ", Names))
                         For Each Expected In {"Repertoire Management", "Singer Management"}
                             Assert.Contains(Expected, Names)
                         Next
                     End Using
                 End Sub)
    End Sub

End Class

Imports log4net.Appender

Public Class ServiceWatcherTests
    <Fact>
    Public Sub StatusIsReportedForEachServiceEvenWhenUnreadable()
        ' The three service names must come back in exactly this order, and each status must be
        ' non-empty even where a service can't be read.
        Dim status = Http.GetServiceStatusAsJson()
        Assert.Equal({"axiaadvd", "axiagpior", "axialwrd"}, status.Select(Function(s) s("name").ToString))
        Assert.All(status, Sub(s) Assert.False(String.IsNullOrEmpty(s("status").ToString)))
    End Sub

    <Fact>
    Public Sub WatcherKeepsPollingAfterFailedReads()
        LivewireService.logger = log4net.LogManager.GetLogger("ServiceWatcherTests")
        Dim memory As New MemoryAppender
        ' MemoryAppender keeps every logged event in memory, so the test can count the watcher's
        ' debug entries afterwards.
        log4net.Config.BasicConfigurator.Configure(memory)
        Dim changes As Integer = 0
        Dim watcher As New ServiceWatcher("axiaadvd", 50)
        AddHandler watcher.StatusChanged, Sub(name, newStatus) changes += 1
        watcher.Start()
        Threading.Thread.Sleep(600)
        ' At a 50 ms interval, a 600 ms wait allows about a dozen polls. At least three debug
        ' entries show that polling went on after failed reads, while the count of zero shows none
        ' of them raised StatusChanged.
        Assert.True(memory.GetEvents().Count(Function(e) e.Level Is log4net.Core.Level.Debug) >= 3)
        Assert.Equal(0, changes)
    End Sub
End Class

''' <summary>
''' Writes three logs and ages two of them to 20 days, one of them in a subfolder. It then runs the
''' purge with 14 kept days and expects only the fresh file to remain. Both write and creation times
''' are aged, so either may be the one the purge compares.
''' </summary>
Public Class LogPurgeTests
    <Fact>
    Public Sub PurgeDeletesLogsOlderThanTheKeptDays()
        LivewireService.logger = log4net.LogManager.GetLogger("LogPurgeTests")
        Dim logs = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")
        Directory.CreateDirectory(Path.Combine(logs, "old"))
        Dim files = {Path.Combine(logs, "stale.log"), Path.Combine(logs, "old", "stale.log"), Path.Combine(logs, "fresh.log")}
        For Each f In files
            File.WriteAllText(f, "x")
        Next
        For Each f In files.Take(2)
            File.SetLastWriteTime(f, DateTime.Now.AddDays(-20))
            File.SetCreationTime(f, DateTime.Now.AddDays(-20))
        Next
        Dim service As New LivewireService With {.keepsLogsForDays = 14}
        service.CheckLogPurge()
        Assert.Equal({False, False, True}, files.Select(Function(f) File.Exists(f)))
    End Sub
End Class

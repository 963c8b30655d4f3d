''' <summary>The service's start, its registry flags and its logs.</summary>
Public Class ServiceTests
    <Fact>
    Public Sub OnStartRecordsTheVersionAndArmsTheStartTimer()
        Dim svc As WinService = NewService()
        Start(svc)
        svc.tmrstartOperation.Enabled = False
        Assert.Contains("process started  ver 93.0528.00", File.ReadAllText(Path.Combine(svc.AppAdd, "log", "ver.txt")))
        Assert.Contains("process started  ver 93.0528.00", LogOf(svc, "General"))
        Assert.Equal("93.0528.00|" & svc.AppAdd & "\", Reg(WinService.regaddUpdate).GetValue("GenerateDailyParameter.exe"))
        Assert.Equal(10000.0, svc.tmrstartOperation.Interval)
    End Sub
End Class

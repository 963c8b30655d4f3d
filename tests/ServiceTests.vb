''' <summary>The service's start, its registry flags and its logs.</summary>
Public Class ServiceTests
    <Fact>
    Public Sub OnStartRecordsTheVersionAndArmsTheStartTimer()
        Dim svc As WinService = NewService()
        ' A first start: no log folder yet
        Directory.Delete(Path.Combine(svc.AppAdd, "log"), True)
        ' Start must create the deleted log folder again before ver.txt can be written in it.
        Start(svc)
        ' Disabled at once so the start operation does not fire during the assertions.
        svc.tmrstartOperation.Enabled = False
        Assert.Contains("process started  ver 93.0528.00", File.ReadAllText(Path.Combine(svc.AppAdd, "log", "ver.txt")))
        Assert.Contains("process started  ver 93.0528.00", LogOf(svc, "General"))
        ' The update key records version and folder together as "version|folder\".
        Assert.Equal("93.0528.00|" & svc.AppAdd & "\", Reg(WinService.regaddUpdate).GetValue("GenerateDailyParameter.exe"))
        Assert.Equal(10000.0, svc.tmrstartOperation.Interval)
    End Sub
End Class

''' <summary>
''' Registry flags under ReportKey and the dated log folders.
''' </summary>
Public Class FlagAndLogTests
    <Fact>
    Public Sub DailyReportFlagsAreWrittenAndReadBack()
        Dim svc As WinService = NewService()
        Reg(ReportKey).SetValue("status", "TRUE")
        Assert.Equal("TRUE", svc.GETUpdateStaus())
        ' SetUpdateStaus takes no value and writes FALSE.
        svc.SetUpdateStaus()
        Assert.Equal("FALSE", svc.GETUpdateStaus())
        svc.SetLastTime(42)
        Assert.Equal(42, svc.GETLastTime())
        svc.SetLastDate("2000/01/01")
        Assert.Equal("2000/01/01", Reg(ReportKey).GetValue("LastDate"))
        ' Without the key: FALSE and 0
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(ReportKey)
        Assert.Equal("FALSE", svc.GETUpdateStaus())
        Assert.Equal(0, svc.GETLastTime())
    End Sub

    <Fact>
    Public Sub CheckDirectoryMakesTodaysFolderAndRemovesTheOneOfSevenDaysAgo()
        Dim svc As WinService = NewService()
        Dim logs As String = Path.Combine(svc.AppAdd, "log")
        ' Today's folder is removed so checkDirectory must make it. Folders seven and eight days
        ' old each get a file, and only the seven-day one is removed, despite its content.
        Directory.Delete(Path.Combine(logs, Format(Now, "yyyyMMdd")))
        For Each days In {7, 8}
            Directory.CreateDirectory(Path.Combine(logs, Format(Now.AddDays(-days), "yyyyMMdd")))
            File.WriteAllText(Path.Combine(logs, Format(Now.AddDays(-days), "yyyyMMdd"), "General.txt"), "old")
        Next
        svc.checkDirectory()
        Assert.True(Directory.Exists(Path.Combine(logs, Format(Now, "yyyyMMdd"))))
        Assert.False(Directory.Exists(Path.Combine(logs, Format(Now.AddDays(-7), "yyyyMMdd"))))
        Assert.True(Directory.Exists(Path.Combine(logs, Format(Now.AddDays(-8), "yyyyMMdd"))))
    End Sub

    <Fact>
    Public Sub LogsGoToOneFileATagAndDatabaseMessagesToTheDbLog()
        Dim svc As WinService = NewService()
        ' Each tag gets its own log file. Data-layer messages go to DB_ and also to General.
        svc.WriteLogs("first", "A1")
        svc.WriteLogs("second", "B2")
        svc.db.WriteSLogs("from the data layer")
        Assert.Contains(":first", LogOf(svc, "A1"))
        Assert.DoesNotContain("second", LogOf(svc, "A1"))
        Assert.Contains(":second", LogOf(svc, "B2"))
        Assert.Contains(":from the data layer", LogOf(svc, "DB_"))
        Assert.Contains(":from the data layer", LogOf(svc, "General"))
    End Sub
End Class

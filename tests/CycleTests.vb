''' <summary>The service's start and its main cycle, on readings seeded in MariaDB.</summary>
Public Class CycleTests
    <Fact>
    Public Sub ServerCycleWritesADayRecordPerDayAndDeletesOldFrcRows()
        Dim svc As WinService = NewService()
        Query("INSERT INTO tblStation VALUES ('S1', 'One', 51.4, 35.7)")
        ' last is today at the current whole hour. The loop writes 145 hourly readings back to
        ' exactly six days before it, so the earliest falls on today minus six.
        Dim last As Date = Today.AddHours(Now.Hour)
        For h = 0 To 6 * 24
            Reading("tblFRC", "S1", "Air Temperature", 10 + h Mod 24, last.AddHours(-h))
        Next
        RunCycle(svc)
        ' From the day after the first reading's day to today; yesterday and today incomplete
        Dim rows As DataTable = Daily("S1")
        Assert.Equal(6, rows.Rows.Count)
        ' Rows run from today minus five (i = 0) to today (i = 5). Only the first four, up to two
        ' days ago, are complete and stamped at 23:59.
        For i = 0 To 5
            Dim stored As Date = rows.Rows(i)("DateTimeMilady")
            Assert.Equal(Today.AddDays(i - 5), stored.Date)
            Assert.Equal(i < 4, CBool(rows.Rows(i)("ISComplete")))
            If i < 4 Then Assert.Equal("23:59", Format(stored, "HH:mm"))
        Next
        ' The readings include midnight four days ago, so a minimum of exactly that time shows
        ' every earlier row was deleted while that day's rows were kept.
        Assert.Equal(last.AddDays(-4).Date, CDate(Query("SELECT MIN(FRCDateTime) FROM tblFRC").Rows(0)(0)))
        Assert.Contains("Inser End", LogOf(svc, "S1"))
        ' A second pass starts after the last complete day and updates the incomplete ones
        RunCycle(svc)
        ' Still six: the second pass updates rows rather than adding them.
        Assert.Equal(6, Daily("S1").Rows.Count)
    End Sub

    <Fact>
    Public Sub OtherTypeProcessesOnlyTheRegistryStation()
        Dim svc As WinService = NewService()
        ' With Type set to Client, only the station named by the registry's WMOCode is processed,
        ' so S1 gets no rows although it has readings.
        Settings("Type") = "Client"
        Reg(ConfigKey).SetValue("WMOCode", "S2")
        For Each wmo In {"S1", "S2"}
            Query("INSERT INTO tblStation VALUES (@p0, 'x', 51.4, 35.7)", wmo)
            Reading("tblFRC", wmo, "Air Temperature", 12, Today.AddDays(-3))
            Reading("tblFRC", wmo, "Air Temperature", 14, Today)
        Next
        RunCycle(svc)
        Assert.Equal(0, Daily("S1").Rows.Count)
        ' S2's readings three days ago and today give rows for the two days after the first
        ' reading's day plus today: three.
        Assert.Equal(3, Daily("S2").Rows.Count)
    End Sub

    <Fact>
    Public Sub GenerateFromSamplingRebuildsSampleStartToSampleEnd()
        Dim svc As WinService = NewService()
        Settings("GenerateFromSampling") = True
        Settings("SampleStart") = Format(Today.AddDays(-2), "yyyy/MM/dd")
        Settings("SampleEND") = Format(Today, "yyyy/MM/dd")
        Reg(ReportKey).SetValue("ISSampling", "TRUE")
        Query("INSERT INTO tblStation VALUES ('S1', 'One', 51.4, 35.7)")
        For d = 0 To 3
            Reading("tblSampling", "S1", "Air Temperature", 20 + d, Today.AddDays(-d))
        Next
        ' Days from today minus two to today get averages 22, 21 and 20 from tblSampling. The
        ' reading of 23 three days ago lies before SampleStart and gives no row. Today stays
        ' incomplete, and ISSampling is set back to FALSE.
        RunCycle(svc)
        Dim rows As DataTable = Daily("S1")
        Assert.Equal({22.0, 21.0, 20.0}, rows.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("AirTemperatureAvg"))))
        Assert.Equal({True, True, False}, rows.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("ISComplete"))))
        Assert.Equal("FALSE", Reg(ReportKey).GetValue("ISSampling"))
    End Sub

    <Fact>
    Public Sub StartRetriesTheDatabaseEveryTenSecondsUntilItOpens()
        Dim svc As WinService = NewService()
        Reg(ConfigKey).SetValue("ICSDBConnectionString", Connection("wrong"))
        Start(svc)
        ' The 15 leaves room for one ten-second retry. While the database fails, the main timer
        ' stays disabled.
        WaitFor(Function() LogOf(svc, "General").Contains("DB opening error"), 15)
        Assert.False(svc.tmrTRTWMO.Enabled)
        Reg(ConfigKey).SetValue("ICSDBConnectionString", Connection())
        WaitFor(Function() LogOf(svc, "General").Contains("timer true"), 15)
        Assert.Contains("DB Connection has been opend.", LogOf(svc, "General"))
        Assert.Equal(60000.0, svc.tmrTRTWMO.Interval)
        ' Disabled so the running timer does not act on the database of later tests.
        svc.tmrTRTWMO.Enabled = False
    End Sub

    <Fact>
    Public Sub StatusTrueAtStartEmptiesTblDailyAndResetsTheFlags()
        Dim svc As WinService = NewService()
        Query("INSERT INTO tblDaily (WMOCode, DateTimeMilady, ISComplete) VALUES ('S1', @p0, 1)", Today)
        Reg(ReportKey).SetValue("status", "TRUE")
        ' Non-default LastDate and LastTime make their reset at start visible.
        svc.SetLastDate("2026/01/02")
        svc.SetLastTime(7)
        Start(svc)
        WaitFor(Function() LogOf(svc, "General").Contains("timer true"), 15)
        svc.tmrTRTWMO.Enabled = False
        Assert.Equal(0, Query("SELECT * FROM tblDaily").Rows.Count)
        Assert.Equal("FALSE", svc.GETUpdateStaus())
        Assert.Equal("2000/01/01", Reg(ReportKey).GetValue("LastDate"))
        Assert.Equal(0, svc.GETLastTime())
    End Sub
End Class

''' <summary>GenerateReport's figures and rules for one day, read back from tblDaily.</summary>
Public Class ReportTests
    ''' <summary>
    ''' Three days back, so the day is over when the report runs.
    ''' </summary>
    Private Shared ReadOnly Day As Date = Today.AddDays(-3)

    ''' <summary>
    ''' Readings come in triples of quantity, value and time of day as "HH:mm", placed on Day.
    ''' </summary>
    Private Shared Sub Seed(wmo As String, ParamArray readings() As Object)
        For i = 0 To readings.Length - 1 Step 3
            Reading("tblFRC", wmo, readings(i), readings(i + 1), Day.Add(TimeSpan.Parse(readings(i + 2))))
        Next
    End Sub

    <Fact>
    Public Sub TheDaysFiguresAreStored()
        Dim svc As WinService = NewService()
        Seed("R1", "Air Temperature", 10, "03:00", "Air Temperature", 12, "09:00", "Air Temperature", 14, "15:00",
             "Humidity", 40, "03:00", "Humidity", 60, "09:00",
             "Rain", 0.5, "01:00", "Rain", 1.5, "02:00", "Evaporation", 1.25, "01:00",
             "SunShine", 300, "01:00", "SunShine", 245, "02:00",
             "Radiation", 100, "10:00", "Radiation", 200, "10:10", "Radiation", 300, "10:20",
             "Wind Speed", 5, "04:00", "Wind Direction", 90, "04:00", "Wind Speed", 9, "05:00",
             "Wind Direction", 245, "05:00", "Wind Speed", 6, "06:00", "Wind Direction", 245, "06:00")
        svc.GenerateReport(Day, "R1", Now)
        Dim r As DataRow = Daily("R1").Rows(0)
        ' The averages use every reading: (10 + 12 + 14) / 3 = 12 and (40 + 60) / 2 = 50.
        Assert.Equal({14.0, 10.0, 12.0, 40.0, 60.0, 50.0},
                     {"AirTemperatureMax", "AirTemperatureMin", "AirTemperatureAvg", "HumidityMin", "HumidityMax", "HumidityAvg"}.Select(Function(c) CDbl(r(c))))
        ' There is no humidity reading at 15:00, so Humidity15 holds the missing-value mark 99999.
        Assert.Equal({10.0, 12.0, 14.0, 40.0, 60.0, 99999.0},
                     {"Temperature03", "Temperature09", "Temperature15", "Humidity03", "Humidity09", "Humidity15"}.Select(Function(c) CDbl(r(c))))
        ' Rain 0.5 at 01:00 plus 1.5 at 02:00.
        Assert.Equal(2.0, CDbl(r("RainSum")))
        Assert.Equal(1.25, CDbl(r("Evaporation")))
        Assert.Equal(9.1, CDbl(r("SunShine")), 3)
        ' 600 s * 200 + 600 s * 300, / 10000
        Assert.Equal(30.0, CDbl(r("Radiation")))
        ' The strongest wind, 9 at 245: 24.5 rounds half to even, to 240
        Assert.Equal({9.0, 240.0}, {CDbl(r("WSMax")), CDbl(r("WDMax"))})
        ' The prevailing wind: 245, read twice, with speeds 9 and 6: 7.5 rounds to 8
        Assert.Equal({245.0, 8.0}, {CDbl(r("WDPrevailing")), CDbl(r("WSPrevailing"))})
        ' No pressure or soil readings were seeded.
        Assert.Equal({99999.0, 99999.0}, {CDbl(r("QFFAvg")), CDbl(r("SoilTemp5"))})
        Assert.True(CBool(r("ISComplete")))
    End Sub

    <Fact>
    Public Sub AnExistingDayIsUpdatedWithItsPerFieldUpdates()
        Dim svc As WinService = NewService()
        Seed("R1", "Air Temperature", 10, "03:00", "Rain", 1, "01:00")
        svc.GenerateReport(Day, "R1", Now)
        Seed("R1", "Air Temperature", 16, "04:00", "Rain", 2, "02:00", "SunShine", 120, "05:00",
             "Evaporation", 3, "06:00", "Surface Temperature", 4, "07:00", "Surface Temperature", 8, "08:00")
        svc.GenerateReport(Day, "R1", Now)
        ' Day to today, each once
        Dim rows As DataTable = Daily("R1")
        ' Today minus three through today gives four rows, the first updated in place.
        Assert.Equal(4, rows.Rows.Count)
        ' The 16 replaces the earlier maximum of 10, and rain adds up to 1 + 2 = 3. Sunshine of
        ' 120 is stored as 2.0, and the surface temperatures 4 and 8 give the min and max.
        Assert.Equal({16.0, 3.0, 2.0, 3.0, 4.0, 8.0},
                     {"AirTemperatureMax", "RainSum", "SunShine", "Evaporation", "SurfaceTempMin", "SurfaceTempMax"}.Select(Function(c) CDbl(rows.Rows(0)(c))))
        ' No wind readings: the direction keeps the missing-value mark
        Assert.Equal(99999.0, CDbl(rows.Rows(0)("WDMax")))
    End Sub

    <Fact>
    Public Sub WaterLevelGivesEvaporationAndTotalRadiationIsTakenAsIs()
        Dim svc As WinService = NewService()
        Query("INSERT INTO tbljoinSensorType_loggerModule VALUES ('W1', 'Water Level')")
        ' The previous day's 05:50 level of 152.4 minus this day's 148.1 gives the evaporation of
        ' 4.3.
        Reading("tblFRC", "W1", "Water Level", 152.4, Day.AddDays(-1).AddHours(5).AddMinutes(50))
        Seed("W1", "Water Level", 148.1, "05:50", "TotalRadiation", 2500, "12:00", "Wind Speed", 4, "12:00", "Wind Direction", 3, "12:00")
        svc.GenerateReport(Day, "W1", Now)
        Dim r As DataRow = Daily("W1").Rows(0)
        Assert.Equal(4.3, CDbl(r("Evaporation")), 3)
        ' With TotalRadiation present, Radiation stores its 2500 unchanged.
        Assert.Equal(2500.0, CDbl(r("Radiation")))
        ' A direction that rounds to 0 with a speed is stored as 360
        Assert.Equal(360.0, CDbl(r("WDMax")))
    End Sub
End Class

' Runs as a Windows service that turns stored sensor readings into one daily summary row per
' station and day, inserting or updating that row through the db object. OnStart creates two
' timers. The start timer retries opening the database every ten seconds, and once it opens, it
' enables the main timer. The main timer's handler picks the stations, works out which days still
' need building and calls GenerateReport, or GenerateReportFromSampling for a configured date
' range. Each generator fills a DailyParametr with the missing mark 99999, overwrites fields from
' aggregate, fixed-hour, wind and radiation queries, and writes one row per day. Logs go to
' per-day folders under the application directory, and a few flags and markers live under a
' registry key in the local machine hive.
Imports System.ServiceProcess
Imports System.IO

Imports Microsoft.Win32
Imports System.Timers
''' <summary>
''' The service object owns the database wrapper, the two timers and the log base path. Main creates
''' a single instance and hands it to ServiceBase.Run, so all state below is shared by the timer
''' handlers of that one instance.
''' </summary>
Public Class WinService
    Inherits ServiceBase

    ''' <summary>
    ''' Holds one day's values for one station before they are copied into the daily row. The
    ''' generators set every Single field to 99999 first, so a value that no query supplies is
    ''' stored as that mark.
    ''' </summary>
    Public Structure DailyParametr
        ''' <summary>
        ''' The day as a "yyyy/MM/dd HH:mm" string. It is parsed back with CDate wherever a Date is
        ''' needed, and its time part is 23:59 for a complete day or the clock time for a partial
        ''' one.
        ''' </summary>
        Dim dt As String
        Dim Temp_Max As Single
        Dim Temp_Min As Single
        Dim Temp_avg As Single
        Dim Humidity_Min As Single
        Dim Humidity_Max As Single
        Dim Rain_Sum As Single
        Dim SunShine As Single
        Dim Evaporation As Single
        Dim WindSpeed_Max As Single
        Dim WindDirection_Max As Single

        Dim Surface_Min As Single
        Dim Surface_Max As Single
        Dim QFF_Avg As Single
        Dim Humidity_AVG As Single
        ''' <summary>
        ''' The _03, _09 and _15 fields take single readings whose ValueTime is 3, 9 or 15 in the
        ''' fixed-hour query. The fields without a suffix take daily aggregates or totals.
        ''' </summary>
        Dim QFF_03 As Single
        Dim QFF_09 As Single
        Dim QFF_15 As Single
        Dim Temp_03 As Single
        Dim Temp_09 As Single
        Dim Temp_15 As Single
        Dim Humidity_03 As Single
        Dim Humidity_09 As Single

        Dim Humidity_15 As Single
        Dim AirPressure_03 As Single
        Dim AirPressure_09 As Single
        Dim AirPressure_15 As Single
        Dim AirPressure_AVG As Single
        Dim WetTemp03 As Single
        Dim WetTemp09 As Single
        Dim WetTemp15 As Single
        Dim DEWPOINT03 As Single
        Dim DEWPOINT09 As Single
        Dim DEWPOINT15 As Single

        Dim SoilTemp5 As Single
        Dim SoilTemp10 As Single
        Dim SoilTemp20 As Single
        Dim SoilTemp50 As Single
        Dim SoilTemp100 As Single
        Dim SoilTemp30 As Single
        Dim WetTempAvg As Single
        Dim DEWPOINTAvg As Single
        ''' <summary>
        ''' Receives getRadiation's result: an integrated sum divided by 10000, the first
        ''' TotalRadiation value, 0 when neither branch computes one, or 99999 on error.
        ''' </summary>
        Dim Radiation As Single
        Dim WaperPressure As Single
        ''' <summary>
        ''' Filled by GetWindPrevelling. A direction of 0 with a nonzero speed is changed to 360
        ''' before the row is stored.
        ''' </summary>
        Dim WDPrevailing As Single
        Dim WsPrevailing As Single
    End Structure
    ''' <summary>
    ''' The connection string is read from the registry when the service object is built in Main,
    ''' before OnStart runs. The connection itself is opened later by Connection_Open in the start
    ''' timer. WithEvents lets DBError below receive the wrapper's error event.
    ''' </summary>
    Public WithEvents db As New clsDataBase(GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString"))
    ''' <summary>
    ''' The base of every log path used by the writers below. Each writer expects a log subfolder
    ''' named after the current day to already exist.
    ''' </summary>
    Public AppAdd As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' The main work timer. It is created in OnStart but stays off until the database opens. Its
    ''' handler turns it off while running and back on at the end with a ten-minute interval.
    ''' </summary>
    Public WithEvents tmrTRTWMO As System.Timers.Timer
    ''' <summary>
    ''' The retry timer for opening the database, with a ten-second interval. Its handler turns it
    ''' off and turns it on again only when opening fails.
    ''' </summary>
    Public WithEvents tmrstartOperation As System.Timers.Timer
    Public lastDayGenrated As String = "2000/01/01"
    Public LastTimeGenerated As String = "2000/01/01"
    ''' <summary>
    ''' Registry key under which OnStart records the running version together with the install
    ''' folder.
    ''' </summary>
    Public Const regaddUpdate As String = "Software\Lordabex\AWS\Config\Versions"

    ''' <summary>
    ''' Sends database error text to both the DB log and the General log for the current day.
    ''' </summary>
    Sub DBError(ByVal Log As String) Handles db.DBError
        WriteDBLogs(Log)
        WriteLogs(Log, "General")
    End Sub
    ''' <summary>
    ''' Computes a daily radiation figure for one station over the 24 hours ending at 18:00 on dt's
    ''' day, that is, from 18:00 the day before. tblValue is filled by usp_tblsampling_Radiation and
    ''' stays filled for the caller. Any exception, including one from reading row 0 of an empty
    ''' table, makes the result 99999, the same missing mark the generators use.
    ''' </summary>
    Function getRadiation(ByRef tblValue As DataTable, ByVal Wmocode As String, ByVal dt As Date) As Double
        WriteLogs("getRadiation start", Wmocode)
        Dim dtend As Date
        Dim dtstart As Date
        ' Only dt's date is kept and the time is set to 18:00. Callers pass dt either at 23:59 or
        ' at the clock time, and both give the same window.
        dtend = CDate(Format(dt, "yyyy/MM/dd  18:00:00"))
        dtstart = dtend.AddHours(-24)
        Try
            WriteLogs("dtend " & " " & dtend.ToString, Wmocode)
            WriteLogs("dtStart " & " " & dtstart.ToString, Wmocode)
            db.usp_tblsampling_Radiation(tblValue, Wmocode, dtstart, dtend)
            Dim dtsampling() As DateTime
            Dim RadiationValue() As Single
            Dim i As Integer
            ' Reading row 0 here throws when the query returned no rows, which lands in the outer
            ' Catch and yields 99999.
            WriteLogs((tblValue.Rows.Count - 1).ToString, Wmocode)
            WriteLogs(tblValue.Rows(0).Item("sensorName").ToString, Wmocode)
            WriteLogs(tblValue.Rows(0).Item("Value").ToString, Wmocode)
            ' The first row's sensorName chooses the method. "Radiation" rows are integrated over
            ' time, and a "TotalRadiation" row is taken as the finished value. With any other
            ' name, no branch sets the result, so the function returns its default of 0.
            Select Case tblValue.Rows(0).Item("sensorName").ToString
                Case "Radiation"
                    ' Builds two parallel arrays with one entry per row, so index i holds the
                    ' value and the time of the same sample. Both grow by one element per row
                    ' through ReDim Preserve.
                    ReDim RadiationValue(0)
                    ReDim dtsampling(0)
                    For i = 0 To tblValue.Rows.Count - 1
                        ReDim Preserve RadiationValue(i)
                        RadiationValue(i) = tblValue.Rows(i).Item("Value")
                        ReDim Preserve dtsampling(i)
                        ' The sample time comes from SampleDateTime. It falls back to FRCDateTime
                        ' when that read or conversion throws, for example when the column is
                        ' absent or holds DBNull.
                        Try
                            dtsampling(i) = tblValue.Rows(i).Item("SampleDateTime")
                        Catch ex As Exception
                            dtsampling(i) = tblValue.Rows(i).Item("FRCDateTime")
                        End Try
                    Next i
                    ' totalradiation accumulates seconds multiplied by value. stepSeconds holds
                    ' the length of one interval between consecutive samples.
                    Dim totalradiation As Double = 0
                    Dim stepSeconds As Long = 0
                    ' With a single sample there is no interval to integrate, so this branch
                    ' leaves the function result at its default of 0.
                    If dtsampling.Length <= 1 Then
                    Else
                        ' Each sample is paired with the next one. The seconds between them,
                        ' multiplied by the later sample's value, are summed, and the sum is
                        ' divided by 10000. Example: samples at 0, 60 and 120 seconds with values
                        ' 10, 20 and 30 give 60*20 + 60*30 = 3000, so the result is 0.3.
                        Try
                            For i = 0 To dtsampling.Count - 1
                                stepSeconds = DateDiff(DateInterval.Second, dtsampling(i), dtsampling(i + 1))
                                totalradiation = totalradiation + stepSeconds * RadiationValue(i + 1)
                            Next i
                        Catch ex As Exception

                        End Try
                        getRadiation = totalradiation / 10000
                    End If


                    ' Logs both the raw sum and the scaled value, so the division by 10000 can be
                    ' checked in the station's log.
                    WriteLogs("getRadiation " & totalradiation, Wmocode)
                    WriteLogs("getRadiation 1 " & " " & totalradiation / 10000, Wmocode)
                Case "TotalRadiation"
                    ' The first row's Value is returned as it is, and any further rows are
                    ' ignored.
                    getRadiation = tblValue.Rows(0).Item("Value")
            End Select
        Catch ex As Exception
            WriteLogs("Radiation:" & ex.Message, Wmocode)
            getRadiation = 99999
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds daily rows for one station from a start day through the SampleEND setting, one loop
    ''' pass per day. The loop test compares "yyyy/MM/dd" strings, which sort in the same order as
    ''' the dates they stand for, so SampleEND has to be in that form for the test to match calendar
    ''' order. Only this outer Try surrounds the whole loop. An exception outside the inner Try
    ''' blocks therefore stops all remaining days, not just the current one.
    ''' </summary>
    Sub GenerateReportFromSampling(ByVal lastdateindatabase As Date, WMOCode As String)

        Try
            WriteLogs("GenerateReport Time" & lastdateindatabase, WMOCode)
            Do While Format(lastdateindatabase, "yyyy/MM/dd") <= My.Settings.SampleEND
                WriteLogs("Time OF Generate Report" & lastdateindatabase, WMOCode)

                ' Every numeric field starts at 99999. Any field that no query below overwrites
                ' reaches the daily row as "99999".
                Dim parameter As DailyParametr
                parameter.Temp_Max = 99999
                parameter.Temp_Min = 99999
                parameter.Temp_avg = 99999
                parameter.Humidity_Min = 99999
                parameter.Humidity_Max = 99999
                parameter.Rain_Sum = 99999
                parameter.SunShine = 99999
                parameter.Evaporation = 99999
                parameter.WindSpeed_Max = 99999
                parameter.WindDirection_Max = 99999
                parameter.Surface_Min = 99999
                parameter.Surface_Max = 99999
                parameter.QFF_Avg = 99999
                parameter.Humidity_AVG = 99999
                parameter.QFF_03 = 99999
                parameter.QFF_09 = 99999
                parameter.QFF_15 = 99999
                parameter.Temp_03 = 99999
                parameter.Temp_09 = 99999
                parameter.Temp_15 = 99999
                parameter.Humidity_03 = 99999
                parameter.Humidity_09 = 99999
                parameter.Humidity_15 = 99999
                parameter.AirPressure_03 = 99999
                parameter.AirPressure_09 = 99999
                parameter.AirPressure_15 = 99999

                parameter.WetTemp03 = 99999
                parameter.WetTemp09 = 99999
                parameter.WetTemp15 = 99999
                parameter.DEWPOINT03 = 99999
                parameter.DEWPOINT09 = 99999
                parameter.DEWPOINT15 = 99999

                parameter.SoilTemp5 = 99999
                parameter.SoilTemp10 = 99999
                parameter.SoilTemp20 = 99999
                parameter.SoilTemp50 = 99999
                parameter.SoilTemp100 = 99999
                parameter.AirPressure_AVG = 99999
                parameter.DEWPOINTAvg = 99999
                parameter.SoilTemp30 = 99999
                parameter.WetTempAvg = 99999
                parameter.Radiation = 99999
                parameter.WDPrevailing = 99999
                parameter.WsPrevailing = 99999
                parameter.WaperPressure = 99999
                ' ISComplete is decided further down by comparing the day with today. It is true
                ' only for days before today.
                Dim ISComplete As Boolean = False

                ' The day is combined with the clock time. For a complete day, this time is
                ' replaced by 23:59 below, so the clock time survives only on today's partial row.
                parameter.dt = Format(lastdateindatabase, "yyyy/MM/dd") & " " & Format(Date.Now, "HH:mm")


                Dim tblSensorValue As DataTable
                tblSensorValue = New DataTable
                ' GetDailyAggregateparameter fills one row per sensor with SensorAliasName and its
                ' Avg, Max and Min. The loop below picks the columns it needs by alias.
                db.GetDailyAggregateparameter(tblSensorValue, CDate(parameter.dt), WMOCode)

                ' Daily minimum and maximum temperature come from their own queries keyed by the
                ' "yyyy/MM/dd" day string, not from the aggregate table. The field is handed to
                ' each call, and if a call leaves it unchanged it stays 99999.
                db.GetMintemp(parameter.Temp_Min, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                db.GetMaxtemp(parameter.Temp_Max, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)

                WriteLogs("  parameter.Temp_Max " & parameter.Temp_Max, WMOCode)
                WriteLogs("  parameter.Temp_Min " & parameter.Temp_Min, WMOCode)
                Dim i As Integer

                ' Aliases are upper-cased and stripped of spaces before matching, so "Rel.
                ' Humidity" and "REL.HUMIDITY" reach the same case. A later row with the same
                ' alias overwrites an earlier one, so the last row wins.
                For i = 0 To tblSensorValue.Rows.Count - 1
                    WriteLogs("Trim(UCase(tblSensorValue.Rows(i).Item(""SensorAliasName"").ToString))" & UCase(tblSensorValue.Rows(i).Item("SensorAliasName").ToString).Replace(" ", ""), WMOCode)
                    Select Case UCase(tblSensorValue.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")


                        Case "AIRTEMPERATURE", "TEMPERATURE"

                            ' A DBNull or non-numeric Avg throws on this assignment. Only the
                            ' humidity case has its own Try, so in the other cases the exception
                            ' leaves the day loop through the outer Catch.
                            parameter.Temp_avg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.Temp_avg " & parameter.Temp_avg, WMOCode)

                        Case "HUMIDITY", "REL.HUMIDITY", "RELATIVEHUMIDITY"
                            ' This Try stops a bad humidity cell from ending the run. Fields
                            ' assigned before the failing one keep their new values and the rest
                            ' stay 99999. Example: Max 90 with a DBNull Min leaves Humidity_Max at
                            ' 90, while Humidity_Min and Humidity_AVG stay 99999.
                            Try
                                parameter.Humidity_Max = tblSensorValue.Rows(i).Item("Max")
                                parameter.Humidity_Min = tblSensorValue.Rows(i).Item("Min")
                                parameter.Humidity_AVG = tblSensorValue.Rows(i).Item("Avg")

                                WriteLogs("  parameter.Humidity_Max " & parameter.Humidity_Max, WMOCode)
                                WriteLogs("  parameter.Humidity_Min " & parameter.Humidity_Min, WMOCode)
                            Catch ex As Exception
                                WriteLogs("1" & ex.Message, WMOCode)
                            End Try

                        Case "SURFACETEMPERATURE"

                            ' Surface temperature uses only the Max and Min columns, and its Avg
                            ' is not stored.
                            parameter.Surface_Max = tblSensorValue.Rows(i).Item("Max")
                            parameter.Surface_Min = tblSensorValue.Rows(i).Item("Min")
                            WriteLogs("  parameter.Surface_Max " & parameter.Surface_Max, WMOCode)
                            WriteLogs("  parameter.Surface_Min " & parameter.Surface_Min, WMOCode)

                        Case "QFF"
                            parameter.QFF_Avg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.QFF_Avg " & parameter.QFF_Avg, WMOCode)


                        ' Each soil depth accepts four spellings of its alias once spaces are
                        ' removed: with or without an underscore, and with or without a CM suffix.
                        Case "SOILTEMPERATURE5", "SOILTEMPERATURE_5", "SOILTEMPERATURE_5CM", "SOILTEMPERATURE5CM"
                            parameter.SoilTemp5 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp5 " & parameter.SoilTemp5, WMOCode)
                        Case "SOILTEMPERATURE10", "SOILTEMPERATURE_10", "SOILTEMPERATURE_10CM", "SOILTEMPERATURE10CM"
                            parameter.SoilTemp10 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp10 " & parameter.SoilTemp10, WMOCode)
                        Case "SOILTEMPERATURE20", "SOILTEMPERATURE_20", "SOILTEMPERATURE_20CM", "SOILTEMPERATURE20CM"
                            parameter.SoilTemp20 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp20 " & parameter.SoilTemp20, WMOCode)
                        Case "SOILTEMPERATURE50", "SOILTEMPERATURE_50", "SOILTEMPERATURE_50CM", "SOILTEMPERATURE50CM"
                            parameter.SoilTemp50 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp50 " & parameter.SoilTemp50, WMOCode)
                        Case "SOILTEMPERATURE100", "SOILTEMPERATURE_100", "SOILTEMPERATURE_100CM", "SOILTEMPERATURE100CM"
                            parameter.SoilTemp100 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp100 " & parameter.SoilTemp100, WMOCode)
                        Case "SOILTEMPERATURE30", "SOILTEMPERATURE_30", "SOILTEMPERATURE_30CM", "SOILTEMPERATURE30CM"
                            parameter.SoilTemp30 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp30 " & parameter.SoilTemp30, WMOCode)
                        Case "AIRPRESSURE"
                            parameter.AirPressure_AVG = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.AirPressure_AVG " & parameter.AirPressure_AVG, WMOCode)
                        Case "WETTEMPERATURE"
                            parameter.WetTempAvg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.WETTEMPERATURE " & parameter.WetTempAvg, WMOCode)

                        Case "DEWPOINT"
                            parameter.DEWPOINTAvg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.DEWPOINT " & parameter.DEWPOINTAvg, WMOCode)

                        ' The VAPORPRESSURE average goes into the field named WaperPressure and
                        ' later into the WaperPressure column.
                        Case "VAPORPRESSURE"
                            parameter.WaperPressure = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.WaperPressure " & parameter.WaperPressure, WMOCode)
                    End Select
                Next


                ' Evaporation is looked up by the day string. Rain, sunshine and the wind queries
                ' below receive the full Date parsed from dt instead.
                db.GetEvaporation(parameter.Evaporation, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                WriteLogs("parameter.Evaporation " & parameter.Evaporation.ToString, WMOCode)

                db.GetRainSum(parameter.Rain_Sum, CDate(parameter.dt), WMOCode)
                WriteLogs("  parameter.Rain_Sum " & parameter.Rain_Sum, WMOCode)
                ' Today's day is partial, and the value set here is written to LastUpdateTime.
                ' After the row is written, the loop moves to dt plus one day, which is tomorrow
                ' at the clock time. The loop therefore only continues if SampleEND lies after
                ' today.
                If Format(CDate(parameter.dt), "yyyy/MM/dd") = Format(Date.Now, "yyyy/MM/dd") Then
                    ISComplete = False
                    lastdateindatabase = Date.Now
                Else
                    ' For an earlier day, lastdateindatabase becomes today at 23:59, and that
                    ' value goes into LastUpdateTime. Example: for day D the row carries D 23:59,
                    ' and the next pass works on D+1 at 23:59.
                    ISComplete = True


                    ' Rain and evaporation were queried before this change and saw the clock time.
                    ' Sunshine, radiation, wind and the fixed-hour values below see 23:59.
                    parameter.dt = Format(CDate(parameter.dt), "yyyy/MM/dd") & " 23:59"
                    lastdateindatabase = CDate(Format(Date.Now, "yyyy/MM/dd") & " " & Format(CDate(parameter.dt), "HH:mm"))
                End If
                WriteLogs("ISComplete" & ISComplete, WMOCode)
                db.GetSunShine(parameter.SunShine, CDate(parameter.dt), WMOCode)
                WriteLogs("  parameter.SunShine " & parameter.SunShine, WMOCode)

                Dim tblFRc As DataTable
                tblFRc = New DataTable
                ' tblFRc is only a buffer for getRadiation to fill and is not read here. The
                ' stored value can be 99999, 0 or the computed figure.
                parameter.Radiation = getRadiation(tblFRc, WMOCode, CDate(parameter.dt))
                WriteLogs("  parameter.Radiation " & parameter.Radiation, WMOCode)
                ' Each wind query has its own Try, so a failure leaves those two fields at 99999
                ' and the rest of the day is still built.
                Try
                    WriteLogs("Start Calculate WsPrevailing and WDPrevailing ", WMOCode)

                    db.GetWindPrevelling(parameter.WsPrevailing, parameter.WDPrevailing, CDate(parameter.dt), WMOCode)
                    WriteLogs("  parameter.WsPrevailing " & parameter.WsPrevailing, WMOCode)
                    WriteLogs("  parameter.WDPrevailing " & parameter.WDPrevailing, WMOCode)

                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try
                Try

                    ' Fills the maximum wind speed together with its direction. The direction is
                    ' the one that gets the 0-to-360 rule below.
                    db.GetWindspeedMaxAndDirection(parameter.WindSpeed_Max, parameter.WindDirection_Max, CDate(parameter.dt), WMOCode)
                    WriteLogs("  parameter.WindSpeed_Max " & parameter.WindSpeed_Max, WMOCode)
                    WriteLogs("  parameter.WindDirection_Max " & parameter.WindDirection_Max, WMOCode)
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try
                Try
                    Dim tblValus As DataTable
                    tblValus = New DataTable
                    ' keptHour and keptMinute start at 0 and are replaced from the first row
                    ' before the loop reads them.
                    Dim keptMinute As Integer
                    Dim keptHour As Integer
                    keptHour = 0
                    keptMinute = 0

                    ' Returns rows with ValueTime as the hour, MinuteTime, SensorAliasName and
                    ' Value. Only rows whose hour is 3, 9 or 15 are copied into the struct.
                    db.GetSensorValueByDateatSpesialHours(CDate(parameter.dt), tblValus, WMOCode)
                    ' The block runs only when two or more rows come back, so a single returned
                    ' row is not used.
                    If tblValus.Rows.Count - 1 > 0 Then

                        ' keptHour and keptMinute hold the hour and minute of the first row seen for
                        ' the current hour. Later rows of that hour with another minute are skipped,
                        ' so only one minute per hour is used.
                        keptHour = tblValus.Rows(0).Item("ValueTime")
                        keptMinute = tblValus.Rows(0).Item("MinuteTime")
                        ' Inside the For loop, i is also advanced by the Do While, so skipped rows
                        ' are never visited again. Example: rows (3:00 QFF), (3:00 HUMIDITY),
                        ' (3:10 QFF) use the first two and skip the third, because the minute
                        ' filter applies to the whole hour, not to each sensor.
                        For i = 0 To tblValus.Rows.Count - 1
                            Do While keptHour = CInt(tblValus.Rows(i).Item("ValueTime")) And keptMinute <> CInt(tblValus.Rows(i).Item("MinuteTime"))
                                System.Windows.Forms.Application.DoEvents()
                                i = i + 1
                            Loop
                            ' A row from a new hour resets the kept hour and minute to that row,
                            ' so its minute becomes the one used for the new hour.
                            If keptHour <> CInt(tblValus.Rows(i).Item("ValueTime")) Then
                                keptHour = tblValus.Rows(i).Item("ValueTime")
                                keptMinute = tblValus.Rows(i).Item("MinuteTime")
                            End If
                            WriteLogs(" tblValus.Rows(i).Item(""Time"").ToString " & tblValus.Rows(i).Item("ValueTime").ToString, WMOCode)
                            WriteLogs(" tblValus.Rows(i).Item(""SensorAliasName"").ToString " & tblValus.Rows(i).Item("SensorAliasName").ToString, WMOCode)
                            WriteLogs(" tblValus.Rows(i).Item(""Value"").ToString " & tblValus.Rows(i).Item("Value").ToString, WMOCode)

                            ' Hours 3, 9 and 15 map to the _03, _09 and _15 fields, and rows from
                            ' other hours are logged but not stored. The aliases here are a
                            ' narrower set than in the aggregate loop: temperature matches only
                            ' AIRTEMPERATURE, and humidity does not accept RELATIVEHUMIDITY.
                            If CInt(tblValus.Rows(i).Item("ValueTime")) = 3 Then
                                WriteLogs("Time=3", WMOCode)

                                Select Case UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")
                                    Case "QFF"
                                        parameter.QFF_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_03" & parameter.QFF_03, WMOCode)
                                    Case "HUMIDITY", "REL.HUMIDITY"
                                        parameter.Humidity_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_03" & parameter.Humidity_03, WMOCode)
                                    Case "AIRPRESSURE"
                                        parameter.AirPressure_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_03" & parameter.AirPressure_03, WMOCode)
                                    Case "AIRTEMPERATURE"
                                        parameter.Temp_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_03" & parameter.Temp_03, WMOCode)

                                    Case "WETTEMPERATURE"
                                        parameter.WetTemp03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp03" & parameter.WetTemp03, WMOCode)
                                    Case "DEWPOINT"
                                        parameter.DEWPOINT03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT03" & parameter.DEWPOINT03, WMOCode)
                                End Select

                            ElseIf CInt(tblValus.Rows(i).Item("ValueTime")) = 9 Then
                                WriteLogs("Time=9", WMOCode)

                                Select Case UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")
                                    Case "QFF"
                                        parameter.QFF_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_09" & parameter.QFF_09, WMOCode)
                                    Case "HUMIDITY", "REL.HUMIDITY"
                                        parameter.Humidity_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_09" & parameter.Humidity_09, WMOCode)
                                    Case "AIRPRESSURE"
                                        parameter.AirPressure_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_03" & parameter.AirPressure_09, WMOCode)
                                    Case "AIRTEMPERATURE"
                                        parameter.Temp_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_03" & parameter.Temp_09, WMOCode)
                                    Case "WETTEMPERATURE"
                                        parameter.WetTemp09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp09" & parameter.WetTemp09, WMOCode)
                                    Case "DEWPOINT"
                                        parameter.DEWPOINT09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT09" & parameter.DEWPOINT09, WMOCode)
                                End Select
                            ElseIf CInt(tblValus.Rows(i).Item("ValueTime")) = 15 Then
                                WriteLogs("Time=15", WMOCode)

                                Select Case UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")
                                    Case "QFF"
                                        parameter.QFF_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_15" & parameter.QFF_15, WMOCode)
                                    Case "HUMIDITY", "REL.HUMIDITY"
                                        parameter.Humidity_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_15" & parameter.Humidity_15, WMOCode)
                                    Case "AIRPRESSURE"
                                        parameter.AirPressure_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_15" & parameter.AirPressure_15, WMOCode)
                                    Case "AIRTEMPERATURE"
                                        parameter.Temp_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_15" & parameter.Temp_15, WMOCode)

                                    Case "WETTEMPERATURE"
                                        parameter.WetTemp15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp15" & parameter.WetTemp15, WMOCode)
                                    Case "DEWPOINT"
                                        parameter.DEWPOINT15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT15" & parameter.DEWPOINT15, WMOCode)
                                End Select
                            End If
                        Next
                    End If
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try
                Try


                    ' A direction of 0 with a nonzero speed is stored as 360, so 0 appears only
                    ' with zero speed. The missing mark 99999 is not 0 and passes through
                    ' unchanged. The prevailing pair and the maximum pair follow the same rule.
                    If parameter.WDPrevailing = 0 And parameter.WsPrevailing <> 0 Then
                        parameter.WDPrevailing = 360

                    End If
                    If parameter.WindDirection_Max = 0 And parameter.WindSpeed_Max <> 0 Then
                        parameter.WindDirection_Max = 360

                    End If

                    Dim tblDaily As DataTable
                    tblDaily = New DataTable
                    ' Columns added by name only are String columns, so every value below is
                    ' stored as text. For example, 99999 becomes "99999" and ISComplete becomes
                    ' "True" or "False".
                    tblDaily.Columns.Add("DateTimeMilady")
                    tblDaily.Columns.Add("AirTemperatureMax")
                    tblDaily.Columns.Add("AirTemperatureMin")
                    tblDaily.Columns.Add("AirTemperatureAvg")
                    tblDaily.Columns.Add("HumidityMin")
                    tblDaily.Columns.Add("HumidityMax")
                    tblDaily.Columns.Add("RainSum")
                    tblDaily.Columns.Add("SunShine")
                    tblDaily.Columns.Add("Evaporation")
                    tblDaily.Columns.Add("WSMax")
                    tblDaily.Columns.Add("WDMax")
                    tblDaily.Columns.Add("SurfaceTempMin")
                    tblDaily.Columns.Add("SurfaceTempMax")
                    tblDaily.Columns.Add("QFFAvg")
                    tblDaily.Columns.Add("HumidityAvg")
                    tblDaily.Columns.Add("Humidity03")
                    tblDaily.Columns.Add("Humidity09")
                    tblDaily.Columns.Add("Humidity15")
                    tblDaily.Columns.Add("Temperature03")
                    tblDaily.Columns.Add("Temperature09")
                    tblDaily.Columns.Add("Temperature15")
                    tblDaily.Columns.Add("AirPressure03")
                    tblDaily.Columns.Add("AirPressure09")
                    tblDaily.Columns.Add("AirPressure15")
                    tblDaily.Columns.Add("QFF03")
                    tblDaily.Columns.Add("QFF09")
                    tblDaily.Columns.Add("QFF15")
                    tblDaily.Columns.Add("IScomplete")
                    tblDaily.Columns.Add("WMOCode")

                    tblDaily.Columns.Add("WetTemp03")
                    tblDaily.Columns.Add("WetTemp09")
                    tblDaily.Columns.Add("WetTemp15")
                    tblDaily.Columns.Add("DEWPOINT03")
                    tblDaily.Columns.Add("DEWPOINT09")
                    tblDaily.Columns.Add("DEWPOINT15")

                    tblDaily.Columns.Add("SoilTemp5")
                    tblDaily.Columns.Add("SoilTemp10")
                    tblDaily.Columns.Add("SoilTemp20")
                    tblDaily.Columns.Add("SoilTemp50")
                    tblDaily.Columns.Add("SoilTemp100")
                    tblDaily.Columns.Add("AirPressureAvg")
                    tblDaily.Columns.Add("SoilTemp30")
                    tblDaily.Columns.Add("WetTempAvg")
                    tblDaily.Columns.Add("DEWPOINTAvg")
                    tblDaily.Columns.Add("Radiation")
                    tblDaily.Columns.Add("WaperPressure")
                    tblDaily.Columns.Add("WDPrevailing")
                    tblDaily.Columns.Add("WSPrevailing")
                    tblDaily.Columns.Add("LastUpdateTime")

                    ' The table holds exactly one row per day, so index 0 is the only row written.
                    tblDaily.Rows.Add()
                    tblDaily.Rows(0).Item("DateTimeMilady") = parameter.dt
                    tblDaily.Rows(0).Item("AirTemperatureMax") = parameter.Temp_Max
                    tblDaily.Rows(0).Item("AirTemperatureMin") = parameter.Temp_Min
                    tblDaily.Rows(0).Item("AirTemperatureAvg") = parameter.Temp_avg
                    tblDaily.Rows(0).Item("HumidityMin") = parameter.Humidity_Min
                    tblDaily.Rows(0).Item("HumidityMax") = parameter.Humidity_Max
                    tblDaily.Rows(0).Item("RainSum") = parameter.Rain_Sum
                    tblDaily.Rows(0).Item("SunShine") = parameter.SunShine

                    tblDaily.Rows(0).Item("Evaporation") = parameter.Evaporation

                    tblDaily.Rows(0).Item("WSMax") = parameter.WindSpeed_Max
                    tblDaily.Rows(0).Item("WDMax") = parameter.WindDirection_Max
                    tblDaily.Rows(0).Item("SurfaceTempMin") = parameter.Surface_Min
                    tblDaily.Rows(0).Item("SurfaceTempMax") = parameter.Surface_Max
                    tblDaily.Rows(0).Item("QFFAvg") = parameter.QFF_Avg
                    tblDaily.Rows(0).Item("HumidityAvg") = parameter.Humidity_AVG
                    tblDaily.Rows(0).Item("Humidity03") = parameter.Humidity_03
                    tblDaily.Rows(0).Item("Humidity09") = parameter.Humidity_09
                    tblDaily.Rows(0).Item("Humidity15") = parameter.Humidity_15
                    tblDaily.Rows(0).Item("Temperature03") = parameter.Temp_03
                    tblDaily.Rows(0).Item("Temperature09") = parameter.Temp_09
                    tblDaily.Rows(0).Item("Temperature15") = parameter.Temp_15
                    tblDaily.Rows(0).Item("AirPressure03") = parameter.AirPressure_03
                    tblDaily.Rows(0).Item("AirPressure09") = parameter.AirPressure_09
                    tblDaily.Rows(0).Item("AirPressure15") = parameter.AirPressure_15
                    tblDaily.Rows(0).Item("QFF03") = parameter.QFF_03
                    tblDaily.Rows(0).Item("QFF09") = parameter.QFF_09
                    tblDaily.Rows(0).Item("QFF15") = parameter.QFF_15
                    tblDaily.Rows(0).Item("IScomplete") = ISComplete
                    tblDaily.Rows(0).Item("WMOCode") = WMOCode

                    tblDaily.Rows(0).Item("WetTemp03") = parameter.WetTemp03
                    tblDaily.Rows(0).Item("WetTemp09") = parameter.WetTemp09
                    tblDaily.Rows(0).Item("WetTemp15") = parameter.WetTemp15
                    tblDaily.Rows(0).Item("DEWPOINT03") = parameter.DEWPOINT03
                    tblDaily.Rows(0).Item("DEWPOINT09") = parameter.DEWPOINT09
                    tblDaily.Rows(0).Item("DEWPOINT15") = parameter.DEWPOINT15

                    tblDaily.Rows(0).Item("SoilTemp5") = parameter.SoilTemp5
                    tblDaily.Rows(0).Item("SoilTemp10") = parameter.SoilTemp10
                    tblDaily.Rows(0).Item("SoilTemp20") = parameter.SoilTemp20
                    tblDaily.Rows(0).Item("SoilTemp50") = parameter.SoilTemp50
                    tblDaily.Rows(0).Item("SoilTemp100") = parameter.SoilTemp100
                    tblDaily.Rows(0).Item("AirPressureAvg") = parameter.AirPressure_AVG
                    tblDaily.Rows(0).Item("SoilTemp30") = parameter.SoilTemp30
                    tblDaily.Rows(0).Item("WetTempAvg") = parameter.WetTempAvg
                    tblDaily.Rows(0).Item("DEWPOINTAvg") = parameter.DEWPOINTAvg
                    tblDaily.Rows(0).Item("Radiation") = parameter.Radiation
                    tblDaily.Rows(0).Item("WaperPressure") = parameter.WaperPressure

                    tblDaily.Rows(0).Item("WDPrevailing") = parameter.WDPrevailing

                    tblDaily.Rows(0).Item("WSPrevailing") = parameter.WsPrevailing
                    ' LastUpdateTime gets lastdateindatabase as set earlier in this pass: the
                    ' clock time for today's row, or today at 23:59 for an earlier day.
                    tblDaily.Rows(0).Item("LastUpdateTime") = lastdateindatabase
                    WriteLogs("Inser or update Start", WMOCode)
                    WriteLogs(Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                    ' Insert or update is chosen by whether a row already exists for this day and
                    ' station, so building the same day twice updates the row instead of adding a
                    ' second one.
                    If db.IsDateExist(Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode) = False Then
                        WriteLogs("Inser  Start", WMOCode)
                        db.InsertINtotblDaily(tblDaily)
                    Else
                        WriteLogs(" Update Start", WMOCode)
                        db.Update_tblDaily(tblDaily)
                        WriteLogs(" Update End", WMOCode)
                    End If
                    WriteLogs("Inser End", WMOCode)
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                Finally

                End Try
                ' The next day is derived from dt, not from lastdateindatabase's earlier value, so
                ' the loop advances exactly one day from the day just built and keeps dt's time
                ' part.
                lastdateindatabase = CDate(parameter.dt)
                lastdateindatabase = lastdateindatabase.AddDays(1)
                WriteLogs("lastdateindatabase" & lastdateindatabase.ToString, WMOCode)

            Loop
        Catch ex As Exception
            WriteLogs("GenerateReport" & ex.Message, WMOCode)
        End Try

    End Sub
    ''' <summary>
    ''' Builds daily rows for one station from DateOfGeneratReport's day through EndTime's day,
    ''' filling fields the same way as GenerateReportFromSampling. It differs in three ways:
    ''' completeness is judged against EndTime instead of today; the maximum wind direction and
    ''' prevailing speed are rounded before storing; and an existing row also gets separate
    ''' evaporation, surface, rain and sunshine updates when those values are present. The tick
    ''' handler passes the last FRC time as EndTime.
    ''' </summary>
    Sub GenerateReport(ByVal DateOfGeneratReport As Date, WMOCode As String, EndTime As Date)

        Try

            WriteLogs("GenerateReport Time" & DateOfGeneratReport, WMOCode)
            ' Both sides are formatted as "yyyy/MM/dd" strings, so this comparison follows
            ' calendar order whatever time of day either Date carries.
            Do While Format(DateOfGeneratReport, "yyyy/MM/dd") <= Format(EndTime, "yyyy/MM/dd")
                WriteLogs("Time OF Generate Report" & DateOfGeneratReport, WMOCode)

                Dim parameter As DailyParametr
                parameter.Temp_Max = 99999
                parameter.Temp_Min = 99999
                parameter.Temp_avg = 99999
                parameter.Humidity_Min = 99999
                parameter.Humidity_Max = 99999
                parameter.Rain_Sum = 99999
                parameter.SunShine = 99999
                parameter.Evaporation = 99999
                parameter.WindSpeed_Max = 99999
                parameter.WindDirection_Max = 99999
                parameter.Surface_Min = 99999
                parameter.Surface_Max = 99999
                parameter.QFF_Avg = 99999
                parameter.Humidity_AVG = 99999
                parameter.QFF_03 = 99999
                parameter.QFF_09 = 99999
                parameter.QFF_15 = 99999
                parameter.Temp_03 = 99999
                parameter.Temp_09 = 99999
                parameter.Temp_15 = 99999
                parameter.Humidity_03 = 99999
                parameter.Humidity_09 = 99999
                parameter.Humidity_15 = 99999
                parameter.AirPressure_03 = 99999
                parameter.AirPressure_09 = 99999
                parameter.AirPressure_15 = 99999

                parameter.WetTemp03 = 99999
                parameter.WetTemp09 = 99999
                parameter.WetTemp15 = 99999
                parameter.DEWPOINT03 = 99999
                parameter.DEWPOINT09 = 99999
                parameter.DEWPOINT15 = 99999

                parameter.SoilTemp5 = 99999
                parameter.SoilTemp10 = 99999
                parameter.SoilTemp20 = 99999
                parameter.SoilTemp50 = 99999
                parameter.SoilTemp100 = 99999
                parameter.AirPressure_AVG = 99999
                parameter.DEWPOINTAvg = 99999
                parameter.SoilTemp30 = 99999
                parameter.WetTempAvg = 99999
                parameter.Radiation = 99999
                parameter.WDPrevailing = 99999
                parameter.WsPrevailing = 99999
                parameter.WaperPressure = 99999
                Dim ISComplete As Boolean = False

                ' dt carries the clock time until the day is judged complete below, where it
                ' becomes 23:59.
                parameter.dt = Format(DateOfGeneratReport, "yyyy/MM/dd") & " " & Format(Date.Now, "HH:mm")


                Dim tblSensorValue As DataTable
                tblSensorValue = New DataTable
                ' The aggregate table and the temperature min/max calls work the same way as in
                ' the sampling generator.
                db.GetDailyAggregateparameter(tblSensorValue, CDate(parameter.dt), WMOCode)

                db.GetMintemp(parameter.Temp_Min, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                db.GetMaxtemp(parameter.Temp_Max, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)

                WriteLogs("  parameter.Temp_Max " & parameter.Temp_Max, WMOCode)
                WriteLogs("  parameter.Temp_Min " & parameter.Temp_Min, WMOCode)
                Dim i As Integer

                ' Uses the same alias normalization and last-row-wins rule as the sampling
                ' generator, but without logging each alias.
                For i = 0 To tblSensorValue.Rows.Count - 1


                    Select Case UCase(tblSensorValue.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")


                        Case "AIRTEMPERATURE", "TEMPERATURE"

                            parameter.Temp_avg = tblSensorValue.Rows(i).Item("Avg")

                            WriteLogs("  parameter.Temp_avg " & parameter.Temp_avg, WMOCode)

                        Case "HUMIDITY", "REL.HUMIDITY", "RELATIVEHUMIDITY"
                            Try
                                parameter.Humidity_Max = tblSensorValue.Rows(i).Item("Max")
                                parameter.Humidity_Min = tblSensorValue.Rows(i).Item("Min")
                                parameter.Humidity_AVG = tblSensorValue.Rows(i).Item("Avg")


                                WriteLogs("  parameter.Humidity_Max " & parameter.Humidity_Max, WMOCode)
                                WriteLogs("  parameter.Humidity_Min " & parameter.Humidity_Min, WMOCode)
                            Catch ex As Exception
                                WriteLogs("parameter.Humidity" & ex.Message, WMOCode)
                            End Try

                        Case "SURFACETEMPERATURE"

                            parameter.Surface_Max = tblSensorValue.Rows(i).Item("Max")
                            parameter.Surface_Min = tblSensorValue.Rows(i).Item("Min")
                            WriteLogs("  parameter.Surface_Max " & parameter.Surface_Max, WMOCode)
                            WriteLogs("  parameter.Surface_Min " & parameter.Surface_Min, WMOCode)


                        Case "QFF"
                            parameter.QFF_Avg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.QFF_Avg " & parameter.QFF_Avg, WMOCode)


                        Case "SOILTEMPERATURE5", "SOILTEMPERATURE_5", "SOILTEMPERATURE_5CM", "SOILTEMPERATURE5CM"
                            parameter.SoilTemp5 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp5 " & parameter.SoilTemp5, WMOCode)
                        Case "SOILTEMPERATURE10", "SOILTEMPERATURE_10", "SOILTEMPERATURE_10CM", "SOILTEMPERATURE10CM"
                            parameter.SoilTemp10 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp10 " & parameter.SoilTemp10, WMOCode)
                        Case "SOILTEMPERATURE20", "SOILTEMPERATURE_20", "SOILTEMPERATURE_20CM", "SOILTEMPERATURE20CM"
                            parameter.SoilTemp20 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp20 " & parameter.SoilTemp20, WMOCode)
                        Case "SOILTEMPERATURE50", "SOILTEMPERATURE_50", "SOILTEMPERATURE_50CM", "SOILTEMPERATURE50CM"
                            parameter.SoilTemp50 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp50 " & parameter.SoilTemp50, WMOCode)
                        Case "SOILTEMPERATURE100", "SOILTEMPERATURE_100", "SOILTEMPERATURE_100CM", "SOILTEMPERATURE100CM"
                            parameter.SoilTemp100 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp100 " & parameter.SoilTemp100, WMOCode)
                        Case "SOILTEMPERATURE30", "SOILTEMPERATURE_30", "SOILTEMPERATURE_30CM", "SOILTEMPERATURE30CM"
                            parameter.SoilTemp30 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp30 " & parameter.SoilTemp30, WMOCode)
                        Case "AIRPRESSURE"
                            parameter.AirPressure_AVG = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.AirPressure_AVG " & parameter.AirPressure_AVG, WMOCode)
                        Case "WETTEMPERATURE"
                            parameter.WetTempAvg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.WETTEMPERATURE " & parameter.WetTempAvg, WMOCode)

                        Case "DEWPOINT"
                            parameter.DEWPOINTAvg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.DEWPOINT " & parameter.DEWPOINTAvg, WMOCode)

                        Case "VAPORPRESSURE"
                            parameter.WaperPressure = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.WaperPressure " & parameter.WaperPressure, WMOCode)
                    End Select
                Next


                ' Evaporation uses the day string, while the calls below it take the full Date.
                db.GetEvaporation(parameter.Evaporation, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)

                WriteLogs("parameter.Evaporation " & parameter.Evaporation.ToString, WMOCode)

                db.GetRainSum(parameter.Rain_Sum, CDate(parameter.dt), WMOCode)
                WriteLogs("  parameter.Rain_Sum " & parameter.Rain_Sum, WMOCode)
                ' A day is complete only when it is at least two days before EndTime's day.
                ' Example with EndTime on day E: E-3 and E-2 are complete and stored at 23:59,
                ' while E-1 and E are stored as partial with the clock time. For partial rows
                ' DateOfGeneratReport is set to EndTime, and that becomes LastUpdateTime.
                If Format(CDate(parameter.dt), "yyyy/MM/dd") > Format(EndTime.AddDays(-2), "yyyy/MM/dd") Then
                    ISComplete = False
                    DateOfGeneratReport = EndTime
                Else
                    ISComplete = True
                    ' For complete days, LastUpdateTime becomes today at 23:59. Rain and
                    ' evaporation above were queried before the switch to 23:59.
                    parameter.dt = Format(CDate(parameter.dt), "yyyy/MM/dd") & " 23:59"
                    DateOfGeneratReport = CDate(Format(Date.Now, "yyyy/MM/dd") & " " & Format(CDate(parameter.dt), "HH:mm"))
                End If
                WriteLogs("ISComplete" & ISComplete, WMOCode)
                db.GetSunShine(parameter.SunShine, CDate(parameter.dt), WMOCode)
                WriteLogs("  parameter.SunShine " & parameter.SunShine, WMOCode)

                Dim tblFRc As DataTable
                tblFRc = New DataTable
                ' Radiation follows the same rules as in the sampling generator.
                parameter.Radiation = getRadiation(tblFRc, WMOCode, CDate(parameter.dt))
                WriteLogs("  parameter.Radiation " & parameter.Radiation, WMOCode)
                Try
                    ' A failure here leaves both prevailing fields at 99999 and the rest of the
                    ' day is still built.
                    db.GetWindPrevelling(parameter.WsPrevailing, parameter.WDPrevailing, CDate(parameter.dt), WMOCode)
                    WriteLogs("  parameter.WsPrevailing " & parameter.WsPrevailing, WMOCode)
                    WriteLogs("  parameter.WDPrevailing " & parameter.WDPrevailing, WMOCode)

                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try
                Try

                    db.GetWindspeedMaxAndDirection(parameter.WindSpeed_Max, parameter.WindDirection_Max, CDate(parameter.dt), WMOCode)
                    WriteLogs("  parameter.WindSpeed_Max " & parameter.WindSpeed_Max, WMOCode)
                    WriteLogs("  parameter.WindDirection_Max " & parameter.WindDirection_Max, WMOCode)
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try
                Try
                    ' This fixed-hour block matches the sampling generator's: two or more rows are
                    ' required, the first minute seen in each hour is the one used, and only hours
                    ' 3, 9 and 15 are stored.
                    Dim tblValus As DataTable
                    tblValus = New DataTable
                    Dim keptMinute As Integer
                    Dim keptHour As Integer
                    keptHour = 0
                    keptMinute = 0

                    db.GetSensorValueByDateatSpesialHours(CDate(parameter.dt), tblValus, WMOCode)
                    If tblValus.Rows.Count - 1 > 0 Then

                        ' keptHour and keptMinute hold the hour and minute of the first row seen for
                        ' the current hour. Later rows of that hour with another minute are skipped,
                        ' so only one minute per hour is used.
                        keptHour = tblValus.Rows(0).Item("ValueTime")
                        keptMinute = tblValus.Rows(0).Item("MinuteTime")
                        For i = 0 To tblValus.Rows.Count - 1
                            Do While keptHour = CInt(tblValus.Rows(i).Item("ValueTime")) And keptMinute <> CInt(tblValus.Rows(i).Item("MinuteTime"))
                                System.Windows.Forms.Application.DoEvents()
                                i = i + 1
                            Loop
                            If keptHour <> CInt(tblValus.Rows(i).Item("ValueTime")) Then
                                keptHour = tblValus.Rows(i).Item("ValueTime")
                                keptMinute = tblValus.Rows(i).Item("MinuteTime")
                            End If
                            WriteLogs(" tblValus.Rows(i).Item(""Time"").ToString " & tblValus.Rows(i).Item("ValueTime").ToString, WMOCode)
                            WriteLogs(" tblValus.Rows(i).Item(""SensorAliasName"").ToString " & tblValus.Rows(i).Item("SensorAliasName").ToString, WMOCode)
                            WriteLogs(" tblValus.Rows(i).Item(""Value"").ToString " & tblValus.Rows(i).Item("Value").ToString, WMOCode)

                            If CInt(tblValus.Rows(i).Item("ValueTime")) = 3 Then
                                WriteLogs("Time=3", WMOCode)

                                Select Case UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")
                                    Case "QFF"
                                        parameter.QFF_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_03" & parameter.QFF_03, WMOCode)
                                    Case "HUMIDITY", "REL.HUMIDITY"
                                        parameter.Humidity_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_03" & parameter.Humidity_03, WMOCode)
                                    Case "AIRPRESSURE"
                                        parameter.AirPressure_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_03" & parameter.AirPressure_03, WMOCode)
                                    Case "AIRTEMPERATURE"
                                        parameter.Temp_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_03" & parameter.Temp_03, WMOCode)

                                    Case "WETTEMPERATURE"
                                        parameter.WetTemp03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp03" & parameter.WetTemp03, WMOCode)
                                    Case "DEWPOINT"
                                        parameter.DEWPOINT03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT03" & parameter.DEWPOINT03, WMOCode)
                                End Select

                            ElseIf CInt(tblValus.Rows(i).Item("ValueTime")) = 9 Then
                                WriteLogs("Time=9", WMOCode)

                                Select Case UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")
                                    Case "QFF"
                                        parameter.QFF_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_09" & parameter.QFF_09, WMOCode)
                                    Case "HUMIDITY", "REL.HUMIDITY"
                                        parameter.Humidity_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_09" & parameter.Humidity_09, WMOCode)
                                    Case "AIRPRESSURE"
                                        parameter.AirPressure_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_03" & parameter.AirPressure_09, WMOCode)
                                    Case "AIRTEMPERATURE"
                                        parameter.Temp_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_03" & parameter.Temp_09, WMOCode)
                                    Case "WETTEMPERATURE"
                                        parameter.WetTemp09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp09" & parameter.WetTemp09, WMOCode)
                                    Case "DEWPOINT"
                                        parameter.DEWPOINT09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT09" & parameter.DEWPOINT09, WMOCode)
                                End Select
                            ElseIf CInt(tblValus.Rows(i).Item("ValueTime")) = 15 Then
                                WriteLogs("Time=15", WMOCode)

                                Select Case UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")
                                    Case "QFF"
                                        parameter.QFF_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_15" & parameter.QFF_15, WMOCode)
                                    Case "HUMIDITY", "REL.HUMIDITY"
                                        parameter.Humidity_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_15" & parameter.Humidity_15, WMOCode)
                                    Case "AIRPRESSURE"
                                        parameter.AirPressure_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_15" & parameter.AirPressure_15, WMOCode)
                                    Case "AIRTEMPERATURE"
                                        parameter.Temp_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_15" & parameter.Temp_15, WMOCode)

                                    Case "WETTEMPERATURE"
                                        parameter.WetTemp15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp15" & parameter.WetTemp15, WMOCode)
                                    Case "DEWPOINT"
                                        parameter.DEWPOINT15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT15" & parameter.DEWPOINT15, WMOCode)
                                End Select
                            End If
                        Next
                    End If
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try
                ' This rounding happens only in this generator. The sampling generator stores wind
                ' values without rounding.
                WriteLogs("1 parameter.WindDirection_Max" & parameter.WindDirection_Max, WMOCode)
                ' This rounds to the nearest 10 degrees using Math.Round's round-half-to-even
                ' rule. For example, 247 gives 24.7, then 25, then 250, while 245 gives 24.5, then
                ' 24, then 240. The missing-value mark 99999 is kept as it is.
                If parameter.WindDirection_Max <> 99999 Then parameter.WindDirection_Max = Math.Round(parameter.WindDirection_Max / 10, 0) * 10
                WriteLogs("2 parameter.WindDirection_Max" & parameter.WindDirection_Max, WMOCode)
                parameter.WindDirection_Max = Math.Round(parameter.WindDirection_Max)
                ' Rounds to a whole number using round-half-to-even: 2.5 gives 2 and 3.5 gives 4.
                ' 99999 stays 99999.
                parameter.WsPrevailing = Math.Round(parameter.WsPrevailing)
                Try


                    ' The 360 rule runs after the rounding above, so a maximum direction that
                    ' rounds to 0 with a nonzero speed ends up as 360. Example: 4 gives 0.4, then
                    ' 0, then 0, and is stored as 360, while 355 gives 35.5, then 36, then 360
                    ' directly.
                    If parameter.WDPrevailing = 0 And parameter.WsPrevailing <> 0 Then
                        parameter.WDPrevailing = 360

                    End If
                    If parameter.WindDirection_Max = 0 And parameter.WindSpeed_Max <> 0 Then
                        parameter.WindDirection_Max = 360

                    End If

                    Dim tblDaily As DataTable
                    tblDaily = New DataTable
                    tblDaily.Columns.Add("DateTimeMilady")
                    tblDaily.Columns.Add("AirTemperatureMax")
                    tblDaily.Columns.Add("AirTemperatureMin")
                    tblDaily.Columns.Add("AirTemperatureAvg")
                    tblDaily.Columns.Add("HumidityMin")
                    tblDaily.Columns.Add("HumidityMax")
                    tblDaily.Columns.Add("RainSum")
                    tblDaily.Columns.Add("SunShine")
                    tblDaily.Columns.Add("Evaporation")
                    tblDaily.Columns.Add("WSMax")
                    tblDaily.Columns.Add("WDMax")
                    tblDaily.Columns.Add("SurfaceTempMin")
                    tblDaily.Columns.Add("SurfaceTempMax")
                    tblDaily.Columns.Add("QFFAvg")
                    tblDaily.Columns.Add("HumidityAvg")
                    tblDaily.Columns.Add("Humidity03")
                    tblDaily.Columns.Add("Humidity09")
                    tblDaily.Columns.Add("Humidity15")
                    tblDaily.Columns.Add("Temperature03")
                    tblDaily.Columns.Add("Temperature09")
                    tblDaily.Columns.Add("Temperature15")
                    tblDaily.Columns.Add("AirPressure03")
                    tblDaily.Columns.Add("AirPressure09")
                    tblDaily.Columns.Add("AirPressure15")
                    tblDaily.Columns.Add("QFF03")
                    tblDaily.Columns.Add("QFF09")
                    tblDaily.Columns.Add("QFF15")
                    tblDaily.Columns.Add("IScomplete")
                    tblDaily.Columns.Add("WMOCode")

                    tblDaily.Columns.Add("WetTemp03")
                    tblDaily.Columns.Add("WetTemp09")
                    tblDaily.Columns.Add("WetTemp15")
                    tblDaily.Columns.Add("DEWPOINT03")
                    tblDaily.Columns.Add("DEWPOINT09")
                    tblDaily.Columns.Add("DEWPOINT15")

                    tblDaily.Columns.Add("SoilTemp5")
                    tblDaily.Columns.Add("SoilTemp10")
                    tblDaily.Columns.Add("SoilTemp20")
                    tblDaily.Columns.Add("SoilTemp50")
                    tblDaily.Columns.Add("SoilTemp100")
                    tblDaily.Columns.Add("AirPressureAvg")
                    tblDaily.Columns.Add("SoilTemp30")
                    tblDaily.Columns.Add("WetTempAvg")
                    tblDaily.Columns.Add("DEWPOINTAvg")
                    tblDaily.Columns.Add("Radiation")
                    tblDaily.Columns.Add("WaperPressure")
                    tblDaily.Columns.Add("WDPrevailing")
                    tblDaily.Columns.Add("WSPrevailing")
                    tblDaily.Columns.Add("LastUpdateTime")

                    tblDaily.Rows.Add()
                    tblDaily.Rows(0).Item("DateTimeMilady") = parameter.dt
                    tblDaily.Rows(0).Item("AirTemperatureMax") = parameter.Temp_Max
                    tblDaily.Rows(0).Item("AirTemperatureMin") = parameter.Temp_Min
                    tblDaily.Rows(0).Item("AirTemperatureAvg") = parameter.Temp_avg
                    tblDaily.Rows(0).Item("HumidityMin") = parameter.Humidity_Min
                    tblDaily.Rows(0).Item("HumidityMax") = parameter.Humidity_Max
                    tblDaily.Rows(0).Item("RainSum") = parameter.Rain_Sum
                    tblDaily.Rows(0).Item("SunShine") = parameter.SunShine

                    tblDaily.Rows(0).Item("Evaporation") = parameter.Evaporation

                    tblDaily.Rows(0).Item("WSMax") = parameter.WindSpeed_Max
                    tblDaily.Rows(0).Item("WDMax") = parameter.WindDirection_Max
                    tblDaily.Rows(0).Item("SurfaceTempMin") = parameter.Surface_Min
                    tblDaily.Rows(0).Item("SurfaceTempMax") = parameter.Surface_Max
                    tblDaily.Rows(0).Item("QFFAvg") = parameter.QFF_Avg
                    tblDaily.Rows(0).Item("HumidityAvg") = parameter.Humidity_AVG
                    tblDaily.Rows(0).Item("Humidity03") = parameter.Humidity_03
                    tblDaily.Rows(0).Item("Humidity09") = parameter.Humidity_09
                    tblDaily.Rows(0).Item("Humidity15") = parameter.Humidity_15
                    tblDaily.Rows(0).Item("Temperature03") = parameter.Temp_03
                    tblDaily.Rows(0).Item("Temperature09") = parameter.Temp_09
                    tblDaily.Rows(0).Item("Temperature15") = parameter.Temp_15
                    tblDaily.Rows(0).Item("AirPressure03") = parameter.AirPressure_03
                    tblDaily.Rows(0).Item("AirPressure09") = parameter.AirPressure_09
                    tblDaily.Rows(0).Item("AirPressure15") = parameter.AirPressure_15
                    tblDaily.Rows(0).Item("QFF03") = parameter.QFF_03
                    tblDaily.Rows(0).Item("QFF09") = parameter.QFF_09
                    tblDaily.Rows(0).Item("QFF15") = parameter.QFF_15
                    tblDaily.Rows(0).Item("IScomplete") = ISComplete
                    tblDaily.Rows(0).Item("WMOCode") = WMOCode

                    tblDaily.Rows(0).Item("WetTemp03") = parameter.WetTemp03
                    tblDaily.Rows(0).Item("WetTemp09") = parameter.WetTemp09
                    tblDaily.Rows(0).Item("WetTemp15") = parameter.WetTemp15
                    tblDaily.Rows(0).Item("DEWPOINT03") = parameter.DEWPOINT03
                    tblDaily.Rows(0).Item("DEWPOINT09") = parameter.DEWPOINT09
                    tblDaily.Rows(0).Item("DEWPOINT15") = parameter.DEWPOINT15

                    tblDaily.Rows(0).Item("SoilTemp5") = parameter.SoilTemp5
                    tblDaily.Rows(0).Item("SoilTemp10") = parameter.SoilTemp10
                    tblDaily.Rows(0).Item("SoilTemp20") = parameter.SoilTemp20
                    tblDaily.Rows(0).Item("SoilTemp50") = parameter.SoilTemp50
                    tblDaily.Rows(0).Item("SoilTemp100") = parameter.SoilTemp100
                    tblDaily.Rows(0).Item("AirPressureAvg") = parameter.AirPressure_AVG
                    tblDaily.Rows(0).Item("SoilTemp30") = parameter.SoilTemp30
                    tblDaily.Rows(0).Item("WetTempAvg") = parameter.WetTempAvg
                    tblDaily.Rows(0).Item("DEWPOINTAvg") = parameter.DEWPOINTAvg
                    tblDaily.Rows(0).Item("Radiation") = parameter.Radiation
                    tblDaily.Rows(0).Item("WaperPressure") = parameter.WaperPressure

                    tblDaily.Rows(0).Item("WDPrevailing") = parameter.WDPrevailing

                    tblDaily.Rows(0).Item("WSPrevailing") = parameter.WsPrevailing
                    tblDaily.Rows(0).Item("LastUpdateTime") = DateOfGeneratReport
                    WriteLogs("Inser or update Start", WMOCode)
                    WriteLogs(Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                    ' A new day is inserted. For an existing day, the general update runs first,
                    ' followed by the four targeted updates, each only when its value is not
                    ' 99999, so a value missing in this pass does not trigger its own update.
                    If db.IsDateExist(Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode) = False Then
                        WriteLogs("Inser  Start", WMOCode)
                        db.InsertINtotblDaily(tblDaily)
                    Else
                        WriteLogs(" Update Start", WMOCode)
                        db.Update_tblDaily(tblDaily)
                        WriteLogs(" Update End", WMOCode)
                        ' Evaporation gets its own update only when its query returned something
                        ' other than the missing mark.
                        If parameter.Evaporation <> 99999 Then

                            db.Update_tblDailyUpdateEvaporation(tblDaily)
                        End If
                        ' Surface needs both the maximum and the minimum present before its update
                        ' runs.
                        If parameter.Surface_Max <> 99999 And parameter.Surface_Min <> 99999 Then
                            WriteLogs(" Surface Start", WMOCode)
                            db.Update_tblDailyUpdateSurface(tblDaily)
                            WriteLogs(" Update End", WMOCode)
                        End If
                        ' Rain gets its own update only when the rain query returned a value.
                        If parameter.Rain_Sum <> 99999 Then
                            WriteLogs(" Rain update Start", WMOCode)
                            db.Update_tblDailyUpdateRain(tblDaily)
                            WriteLogs("Rain Update End", WMOCode)
                        End If
                        ' Sunshine gets its own update only when a value was found.
                        If parameter.SunShine <> 99999 Then
                            WriteLogs(" SunShine update Start", WMOCode)
                            db.Update_tblDailyUpdateSunShine(tblDaily)
                            WriteLogs(" SunShine update end", WMOCode)
                        End If
                    End If
                    WriteLogs("Inser End", WMOCode)
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                Finally

                End Try
                ' Example: partial day E-1 at 14:30 gives E at 14:30, which still passes the loop
                ' test, so day E is built too. The pass after that reaches E+1 and the loop stops.
                DateOfGeneratReport = CDate(parameter.dt)
                DateOfGeneratReport = DateOfGeneratReport.AddDays(1)
                WriteLogs("DateOfGeneratReport" & DateOfGeneratReport.ToString, WMOCode)

            Loop
        Catch ex As Exception
            WriteLogs("GenerateReport" & ex.Message, WMOCode)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the "status" value under the daily-report key. It returns "FALSE" when the value is
    ''' absent, and also when the key is absent, because OpenSubKey then returns Nothing and
    ''' GetValue throws into the Catch. The start timer clears the daily table only when this
    ''' returns exactly "TRUE".
    ''' </summary>
    Function GETUpdateStaus() As String
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\SYSAVEL\DailyReport")
            GETUpdateStaus = regKey.GetValue("status", "FALSE")
        Catch ex As Exception
            GETUpdateStaus = "FALSE"
        End Try
    End Function
    ''' <summary>
    ''' Writes "FALSE" to status, creating the key if needed. It is called before the daily table is
    ''' cleared, so a later start sees "FALSE" and does not clear the table again.
    ''' </summary>
    Sub SetUpdateStaus()
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = My.Computer.Registry.LocalMachine.CreateSubKey("Software\SYSAVEL\DailyReport")
        regKey.SetValue("status", "FALSE")

    End Sub
    ''' <summary>
    ''' Stores the last-date marker as a string value under the same key.
    ''' </summary>
    Sub SetLastDate(ByVal LastDate As String)
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = My.Computer.Registry.LocalMachine.CreateSubKey("Software\SYSAVEL\DailyReport")
        regKey.SetValue("LastDate", LastDate)
    End Sub
    ''' <summary>
    ''' Stores the last-time marker. Passing an Integer to SetValue stores it as a DWORD value.
    ''' </summary>
    Sub SetLastTime(ByVal LastTime As Integer)
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = My.Computer.Registry.LocalMachine.CreateSubKey("Software\SYSAVEL\DailyReport")
        regKey.SetValue("LastTime", LastTime)
    End Sub
    ''' <summary>
    ''' Returns 0 when the value or the key is missing. A non-numeric value makes CInt throw, which
    ''' also gives 0.
    ''' </summary>
    Function GETLastTime() As Integer
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\SYSAVEL\DailyReport")
            GETLastTime = CInt(regKey.GetValue("LastTime", 0))
        Catch ex As Exception
            GETLastTime = 0
        End Try
    End Function
    ''' <summary>
    ''' The default is "False" when only the value is absent, but "FALSE" when the key itself is
    ''' missing, so the two defaults differ in case.
    ''' </summary>
    Function GETISSampling() As String
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\SYSAVEL\DailyReport")
            GETISSampling = regKey.GetValue("ISSampling", "False")
        Catch ex As Exception
            GETISSampling = "FALSE"
        End Try
    End Function
    ''' <summary>
    ''' Writes "FALSE" to ISSampling. The tick handler calls this after a sampling run.
    ''' </summary>
    Sub SetISSampling()
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = My.Computer.Registry.LocalMachine.CreateSubKey("Software\SYSAVEL\DailyReport")
        regKey.SetValue("ISSampling", "FALSE")
    End Sub
    ''' <summary>
    ''' Creates app\log\yyyyMMdd for today, and CreateDirectory also creates the log folder itself
    ''' when it is missing. It then removes the folder dated exactly seven days before today,
    ''' deleting its files first and then the folder. Only that single date is checked, so an older
    ''' folder stays if no run happened on its seventh day. Any error, such as a file in use or a
    ''' subfolder, is swallowed.
    ''' </summary>
    Public Sub checkDirectory()

        Dim foldeNametoday As String
        foldeNametoday = Format(Date.Now, "yyyyMMdd")

        Try

            If Directory.Exists(My.Application.Info.DirectoryPath & "\log\" & foldeNametoday) = False Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\log\" & foldeNametoday)


            End If

            Dim foldeName As String

            ' yyyyMMdd names sort and match by date. For example, today minus seven days gives the
            ' single folder name checked below.
            foldeName = Format(DateAdd(DateInterval.Day, -7, Date.Now), "yyyyMMdd")
            If Directory.Exists(My.Application.Info.DirectoryPath & "\log\" & foldeName) Then
                Dim fileName As Object
                For Each fileName In Directory.GetFiles(My.Application.Info.DirectoryPath & "\log\" & foldeName)
                    ' Directory.Delete without recursion needs an empty folder, which is why the
                    ' files are removed one by one first.
                    File.Delete(fileName)
                Next
                Directory.Delete(My.Application.Info.DirectoryPath & "\log\" & foldeName)
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The main work cycle. It turns its timer off first so no further Elapsed events start another
    ''' run while this one works. It then builds the station list: every station from the database
    ''' on a "Server" install, otherwise the single WMOCode from the registry config. Every failure
    ''' inside is caught, so the handler always ends by setting a ten-minute interval and turning
    ''' the timer back on.
    ''' </summary>
    Private Sub tmrTRTWMO_Tick(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrTRTWMO.Elapsed


        tmrTRTWMO.Enabled = False
        Dim isupdate As Boolean = False
        Dim tblWMOCode As List(Of String) = New List(Of String)

        Dim lastCompleteDateInDtabase As Date
        Dim minDateInDatabase As Date
        Dim LastTimeInFRC As Date
        ' Today's log folder is ensured before the first log line, because StreamWriter does not
        ' create missing folders.
        checkDirectory()
        WriteLogs("tmrTRTWMO.Elapsed", "General")
        WriteLogs("Time is " & Date.Now.Minute, "General")
        Try
            ' If this query fails, the list stays empty. The tblWMOCode(0) reads below then throw,
            ' the second Try logs it, and nothing is generated this cycle.
            If My.Settings.Type = "Server" Then
                WriteLogs("Step1-1", "General")
                db.usp_GetStationWMOCodeForDailyGenerateService(tblWMOCode)
            Else
                WriteLogs("Step1-2", "General")
                tblWMOCode.Add(GetRegKey("Software\Lordabex\AWS\Config", "WMOCode"))

            End If

        Catch ex As Exception
            WriteLogs("Step1" & ex.Message, "General")
        End Try

        WriteLogs("Step2", "General")
        Try

            ' Sampling mode builds the configured SampleStart to SampleEND range for the first
            ' station only. It then re-enables the timer without changing its interval and returns
            ' early, so the per-station path below does not run.
            If My.Settings.GenerateFromSampling = True Then

                GenerateReportFromSampling(CDate(My.Settings.SampleStart & " 00:00"), tblWMOCode(0))


                tmrTRTWMO.Enabled = True
                SetISSampling()
                Exit Sub
            End If

            WriteLogs("Step3", tblWMOCode(0))
            ' Each station has its own Try, so one station's failure is written to that station's
            ' log file and the loop moves on to the next station.
            For index = 0 To tblWMOCode.Count - 1


                isupdate = False
                Try
                    WriteLogs("time of update", tblWMOCode(index))

                    ' Three dates are fetched per station: the last complete day in the daily
                    ' table, the last FRC time (used as the end of the range), and the earliest
                    ' day available for generation. The default marker date compared below means
                    ' "none found".
                    db.GetlastDateThatIsCompleteIntblDaily(lastCompleteDateInDtabase, tblWMOCode(index))
                    db.GetlastdataTimeInFRC(LastTimeInFRC, tblWMOCode(index))
                    WriteLogs(lastCompleteDateInDtabase.ToString, tblWMOCode(index))
                    Dim strLastDateinDatabase As String

                    ' The comparison below uses the day string, so any time part of the last
                    ' complete date does not matter.
                    strLastDateinDatabase = Format(lastCompleteDateInDtabase, "yyyy/MM/dd")
                    WriteLogs(strLastDateinDatabase, tblWMOCode(index))


                    db.GetStartTimeForGeneratingDailyrep(minDateInDatabase, tblWMOCode(index))
                    WriteLogs(minDateInDatabase.ToString, tblWMOCode(index))
                    ' With no complete day yet, the start comes from the earliest date. If that is
                    ' yesterday, nothing is built. If it is the default marker date, there is no
                    ' data. Otherwise the start moves to the earliest day plus one.
                    If (strLastDateinDatabase = "2000/01/01") Then
                        If minDateInDatabase.Date = Date.Now.AddDays(-1).Date Then
                            WriteLogs(" first date do not have complete date time report. ", tblWMOCode(index))

                        ElseIf minDateInDatabase = "2000/01/01 00:00:00" Then
                            WriteLogs("there isn't data for Generate report", tblWMOCode(index))

                        ElseIf minDateInDatabase.Date <= Date.Now Then
                            lastCompleteDateInDtabase = minDateInDatabase.AddDays(1)
                            WriteLogs("lastdateindatabase 1" & lastCompleteDateInDtabase, tblWMOCode(index))
                            isupdate = True

                        End If

                    Else
                        ' A complete day already exists, so generation continues from it.
                        isupdate = True
                    End If

                    ' The start moves one more day, so generation begins the day after the last
                    ' complete day. Example: last complete day D gives a start of D+1. With no
                    ' complete day and an earliest day M, the start is M+2: M+1 from the branch
                    ' above, plus one here.
                    If isupdate = True Then
                        WriteLogs(lastCompleteDateInDtabase.ToString, tblWMOCode(index))
                        lastCompleteDateInDtabase = lastCompleteDateInDtabase.AddDays(1)
                        WriteLogs("Delete from " & Format(LastTimeInFRC.AddDays(-4), "yyyy/MM/dd"), tblWMOCode(index))
                        GenerateReport(lastCompleteDateInDtabase, tblWMOCode(index), LastTimeInFRC)
                        ' deletfromtblFrc receives the day four days before the last FRC time as a
                        ' "yyyy/MM/dd" string. It runs only for stations that were generated this
                        ' cycle.
                        db.deletfromtblFrc(Format(LastTimeInFRC.AddDays(-4), "yyyy/MM/dd"))
                    End If
                Catch ex As Exception
                    WriteLogs("tmrTRTWMO.Elapsed " & ex.Message, tblWMOCode(index))
                End Try
            Next

        Catch ex As Exception
            WriteLogs("tmrTRTWMO.Elapsed 1" & ex.Message, "General")
        End Try

        ' 600000 ms is ten minutes. The start timer set one minute for the first cycle.
        tmrTRTWMO.Interval = 600000
        tmrTRTWMO.Enabled = True

    End Sub
    ''' <summary>
    ''' Appends a timestamped line to log\yyyyMMdd\DB_MMdd.txt. This relies on checkDirectory having
    ''' created today's folder, and a failed write goes to the error log.
    ''' </summary>
    Sub WriteDBLogs(ByVal log As String)

        Dim foldeName As String
        foldeName = Format(Date.Now, "yyyyMMdd")
        Try

            Dim sw As New StreamWriter(AppAdd & "\log\" & foldeName & "\DB_" & Format(Date.Now, "MMdd") & ".txt", True)
            sw.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & log)
            sw.Close()


        Catch ex As Exception
            WriteErrorLogs(ex.Message & log)
        End Try

    End Sub
    ''' <summary>
    ''' Tag chooses the file, so each station gets its own file named by its code plus MMdd, and
    ''' general messages go to GeneralMMdd.txt. The file is opened for append and closed on every
    ''' line. Opening fails if today's folder is missing, for example when a run crosses midnight
    ''' before the next checkDirectory call, and the message then goes to the error log.
    ''' </summary>
    Public Sub WriteLogs(ByVal log As String, ByVal Tag As String)


        Dim foldeName As String
        foldeName = Format(Date.Now, "yyyyMMdd")
        Try

            Dim sw As New StreamWriter(AppAdd & "\log\" & foldeName & "\" & Tag & Format(Date.Now, "MMdd") & ".txt", True)
            sw.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & log)
            sw.Close()


        Catch ex As Exception
            WriteErrorLogs(ex.Message & log)
        End Try
    End Sub
    ''' <summary>
    ''' The last-resort writer. Its own failures are dropped, since there is nowhere further to
    ''' report them.
    ''' </summary>
    Sub WriteErrorLogs(ByVal log As String)

        Dim foldeName As String
        foldeName = Format(Date.Now, "yyyyMMdd")
        Try

            Dim sw As New StreamWriter(AppAdd & "\log\" & foldeName & "\" & "logError_" & Format(Date.Now, "MMdd") & ".txt", True)
            sw.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & log)
            sw.Close()


        Catch ex As Exception
            ' Some problem logging, swallow the exception 
        End Try

    End Sub

    ''' <summary>
    ''' Field initializers, including the db wrapper and its connection string, run as part of this
    ''' construction, before InitializeComponents sets the service properties.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponents()

    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        ' Builds the array of services hosted by this process, which holds a single WinService
        ' instance.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New WinService}

        ' ServiceBase.Run blocks and hands control to the service control manager, which calls
        ' OnStart and later stops the service.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    Private Sub InitializeComponents()
        ' 
        ' UserService
        ' 
        Me.ServiceName = "GenerateDailyParameter"
        Me.AutoLog = True
        Me.CanStop = True


    End Sub
    ''' <summary>
    ''' Appends to log\ver.txt directly under the log folder, not in a per-day folder, so version
    ''' lines collect in one file across days.
    ''' </summary>
    Sub WriteVersion(ByVal log As String)

        Try

            Dim sw As New StreamWriter(AppAdd & "\log\ver.txt", True)
            sw.WriteLine(Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & ":" & log)
            sw.Close()


        Catch ex As Exception
            WriteErrorLogs(ex.Message & log)
        End Try
    End Sub

    ''' <summary>
    ''' Creates or opens the key under the local machine hive and writes one value. Any failure,
    ''' such as missing write rights to that hive, is ignored.
    ''' </summary>
    Sub SetRegKey(ByVal KeyAddress As String, ByVal DataName As String, ByVal Value As Object)
        Try
            Dim theKey As RegistryKey
            Dim sk As RegistryKey
            theKey = Registry.LocalMachine
            sk = theKey.CreateSubKey(KeyAddress)
            sk.SetValue(DataName, Value)
            sk.Close()
            theKey.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns quickly: it logs, records the version, creates the timers and arms the ten-second
    ''' start timer, leaving all database work to the timers.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The log writers need the log folder and today's folder in it.
        checkDirectory()
        WriteVersion("process started  ver 93.0528.00")
        WriteLogs("process started  ver 93.0528.00", "General")
        ' The value joins the version and the install folder with "|" and ends with a backslash,
        ' so one entry gives both.
        SetRegKey(regaddUpdate, "GenerateDailyParameter.exe", "93.0528.00|" & My.Application.Info.DirectoryPath & "\")

        WriteLogs(GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString   1"), "General")
        ' The work timer is created but not enabled. Its default System.Timers.Timer interval is
        ' 100 ms, but the start timer sets one minute before enabling it.
        tmrTRTWMO = New System.Timers.Timer
        tmrstartOperation = New System.Timers.Timer
        tmrstartOperation.Interval = 10000
        tmrstartOperation.Enabled = True

    End Sub

    ''' <summary>
    ''' Opens the database once it is reachable. It turns itself off first and turns itself back on
    ''' only when Connection_Open reports failure, so opening is retried every ten seconds until it
    ''' succeeds.
    ''' </summary>
    Private Sub tmrstartOperation_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrstartOperation.Elapsed

        checkDirectory()
        WriteLogs(" tmrstartOperation.Elapsed", "General")
        tmrstartOperation.Enabled = False
        WriteLogs("Opening DB Connection...", "General")
        Try
            ' This read only checks that the value can be read and logged. Its result is not used,
            ' because the db object received its connection string at construction.
            GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            WriteLogs("Connection string read from registry.", "General")
        Catch ex As Exception
            WriteLogs(ex.Message, "General")
        End Try

        Dim IsDBOpen As Boolean = False
        ' IsDBOpen is passed to Connection_Open, which reports the outcome through it.
        db.Connection_Open(IsDBOpen)

        If IsDBOpen = True Then
            WriteLogs("DB Connection has been opend.", "General")
            ' A "TRUE" status requests a full rebuild: the flag is reset, the daily table is
            ' cleared, and the last-date and last-time markers return to the default marker date
            ' and 0. In both branches, the work timer then fires one minute later.
            If GETUpdateStaus() = "TRUE" Then
                WriteLogs("Deleting tblDaily", "General")
                SetUpdateStaus()
                db.DeletfromtblDaily()
                WriteLogs("Deleting tblDaily", "General")
                SetLastDate("2000/01/01")
                SetLastTime(0)
                tmrTRTWMO.Interval = 60000
                tmrTRTWMO.Enabled = True
                WriteLogs("timer true", "General")
            Else
                WriteLogs("no need to delete tblDaily", "General")
                tmrTRTWMO.Interval = 60000
                tmrTRTWMO.Enabled = True
                WriteLogs("timer true", "General")
            End If
        Else
            ' The start timer is re-armed, so the next attempt comes ten seconds later, and the
            ' work timer stays off until one succeeds.
            WriteLogs("DB opening error", "General")
            tmrstartOperation.Enabled = True

        End If
    End Sub

    Private Sub InitializeComponent()

    End Sub
End Class

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
''' <summary>
''' What the tests share: ICSDB in MariaDB as stubs/start made it, the registry keys the service
''' reads, the service's settings, and a way to run one pass of the service's main cycle.
''' </summary>
Public Module TestDb
    Public Const MariaDb As String = "Server=localhost;User ID=ics;Password=ics-Pass1;Database=ICSDB"
    Public Const ConfigKey As String = "Software\Lordabex\AWS\Config"
    Public Const ReportKey As String = "Software\SYSAVEL\DailyReport"

    Friend ReadOnly Property Settings As Global.ICS_Protection_Service.My.MySettings
        Get
            Return Global.ICS_Protection_Service.My.MySettings.Default
        End Get
    End Property

    ''' <summary>Runs one statement; the values go in as @p0, @p1, ...</summary>
    Public Function Query(sql As String, ParamArray values() As Object) As DataTable
        Using c As New MySqlConnection(MariaDb)
            Dim cmd As New MySqlCommand(sql, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim tbl As New DataTable
            Call New MySqlDataAdapter(cmd).Fill(tbl)
            Return tbl
        End Using
    End Function

    Public Sub Reading(table As String, wmo As String, sensor As String, value As Double, time As Date)
        Query("INSERT INTO " & table & " VALUES (@p0, @p1, @p2, @p3)", wmo, sensor, value, time)
    End Sub

    Public Function Daily(wmo As String) As DataTable
        Return Query("SELECT * FROM tblDaily WHERE WMOCode = @p0 ORDER BY DateTimeMilady", wmo)
    End Function

    Public Function Reg(key As String) As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key)
    End Function

    ''' <summary>
    ''' Empty tables, the settings' defaults and stubs/start's connection string: each test starts
    ''' from here.
    ''' </summary>
    Public Function NewService() As WinService
        For Each t In {"tblDaily", "tblFRC", "tblSampling", "tbljoinSensorType_loggerModule", "tblStation", "tblUser", "tblGroup"}
            Query("DELETE FROM " & t)
        Next
        Settings("Type") = "Server"
        Settings("GenerateFromSampling") = False
        Reg(ConfigKey).SetValue("ICSDBConnectionString", Connection())
        Reg(ReportKey).SetValue("status", "FALSE")
        Dim svc As New WinService()
        If Directory.Exists(Path.Combine(svc.AppAdd, "log")) Then Directory.Delete(Path.Combine(svc.AppAdd, "log"), True)
        svc.checkDirectory()
        Return svc
    End Function

    ''' <summary>
    ''' stubs/start's connection string, with another password when one is given, and a pool of one
    ''' connection: a call that leaves its connection open makes the next call fail.
    ''' </summary>
    Public Function Connection(Optional password As String = "ics-Pass1") As String
        Return "Data Source=" & Server & ";Initial Catalog=ICSDB;User ID=ics;Password=" & password & ";Max Pool Size=1;Connect Timeout=2"
    End Function

    ''' <summary>The stand-in's address, as stubs/start set it.</summary>
    Public ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "14330")

    ''' <summary>One pass of the main cycle: its timer's handler, with a timer that waits an hour.</summary>
    Public Sub RunCycle(svc As WinService)
        svc.tmrTRTWMO = New Timers.Timer(3600000)
        GetType(WinService).GetMethod("tmrTRTWMO_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(svc, {Nothing, Nothing})
        svc.tmrTRTWMO.Enabled = False
    End Sub

    Public Sub WaitFor(condition As Func(Of Boolean), seconds As Integer)
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition() OrElse Now > until
            Threading.Thread.Sleep(200)
        Loop
        Assert.True(condition())
    End Sub

    ''' <summary>Today's log file of a tag, "" when there is none.</summary>
    Public Function LogOf(svc As WinService, tag As String) As String
        Dim file As String = Path.Combine(svc.AppAdd, "log", Format(Now, "yyyyMMdd"), tag & Format(Now, "MMdd") & ".txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Public Sub Start(svc As WinService)
        GetType(WinService).GetMethod("OnStart", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(svc, {New String() {}})
    End Sub
End Module


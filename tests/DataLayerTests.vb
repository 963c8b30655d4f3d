''' <summary>clsDataBase's public calls, as the suite's other programs make them.</summary>
Public Class DataLayerTests
    ''' <summary>
    ''' Builds a one-row table from alternating column names and values: Row("A", 1, "B", 2) gives
    ''' columns A and B and the row (1, 2).
    ''' </summary>
    Private Shared Function Row(ParamArray pairs() As Object) As DataTable
        Dim tbl As New DataTable
        For i = 0 To pairs.Length - 1 Step 2
            tbl.Columns.Add(pairs(i))
        Next
        tbl.Rows.Add(Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(2 * i + 1)).ToArray())
        Return tbl
    End Function

    ''' <summary>
    ''' Every user column is filled. The id stays 0 for an insert and carries the returned UserID
    ''' for an update.
    ''' </summary>
    Private Shared Function User(name As String, password As String, group As Long, Optional id As Long = 0) As DataTable
        Return Row("UserName", name, "UserPassword", password, "UserEmail", "a@b.c", "UserMobile", "0912",
                   "UserTel", "021", "UserIP", "127.0.0.1", "Userport", "5000", "FK_GroupID", group, "UserID", id)
    End Function

    <Fact>
    Public Sub ConnectionOpenFollowsTheRegistryConnectionString()
        Dim svc As WinService = NewService()
        Dim status As Boolean
        svc.db.Connection_Open(status)
        Assert.True(status)
        ' The string is changed only in the registry, on the same clsDataBase. The failing second
        ' call therefore shows that Connection_Open reads the registry again rather than keeping
        ' the first string.
        Reg(ConfigKey).SetValue("ICSDBConnectionString", Connection("wrong"))
        svc.db.Connection_Open(status)
        Assert.False(status)
    End Sub

    <Fact>
    Public Sub UsersAndGroupsAreInsertedFoundUpdatedAndReadBack()
        Dim db As clsDataBase = NewService().db
        ' The returned GroupID is the key for the update, the lookups and the users below.
        Dim group As Long = db.usp_tblGroupInsert(Row("GroupName", "Observers", "GroupWelcomeMessage", "Hi", "GroupRights", "R"))
        Assert.True(db.ISGroupExist("Observers"))
        Assert.False(db.ISGroupExist("Nobody"))
        db.UpdatetblGroup(Row("GroupName", "Forecasters", "GroupWelcomeMessage", "Hello", "GroupRights", "RW", "GroupID", group))
        Dim groups As DataTable = Nothing
        db.GetInfoGroupByGroupID(group, groups)
        Assert.Equal("Forecasters", groups.Rows(0)("GroupName"))

        Dim id As Long = db.InsertIntotblUser(User("ali", "secret", group))
        Assert.True(id > 0)
        Assert.True(db.Login("ali", "secret"))
        Assert.False(db.Login("ali", "wrong"))
        Assert.True(db.ISUserExist("ali", group))
        ' ISUserExist matches the name within a group, so the same user under another GroupID is
        ' not found.
        Assert.False(db.ISUserExist("ali", group + 1))
        db.UpdateIntotblUser(User("reza", "secret2", group, id))
        Dim users As DataTable = Nothing
        db.GetInfoUserByGroupID(group, users)
        Assert.Equal("reza", users.Rows(0)("UserName"))
        db.GetInfoUserByGroupIDAndUserName(group, "reza", users)
        Assert.Equal("secret2", users.Rows(0)("UserPassword"))
        ' GetUserAndGroup replaces users with rows that also carry the group's name, here the
        ' updated one.
        Assert.Equal(clsGlobal.ControlResults.SUCCESSFUL, db.GetUserAndGroup(users))
        Assert.Equal({"reza", "Forecasters"}, {users.Rows(0)("UserName"), users.Rows(0)("GroupName")})
    End Sub

    <Fact>
    Public Sub StationInfoSensorsAndLastSampleTime()
        Dim db As clsDataBase = NewService().db
        Query("INSERT INTO tblStation VALUES ('S1', 'One', 51.4, 35.7)")
        Query("INSERT INTO tbljoinSensorType_loggerModule VALUES ('S1', 'Rain')")
        Reading("tblSampling", "S1", "Rain", 1, Today.AddHours(-30))
        Reading("tblSampling", "S1", "Rain", 1, Today.AddHours(-6))
        Dim stations As New DataTable
        db.GetStationInfo_Load(stations)
        Assert.Equal({"S1", "One"}, {stations.Rows(0)("WMOCode"), stations.Rows(0)("StationName")})
        Assert.True(db.IsExistSensor("Rain", "S1"))
        Assert.False(db.IsExistSensor("Water Level", "S1"))
        Dim last As Date
        db.GetlastdataTimeInsampling(last, "S1")
        ' Of the two samples, 30 and 6 hours before midnight today, the later one is returned. A
        ' station with no samples gives the default checked below.
        Assert.Equal(Today.AddHours(-6), last)
        db.GetlastdataTimeInsampling(last, "S9")
        Assert.Equal(#1/1/2000#, last)
    End Sub

    <Fact>
    Public Sub Sunshine1CountsTheRowsAboveTheThreshold()
        Dim db As clsDataBase = NewService().db
        ' Before the station exists, SUNSHINE1 returns the text "-".
        Assert.Equal("-", db.SUNSHINE1("S1"))
        Query("INSERT INTO tblStation VALUES ('S1', 'One', 51.4, 35.7)")
        Reg(ConfigKey).SetValue("GMT", "3.5")
        Reg(ConfigKey).SetValue("cmbloggerlogs", "1800")
        ' Radiation minus diffuse, over the sun's altitude: one of +1e9 and -1e9 is above 120, the
        ' equal pair gives 0 and the row without diffuse radiation is skipped
        Dim t As Date = Today.AddSeconds(2)
        For Each pair In {({1000000000.0, 0.0}), ({0.0, 1000000000.0}), ({50.0, 50.0}), ({900.0, Double.NaN})}
            Reading("tblFRC", "S1", "Radiation", pair(0), t)
            If Not Double.IsNaN(pair(1)) Then Reading("tblFRC", "S1", "Diffuse Radiation", pair(1), t)
            t = t.AddSeconds(1)
        Next
        ' One counted row gives 0.5 with the logger interval of 1800 seconds set above, here and
        ' in the polar case below.
        Assert.Equal(0.5, db.SUNSHINE1("S1"))
        ' At the pole the sun's altitude is the declination: of 1% above and 1% below 120 times its
        ' sine, only the first is above 120 (neither on day 81, when the sine is 0)
        Query("UPDATE tblStation SET GPSLatitude = 90")
        Query("DELETE FROM tblFRC")
        ' The test's own declination formula for today puts the two radiations just either side of
        ' 120, whatever date the test runs on.
        Dim sine As Double = Math.Sin(23.45 * Math.Sin((Now.DayOfYear - 81) * 2 * Math.PI / 365) * Math.PI / 180)
        For Each factor In {1.01, 0.99}
            Reading("tblFRC", "S1", "Radiation", 120 * sine * factor, t)
            Reading("tblFRC", "S1", "Diffuse Radiation", 0, t)
            t = t.AddSeconds(1)
        Next
        Assert.Equal(If(sine = 0, 0.0, 0.5), db.SUNSHINE1("S1"))
    End Sub

    <Fact>
    Public Sub TheConstructorsBuildTheirConnections()
        Dim byParts As New clsDataBase(Server, "ICSDB", "ics", "wrong")
        Assert.Equal(Server, byParts.ServerName)
        ' A wrong password makes Login return False rather than throw.
        Assert.False(byParts.Login("ali", "secret"))
        Dim db As clsDataBase = NewService().db
        ' The user is inserted through the service's registry connection; the by-parts connection
        ' with the right password then sees it.
        db.InsertIntotblUser(User("ali", "secret", 1))
        byParts = New clsDataBase(Server, "ICSDB", "ics", "ics-Pass1")
        Assert.True(byParts.Login("ali", "secret"))
        Assert.Equal(Server, New clsDataBase(Connection()).ServerName)
        ' ServerName is the first argument as given.
        Assert.Equal("Server2", New clsDataBase("Server2", "ICSDB").ServerName)
    End Sub
End Class

' Wraps the program's SQL Server stored-procedure calls, each data method building its own
' SqlConnection and SqlCommand for one procedure. User, group, station-info and sensor-existence
' methods take their connection string from the clsConnection built by a constructor, while the
' weather-data methods read a connection string from the registry through GetRegKey on every call.
' My.Settings.Type and My.Settings.GenerateFromSampling choose between the sampling and FRC
' procedures, and the daily-summary getters report a missing or failed value as 99999. Many
' weather-data methods catch their own errors and report them through the DBError event via
' WriteSLogs instead of throwing.
Imports System.Data.SqlClient
Public Class clsDataBase
    ''' <summary>
    ''' Set once by whichever constructor runs; only the user, group, station-info and
    ''' sensor-existence methods read its ConnectionString, while the weather-data methods ignore it
    ''' in favour of the registry value.
    ''' </summary>
    Private m_Connection As clsConnection
    ''' <summary>
    ''' Raised by WriteSLogs for every log message, successes and plain values included, not only
    ''' errors; with no handler attached RaiseEvent does nothing and the message is dropped.
    ''' </summary>
    Public Event DBError(ByVal log As String)

    ''' <summary>
    ''' Each constructor overload does nothing but build the clsConnection; they differ only in
    ''' which arguments they hand it, and the two longer ones default TimeOut to 15.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        m_Connection = New clsConnection(ConnectionString)
    End Sub
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, ByVal USERID As String, ByVal Password As String, Optional ByVal TimeOut As Integer = 15)

        m_Connection = New clsConnection(ServerName, DataSource, USERID, Password, TimeOut)
    End Sub

    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, Optional ByVal TimeOut As Integer = 15)
        m_Connection = New clsConnection(ServerName, DataSource, TimeOut)
    End Sub
    ''' <summary>
    ''' Declared without an As clause, so it is typed Object and passes through
    ''' clsConnection.ServerName.
    ''' </summary>
    Public ReadOnly Property ServerName()
        Get
            ServerName = m_Connection.ServerName
        End Get
    End Property

    ''' <summary>
    ''' Runs LoginCheck with the two credentials and treats any non-empty scalar result as a
    ''' successful login. Every failure path, whether building the command, opening the connection,
    ''' executing or converting the result, returns False rather than throwing.
    ''' </summary>
    Public Function Login(ByVal UserName As String, ByVal Password As String) As Boolean
        Dim CMD As SqlCommand
        Try
            CMD = New SqlCommand("LoginCheck")
            Dim cn As New SqlConnection
            cn.ConnectionString = m_Connection.ConnectionString
            cn.Open()
            CMD.CommandType = CommandType.StoredProcedure
            CMD.Connection = cn
            CMD.Parameters.AddWithValue("@UserName", UserName)
            CMD.Parameters.AddWithValue("@Password", Password)
            Try
                ' The scalar is stored back into the UserName parameter. A DBNull result cannot
                ' convert to String and throws, which the inner Catch turns into False; the
                ' Finally closes the connection on both paths.
                UserName = CMD.ExecuteScalar
            Catch ex As Exception
                Return False
            Finally
                cn.Close()
            End Try


            ' When the procedure returns no row the scalar is Nothing, and VB string comparison
            ' treats Nothing as equal to "", so that case also yields False.
            If UserName = "" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
#Region "tblUser"
    ''' <summary>
    ''' Reports True when usp_ISUserExist returns at least one row for the user name within the
    ''' group; the content of the row is never examined.
    ''' </summary>
    Public Function ISUserExist(ByVal UserName As String, ByVal GroupID As Long) As Boolean
        Dim CMD As New SqlCommand
        Dim DR As SqlDataReader
        Dim CN As New SqlConnection

        CN.ConnectionString = m_Connection.ConnectionString
        CN.Open()

        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure
        CMD.CommandText = "usp_ISUserExist"
        CMD.Parameters.AddWithValue("@GroupID", GroupID)
        CMD.Parameters.AddWithValue("@UserName", UserName)
        ' ExecuteReader runs before the Try, so an error from the procedure itself propagates to
        ' the caller; only errors while checking HasRows become False.
        DR = CMD.ExecuteReader

        Try
            If (DR.HasRows) Then
                DR.Read()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        Finally
            DR.Close()
            CN.Close()
        End Try
    End Function
    Public Function InsertIntotblUser(ByVal tblUser As DataTable) As Long
        Dim CMD As New SqlCommand
        Dim CN As New SqlConnection

        CN.ConnectionString = m_Connection.ConnectionString
        CN.Open()

        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure
        CMD.CommandText = "Usp_tblUser_Insert"
        CMD.Parameters.AddWithValue("@UserName", tblUser.Rows(0).Item("UserName"))
        CMD.Parameters.AddWithValue("@UserPassword", tblUser.Rows(0).Item("UserPassword"))
        CMD.Parameters.AddWithValue("@UserEmail", tblUser.Rows(0).Item("UserEmail"))
        CMD.Parameters.AddWithValue("@UserMobile", tblUser.Rows(0).Item("UserMobile"))
        CMD.Parameters.AddWithValue("@UserTel", tblUser.Rows(0).Item("UserTel"))
        CMD.Parameters.AddWithValue("@UserIP", tblUser.Rows(0).Item("UserIP"))
        CMD.Parameters.AddWithValue("@Userport", tblUser.Rows(0).Item("Userport"))
        CMD.Parameters.AddWithValue("@GroupID", tblUser.Rows(0).Item("FK_GroupID"))

        Try
            ' The procedure's scalar result is converted to Long on return, which throws on
            ' DBNull; there is no Catch, so any error reaches the caller after the Finally closes
            ' the connection.
            Return CMD.ExecuteScalar()
        Finally
            CN.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sends row 0 of the table to usp_tbluser_Update keyed by its UserID column; unlike the insert
    ''' it sends no group ID. There is no Try, so errors propagate to the caller.
    ''' </summary>
    Public Sub UpdateIntotblUser(ByVal tblUser As DataTable)
        Dim CMD As New SqlCommand
        Dim CN As New SqlConnection

        CN.ConnectionString = m_Connection.ConnectionString
        CN.Open()

        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure
        CMD.CommandText = "usp_tbluser_Update"
        CMD.Parameters.AddWithValue("@UserName", tblUser.Rows(0).Item("UserName"))
        CMD.Parameters.AddWithValue("@UserPassword", tblUser.Rows(0).Item("UserPassword"))
        CMD.Parameters.AddWithValue("@UserEmail", tblUser.Rows(0).Item("UserEmail"))
        CMD.Parameters.AddWithValue("@UserMobile", tblUser.Rows(0).Item("UserMobile"))
        CMD.Parameters.AddWithValue("@UserTel", tblUser.Rows(0).Item("UserTel"))
        CMD.Parameters.AddWithValue("@UserIP", tblUser.Rows(0).Item("UserIP"))
        CMD.Parameters.AddWithValue("@Userport", tblUser.Rows(0).Item("Userport"))
        CMD.Parameters.AddWithValue("@UserID", tblUser.Rows(0).Item("UserID"))

        CMD.ExecuteNonQuery()
        CN.Close()

    End Sub

#End Region
#Region "tblGroup"

    ''' <summary>
    ''' Same reader pattern as ISUserExist but keyed only by group name: any returned row means the
    ''' name is already present.
    ''' </summary>
    Public Function ISGroupExist(ByVal GroupName As String) As Boolean
        Dim CMD As New SqlCommand
        Dim DR As SqlDataReader
        Dim CN As New SqlConnection

        CN.ConnectionString = m_Connection.ConnectionString
        CN.Open()

        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure
        CMD.CommandText = "usp_IsGroupExist"
        CMD.Parameters.AddWithValue("@GroupName", GroupName)
        DR = CMD.ExecuteReader
        Try
            If (DR.HasRows) Then
                DR.Read()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            DR.Close()
            CN.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts the group described by row 0 of the table and returns the procedure's scalar
    ''' converted to Long.
    ''' </summary>
    Public Function usp_tblGroupInsert(ByVal tblGroup As DataTable) As Long
        Dim CMD As New SqlCommand
        Dim CN As New SqlConnection

        CN.ConnectionString = m_Connection.ConnectionString
        CN.Open()

        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure
        CMD.CommandText = "usp_tblGroupInsert"
        CMD.Parameters.AddWithValue("@GroupName", tblGroup.Rows(0).Item("GroupName"))
        CMD.Parameters.AddWithValue("@GroupWelcomeMessage", tblGroup.Rows(0).Item("GroupWelcomeMessage"))
        CMD.Parameters.AddWithValue("@GroupRights", tblGroup.Rows(0).Item("GroupRights"))
        ' The Catch is empty, so on a failed insert the function falls out of the Try without
        ' reaching a Return and yields the Long default 0.
        Try
            Return CMD.ExecuteScalar()
        Catch ex As Exception
        Finally
            CN.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates the group in row 0, identified by its GroupID column; there is no Try, so errors
    ''' propagate.
    ''' </summary>
    Public Sub UpdatetblGroup(ByVal tblGroup As DataTable)
        Dim CMD As New SqlCommand
        Dim CN As New SqlConnection

        CN.ConnectionString = m_Connection.ConnectionString
        CN.Open()

        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure
        CMD.CommandText = "usp_tblGroup_Update"
        CMD.Parameters.AddWithValue("@GroupName", tblGroup.Rows(0).Item("GroupName"))
        CMD.Parameters.AddWithValue("@GroupWelcomeMessage", tblGroup.Rows(0).Item("GroupWelcomeMessage"))
        CMD.Parameters.AddWithValue("@GroupRights", tblGroup.Rows(0).Item("GroupRights"))
        CMD.Parameters.AddWithValue("@GroupID", tblGroup.Rows(0).Item("GroupID"))
        CMD.ExecuteNonQuery()
        CN.Close()
    End Sub

#End Region
    ''' <summary>
    ''' Fills a fresh DataSet through usp_GetInfoGroupByGroupID and hands back its table through the
    ''' ByRef parameter, replacing whatever table the caller passed. The connection is never opened
    ''' here because SqlDataAdapter.Fill opens a closed connection itself and closes it again
    ''' afterwards.
    ''' </summary>
    Public Sub GetInfoGroupByGroupID(ByVal GroupID As Long, ByRef tblGroup As DataTable)
        Dim CMD As New SqlCommand
        Dim CN As SqlConnection
        Dim DA As New SqlDataAdapter
        Dim ds As New DataSet

        CN = New SqlConnection
        CN.ConnectionString = m_Connection.ConnectionString


        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure

        DA.SelectCommand = CMD
        Try
            ' On a DataSet created just above, the named table does not exist yet, so the lookup
            ' returns Nothing and Clear throws; the empty Catch absorbs it. The same guarded Clear
            ' appears in the other Fill-based methods below.
            ds.Tables("tblGroup").Clear()

        Catch ex As Exception

        End Try

        CMD.CommandText = "usp_GetInfoGroupByGroupID"
        CMD.Parameters.AddWithValue("@GroupID", GroupID)
        ' Fill creates the table named tblGroup in the DataSet; when no group matches, the table
        ' has the result columns but zero rows. Fill errors propagate to the caller.
        DA.Fill(ds, "tblGroup")

        tblGroup = ds.Tables("tblGroup")
    End Sub


    ''' <summary>
    ''' Same Fill pattern, returning every user row usp_GetInfoUserByGroupID gives for the group ID;
    ''' errors propagate.
    ''' </summary>
    Public Sub GetInfoUserByGroupID(ByVal lngUserGroupID As Long, ByRef tbluser As DataTable)
        Dim CMD As New SqlCommand
        Dim CN As New SqlConnection
        Dim DA As New SqlDataAdapter
        Dim ds As New DataSet
        CN.ConnectionString = m_Connection.ConnectionString
        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure
        DA.SelectCommand = CMD

        Try
            ds.Tables("tbluser").Clear()

        Catch ex As Exception

        End Try
        CMD.CommandText = "usp_GetInfoUserByGroupID"
        CMD.Parameters.AddWithValue("@FK_GroupID", lngUserGroupID)
        DA.Fill(ds, "tbluser")
        tbluser = ds.Tables("tbluser")

    End Sub

    ''' <summary>
    ''' Same Fill pattern filtered by group and user name. It has no Catch, so it returns True
    ''' whenever it returns at all; a caller must check the row count of tblUser to learn whether
    ''' the user was found.
    ''' </summary>
    Public Function GetInfoUserByGroupIDAndUserName(ByVal lngUserGroupID As Long, ByVal UserName As String, ByRef tblUser As DataTable) As Boolean

        Dim CMD As New SqlCommand

        Dim Cn As New SqlConnection
        Dim DA As New SqlDataAdapter
        Dim ds As New DataSet

        Cn.ConnectionString = m_Connection.ConnectionString
        CMD.Connection = Cn
        CMD.CommandType = CommandType.StoredProcedure
        DA.SelectCommand = CMD
        Try
            ds.Tables("tbluser").Clear()
        Catch ex As Exception

        End Try

        CMD.CommandText = "usp_GetInfoUserByGroupIDAndUserName"
        CMD.Parameters.AddWithValue("@FK_GroupID", lngUserGroupID)
        CMD.Parameters.AddWithValue("@UserName", UserName)
        DA.Fill(ds, "tbluser")
        tblUser = ds.Tables("tbluser")
        Return True

    End Function
    ''' <summary>
    ''' Declared without an As clause, so its result is an Object holding a clsGlobal.ControlResults
    ''' value: FILL_ERROR when the fill fails, SUCCESSFUL otherwise. On failure tblGroup is left as
    ''' the caller passed it.
    ''' </summary>
    Public Function GetUserAndGroup(ByRef tblGroup As DataTable)

        Dim CMD As New SqlCommand

        Dim Cn As New SqlConnection
        Dim DA As New SqlDataAdapter
        Dim ds As New DataSet
        Cn.ConnectionString = m_Connection.ConnectionString
        CMD.Connection = Cn
        CMD.CommandType = CommandType.StoredProcedure
        DA.SelectCommand = CMD
        Try
            CMD.CommandText = "usp_GetUserAndGroup"
            Try
                ds.Tables("GetUserAndGroup").Clear()
            Catch ex As Exception

            End Try
            DA.Fill(ds, "GetUserAndGroup")

            tblGroup = ds.Tables("GetUserAndGroup")

        Catch ex As Exception

            Return clsGlobal.ControlResults.FILL_ERROR

        End Try
        Return clsGlobal.ControlResults.SUCCESSFUL

    End Function
    ''' <summary>
    ''' Status is True only when Open succeeds with the connection string from GetRegKey. The
    ''' connection is closed again once it has opened.
    ''' </summary>
    Public Sub Connection_Open(ByRef Status As Boolean)
        Status = False
        Dim cn As New SqlConnection
        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        Try
            cn.Open()
            Status = True
            cn.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends the WMOCode column of each returned station row to the caller's list without
    ''' clearing it first, so three station rows add three strings and a second call adds them
    ''' again. The function has no Return and yields Nothing; a failure is logged and keeps any
    ''' codes already appended.
    ''' </summary>
    Public Function usp_GetStationWMOCodeForDailyGenerateService(ByRef WMOCode As List(Of String))
        Dim tblStations As New DataTable

        Dim DA As New SqlDataAdapter()
        Dim cnGetWMOCode As New SqlConnection()
        cnGetWMOCode.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        Dim ds As New DataSet
        Dim cmdGetWMOCode As New SqlCommand
        cmdGetWMOCode.Connection = cnGetWMOCode
        cmdGetWMOCode.CommandType = CommandType.StoredProcedure
        DA.SelectCommand = cmdGetWMOCode
        Try
            cmdGetWMOCode.CommandText = "usp_GetStationWMOCodeForDailyGenerateService"

            Try
                ds.Tables("usp_GetStationWMOCodeForDailyGenerateService").Clear()
            Catch ex As Exception

            End Try

            DA.Fill(ds, "usp_GetStationWMOCodeForDailyGenerateService")
            tblStations = ds.Tables("usp_GetStationWMOCodeForDailyGenerateService")
            For i = 0 To tblStations.Rows.Count - 1

                ' Each value converts implicitly to String; a DBNull WMOCode throws and ends the
                ' loop through the outer Catch.
                WMOCode.Add(tblStations.Rows(i)("WMOCode"))
            Next
        Catch ex As Exception
            WriteSLogs(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns radiation rows for one station between the two times through the ByRef table,
    ''' reading tblFRC when My.Settings.Type is Server and tblSampling otherwise. Errors are
    ''' swallowed without logging, leaving tblSensors unchanged, and the untyped function yields
    ''' Nothing.
    ''' </summary>
    Public Function usp_tblsampling_Radiation(ByRef tblSensors As DataTable, ByVal WMOCode As String,
     ByVal StartDateTime As Date, ByVal EndDateTime As Date)
        Dim DA As New SqlDataAdapter()
        Dim cn As New SqlConnection()
        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        Dim ds As New DataSet
        Dim cmd As New SqlCommand
        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        DA.SelectCommand = cmd
        Try
            If My.Settings.Type = "Server" Then
                cmd.CommandText = "usp_tblFRC_GetRadiation"

            Else
                cmd.CommandText = "usp_tblSampling_GetRadiation"
            End If

            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            ' Both times travel as strings in year, month, day, hour, minute order with seconds
            ' dropped; in a .NET custom format the '/' becomes the current culture's date
            ' separator.
            cmd.Parameters.AddWithValue("@StartDateTime", Format(StartDateTime, "yyyy/MM/dd HH:mm"))
            cmd.Parameters.AddWithValue("@EndDateTime", Format(EndDateTime, "yyyy/MM/dd HH:mm"))
            Try
                ds.Tables("usp_tblsampling_Radiation").Clear()
            Catch ex As Exception

            End Try
            DA.Fill(ds, "usp_tblsampling_Radiation")
            tblSensors = ds.Tables("usp_tblsampling_Radiation")
        Catch ex As Exception


        End Try
    End Function
    ''' <summary>
    ''' Gives the latest sample time stored for the station, or a fixed fallback date when the
    ''' procedure returns NULL, returns no row, or fails. Each ExecuteScalar call below runs the
    ''' procedure again, so the DBNull test, the Nothing test and the assigned value come from
    ''' separate executions.
    ''' </summary>
    Public Sub GetlastdataTimeInsampling(ByRef dt As Date, ByVal WmoCode As String)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand

        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        cmd.Connection = cn
        ' Open is outside the Try, so a connection failure propagates to the caller instead of
        ' producing the fallback date.
        cn.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_GetLastSampleDateTimebyWMOCode"
        cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
        Try

            If Not IsDBNull(cmd.ExecuteScalar()) Then
                If cmd.ExecuteScalar() = Nothing Then
                    dt = CDate("2000/01/01 00:00")
                Else
                    dt = cmd.ExecuteScalar()
                End If
            Else
                dt = CDate("2000/01/01 00:00")
            End If
            ' The result is logged on the fallback path too, so the log shows the fallback date
            ' when the station has no data.
            WriteSLogs("usp_GetLastSampleDateTimebyWMOCode result" & dt.ToString())


        Catch ex As Exception
            dt = CDate("2000/01/01 00:00")
            WriteSLogs("usp_GetLastSampleDateTimebyWMOCode" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Same as GetlastdataTimeInsampling but reads the latest FRC time through
    ''' usp_GetLastFRCDateTimebyWMOCode, with the same fallback date; Open is likewise outside the
    ''' Try.
    ''' </summary>
    Public Sub GetlastdataTimeInFRC(ByRef dt As Date, ByVal WmoCode As String)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand

        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        cmd.Connection = cn
        cn.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_GetLastFRCDateTimebyWMOCode"
        cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
        Try

            If Not IsDBNull(cmd.ExecuteScalar()) Then
                If cmd.ExecuteScalar() = Nothing Then
                    dt = CDate("2000/01/01 00:00")
                Else
                    dt = cmd.ExecuteScalar()
                End If
            Else
                dt = CDate("2000/01/01 00:00")
            End If
            WriteSLogs("usp_GetLastSampleDateTimebyWMOCode result" & dt.ToString())


        Catch ex As Exception
            dt = CDate("2000/01/01 00:00")
            WriteSLogs("usp_GetLastSampleDateTimebyWMOCode" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Same pattern for the last date usp_tblDaily_GetlastDateThatIsComplete reports; callers get
    ''' the fixed fallback date when the procedure gives none or fails.
    ''' </summary>
    Public Sub GetlastDateThatIsCompleteIntblDaily(ByRef dt As Date, ByVal WmoCode As String)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand

        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        cmd.Connection = cn
        cn.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_tblDaily_GetlastDateThatIsComplete"
        cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
        Try

            If Not IsDBNull(cmd.ExecuteScalar()) Then

                If cmd.ExecuteScalar() = Nothing Then
                    dt = CDate("2000/01/01 00:00")
                Else
                    dt = cmd.ExecuteScalar()
                End If
            Else
                dt = CDate("2000/01/01 00:00")
            End If
            WriteSLogs("usp_tblDaily_GetlastDateThatIsComplete result" & dt.ToString())

        Catch ex As Exception
            dt = CDate("2000/01/01 00:00")
            WriteSLogs("GetlastDateThatIsCompleteIntblDaily" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Counts daily rows for the station on the given date and reports True for any count above
    ''' zero. A no-row result converts to 0 and gives False; a DBNull or non-numeric scalar fails
    ''' the Integer conversion and the Catch gives False; a failure at Open propagates.
    ''' </summary>
    Public Function IsDateExist(ByVal dt As String, ByVal WmoCode As String) As Boolean
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand

        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        cmd.Connection = cn
        cn.Open()
        cmd.CommandType = CommandType.StoredProcedure

        ' Dashes become slashes before the string is sent, so a date written with dashes reaches
        ' the procedure in the same slash form the Format patterns in this class produce.
        dt = dt.Replace("-", "/")
        WriteSLogs("dt" & dt)

        cmd.CommandText = "usp_tblDaily_IsDayExist"
        cmd.Parameters.AddWithValue("@strDate", dt)
        cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
        Dim DateCount As Integer
        Try

            DateCount = cmd.ExecuteScalar()
            If (DateCount > 0) Then
                IsDateExist = True
            Else
                IsDateExist = False
            End If

        Catch ex As Exception
            IsDateExist = False
            WriteSLogs("GetlastDateThatIsCompleteIntblDaily" & ex.Message)

        Finally
            cn.Close()
        End Try

        ' The function name doubles as the result variable, so this logs the value set in the Try
        ' or the Catch.
        WriteSLogs("IsDateExist" & IsDateExist)


    End Function
    ''' <summary>
    ''' Writes one daily summary from row 0 of tblInsert, sending every measured column plus
    ''' ISComplete. The caller must supply each named column; a missing one throws, and any error is
    ''' logged and swallowed, so the caller gets no signal of failure.
    ''' </summary>
    Public Sub InsertINtotblDaily(ByVal tblInsert As DataTable)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Try
            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_tblDaily_Insert"
            ' Only row 0 is read; further rows in the table are ignored.
            cmd.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            WriteSLogs("date time " & tblInsert.Rows(0).Item("DateTimeMilady"))
            WriteSLogs("WMOCode" & tblInsert.Rows(0).Item("WMOCode"))
            cmd.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            cmd.Parameters.AddWithValue("@AirTemperatureMax", tblInsert.Rows(0).Item("AirTemperatureMax"))
            cmd.Parameters.AddWithValue("@AirTemperatureMin", tblInsert.Rows(0).Item("AirTemperatureMin"))
            cmd.Parameters.AddWithValue("@AirTemperatureAvg", tblInsert.Rows(0).Item("AirTemperatureAvg"))
            cmd.Parameters.AddWithValue("@HumidityMin", tblInsert.Rows(0).Item("HumidityMin"))
            cmd.Parameters.AddWithValue("@HumidityMax", tblInsert.Rows(0).Item("HumidityMax"))
            cmd.Parameters.AddWithValue("@HumidityAvg", tblInsert.Rows(0).Item("HumidityAvg"))
            cmd.Parameters.AddWithValue("@RainSum", tblInsert.Rows(0).Item("RainSum"))
            cmd.Parameters.AddWithValue("@Evaporation", tblInsert.Rows(0).Item("Evaporation"))
            cmd.Parameters.AddWithValue("@SunShine", tblInsert.Rows(0).Item("SunShine"))
            cmd.Parameters.AddWithValue("@WSMax", tblInsert.Rows(0).Item("WSMax"))
            cmd.Parameters.AddWithValue("@WDMax", tblInsert.Rows(0).Item("WDMax"))
            cmd.Parameters.AddWithValue("@SurfaceTempMin", tblInsert.Rows(0).Item("SurfaceTempMin"))
            cmd.Parameters.AddWithValue("@SurfaceTempMax", tblInsert.Rows(0).Item("SurfaceTempMax"))
            cmd.Parameters.AddWithValue("@Humidity03", tblInsert.Rows(0).Item("Humidity03"))
            cmd.Parameters.AddWithValue("@Humidity09", tblInsert.Rows(0).Item("Humidity09"))
            cmd.Parameters.AddWithValue("@Humidity15", tblInsert.Rows(0).Item("Humidity15"))
            cmd.Parameters.AddWithValue("@Temperature03", tblInsert.Rows(0).Item("Temperature03"))
            cmd.Parameters.AddWithValue("@Temperature09", tblInsert.Rows(0).Item("Temperature09"))
            cmd.Parameters.AddWithValue("@Temperature15", tblInsert.Rows(0).Item("Temperature15"))

            cmd.Parameters.AddWithValue("@AirPressure03", tblInsert.Rows(0).Item("AirPressure03"))
            cmd.Parameters.AddWithValue("@AirPressure09", tblInsert.Rows(0).Item("AirPressure09"))
            cmd.Parameters.AddWithValue("@AirPressure15", tblInsert.Rows(0).Item("AirPressure15"))
            cmd.Parameters.AddWithValue("@QFF03", tblInsert.Rows(0).Item("QFF03"))
            cmd.Parameters.AddWithValue("@QFF09", tblInsert.Rows(0).Item("QFF09"))
            cmd.Parameters.AddWithValue("@QFF15", tblInsert.Rows(0).Item("QFF15"))

            cmd.Parameters.AddWithValue("@QFFAvg", tblInsert.Rows(0).Item("QFFAvg"))
            cmd.Parameters.AddWithValue("@ISComplete", tblInsert.Rows(0).Item("ISComplete"))
            cmd.Parameters.AddWithValue("@AirPressureAvg", tblInsert.Rows(0).Item("AirPressureAvg"))
            cmd.Parameters.AddWithValue("@WetTemp03", tblInsert.Rows(0).Item("WetTemp03"))
            cmd.Parameters.AddWithValue("@WetTemp09", tblInsert.Rows(0).Item("WetTemp09"))
            cmd.Parameters.AddWithValue("@WetTemp15", tblInsert.Rows(0).Item("WetTemp15"))
            cmd.Parameters.AddWithValue("@DewPoint03", tblInsert.Rows(0).Item("DewPoint03"))
            cmd.Parameters.AddWithValue("@DewPoint09", tblInsert.Rows(0).Item("DewPoint09"))
            cmd.Parameters.AddWithValue("@DewPoint15", tblInsert.Rows(0).Item("DewPoint15"))
            cmd.Parameters.AddWithValue("@SoilTemp5", tblInsert.Rows(0).Item("SoilTemp5"))
            cmd.Parameters.AddWithValue("@SoilTemp10", tblInsert.Rows(0).Item("SoilTemp10"))
            cmd.Parameters.AddWithValue("@SoilTemp20", tblInsert.Rows(0).Item("SoilTemp20"))
            cmd.Parameters.AddWithValue("@SoilTemp50", tblInsert.Rows(0).Item("SoilTemp50"))
            cmd.Parameters.AddWithValue("@SoilTemp100", tblInsert.Rows(0).Item("SoilTemp100"))
            cmd.Parameters.AddWithValue("@SoilTemp30", tblInsert.Rows(0).Item("SoilTemp30"))
            cmd.Parameters.AddWithValue("@WetTempAvg", tblInsert.Rows(0).Item("WetTempAvg"))
            cmd.Parameters.AddWithValue("@DEWPOINTAvg", tblInsert.Rows(0).Item("DEWPOINTAvg"))
            cmd.Parameters.AddWithValue("@Radiation", tblInsert.Rows(0).Item("Radiation"))
            cmd.Parameters.AddWithValue("@WaperPressure", tblInsert.Rows(0).Item("WaperPressure"))
            cmd.Parameters.AddWithValue("@WDPrevailing", tblInsert.Rows(0).Item("WDPrevailing"))
            cmd.Parameters.AddWithValue("@WSPrevailing", tblInsert.Rows(0).Item("WSPrevailing"))
            ' The success message is logged only after ExecuteNonQuery returns without throwing.
            cmd.ExecuteNonQuery()
            WriteSLogs("Inset finish successfully")
        Catch ex As Exception
            WriteSLogs("InsertINtotblDaily" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Rewrites the daily row identified by WMOCode and DateTimeMilady. Unlike the insert it sends
    ''' no RainSum, Evaporation, SunShine, SurfaceTempMin or SurfaceTempMax; those go through the
    ''' four narrower Update_tblDailyUpdate methods below. Errors are logged, not thrown.
    ''' </summary>
    Public Sub Update_tblDaily(ByVal tblInsert As DataTable)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Try

            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_tblDaily_UpdateTable"
            cmd.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            cmd.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            cmd.Parameters.AddWithValue("@AirTemperatureMax", tblInsert.Rows(0).Item("AirTemperatureMax"))
            cmd.Parameters.AddWithValue("@AirTemperatureMin", tblInsert.Rows(0).Item("AirTemperatureMin"))
            cmd.Parameters.AddWithValue("@AirTemperatureAvg", tblInsert.Rows(0).Item("AirTemperatureAvg"))
            cmd.Parameters.AddWithValue("@HumidityMin", tblInsert.Rows(0).Item("HumidityMin"))
            cmd.Parameters.AddWithValue("@HumidityMax", tblInsert.Rows(0).Item("HumidityMax"))
            cmd.Parameters.AddWithValue("@HumidityAvg", tblInsert.Rows(0).Item("HumidityAvg"))
            cmd.Parameters.AddWithValue("@WSMax", tblInsert.Rows(0).Item("WSMax"))
            cmd.Parameters.AddWithValue("@WDMax", tblInsert.Rows(0).Item("WDMax"))
            cmd.Parameters.AddWithValue("@Humidity03", tblInsert.Rows(0).Item("Humidity03"))
            cmd.Parameters.AddWithValue("@Humidity09", tblInsert.Rows(0).Item("Humidity09"))
            cmd.Parameters.AddWithValue("@Humidity15", tblInsert.Rows(0).Item("Humidity15"))
            cmd.Parameters.AddWithValue("@Temperature03", tblInsert.Rows(0).Item("Temperature03"))
            cmd.Parameters.AddWithValue("@Temperature09", tblInsert.Rows(0).Item("Temperature09"))
            cmd.Parameters.AddWithValue("@Temperature15", tblInsert.Rows(0).Item("Temperature15"))

            cmd.Parameters.AddWithValue("@AirPressure03", tblInsert.Rows(0).Item("AirPressure03"))
            cmd.Parameters.AddWithValue("@AirPressure09", tblInsert.Rows(0).Item("AirPressure09"))
            cmd.Parameters.AddWithValue("@AirPressure15", tblInsert.Rows(0).Item("AirPressure15"))
            cmd.Parameters.AddWithValue("@QFF03", tblInsert.Rows(0).Item("QFF03"))
            cmd.Parameters.AddWithValue("@QFF09", tblInsert.Rows(0).Item("QFF09"))
            cmd.Parameters.AddWithValue("@QFF15", tblInsert.Rows(0).Item("QFF15"))
            cmd.Parameters.AddWithValue("@QFFAvg", tblInsert.Rows(0).Item("QFFAvg"))
            cmd.Parameters.AddWithValue("@ISComplete", tblInsert.Rows(0).Item("ISComplete"))
            cmd.Parameters.AddWithValue("@AirPressureAvg", tblInsert.Rows(0).Item("AirPressureAvg"))
            cmd.Parameters.AddWithValue("@WetTemp03", tblInsert.Rows(0).Item("WetTemp03"))
            cmd.Parameters.AddWithValue("@WetTemp09", tblInsert.Rows(0).Item("WetTemp09"))
            cmd.Parameters.AddWithValue("@WetTemp15", tblInsert.Rows(0).Item("WetTemp15"))
            cmd.Parameters.AddWithValue("@DewPoint03", tblInsert.Rows(0).Item("DewPoint03"))
            cmd.Parameters.AddWithValue("@DewPoint09", tblInsert.Rows(0).Item("DewPoint09"))
            cmd.Parameters.AddWithValue("@DewPoint15", tblInsert.Rows(0).Item("DewPoint15"))
            cmd.Parameters.AddWithValue("@SoilTemp5", tblInsert.Rows(0).Item("SoilTemp5"))
            cmd.Parameters.AddWithValue("@SoilTemp10", tblInsert.Rows(0).Item("SoilTemp10"))
            cmd.Parameters.AddWithValue("@SoilTemp20", tblInsert.Rows(0).Item("SoilTemp20"))
            cmd.Parameters.AddWithValue("@SoilTemp50", tblInsert.Rows(0).Item("SoilTemp50"))
            cmd.Parameters.AddWithValue("@SoilTemp100", tblInsert.Rows(0).Item("SoilTemp100"))
            cmd.Parameters.AddWithValue("@SoilTemp30", tblInsert.Rows(0).Item("SoilTemp30"))
            cmd.Parameters.AddWithValue("@WetTempAvg", tblInsert.Rows(0).Item("WetTempAvg"))
            cmd.Parameters.AddWithValue("@DEWPOINTAvg", tblInsert.Rows(0).Item("DEWPOINTAvg"))
            cmd.Parameters.AddWithValue("@Radiation", tblInsert.Rows(0).Item("Radiation"))
            cmd.Parameters.AddWithValue("@WaperPressure", tblInsert.Rows(0).Item("WaperPressure"))
            cmd.Parameters.AddWithValue("@WDPrevailing", tblInsert.Rows(0).Item("WDPrevailing"))
            cmd.Parameters.AddWithValue("@WSPrevailing", tblInsert.Rows(0).Item("WSPrevailing"))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteSLogs("Update_tblDaily" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Sends only the surface temperature minimum and maximum for the daily row keyed by WMOCode
    ''' and DateTimeMilady; errors are logged and swallowed.
    ''' </summary>
    Public Sub Update_tblDailyUpdateSurface(ByVal tblInsert As DataTable)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Try

            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_tblDaily_UpdateTable_SurfaceTemp"
            cmd.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            cmd.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            cmd.Parameters.AddWithValue("@SurfaceTempMin", tblInsert.Rows(0).Item("SurfaceTempMin"))
            cmd.Parameters.AddWithValue("@SurfaceTempMax", tblInsert.Rows(0).Item("SurfaceTempMax"))

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteSLogs("Update_tblDailyUpdateSurface" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Same narrow update for RainSum alone.
    ''' </summary>
    Public Sub Update_tblDailyUpdateRain(ByVal tblInsert As DataTable)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Try

            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_tblDaily_UpdateTable_Rain"
            cmd.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            cmd.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            cmd.Parameters.AddWithValue("@RainSum", tblInsert.Rows(0).Item("RainSum"))

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteSLogs("Update_tblDailyUpdateRain" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Same narrow update for Evaporation alone.
    ''' </summary>
    Public Sub Update_tblDailyUpdateEvaporation(ByVal tblInsert As DataTable)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Try

            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_tblDaily_UpdateTable_Evaporation"
            cmd.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            cmd.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            cmd.Parameters.AddWithValue("@Evaporation", tblInsert.Rows(0).Item("Evaporation"))

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteSLogs("Update_tblDailyUpdateEvaporation" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Same narrow update for SunShine alone; errors are logged and swallowed.
    ''' </summary>
    Public Sub Update_tblDailyUpdateSunShine(ByVal tblInsert As DataTable)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Try

            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_tblDaily_UpdateTable_SunShine"
            cmd.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            cmd.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            cmd.Parameters.AddWithValue("@SunShine", tblInsert.Rows(0).Item("SunShine"))

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteSLogs("Update_tblDailyUpdateEvaporation" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Gives the station's rain total for the calendar day of dt, from tblFRC when My.Settings.Type
    ''' is Server and from tblSampling otherwise; only year, month and day are sent, so the time
    ''' part of dt is dropped. 99999 means no value and is returned for a NULL result or any error
    ''' after Open.
    ''' </summary>
    Public Sub GetRainSum(ByRef RainSum As Single, ByVal dt As Date, ByVal Wmocode As String)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand

        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        cmd.Connection = cn
        cn.Open()
        cmd.CommandType = CommandType.StoredProcedure

        If My.Settings.Type = "Server" Then
            cmd.CommandText = "usp_tblFRC_GetRainSum"
            cmd.Parameters.AddWithValue("@frcDate", Format(dt, "yyyy/MM/dd"))
        Else
            cmd.CommandText = "usp_tblSampling_GetRainSum"
            cmd.Parameters.AddWithValue("@SampleDate", Format(dt, "yyyy/MM/dd"))
        End If
        cmd.Parameters.AddWithValue("@WMOCode", Wmocode)
        Try

            ' A no-row result is Nothing, not DBNull, so it skips this branch and converts to
            ' Single as 0. The procedure runs up to three times on the success path.
            If IsDBNull(cmd.ExecuteScalar()) Then
                RainSum = 99999
            Else
                WriteSLogs("R" & cmd.ExecuteScalar().ToString())
                RainSum = cmd.ExecuteScalar()
            End If

        Catch ex As Exception
            RainSum = 99999
            WriteSLogs("GetRainSum" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Fills tblSensorValue with the aggregate values for dt and the station. Here the source
    ''' follows My.Settings.GenerateFromSampling rather than My.Settings.Type: True uses
    ''' tblSampling, False uses tblFRC, and the date parameter name changes with it. Errors are
    ''' logged and leave the caller's table unchanged.
    ''' </summary>
    Public Sub GetDailyAggregateparameter(ByRef tblSensorValue As DataTable, ByVal Dt As Date, ByVal WmoCode As String)
        Dim cn As New SqlConnection
        Try
            Dim cmd As New SqlCommand
            Dim da As New SqlDataAdapter()
            Dim ds As New DataSet
            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            ' CommandTimeout 0 lets the aggregate query run with no time limit.
            cmd.CommandTimeout = 0
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            If My.Settings.GenerateFromSampling = True Then
                cmd.CommandText = "usp_tblSampling_GetAggrigateParameters"
                cmd.Parameters.AddWithValue("@SampleDateTime", Dt)
                cmd.Parameters.AddWithValue("@WMOCode", WmoCode)

            Else
                cmd.CommandText = "usp_tblFRC_GetAggrigateParameters"
                cmd.Parameters.AddWithValue("@FRCDateTime", Dt)
                cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
            End If
            da.SelectCommand = cmd
            ' The connection is already open, so Fill leaves it open and the Finally closes it.
            da.Fill(ds, "tblSensorValue")


            tblSensorValue = ds.Tables("tblSensorValue")


        Catch ex As Exception

            WriteSLogs("GetDailyAggregateparameter" & ex.Message)
        Finally
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Runs usp_tblDaily_Delete with no parameters, so which rows go is decided entirely by the
    ''' procedure. Open sits before the Try, so connection failures propagate; execution errors are
    ''' logged.
    ''' </summary>
    Public Sub DeletfromtblDaily()
        Dim cn As New SqlConnection()
        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        Dim cmd As New SqlCommand
        cmd.Connection = cn

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 0
        cn.Open()
        Try

            cmd.CommandText = "usp_tblDaily_Delete"

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            WriteSLogs("DeletfromtblDaily " & ex.Message)

        Finally
            cn.Close()
        End Try
    End Sub
    Public Sub deletfromtblFrc(ByVal DateTime As String)
        Dim cn As New SqlConnection()
        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        Dim cmd As New SqlCommand
        cmd.Connection = cn

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 0
        cn.Open()
        Try
            cmd.CommandText = "usp_tblFRC_Delete"
            cmd.Parameters.AddWithValue("@FRCDateTime", DateTime)
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            WriteSLogs("deletfromtblFrc " & ex.Message)

        Finally
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Finds the first stored time for the station in tblSampling or tblFRC, chosen by
    ''' My.Settings.GenerateFromSampling, and returns the day before it. NULL, no row or an error
    ''' after Open give the fixed fallback date instead.
    ''' </summary>
    Public Sub GetStartTimeForGeneratingDailyrep(ByRef dt As Date, ByVal WmoCode As String)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand

        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        WriteSLogs(WmoCode)

        cmd.Connection = cn
        cn.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 0
        If My.Settings.GenerateFromSampling = True Then
            cmd.CommandText = "usp_tblSampling_GetFirstTime"
            cmd.Parameters.AddWithValue("@WMOCode", WmoCode)

        Else
            cmd.CommandText = "usp_tblFRC_GetFirstTime"
            cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
        End If


        Try

            If Not IsDBNull(cmd.ExecuteScalar()) Then
                If cmd.ExecuteScalar() = Nothing Then
                    dt = CDate("2000/01/01 00:00")

                Else
                    dt = cmd.ExecuteScalar()
                    ' Example: a first time of 06:10 on some day returns 06:10 on the previous
                    ' day; the time of day is kept.
                    dt = dt.AddDays(-1)
                End If
            Else
                dt = CDate("2000/01/01 00:00")
                ' Log tag marking the NULL branch; the Catch below writes a second tag.
                WriteSLogs("frc 3")
            End If

        Catch ex As Exception
            dt = CDate("2000/01/01 00:00:00")
            WriteSLogs("GetFirtdataTimeInDatabase" & ex.Message)
            WriteSLogs("frc 4")

        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Gives the station's sunshine for dt from tblSampling or tblFRC per
    ''' My.Settings.GenerateFromSampling, dividing the procedure's value by 60 and rounding to one
    ''' decimal. NULL, an empty result, no row or any error after Open give 99999.
    ''' </summary>
    Public Sub GetSunShine(ByRef SunShine As Single, ByVal dt As Date, ByVal wmocode As String)

        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand

        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        cmd.Connection = cn
        cn.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = 0
        If My.Settings.GenerateFromSampling = True Then
            cmd.CommandText = "usp_tblSampling_GetSunShine"
            cmd.Parameters.AddWithValue("@SampleDateTime", dt)
            cmd.Parameters.AddWithValue("@WMOCode", wmocode)
        Else
            cmd.CommandText = "usp_tblFRC_GetSunShine"
            cmd.Parameters.AddWithValue("@FRCDateTime", dt)
            cmd.Parameters.AddWithValue("@WMOCode", wmocode)
        End If

        Try
            Dim MaxSunShine As Single
            If IsDBNull(cmd.ExecuteScalar()) Then
                SunShine = 99999
            Else
                ' A no-row result is Nothing, and CStr(Nothing) is "", so that case lands here
                ' with 99999.
                If CStr(cmd.ExecuteScalar()) = "" Then
                    WriteSLogs("SunShine " & cmd.ExecuteScalar())
                    SunShine = 99999
                Else
                    MaxSunShine = cmd.ExecuteScalar
                    WriteSLogs("SunShine0" & MaxSunShine)
                    ' Example: a stored value of 450 becomes 450 / 60 = 7.5, and 455 becomes 7.583
                    ' rounded to 7.6.
                    SunShine = Math.Round(MaxSunShine / 60, 1)
                    WriteSLogs("SunShine1" & SunShine)

                End If

            End If


        Catch ex As Exception
            SunShine = 99999
            WriteSLogs("GetSunShine" & ex.Message)

        Finally
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Estimates today's sunshine hours for one station from paired diffuse and total radiation
    ''' rows, using the station's coordinates and the current time to find the sun's altitude for
    ''' each row. The function has no As clause, so it returns a Double on success and the string
    ''' "-" when an error escapes the per-row handlers.
    ''' </summary>
    Public Function SUNSHINE1(ByVal wmocode As String)
        Dim tbl As New DataTable
        Dim Longitude As String
        Dim Latitude As String
        Dim tblStationInfo As New DataTable
        Try

            GetStationInfo_Load(tblStationInfo)
            Dim X As Integer
            Dim DiffusedValue As Double
            Dim RadiationValue As Double
            Dim cmbloggerlogs As Double
            Dim SunshineSeconds As Double
            ' Coordinates are kept as strings and converted to Double implicitly inside the angle
            ' formulas; a station table with no rows throws here and the function returns "-".
            Longitude = tblStationInfo.Rows(0).Item("GPSLongitude")
            Latitude = tblStationInfo.Rows(0).Item("GPSLatitude")
            ' Requests today's rows from just after midnight up to the current moment; the strings
            ' keep the two spaces between date and time exactly as formatted here.
            usp_tblSampling_Radiation_Diffuse(tbl, wmocode, Format(Now, "yyyy/MM/dd  00:00:01"), Format(Now, "yyyy/MM/dd  HH:mm:ss"))

            For X = 0 To tbl.Rows.Count - 1

                ' Rows where either Diffused or Radiation is empty are skipped and add nothing to
                ' SunshineSeconds.
                If tbl.Rows(X)("Diffused").ToString = "" Or tbl.Rows(X)("Radiation").ToString = "" Then


                Else


                    ' These conversions sit outside the inner Try, so a value that is neither
                    ' empty nor numeric throws to the outer Catch and ends the whole calculation
                    ' with "-".
                    DiffusedValue = tbl.Rows(X)("Diffused")
                    RadiationValue = tbl.Rows(X)("Radiation")
                    ' cmbloggerlogs is read once for each qualifying row and is the amount each
                    ' row above the threshold adds to SunshineSeconds.
                    cmbloggerlogs = GetRegKey("Software\Lordabex\AWS\Config", "cmbloggerlogs")
                    Dim todayDayofyear As Integer = Now.DayOfYear


                    Dim GMT As String
                    Try
                        ' GMT is a String, so the 3.5 fallback is stored as text and converted
                        ' back to Double when it is added to the hour below.
                        GMT = GetRegKey("Software\Lordabex\AWS\Config", "GMT")
                        If GMT = "" Then
                            GMT = 3.5 ' defult GMT
                        End If
                    Catch ex As Exception
                        GMT = 3.5 ' defult GMT
                    End Try

                    Try


                        ' The day angle, in radians, as the trigonometric functions take it.
                        Dim B1 As Double = 0.9863013698630136 * (todayDayofyear - 81) * Math.PI / 180
                        ' Example: on day 172 the angle is 0.98630 × 91 = 89.75 degrees, so
                        ' Declination is 23.45 × sin(89.75°), about 23.45.
                        Dim Declination As Double = 23.45 * Math.Sin(B1)

                        ' Current clock time in decimal hours plus the GMT offset; 14:30 with GMT
                        ' 3.5 gives 14.5 + 3.5 = 18.
                        Dim LST As Double = ((Now.Hour * 60) + Now.Minute) / 60 + GMT
                        Dim STDMX As Integer = 3
                        ' STDeg is 3 × 15 = 45 degrees; TC below compares it with the station
                        ' longitude at 4 minutes per degree.
                        Dim STDeg As Double = STDMX * 15
                        ' ee has the well-known equation-of-time form in minutes, which is why TC,
                        ' made of minutes, is divided by 60 before being added to the hours.
                        Dim ee As Double = 9.87 * Math.Sin(2 * B1) - (7.53 * Math.Cos(B1)) - 1.5 * Math.Sin(B1)
                        Dim TC As Double = (4 * (STDeg - Longitude)) + ee
                        Dim LST1 As Double = LST + TC / 60
                        ' 15 degrees per hour away from noon: a corrected time of 14 gives an hour
                        ' angle of 30, and 10 gives -30.
                        Dim Hrangle As Double = 15 * (LST1 - 12)
                        ' The sun's altitude, in radians, from the declination, latitude and hour
                        ' angle, each in degrees.
                        Dim Rad As Double = Math.PI / 180
                        Dim SunAlt As Double = Math.Asin(Math.Sin(Declination * Rad) * Math.Sin(Latitude * Rad) + Math.Cos(Declination * Rad) * Math.Cos(Latitude * Rad) * Math.Cos(Hrangle * Rad))
                        ' The non-diffuse part of the radiation divided by the sine of the
                        ' altitude; for example 500 minus 100 with the sun at 30 degrees gives 400
                        ' / 0.5 = 800. Any exception in this block is swallowed, so that row adds
                        ' nothing.
                        Dim sunshine As Double = Math.Round((RadiationValue - DiffusedValue) / Math.Sin(SunAlt), 2)
                        ' Only rows whose computed value is above 120 add cmbloggerlogs to
                        ' SunshineSeconds. Rows at or below 120 add nothing.
                        If sunshine > 120 Then
                            SunshineSeconds = SunshineSeconds + cmbloggerlogs


                        ElseIf sunshine <= 120 Then

                            SunshineSeconds = SunshineSeconds + 0


                        End If


                    Catch ex As Exception

                    End Try


                End If


            Next

            ' The accumulated SunshineSeconds is divided by 3600 and rounded to 3 places. For
            ' example, 150 qualifying rows with cmbloggerlogs 60 give 9000 / 3600 = 2.5.
            Return Math.Round(SunshineSeconds / 3600, 3)


        Catch ex As Exception
            ' Errors outside the per-row Try, such as no station row or a non-numeric
            ' cmbloggerlogs value, return the string "-" in place of a number.
            Return "-"

        End Try


    End Function
    ''' <summary>
    ''' Loads the station-info rows into the ByRef table through usp_GetStationInfo_Load using the
    ''' constructor's connection string. Errors are swallowed without logging, leaving the caller's
    ''' table as it was, which for SUNSHINE1 is an empty table.
    ''' </summary>
    Public Sub GetStationInfo_Load(ByRef tblStation As DataTable)
        Dim CMD As New SqlCommand

        Dim CN As New SqlConnection
        Dim DA As New SqlDataAdapter
        Dim ds As New DataSet

        CN.ConnectionString = m_Connection.ConnectionString
        CMD.Connection = CN
        CMD.CommandType = CommandType.StoredProcedure
        CMD.CommandText = "usp_GetStationInfo_Load"
        DA.SelectCommand = CMD
        CMD.CommandTimeout = 0
        Try
            Try
                ds.Tables("usp_GetStationInfo_Load").Clear()
            Catch ex As Exception

            End Try
            DA.Fill(ds, "usp_GetStationInfo_Load")
            tblStation = ds.Tables("usp_GetStationInfo_Load")
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Fills tblSensors with diffuse and total radiation rows between two caller-formatted time
    ''' strings, from tblFRC when My.Settings.Type is Server and from tblSampling otherwise. Returns
    ''' FILL_ERROR or SUCCESSFUL from clsGlobal.ControlResults as an Object; SUNSHINE1 ignores this
    ''' result and relies on the table's rows.
    ''' </summary>
    Public Function usp_tblSampling_Radiation_Diffuse(ByRef tblSensors As DataTable, ByVal WMOCode As String,
     ByVal StartDateTime As String, ByVal EndDateTime As String)
        Dim DA As New SqlDataAdapter()
        Dim cn As New SqlConnection()
        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        Dim ds As New DataSet
        Dim cmd As New SqlCommand
        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        DA.SelectCommand = cmd

        Try
            If My.Settings.Type = "Server" Then
                cmd.CommandText = "usp_TblFRC_Radiation_Diffuse"

            Else
                cmd.CommandText = "usp_tblSampling_Radiation_Diffuse"
            End If

            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            cmd.Parameters.AddWithValue("@StartDateTime", StartDateTime)
            cmd.Parameters.AddWithValue("@EndDateTime", EndDateTime)
            cmd.CommandTimeout = 0
            Try
                ds.Tables("usp_tblSampling_Radiation_Diffuse").Clear()
            Catch ex As Exception

            End Try
            DA.Fill(ds, "usp_tblSampling_Radiation_Diffuse")

            tblSensors = ds.Tables("usp_tblSampling_Radiation_Diffuse")
        Catch ex As Exception
            Return clsGlobal.ControlResults.FILL_ERROR
        End Try
        Return clsGlobal.ControlResults.SUCCESSFUL
    End Function
    ''' <summary>
    ''' Gives the station's minimum temperature for the date string, from tblSampling or tblFRC per
    ''' My.Settings.GenerateFromSampling. NULL, no row, an empty string or any error give 99999;
    ''' otherwise the scalar is converted to Single.
    ''' </summary>
    Public Sub GetMintemp(ByRef Min As Single, ByVal dt As String, ByVal WmoCode As String)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Try
            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 0
            WriteSLogs("dt" & dt)
            WriteSLogs("WmoCode" & WmoCode)

            If My.Settings.GenerateFromSampling = True Then

                cmd.CommandText = "usp_tblSampling_GetMinTemp"
                cmd.Parameters.AddWithValue("@SampleDate", dt)
                cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
            Else
                cmd.CommandText = "usp_tblFRC_GetMinTemp"
                cmd.Parameters.AddWithValue("@FRCDate", dt)
                cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
            End If

            ' The procedure is executed again for each ExecuteScalar call in this block, four
            ' times on the success path.
            If IsDBNull(cmd.ExecuteScalar()) Then
                Min = 99999

            Else
                If CStr(cmd.ExecuteScalar()) = "" Then
                    WriteSLogs("Min " & cmd.ExecuteScalar())
                    Min = 99999
                Else
                    WriteSLogs("Min 1 " & cmd.ExecuteScalar())
                    Min = cmd.ExecuteScalar()

                End If


            End If

        Catch ex As Exception
            Min = 99999
            WriteSLogs("GetMintemp" & ex.Message)
        Finally
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Mirror of GetMintemp for the maximum, using the GetmaxTemp procedures and the same 99999
    ''' rules.
    ''' </summary>
    Public Sub GetMaxtemp(ByRef max As Single, ByVal dt As String, ByVal WmoCode As String)
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Try
            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")

            cmd.Connection = cn
            cn.Open()
            cmd.CommandTimeout = 0
            cmd.CommandType = CommandType.StoredProcedure
            If My.Settings.GenerateFromSampling = True Then

                cmd.CommandText = "usp_tblSampling_GetmaxTemp"
                cmd.Parameters.AddWithValue("@SampleDate", dt)
                cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
            Else
                cmd.CommandText = "usp_tblFRC_GetmaxTemp"
                cmd.Parameters.AddWithValue("@FRCDate", dt)
                cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
            End If


            If IsDBNull(cmd.ExecuteScalar()) Then
                max = 99999

            Else
                If CStr(cmd.ExecuteScalar()) = "" Then
                    WriteSLogs("Max " & cmd.ExecuteScalar())
                    max = 99999
                Else
                    WriteSLogs("Max  " & cmd.ExecuteScalar())
                    ' Four executions again on this path; the converted Single is logged after
                    ' assignment.
                    max = cmd.ExecuteScalar()
                    WriteSLogs("Max 2" & max.ToString())
                End If
            End If


        Catch ex As Exception
            max = 99999
            WriteSLogs("GetMaxtemp" & ex.Message)
        Finally
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Gives evaporation for a date string in one of two ways. Without a Water Level sensor at the
    ''' station it reads a stored value from tblSampling or tblFRC per
    ''' My.Settings.GenerateFromSampling; with one, it computes the change in water level between
    ''' two readings a day apart. 99999 means no value.
    ''' </summary>
    Public Sub GetEvaporation(ByRef Evaporation As Single, ByVal dt As String, ByVal WmoCode As String)
        Dim isWaterLevelSensorExist As Boolean

        ' IsExistSensor is called outside any Try, so a database error here propagates to the
        ' caller.
        isWaterLevelSensorExist = IsExistSensor("Water Level", WmoCode)

        Evaporation = 99999
        If isWaterLevelSensorExist = False Then


            Dim cn As New SqlConnection
            Dim cmd As New SqlCommand
            cmd.CommandTimeout = 0
            Try
                cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
                cmd.Connection = cn
                cn.Open()
                cmd.CommandType = CommandType.StoredProcedure
                If My.Settings.GenerateFromSampling = True Then

                    cmd.CommandText = "usp_tblSampling_GetEvaporation"
                    cmd.Parameters.AddWithValue("@SampleDate", dt)

                    cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
                Else
                    cmd.CommandText = "usp_tblFRC_GetEvaporation"
                    cmd.Parameters.AddWithValue("@FRCDate", dt)

                    cmd.Parameters.AddWithValue("@WMOCode", WmoCode)
                End If
                If IsDBNull(cmd.ExecuteScalar()) Then
                    Evaporation = 99999

                Else

                    If CStr(cmd.ExecuteScalar()) = "" Then
                        WriteSLogs("Evaporation " & cmd.ExecuteScalar())
                        Evaporation = 99999
                    Else
                        WriteSLogs("E" & cmd.ExecuteScalar().ToString())
                        Evaporation = cmd.ExecuteScalar()
                    End If

                End If

            Catch ex As Exception
                ' Errors in the stored-value branch set 99999 without logging, unlike the
                ' water-level branch below.
                Evaporation = 99999

            Finally
                cn.Close()
            End Try


        Else
            WriteSLogs("Calculate evaporation start :")
            Try

                Dim dtStartday As String
                Dim dtEndday As String
                Dim tblStartday As New DataTable
                Dim tblEndday As New DataTable

                ' dt must be a date string that CDate can parse once the 05:50:00 time is
                ' appended; both readings are taken at that fixed time of day.
                dtStartday = dt & " 05:50:00"


                usp_tblSamplings_Lambrecht_WaterLevel(tblStartday, CDate(dtStartday))

                WriteSLogs("water level  in " & dtStartday & "is  " & tblStartday.Rows(0)("Value"))

                ' dtEndday holds 05:50 on the day before dt, which makes it the earlier of the two
                ' readings.
                dtEndday = Format(CDate(dtStartday).AddDays(-1), "yyyy/MM/dd HH:mm:ss")
                WriteSLogs("dt2" & dtEndday)
                usp_tblSamplings_Lambrecht_WaterLevel(tblEndday, CDate(dtEndday))


                WriteSLogs("water level  in  " & dtEndday & "is  " & tblEndday.Rows(0)("Value"))
                ' Earlier level minus later level, rounded to three places: 120.500 the day before
                ' and 118.250 on dt give 2.25. An empty result table makes Rows(0) throw, giving
                ' 99999.
                Evaporation = Math.Round(tblEndday.Rows(0)("Value") - tblStartday.Rows(0)("Value"), 3)

                WriteSLogs("Evaporation=" & Evaporation)

            Catch ex As Exception
                Evaporation = 99999

                WriteSLogs("Evaporation2:" & ex.Message)
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Fills tblSensors with the water-level rows for the given time, from the FRC procedure when
    ''' My.Settings.Type is Server and the sampling one otherwise. Errors are logged and leave the
    ''' table as passed, which GetEvaporation then finds empty.
    ''' </summary>
    Public Sub usp_tblSamplings_Lambrecht_WaterLevel(ByRef tblSensors As DataTable, ByVal sampleDate As Date)
        Dim DA As New SqlDataAdapter()
        Dim cn As New SqlConnection()
        cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
        Dim ds As New DataSet
        Dim cmd As New SqlCommand
        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        DA.SelectCommand = cmd
        Try
            If My.Settings.Type = "Server" Then
                cmd.CommandText = "usp_tblFrcs_Lambrecht_WaterLevel"
                cmd.Parameters.AddWithValue("@frcDate", sampleDate)
            Else
                cmd.CommandText = "usp_tblSamplings_Lambrecht_WaterLevel"
                cmd.Parameters.AddWithValue("@sampleDate", sampleDate)
            End If

            Try
                ds.Tables("usp_tblSamplings_Lambrecht_WaterLevel").Clear()
            Catch ex As Exception

            End Try
            DA.Fill(ds, "usp_tblSamplings_Lambrecht_WaterLevel")
            tblSensors = ds.Tables("usp_tblSamplings_Lambrecht_WaterLevel")
        Catch ex As Exception
            WriteSLogs("usp_tblSamplings_Lambrecht_WaterLevel:" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' True when usp_tbljoinSensorType_loggerModule_IsExistSensor returns anything other than
    ''' Nothing for the alias and station; a no-row result gives False. There is no Try, so database
    ''' errors propagate to the caller.
    ''' </summary>
    Public Function IsExistSensor(ByVal aliasname As String, ByVal Wmocode As String) As Boolean
        Dim CMD As New SqlCommand

        Dim CN As New SqlConnection
        Dim Status As Boolean

        CN.ConnectionString = m_Connection.ConnectionString

        CMD.Connection = CN
        CN.Open()
        CMD.CommandType = CommandType.StoredProcedure
        Status = False

        CMD.CommandText = "usp_tbljoinSensorType_loggerModule_IsExistSensor"

        CMD.Parameters.AddWithValue("@aliasname", aliasname)
        CMD.Parameters.AddWithValue("@WMOcode", Wmocode)

        If CMD.ExecuteScalar() = Nothing Then
            Status = False
        Else
            Status = True
        End If
        CN.Close()

        Return Status
    End Function
    ''' <summary>
    ''' Returns the prevailing wind speed and direction for dt from the first row of the tblSampling
    ''' or tblFRC result, chosen by My.Settings.GenerateFromSampling. With no rows, or an error
    ''' before the row is read, both outputs keep the caller's values.
    ''' </summary>
    Public Sub GetWindPrevelling(ByRef WindSpeed As Single, ByRef WindDirection As Single, ByVal dt As Date, ByVal wmocode As String)

        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter()
        Dim ds As New DataSet
        Try
            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 0
            If My.Settings.GenerateFromSampling = True Then


                cmd.CommandText = "usp_tblSampling_WindPreviling"
                cmd.Parameters.AddWithValue("@WMOCode", wmocode)
                cmd.Parameters.AddWithValue("@SampleDateTime", dt)
            Else
                cmd.CommandText = "usp_tblFRC_WindPreviling"
                cmd.Parameters.AddWithValue("@WMOCode", wmocode)
                cmd.Parameters.AddWithValue("@FRCDateTime", dt)

            End If
            da.SelectCommand = cmd
            da.Fill(ds, "tblSensorValue")
            If ds.Tables("tblSensorValue").Rows.Count > 0 Then
                Try
                    WindSpeed = ds.Tables("tblSensorValue").Rows(0).Item("windSpeed")
                Catch ex As Exception
                    WindSpeed = 99999
                    WindDirection = 99999
                    WriteSLogs("GetWindPrevelling" & ex.Message)
                    ' A speed that cannot be read sets both outputs to 99999 and leaves at once,
                    ' so the direction is not tried; the Finally still closes the connection.
                    Exit Sub

                End Try
                Try
                    WindDirection = ds.Tables("tblSensorValue").Rows(0).Item("windDirection")
                Catch ex As Exception
                    WindDirection = 99999
                    ' A direction that cannot be read affects only WindDirection; the speed
                    ' already read stands.
                    WriteSLogs("GetWindPrevelling" & ex.Message)

                End Try
            End If

        Catch ex As Exception

            WriteSLogs("GetWindPrevelling  error" & ex.Message)
        Finally
            cn.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Finds the day's maximum wind speed and its direction. A Server installation reads only
    ''' tblFRC. Otherwise tblSampling is read first and used alone when GenerateFromSampling is
    ''' True; when False, tblFRC is read too and the branches below pick one pair. -1 marks a value
    ''' never found, 99999 one that failed to convert, and a -1 still in an output at the end
    ''' becomes 99999.
    ''' </summary>
    Public Sub GetWindspeedMaxAndDirection(ByRef WindSpeed As Single, ByRef WindDirection As Single, ByVal dt As Date, ByVal wmocode As String)

        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter()
        Dim ds As New DataSet

        ' -1 is the not-found marker: the loops overwrite these only when a row with the matching
        ' SensorAliasName exists.
        Dim WsMAXSfrc As Single = -1
        Dim WsMAXSampling As Single = -1
        Dim WDMAXfrc As Single = -1
        Dim WDMAXSampling As Single = -1
        If My.Settings.Type = "Server" Then
            Try
                ' On this fresh DataSet the table does not exist, so Clear throws and is absorbed;
                ' the following Close on a never-opened connection has no effect.
                ds.Tables("tblSensorValue").Rows.Clear()
            Catch ex As Exception

            End Try
            cn.Close()
            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 0
            cmd.Parameters.Clear()
            cmd.CommandText = "usp_tblFRC_WindSpeedMax"
            cmd.Parameters.AddWithValue("@WMOCode", wmocode)
            ' Only the date part of dt is sent, so the time of day is ignored.
            cmd.Parameters.AddWithValue("@DateTime", Format(dt, "yyyy/MM/dd"))
            da.SelectCommand = cmd
            da.Fill(ds, "tblSensorValue")
            cn.Close()

            If ds.Tables("tblSensorValue").Rows.Count > 0 Then
                For i As Integer = 0 To ds.Tables("tblSensorValue").Rows.Count - 1
                    ' Rows are told apart by SensorAliasName; rows with any other alias are
                    ' skipped, and when several rows share an alias the last one wins.
                    If ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") = "Wind Speed" Then

                        Try
                            WsMAXSfrc = ds.Tables("tblSensorValue").Rows(i).Item("Value")
                        Catch ex As Exception
                            WsMAXSfrc = 99999
                            WDMAXfrc = 99999
                            WriteSLogs("GetWindspeedMaxAndDirection frc" & ex.Message)
                            ' Leaving here skips the assignments below and the final -1 checks, so
                            ' WindSpeed and WindDirection keep the caller's values.
                            Exit Sub

                        End Try
                        WriteSLogs("frc  " & ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") & ds.Tables("tblSensorValue").Rows(i)("Value") & "Time :" & dt.ToString)
                    ElseIf ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") = "Wind Direction" Then
                        Try
                            WDMAXfrc = ds.Tables("tblSensorValue").Rows(i).Item("Value")
                        Catch ex As Exception
                            WDMAXfrc = 99999
                            WriteSLogs("GetWindspeedMaxAndDirection" & ex.Message)

                        End Try

                    End If
                Next
            End If
            WriteSLogs("WsMAXSfrc" & WsMAXSfrc)
            WriteSLogs("WDMAXfrc" & WDMAXfrc)

            WindSpeed = WsMAXSfrc
            WindDirection = WDMAXfrc

        Else


            Try
                cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
                cmd.Connection = cn
                cn.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 0
                cmd.Parameters.Clear()
                cmd.CommandText = "usp_tblSampling_WindSpeedMax"
                cmd.Parameters.AddWithValue("@WMOCode", wmocode)

                cmd.Parameters.AddWithValue("@DateTime", Format(dt, "yyyy/MM/dd"))
                da.SelectCommand = cmd
                da.Fill(ds, "tblSensorValue")

                If ds.Tables("tblSensorValue").Rows.Count > 0 Then
                    For i As Integer = 0 To ds.Tables("tblSensorValue").Rows.Count - 1
                        If ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") = "Wind Speed" Then

                            Try
                                WsMAXSampling = ds.Tables("tblSensorValue").Rows(i).Item("Value")
                            Catch ex As Exception
                                WsMAXSampling = 99999
                                WDMAXSampling = 99999
                                WriteSLogs("GetWindspeedMaxAndDirection sampling" & ex.Message)
                                Exit Sub
                            End Try
                            WriteSLogs("Sampling  " & ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") & ds.Tables("tblSensorValue").Rows(i)("Value") & "Time :" & dt.ToString)
                        ElseIf ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") = "Wind Direction" Then
                            Try
                                WDMAXSampling = ds.Tables("tblSensorValue").Rows(i).Item("Value")
                            Catch ex As Exception
                                WDMAXSampling = 99999
                                WriteSLogs("GetWindspeedMaxAndDirection sampling" & ex.Message)

                            End Try

                        End If
                    Next
                End If

                ' In sampling mode the sampling pair is returned directly; Exit Sub runs the
                ' Finally but skips the -1 checks at the end, so the caller can receive -1 here.
                If My.Settings.GenerateFromSampling = True Then
                    WindSpeed = WsMAXSampling
                    WindDirection = WDMAXSampling

                    Exit Sub
                End If
                If My.Settings.GenerateFromSampling = False Then
                    Try
                        ' Rows.Clear removes the sampling rows so that the second Fill, which adds
                        ' into the same tblSensorValue table, leaves only FRC rows for the loop.
                        ds.Tables("tblSensorValue").Rows.Clear()
                    Catch ex As Exception

                    End Try
                    cn.Close()
                    cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
                    cmd.Connection = cn
                    cn.Open()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 0
                    cmd.Parameters.Clear()
                    cmd.CommandText = "usp_tblFRC_WindSpeedMax"
                    cmd.Parameters.AddWithValue("@WMOCode", wmocode)
                    cmd.Parameters.AddWithValue("@DateTime", Format(dt, "yyyy/MM/dd"))
                    da.SelectCommand = cmd
                    da.Fill(ds, "tblSensorValue")

                    If ds.Tables("tblSensorValue").Rows.Count > 0 Then
                        For i As Integer = 0 To ds.Tables("tblSensorValue").Rows.Count - 1
                            If ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") = "Wind Speed" Then

                                Try
                                    WsMAXSfrc = ds.Tables("tblSensorValue").Rows(i).Item("Value")
                                Catch ex As Exception
                                    WsMAXSfrc = 99999
                                    WDMAXfrc = 99999
                                    WriteSLogs("GetWindspeedMaxAndDirection frc" & ex.Message)
                                    Exit Sub

                                End Try
                                WriteSLogs("frc  " & ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") & ds.Tables("tblSensorValue").Rows(i)("Value") & "Time :" & dt.ToString)
                            ElseIf ds.Tables("tblSensorValue").Rows(i)("SensorAliasName") = "Wind Direction" Then
                                Try
                                    WDMAXfrc = ds.Tables("tblSensorValue").Rows(i).Item("Value")
                                Catch ex As Exception
                                    WDMAXfrc = 99999
                                    WriteSLogs("GetWindspeedMaxAndDirection" & ex.Message)

                                End Try

                            End If
                        Next
                    End If
                End If
                WriteSLogs("WsMAXSfrc" & WsMAXSfrc)
                WriteSLogs("WsMAXSampling" & WDMAXSampling)
                WriteSLogs("WDMAXfrc" & WDMAXfrc)
                WriteSLogs("WdMAXSampling" & WDMAXSampling)
                ' Example: sampling 12.4 with direction 200 against FRC 10.1 with direction 180
                ' takes this first branch and returns 12.4 and 200. If neither source found
                ' anything, all four values are -1, only the equal-speeds branch matches, and both
                ' outputs become -1 before the checks at the end turn them into 99999.
                If WsMAXSampling > WsMAXSfrc And WDMAXSampling <> 99999 Then
                    WindSpeed = WsMAXSampling
                    WindDirection = WDMAXSampling
                ElseIf WsMAXSampling < WsMAXSfrc And WsMAXSfrc <> 99999 Then

                    WindSpeed = WsMAXSfrc
                    WindDirection = WDMAXfrc
                ElseIf WsMAXSfrc = 99999 And WDMAXSampling <> 99999 Then
                    WindSpeed = WsMAXSampling
                    WindDirection = WDMAXSampling
                ElseIf WsMAXSfrc <> 99999 And WDMAXSampling = 99999 Then
                    WindSpeed = WsMAXSfrc
                    WindDirection = WDMAXfrc
                ElseIf WsMAXSampling = WsMAXSfrc And WsMAXSfrc <> 99999 And WsMAXSampling <> 99999 Then
                    WindSpeed = WsMAXSfrc
                    If WDMAXfrc <> 99999 Then
                        WindDirection = WDMAXfrc
                    Else
                        WindDirection = WDMAXSampling
                    End If
                ElseIf WsMAXSfrc = 99999 And WDMAXSampling = 99999 Then
                    WindSpeed = 99999
                    WindDirection = 99999
                End If

            Catch ex As Exception

                WriteSLogs("GetWindspeedMaxAndDirection  error" & ex.Message)
            Finally
                cn.Close()
            End Try
        End If
        ' Turns a remaining -1 not-found marker into the 99999 no-value code the other daily
        ' getters use.
        If WindSpeed = -1 Then

            WindSpeed = 99999
        End If
        If WindDirection = -1 Then

            WindDirection = 99999
        End If
    End Sub
    ''' <summary>
    ''' Fills tblValues with the rows usp_tblSampling_GetSensorValueByDateAndHours or
    ''' usp_tblFRC_GetSensorValueByDateAndHours returns for dt and the station, chosen by
    ''' My.Settings.GenerateFromSampling. Errors are logged and leave the caller's table unchanged.
    ''' </summary>
    Public Sub GetSensorValueByDateatSpesialHours(ByVal dt As Date, ByRef tblValues As DataTable, ByVal wmocode As String)
        Dim cn As New SqlConnection()
        Try
            Dim cmd As New SqlCommand
            Dim da As New SqlDataAdapter()
            Dim ds As New DataSet()

            cn.ConnectionString = GetRegKey("Software\Lordabex\AWS\Config", "ICSDBConnectionString")
            cmd.Connection = cn
            cn.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 0
            If My.Settings.GenerateFromSampling = True Then
                cmd.CommandText = "usp_tblSampling_GetSensorValueByDateAndHours"

                cmd.Parameters.AddWithValue("@SampleDateTime", dt)
                cmd.Parameters.AddWithValue("@WMOCode", wmocode)

            Else
                cmd.CommandText = "usp_tblFRC_GetSensorValueByDateAndHours"
                cmd.Parameters.AddWithValue("@FRCDateTime", dt)
                cmd.Parameters.AddWithValue("@WMOCode", wmocode)

            End If

            cmd.CommandTimeout = 0
            da.SelectCommand = cmd
            da.Fill(ds, "tblSensorValue")
            tblValues = ds.Tables("tblSensorValue")
            ' & binds looser than -, so this logs the row count minus one: 24 rows log
            ' tblValues23.
            WriteSLogs("tblValues" & tblValues.Rows.Count - 1)

        Catch ex As Exception

            WriteSLogs("GetSensorValueByDateatSpesialHours" & ex.Message)
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Every log line from this class, informational or error, goes out only through the DBError
    ''' event; the class writes nothing anywhere itself.
    ''' </summary>
    Public Sub WriteSLogs(ByVal log As String)
        RaiseEvent DBError(log)
    End Sub
End Class

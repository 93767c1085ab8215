Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Groups the data access for users, groups, stations and daily weather records in one class. Each
''' method builds its own SqlConnection from the registry value ICSDBConnectionString, runs one
''' stored procedure, and returns results through its return value or ByRef parameters, so no
''' connection or command outlives a call. The only instance state is AppAdd, which the log writers
''' read. Error handling differs by method: some let exceptions reach the caller, others return
''' False, 0, 3, "-", 99999 or a fallback date, and many only write a log line.
''' </summary>
Public Class clsDataBase
    ''' <summary>
    ''' Registry path under HKEY_LOCAL_MACHINE that GetRegKey opens. The connection string is read
    ''' from here, and so are the cmbloggerlogs and GMT values used by SUNSHINE1.
    ''' </summary>
    Public Const regAdd = "Software\Lordabex\AWS\Config"

    Public Event DBError(ByVal log As String)
    ''' <summary>
    ''' Folder of the running application, set by every constructor. WriteDBLogs appends "\log\DB_"
    ''' plus the month and day to it, so it must be assigned before the first log call.
    ''' </summary>
    Public AppAdd As String

    ''' <summary>
    ''' The connection arguments are not stored. Every method reads the connection string from the
    ''' registry on each call.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        ' AppAdd has to be assigned before WriteDBLogs runs, because the log path is built from
        ' it. If the two lines were swapped, the start line would go to a path that lacks the
        ' application folder.
        AppAdd = My.Application.Info.DirectoryPath

        WriteDBLogs("start")
    End Sub
    ''' <summary>
    ''' This overload does not write the "start" log line.
    ''' </summary>
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, ByVal USERID As String, ByVal Password As String, Optional ByVal TimeOut As Integer = 15)
        AppAdd = My.Application.Info.DirectoryPath
    End Sub

    ''' <summary>
    ''' Like the other overloads, this one ignores the server, source and timeout arguments and only
    ''' sets AppAdd. Unlike the five-argument overload, it writes the start line.
    ''' </summary>
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, Optional ByVal TimeOut As Integer = 15)
        AppAdd = My.Application.Info.DirectoryPath
        WriteDBLogs("start")
    End Sub

    Public Function Login(ByVal UserName As String, ByVal Password As String) As Boolean
        Try
            ' The outcome rests on one scalar from the LoginCheck procedure: the first column of
            ' the first row, converted to String and stored over the local copy of UserName.
            Dim cmd As New SqlCommand("LoginCheck")
            Dim TCon As New SqlConnection
            TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")


            ' The connection is opened before the command is finished, and it is closed only after
            ' the scalar has been read.
            TCon.Open()

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection = TCon
            cmd.Parameters.AddWithValue("@UserName", UserName)
            cmd.Parameters.AddWithValue("@Password", Password)
            Try
                UserName = CType(cmd.ExecuteScalar, String)
            Catch ex As Exception

            End Try
            TCon.Close()

            ' A missing row makes the scalar Nothing, and VB's = treats Nothing as equal to "". A
            ' failed match therefore returns False.
            If UserName = "" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' A missing connection string or a failed Open lands here, so callers see False, the
            ' same result as bad credentials.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the procedure returns at least one row. The reader is closed before the
    ''' connection.
    ''' </summary>
    Public Function ISUserExist(ByVal UserName As String, ByVal GroupID As Long) As Boolean
        ' The connection is opened and the reader created outside the Try. A missing connection
        ' string or a failing procedure therefore throws to the caller instead of returning False,
        ' and only errors raised after the reader exists become False.
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCon.Open()
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TCmd.CommandText = "usp_ISUserExist"
        TCmd.Parameters.AddWithValue("@GroupID", GroupID)
        TCmd.Parameters.AddWithValue("@UserName", UserName)
        Dim tdr As SqlDataReader = TCmd.ExecuteReader()
        Try
            If tdr.HasRows Then
                ' Read moves to the first row, but none of its values are used. HasRows alone
                ' decides the result, so any returned row counts as a match, whatever it contains.
                tdr.Read()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tdr.Close()
            TCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Only the first row is read. The table must have at least one row and every column named
    ''' below. The scalar is returned as Long, and DBNull would throw to the caller.
    ''' </summary>
    Public Function InsertIntotblUser(ByVal tblUser As DataTable) As Long
        ' This method has no Try, so a failed Open, a missing column or a failed insert throws to
        ' the caller.
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCon.Open()
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TCmd.CommandText = "Usp_tblUser_Insert"
        ' Each parameter takes the value of the same-named column in row 0, except @GroupID, which
        ' comes from the FK_GroupID column. A DBNull cell is passed to the procedure as a SQL
        ' NULL.
        TCmd.Parameters.AddWithValue("@UserName", tblUser.Rows(0).Item("UserName"))
        TCmd.Parameters.AddWithValue("@UserPassword", tblUser.Rows(0).Item("UserPassword"))
        TCmd.Parameters.AddWithValue("@UserEmail", tblUser.Rows(0).Item("UserEmail"))
        TCmd.Parameters.AddWithValue("@UserMobile", tblUser.Rows(0).Item("UserMobile"))
        TCmd.Parameters.AddWithValue("@UserTel", tblUser.Rows(0).Item("UserTel"))
        TCmd.Parameters.AddWithValue("@UserIP", tblUser.Rows(0).Item("UserIP"))
        TCmd.Parameters.AddWithValue("@Userport", tblUser.Rows(0).Item("Userport"))
        TCmd.Parameters.AddWithValue("@GroupID", tblUser.Rows(0).Item("FK_GroupID"))
        ' Assigning to the function name sets the return value. The scalar goes through CLng, so a
        ' numeric result such as 12.0 comes back as 12.
        InsertIntotblUser = CLng(TCmd.ExecuteScalar)
        TCon.Close()
    End Function

    Public Sub UpdateIntotblUser(ByVal tblUser As DataTable)
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCon.Open()
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TCmd.CommandText = "usp_tbluser_Update"
        TCmd.Parameters.AddWithValue("@UserName", tblUser.Rows(0).Item("UserName"))
        TCmd.Parameters.AddWithValue("@UserPassword", tblUser.Rows(0).Item("UserPassword"))
        TCmd.Parameters.AddWithValue("@UserEmail", tblUser.Rows(0).Item("UserEmail"))
        TCmd.Parameters.AddWithValue("@UserMobile", tblUser.Rows(0).Item("UserMobile"))
        TCmd.Parameters.AddWithValue("@UserTel", tblUser.Rows(0).Item("UserTel"))
        TCmd.Parameters.AddWithValue("@UserIP", tblUser.Rows(0).Item("UserIP"))
        TCmd.Parameters.AddWithValue("@Userport", tblUser.Rows(0).Item("Userport"))
        TCmd.Parameters.AddWithValue("@UserID", tblUser.Rows(0).Item("UserID"))
        TCmd.ExecuteNonQuery()
        TCon.Close()
    End Sub

    Public Function ISGroupExist(ByVal GroupName As String) As Boolean
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCon.Open()
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TCmd.CommandText = "usp_IsGroupExist"
        TCmd.Parameters.AddWithValue("@GroupName", GroupName)
        Dim tdr As SqlDataReader = TCmd.ExecuteReader()
        Try
            If tdr.HasRows Then
                tdr.Read()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tdr.Close()
            TCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Failure returns 0, the default for Long, because the Catch does not return a value.
    ''' </summary>
    Public Function usp_tblGroupInsert(ByVal tblGroup As DataTable) As Long

        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        ' The connection is opened outside the Try, so a connection failure throws to the caller.
        ' Only a failure of the insert itself, or of the CLng conversion, gives 0.
        TCon.Open()
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TCmd.CommandText = "usp_tblGroupInsert"
        TCmd.Parameters.AddWithValue("@GroupName", tblGroup.Rows(0).Item("GroupName"))
        TCmd.Parameters.AddWithValue("@GroupWelcomeMessage", tblGroup.Rows(0).Item("GroupWelcomeMessage"))
        TCmd.Parameters.AddWithValue("@GroupRights", tblGroup.Rows(0).Item("GroupRights"))
        Try
            Return CLng(TCmd.ExecuteScalar)
        Catch ex As Exception

        Finally
            ' Finally runs after the Return value has been computed, so the connection is closed
            ' on both the success path and the failure path.
            TCon.Close()
        End Try
    End Function

    Public Sub UpdatetblGroup(ByVal tblGroup As DataTable)
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCon.Open()
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TCmd.CommandText = "usp_tblGroup_Update"
        TCmd.Parameters.AddWithValue("@GroupName", tblGroup.Rows(0).Item("GroupName"))
        TCmd.Parameters.AddWithValue("@GroupWelcomeMessage", tblGroup.Rows(0).Item("GroupWelcomeMessage"))
        TCmd.Parameters.AddWithValue("@GroupRights", tblGroup.Rows(0).Item("GroupRights"))
        TCmd.Parameters.AddWithValue("@GroupID", tblGroup.Rows(0).Item("GroupID"))
        TCmd.ExecuteNonQuery()
        TCon.Close()
    End Sub

    ''' <summary>
    ''' The adapter opens the closed connection for Fill and closes it again, so no explicit Open is
    ''' needed.
    ''' </summary>
    Public Sub GetInfoGroupByGroupID(ByVal GroupID As Long, ByRef tblGroup As DataTable)
        ' Reads one group's details into a new DataSet and hands the resulting table back through
        ' tblGroup. Errors from Fill are not caught, and tblGroup is replaced only when Fill
        ' succeeds.
        Dim TCmd As New SqlCommand
        Dim TCon As SqlConnection
        Dim TDA As New SqlDataAdapter
        Dim DS As New DataSet
        TCon = New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TDA.SelectCommand = TCmd
        Try
            ' The DataSet is new, so this table does not exist yet. The Try absorbs the resulting
            ' exception.
            DS.Tables("tblGroup").Clear()
        Catch ex As Exception

        End Try
        ' The command text and parameter are set after the command is attached to the adapter.
        ' This works because the adapter reads SelectCommand only when Fill runs.
        TCmd.CommandText = "usp_GetInfoGroupByGroupID"
        TCmd.Parameters.AddWithValue("@GroupID", GroupID)
        TDA.Fill(DS, "tblGroup")
        ' tblGroup now refers to a table owned by the local DataSet. Any table the caller passed
        ' in is replaced, not refilled.
        tblGroup = DS.Tables("tblGroup")

    End Sub

    Public Sub GetInfoUserByGroupID(ByVal lngUserGroupID As Long, ByRef tbluser As DataTable)
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        Dim TDA As New SqlDataAdapter
        Dim DS As New DataSet
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TDA.SelectCommand = TCmd

        Try
            DS.Tables("tbluser").Clear()
        Catch ex As Exception

        End Try
        TCmd.CommandText = "usp_GetInfoUserByGroupID"
        TCmd.Parameters.AddWithValue("@FK_GroupID", lngUserGroupID)
        TDA.Fill(DS, "tbluser")
        tbluser = DS.Tables("tbluser")
    End Sub

    ''' <summary>
    ''' Looks up rows by group ID plus user name. The result table replaces tblUser, and the return
    ''' value reports whether it holds any row. For example, no match gives an empty table and
    ''' False. Fill errors reach the caller.
    ''' </summary>
    Public Function GetInfoUserByGroupIDAndUserName(ByVal lngUserGroupID As Long, ByVal UserName As String, ByRef tblUser As DataTable) As Boolean
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        Dim TDA As New SqlDataAdapter
        Dim DS As New DataSet
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TDA.SelectCommand = TCmd

        Try
            DS.Tables("tbluser").Clear()
        Catch ex As Exception

        End Try
        TCmd.CommandText = "usp_GetInfoUserByGroupIDAndUserName"
        TCmd.Parameters.AddWithValue("@FK_GroupID", lngUserGroupID)
        TCmd.Parameters.AddWithValue("@UserName", UserName)
        TDA.Fill(DS, "tbluser")
        tblUser = DS.Tables("tbluser")
        Return tblUser.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Untyped return: 0 on success, 3 on failure. tblGroup is changed only on success.
    ''' </summary>
    Public Function GetUserAndGroup(ByRef tblGroup As DataTable)
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        Dim TDA As New SqlDataAdapter
        Dim DS As New DataSet
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TDA.SelectCommand = TCmd
        Try
            ' The procedure takes no parameters, so the table holds every row it returns.
            TCmd.CommandText = "usp_GetUserAndGroup"
            Try
                DS.Tables("GetUserAndGroup").Clear()
            Catch ex As Exception

            End Try
            TDA.Fill(DS, "GetUserAndGroup")
            tblGroup = DS.Tables("GetUserAndGroup")


        Catch ex As Exception
            Return 3
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Reads from HKEY_LOCAL_MACHINE. A missing key or value, or any exception, returns "". The
    ''' caller's connection string is then empty and Open fails later.
    ''' </summary>
    Public Function GetRegKey(ByVal KeyAddress As String, ByVal DataName As String) As Object
        ' Returns Object, so each caller converts the result implicitly. The connection string
        ' lands in a String property, while SUNSHINE1 assigns cmbloggerlogs to a Double and GMT to
        ' a String.
        Try
            Dim reg As Microsoft.Win32.RegistryKey
            reg = Microsoft.Win32.Registry.LocalMachine
            Dim key As Microsoft.Win32.RegistryKey
            ' The key is opened read-only, so an account without write rights to it can still read.
            key = reg.OpenSubKey(KeyAddress)
            ' OpenSubKey gives Nothing when the key path is absent, and this call then throws,
            ' which the Catch turns into "". When the key exists but the value name does not,
            ' GetValue returns Nothing without an exception, so that case returns Nothing, not "".
            Dim Data As Object = key.GetValue(DataName)
            key.Close()
            reg.Close()

            Return Data
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Status is True only when Open succeeds. Any failure, including an empty connection string,
    ''' leaves it False.
    ''' </summary>
    Public Sub Connection_Open(ByRef Status As Boolean)
        Status = False
        Dim TCon As New SqlConnection
        ' GetRegKey catches its own errors, so only Open can fail here. That failure is swallowed
        ' and Status stays False.
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")

        Try
            TCon.Open()
            Status = True
            ' The connection serves only as a probe. It is closed at once and nothing runs on it.
            TCon.Close()
        Catch ex As Exception

        End Try
    End Sub


    'get wmocodes 

    Public Function usp_GetStationWMOCodeForDailyGenerateService(ByRef WMOCode As List(Of String))
        Dim Com As New SqlCommand
        Dim tbl As New DataTable
        Dim TDA As New SqlDataAdapter
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        Dim DS As New DataSet
        Com.Connection = TCon
        Com.CommandType = CommandType.StoredProcedure
        TDA.SelectCommand = Com
        Try
            ' The procedure takes no parameters, so the list receives every code it returns.
            Com.CommandText = "usp_GetStationWMOCodeForDailyGenerateService"

            Try
                DS.Tables("usp_GetStationWMOCodeForDailyGenerateService").Clear()
            Catch ex As Exception

            End Try
            TDA.Fill(DS, "usp_GetStationWMOCodeForDailyGenerateService")
            tbl = DS.Tables("usp_GetStationWMOCodeForDailyGenerateService")
            For i As Integer = 0 To tbl.Rows.Count - 1
                ' Codes are appended to the caller's list without clearing it first. A failure
                ' partway through leaves the rows read so far.
                WMOCode.Add(tbl.Rows(i).Item("WMOCode"))
            Next

        Catch ex As Exception
            ' Errors are logged with the bare exception message, without the method-name prefix
            ' the other methods add.
            WriteSLogs(ex.Message)

        End Try
    End Function

    ' get radiation
    Public Function usp_tblsampling_Radiation(ByRef tblSensors As DataTable, ByVal WMOCode As String, ByVal StartDateTime As Date, ByVal EndDateTime As Date)
        Dim Com As New SqlCommand
        Dim TDA As New SqlDataAdapter
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        Dim DS As New DataSet
        Com.Connection = TCon
        Com.CommandType = CommandType.StoredProcedure
        TDA.SelectCommand = Com
        Try
            Com.CommandText = "usp_tblSampling_GetRadiation"
            Com.Parameters.AddWithValue("@WMOCode", WMOCode)
            ' In a .NET format string "/" is the current culture's date separator and ":" the time
            ' separator. The text sent may therefore not contain slashes, and seconds are dropped.
            Com.Parameters.AddWithValue("@StartDateTime", Format(StartDateTime, "yyyy/MM/dd HH:mm"))
            Com.Parameters.AddWithValue("@EndDateTime", Format(EndDateTime, "yyyy/MM/dd HH:mm"))

            Try
                DS.Tables("usp_tblsampling_Radiation").Clear()
            Catch ex As Exception

            End Try
            ' The connection was never opened here, so the adapter opens it for Fill and closes it
            ' afterwards.
            TDA.Fill(DS, "usp_tblsampling_Radiation")
            tblSensors = DS.Tables("usp_tblsampling_Radiation")
        Catch ex As Exception
            WriteSLogs("usp_tblsampling_Radiation" & ex.Message)
        End Try

    End Function

    ' get lastdate time in tblDaily  
    Public Sub GetlastDateThatIsCompleteIntblDaily(ByRef dt As Date, ByVal WmoCode As String)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        com.Connection = Con
        ' Open sits outside the Try, so a connection failure throws to the caller instead of
        ' producing the fallback date.
        Con.Open()
        com.CommandType = CommandType.StoredProcedure
        com.CommandText = "usp_tblDaily_GetlastDateThatIsComplete"
        com.Parameters.AddWithValue("@WMOCode", WmoCode)

        Try
            ' DBNull, Nothing and an exception all give the same fallback date. Callers cannot
            ' tell "no complete day" from a failure.
            If IsDBNull(com.ExecuteScalar) = False Then
                ' Each ExecuteScalar call runs the procedure again, so a successful lookup
                ' executes it three times. If the data changes between calls, the checks and the
                ' returned value can come from different runs.
                If com.ExecuteScalar = Nothing Then
                    ' Each branch parses the same literal with CDate, so every fallback path
                    ' yields the identical instant.
                    dt = CDate("2000/01/01 00:00")
                Else

                    ' CDate accepts a Date or text it can parse. Any other value throws into the
                    ' Catch and gives the fallback.
                    dt = CDate(com.ExecuteScalar)
                End If
            Else
                dt = CDate("2000/01/01 00:00")
            End If

            ' This line is written for a found date and for the fallback alike, and only the
            ' logged value shows which one occurred.
            WriteSLogs("usp_tblDaily_GetlastDateThatIsComplete result" & dt.ToString)
        Catch ex As Exception
            dt = CDate("2000/01/01 00:00")
            WriteSLogs("GetlastDateThatIsCompleteIntblDaily" & ex.Message)
        End Try
        Con.Close()

    End Sub
    ''' <summary>
    ''' Asks usp_tblDaily_IsDayExist whether a daily row exists for the date text and station. The
    ''' answer is True only when the scalar converts to an integer above 0.
    ''' </summary>
    Public Function IsDateExist(ByVal dt As String, ByVal WmoCode As String) As Boolean

        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        com.Connection = Con
        ' Open is outside the Try, so connection failures throw to the caller.
        Con.Open()
        com.CommandType = CommandType.StoredProcedure
        ' Dashes become slashes before the text reaches the procedure. For example, "yyyy-MM-dd"
        ' text is sent as "yyyy/MM/dd".
        dt = dt.Replace("-", "/")
        WriteSLogs("dt" & dt)
        com.CommandText = "usp_tblDaily_IsDayExist"
        com.Parameters.AddWithValue("@strDate", dt)
        com.Parameters.AddWithValue("@WMOCode", WmoCode)

        Try
            ' No row gives Nothing, which CInt turns into 0, so the result is False. A scalar that
            ' cannot convert throws, and the Catch also gives False. For example, a count of 2
            ' returns True.
            Dim i As Integer = CInt(com.ExecuteScalar)
            If i > 0 Then
                IsDateExist = True
            Else
                IsDateExist = False

            End If
        Catch ex As Exception
            IsDateExist = False
            ' The log prefix names GetlastDateThatIsCompleteIntblDaily, so failures of this method
            ' appear in the log under that label.
            WriteSLogs("GetlastDateThatIsCompleteIntblDaily" & ex.Message)
        End Try
        Con.Close()
        ' The last log line shows the result as "IsDateExistTrue" or "IsDateExistFalse", whichever
        ' path ran.
        WriteSLogs("IsDateExist" & IsDateExist)
    End Function
    ''' <summary>
    ''' Only the first row is used. A missing column throws inside the Try, so nothing is inserted
    ''' and only a log line records it.
    ''' </summary>
    Public Sub InsertINtotblDaily(ByVal tblInsert As DataTable)

        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Try
            ' Unlike the read methods, this one reads the connection string and calls Open inside
            ' the Try. A connection failure is therefore only logged, and the caller gets no
            ' signal.
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            com.Connection = Con
            Con.Open()

            com.CommandType = CommandType.StoredProcedure
            com.CommandText = "usp_tblDaily_Insert"
            com.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))

            ' These two log lines run before the remaining parameters are added. They still appear
            ' when a later column is missing and the insert is skipped.
            WriteSLogs("date time " & tblInsert.Rows(0).Item("DateTimeMilady"))
            WriteSLogs("WMOCode" & tblInsert.Rows(0).Item("WMOCode"))

            com.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            com.Parameters.AddWithValue("@AirTemperatureMax", tblInsert.Rows(0).Item("AirTemperatureMax"))
            com.Parameters.AddWithValue("@AirTemperatureMin", tblInsert.Rows(0).Item("AirTemperatureMin"))
            com.Parameters.AddWithValue("@AirTemperatureAvg", tblInsert.Rows(0).Item("AirTemperatureAvg"))
            com.Parameters.AddWithValue("@HumidityMin", tblInsert.Rows(0).Item("HumidityMin"))
            com.Parameters.AddWithValue("@HumidityMax", tblInsert.Rows(0).Item("HumidityMax"))
            com.Parameters.AddWithValue("@HumidityAvg", tblInsert.Rows(0).Item("HumidityAvg"))
            com.Parameters.AddWithValue("@RainSum", tblInsert.Rows(0).Item("RainSum"))
            com.Parameters.AddWithValue("@Evaporation", tblInsert.Rows(0).Item("Evaporation"))
            com.Parameters.AddWithValue("@SunShine", tblInsert.Rows(0).Item("SunShine"))
            com.Parameters.AddWithValue("@WSMax", tblInsert.Rows(0).Item("WSMax"))
            com.Parameters.AddWithValue("@WDMax", tblInsert.Rows(0).Item("WDMax"))
            com.Parameters.AddWithValue("@SurfaceTempMin", tblInsert.Rows(0).Item("SurfaceTempMin"))
            com.Parameters.AddWithValue("@SurfaceTempMax", tblInsert.Rows(0).Item("SurfaceTempMax"))
            com.Parameters.AddWithValue("@Humidity03", tblInsert.Rows(0).Item("Humidity03"))
            com.Parameters.AddWithValue("@Humidity09", tblInsert.Rows(0).Item("Humidity09"))
            com.Parameters.AddWithValue("@Humidity15", tblInsert.Rows(0).Item("Humidity15"))
            com.Parameters.AddWithValue("@Temperature03", tblInsert.Rows(0).Item("Temperature03"))
            com.Parameters.AddWithValue("@Temperature09", tblInsert.Rows(0).Item("Temperature09"))
            com.Parameters.AddWithValue("@Temperature15", tblInsert.Rows(0).Item("Temperature15"))
            com.Parameters.AddWithValue("@AirPressure03", tblInsert.Rows(0).Item("AirPressure03"))
            com.Parameters.AddWithValue("@AirPressure09", tblInsert.Rows(0).Item("AirPressure09"))
            com.Parameters.AddWithValue("@AirPressure15", tblInsert.Rows(0).Item("AirPressure15"))
            com.Parameters.AddWithValue("@QFF03", tblInsert.Rows(0).Item("QFF03"))
            com.Parameters.AddWithValue("@QFF09", tblInsert.Rows(0).Item("QFF09"))
            com.Parameters.AddWithValue("@QFF15", tblInsert.Rows(0).Item("QFF15"))
            com.Parameters.AddWithValue("@QFFAvg", tblInsert.Rows(0).Item("QFFAvg"))
            com.Parameters.AddWithValue("@ISComplete", tblInsert.Rows(0).Item("ISComplete"))
            com.Parameters.AddWithValue("@AirPressureAvg", tblInsert.Rows(0).Item("AirPressureAvg"))
            com.Parameters.AddWithValue("@WetTemp03", tblInsert.Rows(0).Item("WetTemp03"))
            com.Parameters.AddWithValue("@WetTemp09", tblInsert.Rows(0).Item("WetTemp09"))
            com.Parameters.AddWithValue("@WetTemp15", tblInsert.Rows(0).Item("WetTemp15"))
            com.Parameters.AddWithValue("@DewPoint03", tblInsert.Rows(0).Item("DewPoint03"))
            com.Parameters.AddWithValue("@DewPoint09", tblInsert.Rows(0).Item("DewPoint09"))
            com.Parameters.AddWithValue("@DewPoint15", tblInsert.Rows(0).Item("DewPoint15"))
            com.Parameters.AddWithValue("@SoilTemp5", tblInsert.Rows(0).Item("SoilTemp5"))
            com.Parameters.AddWithValue("@SoilTemp10", tblInsert.Rows(0).Item("SoilTemp10"))
            com.Parameters.AddWithValue("@SoilTemp20", tblInsert.Rows(0).Item("SoilTemp20"))
            com.Parameters.AddWithValue("@SoilTemp50", tblInsert.Rows(0).Item("SoilTemp50"))
            com.Parameters.AddWithValue("@SoilTemp100", tblInsert.Rows(0).Item("SoilTemp100"))
            com.Parameters.AddWithValue("@SoilTemp30", tblInsert.Rows(0).Item("SoilTemp30"))
            com.Parameters.AddWithValue("@WetTempAvg", tblInsert.Rows(0).Item("WetTempAvg"))
            com.Parameters.AddWithValue("@DEWPOINTAvg", tblInsert.Rows(0).Item("DEWPOINTAvg"))
            com.Parameters.AddWithValue("@Radiation", tblInsert.Rows(0).Item("Radiation"))
            com.Parameters.AddWithValue("@WaperPressure", tblInsert.Rows(0).Item("WaperPressure"))
            com.Parameters.AddWithValue("@WDPrevailing", tblInsert.Rows(0).Item("WDPrevailing"))
            com.Parameters.AddWithValue("@WSPrevailing", tblInsert.Rows(0).Item("WSPrevailing"))
            ' The number of affected rows is not checked. The success line is logged whenever no
            ' exception occurs.
            com.ExecuteNonQuery()
            WriteSLogs("Inset finish successfully")

        Catch ex As Exception
            WriteSLogs("InsertINtotblDaily" & ex.Message)
        End Try
        ' Close sits outside the Try and runs on every path. Closing a connection that never
        ' opened does not throw.
        Con.Close()
    End Sub

    ''' <summary>
    ''' RainSum, Evaporation, SunShine and surface temperatures are not part of this update. They
    ''' are written by the separate Update_tblDailyUpdate methods below.
    ''' </summary>
    Public Sub Update_tblDaily(ByVal tblInsert As DataTable)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            com.Connection = Con
            Con.Open()

            com.CommandType = CommandType.StoredProcedure
            com.CommandText = "usp_tblDaily_UpdateTable"
            ' WMOCode and DateTimeMilady come from row 0 like the measurements. A missing column
            ' in row 0 stops the update inside the Try, and only a log line records it.
            com.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            com.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            com.Parameters.AddWithValue("@AirTemperatureMax", tblInsert.Rows(0).Item("AirTemperatureMax"))
            com.Parameters.AddWithValue("@AirTemperatureMin", tblInsert.Rows(0).Item("AirTemperatureMin"))
            com.Parameters.AddWithValue("@AirTemperatureAvg", tblInsert.Rows(0).Item("AirTemperatureAvg"))
            com.Parameters.AddWithValue("@HumidityMin", tblInsert.Rows(0).Item("HumidityMin"))
            com.Parameters.AddWithValue("@HumidityMax", tblInsert.Rows(0).Item("HumidityMax"))
            com.Parameters.AddWithValue("@HumidityAvg", tblInsert.Rows(0).Item("HumidityAvg"))
            com.Parameters.AddWithValue("@WSMax", tblInsert.Rows(0).Item("WSMax"))
            com.Parameters.AddWithValue("@WDMax", tblInsert.Rows(0).Item("WDMax"))
            com.Parameters.AddWithValue("@Humidity03", tblInsert.Rows(0).Item("Humidity03"))
            com.Parameters.AddWithValue("@Humidity09", tblInsert.Rows(0).Item("Humidity09"))
            com.Parameters.AddWithValue("@Humidity15", tblInsert.Rows(0).Item("Humidity15"))
            com.Parameters.AddWithValue("@Temperature03", tblInsert.Rows(0).Item("Temperature03"))
            com.Parameters.AddWithValue("@Temperature09", tblInsert.Rows(0).Item("Temperature09"))
            com.Parameters.AddWithValue("@Temperature15", tblInsert.Rows(0).Item("Temperature15"))
            com.Parameters.AddWithValue("@AirPressure03", tblInsert.Rows(0).Item("AirPressure03"))
            com.Parameters.AddWithValue("@AirPressure09", tblInsert.Rows(0).Item("AirPressure09"))
            com.Parameters.AddWithValue("@AirPressure15", tblInsert.Rows(0).Item("AirPressure15"))
            com.Parameters.AddWithValue("@QFF03", tblInsert.Rows(0).Item("QFF03"))
            com.Parameters.AddWithValue("@QFF09", tblInsert.Rows(0).Item("QFF09"))
            com.Parameters.AddWithValue("@QFF15", tblInsert.Rows(0).Item("QFF15"))
            com.Parameters.AddWithValue("@QFFAvg", tblInsert.Rows(0).Item("QFFAvg"))
            ' ISComplete is sent together with the measurements, so this update also carries that
            ' flag.
            com.Parameters.AddWithValue("@ISComplete", tblInsert.Rows(0).Item("ISComplete"))
            com.Parameters.AddWithValue("@AirPressureAvg", tblInsert.Rows(0).Item("AirPressureAvg"))
            com.Parameters.AddWithValue("@WetTemp03", tblInsert.Rows(0).Item("WetTemp03"))
            com.Parameters.AddWithValue("@WetTemp09", tblInsert.Rows(0).Item("WetTemp09"))
            com.Parameters.AddWithValue("@WetTemp15", tblInsert.Rows(0).Item("WetTemp15"))
            com.Parameters.AddWithValue("@DewPoint03", tblInsert.Rows(0).Item("DewPoint03"))
            com.Parameters.AddWithValue("@DewPoint09", tblInsert.Rows(0).Item("DewPoint09"))
            com.Parameters.AddWithValue("@DewPoint15", tblInsert.Rows(0).Item("DewPoint15"))
            com.Parameters.AddWithValue("@SoilTemp5", tblInsert.Rows(0).Item("SoilTemp5"))
            com.Parameters.AddWithValue("@SoilTemp10", tblInsert.Rows(0).Item("SoilTemp10"))
            com.Parameters.AddWithValue("@SoilTemp20", tblInsert.Rows(0).Item("SoilTemp20"))
            com.Parameters.AddWithValue("@SoilTemp50", tblInsert.Rows(0).Item("SoilTemp50"))
            com.Parameters.AddWithValue("@SoilTemp100", tblInsert.Rows(0).Item("SoilTemp100"))
            com.Parameters.AddWithValue("@SoilTemp30", tblInsert.Rows(0).Item("SoilTemp30"))
            com.Parameters.AddWithValue("@WetTempAvg", tblInsert.Rows(0).Item("WetTempAvg"))
            com.Parameters.AddWithValue("@DEWPOINTAvg", tblInsert.Rows(0).Item("DEWPOINTAvg"))
            com.Parameters.AddWithValue("@Radiation", tblInsert.Rows(0).Item("Radiation"))
            com.Parameters.AddWithValue("@WaperPressure", tblInsert.Rows(0).Item("WaperPressure"))
            com.Parameters.AddWithValue("@WDPrevailing", tblInsert.Rows(0).Item("WDPrevailing"))
            com.Parameters.AddWithValue("@WSPrevailing", tblInsert.Rows(0).Item("WSPrevailing"))
            com.ExecuteNonQuery()

        Catch ex As Exception
            WriteSLogs("Update_tblDaily" & ex.Message)
        End Try
        Con.Close()
    End Sub
    ''' <summary>
    ''' Updates only the surface temperature columns of the row matched by WMOCode and
    ''' DateTimeMilady.
    ''' </summary>
    Public Sub Update_tblDailyUpdateSurface(ByVal tblInsert As DataTable)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            com.Connection = Con
            Con.Open()

            com.CommandType = CommandType.StoredProcedure
            ' Only four parameters are read, so row 0 needs just those four columns, and any other
            ' columns may be absent.
            com.CommandText = "usp_tblDaily_UpdateTable_SurfaceTemp"
            com.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            com.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            com.Parameters.AddWithValue("@SurfaceTempMin", tblInsert.Rows(0).Item("SurfaceTempMin"))
            com.Parameters.AddWithValue("@SurfaceTempMax", tblInsert.Rows(0).Item("SurfaceTempMax"))
            com.ExecuteNonQuery()

        Catch ex As Exception
            WriteSLogs("Update_tblDailyUpdateSurface" & ex.Message)
        End Try
        Con.Close()
    End Sub
    ''' <summary>
    ''' Sends only WMOCode, DateTimeMilady and RainSum from row 0 to usp_tblDaily_UpdateTable_Rain,
    ''' so the table needs only those three columns. Errors are logged under this method's name.
    ''' </summary>
    Public Sub Update_tblDailyUpdateRain(ByVal tblInsert As DataTable)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            com.Connection = Con
            Con.Open()

            com.CommandType = CommandType.StoredProcedure
            com.CommandText = "usp_tblDaily_UpdateTable_Rain"
            com.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            com.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            com.Parameters.AddWithValue("@RainSum", tblInsert.Rows(0).Item("RainSum"))
            com.ExecuteNonQuery()

        Catch ex As Exception
            WriteSLogs("Update_tblDailyUpdateRain" & ex.Message)
        End Try
        Con.Close()
    End Sub

    ''' <summary>
    ''' Uses the same three-column pattern as Update_tblDailyUpdateRain, carrying Evaporation to
    ''' usp_tblDaily_UpdateTable_Evaporation.
    ''' </summary>
    Public Sub Update_tblDailyUpdateEvaporation(ByVal tblInsert As DataTable)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            com.Connection = Con
            Con.Open()

            com.CommandType = CommandType.StoredProcedure
            com.CommandText = "usp_tblDaily_UpdateTable_Evaporation"
            com.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            com.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            com.Parameters.AddWithValue("@Evaporation", tblInsert.Rows(0).Item("Evaporation"))
            com.ExecuteNonQuery()

        Catch ex As Exception
            WriteSLogs("Update_tblDailyUpdateEvaporation" & ex.Message)
        End Try
        Con.Close()
    End Sub
    ''' <summary>
    ''' Uses the same three-column pattern, carrying SunShine to usp_tblDaily_UpdateTable_SunShine.
    ''' The connection is set up inside the Try, so connection failures are only logged.
    ''' </summary>
    Public Sub Update_tblDailyUpdateSunShine(ByVal tblInsert As DataTable)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            com.Connection = Con
            Con.Open()

            com.CommandType = CommandType.StoredProcedure
            com.CommandText = "usp_tblDaily_UpdateTable_SunShine"
            com.Parameters.AddWithValue("@WMOCode", tblInsert.Rows(0).Item("WMOCode"))
            com.Parameters.AddWithValue("@DateTimeMilady", tblInsert.Rows(0).Item("DateTimeMilady"))
            com.Parameters.AddWithValue("@SunShine", tblInsert.Rows(0).Item("SunShine"))
            com.ExecuteNonQuery()

        Catch ex As Exception
            ' The log prefix names the evaporation method, so sunshine update failures appear
            ' under that label.
            WriteSLogs("Update_tblDailyUpdateEvaporation" & ex.Message)
        End Try
        Con.Close()
    End Sub

    ''' <summary>
    ''' Returns the day's rain sum through RainSum. It gives 99999 when the procedure returns DBNull
    ''' or fails after the connection is open.
    ''' </summary>
    Public Sub GetRainSum(ByRef RainSum As Single, ByVal dt As Date, ByVal Wmocode As String)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        com.Connection = Con
        ' Open is outside the Try, so a connection failure throws to the caller rather than
        ' setting 99999.
        Con.Open()

        com.CommandType = CommandType.StoredProcedure
        ' A CommandTimeout of 0 means no time limit, so long aggregations are never cut off by the
        ' client.
        com.CommandTimeout = 0
        com.CommandText = "usp_tblSampling_GetRainSum"
        com.Parameters.AddWithValue("@SampleDate", Format(dt, "yyyy/MM/dd"))
        com.Parameters.AddWithValue("@WMOCode", Wmocode)


        Try

            ' DBNull or an exception gives 99999. Only the date part is sent.
            If IsDBNull(com.ExecuteScalar) = True Then
                RainSum = 99999
            Else
                ' A non-null result runs the procedure three times: once for the DBNull check,
                ' once for this log line and once for the conversion.
                WriteSLogs("R" & com.ExecuteScalar.ToString)
                ' CSng throws on text that is not numeric, and the Catch then sets 99999.
                RainSum = CSng(com.ExecuteScalar)


            End If
        Catch ex As Exception
            RainSum = 99999
            WriteSLogs("GetRainSum" & ex.Message)
        End Try
        Con.Close()
    End Sub

    ''' <summary>
    ''' On failure tblSensorValue keeps whatever the caller passed in. Only a log line records the
    ''' error.
    ''' </summary>
    Public Sub GetDailyAggregateparameter(ByRef tblSensorValue As DataTable, ByVal Dt As DateTime, ByVal WmoCode As String)
        Try

            Dim Com As New SqlCommand
            Dim con As New SqlConnection
            Dim TDA As New SqlDataAdapter
            Dim DS As New DataSet
            con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            ' VB names are not case-sensitive, so com here is the same variable as Com declared
            ' above.
            com.Connection = con
            com.CommandTimeout = 0
            con.Open()
            com.CommandType = CommandType.StoredProcedure
            ' The setting picks both the procedure and the name of its time parameter:
            ' @SampleDateTime in sampling mode, @FRCDateTime in FRC mode.
            If My.Settings.GenerateFromSampling = True Then
                com.CommandText = "usp_tblSampling_GetAggrigateParameters"
                ' The time goes as a DateTime value, not as formatted text, so the time of day
                ' reaches the procedure too.
                com.Parameters.AddWithValue("@SampleDateTime", Dt)
                com.Parameters.AddWithValue("@WMOCode", WmoCode)
            Else
                com.CommandText = "usp_tblFRC_GetAggrigateParameters"
                com.Parameters.AddWithValue("@FRCDateTime", Dt)
                com.Parameters.AddWithValue("@WMOCode", WmoCode)

            End If
            TDA.SelectCommand = com

            ' Fill leaves an already open connection open, so the explicit Close below is what
            ' releases it.
            TDA.Fill(DS, "tblSensorValue")
            tblSensorValue = DS.Tables("tblSensorValue")
            con.Close()
        Catch ex As Exception
            WriteSLogs("GetDailyAggregateparameter" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Takes no parameters, so which rows are deleted is decided entirely by the procedure.
    ''' </summary>
    Public Sub DeletfromtblDaily()

        Dim Com As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        Com.Connection = TCon
        Com.CommandType = CommandType.StoredProcedure
        ' A timeout of 0 lets the delete run for as long as it needs.
        Com.CommandTimeout = 0
        ' Open is outside the Try, so a connection failure throws to the caller. Only a failing
        ' procedure is logged.
        TCon.Open()
        Try
            Com.CommandText = "usp_tblDaily_Delete"
            Com.ExecuteNonQuery()
        Catch ex As Exception
            WriteSLogs("DeletfromtblDaily " & ex.Message)
        End Try
        TCon.Close()
    End Sub

    ''' <summary>
    ''' Reports the first sample time for one station through dt. It uses the same DBNull, Nothing
    ''' and exception fallbacks as GetlastDateThatIsCompleteIntblDaily and does not depend on
    ''' GenerateFromSampling.
    ''' </summary>
    Public Sub GetFirstdataTimeInsampling(ByRef dt As Date, ByVal WmoCode As String)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        com.Connection = Con
        ' Open is outside the Try, so a connection failure throws to the caller.
        Con.Open()
        com.CommandType = CommandType.StoredProcedure
        com.CommandTimeout = 0
        com.CommandText = "usp_GetFirstSampleDateTimebyWMOCode"
        com.Parameters.AddWithValue("@WMOCode", WmoCode)

        Try
            ' Any missing or failed result gives the same fallback date as the other first/last
            ' lookups.
            If IsDBNull(com.ExecuteScalar) = False Then
                If com.ExecuteScalar = Nothing Then
                    dt = CDate("2000/01/01 00:00")
                Else

                    dt = CDate(com.ExecuteScalar)
                End If
            Else
                dt = CDate("2000/01/01 00:00")
            End If

            WriteSLogs("usp_GetFirstSampleDateTimebyWMOCode result" & dt.ToString)
        Catch ex As Exception
            dt = CDate("2000/01/01 00:00")
            WriteSLogs("usp_GetFirstSampleDateTimebyWMOCode" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs usp_tblFRC_DropAndCreate with no parameters and no time limit. Open failures throw, and
    ''' procedure failures are only logged.
    ''' </summary>
    Public Sub deletfromtblFrc()
        Dim Com As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        Com.Connection = TCon
        Com.CommandType = CommandType.StoredProcedure
        Com.CommandTimeout = 0
        TCon.Open()
        Try
            Com.CommandText = "usp_tblFRC_DropAndCreate"
            Com.ExecuteNonQuery()
        Catch ex As Exception
            WriteSLogs("deletfromtblFrc " & ex.Message)
        End Try
        TCon.Close()
    End Sub

    ''' <summary>
    ''' Runs the procedure named Sherink_DB with no parameters and no time limit. Errors split the
    ''' same way as in deletfromtblFrc.
    ''' </summary>
    Public Sub Sherink_DB()
        Dim Com As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        Com.Connection = TCon
        Com.CommandType = CommandType.StoredProcedure
        Com.CommandTimeout = 0
        TCon.Open()
        Try
            Com.CommandText = "Sherink_DB"
            Com.ExecuteNonQuery()
        Catch ex As Exception
            WriteSLogs("Sherink_DB " & ex.Message)
        End Try
        TCon.Close()
    End Sub
    Public Sub GetFirtdataTimeInDatabase(ByRef dt As Date, ByVal WmoCode As String)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        ' The station code is logged first, so each call leaves a trace even when Open then fails.
        WriteSLogs(WmoCode)
        com.Connection = Con
        Con.Open()
        com.CommandType = CommandType.StoredProcedure
        com.CommandTimeout = 0
        ' GenerateFromSampling chooses between the sampling and FRC procedures. Their parameters
        ' are named @SampleDateTime and @FRCDateTime, so the names must stay paired with the right
        ' procedure.
        If My.Settings.GenerateFromSampling = True Then
            ' Both procedures take only @WMOCode. The setting changes which procedure runs, not
            ' the parameters sent.
            com.CommandText = "usp_tblSampling_GetFirstTime"
            com.Parameters.AddWithValue("@WMOCode", WmoCode)
        Else
            com.CommandText = "usp_tblFRC_GetFirstTime"
            com.Parameters.AddWithValue("@WMOCode", WmoCode)
        End If
        Try
            If IsDBNull(com.ExecuteScalar) = False Then
                If com.ExecuteScalar = Nothing Then
                    dt = CDate("2000/01/01 00:00")
                Else

                    dt = CDate(com.ExecuteScalar)

                    ' The first stored time is moved back one day. A first record on day D returns
                    ' D minus one at the same time.
                    dt = dt.AddDays(-1)
                End If
            Else
                ' Only a real first time is moved back a day. The DBNull and Nothing fallbacks
                ' stay at the literal date, and this branch logs "frc 3" to mark itself.
                dt = CDate("2000/01/01 00:00")
                WriteSLogs("frc 3")
            End If
        Catch ex As Exception
            ' The exception path logs "frc 4" after the message. This literal includes seconds,
            ' but it gives the same instant as the "00:00" fallback above.
            dt = CDate("2000/01/01 00:00:00")
            WriteSLogs("GetFirtdataTimeInDatabase" & ex.Message)
            WriteSLogs("frc 4")
        End Try
    End Sub

    ''' <summary>
    ''' Fills SunShine from a sampling or FRC procedure chosen by GenerateFromSampling. Only a
    ''' usable scalar leads to the computed value; every other path sets 99999.
    ''' </summary>
    Public Sub GetSunShine(ByRef SunShine As Single, ByVal dt As Date, ByVal wmocode As String)
        Dim Sunshine1 As Single
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        com.Connection = Con
        ' Open is outside the Try, so a connection failure throws to the caller.
        Con.Open()

        com.CommandType = CommandType.StoredProcedure
        com.CommandTimeout = 0
        If My.Settings.GenerateFromSampling = True Then
            com.CommandText = "usp_tblSampling_GetSunShine"
            com.Parameters.AddWithValue("@SampleDateTime", dt)
            com.Parameters.AddWithValue("@WMOCode", wmocode)
        Else
            com.CommandText = "usp_tblFRC_GetSunShine"
            com.Parameters.AddWithValue("@FRCDateTime", dt)
            com.Parameters.AddWithValue("@WMOCode", wmocode)

        End If

        Try

            If IsDBNull(com.ExecuteScalar) = True Then
                SunShine = 99999
            Else
                ' A DBNull, an empty string and an exception all give 99999.
                If CStr(com.ExecuteScalar) = "" Then
                    WriteSLogs("SunShine " & com.ExecuteScalar)
                    SunShine = 99999
                Else
                    ' The Object scalar converts implicitly to Single, and non-numeric text throws
                    ' into the Catch, giving 99999. On the success path the procedure has now run
                    ' three times.
                    Sunshine1 = com.ExecuteScalar

                    WriteSLogs("SunShine0" & Sunshine1)

                    ' The scalar is divided by 60 and rounded to one decimal. For example, 125
                    ' becomes 2.1.
                    SunShine = Math.Round(Sunshine1 / 60, 1)

                    WriteSLogs("SunShine1" & SunShine)

                End If
            End If
        Catch ex As Exception
            SunShine = 99999
            WriteSLogs("GetSunShine" & ex.Message)
        End Try
        ' Close runs on every path that gets past Open, because the Catch does not rethrow.
        Con.Close()


    End Sub
    ''' <summary>
    ''' Returns an Object. It is the rounded total on success and "-" when station info, the sample
    ''' rows or the loop setup fail.
    ''' </summary>
    Public Function SUNSHINE1(ByVal wmocode As String)
        Dim tblTmp As New DataTable
        Dim tblStation As New DataTable
        Dim Longitude As String
        Dim Latitude As String
        Dim GMT As String

        Try

            ' GetStationInfo_Load swallows its own errors. A failed load leaves tblStation empty,
            ' the next line throws, and the result is "-".
            GetStationInfo_Load(tblStation)
            ' Longitude and Latitude are kept as String and converted to Double where arithmetic
            ' meets them below. A value that does not parse throws inside the inner Try and skips
            ' only that row.
            Longitude = tblStation.Rows(0).Item("GPSLongitude")
            Latitude = tblStation.Rows(0).Item("GPSLatitude")
            ' The window runs from the start of the current day to the current time, taken from
            ' Now.
            usp_tblSampling_Radiation_Diffuse(tblTmp, wmocode, Format(Now, "yyyy/MM/dd  00:00:01"), Format(Now, "yyyy/MM/dd  HH:mm:ss"))
            ' Total starts at 0, so a day with no qualifying row returns 0, not "-".
            Dim Total As Double
            For i As Integer = 0 To tblTmp.Rows.Count - 1

                ' Rows missing either value are skipped and add nothing to Total.
                If tblTmp.Rows(i).Item("Diffused").ToString = "" Or tblTmp.Rows(i).Item("Radiation").ToString = "" Then
                    Continue For
                End If
                ' Both cells convert to Double here, outside the inner Try. A non-numeric cell
                ' throws to the outer Catch, and the whole result becomes "-".
                Dim Diffused As Double = tblTmp.Rows(i).Item("Diffused")
                Dim Radiation As Double = tblTmp.Rows(i).Item("Radiation")
                ' The logger interval is read from the registry for every row. Each qualifying row
                ' adds this amount to Total.
                Dim LoggerLog As Double = GetRegKey(regAdd, "cmbloggerlogs")

                ' If the registry key is absent, GetRegKey returns "" and the Double assignment
                ' above throws, making the whole result "-". If only the value name is absent,
                ' Nothing converts to 0 and qualifying rows add nothing. DayOfYear comes from Now,
                ' not from the sample rows.
                Dim DayOfYear As Integer = Now.DayOfYear
                Try
                    ' 3.5 is used when the registry value is empty or cannot be read.
                    GMT = GetRegKey(regAdd, "GMT")
                    If GMT = "" Then
                        ' GMT is a String, so 3.5 is stored as text and turned back into a number
                        ' when t is computed.
                        GMT = 3.5
                    End If
                Catch ex As Exception
                    GMT = 3.5

                End Try


                Try


                    ' Tm is (360/365) times (DayOfYear minus 81) degrees, converted to radians.
                    ' For example, day 81 gives 0, and day 172 gives about 89.75 degrees, which is
                    ' 1.566 radians.
                    Dim Tm As Double = (360 / 365) * (DayOfYear - 81) * Math.PI / 180
                    ' phi is 23.45 times sin(Tm) degrees, converted to radians. Day 81 gives 0.
                    ' Day 172 gives about 23.45 degrees, which is 0.409 radians.
                    Dim phi As Double = 23.45 * Math.Sin(Tm) * Math.PI / 180
                    ' Minutes since midnight on the local clock. For example, 14:30 gives 870, and
                    ' t becomes 14.5 plus GMT.
                    Dim UTrue As Double = Now.Hour * 60 + Now.Minute
                    Dim t As Double = UTrue / 60 + GMT
                    Dim Lst As Integer = 3

                    ' Lst is fixed at 3, so Lsm is always 45.
                    Dim Lsm As Double = 15 * Lst

                    ' On day 81, Tm is 0, so Etime = 9.87·0 − 7.53·1 − 1.5·0 = −7.53.
                    Dim Etime As Double = 9.87 * Math.Sin(2 * Tm) - 7.53 * Math.Cos(Tm) - 1.5 * Math.Sin(Tm)
                    ' Longitude is converted from String here. For example, a longitude of 51.4
                    ' gives 4·(45 − 51.4) = −25.6. Adding −7.53 on day 81 gives a difCoord of
                    ' −33.13, so Ts is t − 0.552.
                    Dim difCoord As Double = 4 * (Lsm - Longitude) + Etime
                    Dim Ts As Double = t + difCoord / 60

                    ' W measures how far Ts is from 12, at 15 degrees per hour, in radians. A Ts
                    ' of 12 gives 0, and a Ts of 14 gives 30 degrees, about 0.524.
                    Dim W As Double = 15 * (Ts - 12) * Math.PI / 180
                    ' With phi 0 and W 0, this reduces to the cosine of the latitude. For example,
                    ' a latitude of 36.8 gives about 0.80.
                    Dim Cosθz As Double = Math.Sin(phi) * Math.Sin(Latitude * Math.PI / 180) + Math.Cos(phi) * Math.Cos(Latitude * Math.PI / 180) * Math.Cos(W)
                    ' For example, Radiation 600, Diffused 100 and a Cosθz of 0.8 give 625, which
                    ' passes the 120 test. A Cosθz of exactly 0 makes the Double division produce
                    ' infinity, or NaN for 0/0, instead of throwing.
                    Dim K As Double = Math.Round((Radiation - Diffused) / Cosθz, 2)


                    ' Only rows above 120 count. A failure inside this Try skips the row without
                    ' changing Total.
                    If K > 120 Then
                        Total = Total + LoggerLog
                    End If


                Catch ex As Exception

                End Try


            Next

            ' Total is divided by 3600 and rounded to 3 places. For example, 30 qualifying rows
            ' with a logger interval of 60 give 1800, returned as 0.5.
            Return Math.Round(Total / 3600, 3)
        Catch ex As Exception
            Return "-"
        End Try
    End Function

    ''' <summary>
    ''' Loads station rows with no parameters. Every error, including a failed Fill, is swallowed,
    ''' and tblStation then keeps what the caller passed in. SUNSHINE1 reads GPSLongitude and
    ''' GPSLatitude from row 0 of this table.
    ''' </summary>
    Public Sub GetStationInfo_Load(ByRef tblStation As DataTable)

        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        Dim TDA As New SqlDataAdapter
        Dim DS As New DataSet

        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCmd.Connection = TCon
        TCmd.CommandType = CommandType.StoredProcedure
        TCmd.CommandText = "usp_GetStationInfo_Load"
        TDA.SelectCommand = TCmd
        TCmd.CommandTimeout = 0

        Try
            Try
                DS.Tables("usp_GetStationInfo_Load").Clear()
            Catch ErrClear As Exception

            End Try
            TDA.Fill(DS, "usp_GetStationInfo_Load")
            tblStation = DS.Tables("usp_GetStationInfo_Load")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success and 3 on failure. The dates are sent as the caller's text.
    ''' </summary>
    Public Function usp_tblSampling_Radiation_Diffuse(ByRef tblSensors As DataTable, ByVal WMOCode As String, ByVal StartDateTime As String, ByVal EndDateTime As String)
        Dim Com As New SqlCommand
        Dim TDA As New SqlDataAdapter
        Dim DS As New DataSet
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        Com.Connection = TCon
        Com.CommandType = CommandType.StoredProcedure
        TDA.SelectCommand = Com
        Try
            Com.CommandText = "usp_tblSampling_Radiation_Diffuse"
            Com.Parameters.AddWithValue("@WMOCode", WMOCode)
            ' Both times are sent as text, unchanged. SUNSHINE1 passes strings built by
            ' Format(Now, ...), with two spaces between the date and the time.
            Com.Parameters.AddWithValue("@StartDateTime", StartDateTime)
            Com.Parameters.AddWithValue("@EndDateTime", EndDateTime)
            ' Setting the timeout after the parameters works, because it is read only when Fill
            ' executes.
            Com.CommandTimeout = 0

            Try
                DS.Tables("usp_tblSampling_Radiation_Diffuse").Clear()
            Catch ex As Exception

            End Try
            TDA.Fill(DS, "usp_tblSampling_Radiation_Diffuse")
            tblSensors = DS.Tables("usp_tblSampling_Radiation_Diffuse")
        Catch ex As Exception
            Return 3
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Fills Min from the sampling or FRC minimum-temperature procedure chosen by
    ''' GenerateFromSampling. It gives 99999 for DBNull, empty text or any failure.
    ''' </summary>
    Public Sub GetMintemp(ByRef Min As Single, ByVal dt As String, ByVal WmoCode As String)
        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        ' The whole method, including Open, is inside the Try, so a connection failure also yields
        ' 99999 and a log line.
        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            com.Connection = Con
            Con.Open()

            com.CommandType = CommandType.StoredProcedure
            com.CommandTimeout = 0
            ' dt and WmoCode are logged before the query runs, so the inputs of a failing call are
            ' on record.
            WriteSLogs("dt" & dt)
            WriteSLogs("WmoCode" & WmoCode)

            ' The date is passed as the caller's string, unformatted. The procedure receives
            ' whatever text the caller supplied.
            If My.Settings.GenerateFromSampling = True Then
                com.CommandText = "usp_tblSampling_GetMinTemp"
                com.Parameters.AddWithValue("@SampleDate", dt)
                com.Parameters.AddWithValue("@WMOCode", WmoCode)

            Else
                com.CommandText = "usp_tblFRC_GetMinTemp"
                com.Parameters.AddWithValue("@FRCDate", dt)
                com.Parameters.AddWithValue("@WMOCode", WmoCode)
            End If

            ' A DBNull, an empty string and an exception all give 99999.
            If IsDBNull(com.ExecuteScalar) = True Then
                Min = 99999
            Else
                If CStr(com.ExecuteScalar) = "" Then
                    WriteSLogs("Min " & com.ExecuteScalar)
                    Min = 99999
                Else
                    WriteSLogs("Min 1 " & com.ExecuteScalar)
                    ' A successful lookup runs the procedure four times: for the DBNull check, the
                    ' empty-text check, the log line and this conversion.
                    Min = CSng(com.ExecuteScalar)

                End If

            End If
        Catch ex As Exception
            Min = 99999
            WriteSLogs("GetMintemp" & ex.Message)
        End Try
        Con.Close()


    End Sub

    ''' <summary>
    ''' Follows the same flow as GetMintemp for the maximum temperature, returned through max.
    ''' Connection failures are also caught and give 99999.
    ''' </summary>
    Public Sub GetMaxtemp(ByRef max As Single, ByVal dt As String, ByVal WmoCode As String)

        Dim Con As New SqlConnection
        Dim com As New SqlCommand
        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            com.Connection = Con
            Con.Open()
            com.CommandTimeout = 0
            com.CommandType = CommandType.StoredProcedure
            If My.Settings.GenerateFromSampling = True Then
                com.CommandText = "usp_tblSampling_GetmaxTemp"
                com.Parameters.AddWithValue("@SampleDate", dt)
                com.Parameters.AddWithValue("@WMOCode", WmoCode)
            Else
                com.CommandText = "usp_tblFRC_GetmaxTemp"
                com.Parameters.AddWithValue("@FRCDate", dt)
                com.Parameters.AddWithValue("@WMOCode", WmoCode)
            End If


            ' The four-run pattern of GetMintemp applies here too. The converted value is logged
            ' once more afterwards, with the prefix "Max 2".
            If IsDBNull(com.ExecuteScalar) = True Then
                max = 99999
            Else
                If CStr(com.ExecuteScalar) = "" Then
                    WriteSLogs("Max " & com.ExecuteScalar)
                    max = 99999
                Else
                    WriteSLogs("Max  " & com.ExecuteScalar)
                    max = CSng(com.ExecuteScalar)
                    WriteSLogs("Max 2" & max.ToString)
                End If

            End If
        Catch ex As Exception
            max = 99999
            WriteSLogs("GetMaxtemp" & ex.Message)
        End Try
        Con.Close()
    End Sub
    Public Sub GetEvaporation(ByRef Evaporation As Single, ByVal dt As String, ByVal WmoCode As String)

        ' The "Water Level" alias decides the method. If the sensor is present, evaporation is
        ' taken from the level difference. If not, it comes from the stored procedure.
        Dim CheckExistSensor As Boolean = IsExistSensor("Water Level", WmoCode)
        ' 99999 is preset so that every path leaves a value, including the sensor branch when it
        ' fails.
        Evaporation = 99999
        ' IsExistSensor runs outside any Try. Its connection failures throw out of this method
        ' before either branch is reached.
        If CheckExistSensor = False Then
            Dim Con As New SqlConnection
            Dim com As New SqlCommand

            ' The timeout is set before the connection is assigned. The order does not matter,
            ' because the timeout is read only at execution.
            com.CommandTimeout = 0
            Try

                Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
                com.Connection = Con
                Con.Open()

                com.CommandType = CommandType.StoredProcedure
                If My.Settings.GenerateFromSampling = True Then
                    com.CommandText = "usp_tblSampling_GetEvaporation"
                    com.Parameters.AddWithValue("@SampleDate", dt)
                    com.Parameters.AddWithValue("@WMOCode", WmoCode)
                Else
                    com.CommandText = "usp_tblFRC_GetEvaporation"
                    com.Parameters.AddWithValue("@FRCDate", dt)
                    com.Parameters.AddWithValue("@WMOCode", WmoCode)
                End If


                If IsDBNull(com.ExecuteScalar) = True Then
                    Evaporation = 99999
                Else
                    If CStr(com.ExecuteScalar) = "" Then
                        WriteSLogs("Evaporation " & com.ExecuteScalar)
                        Evaporation = 99999
                    Else
                        WriteSLogs("E" & com.ExecuteScalar.ToString)
                        ' On the success path the procedure runs four times: for the DBNull check,
                        ' the empty-text check, the log line and this conversion.
                        Evaporation = CSng(com.ExecuteScalar)

                    End If
                End If
            Catch ex As Exception
                ' Unlike the sensor branch, this Catch writes no log line. Stored-procedure
                ' failures leave only the 99999.
                Evaporation = 99999
            End Try
            ' Close runs after the Catch, so it also covers an Open that failed.
            Con.Close()
        Else

            WriteSLogs("Calculate evaporation start :")

            Try
                Dim tblToday As New DataTable
                Dim tblYesterday As New DataTable
                ' dt must be a date string that CDate still accepts after a time is appended.
                Dim dt1 As String = dt & " 05:50:00"
                ' Today's reading is taken at 05:50:00 on the given day.
                ' usp_tblSamplings_Lambrecht_WaterLevel receives only the time, not WmoCode.
                usp_tblSamplings_Lambrecht_WaterLevel(tblToday, CDate(dt1))
                ' Rows(0) throws on an empty result. The Catch below turns that into 99999.
                WriteSLogs("water level  in " & dt1 & "is  " & tblToday.Rows(0).Item("Value"))
                ' The previous day is built by subtracting one day and formatting the result back
                ' to text. Day D at 05:50:00 becomes day D−1 at 05:50:00, and CDate then parses it
                ' again.
                Dim dt2 As String = Format(CDate(dt1).AddDays(-1), "yyyy/MM/dd HH:mm:ss")
                WriteSLogs("dt2" & dt2)
                ' An empty result or a failed lookup leaves tblYesterday empty. Rows(0) on the
                ' next line then throws, and the Catch sets 99999.
                usp_tblSamplings_Lambrecht_WaterLevel(tblYesterday, CDate(dt2))
                WriteSLogs("water level  in  " & dt2 & "is  " & tblYesterday.Rows(0).Item("Value"))
                ' Evaporation is yesterday's level minus today's, both read at the same time of
                ' day and rounded to 3 places. For example, 152.4 minus 150.1 gives 2.3.
                Evaporation = Math.Round(tblYesterday.Rows(0).Item("Value") - tblToday.Rows(0).Item("Value"), 3)
                WriteSLogs("Evaporation=" & Evaporation)
            Catch ex As Exception
                Evaporation = 99999
                WriteSLogs("Evaporation2:" & ex.Message)
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Loads water-level rows for one time into tblSensors. The adapter opens and closes the
    ''' connection itself. On failure the method only logs, and tblSensors keeps the table the
    ''' caller passed in.
    ''' </summary>
    Public Sub usp_tblSamplings_Lambrecht_WaterLevel(ByRef tblSensors As DataTable, ByVal sampleDate As Date)
        Dim Com As New SqlCommand
        Dim TCon As New SqlConnection
        Dim TDA As New SqlDataAdapter
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        Dim DS As New DataSet
        Com.Connection = TCon
        Com.CommandType = CommandType.StoredProcedure
        TDA.SelectCommand = Com
        Try
            Com.CommandText = "usp_tblSamplings_Lambrecht_WaterLevel"

            ' @sampleDate is sent as a Date value. GetEvaporation parses its text into this Date
            ' before calling.
            Com.Parameters.AddWithValue("@sampleDate", sampleDate)
            Try
                DS.Tables("usp_tblSamplings_Lambrecht_WaterLevel").Clear()
            Catch ex As Exception

            End Try
            TDA.Fill(DS, "usp_tblSamplings_Lambrecht_WaterLevel")
            tblSensors = DS.Tables("usp_tblSamplings_Lambrecht_WaterLevel")
        Catch ex As Exception
            WriteSLogs("usp_tblSamplings_Lambrecht_WaterLevel:" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Any non-Nothing scalar counts as present. No matching row gives False.
    ''' </summary>
    Public Function IsExistSensor(ByVal aliasname As String, ByVal wmocode As String) As Boolean
        Dim TCmd As New SqlCommand
        Dim TCon As New SqlConnection
        TCon.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
        TCmd.Connection = TCon
        ' Open sits outside any Try, so connection and procedure failures throw to the caller, and
        ' GetEvaporation passes them on.
        TCon.Open()
        TCmd.CommandType = CommandType.StoredProcedure
        IsExistSensor = False
        TCmd.CommandText = "usp_tbljoinSensorType_loggerModule_IsExistSensor"
        TCmd.Parameters.AddWithValue("@aliasname", aliasname)
        TCmd.Parameters.AddWithValue("@wmocode", wmocode)
        If TCmd.ExecuteScalar = Nothing Then
            IsExistSensor = False
        Else
            IsExistSensor = True
        End If
        TCon.Close()
    End Function

    ''' <summary>
    ''' Reads the prevailing wind speed and direction for a time from the sampling or FRC procedure.
    ''' The first row's windSpeed and windDirection columns supply the outputs.
    ''' </summary>
    Public Sub GetWindPrevelling(ByRef WindSpeed As Single, ByRef WindDirection As Single, ByVal dt As Date, ByVal wmocode As String)
        Dim Con As New SqlConnection
        Dim Cmd As New SqlCommand
        Dim TDA As New SqlDataAdapter
        Dim DS As New DataSet
        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")

            Cmd.Connection = Con
            ' The connection string and Open are inside the Try, so a connection failure is logged
            ' and both outputs keep the caller's values.
            Con.Open()

            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandTimeout = 0
            If My.Settings.GenerateFromSampling = True Then
                Cmd.CommandText = "usp_tblSampling_WindPreviling"
                Cmd.Parameters.AddWithValue("@WMOCode", wmocode)
                Cmd.Parameters.AddWithValue("@SampleDateTime", dt)
            Else
                Cmd.CommandText = "usp_tblFRC_WindPreviling"
                Cmd.Parameters.AddWithValue("@WMOCode", wmocode)
                Cmd.Parameters.AddWithValue("@FRCDateTime", dt)
            End If

            TDA.SelectCommand = Cmd


            ' Fill leaves an already open connection open, so the Close after the Try releases it.
            TDA.Fill(DS, "tblSensorValue")

            ' With no rows, both outputs keep the values the caller passed in.
            If DS.Tables("tblSensorValue").Rows.Count > 0 Then
                Try
                    ' The Object cell converts implicitly to Single. A value that cannot convert
                    ' is handled by the Catch below.
                    WindSpeed = DS.Tables("tblSensorValue").Rows(0).Item("windSpeed")
                Catch ex As Exception
                    WindSpeed = 99999
                    WindDirection = 99999
                    WriteSLogs("GetWindPrevelling" & ex.Message)
                    ' A speed that cannot be converted marks both outputs as 99999. A direction
                    ' failure below marks only the direction.
                    Exit Sub
                End Try


                Try
                    WindDirection = DS.Tables("tblSensorValue").Rows(0).Item("windDirection")
                Catch ex As Exception
                    WindDirection = 99999

                    WriteSLogs("GetWindPrevelling" & ex.Message)
                End Try
            End If
        Catch ex As Exception
            WriteSLogs("GetWindPrevelling  error" & ex.Message)

        End Try
        Con.Close()
    End Sub
    ''' <summary>
    ''' Finds the day's maximum wind speed and its direction. The sampling procedure always runs. In
    ''' FRC mode the FRC procedure runs too, on the same command and connection, and a comparison
    ''' picks which pair to return.
    ''' </summary>
    Public Sub GetWindspeedMaxAndDirection(ByRef WindSpeed As Single, ByRef WindDirection As Single, ByVal dt As Date, ByVal wmocode As String)
        Dim Con As New SqlConnection
        Dim Cmd As New SqlCommand
        Dim TDA As New SqlDataAdapter
        Dim DS As New DataSet
        ' -1 means no row with that alias was returned. 99999 is what every failure path assigns.
        ' The comparison below depends on keeping these two values distinct.
        Dim WindSpeed_GenerateFromSampling As Single = -1
        Dim WindDirection_GenerateFromSampling As Single = -1
        Dim WindSpeed_GenerateFromFrc As Single = -1
        Dim WindDirectionfrc As Single = -1

        Try
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")

            Cmd.Connection = Con
            Con.Open()

            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandTimeout = 0


            ' On a new command this Clear changes nothing. The matching Clear before the FRC query
            ' is the one that removes parameters.
            Cmd.Parameters.Clear()

            ' The sampling maximum is always queried, whichever mode is set. In FRC mode it is
            ' then compared against the FRC maximum.
            Cmd.CommandText = "usp_tblSampling_WindSpeedMax"
            Cmd.Parameters.AddWithValue("@WMOCode", wmocode)
            ' Only the date is sent, as text, so the time of day in dt is not passed.
            Cmd.Parameters.AddWithValue("@DateTime", Format(dt, "yyyy/MM/dd"))


            TDA.SelectCommand = Cmd

            TDA.Fill(DS, "tblSensorValue") 'WindSpeedMax

            If DS.Tables("tblSensorValue").Rows.Count > 0 Then
                For i As Integer = 0 To DS.Tables("tblSensorValue").Rows.Count - 1
                    ' Rows are matched by alias name and other aliases are ignored. If several
                    ' rows share an alias, the last one wins.
                    If DS.Tables("tblSensorValue").Rows(i).Item("SensorAliasName") = "Wind Speed" Then
                        Try
                            WindSpeed_GenerateFromSampling = DS.Tables("tblSensorValue").Rows(i).Item("Value")
                        Catch ex As Exception
                            WindSpeed_GenerateFromSampling = 99999
                            WindDirection_GenerateFromSampling = 99999
                            WriteSLogs("GetWindspeedMaxAndDirection sampling" & ex.Message)
                            ' Exit Sub here returns before the ByRef outputs are assigned, so the
                            ' caller keeps its own values.
                            Exit Sub
                        End Try

                        WriteSLogs("Sampling  " & DS.Tables("tblSensorValue").Rows(i).Item("SensorAliasName") & DS.Tables("tblSensorValue").Rows(i).Item("Value") & "Time :" & dt.ToString)
                    ElseIf DS.Tables("tblSensorValue").Rows(i).Item("SensorAliasName") = "Wind Direction" Then
                        Try
                            WindDirection_GenerateFromSampling = DS.Tables("tblSensorValue").Rows(i).Item("Value")
                        Catch ex As Exception
                            WindDirection_GenerateFromSampling = 99999
                            WriteSLogs("GetWindspeedMaxAndDirection sampling" & ex.Message)
                        End Try
                    End If
                Next

            End If
            ' In sampling mode the sampling values are returned directly, so a missing alias comes
            ' back as -1 rather than 99999.
            If My.Settings.GenerateFromSampling = True Then
                WindSpeed = WindSpeed_GenerateFromSampling
                WindDirection = WindDirection_GenerateFromSampling
                ' Exit Sub inside the Try still runs the Finally, so the connection is closed
                ' before returning.
                Exit Sub
            ElseIf Not My.Settings.GenerateFromSampling Then

                ' Reaching this point means FRC mode, because the ElseIf tests the exact opposite
                ' of the If above.
                Try
                    ' Fill on a table that already exists adds rows to it. Clearing first keeps
                    ' the FRC rows from mixing with the sampling rows read above.
                    DS.Tables("tblSensorValue").Rows.Clear()
                Catch ex As Exception

                End Try
                ' The connection is closed and reopened with a freshly read connection string
                ' before the second procedure. The command and adapter are reused.
                Con.Close()
                Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")

                Cmd.Connection = Con
                Con.Open()

                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.CommandTimeout = 0

                'if here generate from frc is selected

                Cmd.Parameters.Clear()

                ' The Clear above must come first. Without it the command would still carry the
                ' sampling @WMOCode and @DateTime, and adding them again would send duplicate
                ' parameter names.
                Cmd.CommandText = "usp_tblFRC_WindSpeedMax"
                Cmd.Parameters.AddWithValue("@WMOCode", wmocode)
                Cmd.Parameters.AddWithValue("@DateTime", Format(dt, "yyyy/MM/dd"))


                TDA.SelectCommand = Cmd

                TDA.Fill(DS, "tblSensorValue") 'WindSpeedMax

                If DS.Tables("tblSensorValue").Rows.Count > 0 Then
                    For i As Integer = 0 To DS.Tables("tblSensorValue").Rows.Count - 1
                        If DS.Tables("tblSensorValue").Rows(i).Item("SensorAliasName") = "Wind Speed" Then
                            Try
                                WindSpeed_GenerateFromFrc = DS.Tables("tblSensorValue").Rows(i).Item("Value")
                            Catch ex As Exception
                                WindSpeed_GenerateFromFrc = 99999
                                WindDirectionfrc = 99999
                                WriteSLogs("GetWindspeedMaxAndDirection frc" & ex.Message)
                                Exit Sub
                            End Try

                            WriteSLogs("frc  " & DS.Tables("tblSensorValue").Rows(i).Item("SensorAliasName") & DS.Tables("tblSensorValue").Rows(i).Item("Value") & "Time :" & dt.ToString)
                        ElseIf DS.Tables("tblSensorValue").Rows(i).Item("SensorAliasName") = "Wind Direction" Then
                            Try
                                WindDirectionfrc = DS.Tables("tblSensorValue").Rows(i).Item("Value")
                            Catch ex As Exception
                                WindDirectionfrc = 99999
                                WriteSLogs("GetWindspeedMaxAndDirection" & ex.Message)
                            End Try
                        End If
                    Next

                End If
            End If
            ' These four log lines run only in FRC mode, because sampling mode exits above. A -1
            ' in them means that alias was not among the rows.
            WriteSLogs("WsMAXSfrc" & WindSpeed_GenerateFromFrc)
            WriteSLogs("WsMAXSampling" & WindSpeed_GenerateFromSampling)
            WriteSLogs("WDMAXfrc" & WindDirectionfrc)
            WriteSLogs("WdMAXSampling" & WindDirection_GenerateFromSampling)

            ' The larger of the two maxima wins, and the winner's direction goes with it. For
            ' example, sampling 12.5 against FRC 10.0 picks sampling, but only if the sampling
            ' direction is not 99999. If no branch matches, WindSpeed and WindDirection keep the
            ' values the caller passed in.
            If WindSpeed_GenerateFromSampling > WindSpeed_GenerateFromFrc And WindDirection_GenerateFromSampling <> 99999 Then
                WindSpeed = WindSpeed_GenerateFromSampling
                WindDirection = WindDirection_GenerateFromSampling
            ElseIf WindSpeed_GenerateFromSampling < WindSpeed_GenerateFromFrc And WindSpeed_GenerateFromFrc <> 99999 Then
                ' For example, sampling -1 (no speed row) against FRC 10.0 fails the first test
                ' and lands here, returning the FRC pair.
                WindSpeed = WindSpeed_GenerateFromFrc
                WindDirection = WindDirectionfrc
            ElseIf WindSpeed_GenerateFromFrc = 99999 And WindDirection_GenerateFromSampling <> 99999 Then
                WindSpeed = WindSpeed_GenerateFromSampling
                WindDirection = WindDirection_GenerateFromSampling
            ElseIf WindSpeed_GenerateFromFrc <> 99999 And WindDirection_GenerateFromSampling = 99999 Then
                ' For example, sampling 12.5 with a direction of 99999 against FRC 10.0 fails the
                ' first three tests and lands here, returning FRC 10.0 with the FRC direction.
                WindSpeed = WindSpeed_GenerateFromFrc
                WindDirection = WindDirectionfrc
            ElseIf WindSpeed_GenerateFromSampling = WindSpeed_GenerateFromFrc And WindSpeed_GenerateFromFrc <> 99999 And WindSpeed_GenerateFromSampling <> 99999 Then
                ' Equal speeds take the FRC direction unless it is 99999. If neither procedure
                ' returned a speed row, both sides are -1, so this branch returns -1 for the speed
                ' and, from the FRC side, -1 for the direction.
                WindSpeed = WindSpeed_GenerateFromFrc
                If WindDirectionfrc <> 99999 Then
                    WindDirection = WindDirectionfrc
                Else
                    WindDirection = WindDirection_GenerateFromSampling
                End If
            ElseIf WindSpeed_GenerateFromFrc = 99999 And WindDirection_GenerateFromSampling = 99999 Then
                WindSpeed = 99999
                WindDirection = 99999
            End If

        Catch ex As Exception
            ' An exception anywhere, including in Open, leaves both outputs with the caller's
            ' values, since they are assigned only at the end. The Finally still closes the
            ' connection.
            WriteSLogs("GetWindspeedMaxAndDirection  error" & ex.Message)
        Finally
            Con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Hours is passed to the procedure as text and is not interpreted here.
    ''' </summary>
    Public Sub GetSensorValueByDateatSpesialHours(ByVal dt As Date, ByRef tblValues As DataTable, ByVal wmocode As String, ByVal Hours As String)
        Try
            Dim Con As New SqlConnection
            Dim Cmd As New SqlCommand
            Dim TDA As New SqlDataAdapter
            Dim DS As New DataSet
            Con.ConnectionString = GetRegKey(regAdd, "ICSDBConnectionString")
            Cmd.Connection = Con
            Con.Open()
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandTimeout = 0
            ' The setting picks the procedure and the name of its time parameter. WMOCode and
            ' Hours are sent the same way in both modes.
            If My.Settings.GenerateFromSampling = True Then
                Cmd.CommandText = "usp_tblSampling_GetSensorValueByDateforSpecialHours"
                Cmd.Parameters.AddWithValue("@SampleDateTime", dt)
                Cmd.Parameters.AddWithValue("@WMOCode", wmocode)
                Cmd.Parameters.AddWithValue("@Hours", Hours)
            Else
                Cmd.CommandText = "usp_tblfrcs_GetSensorValueByDateforSpecialHours"
                Cmd.Parameters.AddWithValue("@FRCDateTime", dt)
                Cmd.Parameters.AddWithValue("@WMOCode", wmocode)
                Cmd.Parameters.AddWithValue("@Hours", Hours)
            End If
            Cmd.CommandTimeout = 0
            TDA.SelectCommand = Cmd


            ' Fill leaves the already open connection open, so the Close below is what releases
            ' it.
            TDA.Fill(DS, "tblSensorValue")
            tblValues = DS.Tables("tblSensorValue")
            Con.Close()
            ' Because - binds tighter than &, the count minus one is computed first. For example,
            ' 24 rows are logged as 23.
            WriteSLogs("tblValues Rows Count:" & tblValues.Rows.Count - 1)
            WriteSLogs("SampleDateTime:" & dt)
            WriteSLogs("wmocode:" & wmocode)
            WriteSLogs("Hours:" & Hours)
        Catch ex As Exception
            WriteSLogs("GetSensorValueByDateatSpesialHours" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Every method's logging ends here. The Try keeps a failed write from ever reaching the
    ''' caller, so logging cannot change any method's result.
    ''' </summary>
    Public Sub WriteDBLogs(ByVal log As String)
        Try
            ' Files are named by month and day only, so the same day in different years appends to
            ' one file. Each line carries the full timestamp. The log folder must already exist,
            ' otherwise the write fails and is silently ignored.
            Dim str As New StreamWriter(AppAdd & "\log\DB_" & Format(Date.Now, "MMdd") & ".txt", True)

            ' Each line is the timestamp, a colon and the message, with the culture's separators
            ' in the timestamp. The writer is opened and closed for every line, so each entry
            ' reaches the file at once.
            str.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" & log)
            str.Close()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' All service logging goes to the same DB_ file as WriteDBLogs.
    ''' </summary>
    Public Sub WriteSLogs(ByVal log As String)
        WriteDBLogs(log)
    End Sub
End Class

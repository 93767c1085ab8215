Public Class DataBaseTests
    Private ReadOnly db As New clsDataBase("")

    ''' <summary>
    ''' Columns added by name alone are String columns, so each value is held as its text, and a
    ''' Nothing takes the column's default, DBNull, which leaves the identity column empty for the
    ''' insert.
    ''' </summary>
    Private Shared Function Table(columns As String, ParamArray values As Object()) As DataTable
        Dim result As New DataTable
        For Each column As String In columns.Split(","c)
            result.Columns.Add(column.Trim())
        Next
        result.Rows.Add(values)
        Return result
    End Function

    <Fact>
    Public Sub AGroupAndAUserAreCreatedFoundUpdatedAndLoggedIn()
        Reset()
        Dim group As DataTable = Table("GroupID, GroupName, GroupWelcomeMessage, GroupRights", Nothing, "Observers", "Welcome", "read")
        Dim groupId As Long = db.usp_tblGroupInsert(group)
        Assert.True(db.ISGroupExist("Observers"))
        Assert.False(db.ISGroupExist("Nobody"))
        ' The ID returned by the insert is written back, so the update and the lookups below
        ' address the same group.
        group.Rows(0)("GroupID") = groupId
        group.Rows(0)("GroupRights") = "all"
        db.UpdatetblGroup(group)
        Dim found As DataTable = Nothing
        db.GetInfoGroupByGroupID(groupId, found)
        Assert.Equal("all", found.Rows(0)("GroupRights"))

        Dim user As DataTable = Table("UserID, UserName, UserPassword, UserEmail, UserMobile, UserTel, UserIP, Userport, FK_GroupID",
                                      Nothing, "ali", "secret", "ali@example.org", "0912", "021", "10.0.0.5", "8080", groupId)
        user.Rows(0)("UserID") = db.InsertIntotblUser(user)
        Assert.True(db.ISUserExist("ali", groupId))
        ' Reset restarts identities, so after it no group has the number groupId + 1 and the same
        ' name is not found under it.
        Assert.False(db.ISUserExist("ali", groupId + 1))
        Assert.True(db.Login("ali", "secret"))
        Assert.False(db.Login("ali", "wrong"))
        user.Rows(0)("UserPassword") = "changed"
        db.UpdateIntotblUser(user)
        Assert.False(db.Login("ali", "secret"))
        Assert.True(db.Login("ali", "changed"))
        db.GetInfoUserByGroupID(groupId, found)
        Assert.Equal("ali", found.Rows.Cast(Of DataRow).Single()("UserName"))
        Assert.False(db.GetInfoUserByGroupIDAndUserName(groupId, "nobody", found))
        Assert.True(db.GetInfoUserByGroupIDAndUserName(groupId, "ali", found))
        Assert.Equal("ali@example.org", found.Rows(0)("UserEmail"))
        Assert.Equal(0, db.GetUserAndGroup(found))
        Assert.Equal("Observers", found.Rows.Cast(Of DataRow).Single()("GroupName"))
    End Sub

    <Fact>
    Public Sub TheStationListHoldsOnlyStationsForTheDailyService()
        Reset()
        ' Reset's station row gives only four values and takes the table's default for the fifth.
        ' This extra station sets the fifth value to false, and the assertions expect it to be
        ' left out of the daily-service codes but still listed by GetStationInfo_Load.
        Sql("INSERT INTO tblStation VALUES ('40700', 'Off', 30, 50, false)")
        Dim codes As New List(Of String)
        db.usp_GetStationWMOCodeForDailyGenerateService(codes)
        Assert.Equal({WMO}, codes)
        Dim stations As New DataTable
        db.GetStationInfo_Load(stations)
        Assert.Equal(2, stations.Rows.Count)
        Assert.Equal(51.3, stations.Rows(1)("GPSLongitude"))
    End Sub

    <Fact>
    Public Sub FirstAndLastDatesFallBackTo2000WithoutData()
        Reset("Air Temperature")
        Dim found As Date
        db.GetlastDateThatIsCompleteIntblDaily(found, WMO)
        Assert.Equal(#1/1/2000#, found)
        db.GetFirtdataTimeInDatabase(found, WMO)
        Assert.Equal(#1/1/2000#, found)

        ' The last complete day is the 23:59 row of 2 November; the later row does not count
        ' because its ISComplete is false.
        Sql("INSERT INTO tblDaily (WMOCode, DateTimeMilady, ISComplete) VALUES ('" & WMO & "', '2026-11-02 23:59', true), ('" & WMO & "', '2026-11-03 10:00', false)")
        db.GetlastDateThatIsCompleteIntblDaily(found, WMO)
        Assert.Equal(#11/2/2026 11:59:00 PM#, found)

        Sample("Air Temperature", #11/5/2026 6:10:00 AM#, 1)
        Sample("Air Temperature", #11/3/2026 7:20:00 AM#, 1, "tblFRC")
        db.GetFirtdataTimeInDatabase(found, WMO)
        ' The first data time comes out one day before the earliest sample. The 06:10 sample of 5
        ' November gives 4 November 06:10, and with GenerateFromSampling off, the tblFRC sample of
        ' 3 November 07:20 gives 2 November 07:20.
        Assert.Equal(#11/4/2026 6:10:00 AM#, found)
        Dim settings As Global.CorrectTblSampling.My.MySettings = Global.CorrectTblSampling.My.MySettings.Default
        settings("GenerateFromSampling") = False
        Try
            db.GetFirtdataTimeInDatabase(found, WMO)
        Finally
            ' MySettings.Default is shared by every test, so the flag is set back even when the
            ' call throws.
            settings("GenerateFromSampling") = True
        End Try
        Assert.Equal(#11/2/2026 7:20:00 AM#, found)
    End Sub

    <Fact>
    Public Sub Sunshine1CountsTodaysRowsWithBothReadings()
        Reset("Radiation", "Diffused")
        ' Whichever sign the sun's angle gives now, one of the first two rows passes; the third has no diffuse value.
        Sample("Radiation", Date.Today.AddSeconds(2), 1000000)
        Sample("Diffused", Date.Today.AddSeconds(2), 0)
        Sample("Radiation", Date.Today.AddSeconds(3), 0)
        Sample("Diffused", Date.Today.AddSeconds(3), 1000000)
        Sample("Radiation", Date.Today.AddSeconds(4), 1000000)
        ' cmbloggerlogs is 60 seconds.
        Assert.Equal(Math.Round(60 / 3600, 3), db.SUNSHINE1(WMO))

        ' At the pole the sun's height is the declination all day: rows of 121 and 119 times its sine
        ' fall either side of 120. On the equinox day the sine is 0, and so are both rows.
        Reset("Radiation", "Diffused")
        Sql("UPDATE tblStation SET GPSLatitude = 90")
        ' The declination in degrees for today's day of the year is turned into radians, and its
        ' sine is taken.
        Dim sine As Double = Math.Sin(23.45 * Math.Sin(360 / 365 * (Date.Today.DayOfYear - 81) * Math.PI / 180) * Math.PI / 180)
        For Each times As Double In {121, 119}
            Sample("Radiation", Date.Today.AddSeconds(times), times * sine)
            Sample("Diffused", Date.Today.AddSeconds(times), 0)
        Next
        ' With a non-zero sine, exactly one of the 121·sine and 119·sine rows passes, which again
        ' gives 0.017.
        Assert.Equal(Math.Round(If(sine = 0, 0, 60) / 3600, 3), db.SUNSHINE1(WMO))
        Sql("TRUNCATE tblStation CASCADE")
        Assert.Equal("-", db.SUNSHINE1(WMO))
    End Sub

    <Fact>
    Public Sub ConnectionOpensOnlyWhereTheStandInListens()
        Dim status As Boolean
        db.Connection_Open(status)
        Assert.True(status)
        Dim connection As Object = db.GetRegKey(clsDataBase.regAdd, "ICSDBConnectionString")
        ' Nothing listens on port 1 of the loopback, and the two-second timeout keeps the failing
        ' attempt short.
        SetConnection("Data Source=127.0.0.1,1;User ID=aws;Password=aws;Connect Timeout=2")
        Try
            db.Connection_Open(status)
        Finally
            SetConnection(connection)
        End Try
        Assert.False(status)
    End Sub
End Class

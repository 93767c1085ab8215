''' <summary>
''' Checks the rows that frmMain's Generate button writes into tblDaily from seeded samples, reading
''' them back through psql. Generate opens the form through Open so that its Load runs first; it
''' then sets the date range, lets a test tick options, clicks the button and closes the form. Daily
''' joins the wanted columns of one day's row with spaces.
''' </summary>
Public Class GenerateTests
    ''' <summary>
    ''' A sensor's position i sets its values in the first test to base + 100·i. On Day1, Air
    ''' Temperature (i = 0) gets 10 to 12 and Rain (i = 16) gets 1610 to 1612.
    ''' </summary>
    Private Shared ReadOnly Sensors As String() = {"Air Temperature", "Humidity", "Surface Temperature", "QFF", "Air Pressure",
        "Soil Temperature 5cm", "Soil Temperature 10cm", "Soil Temperature 20cm", "Soil Temperature 30cm", "Soil Temperature 50cm",
        "Soil Temperature 100cm", "Wet Temperature", "Dew Point", "Vapor Pressure", "Wind Speed", "Wind Direction", "Rain",
        "Sunshine", "Evaporation", "Radiation"}
    Private Shared ReadOnly Day1 As Date = Date.Today.AddDays(-3)
    Private Shared ReadOnly Day2 As Date = Date.Today.AddDays(-2)

    ''' <summary>Samples base, base + 1 and base + 2 at 03, 09 and 15 o'clock of the day.</summary>
    Private Shared Sub ThreeSamples(name As String, day As Date, base As Double, Optional table As String = "tblSampling")
        For i As Integer = 0 To 2
            Sample(name, day.AddHours(3 + 6 * i), base + i, table)
        Next
    End Sub

    Private Shared Function Generate(from As Date, until As Date, Optional configure As Action(Of frmMain) = Nothing) As frmMain
        Dim form As frmMain = Open()
        form.dtStart.Value = from
        form.dtend.Value = until
        If configure IsNot Nothing Then configure(form)
        form.Generate.PerformClick()
        form.Close()
        Return form
    End Function

    Private Shared Function Daily(columns As String, day As Date) As String
        Return Sql("SELECT concat_ws(' ', " & columns & ") FROM tblDaily WHERE WMOCode = '" & WMO & "' AND DateTimeMilady::date = '" & day.ToString("yyyy-MM-dd") & "'")
    End Function

    <Fact>
    Public Sub GenerateWritesARowPerDayFromTheSamples()
        Reset(Sensors)
        For Each day As Date In {Day1, Day2}
            Dim base As Integer = If(day = Day1, 10, 20)
            For i As Integer = 0 To Sensors.Length - 1
                ' Soil Temperature 100cm has no samples; Sunshine is 29 to 31 minutes a sample.
                If Sensors(i) <> "Soil Temperature 100cm" Then ThreeSamples(Sensors(i), day, If(Sensors(i) = "Sunshine", 29, base + i * 100))
            Next
        Next
        ' Day1 through today spans four days, so four rows are expected.
        Generate(Day1, Date.Today)

        Assert.Equal("4", Sql("SELECT count(*) FROM tblDaily"))
        ' Day1's row is stamped 23:59 and complete. In the checks that follow, 99999 stands where
        ' a sensor has no samples, and Rain sums to 1610 + 1611 + 1612 = 4833. Sunshine's 29 + 30
        ' + 31 minutes make 1.5 hours. Radiation adds each sample's value times the 21600 seconds
        ' since the previous sample, divided by 10000, so the 03:00 sample adds nothing.
        Assert.Equal(Day1.ToString("yyyy-MM-dd") & " 23:59:00 t", Daily("DateTimeMilady, ISComplete", Day1))
        ' Minimum, maximum and average; soil and pressure averages.
        Assert.Equal("10 12 11 110 112 111 210 212 311 411 511 611 711 811 911 99999 1111 1211 1311",
                     Daily("AirTemperatureMin, AirTemperatureMax, AirTemperatureAvg, HumidityMin, HumidityMax, HumidityAvg, " &
                           "SurfaceTempMin, SurfaceTempMax, QFFAvg, AirPressureAvg, SoilTemp5, SoilTemp10, SoilTemp20, SoilTemp30, " &
                           "SoilTemp50, SoilTemp100, WetTempAvg, DEWPOINTAvg, WaperPressure", Day1))
        ' 03, 09 and 15 o'clock.
        Assert.Equal("10 11 12 110 111 112 310 311 312 410 411 412 1110 1111 1112 1210 1211 1212",
                     Daily("Temperature03, Temperature09, Temperature15, Humidity03, Humidity09, Humidity15, QFF03, QFF09, QFF15, " &
                           "AirPressure03, AirPressure09, AirPressure15, WetTemp03, WetTemp09, WetTemp15, DewPoint03, DewPoint09, DewPoint15", Day1))
        ' Rain and evaporation summed, sunshine minutes in hours, radiation over time, prevailing and highest wind.
        Assert.Equal("4833 5433 1.5 " & (21600 * 1911 + 21600 * 1912) / 10000 & " 1411 1510 1412 1512",
                     Daily("RainSum, Evaporation, SunShine, Radiation, WSPrevailing, WDPrevailing, WSMax, WDMax", Day1))
        ' Day2's base is 20, so its air temperature runs from 20 to 22.
        Assert.Equal("20 22", Daily("AirTemperatureMin, AirTemperatureMax", Day2))
        ' Today has no samples, so its row is marked incomplete and holds 99999.
        Assert.Equal("f 99999 99999", Daily("ISComplete, AirTemperatureMin, RainSum", Date.Today))
    End Sub

    <Fact>
    Public Sub GeneratingADayAgainUpdatesItsRow()
        Reset("Air Temperature", "Rain", "Sunshine")
        ThreeSamples("Air Temperature", Day1, 10)
        ThreeSamples("Rain", Day1, 1)
        ThreeSamples("Sunshine", Day1, 29)
        ' A small pool: each connection that a day's queries leave open takes one of its ten.
        Dim connection As String = New clsDataBase("").GetRegKey(clsDataBase.regAdd, "ICSDBConnectionString")
        ' SqlClient waits up to Connect Timeout for a free pooled connection, so with two seconds
        ' an exhausted pool fails the run quickly instead of hanging.
        SetConnection(connection & ";Max Pool Size=10;Connect Timeout=2")
        Try
            Generate(Day1, Day1)
            ' Reset numbers the aliases from 1 in the order given, so SensorID 3 is Sunshine;
            ' every value left rises by 5.
            Sql("UPDATE tblSampling SET Value = Value + 5; DELETE FROM tblSampling WHERE SensorID = 3")
            Generate(Day1, Day1)
        Finally
            SetConnection(connection)
        End Try
        ' The second run replaced Day1's row instead of adding one: air now runs 15 to 17, and
        ' rain is 6 + 7 + 8 = 21.
        Assert.Equal("1", Sql("SELECT count(*) FROM tblDaily"))
        ' Rain has a new real value; sunshine has none now, so its earlier value stays.
        Assert.Equal("15 17 21 1.5", Daily("AirTemperatureMin, AirTemperatureMax, RainSum, SunShine", Day1))
    End Sub

    <Fact>
    Public Sub ANorthWindIsWrittenAs360()
        Reset("Wind Speed", "Wind Direction")
        ThreeSamples("Wind Speed", Day1, 4)
        ThreeSamples("Wind Direction", Day1, 0)
        Sql("UPDATE tblSampling SET Value = 0 WHERE SensorID = 2")
        Generate(Day1, Day1)
        ' SensorID 2 is Wind Direction, so every direction is 0. Speeds of 4, 5 and 6 give a
        ' prevailing speed of 5 and a maximum of 6, and a direction of 0 is written as 360.
        Assert.Equal("5 360 6 360", Daily("WSPrevailing, WDPrevailing, WSMax, WDMax", Day1))
    End Sub

    <Fact>
    Public Sub WithGenerateFromSamplingFalseTheDayComesFromTblFRC()
        Reset("Air Temperature", "Wind Speed", "Wind Direction")
        ThreeSamples("Air Temperature", Day1, 10, "tblFRC")
        ThreeSamples("Air Temperature", Day1, 50)
        ' Day1's wind is in tblFRC alone, Day2's in tblSampling alone.
        ThreeSamples("Wind Speed", Day1, 4, "tblFRC")
        ThreeSamples("Wind Direction", Day1, 200, "tblFRC")
        ThreeSamples("Wind Speed", Day2, 7)
        ThreeSamples("Wind Direction", Day2, 300)
        Dim settings As Global.CorrectTblSampling.My.MySettings = Global.CorrectTblSampling.My.MySettings.Default
        settings("GenerateFromSampling") = False
        Try
            Generate(Day1, Day2)
        Finally
            settings("GenerateFromSampling") = True
        End Try
        ' For Day1, the tblFRC values 10 to 12 are used rather than tblSampling's 50 to 52.
        Assert.Equal("10 12 11", Daily("AirTemperatureMin, AirTemperatureMax, AirTemperatureAvg", Day1))
        Assert.Equal("6 202", Daily("WSMax, WDMax", Day1))
        ' Day2's wind has no tblFRC rows and still comes out, from tblSampling: a maximum speed of
        ' 9 with direction 302.
        Assert.Equal("9 302", Daily("WSMax, WDMax", Day2))
    End Sub

    <Fact>
    Public Sub TheHiddenOptionsEmptyTblDailyAndTblFRC()
        Reset("Air Temperature")
        Sql("INSERT INTO tblDaily (WMOCode, DateTimeMilady) VALUES ('" & WMO & "', '2001-01-01')")
        ThreeSamples("Air Temperature", Day1, 10, "tblFRC")
        Dim form As frmMain = Generate(Day1, Day1, Sub(f)
                                                       f.ckDaily.Checked = True
                                                       f.ckFRC.Checked = True
                                                   End Sub)
        Assert.Equal("0 1", Sql("SELECT (SELECT count(*) FROM tblFRC) || ' ' || (SELECT count(*) FROM tblDaily)"))
        ' Logged gives empty text when today's DB log file does not exist, so this check also
        ' passes when nothing was logged.
        Assert.DoesNotContain("Sherink_DB ", Logged(form, "DB"))
    End Sub

    <Fact>
    Public Sub EvaporationComesFromTheWaterLevelWhenTheStationHasOne()
        Reset("Evaporation", "Water Level")
        ThreeSamples("Evaporation", Day2, 1)
        Dim form As New frmMain
        Dim evaporation As Single
        form.db.GetEvaporation(evaporation, Format(Day2, "yyyy/MM/dd"), WMO)
        ' While the station has a Water Level alias, evaporation is taken from water level, which
        ' has no samples yet, so the result is 99999.
        Assert.Equal(99999.0F, evaporation)
        Sql("DELETE FROM tbljoinSensorType_loggerModule WHERE SensorAliasName = 'Water Level'")
        form.db.GetEvaporation(evaporation, Format(Day2, "yyyy/MM/dd"), WMO)
        ' Without that alias, the Evaporation samples are summed: 1 + 2 + 3 = 6.
        Assert.Equal(6.0F, evaporation)
        Reset("Water Level")
        Sample("Water Level", Day1.AddHours(5).AddMinutes(50), 152.4)
        Sample("Water Level", Day2.AddHours(5).AddMinutes(50), 150.1)
        form.db.GetEvaporation(evaporation, Format(Day2, "yyyy/MM/dd"), WMO)
        ' The drop between the two 05:50 readings, 152.4 − 150.1, is 2.3.
        Assert.Equal(2.3F, evaporation)
    End Sub

    <Fact>
    Public Sub RadiationIsSummedOverTimeOrTakenAsTotal()
        Reset("Radiation")
        Dim form As New frmMain
        Assert.Equal(99999, form.getRadiation(New DataTable, WMO, Day2))
        Sample("Radiation", Day2.AddHours(9), 200)
        Sample("Radiation", Day2.AddHours(9).AddMinutes(1), 500)
        Sample("Radiation", Day2.AddHours(19), 900)
        ' The result 3 is 500 times the 60 seconds after the 09:00 sample, divided by 10000; the
        ' 19:00 sample adds nothing.
        Assert.Equal(3, form.getRadiation(New DataTable, WMO, Day2))
        Reset("TotalRadiation")
        Sample("TotalRadiation", Day2.AddHours(12), 4321)
        ' With a TotalRadiation sensor, its value of 4321 is taken as it stands.
        Assert.Equal(4321, form.getRadiation(New DataTable, WMO, Day2))
    End Sub
End Class

Imports System.ServiceProcess
Public Class frmMain
    ''' <summary>
    ''' One day's aggregated readings for one station. The report loop presets every Single field to
    ''' 99999 before any query runs, and the update branch later tests for that value to decide
    ''' which partial updates to run. The dt field holds the day as text in "yyyy/MM/dd HH:mm" form,
    ''' and each field maps onto one column of the single-row table that is written to the daily
    ''' table.
    ''' </summary>
    Public Structure DailyParametr
        ''' <summary>
        ''' Kept as text and parsed back with CDate wherever a date is needed. Its time part is the
        ''' current clock time while the day is being queried, and it is pinned to 23:59 once the
        ''' day counts as complete.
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
        Dim Radiation As Single
        Dim WaperPressure As Single
        Dim WDPrevailing As Single
        Dim WsPrevailing As Single
    End Structure

    ''' <summary>
    ''' Registry path under HKEY_LOCAL_MACHINE. Both the database connection string and the station
    ''' code are read from this path.
    ''' </summary>
    Public Const regAdd As String = "Software\Lordabex\AWS\Config"
    ''' <summary>
    ''' Folder the application runs from. WriteLogs puts its log files in the "log" folder beneath
    ''' it.
    ''' </summary>
    Public AppAdd As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Built while the form is constructed, so the registry read happens before Load runs. If that
    ''' read fails, GetRegKey hands an empty string to clsDataBase as the connection string.
    ''' </summary>
    Public WithEvents db As New clsDataBase(GetRegKey(regAdd, "ICSDBConnectionString"))
    Private Sub Label1_Click(sender As System.Object, e As System.EventArgs) Handles Label1.Click

    End Sub
    ''' <summary>
    ''' Resets the option boxes and finds the earliest sampling time for the configured station.
    ''' That time becomes the default start of the range, so a run covers all available data unless
    ''' the user changes it.
    ''' </summary>
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            WriteLogs("ver  is 921112", "info")
            ' With both delete options unchecked, Generate keeps the existing daily rows and FRC
            ' rows unless the user opts in.
            ckDaily.Checked = False
            ckFRC.Checked = False
            ckShrink.Checked = True
            Dim lastdateindatabase As DateTime
            Dim WmoList As New List(Of String)
            ' Only one station code is configured, so the list holds a single entry and every
            ' later use reads index 0.
            WmoList.Add(GetRegKey(regAdd, "WMOCode"))
            ' The variable goes in uninitialised. The comparison that follows treats a fixed
            ' sentinel time as meaning that no samples exist.
            db.GetFirstdataTimeInsampling(lastdateindatabase, WmoList.Item(0))
            If (lastdateindatabase = CDate("2000/01/01 00:00")) Then
                MsgBox("There isn't any data for generate Report")
                WriteLogs("There isn't any data for generate Report", WmoList.Item(0))
            Else
                ' The station code doubles as the log tag, so this line lands in that station's
                ' daily log file.
                WriteLogs(lastdateindatabase.ToString, WmoList.Item(0))
                ' The picker keeps the full time, but Generate later truncates it to midnight of
                ' the chosen day.
                dtStart.Value = lastdateindatabase
            End If

        Catch ex As Exception
            ' On failure, shows the error text and then the two raw registry values, one per box.
            ' A missing key shows as an empty box, because GetRegKey returns an empty string.
            MsgBox(ex.Message)
            MsgBox(GetRegKey(regAdd, "ICSDBConnectionString"))
            MsgBox(GetRegKey(regAdd, "WMOCode"))
        End Try


    End Sub
    ''' <summary>
    ''' Reads a value under HKEY_LOCAL_MACHINE. The key is opened read-only. Any failure, including
    ''' a missing key, returns an empty string; a missing value under an existing key returns Nothing.
    ''' </summary>
    Public Function GetRegKey(ByVal KeyAddress As String, ByVal DataName As String)
        Try
            Dim myKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
            Dim sysKey As Microsoft.Win32.RegistryKey = myKey.OpenSubKey(KeyAddress)
            ' The function has no As clause, so it returns Object. Callers receive whatever type
            ' the stored value has, for example a String for a string value.
            GetRegKey = sysKey.GetValue(DataName)
            sysKey.Close()
            myKey.Close()
        Catch ex As Exception
            GetRegKey = ""
        End Try
    End Function
    ''' <summary>
    ''' Appends one line to AppAdd\log\&lt;Tag&gt;_&lt;MMdd&gt;.txt. The name has four digits, month
    ''' then day, and no year, so the same file is reused on that calendar day every year. An empty
    ''' Tag gives a name that starts with the underscore. Any failure, such as a missing log folder,
    ''' is swallowed, so logging never interrupts the caller.
    ''' </summary>
    Public Sub WriteLogs(ByVal log As String, ByVal Tag As String)
        Try
            ' The second argument True opens the file in append mode. Each call opens and closes
            ' the file, so no handle stays open between calls.
            Dim objWriter As New System.IO.StreamWriter(AppAdd & "\log\" & Tag & "_" & Format(Date.Now, "MMdd") & ".txt", True)
            ' Each line is prefixed with "yyyy/MM/dd HH:mm:ss:" in local time.
            objWriter.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & ":" + log)
            objWriter.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the day's radiation for one station. Rate samples are integrated over a 24-hour
    ''' window, while a precomputed total is taken as it is. A failure returns 99999, the same
    ''' no-value marker the report uses. If the window holds a single rate sample, or the sensor
    ''' name matches neither case, the function is never assigned and returns the Double default of
    ''' 0. tblValue is filled as a side effect.
    ''' </summary>
    Public Function getRadiation(ByRef tblValue As DataTable, ByVal Wmocode As String, ByVal dt As Date) As Double
        WriteLogs("getRadiation start", Wmocode)
        ' The window ends at 18:00 on the given day and starts 24 hours earlier, at 18:00 of the
        ' previous day. The time part of dt is discarded.
        Dim dtend As DateTime = CDate(Format(dt, "yyyy/MM/dd  18:00:00"))
        Dim dtStart As DateTime = dtend.AddHours(-24)
        Try
            WriteLogs("dtend  " & dtend.ToString, Wmocode)
            WriteLogs("dtStart  " & dtStart.ToString, Wmocode)
            ' This fills tblValue with rows for the window. Only the first row's sensorName
            ' decides how all the rows are treated.
            db.usp_tblsampling_Radiation(tblValue, Wmocode, dtStart, dtend)
            WriteLogs(tblValue.Rows.Count - 1, Wmocode)
            ' Reading Rows(0) throws on an empty table. That exception reaches the outer catch and
            ' yields 99999.
            WriteLogs(tblValue.Rows(0)("sensorName").ToString, Wmocode)
            WriteLogs(tblValue.Rows(0)("Value").ToString, Wmocode)
            Select Case tblValue.Rows(0)("sensorName").ToString
                Case "Radiation"
                    Dim value(0) As Single
                    Dim dtf(0) As DateTime
                    ' Builds parallel arrays of values and times, one slot per row. ReDim Preserve
                    ' grows each array by one element per row while keeping the earlier entries.
                    For Index As Integer = 0 To tblValue.Rows.Count - 1
                        ReDim Preserve value(Index)
                        value(Index) = tblValue.Rows(Index).Item("Value")
                        ReDim Preserve dtf(Index)
                        ' The time comes from SampleDateTime. It falls back to FRCDateTime when
                        ' that column is absent or its value can't be stored as a DateTime.
                        Try
                            dtf(Index) = tblValue.Rows(Index).Item("SampleDateTime")
                        Catch ex As Exception
                            dtf(Index) = tblValue.Rows(Index).Item("FRCDateTime")
                        End Try
                    Next
                    Dim sumRadiatoin As Double = 0
                    Dim secondsBetween As Long = 0
                    If dtf.Length <= 1 Then
                    Else
                        Try
                            ' Each interval between neighbouring samples is weighted by the value
                            ' at its end. On the last index, dtf(Index + 1) is out of range, and
                            ' the empty catch ends the loop with every adjacent pair already
                            ' summed. For example, samples 600 s apart with values 0, 500 and 400
                            ' give 600*500 + 600*400 = 540000.
                            For Index As Integer = 0 To dtf.Count - 1
                                secondsBetween = DateDiff(DateInterval.Second, dtf(Index), dtf(Index + 1))
                                sumRadiatoin = sumRadiatoin + (secondsBetween * value(Index + 1))
                            Next
                        Catch ex As Exception

                        End Try

                        ' Scales the sum down by 10000. Continuing the example, 540000 becomes 54.
                        getRadiation = sumRadiatoin / 10000
                    End If
                    WriteLogs("getRadiation " & sumRadiatoin, Wmocode)
                    WriteLogs("getRadiation 1  " & sumRadiatoin / 10000, Wmocode)



                Case "TotalRadiation"
                    ' A "TotalRadiation" sensor already reports the day's figure, so the first
                    ' row's value is returned as it is.
                    getRadiation = CDbl(tblValue.Rows(0)("Value"))
            End Select
        Catch ex As Exception
            WriteLogs("Radiation:" & ex.Message, Wmocode)
            getRadiation = 99999
        End Try

    End Function
    ''' <summary>
    ''' Walks one day at a time from the given time through the date in the end picker. For each day
    ''' it collects database aggregates, spot readings at hours 3, 9 and 15, radiation and wind into
    ''' a DailyParametr. It then writes the result as a single-row table, inserting it or updating
    ''' the existing row. This runs on the worker thread started by GenerateReportFromSampling.
    ''' </summary>
    Public Sub trGenerateReportFromSampling(ByVal lastdateindatabase As DateTime, ByVal WMOCode As String)
        ' Lets this worker thread set lblName.Text without the cross-thread check throwing.
        CheckForIllegalCrossThreadCalls = False

        Try
            WriteLogs("GenerateReport Time" & lastdateindatabase, WMOCode)
            ' Compares zero-padded "yyyy/MM/dd" strings. These sort in the same order as the
            ' dates, so the loop includes the end day itself.
            While Format(lastdateindatabase, "yyyy/MM/dd") <= Format(dtend.Value, "yyyy/MM/dd")
                WriteLogs("Time OF Generate Report" & lastdateindatabase, WMOCode)
                lblName.Text = Format(lastdateindatabase, "yyyy/MM/dd")
                Dim parameter As New DailyParametr
                ' 99999 marks "no value". Any field that no query sets keeps it, and the
                ' insert/update step tests for it.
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
                Dim lastUpdateTime As DateTime
                Dim IScomplete As Boolean = False
                ' The day plus the current clock time. The queries made before the completeness
                ' check below see this time. The later ones (sunshine, radiation, wind, spot
                ' hours) see 23:59 for past days.
                parameter.dt = Format(lastdateindatabase, "yyyy/MM/dd") & " " & Format(Date.Now, "HH:mm")
                Dim tblSensorValue As New DataTable
                ' The result is expected to hold one row per sensor, keyed by SensorAliasName,
                ' with Avg, Max and Min columns that are read below.
                db.GetDailyAggregateparameter(tblSensorValue, parameter.dt, WMOCode)
                ' Minimum and maximum temperature come from dedicated calls keyed by date only,
                ' not from the aggregate table.
                db.GetMintemp(parameter.Temp_Min, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                db.GetMaxtemp(parameter.Temp_Max, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                WriteLogs("  parameter.Temp_Max " & parameter.Temp_Max, WMOCode)
                WriteLogs("  parameter.Temp_Min " & parameter.Temp_Min, WMOCode)
                For i As Integer = 0 To tblSensorValue.Rows.Count - 1
                    WriteLogs("Trim(UCase(tblSensorValue.Rows(i).Item(""SensorAliasName"").ToString))" & (UCase(tblSensorValue.Rows(i).Item("SensorAliasName").ToString).Replace(" ", "")), WMOCode)
                    ' Aliases are uppercased and stripped of spaces before matching, so "Soil
                    ' Temperature 5 cm" becomes "SOILTEMPERATURE5CM" and hits the 5 cm case.
                    ' Unmatched aliases are ignored and their fields stay 99999. When an alias
                    ' appears twice, the later row wins.
                    Select Case (UCase(tblSensorValue.Rows(i).Item("SensorAliasName").ToString).Replace(" ", ""))

                        Case ("AIRTEMPERATURE"), ("TEMPERATURE")
                            ' Item returns Object, which is converted implicitly to Single. A
                            ' DBNull here throws to the outermost catch, which ends the run for
                            ' this day and every later day.
                            parameter.Temp_avg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.Temp_avg " & parameter.Temp_avg, WMOCode)
                        Case ("HUMIDITY"), ("REL.HUMIDITY"), ("RELATIVEHUMIDITY")
                            ' Humidity has its own Try, so a bad value is logged and the loop
                            ' continues. Any field assigned before the failure keeps its new
                            ' value.
                            Try
                                parameter.Humidity_Max = tblSensorValue.Rows(i).Item("Max")
                                parameter.Humidity_Min = tblSensorValue.Rows(i).Item("Min")
                                parameter.Humidity_AVG = tblSensorValue.Rows(i).Item("Avg")
                                WriteLogs("  parameter.Humidity_Max " & parameter.Humidity_Max, WMOCode)
                                WriteLogs("  parameter.Humidity_Min " & parameter.Humidity_Min, WMOCode)
                            Catch ex As Exception
                                WriteLogs("1" & ex.Message, WMOCode)
                            End Try

                        Case ("SURFACETEMPERATURE")
                            parameter.Surface_Max = tblSensorValue.Rows(i).Item("Max")
                            parameter.Surface_Min = tblSensorValue.Rows(i).Item("Min")
                            WriteLogs("  parameter.Surface_Max " & parameter.Surface_Max, WMOCode)
                            WriteLogs("  parameter.Surface_Min " & parameter.Surface_Min, WMOCode)

                        Case ("QFF")
                            parameter.QFF_Avg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.QFF_Avg " & parameter.QFF_Avg, WMOCode)
                        ' Four spellings are accepted for each soil depth, with or without an
                        ' underscore and with or without the "CM" suffix.
                        Case ("SOILTEMPERATURE5"), ("SOILTEMPERATURE_5"), ("SOILTEMPERATURE_5CM"), ("SOILTEMPERATURE5CM")
                            parameter.SoilTemp5 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp5 " & parameter.SoilTemp5, WMOCode)
                        Case ("SOILTEMPERATURE10"), ("SOILTEMPERATURE_10"), ("SOILTEMPERATURE_10CM"), ("SOILTEMPERATURE10CM")
                            parameter.SoilTemp10 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp10 " & parameter.SoilTemp10, WMOCode)
                        Case ("SOILTEMPERATURE20"), ("SOILTEMPERATURE_20"), ("SOILTEMPERATURE_20CM"), ("SOILTEMPERATURE20CM")
                            parameter.SoilTemp20 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp20 " & parameter.SoilTemp20, WMOCode)
                        Case ("SOILTEMPERATURE50"), ("SOILTEMPERATURE_50"), ("SOILTEMPERATURE_50CM"), ("SOILTEMPERATURE50CM")
                            parameter.SoilTemp50 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp50 " & parameter.SoilTemp50, WMOCode)
                        Case ("SOILTEMPERATURE100"), ("SOILTEMPERATURE_100"), ("SOILTEMPERATURE_100CM"), ("SOILTEMPERATURE100CM")
                            parameter.SoilTemp100 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp100 " & parameter.SoilTemp100, WMOCode)
                        Case ("SOILTEMPERATURE30"), ("SOILTEMPERATURE_30"), ("SOILTEMPERATURE_30CM"), ("SOILTEMPERATURE30CM")
                            parameter.SoilTemp30 = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.SoilTemp30 " & parameter.SoilTemp30, WMOCode)
                        Case ("AIRPRESSURE")
                            parameter.AirPressure_AVG = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.AirPressure_AVG " & parameter.AirPressure_AVG, WMOCode)
                        Case ("WETTEMPERATURE")
                            parameter.WetTempAvg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.WETTEMPERATURE " & parameter.WetTempAvg, WMOCode)
                        Case ("DEWPOINT")
                            parameter.DEWPOINTAvg = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.DEWPOINT " & parameter.DEWPOINTAvg, WMOCode)
                        Case ("VAPORPRESSURE")
                            parameter.WaperPressure = tblSensorValue.Rows(i).Item("Avg")
                            WriteLogs("  parameter.WaperPressure " & parameter.WaperPressure, WMOCode)
                    End Select
                Next
                ' Evaporation is looked up by date only. Rain is looked up with the full dt, which
                ' still carries the current clock time at this point.
                db.GetEvaporation(parameter.Evaporation, Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                WriteLogs("parameter.Evaporation " & parameter.Evaporation.ToString, WMOCode)
                db.GetRainSum(parameter.Rain_Sum, parameter.dt, WMOCode)
                WriteLogs("  parameter.Rain_Sum " & parameter.Rain_Sum, WMOCode)
                ' Today's row is partial: IScomplete is False and lastUpdateTime is now. A past
                ' day is marked complete, its dt is pinned to 23:59, and lastUpdateTime becomes
                ' today's date at 23:59, because the time part is read from the already-pinned dt.
                If Format(CDate(parameter.dt), "yyyy/MM/dd") = Format(Date.Now, "yyyy/MM/dd") Then
                    IScomplete = False
                    lastUpdateTime = Date.Now
                Else
                    IScomplete = True
                    parameter.dt = Format(CDate(parameter.dt), "yyyy/MM/dd") & " 23:59"
                    ' The text "yyyy/MM/dd HH:mm" is converted implicitly to DateTime on
                    ' assignment.
                    lastUpdateTime = Format(Date.Now, "yyyy/MM/dd") & " " & Format(CDate(parameter.dt), "HH:mm")

                End If
                WriteLogs("ISComplete" & IScomplete, WMOCode)
                db.GetSunShine(parameter.SunShine, parameter.dt, WMOCode)
                WriteLogs("  parameter.SunShine " & parameter.SunShine, WMOCode)
                Dim tblvalu As New DataTable
                ' Uses the final dt, so the radiation window ends at 18:00 of this day. A failure
                ' inside getRadiation stores 99999 here.
                parameter.Radiation = getRadiation(tblvalu, WMOCode, parameter.dt)
                WriteLogs("  parameter.Radiation " & parameter.Radiation, WMOCode)
                Try
                    WriteLogs("Start Calculate WsPrevailing and WDPrevailing ", WMOCode)
                    ' Wind lookups sit in their own Try blocks. A failure leaves the 99999 presets
                    ' in place and the day still gets written.
                    db.GetWindPrevelling(parameter.WsPrevailing, parameter.WDPrevailing, parameter.dt, WMOCode)
                    WriteLogs("  parameter.WsPrevailing " & parameter.WsPrevailing, WMOCode)
                    WriteLogs("  parameter.WDPrevailing " & parameter.WDPrevailing, WMOCode)
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try

                Try
                    db.GetWindspeedMaxAndDirection(parameter.WindSpeed_Max, parameter.WindDirection_Max, parameter.dt, WMOCode)
                    WriteLogs("  parameter.WindSpeed_Max " & parameter.WindSpeed_Max, WMOCode)
                    WriteLogs("  parameter.WindDirection_Max " & parameter.WindDirection_Max, WMOCode)
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try

                ' Three passes for hours 3, 9 and 15 share one table, which is emptied between
                ' passes. An exception in any pass skips the remaining passes, and their fields
                ' stay 99999.
                Try
                    Try
                        Dim tblValus As New DataTable
                        WriteLogs(" GetSensorValueByDateatSpesialHours  datetime:" & parameter.dt & "  WMO:" & WMOCode & "  Hours:3", WMOCode)
                        db.GetSensorValueByDateatSpesialHours(parameter.dt, tblValus, WMOCode, 3)
                        ' Rows are read only when the table holds two or more rows. A single-row
                        ' result leaves the fields for that hour at 99999.
                        If tblValus.Rows.Count - 1 > 0 Then
                            For i As Integer = 0 To tblValus.Rows.Count - 1
                                WriteLogs(" tblValus.Rows(i).Item(""sampleDateTime"").ToString " & tblValus.Rows(i).Item("sampleDateTime").ToString, WMOCode)
                                WriteLogs(" tblValus.Rows(i).Item(""SensorAliasName"").ToString " & tblValus.Rows(i).Item("SensorAliasName").ToString, WMOCode)
                                WriteLogs(" tblValus.Rows(i).Item(""Value"").ToString " & tblValus.Rows(i).Item("Value").ToString, WMOCode)

                                WriteLogs("Time=3", WMOCode)
                                ' This alias set is narrower than the aggregate pass:
                                ' "TEMPERATURE" and "RELATIVEHUMIDITY" are not matched here.
                                Select Case (UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", ""))

                                    Case ("QFF")
                                        parameter.QFF_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_03" & parameter.QFF_03, WMOCode)
                                    Case ("HUMIDITY"), ("REL.HUMIDITY")
                                        parameter.Humidity_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_03" & parameter.Humidity_03, WMOCode)
                                    Case ("AIRPRESSURE")
                                        parameter.AirPressure_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_03" & parameter.AirPressure_03, WMOCode)
                                    Case ("AIRTEMPERATURE")
                                        parameter.Temp_03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_03" & parameter.Temp_03, WMOCode)
                                    Case ("WETTEMPERATURE")
                                        parameter.WetTemp03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp03" & parameter.WetTemp03, WMOCode)
                                    Case ("DEWPOINT")
                                        parameter.DEWPOINT03 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT03" & parameter.DEWPOINT03, WMOCode)
                                End Select
                            Next
                        End If
                        Try
                            ' Empties the shared table so the 9-hour pass starts from no rows.
                            tblValus.Rows.Clear()
                        Catch ex As Exception

                        End Try
                        WriteLogs(" GetSensorValueByDateatSpesialHours  datetime:" & parameter.dt & "  WMO:" & WMOCode & "  Hours:9", WMOCode)
                        db.GetSensorValueByDateatSpesialHours(parameter.dt, tblValus, WMOCode, 9)
                        If tblValus.Rows.Count - 1 > 0 Then
                            For i As Integer = 0 To tblValus.Rows.Count - 1
                                WriteLogs(" tblValus.Rows(i).Item(""sampleDateTime"").ToString " & tblValus.Rows(i).Item("sampleDateTime").ToString, WMOCode)
                                WriteLogs(" tblValus.Rows(i).Item(""SensorAliasName"").ToString " & tblValus.Rows(i).Item("SensorAliasName").ToString, WMOCode)
                                WriteLogs(" tblValus.Rows(i).Item(""Value"").ToString " & tblValus.Rows(i).Item("Value").ToString, WMOCode)

                                WriteLogs("Time=9", WMOCode)
                                Select Case (UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", ""))
                                    Case ("QFF")
                                        parameter.QFF_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_09" & parameter.QFF_09, WMOCode)
                                    Case ("HUMIDITY"), ("REL.HUMIDITY")
                                        parameter.Humidity_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_09" & parameter.Humidity_09, WMOCode)
                                    Case ("AIRPRESSURE")
                                        parameter.AirPressure_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_09" & parameter.AirPressure_09, WMOCode)
                                    Case ("AIRTEMPERATURE")
                                        parameter.Temp_09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_09" & parameter.Temp_09, WMOCode)
                                    Case ("WETTEMPERATURE")
                                        parameter.WetTemp09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp09" & parameter.WetTemp09, WMOCode)
                                    Case ("DEWPOINT")
                                        parameter.DEWPOINT09 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT09" & parameter.DEWPOINT09, WMOCode)

                                End Select
                            Next
                        End If
                        Try
                            tblValus.Rows.Clear()
                        Catch ex As Exception

                        End Try
                        WriteLogs(" GetSensorValueByDateatSpesialHours  datetime:" & parameter.dt & "  WMO:" & WMOCode & "  Hours:15", WMOCode)
                        db.GetSensorValueByDateatSpesialHours(parameter.dt, tblValus, WMOCode, 15)
                        If tblValus.Rows.Count - 1 > 0 Then
                            For i As Integer = 0 To tblValus.Rows.Count - 1
                                WriteLogs(" tblValus.Rows(i).Item(""sampleDateTime"").ToString " & tblValus.Rows(i).Item("sampleDateTime").ToString, WMOCode)
                                WriteLogs(" tblValus.Rows(i).Item(""SensorAliasName"").ToString " & tblValus.Rows(i).Item("SensorAliasName").ToString, WMOCode)
                                WriteLogs(" tblValus.Rows(i).Item(""Value"").ToString " & tblValus.Rows(i).Item("Value").ToString, WMOCode)

                                WriteLogs("Time=15", WMOCode)
                                Select Case (UCase(tblValus.Rows(i).Item("SensorAliasName").ToString).Replace(" ", ""))

                                    Case ("QFF")
                                        parameter.QFF_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("  parameter.QFF_15" & parameter.QFF_15, WMOCode)
                                    Case ("HUMIDITY"), ("REL.HUMIDITY")
                                        parameter.Humidity_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs(" Humidity_15" & parameter.Humidity_15, WMOCode)
                                    Case ("AIRPRESSURE")
                                        parameter.AirPressure_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.AirPressure_15" & parameter.AirPressure_15, WMOCode)
                                    Case ("AIRTEMPERATURE")
                                        parameter.Temp_15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.Temp_15" & parameter.Temp_15, WMOCode)
                                    Case ("WETTEMPERATURE")
                                        parameter.WetTemp15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.WetTemp15" & parameter.WetTemp15, WMOCode)
                                    Case ("DEWPOINT")
                                        parameter.DEWPOINT15 = tblValus.Rows(i).Item("Value")
                                        WriteLogs("parameter.DEWPOINT15" & parameter.DEWPOINT15, WMOCode)
                                End Select
                            Next
                        End If
                    Catch ex As Exception
                        WriteLogs(ex.Message, WMOCode)
                    End Try
                Catch ex As Exception
                    WriteLogs(ex.Message, WMOCode)
                End Try

                Try
                    ' A direction of 0 with a nonzero speed becomes 360. For example, speed 4 with
                    ' direction 0 is stored as 360. Only a speed of exactly 0 keeps direction 0,
                    ' so the 99999 speed marker also turns a 0 direction into 360.
                    If parameter.WDPrevailing = 0 And parameter.WsPrevailing <> 0 Then
                        parameter.WDPrevailing = 360
                    End If
                    ' The same rule applies to the maximum-gust pair.
                    If parameter.WindDirection_Max = 0 And parameter.WindSpeed_Max <> 0 Then
                        parameter.WindDirection_Max = 360
                    End If
                    ' Columns are added without a type, so they are String columns, and every
                    ' value is converted to text on assignment. These names are the ones passed to
                    ' the insert and update calls.
                    Dim table As New Data.DataTable
                    table.Columns.Add("DateTimeMilady")
                    table.Columns.Add("AirTemperatureMax")
                    table.Columns.Add("AirTemperatureMin")
                    table.Columns.Add("AirTemperatureAvg")
                    table.Columns.Add("HumidityMin")
                    table.Columns.Add("HumidityMax")
                    table.Columns.Add("RainSum")
                    table.Columns.Add("SunShine")
                    table.Columns.Add("Evaporation")
                    table.Columns.Add("WSMax")
                    table.Columns.Add("WDMax")
                    table.Columns.Add("SurfaceTempMin")
                    table.Columns.Add("SurfaceTempMax")
                    table.Columns.Add("QFFAvg")
                    table.Columns.Add("HumidityAvg")
                    table.Columns.Add("Humidity03")
                    table.Columns.Add("Humidity09")
                    table.Columns.Add("Humidity15")
                    table.Columns.Add("Temperature03")
                    table.Columns.Add("Temperature09")
                    table.Columns.Add("Temperature15")
                    table.Columns.Add("AirPressure03")
                    table.Columns.Add("AirPressure09")
                    table.Columns.Add("AirPressure15")
                    table.Columns.Add("QFF03")
                    table.Columns.Add("QFF09")
                    table.Columns.Add("QFF15")
                    table.Columns.Add("IScomplete")
                    table.Columns.Add("WMOCode")
                    table.Columns.Add("WetTemp03")
                    table.Columns.Add("WetTemp09")
                    table.Columns.Add("WetTemp15")
                    table.Columns.Add("DEWPOINT03")
                    table.Columns.Add("DEWPOINT09")
                    table.Columns.Add("DEWPOINT15")
                    table.Columns.Add("SoilTemp5")
                    table.Columns.Add("SoilTemp10")
                    table.Columns.Add("SoilTemp20")
                    table.Columns.Add("SoilTemp50")
                    table.Columns.Add("SoilTemp100")
                    table.Columns.Add("AirPressureAvg")
                    table.Columns.Add("SoilTemp30")
                    table.Columns.Add("WetTempAvg")
                    table.Columns.Add("DEWPOINTAvg")
                    table.Columns.Add("Radiation")
                    table.Columns.Add("WaperPressure")
                    table.Columns.Add("WDPrevailing")
                    table.Columns.Add("WSPrevailing")
                    table.Columns.Add("LastUpdateTime")
                    ' Exactly one row, always Rows(0), describes the day.
                    table.Rows.Add()
                    table.Rows(0)("DateTimeMilady") = parameter.dt
                    table.Rows(0)("AirTemperatureMax") = parameter.Temp_Max
                    table.Rows(0)("AirTemperatureMin") = parameter.Temp_Min
                    table.Rows(0)("AirTemperatureAvg") = parameter.Temp_avg
                    table.Rows(0)("HumidityMin") = parameter.Humidity_Min
                    table.Rows(0)("HumidityMax") = parameter.Humidity_Max
                    table.Rows(0)("RainSum") = parameter.Rain_Sum
                    table.Rows(0)("SunShine") = parameter.SunShine
                    table.Rows(0)("Evaporation") = parameter.Evaporation
                    table.Rows(0)("WSMax") = parameter.WindSpeed_Max
                    table.Rows(0)("WDMax") = parameter.WindDirection_Max
                    table.Rows(0)("SurfaceTempMin") = parameter.Surface_Min
                    table.Rows(0)("SurfaceTempMax") = parameter.Surface_Max
                    table.Rows(0)("QFFAvg") = parameter.QFF_Avg
                    table.Rows(0)("HumidityAvg") = parameter.Humidity_AVG
                    table.Rows(0)("Humidity03") = parameter.Humidity_03
                    table.Rows(0)("Humidity09") = parameter.Humidity_09
                    table.Rows(0)("Humidity15") = parameter.Humidity_15
                    table.Rows(0)("Temperature03") = parameter.Temp_03
                    table.Rows(0)("Temperature09") = parameter.Temp_09
                    table.Rows(0)("Temperature15") = parameter.Temp_15
                    table.Rows(0)("AirPressure03") = parameter.AirPressure_03
                    table.Rows(0)("AirPressure09") = parameter.AirPressure_09
                    table.Rows(0)("AirPressure15") = parameter.AirPressure_15
                    table.Rows(0)("QFF03") = parameter.QFF_03
                    table.Rows(0)("QFF09") = parameter.QFF_09
                    table.Rows(0)("QFF15") = parameter.QFF_15
                    ' The Boolean is stored as its text form.
                    table.Rows(0)("IScomplete") = IScomplete
                    table.Rows(0)("WMOCode") = WMOCode
                    table.Rows(0)("WetTemp03") = parameter.WetTemp03
                    table.Rows(0)("WetTemp09") = parameter.WetTemp09
                    table.Rows(0)("WetTemp15") = parameter.WetTemp15
                    table.Rows(0)("DEWPOINT03") = parameter.DEWPOINT03
                    table.Rows(0)("DEWPOINT09") = parameter.DEWPOINT09
                    table.Rows(0)("DEWPOINT15") = parameter.DEWPOINT15
                    table.Rows(0)("SoilTemp5") = parameter.SoilTemp5
                    table.Rows(0)("SoilTemp10") = parameter.SoilTemp10
                    table.Rows(0)("SoilTemp20") = parameter.SoilTemp20
                    table.Rows(0)("SoilTemp50") = parameter.SoilTemp50
                    table.Rows(0)("SoilTemp100") = parameter.SoilTemp100
                    table.Rows(0)("AirPressureAvg") = parameter.AirPressure_AVG
                    table.Rows(0)("SoilTemp30") = parameter.SoilTemp30
                    table.Rows(0)("WetTempAvg") = parameter.WetTempAvg
                    table.Rows(0)("DEWPOINTAvg") = parameter.DEWPOINTAvg
                    table.Rows(0)("Radiation") = parameter.Radiation
                    table.Rows(0)("WaperPressure") = parameter.WaperPressure
                    table.Rows(0)("WDPrevailing") = parameter.WDPrevailing
                    table.Rows(0)("WSPrevailing") = parameter.WsPrevailing
                    table.Rows(0)("LastUpdateTime") = lastUpdateTime

                    WriteLogs("Inser or update Start", WMOCode)
                    WriteLogs(Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode)
                    ' A day with no existing row is inserted whole. For an existing day,
                    ' Update_tblDaily runs first, followed by targeted updates only for fields
                    ' that got a real value in this pass.
                    If Not db.IsDateExist(Format(CDate(parameter.dt), "yyyy/MM/dd"), WMOCode) Then
                        WriteLogs("Inser  Start", WMOCode)
                        db.InsertINtotblDaily(table)
                    Else
                        WriteLogs(" Update Start", WMOCode)
                        db.Update_tblDaily(table)
                        WriteLogs(" Update End", WMOCode)

                        If parameter.Evaporation <> 99999 Then
                            db.Update_tblDailyUpdateEvaporation(table)
                        End If

                        ' Surface temperature is updated only when both minimum and maximum were
                        ' found.
                        If parameter.Surface_Max <> 99999 And parameter.Surface_Min <> 99999 Then
                            WriteLogs(" Surface Start", WMOCode)
                            db.Update_tblDailyUpdateSurface(table)
                            WriteLogs(" Update End", WMOCode)
                        End If

                        If parameter.Rain_Sum <> 99999 Then
                            WriteLogs(" Rain update Start", WMOCode)
                            db.Update_tblDailyUpdateRain(table)
                            WriteLogs("Rain Update End", WMOCode)
                        End If

                        If parameter.SunShine <> 99999 Then
                            WriteLogs(" SunShine update Start", WMOCode)
                            db.Update_tblDailyUpdateSunShine(table)
                            WriteLogs(" SunShine update end", WMOCode)
                        End If
                    End If
                    WriteLogs("Inser End", WMOCode)

                Catch ex As Exception
                    ' A failure while building or writing one day is logged, and the loop still
                    ' advances to the next day.
                    WriteLogs(ex.Message, WMOCode)
                End Try
                ' Advances one day from dt. The time part carried over (clock time or 23:59)
                ' doesn't matter, because the next iteration rebuilds dt from the date and the
                ' current clock.
                lastdateindatabase = CDate(parameter.dt).AddDays(1)

                WriteLogs("lastdateindatabase" & lastdateindatabase.ToString, WMOCode)
            End While
        Catch ex As Exception
            ' Reached by failures outside the per-day Try blocks. Such a failure ends the whole
            ' run at the current day.
            WriteLogs("GenerateReport" & ex.Message, WMOCode)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the generation on a new thread, and Join blocks the caller until it finishes. The 500
    ''' ms sleep before Join doesn't change that: the call returns only after every day has been
    ''' processed.
    ''' </summary>
    Public Sub GenerateReportFromSampling(ByVal lastdateindatabase As DateTime, ByVal WMOCode As String)
        Dim instance As New Threading.Thread(Sub() trGenerateReportFromSampling(lastdateindatabase, WMOCode))
        instance.Start()
        Threading.Thread.Sleep(500)
        instance.Join()
    End Sub
    ''' <summary>
    ''' Order matters: stop the services, shrink the database, optionally clear the daily table,
    ''' regenerate from the picked start date, optionally clear FRC, shrink again, then restart the
    ''' services. Each step blocks until it completes.
    ''' </summary>
    Private Sub Generate_Click(sender As System.Object, e As System.EventArgs) Handles Generate.Click
        ' StopService waits until each found service has left Running and StopPending before
        ' generation touches the database.
        StopService()
        Dim lastdateindatabase As DateTime
        Dim WmoList As New List(Of String)
        db.Sherink_DB()
        ' The empty tag makes this line go to a log file whose name starts with the underscore.
        WriteLogs("db has been Sherink", "")
        If ckDaily.Checked = True Then
            ' Clearing the daily table means every regenerated day takes the insert branch instead
            ' of the update branch.
            db.DeletfromtblDaily()
        End If
        WmoList.Add(GetRegKey(regAdd, "WMOCode"))
        ' Truncates the picker value to midnight of its day, so the first day is processed in
        ' full.
        lastdateindatabase = CDate(Format(dtStart.Value, "yyyy/MM/dd") & " 00:00")
        GenerateReportFromSampling(lastdateindatabase, WmoList.Item(0))

        MsgBox("Generate recorde finish")
        WriteLogs("Generate recorde finish", WmoList.Item(0))
        If ckFRC.Checked Then
            ' The FRC deletion runs on its own thread, but Join makes this handler wait for it.
            ' deletFRC itself pauses 2 s before deleting.
            Dim instance As New Threading.Thread(Sub() deletFRC())
            instance.Start()
            instance.Join()
            MsgBox("FRC has been Clear")
            WriteLogs("FRC has been Clear", WmoList.Item(0))
        End If

        db.Sherink_DB()

        WriteLogs("db has been Sherink", WmoList.Item(0))
        ' Services are restarted in a different order from the stop order. The watchdog is stopped
        ' first and started last.
        StartService()
    End Sub
    ''' <summary>
    ''' Scans the installed services and returns the first one whose ServiceName equals the
    ''' argument. Returns Nothing when none matches.
    ''' </summary>
    Public Function FindService(ByVal servicename As String) As ServiceProcess.ServiceController
        For Each service As ServiceProcess.ServiceController In ServiceProcess.ServiceController.GetServices
            If service.ServiceName = servicename Then

                Return service
            End If
        Next
        ' Name Not Found
        Return Nothing
    End Function
    ''' <summary>
    ''' Six services, each handled in its own Try. A missing service returns Nothing, so reading
    ''' Status throws and the catch moves on to the next one. Only a service in the Stopped state is
    ''' started, and Start returns without waiting for it to reach Running.
    ''' </summary>
    Public Sub StartService()
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("AWS Sender Service")
            If Sender.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                Sender.Start()
                Sender.Refresh()
            End If
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("AWS_StandardReportService")
            If Sender.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                Sender.Start()
                Sender.Refresh()
            End If
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("GenerateDailyParameter")
            If Sender.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                Sender.Start()
                Sender.Refresh()
            End If
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("AWS Main Service")
            If Sender.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                Sender.Start()
                Sender.Refresh()

            End If
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("AWS Report Sender Service")
            If Sender.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                Sender.Start()
                Sender.Refresh()

            End If
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("WatchDogService")
            If Sender.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                Sender.Start()
                Sender.Refresh()
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Stops six services in a fixed order, starting with the watchdog. For each one found, it
    ''' requests a stop if it is running, then polls Refresh in a tight loop until the status leaves
    ''' Running and StopPending, so each service is fully down before the next.
    ''' </summary>
    Public Sub StopService()
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("WatchDogService")
            If Not Sender Is Nothing Then
                If Sender.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    Sender.Stop()
                    Sender.Refresh()
                End If
            End If
            ' Waits, refreshing the status, while the service is running or stopping. A service that
            ' is not found makes this line throw, and the catch moves on to the next service.
            While (Sender.Status = ServiceProcess.ServiceControllerStatus.Running Or Sender.Status = ServiceProcess.ServiceControllerStatus.StopPending)
                Sender.Refresh()
            End While
        Catch ex As Exception

        End Try
        Try
            ' Same pattern as the block above, applied to the next service in the stop order.
            Dim Sender As ServiceProcess.ServiceController = FindService("GenerateDailyParameter")
            If Not Sender Is Nothing Then
                If Sender.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    Sender.Stop()
                    Sender.Refresh()
                End If
            End If
            While (Sender.Status = ServiceProcess.ServiceControllerStatus.Running Or Sender.Status = ServiceProcess.ServiceControllerStatus.StopPending)
                Sender.Refresh()
            End While
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("AWS Report Sender Service")
            If Not Sender Is Nothing Then
                If Sender.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    Sender.Stop()
                    Sender.Refresh()
                End If
            End If
            While (Sender.Status = ServiceProcess.ServiceControllerStatus.Running Or Sender.Status = ServiceProcess.ServiceControllerStatus.StopPending)
                Sender.Refresh()
            End While
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("AWS Main Service")
            If Not Sender Is Nothing Then
                If Sender.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    Sender.Stop()
                    Sender.Refresh()
                End If
            End If
            While (Sender.Status = ServiceProcess.ServiceControllerStatus.Running Or Sender.Status = ServiceProcess.ServiceControllerStatus.StopPending)
                Sender.Refresh()
            End While
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("AWS Sender Service")
            If Not Sender Is Nothing Then
                If Sender.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    Sender.Stop()
                    Sender.Refresh()
                End If
            End If
            While (Sender.Status = ServiceProcess.ServiceControllerStatus.Running Or Sender.Status = ServiceProcess.ServiceControllerStatus.StopPending)
                Sender.Refresh()
            End While
        Catch ex As Exception

        End Try
        Try
            Dim Sender As ServiceProcess.ServiceController = FindService("AWS_StandardReportService")
            If Not Sender Is Nothing Then
                If Sender.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    Sender.Stop()
                    Sender.Refresh()
                End If
            End If
            While (Sender.Status = ServiceProcess.ServiceControllerStatus.Running Or Sender.Status = ServiceProcess.ServiceControllerStatus.StopPending)
                Sender.Refresh()
            End While
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Waits 2 s, keeping messages pumping, then deletes the FRC table rows through the database
    ''' class.
    ''' </summary>
    Public Sub deletFRC()
        delay(2000)
        db.deletfromtblFrc()
    End Sub
    ''' <summary>
    ''' Busy-waits for ms milliseconds. A tick is 100 ns, so ms * 10^4 ticks are needed, for example
    ''' 2000 ms gives 20,000,000 ticks. DoEvents runs on every pass of the loop. Because 10 ^ 4 is a
    ''' Double, the comparison is done in Double.
    ''' </summary>
    Public Sub delay(ByVal ms As Long)
        Dim d1 As Long = Now.Ticks
        Do While Now.Ticks - d1 < ms * (10 ^ 4)
            Application.DoEvents()
        Loop
    End Sub
    ''' <summary>
    ''' Closes the form, which ends the application if this is the main form.
    ''' </summary>
    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class

Imports System.IO
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' hold on the database behind the SQL Server stand-in (stubs/station.sh sets STATION_PSQL),
''' and on the window that the program opens.
''' </summary>
Public Module Station
    Public Const WMO As String = "40754"

    ''' <summary>Runs SQL through psql and returns what it prints, unaligned.</summary>
    Public Function Sql(text As String) As String
        Dim info As New ProcessStartInfo("bash", "-c ""$STATION_PSQL -A -t""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using psql As Process = Process.Start(info)
            psql.StandardInput.Write(text)
            psql.StandardInput.Close()
            Dim output As String = psql.StandardOutput.ReadToEnd().Trim()
            psql.WaitForExit()
            Assert.Equal(0, psql.ExitCode)
            Return output
        End Using
    End Function

    ''' <summary>Empties the database and gives the station the sensors named, one type each.</summary>
    Public Sub Reset(ParamArray aliases As String())
        Sql("TRUNCATE tblSampling, tblDaily, tbljoinSensorType_loggerModule, tblSensorType, tblStation, tblUser, tblGroup RESTART IDENTITY CASCADE;" &
            "INSERT INTO tblStation VALUES ('" & WMO & "', 'Test', 35.7, 51.3);")
        For Each name As String In aliases
            Sql("INSERT INTO tblSensorType (SensorName) VALUES ('" & name & "');" &
                "INSERT INTO tbljoinSensorType_loggerModule (WMOCode, SensorTypeID, SensorAliasName) SELECT '" & WMO & "', max(SensorTypeID), '" & name & "' FROM tblSensorType;")
        Next
    End Sub

    ''' <summary>Adds a sample of the station's sensor with that alias.</summary>
    Public Sub Sample(name As String, moment As DateTime, value As Double, Optional table As String = "tblSampling")
        Sql("INSERT INTO " & table & " SELECT id, '" & moment.ToString("yyyy-MM-dd HH:mm:ss") & "', " &
            value.ToString(Globalization.CultureInfo.InvariantCulture) & " FROM tbljoinSensorType_loggerModule WHERE SensorAliasName = '" & name & "';")
    End Sub

    ''' <summary>Sets the program's connection string in the registry.</summary>
    Public Sub SetConnection(value As Object)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(clsDataBase.regAdd, True)
            key.SetValue("ICSDBConnectionString", value)
        End Using
    End Sub

    ''' <summary>The lines that the program logged today under a tag.</summary>
    Public Function Logged(form As frmMain, tag As String) As String
        Dim file As String = Path.Combine(form.AppAdd, "log", tag & "_" & Format(Date.Now, "MMdd") & ".txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>
    ''' Creates the main window and shows it, which runs its Load. Message boxes that the code shows are
    ''' closed as a user would; their count goes to boxes.
    ''' </summary>
    Public Function Open(Optional ByRef boxes As Integer = 0) As frmMain
        Dim form As New frmMain
        Directory.CreateDirectory(Path.Combine(form.AppAdd, "log"))
        Dim shown As Integer = 0
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each window As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If window IsNot form Then
                                            shown += 1
                                            window.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        AddHandler form.FormClosed, Sub() closer.Dispose()
        form.Show()
        boxes = shown
        Return form
    End Function
End Module

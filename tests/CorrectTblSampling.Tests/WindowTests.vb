Public Class WindowTests
    <Fact>
    Public Sub OpeningTheWindowLogsTheVersion()
        Dim form As frmMain = Open()
        Assert.Equal("Correct tblDaily", form.Text)
        Assert.Contains("ver  is 921112", Logged(form, "info"))
        form.Close()
    End Sub
End Class

''' <summary>
''' Tests that opening the main form moves the start picker to the earliest sample date, leaves it
''' at today and shows one message when no samples exist, and returns the 1/1/2000 fallback and logs
''' the failure when the first-sample function fails.
''' </summary>
Public Class WindowTests
    <Fact>
    Public Sub OpeningTheWindowSetsStartToTheFirstSample()
        Reset("Air Temperature")
        Sample("Air Temperature", #12/2/2026 6:00:00 AM#, 4)
        ' This sample is earlier than the previous one, so an expected start of 12/1 shows that
        ' the earliest sample wins regardless of insert order.
        Sample("Air Temperature", #12/1/2026 12:10:00 AM#, 5)
        Dim form As frmMain = Open()
        Assert.Equal("Correct tblDaily", form.Text)
        Assert.Contains("ver  is 921112", Logged(form, "info"))
        Assert.Equal(#12/1/2026#, form.dtStart.Value.Date)
        form.btnOK.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub WithoutSamplesStartStaysAndTheUserIsTold()
        Reset("Air Temperature")
        Dim boxes As Integer
        Dim form As frmMain = Open(boxes)
        Assert.Equal(1, boxes)
        Assert.Contains("There isn't any data for generate Report", Logged(form, WMO))
        Assert.Equal(Date.Today, form.dtStart.Value.Date)
        form.Close()
    End Sub

    <Fact>
    Public Sub AFailingProcedureReachesTheCodesOwnCatch()
        Reset("Air Temperature")
        Sample("Air Temperature", #12/1/2026#, 5)
        ' Renaming the function makes the lookup fail, so the code's own catch runs. The Finally
        ' block restores the name for later tests.
        Sql("ALTER FUNCTION usp_GetFirstSampleDateTimebyWMOCode RENAME TO renamed_for_test")
        Try
            Dim form As frmMain = Open()
            Dim first As Date
            form.db.GetFirstdataTimeInsampling(first, WMO)
            Assert.Equal(#1/1/2000#, first)
            Assert.Contains("usp_GetFirstSampleDateTimebyWMOCode" & "function", Logged(form, "DB"))
            form.Close()
        Finally
            Sql("ALTER FUNCTION renamed_for_test RENAME TO usp_GetFirstSampleDateTimebyWMOCode")
        End Try
    End Sub
End Class

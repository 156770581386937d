Imports HABCLibrary

Public Class RefreshTests
    Inherits ServiceTest

    <Fact>
    Public Sub ScheduleRefreshesIncrementallyAndReloads()
        ' Starting one second early absorbs clock rounding, so a LASTUPD written during the run
        ' still compares >= started.
        Dim started As DateTime = DateTime.Now.AddSeconds(-1)
        Query("UPDATE REFRESHSCHEDULE SET LASTUPD=@p0 WHERE TABLENAME=@p1", New DateTime(2026, 11, 10), "ITEMLIST")

        ' DataRefreshSchedule(False, Nothing) fills the shared schdTables list; ITEMLIST is
        ' expected to get both timers, CUSTLIST only the schedule timer.
        Invoke("DataRefreshSchedule", False, Nothing)
        Dim pos As Integer = Tables.FindIndex(Function(t) t.tableName = "ITEMLIST")
        Assert.NotNull(Tables(pos).schdTimer)
        Assert.NotNull(Tables(pos).reloadTimer)
        Assert.Null(Tables.Single(Function(t) t.tableName = "CUSTLIST").reloadTimer)

        ' A TimerInfo with isReload left False asks for the incremental refresh; tablePos is the
        ' entry's index in Tables.
        Invoke("UpdateTable", New TimerInfo With {.tablePos = pos})
        Assert.Equal("1100,1200", Query("SELECT ITEMNUM FROM ITEMLIST ORDER BY ITEMNUM"))
        Assert.True(CDate(Query("SELECT LASTUPD FROM REFRESHSCHEDULE WHERE TABLENAME=@p0", "ITEMLIST")) >= started)

        Query("UPDATE REFRESHSCHEDULE SET TABLEFILTER=@p0 WHERE TABLENAME=@p1", "ITEMNUM <> '1100'", "ITEMLIST")
        ' The schedule is built again so the changed TABLEFILTER reaches the entry before the
        ' reload, which then drops 1100 and brings back 1000.
        Invoke("DataRefreshSchedule", False, Nothing)
        Invoke("UpdateTable", New TimerInfo With {.tablePos = pos, .isReload = True})
        Assert.Equal("1000,1200", Query("SELECT ITEMNUM FROM ITEMLIST ORDER BY ITEMNUM"))
    End Sub

    <Fact>
    Public Sub FailedRefreshIsLoggedAndTheNextTickGoesOn()
        Invoke("DataRefreshSchedule", False, Nothing)
        ' Removing the XML file makes the refresh fail; the log is expected to name that file.
        IO.File.Delete(BCFile("ITEMLIST"))

        Invoke("UpdateTable", New TimerInfo With {.tablePos = Tables.FindIndex(Function(t) t.tableName = "ITEMLIST")})
        Assert.Contains("ITEMLIST.xml", Logged())

        ' With servStarted forced True the tick takes the running path, expected to rebuild the
        ' schedule, which the new filter then shows.
        StaticField("servStarted").SetValue(Nothing, True)
        Query("UPDATE REFRESHSCHEDULE SET TABLEFILTER=@p0 WHERE TABLENAME=@p1", "ITEMNUM > '1000'", "ITEMLIST")
        Tick()
        Assert.Equal("ITEMNUM > '1000'", Tables.Single(Function(t) t.tableName = "ITEMLIST").filter)
    End Sub

End Class

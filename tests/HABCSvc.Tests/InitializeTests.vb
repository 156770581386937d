Imports HABCLibrary

Public Class InitializeTests
    Inherits ServiceTest

    <Fact>
    Public Sub TickLoadsTheBCSettingsRow()
        ' Tick builds an idle Timer1 if none exists and runs Timer1_Elapsed once; the harness has
        ' reset servStarted to False, so this tick is expected to load the settings row.
        Tick()

        Assert.Contains("Web Service initialized", Logged())
        ' The harness pointed BCinstance at a temp folder, so equality with "bc" shows the tick
        ' replaced it from the database row.
        Assert.Equal("bc", Utils.BCinstance)
        Assert.Equal("sample-client", Utils.BCclientID)
        Assert.Equal("sample-secret", Utils.BCclientSecret)
        Assert.Equal("CRONUS", Utils.BCcomp)
        Assert.Equal("100", Utils.line_inc)
        Assert.True(Utils.incLineDisc)
        ' The expected list keeps the leading space of " INV", so no trimming of document types is
        ' expected.
        Assert.Equal(New Object() {"SO", " INV"}, Utils.doctypePDAnum.ToArray)
        ' Numeric ITEMNUMs sort first by numeric value, then the rest; ITEMNUM itself breaks ties,
        ' e.g. 2, 10, A1.
        Assert.Equal("CASE WHEN ISNUMERIC(ITEMNUM) = 1 THEN 0 ELSE 1 END, CASE WHEN ISNUMERIC(ITEMNUM) = 1 THEN CAST(ITEMNUM AS FLOAT) ELSE 0 END, ITEMNUM", Utils.lineInsSort)
    End Sub

    <Fact>
    Public Sub MissingSettingsAndRefusedLoginsFailTheTry()
        Query("UPDATE ERPSETTINGS SET ERPINST=NULL, CLIENTID=@p0", "")
        Tick()
        Assert.Contains("Error loading settings. Missing BC Instance, BC ClientID", Logged())
        Assert.DoesNotContain("Web Service initialized", Logged())
        ' The harness resets counter to 0, so each failed try is expected to add one.
        Assert.Equal(1, Utils.counter)

        Utils.Passw = "wrong"
        Tick()
        Assert.Contains("Could not connect to HA database.", Logged())
        Assert.Equal(2, Utils.counter)

        ' Raising counter to 10 makes the next failed connection the one expected to stop the
        ' service.
        Utils.counter = 10
        Tick()
        Assert.Contains("Unable to connect to IxriZo SQL server. Please verify connection settings.", Logged())
        Assert.Contains("HABC_IXRIZO service stopped.", Logged())
    End Sub

End Class

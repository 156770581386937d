Imports HABCLibrary

''' <summary>
''' The sync behind the site's licence check, which refuses here: NAV_Send onwards, then the tick's
''' own check of the pending flags.
''' </summary>
Public Class SyncTests
    Inherits ServiceTest

    ''' <summary>
    ''' LoadBCSettings overwrites BCinstance from the database, so the harness folder is saved and
    ''' put back to keep BC reads on the copied files.
    ''' </summary>
    Public Sub New()
        Dim copy As String = Utils.BCinstance
        Assert.True(CBool(Invoke("LoadBCSettings")))
        Utils.BCinstance = copy
    End Sub

    <Fact>
    Public Sub SendInsertsTheWaitingDocumentsAndFreesTheLock()
        Query("INSERT INTO DOCHEADER (DOCNUM, DOCTYPE, CUSTNUM, SENT) VALUES (@p0, @p1, @p2, @p3)", "SO1002", "SO", "C200", 0)
        Query("INSERT INTO DOCLINES (DOCNUM, LINENUM, ITEMNUM, QTY) VALUES (@p0, @p1, @p2, @p3)", "SO1002", 1, "1100", 4)
        ' "2.5" is numeric, so the sort order puts it before 1100 by value.
        Query("INSERT INTO DOCLINES (DOCNUM, LINENUM, ITEMNUM, QTY) VALUES (@p0, @p1, @p2, @p3)", "SO1002", 2, "2.5", 1)

        Assert.True(CBool(Invoke("NAV_Send")))

        Assert.Equal({"SO1001", "SO1002"}, BC("SALESHEADER").Select().Select(Function(r) r("DOCNUM").ToString))
        Dim lines = BC("SALESLINE").Select("DOCNUM = 'SO1001'")
        ' Lines follow lineInsSort: 2 before 10 by value, unlike text order, then the non-numeric
        ' A1; LINENO steps by line_inc, giving 100, 200, 300.
        Assert.Equal({"2", "10", "A1"}, lines.Select(Function(r) r("ITEMNUM").ToString))
        Assert.Equal({100, 200, 300}, lines.Select(Function(r) CInt(r("LINENO"))))
        Assert.Equal({"2.5", "1100"}, BC("SALESLINE").Select("DOCNUM = 'SO1002'").Select(Function(r) r("ITEMNUM").ToString))
        Assert.Equal("True,True", Query("SELECT SENT FROM DOCHEADER ORDER BY DOCNUM"))
        ' An empty SYNCUSER after the send means the lock was released.
        Assert.Equal("", BC("COMPANYINFO").Rows(0)("SYNCUSER").ToString)
    End Sub

    <Fact>
    Public Sub LockHeldElsewhereSendsNothing()
        Dim info As DataTable = BC("COMPANYINFO")
        ' Another user in SYNCUSER holds the lock; the file is rewritten with its schema so BC can
        ' read it back.
        info.Rows(0)("SYNCUSER") = "OTHER"
        info.DataSet.WriteXml(BCFile("COMPANYINFO"), XmlWriteMode.WriteSchema)

        Assert.False(CBool(Invoke("NAV_Send")))
        Assert.Equal(0, BC("SALESHEADER").Rows.Count)
        Assert.Equal("False", Query("SELECT SENT FROM DOCHEADER"))
    End Sub

    <Fact>
    Public Sub TickSeesPendingSyncButTheSiteCheckSendsNothing()
        StaticField("servStarted").SetValue(Nothing, True)
        ' Setting SYNCWS flags a pending sync for the tick to find.
        Query("UPDATE USER_LIST SET SYNCWS=@p0", 1)
        Tick()
        Assert.Contains("Pending sync found", Logged())
        Assert.Equal(0, BC("SALESHEADER").Rows.Count)
        ' SYNCWS stays set because the site check sends nothing.
        Assert.Equal("True", Query("SELECT SYNCWS FROM USER_LIST"))

        ' With ALLOWERP cleared, the second tick is expected not to log the pending sync again;
        ' splitting on the message and subtracting one counts its occurrences.
        Query("UPDATE SYSSETUP SET ALLOWERP=@p0", 0)
        Tick()
        Assert.Equal(1, Logged().Split({"Pending sync found"}, StringSplitOptions.None).Length - 1)
    End Sub

End Class

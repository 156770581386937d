Imports System.Configuration
Imports System.ServiceProcess
Imports System.Threading

Public Class InstallTests
    Inherits ServiceTest

    <Fact>
    Public Sub InstallerTakesTheNamesFromTheConfig()
        ' Exactly one ServiceInstaller is expected; Single throws if there are none or several.
        Using installer As New ProjectInstaller()
            Dim service As ServiceInstaller = installer.Installers.OfType(Of ServiceInstaller).Single()
            Assert.Equal("HABC_IXRIZO", service.ServiceName)
            Assert.Equal("IxriZo BCWS (HABC_IXRIZO)", service.DisplayName)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyNamesFallBackToTheConstants()
        ' Empty strings in Util's private fields act as blank configured names, so the fallbacks
        ' are expected: a dollar sign instead of the underscore, and a shorter display name.
        SetSetting("m_serviceName", "")
        SetSetting("m_displayName", "")
        Try
            Using installer As New ProjectInstaller()
                Dim service As ServiceInstaller = installer.Installers.OfType(Of ServiceInstaller).Single()
                Assert.Equal("HABC$IXRIZO", service.ServiceName)
                Assert.Equal("IxriZo BCWS (IXRIZO)", service.DisplayName)
            End Using
        Finally
            ' The reset runs in Finally because Util's fields are static and shared by every test
            ' in the process.
            SetSetting("m_serviceName", Nothing)
            SetSetting("m_displayName", Nothing)
        End Try
    End Sub

End Class

Public Class StartStopTests
    Inherits ServiceTest

    <Fact>
    Public Sub StartLogsAndArmsTheTimer()
        ' The string array is wrapped in an Object array so ParamArray passes it as OnStart's one
        ' argument; a bare String() would be taken as the argument list itself.
        Invoke("OnStart", New Object() {New String() {}})
        Assert.Contains("HABC_IXRIZO service started.", Logged())
        Assert.NotNull(Timer1)
        Assert.Equal(0, svc.ExitCode)
    End Sub

    <Fact>
    Public Sub StartWithoutServerIsRefused()
        ' A blank server setting is expected to make OnStart refuse, with exit code 99 and no
        ' Timer1.
        SetSetting("m_sqlServer", "")
        Try
            Invoke("OnStart", New Object() {New String() {}})
        Finally
            SetSetting("m_sqlServer", Nothing)
        End Try
        Assert.Contains("Invalid config file. Missing server", Logged())
        Assert.Equal(99, svc.ExitCode)
        Assert.Null(Timer1)

        ' Stopping after a refused start is still expected to log the stop.
        Invoke("OnStop")
        Assert.Contains("HABC_IXRIZO service stopped.", Logged())
    End Sub

    <Fact>
    Public Sub StopLogsAndStopsEveryTimer()
        Invoke("OnStart", New Object() {New String() {}})
        ' A hand-made entry with do-nothing timers lets OnStop's disposal be checked without
        ' running any refresh.
        Dim table As New ScheduledTable With {.tableName = "ITEMLIST", .schdTimer = New Timer(Sub(state)
                                                                                              End Sub), .reloadTimer = New Timer(Sub(state)
                                                                                                                                 End Sub)}
        Tables.Add(table)
        ' Timer1 is captured first so it can still be checked after OnStop.
        Dim main As Timer = Timer1

        Invoke("OnStop")

        Assert.Contains("HABC_IXRIZO service stopped.", Logged())
        For Each stopped As Timer In {main, table.schdTimer, table.reloadTimer}
            ' Change on a disposed Timer throws ObjectDisposedException, which is how each timer's
            ' disposal is detected.
            Assert.Throws(Of ObjectDisposedException)(Function() stopped.Change(1000, 1000))
        Next
    End Sub

    <Fact>
    Public Sub EventCountIsSavedToTheConfig()
        ' Setting EventCount is expected to write through to the EventCount app setting of the
        ' library's config file.
        Util.EventCount = 7
        Try
            Assert.Equal("7", ConfigurationManager.OpenExeConfiguration(GetType(Util).Assembly.Location).AppSettings.Settings("EventCount").Value)
        Finally
            ' Resetting to 0 in Finally keeps the count from leaking into later tests.
            Util.EventCount = 0
        End Try
    End Sub

End Class

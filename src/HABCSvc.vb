' Runs as a Windows service that polls on a 30-second timer and syncs data between a SQL Server
' database and a web service through the shared HABCLibrary.Service1 instance. OnStart copies
' settings from Util into shared HABCLibrary.Utils fields and starts the poll. Until the
' web-service settings load from the database, each tick retries that load, giving up after ten
' failures. After that, each tick calls DataRefreshSchedule, and when users are flagged for sync
' and the machine passes ValidateData, it sends through NAV_Send and clears the flags on success.
' Per-table timers in schdTables call UpdateTable, and OnStop halts and disposes every timer.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Threading
Imports System.IO
Imports System.Reflection
Imports System.Diagnostics
Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class HABCSvc
    Inherits ServiceBase

    ''' <summary>
    ''' Main poll timer, created in OnStart only when the settings read succeeds. It stays Nothing
    ''' after a failed start and is reset to Nothing in OnStop, which is why every use checks it
    ''' first. Its callbacks run on thread-pool threads.
    ''' </summary>
    Private Shared WithEvents Timer1 As Threading.Timer

    ''' <summary>
    ''' False until LoadBCSettings has succeeded on some tick. It decides whether a tick retries
    ''' initialization or goes on to the refresh schedule. OnStop sets it back to False, so a later
    ''' OnStart in the same process begins with initialization again.
    ''' </summary>
    Private Shared servStarted As Boolean
    ''' <summary>
    ''' Designer container, created in InitializeComponent and disposed in Dispose when disposing is
    ''' True.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' One shared instance used by the main tick, NAV_Send and every UpdateTable call. Because
    ''' table timers and the main timer fire on separate thread-pool threads, calls on this object
    ''' from different timers can overlap.
    ''' </summary>
    Private Shared myHABCServ As New HABCLibrary.Service1
    ''' <summary>
    ''' Per-table schedule entries. UpdateTable reaches an entry through TimerInfo.tablePos, so that
    ''' index must stay valid for as long as the entry's timers can fire. Each entry owns a
    ''' schdTimer for incremental refreshes and a reloadTimer for full reloads, and OnStop disposes
    ''' both.
    ''' </summary>
    Private Shared schdTables As New List(Of ScheduledTable)

    ''' <summary>
    ''' Sets up shared paths and the service name before the service controller calls OnStart,
    ''' because the name chosen here builds the event source name that ReadAppConfig registers.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        ' Any exception here is logged and swallowed, so the service object is still created and
        ' handed to ServiceBase.Run even if the path or name setup fails.
        Try
            ' This call is required by the Component Designer.
            InitializeComponent()


            ' Path1 is the folder of the running assembly with a trailing backslash, so callers
            ' can append a file name directly. For an assembly in a folder D:\Svc, Path1 becomes
            ' "D:\Svc\".
            HABCLibrary.Utils.Path1 = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\"
            ' A configured service name wins; an empty or missing one falls back to
            ' HABCLibrary.Utils.servName. This only changes the name used in log text and the
            ' event source; ServiceBase.ServiceName itself is fixed to "HABCSvc" in
            ' InitializeComponent.
            If Not String.IsNullOrEmpty(Util.ServiceName) Then
                HABCLibrary.Utils.myServName = Util.ServiceName
            Else
                HABCLibrary.Utils.myServName = HABCLibrary.Utils.servName
            End If

        Catch ex As Exception

            ' LogError is called with only a message here, before ReadAppConfig has set the event
            ' log file.
            HABCLibrary.Utils.LogError(ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Runs ReadAppConfig first, because the connection fields that InitializeWebServices and
    ''' ConnectDB depend on are filled only there.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Nothing else starts when the configuration is incomplete. No timer is created, so OnStop
        ' later finds Timer1 still Nothing.
        If ReadAppConfig() Then

            HABCLibrary.Utils.LogError(HABCLibrary.Utils.myServName & " service started.", EventLogEntryType.Information)

            ' Resetting counter gives each start a fresh budget of ten initialization attempts in
            ' Timer1_Elapsed. profName is cleared to an empty string at the same point.
            HABCLibrary.Utils.counter = 0
            HABCLibrary.Utils.profName = ""
            ' The first tick fires about 2 seconds after start, with a 30-second period. The
            ' period is replaced by Change calls inside every tick, so the real spacing is 30
            ' seconds after each tick ends. The parameterless Timer1_Elapsed is accepted as a
            ' TimerCallback through Visual Basic's relaxed delegate conversion, and the Nothing
            ' state argument is discarded.
            Timer1 = New Threading.Timer(New TimerCallback(AddressOf Timer1_Elapsed), Nothing, 2000, 30000)

        Else

            ' ExitCode 99 is recorded for the service controller as the failure code for an
            ' unusable configuration.
            Me.ExitCode = 99

        End If

    End Sub

    ''' <summary>
    ''' Stops the main poll and every per-table timer. It runs on a normal stop and also when
    ''' Timer1_Elapsed calls Me.Stop after too many failed initializations.
    ''' </summary>
    Protected Overrides Sub OnStop()

        HABCLibrary.Utils.LogError(HABCLibrary.Utils.myServName & " service stopped.", EventLogEntryType.Information)

        ' The timer is stopped before it is disposed, so no new tick is queued while it is being
        ' torn down. It is Nothing when the settings were invalid, and it is cleared so that a tick
        ' that stopped the service does not re-arm it.
        If Timer1 IsNot Nothing Then
            Timer1.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            Timer1.Dispose()
            Timer1 = Nothing
        End If
        ' Clearing both flags means that a later start in the same process repeats the whole
        ' initialization path with ten fresh attempts.
        servStarted = False
        HABCLibrary.Utils.counter = 0

        ' Each table timer is disabled with Change before Dispose, so a pending period cannot
        ' queue one more UpdateTable after the stop. Null checks let entries whose timers were
        ' never created pass through without error.
        For n As Integer = 0 To schdTables.Count - 1
            If schdTables(n).schdTimer IsNot Nothing Then
                schdTables(n).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                schdTables(n).schdTimer.Dispose()
            End If

            If schdTables(n).reloadTimer IsNot Nothing Then
                schdTables(n).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                schdTables(n).reloadTimer.Dispose()
            End If
        Next

    End Sub

    ''' <summary>
    ''' One poll cycle. It either retries loading settings or calls the refresh schedule, then
    ''' checks for a pending user sync and sends it. Every exit path goes through the Finally below,
    ''' so the poll keeps running after aborted work.
    ''' </summary>
    Private Sub Timer1_Elapsed()

        ' The timer is paused for the whole tick so a slow sync or refresh cannot overlap the next
        ' one. The Finally block re-arms it 30 seconds after this tick ends, not 30 seconds after
        ' it began, unless the service stopped during the tick. An Exit Sub inside the Try still
        ' runs the Finally, so a failed start-up attempt or an aborted sync is retried on the next
        ' tick.
        Timer1.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Try
            ' Set on every tick before any branch, including ticks that exit early.
            myHABCServ.BC_sync = True

            ' Until the first successful LoadBCSettings, a tick only attempts initialization. On
            ' the tick where it succeeds, control falls through to the sync check in that same
            ' tick, without calling DataRefreshSchedule.
            If Not servStarted Then

                HABCLibrary.Utils.LogError("Initializing web service connections", EventLogEntryType.Information)
                ' Trace: OnStart sets counter to 0, and each failed attempt adds 1. After ten
                ' failed ticks the counter reads 10, so the eleventh tick takes the Else branch,
                ' logs, and stops the service instead of trying again.
                If HABCLibrary.Utils.counter < 10 Then

                    If Not InitializeWebServices() Then

                        ' The Exit Sub skips the sync check for this tick. The Finally still
                        ' re-arms the timer, so the next attempt comes 30 seconds later.
                        HABCLibrary.Utils.counter = HABCLibrary.Utils.counter + 1
                        Exit Sub

                    Else

                        servStarted = True
                        If HABCLibrary.Utils.verbose Then HABCLibrary.Utils.LogError("Web Service initialized", EventLogEntryType.Information)

                    End If

                Else

                    HABCLibrary.Utils.LogError("Unable to connect to IxriZo SQL server. Please verify connection settings.")
                    ' Stop leads to OnStop, which disposes Timer1 and sets it to Nothing. The
                    ' Finally's null check then leaves the timer unarmed.
                    Me.Stop()
                    Exit Sub

                End If

            Else

                ' Once initialized, each tick hands control to DataRefreshSchedule with False and
                ' Nothing before looking for pending syncs.
                DataRefreshSchedule(False, Nothing)

            End If

            ' Stays False unless ValidateData succeeds below. It gates both NAV_Send and the flag
            ' reset, so no sync runs on a machine that failed validation.
            Dim validated As Boolean = False

            ' The Using disposes the connection on every exit from this block, including each Exit
            ' Sub. The Finally then runs after the disposal.
            Using SQLConn As SqlConnection = HABCLibrary.Utils.ConnectDB
                If SQLConn Is Nothing Then
                    HABCLibrary.Utils.LogError("Could not connect to IxriZo database.")
                    Exit Sub
                End If

                ' Returns rows only when at least one USER_LIST row has SYNCWS=1. The LEFT JOIN ON
                ' 1=1 attaches SYSSETUP columns to every user row, and DISTINCT collapses the
                ' result to one row per ALLOWERP value. A NULL ALLOWERP, or no SYSSETUP row at
                ' all, counts as 1, meaning allowed.
                Using SQLComm As New SqlCommand("SELECT DISTINCT SYNCWS, COALESCE(ALLOWERP,1) AS ALLOWERP FROM USER_LIST LEFT JOIN SYSSETUP ON 1=1 WHERE SYNCWS=1", SQLConn)

                    Using Results As SqlDataReader = SQLComm.ExecuteReader
                        If Results.HasRows Then
                            ' Only the first row is read. ALLOWERP is converted implicitly to
                            ' Boolean, so 0 skips the sync and any nonzero value allows it. With
                            ' flagged users and ALLOWERP 0, nothing is sent and the flags stay set
                            ' for later ticks.
                            If Results.Read AndAlso Results("ALLOWERP") Then

                                If HABCLibrary.Utils.verbose Then HABCLibrary.Utils.LogError("Pending sync found", EventLogEntryType.Information)

                                Try
                                    ' Asks WMI for the logical disk whose DeviceID is "C:".
                                    ' String.Format turns the template into
                                    ' win32_logicaldisk.deviceid="C:", and Get loads its
                                    ' properties before VolumeSerialNumber is read.
                                    Dim driveC As New Management.ManagementObject(String.Format("win32_logicaldisk.deviceid=""{0}:""", "C"))
                                    driveC.Get()
                                    Dim vDiskID As String = driveC("VolumeSerialNumber").ToString

                                    ' The C: volume serial is passed with the open connection. A
                                    ' failed check ends the tick without sending, and SYNCWS stays
                                    ' 1, so the check repeats on the next tick.
                                    If Not myHABCServ.ValidateData(vDiskID, SQLConn) Then
                                        HABCLibrary.Utils.LogError("System could not be properly validated. Sync aborted.", EventLogEntryType.Information)
                                        Exit Sub
                                    End If

                                    validated = True

                                Catch ex As Exception
                                    ' Any exception from WMI or ValidateData ends the tick here.
                                    ' The flags are left untouched, so the sync is attempted again
                                    ' 30 seconds later.
                                    HABCLibrary.Utils.LogError("Error reading site code. " & ex.Message)
                                    Exit Sub
                                End Try

                            End If
                        End If
                    End Using

                End Using

                'Update synced records so they only get sent once
                If validated AndAlso NAV_Send() Then
                    ' This runs only after the reader and its command are disposed, so the
                    ' connection has no open reader when the UPDATE executes. AndAlso means
                    ' NAV_Send is called only for a validated machine. The UPDATE clears SYNCWS on
                    ' every USER_LIST row, not just the rows seen by the earlier query.
                    Using SQLComm2 As New SqlCommand("UPDATE USER_LIST SET SYNCWS=0", SQLConn)
                        SQLComm2.ExecuteNonQuery()
                    End Using
                End If

            End Using

        Finally
            If Timer1 IsNot Nothing Then Timer1.Change(30000, 30000)
        End Try

    End Sub

    ''' <summary>
    ''' Copies settings from Util into the shared HABCLibrary.Utils fields and prepares the event
    ''' log. It returns False as soon as a required value is empty, or when any exception escapes.
    ''' The required values are server, database, login, password and verbose.
    ''' </summary>
    Private Function ReadAppConfig() As Boolean

        Try
            ' An empty EventLogFile falls back to HABCLibrary.Utils.LogFile. The value chosen here
            ' is the log name used by the event-source setup below.
            If Not String.IsNullOrEmpty(Util.EventLogFile) Then
                HABCLibrary.Utils.myEventLogFile = Util.EventLogFile
            Else
                HABCLibrary.Utils.myEventLogFile = HABCLibrary.Utils.LogFile
            End If

            ' The source name is the service name plus "_Source". A source already registered
            ' under a different log is deleted and recreated under the chosen log, because a
            ' source can belong to only one log at a time. A missing source is created. Creating
            ' and deleting sources needs administrative rights, and a failure there lands in the
            ' outer Catch, which returns False without logging.
            If EventLog.SourceExists(HABCLibrary.Utils.myServName & "_Source") AndAlso EventLog.LogNameFromSourceName(HABCLibrary.Utils.myServName & "_Source", ".") <> HABCLibrary.Utils.myEventLogFile Then
                EventLog.DeleteEventSource(HABCLibrary.Utils.myServName & "_Source")
                EventLog.CreateEventSource(HABCLibrary.Utils.myServName & "_Source", HABCLibrary.Utils.myEventLogFile)
            ElseIf Not EventLog.SourceExists(HABCLibrary.Utils.myServName & "_Source") Then
                EventLog.CreateEventSource(HABCLibrary.Utils.myServName & "_Source", HABCLibrary.Utils.myEventLogFile)
            End If

            Try
                ' The log size is set to 524288 KB (512 MB), and old entries are never
                ' overwritten. The 0 retention-days argument is used only with OverwriteOlder.
                ' Failures here are logged but do not fail the configuration.
                Dim myEventLog As New EventLog(HABCLibrary.Utils.myEventLogFile)
                myEventLog.MaximumKilobytes = 524288
                myEventLog.ModifyOverflowPolicy(OverflowAction.DoNotOverwrite, 0)

            Catch ex As Exception
                HABCLibrary.Utils.LogError(ex.Message)
            End Try

            ' The four connection values are checked in order. The first one that is missing is
            ' logged and ends the read, so later values are not copied in.
            If Not String.IsNullOrEmpty(Util.SQLServer) Then
                HABCLibrary.Utils.server = Util.SQLServer
            Else
                HABCLibrary.Utils.LogError("Invalid config file. Missing server")
                Return (False)
            End If

            If Not String.IsNullOrEmpty(Util.SQLDB) Then
                HABCLibrary.Utils.database = Util.SQLDB

            Else
                HABCLibrary.Utils.LogError("Invalid config file. Missing db")

                Return (False)
            End If

            If Not String.IsNullOrEmpty(Util.SQLLogin) Then
                HABCLibrary.Utils.login = Util.SQLLogin
            Else
                HABCLibrary.Utils.LogError("Invalid config file. Missing user")

                Return (False)
            End If

            If Not String.IsNullOrEmpty(Util.SQLPass) Then
                HABCLibrary.Utils.Passw = Util.SQLPass
            Else
                HABCLibrary.Utils.LogError("Invalid config file. Missing password")

                Return (False)
            End If

            ' Verbose and EventCount are tested through their string form. Only a value whose CStr
            ' result is empty counts as missing.
            If Not String.IsNullOrEmpty(CStr(Util.Verbose)) Then
                HABCLibrary.Utils.verbose = Util.Verbose
            Else
                HABCLibrary.Utils.LogError("Invalid config file. Missing verbose")

                Return (False)
            End If

            ' EventCount is optional: a missing value sets eventCount to 0 instead of failing.
            If Not String.IsNullOrEmpty(CStr(Util.EventCount)) Then
                HABCLibrary.Utils.eventCount = Util.EventCount
            Else
                HABCLibrary.Utils.eventCount = 0
            End If

            Return (True)

        Catch ex As Exception
            ' Every exception, including one from the event-source calls, makes OnStart skip the
            ' timer and set ExitCode 99.
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Initialization currently consists of LoadBCSettings alone. A False result has already been
    ''' logged there, and Timer1_Elapsed counts it as one failed attempt.
    ''' </summary>
    Private Function InitializeWebServices() As Boolean
        'Failed to initialize web services. Error has already been logged.

        If Not LoadBCSettings() Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Timer callback for one schdTables entry. The state is a TimerInfo whose tablePos picks the
    ''' entry and whose isReload picks the mode. When isReload is False, the table refreshes from
    ''' its lastUpd value. When it is True, the table does a full refresh with Nothing in place of
    ''' lastUpd, and both timers are paused.
    ''' </summary>
    Private Sub UpdateTable(state As Object)

        Dim info As TimerInfo = CType(state, TimerInfo)

        ' When verbose is on, the table name is logged before the Try block.
        If HABCLibrary.Utils.verbose Then HABCLibrary.Utils.LogError("updating table " & schdTables(info.tablePos).tableName, EventLogEntryType.Information)

        Try

            ' A table name that matches no Case does nothing, and its timers keep their current
            ' periods.
            Select Case schdTables(info.tablePos).tableName
                Case "ITEMLIST"

                    If Not info.isReload Then

                        ' The incremental timer is paused for the whole refresh, so a refresh that
                        ' runs longer than the period cannot start again on top of itself.
                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItems(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        ' The frequency is in minutes and is converted to milliseconds for both
                        ' the due time and the period. For example, a frequency of 5 gives 5 * 60
                        ' * 1000 = 300000 ms. The next incremental run is counted from the end of
                        ' this refresh.
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        ' A full reload pauses the incremental timer as well as the reload timer,
                        ' so an incremental refresh of the same table cannot run during the
                        ' reload.
                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        ' Passing Nothing instead of lastUpd is what turns the same refresh method
                        ' into a full reload.
                        myHABCServ.RefreshItems(Nothing, schdTables(info.tablePos).filter)
                        ' Both timers restart counted from the end of the reload. For example,
                        ' with reloadFreq 60 and frequency 5, the next reload is due in 3600000 ms
                        ' and the next incremental refresh in 300000 ms.
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If


                ' Same pause, refresh and re-arm sequence as ITEMLIST, using RefreshItemUOM.
                Case "ITEMUOM"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemUOM(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemUOM(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                ' Same sequence, using RefreshItemLocQty. Every later Case also follows it, with a
                ' different refresh method.
                Case "ITEMLOCQTY"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemLocQty(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemLocQty(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If


                Case "ITEMEXPQTY"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemExpQty(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemExpQty(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "ITEMCROSSREF"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemCrossReference(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemCrossReference(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "ITEMVARIANT"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemVariants(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshItemVariants(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "COMMENTS"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshComments(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshComments(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                ' Same sequence, using RefreshCustomers. In reload mode, Nothing again stands in
                ' for lastUpd.
                Case "CUSTLIST"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshCustomers(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshCustomers(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "CUSTPGRPCODE"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshCustPriceGroup(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshCustPriceGroup(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "LOCLIST"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshLocations(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshLocations(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If


                Case "SLSREPLIST"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshSalesReps(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshSalesReps(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If


                Case "SLSLINEDISC"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshSalesLineDiscount(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshSalesLineDiscount(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If


                ' Same sequence, using RefreshHistory. The re-arm values come from the entry's own
                ' frequency and reloadFreq, so each table keeps its own schedule.
                Case "SLSHIST"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshHistory(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshHistory(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "ITEMPRICES"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshSalesPrices(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshSalesPrices(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "PAYMENTMETH"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshPaymentMethods(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshPaymentMethods(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "PAYMENTTERM"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshPaymentTerms(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshPaymentTerms(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                ' Same sequence, using RefreshUOM. This table is separate from the ITEMUOM case
                ' above.
                Case "UOM"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshUOM(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshUOM(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "SHIPTOLIST"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshShipTos(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshShipTos(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "SHIPAGENTS"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshShipAgents(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshShipAgents(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "SHIPMETH"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshShipMethods(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshShipMethods(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                Case "REASONCODES"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshReasonCodes(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshReasonCodes(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If

                ' Last table handled; it uses RefreshTaxDetails with the same timer sequence.
                Case "TAXDETAIL"

                    If Not info.isReload Then

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshTaxDetails(schdTables(info.tablePos).lastUpd, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    Else

                        schdTables(info.tablePos).schdTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        schdTables(info.tablePos).reloadTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        myHABCServ.RefreshTaxDetails(Nothing, schdTables(info.tablePos).filter)
                        schdTables(info.tablePos).reloadTimer.Change(schdTables(info.tablePos).reloadFreq * 60 * 1000, schdTables(info.tablePos).reloadFreq * 60 * 1000)
                        schdTables(info.tablePos).schdTimer.Change(schdTables(info.tablePos).frequency * 60 * 1000, schdTables(info.tablePos).frequency * 60 * 1000)

                    End If


            End Select

        Catch ex As Exception
            ' Only the exception message is logged; the table name and mode are not included.
            HABCLibrary.Utils.LogError(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends pending documents while holding a company lock through myHABCServ. True tells
    ''' Timer1_Elapsed that the SYNCWS flags may be cleared. False leaves them set, so the send is
    ''' retried on a later tick.
    ''' </summary>
    Private Function NAV_Send() As Boolean

        Try

            ' If the lock cannot be taken, nothing is sent and False is returned without a log
            ' entry here.
            If Not myHABCServ.CompanyLock(True) Then Return False

            If HABCLibrary.Utils.verbose Then HABCLibrary.Utils.LogError("Starting the sync process.", EventLogEntryType.Information)

            ' Any exception from InsertDocs reaches the outer Catch, which logs it and returns
            ' False.
            myHABCServ.InsertDocs()

            Try
                ' The lock is released only when syncFieldUpdated is True.
                If myHABCServ.syncFieldUpdated Then

                    myHABCServ.CompanyLock(False)

                End If
            Catch
                ' A failure while checking or releasing the lock is swallowed here and still ends
                ' in True, because the documents were already inserted.
                If HABCLibrary.Utils.verbose Then HABCLibrary.Utils.LogError("CompanyInformationvel web service in BC cleared SyncUser before finishing.", EventLogEntryType.Information)
            End Try

            Return True

        Catch ex As Exception
            HABCLibrary.Utils.LogError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the web-service and document settings from the ERPSETTINGS row and checks that the
    ''' values needed to connect are present. Any missing value is logged in one message, and the
    ''' result is False.
    ''' </summary>
    Private Function LoadBCSettings() As Boolean

        ' This check comes before the Try block because the Finally disposes SQLConn, and with a
        ' Nothing connection that disposal would fail.
        Dim SQLConn As SqlConnection = HABCLibrary.Utils.ConnectDB

        If SQLConn Is Nothing Then
            HABCLibrary.Utils.LogError("Could not connect to HA database.")
            Return False
        End If

        Try
            Dim MyData As New DataSet

            ' Selects ERP rows of type 'BC' whose USERNAME is empty or NULL. The LEFT JOIN ON 1=1
            ' adds the SYSSETUP columns, including CUSTOM23, to each row. Only the first returned
            ' row is used below.
            Dim sqlCmd1 As New SqlDataAdapter("SELECT ERP.*, SYSSETUP.CUSTOM23, SYSSETUP.CUSTOM38, COALESCE(SYSSETUP.CLOUDVAULT, '') AS CLOUDVAULT, CUSTOMTAXCOMP, CUSTOMTAXUSER, CUSTOMTAXPASS, CUSTOMTAXISSANDBOX " &
                                              "FROM ERPSETTINGS ERP LEFT JOIN SYSSETUP ON 1=1 WHERE (ERP.ERPTYPE='BC') AND ((USERNAME='') OR (USERNAME IS NULL))", SQLConn)

            sqlCmd1.Fill(MyData, "ERPSETTINGS")
            sqlCmd1.Dispose()

            ' When no row matches, none of the fields below are assigned and they keep their
            ' earlier values. On a first run, those may be Nothing, which the check further down
            ' reports as missing.
            If MyData.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("CUSTOM23")) Then
                    HABCLibrary.Utils.line_inc = MyData.Tables(0).Rows(0).Item("CUSTOM23")
                Else
                    ' A NULL CUSTOM23 gives line_inc the default "100".
                    HABCLibrary.Utils.line_inc = "100" 'default
                End If

                ' The connection fields fall back to empty strings when NULL. The missing-value
                ' check later treats empty strings the same as Nothing.
                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("CLIENTID")) Then
                    HABCLibrary.Utils.BCclientID = MyData.Tables(0).Rows(0).Item("CLIENTID")
                Else
                    HABCLibrary.Utils.BCclientID = ""
                End If

                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("SHAREDCODE")) Then
                    HABCLibrary.Utils.BCclientSecret = MyData.Tables(0).Rows(0).Item("SHAREDCODE")
                Else
                    HABCLibrary.Utils.BCclientSecret = ""
                End If

                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("TENANT")) Then
                    HABCLibrary.Utils.BCtenant = MyData.Tables(0).Rows(0).Item("TENANT")
                Else
                    HABCLibrary.Utils.BCtenant = ""
                End If

                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("COMPANY")) Then
                    HABCLibrary.Utils.BCcomp = MyData.Tables(0).Rows(0).Item("COMPANY")
                Else
                    HABCLibrary.Utils.BCcomp = ""
                End If

                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("ERPINST")) Then
                    HABCLibrary.Utils.BCinstance = MyData.Tables(0).Rows(0).Item("ERPINST")
                Else
                    HABCLibrary.Utils.BCinstance = ""
                End If

                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("BC_APIGROUP")) Then
                    HABCLibrary.Utils.BCapiGroup = MyData.Tables(0).Rows(0).Item("BC_APIGROUP")
                Else
                    HABCLibrary.Utils.BCapiGroup = ""
                End If

                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("BC_SKULOC")) Then
                    HABCLibrary.Utils.BCskuLoc = MyData.Tables(0).Rows(0).Item("BC_SKULOC")
                Else
                    HABCLibrary.Utils.BCskuLoc = ""
                End If

                ' A NULL BC_INCLINEDISC means False; any other value is converted implicitly.
                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("BC_INCLINEDISC")) Then
                    HABCLibrary.Utils.incLineDisc = MyData.Tables(0).Rows(0).Item("BC_INCLINEDISC")
                Else
                    HABCLibrary.Utils.incLineDisc = False
                End If

                ' A NULL or empty DOCTYPEPDANUM leaves doctypePDAnum unchanged rather than
                ' emptying it.
                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("DOCTYPEPDANUM")) AndAlso MyData.Tables(0).Rows(0).Item("DOCTYPEPDANUM") <> "" Then
                    Dim listDocTypes As String = MyData.Tables(0).Rows(0).Item("DOCTYPEPDANUM").ToString.ToUpper
                    HABCLibrary.Utils.doctypePDAnum = New ArrayList

                    ' This splits the uppercased list at each comma. For example, "so,po,inv"
                    ' gives "SO", "PO", "INV". Spaces are not trimmed, so "SO, PO" gives "SO" and
                    ' " PO". A trailing comma in "SO," adds an empty last entry.
                    While listDocTypes.IndexOf(",") > -1
                        HABCLibrary.Utils.doctypePDAnum.Add(listDocTypes.Substring(0, listDocTypes.IndexOf(",")))
                        listDocTypes = listDocTypes.Substring(listDocTypes.IndexOf(",") + 1)
                    End While

                    ' The text after the last comma, or the whole value when there is no comma,
                    ' becomes the final entry.
                    HABCLibrary.Utils.doctypePDAnum.Add(listDocTypes)
                End If

                If Not IsDBNull(MyData.Tables(0).Rows(0).Item("LINEINSERTSORT")) AndAlso MyData.Tables(0).Rows(0).Item("LINEINSERTSORT") <> "" Then
                    If MyData.Tables(0).Rows(0).Item("LINEINSERTSORT") = "ITEMNUM" Then
                        ' "ITEMNUM" is expanded into a sort expression. It puts numeric item
                        ' numbers first in numeric order, then the rest, and breaks ties on the
                        ' text. For example, "10", "9" and "A1" sort as 9, 10, A1, where a plain
                        ' text sort would give 10, 9, A1.
                        HABCLibrary.Utils.lineInsSort = "CASE WHEN ISNUMERIC(ITEMNUM) = 1 THEN 0 ELSE 1 END, CASE WHEN ISNUMERIC(ITEMNUM) = 1 THEN CAST(ITEMNUM AS FLOAT) ELSE 0 END, ITEMNUM"
                    Else
                        ' Any other value is used verbatim as the sort expression.
                        HABCLibrary.Utils.lineInsSort = MyData.Tables(0).Rows(0).Item("LINEINSERTSORT")
                    End If
                Else
                    ' A NULL or empty LINEINSERTSORT sorts lines by LINENUM.
                    HABCLibrary.Utils.lineInsSort = "LINENUM" 'default
                End If


            End If

            ' Collects the label of each missing required value, each followed by ", ". The check
            ' covers the server and database names from ReadAppConfig as well as the values loaded
            ' above.
            Dim BCstring As String = ""

            If HABCLibrary.Utils.server Is Nothing OrElse HABCLibrary.Utils.server = "" Then
                BCstring = "IxriZo server, "
            End If

            If HABCLibrary.Utils.database Is Nothing OrElse HABCLibrary.Utils.database = "" Then
                BCstring &= "IxriZo database, "
            End If

            If HABCLibrary.Utils.BCinstance Is Nothing OrElse HABCLibrary.Utils.BCinstance = "" Then
                BCstring &= "BC Instance, "
            End If

            If HABCLibrary.Utils.BCclientID Is Nothing OrElse HABCLibrary.Utils.BCclientID = "" Then
                BCstring &= "BC ClientID, "
            End If

            If HABCLibrary.Utils.BCclientSecret Is Nothing OrElse HABCLibrary.Utils.BCclientSecret = "" Then
                BCstring &= "BC ClientSecret, "
            End If

            If BCstring = "" Then Return True

            ' This strips the final separator. For example, a missing instance and secret give "BC
            ' Instance, BC ClientSecret, ", which becomes "BC Instance, BC ClientSecret" in the
            ' logged message.
            If BCstring.EndsWith(", ") Then
                BCstring = BCstring.Remove(BCstring.Length - 2)
            End If

            HABCLibrary.Utils.LogError("Error loading settings. Missing " & BCstring)
            Return False

        Catch ex As Exception
            HABCLibrary.Utils.LogError("Error loading BC WebService Settings." & ex.Message)
            Return False
        Finally
            ' The connection is disposed on every path after the null check, including early
            ' returns and exceptions.
            SQLConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Designer dispose pattern. The base Dispose sits in Finally, so it still runs if disposing
    ''' the components throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Shared Sub Main()
        ' Hands the single service instance to the service controller. Run blocks until the
        ' service stops.
        ServiceBase.Run(New ServiceBase() {New HABCSvc()})
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "HABCSvc"
    End Sub

End Class

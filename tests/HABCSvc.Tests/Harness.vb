Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports HABCLibrary

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a new HABCSvc with its settings read as OnStart reads them, pointed at a new
''' catalog of the SQL Server stand-in (schema and sample rows) and a fresh copy of the Business
''' Central stand-in, with an empty event log; Dispose stops what the test left running.
''' </summary>
Public MustInherit Class ServiceTest
    Implements IDisposable

    Private Shared ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "habc-tests-" & Guid.NewGuid().ToString("N"))
    Private Shared ReadOnly LogFolder As String = Path.Combine(Work, "eventlog")
    Private Shared ReadOnly Top As String = FindTop(AppDomain.CurrentDomain.BaseDirectory)
    Private Shared ReadOnly Server As SqlStandIn.TdsServer

    Protected ReadOnly svc As HABCSvc

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & LogFolder)
        Server = New SqlStandIn.TdsServer(0, Path.Combine(Work, "db"), Util.SQLLogin, Util.SQLPass)
        Server.Start()
    End Sub

    Protected Sub New()
        Dim catalog As String = "T" & Guid.NewGuid().ToString("N")
        Server.RunScript(catalog, Path.Combine(Top, "src", "IxriZo.sql"))
        Server.RunScript(catalog, Path.Combine(Top, "stubs", "sample.sql"))

        svc = New HABCSvc()
        Assert.True(CBool(Invoke("ReadAppConfig")))
        Utils.server = "127.0.0.1," & Server.Port
        Utils.database = catalog
        Utils.BCinstance = Path.Combine(Work, catalog)
        Utils.BCcomp = "CRONUS"
        Directory.CreateDirectory(Path.Combine(Utils.BCinstance, "CRONUS"))
        For Each source As String In Directory.GetFiles(Path.Combine(Top, "stubs", "bc", "CRONUS"))
            File.Copy(source, Path.Combine(Utils.BCinstance, "CRONUS", Path.GetFileName(source)))
        Next
        For Each entry As String In Directory.GetFiles(LogFolder, "*.log", SearchOption.AllDirectories)
            File.Delete(entry)
        Next
        StaticField("servStarted").SetValue(Nothing, False)
        Utils.counter = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Timer1 IsNot Nothing Then Timer1.Dispose()
        Timer1 = Nothing
        For Each table As ScheduledTable In Tables
            If table.schdTimer IsNot Nothing Then table.schdTimer.Dispose()
            If table.reloadTimer IsNot Nothing Then table.reloadTimer.Dispose()
        Next
        Tables.Clear()
    End Sub

    Private Shared Function FindTop(ByVal folder As String) As String
        Return If(Directory.Exists(Path.Combine(folder, "stubs")), folder, FindTop(Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))))
    End Function

    ''' <summary>Calls one of HABCSvc's private or protected methods.</summary>
    Protected Function Invoke(ByVal name As String, ParamArray args() As Object) As Object
        Return GetType(HABCSvc).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svc, args)
    End Function

    Protected Shared Function StaticField(ByVal name As String) As FieldInfo
        Return GetType(HABCSvc).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static)
    End Function

    Protected Shared ReadOnly Property Tables As List(Of ScheduledTable)
        Get
            Return CType(StaticField("schdTables").GetValue(Nothing), List(Of ScheduledTable))
        End Get
    End Property

    Protected Shared Property Timer1 As Timer
        Get
            Return CType(GetType(HABCSvc).GetProperty("Timer1", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Timer)
        End Get
        Set(ByVal value As Timer)
            GetType(HABCSvc).GetProperty("Timer1", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
        End Set
    End Property

    ''' <summary>One tick of the main timer, which is left idle in between.</summary>
    Protected Sub Tick()
        If Timer1 Is Nothing Then Timer1 = New Timer(Sub(state)
                                                     End Sub)
        Invoke("Timer1_Elapsed")
    End Sub

    ''' <summary>Sets a setting as Util keeps it once read from the configuration file.</summary>
    Protected Shared Sub SetSetting(ByVal field As String, ByVal value As String)
        GetType(Util).GetField(field, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    ''' <summary>The event-log entries written since the test began.</summary>
    Protected Shared Function Logged() As String
        Return String.Join(vbLf, Directory.GetFiles(LogFolder, "*.log", SearchOption.AllDirectories).Select(Function(entry) File.ReadAllText(entry)))
    End Function

    ''' <summary>Runs SQL on the test's catalog, values as @p0, @p1...; the first column's values, joined by commas.</summary>
    Protected Shared Function Query(ByVal sql As String, ParamArray values() As Object) As String
        Using SQLConn As SqlConnection = Utils.ConnectDB, cmd As New SqlCommand(sql, SQLConn)
            For n As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & n, values(n))
            Next
            Dim result As New List(Of String)
            Using reader As SqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(reader(0).ToString)
                End While
            End Using
            Return String.Join(",", result)
        End Using
    End Function

    ''' <summary>The file of a table of the Business Central stand-in.</summary>
    Protected Shared Function BCFile(ByVal table As String) As String
        Return Path.Combine(Utils.BCinstance, Utils.BCcomp, table & ".xml")
    End Function

    ''' <summary>A table of the Business Central stand-in.</summary>
    Protected Shared Function BC(ByVal table As String) As DataTable
        Dim data As New DataSet
        data.ReadXml(BCFile(table), XmlReadMode.ReadSchema)
        Return data.Tables(table)
    End Function

End Class

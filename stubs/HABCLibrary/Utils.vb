' Stand-in for HABCLibrary's Utils, the maker's own library that no registry serves: the shared
' settings, the event-log writer and the IxriZo connection that HABCSvc uses, written from its calls.
Imports System.Data.SqlClient

Public Class Utils
    Public Shared Path1 As String
    Public Shared myServName As String
    Public Const servName As String = "HABC$IXRIZO"
    Public Const LogFile As String = "IxriZo"
    Public Shared counter As Integer
    Public Shared profName As String
    Public Shared verbose As Boolean
    Public Shared eventCount As Integer
    Public Shared myEventLogFile As String
    Public Shared server As String
    Public Shared database As String
    Public Shared login As String
    Public Shared Passw As String
    Public Shared line_inc As String
    Public Shared BCclientID As String
    Public Shared BCclientSecret As String
    Public Shared BCtenant As String
    Public Shared BCcomp As String
    Public Shared BCinstance As String
    Public Shared BCapiGroup As String
    Public Shared BCskuLoc As String
    Public Shared incLineDisc As Boolean
    Public Shared doctypePDAnum As ArrayList
    Public Shared lineInsSort As String

    ''' <summary>
    ''' Writes an entry of the given type through the source myServName_Source, Error when left out.
    ''' </summary>
    Public Shared Sub LogError(ByVal message As String, Optional ByVal entryType As EventLogEntryType = EventLogEntryType.Error)
        EventLog.WriteEntry(myServName & "_Source", message, entryType)
    End Sub

    ''' <summary>
    ''' An open connection to the IxriZo database, or Nothing after logging why it failed.
    ''' </summary>
    Public Shared Function ConnectDB() As SqlConnection
        Dim builder As New SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = database, .UserID = login, .Password = Passw}
        Dim conn As New SqlConnection(builder.ConnectionString)
        Try
            conn.Open()
            Return conn
        Catch ex As Exception
            conn.Dispose()
            LogError("Could not connect to IxriZo database " & database & " on " & server & ". " & ex.Message)
            Return Nothing
        End Try
    End Function

End Class

Imports System.Data.SqlClient
Imports System.Threading

Partial Public Class HABCSvc

    ''' <summary>
    ''' Reads REFRESHSCHEDULE. A table not yet in schdTables is appended with an incremental timer
    ''' every frequency minutes and, when a reload frequency is set, a reload timer every reloadFreq
    ''' minutes, both calling UpdateTable with the entry's position. Every entry then takes its row's
    ''' last update and filter for its next refresh. The tick passes reload False and tableName
    ''' Nothing: no forced reload, and every table in the schedule.
    ''' </summary>
    Private Sub DataRefreshSchedule(ByVal reload As Boolean, ByVal tableName As String)

        Using SQLConn As SqlConnection = HABCLibrary.Utils.ConnectDB
            If SQLConn Is Nothing Then Exit Sub

            Dim schedule As New DataTable
            Using adapter As New SqlDataAdapter("SELECT TABLENAME, FREQUENCY, RELOADFREQ, TABLEFILTER, LASTUPD FROM REFRESHSCHEDULE", SQLConn)
                adapter.Fill(schedule)
            End Using

            For Each row As DataRow In schedule.Rows
                Dim pos As Integer = schdTables.FindIndex(Function(t) t.tableName = row("TABLENAME"))

                If pos = -1 Then
                    Dim entry As New ScheduledTable With {.tableName = row("TABLENAME"), .frequency = row("FREQUENCY"), .reloadFreq = If(IsDBNull(row("RELOADFREQ")), 0, row("RELOADFREQ"))}
                    schdTables.Add(entry)
                    pos = schdTables.Count - 1
                    entry.schdTimer = New Timer(AddressOf UpdateTable, New TimerInfo With {.tablePos = pos}, entry.frequency * 60 * 1000, entry.frequency * 60 * 1000)
                    If entry.reloadFreq > 0 Then
                        entry.reloadTimer = New Timer(AddressOf UpdateTable, New TimerInfo With {.tablePos = pos, .isReload = True}, entry.reloadFreq * 60 * 1000, entry.reloadFreq * 60 * 1000)
                    End If
                End If

                schdTables(pos).lastUpd = If(IsDBNull(row("LASTUPD")), Nothing, CType(row("LASTUPD"), DateTime?))
                schdTables(pos).filter = If(IsDBNull(row("TABLEFILTER")), "", row("TABLEFILTER"))
            Next
        End Using

    End Sub

End Class

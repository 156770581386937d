' Per-table scheduling state: name, filter, update and reload intervals with their timers, and
' last update.
Imports System.Threading

Public Class ScheduledTable
    Friend tableName As String
    Friend frequency As Integer
    Friend lastUpd As System.Nullable(Of DateTime)
    Friend schdTimer As Timer
    Friend filter As String
    Friend reloadFreq As Integer
    Friend reloadTimer As Timer
End Class

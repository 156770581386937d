''' <summary>
''' Tells a timer callback whether it reloads, and which table position.
''' </summary>
Public Class TimerInfo
    Public Property isReload As Boolean
    Public Property tablePos As Integer
End Class

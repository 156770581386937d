' Sets the Windows service name and display name at install time. Each value comes from the
' executable's config settings through Util, and the built-in constants are used when that setting
' is empty.
Imports System.ComponentModel
Imports System.Configuration.Install

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits Installer

    Const displayName As String = "IxriZo BCWS (IXRIZO)"
    Const servName As String = "HABC$IXRIZO"

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
        'Here you can add your own code.
        If String.IsNullOrEmpty(Util.ServiceName) = False Then
            ServiceInstaller1.ServiceName = Util.ServiceName
        Else
            ServiceInstaller1.ServiceName = servName
        End If

        If String.IsNullOrEmpty(Util.DisplayName) = False Then
            ServiceInstaller1.DisplayName = Util.DisplayName
        Else
            ServiceInstaller1.DisplayName = displayName
        End If

    End Sub

End Class

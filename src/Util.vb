' Reads service settings from the appSettings section of the running executable's own config file.
' Each property opens the file on its first access and caches the value in a shared field. A cache
' is only refilled while it holds Nothing, or 0 for EventCount, so the running process does not
' see later edits to the file. The one exception is the EventCount setter, which writes the new
' value back and saves the file.
Imports System.Configuration

Friend NotInheritable Class Util
    Private Shared m_serviceName As String = Nothing
    Public Shared ReadOnly Property ServiceName() As String
        Get
            ' A key missing from appSettings makes the indexer return Nothing, so reading Value
            ' throws. An empty value is cached as an empty string, which ProjectInstaller treats
            ' as unset.
            If m_serviceName Is Nothing Then
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
                m_serviceName = config.AppSettings.Settings("ServiceName").Value
            End If

            Return m_serviceName
        End Get
    End Property

    Private Shared m_displayName As String = Nothing
    Public Shared ReadOnly Property DisplayName() As String
        Get
            If m_displayName Is Nothing Then
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
                m_displayName = config.AppSettings.Settings("DisplayName").Value
            End If

            Return m_displayName
        End Get
    End Property

    Private Shared m_eventLogFile As String = Nothing
    Public Shared ReadOnly Property EventLogFile() As String
        Get
            If m_eventLogFile Is Nothing Then
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
                m_eventLogFile = config.AppSettings.Settings("EventLogFile").Value
            End If

            Return m_eventLogFile
        End Get
    End Property

    Private Shared m_eventCount As Integer = 0
    Public Shared Property EventCount() As Integer
        Get
            ' Zero doubles as the not-yet-loaded marker, so a stored count of 0 is re-read from
            ' the file on every get. A non-numeric value makes CInt throw.
            If m_eventCount = 0 Then
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
                m_eventCount = CInt(config.AppSettings.Settings("EventCount").Value)
            End If

            Return m_eventCount
        End Get
        Set
            ' The cache is updated before the file is saved. If Save throws, the process still
            ' returns the new count while the file keeps the old one.
            m_eventCount = Value
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
            ' Only this one key is changed, and config.Save writes the whole configuration back to
            ' the executable's config file.
            config.AppSettings.Settings("EventCount").Value = CStr(m_eventCount)
            config.Save()
        End Set
    End Property

    Private Shared m_sqlServer As String = Nothing
    Public Shared ReadOnly Property SQLServer() As String
        Get
            If m_sqlServer Is Nothing Then
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
                m_sqlServer = config.AppSettings.Settings("SQLServer").Value
            End If

            Return m_sqlServer
        End Get
    End Property

    Private Shared m_sqlDB As String = Nothing
    Public Shared ReadOnly Property SQLDB() As String
        Get
            If m_sqlDB Is Nothing Then
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
                m_sqlDB = config.AppSettings.Settings("SQLDB").Value
            End If

            Return m_sqlDB
        End Get
    End Property

    Private Shared m_sqllogin As String = Nothing
    Public Shared ReadOnly Property SQLLogin() As String
        Get
            If m_sqllogin Is Nothing Then
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
                ' The SQL properties read the keys SQLServer, SQLDB, Login and Passw, so the last
                ' two keys differ from their property names.
                m_sqllogin = config.AppSettings.Settings("Login").Value
            End If

            Return m_sqllogin
        End Get
    End Property

    Private Shared m_sqlpass As String = Nothing
    Public Shared ReadOnly Property SQLPass() As String
        Get
            If m_sqlpass Is Nothing Then
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly().Location)
                m_sqlpass = config.AppSettings.Settings("Passw").Value
            End If

            Return m_sqlpass
        End Get
    End Property

    Private Shared m_verbose As Boolean = False
    Public Shared ReadOnly Property Verbose() As Boolean
        Get
            ' Returns True on every call, whatever the config file holds.
            Return True
        End Get
    End Property

End Class

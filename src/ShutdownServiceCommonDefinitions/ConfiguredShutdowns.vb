''' <summary>
''' One shutdown of the schedule: when it runs, whether it is still enabled, and where it came from.
''' </summary>
Public Class ConfiguredShutdowns
    Public Property NextRunDateTime As DateTime
    Public Property Enabled As Boolean
    Public Property Source As ShutdownTimeSource
End Class

Public Enum ShutdownTimeSource
    ScheduleFile
    UserEntered
End Enum

''' <summary>
''' The event log that the service, its installer and the tray program write to.
''' </summary>
Public Class ShutdownSharedSettings
    Public Const EventLogName As String = "Application"
    Public Const EventLogSource As String = "ShutdownService"
End Class

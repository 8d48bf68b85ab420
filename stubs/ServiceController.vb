' Stand-in for the Windows service control manager's client class, System.ServiceProcess.ServiceController,
' compiled in off Windows only (Mono's class throws NotImplementedException for every member). A service
' is a subkey of HKLM\SYSTEM\CurrentControlSet\Services in this machine's registry, whose ImagePath is
' the service's assembly; it runs under mono-service, and is Running while mono-service's lock file for
' that assembly exists. This registry keeps key names in lower case only, so a service's name as
' registered is read from its key's ServiceName value, which the install-host stand-in writes.
Namespace Global.System.ServiceProcess

    Public Class ServiceController

        Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"

        Public ReadOnly Property ServiceName As String

        Public Sub New(ByVal Name As String)
            ServiceName = Name
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Using Services As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(ServicesKey)
                If Services Is Nothing Then Return New ServiceController() {}
                Return Services.GetSubKeyNames.Select(Function(Key) New ServiceController(CStr(Services.OpenSubKey(Key).GetValue("ServiceName", Key)))).ToArray
            End Using
        End Function

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return If(IO.File.Exists(LockFile), ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
            End Get
        End Property

        ''' <summary>
        ''' Status is read anew on every call, so there is nothing to refresh.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        Public Sub Start()
            Process.Start("mono-service", """" & ImagePath & """").WaitForExit()
        End Sub

        ''' <summary>
        ''' SIGTERM makes mono-service run the service's OnStop.
        ''' </summary>
        Public Sub [Stop]()
            Process.Start("kill", IO.File.ReadAllText(LockFile).Trim).WaitForExit()
        End Sub

        Private ReadOnly Property ImagePath As String
            Get
                Return CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\" & ServicesKey & "\" & ServiceName, "ImagePath", ""))
            End Get
        End Property

        ''' <summary>
        ''' mono-service's lock file for an assembly: the temp folder's "(file name).lock".
        ''' </summary>
        Private ReadOnly Property LockFile As String
            Get
                Return IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileName(ImagePath) & ".lock")
            End Get
        End Property

    End Class

End Namespace

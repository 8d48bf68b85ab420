' Stand-in for installutil, the .NET Framework's install host: Mono's Installer raises none of the install
' events, so the installers' own code would never run. "InstallUtil.exe ASSEMBLY" installs and
' "InstallUtil.exe /u ASSEMBLY" uninstalls: each public class of the assembly marked RunInstaller(True) is
' created and its installer tree run in the .NET order, each event raised through the protected On...
' method. A ServiceInstaller registers or removes its service as Windows' service control manager would:
' the key HKLM\SYSTEM\CurrentControlSet\Services\NAME with ImagePath (the assembly's full path),
' DisplayName, Description and Start, and ServiceName, since this registry keeps key names in lower case.
Public Module InstallUtil

    Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services\"

    Public Function Main(ByVal Args As String()) As Integer
        If Args.Length = 0 Then
            Console.WriteLine("Usage: InstallUtil.exe [/u] ASSEMBLY")
            Return 1
        End If
        Dim AssemblyPath As String = IO.Path.GetFullPath(Args.Last)
        Dim Uninstall As Boolean = Args.Length > 1 AndAlso Args(0).ToLower = "/u"
        For Each InstallerType As Type In Assembly.LoadFrom(AssemblyPath).GetExportedTypes
            Dim Marks = InstallerType.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute)()
            If Not Marks.Any(Function(m) m.RunInstaller) Then Continue For
            Dim Root As Installer = Activator.CreateInstance(InstallerType)
            If Uninstall Then
                RunUninstall(Root, New Hashtable)
            Else
                Dim State As New Hashtable
                RunInstall(Root, AssemblyPath, State)
                RunCommit(Root, State)
            End If
        Next
        Return 0
    End Function

    Private Sub Raise(ByVal Target As Installer, ByVal EventMethod As String, ByVal State As IDictionary)
        If Target.Context Is Nothing Then Target.Context = New InstallContext
        GetType(Installer).GetMethod(EventMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, {State})
    End Sub

    Public Sub RunInstall(ByVal Target As Installer, ByVal AssemblyPath As String, ByVal State As IDictionary)
        Raise(Target, "OnBeforeInstall", State)
        For Each Child As Installer In Target.Installers
            RunInstall(Child, AssemblyPath, State)
        Next
        If TypeOf Target Is ServiceInstaller Then
            Dim Service As ServiceInstaller = Target
            Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ServicesKey & Service.ServiceName)
                Key.SetValue("ServiceName", Service.ServiceName)
                Key.SetValue("ImagePath", AssemblyPath)
                Key.SetValue("DisplayName", Service.DisplayName)
                Key.SetValue("Description", Service.Description)
                Key.SetValue("Start", CInt(Service.StartType))
            End Using
        End If
        Raise(Target, "OnAfterInstall", State)
    End Sub

    Public Sub RunCommit(ByVal Target As Installer, ByVal State As IDictionary)
        Raise(Target, "OnCommitting", State)
        For Each Child As Installer In Target.Installers
            RunCommit(Child, State)
        Next
        Raise(Target, "OnCommitted", State)
    End Sub

    Public Sub RunUninstall(ByVal Target As Installer, ByVal State As IDictionary)
        Raise(Target, "OnBeforeUninstall", State)
        For Each Child As Installer In Target.Installers.Cast(Of Installer).Reverse
            RunUninstall(Child, State)
        Next
        If TypeOf Target Is ServiceInstaller Then
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(ServicesKey & CType(Target, ServiceInstaller).ServiceName, False)
        End If
        Raise(Target, "OnAfterUninstall", State)
    End Sub

End Module

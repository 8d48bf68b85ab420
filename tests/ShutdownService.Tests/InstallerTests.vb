<Collection("Installers")>
Public Class InstallerTests

    <Fact>
    Public Sub InstallAllowsWakeTimersAndStartsTheServiceAndUninstallRemovesIt()
        Dim ServiceKey As String = "SYSTEM\CurrentControlSet\Services\ShutdownService"
        Dim DefaultScheme As String = "SYSTEM\CurrentControlSet\Control\Power\PowerSettings\238C9FA8-0AAD-41ED-83F4-97BE242C8F20\BD3B718A-0680-4D9D-8AB2-E1D2B4AC806D\DefaultPowerSchemeValues\381B4222-F694-41F0-9685-FF5BB260DF2E"
        ' The install touches these power keys, so they are created first, with both indexes at 0.
        ' A 1 read back afterwards can then only have come from the install.
        Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Control\Power\User\PowerSchemes").Close()
        Using Scheme As RegistryKey = Registry.LocalMachine.CreateSubKey(DefaultScheme)
            Scheme.SetValue("ACSettingIndex", 0)
            Scheme.SetValue("DCSettingIndex", 0)
        End Using
        Dim ServiceExe As String = GetType(ShutdownService.ProjectInstaller).Assembly.Location
        Dim LockFile As String = Path.Combine(Path.GetTempPath, "ShutdownService.exe.lock")

        RunInstallUtil(ServiceExe)
        Try
            Using Scheme As RegistryKey = Registry.LocalMachine.OpenSubKey(DefaultScheme)
                Assert.Equal({1, 1}, {Scheme.GetValue("ACSettingIndex"), Scheme.GetValue("DCSettingIndex")})
            End Using
            ' The key is closed again: Mono keeps an open key's view, and the uninstall below deletes it.
            Using Service As RegistryKey = Registry.LocalMachine.OpenSubKey(ServiceKey)
                Assert.Equal(2, Service.GetValue("Start"))
            End Using
            Dim Client As New ShutdownServiceClientFunctions
            Assert.Equal("Success", Client.Connect(10, 1000))
            Assert.True(File.Exists(LockFile))
            Client.Close_Connection()
        Finally
            ' Uninstalling in Finally removes the service key even when an assertion above fails.
            RunInstallUtil("/u " & ServiceExe)
        End Try
        ' Case is ignored because this registry keeps key names in lower case.
        Assert.DoesNotContain("ShutdownService", Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services").GetSubKeyNames, StringComparer.OrdinalIgnoreCase)
        Assert.False(File.Exists(LockFile))
    End Sub

    <Fact>
    Public Sub InstallingTheTrayProgramEndsTheRunningOne()
        Dim Running As String = Path.Combine(Path.GetTempPath, "ShutdownControl")
        File.Copy("/bin/sleep", Running, True)
        Dim Tray As Diagnostics.Process = Diagnostics.Process.Start(Running, "60")

        RunInstallUtil(GetType(ShutdownControl.Installer1).Assembly.Location)

        ' WaitForExit returns False if the copied sleep is still running after one second.
        Assert.True(Tray.WaitForExit(1000))
    End Sub

    ''' <summary>
    ''' The install host runs as its own process, as it does from README's commands.
    ''' </summary>
    Private Sub RunInstallUtil(ByVal Arguments As String)
        ' Arguments are split on spaces: "/u " & path gives Args(0) = "/u" and the path as
        ' Args.Last, which turns Uninstall on.
        Diagnostics.Process.Start("mono", GetType(InstallUtil.InstallUtil).Assembly.Location & " " & Arguments).WaitForExit()
    End Sub

End Class

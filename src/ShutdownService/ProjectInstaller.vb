' Installs the shutdown program as an automatically started Windows service that runs under the
' LocalSystem account, and manages the service around the install. Before an install or uninstall,
' any existing instance is stopped and then polled until it stops. During commit, each power
' scheme's wake timer values are read and printed, and every default wake timer value that already
' exists is set to 1. After commit, the service's registry Start value is set to 2 and a stopped
' service is started. Registry errors during commit are logged to the Application event log
' instead of failing the install.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Threading
Imports Microsoft.Win32

<System.ComponentModel.RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base installer is disposed even if disposing the components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "Automatically shuts down the computer at pre-configured times. "
        Me.ServiceInstaller1.DisplayName = "Desktop Shutdown Service"
        Me.ServiceInstaller1.ServiceName = "ShutdownService"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Committing and Committed handlers below can attach to this
    ''' installer through Handles clauses.
    ''' </summary>
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs after the commit step. The existence check keeps the controller from reading Status on
    ''' an unregistered service, which throws. Registry failures are swallowed so the start attempt
    ''' still happens.
    ''' </summary>
    Private Sub ServiceInstaller1_Committed(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceInstaller1.Committed

        Dim AllServices = System.ServiceProcess.ServiceController.GetServices
        If AllServices.FirstOrDefault(Function(s) s.ServiceName = "ShutdownService") IsNot Nothing Then
            Dim sc As New System.ServiceProcess.ServiceController("ShutdownService")

            Try
                Dim sysKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\ShutdownService", True)

                ' Writes only when the current value differs, so a value of 2 is left untouched.
                If sysKey.GetValue("Start") <> 2 Then
                    sysKey.SetValue("Start", 2)
                End If

            Catch ex As Exception

            End Try


            ' Only a Stopped service is started; a running or pending service is left alone.
            If sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                sc.Start()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Shared by install and uninstall so an existing service is stopped before either operation
    ''' goes ahead.
    ''' </summary>
    Private Sub ProjectInstaller_BeforeInstall(sender As Object, e As System.Configuration.Install.InstallEventArgs) Handles MyBase.BeforeInstall, MyBase.BeforeUninstall
        Dim AllServices = System.ServiceProcess.ServiceController.GetServices
        If AllServices.FirstOrDefault(Function(s) s.ServiceName = "ShutdownService") IsNot Nothing Then
            Dim sc As New System.ServiceProcess.ServiceController("ShutdownService")
            Dim Counter As Integer = 0
            If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                sc.Stop()
            End If

            ' Status is cached, so Refresh is needed on each pass. Counter starts at 0 and reaches
            ' 10 after ten one-second sleeps, about 10 seconds. The method then returns whether or
            ' not the service has stopped.
            Do While Not (sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Or Counter = 10)
                Thread.Sleep(1000)
                sc.Refresh()
                Counter += 1
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Runs before Committed, so the power settings are handled before the service is started.
    ''' </summary>
    Private Sub ServiceInstaller1_Committing(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceInstaller1.Committing

        Dim powerSchemeKey As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Power\User\PowerSchemes")

        ' This first pass only reads each scheme's AC and DC values and prints them to the
        ' console; nothing in it writes.
        For Each schemeName In powerSchemeKey.GetSubKeyNames
            Dim currentScheme As RegistryKey = powerSchemeKey.OpenSubKey(schemeName, False)
            ' Names are compared ignoring case because the constants here mix letter cases.
            If currentScheme.GetSubKeyNames.Contains("238C9FA8-0AAD-41ED-83F4-97BE242C8F20", StringComparer.OrdinalIgnoreCase) Then
                Dim sleepSettingsKey As RegistryKey = currentScheme.OpenSubKey("238C9FA8-0AAD-41ED-83F4-97BE242C8F20")

                If sleepSettingsKey.GetSubKeyNames.Contains("BD3b718A-0680-4D9D-8AB2-E1D2B4AC806D", StringComparer.OrdinalIgnoreCase) Then
                    Try
                        Dim wakeTimersKey As RegistryKey = sleepSettingsKey.OpenSubKey("BD3b718A-0680-4D9D-8AB2-E1D2B4AC806D", True)
                        If wakeTimersKey.GetValueNames.Contains("ACSettingIndex", StringComparer.OrdinalIgnoreCase) Then
                            Console.WriteLine("AC Setting: " & wakeTimersKey.GetValue("ACSettingIndex"))
                        End If
                        If wakeTimersKey.GetValueNames.Contains("DCSettingIndex", StringComparer.OrdinalIgnoreCase) Then
                            Console.WriteLine("DC Setting: " & wakeTimersKey.GetValue("DCSettingIndex"))
                        End If
                        wakeTimersKey.Close()
                    Catch ex As Exception
                        ' A failure for one scheme is logged under the ShutdownService source, and
                        ' the loop moves on to the next scheme.
                        Dim log As New EventLog("Application", ".", "ShutdownService")
                        log.WriteEntry("Error during installation writing Wake Timer settings to the registry: " & ex.Message, EventLogEntryType.Error)
                    End Try
                End If
                sleepSettingsKey.Close()
            End If
            currentScheme.Close()
        Next
        powerSchemeKey.Close()

        ' The second pass works on the default values for each scheme; if this key is missing, the
        ' whole pass is skipped.
        Dim wakeTimerSchemesKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Power\PowerSettings\238C9FA8-0AAD-41ED-83F4-97BE242C8F20\BD3B718A-0680-4D9D-8AB2-E1D2B4AC806D\DefaultPowerSchemeValues")
        If wakeTimerSchemesKey IsNot Nothing Then
            For Each schemeName In wakeTimerSchemesKey.GetSubKeyNames
                Try
                    Dim wakeTimerScheme As RegistryKey = wakeTimerSchemesKey.OpenSubKey(schemeName, True)
                    ' Only values that already exist are overwritten with 1; missing AC or DC
                    ' values are not created.
                    If wakeTimerScheme.GetValue("ACSettingIndex") IsNot Nothing Then
                        wakeTimerScheme.SetValue("ACSettingIndex", 1)
                    End If
                    If wakeTimerScheme.GetValue("DCSettingIndex") IsNot Nothing Then
                        wakeTimerScheme.SetValue("DCSettingIndex", 1)
                    End If
                    wakeTimerScheme.Close()
                Catch ex As Exception
                    Dim log As New EventLog("Application", ".", "ShutdownService")
                    log.WriteEntry("Error during installation writing Wake Timer settings to the registry: " & ex.Message, EventLogEntryType.Error)
                End Try
            Next
            wakeTimerSchemesKey.Close()
        End If
    End Sub

End Class

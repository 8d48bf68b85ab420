Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.ServiceProcess

Public Class Installer1

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Private Sub Installer1_Committed(sender As Object, e As System.Configuration.Install.InstallEventArgs) Handles Me.Committed

        ' start the shutdown control application in this account so user can start using it straight away after installation
        ' this will automatically connect to the service process which is started by the options in the installation project.

        Dim AllServices = ServiceController.GetServices()
        ' Checked first so that a missing service skips both the wait and the start.
        Dim Service = AllServices.FirstOrDefault(Function(s) s.ServiceName = "ShutdownService")

        If Service IsNot Nothing Then
            Dim SvcControl As New ServiceController("ShutdownService")
            Dim Counter = 0
            ' Polls once a second for at most five seconds; Refresh is needed because Status is
            ' cached. The tool is started even if the service never reaches Running.
            While Not (SvcControl.Status = ServiceProcess.ServiceControllerStatus.Running Or Counter = 5)
                System.Threading.Thread.Sleep(1000)
                Counter = Counter + 1
                SvcControl.Refresh()
            End While

            If System.IO.File.Exists("C:\Program Files (x86)\NorsaNo\Desktop Shutdown Service\ShutdownControl.exe") Then
                Process.Start("C:\Program Files (x86)\NorsaNo\Desktop Shutdown Service\ShutdownControl.exe")
            End If

            If System.IO.File.Exists("C:\Program Files\NorsaNo\Desktop Shutdown Service\ShutdownControl.exe") Then
                Process.Start("C:\Program Files\NorsaNo\Desktop Shutdown Service\ShutdownControl.exe")
            End If
        End If


    End Sub

    ''' <summary>
    ''' Runs before both install and uninstall; waiting for each exit keeps a copy's files from
    ''' staying in use when setup continues.
    ''' </summary>
    Private Sub StopAllShutdownUIProcesses(sender As Object, e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeUninstall, Me.BeforeInstall
        Dim ToEnd As Process() = Process.GetProcessesByName("ShutdownControl")

        If ToEnd.Count > 0 Then
            For Each Proc In ToEnd
                Proc.Kill()
                Proc.WaitForExit()
            Next

        End If

    End Sub


End Class

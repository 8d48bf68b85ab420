Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ShutdownServiceWrapper
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Stays Nothing until OnStart runs.
    ''' </summary>
    Private ServiceLogic As ShutdownService_SystemServiceLogic.ShutdownServiceLogic

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ShutdownServiceWrapper}

        ' Blocks until all the listed services have stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'ShutdownServiceWrapper
        '
        Me.ServiceName = "ShutdownService"
        Me.CanShutdown = True

    End Sub

    'Overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' A new logic object is made on every start, so a stop followed by a start gives fresh state.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ServiceLogic = New ShutdownService_SystemServiceLogic.ShutdownServiceLogic
    End Sub

    ''' <summary>
    ''' At system shutdown OnStop is not called, so the logic is stopped here as well.
    ''' </summary>
    Protected Overrides Sub OnShutdown()
        ServiceLogic.StopService()
        MyBase.OnShutdown()
    End Sub

    Protected Overrides Sub OnStop()
        ServiceLogic.StopService()
        MyBase.OnStop()
    End Sub

End Class

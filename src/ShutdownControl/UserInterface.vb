' Runs a tray application that shows and edits the shutdowns scheduled by a Windows service named
' "ShutdownService", talking to it through the ShutdownServiceClientFunctions client.
' StartupSequence creates the client once and fills the window, and it can be reached from both
' Load and SetVisibleCore. A timer then polls the service every 15 seconds, refreshes the list and
' raises warning balloons before the next shutdown. Whenever a connection test fails, the controls
' are blanked and a single BackgroundWorker keeps retrying until the service answers. The worker's
' completion handler then reloads the settings and the list.
Imports System.ServiceProcess
Imports ShutdownService_ClientFunctions
Imports ShutdownService_CommonDefinitions

Public Class UserInterface
    ''' <summary>
    ''' Created in StartupSequence and used by nearly every other method, so none of them may run
    ''' before startup has assigned it.
    ''' </summary>
    Private SSClient As ShutdownServiceClientFunctions
    ''' <summary>
    ''' Guard that makes StartupSequence run only once, although both Load and each SetVisibleCore
    ''' call invoke it.
    ''' </summary>
    Private StartupComplete As Boolean = False
    ''' <summary>
    ''' Holds the reconnect worker only while it runs; Nothing means no reconnection is in progress,
    ''' which lets Test_Connection start at most one worker at a time.
    ''' </summary>
    Private BackgroundConnector As System.ComponentModel.BackgroundWorker


#Region "Start Up"
    ''' <summary>
    ''' The form is hidden straight after startup, so the application lives in the tray until the
    ''' user opens the window.
    ''' </summary>
    Private Sub UserInterface_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call StartupSequence()
        Me.Hide()
    End Sub

    Private Sub StartupSequence()
        If StartupComplete = True Then
            Exit Sub
        Else
            'Startup tasks to make the application show up as being ready to use
            txt_Footer.Text = "(C) Sam Example - 2014-2015  http://www.author-site.example"
            txt_Version.Text = "Version " & My.Application.Info.Version.ToString
            txt_Footer.SelectionAlignment = HorizontalAlignment.Center
            NotifyIcon1.Text = "Connecting to service..."
            lst_Shutdowns.AutoGenerateColumns = False
            NotifyIcon1.ContextMenuStrip = ContextMenuStrip1

            ' Looks through the installed services for an exact name match. With no such service,
            ' the error is written to the shared event log and the application exits.
            If ServiceController.GetServices.FirstOrDefault(Function(s As ServiceController) s.ServiceName = "ShutdownService") Is Nothing Then
                'This service does not exist
                Dim log As New EventLog(ShutdownSharedSettings.EventLogName, ".", ShutdownSharedSettings.EventLogSource)
                log.WriteEntry("Shutdown GUI did not find a service with the name 'ShutdownService'. Please check that the service is installed.", EventLogEntryType.Error)
                Application.Exit()
                ' Exit Sub is still needed because Application.Exit does not stop the rest of this
                ' method from running.
                Exit Sub
            End If

            'Connect the Windows .Net Named Pipe
            SSClient = New ShutdownServiceClientFunctions
            ' If the first test fails, Test_Connection has already started the background
            ' reconnect. Settings and the list are then loaded by bg_ConnectServerComplete rather
            ' than here, but the timer and the startup flag are still set below.
            If Test_Connection() = True Then
                'We made a connection
                Call Get_Settings()
                Call UpdateDisplayedShutdowns()
                ' Shows the default-titled balloon for 15 seconds only when the service settings
                ' ask for it.
                If SSClient.NotifyOnAppStart = True Then Call ShowNotifyMessage(, 15000)
            End If
            Timer.Enabled = True
            StartupComplete = True
        End If
    End Sub
#End Region

#Region "Show/Hide"

    ''' <summary>
    ''' On the first call no window handle exists yet, so the handle is created and the requested
    ''' visibility is forced to False, which keeps the form hidden at launch.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        If Not Me.IsHandleCreated Then
            Me.CreateHandle()
            value = False
        End If

        MyBase.SetVisibleCore(value)

        'Without this check for the startup, if the program is started with the window hidden (launched at startup for example) the startup sequence is not run
        'On subsequent restarts, the ShowInTaskbar setting of this Form prevents the Hide action,
        'resulting in the startup sequence not being run at any time, causing the application to error when it starts as there are some values that are undefined
        Call StartupSequence()

    End Sub

    Private Sub UserInterface_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Cancelling the close and hiding the window keeps the process and tray icon alive, so the
        ' title-bar close button behaves like btn_CloseWindow.
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub btn_CloseWindow_Click(sender As Object, e As EventArgs) Handles btn_CloseWindow.Click
        Me.Hide()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Show()
        Me.BringToFront()
    End Sub
#End Region

#Region "lst_Shutdowns Manipulation"

    Private Sub txt_Footer_LinkClicked(sender As Object, e As LinkClickedEventArgs) Handles txt_Footer.LinkClicked
        System.Diagnostics.Process.Start(e.LinkText)
    End Sub

    ''' <summary>
    ''' Shared by the tray-menu and in-form cancel buttons.
    ''' </summary>
    Private Sub btn_CancelNextShutdown_Click(sender As Object, e As EventArgs) Handles btn_CancelNextShutdownForm.Click, btn_CancelNextShutdown.Click
        If Test_Connection() = False Then
            MessageBox.Show("The connection to the service has failed, and we could not reconnect. We will continue trying to reconnect in the background." & Environment.NewLine & "The next shutdown has not been cancelled",
                            "Could not contact Server",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Exit Sub

        ElseIf SSClient.IsThereAnotherConfiguredShutdown = True Then
            ' The time is read before cancelling so the confirmation and result messages can name
            ' the shutdown that was removed.
            Dim DateToRemove As DateTime = SSClient.Get_NextShutdownTime
            Dim Confirmation As DialogResult = MessageBox.Show("Are you sure you want to cancel the next scheduled shutdown at " & DateToRemove.ToString("dd/MM/yyyy HH:mm") & "?",
                                                               "Cancel Next Shutdown?",
                                                               MessageBoxButtons.YesNo,
                                                               MessageBoxIcon.Warning)
            If Confirmation = System.Windows.Forms.DialogResult.Yes Then
                'Remove the next shutdown and check for the next one
                SSClient.Cancel_NextShutdown()
                ' Refreshes the labels, tray text and grid so they show the new next shutdown.
                UpdateDisplayedShutdowns()
                MessageBox.Show("The shutdown at " & DateToRemove.ToString("dd/MM/yyyy HH:mm") & " has been cancelled",
                                "Shutdown Cancelled",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
                Call ShowNotifyMessage("Shutdown Cancelled", 5000)
            End If
        Else
            MessageBox.Show("There are no enabled shutdowns to cancel.",
                            "No Shutdowns",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Asks the service for its permissions. The add setting enables both add buttons and the
    ''' cancel setting enables both cancel buttons.
    ''' </summary>
    Private Sub Get_Settings()
        SSClient.Get_Settings()
        btn_AddCustomShutdownTime.Enabled = SSClient.AllowAddCustomShutdown
        btn_AddNewShutdown.Enabled = SSClient.AllowAddCustomShutdown
        btn_CancelNextShutdown.Enabled = SSClient.AllowCancelShutdown
        btn_CancelNextShutdownForm.Enabled = SSClient.AllowCancelShutdown
    End Sub

    ''' <summary>
    ''' Writes the next shutdown time, in dd/MM/yyyy HH:mm format, to both labels and the tray
    ''' tooltip, or a "none configured" message to all three, and then rebinds the grid.
    ''' </summary>
    Private Sub UpdateDisplayedShutdowns()
        If SSClient.IsThereAnotherConfiguredShutdown = True Then
            Dim NextShutdown As DateTime = SSClient.Get_NextShutdownTime
            txt_NextShutdown.Text = "Next shutdown at: " & NextShutdown.ToString("dd/MM/yyyy HH:mm")
            txt_NextShutdownForm.Text = "Next configured shutdown will be at: " & NextShutdown.ToString("dd/MM/yyyy HH:mm")
            NotifyIcon1.Text = "Next configured shutdown will be at: " & NextShutdown.ToString("dd/MM/yyyy HH:mm")
        Else
            txt_NextShutdown.Text = "There are no shutdowns configured or enabled."
            txt_NextShutdownForm.Text = "There are no shutdowns configured or enabled."
            NotifyIcon1.Text = "There are no shutdowns configured or enabled."
        End If

        ' A fresh list is fetched on every refresh and sorted so the earliest NextRunDateTime is
        ' the first row.
        lst_Shutdowns.DataSource = SSClient.Get_AllShutdowns.OrderBy(Function(t As ConfiguredShutdowns) t.NextRunDateTime).ToList
    End Sub

    ''' <summary>
    ''' Returns the pipe state. On failure it also puts the window into a "Connecting" state and
    ''' starts the reconnect worker unless one already exists.
    ''' </summary>
    Private Function Test_Connection() As Boolean
        If SSClient.TestPipe = False Then
            'We couldn't connect, so we should reset the list of shutdowns and remove all commandbutton functionality
            NotifyIcon1.Text = "Connecting to service..."
            ' Clearing the data source empties the grid so no stale shutdowns are shown while
            ' disconnected.
            lst_Shutdowns.DataSource = Nothing
            txt_NextShutdownForm.Text = "Connecting to service..."
            txt_NextShutdown.Text = "Connecting to service..."
            btn_AddCustomShutdownTime.Enabled = False
            btn_CancelNextShutdown.Enabled = False
            btn_CancelNextShutdownForm.Enabled = False

            'Spin up a backgroundworker if there is not one running already
            If BackgroundConnector Is Nothing Then
                BackgroundConnector = New ComponentModel.BackgroundWorker
                ' DoWork runs the retry loop off the UI thread. RunWorkerCompleted comes back on
                ' the UI thread, where controls can be updated.
                AddHandler BackgroundConnector.DoWork, AddressOf bg_ConnectServer
                AddHandler BackgroundConnector.RunWorkerCompleted, AddressOf bg_ConnectServerComplete
                BackgroundConnector.RunWorkerAsync()
            End If

            Return False
        Else
            Return True
        End If
    End Function

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        ' While disconnected the tick does nothing else; the background worker handles
        ' reconnecting.
        If Test_Connection() = False Then Exit Sub

        Call UpdateDisplayedShutdowns()

        ' Any exception from the service calls in this block is swallowed, so a bad or missing
        ' next date only skips the alerts for this tick.
        Try
            If SSClient.IsThereAnotherConfiguredShutdown = True Then
                Dim NextShutdown As DateTime = SSClient.Get_NextShutdownTime

                ' Matches the calendar day and the short-time minute of the point 30 minutes
                ' before shutdown, and also requires the clock to be within the first
                ' Interval/1000 seconds of that minute. At the normal 15000 ms interval the window
                ' is seconds 0 to 15, so only the tick or two inside it show the balloon, not
                ' every tick of that minute.
                If System.DateTime.Now.Date = NextShutdown.AddMinutes(-30).Date And
                    System.DateTime.Now.ToShortTimeString = NextShutdown.AddMinutes(-30).ToShortTimeString And
                    System.DateTime.Now.Second <= (Timer.Interval / 1000) Then
                    'It is 30 minutes before the scheduled shutdown time, so we need to get the user to cancel if they want to
                    NotifyIcon1.BalloonTipTitle = "Shutdown at " & NextShutdown.ToShortTimeString
                    NotifyIcon1.BalloonTipText = "This machine is configured to shutdown in 30 minutes. To cancel this shutdown, click this icon and select 'Cancel Next Shutdown'"
                    NotifyIcon1.ShowBalloonTip(30000)
                End If

                ' Same minute-matching test as above, applied to the point 20 minutes before
                ' shutdown.
                If System.DateTime.Now.Date = NextShutdown.AddMinutes(-20).Date And
                System.DateTime.Now.ToShortTimeString = NextShutdown.AddMinutes(-20).ToShortTimeString And
                System.DateTime.Now.Second <= (Timer.Interval / 1000) Then
                    'It is 20 minutes before the scheduled shutdown time, so we need to get the user to cancel if they want to
                    NotifyIcon1.BalloonTipTitle = "Shutdown at " & NextShutdown.ToShortTimeString
                    NotifyIcon1.BalloonTipText = "This machine is configured to shutdown in 20 minutes. To cancel this shutdown, click this icon and select 'Cancel Next Shutdown'"
                    NotifyIcon1.ShowBalloonTip(30000)
                End If

                ' Both bounds are strict, so the countdown runs only in the open interval from 10
                ' minutes before the shutdown until the shutdown time itself.
                If DateTime.Now > NextShutdown.AddMinutes(-10) And DateTime.Now < NextShutdown Then
                    'It is 10 minutes before the scheduled shutdown time, so we need to alert the user in the final 10 minutes
                    Timer.Interval = 1000
                    ' The balloon is skipped while the tray menu is open, so the user can reach
                    ' 'Cancel Next Shutdown' without the balloon appearing over it.
                    If ContextMenuStrip1.Visible = False Then
                        NotifyIcon1.BalloonTipTitle = "Shutdown at " & NextShutdown.ToShortTimeString
                        ' Uses the Minutes and Seconds parts of the remaining TimeSpan. For
                        ' example, with a shutdown at 14:00 and the time now 13:52:30, the text
                        ' reads "7 minutes 30 seconds".
                        NotifyIcon1.BalloonTipText = "This machine will shutdown in " & (NextShutdown - DateTime.Now).Minutes & " minutes " & (NextShutdown - DateTime.Now).Seconds & " seconds. To cancel this shutdown, click this icon and select 'Cancel Next Shutdown'"
                        NotifyIcon1.ShowBalloonTip(1000)
                    End If
                Else
                    ' Outside the countdown window the timer returns to 15 seconds. Hiding and
                    ' reshowing the tray icon removes it and adds it back, which clears any
                    ' countdown balloon left from the one-second mode.
                    If Timer.Interval <> 15000 Then
                        Timer.Interval = 15000
                        NotifyIcon1.Visible = False
                        NotifyIcon1.Visible = True
                    End If
                End If
            End If

        Catch
            'We didn't find a new shutdown, or found an invalid date. Do nothing here
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both add buttons. The chosen time is checked in three steps: it must not be in the
    ''' past, it must not exactly equal an existing NextRunDateTime, and then it is sent to the
    ''' service.
    ''' </summary>
    Private Sub btn_AddCustomShutdownTime_Click(sender As Object, e As EventArgs) Handles btn_AddCustomShutdownTime.Click, btn_AddNewShutdown.Click
        If Test_Connection() = False Then
            MessageBox.Show("The connection to the service has failed, and we could not reconnect. We will continue trying to reconnect in the background." & Environment.NewLine & "You cannot add a shutdown at the present time",
                            "Connection Failed",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            Dim NewShutdown As New AddShutdown
            If NewShutdown.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                If NewShutdown.ChosenDateTime < System.DateTime.Now Then
                    MessageBox.Show("You cannot add a shutdown in the past. Please check the value and try again.",
                                    "Shutdown Time in the Past",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning)
                ElseIf SSClient.Get_AllShutdowns.Select(Function(s As ConfiguredShutdowns) s.NextRunDateTime).Contains(NewShutdown.ChosenDateTime) Then
                    MessageBox.Show("This date and time already exists in the list of shutdowns. Duplicates cannot be added.",
                                    "Duplicate Shutdown Time",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                Else
                    ' The DateTime is converted with CStr before it is sent, and the service's
                    ' Boolean reply decides which message is shown.
                    If SSClient.Add_Shutdown(CStr(NewShutdown.ChosenDateTime)) = True Then
                        MessageBox.Show("New Shutdown added successfully", "Success!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Call ShowNotifyMessage("Shutdown Added", 5000)
                    Else
                        MessageBox.Show("There was an error adding the new shutdown", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
                ' Runs whenever the dialog returned OK, including when the time was rejected, so
                ' the display always reflects the service.
                Call UpdateDisplayedShutdowns()
            End If
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
            ' explicitly.
            NewShutdown.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Reaching this handler means the retry loop has ended with a successful connection. Disposing
    ''' the worker and clearing the field lets a later failed test start a new one. The settings,
    ''' list and a five-second balloon are then refreshed.
    ''' </summary>
    Private Sub bg_ConnectServerComplete(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        BackgroundConnector.Dispose()
        BackgroundConnector = Nothing
        Call Get_Settings()
        Call UpdateDisplayedShutdowns()
        Call ShowNotifyMessage(, 5000)
    End Sub

    Private Sub bg_ConnectServer(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' Keeps calling Connect until it returns the exact string "Success", waiting 10 seconds
        ' between attempts, so this worker does not finish until the service is reachable.
        While SSClient.Connect(1, 200) <> "Success"
            'Try again after 10 seconds
            Threading.Thread.Sleep(10000)
        End While
        'Once we exit the loop, we have connected the client to the server, so we should exit
    End Sub
#End Region

#Region "Notification Messages"
    ''' <summary>
    ''' Used for both status and confirmation balloons. The title varies, but the body always states
    ''' the next shutdown time or that none is configured.
    ''' </summary>
    Private Sub ShowNotifyMessage(Optional NotifyTitle As String = "Desktop Shutdown Service", Optional NotifyDuration As Integer = 5000)
        NotifyIcon1.BalloonTipTitle = NotifyTitle

        If SSClient.IsThereAnotherConfiguredShutdown = True Then
            NotifyIcon1.BalloonTipText = "This computer is configured to automatically shut down at: " & SSClient.Get_NextShutdownTime.ToString("dd/MM/yyyy HH:mm")
        Else
            NotifyIcon1.BalloonTipText = "This computer is not configured to automatically shut down. Please turn off your machine when you have finished using it."
        End If

        NotifyIcon1.ShowBalloonTip(NotifyDuration)
    End Sub

    ''' <summary>
    ''' Opens the hidden window and brings it to the front, just as double-clicking the tray icon
    ''' does.
    ''' </summary>
    Private Sub btn_ShowShutdowns_Click(sender As Object, e As EventArgs) Handles btn_ShowShutdowns.Click
        Me.Show()
        Me.BringToFront()
    End Sub
#End Region

End Class

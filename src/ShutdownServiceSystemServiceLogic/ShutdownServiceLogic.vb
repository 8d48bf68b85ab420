Imports ShutdownService_CommonDefinitions
Imports System.IO.Pipes
Imports System.Security.Principal
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Diagnostics
Imports System.Xml.Linq
Imports System.Xml

Public Class ShutdownServiceLogic

    Private ShutdownClass As New ShutdownService.Shutdowns

    Private ServerThreads As List(Of Threading.Thread)
    Private Timer As Threading.Timer

    Public Sub New()
        'Write an Event Log entry about our version
        Dim EventLogObject As New System.Diagnostics.EventLog(ShutdownService_CommonDefinitions.ShutdownSharedSettings.EventLogName, ".", ShutdownService_CommonDefinitions.ShutdownSharedSettings.EventLogSource)
        EventLogObject.WriteEntry("Shutdown Service Starting - Version: " & My.Application.Info.Version.ToString())
        EventLogObject.Dispose()
        Timer = New Threading.Timer(AddressOf OnTimedEvent, Nothing, 60000, 60000)


        'Add our background server threads to the list and kick them off.
        ServerThreads = New List(Of Thread)
        StartServerThread()

        Dim ServerThreadMonitorThread As New Thread(AddressOf ServerThreadMonitor)
        ServerThreadMonitorThread.IsBackground = True
        ServerThreadMonitorThread.Start()

    End Sub

    Public Sub StopService()
        ShutdownClass.ClearWakeTimers()
    End Sub

    'Perform the shutdown request, write an event log entry stating what we're doing.
    Private Sub ShutdownMachine()
        Dim EventLogObject As New System.Diagnostics.EventLog(ShutdownService_CommonDefinitions.ShutdownSharedSettings.EventLogName, ".", ShutdownService_CommonDefinitions.ShutdownSharedSettings.EventLogSource)
        EventLogObject.WriteEntry("Shutdown Time reached. Calling a shutdown of the local machine.")

        Process.Start("C:\Windows\System32\shutdown.exe", "-s -t 00")
    End Sub

    'Start a server thread, make sure that the thread isn't killed when the main service thread is terminated, 
    'add it to our list of background threads, and start it.
    Private Sub StartServerThread()
        Dim NewServerThread As New Thread(AddressOf ServerThread)
        NewServerThread.IsBackground = True

        SyncLock ServerThreads
            ServerThreads.Add(NewServerThread)
        End SyncLock
        NewServerThread.Start()
    End Sub

    'Remove the server threads that have finished from our list.
    Private Sub ServerThreadMonitor()
        While True
            SyncLock ServerThreads
                ServerThreads.RemoveAll(Function(x As Thread) ((Not x Is Nothing) And (x.Join(0))))
            End SyncLock
            Thread.Sleep(250)
        End While
    End Sub

    'This is our actual server thread. Not much work is being done here.
    Private Sub ServerThread(data As Object)

        'Create our named pipe and grant access to the correct security permissions
        Dim PipeSecurity As New PipeSecurity
        PipeSecurity.AddAccessRule(New PipeAccessRule("NT AUTHORITY\LOCAL SERVICE", PipeAccessRights.FullControl, AccessControlType.Allow))
        PipeSecurity.AddAccessRule(New PipeAccessRule("SYSTEM", PipeAccessRights.FullControl, AccessControlType.Allow))
        PipeSecurity.AddAccessRule(New PipeAccessRule("Users", PipeAccessRights.ReadWrite, AccessControlType.Allow))
        Dim NamedPipeServerObject = New NamedPipeServerStream("DesktopShutdownService", PipeDirection.InOut, 254, System.IO.Pipes.PipeTransmissionMode.Byte, PipeOptions.None, 0, 0, PipeSecurity)

        'In this ugly code ball we do the following:
        '1. Wait for the client to connect to the named pipe.
        '2. Start another server thread to handle more clients, then exit this loop if we're not connected to the client.
        '3. Read a message from the named pipe.
        '4. Send the message to a message class to better handle it.
        '5. Write the return value to the named pipe.

        NamedPipeServerObject.WaitForConnection()

        StartServerThread()

        Do While (NamedPipeServerObject.IsConnected)
            Dim StreamObject As New StreamObject(NamedPipeServerObject)
            Dim Message As StreamObject.NamedPipeMessage = StreamObject.ReadMessageFromStream()

            If Not Message Is Nothing Then
                Select Case Message.Message
                    'Return a list of ALl Shutdowns
                    Case "Get_AllShutdowns"
                        Dim MessageToWrite As New StreamObject.NamedPipeMessage
                        MessageToWrite.MessageType = StreamObject.MessageType.ReturnMessage
                        MessageToWrite.Message = StreamObject.SerializeObject(ShutdownClass.FutureShutdowns, GetType(List(Of ConfiguredShutdowns)))
                        StreamObject.WriteMessageToStream(MessageToWrite)
                    Case "Get_NextShutdownTime"
                        Dim MessageToWrite As New StreamObject.NamedPipeMessage
                        MessageToWrite.MessageType = StreamObject.MessageType.ReturnMessage

                        'God forgive me for committing this code.
                        If ShutdownClass.NextEnabledShutdownObject() Is Nothing Then
                            MessageToWrite.Message = ""
                        Else
                            MessageToWrite.Message = DateTime.SpecifyKind(ShutdownClass.NextEnabledShutdownObject.NextRunDateTime, DateTimeKind.Utc).ToString("U", System.Globalization.CultureInfo.InvariantCulture)
                        End If

                        StreamObject.WriteMessageToStream(MessageToWrite)
                    Case "Cancel_NextShutdown"
                        Dim MessageToWrite As New StreamObject.NamedPipeMessage
                        MessageToWrite.MessageType = StreamObject.MessageType.ReturnMessage
                        If ShutdownClass.AllowCancelShutdown Then
                            ShutdownClass.CancelNextShutdown()
                            MessageToWrite.Message = "SUCCESS"
                        Else
                            MessageToWrite.Message = "Request Denied"
                        End If
                        StreamObject.WriteMessageToStream(MessageToWrite)

                    Case "Add_Shutdown"
                        Dim MessageToWrite As New StreamObject.NamedPipeMessage
                        MessageToWrite.MessageType = StreamObject.MessageType.ReturnMessage
                        If ShutdownClass.AllowAddCustomShutdown Then
                            Try
                                ShutdownClass.AddShutdown(Convert.ToDateTime(Message.Arguments.Item(0).ArgumentValue), ShutdownTimeSource.UserEntered, True)
                                MessageToWrite.Message = "SUCCESS"
                            Catch
                                MessageToWrite.Message = "Request Failed"
                            End Try
                        Else
                            MessageToWrite.Message = "Request Denied"
                        End If
                        StreamObject.WriteMessageToStream(MessageToWrite)

                    Case "Get_Settings"
                        Dim MessageToWrite As New StreamObject.NamedPipeMessage
                        MessageToWrite.MessageType = StreamObject.MessageType.ReturnMessage
                        MessageToWrite.Message = "Settings"

                        Dim AllowCancelSetting As New StreamObject.MessageArgument
                        AllowCancelSetting.ArgumentName = "AllowCancelShutdown"
                        AllowCancelSetting.ArgumentValue = CStr(ShutdownClass.AllowCancelShutdown)
                        MessageToWrite.Arguments.Add(AllowCancelSetting)

                        Dim AllowAddSetting As New StreamObject.MessageArgument
                        AllowAddSetting.ArgumentName = "AllowAddCustomShutdown"
                        AllowAddSetting.ArgumentValue = CStr(ShutdownClass.AllowAddCustomShutdown)
                        MessageToWrite.Arguments.Add(AllowAddSetting)

                        Dim AllowNotifyOnStartSetting As New StreamObject.MessageArgument
                        AllowNotifyOnStartSetting.ArgumentName = "NotifyOnAppStart"
                        AllowNotifyOnStartSetting.ArgumentValue = CStr(ShutdownClass.NotifyOnAppStart)
                        MessageToWrite.Arguments.Add(AllowNotifyOnStartSetting)

                        StreamObject.WriteMessageToStream(MessageToWrite)

                End Select
            End If
        Loop

        'Finally, close the pipe when the while loop terminates.
        NamedPipeServerObject.Close()
    End Sub

    'The timer that checks for upcoming shutdowns, when they're going to happen, and if we've been woken up since the last time we last checked
    'that indicates that we may have woken up late and have missed our shutdown.
    Private Sub OnTimedEvent(ByVal state As Object)

        If ShutdownClass.IsThereAnotherActiveShutdown Then
            Dim CurrentDateTimeWOSeconds As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, 0)
            If HasBeenWokenLast5MinsNotByShutdownService() And _
                (ShutdownClass.NextEnabledShutdownObject.NextRunDateTime < CurrentDateTimeWOSeconds.AddMinutes(5)) Then

                'Add a new shutdown 5 minutes after the next one, then cancel the next one.
                ShutdownClass.AddShutdown(ShutdownClass.NextEnabledShutdownObject.NextRunDateTime.AddMinutes(5), ShutdownTimeSource.UserEntered, False)
                ShutdownClass.CancelNextShutdown()
                Timer.Change(60000, 60000)

            End If

            If CurrentDateTimeWOSeconds = ShutdownClass.NextEnabledShutdownObject.NextRunDateTime Then
                ShutdownMachine()
                Timer.Change(60000, 60000)
                Return
            Else
                If DateTime.Now > ShutdownClass.NextEnabledShutdownObject.NextRunDateTime.AddMinutes(-2) Then

                    Timer.Change(1000, 1000)
                Else
                    Timer.Change(60000, 60000)
                End If

            End If

        End If

        'Force a refresh of the XML file every hour
        If DateTime.Now.TimeOfDay.Minutes = 0 Then
            ShutdownClass.ReadShutdownXMLFile(True)
        End If

        'Remove past shutdowns every 5 minutes
        If (DateTime.Now.TimeOfDay.Minutes Mod 5 = 0) Or DateTime.Now.TimeOfDay.Minutes = 0 Then
            ShutdownClass.CleanupOldShutdowns()
        End If

    End Sub

    'Returns true if the last power wake event happened in the last 5 minutes and was caused by opening the lid.
    Public Function HasBeenWokenLast5MinsNotByShutdownService() As Boolean
        Dim sQuery As String = "*[System[Provider[@Name = 'Microsoft-Windows-Power-Troubleshooter']]]"

        Dim EventLogQueryObject As New Eventing.Reader.EventLogQuery("System", Eventing.Reader.PathType.LogName, sQuery)
        EventLogQueryObject.ReverseDirection = True
        Dim EventLogReaderObject As New Eventing.Reader.EventLogReader(EventLogQueryObject)
        
        Dim XmlDocumentObject As New XmlDocument()
        Try
            'Some of our tests show that the event doesn't spawn quickly enough to be read or immediately on a wake event since it wouldn't be in the XmlDocumentObject.LoadXml
            XmlDocumentObject.LoadXml(EventLogReaderObject.ReadEvent.ToXml)
        Catch
            Return False
        Finally
            EventLogReaderObject.Dispose()
        End Try

        'Check the WakeSourceText attribute. Since if the user wakes the system then the wake time would likely be after our desired wake time
        Dim WakeTime As String = (From e As XmlElement In (XmlDocumentObject.DocumentElement.Item("EventData").ChildNodes) Where e.Attributes("Name").Value = "WakeTime" Select e).First.InnerText
        Dim WakeSourceText As String = (From e As XmlElement In (XmlDocumentObject.DocumentElement.Item("EventData").ChildNodes) Where e.Attributes("Name").Value = "WakeSourceText" Select e).First.InnerText

        Dim TestTime As Date
        Date.TryParse(WakeTime, TestTime)

        If TestTime > Date.Now.AddMinutes(-5) And WakeSourceText.ToLower.Contains("acpi lid") Then
            Return True
        Else
            Return False
        End If

    End Function



End Class

Namespace ShutdownService

    ''' <summary>
    ''' The schedule: the settings and shutdowns of ShutdownSchedule.xml beside the service, and a
    ''' wake timer for each enabled shutdown still to come, so a sleeping machine wakes for it.
    ''' </summary>
    Public Class Shutdowns

        Private Declare Function CreateWaitableTimer Lib "kernel32" Alias "CreateWaitableTimerW" (ByVal lpTimerAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal lpTimerName As IntPtr) As IntPtr
        Private Declare Function SetWaitableTimer Lib "kernel32" (ByVal hTimer As IntPtr, ByRef pDueTime As Long, ByVal lPeriod As Integer, ByVal pfnCompletionRoutine As IntPtr, ByVal lpArgToCompletionRoutine As IntPtr, ByVal fResume As Boolean) As Boolean
        Private Declare Function CancelWaitableTimer Lib "kernel32" (ByVal hTimer As IntPtr) As Boolean
        Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean

        Private ReadOnly XMLFilePath As String = Path.Combine(Path.GetDirectoryName(GetType(Shutdowns).Assembly.Location), "ShutdownSchedule.xml")
        Private ReadOnly ScheduleLock As New Object
        Private AllShutdowns As List(Of ConfiguredShutdowns)
        Private ReadOnly WakeTimers As New List(Of IntPtr)

        Public Property AllowCancelShutdown As Boolean
        Public Property AllowAddCustomShutdown As Boolean
        Public Property NotifyOnAppStart As Boolean

        Public Sub New()
            ReadShutdownXMLFile(False)
        End Sub

        ''' <summary>
        ''' Reads the file if it has not been read yet, or again when forced. Shutdowns whose minute
        ''' has passed are left out, and so are those in memory that were never saved.
        ''' </summary>
        Public Sub ReadShutdownXMLFile(ByVal ForceRead As Boolean)
            SyncLock ScheduleLock
                If AllShutdowns IsNot Nothing And Not ForceRead Then Exit Sub
                Dim Schedule As XDocument = XDocument.Load(XMLFilePath)
                Dim Settings As XElement = Schedule.Root.Element("Settings")
                AllowCancelShutdown = CBool(Settings.Element("AllowCancelShutdown"))
                AllowAddCustomShutdown = CBool(Settings.Element("AllowAddCustomShutdown"))
                NotifyOnAppStart = CBool(Settings.Element("NotifyOnAppStart"))
                AllShutdowns = (From s In Schedule.Root.Element("Shutdowns").Elements("Shutdown")
                                Where CDate(s) >= CurrentMinute()
                                Select New ConfiguredShutdowns With {
                                    .NextRunDateTime = CDate(s),
                                    .Enabled = CBool(s.Attribute("Enabled")),
                                    .Source = If(CStr(s.Attribute("Source")) = ShutdownTimeSource.UserEntered.ToString, ShutdownTimeSource.UserEntered, ShutdownTimeSource.ScheduleFile)}).ToList
                SetWakeTimers()
            End SyncLock
        End Sub

        Public Sub AddShutdown(ByVal ShutdownTime As DateTime, ByVal Source As ShutdownTimeSource, ByVal SaveToFile As Boolean)
            SyncLock ScheduleLock
                AllShutdowns.Add(New ConfiguredShutdowns With {.NextRunDateTime = ShutdownTime, .Enabled = True, .Source = Source})
                If SaveToFile Then
                    UpdateXMLFile(Sub(List) List.Add(New XElement("Shutdown", New XAttribute("Enabled", True), New XAttribute("Source", Source.ToString), ShutdownTime)))
                End If
                SetWakeTimers()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Disables the next enabled shutdown, in the file as well when it is saved there.
        ''' </summary>
        Public Sub CancelNextShutdown()
            SyncLock ScheduleLock
                Dim NextShutdown As ConfiguredShutdowns = NextEnabledShutdownObject()
                If NextShutdown Is Nothing Then Exit Sub
                NextShutdown.Enabled = False
                UpdateXMLFile(Sub(List)
                                  Dim Saved As XElement = List.Elements("Shutdown").FirstOrDefault(Function(s) CBool(s.Attribute("Enabled")) And CDate(s) = NextShutdown.NextRunDateTime)
                                  If Saved IsNot Nothing Then Saved.SetAttributeValue("Enabled", False)
                              End Sub)
                SetWakeTimers()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes the shutdowns whose minute has passed, from memory and from the file, both against the same minute.
        ''' </summary>
        Public Sub CleanupOldShutdowns()
            SyncLock ScheduleLock
                Dim Cutoff As DateTime = CurrentMinute()
                AllShutdowns.RemoveAll(Function(s) s.NextRunDateTime < Cutoff)
                UpdateXMLFile(Sub(List) List.Elements("Shutdown").Where(Function(s) CDate(s) < Cutoff).Remove())
            End SyncLock
        End Sub

        ''' <summary>
        ''' The enabled shutdowns still to come, earliest first. A shutdown stays in the list through
        ''' its own minute.
        ''' </summary>
        Public Function FutureShutdowns() As List(Of ConfiguredShutdowns)
            SyncLock ScheduleLock
                Return AllShutdowns.Where(Function(s) s.Enabled And s.NextRunDateTime >= CurrentMinute()).OrderBy(Function(s) s.NextRunDateTime).ToList
            End SyncLock
        End Function

        Public Function NextEnabledShutdownObject() As ConfiguredShutdowns
            Return FutureShutdowns.FirstOrDefault
        End Function

        Public Function IsThereAnotherActiveShutdown() As Boolean
            Return NextEnabledShutdownObject() IsNot Nothing
        End Function

        ''' <summary>
        ''' Cancels and releases every wake timer.
        ''' </summary>
        Public Sub ClearWakeTimers()
            SyncLock ScheduleLock
                For Each WakeTimer As IntPtr In WakeTimers
                    CancelWaitableTimer(WakeTimer)
                    CloseHandle(WakeTimer)
                Next
                WakeTimers.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Arms one wake timer, at its absolute local time, for each enabled shutdown still to come.
        ''' </summary>
        Private Sub SetWakeTimers()
            ClearWakeTimers()
            For Each Shutdown As ConfiguredShutdowns In FutureShutdowns()
                Dim WakeTimer As IntPtr = CreateWaitableTimer(IntPtr.Zero, True, IntPtr.Zero)
                Dim DueTime As Long = DateTime.SpecifyKind(Shutdown.NextRunDateTime, DateTimeKind.Local).ToFileTime()
                SetWaitableTimer(WakeTimer, DueTime, 0, IntPtr.Zero, IntPtr.Zero, True)
                WakeTimers.Add(WakeTimer)
            Next
        End Sub

        Private Sub UpdateXMLFile(ByVal Change As Action(Of XElement))
            Dim Schedule As XDocument = XDocument.Load(XMLFilePath)
            Change(Schedule.Root.Element("Shutdowns"))
            Schedule.Save(XMLFilePath)
        End Sub

        Private Shared Function CurrentMinute() As DateTime
            Dim Now As DateTime = DateTime.Now
            Return Now.AddTicks(-(Now.Ticks Mod TimeSpan.TicksPerMinute))
        End Function

    End Class

End Namespace

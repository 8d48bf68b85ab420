<Collection("Served pipe")>
Public Class ServiceLogicTests

    Private ReadOnly Pipe As ServedPipe

    Public Sub New(ByVal Pipe As ServedPipe)
        Me.Pipe = Pipe
    End Sub

    <Fact>
    Public Sub ClientAddsListsCancelsAndReadsSettings()
        Pipe.Reset(True, True)
        Dim Client As New ShutdownServiceClientFunctions
        Assert.True(Client.ConnectionState)
        Client.Get_Settings()
        Assert.True(Client.AllowAddCustomShutdown And Client.AllowCancelShutdown And Client.NotifyOnAppStart)

        Assert.True(Client.Add_Shutdown(CStr(At(120))))
        ' Although it was added after the later time, it is listed first below, because the list
        ' comes back in time order.
        Assert.True(Client.Add_Shutdown(CStr(At(60))))
        Assert.False(Client.Add_Shutdown("not a date"))
        Assert.Equal({At(60), At(120)}, Client.Get_AllShutdowns.Select(Function(s) s.NextRunDateTime))
        Assert.Equal(At(60), Client.Get_NextShutdownTime)

        ' Cancelling drops the earliest shutdown, 60, so 120 becomes the next one.
        Assert.True(Client.Cancel_NextShutdown)
        Assert.Equal(At(120), Client.Get_NextShutdownTime)
        Assert.True(Client.IsThereAnotherConfiguredShutdown)
        Client.Close_Connection()
    End Sub

    <Fact>
    Public Sub TheFileCanTurnAddingAndCancellingOff()
        ' The file alone turns both permissions off, and the one shutdown it holds must survive
        ' the refused add and cancel.
        Pipe.Reset(False, False, At(60))
        Dim Client As New ShutdownServiceClientFunctions
        Client.Get_Settings()
        Assert.False(Client.AllowAddCustomShutdown Or Client.AllowCancelShutdown)

        Assert.False(Client.Add_Shutdown(CStr(At(90))))
        Assert.False(Client.Cancel_NextShutdown)
        Assert.Equal({At(60)}, Client.Get_AllShutdowns.Select(Function(s) s.NextRunDateTime))
        Client.Close_Connection()
    End Sub

    <Fact>
    Public Sub OnlyARecentLidWakeCounts()
        Dim Events As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(Path.Combine(Events, "System"))
        Environment.SetEnvironmentVariable("EVENTLOG_XML_DIR", Events)
        Assert.False(Pipe.Logic.HasBeenWokenLast5MinsNotByShutdownService())

        ' A wake ten minutes ago is outside the five minutes; rewriting 1.xml as one minute ago
        ' brings it inside.
        WriteWakeEvent(Events, "1.xml", DateTime.Now.AddMinutes(-10), "Device -ACPI Lid")
        Assert.False(Pipe.Logic.HasBeenWokenLast5MinsNotByShutdownService())
        WriteWakeEvent(Events, "1.xml", DateTime.Now.AddMinutes(-1), "Device -ACPI Lid")
        Assert.True(Pipe.Logic.HasBeenWokenLast5MinsNotByShutdownService())

        Threading.Thread.Sleep(1100)
        WriteWakeEvent(Events, "2.xml", DateTime.Now, "Timer - ShutdownService")
        ' The newer wake by the service's own timer makes the answer False, even though the lid
        ' wake is still only a minute old.
        Assert.False(Pipe.Logic.HasBeenWokenLast5MinsNotByShutdownService())
        Directory.Delete(Events, True)
    End Sub

    Private Sub WriteWakeEvent(ByVal Folder As String, ByVal Name As String, ByVal WakeTime As DateTime, ByVal WakeSource As String)
        Dim Ns As XNamespace = "http://schemas.microsoft.com/win/2004/08/events/event"
        Dim WakeEvent As New XElement(Ns + "Event",
            New XElement(Ns + "System", New XElement(Ns + "Provider", New XAttribute("Name", "Microsoft-Windows-Power-Troubleshooter"))),
            New XElement(Ns + "EventData",
                New XElement(Ns + "Data", New XAttribute("Name", "WakeTime"), WakeTime.ToUniversalTime.ToString("o")),
                New XElement(Ns + "Data", New XAttribute("Name", "WakeSourceText"), WakeSource)))
        WakeEvent.Save(Path.Combine(Folder, "System", Name))
    End Sub

    <Fact>
    Public Sub WakeTimersFollowTheScheduleUntilStopService()
        Dim Log As String = Path.GetTempFileName
        Environment.SetEnvironmentVariable("KERNEL32_STUB_LOG", Log)
        Pipe.Reset(True, True, At(90))
        Dim Client As New ShutdownServiceClientFunctions
        Assert.Equal({At(90)}, Client.Get_AllShutdowns.Select(Function(s) s.NextRunDateTime))
        Client.Add_Shutdown(CStr(At(30)))
        Client.Close_Connection()
        Pipe.Logic.StopService()

        Dim Lines As String() = File.ReadAllLines(Log)
        Assert.Contains(Lines, Function(l) l.Contains(" armed (resume) timer ") And l.EndsWith(" for " & At(30).ToString("yyyy-MM-dd HH:mm:ss")))
        Assert.Contains(Lines, Function(l) l.Contains(" armed (resume) timer ") And l.EndsWith(" for " & At(90).ToString("yyyy-MM-dd HH:mm:ss")))
        Dim TimerOf = Function(l As String) Text.RegularExpressions.Regex.Match(l, "timer (\d+)").Groups(1).Value
        ' Every armed timer number must also appear as cancelled. For example, timers 3 and 4
        ' armed with only 3 cancelled leaves {4}, and the check fails.
        Assert.Empty(Lines.Where(Function(l) l.Contains(" armed ")).Select(TimerOf).Except(Lines.Where(Function(l) l.Contains(" cancelled ")).Select(TimerOf)))
        File.Delete(Log)
    End Sub

End Class

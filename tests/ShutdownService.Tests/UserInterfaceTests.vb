''' <summary>
''' Opens the tray program's forms against the served pipe and checks what they show and what they
''' choose.
''' </summary>
<Collection("Served pipe")>
Public Class UserInterfaceTests

    Private ReadOnly Pipe As ServedPipe

    Public Sub New(ByVal Pipe As ServedPipe)
        Me.Pipe = Pipe
    End Sub

    <Fact>
    Public Sub StartFillsTheListAndTheNextShutdownText()
        Pipe.Reset(True, True, At(120), At(60))
        Dim ServiceKey As String = "SYSTEM\CurrentControlSet\Services\ShutdownService"
        Dim Registered As Boolean = Registry.LocalMachine.OpenSubKey(ServiceKey) IsNot Nothing
        If Not Registered Then
            Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(ServiceKey)
                Key.SetValue("ServiceName", "ShutdownService")
            End Using
        End If
        Dim Form As New ShutdownControl.UserInterface
        Try
            Form.Show()
            ' Rows come back in time order, 60 before 120, even though the file lists 120 first.
            Assert.Equal({At(60), At(120)}, Form.lst_Shutdowns.Rows.Cast(Of Windows.Forms.DataGridViewRow).Select(Function(r) CDate(r.Cells(0).Value)))
            Assert.Equal("Next configured shutdown will be at: " & At(60).ToString("dd/MM/yyyy HH:mm"), Form.txt_NextShutdownForm.Text)
            Assert.True(Form.btn_AddCustomShutdownTime.Enabled)
        Finally
            Form.Dispose()
            If Not Registered Then Registry.LocalMachine.DeleteSubKeyTree(ServiceKey)
        End Try
    End Sub

    <Fact>
    Public Sub TheDialogDropsTheSeconds()
        Using Dialog As New ShutdownControl.AddShutdown
            Dialog.Show()
            Dialog.dt_Date.Value = New DateTime(2030, 5, 6)
            ' The 52 seconds are dropped, so the chosen time is 14:37:00.
            Dialog.dt_Time.Value = New DateTime(2030, 5, 6, 14, 37, 52)
            Dialog.btn_Ok.PerformClick()
            Assert.Equal(New DateTime(2030, 5, 6, 14, 37, 0), Dialog.ChosenDateTime)
        End Using
    End Sub

    <Fact>
    Public Sub LateInTheEveningTheDefaultTimeIsOnTheNextDay()
        ' A time zone whose clock now reads 23:xx, where the default time of 00:00 or 00:30 is tomorrow.
        Dim HoursAhead As Integer = (23 - DateTime.UtcNow.Hour + 36) Mod 24 - 12
        Dim ZoneBefore As String = Environment.GetEnvironmentVariable("TZ")
        ' At UTC hour 10, (23 - 10 + 36) Mod 24 - 12 = -11. Etc zone names invert the sign, so
        ' "Etc/GMT+11" is eleven hours behind UTC and the clock reads 23:xx.
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT" & If(HoursAhead > 0, "-", "+") & Math.Abs(HoursAhead))
        ' Clearing the cached local zone makes the new TZ take effect; it is cleared again after
        ' TZ is restored.
        TimeZoneInfo.ClearCachedData()
        Try
            Using Dialog As New ShutdownControl.AddShutdown
                Dialog.Show()
                Dialog.btn_Ok.PerformClick()
                ' A default of 00:00 or 00:30 on today's date would lie almost a day back and fall
                ' outside this range.
                Assert.InRange(Dialog.ChosenDateTime, DateTime.Now.AddMinutes(30), DateTime.Now.AddMinutes(60))
            End Using
        Finally
            Environment.SetEnvironmentVariable("TZ", ZoneBefore)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

End Class

''' <summary>
''' Dialog for picking a shutdown moment: the load handler proposes a default date and time, and OK
''' combines both pickers into ChosenDateTime, which the caller reads after the form closes.
''' </summary>
Public Class AddShutdown

    ''' <summary>
    ''' Stays at DateTime.MinValue on Cancel or when the window is closed without OK.
    ''' </summary>
    Public ChosenDateTime As DateTime

    Private Sub btn_Ok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Ok.Click
        ' Takes only the hour and minute from the time picker, so 14:30:45 becomes 14:30:00 on the
        ' chosen date.
        Me.ChosenDateTime = dt_Date.Value.Date.AddHours(dt_Time.Value.Hour).AddMinutes(dt_Time.Value.Minute)
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Cancel.Click
        ' Nothing assigns DateTime.MinValue here, not a null.
        Me.ChosenDateTime = Nothing
        Me.Close()
    End Sub

    Private Sub AddShutdown_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        dt_Time.Format = DateTimePickerFormat.Custom
        dt_Time.CustomFormat = "HH:mm"
        ' Defaults to the first :00 or :30 more than 30 minutes ahead: 10:12 gives 11:00, 10:45
        ' gives 11:30. The date follows the time, so 23:45 gives 00:30 the next day.
        If DateTime.Now.Minute < 30 Then
            dt_Time.Value = DateTime.Now.AddMinutes(30 - DateTime.Now.Minute + 30)
        Else
            dt_Time.Value = DateTime.Now.AddMinutes(60 - DateTime.Now.Minute + 30)
        End If
        dt_Date.Value = dt_Time.Value.Date
    End Sub
End Class

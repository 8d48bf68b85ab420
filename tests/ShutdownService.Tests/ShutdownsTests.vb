''' <summary>
''' Exercises Shutdowns directly on the schedule file, with no pipe involved. Each test writes the
''' file first, and a new Shutdowns reads it, so a fresh instance shows what was saved.
''' </summary>
Public Class ShutdownsTests

    <Fact>
    Public Sub CancelDisablesTheEarliestAndTheFileKeepsIt()
        WriteSchedule(True, True, At(120))
        Dim Schedule As New Shutdowns
        Schedule.AddShutdown(At(60), ShutdownTimeSource.UserEntered, True)
        Assert.Equal(At(60), Schedule.NextEnabledShutdownObject.NextRunDateTime)

        Schedule.CancelNextShutdown()
        Assert.Equal({At(120)}, Schedule.FutureShutdowns.Select(Function(s) s.NextRunDateTime))
        ' The file keeps the cancelled 60 after the 120, marked disabled, yet a fresh reader sees
        ' only the 120.
        Assert.Equal({At(120).ToString("HH:mm"), At(60).ToString("HH:mm") & " disabled"}, SavedTimes)
        Assert.Equal({At(120)}, New Shutdowns().FutureShutdowns.Select(Function(s) s.NextRunDateTime))

        Schedule.CancelNextShutdown()
        ' Cancelling the last enabled shutdown leaves none active.
        Assert.False(Schedule.IsThereAnotherActiveShutdown)
    End Sub

    <Fact>
    Public Sub OnlySavedShutdownsAreReadBack()
        WriteSchedule(True, True)
        Dim Schedule As New Shutdowns
        Schedule.AddShutdown(At(30), ShutdownTimeSource.UserEntered, True)
        ' False keeps 40 in memory only, so neither a fresh instance nor a forced re-read finds
        ' it.
        Schedule.AddShutdown(At(40), ShutdownTimeSource.UserEntered, False)
        Assert.Equal({At(30), At(40)}, Schedule.FutureShutdowns.Select(Function(s) s.NextRunDateTime))

        Assert.Equal({At(30)}, New Shutdowns().FutureShutdowns.Select(Function(s) s.NextRunDateTime))
        Schedule.ReadShutdownXMLFile(True)
        Assert.Equal({At(30)}, Schedule.FutureShutdowns.Select(Function(s) s.NextRunDateTime))
    End Sub

    <Fact>
    Public Sub PastShutdownsAreLeftOutAndCleanedFromTheFile()
        WriteSchedule(True, True, At(-10), At(20))
        Dim Schedule As New Shutdowns
        Assert.Equal(At(20), Schedule.NextEnabledShutdownObject.NextRunDateTime)

        ' Cleanup rewrites the file without the past At(-10).
        Schedule.CleanupOldShutdowns()
        Assert.Equal({At(20).ToString("HH:mm")}, SavedTimes)
    End Sub

End Class

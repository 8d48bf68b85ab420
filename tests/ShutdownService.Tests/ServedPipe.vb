<CollectionDefinition("Served pipe")>
Public Class ServedPipeCollection
    Implements ICollectionFixture(Of ServedPipe)
End Class

''' <summary>
''' One ShutdownServiceLogic serves the pipe for the rest of the test run, as the service does.
''' </summary>
Public Class ServedPipe

    Public ReadOnly Logic As ShutdownServiceLogic

    Public Sub New()
        WriteSchedule(True, True)
        Logic = New ShutdownServiceLogic
    End Sub

    ''' <summary>
    ''' Writes the schedule file and has the logic read it again, as its hourly re-read does.
    ''' </summary>
    Public Sub Reset(ByVal AllowCancel As Boolean, ByVal AllowAdd As Boolean, ByVal ParamArray Times As DateTime())
        WriteSchedule(AllowCancel, AllowAdd, Times)
        Dim Schedule As Shutdowns = GetType(ShutdownServiceLogic).GetField("ShutdownClass", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Logic)
        Schedule.ReadShutdownXMLFile(True)
    End Sub

End Class

<Collection("A pipe nobody serves")>
Public Class UnservedPipeTests

    <Fact>
    Public Sub ConnectReturnsTheErrorAndStaysDisconnected()
        Dim Client As New ShutdownServiceClientFunctions
        Assert.StartsWith("Error connecting to server ", Client.Connect(1, 100))
        Assert.False(Client.ConnectionState)
        Assert.Null(Client.Get_AllShutdowns)
        Assert.False(Client.Add_Shutdown(CStr(At(60))))
    End Sub

End Class

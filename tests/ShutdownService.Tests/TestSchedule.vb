<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCollectionOrderer("ShutdownServiceTests.CollectionsByName", "ShutdownService.Tests")>

''' <summary>
''' Collections run in the order of their names: the pipe unserved, then the installed service serving
''' it, then the test's own logic serving it for the rest of the run.
''' </summary>
Public Class CollectionsByName
    Implements ITestCollectionOrderer

    Public Function OrderTestCollections(ByVal Collections As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return Collections.OrderBy(Function(c) c.DisplayName, StringComparer.Ordinal)
    End Function
End Class

''' <summary>
''' The schedule file beside the service logic in the test's output folder.
''' </summary>
Friend Module TestSchedule

    Friend ReadOnly ScheduleFile As String = Path.Combine(Path.GetDirectoryName(GetType(Shutdowns).Assembly.Location), "ShutdownSchedule.xml")

    Friend Sub WriteSchedule(ByVal AllowCancel As Boolean, ByVal AllowAdd As Boolean, ByVal ParamArray Times As DateTime())
        Dim Schedule As New XElement("ShutdownService",
            New XElement("Settings", New XElement("AllowCancelShutdown", AllowCancel), New XElement("AllowAddCustomShutdown", AllowAdd), New XElement("NotifyOnAppStart", True)),
            New XElement("Shutdowns", Times.Select(Function(t) New XElement("Shutdown", New XAttribute("Enabled", True), t))))
        Schedule.Save(ScheduleFile)
    End Sub

    Friend Function SavedTimes() As IEnumerable(Of String)
        Return XDocument.Load(ScheduleFile).Root.Element("Shutdowns").Elements.Select(Function(s) CDate(s).ToString("HH:mm") & If(CBool(s.Attribute("Enabled")), "", " disabled"))
    End Function

    ''' <summary>
    ''' The current minute moved on by the given minutes.
    ''' </summary>
    Friend Function At(ByVal Minutes As Integer) As DateTime
        Dim Now As DateTime = DateTime.Now
        Return New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0).AddMinutes(Minutes)
    End Function

End Module

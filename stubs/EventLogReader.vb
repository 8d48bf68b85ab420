' Stand-in for the Windows event log query (System.Diagnostics.Eventing.Reader), which Mono lacks;
' compiled into the service logic off Windows only. A log is a folder of event XML files, one event a
' file: the folder named by the log under EVENTLOG_XML_DIR (default /tmp/eventlog-xml), for example
' /tmp/eventlog-xml/System/*.xml. Only the events that the query's Provider[@Name = '...'] filter
' matches are read, oldest first by file time, or newest first when ReverseDirection is set.
Namespace Eventing.Reader

    Public Enum PathType
        LogName
    End Enum

    Public Class EventLogQuery
        Public Property ReverseDirection As Boolean
        Friend ReadOnly LogName As String
        Friend ReadOnly Query As String

        Public Sub New(ByVal Path As String, ByVal Type As PathType, ByVal Query As String)
            LogName = Path
            Me.Query = Query
        End Sub
    End Class

    Public Class EventRecord
        Private ReadOnly Xml As String

        Friend Sub New(ByVal Xml As String)
            Me.Xml = Xml
        End Sub

        Public Function ToXml() As String
            Return Xml
        End Function
    End Class

    Public Class EventLogReader
        Implements IDisposable

        Private ReadOnly Events As New Queue(Of EventRecord)

        Public Sub New(ByVal EventQuery As EventLogQuery)
            Dim Folder As String = IO.Path.Combine(If(Environment.GetEnvironmentVariable("EVENTLOG_XML_DIR"), "/tmp/eventlog-xml"), EventQuery.LogName)
            If Not IO.Directory.Exists(Folder) Then Exit Sub
            Dim Provider As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(EventQuery.Query, "Provider\[@Name\s*=\s*'([^']*)'\]")
            Dim Files = IO.Directory.GetFiles(Folder, "*.xml").OrderBy(Function(f) IO.File.GetLastWriteTimeUtc(f)).ToList
            If EventQuery.ReverseDirection Then Files.Reverse()
            For Each EventFile As String In Files
                Dim Xml As String = IO.File.ReadAllText(EventFile)
                Dim Names = XDocument.Parse(Xml).Descendants.Where(Function(e) e.Name.LocalName = "Provider").Select(Function(e) CStr(e.Attribute("Name")))
                If Not Provider.Success OrElse Names.Contains(Provider.Groups(1).Value) Then Events.Enqueue(New EventRecord(Xml))
            Next
        End Sub

        ''' <summary>
        ''' The next event, or Nothing after the last.
        ''' </summary>
        Public Function ReadEvent() As EventRecord
            Return If(Events.Count = 0, Nothing, Events.Dequeue)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Events.Clear()
        End Sub
    End Class

End Namespace

Imports System.IO.Pipes
Imports System.Globalization
Imports System.Threading
Imports System.Security.Principal
Imports ShutdownService_CommonDefinitions

Public Class ShutdownServiceClientFunctions

    Private pipeClient As NamedPipeClientStream
    Private PipeStream As StreamObject
    Private m_ConnectionState As Boolean
    Private m_AllowCancelShutdown As Boolean
    Private m_AllowAddCustomShutdown As Boolean
    Private m_NotifyOnAppStart As Boolean
    Public ReadOnly Property ConnectionState As Boolean
        Get
            Return m_ConnectionState
        End Get
    End Property
    Public ReadOnly Property AllowCancelShutdown As Boolean
        Get
            Return m_AllowCancelShutdown
        End Get
    End Property
    Public ReadOnly Property AllowAddCustomShutdown As Boolean
        Get
            Return m_AllowAddCustomShutdown
        End Get
    End Property
    Public ReadOnly Property NotifyOnAppStart As Boolean
        Get
            Return m_NotifyOnAppStart
        End Get
    End Property
    Public Sub New()
        'Start with connection state = false.
        m_ConnectionState = False
        ' The constructor makes one attempt and discards the returned text, so callers must check
        ' ConnectionState.
        Connect()
    End Sub
    Function Connect(Optional ByVal Retries As Integer = 1, _
                     Optional ByVal Timeout As Integer = 200) _
    As String
        ' Each call builds a new client on the local machine, so Connect can be called again after
        ' Close_Connection. Identification lets the server identify the caller but not impersonate
        ' it.
        pipeClient = New NamedPipeClientStream(".", "DesktopShutdownService", PipeDirection.InOut, _
                                               PipeOptions.None, TokenImpersonationLevel.Identification)
        Dim RetryCount As Integer = 0
        m_ConnectionState = False

        ' This starts as a plain Exception so the error text has a message even when no attempt
        ' was made.
        Dim LastError As New Exception
        ' Retries of zero skips the loop and returns the error text with the default Exception
        ' message. A negative value never equals RetryCount, so the loop runs until a connection
        ' succeeds.
        While Not (m_ConnectionState Or RetryCount = Retries)
            Try
                'Try To connect to pipe server
                pipeClient.Connect(Timeout)
                PipeStream = New StreamObject(pipeClient)
                'Send server message to complete handshaking
                Dim msg As New StreamObject.NamedPipeMessage
                msg.MessageType = StreamObject.MessageType.Handshake
                msg.Message = "Hello"
                PipeStream.WriteMessageToStream(msg)
                'Connect Successful
                m_ConnectionState = True
                Return "Success"
            Catch ex As Exception
                'Connection Error
                m_ConnectionState = False
                RetryCount += 1
                LastError = ex
                ' This 5 second pause also follows the last failed attempt. With the defaults, a
                ' failed Connect returns only after about 200 ms plus 5000 ms.
                Thread.Sleep(5000)
            End Try
        End While
        Return "Error connecting to server " & LastError.Message
    End Function
    Public ReadOnly Property IsThereAnotherConfiguredShutdown As Boolean
        Get
            ' Every read of this property costs a full request and reply round trip. It is False
            ' both when disconnected and when the list is empty.
            Dim ReturnValue As List(Of ConfiguredShutdowns) = Get_AllShutdowns()
            If ReturnValue Is Nothing OrElse ReturnValue.Count = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Function TestPipe() As Boolean
        'TestPipe simply tests that the existing pipe connection is still open for writing.
        Try
            Dim msg As New StreamObject.NamedPipeMessage
            ' Only the write is checked and no reply is read, so success means only that the pipe
            ' accepted the bytes.
            msg.MessageType = StreamObject.MessageType.Shutdown
            msg.Message = "Hello"
            PipeStream.WriteMessageToStream(msg)
            Return True
        Catch
            Return False
        End Try
    End Function
    Public Function Get_AllShutdowns() As List(Of ConfiguredShutdowns)
        'Get_AllShutdowns returns the current set of configured shutdowns as a
        'list of ConfiguredShutdowns objects.
        If m_ConnectionState = False Then Return Nothing
        'First send shutdown command to pipe server
        Dim msg As New StreamObject.NamedPipeMessage
        msg.MessageType = StreamObject.MessageType.Shutdown
        msg.Message = "Get_AllShutdowns"
        ' Each request is followed by exactly one read, so replies stay paired with requests only
        ' if calls on this pipe are not interleaved.
        PipeStream.WriteMessageToStream(msg)

        'Now try and read return message
        msg = PipeStream.ReadMessageFromStream()
        ' The result is Nothing when not connected or when no reply is read.
        If msg Is Nothing Then Return Nothing

        'Since we are returning an object that contains another object we have to deserialize
        'the string returned by the server.
        'This field contains the serialized list of ConfiguredShutdowns objects.
        Dim ConfiguredShutdownList As List(Of ConfiguredShutdowns) = PipeStream.DeserializeObject(msg.Message, GetType(List(Of ConfiguredShutdowns)))
        Return ConfiguredShutdownList

    End Function
    ''' <summary>
    ''' The result is Date.MinValue when not connected or when the reply cannot be parsed.
    ''' </summary>
    Public Function Get_NextShutdownTime() As Date
        'Get_NextShutdownTime returns the next scheduled shutdown date and time from the server.

        If m_ConnectionState = False Then Return Nothing
        'First send command to server
        Dim msg As New StreamObject.NamedPipeMessage
        msg.MessageType = StreamObject.MessageType.Shutdown
        msg.Message = "Get_NextShutdownTime"
        PipeStream.WriteMessageToStream(msg)

        'Now try and read server response
        msg = PipeStream.ReadMessageFromStream()
        Dim ReturnValue As Date
        ' The current culture parse only decides whether to parse. The value itself comes from an
        ' invariant culture parse, and if that fails ReturnValue keeps its default.
        If Date.TryParse(msg.Message, Nothing) Then
            Date.TryParse(msg.Message, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, ReturnValue)
        Else
            ReturnValue = Nothing
        End If

        Return ReturnValue
    End Function
    Public Function Cancel_NextShutdown() As Boolean
        'Cancel_NextShutdown cancels the next scheduled shutdown.
        If m_ConnectionState = False Then Return False
        'First send command to server
        Dim msg As New StreamObject.NamedPipeMessage
        msg.MessageType = StreamObject.MessageType.Shutdown
        msg.Message = "Cancel_NextShutdown"
        PipeStream.WriteMessageToStream(msg)

        'Now try and read server response
        msg = PipeStream.ReadMessageFromStream()
        ' Only the exact text "SUCCESS" counts; any other reply gives False.
        If msg.Message = "SUCCESS" Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub Get_Settings()
        'Gets the current service settings values, based on advanced security settings.
        If m_ConnectionState = False Then Exit Sub
        'First send command to server
        Dim msg As New StreamObject.NamedPipeMessage
        msg.MessageType = StreamObject.MessageType.Shutdown
        msg.Message = "Get_Settings"
        PipeStream.WriteMessageToStream(msg)

        'Now try and read server response
        msg = PipeStream.ReadMessageFromStream()
        ' First throws if the reply lacks this argument, and CBool throws if the value is not a
        ' Boolean string.
        m_AllowAddCustomShutdown = CBool((From arg In msg.Arguments Where arg.ArgumentName = "AllowAddCustomShutdown").First.ArgumentValue)
        m_AllowCancelShutdown = CBool((From arg In msg.Arguments Where arg.ArgumentName = "AllowCancelShutdown").First.ArgumentValue)
        m_NotifyOnAppStart = CBool((From arg In msg.Arguments Where arg.ArgumentName = "NotifyOnAppStart").First.ArgumentValue)
    End Sub
    Public Function Add_Shutdown(ByVal ShutdownDateTime As String) As Boolean
        'First send shutdown date to server to add to configured shutdowns list.
        If m_ConnectionState = False Then Return False
        Dim msg As New StreamObject.NamedPipeMessage
        msg.MessageType = StreamObject.MessageType.Shutdown
        msg.Message = "Add_Shutdown"
        Dim arg As New StreamObject.MessageArgument
        arg.ArgumentName = "ShutdownDateTime"
        ' The text is sent unchanged, and the server decides which date formats it accepts.
        arg.ArgumentValue = ShutdownDateTime
        msg.Arguments.Add(arg)
        PipeStream.WriteMessageToStream(msg)

        'Now try and read server response
        msg = PipeStream.ReadMessageFromStream()

        'And check return values
        If msg.Message = "SUCCESS" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub Close_Connection()
        If pipeClient.IsConnected Then
            pipeClient.Close()
        End If
        m_ConnectionState = False
    End Sub

End Class

''' <summary>
''' The messages that the service and its clients exchange over the named pipe. Each message
''' travels as its XML text in UTF-8, preceded by the text's length in bytes as a 4-byte integer,
''' so the reader knows where one message ends in the byte stream.
''' </summary>
Public Class StreamObject

    Private ioStream As Stream

    Public Enum MessageType
        Handshake
        Shutdown
        ReturnMessage
    End Enum

    Public Class MessageArgument
        Public Property ArgumentName As String
        Public Property ArgumentValue As String
    End Class

    Public Class NamedPipeMessage
        Public Property MessageType As MessageType
        Public Property Message As String
        Public Property Arguments As New List(Of MessageArgument)
    End Class

    Public Sub New(ByVal ioStream As Stream)
        Me.ioStream = ioStream
    End Sub

    Public Sub WriteMessageToStream(ByVal Message As NamedPipeMessage)
        Dim Payload As Byte() = Encoding.UTF8.GetBytes(SerializeObject(Message, GetType(NamedPipeMessage)))
        Dim Frame(Payload.Length + 3) As Byte
        BitConverter.GetBytes(Payload.Length).CopyTo(Frame, 0)
        Payload.CopyTo(Frame, 4)
        ioStream.Write(Frame, 0, Frame.Length)
        ioStream.Flush()
    End Sub

    ''' <summary>
    ''' Reads one whole message; Nothing when the other end has closed the stream.
    ''' </summary>
    Public Function ReadMessageFromStream() As NamedPipeMessage
        Dim Header As Byte() = ReadBytes(4)
        If Header Is Nothing Then Return Nothing
        Dim Payload As Byte() = ReadBytes(BitConverter.ToInt32(Header, 0))
        If Payload Is Nothing Then Return Nothing
        Return DeserializeObject(Encoding.UTF8.GetString(Payload), GetType(NamedPipeMessage))
    End Function

    Private Function ReadBytes(ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Offset As Integer = 0
        While Offset < Count
            Dim BytesRead As Integer = ioStream.Read(Buffer, Offset, Count - Offset)
            If BytesRead = 0 Then
                ' The other end has closed, so this end is closed too and reports itself disconnected.
                ioStream.Close()
                Return Nothing
            End If
            Offset += BytesRead
        End While
        Return Buffer
    End Function

    Public Function SerializeObject(ByVal ObjectToWrite As Object, ByVal ObjectType As Type) As String
        Using Writer As New StringWriter
            Dim Serializer As New XmlSerializer(ObjectType)
            Serializer.Serialize(Writer, ObjectToWrite)
            Return Writer.ToString
        End Using
    End Function

    Public Function DeserializeObject(ByVal Text As String, ByVal ObjectType As Type) As Object
        Using Reader As New StringReader(Text)
            Dim Serializer As New XmlSerializer(ObjectType)
            Return Serializer.Deserialize(Reader)
        End Using
    End Function

End Class

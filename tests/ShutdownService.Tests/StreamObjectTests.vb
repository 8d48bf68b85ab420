''' <summary>
''' Writes two messages into one MemoryStream, rewinds it and reads them back with a second
''' StreamObject. The checks cover the message type, the arguments, a serialised list and the
''' Nothing that marks the end.
''' </summary>
Public Class StreamObjectTests

    <Fact>
    Public Sub MessagesAndListsCrossTheStreamWholeAndEndWithNothing()
        Dim Buffer As New MemoryStream
        Dim Writer As New StreamObject(Buffer)
        Dim Shutdowns As New List(Of ConfiguredShutdowns) From {
            New ConfiguredShutdowns With {.NextRunDateTime = New DateTime(2030, 1, 2, 17, 30, 0), .Enabled = True, .Source = ShutdownTimeSource.UserEntered}}
        ' The list travels as the message text: the writer serialises it and the reader turns it
        ' back using the same type.
        Dim Sent As New StreamObject.NamedPipeMessage With {.MessageType = StreamObject.MessageType.ReturnMessage,
                                                           .Message = Writer.SerializeObject(Shutdowns, GetType(List(Of ConfiguredShutdowns)))}
        Sent.Arguments.Add(New StreamObject.MessageArgument With {.ArgumentName = "AllowCancelShutdown", .ArgumentValue = "True"})
        Writer.WriteMessageToStream(Sent)
        Writer.WriteMessageToStream(New StreamObject.NamedPipeMessage With {.Message = "Second"})
        ' Rewinding to 0 lets the reader start at the first message.
        Buffer.Position = 0

        Dim Reader As New StreamObject(Buffer)
        Dim Received As StreamObject.NamedPipeMessage = Reader.ReadMessageFromStream()
        Assert.Equal(StreamObject.MessageType.ReturnMessage, Received.MessageType)
        Assert.Equal("AllowCancelShutdown", Received.Arguments.Single.ArgumentName)
        Assert.Equal("True", Received.Arguments.Single.ArgumentValue)
        Dim List As List(Of ConfiguredShutdowns) = Reader.DeserializeObject(Received.Message, GetType(List(Of ConfiguredShutdowns)))
        Assert.Equal(New DateTime(2030, 1, 2, 17, 30, 0), List.Single.NextRunDateTime)
        Assert.Equal(ShutdownTimeSource.UserEntered, List.Single.Source)
        ' The second read finds "Second" whole, so the first read consumed only its own message.
        Assert.Equal("Second", Reader.ReadMessageFromStream().Message)
        Assert.Null(Reader.ReadMessageFromStream())
    End Sub

End Class

Public MustInherit Class CommandsAndRequests : Inherits Protocol

    Public Shared Function ReturnTxBuffer(ByRef oMessage As CommandsAndRequests) _
        As Byte()

        ' Starts as Nothing; GetRawMessage allocates it.
        Dim oDataBuffer() As Byte = Nothing

        ' order here is important.  CommandsAndRequests are subclasses of
        ' Protocol, therefore we become casts upcast... calling the
        ' subclass's GetRawMessage() method
        oMessage.GetRawMessage(oDataBuffer)

        Return oDataBuffer

    End Function

    ''' <summary>
    ''' ReDim Preserve keeps any bytes a subclass set before calling, and resizes the buffer to
    ''' ByteCount + 1 elements.
    ''' </summary>
    Public Overridable Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        'derived classes must encapsulate their data into the array
        'created here.

        ReDim Preserve oDataBuffer(Me.ByteCount)

        oDataBuffer(0) = CByte(Me.Opcode)
        ' Byte 1 is ByteCount, one less than the buffer length: a count of 2 gives a 3-byte
        ' message.
        oDataBuffer(1) = Me.ByteCount


    End Sub

End Class

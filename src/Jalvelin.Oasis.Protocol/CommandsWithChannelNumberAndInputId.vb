''' <summary>
''' Base for commands that address one input of a channel: the input id goes out as byte 3.
''' </summary>
Public MustInherit Class CommandsWithChannelNumberAndInputId : Inherits CommandsWithChannelNumber

    Protected mInputId As Protocol.eInputIDs

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' Derived classes must report a ByteCount of at least 3 so that index 3 exists.
        oDataBuffer(3) = CByte(mInputId)
    End Sub

    Public Property InputId() As Protocol.eInputIDs
        Get
            Return mInputId
        End Get
        Set(ByVal Value As Protocol.eInputIDs)
            mInputId = Value
        End Set
    End Property

End Class

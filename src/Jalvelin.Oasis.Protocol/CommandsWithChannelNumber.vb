''' <summary>
''' Base for commands that address one channel, whose identifier goes out as byte 2.
''' </summary>
Public MustInherit Class CommandsWithChannelNumber : Inherits Commands

    Private mChannelID As Byte

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' Derived classes must report a ByteCount of at least 2 so that index 2 exists.
        oDataBuffer(2) = mChannelID
    End Sub

    Public Property ChannelID() As Byte
        Get
            Return mChannelID
        End Get
        Set(ByVal Value As Byte)
            mChannelID = Value
        End Set
    End Property

End Class

''' <summary>
''' Adds a channel identifier at byte 2. InitFromCommand takes it from a CommandsWithChannelNumber,
''' and GetRawMessage writes it after the base fills the opcode and count, so subclasses need a
''' ByteCount of at least 2.
''' </summary>
Public MustInherit Class StatusRequestsWithChannelNumber : Inherits StatusRequests

    Private mChannelId As Byte

    Public Overrides Sub GetRawMessage(ByRef bBuffer() As Byte)
        MyBase.GetRawMessage(bBuffer)
        bBuffer(2) = mChannelId

    End Sub

    Public Property ChannelId() As Byte
        Get
            Return mChannelId
        End Get
        Set(ByVal Value As Byte)
            mChannelId = Value
        End Set
    End Property

    Public Overrides Sub InitFromCommand(ByVal oCommand As Commands)
        Dim oLocalCommand As CommandsWithChannelNumber = _
            CType(oCommand, CommandsWithChannelNumber)

        mChannelId = oLocalCommand.ChannelID
    End Sub

End Class

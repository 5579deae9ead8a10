''' <summary>
''' Adds the input id after the channel identifier. InitFromCommand copies both fields from the
''' command. GetRawMessage lets the base write bytes 0 to 2 and then stores the input id at byte 3,
''' so subclasses need a ByteCount of at least 3.
''' </summary>
Public MustInherit Class StatusRequestWithChannelNumberAndInputId : Inherits StatusRequestsWithChannelNumber


    Private mInputId As Protocol.eInputIDs

    Public Overrides Sub InitFromCommand(ByVal oCommand As Commands)
        MyBase.InitFromCommand(oCommand)
        ' CType throws an invalid cast for a command of any other type, so pair this request only
        ' with such commands.
        Dim oLocalCmd As CommandsWithChannelNumberAndInputId = CType(oCommand, CommandsWithChannelNumberAndInputId)
        mInputId = oLocalCmd.InputId

    End Sub

    Public Overrides Sub GetRawMessage(ByRef bBuffer() As Byte)
        MyBase.GetRawMessage(bBuffer)
        bBuffer(3) = CByte(mInputId)


    End Sub

    Public Property InputId() As Protocol.eInputIDs
        Get
            Return mInputId
        End Get
        Set(ByVal Value As Protocol.eInputIDs)
            mInputId = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            'provide interface for derived classes without blasting their opcodes to overriding property.s

        End Get
    End Property

End Class

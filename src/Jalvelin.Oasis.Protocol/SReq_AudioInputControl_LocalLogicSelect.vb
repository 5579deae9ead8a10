''' <summary>
''' Three-byte request for CC_AudioInputControl_LocalLogicSelect: opcode, count and the channel
''' identifier at byte 2, with no input id.
''' </summary>
Public Class SReq_AudioInputControl_LocalLogicSelect : Inherits StatusRequestsWithChannelNumber

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_AudioInputControl_LocalLogicSelect
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 2
        End Get
    End Property

End Class

''' <summary>
''' Four-byte request paired with CC_AudioInputControl_MuteLocation. InitFromCommand copies the
''' channel identifier and input id into bytes 2 and 3.
''' </summary>
Public Class SReq_AudioInputControl_MuteLocation : Inherits StatusRequestWithChannelNumberAndInputId

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_AudioInputControl_MuteLocation

        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 3
        End Get
    End Property


End Class

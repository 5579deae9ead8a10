''' <summary>
''' Four-byte request created for CC_AudioInputControl_LineLevelTrim: opcode, count, then the
''' channel identifier at byte 2 and the input id at byte 3.
''' </summary>
Public Class SReq_AudioInputControl_LineLevel : Inherits StatusRequestWithChannelNumberAndInputId

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_AudioInputControl_LineLevel
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 3
        End Get
    End Property


End Class

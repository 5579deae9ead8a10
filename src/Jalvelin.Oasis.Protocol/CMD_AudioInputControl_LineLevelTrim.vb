''' <summary>
''' Sets the line trim (byte 4) and the consumer level flag as 1 or 0 (byte 5) of one channel input.
''' </summary>
Public Class CMD_AudioInputControl_LineLevelTrim : Inherits CommandsWithChannelNumberAndInputId

    Private mGainTrim As Byte
    Private mConsumerLevel As Boolean

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_LineLevelTrim
        End Get
    End Property

    ''' <summary>
    ''' ByteCount is the last buffer index, so 5 gives bytes 0-5: channel and input sit at 2 and 3,
    ''' and the trim and flag take 4 and 5.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 5
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        ' The base call sizes the buffer and fills the leading bytes, so it has to run before
        ' bytes 4 and 5 are written; ByRef lets the sized array reach the caller.
        MyBase.GetRawMessage(oDataBuffer)
        oDataBuffer(4) = mGainTrim
        ' CByte(True) gives 255 in VB, so the flag is mapped to 1 or 0 explicitly.
        oDataBuffer(5) = CByte(If(mConsumerLevel, 1, 0))
    End Sub

    ''' <summary>
    ''' Copies channel, input, trim and flag into a line level response, which then holds the same
    ''' values the bytes carry.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_AudioInputControl_LineLevel
        oResp.ChannelId = ChannelID
        oResp.InputId = mInputId
        oResp.GainTrim = mGainTrim
        oResp.ConsumerLevel = mConsumerLevel
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property GainTrim() As Byte
        Get
            Return mGainTrim
        End Get
        Set(ByVal Value As Byte)
            mGainTrim = Value
        End Set
    End Property

    Public Property ConsumerLevel() As Boolean
        Get
            Return mConsumerLevel
        End Get
        Set(ByVal Value As Boolean)
            mConsumerLevel = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

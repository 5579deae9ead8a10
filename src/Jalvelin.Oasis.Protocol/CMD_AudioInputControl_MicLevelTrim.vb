''' <summary>
''' Sets a channel's mic gain trim in byte 3; there is no input id byte.
''' </summary>
Public Class CMD_AudioInputControl_MicLevelTrim : Inherits CommandsWithChannelNumber

    Private mGainTrim As Byte

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_MicLevelTrim
        End Get
    End Property

    ''' <summary>
    ''' A count of 3 ends the buffer at byte 3, the one byte after the channel.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 3
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' The trim byte goes out unchanged. Nothing here checks a range, so every value from 0 to
        ' 255 is sent as given.
        oDataBuffer(3) = mGainTrim
    End Sub

    ''' <summary>
    ''' Only channel and trim go into the mic level response, because this command has no input id.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_AudioInputControl_MicLevel
        oResp.ChannelId = ChannelID
        oResp.GainTrim = mGainTrim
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

#End Region 'Public Functions

End Class

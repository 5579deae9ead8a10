''' <summary>
''' Sets the mode of one channel input in byte 4.
''' </summary>
Public Class CMD_AudioInputControl_Modality : Inherits CommandsWithChannelNumberAndInputId

    Private mModality As Protocol.eModalities

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_Modality
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            ' With channel and input at bytes 2 and 3, a count of 4 adds just the mode byte at
            ' index 4.
            Return 4
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' The base call must come first because it sizes the buffer that index 4 is written into.
        ' CByte throws on an enum value above 255.
        oDataBuffer(4) = CByte(mModality)
    End Sub

    ''' <summary>
    ''' Builds the modality response from channel, input and mode, the same three values the bytes
    ''' carry.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_AudioInputControl_Modality
        oResp.ChannelId = ChannelID
        oResp.InputId = mInputId
        oResp.Modality = mModality
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property Modality() As Protocol.eModalities
        Get
            Return mModality
        End Get
        Set(ByVal Value As Protocol.eModalities)
            mModality = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

''' <summary>
''' Sets the mute location of one channel input in byte 4.
''' </summary>
Public Class CMD_AudioInputControl_MuteLocation : Inherits CommandsWithChannelNumberAndInputId

    Private mMuteLocation As Protocol.eMuteLocations

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_MuteLocation
        End Get
    End Property

    ''' <summary>
    ''' A count of 4 gives a five-byte buffer, and the one payload byte follows channel and input.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 4
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' The location enum is sent as one byte. A value outside 0-255 makes CByte throw before
        ' anything is written.
        oDataBuffer(4) = CByte(mMuteLocation)
    End Sub

    ''' <summary>
    ''' Channel, input and location are copied unchanged into the mute location response, so it
    ''' matches the sent bytes.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_AudioInputControl_MuteLocation
        oResp.ChannelId = ChannelID
        oResp.InputId = mInputId
        oResp.MuteLocation = mMuteLocation
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property MuteLocation() As Protocol.eMuteLocations
        Get
            Return mMuteLocation
        End Get
        Set(ByVal Value As Protocol.eMuteLocations)
            mMuteLocation = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

''' <summary>
''' Sets the logic flags of one channel input, ORed together in byte 4.
''' </summary>
Public Class CMD_AudioInputControl_LogicProperties : Inherits CommandsWithChannelNumberAndInputId

    Private mLogicProperties As Protocol.eLogicProperties

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_LogicProperties
        End Get
    End Property

    ''' <summary>
    ''' A count of 4 gives bytes 0-4: opcode, count, channel, input, then the flags byte at index 4.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 4
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' Flags can be combined with Or. Any combination must still total 255 or less, or CByte
        ' raises an OverflowException.
        oDataBuffer(4) = CByte(mLogicProperties)
    End Sub

    ''' <summary>
    ''' Mirrors channel, input and flags into the logic properties response, which then holds the
    ''' same state the bytes set.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_AudioInputControl_LogicProperties
        oResp.ChannelId = ChannelID
        oResp.InputId = mInputId
        oResp.LogicProperties = mLogicProperties
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property LogicProperties() As Protocol.eLogicProperties
        Get
            Return mLogicProperties
        End Get
        Set(ByVal Value As Protocol.eLogicProperties)
            mLogicProperties = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

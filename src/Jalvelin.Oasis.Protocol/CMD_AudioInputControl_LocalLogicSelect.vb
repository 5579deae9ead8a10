''' <summary>
''' Selects a channel's local logic input in byte 3; there is no input id byte.
''' </summary>
Public Class CMD_AudioInputControl_LocalLogicSelect : Inherits CommandsWithChannelNumber

    Private mLocalLogicSelect As Protocol.eLocalLogicSelect

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_LocalLogicSelect
        End Get
    End Property

    ''' <summary>
    ''' A count of 3 gives bytes 0-3; with no input id the selection sits right after the channel at
    ''' byte 2.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 3
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' CByte throws an OverflowException if the enum value lies outside 0-255, so only values
        ' that fit a byte can be sent.
        oDataBuffer(3) = CByte(mLocalLogicSelect)
    End Sub

    ''' <summary>
    ''' The response carries only the channel and the selection, because this command sends no input
    ''' id.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_AudioInputControl_LocalLogicSelect
        oResp.ChannelId = ChannelID
        oResp.LocalLogicSelect = mLocalLogicSelect
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property LocalLogicSelect() As Protocol.eLocalLogicSelect
        Get
            Return mLocalLogicSelect
        End Get
        Set(ByVal Value As Protocol.eLocalLogicSelect)
            mLocalLogicSelect = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

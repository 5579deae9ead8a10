''' <summary>
''' Swaps a channel's two inputs: byte 3 is the swap flag as 1 or 0.
''' </summary>
Public Class CMD_AudioInputControl_Swap : Inherits CommandsWithChannelNumber

    Private mSwap As Boolean

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_Swap
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            ' A count of 3 gives bytes 0-3; the swap flag follows the channel directly.
            Return 3
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' The flag is mapped to 1 or 0 explicitly, because CByte(True) would produce 255.
        oDataBuffer(3) = CByte(If(mSwap, 1, 0))
    End Sub

    ''' <summary>
    ''' The swap response takes only the channel and the flag, because no input id is involved.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_AudioInputControl_Swap
        oResp.ChannelId = ChannelID
        oResp.Swap = mSwap
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property Swap() As Boolean
        Get
            Return mSwap
        End Get
        Set(ByVal Value As Boolean)
            mSwap = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

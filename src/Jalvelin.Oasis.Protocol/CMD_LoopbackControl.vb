''' <summary>
''' After the base call, writes the loopback flag bits into byte 2; USB plus Logic_2, for example,
''' gives 5. Its follow-up is a new SReq_LoopbackStatus, returned without InitFromCommand because
''' that request carries no fields.
''' </summary>
Public Class CMD_LoopbackControl : Inherits Commands

    Private mLoopBack As Protocol.eLoopbackControls
#Region "Object Command Overrides"

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 2
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        oDataBuffer(2) = CByte(mLoopBack)

    End Sub

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.AOC_LoopbackControl
        End Get
    End Property

    Public Overrides Function GetStatusRequest() As StatusRequests
        Return New SReq_LoopbackStatus
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property LoopBack() As Protocol.eLoopbackControls
        Get
            Return mLoopBack
        End Get
        Set(ByVal Value As Protocol.eLoopbackControls)
            mLoopBack = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

''' <summary>
''' Two-byte request returned by CMD_LoopbackControl.GetStatusRequest, with no fields beyond opcode
''' and count.
''' </summary>
Public Class SReq_LoopbackStatus : Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_LoopbackStatus
        End Get
    End Property

End Class

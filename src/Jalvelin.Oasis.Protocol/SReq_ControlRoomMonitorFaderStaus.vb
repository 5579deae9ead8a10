''' <summary>
''' Supplies the SRR_ControlRoomFaderStatus opcode as this status request's identity.
''' </summary>
Public Class SReq_ControlRoomMonitorFaderStaus
    Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_ControlRoomFaderStatus
        End Get
    End Property
End Class

''' <summary>
''' Supplies the SRR_StudioMonitorFaderStatus opcode as this status request's identity.
''' </summary>
Public Class SReq_StudioMonitorFaderStatus
    Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_StudioMonitorFaderStatus
        End Get
    End Property
End Class

''' <summary>
''' Supplies the SRR_ControlSurfaceLampStatus opcode as this status request's identity.
''' </summary>
Public Class SReq_ControlSurfaceLampStatus
    Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_ControlSurfaceLampStatus
        End Get
    End Property
End Class

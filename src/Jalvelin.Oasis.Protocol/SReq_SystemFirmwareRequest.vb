''' <summary>
''' Supplies the SRR_SystemFirmware opcode as this status request's identity.
''' </summary>
Public Class SReq_SystemFirmwareRequest
    Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_SystemFirmware
        End Get
    End Property
End Class

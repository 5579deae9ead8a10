''' <summary>
''' Supplies the SRR_AudioInputFaderStatus opcode as this status request's identity.
''' </summary>
Public Class SReq_AudioInputFaderStatus
    Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputFaderStatus
        End Get
    End Property
End Class

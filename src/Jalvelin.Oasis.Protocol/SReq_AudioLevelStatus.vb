''' <summary>
''' Two-byte request, opcode then count, that the command factory never produces.
''' </summary>
Public Class SReq_AudioLevelStatus : Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_AudioLevelStatus

        End Get
    End Property

End Class

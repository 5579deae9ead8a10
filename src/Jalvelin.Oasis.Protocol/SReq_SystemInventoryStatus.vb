''' <summary>
''' Requests system inventory status as opcode 0xA3, keeping the inherited byte count of 1.
''' </summary>
Public Class SReq_SystemInventoryStatus : Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            ' No command opcode maps here, so GetRequestObjectFromCommandObject never builds this
            ' request.
            Return Protocol.eOpcodes.SRR_SystemInventoryStatus

        End Get
    End Property

End Class

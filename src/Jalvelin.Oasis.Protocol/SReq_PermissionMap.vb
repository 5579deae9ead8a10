''' <summary>
''' Supplies the SRR_PermissionMap opcode as this status request's identity.
''' </summary>
Public Class SReq_PermissionMap
    Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_PermissionMap
        End Get
    End Property
End Class

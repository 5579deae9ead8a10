''' <summary>
''' Two-byte request, opcode and count only, made for CC_TelcoControl.
''' </summary>
Public Class SReq_TelcoControl : Inherits StatusRequests


    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_TelcoControl
        End Get
    End Property

End Class

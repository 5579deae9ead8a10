''' <summary>
''' Its inherited ByteCount of 1 yields two bytes, opcode then count, and no command maps to it.
''' </summary>
Public Class SReq_VistaMaxLinkID : Inherits StatusRequests


    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_VistaMaxLinkID

        End Get
    End Property

End Class

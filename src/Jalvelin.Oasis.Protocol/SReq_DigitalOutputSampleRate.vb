''' <summary>
''' Two-byte request, opcode and count only, made for CC_DigitalOutputSampleRate.
''' </summary>
Public Class SReq_DigitalOutputSampleRate : Inherits StatusRequests

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_DigitalOutputSampleRate

        End Get
    End Property

End Class

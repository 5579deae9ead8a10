''' <summary>
''' This status request returns the modality for the 3 groups on the control surface that will appear on the program output audio feed.
''' </summary>
''' <remarks></remarks>
Public Class SReq_ProgramOutputModality : Inherits StatusRequests

    ''' <summary>
    ''' Does not override ByteCount, so the request is only the two bytes for opcode and count.
    ''' </summary>
    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_ProgramOutputModality

        End Get
    End Property

End Class

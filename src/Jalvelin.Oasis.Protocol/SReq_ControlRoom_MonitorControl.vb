''' <summary>
''' Two-byte request for CC_ControlRoom_MonitorControl. Its InitFromCommand defers to the base
''' no-op, so nothing from the command is sent.
''' </summary>
Public Class SReq_ControlRoom_MonitorControl : Inherits StatusRequests


    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_ControlRoom_MonitorControl

        End Get
    End Property

    Public Overrides Sub InitFromCommand(ByVal oCommand As Commands)
        MyBase.InitFromCommand(oCommand)

    End Sub

End Class

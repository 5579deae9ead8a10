''' <summary>
''' Two-byte request for CC_StudioMonitor_MonitorControl whose empty InitFromCommand takes nothing
''' from the command.
''' </summary>
Public Class SReq_StudioMonitor_MonitorControl : Inherits StatusRequests


    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_StudioMonitor_MonitorControl
        End Get
    End Property

    Public Overrides Sub InitFromCommand(ByVal oCommand As Commands)

    End Sub

End Class

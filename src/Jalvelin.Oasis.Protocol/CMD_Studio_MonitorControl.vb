''' <summary>
''' Sets the studio monitor: byte 2 the mode, byte 3 output A in bits 0-1 and output B in bits 2-3,
''' byte 4 the remote fader flag as 1 or 0.
''' </summary>
Public Class CMD_Studio_MonitorControl : Inherits Commands

    Private mMode As Protocol.eMonitorMode
    Private mOutputControl_A As Protocol.eMonitorOutputs
    Private mOutputControl_B As Protocol.eMonitorOutputs
    Private mEnableRemoteFader As Boolean

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_StudioMonitor_MonitorControl
        End Get
    End Property

    ''' <summary>
    ''' A count of 4 gives bytes 0-4: mode, packed outputs and remote fader follow opcode and count.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 4
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' Unlike the control room command, the mode here takes the whole byte and is not masked to
        ' two bits.
        oDataBuffer(2) = CByte(mMode)
        ' Output A is added unmasked, so it must stay in 0-3 or it spills into output B's bits. B
        ' shifted by 2 must keep the sum under 256. Example: A 2, B 1 gives 2 + 4 = 6.
        oDataBuffer(3) = CByte(mOutputControl_A + (mOutputControl_B << 2))
        ' CByte(True) would be 255, so the fader flag is written as 1 or 0.
        oDataBuffer(4) = CByte(If(mEnableRemoteFader, 1, 0))
    End Sub

    ''' <summary>
    ''' The response gets the two outputs as separate fields rather than packed, along with mode and
    ''' fader flag as stored.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_StudioMonitor_MonitorControl
        oResp.Mode = mMode
        oResp.OutputControl_A = mOutputControl_A
        oResp.OutputControl_B = mOutputControl_B
        oResp.EnableRemoteFader = mEnableRemoteFader
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property Mode() As Protocol.eMonitorMode
        Get
            Return mMode
        End Get
        Set(ByVal Value As Protocol.eMonitorMode)
            mMode = Value
        End Set
    End Property

    Public Property OutputControl_A() As Protocol.eMonitorOutputs
        Get
            Return mOutputControl_A
        End Get
        Set(ByVal Value As Protocol.eMonitorOutputs)
            mOutputControl_A = Value
        End Set
    End Property

    Public Property OutputControl_B() As Protocol.eMonitorOutputs
        Get
            Return mOutputControl_B
        End Get
        Set(ByVal Value As Protocol.eMonitorOutputs)
            mOutputControl_B = Value
        End Set
    End Property

    Public Property EnableRemoteFader() As Boolean
        Get
            Return mEnableRemoteFader
        End Get
        Set(ByVal Value As Boolean)
            mEnableRemoteFader = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

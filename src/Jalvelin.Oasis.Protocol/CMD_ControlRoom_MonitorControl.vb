''' <summary>
''' Sets the control room monitor. Byte 2 holds the mode in bits 0-1, talkback interrupt as 4 and
''' cue in meter 2 as 8; byte 3 holds output A in bits 0-1, output B in bits 2-3 and auto-cue in
''' bits 4-5.
''' </summary>
Public Class CMD_ControlRoom_MonitorControl : Inherits Commands

    Private mMode As Protocol.eMonitorMode
    Private mOutputControl_A As Protocol.eMonitorOutputs
    Private mOutputControl_B As Protocol.eMonitorOutputs
    Private mAutoCue As Protocol.eHeadphonesAutoCue
    Private mTalkbackInterrupt As Boolean
    Private mCueInMeter2 As Boolean

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_ControlRoom_MonitorControl
        End Get
    End Property

    ''' <summary>
    ''' A count of 3 gives bytes 0-3. With no channel, both packed bytes follow opcode and count.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' The base call runs first because it provides the buffer that bytes 2 and 3 go into.
    ''' </summary>
    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' Mode is masked to its two bits, so mode 5 goes out as 1, and the flags add 4 and 8.
        ' Example: mode 2 with talkback interrupt on and cue in meter 2 off gives 2 + 4 = 6.
        oDataBuffer(2) = CByte((mMode And 3) + If(mTalkbackInterrupt, 4, 0) + If(mCueInMeter2, 8, 0))
        ' Only output A is masked. Output B and auto-cue are shifted as given, so each must stay
        ' within 0-3 to keep to its two bits and to keep the sum under 256 for CByte. Example: A
        ' 1, B 2, auto-cue 3 gives 1 + 8 + 48 = 57.
        oDataBuffer(3) = CByte((mOutputControl_A And 3) + (mOutputControl_B << 2) + (mAutoCue << 4))
    End Sub

    ''' <summary>
    ''' The response receives each field as stored here, not as it is masked and packed into the two
    ''' bytes.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_ControlRoom_MonitorControl
        oResp.Mode = mMode
        oResp.OutputControl_A = mOutputControl_A
        oResp.OutputControl_B = mOutputControl_B
        oResp.AutoCue = mAutoCue
        oResp.TalkbackInterrupt = mTalkbackInterrupt
        oResp.CueInMeter2 = mCueInMeter2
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

    Public Property AutoCue() As Protocol.eHeadphonesAutoCue
        Get
            Return mAutoCue
        End Get
        Set(ByVal Value As Protocol.eHeadphonesAutoCue)
            mAutoCue = Value
        End Set
    End Property

    Public Property TalkbackInterrupt() As Boolean
        Get
            Return mTalkbackInterrupt
        End Get
        Set(ByVal Value As Boolean)
            mTalkbackInterrupt = Value
        End Set
    End Property

    Public Property CueInMeter2() As Boolean
        Get
            Return mCueInMeter2
        End Get
        Set(ByVal Value As Boolean)
            mCueInMeter2 = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

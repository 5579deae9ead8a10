''' <summary>
''' Base of the status requests. Its factory picks the request paired with a command's opcode and
''' copies the command's addressing fields into it. A plain request has no fields, so its buffer
''' holds only the opcode and count. The channel and input subclasses raise ByteCount and override
''' InitFromCommand and GetRawMessage to add those fields.
''' </summary>
Public MustInherit Class StatusRequests : Inherits CommandsAndRequests

    Public Shared Function GetRequestObjectFromCommandObject( _
        ByVal oCommand As Commands) As StatusRequests

        Dim oStatusObject As StatusRequests

        ' Only CC opcodes are matched. ChannelIDHeader, every AOC opcode and any other value fall
        ' to Case Else and yield Nothing.
        Select Case oCommand.Opcode

            Case Protocol.eOpcodes.CC_AudioInputControl_LineLevelTrim
                oStatusObject = New SReq_AudioInputControl_LineLevel
            Case Protocol.eOpcodes.CC_AudioInputControl_LocalLogicSelect
                oStatusObject = New SReq_AudioInputControl_LocalLogicSelect
            Case Protocol.eOpcodes.CC_AudioInputControl_LogicProperties
                oStatusObject = New SReq_AudioInputControl_LogicProperties
            Case Protocol.eOpcodes.CC_AudioInputControl_MicLevelTrim
                oStatusObject = New SReq_AudioInputControl_MicLevel
            Case Protocol.eOpcodes.CC_AudioInputControl_Modality
                oStatusObject = New SReq_AudioInputControl_Modality
            Case Protocol.eOpcodes.CC_AudioInputControl_MuteLocation
                oStatusObject = New SReq_AudioInputControl_MuteLocation
            Case Protocol.eOpcodes.CC_AudioInputControl_SourceAndBehavior
                oStatusObject = New SReq_AudioInputControl_SourceAndBehavior
            Case Protocol.eOpcodes.CC_AudioInputControl_Swap
                oStatusObject = New SReq_AudioInputControl_Swap
            Case Protocol.eOpcodes.CC_ControlRoom_MonitorControl
                oStatusObject = New SReq_ControlRoom_MonitorControl
            Case Protocol.eOpcodes.CC_DigitalOutputSampleRate
                oStatusObject = New SReq_DigitalOutputSampleRate
            Case Protocol.eOpcodes.CC_ExternalIO_Control
                oStatusObject = New SReq_ExternalIO_Control
            Case Protocol.eOpcodes.CC_MeterAndTimerControl
                oStatusObject = New SReq_MeterAndTimerControl
            Case Protocol.eOpcodes.CC_StudioMonitor_MonitorControl
                oStatusObject = New SReq_StudioMonitor_MonitorControl
            Case Protocol.eOpcodes.CC_TelcoControl
                oStatusObject = New SReq_TelcoControl
            Case Protocol.eOpcodes.CC_ProgramOutputModality
                oStatusObject = New SReq_ProgramOutputModality
            Case Else
                oStatusObject = Nothing
        End Select

        If oStatusObject IsNot Nothing Then
            ' The channel-based subclasses cast the command to the type they expect, so a command
            ' whose opcode and class disagree fails here with an invalid cast.
            oStatusObject.InitFromCommand(oCommand)

        End If

        Return oStatusObject

    End Function

    Public Overridable Sub InitFromCommand(ByVal oCommand As Commands)
    End Sub

    ''' <summary>
    ''' A value of 1 makes CommandsAndRequests.GetRawMessage size the buffer to indices 0 and 1.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 1
        End Get
    End Property

End Class

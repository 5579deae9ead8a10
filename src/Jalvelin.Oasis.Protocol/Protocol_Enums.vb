' Declares the value sets that the message classes write into their byte buffers as single bytes.
' Command opcodes lie below &H80 and status request opcodes from &H80 up, a split that
' IsCommandOpcode relies on. Some enums are sequential codes, others are bit flags meant to be
' ORed together. Every flag enum keeps its combined value under 256, so CByte can carry it.
Option Strict On
Option Explicit On

Partial Public MustInherit Class Protocol

    ''' <summary>
    ''' Command opcodes use &amp;H01–&amp;H10 and &amp;H40–&amp;H46. Status requests use
    ''' &amp;H80–&amp;H90 and &amp;HA0–&amp;HAB.
    ''' </summary>
    Public Enum eOpcodes As Integer

        'Opcodes
        CC_Unused = 0
        CC_AudioInputControl_Swap = &H1
        CC_AudioInputControl_SourceAndBehavior = &H2
        CC_AudioInputControl_Modality = &H3
        CC_AudioInputControl_MicLevelTrim = &H4
        CC_AudioInputControl_LineLevelTrim = &H5
        CC_AudioInputControl_MuteLocation = &H6
        CC_AudioInputControl_LocalLogicSelect = &H7
        CC_AudioInputControl_LogicProperties = &H8
        CC_ControlRoom_MonitorControl = &H9
        CC_StudioMonitor_MonitorControl = &HA
        CC_ExternalIO_Control = &HB
        CC_TelcoControl = &HC
        CC_MeterAndTimerControl = &HD
        CC_DigitalOutputSampleRate = &HE
        CC_AudioInputControl_ChannelIDHeader = &HF
        CC_ProgramOutputModality = &H10

        AOC_Unused = &H40
        AOC_ActuationCommandMap = &H41
        AOC_AudioInputFader_Control = &H42
        AOC_ControlRoomMonitorFader_Control = &H43
        AOC_StudioMonitorFader_Control = &H44
        AOC_LoopbackControl = &H45
        AOC_FPGA_Update = &H46


        'Status Requests
        SRR_StatusRequestStart = &H80
        ''' <summary>
        ''' Shares &amp;H80 with SRR_StatusRequestStart, the boundary that IsCommandOpcode tests, so
        ''' it counts as a status request.
        ''' </summary>
        SRR_Unused = &H80
        ''' <summary>
        ''' Each opcode in this block is its CC counterpart plus &amp;H80;
        ''' CC_AudioInputControl_MicLevelTrim (&amp;H4), for example, pairs with &amp;H84. No member
        ''' takes &amp;H8F, so ChannelIDHeader has no request here.
        ''' </summary>
        SRR_AudioInputControl_Swap = &H81
        SRR_AudioInputControl_SourceAndBehavior = &H82
        SRR_AudioInputControl_Modality = &H83
        SRR_AudioInputControl_MicLevel = &H84
        SRR_AudioInputControl_LineLevel = &H85
        SRR_AudioInputControl_MuteLocation = &H86
        SRR_AudioInputControl_LocalLogicSelect = &H87
        SRR_AudioInputControl_LogicProperties = &H88
        SRR_ControlRoom_MonitorControl = &H89
        SRR_StudioMonitor_MonitorControl = &H8A
        SRR_ExternalIO_Control = &H8B
        SRR_TelcoControl = &H8C
        SRR_MeterAndTimerControl = &H8D
        SRR_DigitalOutputSampleRate = &H8E
        SRR_ProgramOutputModality = &H90

        ''' <summary>
        ''' Opcodes from &amp;HA0 up have no command opcode &amp;H80 below them. Of these, only
        ''' SRR_LoopbackStatus is returned by a command in this code, from CMD_LoopbackControl.
        ''' </summary>
        SRR2_Unused = &HA0
        SRR_VistaMaxLinkID = &HA1 'command is always transmitted as two bytes
        SRR_FPGAUpdateStatus = &HA2
        SRR_SystemInventoryStatus = &HA3
        SRR_AudioLevelStatus = &HA4
        SRR_ControlSurfaceLampStatus = &HA5
        SRR_LoopbackStatus = &HA6
        SRR_SystemFirmware = &HA7
        SRR_PermissionMap = &HA8
        SRR_AudioInputFaderStatus = &HA9
        SRR_ControlRoomFaderStatus = &HAA
        SRR_StudioMonitorFaderStatus = &HAB

    End Enum

    ''' <summary>
    ''' Zero-based input within a channel. GetInputFromAssignment maps odd assignments to Input_1
    ''' and even ones to Input_2, and StatusRequestWithChannelNumberAndInputId sends this value as
    ''' byte 3.
    ''' </summary>
    Public Enum eInputIDs As Integer
        Input_1 = 0
        Input_2 = 1
    End Enum

    Public Enum eInputSources As Integer
        NotSet = -1
        Local = 0
        Network = 1
        USBExt = 2
    End Enum

    Public Enum eBehaviors As Integer
        NotSet = -1
        Normal = 0
        Telco1 = 1
        Telco2 = 2
    End Enum

    ''' <summary>
    ''' Zero-based lamp positions. eActuationBits holds 1 shifted left by each position, so Cue at 3
    ''' becomes 8 and ABSelect at 6 becomes 64.
    ''' </summary>
    Public Enum eChannelLamps As Integer
        Program_1 = 0
        Program_2 = 1
        Offline = 2
        Cue = 3
        OnLamp = 4
        OffLamp = 5
        ABSelect = 6
    End Enum

    Public Enum eTimerLamps As Integer
        AutoReset = 0
        Reset = 1
        Hold = 2
        Start = 3
        [Stop] = 4
    End Enum

    Public Enum eMonitorLamps As Integer
        Program_1 = 0
        Program_2 = 1
        External_1 = 2
        External_2 = 3
        TalkToStudio = 4
        AuxMeterSelect = 5
    End Enum


    Public Enum eAuxMeterSelect As Integer
        Program2 = 0
        Cue = 1
        MixMinus_1 = 2
        MixMinus_2 = 3
    End Enum

    ''' <summary>
    ''' Assignment 2k - 1 is channel k input A and 2k is input B. Input5A = 9, for example, gives
    ''' channel (8 &gt;&gt; 1) + 1 = 5 and Input_1. The helpers that check for zero return -1 when
    ''' given 0.
    ''' </summary>
    Public Enum eInputAssignments As Integer
        notAssigned = 0
        Input1A = 1
        Input1B = 2
        Input2A = 3
        Input2B = 4
        Input3A = 5
        Input3B = 6
        Input4A = 7
        Input4B = 8
        Input5A = 9
        Input5B = 10
        Input6A = 11
        Input6B = 12
        Input7A = 13
        Input7B = 14
        Input8A = 15
        Input8B = 16
        Input9A = 17
        Input9B = 18
        Input10A = 19
        Input10B = 20
        Input11A = 21
        Input11B = 22
        Input12A = 23
        Input12B = 24
    End Enum

    Public Enum eModalities As Integer
        NotSet = -1
        Split = 0
        Stereo = 1
        Left = 2
        Right = 3
        LeftRight = 4
        Inactive = 5
    End Enum

    Public Enum eSampleRates As Integer
        NotSet = -1  'indicates status request has not been satisfied yet.
        SR_44_1 = 0
        SR_48 = &H1
    End Enum
    ''' <summary>
    ''' mono and stereo take 0 and 1 implicitly; notSet jumps to 3, which leaves 2 unnamed.
    ''' </summary>
    Public Enum eAudioMode As Integer
        mono
        stereo
        notSet = 3
    End Enum


    Public Enum eMuteLocations As Integer
        ControlRoom = 0
        Studio = 1
        NoMute = 2
        MicBehaviorNoMute = 3
    End Enum

    Public Enum eLocalLogicSelect As Integer
        Input_1 = 0
        Input_2 = 1
    End Enum

    ''' <summary>
    ''' Bit flags. The first three combine freely: IgnoreCommands plus TimerEnable plus FaderStart
    ''' gives &amp;H45.
    ''' </summary>
    Public Enum eLogicProperties As Integer
        IgnoreCommands = 1
        ExternalReady = 2
        TimerEnable = 4
        'mutually exclusive
        NoStartStop = 8
        ExtStartStop = &H10
        MultiStartStop = &H20
        FaderStart = &H40
    End Enum

    Public Enum eHeadphonesAutoCue As Integer
        CueMon = 0
        Cue = 1
        Defeat = 2
    End Enum

    Public Enum eMeterPeak As Integer
        dB_0 = 0
        dB_2 = 1
        dB_4 = 2
        Db_6 = 3
    End Enum


    Public Enum eMeterControl As Integer
        AverageOnly = 1
        NoPeakHold = 2
    End Enum

    Public Enum eTimerControls As Integer
        NoTenths = 1
        AutoReset = &H2
    End Enum

    Public Enum eMonitorMode As Integer
        NoEntry = -1
        Stereo = 0
        LeftRightSum = 1
        Left = 2
        Right = 3
        Talkback = 4
    End Enum

    Public Enum eMonitorOutputs As Integer
        NoEntry = -1
        Monitor = 0
        Guest = 1
        Host = 2
    End Enum
    Public Enum eTelcoControl As Integer
        AutoFoldback = 1
        OLPost = 2
    End Enum
    ''' <summary>
    ''' Several names share each bit, because channel, monitor and timer lamps reuse the same seven
    ''' bits. Cue, External_2 and Start are all 8, so a value on its own does not say which lamp
    ''' group it came from.
    ''' </summary>
    Public Enum eActuationBits As Integer
        Program_1 = 1
        Auto_Reset = 1
        Program_2 = 2
        Reset = 2
        External_1 = 4
        Offline = 4
        Hold = 4
        External_2 = 8
        Cue = 8
        Start = 8
        AutoCue = &H10
        [On] = &H10
        [Stop] = &H10
        AuxMeter = &H20
        Off = 32
        ABSelect = 64

    End Enum

    Public Enum eAssemblies As Integer
        NotInstalled = 0
        MicPre = 1
        Analog = 2
        Digital = 3
        USB = 4
    End Enum

    Public Enum eFrameSize As Integer
        TwoGroups = &H0
        ThreeGroups = &H1
    End Enum
    Public Enum eNetSources As Integer
        NetSourceOneActive = &H1
        NetSourceTwoActive = &H2
    End Enum
    ''' <summary>
    ''' Counts from 1, unlike eInputIDs, so the two input enums are not interchangeable.
    ''' </summary>
    Public Enum eExternalInputs As Integer
        Input_1 = 1
        Input_2 = 2
    End Enum
    ''' <summary>
    ''' Bit flags written as byte 2 of CMD_FPGAUpdate; all three together give 7.
    ''' </summary>
    Public Enum eDeviceSelect_1 As Integer
        MainFPGA = 1
        ControlSurfaceFPGA = 2
        MeterTimerFPGA = 4
    End Enum

    ''' <summary>
    ''' Byte 3 of CMD_FPGAUpdate; all six flags together give 63.
    ''' </summary>
    Public Enum eDeviceSelect_2 As Integer
        AudioFPGA_1 = 1
        AudioFPGA_2 = 2
        AudioFPGA_3 = 4
        LogicFPGA_1 = 8
        LogicFPGA_2 = 16
        LogicFPGA_3 = 32
    End Enum

    ''' <summary>
    ''' Byte 4 of CMD_FPGAUpdate. CMD_FPGAUpdate.ResetCommand ORs FPGA_Reset into it.
    ''' </summary>
    Public Enum eDeviceControlBits As Integer
        LastTransfer = 1
        FPGA_Reset = 2
    End Enum


    Public Enum eUSBRecordSources As Integer
        NotAssigned = &H0
        Program1 = &H1
        Program2 = &H2
        MixMinus1 = &H3
        MixMinus2 = &H4
        Telrec = &H5
    End Enum

    ''' <summary>
    ''' Flags in which the VistaMax rights take bits 4 and 8; eVistaMaxPermissions instead uses the
    ''' sequential codes 0 to 2.
    ''' </summary>
    Public Enum ePermissions As Integer
        TelcoEnable = 1
        DigitalInputEnable = 2
        VistaMaxBasicEnable = 4
        VistaMaxAdvancedEnable = 8
    End Enum

    Public Enum eVistaMaxPermissions As Integer
        Disabled = &H0
        Basic = &H1
        Advanced = &H2
    End Enum

    Public Enum eMainAssemblyFlash As Integer
        Atmel = 0
        Numonyx = 1
    End Enum

    ''' <summary>
    ''' Flags for byte 2 of CMD_LoopbackControl; all four together give 15.
    ''' </summary>
    Public Enum eLoopbackControls As Integer
        USB = 1
        Logic_1 = 2
        Logic_2 = 4
        Logic_3 = 8
    End Enum

End Class

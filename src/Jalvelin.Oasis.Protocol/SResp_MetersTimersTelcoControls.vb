' Decodes several small status messages, one class each: external I/O routing, offline-mix telco
' flags, meter and timer options, program output mono/stereo mode, digital output sample rate, a
' three-part link identifier and FPGA update bytes. Each class follows the same path: ParseRawData
' copies or unpacks fields only after ValidateMessage accepts the buffer, and ToXML renders those
' fields as elements. Most ToXML methods first find or create a grouping element such as
' programOut or meterTimer with SelectSingleNode, then write leaf elements. As a result, several
' responses written to the same parent can share that group.
Imports System.Xml

Public Class SResp_ExternalIO_Control
    Inherits StatusResponse
    Private mUSBRecordSource As eUSBRecordSources
    Private mExternalInput As eExternalInputs

    ''' <summary>
    ''' Byte 2 is cast straight to the record source enum. Only bits 0 and 1 of byte 3 survive into
    ''' the input flags; higher bits are dropped. For example, 0x07 gives 1 + 2 = 3 and 0x04 gives
    ''' 0.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mUSBRecordSource = oData(2)
            mExternalInput = If((oData(3) And 1) = 0, 0, 1)
            mExternalInput = mExternalInput + If((oData(3) And 2) = 0, 0, 2)
        End If
    End Sub

    Public Overrides Function ToXML(ByVal parentNode As XmlNode, ByRef theDocument As XmlDocument) As XmlNode
        Dim extNode, inputNode, outputNode As XmlNode

        ' An existing external element under this parent is reused, so repeated calls or other
        ' responses do not create a second one.
        extNode = parentNode.SelectSingleNode("external")
        If extNode Is Nothing Then
            extNode = WriteElement("external", "", theDocument, parentNode)
        End If

        ' Unlike external, inputs and outputs are written without a lookup, so each call adds a
        ' fresh pair under external.
        inputNode = WriteElement("inputs", "", theDocument, extNode)
        ' A set bit is written as network and a clear bit as local.
        WriteElement("extInput1", If((mExternalInput And eExternalInputs.Input_1) = (eExternalInputs.Input_1), "network", "local"), theDocument, inputNode)
        WriteElement("extInput2", If((mExternalInput And eExternalInputs.Input_2) = (eExternalInputs.Input_2), "network", "local"), theDocument, inputNode)

        outputNode = WriteElement("outputs", "", theDocument, extNode)
        Dim usbSource As String
        ' Any source value outside the named cases falls back to telrec, the same text as the
        ' Telrec case.
        Select Case mUSBRecordSource
            Case eUSBRecordSources.MixMinus1
                usbSource = "mm1"
            Case eUSBRecordSources.MixMinus2
                usbSource = "mm2"
            Case eUSBRecordSources.Program1
                usbSource = "pgm1"
            Case eUSBRecordSources.Program2
                usbSource = "pgm2"
            Case eUSBRecordSources.Telrec
                usbSource = "telrec"
            Case eUSBRecordSources.NotAssigned
                usbSource = "none"
            Case Else
                usbSource = "telrec"
        End Select
        ' The node returned is the usbSource element, not the external group.
        Return WriteElement("usbSource", usbSource, theDocument, outputNode)
    End Function

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_ExternalIO_Control
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 5
        End Get
    End Property

    Public Property USBRecordSource() As eUSBRecordSources
        Get
            Return mUSBRecordSource
        End Get
        Set(ByVal Value As eUSBRecordSources)
            mUSBRecordSource = Value
        End Set
    End Property

    Public Property ExternalInputs() As eExternalInputs
        Get
            Return mExternalInput
        End Get
        Set(ByVal Value As eExternalInputs)
            mExternalInput = Value
        End Set
    End Property
End Class

Public Class SResp_TelcoControl
    Inherits StatusResponse
    Private mControl As eTelcoControl

    ''' <summary>
    ''' Only bits 0 and 1 of byte 2 are kept, rebuilt as 1 and 2. For example, 0xFE keeps just 2.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mControl = If((oData(2) And 1) = 0, 0, 1)
            mControl = mControl + If((oData(2) And 2) = 0, 0, 2)
        End If
    End Sub

    Public Overrides Function ToXML(ByVal parentNode As XmlNode, ByRef theDocument As XmlDocument) As XmlNode
        Dim telcoNode, offlineMixNode As XmlNode
        telcoNode = parentNode.SelectSingleNode("telco")
        If telcoNode Is Nothing Then
            telcoNode = WriteElement("telco", "", theDocument, parentNode)
        End If
        ' telco is looked up first, but offlineMix is written without a lookup, so each call
        ' writes a new offlineMix under the one telco element.
        offlineMixNode = WriteElement("offlineMix", "", theDocument, telcoNode)
        ' Each flag is tested with its mask and rendered as the text true or false. The OLPost
        ' element below is the node returned.
        WriteElement("autoFoldback", If((mControl And eTelcoControl.AutoFoldback) = eTelcoControl.AutoFoldback, "true", "false"), theDocument, offlineMixNode)
        Return WriteElement("OLPost", If((mControl And eTelcoControl.OLPost) = eTelcoControl.OLPost, "true", "false"), theDocument, offlineMixNode)
    End Function

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_TelcoControl
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 4
        End Get
    End Property

    Public Property Control() As eTelcoControl
        Get
            Return mControl
        End Get
        Set(ByVal Value As eTelcoControl)
            mControl = Value
        End Set
    End Property
End Class

Public Class SResp_MeterAndTimerControl
    Inherits StatusResponse
    Private mMeterControl As eMeterControl
    Private mPeak As Byte
    Private mAuxMeterSelect As eAuxMeterSelect
    Private mTimerControl As eTimerControls

    ''' <summary>
    ''' Byte 2 packs three fields: bits 0-1 are the meter control flags, bits 2-3 the peak setting
    ''' and bits 4-5 the aux meter selection. Bits 6 and 7 are ignored. Byte 3 carries the timer
    ''' flags in bits 0-1.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mMeterControl = If((oData(2) And 1) = 0, 0, 1)
            mMeterControl = mMeterControl + If((oData(2) And 2) = 0, 0, 2)
            ' In Visual Basic the shift binds tighter than And, so this is (byte And 12) >> 2. For
            ' example, 0x3D (binary 0011 1101) gives meter flags 1, peak 3 and, on the next line,
            ' aux select 3.
            mPeak = (oData(2) And 3 << 2) >> 2
            ' Mask 48 isolates bits 4-5, then the shift moves them down to a value from 0 to 3.
            mAuxMeterSelect = (oData(2) And 3 << 4) >> 4

            mTimerControl = If((oData(3) And 1) = 0, 0, 1)
            mTimerControl = mTimerControl + If((oData(3) And 2) = 0, 0, 2)
        End If
    End Sub
    Public Overrides Function ToXML(ByVal parentNode As XmlNode, ByRef theDocument As XmlDocument) As XmlNode
        Dim meterNode, meterTimerNode, timerNode As XmlNode
        ' meterTimer and meter are looked up before being created, so meter settings land in any
        ' existing group, including one written by another response to the same parent.
        meterTimerNode = parentNode.SelectSingleNode("meterTimer")
        If meterTimerNode Is Nothing Then
            meterTimerNode = WriteElement("meterTimer", "", theDocument, parentNode)
        End If
        meterNode = meterTimerNode.SelectSingleNode("meter")
        If meterNode Is Nothing Then
            meterNode = WriteElement("meter", "", theDocument, meterTimerNode)
        End If
        WriteElement("averageOnly", If((mMeterControl And eMeterControl.AverageOnly) = eMeterControl.AverageOnly, "true", "false"), theDocument, meterNode)
        WriteElement("noPeakHold", If((mMeterControl And eMeterControl.NoPeakHold) = eMeterControl.NoPeakHold, "true", "false"), theDocument, meterNode)
        ' peakLevel is written as decimal text. It is 0 to 3 when it came from ParseRawData; a
        ' value set through Peak is written as given.
        WriteElement("peakLevel", mPeak.ToString, theDocument, meterNode)
        Dim auxMeter As String
        ' An aux selection outside the named cases is written as pgm2, the same text as Program2.
        Select Case mAuxMeterSelect
            Case eAuxMeterSelect.Cue
                auxMeter = "cue"
            Case eAuxMeterSelect.MixMinus_1
                auxMeter = "mm1"
            Case eAuxMeterSelect.MixMinus_2
                auxMeter = "mm2"
            Case eAuxMeterSelect.Program2
                auxMeter = "pgm2"
            Case Else
                auxMeter = "pgm2"
        End Select
        WriteElement("auxMeterSel", auxMeter, theDocument, meterNode)

        ' timer is also looked up under meterTimer, so it sits beside meter rather than inside it.
        timerNode = meterTimerNode.SelectSingleNode("timer")
        If timerNode Is Nothing Then
            timerNode = WriteElement("timer", "", theDocument, meterTimerNode)
        End If
        WriteElement("noTenths", If((mTimerControl And eTimerControls.NoTenths) = eTimerControls.NoTenths, "true", "false"), theDocument, timerNode)
        ' The autoReset element is what ToXML returns.
        Return WriteElement("autoReset", If((mTimerControl And eTimerControls.AutoReset) = eTimerControls.AutoReset, "true", "false"), theDocument, timerNode)
    End Function

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return Protocol.eOpcodes.SRR_MeterAndTimerControl
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 5
        End Get
    End Property

    Public Property MeterControl() As eMeterControl
        Get
            Return mMeterControl
        End Get
        Set(ByVal Value As eMeterControl)
            mMeterControl = Value
        End Set
    End Property

    Public Property Peak() As Byte
        Get
            Return mPeak
        End Get
        Set(ByVal Value As Byte)
            mPeak = Value
        End Set
    End Property

    Public Property AuxMeterSelect() As eAuxMeterSelect
        Get
            Return mAuxMeterSelect
        End Get
        Set(ByVal Value As eAuxMeterSelect)
            mAuxMeterSelect = Value
        End Set
    End Property

    Public Property TimerControl() As eTimerControls
        Get
            Return mTimerControl
        End Get
        Set(ByVal Value As eTimerControls)
            mTimerControl = Value
        End Set
    End Property
End Class

Public Class SResp_ProgramOutputModality
    Inherits StatusResponse
    Private mProgram1 As eAudioMode
    Private mProgram2 As eAudioMode

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 5
        End Get
    End Property

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_ProgramOutputModality
        End Get
    End Property

    ''' <summary>
    ''' Bytes 2 and 3 are cast directly to the audio mode enum for program 1 and program 2.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mProgram1 = oData(2)
            mProgram2 = oData(3)
        End If
    End Sub

    ''' <summary>
    ''' pgm1 and pgm2 go under programOut/modality, and each group is found or created first. Any
    ''' mode other than mono, including values outside the enum, is written as stereo. The pgm2
    ''' element is returned.
    ''' </summary>
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim modalityNode, programNode As Xml.XmlNode
        ' Find the programOut node or create it
        programNode = parentNode.SelectSingleNode("programOut")
        If programNode Is Nothing Then
            programNode = StatusResponse.WriteElement("programOut", "", theDocument, parentNode)
        End If
        ' finde the modality node or create it
        modalityNode = programNode.SelectSingleNode("modality")
        If modalityNode Is Nothing Then
            modalityNode = StatusResponse.WriteElement("modality", "", theDocument, programNode)
        End If
        ' Create the pgm1 and pgm2 elements
        StatusResponse.WriteElement("pgm1", If(mProgram1 = eAudioMode.mono, "mono", "stereo"), theDocument, modalityNode)
        Return StatusResponse.WriteElement("pgm2", If(mProgram2 = eAudioMode.mono, "mono", "stereo"), theDocument, modalityNode)
    End Function

    Public Property Program1() As eAudioMode
        Get
            Return mProgram1
        End Get
        Set(ByVal value As eAudioMode)
            mProgram1 = value
        End Set
    End Property

    Public Property Program2() As eAudioMode
        Get
            Return mProgram2
        End Get
        Set(ByVal value As eAudioMode)
            mProgram2 = value
        End Set
    End Property
End Class

Public Class SResp_DigitalOutputSampleRate
    Inherits StatusResponse
    Private mProgram1 As eSampleRates
    Private mProgram2 As eSampleRates

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 5
        End Get
    End Property

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_DigitalOutputSampleRate
        End Get
    End Property

    ''' <summary>
    ''' Each byte is collapsed to 0 or 1 before being stored as the sample rate enum: zero stays 0
    ''' and any non-zero value, for example 5, becomes 1.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mProgram1 = If(oData(2) = 0, 0, 1)
            mProgram2 = If(oData(3) = 0, 0, 1)
        End If
    End Sub

    ''' <summary>
    ''' Shares the programOut group with the modality response through the same find-or-create
    ''' lookup, and adds its own sampleRate group beside modality. Only SR_44_1 is written as 44.1;
    ''' every other value becomes 48.0.
    ''' </summary>
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim sampleRateNode, programNode As Xml.XmlNode
        ' Find the programOut node or create it
        programNode = parentNode.SelectSingleNode("programOut")
        If programNode Is Nothing Then
            programNode = StatusResponse.WriteElement("programOut", "", theDocument, parentNode)
        End If
        ' find the sampleRate node or create it
        sampleRateNode = programNode.SelectSingleNode("sampleRate")
        If sampleRateNode Is Nothing Then
            sampleRateNode = StatusResponse.WriteElement("sampleRate", "", theDocument, programNode)
        End If
        ' Create the pgm1 and pgm2 elements
        StatusResponse.WriteElement("pgm1", If(mProgram1 = eSampleRates.SR_44_1, "44.1", "48.0"), theDocument, sampleRateNode)
        Return StatusResponse.WriteElement("pgm2", If(mProgram2 = eSampleRates.SR_44_1, "44.1", "48.0"), theDocument, sampleRateNode)
    End Function

    Public Property Program1() As eSampleRates
        Get
            Return mProgram1
        End Get
        Set(ByVal value As eSampleRates)
            mProgram1 = value
        End Set
    End Property

    Public Property Program2() As eSampleRates
        Get
            Return mProgram2
        End Get
        Set(ByVal value As eSampleRates)
            mProgram2 = value
        End Set
    End Property
End Class

Public Class SResp_VistaMaxLinkID
    Inherits StatusResponse
    Private mDevice, mHub, mFacet As Byte

    ''' <summary>
    ''' Bytes 2, 3 and 4 are copied in order to device, hub and facet.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mDevice = oData(2)
            mHub = oData(3)
            mFacet = oData(4)
        End If
    End Sub

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_VistaMaxLinkID
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 6
        End Get
    End Property

    Public Property Device() As Byte
        Get
            Return mDevice
        End Get
        Set(ByVal value As Byte)
            mDevice = value
        End Set
    End Property

    Public Property Hub() As Byte
        Get
            Return mHub
        End Get
        Set(ByVal value As Byte)
            mHub = value
        End Set
    End Property

    Public Property Facet() As Byte
        Get
            Return mFacet
        End Get
        Set(ByVal value As Byte)
            mFacet = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the identifier as four dotted parts with a fixed leading 0, under the information
    ''' node returned by GetNode. Each part is one byte printed in decimal, so device 3, hub 1 and
    ''' facet 7 give 0.3.1.7.
    ''' </summary>
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim informationNode As Xml.XmlNode = Me.GetNode(theDocument, parentNode, "information")
        Return StatusResponse.WriteElement("vistaMaxLink", "0." & mDevice.ToString() & "." & mHub.ToString() & "." & mFacet.ToString(), theDocument, informationNode)
    End Function
End Class

Public Class SResp_FPGAUpdateStatus
    Inherits StatusResponse
    Private mSelection, mAuxSelection, mReadData As Byte

    ''' <summary>
    ''' Copies bytes 2, 3 and 4 as raw values. ToXML below returns Nothing, so this response reaches
    ''' callers only through its properties.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mSelection = oData(2)
            mAuxSelection = oData(3)
            mReadData = oData(4)
        End If
    End Sub

    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Return Nothing
    End Function

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_FPGAUpdateStatus
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 6
        End Get
    End Property

    Public Property Selection() As Byte
        Get
            Return mSelection
        End Get
        Set(ByVal Value As Byte)
            mSelection = Value
        End Set
    End Property

    Public Property AuxSelection() As Byte
        Get
            Return mAuxSelection
        End Get
        Set(ByVal Value As Byte)
            mAuxSelection = Value
        End Set
    End Property

    Public Property ReadData() As Byte
        Get
            Return mReadData
        End Get
        Set(ByVal Value As Byte)
            mReadData = Value
        End Set
    End Property
End Class

Imports System.Xml
Imports Jalvelin.Oasis
Imports Xunit

Public Class ProtocolTests

    ''' <summary>
    ''' The second byte counts itself and every byte after it. For example, &amp;H1, 3, 6, 1 has
    ''' three bytes from the count onward.
    ''' </summary>
    Private Shared Function Raw(ByVal oMessage As CommandsAndRequests) As Byte()
        Return CommandsAndRequests.ReturnTxBuffer(oMessage)
    End Function

    <Fact>
    Public Sub EachConfigurationCommandWritesItsFields()
        Assert.Equal(New Byte() {&H1, 3, 6, 1}, Raw(New CMD_AudioInputControl_Swap With {.ChannelID = 6, .Swap = True}))
        Assert.Equal(New Byte() {&H2, 5, 6, 1, 2, 1}, Raw(New CMD_AudioInputControl_SourceAndBehavior With {.ChannelID = 6, .InputId = Protocol.eInputIDs.Input_2, .Source = Protocol.eInputSources.USBExt, .Behavior = Protocol.eBehaviors.Telco1}))
        Assert.Equal(New Byte() {&H3, 4, 5, 0, 3}, Raw(New CMD_AudioInputControl_Modality With {.ChannelID = 5, .Modality = Protocol.eModalities.Right}))
        Assert.Equal(New Byte() {&H4, 3, 4, 9}, Raw(New CMD_AudioInputControl_MicLevelTrim With {.ChannelID = 4, .GainTrim = 9}))
        Assert.Equal(New Byte() {&H5, 5, 7, 1, 12, 1}, Raw(New CMD_AudioInputControl_LineLevelTrim With {.ChannelID = 7, .InputId = Protocol.eInputIDs.Input_2, .GainTrim = 12, .ConsumerLevel = True}))
        Assert.Equal(New Byte() {&H6, 4, 8, 0, 3}, Raw(New CMD_AudioInputControl_MuteLocation With {.ChannelID = 8, .MuteLocation = Protocol.eMuteLocations.MicBehaviorNoMute}))
        Assert.Equal(New Byte() {&H7, 3, 9, 1}, Raw(New CMD_AudioInputControl_LocalLogicSelect With {.ChannelID = 9, .LocalLogicSelect = Protocol.eLocalLogicSelect.Input_2}))
        ' The two logic flags are combined with Or into one byte, &H41.
        Assert.Equal(New Byte() {&H8, 4, 10, 1, &H41}, Raw(New CMD_AudioInputControl_LogicProperties With {.ChannelID = 10, .InputId = Protocol.eInputIDs.Input_2, .LogicProperties = Protocol.eLogicProperties.IgnoreCommands Or Protocol.eLogicProperties.FaderStart}))
        ' The five monitor fields pack into the two bytes 7 and 41.
        Assert.Equal(New Byte() {&H9, 3, 7, 41}, Raw(New CMD_ControlRoom_MonitorControl With {.Mode = Protocol.eMonitorMode.Right, .TalkbackInterrupt = True, .OutputControl_A = Protocol.eMonitorOutputs.Guest, .OutputControl_B = Protocol.eMonitorOutputs.Host, .AutoCue = Protocol.eHeadphonesAutoCue.Defeat}))
        Assert.Equal(New Byte() {&HA, 4, 2, 6, 1}, Raw(New CMD_Studio_MonitorControl With {.Mode = Protocol.eMonitorMode.Left, .OutputControl_A = Protocol.eMonitorOutputs.Host, .OutputControl_B = Protocol.eMonitorOutputs.Guest, .EnableRemoteFader = True}))
        Assert.Equal(New Byte() {&HB, 3, 4, 2}, Raw(New CMD_ExternalIO With {.USBRecordSource = Protocol.eUSBRecordSources.MixMinus2, .ExternalInputs = Protocol.eExternalInputs.Input_2}))
        ' Both telco flags together give 3.
        Assert.Equal(New Byte() {&HC, 2, 3}, Raw(New CMD_TelcoControl With {.Control = Protocol.eTelcoControl.AutoFoldback Or Protocol.eTelcoControl.OLPost}))
        ' Only Program1 is set, so the other rate byte stays 0.
        Assert.Equal(New Byte() {&HE, 3, 1, 0}, Raw(New CMD_DigitalOutputSampleRate With {.Program1 = Protocol.eSampleRates.SR_48}))
        Assert.Equal(New Byte() {&H10, 3, 0, 1}, Raw(New CMD_ProgramOutputModality With {.Program2 = Protocol.eAudioMode.stereo}))
    End Sub

    <Fact>
    Public Sub ReadBackRequestsCopyChannelAndInput()
        Dim oLine As New CMD_AudioInputControl_LineLevelTrim With {.ChannelID = 7, .InputId = Protocol.eInputIDs.Input_2}
        ' The read-back takes the command's opcode Or &H80 and copies its channel 7 and input 1.
        ' Input_2 is written as 1.
        Assert.Equal(New Byte() {&H85, 3, 7, 1}, Raw(StatusRequests.GetRequestObjectFromCommandObject(oLine)))
        Assert.Equal(New Byte() {&H81, 2, 6}, Raw(New CMD_AudioInputControl_Swap With {.ChannelID = 6}.GetStatusRequest()))
        ' Console-wide read-backs carry only their count byte.
        Assert.Equal(New Byte() {&H89, 1}, Raw(New CMD_ControlRoom_MonitorControl().GetStatusRequest()))
        ' A firmware update command has no read-back, so the lookup returns Nothing.
        Assert.Null(StatusRequests.GetRequestObjectFromCommandObject(New CMD_FPGAUpdate))
    End Sub

    <Fact>
    Public Sub ChannelHeaderCarriesItsInputsTextFromByteFour()
        Dim oHeader As New CMD_AudioInputControl_ChannelIDHeader With {.ChannelID = 5, .InputId = Protocol.eInputIDs.Input_2, .Header_1 = "Mic", .Header_2 = "Guest"}
        Dim bytes As Byte() = Raw(oHeader)
        ' The header is always 68 bytes: opcode, count 67, channel, input and 64 text bytes. The
        ' chosen input's text, here Header_2, starts at byte 4 and is padded with zeros.
        Assert.Equal(68, bytes.Length)
        Assert.Equal(New Byte() {&HF, 67, 5, 1}, bytes.Take(4).ToArray())
        Assert.Equal("Guest", Text.Encoding.UTF8.GetString(bytes, 4, 5))
        Assert.Equal(0, bytes(9))
        ' 31 three-byte characters encode to 93 bytes, cut to the 64 that fit.
        oHeader.Header_2 = New String("€"c, 40)
        bytes = Raw(oHeader)
        Assert.Equal(68, bytes.Length)
        ' 64 is 21 three-byte characters plus one byte, so the cut splits the twenty-second
        ' character.
        Assert.Equal(Text.Encoding.UTF8.GetBytes(New String("€"c, 31)).Take(64).ToArray(), bytes.Skip(4).ToArray())
    End Sub

    <Fact>
    Public Sub ReplyWithChannelAndInputDecodesIntoItsChannel()
        ' After the count byte come the channel, the input, the gain and the consumer flag. The
        ' trailing &H7E is counted in the 7.
        Dim oResp = CType(StatusResponse.GetResponseObjectFromOpcode(New Byte() {&H85, 7, 5, 1, 14, 1, 0, &H7E}), SResp_AudioInputControl_LineLevel)
        Assert.Equal(CByte(5), oResp.ChannelId)
        Assert.Equal(Protocol.eInputIDs.Input_2, oResp.InputId)
        Assert.Equal(CByte(14), oResp.GainTrim)
        Assert.True(oResp.ConsumerLevel)
        Dim doc As New XmlDocument
        doc.LoadXml("<device><inputGroup><position>0</position></inputGroup><inputGroup><position>1</position></inputGroup></device>")
        oResp.ToXML(doc.DocumentElement, doc)
        ' Channel identifier 5 lands in the group with position 1, as channel 2. Input_2 is
        ' written under column2.
        Assert.Equal("14", doc.SelectSingleNode("device/inputGroup[position=1]/channel[number=2]/levelAdjust/column2/level").InnerText)
        Assert.Equal("true", doc.SelectSingleNode("device/inputGroup[position=1]/channel[number=2]/levelAdjust/column2/consumer").InnerText)
        Assert.Null(doc.SelectSingleNode("device/inputGroup[position=0]/channel"))

        ' A wrong length byte leaves every field at its default.
        oResp = CType(StatusResponse.GetResponseObjectFromOpcode(New Byte() {&H85, 6, 5, 1, 14, 1, 0, &H7E}), SResp_AudioInputControl_LineLevel)
        Assert.Equal(CByte(0), oResp.ChannelId)
        Assert.Equal(CByte(0), oResp.GainTrim)
        Assert.False(oResp.ConsumerLevel)
        ' A command opcode gives no response object.
        Assert.Null(StatusResponse.GetResponseObjectFromOpcode(New Byte() {&H5, 5, 7, 1, 12, 1}))
    End Sub

    <Fact>
    Public Sub LampFaderLinkAndMeterRepliesDecode()
        ' The count byte 18 covers itself and the seventeen bytes after it, including &H7E.
        Dim lamps = CType(StatusResponse.GetResponseObjectFromOpcode(New Byte() {&HA5, 18, 0, 1, 2, 3, 4, 5, 6, 0, 1, 2, 3, 4, 5, 3, 4, 0, &H7E}), SResp_ControlSurfaceLampStatus)
        Assert.Equal(Protocol.eChannelLamps.Program_1, lamps(1))
        Assert.Equal(Protocol.eChannelLamps.ABSelect, lamps(7))
        Assert.Equal(Protocol.eChannelLamps.OnLamp, lamps(12))
        Assert.Equal(Protocol.eMonitorLamps.AuxMeterSelect, lamps.ControlRoom)
        Assert.Equal(Protocol.eMonitorLamps.External_2, lamps.Studio)
        Assert.Equal(Protocol.eTimerLamps.Stop, lamps.Timer)

        ' This reply has no trailing &H7E, yet its three bytes still decode.
        Dim fader = CType(StatusResponse.GetResponseObjectFromOpcode(New Byte() {&HAA, 4, 10, 20, 30}), SResp_ControlRoomFaderStatus)
        Assert.Equal(New Byte() {10, 20, 30}, New Byte() {fader.Cue, fader.Monitor, fader.Headphones})
        Assert.Equal(CByte(40), CType(StatusResponse.GetResponseObjectFromOpcode(New Byte() {&HAB, 4, 40, 0, &H7E}), SResp_StudioMonitorFaderStatus).Monitor)
        ' A reply carrying only its count byte still decodes to the right type.
        Assert.IsType(Of SResp_AudioInputFaderStatus)(StatusResponse.GetResponseObjectFromOpcode(New Byte() {&HA9, 15}))

        Dim doc As New XmlDocument
        doc.LoadXml("<device/>")
        StatusResponse.GetResponseObjectFromOpcode(New Byte() {&HA1, 6, 1, 2, 3, 0, &H7E}).ToXML(doc.DocumentElement, doc)
        Assert.Equal("0.1.2.3", doc.SelectSingleNode("device/information/vistaMaxLink").InnerText)

        ' Bit 1 of the meter byte is no peak hold; bit 0, average only, is clear.
        Dim meter = CType(StatusResponse.GetResponseObjectFromOpcode(New Byte() {&H8D, 5, 2, 0, 0, &H7E}), SResp_MeterAndTimerControl)
        Assert.Equal(Protocol.eMeterControl.NoPeakHold, meter.MeterControl)
        meter.ToXML(doc.DocumentElement, doc)
        Assert.Equal({"false", "true"}, {doc.SelectSingleNode("device/meterTimer/meter/averageOnly").InnerText, doc.SelectSingleNode("device/meterTimer/meter/noPeakHold").InnerText})
    End Sub

    <Fact>
    Public Sub ConversionsGiveTheValuesTheirCommentsGive()
        ' Mic gain falls 3 dB per step from -18 dB at 0, so 4 gives -18 - 12 = -30 dB. Line trim
        ' is 0 dB at 12 and moves 1 dB per step, so 15 gives +3 and 9 gives -3.
        Assert.Equal("Current setting is -18dB", Protocol.ConvertMicGain(0))
        Assert.Equal("Current setting is -30dB", Protocol.ConvertMicGain(4))
        Assert.Equal("Current setting is +0dB", Protocol.ConvertLineTrim(12))
        Assert.Equal("Current setting is +3dB", Protocol.ConvertLineTrim(15))
        Assert.Equal("Current setting is -3dB", Protocol.ConvertLineTrim(9))
        ' &H7F is the highest command opcode and &H80 the lowest request opcode.
        Assert.True(Protocol.IsCommandOpcode(&H7F))
        Assert.False(Protocol.IsCommandOpcode(&H80))
        ' There are four identifiers per group, so 13 = 3 * 4 + 1 is group 3, index 1. Its channel
        ' number is (3 - 1) * 4 + 1 + 1 = 10, and channel 1 of group 2 builds 2 * 4 + 1 = 9.
        Assert.Equal(3, Protocol.GetGroupIndexFromChannelIdentifier(&HD))
        Assert.Equal(1, Protocol.GetChannelIndexFromChannelIdentifier(&HD))
        Assert.Equal(3, Protocol.GetChannelNumberFromIndexAndGroup(2, 1))
        Assert.Equal(2, Protocol.GetChannelNumberFromChannelIdentifier(&H5))
        Assert.Equal(10, Protocol.GetChannelNumberFromChannelIdentifier(&HD))
        Assert.Equal(9, Protocol.BuildChannelIdFromChannelAndGroup(1, 2))
        ' There are two assignments per channel: 1 and 2 give channel 1, and 3 gives channel 2.
        ' The odd assignment 3 is Input_1, the even 4 is Input_2, and 0 has no input and gives -1.
        Assert.Equal({1, 1, 2}, {Protocol.GetChannelNumberFromAssignment(1), Protocol.GetChannelNumberFromAssignment(2), Protocol.GetChannelNumberFromAssignment(3)})
        Assert.Equal(CType(-1, Protocol.eInputIDs), Protocol.GetInputFromAssignment(0))
        Assert.Equal(Protocol.eInputIDs.Input_1, Protocol.GetInputFromAssignment(3))
        Assert.Equal(Protocol.eInputIDs.Input_2, Protocol.GetInputFromAssignment(4))
        Assert.Equal(Protocol.eInputAssignments.Input1A, Protocol.GetAssigmentFromChannelAndInput(4, Protocol.eInputIDs.Input_1))
        Assert.Equal(Protocol.eInputAssignments.Input2B, Protocol.GetAssigmentFromChannelAndInput(5, Protocol.eInputIDs.Input_2))
        ' Assignment 9 is channel (9 + 1) \ 2 = 5, which is group 2, index 0. That makes
        ' identifier 2 * 4 + 0 = 8, while assignment 0 gives -1.
        Assert.Equal(0, Protocol.GetInputChannelIndexFromAssignment(9))
        Assert.Equal(2, Protocol.GetInputGroupIndexFromAssignment(9))
        Assert.Equal(5, Protocol.ConvertAssignmentToChannelNumber(9))
        Assert.Equal(-1, Protocol.ConvertAssignmentToChannelNumber(0))
        Assert.Equal(8, Protocol.GetChannelIDFromAssignment(9))
    End Sub

End Class

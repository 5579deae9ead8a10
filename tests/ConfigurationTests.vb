Imports System.IO
Imports System.Xml
Imports Jalvelin.Oasis
Imports Xunit

''' <summary>
''' Putting the class in the "Oasis" collection makes xUnit run its tests one at a time with the
''' other classes in that collection. Those classes share the static FTDI attachments, the console
''' serial and the files under the common application data folder.
''' </summary>
<Collection("Oasis")>
Public Class ConfigurationTests
    Implements IDisposable

    ''' <summary>
    ''' Write saves any file whose name starts with "Oasis_" into this folder. The simulation and
    ''' auto-exec tests depend on their files being picked up from here rather than from the temp
    ''' folder.
    ''' </summary>
    Private ReadOnly mConfigHome As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Jalvelin/Oasis")
    ''' <summary>
    ''' Holds every path a test writes so that Dispose can delete them. xUnit builds a new instance
    ''' for each test, so the list only ever holds one test's files.
    ''' </summary>
    Private ReadOnly mFiles As New List(Of String)

    ''' <summary>Channel 1 of a mic-line group and channel 4 of a line group, and every other
    ''' section the reader takes.</summary>
    Private Shared Function Configuration() As XElement
        ' A fresh element tree is built on each call. Each test can therefore remove, add or
        ' change nodes in its own copy without touching the copy used by any other test.
        Return _
        <device>
            <information><inGroupQty>3</inGroupQty></information>
            <inputGroup>
                <position>1</position><groupType>analogMicLine</groupType>
                <channel>
                    <number>1</number><swap>true</swap>
                    <modality><column1><mode>stereo</mode></column1><column2><mode>lr</mode></column2></modality>
                    <levelAdjust><column1><level>4</level></column1><column2><level>12</level><consumer>true</consumer></column2></levelAdjust>
                    <muteLocation><column1><mute>studio</mute></column1><column2><mute>micNoMute</mute></column2></muteLocation>
                    <logic><localLogicIO>2</localLogicIO><column1><ignoreCmds>true</ignoreCmds><extReady>false</extReady><timerEnable>true</timerEnable>
                        <noSS>false</noSS><extSS>true</extSS><multiSS>false</multiSS><faderStart>true</faderStart></column1></logic>
                    <input><column1><source>net</source><behavior>telco1</behavior></column1></input>
                </channel>
            </inputGroup>
            <inputGroup>
                <position>2</position><groupType>analogLine</groupType>
                <channel><number>4</number><swap>false</swap><levelAdjust><column1><level>15</level><consumer>false</consumer></column1></levelAdjust>
                    <input><column2><source>net</source><behavior>telco1</behavior></column2></input></channel>
            </inputGroup>
            <controlRoom><monitorMode>r</monitorMode><outputA>guest</outputA><outputB>host</outputB><operatorHP>defeat</operatorHP>
                <talkbackInt>true</talkbackInt><CueInMeter2>false</CueInMeter2></controlRoom>
            <studio><monitorMode>l</monitorMode><outputA>host</outputA><outputB>guest</outputB><remFader>true</remFader></studio>
            <external><inputs><extInput1>network</extInput1><extInput2>local</extInput2></inputs><outputs><usbSource>none</usbSource></outputs></external>
            <telco><offlineMix><autoFoldback>true</autoFoldback><OLPost>false</OLPost></offlineMix></telco>
            <programOut><modality><pgm1>mono</pgm1><pgm2>stereo</pgm2></modality><sampleRate><pgm1>48.0</pgm1><pgm2>44.1</pgm2></sampleRate></programOut>
        </device>
    End Function

    ''' <summary>The commands the configuration sends, in file order, each followed by its
    ''' read-back request.</summary>
    Private Shared ReadOnly Sent As Byte()() = {
        New Byte() {&H1, 3, 4, 1}, New Byte() {&H81, 2, 4}, New Byte() {&H3, 4, 4, 0, 1}, New Byte() {&H83, 3, 4, 0}, New Byte() {&H3, 4, 4, 1, 4}, New Byte() {&H83, 3, 4, 1},
        New Byte() {&H4, 3, 4, 4}, New Byte() {&H84, 2, 4}, New Byte() {&H5, 5, 4, 1, 12, 1}, New Byte() {&H85, 3, 4, 1},
        New Byte() {&H6, 4, 4, 0, 1}, New Byte() {&H86, 3, 4, 0}, New Byte() {&H6, 4, 4, 1, 3}, New Byte() {&H86, 3, 4, 1}, New Byte() {&H7, 3, 4, 1}, New Byte() {&H87, 2, 4},
        New Byte() {&H8, 4, 4, 0, 85}, New Byte() {&H88, 3, 4, 0}, New Byte() {&H2, 5, 4, 0, 1, 1}, New Byte() {&H82, 3, 4, 0},
        New Byte() {&H1, 3, 11, 0}, New Byte() {&H81, 2, 11}, New Byte() {&H5, 5, 11, 0, 15, 0}, New Byte() {&H85, 3, 11, 0}, New Byte() {&H2, 5, 11, 1, 1, 1}, New Byte() {&H82, 3, 11, 1},
        New Byte() {&H9, 3, 7, 41}, New Byte() {&H89, 1}, New Byte() {&HA, 4, 2, 6, 1}, New Byte() {&H8A, 1}, New Byte() {&HB, 3, 0, 1}, New Byte() {&H8B, 1},
        New Byte() {&HC, 2, 1}, New Byte() {&H8C, 1}, New Byte() {&H10, 3, 0, 1}, New Byte() {&H90, 1}, New Byte() {&HE, 3, 1, 0}, New Byte() {&H8E, 1}}

    ''' <summary>
    ''' Picks the folder from the name prefix, saves the element there and registers the path for
    ''' deletion. Saving under a name that already exists overwrites the file; the simulation test
    ''' relies on this to trigger a replay.
    ''' </summary>
    Private Function Write(ByVal name As String, ByVal content As XElement) As String
        Dim file As String = Path.Combine(If(name.StartsWith("Oasis_"), mConfigHome, Path.GetTempPath()), name)
        content.Save(file)
        mFiles.Add(file)
        Return file
    End Function

    ''' <summary>
    ''' Runs one complete configuration and compares it with Sent. It then runs two damaged copies
    ''' and checks that each one stops with an error and a failed operation.
    ''' </summary>
    <Fact>
    Public Sub RunsEachSettingAsItsCommandWithItsReadBack()
        Using run As New OasisRun()
            run.WaitForState()
            ' Clearing after the start-up traffic leaves Sent() holding only the configuration's
            ' messages. The exact comparison on the next lines needs this.
            run.Console.Clear()
            run.Oasis.ExecuteOasisConfig(Write("config.xml", Configuration()))
            ' Assert.Equal compares the sequences element by element. The order of the messages
            ' and every byte in them must therefore match, including each read-back request that
            ' follows its command.
            Assert.Equal(Sent, run.Console.Sent())
            ' A successful run adds exactly one eExec to Operations.
            Assert.Equal({Oasis.ConfigOperationType.eExec}, run.Operations)
            ' Responses are not cleared after start-up, so the count includes earlier replies.
            ' Waiting here keeps this run's late replies from overlapping the next step.
            OasisRun.WaitFor(Function() run.Responses().Where(Function(r) r.Opcode = Protocol.eOpcodes.SRR_DigitalOutputSampleRate).Count() = 2)

            ' A channel whose mute location has no mute entry stops the run.
            Dim broken As XElement = Configuration()
            ' Only channel 1 has a muteLocation element, so only its column 1 mute is removed. Its
            ' swap, two modes, mic level and line level have already gone out with their
            ' read-backs. That makes the first ten messages of Sent, and nothing of the mute is
            ' sent.
            broken.<inputGroup>.<channel>.<muteLocation>.<column1>.<mute>.Remove()
            run.Console.Clear()
            run.Oasis.ExecuteOasisConfig(Write("broken.xml", broken))
            Assert.Equal(Sent.Take(10), run.Console.Sent())
            ' Comparing with a one-element array also shows that the successful first run reported
            ' no error.
            Assert.Equal({"Mute entry missing for column 1 on channel 1"}, run.Errors)
            Assert.Equal(Oasis.ConfigOperationType.eFailed, run.Operations.Last())

            ' So does an entry that can't be read, here a missing group count.
            Dim unreadable As XElement = Configuration()
            ' Without the group count, reading fails before any channel is processed. That is why
            ' nothing at all is sent.
            unreadable.<information>.<inGroupQty>.Remove()
            run.Console.Clear()
            run.Oasis.ExecuteOasisConfig(Write("unreadable.xml", unreadable))
            Assert.Empty(run.Console.Sent())
            ' Only the fixed start of the message is checked; whatever text follows it is not.
            Assert.StartsWith("Input group or channel entry not readable", run.Errors.Last())
            Assert.Equal(Oasis.ConfigOperationType.eFailed, run.Operations.Last())
        End Using
    End Sub

    ''' <summary>
    ''' Runs the configuration, saves the console's state to a file, then runs that file back. Every
    ''' original setting must reappear among the commands it sends.
    ''' </summary>
    <Fact>
    Public Sub SavedStateRunsBackAsTheSameSettings()
        Using run As New OasisRun()
            run.WaitForState()
            run.Oasis.ExecuteOasisConfig(Write("config.xml", Configuration()))
            ' The last reply being the sample-rate read-back means the configuration's final
            ' request has been answered. Only then does the saved state include it.
            OasisRun.WaitFor(Function() run.Responses().Last().Opcode = Protocol.eOpcodes.SRR_DigitalOutputSampleRate)
            ' The save target starts as an empty device element. Write also registers it for
            ' deletion.
            Dim saved As String = Write("saved.xml", <device/>)
            run.Oasis.SaveOasisState(saved)
            ' Saving completes in the background, so the test waits for eSave before loading the
            ' file.
            OasisRun.WaitFor(Function() run.Operations.Contains(Oasis.ConfigOperationType.eSave))

            Dim doc As New XmlDocument
            doc.Load(saved)
            Assert.Equal("3", doc.SelectSingleNode("device/information/inGroupQty").InnerText)
            Assert.Equal(OasisRun.Serial, doc.SelectSingleNode("device/information/serialNumber").InnerText)
            ' The saved file describes the console, not the configuration. It has three group
            ' entries but eight channels, the four in each fitted group, although the
            ' configuration names only two channels.
            Assert.Equal(3, doc.SelectNodes("device/inputGroup").Count)
            Assert.Equal(8, doc.SelectNodes("device/inputGroup/channel").Count)
            Assert.Equal("analogMicLine", doc.SelectSingleNode("device/inputGroup[position=1]/groupType").InnerText)
            Assert.Equal("true", doc.SelectSingleNode("device/inputGroup[position=1]/channel[number=1]/swap").InnerText)
            Assert.Equal("defeat", doc.SelectSingleNode("device/controlRoom/operatorHP").InnerText)
            ' The permission report comes from the console's reply; the configuration that was run
            ' has no permission section.
            Assert.Equal("false", doc.SelectSingleNode("device/permissionReport/telco").InnerText)
            ' These sections are only checked for presence, not for their values.
            For Each section In {"studio/remFader", "external/outputs/usbSource", "telco/offlineMix/OLPost", "programOut/sampleRate/pgm1", "permissionReport/vistaMax", "meterTimer/timer"}
                Assert.NotNull(doc.SelectSingleNode("device/" & section))
            Next

            run.Console.Clear()
            run.Oasis.ExecuteOasisConfig(saved)
            ' IsCommandOpcode keeps the settings and drops the read-back requests. In Sent every
            ' read-back opcode has its high bit set.
            Dim resent = run.Console.Sent().Where(Function(m) Protocol.IsCommandOpcode(m(0))).ToList()
            ' Each command of the original run must appear somewhere in the replayed file's
            ' commands. Their order is not checked here.
            For Each setting In Sent.Where(Function(m) Protocol.IsCommandOpcode(m(0)))
                Assert.Contains(setting, resent)
            Next
            ' Every fitted channel is set: swap, two modes, two levels, two mutes, local logic,
            ' two logic columns and two inputs, then the six console-wide commands.
            Assert.Equal(8 * 12 + 6, resent.Count)
            ' Running the saved file succeeds in the same way as the hand-written one.
            Assert.Equal(Oasis.ConfigOperationType.eExec, run.Operations.Last())
        End Using
    End Sub

    <Fact>
    Public Sub SimulationAnswersTheProductFoldersConfiguration()
        Dim simulation As XElement = Configuration()
        ' The simulation answers its permission reply from this section, which the plain
        ' configuration lacks.
        simulation.AddFirst(<permissionReport><telco>true</telco><digitalInputs>false</digitalInputs><vistaMax>basic</vistaMax></permissionReport>)
        Write("Oasis_Simulation.xml", simulation)
        ' No console is attached, so every reply must come from the simulation file.
        Using run As New OasisRun(attach:=False)
            run.Oasis.SimulationActive = False
            ' No wait follows. The replies are read right after SimulationActive becomes True, and
            ' the test expects all of them to be there.
            run.Oasis.SimulationActive = True
            Dim replies = run.Responses()
            ' The first two replies come from the permission and information sections. The group
            ' types then give the inventory: analogMicLine reads as MicPre, analogLine as Analog,
            ' and the third group, which has no entry, as NotInstalled.
            Dim permissions = Assert.IsType(Of SResp_PermissionMap)(replies(0))
            Assert.True(permissions.TelcoEnable)
            Assert.Equal(Protocol.eVistaMaxPermissions.Basic, permissions.VistaMax)
            Dim inventory = Assert.IsType(Of SResp_SystemInventoryStatus)(replies(1))
            Assert.Equal(Protocol.eFrameSize.ThreeGroups, inventory.FrameSize)
            Assert.Equal({Protocol.eAssemblies.MicPre, Protocol.eAssemblies.Analog, Protocol.eAssemblies.NotInstalled}, {inventory.AudioAssy_1, inventory.AudioAssy_2, inventory.AudioAssy_3})
            ' One reply per command, each the read-back of what the command set.
            Dim commands = Sent.Where(Function(m) Protocol.IsCommandOpcode(m(0))).ToList()
            ' After the first two replies, each reply's opcode is its command's opcode Or &H80, in
            ' command order. For example, swap &H1 is answered by &H81.
            Assert.Equal(commands.Select(Function(m) CInt(m(0)) Or &H80), replies.Skip(2).Select(Function(r) CInt(r.Opcode)))
            Dim swap = Assert.IsType(Of SResp_AudioInputControl_Swap)(replies(2))
            ' Channel 1 of group 1 is identifier 4. The protocol tests build identifier 9 for
            ' channel 1 of group 2 and read 13 as group 3, index 1, which gives four identifiers
            ' per group.
            Assert.Equal(CByte(4), swap.ChannelId)
            Assert.True(swap.Swap)
            ' Replies(6) is the fifth command, after swap, two modes and mic level. Column 2 of
            ' channel 1 has level 12 and consumer true, which arrive as input 1.
            Dim lineLevel = Assert.IsType(Of SResp_AudioInputControl_LineLevel)(replies(6))
            Assert.Equal({4, 1, 12}, {lineLevel.ChannelId, CInt(lineLevel.InputId), lineLevel.GainTrim})
            ' Channel 1 sends ten commands and the group 2 channel sends three, so the control
            ' room command is the fourteenth. Adding the two leading replies puts its answer at
            ' index 15.
            Dim controlRoom = Assert.IsType(Of SResp_ControlRoom_MonitorControl)(replies(15))
            Assert.Equal(Protocol.eHeadphonesAutoCue.Defeat, controlRoom.AutoCue)
            Assert.Equal(Protocol.eMonitorOutputs.Host, controlRoom.OutputControl_B)
            ' While simulating, nothing goes to the attached console.
            Assert.Empty(run.Console.Sent())

            ' A change to the file replays it.
            simulation.<inputGroup>.<channel>.<swap>.First().Value = "false"
            ' Overwriting the file with the first swap set to false makes the simulation replay
            ' the whole file.
            Write("Oasis_Simulation.xml", simulation)
            ' A count of twice the first batch means every reply, including permission and
            ' inventory, came again. The swap reply is therefore at the same offset, 2, in the
            ' second batch.
            OasisRun.WaitFor(Function() run.Responses().Count = 2 * replies.Count)
            Assert.False(CType(run.Responses()(replies.Count + 2), SResp_AudioInputControl_Swap).Swap)
        End Using
    End Sub

    <Fact>
    Public Sub AutoExecFileRunsTheConfigurationItNames()
        ' With autoExecute on, the run watches for the auto-exec file in the product folder.
        Using run As New OasisRun(autoExecute:=True)
            run.WaitForState()
            run.Console.Clear()
            Dim autoExec As String = Path.Combine(mConfigHome, "Oasis_AutoExec.txt")
            ' This file is written with File.WriteAllText rather than Write, so it has to be
            ' registered for deletion by hand.
            mFiles.Add(autoExec)
            ' The configuration itself goes to the temp folder. The auto-exec file holds its path
            ' followed by a line feed.
            File.WriteAllText(autoExec, Write("config.xml", Configuration()) & vbLf)
            OasisRun.WaitFor(Function() run.Operations.Count = 2)
            ' An auto-executed run records eStarted before eExec and sends exactly what a direct
            ' run sends.
            Assert.Equal({Oasis.ConfigOperationType.eStarted, Oasis.ConfigOperationType.eExec}, run.Operations)
            Assert.Equal(Sent, run.Console.Sent())
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete throws nothing for a path that no longer exists.
        mFiles.ForEach(AddressOf File.Delete)
    End Sub

End Class

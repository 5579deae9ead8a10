Imports System.IO
Imports FTD2XX_NET
Imports Jalvelin.Common
Imports Jalvelin.Oasis
Imports Xunit

<Collection("Oasis")>
Public Class OasisTests

    <Fact>
    Public Sub FindsAConsoleRequestsItsStateAndSeesItPulled()
        ' A non-console device is attached first. The run must still find the console, and the
        ' finally block detaches the extra device whatever happens.
        FTDI.Attach("A1OTHER", "not a console", Function(b) Nothing)
        Try
            Using run As New OasisRun()
                run.WaitForState()
                Dim sent = run.Console.Sent()
                Assert.Equal(New Byte() {&HA3, 1}, sent(0))
                Assert.Equal(New Byte() {&HA8, 1}, sent(1))
                ' Two fitted input groups of four channels, 12 requests each, then 10 others.
                Assert.Equal(1 + 96 + 10, sent.Count)
                Assert.Equal(New Byte() {&H84, 2, 4}, sent.First(Function(m) m(0) = &H84))
                ' Swap read-backs cover identifiers 4 to 11 in order, which are the eight channels
                ' of the two fitted groups.
                Assert.Equal(Enumerable.Range(4, 8).Select(Function(i) CByte(i)), sent.Where(Function(m) m(0) = &H81).Select(Function(m) m(2)))
                Assert.Equal(New Byte() {&HA7, 1}, sent.Last())
                Assert.Equal(sent.Count, run.Responses().Count)
                Assert.Equal(Protocol.eFrameSize.ThreeGroups, run.Oasis.Inventory.FrameSize)
                Assert.Equal(Protocol.eAssemblies.MicPre, run.Oasis.Inventory(0))
                Assert.Equal(Protocol.eAssemblies.Analog, run.Oasis.Inventory(1))
                Assert.Equal(OasisRun.Serial, run.Oasis.SerialNumber)

                ' After Close, a new Oasis finds the console that is still plugged in.
                run.Oasis.Close()
                Using again As New OasisRun(attach:=False)
                    ' Connection events are recorded as the serial followed by True or False.
                    ' Detaching the device produces the False entry and clears the serial number.
                    OasisRun.WaitFor(Function() again.Connections.Contains(OasisRun.Serial & " True"))
                    FTDI.Detach(OasisRun.Serial)
                    OasisRun.WaitFor(Function() again.Connections.Contains(OasisRun.Serial & " False"))
                    Assert.Equal("", again.Oasis.SerialNumber)
                End Using
                ' The first run recorded only its own connect, so it reported no events after
                ' Close.
                Assert.Equal({OasisRun.Serial & " True"}, run.Connections)
            End Using
        Finally
            FTDI.Detach("A1OTHER")
        End Try
    End Sub

    <Fact>
    Public Sub CommandIsFollowedByItsReadBackAndTheReplyIsReported()
        Using run As New OasisRun(attach:=False)
            ' Without a console, nothing is sent.
            run.Oasis.ExecuteOasisCommand(New SReq_PermissionMap)
            FTDI.Attach(OasisRun.Serial, "console", AddressOf run.Console.Answer)
            run.WaitForState()
            run.Console.Clear()
            ' Clearing the replies makes a count of one mean only the swap's read-back.
            run.ClearResponses()
            run.Oasis.ExecuteOasisCommand(New CMD_AudioInputControl_Swap With {.ChannelID = 5, .Swap = True})
            OasisRun.WaitFor(Function() run.Responses().Count = 1)
            ' Each command is sent together with its read-back request for the same channel.
            Assert.Equal({New Byte() {&H1, 3, 5, 1}, New Byte() {&H81, 2, 5}}, run.Console.Sent())
            Dim reply = Assert.IsType(Of SResp_AudioInputControl_Swap)(run.Responses()(0))
            Assert.Equal(CByte(5), reply.ChannelId)
            Assert.True(reply.Swap)
        End Using
    End Sub

    <Fact>
    Public Sub ProtocolLogHoldsEachSendAndRecv()
        Dim logFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Jalvelin/Oasis/ProtocolLog.txt")
        Try
            Using run As New OasisRun(logProtocol:=True)
                run.WaitForState()
                ' A reply is reported before it is logged.
                OasisRun.WaitFor(Function() File.ReadAllText(logFile).Contains("Recv -> a7 "))
            End Using
            Dim lines = File.ReadAllLines(logFile)
            Assert.Equal("Protocol Log for " & OasisRun.Serial, lines(0))
            ' Each logged line is "Send -> " or "Recv -> " followed by lowercase hex bytes, each
            ' followed by a space.
            Assert.Equal("Send -> a3 01 ", lines(1))
            Assert.Contains("Recv -> a3 0d 01 00 01 01 01 01 02 00 00 00 00 7e ", lines)
            Assert.Equal("Recv -> a7 0c 00 00 00 00 00 00 00 00 00 00 7e ", lines.Last())
            ' One header line, then one send line and one receive line for each of the 107
            ' start-up requests.
            Assert.Equal(1 + 2 * 107, lines.Length)

            ' Two connections log into the one file, and closing the first leaves the second
            ' receiving.
            FTDI.Attach("B1ONE", "one", Function(b) Nothing)
            FTDI.Attach("B1TWO", "two", AddressOf New TestConsole().Answer)
            Dim replies As New Concurrent.ConcurrentQueue(Of Byte())
            ' Both connections log to the same file, each writing its own header when it opens.
            Dim one As New CFtdi("B1ONE", True), two As New CFtdi("B1TWO", True)
            AddHandler two.ProtocolEvent, Sub(sender, e) replies.Enqueue(e.MsgBuffer)
            one.SendProtocolMessage(New Byte() {&HA8, 1})
            one.Close()
            ' Closing the first connection must not stop the second from receiving: both requests
            ' get replies.
            For Each count In {1, 2}
                two.SendProtocolMessage(New Byte() {&HA8, 1})
                OasisRun.WaitFor(Function() replies.Count = count)
            Next
            two.Close()
            ' Both headers come before any send, because both connections were opened before
            ' anything was sent.
            Assert.Equal({"Protocol Log for B1ONE", "Protocol Log for B1TWO", "Send -> a8 01 ", "Send -> a8 01 "}, File.ReadAllLines(logFile).Take(4))
        Finally
            FTDI.Detach("B1ONE")
            FTDI.Detach("B1TWO")
            File.Delete(logFile)
        End Try
    End Sub

    <Fact>
    Public Sub RecoversFromBytesThatDoNotFrame()
        ' The port is reopened while the bytes after the bad ones, a reply, are still being read
        ' and logged.
        Using run As New OasisRun(logProtocol:=True, attach:=False)
            ' Only requests with opcode &HA6 get five extra bytes ahead of the real answer. Those
            ' bytes do not frame as a message.
            FTDI.Attach(OasisRun.Serial, "console", Function(b) If(b(0) = &HA6, New Byte() {&H55, 3, 1, 2, &H7E}.Concat(run.Console.Answer(b)).ToArray(), run.Console.Answer(b)))
            run.WaitForState()
            Dim before = run.Oasis.Device
            run.Oasis.ExecuteOasisCommand(New SReq_LoopbackStatus)
            ' Recovery replaces the Device object, so waiting for a new instance means the port
            ' has been reopened.
            OasisRun.WaitFor(Function() run.Oasis.Device IsNot before)
            run.ClearResponses()
            ' Requests spread over a few seconds all come back through the reopened port.
            For i As Integer = 1 To 12
                run.Oasis.ExecuteOasisCommand(New SReq_PermissionMap)
                Threading.Thread.Sleep(250)
            Next
            OasisRun.WaitFor(Function() run.Responses().Count = 12, 5000)
            Assert.All(run.Responses(), Sub(r) Assert.IsType(Of SResp_PermissionMap)(r))
        End Using
        ' The log file is left behind by this run, so it is removed here.
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Jalvelin/Oasis/ProtocolLog.txt"))
    End Sub

End Class

Public Class InventoryTests

    <Fact>
    Public Sub RevisionsShowADashForAbsentAssemblies()
        Dim inventory As New Oasis_Inventory
        ' Only the listed assemblies are set. AudioAssy_2 keeps its default, and the frame has two
        ' groups.
        inventory.Update(New SResp_SystemInventoryStatus With {.FrameSize = Protocol.eFrameSize.TwoGroups, .ControlPanel = Protocol.eAssemblies.NotInstalled,
            .Meter = Protocol.eAssemblies.Analog, .AudioAssy_1 = Protocol.eAssemblies.MicPre, .AudioAssy_3 = Protocol.eAssemblies.USB,
            .LogicAssy_1 = Protocol.eAssemblies.Analog, .LogicAssy_2 = Protocol.eAssemblies.Analog, .LogicAssy_3 = Protocol.eAssemblies.Analog})
        inventory.SetRevisions(New SResp_SystemFirmware With {.Main = "C"c, .ControlPanel = "D"c, .Meter = "E"c,
            .AudioAssy_1 = "F"c, .AudioAssy_2 = "G"c, .AudioAssy_3 = "H"c, .LogicAssy_1 = "I"c, .LogicAssy_2 = "J"c, .LogicAssy_3 = "K"c})
        Assert.Equal("C"c, inventory.MainFirmware)
        ' The control panel is NotInstalled, so its revision D shows as a dash.
        Assert.Equal("-"c, inventory.ControlPanelFirmware)
        Assert.Equal("E"c, inventory.MeterFirmware)
        ' A two-group frame has no third group, whatever the reply says.
        Assert.Equal("F,-,-", inventory.AudioFirmware)
        ' LogicAssy_3 is Analog, but the two-group frame still makes it a dash.
        Assert.Equal("I,J,-", inventory.LogicFirmware)
        ' The third audio assembly reads as NotInstalled despite USB in the reply.
        Assert.Equal(Protocol.eAssemblies.NotInstalled, inventory(2))

        ' The revisions from the earlier SetRevisions are kept. Only the fitted assemblies change,
        ' so H and K now show and the first two groups become dashes.
        inventory.Update(New SResp_SystemInventoryStatus With {.FrameSize = Protocol.eFrameSize.ThreeGroups, .AudioAssy_3 = Protocol.eAssemblies.USB, .LogicAssy_3 = Protocol.eAssemblies.Analog})
        Assert.Equal("-,-,H", inventory.AudioFirmware)
        Assert.Equal("-,-,K", inventory.LogicFirmware)
    End Sub

End Class

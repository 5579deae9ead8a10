Imports System.Collections.Concurrent
Imports System.IO
Imports FTD2XX_NET
Imports Ionic.Zip
Imports Jalvelin.Common
Imports Jalvelin.Oasis
Imports Xunit

''' <summary>
''' Shares the "Oasis" collection, so it never runs alongside the other console tests that attach
''' the same serial.
''' </summary>
<Collection("Oasis")>
Public Class FirmwareTests
    Implements IDisposable

    ''' <summary>
    ''' Written by WritePackage, overwritten with text at the end of the first test, and deleted by
    ''' Dispose.
    ''' </summary>
    Private ReadOnly mPackage As String = Path.Combine(Path.GetTempPath(), "firmware-test.zip")

    ''' <summary>
    ''' Each image is the ASCII text "image of " followed by the name. For example, "channel" gives
    ''' 16 bytes, so its page is padded with 512 bytes of &amp;HFF to reach 528.
    ''' </summary>
    Private Shared Function Image(ByVal name As String) As Byte()
        Return Text.Encoding.ASCII.GetBytes("image of " & name)
    End Function

    ''' <summary>A package whose main image is Intel HEX (bytes 1 to 16) and the others binary.</summary>
    Private Sub WritePackage()
        Dim payload = <payload>
                          <main><main>main.hex</main><channel>channel.bin</channel><controlRoom>controlRoom.bin</controlRoom><studio>studio.bin</studio><mixMinus>mixMinus.bin</mixMinus></main>
                          <audioInput><usb>usb.bin</usb></audioInput>
                          <logicInput><logic>logic.bin</logic></logicInput>
                          <controlSurface><control>control.bin</control></controlSurface>
                          <meters><meter>meter.bin</meter></meters>
                      </payload>
        Using zip As New ZipFile()
            zip.AddEntry("Firmware Payload.xml", payload.ToString())
            ' Intel HEX with one data record of sixteen bytes, 00 to 0F, at address 0, followed by
            ' the end-of-file record.
            zip.AddEntry("main/main.hex", ":10000000000102030405060708090A0B0C0D0E0F78" & vbLf & ":00000001FF" & vbLf)
            For Each entry In {"main/channel", "main/controlRoom", "main/studio", "main/mixMinus", "audioInput/usb", "logicInput/logic", "controlSurface/control", "meters/meter"}
                zip.AddEntry(entry & ".bin", Image(Path.GetFileName(entry)))
            Next
            zip.Save(mPackage)
        End Using
    End Sub

    <Fact>
    Public Sub FlashesEachImageToTheBoardsTheInventoryReports()
        WritePackage()
        Dim package As New FirmwarePackage(mPackage)
        Assert.True(package.Valid)
        Assert.Equal("main.hex", package.Main.Filename)
        Assert.Equal("logic.bin", package.Logic.Filename)
        ' The indexer keyed by file identifier returns the same object as the named property.
        Assert.Same(package.Logic, package(FirmwareFile.FileIdentifiers.eLogic))
        Dim progress As New ConcurrentQueue(Of String)
        ' Each progress line is the file name, the event identifier and the description. The name
        ' is empty when no file is passed, as on the final AllComplete line.
        AddHandler package.FileProgress, Sub(ByRef file As FirmwareFile, e As FPGAUpdateEventArgs) progress.Enqueue(If(file Is Nothing, "", file.Filename) & " " & e.EId.ToString() & " " & e.Description)

        ' Boards are keyed by their two selection bytes; a status request is answered as ready.
        Dim boards As New ConcurrentDictionary(Of Integer, List(Of Byte))
        ' Holds the selection of the last update chunk. The status reply echoes it, so it is
        ' shared across calls of the answering function.
        Dim selection As Integer
        Using run As New OasisRun(attach:=False)
            ' Group 1 holds an audio card with its logic card; groups 2 and 3 are empty.
            run.Console.Inventory = {1, 0, 1, 1, 4, 1, 0, 0, 0, 0}
            FTDI.Attach(OasisRun.Serial, "console",
                Function(m)
                    Dim reply As Byte() = run.Console.Answer(m)
                    If m(0) = Protocol.eOpcodes.AOC_FPGA_Update Then
                        ' An update message is read in six-byte chunks. In each chunk, bytes 2 and
                        ' 3 form the selection, low byte first, and byte 5 is appended to that
                        ' board's list.
                        For i As Integer = 0 To m.Length - 6 Step 6
                            selection = m(i + 2) Or (CInt(m(i + 3)) << 8)
                            boards.GetOrAdd(selection, Function(k) New List(Of Byte)).Add(m(i + 5))
                        Next
                    ElseIf m(0) = Protocol.eOpcodes.SRR_FPGAUpdateStatus Then
                        reply = {&HA2, 6, CByte(selection And 255), CByte(selection >> 8), &H80, 0, &H7E}
                    End If
                    Return reply
                End Function)
            run.WaitForState()
            Dim updater As New CFPGAUpdate(run.Oasis.Device)
            ' Before anything has been flashed, Reset reports BOARD_NOT_PROGRAMMED.
            Assert.Equal(eFPGAErrors.BOARD_NOT_PROGRAMMED, updater.Reset())

            run.Oasis.UpdateFirmware(package)
            ' Flashing runs in the background, so the test waits up to 60000 ms for the final
            ' progress line.
            OasisRun.WaitFor(Function() progress.Any(Function(p) p.EndsWith("Finished all files")), 60000)
            Dim completed = progress.Where(Function(p) p.Contains(" Complete ")).Select(Function(p) p.Split(" "c)(0))
            ' Images complete in this fixed order. It differs from the payload order: logic.bin
            ' comes before usb.bin even though the audioInput section is listed first.
            Assert.Equal({"main.hex", "channel.bin", "controlRoom.bin", "studio.bin", "mixMinus.bin", "logic.bin", "usb.bin", "control.bin", "meter.bin"}, completed)
            Assert.Equal(" AllComplete Finished all files", progress.Last())

            ' Each page goes out as LOAD_BUFFER_1 (0x84), three address bytes and the image.
            Dim pageOf = Function(board As Integer, data As Byte()) BitConverter.ToString(boards(board).ToArray()).Contains(BitConverter.ToString(New Byte() {&H84, 0, 0, 0}.Concat(data).ToArray()))
            ' The main image reaches board 1 as the decoded HEX data, sixteen bytes from 0 to 15,
            ' not as the text of the file.
            Assert.True(pageOf(1, Enumerable.Range(0, 16).Select(Function(b) CByte(b)).ToArray()))
            ' On the Atmel layout a padded page is then programmed (0x83) at its 528-byte page
            ' number: the images start 135168 bytes, 256 pages, apart.
            For Each part In {("channel", 64), ("controlRoom", 68), ("studio", 72), ("mixMinus", 76)}
                ' Each check includes the padded image directly followed by the program command,
                ' so the two must be adjacent in the board's bytes.
                Assert.True(pageOf(1, Image(part.Item1).Concat(Enumerable.Repeat(CByte(&HFF), 528 - Image(part.Item1).Length)).Concat(New Byte() {&H83, part.Item2, 0, 0}).ToArray()))
            Next
            ' Logic and USB images go to boards chosen by the second selection byte, hence the
            ' shift by 8. Control and meter images use the first byte.
            Assert.True(pageOf(Protocol.eDeviceSelect_2.LogicFPGA_1 << 8, Image("logic")))
            Assert.True(pageOf(Protocol.eDeviceSelect_2.AudioFPGA_1 << 8, Image("usb")))
            Assert.True(pageOf(Protocol.eDeviceSelect_1.ControlSurfaceFPGA, Image("control")))
            Assert.True(pageOf(Protocol.eDeviceSelect_1.MeterTimerFPGA, Image("meter")))
            ' Exactly these six selections received update bytes, and no others.
            Assert.Equal({0, 1, 2, 4, &H100, &H800}, boards.Keys.OrderBy(Function(k) k))

            run.Console.Clear()
            ' Once programmed, Reset returns NO_ERR and sends a single message.
            Assert.Equal(eFPGAErrors.NO_ERR, updater.Reset())
            Assert.Equal({New Byte() {&H46, 3, &H19, 0}}, run.Console.Sent())

            ' With erasing on, a 16 Mbit flash erases (0x50) from the block of the offset: block 2
            ' of eight 528-byte pages.
            boards.Clear()
            updater.SegmentSize = 1
            updater.StartUpdate(eBoardSelect_1.MainSPI, 0, eChipType.FLASH_16MB, New MemoryStream(Image("main")), 2 * 8 * 528)
            ' Nine completions come from the package, so the tenth is this direct update.
            OasisRun.WaitFor(Function() progress.Where(Function(p) p.Contains(" Complete ")).Count() = 10)
            Assert.Contains("50-00-40-00", BitConverter.ToString(boards(1).ToArray()))
        End Using

        File.WriteAllText(mPackage, "not a zip")
        ' Text that is not a zip gives an invalid package rather than an exception.
        Assert.False(New FirmwarePackage(mPackage).Valid)
    End Sub

    <Fact>
    Public Sub UpdateRefusesAFlashTheBoardDoesNotCarry()
        ' The serial is never attached.
        Dim updater As New CFPGAUpdate(New CFtdi("Z0NONE", False))
        ' Each board and chip pairing is refused with INVALID_BOARD_CHIP_ERR, even though nothing
        ' answers under the serial.
        Assert.Equal(eFPGAErrors.INVALID_BOARD_CHIP_ERR, updater.StartUpdate(eBoardSelect_1.ControlSurface, 0, eChipType.FLASH_16MB, New MemoryStream(), 0))
        Assert.Equal(eFPGAErrors.INVALID_BOARD_CHIP_ERR, updater.StartUpdate(eBoardSelect_1.Meter, 0, eChipType.FLASH_32MB_Atmel, New MemoryStream(), 0))
        Assert.Equal(eFPGAErrors.INVALID_BOARD_CHIP_ERR, updater.StartUpdate(eBoardSelect_1.MainSPI, 0, eChipType.FLASH_2MB, New MemoryStream(), 0))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the package, whether it is the zip or the overwriting text.
        File.Delete(mPackage)
    End Sub

End Class

Imports System.Collections.Concurrent
Imports System.Threading
Imports FTD2XX_NET
Imports Jalvelin.Oasis
Imports Xunit

<CollectionDefinition("Oasis", DisableParallelization:=True)>
Public Class OasisCollection
End Class

''' <summary>
''' Plays a console on the FTDI stand-in: it records each message it is sent, and answers each
''' status request with a reply of the length and opcode that its SResp_ class expects, ending in
''' the frame end 0x7E. The reply holds the fields of the last command that set them, else the
''' channel and input of the request.
''' </summary>
Public Class TestConsole
    Private ReadOnly mSent As New List(Of Byte())
    ''' <summary>Bytes 2 to 11 of the inventory reply: frame size, main flash, control panel,
    ''' meter, then audio and logic of groups 1 to 3.</summary>
    Public Inventory As Byte() = {1, 0, 1, 1, 1, 1, 2, 0, 0, 0}

    Public Function Answer(ByVal message As Byte()) As Byte()
        SyncLock mSent
            mSent.Add(message)
            If Protocol.IsCommandOpcode(message(0)) Then Return Nothing
            Dim count As Byte = StatusResponse.GetResponseObjectFromOpcode(New Byte() {message(0), 0}).ByteCount
            Dim reply(count) As Byte
            reply(0) = message(0)
            reply(1) = count
            Dim setting As Byte() = mSent.LastOrDefault(Function(m) m(0) = (message(0) And &H7F) AndAlso m.Skip(2).Take(message.Length - 2).SequenceEqual(message.Skip(2)))
            Dim source As Byte() = If(setting, message)
            Array.Copy(source, 2, reply, 2, Math.Min(source.Length - 2, count - 2))
            If message(0) = Protocol.eOpcodes.SRR_SystemInventoryStatus Then Inventory.CopyTo(reply, 2)
            reply(count) = &H7E
            Return reply
        End SyncLock
    End Function

    Public Function Sent() As List(Of Byte())
        SyncLock mSent
            Return mSent.ToList()
        End SyncLock
    End Function

    Public Sub Clear()
        SyncLock mSent
            mSent.Clear()
        End SyncLock
    End Sub
End Class

''' <summary>
''' An Oasis as a user's program runs it, with what its events report, and a console attached
''' under Serial.
''' </summary>
Public Class OasisRun
    Implements IDisposable
    Public Const Serial As String = "Z0TEST"
    Public ReadOnly Console As New TestConsole
    Public ReadOnly Oasis As Oasis
    Private ReadOnly mResponses As New ConcurrentQueue(Of StatusResponse)
    Public ReadOnly Connections As New ConcurrentQueue(Of String)
    Public ReadOnly Errors As New ConcurrentQueue(Of String)
    Public ReadOnly Operations As New ConcurrentQueue(Of Oasis.ConfigOperationType)

    Public Sub New(Optional ByVal logProtocol As Boolean = False, Optional ByVal autoExecute As Boolean = False, Optional ByVal attach As Boolean = True)
        Oasis = New Oasis(logProtocol, autoExecute)
        AddHandler Oasis.OasisResponseEvent, Sub(ByRef m As StatusResponse) mResponses.Enqueue(m)
        AddHandler Oasis.OasisConnectionEvent, Sub(ByRef s As String, c As Boolean) Connections.Enqueue(s & " " & c)
        AddHandler Oasis.OasisError, Sub(sender, title, text) Errors.Enqueue(text)
        AddHandler Oasis.OasisConfigFileOperationStatus, Sub(sender, op) Operations.Enqueue(op)
        Oasis.Init()
        If attach Then FTDI.Attach(Serial, "console", AddressOf Console.Answer)
    End Sub

    Public Function Responses() As List(Of StatusResponse)
        Return mResponses.ToList()
    End Function

    Public Sub ClearResponses()
        mResponses.Clear()
    End Sub

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal milliseconds As Integer = 20000)
        Assert.True(SpinWait.SpinUntil(condition, milliseconds))
    End Sub

    ''' <summary>Waits until the state requested after a connect has come back, the firmware
    ''' reply last.</summary>
    Public Sub WaitForState()
        WaitFor(Function() Responses().Any(Function(r) r.Opcode = Protocol.eOpcodes.SRR_SystemFirmware))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Oasis.Close()
        FTDI.Detach(Serial)
    End Sub
End Class

' Root of the message classes. It declares the opcode and byte count that each message reports,
' and shared helpers that convert between packed channel identifiers, 1-based channel numbers and
' input assignments, and that format gain and trim readings as text. A channel identifier packs a
' group index in bits 2–3 and a channel index in bits 0–1. An assignment numbers two inputs per
' channel from 1: odd values are Input_1, even values are Input_2, and 0 means unassigned. For
' assignments 1 to 24 the identifier works out to the channel number plus three.
Partial Public MustInherit Class Protocol

    Protected mData() As Byte

    Public MustOverride ReadOnly Property Opcode() As eOpcodes

    Public MustOverride ReadOnly Property ByteCount() As Byte

    Public Shared Function IsCommandOpcode(ByVal Opcode As Byte) As Boolean
        Return Opcode < eOpcodes.SRR_StatusRequestStart
    End Function

    Public Shared Function ConvertMicGain(ByVal Gain As Byte) As String
        ' Gain 0 reads -18dB and each step adds 3 dB of cut, so 4 gives -30dB. The Byte is widened
        ' by the Integer literal, so 255 cannot overflow.
        Dim iGain As Integer = Gain * 3 + 18
        Return "Current setting is -" & iGain.ToString() & "dB"
    End Function

    Public Shared Function ConvertLineTrim(ByVal TrimValue As Byte) As String
        ' 12 is the zero point: 15 gives +3dB, 12 gives +0dB and 10 gives -2dB, with the minus
        ' sign coming from ToString.
        Dim iTrim As Integer = TrimValue - 12
        Dim sSign As String = ""
        If iTrim >= 0 Then
            sSign = "+"
        End If
        Return "Current setting is " & sSign & iTrim.ToString() & "dB"
    End Function

    Public Shared Function GetGroupIndexFromChannelIdentifier(ByVal ChannelNumber As Byte) As Integer
        Return (ChannelNumber And 12) >> 2
    End Function

    Public Shared Function GetChannelIndexFromChannelIdentifier(ByVal ChannelNumber As Byte) As Integer
        Return ChannelNumber And 3
    End Function

    Public Shared Function GetChannelNumberFromIndexAndGroup(ByVal iChannel As Integer, ByVal iGroup As Integer) As Object
        ' Takes a 1-based group, unlike GetGroupIndexFromChannelIdentifier. Group 2 with channel
        ' index 1 gives (1 << 2) + 1 + 1 = 6.
        Return ((iGroup - 1) << 2) + iChannel + 1
    End Function

    Public Shared Function GetChannelNumberFromChannelIdentifier(ByVal ChannelID As Byte) As Integer
        Dim iChannel As Integer = (ChannelID And 12) - 4
        iChannel = iChannel + (ChannelID And 3) + 1
        Return iChannel
    End Function

    Public Shared Function GetChannelNumberFromAssignment(ByVal Assignment As Integer) As Integer
        Return ((Assignment - 1) >> 1) + 1
    End Function

    Public Shared Function GetChannelIDFromAssignment(ByVal Assignment As Integer) As Integer
        ' Assignment 5 gives group 1 and channel index 2, so the identifier is (1 << 2) + 2 = 6,
        ' which GetChannelNumberFromChannelIdentifier turns back into channel 3.
        Return CInt((GetInputGroupIndexFromAssignment(Assignment) << 2) + GetInputChannelIndexFromAssignment(Assignment))
    End Function

    Public Shared Function BuildChannelIdFromChannelAndGroup(ByVal ChannelIndex As Integer, ByVal GroupIndex As Integer) As Object
        Return (GroupIndex << 2) + ChannelIndex
    End Function

    Public Shared Function GetInputFromAssignment(ByVal InputAssignment As Integer) As eInputIDs
        If InputAssignment = 0 Then
            Return CType(-1, eInputIDs)
        End If
        Return CType((InputAssignment - 1) And 1, eInputIDs)
    End Function

    Public Shared Function GetAssigmentFromChannelAndInput(ByVal ChannelID As Integer, ByVal InputId As eInputIDs) As eInputAssignments
        ' Reverses GetChannelIDFromAssignment for identifiers 4 to 15. Identifier 6 gives 5
        ' (Input3A) for Input_1 and 6 for Input_2.
        Dim eAssignment As eInputAssignments = CType((ChannelID - 4) * 2 + 1, eInputAssignments)
        If InputId = eInputIDs.Input_2 Then
            eAssignment = CType(eAssignment + 1, eInputAssignments)
        End If
        Return eAssignment
    End Function

    Public Shared Function GetInputChannelIndexFromAssignment(ByVal InputAssignment As Integer) As Object
        If InputAssignment = 0 Then
            Return -1
        End If
        InputAssignment = InputAssignment - 1
        Return (InputAssignment >> 1) And 3
    End Function

    Public Shared Function ConvertAssignmentToChannelNumber(ByVal InputAssignment As Integer) As Object
        If InputAssignment = 0 Then
            Return -1
        End If
        Return ((InputAssignment - 1) >> 1) + 1
    End Function

    Public Shared Function GetInputGroupIndexFromAssignment(ByVal InputAssignment As Integer) As Object
        If InputAssignment = 0 Then
            Return -1
        End If
        Return ((((InputAssignment - 1) >> 1) And 12) >> 2) + 1
    End Function

    Protected Shared Sub GetBytesFromInt16(ByRef oDataBuffer() As Byte, ByVal theValue As UShort, ByVal offset As Integer)
        oDataBuffer(offset) = Convert.ToByte(theValue And &HFF)
        oDataBuffer(offset + 1) = Convert.ToByte(theValue >> 8)
    End Sub

End Class

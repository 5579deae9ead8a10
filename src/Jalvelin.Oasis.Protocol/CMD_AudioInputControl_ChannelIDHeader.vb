' Builds the message that carries a text header for one input of a channel. Each setter stores at
' most 31 characters per input. GetRawMessage calls the base first, then UTF-8 encodes the header
' that matches the input id and copies it into the buffer. No status request follows this command,
' and the StatusRequests factory has no case for its opcode either.
Imports System.Text.Encoding
Imports System.Text

Public Class CMD_AudioInputControl_ChannelIDHeader : Inherits CommandsWithChannelNumberAndInputId


#Region "Private Members"

    Private mHeader_1 As String
    Private mHeader_2 As String

#End Region 'Private Members

#Region "Object Command Overrides"
    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_ChannelIDHeader
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 67

        End Get
    End Property
    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        Dim oHeader As Byte()

        Dim oEncoder As New System.Text.UTF8Encoding

        ' Input_1 selects Header_1. Any other input id, Input_2 included, selects Header_2. A
        ' header left as Nothing makes GetBytes throw.
        If mInputId = Protocol.eInputIDs.Input_1 Then
            oHeader = oEncoder.GetBytes(mHeader_1)
        Else
            oHeader = oEncoder.GetBytes(mHeader_2)
        End If
        ' The text goes out from byte 4, cut to the 64 bytes that ByteCount leaves.
        Array.Copy(oHeader, 0, oDataBuffer, 4, Math.Min(oHeader.Length, oDataBuffer.Length - 4))
    End Sub


#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property Header_1() As String
        Get
            Return mHeader_1
        End Get
        Set(ByVal Value As String)
            mHeader_1 = Value
            ' The limit counts characters, not bytes. UTF-8 turns each non-ASCII character into
            ' two or three bytes, so 31 characters can encode to more than 31 bytes.
            If mHeader_1.Length > 31 Then
                mHeader_1 = mHeader_1.Substring(0, 31)
            End If
        End Set
    End Property
    Public Property Header_2() As String
        Get
            Return mHeader_2
        End Get
        Set(ByVal Value As String)
            mHeader_2 = Value
            If mHeader_2.Length > 31 Then
                mHeader_2 = mHeader_2.Substring(0, 31)
            End If
        End Set
    End Property

    Public ReadOnly Property CodePage() As Integer
        Get
            Return System.Text.Encoding.Default.CodePage
        End Get
    End Property

    Public Overrides Function GetStatusRequest() As StatusRequests
        Return Nothing
    End Function

#End Region 'Public Functions
End Class

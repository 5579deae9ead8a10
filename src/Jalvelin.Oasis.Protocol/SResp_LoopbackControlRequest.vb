' Decodes the loopback setting from a status message into one enum field. Byte 2 is cast to
' eLoopbackControls when ValidateMessage accepts the buffer; otherwise the previous value stays.
' ToXML writes nothing and returns Nothing.
Imports System.Xml

Public Class SResp_LoopbackControlRequest
    Inherits StatusResponse
    Private mLoopback As eLoopbackControls

    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mLoopback = oData(2)
        End If
    End Sub

    Public Overrides Function ToXML(ByVal parentNode As XmlNode, ByRef theDocument As XmlDocument) As XmlNode
        Return Nothing
    End Function

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_LoopbackStatus
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 4
        End Get
    End Property

    Public Property Loopback() As eLoopbackControls
        Get
            Return mLoopback
        End Get
        Set(ByVal Value As eLoopbackControls)
            mLoopback = Value
        End Set
    End Property
End Class

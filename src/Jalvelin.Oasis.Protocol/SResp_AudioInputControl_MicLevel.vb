' Decodes a channel's microphone gain trim from byte 3 of a five-byte frame and writes it into the
' XML tree as a level element. Unlike the line-level reply, this frame has no input-id byte. The
' value is therefore always placed under a column1 element inside the channel's levelAdjust node.
Imports System.Xml


Public Class SResp_AudioInputControl_MicLevel
    Inherits StatusResponseWithChannelNumber

#Region " Class Member Declarations "
    Private mGainTrim As Byte
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 5
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputControl_MicLevel
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property GainTrim() As Byte
        Get
            Return mGainTrim
        End Get
        Set(ByVal Value As Byte)
            mGainTrim = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' Byte 3 is the gain itself here, because this frame carries no input id.
            mGainTrim = oData(3)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode

        theNode = MyBase.ToXML(parentNode, theDocument)
        theNode = Me.GetNode(theDocument, theNode, "levelAdjust")
        ' A new column1 element is appended on every call; only the levelAdjust node is reused.
        theNode = WriteElement("column1", "", theDocument, theNode)
        Return WriteElement("level", mGainTrim.ToString, theDocument, theNode)
    End Function
#End Region
End Class

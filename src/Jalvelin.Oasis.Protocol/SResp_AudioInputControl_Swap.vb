' Decodes a channel's swap flag from byte 3 of a five-byte frame and writes it as a swap element
' directly under the channel node. Unlike the other channel replies, it has no input-id byte and
' no intermediate container node.
Imports System.Xml


Public Class SResp_AudioInputControl_Swap
    Inherits StatusResponseWithChannelNumber

#Region " Class Member Declarations "
    Private mSwap As Boolean
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 5
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputControl_Swap
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property Swap() As Boolean
        Get
            Return mSwap
        End Get
        Set(ByVal Value As Boolean)
            mSwap = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' Any nonzero byte means swapped; only 0 gives False.
            mSwap = If(oData(3) = 0, False, True)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode
        theNode = MyBase.ToXML(parentNode, theDocument)
        ' Boolean.ToString gives "True" or "False". Lowering it gives "true" or "false", which
        ' matches the other boolean elements.
        Return WriteElement("swap", mSwap.ToString.ToLower, theDocument, theNode)
    End Function
#End Region
End Class

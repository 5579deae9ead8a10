''' <summary>
''' Decodes which local logic input a channel uses and writes it as a localLogicIO element under the
''' channel's logic node. The five-byte frame carries the channel in byte 2 and the selection itself
''' in byte 3. This reply has no input-id byte.
''' </summary>
Public Class SResp_AudioInputControl_LocalLogicSelect
    Inherits StatusResponseWithChannelNumber


#Region " Class Member Declarations "
    Private mLocalLogicSelect As eLocalLogicSelect
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 5
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputControl_LocalLogicSelect
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property LocalLogicSelect() As eLocalLogicSelect
        Get
            Return mLocalLogicSelect
        End Get
        Set(ByVal Value As eLocalLogicSelect)
            mLocalLogicSelect = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' Any nonzero byte collapses to 1 before the cast, so a frame byte of 5 is stored as
            ' the same member as 1.
            mLocalLogicSelect = CType(If(oData(3) = 0, 0, 1), eLocalLogicSelect)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode

        theNode = MyBase.ToXML(parentNode, theDocument)
        theNode = Me.GetNode(theDocument, theNode, "logic")
        ' Input_1 is written as "1". Every other value, including one set through the property, is
        ' written as "2".
        Return WriteElement("localLogicIO", If(mLocalLogicSelect = eLocalLogicSelect.Input_1, "1", "2"), theDocument, theNode)
    End Function
#End Region
End Class

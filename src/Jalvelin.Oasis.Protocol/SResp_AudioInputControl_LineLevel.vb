''' <summary>
''' Decodes a line-level gain status reply for one input of a channel and writes it into the XML
''' tree. A valid seven-byte frame carries the channel in byte 2 and the input in byte 3, both read
''' by the base classes. Byte 4 holds the gain trim and byte 5 the consumer-level flag. ToXML places
''' both values under the channel's levelAdjust node, inside a column element chosen by the input.
''' </summary>
Public Class SResp_AudioInputControl_LineLevel
    Inherits StatusResponseWithChannelNumberAndInputId

#Region " Class Member Declarations "
    Private mGainTrim As Byte
    Private mConsumerLevel As Boolean
#End Region ' Class Member Declarations

#Region " Class Constants "
    ''' <summary>
    ''' Compared with byte 1 of the frame by ValidateMessage, so a frame with any other length byte
    ''' is not read.
    ''' </summary>
    Private Const BYTE_COUNT As Byte = 7
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputControl_LineLevel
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
    Public Property ConsumerLevel() As Boolean
        Get
            Return mConsumerLevel
        End Get
        Set(ByVal Value As Boolean)
            mConsumerLevel = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            mGainTrim = oData(4)
            ' Any nonzero byte converts to True; only 0 gives False.
            mConsumerLevel = CBool(oData(5))
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode

        theNode = MyBase.ToXML(parentNode, theDocument)
        theNode = Me.GetNode(theDocument, theNode, "levelAdjust")
        theNode = ColumnNodeToXML(theNode, theDocument)
        ' Gain is written as the raw byte in decimal, so a byte of 12 becomes the text "12".
        WriteElement("level", mGainTrim.ToString, theDocument, theNode)
        Return WriteElement("consumer", If(mConsumerLevel = True, "true", "false"), theDocument, theNode)
    End Function
#End Region
End Class

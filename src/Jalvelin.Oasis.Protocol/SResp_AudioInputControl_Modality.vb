''' <summary>
''' Decodes a channel input's modality from byte 4 of a six-byte frame and writes it as a mode
''' element. The base classes first read the channel from byte 2 and the input id from byte 3. ToXML
''' then nests the mode under the channel's modality node, inside the column element for that input.
''' </summary>
Public Class SResp_AudioInputControl_Modality
    Inherits StatusResponseWithChannelNumberAndInputId


#Region " Class Member Declarations "
    Private mModality As eModalities
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 6
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputControl_Modality
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property Modality() As eModalities
        Get
            Return mModality
        End Get
        Set(ByVal Value As eModalities)
            mModality = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' The byte is cast without a range check, so a value outside the enum is stored as it
            ' is and later written as the fallback text.
            mModality = CType(oData(4), eModalities)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode
        Dim strTemp As System.String

        theNode = MyBase.ToXML(parentNode, theDocument)
        theNode = Me.GetNode(theDocument, theNode, "modality")
        theNode = ColumnNodeToXML(theNode, theDocument)

        ' Each enum member maps to a short text code. Any value with no case is written as "l",
        ' the same text as Left, so the XML cannot tell the two apart.
        Select Case mModality
            Case eModalities.Inactive
                strTemp = "inactive"
            Case eModalities.Left
                strTemp = "l"
            Case eModalities.LeftRight
                strTemp = "lr"
            Case eModalities.Right
                strTemp = "r"
            Case eModalities.Split
                strTemp = "split"
            Case eModalities.Stereo
                strTemp = "stereo"
            Case Else
                strTemp = "l"
        End Select
        Return WriteElement("mode", strTemp, theDocument, theNode)
    End Function
#End Region
End Class

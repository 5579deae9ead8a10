''' <summary>
''' Decodes where a channel input is muted from byte 4 of a six-byte frame and writes it as a mute
''' element. The channel and input id come from bytes 2 and 3 through the base classes. ToXML nests
''' the element under the channel's muteLocation node, inside the column for that input.
''' </summary>
Public Class SResp_AudioInputControl_MuteLocation
    Inherits StatusResponseWithChannelNumberAndInputId

#Region " Class Member Declarations "
    Private mMuteLocation As eMuteLocations
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 6
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputControl_MuteLocation
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property MuteLocation() As eMuteLocations
        Get
            Return mMuteLocation
        End Get
        Set(ByVal Value As eMuteLocations)
            mMuteLocation = Value
        End Set
    End Property

#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' The byte is cast without a range check, so unnamed values are kept and later written
            ' as the fallback text.
            mMuteLocation = CType(oData(4), eMuteLocations)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode
        Dim strName As System.String
        theNode = MyBase.ToXML(parentNode, theDocument)
        theNode = Me.GetNode(theDocument, theNode, "muteLocation")
        theNode = ColumnNodeToXML(theNode, theDocument)
        ' Any value with no case is written as "controlRoom", the same text as
        ' eMuteLocations.ControlRoom, so the XML cannot tell the two apart.
        Select Case mMuteLocation
            Case eMuteLocations.ControlRoom
                strName = "controlRoom"
            Case eMuteLocations.MicBehaviorNoMute
                strName = "micNoMute"
            Case eMuteLocations.NoMute
                strName = "noMute"
            Case eMuteLocations.Studio
                strName = "studio"
            Case Else
                strName = "controlRoom"
        End Select
        Return WriteElement("mute", strName, theDocument, theNode)
    End Function
#End Region
End Class

''' <summary>
''' Decodes the studio monitor settings from a six-byte frame and writes them under a studio
''' element. The mode and outputs come from bytes 2 and 3 through SResp_MonitorControl. This class
''' adds the remote fader flag from byte 4.
''' </summary>
Public Class SResp_StudioMonitor_MonitorControl
    Inherits SResp_MonitorControl

#Region " Class Member Declarations "
    Private mEnableRemoteFader As Boolean
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 6
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_StudioMonitor_MonitorControl
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property EnableRemoteFader() As Boolean
        Get
            Return mEnableRemoteFader
        End Get
        Set(ByVal Value As Boolean)
            mEnableRemoteFader = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' Any nonzero byte converts to True.
            mEnableRemoteFader = CType(oData(4), Boolean)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode

        ' Find-or-create means repeated replies write into the same studio element rather than
        ' adding a second one.
        theNode = parentNode.SelectSingleNode("studio")

        If theNode Is Nothing Then
            theNode = WriteElement("studio", "", theDocument, parentNode)
        End If
        MyBase.ToXML(theNode, theDocument)
        ' Returns the remFader element; the base class's return value is not used.
        Return WriteElement("remFader", If(mEnableRemoteFader = True, "true", "false"), theDocument, theNode)

    End Function
#End Region
End Class

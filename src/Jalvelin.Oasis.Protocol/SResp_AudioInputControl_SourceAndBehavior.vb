' Decodes a channel input's signal source and behavior from a seven-byte frame and writes both as
' elements of the channel's input node. Bytes 2 and 3 give the channel and input id through the
' base classes. Byte 4 holds the source and byte 5 the behavior. ToXML reuses one string for both
' lookups and writes source before behavior, both under the same column element.
Imports System.Xml

Public Class SResp_AudioInputControl_SourceAndBehavior
    Inherits StatusResponseWithChannelNumberAndInputId


#Region " Class Member Declarations "
    Private mSource As eInputSources
    Private mBehavior As eBehaviors
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 7
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputControl_SourceAndBehavior
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property Source() As eInputSources
        Get
            Return mSource
        End Get
        Set(ByVal Value As eInputSources)
            mSource = Value
        End Set
    End Property
    Public Property Behavior() As eBehaviors
        Get
            Return mBehavior
        End Get
        Set(ByVal Value As eBehaviors)
            mBehavior = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' Both bytes are cast without range checks, so unnamed values survive parsing and are
            ' written as the fallbacks below.
            mSource = CType(oData(4), eInputSources)
            mBehavior = CType(oData(5), eBehaviors)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode
        Dim strTemp As System.String

        theNode = MyBase.ToXML(parentNode, theDocument)
        theNode = Me.GetNode(theDocument, theNode, "input")
        theNode = ColumnNodeToXML(theNode, theDocument)

        ' An unknown source is written as "local", the same text as eInputSources.Local.
        Select Case mSource
            Case eInputSources.Local
                strTemp = "local"
            Case eInputSources.Network
                strTemp = "net"
            Case eInputSources.USBExt
                strTemp = "USBExt"
            Case Else
                strTemp = "local"
        End Select
        WriteElement("source", strTemp, theDocument, theNode)
        ' An unknown behavior is written as "normal", the same text as eBehaviors.Normal.
        Select Case mBehavior
            Case eBehaviors.Normal
                strTemp = "normal"
            Case eBehaviors.Telco1
                strTemp = "telco1"
            Case eBehaviors.Telco2
                strTemp = "telco2"
            Case Else
                strTemp = "normal"
        End Select

        ' Returns the behavior element, not the column or input node.
        Return WriteElement("behavior", strTemp, theDocument, theNode)
    End Function
#End Region
End Class

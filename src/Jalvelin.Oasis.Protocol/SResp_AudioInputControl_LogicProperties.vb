''' <summary>
''' Decodes a channel input's logic property flags from byte 4 of a six-byte frame and writes each
''' flag as its own true/false element. ParseRawData takes the whole byte as an eLogicProperties bit
''' set. ToXML tests every named flag separately, so several flags can be true at once. The elements
''' go under the channel's logic node, inside a column element chosen by the input id in byte 3.
''' </summary>
Public Class SResp_AudioInputControl_LogicProperties
    Inherits StatusResponseWithChannelNumberAndInputId


#Region " Class Member Declarations "
    Private mLogicProperties As eLogicProperties
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 6
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioInputControl_LogicProperties
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property LogicProperties() As eLogicProperties
        Get
            Return mLogicProperties
        End Get
        Set(ByVal Value As eLogicProperties)
            mLogicProperties = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' The byte is cast unmasked, so bits with no named flag stay in the value but are
            ' never written by ToXML.
            mLogicProperties = CType(oData(4), eLogicProperties)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode

        theNode = MyBase.ToXML(parentNode, theDocument)
        ' GetNode reuses an existing logic node under the same channel node, so this reply and the
        ' local logic select reply write into one shared element.
        theNode = Me.GetNode(theDocument, theNode, "logic")
        theNode = ColumnNodeToXML(theNode, theDocument)
        ' Each test masks the value and compares the result with the flag, so a member made of
        ' several bits reads true only when all of its bits are set.
        WriteElement("ignoreCmds", If((mLogicProperties And eLogicProperties.IgnoreCommands) = eLogicProperties.IgnoreCommands, "true", "false"), theDocument, theNode)
        WriteElement("extReady", If((mLogicProperties And eLogicProperties.ExternalReady) = eLogicProperties.ExternalReady, "true", "false"), theDocument, theNode)
        WriteElement("timerEnable", If((mLogicProperties And eLogicProperties.TimerEnable) = eLogicProperties.TimerEnable, "true", "false"), theDocument, theNode)
        WriteElement("noSS", If((mLogicProperties And eLogicProperties.NoStartStop) = eLogicProperties.NoStartStop, "true", "false"), theDocument, theNode)
        WriteElement("extSS", If((mLogicProperties And eLogicProperties.ExtStartStop) = eLogicProperties.ExtStartStop, "true", "false"), theDocument, theNode)
        WriteElement("multiSS", If((mLogicProperties And eLogicProperties.MultiStartStop) = eLogicProperties.MultiStartStop, "true", "false"), theDocument, theNode)
        Return WriteElement("faderStart", If((mLogicProperties And eLogicProperties.FaderStart) = eLogicProperties.FaderStart, "true", "false"), theDocument, theNode)
    End Function
#End Region
End Class

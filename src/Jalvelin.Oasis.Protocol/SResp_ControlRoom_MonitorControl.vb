' Decodes the control room monitor settings from a five-byte frame and writes them under a
' controlRoom element. SResp_MonitorControl decodes and writes the shared mode and two output
' fields. This class adds three more values packed into the same two bytes. Byte 2 holds the mode
' in bits 0-1, talkback interrupt in bit 2 and cue-in-meter-2 in bit 3. Byte 3 holds output A in
' bits 0-1, output B in bits 2-3 and the headphone auto-cue in bits 4-5.
Imports System.xml


Public Class SResp_ControlRoom_MonitorControl
    Inherits SResp_MonitorControl

#Region " Class Member Declarations "
    Private mAutoCue As eHeadphonesAutoCue
    Private mTalkbackInterrupt As Boolean
    Private mCueInMeter2 As Boolean
#End Region ' Class Member Declarations

#Region " Class Constants "
    Private Const BYTE_COUNT As Byte = 5
#End Region ' Class Constants

#Region " Class Properties "
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_ControlRoom_MonitorControl
        End Get
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return BYTE_COUNT
        End Get
    End Property
    Public Property AutoCue() As eHeadphonesAutoCue
        Get
            Return mAutoCue
        End Get
        Set(ByVal Value As eHeadphonesAutoCue)
            mAutoCue = Value
        End Set
    End Property
    Public Property TalkbackInterrupt() As Boolean
        Get
            Return mTalkbackInterrupt
        End Get
        Set(ByVal Value As Boolean)
            mTalkbackInterrupt = Value
        End Set
    End Property
    Public Property CueInMeter2() As Boolean
        Get
            Return mCueInMeter2
        End Get
        Set(ByVal Value As Boolean)
            mCueInMeter2 = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            MyBase.ParseRawData(oData)
            ' Mask 4 isolates bit 2, so the masked byte is 0 or 4, and any nonzero value converts
            ' to True.
            mTalkbackInterrupt = CType(oData(2) And 4, Boolean)
            mCueInMeter2 = CType(oData(2) And 8, Boolean)
            ' Mask 48 keeps bits 4-5 and the shift moves them down. For byte 3 = 54, the auto-cue
            ' is (54 And 48) >> 4 = 3. From the same byte, the base class reads 2 for output A and
            ' 1 for output B.
            mAutoCue = CType((oData(3) And 48) >> 4, eHeadphonesAutoCue)
        End If
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim theNode As System.Xml.XmlNode
        Dim strTemp As System.String

        ' Looks for an existing controlRoom child first, so repeated replies write into one
        ' element. The base class then writes its fields into that element.
        theNode = parentNode.SelectSingleNode("controlRoom")
        If theNode Is Nothing Then
            theNode = StatusResponse.WriteElement("controlRoom", "", theDocument, parentNode)
        End If

        MyBase.ToXML(theNode, theDocument)
        ' Any value with no case is written as "cue-mon", the same text as CueMon.
        Select Case mAutoCue
            Case eHeadphonesAutoCue.Defeat
                strTemp = "defeat"
            Case eHeadphonesAutoCue.CueMon
                strTemp = "cue-mon"
            Case eHeadphonesAutoCue.Cue
                strTemp = "cue"
            Case Else
                strTemp = "cue-mon"
        End Select

        WriteElement("operatorHP", strTemp, theDocument, theNode)
        WriteElement("talkbackInt", If(mTalkbackInterrupt = True, "true", "false"), theDocument, theNode)
        Return WriteElement("CueInMeter2", If(mCueInMeter2 = True, "true", "false"), theDocument, theNode)
    End Function
#End Region
End Class

' Holds the monitor settings shared by the control room and studio replies: a mode and two output
' selections, decoded from bit fields and written as three elements. ParseRawData does no frame
' check of its own. The derived classes therefore call ValidateMessage first and only then call
' this method. ToXML writes into whatever node it is given, which the derived classes find or
' create before calling it.
Imports System.Xml

Public MustInherit Class SResp_MonitorControl
    Inherits StatusResponse

#Region " Class Member Declarations "
    Private mMode As eMonitorMode
    Private mOutputControl_A As eMonitorOutputs
    Private mOutputControl_B As eMonitorOutputs
#End Region ' Class Member Declarations

#Region " Class Properties "
    Public Property Mode() As eMonitorMode
        Get
            Return mMode
        End Get
        Set(ByVal Value As eMonitorMode)
            mMode = Value
        End Set
    End Property
    Public Property OutputControl_A() As eMonitorOutputs
        Get
            Return mOutputControl_A
        End Get
        Set(ByVal Value As eMonitorOutputs)
            mOutputControl_A = Value
        End Set
    End Property
    Public Property OutputControl_B() As eMonitorOutputs
        Get
            Return mOutputControl_B
        End Get
        Set(ByVal Value As eMonitorOutputs)
            mOutputControl_B = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        ' Reads only bits 0-1 of byte 2; the derived classes read other bits of the same byte.
        mMode = CType(oData(2) And 3, eMonitorMode)
        mOutputControl_A = CType(oData(3) And 3, eMonitorOutputs)
        ' Mask 12 keeps bits 2-3, and the shift moves them down to 0-3. For byte 3 = 13, output A
        ' is 13 And 3 = 1 and output B is (13 And 12) >> 2 = 3.
        mOutputControl_B = CType((oData(3) And 12) >> 2, eMonitorOutputs)
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim strTemp As System.String

        ' Parsed values are already in 0-3, so the extra And 7 matters only for values set through
        ' the property. Unmatched values fall back to "stereo".
        Select Case CInt(mMode) And 7
            Case eMonitorMode.Left
                strTemp = "l"
            Case eMonitorMode.LeftRightSum
                strTemp = "lr"
            Case eMonitorMode.Right
                strTemp = "r"
            Case eMonitorMode.Stereo
                strTemp = "stereo"
            Case Else
                strTemp = "stereo"
        End Select
        WriteElement("monitorMode", strTemp, theDocument, parentNode)

        ' Output A and output B use the same mapping, and anything unmatched is written as
        ' "monitor".
        Select Case mOutputControl_A
            Case eMonitorOutputs.Guest
                strTemp = "guest"
            Case eMonitorOutputs.Host
                strTemp = "host"
            Case eMonitorOutputs.Monitor
                strTemp = "monitor"
            Case Else
                strTemp = "monitor"
        End Select
        WriteElement("outputA", strTemp, theDocument, parentNode)

        Select Case mOutputControl_B
            Case eMonitorOutputs.Guest
                strTemp = "guest"
            Case eMonitorOutputs.Host
                strTemp = "host"
            Case eMonitorOutputs.Monitor
                strTemp = "monitor"
            Case Else
                strTemp = "monitor"
        End Select
        Return WriteElement("outputB", strTemp, theDocument, parentNode)
    End Function
#End Region
End Class

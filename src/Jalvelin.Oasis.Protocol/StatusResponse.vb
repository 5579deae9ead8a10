' Forms the base of the decoded status replies and the factory that turns a raw frame into one. A
' frame starts with the opcode in byte 0 and the expected length in byte 1.
' GetResponseObjectFromOpcode picks the reply class from byte 0 and calls its ParseRawData, which
' uses ValidateMessage to check both header bytes before reading fields. Each reply's ToXML uses
' WriteElement and GetNode to add its elements to an existing XML document, reusing container
' nodes where they already exist.
Imports System.Xml

Public MustInherit Class StatusResponse
    Inherits Protocol

#Region " Shared Methods "
    ''' <summary>
    ''' Returns Nothing for command opcodes and for opcodes with no reply class, and otherwise
    ''' returns a new, parsed reply. The array must hold at least byte 0, or the index throws.
    ''' </summary>
    Public Shared Function GetResponseObjectFromOpcode(ByRef oData() As Byte) As StatusResponse
        Dim oResp As StatusResponse

        ' Command opcodes are screened out first, so those frames never reach the Select below.
        If IsCommandOpcode(oData(0)) = False Then
            Select Case oData(0)
                Case eOpcodes.SRR_AudioInputControl_Swap
                    oResp = New SResp_AudioInputControl_Swap
                Case eOpcodes.SRR_AudioInputControl_SourceAndBehavior
                    oResp = New SResp_AudioInputControl_SourceAndBehavior
                Case eOpcodes.SRR_AudioInputControl_Modality
                    oResp = New SResp_AudioInputControl_Modality
                Case eOpcodes.SRR_AudioInputControl_MicLevel
                    oResp = New SResp_AudioInputControl_MicLevel
                Case eOpcodes.SRR_AudioInputControl_LineLevel
                    oResp = New SResp_AudioInputControl_LineLevel
                Case eOpcodes.SRR_AudioInputControl_MuteLocation
                    oResp = New SResp_AudioInputControl_MuteLocation
                Case eOpcodes.SRR_AudioInputControl_LocalLogicSelect
                    oResp = New SResp_AudioInputControl_LocalLogicSelect
                Case eOpcodes.SRR_AudioInputControl_LogicProperties
                    oResp = New SResp_AudioInputControl_LogicProperties
                Case eOpcodes.SRR_ControlRoom_MonitorControl
                    oResp = New SResp_ControlRoom_MonitorControl
                Case eOpcodes.SRR_StudioMonitor_MonitorControl
                    oResp = New SResp_StudioMonitor_MonitorControl
                Case eOpcodes.SRR_ExternalIO_Control
                    oResp = New SResp_ExternalIO_Control
                Case eOpcodes.SRR_TelcoControl
                    oResp = New SResp_TelcoControl
                Case eOpcodes.SRR_MeterAndTimerControl
                    oResp = New SResp_MeterAndTimerControl
                Case eOpcodes.SRR_DigitalOutputSampleRate
                    oResp = New SResp_DigitalOutputSampleRate
                Case eOpcodes.SRR_VistaMaxLinkID
                    oResp = New SResp_VistaMaxLinkID
                Case eOpcodes.SRR_FPGAUpdateStatus
                    oResp = New SResp_FPGAUpdateStatus
                Case eOpcodes.SRR_SystemInventoryStatus
                    oResp = New SResp_SystemInventoryStatus
                Case eOpcodes.SRR_AudioLevelStatus
                    oResp = New SResp_AudioLevelStatus
                Case eOpcodes.SRR_ControlSurfaceLampStatus
                    oResp = New SResp_ControlSurfaceLampStatus
                Case eOpcodes.SRR_LoopbackStatus
                    oResp = New SResp_LoopbackControlRequest
                Case eOpcodes.SRR_SystemFirmware
                    oResp = New SResp_SystemFirmware
                Case eOpcodes.SRR_PermissionMap
                    oResp = New SResp_PermissionMap
                Case eOpcodes.SRR_ProgramOutputModality
                    oResp = New SResp_ProgramOutputModality
                Case eOpcodes.SRR_AudioInputFaderStatus
                    oResp = New SResp_AudioInputFaderStatus
                Case eOpcodes.SRR_ControlRoomFaderStatus
                    oResp = New SResp_ControlRoomFaderStatus
                Case eOpcodes.SRR_StudioMonitorFaderStatus
                    oResp = New SResp_StudioMonitorFaderStatus
                Case Else
                    oResp = Nothing
            End Select
            ' For the reply classes that check ValidateMessage, a frame with the wrong length byte
            ' still produces an object here. Its fields stay at their defaults, because the check
            ' only skips the field reads.
            If oResp IsNot Nothing Then
                oResp.ParseRawData(oData)
            End If
        Else
            oResp = Nothing
        End If
        Return oResp
    End Function
    ''' <summary>
    ''' Creates an element named strName holding strValue as text and appends it as the last child
    ''' of theParent. It returns the new element so callers can nest further elements under it.
    ''' </summary>
    Public Overloads Shared Function WriteElement(ByVal strName As String, ByVal strValue As String, ByRef theDoc As XmlDocument, ByRef theParent As XmlNode) As XmlNode
        Dim newElement As XmlElement = theDoc.CreateElement(strName)
        Dim newText As XmlText = theDoc.CreateTextNode(strValue)
        theParent.AppendChild(newElement)
        ' LastChild is the element appended on the line above, so the text lands inside it.
        theParent.LastChild.AppendChild(newText)
        Return newElement
    End Function
#End Region ' Shared Methods

#Region " Class Members "

#End Region ' Class Members

#Region " Class Constants "

#End Region ' Class Constants

#Region " Class Properties "

#End Region ' Class Properties

#Region " Public Methods "
    ''' <summary>
    ''' Each reply reads its own fields from the frame. The derived classes shown check the header
    ''' with ValidateMessage before reading.
    ''' </summary>
    Public MustOverride Sub ParseRawData(ByRef oData() As Byte)
    ''' <summary>
    ''' True only when byte 0 equals this reply's Opcode and byte 1 equals its ByteCount; a
    ''' line-level frame, for example, must start with its opcode followed by 7. Both comparisons
    ''' are always evaluated, because And does not short-circuit.
    ''' </summary>
    Protected Function ValidateMessage(ByRef oData() As Byte) As Boolean
        If CInt(Me.Opcode) = oData(0) And Me.ByteCount = oData(1) Then
            Return True
        End If
        Return False
    End Function
#End Region  'Class Methods

#Region " XML Generation"

    ''' <summary>
    ''' Adds this reply's data under parentNode in theDocument and returns a node that the caller
    ''' can build on.
    ''' </summary>
    Public MustOverride Overloads Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode

    ''' <summary>
    ''' Returns the child of parentNode named nodeName and creates it only when none exists. Replies
    ''' written for the same parent therefore share one container element instead of adding
    ''' duplicates.
    ''' </summary>
    Protected Function GetNode(ByRef theDocument As System.Xml.XmlDocument, ByVal parentNode As System.Xml.XmlNode, ByVal nodeName As String) As System.Xml.XmlNode

        Dim node As System.Xml.XmlNode

        ' A bare name in SelectSingleNode matches direct children only, and the first match is
        ' used.
        node = parentNode.SelectSingleNode(nodeName)

        If node Is Nothing Then
            node = WriteElement(nodeName, "", theDocument, parentNode)
        End If
        Return node
    End Function
#End Region
End Class

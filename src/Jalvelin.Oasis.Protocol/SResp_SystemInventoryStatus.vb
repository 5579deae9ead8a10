' Decodes a hardware inventory message: frame size, main assembly flash type, and the assembly
' type fitted in each of the control panel, meter and three audio/logic slot pairs. ParseRawData
' casts bytes 2 through 11 straight into enum fields after ValidateMessage accepts the buffer.
' ToXML turns the inventory into an information count plus one element group per assembly. It uses
' AudioAssemblyToXML for the three audio slots, so their position and type text come from one
' mapping.
Imports System.Xml

Public Class SResp_SystemInventoryStatus
    Inherits StatusResponse
    Private mFrameSize As eFrameSize
    Private mMain As eMainAssemblyFlash
    Private mControlPanel, mMeter As eAssemblies
    Private mAudio1, mLogic1 As eAssemblies
    Private mAudio2, mLogic2 As eAssemblies
    Private mAudio3, mLogic3 As eAssemblies

    ''' <summary>
    ''' Byte order is frame size, main, control panel, meter, then audio 1, logic 1, audio 2, logic
    ''' 2, audio 3, logic 3. The last one is at index 11, within the 13-byte count from ByteCount.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mFrameSize = oData(2)
            mMain = oData(3)
            mControlPanel = oData(4)
            mMeter = oData(5)
            mAudio1 = oData(6)
            mLogic1 = oData(7)
            mAudio2 = oData(8)
            mLogic2 = oData(9)
            mAudio3 = oData(10)
            mLogic3 = oData(11)
        End If
    End Sub

    ''' <summary>
    ''' Writes position before groupType under the given group. MicPre, Analog, Digital and USB each
    ''' get their own type text; NotInstalled and any unknown value both become notPresent.
    ''' </summary>
    Private Sub AudioAssemblyToXML(ByVal oAudioAssembly As eAssemblies, ByVal strPosition As String, ByRef theDocument As XmlDocument, ByVal oNewParent As XmlNode)
        Dim typeString As String
        WriteElement("position", strPosition, theDocument, oNewParent)
        Select Case oAudioAssembly
            Case eAssemblies.MicPre
                typeString = "analogMicLine"
            Case eAssemblies.Analog
                typeString = "analogLine"
            Case eAssemblies.Digital
                typeString = "digitalAES"
            Case eAssemblies.USB
                typeString = "digitalUSBAES"
            Case eAssemblies.NotInstalled
                typeString = "notPresent"
            Case Else
                typeString = "notPresent"
        End Select
        WriteElement("groupType", typeString, theDocument, oNewParent)
    End Sub

    ''' <summary>
    ''' Returns Nothing even though it writes many elements, so callers cannot chain on the result.
    ''' </summary>
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim newParent As XmlNode
        newParent = Me.GetNode(theDocument, parentNode, "information")
        ' Only ThreeGroups gives 3; every other frame size value is written as 2.
        WriteElement("inGroupQty", If(mFrameSize = eFrameSize.ThreeGroups, "3", "2"), theDocument, newParent)

        ' The groups below are written directly under parentNode with no lookup, so a second call
        ' adds a second set. A later meter and timer response on the same parent can find this
        ' meterTimer through SelectSingleNode and write its settings inside it.
        newParent = WriteElement("controlPanel", "", theDocument, parentNode)
        ' present is false only for NotInstalled; any other assembly value, known or not, counts
        ' as present.
        WriteElement("present", If(mControlPanel = eAssemblies.NotInstalled, "false", "true"), theDocument, newParent)

        newParent = WriteElement("meterTimer", "", theDocument, parentNode)
        WriteElement("present", If(mMeter = eAssemblies.NotInstalled, "false", "true"), theDocument, newParent)

        ' The three inputGroup elements share one name and differ only by their position child.
        newParent = WriteElement("inputGroup", "", theDocument, parentNode)
        AudioAssemblyToXML(mAudio1, "1", theDocument, newParent)

        newParent = WriteElement("inputGroup", "", theDocument, parentNode)
        AudioAssemblyToXML(mAudio2, "2", theDocument, newParent)

        newParent = WriteElement("inputGroup", "", theDocument, parentNode)
        AudioAssemblyToXML(mAudio3, "3", theDocument, newParent)

        ' Logic groups write present before position, while input groups write position before
        ' groupType.
        newParent = WriteElement("logicGroup", "", theDocument, parentNode)
        WriteElement("present", If(mLogic1 = eAssemblies.NotInstalled, "false", "true"), theDocument, newParent)
        WriteElement("position", "1", theDocument, newParent)

        newParent = WriteElement("logicGroup", "", theDocument, parentNode)
        WriteElement("present", If(mLogic2 = eAssemblies.NotInstalled, "false", "true"), theDocument, newParent)
        WriteElement("position", "2", theDocument, newParent)

        newParent = WriteElement("logicGroup", "", theDocument, parentNode)
        WriteElement("present", If(mLogic3 = eAssemblies.NotInstalled, "false", "true"), theDocument, newParent)
        WriteElement("position", "3", theDocument, newParent)

        Return Nothing
    End Function

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_SystemInventoryStatus
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 13
        End Get
    End Property

    Public Property FrameSize() As eFrameSize
        Get
            Return mFrameSize
        End Get
        Set(ByVal Value As eFrameSize)
            mFrameSize = Value
        End Set
    End Property

    Public Property Main() As eMainAssemblyFlash
        Get
            Return mMain
        End Get
        Set(ByVal Value As eMainAssemblyFlash)
            mMain = Value
        End Set
    End Property

    Public Property ControlPanel() As eAssemblies
        Get
            Return mControlPanel
        End Get
        Set(ByVal Value As eAssemblies)
            mControlPanel = Value
        End Set
    End Property

    Public Property Meter() As eAssemblies
        Get
            Return mMeter
        End Get
        Set(ByVal Value As eAssemblies)
            mMeter = Value
        End Set
    End Property

    Public Property AudioAssy_1() As eAssemblies
        Get
            Return mAudio1
        End Get
        Set(ByVal Value As eAssemblies)
            mAudio1 = Value
        End Set
    End Property

    Public Property LogicAssy_1() As eAssemblies
        Get
            Return mLogic1
        End Get
        Set(ByVal Value As eAssemblies)
            mLogic1 = Value
        End Set
    End Property

    Public Property AudioAssy_2() As eAssemblies
        Get
            Return mAudio2
        End Get
        Set(ByVal Value As eAssemblies)
            mAudio2 = Value
        End Set
    End Property

    Public Property LogicAssy_2() As eAssemblies
        Get
            Return mLogic2
        End Get
        Set(ByVal Value As eAssemblies)
            mLogic2 = Value
        End Set
    End Property

    Public Property AudioAssy_3() As eAssemblies
        Get
            Return mAudio3
        End Get
        Set(ByVal Value As eAssemblies)
            mAudio3 = Value
        End Set
    End Property

    Public Property LogicAssy_3() As eAssemblies
        Get
            Return mLogic3
        End Get
        Set(ByVal Value As eAssemblies)
            mLogic3 = Value
        End Set
    End Property
End Class

' Reports a revision letter for each of nine assemblies: main, control panel, meter and three
' audio/logic pairs. ParseRawData turns bytes 2 through 10 into letters through ConvertToChar, but
' only when ValidateMessage accepts the buffer. The Char properties expose the results. ToXML adds
' no XML for this response.
Imports System.Xml

Public Class SResp_SystemFirmware
    Inherits StatusResponse
    Private mMain As Char
    Private mControlPanel, mMeter, mAudio1, mLogic1 As Char
    Private mAudio2, mLogic2, mAudio3, mLogic3 As Char

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_SystemFirmware
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 12
        End Get
    End Property

    ''' <summary>
    ''' Byte order is main, control panel, meter, then audio 1, logic 1, audio 2, logic 2, audio 3,
    ''' logic 3. The properties with Assy in their names map to these same fields.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mMain = ConvertToChar(oData(2))
            mControlPanel = ConvertToChar(oData(3))
            mMeter = ConvertToChar(oData(4))
            mAudio1 = ConvertToChar(oData(5))
            mLogic1 = ConvertToChar(oData(6))
            mAudio2 = ConvertToChar(oData(7))
            mLogic2 = ConvertToChar(oData(8))
            mAudio3 = ConvertToChar(oData(9))
            mLogic3 = ConvertToChar(oData(10))
        End If
    End Sub

    Public Overrides Function ToXML(ByVal parentNode As XmlNode, ByRef theDocument As XmlDocument) As XmlNode
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a revision number to a letter by its offset from A: 0 gives A, 2 gives C and 25 gives
    ''' Z. The Byte plus the Integer literal is computed as Integer, so 255 gives code 320 without
    ''' overflow. Values above 25 produce characters past Z.
    ''' </summary>
    Private Function ConvertToChar(ByVal aByte As Byte) As Char
        ' A alphabetically is 65 but in hex and the message only sends back airtime
        ' revisions so A is only A, B is 66 ...
        Return ChrW(aByte + 65)
    End Function

    Public Property Main() As Char
        Get
            Return mMain
        End Get
        Set(ByVal Value As Char)
            mMain = Value
        End Set
    End Property

    Public Property ControlPanel() As Char
        Get
            Return mControlPanel
        End Get
        Set(ByVal Value As Char)
            mControlPanel = Value
        End Set
    End Property

    Public Property Meter() As Char
        Get
            Return mMeter
        End Get
        Set(ByVal Value As Char)
            mMeter = Value
        End Set
    End Property

    Public Property AudioAssy_1() As Char
        Get
            Return mAudio1
        End Get
        Set(ByVal Value As Char)
            mAudio1 = Value
        End Set
    End Property

    Public Property LogicAssy_1() As Char
        Get
            Return mLogic1
        End Get
        Set(ByVal Value As Char)
            mLogic1 = Value
        End Set
    End Property

    Public Property AudioAssy_2() As Char
        Get
            Return mAudio2
        End Get
        Set(ByVal Value As Char)
            mAudio2 = Value
        End Set
    End Property

    Public Property LogicAssy_2() As Char
        Get
            Return mLogic2
        End Get
        Set(ByVal Value As Char)
            mLogic2 = Value
        End Set
    End Property

    Public Property AudioAssy_3() As Char
        Get
            Return mAudio3
        End Get
        Set(ByVal Value As Char)
            mAudio3 = Value
        End Set
    End Property

    Public Property LogicAssy_3() As Char
        Get
            Return mLogic3
        End Get
        Set(ByVal Value As Char)
            mLogic3 = Value
        End Set
    End Property
End Class

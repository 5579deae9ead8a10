' Holds one snapshot of two stereo level meters, each with an average and a peak reading per side,
' decoded from a status message. ParseRawData fills the eight byte fields only when
' ValidateMessage accepts the buffer. If the buffer is rejected, the previous readings stay in
' place. The read/write properties expose those fields unchanged, and ToXML adds no XML for this
' response.
Imports System.Xml

Public Class SResp_AudioLevelStatus
    Inherits StatusResponse
    Private mMeter1_Average_Left As Byte
    Private mMeter1_Average_Right As Byte
    Private mMeter1_Peak_Left As Byte
    Private mMeter1_Peak_Right As Byte
    Private mMeter2_Average_Left As Byte
    Private mMeter2_Average_Right As Byte
    Private mMeter2_Peak_Left As Byte
    Private mMeter2_Peak_Right As Byte

    ''' <summary>
    ''' Readings come from indexes 3 through 10 in this order: meter 1 average left/right, meter 1
    ''' peak left/right, meter 2 average left/right, meter 2 peak left/right. Index 10 is the last
    ''' position within the 11-byte count reported by ByteCount. Each value is copied as a raw byte
    ''' with no scaling.
    ''' </summary>
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            mMeter1_Average_Left = oData(3)
            mMeter1_Average_Right = oData(4)
            mMeter1_Peak_Left = oData(5)
            mMeter1_Peak_Right = oData(6)
            mMeter2_Average_Left = oData(7)
            mMeter2_Average_Right = oData(8)
            mMeter2_Peak_Left = oData(9)
            mMeter2_Peak_Right = oData(10)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing and adds nothing to the document, so a caller that uses the returned node
    ''' gets Nothing for this response.
    ''' </summary>
    Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Return Nothing
    End Function

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_AudioLevelStatus
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 11
        End Get
    End Property

    Public Property Meter1_Average_Left() As Byte
        Get
            Return mMeter1_Average_Left
        End Get
        Set(ByVal value As Byte)
            mMeter1_Average_Left = value
        End Set
    End Property

    Public Property Meter1_Average_Right() As Byte
        Get
            Return mMeter1_Average_Right
        End Get
        Set(ByVal value As Byte)
            mMeter1_Average_Right = value
        End Set
    End Property

    Public Property Meter1_Peak_Left() As Byte
        Get
            Return mMeter1_Peak_Left
        End Get
        Set(ByVal value As Byte)
            mMeter1_Peak_Left = value
        End Set
    End Property

    Public Property Meter1_Peak_Right() As Byte
        Get
            Return mMeter1_Peak_Right
        End Get
        Set(ByVal value As Byte)
            mMeter1_Peak_Right = value
        End Set
    End Property

    Public Property Meter2_Average_Left() As Byte
        Get
            Return mMeter2_Average_Left
        End Get
        Set(ByVal value As Byte)
            mMeter2_Average_Left = value
        End Set
    End Property

    Public Property Meter2_Average_Right() As Byte
        Get
            Return mMeter2_Average_Right
        End Get
        Set(ByVal value As Byte)
            mMeter2_Average_Right = value
        End Set
    End Property

    Public Property Meter2_Peak_Left() As Byte
        Get
            Return mMeter2_Peak_Left
        End Get
        Set(ByVal value As Byte)
            mMeter2_Peak_Left = value
        End Set
    End Property

    Public Property Meter2_Peak_Right() As Byte
        Get
            Return mMeter2_Peak_Right
        End Get
        Set(ByVal value As Byte)
            mMeter2_Peak_Right = value
        End Set
    End Property
End Class

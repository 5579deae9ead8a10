' Decodes the lamp states of a control surface: twelve channel lamps plus the control room, studio
' and timer lamps. Each lamp state is one byte, stored as its enum. Fields change only when
' ValidateMessage accepts the buffer. The default indexed property gives one-based access to the
' channel array.
Imports System.Xml

Public Class SResp_ControlSurfaceLampStatus
    Inherits StatusResponse
    ''' <summary>
    ''' Upper bound 11 gives twelve slots, indexed 0 to 11 internally and 1 to 12 through Channels.
    ''' </summary>
    Private mChannels(11) As eChannelLamps
    Private mControlRoom As eMonitorLamps
    Private mStudio As eMonitorLamps
    Private mTimer As eTimerLamps

    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        If ValidateMessage(oData) Then
            ' Bytes 2 to 13 are channels 1 to 12, then the control room, studio and timer lamps.
            For i As Integer = 0 To mChannels.GetUpperBound(0)
                mChannels(i) = oData(2 + i)
            Next
            mControlRoom = oData(14)
            mStudio = oData(15)
            mTimer = oData(16)
        End If
    End Sub

    Public Overrides Function ToXML(ByVal parentNode As XmlNode, ByRef theDocument As XmlDocument) As XmlNode
        Return Nothing
    End Function

    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get
            Return eOpcodes.SRR_ControlSurfaceLampStatus
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 18
        End Get
    End Property

    ''' <summary>
    ''' ChannelNumber is one-based: 1 reads slot 0 and 12 reads slot 11. Outside 1 to 12 the getter
    ''' returns Program_1 and the setter does nothing, so an out-of-range number does not throw.
    ''' </summary>
    Default Public Property Channels(ByVal ChannelNumber) As eChannelLamps
        Get
            If ChannelNumber <= mChannels.Length And ChannelNumber > 0 Then
                Return mChannels(ChannelNumber - 1)
            End If
            Return eChannelLamps.Program_1
        End Get
        Set(ByVal Value As eChannelLamps)
            If ChannelNumber <= mChannels.Length And ChannelNumber > 0 Then
                mChannels(ChannelNumber - 1) = Value
            End If
        End Set
    End Property

    Public Property ControlRoom() As eMonitorLamps
        Get
            Return mControlRoom
        End Get
        Set(ByVal Value As eMonitorLamps)
            mControlRoom = Value
        End Set
    End Property

    Public Property Studio() As eMonitorLamps
        Get
            Return mStudio
        End Get
        Set(ByVal Value As eMonitorLamps)
            mStudio = Value
        End Set
    End Property

    Public Property Timer() As eTimerLamps
        Get
            Return mTimer
        End Get
        Set(ByVal Value As eTimerLamps)
            mTimer = Value
        End Set
    End Property
End Class

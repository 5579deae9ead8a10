''' <summary>
''' Sets the source (byte 4) and behavior (byte 5) of one channel input.
''' </summary>
Public Class CMD_AudioInputControl_SourceAndBehavior : Inherits CommandsWithChannelNumberAndInputId

    Private mSource As Protocol.eInputSources
    Private mBehavior As Protocol.eBehaviors

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_AudioInputControl_SourceAndBehavior
        End Get
    End Property

    ''' <summary>
    ''' A count of 5 leaves room for two payload bytes, 4 and 5, after channel and input.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 5
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' Source and behavior each take a whole byte and are neither packed nor masked. Each enum
        ' value must fit 0-255 for CByte.
        oDataBuffer(4) = CByte(mSource)
        oDataBuffer(5) = CByte(mBehavior)
    End Sub

    ''' <summary>
    ''' Both settings, along with channel and input, go into one response, so a single reply
    ''' describes the full state this command sets.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_AudioInputControl_SourceAndBehavior
        oResp.ChannelId = ChannelID
        oResp.InputId = mInputId
        oResp.Source = mSource
        oResp.Behavior = mBehavior
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property Source() As Protocol.eInputSources
        Get
            Return mSource
        End Get
        Set(ByVal Value As Protocol.eInputSources)
            mSource = Value
        End Set
    End Property

    Public Property Behavior() As Protocol.eBehaviors
        Get
            Return mBehavior
        End Get
        Set(ByVal Value As Protocol.eBehaviors)
            mBehavior = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

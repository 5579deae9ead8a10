''' <summary>
''' Sets the USB record source (byte 2) and the external input flags (byte 3).
''' </summary>
Public Class CMD_ExternalIO : Inherits Commands

    Private mUSBRecordSource As Protocol.eUSBRecordSources
    Private mExternalInputs As Protocol.eExternalInputs

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_ExternalIO_Control
        End Get
    End Property

    ''' <summary>
    ''' A count of 3 gives bytes 0-3: opcode, count, record source and the external input byte.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 3
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' The base call must come first because it sizes the buffer that bytes 2 and 3 fill.
        oDataBuffer(2) = CByte(mUSBRecordSource)
        ' Several input flags may be combined, but their total must fit one byte or CByte throws
        ' an OverflowException.
        oDataBuffer(3) = CByte(mExternalInputs)
    End Sub

    ''' <summary>
    ''' The record source and the input flags are copied as set into the external IO response,
    ''' matching the two bytes sent.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_ExternalIO_Control
        oResp.USBRecordSource = mUSBRecordSource
        oResp.ExternalInputs = mExternalInputs
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property USBRecordSource() As Protocol.eUSBRecordSources
        Get
            Return mUSBRecordSource
        End Get
        Set(ByVal Value As Protocol.eUSBRecordSources)
            mUSBRecordSource = Value
        End Set
    End Property

    Public Property ExternalInputs() As Protocol.eExternalInputs
        Get
            Return mExternalInputs
        End Get
        Set(ByVal Value As Protocol.eExternalInputs)
            mExternalInputs = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

''' <summary>
''' Sets the digital output sample rate of program 1 (byte 2) and program 2 (byte 3).
''' </summary>
Public Class CMD_DigitalOutputSampleRate : Inherits Commands

    Private mProgram1 As Protocol.eSampleRates
    Private mProgram2 As Protocol.eSampleRates

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_DigitalOutputSampleRate
        End Get
    End Property

    ''' <summary>
    ''' A count of 3 gives bytes 0-3. There is no channel, so the two rates follow opcode and count.
    ''' </summary>
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 3
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' Each rate enum is sent as a whole byte. A value above 255 makes CByte throw an
        ' OverflowException.
        oDataBuffer(2) = CByte(mProgram1)
        oDataBuffer(3) = CByte(mProgram2)
    End Sub

    ''' <summary>
    ''' Both program rates go into one response, mirroring the two bytes sent, with no channel
    ''' field.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_DigitalOutputSampleRate
        oResp.Program1 = mProgram1
        oResp.Program2 = mProgram2
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property Program1() As Protocol.eSampleRates
        Get
            Return mProgram1
        End Get
        Set(ByVal Value As Protocol.eSampleRates)
            mProgram1 = Value
        End Set
    End Property

    Public Property Program2() As Protocol.eSampleRates
        Get
            Return mProgram2
        End Get
        Set(ByVal Value As Protocol.eSampleRates)
            mProgram2 = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

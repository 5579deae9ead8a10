''' <summary>
''' Sets the phone control flags in byte 2.
''' </summary>
Public Class CMD_TelcoControl : Inherits Commands

    Private mControl As Protocol.eTelcoControl

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.CC_TelcoControl
        End Get
    End Property

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            ' A count of 2 gives a three-byte buffer, with the control flags at byte 2 after
            ' opcode and count.
            Return 2
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        MyBase.GetRawMessage(oDataBuffer)
        ' The combined flags must fit one byte, because CByte throws on any value above 255.
        oDataBuffer(2) = CByte(mControl)
    End Sub

    ''' <summary>
    ''' The telco response takes the control flags unchanged, so it reflects exactly the byte sent.
    ''' </summary>
    Public Overrides Function GetResponseFromCommand() As StatusResponse
        Dim oResp As New SResp_TelcoControl
        oResp.Control = mControl
        Return oResp
    End Function

#End Region 'Object Command Overrides

#Region "Public Functions"

    Public Property Control() As Protocol.eTelcoControl
        Get
            Return mControl
        End Get
        Set(ByVal Value As Protocol.eTelcoControl)
            mControl = Value
        End Set
    End Property

#End Region 'Public Functions

End Class

' Builds the six-byte message that carries one flash data byte to the FPGA devices picked by two
' selector bitmasks, with control bits alongside. GetRawMessage sizes the buffer to indices 0 to 5
' and calls the base. It then writes the selectors, control bits and data at bytes 2 to 5.
' FPGA_BufferSize reports that same length to callers, and no status request is paired with the
' command.
Option Strict On
Option Explicit On

Public Class CMD_FPGAUpdate : Inherits Commands

#Region "Private Members"

    Private mFlashData As Byte

    Private mDeviceSelector_1 As Protocol.eDeviceSelect_1
    Private mDeviceSelector_2 As Protocol.eDeviceSelect_2
    Private mDeviceControl As Protocol.eDeviceControlBits

#End Region 'Private Members

#Region "Public Shared Functions"

    Public Shared Function FPGA_BufferSize() As Integer
        Dim oCmd As New CMD_FPGAUpdate
        ' A throwaway instance supplies ByteCount, so the result is 5 + 1 = 6, the element count
        ' of a buffer redimensioned to upper bound 5.
        Return oCmd.ByteCount + 1
    End Function

#End Region 'Public Shared Functions

#Region "Object Command Overrides"

    Public Overrides ReadOnly Property ByteCount() As Byte
        Get
            Return 5
        End Get
    End Property

    Public Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
        Get
            Return Protocol.eOpcodes.AOC_FPGA_Update
        End Get
    End Property

    Public Overrides Sub GetRawMessage(ByRef oDataBuffer() As Byte)
        ReDim oDataBuffer(ByteCount)
        MyBase.GetRawMessage(oDataBuffer)
        oDataBuffer(2) = CByte(mDeviceSelector_1)
        oDataBuffer(3) = CByte(mDeviceSelector_2)
        oDataBuffer(4) = CByte(mDeviceControl)
        oDataBuffer(5) = mFlashData

    End Sub

    Public Sub ResetCommand()
        ' ORs in FPGA_Reset (2) without clearing other bits, so LastTransfer (1) followed by
        ' ResetCommand gives 3. The bit stays set in later messages until DeviceControl is
        ' assigned again.
        mDeviceControl = mDeviceControl Or Protocol.eDeviceControlBits.FPGA_Reset

    End Sub

#End Region 'Object Command Overrides


#Region "Public Functions"

    Public Property Data() As Byte
        Get
            Return mFlashData
        End Get
        Set(ByVal value As Byte)
            mFlashData = value
        End Set
    End Property


    Public Property DeviceSelector_1() As Protocol.eDeviceSelect_1
        Get
            Return mDeviceSelector_1
        End Get
        Set(ByVal value As Protocol.eDeviceSelect_1)
            mDeviceSelector_1 = value
        End Set
    End Property
    Public Property DeviceSelector_2() As Protocol.eDeviceSelect_2
        Get
            Return mDeviceSelector_2
        End Get
        Set(ByVal value As Protocol.eDeviceSelect_2)
            mDeviceSelector_2 = value
        End Set
    End Property
    Public Property DeviceControl() As Protocol.eDeviceControlBits
        Get
            Return mDeviceControl
        End Get
        Set(ByVal value As Protocol.eDeviceControlBits)
            mDeviceControl = value
        End Set
    End Property

    Public Overrides Function GetStatusRequest() As StatusRequests
        Return Nothing
    End Function

#End Region 'Public Functions
End Class

''' <summary>
''' Parses Intel HEX text one line at a time and writes the bytes of its data records, in file
''' order, into a memory stream that is then rewound for the caller. Record decodes one line by
''' fixed character positions into length, 16-bit address, type and data bytes. IntelHexFile reads
''' only each record's Type and Data, so addresses and extended-address records do not affect the
''' output. Block joins records whose addresses follow on from each other into one contiguous run.
''' </summary>
Public Class IntelHexFile
    ' This module was written to provide a structured view into
    ' an Intel Hex File
    Private mLinearMemoryImage() As Byte

    Public Sub New(ByRef InputStream As IO.StreamReader, ByRef OutputStream As IO.MemoryStream)
        Init(InputStream, OutputStream)
    End Sub

    ''' <summary>
    ''' The values run from 0 to 5 in the order of the Intel HEX record type byte, which lets Record
    ''' cast the parsed type byte straight to this enum.
    ''' </summary>
    Public Enum RecordTypes As Integer
        RT_Data
        RT_EOF
        RT_ExtendedSegmentAddress
        RT_StartSegmentAddress
        RT_ExtendedLinearAddress
        RT_StartLinearAddress
    End Enum


    Private Sub Init(ByRef inputStream As IO.StreamReader, ByRef outputStream As IO.MemoryStream)
        Dim strLine As String
        Dim iRecCount As Integer = 0

        While True
            strLine = inputStream.ReadLine()
            ' At end of stream ReadLine returns Nothing, which VB compares equal to "", so reading
            ' stops there or at the first blank line.
            If strLine = "" Then
                Exit While
            End If

            Dim Rec As New Record(strLine)
            If Rec.Type = RecordTypes.RT_Data Then
                iRecCount = iRecCount + 1
                ' We have a data record; write its bytes to the output
                outputStream.Write(Rec.Data, 0, Rec.Data.Length)
            End If

        End While

        ' Rewinding lets the caller read the written bytes from the start without seeking first.
        outputStream.Seek(0, IO.SeekOrigin.Begin)

    End Sub

End Class

Public Class Block
    Dim mAddress As Integer
    Dim mSize As Integer
    Dim mData() As Byte

    Public Sub New(ByRef oRecord As Record)

        ReDim mData(oRecord.Data.Length - 1)
        Array.Copy(oRecord.Data, mData, mData.Length)

        mAddress = oRecord.Address
        mSize = mData.Length

    End Sub

    Public Function Add(ByRef oRecord As Record) As Boolean

        Dim fRet As Boolean = False

        ' A record is appended only if it starts exactly where the block ends. For example, a
        ' block at &H100 of size 16 accepts a record at &H110; any other record returns False and
        ' leaves the block unchanged.
        If (mAddress + mSize = oRecord.Address) Then
            ' OK we can add this record on
            Dim iOldLen As Integer = mData.Length
            ' The old length is captured before the resize so the new bytes are copied in right
            ' after the existing ones.
            ReDim Preserve mData(mData.Length + oRecord.Data.Length - 1)
            oRecord.Data.CopyTo(mData, iOldLen)
            mSize = mSize + oRecord.Data.Length
            fRet = True
        End If

        Return (fRet)

    End Function

    Public ReadOnly Property Address() As Integer
        Get
            Return (mAddress)
        End Get
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            Return (mSize)
        End Get
    End Property

    Public ReadOnly Property Data() As Byte()
        Get
            Return (mData)
        End Get
    End Property

End Class

Public Class Record
    Private mRecLen As UInt32
    Private mOffset As UInt32
    Private mRecType As IntelHexFile.RecordTypes
    Private mData() As Byte

    ''' <summary>
    ''' These are character indices into the line. Index 0 is the ':' start code, and each byte
    ''' takes two hex characters.
    ''' </summary>
    Public Enum RecordOffsets As Integer
        RO_RecordLength = 1
        RO_AddressOffset = 3
        RO_RecordType = 7
        RO_DataStart = 9
    End Enum

    Public Sub New(ByVal strRecord As String)

        Dim data As Byte() ' Buffer to store the string as bytes
        Dim asciiEncoding As New System.Text.ASCIIEncoding
        Dim ix As Integer
        Dim bOffset As Integer

        ' Upper-casing lets GetByte's letter arithmetic, which is based on 'A', also handle
        ' lowercase hex digits.
        strRecord = strRecord.ToUpper()

        data = asciiEncoding.GetBytes(strRecord)

        mRecLen = GetByte(data, RecordOffsets.RO_RecordLength)
        mOffset = GetWord(data, RecordOffsets.RO_AddressOffset)
        mRecType = CType(GetByte(data, RecordOffsets.RO_RecordType), IntelHexFile.RecordTypes)

        ' For any other record type, mData is never assigned.
        If (mRecType = IntelHexFile.RecordTypes.RT_Data) Then
            ReDim mData(CInt(mRecLen) - 1)
            bOffset = RecordOffsets.RO_DataStart
            ' For ":0300300002337A1E", the length is 3, the address is &H30 and the type is 0, so
            ' the data bytes 02, 33 and 7A are read from indices 9, 11 and 13.
            For ix = 0 To CInt(mRecLen) - 1
                mData(ix) = GetByte(data, bOffset)
                bOffset += 2
            Next
        End If

    End Sub

    Public ReadOnly Property Type() As IntelHexFile.RecordTypes
        Get
            Return (mRecType)
        End Get
    End Property

    Public ReadOnly Property Data() As Byte()
        Get
            Return (mData)
        End Get
    End Property

    Public ReadOnly Property Address() As Integer
        Get
            Return (CType(mOffset, Integer))
        End Get
    End Property

    Private Function GetByte(ByRef bInput() As Byte, ByVal iOffset As Integer) As Byte
        Dim HiNibble As Byte
        Dim LoNibble As Byte
        ' A code above 57 ('9') is taken as a hex letter, so 'C' (67) gives 67-65+10 = 12. Digits
        ' instead subtract 48 ('0').
        If bInput(iOffset + 1) > 57 Then
            LoNibble = CType(bInput(iOffset + 1) - 65 + 10, Byte)
        Else
            LoNibble = CType(bInput(iOffset + 1) - 48, Byte)
        End If
        If bInput(iOffset) > 57 Then
            HiNibble = CType(bInput(iOffset) - 65 + 10, Byte)
        Else
            HiNibble = CType(bInput(iOffset) - 48, Byte)
        End If
        ' For "3A", the high nibble 3 is shifted to 48 and added to 10, which gives 58.
        HiNibble = HiNibble << 4
        Return CType(HiNibble + LoNibble, Byte)

    End Function

    ' This function is BIG ENDIAN
    Private Function GetWord(ByRef bInput() As Byte, ByVal iOffset As Integer) As UInt32
        Dim iTmp As UInt32
        iTmp = GetByte(bInput, iOffset)
        ' In "0030", the first pair becomes the high byte, so the result is 0*256 + &H30 = 48.
        iTmp = iTmp << 8
        iTmp = iTmp + GetByte(bInput, (iOffset + 2))
        Return iTmp
    End Function
End Class

Imports System.IO
Imports Jalvelin.Common
Imports Xunit

Public Class IntelHexFileTests

    <Fact>
    Public Sub DataRecordsInFileOrderUpToABlankLine()
        ' Data records come out in file order whatever their addresses: the record at 0100 comes
        ' before the one at 0000. The address record adds no bytes, and the record after the blank
        ' line is never written.
        Dim lines As String = String.Join(vbLf, {
            ":03010000AABBCCCB",
            ":020000040001F9",
            ":02000000DDEE33",
            ":00000001FF",
            "",
            ":0100100011DE"})
        Dim output As New MemoryStream()
        Dim hex As New IntelHexFile(New StreamReader(New MemoryStream(Text.Encoding.ASCII.GetBytes(lines))), output)
        Assert.Equal(New Byte() {&HAA, &HBB, &HCC, &HDD, &HEE}, output.ToArray())
        ' The output stream is left rewound to the start, ready to be read.
        Assert.Equal(0, output.Position)
    End Sub

End Class

' Stand-in for Visual Basic's MsgBox, which throws PlatformNotSupportedException on this machine
' (it requires System.Windows.Forms): it writes the prompt to standard error and answers OK.
Public Module MsgBoxStandIn
    Public Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
        Console.Error.WriteLine(Prompt)
        Return MsgBoxResult.Ok
    End Function
End Module

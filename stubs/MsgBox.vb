' Stand-in for Visual Basic's MsgBox, which needs Windows Forms and is not supported on Linux:
' it writes the prompt to the console instead of showing a dialog box.
Module ConsoleMsgBox

    Function MsgBox(ByVal Prompt As Object) As MsgBoxResult
        Console.WriteLine(Prompt)
        Return MsgBoxResult.Ok
    End Function

End Module

' Runs the duplicate check on an assignment XML file.
' Usage: mono Example.exe ASSIGNMENT_XML SALVAGE_PROVIDER_ID PARENT_SALVAGE_PROVIDER_ID
Module Example

    Sub Main(ByVal args() As String)
        Dim check As New EAI_Utils.clsDupCheck()
        Console.WriteLine(check.funreturnval(IO.File.ReadAllText(args(0)), args(1), args(2)))
    End Sub

End Module

''' <summary>
''' The library's example: prints a key's value, or sets it and saves the file.
''' Usage: FILE SECTION KEY [VALUE]
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        If args.Length = 3 Then
            Console.WriteLine(INIFile.GetValue(args(1), args(2), args(0)))
        ElseIf args.Length = 4 Then
            INIFile.SetValue(args(1), args(2), args(3), args(0))
        Else
            Console.Error.WriteLine("Usage: FILE SECTION KEY [VALUE]")
            Environment.Exit(1)
        End If
    End Sub
End Module

' Calls the library as a caller would: the disk space of a path, and the directory accounts
' whose name holds a text.
Module Program

    Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.WriteLine("usage: example.sh PATH NAME")
            Return
        End If
        Console.WriteLine(args(0) & ": " & clsFileSize.FormatBytes(clsUtils.GetSpaceFree(args(0))) & " free of " & clsFileSize.FormatBytes(clsUtils.GetSpaceTotal(args(0))))
        For Each drUser As DataRow In clsAD.ADUserFind(args(1)).Rows
            Console.WriteLine(drUser("Account") & " (" & drUser("Description") & ")")
        Next
    End Sub

End Module

' Stand-in for Windows Explorer (explorer.exe), the host program that opens folders, selects files
' and opens links. It opens nothing: it reports what it was asked to open on standard error.
Module Explorer
    Function Main(args As String()) As Integer
        Dim target = String.Join(" ", args)
        If target.StartsWith("/select,", StringComparison.OrdinalIgnoreCase) Then
            Console.Error.WriteLine("explorer: select " & target.Substring(8).Trim(""""c))
        ElseIf target <> "" Then
            Console.Error.WriteLine("explorer: open " & target)
        End If
        Return 0
    End Function
End Module

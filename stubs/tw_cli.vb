' Stand-in for 3ware's tw_cli.exe and the RAID controller it talks to, neither of which exists
' here. For "/cN show all" it prints cN.txt from its own folder: the report of controller N, as set
' by whoever runs it, with CR LF line ends as tw_cli.exe prints them on Windows.
Module tw_cli
    Function Main(args As String()) As Integer
        ' Under MONO_IOMAP=all the path arrives as "DIR\tw_cli.exe", so '\' is read as '/'.
        Dim folder As String = Path.GetDirectoryName(Environment.GetCommandLineArgs()(0).Replace("\"c, "/"c))
        Dim report As String = ""
        If args.Length = 3 AndAlso args(0).StartsWith("/c") AndAlso String.Join(" ", args, 1, 2) = "show all" Then
            report = Path.Combine(folder, args(0).Substring(1) & ".txt")
        End If
        If Not File.Exists(report) Then
            Console.WriteLine("Error: (CLI:003) Specified controller does not exist.")
            Return 1
        End If
        For Each line As String In File.ReadAllLines(report)
            Console.Write(line & vbCrLf)
        Next
        Return 0
    End Function
End Module

''' <summary>
''' Stand-in for Windows' regsvr32, which this host lacks. Only "regsvr32 [/s] file": the file's
''' full path is added, once, to a plain text store at the path in the environment variable
''' REGSVR32_REGISTERED, else registered-servers.txt in the temp folder. /s keeps it silent; a
''' file that isn't there fails with exit code 3.
''' </summary>
Module regsvr32

    Function Main(ByVal args() As String) As Integer
        Dim files() As String = args.Where(Function(a) a.ToLower() <> "/s").ToArray()
        Dim silent As Boolean = files.Length < args.Length
        If files.Length <> 1 Then
            Console.Error.WriteLine("Usage: regsvr32 [/s] file")
            Return 1
        End If
        If Not System.IO.File.Exists(files(0)) Then
            If Not silent Then Console.Error.WriteLine("The module """ & files(0) & """ failed to load.")
            Return 3
        End If
        '
        Dim store As String = Environment.GetEnvironmentVariable("REGSVR32_REGISTERED")
        If String.IsNullOrEmpty(store) Then store = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "registered-servers.txt")
        Dim fullPath As String = System.IO.Path.GetFullPath(files(0))
        Dim registered As New List(Of String)
        If System.IO.File.Exists(store) Then registered.AddRange(System.IO.File.ReadAllLines(store))
        If Not registered.Contains(fullPath) Then
            registered.Add(fullPath)
            System.IO.File.WriteAllLines(store, registered)
        End If
        If Not silent Then Console.WriteLine("Registered " & fullPath & ".")
        Return 0
    End Function

End Module

''' <summary>
''' Stand-in for Windows' netsh and the firewall behind it, which this host lacks. Only
''' "netsh advfirewall firewall add rule" and "... delete rule" with key=value arguments. The
''' rules live in a plain text file, one rule a line as tab-separated key=value pairs, at the path
''' in the environment variable NETSH_FIREWALL_RULES, else firewall-rules.txt in the temp folder.
''' </summary>
Module netsh

    Function RulesFile() As String
        Dim path As String = Environment.GetEnvironmentVariable("NETSH_FIREWALL_RULES")
        If String.IsNullOrEmpty(path) Then path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "firewall-rules.txt")
        Return path
    End Function

    ''' <summary>Reads key=value words, or one stored rule split at its tabs. Keys are lower case.</summary>
    Function ParseRule(ByVal words As IEnumerable(Of String)) As Dictionary(Of String, String)
        Dim rule As New Dictionary(Of String, String)
        For Each word As String In words
            Dim equalsAt As Integer = word.IndexOf("="c)
            If equalsAt > 0 Then rule(word.Substring(0, equalsAt).ToLower()) = word.Substring(equalsAt + 1)
        Next
        Return rule
    End Function

    ''' <summary>
    ''' A rule matches when every given value equals its own, in any case; name=all matches any
    ''' name.
    ''' </summary>
    Function Matches(ByVal rule As Dictionary(Of String, String), ByVal filter As Dictionary(Of String, String)) As Boolean
        For Each pair As KeyValuePair(Of String, String) In filter
            If pair.Key = "name" AndAlso pair.Value.ToLower() = "all" Then Continue For
            If Not rule.ContainsKey(pair.Key) OrElse
                Not String.Equals(rule(pair.Key), pair.Value, StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    Function Main(ByVal args() As String) As Integer
        If args.Length < 5 OrElse String.Join(" ", args, 0, 2).ToLower() <> "advfirewall firewall" _
            OrElse args(3).ToLower() <> "rule" Then
            Console.Error.WriteLine("netsh stand-in: only advfirewall firewall add rule and delete rule are supported.")
            Return 1
        End If
        Dim given As Dictionary(Of String, String) = ParseRule(args.Skip(4))
        If Not given.ContainsKey("name") Then
            Console.Error.WriteLine("A value for 'name' is missing.")
            Return 1
        End If
        Dim path As String = RulesFile()
        Dim lines As New List(Of String)
        If System.IO.File.Exists(path) Then lines.AddRange(System.IO.File.ReadAllLines(path))
        '
        Select Case args(2).ToLower()
            Case "add"
                lines.Add(String.Join(vbTab, given.Select(Function(pair) pair.Key & "=" & pair.Value)))
                System.IO.File.WriteAllLines(path, lines)
                Console.WriteLine("Ok.")
                Return 0
            Case "delete"
                Dim deleted As Integer = lines.RemoveAll(Function(line) Matches(ParseRule(line.Split(vbTab(0))), given))
                If deleted = 0 Then
                    Console.WriteLine("No rules match the specified criteria.")
                    Return 1
                End If
                System.IO.File.WriteAllLines(path, lines)
                Console.WriteLine("Deleted " & deleted & " rule(s).")
                Console.WriteLine("Ok.")
                Return 0
        End Select
        Console.Error.WriteLine("netsh stand-in: unknown command " & args(2) & ".")
        Return 1
    End Function

End Module

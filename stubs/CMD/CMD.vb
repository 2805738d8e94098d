''' <summary>
''' Stand-in for Windows' command interpreter cmd.exe, which this host lacks. Only what AlveTo's
''' batch file uses: CMD /C "file" runs the file line by line, read in the OEM code page of the
''' current culture as cmd.exe reads it. A leading @ is dropped, REM lines
''' are skipped, SETLOCAL and ENDLOCAL hold no state here, ECHO prints its text, and CALL runs the
''' program it names from PATH with the line's arguments, split at their double quotes as Windows
''' splits them. A failing CALL does not stop the lines after it.
''' </summary>
Module CMD

    ''' <summary>
    ''' Splits a command line as Windows programs do: blanks separate arguments outside double
    ''' quotes, a double quote opens or closes a quoted part and is dropped, and backslashes are kept
    ''' unless they stand before a double quote, where each pair gives one backslash and an odd one
    ''' makes the quote plain text.
    ''' </summary>
    Function SplitWindowsArguments(ByVal commandLine As String) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New System.Text.StringBuilder()
        Dim inQuotes As Boolean = False
        Dim hasArgument As Boolean = False
        Dim i As Integer = 0
        While i < commandLine.Length
            Dim c As Char = commandLine(i)
            If c = "\"c Then
                Dim backslashes As Integer = 0
                While i < commandLine.Length AndAlso commandLine(i) = "\"c
                    backslashes += 1
                    i += 1
                End While
                If i < commandLine.Length AndAlso commandLine(i) = """"c Then
                    current.Append("\"c, backslashes \ 2)
                    If backslashes Mod 2 = 1 Then
                        current.Append(""""c)
                        i += 1
                    End If
                Else
                    current.Append("\"c, backslashes)
                End If
                hasArgument = True
                Continue While
            End If
            If c = """"c Then
                inQuotes = Not inQuotes
                hasArgument = True
            ElseIf (c = " "c OrElse c = vbTab) AndAlso Not inQuotes Then
                If hasArgument Then result.Add(current.ToString())
                current.Clear()
                hasArgument = False
            Else
                current.Append(c)
                hasArgument = True
            End If
            i += 1
        End While
        If hasArgument Then result.Add(current.ToString())
        Return result
    End Function

    ''' <summary>
    ''' Runs one command line and returns its exit code. Mono splits the argument string that it
    ''' hands on as a POSIX shell does, so each argument goes in single quotes.
    ''' </summary>
    Function RunCommand(ByVal commandLine As String) As Integer
        Dim words As List(Of String) = SplitWindowsArguments(commandLine)
        If words.Count = 0 Then Return 0
        Dim quoted As New List(Of String)
        For Each word As String In words.Skip(1)
            quoted.Add("'" & word.Replace("'", "'\''") & "'")
        Next
        Dim si As New ProcessStartInfo(words(0), String.Join(" ", quoted))
        si.UseShellExecute = False
        Try
            Using p As Process = Process.Start(si)
                p.WaitForExit()
                Return p.ExitCode
            End Using
        Catch ex As System.ComponentModel.Win32Exception
            Console.Error.WriteLine("'" & words(0) & "' is not recognized as a command or program.")
            Return 9009
        End Try
    End Function

    Function Main(ByVal args() As String) As Integer
        Dim switchAt As Integer = Array.FindIndex(args, Function(a) a.ToUpper() = "/C")
        If switchAt < 0 OrElse switchAt = args.Length - 1 Then
            Console.Error.WriteLine("CMD stand-in: only CMD /C <batch file> is supported.")
            Return 1
        End If
        Dim fileBAT As String = String.Join(" ", args, switchAt + 1, args.Length - switchAt - 1)
        If Not System.IO.File.Exists(fileBAT) Then
            Console.Error.WriteLine("The system cannot find the batch file " & fileBAT & ".")
            Return 1
        End If
        '
        Dim errorLevel As Integer = 0
        For Each line As String In System.IO.File.ReadAllLines(fileBAT, System.Text.Encoding.GetEncoding( _
                Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage))
            Dim command As String = line.Trim()
            If command.StartsWith("@") Then command = command.Substring(1).TrimStart()
            Dim blank As Integer = command.IndexOfAny({" "c, vbTab(0)})
            Dim word As String = If(blank < 0, command, command.Substring(0, blank)).ToUpper()
            Dim rest As String = If(blank < 0, "", command.Substring(blank + 1))
            Select Case word
                Case "", "REM", "SETLOCAL", "ENDLOCAL"
                Case "ECHO"
                    Console.WriteLine(rest)
                Case "CALL"
                    errorLevel = RunCommand(rest)
                Case Else
                    errorLevel = RunCommand(command)
            End Select
        Next
        Return errorLevel
    End Function

End Module

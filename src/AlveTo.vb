''' <summary>
''' Adds firewall rules for the program FSch.exe, which sits in the parent folder of this helper's
''' own folder, and registers its type library if present. Main works out that folder from the
''' helper's path and picks German, French or English by which readme file exists there.
''' GetStringFromID supplies the readme names and the localized rule names and descriptions, with
''' LanguageNameFromCode normalizing the language first. Main collects netsh and regsvr32 commands
''' in a list, and Launch_Process_CMD writes them to a temporary batch file. It then runs that file
''' once, through an elevated and hidden CMD.
''' </summary>
Module AlveTo
    ''' <summary>
    ''' Passed to ShowWindow as nCmdShow, and 0 hides the window.
    ''' </summary>
    Private Const SW_HIDE As Integer = 0

    Private Declare Auto Function ShowWindow Lib "user32.dll" _
    Alias "ShowWindow" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean

    Private Declare Auto Function GetConsoleWindow Lib "kernel32.dll" _
    () As IntPtr

    ''' <summary>
    ''' Keys for GetStringFromID. Each one has a French, a German and a default English text.
    ''' </summary>
    Enum StringID
        SID_ReadMeTxt = 1
        SID_ReadMeRtf = 2
        SID_RuleName = 3
        SID_RuleDesc = 4
    End Enum

    ''' <summary>
    ''' Matching ignores case because of ToUpper, so "fr", "Fr" and "FRENCH" all give "French". Any
    ''' other input, including "", falls through to "English". Nothing passed in throws at ToUpper.
    ''' </summary>
    Public ReadOnly Property LanguageNameFromCode(ByVal inLanguage As String) As String
        Get
            Const localeName_fr As String = "French"
            Const localeName_de As String = "German"
            Const localeName_en As String = "English"
            Dim name = inLanguage.ToUpper()
            If name = "FRENCH" OrElse name = "FR" Then
                LanguageNameFromCode = localeName_fr
            ElseIf name = "GERMAN" OrElse name = "DE" Then
                LanguageNameFromCode = localeName_de
            Else
                LanguageNameFromCode = localeName_en
            End If
        End Get
    End Property

    ''' <summary>
    ''' The language is first normalized to "French", "German" or "English" and then upper-cased, so
    ''' it matches these upper-case labels whatever form the caller used. An ID outside the four
    ''' falls through every case and returns "" at the end.
    ''' </summary>
    Private Function GetStringFromID(ByVal aStringID As StringID, ByVal language As String) As String
        Select Case aStringID
            Case StringID.SID_ReadMeTxt
                Select Case LanguageNameFromCode(language).ToUpper()
                    Case "FRENCH" : Return "LisezMoi.txt"
                    Case "GERMAN" : Return "Bitte lesen!.txt"
                    Case Else : Return "ReadMe.txt"
                End Select
            Case StringID.SID_ReadMeRtf
                Select Case LanguageNameFromCode(language).ToUpper()
                    Case "FRENCH" : Return "LisezMoi.rtf"
                    Case "GERMAN" : Return "Bitte lesen!.rtf"
                    Case Else : Return "ReadMe.rtf"
                End Select
            Case StringID.SID_RuleName
                Select Case LanguageNameFromCode(language).ToUpper()
                    Case "FRENCH" : Return "FastTrack Schedule 10 (Version française)"
                    Case "GERMAN" : Return "FastTrack Schedule 10 (Deutsch Version)"
                    Case Else : Return "FastTrack Schedule 10"
                End Select
            Case StringID.SID_RuleDesc
                Select Case LanguageNameFromCode(language).ToUpper()
                    Case "FRENCH" : Return "FastTrack Schedule 10 (français), un logiciel de gestion de projet primé"
                    Case "GERMAN" : Return "FastTrack Schedule 10 (Deutsch), ein preisgekrönter Projektmanagement Software"
                    Case Else : Return "FastTrack Schedule 10, an award-winning Project Management Software"
                End Select
        End Select
        Return ""
    End Function

    Private Function Launch_Process_CMD(ByVal listOfCommands As List(Of String)) As String
        ' An empty list returns "" before any batch file is written or any process is started.
        If listOfCommands.Count = 0 Then Return ""
        '
        Dim script As String
        Dim sw As System.IO.StreamWriter
        '
        Dim fileBAT As String
        Dim p As System.Diagnostics.Process
        Dim cmdOut As String
        '
        For Each item As String In listOfCommands
            ' Blank items are still printed here, but the loop below leaves them out of the
            ' script.
            Console.WriteLine(item)
        Next
        '
        script = ""
        sw = Nothing
        fileBAT = ""
        '
        script += "@REM Do not use " & Chr(34) & "echo off" & Chr(34) & _
        " to not affect any child calls."
        script += vbCrLf
        '
        script += vbCrLf & "@SETLOCAL"
        script += vbCrLf
        '
        For Each item As String In listOfCommands
            ' The leading "@" on each line hides that line's echo without turning echo off for the
            ' whole file.
            If item <> "" Then
                script += vbCrLf & "@ECHO Execute: " & item
                ' CALL lets a command that is itself a batch file return control here, so later
                ' commands still run.
                script += vbCrLf & "@CALL " & item
                script += vbCrLf
            End If
        Next
        '
        script += vbCrLf
        ' ENDLOCAL closes the SETLOCAL above, so environment changes made by the commands do not
        ' outlast the script.
        script += vbCrLf & "@ENDLOCAL"
        script += vbCrLf
        '
        fileBAT = System.IO.Path.GetTempPath() & "FSch-FW.bat"
        '
        If System.IO.File.Exists(fileBAT) Then System.IO.File.Delete(fileBAT)
        ' The file name is fixed, so any copy left by an earlier run is deleted first.
        ' CMD reads a batch file in the OEM code page, so the script is written in it too.
        Dim oem As System.Text.Encoding = System.Text.Encoding.GetEncoding( _
            System.Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage)
        ' False overwrites rather than appends. The writer is closed before the file is locked and
        ' read back.
        sw = New System.IO.StreamWriter(fileBAT, False, oem)
        sw.Write(script)
        sw.Flush()
        sw.Close()
        sw = Nothing
        ' Held open for reading alone until the run ends, so that no other process can rewrite the
        ' file while the elevation prompt waits.
        Dim lockBAT As New System.IO.FileStream(fileBAT, System.IO.FileMode.Open, _
            System.IO.FileAccess.Read, System.IO.FileShare.Read)
        '
        p = New System.Diagnostics.Process()
        '
        Dim si As New System.Diagnostics.ProcessStartInfo( _
            "CMD", "/C " & Chr(34) & fileBAT & Chr(34))
        ' Stays "" unless starting CMD raises Win32Exception. So "" means CMD started or was
        ' skipped, not that the commands succeeded, because no exit code is read.
        cmdOut = ""
        ' Hidden keeps the elevated CMD window out of sight, matching the hidden console in Main.
        si.WindowStyle = ProcessWindowStyle.Hidden
        si.CreateNoWindow = True
        ' "runas" asks Windows for elevation, which netsh firewall changes and regsvr32
        ' registration need.
        si.Verb = "runas"
        '
        p.StartInfo = si
        Try
            ' Runs only what was written above, not what another process put there before the lock.
            If New System.IO.StreamReader(lockBAT, oem).ReadToEnd() = oem.GetString(oem.GetBytes(script)) Then
                p.Start()
                ' 900000 ms is 15 minutes. After that the method goes on whether or not CMD has
                ' finished.
                p.WaitForExit(900000)
            End If
        Catch ex As System.ComponentModel.Win32Exception
            ' A declined elevation prompt ends here, and nothing has run.
            cmdOut = ex.Message
        End Try
        p.Close()
        ' The lock is released only after the wait, and it must be released before the file can be
        ' deleted below.
        lockBAT.Close()
        '
        Console.WriteLine(cmdOut)
        '
        si = Nothing
        p = Nothing
        '
        If System.IO.File.Exists(fileBAT) Then System.IO.File.Delete(fileBAT)
        '
        Return cmdOut    ' Launch_Process_CMD
        '
    End Function

    ''' <summary>
    ''' Expects args(0) to be this executable's full path. It exits quietly when no folder can be
    ''' derived or when FSch.exe is not found.
    ''' </summary>
    Sub Main()
        Dim hWnd As IntPtr = GetConsoleWindow()
        ShowWindow(hWnd, SW_HIDE)
        '
        Dim args() As String = System.Environment.GetCommandLineArgs
        '
        Dim aHelperFolder As String = ""
        Dim aWorkingFolder As String = ""
        '
        Dim lstCmdStrings As List(Of String)
        Dim cmdString As String
        '
        Dim aLanguage As String = ""
        '
        aHelperFolder = args(0)
        ' A path with no backslash has no folder part, so nothing is attempted.
        If aHelperFolder = "" Or aHelperFolder.LastIndexOf("\") < 0 Then
            Exit Sub
        End If
        aHelperFolder = _
            aHelperFolder.Substring(0, aHelperFolder.LastIndexOf("\"))
        ' For example, "C:\App\Helper\AlveTo.exe" gives "C:\App\Helper" and then "C:\App\".
        aWorkingFolder = _
            aHelperFolder.Substring(0, aHelperFolder.LastIndexOf("\") + 1)
        ' The substring above already ends in "\", so this matters only for short inputs. For
        ' "C:\AlveTo.exe" the helper folder is "C:", which has no "\", so the working folder
        ' becomes "" and FSch.exe is looked up relative to the current directory.
        If ((aWorkingFolder.Length > 1) AndAlso _
            (aWorkingFolder.Substring(aWorkingFolder.Length - 1, 1) <> "\")) Then
            aWorkingFolder += "\"
        End If
        '
        If Not System.IO.File.Exists(aWorkingFolder & "FSch.exe") Then
            Exit Sub
        Else
            ' Every command below builds on this same path, so the rules and the type library
            ' apply only to this copy of the program.
            Console.WriteLine("FTS: " & aWorkingFolder & "FSch.exe")
        End If
        '
        If (System.IO.File.Exists(aWorkingFolder & _
                    GetStringFromID(StringID.SID_ReadMeTxt, "German")) _
            Or System.IO.File.Exists(aWorkingFolder & _
                    GetStringFromID(StringID.SID_ReadMeRtf, "German"))) Then
            ' German is tested before French, so a folder holding both sets of readme files is
            ' treated as German.
            aLanguage = "German"
        ElseIf (System.IO.File.Exists(aWorkingFolder & _
                GetStringFromID(StringID.SID_ReadMeTxt, "French")) _
            Or System.IO.File.Exists(aWorkingFolder & _
                    GetStringFromID(StringID.SID_ReadMeRtf, "French"))) Then
            aLanguage = "French"
        Else
            aLanguage = "English"
        End If
        ' From here on aLanguage is always one of the three names that GetStringFromID recognizes.
        Console.WriteLine("WorkLanguage: " & aLanguage)
        '
        '
        lstCmdStrings = New List(Of String)
        cmdString = ""
        '
        Console.WriteLine("Remove Any Existing Rules for Program: " & aWorkingFolder)
        ' name="all" deletes every rule bound to this program path, whatever its name, so a rerun
        ' replaces the old rules instead of adding duplicates.
        cmdString = _
            "netsh advfirewall firewall delete rule  name=" & Chr(34) _
            & "all" & Chr(34) & " program=" & Chr(34) & aWorkingFolder _
            & "FSch.exe" & Chr(34)
        lstCmdStrings.Add(cmdString)
        '
        cmdString = _
            "netsh advfirewall firewall delete rule  name=" & Chr(34) _
            & "all" & Chr(34) & " program=" & Chr(34) & aWorkingFolder _
            & "FSch.exe" & Chr(34)
        lstCmdStrings.Add(cmdString)
        '
        Console.WriteLine("Add New Firewall Rules for Program: " & aWorkingFolder)
        '
        ' TCP IN (New)
        cmdString = _
            "netsh advfirewall firewall add rule  name=" & Chr(34) _
            & GetStringFromID(StringID.SID_RuleName, aLanguage) & " (TCP-In)" _
            & Chr(34) & " desc=" & Chr(34) & _
            GetStringFromID(StringID.SID_RuleDesc, aLanguage) & Chr(34) _
            & " dir=in action=allow enable=yes protocol=TCP " _
            & " program=" & Chr(34) _
            & aWorkingFolder & "FSch.exe" & Chr(34)
        ' Each rule's name is the localized name plus a protocol and direction suffix, for example
        ' "(TCP-In)". This keeps the four rules apart in the firewall list.
        lstCmdStrings.Add(cmdString)
        '
        ' TCP OUT (New)
        cmdString = _
            "netsh advfirewall firewall add rule  name=" & Chr(34) _
            & GetStringFromID(StringID.SID_RuleName, aLanguage) & " (TCP-Out)" _
            & Chr(34) & " desc=" & Chr(34) & _
            GetStringFromID(StringID.SID_RuleDesc, aLanguage) & Chr(34) _
            & " dir=out action=allow enable=yes protocol=TCP " _
            & " program=" & Chr(34) _
            & aWorkingFolder & "FSch.exe" & Chr(34)
        lstCmdStrings.Add(cmdString)
        '
        ' UDP IN (New)
        cmdString = _
            "netsh advfirewall firewall add rule  name=" & Chr(34) _
            & GetStringFromID(StringID.SID_RuleName, aLanguage) & " (UDP-In)" _
            & Chr(34) & " desc=" & Chr(34) & _
            GetStringFromID(StringID.SID_RuleDesc, aLanguage) & Chr(34) _
            & " dir=in action=allow enable=yes protocol=UDP " _
            & " program=" & Chr(34) _
            & aWorkingFolder & "FSch.exe" & Chr(34)
        lstCmdStrings.Add(cmdString)
        '
        ' UDP OUT (New)
        cmdString = _
            "netsh advfirewall firewall add rule  name=" & Chr(34) _
            & GetStringFromID(StringID.SID_RuleName, aLanguage) & " (UDP-Out)" _
            & Chr(34) & " desc=" & Chr(34) & _
            GetStringFromID(StringID.SID_RuleDesc, aLanguage) & Chr(34) _
            & " dir=out action=allow enable=yes protocol=UDP " _
            & " program=" & Chr(34) _
            & aWorkingFolder & "FSch.exe" & Chr(34)
        ' Four allow rules result: TCP and UDP, each inbound and outbound.
        lstCmdStrings.Add(cmdString)
        '
        If System.IO.File.Exists(aWorkingFolder & "FSch.tlb") Then
            Console.WriteLine("Register Type Library: " & aWorkingFolder & "FSch.tlb")
            ' /s suppresses regsvr32's message boxes, which the hidden window could not show.
            cmdString = _
                "regsvr32 /s " & Chr(34) & aWorkingFolder & "FSch.tlb" & Chr(34)
            ' The library is registered last, after the firewall changes. The whole list then runs
            ' in one elevated batch, so there is a single elevation prompt.
            lstCmdStrings.Add(cmdString)
        End If
        '
        Launch_Process_CMD(lstCmdStrings)
        ' 
    End Sub

End Module

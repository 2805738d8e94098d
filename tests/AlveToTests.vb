Imports System.IO
Imports Xunit

' AlveTo.exe writes its batch file under one fixed name, so no two runs may overlap.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test lays out an install in a temp folder, as on Windows but in one Linux folder whose
''' file names carry the backslashes (App\FSch.exe, App\Helper\AlveTo.exe), and starts AlveTo.exe
''' there under Mono as the README does, with the stand-ins of stubs/ on PATH and their stores in
''' the same folder.
''' </summary>
Public Class AlveToTests
    Implements IDisposable

    Private ReadOnly root As String = Directory.CreateTempSubdirectory("alveto-").FullName
    Private ReadOnly install As String = root & "/App\"
    Private ReadOnly fschExe As String = install & "FSch.exe"
    Private ReadOnly rulesFile As String = root & "/rules.txt"
    Private ReadOnly registeredFile As String = root & "/registered.txt"

    Public Sub New()
        Directory.CreateDirectory(root & "/tmp")
        InstallHelper(install & "Helper\")
    End Sub

    ''' <summary>Copies the built AlveTo.exe and its DLL stand-in to the given folder prefix.</summary>
    Private Sub InstallHelper(ByVal helperFolder As String)
        For Each name As String In {"AlveTo.exe", "AlveTo.exe.config"}
            File.Copy(Path.Combine(AppContext.BaseDirectory, name), helperFolder & name)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    Private Function Run(Optional ByVal exePath As String = "App\Helper\AlveTo.exe", Optional ByVal standInsOnPath As Boolean = True) As String
        Dim si As New ProcessStartInfo("mono", {exePath})
        si.WorkingDirectory = root
        si.RedirectStandardOutput = True
        si.Environment("PATH") = If(standInsOnPath, Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../stubs/bin")) _
            & ":", "") & Environment.GetEnvironmentVariable("PATH")
        si.Environment("TMPDIR") = root & "/tmp/"
        si.Environment("NETSH_FIREWALL_RULES") = rulesFile
        si.Environment("REGSVR32_REGISTERED") = registeredFile
        Using p As Process = Process.Start(si)
            Dim output As String = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(120000))
            Assert.Equal(0, p.ExitCode)
            Return output
        End Using
    End Function

    Private Function RulesOf(ByVal program As String) As String()
        Return File.ReadAllLines(rulesFile).Where(Function(line) line.EndsWith(vbTab & "program=" & program)).ToArray()
    End Function

    <Fact>
    Public Sub WithoutFSchExeOrABackslashInItsPathItEndsAtOnce()
        Assert.Equal("", Run())
        ' FSch.exe one real folder above, but the path that mono is given holds no backslash.
        Directory.CreateDirectory(root & "/Helper")
        File.WriteAllText(root & "/FSch.exe", "")
        InstallHelper(root & "/Helper/")
        Assert.Equal("", Run("Helper/AlveTo.exe"))
        Assert.False(File.Exists(rulesFile))
        Assert.Empty(Directory.GetFileSystemEntries(root & "/tmp"))
    End Sub

    Private Sub AssertLanguage(ByVal language As String, ByVal mark As String)
        Dim output As String = Run()
        Assert.Contains("FTS: " & fschExe & vbLf, output)
        Assert.Contains("WorkLanguage: " & language & vbLf, output)
        Dim rules() As String = RulesOf(fschExe)
        Assert.Equal(4, rules.Length)
        Assert.All(rules, Sub(rule) Assert.Contains(mark, rule))
    End Sub

    <Fact>
    Public Sub ReadmeFilesPickTheLanguageOfTheRules()
        File.WriteAllText(fschExe, "")
        AssertLanguage("English", "an award-winning")
        File.WriteAllText(install & "LisezMoi.rtf", "")
        AssertLanguage("French", "(Version française) (")
        File.WriteAllText(install & "Bitte lesen!.txt", "")
        AssertLanguage("German", "(Deutsch Version) (")
        File.Delete(install & "LisezMoi.rtf")
        AssertLanguage("German", "(Deutsch Version) (")
    End Sub

    <Fact>
    Public Sub FSchExeEndsWithExactlyItsFourRulesAndOtherProgramsKeepTheirs()
        File.WriteAllText(fschExe, "")
        Dim otherRule As String = "name=Other" & vbTab & "program=/opt/other.exe"
        File.WriteAllLines(rulesFile, {"name=Old FSch rule" & vbTab & "program=" & fschExe, otherRule})
        Dim output As String = Run()
        Assert.Contains("netsh advfirewall firewall delete rule  name=""all"" program=""" & fschExe & """" & vbLf, output)
        Dim rules() As String = RulesOf(fschExe)
        Assert.Equal(4, rules.Length)
        For Each kind As String() In {({"TCP", "In"}), ({"TCP", "Out"}), ({"UDP", "In"}), ({"UDP", "Out"})}
            Assert.Single(rules, Function(rule) rule.Contains(" (" & kind(0) & "-" & kind(1) & ")" & vbTab) _
                AndAlso rule.Contains(vbTab & "dir=" & kind(1).ToLower() & vbTab & "action=allow" & vbTab & "enable=yes" _
                    & vbTab & "protocol=" & kind(0) & vbTab))
        Next
        Assert.Contains(otherRule, File.ReadAllLines(rulesFile))
        Assert.Empty(Directory.GetFileSystemEntries(root & "/tmp"))
        ' CMD fails to start, as when the elevation prompt is declined: the helper still ends
        ' normally and leaves no batch file.
        Run(standInsOnPath:=False)
        Assert.Empty(Directory.GetFileSystemEntries(root & "/tmp"))
    End Sub

    <Fact>
    Public Sub TypeLibraryIsRegisteredAfterTheFirewallCommandsOnlyWhenThere()
        File.WriteAllText(fschExe, "")
        Assert.DoesNotContain("regsvr32", Run())
        Assert.False(File.Exists(registeredFile))
        File.WriteAllText(install & "FSch.tlb", "")
        Dim executed() As String = Run().Split(vbLf).Where(Function(line) line.StartsWith("Execute: ")).ToArray()
        Assert.Equal({install & "FSch.tlb"}, File.ReadAllLines(registeredFile))
        Assert.Equal(7, executed.Length)
        Assert.StartsWith("Execute: regsvr32 /s ", executed.Last())
    End Sub

End Class

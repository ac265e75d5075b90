Imports System.Diagnostics
Imports System.IO

Public Class StartTests

    <Fact>
    Public Sub ScriptInTheExeRunsAndPrintsWhatItComputed()
        RunScript("string 6 x 7 = ",
                  "code 1 0 11 6 0 11 7 3 0",
                  "code 23 5 0 0 2 0 1 9",
                  "code 0")
        Assert.Equal("6 x 7 = 42" & vbCrLf, ConsoleText())
        Assert.Equal(42, EngineObj.prog.intvarbs(0))
    End Sub

    <Fact>
    Public Sub ProgramExitsByItselfWhenTheScriptEnds()
        Dim runtime As String = GetType(MainForm).Assembly.Location
        Dim dir As String = Path.GetDirectoryName(runtime)
        Dim target As String = Path.Combine(dir, "EndsAlone.exe")
        File.Copy(runtime, target, True)
        File.Copy(runtime & ".config", target & ".config", True)
        MakeImage.WriteImage(target, Header.Concat({"string done", "code 23 5 0 0 9 0"}))
        Dim info As New ProcessStartInfo("mono", target) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim errors As String = p.StandardError.ReadToEnd()
            Assert.True(p.WaitForExit(30000))
            Assert.Equal(0, p.ExitCode)
            Assert.Equal("", errors)
        End Using
    End Sub

End Class

Imports System.Diagnostics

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
        Using p As Process = StartImage("EndsAlone", "", "string done", "code 23 5 0 0 9 0")
            Assert.True(p.WaitForExit(30000))
            Assert.Equal(0, p.ExitCode)
            Assert.DoesNotContain("Exception", p.StandardError.ReadToEnd())
        End Using
    End Sub

End Class

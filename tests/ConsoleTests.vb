Imports System.Diagnostics
Imports System.IO

Public Class ConsoleTests

    <Fact>
    Public Sub PrintWritesValuesJoinsAndLineEnds()
        RunScript("string A", "string BC", "float 2.5",
                  "code 1 0 11 7 0 0  39 2 11 1 0 0 11 9 0 0  25 0 18 0 0 0  32 0 5 1 0 0",
                  "code 23 5 0 0 2 0 1 19 0 1 23 0 1 21 2 11 1 0 0 1 9",
                  "code 23 38 33 11 65 0 0 1 36 33 11 6 0 11 7 3 0 1 33 5 1 0 0 1 5 1 2 8",
                  "code 23 41 64 5 1 0 0 0 28 5 0 0 9",
                  "code 23 5 0 0 0  23 5 1 0 34  0")
        Assert.Equal("A72.5BC9" & vbCrLf & "A42" & "2" & vbTab & "A" & vbCrLf, ConsoleText())
    End Sub

    <Fact>
    Public Sub ConsoleStatementsClearShowAndSetTheCursor()
        Dim form As MainForm = RunScript("string gone", "string kept",
                                         "code 23 5 0 0 9  3  23 5 1 0 9  9 11 3 0 0  29 11 1 0 0  0")
        Assert.Equal("kept" & vbCrLf, ConsoleText())
        Assert.True(Engine.Output.Visible)
        Assert.False(Engine.ZWinForm.Visible)
        Assert.Equal(Engine.ZWinForm.sizey, Engine.Output.Height)
        Assert.Equal(Cursors.WaitCursor, Cursor.Current)
        Cursor.Current = Cursors.Default
    End Sub

    <Fact>
    Public Sub AutoConsoleShowsTheConsoleWhenAScriptPrints()
        RunScript("string hi", "code 23 5 0 0 9 0")
        Assert.True(Engine.Output.Visible)
        Assert.Equal("hi" & vbCrLf, ConsoleText())
    End Sub

    <Fact>
    Public Sub ConsoleMenuSwitchesModesAndClears()
        Dim form As MainForm = RunScript("string hi", "code 23 5 0 0 9 0")
        form.MiNoConsole.PerformClick()
        Assert.False(Engine.Output.Visible)
        Assert.True(Engine.ZWinForm.Visible)
        form.MiMiniConsole.PerformClick()
        Assert.True(Engine.Output.Visible And Engine.ZWinForm.Visible)
        Assert.Equal(Engine.ZWinForm.sizey - 60, Engine.Output.Top)
        form.MiFullConsole.PerformClick()
        Assert.True(Engine.Output.Visible)
        Assert.False(Engine.ZWinForm.Visible)
        form.MiAutoConsole.PerformClick()
        Assert.Equal(0, Engine.ConsoleFlag)
        Assert.False(Engine.Output.Visible)
        form.MiClearConsole.PerformClick()
        Assert.Equal("", ConsoleText())
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndTheOwner()
        Dim form As MainForm = RunScript("string Version 2.5", "code 122 5 0 0 0 0")
        Dim shown As String = WithDialog(Sub() form.MiAbout.PerformClick())
        Assert.StartsWith(" PocketZeusRunTimeKR|Version 2.5" & vbCrLf & vbCrLf & "This application was created by Zeus", shown)
        form = RunImage({"menu 0", "globals 1 1 1", "owner Jane Doe", "code 0"})
        shown = WithDialog(Sub() form.MiAbout.PerformClick())
        Assert.Equal(" PocketZeusRunTimeKR|Version 2.5" & vbCrLf & vbCrLf & "Programmed by Jane Doe with Zeus", shown)
    End Sub

    <Fact>
    Public Sub InstructionsOpenTheHelpPageOrShowTheScriptsText()
        Dim dir As String = Path.GetDirectoryName(GetType(MainForm).Assembly.Location)
        If Directory.Exists(Path.Combine(dir, "help")) Then Directory.Delete(Path.Combine(dir, "help"), True)
        Dim form As MainForm = RunScript("string Press keys", "code 133 5 0 0 0 0")
        Assert.Equal("Instructions|Press keys", WithDialog(Sub() form.MiInstructions.PerformClick()))

        Dim bin As String = Path.Combine(Path.GetTempPath(), "zeus-browser")
        Directory.CreateDirectory(bin)
        Directory.CreateDirectory(Path.Combine(dir, "help"))
        File.WriteAllText(Path.Combine(dir, "help", "pocketzeusruntimekr.htm"), "<p>help</p>")
        File.WriteAllText(Path.Combine(bin, "iexplore.exe"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & bin & "/opened""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "iexplore.exe")).WaitForExit()
        File.Delete(Path.Combine(bin, "opened"))
        Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
        Try
            form = RunScript("code 0")
            form.MiInstructions.PerformClick()
            Dim waited As Integer = 0
            Do Until File.Exists(Path.Combine(bin, "opened")) OrElse waited > 100
                Threading.Thread.Sleep(50)
                waited += 1
            Loop
            Assert.Equal("file://" & dir & "\help\pocketzeusruntimekr.htm", File.ReadAllText(Path.Combine(bin, "opened")).Trim())
        Finally
            Directory.Delete(Path.Combine(dir, "help"), True)
        End Try
    End Sub

    <Fact>
    Public Sub QuitEndsTheRunningProgram()
        Using p As Process = StartImage("Quits", "", "code 8 11 100 0 0 2 0")
            Click("Quits", 13, 9)
            Click("Quits", 28, 55)
            Assert.True(p.WaitForExit(20000))
            Assert.Equal(0, p.ExitCode)
            Assert.DoesNotContain("Exception", p.StandardError.ReadToEnd())
        End Using
    End Sub

End Class

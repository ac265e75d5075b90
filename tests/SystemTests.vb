Imports System.Diagnostics

Public Class SystemTests

    <Fact>
    Public Sub RegistryValuesOutliveTheRunAndGiveTheOwner()
        RunScript("string Software\ZeusTest", "string Name", "string abc", "string ControlPanel\Owner", "string Owner", "string Jo",
                  $"code 170 682 {N(1)} {S(0)} {S(1)} {S(2)}  170 682 {N(1)} {S(3)} {S(4)} {S(5)}  0")
        RunScript("string Software\ZeusTest", "string Name",
                  $"code 23 170 683 {N(1)} {S(0)} {S(1)} 0  41 115 1 9",
                  $"code 170 684 {N(1)} {S(0)} {S(1)}  23 170 683 {N(1)} {S(0)} {S(1)} 0 9",
                  $"code 23 170 681 {N(1)} {S(0)} 0  170 681 {N(1)} {S(0)} 1 9  0")
        Assert.Equal("abcJo" & vbCrLf & vbCrLf & "01" & vbCrLf, ConsoleText())
    End Sub

    <Fact>
    Public Sub ClipboardCarriesTextWithinAndBetweenPrograms()
        RunScript("string copied", "code 127 " & S(0) & "  23 128 0 9  0")
        Assert.Equal("copied" & vbCrLf, ConsoleText())
        Using other As Process = StartImage("ClipOwner", "", "string from another program", "code 127 " & S(0) & "  8 " & N(100) & " 2 6")
            RunScript("code 23 128 0 9  0")
            Assert.Equal("from another program" & vbCrLf, ConsoleText())
            other.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub RegisteredKeysTypedIntoTheWindowAreFollowed()
        Later(500, Sub()
                       Click("PocketZeusRunTimeKR", 100, 100)
                       Process.Start("xdotool", "key a b").WaitForExit()
                       Application.DoEvents()
                       Process.Start("xdotool", "keydown c").WaitForExit()
                   End Sub)
        RunScript($"code 120 {N(65)}  120 {N(67)}  8 {N(2000)}",
                  $"code 23 116 {N(65)} 0 116 {N(65)} 1 116 {N(66)} 1 117 {N(67)} 1 117 {N(65)} 1 9  121 {N(67)}  23 116 {N(67)} 0 9  0")
        Process.Start("xdotool", "keyup c").WaitForExit()
        Assert.Equal("10010" & vbCrLf & "0" & vbCrLf, ConsoleText())
    End Sub

End Class

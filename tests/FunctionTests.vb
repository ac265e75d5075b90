Imports System.Diagnostics

Public Class FunctionTests

    ''' <summary>
    ''' A print statement of function number fn with its operand expressions, then a line end.
    ''' </summary>
    Private Function Fn(ByVal number As Integer, ParamArray operands() As String) As String
        Return "code 23 41 " & number & " " & String.Join(" ", operands) & " 1 9"
    End Function

    Private Function F(ByVal i As Integer) As String
        Return "18 " & i & " 0 0"
    End Function

    <Fact>
    Public Sub StringFunctions()
        RunScript("string abcdef", "string X", "string XY", "string c", "string a-b-c", "string -", "string +", "string  pad ",
                  "string ", "string hello world", "string X4", "string ab", "string ef", "string 0.00", "float 2.5", "string name=ann&id=7", "string id=", "string &",
                  Fn(61, S(0), N(2), N(3)), Fn(62, S(0), N(2)), Fn(63, S(0), N(2)), Fn(60, S(0), N(1), S(3)), Fn(64, S(0)),
                  Fn(65, S(4), S(5), S(6), "0"), Fn(98, S(7), S(8)), Fn(99, S(7), S(8)), Fn(100, S(7), S(8)),
                  Fn(96, S(9)), Fn(97, S(1)), Fn(103, S(9)), Fn(105, S(0), N(2), S(1)), Fn(106, S(0), N(2), N(0), S(2)),
                  Fn(101, S(0), S(11)), Fn(102, S(0), S(12)), Fn(102, S(0), S(11)), Fn(130, N(255), S(10)), Fn(42, F(0), S(13)), Fn(104, S(14), N(1), S(15), S(16)), "code 0")
        Assert.Equal("bcd|ab|ef|3|6|a+b+c|pad| pad|pad |HELLO WORLD|x|Hello world|aXbcdef|aXYdef|1|1|0|00FF|2.50|7|",
                     ConsoleText().Replace(vbCrLf, "|"))
    End Sub

    <Fact>
    Public Sub LookupTables()
        RunScript("string none", "string a", "string B", "string c",
                  Code($"23 41 13 {S(0)} {N(1)} #e1 5 1 0 0 5 2 0 0 5 3 0 10 @e1 1 41 13 {S(0)} {N(5)} #e2 5 1 0 0 5 3 0 10 @e2 1 9
                         23 41 46 {N(99)} {N(2)} #e3 11 10 0 0 11 20 0 0 11 30 0 10 @e3 1 41 15 {N(-1)} {N(1)} 5 2 0 0 #e4 5 1 0 0 5 3 0 0 5 2 0 10 @e4 1 9  0"))
        Assert.Equal("Bnone|302|", ConsoleText().Replace(vbCrLf, "|"))
    End Sub

    <Fact>
    Public Sub NumberFunctions()
        RunScript("float -2.7", "float 16", "float 2", "float 10", "float 2.5", "float 0",
                  Fn(73, F(0)), Fn(93, F(1)), Fn(87, F(2), F(3)), Fn(85, F(2), F(3)), Fn(86, F(2), F(3)), Fn(88, F(4)),
                  Fn(82, F(0)), Fn(78, F(0)), Fn(134, F(0)), Fn(79, F(5)), Fn(57, N(4), N(4)), Fn(84, F(3)), Fn(94), "code 0")
        Assert.Equal("2.7|4|1024|10|2|2|-3|-2|-2|1|4|1|3|", ConsoleText().Replace(vbCrLf, "|"))
    End Sub

    <Fact>
    Public Sub TimeFunctions()
        RunScript($"code 135 {N(3)}  41 {N(300)}  107  30 {N(5)}  8 {N(100)}", Fn(28, N(1)), Fn(27, N(1)), $"code 23 135 {N(3)} 1 9  0")
        Dim lines() As String = ConsoleText().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Matches("^\d\d:\d\d:\d\d$", lines(0))
        Assert.Equal(DateTime.Now.ToString("yyyy-MM-dd"), lines(1))
        Assert.InRange(CInt(lines(2)), 400, 2000)
        Assert.Equal(5, Engine.GASlice)
    End Sub

    <Fact>
    Public Sub ArgumentsOfTheCommandLineReachTheScript()
        Using p As Process = StartImage("WithArgs", "first second", "string Software\ZeusTest", "string Args",
                                        $"code 170 682 {N(1)} {S(0)} {S(1)} 41 24 {N(2)} 0 0  0")
            Assert.True(p.WaitForExit(20000))
        End Using
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ZeusTest")
            Assert.Equal("second", key.GetValue("Args"))
        End Using
    End Sub

End Class

Imports System.Linq

Public Class StatementTests

    <Fact>
    Public Sub AssignmentsAndExpressions()
        RunScript("float 1.5", "float 2", "float 3", "string ab", "string cd",
                  "code 1 0 11 2 0 11 3 1 11 4 3 0  1 1 11 7 0 11 2 4 0  1 2 11 7 0 11 2 10 0  1 3 11 7 0 11 3 8 0",
                  "code 1 4 11 12 0 11 10 5 11 1 6 11 3 7 0  25 0 18 0 0 18 1 1 18 2 3 0  32 0 5 0 0 5 1 1 0",
                  $"code 39 5 {N(2)} {N(77)}  33 8 3 {N(1)} {N(2)} {N(99)}  1 1000001 {N(5)}  1 6 21 5 {N(2)} 0 45 8 3 {N(1)} {N(2)} 1 2 1000001 1 0",
                  $"code 1 16 {N(7)}  25 16 18 0 0 0  32 16 {S(0)}  0")
        Dim ints() As Integer = EngineObj.prog.intvarbs
        Assert.Equal({20, 4, 3, 1, 10, 0, 181, 77}, ints.Take(8).ToArray())
        Assert.Equal(99, ints(15))
        Assert.Equal(5, EngineObj.globintvarbs(1))
        Assert.Equal(10.5F, EngineObj.prog.floatvarbs(0))
        Assert.Equal("abcd", EngineObj.prog.stringvarbs(0))
        Assert.Equal({7, 1.5F, "ab"}, {ints(16), EngineObj.prog.floatvarbs(16), EngineObj.prog.stringvarbs(16)})
    End Sub

    <Fact>
    Public Sub IncDecBitsFloatsPeekAndPoke()
        RunScript("float 1.5", "string 9", "float 40000", "string 4.5",
                  Code($"1 0 {N(5)}  25 0 18 0 0 0  32 0 {S(0)}  125 1 0  125 2 0  125 3 0  126 1 0  126 2 0  126 2 0
                        25 2 18 1 0 0  125 2 2  32 1 {S(1)}  125 3 1
                        123 1 {N(4)} {N(1)}  131 2 {N(9)} {N(1)}  1 3 124 {N(5)} {N(2)} 0 132 2 {N(9)} 1 0
                        25 1 139 {N(0)} {N(0)} {N(192)} {N(63)} 0 0  140 18 0 0 0 1 5 1 6 1 7 1 8
                        51 11 #spot 0 0 {N(42)}  1 9 41 50 11 #spot 0 0 0 0  0 @spot 0"))
        Dim ints() As Integer = EngineObj.prog.intvarbs
        Assert.Equal({5, 16, 0, 2}, ints.Take(4).ToArray())
        Assert.Equal({0.5F, 1.5F}, EngineObj.prog.floatvarbs.Take(2).ToArray())
        Assert.Equal("10", EngineObj.prog.stringvarbs(0))
        Assert.Equal({40001.0F, 5.5F}, {EngineObj.prog.floatvarbs(2), CSng(EngineObj.prog.stringvarbs(1))})
        Assert.Equal(BitConverter.GetBytes(1.5F).Select(Function(b) CInt(b)).ToArray(), ints.Skip(5).Take(4).ToArray())
        Assert.Equal(42, ints(9))
    End Sub

    <Fact>
    Public Sub ControlFlow()
        RunScript("float 1.5", "float 2", "float 0", "float 1", "float 0.5", "string abc",
                  Code($"5 #sub  2 #skip  1 0 {N(99)}
                        @skip 11 #t1 #f1 {N(3)} 2 {N(2)} 0  1 1 {N(1)}  2 #e1  @f1 1 1 {N(2)}  @e1
                        11 #t2 #f2 {N(1)} 2 {N(2)} 0  1 2 {N(1)}  2 #e2  @f2 1 2 {N(2)}  @e2
                        14 #t3 #f3 18 0 0 0 1 18 1 0 0 0  1 3 {N(1)}  @f3
                        66 #t4 #f4 {S(0)} 0 {S(0)} 0  1 4 {N(1)}  @f4
                        16 {N(1)} @var 6 0 {N(4)} {N(1)} #after  1 5 2 5 0 2 6 1 0  17 #var @after
                        67 18 2 0 0 @fvar 2 0 18 3 0 0 18 4 0 0 #fafter  125 1 7  68 #fvar @fafter
                        108 {N(2)}  111 {N(1)} #c2  1 8 {N(1)}  2 #endsel  @c2 111 {N(2)} #c3  1 8 {N(2)}  2 #endsel  @c3 112  1 8 {N(9)}  @endsel
                        45 {N(1)} #endtable #b0 #b1 @endtable  @b0 1 9 {N(100)} 2 #cont  @b1 1 9 {N(200)}  @cont
                        52 {N(0)} #endt #g0 @endt  0
                        @sub 1 0 {N(1)} 6
                        @g0 1 10 {N(7)} 6
                        @t1 @t2 @t3 @t4"))
        Assert.Equal({1, 1, 2, 1, 1, 10, 4, 3, 2, 200, 7}, EngineObj.prog.intvarbs.Take(11).ToArray())
        Assert.Equal(1, Engine.EndCommandReached)
    End Sub

    <Fact>
    Public Sub FunctionsSubsAndClearing()
        RunScript("float 1.5", "float 2", "string x", "string <", "string >",
                  Code($"1 0 70 #fadd #r1 2 {N(3)} 2 {N(4)} 99 @r1 0 0
                        25 0 71 #ff #r2 19 18 0 0 0 99 @r2 0 0
                        32 0 72 #fs #r3 23 {S(0)} 99 @r3 0 0
                        21 #fsub #r4 2 {N(1)} 23 {S(0)} 19 18 0 0 0 99 @r4
                        23 2 0 0 19 0 1 23 0 1 2 1000001 1 2 1000002 1 9
                        1 5 {N(5)}  44  1 6 2 5 0 11 1 1 0  1 1000003 {N(3)}  55  1 7 2 1000003 0 11 1 1 0  23 2 6 0 2 7 1 9
                        1 1000003 {N(3)}  56  23 2 6 0 2 1000003 1 9  0
                        @fadd 18 3 1 1  1 2 2 0 0 2 1 1 0  20 2 2 0 0
                        @ff 18 1 2 1  25 1 19 0 0 18 1 3 0  20 19 1 0 0
                        @fs 18 1 1 2  32 1 5 1 0 23 0 1 5 2 1 0  20 23 1 0 0
                        @fsub 18 1 1 1  1 1000001 41 36 0 0  1 1000002 41 43 0 0  20 0"))
        Assert.Equal("73<x>31|11|00|", ConsoleText().Replace(vbCrLf, "|"))
    End Sub

    <Fact>
    Public Sub OnErrorGoesToTheScriptsHandler()
        RunScript(Code($"31 1 #handler  1 0 11 1 0 11 0 10 0  1 2 {N(2)}  0  @handler 1 1 {N(1)}  0"))
        Assert.Equal({1, 1, 0}, EngineObj.prog.intvarbs.Take(3).ToArray())
        Assert.Equal(11, EngineObj.progdata.lasterrornum)
        Assert.Contains("zero", EngineObj.progdata.lasterrormsg)
    End Sub

End Class

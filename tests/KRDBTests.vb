Imports System.Linq

Public Class KRDBTests

    Private Function Fields(ByVal name As Integer, ByVal count As Integer, ByVal size As Integer) As String
        Return $"code 162 658 {N(1)} {N(0)} {S(name)}  162 658 {N(1)} {N(1)} {S(count)}  162 658 {N(1)} {N(2)} {S(size)}"
    End Function

    Private Function PrintRecord(ByVal record As Integer) As String
        Return $"code 23 162 655 {N(1)} {N(record)} 0  162 657 {N(1)} {N(0)} 1  162 657 {N(1)} {N(1)} 1  162 657 {N(1)} {N(2)} 1 9"
    End Function

    Private ReadOnly Open As String() = {"string .people.kdb",
        $"code 162 650 {N(1)} {S(0)} {N(4)}",
        $"code 162 652 {N(1)} {N(1)} {N(10)}  162 652 {N(1)} {N(2)} {N(0)}  162 652 {N(1)} {N(3)} {N(0)}"}

    <Fact>
    Public Sub RecordsAreAddedChangedReadCountedAndKeptInTheFile()
        IO.File.Delete(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(MainForm).Assembly.Location), "people.kdb"))
        RunScript(Open.Concat({"string ann", "string 7", "string 1.5", "string bob", "string 8", "string 2.5", "string cy", "string 9", "string 3.5", "string BOB",
                  Fields(1, 2, 3), "code 23 162 654 " & N(1) & " 0 9",
                  Fields(4, 5, 6), "code 23 162 654 " & N(1) & " 0 9",
                  Fields(7, 8, 9), "code 23 162 654 " & N(1) & " 0 9",
                  $"code 162 655 {N(1)} {N(2)}  162 658 {N(1)} {N(0)} {S(10)}  162 656 {N(1)} {N(2)}",
                  PrintRecord(1), PrintRecord(2), "code 23 162 653 " & N(1) & " 0 9",
                  "code 162 651 " & N(1) & " 0"}).ToArray())
        Assert.Equal("1|2|3|1ann71.5|1BOB82.5|3|".Replace("|", vbCrLf), ConsoleText())

        RunScript(Open.Concat({PrintRecord(3), "code 23 162 653 " & N(1) & " 0 9", "code 0"}).ToArray())
        Assert.Equal("1cy93.5|3|".Replace("|", vbCrLf), ConsoleText())

        RunScript(Open.Select(Function(line) line.Replace($"{S(0)} {N(4)}", $"{S(0)} {N(6)}")).Concat({"string dee", "string 10", "string 4.5",
                  Fields(1, 2, 3), "code 23 162 654 " & N(1) & " 0 9", PrintRecord(4), "code 0"}).ToArray())
        Assert.Equal("4|1dee104.5|".Replace("|", vbCrLf), ConsoleText())
    End Sub

    <Fact>
    Public Sub ReadingPastTheEndOrAClosedHandleGivesZero()
        RunScript(Open.Concat({PrintRecord(9), "code 162 651 " & N(1), PrintRecord(1), "code 0"}).ToArray())
        Assert.Equal("000|0|".Replace("|", vbCrLf), ConsoleText())
    End Sub

End Class

Imports System.IO
Imports System.Linq

Public Class FileTests

    Private ReadOnly Folder As String = Path.GetDirectoryName(GetType(MainForm).Assembly.Location)

    <Fact>
    Public Sub TextAndBinaryFilesAreWrittenAndReadBack()
        File.Delete(Path.Combine(Folder, "f.txt"))
        RunScript("string .f.txt", "string one", "string two", "string three", "string .b.bin", "string AB",
                  $"code 160 620 1 {S(0)} 1  160 622 1 {S(1)}  160 622 1 {S(2)}  160 621 1  160 620 1 {S(0)} 2  160 622 1 {S(3)}  160 621 1",
                  $"code 160 620 2 {S(0)} 0  23 159 623 2 1 9  23 160 625 2 1 9  23 160 624 2 1 9  160 626 2 {N(0)}  23 159 623 2 1 9  160 621 2",
                  $"code 23 159 629 {S(0)} 1 9  23 159 641 {S(0)} 1 9  23 159 638 {S(0)} {N(1)} 1 9",
                  $"code 160 620 3 {S(4)} 6  160 628 3 {S(5)}  23 160 639 3 1 9  160 626 3 {N(1)}  23 160 627 3 1 9  160 621 3",
                  "string .q.txt", "string a", "string b", "string .r.txt", "string xyz", "string PocketZeusRunTimeKR.Tests", "string beep.wav",
                  $"code 160 630 {S(6)} {S(7)}  160 631 {S(6)} {S(8)}  160 640 {S(9)} {S(10)}  23 159 641 {S(6)} 1 159 641 {S(9)} 1 9",
                  $"code 160 620 4 {S(9)} 1  160 628 4 {S(5)}  160 626 4 {N(0)}  160 628 4 {S(7)}  160 621 4  23 159 641 {S(9)} 1 160 620 3 {S(4)} 7 1 9",
                  $"code 160 628 3 {S(7)}  160 621 3  23 159 641 {S(4)} 1 9",
                  $"code 23 160 626 5 {N(0)} 1 9",
                  $"code 23 41 64 159 647 {S(11)} {S(12)} 0 0 1 9  0")
        Dim expected As String = "one|116|0|one|one|one" & vbLf & "two" & vbLf & "three" & vbLf & "|14|2|66|a" & vbLf & "b" & vbLf & "xyz|aB1|ABa|0|60|"
        Assert.Equal(expected, ConsoleText().Replace(vbCrLf, "|"))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersAreCopiedMovedDeletedAndChanged()
        Dim current As String = Directory.GetCurrentDirectory()
        File.WriteAllText(Path.Combine(Folder, "c.txt"), "x")
        File.Delete(Path.Combine(Folder, "moved.txt"))
        RunScript("string .c.txt", "string .copy.txt", "string .moved.txt", "string .sub", "string +sub",
                  $"code 23 160 634 {S(0)} {S(1)} 1 160 633 {S(1)} {S(2)} 1 160 632 {S(0)} 1 9",
                  $"code 23 159 638 {S(0)} {N(2)} 1 159 638 {S(2)} {N(2)} 1 9",
                  $"code 23 160 643 {S(3)} 1 160 644 {S(4)} 1 9  23 159 645 1 9  23 160 642 {S(4)} 1 9  0")
        Directory.SetCurrentDirectory(current)
        Assert.Equal("111|FalseTrue|11|" & Path.Combine(Folder, "sub") & "|1|", ConsoleText().Replace(vbCrLf, "|"))
    End Sub

    <Fact>
    Public Sub FileDialogListsTheFolderAndReturnsTheChoice()
        Directory.CreateDirectory(Path.Combine(Folder, "dlg", "inner"))
        File.WriteAllText(Path.Combine(Folder, "dlg", "a.txt"), "a")
        File.Delete(Path.Combine(Folder, "dlg", "b.txt"))
        Dim listed As String = ""
        WithDialog(Sub() RunScript("string .dlg\", "string Pick one", "string ", $"code 23 159 637 {N(1)} {S(0)} {S(1)} {S(2)} 1 9  0"),
                   Sub(box)
                       Dim dialog As PocketZeusRunTime.KR.FileDialog = CType(box, PocketZeusRunTime.KR.FileDialog)
                       listed = String.Join(",", dialog.Files.Items.Cast(Of ListViewItem).Select(Function(i) i.Text)) & "|" & dialog.MSG.Text
                       dialog.Files.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "a.txt").Selected = True
                       dialog.ButAction.PerformClick()
                   End Sub)
        Assert.Equal("..,inner,a.txt|Pick one", listed)
        Assert.Equal("a", File.ReadAllText(ConsoleText().Replace(vbCrLf, "")))
        File.WriteAllText(Path.Combine(Folder, "dlg", "b.txt"), "b")
        WithDialog(Sub() RunScript("string .dlg\", "string Pick one", "string ", $"code 23 159 637 {N(1)} {S(0)} {S(1)} {S(2)} 1 9  0"),
                   Sub(box)
                       Dim dialog As PocketZeusRunTime.KR.FileDialog = CType(box, PocketZeusRunTime.KR.FileDialog)
                       dialog.Files.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "a.txt").Selected = True
                       dialog.FName.Text = "b.txt"
                       dialog.ButAction.PerformClick()
                   End Sub)
        Assert.Equal("b", File.ReadAllText(ConsoleText().Replace(vbCrLf, "")))
        WithDialog(Sub() RunScript("string .dlg\", "string Save as", "string new.txt", $"code 23 159 637 {N(2)} {S(0)} {S(1)} {S(2)} 1 9  0"),
                   Sub(box) CType(box, PocketZeusRunTime.KR.FileDialog).ButAction.PerformClick())
        Assert.Equal(Path.Combine(Folder, "dlg", "new.txt"), Path.GetFullPath(ConsoleText().Replace(vbCrLf, "").Replace("\", "/")))
        WithDialog(Sub() RunScript("string .dlg\", "string Save as", "string new.txt", $"code 23 159 637 {N(2)} {S(0)} {S(1)} {S(2)} 1 9  0"),
                   Sub(box) CType(box, PocketZeusRunTime.KR.FileDialog).Button1.PerformClick())
        Assert.Equal(vbCrLf, ConsoleText())
    End Sub

End Class

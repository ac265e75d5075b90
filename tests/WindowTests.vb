Imports System.Linq
Imports System.Diagnostics
Imports System.IO

Public Class WindowTests

    Private Function Saved(ByVal name As String) As Bitmap
        Using stream As New FileStream(Path.Combine(Path.GetDirectoryName(GetType(MainForm).Assembly.Location), name), FileMode.Open)
            Return New Bitmap(stream)
        End Using
    End Function

    <Fact>
    Public Sub ShapesTextBitmapsAndPolygonsAreDrawnAndSaved()
        RunScript("string .win.bmp", "string .tile.bmp", "string Hi", "string .none.bmp",
                  $"code 155 597 {N(100)} {N(80)}  155 557 {N(0)} {N(0)} {N(255)}  155 552",
                  $"code 155 566 {N(255)} {N(0)} {N(0)}  155 562 {N(10)} {N(10)} {N(20)} {N(20)}",
                  $"code 155 565 {N(0)} {N(255)} {N(0)}  155 560 {N(0)} {N(50)} {N(60)} {N(50)}  155 563 {N(0)} {N(60)} {N(20)} {N(10)}",
                  $"code 155 558 {N(255)} {N(255)} {N(255)}  155 556 {S(2)} {N(35)} {N(60)}",
                  $"code 155 590 {N(0)} {N(20)} {N(20)}  155 591 {N(0)} {N(255)} {N(255)} {N(0)}  155 586 {N(0)} {N(0)} {N(0)} {N(5)} {N(5)}",
                  $"code 155 572 {N(0)} {N(70)} {N(50)}  155 599 {N(0)} {S(1)} {N(0)}",
                  $"code 155 571 {N(2)} {S(1)}  155 573 {N(2)} {N(255)} {N(255)} {N(0)}  155 572 {N(2)} {N(70)} {N(20)}",
                  $"code 155 601 {N(1)}  155 602 {N(1)} {N(40)} {N(0)}  155 602 {N(1)} {N(60)} {N(0)}  155 602 {N(1)} {N(50)} {N(20)}",
                  $"code 155 608 {N(1)} {N(255)} {N(255)} {N(255)}  155 604 {N(1)}",
                  $"code 155 580 {N(3)} {N(0)} {N(0)} {N(9)} {N(9)} {S(3)}  155 572 {N(3)} {N(0)} {N(0)}  155 599 {N(-1)} {S(0)} {N(0)}  0")
        Assert.Equal("", ConsoleText())
        Using window As Bitmap = Saved("win.bmp")
            Assert.Equal(New Size(100, 80), window.Size)
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb, window.GetPixel(15, 15).ToArgb)
            Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb, window.GetPixel(30, 50).ToArgb)
            Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb, window.GetPixel(0, 65).ToArgb)
            Assert.Equal(Color.FromArgb(255, 255, 0).ToArgb, window.GetPixel(75, 60).ToArgb)
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb, window.GetPixel(72, 52).ToArgb)
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb, window.GetPixel(72, 22).ToArgb)
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb, window.GetPixel(80, 30).ToArgb)
            Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb, window.GetPixel(50, 5).ToArgb)
            Dim text As Integer = 0
            For x As Integer = 35 To 55
                For y As Integer = 60 To 75
                    If window.GetPixel(x, y).ToArgb <> Color.Blue.ToArgb Then text += 1
                Next
            Next
            Assert.InRange(text, 5, 200)
        End Using
    End Sub

    <Fact>
    Public Sub ControlsAndTheScriptsMenuReportWhatTheUserDid()
        Later(500, Sub()
                       Engine.ZWinForm.ZeusButtonArray(0).PerformClick()
                       Click("PocketZeusRunTimeKR", 20, 83)
                       Process.Start("xdotool", "type ok").WaitForExit()
                       Application.DoEvents()
                       Engine.ZeusWindowForm.MI3.PerformClick()
                   End Sub)
        Dim form As MainForm = RunImage({"menu 1", "globals 1 1 1", "owner x", "string Go", "string Name", "string ", "string Pick",
                  $"code 155 550 {N(0)} {N(5)} {N(5)} {N(60)} {N(20)} {S(0)}  155 554 {N(0)} {N(5)} {N(30)} {N(60)} {N(20)} {S(1)}",
                  $"code 155 555 {N(0)} {N(5)} {N(55)} {N(80)} {N(20)} {S(2)}  155 582 {N(3)} {S(3)}  8 {N(2000)}",
                  $"code 23 44 5 {N(0)} {N(-1)} 1 9  23 44 47 1 9  23 44 6 {N(0)} 1 9  23 44 33 {N(0)} {N(0)} 1 9  0"})
        Assert.Equal("1|1|ok|3|".Replace("|", vbCrLf), ConsoleText())
        Assert.Equal("Name", Engine.ZWinForm.ZeusLabelArray(0).Text)
        Assert.Equal("Pick", form.MI3.Text)
        Assert.Contains(form.MI3, form.MiYourMenu.MenuItems.Cast(Of MenuItem))
    End Sub

End Class

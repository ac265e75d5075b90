Imports System.Linq
Imports System.Diagnostics
Imports System.IO

Public Class DeviceTests

    Private ReadOnly Folder As String = Path.GetDirectoryName(GetType(MainForm).Assembly.Location)

    <Fact>
    Public Sub SoundsReachTheDeviceOnlyWhenTheyAreWav()
        Dim log As String = Path.Combine(Folder, "sounds.log")
        File.Delete(log)
        File.WriteAllText(Path.Combine(Folder, "broken.wav"), "RIFF....not a wave")
        Environment.SetEnvironmentVariable("COREDLL_SOUND_LOG", log)
        RunScript("string .beep.wav", "string .broken.wav", "string PocketZeusRunTimeKR.Tests", "string beep.wav",
                  $"code 4 {S(0)}  4 {S(1)}  136 {S(2)} {S(3)}  0")
        Environment.SetEnvironmentVariable("COREDLL_SOUND_LOG", Nothing)
        Dim lines() As String = File.ReadAllLines(log)
        Assert.Equal(2, lines.Length)
        Assert.EndsWith("beep.wav format=1 channels=1 rate=8000 bits=8 bytes=16", lines(0))
        Assert.Equal("memory format=1 channels=1 rate=8000 bits=8 bytes=16", lines(1))
    End Sub

    <Fact>
    Public Sub SetTimeAndDateAreReadBackWithoutTouchingTheClock()
        Dim before As DateTime = DateTime.Now
        RunScript($"code 119 {N(2)} {N(14)} {N(2031)}  118 {N(13)} {N(45)} {N(30)}  23 41 27 {N(1)} 1 9  0")
        Assert.Equal("2031-02-14" & vbCrLf, ConsoleText())
        Assert.InRange(DateTime.Now, before, before.AddMinutes(1))
        Dim st As New SYSTEMTIME
        GetSystemTime(st)
        Assert.Equal(13, CInt(st.wHour))
        RunScript($"code 119 {N(DateTime.UtcNow.Month)} {N(DateTime.UtcNow.Day)} {N(DateTime.UtcNow.Year)}  118 {N(DateTime.UtcNow.Hour)} {N(DateTime.UtcNow.Minute)} {N(DateTime.UtcNow.Second)}  0")
    End Sub

    <Fact>
    Public Sub RunAppStartsAProgramWithTheFolderExpanded()
        Dim program As String = Path.Combine(Folder, "mark.sh")
        File.WriteAllText(program, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & Folder & "/mark.txt""" & vbLf)
        Process.Start("chmod", "+x " & program).WaitForExit()
        File.Delete(Path.Combine(Folder, "mark.txt"))
        RunScript("string +mark.sh", "string ~.data", $"code 10 {S(0)} {S(1)}  0")
        Dim waited As Integer = 0
        Do Until File.Exists(Path.Combine(Folder, "mark.txt")) OrElse waited > 100
            Threading.Thread.Sleep(50)
            waited += 1
        Loop
        Assert.Equal(Folder & "\data", File.ReadAllText(Path.Combine(Folder, "mark.txt")).Trim())
    End Sub

    <Fact>
    Public Sub MessageAndInputBoxesGiveTheUsersAnswer()
        Dim shown As String = WithDialog(Sub() RunScript("string Save?", "string Q", $"code 23 41 58 {S(0)} 11 4 0 0 5 1 0 10 1 9  0"),
                                         Sub(box) box.DialogResult = DialogResult.Yes)
        Assert.Equal("Q|Save?", shown)
        Assert.Equal("6" & vbCrLf, ConsoleText())
        WithDialog(Sub() RunScript("string Name?", "string Ask", "string none", $"code 23 41 59 {S(0)} {S(1)} 5 2 0 10 1 9  0"),
                   Sub(box)
                       box.Controls.OfType(Of TextBox).First().Text = "Ann"
                       box.AcceptButton.PerformClick()
                   End Sub)
        Assert.Equal("Ann" & vbCrLf, ConsoleText())
    End Sub

End Class

Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The serial port is one end of a pseudo-terminal pair; the test plays the device on the other.
''' </summary>
Public Class SerialTests

    <DllImport("libc")> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(ByVal fd As Integer, ByVal data() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function read(ByVal fd As Integer, ByVal data() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function close(ByVal fd As Integer) As Integer
    End Function

    Private ReadOnly Device As Integer

    Public Sub New()
        Device = posix_openpt(&H102)
        grantpt(Device)
        unlockpt(Device)
        Environment.SetEnvironmentVariable("COREDLL_COM1", Marshal.PtrToStringAnsi(ptsname(Device)))
    End Sub

    Private Sub Send(ByVal text As String)
        write(Device, Encoding.ASCII.GetBytes(text), New IntPtr(text.Length))
    End Sub

    Private Function Receive() As String
        Dim buffer(99) As Byte
        Return Encoding.ASCII.GetString(buffer, 0, read(Device, buffer, New IntPtr(100)).ToInt32)
    End Function

    Private Const Open As String = "code 145 500 11 1 0 0 1 11 1 0 0 0"

    <Fact>
    Public Sub PortSendsReceivesWaitsAndSetsItsLines()
        Dim received As String = ""
        Later(800, Sub()
                       received = Receive()
                       Send("xyz")
                   End Sub)
        Threading.Tasks.Task.Run(Sub()
                                     Threading.Thread.Sleep(2600)
                                     Send("Q")
                                     If Receive() = "?" Then Send("!")
                                     Threading.Thread.Sleep(500)
                                     Send("ABC")
                                     Threading.Thread.Sleep(500)
                                     Send(ChrW(3) & "U" & ChrW(1) & ChrW(3) & "B" & ChrW(2))
                                 End Sub)
        RunScript("string hi", "string ?", Code($"145 500 {N(1)} 1 {N(1)} 0  145 511 {N(1)} {S(0)}  8 {N(1500)}
                  23 145 502 {N(1)} 1 9  23 145 516 {N(1)} 1 9  23 145 503 {N(1)} 1 9  145 515 {N(1)} {N(0)}  8 {N(300)}  23 145 513 {N(1)} {N(200)} 1 9  23 145 513 {N(1)} {N(3000)} 1 9  23 145 518 {N(1)} {S(1)} {N(3000)} 1 9
                  145 520 {N(1)} {N(10)}  23 145 509 {N(1)} {N(1)} 1 145 510 {N(1)} {N(1)} 1 145 505 {N(1)} 1 145 506 {N(1)} 1 9
                  145 515 {N(1)} {N(1)}  1 13 {N(-1)}  @packet 145 517 {N(1)} #packet #packet {N(0)} 0 13 1 10 1 11 1 12 0  23 2 10 0 2 11 1 2 12 1 9
                  1 4 {N(-1)}  @id 145 522 {N(1)} #id #idx {N(3000)} 0 4 {N(66)}  @idx 23 2 4 1 2 5 1 2 6 1 2 7 1 9
                  145 501 {N(1)}  0"))
        close(Device)
        Assert.Equal("hi", received)
        Assert.Equal("3|120|yz|-1|81|33|1100|656667|33662|", ConsoleText().Replace(vbCrLf, "|"))
    End Sub

    <Fact>
    Public Sub GpsSentencesReadFromThePortGiveTheFix()
        Later(800, Sub() Send("$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,230394,003.1,W*6A" & vbCrLf &
                              "$GPGGA,123519,4807.038,N,01131.000,E,1,08,0.9,545.4,M,46.9,M,,*47" & vbCrLf))
        RunScript(Open, $"code 23 151 541 1 9  8 {N(1500)}  151 526 145 503 {N(1)} 0 0  145 501 {N(1)}",
                  "code 23 151 525 1 151 529 1 151 532 1 151 530 1 151 531 1 9  23 151 527 1 151 528 1 151 535 1 151 536 1 151 537 1 151 538 1 9",
                  "code 23 151 541 1 151 542 1 9",
                  "string $GPRMC,010101,A,1111.111,N,02222.222,E,0,0,010101,,*00\n", "string " & String.Concat(Enumerable.Repeat("$GPGSV,1,1,00*79\n", 190)),
                  "string $GPRMC,020202,A,5000.000,N,00800.000,E,0,0,020202,,*00\n$GPGGA,020202,5000.000,N,00800.000,E,1,05,0.9,10.0,M,46.9,M,,*00\n",
                  $"code 151 526 {S(0)}  151 526 {S(1)}  151 526 {S(2)}  23 151 530 1 9  0")
        close(Device)
        Assert.StartsWith("0|14807.038N01131.000E|12351923039408545.4084.4022.4|4811730011516667|00800.000|", ConsoleText().Replace(vbCrLf, "|"))
    End Sub

End Class

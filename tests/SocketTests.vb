Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks

Public Class SocketTests

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Private Shared Function Exchange(ByVal client As TcpClient, ByVal send As String) As String
        Dim stream As NetworkStream = client.GetStream()
        stream.Write(Encoding.ASCII.GetBytes(send), 0, send.Length)
        Dim buffer(99) As Byte
        Return Encoding.ASCII.GetString(buffer, 0, stream.Read(buffer, 0, 100))
    End Function

    ''' <summary>
    ''' Code that waits (pausing 50 ms) until the socket value read by query of socket sock
    ''' compares as cmp (0 =, 2 &gt;) with value.
    ''' </summary>
    Private Function WaitFor(ByVal label As String, ByVal query As Integer, ByVal sock As Integer, ByVal cmp As Integer, ByVal value As Integer) As String
        Return $"@{label} 8 {N(50)} 11 #{label}x #{label} 165 {query} {N(sock)} 0 0 {cmp} {N(value)} 0 @{label}x "
    End Function

    <Fact>
    Public Sub ScriptConnectsExchangesDataAndReportsAFailedConnect()
        Dim server As New TcpListener(IPAddress.Loopback, FreePort())
        server.Start()
        Dim peer As Task(Of String) = Task.Run(Function()
                                                   Dim client As TcpClient = server.AcceptTcpClient()
                                                   Dim buffer(99) As Byte
                                                   Dim got As String = Encoding.ASCII.GetString(buffer, 0, client.GetStream().Read(buffer, 0, 100))
                                                   client.GetStream().Write(Encoding.ASCII.GetBytes("world"), 0, 5)
                                                   Return got
                                               End Function)
        Dim port As Integer = CType(server.LocalEndpoint, IPEndPoint).Port
        RunScript("string 127.0.0.1", "string hello",
                  Code($"165 660 {N(1)} {S(0)} {N(port)} " & WaitFor("c", 666, 1, 0, 4) & $"165 664 {N(1)} {S(1)} " & WaitFor("r", 667, 1, 2, 4) &
                       $"23 165 668 {N(1)} 1 9  23 165 663 {N(1)} 6 1 9  165 662 {N(1)}
                         165 660 {N(1)} {S(0)} {N(70000)}  8 {N(500)}  23 165 663 {N(1)} 5 1 9
                         165 660 {N(2)} {S(0)} {N(FreePort())} " & WaitFor("e", 665, 2, 0, 2) &
                       $"23 165 663 {N(2)} 5 1 9  165 669 {N(2)}  23 165 665 {N(2)} 1 9  0"))
        Assert.Equal("hello", peer.Result)
        Assert.Equal("world|Connection Made, Receive State Pending|End Point Error|Unable to Connect|0|", ConsoleText().Replace(vbCrLf, "|"))
        server.Stop()
    End Sub

    <Fact>
    Public Sub ScriptServesClientsOnOneSocketOrARangeOfSlots()
        Dim one As Integer = FreePort()
        Dim range As Integer = one + 1
        Dim answers As Task(Of String) = Task.Run(Function()
                                                      Threading.Thread.Sleep(1000)
                                                      Dim first As New TcpClient("127.0.0.1", one)
                                                      Dim reply As String = Exchange(first, "ping")
                                                      Dim second As New TcpClient("127.0.0.1", range)
                                                      second.GetStream().Write(Encoding.ASCII.GetBytes("hi"), 0, 2)
                                                      Return reply
                                                  End Function)
        RunScript("string pong",
                  Code($"165 661 {N(12)} {N(one)} {N(-1)} {N(-1)}  165 661 {N(4)} {N(range)} {N(10)} {N(11)} " & WaitFor("a", 667, 12, 2, 3) &
                       $"23 165 671 {N(12)} 1 9  23 165 668 {N(12)} 1 9  165 664 {N(12)} {S(0)} " & WaitFor("b", 667, 10, 2, 1) &
                       $"23 165 670 {N(4)} 1 9  23 165 668 {N(10)} 1 9  8 {N(300)}  0"))
        Assert.Equal("pong", answers.Result)
        Assert.Equal("112|ing|10|hi|", ConsoleText().Replace(vbCrLf, "|"))
        Assert.NotEqual(5, Engine.SocketsC(4).State)
    End Sub

End Class

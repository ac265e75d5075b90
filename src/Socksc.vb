Imports System
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Wraps one TCP connection, or a listener that hands accepted connections to this object or to the
''' pool slots in Engine.SocketsC. State and LastError are numeric codes that StateString and
''' ErrorString turn into text.
''' </summary>
Public Class Socksc
    Public clientSocket As Socket
    Public listenSocket As Socket
    Private ASCII As New ASCIIEncoding()
    Public EP As EndPoint
    Public LEP As EndPoint
    Public Addr As IPAddress
    Public RemName As String
    Public RemPort As Int32
    Public LocPort As Int32
    Public rmsocket As Socksc
    Public listenlow, listenhigh As Int32
    Public listenmode As Int32 = 0 '0 is single array socket 1 is multiple targets

    Private m_TXBufferSize As Int32 = 5000
    Private m_RXBufferSize As Int32 = 5000


    Private m_RxBuffer As Byte()

    ''' <summary>
    ''' Maps LastError to text. Assigning to this property has no effect.
    ''' </summary>
    Public Property ErrorString() As String
        Get
            Select Case LastError
                Case 0
                    Return "No Error"
                Case 1
                    Return "Unable to Resolve Address"
                Case 2
                    Return "Unable to Connect"
                Case 3
                    Return "End Point Error"
                Case 4
                    Return "No Sockets Available"
                Case 5
                    Return "Socket Send Error"
                Case 6
                    Return "Unable to Listen on Socket"
                Case Else
                    Return "Other Error"
            End Select
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    ''' <summary>
    ''' Maps State to text. Assigning to this property has no effect.
    ''' </summary>
    Public Property StateString() As String
        Get
            Select Case State
                Case 0
                    Return "Socket Idle"
                Case 1
                    Return "Socket Started, Command Pending"
                Case 2
                    Return "Address Resolved"
                Case 3
                    Return "Socket Created, Connection Pending"
                Case 4
                    Return "Connection Made, Receive State Pending"
                Case 5
                    Return "Server State, Accept Connection Pending"
                Case Else
                    Return "Unknown State"
            End Select
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    ''' <summary>
    ''' The receive loop runs only while State is 4, so callers pass 4 here. A new thread starts
    ''' only when no receive thread is running.
    ''' </summary>
    Public Sub ReceiveStart(ByVal tState As Int32, ByVal tcmd As Int32)
        State = tState
        LastError = 0
        StateCommand = tcmd

        If ReceiveThreadStat = 0 Then
            ReceiveThread = New Thread(New ThreadStart(AddressOf ReceiveProc))
            ReceiveThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' If a connect thread is already running, it picks up the new address and the restart command
    ''' on its next pass.
    ''' </summary>
    Public Sub SockConnect(ByVal address As String, ByVal port As Integer)
        LastError = 0
        RemName = address
        RemPort = port
        StateCommand = 1
        ' The thread starts after the command and state are set, so its loop sees them.
        If ConnectThreadStat = 0 Then
            State = 1
            ConnectThread = New Thread(New ThreadStart(AddressOf ConnectProc))
            ConnectThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Removes and returns the oldest buffered byte as 0 to 255, or -1 when the buffer is empty. A
    ''' 3-byte buffer is left with 2 bytes.
    ''' </summary>
    Public Function getbyte() As Int32
        On Error Resume Next

        Dim newrec As Byte()
        Dim i As Int32

        If Not m_RxBuffer Is Nothing AndAlso m_RxBuffer.Length > 0 Then

            ' m_RxBuffer is guarded by locking ReceiveThread, which is the same lock the receive
            ' loop holds while appending.
            Monitor.Enter(ReceiveThread)

            ReDim newrec((m_RxBuffer.Length - 1))
            m_RxBuffer.CopyTo(newrec, 0)
            ReDim m_RxBuffer((newrec.Length - 2))
            For i = 1 To (newrec.Length - 1)
                m_RxBuffer(i - 1) = newrec(i)
            Next
            Monitor.Exit(ReceiveThread)

            Return newrec(0)

        End If

        Return -1
    End Function

    ''' <summary>
    ''' Drains the whole buffer, one character per byte, and returns an empty string when nothing is
    ''' buffered.
    ''' </summary>
    Public Function InputString() As String
        On Error Resume Next

        Dim newrec As Byte()
        Dim i As Int32

        If Not m_RxBuffer Is Nothing AndAlso m_RxBuffer.Length > 0 Then

            Monitor.Enter(ReceiveThread)

            ReDim newrec((m_RxBuffer.Length - 1))
            m_RxBuffer.CopyTo(newrec, 0)
            m_RxBuffer = Nothing
            Monitor.Exit(ReceiveThread)

            Dim strBuf As New Text.StringBuilder

            For i = 0 To (newrec.Length - 1)
                strBuf.Append(Chr(newrec(i)))
            Next
            Return strBuf.ToString

        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' A buffer that was never filled, or was drained by InputString, counts as 0.
    ''' </summary>
    Public ReadOnly Property InBufferCount() As Int32
        Get
            If Not IsNothing(m_RxBuffer) Then
                Monitor.Enter(ReceiveThread)
                InBufferCount = m_RxBuffer.Length
                Monitor.Exit(ReceiveThread)
            Else
                Return 0
            End If

        End Get
    End Property


    ''' <summary>
    ''' Each character becomes one byte. Nothing is sent unless the state is 4 (connected).
    ''' </summary>
    Public Sub Output(ByVal Value As String)
        Dim newval As Byte()

        If Value = "" Then Exit Sub

        If State = 4 Then
            ReDim newval(Value.Length() - 1)

            For i As Int32 = 1 To Value.Length
                newval(i - 1) = CByte(Asc(Mid(Value, i, 1)))
            Next
            Output(newval)
        End If
    End Sub

    ''' <summary>
    ''' A failed send only sets LastError to 5. State is left as it was.
    ''' </summary>
    Public Sub Output(ByVal Value As Byte())
        If State = 4 Then
            Try
                clientSocket.Send(Value, Value.Length, SocketFlags.None)
            Catch
                LastError = 5
            End Try
        End If

    End Sub

    Public Sub SockClose()
        LastError = 0
        If ListenThreadStat = 1 Then
            Try
                listenSocket.Close()
            Catch
            End Try

        End If

        ' The client socket is shut down only if it is still connected.
        If State = 0 Then Exit Sub
        Try
            If clientSocket.Connected = True Then
                clientSocket.Shutdown(SocketShutdown.Both)
                clientSocket.Close()
            End If
        Catch
        End Try
        State = 0

    End Sub
    Public Sub KillListen()
        listenSocket.Close()

    End Sub

    ''' <summary>
    ''' Clearing State ends the receive and listen loops on their next check.
    ''' </summary>
    Public Sub SockStop()
        If State = 0 Then Exit Sub
        State = 0
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Mode 1 places each accepted connection in the first pool slot from lowrange to highrange
    ''' whose State is not 4. Mode 0 accepts a single connection into this object.
    ''' </summary>
    Public Sub SockListen(ByVal port As Int32, ByVal lowrange As Int32, ByVal highrange As Int32, ByVal mode As Int32)
        LastError = 0
        LocPort = port
        StateCommand = 6
        listenlow = lowrange
        listenhigh = highrange
        listenmode = mode
        listenSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        listenSocket.Blocking = True
        Try
            LEP = New IPEndPoint(IPAddress.Any, LocPort)
        Catch
            StateCommand = 0
            LastError = 3
            Exit Sub
        End Try
        Try
            listenSocket.Bind(LEP)
            ' State must be 5 before the listen thread starts, because ListenProc loops only while
            ' State is 5.
            State = 5

            listenSocket.Listen(-1)
        Catch
            listenSocket.Close()
            State = 0
            LastError = 6
            Exit Sub
        End Try

        ' Only one listen thread runs at a time.
        If ListenThreadStat = 0 Then
            ListenThread = New Thread(New ThreadStart(AddressOf ListenProc))
            ListenThread.Start()
        End If
    End Sub
    Private Sub ListenProc()

        Dim i, ps As Int32
        Dim found As Boolean
        ListenThreadStat = 1

        While State = 5
            If listenmode = 1 Then
                found = False
                For i = listenlow To listenhigh
                    ' Accept blocks until a client connects. A failed accept stops the whole
                    ' listener.
                    If Engine.SocketsC(i).State <> 4 Then
                        ps = i
                        Try
                            Engine.SocketsC(ps).clientSocket = listenSocket.Accept()
                            Engine.SocketsC(ps).clientSocket.Blocking = False
                            Engine.SocketsC(ps).ReceiveStart(4, 0)

                        Catch e As Exception
                            LastError = 4
                            Engine.SocketsC(ps).State = 0
                            ListenThreadStat = 0
                            State = 0
                            Exit Sub
                        End Try
                        found = True
                        Exit For
                    End If
                Next
                ' When every slot in the range is connected, the error is flagged and the loop
                ' tries again.
                If Not found Then LastError = 4
            Else
                Monitor.Enter(ListenThread)
                Try
                    clientSocket = listenSocket.Accept()
                    Try
                        ' In single mode the listener is closed after the first connection, so no
                        ' further clients are accepted.
                        listenSocket.Close()
                    Catch e As Exception
                    End Try
                    ReceiveStart(4, 0)
                    Monitor.Exit(ListenThread)
                    ListenThreadStat = 0
                    Exit Sub

                Catch
                    LastError = 4
                    Monitor.Exit(ListenThread)
                    ListenThreadStat = 0
                    State = 0
                    Exit Sub
                End Try
            End If
        End While
        ListenThreadStat = 0
        State = 0
        Try
            listenSocket.Close()
        Catch e As Exception
        End Try
        Exit Sub
    End Sub

    Private Sub ListenProc2()
        Dim i, ps As Int32
        Dim found As Boolean
        ListenThreadStat = 1

        While State = 5
            If listenmode = 1 Then
                found = False
                For i = listenlow To listenhigh
                    If Engine.SocketsC(i).State <> 4 Then
                        ps = i
                        Try
                            Engine.SocketsC(ps).clientSocket = listenSocket.Accept()
                            Engine.SocketsC(ps).clientSocket.Blocking = False
                            Engine.SocketsC(ps).ReceiveStart(4, 0)

                        Catch e As Exception
                            Engine.SocketsC(ps).State = 0
                        End Try
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then LastError = 4
            Else
                Try
                    clientSocket = listenSocket.Accept()
                    ReceiveStart(4, 0)
                    Exit While
                Catch
                End Try
            End If
            Thread.Sleep(1)
        End While
        Try
            listenSocket.Close()
        Catch
        End Try

        ListenThreadStat = 0
    End Sub

    Private Sub ReceiveProc()
        Dim returncode As Int32
        Dim poll2 As Boolean
        Dim oversize As Int32

        Dim poll1 As Boolean = True

        ReceiveThreadStat = 1
        ' This holds 5002 bytes, and one Receive reads at most 5000 of them.
        ReDim recv(5001)
        returncode = 0

        ' Clears bytes left over from a previous connection.
        If Not m_RxBuffer Is Nothing AndAlso m_RxBuffer.Length > 0 Then
            Monitor.Enter(ReceiveThread)
            m_RxBuffer = Nothing
            Monitor.Exit(ReceiveThread)
        End If

        clientSocket.Blocking = True


        While State = 4

            Try
                ' Waits up to 10 microseconds for data so the loop keeps rechecking State.
                If clientSocket.Poll(10, SelectMode.SelectRead) Then
                    returncode = clientSocket.Receive(recv, 5000, SocketFlags.None)
                Else
                    returncode = 0
                End If
            Catch
                State = 0
                returncode = 0
            End Try
            Try
                poll2 = clientSocket.Poll(1, SelectMode.SelectRead)
                ' A socket that reads as readable but has 0 bytes available has been closed by the
                ' peer.
                If poll2 = True And clientSocket.Available = 0 Then
                    poll1 = False
                    State = 0
                End If
            Catch
                State = 0
                returncode = 0
            End Try


            If returncode > 0 Then
                Monitor.Enter(ReceiveThread)
                Dim sbufsize As Int32 = 0
                If Not IsNothing(m_RxBuffer) Then
                    sbufsize = m_RxBuffer.Length
                End If
                Dim ubufsize As Int32 = sbufsize + returncode
                ' Keeps only the newest m_RXBufferSize bytes. Example: 4000 buffered plus 1500
                ' received gives 5500. Here oversize is 3500, the last 3500 old bytes move to the
                ' front, the new 1500 follow them, and the oldest 500 are dropped. A single
                ' receive is at most 5000 bytes, so this branch is reached only when the buffer
                ' already holds data.
                If ubufsize > m_RXBufferSize Then
                    oversize = m_RXBufferSize - returncode
                    Array.Copy(m_RxBuffer, sbufsize - oversize, m_RxBuffer, 0, oversize)
                    ReDim Preserve m_RxBuffer(m_RXBufferSize - 1)
                    Array.Copy(recv, 0, m_RxBuffer, oversize, returncode)
                Else
                    ReDim Preserve m_RxBuffer(sbufsize + returncode - 1)
                    Array.Copy(recv, 0, m_RxBuffer, sbufsize, returncode)
                End If
                Monitor.Exit(ReceiveThread)
            End If
            Thread.Sleep(1)
        End While
        Try
            If clientSocket.Connected = True Then
                clientSocket.Shutdown(SocketShutdown.Both)
                clientSocket.Close()
            End If
        Catch
        End Try

        State = 0
        ' Resetting this lets ReceiveStart launch a new receive thread.
        ReceiveThreadStat = 0

    End Sub

    ''' <summary>
    ''' Steps through the connect sequence: 1 resolves the name, 2 creates the socket, 3 connects.
    ''' The loop ends when StateCommand becomes 0. A connect that returns without connecting leaves
    ''' StateCommand at 3, so it is tried again on the next pass.
    ''' </summary>
    Private Sub ConnectProc()
        ConnectThreadStat = 1
        While StateCommand = 1 Or StateCommand = 2 Or StateCommand = 3
            Select Case StateCommand
                Case 1
                    If RemName = "" Then
                        StateCommand = 0
                        Exit Select
                    End If
                    Try
                        ' Only the first resolved address is used.
                        Addr = System.Net.Dns.Resolve(RemName).AddressList(0)
                        State = 2
                        StateCommand = 2
                    Catch
                        LastError = 1
                        StateCommand = 0
                    End Try
                Case 2
                    Try
                        EP = New IPEndPoint(Addr, RemPort)
                    Catch
                        LastError = 3
                        StateCommand = 0
                        Exit Select
                    End Try
                    clientSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    State = 3
                    StateCommand = 3
                    clientSocket.Blocking = True

                Case 3
                    Try
                        clientSocket.Connect(EP)
                        If clientSocket.Connected = True Then
                            ReceiveStart(4, 0)
                            StateCommand = 0
                        Else
                            LastError = 2
                        End If
                    Catch e As Exception
                        clientSocket.Close()
                        State = 0
                        StateCommand = 0
                        LastError = 2
                    End Try
            End Select
            ' Pauses m_Priority milliseconds, 5 by default, between steps.
            Thread.Sleep(m_Priority)
        End While
        ConnectThreadStat = 0
    End Sub


    Public SocketMode As Int32 = 0
    Public State As Int32 = 0
    Public StateCommand As Int32 = 0
    Public LastError As Int32 = 0
    Private m_Priority As Int32 = 5
    Public recv As Byte()

    Public ReceiveThreadStat As Int32 = 0
    Public ReceiveThread As Thread

    Public ListenThreadStat As Int32 = 0

    Public ListenThread As Thread


    Public ConnectThreadStat As Int32 = 0
    Private ConnectThread As Thread

    Public EStat As Long = 0
    Public LStat As Long = 0

End Class

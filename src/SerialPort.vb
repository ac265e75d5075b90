' Wraps a serial COM port through Windows comm functions imported from Coredll, keeping line
' settings in fields that are applied when the port is opened. Setting PortOpen to True opens the
' port, applies speed, data bits, parity, stop bits, flow-control bits, queue sizes and timeouts,
' then starts a background thread that keeps appending received bytes to a shared receive array
' and folding driver line errors into an error word. Callers drain that array with InputArray,
' InputString or getbyte, each under a Monitor lock on this object, and read the error word with
' Comerrors. The wait and send-wait functions instead call ReadFile themselves, polling one byte
' at a time until enough bytes arrive or a tick-count limit passes. Setting PortOpen to False or
' calling Dispose closes the handle, which also ends the background loop.
Imports System.Text
Imports System.Runtime.InteropServices
Imports PocketZeusRunTime

Public Class SerialPort
    Implements IDisposable

    ''' <summary>
    ''' Holds the open port handle, or -1 (INVALID_HANDLE_VALUE) while closed; most members test it
    ''' against that value before touching the port, and the background loop stops once it is -1
    ''' again.
    ''' </summary>
    Private m_Handle As Integer = -1
    Private m_Port As Integer = 1
    Private m_Parity As Byte = 0
    Private m_DataBits As Byte = 8
    ''' <summary>
    ''' Holds the driver code, not the count: 0 for one stop bit, 1 for one and a half, 2 for two,
    ''' as stored by setStopBits.
    ''' </summary>
    Private m_StopBits As Byte = 0
    Private m_BaudRate As Integer = 115200
    ''' <summary>
    ''' Output queue size passed to SetupComm at open or by updatebuffers.
    ''' </summary>
    Private m_TXBufferSize As Integer = 5000
    ''' <summary>
    ''' Input queue size passed to SetupComm; it also caps m_RxBuffer and sets how many bytes each
    ''' background ReadFile asks for.
    ''' </summary>
    Private m_RXBufferSize As Integer = 5000
    ''' <summary>
    ''' Milliseconds used as the total read timeout constant, so each ReadFile returns within about
    ''' this long even when no byte arrives; the Timeout setter keeps it at 1 or more.
    ''' </summary>
    Private m_Timeout As Integer = 10
    ''' <summary>
    ''' Received bytes not yet taken by a reader; Nothing when empty, otherwise sized exactly to the
    ''' bytes held, though getbyte can leave a zero-length array. The background thread grows it and
    ''' readers shrink or clear it, each under Monitor on this object.
    ''' </summary>
    Private m_RxBuffer() As Byte
    Private m_EnableOnComm As Boolean = False
    Private m_RTSEnable As Boolean
    Private m_DTREnable As Boolean
    Private m_EnableHardwareFlowcontrol As Boolean = False
    Private m_EnableSoftwareFlowcontrol As Boolean = False
    ''' <summary>
    ''' Accumulates ER_ bits from the background loop until Comerrors reads and clears them.
    ''' </summary>
    Private m_Errors As Integer = 0
    ''' <summary>
    ''' Milliseconds the background loop sleeps after each pass, not a thread priority; default 5.
    ''' </summary>
    Private m_Priority As Integer = 5
    ''' <summary>
    ''' The loop compares its own thread with this reference, so replacing or clearing it ends an
    ''' older loop.
    ''' </summary>
    Private ReadThread As System.Threading.Thread
    ''' <summary>
    ''' With 1 the background loop calls ReadFile; any other value leaves it polling only for line
    ''' errors.
    ''' </summary>
    Private ReadMode As Integer = 1
    Public packetstarttics As Integer
    Public res1 As Integer
    Public sent1 As Integer
    ''' <summary>
    ''' Bit values as reported by ClearCommError; ReadThreadProc translates each into the class's
    ''' own ER_ bits below, so Comerrors uses a different layout from the driver, for example driver
    ''' FRAMING &amp;H8 becomes ER_FRAMING &amp;H4.
    ''' </summary>
    Enum CommErrorFlags As Integer
        RXOVER = &H1
        OVERRUN = &H2
        RXPARITY = &H4
        FRAMING = &H8
        BREAK = &H10
        TXFULL = &H100
    End Enum
    ''' <summary>
    ''' ER_RXOVERFLOW is set when m_RxBuffer itself would grow past m_RXBufferSize, unlike
    ''' ER_RXOVER, which comes from the driver flag.
    ''' </summary>
    Private Const ER_RXOVERFLOW As Integer = &H1
    Private Const ER_BREAK As Integer = &H2
    Private Const ER_FRAMING As Integer = &H4
    Private Const ER_OVERRUN As Integer = &H8
    Private Const ER_RXOVER As Integer = &H10
    Private Const ER_RXPARITY As Integer = &H20
    Private Const ER_TXFULL As Integer = &H40

    ''' <summary>
    ''' CreateFile arguments: the port is opened for both reading and writing and must already
    ''' exist.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    ''' <summary>
    ''' UpdateCommState passes both flags so the driver's pending input and output are discarded on
    ''' open.
    ''' </summary>
    Private Const PURGE_TXCLEAR As Integer = &H4
    Private Const PURGE_RXCLEAR As Integer = &H8
    'Parity
    Private Const EVEN As Byte = 2
    Private Const MARK As Byte = 3
    Private Const NONE As Byte = 0
    Private Const ODD As Byte = 1
    Private Const SPACE As Byte = 4
    'BaudRate
    Private Const RATE_110 As Integer = 110
    Private Const RATE_300 As Integer = 300
    Private Const RATE_600 As Integer = 600
    Private Const RATE_1200 As Integer = 1200
    Private Const RATE_2400 As Integer = 2400
    Private Const RATE_4800 As Integer = 4800
    Private Const RATE_9600 As Integer = 9600
    Private Const RATE_14400 As Integer = 14400
    Private Const RATE_19200 As Integer = 19200
    Private Const RATE_38400 As Integer = 38400
    Private Const RATE_56000 As Integer = 56000
    Private Const RATE_57600 As Integer = 57600
    Private Const RATE_115200 As Integer = 115200
    Private Const RATE_128000 As Integer = 128000
    Private Const RATE_256000 As Integer = 256000
    Private Const EV_RXCHAR As Integer = &H1


    ''' <summary>
    ''' Bits in the GetCommModemStatus result tested by CTS, DSR, RI and CD.
    ''' </summary>
    Private Const CTS_ON As Integer = &H10
    Private Const DSR_ON As Integer = &H20
    Private Const RING_ON As Integer = &H40
    Private Const RLSD_ON As Integer = &H80


    ''' <summary>
    ''' DCB Bits flag masks; SetBits sets or clears FPARITY, FOUTXCTSFLOW, FRTSCONTROL, FOUTX and
    ''' FINX from the class fields.
    ''' </summary>
    Private Const FBINARY As Integer = 1
    Private Const FPARITY As Integer = 2
    Private Const FOUTXCTSFLOW As Integer = 4
    Private Const FOUTXDSRFLOW As Integer = 8
    Private Const FDTRCONTROL As Integer = &H30
    Private Const FDSRSENSITIVITY As Integer = &H40
    Private Const FTXCONTINUEONXOFF As Integer = &H80
    Private Const FOUTX As Integer = &H100
    Private Const FINX As Integer = &H200
    Private Const FERRORCHAR As Integer = &H400
    Private Const FNULL As Integer = &H800
    Private Const FRTSCONTROL As Integer = &H3000
    Private Const FABORTONOERROR As Integer = &H4000


    Private XOFF() As Byte = {19}
    Private XON() As Byte = {17}


    ''' <summary>
    ''' Sequential layout so it marshals field for field to the driver's timeout structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure COMMTIMEOUTS
        Public ReadIntervalTimeout As Integer
        Public ReadTotalTimeoutMultiplier As Integer
        Public ReadTotalTimeoutConstant As Integer
        Public WriteTotalTimeoutMultiplier As Integer
        Public WriteTotalTimeoutConstant As Integer
    End Structure
    ''' <summary>
    ''' Filled by GetCommState and handed back to SetCommState; this class changes only Bits,
    ''' ByteSize, Parity, StopBits and BitRate, and the other fields go back as GetCommState left
    ''' them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure DCB
        Public DCBlength As Integer
        Public BitRate As Integer
        Public Bits As Integer
        Public wReserved As Short
        Public XonLim As Short
        Public XoffLim As Short
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBits As Byte
        Public XonChar As Char
        Public XoffChar As Char
        Public ErrorChar As Char
        Public EofChar As Char
        Public EvtChar As Char
        Public wReserved1 As Short
    End Structure

    ''' <summary>
    ''' Receives queue state from ClearCommError; this class uses only the error word from that call
    ''' and never reads these counts.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure COMSTAT
        Public fBitFields As Integer
        Public cbInQue As Integer
        Public cbOutQue As Integer
    End Structure
    ''' <summary>
    ''' Passed zeroed to ReadFile and WriteFile; the handle is opened with no overlapped flag, so
    ''' those calls complete before returning.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure OVERLAPPED
        Public Internal As Integer
        Public InternalHigh As Integer
        Public Offset As Integer
        Public OffsetHigh As Integer
        Public hEvent As Integer
    End Structure

    Private Enum StopbitValue As Integer
        STOPBITS_1 = 0
        STOPBITS_15 = 1
        STOPBITS_20 = 2
    End Enum

    ''' <summary>
    ''' Function codes passed to EscapeCommFunction by RTSEnable and DTREnable.
    ''' </summary>
    Private Enum ControlLines As Integer
        SetRTS = &H3
        ClearRTS = &H4
        SetDTR = &H5
        ClearDTR = &H6
    End Enum


    ''' <summary>
    ''' Each of these returns nonzero on success, following the usual Windows convention.
    ''' </summary>
    Private Declare Function GetCommState Lib "Coredll" (ByVal hCommDev As Integer, ByRef DCB As DCB) As Integer
    Private Declare Function PurgeComm Lib "Coredll" (ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function SetCommState Lib "Coredll" (ByVal hFile As Integer, ByRef DCB As DCB) As Integer
    Private Declare Function SetCommTimeouts Lib "Coredll" (ByVal hFile As Integer, ByRef CommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function SetupComm Lib "Coredll" (ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    Private Declare Function EscapeCommFunction Lib "Coredll" (ByVal nCid As Integer, ByVal nFunc As Integer) As Integer
    Private Declare Function CloseHandle Lib "Coredll" (ByVal hObject As Integer) As Integer
    Private Declare Function CreateFile Lib "Coredll" (ByVal FileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal SecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    ''' <summary>
    ''' ReadFile and WriteFile take the managed byte array directly, so the count argument must not
    ''' exceed its length.
    ''' </summary>
    Private Declare Function ReadFile Lib "Coredll" (ByVal hFile As Integer, ByVal Buffer() As Byte, ByVal nNumberOfBytesToRead As Int32, ByRef NumberOfBytesRead As Int32, ByRef Overlapped As OVERLAPPED) As Int32
    Private Declare Function WriteFile Lib "Coredll" (ByVal hFile As Integer, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As Int32, ByRef NumberOfBytesWritten As Int32, ByRef Overlapped As OVERLAPPED) As Int32

    Private Declare Function GetCommModemStatus Lib "Coredll" (ByVal hFile As Integer, ByRef ifunc As Integer) As Integer
    Private Declare Function ClearCommError Lib "Coredll" (ByVal hFile As Integer, ByRef lpErrors As Integer, ByRef lpStat As COMSTAT) As Integer

    ''' <summary>
    ''' Accepts only the listed RATE_ values, storing the speed and returning 1, and throws
    ''' otherwise; the speed reaches the driver only when Open runs UpdateCommState, so changing it
    ''' on an open port has no effect until it is reopened.
    ''' </summary>
    Function setbaud(ByVal Value As Integer) As Integer
        'SerialPort speed is specified in baud.
        If Value = RATE_110 Or Value = RATE_300 Or Value = RATE_600 Or Value = RATE_1200 Or Value = _
    RATE_2400 Or Value = RATE_4800 Or Value = RATE_9600 Or Value = RATE_14400 Or Value = RATE_19200 Or Value = _
    RATE_38400 Or Value = RATE_56000 Or Value = RATE_57600 Or Value = RATE_115200 Or Value = RATE_128000 Or Value = _
    RATE_256000 Then
            m_BaudRate = Value
            Return (1)
        Else
            Throw New Exception("Invalid serial port speed.")
        End If
    End Function
    ''' <summary>
    ''' Calls EscapeCommFunction with code 8, sleeps tms milliseconds, then calls it with code 9; if
    ''' the first call throws, it returns without sleeping or making the second call.
    ''' </summary>
    Sub SendBreak(ByVal tms As Integer)
        Try
            EscapeCommFunction(m_Handle, 8)
        Catch
            Exit Sub
        End Try
        System.Threading.Thread.Sleep(tms)
        Try
            EscapeCommFunction(m_Handle, 9)
        Catch
        End Try
    End Sub
    'SerialPort Data bits is specified as 5,6,7,8
    Function setDataBits(ByVal Value As Integer) As Integer
        ' Accepts 5 to 8 and returns 1; any other count throws before m_DataBits changes. Like the
        ' other setters, it is applied at the next Open.
        Select Case Value
            Case 5

                m_DataBits = CType(Value, Byte)
            Case 6
                m_DataBits = CType(Value, Byte)

            Case 7
                m_DataBits = CType(Value, Byte)

            Case 8
                m_DataBits = CType(Value, Byte)

            Case Else
                Throw New Exception("Invalid number of data bits.")

        End Select
        Return 1
    End Function
    ''' <summary>
    ''' Stores a parity code from 0 to 4, matching NONE, ODD, EVEN, MARK and SPACE above; -1 or 5
    ''' throws. At the next Open, SetBits also sets or clears FPARITY from it.
    ''' </summary>
    Function Parity(ByVal Value As Integer) As Integer
        If Value < 0 Or Value > 4 Then
            Throw New Exception("Invalid parity.")
        End If
        m_Parity = CType(Value, Byte)
        Return (1)
    End Function
    Public Property OpenMode() As Integer
        Get
            Return ReadMode
        End Get
        Set(ByVal Value As Integer)
            ReadMode = Value
        End Set
    End Property
    Public Property Priority() As Integer
        Get
            Return m_Priority
        End Get
        Set(ByVal Value As Integer)
            m_Priority = Value
        End Set
    End Property
    ''' <summary>
    ''' Takes a Single so that 1.5 matches its Case exactly; any other value, such as 3, throws and
    ''' leaves m_StopBits unchanged.
    ''' </summary>
    Function setStopBits(ByVal Value As Single) As Integer

        'The stop bits value must be one of ONESTOPBIT,
        'TWOSTOPBITS or ONE5STOPBITS which are equal to 0,2, and 1,
        'respectively.
        Select Case Value
            Case 1
                m_StopBits = 0
            Case 1.5
                m_StopBits = 1
            Case 2
                m_StopBits = 2
            Case Else
                Throw New Exception("Invalid number of stop bits.")

        End Select
        Return 1
    End Function
    ''' <summary>
    ''' Drops bytes already collected in m_RxBuffer under the lock; driver queues are left alone,
    ''' and while the port is closed the held bytes are kept.
    ''' </summary>
    Sub Purge()
        If m_Handle = INVALID_HANDLE_VALUE Then Exit Sub
        System.Threading.Monitor.Enter(Me)
        m_RxBuffer = Nothing
        System.Threading.Monitor.Exit(Me)
    End Sub
    Public ReadOnly Property CommID() As Integer
        Get
            Return m_Handle
        End Get
    End Property
    ''' <summary>
    ''' Number used to build the device name in Open, so 3 gives COM3:; a change applies only at the
    ''' next Open.
    ''' </summary>
    Public Property CommPort() As Integer
        Get
            Return m_Port
        End Get
        Set(ByVal Value As Integer)
            m_Port = Value
        End Set
    End Property

    ''' <summary>
    ''' Same field as rxbuffer. On an open port, call updatebuffers to resize the driver queue; the
    ''' background loop picks up a larger size on its next pass.
    ''' </summary>
    Public Property MaxInputLen() As Integer
        Get
            Return m_RXBufferSize
        End Get
        Set(ByVal Value As Integer)
            m_RXBufferSize = Value
        End Set
    End Property
    Public Property MaxOutputLen() As Integer
        Get
            Return m_TXBufferSize
        End Get
        Set(ByVal Value As Integer)
            m_TXBufferSize = Value
        End Set
    End Property
    Public Property PortOpen() As Boolean
        Get
            If m_Handle = INVALID_HANDLE_VALUE Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Opening happens only while closed, so setting True on an open port does not reopen
            ' it.
            If Value = True Then
                'Attempt to open the serial port (CommPort).
                If m_Handle = INVALID_HANDLE_VALUE Then
                    Me.Open()
                End If
            Else
                If m_Handle = INVALID_HANDLE_VALUE Then Exit Property
                ' Close returns -1 or throws, and on a throw m_Handle is left as it was. Once
                ' m_Handle is -1 the background loop fails its while test, and clearing ReadThread
                ' after the 10 ms sleep also fails its thread test.
                m_Handle = Close()
                If m_Handle = INVALID_HANDLE_VALUE Then
                    System.Threading.Thread.Sleep(10)
                    ReadThread = Nothing
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Values below 1, including 0 and negatives, are stored as 1. The driver sees a new value only
    ''' when Open or updatetimeouts runs.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return m_Timeout
        End Get
        Set(ByVal Value As Integer)
            If Value < 1 Then
                m_Timeout = 1
            Else
                m_Timeout = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the ER_ bits gathered since the last call and resets them, so each error is reported
    ''' once; a framing and a parity error since the last call give &amp;H4 Or &amp;H20 = &amp;H24.
    ''' </summary>
    Function Comerrors() As Integer
        Dim re As Integer = m_Errors
        m_Errors = 0 'clear the error
        Return re
    End Function
    ''' <summary>
    ''' Returns Nothing when no bytes are held; otherwise copies the held bytes out and sets the
    ''' shared buffer to Nothing under the lock, so the next read starts empty.
    ''' </summary>
    Public Function InputArray() As Byte() 'Read the serial port returning the data as an array
        If m_RxBuffer Is Nothing Then Exit Function
        System.Threading.Monitor.Enter(Me)
        Dim Results(m_RxBuffer.Length - 1) As Byte
        m_RxBuffer.CopyTo(Results, 0)
        m_RxBuffer = Nothing
        System.Threading.Monitor.Exit(Me)
        Return Results
    End Function
    ''' <summary>
    ''' Removes and returns the oldest held byte as 0 to 255, or -1 when none is held. It copies the
    ''' buffer, shrinks it by one and shifts the rest down, so {&amp;H41, &amp;H42, &amp;H43}
    ''' returns &amp;H41 and leaves {&amp;H42, &amp;H43}; a one-byte buffer becomes a zero-length
    ''' array rather than Nothing.
    ''' </summary>
    Public Function getbyte() As Integer 'Read one byte from the serial port buffer
        On Error Resume Next
        If (IsNothing(m_RxBuffer) = False) AndAlso (m_RxBuffer.Length > 0) Then
            System.Threading.Monitor.Enter(Me)
            Dim fbuf() As Byte
            ReDim fbuf(m_RxBuffer.Length - 1)
            m_RxBuffer.CopyTo(fbuf, 0)
            ReDim m_RxBuffer(fbuf.Length - 2)
            For q As Integer = 1 To fbuf.Length - 1
                m_RxBuffer(q - 1) = fbuf(q)
            Next
            System.Threading.Monitor.Exit(Me)
            Return fbuf(0)
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Takes all held bytes and clears the buffer as InputArray does, then builds the text outside
    ''' the lock; returns an empty string when nothing is held.
    ''' </summary>
    Public Function InputString() As String 'Read the serial port returning the data as a string
        On Error Resume Next
        If (IsNothing(m_RxBuffer) = False) AndAlso (m_RxBuffer.Length > 0) Then
            System.Threading.Monitor.Enter(Me)
            Dim fbuf() As Byte
            ReDim fbuf(m_RxBuffer.Length - 1)
            m_RxBuffer.CopyTo(fbuf, 0)
            m_RxBuffer = Nothing
            System.Threading.Monitor.Exit(Me)
            Dim iw As Integer
            Dim md As New StringBuilder
            For iw = 0 To fbuf.Length - 1
                ' Chr maps 0 to 127 as ASCII; higher byte values depend on the current code page.
                md.Append(Chr(fbuf(iw)))
            Next
            Return md.ToString()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Only sets the control-line flags; the port stays closed until PortOpen is set to True.
    ''' </summary>
    Public Sub New()
        m_RTSEnable = False
        m_DTREnable = False
        Return
    End Sub
    ''' <summary>
    ''' Same field as MaxInputLen.
    ''' </summary>
    Public Property rxbuffer() As Integer
        Get
            Return m_RXBufferSize
        End Get
        Set(ByVal Value As Integer)
            m_RXBufferSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Same field as MaxOutputLen.
    ''' </summary>
    Public Property txbuffer() As Integer
        Get
            Return m_TXBufferSize
        End Get
        Set(ByVal Value As Integer)
            m_TXBufferSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Sends the current queue sizes to SetupComm when the port is open; needed after changing
    ''' rxbuffer or txbuffer on an open port, since Open is the only other place they are applied.
    ''' </summary>
    Sub updatebuffers()
        If m_Handle <> INVALID_HANDLE_VALUE Then
            SetupComm(m_Handle, m_RXBufferSize, m_TXBufferSize)
        End If
    End Sub
    ''' <summary>
    ''' With interval and multiplier at 0, each ReadFile returns after at most Timeout ms with
    ''' whatever has arrived. A write may block for 10 ms per byte plus 100 ms, so 50 bytes allow up
    ''' to 600 ms.
    ''' </summary>
    Sub updatetimeouts()
        If m_Handle <> INVALID_HANDLE_VALUE Then
            Dim Timeouts As COMMTIMEOUTS
            Timeouts.ReadIntervalTimeout = 0

            Timeouts.ReadTotalTimeoutMultiplier = 0
            Timeouts.ReadTotalTimeoutConstant = Timeout
            Timeouts.WriteTotalTimeoutMultiplier = 10
            Timeouts.WriteTotalTimeoutConstant = 100

            SetCommTimeouts(m_Handle, Timeouts)
        End If
    End Sub
    ''' <summary>
    ''' Converts each character with Asc into one byte, so the text must stay within byte values 0
    ''' to 255 or the conversion throws; "AB" sends &amp;H41, &amp;H42. Does nothing while closed.
    ''' </summary>
    Public Sub Output(ByVal Value As String) 'write the serial port with a string
        If m_Handle = INVALID_HANDLE_VALUE Then Exit Sub
        'convert the string to a byte array and write it.
        Dim Buffer(Value.Length - 1) As Byte
        Dim idx As Integer
        For idx = 1 To Value.Length
            Buffer(idx - 1) = CType(Asc(Mid(Value, idx, 1)), Byte)
        Next
        Output(Buffer)
    End Sub
    ''' <summary>
    ''' Writes the whole array in one WriteFile call, which blocks until it completes or the write
    ''' timeouts set in UpdateCommState run out.
    ''' </summary>
    Sub Output(ByVal Value() As Byte) 'write the serial port with an array of bytes
        Dim BytesWritten As Int32 = 0
        Dim Overlap As OVERLAPPED
        Overlap = New OVERLAPPED
        Dim Result As Integer
        If m_Handle = INVALID_HANDLE_VALUE Then Exit Sub
        'Place the bytes in the write buffer.
        Result = WriteFile(m_Handle, Value, Value.Length, BytesWritten, Overlap)
    End Sub
    ''' <summary>
    ''' Counts bytes held in m_RxBuffer, not in the driver queue; 0 when closed or when nothing is
    ''' held.
    ''' </summary>
    Public ReadOnly Property InBufferCount() As Integer 'Return the number of bytes in the read buffer
        Get
            If PortOpen And Not IsNothing(m_RxBuffer) Then
                System.Threading.Monitor.Enter(Me)
                InBufferCount = m_RxBuffer.Length
                System.Threading.Monitor.Exit(Me)
            Else
                InBufferCount = 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns False without opening when CommPort is 0 or less, or when CreateFile fails. On
    ''' success the order matters: the line is configured before the background thread starts, so
    ''' its first ReadFile uses the set timeouts, and a pending error is cleared last.
    ''' </summary>
    Private Function Open() As Boolean 'open the serial port
        Dim szPort As String
        Dim ComError As Integer
        If m_Port > 0 Then
            'Close the serial port if it is already open.
            If m_Handle > 0 Then Close()
            m_RxBuffer = Nothing
            ' CommPort 2 gives the device name COM2:.
            szPort = "COM" & m_Port.ToString & ":"

            ' Share mode 0 requests exclusive access, so this fails while another handle holds the
            ' same port.
            m_Handle = CreateFile(szPort, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
            'Success:        Handle returned by CreateFile
            'Failure:        INVALID_HANDLE_VALUE, call GetLastError to get extended error information

            If m_Handle <> INVALID_HANDLE_VALUE Then
                Dim cs As COMSTAT
                UpdateCommState()
                'kick off the reading process.
                ReadThread = New System.Threading.Thread(AddressOf ReadThreadProc)
                ' The new thread replaces ReadThread, so any loop from an earlier open finds it is
                ' no longer current and ends.
                ReadThread.Start()
                ClearCommError(m_Handle, ComError, cs)

                Return True
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Clears collected bytes, sends tstring, then polls ReadFile for one reply byte and returns it
    ''' as 0 to 255. Returns -1 if the port is closed, the tick difference exceeds tDelay or the
    ''' tick count goes backwards; returns 0 when Engine.StopEngine is 1.
    ''' </summary>
    Public Function sendwaitbyte(ByVal tstring As String, ByVal tDelay As Integer) As Integer
        Dim res As Integer = -1
        Dim BytesRead As Int32 = 0
        Dim Buffer(10) As Byte
        Dim Overlap As OVERLAPPED
        Overlap = New OVERLAPPED
        Dim tt As Integer
        Dim eres As Integer
        Dim nowtics As Integer

        Dim writebytes As Integer = 0
        If (m_Handle = INVALID_HANDLE_VALUE) Then Return (-1)
        Me.Purge()

        Dim tempbuf(0 To tstring.Length - 1) As Byte
        For i = 1 To tstring.Length
            tempbuf(i - 1) = Asc(Mid(tstring, i, 1))
        Next

        'Transmit the data.
        If (m_Handle <> INVALID_HANDLE_VALUE) Then
            eres = WriteFile(m_Handle, tempbuf, tempbuf.Length, writebytes, Overlap)
        End If


        ' Each pass blocks in ReadFile for up to Timeout ms, then sleeps 1 ms, so the real wait
        ' can run past tDelay by about one pass.
        tt = RunTimeStuff.GetMegaTicks(0)
        Do
            res = ReadFile(m_Handle, Buffer, 1, BytesRead, Overlap)
            If Engine.StopEngine = 1 Then Exit Function
            If (BytesRead >= 1) Then
                Exit Do
            End If
            nowtics = RunTimeStuff.GetMegaTicks(0)
            Dim elapsed As Integer = nowtics - tt
            ' A tick reading lower than the start is treated as a timeout rather than waited out.
            If elapsed < 0 Then
                sendwaitbyte = -1
                Exit Function
            End If
            If (nowtics - tt) > tDelay Then
                sendwaitbyte = -1
                Exit Function
            End If
            ' DoEvents lets the window message loop run while this call waits on the calling
            ' thread.
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Loop
        sendwaitbyte = Buffer(0)
    End Function

    ''' <summary>
    ''' Same polling and return values as sendwaitbyte, without sending, clearing held bytes or
    ''' checking for a closed port first.
    ''' </summary>
    Public Function waitbyte(ByVal tDelay As Integer) As Integer
        Dim res As Integer = -1
        Dim BytesRead As Int32 = 0
        Dim Buffer(10) As Byte
        Dim Overlap As OVERLAPPED
        Overlap = New OVERLAPPED
        Dim tt As Integer
        Dim nowtics As Integer

        tt = RunTimeStuff.GetMegaTicks(0)
        Do
            res = ReadFile(m_Handle, Buffer, 1, BytesRead, Overlap)
            If Engine.StopEngine = 1 Then Exit Function
            If (BytesRead >= 1) Then
                Exit Do
            End If
            nowtics = RunTimeStuff.GetMegaTicks(0)
            Dim elapsed As Integer = nowtics - tt
            If elapsed < 0 Then
                waitbyte = -1
                Exit Function
            End If
            If (nowtics - tt) > tDelay Then
                waitbyte = -1
                Exit Function
            End If
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Loop

        waitbyte = Buffer(0)
    End Function

    ''' <summary>
    ''' Sends tstring, then reads two bytes and combines them low byte first: receiving &amp;H34
    ''' then &amp;H12 returns &amp;H1234 (4660). The limit counts from the first read and is not
    ''' reset between the two bytes.
    ''' </summary>
    Public Function sendwaitword(ByVal tstring As String, ByVal tvalue As Integer) As Integer

        Dim res As Integer = -1
        Dim BytesRead As Int32 = 0
        Dim Buffer(Me.m_RXBufferSize - 1) As Byte
        Dim Overlap As OVERLAPPED
        Overlap = New OVERLAPPED
        Dim tt As Integer
        Dim eres As Integer
        Dim nowtics As Integer
        Dim tres(3) As Integer
        Dim tc As Integer = 0
        Dim writebytes As Integer = 0
        If (m_Handle = INVALID_HANDLE_VALUE) Then Return (-1)
        Me.Purge()

        Dim tempbuf(0 To tstring.Length - 1) As Byte
        For i = 1 To tstring.Length
            tempbuf(i - 1) = Asc(Mid(tstring, i, 1))
        Next

        'Transmit the data.
        If (m_Handle <> INVALID_HANDLE_VALUE) Then
            eres = WriteFile(m_Handle, tempbuf, tempbuf.Length, writebytes, Overlap)
        End If

        tt = RunTimeStuff.GetMegaTicks(0)
        Do
            res = ReadFile(m_Handle, Buffer, 1, BytesRead, Overlap)
            If Engine.StopEngine = 1 Then Exit Function

            If (BytesRead < 1) Then
                nowtics = RunTimeStuff.GetMegaTicks(0)
                Dim elapsed As Integer = nowtics - tt
                If elapsed < 0 Then
                    sendwaitword = -1
                    Exit Function
                End If
                If (nowtics - tt) > tvalue Then
                    sendwaitword = -1
                    Exit Function
                End If
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(1)
            Else
                ' tc is 0 for the first byte and 1 for the second; storing the second ends the
                ' loop.
                tres(tc) = Buffer(0)
                If (tc >= 1) Then
                    Exit Do
                End If
                tc = tc + 1
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(0)
            End If

        Loop
        sendwaitword = tres(1) * &H100 + tres(0)
    End Function


    ''' <summary>
    ''' Reads two bytes low byte first, as sendwaitword does, without sending anything.
    ''' </summary>
    Public Function waitword(ByVal tvalue As Integer) As Integer
        Dim res As Integer = -1
        Dim BytesRead As Int32 = 0
        Dim Buffer(Me.m_RXBufferSize - 1) As Byte
        Dim Overlap As OVERLAPPED
        Overlap = New OVERLAPPED
        Dim tt As Integer
        Dim nowtics As Integer
        Dim tres(3) As Integer
        Dim tc As Integer = 0
        tt = RunTimeStuff.GetMegaTicks(0)
        Do
            res = ReadFile(m_Handle, Buffer, 1, BytesRead, Overlap)
            If Engine.StopEngine = 1 Then Exit Function
            If (BytesRead < 1) Then
                nowtics = RunTimeStuff.GetMegaTicks(0)
                Dim elapsed As Integer = nowtics - tt
                If elapsed < 0 Then
                    waitword = -1
                    Exit Function
                End If
                If (nowtics - tt) > tvalue Then
                    waitword = -1
                    Exit Function
                End If
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(1)
            Else
                tres(tc) = Buffer(0)
                If (tc >= 1) Then
                    Exit Do
                End If
                tc = tc + 1
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(0)
            End If
        Loop
        waitword = tres(1) * &H100 + tres(0)
    End Function
    ''' <summary>
    ''' Reads tbytes bytes and combines them high byte first, unlike waitword: tbytes 2 with
    ''' &amp;H12 then &amp;H34 gives &amp;H1234, and tbytes 3 with 1, 2, 3 gives 65536 + 512 + 3 =
    ''' 66051.
    ''' </summary>
    Public Function waitforbyte(ByVal tvalue As Integer, ByVal tbytes As Integer) As Integer '1=byte,2 = word, 3 = int24
        Dim res As Integer = -1
        Dim BytesRead As Int32 = 0
        Dim Buffer(Me.m_RXBufferSize - 1) As Byte
        Dim Overlap As OVERLAPPED
        Overlap = New OVERLAPPED
        Dim tt As Integer
        Dim nowtics As Integer
        Dim tres(3) As Integer
        Dim tc As Integer = 0

        tt = RunTimeStuff.GetMegaTicks(0)
        Do
            res = ReadFile(m_Handle, Buffer, 1, BytesRead, Overlap)
            If Engine.StopEngine = 1 Then Exit Function
            If (BytesRead < 1) Then
                nowtics = RunTimeStuff.GetMegaTicks(0)
                Dim elapsed As Integer = nowtics - tt
                If elapsed < 0 Then
                    waitforbyte = -1
                    Exit Function
                End If
                If (nowtics - tt) > tvalue Then
                    waitforbyte = -1
                    Exit Function
                End If
                System.Threading.Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Else
                tres(tc) = Buffer(0)
                ' The loop exits once the byte at index tbytes - 1 is stored.
                If (tc >= (tbytes - 1)) Then
                    Exit Do
                End If
                tc = tc + 1
            End If
        Loop
        If tbytes = 1 Then waitforbyte = tres(0)
        If tbytes = 2 Then waitforbyte = tres(0) * 256 + tres(1)
        If tbytes = 3 Then waitforbyte = tres(0) * 65536 + tres(1) * 256 + tres(2)
    End Function
    ''' <summary>
    ''' This is the background loop. It reads into a local buffer, appends the bytes to
    ''' m_RxBuffer under the lock on this port object, then records line errors. It ends once
    ''' m_Handle is INVALID_HANDLE_VALUE, which happens after Close, or once ReadThread is no longer
    ''' this thread, after a close and reopen.
    ''' </summary>
    Private Sub ReadThreadProc()
        Dim res As Integer = -1
        Dim BytesRead As Int32 = 0
        Dim Buffer(Me.m_RXBufferSize - 1) As Byte
        Dim Overlap As OVERLAPPED
        Dim OldLength As Integer
        Dim CLength As Integer
        Overlap = New OVERLAPPED
        While m_Handle <> INVALID_HANDLE_VALUE AndAlso ReadThread Is System.Threading.Thread.CurrentThread
            BytesRead = 0
            ' Regrows the local buffer when MaxInputLen was raised after the thread started; a
            ' lowered size keeps the larger array, and ReadFile is asked for only m_RXBufferSize
            ' bytes.
            If (Buffer.Length < Me.m_RXBufferSize) Then
                'since we just converted it to a specific number of bytes, we don't want to keep resetting it the size of the buffer normally
                ReDim Buffer(Me.m_RXBufferSize - 1)
            End If
            If ReadMode = 1 Then res = ReadFile(m_Handle, Buffer, m_RXBufferSize, BytesRead, Overlap)
            If BytesRead > 0 Then
                Try
                    ' Every reader of m_RxBuffer locks this port object, so the buffer is never
                    ' swapped while a copy is in progress.
                    System.Threading.Monitor.Enter(Me)
                    OldLength = 0
                    If Not IsNothing(m_RxBuffer) Then OldLength = m_RxBuffer.Length
                    CLength = OldLength + BytesRead
                    ' When the new total passes the cap, the oldest bytes are dropped: with a cap
                    ' of 5000, 4000 held and 1500 read, tLen is 3500, the last 3500 old bytes move
                    ' to the front and the 1500 new ones fill indexes 3500 to 4999.
                    If CLength > m_RXBufferSize Then
                        m_Errors = m_Errors Or ER_RXOVERFLOW
                        Dim tLen As Integer = m_RXBufferSize - BytesRead
                        Array.Copy(m_RxBuffer, OldLength - tLen, m_RxBuffer, 0, tLen)
                        ReDim Preserve m_RxBuffer(m_RXBufferSize - 1)
                        Array.Copy(Buffer, 0, m_RxBuffer, tLen, BytesRead)
                    Else
                        ' With 10 bytes held and 4 read, the array grows to 14 and the new bytes
                        ' land at indexes 10 to 13.
                        ReDim Preserve m_RxBuffer(OldLength + BytesRead - 1)
                        Array.Copy(Buffer, 0, m_RxBuffer, OldLength, BytesRead)
                    End If
                Catch
                    Console.WriteLine("Thread Error")
                Finally
                    System.Threading.Monitor.Exit(Me)
                End Try
            End If
            Dim ComError As Integer
            Dim stat As COMSTAT
            ' Polled on every pass whether or not bytes arrived, so line errors are recorded even
            ' when OpenMode is not 1.
            ClearCommError(m_Handle, ComError, stat)
            If ComError > 0 Then
                If (ComError And CommErrorFlags.BREAK) = CommErrorFlags.BREAK Then
                    m_Errors = m_Errors Or ER_BREAK
                End If
                If (ComError And CommErrorFlags.FRAMING) = CommErrorFlags.FRAMING Then
                    m_Errors = m_Errors Or ER_FRAMING
                End If
                If (ComError And CommErrorFlags.OVERRUN) = CommErrorFlags.OVERRUN Then
                    m_Errors = m_Errors Or ER_OVERRUN
                End If
                If (ComError And CommErrorFlags.RXOVER) = CommErrorFlags.RXOVER Then
                    m_Errors = m_Errors Or ER_RXOVER
                End If
                If (ComError And CommErrorFlags.RXPARITY) = CommErrorFlags.RXPARITY Then
                    m_Errors = m_Errors Or ER_RXPARITY
                End If
                If (ComError And CommErrorFlags.TXFULL) = CommErrorFlags.TXFULL Then
                    m_Errors = m_Errors Or ER_TXFULL
                End If
            End If
            System.Threading.Thread.Sleep(m_Priority)
        End While
    End Sub
    ''' <summary>
    ''' Discards pending driver input and output, reads the current DCB so fields not managed here
    ''' keep their values, overlays the stored settings, then applies queue sizes and the same
    ''' timeouts that updatetimeouts uses.
    ''' </summary>
    Private Sub UpdateCommState()
        Dim Timeouts As COMMTIMEOUTS
        Dim ResultCode As Integer
        Dim res As Integer = PurgeComm(m_Handle, PURGE_RXCLEAR Or PURGE_TXCLEAR)
        Dim m_DCB As DCB
        ResultCode = GetCommState(m_Handle, m_DCB)
        SetBits(m_DCB)
        m_DCB.StopBits = m_StopBits
        m_DCB.ByteSize = m_DataBits
        m_DCB.Parity = m_Parity
        m_DCB.BitRate = m_BaudRate
        ResultCode = SetCommState(m_Handle, m_DCB)
        ResultCode = SetupComm(m_Handle, m_RXBufferSize, m_TXBufferSize)
        Timeouts.ReadIntervalTimeout = 0

        Timeouts.ReadTotalTimeoutMultiplier = 0
        Timeouts.ReadTotalTimeoutConstant = Timeout
        Timeouts.WriteTotalTimeoutMultiplier = 10
        Timeouts.WriteTotalTimeoutConstant = 100

        ResultCode = SetCommTimeouts(m_Handle, Timeouts)
    End Sub

    ''' <summary>
    ''' Each And mask clears one flag: &amp;HFFFD clears FPARITY (2), &amp;HFFFB clears FOUTXCTSFLOW
    ''' (4), &amp;HCFFF clears FRTSCONTROL (&amp;H3000), &amp;HFEFF clears FOUTX (&amp;H100) and
    ''' &amp;HFDFF clears FINX (&amp;H200). Both flow-control fields start False, so the clearing
    ''' branches run unless those fields change.
    ''' </summary>
    Private Sub SetBits(ByRef DCB As DCB)
        If m_Parity = NONE Then
            'No parity
            DCB.Bits = DCB.Bits And &HFFFD
        Else
            DCB.Bits = DCB.Bits Or FPARITY
        End If
        If m_EnableHardwareFlowcontrol = False Then
            'No hardware flow control
            DCB.Bits = DCB.Bits And &HFFFB
            DCB.Bits = DCB.Bits And &HCFFF
        Else
            DCB.Bits = DCB.Bits Or FOUTXCTSFLOW
            ' FRTSCONTROL is a two-bit mask, so this sets both RTS control bits together.
            DCB.Bits = DCB.Bits Or FRTSCONTROL
        End If
        If m_EnableSoftwareFlowcontrol = False Then
            'No software flow control
            DCB.Bits = DCB.Bits And &HFEFF
            DCB.Bits = DCB.Bits And &HFDFF
        Else
            DCB.Bits = DCB.Bits Or FOUTX
            DCB.Bits = DCB.Bits Or FINX
        End If
    End Sub
    ''' <summary>
    ''' While closed the setter returns early without storing the value, so the getter reflects only
    ''' changes made on an open port, starting from False.
    ''' </summary>
    Public Property RTSEnable() As Boolean
        Get
            Return m_RTSEnable
        End Get
        Set(ByVal Value As Boolean)

            If m_Handle = INVALID_HANDLE_VALUE Then Exit Property
            m_RTSEnable = Value
            If Value = True Then
                EscapeCommFunction(m_Handle, ControlLines.SetRTS)
            Else
                EscapeCommFunction(m_Handle, ControlLines.ClearRTS)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the same rule as RTSEnable, for the DTR line.
    ''' </summary>
    Public Property DTREnable() As Boolean
        Get
            Return m_DTREnable
        End Get
        Set(ByVal Value As Boolean)
            If m_Handle = INVALID_HANDLE_VALUE Then Exit Property
            m_DTREnable = Value
            If Value = True Then
                EscapeCommFunction(m_Handle, ControlLines.SetDTR)
            Else
                EscapeCommFunction(m_Handle, ControlLines.ClearDTR)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns 1 or 0 from the CTS_ON bit, and 0 when closed; a status of &amp;H30 gives CTS 1 and
    ''' DSR 1.
    ''' </summary>
    Public ReadOnly Property CTS() As Integer
        Get
            If m_Handle = INVALID_HANDLE_VALUE Then Exit Property
            Dim ModemStatus As Integer
            GetCommModemStatus(m_Handle, ModemStatus)
            If (ModemStatus And CTS_ON) <> 0 Then
                Return 1
            Else
                Return 0
            End If

        End Get
    End Property
    Public ReadOnly Property DSR() As Integer
        Get
            If m_Handle = INVALID_HANDLE_VALUE Then Exit Property
            Dim ModemStatus As Integer
            GetCommModemStatus(m_Handle, ModemStatus)
            If (ModemStatus And DSR_ON) <> 0 Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw modem status bits, which combine the _ON flags above; 0 when closed.
    ''' </summary>
    Public ReadOnly Property Comstatus() As Integer
        Get
            If m_Handle = INVALID_HANDLE_VALUE Then Exit Property
            Dim ModemStatus As Integer
            GetCommModemStatus(m_Handle, ModemStatus)
            Return ModemStatus
        End Get
    End Property

    ''' <summary>
    ''' True when RLSD_ON is set; False when closed, as is RI below.
    ''' </summary>
    Public ReadOnly Property CD() As Boolean
        Get
            If m_Handle = INVALID_HANDLE_VALUE Then Exit Property
            Dim ModemStatus As Integer
            GetCommModemStatus(m_Handle, ModemStatus)
            If (ModemStatus And RLSD_ON) <> 0 Then
                CD = True
            Else
                CD = False
            End If
        End Get
    End Property
    Public ReadOnly Property RI() As Boolean
        Get
            If m_Handle = INVALID_HANDLE_VALUE Then Exit Property
            Dim ModemStatus As Integer
            GetCommModemStatus(m_Handle, ModemStatus)
            If (ModemStatus And RING_ON) <> 0 Then
                RI = True
            Else
                RI = False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns -1 whenever it returns; if CloseHandle fails it throws instead. It never writes
    ''' m_Handle itself, so the PortOpen setter stores the result, while Open discards it and
    ''' overwrites the handle with CreateFile's.
    ''' </summary>
    Private Function Close() As Integer
        'Clears any pending errors and closes the handle.
        Dim ResultCode As Integer
        Dim ComError As Integer
        Dim cs As COMSTAT
        If m_Handle <> INVALID_HANDLE_VALUE Then
            ClearCommError(m_Handle, ComError, cs) 'clear any pending errors
            ResultCode = CloseHandle(m_Handle)
            If ResultCode = 0 Then
                Throw New Exception("Unable to close serial port.")
            End If
        End If
        Close = INVALID_HANDLE_VALUE
    End Function
    Public Function gethandle() As Integer
        gethandle = m_Handle
    End Function
    ''' <summary>
    ''' Closing goes through PortOpen, so the background loop ends the same way as in a normal
    ''' close; on a closed port Dispose only suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The object requests the GC not to call the Finalize method.
        GC.SuppressFinalize(Me)
        ' Release native resources which are used in this class
        If m_Handle <> INVALID_HANDLE_VALUE Then
            PortOpen = False
        End If
    End Sub
End Class

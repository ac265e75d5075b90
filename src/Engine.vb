' Runs a program held as a code stream. startmain sizes the global variable arrays and resets
' timers, menus and the form's control arrays. It then calls runmain and, once that returns,
' CleanResources, which closes serial ports, sockets, files and databases. runmain reads one
' opcode at a time and hands it to a handler, which reads its own operands from the same stream
' through getvalue, getfloatvalue and getstringvalue, so each handler must consume its operands in
' order. Select blocks share a module-level value stack, and sockets live in parallel arrays that
' grow on demand.
Imports PocketZeusRunTime.KR.EngineObj

Partial Module Engine

    ''' <summary>
    ''' Declared WithEvents so the GPSDecoded event reaches the handler below; dorungpscmd feeds
    ''' data into it.
    ''' </summary>
    Private WithEvents GPSDecode As GPSdecoder = New GPSdecoder

    Private Sub Decoder_GPSDecoded(ByVal Status As Boolean) Handles GPSDecode.GPSDecoded

    End Sub

    Public defpath As String = ""
    ''' <summary>
    ''' Default text until opcode 122 replaces it; Vinstructions is likewise replaced by opcode 133.
    ''' </summary>
    Public Vernumber As String = "Application Version 1.0"
    Public Vinstructions As String = "No Instructions Available at this time."

    ''' <summary>
    ''' Upper bound 51 gives 52 slots, but startmain seeds only slots 1 through 50.
    ''' </summary>
    Public zeustimers(51) As Long
    Public ZWinForm As ZeusForm

    Public Output As TextBox
    Public tform As Form
    Public ZeusWindowForm As MainForm

    Public gi As Input = Nothing

    Public MenuItems(26) As Integer

    ''' <summary>
    ''' Entry point for one program run: it resets engine state, runs the program at the top level,
    ''' then releases what the program opened. EngineRunning is 1 only while runmain is executing.
    ''' </summary>
    Public Sub startmain(ByVal curprog As progdef, ByVal GintSpace As Integer, ByVal GfloatSpace As Integer, ByVal GstringSpace As Integer)

        EndCommandReached = 0

        Dim lindex As Integer

        ' Each global array gets upper bound Space+1, so GintSpace 100 gives 102 slots (0 to 101),
        ' while the index field records the requested 100.
        globintvarbs = New Integer(GintSpace + 1) {}
        globalindex = GintSpace
        globfloatvarbs = New Single(GfloatSpace + 1) {}
        globalfloatindex = GfloatSpace
        globstringvarbs = New String(GstringSpace + 1) {}
        globalstringindex = GstringSpace

        CurFunction = 0

        GASlice = 25

        ' Slots 0 and 51 are not seeded and keep whatever value they had.
        For lindex = 1 To 50
            zeustimers(lindex) = GetMegaTicks(1)
        Next

        ConsoleMode = 0
        AllButtons = 0
        runselectidx = 0
        System.IO.Directory.SetCurrentDirectory(apppath())
        lindex = 0
        ' Clears MenuItems 0 through 25; index 26 is left as it was.
        Do Until lindex > 25
            MenuItems(lindex) = 0
            lindex = lindex + 1
        Loop

        ' Unlike MenuItems this starts at 1, so flag 0 keeps its earlier value and decides the
        ' next line.
        lindex = 1
        Do Until lindex > 25
            ZeusMenuFlags(lindex) = 0
            lindex = lindex + 1
        Loop

        ' When flag 0 is zero, the user menu item is removed from the main menu before the program
        ' starts.
        If ZeusMenuFlags(0) = 0 Then ZeusWindowForm.MainMenu1.MenuItems.Remove(ZeusWindowForm.MiYourMenu)
        ZeusWindowState = 1
        ZWinForm.Controls.Clear()
        ' Each control array pair is reallocated to 11 empty elements (0 to 10), dropping
        ' references to controls from an earlier run, whose controls were already cleared from the
        ' form above.
        ReDim ZWinForm.ZeusButtonArray(10)
        ReDim ZWinForm.ZeusButtons(10)

        ReDim ZWinForm.ZeusTextBoxArray(10)
        ReDim ZWinForm.ZeusTextBoxes(10)

        ReDim ZWinForm.ZeusLabelArray(10)
        ReDim ZWinForm.ZeusLabels(10)

        ReDim ZWinForm.ZeusImageArray(10)
        ReDim ZWinForm.ZeusImages(10)

        ReDim ZWinForm.ZeusPolyArray(10)
        ReDim ZWinForm.ZeusPolys(10)
        ZWinForm.tWordWrap = False
        ZWinForm.tMultiLine = True
        ZWinForm.tAlign = HorizontalAlignment.Left
        ZWinForm.tScroll = ScrollBars.None
        ZWinForm.UpdateAuto = 0
        ZWinForm.cls()
        ZWinForm.Reset()
        ZWinForm.Invalidate()
        ' defpath is defaulted only when empty, so a path set before this run survives.
        If defpath = "" Then defpath = apppath()

        EngineRunning = 1
        GASlice = 25
        ' ZeusNV yields after every instruction; runsetpriority keeps the same rule.
        If rname = "ZeusNV" Then GASlice = 1
        ' Runs on the calling thread. runmain catches its own exceptions, so cleanup is reached
        ' after every exit, including stops, errors and unhandled opcodes.
        runmain(curprog, 1)
        CleanResources()
        EngineRunning = 0

    End Sub

    ''' <summary>
    ''' Releases bitmaps, serial ports 1 to 5, sockets, files and databases, and resets the drawing
    ''' font. Each resource is closed according to its recorded state, and that state is set back to
    ''' 0 so the same slot is not closed twice.
    ''' </summary>
    Public Sub CleanResources()
        Dim i As Integer
        Dim p As IntPtr

        ZWinForm.ZeusDisposeAllBitmaps()
        For i = 1 To 5
            If SerialIO(i).PortOpen = True Then
                SerialIO(i).PortOpen = 0
                SerialIO(i).OpenMode = 1
            End If
        Next
        ZWinForm.curfont = New Font(FontFamily.GenericMonospace, 9, FontStyle.Regular)

        ' Walks every slot up to SocketIndex, which may have grown during the run. Unused slots
        ' are skipped because their SocketsC entry can be Nothing.
        For i = 0 To SocketIndex
            If SocketUsed(i) = 1 Then
                ' A running listener thread is stopped first, and DoEvents lets pending messages
                ' be processed before the socket is closed.
                If SocketsC(i).ListenThreadStat = 1 Then
                    Console.WriteLine("close listener")
                    SocketsC(i).KillListen()
                    SocketsC(i).State = 0
                    Application.DoEvents()
                End If

                ' Any exception from reading the handle or closing is ignored, so the state checks
                ' below still run.
                Try
                    p = SocketsC(i).listenSocket.Handle
                    ' A handle of -1 is taken as an already invalid socket and is not closed
                    ' again.
                    If p.ToInt64 <> -1 Then
                        SocketsC(i).listenSocket.Close()
                        SocketsC(i).State = 0
                    End If
                Catch
                End Try

                ' State 5 is ended with SockStop and state 4 with SockClose; both leave the slot
                ' at state 0.
                If SocketsC(i).State = 5 Then
                    SocketsC(i).SockStop()
                    SocketsC(i).State = 0
                End If

                If SocketsC(i).State = 4 Then
                    SocketsC(i).SockClose()
                    SocketsC(i).State = 0
                End If
            End If
        Next

        ' A slot that was never opened is Nothing, and the empty Then branch skips it.
        For i = 1 To 5
            If FileIO(i) Is Nothing Then

            Else
                ' Status gives the stream kind: 1 is a reader, 2 a writer that is flushed before
                ' closing, and 3 a binary pair whose writer, reader and stream are all closed.
                ' Each branch resets Status to 0, so at most one branch runs per slot.
                If FileIO(i).Status = 1 Then
                    FileIO(i).SR.Close()
                    FileIO(i).Status = 0
                End If

                If FileIO(i).Status = 2 Then
                    FileIO(i).SW.Flush()
                    FileIO(i).SW.Close()
                    FileIO(i).Status = 0
                End If

                If FileIO(i).Status = 3 Then
                    FileIO(i).BW.Flush()
                    FileIO(i).BW.Close()
                    FileIO(i).BR.Close()
                    FileIO(i).ST.Close()
                    FileIO(i).Status = 0
                End If
            End If
        Next

        ' A database is closed and reset only when FileOpen is 1.
        For i = 1 To 5
            If KRDBIO(i) Is Nothing Then

            ElseIf KRDBIO(i).FileOpen = 1 Then
                KRDBIO(i).CloseDatabase()
                KRDBIO(i).Reset()
            End If
        Next

        ' Sets slots 0 through 5 to Nothing, so the next run starts with no file or database
        ' objects.
        Array.Clear(FileIO, 0, 6)
        Array.Clear(KRDBIO, 0, 6)
    End Sub

    ''' <summary>
    ''' These flags are shared between the interpreter loop and the handlers. Setting StopEngine to
    ''' 1 makes runmain and pause return at their next check.
    ''' </summary>
    Public StopEngine As Integer = 0
    Public EndCommandReached As Integer = 0
    Public Simulatemode As Integer = 0
    Public SingleStep As Integer = 0
    Public PauseMode As Integer = 0
    Public RuntoCursorMode As Integer = 0
    Public CursorPos As Integer = 0
    Public EngineRunning As Integer = 0
    Public CodeChange As Integer = 0
    Public CurFunction As Integer = 0
    Public updatevarbmode As Integer = 0
    Public updatevarbmem As Integer = 0
    Public updatevarbvalue As String = ""
    Public updatevarbfunc As Integer = 0
    Public updatevarbtype As Integer = 0
    Public ZeusRandom As New Random
    Public FormFlag As Integer = 0
    Public ConsoleFlag As Integer = 0
    Public AllButtons As Integer = 0
    Public ComNoWait As Integer = 0
    ''' <summary>
    ''' The number of instructions runmain executes between yields to the message loop. Higher
    ''' values run more code per yield but pump UI messages less often.
    ''' </summary>
    Public GASlice As Integer = 25

    ''' <summary>
    ''' Busy-waits while pumping messages until more than tvalue units of GetMegaTicks(0) have
    ''' passed. It leaves early when StopEngine is 1, and also when the tick difference turns
    ''' negative, so a counter wrap ends the wait rather than looping on.
    ''' </summary>
    Sub pause(ByVal tvalue As Integer)
        Dim ts1, ts2 As Integer


        ts1 = GetMegaTicks(0)
        Do
            If StopEngine = 1 Then
                Exit Do
            End If
            ts2 = GetMegaTicks(0)
            If (ts2 - ts1) < 0 Then
                'corrupted time 
                Exit Do
            End If
            If (ts2 - ts1) > tvalue Then
                Exit Do
            End If
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(0)
        Loop

    End Sub

    ''' <summary>
    ''' CleanResources uses serial slots 1 to 5; upper bound 6 gives seven slots.
    ''' </summary>
    Public SerialIO(6) As SerialPort
    ''' <summary>
    ''' SocketsC and SocketUsed are parallel arrays indexed by socket number, and SocketIndex holds
    ''' their current upper bound. A SocketsC entry is created only where SocketUsed is set to 1.
    ''' </summary>
    Public SocketsC(10) As Socksc
    Public SocketUsed(10) As Integer
    Public SocketIndex As Integer = 10
    ''' <summary>
    ''' The select stack: runselectidx is the top and is pre-incremented by runselect, so slot 0 is
    ''' never used. Each level stores a type code (0 integer, 1 float, 2 string) and its value in
    ''' the matching array, for up to 50 nested levels.
    ''' </summary>
    Dim runselectidx As Integer
    Dim runselecttype(50) As Integer
    Dim runselectvalueint(50) As Integer
    Dim runselectvaluefloat(50) As Single
    Dim runselectvaluestring(50) As String

    ''' <summary>
    ''' Tests one case against the top of the select stack. The case value is read first, then one
    ''' more code word. On a mismatch that word becomes the code position; on a match it is
    ''' discarded, the level is popped and execution falls into the case body. For example, select 3
    ''' followed by case 5 jumps, and a later case 3 matches and pops.
    ''' </summary>
    Sub runcase(ByVal curprog As progdef)
        Dim vinc, ivalue As Integer
        Dim rvalue As Single
        Dim svalue As String
        Select Case runselecttype(runselectidx)
            Case 0
                ivalue = getvalue(curprog, 0)
                If ivalue = runselectvalueint(runselectidx) Then GoTo jbypass
            Case 1
                rvalue = getfloatvalue(curprog, 0)
                If rvalue = runselectvaluefloat(runselectidx) Then GoTo jbypass

            Case 2
                svalue = getstringvalue(curprog, 0)
                If svalue = runselectvaluestring(runselectidx) Then GoTo jbypass

            ' An unknown type on the stack counts as a match.
            Case Else
                GoTo jbypass
        End Select

        vinc = curprog.getcodeinc
        curprog.codepos = vinc
        Exit Sub
' The jump word is still consumed, so execution continues just after it, in the case body.
jbypass:
        vinc = curprog.getcodeinc
        runselectidx = runselectidx - 1
    End Sub

    ''' <summary>
    ''' Case else needs no test: reaching it means entering its body, so only the level is popped.
    ''' </summary>
    Sub runcaseelse(ByVal curprog As progdef)
        runselectidx = runselectidx - 1
    End Sub

    ''' <summary>
    ''' Sleeps the calling thread for the operand in milliseconds, clamped to 0..1000, so -5 sleeps
    ''' 0 and 5000 sleeps 1000; no messages are pumped meanwhile.
    ''' </summary>
    Sub runsleep(ByVal curprog As progdef)

        Dim vinc As Integer = getvalue(curprog, 0)
        If vinc < 0 Then vinc = 0
        If vinc > 1000 Then vinc = 1000
        System.Threading.Thread.Sleep(vinc)
    End Sub


    ''' <summary>
    ''' Sets GASlice from the operand clamped to 1..1000. The operand is read even when ZeusNV
    ''' forces 1, so the code stream stays aligned.
    ''' </summary>
    Sub runsetpriority(ByVal curprog As progdef)

        Dim vinc As Integer = getvalue(curprog, 0)
        If vinc < 1 Then vinc = 1
        If vinc > 1000 Then vinc = 1000
        If rname = "ZeusNV" Then
            GASlice = 1
        Else
            GASlice = vinc
        End If
    End Sub

    ''' <summary>
    ''' The fetch-dispatch loop: each pass reads an opcode with getcodeinc, and the handler reads
    ''' the rest of the instruction. Opcodes 0, 19 and 20 and unknown opcodes return from this call,
    ''' and any exception is reported in a message box and ends it.
    ''' </summary>
    Sub runmain(ByVal curprog As progdef, Optional ByVal Firstlevel As Integer = 0)
        Dim i, vinc As Integer

        ' Each entry into runmain resets the gosub index to 0.
        curprog.gosubidx = 0

        Try

            i = 0
            Do
                i = i + 1
                ' With GASlice 25, messages are pumped once every 25 opcodes. i restarts at 1
                ' rather than 0 because the current pass still counts.
                If i > GASlice Then
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(0)
                    i = 1
                End If
                ' A pending error with handling mode 1 moves execution to the stored target before
                ' the next opcode is read. The flag is cleared, so the jump happens once.
                If progdata.lasterrorflag = 1 Then
                    If progdata.lasterrorproc = 1 Then
                        progdata.lasterrorflag = 0
                        curprog.codepos = progdata.lasterrorgoto
                    End If
                End If
                If StopEngine = 1 Then
                    Exit Sub
                End If
                vinc = curprog.getcodeinc
                Select Case vinc
                    ' Opcode 0 ends the program; StopEngine also stops any other loop that checks
                    ' it.
                    Case 0
                        StopEngine = 1
                        EndCommandReached = 1
                        Exit Sub
                    Case 1
                        runassign(curprog)

                    Case 2
                        ' For a goto, the target is the next code word. Only a target beyond the
                        ' code length is rejected, and that stops the engine.
                        Dim gotojmp As Integer = curprog.getcode
                        If gotojmp > progdata.code.Length Then
                            MsgBox("Run Time Error", MsgBoxStyle.OkCancel, "Zeus Error")
                            StopEngine = 1
                            Exit Sub
                        End If
                        curprog.codepos = gotojmp

                    Case 3
                        ConsoleCLS(curprog)

                    Case 4
                        runplaysound(curprog)

                    Case 136
                        runplaysoundr(curprog)


                    Case 5
                        rungosub(curprog)


                    Case 6
                        'return
                        runreturn(curprog)

                    Case 7
                        runset(curprog)

                    Case 8
                        runpause(curprog)

                    Case 9
                        runconsole(curprog)


                    Case 10
                        'run application
                        runapplication(curprog)

                    Case 11
                        runif(curprog)

                    Case 12
                        ComNoWait = 1

                    Case 14
                        runfif(curprog)


                    Case 16
                        runfor(curprog)


                    Case 17
                        runnext(curprog)


                    Case 18
                        runfunc(curprog)


                    Case 19
                        'endfunc
                        Exit Sub

                    ' Opcode 20 calls runendfunc before leaving this call, whereas 19 leaves at
                    ' once.
                    Case 20
                        'end the function
                        runendfunc(curprog)
                        Exit Sub

                    Case 21
                        runcallfunc(curprog)

                    ' A function definition is passed over without reading any operands.
                    Case 22
                        'funcdef
                        Continue Do

                    Case 23
                        runprint(curprog)

                    Case 25
                        runassignfloat(curprog)

                    Case 26
                        runbreak(curprog)

                    Case 29
                        runcursor(curprog)

                    Case 30
                        runsetpriority(curprog)

                    Case 31
                        dorunonerror(curprog)

                    Case 32
                        runassignstring(curprog)

                    Case 33
                        runassignarray(curprog, 1)

                    Case 34
                        runassignfarray(curprog, 1)
                    Case 35
                        runassignsarray(curprog, 1)

                    Case 39
                        runassignarray(curprog, 0)

                    Case 40
                        runassignfarray(curprog, 0)

                    Case 44
                        runclearlocal(curprog)

                    Case 45
                        runbranch(curprog)


                    Case 48
                        runarrayget(curprog)

                    Case 49
                        runarrayset(curprog)
                    Case 51
                        runpoke(curprog)
                    Case 52
                        runongosub(curprog)
                    Case 55
                        runclearglobal(curprog)

                    Case 56
                        runclearall(curprog)

                    Case 58
                        runmsgbox(curprog)

                    Case 66
                        runsif(curprog)

                    Case 67
                        runffor(curprog)
                    Case 68
                        runfnext(curprog)

                    Case 69
                        runassignsarray(curprog, 0)

                    Case 41
                        runsleep(curprog)

                    ' Pumps messages on demand, on top of the periodic GASlice yield.
                    Case 107 'dowork

                        System.Windows.Forms.Application.DoEvents()

                    ' Opcodes 108 to 110 open a select on an integer, float or string value; 111
                    ' and 112 are its case and case else.
                    Case 108
                        runselect(curprog, 0)

                    Case 109
                        runselect(curprog, 1)


                    Case 110
                        runselect(curprog, 2)

                    Case 111
                        runcase(curprog)
                    Case 112
                        runcaseelse(curprog)

                    Case 118
                        runsettime(curprog)

                    Case 119
                        runsetdate(curprog)

                    Case 120 'keyreg
                        runkeyreg(curprog)

                    Case 121
                        runkeyunreg(curprog)

                    Case 122
                        Vernumber = getstringvalue(curprog, 0)


                    Case 123
                        runbitset(curprog, 0)
                    Case 125
                        runinc(curprog)

                    Case 126
                        rundec(curprog)
                    Case 127
                        runclipset(curprog)
                    Case 131
                        runwritebit(curprog)

                    Case 133
                        Vinstructions = getstringvalue(curprog, 0)

                    Case 135
                        doruncleartimer(curprog)

                    Case 140
                        runfromfloat(curprog)

                    Case 145
                        doruncom(curprog, 0)

                    Case 151
                        dorungpscmd(curprog)

                    Case 155
                        runwindow(curprog)

                    Case 159
                        runfile(curprog)

                    Case 160
                        runfile2(curprog)

                    Case 162
                        runKRDB(curprog)

                    Case 165
                        dorunsock(curprog, 0)

                    Case 170
                        runregstuff(curprog)

                    Case Else
                        ' Cancel stops the engine, but this level returns either way.
                        i = MsgBox("Unhandled Commad " & vinc.ToString & " (runmain)", MsgBoxStyle.OkCancel)
                        If i = MsgBoxResult.Cancel Then StopEngine = 1
                        Exit Sub
                End Select
            Loop
        Catch ex As Exception
            ' A thrown exception ends this level after the message; StopEngine is not set here.
            MsgBox("Unhandled Error: " & ex.Message, MsgBoxStyle.OkOnly, Nothing)

        End Try
    End Sub
    ''' <summary>
    ''' Pushes a new select level. The value is evaluated once here and compared later by each
    ''' runcase, so the select expression runs only once.
    ''' </summary>
    Sub runselect(ByVal curprog As progdef, ByVal mode As Integer)
        runselectidx = runselectidx + 1
        Select Case mode
            Case 0
                runselectvalueint(runselectidx) = getvalue(curprog, 0)
                runselecttype(runselectidx) = 0
            Case 1
                runselectvaluefloat(runselectidx) = getfloatvalue(curprog, 0)
                runselecttype(runselectidx) = 1
            Case 2
                runselectvaluestring(runselectidx) = getstringvalue(curprog, 0)
                runselecttype(runselectidx) = 2
        End Select
    End Sub


    ''' <summary>
    ''' Reads a GPS subcommand. Only 526 is handled, and it passes a string operand to the decoder;
    ''' other subcommands read no operands.
    ''' </summary>
    Function dorungpscmd(ByVal curprog As progdef)
        Dim vinc As Integer
        Dim command As String

        vinc = curprog.getcodeinc
        Select Case vinc
            Case 526
                command = getstringvalue(curprog, 0)
                GPSDecode.GPSStream(command)
        End Select

    End Function
    ''' <summary>
    ''' Dispatches registry subcommands 680 to 684; the helpers' results are not used at this call
    ''' site.
    ''' </summary>
    Sub runregstuff(ByVal curprog As progdef)
        Dim vinc As Integer

        vinc = curprog.getcodeinc
        Select Case vinc
            Case 680
                runregcreate(curprog)
            Case 681
                runregdelete(curprog)
            Case 682
                runregsetvalue(curprog)
            Case 683
                runreggetvalue(curprog)
            Case 684
                runregdeletevalue(curprog)
        End Select
    End Sub
    ''' <summary>
    ''' The operands are read in order: an integer root key, then a subkey string. Every registry
    ''' helper below starts with the same order.
    ''' </summary>
    Function runregcreate(ByVal curprog As progdef) As Integer
        Dim rval, key As Integer
        Dim Subkey As String

        key = getvalue(curprog, 0)
        Subkey = getstringvalue(curprog, 0)
        rval = Registry.CreateKey(key, Subkey)
        Return rval
    End Function
    Function runregdelete(ByVal curprog As progdef) As Integer
        Dim rval, key As Integer
        Dim Subkey As String

        key = getvalue(curprog, 0)
        Subkey = getstringvalue(curprog, 0)
        rval = Registry.DeleteKey(key, Subkey)
        Return rval
    End Function
    ''' <summary>
    ''' Reads key, subkey and value name, and returns the string that GetStringValue places in
    ''' value, which starts empty; the status in rval is not returned.
    ''' </summary>
    Function runreggetvalue(ByVal curprog As progdef) As String
        Dim key, rval As Integer
        Dim Subkey, sz, value As String

        key = getvalue(curprog, 0)
        Subkey = getstringvalue(curprog, 0)
        sz = getstringvalue(curprog, 0)
        value = ""
        rval = Registry.GetStringValue(key, Subkey, sz, value)
        Return value
    End Function

    ''' <summary>
    ''' Reads key, subkey, value name and the string to store, in that order.
    ''' </summary>
    Function runregsetvalue(ByVal curprog As progdef) As Integer
        Dim rval, key As Integer
        Dim Subkey, sz, LValue As String

        key = getvalue(curprog, 0)
        Subkey = getstringvalue(curprog, 0)
        sz = getstringvalue(curprog, 0)
        LValue = getstringvalue(curprog, 0)
        rval = Registry.CreateValueString(key, Subkey, sz, LValue)
        Return rval
    End Function
    Function runregdeletevalue(ByVal curprog As progdef) As Integer
        Dim rval, key As Integer
        Dim Subkey, sz As String

        key = getvalue(curprog, 0)
        Subkey = getstringvalue(curprog, 0)
        sz = getstringvalue(curprog, 0)
        rval = Registry.DeleteValue(key, Subkey, sz)
        Return rval
    End Function

    ''' <summary>
    ''' Runs one socket subcommand. The subcommand is read before the socket number, and the number
    ''' is clamped at 0 and grows the arrays if needed, so any number gets a live Socksc before the
    ''' subcommand runs.
    ''' </summary>
    Function dorunsock(ByVal curprog As progdef, ByVal mode As Integer) As Integer
        Dim vinc, sockport, lowslot, tcpport, highslot, secured, lindex As Integer
        Dim sockstr As String

        ' Errors jump to sockerror, which reports through procerror and then either raises again
        ' or resumes.
        On Error GoTo sockerror
        vinc = curprog.getcodeinc

        'if var sock >=  socket array then redim socket array
        'get socket number
        sockport = getvalue(curprog, 0)
        If sockport < 0 Then sockport = 0
        ' For example, with SocketIndex 10 and socket 12, both arrays get upper bound 12, slots 11
        ' and 12 are marked unused, and SocketIndex becomes 12.
        If sockport > SocketIndex Then
            ReDim Preserve SocketUsed(sockport)
            ReDim Preserve SocketsC(sockport)
            For lindex = SocketIndex + 1 To sockport
                SocketUsed(lindex) = 0
            Next
            SocketIndex = sockport
        End If

        ' The object is created on first use and then kept for the rest of the run.
        If SocketUsed(sockport) = 0 Then
            SocketsC(sockport) = New Socksc
            SocketUsed(sockport) = 1
        End If

        Select Case vinc
            Case 660
                sockstr = getstringvalue(curprog, 0)
                tcpport = getvalue(curprog, 0)

                SocketsC(sockport).SockConnect(sockstr, tcpport)

            Case 662
                SocketsC(sockport).SockClose()

            Case 664
                sockstr = getstringvalue(curprog, 0)
                SocketsC(sockport).Output(sockstr)

            ' Listen reads a port, a low slot and a high slot; a low slot above the high one
            ' returns 0 with nothing started.
            Case 661
                tcpport = getvalue(curprog, 0)
                lowslot = getvalue(curprog, 0)
                highslot = getvalue(curprog, 0)
                If lowslot > highslot Then Return 0
                ' A negative bound means no slot range: only this socket's slot is used and
                ' secured is 0. An explicit range sets secured to 1.
                If lowslot < 0 Or highslot < 0 Then
                    lowslot = sockport
                    highslot = sockport
                    secured = 0

                Else
                    secured = 1

                End If

                ' Each range end gets the same growth as the socket number, so every slot from
                ' lowslot to highslot exists before objects are created for it.
                If lowslot > SocketIndex Then
                    ReDim Preserve SocketsC(lowslot)
                    ReDim Preserve SocketUsed(lowslot)

                    For lindex = SocketIndex + 1 To lowslot
                        SocketUsed(lindex) = 0
                    Next
                    SocketIndex = lowslot
                End If
                If highslot > SocketIndex Then
                    ReDim Preserve SocketsC(highslot)
                    ReDim Preserve SocketUsed(highslot)

                    For lindex = SocketIndex + 1 To highslot
                        SocketUsed(lindex) = 0
                    Next
                    SocketIndex = highslot
                End If


                ' Creates a Socksc in every unused slot of the range before SockListen is called.
                For lindex = lowslot To highslot
                    If SocketUsed(lindex) = 0 Then
                        SocketsC(lindex) = New Socksc
                        SocketUsed(lindex) = 1
                    End If
                Next

                SocketsC(sockport).SockListen(tcpport, lowslot, highslot, secured)

            Case 669
                SocketsC(sockport).LastError = 0

        End Select

        Exit Function
sockerror:
        procerror(curprog)
        ' With error mode 3 the error is raised again to the caller; otherwise execution resumes
        ' at the statement after the failing one.
        If progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next
    End Function


    ''' <summary>
    ''' Returns socket information as a string. Unlike dorunsock, it reads the socket number before
    ''' the subcommand and never grows the arrays. A number above SocketIndex gives an empty string,
    ''' and an unused slot gives "0".
    ''' </summary>
    Function procsockdata(ByVal curprog As progdef) As String
        Dim sockport, vinc As Integer

        sockport = getvalue(curprog, 0)
        vinc = curprog.getcodeinc
        If sockport < 0 Then sockport = 0
        If sockport > SocketIndex Then Return ""

        ' Subcommands 11 to 13 do not depend on a slot, so they skip the used check. Subcommand 13
        ' has no case and returns an empty string.
        If vinc = 11 Or vinc = 12 Or vinc = 13 Then
            'dont check
        ElseIf SocketUsed(sockport) = 0 Then
            Return "0"

        End If


        Select Case vinc
            Case 1
                Return SocketsC(sockport).InputString()

            Case 2
                Return SocketsC(sockport).Addr.ToString

            Case 3
                Return SocketsC(sockport).StateCommand.ToString

            Case 4
                Return SocketsC(sockport).RemName

            Case 5
                Return SocketsC(sockport).ErrorString

            Case 6
                Return SocketsC(sockport).StateString
            Case 7
                Return SocketsC(sockport).ReceiveThreadStat.ToString

            Case 8
                Return SocketsC(sockport).ListenThreadStat.ToString()

            Case 9
                Return SocketsC(sockport).ConnectThreadStat.ToString()

            Case 10
                Return Convert.ToString(SocketsC(sockport).clientSocket.RemoteEndPoint)

            Case 11
                Dim ipEntry As System.Net.IPHostEntry
                ' Returns the first address that the DNS lookup of the local host name lists.
                ipEntry = System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName())
                Return (ipEntry.AddressList(0).ToString())

            Case 12
                Return System.Net.Dns.GetHostName()

            Case Else
                Return ""

        End Select

    End Function

    ''' <summary>
    ''' The integer counterpart of procsockdata for commands 665 to 670. A number out of range or an
    ''' unused slot returns 0.
    ''' </summary>
    Function procsockdata2(ByVal curprog As progdef, ByVal cmd As Integer) As Integer
        Dim sockport, lindex As Integer

        sockport = getvalue(curprog, 0)

        If sockport < 0 Then sockport = 0
        If sockport > SocketIndex Then Return 0

        If SocketUsed(sockport) = 0 Then Return 0

        Select Case cmd
            Case 666 'socket state
                Return SocketsC(sockport).State

            Case 667 'byte size
                Return SocketsC(sockport).InBufferCount

            Case 665 'last error
                Return SocketsC(sockport).LastError
            ' Scans upward from the given socket and returns the first used slot in state 4 with
            ' bytes waiting, or -1 if there is none. The starting slot itself must be in use, or
            ' the earlier check returns 0.
            Case 670 'findactivesocket
                For lindex = sockport To SocketUsed.Length - 1
                    If SocketUsed(lindex) = 1 Then
                        If SocketsC(lindex).State = 4 Then
                            If SocketsC(lindex).InBufferCount > 0 Then
                                Return lindex
                            End If
                        End If
                    End If
                Next

                Return -1

            Case Else
                Return 0

        End Select


    End Function
    ''' <summary>
    ''' Keeps the date from GetSystemTime and replaces only hour, minute and second from three
    ''' integer operands before writing the time back.
    ''' </summary>
    Sub runsettime(ByVal curprog As progdef)
        Dim tHour, tMinute, tSecond As Integer
        Dim stime As New SYSTEMTIME

        GetSystemTime(stime)
        tHour = getvalue(curprog, 0)
        tMinute = getvalue(curprog, 0)
        tSecond = getvalue(curprog, 0)
        Try
            ' Hours are reduced Mod 24, so 25 becomes 1. VB Mod keeps the sign, so -1 stays -1,
            ' Convert.ToUInt16 throws, and the empty Catch leaves the time unchanged. Minutes and
            ' seconds are not reduced.
            stime.wHour = Convert.ToUInt16(tHour Mod 24)
            stime.wMinute = Convert.ToUInt16(tMinute)
            stime.wSecond = Convert.ToUInt16(tSecond)
            SetSystemTime(stime)
        Catch

        End Try
    End Sub

    Sub runkeyreg(ByVal curprog As progdef)
        Dim keynum As Integer

        keynum = getvalue(curprog, 0)
        gi.KeyReg(keynum)

    End Sub

    ''' <summary>
    ''' Reads a value and a bit number and returns 1 if that bit is set, else 0. The If mixes
    ''' Integer and Double, so the mask is a Double that is converted back to Integer on assignment.
    ''' </summary>
    Function runbitget(ByVal curprog As progdef) As Integer
        Dim varb As Integer
        Dim bitnum As Integer
        Dim mask As Integer
        Dim rval As Integer

        varb = getvalue(curprog, 0)
        bitnum = getvalue(curprog, 0)
        ' Tests one bit; for example varb 10 and bitnum 1 give mask 2, and 10 And 2 = 2, so the
        ' result is 1.
        ' Bit 31 is the sign bit, so its mask is Integer.MinValue and a set bit gives a negative And.
        mask = If(bitnum = 31, Integer.MinValue, Math.Pow(2, bitnum))
        ' A negative bit number gives a fractional power such as 0.5, which converts to mask 0, so
        ' the result is 0.
        varb = varb And mask
        If varb <> 0 Then
            rval = 1
        Else
            rval = 0
        End If
        Return rval
    End Function

    Sub runclipset(ByVal curprog As progdef)
        Dim stemp As String

        stemp = getstringvalue(curprog, 0)
        ZeusWindowForm.docopy(stemp)
    End Sub


    ''' <summary>
    ''' Takes no operands; the text comes from the main form's dopaste.
    ''' </summary>
    Function runclipget(ByVal curprog As progdef) As String
        Return ZeusWindowForm.dopaste()

    End Function


    ''' <summary>
    ''' Builds a Single from four integer operands taken as its raw bytes, with the first operand in
    ''' byte 0. BitConverter uses the machine's byte order, so on a little-endian system 0, 0, 128,
    ''' 63 gives 1.0.
    ''' </summary>
    Function runtofloat(ByVal curprog As progdef) As Single
        Dim b1, b2, b3, b4 As Integer
        Dim bytes(4) As Byte


        b1 = getvalue(curprog, 0)
        b2 = getvalue(curprog, 0)
        b3 = getvalue(curprog, 0)
        b4 = getvalue(curprog, 0)
        ' CByte throws an OverflowException for values outside 0 to 255. The array's fifth element
        ' is never written or read.
        bytes(0) = CByte(b1)
        bytes(1) = CByte(b2)
        bytes(2) = CByte(b3)
        bytes(3) = CByte(b4)
        Return System.BitConverter.ToSingle(bytes, 0)

    End Function
    Dim tplaybuffer(1) As Byte

End Module

Imports PocketZeusRunTime

Partial Module Engine
    ''' <summary>
    ''' Evaluates one integer expression from curprog's code stream and returns its value. Which
    ''' token ended it is reported in curprog.cmdstat, which is 0 for a normal end and 8, 9, 10, 28
    ''' or 35 for a terminator that the caller must handle.
    ''' </summary>
    Function getvalue(ByVal curprog As EngineObj.progdef, Optional ByVal mode As Integer = 0) As Integer
        Dim k, cmd, pcmd, totint, tint, lastop, valtype As Integer
        Dim tstring As String

        valtype = 1
        ' StopEngine is checked only on entry. Setting it inside the loop below does not stop the
        ' current expression, and a stopped engine makes every later call return 0.
        If (StopEngine = 1) Then Exit Function
        On Error GoTo ErrOut
        k = 0
        ' cmdstat is reset so that a return through token 34 reports a normal end.
        curprog.cmdstat = 0
        totint = 0
        lastop = 0
        While (1)
            cmd = curprog.getcodeinc
            k = k + 1
            Select Case cmd
                Case 141
                    tstring = ""
                    GoTo doneop
                Case 135
                    lastop = doruntimer(curprog)
                    GoTo doneop
                Case 132
                    lastop = runreadbit(curprog)
                    GoTo doneop
                Case 131
                    lastop = runwritebit(curprog)
                    GoTo doneop
                Case 128
                    lastop = runclipget(curprog)
                    GoTo doneop
                Case 170
                    GoTo dowinlistcmd
                Case 125
                    lastop = runinc(curprog)
                    GoTo doneop
                Case 126
                    lastop = rundec(curprog)
                    GoTo doneop
                Case 139
                    lastop = runtofloat(curprog)
                    GoTo doneop
                Case 140
                    lastop = runfromfloat(curprog)
                    GoTo doneop
                Case 123
                    lastop = runbitset(curprog, 1)
                    GoTo doneop
                Case 124
                    lastop = runbitget(curprog)
                    GoTo doneop
                Case 116
                    lastop = runkeystate(getvalue(curprog))
                    GoTo doneop
                Case 117
                    lastop = runkeydown(getvalue(curprog))
                    GoTo doneop
                Case 165
                    GoTo dousbcmd
                Case 162
                    lastop = Val(runKRDB(curprog))
                    GoTo doneop
                Case 159
                    lastop = Val(runfile(curprog))
                    GoTo doneop
                Case 160
                    lastop = runfile2(curprog)
                    GoTo doneop
                Case 151
                    GoTo dogpscmd
                Case 145
                    lastop = runcomI(curprog)
                    GoTo doneop
                Case 41
                    GoTo doneone
                Case 44
                    GoTo dosocketR
                Case 5
                    ' String literals go through Val, so non-numeric text counts as 0.
                    lastop = Val(curprog.readstringliteralvalue)
                    GoTo doneop
                ' Token 0 ends the expression with the total built so far.
                Case 0
                    curprog.cmdstat = 0
                    getvalue = totint
                    Exit Function
                Case 11
                    lastop = curprog.getcodeinc
                    GoTo doneop
                Case 18
                    lastop = curprog.readfloatliteralvalue
                    GoTo doneop
                Case 19
                    lastop = curprog.readfloatvarbvalue(0)
                    GoTo doneop
                Case 23
                    lastop = Val(curprog.readstringvarbvalue(0))
                    GoTo doneop
                Case 2
                    lastop = CInt(curprog.readintvarbvalue(0))
                    GoTo doneop
                Case 8
                    curprog.cmdstat = 8
                    getvalue = totint
                    Exit Function
                Case 28
                    curprog.cmdstat = 28
                    getvalue = totint
                    Exit Function
                Case 36
                    valtype = 1
                Case 37
                    valtype = 0
                Case 38
                    valtype = 2
                Case 39
                    valtype = 3
                Case 40
                    valtype = 4
                Case 43
                    valtype = 5
                Case 22
                    lastop = curprog.readfloatvarbvalue(1)
                    GoTo doneop
                Case 21
                    lastop = curprog.readintvarbvalue(1)
                    GoTo doneop
                Case 42
                    lastop = Val(curprog.readstringvarbvalue(1))
                    GoTo doneop
                Case 45
                    lastop = curprog.readintmvarbvalue()
                    GoTo doneop
                Case 46
                    lastop = curprog.readfloatmvarbvalue()
                    GoTo doneop
                Case 47
                    lastop = Val(curprog.readstringmvarbvalue)
                    GoTo doneop
                Case 70
                    lastop = runcallintfunc(curprog)
                    GoTo doneop
                Case 71
                    lastop = runcallfloatfunc(curprog)
                    GoTo doneop
                Case 72
                    lastop = Val(runcallstringfunc(curprog))
                    GoTo doneop
                Case 9
                    curprog.cmdstat = 9
                    getvalue = totint
                    Exit Function
                Case 10
                    ' Token 10 ends the expression with cmdstat 10 when it is the first token read
                    ' or when mode is 0. Otherwise codepos is stepped back one so the caller reads
                    ' the same token 10 again as the end of the enclosing call.
                    If ((k = 1) Or (mode = 0)) Then     'Starting a call
                        curprog.cmdstat = 10
                        getvalue = totint
                        Exit Function
                    Else    'Completing a call
                        curprog.cmdstat = 0
                        ' Steps back over the token just read.
                        curprog.codepos = curprog.codepos - 1
                        getvalue = totint
                        Exit Function
                    End If
                Case 35
                    ' Token 35 follows the same rule as token 10, but only by position: as the
                    ' first token it is reported through cmdstat, and anywhere later it is pushed
                    ' back for the caller.
                    If k = 1 Then
                        curprog.cmdstat = 35
                        getvalue = totint
                        Exit Function
                    Else
                        curprog.cmdstat = 0
                        curprog.codepos = curprog.codepos - 1
                        getvalue = totint
                        Exit Function
                    End If
                ' Token 33 evaluates a nested value in the type chosen by the last of tokens 36 to
                ' 43. The type goes back to integer afterwards, so each type token covers only one
                ' nested value.
                Case 33
                    Select Case valtype
                        Case 0
                            lastop = getfloatvalue(curprog, 0)
                        Case 1
                            lastop = getvalue(curprog)
                        Case 2
                            ' Keeps only the low byte, so 300 gives 44.
                            lastop = getvalue(curprog) And 255
                        Case 3
                            lastop = Val(getstringvalue(curprog, 0))
                        Case 4
                            ' An empty string gives 0 rather than failing on Asc.
                            tstring = getstringvalue(curprog, 0)
                            If tstring.Length > 0 Then
                                lastop = Asc(Mid(tstring, 1, 1)).ToString
                            Else
                                lastop = 0
                            End If
                        Case 5
                            lastop = Val(getstringvalue(curprog, 0))
                    End Select
                    valtype = 1
                    GoTo doneop
                Case 34
                    Return totint
                ' Pressing Cancel (result 2) sets StopEngine. Either way the unknown token is
                ' skipped and reading continues with the next token.
                Case Else
                    tint = MsgBox("Unhandled getvalue token " & cmd.ToString & " (getvalue)", MsgBoxStyle.OkCancel, Nothing)
                    If tint = 2 Then StopEngine = 1
            End Select
            GoTo CarryOn
' Every operand is followed by one operator token that folds lastop into totint strictly left to
' right with no precedence, so the tokens for 2 + 3 * 4 give (2 + 3) * 4 = 20. Operator 0 replaces
' the running total, which is how the first operand starts the expression.
doneop:
            pcmd = curprog.getcodeinc
            Select Case pcmd
                Case 0
                    totint = lastop
                Case 2
                    totint = totint - lastop
                Case 1
                    totint = totint + lastop
                Case 3
                    totint = totint * lastop
                Case 4
                    ' Integer "/" yields a Double that is then rounded to the nearest even integer
                    ' on assignment, so 7 / 2 gives 4 and 5 / 2 gives 2, while the "\" operator
                    ' below truncates and 7 \ 2 gives 3.
                    totint = totint / lastop
                Case 5
                    totint = totint And lastop
                Case 6
                    totint = totint Or lastop
                Case 7
                    totint = totint Xor lastop
                Case 8
                    totint = totint Mod lastop
                Case 9
                    totint = totint * lastop
                Case 10
                    totint = totint \ lastop
                ' An unknown operator token leaves totint unchanged and the operand is discarded.
                Case Else

            End Select
            GoTo CarryOn
' Token 41 is followed by a built-in function number. Each function reads its own arguments from
' the code stream, in the order its calls appear.
doneone:
            cmd = curprog.getcodeinc
            Select Case cmd
                Case 13
                    lastop = runstrlookup(curprog)
                    GoTo doneop
                Case 15
                    lastop = runstrlookdown(curprog)
                    GoTo doneop
                Case 36
                    lastop = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                    GoTo doneop
                Case 37
                    lastop = curprog.Passedints
                    GoTo doneop
                Case 38
                    lastop = curprog.Passedfloats
                    GoTo doneop
                Case 43
                    lastop = curprog.Passedstrings
                    GoTo doneop
                Case 42
                    lastop = Val(Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0)))
                    GoTo doneop
                Case 73
                    lastop = Math.Abs(getvalue(curprog))
                    GoTo doneop
                Case 74
                    lastop = Math.Acos(getvalue(curprog))
                    GoTo doneop
                Case 75
                    lastop = Math.Asin(getvalue(curprog))
                    GoTo doneop
                Case 76
                    lastop = Math.Atan(getvalue(curprog))
                    GoTo doneop
                Case 77
                    ' Arguments are read in order, so the first value read is y and the second is
                    ' x. Every Math result is converted back to Integer, so Sqrt of 10 gives 3.
                    lastop = Math.Atan2(getvalue(curprog), getvalue(curprog))
                    GoTo doneop
                Case 78
                    lastop = Math.Ceiling(getvalue(curprog))
                    GoTo doneop
                Case 79
                    lastop = Math.Cos(getvalue(curprog))
                    GoTo doneop
                Case 80
                    lastop = Math.Cosh(getvalue(curprog))
                    GoTo doneop
                Case 81
                    lastop = Math.Exp(getvalue(curprog))
                    GoTo doneop
                Case 82
                    lastop = Math.Floor(getvalue(curprog))
                    GoTo doneop
                Case 83
                    lastop = Math.Log(getvalue(curprog))
                    GoTo doneop
                Case 84
                    lastop = Math.Log10(getvalue(curprog))
                    GoTo doneop
                Case 85
                    lastop = Math.Max(getvalue(curprog), getvalue(curprog))
                    GoTo doneop
                Case 86
                    lastop = Math.Min(getvalue(curprog), getvalue(curprog))
                    GoTo doneop
                Case 87
                    lastop = Math.Pow(getvalue(curprog), getvalue(curprog))
                    GoTo doneop
                Case 88
                    lastop = Math.Round(CDec(getvalue(curprog)))
                    GoTo doneop
                Case 89
                    lastop = Math.Sin(getvalue(curprog))
                    GoTo doneop
                Case 90
                    lastop = Math.Sinh(getvalue(curprog))
                    GoTo doneop
                Case 91
                    lastop = Math.Tan(getvalue(curprog))
                    GoTo doneop
                Case 92
                    lastop = Math.Tanh(getvalue(curprog))
                    GoTo doneop
                Case 93
                    lastop = Math.Sqrt(getvalue(curprog))
                    GoTo doneop
                Case 94
                    lastop = 3
                    GoTo doneop
                Case 57
                    lastop = runrandom(curprog)
                    GoTo doneop
                Case 46
                    lastop = runlookup(curprog)
                    GoTo doneop
                Case 47
                    lastop = runlookdown(curprog)
                    GoTo doneop
                Case 54
                    lastop = rungettics(curprog)
                    GoTo doneop
                Case 50
                    lastop = runpeek(curprog)
                    GoTo doneop
                Case 53
                    lastop = rungetlabel(curprog)
                    GoTo doneop
                Case 61
                    lastop = Val(runmid(curprog))
                    GoTo doneop
                Case 62
                    lastop = Val(runleft(curprog))
                    GoTo doneop
                Case 63
                    lastop = Val(runright(curprog))
                    GoTo doneop
                Case 64
                    lastop = runlen(curprog)
                    GoTo doneop
                Case 65
                    lastop = Val(runreplace(curprog))
                    GoTo doneop
                Case 60
                    lastop = runinstr(curprog)
                    GoTo doneop
                Case 95
                    lastop = rungetword(curprog)
                    GoTo doneop
                Case 96
                    ' Assigning a string to the Integer lastop needs a numeric string. Any other
                    ' text raises a conversion error and goes to ErrOut, unlike the Val calls
                    ' elsewhere, where "12ab" gives 12 and "ab" gives 0.
                    lastop = getstringvalue(curprog, 0).ToUpper
                    GoTo doneop
                Case 97
                    lastop = getstringvalue(curprog, 0).ToLower
                    GoTo doneop
                Case 103
                    tstring = getstringvalue(curprog, 0)
                    If tstring.Length > 0 Then
                        Mid(tstring, 1, 1) = Mid(tstring, 1, 1).ToUpper
                    Else
                        tstring = ""
                    End If
                    lastop = tstring
                    GoTo doneop
                Case 114
                    lastop = GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0))
                    GoTo doneop
                Case 115
                    lastop = getowner()
                    GoTo doneop
                Case 98
                    lastop = runtrim(curprog, 0)
                    GoTo doneop
                Case 99
                    lastop = runtrim(curprog, 1)
                    GoTo doneop
                Case 100
                    lastop = runtrim(curprog, 2)
                    GoTo doneop
                Case 101
                    lastop = runbeginswith(curprog)
                    GoTo doneop
                Case 102
                    lastop = runendswith(curprog)
                    GoTo doneop
                Case 104
                    lastop = runparsevalue(curprog)
                    GoTo doneop
                Case 105
                    lastop = runinsert(curprog)
                    GoTo doneop
                Case 106
                    lastop = runoverlay(curprog)
                    GoTo doneop
                Case 137
                    lastop = doruncolorbox(curprog)
                    GoTo doneop
                Case 138
                    lastop = dorunappinfo(curprog)
                    GoTo doneop
                Case 59
                    lastop = Val(runinputbox(curprog))
                    GoTo doneop
                Case 58
                    lastop = runmsgbox(curprog)
                    GoTo doneop
                Case 24
                    lastop = Val(runargs(curprog))
                    GoTo doneop
                Case 28
                    lastop = rungettime(curprog)
                    GoTo doneop
                Case 27
                    lastop = rungetdate(curprog)
                    GoTo doneop
                Case 129
                    lastop = runwild(curprog)
                    GoTo doneop
                Case 130
                    lastop = runhex(curprog)
                    GoTo doneop
                Case 134
                    lastop = Fix(getfloatvalue(curprog, 0))
                    GoTo doneop
                Case 142
                    lastop = runfuzzy(curprog)
                    GoTo doneop
                Case Else
                    'Error out or potential future modifications
            End Select
            GoTo CarryOn
dosocketR:
            pcmd = curprog.getcodeinc
            Select Case pcmd
                Case 5
                    cmd = getvalue(curprog)
                    ' The old count is returned even when a new count is stored.
                    lastop = ZWinForm.ZeusButtonArray(cmd).counts
                    pcmd = getvalue(curprog)
                    If pcmd <> -1 Then ZWinForm.ZeusButtonArray(cmd).counts = pcmd
                    GoTo doneop
                Case 6
                    cmd = getvalue(curprog)
                    lastop = Val(ZWinForm.ZeusTextBoxArray(cmd).Text)
                    GoTo doneop
                Case 45
                    lastop = ZWinForm.MUpFlag
                    GoTo doneop
                Case 46
                    lastop = ZWinForm.MMoveFlag
                    GoTo doneop
                Case 27
                    lastop = ZWinForm.MDownFlag
                    GoTo doneop
                Case 43
                    lastop = ZWinForm.tMMX
                    GoTo doneop
                Case 44
                    lastop = ZWinForm.tMMY
                    GoTo doneop
                Case 28
                    lastop = ZWinForm.MX
                    GoTo doneop
                Case 29
                    lastop = ZWinForm.MY
                    GoTo doneop
                Case 33
                    Dim j As Integer
                    cmd = getvalue(curprog)
                    pcmd = getvalue(curprog)

                    ' With index 0, returns the first menu item from 1 to 25 whose flag is set and
                    ' whose value is nonzero. A mode of 0 clears that value so it is reported
                    ' once. If no item qualifies, the range check below returns 0.
                    If cmd = 0 Then
                        For j = 1 To 25
                            If ((ZeusMenuFlags(j) = 1) And (MenuItems(j) > 0)) Then
                                lastop = j
                                If pcmd = 0 Then MenuItems(j) = 0
                                GoTo doneop

                            End If
                        Next
                    End If
                    ' Menu indexes outside 1 to 25 return 0.
                    If ((cmd < 1) Or (cmd > 25)) Then
                        lastop = 0
                        GoTo doneop
                    End If
                    If ZeusMenuFlags(cmd) = 0 Then
                        lastop = 0
                        GoTo doneop
                    End If
                    lastop = MenuItems(cmd)
                    ' A new value of -1 reads the menu item without changing it. The same
                    ' convention applies to button counts in case 5.
                    If pcmd <> -1 Then MenuItems(cmd) = pcmd
                    GoTo doneop
                Case 21
                    Dim ct As String
                    ct = getstringvalue(curprog, 0)
                    ' Reuses the first image slot whose ZeusImages entry is 0. Only when every
                    ' slot is taken is the image added at index Length, one past the end.
                    For pcmd = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(pcmd) = 0 Then
                            ZWinForm.ZeusAddBitmap(pcmd, ct)
                            lastop = pcmd
                            GoTo doneop
                        End If
                    Next
                    pcmd = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusAddBitmap(pcmd, ct)
                    lastop = pcmd
                    GoTo doneop

                Case 41
                    Dim mm, ww As Integer
                    mm = getvalue(curprog)
                    ww = getvalue(curprog)
                    For pcmd = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(pcmd) = 0 Then
                            ZWinForm.ZeusCreateBitMap(pcmd, mm, ww)
                            lastop = pcmd
                            GoTo doneop
                        End If
                    Next
                    pcmd = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusCreateBitMap(pcmd, mm, ww)
                    lastop = pcmd
                    GoTo doneop
                Case 47
                    ' Read and clear, so each collection of button presses is reported once.
                    lastop = AllButtons
                    AllButtons = 0
                    GoTo doneop
                Case 51
                    cmd = getvalue(curprog)
                    lastop = Val(ZWinForm.ZeusTextBoxArray(cmd).SelectedText)
                    GoTo doneop
                Case 72
                    lastop = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
                    GoTo doneop
                Case 71
                    lastop = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
                    GoTo doneop

            End Select
            GoTo CarryOn
dousbcmd:
            pcmd = curprog.getcodeinc
            Select Case pcmd
                Case 663
                    lastop = procsockdata(curprog)
                    GoTo doneop
                Case 666
                    lastop = procsockdata2(curprog, 666)
                    GoTo doneop
                Case 665
                    lastop = procsockdata2(curprog, 665)
                    GoTo doneop
                Case 667
                    lastop = procsockdata2(curprog, 667)
                    GoTo doneop
                Case 668
                    ' Socket indexes below 0 are clamped to 0. Indexes above SocketIndex, or slots
                    ' that are not in use, return 0 instead of touching SocketsC.
                    cmd = getvalue(curprog)
                    If cmd < 0 Then cmd = 0
                    If cmd > SocketIndex Then
                        lastop = 0
                        GoTo doneop
                    End If
                    If SocketUsed(cmd) = 0 Then
                        lastop = 0
                        GoTo doneop
                    End If
                    lastop = SocketsC(cmd).InputString
                    GoTo doneop
                Case 670
                    lastop = procsockdata2(curprog, 670)
                    GoTo doneop
                Case 671
                    cmd = getvalue(curprog)
                    If cmd < 0 Then cmd = 0
                    If cmd > SocketIndex Then
                        lastop = 0
                        GoTo doneop
                    End If
                    If SocketUsed(cmd) = 0 Then
                        lastop = 0
                        GoTo doneop
                    End If
                    lastop = SocketsC(cmd).getbyte
                    GoTo doneop
            End Select
            GoTo CarryOn
dogpscmd:
            pcmd = curprog.getcodeinc
            Select Case pcmd
                Case 525
                    lastop = GPSDecode.GPSstatus
                    GoTo doneop
                Case 527
                    lastop = Val(GPSDecode.UTCTime)
                    GoTo doneop
                Case 528
                    lastop = Val(GPSDecode.UTCDate)
                    GoTo doneop
                Case 529
                    lastop = Val(GPSDecode.Latitude)
                    GoTo doneop
                Case 530
                    lastop = Val(GPSDecode.Longitude)
                    GoTo doneop
                Case 532
                    lastop = Val(GPSDecode.LatitudeHemisphere)
                    GoTo doneop
                Case 531
                    lastop = Val(GPSDecode.LongitudeHemisphere)
                    GoTo doneop
                Case 533
                    lastop = Val(GPSDecode.LocalTime)
                    GoTo doneop
                Case 534
                    lastop = Val(GPSDecode.LocalDate)
                    GoTo doneop
                Case 535
                    lastop = Val(GPSDecode.NumberOfSatellites)
                    GoTo doneop
                Case 536
                    lastop = Val(GPSDecode.Altitude)
                    GoTo doneop
                Case 537
                    lastop = Val(GPSDecode.CourseOverGround)
                    GoTo doneop
                Case 538
                    lastop = Val(GPSDecode.SpeedOverGround)
                    GoTo doneop
                Case 539
                    lastop = GPSDecode.GPSunitlat
                    GoTo doneop
                Case 540
                    lastop = GPSDecode.GPSunitlong
                    GoTo doneop
                Case 541
                    lastop = GPSDecode.GPSlatitudedec
                    GoTo doneop
                Case 542
                    lastop = GPSDecode.GPSlongitudedec
                    GoTo doneop
                Case 543
                    ' The four values are passed to calcdist in the order they are read.
                    Dim c1, c2, c3, c4 As Integer
                    c1 = getvalue(curprog)
                    c2 = getvalue(curprog)
                    c3 = getvalue(curprog)
                    c4 = getvalue(curprog)
                    lastop = GPSDecode.calcdist(c1, c2, c3, c4)
                    GoTo doneop
            End Select
            GoTo CarryOn
dowinlistcmd:
            pcmd = curprog.getcodeinc
            Select Case pcmd
                Case 680
                    lastop = runregcreate(curprog)
                    GoTo doneop
                Case 681
                    lastop = runregdelete(curprog)
                    GoTo doneop
                Case 683
                    lastop = runreggetvalue(curprog)
                    GoTo doneop
                Case 682

                    lastop = runregsetvalue(curprog)
                    GoTo doneop

                Case 684

                    lastop = runregdeletevalue(curprog)

                    GoTo doneop

            End Select

CarryOn:
        End While
' procerror records the failure first. Then, if lasterrorproc is 3, the error is raised again to
' the caller. Otherwise Resume Next continues with the statement after the one that failed and
' leaves lastop as it was.
ErrOut:
        procerror(curprog)
        If (EngineObj.progdata.lasterrorproc = 3) Then
            Err.Raise(Err.Number)
        End If
        Resume Next

    End Function

    ''' <summary>
    ''' Copies the current code position and the Err details into progdata so that they can be
    ''' inspected after a failure. When lasterrorproc is 2 the message is also written to the
    ''' console.
    ''' </summary>
    Sub procerror(ByVal curprog As EngineObj.progdef)
        EngineObj.progdata.lasterrorcodepos = curprog.codepos
        EngineObj.progdata.lasterrorflag = 1
        EngineObj.progdata.lasterrormsg = Err.Description
        EngineObj.progdata.lasterrornum = Err.Number
        If (EngineObj.progdata.lasterrorproc = 2) Then
            ConsoleWrite(curprog, "Exception!!! " & Err.Description & vbNewLine)
        End If

    End Sub


    ''' <summary>
    ''' Loads the compiled script from this program's own executable file, fills the code, float and
    ''' string tables, and then starts execution through startmain.
    ''' </summary>
    Function loadrun(ByVal tprog As EngineObj.progdef) As Integer
        Dim curprog As EngineObj.progdef
        Dim p1 As String
        Dim i, j, codep, t, h, k As Integer
        Dim br As System.IO.BinaryReader
        Dim sr As System.IO.StreamReader
        Dim tstr As String
        Dim tName, tName2 As String
        tName2 = System.Reflection.Assembly.GetExecutingAssembly().Location

        k = 0
        codep = 0
        curprog = tprog
        tName = tName2
        Dim ex As System.Exception
        Try
            sr = System.IO.File.OpenText(tName)
        Catch ex
            MsgBox(ex.Message)
        End Try
        Dim Ez As System.Exception
        Try
            ' The text reader is used only for its underlying stream, and all reads go through the
            ' binary reader.
            br = New System.IO.BinaryReader(sr.BaseStream)
        Catch Ez
            MsgBox("2 " & Ez.Message)
        End Try
        ' The header must be read in exactly this order: menu flag, the three values passed to
        ' startmain, the code length, the code words, the name, then the float and string tables.
        br.BaseStream.Seek(298000, IO.SeekOrigin.Begin)

        tstr = ""
        ZeusMenuFlags(0) = br.ReadInt32
        h = br.ReadInt32
        j = br.ReadInt32
        t = br.ReadInt32
        k = br.ReadInt32
        ' Sized beyond k, so the slots after the loaded code hold 0, which getvalue treats as the
        ' end of an expression.
        ReDim EngineObj.progdata.code(k + 10)
        For i = 1 To k
            EngineObj.progdata.code(codep) = br.ReadInt32
            codep += 1
        Next
        curprog.codepos = 0
        p1 = br.ReadString
        Dim tp2 As Integer
        rname = ""
        For i = 1 To p1.Length
            ' Each character of the stored name is reduced by 4 before it is appended to rname.
            tp2 = CInt(Asc(Mid(p1, i, 1)) - 4)
            rname = rname & Chr(tp2)
        Next

        k = br.ReadInt32
        ' Counts of 19 or fewer reuse the float array that already exists, so that array must
        ' already have room for them. The same holds for the string table below.
        If (k > 19) Then ReDim EngineObj.floatstorage(k + 1)
        EngineObj.floatstorageindex = 0
        For i = 1 To k
            EngineObj.floatstorage(EngineObj.floatstorageindex) = br.ReadSingle
            EngineObj.floatstorageindex += 1
        Next
        k = br.ReadInt32
        If (k > 19) Then ReDim EngineObj.stringstorage(k + 1)
        EngineObj.stringstorageindex = 0
        For i = 1 To k
            EngineObj.stringstorage(EngineObj.stringstorageindex) = br.ReadString
            EngineObj.stringstorageindex += 1
        Next
        ' Both readers are closed before startmain runs, so the executable is not kept open while
        ' the script executes.
        br.Close()
        sr.Close()

        loadrun = 1
        startmain(tprog, h, j, t)
    End Function
End Module

Option Strict Off
Option Explicit On

Imports System.Net.Sockets

Partial Module Engine

    ''' <summary>
    ''' Evaluates one numeric expression from the token stream. Each operand token sets f, then one
    ''' operator token folds f into r strictly left to right with no precedence, so 1 + 2 * 3 gives
    ''' 9. Returns r when a terminator token is reached; mode only changes how token 10 is handled.
    ''' </summary>
    Public Function getfloatvalue(curprog As EngineObj.progdef, Optional mode As Integer = 0) As Single
        ' A stopped engine makes every evaluation return 0 without reading tokens.
        If StopEngine = 1 Then Exit Function
        On Error GoTo ErrorDetected

        Dim x, v, m, c, idx, nv, k As Integer
        Dim psd, s As String
        Dim f, r As Single

        r = 0
        ' Reset so a terminator from a previous call is not reported again.
        curprog.cmdstat = 0
        f = 0
        v = 0
        Do
            c = curprog.getcodeinc
            ' v counts loop tokens only, not operator or sub-code tokens, so v = 1 means the
            ' current token is the first this call read.
            v += 1
            Select Case c

                Case 141
                    s = ""
                Case 135
                    f = doruntimer(curprog)
                Case 132
                    f = runreadbit(curprog)

                Case 131
                    f = runwritebit(curprog)
                Case 128
                    f = runclipget(curprog)
                Case 170
                    c = curprog.getcodeinc
                    Select Case c
                        Case 680
                            f = runregcreate(curprog)
                        Case 681
                            f = runregdelete(curprog)
                        Case 683
                            f = runreggetvalue(curprog)
                        Case 682
                            f = runregsetvalue(curprog)
                        Case 684
                            f = runregdeletevalue(curprog)
                        ' An unknown sub-code is skipped without a warning and without reading an
                        ' operator token; the next token is read as a new operand.
                        Case Else
                            Continue Do
                    End Select
                Case 125
                    f = runincF(curprog)
                Case 126
                    f = rundecF(curprog)
                Case 139
                    f = runtofloat(curprog)
                Case 140
                    f = runfromfloat(curprog)
                Case 124
                    f = runbitget(curprog)
                Case 116
                    f = runkeystate(getvalue(curprog, 0))
                Case 117
                    f = runkeydown(getvalue(curprog, 0))
                Case 165
                    c = curprog.getcodeinc
                    Select Case c
                        Case 663
                            f = CSng(procsockdata(curprog))
                        Case 666
                            f = procsockdata2(curprog, 666)
                        Case 665
                            f = procsockdata2(curprog, 665)
                        Case 667
                            f = procsockdata2(curprog, 667)
                        Case 668
                            idx = getvalue(curprog, 0)
                            ' A negative index reads slot 0. An index above SocketIndex, or an
                            ' unused slot, gives 0 instead of an error.
                            If idx < 0 Then idx = 0
                            If idx > SocketIndex Then
                                f = 0
                            ElseIf SocketUsed(idx) = 0 Then
                                f = 0
                            Else
                                ' CSng raises on text that is not a number, unlike Val, which
                                ' returns the leading numeric part (Val("12abc") is 12) or 0. The
                                ' error goes to ErrorDetected.
                                f = CSng(SocketsC(idx).InputString())
                            End If
                        Case 670
                            f = procsockdata2(curprog, 670)
                        Case 671
                            idx = getvalue(curprog, 0)
                            If idx < 0 Then idx = 0
                            If idx > SocketIndex Then
                                f = 0
                            ElseIf SocketUsed(idx) = 0 Then
                                f = 0
                            Else
                                f = SocketsC(idx).getbyte()
                            End If
                        Case Else
                            Continue Do
                    End Select
                Case 162
                    f = Val(runKRDB(curprog))
                Case 159
                    f = Val(runfile(curprog))
                Case 160
                    f = runfile2(curprog)
                Case 151
                    c = curprog.getcodeinc
                    Select Case c
                        Case 525
                            f = GPSDecode.GPSstatus
                        Case 527
                            f = Val(GPSDecode.UTCTime)
                        Case 528
                            f = Val(GPSDecode.UTCDate)
                        Case 529
                            f = Val(GPSDecode.Latitude)
                        Case 530
                            f = Val(GPSDecode.Longitude)
                        Case 532
                            f = Val(GPSDecode.LatitudeHemisphere)
                        Case 531
                            f = Val(GPSDecode.LongitudeHemisphere)
                        Case 533
                            f = Val(GPSDecode.LocalTime)
                        Case 534
                            f = Val(GPSDecode.LocalDate)
                        Case 535
                            f = Val(GPSDecode.NumberOfSatellites)
                        Case 536
                            f = Val(GPSDecode.Altitude)
                        Case 537
                            f = Val(GPSDecode.CourseOverGround)
                        Case 538
                            f = Val(GPSDecode.SpeedOverGround)
                        Case 539
                            f = GPSDecode.GPSunitlat
                        Case 540
                            f = GPSDecode.GPSunitlong
                        Case 541
                            f = GPSDecode.GPSlatitudedec
                        Case 542
                            f = GPSDecode.GPSlongitudedec
                        Case Else
                            Continue Do
                    End Select
                Case 145

                    f = runcomS(curprog)

                Case 41
                    c = curprog.getcodeinc
                    Select Case c
                        Case 13
                            f = CSng(runstrlookup(curprog))
                        Case 15
                            f = runstrlookdown(curprog)
                        Case 36
                            ' Total count of passed strings, integers and floats.
                            f = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                        Case 37
                            f = curprog.Passedints
                        Case 38
                            f = curprog.Passedfloats
                        Case 43
                            f = curprog.Passedstrings
                        Case 42
                            ' The number is read before the format string, then the formatted text
                            ' is parsed back with Val.
                            f = Val(Format(getfloatvalue(curprog), getstringvalue(curprog, 0)))
                        Case 73
                            f = Math.Abs(getfloatvalue(curprog))
                        Case 74
                            f = Math.Acos(getfloatvalue(curprog))
                        Case 75
                            f = Math.Asin(getfloatvalue(curprog))
                        Case 76
                            f = Math.Atan(getfloatvalue(curprog))
                        Case 77
                            ' Arguments are read left to right, so the first expression is y for
                            ' Atan2 and the base for Pow.
                            f = Math.Atan2(getfloatvalue(curprog), getfloatvalue(curprog))
                        Case 78
                            f = Math.Ceiling(getfloatvalue(curprog))
                        Case 79
                            f = Math.Cos(getfloatvalue(curprog))
                        Case 80
                            f = Math.Cosh(getfloatvalue(curprog))
                        Case 81
                            f = Math.Exp(getfloatvalue(curprog))
                        Case 82
                            f = Math.Floor(getfloatvalue(curprog))
                        Case 83
                            f = Math.Log(getfloatvalue(curprog))
                        Case 84
                            f = Math.Log10(getfloatvalue(curprog))
                        Case 85
                            f = Math.Max(getfloatvalue(curprog), getfloatvalue(curprog))
                        Case 86
                            f = Math.Min(getfloatvalue(curprog), getfloatvalue(curprog))
                        Case 87
                            f = Math.Pow(getfloatvalue(curprog), getfloatvalue(curprog))
                        Case 88
                            f = Math.Round(getfloatvalue(curprog))
                        Case 89
                            f = Math.Sin(getfloatvalue(curprog))
                        Case 90
                            f = Math.Sinh(getfloatvalue(curprog))
                        Case 91
                            f = Math.Tan(getfloatvalue(curprog))
                        Case 92
                            f = Math.Tanh(getfloatvalue(curprog))
                        Case 93
                            f = Math.Sqrt(getfloatvalue(curprog))
                        Case 94
                            f = 3
                        Case 57
                            f = runrandom(curprog)
                        Case 46
                            f = runlookup(curprog)
                        Case 47
                            f = runlookdown(curprog)
                        Case 54
                            f = rungettics(curprog)
                        Case 50
                            f = runpeek(curprog)
                        Case 53
                            f = rungetlabel(curprog)
                        Case 61
                            f = Val(runmid(curprog))
                        Case 62
                            f = Val(runleft(curprog))
                        Case 63
                            f = Val(runright(curprog))
                        Case 64
                            f = runlen(curprog)
                        Case 65
                            f = Val(runreplace(curprog))
                        Case 60
                            f = runinstr(curprog)
                        Case 95
                            f = CSng(rungetword(curprog))
                        Case 96
                            f = CSng(getstringvalue(curprog, 0).ToUpper)
                        Case 97
                            f = CSng(getstringvalue(curprog, 0).ToLower)
                        Case 103
                            s = getstringvalue(curprog, 0)
                            ' An empty string reaches CSng unchanged, which raises.
                            If s.Length > 0 Then
                                Mid(s, 1, 1) = Mid(s, 1, 1).ToUpper
                            Else
                                s = ""
                            End If
                            f = CSng(s)
                        Case 114
                            f = CSng(Module1.GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0)))
                        Case 115
                            f = CSng(Module1.getowner())
                        Case 98
                            f = CSng(runtrim(curprog, 0))
                        Case 99
                            f = CSng(runtrim(curprog, 1))
                        Case 100
                            f = CSng(runtrim(curprog, 2))
                        Case 101
                            f = runbeginswith(curprog)
                        Case 102
                            f = runendswith(curprog)
                        Case 104
                            f = CSng(runparsevalue(curprog))
                        Case 105
                            f = CSng(runinsert(curprog))
                        Case 106
                            f = CSng(runoverlay(curprog))
                        Case 137
                            f = CSng(doruncolorbox(curprog))
                        Case 138
                            f = CSng(dorunappinfo(curprog))
                        Case 59
                            f = Val(runinputbox(curprog))
                        Case 58
                            f = runmsgbox(curprog)
                        Case 24
                            f = Val(runargs(curprog))
                        Case 28
                            f = CSng(rungettime(curprog))
                        Case 27
                            f = CSng(rungetdate(curprog))
                        Case 129
                            f = runwild(curprog)
                        Case 130
                            f = CSng(runhex(curprog))
                        Case 134
                            f = Fix(getfloatvalue(curprog))
                        Case 142
                            f = runfuzzy(curprog)
                        Case Else
                            Continue Do
                    End Select
                Case 44
                    c = curprog.getcodeinc
                    Select Case c
                        Case 5
                            ' Returns the button's current count; a second value other than -1
                            ' replaces it afterwards.
                            idx = getvalue(curprog, 0)
                            f = ZWinForm.ZeusButtonArray(idx).counts
                            nv = getvalue(curprog, 0)
                            If nv <> -1 Then ZWinForm.ZeusButtonArray(idx).counts = nv
                        Case 6
                            idx = getvalue(curprog, 0)
                            f = Val(ZWinForm.ZeusTextBoxArray(idx).Text)
                        Case 27
                            f = ZWinForm.MDownFlag
                        Case 46
                            f = ZWinForm.MMoveFlag
                        Case 43
                            f = ZWinForm.tMMX
                        Case 44
                            f = ZWinForm.tMMY
                        Case 28
                            f = ZWinForm.MX
                        Case 29
                            f = ZWinForm.MY
                        Case 33
                            idx = getvalue(curprog, 0)
                            nv = getvalue(curprog, 0)
                            ' Menu 0 picks the first enabled menu, 1 to 25, with a positive item
                            ' and returns its number; a second value of 0 clears that item. If
                            ' none qualifies, the range check below returns 0.
                            If idx = 0 Then
                                For k = 1 To 25
                                    If Module1.ZeusMenuFlags(k) = 1 And MenuItems(k) > 0 Then
                                        If nv = 0 Then MenuItems(k) = 0
                                        f = k
                                        GoTo ProcOp
                                    End If
                                Next
                            End If
                            If idx < 1 Or idx > 25 Then
                                f = 0
                            ElseIf Module1.ZeusMenuFlags(idx) = 0 Then
                                f = 0
                            Else
                                ' Returns the old item and stores the second value unless it is
                                ' -1.
                                f = MenuItems(idx)
                                If nv <> -1 Then MenuItems(idx) = nv
                            End If
                        Case 21
                            s = getstringvalue(curprog, 0)
                            ' Reuses the first slot whose ZeusImages entry is 0. When none is free
                            ' the image goes at index ZeusImageArray.Length. The slot number is
                            ' returned either way.
                            For k = 0 To ZWinForm.ZeusImageArray.Length - 1
                                If ZWinForm.ZeusImages(k) = 0 Then
                                    ZWinForm.ZeusAddBitmap(k, s)
                                    f = k
                                    GoTo ProcOp
                                End If
                            Next
                            k = ZWinForm.ZeusImageArray.Length
                            ZWinForm.ZeusAddBitmap(k, s)
                            f = k
                        Case 41
                            idx = getvalue(curprog, 0)
                            nv = getvalue(curprog, 0)
                            ' Same slot search as above.
                            For k = 0 To ZWinForm.ZeusImageArray.Length - 1
                                If ZWinForm.ZeusImages(k) = 0 Then
                                    ZWinForm.ZeusCreateBitMap(k, idx, nv)
                                    f = k
                                    GoTo ProcOp
                                End If
                            Next
                            k = ZWinForm.ZeusImageArray.Length
                            ZWinForm.ZeusCreateBitMap(k, idx, nv)
                            f = k
                        Case 47
                            ' Read and clear: a second read returns 0 until AllButtons is set
                            ' again.
                            f = AllButtons
                            AllButtons = 0
                        Case 51
                            idx = getvalue(curprog, 0)
                            f = Val(ZWinForm.ZeusTextBoxArray(idx).SelectedText)
                        Case 72
                            f = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
                        Case 71
                            f = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
                        Case Else
                            Continue Do
                    End Select
                Case 5
                    f = Val(curprog.readstringliteralvalue)
                Case 0
                    curprog.cmdstat = 0
                    Return r
                Case 11
                    ' The next code word is itself the value.
                    f = curprog.getcodeinc
                Case 18
                    f = curprog.readfloatliteralvalue
                Case 19
                    f = curprog.readfloatvarbvalue(0)
                Case 23
                    f = Val(curprog.readstringvarbvalue(0))
                Case 2
                    f = curprog.readintvarbvalue(0)
                Case 8
                    curprog.cmdstat = 8
                    Return r
                Case 28
                    curprog.cmdstat = 28
                    Return r


                ' Tokens 36 to 43 only pick how the next token 33 reads its operand. Continue Do
                ' skips ProcOp, so no operator token follows them.
                Case 36
                    m = 1
                    Continue Do
                Case 37
                    m = 0
                    Continue Do
                Case 38
                    m = 2
                    Continue Do
                Case 39
                    m = 3
                    Continue Do
                Case 40
                    m = 4
                    Continue Do
                Case 43
                    m = 5
                    Continue Do
                Case 22
                    f = curprog.readfloatvarbvalue(1)
                Case 21
                    f = curprog.readintvarbvalue(1)
                Case 42
                    f = Val(curprog.readstringvarbvalue(1))
                Case 45
                    f = curprog.readintmvarbvalue
                Case 46
                    f = curprog.readfloatmvarbvalue
                Case 47
                    f = Val(curprog.readstringmvarbvalue)
                Case 70
                    f = runcallintfunc(curprog)
                Case 71
                    f = runcallfloatfunc(curprog)
                Case 72
                    f = Val(runcallstringfunc(curprog))
                Case 9
                    curprog.cmdstat = 9
                    Return r
                Case 10
                    ' Token 10 ends the expression and is consumed when it is the first token of
                    ' this call or mode is 0. Otherwise codepos is stepped back so the caller
                    ' reads token 10 itself, and cmdstat stays 0.
                    If v = 1 Or mode = 0 Then

                        curprog.cmdstat = 10
                        Return r
                    Else
                        curprog.cmdstat = 0
                        curprog.codepos -= 1 'backup one
                        Return r
                    End If
                Case 35
                    ' Token 35 is consumed only when it is the first token; after an operand it is
                    ' always left for the caller.
                    If v = 1 Then curprog.cmdstat = 35 : Return r
                    curprog.cmdstat = 0 : curprog.codepos -= 1 'backup one
                    Return r

                Case 33
                    ' m is 0, a nested float expression, when no mode token came before.
                    Select Case m
                        Case 0
                            f = getfloatvalue(curprog)
                        Case 1
                            f = getvalue(curprog, 0)
                        Case 2
                            ' Keeps the low 8 bits, e.g. 300 gives 44.
                            f = getvalue(curprog, 0) And 255
                        Case 3
                            f = Val(getstringvalue(curprog, 0))
                        Case 4
                            psd = getstringvalue(curprog, 0)
                            If psd.Length > 0 Then
                                ' Character code of the first character, e.g. "ABC" gives 65; an
                                ' empty string gives 0.
                                f = CSng(Asc(Mid(psd, 1, 1)).ToString)
                            Else
                                f = 0
                            End If
                        Case 5
                            f = Val(getstringvalue(curprog, 0))
                    End Select
                    ' The mode applies to one token 33 only.
                    m = 0

                ' cmdstat is not set here, so it keeps whatever the calls made for this expression
                ' left in it, or 0.
                Case 34
                    Return r
                Case Else
                    ' Cancel returns 2 and sets StopEngine. This loop does not test the flag, so
                    ' it takes effect at the next entry to getfloatvalue, nested calls included.
                    ' The unknown token itself is skipped with no operator read.
                    x = MsgBox("Unhandled getfloatvalue token " & c.ToString & " (getvalue)", MsgBoxStyle.OKCancel)
                    If x = 2 Then
                        StopEngine = 1
                    End If
                    Continue Do

            End Select

' Every operand is followed by exactly one operator token. Operator 0 replaces r, so an expression
' normally begins with it. An unknown operator leaves r unchanged and discards f.
ProcOp:
            c = curprog.getcodeinc
            Select Case c
                Case 0
                    r = f
                Case 2
                    r -= f
                Case 1
                    r += f
                Case 3
                    r *= f
                Case 4
                    r /= f
                Case 5
                    ' And, Or, Xor and \ first round both sides to Long with banker's rounding, so
                    ' 2.5 And 3 gives 2 and 7 \ 2 gives 3. Single division by zero yields infinity
                    ' and Mod by zero yields NaN, both without an error.
                    r = CLng(r) And CLng(f)
                Case 6
                    r = CLng(r) Or CLng(f)
                Case 7
                    r = CLng(r) Xor CLng(f)
                Case 8
                    r = r Mod f
                Case 9
                    r = r * f
                Case 10
                    ' Integer division by zero raises and goes to ErrorDetected.
                    r = CLng(r) \ CLng(f)
            End Select
        Loop
' Reached only through an error, since the loop leaves by Return. When lasterrorproc is 3 the
' error is raised again to the caller. Otherwise Resume Next continues after the failing
' statement, so f keeps its earlier value.
ErrorDetected:
        procerror(curprog)
        If EngineObj.progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next

    End Function


End Module

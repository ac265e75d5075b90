' Evaluates a numeric expression stored as a token stream in a progdef and returns it as a Single.
' getfloatvalue reads one operand token through getcodeinc and turns it into a value: a literal, a
' variable, a socket, GPS or form query, a string result, or a math function. It then reads one
' operator code and folds that operand into a running result strictly left to right, with no
' precedence. Nested arguments are read by recursive calls to getfloatvalue, getvalue and
' getstringvalue on the same progdef, so all of them advance one shared code position. Terminator
' tokens end the loop and record in cmdstat which one was met.
Option Strict Off
Option Explicit On

Imports System.Net.Sockets

Partial Module Engine

    ''' <summary>
    ''' Returns the folded result when a terminator token is reached. mode matters only for ZSUB: a
    ''' nonzero mode lets a ZSUB that appears after other tokens be left unread for the caller.
    ''' </summary>
    Public Function getfloatvalue(curprog As EngineObj.progdef, Optional mode As Integer = 0) As Single
        ' While the engine is stopping, the function returns the default 0 without consuming any
        ' tokens, so nested calls unwind quickly.
        If StopEngine = 1 Then Exit Function
        ' Any runtime error jumps to the handler after the loop, which reports it and then resumes
        ' or re-raises.
        On Error GoTo ErrorDetected

        ' m holds the conversion mode chosen by the ZCASE tokens and used by the next ZLEFTSHIFT.
        ' It starts at 0, which means float. v counts operand tokens.
        Dim x, v, m, c, idx, nv, k As Integer
        Dim psd, s As String
        Dim f, r As Single

        ' r is the running result and f is the operand just read. Both start at zero, so an
        ' expression that ends immediately returns 0.
        r = 0
        ' cmdstat stays 0 unless a terminator token sets another code before returning.
        curprog.cmdstat = 0
        f = 0
        v = 0
        Do
            ' Each pass reads one operand or control token. Operator codes are read separately at
            ' ProcOp, and sub-codes are read inside the cases.
            c = curprog.getcodeinc
            ' v is raised only here, not for operator codes or sub-codes. v = 1 therefore means
            ' the current token is the first one this call has read, which ZSUB and ZENDSUB rely
            ' on.
            v += 1
            Select Case c

                Case EngineObj.TokenEnum.ZSTRING
                    s = ""
                Case EngineObj.TokenEnum.ZRUNTIMER
                    f = doruntimer(curprog)
                Case EngineObj.TokenEnum.ZREADBIT
                    f = runreadbit(curprog)

                Case EngineObj.TokenEnum.ZWRITEBIT
                    f = runwritebit(curprog)
                Case EngineObj.TokenEnum.ZCLIPGET
                    f = runclipget(curprog)
                Case EngineObj.TokenEnum.ZREGISTRYFUNC
                    ' A second code word picks the registry operation. The case values are
                    ' sub-codes, not token enums.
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
                        Case Else
                            ' Continue Do skips ProcOp, so an unknown sub-code adds nothing and no
                            ' operator code is read after it.
                            Continue Do
                    End Select
                Case EngineObj.TokenEnum.ZINCS
                    f = runincF(curprog)
                Case EngineObj.TokenEnum.ZDECS
                    f = rundecF(curprog)
                Case EngineObj.TokenEnum.ZTOFLOAT
                    f = runtofloat(curprog)
                Case EngineObj.TokenEnum.ZFROMFLOAT
                    f = runfromfloat(curprog)
                Case EngineObj.TokenEnum.ZBITGET
                    f = runbitget(curprog)
                Case EngineObj.TokenEnum.ZKEYSTATE
                    ' The key argument is read as an integer expression before the key query runs.
                    f = runkeystate(getvalue(curprog, 0))
                Case EngineObj.TokenEnum.ZKEYDOWN
                    f = runkeydown(getvalue(curprog, 0))
                Case EngineObj.TokenEnum.ZSOCK
                    ' The socket family reads its operation from the next code word. Codes 668 and
                    ' 671 are handled inline, and the other listed codes are passed on to the
                    ' helpers.
                    c = curprog.getcodeinc
                    Select Case c
                        Case 663
                            ' CSng raises an error on text that is not numeric, and that error
                            ' goes to the handler. The Val calls used elsewhere instead return 0
                            ' for such text.
                            f = CSng(procsockdata(curprog))
                        Case 666
                            ' The sub-code itself is passed, so one helper serves several socket
                            ' operations.
                            f = procsockdata2(curprog, 666)
                        Case 665
                            f = procsockdata2(curprog, 665)
                        Case 667
                            f = procsockdata2(curprog, 667)
                        Case 668
                            ' Negative indexes are clamped to slot 0. An index above SocketIndex,
                            ' or a slot whose SocketUsed entry is 0, yields 0 instead of touching
                            ' SocketsC.
                            idx = getvalue(curprog, 0)
                            If idx < 0 Then idx = 0
                            If idx > SocketIndex Then
                                f = 0
                            ElseIf SocketUsed(idx) = 0 Then
                                f = 0
                            Else
                                ' The pending input text is converted with CSng, so a non-numeric
                                ' reply raises an error and takes the error path.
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
                                ' Uses the same index guard as 668, but returns the value from
                                ' getbyte instead of parsing text.
                                f = SocketsC(idx).getbyte()
                            End If
                        Case Else
                            Continue Do
                    End Select
                Case EngineObj.TokenEnum.ZKRDB
                    ' Val parses only a leading number and uses '.' as the decimal point whatever
                    ' the culture: Val("12abc") gives 12, and Val("abc") gives 0.
                    f = Val(runKRDB(curprog))
                Case EngineObj.TokenEnum.ZFILE
                    f = Val(runfile(curprog))
                Case EngineObj.TokenEnum.ZFILE2
                    f = runfile2(curprog)
                Case EngineObj.TokenEnum.ZGPSFUNC
                    c = curprog.getcodeinc
                    Select Case c
                        Case 525
                            ' GPSstatus and the four fields from 539 to 542 are assigned directly.
                            ' The other GPS fields are text and are parsed with Val.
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
                Case EngineObj.TokenEnum.ZCOM

                    f = runcomS(curprog)

                Case EngineObj.TokenEnum.ZFUNCTION
                    c = curprog.getcodeinc
                    Select Case c
                        Case EngineObj.TokenEnum.ZSTRLOOKUP
                            f = CSng(runstrlookup(curprog))
                        Case EngineObj.TokenEnum.ZSTRLOOKDOWN
                            f = runstrlookdown(curprog)
                        Case EngineObj.TokenEnum.ZARGSPASSED
                            ' Total argument count is the sum of the three typed counts, for
                            ' example 2 strings + 1 int + 0 floats = 3.
                            f = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                        Case EngineObj.TokenEnum.ZARGSPASSEDINT
                            f = curprog.Passedints
                        Case EngineObj.TokenEnum.ZARGSPASSEDFLOAT
                            f = curprog.Passedfloats
                        Case EngineObj.TokenEnum.ZARGSPASSEDSTRING
                            f = curprog.Passedstrings
                        Case EngineObj.TokenEnum.ZFORMAT
                            ' VB evaluates arguments left to right, so the number is read from the
                            ' stream before the format string. The formatted text is then parsed
                            ' back with Val.
                            f = Val(Format(getfloatvalue(curprog), getstringvalue(curprog, 0)))
                        Case EngineObj.TokenEnum.ZABS
                            ' Each math function reads its operands through nested getfloatvalue
                            ' calls. The Double result is narrowed to Single implicitly, which
                            ' Option Strict Off permits.
                            f = Math.Abs(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZACOS
                            f = Math.Acos(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZASIN
                            f = Math.Asin(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZATAN
                            f = Math.Atan(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZATAN2
                            ' The first nested expression read is the y argument and the second is
                            ' x.
                            f = Math.Atan2(getfloatvalue(curprog), getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZCEILING
                            f = Math.Ceiling(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZCOS
                            f = Math.Cos(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZCOSH
                            f = Math.Cosh(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZEXP
                            f = Math.Exp(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZFLOOR
                            f = Math.Floor(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZLOG
                            f = Math.Log(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZLOG10
                            f = Math.Log10(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZMAX
                            f = Math.Max(getfloatvalue(curprog), getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZMIN
                            f = Math.Min(getfloatvalue(curprog), getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZPOW
                            ' The base is read from the stream first, then the exponent.
                            f = Math.Pow(getfloatvalue(curprog), getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZROUND
                            ' Math.Round uses round-half-to-even by default, so 2.5 gives 2 and
                            ' 3.5 gives 4.
                            f = Math.Round(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZSIN
                            f = Math.Sin(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZSINH
                            f = Math.Sinh(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZTAN
                            f = Math.Tan(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZTANH
                            f = Math.Tanh(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZSQRT
                            f = Math.Sqrt(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZPLATFORM
                            f = 3
                        Case EngineObj.TokenEnum.ZRANDOM
                            f = runrandom(curprog)
                        Case EngineObj.TokenEnum.ZLOOKUP
                            f = runlookup(curprog)
                        Case EngineObj.TokenEnum.ZLOOKDOWN
                            f = runlookdown(curprog)
                        Case EngineObj.TokenEnum.ZGETTICS
                            f = rungettics(curprog)
                        Case EngineObj.TokenEnum.ZPEEK
                            f = runpeek(curprog)
                        Case EngineObj.TokenEnum.ZGETLABEL
                            f = rungetlabel(curprog)
                        Case EngineObj.TokenEnum.ZMID
                            f = Val(runmid(curprog))
                        Case EngineObj.TokenEnum.ZLEFT
                            f = Val(runleft(curprog))
                        Case EngineObj.TokenEnum.ZRIGHT
                            f = Val(runright(curprog))
                        Case EngineObj.TokenEnum.ZLEN
                            f = runlen(curprog)
                        Case EngineObj.TokenEnum.ZREPLACE
                            f = Val(runreplace(curprog))
                        Case EngineObj.TokenEnum.ZINSTR
                            f = runinstr(curprog)
                        Case EngineObj.TokenEnum.ZGETWORD
                            f = CSng(rungetword(curprog))
                        Case EngineObj.TokenEnum.ZUCASE
                            f = CSng(getstringvalue(curprog, 0).ToUpper)
                        Case EngineObj.TokenEnum.ZLCASE
                            f = CSng(getstringvalue(curprog, 0).ToLower)
                        Case EngineObj.TokenEnum.ZPROPER
                            s = getstringvalue(curprog, 0)
                            If s.Length > 0 Then
                                ' The Mid statement overwrites the first character of s in place
                                ' and leaves the rest of the string unchanged.
                                Mid(s, 1, 1) = Mid(s, 1, 1).ToUpper
                            Else
                                s = ""
                            End If
                            f = CSng(s)
                        Case EngineObj.TokenEnum.ZSHUNT
                            ' Both string arguments are read from the stream left to right before
                            ' GetRPN runs.
                            f = CSng(Module1.GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0)))
                        Case EngineObj.TokenEnum.ZGETOWNER
                            f = CSng(Module1.getowner())
                        Case EngineObj.TokenEnum.ZTRIM
                            f = CSng(runtrim(curprog, 0))
                        Case EngineObj.TokenEnum.ZRTRIM
                            f = CSng(runtrim(curprog, 1))
                        Case EngineObj.TokenEnum.ZLTRIM
                            f = CSng(runtrim(curprog, 2))
                        Case EngineObj.TokenEnum.ZBEGINSWITH
                            f = runbeginswith(curprog)
                        Case EngineObj.TokenEnum.ZENCLOSEDIN
                            f = runendswith(curprog)
                        Case EngineObj.TokenEnum.ZPARSEVALUE
                            f = CSng(runparsevalue(curprog))
                        Case EngineObj.TokenEnum.ZINSERT
                            f = CSng(runinsert(curprog))
                        Case EngineObj.TokenEnum.ZOVERLAY
                            f = CSng(runoverlay(curprog))
                        Case EngineObj.TokenEnum.ZCOLORBOX
                            f = CSng(doruncolorbox(curprog))
                        Case EngineObj.TokenEnum.ZAPPINFO
                            f = CSng(dorunappinfo(curprog))
                        Case EngineObj.TokenEnum.ZINPUTBOX
                            f = Val(runinputbox(curprog))
                        Case EngineObj.TokenEnum.ZMSGBOX
                            f = runmsgbox(curprog)
                        Case EngineObj.TokenEnum.ZARGS
                            f = Val(runargs(curprog))
                        Case EngineObj.TokenEnum.ZGETTIME
                            f = CSng(rungettime(curprog))
                        Case EngineObj.TokenEnum.ZGETDATE
                            f = CSng(rungetdate(curprog))
                        Case EngineObj.TokenEnum.ZWILD
                            f = runwild(curprog)
                        Case EngineObj.TokenEnum.ZHEX
                            f = CSng(runhex(curprog))
                        Case EngineObj.TokenEnum.ZINT
                            ' Fix truncates toward zero: -2.7 gives -2, while Floor would give -3.
                            f = Fix(getfloatvalue(curprog))
                        Case EngineObj.TokenEnum.ZFUZZY
                            f = runfuzzy(curprog)
                        Case Else
                            Continue Do
                    End Select
                Case EngineObj.TokenEnum.ZFORMFUNC
                    c = curprog.getcodeinc
                    Select Case c
                        Case EngineObj.TokenEnum.ZFIELDSELECT
                            ' The current count is returned before the second argument is read. A
                            ' second argument of -1 leaves the count unchanged, so the call acts
                            ' as a read only.
                            idx = getvalue(curprog, 0)
                            f = ZWinForm.ZeusButtonArray(idx).counts
                            nv = getvalue(curprog, 0)
                            If nv <> -1 Then ZWinForm.ZeusButtonArray(idx).counts = nv
                        Case EngineObj.TokenEnum.ZTEXTGET
                            idx = getvalue(curprog, 0)
                            f = Val(ZWinForm.ZeusTextBoxArray(idx).Text)
                        Case EngineObj.TokenEnum.ZGETMOUSEDOWN
                            f = ZWinForm.MDownFlag
                        Case EngineObj.TokenEnum.ZGETMOUSEMOVE
                            f = ZWinForm.MMoveFlag
                        Case EngineObj.TokenEnum.ZMOUSEMOVEX
                            f = ZWinForm.tMMX
                        Case EngineObj.TokenEnum.ZMOUSEMOVEY
                            f = ZWinForm.tMMY
                        Case EngineObj.TokenEnum.ZMOUSEX
                            f = ZWinForm.MX
                        Case EngineObj.TokenEnum.ZMOUSEY
                            f = ZWinForm.MY
                        Case EngineObj.TokenEnum.ZGETMENU
                            ' Reads two integers. idx selects a menu slot, or 0 to scan the slots.
                            ' nv is the new value, with -1 meaning leave the value unchanged.
                            idx = getvalue(curprog, 0)
                            nv = getvalue(curprog, 0)
                            If idx = 0 Then
                                ' The scan returns the first slot from 1 to 25 whose flag is 1 and
                                ' whose item value is positive. Example: with only slot 3 flagged
                                ' and holding 5, and nv = 0, f becomes 3 and MenuItems(3) is
                                ' cleared to 0.
                                For k = 1 To 25
                                    If Module1.ZeusMenuFlags(k) = 1 And MenuItems(k) > 0 Then
                                        If nv = 0 Then MenuItems(k) = 0
                                        f = k
                                        ' Jumping to ProcOp leaves the For loop and skips the
                                        ' range checks below.
                                        GoTo ProcOp
                                    End If
                                Next
                            End If
                            ' When idx is 0 and the scan finds nothing, this range check yields 0.
                            If idx < 1 Or idx > 25 Then
                                f = 0
                            ElseIf Module1.ZeusMenuFlags(idx) = 0 Then
                                f = 0
                            Else
                                f = MenuItems(idx)
                                ' The old value is returned first, then replaced unless nv is -1.
                                If nv <> -1 Then MenuItems(idx) = nv
                            End If
                        Case EngineObj.TokenEnum.ZADDBITMAP
                            s = getstringvalue(curprog, 0)
                            ' Reuses the first image slot whose ZeusImages entry is 0, and returns
                            ' that slot index.
                            For k = 0 To ZWinForm.ZeusImageArray.Length - 1
                                If ZWinForm.ZeusImages(k) = 0 Then
                                    ZWinForm.ZeusAddBitmap(k, s)
                                    f = k
                                    GoTo ProcOp
                                End If
                            Next
                            ' When no slot is free, the bitmap is placed at index Length, one past
                            ' the current end, and that index is returned.
                            k = ZWinForm.ZeusImageArray.Length
                            ZWinForm.ZeusAddBitmap(k, s)
                            f = k
                        Case EngineObj.TokenEnum.ZCREATEBITMAP
                            ' Both integer arguments are read before the slot search starts. The
                            ' same free-slot-or-append rule as ZADDBITMAP then applies.
                            idx = getvalue(curprog, 0)
                            nv = getvalue(curprog, 0)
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
                        Case EngineObj.TokenEnum.ZGETALLBUTTONS
                            ' Read-and-clear: a second read returns 0 until AllButtons is set
                            ' again.
                            f = AllButtons
                            AllButtons = 0
                        Case EngineObj.TokenEnum.ZGETSELECTEDTEXT
                            idx = getvalue(curprog, 0)
                            f = Val(ZWinForm.ZeusTextBoxArray(idx).SelectedText)
                        Case EngineObj.TokenEnum.ZGETTEXTH
                            f = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
                        Case EngineObj.TokenEnum.ZGETTEXTW
                            f = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
                        Case Else
                            Continue Do
                    End Select
                Case EngineObj.TokenEnum.ZQUOTE
                    ' A string literal operand is converted with Val, so non-numeric text counts
                    ' as 0.
                    f = Val(curprog.readstringliteralvalue)
                Case EngineObj.TokenEnum.ZEOL
                    ' Each terminator returns r with its own cmdstat code: ZEOL 0, ZEOLCRLF 8, ZCR
                    ' 28 and ZEOLCRLF2 9. ZSUB gives 10 and ZENDSUB gives 35 when they end the
                    ' expression.
                    curprog.cmdstat = 0
                    Return r
                Case EngineObj.TokenEnum.ZINTLITERAL
                    ' An integer literal is stored as the next code word itself.
                    f = curprog.getcodeinc
                Case EngineObj.TokenEnum.ZFLOATLITERAL
                    f = curprog.readfloatliteralvalue
                Case EngineObj.TokenEnum.ZFLOATVARB
                    f = curprog.readfloatvarbvalue(0)
                Case EngineObj.TokenEnum.ZSTRINGVARB
                    f = Val(curprog.readstringvarbvalue(0))
                Case EngineObj.TokenEnum.ZINTVARB
                    f = curprog.readintvarbvalue(0)
                Case EngineObj.TokenEnum.ZEOLCRLF
                    curprog.cmdstat = 8
                    Return r
                Case EngineObj.TokenEnum.ZCR
                    curprog.cmdstat = 28
                    Return r


                Case EngineObj.TokenEnum.ZCASEINT
                    ' The cast tokens only set m and skip ProcOp. No operator follows them, and
                    ' the mode takes effect at the next ZLEFTSHIFT.
                    m = 1
                    Continue Do
                Case EngineObj.TokenEnum.ZCASEFLOAT
                    m = 0
                    Continue Do
                Case EngineObj.TokenEnum.ZCASECHR
                    m = 2
                    Continue Do
                Case EngineObj.TokenEnum.ZCASEVAL
                    m = 3
                    Continue Do
                Case EngineObj.TokenEnum.ZCASEASC
                    m = 4
                    Continue Do
                Case EngineObj.TokenEnum.ZCASESTRING
                    m = 5
                    Continue Do
                Case EngineObj.TokenEnum.ZFLOATVARBA
                    ' The array forms pass 1 to the same readers that the plain variable tokens
                    ' call with 0.
                    f = curprog.readfloatvarbvalue(1)
                Case EngineObj.TokenEnum.ZINTVARBA
                    f = curprog.readintvarbvalue(1)
                Case EngineObj.TokenEnum.ZSTRINGVARBA
                    f = Val(curprog.readstringvarbvalue(1))
                Case EngineObj.TokenEnum.ZMINTVARBA
                    f = curprog.readintmvarbvalue
                Case EngineObj.TokenEnum.ZMFLOATVARBA
                    f = curprog.readfloatmvarbvalue
                Case EngineObj.TokenEnum.ZMSTRINGVARBA
                    f = Val(curprog.readstringmvarbvalue)
                Case EngineObj.TokenEnum.ZINTFUNC
                    f = runcallintfunc(curprog)
                Case EngineObj.TokenEnum.ZFLOATFUNC
                    f = runcallfloatfunc(curprog)
                Case EngineObj.TokenEnum.ZSTRINGFUNC
                    f = Val(runcallstringfunc(curprog))
                Case EngineObj.TokenEnum.ZEOLCRLF2
                    curprog.cmdstat = 9
                    Return r
                Case EngineObj.TokenEnum.ZSUB
                    ' ZSUB ends the expression when it is the first token read or when mode is 0.
                    ' In that case the token is consumed and cmdstat is set to 10.
                    If v = 1 Or mode = 0 Then

                        curprog.cmdstat = 10
                        Return r
                    Else
                        curprog.cmdstat = 0
                        ' Otherwise codepos moves back so the caller reads ZSUB again, and this
                        ' call reports a plain end with cmdstat 0.
                        curprog.codepos -= 1 'backup one
                        Return r
                    End If
                Case EngineObj.TokenEnum.ZENDSUB
                    ' Only when ZENDSUB is the first token does this call consume it and report
                    ' 35. In every other case it is pushed back regardless of mode.
                    If v = 1 Then curprog.cmdstat = 35 : Return r
                    curprog.cmdstat = 0 : curprog.codepos -= 1 'backup one
                    Return r

                Case EngineObj.TokenEnum.ZLEFTSHIFT
                    ' ZLEFTSHIFT evaluates a nested expression converted by the current mode.
                    ' Example: after ZCASECHR, a nested value of 300 gives 300 And 255 = 44.
                    Select Case m
                        Case 0
                            f = getfloatvalue(curprog)
                        Case 1
                            f = getvalue(curprog, 0)
                        Case 2
                            f = getvalue(curprog, 0) And 255
                        Case 3
                            f = Val(getstringvalue(curprog, 0))
                        Case 4
                            ' Mode 4 yields the character code of the first character of the
                            ' string, or 0 for an empty string.
                            psd = getstringvalue(curprog, 0)
                            If psd.Length > 0 Then
                                f = Asc(Mid(psd, 1, 1))
                            Else
                                f = 0
                            End If
                        Case 5
                            f = Val(getstringvalue(curprog, 0))
                    End Select
                    ' Resetting m makes a cast apply to one nested expression only. The next
                    ' ZLEFTSHIFT defaults to float.
                    m = 0

                Case EngineObj.TokenEnum.ZRIGHTSHIFT
                    ' ZRIGHTSHIFT ends a nested expression. It does not set cmdstat, so cmdstat
                    ' keeps the 0 set on entry or the value left by the last nested call.
                    Return r
                Case Else
                    ' Cancel sets StopEngine. This loop does not test the flag, so
                    ' it takes effect at the next entry to getfloatvalue, nested calls included.
                    ' The unknown token itself is skipped with no operator read.
                    x = MsgBox("Unhandled getfloatvalue token " & c.ToString & " (getvalue)", MsgBoxStyle.OKCancel)
                    If x = MsgBoxResult.Cancel Then
                        StopEngine = 1
                    End If
                    Continue Do

            End Select

ProcOp:
            ' Every operand is followed by an operator code that says how to combine it with r.
            ' Codes outside 0 to 10 leave r unchanged.
            c = curprog.getcodeinc
            Select Case c
                Case 0
                    ' Folding is strictly left to right. For the stream 2, op0, 3, op1, 4, op3: r
                    ' becomes 2, then 5, then 20.
                    r = f
                Case 2
                    r -= f
                Case 1
                    r += f
                Case 3
                    r *= f
                Case 4
                    ' Single division by zero produces infinity or NaN rather than raising an
                    ' error.
                    r /= f
                Case 5
                    ' CLng rounds half to even before the bitwise step, so 2.5 becomes 2. The
                    ' integer result is then stored back into a Single.
                    r = CLng(r) And CLng(f)
                Case 6
                    r = CLng(r) Or CLng(f)
                Case 7
                    r = CLng(r) Xor CLng(f)
                Case 8
                    ' With f = 0, Single Mod gives NaN instead of raising an error.
                    r = r Mod f
                Case 9
                    r = r * f
                Case 10
                    ' Both sides are rounded first, so 7.5 \ 2 becomes 8 \ 2 = 4. A zero divisor
                    ' after rounding raises an error, which is sent to the handler.
                    r = CLng(r) \ CLng(f)
            End Select
        Loop
ErrorDetected:
        ' The loop exits only through Return or Exit Function, so this label is reached only
        ' through On Error.
        procerror(curprog)
        ' When lasterrorproc is 3, the error is raised again from inside the handler, so it passes
        ' to the caller.
        If EngineObj.progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        ' Otherwise execution continues at the statement after the one that failed. f may still
        ' hold the previous operand when ProcOp runs.
        Resume Next

    End Function


End Module

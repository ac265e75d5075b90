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
                Case EngineObj.TokenEnum.ZSTRING
                    tstring = ""
                    GoTo doneop
                Case EngineObj.TokenEnum.ZRUNTIMER
                    lastop = doruntimer(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZREADBIT
                    lastop = runreadbit(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZWRITEBIT
                    lastop = runwritebit(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZCLIPGET
                    lastop = runclipget(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZREGISTRYFUNC
                    GoTo doregistryfunc
                Case EngineObj.TokenEnum.ZINCS
                    lastop = runinc(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZDECS
                    lastop = rundec(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZTOFLOAT
                    lastop = runtofloat(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFROMFLOAT
                    lastop = runfromfloat(curprog)
                    GoTo doneop
                Case 123
                    lastop = runbitset(curprog, 1)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZBITGET
                    lastop = runbitget(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZKEYSTATE
                    lastop = runkeystate(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZKEYDOWN
                    lastop = runkeydown(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSOCK
                    GoTo dosockcmd
                Case EngineObj.TokenEnum.ZKRDB
                    lastop = Val(runKRDB(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFILE
                    lastop = Val(runfile(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFILE2
                    lastop = runfile2(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGPSFUNC
                    GoTo dogpscmd
                Case EngineObj.TokenEnum.ZCOM
                    lastop = runcomI(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFUNCTION
                    GoTo dofunction
                Case EngineObj.TokenEnum.ZFORMFUNC
                    GoTo doformfunc
                Case EngineObj.TokenEnum.ZQUOTE
                    ' String literals go through Val, so non-numeric text counts as 0.
                    lastop = Val(curprog.readstringliteralvalue)
                    GoTo doneop
                ' Token 0 ends the expression with the total built so far.
                Case EngineObj.TokenEnum.ZEOL
                    curprog.cmdstat = 0
                    getvalue = totint
                    Exit Function
                Case EngineObj.TokenEnum.ZINTLITERAL
                    lastop = curprog.getcodeinc
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFLOATLITERAL
                    lastop = curprog.readfloatliteralvalue
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFLOATVARB
                    lastop = curprog.readfloatvarbvalue(0)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSTRINGVARB
                    lastop = Val(curprog.readstringvarbvalue(0))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZINTVARB
                    lastop = curprog.readintvarbvalue(0)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZEOLCRLF
                    curprog.cmdstat = 8
                    getvalue = totint
                    Exit Function
                Case EngineObj.TokenEnum.ZCR
                    curprog.cmdstat = 28
                    getvalue = totint
                    Exit Function
                Case EngineObj.TokenEnum.ZCASEINT
                    valtype = 1
                Case EngineObj.TokenEnum.ZCASEFLOAT
                    valtype = 0
                Case EngineObj.TokenEnum.ZCASECHR
                    valtype = 2
                Case EngineObj.TokenEnum.ZCASEVAL
                    valtype = 3
                Case EngineObj.TokenEnum.ZCASEASC
                    valtype = 4
                Case EngineObj.TokenEnum.ZCASESTRING
                    valtype = 5
                Case EngineObj.TokenEnum.ZFLOATVARBA
                    lastop = curprog.readfloatvarbvalue(1)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZINTVARBA
                    lastop = curprog.readintvarbvalue(1)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSTRINGVARBA
                    lastop = Val(curprog.readstringvarbvalue(1))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMINTVARBA
                    lastop = curprog.readintmvarbvalue()
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMFLOATVARBA
                    lastop = curprog.readfloatmvarbvalue()
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMSTRINGVARBA
                    lastop = Val(curprog.readstringmvarbvalue)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZINTFUNC
                    lastop = runcallintfunc(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFLOATFUNC
                    lastop = runcallfloatfunc(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSTRINGFUNC
                    lastop = Val(runcallstringfunc(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZEOLCRLF2
                    curprog.cmdstat = 9
                    getvalue = totint
                    Exit Function
                Case EngineObj.TokenEnum.ZSUB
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
                Case EngineObj.TokenEnum.ZENDSUB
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
                Case EngineObj.TokenEnum.ZLEFTSHIFT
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
                                lastop = Asc(Mid(tstring, 1, 1))
                            Else
                                lastop = 0
                            End If
                        Case 5
                            lastop = Val(getstringvalue(curprog, 0))
                    End Select
                    valtype = 1
                    GoTo doneop
                Case EngineObj.TokenEnum.ZRIGHTSHIFT
                    Return totint
                ' Pressing Cancel sets StopEngine. Either way the unknown token is
                ' skipped and reading continues with the next token.
                Case Else
                    tint = MsgBox("Unhandled getvalue token " & cmd.ToString & " (getvalue)", MsgBoxStyle.OkCancel, Nothing)
                    If tint = MsgBoxResult.Cancel Then StopEngine = 1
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
dofunction:
            cmd = curprog.getcodeinc
            Select Case cmd
                Case EngineObj.TokenEnum.ZSTRLOOKUP
                    lastop = runstrlookup(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSTRLOOKDOWN
                    lastop = runstrlookdown(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZARGSPASSED
                    lastop = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
                    GoTo doneop
                Case EngineObj.TokenEnum.ZARGSPASSEDINT
                    lastop = curprog.Passedints
                    GoTo doneop
                Case EngineObj.TokenEnum.ZARGSPASSEDFLOAT
                    lastop = curprog.Passedfloats
                    GoTo doneop
                Case EngineObj.TokenEnum.ZARGSPASSEDSTRING
                    lastop = curprog.Passedstrings
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFORMAT
                    lastop = Val(Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0)))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZABS
                    lastop = Math.Abs(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZACOS
                    lastop = Math.Acos(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZASIN
                    lastop = Math.Asin(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZATAN
                    lastop = Math.Atan(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZATAN2
                    ' Arguments are read in order, so the first value read is y and the second is
                    ' x. Every Math result is converted back to Integer, so Sqrt of 10 gives 3.
                    lastop = Math.Atan2(getvalue(curprog), getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZCEILING
                    lastop = Math.Ceiling(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZCOS
                    lastop = Math.Cos(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZCOSH
                    lastop = Math.Cosh(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZEXP
                    lastop = Math.Exp(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFLOOR
                    lastop = Math.Floor(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZLOG
                    lastop = Math.Log(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZLOG10
                    lastop = Math.Log10(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMAX
                    lastop = Math.Max(getvalue(curprog), getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMIN
                    lastop = Math.Min(getvalue(curprog), getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZPOW
                    lastop = Math.Pow(getvalue(curprog), getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZROUND
                    lastop = Math.Round(CDec(getvalue(curprog)))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSIN
                    lastop = Math.Sin(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSINH
                    lastop = Math.Sinh(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZTAN
                    lastop = Math.Tan(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZTANH
                    lastop = Math.Tanh(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSQRT
                    lastop = Math.Sqrt(getvalue(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZPLATFORM
                    lastop = 3
                    GoTo doneop
                Case EngineObj.TokenEnum.ZRANDOM
                    lastop = runrandom(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZLOOKUP
                    lastop = runlookup(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZLOOKDOWN
                    lastop = runlookdown(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETTICS
                    lastop = rungettics(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZPEEK
                    lastop = runpeek(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETLABEL
                    lastop = rungetlabel(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMID
                    lastop = Val(runmid(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZLEFT
                    lastop = Val(runleft(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZRIGHT
                    lastop = Val(runright(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZLEN
                    lastop = runlen(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZREPLACE
                    lastop = Val(runreplace(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZINSTR
                    lastop = runinstr(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETWORD
                    lastop = rungetword(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZUCASE
                    ' Assigning a string to the Integer lastop needs a numeric string. Any other
                    ' text raises a conversion error and goes to ErrOut, unlike the Val calls
                    ' elsewhere, where "12ab" gives 12 and "ab" gives 0.
                    lastop = getstringvalue(curprog, 0).ToUpper
                    GoTo doneop
                Case EngineObj.TokenEnum.ZLCASE
                    lastop = getstringvalue(curprog, 0).ToLower
                    GoTo doneop
                Case EngineObj.TokenEnum.ZPROPER
                    tstring = getstringvalue(curprog, 0)
                    If tstring.Length > 0 Then
                        Mid(tstring, 1, 1) = Mid(tstring, 1, 1).ToUpper
                    Else
                        tstring = ""
                    End If
                    lastop = tstring
                    GoTo doneop
                Case EngineObj.TokenEnum.ZSHUNT
                    lastop = GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETOWNER
                    lastop = getowner()
                    GoTo doneop
                Case EngineObj.TokenEnum.ZTRIM
                    lastop = runtrim(curprog, 0)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZRTRIM
                    lastop = runtrim(curprog, 1)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZLTRIM
                    lastop = runtrim(curprog, 2)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZBEGINSWITH
                    lastop = runbeginswith(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZENCLOSEDIN
                    lastop = runendswith(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZPARSEVALUE
                    lastop = runparsevalue(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZINSERT
                    lastop = runinsert(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZOVERLAY
                    lastop = runoverlay(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZCOLORBOX
                    lastop = doruncolorbox(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZAPPINFO
                    lastop = dorunappinfo(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZINPUTBOX
                    lastop = Val(runinputbox(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMSGBOX
                    lastop = runmsgbox(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZARGS
                    lastop = Val(runargs(curprog))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETTIME
                    lastop = rungettime(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETDATE
                    lastop = rungetdate(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZWILD
                    lastop = runwild(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZHEX
                    lastop = runhex(curprog)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZINT
                    lastop = Fix(getfloatvalue(curprog, 0))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZFUZZY
                    lastop = runfuzzy(curprog)
                    GoTo doneop
                Case Else
                    'Error out or potential future modifications
            End Select
            GoTo CarryOn
doformfunc:
            pcmd = curprog.getcodeinc
            Select Case pcmd
                Case EngineObj.TokenEnum.ZFIELDSELECT
                    cmd = getvalue(curprog)
                    ' The old count is returned even when a new count is stored.
                    lastop = ZWinForm.ZeusButtonArray(cmd).counts
                    pcmd = getvalue(curprog)
                    If pcmd <> -1 Then ZWinForm.ZeusButtonArray(cmd).counts = pcmd
                    GoTo doneop
                Case EngineObj.TokenEnum.ZTEXTGET
                    cmd = getvalue(curprog)
                    lastop = Val(ZWinForm.ZeusTextBoxArray(cmd).Text)
                    GoTo doneop
                Case 45
                    lastop = ZWinForm.MUpFlag
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETMOUSEMOVE
                    lastop = ZWinForm.MMoveFlag
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETMOUSEDOWN
                    lastop = ZWinForm.MDownFlag
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMOUSEMOVEX
                    lastop = ZWinForm.tMMX
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMOUSEMOVEY
                    lastop = ZWinForm.tMMY
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMOUSEX
                    lastop = ZWinForm.MX
                    GoTo doneop
                Case EngineObj.TokenEnum.ZMOUSEY
                    lastop = ZWinForm.MY
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETMENU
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
                Case EngineObj.TokenEnum.ZADDBITMAP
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

                Case EngineObj.TokenEnum.ZCREATEBITMAP
                    Dim bmwidth, bmheight As Integer
                    bmwidth = getvalue(curprog)
                    bmheight = getvalue(curprog)
                    For pcmd = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(pcmd) = 0 Then
                            ZWinForm.ZeusCreateBitMap(pcmd, bmwidth, bmheight)
                            lastop = pcmd
                            GoTo doneop
                        End If
                    Next
                    pcmd = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusCreateBitMap(pcmd, bmwidth, bmheight)
                    lastop = pcmd
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETALLBUTTONS
                    ' Read and clear, so each collection of button presses is reported once.
                    lastop = AllButtons
                    AllButtons = 0
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETSELECTEDTEXT
                    cmd = getvalue(curprog)
                    lastop = Val(ZWinForm.ZeusTextBoxArray(cmd).SelectedText)
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETTEXTH
                    lastop = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
                    GoTo doneop
                Case EngineObj.TokenEnum.ZGETTEXTW
                    lastop = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
                    GoTo doneop

            End Select
            GoTo CarryOn
dosockcmd:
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
doregistryfunc:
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

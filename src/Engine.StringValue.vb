' Evaluates one string expression from an interpreted program's token stream and returns its text.
' It reads operand tokens one at a time from curprog. After most operands it reads an operator
' code that assigns, appends or removes the operand's text in a running result. End-of-statement
' tokens stop the loop and record in curprog.cmdstat how the statement ended, so the caller can
' tell. Family tokens (functions, form, socket, GPS, registry) jump to labelled sub-dispatchers
' that read a second code. Arguments come from the same stream through nested getvalue,
' getfloatvalue and getstringvalue calls, so each argument is read in the order the code evaluates
' it.
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Runtime.CompilerServices
Partial Module Engine

    ''' <summary>
    ''' Loops over tokens until a terminator returns the accumulated TokenString. mode 0, the
    ''' default, makes a ZSUB anywhere end the statement with cmdstat 10. Any other mode hands a
    ''' later ZSUB back to the caller. Numeric results are turned into text with ToString before
    ''' they join the result.
    ''' </summary>
    Public Function getstringvalue(ByVal curprog As EngineObj.progdef, Optional ByVal mode As Integer = 0) As String
        ' Text of the most recent operand, waiting to be combined by the operator code that
        ' follows it.
        Dim ReturnString As String
        ' Accumulated expression result; every return path hands back this value.
        Dim TokenString As String
        ' Holds the operator code at fgetoperator, or the sub-token inside a family dispatcher.
        Dim LastToken As Integer
        Dim Token As Integer
        ' Counts tokens read by this call, type-case tokens included, so ii = 1 means the current
        ' token opened the expression.
        Dim ii As Integer
        ' Conversion applied to the next ZLEFTSHIFT group: 0 float, 1 int, 2 character from code,
        ' 3 Val, 4 character code, 5 plain string.
        Dim GetMode As Integer

        GetMode = 5 'Default to return String

        ' Returns before any token is read, so the code position is left untouched once the engine
        ' is stopping.
        If StopEngine = 1 Then Return ""

        'New function get string value (of a function)
        On Error GoTo SErrorTrap1
        ii = 0
        ' Cleared here so a terminator that sets no status, such as ZRIGHTSHIFT, still reports a
        ' known value unless a nested call changed it.
        curprog.cmdstat = 0

        ReturnString = ""
        TokenString = ""
        Do
            ' Reads the next code word. The ZSUB branch steps codepos back by one to re-read a
            ' token, which shows each read advances by one word.
            Token = curprog.getcodeinc

            ii += 1
            Select Case Token
                Case EngineObj.TokenEnum.ZSTRING
                    ' An empty-string operand; its operator code is still read, so for example it
                    ' can clear the result with operator 0.
                    ReturnString = ""
                Case EngineObj.TokenEnum.ZRUNTIMER
                    ' This and the other numeric helpers return numbers, converted to text so they
                    ' can join the string result.
                    ReturnString = doruntimer(curprog).ToString
                Case EngineObj.TokenEnum.ZREADBIT
                    ReturnString = runreadbit(curprog).ToString
                Case EngineObj.TokenEnum.ZWRITEBIT
                    ReturnString = runwritebit(curprog).ToString
                Case EngineObj.TokenEnum.ZCLIPGET
                    ReturnString = runclipget(curprog)
                Case EngineObj.TokenEnum.ZREGISTRYFUNC
                    ' Registry functions use a second code read at fgoregget. The GPS, socket,
                    ' function and form families below work the same way.
                    GoTo fgoregget
                Case EngineObj.TokenEnum.ZINCS
                    ReturnString = runincS(curprog)
                Case EngineObj.TokenEnum.ZDECS
                    ReturnString = rundecS(curprog)
                Case EngineObj.TokenEnum.ZTOFLOAT
                    ReturnString = runtofloat(curprog).ToString
                Case EngineObj.TokenEnum.ZFROMFLOAT
                    ReturnString = runfromfloat(curprog).ToString
                Case EngineObj.TokenEnum.ZBITGET 'Bitget...
                    ReturnString = runbitget(curprog).ToString
                Case EngineObj.TokenEnum.ZKEYSTATE 'Keystate...
                    ' The key argument is read as an integer expression from the stream before
                    ' runkeystate is called.
                    ReturnString = runkeystate(getvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZKEYDOWN 'Keydown...
                    ReturnString = runkeydown(getvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZSOCK 'Socket...
                    GoTo fgotosock
                Case EngineObj.TokenEnum.ZKRDB
                    ReturnString = runKRDB(curprog)
                Case EngineObj.TokenEnum.ZFILE
                    ReturnString = runfile(curprog)
                Case EngineObj.TokenEnum.ZFILE2
                    ReturnString = runfile2(curprog).ToString
                Case EngineObj.TokenEnum.ZGPSFUNC 'GPS...
                    GoTo fgotogps
                Case EngineObj.TokenEnum.ZCOM
                    ReturnString = runcomS(curprog)
                Case EngineObj.TokenEnum.ZFUNCTION
                    GoTo fgotofunc
                Case EngineObj.TokenEnum.ZFORMFUNC
                    GoTo fgotoform
                Case EngineObj.TokenEnum.ZQUOTE
                    ' The literal text is stored inline in the code stream and read from there.
                    ReturnString = curprog.readstringliteralvalue
                Case EngineObj.TokenEnum.ZEOL
                    curprog.cmdstat = 0
                    ' Plain end of statement: cmdstat stays 0 and the operand read so far is
                    ' already folded into TokenString.
                    Return TokenString
                Case EngineObj.TokenEnum.ZINTLITERAL
                    ' The integer literal is the next code word itself, so the pair ZINTLITERAL,
                    ' 42 gives "42".
                    ReturnString = curprog.getcodeinc.ToString
                Case EngineObj.TokenEnum.ZFLOATLITERAL
                    ReturnString = curprog.readfloatliteralvalue.ToString
                Case EngineObj.TokenEnum.ZFLOATVARB
                    ' The A-suffixed variable tokens further down pass 1 instead of 0 to the same
                    ' readers.
                    ReturnString = curprog.readfloatvarbvalue(0).ToString
                Case EngineObj.TokenEnum.ZSTRINGVARB
                    ReturnString = curprog.readstringvarbvalue(0)
                Case EngineObj.TokenEnum.ZINTVARB
                    ReturnString = curprog.readintvarbvalue(0).ToString
                Case EngineObj.TokenEnum.ZEOLCRLF
                    ' Each end-of-line variant returns with its own cmdstat code (8 here, 28 for
                    ' ZCR, 9 for ZEOLCRLF2) so the caller can tell which token ended the
                    ' statement.
                    curprog.cmdstat = 8
                    Return TokenString
                Case EngineObj.TokenEnum.ZCR
                    curprog.cmdstat = 28
                    Return TokenString
                Case EngineObj.TokenEnum.ZCASEINT
                    ' Type-case tokens only set GetMode and skip the operator read. The mode stays
                    ' set until a ZLEFTSHIFT group uses it and resets it.
                    GetMode = 1
                    GoTo repeat
                Case EngineObj.TokenEnum.ZCASEFLOAT
                    GetMode = 0
                    GoTo repeat
                Case EngineObj.TokenEnum.ZCASECHR
                    GetMode = 2
                    GoTo repeat
                Case EngineObj.TokenEnum.ZCASEVAL
                    GetMode = 3
                    GoTo repeat
                Case EngineObj.TokenEnum.ZCASEASC
                    GetMode = 4
                    GoTo repeat
                Case EngineObj.TokenEnum.ZCASESTRING 'no typedef defaults back to mode 5
                    GetMode = 5
                    GoTo repeat
                Case EngineObj.TokenEnum.ZFLOATVARBA
                    ReturnString = curprog.readfloatvarbvalue(1).ToString
                Case EngineObj.TokenEnum.ZINTVARBA
                    ReturnString = curprog.readintvarbvalue(1).ToString
                Case EngineObj.TokenEnum.ZSTRINGVARBA
                    ReturnString = curprog.readstringvarbvalue(1)
                Case EngineObj.TokenEnum.ZMINTVARBA
                    ReturnString = curprog.readintmvarbvalue.ToString
                Case EngineObj.TokenEnum.ZMFLOATVARBA
                    ReturnString = curprog.readfloatmvarbvalue.ToString
                Case EngineObj.TokenEnum.ZMSTRINGVARBA
                    ReturnString = curprog.readstringmvarbvalue
                Case EngineObj.TokenEnum.ZINTFUNC
                    ReturnString = runcallintfunc(curprog).ToString()
                Case EngineObj.TokenEnum.ZFLOATFUNC
                    ReturnString = runcallfloatfunc(curprog).ToString()
                Case EngineObj.TokenEnum.ZSTRINGFUNC
                    ReturnString = runcallstringfunc(curprog)
                Case EngineObj.TokenEnum.ZEOLCRLF2
                    curprog.cmdstat = 9
                    Return TokenString
                Case EngineObj.TokenEnum.ZSUB
                    ' cmdstat 10 is set when ZSUB opens the expression (ii = 1) or the caller used
                    ' mode 0.
                    If ii = 1 Or mode = 0 Then
                        curprog.cmdstat = 10
                        Return TokenString
                    Else
                        curprog.cmdstat = 0
                        ' In any other mode, ZSUB found after the first token is pushed back so
                        ' the caller reads it again, and cmdstat stays 0.
                        curprog.codepos -= 1
                        Return TokenString
                    End If
                Case EngineObj.TokenEnum.ZENDSUB
                    ' Only an ZENDSUB that opens the expression reports cmdstat 35. A later one
                    ' returns with 0 and is consumed, not pushed back.
                    If ii = 1 Then
                        curprog.cmdstat = 35
                        Return TokenString
                    Else
                        curprog.cmdstat = 0
                        Return TokenString
                    End If
                Case EngineObj.TokenEnum.ZLEFTSHIFT
                    ' Evaluates a bracketed subexpression with the conversion chosen by the last
                    ' type-case token. The nested getstringvalue calls stop at ZRIGHTSHIFT or
                    ' another terminator.
                    Select Case GetMode
                        Case 0
                            ReturnString = getfloatvalue(curprog, 0).ToString
                        Case 1
                            ReturnString = getvalue(curprog, 0).ToString
                        Case 2
                            ' Only the low eight bits of the value are kept, so 321 And 255 = 65
                            ' gives "A".
                            ReturnString = Chr(getvalue(curprog, 0) And 255).ToString
                        Case 3
                            ' Val reads the leading number of the text, so "12abc" gives "12".
                            ReturnString = Val(getstringvalue(curprog, 0)).ToString
                        Case 4
                            'typdef 4 could result in problems so it has to be handled here 
                            ReturnString = getstringvalue(curprog, 0)
                            If ReturnString.Length > 0 Then
                                ' For example "Hi" gives "72", the code of "H". Empty text stays
                                ' empty.
                                ReturnString = Asc(Mid(ReturnString, 1, 1)).ToString()
                            End If
                            'Return the first letter of the result expressed in numbers
                        Case 5
                            'Default Return string
                            ReturnString = getstringvalue(curprog, 0)
                    End Select
                    ' Resets to plain string so the mode applies to one bracketed group only.
                    GetMode = 5
                Case EngineObj.TokenEnum.ZRIGHTSHIFT
                    ' Ends a nested call begun by ZLEFTSHIFT. The outer call then reads the
                    ' operator code that follows the bracketed group.
                    Return TokenString
                Case Else
                    Dim answer As Integer
                    answer = MsgBox("Unhandled getstringvalue token " + Token.ToString + " (getvalue)", MsgBoxStyle.OkCancel)
                    ' Cancel sets StopEngine, and later calls return "" at once. The unknown token
                    ' is skipped without an operator read.
                    If answer = MsgBoxResult.Cancel Then
                        StopEngine = 1
                    End If
                    GoTo repeat
            End Select

fgetoperator:
            ' The operator code follows every operand: 0 replaces the result, 1 appends to it, 2
            ' deletes the operand's text from it. Any other code leaves the result unchanged and
            ' discards the operand.
            LastToken = curprog.getcodeinc
            Select Case LastToken
                Case 0
                    ' Starting from "", operator 0 and operator 1 give the same result for the
                    ' first operand. Operator 0 later discards everything gathered so far.
                    TokenString = ReturnString
                Case 2
                    ' Removes every occurrence, so "banana" with "an" removed gives "ba".
                    TokenString = Replace(TokenString, ReturnString, "")
                Case 1
                    ' Operands "Hello" then " world", each followed by code 1, build "Hello
                    ' world".
                    TokenString = TokenString + ReturnString
            End Select

            ' Loops back for the next operand token.
            GoTo repeat

            '****************
fgotofunc:      'Handle Functions
            '****************
            LastToken = curprog.getcodeinc
            ' Function sub-tokens. Each case reads its own arguments from the stream, then control
            ' goes to fgetoperator.
            Select Case LastToken
                Case EngineObj.TokenEnum.ZSTRLOOKUP
                    ReturnString = runstrlookup(curprog)
                Case EngineObj.TokenEnum.ZSTRLOOKDOWN
                    ReturnString = runstrlookdown(curprog).ToString
                Case EngineObj.TokenEnum.ZARGSPASSED
                    ' Total of string, integer and float argument counts recorded on curprog.
                    ReturnString = (curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats).ToString
                Case EngineObj.TokenEnum.ZARGSPASSEDINT
                    ReturnString = curprog.Passedints.ToString
                Case EngineObj.TokenEnum.ZARGSPASSEDFLOAT
                    ReturnString = curprog.Passedfloats.ToString
                Case EngineObj.TokenEnum.ZARGSPASSEDSTRING
                    ReturnString = curprog.Passedstrings.ToString
                Case EngineObj.TokenEnum.ZFORMAT
                    ' The number is read first, then the format text, matching left-to-right
                    ' argument evaluation.
                    ReturnString = Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0))
                Case EngineObj.TokenEnum.ZABS
                    ReturnString = Math.Abs(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZACOS
                    ReturnString = Math.Acos(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZASIN
                    ReturnString = Math.Asin(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZATAN
                    ReturnString = Math.Atan(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZATAN2
                    ' Arguments are evaluated left to right, so the first expression in the stream
                    ' is y and the second is x. Pow, Max and Min read their operands in the same
                    ' order.
                    ReturnString = Math.Atan2(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZCEILING
                    ' CDbl picks the Double overload whatever type getfloatvalue returns. Floor
                    ' and Round do the same.
                    ReturnString = Math.Ceiling(CDbl(getfloatvalue(curprog, 0))).ToString
                Case EngineObj.TokenEnum.ZCOS
                    ReturnString = Math.Cos(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZCOSH
                    ReturnString = Math.Cosh(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZEXP
                    ReturnString = Math.Exp(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZFLOOR
                    ReturnString = Math.Floor(CDbl(getfloatvalue(curprog, 0))).ToString
                Case EngineObj.TokenEnum.ZLOG
                    ReturnString = Math.Log(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZLOG10
                    ReturnString = Math.Log10(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZMAX
                    ReturnString = Math.Max(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZMIN
                    ReturnString = Math.Min(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZPOW
                    ReturnString = Math.Pow(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZROUND
                    ' Math.Round with no mode rounds halves to even, so 2.5 gives "2" and 3.5
                    ' gives "4".
                    ReturnString = Math.Round(CDbl(getfloatvalue(curprog, 0))).ToString
                Case EngineObj.TokenEnum.ZSIN
                    ReturnString = Math.Sin(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZSINH
                    ReturnString = Math.Sinh(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZTAN
                    ReturnString = Math.Tan(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZTANH
                    ReturnString = Math.Tanh(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZPLATFORM
                    ' Returns a fixed value and reads no arguments.
                    ReturnString = "3"
                Case EngineObj.TokenEnum.ZSQRT
                    ReturnString = Math.Sqrt(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZRANDOM
                    ReturnString = runrandom(curprog).ToString
                Case EngineObj.TokenEnum.ZLOOKUP
                    ReturnString = runlookup(curprog).ToString
                Case EngineObj.TokenEnum.ZLOOKDOWN
                    ReturnString = runlookdown(curprog).ToString
                Case EngineObj.TokenEnum.ZGETTICS
                    ReturnString = rungettics(curprog).ToString
                Case EngineObj.TokenEnum.ZPEEK
                    ReturnString = runpeek(curprog).ToString
                Case EngineObj.TokenEnum.ZGETLABEL
                    ReturnString = rungetlabel(curprog).ToString
                Case EngineObj.TokenEnum.ZMID
                    ReturnString = runmid(curprog)
                Case EngineObj.TokenEnum.ZLEFT
                    ReturnString = runleft(curprog)
                Case EngineObj.TokenEnum.ZRIGHT
                    ReturnString = runright(curprog)
                Case EngineObj.TokenEnum.ZLEN
                    ReturnString = runlen(curprog).ToString
                Case EngineObj.TokenEnum.ZREPLACE
                    ReturnString = runreplace(curprog)
                Case EngineObj.TokenEnum.ZINSTR
                    ReturnString = runinstr(curprog).ToString
                Case EngineObj.TokenEnum.ZGETWORD
                    ReturnString = rungetword(curprog)
                Case EngineObj.TokenEnum.ZUCASE
                    ReturnString = getstringvalue(curprog, 0).ToUpper
                Case EngineObj.TokenEnum.ZLCASE
                    ReturnString = getstringvalue(curprog, 0).ToLower
                Case EngineObj.TokenEnum.ZPROPER
                    Dim MyString As String
                    MyString = getstringvalue(curprog, 0)
                    If MyString.Length > 0 Then
                        ' The Mid statement overwrites the first character in place, so "hello
                        ' world" becomes "Hello world". Only the first letter changes.
                        Mid(MyString, 1, 1) = Mid(MyString, 1, 1).ToUpper
                    Else
                        MyString = ""
                    End If
                    ReturnString = MyString
                Case EngineObj.TokenEnum.ZSHUNT
                    ' Reads two string arguments in order, passes them to Module1.GetRPN, and
                    ' converts the result with CStr.
                    ReturnString = CStr(Module1.GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0)))
                Case EngineObj.TokenEnum.ZGETOWNER
                    ReturnString = Module1.getowner()
                Case EngineObj.TokenEnum.ZTRIM
                    ' The three trim tokens share runtrim and differ only in the selector passed:
                    ' 0, 1 or 2.
                    ReturnString = runtrim(curprog, 0)
                Case EngineObj.TokenEnum.ZRTRIM
                    ReturnString = runtrim(curprog, 1)
                Case EngineObj.TokenEnum.ZLTRIM
                    ReturnString = runtrim(curprog, 2)
                Case EngineObj.TokenEnum.ZBEGINSWITH
                    ReturnString = runbeginswith(curprog).ToString
                Case EngineObj.TokenEnum.ZENCLOSEDIN
                    ReturnString = runendswith(curprog).ToString
                Case EngineObj.TokenEnum.ZPARSEVALUE
                    ReturnString = runparsevalue(curprog)
                Case EngineObj.TokenEnum.ZINSERT
                    ReturnString = runinsert(curprog)
                Case EngineObj.TokenEnum.ZOVERLAY
                    ReturnString = runoverlay(curprog)
                Case EngineObj.TokenEnum.ZINPUTBOX
                    ReturnString = runinputbox(curprog)
                Case EngineObj.TokenEnum.ZCOLORBOX
                    ReturnString = doruncolorbox(curprog)
                Case EngineObj.TokenEnum.ZAPPINFO
                    ReturnString = dorunappinfo(curprog)
                Case EngineObj.TokenEnum.ZMSGBOX
                    ReturnString = runmsgbox(curprog).ToString
                Case EngineObj.TokenEnum.ZARGS
                    ReturnString = runargs(curprog)
                Case EngineObj.TokenEnum.ZGETTIME
                    ReturnString = rungettime(curprog)
                Case EngineObj.TokenEnum.ZGETDATE
                    ReturnString = rungetdate(curprog)
                Case EngineObj.TokenEnum.ZWILD
                    ReturnString = runwild(curprog).ToString
                Case EngineObj.TokenEnum.ZHEX
                    ReturnString = runhex(curprog)
                Case EngineObj.TokenEnum.ZINT
                    ' Fix truncates toward zero, so -2.7 gives "-2", not "-3".
                    ReturnString = Fix(getfloatvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZFUZZY
                    ReturnString = runfuzzy(curprog).ToString
                Case Else
                    ' An unknown function sub-token is skipped without reading an operator code,
                    ' and its ReturnString is never combined.
                    GoTo repeat
            End Select
            GoTo fgetoperator

            '*****************
fgotoform:      'Handle Form Functions
            '*****************
            LastToken = curprog.getcodeinc
            ' Form sub-tokens read or change state on ZWinForm and the menu, image and button
            ' globals.
            Select Case LastToken
                Case EngineObj.TokenEnum.ZFIELDSELECT
                    Dim MyIndex As Integer
                    Dim NewValue As Integer
                    MyIndex = getvalue(curprog, 0)
                    ' Returns the current count before the second argument is read. That argument
                    ' then replaces the count, unless it is -1, which leaves the count unchanged.
                    ReturnString = Format(ZWinForm.ZeusButtonArray(MyIndex).counts, "")
                    NewValue = getvalue(curprog, 0)
                    If NewValue <> -1 Then
                        ZWinForm.ZeusButtonArray(MyIndex).counts = NewValue
                    End If
                Case EngineObj.TokenEnum.ZTEXTGET
                    Dim MyIndex As Integer
                    MyIndex = getvalue(curprog, 0)
                    ReturnString = ZWinForm.ZeusTextBoxArray(MyIndex).Text
                Case EngineObj.TokenEnum.ZGETMOUSEDOWN
                    ReturnString = ZWinForm.MDownFlag.ToString
                Case EngineObj.TokenEnum.ZGETMOUSEMOVE
                    ReturnString = ZWinForm.MMoveFlag.ToString
                Case EngineObj.TokenEnum.ZMOUSEMOVEX
                    ReturnString = ZWinForm.MMX.ToString
                Case EngineObj.TokenEnum.ZMOUSEMOVEY
                    ReturnString = ZWinForm.MMY.ToString
                Case EngineObj.TokenEnum.ZMOUSEX
                    ReturnString = ZWinForm.MX.ToString
                Case EngineObj.TokenEnum.ZMOUSEY
                    ReturnString = ZWinForm.MY.ToString
                Case EngineObj.TokenEnum.ZGETMENU
                    Dim MyIndex As Integer
                    Dim NewValue As Integer
                    Dim ItemIndex As Integer
                    ' Both arguments are read before any branch so the stream position is the same
                    ' on every path.
                    MyIndex = getvalue(curprog, 0)
                    NewValue = getvalue(curprog, 0)
                    If MyIndex = 0 Then
                        'Find next running menu
                        For ItemIndex = 1 To 25
                            If ZeusMenuFlags(ItemIndex) = 1 And MenuItems(ItemIndex) > 0 Then
                                If NewValue = 0 Then MenuItems(ItemIndex) = 0
                                ReturnString = ItemIndex
                                GoTo fgetoperator
                            End If
                        Next
                    End If
                    ' Reached when index 0 found nothing, or with an explicit index. Anything
                    ' outside 1..25, 0 included, gives "0".
                    If MyIndex < 1 Or MyIndex > 25 Then
                        ReturnString = 0
                        GoTo fgetoperator
                    End If
                    If ZeusMenuFlags(MyIndex) = 0 Then
                        ReturnString = 0
                        GoTo fgetoperator
                    End If
                    ' Returns the item's value, then stores NewValue in its place unless NewValue
                    ' is -1.
                    ReturnString = Format(MenuItems(MyIndex), "")
                    If NewValue <> -1 Then
                        MenuItems(MyIndex) = NewValue
                    End If
                Case EngineObj.TokenEnum.ZADDBITMAP
                    'LoadBitmap bitmap from file
                    Dim MyString As String
                    Dim RealRetVal As Integer
                    MyString = getstringvalue(curprog, 0)
                    ' Reuses the first slot whose ZeusImages entry is 0 and returns that slot's
                    ' number.
                    For RealRetVal = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(RealRetVal) = 0 Then
                            ZWinForm.ZeusAddBitmap(RealRetVal, MyString)
                            ReturnString = RealRetVal
                            GoTo fgetoperator
                        End If
                    Next
                    ' With no free slot, the bitmap goes to the index one past the last element of
                    ' ZeusImageArray, and that index is returned.
                    RealRetVal = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusAddBitmap(RealRetVal, MyString)
                    ReturnString = RealRetVal.ToString
                Case EngineObj.TokenEnum.ZCREATEBITMAP
                    Dim MyWidth As Integer
                    Dim MyHeight As Integer
                    Dim RealRetVal As Integer
                    MyWidth = getvalue(curprog, 0)
                    MyHeight = getvalue(curprog, 0)
                    ' Same slot search as ZADDBITMAP. Width and height are read from the stream
                    ' before the search.
                    For RealRetVal = 0 To ZWinForm.ZeusImageArray.Length - 1
                        If ZWinForm.ZeusImages(RealRetVal) = 0 Then
                            ZWinForm.ZeusCreateBitMap(RealRetVal, MyWidth, MyHeight)
                            ReturnString = RealRetVal
                            GoTo fgetoperator
                        End If
                    Next
                    RealRetVal = ZWinForm.ZeusImageArray.Length
                    ZWinForm.ZeusCreateBitMap(RealRetVal, MyWidth, MyHeight)
                    ReturnString = RealRetVal.ToString
                Case EngineObj.TokenEnum.ZGETALLBUTTONS
                    ' Read-and-clear: each read returns the stored button value and resets it, so
                    ' a second read returns 0 until it is set again.
                    ReturnString = AllButtons.ToString
                    AllButtons = 0
                Case EngineObj.TokenEnum.ZGETSELECTEDTEXT
                    Dim MyIndex As Integer
                    MyIndex = getvalue(curprog, 0)
                    ReturnString = ZWinForm.ZeusTextBoxArray(MyIndex).SelectedText
                Case EngineObj.TokenEnum.ZGETTEXTH
                    ' The measured text is read as a string expression first, and the resulting
                    ' number is returned as text.
                    ReturnString = ZWinForm.GetTextHeight(getstringvalue(curprog, 0)).ToString
                Case EngineObj.TokenEnum.ZGETTEXTW
                    ReturnString = ZWinForm.GetTextWidth(getstringvalue(curprog, 0)).ToString
                Case Else
                    GoTo repeat
            End Select
            GoTo fgetoperator

            '*****************
fgotosock:      'Handle Sockets
            '*****************
            LastToken = curprog.getcodeinc
            ' Socket sub-tokens are numeric codes. Most are passed straight to procsockdata2 with
            ' the code itself as the selector.
            Select Case LastToken
                Case 663
                    ReturnString = procsockdata(curprog)
                Case 666
                    ReturnString = procsockdata2(curprog, 666).ToString()
                Case 665
                    ReturnString = procsockdata2(curprog, 665).ToString()
                Case 667
                    ReturnString = procsockdata2(curprog, 667).ToString()
                Case 668
                    Dim MyIndex As Integer
                    MyIndex = getvalue(curprog, 0)
                    ' Negative indexes are clamped to 0, so -5 reads socket 0. Indexes above
                    ' SocketIndex, or unused slots, give "".
                    If MyIndex < 0 Then MyIndex = 0
                    If MyIndex > SocketIndex Then
                        ReturnString = ""
                        GoTo fgetoperator
                    End If
                    If SocketUsed(MyIndex) = 0 Then
                        ReturnString = ""
                        GoTo fgetoperator
                    End If

                    ' Returns the socket's input text for a valid, in-use index.
                    ReturnString = SocketsC(MyIndex).InputString
                Case 670
                    ReturnString = procsockdata2(curprog, 670).ToString()
                Case 671
                    Dim MyIndex As Integer
                    MyIndex = getvalue(curprog, 0)
                    ' Same index checks as the code above, but rejected indexes give "0" instead
                    ' of "".
                    If MyIndex < 0 Then MyIndex = 0
                    If MyIndex > SocketIndex Then
                        ReturnString = 0
                        GoTo fgetoperator
                    End If
                    If SocketUsed(MyIndex) = 0 Then
                        ReturnString = 0
                        GoTo fgetoperator
                    End If
                    ' Valid, in-use sockets return the byte from getbyte as text.
                    ReturnString = SocketsC(MyIndex).getbyte.ToString
                Case Else
                    GoTo repeat
            End Select
            GoTo fgetoperator

            '****************
fgotogps:     'Handle GPS
            '****************
            LastToken = curprog.getcodeinc
            ' GPS sub-tokens read no arguments; each returns a value held by GPSDecode as text.
            Select Case LastToken
                Case 525
                    ReturnString = GPSDecode.GPSstatus.ToString
                Case 527
                    ReturnString = GPSDecode.UTCTime
                Case 528
                    ReturnString = GPSDecode.UTCDate
                Case 529
                    ReturnString = GPSDecode.Latitude
                Case 530
                    ReturnString = GPSDecode.Longitude
                Case 532
                    ReturnString = GPSDecode.LatitudeHemisphere
                Case 531
                    ReturnString = GPSDecode.LongitudeHemisphere
                Case 533
                    ReturnString = GPSDecode.LocalTime
                Case 534
                    ReturnString = GPSDecode.LocalDate
                Case 535
                    ReturnString = GPSDecode.NumberOfSatellites
                Case 536
                    ReturnString = GPSDecode.Altitude
                Case 537
                    ReturnString = GPSDecode.CourseOverGround
                Case 538
                    ReturnString = GPSDecode.SpeedOverGround
                Case 539
                    ReturnString = GPSDecode.GPSunitlat.ToString
                Case 540
                    ReturnString = GPSDecode.GPSunitlong.ToString
                Case 541
                    ReturnString = GPSDecode.GPSlatitudedec.ToString
                Case 542
                    ReturnString = GPSDecode.GPSlongitudedec.ToString
                Case Else
                    GoTo repeat
            End Select
            GoTo fgetoperator

            '*****************
fgoregget:     'Handle Registry
            '*****************
            LastToken = curprog.getcodeinc
            ' Registry sub-tokens. Only the value lookup returns text directly; the rest return
            ' results converted with ToString.
            Select Case LastToken
                Case 680
                    ReturnString = runregcreate(curprog).ToString
                Case 681
                    ReturnString = runregdelete(curprog).ToString
                Case 683
                    ReturnString = runreggetvalue(curprog)
                Case 682
                    ReturnString = runregsetvalue(curprog).ToString
                Case 684
                    ReturnString = runregdeletevalue(curprog).ToString
                Case Else
                    GoTo repeat
            End Select
            GoTo fgetoperator

repeat:
        Loop

        Exit Function

SErrorTrap1:
        ' Any runtime error in this call arrives here after On Error. procerror runs first so the
        ' error is recorded against curprog.
        procerror(curprog)
        If EngineObj.progdata.lasterrorproc = 3 Then
            ' When lasterrorproc is 3 the error is raised again to this function's caller instead
            ' of being absorbed.
            Err.Raise(Err.Number)
        End If
        ' Otherwise execution resumes at the statement after the one that failed and evaluation
        ' continues in the loop.
        Resume Next
    End Function


End Module

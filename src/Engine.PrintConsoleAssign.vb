' Runs the interpreter's print and assignment statements and drives the console text box.
' `runprint` reads tokens from `curprog` one at a time. Each value token becomes the text
' `Tempstring`, and a merge code read right after it folds that text into `Consoledat`. Line-end
' tokens write `Consoledat` to the console, and `ZRIGHTSHIFT` returns it as a string instead.
' `ConsoleWrite` and `SetConsole` share the `Output` box, `ConsoleFlag`/`FormFlag` and the layout
' of `ZWinForm`. The assignment routines read a slot number from the stream, add any array offset
' and store the next evaluated expression; `runfunc` grows the variable stores first when a larger
' slot count is requested.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.String
Imports Microsoft.WindowsCE.Forms
Imports System.Net.Sockets

Partial Module Engine

	''' <summary>
	''' Each pass reads one token. Value tokens set `Tempstring` and fall through to `AddToString`,
	''' which consumes one more code word. Control tokens (cast modes, `ZSUB`/`ZENDSUB`,
	''' `ZCR`/`ZCRLF`, unknown tokens) loop again without reading a merge code. The `ZEOL` variants
	''' leave through `Exit Function`, so the caller gets `Nothing`; only `ZRIGHTSHIFT` returns the
	''' built text.
	''' </summary>
	Function runprint(ByVal curprog As EngineObj.progdef) As String
		Dim i As Integer
		Dim t As Integer
		Dim Consoledat As String
		Dim Tempstring As String
		Dim ecnt As Integer
		' 5 means plain string; a cast token changes how only the next `ZLEFTSHIFT` operand is
		' formatted, after which the mode returns to 5.
		Dim castmode As Integer = 5
		' Any runtime error jumps to `errorhandler`, which reports it and normally resumes at the
		' statement after the failing one.
		On Error GoTo errorhandler
		ecnt = 0
		curprog.cmdstat = 0
		Tempstring = ""
		Consoledat = ""
		Do While True
			' Checked before every token, so a Cancel on the unhandled-token box below, or any
			' other setter of `StopEngine`, ends the statement with an empty result.
			If StopEngine = 1 Then
				Return ""
			End If
			t = curprog.getcodeinc()
			ecnt = ecnt + 1
			Select Case t
				' An empty operand; merged with code 0 it clears `Consoledat`.
				Case EngineObj.TokenEnum.ZSTRING
					Tempstring = ""
				Case EngineObj.TokenEnum.ZRUNTIMER
					Tempstring = doruntimer(curprog).ToString
				Case EngineObj.TokenEnum.ZREADBIT
					i = runreadbit(curprog)
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZWRITEBIT
					i = runwritebit(curprog)
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZCLIPGET
					Tempstring = runclipget(curprog)
				Case EngineObj.TokenEnum.ZREGISTRYFUNC
					' Registry, socket, GPS, function and form tokens jump to secondary
					' dispatchers, which read a second token to pick the operation.
					GoTo DoRegistryFunc
				Case EngineObj.TokenEnum.ZINCS
					Tempstring = runincS(curprog)
				Case EngineObj.TokenEnum.ZDECS
					Tempstring = rundecS(curprog)
				Case EngineObj.TokenEnum.ZTOFLOAT
					Dim F As Single
					F = runtofloat(curprog)
					Tempstring = F.ToString
				Case EngineObj.TokenEnum.ZFROMFLOAT
					Dim F As Single
					F = runfromfloat(curprog)
					Tempstring = F.ToString
				Case EngineObj.TokenEnum.ZBITGET
					i = runbitget(curprog)
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZKEYSTATE
					' The key argument is evaluated from the stream before the key state is
					' queried.
					i = runkeystate(getvalue(curprog, 0))
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZKEYDOWN
					i = runkeydown(getvalue(curprog, 0))
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZSOCK
					GoTo DoSock
				Case EngineObj.TokenEnum.ZKRDB
					Tempstring = runKRDB(curprog)
				Case EngineObj.TokenEnum.ZFILE
					Tempstring = runfile(curprog)
				Case EngineObj.TokenEnum.ZFILE2
					i = runfile2(curprog)
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZGPSFUNC
					GoTo DoGPSFunc
				Case EngineObj.TokenEnum.ZCOM
					Tempstring = runcomS(curprog)
				Case EngineObj.TokenEnum.ZFUNCTION
					GoTo DoFunction
				Case EngineObj.TokenEnum.ZFORMFUNC
					GoTo DoFormFunc
				Case EngineObj.TokenEnum.ZQUOTE
					Tempstring = curprog.readstringliteralvalue()
				Case EngineObj.TokenEnum.ZCR
					' `Consoledat` is not cleared here, so a later write outputs the same text
					' again unless a code-0 merge replaces it first.
					ConsoleWrite(curprog, Consoledat & vbTab)
					Continue Do
				Case EngineObj.TokenEnum.ZCRLF
					' Writes `Consoledat` with no line break added; only `ZEOLCRLF2` appends
					' `vbCrLf`.
					ConsoleWrite(curprog, Consoledat)
					Continue Do
				Case EngineObj.TokenEnum.ZINTLITERAL
					' The next code word is the literal value itself, so `t` is reused to hold it.
					t = curprog.getcodeinc()
					Tempstring = t.ToString
				Case EngineObj.TokenEnum.ZFLOATLITERAL
					Dim F As Single
					F = curprog.readfloatliteralvalue
					Tempstring = F.ToString
				Case EngineObj.TokenEnum.ZFLOATVARB
					Dim F As Single
					F = curprog.readfloatvarbvalue(0)
					Tempstring = F.ToString
				Case EngineObj.TokenEnum.ZSTRINGVARB
					Tempstring = curprog.readstringvarbvalue(0)
				Case EngineObj.TokenEnum.ZINTVARB
					i = curprog.readintvarbvalue(0)
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZSUB
					Continue Do
				Case EngineObj.TokenEnum.ZENDSUB
					Continue Do
				Case EngineObj.TokenEnum.ZCASEINT
					castmode = 1
					Continue Do
				Case EngineObj.TokenEnum.ZCASEFLOAT
					castmode = 0
					Continue Do
				Case EngineObj.TokenEnum.ZCASECHR
					castmode = 2
					Continue Do
				Case EngineObj.TokenEnum.ZCASEVAL
					castmode = 3
					Continue Do
				Case EngineObj.TokenEnum.ZCASEASC
					castmode = 4
					Continue Do
				Case EngineObj.TokenEnum.ZCASESTRING
					castmode = 5
					Continue Do
				Case EngineObj.TokenEnum.ZSTRINGVARBA
					Tempstring = curprog.readstringvarbvalue(1)
				Case EngineObj.TokenEnum.ZFLOATVARBA
					Dim F As Single
					F = curprog.readfloatvarbvalue(1)
					Tempstring = F.ToString
				Case EngineObj.TokenEnum.ZINTVARBA
					i = curprog.readintvarbvalue(1)
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZMSTRINGVARBA
					Tempstring = curprog.readstringmvarbvalue
				Case EngineObj.TokenEnum.ZMFLOATVARBA
					Dim F As Single
					F = curprog.readfloatmvarbvalue
					Tempstring = F.ToString

				Case EngineObj.TokenEnum.ZMINTVARBA
					i = curprog.readintmvarbvalue
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZINTFUNC
					i = runcallintfunc(curprog)
					Tempstring = i.ToString
				Case EngineObj.TokenEnum.ZFLOATFUNC
					Dim F As Single
					F = runcallfloatfunc(curprog)
					Tempstring = F.ToString
				Case EngineObj.TokenEnum.ZSTRINGFUNC
					Tempstring = runcallstringfunc(curprog)
				Case EngineObj.TokenEnum.ZEOL
					' Ends the statement without writing anything.
					Exit Function
				Case EngineObj.TokenEnum.ZEOLCRLF
					ConsoleWrite(curprog, Consoledat)
					Exit Function
				Case EngineObj.TokenEnum.ZEOLCRLF2
					ConsoleWrite(curprog, Consoledat & vbCrLf)
					Exit Function
				Case EngineObj.TokenEnum.ZLEFTSHIFT
					' Reads the operand as the cast mode requires. For example, with mode 2, a
					' value of 321 gives 321 And 255 = 65, which is "A". With mode 3, the string
					' "12abc" gives `Val` = 12. With mode 4, "Hi" gives "72"; an empty string
					' stays empty.
					Select Case castmode
						Case 0
							Dim F As Single
							F = getfloatvalue(curprog, 0)
							Tempstring = F.ToString
						Case 1
							i = getvalue(curprog, 0)
							Tempstring = i.ToString
						Case 2
							Tempstring = Chr(getvalue(curprog, 0) And 255).ToString
						Case 3
							Dim F As Double
							F = Val(getstringvalue(curprog, 0))
							Tempstring = F.ToString
						Case 4

							Tempstring = (getstringvalue(curprog, 0))
							If Tempstring.Length > 0 Then
								i = Asc(Mid(Tempstring, 1, 1))
								Tempstring = i.ToString
							End If
						Case 5
							Tempstring = getstringvalue(curprog, 0)
					End Select
					' Resets after every operand, so one cast token never affects later operands.
					castmode = 5
					GoTo AddToString
				Case EngineObj.TokenEnum.ZRIGHTSHIFT
					Return Consoledat
				Case Else
					' OK skips just this token word and carries on; Cancel sets `StopEngine`, so
					' the loop exits at the next check.
					i = MsgBox("Unhandled print token " & t.ToString & " (getvalue)", MsgBoxStyle.OkCancel, Nothing)
					If i = MsgBoxResult.Cancel Then
						StopEngine = 1
					End If
					Continue Do
			End Select
			GoTo AddToString
' The merge code is 0 to replace `Consoledat`, 1 to append, and 2 to delete every occurrence of
' `Tempstring`. For example, "a-b-c" with code 2 and "-" gives "abc". Any other code leaves
' `Consoledat` unchanged.
AddToString:
			t = curprog.getcodeinc()
			Select Case t
				Case 0
					Consoledat = Tempstring
				Case 2
					Consoledat = Microsoft.VisualBasic.Strings.Replace(Consoledat, Tempstring, "")
				Case 1
					Consoledat = Consoledat & Tempstring

				Case Else
			End Select
			Continue Do
' Each recognised function ends with `GoTo AddToString`; a token matched by no case falls through
' to `Continue Do` without consuming a merge code.
DoFunction:
			t = curprog.getcodeinc()
			Select Case t
				Case EngineObj.TokenEnum.ZSTRLOOKUP
					Tempstring = runstrlookup(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZSTRLOOKDOWN
					i = runstrlookdown(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZARGSPASSED
					' The total is the sum of the three per-type counts of passed arguments.
					i = curprog.Passedstrings + curprog.Passedints + curprog.Passedfloats
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZARGSPASSEDINT
					Tempstring = curprog.Passedints.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZARGSPASSEDFLOAT
					Tempstring = curprog.Passedfloats.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZARGSPASSEDSTRING
					Tempstring = curprog.Passedstrings.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZFORMAT
					' Qualified: the file imports System.String, whose Format would take the number as the format.
					Tempstring = Strings.Format(getfloatvalue(curprog, 0), getstringvalue(curprog, 0))
					GoTo AddToString
				Case EngineObj.TokenEnum.ZABS
					Dim F As Single
					F = Math.Abs(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZACOS
					' These return `Double`; an input outside -1..1 gives `NaN`, which prints as
					' "NaN".
					Dim F As Double
					F = Math.Acos(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZASIN
					Dim F As Double
					F = Math.Asin(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZATAN
					Dim F As Double
					F = Math.Atan(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZATAN2
					Dim F As Double
					' Arguments are evaluated left to right, so the first expression in the stream
					' is y and the second is x; `Pow`, `Max` and `Min` below read their operands
					' in the same order.
					F = Math.Atan2(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZCEILING
					Dim F As Double
					F = Math.Ceiling(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZCOS
					Dim F As Double
					F = Math.Cos(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZCOSH
					Dim F As Double
					F = Math.Cosh(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZEXP
					Dim F As Double
					F = Math.Exp(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZFLOOR
					Dim F As Double
					F = Math.Floor(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZLOG
					Dim F As Double
					' `Math.Log` of 0 gives negative infinity, and of a negative value gives
					' `NaN`.
					F = Math.Log(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZLOG10
					Dim F As Double
					F = Math.Log10(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZMAX
					Dim F As Single
					F = Math.Max(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZMIN
					Dim F As Single
					F = Math.Min(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZPOW
					Dim F As Double
					F = Math.Pow(getfloatvalue(curprog, 0), getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZROUND
					Dim F As Double
					' `Math.Round` with no mode rounds halves to even: 2.5 gives 2 and 3.5 gives
					' 4.
					F = Math.Round(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZSIN
					Dim F As Double
					F = Math.Sin(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZSINH
					Dim F As Double
					F = Math.Sinh(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZTAN
					Dim F As Double
					F = Math.Tan(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZTANH
					Dim F As Double
					F = Math.Tanh(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZSQRT
					Dim F As Double
					F = Math.Sqrt(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZPLATFORM
					' Always yields the fixed text "3".
					Tempstring = "3"
					GoTo AddToString
				Case EngineObj.TokenEnum.ZRANDOM
					i = runrandom(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZLOOKUP
					i = runlookup(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZLOOKDOWN
					i = runlookdown(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETTICS
					i = rungettics(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZPEEK
					i = runpeek(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETLABEL
					i = rungetlabel(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZMID
					Tempstring = runmid(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZLEFT
					Tempstring = runleft(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZRIGHT
					Tempstring = runright(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZLEN
					i = runlen(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZREPLACE
					Tempstring = runreplace(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZINSTR
					i = runinstr(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETWORD
					Tempstring = rungetword(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZUCASE
					Tempstring = getstringvalue(curprog, 0).ToUpper
					GoTo AddToString
				Case EngineObj.TokenEnum.ZLCASE
					Tempstring = getstringvalue(curprog, 0).ToLower
					GoTo AddToString
				Case EngineObj.TokenEnum.ZPROPER
					Dim propstring As String
					propstring = getstringvalue(curprog, 0)
					If propstring.Length > 0 Then
						' Only the first character is uppercased; "hello world" becomes "Hello
						' world".
						Mid(propstring, 1, 1) = Mid(propstring, 1, 1).ToUpper
					Else
						propstring = ""
					End If
					Tempstring = propstring
					GoTo AddToString
				Case EngineObj.TokenEnum.ZSHUNT
					' Both strings are read from the stream in order and passed as the first and
					' second arguments of `GetRPN`.
					Tempstring = GetRPN(getstringvalue(curprog, 0), getstringvalue(curprog, 0))
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETOWNER
					Tempstring = getowner()
					GoTo AddToString
				Case EngineObj.TokenEnum.ZTRIM
					Tempstring = runtrim(curprog, 0)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZRTRIM
					Tempstring = runtrim(curprog, 1)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZLTRIM
					Tempstring = runtrim(curprog, 2)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZBEGINSWITH
					i = runbeginswith(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZENCLOSEDIN
					' `ZENCLOSEDIN` is served by `runendswith`.
					i = runendswith(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZPARSEVALUE
					Tempstring = runparsevalue(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZINSERT
					Tempstring = runinsert(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZOVERLAY
					Tempstring = runoverlay(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZCOLORBOX
					Tempstring = doruncolorbox(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZAPPINFO
					Tempstring = dorunappinfo(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZINPUTBOX
					Tempstring = runinputbox(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZMSGBOX
					i = runmsgbox(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZARGS
					Tempstring = runargs(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETDATE
					Tempstring = rungetdate(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETTIME
					Tempstring = rungettime(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZWILD
					i = runwild(curprog)
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZHEX
					Tempstring = runhex(curprog)
					GoTo AddToString
				Case EngineObj.TokenEnum.ZINT
					Dim F As Single
					' `Fix` truncates toward zero: -2.7 gives -2.
					F = Fix(getfloatvalue(curprog, 0))
					Tempstring = F.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZFUZZY
					i = runfuzzy(curprog)
					Tempstring = i.ToString
					GoTo AddToString
			End Select
			Continue Do
' Form and UI queries read state held on `ZWinForm` or module arrays; an unmatched token falls to
' `Continue Do`.
DoFormFunc:
			t = curprog.getcodeinc()
			Select Case t
				Case EngineObj.TokenEnum.ZFIELDSELECT
					Dim f As Integer
					Dim vindex As Integer
					f = getvalue(curprog, 0)
					' Returns the button's current count first; a second argument other than -1
					' then overwrites it, so -1 means read only.
					Tempstring = Format(ZWinForm.ZeusButtonArray(f).counts, "")
					vindex = getvalue(curprog, 0)
					If vindex <> -1 Then
						ZWinForm.ZeusButtonArray(f).counts = vindex
					End If
					GoTo AddToString
				Case EngineObj.TokenEnum.ZTEXTGET
					Dim f As Integer
					f = getvalue(curprog, 0)
					Tempstring = ZWinForm.ZeusTextBoxArray(f).Text
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETMOUSEDOWN
					i = ZWinForm.MDownFlag
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETMOUSEMOVE
					i = ZWinForm.MMoveFlag
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZMOUSEMOVEX
					i = ZWinForm.MMX
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZMOUSEMOVEY
					i = ZWinForm.MMY
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZMOUSEX
					i = ZWinForm.MX
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZMOUSEY
					i = ZWinForm.MY
					Tempstring = i.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETMENU
					Dim f As Integer
					Dim vindex As Integer
					Dim menuidx As Integer
					f = getvalue(curprog, 0)
					vindex = getvalue(curprog, 0)
					' With f = 0, returns the index of the first menu (1 to 25) whose flag is 1
					' and whose count is positive, clearing that count when `vindex` is 0. If none
					' matches, f stays 0 and the range test below yields 0.
					If f = 0 Then
						For menuidx = 1 To 25
							If ZeusMenuFlags(menuidx) = 1 And MenuItems(menuidx) > 0 Then
								If vindex = 0 Then
									MenuItems(menuidx) = 0
								End If
								Tempstring = menuidx
								GoTo AddToString
							End If
						Next menuidx
					End If
					' An index outside 1..25, or a menu whose flag is 0, yields 0. Otherwise the
					' count is returned and then replaced by `vindex` unless that is -1.
					If (f < 1) Or (f > 25) Then
						Tempstring = 0
						GoTo AddToString
					End If
					If ZeusMenuFlags(f) = 0 Then
						Tempstring = 0
						GoTo AddToString
					End If
					Tempstring = Format(MenuItems(f), "")
					If vindex <> -1 Then
						MenuItems(f) = vindex
					End If
					GoTo AddToString
				Case EngineObj.TokenEnum.ZADDBITMAP
					Dim Bcount As Integer
					Dim tempfile As String
					tempfile = getstringvalue(curprog, 0)
					' Reuses the first image slot whose `ZeusImages` entry is 0. Otherwise it
					' loads into index `ZeusImageArray.Length`, one past the current end, and
					' returns that index.
					For Bcount = 0 To ZWinForm.ZeusImageArray.Length - 1
						If ZWinForm.ZeusImages(Bcount) = 0 Then
							ZWinForm.ZeusAddBitmap(Bcount, tempfile)
							Tempstring = Bcount
							GoTo AddToString
						End If
					Next Bcount
					Bcount = ZWinForm.ZeusImageArray.Length
					ZWinForm.ZeusAddBitmap(Bcount, tempfile)
					Tempstring = Bcount.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZCREATEBITMAP
					Dim X, Y As Integer
					Dim Bcount As Integer
					X = getvalue(curprog, 0)
					Y = getvalue(curprog, 0)
					' Finds a slot for the new bitmap the same way as `ZADDBITMAP`.
					For Bcount = 0 To ZWinForm.ZeusImageArray.Length - 1
						If ZWinForm.ZeusImages(Bcount) = 0 Then
							ZWinForm.ZeusCreateBitMap(Bcount, X, Y)
							Tempstring = Bcount
							GoTo AddToString
						End If
					Next Bcount
					Bcount = ZWinForm.ZeusImageArray.Length
					ZWinForm.ZeusCreateBitMap(Bcount, X, Y)
					Tempstring = Bcount.ToString
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETALLBUTTONS
					' Returns the value and then clears it, so each reading is returned once.
					Tempstring = AllButtons.ToString
					AllButtons = 0
					GoTo AddToString
				Case EngineObj.TokenEnum.ZGETSELECTEDTEXT
					Dim f As Integer
					f = getvalue(curprog, 0)
					Tempstring = ZWinForm.ZeusTextBoxArray(f).SelectedText
					GoTo AddToString

				Case EngineObj.TokenEnum.ZGETTEXTH
					i = ZWinForm.GetTextHeight(getstringvalue(curprog, 0))
					Tempstring = i.ToString
					GoTo AddToString

				Case EngineObj.TokenEnum.ZGETTEXTW
					i = ZWinForm.GetTextWidth(getstringvalue(curprog, 0))
					Tempstring = i.ToString
					GoTo AddToString

			End Select
			Continue Do
DoSock:
			' Sub-operations are matched by raw number. Several pass that number on to
			' `procsockdata2`.
			t = curprog.getcodeinc()
			Select Case t
				Case 663
					Tempstring = procsockdata(curprog)
					GoTo AddToString
				Case 666
					i = procsockdata2(curprog, 666)
					Tempstring = i.ToString
					GoTo AddToString
				Case 665
					i = procsockdata2(curprog, 665)
					Tempstring = i.ToString
					GoTo AddToString

				Case 667
					i = procsockdata2(curprog, 667)
					Tempstring = i.ToString
					GoTo AddToString

				Case 668
					Dim F As Integer
					F = getvalue(curprog, 0)
					' A negative index is clamped to 0. An index above `SocketIndex`, or a slot
					' whose `SocketUsed` is 0, yields empty text instead of touching `SocketsC`.
					If F < 0 Then F = 0
					If F > SocketIndex Then
						Tempstring = ""
						GoTo AddToString
					End If

					If SocketUsed(F) = 0 Then
						Tempstring = ""
						GoTo AddToString
					End If
					Tempstring = SocketsC(F).InputString

					GoTo AddToString


				Case 670
					i = procsockdata2(curprog, 670)
					Tempstring = i.ToString
					GoTo AddToString

				Case 671
					Dim F As Integer
					F = getvalue(curprog, 0)
					' Uses the same guards as above, but a rejected index yields 0 instead of
					' empty text.
					If F < 0 Then F = 0
					If F > SocketIndex Then
						Tempstring = 0
						GoTo AddToString
					End If

					If SocketUsed(F) = 0 Then
						Tempstring = 0
						GoTo AddToString
					End If
					i = SocketsC(F).getbyte
					Tempstring = i.ToString
					GoTo AddToString

			End Select
			Continue Do
DoGPSFunc:
			' Each raw sub-code returns one `GPSDecode` property as text; an unlisted code merges
			' nothing.
			t = curprog.getcodeinc()
			Select Case t
				Case 525
					i = GPSDecode.GPSstatus
					Tempstring = i.ToString
					GoTo AddToString
				Case 527
					Tempstring = GPSDecode.UTCTime
					GoTo AddToString
				Case 528
					Tempstring = GPSDecode.UTCDate
					GoTo AddToString
				Case 529
					Tempstring = GPSDecode.Latitude
					GoTo AddToString
				Case 530
					Tempstring = GPSDecode.Longitude
					GoTo AddToString
				Case 532
					Tempstring = GPSDecode.LatitudeHemisphere
					GoTo AddToString
				Case 531
					Tempstring = GPSDecode.LongitudeHemisphere
					GoTo AddToString
				Case 533
					Tempstring = GPSDecode.LocalTime
					GoTo AddToString
				Case 534
					Tempstring = GPSDecode.LocalDate
					GoTo AddToString
				Case 535
					Tempstring = GPSDecode.NumberOfSatellites
					GoTo AddToString
				Case 536
					Tempstring = GPSDecode.Altitude
					GoTo AddToString
				Case 537
					Tempstring = GPSDecode.CourseOverGround
					GoTo AddToString
				Case 538
					Tempstring = GPSDecode.SpeedOverGround
					GoTo AddToString
				Case 539
					i = GPSDecode.GPSunitlat
					Tempstring = i.ToString
					GoTo AddToString
				Case 540
					i = GPSDecode.GPSunitlong
					Tempstring = i.ToString
					GoTo AddToString
				Case 541
					i = GPSDecode.GPSlatitudedec
					Tempstring = i.ToString
					GoTo AddToString
				Case 542
					i = GPSDecode.GPSlongitudedec
					Tempstring = i.ToString
					GoTo AddToString
			End Select
			Continue Do
DoRegistryFunc:
			' Registry sub-codes are matched by raw number; the create, delete and set operations
			' return integer results.
			t = curprog.getcodeinc()
			Select Case t
				Case 680
					i = runregcreate(curprog)
					Tempstring = i.ToString
					GoTo AddToString

				Case 681
					i = runregdelete(curprog)
					Tempstring = i.ToString
					GoTo AddToString

				Case 683
					Tempstring = runreggetvalue(curprog)
					GoTo AddToString

				Case 682
					i = runregsetvalue(curprog)
					Tempstring = i.ToString
					GoTo AddToString

				Case 684
					i = runregdeletevalue(curprog)
					Tempstring = i.ToString
					GoTo AddToString

			End Select

		Loop
		Exit Function

' `procerror` handles the error. When `lasterrorproc` is 3 it is raised again to the caller;
' otherwise execution resumes after the failed statement, so `Tempstring` may still hold the
' previous operand.
errorhandler:
		procerror(curprog)
		If EngineObj.progdata.lasterrorproc = 3 Then
			Err.Raise(Err.Number)
		End If
		Resume Next
	End Function

	''' <summary>
	''' Reads code words as character codes until a 0 terminator; for example 72, 105, 0 gives "Hi".
	''' If the first word is 0, the never-assigned string is returned as `Nothing`.
	''' </summary>
	Function procdebugtext(ByVal curprog As EngineObj.progdef) As String
		Dim i As Integer
		Dim Tempstring As String
		Do While True
			i = curprog.getcodeinc()
			If i = 0 Then
				procdebugtext = Tempstring
				Exit Do
			End If
			Tempstring = Tempstring & Chr(i)
		Loop
		Return procdebugtext
	End Function


	''' <summary>
	''' Mode 0 formats an integer expression and any other mode formats a float expression; both
	''' evaluators receive 1 as their second argument.
	''' </summary>
	Function procdebugdec(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As String
		Dim F As Single

		If mode = 0 Then
			procdebugdec = getvalue(curprog, 1).ToString
		Else
			F = getfloatvalue(curprog, 1)
			procdebugdec = F.ToString
		End If
		Return procdebugdec
	End Function

	''' <summary>
	''' The file name is resolved through `procpath` and played asynchronously, so the call returns
	''' before the sound ends.
	''' </summary>
	Sub runplaysound(ByVal curprog As EngineObj.progdef)
		Dim p_filename As String
		p_filename = getstringvalue(curprog, 0)

		p_filename = procpath(p_filename)
		WCE_PlaySound(p_filename, System.IntPtr.Zero, SoundFlags.SND_FILENAME Or SoundFlags.SND_ASYNC)
	End Sub

	Sub runplaysoundr(ByVal curprog As EngineObj.progdef)
		Dim file, tbuffer As String
		Dim stream As Stream
		tbuffer = getstringvalue(curprog, 0)
		file = getstringvalue(curprog, 0)
		Try
			Dim cname As String = System.Reflection.Assembly.Load(tbuffer).GetName.Name
			stream = System.Reflection.Assembly.Load(tbuffer).GetManifestResourceStream(cname & "." & file)
			If stream Is Nothing Then
				Exit Sub
			End If
			' The bytes are kept in the module-level `tplaybuffer` rather than a local, because
			' asynchronous memory playback reads the buffer after the call returns. The array has
			' `Length`+6 elements, and `Read` fills the first `Length` of them.
			ReDim tplaybuffer(stream.Length + 5)
			stream.Read(tplaybuffer, 0, stream.Length)
			stream.Close()
		Catch
			Exit Sub
		End Try
		WCE_PlaySoundBytes(tplaybuffer, System.IntPtr.Zero, SoundFlags.SND_MEMORY Or SoundFlags.SND_ASYNC)
	End Sub

	Sub ConsoleCLS(ByVal curprog As EngineObj.progdef)
		Output.Text = ""
	End Sub

	''' <summary>
	''' `ConsoleMode` 2 suppresses all output. Text is inserted at the caret, then the caret is
	''' moved to the end, so the next write appends. Once the box holds more than 10000 characters
	''' it is emptied before the write.
	''' </summary>
	Sub ConsoleWrite(ByVal curprog As EngineObj.progdef, ByVal Consoledat As String)
		'This sub writes cosole data to the console textbox.
		If ConsoleMode = 2 Then Exit Sub
		If ConsoleFlag = 0 Then SetConsole()
		If Output.Text.Length > 10000 Then
			Output.Text = ""
		End If
		Output.SelectedText = Consoledat
		If Output.Text.Length > 0 Then
			Output.SelectionStart = Output.Text.Length
			Output.SelectionLength = 0
		End If
		Output.ScrollToCaret()
	End Sub

	''' <summary>
	''' Same as `ConsoleWrite`, but adds `vbCrLf` and calls `DoEvents` so the box repaints while a
	''' script runs.
	''' </summary>
	Sub ConsoleWriteLine(ByVal curprog As EngineObj.progdef, ByVal Consoledat As String)
		'This sub writes cosole data to the console textbox.
		If ConsoleMode = 2 Then Exit Sub
		If ConsoleFlag = 0 Then SetConsole()
		If Output.Text.Length > 10000 Then
			Output.Text = ""
		End If
		Output.SelectedText = Consoledat & vbCrLf
		If Output.Text.Length > 0 Then
			Output.SelectionStart = Output.Text.Length
			Output.SelectionLength = 0
		End If
		Output.ScrollToCaret()
		Application.DoEvents()
	End Sub

	''' <summary>
	''' `ConsoleMode` 1 keeps the console hidden. If the form is not visible, `Output` is shown but
	''' `ConsoleFlag` stays 0. Later calls then return at the `Visible` test, because `Output` is
	''' already shown.
	''' </summary>
	Sub SetConsole()
		If ConsoleMode = 1 Then Exit Sub
		If Output.Visible = False Then
			Output.Visible = True
			If ZWinForm.Visible = True Then
				ConsoleFlag = 1
				FormFlag = 1
				' Docks the console as a 60-pixel strip along the bottom of the form's `sizex` by
				' `sizey` area.
				Output.Top = ZWinForm.sizey - 60
				Output.Height = 60
				Output.Width = ZWinForm.sizex
				Output.Visible = True
				ZWinForm.Height = ZWinForm.sizey
				ZWinForm.Visible = True
				Output.ScrollBars = ScrollBars.Vertical
			End If
		End If
	End Sub

	''' <summary>
	''' Mirror of `SetConsole`: it shows the form and, when the console is already visible, applies
	''' the same bottom-strip layout.
	''' </summary>
	Sub SetForm()
		If ZWinForm.Visible = False Then
			ZWinForm.Visible = True
			If Output.Visible = True Then
				ConsoleFlag = 1
				FormFlag = 1
				Output.Top = ZWinForm.sizey - 60
				Output.Height = 60
				Output.Width = ZWinForm.sizex
				Output.Visible = True
				ZWinForm.Height = ZWinForm.sizey
				ZWinForm.Visible = True
				Output.ScrollBars = ScrollBars.Vertical
			End If
		End If
	End Sub

	''' <summary>
	''' The code word is the target integer slot; the expression after it supplies the value.
	''' </summary>
	Sub runassign(ByVal curprog As EngineObj.progdef)
		Dim vindex As Integer
		vindex = curprog.getcodeinc
		curprog.setintvarbvalue(vindex, getvalue(curprog, 0))
	End Sub

	''' <summary>
	''' Reads the base slot, then, in mode 1, the row width, then the indexes, then the value
	''' expression. Mode 0 stores at base+index. Mode 1 stores at base+index2*width+index; for
	''' example, base 10, width 4, index 1 and index2 2 gives slot 19.
	''' </summary>
	Sub runassignarray(ByVal curprog As EngineObj.progdef, ByVal mode As Integer)
		Dim vindex, vindex2, index As Integer
		If mode = 0 Then
			vindex = curprog.getcodeinc
			index = getvalue(curprog, 0)
			vindex = vindex + index
		Else
			vindex = curprog.getcodeinc
			vindex2 = curprog.getcodeinc
			index = getvalue(curprog, 0)
			Dim index2 As Integer
			index2 = getvalue(curprog, 0)
			vindex = vindex + (index2 * vindex2 + index)
		End If
		curprog.setintvarbvalue(vindex, getvalue(curprog, 0))
	End Sub

	Sub runassignfloat(ByVal curprog As EngineObj.progdef)
		Dim vindex As Integer
		vindex = curprog.getcodeinc
		curprog.setfloatvarbvalue(vindex, getfloatvalue(curprog, 0))
	End Sub

	''' <summary>
	''' Uses the same slot arithmetic and read order as `runassignarray`, storing a float value.
	''' </summary>
	Sub runassignfarray(ByVal curprog As EngineObj.progdef, ByVal mode As Integer)
		Dim vindex, vindex2, index As Integer
		If mode = 0 Then
			vindex = curprog.getcodeinc
			index = getvalue(curprog, 0)
			vindex = vindex + index
		Else
			vindex = curprog.getcodeinc
			vindex2 = curprog.getcodeinc
			index = getvalue(curprog, 0)
			Dim index2 As Integer
			index2 = getvalue(curprog, 0)
			vindex = vindex + (index2 * vindex2 + index)
		End If
		curprog.setfloatvarbvalue(vindex, getfloatvalue(curprog, 0))
	End Sub

	Sub runassignstring(ByVal curprog As EngineObj.progdef)
		Dim vindex As Integer
		vindex = curprog.getcodeinc
		curprog.setstringvarbvalue(vindex, getstringvalue(curprog, 0))
	End Sub

	''' <summary>
	''' Uses the same slot arithmetic and read order as `runassignarray`, storing a string value.
	''' </summary>
	Sub runassignsarray(ByVal curprog As EngineObj.progdef, ByVal mode As Integer)
		Dim vindex, vindex2, index As Integer
		If mode = 0 Then
			vindex = curprog.getcodeinc
			index = getvalue(curprog, 0)
			vindex = vindex + index
		Else
			vindex = curprog.getcodeinc
			vindex2 = curprog.getcodeinc
			index = getvalue(curprog, 0)
			Dim index2 As Integer
			index2 = getvalue(curprog, 0)
			vindex = vindex + (index2 * vindex2 + index)
		End If
		curprog.setstringvarbvalue(vindex, getstringvalue(curprog, 0))
	End Sub

	Sub runendfunc(ByVal curprog As EngineObj.progdef)

	End Sub

	''' <summary>
	''' Reads the integer, float and string slot counts in that order. Each store is grown only when
	''' the requested count exceeds its current index, so the stores never shrink here.
	''' </summary>
	Sub runfunc(ByVal curprog As EngineObj.progdef)
		Dim iindex, findex, sindex As Integer
		iindex = curprog.getcodeinc
		findex = curprog.getcodeinc
		sindex = curprog.getcodeinc
		If iindex > curprog.intvarbsindex Then
			curprog.setintsize(iindex)
		End If
		If findex > curprog.floatvarbsindex Then
			curprog.setfloatsize(findex)
		End If
		If sindex > curprog.stringvarbsindex Then
			curprog.setstringsize(sindex)
		End If
	End Sub
End Module

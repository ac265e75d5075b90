' Carries out script commands whose operands come from the running program's code stream through
' getvalue, getstringvalue, getfloatvalue and getcodeinc, each of which consumes operands and
' moves codepos forward. Clock and date commands build strings from SystemNow. Dialog commands
' keep reading operands until cmdstat turns nonzero. The table commands scan entries until cmdstat
' is 10, then set codepos to a resume word read from the code so the unread entries are skipped.
' Branch, on-gosub, gosub and return move codepos and share each program's gosubstack and
' gosubidx, while the call commands run a callee in a fresh progdef through runmain and read its
' result.
Imports System.Threading

Partial Module Engine


    ''' <summary>
    ''' The local time of the clock that GetSystemTime reads, so that settime and setdate are read
    ''' back.
    ''' </summary>
    Public Function SystemNow() As DateTime
        ' GetSystemTime fills the structure with UTC fields; tagging the DateTime as Utc makes
        ' ToLocalTime add the local zone offset, daylight saving included.
        Dim st As New SYSTEMTIME
        GetSystemTime(st)
        Return New DateTime(st.wYear, st.wMonth, st.wDay, st.wHour, st.wMinute, st.wSecond, st.wMilliseconds, DateTimeKind.Utc).ToLocalTime
    End Function

    ''' <summary>
    ''' Reads one selector and returns the current time in the chosen form. Each field reads
    ''' SystemNow on its own, so fields are not taken from a single moment.
    ''' </summary>
    Public Function rungettime(ByVal curprog As EngineObj.progdef) As String
        Dim idx As Integer
        Dim rslt As Double
        Dim tstr() As String
        Dim tspan As TimeSpan

        ' The single operand picks the form: -2 and -1 give raw tick counts, 0 to 7 give clock
        ' fields, and any other value falls to the time-of-day string in Case Else.
        idx = getvalue(curprog, 0)


        Select Case idx

            Case -2 'Megatick
                ' Besides returning a tick count, this rebases globaltics, so later rungettics
                ' calls measure from this moment.
                EngineObj.globaltics = GetMegaTicks(1)
                ' DateTime.Ticks counts 100-nanosecond intervals and comes from DateTime.Now here,
                ' not from SystemNow.
                Return (System.DateTime.Now.Ticks.ToString)

            Case -1 'long timer
                Return (System.DateTime.Now.Ticks.ToString)

            Case 0
                ReDim tstr(4)
                ' Fields are unpadded, so 9:05:03 comes out as 9:5:3.
                tstr(0) = SystemNow().Hour.ToString
                tstr(1) = ":"
                tstr(2) = SystemNow().Minute.ToString
                tstr(3) = ":"
                tstr(4) = SystemNow().Second.ToString
                Return (String.Concat(tstr))

            Case 1
                ReDim tstr(4)
                ' The "00" format pads each field to two digits, giving 09:05:03 for the same
                ' time.
                tstr(0) = Format(SystemNow().Hour, "00")
                tstr(1) = ":"
                tstr(2) = Format(SystemNow().Minute, "00")
                tstr(3) = ":"
                tstr(4) = Format(SystemNow().Second, "00")
                Return (String.Concat(tstr))

            Case 2  'Greenwhich Mean Time
                ' SystemNow is local, so ToUniversalTime converts back to UTC; the text follows
                ' the current culture's date and time pattern.
                Return (SystemNow().ToUniversalTime.ToString)

            Case 3  'Total seconds from midnight
                ' Seconds since midnight: 13:05:09 gives 13*3600 + 5*60 + 9 = 47109. The Double
                ' prints without a fraction because the sum is whole.
                rslt = (SystemNow().Hour * 3600) + (SystemNow().Minute * 60) + (SystemNow().Second)
                Return (rslt.ToString)

            Case 4
                Return (SystemNow().Hour.ToString)

            Case 5
                Return (SystemNow().Minute.ToString)

            Case 6
                Return (SystemNow().Second.ToString)

            Case 7
                Return (SystemNow().Millisecond.ToString)

            Case Else
                ' TimeOfDay is a TimeSpan, so the text is hh:mm:ss, followed by seven fraction
                ' digits when the fraction is nonzero.
                tspan = SystemNow().TimeOfDay
                Return (tspan.ToString)

        End Select
    End Function

    Public Function rungetdate(ByVal curprog As EngineObj.progdef) As String
        Dim valtype As Integer
        Dim tstr() As String

        ' The operand selects the layout; any value outside 0 to 8 gives the full local date and
        ' time in the current culture's format.
        valtype = getvalue(curprog, 0)

        Select Case valtype

            Case 0  '2 or 4 digit year
                ReDim tstr(4)
                ' Month and day stay unpadded here, so month 3 and day 7 print as 3 and 7, while
                ' case 1 prints 03 and 07.
                tstr(0) = SystemNow().Year.ToString
                tstr(1) = "-"
                tstr(2) = SystemNow().Month.ToString
                tstr(3) = "-"
                tstr(4) = SystemNow().Day.ToString
                Return (String.Concat(tstr))

            Case 1
                ReDim tstr(4)
                tstr(0) = Format(SystemNow().Year, "0000")
                tstr(1) = "-"
                tstr(2) = Format(SystemNow().Month, "00")
                tstr(3) = "-"
                tstr(4) = Format(SystemNow().Day, "00")
                Return (String.Concat(tstr))

            Case 2
                ReDim tstr(4)
                tstr(0) = Format(SystemNow().Month, "00")
                tstr(1) = "/"
                tstr(2) = Format(SystemNow().Day, "00")
                tstr(3) = "/"
                ' Subtracting 2000 leaves two digits only for years 2000 to 2099; the "00" format
                ' pads but never truncates a larger result.
                tstr(4) = Format(SystemNow().Year - 2000, "00")
                Return (String.Concat(tstr))

            Case 3
                ReDim tstr(4)
                tstr(0) = Format(SystemNow().Month, "00")
                tstr(1) = "/"
                tstr(2) = Format(SystemNow().Day, "00")
                tstr(3) = "/"
                tstr(4) = Format(SystemNow().Year, "0000")
                Return (String.Concat(tstr))

            Case 4
                Return (SystemNow().Year.ToString)

            Case 5
                Return (SystemNow().Month.ToString)

            Case 6
                Return (SystemNow().Day.ToString)

            Case 7
                ' DayOfWeek is an enum, so ToString gives its English member name, such as Monday,
                ' whatever the culture.
                Return (SystemNow().DayOfWeek.ToString)


            Case 8
                ' DayOfYear runs from 1 to 366.
                Return (SystemNow().DayOfYear.ToString)

            Case Else
                Return (SystemNow().ToString)

        End Select

    End Function

    ''' <summary>
    ''' Returns the program's command-line argument that the operand names: 0 is the program
    ''' itself, 1 the first argument; "" past the last.
    ''' </summary>
    Public Function runargs(ByVal curprog As EngineObj.progdef) As String
        Dim idx As Integer
        Dim args() As String = Environment.GetCommandLineArgs()

        idx = getvalue(curprog, 0)
        ' A negative operand also returns an empty string, as does any index past the end of the
        ' argument array.
        If idx < 0 Or idx >= args.Length Then Return ""
        Return args(idx)
    End Function

    Public Function doruncolorbox(ByVal curprog As EngineObj.progdef) As String
        ' Reads no operands, so this call leaves codepos where it found it.
        Return ("")


    End Function

    Public Function dorunappinfo(ByVal curprog As EngineObj.progdef) As String
        ' Reads no operands and always returns an empty string.
        Return ("")


    End Function

    Public Function runinputbox(ByVal curprog As EngineObj.progdef) As String
        Dim msg As String
        Dim deftitle As String
        Dim defstr As String
        Dim defx As Integer
        Dim defy As Integer

        ' Up to five operands are read in order (message, title, default text, x, y), stopping
        ' after the one whose read sets cmdstat nonzero; unread ones fall back to empty strings
        ' and -1 positions. InputBox returns an empty string when the user cancels.
        msg = getstringvalue(curprog, 0)

        If curprog.cmdstat <> 0 Then
            ' Passing -1 for both positions leaves InputBox at its default centred placement.
            Return (InputBox(msg, "", "", -1, -1))
        End If

        deftitle = getstringvalue(curprog, 0)

        If curprog.cmdstat <> 0 Then
            Return (InputBox(msg, deftitle, "", -1, -1))
        End If

        defstr = getstringvalue(curprog, 0)

        If curprog.cmdstat <> 0 Then
            Return (InputBox(msg, deftitle, defstr, -1, -1))
        End If

        defx = getvalue(curprog, 0)

        If curprog.cmdstat <> 0 Then
            Return (InputBox(msg, deftitle, defstr, defx, -1))
        End If

        defy = getvalue(curprog, 0)

        If curprog.cmdstat <> 0 Then
            Return (InputBox(msg, deftitle, defstr, defx, defy))
        Else
            ' Operands beyond the fifth are each read into defy until cmdstat turns nonzero, so
            ' the last of them is the y position used.
            While 1 = 1
                defy = getvalue(curprog, 0)

                If curprog.cmdstat <> 0 Then
                    Return (InputBox(msg, deftitle, defstr, defx, defy))
                End If
            End While

        End If

    End Function

    Public Function runmsgbox(ByVal curprog As EngineObj.progdef) As Integer
        Dim msg As String
        Dim opts As Integer
        Dim title As String

        ' Reads message, then style, then title, stopping after the operand whose read sets
        ' cmdstat nonzero. The style integer acts as a MsgBoxStyle, and the button pressed comes
        ' back as its MsgBoxResult number, such as 1 for OK.
        msg = getstringvalue(curprog, 0)

        If curprog.cmdstat <> 0 Then
            Return (MsgBox(msg))
        End If

        opts = getvalue(curprog, 0)

        If curprog.cmdstat <> 0 Then
            Return (MsgBox(msg, opts))
        End If

        title = getstringvalue(curprog, 0)

        If curprog.cmdstat <> 0 Then
            Return (MsgBox(msg, opts, title))
        End If

        ' Operands after the title are read as styles, each replacing the one before, until
        ' cmdstat turns nonzero.
        While 1 = 1
            opts = getvalue(curprog, 0)

            If curprog.cmdstat <> 0 Then
                Return (MsgBox(msg, opts, title))
            End If
        End While

    End Function

    Public Function runrandom(ByVal curprog As EngineObj.progdef) As Integer
        Dim lowval As Integer
        Dim hival As Integer


        lowval = getvalue(curprog, 0)
        hival = getvalue(curprog, 0)


        ' Random.Next excludes its upper bound, so adding 1 makes hival reachable: operands 1 and
        ' 6 give 1 to 6. Next throws when lowval exceeds hival + 1.
        Return (ZeusRandom.Next(lowval, hival + 1))
    End Function

    Public Sub runpause(ByVal curprog As EngineObj.progdef)
        Dim idx As Integer
        Dim tics As Integer
        Dim curtics As Integer
        Dim dif As Integer
        Dim mtic As Long

        ' The start tick is taken before the duration operand is read, so evaluating the operand
        ' counts toward the wait.
        mtic = GetMegaTicks(0)
        tics = CInt(mtic)
        idx = getvalue(curprog, 0)

        ' Loops until more than idx GetMegaTicks(0) units have passed, StopEngine is 1, or the
        ' counter goes backwards.
        While 1 = 1

            If StopEngine = 1 Then
                Exit While
            End If

            mtic = GetMegaTicks(0)
            curtics = CInt(mtic)
            dif = curtics - tics

            ' A negative difference ends the wait at once instead of waiting for the counter to
            ' catch up.
            If (dif < 0) Then
                Exit While
            End If

            ' The test is strictly greater, so a duration of 0 still waits for at least one tick
            ' to pass.
            If (curtics - tics) > idx Then
                Exit While
            End If

            ' DoEvents keeps the window handling messages during the wait, and Sleep(0) gives the
            ' rest of the time slice to other ready threads.
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(0)

        End While

    End Sub

    Public Function rungettics(ByVal curprog As EngineObj.progdef) As Integer
        Dim ltic As Long
        Dim count As Integer
        ' Counts GetMegaTicks(1) units since globaltics was last set, which rungettime does for
        ' selector -2.
        ltic = GetMegaTicks(1)
        count = CInt(ltic - EngineObj.globaltics)
        Return (count)
    End Function

    Public Sub runarrayget(ByVal curprog As EngineObj.progdef)
        Dim retidx As Integer
        Dim idx As Integer
        Dim curloc As Integer
        Dim retval As Integer

        ' The code holds the array's base slot, then the index operand, then the destination slot;
        ' the element read is slot base + index, so base 10 with index 3 reads slot 13.
        retidx = curprog.getcodeinc()
        idx = getvalue(curprog, 0)
        curloc = curprog.getcodeinc()
        retval = curprog.getintvarbvalue(retidx + idx)
        curprog.setintvarbvalue(curloc, retval)
    End Sub

    Public Sub runarrayset(ByVal curprog As EngineObj.progdef)
        Dim idx As Integer
        Dim locidx As Integer
        Dim newval As Integer

        ' The base slot is a raw code word read before the index and value operands; the value
        ' lands in integer slot base + index.
        locidx = curprog.getcodeinc()
        idx = getvalue(curprog, 0)
        newval = getvalue(curprog, 0)
        curprog.setintvarbvalue(locidx + idx, newval)

    End Sub

    Public Function rungetlabel(ByVal curprog As EngineObj.progdef) As Integer
        ' Returns the next code word as it stands and steps past it, without evaluating it as an
        ' operand.
        Return (curprog.getcodeinc())
    End Function

    Public Function runpeek(ByVal curprog As EngineObj.progdef) As Integer
        Dim idx As Integer

        idx = getvalue(curprog, 0)

        ' Reads the shared program code array at the operand's position, not a variable slot.
        Return (EngineObj.progdata.code(idx))
    End Function

    Public Function runcursor(ByVal curprog As EngineObj.progdef) As Integer
        Dim curstat As Integer

        ' Value 1 shows the wait cursor; 0 and every other value restore the default cursor.
        curstat = getvalue(curprog, 0)

        Select Case curstat


            Case 0
                Cursor.Current = Cursors.Default


            Case 1
                Cursor.Current = Cursors.WaitCursor


            Case Else
                Cursor.Current = Cursors.Default

        End Select

    End Function

    Public Function runconsole(ByVal curprog As EngineObj.progdef) As Integer
        Dim valoptions As Integer

        valoptions = getvalue(curprog, 0)

        ' Values below 3 are only stored in ConsoleMode; 3 to 6 change the layout or the menu, and
        ' larger values change nothing.
        If valoptions < 3 Then
            ConsoleMode = valoptions
            Exit Function
        End If

        If (valoptions = 0) Then
            ConsoleFlag = 0
            FormFlag = 0

            Output.Visible = False
            Output.Visible = False
            Output.Top = 0
            ZWinForm.Height = ZWinForm.sizey
            ZWinForm.Visible = True

        End If

        ' Mode 3: the Output box fills the form's stored size with both scroll bars and the form
        ' itself is hidden.
        If (valoptions = 3) Then
            ConsoleFlag = 1
            FormFlag = 1
            Output.Top = 0
            Output.Height = ZWinForm.sizey
            Output.Width = ZWinForm.sizex
            ZWinForm.Visible = False
            Output.Visible = True
            Output.ScrollBars = ScrollBars.Both
        End If

        ' Mode 4: the form is shown at its stored height and the Output box is hidden.
        If (valoptions = 4) Then
            ConsoleFlag = 1
            FormFlag = 1
            Output.Visible = False
            Output.Top = 0
            ZWinForm.Height = ZWinForm.sizey
            ZWinForm.Visible = True

        End If

        ' Mode 5: Output becomes a 60-pixel strip along the bottom of the still visible form; with
        ' a sizey of 400 its top is 340.
        If (valoptions = 5) Then
            ConsoleFlag = 1
            FormFlag = 1
            Output.Top = (ZWinForm.sizey - 60)
            Output.Height = 60
            Output.Width = ZWinForm.sizex
            Output.Visible = True
            ZWinForm.Height = ZWinForm.sizey
            ZWinForm.Visible = True
            Output.ScrollBars = ScrollBars.Vertical
        End If

        ' Mode 6 takes the two console items off the File menu; any exception shows a plain Error
        ' message rather than reaching the engine.
        If (valoptions = 6) Then
            Try
                ZeusWindowForm.MiFile.MenuItems.Remove(ZeusWindowForm.MiConsole)
                ZeusWindowForm.MiFile.MenuItems.Remove(ZeusWindowForm.MiConsoleBlank)
            Catch
                MsgBox("Error")
            End Try
        End If

        'OK- WE only have 3 options
        'First, no console, just straight gray with no boxes or anything
        'second, full screen with console and main form overlaping.


    End Function

    Public Sub runpoke(ByVal curprog As EngineObj.progdef)
        Dim tval As Integer
        Dim tval2 As Integer

        tval = getvalue(curprog, 0)
        tval2 = getvalue(curprog, 0)

        ' Writes into the shared program code array, so instructions and operands read later at
        ' that index see the new value.
        EngineObj.progdata.code(tval) = tval2
    End Sub

    Public Function runstrlookup(ByVal curprog As EngineObj.progdef) As String
        Dim tval As String
        Dim tres As String
        Dim idx As Integer
        Dim idx2 As Integer
        Dim mincmd As Integer

        ' The first operand is the default, the second the 0-based entry wanted; the raw word
        ' after them is the resume position, applied on both exits so the unread entries are
        ' skipped.
        tval = getstringvalue(curprog, 0)
        idx = getvalue(curprog, 0)
        idx2 = curprog.getcodeinc()

        ' With entries a, b, c and idx 2, all three are read and c is returned; with only a and b,
        ' b arrives with cmdstat 10 at mincmd 1, and since 2 > 1 the default is returned.
        For mincmd = 0 To idx
            tres = getstringvalue(curprog, 0)
            If (curprog.cmdstat = 10) Then
                If (idx > mincmd) Then
                    curprog.codepos = idx2
                    Return (tval)
                End If
            End If
        Next

        ' Reached after reading entry idx, which may itself be the last entry of the list.
        curprog.codepos = idx2
        Return (tres)
    End Function


    Public Function runstrlookdown(ByVal curprog As EngineObj.progdef) As Integer
        Dim retval As Integer
        Dim testval As String
        Dim mincmd As Integer
        Dim entry As String
        Dim lstat As Integer
        Dim origcodepos As Integer

        ' Operands are the default, the match mode and the test string; the raw word after them is
        ' the resume position. The result is the 0-based position of the first matching entry.
        retval = getvalue(curprog, 0)
        lstat = getvalue(curprog, 0)
        testval = getstringvalue(curprog, 0)
        origcodepos = curprog.getcodeinc

        mincmd = 0

        While 1 = 1
            entry = getstringvalue(curprog, 0)

            ' Modes: 0 exact, 1 ignoring case, 2 and 3 entry found inside testval, 4 and 5 testval
            ' found inside entry, the odd ones ignoring case. InStr returns 1 for an empty search
            ' string, so an empty entry matches in modes 2 and 3. Any other lstat never matches.
            Select Case lstat

                Case 0
                    If (entry = testval) Then
                        curprog.codepos = origcodepos
                        Return (mincmd)
                    End If

                Case 1
                    If (entry.ToLower = testval.ToLower) Then
                        curprog.codepos = origcodepos
                        Return (mincmd)
                    End If
                Case 2
                    If (InStr(testval, entry) > 0) Then
                        curprog.codepos = origcodepos
                        Return (mincmd)
                    End If
                Case 3
                    If (InStr(testval.ToLower, entry.ToLower) > 0) Then
                        curprog.codepos = origcodepos
                        Return (mincmd)
                    End If

                Case 4
                    If (InStr(entry, testval) > 0) Then
                        curprog.codepos = origcodepos
                        Return (mincmd)
                    End If

                Case 5
                    If (InStr(entry.ToLower, testval.ToLower) > 0) Then
                        curprog.codepos = origcodepos
                        Return (mincmd)
                    End If

            End Select


            ' The match test runs first, so the last entry, read with cmdstat 10, can still match
            ' before the default is returned.
            If curprog.cmdstat = 10 Then
                curprog.codepos = origcodepos
                Return (retval)
            End If

            mincmd = mincmd + 1

        End While
    End Function

    Public Function runset(ByVal curprog As EngineObj.progdef) As Integer
        Dim argtype As Integer
        Dim curloc As Integer
        Dim idxloc As Integer
        Dim tint As Integer
        Dim tflt As Single
        Dim tstr As String

        ' The code holds the value type (1 integer, 2 single, 3 string), the first slot, and the
        ' code position where the value list ends; values go to curloc, curloc+1 and so on.
        argtype = curprog.getcodeinc
        curloc = curprog.getcodeinc
        idxloc = curprog.getcodeinc

        While 1 = 1

            Select Case argtype
                Case 1
                    tint = getvalue(curprog, 0)
                    curprog.setintvarbvalue(curloc, tint)

                Case 2
                    tflt = getfloatvalue(curprog, 0)
                    curprog.setfloatvarbvalue(curloc, tflt)


                Case 3
                    tstr = getstringvalue(curprog, 0)
                    curprog.setstringvarbvalue(curloc, tstr)

            End Select

            ' Checked after each store, so with three values slots curloc to curloc+2 are set and
            ' the loop stops once the third read leaves codepos at idxloc.
            If (curprog.codepos = idxloc) Then
                Exit While
            End If

            curloc = curloc + 1
        End While

    End Function

    Public Function runlookup(ByVal curprog As EngineObj.progdef) As Integer
        Dim retval As Integer
        Dim testval As Integer
        Dim mincmd As Integer
        Dim idx As Integer
        Dim idx2 As Integer

        ' Integer form of runstrlookup: returns entry testval of the list, counting from 0, or
        ' retval when the list ends before reaching it, then resumes at idx2.
        retval = getvalue(curprog, 0)
        testval = getvalue(curprog, 0)
        idx2 = curprog.getcodeinc

        For mincmd = 0 To testval

            idx = getvalue(curprog, 0)
            If (curprog.cmdstat = 10) Then
                If (testval > mincmd) Then
                    curprog.codepos = idx2
                    Return (retval)
                End If
            End If

        Next

        curprog.codepos = idx2
        Return (idx)

    End Function


    Public Function runfuzzy(ByVal curprog As EngineObj.progdef) As Integer
        Dim retval As Integer
        Dim testval As Integer
        Dim cmdidx As Integer
        Dim idx2 As Integer
        Dim chk As Integer
        Dim chk2 As Integer


        ' Entries come as low/high pairs; the result is the 0-based index of the first pair whose
        ' inclusive range holds testval. With testval 15 and pairs 0-9, 10-19 the result is 1.
        retval = getvalue(curprog, 0)
        testval = getvalue(curprog, 0)
        idx2 = curprog.getcodeinc

        cmdidx = 0

        While 1 = 1

            chk = getvalue(curprog, 0)
            chk2 = getvalue(curprog, 0)

            If (testval >= chk And testval <= chk2) Then
                curprog.codepos = idx2
                Return (cmdidx)
            End If


            ' cmdstat is checked after both bounds are read, so the last pair is tested before
            ' falling back to retval.
            If (curprog.cmdstat = 10) Then
                curprog.codepos = idx2
                Return (retval)
            End If

            cmdidx = cmdidx + 1
        End While

    End Function

    Public Function runlookdown(ByVal curprog As EngineObj.progdef) As Integer
        Dim retval As Integer
        Dim testval As Integer
        Dim mincmd As Integer
        Dim idx As Integer
        Dim idx2 As Integer

        ' Returns the 0-based position of the first entry equal to testval, or retval when the
        ' list ends without one; both exits move codepos to the resume word.
        retval = getvalue(curprog, 0)
        testval = getvalue(curprog, 0)
        idx2 = curprog.getcodeinc

        mincmd = 0

        While 1 = 1

            idx = getvalue(curprog, 0)
            If (idx = testval) Then
                curprog.codepos = idx2
                Return (mincmd)
            End If

            If (curprog.cmdstat = 10) Then
                curprog.codepos = idx2
                Return (retval)
            End If

            mincmd = mincmd + 1
        End While

    End Function

    Public Sub runbranch(ByVal curprog As EngineObj.progdef)
        Dim incval As Integer
        Dim tempidx As Integer
        Dim tpos As Integer

        ' Computed jump: a selector operand, then a word holding the table's end, then the jump
        ' targets. A negative selector, or one landing at or past the end, skips the table.
        incval = getvalue(curprog, 0)

        tempidx = curprog.getcodeinc

        If incval < 0 Then
            curprog.codepos = tempidx
            Exit Sub
        End If
        ' codepos now sits just past the end word, so with that word at position 100, selector 0
        ' reads the target at 101 and selector 2 the one at 103.
        tpos = curprog.codepos + incval
        If (tpos >= tempidx) Then
            curprog.codepos = tempidx
        Else
            curprog.codepos = tpos
            ' getcodeinc reads the target stored at tpos, and the jump replaces codepos outright.
            tempidx = curprog.getcodeinc
            curprog.codepos = tempidx
        End If
    End Sub

    ''' <summary>
    ''' A leading "~." in the command line is replaced once by defpath, and a leading "~+" by
    ''' ZALVALIX.apppath. Launch errors are swallowed, so the script gets no signal when a launch
    ''' fails.
    ''' </summary>
    Public Sub runapplication(ByVal curprog As EngineObj.progdef)
        Dim cpath As String
        Dim startStr As String
        Dim pi As ProcessInfo

        cpath = getstringvalue(curprog, 0)
        ' The application path goes through procpath, while the command line only gets the tilde
        ' prefix handling below.
        cpath = procpath(cpath)

        startStr = getstringvalue(curprog, 0)

        If Left(startStr, 2) = "~." Then
            startStr = Replace(startStr, "~.", defpath, 1, 1)
        End If

        If Left(startStr, 2) = "~+" Then
            startStr = Replace(startStr, "~+", KR.apppath, 1, 1)
        End If


        pi = New ProcessInfo

        Try
            ' CreateProcess gets null security attributes, no handle inheritance, no creation
            ' flags, and a null environment and directory, so the child takes the engine's own; pi
            ' receives the new process details.
            CreateProcess(cpath, startStr, IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, New Byte(128) {}, pi)
        Catch
        End Try


    End Sub

    Public Sub runongosub(ByVal curprog As EngineObj.progdef)
        Dim incval As Integer
        Dim tempidx As Integer
        Dim tpos As Integer

        ' Same table layout as runbranch, but the table's end position is pushed on gosubstack, so
        ' the matching return resumes after the table.
        incval = getvalue(curprog, 0)

        tempidx = curprog.getcodeinc

        If incval < 0 Then
            curprog.codepos = tempidx
            Exit Sub
        End If
        tpos = curprog.codepos + incval
        If (tpos >= tempidx) Then
            curprog.codepos = tempidx
        Else
            ' gosubidx is the next free stack slot; runreturn decrements it before reading.
            curprog.gosubstack(curprog.gosubidx) = tempidx
            curprog.gosubidx = curprog.gosubidx + 1
            curprog.codepos = tpos
            tempidx = curprog.getcodeinc
            curprog.codepos = tempidx
        End If


    End Sub


    Public Sub runbreak(ByVal curprog As EngineObj.progdef)

    End Sub

    Public Sub runclearlocal(ByVal curprog As EngineObj.progdef)
        curprog.clearlocalvarbs()
    End Sub

    Public Sub runclearglobal(ByVal curprog As EngineObj.progdef)
        Dim i As Integer
        ' Each loop clears slots 0 through the matching index field inclusive; runclearall repeats
        ' these loops and then clears the calling program's locals.
        For i = 0 To EngineObj.globalindex
            EngineObj.globintvarbs(i) = 0
        Next
        For i = 0 To EngineObj.globalfloatindex
            EngineObj.globfloatvarbs(i) = 0.0
        Next
        For i = 0 To EngineObj.globalstringindex
            EngineObj.globstringvarbs(i) = ""
        Next
    End Sub

    Public Sub runclearall(ByVal curprog As EngineObj.progdef)
        Dim i As Integer
        For i = 0 To EngineObj.globalindex
            EngineObj.globintvarbs(i) = 0
        Next
        For i = 0 To EngineObj.globalfloatindex
            EngineObj.globfloatvarbs(i) = 0.0
        Next
        For i = 0 To EngineObj.globalstringindex
            EngineObj.globstringvarbs(i) = ""
        Next

        curprog.clearlocalvarbs()

    End Sub

    Public Sub rungosub(ByVal curprog As EngineObj.progdef)
        Dim tempidx As Integer


        ' The target is read first, so the pushed position is just past the target word and
        ' runreturn resumes at the next instruction.
        tempidx = curprog.getcodeinc
        curprog.gosubstack(curprog.gosubidx) = curprog.codepos
        curprog.gosubidx = curprog.gosubidx + 1
        curprog.codepos = tempidx
    End Sub


    Public Sub runreturn(ByVal curprog As EngineObj.progdef)

        ' Pops the most recent position pushed by rungosub or runongosub.
        curprog.gosubidx = curprog.gosubidx - 1
        curprog.codepos = curprog.gosubstack(curprog.gosubidx)

    End Sub


    Public Function runcallfunc(ByVal curprog As EngineObj.progdef) As Integer
        Dim idx As Integer
        Dim locvar As EngineObj.progdef
        Dim intval As Integer
        Dim fltval As Single
        Dim strval As String
        Dim curval As Integer
        Dim intcount As Integer
        Dim floatcount As Integer
        Dim stringcount As Integer
        Dim maxint As Integer
        Dim maxfloat As Integer
        Dim maxstring As Integer
        Dim retval As Integer
        Dim HoldCurFunction As Integer
        Dim tmppos As Integer

        locvar = New EngineObj.progdef
        intcount = 0
        stringcount = 0
        floatcount = 0
        ' The code holds the callee's start, then after the argument count words the caller's
        ' resume position, then tagged arguments. runcallintfunc and runcallfloatfunc repeat this
        ' sequence and differ only in how the result is read.
        idx = curprog.getcodeinc
        ' Words 1 to 3 after the start hold the callee's integer, single and string slot counts;
        ' storage grows only when a count exceeds the new progdef's current index.
        maxint = EngineObj.progdata.code(idx + 1) ' int value of total params to pass
        If (maxint > locvar.intvarbsindex) Then
            Call locvar.setintsize(maxint)
        End If
        maxfloat = EngineObj.progdata.code(idx + 2) ' int value of total params to pass
        If (maxfloat > locvar.floatvarbsindex) Then
            Call locvar.setfloatsize(maxfloat)
        End If
        maxstring = EngineObj.progdata.code(idx + 3) ' int value of total params to pass
        If (maxstring > locvar.stringvarbsindex) Then
            Call locvar.setstringsize(maxstring)
        End If
        ' Read before the argument loop, so the resume word comes ahead of the tags.
        tmppos = curprog.getcodeinc
        locvar.codepos = idx

        ' Each tag (2 integer, 19 single, 23 string) is followed by one value evaluated in the
        ' caller; values fill the callee's slots from 0 per type, in order. Any other tag ends the
        ' list and is consumed, which is harmless since codepos is reset to tmppos.
        While 1 = 1
            curval = curprog.getcodeinc
            Select Case curval
                Case 2  'getting a integer value to pass to called function
                    intval = getvalue(curprog, 0)
                    ' CurFunction holds the callee's start only during the store; the caller's
                    ' value is back before the next argument is evaluated.
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setintvarbvalue(intcount, intval)
                    CurFunction = HoldCurFunction
                    intcount = intcount + 1

                Case 19  'getting a single value to pass to called function
                    fltval = getfloatvalue(curprog, 0)
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setfloatvarbvalue(floatcount, fltval)
                    CurFunction = HoldCurFunction
                    floatcount = floatcount + 1

                Case 23 ' getting a string value to pass to called function
                    strval = getstringvalue(curprog, 0)
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setstringvarbvalue(stringcount, strval)
                    CurFunction = HoldCurFunction
                    stringcount = stringcount + 1

                Case Else
                    Exit While

            End Select

        End While

        ' Records how many slots of each type were filled from arguments, kept apart from the slot
        ' counts in the header.
        locvar.Passedfloats = floatcount
        locvar.Passedints = intcount
        locvar.Passedstrings = stringcount

        HoldCurFunction = CurFunction
        CurFunction = idx
        ' runmain runs the callee on locvar; the result is then evaluated from wherever the
        ' callee's codepos was left.
        Call runmain(locvar, 0)
        CurFunction = HoldCurFunction
        retval = getvalue(locvar, 0)
        ' The caller continues at tmppos, whatever the argument loop consumed.
        curprog.codepos = tmppos

    End Function

    Public Function runcallintfunc(ByVal curprog As EngineObj.progdef) As Integer
        Dim idx As Integer
        Dim locvar As EngineObj.progdef
        Dim intval As Integer
        Dim fltval As Single
        Dim strval As String
        Dim curval As Integer
        Dim intcount As Integer
        Dim floatcount As Integer
        Dim stringcount As Integer
        Dim maxint As Integer
        Dim maxfloat As Integer
        Dim maxstring As Integer
        Dim retval As Integer
        Dim HoldCurFunction As Integer
        Dim tmppos As Integer

        locvar = New EngineObj.progdef
        intcount = 0
        stringcount = 0
        floatcount = 0
        idx = curprog.getcodeinc
        maxint = EngineObj.progdata.code(idx + 1) ' int value of total params to pass
        If (maxint > locvar.intvarbsindex) Then
            Call locvar.setintsize(maxint)
        End If
        maxfloat = EngineObj.progdata.code(idx + 2) ' int value of total params to pass
        If (maxfloat > locvar.floatvarbsindex) Then
            Call locvar.setfloatsize(maxfloat)
        End If
        maxstring = EngineObj.progdata.code(idx + 3) ' int value of total params to pass
        If (maxstring > locvar.stringvarbsindex) Then
            Call locvar.setstringsize(maxstring)
        End If
        tmppos = curprog.getcodeinc
        locvar.codepos = idx

        While 1 = 1
            curval = curprog.getcodeinc
            Select Case curval
                Case 2  'getting a integer value to pass to called function
                    intval = getvalue(curprog, 0)
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setintvarbvalue(intcount, intval)
                    CurFunction = HoldCurFunction
                    intcount = intcount + 1


                Case 19  'getting a single value to pass to called function
                    fltval = getfloatvalue(curprog, 0)
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setfloatvarbvalue(floatcount, fltval)
                    CurFunction = HoldCurFunction
                    floatcount = floatcount + 1

                Case 23 ' getting a string value to pass to called function
                    strval = getstringvalue(curprog, 0)
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setstringvarbvalue(stringcount, strval)
                    CurFunction = HoldCurFunction
                    stringcount = stringcount + 1

                Case Else
                    Exit While

            End Select
        End While


        locvar.Passedfloats = floatcount
        locvar.Passedints = intcount
        locvar.Passedstrings = stringcount

        HoldCurFunction = CurFunction
        CurFunction = idx
        Call runmain(locvar, 0)
        CurFunction = HoldCurFunction
        ' The result is evaluated as an integer operand at the callee's final position.
        retval = getvalue(locvar, 0)
        curprog.codepos = tmppos
        Return (retval)

    End Function

    Public Function runcallfloatfunc(ByVal curprog As EngineObj.progdef) As Single
        Dim idx As Integer
        Dim locvar As EngineObj.progdef
        Dim intval As Integer
        Dim fltval As Single
        Dim strval As String
        Dim curval As Integer
        Dim intcount As Integer
        Dim floatcount As Integer
        Dim stringcount As Integer
        Dim maxint As Integer
        Dim maxfloat As Integer
        Dim maxstring As Integer
        Dim retval As Single
        Dim HoldCurFunction As Integer
        Dim tmppos As Integer

        locvar = New EngineObj.progdef
        intcount = 0
        stringcount = 0
        floatcount = 0
        idx = curprog.getcodeinc
        maxint = EngineObj.progdata.code(idx + 1) ' int value of total params to pass
        If (maxint > locvar.intvarbsindex) Then
            Call locvar.setintsize(maxint)
        End If
        maxfloat = EngineObj.progdata.code(idx + 2) ' int value of total params to pass
        If (maxfloat > locvar.floatvarbsindex) Then
            Call locvar.setfloatsize(maxfloat)
        End If
        maxstring = EngineObj.progdata.code(idx + 3) ' int value of total params to pass
        If (maxstring > locvar.stringvarbsindex) Then
            Call locvar.setstringsize(maxstring)
        End If
        tmppos = curprog.getcodeinc
        locvar.codepos = idx

        While 1 = 1
            curval = curprog.getcodeinc
            Select Case curval
                Case 2  'getting a integer value to pass to called function
                    intval = getvalue(curprog, 0)
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setintvarbvalue(intcount, intval)
                    CurFunction = HoldCurFunction
                    intcount = intcount + 1


                Case 19  'getting a single value to pass to called function
                    fltval = getfloatvalue(curprog, 0)
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setfloatvarbvalue(floatcount, fltval)
                    CurFunction = HoldCurFunction
                    floatcount = floatcount + 1

                Case 23 ' getting a string value to pass to called function
                    strval = getstringvalue(curprog, 0)
                    HoldCurFunction = CurFunction
                    CurFunction = idx
                    locvar.setstringvarbvalue(stringcount, strval)
                    CurFunction = HoldCurFunction
                    stringcount = stringcount + 1

                Case Else
                    Exit While

            End Select

        End While
        locvar.Passedfloats = floatcount
        locvar.Passedints = intcount
        locvar.Passedstrings = stringcount
        HoldCurFunction = CurFunction
        CurFunction = idx
        Call runmain(locvar, 0)
        CurFunction = HoldCurFunction
        ' getfloatvalue reads the result as a Single from the callee's final position; the
        ' argument passing above is identical to runcallintfunc.
        retval = getfloatvalue(locvar, 0)
        curprog.codepos = tmppos
        Return retval

    End Function

End Module

' Executes the call, conditional and counted-loop instructions of a bytecode interpreter. Each
' handler reads its operands from the current program's code stream in order and leaves codepos
' wherever execution should resume. A string-function call builds a fresh progdef for the callee,
' copies typed arguments into it, runs it through runmain and then reads the return string from
' it. The three IF handlers share one clause format and jump to stored true or false positions.
' FOR and NEXT share one operand layout, and both finish in procrunfor or procrunffor.
Imports System.Math



Partial Module Engine

    ''' <summary>
    ''' Calls a compiled function and returns its string result. The caller's code holds the
    ''' callee's code position, then a return position, then a tagged argument list. The callee's
    ''' int, float and string variable counts sit at offsets 1, 2 and 3 past its position in
    ''' progdata.code.
    ''' </summary>
    Public Function runcallstringfunc(ByVal curprog As progdef) As String
        '0, Function
        Dim sub1args As Integer

        Dim temppos As Integer
        Dim curdatatype As Integer
        Dim TempProg As New progdef

        Dim intcount As Integer = 0
        Dim floatcount As Integer = 0
        Dim stringcount As Integer = 0
        Dim ti As Integer

        Dim tempval1 As Integer
        Dim tempfval1 As Single
        Dim tempsval1 As String

        sub1args = curprog.getcodeinc

        ' Example: if sub1args is 40, the counts come from progdata.code(41), (42) and (43).
        Dim intvarbcount As Integer = progdata.code(sub1args + 1)
        Dim floatvarbcount As Integer = progdata.code(sub1args + 2)
        Dim stringvarbcount As Integer = progdata.code(sub1args + 3)

        ' The variable arrays are grown only when the callee needs more slots than the fresh
        ' progdef already has.
        If intvarbcount > TempProg.intvarbsindex Then
            TempProg.setintsize(intvarbcount)
        End If
        If floatvarbcount > TempProg.floatvarbsindex Then
            TempProg.setfloatsize(floatvarbcount)
        End If
        If stringvarbcount > TempProg.stringvarbsindex Then
            TempProg.setstringsize(stringvarbcount)
        End If

        ' The caller resumes here once the call is done, so the argument list and its end tag
        ' never need skipping afterwards.
        temppos = curprog.getcodeinc

        TempProg.codepos = sub1args

        ' Each argument is a type tag followed by an expression: 2 for Integer, 19 for Single and
        ' 23 for String. Each type fills the callee's variables of that type in order from index
        ' 0, so passing (int, string, int) sets int variables 0 and 1 and string variable 0. Any
        ' other tag ends the list.
        Do
            curdatatype = curprog.getcodeinc()
            Select Case curdatatype
                Case 2
                    ' The argument is evaluated before CurFunction is switched, so it reads the
                    ' caller's context. The switch only surrounds the store into TempProg.
                    tempval1 = getvalue(curprog, 0)
                    ti = CurFunction
                    CurFunction = sub1args
                    TempProg.setintvarbvalue(intcount, tempval1)
                    CurFunction = ti
                    intcount += 1
                Case 19
                    tempfval1 = getfloatvalue(curprog, 0)
                    ti = CurFunction
                    CurFunction = sub1args
                    TempProg.setfloatvarbvalue(floatcount, tempfval1)
                    CurFunction = ti
                    floatcount += 1
                Case 23
                    tempsval1 = getstringvalue(curprog, 0)
                    ti = CurFunction
                    CurFunction = sub1args
                    TempProg.setstringvarbvalue(stringcount, tempsval1)
                    CurFunction = ti
                    stringcount += 1
                Case Else
                    Exit Do
            End Select
        Loop

        ' These counts record how many of the callee's variables were filled from arguments.
        TempProg.Passedfloats = floatcount
        TempProg.Passedints = intcount
        TempProg.Passedstrings = stringcount

        ' CurFunction names the callee for the whole run and is put back afterwards, so nested
        ' calls each restore their caller's value.
        ti = CurFunction
        CurFunction = sub1args
        runmain(TempProg, 0)
        CurFunction = ti


        Dim temp As String

        ' The return value is read as a string expression from TempProg, at wherever runmain left
        ' its code position.
        temp = getstringvalue(TempProg, 0)

        curprog.codepos = temppos

        runcallstringfunc = temp
    End Function



    ''' <summary>
    ''' Evaluates a chain of string comparison clauses and sets codepos for the branch. The operands
    ''' are the true position, the false position, then clauses each made of a left expression, an
    ''' operator, a right expression and a connector.
    ''' </summary>
    Public Sub runsif(ByVal curprog As progdef)
        'idle, stayawake
        Dim tmode As Integer
        Dim stempval1 As String
        Dim stempval2 As String

        Dim truepos, falsepos As Integer

        truepos = curprog.getcodeinc
        falsepos = curprog.getcodeinc

        Do
            stempval1 = getstringvalue(curprog, 0)
            tmode = curprog.getcodeinc
            stempval2 = getstringvalue(curprog, 0)
            ' The connector decides what each result does. On true, 0 ends the chain with codepos
            ' just after it, 1 jumps to truepos and any other value evaluates the next clause. On
            ' false, 0 jumps to falsepos, 1 evaluates the next clause and any other value jumps to
            ' falsepos. So 1 behaves like OR and other nonzero values like AND.
            Dim mode As Integer = curprog.getcodeinc
            ' Operators are 0 equal, 1 less, 2 greater, 3 not equal, 4 less or equal and 5 greater
            ' or equal. Any other operator matches no case and counts as true. Visual Basic string
            ' comparison applies, subject to the Option Compare setting.
            Select Case tmode
                Case 0
                    If stempval1 = stempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 1
                    If stempval1 < stempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 2
                    If stempval1 > stempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 3
                    If stempval1 <> stempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 4
                    If stempval1 <= stempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 5
                    If stempval1 >= stempval2 Then
                    Else
                        GoTo toend
                    End If
            End Select

            'true
            If mode = 0 Then
                Exit Do
            ElseIf mode = 1 Then
                curprog.codepos = truepos
                Exit Do
            Else
                Continue Do
            End If

' Example with clause A (connector 1) then clause B (connector 0): A true jumps to truepos. A
' false tries B, which falls through past the chain if true or jumps to falsepos if false.
toend:          'false
            If mode = 0 Then
                curprog.codepos = falsepos
                Exit Do
            ElseIf mode = 1 Then
                Continue Do
            Else
                curprog.codepos = falsepos
                Exit Do
            End If

        Loop
    End Sub



    ''' <summary>
    ''' Uses the same clause format and branching as runsif, comparing Single values; equality is
    ''' tested exactly.
    ''' </summary>
    Public Sub runfif(ByVal curprog As progdef)
        'idle, stayawake
        Dim tmode As Integer
        Dim tempfval1 As Single
        Dim tempfval2 As Single

        Dim truepos, falsepos As Integer

        truepos = curprog.getcodeinc
        falsepos = curprog.getcodeinc

        Do
            tempfval1 = getfloatvalue(curprog, 0)
            tmode = curprog.getcodeinc
            tempfval2 = getfloatvalue(curprog, 0)
            Dim mode As Integer = curprog.getcodeinc
            Select Case tmode
                Case 0
                    If tempfval1 = tempfval2 Then
                    Else
                        GoTo toend
                    End If
                Case 1
                    If tempfval1 < tempfval2 Then
                    Else
                        GoTo toend
                    End If
                Case 2
                    If tempfval1 > tempfval2 Then
                    Else
                        GoTo toend
                    End If
                Case 3
                    If tempfval1 <> tempfval2 Then
                    Else
                        GoTo toend
                    End If
                Case 4
                    If tempfval1 <= tempfval2 Then
                    Else
                        GoTo toend
                    End If
                Case 5
                    If tempfval1 >= tempfval2 Then
                    Else
                        GoTo toend
                    End If
            End Select

            'true
            If mode = 0 Then
                Exit Do
            ElseIf mode = 1 Then
                curprog.codepos = truepos
                Exit Do
            Else
                Continue Do
            End If

toend:          'false
            If mode = 0 Then
                curprog.codepos = falsepos
                Exit Do
            ElseIf mode = 1 Then
                Continue Do
            Else
                curprog.codepos = falsepos
                Exit Do
            End If

        Loop

    End Sub
    ''' <summary>
    ''' Uses the same clause format and branching as runsif, comparing Integer values from getvalue.
    ''' </summary>
    Public Sub runif(ByVal curprog As progdef)
        'idle, stayawake
        Dim tmode As Integer
        Dim tempval1 As Integer
        Dim tempval2 As Integer

        Dim truepos, falsepos As Integer

        truepos = curprog.getcodeinc
        falsepos = curprog.getcodeinc

        Do
            tempval1 = getvalue(curprog, 0)
            tmode = curprog.getcodeinc
            tempval2 = getvalue(curprog, 0)
            Dim mode As Integer = curprog.getcodeinc
            Select Case tmode
                Case 0
                    If tempval1 = tempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 1
                    If tempval1 < tempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 2
                    If tempval1 > tempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 3
                    If tempval1 <> tempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 4
                    If tempval1 <= tempval2 Then
                    Else
                        GoTo toend
                    End If
                Case 5
                    If tempval1 >= tempval2 Then
                    Else
                        GoTo toend
                    End If
            End Select

            'true
            If mode = 0 Then
                Exit Do
            ElseIf mode = 1 Then
                curprog.codepos = truepos
                Exit Do
            Else
                Continue Do
            End If

toend:          'false
            If mode = 0 Then
                curprog.codepos = falsepos
                Exit Do
            ElseIf mode = 1 Then
                Continue Do
            Else
                curprog.codepos = falsepos
                Exit Do
            End If

        Loop

    End Sub


    ''' <summary>
    ''' Evaluates the start expression, stores it in the loop variable, then runs the first limit
    ''' test without stepping.
    ''' </summary>
    Public Sub runffor(ByVal curprog As progdef)
        'varName, start, to, step, countdown

        Dim tempfval1 As Single
        Dim varbindex As Integer

        tempfval1 = getfloatvalue(curprog, 0)

        varbindex = curprog.getcodeinc
        curprog.setfloatvarbvalue(varbindex, tempfval1)

        procrunffor(curprog, varbindex, 1)

    End Sub
    ''' <summary>
    ''' The operand is a code position. The value there is read as the loop variable index, and the
    ''' direction flag, limit, step and exit position that procrunffor reads next follow the same
    ''' layout runffor reads after its start expression.
    ''' </summary>
    Public Sub runfnext(ByVal curprog As progdef)
        'varName, to, step, countdown
        Dim varbindex As Integer

        varbindex = curprog.getcodeinc
        curprog.codepos = varbindex
        varbindex = curprog.getcodeinc
        procrunffor(curprog, varbindex, 0)
    End Sub
    ''' <summary>
    ''' Reads the direction flag, limit expression, step expression and exit position. Mode 1 tests
    ''' the current value as it is; mode 0 applies the step first. If the loop continues, codepos
    ''' stays just after the exit position, so the code following these operands runs next; if it
    ''' ends, codepos moves to the exit position.
    ''' </summary>
    Public Sub procrunffor(ByVal curprog As progdef, ByVal varbindex As Integer, Optional ByVal mode As Integer = 1)
        'varName, to, step, countdown
        Dim countdown As Integer
        Dim tempostopfval1, tempoststepfval1, curvalfval1 As Single

        Dim NextStatementPos As Integer

        countdown = curprog.getcodeinc

        tempostopfval1 = getfloatvalue(curprog, 0)
        tempoststepfval1 = getfloatvalue(curprog, 0)

        curvalfval1 = curprog.getfloatvarbvalue(varbindex)

        ' A flag of 1 counts down by subtracting the step and ends below the limit. Any other flag
        ' adds the step and ends above the limit.
        If countdown = 1 Then
        Else
            If mode = 1 Then
            Else
                curvalfval1 = curvalfval1 + tempoststepfval1
                ' A stepped value past the limit is never stored. Example: start 1, limit 3, step
                ' 1 gives 1, 2 and 3; the next step makes 4 > 3, so execution jumps out with the
                ' variable still 3.
                If curvalfval1 > tempostopfval1 Then
                    GoTo stillvalid
                End If
            End If
            NextStatementPos = curprog.getcodeinc
            If curvalfval1 > tempostopfval1 Then
                curprog.codepos = NextStatementPos
                Exit Sub
            Else
                curprog.setfloatvarbvalue(varbindex, curvalfval1)
                Exit Sub
            End If

        End If

        ' Example counting down from 5 to limit 1 with step 2: the body runs for 5, 3 and 1, then
        ' 1 - 2 = -1 is below 1 and the loop ends.
        If mode = 1 Then
        Else
            curvalfval1 = curvalfval1 - tempoststepfval1
            If curvalfval1 < tempostopfval1 Then
                GoTo stillvalid
            End If
        End If
        NextStatementPos = curprog.getcodeinc
        If curvalfval1 < tempostopfval1 Then
            curprog.codepos = NextStatementPos
            Exit Sub
        Else
            curprog.setfloatvarbvalue(varbindex, curvalfval1)
            Exit Sub
        End If

' Reached only when a stepped value has passed the limit; it reads the exit position and jumps
' there.
stillvalid:
        NextStatementPos = curprog.getcodeinc
        curprog.codepos = NextStatementPos
    End Sub

    ''' <summary>
    ''' Integer counterpart of runffor, with the same operand order.
    ''' </summary>
    Public Sub runfor(ByVal curprog As progdef)
        'varName, start, to, step, countdown
        Dim tempval1 As Integer
        Dim varbindex As Integer

        tempval1 = getvalue(curprog, 0)

        varbindex = curprog.getcodeinc
        curprog.setintvarbvalue(varbindex, tempval1)

        procrunfor(curprog, varbindex, 1)

    End Sub
    ''' <summary>
    ''' Integer counterpart of runfnext.
    ''' </summary>
    Public Sub runnext(ByVal curprog As progdef)
        'varName, to, step, countdown
        Dim varbindex As Integer

        varbindex = curprog.getcodeinc
        curprog.codepos = varbindex
        varbindex = curprog.getcodeinc
        procrunfor(curprog, varbindex, 0)
    End Sub
    ''' <summary>
    ''' Works the same way as procrunffor, using Integer values from getvalue. If an upward loop
    ''' starts from 5 with limit 3, the first test finds 5 &gt; 3 and skips the body entirely.
    ''' </summary>
    Public Sub procrunfor(ByVal curprog As progdef, ByVal varbindex As Integer, Optional ByVal mode As Integer = 1)
        'varName, to, step, countdown
        Dim countdown As Integer
        Dim tempostopval1, tempoststepval1, curvalval1 As Integer

        Dim NextStatementPos As Integer

        countdown = curprog.getcodeinc

        tempostopval1 = getvalue(curprog, 0)
        tempoststepval1 = getvalue(curprog, 0)
        curvalval1 = curprog.getintvarbvalue(varbindex)

        If countdown = 1 Then
        Else
            If mode = 1 Then
            Else
                curvalval1 = curvalval1 + tempoststepval1
                If curvalval1 > tempostopval1 Then
                    GoTo stillvalid
                End If
            End If
            NextStatementPos = curprog.getcodeinc
            If curvalval1 > tempostopval1 Then
                curprog.codepos = NextStatementPos
                Exit Sub
            Else
                curprog.setintvarbvalue(varbindex, curvalval1)
                Exit Sub
            End If

        End If

        If mode = 1 Then
        Else
            curvalval1 = curvalval1 - tempoststepval1
            If curvalval1 < tempostopval1 Then
                GoTo stillvalid
            End If
        End If
        NextStatementPos = curprog.getcodeinc
        If curvalval1 < tempostopval1 Then
            curprog.codepos = NextStatementPos
            Exit Sub
        Else
            curprog.setintvarbvalue(varbindex, curvalval1)
            Exit Sub
        End If

stillvalid:
        NextStatementPos = curprog.getcodeinc
        curprog.codepos = NextStatementPos
    End Sub

    ''' <summary>
    ''' Only the low eight bits of tkey are passed on, so &amp;H141 queries key &amp;H41. The raw
    ''' state value is returned.
    ''' </summary>
    Public Function runkeystate(ByVal tkey As Integer) As Integer
        Dim vkey As Integer = (tkey And &HFF)
        runkeystate = gi.GetKeyState(vkey)
    End Function

    Public Function runkeydown(ByVal tkey As Integer) As Integer

        Dim vkey As Integer = (tkey And &HFF)
        ' Only a state above 1 reports 1; a state of exactly 1 reports 0.
        If gi.GetKeyState(vkey) > 1 Then '0 = no, 1 = pressed, 3  = pressed, released, pressed
            runkeydown = 1
        Else
            runkeydown = 0
        End If

    End Function

End Module

' Implements script operations that act on an EngineObj.progdef: incrementing and decrementing
' typed variables, setting and testing bits, splitting a float into bytes, interval timers,
' setting the system date, and serial-port commands on SerialIO ports 1 to 5. Each routine takes
' its operands from the program stream in a fixed order, so that order is the command's encoding.
' getcodeinc supplies raw codes such as type codes, variable slots and jump targets, and getvalue,
' getstringvalue and getfloatvalue supply operand values. Variable kinds are chosen by a type
' code: 1 integer, 2 float, 3 string. Serial commands are dispatched by codes 500 to 522, through
' doruncom as statements and through runcomS or runcomI as expressions. The packet readers keep
' their progress in script variables and steer execution by rewriting curprog.codepos.
Option Strict Off
Option Explicit On
Imports System.Math
Imports System
Partial Module Engine
    ''' <summary>
    ''' Reads one float operand and then four (type, slot) pairs, writes the float's four bytes in
    ''' BitConverter's machine byte order to those targets, and returns the float unchanged. Types
    ''' 1, 2 and 3 store the byte as an integer, a float or its decimal text. Any other type skips
    ''' that target, but its pair has already been read, so operand positions stay aligned. Example:
    ''' 1.0F on a little-endian machine gives bytes 0, 0, 128, 63, so a type-3 fourth target
    ''' receives "63".
    ''' </summary>
    Function runfromfloat(ByVal curprog As EngineObj.progdef) As Single
        Dim vals() As Byte
        Dim t As Single
        Dim v1type As Integer
        Dim v1loc As Integer
        Dim v2type As Integer
        Dim v2loc As Integer
        Dim v3type As Integer
        Dim v3loc As Integer
        Dim v4type As Integer
        Dim v4loc As Integer
        ' The float operand comes before the eight raw codes, so the script must encode it first.
        t = getfloatvalue(curprog, 0)
        v1type = curprog.getcodeinc()
        v1loc = curprog.getcodeinc()
        v2type = curprog.getcodeinc()
        v2loc = curprog.getcodeinc()
        v3type = curprog.getcodeinc()
        v3loc = curprog.getcodeinc()
        v4type = curprog.getcodeinc()
        v4loc = curprog.getcodeinc()
        ' GetBytes always yields four bytes for a Single, so indexes 0 to 3 below are in range.
        vals = System.BitConverter.GetBytes(t)
        Select Case v1type
            Case 1 : curprog.setintvarbvalue(v1loc, vals(0))
            Case 2 : curprog.setfloatvarbvalue(v1loc, vals(0))
            Case 3 : curprog.setstringvarbvalue(v1loc, vals(0).ToString)
        End Select
        Select Case v2type
            Case 1 : curprog.setintvarbvalue(v2loc, vals(1))
            Case 2 : curprog.setfloatvarbvalue(v2loc, vals(1))
            Case 3 : curprog.setstringvarbvalue(v2loc, vals(1).ToString)
        End Select
        Select Case v3type
            Case 1 : curprog.setintvarbvalue(v3loc, vals(2))
            Case 2 : curprog.setfloatvarbvalue(v3loc, vals(2))
            Case 3 : curprog.setstringvarbvalue(v3loc, vals(2).ToString)
        End Select
        Select Case v4type
            Case 1 : curprog.setintvarbvalue(v4loc, vals(3))
            Case 2 : curprog.setfloatvarbvalue(v4loc, vals(3))
            Case 3 : curprog.setstringvarbvalue(v4loc, vals(3).ToString)
        End Select
        Return t
    End Function
    Function runinc(ByVal curprog As EngineObj.progdef) As Integer 'increases an intvarb.
        Dim vartype As Integer
        Dim varloc As Integer
        Dim t As Integer
        Dim s As Single
        Dim d As Double
        Dim ds As String
        vartype = curprog.getcodeinc()
        varloc = curprog.getcodeinc()
        Select Case vartype
            Case 1 : t = curprog.getintvarbvalue(varloc) : t += 1 : curprog.setintvarbvalue(varloc, t) : runinc = t
            ' Convert.ToInt32 rounds half to even (2.5 gives 2).
            Case 2 : s = curprog.getfloatvarbvalue(varloc) : s += 1 : curprog.setfloatvarbvalue(varloc, s) : Return Convert.ToInt32(s)
            Case 3 : ds = curprog.getstringvarbvalue(varloc) : d = Convert.ToDouble(ds) : d += 1 : ds = d.ToString : curprog.setstringvarbvalue(varloc, ds) : Return Convert.ToInt32(d)
        End Select
    End Function
    ''' <summary>
    ''' Same increment as runinc, but the result is a Single. Type 1 converts the new integer, and
    ''' type 3 parses the text it has just written back, so a stored "9" returns 10.0. An unknown
    ''' type returns 0.
    ''' </summary>
    Function runincF(ByVal curprog As EngineObj.progdef) As Single 'increases an intvarb.
        Dim vartype As Integer
        Dim varloc As Integer
        Dim t As Integer
        Dim s As Single
        Dim d As Double
        Dim ds As String
        vartype = curprog.getcodeinc()
        varloc = curprog.getcodeinc()
        Select Case vartype
            Case 1 : t = curprog.getintvarbvalue(varloc) : t += 1 : curprog.setintvarbvalue(varloc, t) : runincF = Convert.ToSingle(t)
            Case 2 : s = curprog.getfloatvarbvalue(varloc) : s += 1 : curprog.setfloatvarbvalue(varloc, s) : Return s
            Case 3 : ds = curprog.getstringvarbvalue(varloc) : d = Convert.ToDouble(ds) : d += 1 : ds = d.ToString : curprog.setstringvarbvalue(varloc, ds) : Return Convert.ToSingle(ds)
        End Select
    End Function
    ''' <summary>
    ''' Increment that returns the new value's text form, so a float of 1.5 is stored as 2.5 and
    ''' returned as its ToString text. An unknown type changes nothing and returns Nothing.
    ''' </summary>
    Function runincS(ByVal curprog As EngineObj.progdef) As String 'increases an intvarb.
        Dim vartype As Integer
        Dim varloc As Integer
        Dim t As Integer
        Dim s As Single
        Dim d As Double
        Dim ds As String
        vartype = curprog.getcodeinc()
        varloc = curprog.getcodeinc()
        Select Case vartype
            Case 1 : t = curprog.getintvarbvalue(varloc) : t += 1 : curprog.setintvarbvalue(varloc, t) : runincS = t.ToString
            Case 2 : s = curprog.getfloatvarbvalue(varloc) : s += 1 : curprog.setfloatvarbvalue(varloc, s) : Return s.ToString
            Case 3 : ds = curprog.getstringvarbvalue(varloc) : d = Convert.ToDouble(ds) : d += 1 : ds = d.ToString : curprog.setstringvarbvalue(varloc, ds) : Return ds
        End Select
    End Function
    ''' <summary>
    ''' Mirror of runinc that subtracts 1. For type 2 the new float is rounded by Convert.ToInt32,
    ''' so 4.7 is stored as 3.7 and returns 4.
    ''' </summary>
    Function rundec(ByVal curprog As EngineObj.progdef) As Integer 'decreases an intvarb.
        Dim vartype As Integer
        Dim varloc As Integer
        Dim t As Integer
        Dim s As Single
        Dim d As Double
        Dim ds As String
        vartype = curprog.getcodeinc()
        varloc = curprog.getcodeinc()
        Select Case vartype
            Case 1 : t = curprog.getintvarbvalue(varloc) : t -= 1 : curprog.setintvarbvalue(varloc, t) : rundec = t
            Case 2 : s = curprog.getfloatvarbvalue(varloc) : s -= 1 : curprog.setfloatvarbvalue(varloc, s) : Return Convert.ToInt32(s)
            Case 3 : ds = curprog.getstringvarbvalue(varloc) : d = Convert.ToDouble(ds) : d -= 1 : ds = d.ToString : curprog.setstringvarbvalue(varloc, ds) : Return Convert.ToInt32(d)
        End Select
    End Function
    ''' <summary>
    ''' Decrement that returns text. For type 3 the returned string is exactly the one written back,
    ''' so "0" becomes "-1".
    ''' </summary>
    Function rundecS(ByVal curprog As EngineObj.progdef) As String 'decreases an intvarb.
        Dim vartype As Integer
        Dim varloc As Integer
        Dim t As Integer
        Dim s As Single
        Dim d As Double
        Dim ds As String
        vartype = curprog.getcodeinc()
        varloc = curprog.getcodeinc()
        Select Case vartype
            Case 1 : t = curprog.getintvarbvalue(varloc) : t -= 1 : curprog.setintvarbvalue(varloc, t) : Return t.ToString
            Case 2 : s = curprog.getfloatvarbvalue(varloc) : s -= 1 : curprog.setfloatvarbvalue(varloc, s) : Return s.ToString
            Case 3 : ds = curprog.getstringvarbvalue(varloc) : d = Convert.ToDouble(ds) : d -= 1 : ds = d.ToString : curprog.setstringvarbvalue(varloc, ds) : Return ds
        End Select
    End Function
    ''' <summary>
    ''' Decrement that returns a Single. Type 3 re-parses the string it wrote, so "1.25" is stored
    ''' as "0.25" and returns 0.25.
    ''' </summary>
    Function rundecF(ByVal curprog As EngineObj.progdef) As Single 'decreases an intvarb.
        Dim vartype As Integer
        Dim varloc As Integer
        Dim t As Integer
        Dim s As Single
        Dim d As Double
        Dim ds As String
        vartype = curprog.getcodeinc()
        varloc = curprog.getcodeinc()
        Select Case vartype
            Case 1 : t = curprog.getintvarbvalue(varloc) : t -= 1 : curprog.setintvarbvalue(varloc, t) : rundecF = Convert.ToSingle(t)
            Case 2 : s = curprog.getfloatvarbvalue(varloc) : s -= 1 : curprog.setfloatvarbvalue(varloc, s) : Return s
            Case 3 : ds = curprog.getstringvarbvalue(varloc) : d = Convert.ToDouble(ds) : d -= 1 : ds = d.ToString : curprog.setstringvarbvalue(varloc, ds) : Return Convert.ToSingle(ds)
        End Select
    End Function
    ''' <summary>
    ''' Sets or clears one bit chosen by the position operand. Mode 0 reads a raw variable slot,
    ''' edits that integer variable in place and returns 0. Any other mode works on an operand
    ''' value, stores nothing and returns the edited value. Example: value 5, position 1 and flag 1
    ''' give 5 Or 2 = 7.
    ''' </summary>
    Function runbitset(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As Integer 'set a bit in an integer call with setbit(variable,biti,1-0)
        'this sets/clears a bit according to the second command if the second is non zero then it sets it to 1
        Dim varloc As Integer
        Dim theint As Integer
        Dim bitpos As Integer
        Dim fd As Integer
        Dim shiftint As Integer
        If mode = 0 Then
            varloc = curprog.getcodeinc()
            theint = curprog.getintvarbvalue(varloc)
            bitpos = getvalue(curprog, 0)
            fd = getvalue(curprog, 0)
            ' The clamp keeps 2 ^ bitpos within CInt's range, so positions 31 and above all act on
            ' bit 30, whose mask is 1073741824.
            If bitpos > 30 Then bitpos = 30
            shiftint = CInt(2 ^ bitpos)
            If fd = 0 Then
                ' Only the one bit is cleared: -1 with bit 0 cleared gives -2.
                theint = theint And (Not shiftint) 'this clears a bit
            Else
                theint = theint Or shiftint
            End If
            curprog.setintvarbvalue(varloc, theint)
        Else
            theint = getvalue(curprog, 0)
            bitpos = getvalue(curprog, 0)
            fd = getvalue(curprog, 0)
            If bitpos > 30 Then bitpos = 30
            shiftint = CInt(2 ^ bitpos)
            If fd = 0 Then
                theint = theint And (Not shiftint) 'this clears a bit
            Else
                theint = theint Or shiftint
            End If
            runbitset = theint
        End If
    End Function
    ''' <summary>
    ''' Treats consecutive integer variables starting at the given slot as an array of 8-bit
    ''' elements, and returns 1 if the addressed bit is set or 0 if not. The position is split into
    ''' an element offset (bitpos \ 8) and a bit within it. For example, bit 13 reads element
    ''' varloc+1 and tests mask 32. For non-negative positions only bits 0 to 7 of any element are
    ''' reached this way.
    ''' </summary>
    Function runreadbit(ByVal curprog As EngineObj.progdef) As Integer 'read a bit in an array, the parameter can refer to any bit in the array
        Dim varloc As Integer
        Dim bitpos As Integer
        Dim bytepos As Integer
        Dim bitinbyte As Integer
        Dim shiftint As Integer
        Dim intervar As Integer
        Dim res As Integer
        varloc = curprog.getcodeinc()
        bitpos = getvalue(curprog, 0)
        bytepos = bitpos \ 8
        bitinbyte = bitpos - bytepos * 8
        intervar = curprog.getintvarbvalue(varloc + bytepos)
        shiftint = CInt(2 ^ bitinbyte)
        res = intervar And shiftint   'this reads a bit
        ' A test of res > 0 suffices because every mask from 1 to 128 is positive.
        If res > 0 Then
            runreadbit = 1
        Else
            runreadbit = 0
        End If
    End Function
    ''' <summary>
    ''' Uses the same element addressing as runreadbit. It sets the bit when the value operand is
    ''' nonzero and clears it when the operand is 0, then stores the element back and returns its
    ''' new value. The element is read before the value operand is evaluated.
    ''' </summary>
    Function runwritebit(ByVal curprog As EngineObj.progdef) As Integer 'write a bit in an array, the parameter can refer to any bit in the array
        Dim varloc As Integer
        Dim bitpos As Integer
        Dim bytepos As Integer
        Dim bitinbyte As Integer
        Dim shiftint As Integer
        Dim intervar As Integer
        Dim newval As Integer
        varloc = curprog.getcodeinc()
        bitpos = getvalue(curprog, 0)
        bytepos = bitpos \ 8
        bitinbyte = bitpos - bytepos * 8
        intervar = curprog.getintvarbvalue(varloc + bytepos)
        newval = getvalue(curprog, 0)
        shiftint = CInt(2 ^ bitinbyte)
        If newval = 0 Then
            ' The mask is 255 with the target bit removed, so bit 2 gives 251. The cleared result
            ' therefore keeps only the low eight bits of the element.
            intervar = intervar And (shiftint Xor 255)          'this clears a bit
        Else
            intervar = intervar Or shiftint
        End If
        curprog.setintvarbvalue(varloc + bytepos, intervar)
        runwritebit = intervar
    End Function
    'system functions
    Sub runkeyunreg(ByVal curprog As EngineObj.progdef)
        Dim keytoun As Integer
        keytoun = getvalue(curprog, 0)
        gi.KeyUnReg(keytoun)
    End Sub
    ''' <summary>
    ''' Replaces only the month, day and year of the system time. GetSystemTime first fills newtime,
    ''' so the time of day and the other fields keep their current values. Operands are read in the
    ''' order month, day, year.
    ''' </summary>
    Sub runsetdate(ByVal curprog As EngineObj.progdef)
        Dim month1 As Integer
        Dim day1 As Integer
        Dim year1 As Integer
        Dim newtime As SYSTEMTIME
        newtime = New SYSTEMTIME
        GetSystemTime(newtime)
        month1 = getvalue(curprog, 0)
        day1 = getvalue(curprog, 0)
        year1 = getvalue(curprog, 0)
        ' Convert.ToUInt16 throws for values below 0 or above 65535. The empty Catch then skips
        ' SetSystemTime, so the clock is left untouched.
        Try
            newtime.wMonth = Convert.ToUInt16(month1)
            newtime.wDay = Convert.ToUInt16(day1)
            newtime.wYear = Convert.ToUInt16(year1)
            SetSystemTime(newtime)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Port numbers are clamped to 1 to 5, so 0 acts on port 1 and 9 on port 5. PortOpen is set
    ''' False in both branches. The result is 0 (False) when gethandle returned -1 and 1 otherwise.
    ''' </summary>
    Function runcomclose(ByVal curprog As EngineObj.progdef) As Integer
        Dim portno As Integer
        Dim success As Integer
        portno = getvalue(curprog, 0)
        If portno < 1 Then portno = 1
        If portno > 5 Then portno = 5
        If SerialIO(portno).gethandle() = -1 Then
            SerialIO(portno).PortOpen = False
            success = False
        Else
            SerialIO(portno).PortOpen = False
            success = 1
        End If
        Return success
    End Function
    ''' <summary>
    ''' The string operand is read even when gethandle returns -1, which keeps the code position
    ''' past it. Only a port with a handle gets the Output call and a result of 1.
    ''' </summary>
    Function runcomoutput(ByVal curprog As EngineObj.progdef) As Integer
        Dim portno As Integer
        Dim success As Integer
        Dim outstring As String
        portno = getvalue(curprog, 0)
        If portno < 1 Then portno = 1
        If portno > 5 Then portno = 5
        outstring = getstringvalue(curprog, 0)
        If SerialIO(portno).gethandle() = -1 Then
            success = False
        Else
            SerialIO(portno).Output(outstring)
            success = 1
        End If
        Return success
    End Function
    ''' <summary>
    ''' Receives a length-prefixed packet into script variables. The integer at lengthloc counts the
    ''' bytes stored so far, and the bytes go to lengthloc+1 onward; the first byte is the packet
    ''' length, counting itself. A negative count starts a new packet by resetting the count to 0.
    ''' Nothing else resets it, so the script must set it below zero before each packet. Bytes are
    ''' drained in a loop until the count equals the length byte, so a length of 3 completes after
    ''' three bytes, and execution then continues after the operands.
    ''' </summary>
    Function runcomgetvpacket(ByVal curprog As EngineObj.progdef) As Integer    'this gets a string with a preceeding length
        Dim startpp As Integer
        Dim retrytime As Integer
        Dim chartoget As Integer
        Dim bufferinc As Integer
        Dim lengthloc As Integer
        Dim currchar As Integer
        Dim headinc As Integer
        Dim tomatch As Integer
        Dim varline As Integer
        Dim srcport As Integer         'leftout until com string stuff is sorted
        srcport = getvalue(curprog, 0)
        If srcport < 1 Then srcport = 1
        If srcport > 5 Then srcport = 5
        ' startpp and retrytime are raw code positions used as jump targets. chartoget is a
        ' timeout in rungettics units.
        startpp = curprog.getcodeinc()
        retrytime = curprog.getcodeinc()
        chartoget = getvalue(curprog, 0)
        tomatch = curprog.getcodeinc()
        lengthloc = curprog.getcodeinc()
        bufferinc = curprog.getintvarbvalue(lengthloc)
        If bufferinc < 0 Then
            bufferinc = 0
            curprog.setintvarbvalue(lengthloc, bufferinc)
            ' Stamping at reset starts the timeout window even before the first byte arrives.
            SerialIO(srcport).packetstarttics = rungettics(curprog)
        End If
        Do
            currchar = SerialIO(srcport).getbyte
            ' When no byte is waiting, a timeout of 0 jumps back to startpp to poll again.
            ' Otherwise the time since the last stamp decides the jump: retrytime once chartoget
            ' tics have passed, startpp before that.
            If currchar = -1 Then
                If chartoget = 0 Then
                    curprog.codepos = startpp : Exit Do
                Else
                    If rungettics(curprog) - SerialIO(srcport).packetstarttics >= chartoget Then
                        curprog.codepos = retrytime : Exit Do
                    End If
                    curprog.codepos = startpp
                    Exit Do
                End If
            End If
            ' Restamping on every byte makes the timeout measure the silence between bytes, not
            ' the whole packet.
            SerialIO(srcport).packetstarttics = rungettics(curprog)
            varline = lengthloc + bufferinc + 1
            curprog.setintvarbvalue(varline, currchar)
            ' varline is 1 only when lengthloc is 0 and this is the first byte. The length is then
            ' taken from currchar, the same value just written to slot 1.
            If varline = 1 Then
                headinc = currchar
            Else
                headinc = curprog.getintvarbvalue(lengthloc + 1)
            End If
            ' The count is saved after every byte, so a packet cut short by an empty buffer
            ' resumes at the right slot on the next pass.
            bufferinc = bufferinc + 1
            curprog.setintvarbvalue(lengthloc, bufferinc)
            If headinc = bufferinc Then Exit Do
        Loop
    End Function
    ''' <summary>
    ''' Uses the same length-prefixed reception as runcomgetvpacket, with one more operand, matchto,
    ''' read after lengthloc and compared with the packet's second byte once the packet is complete.
    ''' A rejected packet leaves the count at -1, so the next call starts afresh without help from
    ''' the script. An accepted packet leaves the count equal to the length.
    ''' </summary>
    Function runcomgetidpacket(ByVal curprog As EngineObj.progdef) As Integer    'this gets a string with a preceeding length
        Dim startpp As Integer
        Dim retrytime As Integer
        Dim chartoget As Integer
        Dim bufferinc As Integer
        Dim lengthloc As Integer
        Dim currchar As Integer
        Dim headinc As Integer
        Dim tomatch As Integer
        Dim varline As Integer
        Dim matchto As Integer
        Dim matchstar As Integer
        Dim srcport As Integer         'leftout until com string stuff is sorted
        srcport = getvalue(curprog, 0)
        If srcport < 1 Then srcport = 1
        If srcport > 5 Then srcport = 5
        startpp = curprog.getcodeinc()
        retrytime = curprog.getcodeinc()
        chartoget = getvalue(curprog, 0)
        tomatch = curprog.getcodeinc()
        lengthloc = curprog.getcodeinc()
        bufferinc = curprog.getintvarbvalue(lengthloc)
        ' matchto is read on every call, including calls that jump away for lack of data, so the
        ' operand is always consumed.
        matchto = getvalue(curprog, 0)
        If bufferinc < 0 Then
            bufferinc = 0
            curprog.setintvarbvalue(lengthloc, bufferinc)
            SerialIO(srcport).packetstarttics = rungettics(curprog)
        End If
        Do
            currchar = SerialIO(srcport).getbyte
            If currchar = -1 Then
                If chartoget = 0 Then
                    curprog.codepos = startpp : Exit Do
                Else
                    If rungettics(curprog) - SerialIO(srcport).packetstarttics >= chartoget Then
                        curprog.codepos = retrytime : Exit Do
                    End If
                    curprog.codepos = startpp
                    Exit Do
                End If
            End If
            SerialIO(srcport).packetstarttics = rungettics(curprog)
            varline = lengthloc + bufferinc + 1
            curprog.setintvarbvalue(varline, currchar)
            If varline = 1 Then
                headinc = currchar
            Else
                headinc = curprog.getintvarbvalue(lengthloc + 1)
            End If
            bufferinc = bufferinc + 1
            curprog.setintvarbvalue(lengthloc, bufferinc)
            ' When the length is reached, the second byte received (at lengthloc+2) must equal
            ' matchto. Otherwise the packet is dropped (length -1) and execution goes back to startpp.
            If headinc = bufferinc Then
                matchstar = curprog.getintvarbvalue(lengthloc + 2)
                If matchto = matchstar Then
                    'matched
                Else
                    curprog.setintvarbvalue(lengthloc, -1)
                    curprog.codepos = startpp
                End If
                Exit Do
            End If
        Loop
    End Function
    ''' <summary>
    ''' Takes at most one byte per call and stores it in a variable chosen from a list of (marker,
    ''' variable) code pairs that follows lengthloc and ends with a 0 marker. The count at lengthloc
    ''' selects the pair: the loop reads pairs 0 through count and keeps the last variable, so a
    ''' count of 1 stores into the second pair's variable. If another pair follows, the count goes
    ''' up and execution jumps to startpp for the next byte. If the next marker is 0, the packet is
    ''' complete, the count is left as it is, and execution continues after the list.
    ''' </summary>
    Function runcomgetpacket(ByVal curprog As EngineObj.progdef) As Integer    'this gets a string with preceeding length bytes
        Dim startpp As Integer
        Dim retrytime As Integer
        Dim chartoget As Integer
        Dim bufferinc As Integer
        Dim lengthloc As Integer
        Dim currchar As Integer
        Dim tomatch As Integer
        Dim marker As Integer
        Dim outputvar As Integer
        Dim bufferinccount As Integer
        Dim srcport As Integer         'leftout until com string stuff is sorted
        srcport = getvalue(curprog, 0)
        If srcport < 1 Then srcport = 1
        If srcport > 5 Then srcport = 5
        startpp = curprog.getcodeinc()
        retrytime = curprog.getcodeinc()
        chartoget = getvalue(curprog, 0)
        tomatch = curprog.getcodeinc()
        lengthloc = curprog.getcodeinc()
        bufferinc = curprog.getintvarbvalue(lengthloc)
        If bufferinc < 0 Then
            bufferinc = 0
            curprog.setintvarbvalue(lengthloc, bufferinc)
            SerialIO(srcport).packetstarttics = rungettics(curprog)
        End If
        ' Only one byte is taken here. The no-data case uses the same timeout rule as the looped
        ' readers but returns before the pair list is read; codepos is overwritten with a jump
        ' target either way.
        currchar = SerialIO(srcport).getbyte
        If currchar = -1 Then
            If chartoget = 0 Then
                curprog.codepos = startpp
            Else
                If rungettics(curprog) - SerialIO(srcport).packetstarttics >= chartoget Then
                    curprog.codepos = retrytime
                Else
                    curprog.codepos = startpp
                End If
            End If
            Exit Function
        End If
        SerialIO(srcport).packetstarttics = rungettics(curprog)
        For bufferinccount = 0 To bufferinc
            marker = curprog.getcodeinc()
            ' A 0 marker before the selected pair means the count has passed the end of the list.
            ' The function returns without storing, so the byte just read is not kept.
            If marker = 0 Then Exit Function
            outputvar = curprog.getcodeinc()
        Next
        ' After the loop, outputvar holds the variable slot of pair number bufferinc.
        curprog.setintvarbvalue(outputvar, currchar)
        marker = curprog.getcodeinc()
        If marker = 0 Then Exit Function
        bufferinc = bufferinc + 1
        curprog.setintvarbvalue(lengthloc, bufferinc)
        ' Jumping to startpp reruns the command from its start, so the pairs after this one are
        ' not read on this pass.
        curprog.codepos = startpp
    End Function
    ''' <summary>
    ''' Any nonzero setting enables DTR and 0 disables it. The setting operand is read even when
    ''' gethandle returns -1.
    ''' </summary>
    Function runcomdtr(ByVal curprog As EngineObj.progdef) As Integer
        Dim portno As Integer
        Dim dtrsetting As Integer
        Dim success As Integer
        portno = getvalue(curprog, 0)
        If portno < 1 Then portno = 1
        If portno > 5 Then portno = 5
        dtrsetting = getvalue(curprog, 0)
        If SerialIO(portno).gethandle() = -1 Then
            success = False
        Else
            If dtrsetting = 0 Then
                SerialIO(portno).DTREnable = False
            Else
                SerialIO(portno).DTREnable = True
            End If
            success = 1
        End If
        Return success
    End Function
    ''' <summary>
    ''' Follows the same pattern as runcomdtr, applied to RTSEnable.
    ''' </summary>
    Function runcomrts(ByVal curprog As EngineObj.progdef) As Integer
        Dim portno As Integer
        Dim rtssetting As Integer
        Dim success As Integer
        portno = getvalue(curprog, 0)
        If portno < 1 Then portno = 1
        If portno > 5 Then portno = 5
        rtssetting = getvalue(curprog, 0)
        If SerialIO(portno).gethandle() = -1 Then
            success = False
        Else
            If rtssetting = 0 Then
                SerialIO(portno).RTSEnable = False
            Else
                SerialIO(portno).RTSEnable = True
            End If
            success = 1
        End If
        Return success
    End Function
    ''' <summary>
    ''' The break length is clamped to 0 to 100 before SendBreak, so -5 becomes 0 and 250 becomes
    ''' 100.
    ''' </summary>
    Function runcombreak(ByVal curprog As EngineObj.progdef) As Integer
        Dim portno As Integer
        Dim brktime As Integer
        Dim success As Integer
        portno = getvalue(curprog, 0)
        If portno < 1 Then portno = 1
        If portno > 5 Then portno = 5
        brktime = getvalue(curprog, 0)
        If brktime < 0 Then brktime = 0
        If brktime > 100 Then brktime = 100
        If SerialIO(portno).gethandle() = -1 Then
            success = False
        Else
            SerialIO(portno).SendBreak(brktime)
            success = 1
        End If
        Return success
    End Function
    ''' <summary>
    ''' Purge is called whether or not gethandle returns -1. Only the result, 0 or 1, depends on the
    ''' handle.
    ''' </summary>
    Function runcompurge(ByVal curprog As EngineObj.progdef) As Integer
        Dim portno As Integer
        Dim success As Integer
        portno = getvalue(curprog, 0)
        If portno < 1 Then portno = 1
        If portno > 5 Then portno = 5
        If SerialIO(portno).gethandle() = -1 Then
            SerialIO(portno).Purge()
            success = False
        Else
            SerialIO(portno).Purge()
            success = 1
        End If
        Return success
    End Function
    ''' <summary>
    ''' With a handle, the operand value is stored in OpenMode and 1 is returned. With gethandle at
    ''' -1, Purge is called instead, the mode operand goes unused, and 0 is returned.
    ''' </summary>
    Function runcomsuspend(ByVal curprog As EngineObj.progdef) As Integer
        Dim portno As Integer
        Dim success As Integer
        Dim sustype As Integer
        portno = getvalue(curprog, 0)
        If portno < 1 Then portno = 1
        If portno > 5 Then portno = 5
        sustype = getvalue(curprog, 0)
        If SerialIO(portno).gethandle() = -1 Then
            SerialIO(portno).Purge()
            success = False
        Else
            SerialIO(portno).OpenMode = sustype
            success = 1
        End If
        Return success
    End Function
    ''' <summary>
    ''' Returns the GetMegaTicks(1) count elapsed since timer srctimer, clamped to 1 to 50, was last
    ''' stamped by doruncleartimer. diff is an Integer, so the Long difference is narrowed. If that
    ''' narrowing throws, the Catch reports -1.
    ''' </summary>
    Function doruntimer(ByVal curprog As EngineObj.progdef) As Long
        Dim srctimer As Integer
        Dim currtime As Long
        Dim currtimer As Long
        Dim diff As Integer
        srctimer = getvalue(curprog, 0)
        If srctimer < 1 Then srctimer = 1
        If srctimer > 50 Then srctimer = 50
        currtime = GetMegaTicks(1)
        currtimer = zeustimers(srctimer)
        Try
            diff = currtime - currtimer
        Catch ex As Exception
            diff = -1
        End Try
        doruntimer = diff
    End Function
    ''' <summary>
    ''' Stamps the clamped timer slot with the current GetMegaTicks(1) value, which doruntimer later
    ''' subtracts. An index of 0 stamps timer 1 and an index of 77 stamps timer 50.
    ''' </summary>
    Function doruncleartimer(ByVal curprog As EngineObj.progdef)
        Dim srctimer As Integer
        srctimer = getvalue(curprog, 0)
        If srctimer < 1 Then srctimer = 1
        If srctimer > 50 Then srctimer = 50
        zeustimers(srctimer) = GetMegaTicks(1)
    End Function
    ''' <summary>
    ''' Statement form of the serial commands. Mode 1 reads no command code and returns
    ''' proccomopen's result; runcomS and runcomI use it for code 500 after reading the code
    ''' themselves. Otherwise one command code is read and routed, the routine's result is
    ''' discarded, and 0 is returned. An unknown code reads no further operands.
    ''' </summary>
    Function doruncom(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As Integer
        Dim srcport As Integer
        Dim baudrate As Integer
        Dim bytessize As Integer
        Dim stopbits As Integer
        Dim pctsize As Integer
        Dim command As Integer
        srcport = 1
        baudrate = 115200
        bytessize = 8
        stopbits = 0
        pctsize = 1
        If mode = 1 Then
            Return proccomopen(curprog, 1)
        End If
        ' After an error, procerror runs. If lasterrorproc is 3 the error is raised again to the
        ' caller; otherwise Resume Next continues at the statement after the one that failed.
        On Error GoTo ErrorHandler
        doruncom = 0
        command = curprog.getcodeinc()
        Select Case command
            Case 500   'open com opencom
                proccomopen(curprog, 0)               ' result
                Exit Function
            Case 501    'close com closecom(portno)    result
                runcomclose(curprog)
                Exit Function
            Case 508
                proccomsettings(curprog)              'sets the buffer size
                Exit Function
            Case 509
                runcomdtr(curprog)
                Exit Function
            Case 510
                runcomrts(curprog)
                Exit Function
            Case 511
                runcomoutput(curprog)
                Exit Function
            Case 512
                runcompurge(curprog)
                Exit Function
            Case 515
                runcomsuspend(curprog)
                Exit Function
            Case 517
                runcomgetpacket(curprog)
                Exit Function
            Case 521
                runcomgetvpacket(curprog)
                Exit Function
            Case 522
                runcomgetidpacket(curprog)
                Exit Function
            Case 520
                runcombreak(curprog)
                Exit Function
            Case Else
                Exit Function
        End Select
' Reached only through On Error, since every case above leaves with Exit Function.
ErrorHandler:
        procerror(curprog)
        If EngineObj.progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next
    End Function
    ''' <summary>
    ''' Expression form of the serial commands that returns text. Integer results from the shared
    ''' routines are turned into strings, and queries 502 to 507 and 516 clamp the port to 1 to 5
    ''' before reading a SerialIO member. Any exception and any unknown code return 0, which Option
    ''' Strict Off converts to the string "0".
    ''' </summary>
    Function runcomS(ByVal curprog As EngineObj.progdef) As String
        Dim z As Integer
        Dim dstring As String
        Dim srcport As Integer
        Dim waittime As Integer
        Try
            z = curprog.getcodeinc
            Select Case z
                Case 509
                    Return runcomdtr(curprog).ToString
                Case 510
                    Return runcomrts(curprog).ToString
                Case 512
                    Return runcompurge(curprog).ToString
                Case 515
                    Return runcomsuspend(curprog).ToString
                Case 517
                    Return runcomgetpacket(curprog).ToString
                Case 501
                    Return runcomclose(curprog).ToString
                Case 511
                    Return runcomoutput(curprog).ToString
                Case 502
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).InBufferCount.ToString
                Case 503
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).InputString
                Case 500
                    ' Code 500 goes through doruncom in mode 1, so the port-open operands are
                    ' parsed by proccomopen without reading a second command code.
                    Return doruncom(curprog, 1).ToString
                Case 504
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).Comerrors.ToString
                Case 505
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).CTS.ToString
                Case 506
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).DSR.ToString
                Case 507
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).Comstatus.ToString
                Case 513        'wait comreadbyte(portno,timeout) timeoutvalue if time outs occur
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    waittime = getvalue(curprog, 0)
                    ' A ComNoWait of 1 skips one wait and clears the flag. The operands are read
                    ' first, so the code position still moves past them. Here the function then
                    ' returns Nothing, where runcomI returns 0.
                    If ComNoWait = 1 Then ComNoWait = 0 : Exit Function
                    Return SerialIO(srcport).waitbyte(waittime).ToString
                Case 514        'wait comreadword(portno,timeout) timeoutvalue if time outs occur
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    waittime = getvalue(curprog, 0)
                    If ComNoWait = 1 Then ComNoWait = 0 : Exit Function
                    Return SerialIO(srcport).waitword(waittime).ToString
                Case 516
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).getbyte.ToString
                Case 518    'com sendwaitchar portno$,byte,timeout.... -3 time outs -2 no send_Port or 0-255 ok
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    dstring = getstringvalue(curprog, 0)
                    waittime = getvalue(curprog, 0)
                    If ComNoWait = 1 Then ComNoWait = 0 : Exit Function
                    Return SerialIO(srcport).sendwaitbyte(dstring, waittime).ToString
                Case 519    'com sendwaitword portno$,byte,timeout.... -3 time outs -2 no send_Port or 0-255 ok
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    dstring = getstringvalue(curprog, 0)
                    waittime = getvalue(curprog, 0)
                    If ComNoWait = 1 Then ComNoWait = 0 : Exit Function
                    Return SerialIO(srcport).sendwaitword(dstring, waittime).ToString   'sendwaitword
                Case Else : Exit Select
            End Select
        Catch             '// could raise error
            Return 0
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Integer counterpart of runcomS, with the same code table and operand order. It returns the
    ''' routines' results unchanged, and returns 0 for exceptions, unknown codes and a skipped wait.
    ''' </summary>
    Function runcomI(ByVal curprog As EngineObj.progdef) As Integer
        Dim z As Integer
        Dim dstring As String
        Dim srcport As Integer
        Dim waittime As Integer
        Try
            z = curprog.getcodeinc
            Select Case z
                Case 509
                    Return runcomdtr(curprog)
                Case 510
                    Return runcomrts(curprog)
                Case 512
                    Return runcompurge(curprog)
                Case 515
                    Return runcomsuspend(curprog)
                Case 517
                    Return runcomgetpacket(curprog)
                Case 501
                    Return runcomclose(curprog)
                Case 511
                    Return runcomoutput(curprog)
                Case 502
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).InBufferCount
                Case 503
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    ' Val parses the leading numeric part of the received text, so "12abc" gives
                    ' 12 and text with no leading number gives 0. The Double is then narrowed to
                    ' Integer.
                    Return Val(SerialIO(srcport).InputString)
                Case 500
                    Return doruncom(curprog, 1)
                Case 504
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).Comerrors
                Case 505
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).CTS
                Case 506
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).DSR
                Case 507
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).Comstatus
                Case 513        'wait comreadbyte(portno,timeout) timeoutvalue if time outs occur
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    waittime = getvalue(curprog, 0)
                    ' As in runcomS, the operands are consumed before the ComNoWait check. Here
                    ' Exit Function returns 0.
                    If ComNoWait = 1 Then ComNoWait = 0 : Exit Function
                    Return SerialIO(srcport).waitbyte(waittime)
                Case 514        'wait comreadword(portno,timeout) timeoutvalue if time outs occur
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    waittime = getvalue(curprog, 0)
                    If ComNoWait = 1 Then ComNoWait = 0 : Exit Function
                    Return SerialIO(srcport).waitword(waittime)
                Case 516
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    Return SerialIO(srcport).getbyte
                Case 518    'com sendwaitchar portno$,byte,timeout.... -3 time outs -2 no send_Port or 0-255 ok
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    dstring = getstringvalue(curprog, 0)
                    waittime = getvalue(curprog, 0)
                    If ComNoWait = 1 Then ComNoWait = 0 : Exit Function
                    Return SerialIO(srcport).sendwaitbyte(dstring, waittime)
                Case 519    'com sendwaitword portno$,byte,timeout.... -3 time outs -2 no send_Port or 0-255 ok
                    srcport = getvalue(curprog, 0)
                    If srcport < 1 Then srcport = 1
                    If srcport > 5 Then srcport = 5
                    dstring = getstringvalue(curprog, 0)
                    waittime = getvalue(curprog, 0)
                    If ComNoWait = 1 Then ComNoWait = 0 : Exit Function
                    Return SerialIO(srcport).sendwaitword(dstring, waittime)
                Case Else : Exit Function
            End Select
        Catch             '// could raise error
            Return 0
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Reads a port operand and then a list of subcommands ended by 0. Subcommand 1 sets rxbuffer,
    ''' 2 sets txbuffer, 3 sets Priority and 4 sets Timeout, and each takes one value operand.
    ''' Timeouts apply at once through updatetimeouts. Buffer sizes apply through updatebuffers only
    ''' when the 0 terminator is reached and at least one size was given. An unknown subcommand ends
    ''' the list without calling updatebuffers.
    ''' </summary>
    Sub proccomsettings(ByVal curprog As EngineObj.progdef)
        Dim portno As Integer
        Dim commandc As Integer
        Dim buffer1 As Integer
        Dim buffer2 As Integer
        Dim timeout As Integer
        Dim priority As Integer
        Dim sbyt As Integer
        ' These initial values stay local; the port's settings change only through the subcommands
        ' below.
        buffer1 = 5000
        buffer2 = 5000
        priority = 5
        timeout = 10
        sbyt = 0
        On Error GoTo error_handler
        portno = getvalue(curprog, 0)
        If portno < 1 Then portno = 1
        If portno > 5 Then portno = 5
        Do
            ' Each pass reads one subcommand code, followed by its value operand where it has one.
            commandc = curprog.getcodeinc()
            Select Case commandc
                Case 0
                    If sbyt = 1 Then
                        ' sbyt records whether a buffer size changed, so updatebuffers is skipped
                        ' when only priority or timeout were set.
                        SerialIO(portno).updatebuffers()
                    End If
                    Exit Sub
                Case 1
                    buffer1 = getvalue(curprog, 0)
                    SerialIO(portno).rxbuffer = buffer1
                    sbyt = 1
                Case 2
                    buffer2 = getvalue(curprog, 0)
                    SerialIO(portno).txbuffer = buffer2
                    sbyt = 1
                Case 3
                    priority = getvalue(curprog, 0)
                    SerialIO(portno).Priority = priority
                Case 4
                    timeout = getvalue(curprog, 0)
                    SerialIO(portno).Timeout = timeout
                    SerialIO(portno).updatetimeouts()
                Case Else
                    Exit Sub
            End Select
        Loop
        Exit Sub
' Same error policy as doruncom. Resume Next after an error inside the loop continues with the
' next statement, so subcommands keep being read.
error_handler:
        procerror(curprog)
        If EngineObj.progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next
    End Sub
End Module

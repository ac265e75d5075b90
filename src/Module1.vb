Imports Microsoft.VisualBasic
Imports System.Convert
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices ' Required for the usage of DllImport Attributes.

Module Module1
    ''' <summary>
    ''' Receives the new process from CreateProcess. The four Integer fields mirror the native
    ''' PROCESS_INFORMATION layout in order and size, so they must not be reordered or retyped.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Class ProcessInfo
        Public Process As Integer
        Public Thread As Integer
        Public ProcessID As Integer
        Public ThreadID As Integer
    End Class

    ''' <summary>
    ''' PlaySound flag values, combined with Or. SND_ALIAS_ID (&amp;H110000) contains the
    ''' SND_ALIAS bit, and SND_RESOURCE (&amp;H40004) contains the SND_MEMORY bit. Testing a
    ''' single bit with And therefore also matches the combined flag: &amp;H110000 And
    ''' &amp;H10000 = &amp;H10000.
    ''' </summary>
    Public Enum SoundFlags
        SND_SYNC = &H0 ' play synchronously (default) 
        SND_ASYNC = &H1 ' play asynchronously 
        SND_NODEFAULT = &H2 ' silence (!default) if sound not found 
        SND_MEMORY = &H4 ' pszSound points to a memory file
        SND_LOOP = &H8 ' loop the sound until next sndPlaySound 
        SND_NOSTOP = &H10 ' don't stop any currently playing sound 
        SND_NOWAIT = &H2000 ' don't wait if the driver is busy
        SND_ALIAS = &H10000 ' name is a registry alias 
        SND_ALIAS_ID = &H110000 ' alias is a predefined ID 
        SND_FILENAME = &H20000 ' name is file name 
        SND_RESOURCE = &H40004 ' name is resource name or atom 
    End Enum

    ''' <summary>
    ''' Matches the native SYSTEMTIME layout: eight 16-bit fields in this order. It is passed
    ''' ByRef so the native call can fill or read it.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim wYear As UInt16
        Dim wMonth As UInt16
        Dim wDayOfWeek As UInt16
        Dim wDay As UInt16
        Dim wHour As UInt16
        Dim wMinute As UInt16
        Dim wSecond As UInt16
        Dim wMilliseconds As UInt16
    End Structure

    Public Class tokenobj
        Public token As String
        Public tokentype As Integer
        Public tok As Integer
        Public Data As String
        Public Index As Long
        Public codefile As Integer
        Public codeloc As Integer
        Public Codestart As Integer
        Public Codeend As Integer
    End Class

    Public Class FileIODef
        Public ST As Stream
        Public SR As StreamReader
        Public SW As StreamWriter
        Public BR As BinaryReader
        Public BW As BinaryWriter
        Public Status As Integer
        Public Type As Integer
    End Class

    Public fm1 As String
    Public fm2 As String
    Public SystemDir As String
    Public formx6 As String
    Public formx7 As String
    Public formx8 As String
    Public hst As String
    Public compiledpath As String

    Public RemoveUnused As Integer = 0
    Public AutoSave As Integer = 1
    Public displocalvarbs As Integer = 0
    Public displglobalvarbs As Integer = 0
    Public Dispfunctioninfo As Integer = 1
    Public eflag As Integer
    'EXPERIMENTAL
    Public tered As Integer = 0
    ''' <summary>
    ''' Any nonzero texpd unlocks playsoundresource, formloadbitmapresource, fileloadresource,
    ''' formname and appargs in look_up2.
    ''' </summary>
    Public texpd As Integer = 0
    Public pired As Integer = 0
    Public rname As String = ""

    ''' <summary>
    ''' Set only by serror. They hold the last error text and the mainobj file and location
    ''' current when that error was raised.
    ''' </summary>
    Public GErrtext As String
    Public GErrfile As Integer
    Public Gerrloc As Integer
    ''' <summary>
    ''' A Windows virtual-key code, as are the VK_ constants below.
    ''' </summary>
    Const VK_LEFT As Integer = 37

    Declare Function CreateProcess Lib "coredll.Dll" (ByVal strImageName As String, ByVal strCmdLine As String, ByVal pProcessAttributes As IntPtr, _
                            ByVal pThreadAttributes As IntPtr, ByVal bInheritsHandle As Integer, _
                            ByVal dwCreationFlags As Integer, ByVal pEnvironment As IntPtr, _
                            ByVal pCurrentDir As IntPtr, ByVal bArray() As Byte, ByVal oProc As ProcessInfo) As Integer
    Const VK_RETURN As Integer = 13
    Const VK_ALT As Integer = 18
    Const VK_C As Integer = 67
    Const VK_D As Integer = 68
    Const VK_I As Integer = 73
    ''' <summary>
    ''' keybd_event flag that marks a key release. A key press is sent without it.
    ''' </summary>
    Const KEYEVENTF_KEYUP As Integer = &H2

    Declare Function WCE_PlaySound Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound As String, ByVal hMod As IntPtr, ByVal flags As Integer) As Integer
    ''' <summary>
    ''' The same PlaySound entry point, declared with a byte array as the first argument. It
    ''' serves SND_MEMORY calls, where the sound data is held in memory rather than named by a
    ''' string.
    ''' </summary>
    Declare Function WCE_PlaySoundBytes Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound As Byte(), ByVal hMod As IntPtr, ByVal flags As Integer) As Integer

    ''' <summary>
    ''' Fills the structure with the current time in UTC.
    ''' </summary>
    <DllImport("coredll.dll")> _
    Public Sub GetSystemTime(ByRef lpSystemTime As SYSTEMTIME)
    End Sub

    ''' <summary>
    ''' Returns nonzero on success. The time given is taken as UTC.
    ''' </summary>
    <DllImport("coredll.dll")> _
    Public Function SetSystemTime(ByRef lpSystemTime As SYSTEMTIME) As Integer
    End Function

    Declare Sub keybd_event Lib "coredll.Dll" (ByVal bVK As Byte, _
                                        ByVal bScan As Byte, _
                                         ByVal dwFlags As Long, _
                                         ByVal dwExtraInfo As Long)
    ''' <summary>
    ''' Both arrays have an upper bound of 5, so each has six slots, 0 to 5, and every slot is
    ''' Nothing until assigned.
    ''' </summary>
    Public FileIO(5) As FileIODef
    Public KRDBIO(5) As KRDB

    ''' <summary>
    ''' Expands a leading marker: "." becomes Engine.defpath, "+" the application folder, and
    ''' "-" the current directory plus "\". Any other path is returned unchanged. Example:
    ''' "+data\a.txt" becomes apppath() &amp; "data\a.txt".
    ''' </summary>
    Public Function procpath(ByVal tdat As String) As String

        Dim tf As String

        tf = Left(tdat, 1)

        If tf = "." Then
            ' A count of 1 replaces only the leading marker, so a later ".", such as the one
            ' before a file extension, is kept.
            tdat = Replace(tdat, ".", Engine.defpath, 1, 1)
            Return tdat
        ElseIf tf = "+" Then
            ' apppath already ends in "\", so "+\data" would give a doubled backslash.
            tdat = Replace(tdat, "+", apppath(), 1, 1)
            Return tdat
        ElseIf tf = "-" Then
            tdat = Replace(tdat, "-", Directory.GetCurrentDirectory & "\", 1, 1)
            Return tdat
        End If
        Return tdat
    End Function

    ''' <summary>
    ''' Returns the folder of the executing assembly, always with a trailing backslash.
    ''' </summary>
    Public Function apppath() As String
        Dim execpath As String
        Dim sep As String
        execpath = System.Reflection.Assembly.GetExecutingAssembly.Location
        sep = Path.GetDirectoryName(execpath)
        Return sep & "\"
    End Function

    ''' <summary>
    ''' Returns dat up to and including its last backslash (or slash, this machine's separator), or "" when there is none. Example:
    ''' "\My Documents\a.txt" gives "\My Documents\".
    ''' </summary>
    Public Function getdir(ByVal dat As String) As String
        Dim rb As Integer
        Dim rc As Integer
        rb = Len(dat)

        On Error GoTo errout
        For rc = rb To 1 Step -1
            If Mid(dat, rc, 1) = "\" Or Mid(dat, rc, 1) = "/" Then
                Return Mid(dat, 1, rc)
            End If
        Next

' Reached both on an error and when no backslash was found.
errout:
        Return ""
    End Function

    ''' <summary>
    ''' Converts each byte separately with Chr, one character per byte, with no multibyte
    ''' decoding.
    ''' </summary>
    Public Function byteArrayToString(ByVal b As Byte()) As String
        Dim sb As New System.Text.StringBuilder()
        For index As Integer = 0 To b.Length - 1
            sb.Append(Chr(b(index)))
        Next index
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the text of the "Owner" value under ControlPanel\Owner up to its first NUL
    ''' character. Returns "" on any exception.
    ''' </summary>
    Public Function getowner() As String
        Dim retstr As String
        Dim rela As String
        Dim rv As Integer
        rela = ""
        retstr = ""
        Try
            rv = Registry.GetStringValue(1, "ControlPanel\Owner", "Owner", retstr)
            ' Chr(0) as the only delimiter keeps the first NUL-free run of text. An empty
            ' value leaves rela as "".
            rv = getword(1, retstr, rela, 1, Chr(0))
            Return rela
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Matches pat against src from index pos, anchored at both ends: every pattern element
    ''' must be used and the source consumed to its end. Returns -1 for no match or bad input, 0
    ''' for a full match, and an index, as described below, when the pattern holds "*". Elements
    ''' are "." and "?" for any one character, "n" for an ASCII digit, "a" for an ASCII letter,
    ''' "[set]" or "[^set]" for one character in or not in the set, and "*" for the rest of the
    ''' string.
    ''' </summary>
    Public Function strmatch(ByVal pos As Integer, ByVal src As String, ByVal pat As String) As Integer
        Dim tteststr As String
        Dim tinit As Integer
        Dim tcallen As Integer
        Dim tincl As Integer
        Dim tskip As Integer
        Dim tsub As Integer
        Dim tcstart As Integer
        Dim ti As Integer
        Dim tj As Integer
        Dim tm As Integer
        Dim tst As String
        Dim ttok As Integer
        Dim tstrlen As Integer

        tm = 0
        tskip = 0
        ti = 0
        tcstart = pos
        tcallen = 0
        tinit = 1

        tj = 0
        tstrlen = src.Length
        ' An empty source, a start outside 0 to length-1 or an empty pattern all give -1
        ' before any scanning, so even "*" does not match an empty string.
        If tstrlen = 0 Then
            Return -1
        End If
        If pos < 0 Then
            Return -1
        End If
        If pos > tstrlen - 1 Then
            Return -1
        End If
        tcallen = pat.Length
        If tcallen = 0 Then
            Return -1
        End If
        ' Each pass consumes one pattern element and one source character. The loop stops at
        ' the first failed element (tinit = 0) or when the pattern runs out.
        Do
            tteststr = pat.Substring(tm, 1)
            If tteststr = "." Then
                ' ti records that an element has consumed a character, and tj keeps the source
                ' index where that first happened. A trailing "*" returns tj.
                If ti = 0 Then
                    ti = 1
                    tj = tcstart
                End If
                If tcstart > tstrlen Then
                    Return -1
                End If
            Else : If tteststr = "?" Then
                    If ti = 0 Then
                        ti = 1
                        tj = tcstart
                    End If
                    If tcstart > tstrlen Then
                        Return -1
                    End If
                Else : If tteststr = "n" Then
                        If ti = 0 Then
                            ti = 1
                            tj = tcstart
                        End If
                        ' Only codes 48 to 57 count, so no other digit characters pass.
                        If (Asc(src.Substring(tcstart, 1)) >= 48 And Asc(src.Substring(tcstart, 1)) <= 57) Then
                            tinit = 1
                        Else
                            tinit = 0
                        End If
                    Else : If tteststr = "a" Then
                            If ti = 0 Then
                                ti = 1
                                tj = tcstart
                            End If
                            ' Only ASCII A-Z (65-90) and a-z (97-122) count, so accented
                            ' letters fail.
                            If (Asc(src.Substring(tcstart, 1)) >= 65 And Asc(src.Substring(tcstart, 1)) <= 90) Or (Asc(src.Substring(tcstart, 1)) >= 97 And Asc(src.Substring(tcstart, 1)) <= 122) Then
                                tinit = 1
                            Else
                                tinit = 0
                            End If
                        Else : If tteststr = "[" Then
                                ' Step past the "[" so tm points at the "^" or at the first
                                ' set character.
                                tm = tm + 1
                                If ti = 0 Then
                                    ti = 1
                                    tj = tcstart
                                End If
                                If pat.Substring(tm, 1) = "^" Then
                                    tincl = 1
                                    tm = tm + 1
                                Else
                                    tincl = 0
                                End If
                                ' This swaps the flag's sense. After it, tincl = 1 means an
                                ' ordinary set and 0 means a "^" set.
                                If tincl = 0 Then
                                    tincl = 1
                                Else
                                    tincl = 0
                                End If
                                tst = ""
                                ' Collects the set up to "]" or the end of the pattern. A
                                ' backslash makes the next character literal, so "\]" puts "]"
                                ' in the set. The closing "]" is skipped by the tm step at the
                                ' bottom of the loop.
                                While tm < tcallen And pat.Substring(tm, 1) <> "]"

                                    If pat.Substring(tm, 1) = "\" Then
                                        tm = tm + 1
                                        tst = tst & pat.Substring(tm, 1)
                                    Else
                                        tst = tst & pat.Substring(tm, 1)
                                    End If
                                    tm = tm + 1

                                End While

                                If tincl = 1 Then
                                    ' IndexOf is zero-based, so adding 1 makes any positive
                                    ' value mean found.
                                    ttok = 1 + tst.IndexOf(src.Substring(tcstart, 1))

                                    If ttok > 0 Then
                                        tinit = 1
                                    Else
                                        tinit = 0
                                    End If
                                Else
                                    ttok = tst.IndexOf(src.Substring(tcstart, 1))

                                    If ttok >= 0 Then
                                        tinit = 0
                                    Else
                                        tinit = 1
                                    End If
                                End If
                            Else : If pat.Substring(tm, 1) = "*" Then
                                    ' A "*" that ends the pattern accepts whatever is left. It
                                    ' returns tj when earlier elements matched ("ab*" on "abc"
                                    ' gives 0), and it returns the source length when "*" is
                                    ' the whole pattern ("*" on "abc" gives 3).
                                    tm = tm + 1
                                    If tm >= tcallen Then
                                        If ti = 1 Then
                                            Return tj
                                        Else
                                            Return tstrlen
                                        End If
                                    End If
                                    ' With more pattern after "*", the tail is tried against
                                    ' suffixes of src, from the shortest (the last character)
                                    ' to the longest. Each suffix is matched recursively from
                                    ' its own index 0 and must be used to its end. tskip
                                    ' counts the failed tries.
                                    tsub = tstrlen - tcstart
                                    While tsub <> 0 AndAlso strmatch(0, src.Substring(tcstart + tsub - 1), pat.Substring(tm)) = -1
                                        tskip = tskip + 1
                                        tsub = tsub - 1
                                    End While

                                    ' tsub reaches 0 only when no suffix matched. The Integer
                                    ' is read as a Boolean, and nonzero means found.
                                    If tsub Then
                                        ' This is the index in src where the matching tail
                                        ' begins: tcstart + tsub - 1 equals tstrlen - tskip -
                                        ' 1. For example, "*c" on "abc" matches the
                                        ' one-character suffix at once, so tskip = 0 and the
                                        ' result is 3 - 0 - 1 = 2.
                                        Return tstrlen - tskip - 1
                                    Else
                                        Return -1
                                    End If

                                Else : If pat.Substring(tm, 1) = "\" Then
                                        tm = tm + 1

                                    Else
                                        If ti = 0 Then
                                            ti = 1
                                            tj = tcstart
                                        End If
                                        If src.Substring(tcstart, 1) = pat.Substring(tm, 1) Then
                                            tinit = 1
                                        Else
                                            tinit = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            tm = tm + 1
            tcstart = tcstart + 1

        Loop While tinit = 1 And tm < tcallen

        ' A match needs all three: the last element matched, the whole source from pos was
        ' used, and no pattern is left. "ab" on "abc" fails the second test.
        If tinit = 1 And tcstart >= tstrlen And tm >= tcallen Then
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Derives a five-digit code from tnam by running the space-separated RPN program RPNstr
    ''' once per character of the name. Tokens, in any case, are "i" for the character index,
    ''' "c" for its character code, "key" for the previous pass's result (0 on the first pass),
    ''' integer literals, and the operators below. The value popped after the last pass, masked
    ''' to 16 bits and zero-padded, is the result. Example: "key 31 * c +" over "AB" gives
    ''' 0*31+65 = 65, then 65*31+66 = 2081, so the result is "02081".
    ''' </summary>
    Public Function GetRPN(ByVal tnam As String, ByVal RPNstr As String)
        Dim tref As Integer
        Dim ifbyy As Integer
        Dim ifbyx As Integer
        Dim ttok As Integer
        Dim ttok2 As String
        Dim trpn As String
        Dim tcur As Integer
        Dim ti As Integer
        Dim tdiv As Integer
        Dim twps As Integer

        trpn = tnam

        tcur = 0 'value alt, if not set
        stackidx = 0
        ' A name longer than 10 characters is cut to its first and last five. "ABCDEFGHIJKL"
        ' is run as "ABCDEHIJKL", so names that differ only in the middle give the same code.
        If trpn.Length > 10 Then
            trpn = Left(trpn, 5) & Right(trpn, 5)
        End If

        ' An empty name runs no pass and gives "00000".
        twps = trpn.Length

        For ti = 0 To twps - 1
            tref = 1
            ' The stack is emptied at the start of every pass, so only tcur carries a value
            ' from one character to the next.
            stackidx = 0
            Do
                ' getword rescans RPNstr from its start for token number tref. A result of -1
                ' ends the program for this pass.
                ttok = getword(1, RPNstr, ttok2, tref, " ")
                If ttok = -1 Then
                    Exit Do
                End If

                Select Case LCase(ttok2)
                    Case "i"
                        push(ti)
                    Case "=="
                        ' Equality is symmetric, so the pop order here does not matter. The
                        ' same holds for "*" and "+".
                        ifbyy = pop()
                        ifbyx = pop()
                        If ifbyy = ifbyx Then
                            push(1)
                        Else
                            push(0)
                        End If
                    Case ">"
                        ' For the order-dependent operators the top of the stack is the right
                        ' operand, so "7 2 -" pushes 5 and "7 2 /" pushes 3.
                        ifbyx = pop()
                        ifbyy = pop()
                        If ifbyy > ifbyx Then
                            push(1)
                        Else
                            push(0)
                        End If
                    Case "<"
                        ifbyx = pop()
                        ifbyy = pop()
                        If ifbyy < ifbyx Then
                            push(1)
                        Else
                            push(0)
                        End If
                    Case "<="
                        ifbyx = pop()
                        ifbyy = pop()
                        If ifbyy <= ifbyx Then
                            push(1)
                        Else
                            push(0)
                        End If
                    Case ">="
                        ifbyx = pop()
                        ifbyy = pop()
                        If ifbyy >= ifbyx Then
                            push(1)
                        Else
                            push(0)
                        End If
                    Case "!="
                        ifbyx = pop()
                        ifbyy = pop()
                        If ifbyy <> ifbyx Then
                            push(1)
                        Else
                            push(0)
                        End If
                    Case "&"
                        ifbyx = pop()
                        ifbyy = pop()
                        push(ifbyy And ifbyx)
                    Case "|"
                        ifbyx = pop()
                        ifbyy = pop()
                        push(ifbyy Or ifbyx)
                    Case "%"
                        ifbyx = pop()
                        ifbyy = pop()
                        push(ifbyy Mod ifbyx)
                    Case "*"
                        ifbyy = pop()
                        ifbyx = pop()

                        push(ifbyy * ifbyx)
                    Case "+"
                        ifbyy = pop()
                        ifbyx = pop()

                        push(ifbyy + ifbyx)
                    Case "-"
                        ifbyx = pop()
                        ifbyy = pop()

                        push(ifbyy - ifbyx)
                    Case "/"
                        ifbyx = pop()
                        ifbyy = pop()
                        Try
                            ' Integer division by zero is caught and yields 0 instead of
                            ' stopping the calculation.
                            tdiv = ifbyy \ ifbyx
                        Catch
                            tdiv = 0
                        End Try
                        push(tdiv)
                    Case "key"
                        push(tcur)
                    Case "c"
                        push(Asc(trpn.Substring(ti, 1)))
                    Case Else
                        ' Only the first character is tested. A token such as "-5" is
                        ' therefore not a literal and makes the whole result "00000". Val
                        ' reads only the leading digits, so "12x" counts as 12.
                        If (isdigitrpn(Asc(ttok2.Substring(0, 1))) = 1) Then
                            push(CInt(Val(ttok2)))
                        Else
                            ' Any unknown token aborts the whole calculation with "00000",
                            ' which is also how a computed 0 looks.
                            GetRPN = "00000"
                            Exit Function
                        End If
                End Select
                tref = tref + 1
            Loop
            ' An empty stack pops as 0, so a program that leaves nothing still gives a defined
            ' tcur.
            tcur = pop()
        Next

        ' Keeps the low 16 bits, so 70000 becomes 4464 and -1 becomes 65535. The result is
        ' always 0 to 65535 and fits in five digits.
        tcur = tcur And 65535

        ' Zero-pads to five places, so 42 becomes "00042".
        trpn = tcur.ToString.PadLeft(5, "0"c)
        GetRPN = trpn
    End Function

    ''' <summary>
    ''' Returns 1 for ASCII codes 48 to 57 ("0" to "9") and 0 otherwise.
    ''' </summary>
    Public Function isdigitrpn(ByVal dat As Integer) As Integer
        If (dat > 47 And dat < 58) Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Shared by push and pop across all GetRPN calls. The array has 21 slots, but push stores
    ''' at most 20 values (indices 0 to 19).
    ''' </summary>
    Dim stackvals(20) As Integer
    Dim stackidx As Integer

    Private Sub push(ByVal tnum As Integer)
        ' A push onto a full stack is dropped silently instead of raising an error.
        If stackidx > 19 Then Exit Sub

        stackvals(stackidx) = tnum
        stackidx = stackidx + 1
    End Sub

    Private Function pop() As Integer
        ' Popping an empty stack gives 0 and leaves stackidx at 0, so missing operands act as
        ' zeros.
        If stackidx <= 0 Then Return 0
        stackidx = stackidx - 1
        Return stackvals(stackidx)
    End Function

    ''' <summary>
    ''' Returns the part after the last backslash (or slash, this machine's separator), or "" when there is none. A bare "a.txt"
    ''' therefore gives "", as does a path ending in "\". Example: "\My Documents\a.txt" gives
    ''' "a.txt".
    ''' </summary>
    Public Function getfile(ByVal dat As String) As String
        Dim rb As Integer
        Dim rc As Integer
        rb = Len(dat)

        On Error GoTo errout
        For rc = rb To 1 Step -1
            If Mid(dat, rc, 1) = "\" Or Mid(dat, rc, 1) = "/" Then
                ' A length of 999 stands for the rest of the string. A longer file name is cut
                ' to 999 characters.
                Return Mid(dat, rc + 1, 999)
            End If
        Next

errout:
        Return ""
    End Function

    ''' <summary>
    ''' Extracts word number word (1-based) of src, scanning from the 1-based startpos. Every
    ''' character of tokens is a delimiter, and a run of delimiters counts as one. Returns the
    ''' 1-based position of the delimiter after the word, or length + 1 at the end of src.
    ''' Returns -1 when the word is missing or empty. Example: getword(1, "ab cd", d, 2, " ")
    ''' sets d = "cd" and returns 6.
    ''' </summary>
    Public Function getword(ByVal startpos As Integer, ByVal src As String, ByRef dest As String, ByVal word As Integer, ByVal tokens As String) As Integer
        'tokens=ALL tokens to search for
        Dim sfind As Integer
        Dim ti As Integer
        Dim tfind As Integer
        Dim tindex As Integer
        Dim twps As Integer
        Dim ttps As Integer
        twps = src.Length
        ttps = tokens.Length

        ' These early returns leave dest holding whatever the caller passed in. Only a call
        ' that gets past them clears it.
        If twps = 0 Then
            Return -1
        End If

        If startpos < 1 Or word < 1 Then
            Return -1
        End If

        If startpos > twps Then
            Return -1
        End If

        If ttps < 1 Then
            Return -1
        End If

        ' From here on tindex is zero-based, while startpos and the return value are
        ' one-based.
        tindex = startpos - 1

        dest = ""

        ' Each pass skips the delimiters before one word and then the word itself, leaving
        ' tindex on the delimiter after it.
        For ti = 1 To (word - 1)
            sfind = 0
            ' Restarting sfind at 0 after each hit rechecks the new character against every
            ' delimiter.
            While Not sfind >= ttps

                If src.Substring(tindex, 1) = tokens.Substring(sfind, 1) Then
                    tindex = tindex + 1
                    sfind = 0
                Else
                    sfind = sfind + 1
                End If
            End While
            sfind = 0

            While Not src.Substring(tindex, 1) = tokens.Substring(sfind, 1)
                If tindex >= twps Then
                    Return -1
                End If
                sfind = sfind + 1
                If sfind >= ttps Then
                    tindex = tindex + 1
                    sfind = 0

                    If tindex >= twps Then
                        Return -1
                    End If
                End If

            End While

        Next

        ' Skip the delimiters before the wanted word. If they run to the end of src, the word
        ' does not exist.
        sfind = 0
        While Not sfind >= ttps
            If src.Substring(tindex, 1) = tokens.Substring(sfind, 1) Then
                tindex = tindex + 1

                If tindex >= twps Then
                    Return -1
                End If
                sfind = 0
            Else
                sfind = sfind + 1
            End If
        End While

        sfind = 0
        tfind = 0
        ' Copies characters until one equals any delimiter or src ends. sfind cycles through
        ' all of tokens for each character, so the cost grows with word length times delimiter
        ' count.
        While Not src.Substring(tindex, 1) = tokens.Substring(sfind, 1)

            sfind = sfind + 1
            If sfind >= ttps Then
                dest = dest & src.Substring(tindex, 1)
                tindex = tindex + 1

                sfind = 0

            End If
            If tindex >= twps Then Exit While

        End While

        ' A zero-length word gives -1, the same as a missing word.
        If dest.Length = 0 Then
            Return -1

        End If
        Return tindex + 1
    End Function

    ''' <summary>
    ''' Creates or overwrites tfilename with tdat as UTF-8 text. Returns 1 on success. If the
    ''' file cannot be created, it shows a message box and returns 0. Only creation is guarded,
    ''' so a failing Write or Close throws to the caller.
    ''' </summary>
    Public Function savefile(ByVal tfilename As String, ByVal tdat As String) As Integer
        Dim filer As StreamWriter
        Try
            filer = File.CreateText(tfilename)
        Catch ex As Exception
            MsgBox("Error writing file " & tfilename)
            Return 0
        End Try
        filer.Write(tdat)
        filer.Close()
        Return 1
    End Function

    ''' <summary>
    ''' Reads a text file line by line and ends every line with vbCrLf, including the last.
    ''' LF-only files come back with CRLF, and a file with no final newline gains one. Returns
    ''' "" when the file cannot be opened, which looks the same as an empty file.
    ''' </summary>
    Public Function loadfile(ByVal file As String) As String
        Dim tstr As String
        Dim t As Integer
        Dim tresult As String
        Dim ofile As StreamReader
        t = 0
        On Error GoTo errout
        ofile = System.IO.File.OpenText(file)
        ' Error handling is switched off after the open, so read errors propagate to the
        ' caller.
        On Error GoTo 0

        tresult = ""
        While (ofile.Peek >= 0)
            tstr = ofile.ReadLine
            tresult = tresult & tstr & vbCrLf
            t = 1
        End While
        ofile.Close()
        Return tresult

errout:

        Return ""
    End Function

    ''' <summary>
    ''' Returns 1 if the file can be opened as text and 0 otherwise, whether it is missing,
    ''' locked or the path is invalid. The stream is closed at once.
    ''' </summary>
    Public Function checkfile(ByVal file As String) As Integer
        Dim ofile As StreamReader

        On Error GoTo errout
        ofile = System.IO.File.OpenText(file)
        ofile.Close()
        Return 1

errout:
        Return 0
    End Function

    ''' <summary>
    ''' Type codes passed to docheckconversion.
    ''' </summary>
    Public Const ctypeint = 0
    Public Const ctypefloat = 1
    Public Const ctypestring = 2
    ''' <summary>
    ''' Conversion policy read by docheckconversion. 0 allows, 1 warns and allows, and 2 raises
    ''' an error and refuses.
    ''' </summary>
    Public cnvSTRINGtoINT As Integer = 0
    Public cnvSTRINGtoFLOAT As Integer = 0
    Public cnvFLOATtoINT As Integer = 0
    Public cnvFLOATtoSTRING As Integer = 0
    Public cnvINTtoFLOAT As Integer = 0
    Public cnvINTtoSTRING As Integer = 0
    ''' <summary>
    ''' Selector values used only inside docheckconversion. They must stay distinct for its
    ''' Select Case to pick the right setting.
    ''' </summary>
    Public Const cSTRINGtoINT = 0
    Public Const cSTRINGtoFLOAT = 1
    Public Const cFLOATtoINT = 2
    Public Const cFLOATtoSTRING = 3
    Public Const cINTtoFLOAT = 4
    Public Const cINTtoSTRING = 5

    ''' <summary>
    ''' Checks a type conversion from cnvfrom to cnvto (ctypeint, ctypefloat or ctypestring)
    ''' against the matching setting. Returns 1 to allow and 0 to refuse. A setting of 0 allows
    ''' silently, 1 allows with a warning and 2 refuses with an error. Any other value refuses
    ''' without a message through the final Return 0.
    ''' </summary>
    Public Function docheckconversion(ByVal cnvfrom, ByVal cnvto) As Integer
        Dim otyp As Integer

        ' A target of -1 is always allowed.
        If cnvto = -1 Then Return 1

        If cnvfrom = ctypestring And cnvto = ctypeint Then
            otyp = cSTRINGtoINT
        ElseIf cnvfrom = ctypestring And cnvto = ctypefloat Then
            otyp = cSTRINGtoFLOAT
        ElseIf cnvfrom = ctypefloat And cnvto = ctypeint Then
            otyp = cFLOATtoINT
        ElseIf cnvfrom = ctypeint And cnvto = ctypefloat Then
            otyp = cINTtoFLOAT
        ElseIf cnvfrom = ctypeint And cnvto = ctypestring Then
            otyp = cINTtoSTRING
        Else
            Return 1
        End If

        Select Case otyp
            Case cSTRINGtoINT
                If cnvSTRINGtoINT = 0 Then
                    Return 1
                ElseIf cnvSTRINGtoINT = 1 Then
                    swarn("String to Integer Conversion")
                    Return 1
                ElseIf cnvSTRINGtoINT = 2 Then
                    serror("String to Integer Conversion Not Allowed")
                    Return 0
                End If
            Case cSTRINGtoFLOAT
                If cnvSTRINGtoFLOAT = 0 Then
                    Return 1
                ElseIf cnvSTRINGtoFLOAT = 1 Then
                    swarn("String to Single Conversion")
                    Return 1
                ElseIf cnvSTRINGtoFLOAT = 2 Then
                    serror("String to Single Conversion Not Allowed")
                    Return 0
                End If
            Case cFLOATtoINT
                If cnvFLOATtoINT = 0 Then
                    Return 1
                ElseIf cnvFLOATtoINT = 1 Then
                    swarn("Single to Integer Conversion")
                    Return 1
                ElseIf cnvFLOATtoINT = 2 Then
                    serror("Single to Integer Conversion Not Allowed")
                    Return 0
                End If
            Case cFLOATtoSTRING
                If cnvFLOATtoSTRING = 0 Then
                    Return 1
                ElseIf cnvFLOATtoSTRING = 1 Then
                    swarn("Single to String Conversion")
                    Return 1
                ElseIf cnvFLOATtoSTRING = 2 Then
                    serror("Single to String Conversion Not Allowed")
                    Return 0
                End If
            Case cINTtoFLOAT
                If cnvINTtoFLOAT = 0 Then
                    Return 1
                ElseIf cnvINTtoFLOAT = 1 Then
                    swarn("Integer to Single Conversion")
                    Return 1
                ElseIf cnvINTtoFLOAT = 2 Then
                    serror("Integer to Single Conversion Not Allowed")
                    Return 0
                End If
            Case cINTtoSTRING
                If cnvINTtoSTRING = 0 Then
                    Return 1
                ElseIf cnvINTtoSTRING = 1 Then
                    swarn("Integer to String Conversion")
                    Return 1
                ElseIf cnvINTtoSTRING = 2 Then
                    serror("Integer to String Conversion Not Allowed")
                    Return 0
                End If
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Maps a keyword, in any letter case, to its opcode. Returns 0 for unknown keywords. It
    ''' also returns 0 for keywords refused through popupregcmd or popupzpecmd, which report
    ''' through serror and then leave with the Integer default of 0. Several keywords share an
    ''' opcode as aliases, for example func, function and sub, or endfunc, endfunction and
    ''' endsub.
    ''' </summary>
    Public Function look_up2(ByVal tdat As String) As Integer
        Dim tdat2 As String
        tdat2 = LCase(tdat)
        Select Case tdat2
            Case "getargs"
                Return 36
            Case "getargsint"
                Return 37
            Case "getargsfloat"
                Return 38
            Case "getargsstring"
                Return 43

            Case "end"
                Return 226
            Case "goto"
                Return 2
            Case "gosub"
                Return 5
            Case "func"
                Return 18
            Case "function"
                Return 18
            Case "sub"
                Return 18

            Case "if"
                Return 11

            Case "endif"
                Return 252
            Case "dim"
                Return 253
            Case "fdim"
                Return 236
            Case "pause"
                Return 8
            Case "return"
                Return 6
            Case "peek"
                Return 50
            Case "poke"
                Return 51

            Case "branch"
                Return 45
            Case "ongoto"
                Return 45
            Case "ongosub"
                Return 52

            Case "for"
                Return 16
            Case "next"
                Return 17
            Case "exit"
                Return 19
            Case "endfunc"
                Return 20
            Case "endfunction"
                Return 20
            Case "endsub"
                Return 20

            Case "const"
                Return 254
            Case "strconst"
                Return 256

            Case "global"
                Return 249

            Case "strlookup"
                Return 13
            Case "strlookdown"
                Return 15
            Case "lookup"
                Return 46
            Case "lookdown"
                Return 47
            Case "arrayset"
                Return 49
            Case "arrayget"
                Return 48

            Case "gconst"
                Return 250
            Case "gstrconst"
                Return 257

            Case "nop"
                Return 22
            Case "print"
                Return 248
            Case "include"
                Return 245
            Case "libs"
                Return 255
            Case "priority"
                Return 30
            Case "clearlocal"
                Return 44

            Case "clearglobal"
                Return 55
            Case "clearall"
                Return 56
            Case "else"
                Return 251
            Case "macro"
                Return 239 ' was 887
            Case "args"
                Return 24
            Case "bitget"
                Return 124
            Case "bitset"
                Return 123
            Case "inc"
                Return 125
            Case "dec"
                Return 126

            Case "getlabel"
                Return 53

            Case "gettics"
                Return 54 ' was 880
            Case "getms"
                Return 54
            Case "convert"
                Return 130

            Case "instr"
                Return 60
            Case "left"
                Return 62
            Case "right"
                Return 63
            Case "getword"
                Return 95
            Case "mid"
                Return 61
            Case "replace"
                Return 65
            Case "len"
                Return 64

            Case "inputbox"
                Return 59
            Case "msgbox"
                Return 58
            Case "strif"
                Return 66
            Case "strcmp"
                Return 66
            Case "option"
                Return 225
            Case "onerror"
                Return 31
            Case "consolecls"
                Return 3

            Case "random"
                Return 57
            Case "abs"
                Return 73
            Case "acos"
                Return 74
            Case "asin"
                Return 75
            Case "atan"
                Return 76
            Case "atan2"
                Return 77
            Case "ceiling"
                Return 78
            Case "cos"
                Return 79
            Case "cosh"
                Return 80
            Case "exp"
                Return 81
            Case "floor"
                Return 82
            Case "log"
                Return 83
            Case "log10"
                Return 84
            Case "max"
                Return 85
            Case "min"
                Return 86
            Case "pow"
                Return 87
            Case "round"
                Return 88
            Case "sin"
                Return 89
            Case "sinh"
                Return 90

            Case "sqrt"
                Return 93
            Case "tan"
                Return 91
            Case "tanh"
                Return 92

            Case "fix"
                Return 134
            Case "format"
                Return 42

            Case "comopen"
                Return 500
            Case "comclose"
                Return 501
            Case "combuff"
                Return 502
            Case "combuffer"
                Return 502
            Case "cominput"
                Return 503
            Case "comerrors"
                Return 504
            Case "comcts"
                Return 505
            Case "comdsr"
                Return 506
            Case "comstatus"
                Return 507
            Case "comsettings"
                Return 508
            Case "comdtr"
                Return 509
            Case "comrts"
                Return 510
            Case "comoutput"
                Return 511
            Case "compurge"
                Return 512
            Case "comwaitforbyte"
                Return 513
            Case "comwaitforword"
                Return 514
            Case "combgsuspend"
                Return 515
            Case "comgetbyte"
                Return 516
            Case "comnowait"
                Return 12
            Case "iw"
                Return 12
            Case "comsendnwaitbyte"
                Return 518
            Case "comsendnwaitword"
                Return 519

            Case "formscreenwidth"
                Return 609
            Case "formscreenheight"
                Return 610
            Case "comgetpacket"
                Return 517
            Case "comgetvpacket"
                Return 521
            Case "comgetidpacket"
                Return 522
            Case "timer"
                Return 135
            Case "timerclear"
                Return 135
            Case "combreak"
                Return 520
            Case "writebit"
                Return 131
            Case "readbit"
                Return 132

            Case "formupdateautoon"
                Return 567
            Case "formupdateautooff"
                Return 568
            Case "formupdate"
                Return 569

            Case "filedialog"
                Return 637
            Case "filefolderdelete"
                Return 642
            Case "filefoldercreate"
                Return 643
            Case "filefolderchange"
                Return 644
            Case "filefoldercurrent"
                Return 645
            Case "filefolderinfo"
                Return 646
            Case "fileinfo"
                Return 638
            Case "filepos"
                Return 639

            ' Keywords not found above go down a chain of nested Select blocks. A later block
            ' is reached only when every earlier block found no match, so a keyword listed in
            ' two blocks is decided by the first.
            Case Else
                ' texpd = 0 refuses these five keywords with the ZPe message, and any other
                ' value maps them.
                If texpd = 0 Then
                    Select Case LCase(tdat)
                        Case "playsoundresource"
                            popupzpecmd("PlaySoundResource")
                            ' Exit Function here returns 0, the default for an Integer
                            ' function.
                            Exit Function
                        Case "formloadbitmapresource"
                            popupzpecmd("FormLoadBitmapResource")
                            Exit Function
                        Case "fileloadresource"
                            popupzpecmd("FileLoadResource")
                            Exit Function
                        Case "formname"
                            popupzpecmd("FormName")
                            Exit Function
                        Case "appargs"
                            popupzpecmd("AppArgs")
                            Exit Function
                    End Select

                Else
                    Select Case LCase(tdat)
                        Case "playsoundresource"
                            Return 136
                        Case "formloadbitmapresource"
                            Return 613
                        Case "fileloadresource"
                            Return 647
                        Case "formname"
                            Return 74
                        Case "appargs"
                            Return 141
                    End Select
                End If

                Select Case LCase(tdat)
                    Case "select"
                        Return 1108
                    Case "endselect"
                        Return 113
                    Case "case"
                        Return 111
                    Case "caseelse"
                        Return 112
                    Case "parsevalue"
                        Return 104
                    Case "lower"
                        Return 97 ' new
                    Case "upper"
                        Return 96 ' new
                    Case "icaps"
                        Return 103 ' new
                    Case "trim"
                        Return 98 ' new
                    Case "trimend"
                        Return 99 ' new
                    Case "trimstart"
                        Return 100 ' new
                    Case "beginswith"
                        Return 101 ' new
                    Case "endswith"
                        Return 102 ' new
                    Case "overlay"
                        Return 106 ' new
                    Case "insert"
                        Return 105 ' new
                    Case "table"
                        Return 233 ' new

                    Case "break"
                        Return 26
                    Case "set", "let"
                        Return 7
                    Case "version"
                        Return 122 ' new version function
                    Case "instructions"
                        Return 133
                    Case "wild"
                        Return 129 ' for label wildcarding 

                    Case Else
                        ' Only tered = 1 unlocks these keywords. Every other value, not just
                        ' 0, sends them to popupregcmd. The same test guards each later
                        ' demo-gated block.
                        If tered = 1 Then
                            Select Case LCase(tdat)
                                Case "gpsdone"
                                    Return 525
                                Case "gpsload"
                                    Return 526
                                Case "gpsudate"
                                    Return 528
                                Case "gpsutime"
                                    Return 527

                                Case "gpslongitude"
                                    Return 530
                                Case "gpslatitude"
                                    Return 529
                                Case "gpslongitudehem"
                                    Return 531
                                Case "gpslatitudehem"
                                    Return 532
                                Case "gpsdate"
                                    Return 534
                                Case "gpstime"
                                    Return 533
                                Case "gpssatellites"
                                    Return 535
                                Case "gpsaltitude"
                                    Return 536
                                Case "gpscourse"
                                    Return 537
                                Case "gpsspeed"
                                    Return 538
                                Case "gpsunitlat"
                                    Return 539
                                Case "gpsunitlong"
                                    Return 540
                                Case "gpslongitudedec"
                                    Return 542
                                Case "gpslatitudedec"
                                    Return 541
                                Case "gpscalcdist"
                                    Return 543

                                Case "console"
                                    Return 9

                                Case "platform"
                                    Return 94
                                Case "cursor"
                                    Return 29

                                Case "runapp"
                                    Return 10

                                Case "calcrpn"
                                    Return 114
                                Case "getowner"
                                    Return 115
                            End Select
                        Else
                            Select Case LCase(tdat)
                                Case "gpsdone"
                                    popupregcmd("GPSDone")
                                    Exit Function
                                Case "gpsload"
                                    popupregcmd("GPSLoad")
                                    Exit Function
                                Case "gpsudate"
                                    popupregcmd("GPSUDate")
                                    Exit Function
                                Case "gpsutime"
                                    popupregcmd("GPSUTime")
                                    Exit Function

                                Case "gpslongitude"
                                    popupregcmd("GPSLongitude")
                                    Exit Function
                                Case "gpslatitude"
                                    popupregcmd("GPSLatitude")
                                    Exit Function
                                Case "gpslongitudehem"
                                    popupregcmd("GPSLongitudeHem")
                                    Exit Function
                                Case "gpslatitudehem"
                                    popupregcmd("GPSLatitudeHem")
                                    Exit Function
                                Case "gpsdate"
                                    popupregcmd("GPSDate")
                                    Exit Function
                                Case "gpstime"
                                    popupregcmd("GPSTime")
                                    Exit Function
                                Case "gpssatellites"
                                    popupregcmd("GPSSatellites")
                                    Exit Function
                                Case "gpsaltitude"
                                    popupregcmd("GPSAltitude")
                                    Exit Function
                                Case "gpscourse"
                                    popupregcmd("GPSCourse")
                                    Exit Function
                                Case "gpsspeed"
                                    popupregcmd("GPSSpeed")
                                    Exit Function
                                Case "gpsunitlat"
                                    popupregcmd("GPSUnitLat")
                                    Exit Function
                                Case "gpsunitlong"
                                    popupregcmd("GPSUnitLong")
                                    Exit Function
                                Case "gpslongitudedec"
                                    popupregcmd("GPSLongitudeDec")
                                    Exit Function
                                Case "gpslatitudedec"
                                    popupregcmd("GPSLatitudeDex")
                                    Exit Function
                                Case "gpscalcdist"
                                    popupregcmd("GPSCalcdist")
                                    Exit Function

                                Case "console"
                                    popupregcmd("Console")
                                    Exit Function

                                Case "platform"
                                    popupregcmd("Platform")
                                    Exit Function
                                Case "cursor"
                                    popupregcmd("Cursor")
                                    Exit Function

                                Case "runapp"
                                    popupregcmd("RunApp")
                                    Exit Function

                                Case "calcrpn"
                                    popupregcmd("CalcRPN")
                                    Exit Function
                                Case "getowner"
                                    popupregcmd("GetOwner")
                                    Exit Function
                            End Select
                        End If

                        ' Reached by any keyword not listed in the gated blocks above,
                        ' whatever the value of tered.
                        Select Case LCase(tdat)
                            Case "formtextbox"
                                Return 555
                            Case "formlabel"
                                Return 554
                            Case "formbutton"
                                Return 550
                            Case "formallbuttons"
                                Return 596

                            Case "formprint"
                                Return 556

                            Case "formbgcolor"
                                Return 557
                            Case "formtextcolor"
                                Return 558

                            Case "formfont"
                                Return 559

                            Case "formcls"
                                Return 552
                            Case "formnew"
                                Return 553

                            Case "formline"
                                Return 560
                            Case "formrect"
                                Return 561
                            Case "formrectangle"
                                Return 561
                            Case "formfillrectangle"
                                Return 562
                            Case "formfillrect"
                                Return 562

                            Case "formellipse"
                                Return 563
                            Case "formfillellipse"
                                Return 564

                            Case "formpen"
                                Return 565
                            Case "formbrush"
                                Return 566

                            Case "formsettings"
                                Return 581

                            Case "formdrawtext"
                                Return 570

                            Case "formtextboxselection"
                                Return 600

                            Case Else
                                If tered = 1 Then
                                    Select Case LCase(tdat)
                                        Case "formloadbitmap"
                                            Return 571
                                        Case "formdrawbitmap"
                                            Return 572
                                        Case "formbitmapcolor"
                                            Return 573
                                        Case "formbitmapcolorclear"
                                            Return 574
                                        Case "formbitmapsource"
                                            Return 575
                                        Case "formbitmaptarget"
                                            Return 576
                                        Case "formupdatebitmap"
                                            Return 580
                                        Case "formupdatebitmap"
                                            Return 580

                                        Case "formmenu"
                                            Return 582

                                        Case "bitmapdrawbitmap"
                                            Return 583
                                        Case "bitmapline"
                                            Return 584
                                        Case "bitmaprectangle"
                                            Return 585
                                        Case "bitmaprect"
                                            Return 585

                                        Case "bitmapfillrectangle"
                                            Return 586
                                        Case "bitmapfillrect"
                                            Return 586
                                        Case "bitmapellipse"
                                            Return 587
                                        Case "bitmapfillellipse"
                                            Return 588
                                        Case "bitmapdrawtext"
                                            Return 589

                                        Case "formcreatebitmap"
                                            Return 590

                                        Case "formbitmapfill"
                                            Return 591
                                        Case "formbitmapsave"
                                            Return 599

                                        Case "formcreatepoly"
                                            Return 601
                                        Case "formaddpoint"
                                            Return 602
                                        Case "formdrawpoly"
                                            Return 603
                                        Case "formdrawfillpoly"
                                            Return 604
                                        Case "bitmapdrawpoly"
                                            Return 605
                                        Case "bitmapdrawfillpoly"
                                            Return 606
                                        Case "formpolypen"
                                            Return 607
                                        Case "formpolybrush"
                                            Return 608

                                        Case "formtextwidth"
                                            Return 611
                                        Case "formtextheight"
                                            Return 612

                                        Case "regcreatekey"
                                            Return 680
                                        Case "regdeletekey"
                                            Return 681
                                        Case "reggetvalue"
                                            Return 683
                                        Case "regsetvalue"
                                            Return 682
                                        Case "regdeletevalue"
                                            Return 684

                                        Case "clipset"
                                            Return 127
                                        Case "clipget"
                                            Return 128

                                    End Select
                                Else
                                    Select Case LCase(tdat)
                                        Case "formloadbitmap"
                                            popupregcmd("FormLoadBitmap")
                                            Exit Function
                                        Case "formdrawbitmap"
                                            popupregcmd("FormDrawBitmap")
                                            Exit Function
                                        Case "formbitmapcolor"
                                            popupregcmd("FormBitMapColor")
                                            Exit Function
                                        Case "formbitmapcolorclear"
                                            popupregcmd("FormBitmapColorClear")
                                            Exit Function
                                        Case "formbitmapsource"
                                            popupregcmd("FormBitmapSource")
                                            Exit Function
                                        Case "formbitmaptarget"
                                            popupregcmd("FormUpdateTarget")
                                            Exit Function
                                        Case "formupdatebitmap"
                                            popupregcmd("FormUpdateBitmap")
                                            Exit Function

                                        Case "formmenu"
                                            popupregcmd("FormMenu")
                                            Exit Function

                                        Case "bitmapdrawbitmap"
                                            popupregcmd("BitMapDrawBitMap")
                                            Exit Function
                                        Case "bitmapline"
                                            popupregcmd("BitMapLine")
                                            Exit Function
                                        Case "bitmaprectangle"
                                            popupregcmd("BitMapRectangle")
                                            Exit Function
                                        Case "bitmaprect"
                                            popupregcmd("BitMapRect")
                                            Exit Function

                                        Case "bitmapfillrectangle"
                                            popupregcmd("BitMapFillRectangle")
                                            Exit Function
                                        Case "bitmapfillrect"
                                            popupregcmd("BitMapFillRect")
                                            Exit Function
                                        Case "bitmapellipse"
                                            popupregcmd("BitMapEllipse")
                                            Exit Function
                                        Case "bitmapfillellipse"
                                            popupregcmd("BitMapFillEllipse")
                                            Exit Function
                                        Case "bitmapdrawtext"
                                            popupregcmd("BitMapDrawText")
                                            Exit Function

                                        Case "formcreatebitmap"
                                            popupregcmd("FormCreateBitMap")
                                            Exit Function

                                        Case "formbitmapfill"
                                            popupregcmd("FormBitMapFill")
                                            Exit Function
                                        Case "formbitmapsave"
                                            popupregcmd("FormBitmapSave")
                                            Exit Function

                                        Case "formcreatepoly"
                                            popupregcmd("FormCreatePoly")
                                            Exit Function
                                        Case "formaddpoint"
                                            popupregcmd("FormAddPoint")
                                            Exit Function
                                        Case "formdrawpoly"
                                            popupregcmd("FormDrawPoly")
                                            Exit Function
                                        Case "formdrawfillpoly"
                                            popupregcmd("FormDrawFillPoly")
                                            Exit Function
                                        Case "bitmapdrawpoly"
                                            popupregcmd("BitmapDrawPoly")
                                            Exit Function
                                        Case "bitmapdrawfillpoly"
                                            popupregcmd("BitMapDrawFillPoly")
                                            Exit Function
                                        Case "formpolypen"
                                            popupregcmd("FormPolyPen")
                                            Exit Function
                                        Case "formpolybrush"
                                            popupregcmd("FormPolyBrush")
                                            Exit Function

                                        Case "formtextwidth"
                                            popupregcmd("FormTextWidth")
                                            Exit Function
                                        Case "formtextheight"
                                            popupregcmd("FormTextHeight")
                                            Exit Function

                                        Case "regcreatekey"
                                            popupregcmd("RegCreateKey")
                                            Exit Function
                                        Case "regdeletekey"
                                            popupregcmd("RegDeleteKey")
                                            Exit Function
                                        Case "reggetvalue"
                                            popupregcmd("RegGetValue")
                                            Exit Function
                                        Case "regsetvalue"
                                            popupregcmd("RegSetValue")
                                            Exit Function
                                        Case "regdeletevalue"
                                            popupregcmd("RegDeleteValue")
                                            Exit Function

                                        Case "clipset"
                                            popupregcmd("ClipSet")
                                            Exit Function
                                        Case "clipget"
                                            popupregcmd("ClipGet")
                                            Exit Function
                                    End Select

                                End If

                                Select Case LCase(tdat)

                                    Case "formmousedown"
                                        Return 577
                                    Case "formmousex"
                                        Return 578
                                    Case "formmousey"
                                        Return 579

                                    Case "formcurmousex"
                                        Return 592
                                    Case "formcurmousey"
                                        Return 593

                                    Case "formmouseup"
                                        Return 594
                                    Case "formmousemove"
                                        Return 595

                                    Case "doevents"
                                        Return 107
                                    Case "sleep"
                                        Return 41
                                    Case "playsound"
                                        Return 4

                                    Case "fileopen"
                                        Return 620

                                    Case "fileclose"
                                        Return 621

                                    Case "filereadline"
                                        Return 623
                                    Case "filewriteline"
                                        Return 622
                                    Case "fileeof"
                                        Return 624
                                    Case "filepeek"
                                        Return 625
                                    Case "fileseek"
                                        Return 626
                                    Case "fileread"
                                        Return 627
                                    Case "filereadfile"
                                        Return 635
                                    Case "filewritefile"
                                        Return 636
                                    Case "filewrite"
                                        Return 628

                                    Case "filequickload"
                                        Return 629
                                    Case "filequicksave"
                                        Return 630
                                    Case "filequickadd"
                                        Return 631
                                    Case "filequicksaveall"
                                        Return 640
                                    Case "filequickloadall"
                                        Return 641

                                    Case "keystate"
                                        Return 116
                                    Case "keydown"
                                        Return 117

                                    Case "settime"
                                        Return 118
                                    Case "setdate"
                                        Return 119
                                    Case "keyregister"
                                        Return 120
                                    Case "keyunregister"
                                        Return 121

                                    Case "tofloat"
                                        Return 139
                                    Case "fromfloat"
                                        Return 140

                                    Case Else

                                        If tered = 1 Then
                                            Select Case LCase(tdat)
                                                Case "socketconnect" : Return 660
                                                Case "socketclose" : Return 662
                                                Case "socketdata" : Return 663
                                                Case "socketoutput" : Return 664
                                                Case "socketlisten" : Return 661
                                                Case "socketerror" : Return 665
                                                Case "socketstate" : Return 666
                                                Case "socketgetbyte" : Return 671
                                                Case "socketbuff" : Return 667
                                                Case "socketbuffer" : Return 667
                                                Case "socketinput" : Return 668
                                                Case "socketclearerror" : Return 669
                                                Case "socketquickcheck" : Return 670
                                                Case "formres" : Return 597
                                                Case "formresolution" : Return 597
                                                Case "formpos" : Return 598
                                                Case "formposition" : Return 598
                                            End Select
                                        Else
                                            Select Case LCase(tdat)
                                                Case "socketconnect" : popupregcmd("SocketConnect")
                                                    Exit Function
                                                Case "socketclose" : popupregcmd("SocketClose")
                                                    Exit Function
                                                Case "socketdata" : popupregcmd("SocketStat")
                                                    Exit Function
                                                Case "socketoutput" : popupregcmd("SocketOutput")
                                                    Exit Function
                                                Case "socketlisten" : popupregcmd("SocketListen")
                                                    Exit Function
                                                Case "socketerror" : popupregcmd("SocketError")
                                                    Exit Function
                                                Case "socketstate" : popupregcmd("SocketState")
                                                    Exit Function
                                                Case "socketbuff" : popupregcmd("SocketBuff")
                                                    Exit Function
                                                Case "socketbuffer" : popupregcmd("SocketBuffer")
                                                    Exit Function
                                                Case "socketinput" : popupregcmd("SocketInput")
                                                    Exit Function
                                                Case "socketgetbyte" : popupregcmd("SocketGetByte")
                                                    Exit Function
                                                Case "socketclearerror" : popupregcmd("SocketClearError")
                                                    Exit Function
                                                Case "socketquickcheck" : popupregcmd("SocketQuickCheck")
                                                    Exit Function
                                                Case "formres" : popupregcmd("FormRes")
                                                    Exit Function
                                                Case "formresolution" : popupregcmd("FormResolution")
                                                    Exit Function
                                                Case "formpos" : popupregcmd("FormPos")
                                                    Exit Function
                                                Case "formposition" : popupregcmd("FormPosition")
                                                    Exit Function
                                            End Select
                                        End If
                                        If tered = 1 Then
                                            Select Case LCase(tdat)
                                                Case "gettime" : Return 28
                                                Case "getdate" : Return 27
                                            End Select
                                        Else
                                            Select Case LCase(tdat)
                                                Case "gettime" : popupregcmd("GetTime")
                                                    Exit Function
                                                Case "getdate" : popupregcmd("GetDate")
                                                    Exit Function
                                            End Select
                                        End If
                                        Select Case LCase(tdat)

                                            Case "filedelete"
                                                Return 632
                                            Case "filemove"
                                                Return 633
                                            Case "filecopy"
                                                Return 634

                                            Case Else
                                                If tered = 1 Then
                                                    Select Case LCase(tdat)
                                                        Case "krdbopen" : Return 650
                                                        Case "krdbclose" : Return 651
                                                        Case "krdbaddfield" : Return 652
                                                        Case "krdbreadrecord" : Return 655
                                                        Case "krdbwriterecord" : Return 656
                                                        Case "krdbgetfield" : Return 657
                                                        Case "krdbsetfield" : Return 658
                                                        Case "krdbrecords" : Return 653
                                                        Case "krdbaddrecord" : Return 654
                                                        Case "krdbresetfields" : Return 659
                                                    End Select
                                                Else
                                                    Select Case LCase(tdat)
                                                        Case "krdbopen" : popupregcmd("KRDBOpen")
                                                            Exit Function
                                                        Case "krdbclose" : popupregcmd("KRDBClose")
                                                            Exit Function
                                                        Case "krdbaddfield" : popupregcmd("KRDBAddField")
                                                            Exit Function
                                                        Case "krdbreadrecord" : popupregcmd("KRDBReadRecord")
                                                            Exit Function
                                                        Case "krdbwriterecord" : popupregcmd("KRDBWriteRecord")
                                                            Exit Function
                                                        Case "krdbgetfield" : popupregcmd("KRDBGetField")
                                                            Exit Function
                                                        Case "krdbsetfield" : popupregcmd("KRDBSetField")
                                                            Exit Function
                                                        Case "krdbrecords" : popupregcmd("KRDBRecords")
                                                            Exit Function
                                                        Case "krdbaddrecord" : popupregcmd("KRDBAddRecord")
                                                            Exit Function
                                                        Case "krdbresetfields" : popupregcmd("KRDBResetFields")
                                                            Exit Function
                                                    End Select

                                                End If
                                                ' These three keywords are refused with the ZPe
                                                ' message whatever texpd and tered hold, and then
                                                ' leave through the Return 0 at the end.
                                                Select Case LCase(tdat)
                                                    Case "colorbox"
                                                        popupzpecmd("ColorBox")
                                                    Case "appinfo"
                                                        popupzpecmd("AppInfo")
                                                    Case "fuzzy"
                                                        popupzpecmd("Fuzzy")
                                                    Case Else
                                                        ' An unknown keyword ends here with the same 0 a
                                                        ' refused keyword gets, so the return value alone
                                                        ' cannot tell the two apart.
                                                        Return 0
                                                End Select
                                        End Select
                                End Select
                        End Select
                End Select
        End Select
        Return 0
    End Function

    Public Sub popupcmd(ByVal tstr As String)
    End Sub

    ''' <summary>
    ''' Reports a command as unsupported on this platform through serror.
    ''' </summary>
    Public Sub popupxcmd(ByVal tcmd As String)
        serror(tcmd & " is not available on Pocket PC")
    End Sub

    ''' <summary>
    ''' Message for keywords refused while tered is not 1.
    ''' </summary>
    Public Sub popupregcmd(ByVal tcmd As String)
        serror(tcmd & " is not available in the demo")
    End Sub

    ''' <summary>
    ''' Message for keywords refused while texpd is 0, and always for colorbox, appinfo and
    ''' fuzzy.
    ''' </summary>
    Public Sub popupzpecmd(ByVal tcmd As String)
        serror(tcmd & " is only available with the ZPe Option")
    End Sub

    ''' <summary>
    ''' Records an error. It clears eflag, beeps, and stores the message together with the
    ''' current mainobj file and location in GErrtext, GErrfile and Gerrloc. It then passes a
    ''' formatted line to winfo. The position is whatever mainobj holds at the call, so mainobj
    ''' must be current first. Example: "X" at file 2, location 15 gives "!!! ERROR !!! &lt; X
    ''' &gt; (--&gt;2 15&lt;--)".
    ''' </summary>
    Public Sub serror(ByVal dat As String, Optional ByVal teropos As Long = 0)
        eflag = 0
        Beep()
        GErrtext = dat
        GErrfile = mainobj.codefile
        Gerrloc = mainobj.codeloc
        winfo("!!! ERROR !!! < " & dat & " > (-->" & mainobj.codefile.ToString & " " & mainobj.codeloc.ToString & "<--)")
    End Sub

    ''' <summary>
    ''' Uses the same format as serror with WARNING, but it does not beep and leaves eflag and
    ''' the G error fields unchanged.
    ''' </summary>
    Public Sub swarn(ByVal dat As String)
        winfo("!!! WARNING !!! < " & dat & " > (-->" & mainobj.codefile.ToString & " " & mainobj.codeloc.ToString & "<--)")
    End Sub

    Public Sub winfo(ByVal dat As String)
    End Sub

    Public ConsoleMode As Integer = 0
    Public CompileType As Integer = 0 'zpe=0, win=1
    Public ConsolePrintFlag As Integer = 0
    Public ZeusWindowFlag As Integer = 0
    Public ZeusMenuFlags(26) As Integer 'label/strings/icons/integers/
    Public ZeusWindowState As Integer = 0
    ''' <summary>
    ''' Its codefile and codeloc are what serror and swarn report as the error position.
    ''' Creating it here means those reads do not meet Nothing unless it is replaced.
    ''' </summary>
    Public mainobj As New tokenobj
    Public backupobj As New tokenobj

    Public BreakFlag As Integer = 0
End Module

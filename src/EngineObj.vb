Option Explicit On
Option Strict On

'Contains globals and data specific to the interpreter engine.
'Globals and arrays that are specific to a person are not be handled. These are handled by the progdef class instantiations
'Where there are a large number of arrays i.e. a lot of static memory required we may reduce the higher index numbering requirements as in the variables below
'This is to overcome problems with pocket pc limitations, increasing the index for these here unessarily chews up memory need for examples.

Module EngineObj

    Public globaltics As Long ' clock ticks for rand

    Public progdata As New progdatadef   'any global data goes here e.g.code globals and serial data etc
    Public prog As New progdef  'new version, seperate intance and progdef class for each process
    ''' <summary>
    ''' Upper bound 20 gives 21 slots, 0 to 20. Literal indexes read from the code must stay within
    ''' this range.
    ''' </summary>
    Public floatstorage(20) As Single   'temp var used to hold values executed the code i.e. results and outpost storage of value for whem program stores in a register this holds value waiting to be executed as a syscall
    Public floatstorageindex As Integer = 0
    Public stringstorage(20) As String
    Public stringstorageindex As Integer = 0

    ''' <summary>
    ''' Global variables are shared by all instances. Instances reach them through indexes offset by
    ''' 1000000.
    ''' </summary>
    Public globintvarbs(1) As Integer ' Global variables Set  (variables whose scope extends across all proccesses
    Public globalindex As Integer = 0      'store to place global varbs in intvarbs & get can detect we are using global index

    Public globfloatvarbs(1) As Single
    Public globalfloatindex As Integer = 0
    Public globstringvarbs(1) As String
    Public globalstringindex As Integer = 0

    Public Class progdatadef

        Public code(200) As Integer
        Public codetext(200) As String
        Public codefile(200) As Integer
        Public codeloc(200) As Integer
        Public codelookups(200) As Integer
        Public startcodepos As Integer
        Public codeindex As Integer = 100  ' space for this number of inc files to be used in the original code file.
        Public loadedinclude(50) As String
        Public loadedindex As Integer
        Public curfile As String    'use when loading code to track the source file for code lines
        Public lasterrormsg As String  '  holds the eror message
        Public lasterrorcodepos As Integer '  code pos generating the error
        Public lasterrornum As Integer ' holds the type of error
        ''' <summary>
        ''' This stays 1 after an error until something resets it. While it is set, lasterrormsg,
        ''' lasterrornum and lasterrorcodepos describe that error.
        ''' </summary>
        Public lasterrorflag As Integer = 0  '=1 if error encountered and has not yet been reset
        ''' <summary>
        ''' This defaults to 2, the main engine process, so an error recorded without a process
        ''' number is attributed to the engine.
        ''' </summary>
        Public lasterrorproc As Integer = 2   '  holds the proccess number that caused the error, default to 2 = main engine process
        Public lasterrorgoto As Integer = 0   ' when we go to the last error subroutine holds the target goto address to be exceuted on a resume statement

    End Class    ' class holding the common data for the interpreter

    ''' <summary>
    ''' Each instance keeps its own codepos, gosub stack and local variables. The code and the
    ''' literal pools stay shared in progdata and EngineObj.
    ''' </summary>
    Public Class progdef
        'class that handles an instance of the interpreter.
        'code is to be interpreted

        Public codepos As Integer ' current pos in code being excuted
        Public codesize As Integer   ' number of lines to execute
        Public curdimsize As Integer  'holds the last dim + limit statement executed
        Public cmdstat As Integer   ' 0=normal operation
        ''' <summary>
        ''' Declared with upper bound 25, so the stack has 26 entries, 0 to 25.
        ''' </summary>
        Public gosubstack(25) As Integer       ' gosub stack for this instance
        Public gosubidx As Integer      ' or gosubstack

        Public intvarbs(16) As Integer
        Public intvarbsindex As Integer = 16 '  Holds the highest index number.
        Public floatvarbs(16) As Single
        Public floatvarbsindex As Integer = 16 'Holds the highest index number
        Public stringvarbs(16) As String
        Public stringvarbsindex As Integer = 16 'Holds the highest index number

        Public Passedints As Integer = 0 ' First index that an integer is passed to a sub or function
        Public Passedfloats As Integer = 0 ' First index that a float is passed to a sub or function
        Public Passedstrings As Integer = 0 ' First index that a string is passed to a sub or function


        Public Sub setintsize(ByVal tsize As Integer)
            ' increases the intsize to the specified number

            ReDim Preserve intvarbs(tsize)
            intvarbsindex = tsize

        End Sub

        Public Sub setfloatsize(ByVal tsize As Integer)
            ' increases the floatsize to the specified number

            ReDim Preserve floatvarbs(tsize)
            floatvarbsindex = tsize

        End Sub

        Public Sub setstringsize(ByVal tsize As Integer)
            ' increases the stringsize to the specified number

            ReDim Preserve stringvarbs(tsize)
            stringvarbsindex = tsize
        End Sub

        Public Sub clearlocalvarbs()
            'for the current procedure clears all local varbs back to zero
            Dim a As Integer
            ' The loops run inclusive to the stored upper bound, which the setsize methods keep
            ' equal to the array bound. Only this instance's arrays are cleared; the globals are
            ' untouched.
            For a = 0 To intvarbsindex
                intvarbs(a) = 0
            Next
            For a = 0 To floatvarbsindex
                floatvarbs(a) = 0
            Next
            For a = 0 To stringvarbsindex
                ' Strings are reset to an empty string rather than Nothing, so later reads return
                ' "".
                stringvarbs(a) = ""
            Next
        End Sub

        '' Integer accessors

        Public Sub setintvarbvalue(ByVal varbindex As Integer, ByVal tvalue As Integer)
            ' sets the value of the varbindex to tvalue

            If varbindex >= 1000000 Then
                globintvarbs(varbindex - 1000000) = tvalue
                If Engine.Simulatemode = 1 Then
                End If
            Else


                ' A local index above intvarbsindex, the array's upper bound, is not stored. Only a
                ' console warning is written and no exception is raised.
                If varbindex > intvarbsindex Then
                    Engine.ConsoleWriteLine(Me, "!!! Warning !!! Passing unhandled integer data to function")
                Else
                    intvarbs(varbindex) = tvalue
                    If Engine.Simulatemode = 1 Then
                    End If
                End If
            End If

        End Sub


        Public Function getintvarbvalue(ByVal varbindex As Integer) As Integer
            'gets the value of the varbindex
            ' will depend on the index as to the underlying class being read 
            If varbindex >= 1000000 Then
                ' we are using a global integer
                Return globintvarbs(varbindex - 1000000)
            Else

                ' There is no bounds check here, unlike the setter. An index past the array's
                ' upper bound throws IndexOutOfRangeException.
                Return intvarbs(varbindex)

            End If
        End Function


        Public Function readintvarbvalue(Optional ByVal mode As Integer = 0) As Integer
            'By default - read the next value from the code, use it as an index to the intvarbs
            'and return the result
            ' mode 1 = varb references a varb whose index is stored in the oriignal varb 

            Dim tint As Integer = Me.getcodeinc
            If mode = 1 Then
                tint += Engine.getvalue(Me, 0)
            End If

            Return Me.getintvarbvalue(tint)

        End Function


        Public Function readintmvarbvalue() As Integer
            'mode 2  catch readintomvarbvalue in separate function as
            '3 values must be read first to get the index
            ' determins the index from the stored length size(frm code store 2 and 3) and 2 other index references

            Dim tint As Integer = Me.getcodeinc
            Dim length As Integer = Me.getcodeinc


            Dim index As Integer = Engine.getvalue(Me, 0)
            Dim index2 As Integer = Engine.getvalue(Me, 0)

            ' The flat index is base + index2 * length + index, so length is the row width. Base
            ' 10, length 4, index 2 and index2 3 give 10 + 12 + 2 = 24. A global base of 1000000
            ' or more stays in the global range after the sum.
            tint += index2 * length + index

            ' now have the index of the varb

            Return Me.getintvarbvalue(tint)

        End Function


        '' Float accessors

        Public Sub setfloatvarbvalue(ByVal varbindex As Integer, ByVal tvalue As Single)
            ' sets the value of the varbindex to tvalue

            If varbindex >= 1000000 Then
                globfloatvarbs(varbindex - 1000000) = tvalue
                If Engine.Simulatemode = 1 Then
                End If
            Else


                If varbindex > floatvarbsindex Then
                    Engine.ConsoleWriteLine(Me, "!!! Warning !!! Passing unhandled float data to function")
                Else
                    floatvarbs(varbindex) = tvalue
                    If Engine.Simulatemode = 1 Then
                    End If
                End If
            End If

        End Sub


        Public Function getfloatvarbvalue(ByVal varbindex As Integer) As Single
            'gets the value of the varbindex
            ' will depend on the index as to the underlying class being read 
            If varbindex >= 1000000 Then
                ' we are using a global float
                Return globfloatvarbs(varbindex - 1000000)
            Else

                Return floatvarbs(varbindex)

            End If
        End Function


        Public Function readfloatliteralvalue() As Single
            ' read the next code as a varbindex then return the float type floatingstore(index)
            ' refers to a floating point varible i.e. index to floatstorage array - note the different name to the instance array
            ' these are expected to be putconstants.


            Dim tint As Integer = Me.getcodeinc
            ' This indexes the shared floatstorage pool, not this instance's floatvarbs. The
            ' 1000000 global offset is not applied here.
            Return EngineObj.floatstorage(tint)

        End Function


        Public Function readfloatvarbvalue(Optional ByVal mode As Integer = 0) As Single
            'By default - read the next value from the code, use it as an index to the floatvarbs
            'and return the result
            ' mode 1 = varb references a varb whose index is stored in the oriignal varb 

            Dim tint As Integer = Me.getcodeinc
            If mode = 1 Then
                tint += Engine.getvalue(Me, 0)
            End If

            Return Me.getfloatvarbvalue(tint)

        End Function


        Public Function readfloatmvarbvalue() As Single
            'mode 2  catch readfloatmvarbvalue in separate function as
            '3 values must be read first to get the index
            ' determins the index from the stored length size(frm code store 2 and 3) and 2 other index references

            Dim tint As Integer = Me.getcodeinc
            Dim length As Integer = Me.getcodeinc


            Dim index As Integer = Engine.getvalue(Me, 0)
            Dim index2 As Integer = Engine.getvalue(Me, 0)


            tint += index2 * length + index

            ' now have the index of the varb

            Return Me.getfloatvarbvalue(tint)

        End Function

        '' String accessors

        Public Sub setstringvarbvalue(ByVal varbindex As Integer, ByVal tvalue As String)
            ' sets the value of the varbindex to tvalue

            If varbindex >= 1000000 Then
                globstringvarbs(varbindex - 1000000) = tvalue
                If Engine.Simulatemode = 1 Then
                End If
            Else


                If varbindex > stringvarbsindex Then
                    Engine.ConsoleWriteLine(Me, "!!! Warning !!! Passing unhandledstring data to function")
                Else
                    stringvarbs(varbindex) = tvalue
                    If Engine.Simulatemode = 1 Then
                    End If
                End If
            End If

        End Sub


        Public Function getstringvarbvalue(ByVal varbindex As Integer) As String
            'gets the value of the varbindex
            ' will depend on the index as to the underlying class being read 
            If varbindex >= 1000000 Then
                ' we are using a global string
                Return globstringvarbs(varbindex - 1000000)
            Else

                Return stringvarbs(varbindex)

            End If
        End Function


        Public Function readstringliteralvalue() As String
            ' read the next code as a varbindex then return the string type stringstorage(index)
            ' refers to a string litteral i.e. index to stringstorage array - note the different name to the instance array
            ' these are expected to be putconstants.


            Dim tint As Integer = Me.getcodeinc
            ' This indexes the shared stringstorage pool, not this instance's stringvarbs. The
            ' 1000000 global offset is not applied here.
            Return EngineObj.stringstorage(tint)

        End Function


        Public Function readstringvarbvalue(Optional ByVal mode As Integer = 0) As String
            'By default - read the next value from the code, use it as an index to the stringvarbs
            'and return the result
            ' mode 1 = varb references a varb whose index is stored in the oriignal varb 

            Dim tint As Integer = Me.getcodeinc
            If mode = 1 Then
                tint += Engine.getvalue(Me, 0)
            End If

            Return Me.getstringvarbvalue(tint)

        End Function


        Public Function readstringmvarbvalue() As String
            'mode 2  catch readstringmvarbvalue in separate function as
            '3 values must be read first to get the index
            ' determins the index from the stored length size(frm code store 2 and 3) and 2 other index references

            Dim tint As Integer = Me.getcodeinc
            Dim length As Integer = Me.getcodeinc


            Dim index As Integer = Engine.getvalue(Me, 0)
            Dim index2 As Integer = Engine.getvalue(Me, 0)


            tint += index2 * length + index

            ' now have the index of the varb

            Return Me.getstringvarbvalue(tint)

        End Function


        Public Function getcodeinc() As Integer

            ' code is a global code for all instances of the interpreter
            ' we keep track of where each instance is in the code using codepos
            ' the code itself is a global not a progdef variable.
            Dim tint As Integer = progdata.code(codepos)
            codepos += 1

            Return tint

        End Function


        Public Function getcode() As Integer
            ' returns the current code and leaves pointer unincreased
            Return progdata.code(codepos)


        End Function


    End Class

    ''' <summary>
    ''' The code words that runprint reads. Each takes the number that getvalue, getfloatvalue and
    ''' getstringvalue read for the same token; the print terminators, which only runprint has,
    ''' take the readers' end tokens (0, 8, 9, 10, 28, 35) and one free number. The function names
    ''' are the words after ZFUNCTION (41) and the form names the words after ZFORMFUNC (44).
    ''' </summary>
    Public Enum TokenEnum
        ZEOL = 0
        ZINTVARB = 2
        ZCRLF = 3
        ZQUOTE = 5
        ZEOLCRLF = 8
        ZEOLCRLF2 = 9
        ZSUB = 10
        ZINTLITERAL = 11
        ZFLOATLITERAL = 18
        ZFLOATVARB = 19
        ZINTVARBA = 21
        ZFLOATVARBA = 22
        ZSTRINGVARB = 23
        ZCR = 28
        ZLEFTSHIFT = 33
        ZRIGHTSHIFT = 34
        ZENDSUB = 35
        ZCASEINT = 36
        ZCASEFLOAT = 37
        ZCASECHR = 38
        ZCASEVAL = 39
        ZCASEASC = 40
        ZFUNCTION = 41
        ZSTRINGVARBA = 42
        ZCASESTRING = 43
        ZFORMFUNC = 44
        ZMINTVARBA = 45
        ZMFLOATVARBA = 46
        ZMSTRINGVARBA = 47
        ZINTFUNC = 70
        ZFLOATFUNC = 71
        ZSTRINGFUNC = 72
        ZKEYSTATE = 116
        ZKEYDOWN = 117
        ZBITGET = 124
        ZINCS = 125
        ZDECS = 126
        ZCLIPGET = 128
        ZWRITEBIT = 131
        ZREADBIT = 132
        ZRUNTIMER = 135
        ZTOFLOAT = 139
        ZFROMFLOAT = 140
        ZSTRING = 141
        ZCOM = 145
        ZGPSFUNC = 151
        ZFILE = 159
        ZFILE2 = 160
        ZKRDB = 162
        ZSOCK = 165
        ZREGISTRYFUNC = 170
        'functions
        ZSTRLOOKUP = 13
        ZSTRLOOKDOWN = 15
        ZARGS = 24
        ZGETDATE = 27
        ZGETTIME = 28
        ZARGSPASSED = 36
        ZARGSPASSEDINT = 37
        ZARGSPASSEDFLOAT = 38
        ZFORMAT = 42
        ZARGSPASSEDSTRING = 43
        ZLOOKUP = 46
        ZLOOKDOWN = 47
        ZPEEK = 50
        ZGETLABEL = 53
        ZGETTICS = 54
        ZRANDOM = 57
        ZMSGBOX = 58
        ZINPUTBOX = 59
        ZINSTR = 60
        ZMID = 61
        ZLEFT = 62
        ZRIGHT = 63
        ZLEN = 64
        ZREPLACE = 65
        ZABS = 73
        ZACOS = 74
        ZASIN = 75
        ZATAN = 76
        ZATAN2 = 77
        ZCEILING = 78
        ZCOS = 79
        ZCOSH = 80
        ZEXP = 81
        ZFLOOR = 82
        ZLOG = 83
        ZLOG10 = 84
        ZMAX = 85
        ZMIN = 86
        ZPOW = 87
        ZROUND = 88
        ZSIN = 89
        ZSINH = 90
        ZTAN = 91
        ZTANH = 92
        ZSQRT = 93
        ZPLATFORM = 94
        ZGETWORD = 95
        ZUCASE = 96
        ZLCASE = 97
        ZTRIM = 98
        ZRTRIM = 99
        ZLTRIM = 100
        ZBEGINSWITH = 101
        ZENCLOSEDIN = 102
        ZPROPER = 103
        ZPARSEVALUE = 104
        ZINSERT = 105
        ZOVERLAY = 106
        ZSHUNT = 114
        ZGETOWNER = 115
        ZWILD = 129
        ZHEX = 130
        ZINT = 134
        ZCOLORBOX = 137
        ZAPPINFO = 138
        ZFUZZY = 142
        'form functions
        ZFIELDSELECT = 5
        ZTEXTGET = 6
        ZADDBITMAP = 21
        ZGETMOUSEDOWN = 27
        ZMOUSEX = 28
        ZMOUSEY = 29
        ZGETMENU = 33
        ZCREATEBITMAP = 41
        ZMOUSEMOVEX = 43
        ZMOUSEMOVEY = 44
        ZGETMOUSEMOVE = 46
        ZGETALLBUTTONS = 47
        ZGETSELECTEDTEXT = 51
        ZGETTEXTW = 71
        ZGETTEXTH = 72
    End Enum

End Module

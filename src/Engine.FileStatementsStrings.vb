' Runs the engine's file, directory and string statements, reading each operand from the program's
' code stream in a fixed order: raw codes come through getcodeinc, and evaluated expressions come
' through getstringvalue or getvalue. The reads must stay in the order the code was encoded.
' runfile2 dispatches on an opcode to open, read, write, seek and close numbered slots held in
' FileIO, and to one-shot whole-file and directory operations. A slot's Status records what it
' holds: 0 closed, 1 text reader, 2 text writer, 3 binary reader and writer sharing one stream.
' Many file cases return 1 for success and 0 for failure, while the read and position cases return
' a value or -1. The string functions wrap Visual Basic routines with 1-based positions and turn
' exceptions into an empty string, zero or the unchanged input.
Imports System.IO

Partial Module Engine
    ''' <summary>
    ''' Scan position shared by successive rungetword calls, 1-based; it persists between calls and
    ''' is not tied to any particular source string.
    ''' </summary>
    Private engine_index As Integer

    ''' <summary>
    ''' Reads an opcode from the code stream and runs one file or directory statement; each case
    ''' then reads its own operands in order, so the encoder and the case must agree. The function's
    ''' default return of 0 stands wherever a case assigns nothing, for example closing a slot whose
    ''' Status is already 0 or opening with a mode outside the listed ones.
    ''' </summary>
    Public Function runfile2(ByVal curprog As EngineObj.progdef) As Integer
        Dim t As Integer
        Dim tstr As String
        Dim iPos As Integer
        Dim ch1 As Byte
        Dim b As Integer
        Dim filepos As Integer
        Select Case curprog.getcodeinc
            ' Open: slot number, then path through procpath, then mode. A slot that is already
            ' open is left as it is and still reports 1, so a script must close a slot before
            ' reopening it in another mode.
            Case 620
                t = curprog.getcodeinc
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                b = curprog.getcodeinc
                ' Slots are created on first open; the other cases treat a Nothing slot as never
                ' opened.
                If FileIO(t) Is Nothing Then FileIO(t) = New FileIODef
                If FileIO(t).Status > 0 Then
                    runfile2 = 1
                Else
                    ' Modes: 0 read text, 1 create or overwrite text, 2 append text, 5 open an
                    ' existing binary file, 6 create or truncate binary, 7 open or create binary and write at its end.
                    Select Case b
                        Case 0
                            Try
                                FileIO(t).SR = File.OpenText(tstr)
                                FileIO(t).Status = 1
                                runfile2 = 1
                            Catch
                                runfile2 = 0
                            End Try
                        Case 1
                            Try
                                FileIO(t).SW = File.CreateText(tstr)
                                FileIO(t).Status = 2
                                runfile2 = 1
                            Catch
                                runfile2 = 0
                            End Try
                        Case 2
                            Try
                                FileIO(t).SW = File.AppendText(tstr)
                                FileIO(t).Status = 2
                                runfile2 = 1
                            Catch
                                runfile2 = 0
                            End Try
                        Case 5
                            Try
                                FileIO(t).ST = System.IO.File.Open(tstr, IO.FileMode.Open)
                                ' The reader and writer wrap one FileStream, so a seek or a write
                                ' through either one moves the position for both.
                                FileIO(t).BR = New System.IO.BinaryReader(FileIO(t).ST)
                                FileIO(t).BW = New System.IO.BinaryWriter(FileIO(t).ST)
                                FileIO(t).Status = 3
                                runfile2 = 1
                            Catch
                                runfile2 = 0
                            End Try
                        Case 6
                            Try
                                FileIO(t).ST = System.IO.File.Open(tstr, IO.FileMode.Create)
                                FileIO(t).BR = New System.IO.BinaryReader(FileIO(t).ST)
                                FileIO(t).BW = New System.IO.BinaryWriter(FileIO(t).ST)
                                FileIO(t).Status = 3
                                runfile2 = 1
                            Catch
                                runfile2 = 0
                            End Try
                        Case 7
                            Try
                                FileIO(t).ST = System.IO.File.Open(tstr, IO.FileMode.OpenOrCreate)
                                ' Seeking to the end before wrapping the stream makes the first
                                ' binary write land after the existing bytes; a later seek can
                                ' still move back.
                                FileIO(t).ST.Seek(0, IO.SeekOrigin.End)
                                FileIO(t).BR = New System.IO.BinaryReader(FileIO(t).ST)
                                FileIO(t).BW = New System.IO.BinaryWriter(FileIO(t).ST)
                                FileIO(t).Status = 3
                                runfile2 = 1
                            Catch
                                runfile2 = 0
                            End Try
                    End Select
                End If

            ' Close: text streams are closed inside Try so a failure still resets Status, while
            ' the binary close is unguarded and an exception there leaves Status at 3 and reaches
            ' the caller.
            Case 621
                t = curprog.getcodeinc
                If FileIO(t) Is Nothing Then
                    runfile2 = 0
                ElseIf FileIO(t).Status = 0 Then
                Else
                    If FileIO(t).Status = 1 Then
                        Try
                            FileIO(t).SR.Close()
                        Catch
                        End Try
                    End If
                    If FileIO(t).Status = 2 Then
                        Try
                            FileIO(t).SW.Flush()
                            FileIO(t).SW.Close()
                        Catch
                        End Try
                    End If
                    If FileIO(t).Status = 3 Then
                        FileIO(t).BW.Flush()
                        FileIO(t).BW.Close()
                        FileIO(t).BR.Close()
                        FileIO(t).ST.Close()
                        FileIO(t).Status = 0
                    End If
                    FileIO(t).Status = 0
                    runfile2 = 1
                End If


            ' Write line: the text operand is read even for a missing slot, keeping the code
            ' stream aligned; only a text-writer slot writes, and other open states report 1
            ' without writing.
            Case 622
                t = curprog.getcodeinc
                tstr = getstringvalue(curprog, 0)
                If FileIO(t) Is Nothing Then
                    runfile2 = 0
                Else
                    If FileIO(t).Status = 2 Then
                        Try
                            FileIO(t).SW.WriteLine(tstr)
                        Catch
                        End Try
                    End If
                    runfile2 = 1
                End If

            ' End-of-file test: 1 means nothing more to read, and a slot that is neither a text
            ' reader nor binary reports 0.
            Case 624
                t = curprog.getcodeinc
                If FileIO(t) Is Nothing Then
                    runfile2 = 0
                Else
                    If FileIO(t).Status = 1 Then
                        iPos = FileIO(t).SR.Peek()
                        If iPos = -1 Then
                            runfile2 = 1
                        Else
                            runfile2 = 0
                        End If
                    ElseIf FileIO(t).Status = 3 Then
                        Try
                            ' PeekChar decodes a character without consuming it and can throw on
                            ' bytes that do not form one; the catch then reports not-at-end.
                            iPos = FileIO(t).BR.PeekChar()
                            If iPos = -1 Then
                                runfile2 = 1
                            Else
                                runfile2 = 0
                            End If
                        Catch
                            runfile2 = 0
                        End Try
                    Else
                        runfile2 = 0
                    End If
                End If

            ' Peek: returns the next character code without consuming it, or -1 at end or when the
            ' slot cannot be read.
            Case 625
                t = curprog.getcodeinc
                If FileIO(t) Is Nothing Then
                    runfile2 = -1
                ElseIf FileIO(t).Status = 1 Then
                    iPos = FileIO(t).SR.Peek()
                    runfile2 = iPos
                ElseIf FileIO(t).Status = 3 Then
                    iPos = FileIO(t).BR.PeekChar()
                    runfile2 = iPos
                Else
                    runfile2 = -1
                End If

            ' Seek: the position operand is read before the slot checks so the code stream stays
            ' in step; the offset counts bytes from the start, and the case reports 0.
            Case 626
                t = curprog.getcodeinc
                iPos = getvalue(curprog, 0)
                If FileIO(t) Is Nothing Then
                    runfile2 = 0
                ElseIf FileIO(t).Status = 0 Then
                Else
                    If FileIO(t).Status = 1 Then
                        FileIO(t).SR.BaseStream.Seek(iPos, IO.SeekOrigin.Begin)
                        ' A StreamReader reads ahead into its own buffer, so without discarding it
                        ' the next read would continue from the old buffered data instead of the
                        ' new offset.
                        FileIO(t).SR.DiscardBufferedData()
                    End If
                    If FileIO(t).Status = 2 Then
                        ' Flushing first writes pending text at the old position before the stream
                        ' moves.
                        FileIO(t).SW.Flush()
                        FileIO(t).SW.BaseStream.Seek(iPos, IO.SeekOrigin.Begin)
                    End If
                    If FileIO(t).Status = 3 Then
                        FileIO(t).BW.BaseStream.Seek(iPos, IO.SeekOrigin.Begin)
                    End If
                    runfile2 = 0
                End If


            ' Read one: a text slot returns the next character code or -1 at end; a binary slot
            ' returns the next byte, where ReadByte throws at end and the catch turns that into
            ' -1.
            Case 627
                t = curprog.getcodeinc
                If FileIO(t) Is Nothing Then
                    runfile2 = -1
                ElseIf FileIO(t).Status = 1 Then
                    Try
                        ' If Read throws, iPos keeps its earlier value, which is 0 on a fresh
                        ' call.
                        iPos = FileIO(t).SR.Read()
                    Catch
                    End Try
                    runfile2 = iPos
                ElseIf FileIO(t).Status = 3 Then
                    Try
                        iPos = FileIO(t).BR.ReadByte()
                    Catch
                        iPos = -1
                    End Try
                    runfile2 = iPos
                Else
                    runfile2 = -1
                End If

            ' Write without newline. An empty string is replaced by one null character, so a
            ' binary slot still receives a single 0 byte.
            Case 628
                t = curprog.getcodeinc
                tstr = getstringvalue(curprog, 0)
                If tstr = "" Then
                    tstr = vbNullChar
                End If
                If FileIO(t) Is Nothing Then
                    runfile2 = 0
                Else
                    If FileIO(t).Status = 2 Then
                        Try
                            FileIO(t).SW.Write(tstr)
                        Catch
                        End Try
                    End If
                    If FileIO(t).Status = 3 Then
                        Try
                            ' Each character is written as one byte from its Asc code; a code that
                            ' does not fit in a Byte throws, and the catch ends the loop with the
                            ' earlier bytes already written.
                            For b = 1 To Len(tstr)
                                ch1 = Asc(Mid(tstr, b, 1))
                                FileIO(t).BW.Write(ch1)
                            Next
                        Catch
                        End Try
                    End If
                    runfile2 = 0
                End If

            ' Same behaviour as opcode 628; the loop bound uses the Length property instead of
            ' Len, which gives the same count here.
            Case 636
                t = curprog.getcodeinc
                tstr = getstringvalue(curprog, 0)
                If tstr = "" Then
                    tstr = vbNullChar
                End If
                If FileIO(t) Is Nothing Then
                    runfile2 = 0
                Else
                    If FileIO(t).Status = 2 Then
                        Try
                            FileIO(t).SW.Write(tstr)
                        Catch
                        End Try
                    End If
                    If FileIO(t).Status = 3 Then
                        Try
                            For b = 1 To tstr.Length
                                ch1 = Asc(Mid(tstr, b, 1))
                                FileIO(t).BW.Write(ch1)
                            Next
                        Catch
                        End Try
                    End If
                    runfile2 = 0
                End If

            ' Whole-file write: path, then text, both read before any file work. The file is
            ' created or overwritten, gets the text plus a line break and is closed again, without
            ' using a slot.
            Case 630
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Dim outtext As String = getstringvalue(curprog, 0)
                Dim sw As IO.StreamWriter
                Try
                    sw = File.CreateText(tstr)
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                Try
                    sw.WriteLine(outtext)
                Catch
                    ' On a write failure the writer is closed before returning so the file handle
                    ' is not left open.
                    sw.Close()
                    runfile2 = 0
                    Exit Function

                End Try
                Try
                    sw.Flush()
                    sw.Close()
                Catch
                End Try
                runfile2 = 1
                Exit Function


            ' As 630 but without a trailing line break, so the file holds exactly the text.
            Case 640
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Dim outtext As String = getstringvalue(curprog, 0)
                Dim swk As IO.StreamWriter
                Try
                    swk = File.CreateText(tstr)
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                Try
                    swk.Write(outtext)
                Catch
                    swk.Close()
                    runfile2 = 0
                    Exit Function

                End Try
                Try
                    swk.Flush()
                    swk.Close()
                Catch
                End Try
                runfile2 = 1

            ' Appends the text and a line break to the file, creating it if it does not exist.
            Case 631
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Dim outtext As String = getstringvalue(curprog, 0)
                Dim sw1 As IO.StreamWriter
                Try
                    sw1 = File.AppendText(tstr)
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                Try
                    sw1.WriteLine(outtext)
                Catch
                    sw1.Close()
                    runfile2 = 0
                    Exit Function

                End Try
                Try
                    sw1.Flush()
                    sw1.Close()
                Catch
                End Try
                runfile2 = 1

            ' File.Delete raises no error for a missing file, so that case also returns 1.
            Case 632
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Try
                    File.Delete(tstr)
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                runfile2 = 1

            ' Move and copy both read the source path and then the destination path, each passed
            ' through procpath.
            Case 633
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Dim newpath As String = getstringvalue(curprog, 0)
                newpath = procpath(newpath)
                Try
                    File.Move(tstr, newpath)
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                runfile2 = 1

            Case 634
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Dim newpath As String = getstringvalue(curprog, 0)
                newpath = procpath(newpath)
                Try
                    ' This Copy overload does not overwrite, so an existing destination makes the
                    ' case return 0.
                    File.Copy(tstr, newpath)
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                runfile2 = 1

            ' Byte position of a binary slot from the start, or -1 for a missing, non-binary or
            ' failing slot.
            Case 639
                t = curprog.getcodeinc
                If FileIO(t) Is Nothing OrElse FileIO(t).Status <> 3 Then
                    filepos = -1
                Else
                    Try
                        filepos = FileIO(t).BW.BaseStream.Position
                    Catch
                        filepos = -1
                    End Try
                End If
                runfile2 = filepos

            ' Directory.Delete without the recursive flag removes only an empty directory; a
            ' non-empty one fails with 0.
            Case 642
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Try
                    Directory.Delete(tstr)
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                runfile2 = 1

            ' CreateDirectory also succeeds when the directory already exists, so 1 means the
            ' directory is there afterwards, not that it was new.
            Case 643
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Dim m As DirectoryInfo
                Try
                    m = Directory.CreateDirectory(tstr)
                    If m.Exists = False Then
                        runfile2 = 0
                        Exit Function

                    End If
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                runfile2 = 1

            ' Changes the process working directory, which affects relative paths later handed to
            ' the file APIs.
            Case 644
                tstr = getstringvalue(curprog, 0)
                tstr = procpath(tstr)
                Try
                    Directory.SetCurrentDirectory(tstr)
                Catch
                    runfile2 = 0
                    Exit Function

                End Try
                runfile2 = 1

        End Select

        Exit Function
    End Function

    ''' <summary>
    ''' Stores the error-handling mode code in lasterrorproc; only mode 1 is followed in the stream
    ''' by one more code, the jump target kept in lasterrorgoto.
    ''' </summary>
    Public Sub dorunonerror(ByVal curprog As EngineObj.progdef)
        Dim t As Integer
        t = curprog.getcodeinc
        EngineObj.progdata.lasterrorproc = t
        If t = 1 Then
            EngineObj.progdata.lasterrorgoto = curprog.getcodeinc
        End If
    End Sub

    ''' <summary>
    ''' Substring with a 1-based start: Mid returns an empty string for a start past the end and
    ''' throws for a start below 1 or a negative length, which the catch turns into an empty result.
    ''' Example: "abcdef", 2, 3 gives "bcd".
    ''' </summary>
    Public Function runmid(ByVal curprog As EngineObj.progdef) As String
        Dim tstr As String
        Dim iindex As Integer
        Dim ilength As Integer
        tstr = getstringvalue(curprog, 0)
        iindex = getvalue(curprog, 0)
        ilength = getvalue(curprog, 0)
        Try
            runmid = Mid(tstr, iindex, ilength)
        Catch
            runmid = ""
        End Try

    End Function

    Public Function runinsert(ByVal curprog As EngineObj.progdef) As String
        Dim tstr As String
        Dim iindex As Integer
        Dim addstr As String
        tstr = getstringvalue(curprog, 0)
        iindex = getvalue(curprog, 0)
        addstr = getstringvalue(curprog, 0)
        Try
            ' Scripts use 1-based positions and String.Insert is zero-based. Example: "abc", 2,
            ' "X" gives "aXbc". A position of 0 or below inserts at the start. A position past the
            ' end throws and returns the input unchanged.
            iindex = iindex - 1
            If iindex < 0 Then iindex = 0

            runinsert = (tstr.Insert(iindex, addstr))
        Catch
            runinsert = tstr
        End Try

    End Function

    ''' <summary>
    ''' Overwrites characters in place with the Mid statement, which never changes the string's
    ''' length. A length of 0 or less lets as many characters of addstr as fit be copied: "abcdef",
    ''' 2, 0, "XY" gives "aXYdef", while length 1 gives "aXcdef". A start below 1 throws and yields
    ''' an empty string.
    ''' </summary>
    Public Function runoverlay(ByVal curprog As EngineObj.progdef) As String
        Dim iindex As Integer
        Dim ilength As Integer
        Dim tstr As String
        Dim addstr As String
        tstr = getstringvalue(curprog, 0)
        iindex = getvalue(curprog, 0)
        ilength = getvalue(curprog, 0)
        addstr = getstringvalue(curprog, 0)
        Try
            If ilength > 0 Then
                Mid(tstr, iindex, ilength) = addstr
            Else
                Mid(tstr, iindex, Integer.MaxValue) = addstr
            End If
        Catch
            runoverlay = ""
            Exit Function

        End Try
        Return tstr
    End Function

    ''' <summary>
    ''' Left returns the whole string when the count exceeds its length and throws for a negative
    ''' count, which becomes an empty result.
    ''' </summary>
    Public Function runleft(ByVal curprog As EngineObj.progdef) As String
        Dim tstr As String
        Dim ilength As Integer
        tstr = getstringvalue(curprog, 0)
        ilength = getvalue(curprog, 0)
        Try
            runleft = Left(tstr, ilength)
        Catch
            runleft = ""
        End Try

    End Function

    ''' <summary>
    ''' Same rules as runleft, counting from the end: "abcdef", 2 gives "ef".
    ''' </summary>
    Public Function runright(ByVal curprog As EngineObj.progdef) As String
        Dim tstr As String
        Dim ilength As Integer
        tstr = getstringvalue(curprog, 0)
        ilength = getvalue(curprog, 0)
        Try
            runright = Right(tstr, ilength)
        Catch
            runright = ""
        End Try

    End Function

    ''' <summary>
    ''' 1-based search from iindex that returns the position of str2, or 0 when absent. A start
    ''' below 1 throws and also gives 0. Example: "abcabc", 3, "bc" gives 5.
    ''' </summary>
    Public Function runinstr(ByVal curprog As EngineObj.progdef) As Integer
        Dim tstr As String
        Dim iindex As Integer
        Dim str2 As String
        tstr = getstringvalue(curprog, 0)
        iindex = getvalue(curprog, 0)
        str2 = getstringvalue(curprog, 0)
        Dim ipos As Integer
        Try
            ipos = InStr(iindex, tstr, str2)
        Catch
            runinstr = 0
            Exit Function

        End Try
        runinstr = ipos
    End Function

    ''' <summary>
    ''' strmatch takes a zero-based start, so the start is lowered by one before the call and the
    ''' result raised by one after it; an exception yields 0.
    ''' </summary>
    Public Function runwild(ByVal curprog As EngineObj.progdef) As Integer
        Dim tstr As String
        Dim iindex As Integer
        Dim str2 As String
        tstr = getstringvalue(curprog, 0)
        iindex = getvalue(curprog, 0)
        str2 = getstringvalue(curprog, 0)

        Dim i2 As Integer
        Try
            i2 = strmatch(iindex - 1, tstr, str2)
        Catch
            runwild = 0
            Exit Function
        End Try

        runwild = i2 + 1

    End Function

    ''' <summary>
    ''' Formats the number with a .NET numeric format string: 255 with "X" gives "FF" and with "X4"
    ''' gives "00FF". An invalid format throws and yields an empty string.
    ''' </summary>
    Public Function runhex(ByVal curprog As EngineObj.progdef) As String
        Dim iindex As Integer
        Dim str2 As String
        iindex = getvalue(curprog, 0)
        str2 = getstringvalue(curprog, 0)
        Try
            runhex = iindex.ToString(str2)

        Catch
            runhex = ""
        End Try
        Return runhex
    End Function


    Public Function runlen(ByVal curprog As EngineObj.progdef) As Integer
        Return getstringvalue(curprog, 0).Length
    End Function


    ''' <summary>
    ''' EndsWith with a single string argument compares under the current culture; an empty s2
    ''' matches and gives 1.
    ''' </summary>
    Public Function runendswith(ByVal curprog As EngineObj.progdef) As Integer
        Dim s1 As String
        Dim s2 As String
        s1 = getstringvalue(curprog, 0)
        s2 = getstringvalue(curprog, 0)
        Try
            If s1.EndsWith(s2) = True Then
                Return 1
            Else
                Return 0
            End If
        Catch
            Return 0
        End Try

    End Function

    Public Function runbeginswith(ByVal curprog As EngineObj.progdef) As Integer
        Dim s1 As String
        Dim s2 As String
        s1 = getstringvalue(curprog, 0)
        s2 = getstringvalue(curprog, 0)
        Try
            If s1.StartsWith(s2) = True Then
                Return 1
            Else
                Return 0
            End If
        Catch
            Return 0
        End Try

    End Function


    ''' <summary>
    ''' Finds searchstr from a 1-based start and returns the text that follows it, as extracted by
    ''' getword with mode 1 and the lookahead characters. A negative start is the flag for decoding
    ''' the result with cvthttp, and its absolute value is used as the start.
    ''' </summary>
    Public Function runparsevalue(ByVal curprog As EngineObj.progdef) As String
        Dim tstr As String
        Dim ipos As Integer

        Dim searchstr As String
        Dim iindex As Integer
        Dim lookahead As String
        Dim httpmode As Integer = 0

        tstr = getstringvalue(curprog, 0)
        iindex = getvalue(curprog, 0)
        If iindex < 0 Then
            iindex = iindex * -1
            httpmode = 1
        End If

        searchstr = getstringvalue(curprog, 0)
        lookahead = getstringvalue(curprog, 0)

        ipos = InStr(iindex, tstr, searchstr)
        If ipos = 0 Then
            Return ""
        End If
        ' ipos now points just past the match. Example: "a=1&b=2", start 1, "b=": InStr gives 5,
        ' so ipos is 7, the "2".
        ipos = ipos + searchstr.Length
        If ipos > tstr.Length Then
            Return ""
        End If
        ' A value that would begin with one of the lookahead characters counts as empty, e.g.
        ' "b=&" with lookahead "&".
        If InStr(lookahead, Mid(tstr, ipos, 1)) > 0 Then Return ""
        Dim outstr As String = ""
        Dim iret As Integer
        iret = getword(ipos, tstr, outstr, 1, lookahead)
        If httpmode = 1 Then outstr = cvthttp(outstr)

        Return outstr
    End Function


    ''' <summary>
    ''' Decodes form-style URL text: "+" becomes a space, and "%" followed by two characters read as
    ''' hex becomes that character. Example: "a%20b+c" gives "a b c".
    ''' </summary>
    Public Function cvthttp(ByVal tstr As String) As String
        Dim ch As Integer
        Dim buf As String
        Dim ilen As Integer
        Dim i As Integer
        Dim sb As New Text.StringBuilder
        ilen = Len(tstr)

        For i = 1 To ilen
            ch = Asc(Mid(tstr, i, 1))

            If ch = 43 Then ch = 32

            If ch = 37 Then
                ' Advancing the For variable here skips the two hex digits, and the loop's own
                ' step then moves past them. Near the end Mid returns fewer characters, so a
                ' trailing "%4" decodes as character 4.
                i = i + 1
                buf = Mid(tstr, i, 1)
                i = i + 1
                buf = buf & Mid(tstr, i, 1)
                ch = Val("&H" & buf)
            End If

            sb.Append(Chr(ch))
        Next
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Mode 0 trims both ends, 1 the end and 2 the start, removing any character found in
    ''' trimchars; an empty trimchars makes the Trim methods remove white space instead.
    ''' </summary>
    Public Function runtrim(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As String
        Dim tstr As String
        Dim trimchars As String

        tstr = getstringvalue(curprog, 0)
        trimchars = getstringvalue(curprog, 0)
        Dim retstr As String
        Try
            Select Case mode
                Case 0
                    retstr = tstr.Trim(trimchars.ToCharArray)
                Case 1
                    retstr = tstr.TrimEnd(trimchars.ToCharArray)
                Case 2
                    retstr = tstr.TrimStart(trimchars.ToCharArray)
            End Select
        Catch
            retstr = tstr
        End Try
        Return retstr
    End Function

    ''' <summary>
    ''' Returns the next word from the source, continuing from engine_index unless a positive start
    ''' is given. Operands come as source, start, mode, lookahead and a flag code. When the flag is
    ''' 1, one more code names an integer variable that receives the position getword returns, so a
    ''' script can resume the scan itself.
    ''' </summary>
    Public Function rungetword(ByVal curprog As EngineObj.progdef) As String
        Dim sourcestr As String
        Dim mode As Integer
        Dim lookahead As String
        Dim index As Integer
        Dim destvarindex As Integer
        Dim hasvar As Integer
        Dim DestStr As String = ""
        sourcestr = getstringvalue(curprog, 0)
        index = getvalue(curprog, 0)
        If index > 0 Then
            engine_index = index
        End If
        If engine_index < 1 Then engine_index = 1
        mode = getvalue(curprog, 0)
        lookahead = getstringvalue(curprog, 0)
        hasvar = curprog.getcodeinc
        If hasvar = 1 Then
            destvarindex = curprog.getcodeinc
        End If
        Try
            ' If getword throws, engine_index keeps its previous value because the assignment
            ' never happens.
            engine_index = getword(engine_index, sourcestr, DestStr, mode, lookahead)
        Catch
            DestStr = ""
        End Try
        If hasvar = 1 Then
            curprog.setintvarbvalue(destvarindex, engine_index)
        End If
        Return DestStr
    End Function
    ''' <summary>
    ''' A first mode code of 0 replaces every occurrence and ends the operands. Otherwise a start
    ''' position and a second mode code follow, and a second mode other than 0 is followed by a
    ''' maximum replacement count.
    ''' </summary>
    Public Function runreplace(ByVal curprog As EngineObj.progdef) As String
        Dim instr As String
        Dim findstr As String
        Dim replacestr As String
        Dim mode As Integer
        Dim startpos As Integer
        Dim numreplace As Integer
        instr = getstringvalue(curprog, 0)
        findstr = getstringvalue(curprog, 0)
        replacestr = getstringvalue(curprog, 0)

        mode = curprog.getcodeinc
        If mode = 0 Then
            ' replace all
            Try
                runreplace = Replace(instr, findstr, replacestr)
            Catch
                runreplace = ""
            End Try
            Exit Function

        End If

        startpos = getvalue(curprog, 0)
        mode = curprog.getcodeinc
        If mode = 0 Then
            ' replace from position given to end of string
            Try
                If startpos > 1 Then
                    ' Replace with a start returns only the text from that start onward, so the
                    ' untouched prefix is put back in front. Example: "aXbXc", "X", "-", start 3:
                    ' Replace gives "b-c", and the prefix "aX" makes "aXb-c".
                    runreplace = Mid(instr, 1, startpos - 1) & Replace(instr, findstr, replacestr, startpos)
                Else
                    runreplace = Replace(instr, findstr, replacestr, 1)
                End If
            Catch
                runreplace = instr
                Exit Function

            End Try
            Exit Function

        End If

        ' replace for length given
        numreplace = getvalue(curprog, 0)
        Try
            If startpos > 1 Then
                runreplace = Mid(instr, 1, startpos - 1) & Replace(instr, findstr, replacestr, startpos, numreplace)
            Else
                ' Here a start of 0 or less is passed straight to Replace, which throws, so the
                ' catch returns the input unchanged; a count of -1 means no limit.
                runreplace = Replace(instr, findstr, replacestr, startpos, numreplace)
            End If
        Catch
            runreplace = instr
            Exit Function

        End Try
        Exit Function


    End Function


End Module

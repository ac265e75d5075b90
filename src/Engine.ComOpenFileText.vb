' Runs two opcode-driven interpreter routines that both pull their operands from the same program
' stream through curprog. proccomopen reads a serial-port slot, then consumes parameter codes
' until a code 0 applies them and opens the port. runfile dispatches one file, directory, dialog
' or embedded-resource operation on its first opcode and returns the result as a string. Each
' operation reads its operands with getvalue or getstringvalue in a fixed order, so the order of
' those calls must match what the program stream holds.
Option Strict Off
Option Explicit On

Partial Module Engine

    ''' <summary>
    ''' Returns 1 only when the port reports open after setup; it returns 0 on a failed setter, and
    ''' also when an unrecognised code ends the loop before any code 0, since the Integer result is
    ''' never set there.
    ''' </summary>
    Public Function proccomopen(ByVal curprog As EngineObj.progdef, ByVal mode As Integer) As Integer
        Dim j As Integer
        ' These defaults apply to any parameter whose code does not appear in the stream, for
        ' example a bare 0 opens port 1 at 115200 baud, 8 data bits, parity 0 and 1 stop bit.
        Dim port As Integer = 1
        Dim baud As Integer = 115200
        Dim bits As Integer = 8
        Dim parity As Integer = 0
        Dim stopbits As Single = 1
        On Error GoTo ErrorHandler
        ' The slot index is clamped to the SerialIO range used here, so 0 or a negative value
        ' becomes 1 and 9 becomes 5.
        j = getvalue(curprog, 0)
        If j < 1 Then j = 1
        If j > 5 Then j = 5
        Do
            ' Each pass consumes one code; codes 1 to 5 overwrite a local parameter and keep
            ' looping, so later codes win if one repeats.
            Select Case curprog.getcodeinc
                Case 0
                    ' The settings are applied in this order and the first setter that returns 0
                    ' aborts before PortOpen is touched.
                    SerialIO(j).CommPort = port
                    If SerialIO(j).setStopBits(stopbits) = 0 Then Return 0
                    If SerialIO(j).setDataBits(bits) = 0 Then Return 0
                    If SerialIO(j).Parity(parity) = 0 Then Return 0
                    If SerialIO(j).setbaud(baud) = 0 Then Return 0
                    SerialIO(j).PortOpen = True
                    ' PortOpen is read back rather than assumed, so a port that silently fails to
                    ' open yields 0.
                    If SerialIO(j).PortOpen = True Then
                        Return 1
                    Else
                        Return 0
                    End If
                Case 1
                    port = getvalue(curprog, 0)
                Case 2
                    baud = getvalue(curprog, 0)
                Case 3
                    bits = getvalue(curprog, 0)
                Case 4
                    parity = getvalue(curprog, 0)
                Case 5
                    stopbits = getfloatvalue(curprog, 0)
                Case Else
                    Exit Do
            End Select
        Loop
        Exit Function
ErrorHandler:
        ' After procerror, a lasterrorproc of 3 re-raises the same error number to the caller;
        ' otherwise execution resumes at the statement after the one that failed.
        procerror(curprog)
        If EngineObj.progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next
    End Function
    Public Function runfile(ByVal curprog As EngineObj.progdef) As String
        Dim stemp As String
        Dim stemp3 As String
        Dim freadin As System.IO.StreamReader
        Dim freadin2 As System.IO.StreamReader
        Dim fileid As Integer
        Dim bytesin As Integer
        Dim bytesout() As Byte
        Dim i As Integer
        Dim textout As System.Text.StringBuilder
        Dim fi As System.IO.FileInfo
        Dim md As DialogResult
        Dim fdialog As FileDialog
        Dim tdisable As Integer
        Dim di As System.IO.DirectoryInfo
        Dim dfiles() As String
        Dim efiles() As String
        Dim tfilem As String
        Dim sfilelist As String
        Dim cnt As Integer
        Dim dDIRS() As String
        Dim eDIRS() As String
        Dim tDIRm As String
        Dim tcnt As Integer
        Dim tbuf As System.Text.StringBuilder
        Dim sr As System.IO.Stream
        Dim fname As String
        Dim resn, aname As String
        Dim ik As Integer
        Dim tik As Integer
        ' The first code picks the operation; a code not listed leaves the String result unset.
        Select Case curprog.getcodeinc
            Case 623
                ' The handle number is taken directly as the next code, not evaluated through
                ' getvalue, so it must be a literal in the stream.
                fileid = curprog.getcodeinc
                If FileIO(fileid) Is Nothing Then
                    runfile = ""
                ElseIf FileIO(fileid).Status = 1 Then
                    ' A read failure is swallowed, so the caller gets whatever stemp3 held, which
                    ' is unset here.
                    Try
                        stemp3 = FileIO(fileid).SR.ReadLine
                    Catch
                    End Try
                    runfile = stemp3
                Else
                    runfile = ""
                End If
            Case 629
                ' The path is read first and then passed through procpath before any file access.
                stemp3 = getstringvalue(curprog, 0)
                stemp3 = procpath(stemp3)
                Try
                    ' If opening fails, freadin stays Nothing and the following ReadLine and Close
                    ' fail inside their own Try blocks, so the result is the unset stemp.
                    freadin = System.IO.File.OpenText(stemp3)
                Catch
                End Try
                Try
                    stemp = freadin.ReadLine
                Catch
                End Try
                Try
                    freadin.Close()
                Catch
                End Try
                runfile = stemp
            Case 641
                stemp3 = getstringvalue(curprog, 0)
                stemp3 = procpath(stemp3)
                Try
                    ' Same pattern as the single-line read above, but ReadToEnd returns the whole
                    ' file as one string.
                    freadin2 = System.IO.File.OpenText(stemp3)
                Catch
                End Try
                Try
                    stemp = freadin2.ReadToEnd
                Catch
                End Try
                Try
                    freadin2.Close()
                Catch
                End Try
                runfile = stemp
            Case 635
                fileid = curprog.getcodeinc
                If FileIO(fileid) Is Nothing Then
                    ' With Option Strict Off the integer -1 is converted, so the caller receives
                    ' the string "-1" for a missing handle.
                    runfile = -1
                ElseIf FileIO(fileid).Status = 1 Then
                    Try
                        stemp = FileIO(fileid).SR.ReadToEnd
                    Catch
                    End Try
                    runfile = stemp
                ElseIf FileIO(fileid).Status = 3 Then
                    ' The length is the whole base stream length, not what remains from the
                    ' current position, so the read below may return fewer bytes than requested.
                    ik = CInt(FileIO(fileid).BR.BaseStream.Length)
                    If ik = 0 Then
                        runfile = ""
                        Exit Function
                    End If
                    ' ReDim takes an upper bound, so this allocates ik + 1 bytes. The loop below
                    ' covers the bytesin bytes the read gave, for example 10 gives indices 0..9.
                    ReDim bytesout(ik)
                    Try
                        bytesin = FileIO(fileid).BR.Read(bytesout, 0, ik)
                        stemp = ""
                        textout = New System.Text.StringBuilder
                        For i = 0 To bytesin - 1
                            ' Each byte becomes one character through Chr, so the text is built
                            ' byte by byte rather than decoded by an encoding.
                            textout.Append(Chr(bytesout(i)))
                        Next
                        stemp = textout.ToString
                    Catch
                        runfile = ""
                        Exit Function
                    End Try
                    runfile = stemp
                Else
                    runfile = ""
                End If
            Case 638
                ' The string operand is read before the numeric selector, and that order must
                ' match the stream.
                stemp3 = getstringvalue(curprog, 0)
                fileid = getvalue(curprog, 0)
                stemp3 = procpath(stemp3)
                Try
                    fi = New System.IO.FileInfo(stemp3)
                    ' Selectors 1 to 19 pick one FileInfo property; any other selector, or any
                    ' exception from FileInfo, gives "-1".
                    Select Case fileid
                        Case 1
                            ' The size comes from FileInfo.Length, so for a path that does not
                            ' exist this throws and the Catch returns "-1".
                            runfile = fi.Length.ToString
                        Case 2
                            ' Exists yields "True" or "False", so selector 2 is the one to use for
                            ' checking a path without getting "-1".
                            runfile = fi.Exists.ToString
                        Case 3
                            runfile = fi.Extension
                        Case 4
                            runfile = fi.DirectoryName
                        Case 5
                            ' Selectors 5 to 10 split the creation time into single numbers, 11
                            ' gives the whole timestamp as text, and 12 to 18 repeat this for the
                            ' last access time.
                            runfile = (fi.CreationTime.Year.ToString)
                        Case 6
                            runfile = (fi.CreationTime.Month.ToString)
                        Case 7
                            runfile = (fi.CreationTime.Day.ToString)
                        Case 8
                            runfile = (fi.CreationTime.Hour.ToString)
                        Case 9
                            runfile = (fi.CreationTime.Minute.ToString)
                        Case 10
                            runfile = (fi.CreationTime.Second.ToString)
                        Case 11
                            runfile = (fi.CreationTime.ToString)
                        Case 12
                            runfile = (fi.LastAccessTime.Year.ToString)
                        Case 13
                            runfile = (fi.LastAccessTime.Month.ToString)
                        Case 14
                            runfile = (fi.LastAccessTime.Day.ToString)
                        Case 15
                            runfile = (fi.LastAccessTime.Hour.ToString)
                        Case 16
                            runfile = (fi.LastAccessTime.Minute.ToString)
                        Case 17
                            runfile = (fi.LastAccessTime.Second.ToString)
                        Case 18
                            runfile = (fi.LastAccessTime.ToString)
                        Case 19
                            runfile = (fi.Name)
                        Case Else
                            runfile = "-1"
                    End Select
                Catch
                    runfile = "-1"
                End Try
            Case 637
                Dim noautofolders As Integer
                noautofolders = 0
                ' Modes 3 and 4 behave like open (1) and save (2) but turn off AutoFolders; for
                ' example mode 4 becomes fileid 2 with noautofolders 1.
                fileid = getvalue(curprog, 0)
                If fileid = 3 Then
                    fileid = 1
                    noautofolders = 1
                End If
                If fileid = 4 Then
                    fileid = 2
                    noautofolders = 1
                End If
                ' Operands are consumed as mode, start path, message text and initial file name,
                ' in that order.
                stemp3 = getstringvalue(curprog, 0)
                stemp3 = procpath(stemp3)
                stemp = getstringvalue(curprog, 0)
                resn = getstringvalue(curprog, 0)
                fdialog = New FileDialog
                If fileid = 1 Then
                    fdialog.Text = "Open File"
                    fdialog.DialogType = PocketZeusRunTime.KR.FileDialog.Type.OpenFile
                    fdialog.FileName = resn
                    fdialog.Path = stemp3
                    fdialog.ZeusOnly = False
                    fdialog.MSG.Text = stemp
                    ' The enabled state of INP is saved before the dialog is shown so that a
                    ' cancel can put it back.
                    tdisable = RunTimeStuff.tmainform.INP.Enabled
                    If noautofolders = 1 Then fdialog.AutoFolders = False
                    md = fdialog.ShowDialog
                    ' Cancel returns "" and disposes the dialog.
                    If md = Windows.Forms.DialogResult.Cancel Then
                        RunTimeStuff.tmainform.INP.Enabled = tdisable
                        fdialog.Dispose()
                        runfile = ""
                        Exit Function
                    End If
                ElseIf fileid = 2 Then
                    fdialog.Text = "Save File"
                    fdialog.FileName = resn
                    fdialog.DialogType = PocketZeusRunTime.KR.FileDialog.Type.SaveFile
                    If noautofolders = 1 Then fdialog.AutoFolders = False
                    fdialog.Path = stemp3
                    fdialog.ZeusOnly = False
                    fdialog.MSG.Text = stemp
                    tdisable = RunTimeStuff.tmainform.INP.Enabled
                    md = fdialog.ShowDialog
                    If md = Windows.Forms.DialogResult.Cancel Then
                        RunTimeStuff.tmainform.INP.Enabled = tdisable
                        fdialog.Dispose()
                        runfile = ""
                        Exit Function
                    End If
                End If
                ' After a confirmed dialog the full chosen path is returned and the saved INP
                ' state is not restored.
                resn = fdialog.FullPath
                fdialog.Dispose()
                runfile = resn
            Case 645
                Try
                    ' Any failure to read the working directory gives "" rather than "-1".
                    runfile = System.IO.Directory.GetCurrentDirectory()
                Catch
                    runfile = ""
                End Try
            Case 646
                stemp3 = getstringvalue(curprog, 0)
                fileid = getvalue(curprog, 0)
                ' Reads the same path then selector as the file-information case, and uses the
                ' same "-1" convention for errors and unknown selectors.
                stemp3 = procpath(stemp3)
                Try
                    di = New System.IO.DirectoryInfo(stemp3)
                    Select Case fileid
                        Case 1
                            ' Selector 1 gives the root of the path and 3 gives the full name of
                            ' the parent, which throws for a root directory and so returns "-1".
                            runfile = (di.Root.FullName)
                        Case 2
                            runfile = di.Exists.ToString
                        Case 3
                            runfile = (di.Parent.FullName)
                        Case 4
                            runfile = di.FullName
                        Case 5
                            runfile = (di.CreationTime.Year.ToString)
                        Case 6
                            runfile = (di.CreationTime.Month.ToString)
                        Case 7
                            runfile = (di.CreationTime.Day.ToString)
                        Case 8
                            runfile = (di.CreationTime.Hour.ToString)
                        Case 9
                            runfile = (di.CreationTime.Minute.ToString)
                        Case 10
                            runfile = (di.CreationTime.Second.ToString)
                        Case 11
                            runfile = (di.CreationTime.ToString)
                        Case 12
                            runfile = (di.LastAccessTime.Year.ToString)
                        Case 13
                            runfile = (di.LastAccessTime.Month.ToString)
                        Case 14
                            runfile = (di.LastAccessTime.Day.ToString)
                        Case 15
                            runfile = (di.LastAccessTime.Hour.ToString)
                        Case 16
                            runfile = (di.LastAccessTime.Minute.ToString)
                        Case 17
                            runfile = (di.LastAccessTime.Second.ToString)
                        Case 18
                            runfile = (di.LastAccessTime.ToString)
                        Case 19
                            runfile = (di.Name)
                        Case 20
                            Try
                                ' Selectors 20 and 22 return counts of files and subdirectories;
                                ' 21 and 23 return the entries themselves.
                                dfiles = System.IO.Directory.GetFiles(stemp3)
                                runfile = dfiles.Length.ToString
                            Catch
                                runfile = "-1"
                            End Try
                        Case 21
                            cnt = 0
                            Try
                                efiles = System.IO.Directory.GetFiles(stemp3)
                                ' Each entry is passed through getfile and the results are joined
                                ' with commas and no trailing comma, for example three files give
                                ' "a,b,c".
                                For Each tfilem In efiles
                                    cnt = cnt + 1
                                    If cnt = 1 Then
                                        sfilelist = getfile(tfilem)
                                    Else
                                        sfilelist = sfilelist + "," + getfile(tfilem)
                                    End If
                                Next
                                runfile = sfilelist
                            Catch
                                runfile = "-1"
                            End Try
                        Case 22
                            Try
                                dDIRS = System.IO.Directory.GetDirectories(stemp3)
                                runfile = dDIRS.Length.ToString
                            Catch
                                runfile = "-1"
                            End Try
                        Case 23
                            tcnt = 0
                            Try
                                eDIRS = System.IO.Directory.GetDirectories(stemp3)
                                ' Built the same way as the file list, using the subdirectories of
                                ' the path.
                                For Each tDIRm In eDIRS
                                    tcnt = tcnt + 1
                                    If tcnt = 1 Then
                                        stemp = getfile(tDIRm)
                                    Else
                                        stemp = stemp + "," + getfile(tDIRm)
                                    End If
                                Next
                                runfile = stemp
                            Catch
                                runfile = "-1"
                            End Try
                        Case Else
                            runfile = "-1"
                    End Select
                Catch
                    runfile = "-1"
                End Try
            Case 647
                ' The assembly name is read first and the resource name second, and the manifest
                ' resource is looked up as the assembly's simple name, a dot, then the resource
                ' name.
                resn = getstringvalue(curprog, 0)
                fname = getstringvalue(curprog, 0)
                Try
                    aname = System.Reflection.Assembly.Load(resn).GetName.Name
                    sr = System.Reflection.Assembly.Load(resn).GetManifestResourceStream(aname & "." & fname)
                    ' A missing resource returns "" before tplaybuffer is touched.
                    If sr Is Nothing Then
                        runfile = ""
                        Exit Function
                    End If
                    ' tplaybuffer is not declared in this function, so this replaces whatever
                    ' buffer it held. ReDim takes an upper bound, so a 5-byte stream gives 6
                    ' elements.
                    ReDim tplaybuffer(CInt(sr.Length))
                    sr.Read(tplaybuffer, 0, CInt(sr.Length))
                    tbuf = New System.Text.StringBuilder
                    ' Stopping at Length - 2 skips only the extra element; for a 5-byte stream the
                    ' loop covers indices 0 to 4.
                    For tik = 0 To tplaybuffer.Length - 2
                        tbuf.Append(Chr(tplaybuffer(tik)))
                    Next
                    stemp = tbuf.ToString
                    sr.Close()
                    runfile = stemp
                Catch
                    ' Any load or read failure returns "" for this case.
                    runfile = ""
                End Try
        End Select
    End Function
End Module

Partial Module Engine

    ''' <summary>
    ''' The record database statements and functions (opcode 162). One sub-command, a keyword number
    ''' of look_up2 from 650 to 659, is followed by the database handle (0 to 5 of KRDBIO) and then
    ''' that command's operands. The result is what a script reads: a status, a record number or
    ''' count, or a field's value.
    ''' </summary>
    Function runKRDB(ByVal curprog As EngineObj.progdef) As String
        Dim vinc, db, field As Integer

        On Error GoTo krdberror
        vinc = curprog.getcodeinc
        db = getvalue(curprog, 0)
        ' A handle's database object is created the first time it is used.
        If KRDBIO(db) Is Nothing Then KRDBIO(db) = New KRDB

        Select Case vinc
            Case 650 'krdbopen: file, mode (1 to 6, as System.IO.FileMode)
                Return KRDBIO(db).OpenDatabase(procpath(getstringvalue(curprog, 0)), getvalue(curprog, 0)).ToString
            Case 651 'krdbclose
                KRDBIO(db).CloseDatabase()
                KRDBIO(db).Reset()
            Case 652 'krdbaddfield: type (1 string, 2 integer, 3 single), length of a string
                field = getvalue(curprog, 0)
                Dim length As Integer = getvalue(curprog, 0)
                Select Case field
                    Case 1
                        KRDBIO(db).AddStringField(length)
                    Case 2
                        KRDBIO(db).AddIntegerField()
                    Case 3
                        KRDBIO(db).AddSingleField()
                End Select
            Case 653 'krdbrecords
                Return KRDBIO(db).RecordCount.ToString
            Case 654 'krdbaddrecord: gives the record's number
                Return KRDBIO(db).AddCurrentRecord().ToString
            Case 655 'krdbreadrecord: record; gives 1 for a live record, 0 otherwise
                Return KRDBIO(db).ReadRecord(getvalue(curprog, 0)).ToString
            Case 656 'krdbwriterecord: record
                KRDBIO(db).WriteCurrentRecord(getvalue(curprog, 0))
            Case 657 'krdbgetfield: field
                Return KRDBIO(db).StrField(getvalue(curprog, 0))
            Case 658 'krdbsetfield: field, value
                field = getvalue(curprog, 0)
                KRDBIO(db).StrField(field) = getstringvalue(curprog, 0)
            Case 659 'krdbresetfields
                KRDBIO(db).Reset()
        End Select
        Return ""
' As in dorunsock: procerror records the error, handler mode 3 raises it again.
krdberror:
        procerror(curprog)
        If progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next
    End Function

End Module

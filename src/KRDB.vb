Option Strict Off
Option Explicit On 
''' <summary>
''' Records have a fixed length: a status byte (1 live, 0 deleted), then the fields in the order
''' they were added. Record n (1-based) starts at byte RecordLen * (n - 1). The reader and writer
''' share one stream and one position, so every read or write seeks first.
''' </summary>
Public Class KRDB
	Public FileName As String
	Dim KRDBFileSystem As System.IO.FileStream
	'Output Variables
	Public RecordRead As System.IO.BinaryReader
	Public RecordWrite As System.IO.BinaryWriter
    Public FileOpen As Integer = 0
    Public IDXFileSystem As System.IO.FileStream
    Public IDXRead As System.IO.BinaryReader
    Public IDXWrite As System.IO.BinaryWriter
    Public IDXFileOpen As Integer = 0
	
	''' <summary>
	''' Arrays declared (40) hold indexes 0 to 40, so a record can have at most 41 fields.
	''' </summary>
	Friend FieldLens(40) As Integer
	Public FieldType(40) As Integer
	Friend FieldPos(40) As Integer
	Friend FieldAdd(40) As Integer
    Public FieldIndex As Integer = 0
    Friend FieldOffset As Integer = 1 '1 value added to account for deleted record
	Friend CurRecordStrings(40) As String
	Friend CurRecordIntegers(40) As Integer
	Friend CurRecordSingles(40) As Single
	Dim RecordDeleted As Integer
    Friend RecordLen As Integer = 1
	
    ''' <summary>
    ''' BinaryWriter.Write(String) puts a 7-bit encoded length before the text: one byte up to 127,
    ''' two bytes from 128 to 16383. So tLen 10 takes 11 bytes and tLen 200 takes 202. FieldLens
    ''' minus FieldAdd is always the declared character count. These sizes assume one encoded byte
    ''' per character.
    ''' </summary>
    Sub AddStringField(ByVal tLen As Integer)
        FieldType(FieldIndex) = 1
        FieldPos(FieldIndex) = FieldOffset
        If tLen > 127 Then
            CurRecordStrings(FieldIndex) = ""
            FieldAdd(FieldIndex) = 2
            FieldLens(FieldIndex) = tLen + 2
            FieldOffset = FieldOffset + tLen + 2
            FieldIndex = FieldIndex + 1
            RecordLen = RecordLen + tLen + 2
        Else
            CurRecordStrings(FieldIndex) = ""
            FieldAdd(FieldIndex) = 0
            FieldLens(FieldIndex) = tLen
            FieldOffset = FieldOffset + tLen + 1
            FieldIndex = FieldIndex + 1
            RecordLen = RecordLen + tLen + 1
        End If
    End Sub
	
    ''' <summary>
    ''' Example: a 10-character string field, then this field: the integer sits at position 12 and
    ''' RecordLen = 1 + 11 + 4 = 16.
    ''' </summary>
    Sub AddIntegerField()
        ' Add a field to the database - integer type
        FieldAdd(FieldIndex) = 0
        FieldType(FieldIndex) = 2
        FieldPos(FieldIndex) = FieldOffset
        FieldLens(FieldIndex) = 4
        FieldOffset = FieldOffset + 4
        FieldIndex = FieldIndex + 1
        RecordLen = RecordLen + 4
    End Sub
	
    Sub AddSingleField()
        ' Add a field to the database - single type
        FieldAdd(FieldIndex) = 0
        FieldType(FieldIndex) = 3
        FieldPos(FieldIndex) = FieldOffset
        FieldLens(FieldIndex) = 4
        FieldOffset = FieldOffset + 4
        FieldIndex = FieldIndex + 1
        RecordLen = RecordLen + 4
    End Sub

    Function OpenDatabase(ByVal fname As String, ByVal tmode As Byte) As Integer
        ' Open the database file
        ' Check that it isnt already open
        If FileOpen = 1 Then Exit Function
        ' tmode is cast to System.IO.FileMode, where 1 to 6 are CreateNew, Create, Open,
        ' OpenOrCreate, Truncate and Append; Append opens or creates the file for reading and
        ' writing at its end. Out of range, or already open, returns 0 and leaves the current
        ' file alone.
        If tmode <= 0 Or tmode > 6 Then Exit Function
        Try
            ' Open the file in the requested mode
            KRDBFileSystem = New System.IO.FileStream(fname, If(tmode = 6, System.IO.FileMode.OpenOrCreate, CType(tmode, System.IO.FileMode)))
            If tmode = 6 Then KRDBFileSystem.Seek(0, System.IO.SeekOrigin.End)

        Catch
            FileOpen = 0
            OpenDatabase = 0
            Exit Function
        End Try
        ' Add a new binary reader/writer for the file
        RecordRead = New System.IO.BinaryReader(KRDBFileSystem)
        RecordWrite = New System.IO.BinaryWriter(KRDBFileSystem)

        ' Save file name
        FileName = fname
        FileOpen = 1
        OpenDatabase = 1

    End Function

    Function OpenIDX(ByVal fname As String, ByVal tmode As Byte) As Integer
        ' Open the index file
        ' Check that it isnt already open
        If IDXFileOpen = 1 Then Exit Function
        If tmode <= 0 Or tmode > 6 Then Exit Function
        Try
            ' Open the file in the requested mode
            IDXFileSystem = New System.IO.FileStream(fname, If(tmode = 6, System.IO.FileMode.OpenOrCreate, CType(tmode, System.IO.FileMode)))
            If tmode = 6 Then IDXFileSystem.Seek(0, System.IO.SeekOrigin.End)

        Catch
            IDXFileOpen = 0
            OpenIDX = 0
            Exit Function
        End Try
        ' Add a new binary reader/writer for the file
        IDXRead = New System.IO.BinaryReader(IDXFileSystem)
        IDXWrite = New System.IO.BinaryWriter(IDXFileSystem)
        IDXFileOpen = 1
        OpenIDX = 1

    End Function

    ''' <summary>
    ''' Only the counters go back to their start values; the field arrays keep old values until they
    ''' are overwritten. Fields must be added again with the same order and sizes used when the file
    ''' was written, or the offsets will not match.
    ''' </summary>
    Function Reset()
        'Call this before adding fields after opening an existing database
        FieldIndex = 0
        FieldOffset = 1
        RecordLen = 1
    End Function

    Function CloseDatabase() As Integer

        If FileOpen = 0 Then Exit Function
        ' Flush and close
        KRDBFileSystem.Flush()
        RecordRead.Close()
        RecordWrite.Close()
        KRDBFileSystem.Close()
        'Finished with file
        FileOpen = 0
    End Function

    Function CloseIDX() As Integer

        If IDXFileOpen = 0 Then Exit Function
        ' Flush and close
        IDXFileSystem.Flush()
        IDXRead.Close()
        IDXWrite.Close()
        IDXFileSystem.Close()
        'Finished with file
        IDXFileOpen = 0
    End Function

    ''' <summary>
    ''' This is the default property, so db(i) reaches field i of the in-memory record. Index is
    ''' 0-based. Above FieldIndex, a get gives "" and a set is ignored. Nothing reaches the file
    ''' until a write method runs.
    ''' </summary>
    Default Property StrField(ByVal Index As Integer) As String
        Get
            ' Assign a value from the Input field
            If Index > FieldIndex Then
                StrField = ""
            Else
                Select Case FieldType(Index)
                    Case 1
                        StrField = CurRecordStrings(Index)
                    Case 2
                        StrField = CStr(CurRecordIntegers(Index))
                    Case 3
                        StrField = CStr(CurRecordSingles(Index))
                End Select
            End If
            ' Finished with input field
        End Get
        Set(ByVal Value As String)

            If Index > FieldIndex Then
            Else
                Select Case FieldType(Index)
                    Case 1
                        ' The value is cut to the declared length so the padded write always fits
                        ' its slot.
                        If Len(Value) > FieldLens(Index) - FieldAdd(Index) Then
                            CurRecordStrings(Index) = Mid(Value, 1, FieldLens(Index) - FieldAdd(Index))
                        Else
                            CurRecordStrings(Index) = Value
                        End If
                    Case 2
                        ' Val reads a leading number: "12abc" gives 12, and text with no number
                        ' gives 0.
                        CurRecordIntegers(Index) = Val(Value)
                    Case 3
                        CurRecordSingles(Index) = Val(Value)

                End Select
            End If
        End Set
    End Property

    Property IntField(ByVal Index As Integer) As Integer
        Get
            '|Similar to StrField in normal VB - Returns a value as an Integer
            '|if the data is not integer data now converts it to integer
            '|Returns integer

            ' Assign a value from the Input field
            If Index > FieldIndex Then
                IntField = 0
            Else
                Select Case FieldType(Index)
                    Case 1
                        IntField = CInt(Val(CurRecordStrings(Index)))
                    Case 2
                        IntField = CurRecordIntegers(Index)
                    Case 3
                        ' Single to Integer rounds to nearest, ties to even: 2.5 gives 2, 3.5
                        ' gives 4.
                        IntField = CurRecordSingles(Index)
                End Select
            End If
            ' Finished with input field
        End Get
        Set(ByVal Value As Integer)

            If Index > FieldIndex Then
            Else
                Select Case FieldType(Index)
                    Case 1
                        CurRecordStrings(Index) = CStr(Value)
                    Case 2
                        CurRecordIntegers(Index) = Value
                    Case 3
                        CurRecordSingles(Index) = Value

                End Select
            End If
        End Set
    End Property

    Property SngField(ByVal Index As Integer) As Single
        Get
            ' Assign a value from the Input field
            If Index > FieldIndex Then
                SngField = 0
            Else
                Select Case FieldType(Index)
                    Case 1
                        SngField = Val(CurRecordStrings(Index))
                    Case 2
                        SngField = CurRecordIntegers(Index)
                    Case 3
                        SngField = CurRecordSingles(Index)
                End Select
            End If
            ' Finished with input field
        End Get
        Set(ByVal Value As Single)

            If Index > FieldIndex Then
            Else
                Select Case FieldType(Index)
                    Case 1
                        CurRecordStrings(Index) = CStr(Value)
                    Case 2
                        CurRecordIntegers(Index) = Value
                    Case 3
                        CurRecordSingles(Index) = Value

                End Select
            End If
        End Set
    End Property

    Function AddCurrentRecord() As Integer
        Dim i As Integer
        Dim TempIndex As Integer
        Dim NewRecord As Byte = 1
        If FileOpen = 0 Then Exit Function
        TempIndex = 0

        ' RecordCount is evaluated once, when the loop starts. The first deleted slot is reused
        ' before the file grows.
        For i = 1 To RecordCount

            ' GetRecordStatus moves the shared position, so the write below seeks again.
            If GetRecordStatus(i) = 0 Then
                ' Move file pointer
                RecordWrite.BaseStream.Seek(RecordLen * i - RecordLen, System.IO.SeekOrigin.Begin)
                ' Write the data
                RecordWrite.Write(NewRecord)
                TempIndex = i

                Exit For
            End If

        Next
        If TempIndex = 0 Then
            ' Move file pointer
            RecordWrite.BaseStream.Seek(0, System.IO.SeekOrigin.End)

            RecordWrite.Write(NewRecord)
            ' RecordCount seeks to end of file, which is where the status byte left the position,
            ' so the field writes below still follow it. The status byte alone does not make a
            ' whole record, so the count is still that of the records before this one.
            TempIndex = RecordCount + 1
        End If

        ' Fields are written in definition order with no separators; ReadRecord depends on the
        ' same order.
        For i = 0 To FieldIndex - 1
            Select Case FieldType(i)

                Case 1
                    ' String data is written to file
                    RecordWrite.Write(CurRecordStrings(i).PadRight(FieldLens(i) - FieldAdd(i), Chr(0)))
                Case 2
                    ' Integer data is written to file
                    RecordWrite.Write(CurRecordIntegers(i))
                Case 3
                    ' Single data is written to file
                    RecordWrite.Write(CurRecordSingles(i))
            End Select

        Next
        ' Flushing here lets reads through RecordRead see the new bytes.
        RecordWrite.Flush()
        AddCurrentRecord = TempIndex
    End Function
    ''' <summary>
    ''' This always appends and skips deleted slots. So the new record number is RecordCount + 1
    ''' before the write, and index entries can be stored first.
    ''' </summary>
    Sub AddCurrentRecordToEnd()
        Dim TempIndex As Integer
        Dim NewRecord As Byte = 1
        If FileOpen = 0 Then Exit Sub

        'Used when the IDX exists. This way we can add indexes first before writing the record.
        ' Write the data
        RecordWrite.BaseStream.Seek(0, System.IO.SeekOrigin.End)
        RecordWrite.Write(NewRecord)

        For TempIndex = 0 To FieldIndex - 1
            Select Case FieldType(TempIndex)

                Case 1
                    ' String data is written to file
                    RecordWrite.Write(CurRecordStrings(TempIndex).PadRight(FieldLens(TempIndex) - FieldAdd(TempIndex), Chr(0)))
                Case 2
                    ' Integer data is written to file
                    RecordWrite.Write(CurRecordIntegers(TempIndex))
                Case 3
                    ' Single data is written to file
                    RecordWrite.Write(CurRecordSingles(TempIndex))
            End Select

        Next
        RecordWrite.Flush()
    End Sub

    Sub WriteCurrentRecord(ByVal Record As Integer)
        Dim TempIndex As Integer
        Dim NewRecord As Byte = 1
        If Record < 1 Then Exit Sub
        If FileOpen = 0 Then Exit Sub

        ' Move file pointer
        RecordWrite.BaseStream.Seek(RecordLen * Record - RecordLen, System.IO.SeekOrigin.Begin)
        ' Write the data
        RecordWrite.Write(NewRecord)

        For TempIndex = 0 To FieldIndex - 1
            Select Case FieldType(TempIndex)

                Case 1
                    ' String data is written to file
                    RecordWrite.Write(CurRecordStrings(TempIndex).PadRight(FieldLens(TempIndex) - FieldAdd(TempIndex), Chr(0)))
                Case 2
                    ' Integer data is written to file
                    RecordWrite.Write(CurRecordIntegers(TempIndex))
                Case 3
                    ' Single data is written to file
                    RecordWrite.Write(CurRecordSingles(TempIndex))
            End Select

        Next
        RecordWrite.Flush()
    End Sub
	
    Function ReadRecord(ByVal Record As Integer) As Integer
        Dim RecordStatus As Byte 'The first byte of a record in the KRDB is the delete status
        Dim TempIndex As Integer


        'Return 0 if out of bounds
        If Record < 1 Then Exit Function
        If FileOpen = 0 Then Exit Function
        ' Move file pointer
        RecordRead.BaseStream.Seek(RecordLen * Record - RecordLen, System.IO.SeekOrigin.Begin)

        Try
            ' ReadByte throws past end of file. That case clears the record and returns 0, the
            ' same as a deleted record.
            RecordStatus = RecordRead.ReadByte()
        Catch
            'If read fails, then move on
            For TempIndex = 0 To FieldIndex - 1
                Select Case FieldType(TempIndex)

                    Case 1
                        ' Clear string data
                        CurRecordStrings(TempIndex) = ""
                    Case 2
                        ' Clear integer data
                        CurRecordIntegers(TempIndex) = 0
                    Case 3
                        ' Clear single data
                        CurRecordSingles(TempIndex) = 0

                End Select

            Next
            ReadRecord = 0

            Exit Function
        End Try
        ' A deleted record sets RecordDeleted to -1, clears the fields and returns 0. A live
        ' record returns 1.
        If RecordStatus = 0 Then
            RecordDeleted = -1
            For TempIndex = 0 To FieldIndex - 1
                Select Case FieldType(TempIndex)

                    Case 1
                        ' Clear string data
                        CurRecordStrings(TempIndex) = ""
                    Case 2
                        ' Clear integer data
                        CurRecordIntegers(TempIndex) = 0
                    Case 3
                        ' Clear single data
                        CurRecordSingles(TempIndex) = 0

                End Select

            Next
            ReadRecord = 0
        Else
            RecordDeleted = 0
            For TempIndex = 0 To FieldIndex - 1
                Select Case FieldType(TempIndex)

                    Case 1
                        ' String data is read from file
                        CurRecordStrings(TempIndex) = Replace(RecordRead.ReadString, Chr(0), "")
                    Case 2
                        ' Integer data is read from file
                        CurRecordIntegers(TempIndex) = RecordRead.ReadInt32
                    Case 3
                        ' Single data is read from file
                        CurRecordSingles(TempIndex) = RecordRead.ReadSingle

                End Select

            Next
            ReadRecord = 1
        End If
    End Function

    Function GetRecordStatus(ByVal Record As Integer) As Integer
        'Added so that we can do a quick read during record writes to see
        ' if we are overwriting a record
        Dim RecordStatus As Byte 'The first byte of a record in the KRDB is the delete status


        'Return 0 if out of bounds
        If Record < 1 Then GetRecordStatus = 0 : Exit Function
        If FileOpen = 0 Then GetRecordStatus = 0 : Exit Function

        ' Move file pointer
        RecordRead.BaseStream.Seek(RecordLen * Record - RecordLen, System.IO.SeekOrigin.Begin)

        ' This read is not caught, so a Record past the end throws. Callers keep Record within
        ' RecordCount.
        RecordStatus = RecordRead.ReadByte()
        If RecordStatus = 0 Then
            GetRecordStatus = 0
        Else
            GetRecordStatus = 1
        End If

    End Function
    ''' <summary>
    ''' Only the status byte changes. The field bytes stay until AddCurrentRecord reuses the slot.
    ''' </summary>
    Sub DeleteRecord(ByVal Record As Integer)
        ' Delete Current record
        Dim NewRecord As Byte = 0
        If Record < 1 Then Exit Sub
        If FileOpen = 0 Then Exit Sub
        ' Move file pointer
        RecordWrite.BaseStream.Seek(RecordLen * Record - RecordLen, System.IO.SeekOrigin.Begin)
        ' Write the data
        RecordWrite.Write(NewRecord)


    End Sub
    ''' <summary>
    ''' Returns 0 when no file is open, and leaves the shared position at end of file. "/" divides
    ''' as Double and the result is rounded on assignment: 48 bytes with RecordLen 16 gives 3.
    ''' </summary>
    ReadOnly Property RecordCount() As Integer
        Get
            If FileOpen = 0 Then Exit Property
            ' Move pointer to end of file
            RecordRead.BaseStream.Seek(0, System.IO.SeekOrigin.End)
            ' Work out record count
            RecordCount = RecordRead.BaseStream.Position / RecordLen
        End Get
    End Property


    ''' <summary>
    ''' The index file is a flat array of Int32 with a 1-based IDXNum: IDXNum 3 is bytes 8 to 11.
    ''' Reading past the end throws EndOfStreamException.
    ''' </summary>
    Property Index(ByVal IDXNum As Integer) As Integer
        Get
            ' Move to index position and read index
            IDXRead.BaseStream.Seek(4 * IDXNum - 4, System.IO.SeekOrigin.Begin)
            Index = IDXRead.ReadInt32
        End Get
        Set(ByVal Value As Integer)
            ' Move to index position and write index
            IDXWrite.BaseStream.Seek(4 * IDXNum - 4, System.IO.SeekOrigin.Begin)
            IDXWrite.Write(Value)

        End Set
    End Property
End Class

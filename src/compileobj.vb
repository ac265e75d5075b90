' Holds the compiler's shared tables as module-level instances: named numbers and strings,
' integer, float and string variables, functions, labels, macros, and the compiled program buffer
' with its error fields. Each table class keeps an array of small record objects plus a Count and
' a Curidx cursor. An Add call grows the array when it is full, creates a fresh record at the next
' slot and makes it current. The parameterless properties then read or write that current record,
' while the overloads taking an index reach any earlier record. Clear methods drop the records and
' reset the counters, so a record must be added again before any property is used. Because the
' instances are module members, every part of the program shares one copy of each table.
Option Strict Off
Option Explicit On

Module CompileObj
    'make objects to compile

    Public allvarbs As New variableStuff
    ''' <summary>
    ''' Function table; its clear resets the function list but leaves imin, wfunc and varbzisepos as
    ''' they are.
    ''' </summary>
    Public Func As New FuncStuff

    ''' <summary>
    ''' Holds two independent label lists, which its clear empties together.
    ''' </summary>
    Public Labelx As New LabelStuff

    ''' <summary>
    ''' Program buffer and error fields; nothing in this class resets them, so values persist until
    ''' a caller overwrites them.
    ''' </summary>
    Public cmpprogdata As New cmpprogdatadef
    ''' <summary>
    ''' Macro table whose default property exposes the current macro's integer stack, so macrox(i)
    ''' reads stack slot i of the macro at Curidx.
    ''' </summary>
    Public macrox As New MacroStuff


    'only the fields needed for const values
    Public Class gconstdata
        ''' <summary>
        ''' One gconstArray entry. AddGConst fills only name, so value and ttype stay 0 and svalue
        ''' stays Nothing until set through the GConst properties; no code here reads ttype to pick
        ''' between value and svalue.
        ''' </summary>
        Public name As String
        Public value As Double
        Public ttype As Integer
        Public svalue As String
    End Class
    'only the fields needed for const values
    Public Class constdata
        ''' <summary>
        ''' Same shape as gconstdata but kept in constArray and filled through AddConst and the
        ''' Const properties, so the two constant lists never share records.
        ''' </summary>
        Public name As String
        Public value As Double
        Public ttype As Integer
        Public svalue As String
    End Class
    'only the fields needed int variables
    Public Class lintdata
        ''' <summary>
        ''' Record pairing a name with idx, which Addlint copies from the lintidx counter at the
        ''' moment of the call.
        ''' </summary>
        Public name As String
        Public idx As Integer
    End Class
    'int variables
    Public Class gintdata
        ''' <summary>
        ''' Same as lintdata, but idx is copied from gintidx by Addgint.
        ''' </summary>
        Public name As String
        Public idx As Integer
    End Class
    ''' <summary>
    ''' This and the three name/idx records below follow lintdata: idx is stamped from the matching
    ''' counter (lfloatidx, gfloatidx, lstringidx, gstringidx) when the record is added.
    ''' </summary>
    Public Class lfloatdata
        Public name As String
        Public idx As Integer
    End Class
    Public Class gfloatdata
        Public name As String
        Public idx As Integer
    End Class
    Public Class lstringdata
        Public name As String
        Public idx As Integer
    End Class
    Public Class gstringdata
        Public name As String
        Public idx As Integer
    End Class

    Public Class variableStuff
        ''' <summary>
        ''' Each array declared with upper bound 10 has 11 slots (0 to 10), so Length starts at 11;
        ''' the Add methods enlarge them on demand and the Clear methods shrink them back to 11.
        ''' </summary>
        Public gconstArray(10) As gconstdata
        Public constArray(10) As constdata

        Public lintArray(10) As lintdata
        Public gintArray(10) As gintdata
        Public lfloatArray(10) As lfloatdata
        Public gfloatArray(10) As gfloatdata
        Public lstringArray(10) As lstringdata
        Public gstringArray(10) As gstringdata

        ''' <summary>
        ''' Each Count/Curidx pair gives the number of records added since the last clear and the
        ''' index of the newest, so Curidx = Count - 1 while only Add and Clear change them. A
        ''' Curidx of -1 means the list is empty, and any parameterless property then throws an
        ''' index error.
        ''' </summary>
        Public gconstCount As Integer = 0
        Public gconstCuridx As Integer = -1
        Public constCount As Integer = 0
        Public constCuridx As Integer = -1
        Public lintCount As Integer = 0
        Public lintCuridx As Integer = -1
        Public gintCount As Integer = 0
        Public gintCuridx As Integer = -1
        Public lfloatCount As Integer = 0
        Public lfloatCuridx As Integer = -1
        Public gfloatCount As Integer = 0
        Public gfloatCuridx As Integer = -1
        Public lstringCount As Integer = 0
        Public lstringCuridx As Integer = -1
        Public gstringCount As Integer = 0
        Public gstringCuridx As Integer = -1


        ''' <summary>
        ''' Counters copied into the idx of each new record. No method here advances them; only the
        ''' Clear methods set them back to 0, so two Adds with no caller change between them stamp
        ''' the same idx.
        ''' </summary>
        Public lintidx As Integer = 0
        Public gintidx As Integer = 0
        Public lfloatidx As Integer = 0
        Public gfloatidx As Integer = 0
        Public gstringidx As Integer = 0
        Public lstringidx As Integer = 0


        ''' <summary>
        ''' Appends a record named tname and makes it current; names are not checked, so adding a
        ''' duplicate creates a second record. It is declared without a return type under Option
        ''' Strict Off, so it returns Object and never sets a value.
        ''' </summary>
        Public Function Addlint(ByVal tname As String)
            If (lintCount >= lintArray.Length) Then
                ' ReDim Preserve keeps existing records in a larger array whose upper bound is old
                ' Length + 10. Example: with 11 slots full, lintCount 11 >= 11, the array becomes
                ' upper bound 21 (22 slots) and the next growth comes at count 22.
                ReDim Preserve lintArray(lintArray.Length + 10)
            End If
            ' Advancing the cursor before writing leaves Curidx on the newest record, which the
            ' parameterless lint properties depend on.
            lintCuridx = lintCuridx + 1
            lintArray(lintCuridx) = New lintdata
            lintArray(lintCuridx).name = tname
            ' idx is a snapshot: changing lintidx later does not alter records already added.
            lintArray(lintCuridx).idx = lintidx
            lintCount = lintCount + 1

        End Function

        ''' <summary>
        ''' ReDim without Preserve discards every record and restores 11 empty slots; resetting
        ''' lintidx to 0 means the next Addlint stamps idx 0 again.
        ''' </summary>
        Public Sub Clearlint()
            ReDim lintArray(10)
            lintCount = 0
            lintCuridx = -1
            lintidx = 0
        End Sub

#Region "Add"
        ''' <summary>
        ''' Same append-and-make-current steps as Addlint, on the gint list, with idx copied from
        ''' gintidx.
        ''' </summary>
        Public Function Addgint(ByVal tname As String)

            If (gintCount >= gintArray.Length) Then
                ReDim Preserve gintArray(gintArray.Length + 10)
            End If
            gintCuridx = gintCuridx + 1
            gintArray(gintCuridx) = New gintdata
            gintArray(gintCuridx).name = tname
            gintArray(gintCuridx).idx = gintidx
            gintCount = gintCount + 1

        End Function

        ''' <summary>
        ''' Resets only gint state; other lists keep their records and counters.
        ''' </summary>
        Public Sub Cleargint()
            ReDim gintArray(10)
            gintCount = 0
            gintCuridx = -1
            gintidx = 0
        End Sub

#End Region
#Region "Add"
        ''' <summary>
        ''' Same pattern on the lfloat list, idx copied from lfloatidx.
        ''' </summary>
        Public Function Addlfloat(ByVal tname As String)
            If (lfloatCount >= lfloatArray.Length) Then
                ReDim Preserve lfloatArray(lfloatArray.Length + 10)
            End If
            lfloatCuridx = lfloatCuridx + 1
            lfloatArray(lfloatCuridx) = New lfloatdata
            lfloatArray(lfloatCuridx).name = tname
            lfloatArray(lfloatCuridx).idx = lfloatidx
            lfloatCount = lfloatCount + 1

        End Function

        ''' <summary>
        ''' Empties the lfloat list to 11 slots and sets lfloatidx back to 0.
        ''' </summary>
        Public Sub Clearlfloat()
            ReDim lfloatArray(10)
            lfloatCount = 0
            lfloatCuridx = -1
            lfloatidx = 0
        End Sub

#End Region
#Region "Add"
        ''' <summary>
        ''' Same pattern on the gfloat list, idx copied from gfloatidx.
        ''' </summary>
        Public Function Addgfloat(ByVal tname As String)
            If (gfloatCount >= gfloatArray.Length) Then
                ReDim Preserve gfloatArray(gfloatArray.Length + 10)
            End If
            gfloatCuridx = gfloatCuridx + 1
            gfloatArray(gfloatCuridx) = New gfloatdata
            gfloatArray(gfloatCuridx).name = tname
            gfloatArray(gfloatCuridx).idx = gfloatidx
            gfloatCount = gfloatCount + 1

        End Function

        ''' <summary>
        ''' Empties the gfloat list to 11 slots and sets gfloatidx back to 0.
        ''' </summary>
        Public Sub Cleargfloat()
            ReDim gfloatArray(10)
            gfloatCount = 0
            gfloatCuridx = -1
            gfloatidx = 0
        End Sub
#End Region

#Region "Add"
        ''' <summary>
        ''' Same pattern on the lstring list, idx copied from lstringidx.
        ''' </summary>
        Public Function Addlstring(ByVal tname As String)
            If (lstringCount >= lstringArray.Length) Then
                ReDim Preserve lstringArray(lstringArray.Length + 10)
            End If
            lstringCuridx = lstringCuridx + 1
            lstringArray(lstringCuridx) = New lstringdata
            lstringArray(lstringCuridx).name = tname
            lstringArray(lstringCuridx).idx = lstringidx
            lstringCount = lstringCount + 1

        End Function
        ''' <summary>
        ''' Empties the lstring list to 11 slots and sets lstringidx back to 0.
        ''' </summary>
        Public Sub Clearlstring()
            ReDim lstringArray(10)
            lstringCount = 0
            lstringCuridx = -1
            lstringidx = 0
        End Sub
#End Region
#Region "Add"
        ''' <summary>
        ''' Same pattern on the gstring list, idx copied from gstringidx.
        ''' </summary>
        Public Function Addgstring(ByVal tname As String)
            If (gstringCount >= gstringArray.Length) Then
                ReDim Preserve gstringArray(gstringArray.Length + 10)
            End If
            gstringCuridx = gstringCuridx + 1
            gstringArray(gstringCuridx) = New gstringdata
            gstringArray(gstringCuridx).name = tname
            gstringArray(gstringCuridx).idx = gstringidx
            gstringCount = gstringCount + 1

        End Function

        ''' <summary>
        ''' Empties the gstring list to 11 slots and sets gstringidx back to 0.
        ''' </summary>
        Public Sub Cleargstring()
            ReDim gstringArray(10)
            gstringCount = 0
            gstringCuridx = -1
            gstringidx = 0
        End Sub
#End Region

#Region "Add"
        ''' <summary>
        ''' Unlike the variable Adds there is no idx; only name is set, so ConstValue, ConstType and
        ''' ConstStrValue must be written after this call to fill in the new record.
        ''' </summary>
        Public Function AddConst(ByVal tname As String)
            If (constCount >= constArray.Length) Then
                ReDim Preserve constArray(constArray.Length + 10)
            End If
            constCuridx = constCuridx + 1
            constArray(constCuridx) = New constdata
            constArray(constCuridx).name = tname
            constCount = constCount + 1
        End Function

        ''' <summary>
        ''' No index counter exists for constants, so only the array and the Count/Curidx pair are
        ''' reset.
        ''' </summary>
        Public Sub ClearConst()
            ReDim constArray(10)
            constCount = 0
            constCuridx = -1
        End Sub
#End Region
#Region "Add"
        ''' <summary>
        ''' Appends a named record to gconstArray and makes it current; the remaining fields are
        ''' filled afterwards through the parameterless GConst properties.
        ''' </summary>
        Public Function AddGConst(ByVal tname As String)
            If (gconstCount >= gconstArray.Length) Then
                ReDim Preserve gconstArray(gconstArray.Length + 10)
            End If
            gconstCuridx = gconstCuridx + 1
            gconstArray(gconstCuridx) = New gconstdata
            gconstArray(gconstCuridx).name = tname
            gconstCount = gconstCount + 1
        End Function

        ''' <summary>
        ''' Empties gconstArray back to 11 slots; the const list is unaffected.
        ''' </summary>
        Public Sub ClearGConst()
            ReDim gconstArray(10)
            gconstCount = 0
            gconstCuridx = -1
        End Sub
#End Region

#Region "GConstName"
        ''' <summary>
        ''' The parameter x is untyped, so under Option Strict Off it is an Object converted to an
        ''' index at run time. A slot not filled since the last clear holds Nothing and throws
        ''' NullReferenceException; an index past the upper bound throws IndexOutOfRangeException.
        ''' </summary>
        Public Property GConstName(ByVal x) As String
            Get
                GConstName = gconstArray(x).name
            End Get
            Set(ByVal Value As String)
                gconstArray(x).name = Value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Parameterless overload that works on the record at gconstCuridx, the one most recently
        ''' added by AddGConst.
        ''' </summary>
        Public Property GConstName() As String
            Get
                GConstName = gconstArray(gconstCuridx).name
            End Get
            Set(ByVal Value As String)
                gconstArray(gconstCuridx).name = Value
            End Set
        End Property
#Region "GConstType"
        ''' <summary>
        ''' ttype is stored as given; no range check is made here.
        ''' </summary>
        Public Property GConstType(ByVal x) As Integer
            Get
                GConstType = gconstArray(x).ttype
            End Get
            Set(ByVal Value As Integer)
                gconstArray(x).ttype = Value
            End Set
        End Property
#End Region

        Public Property GConstType() As Integer
            Get
                GConstType = gconstArray(gconstCuridx).ttype
            End Get
            Set(ByVal Value As Integer)
                gconstArray(gconstCuridx).ttype = Value
            End Set
        End Property
#Region "GConstValue"
        ''' <summary>
        ''' Reads or writes the numeric slot of record x; svalue is untouched.
        ''' </summary>
        Public Property GConstValue(ByVal x) As Double
            Get
                GConstValue = gconstArray(x).value
            End Get
            Set(ByVal tValue As Double)
                gconstArray(x).value = tValue
            End Set
        End Property
#End Region

        Public Property GConstValue() As Double
            Get
                GConstValue = gconstArray(gconstCuridx).value
            End Get
            Set(ByVal Value As Double)
                gconstArray(gconstCuridx).value = Value
            End Set
        End Property
#Region "GConstStrValue"
        ''' <summary>
        ''' Reads or writes the string slot of record x; value is untouched.
        ''' </summary>
        Public Property GConstStrValue(ByVal x) As String
            Get
                GConstStrValue = gconstArray(x).svalue
            End Get
            Set(ByVal tValue As String)
                gconstArray(x).svalue = tValue
            End Set
        End Property
#End Region

        Public Property GConstStrValue() As String
            Get
                GConstStrValue = gconstArray(gconstCuridx).svalue
            End Get
            Set(ByVal Value As String)
                gconstArray(gconstCuridx).svalue = Value
            End Set
        End Property
#Region "ConstName"
        ''' <summary>
        ''' Indexed access into constArray, with the same run-time index conversion and failures as
        ''' GConstName(x).
        ''' </summary>
        Public Property ConstName(ByVal x) As String
            Get
                ConstName = constArray(x).name
            End Get
            Set(ByVal tValue As String)
                constArray(x).name = tValue
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Works on the record at constCuridx, the one most recently added by AddConst.
        ''' </summary>
        Public Property ConstName() As String
            Get
                ConstName = constArray(constCuridx).name
            End Get
            Set(ByVal Value As String)
                constArray(constCuridx).name = Value
            End Set
        End Property
#Region "ConstType"
        Public Property ConstType(ByVal x) As Integer
            Get
                ConstType = constArray(x).ttype
            End Get
            Set(ByVal Value As Integer)
                constArray(x).ttype = Value
            End Set
        End Property
#End Region

        Public Property ConstType() As Integer
            Get
                ConstType = constArray(constCuridx).ttype
            End Get
            Set(ByVal Value As Integer)
                constArray(constCuridx).ttype = Value
            End Set
        End Property
#Region "ConstValue"
        ''' <summary>
        ''' Numeric slot of const record x; ConstStrValue holds the string slot separately.
        ''' </summary>
        Public Property ConstValue(ByVal x) As Double
            Get
                ConstValue = constArray(x).value
            End Get
            Set(ByVal tValue As Double)
                constArray(x).value = tValue
            End Set
        End Property
#End Region

        Public Property ConstValue() As Double
            Get
                ConstValue = constArray(constCuridx).value
            End Get
            Set(ByVal Value As Double)
                constArray(constCuridx).value = Value
            End Set
        End Property
#Region "ConstStrValue"
        Public Property ConstStrValue(ByVal x) As String
            Get
                ConstStrValue = constArray(x).svalue
            End Get
            Set(ByVal tValue As String)
                constArray(x).svalue = tValue
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Writes the string slot of the current const record, typically right after AddConst.
        ''' </summary>
        Public Property ConstStrValue() As String
            Get
                ConstStrValue = constArray(constCuridx).svalue
            End Get
            Set(ByVal Value As String)
                constArray(constCuridx).svalue = Value
            End Set
        End Property

#Region "lintName"
        ''' <summary>
        ''' Indexed access into lintArray; x must be below lintCount or the slot holds Nothing.
        ''' </summary>
        Public Property lintName(ByVal x) As String
            Get
                lintName = lintArray(x).name
            End Get
            Set(ByVal tValue As String)
                lintArray(x).name = tValue
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Works on the record at lintCuridx, the newest one added by Addlint.
        ''' </summary>
        Public Property lintName() As String
            Get
                lintName = lintArray(lintCuridx).name
            End Get
            Set(ByVal Value As String)
                lintArray(lintCuridx).name = Value
            End Set
        End Property
#Region "lintname"
        ''' <summary>
        ''' Writing through this changes only the stored record, not the lintidx counter that later
        ''' Addlint calls copy.
        ''' </summary>
        Public Property lintindex(ByVal x) As Integer
            Get
                lintindex = lintArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                lintArray(x).idx = tValue
            End Set
        End Property
#End Region
        ''' <summary>
        ''' idx of the current lint record; overwriting it leaves lintidx unchanged.
        ''' </summary>
        Public Property lintindex() As Integer
            Get
                lintindex = lintArray(lintCuridx).idx
            End Get
            Set(ByVal Value As Integer)
                lintArray(lintCuridx).idx = Value
            End Set
        End Property
#Region "gintname"
        ''' <summary>
        ''' Indexed access into gintArray, same failure rules as the lint accessors.
        ''' </summary>
        Public Property gintName(ByVal x) As String
            Get
                gintName = gintArray(x).name
            End Get
            Set(ByVal tValue As String)
                gintArray(x).name = tValue
            End Set
        End Property
#End Region
        Public Property gintName() As String
            Get
                gintName = gintArray(gintCuridx).name
            End Get
            Set(ByVal Value As String)
                gintArray(gintCuridx).name = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads or overwrites the idx stamped on gint record x; gintidx is not affected.
        ''' </summary>
        Public Property gintindex(ByVal x) As Integer
            Get
                gintindex = gintArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                gintArray(x).idx = tValue
            End Set
        End Property

        Public Property gintindex() As Integer
            Get
                gintindex = gintArray(gintCuridx).idx
            End Get
            Set(ByVal Value As Integer)
                gintArray(gintCuridx).idx = Value
            End Set
        End Property
#Region "lfloatname"
        ''' <summary>
        ''' Indexed access into lfloatArray.
        ''' </summary>
        Public Property lfloatName(ByVal x) As String
            Get
                lfloatName = lfloatArray(x).name
            End Get
            Set(ByVal tValue As String)
                lfloatArray(x).name = tValue
            End Set
        End Property
#End Region
        Public Property lfloatName() As String
            Get
                lfloatName = lfloatArray(lfloatCuridx).name
            End Get
            Set(ByVal Value As String)
                lfloatArray(lfloatCuridx).name = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads or overwrites the idx stamped on lfloat record x; lfloatidx is not affected.
        ''' </summary>
        Public Property lfloatindex(ByVal x) As Integer
            Get
                lfloatindex = lfloatArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                lfloatArray(x).idx = tValue
            End Set
        End Property

        Public Property lfloatindex() As Integer
            Get
                lfloatindex = lfloatArray(lfloatCuridx).idx
            End Get
            Set(ByVal Value As Integer)
                lfloatArray(lfloatCuridx).idx = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads or overwrites the idx stamped on gfloat record x; gfloatidx is not affected.
        ''' </summary>
        Public Property gfloatindex(ByVal x) As Integer
            Get
                gfloatindex = gfloatArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                gfloatArray(x).idx = tValue
            End Set
        End Property

        Public Property gfloatindex() As Integer
            Get
                gfloatindex = gfloatArray(gfloatCuridx).idx
            End Get
            Set(ByVal Value As Integer)
                gfloatArray(gfloatCuridx).idx = Value
            End Set
        End Property
#Region "gfloatname"
        ''' <summary>
        ''' Indexed access into gfloatArray by name field.
        ''' </summary>
        Public Property gfloatName(ByVal x) As String
            Get
                gfloatName = gfloatArray(x).name
            End Get
            Set(ByVal tValue As String)
                gfloatArray(x).name = tValue
            End Set
        End Property
#End Region
        Public Property gfloatName() As String
            Get
                gfloatName = gfloatArray(gfloatCuridx).name
            End Get
            Set(ByVal Value As String)
                gfloatArray(gfloatCuridx).name = Value
            End Set
        End Property
#Region "lstringname"
        ''' <summary>
        ''' Indexed access into lstringArray by name field.
        ''' </summary>
        Public Property lstringName(ByVal x) As String
            Get
                lstringName = lstringArray(x).name
            End Get
            Set(ByVal tValue As String)
                lstringArray(x).name = tValue
            End Set
        End Property
#End Region
        Public Property lstringName() As String
            Get
                lstringName = lstringArray(lstringCuridx).name
            End Get
            Set(ByVal Value As String)
                lstringArray(lstringCuridx).name = Value
            End Set
        End Property
#Region "gstringname"
        ''' <summary>
        ''' Indexed access into gstringArray by name field.
        ''' </summary>
        Public Property gstringName(ByVal x) As String
            Get
                gstringName = gstringArray(x).name
            End Get
            Set(ByVal tValue As String)
                gstringArray(x).name = tValue
            End Set
        End Property
#End Region
        Public Property gstringName() As String
            Get
                gstringName = gstringArray(gstringCuridx).name
            End Get
            Set(ByVal Value As String)
                gstringArray(gstringCuridx).name = Value
            End Set
        End Property
#Region "lstringindex"
        ''' <summary>
        ''' Reads or overwrites the idx stamped on lstring record x; lstringidx is not affected.
        ''' </summary>
        Public Property lstringindex(ByVal x) As Integer
            Get
                lstringindex = lstringArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                lstringArray(x).idx = tValue
            End Set
        End Property
#End Region
        Public Property lstringindex() As Integer
            Get
                lstringindex = lstringArray(lstringCuridx).idx
            End Get
            Set(ByVal Value As Integer)
                lstringArray(lstringCuridx).idx = Value
            End Set
        End Property
#Region "gstringindex"
        ''' <summary>
        ''' Reads or overwrites the idx stamped on gstring record x; gstringidx is not affected.
        ''' </summary>
        Public Property gstringindex(ByVal x) As Integer
            Get
                gstringindex = gstringArray(x).idx
            End Get
            Set(ByVal tValue As Integer)
                gstringArray(x).idx = tValue
            End Set
        End Property
#End Region
        Public Property gstringindex() As Integer
            Get
                gstringindex = gstringArray(gstringCuridx).idx
            End Get
            Set(ByVal Value As Integer)
                gstringArray(gstringCuridx).idx = Value
            End Set
        End Property

    End Class


#Region "Func"
    ''' <summary>
    ''' Function record. AddFunc sets name, use = 0 and parms = "", leaving calledby Nothing and
    ''' poss and ftype 0 until set through FuncStuff's properties.
    ''' </summary>
    Public Class funcsdata
        Public name As String
        Public calledby As String
        Public poss As Integer
        Public use As Integer
        Public parms As String
        Public ftype As Integer
    End Class

    Public Class FuncStuff
        ''' <summary>
        ''' Starts with 11 slots and grows by the same ReDim Preserve rule as the variable lists;
        ''' Count and Curidx keep Curidx = Count - 1.
        ''' </summary>
        Public FuncArray(10) As funcsdata
        Public Count As Integer = 0
        Public Curidx As Integer = -1

        ''' <summary>
        ''' No method in this class reads or writes these three fields, and clear does not reset
        ''' them.
        ''' </summary>
        Public imin As Integer
        Public wfunc As String
        Public varbzisepos As Integer

        ''' <summary>
        ''' Appends a function record and makes it current; no duplicate-name check, so a repeated
        ''' name gets its own record.
        ''' </summary>
        Public Function AddFunc(ByVal tname As String)
            If (Count >= FuncArray.Length) Then
                ReDim Preserve FuncArray(FuncArray.Length + 10)
            End If
            Curidx = Curidx + 1
            FuncArray(Curidx) = New funcsdata
            FuncArray(Curidx).name = tname
            ' Explicit starting values give a new record use 0 and an empty parms string rather
            ' than Nothing, so string operations on parms work straight after the Add.
            FuncArray(Curidx).use = 0
            FuncArray(Curidx).parms = ""
            Count = Count + 1

        End Function

        ''' <summary>
        ''' Discards all function records and returns to 11 empty slots.
        ''' </summary>
        Public Sub clear()
            ReDim FuncArray(10)
            Count = 0
            Curidx = -1
        End Sub

        ''' <summary>
        ''' parms of the current function at Curidx.
        ''' </summary>
        Public Property parms() As String
            Get
                parms = FuncArray(Curidx).parms
            End Get
            Set(ByVal Value As String)
                FuncArray(Curidx).parms = Value
            End Set
        End Property
#Region "parms"
        ''' <summary>
        ''' Unlike the variable class, x is typed Integer here, so the index conversion happens at
        ''' compile time.
        ''' </summary>
        Public Property parms(ByVal x As Integer) As String
            Get
                parms = FuncArray(x).parms
            End Get
            Set(ByVal Value As String)
                FuncArray(x).parms = Value
            End Set
        End Property

#End Region

#Region "flifb2"
        ''' <summary>
        ''' calledby of record x; stays Nothing unless a caller sets it.
        ''' </summary>
        Public Property calledby(ByVal x As Integer) As String
            Get
                calledby = FuncArray(x).calledby
            End Get
            Set(ByVal Value As String)
                FuncArray(x).calledby = Value
            End Set
        End Property
#End Region

        Public Property calledby() As String
            Get
                calledby = FuncArray(Curidx).calledby
            End Get
            Set(ByVal Value As String)
                FuncArray(Curidx).calledby = Value
            End Set
        End Property

        ''' <summary>
        ''' use of the current function; AddFunc starts it at 0.
        ''' </summary>
        Public Property use() As Integer
            Get
                use = FuncArray(Curidx).use
            End Get
            Set(ByVal Value As Integer)
                FuncArray(Curidx).use = Value
            End Set
        End Property
#Region "Use"
        Public Property use(ByVal x As Integer) As Integer
            Get
                use = FuncArray(x).use
            End Get
            Set(ByVal Value As Integer)
                FuncArray(x).use = Value
            End Set
        End Property
#End Region
#Region "Poss"
        ''' <summary>
        ''' poss of record x; 0 until set.
        ''' </summary>
        Public Property poss(ByVal x As Integer) As Integer
            Get
                poss = FuncArray(x).poss
            End Get
            Set(ByVal Value As Integer)
                FuncArray(x).poss = Value
            End Set
        End Property
#End Region
        Public Property poss() As Integer
            Get
                poss = FuncArray(Curidx).poss
            End Get
            Set(ByVal Value As Integer)
                FuncArray(Curidx).poss = Value
            End Set
        End Property
#Region "functype"
        ''' <summary>
        ''' Maps to the ftype field of record x.
        ''' </summary>
        Public Property functype(ByVal x As Integer) As Integer
            Get
                functype = FuncArray(x).ftype
            End Get
            Set(ByVal Value As Integer)
                FuncArray(x).ftype = Value
            End Set
        End Property
#End Region
        Public Property functype() As Integer
            Get
                functype = FuncArray(Curidx).ftype
            End Get
            Set(ByVal Value As Integer)
                FuncArray(Curidx).ftype = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps to the name field; setting it renames the current record in place without any
        ''' uniqueness check.
        ''' </summary>
        Public Property names() As String
            Get
                names = FuncArray(Curidx).name
            End Get
            Set(ByVal Value As String)
                FuncArray(Curidx).name = Value
            End Set
        End Property
#Region "names"
        Public Property names(ByVal x As Integer) As String
            Get
                names = FuncArray(x).name
            End Get
            Set(ByVal Value As String)
                FuncArray(x).name = Value
            End Set
        End Property
#End Region

    End Class
#End Region

#Region "Label"
    ''' <summary>
    ''' Label record; AddLabel sets only name, and pos stays 0 until written through the pos
    ''' property.
    ''' </summary>
    Public Class labeldata
        Public name As String
        Public pos As Integer
    End Class

    ''' <summary>
    ''' Second label record type; AddlLabel sets only name, and frpos stays 0 until written through
    ''' frpos.
    ''' </summary>
    Public Class labellookupdata
        Public name As String
        Public frpos As Integer
    End Class

    Public Class LabelStuff
        ''' <summary>
        ''' First label list, with its own Count and Curidx cursor.
        ''' </summary>
        Public LabelArray(10) As labeldata
        Public Count As Integer = 0
        Public Curidx As Integer = -1

        ''' <summary>
        ''' Second list with its own lCount and lCuridx, independent of LabelArray; adding to one
        ''' never moves the other's cursor.
        ''' </summary>
        Public LabellArray(10) As labellookupdata
        Public lCount As Integer = 0
        Public lCuridx As Integer = -1

        ''' <summary>
        ''' Appends to LabelArray and makes it current for the name and pos properties.
        ''' </summary>
        Public Function AddLabel(ByVal tname As String)
            If (Count >= LabelArray.Length) Then
                ReDim Preserve LabelArray(LabelArray.Length + 10)
            End If
            Curidx = Curidx + 1
            LabelArray(Curidx) = New labeldata
            LabelArray(Curidx).name = tname
            Count = Count + 1

        End Function
        ''' <summary>
        ''' Appends to LabellArray and makes it current for the lname and frpos properties.
        ''' </summary>
        Public Function AddlLabel(ByVal tname As String)
            If (lCount >= LabellArray.Length) Then
                ReDim Preserve LabellArray(LabellArray.Length + 10)
            End If
            lCuridx = lCuridx + 1
            LabellArray(lCuridx) = New labellookupdata
            LabellArray(lCuridx).name = tname
            lCount = lCount + 1

        End Function
        ''' <summary>
        ''' Empties both lists and resets both cursors in one call.
        ''' </summary>
        Public Sub clear()
            ReDim LabelArray(10)
            Count = 0
            Curidx = -1

            ReDim LabellArray(10)
            lCount = 0
            lCuridx = -1

        End Sub
        ''' <summary>
        ''' Accesses LabelArray only; lname and frpos are the accessors for LabellArray.
        ''' </summary>
        Public Property name(ByVal x As Integer) As String
            Get
                name = LabelArray(x).name
            End Get
            Set(ByVal Value As String)
                LabelArray(x).name = Value
            End Set
        End Property

        Public Property name() As String
            Get
                name = LabelArray(Curidx).name
            End Get
            Set(ByVal Value As String)
                LabelArray(Curidx).name = Value
            End Set
        End Property

        ''' <summary>
        ''' pos of LabelArray record x.
        ''' </summary>
        Public Property pos(ByVal x As Integer) As Integer
            Get
                pos = LabelArray(x).pos
            End Get
            Set(ByVal Value As Integer)
                LabelArray(x).pos = Value
            End Set
        End Property

        ''' <summary>
        ''' pos of the label at Curidx, typically set right after AddLabel.
        ''' </summary>
        Public Property pos() As Integer
            Get
                pos = LabelArray(Curidx).pos
            End Get
            Set(ByVal Value As Integer)
                LabelArray(Curidx).pos = Value
            End Set
        End Property
#Region "lname"
        ''' <summary>
        ''' name of LabellArray record x.
        ''' </summary>
        Public Property lname(ByVal x As Integer) As String
            Get
                lname = LabellArray(x).name
            End Get
            Set(ByVal Value As String)
                LabellArray(x).name = Value
            End Set
        End Property
        Public Property lname() As String
            Get
                lname = LabellArray(lCuridx).name
            End Get
            Set(ByVal Value As String)
                LabellArray(lCuridx).name = Value
            End Set
        End Property
#End Region
#Region "labelfrpos"
        ''' <summary>
        ''' frpos of LabellArray record x.
        ''' </summary>
        Public Property frpos(ByVal x As Integer) As Integer
            Get
                frpos = LabellArray(x).frpos
            End Get
            Set(ByVal Value As Integer)
                LabellArray(x).frpos = Value
            End Set
        End Property

        ''' <summary>
        ''' frpos of the record at lCuridx, the newest added by AddlLabel.
        ''' </summary>
        Public Property frpos() As Integer
            Get
                frpos = LabellArray(lCuridx).frpos
            End Get
            Set(ByVal Value As Integer)
                LabellArray(lCuridx).frpos = Value
            End Set
        End Property
#End Region
    End Class
#End Region
    Public Class cmpprogdatadef
        ''' <summary>
        ''' code, codetext, codefile and codeloc are parallel fixed arrays of 101 slots (0 to 100),
        ''' so one index addresses one entry across all four; nothing here resizes them.
        ''' </summary>
        Public code(100) As Integer
        Public codetext(100) As String
        Public codefile(100) As Integer
        Public codeloc(100) As Integer
        ''' <summary>
        ''' Starts at 100, the upper bound of the code arrays; changing it is left to callers.
        ''' </summary>
        Public codeindex As Integer = 100

        ''' <summary>
        ''' Fixed 51 slots (0 to 50); loadedindex starts at 0 and nothing here advances it.
        ''' </summary>
        Public loadedinclude(50) As String
        Public loadedindex As Integer
        Public curfile As String


        ''' <summary>
        ''' Error state fields; this class only gives them their starting values, and callers update
        ''' them.
        ''' </summary>
        Public lasterrormsg As String
        Public lasterrorcodepos As Integer

        Public lasterrornum As Integer
        Public lasterrorflag As Integer = 0
        Public lasterrorproc As Integer = 2
        Public lasterrorgoto As Integer = 0
    End Class


    ''' <summary>
    ''' Macro record; AddMacro sets only name, and the other fields are filled through MacroStuff's
    ''' properties.
    ''' </summary>
    Public Class macrodata
        Public name As String
        Public ass As String
        Public code As String
        Public code2 As String
        ''' <summary>
        ''' exp and stack each have 51 slots (0 to 50) and are never grown, so an index above 50
        ''' throws IndexOutOfRangeException; expidx and stackidx start at 0.
        ''' </summary>
        Public exp(50) As String
        Public expidx As Integer
        Public counter As Integer

        Public stack(50) As Integer
        Public stackidx As Integer

    End Class

    Public Class MacroStuff
        ''' <summary>
        ''' Starts with 11 slots and grows by the same ReDim Preserve rule as the other tables.
        ''' </summary>
        Public MacroArray(10) As macrodata
        Public Count As Integer = 0
        Public Curidx As Integer = -1
        ''' <summary>
        ''' mode is not read or written by any method in this class.
        ''' </summary>
        Public mode As Integer


        ''' <summary>
        ''' Appends a macro and makes it current; each new macrodata gets its own exp and stack
        ''' arrays, so records share no storage.
        ''' </summary>
        Public Function AddMacro(ByVal tname As String)
            If (Count >= MacroArray.Length) Then
                ReDim Preserve MacroArray(MacroArray.Length + 10)
            End If
            Curidx = Curidx + 1
            MacroArray(Curidx) = New macrodata
            MacroArray(Curidx).name = tname
            Count = Count + 1

        End Function

        ''' <summary>
        ''' Discards all macro records and returns to 11 empty slots; mode is left unchanged.
        ''' </summary>
        Public Sub clear()
            ReDim MacroArray(10)
            Count = 0
            Curidx = -1
        End Sub

#Region "stacks"
        ''' <summary>
        ''' As the class default property, macrox(y) means slot y of the current macro's stack; an
        ''' unset slot reads 0.
        ''' </summary>
        Default Public Property stack(ByVal y As Integer) As Integer
            Get
                stack = MacroArray(Curidx).stack(y)
            End Get
            Set(ByVal Value As Integer)
                MacroArray(Curidx).stack(y) = Value
            End Set
        End Property

        ''' <summary>
        ''' Two-argument default overload: macrox(x, y) reaches slot y of macro x without moving
        ''' Curidx.
        ''' </summary>
        Default Public Property stack(ByVal x As Integer, ByVal y As Integer) As Integer
            Get
                stack = MacroArray(x).stack(y)
            End Get
            Set(ByVal Value As Integer)
                MacroArray(x).stack(y) = Value
            End Set
        End Property

#End Region

#Region "stackidx"
        ''' <summary>
        ''' Stored beside stack, but nothing here ties them together: writing stack(y) does not move
        ''' stackidx.
        ''' </summary>
        Public Property stackidx() As Integer
            Get
                stackidx = MacroArray(Curidx).stackidx
            End Get
            Set(ByVal Value As Integer)
                MacroArray(Curidx).stackidx = Value
            End Set
        End Property

        Public Property stackidx(ByVal x As Integer) As Integer
            Get
                stackidx = MacroArray(x).stackidx
            End Get
            Set(ByVal Value As Integer)
                MacroArray(x).stackidx = Value
            End Set
        End Property
#End Region

#Region "counter"
        ''' <summary>
        ''' counter of the current macro; 0 until set.
        ''' </summary>
        Public Property counter() As Integer
            Get
                counter = MacroArray(Curidx).counter
            End Get
            Set(ByVal Value As Integer)
                MacroArray(Curidx).counter = Value
            End Set
        End Property

        ''' <summary>
        ''' counter of macro x, independent of Curidx.
        ''' </summary>
        Public Property counter(ByVal x As Integer) As Integer
            Get
                counter = MacroArray(x).counter
            End Get
            Set(ByVal Value As Integer)
                MacroArray(x).counter = Value
            End Set
        End Property
#End Region

#Region "expidx"
        ''' <summary>
        ''' expidx of the current macro; writing exp(y) does not change it.
        ''' </summary>
        Public Property expidx() As Integer
            Get
                expidx = MacroArray(Curidx).expidx
            End Get
            Set(ByVal Value As Integer)
                MacroArray(Curidx).expidx = Value
            End Set
        End Property

        Public Property expidx(ByVal x As Integer) As Integer
            Get
                expidx = MacroArray(x).expidx
            End Get
            Set(ByVal Value As Integer)
                MacroArray(x).expidx = Value
            End Set
        End Property
#End Region
#Region "exp"
        ''' <summary>
        ''' With one argument, y indexes the current macro's exp array; unset slots read Nothing.
        ''' </summary>
        Public Property exp(ByVal y As Integer) As String
            Get
                exp = MacroArray(Curidx).exp(y)
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).exp(y) = Value
            End Set
        End Property

        ''' <summary>
        ''' Slot y of macro x's exp array, without moving Curidx.
        ''' </summary>
        Public Property exp(ByVal x As Integer, ByVal y As Integer) As String
            Get
                exp = MacroArray(x).exp(y)
            End Get
            Set(ByVal Value As String)
                MacroArray(x).exp(y) = Value
            End Set
        End Property

#End Region

#Region "code"
        ''' <summary>
        ''' code text of the current macro; Nothing until set.
        ''' </summary>
        Public Property code() As String
            Get
                code = MacroArray(Curidx).code
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).code = Value
            End Set
        End Property

        Public Property code(ByVal x As Integer) As String
            Get
                code = MacroArray(x).code
            End Get
            Set(ByVal Value As String)
                MacroArray(x).code = Value
            End Set
        End Property

#End Region

#Region "code2"
        ''' <summary>
        ''' code2 of the current macro, stored separately from code.
        ''' </summary>
        Public Property code2() As String
            Get
                code2 = MacroArray(Curidx).code2
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).code2 = Value
            End Set
        End Property

        Public Property code2(ByVal x As Integer) As String
            Get
                code2 = MacroArray(x).code2
            End Get
            Set(ByVal Value As String)
                MacroArray(x).code2 = Value
            End Set
        End Property

#End Region

#Region "ass"
        ''' <summary>
        ''' ass field of the current macro, stored as given.
        ''' </summary>
        Public Property ass() As String
            Get
                ass = MacroArray(Curidx).ass
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).ass = Value
            End Set
        End Property

        Public Property ass(ByVal x As Integer) As String
            Get
                ass = MacroArray(x).ass
            End Get
            Set(ByVal Value As String)
                MacroArray(x).ass = Value
            End Set
        End Property

#End Region

#Region "name"
        Public Property name() As String
            Get
                name = MacroArray(Curidx).name
            End Get
            Set(ByVal Value As String)
                MacroArray(Curidx).name = Value
            End Set
        End Property

        ''' <summary>
        ''' name of macro x; renaming does not check for duplicates.
        ''' </summary>
        Public Property name(ByVal x As Integer) As String
            Get
                name = MacroArray(x).name
            End Get
            Set(ByVal Value As String)
                MacroArray(x).name = Value
            End Set
        End Property
#End Region

    End Class


End Module

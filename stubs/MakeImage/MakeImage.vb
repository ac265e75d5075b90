' Stand-in for the last step of the desktop tool that made device programs (the tool itself is
' another program). It copies the built runtime, pads it to 298000 bytes and writes after it the
' image that loadrun reads, taken from a hand-written text file. It assembles nothing.
'
' Usage: MakeImage.exe <runtime.exe> <script.txt> <target.exe>
' Script lines ("#" starts a comment):
'   menu N                     the menu flag (0 removes the "Menu" menu)
'   globals INTS FLOATS STRINGS  the global variable spaces
'   owner NAME                 the owner name
'   code W W W ...             code words, in order; any number of such lines
'   float F                    the next entry of the float table
'   string TEXT                the next entry of the string table (\n stands for a line end)
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO

Public Module MakeImage

    Public Const ImageOffset As Integer = 298000

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: MakeImage.exe <runtime.exe> <script.txt> <target.exe>")
            Return 2
        End If
        If New FileInfo(args(0)).Length > ImageOffset Then
            Console.Error.WriteLine(args(0) & " is larger than " & ImageOffset & " bytes")
            Return 1
        End If
        File.Copy(args(0), args(2), True)
        If File.Exists(args(0) & ".config") Then File.Copy(args(0) & ".config", args(2) & ".config", True)
        WriteImage(args(2), File.ReadAllLines(args(1)))
        Return 0
    End Function

    ''' <summary>
    ''' Pads the exe to ImageOffset and writes the image of the script lines after it.
    ''' </summary>
    Public Sub WriteImage(ByVal target As String, ByVal script As IEnumerable(Of String))
        Dim menu, ints, floats, strings As Integer
        Dim owner As String = ""
        Dim code As New List(Of Integer)
        Dim floatTable As New List(Of Single)
        Dim stringTable As New List(Of String)

        For Each raw As String In script
            Dim line As String = raw.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue For
            Dim space As Integer = line.IndexOf(" "c)
            Dim key As String = If(space < 0, line, line.Substring(0, space))
            Dim rest As String = If(space < 0, "", line.Substring(space + 1))
            Select Case key
                Case "menu"
                    menu = Integer.Parse(rest)
                Case "globals"
                    Dim sizes() As String = rest.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    ints = Integer.Parse(sizes(0))
                    floats = Integer.Parse(sizes(1))
                    strings = Integer.Parse(sizes(2))
                Case "owner"
                    owner = rest
                Case "code"
                    If rest.Contains("#") Then rest = rest.Substring(0, rest.IndexOf("#"c))
                    For Each word As String In rest.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                        code.Add(Integer.Parse(word))
                    Next
                Case "float"
                    floatTable.Add(Single.Parse(rest, CultureInfo.InvariantCulture))
                Case "string"
                    stringTable.Add(raw.Substring(raw.IndexOf("string ") + 7).Replace("\n", vbCrLf))
                Case Else
                    Throw New InvalidDataException("unknown line: " & raw)
            End Select
        Next

        Using fs As New FileStream(target, FileMode.Open, FileAccess.ReadWrite)
            fs.SetLength(ImageOffset)
            fs.Position = ImageOffset
            Dim w As New BinaryWriter(fs)
            w.Write(menu)
            w.Write(ints)
            w.Write(floats)
            w.Write(strings)
            w.Write(code.Count)
            For Each word As Integer In code
                w.Write(word)
            Next
            Dim shifted As String = ""
            For Each c As Char In owner
                shifted &= ChrW(AscW(c) + 4)
            Next
            w.Write(shifted)
            w.Write(floatTable.Count)
            For Each f As Single In floatTable
                w.Write(f)
            Next
            w.Write(stringTable.Count)
            For Each s As String In stringTable
                w.Write(s)
            Next
            w.Flush()
        End Using
    End Sub

End Module

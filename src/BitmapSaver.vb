Imports System.Text
Imports System.Drawing
Imports System.IO

Public Class BitmapSaver
    Public Sub SaveBitmapToFile(ByRef image As Image, ByVal szPath As String)
        Dim stream As Stream = File.Create(szPath)
        SaveBitmapToStream(image, stream)
        stream.Close()
    End Sub

    Public Sub SaveBitmapToStream(ByVal image As Image, ByRef stream As Stream)
        Dim bitmap As Bitmap = CType(image, Bitmap)

        ' Each row is rounded up to a multiple of 4 bytes, so width 5 gives 15 + 3 = 18, And
        ' -4 = 16.
        Dim iFileSize As Integer = 54 + bitmap.Height * ((3 * bitmap.Width + 3) And -4)
        Dim bmpArray As Byte() = New Byte(iFileSize - 1) {}

        bmpArray(0) = &H42
        bmpArray(1) = &H4D

        Dim array As Byte() = BitConverter.GetBytes(iFileSize)
        bmpArray(2) = array(0)
        bmpArray(3) = array(1)
        bmpArray(4) = array(2)
        bmpArray(5) = array(3)

        ' Pixel data starts after the 14-byte file header and the 40-byte info header.
        bmpArray(10) = 54

        bmpArray(14) = 40

        array = BitConverter.GetBytes(bitmap.Width)
        bmpArray(18) = array(0)
        bmpArray(19) = array(1)
        bmpArray(20) = array(2)
        bmpArray(21) = array(3)

        array = BitConverter.GetBytes(bitmap.Height)
        bmpArray(22) = array(0)
        bmpArray(23) = array(1)
        bmpArray(24) = array(2)
        bmpArray(25) = array(3)

        bmpArray(26) = 1

        bmpArray(28) = 24

        array = BitConverter.GetBytes(iFileSize - 54)
        bmpArray(34) = array(0)
        bmpArray(35) = array(1)
        bmpArray(36) = array(2)
        bmpArray(37) = array(3)

        Dim k As Integer = 54

        ' Rows are written from the bottom up.
        For i As Integer = bitmap.Height - 1 To 0 Step -1

            For j As Integer = 0 To bitmap.Width - 1

                Dim color1 As Color = bitmap.GetPixel(j, i)

                Dim iColor As Integer = color1.ToArgb()

                ' On a little-endian device, bytes 0 to 2 of the ARGB value are blue, green
                ' and red, which is the bitmap's order. Alpha is dropped.
                array = BitConverter.GetBytes(iColor)
                bmpArray(k) = array(0)
                k += 1

                bmpArray(k) = array(1)
                k += 1

                bmpArray(k) = array(2)
                k += 1

            Next

            Dim rowremainder As Integer = (bitmap.Width * 3) Mod 4

            ' Padding bytes are skipped and stay zero from the array's creation.
            If (rowremainder <> 0) Then
                k = k + (4 - rowremainder)
            End If

        Next

        stream.Write(bmpArray, 0, bmpArray.Length)
    End Sub
End Class

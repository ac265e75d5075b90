' Implements a drawing control that paints into an off-screen bitmap, bm, through bmg and copies
' it onto the control through tg, a Graphics taken from CreateGraphics. OnPaint and BlitScreen do
' that copy. Polygons, images, labels, text boxes and buttons live in numbered slots: an object
' array paired with an Int32 array in which 1 marks a created slot. Creating a slot past the end
' grows both arrays together. Most drawing calls have an overload that takes an image slot and
' draws into that image's own Graphics instead of the canvas. While mAutoUpdate is 1 each drawing
' call requests a repaint, and mouse events feed counters that the flag properties read and then
' reset.
Imports system
Imports system.Drawing
Imports system.drawing.imaging
Imports system.threading
Imports system.Reflection
Imports system.resources
Imports system.Globalization

Imports System.Runtime.InteropServices

''' <summary>
''' The control's Width and Height, the canvas bitmap and sizex/sizey describe the same area; the
''' constructor and SetRes set all of them together so that whole-canvas fills and paints cover
''' exactly the control.
''' </summary>
Public Class ZeusForm
    Inherits Control

    ''' <summary>
    ''' Replaces the canvas with a blank x by y bitmap, resizes the control to match and takes tg
    ''' again after the resize so that screen copies go to the control at its new size. Images,
    ''' polygons and child controls are left as they are.
    ''' </summary>
    Public Sub SetRes(ByVal x As Int32, ByVal y As Int32)

        ' The old canvas content is discarded, not copied into the new bitmap.
        bm.Dispose()


        bm = New Bitmap(x, y)


        sizex = x
        sizey = y
        Width = x
        Height = y
        bmg.Dispose()
        bmg = Graphics.FromImage(bm)

        ' A new Bitmap starts with every pixel transparent, so it is filled with the current
        ' background colour before anything is drawn on it.
        bmg.FillRectangle(BGBrush, 0, 0, sizex, sizey)
        tg.Dispose()
        tg = CreateGraphics()
    End Sub

    ''' <summary>
    ''' Holds one polygon's points in a growable array together with its own outline pen and fill
    ''' brush, both black at first; PolyPenColor and PolyBrushColor change them, independent of the
    ''' form's pen and brush.
    ''' </summary>
    Public Class ZeusPoly
        Public ArrayPoints() As Point
        Private PointCount As Integer = 0
        Public PolypenBrush As New SolidBrush(Color.Black)
        Public PolypenRect As New Pen(Color.Black)

        ''' <summary>
        ''' Grows the array by one element per call: ReDim with upper bound PointCount yields
        ''' PointCount+1 elements. On the third call PointCount is 2, the array becomes 3 long, the
        ''' point goes to index 2 and PointCount becomes 3. Each call copies the existing points.
        ''' </summary>
        Public Sub AddPoint(ByVal tx As Int32, ByVal ty As Int32)
            ReDim Preserve ArrayPoints(PointCount)
            ArrayPoints(PointCount).X = tx
            ArrayPoints(PointCount).Y = ty
            PointCount = PointCount + 1
        End Sub
        ''' <summary>
        ''' Setting the array to Nothing makes every draw method skip this polygon until at least
        ''' two points are added again.
        ''' </summary>
        Public Sub ClearPoints()
            ArrayPoints = Nothing
            PointCount = 0
        End Sub
    End Class

    ''' <summary>
    ''' Points are added only to a slot that ZeusCreatePoly has marked with 1; for an unmarked slot
    ''' the call does nothing.
    ''' </summary>
    Public Sub ZeusAddPoint(ByVal myitem As Int32, ByVal tx As Int32, ByVal ty As Int32)
        If ZeusPolys(myitem) = 0 Then
            Exit Sub
        End If

        ZeusPolyArray(myitem).AddPoint(tx, ty)

    End Sub

    ''' <summary>
    ''' Negative slots are ignored. Calling again for an existing slot keeps its ZeusPoly, so its
    ''' pen and brush colours survive and only its points are cleared.
    ''' </summary>
    Public Sub ZeusCreatePoly(ByVal myitem As Int32)
        If myitem < 0 Then
            Exit Sub
        End If

        If myitem >= ZeusPolyArray.Length Then
            ' Growth goes to upper bound myitem+10: asking for slot 15 while the arrays have 11
            ' elements gives 26 elements, so the next ten slots fit without another copy. Both
            ' arrays are resized together so flag and object indexes stay paired.
            ReDim Preserve ZeusPolyArray(myitem + 10)
            ReDim Preserve ZeusPolys(myitem + 10)
        End If
        If ZeusPolys(myitem) = 0 Then
            ZeusPolys(myitem) = 1
            ZeusPolyArray(myitem) = New ZeusPoly

        Else

            ZeusPolys(myitem) = 1
            ZeusPolyArray(myitem).ClearPoints()

        End If

    End Sub

    ''' <summary>
    ''' Draws the polygon's outline on the canvas with the polygon's own pen. It returns without
    ''' drawing when the slot is past the array, unmarked, empty or holds fewer than two points.
    ''' </summary>
    Public Sub DrawPoly(ByVal Index As Int32)

        If Index >= ZeusPolyArray.Length Then
            Exit Sub
        End If

        If ZeusPolys(Index) = 0 Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints Is Nothing Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then

            Exit Sub

        End If
        bmg.DrawPolygon(ZeusPolyArray(Index).PolypenRect, ZeusPolyArray(Index).ArrayPoints)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Draws the outline shifted by xpos and ypos. The shifted points go into a temporary array so
    ''' the stored shape stays unchanged and can be stamped at many places: a stored point (10,5)
    ''' with xpos 100 and ypos -5 is drawn at (110,0).
    ''' </summary>
    Public Sub DrawPoly(ByVal Index As Int32, ByVal xpos As Int32, ByVal ypos As Int32)

        If Index >= ZeusPolyArray.Length Then
            Exit Sub
        End If

        If ZeusPolys(Index) = 0 Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints Is Nothing Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then

            Exit Sub

        End If
        Dim tempPoints(ZeusPolyArray(Index).ArrayPoints.Length - 1) As Point
        Dim i As Int32
        For i = 0 To ZeusPolyArray(Index).ArrayPoints.Length - 1
            tempPoints(i).X = ZeusPolyArray(Index).ArrayPoints(i).X + xpos
            tempPoints(i).Y = ZeusPolyArray(Index).ArrayPoints(i).Y + ypos
        Next

        bmg.DrawPolygon(ZeusPolyArray(Index).PolypenRect, tempPoints)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub

    ''' <summary>
    ''' Fills the polygon on the canvas with its own brush, after the same checks as DrawPoly.
    ''' </summary>
    Public Sub DrawfillPoly(ByVal Index As Int32)

        If Index >= ZeusPolyArray.Length Then
            Exit Sub
        End If

        If ZeusPolys(Index) = 0 Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints Is Nothing Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then

            Exit Sub

        End If

        bmg.FillPolygon(ZeusPolyArray(Index).PolypenBrush, ZeusPolyArray(Index).ArrayPoints)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Fills a copy of the polygon shifted by xpos and ypos, leaving the stored points untouched.
    ''' </summary>
    Public Sub DrawfillPoly(ByVal Index As Int32, ByVal xpos As Int32, ByVal ypos As Int32)

        If Index >= ZeusPolyArray.Length Then
            Exit Sub
        End If

        If ZeusPolys(Index) = 0 Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints Is Nothing Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then

            Exit Sub

        End If
        Dim tempPoints(ZeusPolyArray(Index).ArrayPoints.Length - 1) As Point
        Dim i As Int32
        For i = 0 To ZeusPolyArray(Index).ArrayPoints.Length - 1
            tempPoints(i).X = ZeusPolyArray(Index).ArrayPoints(i).X + xpos
            tempPoints(i).Y = ZeusPolyArray(Index).ArrayPoints(i).Y + ypos
        Next

        bmg.FillPolygon(ZeusPolyArray(Index).PolypenBrush, tempPoints)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub


    ''' <summary>
    ''' Draws the outline into image slot timg through that image's Graphics instead of the canvas.
    ''' A repaint is still requested, but the canvas only shows the change once that image is drawn
    ''' with DrawBitmap.
    ''' </summary>
    Public Sub BitMapDrawPoly(ByVal timg As Int32, ByVal Index As Int32)

        If Index >= ZeusPolyArray.Length Then
            Exit Sub
        End If

        If ZeusPolys(Index) = 0 Then

            Exit Sub
        End If
        If ZeusPolyArray(Index).ArrayPoints Is Nothing Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then

            Exit Sub

        End If
        ZeusImageArray(timg).tg.DrawPolygon(ZeusPolyArray(Index).PolypenRect, ZeusPolyArray(Index).ArrayPoints)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Outline into image timg, shifted by xpos and ypos through a temporary copy of the points.
    ''' </summary>
    Public Sub BitMapDrawPoly(ByVal timg As Int32, ByVal Index As Int32, ByVal xpos As Int32, ByVal ypos As Int32)

        If Index >= ZeusPolyArray.Length Then
            Exit Sub
        End If

        If ZeusPolys(Index) = 0 Then

            Exit Sub
        End If
        If ZeusPolyArray(Index).ArrayPoints Is Nothing Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then

            Exit Sub

        End If
        Dim tempPoints(ZeusPolyArray(Index).ArrayPoints.Length - 1) As Point
        Dim i As Int32
        For i = 0 To ZeusPolyArray(Index).ArrayPoints.Length - 1
            tempPoints(i).X = ZeusPolyArray(Index).ArrayPoints(i).X + xpos
            tempPoints(i).Y = ZeusPolyArray(Index).ArrayPoints(i).Y + ypos
        Next

        ZeusImageArray(timg).tg.DrawPolygon(ZeusPolyArray(Index).PolypenRect, tempPoints)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub

    ''' <summary>
    ''' Fills the polygon into image timg with the polygon's brush.
    ''' </summary>
    Public Sub BitMapDrawfillPoly(ByVal timg As Int32, ByVal Index As Int32)

        If Index >= ZeusPolyArray.Length Then
            Exit Sub
        End If

        If ZeusPolys(Index) = 0 Then

            Exit Sub
        End If
        If ZeusPolyArray(Index).ArrayPoints Is Nothing Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then

            Exit Sub

        End If
        ZeusImageArray(timg).tg.FillPolygon(ZeusPolyArray(Index).PolypenBrush, ZeusPolyArray(Index).ArrayPoints)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Fills a shifted copy of the polygon into image timg.
    ''' </summary>
    Public Sub BitMapDrawfillPoly(ByVal timg As Int32, ByVal Index As Int32, ByVal xpos As Int32, ByVal ypos As Int32)

        If Index >= ZeusPolyArray.Length Then
            Exit Sub
        End If

        If ZeusPolys(Index) = 0 Then

            Exit Sub
        End If
        If ZeusPolyArray(Index).ArrayPoints Is Nothing Then

            Exit Sub

        End If
        If ZeusPolyArray(Index).ArrayPoints.Length < 2 Then

            Exit Sub

        End If
        Dim tempPoints(ZeusPolyArray(Index).ArrayPoints.Length - 1) As Point
        Dim i As Int32
        For i = 0 To ZeusPolyArray(Index).ArrayPoints.Length - 1
            tempPoints(i).X = ZeusPolyArray(Index).ArrayPoints(i).X + xpos
            tempPoints(i).Y = ZeusPolyArray(Index).ArrayPoints(i).Y + ypos
        Next

        ZeusImageArray(timg).tg.FillPolygon(ZeusPolyArray(Index).PolypenBrush, tempPoints)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub

    ''' <summary>
    ''' As the class's default property it can be reached by indexing the control itself: form(3) =
    ''' Color.Red sets polygon 3's outline colour. The setter ignores slots past the array or not
    ''' marked as created.
    ''' </summary>
    Default Public Property PolyPenColor(ByVal Index As Int32) As Color
        Get
            PolyPenColor = ZeusPolyArray(Index).PolypenRect.Color
        End Get
        Set(ByVal Value As Color)
            If Index >= ZeusPolyArray.Length Then
                Exit Property
            End If
            If ZeusPolys(Index) = 0 Then
                Exit Property
            End If
            ZeusPolyArray(Index).PolypenRect.Color = Value
        End Set
    End Property

    ''' <summary>
    ''' Fill colour of one polygon, used by the DrawfillPoly and BitMapDrawfillPoly methods; the
    ''' setter has the same guards as PolyPenColor.
    ''' </summary>
    Public Property PolyBrushColor(ByVal Index As Int32) As Color
        Get
            PolyBrushColor = ZeusPolyArray(Index).PolypenBrush.Color
        End Get
        Set(ByVal Value As Color)
            If Index >= ZeusPolyArray.Length Then
                Exit Property
            End If
            If ZeusPolys(Index) = 0 Then
                Exit Property
            End If
            ZeusPolyArray(Index).PolypenBrush.Color = Value
        End Set
    End Property

    ''' <summary>
    ''' Eleven slots, 0 to 10, at start; a 1 in ZeusPolys means the same index in ZeusPolyArray
    ''' holds a created ZeusPoly.
    ''' </summary>
    Public ZeusPolyArray(10) As ZeusPoly
    Public ZeusPolys(10) As Int32

    ''' <summary>
    ''' One image slot: img with its own Graphics tg so drawing calls can paint into it, a source
    ''' rectangle of pixels taken from img, a target rectangle where DrawBitmap places them, and
    ''' ImageAttributes that carry an optional colour key. imageloaded is 1 only while img and tg
    ''' are usable.
    ''' </summary>
    Public Class ZeusImage
        Public imageloaded As Integer = 0
        Public srcX As Int32 = 0
        Public srcY As Int32 = 0
        Public srcH As Int32 = 32
        Public srcW As Int32 = 32
        Public ia As New ImageAttributes
        Public targrect As Rectangle

        Public tg As Graphics
        Public img As Bitmap
        Public Visible As Boolean = False


        ''' <summary>
        ''' On success the source size becomes the whole image, while srcX and srcY are left for the
        ''' callers to set.
        ''' </summary>
        Public Sub LoadBitmap(ByVal tfile As String)
            Try
                tfile = procpath(tfile)
                ' The previous image and its Graphics are disposed before the new file is opened.
                ' If the load then fails, imageloaded drops to 0 and the source size becomes 0.
                If imageloaded = 1 Then
                    tg.Dispose()
                    img.Dispose()
                End If
                ' The image is read natively, so the path takes this machine's separator; a 32-bit
                ' copy lets the colour key make its pixels transparent.
                Using loaded As New Bitmap(tfile.Replace("\", IO.Path.DirectorySeparatorChar))
                    img = New Bitmap(loaded)
                End Using
                ' This Graphics lets the overloads that take an image slot draw into the loaded
                ' picture.
                tg = Graphics.FromImage(img)
            Catch ex As Exception
                imageloaded = 0
                srcW = 0
                srcH = 0
                Exit Sub
            End Try
            ' A 64 by 48 file gives srcW 64 and srcH 48 here.
            srcW = img.Width
            srcH = img.Height
            imageloaded = 1
        End Sub

        ''' <summary>
        ''' These properties read and write targrect's fields; targrect is a field of this class, so
        ''' its members change in place.
        ''' </summary>
        Public Property targX() As Int32
            Get
                targX = targrect.X
            End Get
            Set(ByVal Value As Int32)
                targrect.X = Value
            End Set
        End Property
        Public Property targY() As Int32
            Get
                targY = targrect.Y
            End Get
            Set(ByVal Value As Int32)
                targrect.Y = Value
            End Set
        End Property

        Public Property targWidth() As Int32
            Get
                targWidth = targrect.Width
            End Get
            Set(ByVal Value As Int32)
                targrect.Width = Value
            End Set
        End Property

        Public Property targHeight() As Int32
            Get
                targHeight = targrect.Height
            End Get
            Set(ByVal Value As Int32)
                targrect.Height = Value
            End Set
        End Property


        ''' <summary>
        ''' Loads an image embedded in the assembly named by tresource. The resource name is the
        ''' assembly's simple name, a dot and tfile: assembly Game and file hero.bmp give
        ''' Game.hero.bmp. If no such resource exists, building a Bitmap from the missing stream
        ''' throws, and the Catch branch marks the slot unloaded.
        ''' </summary>
        Public Sub LoadBitmapResource(ByVal tresource As String, ByVal tfile As String)
            Try

                Dim assy As String = System.Reflection.Assembly.Load(tresource).GetName().Name
                Dim resourceStream As System.IO.Stream = System.Reflection.Assembly.Load(tresource).GetManifestResourceStream(assy & "." & tfile)


                If imageloaded = 1 Then
                    tg.Dispose()
                    img.Dispose()
                End If
                ' A copy is kept, as in LoadBitmap, so the stream can be closed.
                Using loaded As New Bitmap(resourceStream)
                    img = New Bitmap(loaded)
                End Using
                resourceStream.Close()
                tg = Graphics.FromImage(img)
            Catch ex As Exception
                imageloaded = 0
                srcW = 0
                srcH = 0
                Exit Sub
            End Try
            srcW = img.Width
            srcH = img.Height
            imageloaded = 1
        End Sub

        ''' <summary>
        ''' Marks the image unloaded, so DrawBitmap skips it, and releases its bitmap; the source
        ''' and target rectangles are kept.
        ''' </summary>
        Public Sub DisposeBitmap(ByVal titem As Int32)
            If imageloaded = 1 Then
                imageloaded = 0
                img.Dispose()
            End If

        End Sub
    End Class
    ''' <summary>
    ''' Low and high key are the same colour, so only pixels of exactly that RGB value become
    ''' transparent when DrawBitmap draws the image: 255,0,255 hides magenta. The key lives in ia,
    ''' so it stays through later reloads of the slot. Color.FromArgb throws for a component outside
    ''' 0 to 255.
    ''' </summary>
    Public Sub SetBitmapColor(ByVal titem As Int32, ByVal tred As Int32, ByVal tgreen As Int32, ByVal tblue As Int32)
        If titem >= ZeusImageArray.Length Then


            Exit Sub
        End If
        If ZeusImages(titem) = 0 Then


            Exit Sub
        End If

        ZeusImageArray(titem).ia.SetColorKey(Color.FromArgb(tred, tgreen, tblue), Color.FromArgb(tred, tgreen, tblue))
    End Sub
    ''' <summary>
    ''' Removes the colour key, so every pixel of the image is drawn again.
    ''' </summary>
    Public Sub ClearBitmapColor(ByVal titem As Int32)
        If titem >= ZeusImageArray.Length Then


            Exit Sub
        End If
        If ZeusImages(titem) = 0 Then


            Exit Sub
        End If
        ZeusImageArray(titem).ia.ClearColorKey()
    End Sub
    ''' <summary>
    ''' Chooses which pixels of the image are drawn. For a sheet of 32 by 32 frames, the fourth
    ''' frame of the top row is xpos 96, ypos 0, W 32, H 32. The values are not checked against the
    ''' image size.
    ''' </summary>
    Public Sub SetBitmapSource(ByVal titem As Int32, ByVal xpos As Int32, ByVal ypos As Int32, ByVal W As Int32, ByVal H As Int32)
        If titem >= ZeusImageArray.Length Then


            Exit Sub
        End If
        If ZeusImages(titem) = 0 Then


            Exit Sub
        End If

        ZeusImageArray(titem).srcY = ypos
        ZeusImageArray(titem).srcX = xpos
        ZeusImageArray(titem).srcW = W
        ZeusImageArray(titem).srcH = H


    End Sub
    ''' <summary>
    ''' Sets where and how large the image is drawn; a target size different from the source size
    ''' scales it, so a 32 by 32 source with a 64 by 64 target is drawn at double size.
    ''' </summary>
    Public Sub SetBitmapTarget(ByVal titem As Int32, ByVal xpos As Int32, ByVal ypos As Int32, ByVal W As Int32, ByVal H As Int32)
        If titem >= ZeusImageArray.Length Then


            Exit Sub
        End If
        If ZeusImages(titem) = 0 Then
            Exit Sub
        End If

        ZeusImageArray(titem).targY = ypos
        ZeusImageArray(titem).targX = xpos
        ZeusImageArray(titem).targWidth = W
        ZeusImageArray(titem).targHeight = H


    End Sub

    ''' <summary>
    ''' Gives slot myitem a blank, transparent bitmap of the given size with source and target both
    ''' covering the whole image at 0,0. The colour key and any existing slot object are kept. It
    ''' returns myitem, or 0 when myitem is negative because the function then exits with its
    ''' default value.
    ''' </summary>
    Public Function ZeusCreateBitMap(ByVal myitem As Int32, ByVal twidth As Int32, ByVal theight As Int32) As Int32
        If myitem < 0 Then
            Exit Function
        End If
        If myitem >= ZeusImageArray.Length Then
            ReDim Preserve ZeusImageArray(myitem + 10)
            ReDim Preserve ZeusImages(myitem + 10)

        End If

        If ZeusImages(myitem) = 0 Then
            ZeusImages(myitem) = 1
            ZeusImageArray(myitem) = New ZeusImage
        End If
        ' A slot that already holds an image has its Graphics and bitmap released before being
        ' replaced.
        If ZeusImageArray(myitem).imageloaded = 1 Then
            If ZeusImageArray(myitem).img Is Nothing Then
            Else
                ZeusImageArray(myitem).tg.Dispose()
                ZeusImageArray(myitem).img.Dispose()
            End If
        End If
        ' The Graphics is made after the bitmap so later drawing calls with this slot paint into
        ' the new image.
        ZeusImageArray(myitem).img = New Bitmap(twidth, theight)
        ZeusImageArray(myitem).tg = Graphics.FromImage(ZeusImageArray(myitem).img)
        ZeusImageArray(myitem).srcY = 0
        ZeusImageArray(myitem).srcX = 0
        ZeusImageArray(myitem).srcW = ZeusImageArray(myitem).img.Width
        ZeusImageArray(myitem).srcH = ZeusImageArray(myitem).img.Height
        ZeusImageArray(myitem).targX = 0
        ZeusImageArray(myitem).targY = 0
        ZeusImageArray(myitem).targHeight = ZeusImageArray(myitem).srcH
        ZeusImageArray(myitem).targWidth = ZeusImageArray(myitem).srcW
        ZeusImageArray(myitem).imageloaded = 1
        ZeusCreateBitMap = myitem
    End Function

    ''' <summary>
    ''' Loads the file, then overwrites the whole-image source size that LoadBitmap set with the
    ''' given source and target rectangles. If the load fails the slot stays created with
    ''' imageloaded 0, so DrawBitmap skips it. It returns myitem, or 0 for a negative slot.
    ''' </summary>
    Public Function ZeusAddBitmap(ByVal myitem As Int32, ByVal targX As Int32, ByVal targY As Int32, ByVal targW As Int32, ByVal targH As Int32, ByVal srcX As Int32, ByVal srcY As Int32, ByVal srcW As Int32, ByVal srcH As Int32, ByVal myfile As String) As Int32
        If myitem < 0 Then
            Exit Function
        End If
        If myitem >= ZeusImageArray.Length Then
            ReDim Preserve ZeusImageArray(myitem + 10)
            ReDim Preserve ZeusImages(myitem + 10)

        End If

        If ZeusImages(myitem) = 0 Then
            ZeusImages(myitem) = 1
            ZeusImageArray(myitem) = New ZeusImage
        End If

        ZeusImageArray(myitem).LoadBitmap(myfile)
        ZeusImageArray(myitem).srcY = srcY
        ZeusImageArray(myitem).srcX = srcX
        ZeusImageArray(myitem).srcW = srcW
        ZeusImageArray(myitem).srcH = srcH
        ZeusImageArray(myitem).targX = targX
        ZeusImageArray(myitem).targY = targY
        ZeusImageArray(myitem).targHeight = targH
        ZeusImageArray(myitem).targWidth = targW
        ZeusImageArray(myitem).Visible = False
        ZeusAddBitmap = myitem
    End Function

    ''' <summary>
    ''' The source starts at 0,0 and keeps the size LoadBitmap set, the whole image or 0 by 0 after
    ''' a failed load, while the target rectangle is given.
    ''' </summary>
    Public Function ZeusAddBitmap(ByVal myitem As Int32, ByVal targX As Int32, ByVal targY As Int32, ByVal targW As Int32, ByVal targH As Int32, ByVal myfile As String) As Int32
        If myitem < 0 Then
            Exit Function
        End If
        If myitem >= ZeusImageArray.Length Then
            ReDim Preserve ZeusImageArray(myitem + 10)
            ReDim Preserve ZeusImages(myitem + 10)

        End If

        If ZeusImages(myitem) = 0 Then
            ZeusImages(myitem) = 1
            ZeusImageArray(myitem) = New ZeusImage
        End If

        ZeusImageArray(myitem).LoadBitmap(myfile)
        ZeusImageArray(myitem).srcY = 0
        ZeusImageArray(myitem).srcX = 0

        ZeusImageArray(myitem).targX = targX
        ZeusImageArray(myitem).targY = targY
        ZeusImageArray(myitem).targHeight = targH
        ZeusImageArray(myitem).targWidth = targW
        ZeusImageArray(myitem).Visible = False
        ZeusAddBitmap = myitem
    End Function

    ''' <summary>
    ''' Releases a slot's image but keeps the slot's flag and object, so ZeusAddBitmap or
    ''' ZeusCreateBitMap can fill it again later. Negative, out-of-range, never-created and
    ''' already-unloaded slots are ignored.
    ''' </summary>
    Public Sub ZeusDisposeBitmap(ByVal myitem As Int32)
        If myitem < 0 Then
            Exit Sub
        End If
        If myitem >= ZeusImageArray.Length Then

            Exit Sub
        End If
        If ZeusImageArray(myitem) Is Nothing Then
            Exit Sub
        End If

        If ZeusImageArray(myitem).imageloaded = 1 Then
            ZeusImageArray(myitem).imageloaded = 0

            If ZeusImageArray(myitem).img Is Nothing Then
                Exit Sub
            Else
                ZeusImageArray(myitem).img.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks every slot index; slots never created hold Nothing and are skipped by
    ''' ZeusDisposeBitmap.
    ''' </summary>
    Public Sub ZeusDisposeAllBitmaps()
        Dim tx As Int32
        For tx = 0 To ZeusImageArray.Length - 1
            ZeusDisposeBitmap(tx)
        Next tx
    End Sub
    ''' <summary>
    ''' Source and target both cover the whole loaded image at 0,0, so it is drawn unscaled; after a
    ''' failed load both become 0 by 0.
    ''' </summary>
    Public Function ZeusAddBitmap(ByVal myitem As Int32, ByVal myfile As String) As Int32
        If myitem < 0 Then
            Exit Function
        End If
        If myitem >= ZeusImageArray.Length Then
            ReDim Preserve ZeusImageArray(myitem + 10)
            ReDim Preserve ZeusImages(myitem + 10)

        End If

        If ZeusImages(myitem) = 0 Then
            ZeusImages(myitem) = 1
            ZeusImageArray(myitem) = New ZeusImage
        End If

        ZeusImageArray(myitem).LoadBitmap(myfile)
        ZeusImageArray(myitem).srcY = 0
        ZeusImageArray(myitem).srcX = 0

        ZeusImageArray(myitem).targX = 0
        ZeusImageArray(myitem).targY = 0
        ZeusImageArray(myitem).targHeight = ZeusImageArray(myitem).srcH
        ZeusImageArray(myitem).targWidth = ZeusImageArray(myitem).srcW
        ZeusImageArray(myitem).Visible = False
        ZeusAddBitmap = myitem
    End Function

    ''' <summary>
    ''' Same as the file overload, but the image comes from resource myfile in assembly myresource
    ''' through LoadBitmapResource.
    ''' </summary>
    Public Function ZeusAddBitmap(ByVal myitem As Int32, ByVal myresource As String, ByVal myfile As String) As Int32
        If myitem < 0 Then
            Exit Function
        End If
        If myitem >= ZeusImageArray.Length Then
            ReDim Preserve ZeusImageArray(myitem + 10)
            ReDim Preserve ZeusImages(myitem + 10)

        End If

        If ZeusImages(myitem) = 0 Then
            ZeusImages(myitem) = 1
            ZeusImageArray(myitem) = New ZeusImage
        End If

        ZeusImageArray(myitem).LoadBitmapResource(myresource, myfile)
        ZeusImageArray(myitem).srcY = 0
        ZeusImageArray(myitem).srcX = 0

        ZeusImageArray(myitem).targX = 0
        ZeusImageArray(myitem).targY = 0
        ZeusImageArray(myitem).targHeight = ZeusImageArray(myitem).srcH
        ZeusImageArray(myitem).targWidth = ZeusImageArray(myitem).srcW
        ZeusImageArray(myitem).Visible = False
        ZeusAddBitmap = myitem
    End Function


    ''' <summary>
    ''' Moves the image's target to xpos, ypos for this and later draws, keeps the target size, and
    ''' draws the source rectangle scaled into the target through ia so the colour key applies. A
    ''' source 32 wide with a target 64 wide is drawn at double width. For an unloaded slot nothing
    ''' is drawn, but the position is still stored.
    ''' </summary>
    Public Sub DrawBitmap(ByVal Index As Int32, ByVal xpos As Int32, ByVal ypos As Int32)
        If Index >= ZeusImageArray.Length Then

            Exit Sub
        End If
        If ZeusImages(Index) = 0 Then

            Exit Sub
        End If
        ZeusImageArray(Index).targrect.X = xpos
        ZeusImageArray(Index).targrect.Y = ypos
        If ZeusImageArray(Index).imageloaded = 0 Then


        Else
            bmg.DrawImage(ZeusImageArray(Index).img, ZeusImageArray(Index).targrect, _
                        ZeusImageArray(Index).srcX, ZeusImageArray(Index).srcY, _
                        ZeusImageArray(Index).srcW, ZeusImageArray(Index).srcH, _
                        GraphicsUnit.Pixel, ZeusImageArray(Index).ia)

            If mAutoUpdate = 1 Then Invalidate()

        End If
    End Sub

    ''' <summary>
    ''' Index is the image being drawn and timg the image drawn into; the target position of Index
    ''' is updated as in the canvas overload.
    ''' </summary>
    Public Sub DrawBitmap(ByVal timg As Int32, ByVal Index As Int32, ByVal xpos As Int32, ByVal ypos As Int32)
        If Index >= ZeusImageArray.Length Then

            Exit Sub
        End If
        If ZeusImages(Index) = 0 Then

            Exit Sub
        End If
        ZeusImageArray(Index).targrect.X = xpos
        ZeusImageArray(Index).targrect.Y = ypos
        If ZeusImageArray(Index).imageloaded = 0 Then


        Else
            ZeusImageArray(timg).tg.DrawImage(ZeusImageArray(Index).img, ZeusImageArray(Index).targrect, _
                        ZeusImageArray(Index).srcX, ZeusImageArray(Index).srcY, _
                        ZeusImageArray(Index).srcW, ZeusImageArray(Index).srcH, _
                        GraphicsUnit.Pixel, ZeusImageArray(Index).ia)

            If mAutoUpdate = 1 Then Invalidate()

        End If
    End Sub

    ''' <summary>
    ''' Image slots follow the same rules as the polygon slots: a 1 in ZeusImages means the same
    ''' index in ZeusImageArray holds a ZeusImage.
    ''' </summary>
    Public ZeusImageArray(10) As ZeusImage
    Public ZeusImages(10) As Int32

    ''' <summary>
    ''' Canvas size, used by every fill of the whole canvas.
    ''' </summary>
    Public sizex, sizey As Int32

    ''' <summary>
    ''' Text colour brush for DrawText and DrawText2; BGBrush clears the canvas and backs DrawText,
    ''' penBrush fills rectangles and ellipses.
    ''' </summary>
    Dim BrushText As SolidBrush

    Dim BGBrush As SolidBrush
    Dim penBrush As SolidBrush
    ''' <summary>
    ''' Mouse counters count presses, releases and moves since their last read and stop at 1000000
    ''' instead of wrapping. tMX and tMY keep the last press position and tMMX and tMMY the position
    ''' of the latest mouse event of any kind.
    ''' </summary>
    Public tMDownFlag As Int32 = 0
    Public tMUpFlag As Int32 = 0
    Public tMMoveFlag As Int32 = 0
    Public tMX As Int32 = 0
    Public tMY As Int32 = 0
    Public tMMX As Int32 = 0
    Public tMMY As Int32 = 0
    Public tMUX As Int32 = 0
    Public tMUY As Int32 = 0

    ''' <summary>
    ''' Text box settings, read only when a text box slot is first created, so changing them affects
    ''' later text boxes only.
    ''' </summary>
    Public tWordWrap As Boolean = False
    Public tMultiLine As Boolean = True
    Public tAlign As HorizontalAlignment = HorizontalAlignment.Left
    ''' <summary>
    ''' These defaults are restored by Reset.
    ''' </summary>
    Public tAlignL As ContentAlignment = ContentAlignment.TopLeft
    Public tScroll As ScrollBars = ScrollBars.None
    ''' <summary>
    ''' tg draws on the control itself; bm is the canvas, made at the same 240 by 268 size the
    ''' constructor gives the control, and bmg draws into bm.
    ''' </summary>
    Dim tg As Graphics
    Dim bm As New Bitmap(240, 268)
    ''' <summary>
    ''' Font for drawn and measured text and for new labels, text boxes and buttons; it is separate
    ''' from the control's own Font property.
    ''' </summary>
    Public curfont As Font
    Public bmg As Graphics

    Private mFormBGColor As New Color
    Private mFormTextColor As New Color
    Private mFormPenColor As New Color
    Private mFormBrushColor As New Color

    ''' <summary>
    ''' At 1 each drawing call requests a repaint; any other value leaves the screen unchanged until
    ''' BlitScreen or the next paint.
    ''' </summary>
    Private mAutoUpdate As Integer = 1


    ''' <summary>
    ''' Sets up the control at 240 by 268, matching the canvas bitmap made by the field initializer,
    ''' with black pen, brush and text and a white background.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Location = New Point(0, 0)
        Size = New Size(240, 268)
        sizex = 240
        sizey = 268
        BackColor = Color.White

        tg = CreateGraphics()
        Font = New Font(FontFamily.GenericMonospace, 9, FontStyle.Regular)
        curfont = New Font(FontFamily.GenericMonospace, 9, FontStyle.Regular)
        BrushText = New SolidBrush(Color.Black)
        BGBrush = New SolidBrush(Color.White)
        penBrush = New SolidBrush(Color.Black)
        mFormBGColor = Color.White
        mFormPenColor = Color.Black
        mFormBrushColor = Color.Black
        penRect = New Pen(Color.Black)

        ' bm already exists here because field initializers run before the constructor body;
        ' filling it white makes the first paint show a white canvas.
        bmg = Drawing.Graphics.FromImage(bm)

        bmg.FillRectangle(BGBrush, 0, 0, sizex, sizey)

    End Sub

    ''' <summary>
    ''' Counts one press and stores its position. The counter stops at 1000000 so repeated unread
    ''' presses cannot overflow it.
    ''' </summary>
    Public Sub IncMouse(ByVal tx As Int32, ByVal ty As Int32)
        tMDownFlag = tMDownFlag + 1
        If tMDownFlag > 1000000 Then
            tMDownFlag = 1000000
        End If
        tMX = tx
        tMY = ty
    End Sub

    Public Property MX() As Int32
        Get
            MX = tMX
        End Get
        Set(ByVal Value As Int32)
            tMX = Value
        End Set
    End Property
    Public Property MY() As Int32
        Get
            MY = tMY
        End Get
        Set(ByVal Value As Int32)
            tMY = Value
        End Set
    End Property

    Public Property MMX() As Int32
        Get
            MMX = tMMX
        End Get
        Set(ByVal Value As Int32)
            tMMX = Value
        End Set
    End Property
    Public Property MMY() As Int32
        Get
            MMY = tMMY
        End Get
        Set(ByVal Value As Int32)
            tMMY = Value
        End Set
    End Property


    ''' <summary>
    ''' Reading returns the presses since the last read and resets the count to 0. Three clicks
    ''' between two polls give 3 on the first read and 0 on an immediate second read, so a caller
    ''' should read it once per loop.
    ''' </summary>
    Public Property MDownFlag() As Int32
        Get
            Dim tint As Int32
            tint = tMDownFlag
            tMDownFlag = 0
            Return tint

        End Get
        Set(ByVal Value As Int32)

            tMDownFlag = Value

        End Set
    End Property

    ''' <summary>
    ''' Read-and-clear count of button releases, in the same way as MDownFlag.
    ''' </summary>
    Public Property MUpFlag() As Int32
        Get

            Dim tint As Int32
            tint = tMUpFlag
            tMUpFlag = 0
            Return tint
        End Get
        Set(ByVal Value As Int32)

            tMUpFlag = Value

        End Set
    End Property
    ''' <summary>
    ''' Read-and-clear count of mouse moves; presses add to it as well.
    ''' </summary>
    Public Property MMoveFlag() As Int32
        Get

            Dim tint As Int32
            tint = tMMoveFlag
            tMMoveFlag = 0
            Return tint
        End Get
        Set(ByVal Value As Int32)

            tMMoveFlag = Value

        End Set
    End Property
    ''' <summary>
    ''' Restores the default colours, text box settings and automatic repaint and clears the canvas.
    ''' Slots, their images and child controls stay as they are. No repaint is requested, so the
    ''' cleared canvas appears on the next paint.
    ''' </summary>
    Public Sub Reset()
        mAutoUpdate = 1
        BrushText.Color = Color.Black
        BGBrush.Color = Color.White
        penBrush.Color = Color.Black
        mFormBGColor = Color.White
        mFormPenColor = Color.Black
        mFormBrushColor = Color.Black
        penRect.Color = Color.Black
        mFormTextColor = Color.Black

        tWordWrap = False
        tMultiLine = True
        tAlign = HorizontalAlignment.Left
        tAlignL = ContentAlignment.TopLeft
        tScroll = ScrollBars.None
        ' BGBrush was set to white above, so this clears to white whatever the background colour
        ' was before.
        bmg.FillRectangle(BGBrush, 0, 0, sizex, sizey)
        ' Changes the control's Font; curfont, used for drawing and new controls, stays as it was.
        Font = New Font(FontFamily.GenericMonospace, 8.25, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Set to any value other than 1 to draw many items without repaints, then call BlitScreen once
    ''' to show them.
    ''' </summary>
    Public Property UpdateAuto() As Integer
        Get
            UpdateAuto = mAutoUpdate
        End Get
        Set(ByVal Value As Integer)
            mAutoUpdate = Value
        End Set
    End Property
    ''' <summary>
    ''' Clears the canvas to the background colour; child controls are not affected.
    ''' </summary>
    Public Sub cls()
        bmg.FillRectangle(BGBrush, 0, 0, sizex, sizey)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Copies the whole canvas onto the control at once through tg without waiting for a paint,
    ''' which shows drawing done while automatic repaint is off.
    ''' </summary>
    Public Sub BlitScreen()
        tg.DrawImage(bm, 0, 0)
    End Sub

    Public Sub BlitScreen(ByVal xpos As Int32, ByVal ypos As Int32, ByVal width As Int32, ByVal height As Int32)
    End Sub
    ''' <summary>
    ''' Outline colour for Rectangle, Line and Ellipse, kept both in the field and in penRect.
    ''' </summary>
    Public Property FormPenColor() As Color
        Get
            Return mFormPenColor
        End Get

        Set(ByVal Value As Color)
            mFormPenColor = Value
            penRect.Color = Value
        End Set
    End Property

    ''' <summary>
    ''' Fill colour for FillRectangle and FillEllipse, kept in penBrush.
    ''' </summary>
    Public Property FormBrushColor() As Color
        Get
            Return mFormBrushColor

        End Get
        Set(ByVal Value As Color)
            mFormBrushColor = Value
            penBrush.Color = Value
        End Set
    End Property
    ''' <summary>
    ''' Background colour used by cls, SetRes and the box behind DrawText, and read for new control
    ''' backgrounds.
    ''' </summary>
    Public Property FormBGColor() As Color
        Get
            Return mFormBGColor

        End Get
        Set(ByVal Value As Color)
            mFormBGColor = Value
            BGBrush.Color = Value
        End Set
    End Property
    ''' <summary>
    ''' Colour for drawn text, kept in BrushText.
    ''' </summary>
    Public Property FormTextColor() As Color
        Get
            Return mFormTextColor

        End Get
        Set(ByVal Value As Color)
            mFormTextColor = Value
            BrushText.Color = Value
        End Set
    End Property


    ''' <summary>
    ''' Each paint copies the whole canvas to the control at 0,0 through tg, whatever part was
    ''' invalidated.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        tg.DrawImage(bm, 0, 0)
    End Sub


    Dim penRect As Pen

    ''' <summary>
    ''' Outline with the form pen; the outline spans width+1 pixels, so 10,10,20,20 runs from 10 to
    ''' 30 on each axis.
    ''' </summary>
    Public Sub Rectangle(ByVal xpos As Int32, ByVal ypos As Int32, ByVal twidth As Int32, ByVal theight As Int32)
        bmg.DrawRectangle(penRect, xpos, ypos, twidth, theight)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Same outline drawn into image slot timg, which must have been created or loaded so its
    ''' Graphics exists.
    ''' </summary>
    Public Sub Rectangle(ByVal timg As Int32, ByVal xpos As Int32, ByVal ypos As Int32, ByVal twidth As Int32, ByVal theight As Int32)
        ZeusImageArray(timg).tg.DrawRectangle(penRect, xpos, ypos, twidth, theight)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub

    ''' <summary>
    ''' Filled with the form brush set by FormBrushColor, not the background brush.
    ''' </summary>
    Public Sub FillRectangle(ByVal xpos As Int32, ByVal ypos As Int32, ByVal twidth As Int32, ByVal theight As Int32)
        bmg.FillRectangle(penBrush, xpos, ypos, twidth, theight)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Filled rectangle drawn into image slot timg.
    ''' </summary>
    Public Sub FillRectangle(ByVal timg As Int32, ByVal xpos As Int32, ByVal ypos As Int32, ByVal twidth As Int32, ByVal theight As Int32)
        ZeusImageArray(timg).tg.FillRectangle(penBrush, xpos, ypos, twidth, theight)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Line from xpos,ypos to xend,yend with the form pen.
    ''' </summary>
    Public Sub Line(ByVal xpos As Int32, ByVal ypos As Int32, ByVal xend As Int32, ByVal yend As Int32)
        bmg.DrawLine(penRect, xpos, ypos, xend, yend)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Line drawn into image slot timg.
    ''' </summary>
    Public Sub Line(ByVal timg As Int32, ByVal xpos As Int32, ByVal ypos As Int32, ByVal xend As Int32, ByVal yend As Int32)
        ZeusImageArray(timg).tg.DrawLine(penRect, xpos, ypos, xend, yend)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub

    ''' <summary>
    ''' Outline of the ellipse inside the given bounding rectangle.
    ''' </summary>
    Public Sub Ellipse(ByVal xpos As Int32, ByVal ypos As Int32, ByVal twidth As Int32, ByVal theight As Int32)
        bmg.DrawEllipse(penRect, xpos, ypos, twidth, theight)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Ellipse outline drawn into image slot timg.
    ''' </summary>
    Public Sub Ellipse(ByVal timg As Int32, ByVal xpos As Int32, ByVal ypos As Int32, ByVal twidth As Int32, ByVal theight As Int32)
        ZeusImageArray(timg).tg.DrawEllipse(penRect, xpos, ypos, twidth, theight)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub

    ''' <summary>
    ''' Filled ellipse with the form brush.
    ''' </summary>
    Public Sub FillEllipse(ByVal xpos As Int32, ByVal ypos As Int32, ByVal twidth As Int32, ByVal theight As Int32)
        bmg.FillEllipse(penBrush, xpos, ypos, twidth, theight)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' Filled ellipse drawn into image slot timg.
    ''' </summary>
    Public Sub FillEllipse(ByVal timg As Int32, ByVal xpos As Int32, ByVal ypos As Int32, ByVal twidth As Int32, ByVal theight As Int32)
        ZeusImageArray(timg).tg.FillEllipse(penBrush, xpos, ypos, twidth, theight)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub


    ''' <summary>
    ''' Measures the text with curfont, fills a background box one pixel larger than the measured
    ''' size, then draws the text, so a changing value drawn at the same spot erases the old one. A
    ''' measured 52.4 by 13.6 gives a box of CInt(53.4)=53 by CInt(14.6)=15.
    ''' </summary>
    Public Sub DrawText(ByVal wintext As String, ByVal winxpos As Int32, ByVal winypos As Int32)
        Dim textsize As New SizeF
        textsize = bmg.MeasureString(wintext, curfont)

        bmg.FillRectangle(BGBrush, winxpos, winypos, CInt(textsize.Width + 1), CInt(textsize.Height + 1))
        bmg.DrawString(wintext, curfont, BrushText, winxpos, winypos)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub

    ''' <summary>
    ''' Fills the whole image with an opaque colour; the temporary brush is released after use.
    ''' Components outside 0 to 255 make Color.FromArgb throw.
    ''' </summary>
    Public Sub BitmapFill(ByVal timg As Int32, ByVal rc As Int32, ByVal gc As Int32, ByVal bc As Int32)
        Dim tb As New SolidBrush(Color.FromArgb(rc, gc, bc))
        ZeusImageArray(timg).tg.FillRectangle(tb, 0, 0, ZeusImageArray(timg).img.Width, ZeusImageArray(timg).img.Height)
        tb.Dispose()
        If mAutoUpdate = 1 Then Invalidate()
    End Sub
    ''' <summary>
    ''' A timg of -1 saves the canvas; any other value saves that image slot's bitmap to the path
    ''' tfil through BitmapSaver.
    ''' </summary>
    Public Sub SaveBitMap(ByVal timg As Int32, ByVal tfil As String, ByVal ttype As Int32)

        Dim bsave As New BitmapSaver

        If timg = -1 Then
            bsave.SaveBitmapToFile(bm, tfil)
        Else
            bsave.SaveBitmapToFile(ZeusImageArray(timg).img, tfil)
        End If

    End Sub

    ''' <summary>
    ''' Width measured with curfont on the canvas Graphics, the same way DrawText sizes its box;
    ''' CInt rounds to the nearest whole number.
    ''' </summary>
    Public Function GetTextWidth(ByVal ttstr As String) As Integer
        Dim textsize As New SizeF
        textsize = bmg.MeasureString(ttstr, curfont)

        GetTextWidth = CInt(textsize.Width)
    End Function

    ''' <summary>
    ''' Height measured the same way as GetTextWidth.
    ''' </summary>
    Public Function GetTextHeight(ByVal ttstr As String) As Integer
        Dim textsize As New SizeF
        textsize = bmg.MeasureString(ttstr, curfont)

        GetTextHeight = CInt(textsize.Height)
    End Function

    ''' <summary>
    ''' Draws text into image slot timg with no background box, so existing pixels show around the
    ''' letters.
    ''' </summary>
    Public Sub DrawText2(ByVal timg As Int32, ByVal wintext As String, ByVal winxpos As Int32, ByVal winypos As Int32)
        ZeusImageArray(timg).tg.DrawString(wintext, curfont, BrushText, winxpos, winypos)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub


    ''' <summary>
    ''' Draws text on the canvas without clearing behind it, unlike DrawText.
    ''' </summary>
    Public Sub DrawText2(ByVal wintext As String, ByVal winxpos As Int32, ByVal winypos As Int32)

        bmg.DrawString(wintext, curfont, BrushText, winxpos, winypos)
        If mAutoUpdate = 1 Then Invalidate()
    End Sub



    ''' <summary>
    ''' Child control slots; a 1 in the Int32 array means the matching control has been created and
    ''' added to this control.
    ''' </summary>
    Public ZeusButtonArray(10) As ZeusButton
    Public ZeusButtons(10) As Int32

    Public ZeusTextBoxArray(10) As TextBox
    Public ZeusTextBoxes(10) As Int32

    Public ZeusLabelArray(10) As Label
    Public ZeusLabels(10) As Int32

    ''' <summary>
    ''' Creates and updates a label through one call. The first call for a slot creates it, adds it
    ''' as a child and styles it. After that myheight chooses the action: -20 hides, -21 shows;
    ''' otherwise left, top and width change unless -1, height changes only when 0 or more, and text
    ''' is replaced unless Chr(0), or appended when myheight is -3. ZeusAddLabel(2,-1,-1,-1,-3,"!")
    ''' appends "!" to label 2 without moving it.
    ''' </summary>
    Public Sub ZeusAddLabel(ByVal myitem As Int32, ByVal myleft As Int32, ByVal mytop As Int32, ByVal mywidth As Int32, ByVal myheight As Int32, ByVal mytext As String)
        If myitem < 0 Then
            Exit Sub
        End If
        If myitem >= ZeusLabelArray.Length Then
            ReDim Preserve ZeusLabelArray(myitem + 10)
            ReDim Preserve ZeusLabels(myitem + 10)
        End If

        If ZeusLabels(myitem) = 0 Then
            ZeusLabels(myitem) = 1

            ZeusLabelArray(myitem) = New Windows.Forms.Label
            ' The label stays hidden while it is added and styled, and is shown only at the end
            ' with its final settings.
            ZeusLabelArray(myitem).Visible = False

            Controls.Add(ZeusLabelArray(myitem))

            ZeusLabelArray(myitem).BringToFront()
            ZeusLabelArray(myitem).Font = Engine.ZWinForm.curfont
            ZeusLabelArray(myitem).BackColor = Engine.ZWinForm.FormBGColor
            ZeusLabelArray(myitem).ForeColor = Engine.ZWinForm.FormTextColor
            ZeusLabelArray(myitem).TextAlign = tAlignL
            ZeusLabelArray(myitem).Visible = True
        End If

        If myheight = -20 Then
            ZeusLabelArray(myitem).Visible = False
        ElseIf myheight = -21 Then
            ZeusLabelArray(myitem).Visible = True

        Else
            If mytop <> -1 Then
                ZeusLabelArray(myitem).Top = mytop
            End If
            If myleft <> -1 Then
                ZeusLabelArray(myitem).Left = myleft
            End If
            If mywidth <> -1 Then
                ZeusLabelArray(myitem).Width = mywidth
            End If

            If myheight > -1 Then
                ZeusLabelArray(myitem).Height = myheight
            End If
            If myheight = -3 Then
                ' Chr(0) means leave the text unchanged, since an empty string would clear it.
                If mytext <> Chr(0) Then
                    ZeusLabelArray(myitem).Text = ZeusLabelArray(myitem).Text & mytext
                End If
            Else
                If mytext <> Chr(0) Then

                    ZeusLabelArray(myitem).Text = mytext


                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like ZeusAddLabel with more actions in myheight: -10 disables, -11 enables, -20 hides,
    ''' -21 shows, -31 gives focus. -2 replaces the current selection, or inserts at the caret,
    ''' through SelectedText, and -3 appends. For both, the position and size stay unchanged unless
    ''' given.
    ''' </summary>
    Public Sub ZeusAddTextBox(ByVal myitem As Int32, ByVal myleft As Int32, ByVal mytop As Int32, ByVal mywidth As Int32, ByVal myheight As Int32, ByVal mytext As String)
        If myitem < 0 Then
            Exit Sub
        End If
        If myitem >= ZeusTextBoxArray.Length Then
            ReDim Preserve ZeusTextBoxArray(myitem + 10)
            ReDim Preserve ZeusTextBoxes(myitem + 10)
        End If

        If ZeusTextBoxes(myitem) = 0 Then
            ZeusTextBoxes(myitem) = 1

            ZeusTextBoxArray(myitem) = New Windows.Forms.TextBox
            ZeusTextBoxArray(myitem).Visible = False

            Controls.Add(ZeusTextBoxArray(myitem))

            ZeusTextBoxArray(myitem).BringToFront()
            ZeusTextBoxArray(myitem).Font = Engine.ZWinForm.curfont
            ZeusTextBoxArray(myitem).BackColor = Engine.ZWinForm.FormBGColor
            ZeusTextBoxArray(myitem).ForeColor = Engine.ZWinForm.FormTextColor
            ' These come from the text box settings fields at creation time only; later calls
            ' never reapply them.
            ZeusTextBoxArray(myitem).Multiline = tMultiLine
            ZeusTextBoxArray(myitem).WordWrap = tWordWrap
            ZeusTextBoxArray(myitem).ScrollBars = tScroll
            ZeusTextBoxArray(myitem).TextAlign = tAlign
            ZeusTextBoxArray(myitem).Visible = True
        End If
        If myheight = -10 Then
            ZeusTextBoxArray(myitem).Enabled = False
        ElseIf myheight = -11 Then
            ZeusTextBoxArray(myitem).Enabled = True
        ElseIf myheight = -20 Then
            ZeusTextBoxArray(myitem).Visible = False
        ElseIf myheight = -21 Then
            ZeusTextBoxArray(myitem).Visible = True
        ElseIf myheight = -31 Then
            ZeusTextBoxArray(myitem).Focus()

        Else
            If mytop <> -1 Then
                ZeusTextBoxArray(myitem).Top = mytop
            End If
            If myleft <> -1 Then
                ZeusTextBoxArray(myitem).Left = myleft
            End If
            If mywidth <> -1 Then
                ZeusTextBoxArray(myitem).Width = mywidth
            End If

            If myheight > -1 Then
                ZeusTextBoxArray(myitem).Height = myheight
            End If
            If myheight = -2 Or myheight = -3 Then
                If mytext <> Chr(0) Then
                    If myheight = -2 Then
                        ZeusTextBoxArray(myitem).SelectedText = mytext
                    Else
                        ZeusTextBoxArray(myitem).Text = ZeusTextBoxArray(myitem).Text & mytext
                    End If

                End If
            Else
                If mytext <> Chr(0) Then

                    ZeusTextBoxArray(myitem).Text = mytext


                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Works like ZeusAddTextBox with the same -10, -11, -20, -21 and -31 actions, but text is
    ''' always replaced unless Chr(0). A myheight of -2 or -3 leaves the height unchanged and
    ''' replaces the text. The font comes from this control's curfont and the colours from
    ''' Engine.ZWinForm.
    ''' </summary>
    Public Sub ZeusAddButton(ByVal myitem As Int32, ByVal myleft As Int32, ByVal mytop As Int32, ByVal mywidth As Int32, ByVal myheight As Int32, ByVal mytext As String)
        If myitem < 0 Then
            Exit Sub
        End If
        If myitem >= ZeusButtonArray.Length Then
            ReDim Preserve ZeusButtonArray(myitem + 10)
            ReDim Preserve ZeusButtons(myitem + 10)
        End If


        If ZeusButtons(myitem) = 0 Then
            ZeusButtons(myitem) = 1
            ZeusButtonArray(myitem) = New ZeusButton
            ZeusButtonArray(myitem).Visible = False
            Controls.Add(ZeusButtonArray(myitem))
            ZeusButtonArray(myitem).BringToFront()
            ZeusButtonArray(myitem).Font = curfont
            ZeusButtonArray(myitem).BackColor = Engine.ZWinForm.FormBGColor
            ZeusButtonArray(myitem).ForeColor = Engine.ZWinForm.FormTextColor
            ZeusButtonArray(myitem).Visible = True
        End If

        If myheight = -10 Then
            ZeusButtonArray(myitem).Enabled = False
        ElseIf myheight = -11 Then
            ZeusButtonArray(myitem).Enabled = True
        ElseIf myheight = -20 Then
            ZeusButtonArray(myitem).Visible = False
        ElseIf myheight = -21 Then
            ZeusButtonArray(myitem).Visible = True
        ElseIf myheight = -31 Then
            ZeusButtonArray(myitem).Focus()

        Else
            If mytop <> -1 Then
                ZeusButtonArray(myitem).Top = mytop
            End If
            If myleft <> -1 Then
                ZeusButtonArray(myitem).Left = myleft
            End If

            If mywidth <> -1 Then
                ZeusButtonArray(myitem).Width = mywidth
            End If

            If myheight > -1 Then
                ZeusButtonArray(myitem).Height = myheight
            End If

            If mytext <> Chr(0) Then

                ZeusButtonArray(myitem).Text = mytext

            End If
        End If
    End Sub


    ''' <summary>
    ''' A press counts as a press through IncMouse and also as a move, with the latest position
    ''' updated, so MMoveFlag rises on clicks too.
    ''' </summary>
    Private Sub ZeusWindow_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        IncMouse(e.X, e.Y)
        tMMX = e.X
        tMMY = e.Y
        tMMoveFlag = tMMoveFlag + 1
        If tMMoveFlag > 1000000 Then
            tMMoveFlag = 1000000
        End If
    End Sub

    ''' <summary>
    ''' Stores the pointer position and counts the move, with the count stopping at 1000000.
    ''' </summary>
    Private Sub ZeusWindow_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        tMMX = e.X
        tMMY = e.Y
        tMMoveFlag = tMMoveFlag + 1
        If tMMoveFlag > 1000000 Then
            tMMoveFlag = 1000000
        End If
    End Sub

    ''' <summary>
    ''' Stores the release position in tMMX and tMMY and counts the release, with the count stopping
    ''' at 1000000.
    ''' </summary>
    Private Sub ZeusWindow_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        tMMX = e.X
        tMMY = e.Y
        tMUpFlag = tMUpFlag + 1
        If tMUpFlag > 1000000 Then
            tMUpFlag = 1000000
        End If
    End Sub
End Class

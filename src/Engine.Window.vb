Partial Module Engine

    ''' <summary>
    ''' The drawing window statements (opcode 155). One sub-command, a form keyword number of
    ''' look_up2, is followed by its operands in the order of the ZeusForm member it calls; colors
    ''' are read as red, green, blue. Like ConsoleWrite with the console, a statement shows the
    ''' window when no console mode has been chosen.
    ''' </summary>
    Sub runwindow(ByVal curprog As EngineObj.progdef)
        Dim vinc, item, x, y, w, h As Integer
        Dim text As String

        On Error GoTo winerror
        vinc = curprog.getcodeinc
        If FormFlag = 0 Then SetForm()

        Select Case vinc
            Case 550, 554, 555 'formbutton, formlabel, formtextbox: item, left, top, width, height, text
                item = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                text = getstringvalue(curprog, 0)
                If vinc = 550 Then ZWinForm.ZeusAddButton(item, x, y, w, h, text)
                If vinc = 554 Then ZWinForm.ZeusAddLabel(item, x, y, w, h, text)
                If vinc = 555 Then ZWinForm.ZeusAddTextBox(item, x, y, w, h, text)
            Case 552 'formcls
                ZWinForm.cls()
            Case 553 'formnew
                ZWinForm.Reset()
                ZWinForm.cls()
            Case 597 'formres
                ZWinForm.SetRes(getvalue(curprog, 0), getvalue(curprog, 0))
            Case 598 'formpos
                ZWinForm.Left = getvalue(curprog, 0)
                ZWinForm.Top = getvalue(curprog, 0)
            Case 557 'formbgcolor
                ZWinForm.FormBGColor = Color.FromArgb(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 558 'formtextcolor
                ZWinForm.FormTextColor = Color.FromArgb(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 565 'formpen
                ZWinForm.FormPenColor = Color.FromArgb(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 566 'formbrush
                ZWinForm.FormBrushColor = Color.FromArgb(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 559 'formfont: name, size, style
                ZWinForm.curfont = New Font(getstringvalue(curprog, 0), getvalue(curprog, 0), CType(getvalue(curprog, 0), FontStyle))
            Case 581 'formsettings: wordwrap, multiline, align, scroll
                ZWinForm.tWordWrap = (getvalue(curprog, 0) <> 0)
                ZWinForm.tMultiLine = (getvalue(curprog, 0) <> 0)
                ZWinForm.tAlign = getvalue(curprog, 0)
                ZWinForm.tScroll = getvalue(curprog, 0)
            Case 567 'formupdateautoon
                ZWinForm.UpdateAuto = 1
            Case 568 'formupdateautooff
                ZWinForm.UpdateAuto = 0
            Case 569 'formupdate
                ZWinForm.BlitScreen()
            Case 560 To 564 'formline, formrect, formfillrect, formellipse, formfillellipse
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                Select Case vinc
                    Case 560
                        ZWinForm.Line(x, y, w, h)
                    Case 561
                        ZWinForm.Rectangle(x, y, w, h)
                    Case 562
                        ZWinForm.FillRectangle(x, y, w, h)
                    Case 563
                        ZWinForm.Ellipse(x, y, w, h)
                    Case 564
                        ZWinForm.FillEllipse(x, y, w, h)
                End Select
            Case 556 'formprint: text, x, y (over a cleared background)
                ZWinForm.DrawText(getstringvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 570 'formdrawtext: text, x, y
                ZWinForm.DrawText2(getstringvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 571 'formloadbitmap: item, file
                ZWinForm.ZeusAddBitmap(getvalue(curprog, 0), getstringvalue(curprog, 0))
            Case 613 'formloadbitmapresource: item, assembly, file
                ZWinForm.ZeusAddBitmap(getvalue(curprog, 0), getstringvalue(curprog, 0), getstringvalue(curprog, 0))
            Case 580 'formupdatebitmap: item, target x, y, width, height, file
                item = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                ZWinForm.ZeusAddBitmap(item, x, y, w, h, getstringvalue(curprog, 0))
            Case 572 'formdrawbitmap: item, x, y
                ZWinForm.DrawBitmap(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 573 'formbitmapcolor: item, red, green, blue
                ZWinForm.SetBitmapColor(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 574 'formbitmapcolorclear: item
                ZWinForm.ClearBitmapColor(getvalue(curprog, 0))
            Case 575, 576 'formbitmapsource, formbitmaptarget: item, x, y, width, height
                item = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                If vinc = 575 Then ZWinForm.SetBitmapSource(item, x, y, w, h) Else ZWinForm.SetBitmapTarget(item, x, y, w, h)
            Case 590 'formcreatebitmap: item, width, height
                ZWinForm.ZeusCreateBitMap(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 591 'formbitmapfill: item, red, green, blue
                ZWinForm.BitmapFill(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 599 'formbitmapsave: item (-1 the window), file, type
                ZWinForm.SaveBitMap(getvalue(curprog, 0), procpath(getstringvalue(curprog, 0)), getvalue(curprog, 0))
            Case 583 'bitmapdrawbitmap: target item, item, x, y
                ZWinForm.DrawBitmap(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 584 To 588 'bitmapline, bitmaprect, bitmapfillrect, bitmapellipse, bitmapfillellipse
                item = getvalue(curprog, 0)
                x = getvalue(curprog, 0)
                y = getvalue(curprog, 0)
                w = getvalue(curprog, 0)
                h = getvalue(curprog, 0)
                Select Case vinc
                    Case 584
                        ZWinForm.Line(item, x, y, w, h)
                    Case 585
                        ZWinForm.Rectangle(item, x, y, w, h)
                    Case 586
                        ZWinForm.FillRectangle(item, x, y, w, h)
                    Case 587
                        ZWinForm.Ellipse(item, x, y, w, h)
                    Case 588
                        ZWinForm.FillEllipse(item, x, y, w, h)
                End Select
            Case 589 'bitmapdrawtext: item, text, x, y
                ZWinForm.DrawText2(getvalue(curprog, 0), getstringvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 601 'formcreatepoly: item
                ZWinForm.ZeusCreatePoly(getvalue(curprog, 0))
            Case 602 'formaddpoint: item, x, y
                ZWinForm.ZeusAddPoint(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 603 'formdrawpoly: item
                ZWinForm.DrawPoly(getvalue(curprog, 0))
            Case 604 'formdrawfillpoly: item
                ZWinForm.DrawfillPoly(getvalue(curprog, 0))
            Case 605 'bitmapdrawpoly: target item, item
                ZWinForm.BitMapDrawPoly(getvalue(curprog, 0), getvalue(curprog, 0))
            Case 606 'bitmapdrawfillpoly: target item, item
                ZWinForm.BitMapDrawfillPoly(getvalue(curprog, 0), getvalue(curprog, 0))
            Case 607 'formpolypen: item, red, green, blue
                item = getvalue(curprog, 0)
                ZWinForm.PolyPenColor(item) = Color.FromArgb(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 608 'formpolybrush: item, red, green, blue
                item = getvalue(curprog, 0)
                ZWinForm.PolyBrushColor(item) = Color.FromArgb(getvalue(curprog, 0), getvalue(curprog, 0), getvalue(curprog, 0))
            Case 582 'formmenu: item 1 to 20, text
                item = getvalue(curprog, 0)
                Dim mi As MenuItem = CType(GetType(MainForm).GetProperty("MI" & item, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(ZeusWindowForm), MenuItem)
                mi.Text = getstringvalue(curprog, 0)
                If Not ZeusWindowForm.MiYourMenu.MenuItems.Contains(mi) Then ZeusWindowForm.MiYourMenu.MenuItems.Add(mi)
                ZeusMenuFlags(item) = 1
        End Select
        Exit Sub
' As in dorunsock: procerror records the error, handler mode 3 raises it again.
winerror:
        procerror(curprog)
        If progdata.lasterrorproc = 3 Then Err.Raise(Err.Number)
        Resume Next
    End Sub

End Module

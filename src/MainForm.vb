Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms

Imports System.Windows
Imports System.Windows.Forms

Imports System.ComponentModel
Imports System.Drawing
Partial Public Class MainForm

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        MI1 = New System.Windows.Forms.MenuItem
        MI2 = New System.Windows.Forms.MenuItem
        MI3 = New System.Windows.Forms.MenuItem
        MI4 = New System.Windows.Forms.MenuItem
        MI5 = New System.Windows.Forms.MenuItem
        MI6 = New System.Windows.Forms.MenuItem
        MI7 = New System.Windows.Forms.MenuItem
        MI8 = New System.Windows.Forms.MenuItem
        MI9 = New System.Windows.Forms.MenuItem
        MI10 = New System.Windows.Forms.MenuItem
        MI11 = New System.Windows.Forms.MenuItem
        MI12 = New System.Windows.Forms.MenuItem
        MI13 = New System.Windows.Forms.MenuItem
        MI14 = New System.Windows.Forms.MenuItem
        MI15 = New System.Windows.Forms.MenuItem
        MI16 = New System.Windows.Forms.MenuItem
        MI17 = New System.Windows.Forms.MenuItem
        MI18 = New System.Windows.Forms.MenuItem
        MI19 = New System.Windows.Forms.MenuItem
        MI20 = New System.Windows.Forms.MenuItem
    End Sub

#Region "Zeus Data"
    '---------------------------------------------------------------
    Public ProccessRunning As Int32 = 0
    Public helpname As String
    '---------------------------------------------------------------
#End Region

#Region "Main form code"

#Region "Main form code"
    Public Sub runie(ByVal tpath As String)
        Dim tproc As New ProcessInfo
        Dim cmd As String = "iexplore.exe"
        CreateProcess(cmd, tpath, IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, New Byte(128) {}, tproc)
    End Sub
    Declare Unicode Function GetFocus Lib "coredll.dll" () As IntPtr

    Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The help page is help\<program>.htm under apppath(), lower-cased with the _ppc and .exe
        ' suffixes dropped. For example, Game_PPC.exe gives help\game.htm.
        helpname = apppath() + "help\" + LCase(getfile(Reflection.Assembly.GetExecutingAssembly.Location)).Replace("_ppc.exe", "").Replace(".exe", "") + ".htm"
        ' An empty helpname means there is no help page, and MiInstructions then shows
        ' Engine.Vinstructions instead.
        If System.IO.File.Exists(helpname) = False Then
            helpname = ""
        End If

        ' Every close path loops over SerialIO(1) to SerialIO(5), so all five ports must exist
        ' before the form can close.
        Engine.SerialIO(1) = New SerialPort
        Engine.SerialIO(2) = New SerialPort
        Engine.SerialIO(3) = New SerialPort
        Engine.SerialIO(4) = New SerialPort
        Engine.SerialIO(5) = New SerialPort

        globaltics = GetMegaTicks(1)
        Dim hwndToRestore As IntPtr
        Dim tname As String = getfile(Reflection.Assembly.GetExecutingAssembly.Location)
        ' This name is not lower-cased, so only the exact "_PPc.exe" casing is stripped from the
        ' title. Game_PPc.exe shows as "Game".
        tname = Replace(tname, "_PPc.exe", "")
        tname = Replace(tname, ".exe", "")
        Me.Text = tname

        ' The program's window starts hidden at the top left. The console menu decides later
        ' whether it or Output is shown.
        ZWinForm = New ZeusForm
        ZWinForm.Visible = False
        Me.Controls.Add(ZWinForm)
        ZWinForm.Left = 0
        ZWinForm.Top = 0
        ZWinForm.Width = 240
        ZWinForm.Height = 268

        gi = New Input

        ' Output is the text console. It covers the same area, sits in front and stays hidden
        ' until a console mode turns it on.
        Output = New TextBox
        Me.Controls.Add(Output)
        Output.BackColor = Color.Black
        Output.ForeColor = Color.White
        Output.Left = 0
        Output.Top = 0
        Output.Width = 240
        Output.Height = 269

        Output.SelectionStart = 0
        Output.SelectionLength = 0

        Output.Font = New Font(FontFamily.GenericMonospace, 8.25, FontStyle.Bold)
        Output.Multiline = True
        Output.ScrollBars = ScrollBars.Both
        Output.WordWrap = False
        Output.Visible = False
        Output.BringToFront()
        tform = Me
        ZeusWindowForm = Me


        ' m_msg is addressed to ClipBox, the window that docopy and dopaste fill and read.
        ClipBox.Focus()
        hwndToRestore = ClipBox.Handle
        m_msg = Message.Create(hwndToRestore, 0, IntPtr.Zero, IntPtr.Zero)
        ' Starting the program from the timer lets Load finish and the form appear first.
        Timer1.Enabled = True
        tmainform = Me
    End Sub

    Private Declare Function CreateProcess Lib "coredll.Dll" (ByVal strImageName As String, _
                    ByVal strCmdLine As String, _
                    ByVal pProcessAttributes As IntPtr, _
                    ByVal pThreadAttributes As IntPtr, _
                    ByVal bInheritsHandle As Int32, _
                    ByVal dwCreationFlags As Int32, _
                    ByVal pEnvironment As IntPtr, _
                    ByVal pCurrentDir As IntPtr, _
                    ByVal bArray() As Byte, _
                    ByVal oProc As ProcessInfo) As Int32

    ''' <summary>
    ''' The fields mirror the native process information block and must keep this order. As a class
    ''' it is passed by reference, so CreateProcess fills it in.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Class ProcessInfo
        Public Process As Int32
        Public Thread As Int32
        Public ProcessID As Int32
        Public ThreadID As Int32
    End Class

    ''' <summary>
    ''' Open ports are closed before StopEngine is set and the application exits. DoEvents between
    ''' the Exit calls lets queued messages run; End then ends the program.
    ''' </summary>
    Private Sub MainForm_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim z As Int32
        ' Application.Exit raises Closing again; by then the engine is stopped and the ports closed.
        If StopEngine = 1 Then Exit Sub
        For z = 1 To 5
            If Engine.SerialIO(z).PortOpen Then
                Engine.SerialIO(z).PortOpen = False
            End If
        Next

        StopEngine = 1
        Application.DoEvents()
        Application.Exit()
        Application.DoEvents()
        Application.Exit()
        Application.DoEvents()
        Application.Exit()
        ' Under Mono the DoEvents after Application.Exit swallows the quit, so End ends the program.
        End


    End Sub

    Private Sub Unload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Unload.Click
        Dim z As Int32
        For z = 1 To 5
            If Engine.SerialIO(z).PortOpen Then
                Engine.SerialIO(z).PortOpen = False
            End If
        Next

        StopEngine = 1
        Application.DoEvents()
        Application.Exit()
        Application.DoEvents()
        Application.Exit()
        Application.DoEvents()
        Application.Exit()
        ' Under Mono the DoEvents after Application.Exit swallows the quit, so End ends the program.
        End
    End Sub

    Public Sub docopy(ByVal tdat As String)
        ' WM_COPY copies the current selection, so the text must be in ClipBox and fully selected
        ' before the message is sent.
        ClipBox.Focus()
        ClipBox.Text = tdat
        ClipBox.SelectAll()
        m_msg.Msg = WM_COPY

        MessageWindow.SendMessage(m_msg)
    End Sub

    Public Function dopaste() As String
        ' ClipBox is cleared first so that, if nothing is pasted, the result is "" and not
        ' leftover text.
        ClipBox.Text = ""
        m_msg.Msg = WM_PASTE
        MessageWindow.SendMessage(m_msg)

        ' SendMessage returns only after the paste is handled, so ClipBox already holds the
        ' clipboard text here.
        Return ClipBox.Text
    End Function
#End Region
    '====================================

    Public Const WM_CUT As Integer = &H300
    Public Const WM_COPY As Integer = &H301
    Public Const WM_PASTE As Integer = &H302
    Public Const WM_CLEAR As Integer = &H303
    Public Const WM_UNDO As Integer = &H304
    Private m_msg As Message
    '====================================

    Private Sub MiAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiAbout.Click
        Dim trslt As String
        Try
            trslt = Mid(vernumber, 1, 50)
            ' If vernumber is Nothing, Replace throws and the version line falls back to "".
            trslt = vernumber.Replace(vbCr, "").Replace(vbLf, "")

        Catch
            trslt = ""
        End Try
        ' The default rname gets the generic Zeus credit. Any other name is shown as the
        ' programmer.
        If rname = "www.zeusmaker.example" Then
            MsgBox(trslt & vbCrLf & vbCrLf & "This application was created by Zeus" & vbCrLf & vbCrLf & vbCrLf & _
            "You can find more information about Zeus and other products at" & vbCrLf & vbCrLf & _
              "www.zeusmaker.example", , " " & Me.Text)

        Else
            MsgBox(trslt & vbCrLf & vbCrLf & "Programmed by " & rname & " with Zeus", , " " & Me.Text)

        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Timer1.Tick
        ' The timer is turned off first so the program is started only once.
        Timer1.Enabled = False
        ' When loadrun returns, the host closes the ports and exits. The user program's end is the
        ' application's end.
        loadrun(EngineObj.prog)

        Dim z As Int32
        For z = 1 To 5
            If Engine.SerialIO(z).PortOpen Then
                Engine.SerialIO(z).PortOpen = False
            End If
        Next
        StopEngine = 1
        Application.DoEvents()
        Application.Exit()
        Application.DoEvents()
        gi.Dispose()
        Application.Exit()
        Application.DoEvents()
        Application.Exit()
        End
    End Sub

    Private Sub MiInstructions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiInstructions.Click
        If helpname = "" Then
            MsgBox(Engine.Vinstructions, , "Instructions")
        Else
            Try
                runie("file://" + helpname)
            Catch
                MsgBox(Engine.Vinstructions, , "Instructions")
            End Try
        End If
    End Sub

#Region "Menu indexes"
    '------------------------------------------------------
    Friend WithEvents MI1 As System.Windows.Forms.MenuItem
    Friend WithEvents MI2 As System.Windows.Forms.MenuItem
    Friend WithEvents MI3 As System.Windows.Forms.MenuItem
    Friend WithEvents MI4 As System.Windows.Forms.MenuItem
    Friend WithEvents MI5 As System.Windows.Forms.MenuItem
    Friend WithEvents MI6 As System.Windows.Forms.MenuItem
    Friend WithEvents MI7 As System.Windows.Forms.MenuItem
    Friend WithEvents MI8 As System.Windows.Forms.MenuItem
    Friend WithEvents MI9 As System.Windows.Forms.MenuItem
    Friend WithEvents MI10 As System.Windows.Forms.MenuItem
    Friend WithEvents MI11 As System.Windows.Forms.MenuItem
    Friend WithEvents MI12 As System.Windows.Forms.MenuItem
    Friend WithEvents MI13 As System.Windows.Forms.MenuItem
    Friend WithEvents MI16 As System.Windows.Forms.MenuItem
    Friend WithEvents MI17 As System.Windows.Forms.MenuItem
    Friend WithEvents MI18 As System.Windows.Forms.MenuItem
    Friend WithEvents MI19 As System.Windows.Forms.MenuItem
    Friend WithEvents MI20 As System.Windows.Forms.MenuItem
    '------------------------------------------------------
    Private Sub MI1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
       Handles MI1.Click
        ' Each MIn click adds one to MenuItems(n). The program reads these counters to find out
        ' which slot was chosen and how often.
        MenuItems(1) = MenuItems(1) + 1
    End Sub

    Private Sub MI2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI2.Click
        MenuItems(2) = MenuItems(2) + 1
    End Sub

    Private Sub MI3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI3.Click
        MenuItems(3) = MenuItems(3) + 1
    End Sub

    Private Sub MI4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI4.Click
        MenuItems(4) = MenuItems(4) + 1
    End Sub

    Private Sub MI5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI5.Click
        MenuItems(5) = MenuItems(5) + 1
    End Sub

    Private Sub MI6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI6.Click
        MenuItems(6) = MenuItems(6) + 1
    End Sub

    Private Sub MI7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI7.Click
        MenuItems(7) = MenuItems(7) + 1
    End Sub

    Private Sub MI8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI8.Click
        MenuItems(8) = MenuItems(8) + 1
    End Sub

    Private Sub MI9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI9.Click
        MenuItems(9) = MenuItems(9) + 1
    End Sub

    Private Sub MI10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI10.Click
        MenuItems(10) = MenuItems(10) + 1
    End Sub

    Private Sub MI11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI11.Click
        MenuItems(11) = MenuItems(11) + 1
    End Sub

    Private Sub MI12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI12.Click
        MenuItems(12) = MenuItems(12) + 1
    End Sub

    Private Sub MI13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI13.Click
        MenuItems(13) = MenuItems(13) + 1
    End Sub

    Private Sub MI14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI14.Click
        MenuItems(14) = MenuItems(14) + 1
    End Sub

    Private Sub MI15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI15.Click
        MenuItems(15) = MenuItems(15) + 1
    End Sub

    Private Sub MI16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI16.Click
        MenuItems(16) = MenuItems(16) + 1
    End Sub

    Private Sub MI17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI17.Click
        MenuItems(17) = MenuItems(17) + 1
    End Sub

    Private Sub MI18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI18.Click
        MenuItems(18) = MenuItems(18) + 1
    End Sub

    Private Sub MI19_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI19.Click
        MenuItems(19) = MenuItems(19) + 1
    End Sub

    Private Sub MI20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI20.Click
        MenuItems(20) = MenuItems(20) + 1
    End Sub
#End Region


#Region "Console"
    '===================================================
    Friend WithEvents MI14 As System.Windows.Forms.MenuItem
    Friend WithEvents MI15 As System.Windows.Forms.MenuItem
    '===================================================
    '--------------------------------------------------
#Region "Console"
    ''' <summary>
    ''' Full console: Output takes the whole ZWinForm.sizex by sizey area and the program window is
    ''' hidden.
    ''' </summary>
    Private Sub MiFullConsole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiFullConsole.Click
        'full console
        ConsoleFlag = 1
        FormFlag = 1


        Output.Top = 0
        Output.Height = ZWinForm.sizey
        Output.Width = ZWinForm.sizex
        ZWinForm.Visible = False
        Output.Visible = True
        Output.ScrollBars = ScrollBars.Both

    End Sub
    ''' <summary>
    ''' No console: the flags stay 1, unlike Auto Console, but only the program window is shown.
    ''' </summary>
    Private Sub MiNoConsole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiNoConsole.Click
        ConsoleFlag = 1
        FormFlag = 1

        Output.Visible = False
        Output.Top = 0
        ZWinForm.Height = ZWinForm.sizey
        ZWinForm.Visible = True
        'no console

    End Sub

    Private Sub MiMiniConsole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiMiniConsole.Click
        ConsoleFlag = 1
        FormFlag = 1
        ' Mini console: a strip 60 pixels high at the bottom of the program window. With sizey 268
        ' it starts at 208, over the window's lower part.
        Output.Top = ZWinForm.sizey - 60
        Output.Height = 60
        Output.Width = ZWinForm.sizex
        Output.Visible = True
        ZWinForm.Height = ZWinForm.sizey
        ZWinForm.Visible = True
        Output.ScrollBars = ScrollBars.Vertical
        'mini console
    End Sub

    Private Sub MiAutoConsole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiAutoConsole.Click
        ' Auto Console is the only mode that sets both flags back to 0.
        ConsoleFlag = 0
        FormFlag = 0

        Output.Visible = False
        Output.Visible = False
        Output.Top = 0
        ZWinForm.Height = ZWinForm.sizey
        ZWinForm.Visible = True


    End Sub
#End Region


#End Region
    '-----------------------------

    Private Sub MiClearConsole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MiClearConsole.Click
        Output.Text = ""
    End Sub

#End Region
End Class

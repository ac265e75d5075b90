Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Linq

''' <summary>
''' Runs scripts the way the program does: the image is written into the runtime's own exe, MainForm
''' is shown, and loadrun reads the image and runs it, as Timer1_Tick does.
''' </summary>
Public Module Harness

    Public ReadOnly Header As String() = {"menu 0", "globals 10 10 10", "owner www.zeusmaker.example"}

    Public Function RunScript(ParamArray lines() As String) As MainForm
        Return RunImage(Header.Concat(lines))
    End Function

    Public Function RunImage(ByVal lines As IEnumerable(Of String)) As MainForm
        MakeImage.WriteImage(GetType(MainForm).Assembly.Location, lines)
        Engine.StopEngine = 0
        EngineObj.prog = New EngineObj.progdef
        Engine.ConsoleFlag = 0
        Engine.FormFlag = 0
        EngineObj.progdata.lasterrorflag = 0
        EngineObj.progdata.lasterrorproc = 2
        For Each open As Form In Application.OpenForms.Cast(Of Form).ToList()
            open.Dispose()
        Next
        Dim form As New MainForm
        form.Show()
        form.Timer1.Enabled = False
        Dim unexpected As String = Nothing
        Dim watchdog As New Timer With {.Interval = 5000}
        AddHandler watchdog.Tick, Sub() If unexpected Is Nothing Then unexpected = Answer(Nothing)
        watchdog.Start()
        Engine.loadrun(EngineObj.prog)
        watchdog.Dispose()
        If unexpected IsNot Nothing Then Throw New Exception("dialog: " & unexpected)
        Return form
    End Function

    ''' <summary>
    ''' Writes the script into a copy of the runtime named name.exe and starts it in its own process.
    ''' </summary>
    Public Function StartImage(ByVal name As String, ByVal args As String, ParamArray lines() As String) As Process
        Dim runtime As String = GetType(MainForm).Assembly.Location
        Dim target As String = Path.Combine(Path.GetDirectoryName(runtime), name & ".exe")
        File.Copy(runtime, target, True)
        File.Copy(runtime & ".config", target & ".config", True)
        MakeImage.WriteImage(target, Header.Concat(lines))
        Dim started As Process = Process.Start(New ProcessStartInfo("mono", target & " " & args) With {.UseShellExecute = False, .RedirectStandardError = True})
        Threading.Thread.Sleep(4000)
        Return started
    End Function

    ''' <summary>
    ''' Clicks at x, y inside the window titled title (xdotool under Xvfb).
    ''' </summary>
    Public Sub Click(ByVal title As String, ByVal x As Integer, ByVal y As Integer)
        Dim script As String = "eval $(xdotool getwindowgeometry --shell $(xdotool search --name '^" & title & "$' | head -1)); " &
                               "xdotool mousemove $((X+" & x & ")) $((Y+" & y & ")) click 1"
        Process.Start("bash", "-c """ & script & """").WaitForExit()
        Threading.Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Runs action while a timer watches for a dialog (any form but MainForm); the dialog's caption
    ''' and text are returned, and answer closes it (by default with Cancel).
    ''' </summary>
    Public Function WithDialog(ByVal action As Action, Optional ByVal answer As Action(Of Form) = Nothing) As String
        Dim seen As String = Nothing
        Dim watch As New Timer With {.Interval = 100}
        AddHandler watch.Tick, Sub() If seen Is Nothing Then seen = Harness.Answer(answer)
        watch.Start()
        action()
        watch.Dispose()
        Return seen
    End Function

    ''' <summary>
    ''' Finds an open dialog, returns its caption and text and closes it with answer, or Nothing.
    ''' </summary>
    Private Function Answer(ByVal close As Action(Of Form)) As String
        For Each open As Form In Application.OpenForms
            If TypeOf open Is MainForm OrElse Not open.Visible Then Continue For
            Dim field = open.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim seen As String = open.Text & "|" & If(field Is Nothing, "", CStr(field.GetValue(open)))
            If close Is Nothing Then open.DialogResult = DialogResult.Cancel Else close(open)
            Return seen
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The code words of an expression that is the integer literal v, or the string literal i.
    ''' </summary>
    Public Function N(ByVal v As Integer) As String
        Return "11 " & v & " 0 0"
    End Function

    Public Function S(ByVal i As Integer) As String
        Return "5 " & i & " 0 0"
    End Function

    ''' <summary>
    ''' Runs action once, after delay milliseconds, while a script runs (its pause pumps messages).
    ''' </summary>
    Public Sub Later(ByVal delay As Integer, ByVal action As Action)
        Dim once As New Timer With {.Interval = delay}
        AddHandler once.Tick, Sub()
                                  once.Dispose()
                                  action()
                              End Sub
        once.Start()
    End Sub

    ''' <summary>
    ''' One code line from words with labels: "@name" marks the position of the next word and
    ''' "#name" stands for that position. The words are the whole code of the script.
    ''' </summary>
    Public Function Code(ByVal words As String) As String
        Dim list() As String = words.Split({" "c, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
        Dim labels As New Dictionary(Of String, Integer)
        Dim position As Integer = 0
        For Each word As String In list
            If word.StartsWith("@") Then labels(word.Substring(1)) = position Else position += 1
        Next
        Return "code " & String.Join(" ", list.Where(Function(w) Not w.StartsWith("@")).Select(Function(w) If(w.StartsWith("#"), labels(w.Substring(1)).ToString, w)))
    End Function

    Public Function ConsoleText() As String
        Return Engine.Output.Text
    End Function

End Module

' Stand-in for Microsoft.WindowsCE.Forms, the device framework's forms library, which no registry
' serves. It holds only the members this program calls: InputPanel.Enabled and
' MessageWindow.SendMessage.
Namespace Global.Microsoft.WindowsCE.Forms

    ''' <summary>
    ''' The device's soft keyboard. A desktop has a real keyboard, so only the flag is kept.
    ''' </summary>
    Public Class InputPanel
        Public Property Enabled As Boolean
    End Class

    ''' <summary>
    ''' Delivers a message to the window its handle names, as the device's SendMessage does.
    ''' </summary>
    Public Class MessageWindow
        Public Shared Function SendMessage(ByRef m As System.Windows.Forms.Message) As Integer
            Dim target As System.Windows.Forms.Control = System.Windows.Forms.Control.FromHandle(m.HWnd)
            If target Is Nothing Then Return 0
            Dim args() As Object = {m}
            GetType(System.Windows.Forms.Control).GetMethod("WndProc", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(target, args)
            m = CType(args(0), System.Windows.Forms.Message)
            Return m.Result.ToInt32
        End Function
    End Class

End Namespace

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
    ''' Delivers a message to the edit window its handle names. Mono's text boxes leave WM_COPY and
    ''' WM_PASTE to the caller, so they are carried out here as the device's edit control does them:
    ''' the selection goes to the clipboard, or the clipboard's text replaces the selection.
    ''' </summary>
    Public Class MessageWindow
        Public Shared Function SendMessage(ByRef m As System.Windows.Forms.Message) As Integer
            Dim box As System.Windows.Forms.TextBoxBase = TryCast(System.Windows.Forms.Control.FromHandle(m.HWnd), System.Windows.Forms.TextBoxBase)
            If box Is Nothing Then Return 0
            Select Case m.Msg
                Case &H301
                    box.Copy()
                Case &H302
                    box.Paste()
            End Select
            Return 0
        End Function
    End Class

End Namespace

''' <summary>
''' Follows the keys a script registered while the program's window has focus. GetKeyState gives 0
''' for a key not pressed, 1 for a key pressed and released since the last read, 2 for a key held
''' down and 3 for a key held down that was pressed since the last read; a read clears the 1.
''' </summary>
Public Class Input
    Implements IMessageFilter, IDisposable

    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    Private keystates(255) As Integer
    Private registered(255) As Boolean

    Public Sub New()
        Application.AddMessageFilter(Me)
    End Sub

    Public Sub KeyReg(ByVal vkey As Integer)
        registered(vkey And &HFF) = True
    End Sub

    Public Sub KeyUnReg(ByVal vkey As Integer)
        registered(vkey And &HFF) = False
        keystates(vkey And &HFF) = 0
    End Sub

    Public Function GetKeyState(ByVal vkey As Integer) As Integer
        GetKeyState = keystates(vkey)
        keystates(vkey) = keystates(vkey) And 2
    End Function

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Dim vkey As Integer = m.WParam.ToInt32 And &HFF
        If (m.Msg = WM_KEYDOWN Or m.Msg = WM_KEYUP) AndAlso registered(vkey) Then
            If m.Msg = WM_KEYDOWN Then
                keystates(vkey) = 3
            Else
                keystates(vkey) = keystates(vkey) And 1
            End If
        End If
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Application.RemoveMessageFilter(Me)
    End Sub

End Class

Imports System

Public Class ZeusButton
    Inherits System.Windows.Forms.Button

    Public state As Int32 = 0
    Public counts As Int32 = 0
    Public ButtonIDX As Int32 = -1

    ''' <summary>
    ''' Sets Engine.AllButtons and the click count. The base call still raises Click.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        state = 1
        Try
            Engine.AllButtons = 1
            counts += 1
        Catch
        End Try
        MyBase.OnClick(e)
    End Sub

End Class

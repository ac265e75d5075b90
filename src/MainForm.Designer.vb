Imports Microsoft.WindowsCE.Forms

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents INP As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents Unload As System.Windows.Forms.MenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MiAbout As System.Windows.Forms.MenuItem
    Friend WithEvents MiInstructions As System.Windows.Forms.MenuItem
    Friend WithEvents MiYourMenu As System.Windows.Forms.MenuItem
    Friend WithEvents MiConsole As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents MiConsoleBlank As System.Windows.Forms.MenuItem
    Friend WithEvents ClipBox As System.Windows.Forms.TextBox
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MiConsole = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.MiConsoleBlank = New System.Windows.Forms.MenuItem
        Me.Unload = New System.Windows.Forms.MenuItem
        Me.MiYourMenu = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.MiAbout = New System.Windows.Forms.MenuItem
        Me.MiInstructions = New System.Windows.Forms.MenuItem
        Me.INP = New Microsoft.WindowsCE.Forms.InputPanel
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.ClipBox = New System.Windows.Forms.TextBox
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        Me.MainMenu1.MenuItems.Add(Me.MiYourMenu)
        Me.MainMenu1.MenuItems.Add(Me.MenuItem5)
        Me.MenuItem1.MenuItems.Add(Me.MiConsole)
        Me.MenuItem1.MenuItems.Add(Me.MiConsoleBlank)
        Me.MenuItem1.MenuItems.Add(Me.Unload)
        Me.MenuItem1.Text = "File"
        Me.MiConsole.MenuItems.Add(Me.MenuItem4)
        Me.MiConsole.MenuItems.Add(Me.MenuItem6)
        Me.MiConsole.MenuItems.Add(Me.MenuItem7)
        Me.MiConsole.MenuItems.Add(Me.MenuItem8)
        Me.MiConsole.MenuItems.Add(Me.MenuItem2)
        Me.MiConsole.MenuItems.Add(Me.MenuItem3)
        Me.MiConsole.Text = "Console"
        Me.MenuItem4.Text = "Full Console"
        Me.MenuItem6.Text = "No Console"
        Me.MenuItem7.Text = "Mini Console"
        Me.MenuItem8.Text = "Auto Console"
        Me.MenuItem2.Text = "-"
        Me.MenuItem3.Text = "Clear Console"
        Me.MiConsoleBlank.Text = "-"
        Me.Unload.Text = "Quit"
        Me.MiYourMenu.Text = "Menu"
        Me.MenuItem5.MenuItems.Add(Me.MiAbout)
        Me.MenuItem5.MenuItems.Add(Me.MiInstructions)
        Me.MenuItem5.Text = "Help"
        Me.MiAbout.Text = "About"
        Me.MiInstructions.Text = "Instructions"
        Me.ClipBox.Location = New System.Drawing.Point(93, 130)
        Me.ClipBox.Multiline = True
        Me.ClipBox.Size = New System.Drawing.Size(64, 32)
        Me.ClipBox.Text = ""
        Me.ClipBox.Visible = False
        Me.ClipBox.WordWrap = False
        Me.ClientSize = New System.Drawing.Size(250, 270)
        Me.Controls.Add(Me.ClipBox)
        Me.Menu = Me.MainMenu1
        Me.Text = "Pocket Zeus F1"

    End Sub

End Class

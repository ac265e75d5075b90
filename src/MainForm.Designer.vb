Imports Microsoft.WindowsCE.Forms

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents MiFile As System.Windows.Forms.MenuItem
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents INP As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents Unload As System.Windows.Forms.MenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents MiHelp As System.Windows.Forms.MenuItem
    Friend WithEvents MiAbout As System.Windows.Forms.MenuItem
    Friend WithEvents MiInstructions As System.Windows.Forms.MenuItem
    Friend WithEvents MiYourMenu As System.Windows.Forms.MenuItem
    Friend WithEvents MiConsole As System.Windows.Forms.MenuItem
    Friend WithEvents MiFullConsole As System.Windows.Forms.MenuItem
    Friend WithEvents MiNoConsole As System.Windows.Forms.MenuItem
    Friend WithEvents MiMiniConsole As System.Windows.Forms.MenuItem
    Friend WithEvents MiAutoConsole As System.Windows.Forms.MenuItem
    Friend WithEvents MiConsoleBlank As System.Windows.Forms.MenuItem
    Friend WithEvents ClipBox As System.Windows.Forms.TextBox
    Friend WithEvents MiClearConsoleBlank As System.Windows.Forms.MenuItem
    Friend WithEvents MiClearConsole As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MiFile = New System.Windows.Forms.MenuItem
        Me.MiConsole = New System.Windows.Forms.MenuItem
        Me.MiFullConsole = New System.Windows.Forms.MenuItem
        Me.MiNoConsole = New System.Windows.Forms.MenuItem
        Me.MiMiniConsole = New System.Windows.Forms.MenuItem
        Me.MiAutoConsole = New System.Windows.Forms.MenuItem
        Me.MiClearConsoleBlank = New System.Windows.Forms.MenuItem
        Me.MiClearConsole = New System.Windows.Forms.MenuItem
        Me.MiConsoleBlank = New System.Windows.Forms.MenuItem
        Me.Unload = New System.Windows.Forms.MenuItem
        Me.MiYourMenu = New System.Windows.Forms.MenuItem
        Me.MiHelp = New System.Windows.Forms.MenuItem
        Me.MiAbout = New System.Windows.Forms.MenuItem
        Me.MiInstructions = New System.Windows.Forms.MenuItem
        Me.INP = New Microsoft.WindowsCE.Forms.InputPanel
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.ClipBox = New System.Windows.Forms.TextBox
        Me.MainMenu1.MenuItems.Add(Me.MiFile)
        Me.MainMenu1.MenuItems.Add(Me.MiYourMenu)
        Me.MainMenu1.MenuItems.Add(Me.MiHelp)
        Me.MiFile.MenuItems.Add(Me.MiConsole)
        Me.MiFile.MenuItems.Add(Me.MiConsoleBlank)
        Me.MiFile.MenuItems.Add(Me.Unload)
        Me.MiFile.Text = "File"
        Me.MiConsole.MenuItems.Add(Me.MiFullConsole)
        Me.MiConsole.MenuItems.Add(Me.MiNoConsole)
        Me.MiConsole.MenuItems.Add(Me.MiMiniConsole)
        Me.MiConsole.MenuItems.Add(Me.MiAutoConsole)
        Me.MiConsole.MenuItems.Add(Me.MiClearConsoleBlank)
        Me.MiConsole.MenuItems.Add(Me.MiClearConsole)
        Me.MiConsole.Text = "Console"
        Me.MiFullConsole.Text = "Full Console"
        Me.MiNoConsole.Text = "No Console"
        Me.MiMiniConsole.Text = "Mini Console"
        Me.MiAutoConsole.Text = "Auto Console"
        Me.MiClearConsoleBlank.Text = "-"
        Me.MiClearConsole.Text = "Clear Console"
        Me.MiConsoleBlank.Text = "-"
        Me.Unload.Text = "Quit"
        Me.MiYourMenu.Text = "Menu"
        Me.MiHelp.MenuItems.Add(Me.MiAbout)
        Me.MiHelp.MenuItems.Add(Me.MiInstructions)
        Me.MiHelp.Text = "Help"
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

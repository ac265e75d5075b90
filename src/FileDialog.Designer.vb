Partial Public Class FileDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents Files As System.Windows.Forms.ListView
    Friend WithEvents ButAction As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents FName As System.Windows.Forms.TextBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents FilesMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents MSG As System.Windows.Forms.Label
    Friend WithEvents DPath As System.Windows.Forms.TextBox
    Friend WithEvents DName As System.Windows.Forms.TextBox
    Friend WithEvents ButEnter As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FileDialog))
        Me.Files = New System.Windows.Forms.ListView
        Me.FilesMenu = New System.Windows.Forms.ContextMenu
        Me.ImageList1 = New System.Windows.Forms.ImageList
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.ButAction = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.FName = New System.Windows.Forms.TextBox
        Me.MSG = New System.Windows.Forms.Label
        Me.DPath = New System.Windows.Forms.TextBox
        Me.DName = New System.Windows.Forms.TextBox
        Me.ButEnter = New System.Windows.Forms.Button
        '
        'Files
        '
        Me.Files.ContextMenu = Me.FilesMenu
        Me.Files.Enabled = CType(resources.GetObject("Files.Enabled"), Boolean)
        Me.Files.FullRowSelect = True
        Me.Files.Location = CType(resources.GetObject("Files.Location"), System.Drawing.Point)
        Me.Files.Size = CType(resources.GetObject("Files.Size"), System.Drawing.Size)
        Me.Files.SmallImageList = Me.ImageList1
        Me.Files.Text = resources.GetString("Files.Text")
        Me.Files.Visible = CType(resources.GetObject("Files.Visible"), Boolean)
        '
        'ImageList1
        '
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource3"), System.Drawing.Image))
        Me.ImageList1.ImageSize = CType(resources.GetObject("ImageList1.ImageSize"), System.Drawing.Size)
        '
        'ButAction
        '
        Me.ButAction.Enabled = CType(resources.GetObject("ButAction.Enabled"), Boolean)
        Me.ButAction.Font = CType(resources.GetObject("ButAction.Font"), System.Drawing.Font)
        Me.ButAction.Location = CType(resources.GetObject("ButAction.Location"), System.Drawing.Point)
        Me.ButAction.Size = CType(resources.GetObject("ButAction.Size"), System.Drawing.Size)
        Me.ButAction.Text = resources.GetString("ButAction.Text")
        Me.ButAction.Visible = CType(resources.GetObject("ButAction.Visible"), Boolean)
        '
        'Button1
        '
        Me.Button1.Enabled = CType(resources.GetObject("Button1.Enabled"), Boolean)
        Me.Button1.Font = CType(resources.GetObject("Button1.Font"), System.Drawing.Font)
        Me.Button1.Location = CType(resources.GetObject("Button1.Location"), System.Drawing.Point)
        Me.Button1.Size = CType(resources.GetObject("Button1.Size"), System.Drawing.Size)
        Me.Button1.Text = resources.GetString("Button1.Text")
        Me.Button1.Visible = CType(resources.GetObject("Button1.Visible"), Boolean)
        '
        'FName
        '
        Me.FName.Enabled = CType(resources.GetObject("FName.Enabled"), Boolean)
        Me.FName.Font = CType(resources.GetObject("FName.Font"), System.Drawing.Font)
        Me.FName.Location = CType(resources.GetObject("FName.Location"), System.Drawing.Point)
        Me.FName.MaxLength = CType(resources.GetObject("FName.MaxLength"), Integer)
        Me.FName.Multiline = CType(resources.GetObject("FName.Multiline"), Boolean)
        Me.FName.PasswordChar = CType(resources.GetObject("FName.PasswordChar"), Char)
        Me.FName.ScrollBars = CType(resources.GetObject("FName.ScrollBars"), System.Windows.Forms.ScrollBars)
        Me.FName.Size = CType(resources.GetObject("FName.Size"), System.Drawing.Size)
        Me.FName.Text = resources.GetString("FName.Text")
        Me.FName.TextAlign = CType(resources.GetObject("FName.TextAlign"), System.Windows.Forms.HorizontalAlignment)
        Me.FName.Visible = CType(resources.GetObject("FName.Visible"), Boolean)
        Me.FName.WordWrap = CType(resources.GetObject("FName.WordWrap"), Boolean)
        '
        'MSG
        '
        Me.MSG.Enabled = CType(resources.GetObject("MSG.Enabled"), Boolean)
        Me.MSG.Font = CType(resources.GetObject("MSG.Font"), System.Drawing.Font)
        Me.MSG.Location = CType(resources.GetObject("MSG.Location"), System.Drawing.Point)
        Me.MSG.Size = CType(resources.GetObject("MSG.Size"), System.Drawing.Size)
        Me.MSG.Text = resources.GetString("MSG.Text")
        Me.MSG.TextAlign = CType(resources.GetObject("MSG.TextAlign"), System.Drawing.ContentAlignment)
        Me.MSG.Visible = CType(resources.GetObject("MSG.Visible"), Boolean)
        '
        'DPath
        '
        Me.DPath.Enabled = CType(resources.GetObject("DPath.Enabled"), Boolean)
        Me.DPath.Font = CType(resources.GetObject("DPath.Font"), System.Drawing.Font)
        Me.DPath.Location = CType(resources.GetObject("DPath.Location"), System.Drawing.Point)
        Me.DPath.MaxLength = CType(resources.GetObject("DPath.MaxLength"), Integer)
        Me.DPath.Multiline = CType(resources.GetObject("DPath.Multiline"), Boolean)
        Me.DPath.PasswordChar = CType(resources.GetObject("DPath.PasswordChar"), Char)
        Me.DPath.ScrollBars = CType(resources.GetObject("DPath.ScrollBars"), System.Windows.Forms.ScrollBars)
        Me.DPath.Size = CType(resources.GetObject("DPath.Size"), System.Drawing.Size)
        Me.DPath.Text = resources.GetString("DPath.Text")
        Me.DPath.TextAlign = CType(resources.GetObject("DPath.TextAlign"), System.Windows.Forms.HorizontalAlignment)
        Me.DPath.Visible = CType(resources.GetObject("DPath.Visible"), Boolean)
        Me.DPath.WordWrap = CType(resources.GetObject("DPath.WordWrap"), Boolean)
        '
        'DName
        '
        Me.DName.Enabled = CType(resources.GetObject("DName.Enabled"), Boolean)
        Me.DName.Font = CType(resources.GetObject("DName.Font"), System.Drawing.Font)
        Me.DName.Location = CType(resources.GetObject("DName.Location"), System.Drawing.Point)
        Me.DName.MaxLength = CType(resources.GetObject("DName.MaxLength"), Integer)
        Me.DName.Multiline = CType(resources.GetObject("DName.Multiline"), Boolean)
        Me.DName.PasswordChar = CType(resources.GetObject("DName.PasswordChar"), Char)
        Me.DName.ScrollBars = CType(resources.GetObject("DName.ScrollBars"), System.Windows.Forms.ScrollBars)
        Me.DName.Size = CType(resources.GetObject("DName.Size"), System.Drawing.Size)
        Me.DName.Text = resources.GetString("DName.Text")
        Me.DName.TextAlign = CType(resources.GetObject("DName.TextAlign"), System.Windows.Forms.HorizontalAlignment)
        Me.DName.Visible = CType(resources.GetObject("DName.Visible"), Boolean)
        Me.DName.WordWrap = CType(resources.GetObject("DName.WordWrap"), Boolean)
        '
        'ButEnter
        '
        Me.ButEnter.Enabled = CType(resources.GetObject("ButEnter.Enabled"), Boolean)
        Me.ButEnter.Font = CType(resources.GetObject("ButEnter.Font"), System.Drawing.Font)
        Me.ButEnter.Location = CType(resources.GetObject("ButEnter.Location"), System.Drawing.Point)
        Me.ButEnter.Size = CType(resources.GetObject("ButEnter.Size"), System.Drawing.Size)
        Me.ButEnter.Text = resources.GetString("ButEnter.Text")
        Me.ButEnter.Visible = CType(resources.GetObject("ButEnter.Visible"), Boolean)
        '
        'FileDialog
        '
        Me.ClientSize = CType(resources.GetObject("$this.ClientSize"), System.Drawing.Size)
        Me.ControlBox = False
        Me.Controls.Add(Me.ButEnter)
        Me.Controls.Add(Me.DName)
        Me.Controls.Add(Me.DPath)
        Me.Controls.Add(Me.MSG)
        Me.Controls.Add(Me.FName)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ButAction)
        Me.Controls.Add(Me.Files)
        Me.Enabled = CType(resources.GetObject("$this.Enabled"), Boolean)
        Me.Font = CType(resources.GetObject("$this.Font"), System.Drawing.Font)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = CType(resources.GetObject("$this.Location"), System.Drawing.Point)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Text = resources.GetString("$this.Text")
        Me.Visible = CType(resources.GetObject("$this.Visible"), Boolean)

    End Sub

End Class

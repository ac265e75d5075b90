' Shows a modal file picker that lists the subfolders and files of one directory in a ListView and
' returns the chosen name and paths through its properties. The caller sets Path, FileName,
' DialogType, ZeusOnly and AutoFolders before showing it, and Load fills the list from Path. Each
' row carries its folder, full path and a type code in hidden columns. Selecting a row runs
' updatefiles, which copies those columns into mPath, mFullPath, mFolder and mFileName. For a
' folder it reloads the list at once or, without AutoFolders, when ButEnter is pressed. ButAction
' checks the name, in save mode joins the shown folder and the name into mFullPath, and closes
' with OK.
Partial Public Class FileDialog

    ''' <summary>
    ''' The values of DialogType: 0 opens, 1 saves.
    ''' </summary>
    Public Enum Type
        OpenFile = 0
        SaveFile = 1
    End Enum

    ''' <summary>
    ''' When True, only names containing .txt, .mac or .lib are listed, and both open and save
    ''' insist on a name in the name box.
    ''' </summary>
    Public Property ZeusOnly() As Boolean
        Get
            Return mZeusOnly
        End Get
        Set(ByVal Value As Boolean)
            mZeusOnly = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds a Type value. The setter also relabels ButAction, so it needs the controls that the
    ''' constructor creates.
    ''' </summary>
    Public Property DialogType() As Integer
        Get
            Return mDialogType
        End Get
        Set(ByVal Value As Integer)
            ' Only SaveFile gives save behaviour. Any other value is stored but acts as open.
            Select Case Value
                Case Type.OpenFile
                    mDialogType = Value
                    ButAction.Text = "Open"
                Case Type.SaveFile
                    mDialogType = Value
                    ButAction.Text = "Save"
                Case Else
                    mDialogType = Value
                    ButAction.Text = "Open"
            End Select
        End Set
    End Property
    ''' <summary>
    ''' When False, selecting a folder does not reload the list. DName and ButEnter stay shown so
    ''' the user opens the chosen folder with ButEnter, and open mode accepts a folder alone.
    ''' </summary>
    Public Property AutoFolders() As Boolean
        Get
            Return mAutoFolders
        End Get
        Set(ByVal Value As Boolean)
            mAutoFolders = Value
            If Not mAutoFolders Then
                ButEnter.Visible = True
                DName.Visible = True
            Else
                DName.Visible = False
                ButEnter.Visible = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Set by updatefiles to a selected folder's shown name, or to getfile of a selected file's
    ''' folder column.
    ''' </summary>
    Public Property Folder() As String
        Get
            Return mFolder
        End Get
        Set(ByVal Value As String)
            mFolder = Value
        End Set
    End Property
    ''' <summary>
    ''' The result path: a selected row's full path, or the shown folder joined to the name box text
    ''' in save mode and for typed names.
    ''' </summary>
    Public Property FullPath() As String
        Get
            Return mFullPath
        End Get
        Set(ByVal Value As String)
            mFullPath = Value
        End Set
    End Property
    ''' <summary>
    ''' Offered in the name box on load, then replaced by the chosen or typed name.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal Value As String)
            mFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Before showing, the folder listed first; afterwards, the folder column of the last selected
    ''' row.
    ''' </summary>
    Public Property Path() As String
        Get
            Return mPath
        End Get
        Set(ByVal Value As String)
            mPath = Value
        End Set
    End Property
    Private mFileName As String = ""
    Private mPath As String = ""
    Private mFullPath As String = ""
    Private mFolder As String = ""
    Private mDialogType As Integer = 0
    ''' <summary>
    ''' By default a folder opens as soon as it is selected, and only Zeus extensions are listed.
    ''' </summary>
    Private mAutoFolders As Boolean = True
    Private mZeusOnly As Boolean = True

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub FileDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InputPanel1.Enabled = True
        FName.Focus()
        ' The three zero-width columns hold per-row data that updatefiles reads back: SubItems(1)
        ' is the folder, (2) the full path, and (3) a type code, which is 0 for .txt/.mac/.lib, 1
        ' for .exe, 2 for other files and 3 for folders.
        Files.Columns.Add("Description", 160, HorizontalAlignment.Left)
        Files.Columns.Add("path", 0, HorizontalAlignment.Left)
        Files.Columns.Add("fullpath", 0, HorizontalAlignment.Left)
        Files.Columns.Add("type", 0, HorizontalAlignment.Left)


        Files.View = View.List
        Files.Font = New Font("Tahoma", 8.25F, FontStyle.Regular)
        Files.HeaderStyle = ColumnHeaderStyle.Clickable
        Files.FullRowSelect = True
        Files.Items.Clear()
        ' Folders are loaded first so the .. row heads the list. mPath must name an existing
        ' folder, because GetDirectories and GetFiles throw otherwise and nothing here catches it.
        loadfolders(mPath)
        loadfiles(mPath)
        DPath.Text = mPath
        ' The caller's default file name is offered in the name box.
        FName.Text = mFileName

    End Sub
    ''' <summary>
    ''' Appends one row per file in xPath without clearing the list, so callers clear it first and
    ''' call loadfolders before this.
    ''' </summary>
    Sub loadfiles(ByVal xPath As String)
        Dim ioDir As String
        Dim fileItem As New ListViewItem
        Dim myfiles() As String
        Dim Desc, dir As String

        myfiles = System.IO.Directory.GetFiles(xPath)
        If myfiles Is Nothing Then Exit Sub

        For Each ioDir In myfiles
            fileItem = New ListViewItem
            Desc = getfile(ioDir)
            dir = getdir(ioDir)
            fileItem.Text = Desc
            fileItem.SubItems.Add(dir)
            fileItem.SubItems.Add(ioDir)

            ' Extensions are matched anywhere in the lower-cased name, so Notes.TXT.bak counts as
            ' .txt. The first match wins, so a.txt.exe gets code 0.
            If mZeusOnly Then
                If InStr(LCase(Desc), ".txt") > 0 Then
                    fileItem.ImageIndex = 0
                    fileItem.SubItems.Add("0")
                    Files.Items.Add(fileItem)
                ElseIf InStr(LCase(Desc), ".mac") > 0 Then
                    fileItem.ImageIndex = 0
                    fileItem.SubItems.Add("0")
                    Files.Items.Add(fileItem)
                ElseIf InStr(LCase(Desc), ".lib") > 0 Then
                    fileItem.ImageIndex = 0
                    fileItem.SubItems.Add("0")
                    Files.Items.Add(fileItem)
                End If
            Else
                If InStr(LCase(Desc), ".txt") > 0 Then
                    fileItem.ImageIndex = 0
                    fileItem.SubItems.Add("0")
                ElseIf InStr(LCase(Desc), ".mac") > 0 Then
                    fileItem.ImageIndex = 0
                    fileItem.SubItems.Add("0")
                ElseIf InStr(LCase(Desc), ".lib") > 0 Then
                    fileItem.ImageIndex = 0
                    fileItem.SubItems.Add("0")
                ElseIf InStr(LCase(Desc), ".exe") > 0 Then
                    fileItem.ImageIndex = 1
                    fileItem.SubItems.Add("1")
                Else
                    fileItem.ImageIndex = 2
                    fileItem.SubItems.Add("2")
                End If
                Files.Items.Add(fileItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a .. row and then one row per subfolder. The .. row keeps xPath as its folder and the
    ''' parent from Remove1Path as its full path, so selecting it lists the parent.
    ''' </summary>
    Sub loadfolders(ByVal xPath As String)
        Dim fileItem As New ListViewItem
        Dim tmp, dir As String
        Dim ioDir As String
        Dim myfiles() As String

        dir = Remove1Path(xPath)
        fileItem.Text = ".."
        fileItem.SubItems.Add(xPath)
        fileItem.SubItems.Add(dir)
        fileItem.ImageIndex = 3
        fileItem.SubItems.Add("3")
        Files.Items.Add(fileItem)

        myfiles = System.IO.Directory.GetDirectories(xPath)
        If myfiles Is Nothing Then Exit Sub

        For Each ioDir In myfiles
            fileItem = New ListViewItem
            tmp = getfile(ioDir)
            dir = getdir(ioDir)
            fileItem.Text = tmp
            fileItem.SubItems.Add(dir)
            ' The trailing backslash lets ButAction append a file name straight onto DPath once
            ' this folder is listed.
            fileItem.SubItems.Add(ioDir & "\")
            fileItem.ImageIndex = 3
            fileItem.SubItems.Add("3")
            Files.Items.Add(fileItem)
        Next
    End Sub

    ''' <summary>
    ''' Returns tpath up to and including the last backslash that is not its final character, so \My
    ''' Documents\Data\ gives \My Documents\. A path with no such backslash, such as \ or an empty
    ''' string, comes back unchanged, as it does on any error.
    ''' </summary>
    Function Remove1Path(ByVal tpath As String) As String
        Dim tLen, i As Integer
        Dim tval As String

        tLen = Len(tpath)

        On Error GoTo DoneError
        For i = tLen To 1 Step -1
            tval = Mid(tpath, i, 1)
            If tval = "\" And i <> tLen Then
                Return Mid(tpath, 1, i)
            End If
        Next
DoneError:
        Return tpath

    End Function

    Public Sub updatefiles()
        ' With no selection, for example after the list is cleared, the state stays as it is.
        If Files.SelectedIndices.Count = 0 Then
            Exit Sub
        End If

        ' Type code 3 marks both subfolders and the .. row.
        If Files.Items(Files.SelectedIndices(0)).SubItems(3).Text = "3" Then
            ' its a folder
            If mDialogType = Type.OpenFile Then FName.Text = "" : mFileName = ""
            mPath = Files.Items(Files.SelectedIndices(0)).SubItems(1).Text
            mFullPath = Files.Items(Files.SelectedIndices(0)).SubItems(2).Text
            mFolder = Files.Items(Files.SelectedIndices(0)).SubItems(0).Text
            DName.Text = Files.Items(Files.SelectedIndices(0)).SubItems(0).Text
            ' Without AutoFolders the old listing stays until ButEnter reloads it from mFullPath.
            If Not mAutoFolders Then
                ButEnter.Visible = True
                Exit Sub 'dont want to load folders
            End If
            ' DoEvents lets the selection repaint before the wait cursor shows and the reload
            ' blocks.
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor
            Files.Items.Clear()
            loadfolders(mFullPath)
            loadfiles(mFullPath)
            DPath.Text = mFullPath
            Cursor.Current = Cursors.Default
            Exit Sub
        Else
            If mZeusOnly Then
                If Files.Items(Files.SelectedIndices(0)).SubItems(3).Text = "0" Then
                    ' its a file
                    FName.Text = Files.Items(Files.SelectedIndices(0)).Text
                    mFileName = Files.Items(Files.SelectedIndices(0)).Text
                    mPath = Files.Items(Files.SelectedIndices(0)).SubItems(1).Text
                    mFullPath = Files.Items(Files.SelectedIndices(0)).SubItems(2).Text
                    mFolder = getfile(mPath)
                    DName.Text = "" 'don't let them enter names
                    If Not mAutoFolders Then
                        ButEnter.Visible = False
                    End If
                Else
                    FName.Text = ""
                    mFileName = Files.Items(Files.SelectedIndices(0)).Text
                    mPath = Files.Items(Files.SelectedIndices(0)).SubItems(1).Text
                    mFullPath = Files.Items(Files.SelectedIndices(0)).SubItems(2).Text
                    mFolder = getfile(mPath)
                End If
            Else
                FName.Text = Files.Items(Files.SelectedIndices(0)).Text
                mFileName = Files.Items(Files.SelectedIndices(0)).Text
                mPath = Files.Items(Files.SelectedIndices(0)).SubItems(1).Text
                mFullPath = Files.Items(Files.SelectedIndices(0)).SubItems(2).Text
                mFolder = getfile(mPath)
                DName.Text = "" 'don't let them enter names
                If Not mAutoFolders Then
                    ButEnter.Visible = False
                End If
            End If
        End If
    End Sub

    Private Sub FileDialog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Turned off on close, matching the enabling in Load.
        InputPanel1.Enabled = False
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Setting DialogResult closes the modal dialog with Cancel, and the properties keep
        ' whatever the last selection set.
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub ButAction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButAction.Click
        Dim irslt As Integer
        If mDialogType = Type.SaveFile Then 'save filename
            If FName.Text = "" Then
                MsgBox("You must enter a File Name OR hit Cancel")
                Exit Sub
            End If
            If mZeusOnly Then
                ' A name lacking all three Zeus extensions prompts: Yes appends .txt, No keeps the
                ' name as typed, and Cancel leaves the dialog open.
                If InStr(LCase(FName.Text), ".txt") = 0 And InStr(LCase(FName.Text), ".lib") = 0 _
                    And InStr(LCase(FName.Text), ".mac") = 0 Then
                    irslt = MsgBox("File " & FName.Text & " does not contain a .txt extension.  Do you want to add it?", MsgBoxStyle.YesNoCancel, "Invalid Zeus Extension")
                    If irslt = MsgBoxResult.Yes Then FName.Text = FName.Text & ".txt"
                    If irslt = MsgBoxResult.Cancel Then Exit Sub
                End If
            End If
            ' DPath holds the listed folder with its trailing backslash, so \My Documents\ and
            ' plan, after Yes, give \My Documents\plan.txt.
            mFullPath = DPath.Text & FName.Text
            mFileName = FName.Text
            ' Answering No keeps the dialog open for another name.
            If System.IO.File.Exists(mFullPath) Then
                irslt = MsgBox("That file exists.  Do you wish to overwrite it?", MsgBoxStyle.YesNo, "File Exists")
                If irslt = MsgBoxResult.No Then Exit Sub
            End If
        Else
            ' A name typed over the selection, or offered with no selection, is opened in the
            ' listed folder, joined as in the save branch.
            If FName.Text <> "" And (FName.Text <> mFileName Or mFullPath = "") Then mFullPath = DPath.Text & FName.Text : mFileName = FName.Text
            If mZeusOnly Then
                If FName.Text = "" Then
                    MsgBox("You must select or enter valid Zeus file OR hit Cancel")
                    Exit Sub
                End If
                ' Outside ZeusOnly, mFileName is the selection's or the typed name.
                mFileName = FName.Text
            ElseIf mAutoFolders Then
                If FName.Text = "" Then
                    MsgBox("You must select a file OR hit Cancel")
                    Exit Sub
                End If
            Else
                ' Without AutoFolders a selected folder shown in DName is enough, so the result
                ' can be a folder whose path is in mFullPath.
                If FName.Text = "" And DName.Text = "" Then
                    MsgBox("You must select a file OR hit Cancel")
                    Exit Sub
                End If
            End If
        End If
        ' Reached only when the active branch's checks pass, and it closes the dialog with OK.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub Files_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Files.SelectedIndexChanged
        ' Every selection change, including a change to no selection, goes through updatefiles.
        updatefiles()
    End Sub

    Private Sub FName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FName.TextChanged

    End Sub

    ''' <summary>
    ''' Opens the folder last chosen in updatefiles. For a subfolder, mFullPath is its path with a
    ''' trailing backslash; for the .. row, it is the parent.
    ''' </summary>
    Private Sub ButEnter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButEnter.Click
        ButEnter.Visible = False
        Files.Items.Clear()
        loadfolders(mFullPath)
        loadfiles(mFullPath)
        DPath.Text = mFullPath
    End Sub
End Class

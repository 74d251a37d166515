' A form that shows the template files of two folder roots, the master path and the
' company-specific path, merged under one "Templates" tree node. In management mode the user can
' add, create, open, rename, delete, move and copy templates and categories; in selection mode the
' user picks one file and the caller reads its path. Load fills the tree by calling SetRoot for
' the master pass and then the company pass, and SetRoot recurses through PopulateTreeView. Most
' actions that change the disk clear and rebuild the tree in that same order. Each node's Tag
' holds its full path, and a Tag containing "." is treated as a file, otherwise as a folder.
' MouseDown records the clicked node and its text, which the button-bar actions and the rename
' handler then work on.
Imports System.IO

Public Class frmTemplateManager

#Region " Variables "

    ''' <summary>
    ''' rootDir is reassigned by SetRoot. After Load it holds the company path, or "" when that
    ''' folder is missing, so new categories are made in it.
    ''' </summary>
    Dim rootDir As String = MDIComms.Context.TemplateHandler.MasterPath
    ''' <summary>
    ''' Fields initialise in declaration order, so this is already set when m_SelectedTemplatePath
    ''' copies it as its default below.
    ''' </summary>
    Dim rootSDir As String = MDIComms.Context.TemplateHandler.SpecificPath
    ''' <summary>
    ''' Node text captured before a rename; AfterLabelEdit cuts this many characters off the end of
    ''' the Tag. Example: Tag "C:\Templates\Letters", LabelEdit "Letters" and new label "Invoices"
    ''' give "C:\Templates\Invoices".
    ''' </summary>
    Dim LabelEdit As String = String.Empty
    ''' <summary>
    ''' Target of every button-bar action. Only MouseDown and CreateNewCategory assign a node here,
    ''' and AfterLabelEdit clears it on a cancelled edit.
    ''' </summary>
    Private m_SelectedNode As TreeNode
    ''' <summary>
    ''' Keeps the company path unless btn_Select_Click stores a chosen file, so a caller reading
    ''' SelectedTemplatePath after the form closes without a pick gets the company root.
    ''' </summary>
    Private m_SelectedTemplatePath As String = rootSDir
    ''' <summary>
    ''' True shows the management button bar, False shows selection mode. Load reads it, so it must
    ''' be set before the form is shown.
    ''' </summary>
    Private m_Management As Boolean = True
    ''' <summary>
    ''' Set when an outside program or file dialog is opened; Activated rebuilds the tree once when
    ''' the form regains focus, and RefreshTheTree clears it.
    ''' </summary>
    Private bTreeActive As Boolean = False

    ''' <summary>
    ''' Supplies MasterPath and SpecificPath to MouseDown, AddTemplate and CopyTo, while SetRoot
    ''' reads the paths from MDIComms.Context.TemplateHandler. It must be assigned before the user
    ''' clicks the tree, because MouseDown dereferences it.
    ''' </summary>
    Private m_TemplateHandler As AEShared.absTemplates
#End Region

#Region " Properties "

    ''' <summary>
    ''' Path of the file chosen with btn_Select, read by the caller after the form closes.
    ''' </summary>
    Public ReadOnly Property SelectedTemplatePath() As String
        Get
            Return m_SelectedTemplatePath
        End Get
    End Property

    Public Property Management() As Boolean
        Get
            Return m_Management
        End Get
        Set(ByVal value As Boolean)
            Try
                m_Management = value
            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property

    Public Property TemplateHandler() As AEShared.absTemplates
        Get
            Return m_TemplateHandler
        End Get
        Set(ByVal value As AEShared.absTemplates)
            m_TemplateHandler = value
        End Set
    End Property
#End Region

#Region " Visual Style "

    ''' <summary>
    ''' Uses reflection to give vsm to every direct child control that has a property named
    ''' VisualStyleManager, matched without regard to case. Controls nested inside containers are
    ''' not visited, and a Nothing vsm leaves everything unchanged.
    ''' </summary>
    Public Sub SetVisualStyleManager(ByRef vsm As Janus.Windows.Common.VisualStyleManager)
        Dim cntrl As Control
        Dim propInfo As System.Reflection.PropertyInfo
        Try
            If Not vsm Is Nothing Then
                For Each cntrl In Me.Controls
                    For Each propInfo In cntrl.GetType().GetProperties()
                        If propInfo.Name.ToLower = "visualstylemanager" Then
                            propInfo.SetValue(cntrl, vsm, Nothing)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Catches the return from Word or the file dialog, so files created or copied outside the form
    ''' show up in the tree.
    ''' </summary>
    Private Sub frmTemplateManager_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' if returning from MDI word, must refresh the tree.
        ' as for instance a copy to master/company 
        If bTreeActive Then
            bTreeActive = False
            RefreshTheTree()
        End If
    End Sub

    Private Sub frmTemplateManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            'set the root nodes.
            SetRoot(False)
            ' The master pass must run first, because it adds the "Templates" node that the
            ' company pass looks up by key.
            SetRoot(True)

            'set expanded.
            TreeView1.ExpandAll()

            'set selected
            m_SelectedNode = TreeView1.Nodes(0)
            TreeView1.SelectedNode = m_SelectedNode
            ' The Select button only appears in selection mode.
            btn_Select.Visible = Not m_Management
            If m_Management Then
                Me.Text = "Template Management"
            Else
                Me.Text = "Template Selection"
                bbrTemplate.Visible = False
                ' Shrinks the form to fill the space left by the hidden button bar.
                Me.Height = 395
            End If
            ' Select and both copy buttons start disabled; MouseDown enables them once a file node
            ' is clicked.
            btn_Select.Enabled = False
            bbrTemplate.Groups.Item(0).Items.Item("btnCopyToMaster").Enabled = False
            bbrTemplate.Groups.Item(0).Items.Item("btnCopyToCompany").Enabled = False

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' bCompany False adds the root node and reads the master folder. bCompany True reuses that
    ''' node and reads the company folder. rootDir keeps the value of the last pass.
    ''' </summary>
    Private Sub SetRoot(ByVal bCompany As Boolean)
        Try
            Dim nd As TreeNode
            If bCompany Then
                'set the node.
                nd = TreeView1.Nodes("Templates")
            Else
                'add the master node
                nd = TreeView1.Nodes.Add("Templates")
                nd.Name = "Templates"
            End If

            If bCompany Then
                'set the specific root dir
                If IO.Directory.Exists(MDIComms.Context.TemplateHandler.SpecificPath) Then
                    rootDir = MDIComms.Context.TemplateHandler.SpecificPath
                Else
                    rootDir = ""
                End If
            Else
                'set the master root dir
                rootDir = MDIComms.Context.TemplateHandler.MasterPath
            End If

            ' The folder is read only when its path contains "Templates". A missing company folder
            ' leaves rootDir as "", so that pass adds nothing under the shared node.
            If rootDir.Contains("Templates") Then

                nd.Tag = rootDir
                nd.ImageIndex = 0
                nd.SelectedImageIndex = 0

                PopulateTreeView(rootDir, nd, bCompany)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the files of dir as children of parentNode first, then one node per subfolder,
    ''' recursing into each. Image index 0 marks folders, 1 master files and 2 company files. Node
    ''' keys are the plain names, which lets the company pass and Nodes(key) lookups find them. An
    ''' UnauthorizedAccessException adds a marker node; any other exception reaches SetRoot's
    ''' handler.
    ''' </summary>
    Private Sub PopulateTreeView(ByVal dir As String, ByVal parentNode As TreeNode, ByVal bCompany As Boolean)


        Dim folder As String = String.Empty
        Try
            ' Populate the TreeView with the DirectoryInfo of the root directory.

            'get and add teh files
            Dim fileEntries As String() = Directory.GetFiles(dir)
            ' A nonzero Length converts to True, so a folder with no files skips this block.
            If fileEntries.Length Then
                Dim fln As String
                Dim fn As String
                Dim nd As TreeNode = Nothing

                'add the node for the file
                For Each fn In fileEntries
                    fln = System.IO.Path.GetFileName(fn)
                    ' Company files that share a name with master files are added as separate
                    ' nodes under the same folder, each with its own Tag.
                    nd = parentNode.Nodes.Add(fln, fln)
                    If Not nd Is Nothing Then
                        nd.Text = fln
                        nd.Tag = fn
                        nd.Name = fln
                        nd.ImageIndex = CInt(IIf(bCompany, 2, 1))
                        nd.SelectedImageIndex = CInt(IIf(bCompany, 2, 1))
                    End If
                Next
            End If
            'then the directories
            Dim subDirectoryEntries As String() = Directory.GetDirectories(dir)
            If subDirectoryEntries.Length Then
                Dim tr As TreeNode = Nothing
                Dim fn As String = String.Empty
                Dim ns As TreeNode = Nothing
                For Each folder In subDirectoryEntries

                    fn = System.IO.Path.GetFileName(folder)
                    ' The master pass (bCompany False) reuses a node with that name under the
                    ' parent, else adds one. The company pass always adds its folder nodes.
                    If Not bCompany Then
                        ' The two-argument If evaluates Add only when no node with that key
                        ' exists, so master folders are never duplicated within one pass.
                        tr = If(parentNode.Nodes(fn), parentNode.Nodes.Add(fn, fn))
                    Else
                        tr = parentNode.Nodes.Add(fn, fn)
                    End If
                    If Not tr Is Nothing Then
                        tr.Tag = folder
                        tr.Name = System.IO.Path.GetFileName(folder)
                        tr.ImageIndex = 0
                        tr.SelectedImageIndex = 0
                        ' Recursion depth follows the folder depth on disk.
                        PopulateTreeView(folder, tr, bCompany)
                    End If

                Next
            End If
        Catch ex As UnauthorizedAccessException
            ' Show an access denied node.
            parentNode.Nodes.Add("Access Denied")
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the lower-cased item key. Unknown keys do nothing, and every action works on
    ''' m_SelectedNode.
    ''' </summary>
    Private Sub bbrTemplate_ItemClick(ByVal sender As System.Object, ByVal e As Janus.Windows.ButtonBar.ItemEventArgs) Handles bbrTemplate.ItemClick
        Try
            Select Case e.Item.Key.ToLower
                Case "btncategoriesnew"
                    CreateNewCategory()
                Case "btncategoriesdelete"
                    DeleteCategory()

                Case "btntemplateadd"
                    AddTemplate()
                Case "btntemplatenew"
                    NewTemplate()
                Case "btntemplateedit"
                    EditTemplate()
                Case "btntemplatedelete"
                    DeleteTemplate()
                Case "btncopytomaster"
                    CopyTo(True)
                Case "btncopytocompany"
                    CopyTo(False)
            End Select
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub TreeView1_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeView1.AfterLabelEdit
        'rename
        Try
            If Not m_SelectedNode Is Nothing Then
                ' The root node cannot be renamed. The label is Nothing when the user leaves the
                ' text unchanged or presses Escape, and that also cancels the edit.
                If m_SelectedNode.Parent Is Nothing Or String.IsNullOrEmpty(e.Label) Then
                    e.CancelEdit = True
                    m_SelectedNode = Nothing
                Else
                    If Not m_SelectedNode Is Nothing Then
                        ' The node's Tag is its full path and ends in the text the node had before
                        ' the edit (LabelEdit, captured in MouseDown or CreateNewCategory), so the
                        ' new path swaps that text for the label, in the entry's own folder.
                        Dim sName As String = CStr(m_SelectedNode.Tag) 'directory or file
                        Dim dName As String = Strings.Left(sName, Len(sName) - Len(LabelEdit)) & e.Label
                        ' A folder already at the new path blocks the rename, and the label
                        ' reverts.
                        If System.IO.Directory.Exists(dName) Then   'if directory. can be different from current
                            e.CancelEdit = True
                            m_SelectedNode.EndEdit(True)
                        Else
                            ' Asks for read and write access to the old path before renaming, so a
                            ' refusal shows as a security message instead of a general one.
                            Dim fp As New System.Security.Permissions.FileIOPermission(Security.Permissions.FileIOPermissionAccess.Write, sName)
                            fp.AddPathList(Security.Permissions.FileIOPermissionAccess.Write Or Security.Permissions.FileIOPermissionAccess.Read, sName)
                            Try
                                fp.Demand()
                                ' FileSystem.Rename handles both files and folders. The node's Tag
                                ' is updated to match, but the Tags of its children are only
                                ' corrected by the next tree rebuild.
                                FileSystem.Rename(sName, dName)
                                m_SelectedNode.Tag = dName
                                m_SelectedNode.EndEdit(False)
                            Catch ex As Security.SecurityException
                                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Security exception")
                                e.CancelEdit = True
                            Catch ex As Exception
                                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "General Exception")
                                e.CancelEdit = True
                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Hit-tests the clicked point, because this form tracks the working node itself instead of
    ''' relying on SelectedNode. A click on empty space leaves m_SelectedNode as Nothing and all
    ''' buttons unchanged.
    ''' </summary>
    Private Sub TreeView1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseDown

        Try
            m_SelectedNode = TreeView1.GetNodeAt(e.X, e.Y)
            If Not m_SelectedNode Is Nothing Then
                LabelEdit = m_SelectedNode.Text
                ' Select is enabled only for files, judged by a "." in the Tag.
                btn_Select.Enabled = m_SelectedNode.Tag.ToString.Contains(".") 'is a file
                'reset copy enabled
                If m_SelectedNode.Tag.ToString.Contains(m_TemplateHandler.MasterPath) AndAlso m_SelectedNode.Tag.ToString.Contains(".") Then 'is a file
                    bbrTemplate.Groups.Item(0).Items.Item("btnCopyToMaster").Enabled = False
                    bbrTemplate.Groups.Item(0).Items.Item("btnCopyToCompany").Enabled = True
                ElseIf m_SelectedNode.Tag.ToString.Contains(m_TemplateHandler.SpecificPath) AndAlso m_SelectedNode.Tag.ToString.Contains(".") Then 'is a file
                    bbrTemplate.Groups.Item(0).Items.Item("btnCopyToMaster").Enabled = True
                    bbrTemplate.Groups.Item(0).Items.Item("btnCopyToCompany").Enabled = False
                Else
                    bbrTemplate.Groups.Item(0).Items.Item("btnCopyToMaster").Enabled = False
                    bbrTemplate.Groups.Item(0).Items.Item("btnCopyToCompany").Enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#Region " Category Management "

    ''' <summary>
    ''' Tries "New Category1", then "New Category2" and so on directly after rootDir. With 1 and 2
    ''' taken it creates "New Category3"; after 100 it gives up. It then rebuilds the tree and opens
    ''' the new node for renaming.
    ''' </summary>
    Private Sub CreateNewCategory()
        Dim nc As String
        Dim ctr As Long = 1
        Dim ncat As String = "New Category"
        nc = ncat & ctr.ToString
        Try
            ' The loop ends when a free name is found or ctr reaches 101, and the test after it
            ' tells those two cases apart.
            Do While IO.Directory.Exists(rootDir + nc) AndAlso ctr <= 100
                ctr = ctr + 1
                nc = ncat & ctr.ToString
            Loop

            If ctr <= 100 Then
                Microsoft.VisualBasic.FileSystem.MkDir(rootDir & nc)
                TreeView1.Nodes.Clear()
                SetRoot(False)
                SetRoot(True)
                TreeView1.ExpandAll()
                ' The lookup is by key among the root's direct children, so it only finds the
                ' folder if it appears at that level.
                m_SelectedNode = TreeView1.Nodes(0).Nodes(nc)
                If Not m_SelectedNode Is Nothing Then
                    ' Stores the default name so AfterLabelEdit can replace it in the Tag when the
                    ' user types a new one.
                    LabelEdit = m_SelectedNode.Text
                    ' BeginEdit has no effect unless the tree allows label editing.
                    TreeView1.LabelEdit = True
                    If Not m_SelectedNode.IsEditing Then
                        m_SelectedNode.BeginEdit()
                    End If
                End If

            Else
                MsgBox("Too many categories named 'New Category'!", MsgBoxStyle.Critical, "Unable to add a New Category!")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The root and file nodes are ignored. A folder is deleted with all its contents after a
    ''' Yes/No prompt.
    ''' </summary>
    Private Sub DeleteCategory()
        ' asks for confirmation, warning if the category contains templates.
        Dim files As String()
        Dim msg As String = String.Empty
        Try
            If Not m_SelectedNode.Parent Is Nothing Then
                If Not m_SelectedNode.Tag.ToString.Contains(".") Then
                    ' Only files directly in the folder count toward the warning; subfolders do
                    ' not. The node's Tag is the folder's full path.
                    files = Directory.GetFiles(CStr(m_SelectedNode.Tag))
                    If files.Length > 0 Then
                        msg = "There are templates in the selected category " & m_SelectedNode.Text & "." & vbCrLf & "Are you sure you want to delete this category?"
                    Else
                        msg = "Delete Category " & m_SelectedNode.Text & "."
                    End If
                    ' Only Yes and No are offered, so anything but No deletes. Directory.Delete
                    ' with True removes subfolders and files recursively.
                    If MsgBox(msg, MsgBoxStyle.Information Or MsgBoxStyle.YesNo, "Delete Category") <> MsgBoxResult.No Then
                        If Directory.Exists(CStr(m_SelectedNode.Tag)) Then
                            Directory.Delete(CStr(m_SelectedNode.Tag), True)
                        End If
                        TreeView1.Nodes.Clear()
                        SetRoot(False)
                        SetRoot(True)
                        TreeView1.ExpandAll()
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region " Template Management "

    ''' <summary>
    ''' Copies a chosen .docx into the top level of the master root under its own file name, asking
    ''' before it overwrites. The tree is rebuilt whether or not a file was picked.
    ''' </summary>
    Private Sub AddTemplate()
        Try

            bTreeActive = True
            With OpenFileDialog
                'only expecting one to be selected
                .Title = "Select mail merge template"
                .InitialDirectory = rootDir
                .Filter = "Word Files(*.docx)|*.docx"
                .FilterIndex = 1
                .FileName = ""
                .ShowDialog()
            End With
            ' SafeFileName stays "" when the dialog is cancelled, because FileName was reset
            ' before showing it.
            If Not OpenFileDialog.SafeFileName = "" Then
                CopyFile(m_TemplateHandler.MasterPath & OpenFileDialog.SafeFileName, OpenFileDialog.FileName)
            End If
            RefreshTheTree()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only non-root file nodes are deleted, after confirmation; the tree is rebuilt only when the
    ''' file still existed.
    ''' </summary>
    Private Sub DeleteTemplate()
        Try
            If Not m_SelectedNode.Parent Is Nothing Then
                If m_SelectedNode.Tag.ToString.Contains(".") Then
                    If MsgBox("Delete Template " & m_SelectedNode.Name & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Are You Sure?") <> MsgBoxResult.No Then
                        If File.Exists(CStr(m_SelectedNode.Tag)) Then
                            File.Delete(CStr(m_SelectedNode.Tag))
                            RefreshTheTree()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file with its associated application; bTreeActive makes the tree reload when the
    ''' user returns to this form.
    ''' </summary>
    Private Sub EditTemplate()
        Try
            bTreeActive = True
            If Not m_SelectedNode.Parent Is Nothing Then
                If m_SelectedNode.Tag.ToString.Contains(".") Then
                    Process.Start(CStr(m_SelectedNode.Tag))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a non-root folder to be selected. It then starts "Blank.docx" through the shell, and
    ''' the selected category is not passed on.
    ''' </summary>
    Private Sub NewTemplate()
        Try
            If Not m_SelectedNode.Parent Is Nothing AndAlso Not m_SelectedNode.Tag.ToString.Contains(".") Then
                bTreeActive = True

                Process.Start("Blank.docx")
            Else
                MsgBox("Please select a category first!", MsgBoxStyle.Information, "New Template")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds from disk in the same order as Load, then selects the remembered node if there is
    ''' one, or the root.
    ''' </summary>
    Private Sub RefreshTheTree()
        Try
            bTreeActive = False
            TreeView1.Nodes.Clear()
            SetRoot(False)
            SetRoot(True)
            TreeView1.ExpandAll()
            If Not m_SelectedNode Is Nothing Then
                TreeView1.SelectedNode = m_SelectedNode
            Else
                TreeView1.SelectedNode = TreeView1.Nodes(0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The mouse button decides the operation: left drags move a file and right drags copy it.
    ''' </summary>
    Private Sub TreeView1_ItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles TreeView1.ItemDrag
        'Set the drag node and initiate the DragDrop  
        Try
            If e.Button = MouseButtons.Left Then
                Me.DoDragDrop(e.Item, DragDropEffects.Move)
            ElseIf e.Button = MouseButtons.Right Then
                Me.DoDragDrop(e.Item, DragDropEffects.Copy)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub treeView1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeView1.DragEnter
        Try
            ' Accepts whatever effect the drag source offers, so DragDrop sees Move or Copy as
            ' chosen in ItemDrag.
            e.Effect = e.AllowedEffect
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub treeView1_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeView1.DragOver
        ' Select the node as the mouse moves over the TreeView.  
        Try
            ' Drag coordinates are in screen space and must be converted before hit-testing.
            Dim targetPoint As Point = TreeView1.PointToClient(New Point(e.X, e.Y))
            TreeView1.SelectedNode = TreeView1.GetNodeAt(targetPoint)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Example: dragging "a.docx" from Templates\Letters onto Templates\Invoices passes every check
    ''' when Invoices has no a.docx, and the file is moved or copied there. The tree edits below are
    ''' then replaced by RefreshTheTree.
    ''' </summary>
    Private Sub treeView1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeView1.DragDrop
        'Moves or copies the dragged template file into the target category.
        'Drop the node underneath the selected node.   
        Try
            Dim targetPoint As Point = TreeView1.PointToClient(New Point(e.X, e.Y))
            Dim targetNode As TreeNode = TreeView1.GetNodeAt(targetPoint)
            ' The drag data is the TreeNode passed to DoDragDrop in ItemDrag.
            Dim draggedNode As TreeNode = DirectCast(e.Data.GetData(GetType(TreeNode)), TreeNode)

            If targetNode Is Nothing Then
                Return
            End If
            'Cant drag if not file
            If draggedNode Is Nothing OrElse Not draggedNode.Tag.ToString.Contains(".") Then Exit Sub
            'cant drag onto itself
            If draggedNode.Parent Is targetNode Then Exit Sub
            ' Must be directory and not file and not current file
            If Not draggedNode.Equals(targetNode) AndAlso Not ContainsNode(draggedNode, targetNode) AndAlso
               Not targetNode.Parent Is Nothing AndAlso
               Not targetNode.Tag.ToString.Contains(".") AndAlso
                     Not File.Exists(CStr(targetNode.Tag & "\" & draggedNode.Name)) Then

                ' Remove Node from the parent Nodes.  
                'changes for copy node.  
                If e.Effect = DragDropEffects.Move Then

                    ' Moves the file on disk first; if that throws, the node is left where it was.
                    File.Move(CStr(draggedNode.Tag), CStr(targetNode.Tag & "\" & draggedNode.Name))

                    draggedNode.Remove()
                    'Add Node to the parent Nodes.  
                    targetNode.Nodes.Add(draggedNode)
                ElseIf e.Effect = DragDropEffects.Copy Then
                    File.Copy(CStr(draggedNode.Tag), CStr(targetNode.Tag & "\" & draggedNode.Name))
                    targetNode.Nodes.Add(DirectCast(draggedNode.Clone(), TreeNode))
                End If

            End If
            ' The tree is rebuilt even when a check rejected the drop.
            RefreshTheTree()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks up from node2 through its ancestors and returns True if node1 is one of them, so a
    ''' node cannot be dropped inside itself. It returns False once it reaches a root.
    ''' </summary>
    Private Function ContainsNode(ByVal node1 As TreeNode, ByVal node2 As TreeNode) As Boolean
        Try
            If node2.Parent Is Nothing Then
                Return False
            End If

            If node2.Parent.Equals(node1) Then
                Return True
            End If

            Return ContainsNode(node1, node2.Parent)

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    Private Sub btn_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Close.Click
        Try
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only a file node is accepted; its path becomes SelectedTemplatePath and the form closes.
    ''' </summary>
    Private Sub btn_Select_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Select.Click
        Try
            If Not m_SelectedNode Is Nothing Then
                If m_SelectedNode.Tag.ToString.Contains(".") Then
                    m_SelectedTemplatePath = CStr(m_SelectedNode.Tag)
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Master True copies a company file into the master root, and False does the reverse, keeping
    ''' the same relative path. Example: Tag "D:\Co\Templates\Letters\a.docx", SpecificPath
    ''' "D:\Co\Templates" and MasterPath "E:\Templates" give "E:\Templates\Letters\a.docx".
    ''' </summary>
    Private Sub CopyTo(ByVal Master As Boolean)
        Dim bOk As Boolean = False
        Dim DestStr As String = String.Empty
        ' The selected file is the copy source, and its mirror path in the other root is the
        ' destination.
        Dim SrcStr As String = CStr(m_SelectedNode.Tag)

        If Master Then
            'copy to master
            DestStr = m_SelectedNode.Tag.ToString.Replace(m_TemplateHandler.SpecificPath, m_TemplateHandler.MasterPath)
            ' Collapses doubled separators left when the two roots end differently, after the
            ' first character so that a network path keeps its leading "\\".
            DestStr = Strings.Left(DestStr, 1) & Mid(DestStr, 2).Replace("\\", "\")
        Else
            'copy to company
            DestStr = m_SelectedNode.Tag.ToString.Replace(m_TemplateHandler.MasterPath, m_TemplateHandler.SpecificPath)
        End If
        ' CopyFile creates any missing folders on the destination side and asks before it
        ' overwrites.
        CopyFile(DestStr, SrcStr)
        RefreshTheTree()

    End Sub

    'If the file already exists, and the user responds with a YESto the overwrite 
    'prompt dialog,  copies the file over the top.  Otherwise, doesn't overwrite 
    'and doesn't copy.  Creates destination directory if necessary
    Private Sub CopyFile(ByVal destFilename As String, ByVal srcFileName As String)

        Dim exists As Boolean = False
        Dim result As MsgBoxResult
        'Check for valid parameters passed to function

        If srcFileName <> "" Then
            ' Cancel and No both leave the destination untouched.
            exists = System.IO.File.Exists(destFilename)
            If (exists = True) Then
                result = MsgBox("File : " & destFilename & vbCrLf & "Overwrite?", vbYesNoCancel, "Destination File Exists")
                Select Case result
                    'If user response is to proceed with the overwrite, 
                    'calls the CreateDestination function to ensure presence 
                    'of destination directory.
                    Case MsgBoxResult.Yes
                        ' The copy only runs when the parent folder exists or was just created.
                        If CreateDestination(destFilename) = True Then
                            'Copy file to destination
                            System.IO.File.Copy(srcFileName, destFilename, True)
                        End If
                    Case MsgBoxResult.No
                End Select
            Else
                'File does not already exist at destination
                If CreateDestination(destFilename) = True Then
                    'Copy file to destination
                    System.IO.File.Copy(srcFileName, destFilename, True)
                End If
            End If

        End If
    End Sub

    'If needed, creates the destination directory for the file copy. 
    Private Function CreateDestination(ByVal pDestination As String) As Boolean
        Dim folderfound As Boolean = False
        Try
            ' Takes everything before the last backslash. For "E:\Templates\Letters\a.docx",
            ' InStrRev gives 21 and Substring(0, 20) gives "E:\Templates\Letters". A path without
            ' a backslash makes the length -1; Substring then throws, and the function returns
            ' False, so nothing is copied.
            Dim parentPath As String = pDestination.Substring(0, InStrRev(pDestination, "\") - 1)
            If Not System.IO.Directory.Exists(parentPath) Then
                System.IO.Directory.CreateDirectory(parentPath)
            End If
            folderfound = True
        Catch ex As Exception
            MsgBox(ex.Message)
            folderfound = False
        End Try
        ' False only when getting or creating the folder threw.
        Return folderfound
    End Function

#End Region

End Class

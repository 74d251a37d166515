Imports System.Reflection
Imports System.Threading
Imports AEShared
Imports PridaVia

''' <summary>
''' Single-threaded apartment for the forms and the drag data objects built below.
''' </summary>
<Apartment(ApartmentState.STA)>
Public Class TemplateManagerTests

    ''' <summary>
    ''' Template handler of the started company, handed to each manager and used for its master and
    ''' company paths.
    ''' </summary>
    Private m_Templates As absTemplates
    Private m_Manager As frmTemplateManager

    <SetUp>
    Public Sub StartCompany()
        ' Each test starts a new company, so template files copied or deleted never reach another
        ' test.
        m_Templates = TestScreen.Start(New TestLinks(TestCompany.Make())).TemplateHandler
    End Sub

    <TearDown>
    Public Sub CloseManager()
        m_Manager.Dispose()
    End Sub

    Private Sub Open(ByVal pManagement As Boolean)
        ' Management on shows the template bar for editing; off makes the window a chooser with
        ' the bar hidden.
        m_Manager = New frmTemplateManager With {.TemplateHandler = m_Templates, .Management = pManagement}
        m_Manager.Show()
    End Sub

    ''' <summary>
    ''' The node whose file or folder is at pPath.
    ''' </summary>
    Private Function NodeOf(ByVal pPath As String) As TreeNode
        ' Full paths are compared so slash styles and relative parts match; tagless nodes are
        ' skipped, and First throws when no node has the path.
        Return AllNodes(m_Manager.TreeView1.Nodes).First(Function(Node) Node.Tag IsNot Nothing AndAlso IO.Path.GetFullPath(CStr(Node.Tag)) = IO.Path.GetFullPath(pPath))
    End Function

    Private Function AllNodes(ByVal pNodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        ' Flattens depth first, each node before its children, so nested files are found.
        Return pNodes.Cast(Of TreeNode).SelectMany(Function(Node) {Node}.Concat(AllNodes(Node.Nodes)))
    End Function

    Private Sub Click(ByVal pPath As String, ByVal pKey As String)
        ' Presses the node first, as the bar's commands act on the pressed node.
        TestScreen.PressOn(m_Manager.TreeView1, NodeOf(pPath))
        TestScreen.ClickItem(m_Manager.bbrTemplate, pKey)
    End Sub

    <Test>
    Public Sub ChooserGivesTheSelectedTemplate()
        Open(False)
        Assert.IsFalse(m_Manager.bbrTemplate.Visible)
        TestScreen.PressOn(m_Manager.TreeView1, NodeOf(m_Templates.MasterPath & "Enrolment Letter.docx"))
        ' Select closes the chooser with OK and keeps the pressed node's path.
        m_Manager.btn_Select.PerformClick()
        Assert.AreEqual(DialogResult.OK, m_Manager.DialogResult)
        Assert.AreEqual(IO.Path.GetFullPath(m_Templates.MasterPath & "Enrolment Letter.docx"), IO.Path.GetFullPath(m_Manager.SelectedTemplatePath))
    End Sub

    <Test>
    Public Sub TreeHoldsMasterAndCompanyTemplatesUnderOneRoot()
        IO.File.Copy(m_Templates.MasterPath & "Enrolment Letter.docx", m_Templates.SpecificPath & "Company Letter.docx")
        IO.Directory.CreateDirectory(m_Templates.MasterPath & "Master Category")
        IO.File.Copy(m_Templates.MasterPath & "Enrolment Letter.docx", m_Templates.MasterPath & "Master Category\Category Letter.docx")
        Open(True)
        ' A single root holds both sets: here the master file and category precede the company
        ' file, and the category file hangs under its category node.
        Assert.AreEqual(1, m_Manager.TreeView1.Nodes.Count)
        Assert.AreEqual({"Enrolment Letter.docx", "Master Category", "Company Letter.docx"}, m_Manager.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(Node) Node.Text))
        Assert.AreEqual("Master Category", NodeOf(m_Templates.MasterPath & "Master Category\Category Letter.docx").Parent.Text)
    End Sub

    <Test>
    Public Sub CopyToCompanyAndBackAskingBeforeOverwriting()
        Open(True)
        ' Copying to the company writes a file of the same name into the company folder.
        Click(m_Templates.MasterPath & "Enrolment Letter.docx", "btnCopyToCompany")
        Assert.IsTrue(IO.File.Exists(m_Templates.SpecificPath & "Enrolment Letter.docx"))

        ' The company copy is changed so the copy back has a file to overwrite; Yes lets it
        ' replace the master.
        IO.File.WriteAllText(m_Templates.SpecificPath & "Enrolment Letter.docx", "changed")
        Dim Asked As List(Of String) = TestScreen.Answering(DialogResult.Yes, Sub() Click(m_Templates.SpecificPath & "Enrolment Letter.docx", "btnCopyToMaster"))
        StringAssert.StartsWith("Destination File Exists: File : ", Asked.Single)
        Assert.AreEqual("changed", IO.File.ReadAllText(m_Templates.MasterPath & "Enrolment Letter.docx"))
    End Sub

    <Test>
    Public Sub CategoriesAreNumberedRenamedAndDeletedAfterAsking()
        ' New Category1 already exists, so a new category takes the next number, 2.
        IO.Directory.CreateDirectory(m_Templates.SpecificPath & "New Category1")
        Open(True)
        TestScreen.ClickItem(m_Manager.bbrTemplate, "btnCategoriesNew")
        Assert.IsTrue(IO.Directory.Exists(m_Templates.SpecificPath & "New Category2"))

        ' The new category's name is open for editing: type a name and end the edit.
        m_Manager.TreeView1.Controls.OfType(Of TextBox).Single.Text = "Letters"
        ' EndEdit(False) ends without cancelling, so the typed name is kept and the folder renamed
        ' on disk.
        NodeOf(m_Templates.SpecificPath & "New Category2").EndEdit(False)
        Assert.IsTrue(IO.Directory.Exists(m_Templates.SpecificPath & "Letters"))

        ' Delete asks first, naming the category, and Yes removes its folder.
        Dim Asked As List(Of String) = TestScreen.Answering(DialogResult.Yes, Sub() Click(m_Templates.SpecificPath & "New Category1", "btnCategoriesDelete"))
        Assert.AreEqual({"Delete Category: Delete Category New Category1."}, Asked)
        Assert.IsFalse(IO.Directory.Exists(m_Templates.SpecificPath & "New Category1"))
    End Sub

    ''' <summary>
    ''' A nested entry is renamed and deleted in its own folder, not in a top-level one of the same name.
    ''' </summary>
    <Test>
    Public Sub NestedEntriesAreRenamedAndDeletedWhereTheyAre()
        ' A top-level Old beside Letters\Old checks that paths, not names, pick the folder acted
        ' on.
        Dim Nested As String = m_Templates.SpecificPath & "Letters\Old"
        IO.Directory.CreateDirectory(Nested)
        IO.Directory.CreateDirectory(m_Templates.SpecificPath & "Old")
        IO.File.Copy(m_Templates.MasterPath & "Enrolment Letter.docx", Nested & "\Nested.docx")
        Open(True)
        Dim Node As TreeNode = NodeOf(Nested & "\Nested.docx")
        TestScreen.PressOn(m_Manager.TreeView1, Node)
        Node.BeginEdit()
        m_Manager.TreeView1.Controls.OfType(Of TextBox).Single.Text = "Renamed.docx"
        ' Renaming the nested file shows no message.
        Assert.IsEmpty(TestScreen.Answering(DialogResult.OK, Sub() Node.EndEdit(False)))
        Assert.IsTrue(IO.File.Exists(Nested & "\Renamed.docx"))

        TestScreen.Answering(DialogResult.Yes, Sub() Click(Nested, "btnCategoriesDelete"))
        Assert.IsFalse(IO.Directory.Exists(Nested))
        Assert.IsTrue(IO.Directory.Exists(m_Templates.SpecificPath & "Old"))
    End Sub

    <Test>
    Public Sub DeleteTemplateOnlyAfterYes()
        Open(True)
        Dim Template As String = m_Templates.MasterPath & "Enrolment Letter.docx"
        TestScreen.PressOn(m_Manager.TreeView1, NodeOf(Template))
        ' No leaves the template on disk; only the Yes answer deletes it.
        TestScreen.Answering(DialogResult.No, Sub() TestScreen.ClickItem(m_Manager.bbrTemplate, "btnTemplateDelete"))
        Assert.IsTrue(IO.File.Exists(Template))
        Dim Asked As List(Of String) = TestScreen.Answering(DialogResult.Yes, Sub() TestScreen.ClickItem(m_Manager.bbrTemplate, "btnTemplateDelete"))
        Assert.AreEqual({"Are You Sure?: Delete Template Enrolment Letter.docx?"}, Asked)
        Assert.IsFalse(IO.File.Exists(Template))
    End Sub

    <Test>
    Public Sub DraggingATemplateOntoACategoryMovesOrCopiesIt()
        IO.Directory.CreateDirectory(m_Templates.SpecificPath & "Letters")
        IO.File.Copy(m_Templates.MasterPath & "Enrolment Letter.docx", m_Templates.SpecificPath & "Moved.docx")
        Open(True)
        ' A Move drop takes the file out of its folder, while a Copy drop leaves the master
        ' template where it was.
        Drop(m_Templates.SpecificPath & "Moved.docx", m_Templates.SpecificPath & "Letters", DragDropEffects.Move)
        Drop(m_Templates.MasterPath & "Enrolment Letter.docx", m_Templates.SpecificPath & "Letters", DragDropEffects.Copy)
        Assert.IsFalse(IO.File.Exists(m_Templates.SpecificPath & "Moved.docx"))
        Assert.IsTrue(IO.File.Exists(m_Templates.MasterPath & "Enrolment Letter.docx"))
        ' Both files end up in Letters, listed sorted.
        Assert.AreEqual({"Enrolment Letter.docx", "Moved.docx"}, IO.Directory.GetFiles(m_Templates.SpecificPath & "Letters").Select(AddressOf IO.Path.GetFileName).OrderBy(Function(Name) Name))
    End Sub

    ''' <summary>
    ''' Drops the node of pFrom onto the node of pOnto, as a drag with the left (move) or right
    ''' (copy) button ends.
    ''' </summary>
    Private Sub Drop(ByVal pFrom As String, ByVal pOnto As String, ByVal pEffect As DragDropEffects)
        Dim Target As TreeNode = NodeOf(pOnto)
        ' Aims two pixels inside the target node's bounds, turned into screen coordinates as
        ' DragEventArgs carries them.
        Dim Place As Point = m_Manager.TreeView1.PointToScreen(New Point(Target.Bounds.X + 2, Target.Bounds.Y + 2))
        ' The data object wraps the dragged TreeNode, and pEffect is passed as both the allowed
        ' and the chosen effect.
        Dim Args As New DragEventArgs(New DataObject(NodeOf(pFrom)), 0, Place.X, Place.Y, pEffect, pEffect)
        ' OnDragDrop is protected, so it is invoked by reflection on the tree.
        GetType(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Manager.TreeView1, {Args})
    End Sub

End Class

Imports System.Reflection
Imports AEShared
Imports PridaVia

''' <summary>
''' Drives PridaVia's windows as a user would, from inside a test.
''' </summary>
Module TestScreen

    ''' <summary>
    ''' Runs pAction, answering each message box it shows with pAnswer, and gives back each box as
    ''' "caption: text".
    ''' </summary>
    Public Function Answering(ByVal pAnswer As DialogResult, ByVal pAction As Action) As List(Of String)
        Dim Shown As New List(Of String)
        Using Watch As New Timer With {.Interval = 50}
            AddHandler Watch.Tick, Sub()
                                       For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(Open) Open.GetType.Name = "MessageBoxForm").ToList
                                           Shown.Add(Box.Text & ": " & CStr(Box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)))
                                           Box.DialogResult = pAnswer
                                       Next
                                   End Sub
            Watch.Start()
            pAction()
        End Using
        Return Shown
    End Function

    ''' <summary>
    ''' Clicks a button of a button bar, found by its item's key. The main window is never shown in
    ''' the tests (its Load reads the test process's own command line), so the click is raised
    ''' directly.
    ''' </summary>
    Public Sub ClickItem(ByVal pBar As Control, ByVal pKey As String)
        Dim Item As Control = pBar.Controls(0).Controls(pKey)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Item, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Presses the mouse on a tree node, as the template manager's tree expects.
    ''' </summary>
    Public Sub PressOn(ByVal pTree As TreeView, ByVal pNode As TreeNode, Optional ByVal pButton As MouseButtons = MouseButtons.Left)
        Dim Args As New MouseEventArgs(pButton, 1, pNode.Bounds.X + 2, pNode.Bounds.Y + 2, 0)
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pTree, {Args})
    End Sub

    ''' <summary>
    ''' Builds the contexts for a company as the main window's Load does from the start links, shows
    ''' the employee list, and hands the contexts to the main window.
    ''' </summary>
    Public Function Start(ByVal pLinks As absApplicationSettings) As IContext
        Dim Factory As New ContextFactory
        Dim Context As IContext = Factory.GetContext("payroll")
        Context.ApplicationSettings = pLinks
        Context.LogfileHandler = Factory.GetLogFileContext("payroll")
        Context.Company = Factory.GetCompanyContext("payroll", pLinks)
        Context.TemplateHandler = Factory.GetTemplateContext("payroll", pLinks, Context.Company)
        Context.Show()
        For Each Name As String In {"ProgramContext", "TemplateContext"}
            Dim Field As FieldInfo = GetType(MDIComms).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance)
            Field.SetValue(Main, If(Name = "ProgramContext", Context, CObj(Context.TemplateHandler)))
        Next
        Return Context
    End Function

    Public ReadOnly Property Main As MDIComms
        Get
            Return PridaVia.My.MyProject.Forms.MDIComms
        End Get
    End Property

    Public ReadOnly Property EmployeeList As frmPayrollList
        Get
            Return Main.MdiChildren.OfType(Of frmPayrollList).Last
        End Get
    End Property

End Module

''' <summary>
''' Start links as the accounts program passes them.
''' </summary>
Public Class TestLinks
    Inherits absApplicationSettings

    Public Sub New(ByVal pDataPath As String, Optional ByVal pRefNo As Long = 0, Optional ByVal pStage As Long = -1, Optional ByVal pTable As Boolean = False)
        m_LinkedProgram = "payroll"
        m_LinkedDataPath = pDataPath
        m_LinkedRefNo = pRefNo
        m_LinkedStage = pStage
        m_LinkedTable = pTable
    End Sub

    Public Overrides Sub Get_EnvironmentLinks()
    End Sub
End Class

' Displays employee rows from a DataTable in a Janus grid and can narrow them to one stage. A
' caller assigns GridDataTable and Stage before the form loads. On Load, a Stage above -1 filters
' the AENotificationSent column to equal it and reveals a toggle button. bStage records which view
' is active, and both the toggle and the reset button switch between the filtered view and all
' rows. Every resize forces the form back to a maximized window without title-bar buttons.
Imports AEShared
Imports System.Data
Imports System.Reflection
Imports Janus.Windows
Imports Janus.Windows.Common
Imports Janus.Windows.GridEX
Public Class frmPayrollList
    Private m_GridData As Data.DataTable
    Private m_Stage As Long = -1
    ''' <summary>
    ''' True while all rows are shown with filters removed, False while the stage filter is applied;
    ''' the toggle button's text names the view a click would switch to.
    ''' </summary>
    Private bStage As Boolean = False
    

    ''' <summary>
    ''' Set the data table that will populate the grid
    ''' </summary>
    ''' <value>The table</value>
    Public Property GridDataTable() As Data.DataTable
        Get
            Return m_GridData
        End Get
        Set(ByVal Value As Data.DataTable)
            Try
                m_GridData = Value
                grdEmployees.DataSource = m_GridData
                'Refetch the data
                grdEmployees.Refetch()
            Catch Ex As Exception
                Throw Ex
            End Try
        End Set
    End Property

    Public Property Stage() As Long
        Get
            Return m_Stage
        End Get
        Set(value As Long)
            m_Stage = value
        End Set
    End Property


    ''' <summary>
    ''' Switch the form style to that of the parent
    ''' </summary>
    ''' <param name="vsm">Parent Form Style</param>
    Public Sub SetVisualStyleManager(ByRef vsm As VisualStyleManager)
        Try
            If vsm IsNot Nothing Then
                ' Only the form's direct child controls are visited; property names are matched
                ' case-insensitively by reflection, so any control exposing VisualStyleManager
                ' receives the parent's manager.
                For Each ctrl As Control In Me.Controls
                    For Each pr As PropertyInfo In ctrl.[GetType]().GetProperties()
                        If pr.Name.ToLower() = "visualstylemanager" Then
                            pr.SetValue(ctrl, vsm, Nothing)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Make the form go maxi screenwide
    ''' </summary>
    Private Sub MakeMaxi()
        Try
            Me.WindowState = FormWindowState.Maximized
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.ControlBox = False
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resize
    ''' </summary>
    ''' <param name="sender">Default Object</param>
    ''' <param name="e">Default EventArgs</param>
    Private Sub frmPayrollList_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            ' Any resize, including an attempt to restore the window, maximizes the form again.
            Call MakeMaxi()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reset the grid
    ''' </summary>
    ''' <param name="sender">Default Object</param>
    ''' <param name="e">Default EventArgs</param>
    Private Sub btn_GridReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_GridReset.Click
        Try
            ' Without a stage, reset shows all rows; with one, it reapplies the stage filter,
            ' which also sets the button text back to All.
            If m_Stage = -1 Then
                bStage = True
                grdEmployees.RemoveFilters()
            Else
                bStage = False
                Call setFilter()
            End If

            grdEmployees.RootTable.Groups.Clear()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub frmPayrollList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Stage must be assigned before the form is shown, or Load sees -1 and the toggle button
        ' stays hidden.
        Call setStageFilter()
    End Sub

    Private Sub setStageFilter()
        If m_Stage > -1 Then
            btn_StageOnly.Visible = True
            bStage = False
            Call setFilter()
        Else
            btn_StageOnly.Visible = False
        End If
    End Sub

    Private Sub btn_StageOnly_Click(sender As Object, e As EventArgs) Handles btn_StageOnly.Click
        ' Example with Stage 2: the first click removes filters and shows Stage Only; the second
        ' click filters AENotificationSent to 2 and shows All.
        If Not bStage Then
            bStage = True
            grdEmployees.RemoveFilters()
            btn_StageOnly.Text = "Stage Only"
        Else
            bStage = False
            Call setFilter()
        End If
    End Sub

    Private Sub setFilter()
        Dim Col As GridEXColumn = grdEmployees.RootTable.Columns("AENotificationSent")
        Dim filter As New Janus.Windows.GridEX.GridEXFilterCondition(Col, Janus.Windows.GridEX.ConditionOperator.Equal, m_Stage)
        grdEmployees.RootTable.ApplyFilter(filter)
        btn_StageOnly.Text = "All"
    End Sub
End Class

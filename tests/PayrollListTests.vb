Imports System.Threading
Imports PridaVia

<Apartment(ApartmentState.STA)>
Public Class PayrollListTests

    Private m_Form As frmPayrollList

    ''' <summary>
    ''' Three employees, of whom the first has had its notification sent.
    ''' </summary>
    Private Function EmployeeTable() As DataTable
        Dim Table As New DataTable
        ' Columns are added untyped, so each cell holds a string.
        For Each Name As String In {"Refno", "Employee_ID", "DEPT", "SURNAME", "FORENAME", "DOB", "AESTATUS", "AENotificationSent"}
            Table.Columns.Add(Name)
        Next
        Table.Rows.Add(1, "E1", "01", "Adams", "Ann", "1980-01-01", "Eligible", 1)
        Table.Rows.Add(2, "E2", "02", "Brown", "Bob", "1981-02-02", "Eligible", 0)
        Table.Rows.Add(3, "E3", "01", "Clark", "Cat", "1982-03-03", "Eligible", 0)
        Return Table
    End Function

    ''' <summary>
    ''' Table and Stage are both set before Show.
    ''' </summary>
    Private Sub ShowList(ByVal Stage As Long)
        m_Form = New frmPayrollList
        m_Form.GridDataTable = EmployeeTable()
        m_Form.Stage = Stage
        m_Form.Show()
    End Sub

    <TearDown>
    Public Sub CloseList()
        ' Closes the form ShowList opened; every test calls ShowList first.
        m_Form.Close()
    End Sub

    <Test>
    Public Sub StageListsOnlyThatStageAndTheButtonSwitches()
        ' With stage 0 two of the three rows are listed and the button offers All; clicking it
        ' lists all three, and reset returns to the stage view.
        ShowList(0)
        Assert.IsTrue(m_Form.btn_StageOnly.Visible)
        Assert.AreEqual(2, m_Form.grdEmployees.RowCount)
        Assert.AreEqual("All", m_Form.btn_StageOnly.Text)

        m_Form.btn_StageOnly.PerformClick()
        Assert.AreEqual(3, m_Form.grdEmployees.RowCount)
        Assert.AreEqual("Stage Only", m_Form.btn_StageOnly.Text)

        m_Form.btn_GridReset.PerformClick()
        Assert.AreEqual(2, m_Form.grdEmployees.RowCount)
        Assert.AreEqual("All", m_Form.btn_StageOnly.Text)
    End Sub

    <Test>
    Public Sub WithoutStageAllAreListedAndResetKeepsThem()
        ' Stage -1 hides the stage button, and reset keeps all three rows.
        ShowList(-1)
        Assert.IsFalse(m_Form.btn_StageOnly.Visible)
        m_Form.btn_GridReset.PerformClick()
        Assert.AreEqual(3, m_Form.grdEmployees.RowCount)
    End Sub

    <Test>
    Public Sub SelectAllTicksEveryListedEmployeeAndDeselectAllClearsThem()
        ShowList(-1)
        ' The context is given only the form; Selected is false while nothing is ticked.
        Dim Context As New PayrollContext(Nothing, m_Form, Nothing, Nothing)
        Assert.IsFalse(Context.Selected)

        Context.SelectAll()
        ' Moves the current row to read each of the three SendSelect cells.
        For i As Integer = 0 To 2
            m_Form.grdEmployees.Row = i
            Assert.AreEqual(True, m_Form.grdEmployees.CurrentRow.Cells("SendSelect").Value)
        Next
        Assert.IsTrue(Context.Selected)

        ' DeSelectAll unticks them, so Selected is false again.
        Context.DeSelectAll()
        Assert.IsFalse(Context.Selected)
    End Sub

End Class

Imports System.Threading

<Apartment(ApartmentState.STA)>
Public Class StartTests

    <Test>
    Public Sub StartListsTheCompanyAndTicksTheLinkedEmployee()
        ' Links name employee 2, so of the four rows only index 1 is ticked.
        TestScreen.Start(New TestLinks(TestCompany.Make(), 2))
        Dim List As PridaVia.frmPayrollList = TestScreen.EmployeeList
        Assert.AreEqual("Payroll - Harbour Bakery Ltd", List.Text)
        Assert.AreEqual(4, List.grdEmployees.RowCount)
        For i As Integer = 0 To 3
            List.grdEmployees.Row = i
            Assert.AreEqual(i = 1, List.grdEmployees.CurrentRow.Cells("SendSelect").Value)
        Next
        ' The grid's first child control is the shown DataGridView, whose formatted DEPT value is
        ' what the user sees.
        Dim Shown As DataGridView = DirectCast(List.grdEmployees.Controls(0), DataGridView)
        Assert.AreEqual("Sales", Shown.Rows(1).Cells("DEPT").FormattedValue)
        List.Close()
    End Sub

    <Test>
    Public Sub TableLinkListsOnlyTheTempTableAndPassesTheStage()
        ' With the table link and stage 0, only the two temp table rows are listed and the stage
        ' reaches the list.
        TestScreen.Start(New TestLinks(TestCompany.Make(), 0, 0, True))
        Dim List As PridaVia.frmPayrollList = TestScreen.EmployeeList
        Assert.AreEqual(2, List.grdEmployees.RowCount)
        List.grdEmployees.Row = 1
        Assert.AreEqual("E004", List.grdEmployees.CurrentRow.Cells("Employee_ID").Value)
        Assert.AreEqual(0, List.Stage)
        List.Close()
    End Sub

End Class

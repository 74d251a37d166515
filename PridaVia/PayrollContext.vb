' Links the payroll employee list form to the shared data access layer so that employees can be
' listed, ticked and sent generated letters. Show loads PAY_EMPLOYEE rows into the form's grid,
' fills the department lookup and can pre-tick one linked employee. SelectAll, DeSelectAll and
' Selected work on the grid's SendSelect column. PrintOut merges a template for each ticked row,
' marks the employee as notified and writes a log entry. Settings, templates, company and log
' handler are held in fields that Show and PrintOut read, so they must be set before either is
' called.
Imports Microsoft.VisualBasic
Imports AEShared
Imports AEDataAccessLayer

Public Class PayrollContext
    Implements IContext

    ''' <summary>
    ''' Setting this through ApplicationSettings also points Dac at the linked data path; the
    ''' four-argument constructor assigns it directly and does not.
    ''' </summary>
    Private m_Comms As absApplicationSettings = Nothing
    ''' <summary>
    ''' Created at construction; the four-argument constructor replaces it with the passed form,
    ''' which must be a frmPayrollList at run time.
    ''' </summary>
    Private m_Form As frmPayrollList = New frmPayrollList()
    ''' <summary>
    ''' Only set through LogfileHandler; PrintOut calls WriteLogFile on it for each written letter.
    ''' </summary>
    Private m_Logfile As absKLogFile = Nothing
    Private m_Templates As absTemplates = Nothing
    Private m_Company As absCompany = Nothing

    ''' <summary>
    ''' Leaves settings, templates, company and log handler as Nothing, so the matching properties
    ''' must be set before Show or PrintOut.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(pComms As absApplicationSettings, pForm As Form, pTemplates As absTemplates, pCompany As absCompany)
        m_Form = pForm
        m_Comms = pComms
        m_Templates = pTemplates
        m_Company = pCompany
    End Sub


#Region "Properties"

    Public Property ApplicationSettings() As absApplicationSettings Implements IContext.ApplicationSettings
        Get
            Return m_Comms
        End Get
        Set(ByVal value As absApplicationSettings)
            m_Comms = value

            ' Dac.DataPath is shared by every query in this class; it is set to the linked path
            ' first so that CheckDataPath runs against that database.
            Dac.DataPath = m_Comms.LinkedDataPath
            If CheckDataPath(0) Then
                ' Example: a LinkedDataPath of "C:\Pay\Data" becomes LocalApplicationData &
                ' "\VirtualStore\Pay\Data", since Substring(3) drops the drive letter, colon and
                ' backslash. A path shorter than three characters throws here.
                Dac.DataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\VirtualStore\" & m_Comms.LinkedDataPath.Substring(3)
            End If
        End Set
    End Property

    Public Property LogfileHandler() As absKLogFile Implements IContext.LogfileHandler
        Get
            Return m_Logfile
        End Get
        Set(ByVal value As absKLogFile)
            m_Logfile = value
        End Set
    End Property

    Public Property TemplateHandler() As absTemplates Implements IContext.TemplateHandler
        Get
            Return m_Templates
        End Get
        Set(ByVal value As absTemplates)
            m_Templates = value
        End Set
    End Property

    Public Property Company() As absCompany Implements IContext.Company
        Get
            Return m_Company
        End Get
        Set(ByVal value As absCompany)
            m_Company = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Sub DeSelectAll() Implements IContext.DeSelectAll
        Dim i As Integer
        With m_Form
            .Cursor = Cursors.WaitCursor
            .SuspendLayout()
            ' RowCount is used as a Boolean, so the loop is skipped only when the grid has no
            ' rows.
            If .grdEmployees.RowCount Then
                For i = 0 To .grdEmployees.RowCount - 1
                    ' Setting Row makes row i the CurrentRow, which is how each row's cell is
                    ' reached; the grid is left on the last row.
                    .grdEmployees.Row = i
                    .grdEmployees.CurrentRow.Cells("SendSelect").Value = False
                Next
            End If
            ' False resumes layout without forcing an immediate layout pass.
            .ResumeLayout(False)
            .Cursor = Cursors.Default
        End With
    End Sub

    ''' <summary>
    ''' Returns True when an UPDATE on SYS_COMPANY runs without an exception against the current
    ''' Dac.DataPath; as it does so it clears serial_no on every row.
    ''' </summary>
    Public Function CheckDataPath(iloop As Integer) As Boolean
        Dim b As Boolean
        Dim sSql As String

        sSql = "Update SYS_COMPANY set serial_no = ''"
        Try
            Dac.ExecNonQuery(sSql)
            b = True
        Catch ex As Exception
            b = False
        End Try

        CheckDataPath = b
    End Function


    ''' <summary>
    ''' For each ticked row, fetches that employee with the pension provider name and merges the
    ''' template into a file under the templates' output path. It then flags the employee and logs
    ''' the file. When done, it closes and clears the progress form.
    ''' </summary>
    Public Sub PrintOut(ByVal TemplatePath As String, ByRef pProgress As frmProgress) Implements IContext.PrintOut
        Dim TempLogFileEntry As KLogFileEntry
        Dim dt As DataTable
        Dim Parser As KCommsTemplateParser = Nothing
        dt = Nothing

        Dim strOutput As String, strFilename As String
        With m_Form
            Dim lMax As Long
            Dim lSelect As Long
            Dim lUpdate As Long
            Dim sSQL As New System.Text.StringBuilder
            Dim i As Integer
            strOutput = String.Empty
            lSelect = 0
            lUpdate = 0
            TempLogFileEntry = Nothing

            '---Getting the number of employees that have been selected.
            If .grdEmployees.RowCount Then
                For i = 0 To .grdEmployees.RowCount - 1
                    .grdEmployees.Row = i
                    If .grdEmployees.CurrentRow.Cells("SendSelect").Value = True Then
                        lSelect = lSelect + 1
                    End If
                Next
            End If

            '----Checking if the total number of selected users exceeds 100.
            ' ----This is used to update the progress bar.
            If lSelect >= 100 Then
                ' Example: 250 ticked rows give lUpdate = Math.Round(2.5) = 2 (round half to even)
                ' and a bar maximum of 100. The bar then advances when lMax is 0, 2, …, 198, which
                ' is exactly 100 steps. With fewer than 100 rows, each ticked row is one step.
                lUpdate = Math.Round((lSelect / 100))
                lSelect = 100
            Else
                lUpdate = 1
            End If

            With pProgress
                .lblMessage.Text = "Creating Output"
                .OutPutPath = m_Templates.OutputPath
                .pbBar.Maximum = CInt(lSelect)
                .pbBar.Value = 0
            End With

            ' Lets the progress form repaint before the long loop starts.
            Application.DoEvents()

            If .grdEmployees.RowCount Then
                For i = 0 To .grdEmployees.RowCount - 1
                    .grdEmployees.Row = i
                    ' Only ticked rows advance the bar, one for every lUpdate of them (lMax counts
                    ' those done), and at most lSelect times. This keeps Value at or below Maximum.
                    If .grdEmployees.CurrentRow.Cells("SendSelect").Value = True And lMax Mod lUpdate = 0 And lMax < lSelect * lUpdate Then
                        pProgress.pbBar.Value += 1
                    End If

                    If .grdEmployees.CurrentRow.Cells("SendSelect").Value = True Then

                        ' lMax counts every ticked row processed, including those whose merge
                        ' gives no output, and is reported to the progress form at the end.
                        lMax = lMax + 1
                        sSQL.Clear()
                        sSQL.Append("SELECT PE.TITLE, PE.FORENAME, PE.SURNAME, PE.ADDRESS1, PE.ADDRESS2, PE.ADDRESS3, PE.ADDRESS4, PE.POSTCODE, PE.AEASSESMENTDATE, PE.DeferDate, PP.NAME AS PensionProviderName ")
                        sSQL.Append("FROM PAY_EMPLOYEE AS PE LEFT JOIN PAY_PENSIONS AS PP ON PE.PENSIONLINK = PP.REFNO ")
                        sSQL.AppendFormat("WHERE PE.RefNo = {0}", .grdEmployees.CurrentRow.Cells("RefNo").Value)

                        ' Returns the one employee matched by RefNo. The LEFT JOIN keeps the
                        ' employee even with no matching pension, leaving PensionProviderName
                        ' null.
                        dt = Dac.ExecDataTable(sSQL.ToString)
                        Parser = New KCommsTemplateParser(TemplatePath, m_Templates.OutputPath, dt, m_Company)
                        Parser.setBookmarks()
                        ' ProcessBookmarks returns the path of the written file, or an empty or
                        ' blank string when nothing was produced. In that case no flag or log
                        ' entry is written.
                        strOutput = Parser.ProcessBookmarks
                        If String.IsNullOrEmpty(strOutput.Trim) Then
                            ' Print out returned an empty string. Usually due to it having no data.
                        Else
                            ' Strips the output folder and its separator. For example,
                            ' "C:\Out\Smith.doc" with OutputPath "C:\Out" gives "Smith.doc"; this
                            ' assumes the returned path starts with OutputPath.
                            strFilename = strOutput.Substring(m_Templates.OutputPath.Length + 1)
                            TempLogFileEntry = New KLogFileEntry(0, CLng(.grdEmployees.CurrentRow.Cells("Refno").Value), TemplatePath, Date.Today, _
                                                                 Environment.UserName, m_Templates.OutputPath, strFilename)
                            ' Stage 1 is written before the log entry, so the employee is flagged
                            ' even if the log write then fails.
                            setAENotificationSent(.grdEmployees.CurrentRow.Cells("RefNo").Value, 1)

                            If Not m_Logfile.WriteLogFile(m_Comms, TempLogFileEntry) Then
                                ' A failed log write only shows a message; the loop goes on with
                                ' the next row.
                                MsgBox("Unable to write log entry", MsgBoxStyle.Information, "Log File")
                            End If
                        End If
                    End If
                    ' Keeps the form and progress bar responsive between rows.
                    Application.DoEvents()
                Next
            End If
            pProgress.lmaxletters = lMax
            ' pProgress is ByRef, so clearing it here also clears the caller's reference.
            pProgress.Close()
            pProgress = Nothing
        End With
    End Sub

    Public Sub SelectAll() Implements IContext.SelectAll
        Dim i As Integer
        With m_Form
            .Cursor = Cursors.WaitCursor
            .SuspendLayout()
            If .grdEmployees.RowCount Then
                For i = 0 To .grdEmployees.RowCount - 1
                    .grdEmployees.Row = i
                    .grdEmployees.CurrentRow.Cells("SendSelect").Value = True
                Next
            End If
            .Cursor = Cursors.Default
            .ResumeLayout(False)
        End With
    End Sub

    ''' <summary>
    ''' Returns True as soon as any row is ticked, and False for an empty grid.
    ''' </summary>
    Public Function Selected() As Boolean Implements IContext.Selected
        Dim bReturn As Boolean = False
        Dim i As Integer
        With m_Form
            .SuspendLayout()
            If .grdEmployees.RowCount Then
                For i = 0 To .grdEmployees.RowCount - 1
                    .grdEmployees.Row = i
                    If .grdEmployees.CurrentRow.Cells("SendSelect").Value = True Then
                        bReturn = True
                        Exit For
                    End If
                Next
            End If
            .ResumeLayout(False)
        End With
        Return bReturn
    End Function

    Public Sub Show() Implements IContext.Show

        Dim strSQL As String = String.Empty

        Try
            ' Sets Dac.DataPath to the linked path on every call, replacing any VirtualStore path
            ' chosen in the ApplicationSettings setter.
            Dac.DataPath = m_Comms.LinkedDataPath

            With m_Form
                .Text = "Payroll" & " - " & m_Company.CompanyName
                .Stage = m_Comms.LinkedStage
                ' With a linked table, only employees whose Employee_ID appears in TEMP_TABLE are
                ' listed, ordered by TEMP_TABLE's Refno; otherwise all employees are listed.
                If m_Comms.LinkedTable = True Then
                    strSQL = "SELECT PE.Refno,PE.Employee_ID,PE.DEPT,PE.SURNAME,PE.FORENAME,PE.DOB,PE.AESTATUS, PE.AENotificationSent FROM PAY_EMPLOYEE AS PE INNER JOIN TEMP_TABLE AS TT ON PE.Employee_ID = TT.Employee_ID order by tt.Refno"
                Else
                    strSQL = "SELECT Refno,Employee_ID,DEPT,SURNAME,FORENAME,DOB,AESTATUS, AENotificationSent FROM PAY_EMPLOYEE"
                End If
                .GridDataTable = Dac.ExecDataTable(strSQL)
                ' Must follow setting GridDataTable, since it looks up the DEPT column on the
                ' grid's root table.
                Call setDepartmentList()
                .MdiParent = MDIComms
                .SetVisualStyleManager(MDIComms.VisualStyleManager1)
                .Show()

                Dim i As Integer
                ' A non-zero LinkedRefno ticks the first grid row with that RefNo, after the form
                ' is shown; if no row matches, nothing is ticked.
                If m_Comms.LinkedRefno Then
                    With m_Form
                        For i = 0 To .grdEmployees.RowCount - 1
                            .grdEmployees.Row = i
                            If .grdEmployees.CurrentRow.Cells("RefNo").Value = m_Comms.LinkedRefno Then
                                .grdEmployees.CurrentRow.Cells("SendSelect").Value = True
                                Exit For
                            End If
                        Next
                    End With
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Turns the DEPT column into a value list that shows each SYS_LOOKUP description (TYPE 'DP')
    ''' in place of its code.
    ''' </summary>
    Private Sub setDepartmentList()

        Dim depts As Janus.Windows.GridEX.GridEXColumn
        Dim dt As DataTable
        Dim dr As DataRow
        Dim vlist As Janus.Windows.GridEX.GridEXValueListItemCollection


        Try
            depts = m_Form.grdEmployees.RootTable.Columns("DEPT")
            dt = Dac.ExecDataTable("SELECT CODE,DESC FROM SYS_LOOKUP WHERE [TYPE] = 'DP'")
            depts.HasValueList = True
            vlist = depts.ValueList

            '---This is to populate the value list of the 'DEPT' field for the Grid.
            For Each dr In dt.Rows
                vlist.Add(dr("CODE"), CStr(dr("DESC")))
            Next
            ' Compares on the displayed description text rather than the code, and groups by
            ' value.
            depts.CompareTarget = Janus.Windows.GridEX.ColumnCompareTarget.Text
            depts.DefaultGroupInterval = Janus.Windows.GridEX.GroupInterval.Value
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes pStage into AENotificationSent for the employee and returns True when at least one
    ''' row was updated; database errors are rethrown to the caller.
    ''' </summary>
    Private Function setAENotificationSent(ByVal pRefNo As Long, pStage As Long) As Boolean
        Dim bReturn As Boolean = False
        Try
            bReturn = Not (Dac.ExecNonQuery("UPDATE PAY_EMPLOYEE SET AENotificationSent = " & pStage.ToString & " WHERE RefNo = " & pRefNo.ToString) = 0)

        Catch ex As Exception
            Throw ex
        End Try
        Return bReturn
    End Function
#End Region
End Class

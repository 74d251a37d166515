Imports System.Threading
Imports AEDataAccessLayer
Imports AEShared
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports PridaVia

''' <summary>
''' Runs every test on a single-threaded apartment, as the forms and dialogs opened here expect.
''' </summary>
<Apartment(ApartmentState.STA)>
Public Class LetterTests

    ''' <summary>
    ''' Backslashed data path of this test's company; Letter points Dac back at it before querying.
    ''' </summary>
    Private m_DataPath As String
    Private m_Output As String

    ''' <summary>
    ''' Runs before every test, giving each a new company in a new temp folder, so edits like
    ''' nulling an address line never reach another test.
    ''' </summary>
    <SetUp>
    Public Sub MakeCompany()
        m_DataPath = TestCompany.Make()
        m_Output = TestCompany.Folder & "/letters"
        IO.Directory.CreateDirectory(m_Output)
    End Sub

    ''' <summary>
    ''' The sample template as the template manager's tree gives it.
    ''' </summary>
    Private ReadOnly Property Template As String
        Get
            ' Folder uses forward slashes, so it is rewritten with backslashes; the template sits
            ' in the Data folder that Make's script fills.
            Return TestCompany.Folder.Replace("/", "\") & "\Data\Templates\Enrolment Letter.docx"
        End Get
    End Property

    ''' <summary>
    ''' The text of each paragraph of a letter.
    ''' </summary>
    Private Function Paragraphs(ByVal pFile As String) As List(Of String)
        Using Letter As WordprocessingDocument = WordprocessingDocument.Open(pFile, False)
            ' Elements takes only the body's direct paragraphs, and joining each one's Text
            ' descendants makes a paragraph split over runs or fields read as one string, while an
            ' empty paragraph gives "".
            Return Letter.MainDocumentPart.Document.Body.Elements(Of Paragraph).Select(Function(Para) String.Concat(Para.Descendants(Of Text).Select(Function(Part) Part.Text))).ToList
        End Using
    End Function

    ''' <summary>
    ''' Fills the template for one employee as PrintOut does.
    ''' </summary>
    Private Function Letter(ByVal pRefNo As Integer, Optional ByVal pTemplate As String = Nothing) As String
        Dac.DataPath = m_DataPath
        ' LEFT JOIN keeps the employee when no pension is linked, with a null provider name.
        Dim Employee As DataTable = Dac.ExecDataTable("SELECT PE.TITLE, PE.FORENAME, PE.SURNAME, PE.ADDRESS1, PE.ADDRESS2, PE.ADDRESS3, PE.ADDRESS4, PE.POSTCODE, PE.AEASSESMENTDATE, PE.DeferDate, PP.NAME AS PensionProviderName " &
                                                      "FROM PAY_EMPLOYEE AS PE LEFT JOIN PAY_PENSIONS AS PP ON PE.PENSIONLINK = PP.REFNO WHERE PE.RefNo = " & pRefNo)
        Dim Parser As New KCommsTemplateParser(If(pTemplate, Template), m_Output, Employee, New PayrollCompany(m_DataPath))
        ' ProcessBookmarks returns the written letter's path, which callers open or compare.
        Parser.setBookmarks()
        Return Parser.ProcessBookmarks()
    End Function

    <Test>
    Public Sub GenerateWritesALetterRowAndFlagPerTickedEmployee()
        Dim Context As IContext = TestScreen.Start(New TestLinks(m_DataPath))
        Context.TemplateHandler.OutputPath = m_Output
        Dim List As frmPayrollList = TestScreen.EmployeeList
        ' Each row is made current before its SendSelect cell is ticked, since CurrentRow follows
        ' Row.
        For Each Row As Integer In {0, 1}
            List.grdEmployees.Row = Row
            List.grdEmployees.CurrentRow.Cells("SendSelect").Value = True
        Next

        Dim Progress As New frmProgress With {.TemplatePath = Template, .ProgramContext = Context}
        ' Answering presses OK on each message box and returns them, so ShowDialog cannot block
        ' the test.
        Dim Shown As List(Of String) = TestScreen.Answering(DialogResult.OK, Sub() Progress.ShowDialog())

        Assert.AreEqual({"Information: 2 letters have been generated and can be found in the folder " & vbCrLf & m_Output}, Shown)
        ' Sorted, so index 0 is first alphabetically; a name begins with the template name,
        ' surname, underscore, forename and underscore.
        Dim Letters As String() = IO.Directory.GetFiles(m_Output).Select(AddressOf IO.Path.GetFileName).OrderBy(Function(Name) Name).ToArray
        Assert.AreEqual(2, Letters.Length)
        StringAssert.StartsWith("Enrolment LetterAdams_Alan_", Letters(0))
        Dim Rows As DataTable = Dac.ExecDataTable("SELECT EMP_RefNo, FileName, Location FROM sys_DocumentTrace ORDER BY EMP_RefNo")
        Assert.AreEqual({1L, 2L}, Rows.Rows.Cast(Of DataRow).Select(Function(Row) Row("EMP_RefNo")).ToArray)
        Assert.AreEqual(Letters, Rows.Rows.Cast(Of DataRow).Select(Function(Row) Row("FileName")).ToArray)
        Assert.AreEqual(m_Output, Rows.Rows(0)("Location"))
        ' Refs 1 and 2 were ticked and 4 was not, so a sum of 2 over the three counts the flags
        ' that generating set.
        Assert.AreEqual(2, Dac.ExecScalar("SELECT SUM(AENotificationSent) FROM PAY_EMPLOYEE WHERE RefNo IN (1, 2, 4)"))
    End Sub

    <Test>
    Public Sub AnErrorWhileGeneratingIsShownAndTheProgressCloses()
        Dim Context As IContext = TestScreen.Start(New TestLinks(m_DataPath))
        TestScreen.EmployeeList.grdEmployees.Row = 0
        TestScreen.EmployeeList.grdEmployees.CurrentRow.Cells("SendSelect").Value = True
        ' Plain text under a .docx name, so opening it as a Word package fails.
        IO.File.WriteAllText(TestCompany.Folder & "/Broken.docx", "not a document")
        Dim Progress As New frmProgress With {.TemplatePath = TestCompany.Folder.Replace("/", "\") & "\Broken.docx", .ProgramContext = Context}
        ' Single fails unless exactly one box was shown; its text ends with the step where the
        ' error arose.
        StringAssert.EndsWith("ProcessBookMarks() - Opening Template", TestScreen.Answering(DialogResult.OK, Sub() Progress.ShowDialog()).Single)
        Assert.IsFalse(Progress.Visible)
    End Sub

    <Test>
    Public Sub GenerateWithNobodyTickedSaysSo()
        TestScreen.Start(New TestLinks(m_DataPath))
        Dim Shown As List(Of String) = TestScreen.Answering(DialogResult.OK, Sub() TestScreen.ClickItem(TestScreen.Main.mdiButtonBar, "btnPrint"))
        Assert.AreEqual({"Print: You need to select at least one employee!"}, Shown)
    End Sub

    <Test>
    Public Sub FieldsAreFilledAddressPackedAndUnknownFieldsBlanked()
        Dim Text As List(Of String) = Paragraphs(Letter(2))
        Assert.AreEqual({"Harbour Bakery Ltd", "4 Quay Street", "PH1 2AB", Now.ToString("dd MMMM yyyy"), "Ms Beth Brown"}, Text.Take(5))
        ' A slot left without a value becomes an empty paragraph.
        Assert.AreEqual({"3 Rope Walk", "Porthaven", "Kernshire", "PH3 4EF", ""}, Text.Skip(5).Take(5))
        Assert.AreEqual("Dear Ms Brown,", Text(10))
        StringAssert.Contains("you are enrolled with Northern Pension Trust.", Text(11))
        ' An unknown field is blanked, so nothing stands between "Payroll number:" and the full
        ' stop.
        StringAssert.Contains("Deferred to: " & New PayrollCompany(m_DataPath).DeferDate & ". Payroll number: .", Text(11))
        Assert.AreEqual("Yours sincerely, Joan Baker", Text(12))
    End Sub

    <Test>
    Public Sub ANullAddressLineIsLeftOut()
        ' With the second line null the rest move up: three values fill the first slots and the
        ' last two are empty.
        Dac.ExecNonQuery("UPDATE PAY_EMPLOYEE SET ADDRESS2 = NULL WHERE RefNo = 1")
        Assert.AreEqual({"12 Mill Lane", "Porthaven", "PH2 3CD", "", ""}, Paragraphs(Letter(1)).Skip(5).Take(5))
    End Sub

    ''' <summary>
    ''' Simple fields after a filled one: one whose run has no properties, one with no run and an
    ''' unknown one with no run. Each is left as it is.
    ''' </summary>
    <Test>
    Public Sub SimpleFieldsWithoutARunOrItsPropertiesAreLeftAsTheyAre()
        ' The package is saved when Using ends, so it is complete before Letter opens it.
        Using Document As WordprocessingDocument = WordprocessingDocument.Create(TestCompany.Folder & "/Fields.docx", DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Document.AddMainDocumentPart().Document = New Document(New Body(New Paragraph(
                New SimpleField(New Run(New RunProperties(New Bold), New Text("«EmployeeSurname»"))) With {.Instruction = " MERGEFIELD EmployeeSurname "},
                New SimpleField(New Run(New Text("«EmployeeForename»"))) With {.Instruction = " MERGEFIELD EmployeeForename "},
                New SimpleField() With {.Instruction = " MERGEFIELD EmployeeTitle "},
                New SimpleField() With {.Instruction = " MERGEFIELD Unknown "})))
        End Using
        Using Filled As WordprocessingDocument = WordprocessingDocument.Open(Letter(1, TestCompany.Folder.Replace("/", "\") & "\Fields.docx"), False)
            ' Fields with no run add no Run, leaving only the surname and forename ones.
            Dim Runs As List(Of Run) = Filled.MainDocumentPart.Document.Body.Descendants(Of Run).ToList
            Assert.AreEqual({"Adams", "«EmployeeForename»"}, Runs.Select(Function(Part) Part.InnerText))
            ' Filling swaps the text but keeps the run's bold, and the unfilled run gets no
            ' RunProperties added.
            Assert.IsNotNull(Runs(0).RunProperties.Bold)
            Assert.IsNull(Runs(1).RunProperties)
        End Using
    End Sub

    <Test>
    Public Sub DeferDateIsBlankWhenTheCompanyDoesNotDefer()
        Dac.ExecNonQuery("UPDATE sys_Company SET DEFER = 0")
        StringAssert.Contains("Deferred to: . Payroll", Paragraphs(Letter(1))(11))
    End Sub

    <Test>
    Public Sub ASecondLetterInTheSameMinuteIsNumberedTwo()
        ' The name ends in a bracketed counter: when "(1).docx" is already taken, the next call
        ' writes "(2).docx".
        Dim First As String = Letter(1)
        Assert.AreEqual(First.Replace("(1).docx", "(2).docx"), Letter(1))
    End Sub

End Class

Imports System.Data.Common
Imports AEDataAccessLayer
Imports AEShared

Public Class CompanyDataTests

    Private m_DataPath As String

    <SetUp>
    Public Sub MakeCompany()
        ' Runs before every test; the counts below (four employees, RefNo 1 for the first trace
        ' row) assume Make gives the company the same starting state each time.
        m_DataPath = TestCompany.Make()
    End Sub

    <Test>
    Public Sub CompanyLoadsEveryFieldAndNullGivesEmptyText()
        ' Blanking Title checks that a null column loads as empty text: it is the ContactTitle
        ' asserted as "" below.
        Dac.ExecNonQuery("UPDATE sys_Company SET Title = NULL")
        Dim Company As New PayrollCompany(m_DataPath)
        Assert.AreEqual("Harbour Bakery Ltd", Company.CompanyName)
        Assert.AreEqual({"4 Quay Street", "Old Town", "Porthaven", "", "PH1 2AB"}, {Company.Address1, Company.Address2, Company.Address3, Company.Address4, Company.Postcode})
        Assert.AreEqual({"", "Joan", "Baker"}, {Company.ContactTitle, Company.ContactForename, Company.ContactSurname})
        Assert.IsTrue(Company.Defer)
        ' Only the year is checked, so these pass whatever date format the text takes.
        StringAssert.Contains("2027", Company.DeferDate)
        StringAssert.Contains("2026", Company.AEStaging)
    End Sub

    <Test>
    Public Sub LogWritesEntriesWithEveryValueAndReadsThemBack()
        Dim Log As New PayrollLogFileContext
        Dim Links As absApplicationSettings = TestCompany.Links(m_DataPath)
        Dim Made As New Date(2026, 12, 1)

        ' Each entry is given RefNo 0, and the read-back below shows the table numbering them 1,
        ' 2, 3 in insert order; the shorter constructors leave out the stage and, for the last
        ' entry, the file name.
        Assert.IsTrue(Log.WriteLogFile(Links, New KLogFileEntry(0, 2, "Letter.docx", Made, "clerk", "\out", 1, "Stage one", "Letter2.docx")))
        Assert.AreEqual(0, Log.WriteLogFile(Links, New List(Of KLogFileEntry) From {New KLogFileEntry(0, 3, "T.docx", Made, "clerk", "\out", "T3.docx"), New KLogFileEntry(0, 4, "T.docx", Made, "clerk", "\out")}))

        Dim Row As DataRow = Dac.ExecDataTable("SELECT * FROM sys_DocumentTrace WHERE EMP_RefNo = 2").Rows(0)
        ' StageNumber is compared as text, so the test does not depend on the column's numeric
        ' type.
        Assert.AreEqual({"Letter.docx", "clerk", "\out", "1", "Stage one", "Letter2.docx"}, {Row("Template"), Row("CreatedBy"), Row("Location"), Row("StageNumber").ToString, Row("StageText"), Row("FileName")})
        Assert.AreEqual(Made, Row("DateCreated"))

        Dim Entries As List(Of KLogFileEntry) = Log.ReadLogFile(Links)
        Assert.AreEqual(3, Entries.Count)
        Assert.AreEqual({1L, 2L, 3L}, Entries.Select(Function(Entry) Entry.RefNo).ToArray)
        Assert.AreEqual("Stage one", Entries(0).StageText)
        Assert.AreEqual("T3.docx", Entries(1).sFilename)
        Assert.AreEqual(Made, Entries(2).DateCreated)
    End Sub

    <Test>
    Public Sub TemplatePathsComeFromTheIniTheDatabaseFolderAndTheCompany()
        Dim Links As absApplicationSettings = TestCompany.Links(m_DataPath)
        Dim Templates As New PayrollTemplatesContext(Links, New PayrollCompany(m_DataPath))
        ' Everything up to and including the last backslash: a data path ending \co1\company.mdb
        ' gives a folder ending \co1\, and a path with no backslash gives empty text.
        Dim CompanyFolder As String = m_DataPath.Substring(0, m_DataPath.LastIndexOf("\") + 1)

        Assert.AreEqual(TestCompany.Folder.Replace("/", "\") & "\Data\Templates\", Templates.MasterPath)
        Assert.AreEqual(CompanyFolder & "Templates\", Templates.SpecificPath)
        Assert.AreEqual(CompanyFolder & "DOCUMENTS\", Templates.OutputPath)
        Assert.IsTrue(IO.Directory.Exists(Templates.MasterPath) AndAlso IO.Directory.Exists(Templates.OutputPath))

        ' Save writes SpecificPath to Company.ini under a section named after the company and
        ' OutputPath to sys_Company.DOCXSAVELOCATION; a fresh context then reads the saved output
        ' path in place of the DOCUMENTS folder.
        Templates.OutputPath = "\letters\out"
        Assert.IsTrue(Templates.Save())
        Assert.AreEqual(Templates.SpecificPath, New INIFile(TestCompany.Folder & "/Data/Company.ini").GetString(New PayrollCompany(m_DataPath).CompanyName, "SpecificTemplatePath", ""))
        Assert.AreEqual("\letters\out", Dac.ExecScalarString("SELECT DOCXSAVELOCATION FROM sys_Company"))
        Assert.AreEqual("\letters\out", New PayrollTemplatesContext(Links, New PayrollCompany(m_DataPath)).OutputPath)
    End Sub

    <Test>
    Public Sub ScalarsGiveTheirTypeAndTheirEmptyCases()
        ' A count gives 4 and a query with no row gives 0, but DOCXSAVELOCATION, empty in a new
        ' company, cannot be made an Integer and throws.
        Assert.AreEqual(4, Dac.ExecScalar("SELECT COUNT(*) FROM PAY_EMPLOYEE"))
        Assert.AreEqual(0, Dac.ExecScalar("SELECT RefNo FROM PAY_EMPLOYEE WHERE RefNo = 99"))
        Assert.Throws(Of InvalidCastException)(Sub() Dac.ExecScalar("SELECT DOCXSAVELOCATION FROM sys_Company"))

        Assert.AreEqual(2.5, Dac.ExecScalarValue("SELECT 2.5"))
        ' The same column gives 0.0 here and "" from ExecScalarString, while a missing row gives
        ' Nothing from ExecScalarString rather than empty text.
        Assert.AreEqual(0.0, Dac.ExecScalarValue("SELECT DOCXSAVELOCATION FROM sys_Company"))

        Assert.AreEqual("Beth", Dac.ExecScalarString("SELECT FORENAME FROM PAY_EMPLOYEE WHERE RefNo = 2"))
        Assert.AreEqual("", Dac.ExecScalarString("SELECT DOCXSAVELOCATION FROM sys_Company"))
        Assert.IsNull(Dac.ExecScalarString("SELECT FORENAME FROM PAY_EMPLOYEE WHERE RefNo = 99"))
    End Sub

    <Test>
    Public Sub TablesRowCountsIdentityAndNullParameters()
        Assert.AreEqual(4, Dac.ExecDataTable("SELECT * FROM PAY_EMPLOYEE").Rows.Count)
        Assert.AreEqual(3, Dac.ExecNonQuery("UPDATE PAY_EMPLOYEE SET AESTATUS = 'Eligible' WHERE AENotificationSent = 0"))

        ' A parameter given Nothing is stored as NULL, and the call returns the new row's id, 1
        ' because this test's trace table starts empty.
        Dim NewRefNo As Integer = Dac.ExecNonQueryParam("INSERT INTO sys_DocumentTrace (EMP_RefNo, Template) VALUES (@Emp, @Template)",
                                                        {CType(Dac.Parameter("@Emp", 1), DbParameter), CType(Dac.Parameter("@Template", Nothing), DbParameter)})
        Assert.AreEqual(1, NewRefNo)
        Assert.AreEqual(1, Dac.ExecScalar("SELECT COUNT(*) FROM sys_DocumentTrace WHERE Template IS NULL"))

        ' The call returns the rows changed: two move from dept 01, and with the one already in 03
        ' the parameterised select then finds three.
        Assert.AreEqual(2, Dac.ExecNonQueryParamNoScalar("UPDATE PAY_EMPLOYEE SET DEPT = @Dept WHERE DEPT = '01'", {CType(Dac.Parameter("@Dept", "03"), DbParameter)}))
        Assert.AreEqual(3, Dac.ExecuteDataTable("SELECT * FROM PAY_EMPLOYEE WHERE DEPT = @Dept", CType(Dac.Parameter("@Dept", "03"), DbParameter)).Rows.Count)
    End Sub

    ''' <summary>
    ''' Once its reader is closed, or its command has failed, ExecReader leaves the database file
    ''' open nowhere in this process.
    ''' </summary>
    <Test, Apartment(Threading.ApartmentState.STA)>
    Public Sub ReaderLeavesNoConnectionOpen()
        Using Reader As DbDataReader = Dac.ExecReader("SELECT FORENAME FROM PAY_EMPLOYEE ORDER BY RefNo")
            Assert.IsTrue(Reader.Read())
            Assert.AreEqual("Alan", Reader("FORENAME"))
        End Using
        ' A missing table makes ExecReader return Nothing after one message box, which the STA
        ' apartment lets show and TestScreen.Answering answers with OK and reports as one.
        Assert.AreEqual(1, TestScreen.Answering(DialogResult.OK, Sub() Assert.IsNull(Dac.ExecReader("SELECT FORENAME FROM NoSuchTable"))).Count)

        ' ls -l on /proc/<pid>/fd lists the target of each file this process holds open, so the
        ' database file must be absent once the reader is closed or has failed; this relies on
        ' Linux's /proc.
        Dim Listing As New ProcessStartInfo("ls", "-l /proc/" & Process.GetCurrentProcess.Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using Files As Process = Process.Start(Listing)
            StringAssert.DoesNotContain(TestCompany.Folder & "/co1/company.mdb", Files.StandardOutput.ReadToEnd)
        End Using
    End Sub

End Class

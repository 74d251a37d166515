' Fills the absCompany fields from the first row of sys_Company at the given data path. The
' constructor stores the path through the base and then queries straight away, so each instance
' holds the values read when it was built. Null columns become empty strings.
Imports AEDataAccessLayer

Public Class PayrollCompany
    Inherits absCompany


    Public Sub New(ByVal pDataPath As String)

        MyBase.New(pDataPath)
        ' The base constructor has already set m_DataPath, which GetCompanyDetail needs before it
        ' queries.
        GetCompanyDetail()
    End Sub


    Public Overrides Sub GetCompanyDetail()

        ' Dac is pointed at this company's data path before the query, so the query reads that
        ' path's sys_Company.
        Dac.DataPath = m_DataPath
        Dim dt As DataTable = Dac.ExecDataTable("SELECT Company_Name, Address1, Address2, Address3, Address4, Postcode, Title, Forename, Surname,DEFERDATE,DEFER,AEStagingDAte FROM sys_Company")
        Dim dr As DataRow = Nothing
        ' Count is an Integer used as a condition, so any nonzero count is True. With no rows,
        ' every field keeps its empty-string default.
        If dt.Rows.Count Then
            dr = dt.Rows(0)
            ' IIf turns DBNull into an empty string, and CStr converts any other value to text.
            m_CompanyName = CStr(IIf(IsDBNull(dr("Company_Name")) = True, "", dr("Company_Name")))
            m_Address1 = CStr(IIf(IsDBNull(dr("Address1")) = True, "", dr("Address1")))
            m_Address2 = CStr(IIf(IsDBNull(dr("Address2")) = True, "", dr("Address2")))
            m_Address3 = CStr(IIf(IsDBNull(dr("Address3")) = True, "", dr("Address3")))
            m_Address4 = CStr(IIf(IsDBNull(dr("Address4")) = True, "", dr("Address4")))
            m_Postcode = CStr(IIf(IsDBNull(dr("Postcode")) = True, "", dr("Postcode")))
            m_ContactTitle = CStr(IIf(IsDBNull(dr("Title")) = True, "", dr("Title")))
            m_ContactForename = CStr(IIf(IsDBNull(dr("Forename")) = True, "", dr("Forename")))
            m_ContactSurname = CStr(IIf(IsDBNull(dr("Surname")) = True, "", dr("Surname")))
            ' Defer is kept as text. absCompany.Defer treats only "0" as False, so a null column
            ' here later reads as deferred.
            m_defer = CStr(IIf(IsDBNull(dr("Defer")) = True, "", dr("Defer")))
            m_deferdate = CStr(IIf(IsDBNull(dr("DEFERDATE")) = True, "", dr("DEFERDATE")))
            m_StagingDate = CStr(IIf(IsDBNull(dr("AEStagingDAte")) = True, "", dr("AEStagingDAte")))
        End If
    End Sub


End Class

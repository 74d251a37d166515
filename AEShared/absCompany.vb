''' <summary>
''' Base for company name, address, contact, deferral and staging details held as strings, each
''' starting empty. A subclass's GetCompanyDetail loads them from the store at m_DataPath. The
''' constructor only records that path, so a subclass has to call GetCompanyDetail itself, as
''' PayrollCompany does in its constructor. Defer is the only property that derives a value rather
''' than returning a field.
''' </summary>
Public MustInherit Class absCompany

    Protected m_CompanyName As String = String.Empty
    Protected m_Address1 As String = String.Empty
    Protected m_Address2 As String = String.Empty
    Protected m_Address3 As String = String.Empty
    Protected m_Address4 As String = String.Empty
    Protected m_Postcode As String = String.Empty
    Protected m_DataPath As String = String.Empty
    Protected m_ContactTitle As String = String.Empty
    Protected m_ContactForename As String = String.Empty
    Protected m_ContactSurname As String = String.Empty
    ''' <summary>
    ''' These stay as text, and no date or number parsing happens in this class.
    ''' </summary>
    protected m_StagingDate as String= string.empty
    protected m_defer as string = string.empty
    protected m_deferdate as string = string.empty
    Public MustOverride Sub GetCompanyDetail()
    ''' <summary>
    ''' Stores the path only and loads nothing, so all fields stay empty until GetCompanyDetail
    ''' runs.
    ''' </summary>
    Public Sub New(ByVal pDataPath As String)
        m_DataPath = pDataPath
    End Sub
    Public ReadOnly Property CompanyName() As String
        Get
            Return m_CompanyName
        End Get
    End Property
    Public ReadOnly Property Address1() As String
        Get
            Return m_Address1
        End Get
    End Property
    Public ReadOnly Property Address2() As String
        Get
            Return m_Address2
        End Get
    End Property
    Public ReadOnly Property Address3() As String
        Get
            Return m_Address3
        End Get
    End Property
    Public ReadOnly Property Address4() As String
        Get
            Return m_Address4
        End Get
    End Property
    Public ReadOnly Property Postcode() As String
        Get
            Return m_Postcode
        End Get
    End Property
    Public ReadOnly Property ContactTitle() As String
        Get
            Return m_ContactTitle
        End Get
    End Property
    Public ReadOnly Property ContactForename() As String
        Get
            Return m_ContactForename
        End Get
    End Property
    Public ReadOnly Property ContactSurname() As String
        Get
            Return m_ContactSurname
        End Get
    End Property
    ''' <summary>
    ''' Only the exact text "0" gives False. For example, "0" gives False, while "1", "N" or a field
    ''' that was never loaded all give True.
    ''' </summary>
    public Readonly Property Defer() as boolean
        get
            if m_defer = "0" then
                return false
            end if
            return true
        end get
    end Property
    ''' <summary>
    ''' The date text is returned as loaded, without any parsing or format check.
    ''' </summary>
    public Readonly property DeferDate() as string
        get
            return m_deferdate
        end get
    end property
    ''' <summary>
    ''' The value comes from the staging-date field and, like DeferDate, is returned unparsed.
    ''' </summary>
    public Readonly property AEStaging as string
        get
            return m_stagingdate
        end get
    end property
End Class

''' <summary>
''' Carries one log entry as fixed values set only through a constructor and read through read-only
''' properties. The shorter overloads default the stage number to 0 and the stage text and filename
''' to empty strings, so no string property returns Nothing unless the caller passed Nothing.
''' </summary>
Public Class KLogFileEntry

    Private m_RefNo As Long
    Private m_Emp_RefNo As Long
    Private m_Template As String
    Private m_DateCreated As Date
    Private m_CreatedBy As String
    Private m_Location As String
    Private m_StageNumber As Long
    Private m_StageText As String
    Private m_Filename As String

    'some overloads
    Public Sub New(ByVal pRefno As Long, ByVal pEmp_RefNo As Long, ByVal pTemplate As String, ByVal pDateCreated As Date, ByVal pCreatedBy As String, ByVal pLocation As String, ByVal pStageNumber As Long, ByVal pStageText As String, ByVal pFilename As String)
        m_RefNo = pRefno
        m_Emp_RefNo = pEmp_RefNo
        m_Template = pTemplate
        m_DateCreated = pDateCreated
        m_CreatedBy = pCreatedBy
        m_Location = pLocation
        m_StageNumber = pStageNumber
        m_StageText = pStageText
        m_Filename = pFilename
    End Sub

    ''' <summary>
    ''' Use this overload when a stage number is known but there is no text or file. It differs from
    ''' the filename overload only in the type of its last parameter, so a Long argument picks this
    ''' one.
    ''' </summary>
    Public Sub New(ByVal pRefno As Long, ByVal pEmp_RefNo As Long, ByVal pTemplate As String, ByVal pDateCreated As Date, ByVal pCreatedBy As String, ByVal pLocation As String, ByVal pStageNumber As Long)
        m_RefNo = pRefno
        m_Emp_RefNo = pEmp_RefNo
        m_Template = pTemplate
        m_DateCreated = pDateCreated
        m_CreatedBy = pCreatedBy
        m_Location = pLocation
        m_StageNumber = pStageNumber
        ' Empty strings rather than Nothing let readers use StageText and sFilename without a null
        ' check.
        m_StageText = ""
        m_Filename = ""
    End Sub


    Public Sub New(ByVal pRefno As Long, ByVal pEmp_RefNo As Long, ByVal pTemplate As String, ByVal pDateCreated As Date, ByVal pCreatedBy As String, ByVal pLocation As String)
        m_RefNo = pRefno
        m_Emp_RefNo = pEmp_RefNo
        m_Template = pTemplate
        m_DateCreated = pDateCreated
        m_CreatedBy = pCreatedBy
        m_Location = pLocation
        ' Stage defaults to 0 here, unlike LinkedStage in absApplicationSettings, which starts at
        ' -1.
        m_StageNumber = 0
        m_StageText = ""
        m_Filename = ""
    End Sub

    ''' <summary>
    ''' The last parameter is a String, so a filename argument resolves here rather than to the
    ''' seven-argument stage overload. The stage number then stays 0.
    ''' </summary>
    Public Sub New(ByVal pRefno As Long, ByVal pEmp_RefNo As Long, ByVal pTemplate As String, ByVal pDateCreated As Date, ByVal pCreatedBy As String, ByVal pLocation As String, ByVal pFilename As String)
        m_RefNo = pRefno
        m_Emp_RefNo = pEmp_RefNo
        m_Template = pTemplate
        m_DateCreated = pDateCreated
        m_CreatedBy = pCreatedBy
        m_Location = pLocation
        m_StageNumber = 0
        m_StageText = ""
        m_Filename = pFilename
    End Sub


    Public ReadOnly Property RefNo() As Long
        Get
            Return m_RefNo
        End Get
    End Property
    Public ReadOnly Property Emp_RefNo() As Long
        Get
            Return m_Emp_RefNo
        End Get
    End Property
    Public ReadOnly Property Template() As String
        Get
            Return m_Template
        End Get
    End Property
    Public ReadOnly Property DateCreated() As Date
        Get
            Return m_DateCreated
        End Get
    End Property
    Public ReadOnly Property CreatedBy() As String
        Get
            Return m_CreatedBy
        End Get
    End Property
    Public ReadOnly Property Location() As String
        Get
            Return m_Location
        End Get
    End Property
    Public ReadOnly Property StageNumber() As Long
        Get
            Return m_StageNumber
        End Get
    End Property
    Public ReadOnly Property StageText() As String
        Get
            Return m_StageText
        End Get
    End Property
    ''' <summary>
    ''' Returns the filename passed to the nine-argument or filename overload; for the other
    ''' overloads it is an empty string.
    ''' </summary>
    Public ReadOnly Property sFilename() As String
        Get
            Return m_Filename
        End Get
    End Property
End Class

''' <summary>
''' Holds values that another program passes in when it starts this one. A subclass's
''' Get_EnvironmentLinks fills the protected fields, and the properties expose them. Until that
''' call, every property returns the defaults below.
''' </summary>
Public MustInherit Class absApplicationSettings

    Protected m_LinkedProgram As String = Nothing
    Protected m_LinkedDataPath As String = Nothing
    ''' <summary>
    ''' 0 stands for no reference number until a "-rn" or "-refno" value replaces it.
    ''' </summary>
    Protected m_LinkedRefNo As Long = 0
    Protected m_LinkedGUID As String = Nothing
    Protected m_LinkedAdminPassword As String = Nothing
    ''' <summary>
    ''' -1 marks that no stage was supplied, which keeps it distinct from a passed stage of 0.
    ''' </summary>
    Protected m_LinkedStage As Long = -1
    ''' <summary>
    ''' Becomes True only when the "-tbl" or "-table" flag is present; the flag's value is never
    ''' read.
    ''' </summary>
    Protected m_LinkedTable As Boolean = False


    ''' <summary>
    ''' This must run before the properties are read, and it throws when the arguments are absent or
    ''' malformed.
    ''' </summary>
    Public MustOverride Sub Get_EnvironmentLinks()

    Public ReadOnly Property LinkedProgram() As String
        Get
            Return m_LinkedProgram
        End Get
    End Property

    Public ReadOnly Property LinkedRefno() As Long
        Get
            Return m_LinkedRefNo
        End Get
    End Property
    Public ReadOnly Property LinkedGUID() As String
        Get
            Return m_LinkedGUID
        End Get
    End Property
    ''' <summary>
    ''' LinkedDataPath is the only writable property, so the data path can be changed after the
    ''' links have been read.
    ''' </summary>
    Public Property LinkedDataPath() As String
        Get
            Return m_LinkedDataPath
        End Get
        Set(ByVal value As String)
            m_LinkedDataPath = value
        End Set
    End Property
    Public ReadOnly Property LinkedAdminPassword() As String
        Get
            Return m_LinkedAdminPassword
        End Get
    End Property
    Public ReadOnly Property LinkedStage() As Long
        Get
            Return m_LinkedStage
        End Get
    End Property
    Public ReadOnly Property LinkedTable() As Boolean
        Get
            Return m_LinkedTable
        End Get
    End Property


End Class

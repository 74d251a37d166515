''' <summary>
''' Base for template path handling. It keeps master, specific and output paths plus a dirty flag.
''' Subclasses supply loading through the Get methods and persistence through the Write methods and
''' Save. Each path setter marks the object dirty only when the new text differs without regard to
''' case, and IsDirty exposes that flag to subclasses.
''' </summary>
Public MustInherit Class absTemplates

    Protected m_Comms As absApplicationSettings
    Protected m_MasterPath As String = String.Empty
    Protected m_SpecificPath As String = String.Empty
    Protected m_OutputPath As String = String.Empty
    ''' <summary>
    ''' Only the path setters set this flag, and nothing in this class clears it.
    ''' </summary>
    Protected m_Dirty As Boolean = False
    ''' <summary>
    ''' No property exposes the company object here, so only subclasses read or assign it.
    ''' </summary>
    Protected m_Company As absCompany


    Protected MustOverride Function GetMasterTemplatePath() As String
    Protected MustOverride Function GetSpecificTemplatePath() As String
    Protected MustOverride Function WriteSpecificTemplatePath() As Boolean
    Protected MustOverride Function GetOutputPath() As String
    Protected MustOverride Function WriteOutputPath() As Boolean
    Public MustOverride Function Save() As Boolean


    ''' <summary>
    ''' Replacing the settings does not mark the object dirty.
    ''' </summary>
    Public Property ApplicationSettings() As absApplicationSettings
        Get
            Return m_Comms
        End Get
        Set(ByVal value As absApplicationSettings)
            m_Comms = value
        End Set
    End Property

    Public Property MasterPath() As String
        Get
            Return m_MasterPath
        End Get
        Set(ByVal value As String)
            ' The comparison ignores case, so changing "C:\Out" to "c:\out" keeps the old text and
            ' leaves the flag unchanged. A Nothing value throws at value.ToLower.
            If m_MasterPath.ToLower <> value.ToLower Then
                m_MasterPath = value
                m_Dirty = True
            End If
        End Set
    End Property
    Public Property OutputPath() As String
        Get
            Return m_OutputPath
        End Get
        Set(ByVal value As String)
            ' Same rule as MasterPath: only a change that differs without regard to case marks the
            ' object dirty.
            If m_OutputPath.ToLower <> value.ToLower Then
                m_OutputPath = value
                m_Dirty = True
            End If
        End Set
    End Property

    Public Property SpecificPath() As String
        Get
            Return m_SpecificPath
        End Get
        Set(ByVal value As String)
            ' Same rule again, applied to the specific template path.
            If m_SpecificPath.ToLower <> value.ToLower Then
                m_SpecificPath = value
                m_Dirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' IsDirty is protected, so only subclasses can check whether any path changed.
    ''' </summary>
    Protected ReadOnly Property IsDirty() As Boolean
        Get
            Return m_Dirty
        End Get
    End Property

End Class

Imports System.Data.OleDb
Imports AEShared

''' <summary>
''' Maps the calling program's name to its concrete handlers. Names are matched after lowercasing,
''' so "Payroll" and "PAYROLL" both match.
''' </summary>
Public Class ContextFactory

    ''' <summary>
    ''' Returns Application specific SettingsContext object
    ''' </summary>
    ''' <param name="ProgramName">Name of calling program</param>
    ''' <returns> Physical class which implements Context and holds the specific
    '''             Form you need </returns>
    ''' <remarks> </remarks>
    Public Function GetSettingsContext(ByVal ProgramName As String) As absApplicationSettings

        Dim Settings As absApplicationSettings = Nothing

        ' Settings are keyed by "kcomms", while the other handlers are keyed by "payroll". An
        ' unrecognised name returns Nothing.
        Select Case ProgramName.ToLower
            Case "kcomms"
                Settings = New KCommsApplicationSetting
            Case Else
                Settings = Nothing
        End Select

        Return Settings
    End Function

    ''' <summary>
    ''' Returns Application specific Context object
    ''' </summary>
    ''' <param name="ProgramName">Name of calling program</param>
    ''' <returns> Physical class which implements IContext and holds the 
    ''' specific Form you need </returns>
    ''' <remarks> </remarks>
    Public Function GetContext(ByVal ProgramName As String) As IContext

        Dim CurrentContext As IContext = Nothing

        ' A Nothing ProgramName throws on ToLower. Callers must check for a Nothing result before
        ' use.
        Select Case ProgramName.ToLower
            Case "payroll"
                CurrentContext = New PayrollContext
            Case Else
                CurrentContext = Nothing
        End Select

        Return CurrentContext

    End Function

    ''' <summary>
    ''' Returns Application specific KLogFile object
    ''' </summary>
    ''' <param name="ProgramName">Name of calling program</param>
    ''' <returns> Physical class which implements LogFileContext</returns>
    ''' <remarks> </remarks>
    Public Function GetLogFileContext(ByVal ProgramName As String) As absKLogFile
        Dim LogFile As absKLogFile = Nothing

        Select Case ProgramName.ToLower
            Case "payroll"
                LogFile = New PayrollLogFileContext
            Case Else
                LogFile = Nothing
        End Select

        Return LogFile

    End Function

    ''' <summary>
    ''' Returns Application specific templates object
    ''' </summary>
    ''' <param name="ProgramName"></param>
    ''' <param name="pComms"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTemplateContext(ByVal ProgramName As String, ByVal pComms As absApplicationSettings, ByVal pCompany As absCompany) As absTemplates
        Dim TemplateContext As absTemplates = Nothing
        Select Case ProgramName.ToLower
            Case "payroll"
                TemplateContext = New PayrollTemplatesContext(pComms, pCompany)
            Case Else
                TemplateContext = Nothing
        End Select

        Return TemplateContext
    End Function
    ''' <summary>
    ''' Gets the specific company handler for the linked application such as Payroll, Pensions etc.
    ''' </summary>
    ''' <param name="ProgramName">Linked systems name. Supplied via command line usually.</param>
    ''' <returns>Company handler</returns>
    ''' <remarks></remarks>
    Public Function GetCompanyContext(ByVal ProgramName As String, ByVal pComms As absApplicationSettings) As absCompany
        Dim CompanyContext As absCompany = Nothing
        ' pComms is read here, so it must not be Nothing when the name is "payroll".
        Select Case ProgramName.ToLower
            Case "payroll"
                CompanyContext = New PayrollCompany(pComms.LinkedDataPath)
            Case Else
                CompanyContext = Nothing
        End Select


        Return CompanyContext

    End Function
End Class

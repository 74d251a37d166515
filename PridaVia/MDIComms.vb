' Hosts the main window, which builds a program context when it loads and sends button-bar clicks
' to it. On load, a settings object from the factory supplies the linked program. That value then
' picks the program, log file, company and template handlers, which are wired into the program
' context before it is shown. Clicks select or clear entries, open the template manager, print
' through a progress dialog, launch the add-in setup or open settings. Closing the form drops
' every held reference.
Option Explicit On
Option Infer On
Imports AEShared, System.ComponentModel
Public Class MDIComms
    ''' <summary>
    ''' Created in Load; its LinkedProgram value drives each later factory call.
    ''' </summary>
    Private m_Comms As absApplicationSettings
    Private m_ContextFactory As New ContextFactory
    Private ProgramContext As IContext
    Private LogfileContext As absKLogFile
    Private TemplateContext As absTemplates
    Private CompanyContext As absCompany
#Region "Public Properties"
    ''' <summary>
    ''' Nothing until Load reaches the GetContext call, and Nothing again after the form closes.
    ''' </summary>
    Public ReadOnly Property Context As IContext
        Get
            Return ProgramContext
        End Get
    End Property
#End Region
#Region "Private Routines/Functions"
    ''' <summary>
    ''' Only clears each field; none of them has Dispose called here.
    ''' </summary>
    Private Sub MDIComms_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If m_Comms IsNot Nothing Then
            m_Comms = Nothing
        End If
        If m_ContextFactory IsNot Nothing Then
            m_ContextFactory = Nothing
        End If
        If ProgramContext IsNot Nothing Then
            ProgramContext = Nothing
        End If
        If LogfileContext IsNot Nothing Then
            LogfileContext = Nothing
        End If
        If TemplateContext IsNot Nothing Then
            TemplateContext = Nothing
        End If
        If CompanyContext IsNot Nothing Then
            CompanyContext = Nothing
        End If
    End Sub
    Private Sub MDIComms_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Try
            ' The "KComms" key picks the settings context. A failure anywhere in this block shows
            ' the message and stack trace, then exits the application.
            m_Comms = m_ContextFactory.GetSettingsContext("KComms")
            ' The button is hidden when the add-in already counts as installed, so it is offered
            ' only when setup is still needed.
            If WordAddInLoaded() Then
                mdiButtonBar.Groups("grpControl").Items("btnword").Visible = False
            End If
            ' Called before LinkedProgram is read, because every context below is chosen by that
            ' value.
            m_Comms.Get_EnvironmentLinks()
            ProgramContext = m_ContextFactory.GetContext(m_Comms.LinkedProgram)
            ProgramContext.ApplicationSettings = m_Comms
            LogfileContext = m_ContextFactory.GetLogFileContext(m_Comms.LinkedProgram)
            ' Company is built before templates because the template context takes it as an
            ' argument.
            CompanyContext = m_ContextFactory.GetCompanyContext(m_Comms.LinkedProgram, m_Comms)
            TemplateContext = m_ContextFactory.GetTemplateContext(m_Comms.LinkedProgram, m_Comms, CompanyContext)
            ' Handlers are assigned before Show, so the context already holds them when it is
            ' displayed.
            ProgramContext.LogfileHandler = LogfileContext
            ProgramContext.TemplateHandler = TemplateContext
            ProgramContext.Company = CompanyContext
            ProgramContext.Show()
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbNewLine & vbNewLine & ex.StackTrace, "Lanviria Communications " & ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        End Try
    End Sub
    Private Sub mdiButtonBar_ItemClick(sender As Object, e As Janus.Windows.ButtonBar.ItemEventArgs) Handles mdiButtonBar.ItemClick
        Dim strSetupPath As String
        Dim TemplateManager As frmTemplateManager = Nothing
        Dim frmSetting As frmSettings = Nothing
        ' Created on every click and disposed in Finally, whether or not printing ran.
        Dim Progress As New frmProgress
        Try
            ' Every action is skipped if Load failed before the program context was created.
            If ProgramContext IsNot Nothing Then
                ' Keys are lowercased, so matching ignores the case of the item keys.
                Select Case e.Item.Key.ToLower()
                    Case "btnselectall"
                        If ProgramContext IsNot Nothing Then
                            ProgramContext.SelectAll()
                        End If
                    Case "btndeselectall"
                        If ProgramContext IsNot Nothing Then
                            ProgramContext.DeSelectAll()
                        End If
                    Case "btntemplatemanager"
                        TemplateManager = New frmTemplateManager
                        With TemplateManager
                            .SetVisualStyleManager(VisualStyleManager1)
                            .TemplateHandler = TemplateContext
                            .Management = True
                            .ShowDialog()
                            .Close()
                        End With
                        ' Disposing and clearing here keeps Finally from disposing it a second
                        ' time; after an exception, Finally does this cleanup instead.
                        TemplateManager.Dispose()
                        TemplateManager = Nothing
                    Case "btnprint"
                        ' Printing needs at least one selected entry; otherwise the user is told
                        ' to select an employee.
                        If ProgramContext.Selected Then
                            TemplateManager = New frmTemplateManager
                            With TemplateManager
                                .SetVisualStyleManager(VisualStyleManager1)
                                .TemplateHandler = TemplateContext
                                ' False opens the manager for choosing a template rather than
                                ' managing templates.
                                .Management = False
                                .ShowDialog()
                                ' Only an OK result with a non-empty template path reaches the
                                ' progress dialog, which is given that path and the program
                                ' context.
                                If .DialogResult = DialogResult.OK Then
                                    If Not String.IsNullOrEmpty(TemplateManager.SelectedTemplatePath) Then
                                        With Progress
                                            .TemplatePath = TemplateManager.SelectedTemplatePath
                                            .ProgramContext = ProgramContext
                                            .ShowDialog()
                                        End With
                                    Else
                                        MsgBox("No template selected!", MsgBoxStyle.Information, "Print Template.")
                                    End If
                                End If
                                .Close()
                            End With
                            TemplateManager.Dispose()
                            TemplateManager = Nothing
                        Else
                            MsgBox("You need to select at least one employee!", MsgBoxStyle.Information, "Print")
                        End If
                    Case "btnword"
                        If WordAddInLoaded() Then
                            'appears to word is insalled
                        Else
                            ' Setup.exe beside the running executable is tried first, then the
                            ' path built from settings.
                            strSetupPath = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Setup.exe")
                            If IO.File.Exists(strSetupPath) Then
                                Process.Start(strSetupPath, "/norestart")
                            Else
                                strSetupPath = SetupExePath()
                                If IO.File.Exists(strSetupPath) Then
                                    Process.Start(SetupExePath(), "/norestart")
                                Else
                                    MessageBox.Show("Unable to find the Word Setup install", "Missing Setup file", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            End If
                            ' Hidden after any attempt, even when no setup file was found.
                            mdiButtonBar.Groups("grpControl").Items("btnword").Visible = False
                        End If
                    Case "btnsetting"
                        frmSetting = New frmSettings
                      
                        With frmSetting
                            .ShowDialog()
                            .Close()
                        End With
                        frmSetting.Dispose()
                        frmSetting = Nothing
                End Select
            End If
        Catch ex As Exception
            ' Errors from a click show only the message, and the form stays open.
            MessageBox.Show(ex.Message, "Lanviria Communications", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If frmSetting IsNot Nothing Then
                frmSetting.Dispose()
                frmSetting = Nothing
            End If
            If TemplateManager IsNot Nothing Then
                TemplateManager.Dispose()
                TemplateManager = Nothing
            End If
            Progress.Dispose()
        End Try
    End Sub
    Private Function WordAddInLoaded() As Boolean
        Dim RetVal As String
        WordAddInLoaded = False
        Try
            ' GetSetting reads the per-user VB application settings store; a missing value yields
            ' "0".
            RetVal = GetSetting("CMWORD", "controls", "Installed", "0")
            ' Values below 2 count as not installed and 2 or more as installed, so "1" gives False
            ' and "3" gives True. A non-numeric value makes CInt throw, and that exception is
            ' rethrown to the caller.
            If CInt(RetVal) < 2 Then
                If IO.File.Exists(SetupExePath()) Then
                    WordAddInLoaded = False
                End If
            Else
                WordAddInLoaded = True
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function SetupExePath() As String
        ' A missing setting gives an empty string, so the result becomes "\Setup.exe".
        SetupExePath = GetSetting("CM+", "Controls", "exePath", "")
        ' Ensures exactly one separator: "D:\Apps" and "D:\Apps\" both become "D:\Apps\Setup.exe".
        If Not SetupExePath.EndsWith("\") Then
            SetupExePath &= "\"
        End If
        SetupExePath &= "Setup.exe"
    End Function
#End Region


End Class

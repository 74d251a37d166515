Public Class frmProgress
    Private m_Message As String = String.Empty

    Public Property TemplatePath As String = String.Empty
    Public Property OutPutPath As String = String.Empty
    Public Property ProgramContext As IContext
    ''' <summary>
    ''' This is read only after PrintOut returns, so it must hold the number of letters written by
    ''' then. Zero or less skips the summary.
    ''' </summary>
    Public Property lmaxletters As Long

    ''' <summary>
    ''' Message to be displayed within the label field
    ''' </summary>
    ''' <value>Message</value>
    ''' <returns>Current Message if any</returns>
    Public Property Message() As String
        Get
            Return m_Message
        End Get
        Set(ByVal Value As String)
            Try
                m_Message = Value
            Catch Ex As Exception
                Throw Ex
            End Try
        End Set
    End Property

    ''' <summary>
    ''' On form load, set the message in the dialogue box
    ''' </summary>
    ''' <param name="sender">Default Object</param>
    ''' <param name="e">Default EventArgs</param>
    ''' <remarks>Error trapping</remarks>
    Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.SuspendLayout()
            ' Message must be set before the form loads. Later changes never reach the label.
            If Not String.IsNullOrEmpty(m_Message) Then
                lblMessage.Text = m_Message
                Refresh()
            End If
        Catch Ex As Exception
            MsgBox(Ex.Message)
        Finally
            Me.ResumeLayout()
        End Try
    End Sub


    Private Sub frmProgress_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' This runs in Shown so the window is already on screen while letters are generated.
        ' This form has no control box, so after an error it is closed here.
        Try
            ProgramContext.PrintOut(TemplatePath, Me)
        Catch Ex As Exception
            MsgBox(Ex.Message)
            Close()
        End Try
        If lmaxletters > 0 Then
            MsgBox(lmaxletters & " letters have been generated and can be found in the folder " & vbCrLf & OutPutPath, MsgBoxStyle.OkOnly, "Information")
        End If
    End Sub


End Class

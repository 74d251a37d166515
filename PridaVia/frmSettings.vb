''' <summary>
''' Shows the master and payroll template paths read-only and lets the user edit the payroll output
''' path on the shared TemplateHandler reached through PridaVia.MDIComms.Context. Load copies all
''' three paths from the handler into the text boxes. Apply writes the output path back and calls
''' Save only after CheckAndCreate confirms the folder exists or the user agrees to create it. Each
''' handler catches its own errors and shows them in a message box.
''' </summary>
Public Class frmSettings

    Private Sub btn_Apply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Apply.Click

        Try
            ' The handler is changed and saved only when this returns True, so declining to create
            ' a missing folder stores nothing.
            If CheckAndCreate(Me.tb_PayrollOutputPath.Text) Then

                PridaVia.MDIComms.Context.TemplateHandler.OutputPath = Me.tb_PayrollOutputPath.Text
                PridaVia.MDIComms.Context.TemplateHandler.Save()

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub btn_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Cancel.Click

        Try
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub frmSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Try

            Me.tb_MasterTemplatePath.Text = PridaVia.MDIComms.Context.TemplateHandler.MasterPath
            Me.tb_PayrollTemplatePath.Text = PridaVia.MDIComms.Context.TemplateHandler.SpecificPath
            Me.tb_MasterTemplatePath.Enabled = False
            Me.tb_PayrollTemplatePath.Enabled = False

            Me.tb_PayrollOutputPath.Text = PridaVia.MDIComms.Context.TemplateHandler.OutputPath

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Function CheckAndCreate(ByVal pPath As String) As Boolean

        Dim lblnReturn As Boolean = False

        Try

            ' Only one trailing backslash is removed before the existence check, e.g. "C:\Out\"
            ' becomes "C:\Out".
            If pPath.EndsWith("\") Then
                pPath = pPath.Substring(0, pPath.Length - 1)
            End If

            ' Returns True for an existing folder or one created after a Yes answer, and False for
            ' No. A null path throws at EndsWith, which is caught and gives False.
            If Not My.Computer.FileSystem.DirectoryExists(pPath) Then
                If MsgBox(pPath & vbCrLf & "Does not exist! Would you like to create it?", MsgBoxStyle.YesNo, "Paths") = MsgBoxResult.Yes Then
                    My.Computer.FileSystem.CreateDirectory(pPath)
                    lblnReturn = True
                End If
            Else
                lblnReturn = True
            End If

        Catch ex As Exception
            lblnReturn = False
            MsgBox(ex.Message)
        End Try

        Return lblnReturn

    End Function

    Private Sub btn_ChoosePayrollOutputPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_ChoosePayrollOutputPath.Click
        ' The trimmed current text seeds the dialog, so browsing starts at the existing folder.
        Me.tb_PayrollOutputPath.Text = BrowseFor("Please select or create the Payroll output path for this company", Me.tb_PayrollOutputPath.Text.Trim)
    End Sub

    Private Function BrowseFor(ByVal pDescription As String, _
                               ByVal pPath As String) As String

        Dim lstrResult As String = ""

        With Me.FolderBrowserDialog
            .Description = pDescription
            .SelectedPath = pPath
            .ShowDialog()
            ' SelectedPath is read whatever the dialog result, so a cancel returns the trimmed
            ' starting path, and an empty one returns "" and clears the box.
            If Not String.IsNullOrEmpty(.SelectedPath.Trim) Then
                lstrResult = .SelectedPath.Trim
            End If
        End With

        Return lstrResult

    End Function

End Class

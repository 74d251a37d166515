Imports System.ComponentModel
Imports System.IO
Imports System.Net

''' <summary>
''' Downloads an update executable named on the command line into the TEMP folder, copies it to an
''' Update folder under a data path read from the Visual Basic registry settings, and can then run
''' it. Populatefromcmdargs fills the file name and version fields on load, and DownloadFile then
''' starts the download, guarded by bDownloading. The isBusy state drives the single button: cancel
''' while downloading, start a download when idle, run the file after success. The WebClient events
''' report progress and, on success, make the copy and prepare the save dialog that the Details and
''' Save buttons use.
''' </summary>
Public Class WebClientProgressForm
    ''' <summary>
    ''' Once DownloadFile sets this, later Activated events cannot start a second download.
    ''' </summary>
    Private bDownloading As Boolean
    ''' <summary>
    ''' The version argument is parsed as a Double and rounded by CInt, so "3.6" gives 4, which is
    ''' then appended to the local file name.
    ''' </summary>
    Private dVersion As Integer
    Private sfilename As String
    Private ioptions As Integer

    Enum IStatus
        isdownloading = 0
        isNothing = 1
        isRunning = 2
    End Enum

    ''' <summary>
    ''' Set to isdownloading when a download starts, isRunning after a successful one and isNothing
    ''' after a cancel or failure.
    ''' </summary>
    Private isBusy As IStatus

    Private Sub Populatefromcmdargs()
        Dim sargs, saArgs() As String
        sargs = Command()
        If sargs <> "" Then
            '| seperated version, file and options
            'remove the speech marks
            saArgs = Split(Replace(sargs, Chr(34), ""), "|")
            'let screen paint
            Application.DoEvents()
            ' With the quotes removed, "5|Setup|2" gives version 5, file name Setup and options 2.
            ' With fewer than two parts the fields stay empty and no download starts.
            If UBound(saArgs) >= 1 Then

                dVersion = CInt(CDbl(saArgs(0)))
                sfilename = saArgs(1)
                If UBound(saArgs) >= 2 Then
                    ioptions = CInt(saArgs(2))
                End If
            End If
        End If

    End Sub

    Public Sub MakeUpdateDir(ByVal sPath As String)
        Try

            ' Any error, such as the folder already existing, is ignored, and a real failure
            ' surfaces later when the copy fails.
            MkDir(sPath)

        Catch sError As Exception
        End Try
    End Sub

    Private Sub webClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs) Handles webClient.DownloadFileCompleted
        downloadButton.Text = "Download"
        ' A cancelled or failed download goes to the Else branch, which returns to isNothing so
        ' the button can start again.
        If e.Error Is Nothing AndAlso Not e.Cancelled Then
            MessageBox.Show("Download Complete")
            lblDownload.Text = "File Downloaded :" & sfilename & " Version " & dVersion
            downloadButton.Text = "Run Update"
            isBusy = IStatus.isRunning
            Dim sUpdateFile As String
            Dim sDataPath As String
            sDataPath = GetSetting("CM+", "controls", "Datapath", "")
            ' A backslash is added only when missing, so "C:\Data" and "C:\Data\" both give
            ' "C:\Data\Update\". An empty setting gives "\Update\".
            If Strings.Right(sDataPath, 1) <> "\" Then
                sDataPath = sDataPath & "\Update\"
            Else
                sDataPath = sDataPath & "Update\"
            End If

            MakeUpdateDir(sDataPath)

            ' The name matches the one DownloadPayrollUpdate saved into TEMP, the file name
            ' followed by the version, such as "Setup5.exe".
            sUpdateFile = sfilename & dVersion & ".exe"

            ' File.Copy does not overwrite, so an earlier copy is deleted first. A failed delete
            ' is ignored and the copy then reports the error.
            If File.Exists(sDataPath & sUpdateFile) = True Then
                Try
                    File.Delete(sDataPath & sUpdateFile)
                Catch sError As Exception

                End Try
            End If

            Try

                System.IO.File.Copy(Environ("TEMP") & "\" & sUpdateFile, sDataPath & sUpdateFile)

            Catch sError As Exception
                MsgBox(sError.Message)
            End Try

            ' BtnSave_Click uses this label text as the source path when copying elsewhere.
            lblLocation.Text = sDataPath & sUpdateFile
            SaveDownloadtoNewLocation.Filter = "Setup files (*.exe)|*.exe"
            SaveDownloadtoNewLocation.FilterIndex = 1
            SaveDownloadtoNewLocation.InitialDirectory = sDataPath
            BtnDetails.Visible = True
        Else
            BtnDetails.Visible = False
            isBusy = IStatus.isNothing
            MessageBox.Show("Download Not Complete: " & If(e.Error Is Nothing, "Cancelled", e.Error.Message))
        End If
    End Sub

    Private Sub webClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs) Handles webClient.DownloadProgressChanged
        downloadProgressBar.Value = e.ProgressPercentage
        lblPercentage.Text = e.ProgressPercentage & "%"
        Me.Text = lblPercentage.Text
        ' The Long is tested as a Boolean, so only a total of zero skips the size text. 51200
        ' bytes of 102400 shows "50K of 100K".
        If e.TotalBytesToReceive Then
            lblOf.Text = Format((e.BytesReceived / 1024), "0") & "K of " & Format((e.TotalBytesToReceive / 1024), "0") & "K"
        End If
    End Sub

    Private Sub downloadButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles downloadButton.Click
        Select Case isBusy
            Case IStatus.isdownloading
                webClient.CancelAsync()
                isBusy = IStatus.isNothing
                downloadButton.Text = "Download"
                lblDownload.Text = "Cancelled"
            Case IStatus.isNothing
                If sfilename <> "" Then
                    DownloadPayrollUpdate("http://updates.example/registrations/Docs/" & sfilename & ".exe")
                End If
            Case IStatus.isRunning

                ' The run case starts the copy in TEMP, not the one in the Update folder.
                If File.Exists(Environ("TEMP") & "\" & sfilename & dVersion & ".exe") Then
                    ShellUpdate(Environ("TEMP") & "\" & sfilename & dVersion & ".exe", "")
                End If

        End Select
    End Sub

    Private Sub DownloadPayrollUpdate(ByVal Url As String)

        Dim downloadUri As Uri
        Dim ex As UriFormatException
        Dim sFilePath As String
        Try
            downloadUri = New Uri(Url)
            lblDownload.Text = "Trying to download file:" & sfilename & " Version " & dVersion
            downloadProgressBar.Value = 0
            sFilePath = Environ("TEMP")
            ' The remote file name has no version but the local one does, so Setup.exe is saved as
            ' Setup5.exe. The state is set only after the asynchronous call has been accepted.
            webClient.DownloadFileAsync(downloadUri, sFilePath & "\" & sfilename & dVersion & ".exe")
            lblDownload.Text = "Downloading :" & sfilename & " Version " & dVersion
            downloadButton.Text = "Cancel"
            isBusy = IStatus.isdownloading
        Catch ex
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub WebClientProgressForm_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        DownloadFile()
    End Sub

    Public Sub ShellUpdate(ByVal ProcessPath As String, ByVal Arguments As String)

        Try

            Dim newProcess As Process = New Process()

            newProcess.StartInfo.Arguments = Arguments
            newProcess.StartInfo.FileName = ProcessPath
            newProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal

            newProcess.Start()

            ' Close frees the Process component without ending the started program.
            newProcess.Close()

        Catch e As Exception

            MsgBox("Could not start process " & ProcessPath & "  " & e.Message)
        End Try
    End Sub

    Private Sub WebClientProgressForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Height = 162
        Populatefromcmdargs()
        DownloadFile()

    End Sub

    Private Sub DownloadFile()
        If bDownloading = False Then
            If sfilename <> "" Then
                bDownloading = True
                DownloadPayrollUpdate("http://updates.example/registrations/Docs/" & sfilename & ".exe")
            End If
        End If
    End Sub

    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSave.Click
        'shows save dialog and saves file to  new location

        If SaveDownloadtoNewLocation.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' CopyFile deletes its target first, so copying a file onto itself would delete it.
            ' The same path is therefore skipped.
            If lblLocation.Text <> SaveDownloadtoNewLocation.FileName Then
                CopyFile(lblLocation.Text, SaveDownloadtoNewLocation.FileName)
            End If
        End If
    End Sub

    Private Sub CopyFile(ByVal sOrgFile As String, ByVal sNewFile As String)
        'copies file
        If File.Exists(sNewFile) Then
            Try
                File.Delete(sNewFile)

            Catch ex As Exception

            End Try
        End If

        Try
            System.IO.File.Copy(sOrgFile, sNewFile)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub ShowDownloadLocation(ByVal bvisible As Boolean)
        'show / hide lables with the file name and the location where it has been store / found as file is run from temp files
        If bvisible = True Then
            ' The taller form makes room for the location labels and the Save button.
            Me.Height = 247
        Else
            Me.Height = 171
        End If
        Me.Refresh()
        LblLocationHdr.Visible = bvisible
        lblLocation.Visible = bvisible
        BtnSave.Visible = bvisible

    End Sub

    ''' <summary>
    ''' The caption is the toggle state, so both caption strings here must stay identical to each
    ''' other.
    ''' </summary>
    Private Sub BtnDetails_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnDetails.Click
        'on load this is hidden in designer view to aid  development
        If BtnDetails.Text = "Details >>>" Then
            BtnDetails.Text = "Hide <<<"
            ShowDownloadLocation(True)
        Else
            BtnDetails.Text = "Details >>>"
            ShowDownloadLocation(False)

        End If

    End Sub

End Class

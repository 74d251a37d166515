Imports System.Threading
Imports AEDataAccessLayer
Imports PridaVia

<Apartment(ApartmentState.STA)>
Public Class SettingsAndAddinTests

    <Test>
    Public Sub SettingsShowThePathsAndApplyCreatesAndSavesTheOutputFolder()
        Dim Context As IContext = TestScreen.Start(New TestLinks(TestCompany.Make()))
        ' frmSettings is given no context, yet its boxes show the paths of the template handler
        ' just started.
        Using Settings As New frmSettings
            Settings.Show()
            Assert.AreEqual(Context.TemplateHandler.MasterPath, Settings.tb_MasterTemplatePath.Text)
            Assert.AreEqual(Context.TemplateHandler.SpecificPath, Settings.tb_PayrollTemplatePath.Text)
            Assert.AreEqual(Context.TemplateHandler.OutputPath, Settings.tb_PayrollOutputPath.Text)

            Dim Output As String = TestCompany.Folder & "/letters"
            ' The typed folder does not exist yet, so Apply asks to create it.
            Settings.tb_PayrollOutputPath.Text = Output
            Dim Asked As List(Of String) = TestScreen.Answering(DialogResult.Yes, Sub() Settings.btn_Apply.PerformClick())
            Assert.AreEqual({"Paths: " & Output & vbCrLf & "Does not exist! Would you like to create it?"}, Asked)
            Assert.IsTrue(IO.Directory.Exists(Output))
            ' Yes creates the folder, stores it in the company's DOCXSAVELOCATION and gives it to
            ' the template handler.
            Assert.AreEqual(Output, Dac.ExecScalarString("SELECT DOCXSAVELOCATION FROM sys_Company"))
            Assert.AreEqual(Output, Context.TemplateHandler.OutputPath)
        End Using
    End Sub

    <Test>
    Public Sub InstallAddinRunsTheRegistrysSetupElseSaysItIsMissingAndHides()
        TestScreen.Start(New TestLinks(TestCompany.Make()))
        Dim Bar As Janus.Windows.ButtonBar.ButtonBar = TestScreen.Main.mdiButtonBar
        Dim Folder As String = TestCompany.Folder & "/addin"
        IO.Directory.CreateDirectory(Folder)
        Try
            ' SaveSetting writes the setup folder setting; SetupExePath appends "\Setup.exe" to
            ' it.
            SaveSetting("CM+", "Controls", "exePath", Folder)
            Assert.AreEqual(Folder & "\Setup.exe", TestScreen.Main.SetupExePath)
            ' The button is made visible before each click so its hiding afterwards can be seen.
            Bar.Groups("grpControl").Items("btnWord").Visible = True
            Assert.AreEqual({"Missing Setup file: Unable to find the Word Setup install"}, TestScreen.Answering(DialogResult.OK, Sub() TestScreen.ClickItem(Bar, "btnWord")))
            Assert.IsFalse(Bar.Groups("grpControl").Items("btnWord").Visible)

            ' A shell script named Setup.exe writes its arguments into the file "ran", and chmod
            ' makes it executable.
            IO.File.WriteAllText(Folder & "/Setup.exe", "#!/bin/sh" & vbLf & "echo ""$@"" > """ & Folder & "/ran""" & vbLf)
            Process.Start("chmod", "+x """ & Folder & "/Setup.exe""").WaitForExit()
            Bar.Groups("grpControl").Items("btnWord").Visible = True
            Assert.IsEmpty(TestScreen.Answering(DialogResult.OK, Sub() TestScreen.ClickItem(Bar, "btnWord")))
            ' Waits up to 50 × 100 ms, five seconds, for the started process to write its file.
            For Wait As Integer = 1 To 50
                If IO.File.Exists(Folder & "/ran") Then Exit For
                Thread.Sleep(100)
            Next
            ' Setup was started with /norestart as its only argument, and the button is hidden
            ' again.
            Assert.AreEqual("/norestart", IO.File.ReadAllText(Folder & "/ran").Trim)
            Assert.IsFalse(Bar.Groups("grpControl").Items("btnWord").Visible)
        Finally
            ' Removes the setting even when an assertion fails, so it does not outlast the test.
            DeleteSetting("CM+", "Controls", "exePath")
        End Try
    End Sub

End Class

Imports AEDataAccessLayer

''' <summary>
''' Makes a company with the company stand-in's script and points Dac at the Jet stand-in.
''' </summary>
Module TestCompany

    ''' <summary>
    ''' The folder that holds the company's folder and the general data folder.
    ''' </summary>
    Public Folder As String

    ''' <summary>
    ''' Returns the database path as the accounts program passes it, with backslashes.
    ''' </summary>
    Public Function Make() As String
        Folder = IO.Path.Combine(IO.Path.GetTempPath, "pridavia-tests", Guid.NewGuid.ToString("N"))
        Dim Info As New ProcessStartInfo("bash", RepositoryFile("stubs/company/make-company.sh") & " " & Folder & "/co1/company.mdb " & Folder & "/Data")
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Using Script As Process = Process.Start(Info)
            Script.StandardOutput.ReadToEnd()
            Script.WaitForExit()
            Assert.AreEqual(0, Script.ExitCode)
        End Using
        Dac.ProviderName = "System.Data.SQLite"
        Dac.DataPath = (Folder & "/co1/company.mdb").Replace("/", "\")
        Return Dac.DataPath
    End Function

    ''' <summary>
    ''' The full path of a file of this repository, found from the tests' build folder upwards.
    ''' </summary>
    Public Function RepositoryFile(ByVal pPath As String) As String
        Dim Root As String = IO.Path.GetDirectoryName(GetType(TestCompany).Assembly.Location)
        Do Until IO.File.Exists(IO.Path.Combine(Root, pPath))
            Root = IO.Path.GetDirectoryName(Root)
        Loop
        Return IO.Path.Combine(Root, pPath)
    End Function

    ''' <summary>
    ''' Settings as the start links give them, for a company at pDataPath.
    ''' </summary>
    Public Function Links(ByVal pDataPath As String) As AEShared.absApplicationSettings
        Dim Settings As New AEShared.KCommsApplicationSetting
        Settings.LinkedDataPath = pDataPath
        Return Settings
    End Function

End Module

Imports System.Threading

''' <summary>
''' Runs WebClientProgress from its start against the update server's stand-in on this machine.
''' </summary>
Public Class UpdateDownloadTests

    ''' <summary>
    ''' Unique folder for each test, holding the server's www root, the downloader's TEMP folder and
    ''' the data folder that the tests read results from.
    ''' </summary>
    Private m_Folder As String
    Private m_Server As Process
    ''' <summary>
    ''' Lines the stub server writes to stderr. They are filled on a reader thread, so every access
    ''' takes a lock on the list.
    ''' </summary>
    Private ReadOnly m_Requests As New List(Of String)

    <SetUp>
    Public Sub StartServer()
        m_Folder = IO.Path.Combine(IO.Path.GetTempPath, "pridavia-tests", Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(m_Folder & "/temp")
        ' Points the Datapath setting at this test's data folder, which is where the tests expect
        ' the copied update under data/Update.
        SaveSetting("CM+", "controls", "Datapath", m_Folder & "/data")
        m_Requests.Clear()
        ' Stderr is redirected so that the server's request lines can be captured into m_Requests.
        m_Server = Process.Start(New ProcessStartInfo("bash", TestCompany.RepositoryFile("stubs/UpdateServer/serve.sh") & " " & m_Folder & "/www") With {.UseShellExecute = False, .RedirectStandardError = True})
        AddHandler m_Server.ErrorDataReceived, Sub(sender, e)
                                                   SyncLock m_Requests
                                                       m_Requests.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        ' Reading starts only after the handler is attached, so no early line is missed.
        m_Server.BeginErrorReadLine()
        ' Polls up to 100 times, 100 ms apart (about 10 s), until a real download succeeds. A
        ' WebException means the server is not listening yet. This probe fetches
        ' PayrollUpdate.exe, so it is not counted by the NoSuchUpdate request check.
        For Wait As Integer = 1 To 100
            Try
                Using Client As New Net.WebClient
                    Client.DownloadData("http://updates.example/registrations/Docs/PayrollUpdate.exe")
                End Using
                Exit For
            Catch ex As Net.WebException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    <TearDown>
    Public Sub StopServer()
        m_Server.Kill()
        DeleteSetting("CM+", "controls", "Datapath")
    End Sub

    ''' <summary>
    ''' Starts the downloader as the payroll program does, with TEMP set, and waits until the
    ''' download has ended in the temporary folder; then presses Return on the box it shows.
    ''' </summary>
    Private Function Download(ByVal pName As String, ByVal pSize As Long) As Process
        ' The whole "5|name|0" text goes as one quoted argument. The 5 reappears in the temporary
        ' file name pName & "5.exe".
        Dim Info As New ProcessStartInfo("mono", """" & TestCompany.RepositoryFile("WebClientProgress/bin/Debug/net48/WebClientProgress.exe") & """ ""5|" & pName & "|0""")
        Info.UseShellExecute = False
        Info.EnvironmentVariables("TEMP") = m_Folder & "/temp"
        Dim Downloader As Process = Process.Start(Info)
        Dim Temporary As New IO.FileInfo(m_Folder & "/temp/" & pName & "5.exe")
        ' Waits up to 200 × 100 ms (20 s) for the temporary file to reach pSize bytes. With pSize
        ' 0, an empty file already ends the wait.
        For Wait As Integer = 1 To 200
            Temporary.Refresh()
            If Temporary.Exists AndAlso Temporary.Length = pSize Then Exit For
            Thread.Sleep(100)
        Next
        Thread.Sleep(2000)
        ' Return goes to whichever window has focus, which the preceding 2 s wait lets the box
        ' take.
        Process.Start("xdotool", "key Return").WaitForExit()
        Thread.Sleep(2000)
        Return Downloader
    End Function

    <Test>
    Public Sub FinishedDownloadIsCopiedIntoTheUpdateFolder()
        Dim Served As Byte() = IO.File.ReadAllBytes(m_Folder & "/www/registrations/Docs/PayrollUpdate.exe")
        Using Downloader As Process = Download("PayrollUpdate", Served.Length)
            Assert.AreEqual(Served, IO.File.ReadAllBytes(m_Folder & "/data/Update/PayrollUpdate5.exe"))
            ' Killed before the Using block disposes the process, so no downloader outlives the
            ' test.
            Downloader.Kill()
        End Using
    End Sub

    ''' <summary>
    ''' After the box that says the download is not complete, a click on Download asks the server again.
    ''' </summary>
    <Test>
    Public Sub UpdateMissingOnTheServerIsNotCopied()
        Using Downloader As Process = Download("NoSuchUpdate", 0)
            Assert.IsFalse(Downloader.HasExited)
            Assert.IsFalse(IO.File.Exists(m_Folder & "/data/Update/NoSuchUpdate5.exe"))
            Process.Start("xdotool", "search --name ""^Lanviria Update Downloader$"" mousemove --window %1 350 25 click 1").WaitForExit()
            Thread.Sleep(2000)
            SyncLock m_Requests
                ' Two requests are expected: the first download and the retry after the click.
                Assert.AreEqual(2, m_Requests.FindAll(Function(Request) Request IsNot Nothing AndAlso Request.Contains("GET /registrations/Docs/NoSuchUpdate.exe")).Count)
            End SyncLock
            Downloader.Kill()
        End Using
    End Sub

End Class

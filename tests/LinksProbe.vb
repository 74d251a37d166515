''' <summary>
''' The tests start this assembly as a child process with known arguments, because the start links
''' are read from the process's own command line. It prints what the links parser made of them.
''' </summary>
Module LinksProbe
    Sub Main()
        Try
            Dim Links As New AEShared.KCommsApplicationSetting
            Links.Get_EnvironmentLinks()
            Console.WriteLine(String.Join("|", Links.LinkedProgram, Links.LinkedDataPath, Links.LinkedRefno, Links.LinkedGUID, Links.LinkedAdminPassword, Links.LinkedStage, Links.LinkedTable))
        Catch ex As Exception
            Console.WriteLine(ex.GetType.Name & ": " & ex.Message)
        End Try
    End Sub
End Module

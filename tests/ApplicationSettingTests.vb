''' <summary>
''' Checks how the program reads its command-line links by running LinksProbe's assembly under mono
''' in a child process and comparing the one line it prints: the parsed fields joined by bars, or an
''' exception's type name and message. The cases cover flags in any case and under more than one
''' name, unknown flags, a flag with no value and no arguments at all.
''' </summary>
Public Class ApplicationSettingTests

    Private Function RunLinks(ByVal Arguments As String) As String
        ' Mono splits the argument text as a shell does, so a backslash must be doubled to reach the child.
        Dim Info As New ProcessStartInfo("mono", """" & GetType(LinksProbe).Assembly.Location & """ " & Arguments.Replace("\", "\\"))
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Using Child As Process = Process.Start(Info)
            ' Reading all output before WaitForExit keeps the child from blocking on a full output
            ' pipe while the parent waits for it.
            Dim Output As String = Child.StandardOutput.ReadToEnd.Trim
            Child.WaitForExit()
            Return Output
        End Using
    End Function

    <Test>
    Public Sub FlagsInAnyCaseFillTheirLinks()
        Assert.AreEqual("payroll|C:\Pay\company.mdb|12|abc|pw|0|True",
                        RunLinks("-PRG payroll -Db C:\Pay\company.mdb -rn 12 -STAGE 0 -guid abc -PASSWORD pw -tbl x"))
    End Sub

    <Test>
    Public Sub MissingLinksKeepTheirDefaults()
        Assert.AreEqual("payroll||0|||-1|False", RunLinks("-program payroll -unknown value"))
    End Sub

    <Test>
    Public Sub FlagWithoutValueIsRefused()
        StringAssert.StartsWith("ArgumentOutOfRangeException", RunLinks("-prg payroll -db"))
    End Sub

    <Test>
    Public Sub NoLinksMeansStartedByHand()
        Assert.AreEqual("NoProgramArgumentsException: This program cannot be started manually", RunLinks(""))
    End Sub

End Class

' The sample update served by the update server's stand-in: started by Run Update, it only says
' what it is.
Module SampleUpdate
    Sub Main()
        MsgBox("Sample payroll update: there is nothing to install.", MsgBoxStyle.Information, "Payroll Update")
    End Sub
End Module

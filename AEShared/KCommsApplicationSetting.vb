''' <summary>
''' Reads the process command line as flag and value pairs and fills the linked-program fields
''' inherited from absApplicationSettings. Element 0 is the program path, so arguments start at
''' index 1, with flags at odd indexes and their values at the next even index.
''' </summary>
Public Class KCommsApplicationSetting
    Inherits absApplicationSettings


    Public Overrides Sub Get_EnvironmentLinks()
        'used for linking into the main accounts program
        Try
            Dim listoflinks As String() = System.Environment.GetCommandLineArgs
            ' A length of 1 means the program path alone, with no arguments.
            If listoflinks.Length = 1 Then
                Throw New NoProgramArgumentsException()
            End If
            ' An even length means an odd argument count, so the last flag has no value; for
            ' example, the path plus "-db" gives length 2.
            If listoflinks.Length Mod 2 = 0 Then
                Throw New ArgumentOutOfRangeException
            End If
            For i As Integer = 1 To listoflinks.Length - 1
                ' Even indexes hold values already consumed by the flag before them.
                If i Mod 2 = 0 Then
                    Continue For
                End If
                ' Flags match without regard to case, and unknown flags are skipped along with
                ' their value. "-tbl" also consumes a value, which is not read.
                Select Case listoflinks(i).ToLower
                    Case "-prg", "-program"
                        m_LinkedProgram = listoflinks(i + 1)
                    Case "-db", "-dbpath"
                        m_LinkedDataPath = listoflinks(i + 1)
                    Case "-rn", "-refno"
                        ' CLng throws when the value is not numeric, and the Catch below passes
                        ' that exception on.
                        m_LinkedRefNo = CLng(listoflinks(i + 1))
                    Case "-guid"
                        m_LinkedGUID = listoflinks(i + 1)
                    Case "-pwd", "-password"
                        m_LinkedAdminPassword = listoflinks(i + 1)
                    Case "-stg", "-stage"
                        m_LinkedStage = CLng(listoflinks(i + 1))
                    Case "-tbl", "-table"
                        m_LinkedTable = True
                End Select
            Next 'end for
        Catch ex As Exception
            ' Throw ex rethrows the same exception object but restarts its stack trace at this
            ' line.
            Throw ex
        End Try


    End Sub
End Class

''' <summary>
''' Holds constant message text and a dialog title for telling a user that another user's concurrent
''' update blocked saving a record.
''' </summary>
Public Class MyGlobals
    Public Const Concurrency_Msg As String = "Another User is currently updating this record so this update will not be saved." & vbCrLf & vbCrLf & _
        " It is recommended that you close down the current process, investigate the changes made by your co-worker and try again"
    Public Const Concurrency_Title As String = "Concurrency Error"

End Class

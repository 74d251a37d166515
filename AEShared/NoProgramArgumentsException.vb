''' <summary>
''' Signals a start with no command-line arguments, as Get_EnvironmentLinks raises it. The
''' parameterless form supplies a fixed message.
''' </summary>
Public Class NoProgramArgumentsException
    Inherits Exception

    Public Sub New()
        MyBase.New("This program cannot be started manually")
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.new(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub


End Class

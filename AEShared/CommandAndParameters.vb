' Holds a SQL command string together with its DbParameter array in a value type; both properties
' only return what the constructor stored.
Imports System.Data.Common

Public Structure CommandAndParameters

    Private m_Sqlcommand As String
    Private m_Params As DbParameter()
    Public ReadOnly Property SqlCommand() As String
        Get
            Return m_Sqlcommand
        End Get
    End Property
    Public ReadOnly Property SQLParams() As DbParameter()
        Get
            Return m_Params
        End Get
    End Property

    Public Sub New(ByVal pCommand As String, ByVal pParams As DbParameter())
        m_Sqlcommand = pCommand
        ' A Nothing parameter array fails here at pParams.Length.
        ReDim m_Params(pParams.Length)
        ' This assignment replaces the array just sized above, so the structure holds the caller's
        ' own array and later element changes show through SQLParams.
        m_Params = pParams

    End Sub


End Structure

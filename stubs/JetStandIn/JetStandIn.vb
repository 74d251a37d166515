' Stand-in for the Jet 4.0 engine (a Windows DLL these machines lack) that holds the company
' database. Registered as an ADO.NET provider, it hands every call on to SQLite through
' Mono.Data.Sqlite. Like Jet it opens only a file that exists, and it answers Jet's
' "Select @@Identity" with the id of the connection's last inserted row.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public NotInheritable Class JetFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New JetFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New JetConnection
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New JetCommand
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        ' Parameters are SQLite's, which bind by name (as @Emp) and not by position as OleDb does
        ' for Jet, so their order in the collection does not matter here.
        Return SqliteFactory.Instance.CreateParameter()
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return SqliteFactory.Instance.CreateDataAdapter()
    End Function
End Class

Public Class JetConnection
    Inherits DbConnection

    Friend ReadOnly Inner As New SqliteConnection
    Private m_ConnectionString As String = String.Empty
    Private m_File As String = String.Empty

    ''' <summary>
    ''' The file is the connection string's Data Source, with Windows backslashes made slashes.
    ''' </summary>
    Public Overrides Property ConnectionString As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
            Dim Builder As New DbConnectionStringBuilder With {.ConnectionString = value}
            ' Only Data Source is read; every other key, such as a Jet database password, is
            ' dropped, whereas Jet checks it on Open.
            m_File = If(Builder.ContainsKey("Data Source"), CStr(Builder("Data Source")).Replace("\", "/"), String.Empty)
            Inner.ConnectionString = "Data Source=" & m_File
        End Set
    End Property

    Public Overrides Sub Open()
        If Not IO.File.Exists(m_File) Then
            Throw New IO.FileNotFoundException("Could not find file '" & m_File & "'.", m_File)
        End If
        Inner.Open()
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Inner.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return m_File
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub

    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        Return Inner.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New JetCommand With {.Connection = Me}
    End Function
End Class

Public Class JetCommand
    Inherits DbCommand

    Private ReadOnly Inner As New SqliteCommand
    Private m_Connection As JetConnection

    Public Overrides Property CommandText As String
        Get
            Return Inner.CommandText
        End Get
        Set(ByVal value As String)
            Inner.CommandText = value
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return Inner.CommandTimeout
        End Get
        Set(ByVal value As Integer)
            Inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return Inner.CommandType
        End Get
        Set(ByVal value As CommandType)
            Inner.CommandType = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean
        Get
            Return Inner.DesignTimeVisible
        End Get
        Set(ByVal value As Boolean)
            Inner.DesignTimeVisible = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return Inner.UpdatedRowSource
        End Get
        Set(ByVal value As UpdateRowSource)
            Inner.UpdatedRowSource = value
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return m_Connection
        End Get
        Set(ByVal value As DbConnection)
            m_Connection = DirectCast(value, JetConnection)
            Inner.Connection = If(m_Connection Is Nothing, Nothing, m_Connection.Inner)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Inner.Parameters
        End Get
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return Inner.Transaction
        End Get
        Set(ByVal value As DbTransaction)
            Inner.Transaction = DirectCast(value, SqliteTransaction)
        End Set
    End Property

    Public Overrides Sub Cancel()
        Inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        Inner.Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return Inner.CreateParameter()
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Inner.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Jet's "Select @@Identity" becomes SQLite's last_insert_rowid() on the same connection.
    ''' </summary>
    Public Overrides Function ExecuteScalar() As Object
        ' Only this exact text, trimmed and in any case, is answered; Jet also takes it with an
        ' alias such as AS NewId, which here goes to SQLite unchanged.
        If String.Equals(CommandText.Trim, "Select @@Identity", StringComparison.OrdinalIgnoreCase) Then
            Using Identity As New SqliteCommand("SELECT last_insert_rowid()", Inner.Connection)
                Return Identity.ExecuteScalar()
            End Using
        End If
        Return Inner.ExecuteScalar()
    End Function

    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Return Inner.ExecuteReader(behavior)
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Inner.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class

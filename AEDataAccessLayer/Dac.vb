Imports System.Data
Imports System.Data.Common


''' <summary>
''' Shared data helpers; every call opens its own connection from the provider in sProviderName and
''' disposes it before returning, except ExecReader.
''' </summary>
Public Class Dac
    Private Shared myDataPath As String
    ''' <summary>
    ''' Set when the type loads. CheckSQL returns False, so this is System.Data.OleDb unless
    ''' ProviderName or a constructor changes it.
    ''' </summary>
    Shared sProviderName As String = SetSQL()
    ''' <summary>
    ''' Becomes the Data Source of the OleDb connection string, so it must be set before the first
    ''' OleDb call.
    ''' </summary>
    Public Shared Property DataPath() As String
        Get
            Return myDataPath
        End Get
        Set(ByVal value As String)
            myDataPath = value
        End Set
    End Property

    ''' <summary>
    ''' These invariant names must match the Case labels in GetConnection exactly, because that
    ''' Select Case compares case-sensitively.
    ''' </summary>
    Private Shared Function SetSQL() As String
        If CheckSQL() = True Then
            Return "System.Data.SqlClient"
        Else
            Return "System.Data.OleDb"
        End If
    End Function
    ''' <summary>
    ''' Every method reads the shared field, so setting this switches the provider for all later
    ''' calls in the process.
    ''' </summary>
    Public Shared Property ProviderName() As String
        Get
            If (sProviderName Is Nothing) Then
                sProviderName = SetSQL()
            End If
            Return sProviderName
        End Get
        Set(ByVal value As String)
            sProviderName = value
        End Set
    End Property

    ''' <summary>
    ''' Always False as written, so SetSQL always yields System.Data.OleDb.
    ''' </summary>
    Private Shared Function CheckSQL() As Boolean
        CheckSQL = False
    End Function
    Public Shared Function ExecDataTable(ByVal SqlCommandIn As String) As DataTable
        Return LoadDataTableReadOnly(SqlCommandIn)
    End Function
    Public Shared Function ExecDataReader(ByVal SqlCommandIn As String) As DataTable
        Return LoadDataTableReadOnly(SqlCommandIn)
    End Function


    ' Creates a DBCommand based on the providerName
    Public Shared Function GetCommand(ByVal sProviderName As String) As DbCommand
        Return GetDbFactory(sProviderName).CreateCommand()
    End Function
    Public Shared Function GetParamater(ByVal sProviderName As String) As DbParameter
        Return GetDbFactory(sProviderName).CreateParameter
    End Function

    ' Creates a DBAdapter based on the providerName
    Public Shared Function GetAdapter(ByVal sProviderName As String) As DbDataAdapter
        Return GetDbFactory(sProviderName).CreateDataAdapter()
    End Function

    ''' <summary>
    ''' The reader is loaded completely into the DataTable before the connection is disposed, so
    ''' callers get detached rows.
    ''' </summary>
    Public Shared Function LoadDataTableReadOnly(ByVal CommandTextIn As String) As DataTable
        Dim sqlCommand As DbCommand
        Dim dt As New DataTable
        Dim connection As DbConnection = Nothing
        Try

            connection = GetConnection(sProviderName, False)
            Using connection

                connection.Open()

                sqlCommand = Dac.GetCommand(sProviderName)

                sqlCommand.Connection = connection
                sqlCommand.CommandText = CommandTextIn

                Using reader As DbDataReader = sqlCommand.ExecuteReader()
                    dt.Load(reader)
                End Using
                'Make sure to close the connection 
                ' after you're done.

                connection.Close()

            End Using

        Catch ex As Exception
            Throw ex
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Runs CommandTextIn with no parameters; paramList is never assigned, so values must already
    ''' be in the SQL text.
    ''' </summary>
    Public Shared Function ExecNonQuery(ByVal CommandTextIn As String) As Integer
        ' use for no type conversions
        'Return value is number of rows affected

        Dim iRowsAffected As Integer = 0

        Dim paramList() As DbParameter = Nothing
        ' Create the connection object
        Dim connection As DbConnection = Nothing

        connection = GetConnection(sProviderName, False)

        Dim cmd As DbCommand
        Dim para As DbParameter

        Using connection

            connection.Open()

            cmd = Dac.GetCommand(sProviderName)

            Using cmd
                cmd.Connection = connection
                cmd.CommandType = CommandType.Text
                cmd.CommandText = CommandTextIn
                If (Not paramList Is Nothing) Then
                    For Each para In paramList
                        cmd.Parameters.Add(para)
                    Next
                End If
                iRowsAffected = cmd.ExecuteNonQuery()
            End Using

        End Using
        Return (iRowsAffected)
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as Integer. No rows gives 0 and DBNull throws; 2.5
    ''' becomes 2 because Convert rounds to even.
    ''' </summary>
    Public Shared Function ExecScalar(ByVal CommandTextIn As String) As Integer
        ' use for no type conversions

        ' Create the connection object
        Dim connection As DbConnection = Nothing
        Dim iResult As Integer

        Dim sqlCommand As DbCommand

        Try
            connection = GetConnection(sProviderName, False)

            ' Begin a particular block of code for which the connection
            ' will be automatically closed after control is passed the End Using
            ' statement...

            Using connection
                ' Open the connection
                connection.Open()

                sqlCommand = GetCommand(sProviderName)

                Using sqlCommand
                    sqlCommand.Connection = connection
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.CommandText = CommandTextIn
                    iResult = Convert.ToInt32(sqlCommand.ExecuteScalar())
                End Using
            End Using

        Catch ex As Exception
            ' Likely a DbException
            Throw ex

        End Try

        Return iResult

    End Function

    Public Shared Function ExecScalarValue(ByVal CommandTextIn As String) As Double
        ' use for no type conversions. To used for Scalar function returns values

        Dim dResult As Double

        Dim rValue As Object
        Dim conn As DbConnection
        Dim sqlCommand As DbCommand
        Try
            conn = GetConnection(sProviderName, False)

            Using conn
                ' Open the connection
                conn.Open()

                sqlCommand = GetCommand(sProviderName)

                Using sqlCommand
                    sqlCommand.Connection = conn
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.CommandText = CommandTextIn
                    rValue = sqlCommand.ExecuteScalar()
                    If Not IsDBNull(rValue) Then
                        dResult = Convert.ToDouble(rValue)
                    End If

                End Using

            End Using

        Catch ex As Exception
            ' Likely a DbException
            Throw ex

        End Try


        Return dResult

    End Function
    ''' <summary>
    ''' DBNull gives "", but no rows gives Nothing, because CStr(Nothing) is Nothing.
    ''' </summary>
    Public Shared Function ExecScalarString(ByVal CommandTextIn As String) As String
        ' use for no type conversions

        Dim rValue As Object
        Dim conn As DbConnection
        Dim sqlCommand As DbCommand

        Try
            conn = GetConnection(sProviderName, False)

            Using conn
                ' Open the connection
                conn.Open()
                sqlCommand = GetCommand(sProviderName)
                Using sqlCommand
                    sqlCommand.Connection = conn
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.CommandText = CommandTextIn
                    rValue = sqlCommand.ExecuteScalar()
                    If IsDBNull(rValue) Then
                        Return ""
                    Else
                        Return CStr(rValue)
                    End If

                End Using
            End Using

        Catch ex As Exception
            ' Likely a DbException
            Throw ex

        End Try
    End Function
    ''' <summary>
    ''' Returns the identity from the insert, or 0 after an error has been shown in a message box.
    ''' </summary>
    Public Shared Function ExecNonQueryParam(ByVal CommandTextIn As String, ByVal arrparam() As DbParameter) As Integer
        ' use for NO RETURN DataTables LIKE ADD UPDATE DELETE . SET Select for Tables or Views
        'Return value is the identity created by the command

        Dim result As Long = 0

        ' Create the connection object
        Dim connection As DbConnection = Nothing

        Try
            connection = GetConnection(sProviderName, False)

            Using connection
                ' Open the connection
                connection.Open()
                Using sqlCommand As DbCommand = GetCommand(sProviderName)
                    sqlCommand.Connection = connection
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.CommandText = CommandTextIn
                    If Not arrparam Is Nothing Then
                        ' OleDb binds parameters by position, so the array order must match the
                        ' order of the placeholders in the text. Providers reject a parameter
                        ' already held by another command, so pass fresh parameters on each call.
                        For Each param As DbParameter In arrparam
                            sqlCommand.Parameters.Add(param)
                        Next
                    End If
                    sqlCommand.ExecuteNonQuery()
                    ' @@Identity is scoped to the connection, so it must run on this same open
                    ' connection, after the insert and before it closes.
                    sqlCommand.CommandText = "Select @@Identity"

                    result = sqlCommand.ExecuteScalar()

                End Using

            End Using

        Catch ex As Exception
            ' Errors are shown and swallowed rather than rethrown.
            MsgBox(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the affected-row count, or 0 after a shown error, so 0 alone does not tell failure
    ''' from no matching rows.
    ''' </summary>
    Public Shared Function ExecNonQueryParamNoScalar(ByVal CommandTextIn As String, ByVal arrparam() As DbParameter) As Integer
        ' use in cases like update and delete when you just want to execute and get the number of rows effected
        ' use for NO RETURN DataTables LIKE ADD UPDATE DELETE . SET Select for Tables or Views
        'Returns rows affected
        Dim result As Long = 0
        ' Create the connection object
        Dim connection As DbConnection = Nothing

        Try
            connection = GetConnection(sProviderName, False)
            Using connection
                ' Open the connection
                connection.Open()

                Using sqlCommand As DbCommand = GetCommand(sProviderName)
                    sqlCommand.Connection = connection
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.CommandText = CommandTextIn
                    If Not arrparam Is Nothing Then
                        For Each param As DbParameter In arrparam
                            sqlCommand.Parameters.Add(param)
                        Next
                    End If
                    result = sqlCommand.ExecuteNonQuery()

                End Using

            End Using

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' The connection stays open for the returned reader, and the caller owns the reader; closing
    ''' it closes the connection. On failure the connection is closed, a message is shown and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function ExecReader(ByVal txt As String) As DbDataReader
        Dim dr As DbDataReader = Nothing
        Dim conn As DbConnection = Nothing

        Try
            conn = GetConnection(sProviderName, False)
            conn.Open()


            Dim cmd As DbCommand = GetCommand(sProviderName)
            cmd.CommandText = txt
            cmd.Connection = conn

            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            If conn IsNot Nothing Then conn.Dispose()
            MsgBox(ex.ToString)
        End Try

        Return dr
    End Function
#Region "DataTable based Functions"

    ''' <summary>
    ''' Passing Nothing to the ParamArray leaves arrParam as Nothing, which the null check in the
    ''' overload handles.
    ''' </summary>
    Public Shared Function ExecuteDataTable(ByVal storedProcedureName As String) As DataTable
        Return (ExecuteDataTable(storedProcedureName, Nothing))
    End Function
    ''' <summary>
    ''' The command runs as CommandType.Text, so the argument is executed as SQL text.
    ''' </summary>
    Public Shared Function ExecuteDataTable(ByVal storedProcedureName As String, ByVal ParamArray arrParam As DbParameter()) As DataTable
        'provider is Sql based used for returninng query and executing stored procedures

        ' Create the DataTable...
        '
        Dim dt As New DataTable

        ' Create the connection object
        Dim connection As DbConnection = Nothing
        connection = GetConnection(sProviderName, False)

        Using connection
            ' Open the connection
            connection.Open()
            Using sqlCommand As DbCommand = GetCommand(sProviderName)
                sqlCommand.Connection = connection
                sqlCommand.CommandType = CommandType.Text
                sqlCommand.CommandText = storedProcedureName
                ' Add a parameter based on the provider being used.
                '
                If Not arrParam Is Nothing Then
                    For Each param As DbParameter In arrParam
                        sqlCommand.Parameters.Add(param)
                    Next
                End If
                ' Specify a DataReader, using Using to automatically close the reader once compete
                '
                Using reader As DbDataReader = sqlCommand.ExecuteReader()
                    dt.Load(reader)
                End Using
            End Using
        End Using

        Return (dt)

    End Function

    Public Shared Function sp_ExecuteDataTable(ByVal storedProcedureName As String, ByVal ParamArray arrParam As DbParameter()) As DataTable

        ' Create the DataTable...
        '
        Dim dt As New DataTable

        ' Create the connection object
        Dim connection As DbConnection = Nothing
        connection = GetConnection(sProviderName, False)

        ' Begin a particular block of code for which the connection
        ' will be automatically closed after control is passed the End Using
        ' statement...
        '
        Using connection
            ' Open the connection
            connection.Open()
            Using sqlCommand As DbCommand = GetCommand(sProviderName)
                sqlCommand.Connection = connection
                sqlCommand.CommandType = CommandType.Text
                sqlCommand.CommandText = storedProcedureName
                ' Add a parameter based on the provider being used.
                '
                If Not arrParam Is Nothing Then
                    For Each param As DbParameter In arrParam
                        sqlCommand.Parameters.Add(param)
                    Next
                End If
                Dim adapter As DbDataAdapter = GetAdapter(sProviderName)
                adapter.SelectCommand = sqlCommand
                ' The connection is already open, so Fill leaves it open and the Using block
                ' closes it.
                adapter.Fill(dt)
            End Using
        End Using

        Return (dt)

    End Function


    ''' <summary>
    ''' Returns the value of the first Output parameter whose DbType is Int32, or 0 when there is
    ''' none. InputOutput parameters are not matched.
    ''' </summary>
    Public Shared Function ExecuteSp_NonQuery(ByVal storedProcedureName As String, ByVal ParamArray arrParam As DbParameter()) As Integer

        Dim iReturn As Integer = 0
        Dim returnVal As DbParameter = Nothing

        ' Create the connection object
        Dim connection As DbConnection = Nothing
        connection = GetConnection(sProviderName, False)

        ' Begin a particular block of code for which the connection
        ' will be automatically closed after control is passed the End Using
        ' statement...
        '
        Using connection
            ' Open the connection
            connection.Open()
            Using sqlCommand As DbCommand = GetCommand(sProviderName)
                sqlCommand.Connection = connection
                sqlCommand.CommandType = CommandType.Text
                sqlCommand.CommandText = storedProcedureName
                ' Add a parameter based on the provider being used.
                '
                If Not arrParam Is Nothing Then
                    For Each param As DbParameter In arrParam
                        'scan for first output variable of type int
                        sqlCommand.Parameters.Add(param)
                        ' DbType must be Int32, either set explicitly or inferred from an Integer
                        ' value; otherwise the parameter is skipped.
                        If returnVal Is Nothing AndAlso param.Direction = ParameterDirection.Output AndAlso param.DbType = DbType.Int32 Then
                            returnVal = param
                        End If
                    Next
                End If
                sqlCommand.ExecuteNonQuery()
                If Not returnVal Is Nothing Then
                    iReturn = returnVal.Value
                End If
            End Using
        End Using

        Return (iReturn)

    End Function
#End Region

    Public Shared Function Parameter(ByVal parameterName As String, ByVal parameterValue As Object) As Object
        Return Parameter(parameterName, parameterValue, False)
    End Function
    ''' <summary>
    ''' Returns a DbParameter typed as Object, so callers cast it before putting it in an array. It
    ''' is built with the provider current at creation time.
    ''' </summary>
    Public Shared Function Parameter(ByVal parameterName As String, ByVal parameterValue As Object, ByVal isOutput As Boolean) As Object
        Dim param As DbParameter = GetParamater(sProviderName)
        param.ParameterName = parameterName
        ' Providers treat a Nothing value as not supplied, so NULL must be sent as DBNull.Value.
        param.Value = If(parameterValue IsNot Nothing, parameterValue, DBNull.Value)
        If isOutput Then
            param.Direction = ParameterDirection.Output
        End If
        Return param
    End Function

    ''' <summary>
    ''' Assigns the shared field, so constructing an instance resets the provider for every caller.
    ''' </summary>
    Public Sub New()
        sProviderName = SetSQL()
    End Sub
    ''' <summary>
    ''' Assigns the shared field, so every caller switches to Provider.
    ''' </summary>
    Public Sub New(ByVal Provider As String)
        sProviderName = Provider
    End Sub
    Public Shared Function GetConnectionOLEString() As String

        ' The Jet 4.0 OLE DB provider loads only in 32-bit processes. If DataPath is Nothing, Data
        ' Source is empty and Open fails.
        Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Data Source={0}", myDataPath)
    End Function
    ''' <summary>
    ''' Creates a provider object to access the database and Create connections & commands
    ''' </summary>
    ''' <param name="_providerName">It takes the name of the data provider which is to be used, as a string.</param>
    ''' <returns>Returns the Provider as  DBProviderFactory based on the _providerName given</returns>
    ''' <remarks>This uses the System.Data.Common.dbproviderfactory to create An object
    ''' implementing the common interface based On the provider name, that
    ''' exposes strongly typed instances Of each of the Data.Common classes.
    ''' You can use the DbProviderFactory class to create instances of the objects
    ''' For a .NET Framework data provider, such as SqlConnection,
    ''' OleDbConnection, OdbcConnection, OracleConnection,SqlDataSourceEnumerator
    ''' or SqlClientFactory to create instance of the DbDataAdapters.</remarks>
    Friend Shared Function GetDbFactory(ByVal _providerName As String) As DbProviderFactory
        'In the machine.config the settings for the Data Provider(need to be Entered
        'manually) all the installed Data Providers(.Net Framework Data Provider)
        'that implement the ADO .Net Abstract Base classes are listed.           
        'You can Set your own Data Provider by configuring the *.config file.
        'The System.Data.* entries are automatically added by the Framework and 
        'represent pre-configured data providers.
        Dim _Table As DataTable = System.Data.Common.DbProviderFactories.GetFactoryClasses()
        ' Column 2 of the GetFactoryClasses table is InvariantName.
        If _Table.Rows.Count() = 0 Then
            Throw New System.Exception("No Data Providers are installed in the .Net FrameWork that implement the abstract DbProviderFactory Classes.")
        End If
        Dim _NotFound As Boolean = False
        For Each rowDataProviders As DataRow In _Table.Rows
            If rowDataProviders(2) IsNot Nothing Then
                Dim InvariantName As String = rowDataProviders(2).ToString()
                ' This match ignores case and surrounding spaces, but GetConnection's Select Case
                ' does not. A name passing here with other casing therefore gets an empty
                ' connection string. A Nothing name throws on ToLower.
                If _providerName.ToLower() = InvariantName.Trim().ToLower() Then
                    _NotFound = False
                    Exit For
                Else
                    _NotFound = True
                End If
            End If
        Next

        If (_NotFound) Then
            Throw New System.Exception( _
                "The _providerName string supplied is not a valid Provider Name " & vbLf & _
                " or it does not implement the abstract DbProviderFactory Classes. " & vbLf & _
                " The string _providerName is case-sensitive. Also please check " & _
                "it for proper spelling. ")
        End If

        'Retrieves a specific DbProviderFactory based on the Data provider invariant name. 
        'The Invariant Name is used to uniquely identify the data provider.
        Return System.Data.Common.DbProviderFactories.GetFactory(_providerName)
    End Function


    ''' <summary>
    ''' Creates a Provider object to create a connection to the database using providerNam
    ''' </summary>
    ''' <param name="_providerName">It takes the name of the data provider which is to be used, as a string.</param>
    ''' <param name="pReadOnly">Boolean usually false,optional pass true if you need a read only</param>
    ''' <returns>Returns the connection based on the _providerName given.</returns>
    ''' <remarks>This uses the System.Data.Common.dbproviderfactory to create An object
    ''' implementing the common interface based On the provider name, that
    ''' exposes strongly typed instances Of each of the Data.Common classes.
    ''' You can use the DbProviderFactory class to create instances of the objects
    ''' For a .NET Framework data provider, such as SqlConnection,
    ''' OleDbConnection, OdbcConnection, OracleConnection,SqlDataSourceEnumerator
    ''' or SqlClientFactory to create instance of the DbDataAdapters.</remarks>
    Friend Shared Function GetConnection(ByVal _providerName As String, Optional ByVal pReadOnly As Boolean = False) As DbConnection
        Try
            Dim connectionstring As String = String.Empty
            Dim factory As DbProviderFactory = GetDbFactory(_providerName)
            Dim connection As DbConnection = factory.CreateConnection()

            ' SqlClient connects to the local SQLEXPRESS instance with Windows authentication;
            ' SQLite and OleDb open the file at DataPath.
            Select Case _providerName
                Case "System.Data.SQLite"
                    connectionstring = String.Format("Data Source={0}", myDataPath)
                Case "System.Data.SqlClient"
                    connectionstring = "Data Source=.\sqlexpress;Initial Catalog=ClientDB09ASQL;Integrated Security=True"
                Case "Pervasive.Data.SqlClient"
                Case "System.Data.OleDb"
                    connectionstring = GetConnectionOLEString()
            End Select

            connection.ConnectionString = connectionstring
            Return connection
        Catch db As DbException
            Throw New System.Exception( _
               "An exception has occured while creating the connection. " & _
               "Please check Connection String settings in the web.config file.")
        End Try

    End Function
End Class

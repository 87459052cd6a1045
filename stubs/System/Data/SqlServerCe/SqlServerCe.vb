' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which can't be had here:
' connection, command, parameter and engine hand on to Mono.Data.Sqlite, so an .sdf file is an SQLite file.
' The SQL CE catalog views information_schema.tables and information_schema.columns are answered from
' SQLite's own catalog.
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public NotInheritable Class SqlCeConnection
        Inherits DbConnection

        Friend ReadOnly Inner As New SqliteConnection
        Private mConnectionString As String

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ' The file named by "Data Source" in an SQL CE connection string.
        Friend Shared Function GetDataSource(ByVal connectionString As String) As String
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim value As Object = Nothing
            If builder.TryGetValue("Data Source", value) OrElse builder.TryGetValue("DataSource", value) Then Return CStr(value)
            Throw New ArgumentException("The connection string names no Data Source.")
        End Function

        Public Overrides Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(value As String)
                mConnectionString = value
                ' As with SQL CE, opening a file that does not exist fails; SqlCeEngine creates it.
                Inner.ConnectionString = New DbConnectionStringBuilder From {{"Data Source", GetDataSource(value)}, {"FailIfMissing", "True"}}.ConnectionString
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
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

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            ' The transaction handed out is a SqliteTransaction, not a SqlCeTransaction as in SQL
            ' Server Compact.
            Return Inner.BeginTransaction(isolationLevel)
        End Function

        Public Shadows Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(Nothing, Me)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

    Public NotInheritable Class SqlCeCommand
        Inherits DbCommand

        Private ReadOnly mInner As New SqliteCommand
        Private mConnection As SqlCeConnection
        Private mCommandText As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then mInner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return mCommandText
            End Get
            Set(value As String)
                mCommandText = value
                mInner.CommandText = ToSqlite(value)
            End Set
        End Property

        ' SQL CE's catalog views become queries on SQLite's catalog (its own sqlite_ tables left out).
        Private Shared Function ToSqlite(ByVal sql As String) As String
            If sql Is Nothing Then Return Nothing
            ' Only TABLE_NAME comes back here, and only TABLE_NAME and COLUMN_NAME for the columns
            ' view below, while SQL Server Compact's catalog views hold further columns such as
            ' TABLE_TYPE or DATA_TYPE, so a query naming those fails against this stub.
            sql = Regex.Replace(sql, "\binformation_schema\.tables\b", "(SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\')", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "\binformation_schema\.columns\b", "(SELECT m.name AS TABLE_NAME, c.name AS COLUMN_NAME FROM sqlite_master AS m, pragma_table_info(m.name) AS c WHERE m.type = 'table')", RegexOptions.IgnoreCase)
        End Function

        Public Overrides Property CommandTimeout As Integer
            Get
                Return mInner.CommandTimeout
            End Get
            Set(value As Integer)
                mInner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return mInner.CommandType
            End Get
            Set(value As CommandType)
                mInner.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return mInner.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                mInner.UpdatedRowSource = value
            End Set
        End Property

        Public Shadows Property Connection As SqlCeConnection
            Get
                Return mConnection
            End Get
            Set(value As SqlCeConnection)
                mConnection = value
                mInner.Connection = If(value Is Nothing, Nothing, value.Inner)
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return Connection
            End Get
            Set(value As DbConnection)
                Connection = CType(value, SqlCeConnection)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As SqlCeParameterCollection
            Get
                Return New SqlCeParameterCollection With {.Inner = mInner.Parameters}
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return mInner.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return mInner.Transaction
            End Get
            Set(value As DbTransaction)
                mInner.Transaction = CType(value, SqliteTransaction)
            End Set
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            ' Gives a SqliteParameter, where SQL Server Compact gives a SqlCeParameter.
            Return mInner.CreateParameter()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return mInner.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return mInner.ExecuteScalar()
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return mInner.ExecuteReader(behavior)
        End Function

        Public Overrides Sub Prepare()
            mInner.Prepare()
        End Sub

        Public Overrides Sub Cancel()
            mInner.Cancel()
        End Sub

    End Class

    ''' <summary>
    ''' Unlike SQL Server Compact's class, this parameter is no DbParameter and exposes no
    ''' properties; it only wraps the SQLite parameter built from its constructor arguments.
    ''' </summary>
    Public NotInheritable Class SqlCeParameter

        Friend ReadOnly Inner As SqliteParameter

        Public Sub New(ByVal parameterName As String, ByVal value As Object)
            Inner = New SqliteParameter(parameterName, value)
        End Sub

    End Class

    Public NotInheritable Class SqlCeParameterCollection

        ' The parameters of the SQLite command behind the SqlCeCommand.
        Friend Inner As SqliteParameterCollection

        Public Function Add(ByVal value As SqlCeParameter) As SqlCeParameter
            Inner.Add(value.Inner)
            Return value
        End Function

    End Class

    Public NotInheritable Class SqlCeEngine
        Implements IDisposable

        Private ReadOnly mConnectionString As String

        Public Sub New(ByVal connectionString As String)
            mConnectionString = connectionString
        End Sub

        ' Creates the empty database file; as with SQL CE, an existing file is an error.
        Public Sub CreateDatabase()
            Dim file As String = SqlCeConnection.GetDataSource(mConnectionString)
            ' SQL Server Compact reports an existing file with a SqlCeException; this stub throws
            ' an IOException, which a handler for SqlCeException does not catch.
            If IO.File.Exists(file) Then Throw New IO.IOException(String.Format("The database file already exists: {0}", file))
            SqliteConnection.CreateFile(file)
        End Sub

        ' Holds no open file between calls, so there is nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

' Keeps a local SQL Server Compact cache of five host tables and answers part and color lookups
' from the host first, falling back to that cache when the host read fails. CopyHostTable creates
' the cache file and any missing tables, then copies each table named in the shared m_hostTables
' list from the host. The three public Get methods each run one private reader twice, first
' against the host connection and then against the cache, and that reader works on either through
' IDbConnection. The per-instance flag m_CheckedLocalCache and the last-pull time link these
' calls, so a cache hit reports the time of the last successful copy. Each class validates its
' license in its shared constructor.
Imports System.ComponentModel
Imports RenleTro.Data
Imports RenleTro.Logger

Namespace RenleTro.GalaxyTrack.Bobcat

''' <summary>
''' The attribute names the provider LicenseManager.Validate uses for this type, so the shared
''' constructor below fails unless that provider grants a license.
''' </summary>
<System.ComponentModel.LicenseProvider(GetType(HardwareIdentity.ActivationLicenseProvider))> _
Public Class DatabaseLookup


    ' Statements to create the tables in the local cache.
    Private Const SQLCREATE_COLORS As String = "CREATE TABLE Colors ( [ColorCode] [int] PRIMARY KEY NOT NULL, [ColorDesc] [nvarchar](20) NOT NULL, [ColorShortDesc] [nvarchar](6) NOT NULL )"
    ''' <summary>
    ''' Image is stored as raw bytes and turned back into a Drawing.Image by
    ''' MoldMasterRecord.SetImageFromByteArray when a row is read.
    ''' </summary>
    Private Const SQLCREATE_MOLDMAST As String = "CREATE TABLE MoldMaster ( [RecordId] [int] PRIMARY KEY NOT NULL, [PartNbrSO] [int] NOT NULL, [PartNbrMold] [int] NOT NULL, [Description] [nvarchar](50) NULL, [Image] [image] NULL, [Quantity] [int] NULL, [Status] [int] NULL )"
    Private Const SQLCREATE_PNTDMAST As String = "CREATE TABLE PaintedMaster ( [RecordId] [int] PRIMARY KEY NOT NULL, [PartNbrRouting] [int] NOT NULL, [PartNbrPainted] [int] NOT NULL, [ColorCode] [int] NOT NULL, [Status] [int] NULL)"
    Private Const SQLCREATE_ROUTEMAST As String = "CREATE TABLE RoutingMaster ( [RecordId] [int] PRIMARY KEY NOT NULL, [PartNbrRouting] [int] NOT NULL, [PartNbrMold] [int] NOT NULL, [Status] [int] NULL )"
    Private Const SQLCREATE_SOMAST As String = "CREATE TABLE [SOMaster] ( [PartNbrSO] [int] PRIMARY KEY NOT NULL, [Status] [int] NULL )"

    ' File name of the local cache.
    Private Const CACHESDF_FILENAME As String = "HostCache.sdf"

    ' Dictionary containing the table names & statements to create them.
    Private Shared m_hostTables As SortedList(Of String, String)
    ' Flag controlling whether the local cache has been checked to ensure all
    ' the necessary tables have been created or not.
    Private m_CheckedLocalCache As Boolean
    ' The SQL connection string to be used when contacting the Host data store.
    Private _hostConnection As String
    ' The SQL connection string to be used when contacting the local cache data store.
    Private _localCSDFConnection As String
    ' Directory & filename of the SQL Compact 3.5 database being used as the local cache data store.
    Private _localCSDFFilename As String
    ' Datetime of the most recent successful table copy from the host.
    Private _dtLastHostPull As DateTime

    ''' <summary>
    ''' Runs once per AppDomain before first use; if Validate throws, the type initializer fails and
    ''' no DatabaseLookup can be created or used.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(DatabaseLookup))
        ' SortedList keeps the keys in sorted order, so tables are created and copied as Colors,
        ' MoldMaster, PaintedMaster, RoutingMaster, SOMaster; adding a duplicate key would throw
        ' here and break type initialization.
        m_hostTables = New SortedList(Of String, String)
        m_hostTables.Add("Colors", SQLCREATE_COLORS)
        m_hostTables.Add("MoldMaster", SQLCREATE_MOLDMAST)
        m_hostTables.Add("PaintedMaster", SQLCREATE_PNTDMAST)
        m_hostTables.Add("RoutingMaster", SQLCREATE_ROUTEMAST)
        m_hostTables.Add("SOMaster", SQLCREATE_SOMAST)
    End Sub

    ' The host tables are read through HostConnection; the local cache is HostCache.sdf in CacheFolder.
    Public Sub New(ByVal HostConnection As String, ByVal CacheFolder As String)
        ' Nothing is opened or checked here; bad connection strings or folders only surface on the
        ' first copy or lookup.
        _hostConnection = HostConnection
        _localCSDFFilename = IO.Path.Combine(CacheFolder, CACHESDF_FILENAME)
        _localCSDFConnection = "Data Source=" & _localCSDFFilename
    End Sub

    ''' <summary>
    ''' Copies the host tables into the local cache (SQL Compact 3.5), creating the cache
    ''' database and its missing tables first where necessary.
    ''' </summary>
    ''' <returns>True unless an error occurred. Errors are recorded to the logger.</returns>
    ''' <remarks></remarks>
    Public Function CopyHostTable() As Boolean

        ' Ensure the local CSDF copy of the host tables is as current as possible.
        Dim statuscheck As Boolean = True
        ' Starts True and is ANDed with each table's result, so a single failed table makes the
        ' whole copy report False while the other tables are still attempted.
        Dim statusPullRecord As Boolean = True

        ' ONE-TIME CODE WHEN A NEW DB IS CREATED STARTS HERE
        ' Vital code to create a new CSDF if the file is deleted and a new DB is created. 
        If System.IO.File.Exists(_localCSDFFilename) = False Then
            ' Its result is ignored; on success it sets m_CheckedLocalCache, so the
            ' CheckLocalDatabase step below is skipped, and on failure the flag stays False and
            ' that check runs instead.
            CreateCacheDatabase(_localCSDFFilename, _localCSDFConnection)
        End If
        ' ONE-TIME CODE WHEN A NEW DB IS CREATED ENDS HERE

        Try
            ' Both connections are built closed and handed to CopyTable as they are.
            Dim NetworkDBConnection As SqlClient.SqlConnection
            NetworkDBConnection = New SqlClient.SqlConnection(_hostConnection)
            Dim LocalCSDFConnection As New SqlServerCe.SqlCeConnection(_localCSDFConnection)

            ' Runs at most once per instance once it succeeds; CheckLocalDatabase clears the flag
            ' again when a CREATE fails, so the next call retries.
            If m_CheckedLocalCache = False Then
                ' This opens the cache connection outside its own error handling, so an open
                ' failure lands in the Catch below and the method returns False.
                CheckLocalDatabase()
            End If

            For Each tablename As String In m_hostTables.Keys
                statuscheck = Data.Misc.CopyTable(NetworkDBConnection, LocalCSDFConnection, tablename)
                If statuscheck = True Then
                    ' Set after each successful table, so it ends at the time of the last table
                    ' that copied. With Colors ok, MoldMaster failing and the rest ok, the result
                    ' is False yet the timestamp is still updated.
                    _dtLastHostPull = Date.Now
                End If
                statusPullRecord = statusPullRecord And statuscheck
            Next
            ' A table whose CopyTable returns False makes this result False, as does an exception.
            Return statusPullRecord
        Catch ex As Exception
            RenleTro.Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "PullRecord Failure: {0}", ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Returns True with the list when either source answers. Because the private reader returns
    ''' True even for zero rows, an empty host result is accepted and the cache is not consulted.
    ''' </summary>
    Public Function GetMoldMasterRecordsBySO(ByVal SOPartNumber As Integer, _
                                             ByRef MoldMasterList As List(Of MoldMasterRecord), _
                                             ByRef RetrievedFromHost As Boolean, _
                                             ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            Dim NetworkDBConnection As SqlClient.SqlConnection
            NetworkDBConnection = New SqlClient.SqlConnection(_hostConnection)

            ' A host failure, including a query error, is logged inside the private reader and
            ' only makes it return False, so control falls through to the cache.
            If _GetMoldMasterRecordsBySO(NetworkDBConnection, SOPartNumber, MoldMasterList) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            Dim LocalCSDFConnection As New SqlServerCe.SqlCeConnection(_localCSDFConnection)

            If _GetMoldMasterRecordsBySO(LocalCSDFConnection, SOPartNumber, MoldMasterList) Then
                RetrievedFromHost = False
                ' Cache data is stamped with the last pull made by this instance; if none has
                ' happened yet this is DateTime's default value.
                LocalCopyTimestamp = _dtLastHostPull
                Return True
            End If
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Error in GetMoldMasterRecord: {0}", ex)
        End Try
        ' On failure RetrievedFromHost is left as the caller passed it, and MoldMasterList holds
        ' whatever the cache attempt read, which is a new list and may be partly filled.
        LocalCopyTimestamp = Nothing
        Return False
    End Function
    ''' <summary>
    ''' Unlike the mold lookup, a part number with no row on the host returns False there, so a
    ''' missing row falls back to the cache; if neither has it, RoutingMasterRec is Nothing and the
    ''' result is False.
    ''' </summary>
    Public Function GetRoutingMasterRecordByRoutingPart(ByVal RoutingPartNumber As Integer, _
                                                        ByRef RoutingMasterRec As RoutingMasterRecord, _
                                                        ByRef RetrievedFromHost As Boolean, _
                                                        ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            Dim NetworkDBConnection As SqlClient.SqlConnection
            NetworkDBConnection = New SqlClient.SqlConnection(_hostConnection)

            If _GetRoutingMasterRecordByRoutingPart(NetworkDBConnection, RoutingPartNumber, RoutingMasterRec) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            Dim LocalCSDFConnection As New SqlServerCe.SqlCeConnection(_localCSDFConnection)

            If _GetRoutingMasterRecordByRoutingPart(LocalCSDFConnection, RoutingPartNumber, RoutingMasterRec) Then
                RetrievedFromHost = False
                LocalCopyTimestamp = _dtLastHostPull
                Return True
            End If
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Error in GetRoutingMasterRecord: {0}", ex)
        End Try
        LocalCopyTimestamp = Nothing
        Return False
    End Function
    ''' <summary>
    ''' An empty Colors table still counts as success, so an empty host list is returned without
    ''' checking the cache.
    ''' </summary>
    Public Function GetColorsList(ByRef ColorsList As List(Of ColorsRecord), _
                                  ByRef RetrievedFromHost As Boolean, _
                                  ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            Dim NetworkDBConnection As SqlClient.SqlConnection
            NetworkDBConnection = New SqlClient.SqlConnection(_hostConnection)

            If _GetColorsList(NetworkDBConnection, ColorsList) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True
            End If

            Dim LocalCSDFConnection As New SqlServerCe.SqlCeConnection(_localCSDFConnection)

            If _GetColorsList(LocalCSDFConnection, ColorsList) Then
                RetrievedFromHost = False
                LocalCopyTimestamp = _dtLastHostPull
                Return True
            End If
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Error in GetColorsList: {0}", ex)
        End Try
        LocalCopyTimestamp = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Shared by the host and cache paths: the same SQL runs on SqlClient and SqlServerCe through
    ''' the IDbConnection interfaces.
    ''' </summary>
    Private Function _GetMoldMasterRecordsBySO(ByVal Connection As IDbConnection, _
                                               ByVal SOPartNumber As Integer, _
                                               ByRef MoldMasterList As List(Of MoldMasterRecord)) As Boolean

        MoldMasterList = New List(Of MoldMasterRecord)
        ' SOPartNumber is an Integer, so the text formatted into the WHERE clause is only a
        ' number.
        Dim cmdText As String = String.Format("SELECT * FROM MoldMaster WHERE PartNbrSO={0}", SOPartNumber)
        ' A connection the caller opened is left open.
        Dim isConnectionOpenedHere As Boolean = False
        Try
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
                isConnectionOpenedHere = True
            End If

            Dim MoldMasterCommand As IDbCommand = Connection.CreateCommand()
            MoldMasterCommand.CommandText = cmdText
            Using reader As IDataReader = MoldMasterCommand.ExecuteReader()
                While reader.Read
                    Dim MoldMasterRec As MoldMasterRecord = New MoldMasterRecord
                    With MoldMasterRec
                        ' -1 is passed as the default for the key and part-number columns, 0 for
                        ' Quantity and Status, and Nothing for Description.
                        .RecordId = SqlConnectionManager.GetIntegerValue(reader("RecordId"), -1)
                        .PartNbrSO = SqlConnectionManager.GetIntegerValue(reader("PartNbrSO"), -1)
                        .PartNbrMold = SqlConnectionManager.GetIntegerValue(reader("PartNbrMold"), -1)
                        .Description = SqlConnectionManager.GetStringValue(reader("Description"), Nothing, True)
                        If reader("Image") IsNot DBNull.Value Then
                            ' An Image value that is not a valid image makes FromStream throw,
                            ' which is caught below, so the whole read returns False and the
                            ' public method moves on to the cache.
                            .SetImageFromByteArray(reader("Image"))
                        Else
                            .Image = Nothing
                        End If
                        .Quantity = SqlConnectionManager.GetIntegerValue(reader("Quantity"), 0)
                        .Status = SqlConnectionManager.GetIntegerValue(reader("Status"), 0)
                    End With
                    MoldMasterList.Add(MoldMasterRec)
                End While
                ' Returning from inside Using and Try still disposes the reader and runs the
                ' Finally, so a connection opened here is closed.
                Return True
            End Using

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Error in _GetMoldMasterRecordsBySO: {0}", ex)
        Finally
            If isConnectionOpenedHere = True Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function
    Private Function _GetRoutingMasterRecordByRoutingPart(ByVal Connection As IDbConnection, _
                                                   ByVal RoutingPartNumber As Integer, _
                                                   ByRef RoutingMasterRec As RoutingMasterRecord) As Boolean
        RoutingMasterRec = Nothing
        ' Only the first row the reader yields is used; with no ORDER BY, which row that is when
        ' several match is up to the database.
        Dim cmdText As String = String.Format("SELECT * FROM RoutingMaster WHERE PartNbrRouting={0}", RoutingPartNumber)
        Dim isConnectionOpenedHere As Boolean = False
        Try
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
                isConnectionOpenedHere = True
            End If

            Dim RoutingMasterCommand As IDbCommand = Connection.CreateCommand()
            RoutingMasterCommand.CommandText = cmdText
            Using reader As IDataReader = RoutingMasterCommand.ExecuteReader()
                ' No row leaves RoutingMasterRec as Nothing and falls through to Return False
                ' after the Finally.
                If reader.Read Then
                    RoutingMasterRec = New RoutingMasterRecord
                    With RoutingMasterRec
                        .RecordId = SqlConnectionManager.GetIntegerValue(reader("RecordId"), -1)
                        .PartNbrRouting = SqlConnectionManager.GetIntegerValue(reader("PartNbrRouting"), -1)
                        .PartNbrMold = SqlConnectionManager.GetIntegerValue(reader("PartNbrMold"), -1)
                        .Status = SqlConnectionManager.GetIntegerValue(reader("Status"), 0)
                    End With
                    Return True
                End If
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Error in _GetRoutingMasterRecordByRoutingPart: {0}", ex)
        Finally
            If isConnectionOpenedHere = True Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function

    Private Function _GetColorsList(ByVal Connection As IDbConnection, _
                                    ByRef ColorsList As List(Of ColorsRecord)) As Boolean

        ColorsList = New List(Of ColorsRecord)
        ' ORDER BY ColorCode gives the list ascending by code from either source.
        Dim cmdText As String = "SELECT * FROM Colors ORDER BY ColorCode"
        Dim isConnectionOpenedHere As Boolean = False
        Try
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
                isConnectionOpenedHere = True
            End If

            Dim ColorsCommand As IDbCommand = Connection.CreateCommand()
            ColorsCommand.CommandText = cmdText
            Using reader As IDataReader = ColorsCommand.ExecuteReader()
                While reader.Read
                    Dim ColorRec As New ColorsRecord

                    ColorRec.ColorCode = SqlConnectionManager.GetIntegerValue(reader("ColorCode"), -1)
                    ' "Not Found" and "---" are passed as the defaults for the two description
                    ' columns.
                    ColorRec.ColorDesc = SqlConnectionManager.GetStringValue(reader("ColorDesc"), "Not Found", True)
                    ColorRec.ColorShortDesc = SqlConnectionManager.GetStringValue(reader("ColorShortDesc"), "---", True)

                    ColorsList.Add(ColorRec)
                End While
            End Using
            Return True
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Error in GetColorsList: {0}", ex)

        Finally
            If isConnectionOpenedHere = True Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function



    '1. Check the table names, confirm which tables exist in the current CSDF file, then
    ' create the tables that are missing.
    Public Function GetTableNames(ByVal Connection As IDbConnection, _
                           ByRef TableNames As List(Of String)) As Boolean
        TableNames = Nothing
        Dim BolNewConnection As Boolean = False
        Try
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
                BolNewConnection = True
            End If

            TableNames = New List(Of String)

            Dim CmdGetTableName As IDbCommand = Connection.CreateCommand()
            ' information_schema.tables is queried the same way on the host and on the cache, so
            ' this works for either connection.
            CmdGetTableName.CommandText = "SELECT TABLE_NAME FROM information_schema.tables"
            Dim rdrGetTableName As IDataReader = CmdGetTableName.ExecuteReader

            While (rdrGetTableName.Read)
                ' An empty string is passed as the default for a NULL name.
                TableNames.Add(SqlConnectionManager.GetStringValue(rdrGetTableName("TABLE_NAME"), "", True))
            End While
            rdrGetTableName.Close()
            Return True
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Deploy Hierarchy error - In function GetTableNames: {0}", ex)
        Finally
            If BolNewConnection Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function
    Public Function GetColumnNames(ByVal Connection As IDbConnection, _
                                ByVal TableName As String, _
                                ByRef ColumnNames As List(Of String)) As Boolean
        ColumnNames = Nothing
        Dim BolNewConnection As Boolean = False
        Try
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
                BolNewConnection = True
            End If

            ColumnNames = New List(Of String)

            Dim CmdGetColumnName As IDbCommand = Connection.CreateCommand()
            ' The table name is sent as a parameter rather than built into the SQL text.
            CmdGetColumnName.CommandText = "SELECT column_name FROM information_schema.columns WHERE table_name=@TableName"
            Dim TableNameParam As IDbDataParameter = CmdGetColumnName.CreateParameter()
            TableNameParam.ParameterName = "@TableName"
            ' A Nothing name is sent as an empty string, which matches no table and gives an empty
            ' list with a True result.
            TableNameParam.Value = If(TableName, String.Empty)
            CmdGetColumnName.Parameters.Add(TableNameParam)
            Dim rdrGetColumnName As IDataReader = CmdGetColumnName.ExecuteReader

            While (rdrGetColumnName.Read)
                ColumnNames.Add(SqlConnectionManager.GetStringValue(rdrGetColumnName("column_name"), "", True))
            End While
            rdrGetColumnName.Close()
            Return True

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Deploy Hierarchy error - In function GetColumnName: {0}", ex)
        Finally
            If BolNewConnection Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function

    ' Check the current local cache, insert tables where necessary.
    Private Function CheckLocalDatabase() As Boolean
        ' Set before the checks so a clean pass leaves it True; each failed CREATE below clears it
        ' so CopyHostTable will run this check again on its next call.
        m_CheckedLocalCache = True

        Dim TableNames As List(Of String) = Nothing

        Dim LocalCSDFConnection As New SqlServerCe.SqlCeConnection(_localCSDFConnection)
        ' Opened here, so GetTableNames sees an open connection and leaves it open for the CREATE
        ' commands; an open failure is not caught here and propagates to the caller.
        LocalCSDFConnection.Open()
        ' If the table list can't be read, no table is created, the flag stays True and the method
        ' returns True.
        If GetTableNames(LocalCSDFConnection, TableNames) = True Then
            For Each cmdset As KeyValuePair(Of String, String) In m_hostTables
                ' Contains uses a case-sensitive ordinal string comparison, so a table whose name
                ' differs only in case counts as missing and its CREATE is attempted.
                If Not TableNames.Contains(cmdset.Key) Then
                    AppLogger.LogMsg(Logger.LogLevel.Debug, "Database Table Missing - Attempt Table Create: {0}", cmdset.Key)
                    Try
                        Dim SqlCmd As SqlServerCe.SqlCeCommand = LocalCSDFConnection.CreateCommand()
                        SqlCmd.CommandText = cmdset.Value
                        SqlCmd.ExecuteNonQuery()

                        AppLogger.LogMsg(Logger.LogLevel.Debug, "Executed New Database Table Command: {0}", cmdset.Key)
                    Catch ex As Exception
                        AppLogger.LogMsg(Logger.LogLevel.Warning, "Failed to Execute New Database Table Command: {0}", ex)
                        m_CheckedLocalCache = False
                    End Try
                End If
            Next

        End If
        LocalCSDFConnection.Close()

        Return m_CheckedLocalCache
    End Function

    ' Create the local cache database.
    Private Function CreateCacheDatabase(ByVal CacheFilename As String, ByVal NewDBConnectionString As String) As Boolean
        Try
            Dim LocalCSDFDir As String = IO.Path.GetDirectoryName(CacheFilename)
            ' CreateDirectory also creates any missing parent folders of the cache path.
            If IO.Directory.Exists(LocalCSDFDir) = False Then
                IO.Directory.CreateDirectory(LocalCSDFDir)
            End If
            'The CeEngine object has methods CreateDatabase and Compact that have no arguments
            'but act on the database that was specified when the object was instantiated.
            Dim NewSDFEngine As New SqlServerCe.SqlCeEngine(NewDBConnectionString)
            NewSDFEngine.CreateDatabase()

            Dim LocalCSDFConnection As New SqlServerCe.SqlCeConnection(NewDBConnectionString)
            LocalCSDFConnection.Open()

            ' Its result is ignored; failures of single CREATE statements are only logged there,
            ' and the cache is still marked checked below, so CheckLocalDatabase will not look for
            ' missing tables again in this instance.
            CreateCacheTables(LocalCSDFConnection)

            LocalCSDFConnection.Close()
            ' On any exception above, this is not reached and the flag keeps its earlier value, so
            ' CopyHostTable's check still runs.
            m_CheckedLocalCache = True
            Return True

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Error in CreateCacheDatabase: {0}", ex)
        End Try
        Return False
    End Function

    ' Create the database tables for the local cache database.
    Private Function CreateCacheTables(ByVal LocalCSDFConnection As SqlServerCe.SqlCeConnection) As Boolean
        Try
            ' Each CREATE has its own Try, so one failing table does not stop the others; the
            ' outer Try only catches errors outside a single command.
            For Each cmdset As String In m_hostTables.Values
                Try
                    Dim SqlCmd As SqlServerCe.SqlCeCommand = LocalCSDFConnection.CreateCommand()
                    SqlCmd.CommandText = cmdset
                    SqlCmd.ExecuteNonQuery()
                Catch ex As Exception
                    AppLogger.LogMsg(Logger.LogLevel.Error, "Error in CreateCacheTables: {0}", ex)
                End Try
            Next
            ' Returns True whenever the loop finishes, even if every CREATE failed.
            Return True

        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Error, "Error in CreateCacheTables: {0}", ex)
        End Try
        Return False
    End Function

End Class

''' <summary>
''' One MoldMaster row as read by _GetMoldMasterRecordsBySO, from either the host or the cache.
''' </summary>
<System.ComponentModel.LicenseProvider(GetType(HardwareIdentity.ActivationLicenseProvider))> _
Public Class MoldMasterRecord
    Public RecordId As Integer
    Public PartNbrSO As Integer
    Public PartNbrMold As Integer
    Public Description As String
    Public Image As Drawing.Image
    Public Quantity As Integer
    Public Status As Integer

    Shared Sub New()
        LicenseManager.Validate(GetType(MoldMasterRecord))
    End Sub

    ''' <summary>
    ''' Validates on every construction as well as once per type, so each record object checks the
    ''' license.
    ''' </summary>
    Public Sub New()
        ' Ensure the license is validated
        LicenseManager.Validate(GetType(MoldMasterRecord))
    End Sub

    ''' <summary>
    ''' Image is cleared first so that if the bytes are Nothing or not an image and a call below
    ''' throws, Image stays Nothing rather than holding a previous picture.
    ''' </summary>
    Public Sub SetImageFromByteArray(ByVal img() As Byte)
        Image = Nothing
        ' The stream stays open: the image reads from it for as long as it is used.
        Dim stream As New IO.MemoryStream(img)
        Image = Drawing.Image.FromStream(stream)
    End Sub
End Class


''' <summary>
''' One RoutingMaster row; _GetRoutingMasterRecordByRoutingPart fills it with -1 for missing keys
''' and part numbers and 0 for a missing Status.
''' </summary>
<System.ComponentModel.LicenseProvider(GetType(HardwareIdentity.ActivationLicenseProvider))> _
Public Class RoutingMasterRecord
    Public RecordId As Integer
    Public PartNbrRouting As Integer
    Public PartNbrMold As Integer
    Public Status As Integer

    Shared Sub New()
        LicenseManager.Validate(GetType(RoutingMasterRecord))
    End Sub

    Public Sub New()
        ' Ensure the license is validated
        LicenseManager.Validate(GetType(RoutingMasterRecord))
    End Sub
End Class

''' <summary>
''' One Colors row; _GetColorsList builds a list of these ordered by ColorCode.
''' </summary>
<System.ComponentModel.LicenseProvider(GetType(HardwareIdentity.ActivationLicenseProvider))> _
Public Class ColorsRecord
    Public ColorCode As Integer
    Public ColorDesc As String
    Public ColorShortDesc As String

    Shared Sub New()
        LicenseManager.Validate(GetType(ColorsRecord))
    End Sub

    ''' <summary>
    ''' As with the other record classes, each new instance repeats the license check done by the
    ''' shared constructor.
    ''' </summary>
    Public Sub New()
        ' Ensure the license is validated
        LicenseManager.Validate(GetType(ColorsRecord))
    End Sub
End Class

End Namespace

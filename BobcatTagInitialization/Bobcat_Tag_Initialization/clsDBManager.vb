' Keeps a local SQL Server Compact database with one EXPNumbers table that records numbers and the
' time each was last stored. Constructing clsDBManager sets the shared connection string and
' connection. CheckDBVersion then rebuilds the database when the CheckForNewDB setting is on and
' no version file exists, moving any old database file aside first. The nested EXPNumbers class
' offers shared query methods that run against the shared mConnection, so the constructor or the
' Connection property has to set it before they are called. Each query opens the connection if it
' is closed and closes it afterward, and failures are logged rather than thrown.
Imports RenleTro.Logger
Imports System.Data.SqlServerCe
Imports System.Text
Imports System.IO

Namespace Bobcat_Tag_Initialization
Public Class clsDBManager

#Region "Constructor"

    Private Const cnClassName As String = "clsDBManager"

    Private Shared mConnection As SqlCeConnection
    Public Shared mConnectionString As String
    ''' <summary>
    ''' Filled once when the type is initialized, from GetAppDataFolder, and used as the folder for
    ''' both the database file and the version file.
    ''' </summary>
    Private Shared mDBDirectory As String = GetAppDataFolder()
    ''' <summary>
    ''' Shared initializers run in the order written, so mDBDirectory above is already set here;
    ''' cSDBFILENAME is a constant and needs no ordering.
    ''' </summary>
    Private Shared ReadOnly cSDBNAME As String = Path.Combine(mDBDirectory, cSDBFILENAME)
    Private Shared mDBCreatePath As String = cSDBNAME
    ''' <summary>
    ''' Plain text file, despite its .sdf extension, whose first line holds the recorded database
    ''' version; the constructor sets the path and SetDBFileVersionNum writes the file.
    ''' </summary>
    Private Shared mDBVersionFilePath As String
    ''' <summary>
    ''' Set to True only after CreateDB gets through both the file and table steps without reaching
    ''' its outer handler.
    ''' </summary>
    Private mCreatedDB As Boolean = False

    ''' <summary>
    ''' ExpNumber is the primary key, so inserting a number already in the table fails, and values
    ''' are limited to 10 characters.
    ''' </summary>
    Private Const cSQLCREATEEXPNUMBERS As String = "CREATE TABLE EXPNumbers ( [ExpNumber] [nvarchar](10) PRIMARY KEY NOT NULL, [TimeStamp] [datetime] NOT NULL )"
    ''' <summary>
    ''' Written to the version file after a rebuild; a stored value that differs from this only
    ''' produces a warning and does not trigger a rebuild.
    ''' </summary>
    Private Const cSDBVER As String = "1.1"
    Private Const cSDBVERSIONKEY As String = "DBVersionExpNumbers"
    Private Const cSDBFILENAME As String = "EXP_Numbers.sdf"

    Private Shared mDBVersionList As SortedList(Of String, String)

    ''' <summary>
    ''' Setting this replaces the connection that TestDBConnection and every EXPNumbers query method
    ''' use.
    ''' </summary>
    Public Shared Property Connection As SqlCeConnection
        Get
            Return mConnection
        End Get
        Set(value As SqlCeConnection)
            mConnection = value
        End Set
    End Property

    ''' <summary>
    ''' With no argument the connection points at EXP_Numbers.sdf in the app data folder. Any
    ''' exception in these steps, including one from CheckDBVersion, is logged as a warning and the
    ''' instance is still returned.
    ''' </summary>
    Public Sub New(Optional ByVal pConnectionString As String = Nothing)
        Try
            mConnectionString = If(pConnectionString, "Data Source=" & cSDBNAME)
            mConnection = New SqlCeConnection(mConnectionString)
            mDBVersionFilePath = Path.Combine(mDBDirectory, "Bobcat_Tag_Init.sdf")

            ' Runs after mConnectionString is set because CreateDB builds its engine and
            ' connection from it.
            CheckDBVersion()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warn, "{0}", ex.Message)
        End Try

    End Sub

#End Region 'Constructor

#Region "DB Connection Test"

    ''' <summary>
    ''' Returns True only when the shared connection exists, opens and reaches the Open state, and
    ''' it is closed again before returning. A Nothing connection or a failure to open gives False.
    ''' </summary>
    Public Shared Function TestDBConnection() As Boolean
        TestDBConnection = False
        Try
            If mConnection IsNot Nothing Then
                mConnection.Open()
                If (mConnection.State = ConnectionState.Open) Then
                    mConnection.Close()
                    TestDBConnection = True
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warn, "Unable to connect to data.db.: ({0})", ex.Message)
        End Try
    End Function

#End Region 'DB Connection Test

#Region "DB File and Version Handling"

    'Check the stored DB version and create the DB file when no version has been recorded.
    Private Sub CheckDBVersion()

        If My.Settings.CheckForNewDB = True Then
            Dim storedDBVersion As String = ""

            ' A missing version file becomes "None"; an existing file contributes only its first
            ' line. For example, a file holding "1.0" keeps the current database and logs a
            ' warning.
            If System.IO.File.Exists(mDBVersionFilePath) Then
                Using dbStrm2 As StreamReader = New StreamReader(mDBVersionFilePath)
                    storedDBVersion = dbStrm2.ReadLine()
                End Using
            Else
                storedDBVersion = "None"
            End If

            ' Only the "None" case rebuilds, and any recorded version, matching or not, leaves the
            ' existing database untouched.
            If storedDBVersion <> "None" Then
                If storedDBVersion <> cSDBVER Then
                    AppLogger.LogMsg(LogLevel.Warn, "Not Changing from Database ver:{0}", storedDBVersion)
                End If
            Else
                AppLogger.LogMsgUncond(LogLevel.Info, "Changing from Database {0} ver:{1} to ver:{2}", cSDBNAME, storedDBVersion, cSDBVER)

                ' storedDBVersion is always "None" on this branch, so the backup is
                ' EXP_Numbers.VNone.sdf beside the version file, replaced on each rebuild.
                Dim lastDBFileName As String = Path.Combine(Path.GetDirectoryName(mDBVersionFilePath), String.Format("EXP_Numbers.V{0}.sdf", storedDBVersion))

                ' The old file is removed because SqlCeEngine.CreateDatabase fails when the target
                ' file already exists.
                If File.Exists(mDBCreatePath) Then
                    File.Copy(mDBCreatePath, lastDBFileName, True) ' Overwrite any existing file.
                    File.Delete(mDBCreatePath)
                End If

                ' Create new DB as needed.
                CreateDB()

                'Set the DB file's version number.
                SetDBFileVersionNum(mDBVersionFilePath)
                AppLogger.LogMsgUncond(LogLevel.Info, "Database has been reset for use. {0} ver:{1} to ver:{2}", cSDBNAME, storedDBVersion, cSDBVER)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the file with a single UTF-8 line, and the StreamReader in CheckDBVersion detects
    ''' the encoding mark, so ReadLine returns the bare version text. CheckDBVersion writes this
    ''' even when CreateDB returns False. Once the file exists, later starts skip the rebuild.
    ''' </summary>
    Private Sub SetDBFileVersionNum(ByVal dbFilePath As String)
        'Write the DB version number to the DB text file.
        Using dbStrm As StreamWriter = New StreamWriter(dbFilePath, False, Encoding.UTF8)
            dbStrm.WriteLine(cSDBVER)
        End Using
    End Sub

    ''' <summary>
    ''' Create the database.
    ''' This will create the SDF and it's needed tables.
    ''' </summary>
    ''' <returns>True  if DB created successfully</returns>
    Private Function CreateDB() As Boolean
        'Create the Database.
        Try


            ' The directory must exist before the engine can create the database file inside it.
            If Not Directory.Exists(mDBDirectory) Then
                Directory.CreateDirectory(mDBDirectory)
            End If

            ' A failure creating the file jumps to the outer handler and the method returns False.
            Dim engine As New SqlCeEngine(mConnectionString)
            engine.CreateDatabase()
            engine.Dispose()

            Dim cn As New SqlCeConnection(mConnectionString)
            cn.Open()

            ' A failed CREATE TABLE is only logged, so the method still returns True with the
            ' database file present but without the table.
            Try
                Try
                    Dim cmd As SqlCeCommand
                    cmd = cn.CreateCommand
                    cmd.CommandText = cSQLCREATEEXPNUMBERS
                    cmd.ExecuteNonQuery()
                Catch ex As Exception 'DB Already Exists Error
                    AppLogger.LogMsg(LogLevel.Error, clsValidation.TableCreateError, ex)
                End Try
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, clsValidation.TableCreateError, ex)
            End Try

            cn.Close()

            'Set the boolean flag to indicate it's success.
            mCreatedDB = True

            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "In Creation of Database has failed:", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Create the table on the current connection.
    ''' </summary>
    ''' <returns>True  if the table step completed</returns>
    Private Function CreateTable() As Boolean
        ' Runs on the shared connection without opening it, so the connection must already be
        ' open. A failed CREATE TABLE is logged by the inner handler and True is still returned.
        Try
            Try
                Dim cmd As SqlCeCommand
                cmd = Connection.CreateCommand
                cmd.CommandText = cSQLCREATEEXPNUMBERS
                cmd.ExecuteNonQuery()

            Catch ex As Exception 'DB Already Exists Error
                AppLogger.LogMsg(LogLevel.Error, clsValidation.TableCreateError, ex)
            End Try

            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, clsValidation.TableCreateError, ex)
        End Try

        Return False
    End Function

#End Region 'DB File and Version Handling

#Region "DBFields for Tables"

    ' Parameter names of the EXPNumbers columns.
    Public Class TAG_ID
        ''' <summary>
        ''' These parameter names double as the placeholders in the EXPNumbers SQL below, so each
        ''' bound value's name matches its placeholder.
        ''' </summary>
        Public Const clsName As String = "@ExpNumber"
    End Class

    Public Class TIMESTAMP
        Public Const clsName As String = "@TimeStamp"
    End Class

    Public Class EXPNumbers
        Public Const clsName As String = "EXPNumbers"

        ''' <summary>
        ''' Counts rows for one number, and since ExpNumber is the key the count is 0 or 1.
        ''' </summary>
        Private Const SELECTNUMEXPNUMBER As String = "SELECT COUNT(*) FROM EXPNumbers WHERE ExpNumber = " & TAG_ID.clsName
        ''' <summary>
        ''' Picks the number with the newest TimeStamp. On an empty table no row matches, and when
        ''' several rows share the newest time, which one comes first is not fixed.
        ''' </summary>
        Private Const SELECTLASTEXPNUMBER As String = "SELECT ExpNumber FROM EXPNumbers WHERE TimeStamp = (SELECT MAX(TimeStamp) FROM EXPNumbers)"
        Private Const INSERTEXPNUMBER As String = "INSERT INTO EXPNumbers (ExpNumber, TimeStamp) VALUES (" & TAG_ID.clsName & ", " & TIMESTAMP.clsName & ")"
        ''' <summary>
        ''' Moving a number's TimeStamp to now makes it the row that the GetLast query returns.
        ''' </summary>
        Private Const UPDATEEXPNUMBER As String = "UPDATE EXPNumbers SET TimeStamp = " & TIMESTAMP.clsName & " WHERE ExpNumber = " & TAG_ID.clsName
        ''' <summary>
        ''' Delete binds this to a cutoff five years before now.
        ''' </summary>
        Private Const DELETEEXPNUMBER As String = "DELETE FROM EXPNumbers WHERE TimeStamp < " & TIMESTAMP.clsName

        ''' <summary>
        ''' Returns True when the number is present, and any error is logged and reported as False,
        ''' the same as absent.
        ''' </summary>
        Public Shared Function Exists(ExpNbr As String) As Boolean

            Dim rc As Boolean = False
            Dim cmd As SqlCeCommand = Nothing
            Dim PARAM As SqlCeParameter = Nothing

            Try

                PARAM = New SqlCeParameter(TAG_ID.clsName, ExpNbr)

                cmd = New SqlCeCommand(SELECTNUMEXPNUMBER, mConnection)
                cmd.CommandType = CommandType.Text
                cmd.Parameters.Add(PARAM)

                ' The connection is opened only if it is closed and is always closed afterward, so
                ' a caller that had it open finds it closed on return.
                If cmd.Connection.State <> ConnectionState.Open Then
                    cmd.Connection.Open()
                End If

                ' COUNT(*) comes back as an integer scalar, so the cast succeeds for both 0 and 1.
                rc = CType(cmd.ExecuteScalar, Integer) > 0

                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error,
                                 clsName & clsValidation.ErrorLineFormat, clsValidation.ErrorLabel, "Exists",
                                 ex.Message, clsValidation.StackTraceLabel & ex.ToString)
            Finally
                ' Closes the connection when an exception skipped the close above.
                If (cmd IsNot Nothing) AndAlso cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                PARAM = Nothing
                cmd.Dispose()
            End Try

            Return rc
        End Function

        ''' <summary>
        ''' Returns the most recently stored number. ExecuteScalar yields Nothing when no row
        ''' matches, so an empty table returns Nothing, while an error returns the empty string.
        ''' </summary>
        Public Shared Function GetLast() As String

            Dim val As String = ""
            Dim cmd As SqlCeCommand = Nothing

            Try

                cmd = New SqlCeCommand(SELECTLASTEXPNUMBER, mConnection)
                cmd.CommandType = CommandType.Text

                If cmd.Connection.State <> ConnectionState.Open Then
                    cmd.Connection.Open()
                End If

                val = CType(cmd.ExecuteScalar, String)

                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error,
                                 clsName & clsValidation.ErrorLineFormat, clsValidation.ErrorLabel, "GetLast",
                                 ex.Message, clsValidation.StackTraceLabel & ex.ToString)
            Finally
                If (cmd IsNot Nothing) AndAlso cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Dispose()
            End Try

            Return val
        End Function

        ''' <summary>
        ''' Adds the number stamped with the local current time and returns True when a row was
        ''' written. A duplicate number breaks the primary key, and that error is logged and
        ''' returned as False.
        ''' </summary>
        Public Shared Function Insert(ExpNbr As String) As Boolean

            Dim rc As Boolean = False
            Dim cmd As SqlCeCommand = Nothing
            Dim PARAM As SqlCeParameter = Nothing
            Dim PARAM1 As SqlCeParameter = Nothing

            Try

                PARAM = New SqlCeParameter(TAG_ID.clsName, ExpNbr)
                PARAM1 = New SqlCeParameter(TIMESTAMP.clsName, DateTime.Now)

                cmd = New SqlCeCommand(INSERTEXPNUMBER, mConnection)
                cmd.CommandType = CommandType.Text
                cmd.Parameters.Add(PARAM)
                cmd.Parameters.Add(PARAM1)

                If cmd.Connection.State <> ConnectionState.Open Then
                    cmd.Connection.Open()
                End If

                Dim rowsAffected As Integer = cmd.ExecuteNonQuery()

                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If

                rc = (rowsAffected > 0)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error,
                                 clsName & clsValidation.ErrorLineFormat, clsValidation.ErrorLabel, "Insert",
                                 ex.Message, clsValidation.StackTraceLabel & ex.ToString)
            Finally
                If (cmd IsNot Nothing) AndAlso cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                PARAM = Nothing
                PARAM1 = Nothing
                cmd.Dispose()
            End Try

            Return rc
        End Function


        ''' <summary>
        ''' A number not in the table affects 0 rows, so the method returns False without adding it.
        ''' </summary>
        Public Shared Function Update(ExpNbr As String) As Boolean

            Dim rc As Boolean = False
            Dim cmd As SqlCeCommand = Nothing
            Dim PARAM As SqlCeParameter = Nothing
            Dim PARAM1 As SqlCeParameter = Nothing

            Try

                PARAM = New SqlCeParameter(TAG_ID.clsName, ExpNbr)
                PARAM1 = New SqlCeParameter(TIMESTAMP.clsName, DateTime.Now)

                cmd = New SqlCeCommand(UPDATEEXPNUMBER, mConnection)
                cmd.CommandType = CommandType.Text
                cmd.Parameters.Add(PARAM)
                cmd.Parameters.Add(PARAM1)

                If cmd.Connection.State <> ConnectionState.Open Then
                    cmd.Connection.Open()
                End If

                Dim rowsAffected As Integer = cmd.ExecuteNonQuery()

                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If

                rc = (rowsAffected > 0)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error,
                                 clsName & clsValidation.ErrorLineFormat, clsValidation.ErrorLabel, "Update",
                                 ex.Message, clsValidation.StackTraceLabel & ex.ToString)
            Finally
                If (cmd IsNot Nothing) AndAlso cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                PARAM = Nothing
                PARAM1 = Nothing
                cmd.Dispose()
            End Try

            Return rc
        End Function

        ''' <summary>
        ''' Removes every row stamped more than five years before now. A run that removes nothing
        ''' still returns True because rowsAffected is 0, and only an exception gives False.
        ''' </summary>
        Public Shared Function Delete() As Boolean

            Dim rc As Boolean = False
            Dim cmd As SqlCeCommand = Nothing
            Dim PARAM As SqlCeParameter = Nothing

            Try

                ' A row stamped five years and one day ago falls below this cutoff and is deleted,
                ' while one stamped four years ago is kept.
                PARAM = New SqlCeParameter(TIMESTAMP.clsName, DateTime.Now.AddYears(-5))

                cmd = New SqlCeCommand(DELETEEXPNUMBER, mConnection)
                cmd.CommandType = CommandType.Text
                cmd.Parameters.Add(PARAM)

                If cmd.Connection.State <> ConnectionState.Open Then
                    cmd.Connection.Open()
                End If

                Dim rowsAffected As Integer = cmd.ExecuteNonQuery()

                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If

                rc = (rowsAffected >= 0)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error,
                                 clsName & clsValidation.ErrorLineFormat, clsValidation.ErrorLabel, "Delete",
                                 ex.Message, clsValidation.StackTraceLabel & ex.ToString)
            Finally
                If (cmd IsNot Nothing) AndAlso cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                PARAM = Nothing
                cmd.Dispose()
            End Try

            Return rc
        End Function

    End Class

#End Region 'DBFields for Tables

End Class
End Namespace

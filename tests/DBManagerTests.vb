Imports System.Data.SqlServerCe
Imports System.IO
Imports Bobcat_Tag_Initialization

' The EXP number database as frmMain uses it: New clsDBManager, then the shared EXPNumbers calls.
Public Class DBManagerTests

    ' Builds clsDBManager on a data folder without its database and version file; returns the database path.
    Private Shared Function NewDatabase() As String
        ' This first construction is used only to learn the database path, which follows the "Data
        ' Source=" prefix of the shared connection string.
        Dim db As New clsDBManager
        Dim dbFile As String = clsDBManager.mConnectionString.Substring("Data Source=".Length)
        ' Deletes both the database and the version file kept beside it. File.Delete does not
        ' throw for a missing file, so a first run works too.
        For Each name As String In {dbFile, Path.Combine(Path.GetDirectoryName(dbFile), "Bobcat_Tag_Init.sdf")}
            File.Delete(name)
        Next
        ' The second construction finds neither file and builds them again from scratch.
        db = New clsDBManager
        Return dbFile
    End Function

    Private Shared Sub InsertWithTimeStamp(ByVal expNumber As String, ByVal stamp As DateTime)
        ' Writes directly through the shared connection, because Insert gives no way to choose a
        ' past TimeStamp.
        Using cmd As New SqlCeCommand("INSERT INTO EXPNumbers (ExpNumber, TimeStamp) VALUES (@n, @t)", clsDBManager.Connection)
            cmd.Parameters.Add(New SqlCeParameter("@n", expNumber))
            cmd.Parameters.Add(New SqlCeParameter("@t", stamp))
            ' The shared connection is opened and closed around this one command, so that it is
            ' left closed for the clsDBManager calls that follow.
            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
            cmd.Connection.Close()
        End Using
    End Sub

    <Fact>
    Public Sub FirstConstructionCreatesDatabaseAndVersionFileAndSecondKeepsThem()
        Dim dbFile As String = NewDatabase()
        Dim versionFile As String = Path.Combine(Path.GetDirectoryName(dbFile), "Bobcat_Tag_Init.sdf")
        Assert.Equal("EXP_Numbers.sdf", Path.GetFileName(dbFile))
        Assert.True(File.Exists(dbFile))
        ' The version file's first line holds the schema version.
        Assert.Equal("1.1", File.ReadAllLines(versionFile)(0))
        Assert.True(clsDBManager.TestDBConnection)
        Assert.True(clsDBManager.EXPNumbers.Insert("5"))

        ' Constructing again over existing files keeps their rows.
        Dim again As New clsDBManager
        Assert.True(clsDBManager.EXPNumbers.Exists("5"))
    End Sub

    <Fact>
    Public Sub TestDBConnectionFailsWithoutDatabaseFile()
        ' The database is built and then its file is removed, so the connection test has nothing
        ' to open.
        File.Delete(NewDatabase())
        Assert.False(clsDBManager.TestDBConnection)
    End Sub

    <Fact>
    Public Sub InsertThenExistsAndGetLast()
        NewDatabase()
        ' GetLast returns Nothing on an empty table.
        Assert.Null(clsDBManager.EXPNumbers.GetLast)
        Assert.True(clsDBManager.EXPNumbers.Insert("41"))
        ' The pause gives the two rows distinct timestamps. GetLast then returns "40", the newer
        ' row, and not the larger number "41".
        Threading.Thread.Sleep(20)
        Assert.True(clsDBManager.EXPNumbers.Insert("40"))
        Assert.True(clsDBManager.EXPNumbers.Exists("41"))
        Assert.False(clsDBManager.EXPNumbers.Exists("42"))
        Assert.Equal("40", clsDBManager.EXPNumbers.GetLast)
    End Sub

    <Fact>
    Public Sub InsertingSameNumberTwiceFails()
        NewDatabase()
        Assert.True(clsDBManager.EXPNumbers.Insert("7"))
        ' A second Insert of an existing number returns False rather than throwing.
        Assert.False(clsDBManager.EXPNumbers.Insert("7"))
    End Sub

    <Fact>
    Public Sub UpdateChangesRowAndReportsFalseForUnknownNumber()
        NewDatabase()
        Assert.True(clsDBManager.EXPNumbers.Insert("1"))
        Threading.Thread.Sleep(20)
        Assert.True(clsDBManager.EXPNumbers.Insert("2"))
        Threading.Thread.Sleep(20)
        ' Update refreshes the row's timestamp, so "1" becomes the last number even though "2" was
        ' inserted later.
        Assert.True(clsDBManager.EXPNumbers.Update("1"))
        Assert.Equal("1", clsDBManager.EXPNumbers.GetLast)
        ' Update of a number that has no row reports False.
        Assert.False(clsDBManager.EXPNumbers.Update("3"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesRowsOlderThanFiveYearsAndKeepsNewerOnes()
        NewDatabase()
        ' One day on each side of the five-year cut-off, so Delete must remove exactly the older
        ' row.
        InsertWithTimeStamp("100", DateTime.Now.AddYears(-5).AddDays(-1))
        InsertWithTimeStamp("101", DateTime.Now.AddYears(-5).AddDays(1))
        Assert.True(clsDBManager.EXPNumbers.Insert("102"))
        Assert.True(clsDBManager.EXPNumbers.Delete)
        Assert.False(clsDBManager.EXPNumbers.Exists("100"))
        Assert.True(clsDBManager.EXPNumbers.Exists("101"))
        Assert.True(clsDBManager.EXPNumbers.Exists("102"))
    End Sub

End Class

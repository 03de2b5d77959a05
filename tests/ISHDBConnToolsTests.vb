Imports System.Data.OleDb
Imports System.Data.SQLite
Imports System.IO
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Tests of ISHDBConnTools in which every test that needs files works in a fresh temporary folder,
''' so tests share no state. Most build their data with MakePeopleDb, which uses the library's own
''' createSQLiteDB and createSQLiteTable and then inserts rows through Execute on a direct
''' SQLiteConnection. The .mdb and .sdf files here are SQLite files made the same way. The tests
''' cover connection strings, file and table creation, getConnection, getDataContent,
''' DSFillFromSqlStr over three connection kinds, and convertMdbToSdf_Database. Failures are checked
''' through return values: an empty string, False, Nothing, -1 or a returned Exception.
''' </summary>
Public Class ISHDBConnToolsTests

    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits without hyphens, so each call names a new folder. The
        ' folder is not created here; createSQLiteDB creates it, as the test below shows.
        Return Path.Combine(Path.GetTempPath(), "torterio-tests", Guid.NewGuid.ToString("N"))
    End Function

    ''' <summary>
    ''' Runs one parameterised statement; the values become @p0, @p1, ...
    ''' </summary>
    Private Shared Sub Execute(ByVal FileName As String, ByVal SqlStr As String, ByVal ParamArray Values As Object())
        ' The connection string comes from the library, so the helper opens a file the same way
        ' the library does.
        Using Conn As New SQLiteConnection(ISHDBConnTools.getConnectionStringSQLite(FileName))
            Conn.Open()
            Using Cmd As New SQLiteCommand(SqlStr, Conn)
                For i As Integer = 0 To Values.Length - 1
                    ' Parameters are named @p0, @p1 and so on in argument order, so the SQL's
                    ' placeholders must be numbered from 0 to match. DBNull.Value stores a NULL.
                    Cmd.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A new SQLite file with table People (Id, Name) holding (1, Ada) and (2, NULL).
    ''' </summary>
    Private Shared Function MakePeopleDb(ByVal FileName As String) As String
        ' The assertions make a failed setup stop the test here instead of surfacing later as a
        ' confusing row count.
        Assert.True(ISHDBConnTools.createSQLiteDB(FileName, True))
        Dim Cols As New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Id", DbType.Int32, False, IsPrimaryKey:=True))
        ' Name is nullable so that row 2 can hold NULL, which the tests of getDataContent and
        ' convertMdbToSdf_Database check.
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Name", DbType.String, True, 64))
        Assert.True(ISHDBConnTools.createSQLiteTable(FileName, "People", Cols))
        Execute(FileName, "Insert Into People (Id, Name) Values (@p0, @p1)", 1, "Ada")
        Execute(FileName, "Insert Into People (Id, Name) Values (@p0, @p1)", 2, DBNull.Value)
        Return FileName
    End Function

    <Fact>
    Public Sub MDBFileToOLEConnectionString_GivesJetStringForExistingMdb()
        Dim Mdb As String = MakePeopleDb(Path.Combine(NewFolder(), "a.mdb"))
        Dim ConnStr As String = ISHDBConnTools.MDBFileToOLEConnectionString(Mdb)
        Assert.StartsWith("Provider=Microsoft.Jet.OLEDB.4.0;", ConnStr)
        ' The trailing semicolon pins Data Source as a whole key-value pair, not just a prefix of
        ' the path.
        Assert.Contains("Data Source=" & Mdb & ";", ConnStr)
    End Sub

    <Fact>
    Public Sub SQLiteConnectionStrings_NameTheFile()
        Dim Db As String = MakePeopleDb(Path.Combine(NewFolder(), "a.sqlite"))
        Assert.Equal("Data Source=" & Db & ";Version=3;Legacy Format=True;", ISHDBConnTools.SQLiteFileToOLEConnectionString(Db))
        Assert.Equal(ISHDBConnTools.SQLiteFileToOLEConnectionString(Db), ISHDBConnTools.getConnectionStringSQLite(Db))
    End Sub

    <Fact>
    Public Sub ConnectionStrings_AreEmptyForMissingOrWrongFiles()
        Dim Folder As String = NewFolder()
        Dim Db As String = MakePeopleDb(Path.Combine(Folder, "a.sqlite"))
        ' Each builder gives "" both for a missing file and for a file with the other extension,
        ' so a .sqlite file yields no Jet string and an .mdb yields no SQLite string.
        Assert.Equal("", ISHDBConnTools.MDBFileToOLEConnectionString(Db))
        Assert.Equal("", ISHDBConnTools.MDBFileToOLEConnectionString(Path.Combine(Folder, "missing.mdb")))
        Dim Mdb As String = MakePeopleDb(Path.Combine(Folder, "a.mdb"))
        Assert.Equal("", ISHDBConnTools.SQLiteFileToOLEConnectionString(Mdb))
        Assert.Equal("", ISHDBConnTools.SQLiteFileToOLEConnectionString(Path.Combine(Folder, "missing.sqlite")))
    End Sub

    <Fact>
    Public Sub createSQLiteDB_MakesFileAndItsFolder()
        Dim Db As String = Path.Combine(NewFolder(), "sub", "a.sqlite")
        Assert.True(ISHDBConnTools.createSQLiteDB(Db, False))
        Assert.True(File.Exists(Db))
        ' The "sub" folder did not exist before, so this also shows that the new file can be
        ' opened.
        Assert.NotNull(ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(Db), True))
    End Sub

    <Fact>
    Public Sub createSQLiteDB_ExistingFileIsKeptWithMessageUnlessOverwrite()
        Dim Db As String = MakePeopleDb(Path.Combine(NewFolder(), "a.sqlite"))
        ' Console.Error is redirected to catch the line that MessageAdd writes.
        Dim OldError As TextWriter = Console.Error
        Dim Captured As New StringWriter
        Console.SetError(Captured)
        Try
            Assert.False(ISHDBConnTools.createSQLiteDB(Db, False))
        Finally
            ' Restoring Console.Error in Finally keeps a failed assertion from leaving later
            ' output going into the StringWriter.
            Console.SetError(OldError)
        End Try
        ' The line follows MessageAdd's "type: source: text" layout, and "allready" must match the
        ' library's spelling exactly.
        Assert.Contains("SystemError: TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteDB: Error creating SQLite-DB ('" & Db & "'), File allready exists", Captured.ToString)
        Assert.NotNull(ISHDBConnTools.getDataContent(Db, "Select * From People"))

        Assert.True(ISHDBConnTools.createSQLiteDB(Db, True))
        ' Overwrite gives an empty database, so People is gone and the failing query returns
        ' Nothing.
        Assert.Null(ISHDBConnTools.getDataContent(Db, "Select * From People"))
    End Sub

    <Fact>
    Public Sub createSQLiteTable_BuildsCreateTableFromColumns()
        Dim Db As String = Path.Combine(NewFolder(), "a.sqlite")
        ISHDBConnTools.createSQLiteDB(Db, False)
        Dim Cols As New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Id", DbType.Int32, False, IsPrimaryKey:=True))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Name", DbType.String, True, 64))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Price", DbType.Decimal, True, 10, 2))
        Assert.True(ISHDBConnTools.createSQLiteTable(Db, "T", Cols))
        Dim Sql As DataTable = ISHDBConnTools.getDataContent(Db, "Select sql From sqlite_master Where name = 'T'")
        ' Worked example: Int32 not null with primary key becomes "Int32 NOT NULL PRIMARY KEY", a
        ' nullable String of 64 becomes "CHAR(64)", and a Decimal with 10 and 2 becomes
        ' "Decimal(10, 2)". Nullable columns get no NULL clause. sqlite_master keeps the statement
        ' text as it was issued.
        Assert.Equal("CREATE TABLE [T] ([Id] Int32 NOT NULL PRIMARY KEY, [Name] CHAR(64), [Price] Decimal(10, 2))", CStr(Sql.Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub createSQLiteTable_FailsWithoutColumnsFileOrNewName()
        Dim Db As String = MakePeopleDb(Path.Combine(NewFolder(), "a.sqlite"))
        Dim Cols As New Collection
        ' Three separate failures return False: an empty column collection, a missing database
        ' file, and a table name that already exists.
        Assert.False(ISHDBConnTools.createSQLiteTable(Db, "T", Cols))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Id", DbType.Int32, False))
        Assert.False(ISHDBConnTools.createSQLiteTable(Db & ".missing", "T", Cols))
        Assert.False(ISHDBConnTools.createSQLiteTable(Db, "People", Cols))
    End Sub

    <Fact>
    Public Sub getConnection_HandsBackATestedConnectionInTheAskedState()
        Dim Db As String = MakePeopleDb(Path.Combine(NewFolder(), "a.sqlite"))
        Dim Conn As ISHDBObject = ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(Db), True)
        Assert.Equal(ConnectionState.Open, Conn.State)
        ' myFinalize disposes the open connection before a second one to the same file is
        ' requested.
        Conn.myFinalize()
        Assert.Equal(ConnectionState.Closed, ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(Db), False).State)
    End Sub

    <Fact>
    Public Sub getConnection_GivesNothingForBlankOrUnopenableString()
        Assert.Null(ISHDBConnTools.getConnection(" ", True))
        ' The folder does not exist, so opening fails and getConnection returns Nothing instead of
        ' throwing.
        Assert.Null(ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(Path.Combine(NewFolder(), "no-folder", "a.sqlite")), True))
    End Sub

    <Fact>
    Public Sub getDataContent_ReturnsRowsOfQuery()
        Dim Db As String = MakePeopleDb(Path.Combine(NewFolder(), "a.sqlite"))
        Dim Rows As DataTable = ISHDBConnTools.getDataContent(Db, "Select Id, Name From People Order By Id")
        Assert.Equal(2, Rows.Rows.Count)
        Assert.Equal("Ada", CStr(Rows.Rows(0)("Name")))
        Assert.True(IsDBNull(Rows.Rows(1)("Name")))
    End Sub

    <Fact>
    Public Sub getDataContent_GivesNothingForNoRowsOrBadSql()
        Dim Db As String = MakePeopleDb(Path.Combine(NewFolder(), "a.sqlite"))
        ' A query with no rows returns Nothing rather than an empty table, so callers must test
        ' for Nothing before reading Rows.
        Assert.Null(ISHDBConnTools.getDataContent(Db, "Select * From People Where Id = 3"))
        Assert.Null(ISHDBConnTools.getDataContent(Db, "Select * From Nowhere"))
    End Sub

    <Fact>
    Public Sub DSFillFromSqlStr_LoadsQueryThroughEachConnectionKind()
        Dim Folder As String = NewFolder()
        Dim Db As String = MakePeopleDb(Path.Combine(Folder, "a.sqlite"))
        Dim Mdb As String = MakePeopleDb(Path.Combine(Folder, "a.mdb"))
        Dim DS As New DataSet

        ' The three overloads of DSFillFromSqlStr take an OleDbConnection, a plain
        ' SQLiteConnection and an ISHDBObject. Each one returns the row count, here 2.
        Dim OleConn As New OleDbConnection(ISHDBConnTools.MDBFileToOLEConnectionString(Mdb))
        Assert.Equal(2, ISHDBConnTools.DSFillFromSqlStr(OleConn, DS, "Select * From People", "Ole"))
        Dim SQLiteConn As New SQLiteConnection(ISHDBConnTools.getConnectionStringSQLite(Db))
        Assert.Equal(2, ISHDBConnTools.DSFillFromSqlStr(SQLiteConn, DS, "Select * From People", "SQLite"))
        Dim DbObject As ISHDBObject = ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(Db), True)
        Assert.Equal(2, ISHDBConnTools.DSFillFromSqlStr(DbObject, DS, "Select * From People", "DbObject"))

        ' ReplaceExistingTable (the default) loads into a fresh table with this query's columns
        Assert.Equal(1, ISHDBConnTools.DSFillFromSqlStr(DbObject, DS, "Select Name From People Where Id = 1", "Ole"))
        ' "Ole" had Id and Name and now has only Name, so the old table was replaced, not merged.
        Assert.Equal(1, DS.Tables("Ole").Columns.Count)
        ' Tables under other names in the same DataSet are left untouched.
        Assert.Equal("Ada", CStr(DS.Tables("DbObject").Rows(0)("Name")))
    End Sub

    <Fact>
    Public Sub DSFillFromSqlStr_BadSqlGivesMinusOneOnEachConnectionKind()
        Dim Db As String = MakePeopleDb(Path.Combine(NewFolder(), "a.mdb"))
        Dim DS As New DataSet
        Dim OleConn As New OleDbConnection(ISHDBConnTools.MDBFileToOLEConnectionString(Db))
        ' A bad query gives -1 on each connection kind instead of an exception.
        Assert.Equal(-1, ISHDBConnTools.DSFillFromSqlStr(OleConn, DS, "Select * From Nowhere", "T"))
        Dim SQLiteConn As New SQLiteConnection(ISHDBConnTools.getConnectionStringSQLite(Db))
        Assert.Equal(-1, ISHDBConnTools.DSFillFromSqlStr(SQLiteConn, DS, "Select * From Nowhere", "T"))
        Dim DbObject As ISHDBObject = ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(Db), True)
        Assert.Equal(-1, ISHDBConnTools.DSFillFromSqlStr(DbObject, DS, "Select * From Nowhere", "T"))
    End Sub

    <Fact>
    Public Sub convertMdbToSdf_Database_CopiesTablesAndRows()
        Dim Folder As String = NewFolder()
        Dim Mdb As String = MakePeopleDb(Path.Combine(Folder, "a.mdb"))
        Dim Cols As New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("City", DbType.String, False, 64))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("PersonId", DbType.Int64, False))
        Assert.True(ISHDBConnTools.createSQLiteTable(Mdb, "Cities", Cols))
        Execute(Mdb, "Insert Into Cities (City, PersonId) Values (@p0, @p1)", "London", 1)
        Dim Sdf As String = Path.Combine(Folder, "a.sdf")

        ' A result of Nothing means the conversion succeeded.
        Assert.Null(ISHDBConnTools.convertMdbToSdf_Database(Mdb, Sdf, True))

        Dim People As DataTable = ISHDBConnTools.getDataContent(Sdf, "Select * From People Order By Id")
        Assert.Equal({"Id", "Name"}, People.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, People.Rows.Count)
        Assert.Equal("Ada", CStr(People.Rows(0)("Name")))
        Assert.True(IsDBNull(People.Rows(1)("Name")))
        Dim Cities As DataTable = ISHDBConnTools.getDataContent(Sdf, "Select * From Cities")
        ' PersonId is compared as text, so the test does not depend on which .NET type the value
        ' is read back as.
        Assert.Equal({"London", "1"}, Cities.Rows(0).ItemArray.Select(Function(v) v.ToString))
        Dim Sql As DataTable = ISHDBConnTools.getDataContent(Sdf, "Select sql From sqlite_master Order By name")
        ' Types are mapped to SQL Server Compact names: String of 64 to nvarchar(64), Int64 to
        ' bigint, Int32 to int. NOT NULL and PRIMARY KEY are not carried over. Ordering by name
        ' puts Cities first.
        Assert.Equal("CREATE TABLE [Cities] ([City] nvarchar(64), [PersonId] bigint)", CStr(Sql.Rows(0)(0)))
        Assert.Equal("CREATE TABLE [People] ([Id] int, [Name] nvarchar(64))", CStr(Sql.Rows(1)(0)))
    End Sub

    <Fact>
    Public Sub convertMdbToSdf_Database_MissingMdbNamesFileAndMakesNoTable()
        Dim Folder As String = NewFolder()
        Dim Mdb As String = Path.Combine(Folder, "missing.mdb")
        Dim Sdf As String = Path.Combine(Folder, "a.sdf")
        Dim Result As Exception = ISHDBConnTools.convertMdbToSdf_Database(Mdb, Sdf, True)
        ' The returned exception's message names the missing source file.
        Assert.Contains(Mdb, Result.Message)
        ' No .sdf is left behind when the source is missing.
        Assert.False(File.Exists(Sdf))
    End Sub

End Class

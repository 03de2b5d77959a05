Imports System.Data.SQLite
Imports System.IO
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Example: makes a SQLite file in the folder named on the command line, stores two rows, reads
''' them back, then converts an .mdb made alongside into an .sdf and prints what the .sdf holds.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim Folder As String = If(args.Length > 0, args(0), "example-data")

        ' A SQLite file with one table
        Dim DbFile As String = Path.Combine(Folder, "people.sqlite")
        ISHDBConnTools.createSQLiteDB(DbFile, True)
        Dim Cols As New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Id", DbType.Int32, False, IsPrimaryKey:=True))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Name", DbType.String, False, 64))
        ISHDBConnTools.createSQLiteTable(DbFile, "People", Cols)
        Store(DbFile, "Insert Into People (Id, Name) Values (@p0, @p1)", 1, "Ada")
        Store(DbFile, "Insert Into People (Id, Name) Values (@p0, @p1)", 2, "Linus")

        ' Read back
        PrintRows("getDataContent People", ISHDBConnTools.getDataContent(DbFile, "Select Id, Name From People Order By Id"))
        Dim DS As New DataSet
        Dim Count As Integer = ISHDBConnTools.DSFillFromSqlStr(ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(DbFile), True), DS, "Select Id, Name From People Order By Id", "People")
        PrintRows("DSFillFromSqlStr People (" & Count & " rows)", DS.Tables("People"))

        ' An .mdb (a SQLite file under the Jet stand-in) with a second table, converted into an .sdf
        Dim MdbFile As String = Path.Combine(Folder, "people.mdb")
        Dim SdfFile As String = Path.Combine(Folder, "people.sdf")
        File.Copy(DbFile, MdbFile, True)
        Cols = New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("City", DbType.String, False, 64))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("PersonId", DbType.Int32, False))
        ISHDBConnTools.createSQLiteTable(MdbFile, "Cities", Cols)
        Store(MdbFile, "Insert Into Cities (City, PersonId) Values (@p0, @p1)", "London", 1)
        Store(MdbFile, "Insert Into Cities (City, PersonId) Values (@p0, @p1)", "Helsinki", 2)
        Dim ConvertError As Exception = ISHDBConnTools.convertMdbToSdf_Database(MdbFile, SdfFile, True)
        If ConvertError IsNot Nothing Then
            Console.WriteLine("Conversion failed: " & ConvertError.Message)
            Environment.Exit(1)
        End If
        PrintRows("People from the .sdf", ISHDBConnTools.getDataContent(SdfFile, "Select * From People"))
        PrintRows("Cities from the .sdf", ISHDBConnTools.getDataContent(SdfFile, "Select * From Cities"))
    End Sub

    ''' <summary>
    ''' Runs one parameterised statement; the values become @p0, @p1, ...
    ''' </summary>
    Private Sub Store(ByVal FileName As String, ByVal SqlStr As String, ByVal ParamArray Values As Object())
        Using Conn As New SQLiteConnection(ISHDBConnTools.getConnectionStringSQLite(FileName))
            Conn.Open()
            Using Cmd As New SQLiteCommand(SqlStr, Conn)
                For i As Integer = 0 To Values.Length - 1
                    Cmd.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub PrintRows(ByVal Title As String, ByVal Table As DataTable)
        Console.WriteLine(Title & ":")
        For Each Row As DataRow In Table.Rows
            Console.WriteLine("  " & String.Join(", ", Row.ItemArray))
        Next
    End Sub

End Module

' Stand-in helper: turns the connection strings of the Jet OLE DB and SQL Server Compact
' stand-ins into a connection string for the SQLite file that keeps their data.
Imports System.Data.Common
Imports System.Data.SQLite

Friend Module SQLiteFile

    ''' <summary>
    ''' SQLite connection string for the file named by Data Source; opening it fails when the file
    ''' is missing.
    ''' </summary>
    Friend Function ConnectionString(ByVal GivenConnectionString As String) As String
        Return New SQLiteConnectionStringBuilder With {.DataSource = DataSource(GivenConnectionString), .FailIfMissing = True}.ConnectionString
    End Function

    ''' <summary>
    ''' The Data Source of a connection string, its letter case and spaces aside.
    ''' </summary>
    Friend Function DataSource(ByVal GivenConnectionString As String) As String
        Dim Builder As New DbConnectionStringBuilder With {.ConnectionString = GivenConnectionString}
        Return Builder("Data Source").ToString.Trim
    End Function

End Module

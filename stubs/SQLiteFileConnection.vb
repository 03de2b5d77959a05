' Stand-in helper: the connection that the Jet OLE DB and SQL Server Compact stand-ins share. It
' opens the file named by Data Source as a SQLite database.
Imports System.Data.Common
Imports System.Data.SQLite

Namespace Stubs

    Public MustInherit Class SQLiteFileConnection
        Implements IDisposable

        Friend ReadOnly Connection As SQLiteConnection

        Protected Sub New(ByVal ConnectionString As String)
            Connection = New SQLiteConnection(New SQLiteConnectionStringBuilder With {.DataSource = DataSource(ConnectionString), .FailIfMissing = True}.ConnectionString)
        End Sub

        ''' <summary>
        ''' The Data Source of a connection string, its letter case and spaces aside.
        ''' </summary>
        Friend Shared Function DataSource(ByVal ConnectionString As String) As String
            Dim Builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Return Builder("Data Source").ToString.Trim
        End Function

        ''' <summary>
        ''' Fails when the database file is missing.
        ''' </summary>
        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Connection.State
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub

    End Class

End Namespace

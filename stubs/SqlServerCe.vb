' Stand-in for System.Data.SqlServerCe (SQL Server Compact), whose engine exists on Windows only.
' The file named by Data Source (an .sdf) is a SQLite database here, and System.Data.SQLite does
' the work.
Imports System.Data.SQLite
Imports System.IO

Namespace System.Data.SqlServerCe

    Public Class SqlCeEngine
        Implements IDisposable

        Private ReadOnly pConnectionString As String

        Public Sub New(ByVal ConnectionString As String)
            pConnectionString = ConnectionString
        End Sub

        ''' <summary>
        ''' Makes the empty database file; fails when it exists.
        ''' </summary>
        Public Sub CreateDatabase()
            Dim FileName As String = Stubs.SQLiteFileConnection.DataSource(pConnectionString)
            If File.Exists(FileName) Then Throw New IOException("The database file '" & FileName & "' already exists.")
            SQLiteConnection.CreateFile(FileName)
        End Sub

        ''' <summary>
        ''' Holds nothing to release here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class SqlCeConnection
        Inherits Stubs.SQLiteFileConnection

        Public Sub New(ByVal ConnectionString As String)
            MyBase.New(ConnectionString)
        End Sub

    End Class

    Public Class SqlCeCommand

        Private ReadOnly pCommand As New SQLiteCommand
        Private pConnection As SqlCeConnection

        Public Property CommandType As CommandType
            Get
                Return pCommand.CommandType
            End Get
            Set(value As CommandType)
                pCommand.CommandType = value
            End Set
        End Property

        Public Property CommandText As String
            Get
                Return pCommand.CommandText
            End Get
            Set(value As String)
                pCommand.CommandText = value
            End Set
        End Property

        Public Property Connection As SqlCeConnection
            Get
                Return pConnection
            End Get
            Set(value As SqlCeConnection)
                pConnection = value
                pCommand.Connection = value.Connection
            End Set
        End Property

        Public ReadOnly Property Parameters As SQLiteParameterCollection
            Get
                Return pCommand.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return pCommand.ExecuteNonQuery()
        End Function

    End Class

End Namespace

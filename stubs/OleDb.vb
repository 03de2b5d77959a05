' Stand-in for System.Data.OleDb with the Jet provider, which exists on Windows only. The file named
' by Data Source (an .mdb) is a SQLite database here, and System.Data.SQLite does the work.
Imports System.Data.Common
Imports System.Data.SQLite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Inherits Stubs.SQLiteFileConnection

        Public Sub New(ByVal ConnectionString As String)
            MyBase.New(ConnectionString)
        End Sub

        ''' <summary>
        ''' "Tables" gives TABLE_NAME and TABLE_TYPE of each table; SQLite's "table" for a user
        ''' table becomes "TABLE", as Jet names it.
        ''' </summary>
        Public Function GetSchema(ByVal CollectionName As String) As DataTable
            Dim Schema As DataTable = Connection.GetSchema(CollectionName)
            If CollectionName = "Tables" Then
                For Each Row As DataRow In Schema.Rows
                    Row("TABLE_TYPE") = Row("TABLE_TYPE").ToString.ToUpper
                Next
            End If
            Return Schema
        End Function

    End Class

    ''' <summary>
    ''' Fill and FillSchema run the select on the wrapped SQLite connection.
    ''' </summary>
    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New(ByVal SelectCommandText As String, ByVal SelectConnection As OleDbConnection)
            SelectCommand = New SQLiteCommand(SelectCommandText, SelectConnection.Connection)
        End Sub

    End Class

End Namespace

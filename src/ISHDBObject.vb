Imports System.Data.SQLite

''' <summary>
''' DB-Verbindung der Bibliothek (im Code auch TORTERIODbObject genannt) auf eine SQLite-DB.
''' </summary>
Public Class ISHDBObject

    Private pConnection As SQLiteConnection

    ''' <param name="ConnectionString">String - SQLite-Verbindungsstring</param>
    Public Sub New(ByVal ConnectionString As String)
        pConnection = New SQLiteConnection(ConnectionString)
    End Sub

    Public Sub Open()
        pConnection.Open()
    End Sub

    Public Sub Close()
        pConnection.Close()
    End Sub

    Public ReadOnly Property State As ConnectionState
        Get
            Return pConnection.State
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Verbindung frei.
    ''' </summary>
    Public Sub myFinalize()
        pConnection.Dispose()
    End Sub

    ''' <summary>
    ''' Lädt das Ergebnis eines SQL-Statements in Table; ist Table Nothing, wird eine neue Tabelle
    ''' angelegt. Eine geschlossene Verbindung wird dafür geöffnet und wieder geschlossen, ein
    ''' Fehler in der Abfrage wird geworfen.
    ''' </summary>
    ''' <returns>Int32 - Anzahl der geladenen Datensätze</returns>
    Public Function fillDataSet(ByVal SqlStr As String, ByRef Table As DataTable) As Int32
        If Table Is Nothing Then Table = New DataTable
        Dim DBAdapter As New SQLiteDataAdapter(SqlStr, pConnection)
        Try
            Return DBAdapter.Fill(Table)
        Finally
            DBAdapter.Dispose()
        End Try
    End Function

End Class

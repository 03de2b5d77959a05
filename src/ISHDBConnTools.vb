Imports System.Data.OleDb
Imports System.Data.SQLite
Imports System.Data.SqlServerCe
Imports TORTERIOMessaging.TORTERIOMessaging

''' <summary>
''' Shared helper methods only. Most report errors through MessageAdd and a return value of -1,
''' False, Nothing or an Exception.
''' </summary>
Public Class ISHDBConnTools


    ''' <summary>
    ''' Erzeugt einen OLE-Connection-String. falls dies übungebn Daten zulassen
    ''' </summary>
    ''' <param name="MDBFullFileName">String - Relativer oder Absoluter Pfad zu einer MDB-Datei</param>
    ''' <returns>String - Leer, falls Connection-Connection nicht erzeugt werden konnte, ansonsten den OLE-ConnString</returns>
    Public Shared Function MDBFileToOLEConnectionString(ByVal MDBFullFileName As String) As String

        ' Initialisierung
        MDBFileToOLEConnectionString = ""

        ' Parameterprüfung
        ' Prüfung auf Plausibilität
        If MDBFullFileName.Trim.Length > 0 Then
            ' Prüfung Existenz der Datei
            If Dir(MDBFullFileName).Length > 0 Then
                ' Prüfung auf Endung
                If MDBFullFileName.ToUpper().EndsWith(".MDB") Then ' OK

                    ' OLE-DB-String für eine MDB-DB zusammenbauen
                    MDBFileToOLEConnectionString &= "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;"    ' Nur für Leseberechtigung
                    ' Reached only when the path is not blank, Dir finds the file and it ends in
                    ' .mdb in any letter case; otherwise an empty string is returned. Nothing as
                    ' the path throws on Trim.
                    MDBFileToOLEConnectionString &= "Data Source="                                      ' DataSource
                    MDBFileToOLEConnectionString &= MDBFullFileName & ";"                               ' Datasource (Pfad)
                    ' Share Deny None lets other processes open the same file at the same time.
                    MDBFileToOLEConnectionString &= "Mode=Share Deny None;"                             ' DB Mode
                    MDBFileToOLEConnectionString &= "Extended Properties="""";"                         ' Extendes property
                    MDBFileToOLEConnectionString &= "Jet OLEDB:System database="""";"                       ' System-DB
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Registry Path="""";"                         ' Path zur Registry
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Engine Type=5;"                              ' Aktuelpes Format....
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Database Locking Mode=1;"                    ' Share
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Global Partial Bulk Ops=2;"
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Global Bulk Transactions=1;"
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Create System Database=False;"               ' System-DB nicht erzeugen
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Encrypt Database=False;"                     ' DB ist unverschlüsselt
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Don't Copy Locale on Compact=False;"         ' Zeichensatzumschaltung bei Compact beachten
                    MDBFileToOLEConnectionString &= "Jet OLEDB:Compact Without Replica Repair=False;"       ' Kein Reparatur bei Compact zulassen
                    ' The last part has no trailing semicolon, so a part added after it needs one
                    ' in front.
                    MDBFileToOLEConnectionString &= "Jet OLEDB:SFP=False"
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Erzeugt einen OLE-Connection-String. falls dies übungebn Daten zulassen
    ''' </summary>
    ''' <param name="SQLiteFullFileName">String - Relativer oder Absoluter Pfad zu einer SQLITE-Datei</param>
    ''' <returns>String - Leer, falls Connection-Connection nicht erzeugt werden konnte, ansonsten den OLE-ConnString</returns>
    Public Shared Function SQLiteFileToOLEConnectionString(ByVal SQLiteFullFileName As String) As String

        ' Initialisierung
        SQLiteFileToOLEConnectionString = ""

        ' Parameterprüfung
        ' Prüfung auf Plausibilität
        If SQLiteFullFileName.Trim.Length > 0 Then
            ' Prüfung Existenz der Datei
            If My.Computer.FileSystem.FileExists(SQLiteFullFileName) Then
                ' Prüfung auf Endung
                If SQLiteFullFileName.ToUpper().EndsWith(".SQLITE") Then ' OK

                    ' SQLITE-DB-String für eine SQLITE-DB zusammenbauen
                    SQLiteFileToOLEConnectionString = "Data Source=" & SQLiteFullFileName & ";Version=3;Legacy Format=True;"


                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Ermöglicht es INH-FW's-Mechanismen zu nutzen um in ein Dataset den Inhalt einer 
    ''' OLE-DB Datenbank zu laden.
    ''' </summary>
    ''' <param name="DBConn">ByRef DBConn As OleDbConnection  - Verbindung zur DB</param>
    ''' <param name="DS">ByRef DS As DataSet - Ziel-DS</param>
    ''' <param name="SqlStr">String - SQL-String zum beladen des DS</param>
    ''' <param name="DSTableName">String -  Name der Zieltabelle im DS</param>
    ''' <param name="ReplaceExistingTable">Bool - Falls True, so wird eine Tabelle mit dem selben Namen ersetzt</param>
    ''' <returns>Int - Anzahl der bearbeiteten Datensätze oder -1 bei einem Fehler</returns>
    Public Shared Function DSFillFromSqlStr(ByRef DBConn As System.Data.OleDb.OleDbConnection,
                                           ByRef DS As System.Data.DataSet,
                                           ByVal SqlStr As String,
                                           ByVal DSTableName As String,
                                           Optional ByVal ReplaceExistingTable As Boolean = True,
                                           Optional ByVal HandleSqlErrorAsCritical As Boolean = False) As Int32

        ' Initialisierung

        ' Rückgabewert
        DSFillFromSqlStr = -1

        ' Fehler abfangen
        Try

            ' Eingangsparameter prüfen
            If DBConn IsNot Nothing AndAlso DS IsNot Nothing AndAlso SqlStr.Trim.Length > 0 AndAlso DSTableName.Trim.Length > 0 Then ' OK

                ' Falls gewünscht in DS-Tabelle löschen
                If ReplaceExistingTable AndAlso DS.Tables(DSTableName) IsNot Nothing Then
                    ' Removing and re-adding gives an empty table without the columns of an
                    ' earlier load, so Fill builds the schema from this query.
                    DS.Tables.Remove(DSTableName)
                End If

                ' Falls Ziel-DS-Tabelle nicht existiert, anlegen
                If DS.Tables(DSTableName) Is Nothing Then
                    DS.Tables.Add(New System.Data.DataTable(DSTableName))
                End If

                ' Falls Ziel-DS-Tabelle in Ordnung ist, Daten laden 

                If Err.Number = 0 AndAlso DS.Tables(DSTableName) IsNot Nothing Then

                    ' Einen Adapter für die DB und für die Tabelle erzeugen
                    Dim DBAdapter As System.Data.OleDb.OleDbDataAdapter = New OleDbDataAdapter(SqlStr, DBConn)

                    If Err.Number = 0 AndAlso DBAdapter IsNot Nothing Then

                        ' Gelesene Daten in Tabelle schreiben

                        Try
                            ' Fill opens DBConn itself if it is closed and closes it again
                            ' afterwards, and it leaves an already open connection open. The
                            ' return is the number of rows added or refreshed, e.g. 3 for a query
                            ' with three rows into a freshly created table. With
                            ' ReplaceExistingTable False, rows go into the existing table and its
                            ' current columns.
                            DSFillFromSqlStr = DBAdapter.Fill(DS.Tables(DSTableName))
                        Catch ex As Exception
                            If HandleSqlErrorAsCritical Then
                                TORTERIOMessaging.MessageAdd("Daten konnten nicht aus DB-Tabelle (" & DSTableName & ") in Speicher geladen werden." & ControlChars.CrLf & "SQL: " & SqlStr,
                                                    "OOCCfgMain.DSFillFromSqlStr",
                                                    ex,
                                                    TORTERIOMessaging.MsgTypes.SystemError)
                            Else
                                TORTERIOMessaging.MessageAdd("Daten konnten nicht aus DB-Tabelle (" & DSTableName & ") in Speicher geladen werden." & ControlChars.CrLf & "SQL: " & SqlStr,
                                                    "OOCCfgMain.DSFillFromSqlStr",
                                                    ex,
                                                    TORTERIOMessaging.MsgTypes.Warning)

                            End If
                            ' Any failure in Fill returns -1. HandleSqlErrorAsCritical only
                            ' changes the message type.
                            DSFillFromSqlStr = -1
                        End Try


                    End If

                    ' Adapter entsorgen
                    If DBAdapter IsNot Nothing Then DBAdapter.Dispose()
                    ' Only the adapter is released; the connection stays with the caller.
                    DBAdapter = Nothing

                Else

                    TORTERIOMessaging.MessageAdd("Dataset-Table konnte nicht erstellt werden (" & DSTableName & ")." & ControlChars.CrLf & "SQL: " & SqlStr,
                                        "OOCCfgMain.DSFillFromSqlStr",
                                        Err,
                                        TORTERIOMessaging.MsgTypes.Warning)

                End If

            End If

        Catch ex As Exception
            ' Errors from removing or adding the table or from creating the adapter end here, with
            ' the result still -1. Blank SQL or table name, or a Nothing connection or data set,
            ' return -1 without any message.
            If HandleSqlErrorAsCritical Then
                TORTERIOMessaging.MessageAdd("Dataset-Table konnte nicht erstellt werden (" & DSTableName & ")." & ControlChars.CrLf & "SQL: " & SqlStr,
                                    "OOCCfgMain.DSFillFromSqlStr",
                                    ex,
                                    TORTERIOMessaging.MsgTypes.SystemError)
            Else
                TORTERIOMessaging.MessageAdd("Dataset-Table konnte nicht erstellt werden (" & DSTableName & ")." & ControlChars.CrLf & "SQL: " & SqlStr,
                                    "OOCCfgMain.DSFillFromSqlStr",
                                    ex,
                                    TORTERIOMessaging.MsgTypes.Warning)

            End If
        End Try

    End Function


    ''' <summary>
    ''' Überladen, selbe Funktionalität wie obige Sub, erwartet aber eine SQLiteConnection 
    ''' anstelle des OleDb-Connection-Objects
    ''' </summary>
    Public Shared Function DSFillFromSqlStr(ByRef DBConn As System.Data.SQLite.SQLiteConnection,
                                           ByRef DS As System.Data.DataSet,
                                           ByVal SqlStr As String,
                                           ByVal DSTableName As String,
                                           Optional ByVal ReplaceExistingTable As Boolean = True) As Int32


        ' Initialisierung

        ' Rückgabewert
        DSFillFromSqlStr = -1

        ' Fehler abfangen
        On Error Resume Next

        ' Eingangsparameter prüfen
        If DBConn IsNot Nothing AndAlso DS IsNot Nothing AndAlso SqlStr.Trim.Length > 0 AndAlso DSTableName.Trim.Length > 0 Then ' OK

            ' Falls gewünscht in DS-Tabelle löschen
            If ReplaceExistingTable AndAlso DS.Tables(DSTableName) IsNot Nothing Then
                DS.Tables.Remove(DSTableName)
            End If

            ' Falls Ziel-DS-Tabelle nicht existiert, anlegen
            If DS.Tables(DSTableName) Is Nothing Then
                DS.Tables.Add(New System.Data.DataTable(DSTableName))
            End If

            ' Falls Ziel-DS-Tabelle in Ordnung ist, Daten laden 

            If Err.Number = 0 AndAlso DS.Tables(DSTableName) IsNot Nothing Then

                ' Einen Adapter für die DB und für die Tabelle erzeugen
                Dim DBAdapter As System.Data.SQLite.SQLiteDataAdapter = New SQLiteDataAdapter(SqlStr, DBConn)

                ' Under On Error Resume Next a failing statement does not jump anywhere, so each
                ' step tests Err.Number. An error in an earlier step skips the fill.
                If Err.Number = 0 AndAlso DBAdapter IsNot Nothing Then

                    ' Gelesene Daten in Tabelle schreiben
                    DSFillFromSqlStr = DBAdapter.Fill(DS.Tables(DSTableName))

                    ' Fill errors are only seen here, and the result is set back to -1 so the
                    ' caller gets no partial count.
                    If Err.Number <> 0 Then
                        TORTERIOMessaging.MessageAdd("Daten konnten nicht aus DB-Tabelle (" & DSTableName & ") in Speicher geladen werden", "OOCCfgMain.DSFillFromSqlStr", Err, TORTERIOMessaging.MsgTypes.Warning)
                        DSFillFromSqlStr = -1
                    End If


                End If

                ' Adapter entsorgen
                If DBAdapter IsNot Nothing Then DBAdapter.Dispose()
                DBAdapter = Nothing

            Else

                ' Reached when the table is missing or an earlier statement set Err. Err is passed
                ' so the message carries that error.
                TORTERIOMessaging.MessageAdd("Dataset-Table konnte nicht erstellt werden (" & DSTableName & ")", "OOCCfgMain.DSFillFromSqlStr", Err, TORTERIOMessaging.MsgTypes.Warning)

            End If

        End If

        ' Fehlerbehandlung zurücksetzen
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Erzeugt einen Sql-Server-Compact-Datenbankdatei aus einer MDB-Datei ( Access2000 )
    ''' und überträgt die Daten. 
    ''' Voraussetzung:
    '''     MDB-File muss nach Access 2000-Format angelegt sein (Sonst kein zugriff aus dem Provider möglch)
    '''     Im Sdf werden die Tabellen mit ihren Spaltennamen, passenden Spaltentypen und Daten übernommen.
    ''' </summary>
    Public Shared Function convertMdbToSdf_Database(MdbFullFileName As String, SdfFullFileName As String, overwriteSdf As Boolean) As Exception

        ' Nothing means success. Each later step runs only while no step has returned an
        ' exception, and the first exception is the one returned.
        convertMdbToSdf_Database = Nothing

        ' Verbindung zur MDB erzeugen
        Dim ConnMdb As OleDbConnection = Nothing
        convertMdbToSdf_Database = getMdbConnection(MdbFullFileName, ConnMdb)

        '' Leere SDF-Datei erzeugen, falls gewünscht auch Löschen einer bestehenden vorher
        Dim ConnSdf As SqlCeConnection = Nothing
        ' With overwriteSdf False an existing SDF is opened as it is. A missing SDF is then not
        ' created, and the open error is returned.
        If convertMdbToSdf_Database Is Nothing Then convertMdbToSdf_Database = getSdfConnection(SdfFullFileName, overwriteSdf, ConnSdf)

        ' Namen der Tabellen in der MDB holen
        Dim MdbTblNames As Microsoft.VisualBasic.Collection = Nothing
        If convertMdbToSdf_Database Is Nothing Then convertMdbToSdf_Database = getMdbTableNames(ConnMdb, MdbTblNames)

        ' Bei den eigentlichen Tabellen beginnen.
        If convertMdbToSdf_Database Is Nothing Then
            For Each mdbTblName As String In MdbTblNames

                ' Tabellen-Struktur von MDB in SDF übertragen und Daten zwischen den Tabellen kopieren
                Dim retException As Exception = Nothing

                ' The content copy runs only after the structure copy succeeded, since the rows
                ' need the target table.
                retException = copyTableStructure(ConnMdb, mdbTblName, ConnSdf)

                If retException Is Nothing Then
                    retException = copyTableContent(ConnMdb, mdbTblName, ConnSdf)
                End If

                If retException IsNot Nothing Then
                    convertMdbToSdf_Database = retException
                    ' The loop stops at the first failing table, and tables copied before it stay
                    ' in the SDF file.
                    Exit For
                End If
            Next
        End If

        ' Verbindung zur MDB schließen
        If ConnMdb IsNot Nothing Then closeMdbConnection(ConnMdb)

        ' Verbindung zur SDF schließen
        If ConnSdf IsNot Nothing Then closeSdfConnection(ConnSdf)

    End Function

    ''' <summary>
    ''' Loads the whole MDB table into memory and inserts each row into the SDF table of the same
    ''' name. That table must already exist with the columns Name, Age and Addr, which receive
    ''' source columns 0, 1 and 2 in that order.
    ''' </summary>
    Private Shared Function convertMdbToSdf_Table(ByRef ConnMdb As OleDbConnection,
                                                  ByVal TableName As String,
                                                  ByVal SdfFullFileName As String,
                                                  ByVal SdfPwd As String) As Exception

        Dim MdbAdapt As OleDbDataAdapter = Nothing
        Dim SdfConn As SqlCeConnection = Nothing
        Dim MdbDtSet As New DataSet

        '' MDB-Tabelle in DataSet aufnehmen
        Try
            MdbAdapt = New OleDbDataAdapter("Select * From " & TableName, ConnMdb)

            ' Fill opens and closes ConnMdb itself if it is closed.
            MdbAdapt.Fill(MdbDtSet, TableName)

            ' Container und DT des Sdf erzeuge
            SdfConn = New SqlCeConnection("Data source=" & SdfFullFileName & "; password=" & SdfPwd)
            Dim sdfCmd As New SqlCeCommand
            Dim SqlStr As String = ""
            Dim i As Integer

            ' DT aus Ds entnehmen
            Dim MdbDt As DataTable = MdbDtSet.Tables(TableName)

            ' Daten einfügen

            SdfConn.Open()

            For i = 0 To MdbDt.Rows.Count - 1
                SqlStr = "Insert into " & TableName & "([Name],[Age],[Addr])"
                SqlStr &= "Values(@Name,@Age,@Addr)"

                sdfCmd.CommandType = CommandType.Text
                sdfCmd.CommandText = SqlStr
                ' The same command is reused for every row, so its parameters are cleared first;
                ' otherwise they would pile up with duplicate names.
                sdfCmd.Parameters.Clear()
                ' Values are passed as text, and a DBNull becomes an empty string. The source
                ' table needs at least three columns.
                sdfCmd.Parameters.AddWithValue("@Name", MdbDt.Rows(i).Item(0).ToString)
                sdfCmd.Parameters.AddWithValue("@Age", MdbDt.Rows(i).Item(1).ToString)
                sdfCmd.Parameters.AddWithValue("@Addr", MdbDt.Rows(i).Item(2).ToString)
                sdfCmd.Connection = SdfConn
                ' Each row is inserted on its own without a transaction, so a failure leaves the
                ' rows before it in the SDF file.
                sdfCmd.ExecuteNonQuery()
            Next

            ' DB schließen
            SdfConn.Close()

        Catch ex As Exception
            convertMdbToSdf_Table = ex

        Finally
            ' Sdf-Verbindung schließen
            If SdfConn IsNot Nothing AndAlso SdfConn.State <> ConnectionState.Closed Then
                ' Close and Dispose are tried separately and their errors ignored, so cleanup
                ' never hides the error above.
                Try
                    SdfConn.Close()
                Catch ex1 As Exception
                    ' Nix tun
                End Try
            End If
            If SdfConn IsNot Nothing Then
                Try
                    SdfConn.Dispose()
                Catch ex2 As Exception
                    ' Nix tun
                End Try
            End If


        End Try

    End Function

    ''' <summary>
    ''' Liest die Namen der Tabellen-Struktur in die Collection RetTableNames ein
    ''' </summary>
    Private Shared Function getMdbTableNames(ByRef MdbConn As OleDbConnection, ByRef RetTableNameCollection As Collection) As Exception

        getMdbTableNames = Nothing

        Try
            Dim schemameta As DataTable = MdbConn.GetSchema("Tables")

            ' Nur Benutzertabellen übernehmen
            RetTableNameCollection = New Collection
            For Each schemaRow As DataRow In schemameta.Rows
                If schemaRow("TABLE_TYPE").ToString = "TABLE" Then RetTableNameCollection.Add(schemaRow("TABLE_NAME").ToString)
            Next

        Catch ex As Exception
            getMdbTableNames = ex
        End Try

    End Function

    ''' <summary>
    ''' Überträgt die Struktur der Tabelle TableName aus MdbConn nach SdfConn
    ''' </summary>
    Private Shared Function copyTableStructure(ByRef MdbConn As OleDbConnection, ByVal TableName As String, ByRef SdfConn As SqlCeConnection) As Exception

        copyTableStructure = Nothing

        Try
            ' Spalten der MDB-Tabelle lesen
            Dim MdbDt As New DataTable
            Dim MdbAdapt As New OleDbDataAdapter("Select * From [" & TableName & "]", MdbConn)
            MdbAdapt.FillSchema(MdbDt, SchemaType.Source)
            MdbAdapt.Dispose()

            ' Tabelle mit denselben Spalten in derselben Reihenfolge anlegen
            Dim SqlStr As String = "Create Table [" & TableName & "] ("
            For Each MdbCol As DataColumn In MdbDt.Columns
                If MdbCol.Ordinal > 0 Then SqlStr &= ", "
                SqlStr &= "[" & MdbCol.ColumnName & "] " & getSdfColumnType(MdbCol)
            Next
            SqlStr &= ")"

            Dim sdfCmd As New SqlCeCommand
            sdfCmd.CommandType = CommandType.Text
            sdfCmd.CommandText = SqlStr
            sdfCmd.Connection = SdfConn
            sdfCmd.ExecuteNonQuery()

        Catch ex As Exception
            copyTableStructure = ex

        End Try

    End Function


    ''' <summary>
    ''' Überträgt den Dateninhalt der Tabellen TableName aus MdbConn nach SdfConn
    ''' </summary>
    Private Shared Function copyTableContent(ByRef MdbConn As OleDbConnection, ByVal TableName As String, ByRef SdfConn As SqlCeConnection) As Exception

        copyTableContent = Nothing

        Try
            ' MDB-Tabelle in DataSet aufnehmen
            Dim MdbDtSet As New DataSet
            Dim MdbAdapt As New OleDbDataAdapter("Select * From [" & TableName & "]", MdbConn)
            MdbAdapt.Fill(MdbDtSet, TableName)
            MdbAdapt.Dispose()
            Dim MdbDt As DataTable = MdbDtSet.Tables(TableName)

            ' Ein Insert mit einem Parameter je Spalte
            Dim ColNames As String = ""
            Dim ParNames As String = ""
            For Each MdbCol As DataColumn In MdbDt.Columns
                If MdbCol.Ordinal > 0 Then
                    ColNames &= ","
                    ParNames &= ","
                End If
                ColNames &= "[" & MdbCol.ColumnName & "]"
                ParNames &= "@p" & MdbCol.Ordinal
            Next

            Dim sdfCmd As New SqlCeCommand
            sdfCmd.CommandType = CommandType.Text
            sdfCmd.CommandText = "Insert into [" & TableName & "](" & ColNames & ") Values(" & ParNames & ")"
            sdfCmd.Connection = SdfConn

            ' Daten einfügen; DBNull bleibt NULL
            For Each MdbRow As DataRow In MdbDt.Rows
                sdfCmd.Parameters.Clear()
                For Each MdbCol As DataColumn In MdbDt.Columns
                    sdfCmd.Parameters.AddWithValue("@p" & MdbCol.Ordinal, MdbRow(MdbCol))
                Next
                sdfCmd.ExecuteNonQuery()
            Next

        Catch ex As Exception
            copyTableContent = ex

        End Try

    End Function

    ''' <summary>
    ''' Liefert den Sql-Server-Compact-Datentyp, der zum .NET-Typ einer MDB-Spalte passt
    ''' </summary>
    Private Shared Function getSdfColumnType(ByVal MdbCol As DataColumn) As String
        Select Case MdbCol.DataType
            Case GetType(String)
                ' Text ohne Länge (z.B. Memo) wird ntext
                If MdbCol.MaxLength > 0 AndAlso MdbCol.MaxLength <= 4000 Then Return "nvarchar(" & MdbCol.MaxLength & ")"
                Return "ntext"
            Case GetType(Int16) : Return "smallint"
            Case GetType(Int32) : Return "int"
            Case GetType(Int64) : Return "bigint"
            Case GetType(Byte) : Return "tinyint"
            Case GetType(Boolean) : Return "bit"
            Case GetType(Double) : Return "float"
            Case GetType(Single) : Return "real"
            Case GetType(Decimal) : Return "numeric"
            Case GetType(DateTime) : Return "datetime"
            Case GetType(Guid) : Return "uniqueidentifier"
            Case GetType(Byte()) : Return "image"
            Case Else : Return "ntext"
        End Select
    End Function

    ''' <summary>
    ''' Erzeugt eine leere Sql-Server-Compact-DB-Datei und liefert eine offene Connection auf die
    ''' Sdf-DB zurück
    ''' </summary>
    ''' <param name="createNewSdf">Gibt an, ob die Datei neu erzeugt werden soll, sofern sie bereits vorhanden ist</param>
    Private Shared Function getSdfConnection(ByVal SdfFullFileName As String, ByVal createNewSdf As Boolean, ByRef RetDbConn As SqlCeConnection) As Exception

        getSdfConnection = Nothing

        ' An existing file is deleted only when createNewSdf is True. A failed delete is returned,
        ' and nothing is created or opened.
        If My.Computer.FileSystem.FileExists(SdfFullFileName) AndAlso createNewSdf Then
            Try
                My.Computer.FileSystem.DeleteFile(SdfFullFileName)
            Catch ex As Exception
                getSdfConnection = ex
            End Try
        End If

        If getSdfConnection Is Nothing Then
            Dim SdfConn As SqlCeConnection = Nothing
            Try
                ' Sdf-Datei 'mit evtl. neuer DB neu anlegen
                Dim strConn As String = "Data Source = " & SdfFullFileName & ";File Mode=Shared Read;Persist Security Info=False"
                ' CreateDatabase fails when the file already exists, which is why the delete above
                ' has to run first.
                If createNewSdf Then
                    Using eng As SqlCeEngine = New SqlCeEngine(strConn)
                        eng.CreateDatabase()
                    End Using
                End If
                ' SDF-Datei öffnen
                SdfConn = New SqlCeConnection(strConn)
                ' RetDbConn is set only after Open succeeded, so on error the caller's variable
                ' keeps its old value.
                SdfConn.Open()

                ' durchreichen
                RetDbConn = SdfConn

            Catch ex As Exception
                getSdfConnection = ex
                If SdfConn IsNot Nothing Then SdfConn.Dispose()

            End Try
        End If


    End Function

    ''' <summary>
    ''' Öffnet eine Verbindung zu einer MDB-Datei und liefert sie in RetDbConn zurück
    ''' </summary>
    ''' <param name="MdbFullFileName">String - Pfad zur MDB-Datei</param>
    ''' <param name="RetDbConn">Geöffnete Verbindung zur MDB</param>
    ''' <returns>Exception - Nothing, falls kein Fehler auftrat</returns>
    Private Shared Function getMdbConnection(ByVal MdbFullFileName As String, ByRef RetDbConn As OleDbConnection) As Exception

        ' Mit Mdb-Container-DB verbinden
        Dim MdbConn As OleDbConnection = Nothing
        Try
            ' A missing file gives an exception of its own with the path instead of a provider
            ' error.
            If My.Computer.FileSystem.FileExists(MdbFullFileName) Then
                ' Connection-Objekt erzeugen
                ' Provider: Microsoft.Jet.OLEDB.4.0
                MdbConn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;data source=" & MdbFullFileName)

                ' DB öffnen
                MdbConn.Open()

                ' durchreichen
                RetDbConn = MdbConn

            Else
                ' Fehler
                getMdbConnection = New Exception("File '" & MdbFullFileName & "' does not exist")

            End If

        Catch ex As Exception
            getMdbConnection = ex
            If MdbConn IsNot Nothing Then MdbConn.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' schließt eine MDB-Verbindung
    ''' </summary>
    Private Shared Function closeMdbConnection(ByRef DbConn As OleDbConnection) As Exception

        closeMdbConnection = Nothing

        If DbConn IsNot Nothing Then
            ' Wenn noch geöffnet, dann schließen
            If DbConn.State <> ConnectionState.Closed Then
                Try
                    DbConn.Close()
                Catch ex As Exception
                    closeMdbConnection = ex
                End Try
            End If

            ' Dispose runs even when Close failed. If both fail, the Dispose error is the one
            ' returned.
            Try
                DbConn.Dispose()
            Catch ex As Exception
                closeMdbConnection = ex
            End Try

            ' DbConn is passed ByRef, so the caller's variable is set to Nothing as well.
            DbConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' schließt eine SDF-Verbindung
    ''' </summary>
    Private Shared Function closeSdfConnection(ByRef DbConn As SqlCeConnection) As Exception

        closeSdfConnection = Nothing

        If DbConn IsNot Nothing Then
            ' Wenn noch geöffnet, dann schließen
            If DbConn.State <> ConnectionState.Closed Then
                Try
                    DbConn.Close()
                Catch ex As Exception
                    closeSdfConnection = ex
                End Try
            End If

            Try
                DbConn.Dispose()
            Catch ex As Exception
                closeSdfConnection = ex
            End Try

            DbConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' ISHDBObject mit übergebenen ConnString erzeugen.
    ''' (Erzeugt kein neues Objekt, falls es bereits existiert, verw. Bestehendes)
    ''' </summary>
    ''' <param name="ConnectionString">String - Verbindungsstring für die DB</param>
    ''' <param name="OpenConnection">Bool - Gewünschter Status nach Rückkehr im Properties IsOpen</param>
    ''' <returns>ISHDBObject - Db-Connection oder Nothing, falls ein Fehler beim Erzeugen auftrat.</returns>
    Public Shared Function getConnection(ByVal ConnectionString As String, ByVal OpenConnection As Boolean) As ISHDBObject
        getConnection = Nothing
        If ConnectionString IsNot Nothing AndAlso ConnectionString.Trim.Length > 0 Then
            Try
                Dim RetConn As New ISHDBObject(ConnectionString)
                ' The connection is opened as a test and stays open only when OpenConnection is
                ' True. A new ISHDBObject is made on every call.
                RetConn.Open()
                If RetConn.State = ConnectionState.Open Then
                    If Not OpenConnection Then RetConn.Close()
                Else
                    MessageAdd("Error open Db-connection ('" & ConnectionString & "')", "TORTERIO.TORTERIOTools.ISHDBConnTools.getConnection", Nothing, MsgTypes.SystemError)
                    ' A connection that did not reach the Open state is released, and Nothing is
                    ' returned.
                    RetConn.myFinalize()
                    RetConn = Nothing
                End If
                getConnection = RetConn
            Catch Exc As Exception
                ' Exceptions are logged and the result stays Nothing, so callers have to check for
                ' Nothing.
                MessageAdd("Error creating Db-connection ('" & ConnectionString & "')", "TORTERIO.TORTERIOTools.ISHDBConnTools.getConnection", Exc, MsgTypes.SystemError)
            End Try
        Else
            ' Nothing or a blank connection string is rejected with a message.
            MessageAdd("Kein ConnectionString angegeben", "TORTERIO.TORTERIOTools.ISHDBConnTools.getConnection", Nothing, MsgTypes.SystemError)
        End If
    End Function

    ''' <summary>
    ''' Überladen, selbe Funktionalität wie obige Sub, erwartet aber ein TORTERIODbObject 
    ''' anstelle des Connection-Objects
    ''' </summary>
    Public Shared Function DSFillFromSqlStr(ByRef DBConn As ISHDBObject,
                                           ByRef DS As System.Data.DataSet,
                                           ByVal SqlStr As String,
                                           ByVal DSTableName As String,
                                           Optional ByVal ReplaceExistingTable As Boolean = True) As Int32


        ' Initialisierung

        ' Rückgabewert
        DSFillFromSqlStr = -1

        ' Fehler abfangen
        On Error Resume Next

        ' Eingangsparameter prüfen
        If DBConn IsNot Nothing AndAlso DS IsNot Nothing AndAlso SqlStr.Trim.Length > 0 AndAlso DSTableName.Trim.Length > 0 Then ' OK

            ' Falls gewünscht in DS-Tabelle löschen
            If ReplaceExistingTable AndAlso DS.Tables(DSTableName) IsNot Nothing Then
                DS.Tables.Remove(DSTableName)
            End If

            ' Falls Ziel-DS-Tabelle nicht existiert, anlegen
            If DS.Tables(DSTableName) Is Nothing Then
                DS.Tables.Add(New System.Data.DataTable(DSTableName))
            End If

            ' Falls Ziel-DS-Tabelle in Ordnung ist, Daten laden 

            If Err.Number = 0 AndAlso DS.Tables(DSTableName) IsNot Nothing Then

                ' Daten einlesen
                DSFillFromSqlStr = DBConn.fillDataSet(SqlStr, DS.Tables(DSTableName))

                ' Nachbereitung
                If Err.Number <> 0 Then
                    ' Any error in fillDataSet returns -1, whatever count was produced.
                    DSFillFromSqlStr = -1
                    TORTERIOMessaging.MessageAdd("Daten konnten nicht aus DB-Tabelle (" & DSTableName & ") in Speicher geladen werden", "OOCCfgMain.DSFillFromSqlStr", Err, TORTERIOMessaging.MsgTypes.Warning)
                End If

            Else

                TORTERIOMessaging.MessageAdd("Dataset-Table konnte nicht erstellt werden (" & DSTableName & ")", "OOCCfgMain.DSFillFromSqlStr", Err, TORTERIOMessaging.MsgTypes.Warning)

            End If
        Else

            ' Unlike the OleDb and SQLite overloads, invalid parameters are reported here, as a
            ' system error.
            TORTERIOMessaging.MessageAdd("Aufruf mit ungültigen Parametern", "OOCCfgMain.DSFillFromSqlStr", Err, TORTERIOMessaging.MsgTypes.SystemError)

        End If

        ' Fehlerbehandlung zurücksetzen
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Schreibt eine SQLite-DB
    ''' </summary>
    ''' <param name="FileName">String - Name einer neu anzulegenden DB</param>
    ''' <returns>Bool - DB existiert oder Fehler ?</returns>
    Public Shared Function createSQLiteDB(ByVal FileName As String, ByVal Overwrite As Boolean) As Boolean

        ' Rückgabewert
        createSQLiteDB = False

        ' Fehlerbehandlung
        Try

            ' Parameterprüfung
            Dim DirName As String

            ' Falls DB existiert, verw. übergebenes Overwrite
            If My.Computer.FileSystem.FileExists(FileName) AndAlso Overwrite Then
                ' A failing delete throws and is logged below, with the result False.
                My.Computer.FileSystem.DeleteFile(FileName)
            End If

            ' Falls Ziel allready exists: Fehler!
            If My.Computer.FileSystem.FileExists(FileName) Then
                ' Reached only when the file exists and Overwrite is False.
                MessageAdd("Error creating SQLite-DB ('" & FileName & "'), File allready exists", "TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteDB", Nothing, MsgTypes.SystemError)
            Else

                ' sicher stellen, daß Verzeichnis existiert
                DirName = My.Computer.FileSystem.GetFileInfo(FileName).Directory.FullName
                If My.Computer.FileSystem.DirectoryExists(DirName) = False Then
                    ' CreateDirectory also creates missing parent directories. A relative FileName
                    ' is resolved against the current directory.
                    My.Computer.FileSystem.CreateDirectory(DirName)
                End If

                ' Prüfung ob es geklappt hat
                If My.Computer.FileSystem.DirectoryExists(DirName) = False Then

                    MessageAdd("Error creating Directory for SQLite-DB ('" & DirName & "')", "TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteDB", Nothing, MsgTypes.SystemError)

                Else

                    ' db erzeugen
                    SQLiteConnection.CreateFile(FileName)

                    ' Rückgabewert 
                    createSQLiteDB = My.Computer.FileSystem.FileExists(FileName)

                End If ' DirectoryExists

            End If ' FileExists

        Catch ex As Exception

            MessageAdd("Unknown Error creating SQLite-DB ('" & FileName & "')", "TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteDB", ex, MsgTypes.SystemError)

        End Try

    End Function

    ''' <summary>
    ''' Anlegen einer SQLite-Tabelle
    ''' </summary>
    ''' <param name="FileName">String - Voller Pfad und Name der SQLite-DB</param>
    ''' <param name="TableName">String - TAbellenname</param>
    ''' <param name="TableCols">COLLECTION - Tabellenspaltendefinitionen u.a. hier: ISHDBConnTools.SQLiteColumn</param>
    ''' <returns>Bool - Anlegen erfolgreich?</returns>
    Public Shared Function createSQLiteTable(ByVal FileName As String, ByVal TableName As String, ByVal TableCols As Collection) As Boolean

        ' Rückgabewert
        createSQLiteTable = False


        ' The database file must already exist, for example made by createSQLiteDB. This method
        ' only adds a table and returns False with a message otherwise.
        If My.Computer.FileSystem.FileExists(FileName) Then

            ' A missing or empty column list is rejected, since CREATE TABLE needs at least one
            ' column.
            If TableCols IsNot Nothing AndAlso TableCols.Count > 0 Then

                ' Falls bis jetzt alles ok; verbinden
                Dim OK As Boolean = True

                ' SQLite-Commands
                Dim SqLiteConn As SQLiteConnection = Nothing

                ' Verbinden
                If OK Then
                    Try
                        SqLiteConn = New SQLiteConnection(getConnectionStringSQLite(FileName))
                        SqLiteConn.Open()

                    Catch ex As Exception
                        MessageAdd("Error connecting to SQLite-DB ('" & FileName & "')", "TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteTable", ex, MsgTypes.SystemError)
                    End Try
                End If

                ' Tabelle erzeugen
                If OK Then

                    Try

                        ' SQL-String erzeugen: "CREATE TABLE [tablename2] ([Field1] CHAR(64) NOT NULL);"
                        Dim sql As String = "CREATE TABLE [" & TableName & "] ("
                        Dim isFirstColumn As Boolean = True
                        ' Every element of TableCols must be an SQLiteColumn. Any other element
                        ' raises a cast error that is caught below and makes the result False.
                        For Each Col As SQLiteColumn In TableCols
                            If Not isFirstColumn Then
                                sql &= ", "
                            Else
                                isFirstColumn = False
                            End If
                            If Not Col.ColType = DbType.String Then
                                ' The DbType name is written as the SQLite type, and SQLite picks
                                ' the column affinity from that text. "Int32" and "Int64" contain
                                ' INT and get integer affinity, and "Double" gets real. "Decimal",
                                ' "Boolean", "DateTime" and even "AnsiString" get numeric
                                ' affinity, because only DbType.String is mapped to CHAR and so to
                                ' text affinity.
                                sql &= "[" & Col.ColName & "] " & Col.ColType.ToString
                            Else
                                sql &= "[" & Col.ColName & "] " & "CHAR"
                            End If

                            ' Numerische Felder mit Precision und Scale versehen
                            If Col.ColSize > 0 AndAlso Col.ColNumericPrecision > 0 Then
                                ' Precision is used only together with a positive size. Size 10
                                ' with precision 2 gives "Decimal(10, 2)", and size 64 alone gives
                                ' "CHAR(64)". Any size of 0 or less, like the default -1, adds no
                                ' parentheses, and precision is then ignored.
                                sql &= "(" & Col.ColSize.ToString & ", " & Col.ColNumericPrecision & ")"

                                ' Alle anderen SiZe ist in (...)
                            ElseIf Col.ColSize > 0 Then
                                sql &= "(" & Col.ColSize.ToString & ")"

                            End If

                            ' NOT NULL ?
                            If Col.ColAllowDbNull = False Then
                                sql &= " NOT NULL"
                            End If

                            ' Primary Key ?
                            If Col.ColIsPrimaryKey = True Then
                                ' PRIMARY KEY is written per column, so SQLite rejects the
                                ' statement when more than one column carries it. The type text is
                                ' never exactly INTEGER, so the key column does not become an
                                ' alias of the rowid.
                                sql &= " PRIMARY KEY"
                            End If

                        Next


                        ' With an Int32 key column "Id" and a String column "Name" of size 64, the
                        ' result is CREATE TABLE [T] ([Id] Int32 NOT NULL PRIMARY KEY, [Name]
                        ' CHAR(64));
                        sql &= ");"

                        ' Command-Objekt erzeugen
                        Dim Cmd As SQLiteCommand = SqLiteConn.CreateCommand
                        Cmd.CommandText = sql
                        ' A table that already exists makes this fail. The error is logged and
                        ' False returned, and the existing table is left unchanged.
                        Cmd.ExecuteNonQuery()
                        ' True is set only after the statement has run.
                        createSQLiteTable = True

                    Catch ex As Exception
                        MessageAdd("Error creating SQLite-DB Table ('" & FileName & "')", "TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteTable", ex, MsgTypes.SystemError)
                        createSQLiteTable = False ' Nicht O.K.

                    End Try

                End If

                ' Verbindung beenden
                If SqLiteConn IsNot Nothing Then
                    ' Close and Dispose each swallow their own errors, so cleanup never replaces
                    ' the result or the message from the steps above.
                    If SqLiteConn.State <> ConnectionState.Closed Then
                        Try
                            SqLiteConn.Close()
                        Catch ex As Exception
                        End Try
                    End If
                    Try
                        SqLiteConn.Dispose()
                    Catch ex As Exception
                    End Try
                    SqLiteConn = Nothing
                End If


            Else
                MessageAdd("Error creating Tables for SQLite-DB ('" & FileName & "'), keine Tabellenstruktur angegeben.", "TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteTable", Nothing, MsgTypes.SystemError)

            End If

        Else
            MessageAdd("Error creating Tables for SQLite-DB ('" & FileName & "'), File does not exist.", "TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteTable", Nothing, MsgTypes.SystemError)

        End If

    End Function

    ''' <summary>
    ''' liefert einen Datensatz zu einem SQL-Statement zurück
    ''' </summary>
    ''' <param name="SQLiteDbFileName">String - Relativer / Absoluter pfad zu einer SQLite-DB-Datei</param>
    ''' <param name="SqlStr">String - SQl-Statement, für das Ergebniss zurückgegeben werden soll</param>
    ''' <returns>DataTable - Have Fun</returns>
    Public Shared Function getDataContent(ByVal SQLiteDbFileName As String, ByVal SqlStr As String) As DataTable

        ' Initialisierung

        ' Rückgabewert
        getDataContent = Nothing

        ' DB-Verbindung
        Dim DBConn As ISHDBObject = Nothing

        ' Verbindung zur DB erzeugen

        ' Daten abrufen
        Try

            DBConn = getConnection(getConnectionStringSQLite(SQLiteDbFileName), True)
            ' A result with zero rows returns Nothing, the same as an error, so callers cannot
            ' tell an empty result from a failure.
            If DBConn.fillDataSet(SqlStr, getDataContent) <= 0 Then
                getDataContent = Nothing
            End If

        Catch ex As Exception
            MessageAdd("Error getting Database-Content ('" & SqlStr & "')", "TORTERIO.TORTERIOTools.ISHDBConnTools.getDataContent", ex, MsgTypes.SystemError)
            getDataContent = Nothing
        Finally
            ' Verbindung schließen, ungefragt
            If DBConn IsNot Nothing Then
                ' The connection is closed in every case, also after an error.
                DBConn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Unlike SQLiteFileToOLEConnectionString, the path is not checked. "data\a.sqlite" gives "Data
    ''' Source=data\a.sqlite;Version=3;Legacy Format=True;".
    ''' </summary>
    Public Shared Function getConnectionStringSQLite(ByVal FullFileName As String) As String
        getConnectionStringSQLite = "Data Source=" & FullFileName & ";Version=3;Legacy Format=True;"
    End Function

    ''' <summary>
    ''' Klasse zur Beschreibung einer Spalte in der SQlite-DB
    ''' </summary>
    Public Class SQLiteColumn
        Inherits Object

        ''' <summary>
        ''' Values are fixed in the constructor and can only be read afterwards. A size or precision
        ''' of 0 or less is left out of the CREATE TABLE text.
        ''' </summary>
        Private pColIsPrimaryKey As Boolean = False
        Private pColName As String = ""
        Private pColType As DbType
        Private pColAllowDbNull As Boolean = True
        Private pColSize As Integer = -1
        Private pColNumericPrecision As Integer = -1

        ''' <summary>
        ''' Konstruktor
        ''' </summary>
        ''' <param name="ColName">String - Name der Spalte</param>
        ''' <param name="ColType">String - Name des Datentyps einer Spalte (siehe DbTypes)</param>
        ''' <param name="AllowDbNull">Bool - Nulllwerte zulassen oder nicht</param>
        ''' <param name="ColSize">Int32 - Größe der Spalte (-1) für nicht anwenden</param>
        ''' <param name="ColNumericPrecision">Int32 - Präzisison bei Numerischen Spalten</param>
        ''' <param name="IsPrimaryKey">Bool - Diese Spalte als Primary-Key deklarieren (Es kann nur eine Spalte je Tabelle als Primary Key deklariert werden</param>
        Public Sub New(ByVal ColName As String,
                       ByVal ColType As DbType,
                       ByVal AllowDbNull As Boolean,
                       Optional ByVal ColSize As Int32 = -1,
                       Optional ByVal ColNumericPrecision As Int32 = -1,
                       Optional ByVal IsPrimaryKey As Boolean = False)
            MyBase.New()

            ' Daten übernehmen
            pColIsPrimaryKey = IsPrimaryKey
            pColName = ColName
            pColType = ColType
            pColSize = ColSize
            pColNumericPrecision = ColNumericPrecision
            pColAllowDbNull = AllowDbNull

        End Sub

        ReadOnly Property ColIsPrimaryKey As Boolean
            Get
                Return pColIsPrimaryKey
            End Get
        End Property

        ReadOnly Property ColName As String
            Get
                Return pColName
            End Get
        End Property

        ReadOnly Property ColType As DbType
            Get
                Return pColType
            End Get
        End Property

        ReadOnly Property ColSize As Integer
            Get
                Return pColSize
            End Get
        End Property

        ReadOnly Property ColNumericPrecision As Integer
            Get
                Return pColNumericPrecision
            End Get
        End Property

        ReadOnly Property ColAllowDbNull As Boolean
            Get
                Return pColAllowDbNull
            End Get
        End Property

    End Class

End Class

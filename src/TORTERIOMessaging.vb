Namespace Global.TORTERIOMessaging

    ''' <summary>
    ''' Meldungen der Bibliothek: jede Meldung wird als eine Zeile auf dem Standard-Fehlerkanal
    ''' ausgegeben.
    ''' </summary>
    Public Module TORTERIOMessaging

        Public Enum MsgTypes
            Warning
            SystemError
        End Enum

        ''' <summary>
        ''' Gibt eine Meldung aus: Typ, Quelle, Text und, falls übergeben, die Meldung der
        ''' Exception oder die Beschreibung des Err-Objekts.
        ''' </summary>
        ''' <param name="ErrInfo">Exception, Err oder Nothing</param>
        Public Sub MessageAdd(ByVal Msg As String, ByVal Source As String, ByVal ErrInfo As Object, ByVal MsgType As MsgTypes)
            Dim Line As String = MsgType.ToString & ": " & Source & ": " & Msg.Replace(ControlChars.CrLf, " ")
            If TypeOf ErrInfo Is Exception Then
                Line &= ": " & CType(ErrInfo, Exception).Message
            ElseIf TypeOf ErrInfo Is ErrObject AndAlso CType(ErrInfo, ErrObject).Number <> 0 Then
                Line &= ": " & CType(ErrInfo, ErrObject).Description
            End If
            Console.Error.WriteLine(Line)
        End Sub

    End Module

End Namespace

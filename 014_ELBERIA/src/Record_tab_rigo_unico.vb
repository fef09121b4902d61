''' <summary>
''' Maps one row of tab_rigo_unico, keyed by rowguid, onto public fields, and reads, writes and
''' deletes it with concatenated SQL text and ValidateData helpers. Insert rejects a blank or
''' already used rigo_codice and creates a bare row holding only the key and insertion data. It then
''' calls Update, which stamps the current user and time and passes on to UpdateNet to write the
''' remaining columns. InsertNet skips both the check and the stamp. Each method stores its status
''' in rc as well as returning it: "OK", "NF" or a message.
''' </summary>
Public Class Record_tab_rigo_unico
    Inherits SerializableData
    ''' <summary>
    ''' Fresh key per instance. Load_Record replaces it with the stored one, and writes, deletes and
    ''' reads find the row by it in braces.
    ''' </summary>
    Public rowguid As Guid = Guid.NewGuid
    Public rigo_codice As String = ""
    Public rigo_descrizione As String = ""
    Public aggiornamento_data As DateTime = Now
    Public aggiornamento_medico As String = ""
    Public inserimento_data As DateTime = Now
    Public inserimento_medico As String = ""
    ''' <summary>
    ''' Status of the last call, left out of XML serialization and "NF" until something runs.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public rc As String = "NF"
    ''' <summary>
    ''' inserimento_medico defaults to DB.CodiceFiscaleUtente only when empty, so a value already
    ''' set is kept.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        Dim objDw As DataView = Nothing
        If Len(rigo_codice.Trim) > 0 Then
            ' Single quotes are doubled, so a code such as A'1 is searched as A''1.
            strSQL = "SELECT * FROM tab_rigo_unico WHERE rigo_codice = '" & rigo_codice.Replace("'", "''") & "'"
            rc = DB.getViewLocal(strSQL, "tab_rigo_unico", objDw)
            If rc <> "OK" Then
                Return rc
            End If
            ' Any row counts as a duplicate, since this rowguid cannot be in the table yet. The
            ' view is disposed on both paths after a successful query.
            If objDw.Count > 0 Then
                objDw.Dispose()
                rc = "Chiave duplicata: il codice rigo é già esistente."
                Return (rc)
            End If
            objDw.Dispose()
        Else
            rc = "Il codice rigo non può essere nullo."
            Return (rc)
        End If
        ' The key is written in braces, the same form UpdateNet, Delete and ReadByGuid match on.
        strSQL = "INSERT tab_rigo_unico " & _
                 "(rowguid,inserimento_data,inserimento_medico) " & _
                 "VALUES('" & _
                 "{" & rowguid.ToString & "}" & "'," & _
                 ValidateData.SQLDateTime(inserimento_data) & "," & _
                 ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return (rc)
        Else
            ' Update here, not UpdateNet, so the row gets the current user and time as its update
            ' stamp.
            rc = Update(DB)
            Return (rc)
        End If

    End Function
    ''' <summary>
    ''' No blank or duplicate check and no stamp: all fields, aggiornamento_data and
    ''' aggiornamento_medico included, are written as they stand.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "INSERT tab_rigo_unico " & _
                 "(rowguid,inserimento_data,inserimento_medico) " & _
                 "VALUES('" & _
                 "{" & rowguid.ToString & "}" & "'," & _
                 ValidateData.SQLDateTime(inserimento_data) & "," & _
                 ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return (rc)
        Else
            rc = UpdateNet(DB)
            Return (rc)
        End If

    End Function
    ''' <summary>
    ''' Unlike Insert, no blank or duplicate check runs here, so a changed rigo_codice on an
    ''' existing record is written as given. Only the stamp is refreshed first.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc
    End Function
    ''' <summary>
    ''' Writes rigo_codice, rigo_descrizione and the update stamp for the row with this key. The
    ''' inserimento columns keep what the first insert wrote.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String

        Dim strSQL As String

        strSQL = "UPDATE tab_rigo_unico" & _
            " set rigo_codice = " & ValidateData.SQLString(rigo_codice) & _
            ",rigo_descrizione = " & ValidateData.SQLString(rigo_descrizione) & _
            ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
            ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & _
            " WHERE rowguid = '" & "{" & rowguid.ToString & "}'"

        rc = DB.execCommand_SQL(strSQL)

        Return rc
    End Function
    ''' <summary>
    ''' Deletes by rowguid and, only if that succeeds, records table name, key, time and user in
    ''' seltaren_cancellazioni. A failure of that second insert is returned after the row is already
    ''' gone.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        strSQL = "DELETE FROM tab_rigo_unico " & _
            " WHERE rowguid = '" & "{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            strSQL = "INSERT seltaren_cancellazioni" & _
               " (tabella,rowguid_cancellato,inserimento_data,inserimento_medico)" & _
               " VALUES(" & ValidateData.SQLString("tab_rigo_unico") & "," & _
               ValidateData.SQLGuid(rowguid) & "," & _
               ValidateData.SQLDateTime(aggiornamento_data) & "," & _
               ValidateData.SQLString(aggiornamento_medico) & ")"
            rc = DB.execCommand_SQL(strSQL)
            Return rc
        End If

    End Function
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim strSQL As String

        strSQL = "SELECT * FROM tab_rigo_unico WHERE rowguid = '" & "{" & _rowguid.ToString & "}'"
        ' The status from Read comes back unchanged: "OK", "NF" or the query's error.
        rc = Read(strSQL, DB)
        If rc <> "OK" Then
            Return rc
        Else
            Return (rc)
        End If

    End Function

   
    ''' <summary>
    ''' Loads the first row of the result. Zero rows gives "NF" and leaves the fields untouched.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim objDw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_rigo_unico", objDw)
        If rc <> "OK" Then
            Return rc
        End If
        If objDw.Count > 0 Then
            rc = Load_Record(objDw)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
  
    ''' <summary>
    ''' Takes row 0 only. rowguid is assigned straight from the column value, so that column must
    ''' hold a Guid.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            rowguid = Dw(0).Item("rowguid")
            rigo_descrizione = Dw.getStringValue(0, "rigo_descrizione", True)
            rigo_codice = Dw.getStringValue(0, "rigo_codice", True)
            aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
            aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico", True)
            inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
            inserimento_medico = Dw.getStringValue(0, "inserimento_medico", True)
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc

    End Function
End Class

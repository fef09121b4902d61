' Maps one row of seltaren_testi to a serializable object, with its text field in testo, and
' reports each outcome through rc: "OK" on success, "NF" when no row matches, or any other text
' that the SQL layer returns. A new row is written in two steps. The INSERT stores only rowguid
' and the insertion stamp, and then UpdateNet writes every other column against that rowguid. When
' DB.Archivio_Rete is non-empty, testo is encoded just before the UPDATE text is built and decoded
' again afterwards, and Load_Record decodes it after reading. The object's testo is therefore
' always plain text between calls. InsertNetImport only builds a full INSERT statement and runs
' nothing.
Imports System.Xml.Serialization

Public Class Record_Testi
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' Created only in the constructor and used by code and decode; clone copies the reference, so
    ''' clones share one instance.
    ''' </summary>
    Private mySec As Security

    'Const
    Public Const TableName As String = "seltaren_testi"
    'proprietà dell'update
    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property id As System.Guid
    Public Property codice As System.Guid
    Public Property testo As String
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
    ''' <summary>
    ''' Exposes the table name through INetRecord.TableName while keeping it off the public surface
    ''' of the class.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName

#Region "funzioni generiche"
    ''' <summary>
    ''' Left out of XML serialization, so a saved and reloaded record restarts with the
    ''' constructor's "NF".
    ''' </summary>
    <XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Replaces testo in place, so every call must be paired with decode before the object is used
    ''' again, as UpdateNet and Load_Record do.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        testo = mySec.code(testo)
    End Sub
    Public Sub decode() Implements INetRecord.decode
        testo = mySec.decode(testo)
    End Sub
#End Region


    ''' <summary>
    ''' A fresh record has a new rowguid, empty id and codice, both stamps set to now,
    ''' ultima_sincronizzazione set to a fixed early date, and rc "NF" until a read or write runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mySec = New Security
        rowguid = System.Guid.NewGuid()
        id = System.Guid.Empty
        codice = System.Guid.Empty
        testo = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub
    ''' <summary>
    ''' The INSERT carries only three columns. If it fails, its rc is returned and nothing is
    ''' logged; otherwise Update writes the other columns, and the log line holds the INSERT text
    ''' together with the rc from Update.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        ' The rowguid is written in the braced form '{...}', the same form used by the WHERE
        ' clauses in UpdateNet, ReadByGuid and Delete.
        Dim StrSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico)" & " VALUES(" & "'{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(StrSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Me.Update(DB, loggable)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ''trace della riga INSERT
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            log_line.scrivi_log(inserimento_data, TableName, rowguid, StrSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Unlike Insert, it does not fill an empty inserimento_medico and does not restamp
    ''' aggiornamento_data or aggiornamento_medico, so the values already on the object are stored
    ''' as they are.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        Dim StrSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico)" & " VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ");"
        rc = DB.ExecCommand(StrSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Me.UpdateNet(DB, False, loggable)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ''trace della riga INSERT
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            log_line.scrivi_log(inserimento_data, TableName, rowguid, StrSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Returns one complete INSERT ending in ";" and a new line, so several results can be joined
    ''' into one script. ultima_sincronizzazione and token_postazione are left out, and testo is
    ''' written without being encoded.
    ''' </summary>
    Public Function InsertNetImport(Optional loggable As Boolean = True) As String
        Dim StrSQL As String = ""
        StrSQL = "INSERT " & TableName & " (rowguid,id,codice,testo,inserimento_data,inserimento_medico,aggiornamento_data,aggiornamento_medico)"
        StrSQL += " VALUES(" + ValidateData.SQLGuid(rowguid)
        StrSQL += "," + ValidateData.SQLGuid(id)
        StrSQL += "," + ValidateData.SQLGuid(codice)
        StrSQL += "," + ValidateData.SQLString(testo)
        StrSQL += "," + ValidateData.SQLDateTime(inserimento_data)
        StrSQL += "," + ValidateData.SQLString(inserimento_medico)
        StrSQL += "," + ValidateData.SQLDateTime(aggiornamento_data)
        StrSQL += "," + ValidateData.SQLString(aggiornamento_medico) + ");" & vbNewLine
        Return StrSQL
    End Function

    ''' <summary>
    ''' Stamps the current time and user, then delegates with return_script False, so the statement
    ''' always runs and is logged.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function


    ''' <summary>
    ''' With return_script True the UPDATE text is returned and nothing is run or logged. Otherwise
    ''' the statement runs, is logged and its rc is returned. Every column except rowguid is
    ''' rewritten, and token_postazione is always reset to an empty string.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False, Optional loggable As Boolean = True) As String
        Dim more As String = ""
        If DB.Archivio_Rete <> "" Then
            ' On a network archive testo is encoded in place before it goes into the SQL text and
            ' decoded again after execution, or before the statement is returned when
            ' return_script is True.
            Me.code()
            ' Only on a network archive does the UPDATE also set ultima_sincronizzazione to the
            ' current time. On a local archive that column is left untouched.
            more = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim StrSQL As String
        StrSQL = "UPDATE " & TableName & " set "
        StrSQL += "codice = " & ValidateData.SQLGuid(codice)
        StrSQL += ",id = " & ValidateData.SQLGuid(id)
        StrSQL += ",testo = " & ValidateData.SQLString(testo)
        StrSQL += ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data)
        StrSQL += ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico)
        StrSQL += ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data)
        StrSQL += ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico)
        StrSQL += ",token_postazione = ''" & more & " WHERE rowguid = '{" & rowguid.ToString & "}'"

        If return_script Then
            If DB.Archivio_Rete <> "" Then Me.decode()
            Return StrSQL & ";"
        Else
            rc = DB.ExecCommand(StrSQL)
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            ' The log line uses aggiornamento_data as its time and runs whatever rc the UPDATE
            ' returned.
            log_line.scrivi_log(aggiornamento_data, TableName, rowguid, StrSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
            Return rc
        End If
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim StrSQL As String = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Me.Read(StrSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' When several rows share the id, Read loads only the first row of the view.
    ''' </summary>
    Public Function ReadById(ByVal _id As Guid, ByRef DB As SQL) As String
        Dim StrSQL As String = "SELECT * FROM " & TableName & " WHERE id = '{" & _id.ToString & "}'"
        rc = Me.Read(StrSQL, DB)
        Return rc
    End Function
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        ' Fills the loggable argument of the three-argument overload with True for callers that go
        ' through INetRecord.
        Return Me.Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' The stamps set here are not written to seltaren_testi, which loses the row. They only feed
    ''' the seltaren_cancellazioni record below.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, tipo_canc As String, Optional loggable As Boolean = True) As String

        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim StrSQL As String = "DELETE FROM " & TableName & "  WHERE rowguid = '{" & rowguid.ToString() & "}'"
        rc = DB.ExecCommand(StrSQL)
        ' The DELETE is logged before its rc is checked, so failed deletions are logged too.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, StrSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then Return rc
        ' The deletion is recorded in seltaren_cancellazioni only after the DELETE succeeded. It uses
        ' the time and user stamped above, and the returned rc comes from this insert.
        StrSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico) & "," & ValidateData.SQLString(tipo_canc) & ")"
        rc = DB.ExecCommand(StrSQL)
        Return rc
    End Function
    ''' <summary>
    ''' Returns the rc from getView unchanged when it is not "OK", "NF" for an empty view, and
    ''' otherwise the result of loading row 0.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            If Dw.Count > 0 Then
                rc = Me.Load_Record(Dw, DB)
            Else
                rc = "NF"
            End If
            Return rc
        End If
    End Function
    'carica il primo record della collezione
    Public Function Load_Record(Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        ' riga chooses the row of the view; the Count check guards only against an empty view, not
        ' against riga being past its end.
        If Dw.Count > 0 Then
            Me.rowguid = Dw.Item(riga)("rowguid")
            ' A NULL id or codice keeps the field's current value, for example Guid.Empty on a
            ' fresh object, instead of failing the conversion.
            If Not IsDBNull(Dw.Item(riga)("id")) Then Me.id = Dw.Item(riga)("id")
            If Not IsDBNull(Dw.Item(riga)("codice")) Then Me.codice = Dw.Item(riga)("codice")
            Me.testo = Dw.getStringValue(riga, "testo")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Decoding here mirrors the encoding done by UpdateNet on a network archive; on a
            ' local archive testo is stored and read as plain text.
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    Public Function clone() As Object Implements INetRecord.clone
        ' Shallow copy: mySec is shared with the original, and value fields and strings are
        ' copied.
        Return Me.MemberwiseClone
    End Function
    ''' <summary>
    ''' Interface entry point; runs InsertNet with logging on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function
    ''' <summary>
    ''' Interface entry point; always runs the UPDATE (return_script False) with logging on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
End Class

''' <summary>
''' Holds one row of the seltaren_piano_terapeutico table and moves it between memory and the
''' database through SQL text built by string concatenation. A new record gets a fresh rowguid and
''' placeholder values. Insert writes a stub row with the rowguid and insertion stamp, then calls
''' Update, which stamps the current user and time and hands off to UpdateNet to write every column.
''' When DB.Archivio_Rete is non-empty, the six text fields pass through the shared Security
''' instance with code() before writing and with decode() after writing or loading. Delete removes
''' the row and records it in seltaren_cancellazioni, while ReadByGuid and Load_Record fill the
''' fields from a myDataView row. The rc property carries the last status string ("OK", "NF" or
''' whatever DB.ExecCommand returned) and is excluded from XML serialization.
''' </summary>
Public Class Record_Piano_Terapeutico
    Inherits SerializableData
    Implements INetRecord
    Public Const TableName As String = "seltaren_piano_terapeutico"
    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property codice As Guid
    Public Property descrizione As String
    Public Property scadenza As Date
    Public Property codice_prodotto As String
    Public Property prodotto As String
    Public Property codice_principio_attivo As String
    Public Property principio_attivo As String
    Public Property dosaggio As String
    Public Property avviso_scadenza As String
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    <System.Xml.Serialization.XmlIgnore>
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' One Security instance per record; clone() copies the reference, so a copy and its original
    ''' share it.
    ''' </summary>
    Private mySec As New Security
    ''' <summary>
    ''' Replaces each of the six free-text fields in place with mySec.code's result; the Guid, date
    ''' and audit fields are left as they are. Calling it twice without decode in between would
    ''' apply the transformation twice, so UpdateNet pairs each call with decode().
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        dosaggio = mySec.code(dosaggio, False)
        descrizione = mySec.code(descrizione, False)
        codice_prodotto = mySec.code(codice_prodotto, False)
        prodotto = mySec.code(prodotto, False)
        codice_principio_attivo = mySec.code(codice_principio_attivo, False)
        principio_attivo = mySec.code(principio_attivo, False)
    End Sub
    ''' <summary>
    ''' Mirror of code() over the same six fields; Load_Record and UpdateNet call it only when
    ''' DB.Archivio_Rete is non-empty.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        dosaggio = mySec.decode(dosaggio, False)
        descrizione = mySec.decode(descrizione, False)
        codice_prodotto = mySec.decode(codice_prodotto, False)
        prodotto = mySec.decode(prodotto, False)
        codice_principio_attivo = mySec.decode(codice_principio_attivo, False)
        principio_attivo = mySec.decode(principio_attivo, False)
    End Sub
    ''' <summary>
    ''' Every string starts non-null, and rc starts as "NF" until a read or write sets it.
    ''' </summary>
    Public Sub New()
        rowguid = Guid.NewGuid
        descrizione = ""
        codice_prodotto = ""
        prodotto = ""
        dosaggio = ""
        codice_principio_attivo = ""
        principio_attivo = ""
        ' Assigned from a string literal through implicit String-to-Date conversion;
        ' ultima_sincronizzazione gets the same placeholder.
        scadenza = "01/01/1800"
        avviso_scadenza = "S"
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub
    ''' <summary>
    ''' Two-step write: the INSERT only creates the row keyed by rowguid, then Update fills all
    ''' other columns. If the INSERT fails, its status is returned and nothing is logged; otherwise
    ''' the logged and returned rc is Update's result, not the INSERT's.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        ' An author already set by the caller is kept; only an empty one is replaced with
        ' DB.CodiceFiscaleUtente.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim strSQL As String
        strSQL = "INSERT seltaren_piano_terapeutico (rowguid,inserimento_data,inserimento_medico) VALUES(" & "'{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = Update(DB, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Same as Insert, but inserimento_medico, aggiornamento_data and aggiornamento_medico are
    ''' written exactly as held, with no restamping.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        Dim strSQL As String
        strSQL = "INSERT seltaren_piano_terapeutico (rowguid,inserimento_data,inserimento_medico) VALUES(" & "'{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB, False, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Stamps the current time and user, then delegates with return_script False so the statement
    ''' is executed; loggable is passed through.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' With return_script True, the UPDATE text is returned with a trailing semicolon and not
    ''' executed; otherwise it runs and rc holds the result.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False, Optional loggable As Boolean = True) As String
        Dim strUSync As String = ""
        ' When DB.Archivio_Rete is non-empty, the text fields are encoded before being
        ' concatenated and ultima_sincronizzazione is set to now; otherwise that column is left
        ' untouched.
        If DB.Archivio_Rete <> "" Then
            code()
            strUSync = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim strSQL As String
        ' Every column except rowguid is rewritten, and token_postazione is always set to an empty
        ' string. The WHERE clause wraps the Guid in braces, as the INSERT does, so the row must
        ' already exist or the statement changes nothing.
        strSQL = "UPDATE seltaren_piano_terapeutico set codice = " & ValidateData.SQLGuid(codice) & ",descrizione = " & ValidateData.SQLString(descrizione, 0, True) & ",codice_prodotto = " & ValidateData.SQLString(codice_prodotto, 0, True) & ",prodotto = " & ValidateData.SQLString(prodotto, 0, True) & ",codice_principio_attivo = " & ValidateData.SQLString(codice_principio_attivo, 0, True) & ",principio_attivo = " & ValidateData.SQLString(principio_attivo, 0, True) & ",dosaggio = " & ValidateData.SQLString(dosaggio, 0, True) & ",scadenza = " & ValidateData.SQLDateTime(scadenza) & ",avviso_scadenza = " & ValidateData.SQLString(avviso_scadenza, 0, True) & ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & ",token_postazione = ''" & strUSync & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' decode() runs on both branches before returning, so the in-memory fields pass through
        ' decode whether or not the command succeeded.
        If return_script = True Then
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return strSQL & ";"
        Else
            rc = DB.ExecCommand(strSQL)
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Interface overload that forwards with logging enabled; "AUT" is the default deletion type
    ''' stored in seltaren_cancellazioni.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' The deletion is logged before its result is checked. The seltaren_cancellazioni entry is
    ''' written only when the delete returned OK, and its result is the one returned.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, tipo_canc As String, Optional loggable As Boolean = True) As String

        ' These stamps are not written to the deleted row; they become the inserimento_data and
        ' inserimento_medico of the cancellation entry.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String

        strSQL = "DELETE FROM seltaren_piano_terapeutico  WHERE rowguid = " & "'{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then Return rc
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName, 0, True) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        Return rc

    End Function


    ''' <summary>
    ''' Returns "NF" when no row matches, or the getView status when that call fails; on "OK" every
    ''' field has been overwritten from the row, except that a NULL codice keeps its previous value.
    ''' </summary>
    Public Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_piano_terapeutico" & " WHERE rowguid = " & "'{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    Private Function Read(strSQL As String, ByRef DB As SQL) As String
        Dim Dataset As myDataView = Nothing
        rc = DB.getView(Dataset, strSQL, TableName)
        If rc <> "OK" Then Return rc
        ' Only row 0 is loaded, even if the view holds more than one row.
        If Dataset.Count > 0 Then
            rc = Load_Record(Dataset, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Reads row riga, which defaults to 0. A NULL codice leaves the current codice unchanged
    ''' rather than resetting it. rowguid is assigned directly from the cell, so that column must
    ''' not be NULL, because a DBNull cannot convert to Guid.
    ''' </summary>
    Public Function Load_Record(Dw As myDataView, ByRef DB As SQL, Optional riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = Dw(riga)("rowguid")
            If Not IsDBNull(Dw(riga)("codice")) Then codice = Dw(riga)("codice")
            descrizione = Dw.getStringValue(riga, "descrizione", True)
            codice_principio_attivo = Dw.getStringValue(riga, "codice_principio_attivo", True)
            principio_attivo = Dw.getStringValue(riga, "principio_attivo", True)
            codice_prodotto = Dw.getStringValue(riga, "codice_prodotto", True)
            prodotto = Dw.getStringValue(riga, "prodotto", True)
            dosaggio = Dw.getStringValue(riga, "dosaggio", True)
            scadenza = Dw.getDateTimeValue(riga, "scadenza")
            avviso_scadenza = Dw.getStringValue(riga, "avviso_scadenza", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' When DB.Archivio_Rete is non-empty, loaded text is decoded, so after Load_Record the
            ' fields hold the form that UpdateNet passes to code() before writing.
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Shallow copy: the Security instance is shared, and every other field is a value type or an
    ''' immutable string.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function
    ''' <summary>
    ''' Interface entry point that calls the overload with logging on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function
    ''' <summary>
    ''' Interface entry point that executes the UPDATE rather than returning its script, with
    ''' logging on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
End Class

''' <summary>
''' Record of the seltaren_certificati table. When DB.Archivio_Rete is not empty, nome and documento_rtf
''' are encrypted in place just before a write and decrypted after a read or a write, so callers
''' work with plain text.
''' </summary>
Public Class Record_Certificati
    Inherits SerializableData
    Implements INetRecord

#Region " Campi derivati dal Database "
    ''' <summary>
    ''' rowguid is the row's key: the INSERT writes it and every UPDATE, DELETE and ReadByGuid
    ''' matches on it, so it must stay the same between Insert and any later Update or Delete on the
    ''' same record.
    ''' </summary>
    Property rowguid As Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' The statements here do not treat codice as unique; ReadByCodice filters on it and loads only
    ''' the first row the view returns.
    ''' </summary>
    Property codice As Guid
    Property data As DateTime
    ''' <summary>
    ''' nome and documento_rtf hold plain text between calls and hold cipher text only inside
    ''' UpdateNet, between its call to code() and its call to decode().
    ''' </summary>
    Property nome As String
    Property documento_rtf As String
    Property versione As Integer
    Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
#End Region

#Region " Classe "
#Region " Dichiarazioni "
    'funzione per criptare/decriptare
    Dim mySec As New Security
    'Nome della Tabella
    Public Const TableName As String = "seltaren_certificati"
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    'codice di ritorno false=0 true <> 0
    <Xml.Serialization.XmlIgnore()>
    Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Encrypts nome and documento_rtf in place through mySec. UpdateNet calls it only when
    ''' DB.Archivio_Rete is not empty and always follows with decode(); calling code() again without
    ''' decode() would apply it a second time to text that is already encrypted.
    ''' </summary>
    Sub code() Implements INetRecord.code
        ' criptaggio dei dati sensibili
        nome = mySec.code(nome, False)
        documento_rtf = mySec.code(documento_rtf, False)
    End Sub
    ''' <summary>
    ''' Reverses code() on the same two fields, in place. Load_Record calls it after reading a row
    ''' and UpdateNet calls it after building or running its statement, each time only when
    ''' DB.Archivio_Rete is not empty.
    ''' </summary>
    Sub decode() Implements INetRecord.decode
        ' decriptaggio dei dati sensibili
        nome = mySec.decode(nome, False)
        documento_rtf = mySec.decode(documento_rtf, False)
    End Sub
#End Region
#Region " Inizializzazione "
    ''' <summary>
    ''' Gives every field a value so a new record can be written at once: a fresh rowguid, an empty
    ''' codice, empty strings and the current time for the dates.
    ''' </summary>
    Sub New()
        ' Initializzazione di record da seltaren_certificati
        'identificativo globale 
        rowguid = System.Guid.NewGuid()
        codice = Guid.Empty
        'data e ora 
        data = Now
        'libera stringa
        nome = ""
        'libera stringa
        documento_rtf = ""
        versione = 0
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' Only Load_Record copies the stored value into this property; UpdateNet writes the sync
        ' column from Now and never from this property.
        ultima_sincronizzazione = CDate("01/01/1800")
        ' "NF" stays the return code until a read or a write replaces it.
        rc = "NF"
    End Sub
#End Region

#Region " Archivio "
    ''' <summary>
    ''' Writes the row in two statements: a short INSERT with the key and the creation fields, then
    ''' Update for every other column. If Update fails, the row stays in the table holding only
    ''' those three columns.
    ''' </summary>
    Function Insert(ByRef DB As SQL, ByVal dimensione As String, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la insert  nella tabella seltaren_certificati
        ' Ritorna il codice di errore
        ' --------------------------------------------------------
        Dim stm As String

        ' Val reads the leading number in dimensione: with "20000", a 25000-character document
        ' returns "TG" before any SQL runs. A value with no leading number gives 0, so any
        ' non-empty document is refused.
        If documento_rtf.Length > Val(dimensione) Then Return "TG"
        ' Only Insert fills a missing author with the current user; InsertNet writes
        ' inserimento_medico as it is.
        If inserimento_medico = "" Then inserimento_medico = DB.codicefiscaleutente
        stm = "INSERT seltaren_certificati "
        stm &= "(rowguid,inserimento_data,inserimento_medico) "
        stm &= "VALUES("
        stm &= "'{" & rowguid.ToString & "}'"
        stm &= "," & ValidateData.SqlDateTime(inserimento_data)
        stm &= "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(stm)
        If rc <> "OK" Then Return rc
        rc = Update(DB, dimensione, loggable)
        ' The insert is logged with the return code of Update, so an "OK" in this log line means
        ' both statements succeeded.
        log_line.scrivi_log(inserimento_data, TableName, rowguid, stm, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc

    End Function
    ''' <summary>
    ''' Same two-step insert as Insert, but it calls UpdateNet directly, so the author and both
    ''' aggiornamento fields are stored exactly as they are set on the record.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL, ByVal dimensione As String, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la insert  nella tabella seltaren_certificati
        ' Ritorna il codice di errore
        ' --------------------------------------------------------
        Dim stm As String

        If documento_rtf.Length > Val(dimensione) Then Return "TG"
        stm = "INSERT seltaren_certificati "
        stm &= "(rowguid,inserimento_data,inserimento_medico) "
        stm &= "VALUES("
        stm &= "'{" & rowguid.ToString & "}'"
        stm &= "," & ValidateData.SqlDateTime(inserimento_data)
        stm &= "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(stm)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB, dimensione, False, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, stm, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc

    End Function
    Function Update(ByRef DB As SQL, ByVal dimensione As String, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la update  nella tabella seltaren_certificati
        ' Ritorna il codice di errore
        ' ------------------------------------------------

        aggiornamento_data = Now
        ' Update stamps the current time and user, then writes through UpdateNet; callers that
        ' must keep the stored stamps use UpdateNet instead.
        aggiornamento_medico = DB.codicefiscaleutente
        rc = UpdateNet(DB, dimensione, False, loggable)
        Return rc

    End Function
    ''' <summary>
    ''' Builds one UPDATE that writes every column and clears token_postazione. With return_script
    ''' it returns the statement ending in ";" instead of running it, and nothing is logged.
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL, ByVal dimensione As String, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la update  nella tabella seltaren_certificati
        ' Ritorna il codice di errore
        ' ------------------------------------------------
        Dim stm As String

        Dim strMySync As String = ""
        ' The size check runs before code(), so the limit applies to the length of the plain text,
        ' not of the cipher text.
        If documento_rtf.Length > Val(dimensione) Then Return "TG"

        ' With a network archive, the two fields are encrypted and the sync time is set to Now in
        ' the same statement; without one, ultima_sincronizzazione is left out of the UPDATE.
        If DB.Archivio_Rete <> "" Then
            code()
            strMySync = ",ultima_sincronizzazione = " & ValidateData.SqlDateTime(Now)
        End If
        stm = "UPDATE seltaren_certificati set "
        stm &= "codice = " & ValidateData.SqlGuid(codice)
        stm &= ",data = " & ValidateData.SqlDateTime(data)
        stm &= ",nome = " & ValidateData.SQLString(nome)
        stm &= ",versione = " & ValidateData.SQLInteger(versione)
        stm &= ",documento_rtf = " & ValidateData.SQLString(documento_rtf)
        stm &= ",inserimento_data = " & ValidateData.SqlDateTime(inserimento_data)
        stm &= ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico)
        stm &= ",aggiornamento_data = " & ValidateData.SqlDateTime(aggiornamento_data)
        stm &= ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico)
        stm &= ",token_postazione = ''" & strMySync
        stm &= " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script = True Then
            ' Decrypts before returning, so the caller's object holds plain text again even though
            ' the returned script carries the cipher text.
            If DB.Archivio_Rete <> "" Then decode()
            Return stm & ";"
        End If
        rc = DB.ExecCommand(stm)
        ' Decrypts whatever ExecCommand returned, so the record is back to plain text even after a
        ' failed write; the statement passed to the log still holds the encrypted values.
        If DB.Archivio_Rete <> "" Then decode()
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, stm, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc

    End Function
    Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' Deletes the row and, only if that succeeds, records the deletion in seltaren_cancellazioni with
    ''' the table name, guid, time, user and tipo_canc. The DELETE is logged even when it fails. The
    ''' returned code is that of the second statement.
    ''' </summary>
    Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la delete  nella tabella seltaren_certificati
        ' Ritorna il codice di errore
        ' ------------------------------------------------
        Dim stm As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.codicefiscaleutente

        ' Sets the aggiornamento stamps first because the row written to seltaren_cancellazioni
        ' takes its time and user from them.
        stm = "DELETE FROM seltaren_certificati " & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(stm)
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, stm, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then Return rc
        stm = "INSERT seltaren_cancellazioni "
        stm &= "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) "
        stm &= "VALUES("
        stm &= ValidateData.SQLString(TableName)
        stm &= "," & ValidateData.SqlGuid(rowguid)
        stm &= "," & ValidateData.SqlDateTime(aggiornamento_data)
        stm &= "," & ValidateData.SQLString(aggiornamento_medico)
        stm &= "," & ValidateData.SQLString(tipo_canc) & ")"
        rc = DB.ExecCommand(stm)
        Return rc

    End Function
#End Region

#Region " Read "
    Function ReadByCodice(ByVal _codice As Guid, ByRef DB As SQL) As String
        ' --------------------------------------------------------
        ' Esegue la select  nella tabella seltaren_certificati
        ' per Codice
        ' Ritorna il codice di errore
        '---------------------------------------------------------
        Dim strSQL As String

        ' The guid is written between braces inside quotes, the same form the INSERT uses for
        ' rowguid.
        strSQL = "SELECT * FROM seltaren_certificati WHERE codice = '{" & _codice.ToString & "}'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function
    Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        ' --------------------------------------------------------
        ' Esegue la select  nella tabella seltaren_certificati
        ' per Identificativo
        ' Ritorna il codice di errore
        '---------------------------------------------------------
        Dim strSQL As String

        strSQL = "SELECT * FROM seltaren_certificati WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Runs any SELECT it is given and loads only row 0. It returns the code from getView when the
    ''' query fails, or "NF" when no row comes back.
    ''' </summary>
    Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        ' --------------------------------------------------------
        ' Esegue la select  nella tabella seltaren_certificati
        ' secondo la query impostata
        '---------------------------------------------------------
        Dim Dw As myDataView = Nothing

        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then Return rc
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' riga picks the row to load and must be below Dw.Count; Read always passes 0.
    ''' </summary>
    Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        ' --------------------------------------------------------
        ' Carica dal DataSet il record di seltaren_certificati
        '---------------------------------------------------------
        If Dw.Count > 0 Then
            ' rowguid is read straight from the column and is not checked for null.
            rowguid = Dw(riga)("rowguid")
            ' A null codice leaves the current value in place, which is Guid.Empty on a freshly
            ' built record.
            If Not IsDBNull(Dw(riga)("codice")) Then codice = Dw(riga)("codice")
            documento_rtf = Dw.getStringValue(riga, "documento_rtf")
            versione = Dw.getIntegerValue(riga, "versione")
            data = Dw.getDateTimeValue(riga, "data")
            nome = Dw.getStringValue(riga, "nome")
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Stored values are decrypted only when a network archive is set, matching the
            ' condition under which UpdateNet encrypted them.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    Function clone() As Object Implements INetRecord.clone
        ' MemberwiseClone makes a shallow copy, so the clone shares the same mySec instance;
        ' because strings are immutable, giving a field of the clone a new value leaves the
        ' original unchanged.
        Return MemberwiseClone()
    End Function

#End Region

#End Region

    Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        ' Uses obj_Parametri.Dimensione_Documenti as the size limit, so calls made through
        ' INetRecord can also return "TG".
        Return InsertNet(DB, obj_Parametri.Dimensione_Documenti)
    End Function

    Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        ' Like InsertNet above, it takes the size limit from obj_Parametri and leaves loggable at
        ' its default of True.
        Return UpdateNet(DB, obj_Parametri.Dimensione_Documenti)
    End Function

End Class

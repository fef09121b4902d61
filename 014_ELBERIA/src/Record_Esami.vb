' Maps one prescription row of the seltaren_esami table to an object and back, building SQL text
' by concatenation through the ValidateData helpers and running it through the SQL object. Insert
' and InsertNet write a skeleton row holding only rowguid and the insertion fields, then call
' Update or UpdateNet to fill every other column, so a new record needs both statements to
' succeed. When DB.Archivio_Rete is not empty, selected string fields go through Security.code
' before being written and back through decode after writing or loading, so the object ends up
' holding plain values. Most methods store their outcome in rc, where "OK" is success and "NF"
' means no row. Deleting a whole prescription removes its detail rows first, then the header row,
' and records the deletion in seltaren_cancellazioni.
Imports nuovaPrescrizione
Public Class Record_Esami
    Inherits ELBERIA.SerializableData
    Implements INetRecord

    ''' <summary>
    ''' Primary key used in every WHERE clause; the constructor assigns a fresh Guid, so a new
    ''' object can be inserted without setting it.
    ''' </summary>
    Public Property rowguid As Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Used as the patient key: listaRicettePrescritteNelGiorno filters on it, and Load_Record
    ''' passes it to the statistical category lookup.
    ''' </summary>
    Public Property codice As Guid
    Public Property sessione As Guid
    Public Property data As Date
    ''' <summary>
    ''' listaRicettePrescritteNelGiorno filters on this column, splitting "LA" from every other
    ''' value.
    ''' </summary>
    Public Property tipo As String
    'di regole i singoli esami avranno tutti la stessa esenzione
    '    quindi non convegno spostare nel record_esami_dettaglo. Questo vale solo
    '    se il campo Tipo=B (Branca)
    Public Property esenzione_numero As String
    ''' <summary>
    ''' Like esenzione_numero, the other exemption fields, codice_icd, nota_prescrizione and
    ''' quesito_diagnostico are among the fields encoded and decoded by code/decode.
    ''' </summary>
    Public Property esenzione_patologia As String
    Public Property esenzione_reddito As String
    Public Property esenzione_invalidita As String
    Public Property flag_reddito As String 'N =non dovuto, altri caratteri devono essere previsto un fogli excel che li spiega
    Public Property flag_altre As String 'N =non dovuto, altri caratteri devono essere previsto un fogli excel che li spiega
    Public Property ricettario As String 'S = Regionale, verificare tabella codifiche che tipo di prescrizioni possono utilizzarlo e quali valori puù assumere
    Public Property suggerita As String 'S = Prescrizione Suggerita
    Public Property codice_icd As String
    Public Property nota_prescrizione As String
    Public Property quesito_diagnostico As String
    Public Property priorita As String 'standard B, PI, U, P..verificare tabella codifiche
    Public Property id_siss As String 'non più ID sole, non è stato confermato che il sisterema della regione lo lascia usare ma sconsigliano di usarlo. Pertanto questo id non verrà più utilizzato
    Public Property a_domicilio As String
    ''' <summary>
    ''' Lookup key for ReadByUIDSole.
    ''' </summary>
    Public Property codice_prescrizione_sole As String
    Public Property codice_referto_sole As String
    Public Property pdf_sole As String
    Public Property stato As String 'BO (bozza), PR (prenotata), OK (refertata), IT (in carico presso il laboratorio/ospedale)

    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    ''' <summary>
    ''' Not refreshed by UpdateNet: that method writes Now to the column only on a network archive,
    ''' while this property changes only when the row is loaded again.
    ''' </summary>
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    Public Property id_sogei As String
    Public Property estremi_1 As String
    Public Property estremi_2 As String
    Public Property stato_sogei As String
    ''' <summary>
    ''' Stored compressed through SQLZippedBase64string and expanded again by
    ''' UnzippedBase64StringValue in Load_Record.
    ''' </summary>
    Public Property token_sogei As String
    Public Property IUD As String
    Public Property oscuramentoDati As String
    ''' <summary>
    ''' Load_Record sets this to Nothing when both code and description are empty; code, decode and
    ''' UpdateNet all allow for Nothing.
    ''' </summary>
    Public Property oscuramentoDatiMotivo As genericCode
    ''' <summary>
    ''' Although marked obsolete, it is still written by UpdateNet and read by Load_Record.
    ''' </summary>
    <Obsolete("Mantenuta solo per compatibilità con le versioni precedenti, utilizzare le proprietà tipo_accesso presenti in record_esami_dettaglio")>
    Public Property tipo_accesso As String


    ''' <summary>
    ''' Must never be Nothing: UpdateNet and Load_Record dereference it and its attributi without
    ''' checks, which is why the constructor creates one.
    ''' </summary>
    Public Property categoria_statistica As Record_Categorie_Statistiche

    Public Const TableName As String = "seltaren_esami"
    ''' <summary>
    ''' Exposes the same constant to the INetRecord interface.
    ''' </summary>
    Private ReadOnly Property MyTableName As String = TableName Implements INetRecord.TableName

    ''' <summary>
    ''' Status of the last operation; left out of XML serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Created in the constructor; code and decode depend on it. clone copies the reference, so
    ''' clones share this instance.
    ''' </summary>
    Private mySec As Security
    ''' <summary>
    ''' Encodes fields in place. Between this call and the matching decode the object holds encoded
    ''' values, so anything reading the fields in between sees the encoded form.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        Me.esenzione_numero = mySec.code(Me.esenzione_numero, False)
        Me.esenzione_patologia = mySec.code(Me.esenzione_patologia, False)
        Me.esenzione_reddito = mySec.code(Me.esenzione_reddito, False)
        Me.esenzione_invalidita = mySec.code(Me.esenzione_invalidita, False)
        Me.codice_icd = mySec.code(Me.codice_icd, False)
        Me.nota_prescrizione = mySec.code(Me.nota_prescrizione, False)
        Me.quesito_diagnostico = mySec.code(Me.quesito_diagnostico, False)
        If Not Me.oscuramentoDatiMotivo Is Nothing Then
            Me.oscuramentoDatiMotivo.descrizione = mySec.code(Me.oscuramentoDatiMotivo.descrizione, False)
            Me.oscuramentoDatiMotivo.codice = mySec.code(Me.oscuramentoDatiMotivo.codice, False)
        End If
    End Sub
    ''' <summary>
    ''' Reverses code on the same fields. Load_Record calls it after reading a network-archive row,
    ''' and UpdateNet calls it after building its statement.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        Me.esenzione_numero = mySec.decode(Me.esenzione_numero, False)
        Me.esenzione_patologia = mySec.decode(Me.esenzione_patologia, False)
        Me.esenzione_reddito = mySec.decode(Me.esenzione_reddito, False)
        Me.esenzione_invalidita = mySec.decode(Me.esenzione_invalidita, False)
        Me.codice_icd = mySec.decode(Me.codice_icd, False)
        Me.nota_prescrizione = mySec.decode(Me.nota_prescrizione, False)
        Me.quesito_diagnostico = mySec.decode(Me.quesito_diagnostico, False)
        If Not Me.oscuramentoDatiMotivo Is Nothing Then
            Me.oscuramentoDatiMotivo.descrizione = mySec.decode(Me.oscuramentoDatiMotivo.descrizione, False)
            Me.oscuramentoDatiMotivo.codice = mySec.decode(Me.oscuramentoDatiMotivo.codice, False)
        End If
    End Sub

    ''' <summary>
    ''' Defaults: flags and a_domicilio "N", ricettario "S", priorita "B", rc "NF" until a load or
    ''' save succeeds. id_sogei, estremi_1/2, stato_sogei, token_sogei and oscuramentoDatiMotivo are
    ''' left Nothing.
    ''' </summary>
    Public Sub New()
        Me.mySec = New Security
        Me.rowguid = Guid.NewGuid
        Me.codice = Guid.Empty
        Me.sessione = Guid.Empty
        Me.data = Now
        Me.tipo = ""
        Me.id_siss = ""
        Me.esenzione_numero = ""
        Me.esenzione_patologia = ""
        Me.esenzione_reddito = ""
        Me.esenzione_invalidita = ""
        Me.flag_reddito = "N"
        Me.flag_altre = "N"
        Me.a_domicilio = "N"
        Me.ricettario = "S"
        Me.nota_prescrizione = ""
        Me.quesito_diagnostico = ""
        Me.codice_icd = ""
        Me.suggerita = "N"
        Me.priorita = "B"
        Me.inserimento_medico = ""
        Me.aggiornamento_medico = ""
        Me.inserimento_data = Now
        Me.aggiornamento_data = Now
        Me.codice_prescrizione_sole = ""
        Me.codice_referto_sole = ""
        Me.pdf_sole = "N"
        Me.stato = ""
        Me.oscuramentoDati = "N"
        Me.IUD = ""
        ' A far-past default, so a new record carries no real synchronization time.
        Me.ultima_sincronizzazione = "01/01/1800"
        Me.rc = "NF"
        Me.tipo_accesso = ""
        Me.categoria_statistica = New Record_Categorie_Statistiche
    End Sub

    ''' <summary>
    ''' Fills inserimento_medico from the current user only when it is empty. Inserts the key row,
    ''' then Update stamps the update fields and writes all columns. If the INSERT fails, its rc is
    ''' returned and nothing is logged.
    ''' </summary>
    Public Overloads Function Insert(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim strSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & ")"
        Me.rc = DB.ExecCommand(strSQL)
        If Me.rc <> "OK" Then
            Return Me.rc
        Else
            Me.rc = Update(DB, loggable)
            ' The log entry holds the INSERT text but the rc of the follow-up update, so a failed
            ' update is recorded against the insert.
            log_line.scrivi_log(Me.inserimento_data, TableName, Me.rowguid, strSQL, Me.rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return Me.rc
        End If
    End Function
    ''' <summary>
    ''' Unlike Insert, keeps inserimento_medico as given and calls UpdateNet directly, so
    ''' aggiornamento_data and aggiornamento_medico are written exactly as held on the object.
    ''' </summary>
    Public Overloads Function InsertNet(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        Dim strSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & ")"
        Me.rc = DB.ExecCommand(strSQL)
        If Me.rc <> "OK" Then
            Return Me.rc
        Else
            Me.rc = UpdateNet(DB, , loggable)
            log_line.scrivi_log(Me.inserimento_data, TableName, Me.rowguid, strSQL, Me.rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return Me.rc
        End If
    End Function
    ''' <summary>
    ''' Only builds the statement, ending in ";" and CRLF so several can be joined into one script.
    ''' It does not execute it, change rc or call code(), so values go in as held. Columns outside
    ''' this list (id_sogei, estremi, token_sogei, oscuramento, categoria, IUD, tipo_accesso,
    ''' ultima_sincronizzazione) are not set.
    ''' </summary>
    Public Function InsertNetImport() As String
        Dim strSQL As String = ""
        strSQL = "INSERT " & TableName & " (rowguid,codice,sessione,data,tipo,id_siss,codice_prescrizione_sole,codice_referto_sole,pdf_sole,stato,esenzione_numero,esenzione_patologia,esenzione_reddito,esenzione_invalidita,flag_reddito,flag_altre,a_domicilio,ricettario,nota_prescrizione,quesito_diagnostico,codice_icd,suggerita,priorita,inserimento_data,inserimento_medico,aggiornamento_data,aggiornamento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLGuid(Me.codice) & "," & ValidateData.SQLGuid(Me.sessione) & "," & ValidateData.SQLDateTime(Me.data) & "," & ValidateData.SQLString(Me.tipo, 0, True) & "," & ValidateData.SQLString(Me.id_siss, 0, True) & "," & ValidateData.SQLString(Me.codice_prescrizione_sole, 0, True) & "," & ValidateData.SQLString(Me.codice_referto_sole, 0, True) & "," & ValidateData.SQLString(Me.pdf_sole, 0, True) & "," & ValidateData.SQLString(Me.stato, 0, True) & "," & ValidateData.SQLString(Me.esenzione_numero, 0, True) & "," & ValidateData.SQLString(Me.esenzione_patologia, 0, True) & "," & ValidateData.SQLString(Me.esenzione_reddito, 0, True) & "," & ValidateData.SQLString(Me.esenzione_invalidita, 0, True) & "," & ValidateData.SQLString(Me.flag_reddito, 0, True) & "," & ValidateData.SQLString(Me.flag_altre, 0, True) & "," & ValidateData.SQLString(Me.a_domicilio, 0, True) & "," & ValidateData.SQLString(Me.ricettario, 0, True) & "," & ValidateData.SQLString(Me.nota_prescrizione, 0, True) & "," & ValidateData.SQLString(Me.quesito_diagnostico, 0, True) & "," & ValidateData.SQLString(Me.codice_icd, 0, True) & "," & ValidateData.SQLString(Me.suggerita, 0, True) & "," & ValidateData.SQLString(Me.priorita, 0, True) & "," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & "," & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & ");" & vbCrLf
        Return strSQL
    End Function
    ''' <summary>
    ''' Stamps the current time and user as the last update, then delegates to UpdateNet, which
    ''' executes and logs.
    ''' </summary>
    Public Overloads Function Update(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Me.rc = UpdateNet(DB, , loggable)
        Return Me.rc
    End Function
    ''' <summary>
    ''' Rewrites every column of the row matched by rowguid from the current values. With
    ''' return_script True it returns the statement plus ";" without executing or logging; otherwise
    ''' it executes it, logs it and returns the result.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional loggable As Boolean = True) As String
        '-----------------------------------------------------------------------------------------
        '
        'Funzione che effettua l'aggiornamento del record
        '
        '   DB =  gestore del database (contiene i parametri di collegamento)
        '
        Dim strSQL As String = ""
        Dim condizione_sync As String = ""
        ' On a network archive, fields are encoded before the string is built, and the sync column
        ' is set to the current time.
        If DB.Archivio_Rete <> "" Then
            Me.code()
            condizione_sync = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        ' Falls back to an empty genericCode when no reason is set, so both reason columns are
        ' written from its values instead of failing on Nothing.
        Dim gc As genericCode = If(Me.oscuramentoDatiMotivo, New genericCode)
        ' token_postazione is always cleared. condizione_sync is placed right after it and brings
        ' its own leading comma, so an empty value leaves the list well formed.
        strSQL = "UPDATE " & TableName & " set " & "codice = " & ValidateData.SQLGuid(Me.codice) & "," & "sessione = " & ValidateData.SQLGuid(Me.sessione) & "," & "data = " & ValidateData.SQLDateTime(Me.data) & "," & "tipo = " & ValidateData.SQLString(Me.tipo, 0, True) & "," & "id_siss = " & ValidateData.SQLString(Me.id_siss, 0, True) & "," & "codice_prescrizione_sole = " & ValidateData.SQLString(Me.codice_prescrizione_sole, 0, True) & "," & "codice_referto_sole = " & ValidateData.SQLString(Me.codice_referto_sole, 0, True) & "," & "pdf_sole = " & ValidateData.SQLString(Me.pdf_sole, 0, True) & "," & "stato = " & ValidateData.SQLString(Me.stato, 0, True) & "," & "esenzione_numero = " & ValidateData.SQLString(Me.esenzione_numero, 0, True) & "," & "esenzione_patologia = " & ValidateData.SQLString(Me.esenzione_patologia, 0, True) & "," & "esenzione_reddito = " & ValidateData.SQLString(Me.esenzione_reddito, 0, True) & "," & "esenzione_invalidita = " & ValidateData.SQLString(Me.esenzione_invalidita, 0, True) & "," & "flag_reddito = " & ValidateData.SQLString(Me.flag_reddito, 0, True) & "," & "flag_altre = " & ValidateData.SQLString(Me.flag_altre, 0, True) & "," & "a_domicilio = " & ValidateData.SQLString(Me.a_domicilio, 0, True) & "," & "ricettario = " & ValidateData.SQLString(Me.ricettario, 0, True) & "," & "nota_prescrizione = " & ValidateData.SQLString(Me.nota_prescrizione, 0, True) & "," & "quesito_diagnostico = " & ValidateData.SQLString(Me.quesito_diagnostico, 0, True) & "," & "codice_icd = " & ValidateData.SQLString(Me.codice_icd, 0, True) & "," & "suggerita = " & ValidateData.SQLString(Me.suggerita, 0, True) & "," & "priorita = " & ValidateData.SQLString(Me.priorita, 0, True) & "," & "id_sogei = " & ValidateData.SQLString(Me.id_sogei, 0, True) & "," & "estremi_1 = " & ValidateData.SQLString(Me.estremi_1, 0, True) & "," & "estremi_2 = " & ValidateData.SQLString(Me.estremi_2, 0, True) & "," & "stato_sogei = " & ValidateData.SQLString(Me.stato_sogei, 0, True) & "," & "token_sogei = " & ValidateData.SQLZippedBase64string(Me.token_sogei) & "," & "oscuramentoDati = " & ValidateData.SQLString(Me.oscuramentoDati, 0, True) & "," & "oscuramentoDatiMotivo = " & ValidateData.SQLString(gc.descrizione, 0, True) & "," & "oscuramentoDatiMotivoCodice = " & ValidateData.SQLString(gc.codice, 0, True) & "," & "categoria_statistica = " & ValidateData.SQLString(Me.categoria_statistica.descrizione_categoria, 0, True) & "," & "categoria_statistica_codice = " & ValidateData.SQLString(Me.categoria_statistica.codice_categoria, 0, True) & "," & "categoria_statistica_attributi = " & ValidateData.SQLString(Me.categoria_statistica.attributi.attributi_xml, 0, True) & "," & "inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & "," & "inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico, 0, True) & "," & "aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & "aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," & "token_postazione = ''" & condizione_sync & "," & "IUD = " & ValidateData.SQLString(Me.IUD, 0, True) & "," & "tipo_accesso = " & ValidateData.SQLString(Me.tipo_accesso, 0, True) & " WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        If return_script Then
            If DB.Archivio_Rete <> "" Then
                ' Decoding in both branches returns the object to plain values whether or not the
                ' statement is run.
                Me.decode()
            End If
            Return strSQL & ";"
        Else
            Me.rc = DB.ExecCommand(strSQL)
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If

            ' The log entry is timestamped with aggiornamento_data and written whatever rc is.
            log_line.scrivi_log(Me.aggiornamento_data, TableName, Me.rowguid, strSQL, Me.rc, loggable, GB.log_updates, GB.log_updates_file, DB)
            Return Me.rc
        End If
    End Function
    ''' <summary>
    ''' Interface form: forwards to the overload below with logging on; tipo_canc defaults to "AUT".
    ''' </summary>
    Public Overloads Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' The log line is written whatever the DELETE returned. Only after OK does a row go into
    ''' seltaren_cancellazioni carrying tipo_canc and the current user, and the method returns the rc of
    ''' that insert.
    ''' </summary>
    Public Overloads Function Delete(ByRef DB As SQL, tipo_canc As String, Optional loggable As Boolean = True) As String
        ' These stamps change only the in-memory object, since the row is being removed; they
        ' supply the time and user for the log and the seltaren_cancellazioni row.
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM " & TableName & "  WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        Me.rc = DB.ExecCommand(strSQL)
        log_line.scrivi_log(Me.aggiornamento_data, TableName, Me.rowguid, strSQL, Me.rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If (Me.rc <> "OK") Then
            Return Me.rc
        Else
            strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName, 0, True) & "," & ValidateData.SQLGuid(Me.rowguid) & "," & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
            Me.rc = DB.ExecCommand(strSQL)

            Return Me.rc
        End If
    End Function
    ''' <summary>
    ''' Deletes every detail row of this prescription. A failing detail row is logged and the loop
    ''' goes on with the rest, but then the header row is kept and a KO string is returned, so the
    ''' details already deleted stay deleted.
    ''' </summary>
    Public Function DeletePrescrizione(ByRef DB As SQL, Optional tipo_canc As String = "AUT", Optional loggable As Boolean = True) As String
        Dim errore_esami As Boolean = False
        For Each esame As Record_Esami_Dettaglio In Record_Esami.listaEsamiAssociatiPrescrizione(Me.rowguid, DB).Values
            Me.rc = esame.Delete(DB, tipo_canc, loggable)
            If esame.rc <> "OK" Then
                ' rc here is Me.rc, which holds the result esame.Delete has just returned.
                LogApplicativo.Error(String.Format("Non è stato possibile cancellare da [seltaren_esami_dettaglio] il record con guid {0} associato alla prescrizione {1}", esame.rowguid, Me.rowguid) & vbCrLf & rc)
                errore_esami = True
            End If
        Next
        If errore_esami Then
            Return "KO - vedere log applicativo per i dettagli"
        End If
        ' Reached only when every detail row was deleted, or when there were none.
        Me.rc = Delete(DB, tipo_canc, loggable)
        Return Me.rc
    End Function
    ''' <summary>
    ''' Loads the row with this key into the object; returns "NF" if no row matches, or the database
    ''' error text.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        Me.rc = Me.Read(strSQL, DB)
        Return Me.rc
    End Function
    Public Function ReadByUIDSole(ByVal UID_SOLE As String, ByRef DB As SQL) As String
        ' Single quotes are doubled to keep the value inside the SQL literal: O'X becomes O''X.
        Dim strSQL As String = "SELECT * FROM " & TableName & " WHERE codice_prescrizione_sole = '" & Replace(UID_SOLE, "'", "''") & "'"
        Me.rc = Me.Read(strSQL, DB)
        Return Me.rc
    End Function
    ''' <summary>
    ''' Loads only the first returned row, because Load_Record's riga defaults to 0. Errors from
    ''' getView are returned unchanged.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim DwPaziente As myDataView = Nothing
        Me.rc = DB.getView(DwPaziente, strSQL, TableName)
        If Me.rc <> "OK" Then
            Return Me.rc
        Else
            If DwPaziente.Count > 0 Then
                rc = Load_Record(DwPaziente, DB)
                Return rc
            Else
                Me.rc = "NF"
                Return Me.rc
            End If
        End If
    End Function
    ''' <summary>
    ''' Fills the object from row riga of the view. sessione and codice keep their previous values
    ''' when the column is Null, so on a reused object old keys can remain.
    ''' </summary>
    Public Overloads Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = DirectCast(Dw(riga)("rowguid"), Guid)
            If Not IsDBNull(Dw(riga)("sessione")) Then
                Me.sessione = DirectCast(Dw(riga)("sessione"), Guid)
            End If
            If Not IsDBNull(Dw(riga)("codice")) Then
                Me.codice = DirectCast(Dw(riga)("codice"), Guid)
            End If
            Me.data = Dw.getDateTimeValue(riga, "data")
            Me.quesito_diagnostico = Dw.getStringValue(riga, "quesito_diagnostico", True)
            Me.nota_prescrizione = Dw.getStringValue(riga, "nota_prescrizione", True)
            Me.id_siss = Dw.getStringValue(riga, "id_siss", True)
            Me.codice_prescrizione_sole = Dw.getStringValue(riga, "codice_prescrizione_sole", True)
            Me.codice_referto_sole = Dw.getStringValue(riga, "codice_referto_sole", True)
            Me.pdf_sole = Dw.getStringValue(riga, "pdf_sole", True)
            Me.stato = Dw.getStringValue(riga, "stato", True)
            Me.esenzione_numero = Dw.getStringValue(riga, "esenzione_numero", True)
            Me.esenzione_reddito = Dw.getStringValue(riga, "esenzione_reddito", True)
            Me.esenzione_patologia = Dw.getStringValue(riga, "esenzione_patologia", True)
            Me.esenzione_invalidita = Dw.getStringValue(riga, "esenzione_invalidita", True)
            Me.flag_reddito = Dw.getStringValue(riga, "flag_reddito", True)
            Me.flag_altre = Dw.getStringValue(riga, "flag_altre", True)
            Me.a_domicilio = Dw.getStringValue(riga, "a_domicilio", True)
            Me.ricettario = Dw.getStringValue(riga, "ricettario", True)
            Me.codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            Me.suggerita = Dw.getStringValue(riga, "suggerita", True)
            Me.tipo = Dw.getStringValue(riga, "tipo", True)
            Me.priorita = Dw.getStringValue(riga, "priorita", True)
            Me.id_sogei = Dw.getStringValue(riga, "id_sogei", True)
            Me.estremi_1 = Dw.getStringValue(riga, "estremi_1", True)
            Me.estremi_2 = Dw.getStringValue(riga, "estremi_2", True)
            Me.stato_sogei = Dw.getStringValue(riga, "stato_sogei", True)
            Me.token_sogei = ValidateData.UnzippedBase64StringValue(Dw.getStringValue(riga, "token_sogei", True))
            Me.oscuramentoDati = Dw.getStringValue(riga, "oscuramentoDati", True)

            ' A reason with both parts empty becomes Nothing, so code and decode skip it and
            ' UpdateNet writes the values of a blank genericCode.
            Me.oscuramentoDatiMotivo = New genericCode(Dw.getStringValue(riga, "oscuramentoDatiMotivoCodice", True), Dw.getStringValue(riga, "oscuramentoDatiMotivo", True))
            If Me.oscuramentoDatiMotivo.codice = "" And Me.oscuramentoDatiMotivo.descrizione = "" Then
                Me.oscuramentoDatiMotivo = Nothing
            End If

            ' Whatever ReadByDescrizione loads, the next three lines overwrite description, code
            ' and attributes with the values stored on this row.
            Me.categoria_statistica.ReadByDescrizione(Dw.getStringValue(riga, "categoria_statistica", True), Me.codice, DB)
            Me.categoria_statistica.descrizione_categoria = Dw.getStringValue(riga, "categoria_statistica", True)
            Me.categoria_statistica.codice_categoria = Dw.getStringValue(riga, "categoria_statistica_codice", True)
            Me.categoria_statistica.attributi.attributi_xml = Dw.getStringValue(riga, "categoria_statistica_attributi", True)

            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            Me.IUD = Dw.getStringValue(riga, "IUD", True)
            Me.tipo_accesso = Dw.getStringValue(riga, "tipo_accesso", True)
            ' Decoding runs only after every field is read, so code on an unloaded field never
            ' runs.
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            Me.rc = "OK"
        Else
            Me.rc = "NF"
        End If
        Return Me.rc
    End Function
    ''' <summary>
    ''' Returns the detail rows of one prescription keyed by their rowguid; DeletePrescrizione
    ''' iterates its values.
    ''' </summary>
    Public Shared Function listaEsamiAssociatiPrescrizione(guid_prescrizione As Guid, ByRef DB As SQL) As Dictionary(Of Guid, Record_Esami_Dettaglio)
        Return Record_Esami_Dettaglio.getEsamiRicetta(guid_prescrizione, DB)
    End Function
    ''' <summary>
    ''' Day window from midnight to the next midnight: for a data at 15:30, a row at 23:59 of that
    ''' day is included and one at the following midnight is not. Empty tipo means no filter, "LA"
    ''' keeps only LA, and any other value keeps everything except LA, not just that value.
    ''' </summary>
    Public Shared Function listaRicettePrescritteNelGiorno(guid_paziente As Guid, data As Date, ByRef DB As SQL, Optional tipo As String = Nothing) As Dictionary(Of Guid, Record_Esami)
        Dim strSQL As String = "SELECT * FROM seltaren_esami WHERE codice = " & ValidateData.SQLGuid(guid_paziente) & " AND (data >= " & ValidateData.SQLDate(data.Date) & " AND data < " & ValidateData.SQLDate(data.Date.AddDays(1)) & ")"
        If Not String.IsNullOrEmpty(tipo) Then
            If tipo = "LA" Then
                strSQL = strSQL & " AND tipo = 'LA'"
            Else
                strSQL = strSQL & " AND tipo <> 'LA'"
            End If

        End If
        Dim dw As New myDataView
        DB.getView(dw, strSQL, Record_Esami.TableName)
        Dim d As New Dictionary(Of Guid, Record_Esami)
        Dim p As Record_Esami
        ' Each row gets its own new Record_Esami. Dictionary.Add throws ArgumentException if two
        ' rows share a rowguid.
        For n As Integer = 0 To dw.Table.Rows.Count - 1
            p = New Record_Esami
            p.Load_Record(dw, DB, n)
            d.Add(p.rowguid, p)
        Next
        Return d
    End Function
    ''' <summary>
    ''' MemberwiseClone is shallow: the clone shares mySec, oscuramentoDatiMotivo and
    ''' categoria_statistica with the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function


#Region "Blocco codice da non toccare"
    ''' <summary>
    ''' Interface form: the True goes to the loggable parameter, so inserts through the interface
    ''' are always logged.
    ''' </summary>
    Public Overloads Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB, True)
    End Function
    ''' <summary>
    ''' Interface form: executes the update and logs it, never returning a script.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False, True)
    End Function
#End Region

End Class

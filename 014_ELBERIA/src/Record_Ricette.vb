''' <summary>
''' Represents one row of seltaren_ricette and moves it to and from the database with SQL text built
''' by string concatenation. A new row is written in two steps: a short INSERT creates it with its
''' key and insert stamp, then UpdateNet writes every other column. When DB.Archivio_Rete is not
''' empty, the sensitive fields go through code() before the SQL text is built and through decode()
''' after reading, so the stored values are in coded form. DeletePrescrizione deletes the linked
''' seltaren_ricette_dettaglio rows before the header. Every operation reports its outcome as a
''' string in rc, where "OK" means success and "NF" means not found.
''' </summary>
Public Class Record_Ricette
    Inherits SerializableData
    Implements INetRecord

#Region " Tablename & Properties & Serialization "
    ''' <summary>
    ''' Table name used in every statement of this class and passed to the log writer as the table
    ''' name.
    ''' </summary>
    Public Const TableName As String = "seltaren_ricette"

    ''' <summary>
    ''' Primary key. Every UPDATE, DELETE and ReadByGuid matches on it, written as '{guid}'.
    ''' </summary>
    Public Property rowguid() As System.Guid Implements INetRecord.rowguid
    Public Property codice() As System.Guid
    Public Property sessione() As System.Guid
    Public Property data() As Date
    Public Property esenzione_numero() As String
    Public Property esenzione_numero_patologia() As String
    Public Property esenzione_numero_reddito() As String
    Public Property esenzione_numero_invalidita() As String
    Public Property esenzione_reddito() As String
    Public Property esenzione_altre() As String
    Public Property ricettario() As String
    Public Property suggerita() As String
    Public Property ripetibile() As String
    Public Property codice_icd() As String
    Public Property nota() As String
    Public Property id_siss() As String  'id della ricetta SISS assegnata dal sistema 
    Public Property codice_prescrizione_sole() As String
    Public Property inserimento_data() As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico() As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data() As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico() As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione() As Date Implements INetRecord.ultima_sincronizzazione
    Public Property oscuramentoDati() As String
    ''' <summary>
    ''' Can be Nothing. UpdateNet then writes a fresh genericCode in its place, and Load_Record sets
    ''' it back to Nothing when both the code and the description read back empty.
    ''' </summary>
    Public Property oscuramentoDatiMotivo() As nuovaPrescrizione.genericCode
    Public Property id_sogei() As String                'FSE
    Public Property estremi_1() As String
    Public Property estremi_2() As String
    Public Property stato_sogei() As String
    'Sezione per i token SOGEI dematerializzati FSE 
    Public Property token_sogei() As String

    Public Property IUD() As String

    ''' <summary>
    ''' Created with the record, so UpdateNet can read descrizione_categoria, codice_categoria and
    ''' attributi without a null check on the category itself.
    ''' </summary>
    Public Property categoria_statistica As New Record_Categorie_Statistiche
#End Region

#Region " Encode & Decode "
    ''' <summary>
    ''' Codes only the exemption numbers, codice_icd, nota, id_siss, codice_prescrizione_sole and
    ''' the obscuring reason. esenzione_reddito, esenzione_altre and the other fields are stored as
    ''' they are. It must be balanced by decode(), because it overwrites the properties in place.
    ''' </summary>
    Sub code() Implements INetRecord.code
        Me.esenzione_numero = mySec.code(Me.esenzione_numero, False)
        Me.esenzione_numero_patologia = mySec.code(Me.esenzione_numero_patologia, False)
        Me.esenzione_numero_reddito = mySec.code(Me.esenzione_numero_reddito, False)
        Me.esenzione_numero_invalidita = mySec.code(Me.esenzione_numero_invalidita, False)
        Me.codice_icd = mySec.code(Me.codice_icd, False)
        Me.nota = mySec.code(Me.nota, False)
        Me.id_siss = mySec.code(Me.id_siss, False)
        Me.codice_prescrizione_sole = mySec.code(Me.codice_prescrizione_sole, False)
        If oscuramentoDatiMotivo IsNot Nothing Then
            oscuramentoDatiMotivo.codice = mySec.code(oscuramentoDatiMotivo.codice, False)
            oscuramentoDatiMotivo.descrizione = mySec.code(oscuramentoDatiMotivo.descrizione, False)
        End If
    End Sub
    ''' <summary>
    ''' Exact mirror of code() over the same fields. Load_Record calls it after a network read, and
    ''' UpdateNet calls it after building its SQL text.
    ''' </summary>
    Sub decode() Implements INetRecord.decode
        Me.esenzione_numero = mySec.decode(Me.esenzione_numero, False)
        Me.esenzione_numero_patologia = mySec.decode(Me.esenzione_numero_patologia, False)
        Me.esenzione_numero_reddito = mySec.decode(Me.esenzione_numero_reddito, False)
        Me.esenzione_numero_invalidita = mySec.decode(Me.esenzione_numero_invalidita, False)
        Me.codice_icd = mySec.decode(Me.codice_icd, False)
        Me.nota = mySec.decode(Me.nota, False)
        Me.id_siss = mySec.decode(Me.id_siss, False)
        Me.codice_prescrizione_sole = mySec.decode(Me.codice_prescrizione_sole, False)
        If oscuramentoDatiMotivo IsNot Nothing Then
            oscuramentoDatiMotivo.codice = mySec.decode(oscuramentoDatiMotivo.codice, False)
            oscuramentoDatiMotivo.descrizione = mySec.decode(oscuramentoDatiMotivo.descrizione, False)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' One Security instance per record. clone() shares it, because the copy is shallow.
    ''' </summary>
    Dim mySec As New Security

    ''' <summary>
    ''' Gives each new record a fresh rowguid and leaves codice and sessione empty until they are
    ''' assigned. id_sogei, estremi_1, estremi_2, stato_sogei, token_sogei and oscuramentoDatiMotivo
    ''' are left as Nothing.
    ''' </summary>
    Sub New()
        Me.rowguid = System.Guid.NewGuid
        Me.codice = System.Guid.Empty
        Me.sessione = System.Guid.Empty
        Me.data = Now
        Me.esenzione_numero = ""
        Me.esenzione_numero_patologia = ""
        Me.esenzione_numero_reddito = ""
        Me.esenzione_numero_invalidita = ""
        Me.esenzione_reddito = ""
        Me.esenzione_altre = ""
        Me.ricettario = ""
        Me.suggerita = ""
        Me.ripetibile = ""
        Me.codice_icd = ""
        Me.nota = ""
        Me.id_siss = ""
        Me.inserimento_medico = ""
        Me.aggiornamento_medico = ""
        Me.inserimento_data = Now
        Me.aggiornamento_data = Now
        Me.codice_prescrizione_sole = ""
        ' With day and month both 01, this literal parses to the same date whatever order the
        ' current culture uses for day and month.
        Me.ultima_sincronizzazione = CDate("01/01/1800")
        Me.oscuramentoDati = "N"
        Me.IUD = ""
    End Sub

#Region "Interface INetRecord"
    ''' <summary>
    ''' On success it logs the INSERT text together with the result of the follow-up Update, so a
    ''' failed Update is logged against the insert statement. If the INSERT itself fails, it returns
    ''' early and writes no log.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Fills the inserting user from the connection only when the caller has not already set
        ' one.
        If Me.inserimento_medico = "" Then Me.inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "INSERT " & Record_Ricette.TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            ' Update stamps aggiornamento_data and aggiornamento_medico with now and the current
            ' user, then writes all the other columns onto the row that was just created.
            rc = Me.Update(DB, loggable)
        End If
        Call log_line.scrivi_log(Me.inserimento_data, Record_Ricette.TableName, Me.rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Same two steps as Insert, but it calls UpdateNet directly. The record's existing insert and
    ''' update stamps, including an empty inserimento_medico, are therefore written unchanged.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String = "INSERT " & Record_Ricette.TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Me.UpdateNet(DB, False, loggable)
        End If
        Call log_line.scrivi_log(Me.inserimento_data, Record_Ricette.TableName, Me.rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Refreshes the update stamp before every write. Callers that must keep the stored stamps
    ''' should use UpdateNet instead.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = Me.UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Builds a single UPDATE for the whole record. When return_script is True, it returns the
    ''' statement with a trailing ";" without running or logging it, and rc keeps its previous
    ''' value.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim str_check_sincronizzazione As String = ""
        If DB.Archivio_Rete <> "" Then 'solo in rete
            ' code() rewrites the sensitive fields in place; they are decoded again once the SQL
            ' text has been built, so after this call, including the return_script path, the
            ' object holds plain values.
            Me.code()
            ' Only in network mode is ultima_sincronizzazione set to now. In local mode the string
            ' stays empty and the column is left untouched.
            str_check_sincronizzazione = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        ' Uses a local copy so that a missing reason becomes an empty genericCode in the SQL text,
        ' while Me.oscuramentoDatiMotivo stays Nothing.
        Dim oscuramentoDatiMotivo_s = Me.oscuramentoDatiMotivo
        If oscuramentoDatiMotivo_s Is Nothing Then
            oscuramentoDatiMotivo_s = New nuovaPrescrizione.genericCode
        End If

        ' token_postazione is always reset to ''. str_check_sincronizzazione is placed before the
        ' following comma, so in network mode the text reads "token_postazione =
        ' '',ultima_sincronizzazione = <now>,id_sogei = ...", and in local mode "token_postazione
        ' = '',id_sogei = ...".
        Dim strSQL As String = "UPDATE " & Record_Ricette.TableName & " set " & _
            "codice = " & ValidateData.SQLGuid(Me.codice) & "," & _
            "sessione = " & ValidateData.SQLGuid(Me.sessione) & "," & _
            "data = " & ValidateData.SQLDateTime(Me.data) & "," & _
            "esenzione_numero  = " & ValidateData.SQLString(Me.esenzione_numero, 0, True) & "," & _
            "esenzione_numero_patologia  = " & ValidateData.SQLString(Me.esenzione_numero_patologia, 0, True) & "," & _
            "esenzione_numero_reddito  = " & ValidateData.SQLString(Me.esenzione_numero_reddito, 0, True) & "," & _
            "esenzione_numero_invalidita  = " & ValidateData.SQLString(Me.esenzione_numero_invalidita, 0, True) & "," & _
            "esenzione_reddito  = " & ValidateData.SQLString(Me.esenzione_reddito, 0, True) & "," & _
            "esenzione_altre  = " & ValidateData.SQLString(Me.esenzione_altre, 0, True) & "," & _
            "ricettario = " & ValidateData.SQLString(Me.ricettario, 0, True) & "," & _
            "suggerita = " & ValidateData.SQLString(Me.suggerita, 0, True) & "," & _
            "ripetibile = " & ValidateData.SQLString(Me.ripetibile, 0, True) & "," & _
            "codice_icd = " & ValidateData.SQLString(Me.codice_icd, 0, True) & "," & _
            "nota = " & ValidateData.SQLString(Me.nota, 0, True) & "," & _
            "id_siss = " & ValidateData.SQLString(Me.id_siss, 0, True) & "," & _
            "codice_prescrizione_sole = " & ValidateData.SQLString(Me.codice_prescrizione_sole, 0, True) & "," & _
            "oscuramentoDati = " & ValidateData.SQLString(Me.oscuramentoDati, 0, True) & "," & _
            "oscuramentoDatiMotivo = " & ValidateData.SQLString(oscuramentoDatiMotivo_s.descrizione, 0, True) & "," & _
            "oscuramentoDatiMotivoCodice = " & ValidateData.SQLString(oscuramentoDatiMotivo_s.codice, 0, True) & "," & _
            "categoria_statistica = " & ValidateData.SQLString(Me.categoria_statistica.descrizione_categoria, 0, True) & "," & _
            "categoria_statistica_codice = " & ValidateData.SQLString(Me.categoria_statistica.codice_categoria, 0, True) & "," & _
            "categoria_statistica_attributi = " & ValidateData.SQLString(Me.categoria_statistica.attributi.attributi_xml, 0, True) & "," & _
            "inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & "," & _
            "inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico, 0, True) & "," & _
            "aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & _
            "aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," & _
            "token_postazione = ''" & _
            str_check_sincronizzazione & _
            "," & _
            "id_sogei = " & ValidateData.SQLString(Me.id_sogei, 0, True) & "," & _
            "estremi_1 = " & ValidateData.SQLString(Me.estremi_1, 0, True) & "," & _
            "estremi_2 = " & ValidateData.SQLString(Me.estremi_2, 0, True) & "," & _
            "stato_sogei = " & ValidateData.SQLString(Me.stato_sogei, 0, True) & "," & _
            "token_sogei = " & ValidateData.SQLZippedBase64string(Me.token_sogei) & "," & _
            "IUD = " & ValidateData.SQLString(Me.IUD, 0, True) & " " & _
        "WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        ' Runs before the return_script exit, so both paths leave the object with decoded values.
        If DB.Archivio_Rete <> "" Then 'solo in rete
            Me.decode()
        End If
        If return_script Then
            Return strSQL & ";"
        Else
            rc = DB.ExecCommand(strSQL)
        End If
        ' The log carries aggiornamento_data as its timestamp, whether or not ExecCommand
        ' succeeded.
        Call log_line.scrivi_log(Me.aggiornamento_data, Record_Ricette.TableName, Me.rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Interface entry point. It always asks for logging.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' Stamps the deleting user and time first. The row added to seltaren_cancellazioni reuses
    ''' those values, and the method returns the result of that second INSERT.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        'scrivo l'azione di delete nella tabella del log 
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM " & Record_Ricette.TableName & "  WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        ' The DELETE is logged whatever its outcome. A row goes into seltaren_cancellazioni only when
        ' the DELETE returned "OK".
        Call log_line.scrivi_log(Me.aggiornamento_data, Record_Ricette.TableName, Me.rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        Else
            strSQL = "INSERT seltaren_cancellazioni " & _
            "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " & _
            "VALUES(" & _
                    ValidateData.SQLString(Record_Ricette.TableName, 0, True) & "," & _
                    ValidateData.SQLGuid(Me.rowguid) & "," & _
                    ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & _
                    ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," & _
                    ValidateData.SQLString(tipo_canc, 0, True) & _
            ")"
            rc = DB.ExecCommand(strSQL)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Reads every detail row linked to this prescription and tries to delete each one, continuing
    ''' past failures. If any detail fails, the header row is kept and the method returns a KO
    ''' string; details already deleted stay deleted. A read failure inside listaFarmaciPrescrizione
    ''' raises an exception before anything is deleted.
    ''' </summary>
    Public Function DeletePrescrizione(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT", Optional ByVal loggable As Boolean = True) As String
        Dim errore As Boolean = False

        For Each ricetta In listaFarmaciPrescrizione(Me.rowguid, DB).Values
            rc = ricetta.Delete(DB, tipo_canc, loggable)
            ' A detail counts as failed when its own rc property is not "OK". The logged text
            ' includes both guids and the returned message.
            If ricetta.rc <> "OK" Then
                [Global].LogApplicativo.Error(String.Format("Non è stato possibile cancellare da seltaren_ricette_dettaglio il record con guid {0} associato alla prescrizione {1}", ricetta.rowguid, Me.rowguid) & vbCrLf & rc)
                errore = True
            End If
        Next
        If errore Then
            Return "KO - vedere log applicativo per i dettagli"
        End If

        ' Reached only when every detail was reported as deleted, or when there were none. It uses
        ' the same tipo_canc and loggable values as the details.
        rc = Delete(DB, tipo_canc, loggable)
        Return rc
    End Function


    ''' <summary>
    ''' Loads the fields in place. rc becomes "NF" when no row matches.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM " & Record_Ricette.TableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function
    Public Function ReadByUidSOLE(UID_SOLE As String, ByRef DB As SQL) As String
        ' In network mode the stored column holds the coded form, so the search value is coded the
        ' same way before it is compared. Single quotes are then doubled, so O'X becomes 'O''X'.
        Dim strSQL As String = "SELECT * FROM " & Record_Ricette.TableName & " WHERE codice_prescrizione_sole = '" & Replace(If(DB.Archivio_Rete <> "", mySec.code(UID_SOLE, False), UID_SOLE), "'", "''") & "'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function

#End Region

#Region " Procedure "
    ''' <summary>
    ''' Exposes the constant through the interface without adding a public member.
    ''' </summary>
    Private ReadOnly Property myTableName As String = Record_Ricette.TableName Implements INetRecord.TableName
    ''' <summary>
    ''' Starts as "NF" and is excluded from XML serialization, so a serialized record does not carry
    ''' the outcome of its last operation.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property rc As String = "NF" Implements INetRecord.rc
    ''' <summary>
    ''' Shared by both read methods. A query error code is passed through unchanged. When several
    ''' rows match, only the first one, row 0, is loaded.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim dw As myDataView = Nothing
        Me.rc = DB.getView(dw, strSQL, Record_Ricette.TableName)
        If rc <> "OK" Then
            Return rc
        End If
        If dw.Count > 0 Then
            rc = Load_Record(dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Overwrites this instance from row riga of the view. codice and sessione keep their earlier
    ''' values when the column is NULL, which after the constructor means Guid.Empty.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = Dw.getGuidValue(riga, "rowguid")
            If Not IsDBNull(Dw(riga)("codice")) Then
                Me.codice = Dw.getGuidValue(riga, "codice")
            End If
            If Not IsDBNull(Dw(riga)("sessione")) Then
                Me.sessione = Dw.getGuidValue(riga, "sessione")
            End If
            Me.data = Dw.getDateTimeValue(riga, "data")
            Me.esenzione_numero = Dw.getStringValue(riga, "esenzione_numero", True)
            Me.esenzione_numero_patologia = Dw.getStringValue(riga, "esenzione_numero_patologia", True)
            Me.esenzione_numero_reddito = Dw.getStringValue(riga, "esenzione_numero_reddito", True)
            Me.esenzione_numero_invalidita = Dw.getStringValue(riga, "esenzione_numero_invalidita", True)
            Me.esenzione_reddito = Dw.getStringValue(riga, "esenzione_reddito", True)
            Me.esenzione_altre = Dw.getStringValue(riga, "esenzione_altre", True)
            Me.ricettario = Dw.getStringValue(riga, "ricettario", True)
            Me.suggerita = Dw.getStringValue(riga, "suggerita", True)
            Me.ripetibile = Dw.getStringValue(riga, "ripetibile", True)
            Me.codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            Me.nota = Dw.getStringValue(riga, "nota", True)
            Me.id_siss = Dw.getStringValue(riga, "id_siss", True)
            Me.codice_prescrizione_sole = Dw.getStringValue(riga, "codice_prescrizione_sole", True)
            Me.oscuramentoDati = Dw.getStringValue(riga, "oscuramentoDati", True)
            Me.oscuramentoDatiMotivo = New nuovaPrescrizione.genericCode(Dw.getStringValue(riga, "oscuramentoDatiMotivoCodice", True), Dw.getStringValue(riga, "oscuramentoDatiMotivo", True))
            If Me.oscuramentoDatiMotivo.codice = "" And Me.oscuramentoDatiMotivo.descrizione = "" Then
                Me.oscuramentoDatiMotivo = Nothing
            End If
            ' Needs Me.codice, so it must run after codice is loaded above. The next three lines
            ' then overwrite the lookup result with the values stored on the row, so the stored
            ' values win.
            Me.categoria_statistica.ReadByDescrizione(Dw.getStringValue(riga, "categoria_statistica", True), Me.codice, DB)
            Me.categoria_statistica.descrizione_categoria = Dw.getStringValue(riga, "categoria_statistica", True)
            Me.categoria_statistica.codice_categoria = Dw.getStringValue(riga, "categoria_statistica_codice", True)
            Me.categoria_statistica.attributi.attributi_xml = Dw.getStringValue(riga, "categoria_statistica_attributi", True)
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            Me.id_sogei = Dw.getStringValue(riga, "id_sogei", True)
            Me.estremi_1 = Dw.getStringValue(riga, "estremi_1", True)
            Me.estremi_2 = Dw.getStringValue(riga, "estremi_2", True)
            Me.stato_sogei = Dw.getStringValue(riga, "stato_sogei", True)
            Me.token_sogei = ValidateData.UnzippedBase64StringValue(Dw.getStringValue(riga, "token_sogei", True))
            Me.IUD = Dw.getStringValue(riga, "IUD", True)
            ' Decoding comes last because it needs every coded field already loaded. It pairs with
            ' the coding done in UpdateNet.
            If DB.Archivio_Rete <> "" Then 'solo in rete
                Me.decode()
            End If

            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Shared helper that maps each seltaren_ricette_dettaglio row whose id equals the prescription
    ''' guid, keyed by the detail's rowguid. Two rows with the same rowguid would make
    ''' Dictionary.Add throw.
    ''' </summary>
    Public Shared Function listaFarmaciPrescrizione(guid_prescrizione As Guid, ByRef DB As SQL) As Dictionary(Of Guid, Record_Ricette_Dettaglio)

        Dim strSQL As String = "SELECT * FROM seltaren_ricette_dettaglio WHERE id = " & ValidateData.SQLGuid(guid_prescrizione)

        Dim dw As New myDataView
        ' If getView fails, an exception is raised instead of returning a partial list.
        Dim rcView As String = DB.getView(dw, strSQL, "seltaren_ricette_dettaglio")
        If rcView <> "OK" Then
            Throw New Exception("Lettura di seltaren_ricette_dettaglio non riuscita: " & rcView)
        End If

        Dim listaFarmaci As New Dictionary(Of Guid, Record_Ricette_Dettaglio)

        For r As Integer = 0 To dw.Table.Rows.Count - 1

            Dim ric As New Record_Ricette_Dettaglio
            ' Each detail loads itself from its own row index r of the same view.
            ric.Load_Record(dw, DB, r)

            listaFarmaci.Add(ric.rowguid, ric)

        Next
        Return listaFarmaci

    End Function
  
#End Region

    ''' <summary>
    ''' Shallow copy. The copy shares categoria_statistica, oscuramentoDatiMotivo and mySec with the
    ''' original, so changing any of them affects both.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone()
    End Function
#Region "Interface INetRecord"
    ''' <summary>
    ''' Interface overload that always logs.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB, True)
    End Function
    ''' <summary>
    ''' Interface overload that always runs the UPDATE and logs it, never returning the script.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False, True)
    End Function
#End Region

End Class

''' <summary>
''' Maps one row of the seltaren_ricoveri table onto properties and moves it to and from the
''' database through SQL strings built with ValidateData helpers. Writes go through UpdateNet:
''' Insert and InsertNet first create a stub row holding only the key and the insertion stamp, then
''' update every column; Update stamps the modification fields before delegating. When
''' DB.Archivio_Rete is not empty, a set of text fields goes through code() before an UPDATE is
''' built and through decode() after it runs or after a row is loaded, so the object holds plain
''' values between calls. Deleting removes the linked DRG and ICD child rows first, then the row
''' itself, then logs it in seltaren_cancellazioni. Most methods leave their result code in rc as
''' well as returning it.
''' </summary>
Public Class Record_Ricoveri
    Inherits SerializableData
    Implements INetRecord, IClinicalRecord

    ''' <summary>
    ''' Primary key of the row: set to a fresh Guid in the constructor, used in every WHERE clause,
    ''' and overwritten by Load_Record.
    ''' </summary>
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Starts as Guid.Empty and is kept unchanged by Load_Record when the column is DBNull;
    ''' ReadByCodice filters on it, and it is passed to every refresh event.
    ''' </summary>
    Public Property codice As System.Guid Implements IClinicalRecord.codice
    Public Property data_prescrizione As System.DateTime
    Public Property data_ricovero As System.DateTime
    Public Property data_dimissioni As System.DateTime
    Public Property testo_richiesta As String
    Public Property note_ricovero As String
    Public Property scheda_invio As String
    Public Property branca As String
    Public Property codice_icd As String
    Public Property codice_pruo As String
    Public Property tipo_ricovero As String
    Public Property suggerita As String
    Public Property decesso As String
    Public Property ps As String
    Public Property adi As String
    Public Property struttura As String
    Public Property numero_pratica As String
    Public Property id_siss As String
    Public Property inserimento_data As System.DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As System.DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico

    ''' <summary>
    ''' Name used in log calls and as the view table name; SQL text also spells the table out
    ''' literally, so a rename must change those strings too.
    ''' </summary>
    Public Const TableName As String = "seltaren_ricoveri"

    Public Property codice_prescrizione_sole As String
    Public Property codice_referto_sole As String
    Public Property pdf_sole As String
    Public Property tipo_sole As String
    Public Property tso As String
    Public Property ultima_sincronizzazione As System.DateTime Implements INetRecord.ultima_sincronizzazione
    '*** ADI
    Public Property PaS As String
    Public Property tipo_ammissione As nuovaPrescrizione.genericCode
    Public Property modalita_dimissione As nuovaPrescrizione.genericCode
    Public Property provenienza As nuovaPrescrizione.genericCode
    Public Property motivo_ricovero As nuovaPrescrizione.genericCode
    '*** Integrazione SOGEI
    Public Property id_sogei As String
    Public Property estremi_1 As String
    Public Property estremi_2 As String
    Public Property stato_sogei As String
    Public Property token_sogei As String
    '***
    Private myTableName As String = TableName

    Private ReadOnly Property INetRecord_TableName As String Implements INetRecord.TableName
        Get
            Return myTableName
        End Get
    End Property
    ''' <summary>
    ''' Holds "OK" on success, "NF" when no row is found, or whatever DB.ExecCommand or DB.getView
    ''' return; XmlIgnore keeps it out of XML serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc 'Codice di ritorno dopo la insert/update

    ''' <summary>
    ''' One instance per record; clone copies this reference, so a clone shares it with the
    ''' original.
    ''' </summary>
    Private mySec As New Security
    ''' <summary>
    ''' Replaces eight free-text and identifier fields with their encoded form in place; every other
    ''' field, including dates and the coded pairs, is left as is. UpdateNet calls it only for a
    ''' network archive and calls decode afterwards, so the two must stay paired and cover the same
    ''' list.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        testo_richiesta = mySec.code(testo_richiesta, False)
        note_ricovero = mySec.code(note_ricovero, False)
        scheda_invio = mySec.code(scheda_invio, False)
        codice_icd = mySec.code(codice_icd, False)
        codice_pruo = mySec.code(codice_pruo, False)
        struttura = mySec.code(struttura, False)
        numero_pratica = mySec.code(numero_pratica, False)
        id_siss = mySec.code(id_siss, False)
    End Sub
    ''' <summary>
    ''' Undoes code() on the same eight fields; Load_Record calls it after loading from a network
    ''' archive, and UpdateNet after building or running the statement.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        testo_richiesta = mySec.decode(testo_richiesta, False)
        note_ricovero = mySec.decode(note_ricovero, False)
        scheda_invio = mySec.decode(scheda_invio, False)
        codice_icd = mySec.decode(codice_icd, False)
        codice_pruo = mySec.decode(codice_pruo, False)
        struttura = mySec.decode(struttura, False)
        numero_pratica = mySec.decode(numero_pratica, False)
        id_siss = mySec.decode(id_siss, False)
    End Sub

    ''' <summary>
    ''' Sets defaults so that every string reaches ValidateData.SQLString non-empty or as "", flags
    ''' start as "N", and the four coded pairs exist, since UpdateNet reads their descrizione and
    ''' codice without a null check.
    ''' </summary>
    Sub New()
        rowguid = System.Guid.NewGuid
        codice = System.Guid.Empty
        data_prescrizione = Now
        data_ricovero = Now
        ' The dismissal date starts at a year-1800 value converted from the string literal, rather
        ' than at the admission date.
        data_dimissioni = "1/1/1800"
        testo_richiesta = ""
        note_ricovero = ""
        scheda_invio = ""
        branca = ""
        codice_icd = ""
        codice_pruo = ""
        tipo_ricovero = ""
        suggerita = "N"
        decesso = "N"
        ps = "N"
        adi = "N"
        struttura = ""
        numero_pratica = ""
        id_siss = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        codice_prescrizione_sole = ""
        codice_referto_sole = ""
        pdf_sole = "N"
        tipo_sole = ""
        tso = "N"
        PaS = "N"
        ' rc starts as "NF", the same code Read and Load_Record give when no row matches, until a
        ' database call replaces it.
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
        tipo_ammissione = New nuovaPrescrizione.genericCode
        modalita_dimissione = New nuovaPrescrizione.genericCode
        provenienza = New nuovaPrescrizione.genericCode
        motivo_ricovero = New nuovaPrescrizione.genericCode
    End Sub
    ''' <summary>
    ''' Two-step insert: a stub row with only rowguid, inserimento_data and inserimento_medico, then
    ''' Update writes every other column and stamps the modification fields with the current user.
    ''' </summary>
    Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' An empty author is filled from the current database user; InsertNet skips this, so there
        ' the caller must set it.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String = "INSERT seltaren_ricoveri (rowguid,inserimento_data,inserimento_medico)" _
            & " VALUES(" _
            & "'{" & rowguid.ToString & "}'," _
            & ValidateData.SQLDateTime(inserimento_data) & "," _
            & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        ' When the stub insert fails, Update is never reached and no log line or refresh is
        ' produced.
        If rc <> "OK" Then Return rc

        rc = Update(DB, loggable)
        ' The logged statement is the stub INSERT, but the logged result is the one from Update,
        ' so an update failure shows against this insert.
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        ' Raised even when Update failed; UpdateNet has already raised its own "Ricovero
        ' aggiornato" refresh, so a successful insert produces two refresh events.
        GlobalEvents.raiseRefresh(System.Guid.Empty, GlobalEvents.EnumTipoMessaggioRefresh.Ricovero, codice, "Ricovero inserito")
        Return rc
    End Function
    ''' <summary>
    ''' Same two-step insert as Insert, but it keeps the caller's inserimento_medico and
    ''' aggiornamento values, raises no "inserito" refresh of its own and leaves UpdateNet to
    ''' execute the statement.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String = "INSERT seltaren_ricoveri (rowguid,inserimento_data,inserimento_medico)" _
            & " VALUES(" _
            & "'{" & rowguid.ToString & "}'," _
            & ValidateData.SQLDateTime(inserimento_data) & "," _
            & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc

        rc = UpdateNet(DB, , loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Builds the whole row as a single INSERT without running it or touching rc; the trailing ";"
    ''' and newline let a caller join many of these scripts into one batch.
    ''' </summary>
    Function InsertNetImport() As String
        Dim strSQL As String = ""
        ' The column list and the VALUES list are matched by position, so a column added to one
        ' must be added to the other at the same place.
        strSQL = "INSERT seltaren_ricoveri (rowguid,codice,data_prescrizione,data_ricovero,data_dimissioni,testo_richiesta,note_ricovero,scheda_invio,branca,codice_icd,codice_pruo,tipo_ricovero,suggerita,decesso,ps,adi,codice_prescrizione_sole,codice_referto_sole,pdf_sole,tipo_sole,struttura,numero_pratica,id_siss,inserimento_data,inserimento_medico,aggiornamento_data,tso,id_sogei,estremi_1,estremi_2,stato_sogei,token_sogei,aggiornamento_medico)" _
            & " VALUES(" _
            & "'{" & rowguid.ToString & "}'," _
            & ValidateData.SQLGuid(codice) & "," _
            & ValidateData.SQLDateTime(data_prescrizione) & "," _
            & ValidateData.SQLDateTime(data_ricovero) & "," _
            & ValidateData.SQLDateTime(data_dimissioni) & "," _
            & ValidateData.SQLString(testo_richiesta, 0, True) & "," _
            & ValidateData.SQLString(note_ricovero, 0, True) & "," _
            & ValidateData.SQLString(scheda_invio, 0, True) & "," _
            & ValidateData.SQLString(branca, 0, True) & "," _
            & ValidateData.SQLString(codice_icd, 0, True) & "," _
            & ValidateData.SQLString(codice_pruo, 0, True) & "," _
            & ValidateData.SQLString(tipo_ricovero, 0, True) & "," _
            & ValidateData.SQLString(suggerita, 0, True) & "," _
            & ValidateData.SQLString(decesso, 0, True) & "," _
            & ValidateData.SQLString(ps, 0, True) & "," _
            & ValidateData.SQLString(adi, 0, True) & "," _
            & ValidateData.SQLString(codice_prescrizione_sole, 0, True) & "," _
            & ValidateData.SQLString(codice_referto_sole, 0, True) & "," _
            & ValidateData.SQLString(pdf_sole, 0, True) & "," _
            & ValidateData.SQLString(tipo_sole, 0, True) & "," _
            & ValidateData.SQLString(struttura, 0, True) & "," _
            & ValidateData.SQLString(numero_pratica, 0, True) & "," _
            & ValidateData.SQLString(id_siss, 0, True) & "," _
            & ValidateData.SQLDateTime(inserimento_data) & "," _
            & ValidateData.SQLString(inserimento_medico, 0, True) & "," _
            & ValidateData.SQLDateTime(aggiornamento_data) & "," _
            & ValidateData.SQLString(tso, 0, True) & "," _
            & ValidateData.SQLString(id_sogei, 0, True) & "," _
            & ValidateData.SQLString(estremi_1, 0, True) & "," _
            & ValidateData.SQLString(estremi_2, 0, True) & "," _
            & ValidateData.SQLString(stato_sogei, 0, True) & "," _
            & ValidateData.SQLString(token_sogei, 0, True) & "," _
            & ValidateData.SQLString(aggiornamento_medico, 0, True) & ") ;" & vbNewLine
        Return strSQL
    End Function

    ''' <summary>
    ''' Stamps the current time and the current user's CodiceFiscaleUtente as the last modification,
    ''' then writes the whole row through UpdateNet.
    ''' </summary>
    Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, , loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Rewrites every column of the row found by rowguid. With return_script True the statement
    ''' text ending in ";" is returned without running it, with no log and no refresh, and rc is
    ''' left unchanged; otherwise it runs, logs and raises a refresh, returning the command's
    ''' result.
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim sincro As String = ""
        If DB.Archivio_Rete <> "" Then
            ' Encodes the object's own fields before the SQL is built, so the statement carries
            ' encoded text. decode below restores them once the script is returned or the command has run.
            code()
            ' ultima_sincronizzazione is set only on network archives; elsewhere the column keeps
            ' its stored value.
            sincro = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        Dim strSQL As String = "UPDATE seltaren_ricoveri" _
            & " set codice = " & ValidateData.SQLGuid(codice) _
            & ",data_prescrizione = " & ValidateData.SQLDateTime(data_prescrizione) _
            & ",data_ricovero = " & ValidateData.SQLDateTime(data_ricovero) _
            & ",data_dimissioni = " & ValidateData.SQLDateTime(data_dimissioni) _
            & ",testo_richiesta = " & ValidateData.SQLString(testo_richiesta, 0, True) _
            & ",note_ricovero = " & ValidateData.SQLString(note_ricovero, 0, True) _
            & ",scheda_invio = " & ValidateData.SQLString(scheda_invio, 0, True) _
            & ",branca = " & ValidateData.SQLString(branca, 0, True) _
            & ",codice_icd = " & ValidateData.SQLString(codice_icd, 0, True) _
            & ",codice_pruo = " & ValidateData.SQLString(codice_pruo, 0, True) _
            & ",tipo_ricovero = " & ValidateData.SQLString(tipo_ricovero, 0, True) _
            & ",suggerita = " & ValidateData.SQLString(suggerita, 0, True) _
            & ",decesso = " & ValidateData.SQLString(decesso, 0, True) _
            & ",ps = " & ValidateData.SQLString(ps, 0, True) _
            & ",adi = " & ValidateData.SQLString(adi, 0, True) _
            & ",codice_prescrizione_sole = " & ValidateData.SQLString(codice_prescrizione_sole, 0, True) _
            & ",codice_referto_sole = " & ValidateData.SQLString(codice_referto_sole, 0, True) _
            & ",pdf_sole = " & ValidateData.SQLString(pdf_sole, 0, True) _
            & ",tipo_sole = " & ValidateData.SQLString(tipo_sole, 0, True) _
            & ",struttura = " & ValidateData.SQLString(struttura, 0, True) _
            & ",numero_pratica = " & ValidateData.SQLString(numero_pratica, 0, True) _
            & ",id_siss = " & ValidateData.SQLString(id_siss, 0, True) _
            & ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) _
            & ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) _
            & ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) _
            & ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) _
            & ",tso = " & ValidateData.SQLString(tso, 0, True) _
            & ",id_sogei = " & ValidateData.SQLString(id_sogei, 0, True) _
            & ",estremi_1 = " & ValidateData.SQLString(estremi_1, 0, True) _
            & ",estremi_2 = " & ValidateData.SQLString(estremi_2, 0, True) _
            & ",stato_sogei = " & ValidateData.SQLString(stato_sogei, 0, True) _
            & ",token_sogei = " & ValidateData.SQLString(token_sogei, 0, True) _
            & ",PaS = " & ValidateData.SQLString(PaS, 0, True) _
            & ",tipo_ammissione = " & ValidateData.SQLString(tipo_ammissione.descrizione, 0, True) _
            & ",tipo_ammissione_codice = " & ValidateData.SQLString(tipo_ammissione.codice, 0, True) _
            & ",modalita_dimissione = " & ValidateData.SQLString(modalita_dimissione.descrizione, 0, True) _
            & ",modalita_dimissione_codice = " & ValidateData.SQLString(modalita_dimissione.codice, 0, True) _
            & ",provenienza = " & ValidateData.SQLString(provenienza.descrizione, 0, True) _
            & ",provenienza_codice = " & ValidateData.SQLString(provenienza.codice, 0, True) _
            & ",motivo_ricovero = " & ValidateData.SQLString(motivo_ricovero.descrizione, 0, True) _
            & ",motivo_ricovero_codice = " & ValidateData.SQLString(motivo_ricovero.codice, 0, True) _
            & ",token_postazione = ''" _
            & sincro _
            & " WHERE rowguid = '{" & rowguid.ToString & "}'"

        If return_script Then
            ' The script already contains the encoded values, so the fields are restored before
            ' returning to leave the object in plain form.
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        End If

        rc = DB.ExecCommand(strSQL)

        If DB.Archivio_Rete <> "" Then
            'reimposto i campi nulli perchè devo continuare ad utilizzare quei campi
            decode()
        End If
        ' Logged and refreshed whatever rc is, so a failed update still writes a log line and
        ' notifies listeners.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        GlobalEvents.raiseRefresh(System.Guid.Empty, GlobalEvents.EnumTipoMessaggioRefresh.Ricovero, codice, "Ricovero aggiornato")
        Return rc
    End Function
    ''' <summary>
    ''' Interface entry point: runs the full delete with logging enabled.
    ''' </summary>
    Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' Deletes children before the parent: DRG rows, then ICD rows, then the row itself, stopping
    ''' at the first step that does not return "OK" and returning its code. The modification stamp
    ''' set first is reused as the deletion time in the log and in seltaren_cancellazioni.
    ''' </summary>
    Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        'scrivo il log di tutti i drg associati al ricovero
        rc = Record_Ricoveri_Drg.DeleteByParent(DB, Me, tipo_canc, loggable)
        If rc <> "OK" Then Return rc

        rc = Record_Ricoveri_Icd.DeleteByParent(DB, Me, tipo_canc, loggable)
        If rc <> "OK" Then Return rc

        Dim strSQL As String = "DELETE FROM seltaren_ricoveri " _
            & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        ' When the row delete fails, no cancellation record is written and no refresh is raised.
        If rc <> "OK" Then Return rc

        ' The deletion record in seltaren_cancellazioni is written only after the row itself has been
        ' deleted. The refresh below is raised whatever this insert returns.
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" _
            & " VALUES(" _
            & ValidateData.SQLString(TableName, 0, True) & "," _
            & ValidateData.SQLGuid(rowguid) & "," _
            & ValidateData.SQLDateTime(aggiornamento_data) & "," _
            & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," _
            & ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        GlobalEvents.raiseRefresh(System.Guid.Empty, GlobalEvents.EnumTipoMessaggioRefresh.Ricovero, codice, "Ricovero cancellato")

        Return rc
    End Function

    ''' <summary>
    ''' Deletes each DRG and ICD child one at a time, logging every failure and carrying on, so all
    ''' failures are reported together. If any child failed, the parent is left in place and a "KO"
    ''' message is returned; otherwise Delete runs and deletes whatever children are still linked
    ''' through DeleteByParent.
    ''' </summary>
    Function DeleteRicovero(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT", Optional ByVal loggable As Boolean = True) As String
        Dim deleteFailed As Boolean = False
        'cancello i ricoveri_drg
        For Each rd As Record_Ricoveri_Drg In listaDRGricovero(rowguid, DB).Values
            rc = rd.Delete(DB, tipo_canc, loggable)
            ' The check reads the child's own rc, while the message includes the value the Delete
            ' call returned.
            If rd.rc <> "OK" Then
                LogApplicativo.Error(String.Format("Non è stato possibile cancellare da seltaren_ricoveri_drg il record con guid {0} associato al ricovero {1}", rd.rowguid, Me.rowguid) & vbCrLf & rc)
                deleteFailed = True
            End If
        Next
        For Each ri As Record_Ricoveri_Icd In listaICDricovero(rowguid, DB).Values
            rc = ri.Delete(DB, tipo_canc, loggable)
            If ri.rc <> "OK" Then
                LogApplicativo.Error(String.Format("Non è stato possibile cancellare da seltaren_ricoveri_icd il record con guid {0} associato al ricovero {1}", ri.rowguid, Me.rowguid) & vbCrLf & rc)
                deleteFailed = True
            End If
        Next
        If deleteFailed Then
            ' Fixed text; the per-child details are only in the application log.
            Return "KO - vedere log applicativo per i dettagli"
        End If
        rc = Delete(DB, tipo_canc, loggable)
        Return rc
    End Function

    ''' <summary>
    ''' Single quotes are doubled so the value stays inside the SQL literal: AB'C becomes 'AB''C'.
    ''' </summary>
    Function ReadByCodiceReferto(ByVal codiceReferto As String, ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_ricoveri " _
            & "WHERE codice_referto_sole = '" & Replace(codiceReferto, "'", "''") & "'"

        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Both values are escaped the same way; the row must match the referto code and the practice
    ''' number together.
    ''' </summary>
    Function ReadByCodiceRefertoNumeroPratica(ByVal codiceReferto As String, ByVal numeroPratica As String, ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_ricoveri " _
            & "WHERE codice_referto_sole = '" & Replace(codiceReferto, "'", "''") & "' and numero_pratica = '" & Replace(numeroPratica, "'", "''") & "'"

        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Several rows can share the same codice; Read loads only the first one the view returns.
    ''' </summary>
    Function ReadByCodice(ByVal _codice As System.Guid, ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_ricoveri " _
            & "WHERE codice = '{" & _codice.ToString & "}'"

        rc = Read(strSQL, DB)
        Return rc
    End Function
    Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_ricoveri " _
            & "WHERE rowguid = '{" & _rowguid.ToString & "}'"

        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Shared by every ReadBy method: a getView error code is returned as is, an empty result gives
    ''' "NF", and otherwise row 0 is loaded, so extra matching rows are ignored.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As ELBERIA.myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            If Dw.Count > 0 Then
                rc = Load_Record(Dw, DB, 0)
            Else
                rc = "NF"
            End If
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Copies row riga of the view into the properties; the row index is used as given, with only
    ''' the empty-view case checked. On an empty view it returns "NF" and leaves every field as it
    ''' was.
    ''' </summary>
    Function Load_Record(ByVal Dw As ELBERIA.myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        'carico i dati
        If Dw.Count > 0 Then
            ' rowguid is read directly, so a DBNull there fails the conversion, unlike codice just
            ' below.
            rowguid = Dw.item(riga).Item("rowguid")
            If Not IsDBNull(Dw.item(riga).Item("codice")) Then
                codice = Dw.item(riga).Item("codice")
            End If
            ' Strings and dates go through myDataView helpers instead of raw Item access.
            data_prescrizione = Dw.getDateTimeValue(riga, "data_prescrizione")
            data_ricovero = Dw.getDateTimeValue(riga, "data_ricovero")
            data_dimissioni = Dw.getDateTimeValue(riga, "data_dimissioni")
            testo_richiesta = Dw.getStringValue(riga, "testo_richiesta", True)
            note_ricovero = Dw.getStringValue(riga, "note_ricovero", True)
            scheda_invio = Dw.getStringValue(riga, "scheda_invio", True)
            branca = Dw.getStringValue(riga, "branca", True)
            codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            codice_pruo = Dw.getStringValue(riga, "codice_pruo", True)
            tipo_ricovero = Dw.getStringValue(riga, "tipo_ricovero", True)
            suggerita = Dw.getStringValue(riga, "suggerita", True)
            decesso = Dw.getStringValue(riga, "decesso", True)
            ps = Dw.getStringValue(riga, "ps", True)
            adi = Dw.getStringValue(riga, "adi", True)
            codice_prescrizione_sole = Dw.getStringValue(riga, "codice_prescrizione_sole", True)
            codice_referto_sole = Dw.getStringValue(riga, "codice_referto_sole", True)
            pdf_sole = Dw.getStringValue(riga, "pdf_sole", True)
            tipo_sole = Dw.getStringValue(riga, "tipo_sole", True)
            struttura = Dw.getStringValue(riga, "struttura", True)
            numero_pratica = Dw.getStringValue(riga, "numero_pratica", True)
            id_siss = Dw.getStringValue(riga, "id_siss", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            tso = Dw.getStringValue(riga, "tso", True)
            'integrazione SOGEI
            id_sogei = Dw.getStringValue(riga, "id_sogei", True)
            estremi_1 = Dw.getStringValue(riga, "estremi_1", True)
            estremi_2 = Dw.getStringValue(riga, "estremi_2", True)
            stato_sogei = Dw.getStringValue(riga, "stato_sogei", True)
            token_sogei = Dw.getStringValue(riga, "token_sogei", True)
            PaS = Dw.getStringValue(riga, "PaS", True)
            ' The genericCode constructor takes the code column first and the description column
            ' second, the reverse of the order in the UPDATE.
            tipo_ammissione = New nuovaPrescrizione.genericCode(Dw.getStringValue(riga, "tipo_ammissione_codice", True), Dw.getStringValue(riga, "tipo_ammissione", True))
            modalita_dimissione = New nuovaPrescrizione.genericCode(Dw.getStringValue(riga, "modalita_dimissione_codice", True), Dw.getStringValue(riga, "modalita_dimissione", True))
            provenienza = New nuovaPrescrizione.genericCode(Dw.getStringValue(riga, "provenienza_codice", True), Dw.getStringValue(riga, "provenienza", True))
            motivo_ricovero = New nuovaPrescrizione.genericCode(Dw.getStringValue(riga, "motivo_ricovero_codice", True), Dw.getStringValue(riga, "motivo_ricovero", True))
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Stored values on a network archive are encoded by UpdateNet, so they are decoded
            ' here to give callers plain text.
            If DB.Archivio_Rete <> "" Then
                'decodifico i campi se l'archivio è di rete 
                decode()
            End If

            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function
    ''' <summary>
    ''' Loads every seltaren_ricoveri_drg row whose id column equals the given admission rowguid,
    ''' keyed by each child's rowguid. The getView result is not checked, so a failed query yields
    ''' an empty dictionary; a duplicate child rowguid would make Dictionary.Add throw.
    ''' </summary>
    Public Shared Function listaDRGricovero(ByVal guid_ricovero As System.Guid, ByRef DB As SQL) As Dictionary(Of Guid, Record_Ricoveri_Drg)
        Dim strSQL As String = "SELECT * FROM seltaren_ricoveri_drg" _
                & " WHERE id = " & ValidateData.SQLGuid(guid_ricovero)
        Dim Dw As New myDataView
        DB.getView(Dw, strSQL, "seltaren_ricoveri_drg")
        Dim res As New Dictionary(Of Guid, Record_Ricoveri_Drg)
        For i As Integer = 0 To Dw.Table.Rows.Count - 1
            Dim c As New Record_Ricoveri_Drg
            c.Load_Record(Dw, DB, i)
            res.Add(c.rowguid, c)
        Next
        Return res
    End Function
    ''' <summary>
    ''' Same as listaDRGricovero for seltaren_ricoveri_icd, with the same empty-on-failure and
    ''' duplicate-key behaviour.
    ''' </summary>
    Public Shared Function listaICDricovero(ByVal guid_ricovero As System.Guid, ByRef DB As SQL) As Dictionary(Of Guid, Record_Ricoveri_Icd)
        Dim strSQL As String = "SELECT * FROM seltaren_ricoveri_icd" _
                & " WHERE id = " & ValidateData.SQLGuid(guid_ricovero)
        Dim Dw As New myDataView
        DB.getView(Dw, strSQL, "seltaren_ricoveri_icd")
        Dim res As New Dictionary(Of Guid, Record_Ricoveri_Icd)
        For i As Integer = 0 To Dw.Table.Rows.Count - 1
            Dim c As New Record_Ricoveri_Icd
            c.Load_Record(Dw, DB, i)
            res.Add(c.rowguid, c)
        Next
        Return res
    End Function
    ''' <summary>
    ''' MemberwiseClone is shallow: the four genericCode objects and the Security instance are
    ''' shared between the clone and the original, while strings, dates and Guids are copied as
    ''' values.
    ''' </summary>
    Function clone() As Object
        Return Me.MemberwiseClone()
    End Function
    ''' <summary>
    ''' Both interfaces declare clone; these two private members route them to the public clone.
    ''' </summary>
    Private Function clone1() As Object Implements IClinicalRecord.clone
        Return Me.clone()
    End Function
    Private Function clone2() As Object Implements INetRecord.clone
        Return Me.clone()
    End Function


    ''' <summary>
    ''' Interface form: inserts with logging enabled.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface form: executes the update instead of returning a script, with logging enabled.
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
End Class

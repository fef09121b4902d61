' Holds one patient exemption row of the seltaren_esenzioni table in public properties and in
' fields it shares with its base class, and writes it back as a single upsert statement. Insert,
' InsertNet, Update and UpdateNet all build that statement through getUpsertQuery. When the
' database has a network archive, getUpsertQuery encodes the text fields with the Security
' instance, reads them into the query, then decodes them again. ReadByGuid and Search go through
' Read, which loads the first matching row. impostaParametriDaDefinizione copies values from a
' catalog definition, and the nested esenzioniNonAllineabili class, filled from an XML file per
' region, tells which codes must not be aligned. Insert, Update and Delete raise the
' exemption-updated event with codice on success, while InsertNet does not.
Imports ELBERIA.Error_Handler
Imports System.Xml

Partial Public Class Record_Esenzione
    Inherits Record_Esenzione_Base
    Implements INetRecord, IClinicalRecord
    'Definizione dei campi del record
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Guid of the patient the exemption belongs to: get_lista_esenzioni_paziente filters on this
    ''' column and Search matches it together with the SSN code.
    ''' </summary>
    Public Property codice As System.Guid Implements IClinicalRecord.codice
    Public esenzione As String
    ''' <summary>
    ''' Reads and writes the inherited ssn field, so base-class members and this property always see
    ''' the same value.
    ''' </summary>
    Public Property codice_ssn As String
        Get
            Return ssn
        End Get
        Set(value As String)
            ssn = value
        End Set
    End Property
    Public Property stampa_farmaci As String
    Public Property stampa_esami As String
    ''' <summary>
    ''' Backed by m_IDEsenzione, so the number is shared with the base-class members that use that
    ''' field.
    ''' </summary>
    Public Property numero As String
        Get
            Return m_IDEsenzione
        End Get
        Set(value As String)
            m_IDEsenzione = value
        End Set
    End Property
    Public Property codice_seltaren As String
    Public Property nota_cuf As String
    ''' <summary>
    ''' Kept as text although it holds a date: getUpsertQuery parses it with CDate, and
    ''' verificaSeEsenzionePersonalizzata compares it as text.
    ''' </summary>
    Public Property inizio_validita As String
    Public Property scadenza As Date
    Public Property valida As Boolean
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    ''' <summary>
    ''' Only written to the database when the archive is networked, and then with the current time
    ''' rather than this property's value.
    ''' </summary>
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    ''' <summary>
    ''' Set by impostaParametriDaDefinizione from its certificata argument; the one-argument
    ''' overload passes "N".
    ''' </summary>
    Public Property certificata_MeF As String
    '---------------------------------------------DICHIARAZIONE DELLE PROPRIETA' CALCOLATE-------------------------------------- 

    '---------------------------------------------DICHIARAZIONE DELLE PROPRIETA' PRIVATE---------------------------------------- 
    Public Const TableName As String = "seltaren_esenzioni"
    ''' <summary>
    ''' Starts as the TableName constant and is exposed to INetRecord through TableName1.
    ''' </summary>
    Private _myTableName As String = TableName
    ''' <summary>
    ''' Looks the SSN code up in the catalog through GB.MyDB, not through the connection passed to
    ''' the other methods; XmlIgnore keeps the serializer from reading it.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> ReadOnly Property presente_in_banca_dati() As String
        Get
            Return Record_tab_esenzioni.esenzione_presente_nel_catalogo(codice_ssn, GB.MyDB)
        End Get
    End Property

    ''' <summary>
    ''' One Security instance per record, used by both code and decode with the same False flag.
    ''' </summary>
    Private mySec As New Security

    ''' <summary>
    ''' codici delle fasce di reddito riportate nell'elenco delle esenzioni Regionali
    ''' </summary>
    ''' <remarks>
    ''' Codici non indicati nella BD SSN
    ''' </remarks>
    <Xml.Serialization.XmlIgnore()> Public Shared ReadOnly Property Codici_fasce_reddito_RER() As New List(Of String) _
        From {"RE1", "RE2", "RE3", "QB", "QM", "X01"}

    Private ReadOnly Property TableName1() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    ''' <summary>
    ''' Result text of the last operation: "OK" on success, "NF" from Read when no row matches and
    ''' from the constructor, otherwise whatever the database call returned.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Encodes in place only the seven text fields; dates, flags and base-class values are left as
    ''' they are, and getUpsertQuery pairs this call with decode so the object ends in plain form.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        'Codifica il codice secondo le regole pre impostate
        esenzione = mySec.code(esenzione, False)
        codice_ssn = mySec.code(codice_ssn, False)
        stampa_farmaci = mySec.code(stampa_farmaci, False)
        stampa_esami = mySec.code(stampa_esami, False)
        numero = mySec.code(numero, False)
        codice_seltaren = mySec.code(codice_seltaren, False)
        nota_cuf = mySec.code(nota_cuf, False)
    End Sub
    ''' <summary>
    ''' Reverses code on the same seven fields, so the two must be kept in step when a text field is
    ''' added.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        'Decodifica il record secondo le regole pre impostate
        esenzione = mySec.decode(esenzione, False)
        codice_ssn = mySec.decode(codice_ssn, False)
        stampa_farmaci = mySec.decode(stampa_farmaci, False)
        stampa_esami = mySec.decode(stampa_esami, False)
        numero = mySec.decode(numero, False)
        codice_seltaren = mySec.decode(codice_seltaren, False)
        nota_cuf = mySec.decode(nota_cuf, False)
    End Sub

    ''' <summary>
    ''' Each new instance gets a fresh rowguid, so an object meant to change an existing row must
    ''' receive the stored rowguid through ReadByGuid, Search or Load_Record before it is written;
    ''' codice stays Guid.Empty until set.
    ''' </summary>
    Sub New()
        'azzera le variabili
        rowguid = Guid.NewGuid

        esenzione = ""
        codice_ssn = ""
        stampa_esami = ""
        stampa_farmaci = ""
        numero = ""
        codice_seltaren = ""
        nota_cuf = ""

        ' The date literal is turned into text using the current culture's format, and
        ' getUpsertQuery parses it back with CDate under the same culture.
        inizio_validita = #1/1/1800#
        scadenza = #1/1/1800#

        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = #1/1/1800#
        certificata_MeF = ""

        ' Base-class values are reset here together with the ones declared in this class.
        tipo_esenzione = ""
        bloccata = False
        rc = "NF"
    End Sub
    ''' <summary>
    ''' Insert fills the audit data: the inserting user is taken from the connection only when
    ''' empty, both dates become Now, and the updating user is the connection user unless operatore
    ''' is given. On failure it returns rc without logging or raising the event.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional operatore As String = "", Optional ByVal loggable As Boolean = True) As String
        ' Inserisce il record senza controllore univoco lato server
        'Definisce i campi di default da immettere
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        inserimento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        aggiornamento_data = Now
        If operatore <> "" Then
            aggiornamento_medico = operatore
        End If
        Dim Query As String = getUpsertQuery(DB)
        rc = DB.ExecCommand(Query)
        If rc <> "OK" Then
            Return rc
        Else
            'Log
            scrivi_log(inserimento_data, TableName, rowguid, Query, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            GlobalEvents.raiseEsenzioniPazienteAggiornate(codice)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Interface entry point: no operator override and logging on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, "", True)
    End Function
    ''' <summary>
    ''' Unlike Insert, keeps the audit dates and inserting user already on the object, so loaded
    ''' values are written as they are; logs on success but raises no event.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL, Optional operatore As String = "", Optional ByVal loggable As Boolean = True) As String
        'Inserisce il record in versione net
        If operatore <> "" Then
            aggiornamento_medico = operatore
        End If
        Dim Query As String = getUpsertQuery(DB)
        rc = DB.ExecCommand(Query)
        If rc <> "OK" Then
            Return rc
        Else
            'Log
            scrivi_log(inserimento_data, TableName, rowguid, Query, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Stamps the current time and connection user, then lets UpdateNet replace the user with
    ''' operatore when one is given; the statement is always executed, never returned.
    ''' </summary>
    Function Update(ByRef DB As SQL, Optional operatore As String = "", Optional ByVal loggable As Boolean = True) As String
        'Aggiorna il record senza controllore univoco lato server
        'memorizza anche la data dell'ultimo aggiornamento e l'ultimo operatore che ha modificato questo record
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB, operatore, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Interface entry point: executes the statement with logging on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, "", False, True)
    End Function
    ''' <summary>
    ''' The update log is written whatever rc is, while the event is raised only when rc is "OK".
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL, Optional operatore As String = "", Optional return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        'memorizza l'ultimo operatore che ha modificato questo record
        If operatore <> "" Then
            aggiornamento_medico = operatore
        End If
        'Genera la query
        Dim Query As String = getUpsertQuery(DB)

        ' With return_script the statement is returned with a trailing semicolon and nothing is
        ' executed, logged or raised, though getUpsertQuery has already run code and decode.
        If return_script Then Return Query + ";"

        'Lancia la query
        rc = DB.ExecCommand(Query)

        'Log
        scrivi_log(aggiornamento_data, TableName, rowguid, Query, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        If rc = "OK" Then
            GlobalEvents.raiseEsenzioniPazienteAggiornate(codice)
        End If
        Return rc
    End Function
    '#########################INIZIO AREA FUNZIONI DI CANCELLAZIONE################################################
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        ' Interface entry point: deletion type "AUT" unless given, logging on.
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' Deletes the row physically by rowguid and then records the deletion in
    ''' seltaren_cancellazioni; the value returned after a successful delete is the rc of that
    ''' second insert, so a non-"OK" result does not prove the row still exists.
    ''' </summary>
    Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        ' Cancella il record

        ' il tipo di cancellazione ha due valori possibili
        'AUT	Cancellazione automatica o eseguita da remoto (db)
        'UTE	Cancellazione manuale eseguita da un utente 


        'memorizza anche la data dell'ultimo aggiornamento e l'ultimo operatore che ha modificato questo record
        aggiornamento_data = Now
        ' Audit values are set before the delete so the log and the cancellation row carry the
        ' deleting user and time.
        aggiornamento_medico = DB.CodiceFiscaleUtente

        ' definizione della query di cancellazione fisica
        Dim strSQL As String = "DELETE FROM seltaren_esenzioni " & _
                                " WHERE rowguid = '{" + rowguid.ToString + "}'"

        'Lancia la query
        rc = DB.ExecCommand(strSQL)

        'Log
        scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)

        ' A failed delete is returned at once and no cancellation row is written.
        If rc <> "OK" Then
            Return rc
        Else
            ' The event is raised as soon as the delete succeeds, before the cancellation row is
            ' written.
            GlobalEvents.raiseEsenzioniPazienteAggiornate(codice)
            'registrazione in locale in tabella delle cancellazioni 
            strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " & _
                            "VALUES(" & SQLString(TableName, 0, True) & "," & _
                            SQLGuid(rowguid) & "," & _
                            SQLDateTime(aggiornamento_data) & "," & _
                            SQLString(aggiornamento_medico, 0, True) & "," & _
                            SQLString(tipo_canc, 0, True) & ")"
            ' Table name, deleted rowguid, time, user and deletion type are stored so the removal
            ' can be traced later.
            rc = DB.ExecCommand(strSQL)
            Return rc
        End If
    End Function
    '#########################INIZIO AREA FUNZIONI DI LETTURA######################################################

    Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        ' reads the record from the database and put it into the public properties
        Dim strSQL As String = "SELECT * FROM seltaren_esenzioni" & _
                               " WHERE rowguid = '" & _rowguid.ToString & "'"
        ' Result is "OK" after loading, "NF" when no row has that guid, or the getView error text.
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Needs both the SSN code and the patient guid to match; with a network archive the code is
    ''' encoded first, because stored values are encoded there.
    ''' </summary>
    Function Search(ByVal codiceSsn As String, ByVal _rowguid As System.Guid, ByRef DB As SQL) As String
        'Ricerca un record nella tabella
        'per Ricerca per campi diversi dalla chive è necessario ritornare un guid
        If DB.Archivio_Rete <> "" Then codiceSsn = mySec.code(codiceSsn, False)
        ' Single quotes are doubled so a code containing a quote stays inside the SQL literal.
        Dim strSQL As String = "SELECT * FROM seltaren_esenzioni" & _
                               " WHERE codice_Ssn = '" & codiceSsn.Replace("'", "''") & "' and codice = '" & _rowguid.ToString & "'"


        rc = Read(strSQL, DB)
        Return rc

    End Function
    ''' <summary>
    ''' Loads only row 0 even when the query returns several, and on a getView failure leaves the
    ''' properties as they were.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        ' reads the record from the database and put it into the public properties
        Dim dView As myDataView = Nothing
        rc = DB.getView(dView, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            ' Load_Record fills the properties from the first row and its rc becomes the result.
            If dView.Count > 0 Then
                'esegue il loading del record nelle caratteristiche del record
                rc = Load_Record(dView, DB, 0)
            Else
                ' An empty result is reported as "NF" without touching the properties.
                rc = "NF"
            End If
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Order matters: code runs before the fields are read and decode after, so with a network
    ''' archive the query holds encoded text while the object returns to plain values.
    ''' </summary>
    Private Function getUpsertQuery(DB As SQL) As String
        Dim q As New query_builder

        If DB.Archivio_Rete <> "" Then code()
        q.campi.Add("rowguid", SQLGuid(rowguid))
        q.campi.Add("codice", SQLGuid(codice))
        q.campi.Add("esenzione", SQLString(esenzione, 0, True))
        q.campi.Add("numero", SQLString(numero, 0, True))
        q.campi.Add("codice_seltaren", SQLString(codice_seltaren, 0, True))
        q.campi.Add("nota_cuf", SQLString(nota_cuf, 0, True))
        q.campi.Add("codice_ssn", SQLString(codice_ssn, 0, True))
        q.campi.Add("stampa_farmaci", SQLString(stampa_farmaci, 0, True))
        q.campi.Add("stampa_esami", SQLString(stampa_esami, 0, True))
        q.campi.Add("tipo_esenzione", SQLString(tipo_esenzione, 0, True))
        q.campi.Add("certificata_MeF", SQLString(certificata_MeF, 0, True))
        q.campi.Add("alias", SQLString(m_Codice_Alias_DB, 0, True))
        q.campi.Add("totale", SQLString(_totale, 0, True))
        q.campi.Add("status", SQLString(BoolToString(status), 0, True))
        q.campi.Add("biffatura_R", SQLString(m_Biffatura_R_DB, 0, True))
        q.campi.Add("codice_regione ", SQLString(codice_regione, 0, True))
        q.campi.Add("personalizzata ", SQLString(BoolToString(personalizzata), 0, True))
        q.campi.Add("bloccata ", SQLString(BoolToString(bloccata), 0, True))
        q.campi.Add("max_pezzi", SQLInteger(max_pezzi))
        q.campi.Add("sesso", SQLInteger(sesso))
        q.campi.Add("aperta_farmaci ", SQLString(BoolToString(EsenzioneAperta_Farmaci), 0, True))
        q.campi.Add("aperta_prestazioni", SQLString(BoolToString(EsenzioneAperta_Prestazioni), 0, True))
        q.campi.Add("valida", SQLString(BoolToString(valida), 0, True))
        ' CDate throws on text that is not a date, for example an empty string, so inizio_validita
        ' must hold a parsable date before any write.
        q.campi.Add("inizio_validita", SQLDateTime(CDate(inizio_validita)))
        q.campi.Add("scadenza", SQLDateTime(scadenza))
        q.campi.Add("aggiornamento_data", SQLDateTime(aggiornamento_data))
        q.campi.Add("aggiornamento_medico", SQLString(aggiornamento_medico, 0, True))
        q.campi.Add("inserimento_data", SQLDateTime(inserimento_data))
        q.campi.Add("inserimento_medico", SQLString(inserimento_medico, 0, True))
        q.campi.Add("codice_banca_dati", SQLString(codice_banca_dati, 0, True))
        q.campi.Add("cim", SQLString(cim, 0, True))
        ' token_postazione is always written as an empty string.
        q.campi.Add("token_postazione", "''")

        If DB.Archivio_Rete <> "" Then
            decode()
            ' Sync time is added only for a network archive and is not copied back into
            ' ultima_sincronizzazione.
            q.campi.Add("ultima_sincronizzazione", SQLDateTime(Now()))
        End If

        Return q.upsertQuery(TableName, "", False)
    End Function
    ''' <summary>
    ''' imposta i parametri dell'esenzione correttamente prendendoli dalla definizione in banca dati di sistema
    ''' </summary>
    ''' <param name="certificata">
    '''  flag stato certificazione MEF solo equivalente a stato_banca_dati_standard.certificazione_MEF
    ''' </param>
    Public Function impostaParametriDaDefinizione(ByVal record_definizione As Record_tab_esenzioni, ByVal certificata As String) As Boolean
        'differenza tra chiamate "implementate come :"
        '"con e senza certificazione" e la chiamata a upgrade senza certificazione che viene esplicitamente indicata come AGGIORNATA

        Dim modificato As Boolean = False

        ' Or evaluates both sides, so every field is compared and copied even after an earlier
        ' change was found; if only nota_cuf differs, each other setCompare returns False, that
        ' one returns True, and modificato stays True to the end.
        modificato = modificato Or setCompare(esenzione, record_definizione.nome)
        modificato = modificato Or setCompare(codice_ssn, record_definizione.ssn)
        modificato = modificato Or setCompare(stampa_farmaci, record_definizione.stampa_farmaci)
        modificato = modificato Or setCompare(stampa_esami, record_definizione.stampa_esami)
        modificato = modificato Or setCompare(codice_seltaren, record_definizione.codici)
        modificato = modificato Or setCompare(nota_cuf, record_definizione.nota_cuf)
        ' The definition keeps valida as text, so it is turned into a Boolean before comparing.
        modificato = modificato Or setCompare(valida, ValidateData.StringToBool(record_definizione.valida))


        ' The certification flag comes from the argument, not from the definition.
        modificato = modificato Or setCompare(certificata_MeF, certificata)
        modificato = modificato Or setCompare(codice_regione, record_definizione.codice_regione)

        modificato = modificato Or setCompare(max_pezzi, record_definizione.max_pezzi)
        modificato = modificato Or setCompare(sesso, record_definizione.sesso)
        modificato = modificato Or setCompare(status, record_definizione.status)
        modificato = modificato Or setCompare(EsenzioneAperta_Farmaci, record_definizione.EsenzioneAperta_Farmaci)
        modificato = modificato Or setCompare(EsenzioneAperta_Prestazioni, record_definizione.EsenzioneAperta_Prestazioni)
        modificato = modificato Or setCompare(personalizzata, record_definizione.personalizzata)
        modificato = modificato Or setCompare(codice_banca_dati, record_definizione.codice_banca_dati)
        modificato = modificato Or setCompare(cim, record_definizione.cim)
        modificato = modificato Or setCompare(tipo_esenzione, record_definizione.tipo_esenzione)
        modificato = modificato Or setCompare(m_Codice_Alias_DB, record_definizione.m_Codice_Alias_DB)
        modificato = modificato Or setCompare(m_Biffatura_R_DB, record_definizione.m_Biffatura_R_DB)
        modificato = modificato Or setCompare(totale, record_definizione.totale)


        ' Only when something changed are the time and the active user's fiscal code stamped;
        ' nothing is saved, so the caller must still call Update or UpdateNet.
        If modificato Then
            aggiornamento_data = Now()
            aggiornamento_medico = GB.UtenteAttivo.codice_fiscale
        End If
        Return modificato

    End Function
    ''' <summary>
    ''' Uses "N" as certification flag and discards the changed/unchanged result.
    ''' </summary>
    Public Sub impostaParametriDaDefinizione(ByVal record_definizione As Record_tab_esenzioni)
        impostaParametriDaDefinizione(record_definizione, "N")
    End Sub
    ''' <summary>
    ''' Returns True at the first difference from the reference: per association type it compares
    ''' Biffatura_R, the text to print and the indexed value, then a fixed set of fields.
    ''' </summary>
    Public Function verificaSeEsenzionePersonalizzata(ByVal esenzione_riferimento As Record_Esenzione) As Boolean
        'confronta l'esenzione con quella di riferimento per stabilire se è stata personalizzata
        For Each tipo As EnumTipoAssociazioneEsenzione In [Enum].GetValues(GetType(EnumTipoAssociazioneEsenzione))
            ' Biffatura_R is compared for every type whatever the print text is.
            If Biffatura_R(tipo) <> esenzione_riferimento.Biffatura_R(tipo) Then Return True
            ' Me(tipo) reads the default indexed property for this association type.
            Dim valore As String = Me(tipo)
            Dim valore_riferimento As String = esenzione_riferimento(tipo)
            ' InfoEsenzioneDaStampare does not depend on tipo, so this check gives the same answer
            ' on every pass.
            If InfoEsenzioneDaStampare <> esenzione_riferimento.InfoEsenzioneDaStampare Then Return True
            ' When the print text starts with "03" or "04" the indexed values are not compared.
            If Not (InfoEsenzioneDaStampare.StartsWith("03") Or InfoEsenzioneDaStampare.StartsWith("04")) Then
                If valore <> valore_riferimento Then Return True
            End If
        Next
        ' The personalizzata flag alone is enough to return True.
        If personalizzata Or inizio_validita <> esenzione_riferimento.inizio_validita Or max_pezzi <> esenzione_riferimento.max_pezzi Or tipo_esenzione_en <> esenzione_riferimento.tipo_esenzione_en Or totale <> esenzione_riferimento.totale Or valida <> esenzione_riferimento.valida Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a dictionary of all exemptions of a patient keyed by rowguid; the rc of getView is
    ''' not checked, and each record is loaded through GB.MyDB rather than the DB argument.
    ''' </summary>
    Public Shared Function get_lista_esenzioni_paziente(ByVal guid_paziente As Guid, ByRef DB As SQL) As Dictionary(Of Guid, Record_Esenzione)
        Dim dv As New myDataView
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_esenzioni WHERE codice = " & SQLString(guid_paziente.ToString, 0, True)
        Dim rc As String = DB.getView(dv, strSQL, TableName)
        Dim lista_esenzioni As New Dictionary(Of Guid, Record_Esenzione)

        For i = 0 To dv.Count - 1
            Dim re As New Record_Esenzione
            re.Load_Record(dv, GB.MyDB, i)
            ' Dictionary.Add throws if two rows share a rowguid.
            lista_esenzioni.Add(re.rowguid, re)
        Next
        Return lista_esenzioni
    End Function
    ''' <summary>
    ''' When a property is passed ByRef, VB copies its value in and writes it back after the call,
    ''' so the assignment here also updates properties; the comparison is late-bound on Object.
    ''' </summary>
    Private Function setCompare(ByRef field_value As Object, ByVal new_value As Object) As Boolean
        'resituisce true se c'è stata una modifica di valore e aggiorna il campo field_value
        If field_value <> new_value Then
            field_value = new_value
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Two rule lists for codes excluded from alignment: exact codes in uguale and prefixes in
    ''' iniziaCon.
    ''' </summary>
    Public Class esenzioniNonAllineabili
        Public uguale As New Generic.List(Of String)
        Public iniziaCon As New Generic.List(Of String)

        ''' <summary>
        ''' With uguale {"A","B"}, iniziaCon {"C"} and column x the result is "x IN ('A', 'B') OR x
        ''' LIKE 'C%'"; both lists empty give "", and since there are no outer parentheses a caller
        ''' joining it with AND must add them.
        ''' </summary>
        Public Function getSqlClause(ByVal column_name As String) As String
            Dim res As String = ""
            If uguale.Count > 0 Then
                For Each value As String In uguale
                    If res <> "" Then res &= ", "
                    res &= "'" & value.Replace("'", "''") & "'"
                Next
                If res <> "" Then res = column_name & " IN (" & res & ")"
            End If
            If iniziaCon.Count > 0 Then

                For Each value As String In iniziaCon
                    If res <> "" Then res &= " OR "
                    res &= column_name & " LIKE '" & value.Replace("'", "''") & "%'"
                Next
            End If
            Return res
        End Function
        ''' <summary>
        ''' Indica se l'esenzione tra quelle definite è esente da allineamento in base alle regole del titolare
        ''' </summary>
        Public Function isEsenzioneAllineabile(ByVal codice_ssn_esenzione As String) As Boolean
            'returna TRUE se l'esenzione è allineabile
            'returns FALSE  se l'esenzione NON può essere allineata
            If uguale.Contains(codice_ssn_esenzione) Then Return False

            ' Prefixes match case-insensitively after a trailing % is removed, so "ab%" excludes
            ' "AB7", while the exact check above is case-sensitive.
            For Each value As String In iniziaCon
                If codice_ssn_esenzione.ToUpper.StartsWith(value.ToUpper.TrimEnd("%")) Then Return False
            Next

            Return True
        End Function

    End Class
    ''' <summary>
    ''' Rehonrefs list of esenzioni that can't be shared 
    ''' </summary>
    ''' <remarks>
    ''' la funzionalità è quella di lasciare inalterate per gli RPC alcune esenzioni e le rispoetive definizioni del catalogo.
    ''' Per fare ciò si utilizza un file che riporta tutte le esenzioni da escludere dalla sincronizzazione e le righe di fasce di reddito vecchie.
    ''' </remarks>
    Public Shared Function getEsenzioniNonAllineabili() As esenzioniNonAllineabili
        ' Reads esenzioni_non_allineabili.xml from the setup directory, keeping rules under
        ' regione elements whose code is "*" or the holder's Regione3; any error is logged and an
        ' empty object is returned, which makes every code alignable and getSqlClause return "".
        Try
            Dim res As New esenzioniNonAllineabili
            Dim xml As New XmlDocument
            ' With no resolver set, external resources referenced by the file are not fetched.
            xml.XmlResolver = Nothing
            xml.Load(IO.Path.Combine(GB.SetupDirectory, "esenzioni_non_allineabili.xml"))
            ' Regione3 is inserted into the XPath literal, so both wildcard and region-specific
            ' rules are collected in one query.
            Dim ugualeNodes As XmlNodeList = xml.SelectNodes(String.Format("//regione[@code=""*"" or @code = ""{0}""]/ugualeA/item/@value", GB.obj_Titolare.Regione3))
            Dim iniziaConNodes As XmlNodeList = xml.SelectNodes(String.Format("//regione[@code=""*"" or @code = ""{0}""]/iniziaCon/item/@value", GB.obj_Titolare.Regione3))
            ' Empty value attributes are skipped so they cannot become rules matching everything.
            For Each attributeNode As XmlAttribute In ugualeNodes
                If Not String.IsNullOrEmpty(attributeNode.Value) Then
                    res.uguale.Add(attributeNode.Value)
                End If
            Next
            For Each attributeNode As XmlAttribute In iniziaConNodes
                If Not String.IsNullOrEmpty(attributeNode.Value) Then
                    res.iniziaCon.Add(attributeNode.Value)
                End If
            Next
            Return res
        Catch ex As Exception
            LogApplicativo.Error("Record_Esenzione.getEsenzioniNonAllineabili - errore durante il caricamento delle definizioni" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            Return New esenzioniNonAllineabili
        End Try

    End Function
    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone shares the same Security instance and any
    ''' other referenced objects with the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone, IClinicalRecord.clone
        Return Me.MemberwiseClone
    End Function

End Class

''' <summary>
''' Represents one row of seltaren_immunizzazioni and moves it between memory and the database
''' through SQL text run by DB.ExecCommand and DB.getView. Saving is two steps: Insert or InsertNet
''' creates a row holding only rowguid and the insert stamp, then UpdateNet rewrites every column of
''' the row with that rowguid. Reads go through ReadByGuid or CercaRecordSOLE into Read and then
''' Load_Record, while the shared getElencoVaccinazioni builds one object per returned row. When
''' DB.Archivio_Rete is not empty, eight text fields pass through mySec.code before they are written
''' and through decode after a write or a load, so in memory they stay in their uncoded form. Each
''' operation returns a status string, such as "OK", "NF" or whatever DB.ExecCommand returned, and
''' usually also keeps it in rc.
''' </summary>
Public Class Record_Immunizzazione
    Inherits ELBERIA.SerializableData
    Implements INetRecord

    ''' <summary>
    ''' Key of the row: every UPDATE, DELETE and ReadByGuid matches on it, and New gives it a fresh
    ''' Guid so a new object already has its key before Insert.
    ''' </summary>
    Public Property rowguid As Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' getElencoVaccinazioni filters this column by guidPaziente and CercaRecordSOLE matches it
    ''' against guid_paziente. New sets it to Guid.Empty, and Load_Record keeps the current value
    ''' when the column is DBNull.
    ''' </summary>
    Public Property codice As Guid
    ''' <summary>
    ''' This field and the next seven, through multipla, are the only ones that code and decode
    ''' convert.
    ''' </summary>
    Public Property codice_categoria As String
    Public Property categoria As String
    Public Property codice_stato As String
    Public Property stato As String
    Public Property codice_indicatore As String
    Public Property indicatore As String
    Public Property note As String
    Public Property multipla As String
    ''' <summary>
    ''' This is the date that getElencoVaccinazioni filters by range and that the CercaRecordSOLE
    ''' fallback compares against data_somministrazione.
    ''' </summary>
    Public Property data_ultima As Date
    Public Property data_successiva As Date
    Public Property data_rendicontazione As Date
    Public Property a_rischio As String
    Public Property codice_rischio As String
    Public Property descrizione_rischio As String
    Public Property tariffa As Double
    Public Property campagna_vaccinale As String
    Public Property incluso_in_report As String
    Public Property stato_invio As String
    Public Property codice_record As String
    ''' <summary>
    ''' Filled by crea_codice_report_sole from the holder's data and campagna_vaccinale.
    ''' </summary>
    Public Property codice_report_vaccinazioni As String
    Public Property fornito_da_ASL As String
    Public Property lotto_vaccino As String
    Public Property tipo_influenzale As String
    Public Property tipo_influenzale_descrizione As String
    Public Property farmaco_nome As String
    Public Property farmaco_aic As String
    Public Property farmaco_atc As String
    Public Property farmaco_data_scadenza As DateTime
    ''' <summary>
    ''' Written and read through Math.Max(1, ...), so the stored and loaded value is never below 1.
    ''' </summary>
    Public Property dose_somministrata As Integer
    ''' <summary>
    ''' Stored as text through ValidateData.BoolToString and read back through StringToBool.
    ''' </summary>
    Public Property mancata_somministrazione As Boolean
    Public Property mancata_somministrazione_codice As String
    Public Property mancata_somministrazione_descrizione As String
    Public Property reazione_avversa As String
    Public Property reazione_avversa_codice As String
    Public Property reazione_avversa_data As DateTime
    Public Property sito_somministrazione As String
    Public Property sito_somministrazione_codice As String
    Public Property via_somministrazione As String
    Public Property via_somministrazione_codice As String

    Public Property ppip_codice As String
    Public Property ppip_descrizione As String
    Public Property responsabile_nome As String
    Public Property responsabile_cognome As String
    Public Property responsabile_CF As String

    Public Property compilatore_nome As String
    Public Property compilatore_cognome As String
    Public Property compilatore_CF As String
    ''' <summary>
    ''' New does not set metodo_pagamento, metodo_pagamento_codice, condizione_sanitaria_rischio,
    ''' condizione_sanitaria_rischio_codice or CF_check, so they hold Nothing until they are
    ''' assigned or loaded.
    ''' </summary>
    Public Property metodo_pagamento As String
    Public Property metodo_pagamento_codice As String

    Public Property condizione_sanitaria_rischio As String
    Public Property condizione_sanitaria_rischio_codice As String

    Public Property CF_check As String

    ''' <summary>
    ''' inserimento_* are stamped by Insert and InsertNet, and aggiornamento_* by Update and Delete.
    ''' UpdateNet writes all four as they stand.
    ''' </summary>
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    ''' <summary>
    ''' UpdateNet never writes this property. On a networked archive it sets the column to the
    ''' current time instead, and Load_Record reads the column back into this property.
    ''' </summary>
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione

    Public Property PaS As String
    Public Property catalogo As String

    ''' <summary>
    ''' Used for getView and for the deletion log. The SQL statements spell the table name
    ''' literally, so a rename must change both the constant and those strings.
    ''' </summary>
    Public Const TableName As String = "seltaren_immunizzazioni"
    ''' <summary>
    ''' Private, so the value can be reached only through the INetRecord interface. It returns the
    ''' field copied from the constant.
    ''' </summary>
    Private ReadOnly Property iTableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    Private _myTableName As String = TableName

    ''' <summary>
    ''' Holds the status of the last operation. XmlIgnore keeps it out of XML serialization, and New
    ''' starts it at "NF".
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' A separate instance for each record, used by code, decode and the encoded category in
    ''' CercaRecordSOLE.
    ''' </summary>
    Private mySec As New Security

    ''' <summary>
    ''' Replaces each of the eight fields in place with mySec.code of its value. Nothing records
    ''' whether the fields are currently coded, so each call must be paired with decode, as
    ''' UpdateNet does around its write.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        codice_categoria = mySec.code(codice_categoria)
        categoria = mySec.code(categoria)
        codice_stato = mySec.code(codice_stato)
        stato = mySec.code(stato)
        indicatore = mySec.code(indicatore)
        codice_indicatore = mySec.code(codice_indicatore)
        note = mySec.code(note)
        multipla = mySec.code(multipla)

    End Sub

    ''' <summary>
    ''' Reverses code on the same eight fields. UpdateNet calls it after building or running its
    ''' statement, and Load_Record calls it after copying a row, on networked archives only.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        codice_categoria = mySec.decode(codice_categoria)
        categoria = mySec.decode(categoria)
        codice_stato = mySec.decode(codice_stato)
        stato = mySec.decode(stato)
        indicatore = mySec.decode(indicatore)
        codice_indicatore = mySec.decode(codice_indicatore)
        note = mySec.decode(note)
        multipla = mySec.decode(multipla)

    End Sub

    ''' <summary>
    ''' Starts every shown string at "" except the ones noted at metodo_pagamento, and gives the
    ''' date fields a fixed early date, so a fresh object can be passed to UpdateNet without DBNull
    ''' handling.
    ''' </summary>
    Public Sub New()
        ' inizializza l'identificativo univoco
        rowguid = System.Guid.NewGuid()
        codice = System.Guid.Empty

        ' imposta le stringhe a vuoto
        codice_categoria = ""
        categoria = ""
        codice_stato = ""
        stato = ""
        codice_indicatore = ""
        indicatore = ""
        note = ""
        multipla = ""
        a_rischio = ""
        tariffa = 0

        ' data_ultima, data_successiva, data_rendicontazione, farmaco_data_scadenza,
        ' ultima_sincronizzazione and reazione_avversa_data all start at this same fixed date.
        data_ultima = #1/1/1800#
        data_successiva = #1/1/1800#
        data_rendicontazione = #1/1/1800#

        farmaco_data_scadenza = #1/1/1800#

        inserimento_medico = ""
        aggiornamento_medico = ""
        ' Both stamps start at construction time. Insert and Update overwrite them when they run.
        inserimento_data = Now()
        aggiornamento_data = Now()
        ultima_sincronizzazione = #1/1/1800#
        campagna_vaccinale = ""
        ' incluso_in_report, fornito_da_ASL and PaS are the flags that default to "N".
        incluso_in_report = "N"
        codice_rischio = ""
        descrizione_rischio = ""
        stato_invio = ""
        codice_record = ""
        codice_report_vaccinazioni = ""
        fornito_da_ASL = "N"
        lotto_vaccino = ""
        tipo_influenzale = ""
        tipo_influenzale_descrizione = ""
        farmaco_nome = ""
        farmaco_aic = ""
        farmaco_atc = ""
        ppip_codice = ""
        PaS = "N"
        ppip_descrizione = ""
        responsabile_nome = ""
        responsabile_cognome = ""
        responsabile_CF = ""
        catalogo = ""
        ' Starts at 1, which agrees with the lower bound UpdateNet and Load_Record apply.
        dose_somministrata = 1
        mancata_somministrazione = False
        mancata_somministrazione_codice = ""
        mancata_somministrazione_descrizione = ""
        reazione_avversa = ""
        reazione_avversa_codice = ""
        reazione_avversa_data = #1/1/1800#
        sito_somministrazione = ""
        sito_somministrazione_codice = ""
        via_somministrazione = ""
        via_somministrazione_codice = ""

        compilatore_nome = ""
        compilatore_cognome = ""
        compilatore_CF = ""
        ' rc stays "NF" until a read or write replaces it.
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Runs a minimal INSERT and then Update to write every column. If the INSERT fails, its status
    ''' is returned and Update never runs.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        inserimento_data = Now()
        ' This assignment runs after the check above, so after these lines inserimento_medico
        ' equals DB.CodiceFiscaleUtente whatever it held before.
        inserimento_medico = DB.CodiceFiscaleUtente

        ' The Guid is written as a braced string literal, the same form the WHERE clauses in
        ' UpdateNet, Delete and ReadByGuid use, so the follow-up update finds this row.
        Dim strSQL As String = "INSERT seltaren_immunizzazioni " & _
                    "(rowguid,inserimento_data,inserimento_medico)" & _
                    " VALUES('{" & rowguid.ToString & "}'," & _
                    ValidateData.SQLDateTime(inserimento_data) & "," & _
                    ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            ' Going through Update also stamps aggiornamento_data and aggiornamento_medico before
            ' the full write.
            rc = Me.Update(DB)
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Same two steps as Insert, but it calls UpdateNet directly, so aggiornamento_data and
    ''' aggiornamento_medico keep whatever values they already hold.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        inserimento_data = Now()
        inserimento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String = "INSERT seltaren_immunizzazioni " & _
                    "(rowguid,inserimento_data,inserimento_medico)" & _
                    " VALUES('{" & rowguid.ToString & "}'," & _
                    ValidateData.SQLDateTime(inserimento_data) & "," & _
                    ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Me.UpdateNet(DB, False)
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Interface form without return_script. It always executes the statement instead of returning
    ''' it.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String _
                        Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False)
    End Function
    ''' <summary>
    ''' Stamps the update time and user, then delegates the full write to UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = Me.UpdateNet(DB, False)

        Return rc
    End Function

    ''' <summary>
    ''' Builds a single UPDATE that sets every mapped column of the row matched by rowguid.
    ''' token_postazione is always set to ''.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim strSQL As String = ""
        ' This local hides the property of the same name inside this method. It holds either "" or
        ' a ready SQL fragment starting with a comma.
        Dim ultima_sincronizzazione As String = ""

        ' On a networked archive the eight fields are coded before the string is built, so the
        ' statement carries coded values, and the sync column gets the current time.
        If DB.Archivio_Rete <> "" Then
            code()
            ultima_sincronizzazione = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)

        End If


        ' The optional sync fragment is appended right after token_postazione. Because it carries
        ' its own leading comma, leaving it empty still gives a valid SET list.
        strSQL = "UPDATE seltaren_immunizzazioni " & _
                    "set codice = " & ValidateData.SQLGuid(codice) & "," & _
                    "codice_categoria = " & ValidateData.SQLString(codice_categoria) & "," & _
                    "categoria = " & ValidateData.SQLString(categoria) & "," & _
                    "codice_stato = " & ValidateData.SQLString(codice_stato) & "," & _
                    "stato = " & ValidateData.SQLString(stato) & "," & _
                    "codice_indicatore = " & ValidateData.SQLString(codice_indicatore) & "," & _
                    "indicatore = " & ValidateData.SQLString(indicatore) & "," & _
                    "note = " & ValidateData.SQLString(note) & "," & _
                    "multipla = " & ValidateData.SQLString(multipla) & "," & _
                    "a_rischio = " & ValidateData.SQLString(a_rischio) & "," & _
                    "tariffa = " & ValidateData.SQLDouble(tariffa) & "," & _
                    "data_ultima = " & ValidateData.SQLDateTime(data_ultima) & "," & _
                    "data_successiva = " & ValidateData.SQLDateTime(data_successiva) & "," & _
                    "data_rendicontazione = " & ValidateData.SQLDateTime(data_rendicontazione) & "," & _
                    "campagna_vaccinale = " & ValidateData.SQLString(campagna_vaccinale) & "," & _
                    "incluso_in_report = " & ValidateData.SQLString(incluso_in_report) & "," & _
                    "stato_invio = " & ValidateData.SQLString(stato_invio) & "," & _
                    "codice_rischio = " & ValidateData.SQLString(codice_rischio) & "," & _
                    "descrizione_rischio = " & ValidateData.SQLString(descrizione_rischio) & "," & _
                    "codice_record = " & ValidateData.SQLString(codice_record) & "," & _
                    "codice_report_vaccinazioni = " & ValidateData.SQLString(codice_report_vaccinazioni) & "," & _
                    "fornito_da_ASL = " & ValidateData.SQLString(fornito_da_ASL) & "," & _
                    "lotto_vaccino = " & ValidateData.SQLString(lotto_vaccino) & "," & _
                    "tipo_influenzale = " & ValidateData.SQLString(tipo_influenzale) & "," & _
                    "tipo_influenzale_descrizione = " & ValidateData.SQLString(tipo_influenzale_descrizione) & "," & _
                    "farmaco_nome = " & ValidateData.SQLString(farmaco_nome) & "," & _
                    "farmaco_aic = " & ValidateData.SQLString(farmaco_aic) & "," & _
                    "farmaco_atc = " & ValidateData.SQLString(farmaco_atc) & "," & _
                    "farmaco_data_scadenza = " & ValidateData.SQLDateTime(farmaco_data_scadenza) & "," & _
                    "dose_somministrata = " & ValidateData.SQLInteger(Math.Max(1, dose_somministrata)) & "," & _
                    "mancata_somministrazione = " & ValidateData.SQLString(ValidateData.BoolToString(mancata_somministrazione)) & "," & _
                    "mancata_somministrazione_codice = " & ValidateData.SQLString(mancata_somministrazione_codice) & "," & _
                    "mancata_somministrazione_descrizione = " & ValidateData.SQLString(mancata_somministrazione_descrizione) & "," & _
                    "sito_somministrazione_codice = " & ValidateData.SQLString(sito_somministrazione_codice) & "," & _
                    "sito_somministrazione = " & ValidateData.SQLString(sito_somministrazione) & "," & _
                    "via_somministrazione_codice = " & ValidateData.SQLString(via_somministrazione_codice) & "," & _
                    "via_somministrazione = " & ValidateData.SQLString(via_somministrazione) & "," & _
                    "reazione_avversa = " & ValidateData.SQLString(reazione_avversa) & "," & _
                    "reazione_avversa_codice = " & ValidateData.SQLString(reazione_avversa_codice) & "," & _
                    "reazione_avversa_data = " & ValidateData.SQLDateTime(reazione_avversa_data) & "," & _
                    "ppip_codice = " & ValidateData.SQLString(ppip_codice) & "," & _
                    "ppip_descrizione = " & ValidateData.SQLString(ppip_descrizione) & "," & _
                    "responsabile_nome = " & ValidateData.SQLString(responsabile_nome) & "," & _
                    "responsabile_cognome = " & ValidateData.SQLString(responsabile_cognome) & "," & _
                    "responsabile_CF = " & ValidateData.SQLString(responsabile_CF) & "," & _
                    "compilatore_nome = " & ValidateData.SQLString(compilatore_nome) & "," & _
                    "compilatore_cognome = " & ValidateData.SQLString(compilatore_cognome) & "," & _
                    "compilatore_CF = " & ValidateData.SQLString(compilatore_CF) & "," & _
                    "condizione_sanitaria_rischio = " & ValidateData.SQLString(condizione_sanitaria_rischio) & "," & _
                    "condizione_sanitaria_rischio_codice = " & ValidateData.SQLString(condizione_sanitaria_rischio_codice) & "," & _
                    "metodo_pagamento = " & ValidateData.SQLString(metodo_pagamento) & "," & _
                    "metodo_pagamento_codice = " & ValidateData.SQLString(metodo_pagamento_codice) & "," & _
                    "CF_check = " & ValidateData.SQLString(CF_check) & "," & _
                    "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & _
                    "inserimento_medico = " & ValidateData.SQLString(inserimento_medico) & "," & _
                    "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                    "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & "," & _
                    "PaS = " & ValidateData.SQLString(PaS) & "," & _
                    "catalogo = " & ValidateData.SQLString(catalogo) & "," & _
                    "token_postazione = ''" & _
                    ultima_sincronizzazione & _
                    " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' With return_script the statement is returned here with a trailing ";" and is not
        ' executed. rc is left unchanged, and on a networked archive the eight fields are decoded
        ' first.
        If return_script = True Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        Else
            ' The result of ExecCommand becomes both rc and the return value.
            rc = DB.ExecCommand(strSQL)
        End If

        ' Runs whether or not the UPDATE succeeded, so the in-memory fields return to their
        ' uncoded values after every executed write.
        If DB.Archivio_Rete <> "" Then decode()
        Return rc

    End Function

    ''' <summary>
    ''' The deletion is logged in seltaren_cancellazioni only when the DELETE returned "OK". The log
    ''' records the table, the key, the user, the time and tipo_canc (default "AUT").
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        ' These stamps become the time and user written into the deletion log below.
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String = "DELETE FROM seltaren_immunizzazioni " & _
                    " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)

        If rc <> "OK" Then
            Return rc
        Else
            strSQL = "INSERT seltaren_cancellazioni " & _
                        "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" & _
                        " VALUES(" & _
                        ValidateData.SQLString(TableName) & "," & _
                        ValidateData.SQLGuid(rowguid) & "," & _
                        ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                        ValidateData.SQLString(aggiornamento_medico) & "," & _
                        ValidateData.SQLString(tipo_canc) & ")"
            ' The log insert's status is what gets returned. If the DELETE succeeds but the log
            ' insert fails, the caller gets the log's error even though the row is already gone.
            rc = DB.ExecCommand(strSQL)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Builds the lookup by key and uses Read to load the first matching row.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim str As String = "SELECT * FROM seltaren_immunizzazioni WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Me.Read(str, DB)
        Return rc
    End Function
    ''' <summary>
    ''' First looks for a row by codice_record. Only when that gives "NF" does it look for a row
    ''' with the same campaign, category, patient and date. Any other status from the first query,
    ''' including an error, is returned unchanged.
    ''' </summary>
    Public Function CercaRecordSOLE(ByVal codice_record As String, ByVal guid_paziente As Guid, ByVal data_somministrazione As String, ByVal tipo_campagna As String, ByVal campagna_vaccinale As String, ByRef db As SQL) As String
        Dim str As String = "SELECT * FROM seltaren_immunizzazioni WHERE codice_record = '" & Replace(codice_record, "'", "''") & "'"
        rc = Me.Read(str, db)

        If rc = "NF" Then

            ' NON ESISTE IL RECORD, CERCA PRIMA VACCINAZIONE

            Dim valore_categoria As String = ""

            ' tipo_campagna "16" selects category "10" and "33" selects "18". Any other value
            ' leaves valore_categoria empty and it is compared as it stands.
            Select Case tipo_campagna
                Case "16"
                    valore_categoria = "10"
                Case "33"
                    valore_categoria = "18"
            End Select


            ' data_somministrazione is inserted as text, so it must be in a form the server can
            ' compare with data_ultima. Quotes in the values are doubled. On a networked archive
            ' categoria is stored encoded, so the value is encoded as UpdateNet stores it.
            str = "SELECT * FROM seltaren_immunizzazioni WHERE campagna_vaccinale = '" & Replace(campagna_vaccinale, "'", "''") & "' AND " &
                "categoria = '" & If(db.Archivio_Rete <> "", mySec.code(valore_categoria), valore_categoria) & "' AND " &
                "codice = '{" & guid_paziente.ToString & "}' AND " &
                "data_ultima = '" & Replace(data_somministrazione, "'", "''") & "'"
            ' When several rows match, Read loads only the first row of the view.
            rc = Me.Read(str, db)
            Return rc
            ' ESISTE IL RECORD
        Else
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Fills a view with getView. If getView fails, its status is returned. An empty result gives
    ''' "NF", otherwise row 0 is loaded through Load_Record.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView
        Dw = Nothing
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

    ''' <summary>
    ''' Copies row riga of the view into this object. The code checks only that the view is not
    ''' empty, not that riga is below Dw.Count. DB is used only to decide whether decode must run.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            ' rowguid is assigned directly from the column, while codice is guarded against
            ' DBNull. The other columns go through the typed getters of the view.
            rowguid = Dw.Item(riga).Item("rowguid")
            If Not IsDBNull(Dw.Item(riga).Item("codice")) Then codice = Dw.Item(riga).Item("codice")
            codice_categoria = Dw.getStringValue(riga, "codice_categoria")
            categoria = Dw.getStringValue(riga, "categoria")
            codice_stato = Dw.getStringValue(riga, "codice_stato")
            stato = Dw.getStringValue(riga, "stato")
            codice_indicatore = Dw.getStringValue(riga, "codice_indicatore")
            indicatore = Dw.getStringValue(riga, "indicatore")
            note = Dw.getStringValue(riga, "note")
            multipla = Dw.getStringValue(riga, "multipla")
            a_rischio = Dw.getStringValue(riga, "a_rischio")
            tariffa = Dw.getDoubleValue(riga, "tariffa")

            data_ultima = Dw.getDateTimeValue(riga, "data_ultima")
            data_successiva = Dw.getDateTimeValue(riga, "data_successiva")
            data_rendicontazione = Dw.getDateTimeValue(riga, "data_rendicontazione")

            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")

            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            campagna_vaccinale = Dw.getStringValue(riga, "campagna_vaccinale")
            codice_rischio = Dw.getStringValue(riga, "codice_rischio")
            descrizione_rischio = Dw.getStringValue(riga, "descrizione_rischio")
            incluso_in_report = Dw.getStringValue(riga, "incluso_in_report")
            stato_invio = Dw.getStringValue(riga, "stato_invio")
            codice_record = Dw.getStringValue(riga, "codice_record")
            codice_report_vaccinazioni = Dw.getStringValue(riga, "codice_report_vaccinazioni")
            fornito_da_ASL = Dw.getStringValue(riga, "fornito_da_ASL")
            lotto_vaccino = Dw.getStringValue(riga, "lotto_vaccino")
            tipo_influenzale = Dw.getStringValue(riga, "tipo_influenzale")
            tipo_influenzale_descrizione = Dw.getStringValue(riga, "tipo_influenzale_descrizione")
            farmaco_nome = Dw.getStringValue(riga, "farmaco_nome")
            farmaco_aic = Dw.getStringValue(riga, "farmaco_aic")
            farmaco_atc = Dw.getStringValue(riga, "farmaco_atc")
            farmaco_data_scadenza = Dw.getDateTimeValue(riga, "farmaco_data_scadenza")
            ' Clamped just as UpdateNet clamps it: a stored 0 loads as 1, and a stored 3 loads as
            ' 3.
            dose_somministrata = Math.Max(1, Dw.getIntegerValue(riga, "dose_somministrata"))
            mancata_somministrazione = ValidateData.StringToBool(Dw.getStringValue(riga, "mancata_somministrazione"))
            mancata_somministrazione_codice = Dw.getStringValue(riga, "mancata_somministrazione_codice")
            mancata_somministrazione_descrizione = Dw.getStringValue(riga, "mancata_somministrazione_descrizione")
            via_somministrazione_codice = Dw.getStringValue(riga, "via_somministrazione_codice")
            via_somministrazione = Dw.getStringValue(riga, "via_somministrazione")
            sito_somministrazione_codice = Dw.getStringValue(riga, "sito_somministrazione_codice")
            sito_somministrazione = Dw.getStringValue(riga, "sito_somministrazione")
            reazione_avversa = Dw.getStringValue(riga, "reazione_avversa")
            reazione_avversa_codice = Dw.getStringValue(riga, "reazione_avversa_codice")
            reazione_avversa_data = Dw.getDateTimeValue(riga, "reazione_avversa_data")
            metodo_pagamento = Dw.getStringValue(riga, "metodo_pagamento")
            metodo_pagamento_codice = Dw.getStringValue(riga, "metodo_pagamento_codice")
            condizione_sanitaria_rischio = Dw.getStringValue(riga, "condizione_sanitaria_rischio")
            condizione_sanitaria_rischio_codice = Dw.getStringValue(riga, "condizione_sanitaria_rischio_codice")
            ppip_descrizione = Dw.getStringValue(riga, "ppip_descrizione")
            ppip_codice = Dw.getStringValue(riga, "ppip_codice")
            PaS = Dw.getStringValue(riga, "PaS")
            catalogo = Dw.getStringValue(riga, "catalogo")
            responsabile_nome = Dw.getStringValue(riga, "responsabile_nome")
            responsabile_cognome = Dw.getStringValue(riga, "responsabile_cognome")
            responsabile_CF = Dw.getStringValue(riga, "responsabile_CF")
            compilatore_nome = Dw.getStringValue(riga, "compilatore_nome")
            compilatore_cognome = Dw.getStringValue(riga, "compilatore_cognome")
            compilatore_CF = Dw.getStringValue(riga, "compilatore_CF")
            CF_check = Dw.getStringValue(riga, "CF_check")

            ' Networked archives hold the eight fields coded, so they are decoded before the
            ' object is used.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Builds codice_report_vaccinazioni and returns "OK", or shows a message and returns "KO". On
    ''' failure the field keeps its earlier value, because every check runs before the assignment.
    ''' </summary>
    Public Function crea_codice_report_sole() As String
        Try
            ' The length check is made on the trimmed code, but Mid below takes the untrimmed
            ' value.
            If (GB.obj_Titolare.Codice_ASL Is Nothing OrElse GB.obj_Titolare.Codice_ASL.Trim.Length <> 6) Then
                Throw New Exception("Il codice ASL del titolare non è stato compilato correttamente nella configurazione dei dati del titolare")
            End If

            ' Split on "-" must give exactly two parts. "A-B" passes, while "A" or "A-B-C" throws.
            Dim campagna() As String = campagna_vaccinale.Split("-")
            If campagna.Length <> 2 Then Throw New Exception("Non è stato indicato un valore corretto per la campagna vaccinale")
            ' Mid from position 4 keeps the code from its fourth character on. For code "XYZ123"
            ' and campaign "A-B", the result is "123", then Codice_Fiscale_Titolare, then "A",
            ' then "B".
            codice_report_vaccinazioni = Mid(GB.obj_Titolare.Codice_ASL, 4) &
                GB.obj_Titolare.Codice_Fiscale_Titolare &
                campagna(0) &
                campagna(1)

            rc = "OK"
        Catch ex As Exception
            ' Every exception from the checks or the concatenation ends here and is shown to the
            ' user instead of being passed on.
            MsgBox("Impossibile assegnare un codice univoco di report" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Record Immunizzazione")
            rc = "KO"
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Returns matching rows keyed by rowguid, with the status in status. The given filters are
    ''' joined with AND, and with no filters every row of the table is returned.
    ''' </summary>
    Public Shared Function getElencoVaccinazioni(ByVal DB As SQL, ByRef status As String, Optional ByVal dataInizio As Date? = Nothing, Optional ByVal dataFine As Date? = Nothing, Optional ByVal guidPaziente As Guid? = Nothing, Optional ByVal codice_fiscale_medico As String = Nothing) As Dictionary(Of Guid, Record_Immunizzazione)
        Dim lista As New Dictionary(Of Guid, Record_Immunizzazione)
        Dim strWhere As String = ""
        If (dataInizio.HasValue Or dataFine.HasValue) Then
            ' A missing bound is replaced with the SqlDateTime limits, so a single bound still
            ' gives a closed BETWEEN range.
            If dataInizio Is Nothing Then dataInizio = CType(Data.SqlTypes.SqlDateTime.MinValue, Date)
            If dataFine Is Nothing Then dataFine = CType(Data.SqlTypes.SqlDateTime.MaxValue, Date)

            ' Only the day of dataFine is kept and the time is moved to 23:59:59.998 of that day.
            ' So an end given at 14:00 still takes in rows dated later that same day.
            dataFine = New Date(dataFine.Value.Year, dataFine.Value.Month, dataFine.Value.Day, 23, 59, 59, 998)

            strWhere &= String.Format("data_ultima BETWEEN {0} AND {1}", ValidateData.SQLDateTime(dataInizio.Value), ValidateData.SQLDateTime(dataFine.Value))
        End If

        If Not guidPaziente Is Nothing Then
            If Not strWhere = "" Then strWhere &= " AND "

            strWhere &= String.Format("codice = {0}", ValidateData.SQLGuid(guidPaziente.Value))
        End If

        If (Not String.IsNullOrEmpty(codice_fiscale_medico)) Then
            If Not strWhere = "" Then strWhere &= " AND "

            strWhere &= String.Format("inserimento_medico = {0}", ValidateData.SQLString(codice_fiscale_medico))
        End If

        Dim str As String = "SELECT * FROM seltaren_immunizzazioni"
        If Not strWhere = "" Then str &= " WHERE " & strWhere

        Dim Dw As New myDataView
        status = DB.getView(Dw, str, TableName)

        ' On a query error the caller gets an empty dictionary and the error in status.
        If status <> "OK" Then Return lista

        For nR As Integer = 0 To Dw.Count - 1
            Dim obj As New Record_Immunizzazione
            obj.Load_Record(Dw, DB, nR)
            ' If any row fails to load, the rows gathered so far are dropped and an empty
            ' dictionary is returned, with that row's status.
            If obj.rc <> "OK" Then
                status = obj.rc
                Return New Dictionary(Of Guid, Record_Immunizzazione)
            End If
            ' Assigning by key means a repeated rowguid keeps only the last row loaded for it.
            lista(obj.rowguid) = obj
        Next

        Return lista
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy: the clone has its own field values but shares the same
    ''' mySec instance.
    ''' </summary>
    Public Function clone() As Object _
                Implements INetRecord.clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Exposes InsertNet under the INetRecord.InsertNet member.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function

End Class

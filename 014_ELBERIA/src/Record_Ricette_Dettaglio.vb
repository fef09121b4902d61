' Maps one row of seltaren_ricette_dettaglio to properties, and writes it back with SQL text built
' by concatenation and run through the SQL object passed in. Saving a new line takes two
' statements: an INSERT that holds only rowguid and the insertion stamp, then an UPDATE that
' writes every other column. When DB.Archivio_Rete is not empty, twelve text fields pass through
' Security.code just before the UPDATE is built and through decode right after, so the object
' keeps plain text between calls. Reads go from ReadByGuid or ReadByID through Read into
' Load_Record, which fills the fields from one view row. Delete removes the row and then records
' the removal in seltaren_cancellazioni.
Option Strict On

''' <summary>
''' One medicine line of a prescription, stored in seltaren_ricette_dettaglio and keyed by rowguid.
''' Methods return "OK" on success, otherwise the status text from the database layer, and also
''' leave it in rc.
''' </summary>
Public Class Record_Ricette_Dettaglio
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' A fresh GUID per instance; every INSERT, UPDATE, DELETE and ReadByGuid matches on it, and
    ''' Load_Record overwrites it with the stored value.
    ''' </summary>
    Public Property rowguid As Guid = Guid.NewGuid Implements INetRecord.rowguid
    ''' <summary>
    ''' ReadByID matches on this column instead of rowguid, so several detail lines can share one
    ''' id.
    ''' </summary>
    Public Property id As Guid = Guid.Empty
    Public Property progressivo As Integer = 0
    Public Property codice As Guid = Guid.Empty
    Public Property pezzi As Integer = 0
    Public Property nome As String = ""
    Public Property dosaggio As String = ""
    Public Property ssn As String = ""
    Public Property nota_cuf As String = ""
    Public Property dose_fissa As Integer = 0
    Public Property esenzione As String = ""
    Public Property pezzi_per_ricetta As Integer = 0
    Public Property caselle_a_disposizione_regione As String = ""
    Public Property prezzo As Double = 0
    Public Property prezzo_riferimento As Double = 0
    Public Property codice_aic As String = ""
    Public Property codice_reg As String = ""
    Public Property codice_atc As String = ""
    Public Property nota_reg As String = ""
    ''' <summary>
    ''' Written and read as text, with "N" as the value a new line starts with; code and decode
    ''' leave it untouched.
    ''' </summary>
    Public Property non_sostituibile As String = "N"
    Public Property nota_non_sostituibile As String = ""
    Public Property nota_non_sostituibile_codice As String = ""
    Public Property codice_principio As String = ""
    Public Property codice_gruppo_equivalenza As String = ""
    Public Property modo_stampa As Integer = 0
    Public Property testo_stampato As String = ""
    Public Property nota_farmaco As String = ""


    ''' <summary>
    ''' Defaults to the moment the object is built; Insert writes it in the INSERT, and UpdateNet
    ''' rewrites it on every later update.
    ''' </summary>
    Public Property inserimento_data As DateTime = Now Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String = "" Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime = Now Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String = "" Implements INetRecord.aggiornamento_medico
    ''' <summary>
    ''' UpdateNet never writes this property: with a network archive it stores the current time in
    ''' the column instead, and Load_Record reads the column back here.
    ''' </summary>
    Public Property ultima_sincronizzazione As Date = CDate("01/01/1800") Implements INetRecord.ultima_sincronizzazione


    ''' <summary>
    ''' Written by UpdateNet and loaded by Load_Record like the other text columns, but never
    ''' encoded.
    ''' </summary>
    Public Property PaS As String = "N"

    Public Const TableName As String = "seltaren_ricette_dettaglio"
    ''' <summary>
    ''' Satisfies INetRecord.TableName through a private member that returns the value copied from
    ''' the public constant.
    ''' </summary>
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    Private _myTableName As String = TableName

    ''' <summary>
    ''' Left out of XML serialization, so a deserialized copy starts again from "NF", the same text
    ''' Read and Load_Record use when no row is found.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Property rc As String = "NF" Implements INetRecord.rc

    ''' <summary>
    ''' One Security instance per record; code and decode both go through it.
    ''' </summary>
    Private mySec As New Security
    ''' <summary>
    ''' Replaces twelve text fields with their coded form in place. Calls must alternate with
    ''' decode, because running it twice codes the already coded text again.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        nome = mySec.code(nome, False)
        dosaggio = mySec.code(dosaggio, False)
        nota_cuf = mySec.code(nota_cuf, False)
        ssn = mySec.code(ssn, False)
        esenzione = mySec.code(esenzione, False)
        codice_aic = mySec.code(codice_aic, False)
        codice_reg = mySec.code(codice_reg, False)
        codice_atc = mySec.code(codice_atc, False)
        caselle_a_disposizione_regione = mySec.code(caselle_a_disposizione_regione, False)
        nota_reg = mySec.code(nota_reg, False)
        nota_farmaco = mySec.code(nota_farmaco, False)
        codice_principio = mySec.code(codice_principio, False)

    End Sub

    ''' <summary>
    ''' Reverses code on the same twelve fields. UpdateNet calls it after writing and Load_Record
    ''' after loading, so values seen by callers are plain.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        nome = mySec.decode(nome, False)
        dosaggio = mySec.decode(dosaggio, False)
        nota_cuf = mySec.decode(nota_cuf, False)
        ssn = mySec.decode(ssn, False)
        esenzione = mySec.decode(esenzione, False)
        codice_aic = mySec.decode(codice_aic, False)
        codice_reg = mySec.decode(codice_reg, False)
        codice_atc = mySec.decode(codice_atc, False)
        caselle_a_disposizione_regione = mySec.decode(caselle_a_disposizione_regione, False)

        nota_reg = mySec.decode(nota_reg, False)
        nota_farmaco = mySec.decode(nota_farmaco, False)
        codice_principio = mySec.decode(codice_principio, False)

    End Sub


    ''' <summary>
    ''' Fills inserimento_medico from the current user only when it is empty, so a value set by the
    ''' caller is kept. If the INSERT fails, its error text is returned, and neither the UPDATE nor
    ''' the log runs.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If

        Dim strSQL As String = "INSERT seltaren_ricette_dettaglio (rowguid,inserimento_data,inserimento_medico) " &
            "VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            ' Update stamps the modification fields and writes all columns; its result replaces
            ' the INSERT status, so a successful INSERT followed by a failed UPDATE returns the
            ' UPDATE error.
            rc = Update(DB, loggable)
            '--- scrittura log ---
            log_line.scrivi_log(CStr(inserimento_data), TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            '---------------------
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Unlike Insert, leaves inserimento_medico as it is and calls UpdateNet directly, so the
    ''' stamps already held by the object are stored unchanged.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String = "INSERT seltaren_ricette_dettaglio (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = UpdateNet(DB, False, loggable)
            '--- scrittura log ---
            log_line.scrivi_log(CStr(inserimento_data), TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            '---------------------
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Sets aggiornamento_data and aggiornamento_medico to now and the current user before writing,
    ''' then delegates to UpdateNet, which executes rather than returning a script.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc

    End Function

    ''' <summary>
    ''' Writes every stored column except rowguid, which selects the row, and always blanks
    ''' token_postazione. If no row has that rowguid, the result depends on what ExecCommand reports
    ''' for zero affected rows.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String

        Dim strUSL As String = ""
        ' Coding happens before the statement is built, so the stored text is the coded form; the
        ' matching decode comes after the statement is returned or executed.
        If DB.Archivio_Rete <> "" Then
            code()
            strUSL = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        Dim strSQL As String = "UPDATE seltaren_ricette_dettaglio set id = " & ValidateData.SQLGuid(id) &
                ",progressivo = " & ValidateData.SQLInteger(progressivo) &
                ",codice = " & ValidateData.SQLGuid(codice) &
                ",pezzi = " & ValidateData.SQLInteger(pezzi) &
        ",nome  = " & ValidateData.SQLString(nome) &
        ",dosaggio  = " & ValidateData.SQLString(dosaggio) &
        ",ssn  = " & ValidateData.SQLString(ssn) &
        ",nota_cuf  = " & ValidateData.SQLString(nota_cuf) &
                ",dose_fissa = " & ValidateData.SQLInteger(dose_fissa) &
                ",esenzione = " & ValidateData.SQLString(esenzione) &
                ",pezzi_per_ricetta = " & ValidateData.SQLInteger(pezzi_per_ricetta) &
                ",prezzo = " & ValidateData.SQLDouble(prezzo) &
               ",prezzo_riferimento = " & ValidateData.SQLDouble(prezzo_riferimento) &
        ",codice_aic = " & ValidateData.SQLString(codice_aic) &
        ",codice_reg = " & ValidateData.SQLString(codice_reg) &
        ",codice_atc = " & ValidateData.SQLString(codice_atc) &
        ",caselle_a_disposizione_regione = " & ValidateData.SQLString(caselle_a_disposizione_regione) &
        ",non_sostituibile = " & ValidateData.SQLString(non_sostituibile) &
               ",nota_non_sostituibile = " & ValidateData.SQLString(nota_non_sostituibile) &
               ",nota_non_sostituibile_codice = " & ValidateData.SQLString(nota_non_sostituibile_codice) &
        ",nota_reg = " & ValidateData.SQLString(nota_reg) &
        ",codice_principio = " & ValidateData.SQLString(codice_principio) &
                ",codice_gruppo_equivalenza = " & ValidateData.SQLString(codice_gruppo_equivalenza) &
                ",modo_stampa = " & ValidateData.SQLInteger(modo_stampa) &
                ",testo_stampato = " & ValidateData.SQLString(testo_stampato) &
                ",nota_farmaco = " & ValidateData.SQLString(nota_farmaco) &
                ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) &
                              ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico) &
                              ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) &
      ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) &
                ",PaS = " & ValidateData.SQLString(PaS) & ",token_postazione = ''" & strUSL &
                " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' With return_script set, the statement plus ";" is returned without being executed or
        ' logged, and rc keeps its previous value; fields are still decoded so the object stays
        ' plain.
        If return_script = True Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        End If
        ' Decoding runs whether ExecCommand succeeded or not, keeping code and decode paired.
        rc = DB.ExecCommand(strSQL)
        If DB.Archivio_Rete <> "" Then
            decode()
        End If
        '--- scrittura log ---
        log_line.scrivi_log(CStr(aggiornamento_data), TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        '---------------------

        Return rc

    End Function

    ''' <summary>
    ''' Interface entry point: forwards with logging on, and tipo_canc defaults to "AUT".
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' The new modification stamps never reach the deleted row; they only feed the log call and the
    ''' seltaren_cancellazioni record.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM seltaren_ricette_dettaglio  WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' The log call below runs for both success and failure of the DELETE, receiving its
        ' status.
        rc = DB.ExecCommand(strSQL)
        '--- scrittura log ---
        log_line.scrivi_log(CStr(aggiornamento_data), TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        '---------------------
        If rc <> "OK" Then
            Return rc
        Else
            ' A deletion is recorded in seltaren_cancellazioni only after the row was removed. The
            ' value returned is the result of this insert.
            strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " &
                "VALUES(" & ValidateData.SQLString(TableName) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico) & "," & ValidateData.SQLString(tipo_canc) & ")"
            rc = DB.ExecCommand(strSQL)
            Return rc
        End If

    End Function


    ''' <summary>
    ''' Builds a query on rowguid; the loaded fields change only if a row comes back.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_ricette_dettaglio WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Despite the parameter name, the value is matched against the id column. When several lines
    ''' share that id, only the first row of the returned view is loaded.
    ''' </summary>
    Public Function ReadByID(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_ricette_dettaglio WHERE id = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Returns the getView error text unchanged, or "NF" for an empty result. In both cases the
    ''' fields keep their earlier values.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim dw As myDataView = Nothing
        rc = DB.getView(dw, strSQL, TableName)
        If rc <> "OK" Then Return rc

        If dw.Count > 0 Then
            rc = Load_Record(dw, DB)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' riga picks the row to load, 0 by default; the count check only guards against an empty view.
    ''' Integer, text, double and date columns are read through the view helpers.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga)("rowguid"), Guid)
            ' A NULL id or codice leaves the current value in place, so a reused instance can keep
            ' a value from an earlier load.
            If Not IsDBNull(Dw(riga)("id")) Then
                id = CType(Dw(riga)("id"), Guid)
            End If
            progressivo = CInt(Dw.getIntegerValue(riga, "progressivo"))
            If Not IsDBNull(Dw(riga)("codice")) Then
                codice = CType(Dw(riga)("codice"), Guid)
            End If
            pezzi = CInt(Dw.getIntegerValue(riga, "pezzi"))
            nome = Dw.getStringValue(riga, "nome")
            dosaggio = Dw.getStringValue(riga, "dosaggio")
            ssn = Dw.getStringValue(riga, "ssn")
            nota_cuf = Dw.getStringValue(riga, "nota_cuf")
            dose_fissa = CInt(Dw.getIntegerValue(riga, "dose_fissa"))
            esenzione = Dw.getStringValue(riga, "esenzione")
            pezzi_per_ricetta = CInt(Dw.getIntegerValue(riga, "pezzi_per_ricetta"))
            prezzo = Dw.getDoubleValue(riga, "prezzo")
            prezzo_riferimento = Dw.getDoubleValue(riga, "prezzo_riferimento")
            codice_aic = Dw.getStringValue(riga, "codice_aic")
            codice_reg = Dw.getStringValue(riga, "codice_reg")
            codice_atc = Dw.getStringValue(riga, "codice_atc")
            caselle_a_disposizione_regione = Dw.getStringValue(riga, "caselle_a_disposizione_regione")
            non_sostituibile = Dw.getStringValue(riga, "non_sostituibile")
            nota_non_sostituibile = Dw.getStringValue(riga, "nota_non_sostituibile")
            nota_non_sostituibile_codice = Dw.getStringValue(riga, "nota_non_sostituibile_codice")
            nota_reg = Dw.getStringValue(riga, "nota_reg")
            codice_principio = Dw.getStringValue(riga, "codice_principio")
            codice_gruppo_equivalenza = Dw.getStringValue(riga, "codice_gruppo_equivalenza")
            modo_stampa = CInt(Dw.getIntegerValue(riga, "modo_stampa"))
            testo_stampato = Dw.getStringValue(riga, "testo_stampato")
            nota_farmaco = Dw.getStringValue(riga, "nota_farmaco")

            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            PaS = Dw.getStringValue(riga, "PaS")
            ' Stored text is in coded form when a network archive is in use, so all fields are
            ' loaded first and the twelve coded ones are decoded at the end.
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
    ''' MemberwiseClone makes a shallow copy, so the clone shares this record's Security instance.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function


    ''' <summary>
    ''' Interface overload: logging on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface overload: executes rather than returning a script, with logging on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function

End Class

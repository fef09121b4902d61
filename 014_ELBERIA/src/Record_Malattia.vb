''' <summary>
''' Holds one row of the seltaren_malattia table, with one property per column, and provides the
''' INetRecord operations to read, write and delete it. Insert creates a minimal row keyed by
''' rowguid and then calls Update, which stamps the current user and time and delegates to
''' UpdateNet; UpdateNet builds a single UPDATE statement that writes every column. When
''' DB.Archivio_Rete is non-empty, six diagnosis and code fields are passed through Security.code
''' before the SQL is built and through decode afterwards, and Load_Record decodes them after a
''' read, so the object holds plain values between calls. Each operation also stores its status
''' string in rc, which is "OK" on success and "NF" when no row is found.
''' </summary>
Public Class Record_Malattia
    Inherits SerializableData

    Implements INetRecord

    ''' <summary>
    ''' Key used in every WHERE clause and in the cancellation row. New assigns a fresh Guid, and
    ''' Load_Record overwrites it from the row read.
    ''' </summary>
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Starts as Guid.Empty. Load_Record leaves it unchanged when the column is NULL, so it keeps
    ''' whatever value it had before the read.
    ''' </summary>
    Public Property codice As System.Guid
    Public Property data As Date
    Public Property dal As Date
    Public Property al As Date
    ''' <summary>
    ''' New defaults these four flags to "S" or "N"; they are written and read back as plain
    ''' strings.
    ''' </summary>
    Public Property inizio As String
    Public Property continuazione As String
    Public Property turno As String
    Public Property ricaduta As String
    ''' <summary>
    ''' The three diagnoses, together with codice_nosologico_1, codice_nosologico_2 and codice_icd,
    ''' are the six fields that code and decode transform in place.
    ''' </summary>
    Public Property diagnosi_1 As String
    Public Property diagnosi_2 As String
    Public Property diagnosi_3 As String
    Public Property codice_nosologico_1 As String
    Public Property codice_nosologico_2 As String
    Public Property codice_icd As String
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property stampa_1 As String
    Public Property stampa_2 As String
    Public Property stampa_3 As String
    ''' <summary>
    ''' UpdateNet sets this column to Now only when DB.Archivio_Rete is non-empty. The property
    ''' itself is not changed by that write; it changes only when Load_Record reads the row back.
    ''' </summary>
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    Public Property reperibilita_cognome As String
#Region "INPS"
    Public Property reperibilita_comune As String
    Public Property reperibilita_comune_codice As String
    Public Property reperibilita_comune_ISTAT As String
    Public Property reperibilita_cap As String
    Public Property reperibilita_provincia As String
    ''' <summary>
    ''' Written to and read from the column reperibilita_via_civico, while reperibilita_civico has
    ''' its own column.
    ''' </summary>
    Public Property reperibilita_via As String
    Public Property reperibilita_civico As String
    Public Property inps_id As String
    Public Property inps_id_sostituito As String
    Public Property inps_id_annullamento As String
    Public Property inps_data_ricezione As Date
    Public Property inps_domicilio As String
    ''' <summary>
    ''' The "" initializer is overwritten by New, which sets "N".
    ''' </summary>
    Public Property inps_pronto_soccorso As String = ""
    Public Property tipo_certificato As String
    ''' <summary>
    ''' Stored as integers. UpdateNet writes CInt(value), which in VB gives -1 for True and 0 for
    ''' False, and Load_Record turns any non-zero value back into True.
    ''' </summary>
    Public Property giornata As [Boolean]
    Public Property trauma As [Boolean]
    Public Property agevolazioni As String
#End Region


    ''' <summary>
    ''' Per-instance helper used only by code and decode; every call passes False as its second
    ''' argument.
    ''' </summary>
    Private mySec As New Security
    ''' <summary>
    ''' Replaces each sensitive field with its coded form. Because the change happens in place, each
    ''' call must be followed by a decode before the record is used again; UpdateNet keeps to this
    ''' pairing on both of its return paths.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        diagnosi_1 = mySec.code(diagnosi_1, False)
        diagnosi_2 = mySec.code(diagnosi_2, False)
        diagnosi_3 = mySec.code(diagnosi_3, False)
        codice_nosologico_2 = mySec.code(codice_nosologico_2, False)
        codice_nosologico_1 = mySec.code(codice_nosologico_1, False)
        codice_icd = mySec.code(codice_icd, False)
    End Sub
    ''' <summary>
    ''' Reverses code in place. Load_Record calls it after a read when DB.Archivio_Rete is
    ''' non-empty, because the row then holds coded text.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        diagnosi_1 = mySec.decode(diagnosi_1, False)
        diagnosi_2 = mySec.decode(diagnosi_2, False)
        diagnosi_3 = mySec.decode(diagnosi_3, False)
        codice_nosologico_2 = mySec.decode(codice_nosologico_2, False)
        codice_nosologico_1 = mySec.decode(codice_nosologico_1, False)
        codice_icd = mySec.decode(codice_icd, False)
    End Sub
    ''' <summary>
    ''' Used for logging, for the getView table argument and for the tabella column of
    ''' seltaren_cancellazioni. The SQL statements spell the table name out literally.
    ''' </summary>
    Public Const TableName As String = "seltaren_malattia"
    ''' <summary>
    ''' Exposes the constant to INetRecord without adding a second public member.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName

    ''' <summary>
    ''' Excluded from XML serialization. It holds the status of the last operation; New sets it to
    ''' "NF".
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Gives every text field an empty string instead of Nothing before SQLString sees it. It also
    ''' gives every date a value: today for the certificate dates and Now for the insert and update
    ''' stamps.
    ''' </summary>
    Public Sub New()
        rowguid = System.Guid.NewGuid
        codice = System.Guid.Empty
        data = Today
        dal = Today
        al = Today
        inizio = "S"
        continuazione = "N"
        turno = "N"
        ricaduta = "N"
        diagnosi_1 = ""
        diagnosi_2 = ""
        diagnosi_3 = ""
        stampa_1 = "S"
        stampa_2 = "S"
        stampa_3 = "S"
        codice_nosologico_1 = ""
        codice_nosologico_2 = ""
        codice_icd = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        ' Insert writes this value, so the stored insertion time is when the object was built, not
        ' when Insert ran.
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        reperibilita_cognome = ""
        reperibilita_comune = ""
        reperibilita_cap = ""
        reperibilita_provincia = ""
        reperibilita_via = ""
        reperibilita_civico = ""
        reperibilita_comune_codice = ""
        reperibilita_comune_ISTAT = ""
        inps_id = ""
        inps_id_sostituito = ""
        inps_id_annullamento = ""
        inps_domicilio = "N"
        inps_pronto_soccorso = "N"
        tipo_certificato = "1"
        giornata = False
        trauma = False
        agevolazioni = ""
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Runs in two steps: a minimal INSERT, then Update to fill every column. If the INSERT fails,
    ''' its rc is returned and nothing is logged. Otherwise the log receives the INSERT text paired
    ''' with the rc from Update, so a failed Update is logged under the insert.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Takes the current user only when the field is blank, so an author already set on the
        ' object is kept.
        If (inserimento_medico = "") Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim sqlc As String = "INSERT seltaren_malattia (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(sqlc)
        If rc <> "OK" Then
            Return rc
        End If
        rc = Update(DB, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, sqlc, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function


    ''' <summary>
    ''' Like Insert, but it neither fills inserimento_medico nor goes through Update. It calls
    ''' UpdateNet directly, so aggiornamento_data and aggiornamento_medico are written exactly as
    ''' they stand on the object.
    ''' </summary>
    Public Overloads Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim sqlc As String = "INSERT seltaren_malattia (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(sqlc)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB, False, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, sqlc, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Stamps time and user in memory, then lets UpdateNet execute the statement, since
    ''' return_script keeps its default of False.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, , loggable)
        Return rc
    End Function

    ''' <summary>
    ''' Rewrites every column except rowguid and always clears token_postazione to ''. With
    ''' return_script True, it returns the statement followed by ";" without executing or logging
    ''' it, and rc keeps its previous value.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim ult_sincro As String = ""
        ' The fields are coded before the SQL is built, so the statement carries coded text.
        ' ult_sincro is spliced into the SET list right after token_postazione.
        If DB.Archivio_Rete <> "" Then
            'Record inviato verso la rete da un client mobile
            Me.code()
            ult_sincro = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim sqlc As String = "UPDATE seltaren_malattia set codice = " & ValidateData.SQLGuid(codice) & ",data = " & ValidateData.SQLDateTime(data) & ",dal = " & ValidateData.SQLDateTime(dal) & ",al = " & ValidateData.SQLDateTime(al) & ",inizio = " & ValidateData.SQLString(inizio, 0, True) & ",continuazione = " & ValidateData.SQLString(continuazione, 0, True) & ",turno = " & ValidateData.SQLString(turno, 0, True) & ",ricaduta = " & ValidateData.SQLString(ricaduta, 0, True) & ",diagnosi_1 = " & ValidateData.SQLString(diagnosi_1, 0, True) & ",diagnosi_2 = " & ValidateData.SQLString(diagnosi_2, 0, True) & ",diagnosi_3 = " & ValidateData.SQLString(diagnosi_3, 0, True) & ",stampa_1 = " & ValidateData.SQLString(stampa_1, 0, True) & ",stampa_2 = " & ValidateData.SQLString(stampa_2, 0, True) & ",stampa_3 = " & ValidateData.SQLString(stampa_3, 0, True) & ",codice_nosologico_1 = " & ValidateData.SQLString(codice_nosologico_1, 0, True) & ",codice_nosologico_2 = " & ValidateData.SQLString(codice_nosologico_2, 0, True) & ",codice_icd = " & ValidateData.SQLString(codice_icd, 0, True) & ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & ",token_postazione = ''" & ult_sincro & ",reperibilita_cognome = " & ValidateData.SQLString(reperibilita_cognome, 0, True) & ",reperibilita_comune = " & ValidateData.SQLString(reperibilita_comune, 0, True) & ",reperibilita_comune_codice = " & ValidateData.SQLString(reperibilita_comune_codice, 0, True) & ",reperibilita_comune_ISTAT = " & ValidateData.SQLString(reperibilita_comune_ISTAT, 0, True) & ",reperibilita_cap = " & ValidateData.SQLString(reperibilita_cap, 0, True) & ",reperibilita_provincia = " & ValidateData.SQLString(reperibilita_provincia, 0, True) & ",reperibilita_via_civico = " & ValidateData.SQLString(reperibilita_via, 0, True) & ",reperibilita_civico = " & ValidateData.SQLString(reperibilita_civico, 0, True) & ",inps_id = " & ValidateData.SQLString(inps_id, 0, True) & ",inps_id_sostituito = " & ValidateData.SQLString(inps_id_sostituito, 0, True) & ",inps_id_annullamento = " & ValidateData.SQLString(inps_id_annullamento, 0, True) & ",inps_data_ricezione = " & ValidateData.SQLDateTime(inps_data_ricezione) & ",inps_domicilio = " & ValidateData.SQLString(inps_domicilio, 0, True) & ",inps_pronto_soccorso = " & ValidateData.SQLString(inps_pronto_soccorso, 0, True) & ",tipo_certificato = " & ValidateData.SQLString(tipo_certificato, 0, True) & ",trauma = " & ValidateData.SQLInteger(CInt(trauma)) & ",giornata = " & ValidateData.SQLInteger(CInt(giornata)) & ",agevolazioni = " & ValidateData.SQLString(agevolazioni, 0, True) & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script Then
            ' Restores the plain values before returning the script, so the object matches its
            ' state before the call.
            If DB.Archivio_Rete <> "" Then Me.decode()
            Return sqlc & ";"
        End If

        rc = DB.ExecCommand(sqlc)
        ' Decoding happens whether or not ExecCommand succeeded, since code ran earlier under the
        ' same condition.
        If DB.Archivio_Rete <> "" Then
            Me.decode()
        End If
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, sqlc, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' INetRecord entry point; it keeps logging on and defaults tipo_canc to "AUT".
    ''' </summary>
    Public Overloads Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' The aggiornamento stamps set here are never written to the deleted row; they only feed the
    ''' cancellation record. It returns the DELETE's rc on failure, otherwise the rc of the
    ''' cancellation insert.
    ''' </summary>
    Public Overloads Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim sqlc As String = "DELETE FROM seltaren_malattia  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(sqlc)
        ' The delete is logged whatever its result. The row in seltaren_cancellazioni, holding the
        ' table name, the deleted rowguid, time, user and tipo_canc, is written only after a
        ' successful delete.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, sqlc, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        End If
        sqlc = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName, 0, True) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(sqlc)
        Return rc
    End Function

    ''' <summary>
    ''' Returns "OK", "NF", or the error from getView. On "NF" or an error, the properties keep
    ''' their previous values.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        Dim strSQL As String = "SELECT * FROM seltaren_malattia WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc

    End Function

    ''' <summary>
    ''' Only the first row of the view is loaded, because Load_Record is called with the default
    ''' riga of 0.
    ''' </summary>
    Private Overloads Function Read(ByVal strSQL As String, ByRef DB As SQL) As String

        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then Return rc
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB)
        Else
            rc = "NF"
        End If
        Return rc

    End Function

    ''' <summary>
    ''' riga picks the row of Dw to copy. For example, riga 2 loads the third row. Every column is
    ''' copied over the current properties, and an empty view returns "NF" and leaves them
    ''' untouched.
    ''' </summary>
    Public Overloads Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            ' Cast directly with no DBNull check, unlike codice just below.
            rowguid = CType(Dw.Item(riga).Item("rowguid"), System.Guid)
            If Not IsDBNull(Dw.Item(riga).Item("codice")) Then
                codice = CType(Dw.Item(riga).Item("codice"), System.Guid)
            End If
            data = Dw.getDateTimeValue(riga, "data")
            dal = Dw.getDateTimeValue(riga, "dal")
            al = Dw.getDateTimeValue(riga, "al")
            inizio = Dw.getStringValue(riga, "inizio", True)
            continuazione = Dw.getStringValue(riga, "continuazione", True)
            turno = Dw.getStringValue(riga, "turno", True)
            ricaduta = Dw.getStringValue(riga, "ricaduta", True)
            diagnosi_1 = Dw.getStringValue(riga, "diagnosi_1", True)
            diagnosi_2 = Dw.getStringValue(riga, "diagnosi_2", True)
            diagnosi_3 = Dw.getStringValue(riga, "diagnosi_3", True)
            stampa_1 = Dw.getStringValue(riga, "stampa_1", True)
            stampa_2 = Dw.getStringValue(riga, "stampa_2", True)
            stampa_3 = Dw.getStringValue(riga, "stampa_3", True)
            codice_nosologico_1 = Dw.getStringValue(riga, "codice_nosologico_1", True)
            codice_nosologico_2 = Dw.getStringValue(riga, "codice_nosologico_2", True)
            codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            reperibilita_cognome = Dw.getStringValue(riga, "reperibilita_cognome", True)
            reperibilita_comune = Dw.getStringValue(riga, "reperibilita_comune", True)
            reperibilita_comune_codice = Dw.getStringValue(riga, "reperibilita_comune_codice", True)
            reperibilita_comune_ISTAT = Dw.getStringValue(riga, "reperibilita_comune_ISTAT", True)
            reperibilita_cap = Dw.getStringValue(riga, "reperibilita_cap", True)
            reperibilita_provincia = Dw.getStringValue(riga, "reperibilita_provincia", True)
            reperibilita_via = Dw.getStringValue(riga, "reperibilita_via_civico", True)
            reperibilita_civico = Dw.getStringValue(riga, "reperibilita_civico", True)
            inps_id = Dw.getStringValue(riga, "inps_id", True)
            inps_id_sostituito = Dw.getStringValue(riga, "inps_id_sostituito", True)
            inps_id_annullamento = Dw.getStringValue(riga, "inps_id_annullamento", True)
            inps_data_ricezione = Dw.getDateTimeValue(riga, "inps_data_ricezione")
            inps_domicilio = Dw.getStringValue(riga, "inps_domicilio", True)
            inps_pronto_soccorso = Dw.getStringValue(riga, "inps_pronto_soccorso", True)
            tipo_certificato = Dw.getStringValue(riga, "tipo_certificato", True)
            trauma = (Dw.getIntegerValue(riga, "trauma") <> 0)
            giornata = (Dw.getIntegerValue(riga, "giornata") <> 0)
            agevolazioni = Dw.getStringValue(riga, "agevolazioni", True)
            If DB.Archivio_Rete <> "" Then
                'Record proveniente dalla rete verso un client mobile
                Me.decode()
            End If
            ' Reached only after every column has been copied and, if needed, decoded.
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone shares this instance's Security object in
    ''' mySec.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return MyBase.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Interface form that keeps logging on.
    ''' </summary>
    Public Overloads Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function
    ''' <summary>
    ''' Interface form that executes the statement with logging on rather than returning a script.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function

End Class

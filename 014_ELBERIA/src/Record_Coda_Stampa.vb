''' <summary>
''' Record of the seltaren_coda_stampa table. The prescription and its patient are kept in two text
''' columns, prescrizione and recana. Each column holds the serialized object passed through zip.af
''' and then Base64. No field is encrypted.
''' </summary>
Public Class Record_Coda_Stampa
    Inherits SerializableData
    Implements INetRecord

#Region " Campi derivati dal Database "
    ''' <summary>
    ''' rowguid is the row's key for every UPDATE, DELETE and read here; it is written only by the
    ''' INSERT.
    ''' </summary>
    Property rowguid As Guid Implements INetRecord.rowguid
    Property tipo As String
    Property assistito As String
    Property codice As Guid
    ''' <summary>
    ''' The prescription is stored without its patient: UpdateNet moves prescrizione.paziente into
    ''' the recana column, and Load_Record puts it back after reading.
    ''' </summary>
    Property prescrizione As nuovaPrescrizione
    ''' <summary>
    ''' recAna holds the patient only while UpdateNet or Load_Record runs; both methods set it back
    ''' to Nothing before they return normally.
    ''' </summary>
    <Obsolete("Questa variabile è obsoleta, usare prescrizione.paziente")> Public recAna As Record_Assistito_Anagrafica
    Property stato As statoRecord
    Property stampa As Boolean
    Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione

    ''' <summary>
    ''' stato is written as its integer value, so renumbering these members would change the meaning
    ''' of rows already stored.
    ''' </summary>
    Enum statoRecord
        da_confermare = 0
        da_stampare = 1
        da_stampare_siss = 2
        in_errore_siss = 3
        in_attesa_integra = 4
    End Enum
#End Region

#Region " Classe "
#Region " Dichiarazioni "
    'Nome della Tabella
    Public Const TableName As String = "seltaren_coda_stampa"
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    'codice di ritorno false=0 true <> 0
    <Xml.Serialization.XmlIgnore()>
    Property rc As String Implements INetRecord.rc

    'funzione per criptare/decriptare
    Private mySec As New Security
    ''' <summary>
    ''' Neither method does anything here, so the decode() calls in UpdateNet and Load_Record leave
    ''' every field unchanged.
    ''' </summary>
    Sub code() Implements INetRecord.code
    End Sub
    Sub decode() Implements INetRecord.decode
    End Sub
#End Region
#Region " Inizializzazione "
    ''' <summary>
    ''' codice, tipo, assistito and prescrizione keep their type defaults; prescrizione must be set
    ''' before any write, because UpdateNet reads it without checking for Nothing.
    ''' </summary>
    Sub New()
        ' Initializzazione di record da seltaren_coda_stampa
        'identificativo globale 
        rowguid = System.Guid.NewGuid()
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = CDate("01/01/1800")

        'L'elemento è in Coda di Stampa
        stato = statoRecord.da_confermare
        ' A new entry starts as da_confermare and marked for printing.
        stampa = True

        ' "NF" stays the return code until a read or a write replaces it.
        rc = "NF"
    End Sub
#End Region

#Region " Archivio "
    ''' <summary>
    ''' Inserts the key and creation fields, then calls Update for the other columns; if Update
    ''' fails, the row stays in the table with only those three columns.
    ''' </summary>
    Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la insert  nella tabella seltaren_coda_stampa
        ' Ritorna il codice di errore
        ' --------------------------------------------------------
        Dim stm As String

        ' Only Insert fills a missing author with the current user; InsertNet writes
        ' inserimento_medico as it is.
        If inserimento_medico = "" Then inserimento_medico = DB.codicefiscaleutente
        stm = "INSERT seltaren_coda_stampa "
        stm &= "(rowguid,inserimento_data,inserimento_medico) "
        stm &= "VALUES("
        stm &= "'{" & rowguid.ToString & "}'"
        stm &= "," & ValidateData.SqlDateTime(inserimento_data)
        stm &= "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(stm)
        If rc <> "OK" Then Return rc
        rc = Update(DB, loggable)
        ' The insert is logged with the code returned by Update, so "OK" here means both
        ' statements succeeded.
        log_line.scrivi_log(inserimento_data, TableName, rowguid, stm, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc

    End Function
    ''' <summary>
    ''' Same two-step insert as Insert, but it calls UpdateNet directly, so the author and the
    ''' aggiornamento stamps are stored exactly as they are on the record.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la insert  nella tabella seltaren_coda_stampa
        ' Ritorna il codice di errore
        ' --------------------------------------------------------
        Dim stm As String

        stm = "INSERT seltaren_coda_stampa "
        stm &= "(rowguid,inserimento_data,inserimento_medico) "
        stm &= "VALUES("
        stm &= "'{" & rowguid.ToString & "}'"
        stm &= "," & ValidateData.SqlDateTime(inserimento_data)
        stm &= "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(stm)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB, False, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, stm, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc

    End Function
    Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la update  nella tabella seltaren_coda_stampa
        ' Ritorna il codice di errore
        ' ------------------------------------------------

        aggiornamento_data = Now
        ' Update stamps the current time and user before writing; UpdateNet keeps the values
        ' already on the record.
        aggiornamento_medico = DB.codicefiscaleutente
        rc = UpdateNet(DB, False, loggable)
        Return rc

    End Function
    ''' <summary>
    ''' Builds one UPDATE that writes every column and clears token_postazione; with return_script
    ''' it returns the statement ending in ";" without running or logging it.
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la update  nella tabella seltaren_coda_stampa
        ' Ritorna il codice di errore
        ' ------------------------------------------------
        Dim stm As String

        Dim strMySync As String = ""
        ' Only the sync time depends on the network archive, because this record has nothing to
        ' encrypt.
        If DB.Archivio_Rete <> "" Then
            strMySync = ",ultima_sincronizzazione = " & ValidateData.SqlDateTime(Now)
        End If

        ' Detaches the patient so that serializing prescrizione leaves it out; the patient is
        ' serialized on its own into recana. Both prescrizione and its paziente must be set, or
        ' the serialization calls below fail.
        recAna = prescrizione.paziente
        prescrizione.paziente = Nothing

        stm = "UPDATE seltaren_coda_stampa set "
        stm &= "tipo = " & ValidateData.SQLString(tipo)
        stm &= ",assistito = " & ValidateData.SQLString(assistito)
        stm &= ",codice = " & ValidateData.SqlGuid(codice)
        ' Each object is serialized to a string, passed through zip.af and Base64-encoded, so the
        ' column holds plain ASCII; Load_Record undoes the steps in reverse order.
        stm &= ",prescrizione = " & ValidateData.SQLString(Convert.ToBase64String(zip.af(prescrizione.SaveToMemoryString())))
        stm &= ",recana = " & ValidateData.SQLString(Convert.ToBase64String(zip.af(recAna.SaveToMemoryString())))
        ' Reattaches the patient straight after serializing, before the statement is returned or
        ' run, so the caller sees the same object graph as before the call.
        prescrizione.paziente = recAna
        recAna = Nothing
        stm &= ",stato = " & ValidateData.SQLInteger(CInt(stato))
        ' stampa is written through SqlBool; Load_Record reads it back as an integer and converts
        ' it to Boolean, where any nonzero value becomes True.
        stm &= ",stampa = " & ValidateData.SqlBool(stampa)
        stm &= ",inserimento_data = " & ValidateData.SqlDateTime(inserimento_data)
        stm &= ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico)
        stm &= ",aggiornamento_data = " & ValidateData.SqlDateTime(aggiornamento_data)
        stm &= ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico)
        stm &= ",token_postazione = ''" & strMySync
        stm &= " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script = True Then Return stm & ";"
        rc = DB.ExecCommand(stm)
        If DB.Archivio_Rete <> "" Then decode()
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, stm, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc

    End Function
    ''' <summary>
    ''' The interface overload passes loggable as True.
    ''' </summary>
    Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' Deletes the row and, only if that succeeds, records it in seltaren_cancellazioni. The DELETE is
    ''' logged even when it fails. The returned code is that of the second statement.
    ''' </summary>
    Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        ' --------------------------------------------------------
        ' Esegue la delete  nella tabella seltaren_coda_stampa
        ' Ritorna il codice di errore
        ' ------------------------------------------------
        Dim stm As String

        ' The stamps are set first because the seltaren_cancellazioni row takes its time and user
        ' from them.
        aggiornamento_data = Now
        aggiornamento_medico = DB.codicefiscaleutente

        stm = "DELETE FROM seltaren_coda_stampa " & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(stm)
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, stm, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        ' The DELETE is logged before this check, so a failed delete still leaves a log line.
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
    Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        ' --------------------------------------------------------
        ' Esegue la select  nella tabella seltaren_coda_stampa
        ' per Identificativo
        ' Ritorna il codice di errore
        '---------------------------------------------------------
        Dim strSQL As String

        strSQL = "SELECT * FROM seltaren_coda_stampa WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Runs any SELECT it is given and loads only row 0. It returns the code from getView when the
    ''' query fails, or "NF" when no row comes back.
    ''' </summary>
    Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        ' --------------------------------------------------------
        ' Esegue la select  nella tabella seltaren_coda_stampa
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
        ' Carica dal DataSet il record di seltaren_coda_stampa
        '---------------------------------------------------------
        If Dw.Count > 0 Then
            rowguid = Dw(riga)("rowguid")
            ' A null codice leaves the current value in place.
            If Not IsDBNull(Dw(riga)("codice")) Then codice = Dw(riga)("codice")
            tipo = Dw.getStringValue(riga, "tipo")
            assistito = Dw.getStringValue(riga, "assistito")

            prescrizione = New nuovaPrescrizione
            ' Reverses the write: Base64 decoding, zip.unzip, then LoadFromMemoryString for the
            ' named type. The new instance is only used to call the loader, and its result
            ' replaces it.
            prescrizione = prescrizione.LoadFromMemoryString(zip.unzip(Convert.FromBase64String(Dw.getStringValue(riga, "prescrizione")), ""), GetType(nuovaPrescrizione))
            recAna = New Record_Assistito_Anagrafica
            recAna = recAna.LoadFromMemoryString(zip.unzip(Convert.FromBase64String(Dw.getStringValue(riga, "recana")), ""), GetType(Record_Assistito_Anagrafica))

            ' CType does not check that the integer matches a named member, so a stored value
            ' outside 0 to 4 becomes an unnamed statoRecord.
            stato = CType(Dw.getIntegerValue(riga, "stato"), statoRecord)
            stampa = Dw.getIntegerValue(riga, "stampa")
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            ' The patient, stored in its own column, is put back into the prescription, so after a
            ' read it is reached only through prescrizione.paziente.
            prescrizione.paziente = recAna
            recAna = Nothing

            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    Function clone() As Object Implements INetRecord.clone
        ' MemberwiseClone is shallow: the clone and the original share the same prescrizione
        ' object, so a change made through either one shows in both.
        Return MemberwiseClone()
    End Function

#End Region

#End Region

    Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        ' Passes loggable as True explicitly.
        Return InsertNet(DB, True)
    End Function

    Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        ' Runs the statement rather than returning it, and logs it.
        Return UpdateNet(DB, False, True)
    End Function

End Class

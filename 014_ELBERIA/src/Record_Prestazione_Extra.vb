''' <summary>
''' Maps one row of seltaren_prestazioni_extra onto properties and persists it through the SQL
''' object with hand-built INSERT, UPDATE, DELETE and SELECT statements, returning a status string
''' that is also kept in rc. Insert writes only the key and creation stamp, then relies on Update,
''' which stamps the modifier and delegates to UpdateNet to write every other column; InsertNet
''' takes the same path but skips that stamping. When DB.Archivio_Rete is non-empty, ten text fields
''' are passed through mySec.code just before an UPDATE is built and through decode after it runs
''' and after each load, so between calls the object holds decoded values. Reads go ReadByGuid, then
''' Read, then Load_Record, and statements that change this table are handed to log_line.scrivi_log
''' with their rc, except when UpdateNet only returns the script.
''' </summary>
Public Class Record_Prestazione_Extra
    Inherits SerializableData
    Implements INetRecord

    'nome della tabella fisica
    Public Const TableName As String = "seltaren_prestazioni_extra"
    ''' <summary>
    ''' Interface view of the table name, read from _myTableName, which is initialized from the
    ''' TableName constant; the SQL strings below spell the table name out instead of using either.
    ''' </summary>
    Private ReadOnly Property INetRecord_TableName() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    'tabella fisica
    Private _myTableName As String = TableName

    ''' <summary>
    ''' Row key: every statement in this class selects its row with WHERE rowguid = '{...}', and the
    ''' constructor gives each new instance a fresh value.
    ''' </summary>
    Public Property rowguid() As System.Guid Implements INetRecord.rowguid

    ''' <summary>
    ''' Set by Load_Record only when the column is not DBNull; otherwise the value already held is
    ''' kept.
    ''' </summary>
    Public Property codice() As System.Guid

    Public Property data() As Date

    ''' <summary>
    ''' Not written as stored: UpdateNet recomputes it from the year of data just before building
    ''' the UPDATE.
    ''' </summary>
    Public Property anno() As Integer

    Public Property tipo() As String

    Public Property prestazione() As String

    Public Property prezzo() As Double

    Public Property motivo() As String

    ''' <summary>
    ''' Written to and read from the column named assistito, not assistito_cognome.
    ''' </summary>
    Public Property assistito_cognome() As String

    Public Property assistito_nome() As String

    ''' <summary>
    ''' Not set by the constructor, so it keeps the Date default until loaded; UpdateNet writes it
    ''' with SQLDate rather than SQLDateTime.
    ''' </summary>
    Public Property assistito_data_nascita() As Date

    Public Property indirizzo() As String

    Public Property comune() As String

    Public Property cap() As String

    Public Property provincia() As String

    Public Property codice_fiscale() As String

    Public Property numero_libretto() As String


    Public Property codice_ASL() As String

    Public Property tipo_contratto() As String


    Public Property sesso() As String


    Public Property stato_invio() As String


    Public Property codice_ppip() As String

    Public Property codice_prestazione() As String


    ''' <summary>
    ''' Like codice, loaded only when the column is not DBNull.
    ''' </summary>
    Public Property rowguid_protocolli() As Guid


    Public Property inserimento_data() As Date Implements INetRecord.inserimento_data

    Public Property inserimento_medico() As String Implements INetRecord.inserimento_medico

    Public Property aggiornamento_data() As Date Implements INetRecord.aggiornamento_data

    Public Property aggiornamento_medico() As String Implements INetRecord.aggiornamento_medico


    ''' <summary>
    ''' Written only by UpdateNet on a networked archive, where it is set to the current time.
    ''' </summary>
    Public Property ultima_sincronizzazione() As Date Implements INetRecord.ultima_sincronizzazione

    Public Property data_rendicontazione() As Date



    ' variabile di istanza per il risultato delle query
    <System.Xml.Serialization.XmlIgnore()> Public Property rc() As String Implements INetRecord.rc


    ' variabile di istanza per la security
    Dim mySec As New Security

    ''' <summary>
    ''' Replaces ten text fields in place with the output of mySec.code; decode lists the same ten,
    ''' so a field added to one list needs the same change in the other.
    ''' </summary>
    Public Sub code() Implements INetRecord.code

        prestazione = mySec.code(prestazione)
        motivo = mySec.code(motivo)
        assistito_cognome = mySec.code(assistito_cognome)
        assistito_nome = mySec.code(assistito_nome)
        indirizzo = mySec.code(indirizzo)
        comune = mySec.code(comune)
        cap = mySec.code(cap)
        provincia = mySec.code(provincia)
        codice_fiscale = mySec.code(codice_fiscale)
        numero_libretto = mySec.code(numero_libretto)

    End Sub

    Public Sub decode() Implements INetRecord.decode

        prestazione = mySec.decode(prestazione)
        motivo = mySec.decode(motivo)
        assistito_cognome = mySec.decode(assistito_cognome)
        assistito_nome = mySec.decode(assistito_nome)
        indirizzo = mySec.decode(indirizzo)
        comune = mySec.decode(comune)
        cap = mySec.decode(cap)
        provincia = mySec.decode(provincia)
        codice_fiscale = mySec.decode(codice_fiscale)
        numero_libretto = mySec.decode(numero_libretto)

    End Sub

    ''' <summary>
    ''' Strings start empty rather than Nothing, and rc starts as NF until a load or write sets it.
    ''' </summary>
    Sub New()


        ' A new key per instance, so each Insert on a fresh object creates a distinct row.
        rowguid = System.Guid.NewGuid
        data = Today
        ' Keeps anno consistent with data from the start, as UpdateNet will enforce anyway.
        anno = Year(Today)
        tipo = ""
        prestazione = ""
        prezzo = 0
        motivo = ""
        assistito_cognome = ""
        assistito_nome = ""
        indirizzo = ""
        comune = ""
        cap = ""
        provincia = ""
        codice_fiscale = ""
        numero_libretto = ""
        codice_ASL = ""
        tipo_contratto = ""
        sesso = ""
        stato_invio = ""
        codice_ppip = ""
        codice_prestazione = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' Both fields start at the same far-past literal and keep it until a load overwrites them.
        ultima_sincronizzazione = #1/1/1800#
        data_rendicontazione = #1/1/1800#
        rc = "NF"


    End Sub

    ''' <summary>
    ''' Two-step insert: create the keyed row, then fill it through Update; returns OK only if both
    ''' succeed.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        ' Filled from the current user only when empty, so a creator set by the caller is kept.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente

        ' Creates the row with just the key and the creation stamp; all other columns are written
        ' by the follow-up UPDATE.
        Dim strInsert As String = "INSERT seltaren_prestazioni_extra (rowguid,inserimento_data,inserimento_medico)" &
                                  " VALUES(" &
                                          "'{" & rowguid.ToString & "}'," &
                                            ValidateData.SQLDateTime(inserimento_data) & "," &
                                            ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.ExecCommand(strInsert)

        ' If the INSERT fails, no UPDATE is tried and nothing is logged.
        If rc <> "OK" Then
            Return rc
        End If

        ' From here rc reflects the UPDATE, and the INSERT log entry below records that rc rather
        ' than the INSERT's own.
        rc = Update(DB, loggable)

        log_line.scrivi_log(inserimento_data, TableName, rowguid, strInsert, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)

        Return rc

    End Function

    ''' <summary>
    ''' Same two-step insert as Insert, but it neither fills inserimento_medico from the user nor
    ''' stamps aggiornamento_data and aggiornamento_medico.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        Dim strInsert As String = "INSERT seltaren_prestazioni_extra (rowguid,inserimento_data,inserimento_medico)" &
                          " VALUES(" &
                                  "'{" & rowguid.ToString & "}'," &
                                    ValidateData.SQLDateTime(inserimento_data) & "," &
                                    ValidateData.SQLString(inserimento_medico) & ")"


        rc = DB.ExecCommand(strInsert)

        If rc <> "OK" Then
            Return rc
        End If

        ' Goes straight to UpdateNet, so the modification stamp is written exactly as it is held.
        rc = UpdateNet(DB, False, loggable)

        log_line.scrivi_log(inserimento_data, TableName, rowguid, strInsert, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)

        Return rc

    End Function


    ''' <summary>
    ''' Stamps the modification with the current time and user, then writes the whole row via
    ''' UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        ' The omitted argument leaves return_script False, so the statement is executed.
        rc = UpdateNet(DB, , loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Builds an UPDATE of every column from the current properties; with return_script it hands
    ''' back the text, otherwise it executes and logs it.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String

        ' Extra SET clause, left empty unless the archive is networked.
        Dim Strsql As String = ""

        If DB.Archivio_Rete <> "" Then
            ' Encoding happens before the string is built, so the encoded text is what gets
            ' stored.
            code()   'codifico tutti i capi codificabili
            Strsql = ",ultima_sincronizzazione = " + ValidateData.SQLDateTime(Now)
        End If

        ' If anno and data disagree, for instance anno was set by hand to a different year, anno
        ' is overwritten with the year of data.
        anno = Year(data)

        ' token_postazione is reset to an empty string on every update, and Strsql is appended
        ' after it so the optional clause lands before WHERE.
        Dim strUpdate As String = "UPDATE seltaren_prestazioni_extra set " &
                                    "codice = " & ValidateData.SQLGuid(codice) & "," &
                                    "data = " & ValidateData.SQLDateTime(data) & "," &
                                    "anno = " & ValidateData.SQLInteger(anno) & "," &
                                    "tipo = " & ValidateData.SQLString(tipo) & "," &
                                    "prestazione = " & ValidateData.SQLString(prestazione) & "," &
                                    "prezzo = " & ValidateData.SQLDouble(prezzo) & "," &
                                    "motivo = " & ValidateData.SQLString(motivo) & "," &
                                    "assistito = " & ValidateData.SQLString(assistito_cognome) & "," &
                                    "assistito_nome = " & ValidateData.SQLString(assistito_nome) & "," &
                                    "assistito_data_nascita = " & ValidateData.SQLDate(assistito_data_nascita) & "," &
                                    "indirizzo = " & ValidateData.SQLString(indirizzo) & "," &
                                    "comune = " & ValidateData.SQLString(comune) & "," &
                                    "cap = " & ValidateData.SQLString(cap) & "," &
                                    "provincia = " & ValidateData.SQLString(provincia) & "," &
                                    "codice_fiscale = " & ValidateData.SQLString(codice_fiscale) & "," &
                                    "numero_libretto = " & ValidateData.SQLString(numero_libretto) & "," &
                                    "codice_ASL = " & ValidateData.SQLString(codice_ASL) & "," &
                                    "tipo_contratto = " & ValidateData.SQLString(tipo_contratto) & "," &
                                    "sesso = " & ValidateData.SQLString(sesso) & "," &
                                    "stato_invio = " & ValidateData.SQLString(stato_invio) & "," &
                                    "codice_ppip = " & ValidateData.SQLString(codice_ppip) & "," &
                                    "codice_prestazione = " & ValidateData.SQLString(codice_prestazione) & "," &
                                    "rowguid_protocolli = " & ValidateData.SQLGuid(rowguid_protocolli) & "," &
                                    "data_rendicontazione = " & ValidateData.SQLDateTime(data_rendicontazione) & "," &
                                    "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," &
                                    "inserimento_medico = " & ValidateData.SQLString(inserimento_medico) & "," &
                                    "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," &
                                    "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & "," &
                                    "token_postazione = ''" &
        Strsql &
                                  " WHERE rowguid = '{" & rowguid.ToString() & "}'"

        ' With return_script the statement is returned with a trailing ";" and is neither executed
        ' nor logged. For a networked archive the fields are decoded first.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            ' The returned script carries the encoded values, since the string was built before
            ' decode ran.
            Return strUpdate & ";"
        End If

        rc = DB.ExecCommand(strUpdate)
        ' Decode runs whatever rc is, so the object returns to decoded values even after a failed
        ' UPDATE.
        If DB.Archivio_Rete <> "" Then
            decode()   'decodifico tutti i capi codificabili
        End If
        ' Logged with aggiornamento_data as the timestamp.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strUpdate, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Interface entry point; forwards with logging on, and the default tipo_canc AUT ends up in
    ''' seltaren_cancellazioni.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' Deletes the row by key and, on success, records the deletion in seltaren_cancellazioni.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String

        ' The stamps are not written to the deleted row; they supply the time and user of the
        ' cancellazioni record.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strDelete As String = "DELETE FROM seltaren_prestazioni_extra " &
                                 " WHERE rowguid = '{" + rowguid.ToString() + "}'"
        rc = DB.ExecCommand(strDelete)

        ' Logged before rc is checked, so failed deletes are logged too.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strDelete, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)

        If rc <> "OK" Then
            Return rc
        End If

        ' A row in seltaren_cancellazioni is written only after a successful delete. The rc returned is
        ' the rc of this insert.
        strDelete = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" &
            " VALUES(" & ValidateData.SQLString(TableName) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico) & "," & ValidateData.SQLString(tipo_canc) & ")"
        ' This second insert is not passed to scrivi_log.
        rc = DB.ExecCommand(strDelete)

        Return rc

    End Function


    ' lettura del record tramite rowguid e restituizione del risultato 
    ' nella variabile di istanza rc
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        ' Braces around the Guid match the form used by every other statement here.
        Dim StrSQL As String = "SELECT * FROM seltaren_prestazioni_extra WHERE rowguid = '{" + _rowguid.ToString() + "}'"

        rc = Read(StrSQL, DB) ' leggo il db

        Return rc


    End Function

    ''' <summary>
    ''' Runs a SELECT through DB.getView and loads the first row; returns the getView status on
    ''' failure, otherwise OK or NF.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String

        Dim dw As myDataView = Nothing
        rc = DB.getView(dw, strSQL, TableName)

        If rc <> "OK" Then Return rc

        ' Only row 0 is loaded; an empty result gives NF without touching the properties.
        If dw.Count > 0 Then
            rc = Load_Record(dw, DB, 0)
        Else
            rc = "NF"
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Copies row riga of the view into the properties, decoding on a networked archive; an empty
    ''' view gives NF and leaves the object unchanged.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        ' Only emptiness is checked; riga is taken to be a valid index into the view.
        If Dw.Count > 0 Then
            ' rowguid is read directly, with no DBNull test as used for codice and
            ' rowguid_protocolli.
            rowguid = Dw(riga)("rowguid")
            If Not IsDBNull(Dw(riga)("codice")) Then
                codice = Dw(riga)("codice")
            End If
            If Not IsDBNull(Dw(riga)("rowguid_protocolli")) Then
                rowguid_protocolli = Dw(riga)("rowguid_protocolli")
            End If

            data = Dw.getDateTimeValue(riga, "data")
            anno = Dw.getIntegerValue(riga, "anno")
            tipo = Dw.getStringValue(riga, "tipo")
            prestazione = Dw.getStringValue(riga, "prestazione")
            prezzo = Dw.getDoubleValue(riga, "prezzo")
            motivo = Dw.getStringValue(riga, "motivo")
            ' Column assistito feeds assistito_cognome, mirroring the mapping in UpdateNet.
            assistito_cognome = Dw.getStringValue(riga, "assistito")
            assistito_nome = Dw.getStringValue(riga, "assistito_nome")
            assistito_data_nascita = Dw.getDateTimeValue(riga, "assistito_data_nascita")
            indirizzo = Dw.getStringValue(riga, "indirizzo")
            comune = Dw.getStringValue(riga, "comune")
            cap = Dw.getStringValue(riga, "cap")
            provincia = Dw.getStringValue(riga, "provincia")
            codice_fiscale = Dw.getStringValue(riga, "codice_fiscale")
            numero_libretto = Dw.getStringValue(riga, "numero_libretto")
            codice_ASL = Dw.getStringValue(riga, "codice_ASL")
            tipo_contratto = Dw.getStringValue(riga, "tipo_contratto")
            sesso = Dw.getStringValue(riga, "sesso")
            stato_invio = Dw.getStringValue(riga, "stato_invio")
            codice_ppip = Dw.getStringValue(riga, "codice_ppip")
            codice_prestazione = Dw.getStringValue(riga, "codice_prestazione")
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            data_rendicontazione = Dw.getDateTimeValue(riga, "data_rendicontazione")

            ' Values are stored encoded on a networked archive, so they are decoded right after
            ' loading.
            If DB.Archivio_Rete <> "" Then
                decode()  'decodifico tutti i capi codificabili
            End If
            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc

    End Function

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy, so the clone shares the same mySec instance.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Interface overload without loggable; logging is on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)

    End Function

    ''' <summary>
    ''' Interface overload: executes the statement rather than returning the script, with logging
    ''' on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function


End Class

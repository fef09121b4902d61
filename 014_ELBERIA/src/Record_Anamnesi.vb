''' <summary>
''' One row of seltaren_anamnesi. Insert, InsertNet and UpdateNet all make rowguid equal to codice. On a
''' network archive the fields listed in code() are encoded before writing and decoded after
''' reading.
''' </summary>
Public Class Record_Anamnesi
    Inherits SerializableData
    Implements INetRecord
    Implements IClinicalRecord

    ''' <summary>
    ''' Key matched by the WHERE clause of UpdateNet and Delete and by ReadByGuid, so it must hold
    ''' the stored row's key before those calls. The constructor fills it with a fresh Guid.
    ''' Load_Record overwrites it from the row.
    ''' </summary>
    Public Property rowguid As Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' ReadByCodice filters on this column. Load_Record leaves the current value in place when the
    ''' column is DBNull, so a reused object can keep a codice from an earlier row.
    ''' </summary>
    Public Property codice As Guid Implements IClinicalRecord.codice
    Public Property anamnesi_fisiologica As String
    Public Property anamnesi_patologica As String
    Public Property interventi_chirurgici As String
    Public Property allergie As String
    Public Property ab0 As String
    Public Property rh As String
    Public Property donatore As String
    Public Property donatore_sangue As String
    Public Property gravidanza As String
    ''' <summary>
    ''' Like the other DateTime fields set in the constructor, it starts at 01/01/1800 instead of a
    ''' null. That placeholder is what UpdateNet writes when no real date was set.
    ''' </summary>
    Public Property data_mestruazione As DateTime
    Public Property codice_impianto() As String
    Public Property impianto() As String
    Public Property organo_mancante() As String
    Public Property codice_trasfusione() As String
    Public Property trasfusione() As String
    Public Property data_trasfusione() As DateTime
    Public Property prescrizione_oculistica() As String
    Public Property peso() As String
    Public Property altezza() As String
    Public Property bmi() As String
    Public Property rcv() As String
    Public Property circonferenza_vita() As String
    ''' <summary>
    ''' Holds a date as text. UpdateNet turns it back with CDate, so it must stay parseable under
    ''' the current culture; an empty or free-text value makes the conversion throw while the
    ''' statement is being built.
    ''' </summary>
    Public Property bmi_data_ultimo_calcolo() As String
    ''' <summary>
    ''' Insert and InsertNet reset this to Now, so a value set by the caller before inserting is
    ''' discarded.
    ''' </summary>
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property fumatore As String
    Public Property sigarette_die As String
    Public Property inizio_fumo As String
    Public Property fine_fumo As String
    Public Property alcolici As String
    Public Property alcool_die As String
    Public Property alcool_inizio As String
    Public Property alcool_fine As String
    Public Property mobilita As String
    Public Property attivita_fisica As String
    Public Property codice_istat As String
    Public Property professione As String
    Public Property esposizione_agenti_tossici As String
    Public Property livello_istruzione() As String
    Public Property capacita_motoria_codice As String
    ''' <summary>
    ''' Load_Record fills this from the row, but UpdateNet never writes this property; on a network
    ''' archive it sets the column to the current time instead.
    ''' </summary>
    Public Property ultima_sincronizzazione() As DateTime Implements INetRecord.ultima_sincronizzazione
    Public Property altra_abitudine_voluttuaria_in_atto As String
    Public Property altra_abitudine_voluttuaria As String
    Public Property allergia_mezzo_contrasto As String
    Public Property esposizione_a_radiazioni As String
    Public Property adl As String
    Public Property adl_data_ultimo_calcolo As DateTime
    Public Property mmse As String
    Public Property valvola_cardiaca() As String
    Public Property protesi_ortopedica() As String
    Public Property protesi_altra() As String
    Public Property protesi_note() As String
    Public Property non_autosufficiente As String
    ''' <summary>
    ''' The constructor does not set this, so a new record keeps the DateTime default (year 1) and
    ''' UpdateNet writes that value unless the caller assigns a date.
    ''' </summary>
    Public Property validata_data() As DateTime

    Public Const TableName As String = "seltaren_anamnesi"
    ''' <summary>
    ''' Exposes the table name to INetRecord callers through the field the constructor sets from the
    ''' TableName constant.
    ''' </summary>
    Private ReadOnly Property INetRecord_TableName() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    ''' <summary>
    ''' Result of the last database operation: "OK" on success, "NF" when nothing was found,
    ''' otherwise the text returned by the SQL layer. XmlIgnore keeps it out of the serialized
    ''' record.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc

    Private _myTableName As String

    ''' <summary>
    ''' Encodes 25 free-text and measurement fields in place with mySec.code. The other fields, for
    ''' example ab0, rh, fumatore and all the dates, are stored plain. The field list must stay
    ''' identical to decode's, or a field would be stored encoded but read back unconverted, or the
    ''' reverse.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        anamnesi_fisiologica = mySec.code(anamnesi_fisiologica, False)
        anamnesi_patologica = mySec.code(anamnesi_patologica, False)
        interventi_chirurgici = mySec.code(interventi_chirurgici, False)
        allergie = mySec.code(allergie, False)
        codice_impianto = mySec.code(codice_impianto, False)
        impianto = mySec.code(impianto, False)
        organo_mancante = mySec.code(organo_mancante, False)
        codice_trasfusione = mySec.code(codice_trasfusione, False)
        trasfusione = mySec.code(trasfusione, False)
        prescrizione_oculistica = mySec.code(prescrizione_oculistica, False)
        peso = mySec.code(peso, False)
        altezza = mySec.code(altezza, False)
        bmi = mySec.code(bmi, False)
        rcv = mySec.code(rcv, False)
        circonferenza_vita = mySec.code(circonferenza_vita, False)
        livello_istruzione = mySec.code(livello_istruzione, False)
        adl = mySec.code(adl, False)
        mmse = mySec.code(mmse, False)
        alcool_fine = mySec.code(alcool_fine, False)
        alcool_inizio = mySec.code(alcool_inizio, False)
        protesi_note = mySec.code(protesi_note, False)
        capacita_motoria_codice = mySec.code(capacita_motoria_codice, False)
        professione = mySec.code(professione, False)
        codice_istat = mySec.code(codice_istat, False)
        altra_abitudine_voluttuaria = mySec.code(altra_abitudine_voluttuaria, False)
        Return
    End Sub
    ''' <summary>
    ''' Restores the fields that code() encodes, using the same list in a different order. The loop
    ''' runs mySec.decode over the whole list two times per call, so each field passes through
    ''' decode twice. Load_Record and UpdateNet both depend on this pairing with code().
    ''' </summary>
    Private Sub decode() Implements INetRecord.decode
        Dim i As Integer

        For i = 0 To 1
            anamnesi_fisiologica = mySec.decode(anamnesi_fisiologica, False)
            anamnesi_patologica = mySec.decode(anamnesi_patologica, False)
            interventi_chirurgici = mySec.decode(interventi_chirurgici, False)
            allergie = mySec.decode(allergie, False)
            codice_impianto = mySec.decode(codice_impianto, False)
            impianto = mySec.decode(impianto, False)
            organo_mancante = mySec.decode(organo_mancante, False)
            codice_trasfusione = mySec.decode(codice_trasfusione, False)
            trasfusione = mySec.decode(trasfusione, False)
            prescrizione_oculistica = mySec.decode(prescrizione_oculistica, False)
            peso = mySec.decode(peso, False)
            altezza = mySec.decode(altezza, False)
            bmi = mySec.decode(bmi, False)
            rcv = mySec.decode(rcv, False)
            circonferenza_vita = mySec.decode(circonferenza_vita, False)
            livello_istruzione = mySec.decode(livello_istruzione, False)
            adl = mySec.decode(adl, False)
            mmse = mySec.decode(mmse, False)
            capacita_motoria_codice = mySec.decode(capacita_motoria_codice, False)
            alcool_fine = mySec.decode(alcool_fine, False)
            alcool_inizio = mySec.decode(alcool_inizio, False)
            protesi_note = mySec.decode(protesi_note, False)
            professione = mySec.decode(professione, False)
            codice_istat = mySec.decode(codice_istat, False)
            altra_abitudine_voluttuaria = mySec.decode(altra_abitudine_voluttuaria, False)
        Next i
        Return
    End Sub

    ''' <summary>
    ''' Each record owns one Security instance. clone() copies the reference, so a clone and its
    ''' source share it.
    ''' </summary>
    Dim mySec As New Security()
    ''' <summary>
    ''' Sets every string to "" and the dates to 01/01/1800, so UpdateNet can run on a fresh object
    ''' without null values. Both day and month are 01, so CDate reads the same date whichever order
    ''' the culture uses.
    ''' </summary>
    Public Sub New()
        Me._myTableName = Record_Anamnesi.TableName
        rowguid = Guid.NewGuid()
        anamnesi_fisiologica = ""
        anamnesi_patologica = ""
        interventi_chirurgici = ""
        allergie = ""
        ab0 = ""
        rh = ""
        donatore = ""
        donatore_sangue = ""
        gravidanza = ""
        data_mestruazione = CDate("01/01/1800")
        codice_impianto = ""
        impianto = ""
        organo_mancante = ""
        codice_trasfusione = ""
        trasfusione = ""
        data_trasfusione = CDate("01/01/1800")
        prescrizione_oculistica = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        ' Provisional only: Insert, InsertNet and Load_Record all replace it.
        inserimento_data = Now
        aggiornamento_data = Now
        peso = ""
        altezza = ""
        bmi = ""
        rcv = ""
        circonferenza_vita = ""
        ' Stored as text because the property is a String. It gives UpdateNet's CDate a parseable
        ' value instead of an empty string.
        bmi_data_ultimo_calcolo = "01/01/1800"
        livello_istruzione = ""
        fumatore = ""
        sigarette_die = ""
        inizio_fumo = ""
        fine_fumo = ""
        alcolici = ""
        alcool_die = ""
        alcool_inizio = ""
        alcool_fine = ""
        non_autosufficiente = ""
        mobilita = ""
        attivita_fisica = ""
        codice_istat = ""
        professione = ""
        esposizione_agenti_tossici = ""
        altra_abitudine_voluttuaria = ""
        altra_abitudine_voluttuaria_in_atto = ""
        allergia_mezzo_contrasto = ""
        esposizione_a_radiazioni = ""
        adl = ""
        adl_data_ultimo_calcolo = CDate("01/01/1800")
        mmse = ""
        capacita_motoria_codice = ""
        valvola_cardiaca = ""
        protesi_ortopedica = ""
        protesi_altra = ""
        protesi_note = ""
        ultima_sincronizzazione = CDate("01/01/1800")
        ' "NF" marks an object not yet read or written; Read and Load_Record return the same code
        ' when no row is found.
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Works in two steps. It inserts a minimal row carrying only the key and insertion columns,
    ''' then calls Update to write every other column. If the INSERT fails, its rc is returned at
    ''' once, no UPDATE is tried and nothing is logged. On success the log line records the INSERT
    ''' statement together with Update's rc.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strsql As String

        ' The assignment below overwrites this unconditionally, so inserimento_medico always ends
        ' as DB.CodiceFiscaleUtente whatever the caller set.
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If

        Me.rowguid = Me.codice
        Me.inserimento_data = Now
        Me.inserimento_medico = DB.CodiceFiscaleUtente

        ' Values are inlined as literals formatted by the ValidateData helpers; the SQL layer
        ' receives one finished statement.
        strsql = "INSERT seltaren_anamnesi (rowguid,codice,inserimento_data,inserimento_medico) VALUES(" & ValidateData.SQLGuid(Me.rowguid) & "," & ValidateData.SQLGuid(Me.codice) & "," &
            ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        Else
            ' Update stamps aggiornamento_data and aggiornamento_medico with the current time and
            ' user, so a newly inserted row carries both insertion and update stamps from this
            ' call.
            rc = Me.Update(DB, loggable)
            log_line.scrivi_log(CStr(Me.inserimento_data), TableName, Me.rowguid, strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Same INSERT as Insert, but it goes straight to UpdateNet. The object's aggiornamento_data
    ''' and aggiornamento_medico are therefore written as they are instead of being restamped.
    ''' InsertNet also does not keep a caller-set inserimento_medico.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strsql As String

        Me.rowguid = Me.codice
        Me.inserimento_data = Now
        Me.inserimento_medico = DB.CodiceFiscaleUtente

        strsql = "INSERT seltaren_anamnesi (rowguid,codice,inserimento_data,inserimento_medico) VALUES(" & ValidateData.SQLGuid(Me.rowguid) & "," & ValidateData.SQLGuid(Me.codice) & "," &
            ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        Else
            ' return_script is False, so the UPDATE is executed here; its rc becomes the result
            ' and is what the insert log line records.
            rc = Me.UpdateNet(DB, False, loggable)
            log_line.scrivi_log(CStr(Me.inserimento_data), TableName, Me.rowguid, strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Stamps the update time and the current user, then delegates; the statement is always
    ''' executed, never returned as a script.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = Me.UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Builds one UPDATE that overwrites every column, so fields left at their constructor defaults
    ''' also reach the row. When return_script is True the statement is returned with ";" appended,
    ''' without executing or logging, and rc keeps its previous value. Otherwise rc and the return
    ''' value are the SQL layer's result.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim strsql As String
        Dim sUpdSync As String = ""


        If DB.Archivio_Rete <> "" Then
            ' code() rewrites the fields on this object in place; they are decoded again once the
            ' statement has been built, so the object keeps plain values, also when return_script
            ' is True.
            Me.code()
            ' Appended only on a network archive; on a local archive the ultima_sincronizzazione
            ' column is left as it was.
            sUpdSync = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        ' The SET clause writes codice into both rowguid and codice, while WHERE matches the
        ' object's current rowguid. Example: with rowguid A and codice B, the row keyed A ends
        ' with rowguid B. token_postazione is always reset to an empty string.
        strsql = "UPDATE seltaren_anamnesi set " &
            "rowguid = " & ValidateData.SQLString(Me.codice.ToString(), 0, True) & "," &
            "codice = " & ValidateData.SQLString(Me.codice.ToString(), 0, True) & "," &
            "anamnesi_fisiologica = " & ValidateData.SQLString(Me.anamnesi_fisiologica, 0, True) & "," &
            "anamnesi_patologica = " & ValidateData.SQLString(Me.anamnesi_patologica, 0, True) & "," &
            "interventi_chirurgici = " & ValidateData.SQLString(Me.interventi_chirurgici, 0, True) & "," &
            "allergie = " & ValidateData.SQLString(Me.allergie, 0, True) & "," &
            "ab0 = " & ValidateData.SQLString(Me.ab0, 0, True) & "," &
            "rh = " & ValidateData.SQLString(Me.rh, 0, True) & "," &
            "donatore = " & ValidateData.SQLString(Me.donatore, 0, True) & "," &
            "donatore_sangue = " & ValidateData.SQLString(Me.donatore_sangue, 0, True) & "," &
            "gravidanza = " & ValidateData.SQLString(Me.gravidanza, 0, True) & "," &
            "data_mestruazione = " & ValidateData.SQLDateTime(Me.data_mestruazione) & "," &
            "codice_impianto = " & ValidateData.SQLString(Me.codice_impianto, 0, True) & "," &
            "impianto = " & ValidateData.SQLString(Me.impianto, 0, True) & "," &
            "organo_mancante = " & ValidateData.SQLString(Me.organo_mancante, 0, True) & "," &
            "codice_trasfusione = " & ValidateData.SQLString(Me.codice_trasfusione, 0, True) & "," &
            "trasfusione = " & ValidateData.SQLString(Me.trasfusione, 0, True) & "," &
            "peso = " & ValidateData.SQLString(Me.peso, 0, True) & "," &
            "altezza = " & ValidateData.SQLString(Me.altezza, 0, True) & "," &
            "rcv = " & ValidateData.SQLString(Me.rcv, 0, True) & "," &
            "bmi = " & ValidateData.SQLString(Me.bmi, 0, True) & "," &
            "bmi_data_ultimo_calcolo = " & ValidateData.SQLDateTime(CDate(Me.bmi_data_ultimo_calcolo)) & "," &
            "circonferenza_vita = " & ValidateData.SQLString(Me.circonferenza_vita, 0, True) & "," &
            "data_trasfusione = " & ValidateData.SQLDateTime(Me.data_trasfusione) & "," &
            "prescrizione_oculistica = " & ValidateData.SQLString(Me.prescrizione_oculistica, 0, True) & "," &
            "alcolici = " & ValidateData.SQLString(Me.alcolici, 0, True) & "," &
            "alcool_die = " & ValidateData.SQLString(Me.alcool_die, 0, True) & "," &
            "alcool_inizio = " & ValidateData.SQLString(Me.alcool_inizio, 0, True) & "," &
            "alcool_fine = " & ValidateData.SQLString(Me.alcool_fine, 0, True) & "," &
            "attivita_fisica = " & ValidateData.SQLString(Me.attivita_fisica, 0, True) & "," &
            "mobilita = " & ValidateData.SQLString(Me.mobilita, 0, True) & "," &
            "fumatore = " & ValidateData.SQLString(Me.fumatore, 0, True) & "," &
            "codice_istat = " & ValidateData.SQLString(Me.codice_istat, 0, True) & "," &
            "professione = " & ValidateData.SQLString(Me.professione, 0, True) & "," &
            "livello_istruzione = " & ValidateData.SQLString(Me.livello_istruzione, 0, True) & "," &
            "esposizione_agenti_tossici = " & ValidateData.SQLString(Me.esposizione_agenti_tossici, 0, True) & "," &
            "sigarette_die = " & ValidateData.SQLString(Me.sigarette_die, 0, True) & "," &
            "inizio_fumo = " & ValidateData.SQLString(Me.inizio_fumo, 0, True) & "," &
            "fine_fumo = " & ValidateData.SQLString(Me.fine_fumo, 0, True) & "," &
            "altra_abitudine_voluttuaria = " & ValidateData.SQLString(Me.altra_abitudine_voluttuaria, 0, True) & "," &
            "altra_abitudine_voluttuaria_in_atto = " & ValidateData.SQLString(Me.altra_abitudine_voluttuaria_in_atto, 0, True) & "," &
            "allergia_mezzo_contrasto = " & ValidateData.SQLString(Me.allergia_mezzo_contrasto, 0, True) & "," &
            "esposizione_a_radiazioni = " & ValidateData.SQLString(Me.esposizione_a_radiazioni, 0, True) & "," &
            "adl = " & ValidateData.SQLString(Me.adl, 0, True) & "," &
            "adl_data_ultimo_calcolo = " & ValidateData.SQLDateTime(Me.adl_data_ultimo_calcolo) & "," &
            "mmse = " & ValidateData.SQLString(Me.mmse, 0, True) & "," &
            "capacita_motoria_codice = " & ValidateData.SQLString(Me.capacita_motoria_codice, 0, True) & "," &
            "valvola_cardiaca = " & ValidateData.SQLString(Me.valvola_cardiaca, 0, True) & "," &
            "protesi_ortopedica = " & ValidateData.SQLString(Me.protesi_ortopedica, 0, True) & "," &
            "protesi_altra = " & ValidateData.SQLString(Me.protesi_altra, 0, True) & "," &
            "protesi_note = " & ValidateData.SQLString(Me.protesi_note, 0, True) & "," &
            "non_autosufficiente = " & ValidateData.SQLString(Me.non_autosufficiente, 0, True) & "," &
            "validata_data= " & ValidateData.SQLDateTime(Me.validata_data) & "," &
            "inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & "," &
            "inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico, 0, True) & "," &
            "aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," &
            "aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," &
            "token_postazione = ''" & sUpdSync &
            " WHERE rowguid = '{" & Me.rowguid.ToString() & "}'"
        ' The statement text already holds the encoded values, so restoring the fields here does
        ' not change what is executed or returned.
        If DB.Archivio_Rete <> "" Then
            Me.decode()
        End If

        If return_script = True Then
            Return strsql & ";"
        Else
            rc = DB.ExecCommand(strsql)
            ' Logged with aggiornamento_data as its timestamp and the update-logging switches;
            ' loggable is passed through so callers can silence it.
            log_line.scrivi_log(CStr(Me.aggiornamento_data), TableName, Me.rowguid, strsql, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Interface entry point: always logs, and keeps the "AUT" default for the deletion type.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Me.Delete(DB, tipo_canc, True)
    End Function
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        Dim strsql As String

        ' These stamps are not written to the deleted row. They become the inserimento columns of
        ' the seltaren_cancellazioni entry.
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        strsql = "DELETE FROM seltaren_anamnesi " _
                  & " WHERE rowguid = '{" & Me.rowguid.ToString() & "}'"

        rc = DB.ExecCommand(strsql)
        ' The delete is logged whether it succeeded or not, using the update stamp just set.
        log_line.scrivi_log(CStr(Me.aggiornamento_data), TableName, Me.rowguid, strsql, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)

        ' Only a successful delete adds a row to seltaren_cancellazioni, recording the table, rowguid,
        ' time, user and tipo_canc ("AUT" by default). If that second insert fails, the record is
        ' already gone and the insert's rc is returned.
        If rc <> "OK" Then
            Return rc
        Else
            strsql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" &
                ValidateData.SQLString(TableName, 0, True) & "," &
                ValidateData.SQLGuid(Me.rowguid) & "," &
                ValidateData.SQLDateTime(Me.aggiornamento_data) & "," &
                ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," &
                ValidateData.SQLString(tipo_canc, 0, True) & ")"
            rc = DB.ExecCommand(strsql)
            Return rc
        End If
    End Function


    ''' <summary>
    ''' The Guid is wrapped in braces and quotes as a string literal. Any result, including "NF", is
    ''' also stored in rc by Read.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strsql As String

        strsql = "SELECT * FROM seltaren_anamnesi WHERE rowguid = '{" & _rowguid.ToString() & "}'"
        rc = Read(strsql, DB)

        Return rc
    End Function
    ''' <summary>
    ''' The parameter is compared with the codice column, not rowguid. If several rows share a
    ''' codice, only the first row the query returns is loaded, and the SELECT sets no order.
    ''' </summary>
    Public Function ReadByCodice(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim strsql As String

        strsql = "SELECT * FROM seltaren_anamnesi WHERE codice = '{" & _rowguid.ToString() & "}'"
        rc = Read(strsql, DB)

        Return rc
    End Function
    ''' <summary>
    ''' Shared by both lookups. A failure from getView is returned unchanged. An empty result gives
    ''' "NF" and leaves every field as it was; otherwise the first row is loaded.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String

        Dim Data1 As myDataView = Nothing
        rc = DB.getView(Data1, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            If (Data1.Count > 0) Then
                rc = Me.Load_Record(Data1, DB)
                Return rc
            Else
                rc = "NF"
                Return rc
            End If
        End If
    End Function
    ''' <summary>
    ''' Copies row riga of the view into the fields, reading strings through getStringValue with
    ''' True as its third argument. On a network archive decode() then reverses the encoding
    ''' UpdateNet applied. An empty view gives "NF" and changes nothing.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            ' Assigned straight from the view with no DBNull check, unlike codice below.
            rowguid = Dw(riga)("rowguid")

            If Not IsDBNull(Dw(riga)("codice")) Then
                codice = Dw(riga)("codice")
            End If


            anamnesi_fisiologica = Dw.getStringValue(riga, "anamnesi_fisiologica", True)
            anamnesi_patologica = Dw.getStringValue(riga, "anamnesi_patologica", True)
            interventi_chirurgici = Dw.getStringValue(riga, "interventi_chirurgici", True)
            allergie = Dw.getStringValue(riga, "allergie", True)
            ab0 = Dw.getStringValue(riga, "ab0", True)
            rh = Dw.getStringValue(riga, "rh", True)
            donatore = Dw.getStringValue(riga, "donatore", True)
            donatore_sangue = Dw.getStringValue(riga, "donatore_sangue", True)
            gravidanza = Dw.getStringValue(riga, "gravidanza", True)
            data_mestruazione = Dw.getDateTimeValue(riga, "data_mestruazione")
            codice_impianto = Dw.getStringValue(riga, "codice_impianto", True)
            impianto = Dw.getStringValue(riga, "impianto", True)
            peso = Dw.getStringValue(riga, "peso", True)
            altezza = Dw.getStringValue(riga, "altezza", True)
            bmi = Dw.getStringValue(riga, "bmi", True)
            rcv = Dw.getStringValue(riga, "rcv", True)
            ' The DateTime is turned into culture-formatted text, which UpdateNet later parses
            ' with CDate under the same culture.
            bmi_data_ultimo_calcolo = CStr(Dw.getDateTimeValue(riga, "bmi_data_ultimo_calcolo"))
            circonferenza_vita = Dw.getStringValue(riga, "circonferenza_vita", True)
            organo_mancante = Dw.getStringValue(riga, "organo_mancante", True)
            codice_trasfusione = Dw.getStringValue(riga, "codice_trasfusione", True)
            trasfusione = Dw.getStringValue(riga, "trasfusione", True)
            data_trasfusione = Dw.getDateTimeValue(riga, "data_trasfusione")
            prescrizione_oculistica = Dw.getStringValue(riga, "prescrizione_oculistica", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            fumatore = Dw.getStringValue(riga, "fumatore", True)
            codice_istat = Dw.getStringValue(riga, "codice_istat", True)
            professione = Dw.getStringValue(riga, "professione", True)
            esposizione_agenti_tossici = Dw.getStringValue(riga, "esposizione_agenti_tossici", True)
            sigarette_die = Dw.getStringValue(riga, "sigarette_die", True)
            inizio_fumo = Dw.getStringValue(riga, "inizio_fumo", True)
            fine_fumo = Dw.getStringValue(riga, "fine_fumo", True)
            alcolici = Dw.getStringValue(riga, "alcolici", True)
            alcool_die = Dw.getStringValue(riga, "alcool_die", True)
            alcool_inizio = Dw.getStringValue(riga, "alcool_inizio", True)
            alcool_fine = Dw.getStringValue(riga, "alcool_fine", True)
            altra_abitudine_voluttuaria = Dw.getStringValue(riga, "altra_abitudine_voluttuaria", True)
            altra_abitudine_voluttuaria_in_atto = Dw.getStringValue(riga, "altra_abitudine_voluttuaria_in_atto", True)
            attivita_fisica = Dw.getStringValue(riga, "attivita_fisica", True)
            mobilita = Dw.getStringValue(riga, "mobilita", True)
            allergia_mezzo_contrasto = Dw.getStringValue(riga, "allergia_mezzo_contrasto", True)
            esposizione_a_radiazioni = Dw.getStringValue(riga, "esposizione_a_radiazioni", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            adl = Dw.getStringValue(riga, "adl", True)
            adl_data_ultimo_calcolo = Dw.getDateTimeValue(riga, "adl_data_ultimo_calcolo")
            mmse = Dw.getStringValue(riga, "mmse", True)
            capacita_motoria_codice = Dw.getStringValue(riga, "capacita_motoria_codice", True)
            valvola_cardiaca = Dw.getStringValue(riga, "valvola_cardiaca", True)
            protesi_ortopedica = Dw.getStringValue(riga, "protesi_ortopedica", True)
            protesi_altra = Dw.getStringValue(riga, "protesi_altra", True)
            protesi_note = Dw.getStringValue(riga, "protesi_note", True)
            non_autosufficiente = Dw.getStringValue(riga, "non_autosufficiente", True)
            validata_data = Dw.getDateTimeValue(riga, "validata_data")
            livello_istruzione = Dw.getStringValue(riga, "livello_istruzione", True)
            ' Must come after every field is loaded, because decode() works on the values already
            ' in the properties.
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
    ''' Shallow copy made with MemberwiseClone. String fields can be reassigned on either copy
    ''' without affecting the other, but the mySec instance is shared.
    ''' </summary>
    Public Function clone() As Object Implements IClinicalRecord.clone, INetRecord.clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Interface form that always logs.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface form: executes the statement and logs it, never returning a script.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function

End Class

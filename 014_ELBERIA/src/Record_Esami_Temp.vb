''' <summary>
''' Holds one exam line of a patient's pending prescription and keeps it in the seltaren_esami_temp
''' table through the INetRecord contract. Insert writes a skeleton row and then Update fills every
''' column through UpdateNet. The Read methods and the shared list builders go the other way through
''' Load_Record. When the connection has a network archive (Archivio_Rete not empty), eleven text
''' fields are passed through code() before they go into SQL and through decode() afterwards and
''' after loading, so callers see readable values between calls. esenzioni_applicabili joins the
''' active patient's exemptions with the exemptions linked to this exam, and the bracket-based
''' esenzione_stampa_* properties mark which exemption codes get printed.
''' </summary>
Public Class Record_Esami_Temp
    Inherits SerializableData
    Implements INetRecord


#Region " PROPERTY "
    Public Property rowguid As Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Holds the patient's guid: getEsamiInPrescrizione selects rows with codice equal to
    ''' guid_paziente, and the ReadBy* lookups scope by it too.
    ''' </summary>
    Public Property codice As Guid
    ''' <summary>
    ''' Defaults to 1 in the constructor and is read back with getIntegerValue.
    ''' </summary>
    Public Property pezzi As Integer
    ''' <summary>
    ''' "LA" marks a laboratory exam for getEsamiInPrescrizione, and "VS" makes
    ''' esenzioni_applicabili look up associable exemptions by codice_banca_dati instead of
    ''' codice_dm96.
    ''' </summary>
    Public Property tipo As String
    Public Property codice_dm96 As String
    Public Property codice_reg As String
    Public Property nome As String
    Public Property branca As String
    Public Property branca_regionale As String

#Region " ESENZIONE "
    ''' <summary>
    ''' Prezzo massimo concedibile al farma/esame
    ''' </summary>
    Public Property prezzo As Double

    ''' <summary>
    ''' Codice Ssn legato all'esenzione per patologia (889,030,048)
    ''' </summary>
    Public Property esenzione_patologia As String
    ''' <summary>
    ''' The getter reports whether the pathology code is printed: an empty code or one fully wrapped
    ''' in brackets gives False, anything else True. The setter strips brackets and re-wraps only
    ''' when False is set on a non-empty code, so "048" set to False becomes "[048]", "[048]" set to
    ''' True becomes "048", and "" stays "" either way. The property is not serialized, because it
    ''' only reads and rewrites esenzione_patologia.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property esenzione_stampa_patologia As Boolean
        Get
            'restituisce falso se il codice è un'esenzione automatica tra parentesi quadre senza altro codice ssn
            If esenzione_patologia = "" OrElse (esenzione_patologia.StartsWith("[") And esenzione_patologia.EndsWith("]")) Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            'toglie eventuali esenzioni vecchie
            Dim val As String = esenzione_patologia.TrimStart("[").TrimEnd("]")
            If value = True Or val = "" Then
                esenzione_patologia = val
            Else
                esenzione_patologia = "[" & val & "]"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Codice Ssn legato all'esenzione per reddito
    ''' </summary>
    Public Property esenzione_reddito As String
    ''' <summary>
    ''' Same bracket rule as esenzione_stampa_patologia, applied to esenzione_reddito: "[E01]" reads
    ''' as False and setting True stores "E01".
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property esenzione_stampa_reddito As Boolean
        Get
            'restituisce falso se il codice è un'esenzione automatica tra parentesi quadre senza altro codice ssn
            If esenzione_reddito = "" OrElse (esenzione_reddito.StartsWith("[") And esenzione_reddito.EndsWith("]")) Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            'toglie eventuali esenzioni vecchie
            Dim val As String = esenzione_reddito.TrimStart("[").TrimEnd("]")
            If value = True Or val = "" Then
                esenzione_reddito = val
            Else
                esenzione_reddito = "[" & val & "]"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Invalidity exemption code. Its printing state is kept by the bracket wrapping handled in
    ''' esenzione_stampa_invalidita.
    ''' </summary>
    Public Property esenzione_invalidita As String
    ''' <summary>
    ''' Same bracket rule as the pathology flag, applied to esenzione_invalidita. Setting False on
    ''' an empty code leaves it empty instead of storing "[]".
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property esenzione_stampa_invalidita As Boolean
        Get
            'restituisce falso se il codice è un'esenzione automatica tra parentesi quadre senza altro codice ssn
            If esenzione_invalidita = "" OrElse (esenzione_invalidita.StartsWith("[") And esenzione_invalidita.EndsWith("]")) Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            'toglie eventuali esenzioni vecchie
            Dim val As String = esenzione_invalidita.TrimStart("[").TrimEnd("]")
            If value = True Or val = "" Then
                esenzione_invalidita = val
            Else
                esenzione_invalidita = "[" & val & "]"
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' One of the eleven fields passed through code() and decode() for network archives.
    ''' </summary>
    Public Property caselle_a_disposizione_regione As String
    Public Property flag_reddito As String
    Public Property flag_altre As String
    Public Property a_domicilio As String
    Public Property ricettario As String
    Public Property nota_esame As String
    Public Property nota_prescrizione As String
    Public Property quesito_diagnostico As String
    Public Property codice_icd As String
    Public Property suggerita As String
    Public Property da_stampare As String
    Public Property abituale As String
    Public Property priorita As String
    ''' <summary>
    ''' These four audit fields are required by INetRecord. Insert, Update and Delete stamp them
    ''' from the connection's CodiceFiscaleUtente and the current time.
    ''' </summary>
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    ''' <summary>
    ''' Kept as text and written with SQLString, unlike pezzi and peso, which are integers.
    ''' </summary>
    Public Property numero_prestazioni As String
    'Usato nella versione mediStar?si 
    Public Property dematerializzata As String
    Public Property ricetta As String
    ''' NUOVO TRATTAMENTO CICLICO
    ''' Stringa SQL di riepilogo della ricetta
    '''  legata al campo "ricetta"
    Public Property cicli As String
    Public Property blocca As String
    Public Property codice_banca_dati As String
    'nuovo catalogo emilia romagna
    Public Property catalogo As String
    ''' <summary>
    ''' Saved as a string through ToStringCode and restored in Load_Record through FromStringCode.
    ''' </summary>
    Public Property tipo_accesso As DFDenums.enTipoAccesso
    Public Property da_eseguire_entro As Integer
    ''' <summary>
    ''' Saved only when applicable or carrying a note; otherwise the column is written as an empty
    ''' string and reloads as a fresh default object.
    ''' </summary>
    Public Property decreto_appropriatezza As nuovaPrescrizione.Appropriatezza
    ''' <summary>
    ''' Persisted as its XML text, and reloaded only when the stored text starts with "&lt;".
    ''' </summary>
    Public Property meta_dati As MetaDatiPrescrizione
    ''' <summary>
    ''' The value is loaded lazily and not serialized. The first read fetches it by
    ''' codice_banca_dati from the database in GB.MyDB and caches it in _meta_dati_prestazione. If
    ''' that lookup yields Nothing, the next read tries again. Changing codice_banca_dati does not
    ''' clear a cached value; only the setter replaces it.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property meta_dati_prestazione As MetadatiPrestazione
        Get
            'lo devo caricare dal db
            If _meta_dati_prestazione Is Nothing Then
                Dim tmp As String = ""
                _meta_dati_prestazione = Record_tab_prestazioni.getMetaDati(Me.codice_banca_dati, GB.MyDB)
            End If

            Return _meta_dati_prestazione
        End Get
        Set(value As MetadatiPrestazione)
            _meta_dati_prestazione = value
        End Set
    End Property
    ''' <summary>
    ''' Backing cache for meta_dati_prestazione. Nothing means the value is not loaded yet.
    ''' </summary>
    Dim _meta_dati_prestazione As MetadatiPrestazione = Nothing
    ''' <summary>
    ''' Starts at 1 and stays 1 on load unless the stored value is numeric.
    ''' </summary>
    Public Property peso As Integer
    ''' <summary>
    ''' Encoder used by code() and decode() on the same fields, always with False as the second
    ''' argument.
    ''' </summary>
    Private mySec As New Security
    ''' <summary>
    ''' data dell'ultimo aggiornamento inviato al server remoto mySql
    ''' </summary>
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione

    ''' <summary>
    ''' Table name reused by every SQL statement built here, by getView and by the deletion log row.
    ''' </summary>
    Public Const TableName As String = "seltaren_esami_temp"

    ''' <summary>
    ''' The interface member is private and returns the instance copy of TableName.
    ''' </summary>
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    Dim _myTableName As String = TableName

    ''' <summary>
    ''' Last result code: "OK" on success, "NF" when no row matched or the record is new, or the
    ''' text returned by the database layer on failure.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property rc As String Implements INetRecord.rc
#End Region

    ''' <summary>
    ''' Encodes in place before values are written to a network archive. Every caller must follow it
    ''' with decode(), as UpdateNet does, or the object stays encoded.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        codice_dm96 = mySec.code(codice_dm96, False)
        codice_reg = mySec.code(codice_reg, False)
        nome = mySec.code(nome, False)
        esenzione_patologia = mySec.code(esenzione_patologia, False)
        esenzione_reddito = mySec.code(esenzione_reddito, False)
        esenzione_invalidita = mySec.code(esenzione_invalidita, False)
        caselle_a_disposizione_regione = mySec.code(caselle_a_disposizione_regione, False)
        nota_esame = mySec.code(nota_esame, False)
        nota_prescrizione = mySec.code(nota_prescrizione, False)
        quesito_diagnostico = mySec.code(quesito_diagnostico, False)
        codice_icd = mySec.code(codice_icd, False)
    End Sub

    ''' <summary>
    ''' Reverses code() on the same eleven fields. Load_Record calls it after reading from a network
    ''' archive, because the stored values are encoded.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        codice_dm96 = mySec.decode(codice_dm96, False)
        codice_reg = mySec.decode(codice_reg, False)
        nome = mySec.decode(nome, False)
        esenzione_patologia = mySec.decode(esenzione_patologia, False)
        esenzione_reddito = mySec.decode(esenzione_reddito, False)
        esenzione_invalidita = mySec.decode(esenzione_invalidita, False)
        caselle_a_disposizione_regione = mySec.decode(caselle_a_disposizione_regione, False)
        nota_esame = mySec.decode(nota_esame, False)
        nota_prescrizione = mySec.decode(nota_prescrizione, False)
        quesito_diagnostico = mySec.decode(quesito_diagnostico, False)
        codice_icd = mySec.decode(codice_icd, False)
    End Sub

    ''' <summary>
    ''' Defaults give a new record its own rowguid and no patient (empty codice). The S/N flags
    ''' start as "N", except ricettario and da_stampare, which start as "S". rc starts at "NF" until
    ''' a read or write succeeds.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        rowguid = Guid.NewGuid
        codice = Guid.Empty
        pezzi = 1
        tipo = ""
        codice_dm96 = ""
        codice_reg = ""
        nome = ""
        branca = ""
        branca_regionale = ""
        prezzo = 0
        esenzione_patologia = ""
        esenzione_reddito = ""
        esenzione_invalidita = ""
        caselle_a_disposizione_regione = ""
        flag_reddito = "N"
        flag_altre = "N"
        a_domicilio = "N"
        ricettario = "S"
        nota_esame = ""
        nota_prescrizione = ""
        quesito_diagnostico = ""
        codice_icd = ""
        suggerita = "N"
        da_stampare = "S"
        abituale = "N"
        priorita = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now()
        aggiornamento_data = Now()
        numero_prestazioni = ""
        dematerializzata = "N"
        ricetta = ""
        cicli = ""
        blocca = "N"
        tipo_accesso = DFDenums.enTipoAccesso.Non_Specificato
        decreto_appropriatezza = New nuovaPrescrizione.Appropriatezza
        meta_dati = New MetaDatiPrescrizione

        ' The string converts to a Date and acts as the never-synchronized sentinel that Delete
        ' relies on.
        ultima_sincronizzazione = "01/01/1800"
        peso = 1
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Builds the exemptions usable on this exam for the active patient, keyed by getLinkCode. The
    ''' optional flags select categories: pregnancy prefix, PA, RA, RE and IN.
    ''' includi_tutte_048_rare also lets in exam-only rare or "048" exemptions that are not linked
    ''' to this exam. A scadenza of 1800 counts as never expiring.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property esenzioni_applicabili(Optional ByVal patologia As Boolean = True, Optional ByVal rara As Boolean = True, Optional ByVal reddito As Boolean = True, _
                                                                                 Optional ByVal invalidita As Boolean = True, Optional ByVal gravidanza As Boolean = True, Optional ByVal includi_tutte_048_rare As Boolean = False) As Dictionary(Of String, Record_Esenzione)
        Get
            ' With no active patient the result is an empty dictionary, and nothing is queried.
            If pazienteAttivo(True) Is Nothing Then Return New Dictionary(Of String, Record_Esenzione)

            Dim tmp_0 As New Dictionary(Of String, Record_Esenzione)

            'aggiunta applicata solo a quelle generiche dei medici di base: 0-14 anni leggi 415 del 2011
            Dim dizionario As List(Of Record_Esenzione) = (From es In pazienteAttivo(True).esenzioni_applicabili.Values _
                                                 Where (es.scadenza > Today Or es.scadenza = CDate("01/01/1800")) And (es.totale = Record_Esenzione_Base.EnumTipoEsenzioneTotale.Esami Or es.totale = Record_Esenzione_Base.EnumTipoEsenzioneTotale.Tutti) _
                                                  Select es).ToList()

            For Each es As Record_Esenzione In dizionario
                If Not tmp_0.ContainsKey(es.getLinkCode) Then tmp_0.Add(es.getLinkCode, es)
            Next

            ' For tipo "VS" the associable codes come from the exam's catalogue code
            ' (codice_banca_dati); for every other tipo they come from codice_dm96. Either way
            ' they are scoped to the active patient.
            Dim lista_ese_associate As List(Of String)
            If Me.tipo = "VS" Then
                lista_ese_associate = Record_tab_esenzioni_prestazioni.codici_esenzioni_associabili_esame(GB, Me.codice_banca_dati, pazienteAttivo(True).rowguid)
            Else
                lista_ese_associate = Record_tab_esenzioni_prestazioni.codici_esenzioni_associabili_esame(GB, Me.codice_dm96, pazienteAttivo(True).rowguid)
            End If

            'aggiunge le altre esenzioni
            For Each es048 As Record_Esenzione In pazienteAttivo(True).esenzioni_applicabili.Values
                ' Second pass: exam-only exemptions are added only when this exam is linked to
                ' them, or, with includi_tutte_048_rare, when they are rare (RA) or their SSN code
                ' starts with "048". Codes already taken in the first pass are skipped.
                If es048.totale = Record_Esenzione_BASE.EnumTipoEsenzioneTotale.SoloEsami Or es048.totale = Record_Esenzione_BASE.EnumTipoEsenzioneTotale.SoloFarmaci_Esami Then
                    If Not tmp_0.ContainsKey(es048.getLinkCode) Then
                        If es048.scadenza > Today Or es048.scadenza = CDate("01/01/1800") Then
                            'aggiunge le esenzioni associate e le rare
                            '===========================================================
                            If lista_ese_associate.Contains(es048.getLinkCode) Or (includi_tutte_048_rare AndAlso (es048.tipo_esenzione = "RA" Or es048.codice_ssn.StartsWith("048"))) Then tmp_0.Add(es048.getLinkCode, es048)
                        End If
                    End If
                End If
            Next

            'cancella quelle rilevanti in base ai filtri impostati
            Dim tmp As New Dictionary(Of String, Record_Esenzione)
            ' The ElseIf chain tests the pregnancy prefix first. A pregnancy code of type PA with
            ' gravidanza False and patologia True still falls through to the PA branch and is
            ' kept. An entry whose type is not PA, RA, RE or IN, and which has no pregnancy
            ' prefix, is always dropped.
            For Each kv As KeyValuePair(Of String, Record_Esenzione) In tmp_0
                If kv.Value.codice_ssn.StartsWith(obj_Parametri.Ese_Prefisso_Gravidanza) And gravidanza = True Then
                    tmp.Add(kv.Key, kv.Value)
                ElseIf kv.Value.tipo_esenzione = "PA" And patologia = True Then
                    tmp.Add(kv.Key, kv.Value)
                ElseIf kv.Value.tipo_esenzione = "RA" And rara = True Then
                    tmp.Add(kv.Key, kv.Value)
                ElseIf kv.Value.tipo_esenzione = "RE" And reddito = True Then
                    tmp.Add(kv.Key, kv.Value)
                ElseIf kv.Value.tipo_esenzione = "IN" And invalidita = True Then
                    tmp.Add(kv.Key, kv.Value)
                End If
            Next

            Return tmp
        End Get
    End Property

#Region "Basic Procedure"

    ''' <summary>
    ''' Writes a row holding only the key and insertion stamp, then fills every other column through
    ''' Update. Any result other than "OK" from the insert is returned at once, and Update is then
    ''' not run.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        ' An empty author is filled with the current user, so the insertion stamp is never blank.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "INSERT seltaren_esami_temp " & _
                    "(rowguid,inserimento_data,inserimento_medico) " & _
                    "VALUES('{" & rowguid.ToString & "}'," & _
                    ValidateData.SQLDateTime(inserimento_data) & "," & _
                    ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc

        rc = Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Same two-step insert as Insert, but it keeps inserimento_medico and the aggiornamento stamps
    ''' as they are, filling the row through UpdateNet without restamping.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String = "INSERT seltaren_esami_temp " & _
                    "(rowguid,inserimento_data,inserimento_medico) " & _
                    "VALUES('{" & rowguid.ToString & "}'," & _
                    ValidateData.SQLDateTime(inserimento_data) & "," & _
                    ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc

        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Stamps the update time and the current user, then writes every column through UpdateNet and
    ''' executes it.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Builds one UPDATE that sets every stored column by rowguid. With return_script the statement
    ''' is returned with a trailing ";" and not executed; otherwise it runs and the database result
    ''' is returned. When a network archive is set, the text fields are encoded before the SQL is
    ''' built and decoded before returning, and ultima_sincronizzazione is set to the current time.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False) As String
        Dim strUltimaSincronizzazione As String = ""
        If DB.Archivio_Rete <> "" Then
            code()
            strUltimaSincronizzazione = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        'se il decreto non è applicabile e ha la note di default lo salvo come stringa vuota
        Dim decreto_string As String = ""
        ' A decree that is not applicable and has no note is stored as an empty string.
        ' Load_Record then rebuilds a default object from it.
        If decreto_appropriatezza.nota_decreto = "" And decreto_appropriatezza.applicabile = False Then
            decreto_string = ""
        Else
            decreto_string = decreto_appropriatezza.SaveToMemoryStringEncoding(True)
        End If
        Dim strSQL As String = "UPDATE seltaren_esami_temp set " & _
                    "codice = " & ValidateData.SQLGuid(codice) & "," & _
                    "pezzi = " & ValidateData.SQLInteger(pezzi) & "," & _
                    "tipo = " & ValidateData.SQLString(tipo, 0, True) & "," & _
                    "codice_dm96 = " & ValidateData.SQLString(codice_dm96, 0, True) & "," & _
                    "codice_reg = " & ValidateData.SQLString(codice_reg, 0, True) & "," & _
                    "nome = " & ValidateData.SQLString(nome, 0, True) & "," & _
                    "branca = " & ValidateData.SQLString(branca, 0, True) & "," & _
                    "branca_regionale = " & ValidateData.SQLString(branca_regionale, 0, True) & "," & _
                    "esenzione_patologia = " & ValidateData.SQLString(esenzione_patologia, 0, True) & "," & _
                    "esenzione_reddito = " & ValidateData.SQLString(esenzione_reddito, 0, True) & "," & _
                    "esenzione_invalidita = " & ValidateData.SQLString(esenzione_invalidita, 0, True) & "," & _
                    "flag_reddito = " & ValidateData.SQLString(flag_reddito, 0, True) & "," & _
                    "flag_altre = " & ValidateData.SQLString(flag_altre, 0, True) & "," & _
                    "a_domicilio = " & ValidateData.SQLString(a_domicilio, 0, True) & "," & _
                    "prezzo = " & ValidateData.SQLDouble(prezzo) & "," & _
                    "ricettario = " & ValidateData.SQLString(ricettario, 0, True) & "," & _
                    "nota_esame = " & ValidateData.SQLString(nota_esame, 0, True) & "," & _
                    "nota_prescrizione = " & ValidateData.SQLString(nota_prescrizione, 0, True) & "," & _
                    "quesito_diagnostico = " & ValidateData.SQLString(quesito_diagnostico, 0, True) & "," & _
                    "codice_icd = " & ValidateData.SQLString(codice_icd, 0, True) & "," & _
                    "suggerita = " & ValidateData.SQLString(suggerita, 0, True) & "," & _
                    "numero_prestazioni = " & ValidateData.SQLString(numero_prestazioni, 0, True) & "," & _
                    "da_stampare = " & ValidateData.SQLString(da_stampare, 0, True) & "," & _
                    "abituale = " & ValidateData.SQLString(abituale, 0, True) & "," & _
                    "priorita = " & ValidateData.SQLString(priorita, 0, True) & "," & _
                    "dematerializzata = " & ValidateData.SQLString(dematerializzata, 0, True) & "," & _
                    "ricetta = " & ValidateData.SQLString(ricetta, 0, True) & "," & _
                    "cicli = " & ValidateData.SQLString(cicli, 0, True) & "," & _
                    "blocca = " & ValidateData.SQLString(blocca, 0, True) & "," & _
                    "codice_banca_dati = " & ValidateData.SQLString(codice_banca_dati, 0, True) & "," & _
                    "catalogo = " & ValidateData.SQLString(catalogo, 0, True) & "," & _
                    "tipo_accesso = " & ValidateData.SQLString(ToStringCode(tipo_accesso), 0, True) & "," & _
                    "da_eseguire_entro = " & ValidateData.SQLInteger(da_eseguire_entro) & "," & _
                    "peso = " & ValidateData.SQLInteger(peso) & "," & _
                    "decreto_appropriatezza = " & ValidateData.SQLString(decreto_string, 0, True) & "," & _
                    "meta_dati = " & ValidateData.SQLString(meta_dati.XML, 0, True) & "," & _
                    "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & _
                    "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
                    "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                    "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                    "caselle_a_disposizione_regione = " & ValidateData.SQLString(caselle_a_disposizione_regione, 0, True) & "," & _
                    "token_postazione = ''" & strUltimaSincronizzazione & _
                    " WHERE rowguid = '{" & rowguid.ToString & "}'"

        ' decode() must run on both branches so that the object returns to readable values after
        ' code().
        If return_script = True Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        Else
            rc = DB.ExecCommand(strSQL)
            If DB.Archivio_Rete <> "" Then decode()
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Removes the row by rowguid. The update stamps set first become the date and author of the
    ''' deletion log row. If the DELETE does not return "OK", that result is returned and no log row
    ''' is written.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String = "DELETE FROM seltaren_esami_temp " & _
            " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc

        ' A row goes to seltaren_cancellazioni only when the record was synced after it was inserted,
        ' or when the deletion is manual ("MAN"). A record never sent to the server still carries
        ' the 1800 sentinel from the constructor, so it is deleted locally with no log row and the
        ' method returns "OK".
        If ultima_sincronizzazione > inserimento_data Or tipo_canc = "MAN" Then
            strSQL = "INSERT seltaren_cancellazioni " & _
                                    "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " & _
                                    "VALUES(" & _
                                    ValidateData.SQLString(TableName, 0, True) & "," & _
                                    ValidateData.SQLGuid(rowguid) & "," & _
                                    ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                                    ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                                    ValidateData.SQLString(tipo_canc, 0, True) & ")"
            rc = DB.ExecCommand(strSQL)
        Else
            rc = "OK"
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Builds an UPDATE for TableName from the fields placed in the query builder by setUpQuery.
    ''' </summary>
    Private Function getUpdateQuery(ByVal DB As SQL) As String
        Dim query As query_builder = setUpQuery(DB)
        Return query.updateQuery(TableName, "")
    End Function

    ''' <summary>
    ''' Builds an INSERT for TableName the same way, passing setIdentityInsertON through to the
    ''' builder.
    ''' </summary>
    Private Function getInsertQuery(ByVal DB As SQL, Optional ByVal setIdentityInsertON As Boolean = False) As String
        Dim query As query_builder = setUpQuery(DB, setIdentityInsertON)
        Return query.insertQuery(TableName, setIdentityInsertON)
    End Function

    ''' <summary>
    ''' Builds an upsert for TableName from the same builder, forwarding setIdentityInsertON.
    ''' </summary>
    Private Function getUpsertQuery(ByVal DB As SQL, Optional ByVal setIdentityInsertON As Boolean = False) As String
        Dim query As query_builder = setUpQuery(DB, setIdentityInsertON)
        Return query.upsertQuery(TableName, "", setIdentityInsertON)
    End Function

    ''' <summary>
    ''' When a network archive is set, the only field placed in the builder is
    ''' ultima_sincronizzazione with the current time; otherwise the builder is returned with no
    ''' fields.
    ''' </summary>
    Private Function setUpQuery(ByVal DB As SQL, Optional ByVal setIdentityInsertON As Boolean = False) As query_builder
        Dim query As New query_builder
        If DB.Archivio_Rete <> "" Then code()

        If DB.Archivio_Rete <> "" Then
            decode()
            query.campi.Add("ultima_sincronizzazione", ValidateData.SQLDateTime(Now))
        End If
        Return query
    End Function


    ''' <summary>
    ''' Loads the first row whose codice matches the given patient guid. rc becomes "NF" when none
    ''' matches.
    ''' </summary>
    Public Function ReadByCodice(ByVal _codice As Guid, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_esami_temp " & _
        "WHERE codice = '{" & _codice.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Loads the row with this rowguid, as INetRecord requires.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_esami_temp " & _
        "WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Finds a patient's exam by its DM96 code. Only the first matching row is loaded.
    ''' </summary>
    Public Function ReadByDm96(ByVal _codice As Guid, ByVal dm96 As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_esami_temp " & _
        "WHERE codice_dm96 = " & ValidateData.SQLString(dm96, 0, True) & " AND codice = '{" & _codice.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Finds a patient's exam by its regional code. Only the first matching row is loaded.
    ''' </summary>
    Public Function ReadByCodiceRegionale(ByVal _codice As Guid, ByVal codice_reg As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_esami_temp " & _
        "WHERE codice_reg = " & ValidateData.SQLString(codice_reg, 0, True) & " AND codice = '{" & _codice.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Looks up by name within a patient. The DM96 filter is appended only when codice_dm96 is
    ''' neither Nothing nor empty.
    ''' </summary>
    Public Function ReadByNome(ByVal _codice As Guid, ByVal nome As String, ByRef DB As SQL, Optional ByVal codice_dm96 As String = Nothing) As String
        Dim strSQL As String = "SELECT * FROM seltaren_esami_temp " & _
            "WHERE nome = " & ValidateData.SQLString(nome, 0, True) & " AND codice = " & ValidateData.SQLGuid(_codice)
        If Not String.IsNullOrEmpty(codice_dm96) Then
            strSQL = strSQL & " AND codice_dm96 = " & ValidateData.SQLString(codice_dm96, 0, True)
        End If
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Shared by the ReadBy methods. Any failure from getView is returned as is, and an empty
    ''' result gives "NF" without changing any field.
    ''' </summary>
    Private Overloads Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Data_View As myDataView = Nothing

        rc = DB.getView(Data_View, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        End If

        If Data_View.Count > 0 Then
            rc = Load_Record(Data_View, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Copies row riga of the view into this object and returns "OK", or "NF" without touching any
    ''' field when the view is empty. A DBNull codice leaves the current codice unchanged. Text
    ''' fields are decoded at the end for network archives.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = Dw(riga).Item("rowguid")
            If Not IsDBNull(Dw(riga).Item("codice")) Then codice = Dw(riga).Item("codice")
            pezzi = Dw.getIntegerValue(riga, "pezzi")
            nome = Dw.getStringValue(riga, "nome", True)
            branca = Dw.getStringValue(riga, "branca", True)
            branca_regionale = Dw.getStringValue(riga, "branca_regionale", True)
            quesito_diagnostico = Dw.getStringValue(riga, "quesito_diagnostico", True)
            nota_prescrizione = Dw.getStringValue(riga, "nota_prescrizione", True)
            nota_esame = Dw.getStringValue(riga, "nota_esame", True)
            codice_dm96 = Dw.getStringValue(riga, "codice_dm96", True)
            esenzione_reddito = Dw.getStringValue(riga, "esenzione_reddito", True)
            esenzione_patologia = Dw.getStringValue(riga, "esenzione_patologia", True)
            esenzione_invalidita = Dw.getStringValue(riga, "esenzione_invalidita", True)
            flag_reddito = Dw.getStringValue(riga, "flag_reddito", True)
            flag_altre = Dw.getStringValue(riga, "flag_altre", True)
            a_domicilio = Dw.getStringValue(riga, "a_domicilio", True)
            prezzo = Dw.getDoubleValue(riga, "prezzo")
            ricettario = Dw.getStringValue(riga, "ricettario", True)
            codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            suggerita = Dw.getStringValue(riga, "suggerita", True)
            da_stampare = Dw.getStringValue(riga, "da_stampare", True)
            codice_reg = Dw.getStringValue(riga, "codice_reg", True)
            abituale = Dw.getStringValue(riga, "abituale", True)
            tipo = Dw.getStringValue(riga, "tipo", True)
            dematerializzata = Dw.getStringValue(riga, "dematerializzata", True)
            ricetta = Dw.getStringValue(riga, "ricetta", True)
            cicli = Dw.getStringValue(riga, "cicli", True)
            blocca = Dw.getStringValue(riga, "blocca", True)
            numero_prestazioni = Dw.getStringValue(riga, "numero_prestazioni", True)
            priorita = Dw.getStringValue(riga, "priorita", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            caselle_a_disposizione_regione = Dw.getStringValue(riga, "caselle_a_disposizione_regione", True)
            codice_banca_dati = Dw.getStringValue(riga, "codice_banca_dati", True)
            FromStringCode(tipo_accesso, Dw.getStringValue(riga, "tipo_accesso", True))
            da_eseguire_entro = Dw.getIntegerValue(riga, "da_eseguire_entro")
            peso = 1
            ' A missing or non-numeric peso keeps the default 1, so weight is never 0 from a bad
            ' value.
            If IsNumeric(Dw.getStringValue(riga, "peso", True)) Then peso = CInt(Dw.getStringValue(riga, "peso", True))
            catalogo = Dw.getStringValue(riga, "catalogo", True)
            ' For Emilia holders, a catalogoRegionale column in the view, when present, overrides
            ' catalogo.
            If GB.obj_Titolare.isEmilia Then
                If Dw.Table.Columns.Contains("catalogoRegionale") Then catalogo = Dw.getStringValue(riga, "catalogoRegionale", True)
            End If

            Dim stringaXML_meta As String = Dw.getStringValue(riga, "meta_dati", True)
            ' Metadata that is empty, not XML-shaped or unparsable is replaced by a fresh empty
            ' object, so meta_dati is never Nothing after a load.
            If stringaXML_meta <> "" AndAlso stringaXML_meta.StartsWith("<") Then
                Try
                    Me.meta_dati.XML = stringaXML_meta
                Catch ex As Exception
                    Me.meta_dati = New MetaDatiPrescrizione
                End Try
            Else
                Me.meta_dati = New MetaDatiPrescrizione
            End If

            Dim stringaDecreto As String = Dw.getStringValue(riga, "decreto_appropriatezza", True)
            If stringaDecreto <> "" Then
                ' A decree that fails to parse is ignored, and a fresh default decree object is used.
                Try
                    ' A decree that parses is marked applicable, because UpdateNet stores a
                    ' non-empty string only for applicable or annotated decrees.
                    decreto_appropriatezza = CType(Me.decreto_appropriatezza.LoadFromMemoryString(Dw.getStringValue(riga, "decreto_appropriatezza", True), Me.decreto_appropriatezza.GetType), nuovaPrescrizione.Appropriatezza)
                    decreto_appropriatezza.applicabile = True
                Catch ex As Exception
                    decreto_appropriatezza = New nuovaPrescrizione.Appropriatezza
                End Try
            Else
                decreto_appropriatezza = New nuovaPrescrizione.Appropriatezza
            End If

            ' Runs after every field is set, so all eleven encoded fields are decoded together.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function


    ''' <summary>
    ''' Laboratory exams (tipo "LA") pending for the patient, optionally limited to those marked for
    ''' printing.
    ''' </summary>
    Public Shared Function getEsamiLaboratorioInPrescrizione(ByVal guid_paziente As Guid, ByVal oGB As Data_Global, ByVal solo_in_stampa As Boolean) As List(Of Record_Esami_Temp)
        Return getEsamiInPrescrizione(guid_paziente, oGB, True, solo_in_stampa)
    End Function

    ''' <summary>
    ''' Every non-laboratory exam pending for the patient, with the same optional print filter.
    ''' </summary>
    Public Shared Function getEsamiStrumentaliInPrescrizione(ByVal guid_paziente As Guid, ByVal oGB As Data_Global, ByVal solo_in_stampa As Boolean) As List(Of Record_Esami_Temp)
        Return getEsamiInPrescrizione(guid_paziente, oGB, False, solo_in_stampa)
    End Function

    ''' <summary>
    ''' Selects the patient's rows by codice and filters by tipo and, when asked, da_stampare = 'S'.
    ''' Each row becomes a new record loaded through Load_Record in view order, and an empty view
    ''' gives an empty list.
    ''' </summary>
    Private Shared Function getEsamiInPrescrizione(ByVal guid_paziente As Guid, ByVal oGB As Data_Global, ByVal laboratorio As Boolean, ByVal solo_in_stampa As Boolean) As List(Of Record_Esami_Temp)
        Dim str As String = "SELECT * FROM seltaren_esami_temp " & _
                            "WHERE codice = " & ValidateData.SQLGuid(guid_paziente)
        If solo_in_stampa Then str &= " AND da_stampare = 'S'"
        If laboratorio Then
            str &= " AND tipo = 'LA'"
        Else
            str &= " AND tipo <> 'LA'"
        End If

        Dim myRec As Record_Esami_Temp = Nothing

        Dim tmp As New myDataView
        oGB.MyDB.getView(tmp, str, TableName)

        Dim myLst As New List(Of Record_Esami_Temp)
        For i As Integer = 0 To tmp.Count - 1
            myRec = New Record_Esami_Temp
            myRec.Load_Record(tmp, oGB.MyDB, i)
            myLst.Add(myRec)
        Next

        Return myLst
    End Function

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy, so decreto_appropriatezza, meta_dati, the cached
    ''' metadata and the encoder object are shared with the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Public entry that the private INetRecord implementation below routes through to reach
    ''' InsertNet.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String
        Return InsertNet(DB)
    End Function

    Private Function INetRecord_InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.iInsertNet(DB)
    End Function

    ''' <summary>
    ''' Interface form of UpdateNet: it always executes the statement instead of returning a script.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

#End Region

End Class

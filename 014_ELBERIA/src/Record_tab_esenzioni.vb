''' <summary>
''' Maps a row of tab_esenzioni to a record built on Record_Esenzione_Base, which supplies ssn,
''' tipo_esenzione, codice_banca_dati, cim, flags and per-type association data. Every write goes
''' through getUpsertQuery, which sends all columns in one upsert, so the four write methods differ
''' only in their checks. Insert validates the name and ssn and refuses a second valid exemption
''' with the same ssn. Update stamps the update audit fields, and the Net variants write the fields
''' as they are. Lookups pass a SELECT to Read and Load_Record. The shared getElencoEsenzioni loads
''' the whole catalogue into a DataTable and into a dictionary keyed by rowguid.
''' </summary>
Public Class Record_tab_esenzioni
    Inherits Record_Esenzione_Base

    ''' <summary>
    ''' Generated at construction and used as the upsert key and as the dictionary key in
    ''' getElencoEsenzioni.
    ''' </summary>
    Public rowguid As Guid = Guid.NewGuid()
    Public nome As String = ""
    Public codici As String = ""
    Public nota_cuf As String = ""
    Public descrizione As String = ""
    Public aggiunta As String
    Public stampa_farmaci As String = ""
    Public stampa_esami As String = ""
    ''' <summary>
    ''' Defaults to "S", so a new record counts as valid and Insert runs its duplicate-ssn check.
    ''' </summary>
    Public valida As String = "S"
    ''' <summary>
    ''' "01/01/1800" reads the same whether CDate parses day-first or month-first.
    ''' </summary>
    Public inizio_validita As Date = CDate("01/01/1800")
    Public fine_validita As Date = CDate("01/01/1800")
    Public aggiornamento_data As Date = Now
    Public aggiornamento_medico As String = ""
    Public inserimento_data As Date = Now
    Public inserimento_medico As String = ""
    Public classe As String = ""
    Public icd9 As String = ""
    <Xml.Serialization.XmlIgnore()> _
    Public rc As String = "NF"

    ''' <summary>
    ''' Passes straight through to MyBase.ssn, so reads and writes use the base class storage.
    ''' </summary>
    Public Overloads Property ssn As String
        Get
            Return MyBase.ssn
        End Get
        Set(ByVal value As String)
            MyBase.ssn = value
        End Set
    End Property

    ''' <summary>
    ''' Starting ssn as "" means ssn.Trim() in Insert never meets Nothing on a fresh instance.
    ''' </summary>
    Public Sub New()
        ssn = ""
        tipo_esenzione = ""
    End Sub

    Public Function Insert(ByRef DB As SQL) As String
        ' In VB a Nothing string also equals "", so an unset inserimento_medico is filled with the
        ' current user's code.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim timeoutview As myDataView = Nothing
        If Len(nome.Trim) = 0 Then
            rc = "Il nome dell'esenzione non può essere vuoto."
            Return rc
        End If
        Dim strSQL As String
        ' Len is used as a condition, where any non-zero length counts as True. For example, ssn "
        ' " trims to length 0 and falls to the error branch.
        If Len(ssn.Trim()) Then

            ' The query does not exclude this record's own rowguid. Calling Insert again on a
            ' record that is already stored and valid therefore reports a duplicate, and Update is
            ' the path for existing rows.
            If valida = "S" Then
                strSQL = "SELECT * FROM tab_esenzioni " & _
                           "WHERE ssn = " & SQLString(ssn) & " AND valida = 'S'"
                rc = DB.getViewLocal(strSQL, "tab_esenzioni", timeoutview)
                If (rc <> "OK") Then Return rc
                If timeoutview.Count > 0 Then
                    ' The view is disposed on both paths, whether or not a duplicate is found.
                    timeoutview.Dispose()
                    rc = "Chiave duplicata: é già presente un'esenzione valida con lo stesso codice ssn."
                    Return rc
                End If
                timeoutview.Dispose()
            End If
        Else
            rc = "Il codice ssn non può essere nullo."
            Return rc

        End If
        ' The upsert writes every column, including the insertion audit fields set above.
        strSQL = getUpsertQuery()
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function

    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String = getUpsertQuery()
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Overwrites any caller-set update stamps with the current time and user before building the
    ''' query; UpdateNet keeps the values it is given.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = getUpsertQuery()
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function

    Public Function UpdateNet(ByRef DB As SQL) As String
        Dim strSQL As String = getUpsertQuery()
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function

    Public Function Delete(ByRef DB As SQL) As String


        ' Stamped before the DELETE so that the log row below records this time and the current
        ' user.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM tab_esenzioni " & _
                             " WHERE rowguid = '{" & rowguid.ToString() & "}'"
        rc = DB.execCommand_SQL(strSQL)
        If (rc <> "OK") Then Return rc
        'scrivo nella tabella cancellazioni
        strSQL = "INSERT seltaren_cancellazioni " & _
                 "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico) VALUES(" _
        & SQLString("tab_esenzioni") _
        & "," & SQLGuid(rowguid) _
        & "," & SQLDateTime(aggiornamento_data) _
        & "," & SQLString(aggiornamento_medico) _
         & ")"
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM tab_esenzioni " _
                               & "WHERE rowguid = '{" & _rowguid.ToString() & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' A cim that is blank after eTrim matches rows whose cim is empty or NULL. For example, ("X",
    ''' " ") adds "AND (cim = '' or cim IS NULL)", while ("X", "A") requires cim = 'A'.
    ''' </summary>
    Public Function ReadByCodiceBancaDati(ByVal codiceBancaDati As String, ByVal cim As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM tab_esenzioni " _
                               & "WHERE codice_banca_dati = " & SQLString(codiceBancaDati)
        If eTrim(cim) <> "" Then
            strSQL = strSQL & " AND cim = " & SQLString(cim)
        Else
            strSQL = strSQL & " AND (cim = '' or cim IS NULL)"
        End If
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' By default only rows with valida = 'S' qualify. With solo_valida False, the first matching
    ''' row of any validity is loaded.
    ''' </summary>
    Public Function ReadBySSN(ByVal SSN As String, ByRef DB As SQL, Optional ByVal solo_valida As Boolean = True) As String
        Dim strSQL As String = "SELECT * FROM tab_esenzioni " _
                               & "WHERE ssn = " & SQLString(SSN)

        If solo_valida Then
            strSQL = strSQL & " AND valida = 'S'"
        End If
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Matches only rows with this ssn whose codice_banca_dati is empty or NULL.
    ''' </summary>
    Public Function ReadBySSN_noBD(ByVal SSN As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM tab_esenzioni " _
                              & "WHERE ssn = " & SQLString(SSN) & _
                              " AND (codice_banca_dati = '' or codice_banca_dati is NULL)"

        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Returns a non-"OK" view result as it is, and returns "NF" for an empty view without touching
    ''' any field.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim timeoutview As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_esenzioni", timeoutview)
        If (rc <> "OK") Then Return rc
        If timeoutview.Count > 0 Then
            rc = Load_Record(timeoutview)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' riga picks the row to load and defaults to the first. The guard checks only that the view is
    ''' not empty, so callers must pass riga below Dw.Count.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, Optional ByVal riga As Integer = 0) As String
        If Dw.Count > 0 Then
            Me.rowguid = Dw.Item(riga).Item("rowguid")
            Me.nome = Dw.getStringValue(riga, "nome")
            Me.codici = Dw.getStringValue(riga, "codici")
            Me.nota_cuf = Dw.getStringValue(riga, "nota_cuf")
            Me.descrizione = Dw.getStringValue(riga, "descrizione")
            Me.ssn = Dw.getStringValue(riga, "ssn")
            Me.stampa_esami = Dw.getStringValue(riga, "stampa_esami")
            Me.stampa_farmaci = Dw.getStringValue(riga, "stampa_farmaci")
            Me.tipo_esenzione = Dw.getStringValue(riga, "tipo_esenzione")
            Me.valida = Dw.getStringValue(riga, "valida")
            Me.classe = Dw.getStringValue(riga, "classe")
            Me.icd9 = Dw.getStringValue(riga, "icd9")
            Me.codice_banca_dati = Dw.getStringValue(riga, "codice_banca_dati")
            Me.cim = Dw.getStringValue(riga, "cim")
            ' Alias, totale and biffatura_R go directly into the base-class backing members rather
            ' than through properties.
            Me.m_Codice_Alias_DB = Dw.getStringValue(riga, "alias")
            Me._totale = Dw.getStringValue(riga, "totale")
            Me.status = StringToBool(Dw.getStringValue(riga, "status"))
            Me.m_Biffatura_R_DB = Dw.getStringValue(riga, "biffatura_R")
            Me.codice_regione = Dw.getStringValue(riga, "codice_regione")
            Me.personalizzata = StringToBool(Dw.getStringValue(riga, "personalizzata"))
            Me.bloccata = StringToBool(Dw.getStringValue(riga, "bloccata"))
            Me.max_pezzi = Dw.getIntegerValue(riga, "max_pezzi")
            Me.sesso = Dw.getIntegerValue(riga, "sesso")
            Me.EsenzioneAperta_Farmaci = StringToBool(Dw.getStringValue(riga, "aperta_farmaci"))
            Me.EsenzioneAperta_Prestazioni = StringToBool(Dw.getStringValue(riga, "aperta_prestazioni"))
            Me.inizio_validita = Dw.getDateTimeValue(riga, "inizio_validita")
            Me.fine_validita = Dw.getDateTimeValue(riga, "fine_validita")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            ' With no stored alias, the default indexed property is set to "" for every
            ' EnumTipoAssociazioneEsenzione value.
            If Me.m_Codice_Alias_DB = "" Then
                For Each s In System.Enum.GetValues(GetType(EnumTipoAssociazioneEsenzione))
                    Me(s) = ""
                Next

            End If
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Copies only the fields listed. Base-class data such as codice_banca_dati, cim, the alias,
    ''' the flags, max_pezzi and sesso keep whatever a new instance starts with.
    ''' </summary>
    Public Overloads Function clone(ByVal DB As SQL) As Record_tab_esenzioni
        Dim c As New Record_tab_esenzioni
        c.aggiornamento_data = Me.aggiornamento_data
        c.aggiornamento_medico = Me.aggiornamento_medico
        c.aggiunta = Me.aggiunta
        c.codici = Me.codici
        c.descrizione = Me.descrizione
        c.fine_validita = Me.fine_validita
        c.inizio_validita = Me.inizio_validita
        c.inserimento_data = Me.inserimento_data
        c.inserimento_medico = Me.inserimento_medico
        c.nome = Me.nome
        c.nota_cuf = Me.nota_cuf
        c.rowguid = Me.rowguid
        c.ssn = Me.ssn
        c.stampa_esami = Me.stampa_esami
        c.stampa_farmaci = Me.stampa_farmaci
        c.tipo_esenzione = Me.tipo_esenzione
        c.valida = Me.valida
        c.classe = Me.classe
        c.icd9 = Me.icd9
        Return c
    End Function

    ''' <summary>
    ''' Each column name is paired with its value already formatted as SQL, and query_builder turns
    ''' the set into one upsert on tab_esenzioni.
    ''' </summary>
    Private Function getUpsertQuery() As String
        Dim qb As New query_builder
        qb.campi.Add("rowguid", SQLGuid(Me.rowguid))
        qb.campi.Add("nome", SQLString(Me.nome))
        qb.campi.Add("codici", SQLString(Me.codici))
        qb.campi.Add("nota_cuf", SQLString(Me.nota_cuf))
        qb.campi.Add("descrizione", SQLString(Me.descrizione))
        qb.campi.Add("ssn", SQLString(Me.ssn))
        qb.campi.Add("stampa_farmaci", SQLString(Me.stampa_farmaci))
        qb.campi.Add("stampa_esami", SQLString(Me.stampa_esami))
        qb.campi.Add("tipo_esenzione", SQLString(Me.tipo_esenzione))
        qb.campi.Add("valida", SQLString(Me.valida))
        qb.campi.Add("classe", SQLString(Me.classe))
        qb.campi.Add("icd9", SQLString(Me.icd9))
        qb.campi.Add("alias", SQLString(Me.m_Codice_Alias_DB))
        qb.campi.Add("totale", SQLString(Me._totale))
        qb.campi.Add("status", SQLString(BoolToString(Me.status)))
        qb.campi.Add("biffatura_R", SQLString(Me.m_Biffatura_R_DB))
        qb.campi.Add("codice_regione ", SQLString(Me.codice_regione))
        qb.campi.Add("personalizzata ", SQLString(BoolToString(Me.personalizzata)))
        qb.campi.Add("bloccata ", SQLString(BoolToString(Me.bloccata)))
        qb.campi.Add("max_pezzi", SQLInteger(Me.max_pezzi))
        qb.campi.Add("sesso", SQLInteger(Me.sesso))
        qb.campi.Add("aperta_farmaci ", SQLString(BoolToString(Me.EsenzioneAperta_Farmaci)))
        qb.campi.Add("aperta_prestazioni", SQLString(BoolToString(Me.EsenzioneAperta_Prestazioni)))

        qb.campi.Add("inizio_validita", SQLDateTime(Me.inizio_validita))
        qb.campi.Add("fine_validita", SQLDateTime(Me.fine_validita))
        qb.campi.Add("aggiornamento_data", SQLDateTime(Me.aggiornamento_data))
        qb.campi.Add("aggiornamento_medico", SQLString(Me.aggiornamento_medico))
        qb.campi.Add("inserimento_data", SQLDateTime(Me.inserimento_data))
        qb.campi.Add("inserimento_medico", SQLString(Me.inserimento_medico))
        qb.campi.Add("codice_banca_dati", SQLString(Me.codice_banca_dati))
        qb.campi.Add("cim", SQLString(Me.cim))
        Return qb.upsertQuery("tab_esenzioni")
    End Function

    ''' <summary>
    ''' With solo_valide set, only valid rows in the region from GB.obj_Titolare.Regione3 are
    ''' returned; otherwise all rows of every region are returned. Either way the rows are sorted by
    ''' nome.
    ''' </summary>
    Public Shared Function getElencoEsenzioni(ByRef result As DataTable, ByRef DB As SQL, ByVal solo_valide As Boolean) As String
        result = New DataTable
        Dim strsql As String = "SELECT * FROM tab_esenzioni"
        If solo_valide Then
            strsql &= " WHERE valida = 'S' and codice_regione = " & SQLString(GB.obj_Titolare.Regione3)
        End If
        strsql &= " ORDER by nome"
        Dim rc = DB.GetDataTable_sql(result, strsql)
        Return rc
    End Function
    ''' <summary>
    ''' result_list is always recreated, so a failed query yields an empty dictionary. An exception
    ''' from Load_Record, or a repeated rowguid (Dictionary.Add throws on a duplicate key), returns
    ''' the message and stack trace instead of "OK" and leaves the list partly filled.
    ''' </summary>
    Public Shared Function getElencoEsenzioni(ByRef result_table As DataTable, ByRef result_list As Dictionary(Of Guid, Record_tab_esenzioni), ByRef DB As SQL, ByVal solo_valide As Boolean) As String
        'in ingresso nulla è in uscita tutto
        Dim rc = Record_tab_esenzioni.getElencoEsenzioni(result_table, DB, solo_valide)
        result_list = New Dictionary(Of Guid, Record_tab_esenzioni)
        If rc = "OK" Then
            Dim data As New myDataView(result_table)
            For i = 0 To data.Count - 1
                Dim ee As New Record_tab_esenzioni
                Try
                    ee.Load_Record(data, i)
                    result_list.Add(ee.rowguid, ee)
                Catch ex As Exception
                    Return ex.Message & vbCrLf & ex.StackTrace
                End Try

            Next
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Returns True at the first difference from the reference. It first compares, for each
    ''' association type, Biffatura_R and the default indexer against the reference's
    ''' Associazione_Generica. Then personalizzata being True is enough on its own, otherwise the
    ''' listed fields are compared. For example, identical fields with personalizzata True give
    ''' True.
    ''' </summary>
    Public Function verificaSeDefinizioneEsenzionePersonalizzata(ByVal esenzione_riferimento As Record_tab_esenzioni) As Boolean
        With esenzione_riferimento
            For Each t In System.Enum.GetValues(GetType(EnumTipoAssociazioneEsenzione))
                If Me.Biffatura_R(t) <> .Biffatura_R(t) Or
                    Me(t) <> .Associazione_Generica(t) Then Return True
            Next

            If Me.personalizzata Or
                Me.descrizione <> .descrizione Or
                Me.fine_validita <> .fine_validita Or
                Me.inizio_validita <> .inizio_validita Or
                Me.max_pezzi <> .max_pezzi Or
                Me.tipo_esenzione <> .tipo_esenzione Or
                Me.totale <> .totale Or
                Me.valida <> .valida Then
                Return True

            End If
        End With

        Return False
    End Function

    Public Shared Function esenzione_presente_nel_catalogo(ByVal codice_ssn As String, ByRef DB As SQL) As Boolean
        'metodo che verifica se un alcodice ministeriale è da considerarsi presente o meno nella 
        'tabella tab_esenzioni, per determinare se è supportato senza avere chiave tab_gruppifarm legame
        ' e quindi prendere in considerazione nelle seltaren 
        Dim retval As Boolean = False
        Dim catalogo_esenzioni As New Record_tab_esenzioni
        ' Passing False counts rows of any validity. Because only rc is checked, a database error
        ' gives False, the same as not found.
        catalogo_esenzioni.ReadBySSN(codice_ssn, DB, False)

        If catalogo_esenzioni.rc = "OK" Then retval = True
        Return retval
    End Function
End Class

' Holds one row of the tab_prestazioni table, moves it between database query results and typed
' properties, and writes it back. Every database method sets and returns rc, which is "OK" on
' success, "NF" when no row was found, or an error text. The Read* lookups build a WHERE clause
' and pass it to Read, which loads the first matching row through Load_Record and keeps the
' connection in oDB. Insert checks for a duplicate, creates a bare row keyed by rowguid, and then
' calls Update, which stamps the modification fields and has UpdateNet write every column.
' nota_erogabilita and prescrivibile are worked out from the loaded fields when they are read.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization

Public Class Record_tab_prestazioni
    Inherits SerializableData

    ''' <summary>
    ''' Key for every write, delete and ReadByGuid lookup. The constructor gives each new instance a
    ''' fresh Guid, so Insert always creates a new key unless a load overwrites it.
    ''' </summary>
    Public Property rowguid As Guid
#Region "Colonne Tabella"
    ' COLONNE TABELLA

    Public Property codice As String
    Public Property codice_regionale As String
    Public Property prestazione As String
    Public Property alias_prestazione As String

    Public Property branca As String
    Public Property note As String
    Public Property tipo As String
    ''' <summary>
    ''' "S" marks a valid row. The duplicate checks in Insert and every solo_validi filter compare
    ''' against 'S', and the constructor defaults it to "S".
    ''' </summary>
    Public Property valida As String
    Public Property tariffa As Double
    ''' <summary>
    ''' The constructor sets both validity dates to 1/1/1800, and prescrivibile reads that value as
    ''' "no bound".
    ''' </summary>
    Public Property inizio_validita As DateTime
    Public Property fine_validita As DateTime
    Public Property aggiornamento_data As Date
    Public Property aggiornamento_medico As String

    Public Property inserimento_data As Date
    Public Property inserimento_medico As String
    Public Property numero_prestazioni As String
    Public Property codice_generica_associata As String
    ''' <summary>
    ''' Kept in memory only and left out of XML. It is stored and serialized through the joined
    ''' string parametri_monitoraggio.
    ''' </summary>
    <XmlIgnore()>
    Public parametriMonitoraggio As List(Of String) = New List(Of String)
    Public cod_visita_controllo_associata As String
    Public Property codice_banca_dati As String
    Public Property branca_regionale As String
    Public Property catalogo As String
    Public Property versione_catalogo As String
    Public Property versione_catalogo_estesa As String
    ''' <summary>
    ''' Written with SQLInteger and read back with getIntegerValue, so the column holds the enum's
    ''' numeric value (0 or 1).
    ''' </summary>
    Public Property tipo_esame As EnumTipoEsame
    Public Property atteso_esito As String
    ''' <summary>
    ''' Defaults to 1. Load_Record also falls back to 1 when the stored value is not numeric.
    ''' </summary>
    Public Property peso_prestazione As Integer
    Public Property codice_nota_erogabilita As String
    ''' <summary>
    ''' This flag and mostra_appropriatezza_prescrittiva are stored as strings through BoolToString
    ''' and read back with StringToBool.
    ''' </summary>
    Public Property ssn As Boolean
    Public Property mostra_appropriatezza_prescrittiva As Boolean
    Public Property extra_info_xml As String
    ''' <summary>
    ''' Saved as its XML text in the meta_dati column and restored by assigning that text back to
    ''' the XML property.
    ''' </summary>
    Public Property meta_dati As MetadatiPrestazione = New MetadatiPrestazione()

    <XmlIgnore()>
    Public ReadOnly Property prescrivibile As Boolean
        Get
            ' Each bound is satisfied when it holds the 1/1/1800 sentinel or includes the current
            ' moment. For example, with inizio_validita at 1/1/1800 and fine_validita at today's
            ' midnight, the result is False, because midnight is already earlier than Now.
            ' UpdateNet stores this value as it stands at save time, so the column does not follow
            ' later changes of date.
            Return (fine_validita = #1/1/1800# Or fine_validita > Now()) And
                    (inizio_validita = #1/1/1800# Or inizio_validita <= Now())
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Outcome of the last database operation on this instance, shared by all of its methods.
    ''' </summary>
    <XmlIgnore()>
    Public rc As String

    <XmlIgnore()>
    Public Const tablename As String = "tab_prestazioni"
    Private _oDB As SQL
    ''' <summary>
    ''' Falls back to GB.MyDB only while no connection has been assigned. The second constructor and
    ''' every Read set it, so nota_erogabilita uses the connection of the most recent load.
    ''' </summary>
    Private Property oDB As SQL
        Get
            If _oDB Is Nothing Then
                _oDB = GB.MyDB
            End If
            Return _oDB
        End Get
        Set(value As SQL)
            _oDB = value
        End Set
    End Property

#Region "Oggetti persitenti"
    ''' <summary>
    ''' Hidden from the editor because it exists for persistence and serialization. The getter joins
    ''' the list with "§", so {"PA","FC"} becomes "PA§FC". The setter splits on "§" and drops empty
    ''' pieces, so "PA§§FC" gives two items and "" gives an empty list. The value must not be
    ''' Nothing, because Split is called on it directly.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Property parametri_monitoraggio As String
        Get
            Dim rv As String = ""
            For Each p As String In parametriMonitoraggio
                If rv <> "" Then rv += "§"
                rv += p
            Next
            Return rv
        End Get
        Set(value As String)
            Dim sep() As Char = {"§"c}
            parametriMonitoraggio = New List(Of String)(value.Split(sep, StringSplitOptions.RemoveEmptyEntries))
        End Set
    End Property

    ''' <summary>
    ''' Cache for the linked note record. It is filled lazily by nota_erogabilita and is not
    ''' serialized.
    ''' </summary>
    Private _nota_erogabilita As Record_tab_erogabilita
    <XmlIgnore()>
    Public ReadOnly Property nota_erogabilita As Record_tab_erogabilita
        Get
            ' With an empty code, a new blank record is returned each time, so callers never
            ' receive Nothing.
            If _nota_erogabilita Is Nothing OrElse String.IsNullOrEmpty(codice_nota_erogabilita) Then
                _nota_erogabilita = New Record_tab_erogabilita()
            End If
            ' Reloads only when the code differs from the cached record's codice_nota. For
            ' example, with "A1" already cached, no query runs, and after the code changes to "B2"
            ' the note is read through oDB.
            If (codice_nota_erogabilita <> "" AndAlso codice_nota_erogabilita <> _nota_erogabilita.codice_nota) Then _nota_erogabilita.ReadByCodiceNota(codice_nota_erogabilita, oDB)
            Return _nota_erogabilita
        End Get
    End Property


#End Region

#Region "Spostamento su DB"

    Public Function clone(DB As SQL) As Record_tab_prestazioni
        ' The result comes entirely from the base class shallowCopy. DirectCast throws if that
        ' copy is not a Record_tab_prestazioni.
        Dim rv As Record_tab_prestazioni = DirectCast(Me.shallowCopy, Record_tab_prestazioni)
        Return rv
    End Function

#End Region

#Region "ctors"
    ''' <summary>
    ''' Gives every text column a non-Nothing default, so the SQL builders and
    ''' parametri_monitoraggio's setter never receive Nothing. rc = "NF" marks an instance that has
    ''' not been loaded.
    ''' </summary>
    Public Sub New()
        MyBase.New

        rowguid = Guid.NewGuid
        codice = ""
        codice_regionale = ""
        prestazione = ""
        alias_prestazione = ""
        branca = ""
        note = ""
        tipo = ""
        valida = "S"
        tariffa = 0.0
        ' Both bounds get the 1/1/1800 sentinel, so a new record counts as prescrivibile until
        ' real dates are set.
        inizio_validita = "01/01/1800"
        fine_validita = "01/01/1800"
        aggiornamento_medico = ""
        aggiornamento_data = Today
        inserimento_medico = ""
        inserimento_data = Today
        numero_prestazioni = ""
        codice_generica_associata = ""
        ' Goes through the setter, which resets parametriMonitoraggio to an empty list.
        parametri_monitoraggio = ""
        cod_visita_controllo_associata = ""
        codice_banca_dati = ""
        branca_regionale = ""
        catalogo = ""
        versione_catalogo = ""
        versione_catalogo_estesa = ""
        tipo_esame = EnumTipoEsame.Esame
        atteso_esito = "N"
        peso_prestazione = 1
        ssn = True
        mostra_appropriatezza_prescrittiva = False
        extra_info_xml = ""

        rc = "NF"
    End Sub
    ''' <summary>
    ''' Runs all the defaults first, then pins the connection so nota_erogabilita does not fall back
    ''' to GB.MyDB.
    ''' </summary>
    Public Sub New(ByRef currentDB As SQL)
        Me.New()
        oDB = currentDB
    End Sub
#End Region

#Region "Operazioni Su DB"
    Public Function Insert(ByRef DB As SQL) As String
        ' The creator defaults to the connection's user only when none was set. InsertNet does not
        ' do this.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If

        Dim dv As myDataView = Nothing
        If Len(prestazione.Trim) = 0 Then
            rc = "Il nome della prestazione non può essere vuoto."
            Return rc
        End If

        Dim strSql As String
        ' The duplicate check uses exactly one key, chosen in this order: banca dati code, then
        ' regional code, then the description. Each is combined with branca, catalogo and valida =
        ' 'S'. For example, with codice_banca_dati empty and codice_regionale "X", only rows with
        ' regional code "X" in the same branca and catalogo block the insert. Rows with valida
        ' other than 'S' never count as duplicates.
        If eTrim(codice_banca_dati, 0) <> "" Then
            strSql = "SELECT * FROM tab_prestazioni WHERE codice_banca_dati = '" & Replace(eTrim(codice_banca_dati, 0), "'", "''") & "' AND branca = '" & Replace(branca, "'", "''") & "' AND catalogo = " & SQLString(catalogo, 0, True) & " AND valida = 'S'"
            rc = DB.getViewLocal(strSql, tablename, dv)
            If rc <> "OK" Then
                Return rc
            End If
            If (dv.Count > 0) Then
                rc = "Chiave duplicata: " & codice & " é già presente una prestazione valida con lo stesso codice banca dati, branca e catalogo."
                Return rc
            End If
        ElseIf codice_regionale.Trim <> "" Then
            strSql = "SELECT * FROM tab_prestazioni WHERE codice_regionale = '" & Replace(codice_regionale.Trim, "'", "''") & "' AND branca = '" & Replace(branca, "'", "''") & "' AND catalogo = " & SQLString(catalogo, 0, True) & " AND valida = 'S'"
            rc = DB.getViewLocal(strSql, tablename, dv)
            If rc <> "OK" Then
                Return rc
            End If
            If (dv.Count > 0) Then
                rc = "Chiave duplicata: " & codice & " é già presente una prestazione valida con lo stesso codice regionale, branca e catalogo."
                Return rc
            End If
        Else
            ' Fallback when neither code is present. The name itself becomes the key.
            strSql = "SELECT * FROM tab_prestazioni WHERE prestazione = " & SQLString(prestazione, 0, True) & " AND branca = '" & Replace(branca, "'", "''") & "' AND catalogo = " & SQLString(catalogo, 0, True) & " AND valida = 'S'"
            rc = DB.getViewLocal(strSql, tablename, dv)
            If rc <> "OK" Then
                Return rc
            End If
            If (dv.Count > 0) Then
                rc = "Chiave duplicata: " & codice & " é già presente una prestazione valida con lo stesso codice 96, branca e catalogo."
                Return rc
            End If
        End If

        ' Creates the row with only its key and creation fields. The Update that follows fills the
        ' other columns, so if Update fails, the bare row stays in the table. The rowguid is
        ' written in braces here, as in Delete and ReadByGuid, while UpdateNet matches the bare
        ' form.
        strSql = "INSERT tab_prestazioni (rowguid,inserimento_data,inserimento_medico) " &
                    "VALUES('{" & rowguid.ToString() & "}'," &
                            SQLDateTime(inserimento_data) & "," &
                            SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.execCommand_SQL(strSql)
        If rc <> "OK" Then
            Return rc
        End If
        ' Goes through Update rather than UpdateNet, so a new row also gets today's date and the
        ' current user in its aggiornamento fields.
        rc = Update(DB)
        Return rc

    End Function

    ''' <summary>
    ''' Creates the row with no name check, no duplicate check and no default creator. It calls
    ''' UpdateNet directly, so the aggiornamento fields keep whatever values the instance already
    ''' holds.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSql As String = "INSERT tab_prestazioni (rowguid,inserimento_data,inserimento_medico) " &
                    "VALUES('{" & rowguid.ToString() & "}'," &
                            SQLDateTime(inserimento_data) & "," &
                            SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.execCommand_SQL(strSql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Validates only the name. There is no duplicate check here, so changing codes on an existing
    ''' row can create keys that Insert would reject.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Dim dv As myDataView = Nothing
        If Len(prestazione.Trim) = 0 Then
            rc = "Il nome della prestazione non può essere vuoto."
            Return rc
        End If

        ' Today has no time part, unlike Delete, which uses Now.
        aggiornamento_data = Today
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB)
        Return rc
    End Function

    Public Function Update_old(ByRef DB As SQL) As String
        Dim strSql As String
        Dim dv As myDataView = Nothing

        If Len(prestazione.Trim) = 0 Then
            rc = "Il nome dell'esenzione non può essere vuoto."
            Return rc
        End If
        If Len(prestazione.Trim) > 0 Then

            strSql = "SELECT * FROM tab_prestazioni WHERE codice_regionale  = '" & Replace(codice_regionale, "'", "''") & "' "
            strSql = strSql & "AND branca = '" & Replace(branca, "'", "''") & "' "
            strSql = strSql & "AND inizio_validita = " & SQLDateTime(inizio_validita)
            rc = DB.getViewLocal(strSql, tablename, dv)
            If rc <> "OK" Then
                Return rc
            End If

            Dim i As Integer
            For i = 0 To dv.Count - 1
                If Not rowguid.Equals(dv.Item(i).Item(0)) Then
                    dv.Dispose()
                    rc = "Chiave duplicata: é già presente una prestazione con lo stesso codice, branca e data inizio validità."
                    Return rc
                End If
            Next i
            dv.Dispose()
        Else
            rc = "Il codice prestazione non può essere nullo."
            Return rc
        End If

        aggiornamento_data = Today
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB)
        Return rc
    End Function

    Public Function UpdateNet(ByRef DB As SQL) As String
        ' Rewrites every persisted column of the row with this rowguid, whether or not it changed.
        ' Three columns need care when adding fields. codice_generica_associata maps to the column
        ' cod_generica_assoc. prescrivibile is saved as computed at this moment. meta_dati is
        ' saved as its XML text.
        Dim strSql As String = "UPDATE tab_prestazioni " &
                "set codice = " & SQLString(codice, 0, True) &
                    ",codice_regionale = " & SQLString(codice_regionale, 0, True) &
                    ",prestazione = " & SQLString(prestazione, 0, True) &
                    ",alias_prestazione = " & SQLString(alias_prestazione, 0, True) &
                    ",branca = " & SQLString(branca, 0, True) &
                    ",numero_prestazioni = " & SQLString(numero_prestazioni, 0, True) &
                    ",note = " & SQLString(note, 0, True) &
                    ",tipo = " & SQLString(tipo, 0, True) &
                    ",valida = " & SQLString(valida, 0, True) &
                    ",tariffa = " & SQLDouble(tariffa) &
                    ",inizio_validita = " & SQLDateTime(inizio_validita) &
                    ",fine_validita = " & SQLDateTime(fine_validita) &
                    ",aggiornamento_data = " & SQLDateTime(aggiornamento_data) &
                    ",aggiornamento_medico = " & SQLString(aggiornamento_medico, 0, True) &
                    ",cod_generica_assoc = " & SQLString(codice_generica_associata, 0, True) &
                    ",parametri_monitoraggio = " & SQLString(parametri_monitoraggio, 0, True) &
                    ",cod_visita_controllo_associata = " & SQLString(cod_visita_controllo_associata, 0, True) &
                    ",codice_banca_dati = " & SQLString(codice_banca_dati, 0, True) &
                    ",branca_regionale = " & SQLString(branca_regionale, 0, True) &
                    ",catalogo = " & SQLString(catalogo, 0, True) &
                    ",versione_catalogo = " & SQLString(versione_catalogo, 0, True) &
                    ",versione_catalogo_estesa = " & SQLString(versione_catalogo_estesa, 0, True) &
                    ",tipo_esame = " & SQLInteger(tipo_esame) &
                    ",atteso_esito = " & SQLString(atteso_esito, 0, True) &
                    ",peso_prestazione = " & SQLInteger(peso_prestazione) &
                    ",prescrivibile = " & SQLString(BoolToString(prescrivibile), 0, True) &
                    ",codice_nota_erogabilita = " & SQLString(codice_nota_erogabilita, 0, True) &
                    ",ssn = " & SQLString(BoolToString(ssn), 0, True) &
                    ",mostra_appropriatezza_prescrittiva = " & SQLString(BoolToString(mostra_appropriatezza_prescrittiva), 0, True) &
                    ",extra_info_xml = " & SQLString(extra_info_xml, 0, True) &
                    ",meta_dati = " & SQLString(meta_dati.XML, 0, True) &
                    " WHERE rowguid = '" & rowguid.ToString() & "'"

        rc = DB.execCommand_SQL(strSql)
        Return rc
    End Function

    ''' <summary>
    ''' The deletion is logged in seltaren_cancellazioni only if the DELETE succeeded. If the log insert
    ''' fails, the row is already gone, and its rc is what gets returned. Unlike Update, the
    ''' timestamp here includes the time of day.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String
        Dim strSql As String

        ' The modification fields set here feed only the deletion log. The row they describe is
        ' deleted first.
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente

        strSql = "DELETE FROM tab_prestazioni  WHERE rowguid = '{" & rowguid.ToString() & "}'"
        rc = DB.execCommand_SQL(strSql)
        If rc <> "OK" Then
            Return rc
        End If

        ' The log table serves several tables, so each entry records the table name, the deleted
        ' key, who deleted it and the deletion type ("AUT" unless the caller gives one).
        strSql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " &
                    "VALUES(" & SQLString(tablename, 0, True) & "," &
                            SQLGuid(rowguid) & "," &
                            SQLDateTime(aggiornamento_data) & "," &
                            SQLString(aggiornamento_medico, 0, True) & "," &
                            SQLString(tipo_canc, 0, True) & ")"
        rc = DB.execCommand_SQL(strSql)

        Return rc
    End Function

    Public Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String
        ' Goes through Read, so rc is "NF" when no row has this key.
        Dim strSql As String = "SELECT * FROM tab_prestazioni WHERE rowguid = '{" & _rowguid.ToString() & "}'"
        rc = Read(strSql, DB)
        Return rc
    End Function

    ''' <summary>
    ''' For branca, Nothing skips the filter entirely, and "" matches rows with an empty or NULL
    ''' branca. ReadByCodiceBancaDati and ReadByDM96 treat Nothing and "" the same way. A dal equal
    ''' to the default DateTime skips the date filter, and Search relies on that. There is no ORDER
    ''' BY, so when several rows match, the row loaded depends on the order the database returns.
    ''' </summary>
    Public Function ReadByCodiceRegionale(codice As String, branca As String, dal As DateTime, tipo As String, ByRef DB As SQL, Optional solo_validi As Boolean = False) As String
        Dim strSql As String

        strSql = "SELECT * FROM tab_prestazioni WHERE codice_regionale  = '" & Replace(codice, "'", "''") & "' "

        If Not branca Is Nothing Then
            If branca = "" Then
                strSql = strSql & "AND (branca = '' OR branca is null) "
            Else
                strSql = strSql & "AND branca = '" & Replace(branca, "'", "''") & "' "
            End If
        End If
        If Not dal.Equals(Nothing) Then
            strSql = strSql & " AND inizio_validita = " & SQLDateTime(dal)
        End If
        If Not String.IsNullOrEmpty(tipo) Then
            strSql = strSql & " AND tipo = " & SQLString(tipo, 0, True)
        End If

        If solo_validi Then
            ' Restricts to rows that are prescribable today and marked valid.
            strSql = strSql & condizione_prescrivibilita_in_data(Today, True) & " AND valida = 'S'"

        End If

        rc = Read(strSql, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Exact name match. Without solo_validi, rows are sorted by valida descending, so a row with
    ''' 'S' comes before one with 'N' and is the one Read loads.
    ''' </summary>
    Public Function ReadByDescrizione(descrizione As String, ByRef DB As SQL, Optional branca As String = Nothing, Optional solo_validi As Boolean = False) As String
        Dim strSql As String

        strSql = "SELECT * FROM tab_prestazioni WHERE prestazione  = " & SQLString(descrizione, 0, True)
        If Not String.IsNullOrEmpty(branca) Then strSql += " AND branca = " & SQLString(branca, 0, True)
        If solo_validi Then
            strSql += condizione_prescrivibilita_in_data(Today(), True) & " AND valida = 'S'"
        Else
            strSql += " ORDER BY valida DESC"
        End If

        rc = Read(strSql, DB)
        Return rc
    End Function

    Public Function ReadByDescrizioneSimile(descrizione As String, ByRef DB As SQL, Optional dm96 As String = Nothing,
                                            Optional solo_validi As Boolean = False) As String
        Dim strSql As String

        ' Reuses SQLString's escaping and strips its enclosing quotes so the text can sit inside
        ' the LIKE pattern. Any % or _ in descrizione also acts as a wildcard.
        Dim descrizioneBD As String = SQLString(descrizione, 0, True).Trim("'"c)
        strSql = "SELECT * FROM tab_prestazioni WHERE prestazione like '%" & descrizioneBD & "%'"
        ' dm96 filters on the codice column, not on codice_banca_dati.
        If Not String.IsNullOrEmpty(dm96) Then strSql += " AND codice = " & SQLString(dm96, 0, True)
        If solo_validi Then
            strSql += condizione_prescrivibilita_in_data(Today(), True) & " AND valida = 'S'"
        Else
            strSql += " ORDER BY valida DESC"
        End If

        rc = Read(strSql, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Matches the codice column among valid rows only. The highest tariffa comes first, so Read
    ''' loads the most expensive matching row.
    ''' </summary>
    Public Function ReadByCodiceValido(codice As String, ByRef DB As SQL) As String
        Dim strSql As String

        strSql = "SELECT * FROM tab_prestazioni WHERE codice = '" & Replace(codice, "'", "''") & "' "

        strSql += "AND valida = 'S' ORDER by tariffa DESC"

        rc = Read(strSql, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Here branca Nothing and "" both restrict the search to rows with an empty or NULL branca.
    ''' </summary>
    Public Function ReadByCodiceBancaDati(codiceBD As String, branca As String, dal As DateTime, tipo As String,
                                          ByRef DB As SQL, Optional solo_validi As Boolean = False) As String
        Dim strSql As String = "SELECT * FROM tab_prestazioni WHERE codice_banca_dati  = " & SQLString(codiceBD, 0, True)

        If String.IsNullOrEmpty(branca) Then
            strSql += " AND (branca = '' OR branca is null) "
        Else
            strSql += " AND branca = " & SQLString(branca, 0, True)
        End If

        If Not dal.Equals(Nothing) Then
            strSql += " AND inizio_validita = " & SQLDateTime(dal)
        End If

        If Not String.IsNullOrEmpty(tipo) Then strSql += " AND tipo = " & SQLString(tipo, 0, True)

        If solo_validi Then strSql += condizione_prescrivibilita_in_data(Today(), True) & " AND valida = 'S'"

        rc = Read(strSql, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Same filters as ReadByCodiceBancaDati but on the codice column, with no validity option.
    ''' </summary>
    Public Function ReadByDM96(codiceDM96 As String, branca As String, dal As DateTime, tipo As String,
                               ByRef DB As SQL) As String
        Dim strSql As String = "SELECT * FROM tab_prestazioni WHERE codice  = " & SQLString(codiceDM96, 0, True)

        If String.IsNullOrEmpty(branca) Then
            strSql += " AND (branca = '' OR branca is null) "
        Else
            strSql += " AND branca = " & SQLString(branca, 0, True)
        End If

        If Not dal.Equals(Nothing) Then
            strSql += " AND inizio_validita = " & SQLDateTime(dal)
        End If
        If Not String.IsNullOrEmpty(tipo) Then strSql += " AND tipo = " & SQLString(tipo, 0, True)

        rc = Read(strSql, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Lookups run in a fixed order, and each one runs only while rc is not "OK": banca dati code,
    ''' then regional code, then exact description, then description substring filtered by
    ''' codiceDM96. Unless solo_se_valida is False, all of them ask for valid, currently prescribable rows only. With no criteria
    ''' given the result stays "NF".
    ''' </summary>
    Public Function Search(ByRef DB As SQL, Optional codice_banca_dati As String = Nothing,
                           Optional codice_regionale As String = Nothing, Optional codiceDM96 As String = Nothing,
                           Optional descrizione As String = Nothing, Optional branca As String = Nothing, Optional dal As DateTime = Nothing, Optional tipo As String = Nothing, Optional solo_se_valida As Boolean = True) As String
        rc = "NF"
        ' The parameters codice_banca_dati and codice_regionale shadow the properties of the same
        ' name, so these lines test the arguments, not the record's fields. Each Read* call sets
        ' rc itself, and that rc drives the next test. Passing branca Nothing here means "empty or
        ' NULL branca" for the banca dati lookup but "any branca" for the regional lookup.
        If Not String.IsNullOrEmpty(codice_banca_dati) Then ReadByCodiceBancaDati(codice_banca_dati, branca, Nothing, tipo, DB, solo_se_valida)

        If rc <> "OK" AndAlso Not String.IsNullOrEmpty(codice_regionale) Then ReadByCodiceRegionale(codice_regionale, branca, Nothing, tipo, DB, solo_se_valida)

        If rc <> "OK" AndAlso Not String.IsNullOrEmpty(descrizione) Then
            ReadByDescrizione(descrizione, DB, branca, solo_se_valida)

            If rc <> "OK" Then ReadByDescrizioneSimile(descrizione, DB, codiceDM96, solo_se_valida)
        End If

        Return rc
    End Function

    Private Function Read(strSQL As String, ByRef DB As SQL) As String

        ' Remembers the connection so later lazy lookups through oDB, such as nota_erogabilita,
        ' use the same connection.
        oDB = DB
        Dim Dw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, tablename, Dw)
        If rc <> "OK" Then Return rc

        ' Only the first row is loaded. Any further matches are ignored.
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    Public Function Load_Record(Dw As myDataView, Optional riga As Integer = 0) As String
        ' Only checks that the view has rows. The caller must pass a riga inside the range.
        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga).Item("rowguid"), Guid)
            codice = Dw.getStringValue(riga, "codice", True)
            codice_regionale = Dw.getStringValue(riga, "codice_regionale", True)
            branca = Dw.getStringValue(riga, "branca", True)
            prestazione = Dw.getStringValue(riga, "prestazione", True)
            alias_prestazione = Dw.getStringValue(riga, "alias_prestazione", True)
            note = Dw.getStringValue(riga, "note", True)
            numero_prestazioni = Dw.getStringValue(riga, "numero_prestazioni", True)
            tipo = Dw.getStringValue(riga, "tipo", True)
            valida = Dw.getStringValue(riga, "valida", True)
            tariffa = Dw.getDoubleValue(riga, "tariffa")
            inizio_validita = Dw.getDateTimeValue(riga, "inizio_validita")
            fine_validita = Dw.getDateTimeValue(riga, "fine_validita")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            ' The column is named cod_generica_assoc in the table.
            codice_generica_associata = Dw.getStringValue(riga, "cod_generica_assoc", True)
            ' The setter splits the stored string back into parametriMonitoraggio.
            parametri_monitoraggio = Dw.getStringValue(riga, "parametri_monitoraggio", True)
            cod_visita_controllo_associata = Dw.getStringValue(riga, "cod_visita_controllo_associata", True)
            codice_banca_dati = Dw.getStringValue(riga, "codice_banca_dati", True)
            branca_regionale = Dw.getStringValue(riga, "branca_regionale", True)
            catalogo = Dw.getStringValue(riga, "catalogo", True)
            versione_catalogo = Dw.getStringValue(riga, "versione_catalogo", True)
            versione_catalogo_estesa = Dw.getStringValue(riga, "versione_catalogo_estesa", True)
            tipo_esame = Dw.getIntegerValue(riga, "tipo_esame")
            atteso_esito = Dw.getStringValue(riga, "atteso_esito", True)
            ' Reset before parsing so that an empty or non-numeric value gives 1. For example, "3"
            ' gives 3, while "" or "x" gives 1.
            peso_prestazione = 1
            If IsNumeric(Dw.getStringValue(riga, "peso_prestazione", True)) Then
                peso_prestazione = CInt(Dw.getStringValue(riga, "peso_prestazione", True))
            End If
            codice_nota_erogabilita = Dw.getStringValue(riga, "codice_nota_erogabilita", True)
            ssn = StringToBool(Dw.getStringValue(riga, "ssn", True))
            mostra_appropriatezza_prescrittiva = StringToBool(Dw.getStringValue(riga, "mostra_appropriatezza_prescrittiva", True))
            extra_info_xml = Dw.getStringValue(riga, "extra_info_xml", True)
            ' prescrivibile is not loaded, because the property always recomputes it from the two
            ' validity dates.
            meta_dati.XML = Dw.getStringValue(riga, "meta_dati", True)
            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function
#End Region

#Region "Funzioni varie"

    Public Shared Function presenteCatalogoRegionale(db As SQL) As Boolean
        Dim DT As New DataTable
        ' True as soon as any row has catalogo 'REG'.
        Dim rc As String = db.GetDataTable_sql(DT, "SELECT DISTINCT catalogo FROM tab_prestazioni WHERE catalogo = 'REG'")
        If rc = "OK" Then
            If DT.Rows.Count > 0 Then Return True
        Else
            ' A query failure is logged and then reported as False, the same result as having no
            ' regional catalogue.
            LogApplicativo.Error("Impossibile determinare la presenza di un catalogo regionale:" & vbCrLf & rc)
        End If
        Return False
    End Function

    Private Function condizione_prescrivibilita_in_data(prescrivibile_in_data As DateTime, add_trailing_AND As Boolean) As String
        ' A default date gives an empty condition, so no validity filter is applied.
        If prescrivibile_in_data.Equals(Nothing) Then Return ""
        ' NULL bounds count as open. The end bound is compared against the following day, so for
        ' 10 March a row needs inizio_validita on or before 10 March and fine_validita on or after
        ' 11 March. The 1/1/1800 value that prescrivibile treats as open is compared here as an
        ' ordinary date.
        Dim cond As String = "(inizio_validita <= " & SQLDate(prescrivibile_in_data) & " OR inizio_validita IS NULL) AND " &
                                   "(fine_validita >= " & SQLDate(prescrivibile_in_data.AddDays(1)) & " OR fine_validita IS NULL)"
        If add_trailing_AND Then
            Return " AND " & cond
        Else
            Return cond
        End If
    End Function

    ''' <summary>
    ''' Stored as its integer value in the tipo_esame column.
    ''' </summary>
    Public Enum EnumTipoEsame
        Esame = 0
        PacchettoDiEsami = 1
    End Enum

    ''' <summary>
    ''' Always returns an object. A blank code, a failed query or no matching row each give an empty
    ''' MetadatiPrestazione.
    ''' </summary>
    Public Shared Function getMetaDati(codice_banca_dati As String, ByRef DB As SQL) As MetadatiPrestazione
        If Not String.IsNullOrEmpty(eTrim(codice_banca_dati, 0)) Then
            Dim strSql As String = String.Format("SELECT meta_dati FROM {0} WHERE codice_banca_dati = {1}", tablename,
                                                 SQLString(codice_banca_dati, 0, True))
            Dim tbl As New DataTable
            Dim rc As String = DB.GetDataTable_sql(tbl, strSql)
            If rc <> "OK" Then
                LogApplicativo.Error(String.Format("Impossibile leggere i metadati dell'esame con codice banca dati = '{0}'",
                                    eTrim(codice_banca_dati, 0)) & vbCrLf & rc)

                Return New MetadatiPrestazione
            ElseIf tbl.Rows.Count > 0 Then

                Dim rv As New MetadatiPrestazione
                If tbl.Rows.Count > 0 Then
                    ' With no ORDER BY, when several rows share the code, whichever row the
                    ' database returns first supplies the XML.
                    Dim xml_meta_dati As String = eTrim(tbl.Rows(0).Item("meta_dati"), 0)
                    rv.XML = xml_meta_dati
                End If

                Return rv
            End If
        End If

        Return New MetadatiPrestazione
    End Function

#End Region

End Class

''' <summary>
''' Permette di tradurre gli header delle tdbfunction utilizzate per 
''' estrarre dati e inserirli in query.
''' </summary>
Public Class Qy
    Public Sub New()
    End Sub

#Region "Conversione per Reflection "
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Shared Function cstrx(ByVal o As Object) As String
        'solo api
        Try
            If TypeOf o Is System.DBNull Then Return ""
            Return CType(o, String)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    <System.Diagnostics.DebuggerStepThrough()> _
   Public Shared Function CDblx(ByVal o As Object) As Double
        'solo api
        Try
            Return CType(o, Double)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Shared Function CIntx(ByVal o As Object) As Integer
        Try
            Return CType(o, Integer)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Shared Function CDatex(ByVal o As Object) As DateTime
        Try
            Return CType(o, DateTime)
        Catch ex As Exception
            ' The fallback date is parsed from text with the current culture; the day and month
            ' are both 01, so the result is 1 January 1800 under either order.
            Return CType("01/01/1800", Date)
        End Try
    End Function
#End Region

#Region "query specifiche per conversione "
    ''' <summary>
    ''' Gathers a patient's current allergies from two sources into one four-column table: rows of
    ''' seltaren_allergie with no end date or one not yet passed, then codes written between &lt;
    ''' and &gt; in the anamnesis allergy text.
    ''' </summary>
    Public Shared Function paziente_atc_allergie( _
    ByVal codice_paziente As Guid, _
    ByVal ogb As Data_Global) As DataView
        Dim tb_atc_allergie As New DataTable
        tb_atc_allergie.TableName = "atc_allergie"
        tb_atc_allergie.Columns.Add("atc")
        tb_atc_allergie.Columns.Add("descrizione")
        tb_atc_allergie.Columns.Add("reazione")
        tb_atc_allergie.Columns.Add("codice_reazione")

        ' The view is made before any rows exist; a DataView shows rows added to its table later,
        ' so the returned view holds both sources.
        Dim dvatc_allergie As New DataView(tb_atc_allergie)

        Dim rwatc As myDataView = Nothing
        Dim atc_allergie As New List(Of String)
        Dim qy As String = _
        "SELECT * " & _
        "FROM seltaren_allergie " & _
        "where " & _
        "codice = '" & codice_paziente.ToString & "' and " & _
        "(data_fine >= getdate() or data_fine is null)"
        Dim rc As String = ogb.MyDB.getView(rwatc, qy, "seltaren_allergie")

        ' Only an "OK" result copies rows; otherwise the first source adds nothing and the
        ' duplicate list stays empty.
        If rc = "OK" Then
            For i As Integer = 0 To rwatc.Count - 1
                Dim rwx As DataRow = tb_atc_allergie.Rows.Add
                ' Appending "" turns a DBNull value into an empty string.
                rwx("atc") = rwatc(i)("codice_atc") & ""
                rwx("descrizione") = rwatc(i)("descrizione") & ""
                rwx("reazione") = ""
                rwx("codice_reazione") = ""
                ' These codes are remembered so the text scan below skips them.
                atc_allergie.Add(CType(rwx("atc"), String))
            Next
        End If

        Dim recAnamnesi As New Record_Anamnesi
        recAnamnesi.ReadByGuid(codice_paziente, ogb.MyDB)

        If recAnamnesi.allergie.Trim <> "" Then
            Dim ss As String = recAnamnesi.allergie.Trim
            ' The loop has no exit condition of its own; it ends only when no further "<" or no
            ' ">" after it remains.
            Do Until False

                Dim i1 As Integer = ss.IndexOf("<")
                If i1 < 0 Then Exit Do
                Dim i2 As Integer = ss.IndexOf(">", i1)
                If i2 < 0 Then Exit Do

                ' IndexOf is 0-based and Mid is 1-based: for "ab<J01> x", i1=2 and i2=6, so
                ' Mid(ss, 4, 3) gives "J01".
                Dim codi As String = Mid(ss, i1 + 2, i2 - i1 - 1).Trim

                ' Text codes are not added to atc_allergie, so a code repeated in the text gets
                ' one row per occurrence, with its other columns left unset.
                If atc_allergie.IndexOf(codi) = -1 Then
                    Dim riga As DataRow = tb_atc_allergie.Rows.Add
                    riga("atc") = codi
                End If

                ' Mid(ss, i2 + 2) resumes just after the ">", e.g. " x" in the example above.
                ss = Mid(ss, i2 + 2)
            Loop
        End If

        Return dvatc_allergie
    End Function
    Public Shared Function get_codici_distribuzione_diretta(ByVal codice_asl6 As String) As System.Collections.Generic.List(Of String)
        ' A six-character code is split into three characters plus three, then reduced to two; for
        ' "041123" the first part "041" starts with "04" and becomes "41", while "012345" gives
        ' "01" and istat "345".
        Dim codice_asl As String = Mid(codice_asl6, 1, 3)
        Dim codice_istat As String = Mid(codice_asl6, 4, 3)
        ' alcune aziende presentano (erroneamente) 04 all'inizio del codice asl
        If codice_asl.StartsWith("04") Then
            codice_asl = Mid(codice_asl, 2, 2)
        Else
            codice_asl = Mid(codice_asl, 1, 2)
        End If

        Dim strSql As String = ""
        ' Matches active rows whose codice starts with the two-character code and whose istat
        ' matches, or whose codice equals the two-character code exactly; single quotes are
        ' doubled inside the literals.
        strSql = _
             "SELECT " & _
             "distribuzione_diretta_1, " & _
             "distribuzione_diretta_2, " & _
             "distribuzione_diretta_3, " & _
             "distribuzione_diretta_4, " & _
             "distribuzione_diretta_5, " & _
             "distribuzione_diretta_6, " & _
             "distribuzione_diretta_7, " & _
             "distribuzione_diretta_8, " & _
             "distribuzione_diretta_9, " & _
             "distribuzione_diretta_10 " & _
             "FROM frm_tab39 " & _
             "WHERE ((codice LIKE '" & Replace(codice_asl, "'", "''") & "%' AND codice_istat = '" & Replace(codice_istat, "'", "''") & "') OR (codice = '" & Replace(codice_asl, "'", "''") & "')) " & _
             "AND elemento_attivo = 'S'"
        Dim tb As New DataTable
        ' The return code is not read, and the loop scans whatever rows tb holds.
        Dim rc As String = GB.MyTB.GetDataTable(tb, strSql)

        Dim codici_distribuzione_diretta As New List(Of String)
        For Each rw As DataRow In tb.Rows
            ' Up to ten code columns per row are trimmed, empty ones are skipped and duplicates
            ' dropped, keeping first-seen order across all matching rows.
            For i As Integer = 1 To 10
                Dim codice As String = eTrim(rw("distribuzione_diretta_" & i), 0)
                If Not String.IsNullOrEmpty(codice) Then
                    If codici_distribuzione_diretta.IndexOf(codice) = -1 Then
                        codici_distribuzione_diretta.Add(codice)
                    End If
                End If
            Next
        Next
        Return codici_distribuzione_diretta
    End Function
    Public Shared Function get_codici_dpc(ByVal codice_asl6 As String) As System.Collections.Generic.List(Of String)
        ' The code split and the row matching are the same as for the direct-distribution lookup;
        ' only the ten columns read differ.
        Dim codice_asl As String = Mid(codice_asl6, 1, 3)
        Dim codice_istat As String = Mid(codice_asl6, 4, 3)
        ' alcune aziende presentano (erroneamente) 04 all'inizio del codice asl
        If codice_asl.StartsWith("04") Then
            codice_asl = Mid(codice_asl, 2, 2)
        Else
            codice_asl = Mid(codice_asl, 1, 2)
        End If

        Dim strSql As String = ""
        strSql = _
             "SELECT " & _
             "distribuzione_per_conto_1, " & _
             "distribuzione_per_conto_2, " & _
             "distribuzione_per_conto_3, " & _
             "distribuzione_per_conto_4, " & _
             "distribuzione_per_conto_5, " & _
             "distribuzione_per_conto_6, " & _
             "distribuzione_per_conto_7, " & _
             "distribuzione_per_conto_8, " & _
             "distribuzione_per_conto_9, " & _
             "distribuzione_per_conto_10 " & _
             "FROM frm_tab39 " & _
             "WHERE ((codice LIKE '" & Replace(codice_asl, "'", "''") & "%' AND codice_istat = '" & Replace(codice_istat, "'", "''") & "') OR (codice = '" & Replace(codice_asl, "'", "''") & "')) " & _
             "AND elemento_attivo = 'S'"
        Dim tb As New DataTable
        Dim rc As String = GB.MyTB.GetDataTable(tb, strSql)

        Dim codici_distribuzione_diretta As New List(Of String)
        For Each rw As DataRow In tb.Rows
            For i As Integer = 1 To 10
                Dim codice As String = eTrim(rw("distribuzione_per_conto_" & i), 0)
                If Not String.IsNullOrEmpty(codice) Then
                    If codici_distribuzione_diretta.IndexOf(codice) = -1 Then
                        codici_distribuzione_diretta.Add(codice)
                    End If
                End If
            Next
        Next
        Return codici_distribuzione_diretta
    End Function
    Public Shared Function get_codici_piani_terapeutici() As System.Collections.Generic.List(Of String)
        Dim strSql As String = ""
        ' Only active rows of frm_tab29 are read; which codes are returned is decided row by row
        ' below.
        strSql = _
             "SELECT " & _
             "codice, " & _
             "descrizione, " & _
             "descrizione_estesa " & _
             "FROM frm_tab29 " & _
             "WHERE elemento_attivo = 'S'"
        Dim tb As New DataTable
        Dim rc As String = GB.MyTB.GetDataTable(tb, strSql)

        Dim codici_piani_terapeutici As New List(Of String)
        For Each rw As DataRow In tb.Rows
            ' The two descriptions are joined so a match can span both, e.g. "PIANO" in one and
            ' "TERAPIA" in the other.
            Dim descr As String = eTrim(rw("descrizione"), 0).ToUpper & " " & eTrim(rw("descrizione_estesa"), 0).ToUpper
            Dim codice As String = eTrim(rw("codice"), 0)
            ' questa soluzione, valida per l'azienda di bologna, lista di codici solo per i codici pt e dp
            ' che corrisponde con la lista fissa
            If codice = "PT" Or codice = "DP" Then
                codici_piani_terapeutici.Add(codice)
                ' questa soluzione presenta la lista di codici la cui descrizione contiene le parole pianterap e ter
            Else
                ' Other codes qualify only if the upper-cased text contains both "PIAN" and "TER":
                ' "PIANO TERAPEUTICO" matches, "TERAPIA" alone does not.
                If descr <> "" AndAlso (descr.Contains("PIAN") And descr.Contains("TER")) Then
                    codici_piani_terapeutici.Add(codice)
                End If
            End If
        Next
        Return codici_piani_terapeutici
    End Function
#End Region

#Region " Verifica abilitazione su archivio rete "
    ''' <summary>
    ''' Returns "OK" or "KO" for network-archive access, and clears UtenteAttivo on every early exit
    ''' before the user record is loaded.
    ''' </summary>
    Public Shared Function Verifica_Abilitazione_Rete(ByRef GB As Data_Global) As String
        Dim rc As String
        Dim utente_loggato As String = _
            GB.UtenteLoggato.utente & " (" & _
            GB.UtenteLoggato.cognome_e_nome & ")"
        ' With no network archive name set, no check is needed and access is granted.
        If GB.MyDB.Archivio_Rete = "" Then
            GB.UtenteAttivo = Nothing
            Return "OK"
        End If

        ' identifico il codice database associato

        Dim dbCodice_dataBase As String = ""

        ' The holder's user code and fiscal code pick the matching row of the first table; the
        ' first match supplies nome_db, which stays "" when there is none or the value is DBNull.
        Dim ras() As DataRow = _
            GB.DataSetRete.Tables(0).Select( _
            String.Format("codice_utente = {0} and codice_fiscale_titolare = {1}", _
                ValidateData.SQLString(GB.obj_Titolare.Codice_Utente, 0, True), _
                ValidateData.SQLString(GB.obj_Titolare.Codice_Fiscale_Titolare, 0, True)))
        If ras.Count > 0 Then
            dbCodice_dataBase = cstrx(ras(0)("nome_db"))
        End If
        ' se è abilitato sullo stesso database , non devo fare il controllo

        If dbCodice_dataBase = GB.MyDB.Archivio_Rete _
        AndAlso GB.UtenteAttivo(GB.MyDB) Then
            GB.UtenteAttivo = Nothing
            Return "OK"
        End If

        ' From here on UtenteAttivo keeps the freshly read record unless a branch below clears it.
        GB.UtenteAttivo = New Record_Utenti
        GB.status_wait()
        rc = GB.UtenteAttivo.ReadByDatiUtente( _
               GB.UtenteLoggato.utente, _
               GB.UtenteLoggato.codice_fiscale, _
               GB.MyDB)
        GB.status_on()

        ' An unknown user is cloned from the logged-in one and saved as pending network user;
        ' either way access is refused until the archive owner enables it.
        If rc = "NF" Then
            Dim rsp As New Record_Utenti
            rsp = CType(GB.UtenteLoggato.clone, Record_Utenti)
            rsp.stato_utente = Record_Utenti.enStatoUtente.in_attesa_di_abilitazione
            rsp.utente_master = "N"
            rsp.tipo = "rete"
            rsp.Insert(GB.MyDB)
            Dim mmsg As String = ""
            If rsp.rc = "OK" Then
                mmsg = "L'utente " & utente_loggato & " è stato aggiunto al controllo accessi dell'archivio di rete, ma non è abilitato." & _
                vbCrLfN(2) & _
                    "Prima di poter accedere, il nuovo utente dovrà essere abilitato dal proprietario dell'archivio."
                Dim ritorno As Boolean = False
            Else
                mmsg = "Non è stato possibile aggiungere l'utente " & utente_loggato & " al controllo accessi dell'archivio di rete." & vbCrLfN(2) & rsp.rc
                Dim ritorno As Boolean = False
            End If

            MessageBox.Show(GB.myMDI, mmsg, "Controllo accessi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            GB.UtenteAttivo = Nothing
            Return "KO"

        ElseIf rc = "KO" Then
            Dim mmsg As String = ""
            mmsg = "Non è stato possibile leggere le autorizzazioni per l'utente " & utente_loggato & " dal controllo accessi dell'archivio di rete." & vbCrLfN(2) & rc
            Dim ritorno As Boolean = False
            MessageBox.Show(GB.myMDI, mmsg, "Controllo accessi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            GB.UtenteAttivo = Nothing
            Return "KO"
        End If


        ' Disabled or still-pending users are refused without a message.
        If GB.UtenteAttivo.stato_utente = Record_Utenti.enStatoUtente.disabilitato Then
            Dim ritorno As Boolean = False
            Return "KO"

        ElseIf GB.UtenteAttivo.stato_utente = Record_Utenti.enStatoUtente.in_attesa_di_abilitazione Then
            Dim ritorno As Boolean = False
            Return "KO"
        End If

        ' Only type "rete" passes directly, and "reteInAttesa" defers to the request dialog; any
        ' other type is reported and refused.
        If GB.UtenteAttivo.tipo = "rete" Then
            Return "OK"

        ElseIf GB.UtenteAttivo.tipo = "reteInAttesa" Then
            If richiedi_abilitazione_rete(utente_loggato) Then
                Return "OK"
            Else
                Return "KO"
            End If
        Else
            Dim mmsg As String = "L'utente " & utente_loggato & " è presente nel controllo accessi del database, ma non è configurato come ""utente di rete""." & _
                vbLf & vbLf & _
                "Chiedere al proprietario dell'archivio di corregere i permessi di accesso."
            Dim ritorno As Boolean = False
            MessageBox.Show(GB.myMDI, mmsg, "Controllo accessi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return "KO"
        End If

    End Function
    ''' <summary>
    ''' ritorno is never assigned and so keeps the Boolean default False, which makes the caller
    ''' return "KO" after the message.
    ''' </summary>
    Private Shared Function richiedi_abilitazione_rete(ByVal sUser As String) As Boolean
        Dim ritorno As Boolean
        Dim msg As String = "Per abilitare l'accesso a medicina di rete all'utente " & sUser & " è necessario contattare il supporto tecnico Medivera"
        MessageBox.Show(GB.myMDI, msg, "Controllo accessi", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return ritorno
    End Function
#End Region
End Class

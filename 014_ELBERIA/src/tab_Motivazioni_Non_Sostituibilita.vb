''' <summary>
''' Supplies the notes used to justify non-substitutability by combining four fixed coded reasons
''' with recent free-text notes stored for a patient. note_non_sostituibilita queries the database
''' through oGB.MyDB and merges the result into the table from note_non_sostituibilita_codificate,
''' so both tables share the columns nota_non_sostituibile and codice.
''' verificaNotaNonSostituibileCodificata checks a chosen note and code against the same coded
''' table, and dt2list turns such a table into code–text pairs.
''' </summary>
Public Class Tab_Motivazioni_Non_Sostituibilita

    Public Shared Function note_non_sostituibilita(codice_paz As Guid, ByRef oGB As Data_Global) As DataTable
        Dim SQL As String = ""
        ' Each inner query takes the five newest notes by inserimento_data that have text but no
        ' code. One reads the temporary table filtered on codice, and the other reads the detail
        ' table filtered on the joined header's codice. UNION removes repeated notes, and the
        ' outer distinct top(5) then keeps the first five in note order.
        SQL = "SELECT distinct top(5) * FROM (" & vbCrLf & _
                "SELECT * FROM (SELECT top(5) nota_non_sostituibile, '' as codice FROM seltaren_ricette_temp WHERE codice = '" & codice_paz.ToString & "' AND (nota_non_sostituibile <> '' and isnull(nota_non_sostituibile_codice,'') = '') ORDER BY inserimento_data desc) as T1" & vbCrLf & _
                "UNION " & vbCrLf & _
                "SELECT * FROM (SELECT top(5) D.nota_non_sostituibile, '' as codice FROM seltaren_ricette_dettaglio as D left join seltaren_ricette as R on D.id = R.rowguid WHERE R.codice = '" & codice_paz.ToString & "' AND (nota_non_sostituibile <> '' and isnull(nota_non_sostituibile_codice,'') = '') ORDER BY D.inserimento_data desc) as T2" & vbCrLf & _
                ") as A order by nota_non_sostituibile"
        Dim dt_note As New DataTable
        ' The blank row is inserted only when GetDataTable returns OK. On any other result no
        ' blank row is added, and dt_note is still scanned below.
        If oGB.MyDB.GetDataTable(dt_note, SQL) = "OK" Then
            ' se non ci fossero note libere mette un rigo vuoto come prima scelta per consentire all'utente di lasciare blank una volta che ne ha selezionata una
            Dim dr As DataRow = dt_note.NewRow
            dt_note.Rows.InsertAt(dr, 0)
        End If

        ' note codificate
        Dim dt_codificata As DataTable = note_non_sostituibilita_codificate()


        ' se ci sono note libere le inserisce all'inizio ma solo quelle non vuote
        If Not dt_note Is Nothing Then
            If dt_note.Rows.Count > 0 Then
                For Each r As DataRow In dt_note.Rows
                    ' Notes that are empty after trimming are not copied. ImportRow matches
                    ' columns by name, so each free note keeps the empty codice from the query and
                    ' is appended after the four coded rows.
                    If [Global].eTrim(r("nota_non_sostituibile"), 0) <> "" Then
                        dt_codificata.ImportRow(r)
                    End If
                Next
            End If
        End If

        ' The returned table holds the coded reasons first, followed by any imported free notes.
        Return dt_codificata

    End Function
    ''' <summary>
    ''' Builds a new table on every call, so a caller can add rows to the result, as
    ''' note_non_sostituibilita does, without changing later results.
    ''' </summary>
    Public Shared Function note_non_sostituibilita_codificate() As DataTable
        Dim dtNote As New DataTable
        dtNote.Columns.Add("nota_non_sostituibile", GetType(String))
        dtNote.Columns.Add("codice", GetType(String))

        ' in linea con la tabella definita per il flusso AFT in seltaren_note_sostituzioni
        dtNote.Rows.Add(New Object() {"Ipersensibilità, intolleranza, interazione o controindicazione ad eccipienti", "1"})
        ' verificaNotaNonSostituibileCodificata compares against these exact texts and codes, so
        ' editing a description changes which stored notes pass.
        dtNote.Rows.Add(New Object() {"Obiettive difficoltà di assunzione", "2"})
        dtNote.Rows.Add(New Object() {"Terapia complessa/Problematiche assistenziali", "3"})
        dtNote.Rows.Add(New Object() {"Non art. 15, comma 11-bis", "4"})


        Return dtNote
    End Function
    ''' <summary>
    ''' Returns True whenever non_sostituibile is False. Otherwise it returns True only when the
    ''' note text and code together match one of the four coded rows. For example, "Obiettive
    ''' difficoltà di assunzione" with code 2 passes, but the same text with code 3 fails. The ByRef
    ''' arguments are not changed here.
    ''' </summary>
    Public Shared Function verificaNotaNonSostituibileCodificata(non_sostituibile As Boolean, ByRef nota_non_sostituibile As Object, ByRef nota_non_sostituibile_codice As Object) As Boolean

        ' se non vi è una nota non è sostituibile quindi non può validate una nota non sostituibile
        If non_sostituibile Then
            Dim dtNote As DataTable = note_non_sostituibilita_codificate()

            ' Both inputs are trimmed and passed through ValidateData.SQLString, and the results
            ' are inserted into the Select filter text below.
            Dim note_non_sostituibile_v1 As String = ValidateData.SQLString([Global].eTrim(nota_non_sostituibile, 0), 0, True)
            Dim note_non_sostituibile_codice_v1 As String = ValidateData.SQLString([Global].eTrim(nota_non_sostituibile_codice, 0), 0, True)

            If dtNote.Select("nota_non_sostituibile = " & note_non_sostituibile_v1 & " AND codice = " & note_non_sostituibile_codice_v1).Length = 0 Then
                Return False
            Else
                Return True
            End If


        Else
            Return True
        End If

    End Function
    Public Shared Function dt2list(dt As DataTable) As List(Of Generic.KeyValuePair(Of String, String))
        Dim l_kvp As New List(Of Generic.KeyValuePair(Of String, String))
        For Each dr As DataRow In dt.Rows
            ' Each pair takes its key from codice and its value from nota_non_sostituibile, both
            ' trimmed, in row order. List allows repeated keys, so several free notes sharing the
            ' same codice all stay.
            Dim kvp As New Generic.KeyValuePair(Of String, String)([Global].eTrim(dr("codice"), 0), [Global].eTrim(dr("nota_non_sostituibile"), 0))
            l_kvp.Add(kvp)
        Next

        Return l_kvp
    End Function
End Class

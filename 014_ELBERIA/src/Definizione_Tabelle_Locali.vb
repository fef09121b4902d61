' Builds small in-memory lookup tables, each a DataSet holding one DataTable of string columns
' that pair a code with a text. Tab_Branche is the only one tied to the database: its constructor
' reads tab_branche from SQL and, if that read fails or finds no rows, builds a built-in list and
' writes it back through toSQLDB. After that, updateBranca writes one row and reloads, and three
' lookup methods translate between codice_seltaren, codice and the branca text. The other classes
' fill their rows inside the constructor and expose them through public fields or, for
' Tab_Capacità_Motoria, a read-only property.
Imports ZEN.ZenEntity

''' <summary>
''' Keeps one three-column table (codice_seltaren, codice, branca). Each lookup assumes myDataTable
''' is the table held inside myDataSet, and both ways of filling it, new_From_Hardcoded and loadTab,
''' keep that true.
''' </summary>
Public Class Tab_Branche
    Public myDataSet As DataSet
    ''' <summary>
    ''' Each loadTab call replaces this with a new table, so a reference kept by a caller before
    ''' updateBranca still shows the old rows.
    ''' </summary>
    Public myDataTable As DataTable
    ''' <summary>
    ''' Empties the SQL table, then inserts the in-memory rows one at a time. It returns "OK", or
    ''' the first result that is not "OK". On a failure it stops, so the SQL table keeps only the
    ''' rows written before it. The truncate goes through GB.MyDB, while the inserts use the myDB
    ''' argument.
    ''' </summary>
    Public Function toSQLDB(ByRef myDB As SQL) As String
        'AGGIORNA LA TABELLA tab_branche LOCALE CON QUELLA SQL PER USARLA LOCALMENTE (senza SQL!!!) INVOCARE QUANDO DATASERVER PRONTO!!!
        Dim mySQL As String = "TRUNCATE TABLE tab_branche"
        GB.MyDB.execCommand_SQL(mySQL)
        Dim cod_seltaren As String, codice As String, branca As String
        ' Columns are read by position 0, 1, 2. This matches the column order built in
        ' new_From_Hardcoded and the order the SELECT * in loadTab returns.
        For i = 0 To myDataTable.Rows.Count - 1
            ' Only codice and branca pass through eTrim. codice_seltaren is written as it stands.
            cod_seltaren = ValidateData.SQLString(myDataTable.Rows(i).Item(0), enNullable.No, enTruncable.Yes)  '0
            codice = ValidateData.SQLString(eTrim(myDataTable.Rows(i).Item(1), enNullable.No), enNullable.No, enTruncable.Yes) '1
            branca = ValidateData.SQLString(eTrim(myDataTable.Rows(i).Item(2), enNullable.No), enNullable.No, enTruncable.Yes) '2
            ' No quotes are added here, so each ValidateData.SQLString result has to be a complete
            ' SQL literal on its own.
            mySQL = "INSERT tab_branche (codice_seltaren,codice,branca) VALUES(" & cod_seltaren & "," & codice & "," & branca & ")"

            Dim _retStr As String = myDB.execCommand_SQL(mySQL)
            If _retStr <> "OK" Then
                Return _retStr
            End If
        Next
        Return "OK"
    End Function
    ''' <summary>
    ''' With legacy True the table is built only in memory and myDB is never used. Otherwise loadTab
    ''' reads it from the database, and if it falls back to the built-in list it also writes that
    ''' list to the database.
    ''' </summary>
    Public Sub New(ByRef myDB As SQL, Optional legacy As Boolean = False)

        If legacy Then
            new_From_Hardcoded()
        Else
            loadTab(myDB)
        End If
    End Sub
    ''' <summary>
    ''' Replaces both myDataSet and myDataTable. It is public, so calling it after a database load
    ''' throws away the loaded rows in memory without changing SQL.
    ''' </summary>
    Public Sub new_From_Hardcoded()
        'CHIAVE VOCE = PRIMARY KEY
        myDataSet = New DataSet("tab_branche")
        myDataTable = New DataTable("tab_branche")
        Dim col As DataColumn
        col = New DataColumn("codice_seltaren", GetType(System.String)) : myDataTable.Columns.Add(col)
        col = New DataColumn("codice", GetType(System.String)) : myDataTable.Columns.Add(col)
        col = New DataColumn("branca", GetType(System.String)) : myDataTable.Columns.Add(col)
        myDataSet.Tables.Add(myDataTable)
        ' Rows.Add takes the String array as its values and fills the columns by position, so each
        ' array has to keep the order codice_seltaren, codice, branca.
        myDataTable.Rows.Add(New String() {"", "", "NON CLASSIFICATI"})
        ' codice_seltaren is a string column and lookups compare its text, so "01" would not find the
        ' row stored as "1".
        myDataTable.Rows.Add(New String() {"1", "49", "ANESTESIA"})
        myDataTable.Rows.Add(New String() {"2", "08", "CARDIOLOGIA"})
        myDataTable.Rows.Add(New String() {"3", "09", "CHIRURGIA GENERALE"})
        myDataTable.Rows.Add(New String() {"4", "12", "CHIRURGIA PLASTICA"})
        myDataTable.Rows.Add(New String() {"5", "14", "CHIRURGIA VASCOLARE - ANGIOLOGIA"})
        myDataTable.Rows.Add(New String() {"6", "52", "DERMOSIFILOPATIA"})
        myDataTable.Rows.Add(New String() {"7", "61", "DIAGNOSTICA PER IMMAGINI: MEDICINA NUCLEARE"})
        myDataTable.Rows.Add(New String() {"8", "69", "DIAGNOSTICA PER IMMAGINI: RADIOLOGIA DIAGNOSTICA"})
        myDataTable.Rows.Add(New String() {"9", "19", "ENDOCRINOLOGIA"})
        myDataTable.Rows.Add(New String() {"10", "58", "GASTROENTEROLOGIA - CHIRURGIA ED ENDOSCOPIA DIGESTIVA"})
        myDataTable.Rows.Add(New String() {"11", "00", "LAB. ANALISI CHIMICO CLINICHE E MICROBIOLOGICHE-MICROBIOLOGIA-VIROLOGIA-ANATOMIA E ISTOLOGIA PATOLOGICA-GENETICA-IMMUNOEMATOLOGIA E  S. TRASF."})
        myDataTable.Rows.Add(New String() {"12", "56", "MEDICINA FISICA E RIABILITAZIONE - RECUPERO E RIABILITAZIONE FUNZIONALE DEI MOTULESI E NEUROLESI"})
        myDataTable.Rows.Add(New String() {"13", "29", "NEFROLOGIA"})
        myDataTable.Rows.Add(New String() {"14", "30", "NEUROCHIRURGIA"})
        myDataTable.Rows.Add(New String() {"15", "32", "NEUROLOGIA"})
        myDataTable.Rows.Add(New String() {"16", "34", "OCULISTICA"})
        myDataTable.Rows.Add(New String() {"17", "35", "ODONTOSTOMATOLOGIA - CHIRURGIA MAXILLO FACCIALE"})
        myDataTable.Rows.Add(New String() {"18", "64", "ONCOLOGIA"})
        myDataTable.Rows.Add(New String() {"19", "36", "ORTOPEDIA E TRAUMATOLOGIA"})
        myDataTable.Rows.Add(New String() {"20", "37", "OSTETRICIA E GINECOLOGIA"})
        myDataTable.Rows.Add(New String() {"21", "38", "OTORINOLARINGOIATRIA"})
        myDataTable.Rows.Add(New String() {"22", "68", "PNEUMOLOGIA"})
        myDataTable.Rows.Add(New String() {"23", "40", "PSICHIATRIA"})
        myDataTable.Rows.Add(New String() {"24", "70", "RADIOTERAPIA"})
        myDataTable.Rows.Add(New String() {"25", "43", "UROLOGIA"})
        myDataTable.Rows.Add(New String() {"26", "99", "ALTRE PRESTAZIONI (VISITE, CORSI, ECC.)"})

        ' The flag is checked only while the list is built. loadTab writes the resulting list to
        ' SQL, and later loads read those database rows, so changing the flag has no effect once
        ' the table holds rows. The Emilia branch gives 29 rows in all, the other branch 103.
        If GB.obj_Titolare.isEmilia Then
            myDataTable.Rows.Add(New String() {"27", "27", "ALTRA"})
            myDataTable.Rows.Add(New String() {"28", "28", "ALTRE VISITE"})
        Else
            myDataTable.Rows.Add(New String() {"27", "27", "TERAPIE FISICHE CON CICLO"})
            myDataTable.Rows.Add(New String() {"28", "41", "CURE TERMALI"})
            ' codice_seltaren 29 is not used, and numbering jumps to 200 below. Entries are matched by
            ' value, so gaps do not affect lookups.
            myDataTable.Rows.Add(New String() {"30", "33", "NEUROPSICHIATRIA INFANTILE"})
            myDataTable.Rows.Add(New String() {"31", "65", "ONCOEMATOLOGIA PEDIATRICA"})
            myDataTable.Rows.Add(New String() {"32", "77", "NEFROLOGIA PEDIATRICA"})
            myDataTable.Rows.Add(New String() {"33", "78", "UROLOGIA PEDIATRICA"})

            ' From here on, codice_seltaren 200+n gets a letter counted from A by n \ 10, followed
            ' by the digit n Mod 10. For example, 213 gives n=13, which is B3, and 269 gives G9,
            ' for 70 rows from A0 to G9.
            myDataTable.Rows.Add(New String() {"200", "A0", "MEDICINA GENERALE"})
            myDataTable.Rows.Add(New String() {"201", "A1", "REUMATOLOGIA"})
            myDataTable.Rows.Add(New String() {"202", "A2", "MEDICINA DELLO SPORT"})
            myDataTable.Rows.Add(New String() {"203", "A3", "MEDICINA INTERNA"})
            myDataTable.Rows.Add(New String() {"204", "A4", "RISONANZA MAGNETICA"})
            myDataTable.Rows.Add(New String() {"205", "A5", "CHIRURGIA AMBUL. E DIAGN. INVASIVA"})
            myDataTable.Rows.Add(New String() {"206", "A6", "ALLERGOLOGIA"})
            myDataTable.Rows.Add(New String() {"207", "A7", "DIABETOLOGIA"})
            myDataTable.Rows.Add(New String() {"208", "A8", "PEDIATRIA"})
            myDataTable.Rows.Add(New String() {"209", "A9", "GERIATRIA"})
            myDataTable.Rows.Add(New String() {"210", "B0", "EMATOLOGIA"})
            myDataTable.Rows.Add(New String() {"211", "B1", "NEUROPSICHIATRIA-INFANTILE"})
            myDataTable.Rows.Add(New String() {"212", "B2", "MEDICINA DEL LAVORO"})
            myDataTable.Rows.Add(New String() {"213", "B3", "IGIENE E MEDICINA PREVENTIVA"})
            myDataTable.Rows.Add(New String() {"214", "B4", "MEDICINA LEGALE"})
            myDataTable.Rows.Add(New String() {"215", "B5", "PSICOLOGIA"})
            myDataTable.Rows.Add(New String() {"216", "B6", "SCIENZE DELL'ALIMENTAZIONE E DIETOLOGIA"})
            myDataTable.Rows.Add(New String() {"217", "B7", "AUDIOLOGIA"})
            myDataTable.Rows.Add(New String() {"218", "B8", "CHIRURGIA MAXILLO FACCIALE"})
            myDataTable.Rows.Add(New String() {"219", "B9", "FONIATRIA"})
            myDataTable.Rows.Add(New String() {"220", "C0", "IDROCLIMATOLOGIA"})
            myDataTable.Rows.Add(New String() {"221", "C1", "ANATOMIA PATOLOGICA"})
            myDataTable.Rows.Add(New String() {"222", "C2", "BIOCHIMICA CLINICA"})
            myDataTable.Rows.Add(New String() {"223", "C3", "CARDIOCHIRURGIA"})
            myDataTable.Rows.Add(New String() {"224", "C4", "CHIRURGIA PEDIATRICA"})
            myDataTable.Rows.Add(New String() {"225", "C5", "CHIRURGIA TORACICA"})
            myDataTable.Rows.Add(New String() {"226", "C6", "FARMACOLOGIA E TOSSICOLOGIA CLINICA"})
            myDataTable.Rows.Add(New String() {"227", "C7", "FISICA SANITARIA"})
            myDataTable.Rows.Add(New String() {"228", "C8", "GENETICA MEDICA"})
            myDataTable.Rows.Add(New String() {"229", "C9", "MALATTIE INFETTIVE"})
            myDataTable.Rows.Add(New String() {"230", "D0", "MEDICINA TRASFUSIONALE"})
            myDataTable.Rows.Add(New String() {"231", "D1", "NEONATOLOGIA"})
            myDataTable.Rows.Add(New String() {"232", "D2", "NEUROFISIOPATOLOGIA"})
            myDataTable.Rows.Add(New String() {"233", "D3", "NEURORADIOLOGIA"})
            myDataTable.Rows.Add(New String() {"234", "D4", "ANGIOLOGIA"})
            myDataTable.Rows.Add(New String() {"235", "D5", "MEDICINA DI COMUNITÀ"})
            myDataTable.Rows.Add(New String() {"236", "D6", "CHIRURGIA GENERALE-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"237", "D7", "NEUROCHIRURGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"238", "D8", "NEUROLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"239", "D9", "OCULISTICA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"240", "E0", "ORTOPEDIA E TRAUMATOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"241", "E1", "UROLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"242", "E2", "MEDICINA INTERNA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"243", "E3", "CHIRURGIA VASCOLARE-ANGIOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"244", "E4", "RECUPERO E RIABILITAZIONE-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"245", "E5", "CARDIOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"246", "E6", "DERMOSIFILOPATIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"247", "E7", "ENDOCRINOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"248", "E8", "GASTROENTEROLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"249", "E9", "NEFROLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"250", "F0", "ODONTOSTOMATOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"251", "F1", "OSTETRICIA E GINECOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"252", "F2", "OTORINOLARINGOIATRIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"253", "F3", "PNEUMOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"254", "F4", "REUMATOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"255", "F5", "PSICHIATRIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"256", "F6", "PEDIATRIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"257", "F7", "CHIRURGIA PLASTICA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"258", "F8", "GERIATRIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"259", "F9", "EMATOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"260", "G0", "NEUROPSICHIATRIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"261", "G1", "ONCOLOGIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"262", "G2", "RADIOTERAPIA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"263", "G3", "CHIRURGIA MAXILLO FACCIALE-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"264", "G4", "CHIRURGIA PEDIATRICA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"265", "G5", "CHIRURGIA TORACICA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"266", "G6", "NEFROLOGIA PEDIATRICA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"267", "G7", "MALATTIE INFETTIVE-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"268", "G8", "UROLOGIA PEDIATRICA-DAY SERVICE"})
            myDataTable.Rows.Add(New String() {"269", "G9", "ONCOEMATOLOGIA PEDIATRICA-DAY SERVICE"})
        End If
    End Sub
    ''' <summary>
    ''' Returns the SELECT result if that read fails. Otherwise it returns the result of the single
    ''' UPDATE or INSERT.
    ''' </summary>
    Public Function updateBranca(codice_seltaren As String, codice As String, descrizione As String, ByRef myDB As SQL) As String
        Dim mySQL As String = "SELECT * FROM tab_branche where codice_seltaren = " & ValidateData.SQLString(codice_seltaren, enNullable.No, enTruncable.Yes)
        Dim myView As New myDataView
        ' If this read fails, the method returns at once, with no write and no reload.
        Dim _ret As String = myDB.getViewLocal(mySQL, "tab_branche", myView)
        If _ret = "OK" Then
            If myView.Table.Rows.Count > 0 Then
                ' Upsert keyed on codice_seltaren: an existing row is updated, otherwise a new one is
                ' inserted. Descriptions are cut to 255 characters, so a 300-character text keeps
                ' its first 255.
                mySQL = "UPDATE tab_branche SET codice = " & ValidateData.SQLString(codice, enNullable.No, enTruncable.Yes) & ", branca = " & ValidateData.SQLString(Mid(descrizione, 1, 255), enNullable.No, enTruncable.Yes) & " WHERE codice_seltaren = " & ValidateData.SQLString(codice_seltaren, enNullable.No, enTruncable.Yes)
                _ret = myDB.execCommand_SQL(mySQL)
                ' Reloads so the lookups see the change. The reload runs even when the UPDATE
                ' failed, and it replaces myDataSet and myDataTable.
                loadTab(myDB)
                Return _ret
            Else
                mySQL = "INSERT tab_branche (codice_seltaren,codice,branca) VALUES (" & ValidateData.SQLString(codice_seltaren, enNullable.No, enTruncable.Yes) & ", " & ValidateData.SQLString(codice, enNullable.No, enTruncable.Yes) & ", " & ValidateData.SQLString(Mid(descrizione, 1, 255), enNullable.No, enTruncable.Yes) & ")"
                _ret = myDB.execCommand_SQL(mySQL)
                loadTab(myDB)
                Return _ret
            End If
        Else
            Return _ret
        End If
    End Function
    ''' <summary>
    ''' Fills myDataSet from SQL. If that cannot give any rows, it builds the built-in list and
    ''' writes it to SQL.
    ''' </summary>
    Private Sub loadTab(ByRef myDB As SQL)
        ' DISTINCT drops only rows that are exact copies. Rows sharing a codice_seltaren with different
        ' text both stay, and the lookups return whichever comes first.
        Dim mySQL As String = "SELECT DISTINCT * FROM tab_branche"
        myDataSet = New DataSet()
        Dim _ret As String = myDB.getDataSet_SQL(mySQL, "tab_branche", myDataSet, False) 'questo comando NON carica da mySQL (SQL) ma da myDataset
        ' OrElse stops the check when the read failed, so Tables("tab_branche") is looked at only
        ' after an "OK" read.
        If _ret <> "OK" OrElse myDataSet.Tables("tab_branche").Rows.Count = 0 Then 'è obbligatorio avere una tabella con OK
            new_From_Hardcoded()
            ' The result of the write is not checked, so the in-memory table is the built-in list
            ' either way. If the write stops partway, the next load finds rows and uses that
            ' partial set.
            _ret = toSQLDB(myDB) 'Carica la tabella hard-coded nella tabella SQL
        Else
            myDataTable = myDataSet.Tables("tab_branche")
        End If
    End Sub

    ''' <summary>
    ''' Returns the codice of the first row whose codice_seltaren matches exactly, or "" if none
    ''' does. The quotes are put around the argument as it is, with nothing else added.
    ''' "tab_Branche" finds the table named "tab_branche" because the DataTableCollection name
    ''' lookup ignores case.
    ''' </summary>
    Public Function codice_branca_to_codice_JALNENOR(cod_seltaren As String) As String
        Dim myView As New DataView(myDataSet.Tables("tab_Branche"))
        myView.RowFilter = "codice_seltaren = '" & cod_seltaren & "'"
        If myView.Count > 0 Then
            Return (myView(0)("codice"))
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Does the reverse of codice_branca_to_codice_JALNENOR: it filters on codice and returns the
    ''' first codice_seltaren.
    ''' </summary>
    Public Function codice_JALNENOR_to_codice_branca(codice As String) As String
        Dim myView As New DataView(myDataSet.Tables("tab_Branche"))
        ' In the built-in list an empty codice matches the "NON CLASSIFICATI" row and returns its
        ' empty codice_seltaren, the same result as no match.
        myView.RowFilter = "codice = '" & codice & "'"
        If myView.Count > 0 Then
            Return (myView(0)("codice_seltaren"))
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reads myDataTable directly, not through myDataSet, and finds the same rows, since the two
    ''' always refer to the same table. It returns the branca of the first match, or "".
    ''' </summary>
    Public Function cerca_descrizione_codice_JALNENOR(codice_branca_JALNENOR As String) As String
        Dim lista() As DataRow
        lista = Me.myDataTable.Select("codice = " + ValidateData.SQLString(codice_branca_JALNENOR, enNullable.No, enTruncable.Yes))
        If lista.Length > 0 Then
            Return (Qy.cstrx(lista(0).Item("branca")))
        Else
            Return ""
        End If

    End Function


End Class
''' <summary>
''' Builds a fixed two-column list of codice and descrizione. CercaDescrizione maps a code to its
''' text.
''' </summary>
Public Class Tab_Capacità_Motoria

    Public myDataSet As DataSet
    ''' <summary>
    ''' The table name has no accent, unlike the class name. The property and AddRow find the table
    ''' through this value.
    ''' </summary>
    Private table_name As String = "tab_Capacita_Motoria"

    ''' <summary>
    ''' Looks the table up by name in myDataSet on every call. It returns Nothing until the table
    ''' has been added, so the order of steps in the constructor matters.
    ''' </summary>
    Public ReadOnly Property myDataTable As DataTable
        Get
            Return myDataSet.Tables(table_name)
        End Get
    End Property

    Public Sub New()
        'CHIAVE VOCE = PRIMARY KEY
        myDataSet = New DataSet(table_name)
        Dim dataTable = New DataTable(table_name)
        Dim col As DataColumn
        col = New DataColumn("codice", GetType(System.String)) : dataTable.Columns.Add(col)
        col = New DataColumn("descrizione", GetType(System.String)) : dataTable.Columns.Add(col)
        ' This has to come before the first AddRow, because AddRow reaches the table through the
        ' myDataTable property.
        myDataSet.Tables.Add(dataTable)
        ' The blank first row means CercaDescrizione("") finds a row and returns its empty text,
        ' the same as finding no match.
        AddRow("", "")
        AddRow("LA21285-4", "Autonomo")
        AddRow("LA21286-5", "Assistito")
        AddRow("LA6743-4", "Su sedia a rotelle")
        AddRow("LA4270-0", "Allettato")
    End Sub
    Private Sub AddRow(codice As String, descrizione As String)
        Dim _row As DataRow = myDataTable.NewRow()
        With _row
            .Item("codice") = codice
            .Item("descrizione") = descrizione
        End With
        myDataTable.Rows.Add(_row)
    End Sub

    ''' <summary>
    ''' Returns the descrizione of the first row whose codice matches, or "" when nothing matches.
    ''' </summary>
    Public Function CercaDescrizione(codice As String) As String

        Dim lista() As DataRow
        lista = Me.myDataTable.Select("codice = " + ValidateData.SQLString(codice, enNullable.No, enTruncable.Yes))

        If lista.Length > 0 Then
            Return (Qy.cstrx(lista(0).Item("descrizione")))
        Else
            Return ""
        End If

    End Function

End Class
''' <summary>
''' Holds a single-column list of seven fixed texts, starting with an empty entry.
''' </summary>
Public Class Tab_Causa_Revoca
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        'CHIAVE VOCE = PRIMARY KEY
        myDataSet = New DataSet("tab_causa_revoca")
        myDataTable = New DataTable("tab_causa_revoca")
        Dim col As DataColumn
        col = New DataColumn("causa", GetType(System.String)) : myDataTable.Columns.Add(col)
        myDataSet.Tables.Add(myDataTable)
        Dim row As DataRow
        ' Adds seven empty rows, numbered 0 to 6, which the lines below then fill by index. Adding
        ' an eighth text means raising this bound, because Rows(7) does not exist until then.
        For i = 0 To 6
            row = myDataTable.NewRow()
            myDataTable.Rows.Add(row)
        Next

        myDataTable.Rows(0)(0) = ""
        myDataTable.Rows(1)(0) = "Decesso"
        myDataTable.Rows(2)(0) = "Trasferimento"
        myDataTable.Rows(3)(0) = "Revoca"
        myDataTable.Rows(4)(0) = "Servizio di Leva"
        myDataTable.Rows(5)(0) = "Ricusazione"
        myDataTable.Rows(6)(0) = "Termine Iscrizione Temporanea"
    End Sub
End Class

''' <summary>
''' Holds a two-column table of one-character tipo codes and their descriptions. The constructor
''' then rewrites each description to include its code.
''' </summary>
Public Class Tab_Classi_Esenzione
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    ''' <summary>
    ''' posizione_codice is compared after ToLower, so "LEFT" and "left" work the same way. Any
    ''' value other than left or right leaves the descriptions unchanged.
    ''' </summary>
    Public Sub New(Optional posizione_codice As String = "right")
        'CHIAVE VOCE = PRIMARY KEY
        myDataSet = New DataSet("tab_classi_esenzione")
        myDataTable = New DataTable("tab_classi_esenzione")
        Dim col As DataColumn
        col = New DataColumn("tipo", GetType(System.String)) : myDataTable.Columns.Add(col)
        col = New DataColumn("descrizione", GetType(System.String)) : myDataTable.Columns.Add(col)
        myDataSet.Tables.Add(myDataTable)
        myDataTable.Rows.Add(New Object() {"#", "Esente Totale solo Farmaci senza multiprescrizione"})
        myDataTable.Rows.Add(New Object() {"$", "Esente Totale Farmaci e Esami senza multiprescriz."})
        myDataTable.Rows.Add(New Object() {"%", "Diabete Insipido"})
        myDataTable.Rows.Add(New Object() {"&", "Esente Farmaci e Esami senza multiprescrizione"})
        myDataTable.Rows.Add(New Object() {"*", "Farmaci non Classificati"})
        myDataTable.Rows.Add(New Object() {"@", "Esente Totale solo Esami"})
        myDataTable.Rows.Add(New Object() {"£", "Vitamina K e Antiemorragici"})
        myDataTable.Rows.Add(New Object() {"0", "Inibitori della pompa protonica"})
        myDataTable.Rows.Add(New Object() {"1", "Antiemofilici"})
        myDataTable.Rows.Add(New Object() {"2", "Antiepilettici"})
        myDataTable.Rows.Add(New Object() {"4", "Interferone"})
        myDataTable.Rows.Add(New Object() {"5", "Calcio, Vitamina D, Difosfonati, Calcitonina"})
        myDataTable.Rows.Add(New Object() {"6", "Vasodilatatori"})
        myDataTable.Rows.Add(New Object() {"7", "Lacrime artificiali"})
        myDataTable.Rows.Add(New Object() {"8", "Lattitolo e Lattulosio"})
        ' Upper- and lower-case letters are different codes here, such as "A" and "a". The table
        ' leaves CaseSensitive at its default of False, so a Select or RowFilter on tipo = 'a'
        ' also matches "A".
        myDataTable.Rows.Add(New Object() {"A", "Antidislipidemici"})
        myDataTable.Rows.Add(New Object() {"a", "Ipokaliemici e Ipofosfatemici (Sevelamer/Renagel e Kayexalate)"})
        myDataTable.Rows.Add(New Object() {"B", "Antiasmatici e Antistaminici"})
        myDataTable.Rows.Add(New Object() {"b", "Ossigeno e altri gas medicali"})
        myDataTable.Rows.Add(New Object() {"C", "Cardiovascolari (Antianginosi, Antiaritmici, Cardiocinetici)"})
        myDataTable.Rows.Add(New Object() {"c", "Soluzioni Perfusionali"})
        myDataTable.Rows.Add(New Object() {"W", "Cortisonici Sistemici e Topici"})
        myDataTable.Rows.Add(New Object() {"d", "Enzimi Pancreatici"})
        myDataTable.Rows.Add(New Object() {"e", "Antianemici (Eritropoietina, darbepoetina)"})
        myDataTable.Rows.Add(New Object() {"f", "Antiemetici"})
        myDataTable.Rows.Add(New Object() {"G", "Antipertensivi: Ace Inib.,Sartanici,diuretici, Beta e alfa bl.,Ca antag."})
        myDataTable.Rows.Add(New Object() {"m", "Antidoti (Naloxone, Naltrexone)"})
        myDataTable.Rows.Add(New Object() {"H", "Antibiotici, Antimicotici, Antiparassitari"})
        myDataTable.Rows.Add(New Object() {"h", "Somatropina"})
        myDataTable.Rows.Add(New Object() {"I", "Antitubercolari"})
        myDataTable.Rows.Add(New Object() {"i", "Potassio Sali di"})
        myDataTable.Rows.Add(New Object() {"J", "Antivirali"})
        myDataTable.Rows.Add(New Object() {"L", "Antipsoriasici"})
        myDataTable.Rows.Add(New Object() {"n", "Ormoni Anticrescita - Somatostatina, Octreotide"})
        myDataTable.Rows.Add(New Object() {"O", "Albumina e Succedanei del sangue"})
        myDataTable.Rows.Add(New Object() {"o", "ACTH"})
        myDataTable.Rows.Add(New Object() {"P", "Antidiabetici (Orali e Insuline, Glucagone)"})
        myDataTable.Rows.Add(New Object() {"p", "Antidipendenza Alcoolica - Disulfiram"})
        myDataTable.Rows.Add(New Object() {"Q", "Anti Parkinson"})
        myDataTable.Rows.Add(New Object() {"q", "Antiaggreganti (ASA, Tiklopidina, ecc.)"})
        myDataTable.Rows.Add(New Object() {"R", "Patologie tiroidee (Tireostatici e ormoni sostitutivi)"})
        myDataTable.Rows.Add(New Object() {"S", "Psicotropi (Antipsicotici, Antidepressivi, Andidemenza, Ansiolitici)"})
        myDataTable.Rows.Add(New Object() {"s", "Analgesici"})
        myDataTable.Rows.Add(New Object() {"T", "Antiglaucoma"})
        myDataTable.Rows.Add(New Object() {"D", "Antitumorali e Immunosoppressori"})
        myDataTable.Rows.Add(New Object() {"X", "Deficit Ormonali diversi dall'ipotiroidismo"})
        myDataTable.Rows.Add(New Object() {"Z", "Colite Ulcerosa e Chron (salazopirina e sulfossalazina)"})
        myDataTable.Rows.Add(New Object() {"E", "Antinfiammatori (Fans)"})
        myDataTable.Rows.Add(New Object() {"M", "Farmaci per infusione"})
        myDataTable.Rows.Add(New Object() {"N", "Anticoagulanti"})
        myDataTable.Rows.Add(New Object() {"U", "Colliri"})
        myDataTable.Rows.Add(New Object() {"Y", "Sieri e GammaGlobuline Specifiche"})
        myDataTable.Rows.Add(New Object() {"r", "Antimalarici di Sintesi"})
        ' Runs once, after every row has been added, and changes the stored text itself. With
        ' "left", the "#" row becomes "[#] - Esente Totale solo Farmaci senza multiprescrizione".
        ' With the default "right", the "%" row becomes "Diabete Insipido [%]". Code that matches
        ' on descrizione has to allow for the bracket.
        For Each _row As DataRow In myDataTable.Rows
            If posizione_codice.ToLower = "left" Then
                _row("descrizione") = "[" & _row("tipo") & "] - " & _row("descrizione")
            ElseIf posizione_codice.ToLower = "right" Then
                _row("descrizione") = _row("descrizione") & " [" & _row("tipo") & "]"
            End If
        Next
    End Sub
End Class
''' <summary>
''' Holds a fixed two-column table pairing each codice with a nota. It has no lookup method, so
''' callers read myDataTable directly.
''' </summary>
Public Class Tab_CUF
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        'CHIAVE VOCE = PRIMARY KEY
        myDataSet = New DataSet("tab_cuf")
        myDataTable = New DataTable("tab_cuf")
        Dim col As DataColumn
        col = New DataColumn("codice", GetType(System.String)) : myDataTable.Columns.Add(col)
        col = New DataColumn("nota", GetType(System.String)) : myDataTable.Columns.Add(col)
        myDataSet.Tables.Add(myDataTable)
        Dim row As DataRow
        ' Adds seventeen empty rows, numbered 0 to 16, which are then filled by index. A new pair
        ' needs a higher bound before its Rows(17) assignment.
        For i = 0 To 16
            row = myDataTable.NewRow()
            myDataTable.Rows.Add(row)
        Next
        myDataTable.Rows(0)(0) = "93"
        myDataTable.Rows(0)(1) = "55 BIS"
        myDataTable.Rows(1)(0) = "A1"
        myDataTable.Rows(1)(1) = "82"
        myDataTable.Rows(2)(0) = "A3"
        myDataTable.Rows(2)(1) = "83"
        myDataTable.Rows(3)(0) = "A4"
        myDataTable.Rows(3)(1) = "84"
        myDataTable.Rows(4)(0) = "A5"
        myDataTable.Rows(4)(1) = "32 BIS"
        myDataTable.Rows(5)(0) = "A6"
        myDataTable.Rows(5)(1) = "48 BIS"
        myDataTable.Rows(6)(0) = "B2"
        myDataTable.Rows(6)(1) = "89"
        myDataTable.Rows(7)(0) = "B3"
        myDataTable.Rows(7)(1) = "79 BIS"
        myDataTable.Rows(8)(0) = "B4"
        myDataTable.Rows(8)(1) = "09 BIS"
        myDataTable.Rows(9)(0) = "B5"
        myDataTable.Rows(9)(1) = "03"
        ' From here on, several rows (B6, A2, A7, A8, A9, B1) have a nota equal to their codice,
        ' so mapping those codes gives the same text back.
        myDataTable.Rows(10)(0) = "B6"
        myDataTable.Rows(10)(1) = "B6"
        myDataTable.Rows(11)(0) = "B7"
        myDataTable.Rows(11)(1) = "30 BIS"
        myDataTable.Rows(12)(0) = "A2"
        myDataTable.Rows(12)(1) = "A2"
        myDataTable.Rows(13)(0) = "A7"
        myDataTable.Rows(13)(1) = "A7"
        myDataTable.Rows(14)(0) = "A8"
        myDataTable.Rows(14)(1) = "A8"
        myDataTable.Rows(15)(0) = "A9"
        myDataTable.Rows(15)(1) = "A9"
        myDataTable.Rows(16)(0) = "B1"
        myDataTable.Rows(16)(1) = "B1"
    End Sub
End Class

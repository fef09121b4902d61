''' <summary>
''' Builds small in-memory lookup tables with System.Data and answers lookups against them.
''' Tabs_SOLE_Consenso fills a DataSet with two tables: a "livelli" table, whose rows depend on the
''' mode passed to the constructor, and a "tipo_consenso" table of consent codes. Its cerca method
''' searches either table by any column. Its lvl2code method turns a livelli code into a
''' tipo_consenso code. Tab_AB0 and Tab_Allegati each hold one fixed table, built in the constructor
''' and exposed through public fields.
''' </summary>
Public Class Tabs_SOLE_Consenso
    ''' <summary>
    ''' Holds both tables under the names "livelli" and "tipo_consenso", which are the names callers
    ''' pass to cerca.
    ''' </summary>
    Public myDataSet As DataSet

    Sub New(ByVal modo As String)
        'Creazione del dataset locale...
        myDataSet = New DataSet("consenso")
        ' Both helpers add their tables to the myDataSet field, not to their ds argument, so the
        ' field must be assigned before these calls.
        add_livelli(myDataSet, modo)
        add_tipi(myDataSet, modo)
    End Sub

    Private Sub add_livelli(ByRef ds As DataSet, ByVal modo As String)
        Dim myDataTable As DataTable = New DataTable("livelli")

        'Codice Tabella
        Dim cod_column As DataColumn = New DataColumn("codice", GetType(String))
        myDataTable.Columns.Add(cod_column)

        'Livello Consenso CE2...
        Dim livcons_ce2_column As DataColumn = New DataColumn("livello_ce2", GetType(String))
        myDataTable.Columns.Add(livcons_ce2_column)

        'Livello Consenso (SOLE)...
        Dim livcons_column As DataColumn = New DataColumn("livello", GetType(String))
        myDataTable.Columns.Add(livcons_column)

        myDataSet.Tables.Add(myDataTable)

        ' Any mode not listed below leaves the table with its three columns and no rows. Modes
        ' "1", "2" and "SATC" give the same two rows, and "SAIA" gives every code used by the
        ' other modes.
        Select Case modo
            Case "0"
                myDataTable.Rows.Add("0", "Consenso Livello 0", "Livello 0")
            Case "1", "2"
                myDataTable.Rows.Add("1", "Consenso Livello 1", "Livello 1")
                myDataTable.Rows.Add("2", "Consenso Livello 2", "Livello 2")
            Case "SATC"
                myDataTable.Rows.Add("1", "Consenso Livello 1", "Livello 1")
                myDataTable.Rows.Add("2", "Consenso Livello 2", "Livello 2")
            Case "N"
                myDataTable.Rows.Add("N", "", "---------")
            Case "R"
                myDataTable.Rows.Add("R", "", "---------")
            Case "C"
                myDataTable.Rows.Add("C", "", "---------")
            Case "S"
                myDataTable.Rows.Add("S", "", "---------")
            Case "A"
                ' Mode "A" puts a row with an empty codice ahead of the "A" row.
                myDataTable.Rows.Add("", "", "---------")
                myDataTable.Rows.Add("A", "", "---------")
            Case "SAIA"
                myDataTable.Rows.Add("", "", "---------")
                myDataTable.Rows.Add("N", "", "---------")
                myDataTable.Rows.Add("R", "", "---------")
                myDataTable.Rows.Add("S", "", "---------")
                myDataTable.Rows.Add("A", "", "---------")
                myDataTable.Rows.Add("C", "", "---------")
                myDataTable.Rows.Add("0", "Consenso Livello 0", "Livello 0")
                myDataTable.Rows.Add("1", "Consenso Livello 1", "Livello 1")
                myDataTable.Rows.Add("2", "Consenso Livello 2", "Livello 2")
        End Select
    End Sub

    Private Sub add_tipi(ByRef ds As DataSet, ByVal modo As String)
        Dim myDataTable As DataTable = New DataTable("tipo_consenso")

        'Codice Tabella
        Dim cod_column As DataColumn = New DataColumn("codice", GetType(String))
        myDataTable.Columns.Add(cod_column)

        'Codice Consenso
        Dim codcons_column As DataColumn = New DataColumn("consenso", GetType(String))
        myDataTable.Columns.Add(codcons_column)

        'Operazione...
        Dim oper_column As DataColumn = New DataColumn("operazione", GetType(String))
        myDataTable.Columns.Add(oper_column)

        myDataSet.Tables.Add(myDataTable)

        myDataTable.Rows.Add("CRI", "Rilasciato", "Rilascia consenso")
        myDataTable.Rows.Add("CNE", "Negato", "Nega consenso")
        myDataTable.Rows.Add("CRE", "Revocato", "Revoca consenso")
        myDataTable.Rows.Add("CRC", "Revocato con cancellazione", "Revoca cons. e cancella dati")

        ' The four rows above are added for every mode. The three rows with an empty operazione
        ' are skipped for "SATC", so in that mode cerca misses "CSA", "CAS" and "CSC", which are
        ' what lvl2code returns for "S" and "A".
        If modo <> "SATC" Then
            myDataTable.Rows.Add("CSA", "Assente", "")
            myDataTable.Rows.Add("CAS", "Assente", "")
            myDataTable.Rows.Add("CSC", "Scaduto", "")
        End If

    End Sub

    ''' <summary>
    ''' Sorts a view of the named table on colonna and uses DataView.Find, which returns the row's
    ''' position in the sorted view or -1. For example, after New Tabs_SOLE_Consenso("1"),
    ''' cerca("livelli", "codice", "2") finds index 1 and returns the row whose livello is "Livello
    ''' 2". On a miss it returns a new row that is not added to the table, so its fields are DBNull
    ''' rather than the result being Nothing.
    ''' </summary>
    Public Function cerca(ByVal tabella As String, ByVal colonna As String, ByVal valore As String) As DataRow
        Dim myDataView As New DataView(myDataSet.Tables(tabella))
        myDataView.Sort = colonna

        Dim i As String
        ' The index passes through a String and back to Double and Integer, and -1 selects the
        ' not-found branch.
        i = CStr(myDataView.Find(valore))

        If CType(i, Double) >= 0 Then
            'Elemento Trovato nella tabella...
            cerca = myDataView(CType(i, Integer)).Row
        Else
            'Elemento non trovato nella tabella...
            'return di un elemento VUOTO
            cerca = myDataView.Table.NewRow
        End If

    End Function

    ''' <summary>
    ''' The numeric levels "0", "1" and "2" all give "CRI", and each letter gives its own code, e.g.
    ''' "R" gives "CRE". Any other input, including an empty codice, returns an empty string.
    ''' </summary>
    Public Function lvl2code(ByVal livello_consenso As String) As String
        lvl2code = ""

        Select Case livello_consenso
            Case "0", "1", "2"
                lvl2code = "CRI"
            Case "C"
                lvl2code = "CRC"
            Case "N"
                lvl2code = "CNE"
            Case "R"
                lvl2code = "CRE"
            Case "S"
                lvl2code = "CSC"
            Case "A"
                lvl2code = "CAS"
        End Select
    End Function

End Class

''' <summary>
''' Single-column table of five codes, the first one empty, kept in the order assigned below.
''' </summary>
Public Class Tab_AB0
    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Sub New()
        myDataSet = New DataSet("tab_ab0")
        myDataTable = New DataTable("tab_ab0")

        Dim col1 As DataColumn
        Dim col1_info As Type

        col1_info = GetType(String)
        col1 = New DataColumn("codice", col1_info)
        myDataTable.Columns.Add(col1)

        myDataSet.Tables.Add(myDataTable)

        Dim i As Integer
        ' The rows are created blank and then filled by position, so rows 0 to 4 must exist before
        ' the assignments that follow.
        For i = 0 To 4 Step 1
            Dim myDataRow As DataRow = myDataTable.NewRow
            myDataTable.Rows.Add(myDataRow)
        Next i

        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(1).Item(0) = "A"
        myDataTable.Rows(2).Item(0) = "B"
        myDataTable.Rows(3).Item(0) = "AB"
        myDataTable.Rows(4).Item(0) = "0"
    End Sub
End Class

''' <summary>
''' Ten fixed rows in which codice and tipo always carry the same text.
''' </summary>
Public Class Tab_Allegati
    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Sub New()
        myDataSet = New DataSet("tab_allegati")
        myDataTable = New DataTable("tab_allegati")

        Dim col1 As DataColumn
        Dim col1_info As Type
        col1_info = GetType(String)
        col1 = New DataColumn("codice", col1_info)
        myDataTable.Columns.Add(col1)

        Dim col2 As DataColumn
        Dim col2_info As Type
        col2_info = GetType(String)
        col2 = New DataColumn("tipo", col2_info)
        myDataTable.Columns.Add(col2)

        myDataSet.Tables.Add(myDataTable)

        Dim i As Integer
        ' The bound 9 must match the ten indexed assignments below, because an assignment past the
        ' last row throws IndexOutOfRangeException.
        For i = 0 To 9 Step 1
            Dim myDataRow As DataRow = myDataTable.NewRow
            myDataTable.Rows.Add(myDataRow)
        Next i

        myDataTable.Rows(0).Item(0) = "documento allegato"
        myDataTable.Rows(0).Item(1) = "documento allegato"

        myDataTable.Rows(1).Item(0) = "referto esame"
        myDataTable.Rows(1).Item(1) = "referto esame"

        myDataTable.Rows(2).Item(0) = "referto esame (sole)"
        myDataTable.Rows(2).Item(1) = "referto esame (sole)"

        myDataTable.Rows(3).Item(0) = "referto ricovero"
        myDataTable.Rows(3).Item(1) = "referto ricovero"

        myDataTable.Rows(4).Item(0) = "referto ricovero (sole)"
        myDataTable.Rows(4).Item(1) = "referto ricovero (sole)"

        myDataTable.Rows(5).Item(0) = "radiografia"
        myDataTable.Rows(5).Item(1) = "radiografia"

        myDataTable.Rows(6).Item(0) = "certificato"
        myDataTable.Rows(6).Item(1) = "certificato"

        myDataTable.Rows(7).Item(0) = "documento contabile"
        myDataTable.Rows(7).Item(1) = "documento contabile"

        myDataTable.Rows(8).Item(0) = "referto (siss)"
        myDataTable.Rows(8).Item(1) = "referto (siss)"

        myDataTable.Rows(9).Item(0) = "altro"
        myDataTable.Rows(9).Item(1) = "altro"
    End Sub
End Class

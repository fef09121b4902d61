''' <summary>
''' Builds two fixed lookup tables for data import. One lists the sixteen field names and the other
''' lists the format codes a field can carry, such as date layouts or the asterisk shared marker.
''' Each class follows the same steps: it creates its DataTable, adds the columns, attaches the
''' table to its own DataSet, then adds blank rows and fills them by index. Callers read the public
''' myDataSet or myDataTable fields after construction.
''' </summary>
Public Class Tab_Importazione_Campi
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_importazione_campi")
        myDataTable = New DataTable("tab_importazione_campi")
        Dim dataColumn As DataColumn
        ''codice
        dataColumn = New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        myDataSet.Tables.Add(myDataTable)
        ' Sixteen blank rows (0 to 15) must exist before the assignments below, which address rows
        ' by index. Adding a field means raising this bound and appending an assignment; without
        ' the new row, Rows(16) is out of range.
        For i As Integer = 0 To 15
            myDataTable.Rows.Add(myDataTable.NewRow)
        Next

        ' The names are placed in alphabetical order in codice, the table's only column, so any
        ' list that shows the rows in table order reads sorted.
        myDataTable.Rows(0)(0) = "ASL"
        myDataTable.Rows(1)(0) = "CAP"
        myDataTable.Rows(2)(0) = "Città"
        myDataTable.Rows(3)(0) = "Codice Fiscale"
        myDataTable.Rows(4)(0) = "Cognome"
        myDataTable.Rows(5)(0) = "Data Iscrizione"
        myDataTable.Rows(6)(0) = "Data Nascita"
        myDataTable.Rows(7)(0) = "Indirizzo"
        myDataTable.Rows(8)(0) = "Luogo Nascita"
        myDataTable.Rows(9)(0) = "Nome"
        myDataTable.Rows(10)(0) = "Numero Civico"
        myDataTable.Rows(11)(0) = "Numero Libretto"
        myDataTable.Rows(12)(0) = "Provincia"
        myDataTable.Rows(13)(0) = "Provincia Nascita"
        myDataTable.Rows(14)(0) = "Sezzo"
        myDataTable.Rows(15)(0) = "Telefono"

    End Sub
End Class
''' <summary>
''' Uses the same build steps as the field list, with a second column: codice holds the format token
''' and descrizione holds its label.
''' </summary>
Public Class Tab_Importazione_Tipi
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_importazione_campi")
        myDataTable = New DataTable("tab_importazione_campi")
        Dim dataColumn As DataColumn
        ''codice
        dataColumn = New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''descrizione
        dataColumn = New DataColumn("descrizione", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        myDataSet.Tables.Add(myDataTable)

        ' Fourteen rows (0 to 13) match the fourteen assignments below, so the bound and the
        ' highest index must change together.
        For i As Integer = 0 To 13
            myDataTable.Rows.Add(myDataTable.NewRow)
        Next

        myDataTable.Rows(0)(0) = ""
        myDataTable.Rows(0)(1) = ""

        myDataTable.Rows(1)(0) = "*"
        myDataTable.Rows(1)(1) = "Campo Condiviso"

        ' Rows 2 to 12 are date layouts that differ in the order of their parts, the number of
        ' letters per part and, in rows 11 and 12, slash separators. Each description is its code
        ' prefixed with Data.
        myDataTable.Rows(2)(0) = "GGMMAA"
        myDataTable.Rows(2)(1) = "Data GGMMAA"

        myDataTable.Rows(3)(0) = "GGMMAAA"
        myDataTable.Rows(3)(1) = "Data GGMMAAA"

        myDataTable.Rows(4)(0) = "GGMMAAAA"
        myDataTable.Rows(4)(1) = "Data GGMMAAAA"

        myDataTable.Rows(5)(0) = "AAMMGG"
        myDataTable.Rows(5)(1) = "Data AAMMGG"

        myDataTable.Rows(6)(0) = "AAAMMGG"
        myDataTable.Rows(6)(1) = "Data AAAMMGG"

        myDataTable.Rows(7)(0) = "AAAAMMGG"
        myDataTable.Rows(7)(1) = "Data AAAAMMGG"

        myDataTable.Rows(8)(0) = "MMGGAA"
        myDataTable.Rows(8)(1) = "Data MMGGAA"

        myDataTable.Rows(9)(0) = "MMGGAAA"
        myDataTable.Rows(9)(1) = "Data MMGGAAA"

        myDataTable.Rows(10)(0) = "MMGGAAAA"
        myDataTable.Rows(10)(1) = "Data MMGGAAAA"

        myDataTable.Rows(11)(0) = "GG/MM/AA"
        myDataTable.Rows(11)(1) = "Data GG/MM/AA"

        myDataTable.Rows(12)(0) = "GG/MM/AAAA"
        myDataTable.Rows(12)(1) = "Data GG/MM/AAAA"

        myDataTable.Rows(13)(0) = "ISTAT"
        myDataTable.Rows(13)(1) = "Codice Istat"

    End Sub
End Class

''' <summary>
''' Builds an in-memory lookup of European country codes and Italian country names, and turns a code
''' into its name. The constructor creates a DataSet holding one two-column string table, appends 30
''' blank rows and then fills each row by position, so the row count and the indices assigned must
''' stay in step. Row 0 keeps an empty code and name, giving a blank first entry. CercaDescrizione
''' filters that same table by code, so it sees whatever the table holds at the moment it is called.
''' </summary>
Public Class Tab_Paesi_Europei

    ''' <summary>
    ''' Public fields: any caller can read, alter or replace the table after construction, and
    ''' CercaDescrizione always searches the current myDataTable.
    ''' </summary>
    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Public Sub New()
        myDataSet = New DataSet("tab_paesi_europei")
        myDataTable = New DataTable("tab_paesi_europei")

        Dim myColumn1 As New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(myColumn1)

        Dim myColumn2 As New DataColumn("paese", GetType(System.String))
        myDataTable.Columns.Add(myColumn2)

        myDataSet.Tables.Add(myDataTable)
        Dim myRow As DataRow
        Dim i As Integer
        ' Creates rows 0 through 29, 30 in all; adding a country means raising this bound as well
        ' as assigning the new index, otherwise Rows(30) throws.
        For i = 0 To 29
            myRow = myDataTable.NewRow
            myDataTable.Rows.Add(myRow)
        Next
        ' Blank entry with an empty code and an empty name.
        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(0).Item(1) = ""

        myDataTable.Rows(1).Item(0) = "BE"
        myDataTable.Rows(1).Item(1) = "Belgio"
        myDataTable.Rows(2).Item(0) = "CZ"
        myDataTable.Rows(2).Item(1) = "Repubblica Ceca"
        myDataTable.Rows(3).Item(0) = "DK"
        myDataTable.Rows(3).Item(1) = "Danimarca"

        myDataTable.Rows(4).Item(0) = "DE"
        myDataTable.Rows(4).Item(1) = "Germania"
        myDataTable.Rows(5).Item(0) = "EE"
        myDataTable.Rows(5).Item(1) = "Estonia "
        myDataTable.Rows(6).Item(0) = "EL"
        myDataTable.Rows(6).Item(1) = "Grecia"

        myDataTable.Rows(7).Item(0) = "ES"
        myDataTable.Rows(7).Item(1) = "Spagna"
        myDataTable.Rows(8).Item(0) = "FR"
        myDataTable.Rows(8).Item(1) = "Francia"
        myDataTable.Rows(9).Item(0) = "IE"
        myDataTable.Rows(9).Item(1) = "Irlanda"

        myDataTable.Rows(10).Item(0) = "IT"
        myDataTable.Rows(10).Item(1) = "Italia"
        myDataTable.Rows(11).Item(0) = "CY"
        myDataTable.Rows(11).Item(1) = "Cipro"
        myDataTable.Rows(12).Item(0) = "LV"
        myDataTable.Rows(12).Item(1) = "Lettonia"

        myDataTable.Rows(13).Item(0) = "LT"
        myDataTable.Rows(13).Item(1) = "Lituania"
        myDataTable.Rows(14).Item(0) = "LU"
        myDataTable.Rows(14).Item(1) = "Lussemburgo"
        myDataTable.Rows(15).Item(0) = "HU"
        myDataTable.Rows(15).Item(1) = "Ungheria"

        myDataTable.Rows(16).Item(0) = "MT"
        myDataTable.Rows(16).Item(1) = "Malta"
        myDataTable.Rows(17).Item(0) = "NL"
        myDataTable.Rows(17).Item(1) = "Paesi Bassi"
        myDataTable.Rows(18).Item(0) = "AT"
        myDataTable.Rows(18).Item(1) = "Austria"

        myDataTable.Rows(19).Item(0) = "PL"
        myDataTable.Rows(19).Item(1) = "Polonia"
        myDataTable.Rows(20).Item(0) = "PT"
        myDataTable.Rows(20).Item(1) = "Portogallo"
        myDataTable.Rows(21).Item(0) = "SI"
        myDataTable.Rows(21).Item(1) = "Slovenia"

        myDataTable.Rows(22).Item(0) = "SK"
        myDataTable.Rows(22).Item(1) = "Slovacchia"
        myDataTable.Rows(23).Item(0) = "FI"
        myDataTable.Rows(23).Item(1) = "Finlandia"
        myDataTable.Rows(24).Item(0) = "SE"
        myDataTable.Rows(24).Item(1) = "Svezia"

        myDataTable.Rows(25).Item(0) = "UK"
        myDataTable.Rows(25).Item(1) = "Regno Unito"
        myDataTable.Rows(26).Item(0) = "CH"
        myDataTable.Rows(26).Item(1) = "Svizzera"
        myDataTable.Rows(27).Item(0) = "IS"
        myDataTable.Rows(27).Item(1) = "Islanda"

        myDataTable.Rows(28).Item(0) = "NO"
        myDataTable.Rows(28).Item(1) = "Norvegia"
        myDataTable.Rows(29).Item(0) = "FL"
        myDataTable.Rows(29).Item(1) = "Liechtenstein"

    End Sub


    Public Function CercaDescrizione(ByVal sigla_stato As String) As String

        ' Builds a DataTable.Select filter on the codice column; the code is passed through
        ' ValidateData.SQLString before it is joined to the expression.
        Dim stringa As String = "codice = " & ValidateData.SQLString(sigla_stato, 0, True)

        Dim FoundRows() As DataRow
        ' Select returns every matching row, possibly none.
        FoundRows = myDataTable.Select(stringa)
        Dim myDataRow As DataRow
        ' Returns on the first match, so if two rows shared a code only the earlier one would be
        ' used; for example "IT" yields "Italia" from row 10.
        For Each myDataRow In FoundRows
            Return Qy.cstrx(myDataRow("paese"))
        Next
        ' Reached only when no row matched the code.
        Return ""
    End Function


End Class

''' <summary>
''' Holds the Italian regions and the two autonomous provinces, with their two-digit codes, as a
''' string table in its own DataSet. The constructor adds 21 empty rows and fills each by index.
''' There is no blank row, so row 0 is a real entry.
''' </summary>
Public Class Tab_Regioni

    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Public Sub New()
        myDataSet = New DataSet("tab_regioni")
        myDataTable = New DataTable("tab_regioni")

        ' Codes are stored as strings so that leading zeros such as "01" are kept.
        Dim myColumn1 As New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(myColumn1)

        Dim myColumn2 As New DataColumn("regione", GetType(System.String))
        myDataTable.Columns.Add(myColumn2)

        myDataSet.Tables.Add(myDataTable)
        Dim myRow As DataRow
        Dim i As Integer
        ' 0 To 20 gives 21 rows.
        For i = 0 To 20
            myRow = myDataTable.NewRow
            myDataTable.Rows.Add(myRow)
        Next
        ' Each assignment writes into a row the loop has already created, so an index beyond 20
        ' would throw.
        myDataTable.Rows(0).Item(0) = "01"
        myDataTable.Rows(0).Item(1) = "Piemonte"
        myDataTable.Rows(1).Item(0) = "02"
        myDataTable.Rows(1).Item(1) = "Valle D'Aosta"
        myDataTable.Rows(2).Item(0) = "03"
        myDataTable.Rows(2).Item(1) = "Lombardia"

        ' Table order is not code order: 41 and 42 sit between 03 and 05, and no row has code 04,
        ' so lookups should go by the codice value and not by row index.
        myDataTable.Rows(3).Item(0) = "41"
        myDataTable.Rows(3).Item(1) = "Provincia Autonoma di Bolzano"
        myDataTable.Rows(4).Item(0) = "42"
        myDataTable.Rows(4).Item(1) = "Provincia Autonoma di Trento"
        myDataTable.Rows(5).Item(0) = "05"
        myDataTable.Rows(5).Item(1) = "Veneto"

        myDataTable.Rows(6).Item(0) = "06"
        myDataTable.Rows(6).Item(1) = "Friuli Venezia Giulia"
        myDataTable.Rows(7).Item(0) = "07"
        myDataTable.Rows(7).Item(1) = "Liguria"

        myDataTable.Rows(8).Item(0) = "08"
        myDataTable.Rows(8).Item(1) = "Emilia Romagna"
        myDataTable.Rows(9).Item(0) = "09"
        myDataTable.Rows(9).Item(1) = "Toscana"
        myDataTable.Rows(10).Item(0) = "10"
        myDataTable.Rows(10).Item(1) = "Umbria"

        myDataTable.Rows(11).Item(0) = "11"
        myDataTable.Rows(11).Item(1) = "Marche"
        myDataTable.Rows(12).Item(0) = "12"
        myDataTable.Rows(12).Item(1) = "Lazio"
        myDataTable.Rows(13).Item(0) = "13"
        myDataTable.Rows(13).Item(1) = "Abruzzo"

        myDataTable.Rows(14).Item(0) = "14"
        myDataTable.Rows(14).Item(1) = "Molise"
        myDataTable.Rows(15).Item(0) = "15"
        myDataTable.Rows(15).Item(1) = "Campania"
        myDataTable.Rows(16).Item(0) = "16"
        myDataTable.Rows(16).Item(1) = "Puglia"

        myDataTable.Rows(17).Item(0) = "17"
        myDataTable.Rows(17).Item(1) = "Basilicata"
        myDataTable.Rows(18).Item(0) = "18"
        myDataTable.Rows(18).Item(1) = "Calabria"
        myDataTable.Rows(19).Item(0) = "19"
        myDataTable.Rows(19).Item(1) = "Sicilia"

        myDataTable.Rows(20).Item(0) = "20"
        myDataTable.Rows(20).Item(1) = "Sardegna"

    End Sub

End Class

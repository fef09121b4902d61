''' <summary>
''' Supplies a fixed list of piece counts from 1 to 10 as a two-column string table inside its own
''' DataSet. The constructor adds ten empty rows and fills both columns by index with the same text,
''' so code and displayed value are always equal. Unlike most of these lists, it has no blank first
''' row.
''' </summary>
Public Class Tab_Pezzi

    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Public Sub New()
        MyBase.New()
        myDataSet = New DataSet("tab_pezzi")
        myDataTable = New DataTable("tab_pezzi")

        'aggiungo 2 colonne

        Dim myColumn1 As New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(myColumn1)

        Dim myColumn2 As New DataColumn("pezzi", GetType(System.String))
        myDataTable.Columns.Add(myColumn2)

        'aggiungo le righe
        myDataSet.Tables.Add(myDataTable)
        Dim myRow As DataRow
        Dim i As Integer
        ' 0 To 9 gives ten rows, indices 0 to 9, matching the assignments below.
        For i = 0 To 9
            myRow = myDataTable.NewRow
            myDataTable.Rows.Add(myRow)
        Next
        myDataTable.Rows(0).Item(0) = "1"
        myDataTable.Rows(1).Item(0) = "2"
        myDataTable.Rows(2).Item(0) = "3"
        myDataTable.Rows(3).Item(0) = "4"
        myDataTable.Rows(4).Item(0) = "5"
        myDataTable.Rows(5).Item(0) = "6"
        myDataTable.Rows(6).Item(0) = "7"
        myDataTable.Rows(7).Item(0) = "8"
        myDataTable.Rows(8).Item(0) = "9"
        myDataTable.Rows(9).Item(0) = "10"

        ' The second column repeats the first; for example row 4 holds "5" in both columns.
        myDataTable.Rows(0).Item(1) = "1"
        myDataTable.Rows(1).Item(1) = "2"
        myDataTable.Rows(2).Item(1) = "3"
        myDataTable.Rows(3).Item(1) = "4"
        myDataTable.Rows(4).Item(1) = "5"
        myDataTable.Rows(5).Item(1) = "6"
        myDataTable.Rows(6).Item(1) = "7"
        myDataTable.Rows(7).Item(1) = "8"
        myDataTable.Rows(8).Item(1) = "9"
        myDataTable.Rows(9).Item(1) = "10"

    End Sub

End Class

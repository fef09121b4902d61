''' <summary>
''' Lists the marital status choices in a single-column string table inside its own DataSet: seven
''' rows created up front and filled by index, with row 0 left blank.
''' </summary>
Public Class Tab_Stato_Civile

    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Public Sub New()
        MyBase.New()

        myDataSet = New DataSet("tab_stato_civile")
        myDataTable = New DataTable("tab_stato_civile")

        'aggiungo la colonna

        Dim myColumn1 As New DataColumn("stato_civile", GetType(System.String))
        myDataTable.Columns.Add(myColumn1)

        'aggiungo le righe
        myDataSet.Tables.Add(myDataTable)
        Dim myRow As DataRow
        Dim i As Integer
        ' 0 To 6 gives the seven rows written below.
        For i = 0 To 6
            myRow = myDataTable.NewRow
            myDataTable.Rows.Add(myRow)
        Next
        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(1).Item(0) = "Celibe/Nubile"
        myDataTable.Rows(2).Item(0) = "Coniugato/a"
        myDataTable.Rows(3).Item(0) = "Convivente"
        myDataTable.Rows(4).Item(0) = "Divorziato/a"
        myDataTable.Rows(5).Item(0) = "Separato/a"
        myDataTable.Rows(6).Item(0) = "Vedovo/a"

    End Sub

End Class

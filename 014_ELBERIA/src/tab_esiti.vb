''' <summary>
''' Builds a fixed list of test outcomes as descrizione and esito columns. The constructor adds four
''' blank rows and fills them by index, and callers read myDataSet or myDataTable.
''' </summary>
Public Class Tab_Esiti
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_esiti")
        myDataTable = New DataTable("tab_esiti")
        Dim dataColumn As DataColumn
        ''------------------------------------------------------------------------------------------
        'descrizione
        dataColumn = New DataColumn("descrizione", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''-----------------------------------------------------------------------------------------
        'esito
        dataColumn = New DataColumn("esito", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        myDataSet.Tables.Add(myDataTable)
        Dim r As DataRow
        For i As Integer = 0 To 3
            r = myDataTable.NewRow
            myDataTable.Rows.Add(r)
        Next
        ' Row 0 holds empty strings in both columns, ahead of the three outcomes.
        myDataTable.Rows(0).Item(0) = "" : myDataTable.Rows(0).Item(1) = ""
        ' Each assignment sets the esito symbol at Item(1) before the descrizione at Item(0), so
        ' the symbols are A, plus and minus, and the words describe them.
        myDataTable.Rows(1).Item(1) = "A" : myDataTable.Rows(1).Item(0) = "alterato"
        myDataTable.Rows(2).Item(1) = "+" : myDataTable.Rows(2).Item(0) = "positivo"
        myDataTable.Rows(3).Item(1) = "-" : myDataTable.Rows(3).Item(0) = "negativo"
    End Sub
End Class

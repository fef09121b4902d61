''' <summary>
''' Builds the twelve calendar months as two text columns: numero holds the zero-padded month number
''' and mese holds the Italian month name. An optional placeholder row can be placed first, and
''' callers read myDataSet or myDataTable after construction.
''' </summary>
Public Class Tab_Mesi_Anno
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New(Optional add_empty As Boolean = False)
        myDataSet = New DataSet("tab_mesi")
        myDataTable = New DataTable("tab_mesi")
        Dim dataColumn As DataColumn
        ''-----------------------------------------------------------------------------------------
        'codice
        dataColumn = New DataColumn("numero", GetType(System.String))
        ' numero stores text, so 03 keeps its leading zero and sorts correctly against 10 to 12.
        myDataTable.Columns.Add(dataColumn)
        ''-----------------------------------------------------------------------------------------
        'mesi
        dataColumn = New DataColumn("mese", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''-----------------------------------------------------------------------------------------
        myDataSet.Tables.Add(myDataTable)
        ' With add_empty set, the "--" row takes index 0 and each month moves up one place:
        ' Gennaio sits at index 1 instead of 0. Callers that select a month by index must know
        ' which form they built.
        If add_empty Then myDataTable.Rows.Add(New String() {"--", "--"})
        ' Rows.Add receives a String array whose order must follow the column order, number first
        ' and then name.
        myDataTable.Rows.Add(New String() {"01", "Gennaio"})
        myDataTable.Rows.Add(New String() {"02", "Febbraio"})
        myDataTable.Rows.Add(New String() {"03", "Marzo"})
        myDataTable.Rows.Add(New String() {"04", "Aprile"})
        myDataTable.Rows.Add(New String() {"05", "Maggio"})
        myDataTable.Rows.Add(New String() {"06", "Giugno"})
        myDataTable.Rows.Add(New String() {"07", "Luglio"})
        myDataTable.Rows.Add(New String() {"08", "Agosto"})
        myDataTable.Rows.Add(New String() {"09", "Settembre"})
        myDataTable.Rows.Add(New String() {"10", "Ottobre"})
        myDataTable.Rows.Add(New String() {"11", "Novembre"})
        myDataTable.Rows.Add(New String() {"12", "Dicembre"})
    End Sub
End Class

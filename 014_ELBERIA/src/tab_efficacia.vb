''' <summary>
''' Builds a fixed list of codes describing why a therapy's effectiveness changed, each code paired
''' with a description. The constructor adds six blank rows and fills both columns by index, and
''' callers read myDataSet or myDataTable.
''' </summary>
Public Class Tab_Efficacia
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_efficacia")
        myDataTable = New DataTable("tab_efficacia")
        Dim dataColumn As DataColumn
        ''-----------------------------------------------------------------------------------------
        'codice
        dataColumn = New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''-----------------------------------------------------------------------------------------
        'descrizione
        dataColumn = New DataColumn("descrizione", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''------------------------------------------------------------------------------------------
        myDataSet.Tables.Add(myDataTable)
        Dim r As DataRow
        ' Six rows (0 to 5) cover the blank entry plus codes 1 to 5. A new reason needs a higher
        ' bound, or its index is out of range.
        For i As Integer = 0 To 5
            r = myDataTable.NewRow
            myDataTable.Rows.Add(r)
        Next
        ' Row 0 holds empty strings in both columns, so it is the first entry shown in table
        ' order.
        myDataTable.Rows(0).Item(0) = "" : myDataTable.Rows(0).Item(1) = ""
        ' The codes are digits stored as text, running from 1 to 5 in the same order as the rows
        ' that follow.
        myDataTable.Rows(1).Item(0) = "1" : myDataTable.Rows(1).Item(1) = "INEFFICACIA"
        myDataTable.Rows(2).Item(0) = "2" : myDataTable.Rows(2).Item(1) = "INTOLLERANZA"
        myDataTable.Rows(3).Item(0) = "3" : myDataTable.Rows(3).Item(1) = "EFFETTI COLLATERALI"
        myDataTable.Rows(4).Item(0) = "4" : myDataTable.Rows(4).Item(1) = "SOSTITUITO"
        myDataTable.Rows(5).Item(0) = "5" : myDataTable.Rows(5).Item(1) = "SOSTIT. DA SPECIALISTA"
    End Sub
End Class

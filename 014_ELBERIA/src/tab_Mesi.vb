''' <summary>
''' Builds a fixed list of month intervals in steps of three, from 0 to 12. The codice and mesi
''' columns hold the same value. The constructor adds five blank rows and fills them by index.
''' </summary>
Public Class Tab_Mesi
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_mesi")
        myDataTable = New DataTable("tab_mesi")
        Dim dataColumn As DataColumn
        ''-----------------------------------------------------------------------------------------
        'codice
        dataColumn = New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''-----------------------------------------------------------------------------------------
        'mesi
        dataColumn = New DataColumn("mesi", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''-----------------------------------------------------------------------------------------
        myDataSet.Tables.Add(myDataTable)
        Dim r As DataRow
        ' Five rows (0 to 4) match the indexed assignments below, so adding an interval means
        ' raising this bound.
        For i As Integer = 0 To 4
            r = myDataTable.NewRow
            myDataTable.Rows.Add(r)
        Next
        ' The values are text, so "12" sorts before "3" in any string ordering, and callers must
        ' convert them to use them as numbers.
        myDataTable.Rows(0).Item(0) = "0"
        myDataTable.Rows(1).Item(0) = "3"
        myDataTable.Rows(2).Item(0) = "6"
        myDataTable.Rows(3).Item(0) = "9"
        myDataTable.Rows(4).Item(0) = "12"
        myDataTable.Rows(0).Item(1) = "0"
        myDataTable.Rows(1).Item(1) = "3"
        myDataTable.Rows(2).Item(1) = "6"
        myDataTable.Rows(3).Item(1) = "9"
        myDataTable.Rows(4).Item(1) = "12"
    End Sub
End Class

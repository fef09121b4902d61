''' <summary>
''' Builds a fixed list of household relationship roles with two columns, codice and grado. The
''' constructor adds six blank rows and fills both columns by index, and callers read myDataSet or
''' myDataTable afterward.
''' </summary>
Public Class Tab_Famiglia
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_famiglia")
        myDataTable = New DataTable("tab_famiglia")
        Dim dataColumn As DataColumn
        ''-----------------------------------------------------------------------------------------
        'codice
        dataColumn = New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''-----------------------------------------------------------------------------------------
        'grado
        dataColumn = New DataColumn("grado", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        ''-----------------------------------------------------------------------------------------
        myDataSet.Tables.Add(myDataTable)
        Dim r As DataRow
        ' The loop creates exactly six rows (0 to 5) for the indexed assignments below. A seventh
        ' role needs a higher bound, or Rows(6) is out of range.
        For i As Integer = 0 To 5
            r = myDataTable.NewRow
            myDataTable.Rows.Add(r)
        Next
        myDataTable.Rows(0).Item(0) = "Altro convivente"
        myDataTable.Rows(1).Item(0) = "Capofamiglia"
        myDataTable.Rows(2).Item(0) = "Figlio/a"
        myDataTable.Rows(3).Item(0) = "Genitore convivente"
        myDataTable.Rows(4).Item(0) = "Moglie"
        myDataTable.Rows(5).Item(0) = "Marito"
        ' grado repeats codice word for word, so whichever column a caller binds as value or
        ' display, it gets the same text.
        myDataTable.Rows(0).Item(1) = "Altro convivente"
        myDataTable.Rows(1).Item(1) = "Capofamiglia"
        myDataTable.Rows(2).Item(1) = "Figlio/a"
        myDataTable.Rows(3).Item(1) = "Genitore convivente"
        myDataTable.Rows(4).Item(1) = "Moglie"
        myDataTable.Rows(5).Item(1) = "Marito"
    End Sub
End Class

''' <summary>
''' Builds a fixed list of document size choices in which codice is a byte count stored as text and
''' descrizione is the same size written in K.
''' </summary>
Public Class Tab_Dimensione_Documenti
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_dimensione")
        myDataTable = New DataTable("tab_dimensione")
        Dim dataColumn As DataColumn
        'codice
        dataColumn = New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        'descrizione
        dataColumn = New DataColumn("descrizione", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        myDataSet.Tables.Add(myDataTable)
        ''-----------------------------------------------------------------------------------------
        ' ''dati predefiniti in tab_dimensione
        myDataTable.Rows.Add(New Object() {"8192", "8K byte"})
        ' Each code doubles the one before it. For example, 16384 is 2 × 8192, or 16 × 1024, and
        ' the last code, 524288, is 512 × 1024. Because the values are strings, callers must
        ' convert them before using them as numbers.
        myDataTable.Rows.Add(New Object() {"16384", "16K byte"})
        myDataTable.Rows.Add(New Object() {"32768", "32K byte"})
        myDataTable.Rows.Add(New Object() {"65536", "64K byte"})
        myDataTable.Rows.Add(New Object() {"131072", "128K byte"})
        myDataTable.Rows.Add(New Object() {"262144", "256K byte"})
        myDataTable.Rows.Add(New Object() {"524288", "512K byte"})
    End Sub
End Class

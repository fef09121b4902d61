''' <summary>
''' Builds a fixed single-column list of education levels, ordered from no schooling to a degree.
''' Callers read myDataSet or myDataTable.
''' </summary>
Public Class Tab_Istruzione
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_istruzione")
        myDataTable = New DataTable("tab_istruzione")
        Dim dataColumn As DataColumn
        ''-------------------------------------------------------------------------------
        'istruz
        dataColumn = New DataColumn("istruzione", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        myDataSet.Tables.Add(myDataTable)
        Dim r As DataRow
        ' Six rows (0 to 5) match the indexed assignments below.
        For i As Integer = 0 To 5
            r = myDataTable.NewRow
            myDataTable.Rows.Add(r)
        Next
        ' Rows run from lowest to highest level, so the row index also ranks the level.
        myDataTable.Rows(0).Item(0) = "Non Scolarizzato"
        myDataTable.Rows(1).Item(0) = "Licenza Elementare"
        myDataTable.Rows(2).Item(0) = "Licenza Media"
        myDataTable.Rows(3).Item(0) = "Scuola Professionale"
        myDataTable.Rows(4).Item(0) = "Scuola Superiore"
        myDataTable.Rows(5).Item(0) = "Laurea"
    End Sub
End Class

''' <summary>
''' Creates an empty table with the same two columns as Tab_DRG, descrizione then codice, attached
''' to myDataSet; no rows are added.
''' </summary>
Public Class Tab_DRGCampania
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_cuf")
        myDataTable = New DataTable("tab_cuf")
        ''descrizione
        myDataTable.Columns.Add("descrizione", GetType(System.String))
        ''codice
        myDataTable.Columns.Add("codice", GetType(System.String))
        myDataSet.Tables.Add(myDataTable)
    End Sub
End Class

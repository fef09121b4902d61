''' <summary>
''' Defines the two prescription-pad choices as a string table in its own DataSet: code S for Ottico
''' and code N for Personale.
''' </summary>
Public Class Tab_Ricettario
    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Public Sub New()
        myDataSet = New DataSet("tab_ricettario")
        myDataTable = New DataTable("tab_ricettario")

        'creo l'object column
        Dim myColumn1 As New DataColumn("codice", GetType(System.String))
        Dim myColumn2 As New DataColumn("descrizione", GetType(System.String))

        'aggiungo le colonne al datatable
        myDataTable.Columns.Add(myColumn1)
        myDataTable.Columns.Add(myColumn2)

        'aggiungo le righe al datatable
        myDataSet.Tables.Add(myDataTable)
        ' Each string array fills the columns by position, code first and description second.
        myDataTable.Rows.Add(New String() {"S", "Ottico"})
        myDataTable.Rows.Add(New String() {"N", "Personale"})
    End Sub

End Class

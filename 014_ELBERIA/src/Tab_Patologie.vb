''' <summary>
''' Provides a fixed single-column list of pathology names, held in a DataTable inside its own
''' DataSet. The constructor appends 14 empty rows and then writes each value by index, leaving row
''' 0 as an empty string so the list opens with a blank choice.
''' </summary>
Public Class Tab_Patologie

    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Public Sub New()
        myDataSet = New DataSet("tab_patologie")
        myDataTable = New DataTable("tab_patologie")

        Dim myColumn1 As New DataColumn("patologia", GetType(System.String))
        myDataTable.Columns.Add(myColumn1)

        myDataSet.Tables.Add(myDataTable)
        Dim myRow As DataRow
        Dim i As Integer
        ' 0 To 13 makes 14 rows; a new pathology needs this bound raised along with its index, or
        ' the assignment to Rows(14) throws.
        For i = 0 To 13
            myRow = myDataTable.NewRow
            myDataTable.Rows.Add(myRow)
        Next

        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(1).Item(0) = "Ipertensione arteriosa"
        myDataTable.Rows(2).Item(0) = "Dislipidemia"
        myDataTable.Rows(3).Item(0) = "Iperuricemia"
        myDataTable.Rows(4).Item(0) = "Tireopatia"
        myDataTable.Rows(5).Item(0) = "Epatopatia"
        myDataTable.Rows(6).Item(0) = "Infarto miocardico"
        myDataTable.Rows(7).Item(0) = "Cardiopatia"
        myDataTable.Rows(8).Item(0) = "Ictus"
        myDataTable.Rows(9).Item(0) = "Vasculopatia periferica"
        myDataTable.Rows(10).Item(0) = "Nefropatia"
        myDataTable.Rows(11).Item(0) = "Neuropatia"
        myDataTable.Rows(12).Item(0) = "Retinopatia"
        myDataTable.Rows(13).Item(0) = "Diabete gestazionale"

    End Sub
End Class

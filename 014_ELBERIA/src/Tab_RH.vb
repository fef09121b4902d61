''' <summary>
''' Provides the Rh factor choices as a two-column string table in its own DataSet: a blank row,
''' then positivo with code "+" and negativo with code "-".
''' </summary>
Public Class Tab_RH

    Public myDataSet As DataSet
    Public myDataTable As DataTable

    Public Sub New()
        MyBase.New()

        myDataSet = New DataSet("tab_rh")
        myDataTable = New DataTable("tab_rh")

        ' The description column comes first and the code second, the reverse of most of these
        ' lists, so Item(0) holds the text.
        Dim myColumn1 As New DataColumn("rh", GetType(System.String))
        myDataTable.Columns.Add(myColumn1)

        Dim myColumn2 As New DataColumn("codice", GetType(System.String))
        myDataTable.Columns.Add(myColumn2)

        myDataSet.Tables.Add(myDataTable)
        Dim myRow As DataRow
        Dim i As Integer
        For i = 0 To 2
            myRow = myDataTable.NewRow
            myDataTable.Rows.Add(myRow)
        Next
        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(0).Item(1) = ""
        myDataTable.Rows(1).Item(0) = "positivo"
        myDataTable.Rows(1).Item(1) = "+"
        myDataTable.Rows(2).Item(0) = "negativo"
        myDataTable.Rows(2).Item(1) = "-"

    End Sub

End Class

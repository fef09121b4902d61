''' <summary>
''' Maps therapy classes to a therapy kind, either Terapia Farmacologica or Terapia Diabetologica,
''' in a two-column string table. The constructor creates 23 rows and fills them by index, with row
''' 0 blank. tipo scans those rows to turn a class name into its kind, so the fixed bound in its
''' loop has to match the row count set in the constructor.
''' </summary>
Public Class Tab_Terapie

    Public myDataSet As DataSet
    Public myDataTable As DataTable

    ''' <summary>
    ''' Case-insensitive lookup: compares the upper-cased first column with the upper-cased argument
    ''' and returns the second column of the first match, or an empty string if nothing matches.
    ''' Example: tipo("insulina") matches row 16 and returns "Terapia Diabetologica". An empty class
    ''' matches row 0 and also yields an empty string.
    ''' </summary>
    Public Function tipo(ByVal classe As String) As Object
        ' Fixed bound 22: removing rows would make Rows(i) throw, and rows added past index 22
        ' would never be searched.
        For i As Integer = 0 To 22
            If UCase(myDataTable.Rows(i).Item(0)) = UCase(classe) Then
                Return myDataTable.Rows(i).Item(1)
            End If
        Next
        Return ""
    End Function


    Public Sub New()
        MyBase.New()

        myDataSet = New DataSet("tab_terapie")
        myDataTable = New DataTable("tab_terapie")

        Dim myColumn1 As New DataColumn("terapia", GetType(System.String))
        Dim myColumn2 As New DataColumn("tipo", GetType(System.String))
        myDataTable.Columns.Add(myColumn1)
        myDataTable.Columns.Add(myColumn2)
        myDataSet.Tables.Add(myDataTable)
        Dim myRow As DataRow
        Dim i As Integer
        ' 23 rows, indices 0 to 22, the same range that tipo scans.
        For i = 0 To 22
            myRow = myDataTable.NewRow
            myDataTable.Rows.Add(myRow)
        Next
        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(0).Item(1) = ""


        myDataTable.Rows(1).Item(0) = "Altri antiaritmici"
        myDataTable.Rows(1).Item(1) = "Terapia Farmacologica"
        myDataTable.Rows(2).Item(0) = "Altri ipo-orali"
        myDataTable.Rows(2).Item(1) = "Terapia Diabetologica"

        myDataTable.Rows(3).Item(0) = "Angio - II antagonisti"
        myDataTable.Rows(3).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(4).Item(0) = "Antiaggreganti"
        myDataTable.Rows(4).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(5).Item(0) = "Anticoagulanti"
        myDataTable.Rows(5).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(6).Item(0) = "Antipertensivi"
        myDataTable.Rows(6).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(7).Item(0) = "Antiritmici betabloccanti"
        myDataTable.Rows(7).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(8).Item(0) = "Associazioni solfaniluree-biguanidi"
        myDataTable.Rows(8).Item(1) = "Terapia Diabetologica"

        myDataTable.Rows(9).Item(0) = "Biguanidi"
        myDataTable.Rows(9).Item(1) = "Terapia Diabetologica"

        myDataTable.Rows(10).Item(0) = "Calcio - antagonisti"
        myDataTable.Rows(10).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(11).Item(0) = "Clonidina"
        myDataTable.Rows(11).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(12).Item(0) = "Diuretici"
        myDataTable.Rows(12).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(13).Item(0) = "Fibrati"
        myDataTable.Rows(13).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(14).Item(0) = "Glitazonici"
        myDataTable.Rows(14).Item(1) = "Terapia Diabetologica"

        myDataTable.Rows(15).Item(0) = "Inibitori dell'alfa-glucosidasi"
        myDataTable.Rows(15).Item(1) = "Terapia Diabetologica"

        myDataTable.Rows(16).Item(0) = "Insulina"
        myDataTable.Rows(16).Item(1) = "Terapia Diabetologica"

        myDataTable.Rows(17).Item(0) = "Ipolipemizzanti"
        myDataTable.Rows(17).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(18).Item(0) = "Microinfusori"
        myDataTable.Rows(18).Item(1) = "Terapia Diabetologica"

        myDataTable.Rows(19).Item(0) = "Nitrati"
        myDataTable.Rows(19).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(20).Item(0) = "Sulfaniluree"
        myDataTable.Rows(20).Item(1) = "Terapia Diabetologica"

        myDataTable.Rows(21).Item(0) = "Statine"
        myDataTable.Rows(21).Item(1) = "Terapia Farmacologica"

        myDataTable.Rows(22).Item(0) = "Terapia ormonale sostitutiva"
        myDataTable.Rows(22).Item(1) = "Terapia Farmacologica"

    End Sub

End Class

''' <summary>
''' Provides forty-one fixed background entries about a patient: family history, smoking, work
''' risks, menstrual and birth history, occupation and schooling. The constructor creates the single
''' fisiologia column, attaches the table to myDataSet, adds blank rows and fills each by index.
''' Callers read myDataSet or myDataTable after construction.
''' </summary>
Public Class Tab_Fisiologie
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New()
        myDataSet = New DataSet("tab_fisiologie")
        myDataTable = New DataTable("tab_fisiologie")
        Dim dataColumn As DataColumn
        ''------------------------------------------------------------------------------------------
        'fisiologie
        dataColumn = New DataColumn("fisiologia", GetType(System.String))
        myDataTable.Columns.Add(dataColumn)
        myDataSet.Tables.Add(myDataTable)
        Dim r As DataRow
        ' The loop runs from 0 to 40, giving exactly the forty-one rows indexed below. Inserting
        ' an entry means raising this bound and shifting every later index by one, otherwise
        ' Rows(41) is out of range.
        For i As Integer = 0 To 40
            r = myDataTable.NewRow
            myDataTable.Rows.Add(r)
        Next
        ' Entries are in alphabetical order, with related items grouped by a shared prefix such as
        ' FAMILIARITA' PER or OCCUPAZIONE:. A list showing rows in table order therefore reads
        ' sorted.
        myDataTable.Rows(0).Item(0) = "CONDIZIONI ABITATIVE NON IGIENICHE"
        myDataTable.Rows(1).Item(0) = "FAMILIARITA' PER DEPRESSIONE"
        myDataTable.Rows(2).Item(0) = "FAMILIARITA' PER DIABETE"
        myDataTable.Rows(3).Item(0) = "FAMILIARITA' PER DISLIPIDEMIA MISTA"
        myDataTable.Rows(4).Item(0) = "FAMILIARITA' PER IPERCOLESTEROLEMIA"
        myDataTable.Rows(5).Item(0) = "FAMILIARITA' PER IPERTENSIONE"
        myDataTable.Rows(6).Item(0) = "FAMILIARITA' PER NEOPLASIE AL COLON-RETTO"
        myDataTable.Rows(7).Item(0) = "FAMILIARITA' PER NEOPLASIE MAMMARIE MAL."
        myDataTable.Rows(8).Item(0) = "FAMILIARITA' PER OBESITA'"
        myDataTable.Rows(9).Item(0) = "FAMILIARITA' PER PAT.CARDIOVASCOLARI"
        myDataTable.Rows(10).Item(0) = "FAMILIARITA' PER TBC"
        ' The four smoking entries, at indices 11 to 14, differ only in the daily count (10, 20,
        ' 30 or 40). They are separate text rows, not a number.
        myDataTable.Rows(11).Item(0) = "FUMA 10 SIG. AL GIORNO"
        myDataTable.Rows(12).Item(0) = "FUMA 20 SIG. AL GIORNO"
        myDataTable.Rows(13).Item(0) = "FUMA 30 SIG. AL GIORNO"
        myDataTable.Rows(14).Item(0) = "FUMA 40 SIG. AL GIORNO"
        myDataTable.Rows(15).Item(0) = "GENITORE PORTATORE DI BETA TALASSEMIA"
        myDataTable.Rows(16).Item(0) = "LAVORO A RISCHIO PER PAT.OSTEOARTICOLARI"
        myDataTable.Rows(17).Item(0) = "LAVORO A RISCHIO PER PATOL. INFETTIVE"
        myDataTable.Rows(18).Item(0) = "LAVORO A RISCHIO PER PATOL. ORL"
        myDataTable.Rows(19).Item(0) = "LAVORO A RISCHIO PER PATOL. RESPIRATORIE"
        myDataTable.Rows(20).Item(0) = "LAVORO A RISCHIO PER PATOL. TUMORALI"
        myDataTable.Rows(21).Item(0) = "LAVORO FISICAMENTE GRAVOSO"
        ' The menstrual and birth entries sit between the work and occupation groups only because
        ' of the alphabetical ordering.
        myDataTable.Rows(22).Item(0) = "MENARCA PRECOCE"
        myDataTable.Rows(23).Item(0) = "MENOPAUSA FISIOLOGICA"
        myDataTable.Rows(24).Item(0) = "MENOPAUSA PRECOCE"
        myDataTable.Rows(25).Item(0) = "NASCITA A TERMINE DA PARTO DISTOCICO"
        myDataTable.Rows(26).Item(0) = "NASCITA PRETERMINE"
        ' The occupation entries take indices 27 to 36, ten rows that all begin with OCCUPAZIONE:.
        myDataTable.Rows(27).Item(0) = "OCCUPAZIONE: ARTIGIANO"
        myDataTable.Rows(28).Item(0) = "OCCUPAZIONE: CASALINGA"
        myDataTable.Rows(29).Item(0) = "OCCUPAZIONE: COMMERCIANTE"
        myDataTable.Rows(30).Item(0) = "OCCUPAZIONE: DISOCCUPATO"
        myDataTable.Rows(31).Item(0) = "OCCUPAZIONE: IMPIEGATO"
        myDataTable.Rows(32).Item(0) = "OCCUPAZIONE: INSEGNANTE"
        myDataTable.Rows(33).Item(0) = "OCCUPAZIONE: LIBERA PROFESSIONE"
        myDataTable.Rows(34).Item(0) = "OCCUPAZIONE: OPERAIO"
        myDataTable.Rows(35).Item(0) = "OCCUPAZIONE: RELIGIOSO"
        myDataTable.Rows(36).Item(0) = "OCCUPAZIONE: SALTUARIA"
        ' The four schooling levels take the last indices, 37 to 40, so 40 is the highest index
        ' the loop must create.
        myDataTable.Rows(37).Item(0) = "TITOLO DI STUDIO: ELEMENTARE"
        myDataTable.Rows(38).Item(0) = "TITOLO DI STUDIO: MEDIA INFERIORE"
        myDataTable.Rows(39).Item(0) = "TITOLO DI STUDIO: MEDIA SUPERIORE"
        myDataTable.Rows(40).Item(0) = "TITOLO DI STUDIO: UNIVERSITARIO"
    End Sub
End Class

''' <summary>
''' Builds a two-column lookup of justification reasons whose contents depend on the region code
''' passed in. The constructor adds descrizione, then codice, fills rows only for codes 12 and 15,
''' and attaches the table to myDataSet last.
''' </summary>
Public Class Tab_DRG
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Public Sub New(ByVal codice_regione As String)
        myDataSet = New DataSet("tab_cuf")
        myDataTable = New DataTable("tab_cuf")
        ''descrizione
        myDataTable.Columns.Add("descrizione", GetType(System.String))
        ''codice
        myDataTable.Columns.Add("codice", GetType(System.String))

        ' Rows are added as object arrays, so each array lists the description first and the code
        ' second, matching the column order above. Region 12 uses the codes B to F, and region 15
        ' uses AA000001 to AA000005.
        Select Case codice_regione
            Case "12"
                myDataTable.Rows.Add(New Object() {"Documentata intolleranza ai farmaci di cui è scaduta la copertura brevettuale appartenenti alla stessa categoria terapeutica omogenea.", "B"})
                myDataTable.Rows.Add(New Object() {"Documentata allergia e /o interazioni con terapie concomitanti ai farmaci di cui è scaduta la copertura brevettuale appartenenti alla stessa categoria terapeutica omogenea.", "C"})
                myDataTable.Rows.Add(New Object() {"Documentata non risposta /inefficacia ai farmaci di cui è scaduta la copertura brevettuale appartenenti alla stessa categoria terapeutica omogenea.", "D"})
                myDataTable.Rows.Add(New Object() {"Particolari esigenze terapeutiche per pazienti a rischio.", "E"})
                myDataTable.Rows.Add(New Object() {"Pazienti in prosecuzione di terapia, in particolare ospedale-territorio.", "F"})
            Case "15" 'Campania
                myDataTable.Rows.Add(New Object() {"Documentata intolleranza ai farmaci di cui è scaduta la copertura brevettuale appartenenti alla stessa categoria terapeutica omogenea.", "AA000001"})
                myDataTable.Rows.Add(New Object() {"Documentata non risposta/inefficacia ai farmaci di cui è scaduta la copertura brevettuale appartenenti alla stessa categoria terapeutica omogenea.", "AA000002"})
                myDataTable.Rows.Add(New Object() {"Particolari esigenze terapeutiche per pazienti a rischio.", "AA000003"})
                myDataTable.Rows.Add(New Object() {"Pazienti in prosecuzione di terapia, in particolare ospedale-territorio.", "AA000004"})
                myDataTable.Rows.Add(New Object() {"Indicazioni registrate differenti tra farmaco a brevetto scaduto e specialità medicinale", "AA000005"})
            ' Any other value leaves the table with its two columns and no rows, so callers must
            ' handle an empty list.
            Case Else
        End Select

        ' The table joins myDataSet only here, after its rows exist, so both public fields refer
        ' to the same filled table.
        myDataSet.Tables.Add(myDataTable)
    End Sub
End Class

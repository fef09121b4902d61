''' <summary>
''' Defines a DataTable subclass that fills itself with five fixed reasons for hiding records. Each
''' reason has a code, a region code and a description, and all five rows share the region code 030.
''' Unlike the other lookups, the class is itself the table and has no DataSet wrapper.
''' </summary>
Public Class Tab_Motivi_Oscuramento
    Inherits DataTable
    Public Sub New()
        MyBase.New()
        TableName = "tab_motivi_oscuramento"

        'codice
        Dim dataColumn = New DataColumn("codice", GetType(String))
        Columns.Add(dataColumn)

        'codice_regione
        dataColumn = New DataColumn("codice_regione", GetType(String))
        Columns.Add(dataColumn)

        'descrizione
        dataColumn = New DataColumn("descrizione", GetType(String))
        Columns.Add(dataColumn)

        ' The codes advance in steps of 10, from 10 to 50.
        AddRow("10", "030", "Tossicodipendenza")
        AddRow("20", "030", "HIV")
        AddRow("30", "030", "Violenze subite")
        AddRow("40", "030", "Interruzione volontaria di gravidanza")
        AddRow("50", "030", "Oscuramento volontario del cittadino")

    End Sub
    ''' <summary>
    ''' Assigns values by column name, so AddRow keeps working if the column order in the
    ''' constructor changes. The names must still exist as columns.
    ''' </summary>
    Private Sub AddRow(ByVal codice As String, ByVal codice_regione As String, ByVal descrizione As String)
        Dim r As DataRow = NewRow
        r("codice") = codice
        r("codice_regione") = codice_regione
        r("descrizione") = descrizione
        Rows.Add(r)
    End Sub
End Class

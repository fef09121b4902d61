''' <summary>
''' Builds small fixed lookup tables of codes and descriptions in memory. Each constructor defines
''' string columns and fills the rows from literals, with no outside data source. Some classes keep
''' a DataTable inside a DataSet of the same name and expose both through public fields; the others
''' inherit DataTable, so the instance itself is the table. Several tables begin with a blank row.
''' Tab_Tipi_Farmaci alone offers a reverse lookup, cerca_codice, which depends on the column
''' positions and the row count its constructor sets up. Tab_Tipo_Accesso chooses its description
''' texts when it is built, from GB.obj_Titolare.isEmilia.
''' </summary>
Public Class Tab_Tipi_Farmaci
    ''' <summary>
    ''' Public fields set only by the constructor; myDataTable is also the single table held in
    ''' myDataSet, so both give access to the same rows.
    ''' </summary>
    Public myDataSet As DataSet
    Public myDataTable As DataTable

    ''' <summary>
    ''' Reverse lookup that scans rows 0 to 6, compares column 1 (descrizione) with the argument and
    ''' returns column 0 (codice) of the first match. For example, "farmaco generico" gives "G".
    ''' When no row matches, including for an empty string, it returns "". No return type is
    ''' declared, so the result is typed Object.
    ''' </summary>
    Public Function cerca_codice(ByVal descrizione As String)
        Dim c As Integer = 0
        Do
            If myDataTable.Rows(c).Item(1) = descrizione Then
                Return myDataTable.Rows(c).Item(0)
            End If
            c = c + 1
        Loop Until c = 7
        Return ""
    End Function
    ''' <summary>
    ''' Defines codice, descrizione and classe in that order; cerca_codice reads positions 0 and 1,
    ''' so reordering these columns changes what it compares and returns.
    ''' </summary>
    Sub New()
        myDataSet = New DataSet("tab_tipi_Farmaci")
        myDataTable = New DataTable("tab_tipi_Farmaci")

        Dim myDataColumn_codice As New DataColumn("codice", Type.GetType("System.String"))
        Dim myDataColumn_descrizione As New DataColumn("descrizione", Type.GetType("System.String"))
        Dim myDataColumn_classe As New DataColumn("classe", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_codice)
        myDataTable.Columns.Add(myDataColumn_descrizione)
        myDataTable.Columns.Add(myDataColumn_classe)

        myDataSet.Tables.Add(myDataTable)

        Dim newRow As DataRow
        Dim i As Integer
        ' Creates seven blank rows first so that the assignments below can address them by index 0
        ' to 6.
        For i = 0 To 6
            newRow = myDataTable.NewRow()
            myDataTable.Rows.Add(newRow)
        Next i

        ' Column 2 groups the codes: E, D, G and F carry "F", while P, S and X carry "P".
        myDataTable.Rows(0).Item(0) = "E"
        myDataTable.Rows(0).Item(1) = "farmaco etico"
        myDataTable.Rows(0).Item(2) = "F"
        myDataTable.Rows(1).Item(0) = "D"
        myDataTable.Rows(1).Item(1) = "farmaco da banco"
        myDataTable.Rows(1).Item(2) = "F"
        myDataTable.Rows(2).Item(0) = "G"
        myDataTable.Rows(2).Item(1) = "farmaco generico"
        myDataTable.Rows(2).Item(2) = "F"
        myDataTable.Rows(3).Item(0) = "F"
        myDataTable.Rows(3).Item(1) = "ospedaliero esitabile"
        myDataTable.Rows(3).Item(2) = "F"
        myDataTable.Rows(4).Item(0) = "P"
        myDataTable.Rows(4).Item(1) = "parafarmaco uso umano"
        myDataTable.Rows(4).Item(2) = "P"
        myDataTable.Rows(5).Item(0) = "S"
        myDataTable.Rows(5).Item(1) = "parafarmaco sanitario"
        myDataTable.Rows(5).Item(2) = "P"
        myDataTable.Rows(6).Item(0) = "X"
        myDataTable.Rows(6).Item(1) = "dispositivo medico"
        myDataTable.Rows(6).Item(2) = "P"
    End Sub
End Class

''' <summary>
''' Prescription months 0 to 12 kept in a class that is itself the DataTable, with no DataSet around
''' it.
''' </summary>
Public Class Tab_Mesi_Prescrizione
    Inherits DataTable
    ''' <summary>
    ''' Shared column names that the constructor reads. Reassigning them renames the columns of
    ''' tables built afterwards, not of tables that already exist.
    ''' </summary>
    Public Shared valueField As String = "valore"
    Public Shared descriptionField As String = "descrizione"
    Public Sub New()
        MyBase.New()
        Me.TableName = "tab_mesi_prescrizione"
        Dim myDataColumn_codice As New DataColumn(valueField, Type.GetType("System.String"))
        Me.Columns.Add(myDataColumn_codice)
        Dim myDataColumn_descrizione As New DataColumn(descriptionField, Type.GetType("System.String"))
        Me.Columns.Add(myDataColumn_descrizione)
        ' Each String array fills the columns by position, value first and description second.
        ' Value "0" has an empty description, which gives a blank first choice. Values stay
        ' strings, so sorting them as text puts "10" before "2".
        Me.Rows.Add(New String() {"0", ""})
        Me.Rows.Add(New String() {"1", "1 mese"})
        Me.Rows.Add(New String() {"2", "2 mesi"})
        Me.Rows.Add(New String() {"3", "3 mesi"})
        Me.Rows.Add(New String() {"4", "4 mesi"})
        Me.Rows.Add(New String() {"5", "5 mesi"})
        Me.Rows.Add(New String() {"6", "6 mesi"})
        Me.Rows.Add(New String() {"7", "7 mesi"})
        Me.Rows.Add(New String() {"8", "8 mesi"})
        Me.Rows.Add(New String() {"9", "9 mesi"})
        Me.Rows.Add(New String() {"10", "10 mesi"})
        Me.Rows.Add(New String() {"11", "11 mesi"})
        Me.Rows.Add(New String() {"12", "12 mesi"})

    End Sub
End Class

''' <summary>
''' Access-type table inheriting DataTable; its description text depends on a flag that is read
''' once, at construction.
''' </summary>
Public Class Tab_Tipo_Accesso
    Inherits DataTable
    ''' <summary>
    ''' These Shared names equal the literals used below, but the constructor does not read them, so
    ''' changing them does not rename the columns.
    ''' </summary>
    Public Shared valueField As String = "codice"
    Public Shared descriptionField As String = "descrizione"
    Public Sub New()
        MyBase.New()
        Me.TableName = "tab_tipo_accesso"
        Dim myDataColumn_codice As New DataColumn("codice", Type.GetType("System.String"))
        Me.Columns.Add(myDataColumn_codice)
        Dim myDataColumn_descrizione As New DataColumn("descrizione", Type.GetType("System.String"))
        Me.Columns.Add(myDataColumn_descrizione)
        ' Both branches produce the same codes, blank, "P" and "S", in the same order, and only
        ' the descriptions differ. Code lookups therefore behave the same either way. The flag is
        ' read only here, so a later change to it leaves an existing table as it was.
        If GB.obj_Titolare.isEmilia Then
            Me.Rows.Add(New String() {"", ""})
            Me.Rows.Add(New String() {"P", "Primo accesso (1)"})
            Me.Rows.Add(New String() {"S", "Accesso successivo (0)"})
        Else
            Me.Rows.Add(New String() {"", ""})
            Me.Rows.Add(New String() {"P", "Prima visita"})
            Me.Rows.Add(New String() {"S", "Successive"})
        End If
    End Sub
End Class

''' <summary>
''' Exemption types as tipo/descrizione pairs, reached through myDataTable or as the only table of
''' myDataSet.
''' </summary>
Public Class Tab_Tipo_Esenzioni
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Sub New()
        myDataSet = New DataSet("tab_tipo_esenzioni")
        myDataTable = New DataTable("tab_tipo_esenzioni")
        Dim myDataColumn_tipo As New DataColumn("tipo", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_tipo)
        Dim myDataColumn_descrizione As New DataColumn("descrizione", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_descrizione)
        myDataSet.Tables.Add(myDataTable)

        Dim newRow As DataRow
        Dim i As Integer
        ' Four blank rows are created up front and then filled by index 0 to 3; this table has no
        ' empty first row.
        For i = 0 To 3
            newRow = myDataTable.NewRow()
            myDataTable.Rows.Add(newRow)
        Next i
        myDataTable.Rows(0).Item(0) = "IN"
        myDataTable.Rows(0).Item(1) = "Invalidità"
        myDataTable.Rows(1).Item(0) = "PA"
        myDataTable.Rows(1).Item(1) = "Patologia"
        myDataTable.Rows(2).Item(0) = "RA"
        myDataTable.Rows(2).Item(1) = "Malattia Rara"
        myDataTable.Rows(3).Item(0) = "RE"
        myDataTable.Rows(3).Item(1) = "Reddito"
    End Sub
End Class
''' <summary>
''' Same structure as the exemption table: four service types with two-letter codes and no blank
''' row.
''' </summary>
Public Class Tab_Tipo_Prestazioni
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Sub New()
        myDataSet = New DataSet("tab_tipo_prestazioni")
        myDataTable = New DataTable("tab_tipo_prestazioni")
        Dim myDataColumn_tipo As New DataColumn("tipo", Type.GetType("System.String"))
        Dim myDataColumn_descrizione As New DataColumn("descrizione", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_tipo)
        myDataTable.Columns.Add(myDataColumn_descrizione)
        myDataSet.Tables.Add(myDataTable)

        Dim newRow As DataRow
        Dim i As Integer
        For i = 0 To 3
            newRow = myDataTable.NewRow()
            myDataTable.Rows.Add(newRow)
        Next i
        myDataTable.Rows(0).Item(0) = "LA"
        myDataTable.Rows(0).Item(1) = "Esami di Laboratorio"
        myDataTable.Rows(1).Item(0) = "ST"
        myDataTable.Rows(1).Item(1) = "Esami Strumentali"
        myDataTable.Rows(2).Item(0) = "VS"
        myDataTable.Rows(2).Item(1) = "Visite Specialistiche"
        myDataTable.Rows(3).Item(0) = "TE"
        myDataTable.Rows(3).Item(1) = "Terapie e Altre Prestazioni"
    End Sub
End Class
''' <summary>
''' Report types. Row 0 is blank, and rows 1 to 10 carry the two-digit codes 01 to 05 and 08 to 12,
''' so a row index does not equal its code.
''' </summary>
Public Class Tab_Tipo_Referto_SISS
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Sub New()
        myDataSet = New DataSet("tab_tipo_referto")
        myDataTable = New DataTable("tab_tipo_referto")
        Dim myDataColumn_codice As New DataColumn("codice", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_codice)
        Dim myDataColumn_descrizione As New DataColumn("descrizione", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_descrizione)
        myDataSet.Tables.Add(myDataTable)

        Dim newRow As DataRow
        Dim i As Integer
        ' Eleven rows, 0 to 10, must exist before the indexed assignments below, or Rows(n) would
        ' be out of range.
        For i = 0 To 10
            newRow = myDataTable.NewRow()
            myDataTable.Rows.Add(newRow)
        Next i
        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(0).Item(1) = ""
        myDataTable.Rows(1).Item(0) = "01"
        ' This description keeps a trailing space, so an exact text comparison against it must
        ' include that space.
        myDataTable.Rows(1).Item(1) = "AMBULATORIO "
        myDataTable.Rows(2).Item(0) = "02"
        myDataTable.Rows(2).Item(1) = "LABORATORIO"
        myDataTable.Rows(3).Item(0) = "03"
        myDataTable.Rows(3).Item(1) = "RADIOLOGIA"
        myDataTable.Rows(4).Item(0) = "04"
        myDataTable.Rows(4).Item(1) = "PRONTO SOCCORSO"
        myDataTable.Rows(5).Item(0) = "05"
        myDataTable.Rows(5).Item(1) = "RICOVERO"
        myDataTable.Rows(6).Item(0) = "08"
        myDataTable.Rows(6).Item(1) = "EVALUATION NOTE"
        myDataTable.Rows(7).Item(0) = "09"
        myDataTable.Rows(7).Item(1) = "PATIENT SUMMARY"
        myDataTable.Rows(8).Item(0) = "10"
        myDataTable.Rows(8).Item(1) = "SCHEDA DI PATOLOGIA"
        myDataTable.Rows(9).Item(0) = "11"
        myDataTable.Rows(9).Item(1) = "VERBALE DI CONTATTO TELEFONICO"
        myDataTable.Rows(10).Item(0) = "12"
        myDataTable.Rows(10).Item(1) = "ESITO TELECONSULTO"
    End Sub
End Class

''' <summary>
''' Prescription types with a long and a short description; descrizione_breve repeats the code as
''' its prefix.
''' </summary>
Public Class Tab_Tipo_Ricetta
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Sub New()
        myDataSet = New DataSet("tab_tipo_ricetta")
        myDataTable = New DataTable("tab_tipo_ricetta")
        Dim myDataColumn_tipo As New DataColumn("tipo", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_tipo)
        Dim myDataColumn_descrizione As New DataColumn("descrizione", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_descrizione)
        Dim myDataColumn_descrizione_breve As New DataColumn("descrizione_breve", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_descrizione_breve)
        ' Rows are added after the table joins the DataSet, directly from string arrays in the
        ' column order tipo, descrizione, descrizione_breve.
        myDataSet.Tables.Add(myDataTable)

        ' Blank first row, with empty values in all three columns.
        myDataTable.Rows.Add(New String() {"", "", ""})
        myDataTable.Rows.Add(New String() {"EE", "Prescrizioni ad assicurati da istituzioni Extraeuropee", "EE - Assicurati extra-europei in temporaneo soggiorno"})
        myDataTable.Rows.Add(New String() {"UE", "Prescrizioni ad assicurati da istituzioni Europee, SAN e Svizzera", "UE - Assicurati europei in temporaneo soggiorno"})
        myDataTable.Rows.Add(New String() {"NA", "Prescrizione in seguito a visita Ambulatoriale ad assisititi SASN Italiani", "NA - Assistiti SASN con visita ambulatoriale"})
        myDataTable.Rows.Add(New String() {"ND", "Prescrizione in seguito a visita domiciliare ad assisititi SASN Italiani", "ND - Assistiti SASN con visita domiciliare"})
        myDataTable.Rows.Add(New String() {"NE", "Prescrizioni ad assistiti SASN Europei", "NE - Assistiti di istituzioni europee"})
        myDataTable.Rows.Add(New String() {"NX", "Prescrizioni ad assistiti SASN Extraeuropei", "NX - Assistiti SASN extraeuropei"})
        myDataTable.Rows.Add(New String() {"ST", "Prescrizioni a stranieri temporaneamente residenti in Italia", "ST - Stranieri in temporaneo soggiorno"})
    End Sub
End Class

''' <summary>
''' Transplant and implant sites. Unlike the other tables, the description column (sede) comes
''' before the code column.
''' </summary>
Public Class Tab_Trapianti
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Sub New()
        myDataSet = New DataSet("tab_trapianti")
        myDataTable = New DataTable("tab_trapianti")
        Dim myDataColumn_sede As New DataColumn("sede", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_sede)
        Dim myDataColumn_codice As New DataColumn("codice", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_codice)
        myDataSet.Tables.Add(myDataTable)

        Dim newRow As DataRow
        Dim i As Integer
        ' Creates 32 rows, 0 to 31, matching the highest index assigned below.
        For i = 0 To 31
            newRow = myDataTable.NewRow()
            myDataTable.Rows.Add(newRow)
        Next i
        ' Row 0 stays blank. The codes then run from 00 to 39 with gaps (08, 17, 18, 30 and 34 to
        ' 38 are absent), so a code is not its row index; for example, row 17 holds "19".
        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(0).Item(1) = ""
        myDataTable.Rows(1).Item(0) = "Organo o tessuto non specificato"
        myDataTable.Rows(1).Item(1) = "00"
        myDataTable.Rows(2).Item(0) = "Cuore (esclusa sostituzione di valvola cardiaca)"
        myDataTable.Rows(2).Item(1) = "01"
        myDataTable.Rows(3).Item(0) = "Rene"
        myDataTable.Rows(3).Item(1) = "02"
        myDataTable.Rows(4).Item(0) = "Polmone"
        myDataTable.Rows(4).Item(1) = "03"
        myDataTable.Rows(5).Item(0) = "Fegato"
        myDataTable.Rows(5).Item(1) = "04"
        myDataTable.Rows(6).Item(0) = "Pelle"
        myDataTable.Rows(6).Item(1) = "05"
        myDataTable.Rows(7).Item(0) = "Ossa"
        myDataTable.Rows(7).Item(1) = "06"
        myDataTable.Rows(8).Item(0) = "Cornea"
        myDataTable.Rows(8).Item(1) = "07"
        myDataTable.Rows(9).Item(0) = "Altro organo (midollo, intestino o pancreas)"
        myDataTable.Rows(9).Item(1) = "09"
        myDataTable.Rows(10).Item(0) = "Impianto e innesto cardiaco e vascolare non specificato"
        myDataTable.Rows(10).Item(1) = "10"
        myDataTable.Rows(11).Item(0) = "Pacemaker cardiaco"
        myDataTable.Rows(11).Item(1) = "11"
        myDataTable.Rows(12).Item(0) = "Bypass aortocoronarico"
        myDataTable.Rows(12).Item(1) = "12"
        myDataTable.Rows(13).Item(0) = "Valvola cardiaca (Prosthetic)"
        myDataTable.Rows(13).Item(1) = "13"
        myDataTable.Rows(14).Item(0) = "Valvola cardiaca (Xenogenic)"
        myDataTable.Rows(14).Item(1) = "14"
        myDataTable.Rows(15).Item(0) = "Altra sostituzione di valvola cardiaca"
        myDataTable.Rows(15).Item(1) = "15"
        myDataTable.Rows(16).Item(0) = "Impianto e innesto di angioplastica coronarica (protesi di Arteria Coronaria, stato conseguente ad angioplastica coronarica NOS)"
        myDataTable.Rows(16).Item(1) = "16"
        myDataTable.Rows(17).Item(0) = "Altro impianto e innesto cardiaco e vascolare (protesi intavascolare NEC, stato conseguente ad angioplastica periferica NOS)"
        myDataTable.Rows(17).Item(1) = "19"
        myDataTable.Rows(18).Item(0) = "Impianti funzionali non specificati"
        myDataTable.Rows(18).Item(1) = "20"
        myDataTable.Rows(19).Item(0) = "Impianti urogenitali"
        myDataTable.Rows(19).Item(1) = "21"
        myDataTable.Rows(20).Item(0) = "Lenti intraoculari (pseudofachia)"
        myDataTable.Rows(20).Item(1) = "22"
        myDataTable.Rows(21).Item(0) = "Impianti otologici e audiologici (apparecchi acustici a conduzione ossea, impianto cocleare, stent per tube di Eustachio, tubo per miringotomia, sostituzione Staffa)"
        myDataTable.Rows(21).Item(1) = "23"
        myDataTable.Rows(22).Item(0) = "Laringe artificiale"
        myDataTable.Rows(22).Item(1) = "24"
        myDataTable.Rows(23).Item(0) = "Impianti endocrini (pompa insulinica)"
        myDataTable.Rows(23).Item(1) = "25"
        myDataTable.Rows(24).Item(0) = "Impianti mandibolari e alle radici dentarie"
        myDataTable.Rows(24).Item(1) = "26"
        myDataTable.Rows(25).Item(0) = "Impianti ortopedici articolazioni (sostituzione di articolazione delle dita, sostituzione parziale o totale dell'articolazione dell'anca)"
        myDataTable.Rows(25).Item(1) = "27"
        myDataTable.Rows(26).Item(0) = "Altri impianti di ossa e tendini (protesi cranio-facciale)"
        myDataTable.Rows(26).Item(1) = "28"
        myDataTable.Rows(27).Item(0) = "Altri impianti funzionali specificati"
        myDataTable.Rows(27).Item(1) = "29"
        myDataTable.Rows(28).Item(0) = "Presenza di dispositivo per drenaggio di liquido cerebrospinale (CSF shunt)"
        myDataTable.Rows(28).Item(1) = "31"
        myDataTable.Rows(29).Item(0) = "Anastomosi o derivazione intestinale"
        myDataTable.Rows(29).Item(1) = "32"
        myDataTable.Rows(30).Item(0) = "Artrodesi"
        myDataTable.Rows(30).Item(1) = "33"
        myDataTable.Rows(31).Item(0) = "Altri stati postchirurgici specificati"
        myDataTable.Rows(31).Item(1) = "39"
    End Sub
End Class

''' <summary>
''' Transfusion history choices in a single column named descrizione. There is no separate code
''' column, so the text itself is the value.
''' </summary>
Public Class Tab_Trasfuso
    Public myDataSet As DataSet
    Public myDataTable As DataTable
    Sub New()
        myDataSet = New DataSet("tab_trasfuso")
        myDataTable = New DataTable("tab_trasfuso")
        Dim myDataColumn_pulsanti As New DataColumn("descrizione", Type.GetType("System.String"))
        myDataTable.Columns.Add(myDataColumn_pulsanti)
        myDataSet.Tables.Add(myDataTable)

        Dim newRow As DataRow
        Dim i As Integer
        For i = 0 To 3
            newRow = myDataTable.NewRow()
            myDataTable.Rows.Add(newRow)
        Next i
        ' Row 0 is an empty string, which leaves a blank first option before the three answers.
        myDataTable.Rows(0).Item(0) = ""
        myDataTable.Rows(1).Item(0) = "Mai"
        myDataTable.Rows(2).Item(0) = "Una o più volte"
        myDataTable.Rows(3).Item(0) = "Non noto"
    End Sub
End Class

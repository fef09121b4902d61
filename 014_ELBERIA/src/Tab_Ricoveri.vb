''' <summary>
''' Gathers five admission-related code lists into one private DataSet and exposes them through
''' read-only properties; each list is a codice/descrizione string table. The constructor builds the
''' tables one after another with a single local variable, fills each table's rows and adds it to
''' the DataSet under one of the name constants. Each property looks its table up by the same
''' constant, so a constant and the name given at construction must match. The properties return the
''' live tables held by this instance, so any change a caller makes shows up in later reads.
''' </summary>
Public Class Tab_Ricoveri
    ''' <summary>
    ''' Private, so the tables can be reached only through the five properties.
    ''' </summary>
    Private myDataSet As DataSet
    Const dataset_name As String = "ricoveri"
    Const table_TipoRicovero As String = "tipi_ricovero"
    Const table_MotivoRicovero As String = "motivi_ricovero"
    Const table_TipoAmmissione As String = "tipi_ammissione"
    Const table_ProvenienzaPaziente As String = "provenienze_paziente"
    Const table_ModalitaDimissione As String = "modalita_dimissione"

    ''' <summary>
    ''' Each property looks the table up by name on every call; nothing is cached.
    ''' </summary>
    Public ReadOnly Property tabTipiRicovero As DataTable
        Get
            ' Lookup by table name; for an unknown name the DataTableCollection indexer returns
            ' Nothing rather than throwing.
            Return myDataSet.Tables(table_TipoRicovero)
        End Get
    End Property
    Public ReadOnly Property tabMotiviRicovero As DataTable
        Get
            Return myDataSet.Tables(table_MotivoRicovero)
        End Get
    End Property
    Public ReadOnly Property tabTipiAmmissione As DataTable
        Get
            Return myDataSet.Tables(table_TipoAmmissione)
        End Get
    End Property
    Public ReadOnly Property tabProvenienzaPaziente As DataTable
        Get
            Return myDataSet.Tables(table_ProvenienzaPaziente)
        End Get
    End Property
    Public ReadOnly Property tabModalitaDimissioni As DataTable
        Get
            Return myDataSet.Tables(table_ModalitaDimissione)
        End Get
    End Property

    Sub New()
        myDataSet = New DataSet(dataset_name)
        ' Reused for each table. A fresh DataTable is assigned before every section, so no rows or
        ' columns carry over from one list to the next.
        Dim myDataTable As DataTable = Nothing

        ' tipo ricovero
        myDataTable = New DataTable(table_TipoRicovero)
        With myDataTable.Columns
            .Add(New DataColumn("codice", GetType(String)))
            .Add(New DataColumn("descrizione", GetType(String)))
        End With
        With myDataTable.Rows
            ' The first three lists open with an empty-code row; this one carries a prompt text
            ' instead of an empty description.
            .Add(New String() {"", "selezionare il tipo di ricovero..."})
            .Add(New String() {"1", "RICOVERO OSPEDALIERO ORDINARIO"})
            .Add(New String() {"2", "RICOVERO OSPEDALIERO IN REGIME DI DAY HOSPITAL"})
            .Add(New String() {"3", "RICOVERO OSPEDALIERO URGENTE"})
            .Add(New String() {"4", "RICOVERO IN DAY SURGERY"})
        End With
        ' The table is added only after its rows are filled, and each later table follows the same
        ' pattern.
        myDataSet.Tables.Add(myDataTable)

        ' motivazione ricovero
        myDataTable = New DataTable(table_MotivoRicovero)
        With myDataTable.Columns
            .Add(New DataColumn("codice", GetType(String)))
            .Add(New DataColumn("descrizione", GetType(String)))
        End With
        With myDataTable.Rows
            .Add(New String() {"", ""})
            .Add(New String() {"1", "ricovero diurno diagnostico (ivi compreso il follow up)"})
            .Add(New String() {"2", "ricovero diurno chirurgico (day surgery)"})
            .Add(New String() {"3", "ricovero diurno terapeutico"})
            .Add(New String() {"4", "ricovero diurno riabilitativo"})
        End With
        myDataSet.Tables.Add(myDataTable)

        ' tipo ammissione
        myDataTable = New DataTable(table_TipoAmmissione)
        With myDataTable.Columns
            .Add(New DataColumn("codice", GetType(String)))
            .Add(New DataColumn("descrizione", GetType(String)))
        End With
        With myDataTable.Rows
            .Add(New String() {"", ""})
            .Add(New String() {"1", "ricovero programmato"})
            .Add(New String() {"2", "ricovero d’urgenza"})
            .Add(New String() {"3", "ricovero per trattamento sanitario obbligatorio (TSO)"})
            .Add(New String() {"4", "ricovero programmato con preospedalizzazione"})
            .Add(New String() {"5", "Ricovero d’urgenza da OBI"})
            .Add(New String() {"6", "Parto non urgente"})
            .Add(New String() {"7", "TSO in corso di ricovero"})
        End With
        myDataSet.Tables.Add(myDataTable)

        ' Provenienza del paziente
        myDataTable = New DataTable(table_ProvenienzaPaziente)
        With myDataTable.Columns
            .Add(New DataColumn("codice", GetType(String)))
            .Add(New DataColumn("descrizione", GetType(String)))
        End With
        With myDataTable.Rows
            ' No blank row here or in the dismissal list, so row 0 is a real code. Codes skip 9
            ' and jump to 99, so they are not a contiguous range.
            .Add(New String() {"1", "Ricorso diretto"})
            .Add(New String() {"2", "Medico di base"})
            .Add(New String() {"3", "Programmato da stesso istituto"})
            .Add(New String() {"4", "Trasferito da istituto pubblico"})
            .Add(New String() {"5", "Trasferito da istituto privato Accreditato"})
            .Add(New String() {"6", "Trasferito da istituto privato non Accreditato"})
            .Add(New String() {"7", "Trasferito da altro tipo attività di ricovero (acuti, riabilitazione, lungodegenza) o da altro regime di ricovero nello stesso presidio"})
            .Add(New String() {"8", "Altra assistenza (ADI, Hospice, etc.)"})
            .Add(New String() {"10", "Paziente inviato dal Centro Salute Mentale"})
            .Add(New String() {"11", "Paziente che accede all’istituto di cura senza proposta di ricovero formulata da un medico e non proveniente da Pronto Soccorso"})
            .Add(New String() {"12", "Ricovero al momento della nascita"})
            .Add(New String() {"13", "Carcere"})
            .Add(New String() {"14", "Paziente inviato alla struttura privata da uno specialista pubblico"})
            .Add(New String() {"99", "Altro"})
        End With
        myDataSet.Tables.Add(myDataTable)

        ' Modalita Dimissione
        myDataTable = New DataTable(table_ModalitaDimissione)
        With myDataTable.Columns
            .Add(New DataColumn("codice", GetType(String)))
            .Add(New DataColumn("descrizione", GetType(String)))
        End With
        With myDataTable.Rows
            ' Codes skip 4 and include the letters A and B, so they cannot be treated as numbers.
            .Add(New String() {"1", "Deceduto"})
            .Add(New String() {"2", "Ordinaria a domicilio"})
            .Add(New String() {"3", "Protetta c/o strutture extra spedaliere"})
            .Add(New String() {"5", "Volontaria"})
            .Add(New String() {"6", "Trasferimento ad istituto per acuti"})
            .Add(New String() {"7", "Trasferimento ad altro regime di ricovero o ad altro tipo di attività di ricovero (acuti, riabilitazione, lungodegenza) nell'ambito dello stesso presidio"})
            .Add(New String() {"8", "Trasferimento ad istituto riabilitazione"})
            .Add(New String() {"9", "Protetta con attivazione A.D.I."})
            .Add(New String() {"A", "Episodio di allontanamento"})
            .Add(New String() {"B", "Deceduto per suicidio avvenuto in ospedale"})
        End With
        myDataSet.Tables.Add(myDataTable)

    End Sub
End Class

''' <summary>
''' Supplies a table of ASL entries, each with a six-digit code, a name, a province abbreviation, a
''' region code and an S/N validity flag, exposed through the public myDataSet and myDataTable
''' fields. The constructor first tries to load tab_asl.xml from the setup directory. Only if that
''' throws does it build the table from the rows written in the code, and it then saves them to that
''' file so later runs read the file instead. It then calls filtra once, which may replace both
''' public fields with new objects that hold only the selected rows. CercaNome and CercaProvincia
''' search whatever table is current after that filtering, so a code that the region or validity
''' filter removed returns an empty string.
''' </summary>
Public Class Tab_ASL
    ' -----------------------------------------------------------------------------------------------------------------
    ' ------------- Provides structures to operate with the ASL table
    ' ------------- In italy, th region is the first geographic division, followed by provinces
    ' -----------------------------------------------------------------------------------------------------------------
    Public myDataSet As New DataSet("tab_regioni")
    ''' <summary>
    ''' Starts empty. It gets its columns only on the fallback path. Otherwise it is replaced by the
    ''' first table read from the file, and filtra may later replace it with a filtered copy, so do
    ''' not keep references to it taken during construction.
    ''' </summary>
    Public myDataTable As New DataTable("tab_regioni")


    ''' <summary>
    ''' Only oGB.SetupDirectory is read from oGB. The default "tutte" means no region filter, and
    ''' solo_valide = False keeps the 'N' rows as well. The selection is applied once here and
    ''' cannot be undone on this instance, so a different region or validity choice needs a new
    ''' Tab_ASL.
    ''' </summary>
    Public Sub New(ByRef oGB As Data_Global, Optional ByVal cod_regione As String = "tutte", Optional ByVal solo_valide As Boolean = False)

        ' tries reading the file containing the table
        Try
            ' TrimEnd("\") removes any trailing backslash before one is added, so "setup\" and
            ' "setup" both give "setup\tab_asl.xml". When this read succeeds, the table comes
            ' entirely from the file and the rows listed in the Catch block are ignored. Editing
            ' that list therefore has no effect until the file is missing or unreadable.
            myDataSet.ReadXml(oGB.SetupDirectory.TrimEnd("\") & "\tab_asl.xml")
            ' If the file parses but holds no table, this indexing throws as well, which also
            ' sends control to the fallback that rebuilds and rewrites the file.
            myDataTable = myDataSet.Tables(0)
        Catch ex As Exception
            ' Lettura impossibile probabilmente il file non esiste
            ' procede quindi a costruire manualmente la tabella e 
            ' a scriverla nel file da utilizzare in futuro

            ' Costruisce la struttura della tabella
            Dim myCol1 As New DataColumn("codice", GetType(String))
            ' The columns are added in this order because AddRow writes values by position 0 to 4.
            ' Changing the order here would silently swap fields in every row, and the order also
            ' sets the element order in the XML file written below.
            myDataTable.Columns.Add(myCol1)
            Dim myCol2 As New DataColumn("nome", GetType(String))
            myDataTable.Columns.Add(myCol2)
            Dim myCol3 As New DataColumn("provincia", GetType(String))
            myDataTable.Columns.Add(myCol3)
            Dim myCol4 As New DataColumn("regione", GetType(String))
            myDataTable.Columns.Add(myCol4)
            Dim myCol5 As New DataColumn("valida", GetType(String))
            myDataTable.Columns.Add(myCol5)

            ' Aggiunge le righe alla tabella

            ' version 9.0 ASL regioni
            ' 6/08/07 versione 9.0 revisionate le asl piemontesi 
            'le = 14/07/07
            ' 011 PIEMONTE
            AddRow("010101", "ASL TORINO I", "TO", "01", "N")
            ' The old Piemonte rows all carry 'N', so with solo_valide = True region "01" returns
            ' only the 13 newer 'S' rows plus the blank row.
            AddRow("010102", "ASL TORINO II", "TO", "01", "N")
            AddRow("010103", "ASL TORINO III", "TO", "01", "N")
            AddRow("010104", "ASL TORINO IV", "TO", "01", "N")
            AddRow("010105", "ASL COLLEGNO", "TO", "01", "N")
            AddRow("010106", "ASL CIRIE'", "TO", "01", "N")
            AddRow("010107", "ASL CHIVASSO", "TO", "01", "N")
            AddRow("010108", "ASL CHIERI", "TO", "01", "N")
            AddRow("010109", "ASL IVREA", "TO", "01", "N")
            AddRow("010110", "ASL PINEROLO", "TO", "01", "N")
            AddRow("010111", "ASL VERCELLI", "VC", "01", "N")
            AddRow("010112", "ASL BIELLA", "BI", "01", "N")
            AddRow("010113", "ASL NOVARA", "NO", "01", "N")
            AddRow("010114", "ASL OMEGNA", "VB", "01", "N")
            AddRow("010115", "ASL CUNEO", "CN", "01", "N")
            AddRow("010116", "ASL MONDOVI'", "CN", "01", "N")
            AddRow("010117", "ASL SAVIGLIANO", "CN", "01", "N")
            AddRow("010118", "ASL ALBA", "CN", "01", "N")
            AddRow("010119", "ASL ASTI", "AT", "01", "N")
            AddRow("010120", "ASL ALESSANDRIA", "AL", "01", "N")
            AddRow("010121", "ASL CASALE MONFERRATO", "AL", "01", "N")
            AddRow("010122", "ASL NOVI LIGURE", "AL", "01", "N")

            ' 1999   Importare prima queste
            AddRow("010201", "ASL TO1", "TO", "01", "S")
            AddRow("010202", "ASL TO2", "TO", "01", "S")
            AddRow("010203", "ASL TO3", "TO", "01", "S")
            AddRow("010204", "ASL TO4", "TO", "01", "S")
            AddRow("010205", "ASL TO5", "TO", "01", "S")
            AddRow("010206", "ASL VC", "VC", "01", "S")
            AddRow("010207", "ASL BI", "BI", "01", "S")
            AddRow("010208", "ASL NO", "NO", "01", "S")
            AddRow("010209", "ASL VCO", "VB", "01", "S")
            AddRow("010210", "ASL CN1", "CN", "01", "S")
            AddRow("010211", "ASL CN2", "CN", "01", "S")
            AddRow("010212", "ASL AT", "AT", "01", "S")
            AddRow("010213", "ASL AL", "AL", "01", "S")

            ' 021 VALLE D'AOSTA
            AddRow("020101", "ASL AOSTA", "AO", "02", "S")

            ' 031 LOMBARDIA
            AddRow("030301", "ASL BERGAMO", "BG", "03", "S")
            AddRow("030302", "ASL BRESCIA", "BS", "03", "S")
            AddRow("030303", "ASL COMO", "CO", "03", "S")
            AddRow("030304", "ASL CREMONA", "CR", "03", "S")
            AddRow("030305", "ASL LECCO", "LC", "03", "S")
            AddRow("030306", "ASL LODI", "LO", "03", "S")
            AddRow("030307", "ASL MANTOVA", "MN", "03", "S")
            AddRow("030308", "ASL CITTA' DI MILANO", "MI", "03", "S")
            AddRow("030309", "ASL PROVINCIA DI MILANO 1", "MI", "03", "S")
            AddRow("030310", "ASL PROVINCIA DI MILANO 2", "MI", "03", "S")
            AddRow("030311", "ASL PROVINCIA MONZA E BRIANZA", "MI", "03", "S")
            AddRow("030312", "ASL PAVIA", "PV", "03", "S")
            AddRow("030313", "ASL SONDRIO", "SO", "03", "S")
            AddRow("030314", "ASL VARESE", "VA", "03", "S")
            AddRow("030315", "ASL VALLECAMONICA-SEBINO", "BS", "03", "S")

            ' A.T.S.  dal 1/1/2016 al posto delle ASL
            AddRow("030321", "ATS CITTA' METROP. DI MILANO", "MI", "03", "S")
            AddRow("030322", "ATS DELL'INSUBRIA", "VA", "03", "S")
            AddRow("030323", "ATS DELLA MONTAGNA", "SO", "03", "S")
            AddRow("030324", "ATS DELLA BRIANZA", "MB", "03", "S")
            AddRow("030325", "ATS DI BERGAMO", "BG", "03", "S")
            AddRow("030326", "ATS DI BRESCIA", "BS", "03", "S")
            AddRow("030327", "ATS DELLA VAL PADANA", "MN", "03", "S")
            AddRow("030328", "ATS DI PAVIA", "PV", "03", "S")

            ' 041 TRENTINO ALTO ADIGE

            ' 411 PROVINCIA DI BOLZANO
            AddRow("041101", "ASL BOLZANO", "BZ", "41", "N")
            AddRow("041102", "ASL MERANO", "BZ", "41", "N")
            AddRow("041103", "ASL BRESSANONE", "BZ", "41", "N")
            AddRow("041104", "ASL BRUNICO", "BZ", "41", "N")
            ' This is the only 'S' row for region "41", so it is the single Bolzano entry left
            ' when solo_valide is True.
            AddRow("041201", "AZ.SAN.DELLA P.A.BOLZANO", "BZ", "41", "S")


            ' 421 PROVINCIA DI TRENTO
            AddRow("042101", "ASL TRENTO", "TN", "42", "S")

            ' 051 VENETO
            AddRow("050101", "ASL BELLUNO", "BL", "05", "S")
            AddRow("050102", "ASL FELTRE", "BL", "05", "S")
            AddRow("050103", "ASL BASSANO DEL GRAPPA", "VI", "05", "S")
            AddRow("050104", "ASL THIENE", "VI", "05", "S")
            AddRow("050105", "ASL ARZIGNANO", "VI", "05", "S")
            AddRow("050106", "ASL VICENZA", "VI", "05", "S")
            AddRow("050107", "ASL PIEVE DI SOLIGO", "TV", "05", "S")
            AddRow("050108", "ASL ASOLO", "TV", "05", "S")
            AddRow("050109", "ASL TREVISO", "TV", "05", "S")
            AddRow("050110", "ASL SAN DONA' DI PIAVE", "VE", "05", "S")
            AddRow("050112", "ASL VENEZIANA", "VE", "05", "S")
            AddRow("050113", "ASL MIRANO", "VE", "05", "S")
            AddRow("050114", "ASL CHIOGGIA", "VE", "05", "S")
            AddRow("050115", "ASL CITTADELLA", "PD", "05", "S")
            AddRow("050116", "ASL PADOVA", "PD", "05", "S")
            AddRow("050117", "ASL MONSELICE", "PD", "05", "S")
            AddRow("050118", "ASL ROVIGO", "RO", "05", "S")
            AddRow("050119", "ASL ADRIA", "RO", "05", "S")
            AddRow("050120", "ASL VERONA", "VR", "05", "S")
            AddRow("050121", "ASL LEGNAGO", "VR", "05", "S")
            AddRow("050122", "ASL BUSSOLENGO", "VR", "05", "S")

            ' 061 FRIULI VENEZIA GIULIA
            AddRow("060101", "ASL TRIESTINA", "TS", "06", "S")
            AddRow("060102", "ASL ISONTINA", "GO", "06", "S")
            AddRow("060103", "ASL ALTO FRIULI", "UD", "06", "S")
            AddRow("060104", "ASL MEDIO FRIULI", "UD", "06", "S")
            AddRow("060105", "ASL BASSA FRIULANA", "UD", "06", "S")
            AddRow("060106", "ASL FRIULI OCCIDENTALE", "PN", "06", "S")

            ' 6/06/04 desunte dal sito della regione
            ' AAS2 Bassa Friulana - Isontina
            ' AAS3 Alto Friuli - Colline Carniche - Medio Friuli
            ' AAS 5 Friuli Occidentale
            AddRow("060201", "ASUI DI TRIESTE", "TS", "06", "S")
            AddRow("060202", "AAS 2 BASSA FRIULANA-ISONTINA", "GO", "06", "S")
            AddRow("060203", "AAS 3 ALTO FRIULI-COLL-MEDIO F", "UD", "06", "S")
            AddRow("060204", "ASUI DI UDINE", "UD", "06", "S")
            AddRow("060205", "AAS 5 FRIULI OCCIDENTALE", "PN", "06", "S")

            ' 071 LIGURIA
            AddRow("070101", "ASL IMPERIESE", "IM", "07", "S")
            AddRow("070102", "ASL SAVONESE", "SV", "07", "S")
            AddRow("070103", "ASL GENOVESE", "GE", "07", "S")
            AddRow("070104", "ASL CHIAVARESE", "GE", "07", "S")
            AddRow("070105", "ASL SPEZZINO", "SP", "07", "S")

            ' 081 EMILIA ROMAGNA
            AddRow("080101", "AUSL PIACENZA", "PC", "08", "S")
            AddRow("080102", "AUSL PARMA", "PR", "08", "S")
            AddRow("080103", "AUSL REGGIO EMILIA", "RE", "08", "S")
            AddRow("080104", "AUSL MODENA", "MO", "08", "S")
            AddRow("080105", "AUSL BOLOGNA", "BO", "08", "S")
            AddRow("080106", "AUSL IMOLA", "BO", "08", "S")
            AddRow("080109", "AUSL FERRARA", "FE", "08", "S")
            AddRow("080110", "AUSL RAVENNA", "RA", "08", "S")
            AddRow("080111", "AUSL FORLI'", "FC", "08", "S")
            AddRow("080112", "AUSL CESENA", "FC", "08", "S")
            AddRow("080113", "AUSL RIMINI", "RN", "08", "S")
            AddRow("080114", "AUSL DELLA ROMAGNA", "RA", "08", "S")

            ' 091 TOSCANA
            AddRow("090101", "ASL MASSA CARRARA", "MS", "09", "S")
            AddRow("090102", "ASL LUCCA", "LU", "09", "S")
            AddRow("090103", "ASL PISTOIA", "PT", "09", "S")
            AddRow("090104", "ASL PRATO", "PO", "09", "S")
            AddRow("090105", "ASL PISA", "PI", "09", "S")
            AddRow("090106", "ASL LIVORNO", "LI", "09", "S")
            AddRow("090107", "ASL SIENA", "SI", "09", "S")
            AddRow("090108", "ASL AREZZO", "AR", "09", "S")
            AddRow("090109", "ASL GROSSETO", "GR", "09", "S")
            AddRow("090110", "ASL FIRENZE", "FI", "09", "S")
            AddRow("090111", "ASL EMPOLI", "FI", "09", "S")
            AddRow("090112", "ASL VERSILIA", "LU", "09", "S")

            ' In seguito alla istituzione delle 3 AUSL toscane  26/01/2016
            AddRow("090201", "AZIENDA USL TOSCANA CENTRO", "FI", "09", "S")
            AddRow("090202", "AZIENDA USL TOSCANA NORD-OVEST", "PI", "09", "S")
            AddRow("090203", "AZIENDA USL TOSCANA SUD-EST", "AR", "09", "S")

            ' 101 UMBRIA
            AddRow("100101", "ASL CITTA' DI CASTELLO", "PG", "10", "N")
            AddRow("100102", "ASL PERUGIA", "PG", "10", "N")
            AddRow("100103", "ASL FOLIGNO", "PG", "10", "N")
            AddRow("100204", "ASL TERNI", "TR", "10", "N")
            ' 6/06/04 Due AUSL:
            AddRow("100201", "AUSL UMBRIA N.1", "", "10", "S")
            AddRow("100202", "AUSL UMBRIA N.2", "", "10", "S")

            ' 111 MARCHE
            AddRow("110101", "ASL PESARO", "PU", "11", "N")
            AddRow("110102", "ASL URBINO", "PU", "11", "N")
            AddRow("110103", "ASL FANO", "PU", "11", "N")
            AddRow("110104", "ASL SENIGALLIA", "AN", "11", "N")
            AddRow("110105", "ASL JESI", "AN", "11", "N")
            AddRow("110106", "ASL FABRIANO", "AN", "11", "N")
            AddRow("110107", "ASL ANCONA", "AN", "11", "N")
            AddRow("110108", "ASL CIVITANOVA MARCHE", "MC", "11", "N")
            AddRow("110109", "ASL MACERATA", "MC", "11", "N")
            AddRow("110110", "ASL CAMERINO", "MC", "11", "N")
            AddRow("110111", "ASL FERMO", "AP", "11", "N")
            AddRow("110112", "ASL SAN BENEDETTO DEL TRONTO", "AP", "11", "N")
            AddRow("110113", "ASL ASCOLI PICENO", "AP", "11", "N")
            ' Versione 4.04 del 3/11/05
            AddRow("110201", "ASUR MARCHE", "AN", "11", "S")

            ' 121 LAZIO
            AddRow("120101", "ASL ROMA A", "RM", "12", "S")
            AddRow("120102", "ASL ROMA B", "RM", "12", "S")
            AddRow("120103", "ASL ROMA C", "RM", "12", "S")
            AddRow("120104", "ASL ROMA D", "RM", "12", "S")
            AddRow("120105", "ASL ROMA E", "RM", "12", "S")
            AddRow("120106", "ASL ROMA F", "RM", "12", "S")
            AddRow("120107", "ASL ROMA G", "RM", "12", "S")
            AddRow("120108", "ASL ROMA H", "RM", "12", "S")
            AddRow("120109", "ASL VITERBO", "VT", "12", "S")
            AddRow("120110", "ASL RIETI", "RI", "12", "S")
            AddRow("120111", "ASL LATINA", "LT", "12", "S")
            AddRow("120112", "ASL FROSINONE", "FR", "12", "S")
            ' 3/11/05 v. 4.0.4 asl romane in numero arabo
            AddRow("120201", "ASL ROMA 1", "RM", "12", "S")
            AddRow("120202", "ASL ROMA 2", "RM", "12", "S")
            AddRow("120203", "ASL ROMA 3", "RM", "12", "S")
            AddRow("120204", "ASL ROMA 4", "RM", "12", "S")
            AddRow("120205", "ASL ROMA 5", "RM", "12", "S")
            AddRow("120206", "ASL ROMA 6", "RM", "12", "S")


            ' 131 ABRUZZO
            AddRow("130101", "ASL AVEZZANO/SULMONA", "AQ", "13", "N")
            AddRow("130102", "ASL CHIETI", "CH", "13", "N")
            AddRow("130103", "ASL LANCIANO/VASTO", "CH", "13", "N")
            AddRow("130104", "ASL L'AQUILA", "AQ", "13", "N")
            AddRow("130105", "ASL PESCARA", "PE", "13", "N")
            AddRow("130106", "ASL TERAMO", "TE", "13", "N")
            ' 2003 nuove sigle come si desume dal sito
            AddRow("130201", "ASL AVEZZANO-SULMONA-L'AQUILA", "AQ", "13", "S")
            AddRow("130202", "ASL LANCIANO-VASTO-CHIETI", "CH", "13", "S")
            AddRow("130203", "ASL PESCARA", "PE", "13", "S")
            AddRow("130204", "ASL TERAMO", "TE", "13", "S")

            ' 141 MOLISE
            AddRow("140101", "ASL ALTO MOLISE", "IS", "14", "N")
            AddRow("140102", "ASL PENTRIA", "IS", "14", "N")
            AddRow("140103", "ASL CENTRO MOLISE", "CB", "14", "N")
            AddRow("140104", "ASL BASSO MOLISE", "CB", "14", "N")
            ' 2003 nuove sigle come si desume dal sito
            AddRow("140201", "ASREM MOLISE", "CB", "14", "S") '05/04/10 19.10

            ' 151 CAMPANIA
            AddRow("150101", "ASL AVELLINO 1", "AV", "15", "N")
            AddRow("150102", "ASL AVELLINO 2", "AV", "15", "N")
            AddRow("150103", "ASL BENEVENTO 1", "BN", "15", "N")
            AddRow("150104", "ASL CASERTA 1", "CE", "15", "N")
            AddRow("150105", "ASL CASERTA 2", "CE", "15", "N")
            AddRow("150106", "ASL NAPOLI 1", "NA", "15", "N")
            AddRow("150107", "ASL NAPOLI 2", "NA", "15", "N")
            AddRow("150108", "ASL NAPOLI 3", "NA", "15", "N")
            AddRow("150109", "ASL NAPOLI 4", "NA", "15", "N")
            AddRow("150110", "ASL NAPOLI 5", "NA", "15", "N")
            AddRow("150111", "ASL SALERNO 1", "SA", "15", "N")
            AddRow("150112", "ASL SALERNO 2", "SA", "15", "N")
            AddRow("150113", "ASL SALERNO 3", "SA", "15", "N")
            ' 2003 nuove sigle come si desume dal sito
            AddRow("150201", "ASL AVELLINO", "AV", "15", "S")
            AddRow("150202", "ASL BENEVENTO", "BN", "15", "S")
            AddRow("150203", "ASL CASERTA", "CE", "15", "S")
            AddRow("150204", "ASL NAPOLI 1 CENTRO", "NA", "15", "S")
            AddRow("150205", "ASL NAPOLI 2 NORD", "NA", "15", "S")
            AddRow("150206", "ASL NAPOLI 3 SUD", "NA", "15", "S")
            AddRow("150207", "ASL SALERNO", "SA", "15", "S")

            ' 161 PUGLIA
            AddRow("160101", "ASL BA/1", "BA", "16", "N")
            AddRow("160102", "ASL BA/2", "BA", "16", "N")
            AddRow("160103", "ASL BA/3", "BA", "16", "N")
            AddRow("160104", "ASL BA/4", "BA", "16", "N")
            AddRow("160105", "ASL BA/5", "BA", "16", "N")
            ' This row is 'S' although the rows around it are 'N', so it stays with the later
            ' Puglia 'S' series when only valid rows are kept.
            AddRow("160106", "AZIENDA-ASL BR", "BR", "16", "S")
            AddRow("160107", "ASL FOGGIA/1", "FG", "16", "N")
            AddRow("160108", "ASL FOGGIA/2", "FG", "16", "N")
            AddRow("160109", "ASL FOGGIA/3", "FG", "16", "N")
            AddRow("160110", "ASL LE/1", "LE", "16", "N")
            AddRow("160111", "ASL LE/2", "LE", "16", "N")
            ' 2003  - sigle come si desume dal sito
            AddRow("160112", "AZIENDA-ASL TA", "TA", "16", "S")
            AddRow("160113", "AZIENDA-ASL BAT", "BT", "16", "S")
            AddRow("160114", "AZIENDA-ASL BA", "BA", "16", "S")
            AddRow("160115", "AZIENDA-ASL FG", "FG", "16", "S")
            AddRow("160116", "AZIENDA-ASL LE", "LE", "16", "S")

            ' 171 BASILICATA
            AddRow("170101", "ASL VENOSA", "PZ", "17", "N")
            AddRow("170102", "ASL POTENZA", "PZ", "17", "N")
            AddRow("170103", "ASL LAGONEGRO", "PZ", "17", "N")
            AddRow("170104", "ASL MATERA", "MT", "17", "N")
            AddRow("170105", "ASL MONTALBANO JONICO", "MT", "17", "N")
            ' 2003  - sigle come si desumono dal sito
            AddRow("170201", "AZIENDA SAN.LOC.DI POTENZA ASP", "PZ", "17", "S")
            AddRow("170202", "AZIENDA SAN.LOC.DI MATERA ASM", "MT", "17", "S")

            ' 181 CALABRIA ASL
            AddRow("180101", "ASL PAOLA", "CS", "18", "N")
            AddRow("180102", "ASL CASTROVILLARI", "CS", "18", "N")
            AddRow("180103", "ASL ROSSANO", "CS", "18", "N")
            AddRow("180104", "ASL COSENZA", "CS", "18", "N")
            AddRow("180105", "ASL CROTONE", "KR", "18", "N")
            AddRow("180106", "ASL LAMEZIA TERME", "CZ", "18", "N")
            AddRow("180107", "ASL CATANZARO", "CZ", "18", "N")
            AddRow("180108", "ASL VIBO VALENTIA", "VV", "18", "N")
            AddRow("180109", "ASL LOCRI", "RC", "18", "N")
            AddRow("180110", "ASL PALMI", "RC", "18", "N")
            AddRow("180111", "ASL REGGIO CALABRIA", "RC", "18", "N")

            ' 181 CALABRIA ASP
            ' sigle cosi come in sanzioni AM 28/10/2013
            AddRow("180201", "ASP COSENZA", "CS", "18", "S")
            AddRow("180202", "ASP CROTONE", "KR", "18", "S")
            AddRow("180203", "ASP CATANZARO", "CZ", "18", "S")
            AddRow("180204", "ASP VIBO VALENTIA", "VV", "18", "S")
            AddRow("180205", "ASP REGGIO CALABRIA", "RC", "18", "S")

            ' 191 SICILIA
            ' 7/10/04 add provinces
            AddRow("190101", "ASL AGRIGENTO", "AG", "19", "N")
            AddRow("190102", "ASL CALTANISSETTA", "CL", "19", "N")
            AddRow("190103", "ASL CATANIA", "CT", "19", "N")
            AddRow("190104", "ASL ENNA", "EN", "19", "N")
            AddRow("190105", "ASL MESSINA", "ME", "19", "N")
            AddRow("190106", "ASL PALERMO", "PA", "19", "N")
            AddRow("190107", "ASL RAGUSA", "RG", "19", "N")
            AddRow("190108", "ASL SIRACUSA", "SR", "19", "N")
            AddRow("190109", "ASL TRAPANI", "TP", "19", "N")
            ' 2003  - sigle come si desume sei dal sito
            AddRow("190201", "ASP AGRIGENTO", "AG", "19", "S")
            AddRow("190202", "ASP CALTANISSETTA", "CL", "19", "S")
            AddRow("190203", "ASP CATANIA", "CT", "19", "S")
            AddRow("190204", "ASP ENNA", "EN", "19", "S")
            AddRow("190205", "ASP MESSINA", "ME", "19", "S")
            AddRow("190206", "ASP PALERMO", "PA", "19", "S")
            AddRow("190207", "ASP RAGUSA", "RG", "19", "S")
            AddRow("190208", "ASP SIRACUSA", "SR", "19", "S")
            AddRow("190209", "ASP TRAPANI", "TP", "19", "S")

            ' 201 SARDEGNA
            ' 7/10/04 add provinces
            AddRow("200101", "ASL SASSARI", "SS", "20", "S")
            AddRow("200102", "ASL OLBIA", "SS", "20", "S")
            AddRow("200103", "ASL NUORO", "NU", "20", "S")
            AddRow("200104", "ASL LANUSEI", "NU", "20", "S")
            AddRow("200105", "ASL ORISTANO", "OR", "20", "S")
            AddRow("200106", "ASL SANLURI", "CA", "20", "S")
            AddRow("200107", "ASL CARBONIA", "CI", "20", "S")
            AddRow("200108", "ASL CAGLIARI", "CA", "20", "S")

            ' Riga fake per forzare valida = S
            AddRow("", "", "", "", "S")

            ' Aggiunge la tabella al set di record
            myDataSet.Tables.Add(myDataTable)

            ' Aggiorna in ogni caso il file su disco
            myDataSet.WriteXml(oGB.SetupDirectory.TrimEnd("\") & "\tab_asl.xml")
        End Try
        ' Esegue la selezione in base alla regione 
        filtra(cod_regione, solo_valide)
    End Sub

    ''' <summary>
    ''' Builds a DataTable.Select expression from the two options and, when the expression is not
    ''' empty, rebuilds myDataTable and myDataSet from the matching rows. For example, "03" with
    ''' True gives "(regione = &lt;value&gt; or regione = '') AND  valida = 'S'".
    ''' </summary>
    Private Sub filtra(ByVal codice_regione As String, ByVal solo_valide As Boolean)
        ' An empty string means no condition. It is tested below to decide whether to filter at
        ' all and whether an AND is needed.
        Dim selezione As String = ""
        ' If a value was passed (different from "tutte")
        'Then fiter by region

        If codice_regione <> "tutte" Then
            ' The region value is passed through ValidateData.SQLString before it is placed in the
            ' expression. The extra "regione = ''" clause keeps the blank row that the fallback
            ' adds with valida 'S', so that row passes both conditions and appears in every
            ' filtered result.
            selezione = "(regione = " & ValidateData.SQLString(codice_regione, 0, True) & " or regione = '')"
        End If

        ' or only the valid ones
        If solo_valide Then
            ' The AND is added only when a region condition already exists. With "tutte" and True,
            ' the expression is just " valida = 'S'", which has a harmless leading space.
            If selezione <> "" Then selezione &= " AND "
            ' The flag is compared with the literal 'S', so a row with any other value, including
            ' an empty one, is dropped.
            selezione &= " valida = 'S'"
        End If

        ' With "tutte" and False nothing is selected and the loaded table stays as it is,
        ' including the 'N' rows and the blank row.
        If selezione <> "" Then
            ' Applica la selezione
            Dim filter() As DataRow = myDataTable.Select(selezione)

            ' Crea una nuova tabella con la struttura ma senza righe
            Dim newTable As DataTable = myDataTable.Clone

            ' Copia i record in ordine
            Dim dr As DataRow
            ' Select returns rows that still belong to the original table, so each one is copied
            ' into the clone rather than moved.
            For Each dr In filter
                ' ImportRow copies the row's values into newTable, whose columns match because it
                ' was made by Clone from the same table.
                newTable.ImportRow(dr)
            Next

            ' The public field now points to the filtered copy. Later lookups see only these rows,
            ' and the full table is no longer reachable through this instance.
            myDataTable = newTable
            ' A fresh DataSet is used so it holds only the filtered table, without the unfiltered
            ' one the previous DataSet contained.
            myDataSet = New DataSet("tab_regioni")
            ' The filtered table is added as the only table, so myDataSet.Tables(0) and
            ' myDataTable refer to the same object again.
            myDataSet.Tables.Add(myDataTable)

        End If
    End Sub

    ''' <summary>
    ''' Appends one row to myDataTable. It is used only while the fallback table is being built,
    ''' after its five columns exist, and the argument order matches the column order set up there.
    ''' </summary>
    Private Sub AddRow(ByVal codice As String, ByVal nome As String, ByVal provincia As String, ByVal cod_regione As String, ByVal valida As String)
        ' NewRow creates a row shaped like the table's current columns but not yet part of it.
        Dim myRow As DataRow = myDataTable.NewRow()
        ' The row is attached before its values are set, so it enters the table with all columns
        ' null.
        myDataTable.Rows.Add(myRow)

        ' The row just added is the last one, so Count - 1 is its index. For example, after the
        ' first call Count is 1 and nr is 0.
        Dim nr As Integer = myDataTable.Rows.Count - 1
        ' Columns are addressed by position, not by name, which is why the column order in the
        ' constructor matters.
        myDataTable.Rows(nr).Item(0) = codice
        myDataTable.Rows(nr).Item(1) = nome
        myDataTable.Rows(nr).Item(2) = provincia
        myDataTable.Rows(nr).Item(3) = cod_regione
        myDataTable.Rows(nr).Item(4) = valida
    End Sub

    ''' <summary>
    ''' Returns the nome of the first row whose codice equals the given code, searching the table as
    ''' filtered at construction. It returns "" when no row matches, including codes removed by the
    ''' region or validity filter.
    ''' </summary>
    Public Function CercaNome(ByVal codice As String) As String
        Dim filter() As DataRow
        ' The code is passed through ValidateData.SQLString before it is placed in the Select
        ' expression, in the same way filtra treats the region code.
        filter = myDataTable.Select("codice = " & ValidateData.SQLString(codice, 0, True))
        Dim dr As DataRow
        For Each dr In filter
            ' Esce al primo colpo
            Return Qy.cstrx(dr.Item("nome"))
        Next
        ' Reached only when Select found no row. Callers cannot tell an unknown code from a row
        ' whose name is empty.
        Return ""
    End Function

    ''' <summary>
    ''' Works like CercaNome but reads the provincia column. Rows stored with an empty province
    ''' return "" as well.
    ''' </summary>
    Public Function CercaProvincia(ByVal codice As String) As String
        Dim filter() As DataRow
        ' If the same code appeared more than once, only the first match returned by Select would
        ' be used.
        filter = myDataTable.Select("codice = " & ValidateData.SQLString(codice, 0, True))
        Dim dr As DataRow
        For Each dr In filter
            ' Esce al primo colpo
            Return Qy.cstrx(dr.Item("provincia"))
        Next
        ' Reached only when no row matched the code in the current, possibly filtered, table.
        Return ""
    End Function
End Class

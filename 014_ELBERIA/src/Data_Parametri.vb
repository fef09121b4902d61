''' <summary>
''' Holds the program's configuration settings as public fields and gives each one a default when a
''' new instance is built. The base class's Load and Save read and write the settings. load first
''' fills an instance through the base class. It then overwrites the screen-dependent settings with
''' values taken from the current screen size. If an old network address is still stored, it
''' rewrites the address and saves the file straight away. nazionali_default resets a fixed group of
''' prescription, exam and exemption settings, and each regional preset calls it first and then
''' overrides a few of those values, so the preset's values always win.
''' </summary>
<Serializable()> _
Public Class Data_Parametri
    Inherits SerializableData

    ''' <summary>
    ''' The current parameters-file format number; versione_file_parametri is a separate public
    ''' field that travels with the stored data.
    ''' </summary>
    Protected versione_corrente_parametri As Integer = 3
    ''' <summary>
    ''' Backing field for the SISS_Attiva_Invio_certificati_INPS property. The constructor never
    ''' assigns it, so this initializer is the only default it gets.
    ''' </summary>
    Protected _SISS_Attiva_Invio_certificati_INPS As String = "S"

    ''' <summary>
    ''' Loads the settings named by ConfigParametri through the base class, then adjusts the result
    ''' for this machine before returning it. Errors from the base load are reported through
    ''' errorMessage, which is passed straight through.
    ''' </summary>
    Public Function load(ByVal ConfigParametri As String, ByVal tipo As Type, ByRef errorMessage As String) As Data_Parametri

        'CALCOLO LA RISOLUZIONE SCHERMO E LO UTILIZZO PER CALCOLARE I COMPONENTI GRAFICI
        Dim resultado As New Data_Parametri()


        ' The instance created on the line above is thrown away here; from this point resultado is
        ' whatever the base Load returns, and it is then changed in place.
        resultado = MyBase.Load(ConfigParametri, tipo, errorMessage)
        ' The check is strict on both sides. A 1024x768 working area gives Schermo and Fascicolo
        ' the value 2, while exactly 800x600, or any area with one side at or below those values,
        ' gives 1. The integers are stored into String fields, so they are saved as "2" or "1".
        If My.Computer.Screen.WorkingArea.Width > 800 And My.Computer.Screen.WorkingArea.Height > 600 Then
            'Resolucion pantalla grande
            resultado.Schermo = 2
            resultado.Fascicolo = 2
        Else
            'Resolucion pantalla pequeña
            resultado.Schermo = 1
            resultado.Fascicolo = 1
        End If
        ' Caratteri is forced back to "1" on every load, so any value read from the file is
        ' ignored.
        resultado.Caratteri = "1"

        ' ########## fix aggiornamento ############################
        ' ExCup2000 viene aggiornata tramite la connessione di rete
        ' al posto del web.

        Dim flag As Boolean = False
        ' The address rewrite below runs only when a holder object exists and its
        ' additional-product flag is set; otherwise the stored addresses are returned unchanged.
        If [Global].GB.obj_Titolare IsNot Nothing Then
            If [Global].GB.obj_Titolare.prodotti_aggiuntivi.ExCup2000 Then

                ' Both fields must be non-null here, because Contains is called on each. Because
                ' Or is used, both tests are always evaluated, and a match in either field
                ' triggers the rewrite of both.
                If resultado.RETE_Server_ADDR.Contains("172.16.43.30") Or _
                    resultado.URL_Rete.Contains("172.16.43.30") Then

                    ' Server address and service URL are rewritten together, so the two always
                    ' point to the same host after a migration.
                    resultado.RETE_Server_ADDR = "web.provider.example"
                    resultado.URL_Rete = "web.provider.example/ws01/"
                    ' The rewritten values are saved immediately to the same file. The next load
                    ' then no longer finds the old address, and the rewrite does not repeat.
                    resultado.Save(ConfigParametri, Nothing, False)
                End If

            End If
        End If

        ' The caller gets an instance with the screen, character and possibly network settings
        ' overridden, not a faithful copy of the file.
        Return resultado

    End Function


    '#############################################################
    '###            REGIONE -  AZIONALE                        ###
    '#############################################################
    Public id As Guid

    'parametri.xml
    '   Parametri per la stampa
    Public Modulo_Ricetta_Regionale As String
    Public Modulo_Ricetta_Personale As String
    Public Modulo_Certificato_Malattia As String
    Public Modello_Fattura As String
    Public Modello_Prestazione_Extra As String
    Public Modello_Scheda_Ricovero As String
    Public Config_Stampante_Dematerializzata As String

    ''' <summary>
    ''' Two-digit region code kept as text; the constructor default is "03".
    ''' </summary>
    Public Codice_Regione As String

    Public URL_Prontuario As String
    ''' <summary>
    ''' Also reassigned by load when it still contains the old network address.
    ''' </summary>
    Public URL_Rete As String
    Public TOP As String


    '   Parametri per il report del reddito (bollo)
    Public Bollo As Double
    ''' <summary>
    ''' Numeric threshold paired with Bollo; nazionali_default sets both values.
    ''' </summary>
    Public Limite_Bollo As Double
    Public Versione_Bollo As Integer

    Public Esenzione_IVA As String

    'parametri.xml
    '   Parametri canali,Schermo, Pannello e Rete (X131102)
    'MOD per parametrizzare l'esenzione IVA nelle prestazioni extra e fatture
    'Esto no lo esporto nel full parametri personali ma solo nella configurazione default
    Public Schermo As String
    ''' <summary>
    ''' Like Schermo, this holds "1" or "2" as text, and the constructor defaults it to "2".
    ''' </summary>
    Public Pannello As String
    Public Rete As String
    Public Rete_Mista_SELTAREN As String
    Public Rete_Mista_SELTAREN_Defaults As String
    ''' <summary>
    ''' Holds a server address as plain text. The constructor sets it to the same address that load
    ''' searches for when it decides whether to rewrite the network settings.
    ''' </summary>
    Public Rete_NoCrypt_Srvs As String
    Public Copia_Locale As String
    Public Dimensione_Documenti As String

    'parametri.xml
    '   Durata trattamenti
    Public Mesi_Esami As String
    Public Mesi_Ricette As String

    'parametri.xml
    '   Durata certificati 
    Public Mesi_Certificati As String
    Public Codifica_Esenzioni As String
    Public Scheda_Apertura As String

    Public Apri_Coda_Stampa As String

    Public Coda_Stampa_Verifica_Periodica As String
    ''' <summary>
    ''' The interval for the print-queue check, in minutes, which defaults to 2. It is used together
    ''' with Coda_Stampa_Verifica_Periodica.
    ''' </summary>
    Public Coda_Stampa_Verifica_Periodica_Minuti As Integer

    Public Coda_Stampa_Verifica_Apertura_Assistiti As String

    ''' <summary>
    ''' Boolean, unlike the neighbouring "S"/"N" text flags. Code that reads these settings must use
    ''' the matching type for each field.
    ''' </summary>
    Public Coda_Stampa_Utilizza As Boolean

    'parametri.xml
    '   Parametri per la gestione dei documenti
    Public Cartella_Allegati As String
    Public Ricerca_Allegati As String

    Public Mostra_Agenda As String

    ''' <summary>
    ''' Always overwritten with "1" by load, whatever the stored value is.
    ''' </summary>
    Public Caratteri As String
    ''' <summary>
    ''' Defaults to "2" in the constructor, but load replaces it with "1" or "2" according to the
    ''' screen working area.
    ''' </summary>
    Public Fascicolo As String
    'MOD per agevolare la visualizzazione delle finestre in modalità pannello
    'parametri.xml
    '   parametri x la visualizzazione degi zoom
    Public Zoom_Farmaci As String
    Public Zoom_Esami As String
    Public Modalità_Singolo_Fascicolo As Boolean

    Public RETE_Usa_Socket As String
    ''' <summary>
    ''' Defaults to the same host that load writes during the address rewrite.
    ''' </summary>
    Public RETE_Server_ADDR As String
    Public RETE_Attiva_Log As String

    Public Salvataggio_Automatico As Boolean
    Public MostraIconaSesso As String

    'Backup
    Public BackupDirectory As String
    Public Backup_compressi As Boolean
    Public Backup_verifica_settimanale As Boolean

    'parametri.xml
    'Parametri per la gestione degli }esami di laboratorio


    Public Esami_Laboratorio_Mostra_Solo_Validi As String
    Public Esami_Laboratorio_Priorita As String

    Public Esami_Laboratorio_Cancella As String

    Public Esami_Laboratorio_Numero_Massimo As String
    Public Esami_Laboratorio_Stampa_Numero As String

    Public Esami_Laboratorio_Stampa_DM96 As String
    Public Esami_Laboratorio_Stampa_Codice_Regione As String

    Public Esami_Laboratorio_Controllo_Patologia As String
    Public Esami_Laboratorio_Controllo_Quesito As String
    Public Esami_Laboratorio_Precedenza_Patologia As String
    Public Esami_Laboratorio_Stampa_Codice_Priorita As String

    Public Esami_Laboratorio_Stampa_Ordine As String

    'parametri.xml
    ' Altri esami
    Public Altri_Esami_Mostra_Solo_Validi As String
    Public Altri_Esami_Priorita As String

    Public Altri_Esami_Cancella As String
    Public Altri_Esami_Numero_Massimo As String

    Public Altri_Esami_Stampa_Numero As String
    Public Altri_Esami_Stampa_DM96 As String

    Public Altri_Esami_Stampa_Codice_Regione As String
    Public Altri_Esami_Controllo_Patologia As String
    Public Altri_Esami_Controllo_Quesito As String
    Public Altri_Esami_Stampa_Priorita As String
    Public Altri_Esami_Raggruppamento As String
    Public Altri_Esami_Stampa_Codice_Priorita As String
    Public Altri_Esami_Stampa_Ordine As String

    Public Esami_Quesito_Nota As String
    Public Esami_Mostra_Codice_Regionale As String
    Public Esami_Mostra_DM96 As String


    Public Esami_Stampa_In_Colonna As Boolean
    Public Esami_Stampa_Barcode_Rimborso As String
    Public Esami_Mostra_Nota_In_Prescrizione As String


    'parametri.xml
    'Parametri per la gestione delle prescrisioni Farmacologiche
    'CANCELLA NON_ABITUALI + possibilità di effettuare la verifica delle note CUF in inserimento
    Public Farmaci_Cancella_Non_Abituali As String
    Public Farmaci_Controllo_Nota_CUF As String
    Public Farmaci_Controllo_Allergie As String
    Public Farmaci_Controllo_Allergie_Quando As String
    Public Farmaci_Stampa_Dose As String

    Public Farmaci_Controllo_Patologia As String
    Public Farmaci_Controllo_Quesito As String
    Public Farmaci_Intestazione_Ricette_Ripetibili As String
    Public Farmaci_Intestazione_Ricette_Non_Ripetibili As String

    Public Farmaci_Richiedi_Intestazione As String
    Public Farmaci_Numero_Massimo As String
    Public Farmaci_Numero_Massimo_Con_Esenzione As String
    Public Farmaci_Flag_Abituale As String

    Public Farmaci_Richiedi_Carta_Bianca As Boolean
    Public Farmaci_Ricetta_Personale_Nuovo_Modo_Stampa As Boolean
    Public Farmaci_Verifica_Generici As String
    Public Farmaci_AiC_Barcode_stampa As String
    Public Farmaci_AiC_Barcode_modo As String
    Public Farmaci_Dicitura_Generico As String
    Public Farmaci_Non_Sostituibile_Default As String
    ''' <summary>
    ''' Stored as the enum type; the constructor default is Visualizza_tutto.
    ''' </summary>
    Public Farmaci_Visibilita_Importazione_Parallela As enum_Visibilita_Importazione_Parallela

    Public Interazioni_verifica_in_inserimento As Boolean
    Public Interazioni_verifica_in_stampa As Boolean
    Public timbro_stampa_timbro_da_archivio As String

    Public scadenza_esenzioni_avvisa_in_apertura_fascicolo As Boolean
    ''' <summary>
    ''' A day count, default 30, used together with scadenza_esenzioni_avvisa_in_apertura_fascicolo.
    ''' </summary>
    Public scadenza_esenzioni_avvisa_n_giorni_prima As Integer


    Public INPS_stampa_copia_per_il_datore_di_lavoro As Boolean
    Public INPS_attiva_telematici As String

    'parametri.xml
    'Parametri per personalizzare l'ESENZIONE
    Public Ese_Barra_R_Esami_Reddito_E_Patologia As String
    Public Ese_Barra_R_Farmaci_Invalidita_Totale_E_Patologia As String
    Public Ese_Barra_R_Farmaci_Reddito_E_Patologia As String
    'changed
    Public Ese_Stampa_Stato_Esami_Reddito_E_Patologia As String
    Public Ese_Stampa_Stato_Farmaci_Invalidita_Totale_E_Patologia As String
    Public Ese_Stampa_Stato_Farmaci_Reddito_E_Patologia As String
    'changed
    Public Ese_Stampa_Patologia_Esami_Reddito_E_Patologia As String
    Public Ese_Stampa_Patologia_Farmaci_Invalidita_Totale_E_Patologia As String
    Public Ese_Stampa_Patologia_Farmaci_Reddito_E_Patologia As String
    'changed
    Public Ese_Aggiunta_Farmaci_Invalidita_Totale_E_Patologia As String
    Public Ese_Aggiunta_Farmaci_Reddito_E_Patologia As String
    Public Ese_Pezzi_Max_Farmaci_Invalidita_Totale_E_Patologia As String
    'changed
    Public Ese_Barra_Esenzione_Se_Non_Presente As String
    Public Ese_Non_Barrare_Non_Esente As String
    'changed
    Public Ese_Non_Stampare_Provincia_Asl As String
    Public Ese_Riempimento_Note As String
    Public Ese_Allineamento_Note As String
    'changed
    Public Ese_Riempimento_Pezzi As String
    Public Ese_Allineamento_Pezzi As String

    '####################################################################

    Public Messaggio_Fine_Stampa_Ricette As String

    Public Aggiungi_Nota_O_Quesito As String

    Public Ese_Prefisso_Gravidanza As String



    Public Ese2_Farmaci_priorita_invalidita_su_reddito As String
    Public Ese2_Esami_priorita_invalidita_su_reddito As String

    Public Verifica_Agg_JALNENOR As String
    Public Verifica_Agg_JALNENOR_sito As String
    Public Verifica_Agg_Prontuario As String

    Public Verifica_Aggiornamenti_Licenza As String

    '#########################################################################
    Public SISS As String ' S/N
    Public SISS_Prescrizione_Farmaci As String
    Public SISS_Prescrizione_Esami As String
    Public SISS_Ricette_Personali As String
    Public SISS_Cartella_Aggiornamenti As String
    Public SISS_Elenco_Tabelle As String
    Public SISS_Tabella_Prestazioni As String
    Public SISS_File_Log As String
    Public SISS_Programma_Servizi As String
    Public SISS_Programma_Prescrizioni As String
    Public SISS_Tipo_Utente As String
    Public SISS_Secondi_Timeout As String
    Public SISS_Delega_Stampa As String
    Public SISS_Attiva_Log As String

    ''' <summary>
    ''' Version number stored with the settings, separate from the protected
    ''' versione_corrente_parametri.
    ''' </summary>
    Public versione_file_parametri As Integer
    Public cataloghi_visualizza_regionale As String
    Public cataloghi_visualizza_ippocrate As String
    Public cataloghi_visualizza_personale As String

    Public SISS_Use_HTTP_Adaptor As String
    Public SISS_ricetta_elettronica As String
    Public SISS_Agg_Assistito_In_Apertura As String
    Public SISS_Agg_Assistito_Ogni_X_Giorni As String
    Public SISS_Referti_Elaborazione_Automatica_In_Apertura As String
    ''' <summary>
    ''' A number of months, default 12. It is kept as an Integer, while most SISS settings are text.
    ''' </summary>
    Public SISS_Referti_Mesi_Da_Recuperare As Integer


    Public Esenzione_E11_Lombardia As String

    '#####################################################################
    'CODICE NAZIONALE

    Public Prestazioni_cicliche_per_ricetta As String

    Public Agenda_Intervallo As String
    Public Agenda_Visualizzazione As String
    Public Agenda_Modulo As String
    Public Agenda_Dalle_Ore As String
    Public Agenda_Alle_Ore As String
    Public Agenda_Dalle_Ore_2 As String
    Public Agenda_Alle_Ore_2 As String
    Public Agenda_Dalle_Ore_3 As String
    Public Agenda_Alle_Ore_3 As String
    Public Agenda_Dalle_Ore_4 As String
    Public Agenda_Alle_Ore_4 As String
    Public Agenda_Dalle_Ore_5 As String
    Public Agenda_Alle_Ore_5 As String
    Public Agenda_Dalle_Ore_6 As String
    Public Agenda_Alle_Ore_6 As String
    Public Agenda_Dalle_Ore_7 As String
    Public Agenda_Alle_Ore_7 As String
    Public Agenda_Lunedi As String
    Public Agenda_Martedi As String
    Public Agenda_Mercoledi As String
    Public Agenda_Giovedi As String
    Public Agenda_Venerdi As String
    Public Agenda_Sabato As String
    Public Agenda_Domenica As String
    Public Agenda_Predefinita As String


    'SOLE
    Public SOLE As String
    Public SOLE_Cartella_Integrazione As String
    Public SOLE_Cartella_Allegati_Referti As String
    Public SOLE_Attiva_Log As String
    Public SOLE_Numero_Ambulatorio As String
    Public SOLE_Avviso_Consenso As String
    Public SOLE_Avvia_In_Apertura As String
    ''' <summary>
    ''' A Date field; the constructor sets it from a string literal.
    ''' </summary>
    Public SOLE_Ultima_Lettura_Notifiche As Date
    Public SOLE_Elenchi_Diabete As String
    Public SOLE_Chiedi_Se_Spacchettare_Pacchetti As String
    Public SOLE_Avviso_Conversione_Visite_In_Controllo As String
    Public SOLE_Invia_Farmaceutica As String
    Public SOLE_utilizza_JALNENOR2Sole As Boolean

    'Appropriatezza prescrittiva
    Public disabilita_appropriatezza_prescrittiva As String


    'Parametri per colorazione sfondi finestre
    Public ColorPDS As String = System.Drawing.Color.SpringGreen.ToArgb.ToString
    ''' <summary>
    ''' Each color is stored as the decimal text of its signed 32-bit ARGB value, so a reader must
    ''' parse it as an Integer and pass it to Color.FromArgb.
    ''' </summary>
    Public ColorABC As String = System.Drawing.Color.WhiteSmoke.ToArgb.ToString
    ''' <summary>
    ''' Worked example: FromArgb(255, 255, 255, 128) is alpha 255, red 255, green 255, blue 128.
    ''' That is &amp;HFFFFFF80, which ToArgb returns as the signed value -128, so the stored text is
    ''' "-128".
    ''' </summary>
    Public ColorHBC As String = System.Drawing.Color.FromArgb(255, 255, 255, 128).ToArgb.ToString
    Public ColorELL As String = System.Drawing.Color.LemonChiffon.ToArgb.ToString
    Public ColorELN As String = System.Drawing.Color.LightBlue.ToArgb.ToString
    Public ColorENV As String = System.Drawing.Color.Pink.ToArgb.ToString
    Public ColorDIA As String = System.Drawing.Color.PaleGreen.ToArgb.ToString

    Public Stampa_ICD9 As String
    <Obsolete()> _
    Public Stampa_Solo_Principio As String

    ''' <summary>
    ''' Replaces the obsolete Stampa_Solo_Principio text flag with one of four named print modes.
    ''' </summary>
    Public Stampa_principio_attivo As enum_principio_attivo
    Public Stampa_descrizione_gruppi_equivalenza As Boolean
    ''' <summary>
    ''' The first member is set to 0 and the rest follow in declaration order (1, 2, 3). Inserting a
    ''' member in the middle would shift the numeric value of every later member.
    ''' </summary>
    Public Enum enum_principio_attivo
        principio_attivo_e_nome_commerciale = 0
        solo_principio_attivo
        solo_nome_commerciale
        nome_commerciale_e_principio_attivo
    End Enum

    ''' <summary>
    ''' The members take the values 0 to 2 in declaration order, and the default is
    ''' Visualizza_tutto.
    ''' </summary>
    Public Enum enum_Visibilita_Importazione_Parallela
        Visualizza_tutto = 0
        Visualizza_con_fondo_grigio
        Non_visualizzare
    End Enum

    Public Governo_Clinico As String
    Public Governo_Clinico_XML As String

    Public Directory_Quick_Ipertensione As String
    Public Programma_Quick_Ipertensione As String
    Public Directory_Quick_Diabete As String
    Public Programma_Quick_Diabete As String
    Public Directory_Quick_RCV As String
    Public Programma_Quick_RCV As String
    Public Directory_Quick_BPCO As String
    Public Programma_Quick_BPCO As String
    Public Directory_Quick_Dislipidemie As String
    Public Programma_Quick_Dislipidemie As String

    Public Attiva_Quick_Ipertensione As String
    Public Attiva_Quick_Diabete As String
    Public Attiva_Quick_RCV As String
    Public Attiva_Quick_BPCO As String
    Public Attiva_Quick_Dislipidemie As String

    'E-mail

    Public ServerSMTP As String
    Public From As String
    Public UserName As String
    Public Password As String

    Public LAZIO_numero_max_pezzi_DPC_con_es_patologia As Integer

    Public LAZIO_riduzione_spesa_classi_ATC As String
    Public CAMPANIA_riduzione_spesa_classi_ATC As String

    Public Attiva_Tessera_Sanitaria As String

    'PDTA
    Public PDTA_nome_servizio As String = ""
    Public PDTA_nome_servizio_impact As String = ""
    Public PDTA_reset_after_download As String = "S"


    'DEFAULT 
    Public paziente_default_consenso_rete As String = "S"


    ''' <summary>
    ''' Plain get/set wrapper over the protected field, so the default of "S" comes from the field
    ''' initializer.
    ''' </summary>
    Public Property SISS_Attiva_Invio_certificati_INPS As String
        Get
            Return _SISS_Attiva_Invio_certificati_INPS
        End Get
        Set(ByVal value As String)
            _SISS_Attiva_Invio_certificati_INPS = value
        End Set
    End Property


    ''' <summary>
    ''' Fills every setting with a default. The backup and attachment folders come from [Global].GB,
    ''' so those values must be set before an instance is created.
    ''' </summary>
    Public Sub New()
        id = Nothing

        Modulo_Ricetta_Regionale = "Ricetta.xml"
        Modulo_Ricetta_Personale = "Personale.xml"
        Modulo_Certificato_Malattia = "Certificato INPS.xml"
        Modello_Fattura = "Fattura.rtf"
        Modello_Prestazione_Extra = "Prestazione_Extra.rtf"

        Modello_Scheda_Ricovero = "Ricovero.rtf"
        Config_Stampante_Dematerializzata = "pdf_dematerializzata.xml"
        ' The order of steps matters: nazionali_default(True) runs in the middle of this
        ' constructor, and the later assignments only set fields it does not touch.
        Codice_Regione = "03"

        URL_Prontuario = "web.provider.example/download/prontuario/"
        URL_Rete = "web.provider.example/ws01/"
        ' Uses the same address literal that load checks for.
        Rete_NoCrypt_Srvs = "172.16.43.30"
        TOP = "20"
        Dim s As String

        ' s is fixed here, so the following If always takes the Else branch: the folders come from
        ' [Global].GB, and Dir is computed but not used for them.
        s = "XP"
        If s = "VISTA" Then

            Dim Dir As String
            Dir = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            BackupDirectory = Mid(Dir, 1, 1) & ":\Cysalin\Backup\"
            Cartella_Allegati = Mid(Dir, 1, 1) & ":\Cysalin\Allegati\"
        Else
            Dim Dir As String
            ' My.Application.Info.DirectoryPath has no trailing separator, so one is appended.
            Dir = My.Application.Info.DirectoryPath & "\"
            If System.Diagnostics.Debugger.IsAttached Then
                Dir = "C:\Cysalin\JALNENORNet\Bin\"
            End If

            ' Both folders are read from global state when the instance is built, not when a file
            ' is loaded. A loaded file's own values still replace them through the base Load.
            BackupDirectory = [Global].GB.BackupDirectory
            Cartella_Allegati = [Global].GB.AllegatiDirectory
        End If

        ' Defaults to the user's Documents folder.
        Ricerca_Allegati = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        ' Adds a trailing backslash when one is missing. For example, a path ending in "Documents"
        ' becomes "Documents\", so file names can be appended directly. A path that already ends
        ' in "\" is left alone.
        If Right(Ricerca_Allegati, 1) <> "\" Then Ricerca_Allegati &= "\"


        Esenzione_IVA = "PRESTAZIONE SANITARIA ESENTE IVA - ART. 10 N.18 DEL DPR 633/72"
        Schermo = "2"
        Pannello = "2"
        Rete = "N"
        Rete_Mista_SELTAREN = "N"
        Rete_Mista_SELTAREN_Defaults = ""
        Copia_Locale = "N"
        Dimensione_Documenti = "131072" '(=128*1024) 
        Mesi_Esami = "3"
        Mesi_Ricette = "3"
        Mesi_Certificati = "3"
        Codifica_Esenzioni = "Nazionale"
        Scheda_Apertura = "Anagrafe"
        Apri_Coda_Stampa = "S"
        Coda_Stampa_Verifica_Periodica = "S"
        Coda_Stampa_Verifica_Periodica_Minuti = 2
        Coda_Stampa_Verifica_Apertura_Assistiti = "N"
        Coda_Stampa_Utilizza = False
        Mostra_Agenda = "N"
        Modalità_Singolo_Fascicolo = False
        Salvataggio_Automatico = False
        MostraIconaSesso = "N"

        Backup_compressi = False
        Backup_verifica_settimanale = True


        RETE_Usa_Socket = "S"
        RETE_Server_ADDR = "web.provider.example"
        RETE_Attiva_Log = "N"

        ' Passing True leaves Ese2_Farmaci_priorita_invalidita_su_reddito and
        ' Ese2_Esami_priorita_invalidita_su_reddito unassigned, so in a new instance they stay
        ' Nothing until a preset or a loaded file sets them.
        nazionali_default(True)

        Altri_Esami_Priorita = ""
        Esami_Laboratorio_Mostra_Solo_Validi = "N"
        Esami_Laboratorio_Priorita = ""
        Esami_Laboratorio_Cancella = "S"
        Altri_Esami_Mostra_Solo_Validi = "N"
        Altri_Esami_Cancella = "S"
        Esami_Mostra_Codice_Regionale = "S"
        Esami_Mostra_DM96 = "S"
        Esami_Mostra_Nota_In_Prescrizione = "S"

        Farmaci_Cancella_Non_Abituali = "S"
        Farmaci_Controllo_Nota_CUF = "S"
        Farmaci_Controllo_Allergie = "S"
        Farmaci_Controllo_Allergie_Quando = "Inserimento"
        Farmaci_Intestazione_Ricette_Ripetibili = "S"
        Farmaci_Intestazione_Ricette_Non_Ripetibili = "S"
        Farmaci_Richiedi_Intestazione = "N"
        Farmaci_Flag_Abituale = "S"
        Farmaci_Richiedi_Carta_Bianca = True
        Farmaci_Ricetta_Personale_Nuovo_Modo_Stampa = True
        Farmaci_Verifica_Generici = "S"
        Farmaci_AiC_Barcode_stampa = "N"
        Farmaci_AiC_Barcode_modo = "CP"
        Farmaci_Dicitura_Generico = "sostituibile con equivalente generico"
        Farmaci_Non_Sostituibile_Default = ""
        ' The default shows every parallel-import item normally.
        Farmaci_Visibilita_Importazione_Parallela = enum_Visibilita_Importazione_Parallela.Visualizza_tutto

        Interazioni_verifica_in_inserimento = True
        Interazioni_verifica_in_stampa = False
        timbro_stampa_timbro_da_archivio = "N"

        scadenza_esenzioni_avvisa_in_apertura_fascicolo = True
        ' Warn this many days before an exemption expires, when the opening warning is enabled.
        scadenza_esenzioni_avvisa_n_giorni_prima = 30

        INPS_stampa_copia_per_il_datore_di_lavoro = True
        INPS_attiva_telematici = "N"

        '################# ESE

        Messaggio_Fine_Stampa_Ricette = "N"

        Aggiungi_Nota_O_Quesito = "S"

        '################## VERIFICA AGGIORNAMENTI

        Verifica_Agg_JALNENOR = "S"
        Verifica_Agg_JALNENOR_sito = "http://web.provider.example/"

        Verifica_Agg_Prontuario = "S"

        Verifica_Aggiornamenti_Licenza = "S"

        SISS = "N"
        SISS_Prescrizione_Farmaci = "S"
        SISS_Prescrizione_Esami = "S"
        SISS_Ricette_Personali = "S"
        SISS_Cartella_Aggiornamenti = "c:\programmi\siss\prerequisiti\MySQL\data\Imp_test\SAU\"
        SISS_Elenco_Tabelle = "master.txt"
        SISS_Tabella_Prestazioni = "SELTAREN"
        SISS_File_Log = "LogSELTAREN.txt"
        SISS_Tipo_Utente = "medico"
        SISS_Programma_Servizi = "c:\programmi\siss\servsiss\servsiss.exe"
        SISS_Programma_Prescrizioni = "c:\programmi\siss\sebp\adapter\sebcom.exe"
        SISS_Secondi_Timeout = "90"  '1 minuto e mezzo
        SISS_Delega_Stampa = "N"
        SISS_Attiva_Log = "N"
        SISS_Agg_Assistito_In_Apertura = "S"
        SISS_Agg_Assistito_Ogni_X_Giorni = "14"
        SISS_Referti_Elaborazione_Automatica_In_Apertura = "S"
        SISS_Referti_Mesi_Da_Recuperare = 12
        SISS_Use_HTTP_Adaptor = "S"
        SISS_ricetta_elettronica = "N"

        '############### SISS LOMBARDIA
        Esenzione_E11_Lombardia = "S"

        Prestazioni_cicliche_per_ricetta = "6"

        Agenda_Intervallo = "15 minuti"
        Agenda_Visualizzazione = "giornaliera"
        Agenda_Modulo = "Appuntamento.rtf"

        Agenda_Dalle_Ore = "8"
        Agenda_Alle_Ore = "21"

        Agenda_Dalle_Ore_2 = "8"
        Agenda_Alle_Ore_2 = "21"

        Agenda_Dalle_Ore_3 = "8"
        Agenda_Alle_Ore_3 = "21"

        Agenda_Dalle_Ore_4 = "8"
        Agenda_Alle_Ore_4 = "21"

        Agenda_Dalle_Ore_5 = "8"
        Agenda_Alle_Ore_5 = "21"

        Agenda_Dalle_Ore_6 = "8"
        Agenda_Alle_Ore_6 = "21"

        Agenda_Dalle_Ore_7 = "8"
        Agenda_Alle_Ore_7 = "21"

        Agenda_Lunedi = "S"
        Agenda_Martedi = "S"
        Agenda_Mercoledi = "S"
        Agenda_Giovedi = "S"
        Agenda_Venerdi = "S"
        Agenda_Sabato = "N"
        Agenda_Domenica = "N"

        SOLE = "N"
        SOLE_Cartella_Integrazione = "C:\SOLE\"
        SOLE_Cartella_Allegati_Referti = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        SOLE_Cartella_Allegati_Referti &= "\JALNENORNet\Allegati\"
        SOLE_Attiva_Log = "N"
        SOLE_Numero_Ambulatorio = "0"
        SOLE_Avviso_Consenso = "S"
        SOLE_Avvia_In_Apertura = "N"
        ' The string is converted to a Date. It reads as the first day of the first month in both
        ' day-first and month-first order, so the current culture does not change the result.
        SOLE_Ultima_Lettura_Notifiche = "01/01/1800"
        SOLE_Elenchi_Diabete = "N"
        SOLE_Avviso_Conversione_Visite_In_Controllo = "S"
        SOLE_Invia_Farmaceutica = "S"
        SOLE_utilizza_JALNENOR2Sole = False

        Stampa_ICD9 = "N"
        Stampa_Solo_Principio = "N"
        Stampa_principio_attivo = enum_principio_attivo.principio_attivo_e_nome_commerciale
        Stampa_descrizione_gruppi_equivalenza = False
        Governo_Clinico = "N"
        Governo_Clinico_XML = "S"

        Directory_Quick_Ipertensione = ""
        Programma_Quick_Ipertensione = ""
        Directory_Quick_Diabete = ""
        Programma_Quick_Diabete = ""
        Directory_Quick_RCV = ""
        Programma_Quick_RCV = ""
        Directory_Quick_BPCO = ""
        Programma_Quick_BPCO = ""
        Directory_Quick_Dislipidemie = ""
        Programma_Quick_Dislipidemie = ""

        Attiva_Quick_Ipertensione = "N"
        Attiva_Quick_Diabete = "N"
        Attiva_Quick_RCV = "N"
        Attiva_Quick_BPCO = "N"
        Attiva_Quick_Dislipidemie = "N"

        Caratteri = "1"
        Fascicolo = "2"
        Zoom_Farmaci = "S"
        Zoom_Esami = "S"

        ServerSMTP = ""
        From = ""
        UserName = ""
        Password = ""

        ' Reassigns the same color values the field initializers already gave; ColorDIA is not
        ' part of Default_Color.
        Default_Color()

        LAZIO_numero_max_pezzi_DPC_con_es_patologia = 2

        ' ATC class prefixes kept as one comma-separated string with no spaces; any reader has to
        ' split it on commas.
        LAZIO_riduzione_spesa_classi_ATC = "C07AB,C08CA,C09AA,C09BA,C10AA,C10BA,M05BA,N06AB,C09CA,C09DA,C09DB,C09DX"
        CAMPANIA_riduzione_spesa_classi_ATC = "C09C,C09D"


        Attiva_Tessera_Sanitaria = "N"

        paziente_default_consenso_rete = "S"

        cataloghi_visualizza_regionale = "S"
        cataloghi_visualizza_ippocrate = "S"
        cataloghi_visualizza_personale = "S"
        disabilita_appropriatezza_prescrittiva = "S"
    End Sub

    ''' <summary>
    ''' Resets the prescription, exam, stamp-duty and exemption print settings to the national
    ''' values. The regional presets call it first so each one starts from the same base. Other
    ''' fields, such as Altri_Esami_Priorita and the "Mostra_Solo_Validi" flags, are not touched.
    ''' </summary>
    Public Sub nazionali_default(Optional ByVal initializing As Boolean = False)
        Esami_Laboratorio_Numero_Massimo = "8"
        Esami_Laboratorio_Stampa_Numero = "N"
        Esami_Laboratorio_Stampa_DM96 = "S"
        Esami_Laboratorio_Stampa_Codice_Regione = "N"
        Esami_Laboratorio_Controllo_Patologia = "N"
        Esami_Laboratorio_Controllo_Quesito = "S"
        Esami_Laboratorio_Precedenza_Patologia = "S"
        Esami_Laboratorio_Stampa_Codice_Priorita = "S"
        Esami_Laboratorio_Stampa_Ordine = "prezzo"
        Altri_Esami_Stampa_Priorita = "N"
        Altri_Esami_Raggruppamento = "Branca"
        Altri_Esami_Stampa_Codice_Priorita = "S"
        Altri_Esami_Stampa_Ordine = "prezzo"
        Altri_Esami_Numero_Massimo = "8"
        Altri_Esami_Stampa_Numero = "N"
        Altri_Esami_Stampa_DM96 = "S"
        Altri_Esami_Stampa_Codice_Regione = "N"
        Altri_Esami_Controllo_Patologia = "N"
        Altri_Esami_Controllo_Quesito = "S"
        Esami_Quesito_Nota = "N"
        Esami_Stampa_In_Colonna = True
        Esami_Stampa_Barcode_Rimborso = "N"
        Bollo = 2
        Limite_Bollo = 77.47

        'farmaci
        Farmaci_Numero_Massimo = "2"
        Farmaci_Numero_Massimo_Con_Esenzione = "3"
        Farmaci_Stampa_Dose = "S"
        Farmaci_Controllo_Patologia = "N"
        Farmaci_Controllo_Quesito = "S"

        'Esenzioni
        Ese_Barra_R_Esami_Reddito_E_Patologia = "S"
        Ese_Stampa_Patologia_Esami_Reddito_E_Patologia = "N"
        Ese_Stampa_Stato_Esami_Reddito_E_Patologia = "S"

        Ese_Barra_R_Farmaci_Invalidita_Totale_E_Patologia = "N"
        Ese_Barra_R_Farmaci_Reddito_E_Patologia = "S"

        Ese_Stampa_Stato_Farmaci_Invalidita_Totale_E_Patologia = "S"
        Ese_Stampa_Stato_Farmaci_Reddito_E_Patologia = "S"

        Ese_Stampa_Patologia_Farmaci_Invalidita_Totale_E_Patologia = "N"
        Ese_Stampa_Patologia_Farmaci_Reddito_E_Patologia = "N"

        Ese_Aggiunta_Farmaci_Invalidita_Totale_E_Patologia = ""
        Ese_Aggiunta_Farmaci_Reddito_E_Patologia = ""

        Ese_Barra_Esenzione_Se_Non_Presente = "N"
        Ese_Non_Barrare_Non_Esente = "N"
        Ese_Non_Stampare_Provincia_Asl = "N"
        Ese_Riempimento_Note = "0"
        Ese_Allineamento_Note = "D"
        Ese_Riempimento_Pezzi = "0"
        Ese_Allineamento_Pezzi = "D"
        Ese_Pezzi_Max_Farmaci_Invalidita_Totale_E_Patologia = "2"

        ' When called from the constructor, initializing is True and the two Ese2 priority flags
        ' are skipped. Called with no argument, as the presets do, it resets both to "N" before
        ' the preset applies its own values.
        If Not initializing Then
            Ese2_Farmaci_priorita_invalidita_su_reddito = "N"
            Ese2_Esami_priorita_invalidita_su_reddito = "N"
        End If

        Ese_Prefisso_Gravidanza = "M"
    End Sub

    ''' <summary>
    ''' Lombardy preset: after the national reset it raises the piece limit for total disability
    ''' plus pathology to "3", adds "0A" to that exemption, and prints the pathology instead of the
    ''' status for income plus pathology. It also gives disability priority over income for drugs
    ''' only.
    ''' </summary>
    Public Sub lombardia_preset()
        nazionali_default()

        Ese_Pezzi_Max_Farmaci_Invalidita_Totale_E_Patologia = "3"
        Ese_Aggiunta_Farmaci_Invalidita_Totale_E_Patologia = "0A"

        Ese_Stampa_Stato_Farmaci_Reddito_E_Patologia = "N"
        Ese_Stampa_Patologia_Farmaci_Reddito_E_Patologia = "S"

        Ese2_Farmaci_priorita_invalidita_su_reddito = "S"
        Ese2_Esami_priorita_invalidita_su_reddito = "N"
    End Sub

    ''' <summary>
    ''' Emilia-Romagna preset: after the national reset it changes how exemptions print, sets exam
    ''' priority to "D", and makes searches show only valid exams. Because of that last change it
    ''' shows a modal warning.
    ''' </summary>
    Public Sub emiliaromagna_preset()
        nazionali_default()

        Ese_Barra_R_Esami_Reddito_E_Patologia = "N"
        Ese_Stampa_Stato_Esami_Reddito_E_Patologia = "N"
        Ese_Stampa_Patologia_Esami_Reddito_E_Patologia = "S"

        Ese_Stampa_Stato_Farmaci_Invalidita_Totale_E_Patologia = "N"
        Ese_Stampa_Patologia_Farmaci_Invalidita_Totale_E_Patologia = "S"

        Ese_Pezzi_Max_Farmaci_Invalidita_Totale_E_Patologia = "3"

        Altri_Esami_Mostra_Solo_Validi = "S"
        Esami_Laboratorio_Mostra_Solo_Validi = "S"

        Esami_Laboratorio_Priorita = "D"
        Altri_Esami_Priorita = "D"


        ' The warning is application-modal and blocks until the user closes it. It is shown every
        ' time this preset runs, including during non-interactive use.
        MsgBox("Attenzione! Il programma è stato impostato per NASCONDERE tutte le prestazioni non appartenenti al catalogo SOLE, ivi comprese le prestazioni scadute, non più valide o aggiunte manualmente nel catalogo." & vbCrLf & vbCrLf & "Per riattivarne la visualizzazione andare nella scheda ""Esami"" e deselezionare l'opzione ""Nella ricerca degli esami mostra solo quelli validi"" dalle colonne ""Esami laboratorio"" ed ""Altri esami""", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Impostazione obbligatoria SOLE")

    End Sub

    ''' <summary>
    ''' Molise preset: the national reset, then the refund barcode is turned on for exam printing.
    ''' </summary>
    Public Sub molise_preset()
        nazionali_default()
        Esami_Stampa_Barcode_Rimborso = "S"
    End Sub

    ''' <summary>
    ''' Veneto preset: the national reset, then the pregnancy prefix is changed from "M" to "4".
    ''' </summary>
    Public Sub veneto_preset()
        nazionali_default()
        Ese_Prefisso_Gravidanza = "4"
    End Sub
    ''' <summary>
    ''' Sicilia preset: the national reset, then AIC barcode printing is turned on.
    ''' Farmaci_AiC_Barcode_modo is set to "CP", the same value as the constructor default.
    ''' </summary>
    Public Sub sicilia_preset()
        nazionali_default()
        Farmaci_AiC_Barcode_stampa = "S"
        Farmaci_AiC_Barcode_modo = "CP"

    End Sub


    ''' <summary>
    ''' Restores six of the window background colors to their built-in values, in the same ARGB text
    ''' format as the field initializers.
    ''' </summary>
    Public Sub Default_Color()
        ColorPDS = System.Drawing.Color.SpringGreen.ToArgb.ToString
        ColorABC = System.Drawing.Color.WhiteSmoke.ToArgb.ToString
        ColorHBC = System.Drawing.Color.FromArgb(255, 255, 255, 128).ToArgb.ToString
        ColorELL = System.Drawing.Color.LemonChiffon.ToArgb.ToString
        ColorELN = System.Drawing.Color.LightBlue.ToArgb.ToString
        ColorENV = System.Drawing.Color.Pink.ToArgb.ToString
    End Sub

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy: value fields are duplicated and reference fields are
    ''' shared. Strings cannot be changed in place, so reassigning a text setting on the copy does
    ''' not affect the original.
    ''' </summary>
    Public Function clone() As Data_Parametri
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Treats an empty or all-whitespace padding setting as "0". For example, "  " returns "0",
    ''' while "X" is returned unchanged. Ese_Riempimento_Note must not be Nothing, because Trim is
    ''' called on it.
    ''' </summary>
    Public Function get_Ese_Riempimento_Note() As String
        If Me.Ese_Riempimento_Note.Trim = "" Then
            Return "0"
        Else
            Return Me.Ese_Riempimento_Note
        End If
    End Function


    ''' <summary>
    ''' Repairs three SISS paths in obj that do not exist on disk, choosing one of two install roots
    ''' for each. Paths that already exist are left as they are.
    ''' </summary>
    Private Sub verifica_cartelle_siss(ByRef obj As Data_Parametri)
        Dim percorso_siss9 As String = "C:\Programmi\SISS"
        Dim percorso_siss94 As String = "C:\Appsiss\SISS"

        ' Tests the folder with Directory.Exists. The two program paths below are tested with
        ' File.Exists.
        If Not IO.Directory.Exists(obj.SISS_Cartella_Aggiornamenti) Then
            ' When version_check.versione.minore returns True for [Global].verSISS against
            ' "9.4.00", the first root is used; otherwise the second. Each replacement path keeps
            ' the same relative part under its root.
            If version_check.versione.minore([Global].verSISS, "9.4.00") Then
                obj.SISS_Cartella_Aggiornamenti = percorso_siss9 & "\prerequisiti\MySQL\data\Imp_test\SAU\"
            Else
                obj.SISS_Cartella_Aggiornamenti = percorso_siss94 & "\prerequisiti\MySQL\data\Imp_test\SAU\"
            End If
        End If

        ' The same two-root rule is applied to the prescriptions program.
        If Not IO.File.Exists(obj.SISS_Programma_Prescrizioni) Then
            If version_check.versione.minore([Global].verSISS, "9.4.00") Then
                obj.SISS_Programma_Prescrizioni = percorso_siss9 & "\sebp\adapter\sebcom.exe"
            Else
                obj.SISS_Programma_Prescrizioni = percorso_siss94 & "\sebp\adapter\sebcom.exe"
            End If
        End If

        ' The same two-root rule is applied to the services program.
        If Not IO.File.Exists(obj.SISS_Programma_Servizi) Then
            If version_check.versione.minore([Global].verSISS, "9.4.00") Then
                obj.SISS_Programma_Servizi = percorso_siss9 & "\servsiss\servsiss.exe"
            Else
                obj.SISS_Programma_Servizi = percorso_siss94 & "\servsiss\servsiss.exe"
            End If
        End If
    End Sub
End Class

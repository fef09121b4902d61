Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Classe di base del Global che contiene variabili e funzionalità senza compromettere il Global principale.
''' Qui tutto quello che può essere transiente e non è soggetto a modifiche di tipizzazione e/o nomi
''' NB: non spaventarsi per la dimensione del file
''' </summary>
''' <remarks></remarks>
Public MustInherit Class Data_Global_base

    ''' <summary>
    ''' se true sto in debug
    ''' </summary>
    ''' <remarks></remarks>
    Public Debug As Boolean

    ''' <summary>
    ''' connessione al DB con i dati degli assistiti
    ''' </summary>
    ''' <remarks></remarks>
    Public MyDB As SQL

    ''' <summary>
    ''' connessione al DB con i dati delle tabelle
    ''' </summary>
    ''' <remarks></remarks>
    Public MyTB As SQL

    ''' <summary>
    ''' File del timbro da cui prendere i dati del titolare.
    ''' </summary>
    Public timbro As String

    ''' <summary>
    ''' nome del file di cui è stato importato il timbro
    ''' </summary>
    ''' <remarks></remarks>
    Public timbro_nome As String

    ''' <summary>
    ''' nome autorizzazione che indica se il timbro è arrivato via eMIR o altra procedura
    ''' </summary>
    ''' <remarks></remarks>
    Public timbro_autorizza As String

    ''' <summary>
    ''' contenuto dell'ultimo importa timbro... usato in varie routine da qualche parte... grr...
    ''' </summary>
    Public timbro_xml As String

    ''' <summary>
    ''' NAME label da abbinare al campo timbro_xml. :/
    ''' </summary>
    Public timbro_xml_nome As String

    ''' <summary>
    ''' release attuale
    ''' </summary>
    Public release As String

    ''' <summary>
    ''' copia dei dati medici da prendere eventualmente dal file di rete
    ''' </summary>
    Public DataSetRete As DataSet

    ''' <summary>
    ''' riporta l'informazione se il programma è abilitato a base dati paziente
    ''' </summary>
    ''' <remarks></remarks>
    Public Abbonato_Base As String

    ''' <summary>
    ''' indicatore di abbonamento - è una stringa per problemi con l'update globale... 
    ''' ...bisogna aggiungere il campo alla struttura della tabella parametri
    ''' </summary>
    Public Abbonato_Rete As String

    ''' <summary>
    ''' riporta l'informazione se il programma è abilitato al prontuario
    ''' </summary>
    ''' <remarks></remarks>
    Public Abbonato_Prontuario As String

    ''' <summary>
    ''' riporta l'informazione se il programma è abilitato al sole GP
    ''' </summary>
    Public Abbonato_SOLE As String

    ''' <summary>
    ''' Abilita quest'utente a scrivere il log delle registrazioni importate dalla rete
    ''' </summary>
    ''' <remarks></remarks>
    Public log_rete As Boolean = False

    ''' <summary>
    ''' Abilita quest'utente a scrivere il log delle registrazioni inserite mancualmente nel prontuario
    ''' </summary>
    ''' <remarks></remarks>
    Public log_inserts As Boolean = False

    ''' <summary>
    ''' Abilita quest'utente a scrivere il log delle registrazioni cancellate dal prontuario
    ''' </summary>
    ''' <remarks></remarks>
    Public log_deletes As Boolean = False

    ''' <summary>
    ''' Abilita quest'utente a scrivere il log delle registrazioni aggiornate manualmente nel prontuario
    ''' </summary>
    ''' <remarks></remarks>
    Public log_updates As Boolean = False

    ''' <summary>
    ''' file in cui scrivere il log delle registrazioni inserite dalla rete
    ''' </summary>
    Public log_rete_file As String = ""

    ''' <summary>
    ''' file in cui scrivere il log delle registrazioni inserite manualmente
    ''' </summary>
    ''' <remarks></remarks>
    Public log_inserts_file As String = ""

    ''' <summary>
    ''' file in cui scrivere il log delle registrazioni cancellate
    ''' </summary>
    Public log_deletes_file As String = ""

    ''' <summary>
    ''' file in cui scrivere il log delle registrazioni aggiornate manualmente
    ''' </summary>
    Public log_updates_file As String = ""

    ''' <summary>
    ''' handler to main form
    ''' </summary>
    Public myMDI As Form

    ''' <summary>
    ''' I dati generati dal prontuario.
    ''' </summary>
    ''' <remarks></remarks>
    Public dati_prontuario As New helper_prontuario

    ''' <summary>
    ''' Rappresenta e tiene traccia della struttura dei dati della rete includendo il file di rete, il codice, la cartella ed il file di risposta
    ''' </summary>
    ''' <remarks></remarks>
    Public medicina_di_rete As New data_rete

    ''' <summary>
    ''' directory da cui parte l'eseguibile (NON necessariamente "c:\jalnenor.net\bin\")
    ''' </summary>
    Public ProgramDirectory As String

    ''' <summary>
    ''' directory Config (sempre "c:\jalnenor.net\program\bin\config")
    ''' </summary>
    Public ConfigDirectory As String

    Public SetupDirectory As String

    ''' <summary>
    ''' serverse per memorizzare la configurazione in registri appositi.
    ''' </summary>
    ''' <remarks></remarks>
    Public ApplicationDirectory As String

    ''' <summary>
    ''' directory Modelli (sempre "c:\jalnenor.net\program\bin\Modelli")
    ''' </summary>
    Public ModelliDirectory As String

    ''' <summary>
    ''' directory Documenti (sempre "c:\Cysalin\Documenti")
    ''' </summary>
    Public DocumentiDirectory As String

    ''' <summary>
    ''' Path di installazione 
    ''' </summary>
    Public DatiDirectory As String

    ''' <summary>
    ''' Path di installazione degli script / eseguibili di installazione
    ''' </summary>
    Public ScriptDirectory As String

    ''' <summary>
    ''' Path di installazione dei tools (utilizzabili via applicativo)
    ''' </summary>
    Public ScriptToolsDirectory As String

    ''' <summary>
    ''' Path di installazione
    ''' </summary>
    Public InstallationDirectory As String

    ''' <summary>
    ''' Path di installazione del sole GP
    ''' </summary>
    Public SoleDirectory As String

    ''' <summary>
    ''' Path della configurazione delle regole regionali
    ''' </summary>
    Public RegoleRegionaliDirectory As String

#Region "REGISTRY KEYS"
    ''' <summary>
    ''' The registry keys are joined by plain concatenation, e.g. registryHKLM + registryConfigKey,
    ''' so each keeps its trailing "\".
    ''' </summary>
    Public Const registryHKLM As String = "HKEY_LOCAL_MACHINE\"
    Public Const registryBaseKey As String = "SOFTWARE\VALVIVEX\JALNENOR\"
    Public Const registryConfigKey As String = "SOFTWARE\VALVIVEX\JALNENOR\Config\"
    Public Const registryIntegrazioniKey As String = "SOFTWARE\VALVIVEX\JALNENOR\Integrazioni\"
    Public Const registryValvivexKey As String = "SOFTWARE\VALVIVEX\JALNENOR\SOFTWARE\VALVIVEX\"
#End Region

    ''' <summary>
    ''' Path di installazione dei backup
    ''' </summary>
    Public BackupDirectory As String

    ''' <summary>
    ''' Path di installazione del prontuario
    ''' </summary>
    Public ProntuarioDirectory As String

    ''' <summary>
    ''' Path di installazione del temp
    ''' </summary>
    Public TempDirectory As String

    ''' <summary>
    ''' Path di installazione degli help
    ''' </summary>
    Public HelpDirectory As String

    ''' <summary>
    ''' Path di installazione delle note AIFA
    ''' </summary>
    Public NoteDirectory As String

    ''' <summary>
    ''' Path di installazione degli allegati
    ''' </summary>
    Public AllegatiDirectory As String

    ''' <summary>
    ''' La connessione predefinita
    ''' </summary>
    Public ConnessionePredefinita As String

    ''' <summary>
    ''' Il file di connessione aperto attualmente.
    ''' </summary>
    ''' <remarks></remarks>
    Public ConnessioneAperta As String = ""

    ''' <summary>
    ''' file che contiene le impostazioni predefinite del titolare
    ''' </summary>
    ''' <remarks></remarks>
    Public ConfigTitolare As String

    ''' <summary>
    ''' Path di installazione dell'interfaccia pc/mef
    ''' </summary>
    ''' <remarks></remarks>
    Public SeltarenMefDirectory As String

    ''' <summary>
    ''' nome del computer su cui il programma gira
    ''' </summary>
    Public MachineName As String

    ''' <summary>
    ''' Questa istanza ti permette di accedere ad ogni informazione del titolare senza
    ''' doverlo leggere dal database ogni volta
    '''
    ''' </summary>
    ''' <remarks></remarks>
    Public obj_Titolare As Data_Titolare

    ''' <summary>
    ''' Informazione di errore generato dagli helpers. Utilizzato per l'import del SOLE GP.
    ''' </summary>
    ''' <remarks></remarks>
    Public errorMessage As String

    ''' <summary>
    ''' serve a limitare la quantita' di record in una lista
    ''' </summary>
    Public SQL_Top As String

    ''' <summary>
    ''' True se si sta facendo la login, false altrimenti. Da porre a False nell'evento form_load della prima finestra
    ''' </summary>
    ''' <remarks></remarks>
    Public swLogin As String

    ''' <summary>
    ''' Il codice dell'assistito attivo. Impostandolo viene letto l'assistito e reso attivo.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property codiceAssistito(Optional ByVal invocaActionPazienteAttivo As Boolean = True) As Guid
        Get
            ' With no active patient the result is Guid.Empty, so callers test for Empty rather
            ' than Nothing.
            If pazienteAttivo(True) IsNot Nothing Then
                Return pazienteAttivo(True).id_assistito
            Else
                Return Guid.Empty
            End If
        End Get
        Set(ByVal value As Guid)
            ' A Guid.Empty code still installs a new blank record as the active patient, with no
            ' read. It never installs Nothing. Any other code is read through MyDB, so the patient
            ' connection must be open first.
            Dim paziente As New Record_Assistito_Anagrafica
            If Not value.Equals(Guid.Empty) Then paziente.ReadByGuid(value, MyDB)
            ' The optional flag only matters on assignment. The getter always passes True whatever
            ' the caller gives.
            pazienteAttivo(invocaActionPazienteAttivo) = paziente
        End Set
    End Property

    Private _UtenteLoggato As Record_Utenti

    ''' <summary>
    ''' Questa rappresenta l'utente loggato. Viene settato una sola volta alla login,
    ''' per evitare sovrascritture. Serve PRINCIPALMENTE per stampare in intestazione
    ''' il nome dell loggato...
    ''' 
    ''' Nota inoltre che qualsiasi modifica qui non si ripercuote su File/Utenti,
    ''' e questo a causa di assenza di chiave, e potrebbe causare casini in futuro
    ''' </summary>
    ''' <remarks></remarks>
    Public Property UtenteLoggato As Record_Utenti
        Get
            Return _UtenteLoggato
        End Get
        Set(ByVal value As Record_Utenti)
            ' The field is stored before the event is raised, so handlers that read UtenteLoggato
            ' already see the new user. The event fires on every assignment, even the same user
            ' again.
            _UtenteLoggato = value
            ' A record whose cognome_e_nome is empty counts as a logout, the same as Nothing.
            If _UtenteLoggato Is Nothing OrElse _UtenteLoggato.cognome_e_nome = "" Then
                GlobalEvents.raiseUserLoggedOut()
            Else
                GlobalEvents.raiseUserLoggedIn(_UtenteLoggato)
            End If
        End Set
    End Property

    Private _UtenteAttivo As Record_Utenti
    ''' <summary>
    ''' Fornisce il nominativo dell'utente attivo se presente. Altrimenti rimanda
    ''' tutto alla login standard
    ''' </summary>
    ''' <remarks></remarks>
    Public Property UtenteAttivo As Record_Utenti
        Get
            ' Until an active user is assigned, or after it is set back to Nothing, this returns
            ' the logged-in user.
            If _UtenteAttivo Is Nothing Then
                Return UtenteLoggato
            Else
                Return _UtenteAttivo
            End If
        End Get
        Set(ByVal value As Record_Utenti)
            _UtenteAttivo = value
        End Set
    End Property

#Region "Codice fiscale utente connesso"
    ''' <summary>
    ''' il codice fiscale dell'utente connesso al database paziente.
    ''' Inizialmente popolato con l'utente, poi con l'UtenteAttivo
    ''' </summary>
    ''' <remarks></remarks>
    Public CodiceFiscaleUtente As String
#End Region

    ''' <summary>
    ''' flag che indica se lo script deve spegnersi da solo o meno
    ''' </summary>
    Public swThread As Boolean

    ''' <summary>
    ''' flag per distinguere jalnenor da jalnenor-sole
    ''' </summary>
    Public Sole As Boolean

    ''' <summary>
    ''' numero di versione del cliente jalnenor-sole
    ''' </summary>
    Public Sole_versione_PD As String

    ''' <summary>
    ''' sessione corrente in uso
    ''' </summary>
    ''' <remarks></remarks>
    Public SISSsessionID As Guid

    ''' <summary>
    ''' Azzera l'utente loggato e l'utente attivo
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub resetUtenti()
        ' Goes through the property so the logout event is raised. The active user is cleared on
        ' the field and raises nothing.
        UtenteLoggato = Nothing
        _UtenteAttivo = Nothing
    End Sub

    ''' <summary>
    ''' Crea una copia del Global con copie delle connessioni, dei dati di rete e degli utenti
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Function clone() As Data_Global
        ' MemberwiseClone makes a shallow copy, so every reference field not replaced below stays
        ' shared between the two globals. This includes dati_prontuario, whose cached lookups are
        ' then filled by both, and myMDI. The lines below need MyDB, MyTB, DataSetRete,
        ' obj_Titolare, medicina_di_rete and UtenteLoggato to be set before clone is called.
        Dim copia As Data_Global = CType(Me.MemberwiseClone(), Data_Global)
        copia.MyDB = MyDB.clone()
        copia.MyTB = MyTB.clone()
        ' DataSet.Clone copies the schema only, with no rows. The loop below copies the rows of
        ' the first table alone, so any other table comes out empty in the copy.
        copia.DataSetRete = DataSetRete.Clone()
        If DataSetRete.Tables.Count > 0 Then
            For i As Integer = 0 To DataSetRete.Tables(0).Rows.Count - 1
                With copia.DataSetRete.Tables(0)
                    Dim riga As DataRow = .NewRow()
                    ' Cell values are copied shallowly into a new row of the copy's table, so
                    ' adding rows here leaves the original table unchanged.
                    riga.ItemArray = CType(DataSetRete.Tables(0).Rows(i).ItemArray.Clone(), Object())
                    .Rows.Add(riga)
                End With
            Next
        End If
        copia.obj_Titolare = obj_Titolare.clone()
        copia.medicina_di_rete = medicina_di_rete.clone()
        ' Assigning through the property rather than the field means cloning raises the logged-in
        ' or logged-out event again, for the copy's user.
        copia.UtenteLoggato = CType(UtenteLoggato.clone(), Record_Utenti)
        ' When no active user is set, the copy keeps Nothing and falls back to its own cloned
        ' UtenteLoggato.
        If Not IsNothing(_UtenteAttivo) Then copia._UtenteAttivo = CType(_UtenteAttivo.clone(), Record_Utenti)
        Return copia
    End Function

    ''' <summary>
    ''' Da leggere prima dell'update globale... e' un secchione di vecchie variabili che esistevano da tanto tempo...
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub Init()
        ' Debug starts as True. Anything that should run in release mode has to reset it after
        ' Init.
        Debug = True

        ' Only these two subscriptions get an explicit "N". Abbonato_Base and Abbonato_SOLE remain
        ' Nothing until loaded.
        Abbonato_Rete = "N"
        Abbonato_Prontuario = "N"

        ''' Stacco il path effettivo di installazione e di configurazione dall'eseguibile
        ApplicationDirectory = My.Computer.Registry.GetValue(registryHKLM + registryConfigKey, "application_directory", "C:\Cysalin\JALNENORNet\Bin\")

        ' Under network deployment the executable runs from the deployment cache. All folders are
        ' then fixed under the drive of application_directory, and InstallationDirectory stays
        ' unset.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
            ProgramDirectory = ApplicationDirectory
            ' Takes the first character as the drive letter, e.g. "D:\Prog\Bin\" gives "D" and
            ' data goes to "D:\...\MSSQL\".
            Dim drive As String = Mid(ProgramDirectory, 1, 1)
            DatiDirectory = drive & ":\Cysalin\MSSQL\"
            TempDirectory = drive & ":\Cysalin\Temp\"
            BackupDirectory = drive & ":\Cysalin\Backup\"
            AllegatiDirectory = drive & ":\Cysalin\Allegati\"
            DocumentiDirectory = drive & ":\Cysalin\Documenti\"
            ModelliDirectory = drive & ":\Cysalin\JALNENORNet\Modelli\"
            SetupDirectory = drive & ":\Cysalin\JALNENORNet\Setup\"
            ConfigDirectory = drive & ":\Cysalin\JALNENORNet\Config\"
            ScriptDirectory = drive & ":\Cysalin\JALNENORNet\Script\"
            ScriptToolsDirectory = drive & ":\Cysalin\JALNENORNet\Script\Tools\"
            SeltarenMefDirectory = drive & ":\Cysalin\SeltarenMef\"
            HelpDirectory = drive & ":\Cysalin\JALNENORNet\Help\"
            NoteDirectory = drive & ":\Cysalin\JALNENORNet\AIFA\"
            SoleDirectory = drive & ":\Cysalin\Sole\"
            RegoleRegionaliDirectory = drive & ":\Cysalin\JALNENORNet\Regole_Regionali\"

            ConfigTitolare = ConfigDirectory & "Predefinito.titolare.xml"
            ConfigParametri = ConfigDirectory & "Predefiniti.parametri.xml"

        Else
            ' Folders are derived from application_directory's parents. For "C:\A\B\Bin\",
            ' ProgramDirectory is "C:\A\B\" and InstallationDirectory is "C:\A\". The path needs
            ' at least two parent levels, otherwise Parent.Parent is Nothing.
            Dim di As New DirectoryInfo(ApplicationDirectory)
            ProgramDirectory = di.Parent.FullName & "\"
            InstallationDirectory = di.Parent.Parent.FullName & "\"
            ' Every folder ends with "\" so callers can append file names directly. Keep the
            ' trailing separator when adding new ones.
            DatiDirectory = InstallationDirectory & "MSSQL\"
            TempDirectory = InstallationDirectory & "Temp\"
            BackupDirectory = InstallationDirectory & "Backup\"
            AllegatiDirectory = InstallationDirectory & "Allegati\"
            DocumentiDirectory = InstallationDirectory & "Documenti\"
            ModelliDirectory = ProgramDirectory & "Modelli\"
            SetupDirectory = ProgramDirectory & "Setup\"
            ConfigDirectory = ProgramDirectory & "Config\"
            ScriptDirectory = ProgramDirectory & "Script\"
            ScriptToolsDirectory = ProgramDirectory & "Script\Tools\"
            SeltarenMefDirectory = InstallationDirectory & "SeltarenMef\"
            HelpDirectory = ProgramDirectory & "Help\"
            NoteDirectory = ProgramDirectory & "AIFA\"
            SoleDirectory = InstallationDirectory & "Sole\"
            RegoleRegionaliDirectory = ProgramDirectory & "Regole_Regionali\"

            ConfigTitolare = ConfigDirectory & "Predefinito.titolare.xml"
            ConfigParametri = ConfigDirectory & "Predefiniti.parametri.xml"
        End If

        ' Just a file name, unlike ConfigTitolare which is a full path.
        ConnessionePredefinita = "Predefinita.connessione.xml"
        MachineName = System.Environment.MachineName
        obj_Parametri = New Data_Parametri()
        ' Only the presence of the file matters. Its content is never read.
        beta_release = System.IO.File.Exists(ApplicationDirectory & "beta.txt")
        Sole = False
    End Sub

    ''' <summary>
    ''' Works on the passed global, not on Me. The previous MyDB is replaced even when opening
    ''' fails, leaving an unopened connection in oGB.
    ''' </summary>
    Public Function apri_connessione_pazienti(ByVal file_connessione As String, ByRef oGB As Data_Global) As Boolean
        ' connessione al database paziente
        oGB.MyDB = New SQL(oGB)
        oGB.MyDB.setConnection(file_connessione, SQL.enConnectionType.assistiti)
        Dim x As String = oGB.MyDB.open()
        ' open returns exactly "OK" on success. Any other text is an error message and is shown to
        ' the user as is.
        If x <> "OK" Then
            MsgBox(x, MsgBoxStyle.Critical, "Errore!")
            Return False
        Else
            ' ConnessioneAperta changes only after a successful open. The owner data is then
            ' loaded through the new connection, so readTitolare must follow open.
            oGB.ConnessioneAperta = file_connessione
            oGB.MyDB.readTitolare()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same pattern as the patient connection. ConnessioneAperta is not touched here and keeps
    ''' tracking the patient file only.
    ''' </summary>
    Public Function apri_connessione_tabelle(ByVal file_connessione As String, ByRef oGB As Data_Global) As Boolean
        ' connessione al database prontuario
        oGB.MyTB = New SQL(oGB)
        oGB.MyTB.setConnection(file_connessione, SQL.enConnectionType.prontuario)
        Dim x As String = oGB.MyTB.open()
        If x <> "OK" Then
            MsgBox(x, MsgBoxStyle.Critical, "Errore!")
            Return False
        Else
            Return True
        End If
    End Function


End Class

''' <summary>
''' rappresenta e tiene traccia della struttura dei dati della rete
''' </summary>
''' <remarks></remarks>
Public Class data_rete
    ''' <summary>
    ''' configurazione / cartella da cui leggere i dati
    ''' </summary>
    ''' <remarks></remarks>
    Public config_rete As Record_Config

    ''' <summary>
    ''' codice correntemente usato o da resettare... va in combinazione con oGB.Titolare_Archivio_Rete... :/
    ''' </summary>
    Public Titolare_Archivio_Rete As String

    ''' <summary>
    ''' config_rete is deep-copied only when present. Nothing stays Nothing. The string field can be
    ''' shared because strings are immutable.
    ''' </summary>
    Public Function clone() As data_rete
        Dim output As New data_rete
        If config_rete IsNot Nothing Then
            output.config_rete = config_rete.clone()
        Else
            output.config_rete = config_rete
        End If
        output.Titolare_Archivio_Rete = Titolare_Archivio_Rete
        Return output
    End Function

End Class

''' <summary>
''' Provvede a memorizzare le informazioni del prontuario.
''' </summary>
''' <remarks></remarks>
Public Class helper_prontuario

#Region "DPC"
    ''' <summary>
    ''' Tiene i codici di particolarita del piano terapeutico riguardanti le malattie croniche
    ''' </summary>
    ''' <remarks></remarks>
    Private _particolarita_DPC As New Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Default property, so an instance indexed by ASL code returns the DPC list. The first access
    ''' per code queries Qy and caches the result. Later accesses return the same List instance, so
    ''' changes made by callers alter the cache. A Nothing result is cached too and not queried
    ''' again.
    ''' </summary>
    Default Public Property codici_particolarita_DPC(ByVal codice_asl6 As String) As List(Of String)
        Get
            'se non contiene l'elemento (chiave)
            If Not _particolarita_DPC.ContainsKey(codice_asl6) Then
                'lo setta
                _particolarita_DPC(codice_asl6) = Qy.get_codici_dpc(codice_asl6)
            End If
            'e ritorna l'item al codice ricevuto
            Return _particolarita_DPC(codice_asl6)
        End Get
        Set(ByVal value As List(Of String))
            ' Replaces the cached entry for that code without querying.
            _particolarita_DPC(codice_asl6) = value
        End Set
    End Property
#End Region

#Region "DD"
    ''' <summary>
    ''' Tiene i codici piu le descrizioni delle particolarita di distribuzione diretta che riguardano
    ''' le malattie croniche
    ''' </summary>
    ''' <remarks></remarks>
    Private _particolarita_DD As New Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Same per-code cache as the DPC codes, including caching a Nothing result.
    ''' </summary>
    Public Property codici_particolarita_DD(ByVal codice_asl6 As String) As List(Of String)
        Get
            'se non contiene l'elemento (chiave)
            If Not _particolarita_DD.ContainsKey(codice_asl6) Then
                'lo setta
                _particolarita_DD(codice_asl6) = Qy.get_codici_distribuzione_diretta(codice_asl6)
            End If
            'e ritorna l'item al codice ricevuto
            Return _particolarita_DD(codice_asl6)
        End Get
        Set(ByVal value As List(Of String))
            _particolarita_DD(codice_asl6) = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Restituisce le particolarita' di tipo piano terapeutico (incluso privati)
    ''' </summary>
    ''' <remarks></remarks>
    Private _particolarita_PT As List(Of String)

    Public Property codici_particolarita_PT() As List(Of String)
        Get
            ' Nothing means not loaded yet. Unlike the per-code caches, a Nothing result is
            ' queried again on every access. Assigning Nothing forces a reload.
            If _particolarita_PT Is Nothing Then
                'lo costruisce
                _particolarita_PT = Qy.get_codici_piani_terapeutici()
            End If
            Return _particolarita_PT
        End Get
        Set(ByVal value As List(Of String))
            _particolarita_PT = value
        End Set
    End Property
End Class

''' <summary>
''' Scheda geriatrica. Dove e' stata utilizzata?
''' </summary>
''' <remarks></remarks>
Public Class Data_Scheda_Geriatrica
    Inherits SerializableData

    Public Class Dati_Anagrafici
        Public Cognome As String
        Public Nome As String
        Public Comune_Nascita As String
        Public Provincia_Nascita As String
        Public Data_Nascita As DateTime ' Date
        Public Indirizzo As String
        Public Comune As String
        Public Cap As String
        Public Provincia As String
        Public Codice_Fiscale As String
        Public Numero_Libretto As String
        Public Stato_Civile As String
        Public Telefono As String
        Public Sesso As String
    End Class

    Public Class Terapia
        Public Farmaco As String
        Public Dosaggio As String
    End Class

    Public Class Anamnesi_Assistito
        Public Peso As String
        Public Altezza As String
        Public Dentatura As String
        Public Cavo_Orale As String
        Public Rischio_Ipotensione_Ortostatica As String
        Public Deficit_Vista As String
        Public Deficit_Udito As String
        Public Incontinenza As String
        Public Incontinenza_Urinale As String
        Public Incontinenza_Fecale As String
        Public Vaccinazione_Antitetanica As String
        Public Vaccinazione_Antinfluenzale As String
        Public Vaccinazione_Antipneumococcica As String
        Public Decubito As String
        Public Decubito_Sede As String
    End Class

    Public Class Mobilita_Assistito
        Public Normale As String
        Public Limitata As String
        Public Cammina_Con_Aiuto As String
        Public Uso_Di_Girello As String
        Public Uso_Di_Bastone As String
        Public Accompagnatore As String
        Public Altro As String
        Public Altro_Specificare As String
        Public Anamnesi_Di_Caduta As String
        Public Costretto_In_Poltrona As String
        Public Costretto_A_Letto As String
    End Class

    Public Class Attivita_Di_Base_Assistito
        Public Bagno As String
        Public Vestirsi As String
        Public Servizi_Igenici As String
        Public Spostamenti As String
        Public Continenza As String
        Public Alimentazione As String
        Public Valutazione As String
    End Class

    Public Class Attivita_Strumentali_Assistito
        Public Telefono As String
        Public Acquisti As String
        Public Denaro As String
        Public Mezzi_Trasporto As String
        Public Uso_Farmaci As String
        Public Valutazione As String
    End Class

    Public Class Scala_Depressione_Assistito
        Public Triste_Depresso As String
        Public Valuta_Con_Scala As String
        Public P01 As String
        Public P02 As String
        Public P03 As String
        Public P04 As String
        Public P05 As String
        Public P06 As String
        Public P07 As String
        Public P08 As String
        Public P09 As String
        Public P10 As String
        Public P11 As String
        Public P12 As String
        Public P13 As String
        Public P14 As String
        Public P15 As String
        Public Totale_Punti As String
        Public Depressione As String
    End Class

    Public Class Stato_Mentale_Assistito
        Public P01 As String
        Public P02 As String
        Public P03 As String
        Public P04 As String
        Public P05 As String
        Public P06 As String
        Public P07 As String
        Public P08 As String
        Public P09 As String
        Public P10 As String
        Public Totale_Errori As String
    End Class

    Public Class Situazione_Economica_Assistito
        Public Abitativa As String
        Public Familiare As String
        Public Sociale As String
        Public Economica As String
    End Class

    Public Numero_Scheda As String
    Public Data_Scheda As DateTime = Today
    Public Sede_ASL As String
    Public Nome_Medico As String
    Public Codice_Regionale_Medico As String
    Public Assistito As Dati_Anagrafici
    Public Referente As Dati_Anagrafici

    ''' <summary>
    ''' Empty arrays rather than Nothing, so loops and serialization see zero items on a new form.
    ''' </summary>
    Public Terapie() As Terapia = System.Array.CreateInstance(GetType(Terapia), 0)
    Public Problemi() As String = System.Array.CreateInstance(GetType(String), 0)

    Public Anamnesi As Anamnesi_Assistito
    Public Mobilita As Mobilita_Assistito
    Public Attivita_Di_Base As Attivita_Di_Base_Assistito
    Public Attivita_Strumentali As Attivita_Strumentali_Assistito
    Public Scala_Depressione As Scala_Depressione_Assistito
    Public Stato_Mentale As Stato_Mentale_Assistito
    Public Situazione_Economica As Situazione_Economica_Assistito

    Public Indicazioni_Programma_Assistenziale As String

    Public Sub New()

        MyBase.New()
        Assistito = New Dati_Anagrafici
        With Assistito
            ' A new form carries 1 January 1800 as birth date, because a DateTime field cannot be
            ' Nothing.
            .Data_Nascita = "1800/01/01"
            .Stato_Civile = ""
        End With
        Referente = New Dati_Anagrafici
        With Referente
            .Data_Nascita = "1800/01/01"
            .Stato_Civile = ""
        End With
        Anamnesi = New Anamnesi_Assistito
        Mobilita = New Mobilita_Assistito
        Attivita_Di_Base = New Attivita_Di_Base_Assistito
        Attivita_Strumentali = New Attivita_Strumentali_Assistito
        Scala_Depressione = New Scala_Depressione_Assistito
        Stato_Mentale = New Stato_Mentale_Assistito
        Situazione_Economica = New Situazione_Economica_Assistito
    End Sub

    ''' <summary>
    ''' Replaces the whole array and discards earlier therapies. Each slot gets its own Terapia, so
    ''' no element is Nothing. n = 0 gives an empty array, and a negative n throws.
    ''' </summary>
    Public Sub Dimensiona_Terapie(ByVal n As Integer)
        Terapie = System.Array.CreateInstance(GetType(Terapia), n)
        Dim i As Integer
        For i = 0 To n - 1
            Terapie(i) = New Terapia
        Next
    End Sub

    ''' <summary>
    ''' Unlike Dimensiona_Terapie, the new entries stay Nothing until assigned.
    ''' </summary>
    Public Sub Dimensiona_Problemi(ByVal n As Integer)
        Problemi = System.Array.CreateInstance(GetType(String), n)
    End Sub

End Class


''' <summary>
''' Classe che espone parametri utili per la terapia anticoagulante
''' relativamente agli interventi coagulomorrici
''' </summary>
Public Class Data_Terapia_Anticoagulante
    Inherits SerializableData

    ''' <summary>
    ''' These short element names are the stored format read back by setXml. Renaming one stops
    ''' existing data for that field from loading.
    ''' </summary>
    <XmlElement(ElementName:="INR")> _
    Public oINR As String
    <XmlElement(ElementName:="MIN")> _
    Public oMinimo As String
    <XmlElement(ElementName:="MAX")> _
    Public oMassimo As String
    <XmlElement(ElementName:="TAR")> _
    Public oTarget As String
    <XmlElement(ElementName:="ATT")> _
    Public oDoseAttuale As String
    <XmlElement(ElementName:="CAL")> _
    Public oDoseCalcolata As String
    <XmlElement(ElementName:="PRO")> _
    Public oDoseProposta As String
    <XmlElement(ElementName:="COM")> _
    Public oCompressa As String
    <XmlElement(ElementName:="FAR")> _
    Public oFarmaco As String
    <XmlElement(ElementName:="POS")> _
    Public oPosologia As String
    <XmlElement(ElementName:="NOT")> _
    Public oNote As String
    <XmlElement(ElementName:="INI")> _
    Public oInizio As Date
    <XmlElement(ElementName:="FIN")> _
    Public oFine As Date

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Returns the child elements without the root wrapper, e.g.
    ''' "&lt;INR&gt;...&lt;/INR&gt;&lt;MIN&gt;...&lt;/MIN&gt;...". String fields that are Nothing
    ''' are omitted by XmlSerializer.
    ''' </summary>
    Public Function getXml() As String
        Dim xmlDoc As New XmlDocument()
        Dim xmlstring As String = Me.SaveToMemoryString(Nothing)

        xmlDoc.LoadXml(xmlstring)
        getXml = xmlDoc.DocumentElement.InnerXml
        xmlDoc = Nothing
    End Function

    ''' <summary>
    ''' The current object is serialized only to obtain a root element, and its content is then
    ''' replaced by the given xml. The input therefore carries no root. Fields missing from xml come
    ''' back as Nothing or Date.MinValue and overwrite the current values. Malformed xml throws when
    ''' InnerXml is set.
    ''' </summary>
    Public Sub setXml(ByVal xml As String)
        Dim xmlDoc As New XmlDocument()

        xmlDoc.LoadXml(Me.SaveToMemoryString(Nothing))
        xmlDoc.DocumentElement.InnerXml = xml
        Dim o As Data_Terapia_Anticoagulante = Me.LoadFromMemoryString(xmlDoc.InnerXml, Me.GetType)

        ' The deserialized object cannot replace Me, so every field is copied by hand. A new
        ' serialized field has to be added here and in clone.
        Me.oINR = o.oINR
        Me.oMinimo = o.oMinimo
        Me.oMassimo = o.oMassimo
        Me.oTarget = o.oTarget
        Me.oDoseAttuale = o.oDoseAttuale
        Me.oDoseCalcolata = o.oDoseCalcolata
        Me.oDoseProposta = o.oDoseProposta
        Me.oCompressa = o.oCompressa
        Me.oFarmaco = o.oFarmaco
        Me.oPosologia = o.oPosologia
        Me.oNote = o.oNote
        Me.oInizio = o.oInizio
        Me.oFine = o.oFine
        xmlDoc = Nothing
        o = Nothing
    End Sub

    ''' <summary>
    ''' Field-by-field copy. It must list the same fields as setXml.
    ''' </summary>
    Public Function clone() As Data_Terapia_Anticoagulante
        Dim x As New Data_Terapia_Anticoagulante
        x.oINR = Me.oINR
        x.oMinimo = Me.oMinimo
        x.oMassimo = Me.oMassimo
        x.oTarget = Me.oTarget
        x.oDoseAttuale = Me.oDoseAttuale
        x.oDoseCalcolata = Me.oDoseCalcolata
        x.oDoseProposta = Me.oDoseProposta
        x.oCompressa = Me.oCompressa
        x.oFarmaco = Me.oFarmaco
        x.oPosologia = Me.oPosologia
        x.oNote = Me.oNote
        x.oInizio = Me.oInizio
        x.oFine = Me.oFine
        Return x
    End Function

End Class

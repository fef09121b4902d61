Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports ELBERIA.com
Imports System.Net

Public Class SQL
    ''' <summary>
    ''' Declared without a type, so it holds an Object. Socket_GetTocken passes it to
    ''' SyncConnection.Synchronize each time a socket token is requested.
    ''' </summary>
    Public mySyncroObject
    ''' <summary>
    ''' checkInstancePassword compares the stored password with this list. On a match it tries each
    ''' entry in list order to open the instance, then moves the instance and the connection files
    ''' to the resource default password.
    ''' </summary>
    Private legacyDbPasswords As New List(Of String)(New String() {"<LEGACY_DB_PASSWORD_1>", "<LEGACY_DB_PASSWORD_2>"})
    Private _config As Record_Config
    ''' <summary>
    ''' Created empty on first read, so callers never receive Nothing. readConfig replaces it with
    ''' the record read from the current database.
    ''' </summary>
    Public ReadOnly Property Config As Record_Config
        Get
            If _config Is Nothing Then _config = New Record_Config
            Return _config
        End Get
    End Property
    ''' <summary>
    ''' Filled by readTitolare. setAsMasterDB reads titolare_archivio from it for local archives, so
    ''' readTitolare has to run first there. Otherwise the resulting exception is caught and
    ''' returned as error text.
    ''' </summary>
    Public Titolare As Record_Titolare
    ''' <summary>
    ''' The live connection. open disposes the old one and builds a new one, close disposes it and
    ''' sets it to Nothing, and setDB reopens it on demand. Because it is public, callers can run
    ''' their own commands on it.
    ''' </summary>
    Public Db As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' The constructor gives this a fixed key pair. readConfig later replaces that key with the
    ''' pair stored in the database, and the decodifica_* routines decode with whichever key it
    ''' holds at that moment.
    ''' </summary>
    Public mySec As Security

    Public Accesso_Allegati As String 'Se = "S" i vari record avranno gli allegati da tabella. altrimenti da file

    Public ReadOnly Property isAssistiti As Boolean
        Get
            Dim rc As Boolean = False
            ' Both the patient database and its master-catalogue variant count as patients. This
            ' is what AggiornaDB checks to choose the patient upgrade chain.
            Return connectionType = enConnectionType.assistiti Or connectionType = enConnectionType.assistiti_master
        End Get
    End Property

    Public ReadOnly Property isProntuario As Boolean
        Get
            Dim rc As Boolean = False
            ' Both the drug catalogue and its master-catalogue variant count as catalogue.
            ' AggiornaDB uses this to choose the catalogue upgrade chain.
            Return connectionType = enConnectionType.prontuario Or connectionType = enConnectionType.prontuario_master
        End Get
    End Property

    Private _Check_Instance_Password As Boolean = False
    Public ReadOnly Property Check_Instance_Password As Boolean
        Get
            Return _Check_Instance_Password
        End Get
    End Property

    Private _versione_catalogo_prestazioni As String
    ''' <summary>
    ''' The value is cached and only recomputed while the field is empty or Nothing. Because "n.d."
    ''' is not empty, a failed lookup is cached too, until refresh_versione_catalogo_prestazioni
    ''' clears it.
    ''' </summary>
    Public ReadOnly Property versione_catalogo_prestazioni As String
        Get
            If String.IsNullOrEmpty(_versione_catalogo_prestazioni) Then
                Dim rc As String = ""
                ' Two sources. With the global flag on, the value is the last-update date for the
                ' 'PS' bank of the owner's region, formatted dd/MM/yyyy. With the flag off, it is
                ' the "versione" extended property of tab_prestazioni.
                If [Global].ippocrateAbilitaCatalogoPrestazioni Then
                    Dim dt As New DataTable
                    Dim strsql As String = "SELECT ultimo_aggiornamento FROM tab_aggiornamento_banche_dati WHERE tipo_banca_dati = 'PS' AND regione = " & ValidateData.SQLString([Global].GB.obj_Titolare.Regione3, 0, True)
                    ' On failure GetDataTable_sql sets dt to Nothing. dt.Rows then throws inside
                    ' the Try below, so a failed query, a missing row or a value that is not a
                    ' date all give "n.d.".
                    GetDataTable_sql(dt, strsql)
                    Try
                        _versione_catalogo_prestazioni = CDate(dt.Rows(0).Item("ultimo_aggiornamento")).ToString("dd/MM/yyyy")
                    Catch ex As Exception
                        _versione_catalogo_prestazioni = "n.d."
                    End Try
                Else
                    Dim p As New table_extended_property("tab_prestazioni", "versione")
                    p.getProperty(Me)
                    _versione_catalogo_prestazioni = p.valore_proprietà
                    ' "NF" means the property does not exist yet. It is created with "n.d." so
                    ' that later reads find a stored value instead of reporting NF again.
                    If p.rc = "NF" Then
                        p.valore_proprietà = "n.d."
                        p.addProperty(Me)
                    End If
                    _versione_catalogo_prestazioni = p.valore_proprietà
                End If

            End If
            Return _versione_catalogo_prestazioni

        End Get
    End Property
    ''' <summary>
    ''' Clears the cache so the next read of versione_catalogo_prestazioni queries the database
    ''' again, for example after the catalogue has been reloaded.
    ''' </summary>
    Public Sub refresh_versione_catalogo_prestazioni()
        _versione_catalogo_prestazioni = ""
    End Sub

    ''' <summary>
    ''' Builds an independent copy with the same settings. The copy is built with the password check
    ''' on, Titolare is shared by reference, and the token, the socket connection and timeOut are
    ''' not copied, so timeOut starts at the default. mySec is not copied either: the copy keeps the
    ''' constructor's fixed key until its own open runs readConfig.
    ''' </summary>
    Public Function clone() As SQL
        Dim newSql As New SQL(True)
        With newSql
            ' Reading Config creates an empty record when none exists, so a record is always
            ' present here to clone.
            If Not IsNothing(Me.Config) Then
                ._config = Me._config.clone
            End If
            If Not IsNothing(Me.Titolare) Then .Titolare = Me.Titolare
            .Accesso_Allegati = Me.Accesso_Allegati
            .myConnectionString = Me.myConnectionString
            .myInitialCatalog = Me.myInitialCatalog
            .myDataSource = Me.myDataSource
            .myUserID = Me.myUserID
            .myPassword = Me.myPassword
            .myPooling = Me.myPooling
            .myIntegrateSecurity = Me.myIntegrateSecurity
            .myBackupDirectory = Me.myBackupDirectory
            .myDatiDirectory = Me.myDatiDirectory
            .myCodice_Utente = Me.myCodice_Utente
            .myCodice_Licenza = Me.myCodice_Licenza
            .myURL_Rete_SOAP = Me.myURL_Rete_SOAP
            .myCodiceFiscaleUtente = Me.myCodiceFiscaleUtente
            .myswThread = Me.myswThread
            .myArchivio_Rete = Me.myArchivio_Rete
            .myArchivio_Rete_Save = Me.myArchivio_Rete_Save
            ._versione_catalogo_prestazioni = Me._versione_catalogo_prestazioni
            .myDebug_Path = Me.myDebug_Path
            .swSocket = Me.swSocket
            .myServer_ADDR = Me.myServer_ADDR
            .connectionType = Me.connectionType

            If Me.Db IsNot Nothing Then
                ' The copy gets its own connection object, so the two instances can open and close
                ' connections independently.
                .Db = New SqlClient.SqlConnection(Me.Db.ConnectionString)
                .Db.StatisticsEnabled = Me.Db.StatisticsEnabled
                ' open disposes the connection just built and creates a new one from the copied
                ' myConnectionString. It then runs detection, configuration read and upgrade on
                ' the copy. Its status text is discarded.
                If Me.Db.State = ConnectionState.Open Then .open()
            End If

        End With

        Return newSql
    End Function

    ''' <summary>
    ''' Reads the master settings that setAsMasterDB wrote under a HKEY_LOCAL_MACHINE key named
    ''' after the current owner's user code. It returns True only when they describe this instance.
    ''' </summary>
    Public ReadOnly Property isMasterDB As Boolean
        Get
            Dim myrc As Boolean
            Try
                ' If the key is missing, Registry.GetValue returns Nothing. The later ToLower
                ' calls then throw and the Catch returns False, so no recorded master means "not
                ' master".
                Dim master_id As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_id", "")
                Dim master_name As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_name", "")
                Dim master_path As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_path", "")

                master_path = master_path.ToLower.Replace("127.0.0.1", My.Computer.Name.ToLower)
                master_path = master_path.ToLower.Replace("localhost", My.Computer.Name.ToLower)
                Dim my_masterPath As String = Me.DataSource
                my_masterPath = my_masterPath.ToLower.Replace("127.0.0.1", My.Computer.Name.ToLower)
                my_masterPath = my_masterPath.ToLower.Replace("localhost", My.Computer.Name.ToLower)
                Dim master_rete As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_rete", "")
                ' When a remote archive was recorded as master, only the remote name counts,
                ' compared case-insensitively. Server, catalogue and id are ignored.
                If Not String.IsNullOrEmpty(master_rete) Then
                    myrc = (master_rete.ToLower = myArchivio_Rete.ToLower)
                Else
                    ' For a local master, all of these must match: the id with Config.hasc2
                    ' exactly, the normalised path with DataSource, and the catalogue name with
                    ' InitialCatalog case-insensitively. The remote name is also compared.
                    If master_id <> Config.hasc2 Or master_path <> my_masterPath Or master_name.ToLower <> Me.InitialCatalog.ToLower Or master_rete.ToLower <> myArchivio_Rete.ToLower Then
                        myrc = False
                    Else
                        myrc = True
                    End If
                End If

            Catch ex As Exception
                myrc = False
            End Try
            Return myrc
        End Get

    End Property
    ''' <summary>
    ''' Host that Socket_GetTocken connects to. The constructor that takes Data_Global overwrites it
    ''' from RETE_Server_ADDR.
    ''' </summary>
    Private myServer_ADDR As String = "web.cysalin.com" 'L'indirizzo del server in socket

    Public Property myURL_Rete_SOCKET As String
        Get
            Return myServer_ADDR
        End Get
        Set(ByVal value As String)
            myServer_ADDR = value
        End Set
    End Property
    ''' <summary>
    ''' "S" sends remote calls through SyncConnection and any other value sends them through the
    ''' SOAP proxy. The Data_Global constructor replaces the default with RETE_Usa_Socket.
    ''' </summary>
    Private swSocket As String = "S" 'Se la rete è connessa attraverso web service o socket

    Public Property Socket As String
        Get
            Return swSocket
        End Get
        Set(ByVal value As String)
            swSocket = value
        End Set
    End Property

    Private myDebug_Path As String = "" 'Se specificata genera un file di debug con tutte le query SQL inviate al server
    ''' <summary>
    ''' Socket_GetTocken hands this path to each new SyncConnection. The Data_Global constructor
    ''' sets it to the temp directory only when RETE_Attiva_Log is "S".
    ''' </summary>
    Public Property Debug_Path As String
        Get
            Return myDebug_Path
        End Get
        Set(ByVal value As String)
            myDebug_Path = value
        End Set
    End Property

    Private myCodiceFiscaleUtente As String 'Il codice fiscale dell'utente in uso
    Public Property CodiceFiscaleUtente As String
        Get
            Return myCodiceFiscaleUtente
        End Get
        Set(ByVal value As String)
            myCodiceFiscaleUtente = value
        End Set
    End Property

    Private myConnectionString As String 'La stringa di connessione
    Public Property connectionString As String
        Get
            Return myConnectionString
        End Get
        Set(ByVal value As String)
            myConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Reports Closed when there is no connection object at all, so callers can test the state
    ''' without checking Db for Nothing.
    ''' </summary>
    Public ReadOnly Property state As ConnectionState
        Get
            If Not Db Is Nothing Then
                Return Db.State
            Else
                Return ConnectionState.Closed
            End If
        End Get
    End Property

    Private myInitialCatalog As String 'Il nome della banca dati
    Public ReadOnly Property InitialCatalog As String
        Get
            ' Set only through setConnection. After a change, the connection string has to be
            ' rebuilt and open called again before it takes effect.
            Return myInitialCatalog
        End Get
    End Property

    Private myDataSource As String 'Il nome del server
    Public ReadOnly Property DataSource As String
        Get
            Return myDataSource
        End Get
    End Property

    Private myUserID As String 'Il nome utente
    Public ReadOnly Property UserID As String
        Get
            Return myUserID
        End Get
    End Property

    Private myPassword As String 'La password utilizzata dall'utente
    ''' <summary>
    ''' Changed by setConnection and by the password migration in checkInstancePassword and
    ''' changeInstancePassword, so after open it may differ from the value passed in.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            Return myPassword
        End Get
    End Property

    Private myPooling As String

    ''' <summary>
    ''' The constructor sets this to "false" and setConnectionString copies it into the connection
    ''' string unchanged.
    ''' </summary>
    Friend Property Pooling As String
        Get
            Return myPooling
        End Get
        Set(ByVal value As String)
            myPooling = value
        End Set
    End Property

    Private myIntegrateSecurity As String

    ''' <summary>
    ''' Text for the Integrated Security keyword. The constructor sets it to "false", so SQL
    ''' authentication with UserID and Password is the default.
    ''' </summary>
    Friend Property IntegrateSecurity As String
        Get
            Return myIntegrateSecurity
        End Get
        Set(ByVal value As String)
            myIntegrateSecurity = value
        End Set
    End Property

    Private myBackupDirectory As String

    ''' <summary>
    ''' The Data_Global constructor fills this from the parameters with a trailing backslash.
    ''' BackupNameAssistiti and BackupNameProntuario combine it with the file name.
    ''' </summary>
    Friend Property BackupDirectory As String
        Get
            Return myBackupDirectory
        End Get
        Set(ByVal value As String)
            myBackupDirectory = value
        End Set
    End Property

    Private myDatiDirectory As String
    Public Property DatiDirectory As String
        Get
            Return myDatiDirectory
        End Get
        Set(ByVal value As String)
            myDatiDirectory = value
        End Set
    End Property

    Private myCodice_Utente As String
    Public Property Codice_Utente As String
        Get
            Return myCodice_Utente
        End Get
        Set(ByVal value As String)
            myCodice_Utente = value
        End Set
    End Property

    Private myCodice_Licenza As String

    ''' <summary>
    ''' Appended after Codice_Utente to form the access string that both GetTocken paths send to the
    ''' server.
    ''' </summary>
    Public Property Codice_Licenza As String
        Get
            Return myCodice_Licenza
        End Get
        Set(ByVal value As String)
            myCodice_Licenza = value
        End Set
    End Property

    Private myURL_Rete_SOAP As String

    Private ReadOnly Property URL_Rete_SOAP As String
        Get
            If myURL_Rete_SOAP.Contains("172.16.43.30") Then
                Return "http://" & myURL_Rete_SOAP & "fpfnet1.asmx"
            Else
                Return "https://" & myURL_Rete_SOAP & "fpfnet1.asmx"
            End If

        End Get
    End Property

    'Se myArchivio_Rete <> "" verrà utilizzata la funzione SOAP per interrogare il database remoto
    Private myArchivio_Rete As String
    ''' <summary>
    ''' The existing comment explains what a non-empty value switches to remote. The value is also
    ''' sent to the server as the archive to work on, and Salva_Archivio_Rete and
    ''' Ripristina_Archivio_Rete clear it and restore it.
    ''' </summary>
    Public Property Archivio_Rete As String
        Get
            Return myArchivio_Rete
        End Get
        Set(ByVal value As String)
            myArchivio_Rete = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the name saved by Salva_Archivio_Rete until Ripristina_Archivio_Rete puts it back.
    ''' clone copies it too.
    ''' </summary>
    Private myArchivio_Rete_Save As String
    Private myswThread As Boolean

    ''' <summary>
    ''' When True and no remote archive is set, ExecCommand sends the statement through
    ''' ExecThreadSQL, which opens a connection on a worker thread, runs the statement and closes
    ''' it.
    ''' </summary>
    Friend Property swThread As Boolean
        Get
            Return myswThread
        End Get
        Set(ByVal value As Boolean)
            myswThread = value
        End Set
    End Property
    Public ReadOnly Property serverIsLocalHost As Boolean
        Get
            If DataSource.ToLower.StartsWith([Global].GB.MachineName.ToLower) Or DataSource.ToLower.StartsWith("localhost") Or DataSource.ToLower.StartsWith("127.0.0.1") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Sub setConnectionStringXcopy(dataDirectory As String)
        ' Attaches galravan_dat.mdf from dataDirectory with Windows authentication and no
        ' catalogue name. dataDirectory must end with a path separator. The stored server,
        ' catalogue and credentials are not changed.
        Dim myConnectionString As String _
         = "Data Source=" & DataSource & ";" _
           & "Initial Catalog=;" _
           & "Integrated Security=true;" _
           & "AttachDBFileName=" & dataDirectory & "galravan_dat.mdf;"
        connectionString = myConnectionString
    End Sub
    ''' <summary>
    ''' Values are inserted as they are. User ID and Password are added only when not blank, so an
    ''' empty login with integrated security does not send empty credentials.
    ''' </summary>
    Private Sub setConnectionString()
        Dim myConnectionString As String _
            = "Data Source=" & DataSource & ";" _
              & "Initial Catalog=" & InitialCatalog & ";" _
              & "Integrated Security= " & IntegrateSecurity & ";" _
              & "Pooling=" & Pooling & ";"

        If Trim(UserID) <> "" Then
            myConnectionString = myConnectionString & "User ID=" & UserID & ";"
        End If
        If Trim(Password) <> "" Then
            myConnectionString = myConnectionString & "Password=" & Password & ";"
        End If
        ' This adds a second Pooling keyword after the one built from the field. SqlClient uses
        ' the last occurrence of a repeated keyword, so the connection is opened without pooling
        ' whatever Pooling holds.
        myConnectionString = myConnectionString & "Pooling=no;"
        connectionString = myConnectionString
    End Sub

    'Apre la connessione al database (Varia a seconda della modalità di connessione)
    Public Function open() As String
        ' Opens Db and, unless the catalogue is master, prepares it in a fixed order. First it
        ' detects the database type, then it reads the configuration keys, then it upgrades the
        ' schema. The upgrade reads isAssistiti, isProntuario and Config.versione, so it must come
        ' last. On a SqlException, a failed configuration read or a failed upgrade, Db is closed,
        ' disposed and set to Nothing, and the error text is returned. Other exceptions are not
        ' caught here.
        Dim rc As String = ""

        Dim i As Integer
        Try
            ' The previous connection is disposed before a new one is built from
            ' myConnectionString. Repeated opens therefore replace the object instead of reusing
            ' it.
            If Db IsNot Nothing Then Db.Dispose()
            Db = New SqlClient.SqlConnection(myConnectionString)

            ' Runs before the connection is opened because it may replace Db. When a legacy
            ' password works, Db comes back either open or as a new connection using the default
            ' password. The test below opens Db only if it is not open yet.
            checkInstancePassword()

            If Db.State <> ConnectionState.Open Then Db.Open()
            ' Connections to the master catalogue skip detection, configuration and upgrade,
            ' because the application tables live only in the user catalogues. The *_master
            ' connection types use this path for attach, detach and listing.
            If Db.Database.ToLower <> "master" Then
                Dim cmd As New SqlCommand("select case when exists((select * from information_schema.tables where table_name = 'seltaren_pazienti')) then 1 else 0 end", Db)
                ' The type is recognised by a marker table. seltaren_pazienti means patient
                ' database; otherwise frm_fildb means drug catalogue. When neither exists,
                ' connectionType keeps its previous value and the upgrade step does nothing.
                If cmd.ExecuteScalar = 1 Then
                    connectionType = enConnectionType.assistiti
                Else
                    cmd = New SqlCommand("select case when exists((select * from information_schema.tables where table_name = 'frm_fildb')) then 1 else 0 end", Db)
                    If cmd.ExecuteScalar = 1 Then
                        connectionType = enConnectionType.prontuario
                    End If
                End If
                cmd.Dispose()
                Dim cfg_rc As String = readConfig()
                ' "NF" is accepted because readConfig returns it for a remote archive without a
                ' configuration record. Any other failure closes the connection so that setDB
                ' opens it again from scratch next time.
                If cfg_rc <> "OK" And cfg_rc <> "NF" Then
                    Db.Close()
                    Db.Dispose()
                    Db = Nothing
                    Return cfg_rc
                End If
                ' The configuration must be loaded first because the upgrade reads Config.versione
                ' to decide which steps still have to run.
                Dim old_rc As String = AggiornaDB.aggiorna_struttura(Me)
                If old_rc <> "OK" Then
                    Db.Close()
                    Db.Dispose()
                    Db = Nothing
                    Return old_rc
                End If
            End If
        Catch ex As SqlException
            ' Each SqlError adds one block made of its message, source and number separated by
            ' carriage returns, with an empty line between blocks. Two errors therefore give two
            ' blocks.
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Db.Close()
            Db.Dispose()

            Db = Nothing
            Return rc
        End Try

        Return "OK"
    End Function

    ''' <summary>
    ''' Loads configuration record "1" and makes its two stored keys the active key of mySec. hasc1
    ''' and hasc2 are encoded and decoded with whatever key mySec holds on entry; for a new instance
    ''' that is the constructor's fixed key.
    ''' </summary>
    Public Function readConfig() As String
        Dim rc As String
        Dim key1 As String = ""
        Dim key2 As String = ""

        'Leggo il record di configurazione (Necessario per decodificare la password di connessione)
        _config = New Record_Config("")
        rc = _config.Read("1", Me)

        If rc <> "OK" And rc <> "NF" Then
            Return rc
        End If

        If rc = "NF" Then
            ' Only a local database gets a new configuration record. For a remote archive "NF" is
            ' returned without defining any key, and mySec keeps its previous key.
            If myArchivio_Rete = "" Then
                'Nessun record effettuo l'inserimento            
                mySec.generateKey(key1, key2)
                _config.hasc1 = mySec.code(key1, True)
                _config.hasc2 = mySec.code(key2, True)
                ' A failed insert is logged but not returned. The generated keys are still decoded
                ' below and become active for this session, even though they were not stored.
                _config.Insert(Me)
                If _config.rc <> "OK" Then
                    [Global].LogUpgrade.Error("Impossibile inserire il record seltaren_config" & vbCrLf & _config.rc)
                End If
            Else
                Return "NF"
            End If
        Else
            ' A record that exists but lacks either key gets a new pair, which is written back
            ' with Update. Failures are only logged here as well.
            If String.IsNullOrEmpty(_config.hasc1) Or String.IsNullOrEmpty(_config.hasc2) Then 'Le chiavi non sono codificate : Le codifico
                mySec.generateKey(key1, key2)
                _config.hasc1 = mySec.code(key1, True)
                _config.hasc2 = mySec.code(key2, True)
                _config.Update(Me)
                If _config.rc <> "OK" Then
                    [Global].LogUpgrade.Error("Impossibile aggiornare la tabella seltaren_config" & vbCrLf & _config.rc)
                End If
            End If
        End If
        ' Decoding happens before defineKey, so it still uses the key active on entry. The decoded
        ' pair then becomes the key for every later code/decode call on this instance.
        key1 = Me.mySec.decode(_config.hasc1, True)
        key2 = Me.mySec.decode(_config.hasc2, True)
        Me.mySec.defineKey(key1, key2)
        Return "OK"
    End Function

    ''' <summary>
    ''' Reads the owner record of type "timbro" and returns its status. When the archive belongs to
    ''' the current owner, it also keeps the master_pwd registry value in step with Password.
    ''' </summary>
    Public Function readTitolare() As String
        Titolare = New Record_Titolare
        Titolare.ReadByTipo("timbro", Me, False)

        If Titolare.titolare_archivio = [Global].GB.obj_Titolare.Codice_Utente Then
            Try
                ' The registry value is encoded with the fixed key that setAsMasterDB uses.
                Dim regSec As New Security
                regSec.defineKey("<ENCRYPTION_KEY_1>", "<ENCRYPTION_KEY_2>")
                Dim master_pwd As String = regSec.decode(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_pwd", ""), True)
                ' The value is written only when it differs, so a registry without write rights
                ' fails only when the password has actually changed. That failure is logged and
                ' not returned.
                If Password <> master_pwd Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_pwd", regSec.code(Password, True))
                End If
            Catch ex As Exception
                [Global].LogUpgrade.Error("Non è stato possibile modificare la password dell'istanza SQL.cysalin nella chiave HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente & "\master_pwd", ex)
            End Try
        End If
        Return Titolare.rc
    End Function

    'Crea un GUID partendo da un valore
    Public Shared Function vguid(ByVal val As String) As Guid
        Dim md5Obj As New MD5CryptoServiceProvider
        Dim bytesToHash() As Byte = System.Text.Encoding.UTF8.GetBytes(val)
        bytesToHash = md5Obj.ComputeHash(bytesToHash)
        md5Obj = Nothing
        Dim sBuilder As New System.Text.StringBuilder(bytesToHash.Length)
        For i As Integer = 0 To bytesToHash.Length - 1
            'Note: "x2" formats to a two digit hex string. "X2" formats to upper case hex
            sBuilder.Append(bytesToHash(i).ToString("X2"))
        Next
        ' Upper-case hex is lowered, then dashes are inserted. Each insert shifts the later
        ' positions, so offsets 8, 13, 18 and 23 produce the 8-4-4-4-12 layout. Example:
        ' "0123456789abcdef0123456789abcdef" becomes "01234567-89ab-cdef-0123-456789abcdef".
        Dim rc As String = sBuilder.ToString.ToLower
        rc = rc.Insert(8, "-")
        rc = rc.Insert(13, "-")
        rc = rc.Insert(18, "-")
        rc = rc.Insert(23, "-")
        Return New Guid(rc)
    End Function

    ''' <summary>
    ''' Inserts one row with every value passed as a SqlParameter, so byte arrays and other binaries
    ''' go in without being turned into SQL text. It is declared As Object but every path returns a
    ''' String.
    ''' </summary>
    Public Function insert_with_binaries(table_name As String, fields As String(), values As Object()) As Object
        Dim rc As String = ""
        ' A count mismatch returns the message before any connection is touched. Equal empty
        ' arrays pass this check but build "() VALUES ()", which the server rejects, so the
        ' SqlException text comes back.
        If fields.Length <> values.Length Then
            Return "Il numero di campi e il numero di valori specificati nella chiamata della funzione sono diversi"
        End If

        Try
            Dim strsql As String = ""
            Dim objDataAdapter As New SqlDataAdapter
            objDataAdapter.SelectCommand = New SqlClient.SqlCommand
            objDataAdapter.SelectCommand.Connection = setDB()
            Dim params As String = ""
            Dim fieldslist As String = ""
            ' Each field name is used both as the column and as the parameter "@name". Names must
            ' therefore be valid in both places. Example: fields {"a","b"} give "INSERT INTO t (a,
            ' b) VALUES (@a, @b)".
            For i = 0 To fields.Length - 1
                fieldslist = fieldslist & fields(i)
                params = params & "@" & fields(i)
                objDataAdapter.SelectCommand.Parameters.AddWithValue("@" & fields(i) & "", values(i))
                If i <> fields.Length - 1 Then
                    fieldslist = fieldslist & ", "
                    params = params & ", "
                End If
            Next

            strsql = "INSERT INTO " & table_name & " (" & fieldslist & ") VALUES (" & params & ")"
            objDataAdapter.SelectCommand.CommandText = strsql
            objDataAdapter.SelectCommand.CommandType = CommandType.Text
            ' Uses the instance timeOut in seconds, like execCommand_SQL and getDataSet_SQL.
            ' Commands built elsewhere in this class keep the SqlCommand default.
            objDataAdapter.SelectCommand.CommandTimeout = timeOut
            objDataAdapter.SelectCommand.ExecuteNonQuery()
        Catch ex As SqlException
            Dim i As Integer
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Return rc
        Catch ex As Exception
            rc = rc & "Message: " & ex.Message & Chr(13) + "Source: " & ex.Source & Chr(13)
            Return rc
        End Try

        Return "OK"
    End Function

    ''' <summary>
    ''' Runs one statement on the local connection, whatever Archivio_Rete holds. SQL errors and any
    ''' other exception are both returned as text instead of being thrown.
    ''' </summary>
    Public Function execCommand_SQL(ByVal strSQL As String) As String
        Dim rc As String = ""
        Try
            Dim objDataAdapter As New SqlDataAdapter
            objDataAdapter.SelectCommand = New SqlClient.SqlCommand
            objDataAdapter.SelectCommand.Connection = setDB()
            objDataAdapter.SelectCommand.CommandText = strSQL
            objDataAdapter.SelectCommand.CommandType = CommandType.Text
            objDataAdapter.SelectCommand.CommandTimeout = timeOut
            objDataAdapter.SelectCommand.ExecuteNonQuery()
        Catch ex As SqlException
            Dim i As Integer
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Return rc
        Catch ex As Exception
            rc = rc & "Message: " & ex.Message & Chr(13) + "Source: " & ex.Source & Chr(13)
            Return rc
        End Try

        Return "OK"
    End Function

    ''' <summary>
    ''' Builds an adapter bound to the local connection, runs the statement once and hands the
    ''' adapter back through the reference parameter. No timeout is set, so the SqlCommand default
    ''' of 30 seconds applies. Only SqlException is turned into text.
    ''' </summary>
    Public Function getDataAdapter(ByVal strSQL As String, ByRef objDataAdapter As SqlDataAdapter) As String
        Dim rc As String = ""
        Try
            objDataAdapter = New SqlDataAdapter
            objDataAdapter.SelectCommand = New SqlClient.SqlCommand
            objDataAdapter.SelectCommand.CommandText = strSQL
            objDataAdapter.SelectCommand.CommandType = CommandType.Text
            objDataAdapter.SelectCommand.Connection = setDB()
            objDataAdapter.SelectCommand.ExecuteNonQuery()
        Catch ex As SqlException
            Dim i As Integer
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Return rc
        End Try

        Return "OK"
    End Function

    ''' <summary>
    ''' Fills objDataSet from the local connection under tableName. A table of that name that is
    ''' already in the DataSet receives the rows appended. Only SqlException is caught, so other
    ''' failures reach the caller.
    ''' </summary>
    Public Function getDataSet_SQL(ByVal strSQL As String, ByVal tableName As String, ByRef objDataSet As DataSet, Optional getSchemaInformation As Boolean = False) As String
        Dim rc As String = ""
        Try
            Dim objDataAdapter As New SqlDataAdapter
            objDataAdapter.SelectCommand = New SqlClient.SqlCommand
            objDataAdapter.SelectCommand.CommandText = strSQL
            objDataAdapter.SelectCommand.CommandType = CommandType.Text
            objDataAdapter.SelectCommand.CommandTimeout = timeOut
            objDataAdapter.SelectCommand.Connection = setDB()
            objDataAdapter.SelectCommand.ExecuteNonQuery()
            ' AddWithKey also loads primary keys and column constraints, which ReadXml and
            ' LeggiSchema need to get a typed, keyed table.
            If getSchemaInformation Then objDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            Dim myBuilder As New SqlCommandBuilder(objDataAdapter)
            objDataAdapter.Fill(objDataSet, tableName)
        Catch ex As SqlException
            Dim i As Integer
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Return rc
        End Try

        Return "OK"
    End Function

    ''' <summary>
    ''' Returns an open connection. When none exists it runs the full open, with detection,
    ''' configuration and upgrade. When one exists but is closed, it only reopens it.
    ''' </summary>
    Private Function setDB() As SqlConnection
        If Db Is Nothing Then
            ' open's status is ignored. If open fails it leaves Db as Nothing, which is what this
            ' returns, and the caller's command then fails because it has no connection.
            open()
        Else
            If Db.State <> ConnectionState.Open Then
                Db.Open()
            End If
        End If
        Return Db
    End Function

    ' Classe che definisce la collezione di parametri da passare al thread
    ' in questo caso una stringa con la query SQL da eseguire e il rc
    Private Class threadParameters
        Public Sub New(strSQL As String, tablename As String, ByRef dataView As myDataView)
            Me.strSQL = strSQL
            Me.tablename = tablename
            Me.myDW = dataView
        End Sub

        Public strSQL As String
        Public myDW As myDataView
        Public tablename As String
        Public rc As String

    End Class

    ' Thread per esecuzione codice
    Private Sub myThreadGetView(ByVal p As threadParameters)
        ' open replaces Db with a fresh connection and close disposes it at the end. After a
        ' threaded view call Db is therefore Nothing, and the next setDB runs the full open again.
        open()
        Dim rc As String = getViewLocal(p.strSQL, p.tablename, p.myDW)
        p.rc = rc
        ' --> Qua viene inserito il codice da eseguire
        close()
    End Sub

    ' Thread per eseguire comandi sql
    'non ho messo un join supplementare tanto non c'è bisogno di iterazioni
    Public Function getViewThread(strSQL As String, tableName As String, ByRef objDataView As myDataView) As String
        Dim s As System.Threading.ParameterizedThreadStart
        Dim obj_thread As System.Threading.Thread
        Dim parameters As New threadParameters(strSQL, tableName, objDataView)

        ' Inizializzazione componenti
        s = New System.Threading.ParameterizedThreadStart(AddressOf myThreadGetView)
        obj_thread = New System.Threading.Thread(s)


        ' Entry point ----------------------------------------------
        obj_thread.Start(parameters)

        'azzero l'attività all'uscita -----------------------------
        obj_thread.Join()
        objDataView = parameters.myDW
        Return parameters.rc
    End Function
    Private Sub myThreadGetViewImport(ByVal p As threadParameters)
        ' Unlike myThreadGetView it neither opens nor closes, so it uses the current Db through
        ' setDB and leaves it as it finds it.
        Dim rc As String = getViewLocal(p.strSQL, p.tablename, p.myDW)
        p.rc = rc
        ' --> Qua viene inserito il codice da eseguire
    End Sub

    ' Thread per eseguire comandi sql
    'non ho messo un join supplementare tanto non c'è bisogno di iterazioni
    Public Function getViewThreadImport(strSQL As String, tableName As String, ByRef objDataView As myDataView) As String
        Dim s As System.Threading.ParameterizedThreadStart
        Dim obj_thread As System.Threading.Thread
        Dim parameters As New threadParameters(strSQL, tableName, objDataView)

        ' Inizializzazione componenti
        s = New System.Threading.ParameterizedThreadStart(AddressOf myThreadGetViewImport)
        obj_thread = New System.Threading.Thread(s)


        ' Entry point ----------------------------------------------
        obj_thread.Start(parameters)

        'azzero l'attività all'uscita -----------------------------
        obj_thread.Join()
        objDataView = parameters.myDW
        Return parameters.rc
    End Function
    ''' <summary>
    ''' Local only, with the default command timeout. The result DataTable is named after tableName,
    ''' which is how the view finds it in the DataSet.
    ''' </summary>
    Public Function getViewLocal(ByVal strSQL As String, ByVal tableName As String, ByRef objDataView As myDataView) As String
        Dim rc As String = ""

        Try
            Dim objDataAdapter As New SqlDataAdapter
            objDataAdapter.SelectCommand = New SqlClient.SqlCommand
            objDataAdapter.SelectCommand.Connection = setDB()
            objDataAdapter.SelectCommand.CommandText = strSQL
            objDataAdapter.SelectCommand.CommandType = CommandType.Text

            objDataAdapter.SelectCommand.ExecuteNonQuery()
            Dim objDataSet As New DataSet
            objDataAdapter.Fill(objDataSet, tableName)
            objDataView = New myDataView(objDataSet.Tables(tableName))
        Catch ex As SqlException
            Dim i As Integer
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Return rc
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Picks the patient or catalogue set of server, catalogue and credentials from the loaded
    ''' connection. The master variants use the same server with catalogue "master". Only the
    ''' patient type carries the attachment setting; every other type forces "N".
    ''' </summary>
    Public Sub setConnection(connessione As Data_Connessione, tipo As enConnectionType)
        ' Set before the type checks, so an unknown type still changes connectionType while
        ' leaving server, catalogue and credentials as they were.
        connectionType = tipo
        If tipo = enConnectionType.assistiti Then
            setConnection(connessione.DataSource_Assistiti, connessione.InitialCatalog_Assistiti, connessione.UserId_Assistiti, connessione.Password_Assistiti, connessione.Accesso_Allegati)
        End If
        If tipo = enConnectionType.prontuario Then
            setConnection(connessione.DataSource_Tabelle, connessione.InitialCatalog_Tabelle, connessione.UserId_Tabelle, connessione.Password_Tabelle, "N")
        End If
        If tipo = enConnectionType.assistiti_master Then
            setConnection(connessione.DataSource_Assistiti, "master", connessione.UserId_Assistiti, connessione.Password_Assistiti, "N")
        End If
        If tipo = enConnectionType.prontuario_master Then
            setConnection(connessione.DataSource_Tabelle, "master", connessione.UserId_Tabelle, connessione.Password_Tabelle, "N")
        End If
    End Sub
    ''' <summary>
    ''' Loads the connection description from an XML file and applies it. The connection string is
    ''' cleared first, so a failed load leaves no string behind, and the loader's error text is
    ''' returned.
    ''' </summary>
    Public Function setConnection(fileName As String, tipo As enConnectionType) As String
        Dim rc As String = ""

        Dim conn As Data_Connessione = New Data_Connessione
        connectionString = ""
        conn = conn.Load(fileName, conn.GetType, rc)
        If IsNothing(conn) Then Return rc
        Me.setConnection(conn, tipo)
        Return ("OK")
    End Function
    Public Function setConnection(tipo As enConnectionType) As String
        ' The registry value names the connection file to use. When it is blank, the default file
        ' in the configuration directory is used.
        Dim default_conn As String = eTrim(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\", "current_connection", ""), 0)
        If default_conn = "" Then
            default_conn = System.IO.Path.Combine([Global].GB.ConfigDirectory, "predefinita.connessione.xml")
        End If
        Dim rc As String = ""
        Dim conn As Data_Connessione = New Data_Connessione
        connectionString = ""
        conn = conn.Load(default_conn, conn.GetType, rc)

        If IsNothing(conn) Then Return rc
        Me.setConnection(conn, tipo)
        Return ("OK")

    End Function
    ''' <summary>
    ''' Stores the settings and rebuilds the connection string only. An existing Db keeps its old
    ''' string until open is called again.
    ''' </summary>
    Public Sub setConnection(ByVal dataSource As String, ByVal initialCatalog As String, ByVal userID As String, ByVal password As String, Optional ByVal accesso_allegati As String = "N")
        myDataSource = dataSource
        myInitialCatalog = initialCatalog
        myUserID = userID
        myPassword = password
        Me.Accesso_Allegati = accesso_allegati
        setConnectionString()
    End Sub

    'Chiude la connessione diretta al database
    Public Function close() As String
        Dim i As Integer
        Dim rc As String = ""
        Try
            If Not Db Is Nothing Then
                Db.Close()
                Db.Dispose()
                Db = Nothing
            End If
        Catch ex As SqlException
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Return rc
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Command timeout in seconds, used by execCommand_SQL, getDataSet_SQL and
    ''' insert_with_binaries.
    ''' </summary>
    Public timeOut As Integer = defaultTimeOut
    Public Const defaultTimeOut As Integer = 180

    ''' <summary>
    ''' Without a log file, sp_attach_single_file_db attaches from the data file alone and SQL
    ''' Server creates a new log. With a log file, both files are attached. The command always runs
    ''' through execCommand_SQL on the local connection.
    ''' </summary>
    Public Function sp_attach_db(dbName As String, dat_file As String, Optional log_file As String = "") As String
        Dim rc As String = ""
        Dim out As String = ""
        Dim query As String = ""
        If log_file = "" Then
            query = "sp_attach_single_file_db " & ValidateData.SQLString(dbName, 0, True) & ", " & ValidateData.SQLString(dat_file, 0, True)
        Else
            query = "sp_attach_db " & ValidateData.SQLString(dbName, 0, True) & ", " & ValidateData.SQLString(dat_file, 0, True) & ", " & ValidateData.SQLString(log_file, 0, True)
        End If

        out = execCommand_SQL(query)
        Return out
    End Function

    ''' <summary>
    ''' sp_databases lists every database on the instance the connection points to, whatever
    ''' catalogue is current.
    ''' </summary>
    Public Function sp_databases(ByRef objDataView As myDataView) As String
        Dim rc As String = ""
        Try
            Dim objDataAdapter As New SqlDataAdapter
            objDataAdapter.SelectCommand = New SqlClient.SqlCommand
            objDataAdapter.SelectCommand.Connection = setDB()
            objDataAdapter.SelectCommand.CommandText = "sp_databases"
            objDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
            objDataAdapter.SelectCommand.ExecuteNonQuery()
            Dim objDataSet As New DataSet
            objDataAdapter.Fill(objDataSet, "databases")
            objDataView = New myDataView(objDataSet.Tables("databases"))
        Catch ex As SqlException
            Dim i As Integer
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Return rc
        End Try
        Return "OK"
    End Function

    Public Function sp_tables(ByRef objDataView As myDataView, dbName As String) As String
        Dim rc As String = ""
        Try
            Dim objDataAdapter As New SqlDataAdapter
            objDataAdapter.SelectCommand = New SqlClient.SqlCommand
            objDataAdapter.SelectCommand.Connection = setDB()
            ' USE changes the current database of Db itself. Later commands on the same connection
            ' therefore run in dbName until it is reopened.
            objDataAdapter.SelectCommand.CommandText = "USE " & quoteIdentifier(dbName) & "; EXEC sp_tables"
            objDataAdapter.SelectCommand.CommandType = CommandType.Text
            objDataAdapter.SelectCommand.ExecuteNonQuery()
            Dim objDataSet As New DataSet
            objDataAdapter.Fill(objDataSet, "tables")
            objDataView = New myDataView(objDataSet.Tables("tables"))
        Catch ex As SqlException
            Dim i As Integer
            For i = 0 To ex.Errors.Count - 1
                rc = rc & "Message: " & ex.Errors(i).Message & Chr(13) + "Source: " & ex.Errors(i).Source & Chr(13) + "SQLError: " & ex.Errors(i).Number & Chr(13) & Chr(13)
            Next
            Return rc
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Each row is one file of one user database, ordered by name and then file type, so a database
    ''' with a log appears at least twice.
    ''' </summary>
    Public Function sp_databases_detailed(ByRef objDataView As myDataView) As String
        Dim rc As String = ""
        ' sys.master_files reports size in 8 KB pages, so size * 8 gives kilobytes. Example: 128
        ' pages gives 1024. The four system databases are excluded.
        Dim query As String = "select d.name, m.size * 8 as size, d.database_id, d.create_date, d.compatibility_level, m.type, m.type_desc, m.physical_name, d.state_desc, m.is_read_only from sys.master_files m inner join sys.databases d on (m.database_id = d.database_id) where d.name not in ('master','model','msdb','tempdb') order by d.name, m.type"
        Dim ds As New DataSet
        rc = getDataSet_SQL(query, "databases", ds, False)
        If rc <> "OK" Then Return rc
        objDataView = New myDataView(ds.Tables("databases"))
        Return "OK"
    End Function

    Public Function sp_detach_db(dbName As String) As String
        Dim rc As String = ""
        Dim out As String = ""
        ' Single-user mode with rollback immediate ends other sessions first, so the detach is not
        ' blocked by open connections. The detach runs only if that step succeeded.
        Dim query As String = "alter database " & quoteIdentifier(dbName) & " set single_user with rollback immediate"
        out = execCommand_SQL(query)
        If out = "OK" Then
            query = "sp_detach_db " & ValidateData.SQLString(dbName, 0, True)
            out = execCommand_SQL(query)
        End If
        Return out
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so "a]b" becomes "[a]]b]" and
    ''' cannot end the identifier early.
    ''' </summary>
    Private Shared Function quoteIdentifier(name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' The empty query WHERE 1 = 2 loads only the table's columns and keys, so the XML rows are
    ''' read into columns typed like the database table. The query's status is not checked and "OK"
    ''' is always returned. A missing file throws FileNotFoundException to the caller.
    ''' </summary>
    Public Function ReadXml(tableName As String, fileName As String, ByRef objDataView As myDataView) As String
        'Reads XML schema and data into DataSet.
        Dim rc As String
        Dim query As String
        Dim objDataSet As New DataSet()
        'Read XML schema.
        query = "SELECT * FROM " & tableName & " WHERE 1 = 2"
        rc = getDataSet_SQL(query, tableName, objDataSet)

        ' Create new FileStream to read schema with.
        Dim fsReadXmlSchema As New System.IO.FileStream(fileName, _
           System.IO.FileMode.Open)
        Try
            ' Read the XML schema into the DataSet.
            objDataSet.ReadXml(fsReadXmlSchema)
        Finally
            ' Close the FileStream.
            fsReadXmlSchema.Close()
        End Try
        fsReadXmlSchema = Nothing
        objDataView = New myDataView(objDataSet.Tables(tableName))
        Return "OK"
    End Function

    ''' <summary>
    ''' Set by setConnection and updated by open's detection. isAssistiti and isProntuario read it
    ''' to decide which upgrade chain runs.
    ''' </summary>
    Private connectionType As enConnectionType = enConnectionType.unknown
    ''' <summary>
    ''' Created anew by each socket token request and set to Nothing if that request throws. Every
    ''' socket-mode call sends through it, which is why each of them obtains a token first.
    ''' </summary>
    Private WithEvents MySyncConnection As SyncConnection = Nothing

    'Costruttore Principale dell'oggetto SQL
    'Prevede la creazione della chiave utilizzata per decodificare la password
    Public Sub New(Optional Check_Instance_Password As Boolean = True)
        Me.IntegrateSecurity = "false"
        Me.Pooling = "false"
        mySec = New Security
        mySec.defineKey("<ENCRYPTION_KEY_1>", "<ENCRYPTION_KEY_2>")
        _Check_Instance_Password = Check_Instance_Password

    End Sub


    Public Sub New(ByRef oGB As Data_Global)
        ' Calls the first constructor with its default, so instances built from Data_Global always
        ' run the password migration when opened.
        Me.New
        Me.BackupDirectory = [Global].obj_Parametri.BackupDirectory & "\"
        Me.DatiDirectory = oGB.DatiDirectory
        Me.Codice_Utente = oGB.obj_Titolare.Codice_Utente
        Me.Codice_Licenza = oGB.obj_Titolare.Codice_Licenza
        Me.CodiceFiscaleUtente = oGB.obj_Titolare.Codice_Fiscale_Titolare
        Me.myURL_Rete_SOAP = [Global].obj_Parametri.URL_Rete
        Me.myURL_Rete_SOCKET = [Global].obj_Parametri.RETE_Server_ADDR
        If [Global].obj_Parametri.RETE_Attiva_Log = "S" Then
            Debug_Path = oGB.TempDirectory
        Else
            Debug_Path = ""
        End If
        Me.Socket = [Global].obj_Parametri.RETE_Usa_Socket
        Me.swThread = False
        ' Starts in local mode. A remote archive has to be set explicitly afterwards.
        Me.Archivio_Rete = ""
    End Sub

    Public Function BackupNameAssistiti(Optional exclude_path As Boolean = False) As String
        ' Catalogue name, today's date as yyyy-MM-dd and a fixed suffix, for example
        ' "Dati.<yyyy-MM-dd>.dat.backup". Only the suffix differs from BackupNameProntuario, so
        ' two backups of the same catalogue on the same day get the same name.
        Dim out As String = InitialCatalog & "." & Now.ToString("yyyy-MM-dd") & ".dat.backup"
        If Not exclude_path Then
            out = IO.Path.Combine(myBackupDirectory, out)
        End If
        Return out
    End Function
    Public Function BackupNameProntuario(Optional exclude_path As Boolean = False) As String
        Dim out As String = InitialCatalog & "." & Now.ToString("yyyy-MM-dd") & ".tab.backup"
        If Not exclude_path Then
            out = IO.Path.Combine(myBackupDirectory, out)
        End If
        Return out
    End Function

    ' Thread per esecuzione codice
    Private Sub myThreadSQL(ByVal p As threadParameters)
        ' The local branch calls execCommand_SQL directly. Going through ExecCommand while
        ' swThread is True would start yet another thread for the same statement. The connection
        ' is opened fresh and closed again, so Db is Nothing afterwards.
        open()
        Dim rc As String = If(myArchivio_Rete = "", execCommand_SQL(p.strSQL), ExecCommand(p.strSQL)) ' --> Qua viene inserito il codice da eseguire
        p.rc = rc
        close()
    End Sub

    ' Thread per eseguire comandi sql
    'non ho messo un join supplementare tanto non c'è bisogno di iterazioni
    Public Function ExecThreadSQL(ByVal strSQL As String) As String
        Dim obj_ThreadStart As System.Threading.ParameterizedThreadStart
        Dim obj_Thread As System.Threading.Thread

        Dim parameters As New threadParameters(strSQL, Nothing, Nothing)

        ' Inizializzazione componenti
        obj_ThreadStart = New System.Threading.ParameterizedThreadStart(AddressOf myThreadSQL)
        obj_Thread = New System.Threading.Thread(obj_ThreadStart)


        ' Entry point ----------------------------------------------
        obj_Thread.Start(parameters)

        'azzero l'attività all'uscita -----------------------------
        obj_Thread.Join()
        Return parameters.rc
    End Function

    ' Thread per esecuzione codice (per import)
    Private Sub myThreadSQLimport(ByVal p As threadParameters)
        ' Always goes through ExecCommand and never opens or closes, so it follows the current
        ' remote or local mode and the current connection.
        Dim rc As String = ExecCommand(p.strSQL) ' --> Qua viene inserito il codice da eseguire
        p.rc = rc
    End Sub

    ' Thread per eseguire comandi sql
    'non ho messo un join supplementare tanto non c'è bisogno di iterazioni
    Public Function ExecThreadSQLimport(ByVal strSQL As String) As String
        Dim obj_ThreadStart As System.Threading.ParameterizedThreadStart
        Dim obj_Thread As System.Threading.Thread

        Dim parameters As New threadParameters(strSQL, Nothing, Nothing)

        ' Inizializzazione componenti
        obj_ThreadStart = New System.Threading.ParameterizedThreadStart(AddressOf myThreadSQLimport)
        obj_Thread = New System.Threading.Thread(obj_ThreadStart)


        ' Entry point ----------------------------------------------
        obj_Thread.Start(parameters)

        'azzero l'attività all'uscita -----------------------------
        obj_Thread.Join()
        Return parameters.rc
    End Function

    Public Function FileList(ByVal filename As String) As String
        ' Only builds the RESTORE FILELISTONLY text and does not run it. Single quotes are
        ' doubled, so "x'y.bak" becomes 'x''y.bak'.
        Return "RESTORE FILELISTONLY FROM DISK = '" & Replace(filename, "'", "''") & "' "
    End Function

    ''' <summary>
    ''' Switches later calls to local mode until Ripristina_Archivio_Rete. The pair does not nest: a
    ''' second call before restoring saves the empty name over the original.
    ''' </summary>
    Public Sub Salva_Archivio_Rete()
        myArchivio_Rete_Save = myArchivio_Rete
        myArchivio_Rete = ""
    End Sub
    Public Sub Ripristina_Archivio_Rete()
        myArchivio_Rete = myArchivio_Rete_Save
    End Sub


    '****************************************************'
    '*** ROUTINES PULITE PER ACCESSO AL DBMS REMOTO *** '
    '****************************************************'

    Private tocken As String = ""

    'Chiede il tocken al Socket Server
    Public Function Socket_GetTocken() As String

        Try
            MySyncConnection = New SyncConnection
            MySyncConnection.Debug_Path = myDebug_Path
            MySyncConnection.Synchronize(mySyncroObject)


            Dim rc As String = MySyncConnection.ConnectTo(myServer_ADDR, 6000)
            ' ConnectTo reports failure as text starting with "KO", which is returned unchanged.
            ' GenerateKey must succeed before the encrypted send.
            If Mid(rc, 1, 2) = "KO" Then
                Return rc
            End If
            rc = MySyncConnection.GenerateKey()
            If rc <> "OK" Then Return rc

            Dim tipoAccesso As String = myCodice_Utente & myCodice_Licenza

            Dim myNet As New NetObject
            Dim Request As New NetObject(tocken, "M", "GetTocken", tipoAccesso, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Each remote call saves the archive name before its request and writes it back
            ' afterwards, so the field holds after the call the same value it held before.
            Dim archivioReteBck As String = Archivio_Rete
            rc = MySyncConnection.SendEncrypted(Request, myNet)
            Archivio_Rete = archivioReteBck

            If rc <> "OK" Then Return rc

            rc = myNet.msg

            ' Replies of 7 characters or fewer are taken as the token without parsing. Longer
            ' replies are parsed as XML, and a reply that is not XML throws and ends in the Catch.
            If Len(rc) > 7 Then
                Dim myXML As New XmlDocument
                myXML.XmlResolver = Nothing
                myXML.InnerXml = rc
                Dim myErrors As XmlNodeList = myXML.GetElementsByTagName("error")
                If myErrors.Count > 0 Then
                    tocken = ""
                    Return myErrors.Item(0).InnerText
                End If
            End If
            ' Example: user code "123" and reply "abc" give the token "123abc".
            tocken = myCodice_Utente & rc
            Return "OK"
        Catch ex As Exception
            ' The half-open socket connection is dropped, so the next request starts a new one.
            ' The "KO " prefix matches the ConnectTo failures above.
            MySyncConnection = Nothing
            Return "KO " & ex.Message
        End Try

    End Function

    'Restituisce lo schema usato per la tabella specificata
    Public Function LeggiSchema(mySQL As String, tableName As String) As String

        Try
            Dim dsTable As New DataSet
            Dim rc As String = getDataSet_SQL(mySQL, tableName, dsTable)
            If rc = "OK" Then
                ' WriteXmlSchema writes into the stream and SaveMemoryStream rewinds it before
                ' reading, so the whole schema text is returned.
                Dim myStream As New System.IO.MemoryStream
                dsTable.WriteXmlSchema(myStream)
                Dim myStreamText As String = SaveMemoryStream(myStream)
                dsTable.Dispose()
                dsTable = Nothing
                myStream.Close()
                myStream = Nothing
                Return myStreamText
            Else
                Return "KO " & rc
            End If
        Catch ex As Exception
            Return "KO" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Asks the SOAP service for the schema of the remote query. The zipped reply is unpacked, and
    ''' an &lt;error&gt; element becomes "KO " plus its text.
    ''' </summary>
    Public Function LeggiSchemaRete(mySQL As String, tableName As String) As String
        Try
            Dim myws As New com.cysalin.web.fpfnet1
            myws.Url = URL_Rete_SOAP
            Dim archivioRete As String = myArchivio_Rete
            Dim rowxml As Byte() = myws.LeggiSchema(tocken, mySQL, tableName, myArchivio_Rete)
            myArchivio_Rete = archivioRete
            Dim myDoc As String = zip.unzip(rowxml, "")
            Dim myXML As New XmlDocument
            myXML.XmlResolver = Nothing
            myXML.InnerXml = myDoc
            Dim myErrors As XmlNodeList = myXML.GetElementsByTagName("error")
            If myErrors.Count > 0 Then
                Return "KO " & myErrors.Item(0).InnerText
            End If
            Return myDoc
        Catch ex As Exception
            Return "KO" & ex.Message
        End Try
    End Function

    'Ottiene un tocken valido dal webservice soap
    Public Function GetTocken() As String
        ' Socket mode takes its token from Socket_GetTocken. The rest of this method is the SOAP
        ' path only.
        If swSocket = "S" Then
            Return Socket_GetTocken()
        End If
        Try
            Dim tipoAccesso As String = myCodice_Utente & myCodice_Licenza

            ' The current key is saved and the empty pair defined for this one encoding, then
            ' restored. The database key set by readConfig survives the call.
            mySec.saveKey()
            mySec.defineKey("", "")
            tipoAccesso = mySec.code(tipoAccesso, True)
            mySec.restoreKey()

            Dim myws As New com.cysalin.web.fpfnet1
            myws.Url = URL_Rete_SOAP
            Dim archivioRete As String = myArchivio_Rete
            Dim rc As String = myws.GetTocken(tipoAccesso)
            myArchivio_Rete = archivioRete
            If Len(rc) > 7 Then
                Dim myXML As New XmlDocument
                myXML.XmlResolver = Nothing
                myXML.InnerXml = rc
                Dim myErrors As XmlNodeList = myXML.GetElementsByTagName("error")
                If myErrors.Count > 0 Then
                    tocken = ""
                    Return myErrors.Item(0).InnerText
                End If
            End If
            ' The token is kept encoded with the same empty pair, so SOAP calls send it in that
            ' form.
            tocken = myCodice_Utente & rc '** Tocken valido per le chiamate successive **
            mySec.saveKey()
            mySec.defineKey("", "")
            tocken = mySec.code(tocken, True)
            mySec.restoreKey()

            Return "OK"
        Catch ex As Exception
            ' Any failure clears the token, so the next remote call asks for a new one.
            tocken = ""
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Sends deletion data for the current archive. The socket path returns the server's message
    ''' and the SOAP path returns the service reply unchanged. The caller interprets either.
    ''' </summary>
    Public Function ApplicaCancellazioni(myData As String) As String
        Try
            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If
            If swSocket = "S" Then
                Dim myNet As New NetObject
                Dim archivioReteBck As String = Archivio_Rete
                Dim Request As New NetObject(tocken, "M", "ApplicaCancellazioni", "", Archivio_Rete, myData, Nothing, Nothing, Nothing)
                Dim rc As String = MySyncConnection.SendEncrypted(Request, myNet)
                Archivio_Rete = archivioReteBck
                If rc <> "OK" Then
                    Return rc
                Else
                    Return myNet.msg
                End If

            Else
                Dim myws As New com.cysalin.web.fpfnet1
                myws.Url = URL_Rete_SOAP
                Dim archivioRete As String = myArchivio_Rete
                Dim rc As String = myws.ApplicaCancellazioni(tocken, myArchivio_Rete, myData)
                myArchivio_Rete = archivioRete
                Return rc
            End If

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' SOAP only: socket mode returns "Non Implementato", even after a token was fetched.
    ''' </summary>
    Public Function SELTAREN_ApplicaCancellazioni(myData As String) As String
        Try
            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If
            If swSocket = "S" Then
                Return "Non Implementato"
            End If
            Dim myws As New com.cysalin.web.fpfnet1
            myws.Url = URL_Rete_SOAP
            Dim archivioRete As String = myArchivio_Rete
            Dim rc1 As String = myws.SELTAREN_ApplicaCancellazioni(tocken, myArchivio_Rete, myData)
            myArchivio_Rete = archivioRete
            Return rc1
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    'Aggiorna un record remoto
    Public Function UpdateRecord(tableName As String, guid As String, xml As String) As String
        Try
            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If

            If swSocket = "S" Then
                Dim myNet As New NetObject
                Dim archivioReteBck As String = Archivio_Rete
                Dim Request As New NetObject(tocken, "M", "AggiornaRecord", xml, tableName, Archivio_Rete, guid, Nothing, Nothing)
                Dim rc As String = MySyncConnection.SendEncrypted(Request, myNet)
                Archivio_Rete = archivioReteBck
                If rc <> "OK" Then Return rc
                Return myNet.msg
            End If
            '****************************
            Dim byt As Byte() = zip.zip(xml, "")
            Dim myws As New com.cysalin.web.fpfnet1
            myws.Url = URL_Rete_SOAP
            Dim archivioRete As String = myArchivio_Rete
            Dim rc1 As String = myws.AggiornaRecord(tocken, tableName, myArchivio_Rete, guid, byt)
            myArchivio_Rete = archivioRete
            Return rc1
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function


    'Aggiorna un set di record
    Public Function UpdateRecordSet(tableName As String, xml As String) As String
        Try
            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If

            If swSocket = "S" Then
                Dim myNet As New NetObject
                Dim archivioReteBck As String = Archivio_Rete
                Dim Request As New NetObject(tocken, "M", "AggiornaRecordSet", xml, tableName, Archivio_Rete, Nothing, Nothing, Nothing)
                Dim rc As String = MySyncConnection.SendEncrypted(Request, myNet)
                Archivio_Rete = archivioReteBck
                If rc <> "OK" Then Return rc
                Return myNet.msg
            End If
            '****************************

            Dim myws As New com.cysalin.web.fpfnet1
            myws.Url = URL_Rete_SOAP
            Dim byt As Byte() = zip.zip(xml, "")

            Dim archivioRete As String = myArchivio_Rete
            Dim rc1 As String

            rc1 = myws.AggiornaRecordSet(tocken, tableName, myArchivio_Rete, byt)
            myArchivio_Rete = archivioRete
            Return rc1
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' SOAP only; socket mode answers "Non Implementato". Both saved copies hold the same name, and
    ''' the field is written back from the first after the call.
    ''' </summary>
    Public Function SELTAREN_UpdateRecordSet(tableName As String, xml As String) As String
        Try
            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If

            If swSocket = "S" Then
                Return "Non Implementato"
            End If

            Dim myws As New com.cysalin.web.fpfnet1
            myws.Url = URL_Rete_SOAP
            Dim byt As Byte() = zip.zip(xml, "")
            Dim archivio_rete1 As String = myArchivio_Rete
            Dim archivio_rete2 As String = myArchivio_Rete
            Dim rc1 As String
            rc1 = myws.SELTAREN_AggiornaRecordSet(tocken, tableName, archivio_rete2, byt)
            myArchivio_Rete = archivio_rete1
            Return rc1
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Fills myDS in two steps. First the schema fixes the column types, then the data XML is read
    ''' into those typed columns. The schema comes from LeggiSchema, which runs mySQL on the local
    ''' connection, so the local database must be reachable and accept the query even in remote
    ''' mode.
    ''' </summary>
    Public Function GetRecordSet(ByRef myDS As Data.DataSet, tableName As String, mySQL As String) As String
        Try
            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If

            If swSocket = "S" Then
                Dim myNet As New NetObject
                Dim myNet2 As New NetObject
                Dim archivioReteBck As String = Archivio_Rete
                Dim rc As String = LeggiSchema(mySQL, tableName)
                Archivio_Rete = archivioReteBck

                ' LeggiSchema marks its own failures with a "KO" prefix. Other text is taken as an
                ' XSD, checked for an <error> element and then loaded.
                If Mid(rc, 1, 2) = "KO" Then
                    Return rc
                End If

                Dim myXML As New XmlDocument
                myXML.XmlResolver = Nothing
                myXML.InnerXml = rc
                Dim myErrors As XmlNodeList = myXML.GetElementsByTagName("error")
                If myErrors.Count > 0 Then
                    Return myErrors.Item(0).InnerText
                End If

                Dim myStream As System.IO.Stream = LoadMemoryStream(rc)
                Dim xmlReader As New System.Xml.XmlTextReader(myStream)
                xmlReader.DtdProcessing = DtdProcessing.Prohibit
                myDS.ReadXmlSchema(xmlReader)


                archivioReteBck = Archivio_Rete
                ' The data request carries the query, table and archive name. The reply XML is
                ' checked for an <error> element before being read into the schema already loaded.
                Dim Request As New NetObject(tocken, "M", "LeggiRecordSet", mySQL, tableName, Archivio_Rete, Nothing, Nothing, Nothing)
                rc = MySyncConnection.SendEncrypted(Request, myNet2)
                Archivio_Rete = archivioReteBck

                If rc <> "OK" Then Return rc

                rc = myNet2.msg
                myXML.InnerXml = rc
                myErrors = myXML.GetElementsByTagName("error")
                If myErrors.Count > 0 Then
                    Return myErrors.Item(0).InnerText
                End If

                Dim myStream2 As System.IO.Stream = LoadMemoryStream(rc)
                Dim xmlTextReader2 As New System.Xml.XmlTextReader(myStream2)
                xmlTextReader2.DtdProcessing = DtdProcessing.Prohibit
                myDS.ReadXml(xmlTextReader2)
                Return "OK"
            End If
            '****************************
            Dim myws As New com.cysalin.web.fpfnet1
            myws.Url = URL_Rete_SOAP

            Dim archivioRete As String = myArchivio_Rete
            Dim rc1 As String = LeggiSchema(mySQL, tableName)
            myArchivio_Rete = archivioRete
            If Mid(rc1, 1, 2) = "KO" Then
                Return rc1
            End If


            Dim myXML1 As New XmlDocument
            myXML1.XmlResolver = Nothing
            myXML1.InnerXml = rc1
            Dim myErrors1 As XmlNodeList = myXML1.GetElementsByTagName("error")
            If myErrors1.Count > 0 Then
                Return myErrors1.Item(0).InnerText
            End If

            Dim myStream21 As System.IO.Stream = LoadMemoryStream(rc1)
            Dim xmlTextReader21 As New System.Xml.XmlTextReader(myStream21)
            xmlTextReader21.DtdProcessing = DtdProcessing.Prohibit
            myDS.ReadXmlSchema(xmlTextReader21)

            ' In SOAP mode the data comes back zipped and is unpacked before being checked and
            ' read, the same way as in the socket branch.
            Dim byt As Byte() = myws.LeggiRecordSet(tocken, tableName, myArchivio_Rete, mySQL)
            myArchivio_Rete = archivioRete
            rc1 = zip.unzip(byt, "")
            myXML1.InnerXml = rc1
            myErrors1 = myXML1.GetElementsByTagName("error")
            If myErrors1.Count > 0 Then
                Return myErrors1.Item(0).InnerText
            End If
            Dim myStream22 As System.IO.Stream = LoadMemoryStream(rc1)
            Dim xmlTextReader22 As New System.Xml.XmlTextReader(myStream22)
            xmlTextReader22.DtdProcessing = DtdProcessing.Prohibit
            myDS.ReadXml(xmlTextReader22)
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Same two steps as GetRecordSet, but the server returns only page numPage of size dimPage. In
    ''' SOAP mode the schema comes from the service instead of the local database.
    ''' </summary>
    Public Function GetPagedRecordSet(ByRef myDS As Data.DataSet, tableName As String, mySQL As String, dimPage As Integer, numPage As Integer) As String
        Try
            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If

            If swSocket = "S" Then
                Dim myNet As New NetObject
                Dim myNet2 As New NetObject
                Dim archivioReteBck As String = Archivio_Rete
                Dim rc As String = LeggiSchema(mySQL, tableName)
                Archivio_Rete = archivioReteBck

                If Mid(rc, 1, 2) = "KO" Then
                    Return rc
                End If

                Dim myXML As New XmlDocument
                myXML.XmlResolver = Nothing
                myXML.InnerXml = rc
                Dim myErrors As XmlNodeList = myXML.GetElementsByTagName("error")
                If myErrors.Count > 0 Then
                    Return myErrors.Item(0).InnerText
                End If

                Dim myStream As System.IO.Stream = LoadMemoryStream(rc)
                Dim xmlReader As New System.Xml.XmlTextReader(myStream)
                xmlReader.DtdProcessing = DtdProcessing.Prohibit
                myDS.ReadXmlSchema(xmlReader)


                archivioReteBck = Archivio_Rete
                Dim Request As New NetObject(tocken, "M", "LeggiPageRecordSet", mySQL, tableName, Archivio_Rete, dimPage, numPage, Nothing)
                rc = MySyncConnection.SendEncrypted(Request, myNet2)
                Archivio_Rete = archivioReteBck

                If rc <> "OK" Then Return rc

                rc = myNet2.msg
                myXML.InnerXml = rc
                myErrors = myXML.GetElementsByTagName("error")
                If myErrors.Count > 0 Then
                    Return myErrors.Item(0).InnerText
                End If

                Dim myStream2 As System.IO.Stream = LoadMemoryStream(rc)
                Dim xmlTextReader2 As New System.Xml.XmlTextReader(myStream2)
                xmlTextReader2.DtdProcessing = DtdProcessing.Prohibit
                myDS.ReadXml(xmlTextReader2)
                Return "OK"
            End If
            '*****************************************************************
            Dim myws As New com.cysalin.web.fpfnet1
            myws.Url = URL_Rete_SOAP

            Dim archivioRete As String = myArchivio_Rete

            Dim rc2 As String
            Dim rc1 As String
            Dim byt0 As Byte() = myws.LeggiSchema(tocken, mySQL, tableName, myArchivio_Rete)
            myArchivio_Rete = archivioRete
            rc1 = zip.unzip(byt0, "")

            Dim myXML1 As New XmlDocument
            myXML1.XmlResolver = Nothing
            myXML1.InnerXml = rc1
            Dim myErrors1 As XmlNodeList = myXML1.GetElementsByTagName("error")
            If myErrors1.Count > 0 Then
                Return myErrors1.Item(0).InnerText
            End If

            Dim myStream21 As System.IO.Stream = LoadMemoryStream(rc1)
            Dim xmlTextReader21 As New System.Xml.XmlTextReader(myStream21)
            xmlTextReader21.DtdProcessing = DtdProcessing.Prohibit
            myDS.ReadXmlSchema(xmlTextReader21)

            Dim byt As Byte() = myws.LeggiPageRecordSet(tocken, tableName, myArchivio_Rete, mySQL, dimPage, numPage)
            myArchivio_Rete = archivioRete
            rc2 = zip.unzip(byt, "")
            myXML1.InnerXml = rc2
            myErrors1 = myXML1.GetElementsByTagName("error")
            If myErrors1.Count > 0 Then
                Return myErrors1.Item(0).InnerText
            End If
            Dim myStream22 As System.IO.Stream = LoadMemoryStream(rc2)
            Dim xmlTextReader22 As New System.Xml.XmlTextReader(myStream22)
            xmlTextReader22.DtdProcessing = DtdProcessing.Prohibit
            myDS.ReadXml(xmlTextReader22)
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Finds the remote archive name of the current user in the UtentiRete list. The first matching
    ''' row wins, and "KO" means no row matched.
    ''' </summary>
    Public Function Cerca_Archivio_Rete(ByRef Nome_Archivio_Rete As String) As String

        Dim myUtenti As New DataSet
        Dim rc1 As String = UtentiRete(myUtenti)
        If rc1 <> "OK" Then
            Return rc1
        End If

        For i = 0 To myUtenti.Tables(0).Rows.Count - 1

            ' Compared with Val, so codes differing only in leading zeros match: Val("007") = 7 =
            ' Val("7").
            If Val(myUtenti.Tables(0).Rows(i).Item("codice_utente")) = Val(myCodice_Utente) Then
                Nome_Archivio_Rete = myUtenti.Tables(0).Rows(i).Item("nome_db")
                Return "OK"
            End If

        Next

        Return "KO"

    End Function

    ''' <summary>
    ''' Asks the server for the users of this installation, sending the user code and program
    ''' version. The XML reply is read into myDS; Cerca_Archivio_Rete uses its first table.
    ''' </summary>
    Public Function UtentiRete(ByRef myDS As Data.DataSet) As String

        Try

            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If

            Dim rc1 As String
            If swSocket = "S" Then
                Dim myNet As New NetObject
                Dim archivioReteBck As String = Archivio_Rete
                Dim Request As New NetObject(tocken, "M", "UtentiRete", myCodice_Utente, Versione_Completa_Programma, Nothing, Nothing, Nothing, Nothing)
                Dim rc As String = MySyncConnection.SendEncrypted(Request, myNet)
                Archivio_Rete = archivioReteBck
                If rc <> "OK" Then Return rc
                rc1 = myNet.msg
            Else
                Dim myws As New com.cysalin.web.fpfnet1
                myws.Url = URL_Rete_SOAP

                Dim archivioRete As String = myArchivio_Rete
                rc1 = myws.UtentiRete(tocken, myCodice_Utente, Versione_Completa_Programma)
                myArchivio_Rete = archivioRete
            End If
            Dim myXML As New XmlDocument
            myXML.XmlResolver = Nothing
            myXML.InnerXml = rc1
            Dim myErrors As XmlNodeList = myXML.GetElementsByTagName("error")
            If myErrors.Count > 0 Then
                Return myErrors.Item(0).InnerText
            End If
            Dim myStream As System.IO.Stream = LoadMemoryStream(rc1)
            Dim xmlReader As New System.Xml.XmlTextReader(myStream)
            xmlReader.DtdProcessing = DtdProcessing.Prohibit
            myDS.ReadXml(xmlReader)
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Asks the server to restore dbname. Socket mode only: in SOAP mode a message box is shown and
    ''' "KO" returned. Any server message other than "OK" is returned as the error.
    ''' </summary>
    Public Function RestoreRete(dbname As String, dest_folder As String, temp_folder As String) As String

        Try
            If tocken = "" Then
                Dim rc As String = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If

            Dim rc1 As String
            If swSocket = "S" Then

                Dim myNet As New NetObject
                Dim archivioReteBck = Archivio_Rete
                Dim Request As New NetObject(tocken, "M", "RestoreBackup", Nothing, dbname, dest_folder, temp_folder, Nothing, Nothing)
                Dim rc As String = MySyncConnection.SendEncrypted(Request, myNet)
                Archivio_Rete = archivioReteBck
                If rc <> "OK" Then Return rc
                rc1 = myNet.msg

            Else

                ' swSocket <> "S"

                MsgBox("Funzione non implementata in modalità SOAP", MsgBoxStyle.OkOnly, "ATTENZIONE")
                Return "KO"

            End If

            If rc1 <> "OK" Then
                Return rc1
            End If

            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    'Carica una stringa in una memorystream
    Public Function LoadMemoryStreamOld(strInp As String) As IO.Stream
        Dim length As Integer = Len(strInp)
        Dim myByte(length) As Byte
        Dim i As Integer
        For i = 0 To length - 1
            myByte(i) = Asc(Mid(strInp, i + 1, 1))
        Next

        Dim myMemoryStream As New System.IO.MemoryStream
        myMemoryStream.Write(myByte, 0, length)
        myMemoryStream.Position = 0
        Return myMemoryStream
    End Function

    ''' <summary>
    ''' UTF-8 bytes of the text, with the stream starting at position 0. Every XML reply and schema
    ''' in this class is parsed through it.
    ''' </summary>
    Public Function LoadMemoryStream(strInp As String) As IO.Stream
        Dim enc As UTF8Encoding = New UTF8Encoding()
        Dim myMemoryStream As New System.IO.MemoryStream(enc.GetBytes(strInp))
        Return myMemoryStream
    End Function

    'Effettua il salvataggio di una memory stream in una stringa
    Public Function SaveMemoryStreamOld(ByRef stream As System.IO.MemoryStream) As String
        Dim length As Integer = stream.Length

        Dim stringa As New System.Text.StringBuilder(length)
        Dim myByte(length) As Byte


        stream.Position = 0
        stream.Read(myByte, 0, length)
        Dim i As Integer = 0
        For i = 0 To length - 1
            stringa.Append(Chr(myByte(i)))
        Next
        Return stringa.ToString
    End Function

    ''' <summary>
    ''' Rewinds before reading because the writer leaves the position at the end. The reader is not
    ''' closed, so the caller still owns and closes the stream.
    ''' </summary>
    Public Function SaveMemoryStream(ByRef stream As System.IO.MemoryStream) As String
        stream.Position = 0
        Dim myReader As New System.IO.StreamReader(stream)
        Dim stringa As String = myReader.ReadToEnd
        Return stringa
    End Function

    ''' <summary>
    ''' Local or remote according to Archivio_Rete. GetRecordSet takes the table before the query,
    ''' the reverse of getDataSet_SQL.
    ''' </summary>
    Public Function GetDataSet(ByRef myDS As Data.DataSet, mySQL As String, tableName As String) As String

        If myArchivio_Rete = "" Then
            Return getDataSet_SQL(mySQL, tableName, myDS)
        Else
            Return GetRecordSet(myDS, tableName, mySQL)
        End If
    End Function

    ''' <summary>
    ''' The result is always table "tbl" of a new DataSet. On any failure myDT is set to Nothing, so
    ''' callers should check the status before using it.
    ''' </summary>
    Public Function GetDataTable(ByRef myDT As Data.DataTable, mySQL As String) As String
        Dim rc As String
        Dim myDS As New Data.DataSet
        If myArchivio_Rete = "" Then
            rc = getDataSet_SQL(mySQL, "tbl", myDS)
        Else
            rc = GetRecordSet(myDS, "tbl", mySQL)
        End If
        If rc = "OK" Then
            myDT = myDS.Tables("tbl")
        Else
            myDT = Nothing
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Same as GetDataTable but always local, whatever Archivio_Rete holds.
    ''' </summary>
    Public Function GetDataTable_sql(ByRef myDT As Data.DataTable, mySQL As String) As String
        Dim rc As String
        Dim myDS As New Data.DataSet
        rc = getDataSet_SQL(mySQL, "tbl", myDS)
        If rc = "OK" Then
            myDT = myDS.Tables("tbl")
        Else
            myDT = Nothing
        End If
        Return rc
    End Function
    ''' <summary>
    ''' The remote branch loads the table with GetRecordSet and wraps it in a view. On failure myDV
    ''' is left as it was.
    ''' </summary>
    Public Function getView(ByRef myDV As myDataView, mySQL As String, tableName As String) As String

        If myArchivio_Rete = "" Then
            Return getViewLocal(mySQL, tableName, myDV)
        Else
            Dim myDS As New Data.DataSet
            Dim rc As String = GetRecordSet(myDS, tableName, mySQL)
            If rc <> "OK" Then Return rc
            myDV = New myDataView(myDS.Tables(tableName))
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Local statements run directly, or through ExecThreadSQL when swThread is True. Remote
    ''' statements go by socket or SOAP.
    ''' </summary>
    Public Function ExecCommand(mySQL As String) As String

        If myArchivio_Rete = "" Then
            If myswThread Then
                Return ExecThreadSQL(mySQL)
            Else
                Return execCommand_SQL(mySQL)
            End If
        End If

        Try
            Dim rc As String
            If tocken = "" Then
                rc = GetTocken()
                If rc <> "OK" Then
                    Return rc
                End If
            End If

            If swSocket = "S" Then

                Dim myNet As New NetObject
                Dim archivioReteBck = Archivio_Rete
                Dim Request As New NetObject(tocken, "M", "EseguiCommand", mySQL, Archivio_Rete, Nothing, Nothing, Nothing, Nothing)
                rc = MySyncConnection.SendEncrypted(Request, myNet)
                Archivio_Rete = archivioReteBck
                If rc <> "OK" Then Return rc
                rc = myNet.msg
            Else
                Dim byt0 As Byte() = zip.zip(mySQL, "")

                Dim myws As New com.cysalin.web.fpfnet1
                myws.Url = URL_Rete_SOAP

                Dim archivioRete As String = myArchivio_Rete
                rc = myws.EseguiCommand(tocken, Archivio_Rete, byt0)
                myArchivio_Rete = archivioRete
            End If
            ' "OK" means success. Any other reply is parsed as XML: an <error> element gives its
            ' text, no <error> gives "KO", and a reply that is not XML throws and its exception
            ' message is returned.
            If rc = "OK" Then Return rc
            Dim myXML As New XmlDocument
            myXML.XmlResolver = Nothing
            myXML.InnerXml = rc
            Dim myErrors As XmlNodeList = myXML.GetElementsByTagName("error")
            If myErrors.Count > 0 Then
                Return myErrors.Item(0).InnerText
            Else
                Return "KO"
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads the server time through GetRecordSet, which always takes the remote path. If local
    ''' time differs by more than 30 seconds, it offers to move the PC clock by the difference.
    ''' </summary>
    Public Sub check_server_time()

        Dim rc As String = ""

        Dim dt_server As DateTime, dt_local As DateTime
        Dim dsServer As New DataSet
        Dim i As Integer = 0

        ' Up to 10 attempts. The tenth failure, with i = 9, shows a message and leaves without
        ' comparing.
        Do
            rc = GetRecordSet(dsServer, "ora", "SELECT GETDATE()")
            If i = 9 And rc <> "OK" Then
                MsgBox("Impossibile ottenere l'ora del server, potrebbero verificarsi problemi di sincronizzazione", MsgBoxStyle.Critical, "Sincronizzazione orologi")
                Exit Sub
            End If
            If rc = "OK" Then Exit Do
            i = i + 1
        Loop Until i = 10

        dt_server = CDate(dsServer.Tables(0).Rows(0).Item(0))
        dt_local = Now()
        Dim ts As System.TimeSpan = dt_server.Subtract(dt_local)

        ' Example: server 10:00:45, local 10:00:00 gives ts = 45 s. That is above 30, so the
        ' message shows "45sec". Negative parts are shown as absolute values.
        If Math.Abs(ts.TotalSeconds) > 30 Then
            Dim msg As String = "La data sul server:  " & dt_server & vbCrLf & "e quella in locale:  " & dt_local & vbCrLf & vbCrLf & "differiscono di:  "
            If ts.Days <> 0 Then msg = msg & Math.Abs(ts.Days) & "g  "
            If ts.Hours <> 0 Then msg = msg & Math.Abs(ts.Hours) & "h  "
            If ts.Minutes <> 0 Then msg = msg & Math.Abs(ts.Minutes) & "min  "
            If ts.Seconds <> 0 Then msg = msg & Math.Abs(ts.Seconds) & "sec  "
            msg = msg & vbCrLf & vbCrLf & "Data e orario DEVONO combaciare affinchè non si verifichino errori durante la sincronizzazione" & vbCrLf & vbCrLf & "Premere OK per adeguare l'ora del pc a quella del server." & vbCrLf & vbCrLf & "Premendo ANNULLA la data del PC non verrà modificata ma alcuni dati potrebbero non essere trasmessi o ricevuti dal server"
            Select Case System.Windows.Forms.MessageBox.Show(msg, "Sincronizzazione orologio", Windows.Forms.MessageBoxButtons.OKCancel, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.MessageBoxDefaultButton.Button1)
                Case System.Windows.Forms.DialogResult.OK
                    ' Assigning TimeOfDay and Today sets the Windows system clock. This needs the
                    ' right to change the system time, otherwise it throws.
                    TimeOfDay = Now.Add(ts)
                    Today = Now.Add(ts)
                    dt_local = Now()
                Case System.Windows.Forms.DialogResult.Cancel
                    MsgBox("Si è scelto di non aggiornare l'orario del pc, potrebbero verificarsi problemi di sincronizzazione", MsgBoxStyle.Critical, "Sincronizzazione orologi")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Records this database as the master under the owner's registry key, which isMasterDB later
    ''' compares against. A local archive must belong to the current owner; remote archives skip
    ''' that check.
    ''' </summary>
    Public Function setAsMasterDB() As String
        Try

            If Archivio_Rete = "" Then
                'verifica che il titolare dell'archivio corrente sia il titolare 
                If Titolare.titolare_archivio <> [Global].GB.obj_Titolare.Codice_Utente Then
                    Return "Non si può impostare come principale l'archivio corrente, perchè appartiene ad un altro titolare."
                End If
            End If

            ' A local Security shadows the field, so the fixed key used here does not replace the
            ' database key in mySec. readTitolare decodes master_pwd with the same fixed key.
            Dim mySec As New Security
            mySec.defineKey("<ENCRYPTION_KEY_1>", "<ENCRYPTION_KEY_2>")
            Try
                ' The whole key is removed first so values from an earlier master do not remain. A
                ' missing key or any other error here is ignored.
                My.Computer.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente)
            Catch ex As Exception
            End Try
            ' master_id takes the configuration key hasc2, which isMasterDB compares exactly.
            ' Server and catalogue are stored as they are, and user and password are encoded.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_id", _config.hasc2)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_path", myDataSource)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_name", myInitialCatalog)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_user", mySec.code(myUserID, True))
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_pwd", mySec.code(myPassword, True))
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\" & [Global].GB.obj_Titolare.Codice_Utente, "master_rete", Archivio_Rete)
            mySec = Nothing
            Return "OK"
        Catch ex As Exception
            Return "E' avvenuto un errore impostando l'archivio come princpiale:" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
        End Try
    End Function

    'Routine che effettua la decodifica dei certificati rilasciati a terzi
    Public Sub decodifica_certificati(ByRef myDS As DataSet)

        Dim n As Integer = myDS.Tables(0).Rows.Count

        For i = 0 To n - 1
            With myDS.Tables(0).Rows(i)
                .Item("nome") = mySec.decode(Qy.cstrx(.Item("nome")), False)
            End With
        Next
    End Sub

    'Routine che effettua la decodifica degli esami esiti
    Public Sub decodifica_esami_esiti(ByRef myDS As DataSet)

        ' Same in-place decoding for the four text columns of the exam results rows.
        Dim n As Integer = myDS.Tables(0).Rows.Count

        For i = 0 To n - 1
            With myDS.Tables(0).Rows(i)
                .Item("nome") = mySec.decode(Qy.cstrx(.Item("nome")), False)
                .Item("nota_esito") = mySec.decode(Qy.cstrx(.Item("nota_esito")), False)
                .Item("quesito_diagnostico") = mySec.decode(Qy.cstrx(.Item("quesito_diagnostico")), False)
                .Item("nota_prescrizione") = mySec.decode(Qy.cstrx(.Item("nota_prescrizione")), False)
            End With
        Next

    End Sub

    'Routine che effettua la decodifica degli esami storico
    Public Sub decodifica_esami_storico(ByRef myDS As DataSet)

        ' Same in-place decoding for the six columns of the exam history rows.
        Dim n As Integer = myDS.Tables(0).Rows.Count

        For i = 0 To n - 1
            With myDS.Tables(0).Rows(i)
                .Item("nota_prescrizione") = mySec.decode(Qy.cstrx(.Item("nota_prescrizione")), False)
                .Item("quesito_diagnostico") = mySec.decode(Qy.cstrx(.Item("quesito_diagnostico")), False)
                .Item("codice_dm96") = mySec.decode(Qy.cstrx(.Item("codice_dm96")), False)
                .Item("codice_reg") = mySec.decode(Qy.cstrx(.Item("codice_reg")), False)
                .Item("nome") = mySec.decode(Qy.cstrx(.Item("nome")), False)
                .Item("nota_esame") = mySec.decode(Qy.cstrx(.Item("nota_esame")), False)
            End With
        Next

    End Sub

#Region "Check database password"
    'Solo per compatibilità
    Private Sub checkInstancePassword()
        If _Check_Instance_Password Then
            If legacyDbPasswords.Contains(Me.Password) Then
                [Global].LogUpgrade.Info("La conessione selezionata riporta una delle vecchie password di default, provo a sostituirla")
                Try
                    ' Each legacy password is tried in list order on a new connection. The first
                    ' that opens ends the loop, and failing the last one rethrows its error into
                    ' the outer Catch.
                    For i As Integer = 0 To legacyDbPasswords.Count - 1
                        myPassword = legacyDbPasswords(i)
                        setConnectionString()
                        Db = New SqlClient.SqlConnection(connectionString)
                        Try
                            [Global].LogUpgrade.InfoFormat("Provo ad aprire la conessione selezionata usando una delle vecchie password di default {0}", i)
                            Db.Open()
                            Exit For
                        Catch ex1 As SqlException
                            [Global].LogUpgrade.ErrorFormat("Impossibile aprire la conessione selezionata usando la vecchia password di default {0}", i, ex1)
                            If i = legacyDbPasswords.Count - 1 Then Throw ex1
                        End Try
                    Next
                    [Global].LogUpgrade.Info("Conessione selezionata aperta utilizzando una delle vecchie password di default")

                    changeInstancePassword()

                Catch ex As SqlException
                    Dim instancePasswordErrors As New List(Of Integer)(New Integer() {233, 3279, 4060, 18456})
                    ' Only the error numbers in this list lead to a try with the resource default
                    ' password. Any other error is just logged, and open then continues with the
                    ' connection as it is.
                    If instancePasswordErrors.Contains(ex.Errors(0).Number) Then
                        Dim msg As String = "Non è stato possibile connettersi al db {0}\{1} usando una delle vecchie password." & vbCrLf & "Verrà effettuato un tentativo di connessione usando la nuova password di Default"
                        msg = String.Format(msg, DataSource, InitialCatalog)
                        [Global].LogUpgrade.Info(String.Format(msg, DataSource))
                        ' From here on the instance uses the default password. The connection is
                        ' closed after the test so that open reopens it at its next step, and the
                        ' connection files are updated.
                        myPassword = My.Resources.defaultDbPassword
                        setConnectionString()
                        Db = New SqlClient.SqlConnection(connectionString)
                        Try
                            Db.Open()
                            msg = "E' stato possibile connettersi al db {0}\{1} usando la nuova password di default." & vbCrLf & "La nuova password verrà impostata in tutti i file di connessione"
                            msg = String.Format(msg, DataSource, InitialCatalog)
                            [Global].LogUpgrade.Info(String.Format(msg, DataSource))
                            Db.Close()
                            changeConnectionsPassword()
                        Catch ex2 As SqlException
                            Dim msg1 As String = "Non è stato possibile connettersi all'istanza {0} neanche usando la nuova password di default"
                            msg1 = String.Format(msg1, DataSource)
                            [Global].LogUpgrade.Error(String.Format(msg1, DataSource), ex2)
                        End Try
                    Else
                        [Global].LogUpgrade.ErrorFormat("Non è stato possibile aprire la connessione per il seguente errore: " & ex.Errors(0).Number, ex)
                    End If

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Changes the sa password from the legacy value to the resource default on the already open
    ''' connection. After success, Db is closed and replaced by an unopened connection using the new
    ''' password, which open then opens.
    ''' </summary>
    Private Sub changeInstancePassword()
        Dim query As String = String.Format("sp_password @old = '{0}', @new = '{1}',  @loginame ='sa'", Password, My.Resources.defaultDbPassword)
        Dim res = ExecCommand(query)
        If res = "OK" Then
            [Global].LogUpgrade.InfoFormat("Sostituita la password di default per l'istanza {0}", DataSource)
            ' This runs while Password still holds the legacy value. That is harmless because
            ' changeConnectionsPassword matches files by server and by the legacy literals, not by
            ' Password.
            changeConnectionsPassword()

            myPassword = My.Resources.defaultDbPassword
            setConnectionString()
            Db.Close()
            Db = New SqlClient.SqlConnection(connectionString)
        Else
            Dim msg As String = "Non è stato possibile reimpostare la password di default per l'istanza {0} a causa del seguente errore:" & vbCrLf & res
            msg = String.Format(msg, DataSource)
            [Global].LogUpgrade.Error(msg)
        End If
    End Sub
    ''' <summary>
    ''' Scans every *.connessione.xml file in the configuration directory. Files pointing at this
    ''' server with a legacy password get the resource default.
    ''' </summary>
    Private Sub changeConnectionsPassword()
        Dim query As String = String.Format("sp_password @old = '{0}', @new = '{1}',  @loginame ='sa'", Password, My.Resources.defaultDbPassword)
        Dim di As New IO.DirectoryInfo([Global].GB.ConfigDirectory)
        For Each fi As IO.FileInfo In di.GetFiles("*.connessione.xml")
            Dim DC As New Data_Connessione
            Dim rc As String = ""
            Dim save As Boolean = False
            DC = DC.Load(fi.FullName, DC.GetType, rc)
            If DC Is Nothing Then
                [Global].LogUpgrade.Error(String.Format("Non è stato possibile caricare il file {0}" & vbCrLf & "{1}", fi.FullName, rc))
                Continue For
            End If
            ' Server names are compared case-insensitively. The patient and catalogue halves are
            ' checked separately, so only the half on this server changes.
            If (DataSource.ToUpper = DC.DataSource_Assistiti.ToUpper) AndAlso (DC.Password_Assistiti = "<LEGACY_DB_PASSWORD_1>" Or DC.Password_Assistiti = "<LEGACY_DB_PASSWORD_2>") Then
                DC.Password_Assistiti = My.Resources.defaultDbPassword
                Dim msg As String = "Sostituita la password di default per il DB ASSISTITI {0}\{1} nel file {2}"
                [Global].LogUpgrade.Info(String.Format(msg, DataSource, InitialCatalog, fi.FullName))
                save = True
            End If
            If (DataSource.ToUpper = DC.DataSource_Tabelle.ToUpper) AndAlso (DC.Password_Tabelle = "<LEGACY_DB_PASSWORD_1>" Or DC.Password_Tabelle = "<LEGACY_DB_PASSWORD_2>") Then
                DC.Password_Tabelle = My.Resources.defaultDbPassword
                Dim msg As String = "Sostituita la password di default per il DB PRONTUARIO {0}\{1} nel file {2}"
                [Global].LogUpgrade.Info(String.Format(msg, DataSource, InitialCatalog, fi.FullName))
                save = True
            End If
            ' Each file is saved at most once, even when both halves changed. Load and save
            ' failures are logged and the scan continues.
            If save Then
                [Global].LogUpgrade.Info(String.Format("Salvataggio del file {0}", fi.FullName))
                Dim res = DC.Save(fi.FullName)
                If res <> "OK" Then [Global].LogUpgrade.Error(String.Format("Non è stato possibile salvare il file {0}" & vbCrLf & "{1}", fi.FullName, res))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Equal text ignoring case means the same server. Otherwise the host parts before "\" are
    ''' resolved through DNS and their host names compared. The instance part is ignored, so "PC1\A"
    ''' and "PC1\B" give True.
    ''' </summary>
    Public Shared Function isSameServer(firstSqlInstanceURN As String, secondSqlInstanceURN As String) As Boolean
        Try
            If firstSqlInstanceURN.ToUpper = secondSqlInstanceURN.ToUpper Then Return True
            ' A name without "\" makes IndexOf return -1 and Remove throw. Such names, like DNS
            ' failures, end in the Catch and give False.
            Dim retFirst As IPHostEntry = Dns.GetHostEntry(firstSqlInstanceURN.Remove(firstSqlInstanceURN.IndexOf("\")))
            Dim retSecond As IPHostEntry = Dns.GetHostEntry(secondSqlInstanceURN.Remove(secondSqlInstanceURN.IndexOf("\")))
            If retFirst.HostName = retSecond.HostName Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Acts only on patient databases. It creates a master user for the current owner when the
    ''' database has no users, or when it has none named after the owner's archive code.
    ''' </summary>
    Public Function createDefaultUser() As TriState
        'Precondizione:
        '*************
        'Controlla se sono presenti utenti oppure se l'utente definito come master non ha accesso
        'Se l'elenco degli utenti contiene qualche elemento non fa niente
        'Se invece non sono presenti utenti oppure se l'utente definito come master non è tra quelli in elenco crea un utente base
        '
        'Ritorna: UseDefault se il default era già presente
        '         TriState.False se c'è stato un errore nella creazione. Il chiamante dovrà visualizzare il messaggio di errore
        '         TriState.True  se l' utente è stato creato correttamente

        If Me.isAssistiti Then
            Dim utente_master As New Record_Utenti
            Dim dicUtenti As Dictionary(Of Guid, Record_Utenti) = Record_Utenti.getListaUtenti(Me)
            Dim swTerminato As Boolean = False
            Dim strsql As String = "SELECT *, utente + ' - ' + cognome +  ' ' + nome as text FROM seltaren_utenti $where$ ORDER BY ultimo_accesso desc, utente"
            Dim dt As myDataView = New myDataView
            Dim swCreateDefaultUser As Boolean = False
            ' An empty user list also stamps the current owner on the archive, so the owner check
            ' below and later setAsMasterDB accept this owner.
            If dicUtenti.Count = 0 Then
                swCreateDefaultUser = True
                Me.readTitolare()
                Me.Titolare.titolare_archivio = [Global].GB.obj_Titolare.Codice_Utente
                Me.Titolare.Update(Me)
            End If
            If Not swCreateDefaultUser Then
                ' With users present, a missing user is only created when the current owner owns
                ' the archive. Archives of other owners are left unchanged.
                If [Global].GB.obj_Titolare.Codice_Utente = Me.Titolare.titolare_archivio Then
                    utente_master.ReadByNomeUtente(Me.Titolare.titolare_archivio, Me)
                    If utente_master.rc = "NF" Then swCreateDefaultUser = True
                End If
            End If

            If swCreateDefaultUser Then
                utente_master = New Record_Utenti
                utente_master.utente = [Global].GB.obj_Titolare.Codice_Utente
                utente_master.codice_fiscale = [Global].GB.obj_Titolare.Codice_Fiscale_Titolare
                utente_master.nome = [Global].GB.obj_Titolare.Nome
                utente_master.cognome = [Global].GB.obj_Titolare.Cognome
                utente_master.tipoUtente = Record_Utenti.enTipoUtente.Medico
                utente_master.utente_master = "S"
                utente_master.stato_utente = Record_Utenti.enStatoUtente.password_iniziale
                ' The initial password is a random GUID and the salt is 16 random characters from
                ' the given alphabet. The password must then be set from the password_iniziale
                ' state before real use.
                utente_master.password = Guid.NewGuid.ToString
                utente_master.password_salt = Security.Create_salt(16, "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789!@#$%^&*()_+=][}{<>")
                utente_master.ultimo_accesso = Now()
                utente_master.aggiornamento_data = New Date(567709344000000000)
                ' The password issue date is three months and one day before now.
                utente_master.data_rilascio_password = Now.AddMonths(-3).AddDays(-1)
                utente_master.Insert(Me)
                If utente_master.rc <> "OK" Then
                    Dim msg As String = "Non è stato possibile creare l'utente '{0}' per ""{1}"" nel controllo accessi del database." & vbCrLfN(2) & utente_master.rc
                    msg = String.Format(msg, [Global].GB.obj_Titolare.Codice_Utente, [Global].GB.obj_Titolare.Cognome_Nome_Titolare)
                    MessageBox.Show(Form.ActiveForm, msg, "ATTENZIONE!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return TriState.False
                Else
                    Return TriState.True
                End If
            Else
                Return TriState.UseDefault
            End If
        End If
    End Function

#Region " Catalogo prestazioni"
    ''' <summary>
    ''' Runs the upgrade chain for the database type detected by open. Any other type returns "OK"
    ''' without changes.
    ''' </summary>
    Private Class AggiornaDB
        Public Shared Function aggiorna_struttura(ByRef db As SQL) As String
            Dim msg As String = ""
            If db.isAssistiti Then
                Return aggiorna_struttura_assistiti(db)
            ElseIf db.isProntuario Then
                Return aggiorna_struttura_tabelle(db)
            Else
                Return "OK"
            End If
        End Function

#Region "Assistiti"
        Private Shared Function aggiorna_struttura_assistiti(ByRef db As SQL) As String
            ' Upgrades only local patient databases whose stored version is below the target
            ' release. Remote archives are never upgraded from here.
            If db.Archivio_Rete = "" AndAlso (Not db.Config Is Nothing) AndAlso db.Config.versione < Release_DB_Assistiti _
            Then
                Dim rc As String = ""
                ' Messaggio di aggiornamento
                GlobalEvents.raiseGlobalStatusWait()

                'nessuno scripts->0
                'aggiornamento alla release 1->0 (set versione su record di configurazione)
                If db.Config.versione < 2 Then
                    rc = Ass_To_2(db)
                    If rc <> "OK" Then
                        GoTo ripristina
                    End If
                End If

                If db.Config.versione < 3 Then
                    rc = Ass_To_3(db)
                    If rc <> "OK" Then
                        GoTo ripristina
                    End If
                End If

                If db.Config.versione < 4 Then
                    rc = Ass_To_4(db)
                    If rc <> "OK" Then
                        GoTo ripristina
                    End If
                End If

                For idx = 5 To Release_DB_Assistiti
                    Select Case idx
                        ' Step 6 does nothing and step 14 only writes the version number. Step 23
                        ' also reloads tab_istat from the setup directory, and step 27 calls the
                        ' generic upgrade with its last argument True.
                        Case 6
                        Case 14
                            If db.Config.versione < idx Then
                                rc = manutenzione.db.Aggiorna_Versione_Assisititi(14, db)
                                If rc <> "OK" Then GoTo ripristina
                            End If
                        Case 23
                            If db.Config.versione < idx Then
                                'aggiornamenti della tabella seltaren_eventi
                                rc = manutenzione.db.Aggiorna_Assistiti_To_XX(idx, db, False)
                                If rc <> "OK" Then GoTo ripristina
                                'carica la tabella istat 
                                'le tabelle casa e problema non vengono cambiate
                                Dim filename = [Global].GB.SetupDirectory & "tab_istat.xml"
                                rc = InitTabs.Carica_Tab_Istat(filename, db)
                                If rc <> "OK" Then GoTo ripristina
                            End If
                        Case 27
                            If db.Config.versione < idx Then
                                'correzione errore in update to 26
                                rc = manutenzione.db.Aggiorna_Assistiti_To_XX("27", db, True)
                                If rc <> "OK" Then GoTo ripristina
                            End If
                        Case Else
                            If db.Config.versione < idx Then
                                rc = manutenzione.db.Aggiorna_Assistiti_To_XX(idx, db, False)
                                If rc <> "OK" Then GoTo ripristina
                            End If
                    End Select

                Next
                ' Reaching here means every step succeeded. The shared block below then restores
                ' the status display and shows no message.
                rc = "OK"
' Shared exit for success and for the first failed step. It ends the wait status, shows the error
' with the active form as owner when there is one, and returns the step's text.
ripristina:
                GlobalEvents.raiseGlobalStatusOn()
                If rc <> "OK" Then
                    If Form.ActiveForm Is Nothing Then
                        MessageBox.Show("Impossibile completare l'aggiornamento della struttura del database pazienti:" & vbCrLf & rc, "Errore aggiornamento", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        MessageBox.Show(Form.ActiveForm, "Impossibile completare l'aggiornamento della struttura del database pazienti:" & vbCrLf & rc, "Errore aggiornamento", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
                Return rc

            End If
            Return "OK"
        End Function
#End Region
#Region "Tabelle"
        ''' <summary>
        ''' Catalogue upgrade: steps 2 to the target release run in order through Tab_To_XX, each
        ''' only while the stored version is below its number. Unlike the patient chain, there is no
        ''' remote-archive check.
        ''' </summary>
        Private Shared Function aggiorna_struttura_tabelle(ByRef db As SQL) As String
            If (Not db.Config Is Nothing) AndAlso db.Config.versione < Release_DB_Prontuario _
            Then
                Dim rc As String = ""
                ' Messaggio di aggiornamento
                GlobalEvents.raiseGlobalStatusWait()

                For i = 2 To Release_DB_Prontuario
                    If db.Config.versione < i Then
                        rc = Tab_To_XX(i, db)
                        If rc <> "OK" Then
                            GoTo ripristina
                        End If
                    End If
                Next
                rc = "OK"
ripristina:
                GlobalEvents.raiseGlobalStatusOn()
                If rc <> "OK" Then
                    If Form.ActiveForm Is Nothing Then
                        MessageBox.Show("Impossibile completare l'aggiornamento della struttura del prontuario:" & vbCrLf & rc, "Errore aggiornamento", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        MessageBox.Show(Form.ActiveForm, "Impossibile completare l'aggiornamento della struttura del prontuario:" & vbCrLf & rc, "Errore aggiornamento", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
                Return rc

            End If
            Return "OK"
        End Function
        Private Shared Function Tab_To_XX(scriptNumber As Integer, ByRef db As SQL) As String
            Return manutenzione.db.Aggiorna_Tabelle_To_XX(scriptNumber, db)

        End Function
#End Region
        ''' <summary>
        ''' Widens one column, then writes version 2. A failed statement shows its error and returns
        ''' "KO", so open gets only "KO" and the details appear in the message box.
        ''' </summary>
        Private Shared Function Ass_To_2(ByRef db As SQL) As String
            Dim query As String = "ALTER TABLE seltaren_ricette_temp ALTER COLUMN particolare CHAR(5) NULL"

            Dim rc As String = db.ExecCommand(query)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Esecuzione script: " & query, rc)
                Return "KO"
            End If
            ' Inserimento schema id nel database
            rc = manutenzione.db.Aggiorna_Versione_Assisititi(2, db)
            Return rc
        End Function
        ''' <summary>
        ''' Creates the network sync log table and its two unique indexes, then writes version 3.
        ''' Each failing statement stops the step with "KO".
        ''' </summary>
        Private Shared Function Ass_To_3(ByRef db As SQL) As String
            Dim query As String = "CREATE TABLE dbo.seltaren_log_rete (" & _
            "rowguid uniqueidentifier ROWGUIDCOL default newid(), " & _
            "data_sincronizzazione datetime default GETDATE()," & _
            "tabella varchar(32) COLLATE Latin1_General_CI_AS default NULL," & _
            "guid uniqueidentifier default NULL," & _
            "tipo char(1) COLLATE Latin1_General_CI_AS default NULL," & _
            "aggiornamento_data datetime default NULL," & _
            "aggiornamento_medico varchar(16) COLLATE Latin1_General_CI_AS default NULL" & _
            ")"

            Dim rc As String = db.ExecCommand(query)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Esecuzione script: " & query, rc)
                Return "KO"
            End If
            ' Creazioni indici
            query = "CREATE UNIQUE INDEX [data] ON [dbo].[seltaren_log_rete] ([data_sincronizzazione],[tabella])"
            rc = db.ExecCommand(query)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Esecuzione script: " & query, rc)
                Return "KO"
            End If
            query = "CREATE UNIQUE INDEX [rowguid] ON [dbo].[seltaren_log_rete] ([rowguid])"
            rc = db.ExecCommand(query)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Esecuzione script: " & query, rc)
                Return "KO"
            End If
            ' Inserimento schema id nel database
            rc = manutenzione.db.Aggiorna_Versione_Assisititi(3, db)
            Return rc
        End Function
        ''' <summary>
        ''' Runs the version 10 script file from the script directory and then writes version 10. An
        ''' empty or unreadable file counts as not found.
        ''' </summary>
        Private Shared Function Ass_To_10(ByRef db As SQL) As String
            ' Correzione errore aggiornamento alla release 10
            Dim filename As String = [Global].GB.ScriptDirectory & "update to version 10.sql"
            Dim query As String = GetTextFile(filename)
            If query = "" Then
                Errori.Aggiorna_001(filename & " non trovato!")
                Return "KO"
            End If

            Dim rc As String = db.ExecCommand(query)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Esecuzione script: " & filename, rc)
                Return "KO"
            End If

            ' Inserimento schema id nel database
            rc = manutenzione.db.Aggiorna_Versione_Assisititi(10, db)

            Return rc
        End Function
        ''' <summary>
        ''' Same as the version 10 step, using the version 11 script.
        ''' </summary>
        Private Shared Function Ass_To_11(ByRef db As SQL) As String
            Dim filename As String = [Global].GB.ScriptDirectory & "update to version 11.sql"
            Dim query As String = GetTextFile(filename)
            If query = "" Then
                Errori.Aggiorna_001(filename & " non trovato!")
                Return "KO"
            End If

            Dim rc As String = db.ExecCommand(query)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Esecuzione script: " & filename, rc)
                Return "KO"
            End If

            ' Inserimento schema id nel database
            rc = manutenzione.db.Aggiorna_Versione_Assisititi(11, db)

            Return rc
        End Function
        ''' <summary>
        ''' Runs the version 4 script, then reloads eight reference tables from setup XML files,
        ''' then writes version 4. The first failing loader stops the step with "KO".
        ''' </summary>
        Private Shared Function Ass_To_4(ByRef db As SQL) As String
            ' Carica gli script sql
            Dim filename As String = [Global].GB.ScriptDirectory & "update to version 4.sql"
            Dim query As String = GetTextFile(filename)
            If query = "" Then
                Errori.Aggiorna_001(filename & " non trovato!")
                Return "KO"
            End If


            ' esecuzione degli script
            Dim rc As String = db.ExecCommand(query)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Esecuzione script: " & filename, rc)
                Return "KO"
            End If

            rc = InitTabs.Carica_Tabella_Sedi([Global].GB.SetupDirectory & "tabella.sedi.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If
            rc = InitTabs.Carica_Tabella_Drg_1([Global].GB.SetupDirectory & "tabella.drg_1.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If
            rc = InitTabs.Carica_Tabella_Drg_2([Global].GB.SetupDirectory & "tabella.drg_2.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If
            rc = InitTabs.Carica_Tabella_Drg_3([Global].GB.SetupDirectory & "tabella.drg_3.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If

            rc = InitTabs.Carica_Tabella_Icd9_1([Global].GB.SetupDirectory & "tabella.icd9_1.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If
            rc = InitTabs.Carica_Tabella_Icd9_2([Global].GB.SetupDirectory & "tabella.icd9_2.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If
            rc = InitTabs.Carica_Tabella_Icd9_3([Global].GB.SetupDirectory & "tabella.icd9_3.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If
            rc = InitTabs.Carica_Tabella_Icd9_4([Global].GB.SetupDirectory & "tabella.icd9_4.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If
            rc = InitTabs.Carica_Tabella_Patologie([Global].GB.SetupDirectory & "tabella.patologie.xml", db)
            If rc <> "OK" Then
                Errori.Aggiorna_002("Caricamento tabella sedi", rc)
                Return "KO"
            End If

            ' Inserimento schema id nel database
            rc = manutenzione.db.Aggiorna_Versione_Assisititi(4, db)

            Return rc
        End Function
        ''' <summary>
        ''' Returns the whole file text. Any error gives "", which callers treat as a missing file,
        ''' so an empty file counts as missing too.
        ''' </summary>
        Private Shared Function GetTextFile(filePath As String) As String
            Try
                Dim myStream As New System.IO.FileStream(filePath, IO.FileMode.Open)
                Dim my_textReader As New System.IO.StreamReader(myStream)
                Dim myReturn As String = my_textReader.ReadToEnd()
                my_textReader.Close()
                myStream.Close()
                my_textReader = Nothing
                myStream = Nothing
                Return myReturn
            Catch ex As Exception
                Return ""
            End Try
        End Function
        'Procedure di gestione degli errori
        Private Class Errori
            Public Shared Sub Aggiorna_001(msg As String)
                MsgBox(msg, MsgBoxStyle.Critical, "Errore in aggiornamento struttura database")
            End Sub
            Public Shared Sub Aggiorna_002(msg As String, rc As String)
                MsgBox(msg & vbLf & vbLf & rc, MsgBoxStyle.Critical, "Errore in aggiornamento struttura database")
            End Sub
        End Class

        ''' <summary>
        ''' Each loader reads an XML file into a view typed like its table, deletes the table's rows
        ''' and inserts the file rows one statement at a time through ExecCommand. A missing file
        ''' makes ReadXml throw, and the loaders do not catch it.
        ''' </summary>
        Private Class InitTabs
            Public Shared Function Carica_Tab_Istat(filename As String, oDB As ELBERIA.SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = oDB.ReadXml("tab_istat", filename, myDW)
                Dim nrec As Integer = myDW.Count
                ' An empty file returns "KO" before the DELETE, so the table keeps its current
                ' rows.
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_istat"
                    rc = oDB.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_istat (livello,codice,descrizione) VALUES(" & myDW.getSQLString(j, "livello", False) & "," & myDW.getSQLString(j, "codice", False) & "," & myDW.getSQLString(j, "descrizione", False) & ")"
                    rc = oDB.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function
            Public Shared Function Carica_Tabella_Sedi(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_sedi", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_sedi"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    Dim sede As String
                    sede = myDW.getSQLString(j, "sede", False)
                    ' An empty value in the file comes back as the literal null, and it is
                    ' replaced with an empty string so that sede is stored as '' instead of NULL.
                    If sede = "null" Then sede = "''"
                    query = "INSERT tab_sedi (rowguid,sede,codice) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & sede & "," & myDW.getSQLInteger(j, "codice") & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function
            Public Shared Function Carica_Tabella_Patologie(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_patologie", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_patologie"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_patologie (rowguid,patologia,icd,icd9,codice_nosologico) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & myDW.getSQLString(j, "patologia", False) & "," & myDW.getSQLString(j, "icd", False) & "," & myDW.getSQLString(j, "icd9", False) & "," & myDW.getSQLString(j, "codice_nosologico", False) & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function

            Public Shared Function Carica_Tabella_Drg_1(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_drg_1", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_drg_1"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_drg_1 (rowguid,drg_1,descrizione,nota) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & myDW.getSQLString(j, "drg_1", False) & "," & myDW.getSQLString(j, "descrizione", False) & "," & _
                    myDW.getSQLString(j, "nota", False) & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function
            Public Shared Function Carica_Tabella_Drg_2(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_drg_2", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_drg_2"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_drg_2 (rowguid,drg_1,drg_2,descrizione,nota) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & myDW.getSQLString(j, "drg_1", False) & "," & myDW.getSQLString(j, "drg_2", False) & "," & myDW.getSQLString(j, "descrizione", False) & "," & _
                    myDW.getSQLString(j, "nota", False) & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function
            Public Shared Function Carica_Tabella_Drg_3(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_drg_3", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_drg_3"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_drg_3 (rowguid,drg_1,drg_2,drg_3,descrizione,nota) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & myDW.getSQLString(j, "drg_1", False) & "," & myDW.getSQLString(j, "drg_2", False) & "," & _
                    myDW.getSQLString(j, "drg_3", False) & "," & myDW.getSQLString(j, "descrizione", False) & "," & _
                    myDW.getSQLString(j, "nota", False) & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function

            Public Shared Function Carica_Tabella_Icd9_1(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_icd9_1", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_icd9_1"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_icd9_1 (rowguid,icd_1,descrizione,nota) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & myDW.getSQLString(j, "icd_1", False) & "," & myDW.getSQLString(j, "descrizione", False) & "," & _
                    myDW.getSQLString(j, "nota", False) & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function
            Public Shared Function Carica_Tabella_Icd9_2(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_icd9_2", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_icd9_2"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_icd9_2 (rowguid,icd_1,icd_2,descrizione,nota) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & myDW.getSQLString(j, "icd_1", False) & "," & myDW.getSQLString(j, "icd_2", False) & "," & myDW.getSQLString(j, "descrizione", False) & "," & _
                    myDW.getSQLString(j, "nota", False) & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function
            Public Shared Function Carica_Tabella_Icd9_3(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_icd9_3", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_icd9_3"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_icd9_3 (rowguid,icd_1,icd_2,icd_3,descrizione,nota) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & myDW.getSQLString(j, "icd_1", False) & "," & myDW.getSQLString(j, "icd_2", False) & "," & myDW.getSQLString(j, "icd_3", False) & "," & myDW.getSQLString(j, "descrizione", False) & "," & _
                    myDW.getSQLString(j, "nota", False) & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function
            Public Shared Function Carica_Tabella_Icd9_4(filename As String, ByRef db As SQL) As String
                Dim myDW As ELBERIA.myDataView = Nothing
                Dim rc As String = db.ReadXml("tab_icd9_4", filename, myDW)
                Dim nrec As Integer = myDW.Count
                If nrec > 0 Then
                    Dim query As String = "DELETE FROM tab_icd9_4"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Else
                    Return "KO"
                End If
                For j = 0 To nrec - 1
                    Dim query As String
                    query = "INSERT tab_icd9_4 (rowguid,icd_1,icd_2,icd_3,icd_4,descrizione,nota) VALUES(" & myDW.getSQLRowGuid(j, "rowguid") & "," & myDW.getSQLString(j, "icd_1", False) & "," & myDW.getSQLString(j, "icd_2", False) & "," & myDW.getSQLString(j, "icd_3", False) & "," & myDW.getSQLString(j, "icd_4", False) & "," & myDW.getSQLString(j, "descrizione", False) & "," & _
                    myDW.getSQLString(j, "nota", False) & ")"
                    rc = db.ExecCommand(query)
                    If rc <> "OK" Then Return rc
                Next
                Return "OK"
            End Function

        End Class
    End Class
#End Region
    ''' <summary>
    ''' The master variants use the same server and credentials as their base type, but connect to
    ''' catalogue "master", where open skips detection and upgrades.
    ''' </summary>
    Public Enum enConnectionType
        assistiti = 0
        prontuario = 1
        assistiti_master = 2
        prontuario_master = 3
        unknown = 4
    End Enum

End Class

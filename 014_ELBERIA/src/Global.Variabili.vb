' Holds the program-wide state shared through the Global module: parameters, the three loggers,
' feature flags, the target database versions, per-session message choices, the active patient,
' and version strings. The loggers start as FakeLogger, which discards everything, until other
' code assigns real ILog objects. The release targets are computed once, when the module
' initialises, from the DFDenums.DB version enums. The SISS release is also read from the registry
' at that moment. ippocrateAbilitaCatalogoPrestazioni depends on GB being assigned before it is
' read.
Partial Public Module [Global]

    Friend Const dll_mode = DFDenums.Compilation_Mode.ELBERIA_core


    ''''''''''''''''''''''''''''''''''''''''
    '     PATCHES DI ORDINE GENERALE
    ''''''''''''''''''''''''''''''''''''''''
#Region "PATCHES DI ORDINE GENERALE"

#End Region

    ''''''''''''''''''''''''''''''''''''''''
    '     VARIABILI GENERALI
    ''''''''''''''''''''''''''''''''''''''''
#Region "VARIABILI GENERALI"
    ''''''''''''''''''''''''''''''''''''''''
    '     IMPOSTAZIONI
    ''''''''''''''''''''''''''''''''''''''''
#Region "VARIABILI GENERALI - IMPOSTAZIONI"

    Public obj_Parametri As Data_Parametri
    Public ConfigParametri As String
    Public noteAIFA As DataTable

    ''' <summary>
    ''' FakeLogger's methods have empty bodies and its Is*Enabled properties return False. Log calls
    ''' through these fields are silent until replaced.
    ''' </summary>
    Friend LogApplicativo As ILog = New FakeLogger
    Friend LogIntegrazione As ILog = New FakeLogger
    Friend LogUpgrade As ILog = New FakeLogger

#End Region


    ''''''''''''''''''''''''''''''''''''''''
    '     APPLICAZIONE
    ''''''''''''''''''''''''''''''''''''''''
    '---------------------------------------------------------------------------------------
#Region "VARIABILI GENERALI - APPLICAZIONE"

    ''''''''''''''''''''''''''''''''''''''''
    '     APPLICAZIONE - IMPOSTAZIONI
    ''''''''''''''''''''''''''''''''''''''''
#Region "VARIABILI GENERALI - APPLICAZIONE - IMPOSTAZIONI"

    Public beta_release As Boolean = False

    Public servizi_vaccinazioni_SOLE_sospesi As Boolean = False
#End Region

    '*******************************************************
    'parametri per aggiornamento database assistiti
    '   codice di versione finale su cui portare tutti i database 
    '*********************************************************
    Public ReadOnly Property Release_DB_Assistiti As Integer = [Enum].GetValues(GetType(DFDenums.DB.versioni_assistiti)).Cast(Of Integer).Max
    Public ReadOnly Property Release_DB_Prontuario As Integer = [Enum].GetValues(GetType(DFDenums.DB.versioni_prontuario)).Cast(Of Integer).Max

    ''' <summary>
    ''' Keyed by message text. A stored DialogResult lets later occurrences of the same message in
    ''' the session be answered without showing it again.
    ''' </summary>
    Public MessaggiDaNonMostrareInSessione As New Dictionary(Of String, System.Windows.Forms.DialogResult)

    Public Integra_AbilitaPulsanteSmartCard As Boolean = False
    Public Integra_LabelPulsanteSmartCard As String = ""

    ''' <summary>
    ''' Read once when the module initialises. When the key exists but has no Release value, the ""
    ''' default is returned.
    ''' </summary>
    Private versione_siss As String = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LISIT\SISS\GLOBAL\INFO", "Release", ""))

#End Region
#End Region

    ''' <summary>
    ''' The result is the negation of GB.obj_Titolare.isEmilia. GB and obj_Titolare must already be
    ''' set, or reading this throws NullReferenceException.
    ''' </summary>
    Public ReadOnly Property ippocrateAbilitaCatalogoPrestazioni As Boolean
        Get
            If GB.obj_Titolare.isEmilia Then Return False Else Return True
        End Get
    End Property

    Private _pazienteCorrente As Record_Assistito_Anagrafica
    ''' <summary>
    ''' The getter and setter forward to the private getPazienteAttivo and setPazienteAttivo, which
    ''' share the single _pazienteCorrente field.
    ''' </summary>
    Public Property pazienteAttivo(Optional invocaActionPazienteAttivo As Boolean = True) As Record_Assistito_Anagrafica
        Get
            Return getPazienteAttivo
        End Get
        Set(value As Record_Assistito_Anagrafica)
            setPazienteAttivo = value
        End Set
    End Property

    Private ReadOnly Property getPazienteAttivo As Record_Assistito_Anagrafica
        Get
            Return _pazienteCorrente
        End Get
    End Property
    ''' <summary>
    ''' After assignment _pazienteCorrente always equals value, Nothing included.
    ''' </summary>
    Private WriteOnly Property setPazienteAttivo As Record_Assistito_Anagrafica
        Set(value As Record_Assistito_Anagrafica)
            If _pazienteCorrente Is Nothing Then
                _pazienteCorrente = New Record_Assistito_Anagrafica()
            End If
            _pazienteCorrente = value
        End Set
    End Property
    Public ReadOnly Property Versione_Programma() As String
        Get
            With My.Application.Info.Version
                Versione_Programma = .Major & "." & .Minor & "." & .Build
            End With
        End Get
    End Property
    Public ReadOnly Property Build_Programma() As String
        Get
            Build_Programma = My.Application.Info.Version.Revision()
        End Get
    End Property
    Public ReadOnly Property Versione_Completa_Programma() As String
        Get
            Versione_Completa_Programma = Versione_Programma + "." + Build_Programma
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents so handlers elsewhere can use Handles on events raised by the
    ''' Data_Global instance.
    ''' </summary>
    Public WithEvents GB As Data_Global

    Public ReadOnly Property verSISS As String
        Get
            Return versione_siss
        End Get
    End Property
End Module

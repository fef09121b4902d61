''' <summary>
''' Chronic lung disease record. Every value is kept as text, so numbers and dates keep whatever
''' formatting the caller used.
''' </summary>
Public Class SchedaBPCO
    Inherits SerializableData
    ''' <summary>
    ''' This field, numero_libretto, data_nascita, DataPeso and DataAltezza are the only ones
    ''' Elimina_Tag resets, so the patient name, codes and clinical values survive that call.
    ''' </summary>
    Public tipo_rilevazione As String
    Public numero_libretto As String
    Public data_nascita As String
    ''' <summary>
    ''' NumeroSigaretteDie, Anni and Packyears are stored independently; nothing in this class
    ''' computes one from the others, so a caller updating one must update the rest itself.
    ''' </summary>
    Public NumeroSigaretteDie As String
    Public DiagnosiStadiazione As String
    Public Fumo As String
    Public Anni As String
    Public Espettorazione As String
    Public EsposizioneProfessionale As String
    Public EsposizioneAmbientale As String
    Public FamiliaritaBPCO As String
    Public Packyears As String
    Public Tosse As String
    Public Dispnea As String
    Public RiacutizzazioniBPCO As String
    Public TerapiaInCorsoBPCO As String
    Public RisultatiTerapiaBPCO As String
    ''' <summary>
    ''' The yearly counters hold text, so any arithmetic or comparison on them needs the caller to
    ''' parse them first.
    ''' </summary>
    Public nRiacutizzazioniAnno As String
    Public nCicliSteroidiAnno As String
    Public nCicliATBAnno As String
    Public nCicliRiabilRespAnno As String
    Public nVisitePneumolAnno As String
    Public nAccessiPSAnno As String
    Public nRicoveriAnno As String
    Public VaccinazAntiInfluenzale As String
    Public VaccinazAntiPneumococcica As String
    Public InsufficenzaRespiratoria As String
    ''' <summary>
    ''' These ratios are text, so a decimal comma or point is kept exactly as supplied, and numeric
    ''' comparisons must parse first.
    ''' </summary>
    Public FEV1FEV1teor As String
    Public FEV1FVC As String
    Public TestReversibilita As String
    Public PaO2EGA As String
    Public DisassuefazioneTabagica As String
    Public SaO2 As String
    Public RxTorace As String
    Public ECG As String
    Public Emocromo As String
    Public SeiMinWalkingTest As String
    Public BODEindex As String
    Public Alfa1antitripsinaSierica As String
    Public SaO2notturna As String
    Public Ecocardiografia As String
    Public DLCO As String
    Public RiabilitazioneRespiratoria As String
    Public Ossigenoterapia As String
    Public VAM As String

    Public Cognome As String
    Public Nome As String
    Public Eta As String
    Public Sesso As String
    Public Peso As String
    Public Altezza As String
    ''' <summary>
    ''' Like Packyears, BMI is not recalculated here when Peso or Altezza change.
    ''' </summary>
    Public BMI As String
    Public CodicePaziente As String
    Public CodiceFiscale As String
    ''' <summary>
    ''' Defaults to the current date in the current culture's format.
    ''' </summary>
    Public DataVisita As String = Today.ToString
    Public Autore As String

    Public ConsensoGestioneIntegrata As String

    Public Note As String
    ''' <summary>
    ''' These three suggested-drug slots are separate from the Farmaci array, so filling one adds no
    ''' entry there.
    ''' </summary>
    Public FarmacoConsigliato1 As String
    Public FarmacoConsigliato2 As String
    Public FarmacoConsigliato3 As String
    Public TipoPrescrizioneConsiglio As String
    Public MotivazionePrescrittivaConsiglio As String

    ''' <summary>
    ''' Every Farmaco value is text too, so summing quantita or prezzo needs parsing by the caller.
    ''' </summary>
    Class Farmaco
        Public data_prescrizione As String
        Public nome_prescrizione As String
        Public nome_principio_attivo As String
        Public codice_atc_significativo As String
        Public quantita As String
        Public prezzo As String
    End Class

    ''' <summary>
    ''' Nothing until assigned, so check for Nothing before iterating.
    ''' </summary>
    Public Farmaci() As Farmaco

    Public Report As String
    ''' <summary>
    ''' Elimina_Tag clears DataPeso and DataAltezza but keeps Peso and Altezza themselves.
    ''' </summary>
    Public DataPeso As String
    Public DataAltezza As String

    ''' <summary>
    ''' Clears only these five fields and leaves every other value in place.
    ''' </summary>
    Public Sub Elimina_Tag()
        Me.tipo_rilevazione = Nothing
        Me.numero_libretto = Nothing
        Me.data_nascita = Nothing
        Me.DataPeso = Nothing
        Me.DataAltezza = Nothing

    End Sub

End Class

Imports System.Xml.Serialization

''' <summary>
''' Carries one dyslipidaemia visit form for serialization: two systolic and two diastolic readings,
''' lipid values, risk and target text, yes/no clinical items as Booleans, advised drugs, identity
''' fields and a nested Farmaco drug list. The constructor sets every Boolean to False. Elimina_Tag
''' clears the same fields as in SchedaDiabete.
''' </summary>
Public Class SchedaDislipidemie
    Inherits SerializableData

    Public tipo_rilevazione As String
    Public numero_libretto As String
    Public data_nascita As String

    Public PASistolicaPrimaMisurazione As String
    Public PASistolicaSecondaMisurazione As String
    Public PADiastolicaPrimaMisurazione As String
    Public PADiastolicaSecondaMisurazione As String

    Public TerapiaAntipertensivaInCorso As Boolean = False
    Public PrecedentiEventiCardiovascolari As Boolean
    Public CalcoloRCVIndividualeCuoreISS As String
    Public CalcoloRCVCartaCuoreISS As String
    Public Diabete As Boolean = False
    ''' <summary>
    ''' Here TerapiaIpocolesterolemizzante and Fumo are Boolean, while SchedaDiabete keeps them as
    ''' strings, so copying values between the two forms needs a conversion.
    ''' </summary>
    Public TerapiaIpocolesterolemizzante As Boolean = False
    Public NomePrescrizione As String
    Public EventiCVNota13 As Boolean = False

    Public ColesteroloLDL As String
    Public ColesteroloHDL As String
    Public Trigliceridemia As String
    Public ColesteroloTotale As String

    Public LivelloRCVPreTrattamento As String
    Public LivelloLDLPreTrattamento As String
    Public TargetLDL As String
    Public RiduzioneLDLTarget As String
    Public TipoMolecolaDosaggio As String
    Public TipoPrescrizione As String
    Public MotivazionePrescrittiva As String
    Public PregressoInfarto As Boolean = False
    Public DislipidemiaFamiliare As Boolean = False
    Public IperlipidemiaFarmacologica As Boolean = False
    Public IperlipidemiaIRC As Boolean = False

    Public Farmaci() As Farmaco

    Public FarmacoConsigliato1 As String
    Public FarmacoConsigliato2 As String
    Public FarmacoConsigliato3 As String
    Public TipoPrescrizioneConsiglio As String
    Public MotivazionePrescrittivaConsiglio As String

    Public Note As String

    Public Cognome As String
    Public Nome As String
    Public Eta As String
    Public Sesso As String
    Public Peso As String
    Public Altezza As String
    Public BMI As String
    Public CirconferenzaAddome As String
    Public Fumo As Boolean = False
    Public DataVisita As Date = Today

    Public CodiceFiscale As String
    Public CodicePaziente As String

    Public Autore As String

    Public ConsensoGestioneIntegrata As String
    Public Report As String

    ''' <summary>
    ''' All seven names take the trailing As String.
    ''' </summary>
    Public _
        DataColesteroloHDL,
        DataColesteroloTotale,
        DataTrigliceridi,
        DataPeso,
        DataAltezza,
        DataSistolica,
        DataDistolica As String

    Public Class Farmaco
        Public data_prescrizione As String
        Public nome_prescrizione As String
        Public nome_principio_attivo As String
        Public codice_atc_significativo As String
        Public quantita As String
        Public prezzo As String
    End Class

    ''' <summary>
    ''' Each Boolean already starts False from its initializer or from the type default. Setting
    ''' them again here guarantees every flag is False on a new instance, even if a declaration
    ''' changes.
    ''' </summary>
    Public Sub New()

        EventiCVNota13 = False
        PrecedentiEventiCardiovascolari = False
        TerapiaAntipertensivaInCorso = False
        Diabete = False
        TerapiaIpocolesterolemizzante = False
        Fumo = False

        EventiCVNota13 = False
        PregressoInfarto = False
        DislipidemiaFamiliare = False
        IperlipidemiaFarmacologica = False
        IperlipidemiaIRC = False

    End Sub

    ''' <summary>
    ''' Sets tipo_rilevazione, numero_libretto, data_nascita and the seven Data fields to Nothing.
    ''' Lipid values, pressures and identity fields stay set.
    ''' </summary>
    Public Sub Elimina_Tag()
        Me.tipo_rilevazione = Nothing
        Me.numero_libretto = Nothing
        Me.data_nascita = Nothing

        Me.DataColesteroloHDL = Nothing
        Me.DataColesteroloTotale = Nothing
        Me.DataTrigliceridi = Nothing
        Me.DataSistolica = Nothing
        Me.DataDistolica = Nothing
        Me.DataPeso = Nothing
        Me.DataAltezza = Nothing

    End Sub
End Class

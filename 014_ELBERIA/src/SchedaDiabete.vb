Imports System.Xml.Serialization

''' <summary>
''' Carries one diabetes visit form for serialization: identity fields, measurements, scores and
''' advice held as strings, a visit date, and an array of drugs of the nested Farmaco type.
''' Elimina_Tag clears tipo_rilevazione, numero_libretto, data_nascita and the seven Data-prefixed
''' fields. The measured values, the identity fields and the drug list are left untouched.
''' </summary>
Public Class SchedaDiabete
    Inherits SerializableData

    Public tipo_rilevazione As String
    Public numero_libretto As String
    Public data_nascita As String
    Public DiagnosiStadiazione As String
    Public GlicemiaFPG As String
    Public Glicemiapstcarico As String
    Public Sintomi As String
    Public Glicosuria As String
    Public GlicemiaRandom As String
    Public Diabete1aDiagnosi As String
    Public TerapiaInCorso As String
    Public Tipoprescrizione As String
    Public MotivazionePrescrittiva As String
    Public CirconferenzaAddome As String
    Public BMI As String
    Public EmoglobinaGlicataHbA1c As String
    Public MCVIschemia As String
    Public AutomonitoraggioDiabete As String
    Public DisassuefazioneFumo As String
    Public PromozioneAttivitaFisica As String
    Public CorrettaAssunzioneAlcool As String

    Public PAS As String
    Public PAD As String

    Public ColesteroloHDL As String
    Public ColesteroloTotale As String
    Public Trigliceridemia As String
    Public ColesteroloLDL As String
    Public Uricemia As String
    Public TerapiaIpocolesterolemizzante As String
    Public LivelloRCV As String
    Public LivelloCLDLpre As String
    Public TargetCLDL As String
    Public RidCLDLRaggTarget As String
    Public Creatininemia As String
    Public CreatininaClearanceCockroft As String
    Public Microalbuminuria As String
    Public RetinopatiaDiabetica As String
    Public PlaccheEcodoppler As String
    Public Winsor As String
    Public NeuropatiaDiabetica As String
    Public Ecocardiografia As String
    Public ECG As String
    Public PiedeDiabetico As String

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
    Public Fumo As String
    Public CodicePaziente As String
    Public CodiceFiscale As String
    ''' <summary>
    ''' The initializer runs at each construction, so a new form carries the date it was created
    ''' until another value is assigned.
    ''' </summary>
    Public DataVisita As Date = Today
    Public Autore As String
    Public Report As String
    Public ConsensoGestioneIntegrata As String

    Public Farmaci() As Farmaco

    ''' <summary>
    ''' In Visual Basic every name in this list takes the trailing As String, so all seven are
    ''' String fields.
    ''' </summary>
    Public _
        DataColesteroloHDL,
        DataColesteroloTotale,
        DataTrigliceridi,
        DataPeso,
        DataAltezza,
        DataSistolica,
        DataDistolica As String

    ''' <summary>
    ''' This nested type is distinct from SchedaDislipidemie.Farmaco even though the fields are the
    ''' same, so an array of one cannot be assigned to a field of the other.
    ''' </summary>
    Public Class Farmaco
        Public data_prescrizione As String
        Public nome_prescrizione As String
        Public nome_principio_attivo As String
        Public codice_atc_significativo As String
        Public quantita As String
        Public prezzo As String
    End Class

    ''' <summary>
    ''' The fields are set to Nothing rather than to empty strings, so they carry no value on a
    ''' later save. Peso and Altezza keep their values even though DataPeso and DataAltezza are
    ''' cleared.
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

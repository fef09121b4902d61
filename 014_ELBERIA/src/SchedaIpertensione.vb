Imports System.Xml.Serialization

''' <summary>
''' Carries one hypertension visit form for serialization: pressure readings, risk calculations, lab
''' and instrumental results as strings, yes/no clinical items as Booleans that start False, and
''' identity fields. Unlike the diabetes and dyslipidaemia forms, it has no drug array and no
''' Data-prefixed fields.
''' </summary>
Public Class SchedaIpertensione
    Inherits SerializableData

    Public tipo_rilevazione As String
    Public numero_libretto As String
    Public data_nascita As String

    Public PASistolica As String
    Public PADiastolica As String
    Public TipoMisurazionePressione As String
    Public CalcoloRCVESHESC As String
    Public TerapiaInCorso As String
    Public RisultatoTerapia As String

    Public CalcoloRCVIndividualeCuoreISS As String
    Public FattoriDiRischio As String
    ''' <summary>
    ''' There is no constructor, so these flags start False through their initializers alone.
    ''' </summary>
    Public SindromeMetabolica As Boolean = False
    Public Diabete As Boolean = False
    Public DannoOrgano As Boolean = False
    Public PatologieAssociate As Boolean = False


    Public ColesteroloLDL As String
    Public ColesteroloHDL As String
    Public ColesteroloTotale As String
    Public Trigliceridemia As String
    Public Creatininemia As String
    Public CreatininaClearanceCockroft As String
    Public EmoglobinaGlicataHbA1c As String
    Public Potassiemia As String
    Public Emocromo As String
    Public Uricemia As String
    Public Urine As String
    Public RetinopatiaIpertensivaFundus As String

    Public InsufficienzaRenaleCronica As Boolean = False

    Public Microalbuminuria As String
    Public Arteriopatia As String
    Public Ecocardiografia As String
    Public ECG As String

    Public Cognome As String
    Public Nome As String
    Public Eta As String
    Public Sesso As String
    Public Peso As String
    Public Altezza As String
    Public BMI As String
    Public Fumo As Boolean = False

    Public Report As String
    ''' <summary>
    ''' A new instance is dated the day it is created until another value is assigned.
    ''' </summary>
    Public DataVisita As Date = Today
    Public CodiceFiscale As String
    Public CodicePaziente As String

    Public Autore As String

    ''' <summary>
    ''' Clears only the three fields above; every measurement and identity field keeps its value.
    ''' </summary>
    Public Sub Elimina_Tag()
        Me.tipo_rilevazione = Nothing
        Me.numero_libretto = Nothing
        Me.data_nascita = Nothing

    End Sub
End Class

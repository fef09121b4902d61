' Exposes typed views over a dictionary of raw string metadata for a service, keyed by
' enMetadataID. Every property reads its key through tryGetPropertyValue and falls back to a fixed
' default when the key is absent or the stored text cannot be cast, so callers never see an
' exception. The dictionary is filled or replaced only through the public RawData field or the XML
' property, which round-trips it as a serialized string. Replacing RawData, directly or via the
' XML setter, changes what every property returns on its next read, since nothing is cached.
Imports System.Data.OleDb
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text

Public Class MetadatiPrestazione

#Region "Properties"

    ''' <summary>
    ''' Public so it can be replaced wholesale; the XML setter reassigns it rather than clearing it,
    ''' so any reference held elsewhere keeps the old contents.
    ''' </summary>
    Public RawData As New SerializableDictionary(Of enMetadataID, String)

    ''' <summary>
    ''' Only the exact codes "P" and "S" map to a value; a missing key, an empty string, lowercase
    ''' or any other text gives Non_Specificato.
    ''' </summary>
    Public ReadOnly Property TipoAccesso As DFDenums.enTipoAccesso
        Get
            Dim tp As String = ""
            If Me.tryGetPropertyValue(Of String)(enMetadataID.sTipoAccesso, tp) Then
                Select Case tp
                    Case "P"
                        Return enTipoAccesso.Prima_visita
                    Case "S"
                        Return enTipoAccesso.Successive
                    Case Else
                End Select
            End If
            Return enTipoAccesso.Non_Specificato
        End Get
    End Property

    Public ReadOnly Property ObbligatorietaTipoAccesso As DFDenums.enObbligatorietaTipoAccesso
        Get
            ' Starts at -1 so that, when the lookup fails and the variable is left unchanged, the
            ' Select falls to Non_Specificato.
            Dim obb As Integer = -1
            If Me.tryGetPropertyValue(Of Integer)(enMetadataID.ObbligatorietaTipoAccesso, obb) Then
                Select Case obb
                    Case 0
                        Return enObbligatorietaTipoAccesso.Forza_TipoAccesso
                    Case 1
                        Return enObbligatorietaTipoAccesso.Obbligatorio
                    Case 2
                        Return enObbligatorietaTipoAccesso.Non_Impostabile
                    Case Else
                End Select
            End If
            Return enObbligatorietaTipoAccesso.Non_Specificato
        End Get
    End Property

    Public ReadOnly Property ApplicabileSesso As DFDenums.enApplicabilitaSesso
        Get
            Dim applic As Integer = -1
            ' Both a missing key and any stored value other than 1 or 2 give Entrambi, so the two
            ' branches return the same default.
            If Me.tryGetPropertyValue(Of Integer)(enMetadataID.nApplicazSesso, applic) Then
                Select Case applic
                    Case 1
                        Return enApplicabilitaSesso.Maschi
                    Case 2
                        Return enApplicabilitaSesso.Femmine
                    Case Else
                        Return enApplicabilitaSesso.Entrambi
                End Select
            Else
                Return enApplicabilitaSesso.Entrambi
            End If
        End Get
    End Property
    ''' <summary>
    ''' pagemento a prestazione fattibile fino a...
    ''' </summary>
    Public ReadOnly Property NumeroMaxPrestazioni As Integer
        Get
            ' Integer.MaxValue is returned whenever the key is missing or the cast fails, because
            ' the lookup leaves the variable untouched in those cases.
            Dim nmp As Integer = Integer.MaxValue
            If Me.tryGetPropertyValue(Of Integer)(enMetadataID.NumeroMaxPrestazioni, nmp) Then
                Return nmp
            Else
                Return nmp
            End If
        End Get
    End Property

    ''' <summary>
    ''' Decodes a pipe-separated code list into flags: "B|U" gives Breve Or Urgente, "NOP" gives
    ''' Nessuna, and unknown tokens are skipped, so "X" alone also gives Nessuna.
    ''' </summary>
    Public ReadOnly Property PrioritaUtilizzabili As DFDenums.enListaPrioritaUtilizzabile
        Get
            Dim cod As String = ""
            If Me.tryGetPropertyValue(Of String)(enMetadataID.ListaPriorita, cod) Then
                If cod = "NOP" Then
                    Return enListaPrioritaUtilizzabile.Nessuna
                Else
                    ' An empty stored string and a missing key both skip this block and return the
                    ' combination of all four flags.
                    If Not String.IsNullOrEmpty(cod) Then
                        Dim res As enListaPrioritaUtilizzabile = enListaPrioritaUtilizzabile.Nessuna
                        For Each elem As String In cod.Split("|"c)
                            Select Case elem
                                Case "B"
                                    res = res Or enListaPrioritaUtilizzabile.Breve
                                Case "U"
                                    res = res Or enListaPrioritaUtilizzabile.Urgente
                                Case "D"
                                    res = res Or enListaPrioritaUtilizzabile.Differita
                                Case "P"
                                    res = res Or enListaPrioritaUtilizzabile.Programmata
                            End Select
                        Next
                        Return res
                    End If
                End If
            End If
            ' Default for missing, empty or unreadable metadata: every priority is usable.
            Return enListaPrioritaUtilizzabile.Breve Or enListaPrioritaUtilizzabile.Urgente Or enListaPrioritaUtilizzabile.Programmata Or enListaPrioritaUtilizzabile.Differita
        End Get
    End Property

    ''' <summary>
    ''' Tests by substring, not by token: with "B|U" stored, "U" gives True; with "NOP" stored, any
    ''' non-empty code gives False, while an empty code reaches Contains("") and gives True.
    ''' </summary>
    Public ReadOnly Property PrioritaConsentita(ByVal codice_priorita As String) As Boolean
        Get
            Dim cod As String = ""
            If Me.tryGetPropertyValue(Of String)(enMetadataID.ListaPriorita, cod) Then
                If cod = "NOP" And codice_priorita <> "" Then Return False
                If Not String.IsNullOrEmpty(cod) Then
                    Return cod.Contains(codice_priorita)
                Else
                    ' no strings: all boolean on: 
                    ' option selected when matadata not defined for the PSdI
                    Return True
                End If
            Else
                Return True
            End If
        End Get
    End Property


    ''' <summary>
    ''' This property and the Boolean ones below share one pattern: False unless the key is present
    ''' and the cast to Boolean succeeds.
    ''' </summary>
    Public ReadOnly Property IgnoraCasellaAltro As Boolean
        Get
            Dim ret As Boolean = False
            If Me.tryGetPropertyValue(Of Boolean)(enMetadataID.IgnoraCasellaAltro, ret) Then
                Return ret
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property PNGLA As Boolean
        Get
            Dim ret As Boolean = False
            If Me.tryGetPropertyValue(Of Boolean)(enMetadataID.lPNGLA, ret) Then
                Return ret
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property UnicaInRicetta As Boolean
        Get
            Dim ret As Boolean = False
            If Me.tryGetPropertyValue(Of Boolean)(enMetadataID.UnicaInRicetta, ret) Then
                Return ret
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property SoloResidenti As Boolean
        Get
            Dim ret As Boolean = False
            If Me.tryGetPropertyValue(Of Boolean)(enMetadataID.SoloResidenti, ret) Then
                Return ret
            End If
            Return ret
        End Get
    End Property


    Public ReadOnly Property PACC As Boolean
        Get
            Dim ret As Boolean = False
            If Me.tryGetPropertyValue(Of Boolean)(enMetadataID.PACC, ret) Then
                Return ret
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property Suggerita As Boolean
        Get
            Dim ret As Boolean = False
            If Me.tryGetPropertyValue(Of Boolean)(enMetadataID.Suggerita, ret) Then
                Return ret
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property PDTA As Boolean
        Get
            Dim ret As Boolean = False
            If Me.tryGetPropertyValue(Of Boolean)(enMetadataID.PDTA, ret) Then
                Return ret
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string, never Nothing, when the note is absent.
    ''' </summary>
    Public ReadOnly Property NotePDTA As String
        Get
            Dim ret As String = ""
            If Me.tryGetPropertyValue(Of String)(enMetadataID.NotePDTA, ret) Then
                Return ret
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property Inclusioni As String
        Get
            Dim sr As String = ""
            If Me.tryGetPropertyValue(Of String)(enMetadataID.Inclusioni, sr) Then
                Return sr
            Else
                Return sr
            End If
        End Get
    End Property

    Public ReadOnly Property Conflitti As String
        Get
            Dim sr As String = ""
            If Me.tryGetPropertyValue(Of String)(enMetadataID.Conflitti, sr) Then
                Return sr
            Else
                Return sr
            End If
        End Get
    End Property


    Public ReadOnly Property InibizioneDM As Boolean
        Get
            Dim sr As Boolean = False
            If Me.tryGetPropertyValue(Of Boolean)(enMetadataID.InibizioneDM, sr) Then
                Return sr
            Else
                Return sr
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' value is ByRef Object, so VB copies the caller's typed variable in and converts it back on
    ''' return; when this returns False, value is not assigned and the caller's initial default
    ''' survives.
    ''' </summary>
    Private Function tryGetPropertyValue(Of T)(ByVal propertyId As enMetadataID, ByRef value As Object) As Boolean
        If Me.RawData.ContainsKey(propertyId) Then
            Try
                ' The stored text is boxed and cast to T; if that cast throws, the error is
                ' swallowed and the lookup reports failure rather than a value.
                value = CType(CObj(Me.RawData(propertyId)), T)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
        Return False
    End Function





#Region "XML Serialization"

    ''' <summary>
    ''' Excluded from XML serialization, so only RawData is written when the object itself is
    ''' serialized.
    ''' </summary>
    <XmlIgnore()>
    Public Overloads Property XML() As String
        Get
            ' An empty dictionary serializes to an empty string, which the setter maps back to an
            ' empty dictionary, so the round trip is stable.
            If RawData.Count = 0 Then
                Return ""
            Else
                Return SerializableData.SaveToMemoryStringEncodingNew(RawData, System.Text.Encoding.ASCII, Nothing, Nothing, "", True, False)
            End If
        End Get
        Set(ByVal s As String)
            ' Empty input or text that fails to deserialize both leave a new empty dictionary, so
            ' afterwards every property returns its default and the getter returns "".
            If s <> "" Then
                Try
                    RawData = SerializableData.LoadFromMemoryString(Of SerializableDictionary(Of enMetadataID, String))(s)
                Catch ex As Exception
                    RawData = New SerializableDictionary(Of enMetadataID, String)
                End Try
            Else
                RawData = New SerializableDictionary(Of enMetadataID, String)
            End If
        End Set
    End Property

#End Region

End Class

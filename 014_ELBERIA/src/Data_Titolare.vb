' Holds a practitioner's profile: names, licence fields, practice and residence addresses, ASL
' code, service credentials and a list of add-on products, persisted through the SerializableData
' base. Secrets and product data are kept only in encoded backing fields. The matching XmlIgnore
' properties encode on write and decode on read through Security, and return the stored text
' unchanged if decoding throws. Load wraps the base loader so the returned instance gets a helper
' bound to itself and remembers its file name. Region checks derive a three-digit code from
' Codice_ASL or from obj_Parametri and compare it with the regioni enum.
Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' informazioni del titolare JALNENOR
''' [UtilityJALNENOR]
''' </summary>
Public Class Data_Titolare
    Inherits SerializableData

    ''' <summary>
    ''' Shared by the credential properties of this instance; each prodotto_aggiuntivo has its own
    ''' Security object.
    ''' </summary>
    Private mySec As Security = New Security

    Public Nome_Titolare As String = "Demo Demo"
    Public Nome As String = ""
    Public Cognome As String = ""

    Public Codice_Utente As String = "00001"
    Public Codice_Licenza As String = ""
    Public Data_Scadenza_Licenza As String = "31/12/2004"
    Public Tipo_Abbonamento As String = ""
    Public Codice_Fiscale_Titolare As String = "DEMODEMODEMODEMO"
    Public Connessione_Predefinita As String = "Predefinita.connessione.xml"
    ''' <summary>
    ''' Set only by Load, so a newly constructed or cloned instance leaves it as Nothing.
    ''' </summary>
    Private _fileTitolare As String
    <XmlIgnore()>
    Public ReadOnly Property fileTitolare As String
        Get
            Return Me._fileTitolare
        End Get
    End Property
    Public Partiva_IVA As String = ""
    Public Numero_Autorizzazione As String = ""
    Public Codice_Regionale As String = ""
    Public Azienda_ASL As String = ""
    Public Codice_ASL As String = ""
    Public Studio_Comune As String = ""
    ''' <summary>
    ''' Unlike most neighbouring fields this has no initializer, so it starts as Nothing rather than
    ''' an empty string; the same holds for the other Cod_Catastale and Cod_ISTAT fields.
    ''' </summary>
    Public Studio_Comune_Cod_Catastale As String
    Public Studio_Comune_Cod_ISTAT As String
    Public Studio_Provincia As String = ""
    Public Studio_CAP As String = ""
    Public Studio_Indirizzo As String = ""
    Public Studio_Telefono As String = ""
    Public Residenza_Comune As String = ""
    Public Residenza_Comune_Cod_Catastale As String
    Public Residenza_Comune_Cod_ISTAT As String
    Public Residenza_Provincia As String = ""
    Public Residenza_CAP As String = ""
    Public Residenza_Indirizzo As String = ""
    Public Residenza_Telefono As String = ""
    Public Titolo_Titolare As String = "Dott."
    Public Configura As String = ""

    Public Tipo_Medico As String = "medico di base"

    Public email_titolare As String = ""
    Public pec_titolare As String = ""
    Public cellulare_titolare As String = ""

    ''' <summary>
    ''' Only the exact value "S" swaps the order in nome_su_timbro; any other value keeps name
    ''' before surname.
    ''' </summary>
    Public timbro_inverti_nome_e_cognome As String = "N"

    Public distretto As String = ""

    Public ultima_riclassifica_comuni As Date = #1/1/1800#

    ''' <summary>
    ''' Assigning through the properties means the encoded fields hold the coded form of an empty
    ''' string instead of Nothing.
    ''' </summary>
    Public Sub New()
        INPS_password = ""
        INPS_pincode = ""
    End Sub

    ''' <summary>
    ''' Not serialized; the initializer binds it to the instance being built, and Load rebinds it to
    ''' the object it returns.
    ''' </summary>
    <XmlIgnore()>
    Public prodotti_aggiuntivi As New prodotti_aggiuntivi_helper(Me)
    ''' <summary>
    ''' Read-only queries over the parent's additional_products; it keeps the parent reference and
    ''' reads the list on every call, so later changes to the list are seen.
    ''' </summary>
    Public Class prodotti_aggiuntivi_helper
        Dim myparent As Data_Titolare
        Sub New(ByRef parent As Data_Titolare)
            myparent = parent
        End Sub

#Region "flags componenti OSM"
        Public ReadOnly Property OSM_connector_abbonato As Boolean
            Get
                ' Uses Or rather than OrElse, so all four product lookups run even after one
                ' returns True.
                Return (Me.OSM_CREG_PDTA Or Me.OSM_Impact Or Me.OSM_ReteMista Or Me.OSM_Search)
            End Get
        End Property

        Public ReadOnly Property OSM_CREG_PDTA As Boolean
            Get
                Return prodottoAbilitato("ConnectorCREG")
            End Get
        End Property
        Public ReadOnly Property OSM_ReteMista As Boolean
            Get
                Return prodottoAbilitato("ConnectorReteMista")
            End Get
        End Property
        Public ReadOnly Property OSM_Search As Boolean
            Get
                Return prodottoAbilitato("ConnectorSearch")
            End Get
        End Property
        Public ReadOnly Property OSM_Impact As Boolean
            Get
                Return prodottoAbilitato("ConnectorImpact")
            End Get
        End Property
#End Region

        Public ReadOnly Property FreeExport As Boolean
            Get
                Return prodottoAbilitato("JALNENORFreeExport")
            End Get
        End Property
        Public ReadOnly Property ExCup2000 As Boolean
            Get
                Return prodottoAbilitato("ExCup2000")
            End Get
        End Property
        ''' <summary>
        ''' A product counts as enabled when some entry has this exact code and an expiry of today
        ''' or later. An expiry equal to Today still passes, and yesterday's does not. An entry
        ''' whose expiry cannot be decoded reads as Nothing, the minimum date, and so never passes.
        ''' With duplicate codes, one valid entry is enough.
        ''' </summary>
        Public Function prodottoAbilitato(code As String) As Boolean
            For Each prodotto In myparent.additional_products
                If prodotto.codice = code AndAlso prodotto.scadenza >= Today Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Requires both the same code and exactly the same expiry, so an entry with the same code
        ''' but a different expiry makes this return False.
        ''' </summary>
        Public Function prodottoEsisteAggiornato(item As prodotto_aggiuntivo) As Boolean
            For Each prodotto In myparent.additional_products
                If prodotto.codice = item.codice AndAlso prodotto.scadenza = item.scadenza Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Builds one "code - short date" line per unexpired product, joined by CRLF with no
        ''' trailing break. It returns an empty string when nothing is active.
        ''' </summary>
        Public Function descrizioneProdottiAttivi() As String
            Dim s As String = ""
            For Each prodotto In myparent.additional_products
                If prodotto.scadenza >= Today Then
                    If s.Length > 0 Then s &= vbCrLf
                    s &= prodotto.codice & " - " & prodotto.scadenza.ToShortDateString
                End If
            Next
            Return s
        End Function
    End Class
    Public additional_products As New List(Of prodotto_aggiuntivo)
    ''' <summary>
    ''' Only product_code and expire_date hold data; codice and scadenza are XmlIgnore views that
    ''' encode and decode them on every access.
    ''' </summary>
    Public Class prodotto_aggiuntivo

#Region "Conversione cifrata"
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public product_code As String
        Dim mysec As New Security
        <XmlIgnore()>
        Public Property codice As String
            Get
                Try
                    Return mysec.decode(product_code, True)
                Catch ex As Exception
                    ' Falls back to the raw stored text, so a value that was never encoded still
                    ' reads back as is.
                    Return product_code
                End Try
            End Get
            Set(value As String)
                product_code = mysec.code(value, True)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public expire_date As String
        <XmlIgnore()>
        Public Property scadenza As DateTime
            Get
                Try
                    ' The setter stores the date as eight-digit yyyyMMdd text before encoding,
                    ' dropping the time of day; this reverses it. Any decode or parse failure
                    ' yields Nothing, the minimum DateTime, which the helper treats as expired.
                    Return Date.ParseExact(mysec.decode(expire_date, True), "yyyyMMdd", My.Application.Culture)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
            Set(value As DateTime)
                expire_date = mysec.code(value.ToString("yyyyMMdd"), True)
            End Set
        End Property
#End Region

    End Class

#Region "Gestione Credenziali MEF"
    ''' <summary>
    ''' Stored as plain text, unlike the pincode and password, which exist only in encoded form.
    ''' </summary>
    Public INPS_username As String = ""


    ''' <summary>
    ''' These encoded fields are what gets serialized; EditorBrowsable hides them from IntelliSense
    ''' so callers use INPS_pincode and INPS_password.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public INPS_pincode_encoded As String
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public INPS_password_encoded As String

    <XmlIgnore()>
    Public Property INPS_pincode As String
        Get
            Try
                Return mySec.decode(INPS_pincode_encoded, True)
            Catch ex As Exception
                Return INPS_pincode_encoded
            End Try
        End Get
        Set(value As String)
            INPS_pincode_encoded = mySec.code(value, True)
        End Set
    End Property
    <XmlIgnore()>
    Public ReadOnly Property ASL3 As String
        Get
            ' Characters 4 to 6 of Codice_ASL; for "010203" this gives "203", while Regione3 gives
            ' "010".
            Return Mid(Me.Codice_ASL, 4, 3)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property Regione3 As String
        Get
            Return Mid(Me.Codice_ASL, 1, 3)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property Regione2 As String
        Get
            ' Codes starting "04" take characters 2 and 3, so "041..." gives "41" and "042..."
            ' gives "42". After right-padding these match the 410 and 420 enum values. Other codes
            ' take the first two characters, so "010..." gives "01", which becomes "010" and
            ' matches Piemonte.
            If Me.Codice_ASL.StartsWith("04") Then
                Return Mid(Me.Codice_ASL, 2, 2)
            Else
                Return Mid(Me.Codice_ASL, 1, 2)
            End If
        End Get
    End Property

    <XmlIgnore()>
    Public Property INPS_password As String
        Get
            Try
                Return mySec.decode(INPS_password_encoded, True)
            Catch ex As Exception
                Return INPS_password_encoded
            End Try
        End Get
        Set(value As String)
            INPS_password_encoded = mySec.code(value, True)
        End Set
    End Property

    ''' <summary>
    ''' Writes the username and the decoded password and pincode into three text files, overwriting
    ''' any existing ones. The directory is concatenated directly with each file name, so
    ''' GB.SeltarenMefDirectory must end with a path separator.
    ''' </summary>
    Public Sub salvaCredenzialiMeF()
        IO.File.WriteAllText(GB.SeltarenMefDirectory & "user.txt", INPS_username)
        IO.File.WriteAllText(GB.SeltarenMefDirectory & "password.txt", INPS_password)
        IO.File.WriteAllText(GB.SeltarenMefDirectory & "pincode.txt", INPS_pincode)
    End Sub
#End Region

    ''' <summary>
    ''' The Tessera Sanitaria credentials follow the same pattern as the INPS ones, except that the
    ''' username alone stays plain and the coded fields start as empty strings.
    ''' </summary>
    Public Utente_Tessera_Sanitaria As String = ""
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Password_Tessera_Sanitaria As String = ""
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Pincode_Tessera_Sanitaria As String = ""
    <XmlIgnore()>
    Public Property Tessera_Sanitaria_Password As String
        Get
            Try
                Return mySec.decode(Password_Tessera_Sanitaria, True)
            Catch ex As Exception
                Return Password_Tessera_Sanitaria
            End Try
        End Get
        Set(value As String)
            Password_Tessera_Sanitaria = mySec.code(value, True)
        End Set
    End Property
    <XmlIgnore()>
    Public Property Tessera_Sanitaria_Pincode As String
        Get
            Try
                Return mySec.decode(Pincode_Tessera_Sanitaria, True)
            Catch ex As Exception
                Return Pincode_Tessera_Sanitaria
            End Try
        End Get
        Set(value As String)
            Pincode_Tessera_Sanitaria = mySec.code(value, True)
        End Set
    End Property

    <XmlIgnore()>
    Public ReadOnly Property Nome_Cognome_Titolare() As String
        Get
            ' Always joins with a space, so an empty Nome yields a leading space and an empty
            ' Cognome a trailing one.
            Return Nome & " " & Cognome
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property Cognome_Nome_Titolare() As String
        Get
            Return Cognome & " " & Nome
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property nome_su_timbro As String
        Get
            If timbro_inverti_nome_e_cognome = "S" Then
                Return Titolo_Titolare & " " & Cognome_Nome_Titolare
            End If
            Return Titolo_Titolare & " " & Nome_Cognome_Titolare
        End Get
    End Property

    ''' <summary>
    ''' The base loader returns a new object; the helper and file name are set on that result, not
    ''' on Me. The helper must be rebound so its queries read the loaded product list.
    ''' </summary>
    Public Overloads Function Load(fileName As String, newType As Type, ByRef errorMessage As String) As Data_Titolare
        Dim r As Data_Titolare = MyBase.Load(fileName, newType, errorMessage)
        r.prodotti_aggiuntivi = New prodotti_aggiuntivi_helper(r)
        r._fileTitolare = fileName
        Return r
    End Function

    ''' <summary>
    ''' Values become three-digit codes once zero-padded, so Piemonte 10 is "010". The two provinces
    ''' use 410 and 420 to match the way Regione2 treats ASL codes starting with "04".
    ''' </summary>
    Private Enum regioni
        Piemonte = 10
        Val_D_Aosta = 20
        Lombardia = 30
        Prov_Bolzano = 410
        Prov_Trento = 420
        Veneto = 50
        Friuli = 60
        Liguria = 70
        Emilia = 80
        Toscana = 90
        Umbria = 100
        Marche = 110
        Lazio = 120
        Abruzzo = 130
        Molise = 140
        Campania = 150
        Puglia = 160
        Basilicata = 170
        Calabria = 180
        Sicilia = 190
        Sardegna = 200
    End Enum
    Private Function verificaRegioneTitolare(regione As regioni) As Boolean
        ' PadLeft turns 10 into "010" and leaves 410 as "410", giving the same width as the
        ' right-padded codes compared below.
        Dim codice_regione As String = CInt(regione).ToString.PadLeft(3, "0")
        Dim verifica As Boolean = False
        ' A six-character ASL code is matched by its two-digit region, right-padded. Any other length falls back to the
        ' region code in the parameters, right-padded, so "01" becomes "010".
        If Me.Codice_ASL.Length = 6 Then
            verifica = Me.Regione2.PadRight(3, "0") = codice_regione
        Else
            verifica = obj_Parametri.Codice_Regione.PadRight(3, "0") = codice_regione
        End If
        Return verifica
    End Function
    <XmlIgnore()>
    Public ReadOnly Property isPiemonte As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Piemonte)
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property isValDAosta As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Val_D_Aosta)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isLombardia As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Lombardia)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isProvBolzano As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Prov_Bolzano)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isProvTrento As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Prov_Trento)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isVeneto As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Veneto)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isFriuli As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Friuli)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isLiguria As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Liguria)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isEmilia As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Emilia)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isToscana As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Toscana)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isUmbria As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Umbria)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isMarche As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Marche)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isLazio As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Lazio)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isAbruzzo As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Abruzzo)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isMolise As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Molise)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isCampania As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Campania)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isPuglia As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Puglia)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isBasilicata As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Basilicata)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isCalabria As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Calabria)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isSicilia As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Sicilia)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property isSardegna As Boolean
        Get
            Return verificaRegioneTitolare(regioni.Sardegna)
        End Get
    End Property

    ''' <summary>
    ''' Default property, so an instance can be indexed with an SQL object. It compares
    ''' Codice_Utente with the archive owner recorded in that database, and the comparison result is
    ''' returned as its string form "True" or "False".
    ''' </summary>
    <XmlIgnore()>
    Public Default ReadOnly Property isProprietarioArchivio(DB As SQL) As String
        Get
            Return Codice_Utente = DB.Titolare.titolare_archivio
        End Get
    End Property

    ''' <summary>
    ''' Copies by serializing to a memory string and loading it back, so the copy holds only what
    ''' the serialization writes. Decoded views are recomputed from the encoded fields, and
    ''' _fileTitolare is not carried over because only Load sets it.
    ''' </summary>
    Public Function clone() As Data_Titolare
        Dim c As New Data_Titolare
        c = Me.LoadFromMemoryString(SaveToMemoryString(Nothing), GetType(Data_Titolare))
        Return c
    End Function

End Class

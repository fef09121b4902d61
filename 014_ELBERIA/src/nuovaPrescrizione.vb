' Models a prescription made of administrative header data, sensitive clinical data and a list of
' prescribed items, serialized to XML through the SerializableData base. Before SISS output,
' check_Tag_SISS replaces Nothing strings with empty strings and trims or rewrites item fields.
' For an FA prescription, set_campi_gruppo_equivalenza_SISS rewrites items into placeholder or
' equivalence-group form. sissIgnoredItems supplies the XmlAttributeOverrides that hide local-only
' members from that output. Items are created through Aggiungi_Prestazione so each keeps a
' reference to its prescription, which ultima_Prescrizione needs to reach the patient's history;
' both preparation methods change the data in place.
Imports System.Xml.Serialization

Partial Public Class nuovaPrescrizione
    Inherits SerializableData

    Public Enum dsType
        GENERIC
        SISS_2005_01
        SISS_2008_01_DS1
        SISS_2008_01_DS2
    End Enum
    Public Enum ModalitaInvioElettronico
        iInvio
        iVariazione
        iCancellazione
    End Enum
    Public Enum TipoInvio
        iFarmaceutica
        iSpecialistica
    End Enum

    ''' <summary>
    ''' Header fields given once per prescription; most string members start as empty strings rather
    ''' than Nothing, and check_Tag_SISS fills in the rest.
    ''' </summary>
    Public Class classDatiAmministrativiPrescrizione
        Public Property naturaPrescrizione As String = ""
        Public Property idModulo As String = ""
        ''' <summary>
        ''' Text view of dataDiEmissione in yyyyMMdd form; the Date is the stored value and this
        ''' property only converts it, so the two always agree.
        ''' </summary>
        Public Property dataEmissione As String
            Set(value As String)
                Dim _temp As DateTime = Nothing
                ' When the text does not match yyyyMMdd, TryParseExact leaves _temp at
                ' DateTime.MinValue, so an invalid value overwrites the previous date with
                ' MinValue instead of being rejected.
                DateTime.TryParseExact(value, "yyyyMMdd", My.Application.Culture, Globalization.DateTimeStyles.None, _temp)
                Me.dataDiEmissione = _temp
            End Set
            Get
                Return Me.dataDiEmissione.ToString("yyyyMMdd")
            End Get
        End Property
        ''' <summary>
        ''' sissIgnoredItems hides this Date from the SISS output, so only the yyyyMMdd text of
        ''' dataEmissione is sent.
        ''' </summary>
        Public Property dataDiEmissione As Date = #1/1/1800#
        Public Property idSostituito As String = ""
        Public Property idAssistito As String = ""
        Public Property tipologiaPrescrizione As String = ""
        Public Property tipoRicetta As String = ""
        Public Property tipoModulo As String = ""
        Public Property dataScadenza As String = ""
        Public Property flagSuggerita As String = ""
        Public Property flagOspedaliera As String = ""
        Public Property flagAltro As String = ""
        Public Property flagUrgenza As String = ""
        Public Property campoPriorita As String = ""
        Public Property flagRipetibile As String = ""
        Public Property flagFuoriRegione As String = ""
        Public Property codiceFiscaleCittadino As String = ""
        Public Property idCittadinoNonSISS As String = ""
        Public Property idPersonaleCittadinoUE As String = ""
        Public Property cognomeCittadino As String = ""
        Public Property nomeCittadino As String = ""
        Public Property sessoCittadino As String = ""
        Public Property dataNascitaCittadino As String = ""
        Public Property etaCittadino As String = ""
        Public Property indirizzoDomicilioCittadino As String = ""
        Public Property civicoDomicilioCittadino As String = ""
        Public Property idComuneDomicilioCittadino As String = ""
        Public Property comuneDomicilioCittadino As String = ""
        Public Property enteAssicurativoEstero As String = ""
        Public Property numeroTesseraEuropea As String = ""
        Public Property dataNascitaAssIstEstera As String = ""
        Public Property dataScadenzaTesseraEuropea As String = ""
        Public Property siglaStatoEstero As String = ""
        Public Property codiceAslAssistenza As String = ""
        Public Property siglaProvinciaAssistenza As String = ""
        Public Property brancaSpecialistica As String = ""
        Public Property stampaRicetta As String = ""
        Public Property totalePrestazioni As Integer = 0
        Public Property categoria_statistica As New Record_Categorie_Statistiche

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Clinical part of the prescription: diagnostic question, notes, exemption codes and the item
    ''' list. Each of the three specific exemption code strings doubles as a flag, because wrapping
    ''' the code in square brackets makes its esenzioni_stampa_* property read False. Only the
    ''' string itself is serialized, since the Boolean views are XmlIgnore.
    ''' </summary>
    Public Class classDatiSensibiliPrescrizione
        Public Property quesitoDiagnostico As String = ""
        Public Property notaPrescrizione As String = ""
        ''' <summary>
        ''' Starts as Nothing, unlike its neighbours, and is not normalized by check_Tag_SISS;
        ''' sissIgnoredItems keeps it out of the SISS output.
        ''' </summary>
        Public Property flagReddito As String = Nothing
        Public Property flagAltreEsenzioni As String = ""
        Public Property flagEsenzionePatologia As String = ""
        Public Property codiceEsenzione As String = ""
        Public Property codiceEsenzioneApplicata As String

        Public Property codiceEsenzionePatologia As String
        ''' <summary>
        ''' Nothing and empty both read False, since VB's = treats Nothing as equal to ""; "[X1]"
        ''' reads False and "X1" reads True.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public Property esenzioni_stampa_patologia() As Boolean
            Get
                If codiceEsenzionePatologia = "" Then Return False
                If codiceEsenzionePatologia.StartsWith("[") And codiceEsenzionePatologia.EndsWith("]") Then Return False
                Return True
            End Get
            Set(value As Boolean)
                ' Brackets are stripped first so repeated sets never nest them: with "X1", setting
                ' False gives "[X1]", setting False again still gives "[X1]", and setting True
                ' gives back "X1". An empty code stays empty whatever the value, and Nothing
                ' becomes "".
                Dim codice As String = If(codiceEsenzionePatologia, "").TrimStart("[").TrimEnd("]")
                If value Or codice = "" Then
                    codiceEsenzionePatologia = codice
                Else
                    codiceEsenzionePatologia = "[" & codice & "]"
                End If
            End Set
        End Property
        Public Property codiceEsenzioneReddito As String
        ''' <summary>
        ''' Same bracket convention and set behaviour as esenzioni_stampa_patologia, applied to
        ''' codiceEsenzioneReddito.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public Property esenzioni_stampa_reddito() As Boolean
            Get
                If codiceEsenzioneReddito = "" Then Return False
                If codiceEsenzioneReddito.StartsWith("[") And codiceEsenzioneReddito.EndsWith("]") Then Return False
                Return True
            End Get
            Set(value As Boolean)
                Dim codice As String = If(codiceEsenzioneReddito, "").TrimStart("[").TrimEnd("]")
                If value Or codice = "" Then
                    codiceEsenzioneReddito = codice
                Else
                    codiceEsenzioneReddito = "[" & codice & "]"
                End If
            End Set
        End Property
        Public Property codiceEsenzioneInvalidita As String
        ''' <summary>
        ''' Same bracket convention and set behaviour as esenzioni_stampa_patologia, applied to
        ''' codiceEsenzioneInvalidita.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public Property esenzioni_stampa_invalidita() As Boolean
            Get
                If codiceEsenzioneInvalidita = "" Then Return False
                If codiceEsenzioneInvalidita.StartsWith("[") And codiceEsenzioneInvalidita.EndsWith("]") Then Return False
                Return True
            End Get
            Set(value As Boolean)
                Dim codice As String = If(codiceEsenzioneInvalidita, "").TrimStart("[").TrimEnd("]")
                If value Or codice = "" Then
                    codiceEsenzioneInvalidita = codice
                Else
                    codiceEsenzioneInvalidita = "[" & codice & "]"
                End If
            End Set
        End Property
        Public Property caselleDisposizioneRegione As String
        Public Property dataScadenzaEsenzione As String = Nothing
        Public Property progrAutocertReddito As String = ""

        ''' <summary>
        ''' Created empty by the constructor and filled through Aggiungi_Prestazione, so each item
        ''' added that way knows its parent prescription.
        ''' </summary>
        Public Property elencoPrestazioni As List(Of prestazione)

        ''' <summary>
        ''' Sums quantity times peso over all items; quantitaPrestazione is a string converted
        ''' implicitly, so quantity "2" with peso 3 adds 6. An empty list gives 0.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public ReadOnly Property peso_totale_prescrizioni() As Integer
            Get
                Dim result As Integer = 0
                For Each p As prestazione In elencoPrestazioni
                    result += p.quantitaPrestazione * p.peso
                Next
                Return result
            End Get
        End Property

        Public Sub New()
            Me.elencoPrestazioni = New List(Of prestazione)
        End Sub

    End Class

    ''' <summary>
    ''' One prescribed item. Many of its fields are local-only and are hidden from the SISS output
    ''' by sissIgnoredItems; check_Tag_SISS and set_campi_gruppo_equivalenza_SISS rewrite several of
    ''' the rest before sending.
    ''' </summary>
    Public Class prestazione
        Public Property rowGuid As Guid
        Public Property codicePrestazione As String
        Public Property descrizionePrestazione As String
        Public Property quantitaPrestazione As String
        Public Property posologiaPrestazione As String
        Public Property non_sostituibile As String
        Public Property nota_non_sostituibile As String
        Public Property nota_non_sostituibile_codice As Integer
        Public Property notaCufPrestazione As String
        Public Property notaCufDescrizione As String
        Public Property notaCufCodice As String
        Public Property notaPrestazione As String
        Public Property prefissoNotaPrestazione As String
        Public Property branca As String
        Public Property branca_regionale As String
        Public Property codiceRegionale As String
        Public Property codiceDM96 As String
        Public Property codice_banca_dati As String
        Public Property catalogo As String
        Public Property tipoPrestazione As String
        Public Property caselle_a_disposizione_regione As String
        Public Property prezzo As String
        Public Property prezzo_riferimento As String
        Public Property codice_atc As String
        Public Property codice_principio As String
        Public Property codice_gruppo_equivalenza As String
        Public Property principio As String
        Public Property descrizione_gruppo_equivalenza As String
        Public Property dose_fissa As Integer
        Public Property esenzione As String
        Public Property pezzi_per_ricetta As Integer
        Public Property forza_pezzi_per_ricetta As Boolean
        Public Property ssn As String
        Public Property cicli As String
        Public Property modo_stampa As String
        Public Property testo_stampato As String
        Public Property testo_non_sostituibile As String
        Public Property prima_prescrizione As String
        Public Property farmaco_in_DPC As Boolean
        Public Property farmaco_in_DD As Boolean
        Public Property farmaco_in_PT As Boolean
        Public Property farmaco_codici_particolarita As String
        Public Property applicato_decreto_semplificazione As String
        Public Property codice_stupefacente As String
        Public Property decretoAppropriatezza As Appropriatezza
        Public Property tipo_accesso As DFDenums.enTipoAccesso
        Public Property da_eseguire_entro As Integer
        Public Property meta_dati As MetaDatiPrescrizione
        Public Property meta_dati_prestazione As MetadatiPrestazione

        Public Property criteri_erogabilita As criteri_erogabilita
        Public Property codice_prescrivibilita As String

        ''' <summary>
        ''' Catalogue record kept in memory only; XmlIgnore keeps it out of the serialized
        ''' prescription.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public Property definizione_farmaco As Record_Terapia = Nothing

        ''' <summary>
        ''' indica quanto vale 1 di questa prestazione in "pezzi" es altoparlante=3 defibrillatore=10
        ''' </summary>
        Public Property peso As Integer

        ''' <summary>
        ''' Cache for ultima_Prescrizione, set by the first read that finds a matching row.
        ''' </summary>
        Private _ultima_prescrizione As ultimaPrescrizione
        <Xml.Serialization.XmlIgnore()> _
        Public ReadOnly Property ultima_Prescrizione As ultimaPrescrizione
            Get
                ' Once a record has been found it is returned without a new query; a miss leaves
                ' the cache Nothing, so every later read queries again.
                If Me._ultima_prescrizione IsNot Nothing Then Return Me._ultima_prescrizione
                Dim sql_select As String
                ' Looks up the patient's recipe lines whose codice_aic equals this item's code or,
                ' when codice_principio is set, whose codice_principio matches. Single quotes in
                ' the codes are doubled before being placed inside the SQL literals. Reaching the
                ' patient and database needs parent, which only the public constructor sets.
                sql_select = "SELECT DISTINCT TOP 1  D.*, R.data FROM seltaren_ricette_dettaglio as D right join seltaren_ricette as R on D.id = R.rowguid WHERE R.codice = '" & parent.paziente.rowguid.ToString & "' AND (codice_aic = '" & Replace(Me.codicePrestazione, "'", "''") & "'"
                If Me.codice_principio <> "" Then sql_select &= " OR codice_principio = '" & Replace(Me.codice_principio, "'", "''") & "'"
                sql_select &= ") ORDER BY R.data desc"
                Dim dv As New myDataView
                Dim err = parent.paziente.myDB.getView(dv, sql_select, "seltaren_ricette")
                ' Only row 0 is loaded; TOP 1 with ORDER BY R.data desc makes it the most recent
                ' recipe.
                If dv.Count > 0 Then
                    Me._ultima_prescrizione = New ultimaPrescrizione
                    Me._ultima_prescrizione.prescrizione.Load_Record(dv, parent.paziente.myDB, 0)
                    Me._ultima_prescrizione.data = dv.getDateTimeValue(0, "data")
                Else
                    Me._ultima_prescrizione = Nothing
                End If

                Return Me._ultima_prescrizione
            End Get
        End Property

        ''' <summary>
        ''' Owning prescription, used only by ultima_Prescrizione to reach the patient record and
        ''' its database.
        ''' </summary>
        Private parent As nuovaPrescrizione

        Private Sub New()

        End Sub
        ''' <summary>
        ''' Sets explicit defaults: most text fields are Nothing, while notaPrestazione and
        ''' farmaco_codici_particolarita are empty and applicato_decreto_semplificazione is "N".
        ''' tipo_accesso starts as Non_Specificato, and peso is 1 so the item counts once in
        ''' peso_totale_prescrizioni. The nested objects are created fresh, so they are never
        ''' Nothing on a new item.
        ''' </summary>
        Public Sub New(ByRef parentPrescription As nuovaPrescrizione)
            Me.parent = parentPrescription
            Me.rowGuid = Nothing
            Me.codicePrestazione = Nothing
            Me.descrizionePrestazione = Nothing
            Me.quantitaPrestazione = Nothing
            Me.posologiaPrestazione = Nothing
            Me.non_sostituibile = Nothing
            Me.nota_non_sostituibile = Nothing
            Me.nota_non_sostituibile_codice = 0
            Me.notaCufPrestazione = Nothing
            Me.notaCufDescrizione = Nothing
            Me.notaCufCodice = Nothing
            Me.notaPrestazione = ""
            Me.branca = Nothing
            Me.codiceRegionale = Nothing
            Me.codiceDM96 = Nothing
            Me.tipoPrestazione = Nothing
            Me.prezzo = Nothing
            Me.prezzo_riferimento = Nothing
            Me.codice_atc = Nothing
            Me.codice_principio = Nothing
            Me.principio = Nothing
            Me.dose_fissa = 0
            Me.esenzione = Nothing
            Me.pezzi_per_ricetta = 0
            Me.forza_pezzi_per_ricetta = False
            Me.ssn = Nothing
            Me.cicli = Nothing
            Me.testo_stampato = Nothing
            Me.testo_non_sostituibile = Nothing
            Me.codice_gruppo_equivalenza = Nothing
            Me.prima_prescrizione = Nothing
            Me.descrizione_gruppo_equivalenza = Nothing
            Me.farmaco_in_DPC = False
            Me.farmaco_in_DD = False
            Me.farmaco_codici_particolarita = ""
            Me.applicato_decreto_semplificazione = "N"
            Me.codice_stupefacente = ""
            Me.decretoAppropriatezza = New Appropriatezza
            Me.meta_dati = New MetaDatiPrescrizione
            Me.meta_dati_prestazione = New MetadatiPrestazione
            Me.criteri_erogabilita = New criteri_erogabilita
            Me.tipo_accesso = DFDenums.enTipoAccesso.Non_Specificato
            Me.peso = 1
        End Sub

        ''' <summary>
        ''' Result of the history lookup: the recipe date and its detail record.
        ''' </summary>
        Public Class ultimaPrescrizione
            Public Property data As Date = #1/1/1800#
            Public Property prescrizione As Record_Ricette_Dettaglio = New Record_Ricette_Dettaglio
        End Class
    End Class

    ''' <summary>
    ''' Appropriateness data attached to an item, serialized with short element names; its
    ''' description fields can be left out of the output.
    ''' </summary>
    Public Class Appropriatezza
        Inherits SerializableData

        ''' <summary>
        ''' XmlEnum maps each choice to the digit written in the XML, so NonSettata is written as 0
        ''' and CondizioneErogabilita as 2.
        ''' </summary>
        Public Enum TipoSceltaAppropriatezza
            <XmlEnum("0")> NonSettata
            <XmlEnum("1")> AppropriatezzaPrescrittiva
            <XmlEnum("2")> CondizioneErogabilita
        End Enum
        <XmlElement(ElementName:="Applica")> Public Property applica As Boolean = False
        <XmlElement(ElementName:="Applicabile")> Public Property applicabile As Boolean = False
        <XmlElement(ElementName:="Nota")> Public Property NumeroNota As String = ""
        <XmlElement(ElementName:="NotaD")> Public Property NotaDescrizione As String = ""
        <XmlElement(ElementName:="Sel")> Public Property Selezione As String = ""
        <XmlElement(ElementName:="SelD")> Public Property SelezioneDescrizione As String = ""
        <XmlElement(ElementName:="SelTipo")> Public Property TipoSelezione As TipoSceltaAppropriatezza
        <XmlElement(ElementName:="Pat")> Public Property CodicePatologia As String = ""
        <XmlElement(ElementName:="PatD")> Public Property CatalogoDescrizione As String = ""
        <XmlIgnore()> Public ReadOnly Property nota_decreto As String
            Get
                ' Builds the note text from NumeroNota, Selezione and CodicePatologia joined by
                ' spaces, passing each partial result through eTrim.
                Return eTrim(eTrim(NumeroNota & " " & Selezione, 0) & " " & CodicePatologia, 0)
            End Get
        End Property
        ''' <summary>
        ''' Serializes with ISO-8859-1 and no namespace declarations. When salva_descrizioni is
        ''' False, overrides hide NotaDescrizione, CatalogoDescrizione and SelezioneDescrizione, so
        ''' only the codes are written.
        ''' </summary>
        Overloads Function SaveToMemoryStringEncoding(ByVal salva_descrizioni As Boolean) As String
            Dim [overrides] As Xml.Serialization.XmlAttributeOverrides = Nothing
            If Not salva_descrizioni Then
                Dim attr As New Xml.Serialization.XmlAttributes
                attr.XmlIgnore = True
                [overrides] = New Xml.Serialization.XmlAttributeOverrides
                [overrides].Add(GetType(Appropriatezza), "NotaDescrizione", attr)
                [overrides].Add(GetType(Appropriatezza), "CatalogoDescrizione", attr)
                [overrides].Add(GetType(Appropriatezza), "SelezioneDescrizione", attr)
            End If
            ' Normalizes before writing: a field that eTrim turns into an empty string becomes
            ' Nothing, so XmlSerializer omits its element. This changes the object itself, so
            ' after the call such fields read Nothing instead of "".
            NumeroNota = IIf(eTrim(NumeroNota, 0) <> "", eTrim(NumeroNota, 0), Nothing)
            NotaDescrizione = IIf(eTrim(NotaDescrizione, 0) <> "", eTrim(NotaDescrizione, 0), Nothing)
            Selezione = IIf(eTrim(Selezione, 0) <> "", eTrim(Selezione, 0), Nothing)
            SelezioneDescrizione = IIf(eTrim(SelezioneDescrizione, 0) <> "", eTrim(SelezioneDescrizione, 0), Nothing)
            CodicePatologia = IIf(eTrim(CodicePatologia, 0) <> "", eTrim(CodicePatologia, 0), Nothing)
            CatalogoDescrizione = IIf(eTrim(CatalogoDescrizione, 0) <> "", eTrim(CatalogoDescrizione, 0), Nothing)
            ' Mapping the empty prefix to the empty namespace keeps xmlns declarations off the
            ' root element.
            Dim xns As New System.Xml.Serialization.XmlSerializerNamespaces()
            xns.Add("", "")
            Return MyBase.SaveToMemoryStringEncoding(System.Text.Encoding.GetEncoding("ISO-8859-1"), [overrides], xns)
        End Function
    End Class
    ''' <summary>
    ''' Code and description pair of an item, serialized the same way as Appropriatezza.
    ''' </summary>
    Public Class criteri_erogabilita
        Inherits SerializableData
        <XmlElement(ElementName:="codice")> Public Property codice As String = ""
        <XmlElement(ElementName:="descrizione")> Public Property descrizione As String = ""
        ''' <summary>
        ''' Follows the same pattern as Appropriatezza.SaveToMemoryStringEncoding: descrizione is
        ''' hidden unless salva_descrizione is True. Fields that eTrim turns empty become Nothing on
        ''' this object before writing.
        ''' </summary>
        Overloads Function SaveToMemoryStringEncoding(ByVal salva_descrizione As Boolean) As String
            Dim [overrides] As Xml.Serialization.XmlAttributeOverrides = Nothing
            If Not salva_descrizione Then
                Dim attr As New Xml.Serialization.XmlAttributes
                attr.XmlIgnore = True
                [overrides] = New Xml.Serialization.XmlAttributeOverrides
                [overrides].Add(GetType(criteri_erogabilita), "descrizione", attr)
            End If
            codice = IIf(eTrim(codice, 0) <> "", eTrim(codice, 0), Nothing)
            descrizione = IIf(eTrim(descrizione, 0) <> "", eTrim(descrizione, 0), Nothing)
            Dim xns As New System.Xml.Serialization.XmlSerializerNamespaces()
            xns.Add("", "")
            Return MyBase.SaveToMemoryStringEncoding(System.Text.Encoding.GetEncoding("ISO-8859-1"), [overrides], xns)
        End Function
    End Class
    ''' <summary>
    ''' Plain code and description pair, used here for oscuramentoDatiMotivo.
    ''' </summary>
    Public Class genericCode
        Inherits SerializableData
        Public Property codice As String = ""
        Public Property descrizione As String = ""
        Public Sub New()

        End Sub
        Public Sub New(ByVal Codice As String, ByVal Descrizione As String)
            Me.codice = Codice
            Me.descrizione = Descrizione
        End Sub
    End Class

    ''' <summary>
    ''' Each new prescription starts with a fresh Guid; sissIgnoredItems keeps it out of the SISS
    ''' output.
    ''' </summary>
    Public Property rowguid As Nullable(Of Guid) = Guid.NewGuid
    ''' <summary>
    ''' Supplies the rowguid and database connection that each item's ultima_Prescrizione query
    ''' uses.
    ''' </summary>
    Public Property paziente As Record_Assistito_Anagrafica = New Record_Assistito_Anagrafica
    Public ReadOnly Property applicato_decreto_semplificazione() As Boolean
        Get
            'il decreto della riforma del ministro brunetta (d.l.n.223 stabiliva che: le prescrizioni devono essere fatte su moduli a tre facciate e in tale terza facciata devo essere specificate le prestazione che vigono con decreto sempifi), se la terza facciata, solo per alcune prestazioni, non c"è la prescrizione deve essere stampata anche la terza facciata (della ricetta bianca anche per decreto semplificazione) 
            For Each p As prestazione In Me.datiSensibiliPrescrizione.elencoPrestazioni
                ' A single item marked "S" is enough, and an empty item list gives False. Being
                ' read-only, the property is not written by XmlSerializer.
                If p.applicato_decreto_semplificazione = "S" Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property
    Public Property a_domicilio As String
    Public Property codice_icd As String
    Public Property tipo As String
    Public Property stampa As String = "S"
    Public Property dematerializzata As String = "N"
    Public Property ricevutaDematerializzata As Byte()
    Public Property oscuramentoDati As String = "N"
    Public Property oscuramentoDatiMotivo As genericCode = Nothing
    ''' <summary>
    ''' The SISS status fields from here to sissSessionID are all hidden from the SISS output by
    ''' sissIgnoredItems.
    ''' </summary>
    Public Property sissOK As String = "N"
    Public Property sissINVIA As String = "S"
    Public Property sissError As String = ""
    Public Property sissSessionID As Guid = Guid.Empty
    Public Property identificativoUnivoco As String = Nothing
    Public Property CodiceIUD As String
    Public Property CodiceStampaExtra As String
    Public Property idPrescrizione As String = Nothing
    Public Property versioneCall As String = "NR04"
    Public Property NRE_part1 As String
    Public Property NRE_part2 As String
    Public Property ricetta_elettronica As String = "N"
    Public Property Codice_Autenticazione_Sogei As String
    Public Property gruppo_ricette As String = "" '123456 id data inserimento   
    ''' <summary>
    ''' devono essere specificati in una data prescrizione tutti i dati amministrativi e una solo volta
    ''' </summary>
    Public Property datiAmministrativiPrescrizione As classDatiAmministrativiPrescrizione = New classDatiAmministrativiPrescrizione
    Public Property datiSensibiliPrescrizione As classDatiSensibiliPrescrizione = New classDatiSensibiliPrescrizione

    ''' <summary>
    ''' A tipoRicetta of "PERSONALE", in any letter case, always counts as free. Otherwise the
    ''' prescription is free as soon as one item lacks a code, and an empty item list gives False.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property IsLibera() As Boolean
        Get
            If Me.datiAmministrativiPrescrizione.tipoRicetta.ToUpper = "PERSONALE" Then
                Return True
            Else
                For Each p As prestazione In Me.datiSensibiliPrescrizione.elencoPrestazioni
                    ' For tipo "FA" only codicePrestazione is checked; for any other type an item
                    ' counts only when both codicePrestazione and codiceDM96 are empty, with
                    ' Nothing comparing equal to "".
                    If Me.tipo = "FA" Then
                        If p.codicePrestazione = "" Then Return True
                    Else
                        If p.codicePrestazione = "" And p.codiceDM96 = "" Then Return True
                    End If
                Next
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Creates the item with this prescription as parent, appends it and returns it for the caller
    ''' to fill.
    ''' </summary>
    Public Function Aggiungi_Prestazione() As prestazione
        Dim x = New prestazione(Me)
        datiSensibiliPrescrizione.elencoPrestazioni.Add(x)
        Return x
    End Function

    ''' <summary>
    ''' Returns XmlAttributeOverrides that mark every listed member XmlIgnore across
    ''' nuovaPrescrizione, classDatiSensibiliPrescrizione, classDatiAmministrativiPrescrizione and
    ''' prestazione. One XmlAttributes instance is shared by all entries. A new property that must
    ''' stay out of this output has to be added to the list.
    ''' </summary>
    Public Function sissIgnoredItems() As Xml.Serialization.XmlAttributeOverrides
        Dim [overrides] As New Xml.Serialization.XmlAttributeOverrides
        Dim attr As New Xml.Serialization.XmlAttributes
        attr = New Xml.Serialization.XmlAttributes
        attr.XmlIgnore = True
        [overrides].Add(GetType(nuovaPrescrizione), "rowguid", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "paziente", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "id_assistito", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "rowguid_assistito", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "a_domicilio", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "codice_icd", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "tipo", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "stampa", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "sissOK", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "sissINVIA", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "sissError", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "sissSessionID", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "idPrescrizione", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "identificativoUnivoco", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "CodiceIUD", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "CodiceStampaExtra", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "versioneCall", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "ricetta_elettronica", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "dematerializzata", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "oscuramentoDati", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "oscuramentoDatiMotivo", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "ricevutaDematerializzata", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "applicato_decreto_semplificazione", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "codice_autenticazione_sogei", attr)
        [overrides].Add(GetType(nuovaPrescrizione), "gruppo_ricette", attr)

        ' Of the exemption codes, only codiceEsenzione stays visible here; check_Tag_SISS blanks
        ' it when it starts with a bracket.
        [overrides].Add(GetType(classDatiSensibiliPrescrizione), "codiceEsenzioneApplicata", attr)
        [overrides].Add(GetType(classDatiSensibiliPrescrizione), "codiceEsenzioneInvalidita", attr)
        [overrides].Add(GetType(classDatiSensibiliPrescrizione), "codiceEsenzionePatologia", attr)
        [overrides].Add(GetType(classDatiSensibiliPrescrizione), "codiceEsenzioneReddito", attr)
        [overrides].Add(GetType(classDatiSensibiliPrescrizione), "flagReddito", attr)
        [overrides].Add(GetType(classDatiSensibiliPrescrizione), "caselleDisposizioneRegione", attr)
        [overrides].Add(GetType(classDatiSensibiliPrescrizione), "dataScadenzaEsenzione", attr)

        ' The count, the Date form of the emission date and the statistical category stay local;
        ' dataEmissione text is still written.
        [overrides].Add(GetType(classDatiAmministrativiPrescrizione), "pezziTotali", attr)
        [overrides].Add(GetType(classDatiAmministrativiPrescrizione), "totalePrestazioni", attr)
        [overrides].Add(GetType(classDatiAmministrativiPrescrizione), "dataDiEmissione", attr)
        [overrides].Add(GetType(classDatiAmministrativiPrescrizione), "categoria_statistica", attr)

        [overrides].Add(GetType(prestazione), "rowGuid", attr)
        [overrides].Add(GetType(prestazione), "branca", attr)
        [overrides].Add(GetType(prestazione), "branca_regionale", attr)
        [overrides].Add(GetType(prestazione), "codiceRegionale", attr)
        [overrides].Add(GetType(prestazione), "codiceDM96", attr)
        [overrides].Add(GetType(prestazione), "tipoPrestazione", attr)
        [overrides].Add(GetType(prestazione), "prezzo", attr)
        [overrides].Add(GetType(prestazione), "notaCufDescrizione", attr)
        [overrides].Add(GetType(prestazione), "notaCufCodice", attr)
        [overrides].Add(GetType(prestazione), "codice_atc", attr)
        [overrides].Add(GetType(prestazione), "codice_principio", attr)
        [overrides].Add(GetType(prestazione), "dose_fissa", attr)
        [overrides].Add(GetType(prestazione), "esenzione", attr)
        [overrides].Add(GetType(prestazione), "pezzi_per_ricetta", attr)
        [overrides].Add(GetType(prestazione), "forza_pezzi_per_ricetta", attr)
        [overrides].Add(GetType(prestazione), "principio", attr)
        [overrides].Add(GetType(prestazione), "ssn", attr)
        [overrides].Add(GetType(prestazione), "cicli", attr)
        [overrides].Add(GetType(prestazione), "prezzo_riferimento", attr)
        [overrides].Add(GetType(prestazione), "non_sostituibile", attr)
        [overrides].Add(GetType(prestazione), "nota_non_sostituibile", attr)
        [overrides].Add(GetType(prestazione), "nota_non_sostituibile_codice", attr)
        [overrides].Add(GetType(prestazione), "caselle_a_disposizione_regione", attr)
        [overrides].Add(GetType(prestazione), "modo_stampa", attr)
        [overrides].Add(GetType(prestazione), "testo_stampato", attr)
        [overrides].Add(GetType(prestazione), "testo_non_sostituibile", attr)
        [overrides].Add(GetType(prestazione), "codice_gruppo_equivalenza", attr)
        [overrides].Add(GetType(prestazione), "prima_prescrizione", attr)
        [overrides].Add(GetType(prestazione), "descrizione_gruppo_equivalenza", attr)
        [overrides].Add(GetType(prestazione), "farmaco_in_DPC", attr)
        [overrides].Add(GetType(prestazione), "farmaco_in_DD", attr)
        [overrides].Add(GetType(prestazione), "farmaco_in_PT", attr)
        [overrides].Add(GetType(prestazione), "farmaco_codici_particolarita", attr)

        [overrides].Add(GetType(prestazione), "applicato_decreto_semplificazione", attr)
        [overrides].Add(GetType(prestazione), "codice_banca_dati", attr)
        [overrides].Add(GetType(prestazione), "catalogo", attr)
        [overrides].Add(GetType(prestazione), "applicabile_al_sesso", attr)
        [overrides].Add(GetType(prestazione), "PNGLA", attr)
        [overrides].Add(GetType(prestazione), "codice_stupefacente", attr)
        [overrides].Add(GetType(prestazione), "decretoAppropriatezza", attr)
        [overrides].Add(GetType(prestazione), "meta_dati", attr)
        [overrides].Add(GetType(prestazione), "criteri_erogabilita", attr)
        [overrides].Add(GetType(prestazione), "peso", attr)
        [overrides].Add(GetType(prestazione), "prefissoNotaPrestazione", attr)
        [overrides].Add(GetType(prestazione), "tipo_accesso", attr)

        Return [overrides]
    End Function

    ''' <summary>
    ''' Prepares the prescription for SISS output in place. Every listed string that is Nothing
    ''' becomes "", the electronic-recipe flags from obj_Parametri are applied, and item notes and
    ''' descriptions are trimmed or cleaned.
    ''' </summary>
    Public Sub check_Tag_SISS(ByVal datasetType As dsType)
        Dim num_prestazioni As Integer = Me.datiSensibiliPrescrizione.elencoPrestazioni.Count

        With Me.datiAmministrativiPrescrizione
            ' noNothing takes its argument ByRef As Object, so each property is read into a
            ' temporary and written back through its setter; dataEmissione therefore passes
            ' through its yyyyMMdd parser.
            noNothing(.idModulo)
            noNothing(.dataEmissione)
            noNothing(.idSostituito)
            noNothing(.idAssistito)
            noNothing(.tipologiaPrescrizione)
            noNothing(.tipoRicetta)
            noNothing(.tipoModulo)
            noNothing(.dataScadenza)
            noNothing(.flagSuggerita)
            noNothing(.flagOspedaliera)
            noNothing(.flagAltro)
            noNothing(.flagUrgenza)
            noNothing(.campoPriorita)
            noNothing(.flagRipetibile)
            noNothing(.flagFuoriRegione)
            noNothing(.codiceFiscaleCittadino)
            noNothing(.idCittadinoNonSISS)
            noNothing(.idPersonaleCittadinoUE)
            noNothing(.cognomeCittadino)
            noNothing(.nomeCittadino)
            noNothing(.sessoCittadino)
            noNothing(.dataNascitaCittadino)
            noNothing(.etaCittadino)
            noNothing(.indirizzoDomicilioCittadino)
            noNothing(.civicoDomicilioCittadino)
            noNothing(.idComuneDomicilioCittadino)
            noNothing(.comuneDomicilioCittadino)
            noNothing(.enteAssicurativoEstero)
            noNothing(.numeroTesseraEuropea)
            noNothing(.dataNascitaAssIstEstera)
            noNothing(.dataScadenzaTesseraEuropea)
            noNothing(.siglaStatoEstero)
            noNothing(.codiceAslAssistenza)
            noNothing(.siglaProvinciaAssistenza)
            noNothing(.brancaSpecialistica)
            noNothing(.stampaRicetta)
            ' With the global electronic-recipe setting at "S", flagAltro and stampaRicetta are
            ' forced whatever they held before.
            If obj_Parametri.SISS_ricetta_elettronica = "S" Then
                .flagAltro = "1"
                .stampaRicetta = "SI"
            End If
        End With
        With Me.datiSensibiliPrescrizione
            noNothing(.quesitoDiagnostico)
            noNothing(.notaPrescrizione)
            noNothing(.flagAltreEsenzioni)
            noNothing(.flagEsenzionePatologia)
            noNothing(.codiceEsenzione)
            noNothing(.progrAutocertReddito)
            ' A code starting with "[" follows the bracket convention of the exemption flags and
            ' is blanked here.
            If Mid(.codiceEsenzione, 1, 1) = "[" Then .codiceEsenzione = ""
            For Each p As prestazione In Me.datiSensibiliPrescrizione.elencoPrestazioni
                With p
                    noNothing(.codicePrestazione)
                    noNothing(.descrizionePrestazione)
                    noNothing(.quantitaPrestazione)
                    noNothing(.posologiaPrestazione)
                    noNothing(.notaCufPrestazione)
                    noNothing(.notaPrestazione)
                    ' The note keeps its first 100 characters and the description goes through
                    ' eTrim with 70, the same figures used in set_campi_gruppo_equivalenza_SISS.
                    .notaPrestazione = Mid(.notaPrestazione, 1, 100)
                    .descrizionePrestazione = eTrim(.descrizionePrestazione, 70)
                    ' Val reads the leading number, so "89" or "089" clears the note. Any other
                    ' non-empty note loses its leading zeros, so "04" becomes "4" and "0" becomes
                    ' "".
                    If Val(.notaCufPrestazione) = 89 Then .notaCufPrestazione = ""
                    If eTrim(.notaCufPrestazione) <> "" Then .notaCufPrestazione = eTrim(.notaCufPrestazione).TrimStart("0")
                End With
            Next
        End With
    End Sub
    ''' <summary>
    ''' Runs only for tipo "FA" and rewrites every item in place, using its position in the list.
    ''' </summary>
    Public Sub set_campi_gruppo_equivalenza_SISS(ByVal datasetType As dsType)
        If eTrim(tipo) = "FA" Then  'per ora non accettiamo i gruppi di equivalenza per ricette fustellato_omeopatici
            With Me.datiSensibiliPrescrizione
                For i = 0 To Me.datiSensibiliPrescrizione.elencoPrestazioni.Count - 1
                    Dim prestazione As prestazione = Me.datiSensibiliPrescrizione.elencoPrestazioni.Item(i)
                    ' Posology is cleared for every item; for items that move to a placeholder or
                    ' group code, the lines below refill it with the original code.
                    prestazione.posologiaPrestazione = ""

                    ' Both "N" and "false" in any letter case mark an item that is not a first
                    ' prescription; it keeps its code and takes the not-substitutable text as its
                    ' note.
                    If eTrim(prestazione.prima_prescrizione) = "N" Or eTrim(prestazione.prima_prescrizione).ToLower = "false" Then
                        prestazione.notaPrestazione = eTrim(prestazione.testo_non_sostituibile, 100)
                    Else
                        If eTrim(prestazione.descrizione_gruppo_equivalenza) = "" Then
                            ' The original code has to be copied into posology before
                            ' codicePrestazione is overwritten on the next line; a modo_stampa of
                            ' "1" skips the copy.
                            If prestazione.modo_stampa <> 1 Then prestazione.posologiaPrestazione = prestazione.codicePrestazione
                            ' The placeholder is built from the item's 1-based position padded to
                            ' two digits: the first item becomes "AAA01" and the twelfth "AAA12".
                            prestazione.codicePrestazione = "AAA" & (i + 1).ToString.PadLeft(2, "0")
                            prestazione.descrizionePrestazione = ".."
                            prestazione.notaPrestazione = eTrim(prestazione.testo_stampato, 100)
                        Else
                            ' Same copy of the original code, after which the group code and its
                            ' description, passed through eTrim with 70, replace the item's own.
                            If prestazione.modo_stampa <> 1 Then prestazione.posologiaPrestazione = prestazione.codicePrestazione
                            prestazione.codicePrestazione = prestazione.codice_gruppo_equivalenza
                            prestazione.descrizionePrestazione = eTrim(prestazione.descrizione_gruppo_equivalenza, 70)
                        End If
                    End If
                Next
            End With
        End If
    End Sub
    ''' <summary>
    ''' Replaces a Nothing argument with defaultValue, which reaches the caller's variable or
    ''' property through ByRef; any value that is not Nothing is left as it is.
    ''' </summary>
    Private Sub noNothing(ByRef var As Object, Optional ByVal defaultValue As String = "")
        If var Is Nothing Then
            Try
                var = defaultValue
            Catch ex As Exception
            End Try
        End If
    End Sub
    Public Function Clone() As nuovaPrescrizione
        Dim new_prescrizione As New nuovaPrescrizione
        ' Copies by a round trip through the text from SaveToMemoryString and
        ' LoadFromMemoryString, so the copy holds only what that text carries.
        new_prescrizione = Me.LoadFromMemoryString(Me.SaveToMemoryString(), GetType(nuovaPrescrizione))
        Return new_prescrizione
    End Function
End Class

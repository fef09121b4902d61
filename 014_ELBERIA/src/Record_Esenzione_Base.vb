' Holds one exemption record: its type, coverage scope, region and per-category print aliases and
' flags, stored as pipe-joined text and short codes. Typed properties translate that stored text
' to and from enums and booleans on every access, and each setter raises IsModificata only when
' the stored text actually changes. Codice_Alias also sets the note returned by
' InfoEsenzioneDaStampare, so that note describes the alias read most recently. Shared helpers
' reduce database codes to their SSN form, with pregnancy codes rewritten first. Other helpers
' query the exempt drugs or tests linked to an SSN code.
Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data

Public MustInherit Class Record_Esenzione_Base
    Inherits SerializableData

    ''' <summary>
    ''' The ordinal of each member (0 to 7) is the slot position in the pipe-joined alias and flag
    ''' lists, so reordering members would shift the meaning of stored data.
    ''' </summary>
    Public Enum EnumTipoAssociazioneEsenzione As Integer
        Farmaco_Classe_A
        Farmaco_Classe_C
        ParaFarmaco
        Omeopatico
        EsamiLaboratorio
        EsamiSpecialistici
        Ricoveri
        Libera
    End Enum

    Public Enum EnumTipoEsenzione
        Nessuna
        Reddito
        Invalidita
        Patologia
        Malattia_Rara
        Invalidita_Con_Patologia
        Reddito_Con_Patologia
    End Enum

    Public Enum EnumTipoEsenzioneTotale
        Nessuna
        Esami
        Farmaci
        Tutti
        SoloEsami
        SoloFarmaci
        SoloFarmaci_Esami
    End Enum

    Public Enum EnumAssociazioneEsenzioneSesso
        Maschio = 1
        Femmina = 2
        Entrambi = 0
    End Enum

    Public tipo_esenzione As String

    ''' <summary>
    ''' Backed by the text code in _totale. Unknown or empty text reads as Nessuna, and Nessuna is
    ''' written as "N", so it reads back the same.
    ''' </summary>
    Public Property totale As EnumTipoEsenzioneTotale
        Get
            Select Case _totale
                Case "T" : Return EnumTipoEsenzioneTotale.Tutti
                Case "E" : Return EnumTipoEsenzioneTotale.Esami
                Case "F" : Return EnumTipoEsenzioneTotale.Farmaci
                Case "SFE" : Return EnumTipoEsenzioneTotale.SoloFarmaci_Esami
                Case "SE" : Return EnumTipoEsenzioneTotale.SoloEsami
                Case "SF" : Return EnumTipoEsenzioneTotale.SoloFarmaci
                Case Else : Return EnumTipoEsenzioneTotale.Nessuna
            End Select
        End Get
        Set(ByVal Value As EnumTipoEsenzioneTotale)
            Select Case Value
                Case EnumTipoEsenzioneTotale.Tutti : _totale = "T"
                Case EnumTipoEsenzioneTotale.Esami : _totale = "E"
                Case EnumTipoEsenzioneTotale.Farmaci : _totale = "F"
                Case EnumTipoEsenzioneTotale.SoloFarmaci_Esami : _totale = "SFE"
                Case EnumTipoEsenzioneTotale.SoloEsami : _totale = "SE"
                Case EnumTipoEsenzioneTotale.SoloFarmaci : _totale = "SF"
                Case Else : _totale = "N"
            End Select
        End Set
    End Property
    ''' <summary>
    ''' True only when codice_banca_dati exactly matches one of the eight pregnancy codes listed in
    ''' EsenzionePerGravidanza.
    ''' </summary>
    Public ReadOnly Property isGravidanza As Boolean
        Get
            Return EsenzionePerGravidanza(Me.codice_banca_dati)
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the short code in tipo_esenzione. Only four enum values have their own
    ''' code.
    ''' </summary>
    <XmlIgnore()> _
    Public Property tipo_esenzione_en As EnumTipoEsenzione
        Get
            Select Case tipo_esenzione
                Case "IN" : Return EnumTipoEsenzione.Invalidita
                Case "RA" : Return EnumTipoEsenzione.Malattia_Rara
                Case "PA" : Return EnumTipoEsenzione.Patologia
                Case "RE" : Return EnumTipoEsenzione.Reddito
                Case Else : Return EnumTipoEsenzione.Nessuna
            End Select
        End Get
        Set(ByVal Value As EnumTipoEsenzione)
            Select Case Value
                Case EnumTipoEsenzione.Invalidita : tipo_esenzione = "IN"
                Case EnumTipoEsenzione.Malattia_Rara : tipo_esenzione = "RA"
                Case EnumTipoEsenzione.Patologia : tipo_esenzione = "PA"
                Case EnumTipoEsenzione.Reddito : tipo_esenzione = "RE"
                ' Nessuna, Invalidita_Con_Patologia and Reddito_Con_Patologia are all written as
                ' "N", which the getter returns as Nessuna.
                Case Else : tipo_esenzione = "N"
            End Select
        End Set
    End Property

    Public codice_regione As String
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> <XmlIgnore()> Public _totale As String
    Public max_pezzi As Integer
    Public sesso As Integer

    Public status As Boolean

    Public EsenzioneAperta_Farmaci As Boolean
    Public EsenzioneAperta_Prestazioni As Boolean

    Public personalizzata As Boolean
    Public bloccata As Boolean = False

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Public m_Codice_Alias_DB As String = ""
    Public codice_banca_dati As String = ""

    Public ReadOnly Property InfoEsenzioneDaStampare() As String
        Get
            Return mInfoEsenzioneDaStampare
        End Get
    End Property

    ''' <summary>
    ''' Each slot of m_Biffatura_R_DB holds one flag, indexed by the category ordinal. A missing
    ''' list, a slot past the end or an empty slot reads as False; otherwise the text goes through
    ''' CBool.
    ''' </summary>
    <XmlIgnore()> Public Property Biffatura_R(ByVal Tipo As EnumTipoAssociazioneEsenzione) As Boolean
        Get
            If m_Biffatura_R_DB Is Nothing Then Return False
            m_Biffatura_R = m_Biffatura_R_DB.Split("|")
            If m_Biffatura_R.Length > Tipo Then
                If m_Biffatura_R(Tipo) = "" Then Return False Else Return CBool(m_Biffatura_R(Tipo))
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Splitting the default empty string gives a single empty slot.
            m_Biffatura_R = m_Biffatura_R_DB.Split("|")
            ' A list with fewer than eight entries is widened to eight and counted as a change,
            ' even when the flag itself keeps its value.
            If m_Biffatura_R.Length < 8 Then Array.Resize(m_Biffatura_R, 8) : IsModificata = True
            If m_Biffatura_R.Length > Tipo Then
                ' An empty slot is first filled with "False" so that CBool can compare it with the
                ' new value.
                If m_Biffatura_R(Tipo) = "" Then m_Biffatura_R(Tipo) = CBool(False)
                If CBool(m_Biffatura_R(Tipo)) <> value Then IsModificata = True
                m_Biffatura_R(Tipo) = value
            End If
            ' Example: starting from "", setting slot 2 to True stores "||True|||||", with eight
            ' slots.
            m_Biffatura_R_DB = Join(m_Biffatura_R, "|")
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Public m_Biffatura_R_DB As String = ""
    ''' <summary>
    ''' Scratch array rebuilt from m_Biffatura_R_DB on each access. The text field is the state that
    ''' persists.
    ''' </summary>
    Friend m_Biffatura_R() As String

    '*** OGNI ALIAS HA REALMENTE LA STESSA LUNGHEZZA (8)?? IN FONDO PUO' CAPITARE LA STESSA COSA CHE E' SUCCESSA CON LA REGIONE !!! *** *** ***
    Public Sub New()
        ' Writing "" to every category goes through the Codice_Alias setter. This pads
        ' m_Codice_Alias_DB to eight empty slots ("|||||||") without raising IsModificata, because
        ' the new slots compare equal to "".
        For Each Tipo As Integer In [Enum].GetValues(GetType(EnumTipoAssociazioneEsenzione))
            Me.Codice_Alias(Tipo) = ""
        Next
    End Sub

#Region " Codice_Alias "



    ''' <summary>
    ''' Each slot of m_Codice_Alias_DB is either a literal code printed as is, or a directive that
    ''' starts with "!" and is resolved against this record's fields. Each read also sets
    ''' mInfoEsenzioneDaStampare to a note describing the rule it used.
    ''' </summary>
    <XmlIgnore()> _
    Default Public Property Codice_Alias(ByVal Tipo As EnumTipoAssociazioneEsenzione) As String
        '*** LA VAR DI DB PER ORA LEGGE IL CODICE DELLE ESENZIONI E NON ORA SE DEVONO ESSERE STAMPATE CON CIM O ESENZIONE O SIMBOLO 
        'lo fa se m_Codice_Alias_DB = "" quando viene inizializzato l'oggetto Esenzione

        Get
            m_Codice_Alias = m_Codice_Alias_DB.Split("|")
            If m_Codice_Alias Is Nothing Then
                Dim impreciso As String = Me.codice_banca_dati
                If impreciso.IndexOf("_") > 0 Then impreciso = Mid(impreciso, 1, impreciso.IndexOf("_"))
                Return impreciso
            Else
                ' A category ordinal past the end of the list gives "" and leaves the note
                ' unchanged.
                If m_Codice_Alias.Length <= Tipo Then
                    Return ""
                Else

                    ' An empty slot falls back to the base SSN code derived from
                    ' codice_banca_dati. This is why the setter clears a slot when it is given
                    ' codice_banca_dati itself.
                    If m_Codice_Alias(Tipo) = "" Then
                        mInfoEsenzioneDaStampare = ""
                        Return getCodiceSSNbase(Me.codice_banca_dati)
                    End If
                    ' Any text without the "!" prefix is returned unchanged and clears the note.
                    If Not m_Codice_Alias(Tipo).StartsWith("!") Then mInfoEsenzioneDaStampare = "" : Return m_Codice_Alias(Tipo)
                    If m_Codice_Alias(Tipo).StartsWith("!P") Then mInfoEsenzioneDaStampare = "01 - Sulla ricetta va stampato il codice Cim associato all'esenzione" : Return Me.cim
                    ' The prefix test includes the trailing space, and Replace removes every "!D "
                    ' occurrence, so "!D ESENTE" returns "ESENTE".
                    If m_Codice_Alias(Tipo).StartsWith("!D ") Then mInfoEsenzioneDaStampare = "02 - Sulla ricetta va stampata la dicitura fissa tornata dall'alias" : Return m_Codice_Alias(Tipo).Replace("!D ", "")
                    If m_Codice_Alias(Tipo).StartsWith("!N") Then mInfoEsenzioneDaStampare = "03 - Sulla ricetta va stampato il numero dell'esenzione presente sul libretto della regione" : Return Me.m_IDEsenzione
                    If m_Codice_Alias(Tipo).StartsWith("!n") Then
                        mInfoEsenzioneDaStampare = "04 - Sulla ricetta va stampato il numero dell'esenzione presente sul libretto della regione, se assente stampare il numero dell'esenzione"
                        ' A blank booklet number makes the result fall back to the base SSN code.
                        If Trim(m_IDEsenzione) = "" Then Return getCodiceSSNbase(Me.codice_banca_dati) Else Return Me.m_IDEsenzione
                    End If
                    ' The base code and the CIM with its dots removed are joined, then cut to 6
                    ' characters. For example, "048" with CIM "250.0" gives "0482500" and then
                    ' "048250".
                    If m_Codice_Alias(Tipo).StartsWith("!Q") Then
                        mInfoEsenzioneDaStampare = "05 - Esenzione + CIM"
                        Dim CodiceEsenzioneBase As String = getCodiceSSNbase(Me.codice_banca_dati)
                        Dim CodiceEsplicito As String = CodiceEsenzioneBase & Me.cim.Replace(".", "")
                        Return Mid(CodiceEsplicito, 1, 6)
                    End If

                    ' IndexOf is zero-based, so Mid with that length keeps the text before the
                    ' first underscore: "RF0100_2" gives "RF0100". An underscore in first position
                    ' is not cut.
                    If m_Codice_Alias(Tipo).StartsWith("!S") Then
                        Dim impreciso As String = Me.codice_banca_dati
                        If impreciso.IndexOf("_") > 0 Then impreciso = Mid(impreciso, 1, impreciso.IndexOf("_"))
                        mInfoEsenzioneDaStampare = "06 - Simbolo (per ora mettiamlo l'esenzione)"
                        Return impreciso
                    End If

                    ' Any other "!" directive returns "" and leaves the note from the previous
                    ' read.
                    Return ""
                End If
            End If

        End Get
        Set(ByVal value As String)
            ' The stored list is padded to eight slots before writing, so every category ordinal
            ' has a slot.
            m_Codice_Alias = m_Codice_Alias_DB.Split("|")
            If m_Codice_Alias.Length < 8 Then ReDim Preserve m_Codice_Alias(7)
            If m_Codice_Alias.Length > Tipo Then
                ' Values that already carry "!" are stored verbatim, with no check on the letter
                ' that follows.
                If value.StartsWith("!") Then
                    If m_Codice_Alias(Tipo) <> value Then IsModificata = True
                    m_Codice_Alias(Tipo) = value
                Else
                    If value <> "" Then
                        ' A single Q, P, N or n is stored as the "!" directive. Any other single
                        ' character leaves the slot unchanged.
                        If value.Length = 1 Then
                            If value.StartsWith("Q") Or value.StartsWith("P") Or value.StartsWith("N") Or value.StartsWith("n") Then
                                If m_Codice_Alias(Tipo) <> "!" & value Then IsModificata = True
                                m_Codice_Alias(Tipo) = "!" & value
                            End If
                        Else
                            ' "D text" becomes "!D text", which the getter returns as the fixed
                            ' wording "text".
                            If value.StartsWith("D ") Then
                                If m_Codice_Alias(Tipo) <> "!" & value Then IsModificata = True
                                m_Codice_Alias(Tipo) = "!" & value
                            Else
                                ' A value equal to codice_banca_dati is stored as an empty slot,
                                ' which reads back as the base code through the fallback.
                                If value <> Me.codice_banca_dati Then
                                    If m_Codice_Alias(Tipo) <> value Then IsModificata = True
                                    m_Codice_Alias(Tipo) = value
                                Else
                                    If m_Codice_Alias(Tipo) <> "" Then IsModificata = True
                                    m_Codice_Alias(Tipo) = ""
                                End If
                            End If
                        End If
                    Else
                        If m_Codice_Alias(Tipo) <> "" Then IsModificata = True
                        m_Codice_Alias(Tipo) = ""
                    End If
                End If
            End If
            ' The joined text is the persisted state. The array is discarded on the next access.
            m_Codice_Alias_DB = Join(m_Codice_Alias, "|")
        End Set
    End Property

    ''' <summary>
    ''' Written only by the Codice_Alias getter, then exposed through InfoEsenzioneDaStampare.
    ''' </summary>
    Friend mInfoEsenzioneDaStampare As String = ""
    Friend m_Codice_Alias() As String
    ''' <summary>
    ''' Booklet number returned by the "!N" and "!n" directives.
    ''' </summary>
    Friend m_IDEsenzione As String = ""
#End Region


    ''' <summary>
    ''' Kept as text starting at "N" and converted through ValidateData on each access.
    ''' </summary>
    Friend _IsModificata As String = "N"

    Public Property IsModificata() As Boolean
        Get
            Return ValidateData.StringToBool(_IsModificata)
        End Get
        Set(ByVal value As Boolean)
            _IsModificata = ValidateData.BoolToString(value)
        End Set
    End Property


    Friend ssn As String

    Public cim As String = ""

    ''' <summary>
    ''' Delegates to Record_tab_esenzioni_prestazioni.getLinkCode, passing this record.
    ''' </summary>
    Public ReadOnly Property getLinkCode() As String
        Get
            Return Record_tab_esenzioni_prestazioni.getLinkCode(Me)
        End Get
    End Property

#Region " Shared "

    ''' <summary>
    ''' Runs in two steps. It first reads the drug ATC codes ('FA') linked to codice_link for the
    ''' owner's region, on GB.MyDB. It then lists the class A or H products on GB.MyTB whose ATC
    ''' starts with one of those codes. It returns "OK" or the error text.
    ''' </summary>
    Public Shared Function getElencoFarmaciEsenti(ByVal codice_link As String, ByRef output As DataTable, ByRef GB As Data_Global, Optional ByVal guid_paziente As System.Guid = Nothing) As String
        Try
            Dim sqlstr As String = "SELECT DISTINCT dm96 as ATC, personalizzata, guid_paziente FROM tab_esenzioni_prestazioni WHERE tipo = 'FA' AND (attivo = 'S' or attivo IS null) " & _
                                   " AND (codice_regione = " & GB.obj_Titolare.Regione3 & " or codice_regione IS null) AND ssn = " & ValidateData.SQLString(codice_link, 0, True)
            ' With no patient, only rows that are not tied to a patient are taken. With a patient,
            ' that patient's own rows are also taken.
            If guid_paziente = Nothing Then
                sqlstr &= " AND guid_paziente IS NULL" & vbCrLf
            Else
                sqlstr &= " AND (guid_paziente IS NULL or guid_paziente = '" & guid_paziente.ToString & "')" & vbCrLf
            End If
            Dim tb As New DataTable
            Dim ris As String = GB.MyDB.GetDataTable(tb, sqlstr)
            If ris = "OK" Then
                Dim dct As New System.Collections.Generic.Dictionary(Of String, String)
                For Each riga As DataRow In tb.Rows
                    Dim val As String = eTrim(riga("ATC"), 0)
                    ' Codes are grouped by length, personalizzata and patient, because each group
                    ' needs its own substring length. For example, "A10" and "A10BA02" make keys
                    ' "3|..." and "7|...".
                    Dim chiave As String = val.Length & "|" & eTrim(riga("personalizzata"), 0) & "|" & eTrim(riga("guid_paziente"), 0)
                    If Not dct.ContainsKey(chiave) Then dct.Add(chiave, "")
                    If dct(chiave).Length > 0 Then dct(chiave) &= ","
                    dct(chiave) &= ValidateData.SQLString(val, 0, True)
                Next
                ' Each group becomes one SELECT, which tags its rows with the group's
                ' personalizzata and patient. The SELECTs are joined by UNION and sorted by
                ' description.
                If dct.Count > 0 Then
                    sqlstr = ""
                    For Each riga As System.Collections.Generic.KeyValuePair(Of String, String) In dct
                        Dim parametri() As String = riga.Key.Split("|")
                        If sqlstr.Length > 0 Then sqlstr &= vbCrLf & "UNION" & vbCrLf
                        sqlstr &= "SELECT descrizione, codice_prodotto, atc_gmp, substring(atc_gmp,1," & parametri(0) & ") as atc_link, classe_1, '" & parametri(1) & "' as personalizzata, '" & parametri(2) & "' as guid_paziente, rowguid FROM frm_fildb WHERE classe_1 in ('A','H') AND substring(atc_gmp,1," & parametri(0) & ") IN (" & riga.Value & ")"
                    Next
                    sqlstr &= vbCrLf & "ORDER BY descrizione"
                Else
                    ' With no linked codes, the query still runs but its WHERE is never true. This
                    ' returns an empty table with a column layout instead of an error.
                    sqlstr = "SELECT descrizione, codice_prodotto, atc_gmp, '' as atc_link, classe_1, '' as personalizzata, rowguid FROM frm_fildb WHERE 1=2"
                End If

                ris = GB.MyTB.GetDataTable(output, sqlstr)
                Return ris
            Else
                Return ris
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns, in a single UNION sorted by prestazione, the exempt services for codice_link. Lab,
    ''' specialist and 'ET' services are matched on the prestazione code. Visits ('VS') are matched
    ''' on codice_banca_dati.
    ''' </summary>
    Public Shared Function getElencoEsamiEsenti(ByVal codice_link As String, ByRef output As DataTable, ByRef GB As Data_Global, Optional ByVal guid_paziente As System.Guid = Nothing) As String
        Try
            Dim sqlstr As String = ""
            ' Each exemption type is paired with its own service type, so an 'EL' row only matches
            ' 'LA' services.
            sqlstr = "SELECT DISTINCT P.*, A.personalizzata, A.guid_paziente FROM tab_esenzioni_prestazioni as A JOIN tab_prestazioni as P ON A.DM96 = P.codice " & _
                        "WHERE ((A.tipo = 'EL' and P.tipo = 'LA') or (A.tipo = 'ES' and P.tipo = 'ST') or (A.tipo = 'ET' and P.tipo = 'TE')) AND (A.attivo = 'S' or A.attivo IS null) " & _
                             "AND (codice_regione = " & GB.obj_Titolare.Regione3 & " or codice_regione IS null or codice_regione = '') AND A.ssn = " & ValidateData.SQLString(codice_link, 0, True)
            If guid_paziente = Nothing Then
                sqlstr &= " AND A.guid_paziente IS NULL" & vbCrLf
            Else
                sqlstr &= " AND (A.guid_paziente IS NULL or A.guid_paziente = '" & guid_paziente.ToString & "')" & vbCrLf
            End If
            ' The region filter here also accepts an empty codice_regione, which the drug query
            ' does not.
            sqlstr &= "UNION" & vbCrLf
            'ViSite
            sqlstr &= "SELECT DISTINCT P.*, A.personalizzata, A.guid_paziente FROM tab_esenzioni_prestazioni as A JOIN tab_prestazioni as P ON A.DM96 = P.codice_banca_dati " & _
                       "WHERE A.tipo = 'VS' AND P.tipo = 'VS' AND (A.attivo = 'S' or A.attivo IS null)  AND (codice_regione = " & GB.obj_Titolare.Regione3 & " or codice_regione IS null or codice_regione = '') AND A.ssn = " & ValidateData.SQLString(codice_link, 0, True)
            If guid_paziente = Nothing Then
                sqlstr &= " AND (A.guid_paziente IS NULL or A.guid_paziente = '" & guid_paziente.ToString & "')" & vbCrLf
            Else
                sqlstr &= " AND (A.guid_paziente IS NULL or A.guid_paziente = '" & guid_paziente.ToString & "')" & vbCrLf
            End If
            sqlstr &= "ORDER by prestazione"
            Dim ris As String = GB.MyDB.GetDataTable(output, sqlstr)
            Return ris
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Pathology exemptions are reduced to their base code. Other exemptions only get the pregnancy
    ''' rewrite. A non-blank CIM is then appended after a dot, for example "048_1" with CIM "250"
    ''' giving "048.250".
    ''' </summary>
    Public Shared Function getCodiceSSN(ByVal codice_banca_dati As String, ByVal cim As String, ByVal esenzione_patologia As Boolean) As String
        Dim codice As String = codice_banca_dati
        If esenzione_patologia Then
            codice = getCodiceSSNbase(codice)
        Else
            codice = correggiCodificheParticolari(codice)
        End If
        If eTrim(cim, 0) <> "" Then codice &= "." & cim
        Return codice
    End Function
    ''' <summary>
    ''' Applies the pregnancy rewrite, then cuts at ".", "_", "/", "\" and "-" in that order,
    ''' keeping the text before each. "0A31.1_x" becomes "0A31". A separator in first position
    ''' leaves "".
    ''' </summary>
    Public Shared Function getCodiceSSNbase(ByVal codice_banca_dati As String) As String

        '**** questo cercava di gestire la mancanza della .(punto) che funzionerebbe fino
        'a che il codice esenzione sarà su 3 posizioni. Meglio però dirottare il discorso
        'sul codice_ssn ed un secondo file non blindabile con info supplettive come cim e
        'fustella... il codice viene prima passato a funzione, se il codice ha math anche
        'codice_banca_dati viene modificato OK allora lasciamo questo qui... 

        '*** modificato anche questo per togliere le lunghezze di codici diverse da 3...
        '*** abbiamo codici anche di 5/6 caratteri max... ALTRI PROBLEMI SIMILI ?!?!

        Dim codice As String = correggiCodificheParticolari(codice_banca_dati)
        If codice.Contains(".") Then codice = Mid(codice, 1, codice.IndexOf("."))
        If codice.Contains("_") Then codice = Mid(codice, 1, codice.IndexOf("_"))
        If codice.Contains("/") Then codice = Mid(codice, 1, codice.IndexOf("/"))
        If codice.Contains("\") Then codice = Mid(codice, 1, codice.IndexOf("\"))
        If codice.Contains("-") Then codice = Mid(codice, 1, codice.IndexOf("-"))
        Return codice

    End Function

    ''' <summary>
    ''' A pregnancy code becomes the configured prefix followed by its last two characters, so
    ''' "G1418" gives the prefix plus "18". Any other code is returned unchanged.
    ''' </summary>
    Private Shared Function correggiCodificheParticolari(ByVal codice_banca_dati As String) As String

        '*** REG EMILIA LE ESENZIONI DEVONO ESSERE NUMERICHE OLTRE A PARTIRE SEMPRE DA 000 (
        'CIOE NON DEVONO SSERE RAGGRUPPATE PER PICCOLOVALORE (TIPO 3045) ED ANCHE PER GRAVIDANZA!!!!!!!
        '*** PER LA GRAVIDANZA TOLGO LA G E METTO COME PREFISSO 99 (COSI' FINISCONO NELLE ULTIME)!

        If EsenzionePerGravidanza(codice_banca_dati) Then
            Dim copia As String = codice_banca_dati
            Dim pref_gravid As String = obj_Parametri.Ese_Prefisso_Gravidanza
            ' G4199 is the one code that takes "41" instead of its last two characters.
            If codice_banca_dati = "G4199" Then
                codice_banca_dati = pref_gravid & "41"
            Else
                codice_banca_dati = pref_gravid & codice_banca_dati.Substring(codice_banca_dati.Length - 2)
            End If
        End If
        Return codice_banca_dati
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match against the eight listed codes.
    ''' </summary>
    Public Shared Function EsenzionePerGravidanza(ByVal codice_banca_dati As String) As Boolean
        Select Case codice_banca_dati
            Case "G0113", "G1418", "G1923", "G2427", "G2832", "G3337", "G3840", "G4199"
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region

End Class
